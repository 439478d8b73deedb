' Cancels and tears down queued file-task work, and answers two questions about it: whether a QID
' is still referenced by any queue, and whether task or journal requests have all finished. Apart
' from AgentDropped, each method takes the LockJrnlQueues mutex. Several nest it on the same
' thread (ClearQueues, then ClearJrnlQueue inside it), so each WaitOne is matched by a
' ReleaseMutex in a Finally. CancelJob sets a terminating flag, asks each busy server to cancel,
' and waits a bounded time for m_BusyRequests to drain. It then calls ClearQueues, which empties
' the journal queue first so held file locks are released before the request queues and indexes
' are cleared. Once m_Terminating is set, the QID queries report True for any non-empty QID, and
' the completion queries clear the queues and report True.
Imports System.Threading
Imports ZendaTec
Imports ZendaTec.FileTaskRequest
Imports SPIComServiceSetLib

Namespace SyncQMgrLib
Partial Public Class TaskQueueManager
    Implements IDisposable

    ''' <summary>
    ''' Cancels the whole job or, when CancelRelationOnly is True, only the relation.
    ''' CancelBusyTasks decides whether in-progress tasks get an explicit cancel message, and it
    ''' sets the poll interval of the final wait: 500 ms with it, 2000 ms without.
    ''' </summary>
    Public Sub CancelJob(CancelRelationOnly As Boolean, Optional CancelBusyTasks As Boolean = True)
        Dim tmrstart As Integer
        Try
            ' MELRADEXEnter returns a value that the Finally hands back to MELRADEXExit; the same
            ' enter/exit pairing wraps most methods below.
            tmrstart = cSPI.MELRADEXEnter("TaskQueueManager.CancelJob", LandaRia.MELRADEXBase.EnterExitTraceLevels.spioMethod)
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg($"CancelRelationOnly={CancelRelationOnly}, CancelBusyTasks={CancelBusyTasks}", True, True)
            End If

            ' Only a full cancel sets m_Terminating, which later makes CancelJob join the pump
            ' thread and forces the QID and completion queries. A relation-only cancel just sets
            ' m_TerminatingRelation, which is cleared again before CancelJob returns.
            If CancelRelationOnly Then
                m_TerminatingRelation = True
            Else
                m_Terminating = True
            End If

            If CancelBusyTasks Then
                ' Mark terminating so scheduled-time can be used to limit cancel processing time.
                m_RequestQueued.Set() 'Allow PumpRequests to see that we are terminating.

                Try
                    ' The mutex is held for the whole send loop so m_BusyRequests cannot change
                    ' while it is enumerated; the Finally releases it on every exit, including the
                    ' GoTo below.
                    LockJrnlQueues.WaitOne()

                    If m_BusyRequests.Count = 0 Then
                        ' Jumping out of the Try still runs the Finally, so the mutex is released
                        ' before the termination and wait steps at SkipTS.
                        GoTo SkipTS
                    End If

                    ' Holds the upper-cased server names already handled, so each server is acted
                    ' on at most once per call. With two busy requests on server A and one on B,
                    ' only the first request seen for A and the one for B are handled.
                    Dim TypesAborted As New List(Of String)

                    For Each ftrequest In m_BusyRequests.Values
                        If Not TypesAborted.Contains(ftrequest.ComServerNameUpper) Then
                            TypesAborted.Add(ftrequest.ComServerNameUpper)
                            Dim srvr As ComServiceItem = m_ComServiceSet.FindServiceByComputerName(ftrequest.ComServerName)
                            ' With no file I/O connection a cancel message cannot be delivered, so
                            ' the request is reported aborted to the service set instead.
                            If Not CBool(srvr.FileIOConnected) Then
                                m_ComServiceSet.FileIORequestAborted(ftrequest.RequestId)
                                Continue For
                            End If

                            ' The cancel is a copy of the busy request with its paths removed and
                            ' its action switched, so the original entry in m_BusyRequests is left
                            ' as it was.
                            Dim ftabort As FileTaskRequest = ftrequest.Clone(False, False, False)
                            ftabort.ActionPaths = Nothing
                            ftabort.FileAction = ActionRequests.CancelRequest ' Cause the FileHandler to cancel the in progress task...
                            Try
                                srvr.FileIOFileTaskRequest(ftabort, False, 10000)
                            Catch ex As Exception
                                ' If sending the cancel throws, the error is recorded and the
                                ' request is reported aborted, and the loop moves on to the next
                                ' server instead of failing the whole cancel.
                                cSPI.MELRADEX_ErrAttach(0, "", False, -1, False, Nothing, Nothing, ex, "")
                                m_ComServiceSet.FileIORequestAborted(ftrequest.RequestId)
                            End Try
                        End If

                    Next
                Catch ex As Exception
                    ' Rethrows to the outer handler after the Finally has released the mutex.
                    Throw
                Finally
                    LockJrnlQueues.ReleaseMutex()
                End Try
            End If

SkipTS:
            ' Only a full cancel waits for the pump thread; the event is set again first so a pump
            ' thread waiting on it wakes and sees the flag.
            If m_Terminating Then
                m_RequestQueued.Set() 'Allow PumpRequests to see that we are terminating.

                If m_PumpReqThread IsNot Nothing Then
                    ' Two joins of up to 10 seconds each run back to back, so the pump thread gets
                    ' up to about 20 seconds; only the second result decides whether the failure
                    ' is logged.
                    m_PumpReqThread.Join(TimeSpan.FromSeconds(10))
                    Dim Result As Boolean = m_PumpReqThread.Join(TimeSpan.FromSeconds(10))
                    If Not Result Then
                        cSPI.cMELRADEXLog.InsertMsg("Failed to terminate PumpRequests thread. ", True, True)
                    End If
                End If
            End If

            ' Bounds the wait for busy requests to drain at about 10 seconds from here. At 500 ms
            ' per sleep that is about 21 checks, and at 2000 ms about 6, after which the loop
            ' gives up.
            Dim GiveUpTime As Date = Date.UtcNow.AddSeconds(10)
            Do
                ' The mutex is taken for each check and released before sleeping, so finishing
                ' tasks can remove themselves from m_BusyRequests between checks.
                LockJrnlQueues.WaitOne()
                If m_BusyRequests.Count = 0 Then
                    LockJrnlQueues.ReleaseMutex()
                    Exit Do
                End If

                If Date.UtcNow <= GiveUpTime Then
                    LockJrnlQueues.ReleaseMutex()
                    Dim msWait As Short = 500
                    If Not CancelBusyTasks Then msWait = 2000

                    Thread.Sleep(msWait)
                    Continue Do
                End If
                ' Past the deadline, each request still busy is written to the log when it is
                ' active, then the loop is left without those requests finishing; ClearQueues runs
                ' anyway.
                If cSPI.cMELRADEXLog.LogIsActive Then
                    Dim msg As New System.Text.StringBuilder(4096)
                    msg.AppendFormat("Aborting wait for task completion with m_BusyRequests.Count={0:n0}. ", m_BusyRequests.Count)
                    For Each ftrequest In m_BusyRequests.Values
                        msg.Append(vbCrLf)
                        msg.AppendLine(ftrequest.ToString)
                    Next
                    cSPI.cMELRADEXLog.InsertMsg(msg.ToString(), True, True)
                End If

                ' Cancel this Wait loop.
                LockJrnlQueues.ReleaseMutex()
                Exit Do
            Loop

            ' Clearing happens whether or not the busy requests drained. ClearQueues sets
            ' m_TerminatingRelation to True, so it is reset to False afterwards, while
            ' m_Terminating keeps whatever was set above.
            ClearQueues(CancelRelationOnly)
            m_TerminatingRelation = False
        Catch ex As Exception
            ' Errors are recorded and rethrown; the Finally still closes the trace.
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(tmrstart)
        End Try
    End Sub

    ''' <summary> The FTS Agent disconnected.  Reset RequestStates.</summary>
    Public Sub AgentDropped(ByVal ServiceGuid As Guid)
        ' Only the enter/exit trace runs here; this body changes no queue, flag or request.
        Dim tmrstart As Integer
        Try
            tmrstart = cSPI.MELRADEXEnter("TaskQueueManager.AgentDropped", LandaRia.MELRADEXBase.EnterExitTraceLevels.spioMethod)

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(tmrstart)
        End Try
    End Sub
    ''' <summary>
    ''' Empties every request queue and index under the mutex and raises the terminating flags.
    ''' ClearJrnlQueue takes the mutex again on the same thread, and each of the two ReleaseMutex
    ''' calls undoes one WaitOne.
    ''' </summary>
    Private Sub ClearQueues(CancelRelationOnly As Boolean)
        Dim tmrstart As Integer
        Try
            tmrstart = cSPI.MELRADEXEnter("TaskQueueManager.ClearQueues", LandaRia.MELRADEXBase.EnterExitTraceLevels.spioMethod)
            LockJrnlQueues.WaitOne()

            ' Runs first so file locks held by journal work items are released while those items
            ' can still be reached.
            ClearJrnlQueue()

            ' A relation-only clear leaves m_Terminating as it was but always sets
            ' m_TerminatingRelation; CancelJob resets the latter after this returns.
            If Not CancelRelationOnly Then m_Terminating = True
            m_TerminatingRelation = True

            m_RequestQueue.Clear()
            m_DelayedRequestQueue.Clear()
            m_QueueIndexes.Clear()

            m_BusyFolderDeletesAndRenames.Clear()
            m_QueuedFolderDeletes.Clear()

            m_BusyFileIds.Clear()
            _BusyFileIds.Clear()

            CancelActiveRequests(Nothing)

            ' Set after the clearing, so whatever waits on this event wakes to empty queues with
            ' the terminating flags already raised.
            m_RequestQueued.Set()

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(tmrstart)
            LockJrnlQueues.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Releases file locks held by journal work items, then empties the journal queue and its index
    ''' and resets the JrnlWorkQueued signal. Callers such as ClearQueues may already hold the mutex
    ''' when this takes it.
    ''' </summary>
    Private Sub ClearJrnlQueue()
        Dim tmrstart As Integer
        Try
            tmrstart = cSPI.MELRADEXEnter("TaskQueueManager.ClearJrnlQueue", LandaRia.MELRADEXBase.EnterExitTraceLevels.spioMethod)
            LockJrnlQueues.WaitOne()

            For Each kvp As KeyValuePair(Of RequestKey, FileTaskRequest) In m_JrnlWorkQueue
                ' The file lock is released and m_PendingLockCloses is reduced only for items that
                ' ReleaseJrnlWorkItem accepts and that hold a file lock. This must
                ' happen before the Clear below, or those locks can no longer be reached.
                If ReleaseJrnlWorkItem(kvp.Value, False) Then
                    If (kvp.Value.Flags And RequestFlags.FileLockHeldFwkSvr) <> 0 Then
                        ptrReleaseFileLock(kvp.Value)
                        ' Each released lock lowers the count of pending lock closes by one,
                        ' keeping that count in step with the locks still held.
                        m_PendingLockCloses -= 1
                    End If
                End If
            Next

            m_JrnlWorkQueue.Clear()
            m_JrnlWorkQueueIndexes.Clear()

            ' Reset after the clear so nothing waiting on JrnlWorkQueued wakes for work that was
            ' just discarded.
            JrnlWorkQueued.Reset()

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(tmrstart)
            LockJrnlQueues.ReleaseMutex()
        End Try
    End Sub
    ''' <summary>
    ''' Reports whether another request with the same QID is still in the journal work, request,
    ''' delayed, completed or busy queues, scanned in that order and stopping at the first hit. The
    ''' request itself is skipped by reference everywhere except m_BusyRequests, where no such
    ''' exclusion is made.
    ''' </summary>
    Public Function QIDInUse(ftRequest As FileTaskRequest) As Boolean
        Dim tmrstart As Integer
        Try
            tmrstart = cSPI.MELRADEXEnter("TaskQueueManager.QIDInUse QID=" & ftRequest.QID.ToString(), LandaRia.MELRADEXBase.EnterExitTraceLevels.spioMethod)
            LockJrnlQueues.WaitOne()
            ' The empty test comes before the terminating test, so such a QID gets False even
            ' during termination; this Return still passes through the Finally, which releases the
            ' mutex.
            If ftRequest.QID = Guid.Empty Then Return False
            ' While terminating, any non-empty QID is reported in use without scanning the queues.
            If m_Terminating Then
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Terminating, so QIDInUse forced True.", True, True)
                Return True
            End If

            For Each ftr In m_JrnlWorkQueue.Values
                If ftr.QID = ftRequest.QID AndAlso ftr IsNot ftRequest Then
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"QID in use in JrnlWorkQueue. ", True, True)
                    Return True
                End If
            Next
            For Each ftr In m_RequestQueue.Values
                If ftr.QID = ftRequest.QID AndAlso ftr IsNot ftRequest Then
                    ' Folder creates can have multiple copies in the RequestQueue with the same CreationSerial.
                    If ftr.IsFolder AndAlso ftr.FileAction = ActionRequests.Create AndAlso ftr.PrimaryFileName = SureSyncTempFolder Then Continue For
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"QID in use in RequestQueue. ", True, True)
                    Return True
                End If
            Next
            For Each ftr In m_DelayedRequestQueue
                If ftr.QID = ftRequest.QID AndAlso ftr IsNot ftRequest Then
                    If ftr.IsFolder AndAlso ftr.FileAction = ActionRequests.Create AndAlso ftr.PrimaryFileName = SureSyncTempFolder Then Continue For
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"QID in use in DelayedRequestQueue. ", True, True)
                    Return True
                End If
            Next
            For Each ftr In m_CompletedRequestQueue
                If ftr.QID = ftRequest.QID AndAlso ftr IsNot ftRequest Then
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"QID in use in CompletedRequestQueue. ", True, True)
                    Return True
                End If
            Next
            ' A request found here matches even when it is the same object as ftRequest.
            For Each ftr In m_BusyRequests.Values
                If ftr.QID = ftRequest.QID Then
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"QID in use in BusyRequest. ", True, True)
                    Return True
                End If
            Next

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(tmrstart)
            LockJrnlQueues.ReleaseMutex()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Runs the same scan as QIDInUse but also adds to the ByRef counter of the queue where a match
    ''' is found. The counters are added to and never reset, so the caller sets their starting
    ''' values. This function writes no enter/exit trace.
    ''' </summary>
    Private Function QIDInUseCounts(ftRequest As FileTaskRequest, ByRef NumJrnlWorkQueue As Integer, ByRef NumRequestQueue As Integer,
                                    ByRef NumDelayedRequestQueue As Integer, ByRef NumCompletedRequestQueue As Integer, ByRef NumBusyRequest As Integer) As Boolean
        Try
            LockJrnlQueues.WaitOne()
            If ftRequest.QID = Guid.Empty Then Return False
            If m_Terminating Then
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Terminating, so QIDInUseCounts forced True.", True, True)
                Return True
            End If

            For Each ftr In m_JrnlWorkQueue.Values
                If ftr.QID = ftRequest.QID AndAlso ftr IsNot ftRequest Then
                    NumJrnlWorkQueue += 1
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"QIDInUseCounts QID in use in m_JrnlWorkQueue. ", True, True)
                    Return True
                End If
            Next
            For Each ftr In m_RequestQueue.Values
                If ftr.QID = ftRequest.QID AndAlso ftr IsNot ftRequest Then
                    ' Folder creates can have multiple copies in the RequestQueue with the same CreationSerial.
                    If ftr.IsFolder AndAlso ftr.FileAction = ActionRequests.Create AndAlso ftr.PrimaryFileName = SureSyncTempFolder Then Continue For
                    NumRequestQueue += 1
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"QIDInUseCounts QID in use in m_RequestQueue. ", True, True)
                    Return True
                End If
            Next
            For Each ftr In m_DelayedRequestQueue
                ' In the delayed queue a match is always counted, but it ends the scan only when
                ' its subfolder or primary file name differs case-insensitively from ftRequest's.
                ' Two delayed entries with this QID and the same path add 2 to
                ' NumDelayedRequestQueue, and the scan goes on to the completed and busy queues.
                If ftr.QID = ftRequest.QID AndAlso ftr IsNot ftRequest Then
                    If ftr.IsFolder AndAlso ftr.FileAction = ActionRequests.Create AndAlso ftr.PrimaryFileName = SureSyncTempFolder Then Continue For
                    NumDelayedRequestQueue += 1
                    If ftRequest.Subfolder.ToUpperInvariant <> ftr.Subfolder.ToUpperInvariant OrElse If(ftRequest.PrimaryFileName, "").ToUpperInvariant <> ftr.PrimaryFileName.ToUpperInvariant Then
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"QIDInUseCounts QID in use in m_DelayedRequestQueue. ", True, True)
                        Return True
                    End If
                End If
            Next
            For Each ftr In m_CompletedRequestQueue
                If ftr.QID = ftRequest.QID AndAlso ftr IsNot ftRequest Then
                    NumCompletedRequestQueue += 1
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"QIDInUseCounts QID in use in m_CompletedRequestQueue. ", True, True)
                    Return True
                End If
            Next
            For Each ftr In m_BusyRequests.Values
                If ftr.QID = ftRequest.QID Then
                    NumBusyRequest += 1
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"QIDInUseCounts QID in use in m_BusyRequests. ", True, True)
                    Return True
                End If
            Next

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            LockJrnlQueues.ReleaseMutex()
        End Try
        ' Reached only when no match ended the scan; any delayed-queue counts gathered along the
        ' way stay in the caller's variable even though False is returned.
        Return False
    End Function
    ''' <summary>
    ''' Overload for a bare QID: with no request to exclude, every entry with that QID counts and no
    ''' folder-create entries are skipped. m_CompletedJrnlWork is searched here as well.
    ''' </summary>
    Public Function QIDInUse(QID As Guid) As Boolean
        Dim tmrstart As Integer
        Try
            tmrstart = cSPI.MELRADEXEnter("TaskQueueManager.QIDInUse QID=" & QID.ToString(), LandaRia.MELRADEXBase.EnterExitTraceLevels.spioMethod)
            LockJrnlQueues.WaitOne()
            If QID = Guid.Empty Then Return False
            If m_Terminating Then
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Terminating, so QIDInUse forced True.", True, True)
                Return True
            End If

            For Each ftr In m_JrnlWorkQueue.Values
                If ftr.QID = QID Then
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"QID in use in JrnlWorkQueue. ", True, True)
                    Return True
                End If
            Next
            For Each ftr In m_RequestQueue.Values
                If ftr.QID = QID Then
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"QID in use in RequestQueue. ", True, True)
                    Return True
                End If
            Next
            For Each ftr In m_DelayedRequestQueue
                If ftr.QID = QID Then
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"QID in use in DelayedRequestQueue. ", True, True)
                    Return True
                End If
            Next
            For Each ftr In m_CompletedJrnlWork
                If ftr.QID = QID Then
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"QID in use in CompletedJrnlWork. ", True, True)
                    Return True
                End If
            Next
            For Each ftr In m_CompletedRequestQueue
                If ftr.QID = QID Then
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"QID in use in CompletedRequestQueue. ", True, True)
                    Return True
                End If
            Next
            For Each ftr In m_BusyRequests.Values
                If ftr.QID = QID Then
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"QID in use in BusyRequest. ", True, True)
                    Return True
                End If
            Next

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(tmrstart)
            LockJrnlQueues.ReleaseMutex()
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Returns True when m_QueueIndexes is empty. It also returns True when m_QueueIndexes has
    ''' entries but the busy, request, delayed and completed queues and m_SentToServiceCount are all
    ''' zero; any other state gives False.
    ''' </summary>
    Public Function AllTaskRequestsComplete() As Boolean
        Dim tmrstart As Integer
        Try
            tmrstart = cSPI.MELRADEXEnter("TaskQueueManager.AllTaskRequestsComplete", LandaRia.MELRADEXBase.EnterExitTraceLevels.spioMethod)
            LockJrnlQueues.WaitOne()

            ' Termination short-circuits: the queues are cleared here, with ClearQueues taking the
            ' mutex again on this thread, and completion is reported.
            If m_Terminating Then
                ClearQueues(False)
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Forcing AllTaskRequestsComplete=True because Terminating=True", True, True)
                Return True
            End If

            ' Entries in m_QueueIndexes are what mark task requests as unfinished, unless every
            ' queue is empty (leftovers, below).
            If m_QueueIndexes.Count > 0 Then
                If cSPI.cMELRADEXLog.LogIsActive Then
                    ' The journal queue counts are logged for diagnosis only; the decision below
                    ' rests on the other five counts.
                    cSPI.cMELRADEXLog.InsertMsg($"QueueIndexes={m_QueueIndexes.Count:n0}, " _
                                      & $"JrnlWorkQueueIndexes={m_JrnlWorkQueueIndexes.Count:n0}, JrnlWorkQueue={m_JrnlWorkQueue.Count:n0}, CompletedJrnlWork={m_CompletedJrnlWork.Count:n0}, BusyRequests={m_BusyRequests.Count:n0}" _
                                      & vbCrLf _
                                      & $"SentToService={m_SentToServiceCount:n0}, DelayedRequestQueue={m_DelayedRequestQueue.Count:n0}, RequestQueue={m_RequestQueue.Count:n0}, " _
                                      & $"CompletedRequestQueue={m_CompletedRequestQueue.Count:n0}", True, True)
                End If

                ' JrnlWorkQueue & CompletedJrnlWork pruning is asynchronous and should finish before any request reach this point in the code.
                If m_BusyRequests.Count = 0 AndAlso m_SentToServiceCount = 0 AndAlso m_RequestQueue.Count = 0 AndAlso m_DelayedRequestQueue.Count = 0 AndAlso m_CompletedRequestQueue.Count = 0 Then
                    ' With every queue and the sent count at zero, the remaining index entries
                    ' are leftovers: they are logged (when the log is active) and completion is reported.
                    Dim msg As New Text.StringBuilder(1024)
                    ' Each leftover index entry adds one line, so two entries give two "Unexpected
                    ' QueueIndex" lines; the message is inserted whenever it is non-empty.
                    With msg
                        For Each qikvp As KeyValuePair(Of String, Integer) In m_QueueIndexes
                            .Append("Unexpected QueueIndex Key=")
                            .Append(qikvp.Key)
                            .Append(", Value=")
                            .Append(qikvp.Value)
                            .Append(vbCrLf)
                        Next
                    End With
                    If msg.Length > 0 Then cSPI.cMELRADEXLog.InsertMsg(msg.ToString, True, True)
                    Return True
                End If

                ' m_SentToServiceCount will be >0 if Agent is slow to respond, and no need to keep sending Task Requests.

                ' Since 3712 changes, AllTaskRequestsComplete requires JrnlWorkQueue is empty. Otherwise Protocol version 2 with jrnl cursor checkpoints
                ' may overwrite jrnl changes with older change information in the task requests. This will cause missing jrnl changes and perform actions
                ' that are not at-latest for the file(s). A copy without the latest jrnl data may be copied these these changes are reapplied correctly.
                ' This will also cause duplicate jrnl of changes made by this relation. This may create duplicates, rename etc of task requests or confuse
                ' the analysis stage that is based on a snapshot of the jrnl's latest data. The consequences are that corrective actions may not correct problems
                ' or may try to reverse a change by undoing a change that reversed the delete etc, (no harm done) and/or leave unprocessed jrnl work that needs to
                ' be processed by a scheduled SureSync sync request.
                Return False
            End If

            ' With no index entries the task requests count as complete, whatever the other queues
            ' hold.
            Return True

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(tmrstart)
            LockJrnlQueues.ReleaseMutex()
        End Try
    End Function

    ''' <summary>
    ''' Returns True when m_JrnlWorkQueue is empty; m_CompletedJrnlWork is only logged. As in
    ''' AllTaskRequestsComplete, termination clears all queues and forces True.
    ''' </summary>
    Public Function AllJrnlRequestsComplete() As Boolean
        Dim tmrstart As Integer
        Try
            tmrstart = cSPI.MELRADEXEnter("TaskQueueManager.AllJrnlRequestsComplete", LandaRia.MELRADEXBase.EnterExitTraceLevels.spioMethod)
            LockJrnlQueues.WaitOne()

            If m_Terminating Then
                ClearQueues(False)
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Forcing AllJrnlRequestsComplete=True because Terminating=True", True, True)
                Return True
            End If

            If m_JrnlWorkQueue.Count > 0 Then
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"JrnlWorkQueue.Count={m_JrnlWorkQueue.Count:n0}, " _
                                          & $"CompletedJrnlWork.Count={m_CompletedJrnlWork.Count:n0} ", True, True)
                Return False
            End If

            Return True

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(tmrstart)
            LockJrnlQueues.ReleaseMutex()
        End Try
    End Function

End Class
End Namespace
