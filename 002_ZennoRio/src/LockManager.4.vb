' Keeps each job's view of file locks in step with a master lock list shared by all jobs on this
' machine. ProcessLockListFromJob takes in lists reported by a job and updates
' ActiveJob.ActiveLocks, the master list and the test schedule. Lock events from monitoring come
' in through ReleaseLock and QueueLockEventToSend and wait in LockListToSend until SendLockList
' sends them to the job in size-limited batches; a failed batch is put back. A test thread takes
' due locks from GetLockToTestClose, reschedules them with UpdateNextLockTestTime and balances the
' active-test counter with DecrementActiveLockTests. The shared collections are read and changed
' under s_LockLockManager, and Dispose stops the test thread through m_Terminate and
' m_RequestPending.
Imports System.Threading
Imports ZendaTec
Imports SPICommonSource
Imports LandaRia
Imports System.Runtime.InteropServices
Imports System.Runtime.ConstrainedExecution
Imports System.Text
Imports System.Management
Imports System.ServiceModel

Partial Friend Class LockManager
    Implements IDisposable
    ''' <summary>Request the lock test thread terminate</summary>
    Private m_Terminate As Boolean
    ''' <summary>Event that is set when there is a pending request</summary>
    Private m_RequestPending As Threading.ManualResetEvent

    ''' <summary>
    ''' The shared instance of this class; Dispose sets it back to Nothing.
    ''' </summary>
    Private Shared _LockManagerInstance As LockManager
    ''' <summary>
    ''' Set once Dispose has run, so a second call does no more cleanup.
    ''' </summary>
    Private disposedValue As Boolean

#Region "Methods called by Job Objects"

    ''' <summary>Takes the current local master lock list and adds it to the list of locks to send to the jou</summary>
    Friend Sub ProcessLockListFromJob(ByVal JobLockList As ZendaTec.LockList, _
            ByVal JobKey As Guid)
        ' Takes the write lock for the whole method because it changes the job's ActiveLocks, the
        ' master list and the test schedule together.
        Using MELRADEXReaderWriterWait.CreateWriteLock(s_LockLockManager)
            Dim AJob As ActiveJob = Nothing
            ' A list from a job that is no longer in m_ActiveJobs is ignored.
            If Not m_ActiveJobs.TryGetValue(JobKey, AJob) Then Return
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg("ProcessLockListFromJob: " & JobLockList.ToString(), True, True)
            End If
            With JobLockList
                ' When the job sends its complete list, the request for a full list is satisfied.
                ' OldLockKeys takes a snapshot of every key the job now holds; keys that are seen
                ' later in this call are removed from it, and whatever is left is a stale
                ' candidate for the cleanup below.
                If (.Flags And ZendaTec.LockList.LockList_Flags.FullLockListIncluded) _
                        <> ZendaTec.LockList.LockList_Flags.None Then
                    AJob.Job.RequestFullLockListFromJob = False
                    'Let this be created once the locks to send have been filled in
                    AJob.OldLockKeys = New HashSet(Of String)(AJob.ActiveLocks.Keys)
                    ' Each lock held by this machine for this job that was given up as lost and
                    ' already reported to the user gets another chance. The notified, closed and
                    ' reported flags are cleared, NeedsLockTest is set and the lock is put back on
                    ' the test schedule.
                    For i As Integer = AJob.ActiveLocks.Values.Count - 1 To 0 Step -1
                        Dim ActiveLock As LockStatus = AJob.ActiveLocks.Values(i)
                        With ActiveLock
                            If .LockingServiceSID = m_LocalComputerUpper AndAlso _
                                    .JobKey = JobKey AndAlso (.Flags And LockStatus.LockStatus_Flags.LockLostRequiresUserAttentionWasNotified) <> LockStatus.LockStatus_Flags.None Then
                                .Flags = (.Flags And Not (LockStatus.LockStatus_Flags.LockLostRequiresUserAttentionWasNotified Or LockStatus.LockStatus_Flags.LockClosed Or LockStatus.LockStatus_Flags.ReportedToJob)) Or LockStatus.LockStatus_Flags.NeedsLockTest
                                'Moved the input LockList directly for the upcoming active locks
                                UpdateLockTestTime(AJob, ActiveLock, False)
                            End If
                        End With
                    Next
                End If
                ' Locks still waiting in LockListToSend are not stale, so they come off the
                ' snapshot. The snapshot can outlive a call that has no RunCleanup flag, and then
                ' later calls keep trimming it.
                If Not AJob.OldLockKeys Is Nothing Then
                    For Each InputLock In AJob.LockListToSend.Locks
                        Dim LockKey As String = GetActiveLocksKey(InputLock)
                        AJob.OldLockKeys.Remove(LockKey)
                    Next
                End If
                'Iterate through the new list and update
                For Each InputLock In .Locks
                    With InputLock
                        Dim LocalMasterLock As MasterLockItem = Nothing
                        ' The job key is the RelationId followed by the uppercased folder and file
                        ' name, relative to the root. The master list, in contrast, is keyed by
                        ' the full uppercased path.
                        Dim LockKey As String = GetActiveLocksKey(InputLock)
                        Dim ReportedInput As Boolean = False
                        'Find the Root
                        '09/20/2010 P3-25301 This was not prepared to handle the lock being in subfolders of the root paths.
                        For Each Root In AJob.Job.RootPaths
                            ' Only roots whose RelationId matches the lock are used. For example,
                            ' a FullRootPath of C:\Data\ with Folder Sub\ and FileName a.txt gives
                            ' the master key C:\DATA\SUB\A.TXT.
                            If Root.Request.RelationId = InputLock.RelationId Then
                                Dim LockPath As String = (Root.FullRootPath & InputLock.Folder & InputLock.FileName).ToUpperInvariant()
                                ' An existing master entry is linked into this job's ActiveLocks
                                ' as the same LockStatus object, so updates made through either
                                ' collection are seen by both.
                                If m_MasterLockList.TryGetValue(LockPath.ToUpperInvariant, LocalMasterLock) Then
                                    cSPI.cMELRADEXLog.InsertMsg("ExistingItem found in m_MasterLockList", True, True)
                                    If Not AJob.ActiveLocks.ContainsKey(LockKey) Then
                                        AJob.ActiveLocks.Add(LockKey, LocalMasterLock.LockStatus)
                                    End If
                                End If
                                ' LocalMasterLock is still Nothing here when the path has no
                                ' master entry. That case goes to the Else branch and is treated
                                ' as a new lock.
                                If Not LocalMasterLock Is Nothing Then
                                    If Not AJob.OldLockKeys Is Nothing Then
                                        AJob.OldLockKeys.Remove(LockKey)
                                    End If
                                    ' An empty ComputerName means the job reports that the lock is
                                    ' gone. A lock still held by this machine as a locked path,
                                    ' which is not closed, not lost and not failed to open, is
                                    ' kept and queued for sending again, so the job cannot clear
                                    ' it. Any other lock is dropped from the job and from the
                                    ' master list.
                                    If Len(.ComputerName) = 0 Then
                                        'This lock no longer exists.
                                        If (LocalMasterLock.LockStatus.Flags And (LockStatus.LockStatus_Flags.LockLostRequiresUserAttentionWasNotified Or LockStatus.LockStatus_Flags.LockClosed)) = 0 AndAlso _
                                                (.Flags And LockStatus.LockStatus_Flags.FailedToOpen) = 0 AndAlso _
                                                LocalMasterLock.LockStatus.LockingServiceSID = m_LocalComputerUpper AndAlso LocalMasterLock.IsLockedPath Then
                                            'Keep the lock around so it can be verified again, 
                                            'lock manager should handle verifying locally held lock periodically, don't want to allow clearing of segments.
                                            AddToLockListToSend(AJob, LocalMasterLock.LockStatus.Clone())
                                        Else
                                            'We can not close a segment because we cannot open it.
                                            AJob.ActiveLocks.Remove(LockKey)
                                            RemoveLockFromMasterList(InputLock, AJob)
                                            ' Marks the release as handled, so the "failed to
                                            ' find" message further down is not logged.
                                            ReportedInput = True
                                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Removed Lock: " & .ToString(), True, True)
                                        End If
                                    Else
                                        ' The job says another service holds a lock that this
                                        ' machine thinks it holds. The job's view wins, and the
                                        ' lock is taken off the local test schedule before the
                                        ' fields are overwritten.
                                        If .LockingServiceSID <> m_LocalComputerUpper AndAlso _
                                                LocalMasterLock.LockStatus.LockingServiceSID = m_LocalComputerUpper Then
                                            If cSPI.cMELRADEXLog.LogIsActive Then
                                                cSPI.cMELRADEXLog.InsertMsg("This machine thinks it holds the lock, but the job is reporting another service holds the lock. ", True, True)
                                            End If
                                            RemoveLockToTest(InputLock)
                                        End If

                                        ' Copies the job's ownership fields onto the shared master
                                        ' status, so every job that links to it sees the new
                                        ' holder.
                                        LocalMasterLock.LockStatus.BlockedUsers = .BlockedUsers
                                        LocalMasterLock.LockStatus.ComputerName = .ComputerName
                                        LocalMasterLock.LockStatus.LockingServiceSID = .LockingServiceSID
                                        LocalMasterLock.LockStatus.LockId = .LockId
                                        ' For a lock held by this machine, the owner recorded here
                                        ' is kept. It is replaced only when it is empty.
                                        If .LockingServiceSID <> m_LocalComputerUpper OrElse Len(LocalMasterLock.LockStatus.LockOwner) = 0 Then
                                            LocalMasterLock.LockStatus.LockOwner = .LockOwner
                                        End If
                                        LocalMasterLock.LockStatus.LockStartTime = .LockStartTime
                                        ' Flags are only ever added here. Just four flags
                                        ' (FailedToOpen, LockLostRequiresUserAttentionSupressed,
                                        ' LockClosed and LockReleased) are taken from the job and
                                        ' ORed in. For example, a local NeedsLockTest combined
                                        ' with an input LockClosed leaves both set.
                                        LocalMasterLock.LockStatus.Flags = LocalMasterLock.LockStatus.Flags Or (.Flags And (LockStatus.LockStatus_Flags.FailedToOpen Or LockStatus.LockStatus_Flags.LockLostRequiresUserAttentionSupressed Or LockStatus.LockStatus_Flags.LockClosed Or LockStatus.LockStatus_Flags.LockReleased))
                                        UpdateLockTestTime(AJob, LocalMasterLock.LockStatus, False)
                                        ' Gives UpdateFolderHandle the full uppercased path of the
                                        ' lock.
                                        UpdateFolderHandle(LockPath, InputLock)

                                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Updated Lock: " & LocalMasterLock.ToString(), True, True)
                                    End If
                                Else
                                    'No local copy, either somethings went wrong, or it's someone elses lock.
                                    If Len(.ComputerName) > 0 Then
                                        ' There is no master copy, but the job reports a held
                                        ' lock. The input status object itself becomes the shared
                                        ' entry, in both the job's ActiveLocks and the master
                                        ' list.
                                        If Not AJob.ActiveLocks.ContainsKey(LockKey) Then
                                            AJob.ActiveLocks.Add(LockKey, InputLock)
                                        End If
                                        ' The job claims this machine holds a lock that has no
                                        ' local record. Instead of being accepted as held, it is
                                        ' scheduled for a lock test at least one minute from now,
                                        ' with the notified-lost flag cleared.
                                        If .LockingServiceSID = m_LocalComputerUpper Then
                                            '9/12/2012 Don't allow new locks from another Computer Service to be claimed.
                                            'Run them again no sooner than 1 minutes from now, This will change with the new programming for active running locks.
                                            .NextLockTestTime = Date.UtcNow.AddMinutes(1)
                                            .Flags = (.Flags Or ZendaTec.LockStatus.LockStatus_Flags.NeedsLockTest) And Not ZendaTec.LockStatus.LockStatus_Flags.LockLostRequiresUserAttentionWasNotified
                                        End If
                                        AddLockToMasterList(InputLock, AJob)
                                        UpdateLockTestTime(AJob, InputLock, False)
                                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Added new Lock: " & .ToString(), True, True)
                                    End If
                                End If
                            End If
                        Next

                        ' A release that matched no root or no master entry is only logged.
                        ' Nothing else changes.
                        If Len(.ComputerName) = 0 AndAlso Not ReportedInput Then
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Failed to find lock to release: " & .ToString(), True, True)
                        End If
                    End With
                Next
                ' Cleanup runs only when the job asks for it and a snapshot exists. At this point
                ' the snapshot holds only keys that appeared neither in the incoming list nor in
                ' the pending send list.
                If (.Flags And ZendaTec.LockList.LockList_Flags.RunCleanup) <> ZendaTec.LockList.LockList_Flags.None AndAlso _
                        Not AJob.OldLockKeys Is Nothing Then
                    ' A lock must be at least five minutes old to be removed. For example, with
                    ' the time now 10:06, a lock started at 10:00 is removed, while one started at
                    ' 10:02 is kept.
                    Dim MaxAge As DateTime = Date.UtcNow.AddMinutes(-5)
                    For Each LockKey In AJob.OldLockKeys
                        Dim OldLockStatus As LockStatus = Nothing
                        ' Compares by object reference, so a status still queued in LockListToSend
                        ' is kept even if its key was removed from the snapshot earlier.
                        If AJob.ActiveLocks.TryGetValue(LockKey, OldLockStatus) AndAlso _
                                OldLockStatus.LockStartTime <= MaxAge AndAlso _
                                Not (From l In AJob.LockListToSend.Locks Where l Is OldLockStatus Select True).FirstOrDefault() Then
                            '2/20/2012 Lock is older than 5 minutes and not in the lock list so its ok to remove it. (case 27996)
                            AJob.ActiveLocks.Remove(LockKey)
                            RemoveLockFromMasterList(OldLockStatus, AJob)
                        End If
                    Next
                    ' The snapshot is dropped once cleanup has used it, so the next full list
                    ' starts a new one.
                    AJob.OldLockKeys = Nothing
                End If
                ' Either the job asked for a full list or one was already pending.
                ' SendFullLockList is set and SendLockStatus is signalled, so that SendLockList
                ' builds the full list on its next run.
                If (.Flags And ZendaTec.LockList.LockList_Flags.FullLockListRequest) <> ZendaTec.LockList.LockList_Flags.None OrElse AJob.Job.SendFullLockList Then
                    AJob.Job.SendFullLockList = True
                    AJob.Job.SendLockStatus.Set()
                End If
            End With 'JobLockList
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("{0:n0} locks active for job. ", AJob.ActiveLocks.Count), True, True)
        End Using
    End Sub

#End Region

#Region "Lock Testing"

#Region "Lock Test Thread"


#End Region 'lock test thread


#End Region 'Lock Testing
    ''' <summary>Returns the next Lock to be Tested</summary>
    Friend Function GetLockToTestClose(ByVal JobKey As Guid, ByRef NumActiveLockTests As Integer) As LockStatus
        ' Takes the write lock because this pops entries from LocksToTest and raises the shared
        ' active-test counter.
        Using MELRADEXReaderWriterWait.CreateWriteLock(s_LockLockManager)
            GetLockToTestClose = Nothing
            Dim aJob As ActiveJob = Nothing
            ' For an unknown job, Nothing is returned, but the caller still receives the current
            ' count of active tests.
            If Not m_ActiveJobs.TryGetValue(JobKey, aJob) Then
                NumActiveLockTests = m_NumActiveLockTests
                Exit Function
            End If
            Dim dtNow As DateTime = Date.UtcNow
            ' Only the head of LocksToTest is checked. If the head is not due yet, nothing is
            ' returned, even when a later entry is due. Due entries that fail the checks are
            ' thrown away, and the loop moves on to the next head.
            Do
                If aJob.LocksToTest.Count = 0 Then
                    GetLockToTestClose = Nothing
                    Exit Do
                End If
                GetLockToTestClose = aJob.LocksToTest.First.Value
                If GetLockToTestClose.NextLockTestTime <= dtNow Then
                    aJob.LocksToTest.RemoveFirst()
                    ' The popped status no longer belongs to any test list, so its node and job
                    ' back-references are cleared.
                    GetLockToTestClose.LockTestNode = Nothing
                    GetLockToTestClose.ActiveJobKeyForLockTestNode = Guid.Empty
                    With GetLockToTestClose
                        ' A due lock is tested only if it is still active for this job, held by
                        ' this machine and owned by this job, needs a test, and has not already
                        ' been reported as lost.
                        If aJob.ActiveLocks.ContainsKey(GetActiveLocksKey(GetLockToTestClose)) AndAlso _
                                .LockingServiceSID = m_LocalComputerUpper AndAlso .JobKey = JobKey AndAlso _
                                (.Flags And LockStatus.LockStatus_Flags.NeedsLockTest) <> LockStatus.LockStatus_Flags.None AndAlso _
                                (.Flags And LockStatus.LockStatus_Flags.LockLostRequiresUserAttentionWasNotified) = LockStatus.LockStatus_Flags.None Then
                            ' Pushes the next test time to the maximum while this test runs. Each
                            ' lock returned here raises the counter, and the caller must later
                            ' call DecrementActiveLockTests.
                            .NextLockTestTime = MELRADEXBase.DBDateSafeMax
                            m_NumActiveLockTests += 1
                            Exit Do
                        End If
                    End With
                Else
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("Waiting to get next item from LocksToTest: " & Environment.NewLine & GetLockToTestClose.ToString(), True, True)
                    End If
                    GetLockToTestClose = Nothing
                    Exit Do
                End If
            Loop
            ' Reports the counter through the ByRef argument whether or not a lock was returned.
            NumActiveLockTests = m_NumActiveLockTests
        End Using
    End Function

    ''' <summary>
    ''' Reschedules the test for LockEvent through UpdateLockTestTime. It returns how many locks are
    ''' waiting to be tested for the job, or 0 when the job is unknown.
    ''' </summary>
    Friend Function UpdateNextLockTestTime(ByVal JobKey As Guid, ByVal LockEvent As LockStatus) As Integer
        Using MELRADEXReaderWriterWait.CreateWriteLock(s_LockLockManager)
            Dim AJob As ActiveJob = Nothing
            If Not m_ActiveJobs.TryGetValue(JobKey, AJob) Then Return 0
            UpdateLockTestTime(AJob, LockEvent, False)
            UpdateNextLockTestTime = AJob.LocksToTest.Count
        End Using
    End Function

    Friend Sub DecrementActiveLockTests()
        Using MELRADEXReaderWriterWait.CreateWriteLock(s_LockLockManager)
            ' Balances the increment made in GetLockToTestClose when it hands out a lock to test.
            m_NumActiveLockTests -= 1
        End Using
    End Sub
#Region "Send Locks to the Job"
    Friend Function SendLockList(ByVal Job As Job) As MELRADEXException
        ' A new outgoing batch with a fresh RequestId is built on every call.
        Dim lockList As New ZendaTec.LockList
        Dim aJob As ActiveJob = Nothing
        Dim Success As Boolean = False
        SendLockList = Nothing
        Dim LevelToExit As Integer
        Try
            ' The trace level returned here is closed in the Finally block, on every exit path.
            LevelToExit = cSPI.MELRADEXEnter(ModuleName & ".SendLockList", LandaRia.MELRADEXBase.EnterExitTraceLevels.L4_Init)

            lockList.RequestId = Guid.NewGuid()
            Using MELRADEXReaderWriterWait.CreateWriteLock(s_LockLockManager)
                ' An unknown job leaves through Exit Try. The result is Nothing, and Finally skips
                ' the requeue because aJob is still Nothing.
                If Not m_ActiveJobs.TryGetValue(Job.JobKey, aJob) Then Exit Try
                ' The ActiveJob can still point at an older Job object for the same key, so it is
                ' pointed at the caller's instance.
                If aJob.Job IsNot Job Then
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Updating ActiveJob.Job reference to current class. ", True, True)
                    aJob.Job = Job
                End If
                ' With ReturnLocks off, nothing is sent and the pending list stays as it is.
                If Not aJob.Job.ReturnLocks Then Exit Try

                ' For a full list, the pending list is replaced by every active lock held by this
                ' machine, and any events already waiting in it are discarded.
                If aJob.Job.SendFullLockList Then
                    aJob.LockListToSend.Flags = aJob.LockListToSend.Flags Or ZendaTec.LockList.LockList_Flags.FullLockListIncluded
                    aJob.LockListToSend.Locks = (From l As LockStatus In aJob.ActiveLocks.Values
                                                Where l.LockingServiceSID = m_LocalComputerUpper
                                                Select l).ToList
                    aJob.Job.SendFullLockList = False
                End If
                ' ComServiceSync is always set. It then stays on LockListToSend, because the
                ' success path clears only the full-list flags.
                aJob.LockListToSend.Flags = aJob.LockListToSend.Flags Or ZendaTec.LockList.LockList_Flags.ComServiceSync
                With lockList
                    .ComServiceId = aJob.Job.ComServiceId
                    .Flags = aJob.LockListToSend.Flags
                    .JobKey = Job.JobKey
                    .TimeStamp = Date.UtcNow
                    ' Asks the job for its own full list in return. That request is cleared only
                    ' after a send succeeds.
                    If aJob.Job.RequestFullLockListFromJob Then
                        .Flags = .Flags Or ZendaTec.LockList.LockList_Flags.FullLockListRequest
                    End If
                End With
                ' Moves pending statuses into the outgoing batch, limited by Job.MaxBufferSize.
                ' Whatever does not fit stays in LockListToSend.
                aJob.LockListToSend.MoveLockStatus(lockList, Job.MaxBufferSize)
                If aJob.LockListToSend.Locks.Count > 0 Then
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("{0:n0} locks remaining to be transmitted. ", aJob.LockListToSend.Locks.Count), True, True)
                    ' When statuses are left over, clearing NextLockSend and signalling
                    ' SendLockStatus makes another round run right away.
                    Job.NextLockSend = MELRADEXBase.DBDateZero
                    Job.SendLockStatus.Set()
                End If
            End Using 'MELRADEX_EnterReaderSyncEnter(s_LockLockManager)

            'Filter the lock list to locks known to be open
            Using MELRADEXReaderWriterWait.CreateWriteLock(s_LockLockManager)
                ' Walks backwards so that RemoveAt does not shift entries that have not been
                ' visited yet.
                For i As Integer = lockList.Locks.Count - 1 To 0 Step -1
                    With lockList.Locks(i)
                        For Each Root In Job.RootPaths
                            If Root.Request.RelationId = .RelationId Then
                                Dim LockPath As String = (Root.FullRootPath & .Folder & .FileName).ToUpperInvariant()
                                Dim LocalLock As MasterLockItem = Nothing
                                ' Locks that still have a master entry are marked ReportedToJob.
                                ' QueueLockEventToSend later uses this flag to decide whether a
                                ' close can be turned into a release.
                                If m_MasterLockList.TryGetValue(LockPath, LocalLock) Then
                                    LocalLock.LockStatus.Flags = LocalLock.LockStatus.Flags Or LockStatus.LockStatus_Flags.ReportedToJob
                                Else
                                    ' A held lock with no master entry is dropped from the batch.
                                    ' A release, which has an empty ComputerName, is still sent
                                    ' without one.
                                    If Len(.ComputerName) <> 0 Then
                                        'Other instances will filter this list and remove it, but it seems to be 
                                        'Required at this instance for the list to properly be returned. 20090415
                                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Discarding lock to send because it no longer exists. " & Environment.NewLine & .ToString(), True, True)
                                        lockList.Locks.RemoveAt(i)
                                    End If
                                End If
                            End If
                        Next
                    End With
                Next
            End Using
            ' The send runs outside the lock. Only after it succeeds are the full-list flags and
            ' the full-list request cleared.
            If Job.SendLockListToJob(lockList) Then
                Using MELRADEXReaderWriterWait.CreateWriteLock(s_LockLockManager)
                    aJob.LockListToSend.Flags = aJob.LockListToSend.Flags And Not (LockList.LockList_Flags.FullLockListRequest _
                                                                                    Or LockList.LockList_Flags.FullLockListIncluded)
                    aJob.Job.RequestFullLockListFromJob = False
                    Success = True
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("{0:n0} locks active for job. ", aJob.ActiveLocks.Count), True, True)
                End Using
            End If

        Catch ex As Exception
            ' On failure the send signal is reset, and the error comes back as a MELRADEXException
            ' instead of being thrown.
            Job.SendLockStatus.Reset()
            SPICommonSource.SPI_AssertNotify(ex, "", "")
            SendLockList = New MELRADEXException(cSPI, ex, 0, "", MELRADEXBase.EventSeverity.MELRADEXSeverity_Failure, MELRADEXBase.EventCategory.MELRADEXCategory_LoadBalance, "")
        Finally
            ' If the batch was not delivered, its statuses are put back in front of whatever is
            ' still pending. This keeps their order, and the next send tries them again.
            If Not Success AndAlso Not aJob Is Nothing AndAlso lockList.Locks.Count > 0 Then
                Using MELRADEXReaderWriterWait.CreateWriteLock(s_LockLockManager)
                    Dim NewLockList As New List(Of LockStatus)
                    NewLockList.AddRange(lockList.Locks)
                    If aJob.LockListToSend.Locks.Count > 0 Then NewLockList.AddRange(aJob.LockListToSend.Locks)
                    aJob.LockListToSend.Locks = NewLockList
                End Using
            End If
            cSPI.MELRADEXExit(LevelToExit)
        End Try
    End Function
#End Region 'send locks to job

#Region "Receive lock list from Job"


#End Region 'receive lock list from job

#Region "Release a lock"

    ''' <summary>Checks if the file is open, if not generates a LockRelease LockEvent.</summary>
    Friend Function ReleaseLock(ByVal Root As RootPath, ByVal MonEvent As MonitorEvent) As Boolean
        ' Uses only a read lock, because it changes nothing shared. The event is queued after the
        ' lock is released, since QueueLockEventToSend needs the write lock.
        ReleaseLock = False
        Dim LockToRelease As LockStatus = Nothing
        Dim aJob As ActiveJob = Nothing
        Dim FullFileName As String
        Using MELRADEXReaderWriterWait.CreateReadLock(s_LockLockManager)
            If Not m_ActiveJobs.TryGetValue(Root.Job.JobKey, aJob) Then Return False
            Dim LocalLockKey As String
            With MonEvent
                ' Builds the same key as GetActiveLocksKey from the monitoring event by cutting
                ' off the root path except its last character. For example, with RelationId 5, a
                ' RootPathUpper of C:\DATA\ (length 8) and a path of C:\DATA\SUB\A.TXT,
                ' Substring(7) gives \SUB\A.TXT, so the key is 5\SUB\A.TXT.
                LocalLockKey = CStr(.RelationId) & (.Subfolder & .FileName).Substring(Root.RootPathUpper.Length - 1).ToUpperInvariant()
            End With
            If Not aJob.ActiveLocks.TryGetValue(LocalLockKey, LockToRelease) Then Return False
            ' The active lock must belong to the same relation and root index as the root that
            ' raised the event.
            If LockToRelease.RelationId <> Root.Request.RelationId OrElse _
                    LockToRelease.RootIndex <> Root.Request.RootIndex Then Return False

            ' A release is made only within two seconds of the lock's start. For example, a lock
            ' started 1.5 seconds ago goes on, while one started 3 seconds ago returns False.
            If (Date.UtcNow - LockToRelease.LockStartTime).TotalSeconds > 2 Then
                'Subject lock was locked longer than 2 seconds before we tested it. Its too late to relase it.
                Return False
            End If
            FullFileName = aJob.Job.GetRootPath(LockToRelease) & LockToRelease.Folder & LockToRelease.FileName
            ' Clones the status while the lock is still held, so the release edits below do not
            ' change the shared entry.
            LockToRelease = LockToRelease.Clone()
        End Using
        ' The file check runs outside the lock. If the file still exists, no release is made.
        If IO.File.Exists(FullFileName) Then
            'We have a valid lock and the file does exist, throws the lock away. (we tried to lock it, but failed so we quit)
            Return False
        End If
        ' Turns the clone into a release event. Only LockReleased is set, and the computer name,
        ' owner and SID are empty; QueueLockEventToSend treats an empty ComputerName as a release.
        With LockToRelease
            .Flags = LockStatus.LockStatus_Flags.LockReleased
            .LockOwner = ""
            .ComputerName = ""
            .LockingServiceSID = ""
            .LockTestNode = Nothing
            .ActiveJobKeyForLockTestNode = Guid.Empty
            Return QueueLockEventToSend(Root.Job.JobKey, LockToRelease)
        End With
    End Function
#End Region 'release a lock

#Region "Queue a lock from monitoring"
    Friend Function QueueLockEventToSend(ByVal JobKey As Guid, ByVal LockEvent As LockStatus) As Boolean
        Dim LevelToExit As Integer
        QueueLockEventToSend = False
        Try
            LevelToExit = cSPI.MELRADEXEnter(ModuleName & ".QueueLockEventToSend", LandaRia.MELRADEXBase.EnterExitTraceLevels.L4_Init)

            ' Takes the write lock because it edits the pending list, ActiveLocks and the master
            ' list.
            Using MELRADEXReaderWriterWait.CreateWriteLock(s_LockLockManager)
                Dim aJob As ActiveJob = Nothing
                ' An unknown job returns False and queues nothing.
                If Not m_ActiveJobs.TryGetValue(JobKey, aJob) Then Exit Try
                If aJob.Job.IsConnected Then
                    'Insert the lock into the 
                    If aJob.Job.ReturnLocks Then
                        ' For a release, this looks for the one pending entry with the same LockId
                        ' that is still an open, unreported lock. If it is found, the lock and its
                        ' release cancel out and nothing is sent. A second matching entry cancels
                        ' the search, and a first match that is closed, released or already
                        ' reported ends it; in both cases the release is queued normally.
                        Dim ReleaseIndex As Integer = -1
                        If Len(LockEvent.ComputerName) = 0 Then
                            For i As Integer = 0 To aJob.LockListToSend.Locks.Count - 1
                                With aJob.LockListToSend.Locks(i)
                                    If .LockId = LockEvent.LockId Then
                                        If ReleaseIndex >= 0 Then
                                            ReleaseIndex = -1
                                            Exit For
                                        Else
                                            If (.Flags And LockStatus.LockStatus_Flags.LockClosed) <> LockStatus.LockStatus_Flags.None OrElse _
                                                    Len(.ComputerName) = 0 OrElse _
                                                    (.Flags And LockStatus.LockStatus_Flags.ReportedToJob) <> LockStatus.LockStatus_Flags.None Then
                                                'File was not locked, And this lock event only comes from monitoring, so its locked by someone else.
                                                'Lets generate a problem report.  P3-25629, (This was causing a continuous refresh loop.)
                                                Exit For
                                            Else
                                                ReleaseIndex = i
                                            End If
                                        End If
                                    End If
                                End With
                            Next
                        End If
                        If ReleaseIndex >= 0 Then
                            aJob.LockListToSend.Locks.RemoveAt(ReleaseIndex)
                            If cSPI.cMELRADEXLog.LogIsActive() Then
                                cSPI.cMELRADEXLog.InsertMsg(String.Format("Removed LockId={0} from LockListToSend due to release.", LockEvent.LockId), True, True)
                            End If
                        Else
                            ' A close of a lock that was never reported to the job becomes a
                            ' release, through an empty ComputerName, so the job never sees it as
                            ' an open lock.
                            If (LockEvent.Flags And ZendaTec.LockStatus.LockStatus_Flags.LockClosed) <> ZendaTec.LockStatus.LockStatus_Flags.None Then
                                Dim LocalLockKey As String = GetActiveLocksKey(LockEvent)
                                Dim LocalLock As LockStatus = Nothing
                                If aJob.ActiveLocks.TryGetValue(LocalLockKey, LocalLock) AndAlso _
                                        (LocalLock.Flags And ZendaTec.LockStatus.LockStatus_Flags.ReportedToJob) = ZendaTec.LockStatus.LockStatus_Flags.None Then
                                    If cSPI.cMELRADEXLog.LogIsActive() Then
                                        cSPI.cMELRADEXLog.InsertMsg("Changing lock close to a release for unreported lock. " & Environment.NewLine & LockEvent.ToString(), True, True)
                                    End If
                                    LockEvent.ComputerName = ""
                                End If
                            End If
                            ' The event is queued. Closes and releases clear NextLockSend so they
                            ' go out without waiting.
                            AddToLockListToSend(aJob, LockEvent)
                            QueueLockEventToSend = True
                            If (LockEvent.Flags And LockStatus.LockStatus_Flags.LockClosed) <> LockStatus.LockStatus_Flags.None OrElse _
                                    Len(LockEvent.ComputerName) = 0 Then
                                aJob.Job.NextLockSend = MELRADEXBase.DBDateZero
                            End If
                        End If
                    End If
                    ' A release, including a close converted above, removes the lock from
                    ' ActiveLocks and the master list even when it was cancelled or not queued.
                    If Len(LockEvent.ComputerName) = 0 Then
                        Dim LocalLockKey As String = GetActiveLocksKey(LockEvent)
                        Dim LocalLock As LockStatus = Nothing
                        If aJob.ActiveLocks.TryGetValue(LocalLockKey, LocalLock) Then
                            aJob.ActiveLocks.Remove(LocalLockKey)
                            RemoveLockFromMasterList(LocalLock, aJob)
                            If cSPI.cMELRADEXLog.LogIsActive Then
                                cSPI.cMELRADEXLog.InsertMsg("Queued Lock Release, and removed from job lock list: " & Environment.NewLine & LocalLock.ToString(), True, True)
                            End If
                        Else
                            If cSPI.cMELRADEXLog.LogIsActive Then
                                cSPI.cMELRADEXLog.InsertMsg("Lock Release lock was not found in job lock list: " & Environment.NewLine & LockEvent.ToString(), True, True)
                            End If
                        End If
                    Else
                        If cSPI.cMELRADEXLog.LogIsActive Then
                            cSPI.cMELRADEXLog.InsertMsg("Queued: " & LockEvent.ToString(), True, True)
                        End If
                    End If
                Else
                    'Not connected to the Job, (either connecting to, or closing.
                    If (LockEvent.Flags And LockStatus.LockStatus_Flags.LockClosed) <> LockStatus.LockStatus_Flags.None OrElse Len(LockEvent.ComputerName) = 0 Then
                        ' While the job is disconnected, nothing is queued and the result stays
                        ' False. Closes and releases only update the local lists.
                        Dim LocalLockKey As String = GetActiveLocksKey(LockEvent)
                        Dim LocalLock As LockStatus = Nothing
                        If aJob.ActiveLocks.TryGetValue(LocalLockKey, LocalLock) Then
                            aJob.ActiveLocks.Remove(LocalLockKey)
                            RemoveLockFromMasterList(LocalLock, aJob)
                            If cSPI.cMELRADEXLog.LogIsActive Then
                                cSPI.cMELRADEXLog.InsertMsg("Removed lock while disconnected. " & Environment.NewLine & LockEvent.ToString(), True, True)
                            End If
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception
            ' The error is attached and rethrown, so the caller still gets the exception. The
            ' trace is exited in Finally.
            SPICommonSource.SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(LevelToExit)
        End Try
    End Function

#End Region 'Queue a lock from monitoring

#Region "Helper methods"
    Private Function GetActiveLocksKey(ByVal LockEvent As LockStatus) As String
        With LockEvent
            ' For example, RelationId 5, Folder \Sub\ and FileName a.txt give 5\SUB\A.TXT.
            ' ReleaseLock builds keys in this same format.
            Return .RelationId.ToString & (.Folder & .FileName).ToUpperInvariant()
        End With
    End Function


    ''' <summary>Display all locks, primarily used for debugging purposes.</summary>
    Private Function DisplayAllLocks() As String
        Dim sBuf As New StringBuilder(4096)
        ' Takes a read lock so the dump shows a consistent snapshot of all jobs and their active
        ' locks.
        Using MELRADEXReaderWriterWait.CreateReadLock(s_LockLockManager)
            sBuf.AppendFormat("DisplayAllLocks m_ActiveJobs.Count={0:n0}, m_LocalLocks.Count={1:n0}, m_LocalComputerUpper={2}", _
                                                        m_ActiveJobs.Count, m_MasterLockList.Count, m_LocalComputerUpper)
            For Each AJob In m_ActiveJobs.Values
                sBuf.Append(Environment.NewLine)
                sBuf.Append(Environment.NewLine)
                sBuf.AppendFormat("JobKey={0}, ActiveLocks.Count={1:n0}, RequestFullLockListFromJob={2}, SendFullLockList={3}", _
                                AJob.Job.JobKey, AJob.ActiveLocks.Count, AJob.Job.RequestFullLockListFromJob, AJob.Job.SendFullLockList)
                For Each LockKvp In AJob.ActiveLocks
                    sBuf.Append(Environment.NewLine)
                    sBuf.AppendFormat("Lock Key={0}", LockKvp.Key)
                    sBuf.Append(Environment.NewLine)
                    sBuf.Append(LockKvp.Value.ToString())
                Next LockKvp
            Next AJob
            sBuf.Append(Environment.NewLine)
        End Using
        DisplayAllLocks = sBuf.ToString()
    End Function
#End Region 'Helper methods

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Only the first call does the cleanup. With disposing False, only the flag is set.
        If Not Me.disposedValue Then
            If disposing Then
                Dim Level2Exit As Integer
                Try
                    Level2Exit = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name, MELRADEXBase.EnterExitTraceLevels.L4_Init)
                    ' The thread is told to stop, and m_RequestPending is signalled to wake it if
                    ' it is waiting. If it has not ended after five seconds, or there is no thread
                    ' at all, UnloadDriver runs here.
                    m_Terminate = True
                    If Not m_Thread Is Nothing Then
                        m_RequestPending.Set()
                        If Not m_Thread.Join(5000) Then
                            UnloadDriver()
                        End If
                        m_Thread = Nothing
                    Else
                        UnloadDriver()
                    End If
                    ' Clears the shared instance so it no longer refers to this disposed object.
                    _LockManagerInstance = Nothing

                Catch ex As Exception
                    ' Errors during cleanup are reported, not rethrown, so Dispose itself does not
                    ' fail.
                    SPI_AssertNotify(ex, "", "")
                Finally
                    cSPI.MELRADEXExit(Level2Exit)
                End Try
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Everything was cleaned up in Dispose(True), so finalization is skipped.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
