' Schedules file task requests, hands them to worker threads, collects them when they finish, and
' filters out file-system change events that the program's own tasks caused. PumpRequests loops on
' m_RequestQueued, caps the number of in-flight requests, and asks GetNextFileTaskRequest for the
' next runnable request; that method parks blocked folder deletes and renames, busy paths and
' throttled copies on m_DelayedRequestQueue. FileTaskRequestComplete records the finish, refreshes
' the self-generated event filter, releases the folder key, and posts the request to
' m_CompletedRequestQueue. A consumer drains that queue with GetCompletedFileTskReq. Queue state
' is shared under the LockJrnlQueues mutex, and the filter maps are shared under
' m_SelfGenChangeEventsLock.
Imports ElvaVo.MELRADEXEnums
Imports System.Threading
Imports SPIComServiceSetLib
Imports LandaRia.MELRADEXBase
Imports ZendaTec
Imports ZendaTec.ActionPath
Imports ZendaTec.FileTaskRequest
Imports ZendaTec.FileTaskRequest.RequestFlags

Namespace SyncQMgrLib
Partial Public Class TaskQueueManager
    Implements IDisposable
    ''' <summary>
    ''' Completion path for one request. Request is ByRef and is set to Nothing here, so the
    ''' caller's variable is cleared once the request is handed on. It does nothing once the program
    ''' is terminating or the queue mutex no longer exists.
    ''' </summary>
    Private Sub FileTaskRequestComplete(ByRef Request As FileTaskRequest)
        Dim LockTaken As Boolean
        Dim EnterTraceIdx As Integer
        Dim RequestForDeletes As FileTaskRequest
        ' Returning here skips the completed queue entirely, so a consumer never sees this request
        ' during shutdown.
        If cSPI.MELRADEX_TerminateProgram OrElse LockJrnlQueues Is Nothing Then
            Exit Sub
        End If
        Try
            EnterTraceIdx = cSPI.MELRADEXEnter("TaskQueueManager.FileTaskRequestComplete")

            ' Keeps a local reference so the code below can still use the request after the
            ' caller's variable has been cleared.
            RequestForDeletes = Request
            Request = Nothing
            If cSPI.cMELRADEXLog.LogIsActive Then _
                cSPI.cMELRADEXLog.InsertMsg("Completed RequestId=" & RequestForDeletes.RequestId.ToString, True, True)

            ' Mark current path as lost
            For Each ActionPath In RequestForDeletes.ActionPaths
                ' Only paths whose result is frFileLostServerCrash are passed to MarkLostPaths,
                ' each with the request's relation index and the path's root index.
                If ActionPath.ActionResult = ActionPath.ActionResults.frFileLostServerCrash Then _
                    MarkLostPaths(RequestForDeletes.IdxRel, ActionPath.RootIndex)
            Next

            ' The finish time is stamped before the filter is updated, and the filter is set with
            ' ForCompletion=True. That changes each successful path's filter expiry from the
            ' far-future value to the current UTC time.
            RequestForDeletes.TaskFinishTime = Date.UtcNow
            SetEventFilter(RequestForDeletes, True)
            ' Everything from here on changes shared queues, so it runs under the journal-queue
            ' mutex. LockTaken records the acquisition so the Finally block releases the mutex
            ' only if it was actually taken.
            LockJrnlQueues.WaitOne()
            LockTaken = True

            ' Folder renames and source deletes are the only requests that hold a key in
            ' m_BusyFolderDeletesAndRenames. The key must be built exactly as
            ' GetNextFileTaskRequest builds it, or the busy entry would never be removed and later
            ' requests on that folder would stay delayed.
            If RequestForDeletes.IsFolder AndAlso
                    (RequestForDeletes.FileAction = FileTaskRequest.ActionRequests.frRename OrElse
                    RequestForDeletes.FileAction = FileTaskRequest.ActionRequests.frSourceDelete) Then
                With RequestForDeletes
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Completed folder delete/rename with RequestId=" & .RequestId.ToString & ", NodeItemId=" & .NodeItemId & ", PrimaryFileName=" & .PrimaryFileName, True, True)
                    Dim FolderKey As String
                    ' The temp folder is keyed by NodeItemId alone, so several temp deletes can
                    ' coexist. A normal folder is keyed by NodeItemId plus its upper-cased name
                    ' and a trailing backslash. For example, NodeItemId "N" with folder "Docs"
                    ' gives the key "NDOCS\".
                    If RequestForDeletes.PrimaryFileName = SureSyncTempFolder Then
                        FolderKey = RequestForDeletes.NodeItemId
                    Else
                        FolderKey = .NodeItemId & .PrimaryFileName.ToUpperInvariant & "\"
                        If m_QueuedFolderDeletes.ContainsKey(FolderKey) Then m_QueuedFolderDeletes.Remove(FolderKey)
                    End If
                    ' Removing this key unblocks any request that GetNextFileTaskRequest delayed
                    ' because this folder delete or rename was active.
                    m_BusyFolderDeletesAndRenames.Remove(FolderKey)
                End With
            End If
            ' A finished request may have been what blocked delayed requests, so the delayed queue
            ' is flagged and requeued before the completion is published.
            TestDelayedRequestQueue = True
            RequeueDelayedRequests()

            ' The request is enqueued and the manual-reset event is set while the mutex is still
            ' held. GetCompletedFileTskReq takes the same mutex, so it sees the entry and the
            ' signal together.
            m_CompletedRequestQueue.Enqueue(RequestForDeletes)
            m_CompletedRequestQueued.Set()

        Catch ex As Exception
            ' The error is attached and rethrown. The Finally block still ends the trace and
            ' releases the mutex if it was taken.
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(EnterTraceIdx)
            If LockTaken Then LockJrnlQueues.ReleaseMutex()
        End Try
    End Sub
    ''' <summary>
    ''' Dispatcher loop, intended to run on its own thread until m_Terminating is set. It waits for
    ''' a signal or a scheduled time, takes the journal-queue mutex, and sends at most one request
    ''' per pass. When a request is sent, the mutex is still held as SendRequestToService is called.
    ''' </summary>
    Private Sub PumpRequests()
        Dim ExitTraceIdx As Integer
        Dim FileTaskRequest As FileTaskRequest
        Dim NextAvailableTime As DateTime
        Dim SleepTime As TimeSpan

        Try
            ' Allow for deep stack traces.
            cSPI.cMELRADEXLog.BufferedLinesMax = 20
            ExitTraceIdx = cSPI.MELRADEXEnter("TaskQueueManager.PumpRequests")

            ' DBDateZero means no scheduled time is known, so the wait below is untimed.
            NextAvailableTime = DBDateZero
            Do ' Loop forever
                cSPI.cMELRADEXLog.BufferedLinesMax = 20
                ' When GetNextFileTaskRequest reported a future start time, the wait is bounded by
                ' it, with a minimum of 500 ms. For example, a request due in 8 s gives an 8 s
                ' wait, and one already past due gives a 500 ms wait. A new signal on
                ' m_RequestQueued ends the wait early.
                If NextAvailableTime <> DBDateZero Then
                    SleepTime = NextAvailableTime - Date.UtcNow
                    If SleepTime.TotalMilliseconds < 500 Then SleepTime = TimeSpan.FromMilliseconds(500)
                    m_RequestQueued.WaitOne(SleepTime)
                Else
                    m_RequestQueued.WaitOne()
                End If

                ' Checked straight after waking, because shutdown sets this flag and signals the
                ' event to end the loop.
                If m_Terminating Then Exit Do

                LockJrnlQueues.WaitOne()
                ' At the in-flight limit the event is reset so the next pass blocks rather than
                ' spinning. NextAvailableTime keeps its previous value, so that pass may still
                ' wake on a timeout.
                If m_SentToServiceCount >= MaxThreadPoolSize Then
                    m_RequestQueued.Reset()
                    LockJrnlQueues.ReleaseMutex()
                    Continue Do
                End If

                ' Returns Nothing when the queue is empty, terminating, or its head is not yet
                ' due. In the not-yet-due case, NextAvailableTime receives the head's
                ' WhenToProcess.
                FileTaskRequest = GetNextFileTaskRequest(NextAvailableTime)
                ' Termination can be set inside GetNextFileTaskRequest's error handler, so it is
                ' checked again before anything is sent.
                If m_Terminating Then
                    LockJrnlQueues.ReleaseMutex()
                    Exit Do
                End If

                ' The in-flight count is raised before sending, so the capacity check on later
                ' passes includes this request.
                If Not FileTaskRequest Is Nothing Then
                    Interlocked.Increment(m_SentToServiceCount)
                    cSPI.cMELRADEXLog.InsertMsg(
                        String.Format(
                            "Queuing to worker thread: FileAction={0}, RequestId={1}, m_RequestQueue.Count={2:n0}" &
                            Environment.NewLine &
                            "m_DelayedRequestQueue.Count={3:n0}, m_BusyRequests.Count={4:n0}, m_SentToServiceCount={5:n0}",
                            FileTaskRequest.FileAction.ToString,
                            FileTaskRequest.RequestId.ToString,
                            m_RequestQueue.Count,
                            m_DelayedRequestQueue.Count,
                            m_BusyRequests.Count,
                            m_SentToServiceCount), True, True)
                    ' Buffered trace lines are set to 0 just before each send, which is why the
                    ' loop sets them back to 20 at the top of every pass.
                    cSPI.cMELRADEXLog.BufferedLinesMax = 0
                    SendRequestToService(FileTaskRequest)
                Else
                    LockJrnlQueues.ReleaseMutex()
                End If
            Loop

        Catch ex As Exception
            ' Any unexpected error ends the dispatcher. It also marks the whole program and this
            ' manager as terminating, so the other methods stop accepting work.
            SPI_AssertNotify(ex, "", "")
            cSPI.cMELRADEXLog.DumpWrapTrace()
            cSPI.MELRADEX_TerminateProgram = True
            m_Terminating = True

        Finally
            cSPI.MELRADEXExit(ExitTraceIdx)
            ' The thread is released in Finally, so this runs on both normal exit and error exit.
            cSPI.ThreadRelease()
        End Try

    End Sub
    ''' <summary>
    ''' Pops entries from the head of m_RequestQueue until one can run now, and returns it with
    ''' TaskStartTime set. Blocked entries are moved to the tail of m_DelayedRequestQueue and the
    ''' loop moves to the next head. Called with LockJrnlQueues held. It returns Nothing, and resets
    ''' m_RequestQueued, when the queue is empty, terminating, or the head is not yet due.
    ''' </summary>
    Private Function GetNextFileTaskRequest(ByRef NextAvailTime As DateTime) As FileTaskRequest
        Dim ExitTraceIdx As Integer
        Dim CandidateRequest As FileTaskRequest = Nothing

        ' Reset on every call, so a stale time from an earlier call never survives a call that
        ' returns a request.
        NextAvailTime = DBDateZero
        Try
            ExitTraceIdx = cSPI.MELRADEXEnter("TaskQueueManager.GetNextFileTaskRequest")
            Do
                ' Exit Try jumps past the TaskStartTime assignment straight to Return, so Nothing
                ' is returned.
                If m_Terminating OrElse m_TerminatingRelation Then
                    If cSPI.cMELRADEXLog.LogIsActive Then _
                        cSPI.cMELRADEXLog.InsertMsg("m_Terminating=" & m_Terminating & ", m_TerminatingRelation=" & m_TerminatingRelation, True, True)
                    m_RequestQueued.Reset()
                    Exit Try
                End If

                If m_RequestQueue.Count = 0 Then
                    If cSPI.cMELRADEXLog.LogIsActive Then _
                        cSPI.cMELRADEXLog.InsertMsg("RequestQueue is empty.", True, True)
                    m_RequestQueued.Reset()
                    Exit Try
                End If

                ' Only the first entry is examined, so a not-yet-due head holds back every entry
                ' after it until the head becomes due.
                CandidateRequest = m_RequestQueue.Values(0)
                ' There is a 1 s tolerance: a request due within the next second is taken now. For
                ' example, WhenToProcess = now + 0.6 s runs, while now + 1.5 s is reported back as
                ' NextAvailTime.
                If CandidateRequest.WhenToProcess > Date.UtcNow.AddSeconds(1) Then
                    NextAvailTime = CandidateRequest.WhenToProcess
                    m_RequestQueued.Reset()
                    CandidateRequest = Nothing
                    If cSPI.cMELRADEXLog.LogIsActive Then _
                        cSPI.cMELRADEXLog.InsertMsg( _
                            String.Format(
                                "Next request scheduled to run at LocalTime={0:yyyy-MM-dd HH:mm:ss}, m_RequestQueue.Count={1:n0}, m_DelayedRequestQueue.Count={2:n0}",
                                NextAvailTime.ToLocalTime,
                                m_RequestQueue.Count,
                                m_DelayedRequestQueue.Count), True, True)
                    Exit Try
                End If
                ' The head is removed before any blocking test. That way each Continue Do below
                ' makes progress, and every deferred request ends up on the delayed queue instead
                ' of being lost.
                m_RequestQueue.Remove(m_RequestQueue.Keys(0))

                ' Folder renames and source deletes face three blocking checks before they may
                ' run: a pending scan, a child item in use, and any busy request under the folder.
                If CandidateRequest.IsFolder Then
                    If CandidateRequest.FileAction = FileTaskRequest.ActionRequests.frRename OrElse
                            CandidateRequest.FileAction = FileTaskRequest.ActionRequests.frSourceDelete Then
                        ' In this branch only, TestDelayedRequestQueue is not set.
                        If ptrAnyScanPending(CandidateRequest) Then
                            m_DelayedRequestQueue.AddLast(CandidateRequest)
                            If cSPI.cMELRADEXLog.LogIsActive Then _
                                cSPI.cMELRADEXLog.InsertMsg("Scan pending for folder or subfolder. QID=" & CandidateRequest.QID.ToString & " placed on DelayedRequestQueue, Count=" & m_DelayedRequestQueue.Count.ToString("n0") & ", RequestId=" & CandidateRequest.RequestId.ToString, True, True)
                            CandidateRequest = Nothing
                            Continue Do

                        ElseIf ChildItemInUse(CandidateRequest, False, True) Then
                            m_DelayedRequestQueue.AddLast(CandidateRequest)
                            TestDelayedRequestQueue = True
                            If cSPI.cMELRADEXLog.LogIsActive Then _
                            cSPI.cMELRADEXLog.InsertMsg("Child item in use. RequestId=" & CandidateRequest.RequestId.ToString & " placed on DelayedRequestQueue, Count=" & m_DelayedRequestQueue.Count.ToString("n0"), True, True)
                            CandidateRequest = Nothing
                            Continue Do

                        Else
                            ' A busy request lies inside this folder when its NodeItemId starts
                            ' with the folder key. For example, NodeItemId "N" with folder "Docs"
                            ' matches busy IDs that begin with "NDOCS\", which also covers nested
                            ' subfolders.
                            For Each CheckRequest As FileTaskRequest In m_BusyRequests.Values
                                If CheckRequest.NodeItemId.StartsWith(CandidateRequest.NodeItemId & CandidateRequest.PrimaryFileName.ToUpperInvariant & "\") Then
                                    If cSPI.cMELRADEXLog.LogIsActive Then _
                                    cSPI.cMELRADEXLog.InsertMsg("Placed on DelayedRequestQueue because active task found in folder or subfolder for NodeItemId=" & CandidateRequest.NodeItemId, True, True)
                                    m_DelayedRequestQueue.AddLast(CandidateRequest)
                                    TestDelayedRequestQueue = True
                                    CandidateRequest = Nothing
                                    Continue Do
                                End If
                            Next

                            ' If permanent folder, there can only be one delete/rename at a time.
                            ' If SureSync Temp folder, a file in temp has the computer name as the file name. There can be more than one.
                            With CandidateRequest
                                Dim FolderKey As String
                                ' Same key rule as FileTaskRequestComplete, which removes this
                                ' entry. The two must stay identical.
                                If CandidateRequest.PrimaryFileName = SureSyncTempFolder Then
                                    FolderKey = CandidateRequest.NodeItemId
                                Else
                                    FolderKey = CandidateRequest.NodeItemId & CandidateRequest.PrimaryFileName.ToUpperInvariant & "\"
                                End If
                                ' Only one delete or rename runs per key. A second request for the
                                ' same folder waits on the delayed queue until completion removes
                                ' the key.
                                If m_BusyFolderDeletesAndRenames.ContainsKey(FolderKey) Then
                                    If cSPI.cMELRADEXLog.LogIsActive Then _
                                        cSPI.cMELRADEXLog.InsertMsg("Moved to DelayedRequestQueue because folder delete/rename is already active blocking RequestId=" & .RequestId.ToString & ", NodeItemId=" & .NodeItemId & ", PrimaryFileName=" & .PrimaryFileName, True, True)
                                    m_DelayedRequestQueue.AddLast(CandidateRequest)
                                    TestDelayedRequestQueue = True
                                    CandidateRequest = Nothing
                                    Continue Do
                                Else
                                    If cSPI.cMELRADEXLog.LogIsActive Then _
                                        cSPI.cMELRADEXLog.InsertMsg("Selecting folder delete/rename with RequestId=" & .RequestId.ToString & ", NodeItemId=" & .NodeItemId & ", PrimaryFileName=" & .PrimaryFileName, True, True)
                                    ' The key is claimed here, before dispatch. Exit Do then skips
                                    ' the throttle checks below for this folder request.
                                    m_BusyFolderDeletesAndRenames.Add(FolderKey, CandidateRequest.RequestId)
                                End If
                            End With
                            Exit Do
                        End If
                    End If
                End If

                ' Applies to every request that reaches this point, which includes files and
                ' folder requests of other actions. A true result from IsBusyFolderDeleteOrRename
                ' defers the request.
                If IsBusyFolderDeleteOrRename(CandidateRequest, True) Then
                    If cSPI.cMELRADEXLog.LogIsActive Then _
                        cSPI.cMELRADEXLog.InsertMsg("Moved to DelayedRequestQueue because IsBusyFolderDelete=True. RequestId=" & CandidateRequest.RequestId.ToString & ", NodeItemId=" & CandidateRequest.NodeItemId & ", PrimaryFileName=" & CandidateRequest.PrimaryFileName, True, True)
                    m_DelayedRequestQueue.AddLast(CandidateRequest)
                    TestDelayedRequestQueue = True
                    CandidateRequest = Nothing
                    Continue Do
                End If

                ' Throttle DelayFileCopy
                If m_AllowDiskBusyThrottle AndAlso
                        CandidateRequest.IsCopyAction Then
                    ' Copy throttling applies only when disk-busy throttling is enabled. A copy is
                    ' deferred if any target path with a Copy result belongs to a service that
                    ' currently reports DelayFileCopies.
                    Dim DelayFileCopy As Boolean = False
                    For Each ActionPath In CandidateRequest.ActionPaths
                        With ActionPath
                            If .ActionResult = ActionResults.Copy Then
                                ' The service is looked up by the path's upper-cased server name,
                                ' and the result is used without a check for Nothing.
                                If m_ComServiceSet.FindServiceByComputerName(.ComServerNameUpper).DelayFileCopies Then
                                    If cSPI.cMELRADEXLog.LogIsActive Then _
                                        cSPI.cMELRADEXLog.InsertMsg(
                                            String.Format(
                                                "Moved to DelayedRequestQueue because {3} set DelayFileCopies. RequestId={0}, NodeItemId={1}, PrimaryFileName={2}",
                                                CandidateRequest.RequestId,
                                                CandidateRequest.NodeItemId,
                                                CandidateRequest.PrimaryFileName,
                                                .ComServerName), True, True)
                                    DelayFileCopy = True
                                    ' The DelayFileCopy flag is stored on the request itself, so
                                    ' it is still set when the request later leaves the delayed
                                    ' queue.
                                    CandidateRequest.Flags = CandidateRequest.Flags Or RequestFlags.DelayFileCopy
                                    Exit For
                                End If
                            End If
                        End With
                    Next
                    If DelayFileCopy Then
                        m_DelayedRequestQueue.AddLast(CandidateRequest)
                        TestDelayedRequestQueue = True
                        CandidateRequest = Nothing
                        Continue Do
                    End If
                End If
                Exit Do
            Loop

            ' This is reached only when the loop ends with a chosen request, because every path
            ' that leaves CandidateRequest as Nothing either exits the Try or continues the loop.
            CandidateRequest.TaskStartTime = Date.UtcNow

        Catch ex As Exception
            SPI_AssertNotify(ex, "", "")
            cSPI.cMELRADEXLog.DumpWrapTrace()
            cSPI.MELRADEX_TerminateProgram = True
            m_Terminating = True

        Finally
            cSPI.MELRADEXExit(ExitTraceIdx)
        End Try
        Return CandidateRequest

    End Function
    ''' <summary>
    ''' Polls the completed-queue event without blocking. The event is manual-reset, so reading it
    ''' does not clear it; only GetCompletedFileTskReq resets it once the queue is empty.
    ''' </summary>
    Public ReadOnly Property CompletedRequestAvailable As Boolean
        Get
            Return m_CompletedRequestQueued.WaitOne(0)
        End Get
    End Property
    ''' <summary>
    ''' Exposes the same event so a consumer can wait on it, for example with WaitHandle.WaitAny,
    ''' instead of polling.
    ''' </summary>
    Public ReadOnly Property CompletedRequestReady As ManualResetEvent
        Get
            Return m_CompletedRequestQueued
        End Get
    End Property
    ''' <summary>
    ''' Consumer side of the completed queue. Under the journal mutex it dequeues until it finds a
    ''' request whose queue-index counts are both present, decrements those counts, and returns that
    ''' request. It returns Nothing if the queue runs out first.
    ''' </summary>
    Public Function GetCompletedFileTskReq() As FileTaskRequest
        Dim CompletedTaskRequest As FileTaskRequest = Nothing
        Try
            LockJrnlQueues.WaitOne()

            ' The loop goes on while the result is Nothing, so a request rejected by either index
            ' check is discarded and the next one is tried.
            While m_CompletedRequestQueue.Count <> 0 AndAlso
                    CompletedTaskRequest Is Nothing

                CompletedTaskRequest = m_CompletedRequestQueue.Dequeue
                With CompletedTaskRequest
                    ' m_QueueIndexes acts as a reference count per NodeItemId and per NodeItemId
                    ' plus upper-cased file name. A count is removed when it reaches 0. For
                    ' example, a count of 2 becomes 1 and stays; a count of 1 becomes 0 and is
                    ' removed.
                    If m_QueueIndexes.ContainsKey(.NodeItemId) Then
                        m_QueueIndexes(.NodeItemId) -= 1
                        If m_QueueIndexes(.NodeItemId) = 0 Then
                            m_QueueIndexes.Remove(.NodeItemId)
                            If cSPI.cMELRADEXLog.LogIsActive Then _
                                cSPI.cMELRADEXLog.InsertMsg("Removing QueueIndex for NodeItemId=" & .NodeItemId, True, True)
                        End If
                    Else
                        cSPI.cMELRADEXLog.InsertMsg("QueueIndex NodeItemId not found=" & .NodeItemId, True, True)
                        ' The request is rejected here, but the file-key count below is still
                        ' decremented for it.
                        CompletedTaskRequest = Nothing
                    End If

                    Dim FileKey As String
                    ' The file key has no trailing backslash, unlike the folder keys used for busy
                    ' deletes and renames.
                    FileKey = .NodeItemId & .PrimaryFileName.ToUpperInvariant
                    If m_QueueIndexes.ContainsKey(FileKey) Then
                        m_QueueIndexes(FileKey) -= 1
                        If m_QueueIndexes(FileKey) = 0 Then
                            m_QueueIndexes.Remove(FileKey)
                            If cSPI.cMELRADEXLog.LogIsActive Then _
                                cSPI.cMELRADEXLog.InsertMsg("Removing QueueIndex for FileKey=" & FileKey, True, True)
                        End If
                    Else
                        cSPI.cMELRADEXLog.InsertMsg("QueueIndex FileKey not found=" & FileKey, True, True)
                        CompletedTaskRequest = Nothing
                    End If

                End With
            End While

            ' The event is reset only when nothing remains. If the loop stopped with entries still
            ' queued, the event stays set so the consumer calls again.
            If m_CompletedRequestQueue.Count = 0 Then m_CompletedRequestQueued.Reset()
            ' Consuming a completion may unblock delayed requests, so they are requeued while the
            ' mutex is still held.
            RequeueDelayedRequests()

        Catch ex As Exception
            Throw

        Finally
            ' RemoveFileId runs only for a request that is actually returned and has a
            ' FileActionsRow. That row is cast to SyncSQLDBLib.FileAction to read its FileId.
            If CompletedTaskRequest IsNot Nothing AndAlso CompletedTaskRequest.FileActionsRow IsNot Nothing Then RemoveFileId(CType(CompletedTaskRequest.FileActionsRow, SyncSQLDBLib.FileAction).FileId)
            LockJrnlQueues.ReleaseMutex()
        End Try
        Return CompletedTaskRequest
    End Function
    ''' <summary>
    ''' Drops every filter for every relation and root. After this, SearchEventFilter returns False
    ''' for all events until SetEventFilter adds entries again.
    ''' </summary>
    Public Sub ClearEventFilter()
        Dim EnterTraceIdx As Integer

        Try
            EnterTraceIdx = cSPI.MELRADEXEnter("TaskQueueManager.ClearEventFilter")

            SyncLock m_SelfGenChangeEventsLock
                m_SelfGenEventRoots.Clear()
            End SyncLock

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(EnterTraceIdx)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True when a file-system change event should be treated as caused by this program. An
    ''' exact match on the upper-cased subpath counts if it has not expired. An ancestor folder
    ''' counts only if it is marked as a folder truncation, or as a folder security change while the
    ''' event is a security-only change. Expired entries met along the way are removed.
    ''' </summary>
    Public Function SearchEventFilter(RelIdx As Integer,
                                      RootIndex As Integer,
                                      Subpath As String,
                                      EventTime As DateTime,
                                      USN_ReasonCode As USN_ReasonCodes) As Boolean
        Dim EnterTraceIdx As Integer
        Dim SelfGenEventRoot As SelfGenEventRoot = Nothing
        Dim RelRoot As Long
        Dim SelfGenEvent As SelfGenEventRoot.SelfGenEvent = Nothing

        Try
            EnterTraceIdx = cSPI.MELRADEXEnter("TaskQueueManager.SearchEventFilter")

            ' The relation and root indexes are packed into one Long key, with the relation in the
            ' high 32 bits. For example, RelIdx=3 and RootIndex=5 give 3×2^32+5 = 12884901893.
            RelRoot = CLng(RelIdx) << 32 Or CLng(RootIndex)
            SyncLock m_SelfGenChangeEventsLock
                ' Exit Try with the function result unset returns False, so an event under a root
                ' with no filters is never suppressed.
                If Not m_SelfGenEventRoots.TryGetValue(RelRoot, SelfGenEventRoot) Then Exit Try
                ' Keys are stored upper-cased without a trailing backslash, so lookups are
                ' case-insensitive and "A\B\" matches "A\B".
                Subpath = Cspi.MELRADEX_NoBackslashAtEnd(Subpath).ToUpperInvariant

                If SelfGenEventRoot.SelfGenChangeEvents.TryGetValue(Subpath, SelfGenEvent) Then
                    ' An entry expires when the event is later than its ExpireTime. Entries
                    ' stamped with the far-future value at task start therefore match until
                    ' completion rewrites them with the finish time.
                    If EventTime > SelfGenEvent.ExpireTime Then
                        If cSPI.cMELRADEXLog.LogIsActive Then _
                            cSPI.cMELRADEXLog.InsertMsg(
                                String.Format(
                                    "Removing obsolete filter for RelIdx={0}, RootIndex={1}, SubPath={2}, ExpireTime={3:yyyy-MM-dd HH:mm:ss}, NewEventTime={4:yyyy-MM-dd HH:mm:ss}, ",
                                    RelIdx,
                                    RootIndex,
                                    Subpath,
                                    SelfGenEvent.ExpireTime.ToLocalTime,
                                    EventTime.ToLocalTime), True, True)
                        SelfGenEventRoot.SelfGenChangeEvents.Remove(Subpath)
                    Else
                        SearchEventFilter = True
                        Exit Try
                    End If
                End If
                ' Each pass replaces Subpath with the directory part returned by
                ' MELRADEX_GetDirFromPath and checks that entry. The walk returns False once the
                ' result is shorter than 2 characters.
                Do
                    Subpath = cSPI.MELRADEX_GetDirFromPath(Subpath, False)
                    If Len(Subpath) < 2 Then Exit Try
                    If SelfGenEventRoot.SelfGenChangeEvents.TryGetValue(Subpath, SelfGenEvent) Then
                        If EventTime > SelfGenEvent.ExpireTime Then
                            If cSPI.cMELRADEXLog.LogIsActive Then _
                                cSPI.cMELRADEXLog.InsertMsg(
                                    String.Format(
                                        "Removing obsolete filter for RelIdx={0}, RootIndex={1}, SubPath={2}, ExpireTime={3:yyyy-MM-dd HH:mm:ss}, NewEventTime={4:yyyy-MM-dd HH:mm:ss}, ",
                                        RelIdx,
                                        RootIndex,
                                        Subpath,
                                        SelfGenEvent.ExpireTime.ToLocalTime,
                                        EventTime.ToLocalTime), True, True)
                            SelfGenEventRoot.SelfGenChangeEvents.Remove(Subpath)
                        Else
                            ' If not rename only, folder truncates include both the Folder and SubFolderSecurityChange events.
                            Dim FolderChangeMask As USN_ReasonCodes =
                                Not (USN_ReasonCodes.SecurityChange Or USN_ReasonCodes.Close)
                            ' The mask keeps every reason bit except SecurityChange and Close. A
                            ' reason of SecurityChange alone, or SecurityChange|Close, qualifies.
                            ' SecurityChange together with any other bit does not, and neither
                            ' does a reason without SecurityChange.
                            Dim IncludeSubfolderSecurityChange As Boolean =
                                (USN_ReasonCode And USN_ReasonCodes.SecurityChange) <> 0 AndAlso
                                (USN_ReasonCode And FolderChangeMask) = 0 AndAlso
                                SelfGenEvent.IsFolderSecurityChange

                            ' An unexpired ancestor that fails both tests is skipped, and the walk
                            ' moves to the next ancestor.
                            If SelfGenEvent.IsFolderTrunc OrElse
                                    IncludeSubfolderSecurityChange Then Exit Do
                        End If
                    End If
                Loop
                SearchEventFilter = True
            End SyncLock

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(EnterTraceIdx)
        End Try
    End Function
    ''' <summary>
    ''' Adds, refreshes or removes filter entries for each target path of a request that carries the
    ''' SelfGeneratedEvent flag. With ForCompletion=False, successful paths are filtered until the
    ''' far-future time. With ForCompletion=True, entries are stamped with the finish time, or
    ''' removed when the path did not succeed.
    ''' </summary>
    Private Sub SetEventFilter(ftRequest As FileTaskRequest,
                               ForCompletion As Boolean)
        Dim EnterTraceIdx As Integer
        Dim SelfGenEventRoot As SelfGenEventRoot
        Dim RelRoot As Long
        Dim Subpath As String
        Dim EventTime As DateTime
        Dim AllowAddFilter As Boolean

        Try
            EnterTraceIdx = cSPI.MELRADEXEnter("TaskQueueManager.SetEventFilter")

            With ftRequest
                ' Ignoring TempFileRemove, FolderTempRemove and TempBackupRemove, because the path is already gone.
                Select Case .FileAction
                    ' These four actions return before the lock is taken, so they never touch the
                    ' filter.
                    Case ActionRequests.frTempFileRemove, ActionRequests.frFolderTempRemove, ActionRequests.frTempBackupRemove, ActionRequests.frHistSafeCopyRemove
                        Exit Sub
                    Case Else
                        ' Process all other request types.
                End Select

                SyncLock m_SelfGenChangeEventsLock
                    For Each ActionPath In .ActionPaths
                        With ActionPath
                            If .IsSourcePath Then
                                If Not .SuperOpenParams Is Nothing AndAlso
                                        (.SuperOpenParams.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.ioReq2_SrcAccessDate) <> 0 Then
                                End If

                            ElseIf (.Flags And PathActionFlags.SelfGeneratedEvent) <> 0 Then
                                ' Don't set the filter unless the operation succeeded and the event was generated. ActionResults.frFailed indicates not to try again.
                                AllowAddFilter = True
                                ' On completion, a None result skips the path and leaves its entry
                                ' as it was. Copy and Success refresh it. Any other result turns
                                ' the update into a removal of all four related keys.
                                If ForCompletion Then
                                    Select Case ActionPath.ActionResult
                                        Case ActionResults.None
                                            Continue For
                                        Case ActionResults.Copy, ActionResults.Success
                                        Case Else
                                            AllowAddFilter = False
                                    End Select
                                ElseIf ActionPath.ActionResult <> ActionResults.Copy AndAlso
                                        ActionPath.ActionResult <> ActionResults.Success Then
                                    Continue For
                                End If

                                ' The expiry chosen here is compared in SearchEventFilter against
                                ' each incoming event's time, so on completion only events stamped
                                ' after this moment stop matching.
                                If ForCompletion Then
                                    EventTime = Date.UtcNow
                                Else
                                    ' This prevents other tasks from deleteing the filter until the current task is complete.
                                    EventTime = DBDateSafeMax
                                End If

                                ' Same packing as SearchEventFilter. The root entry is created on
                                ' first use and is not removed in this file.
                                RelRoot = CLng(ftRequest.IdxRel) << 32 Or CLng(ActionPath.RootIndex)
                                If Not m_SelfGenEventRoots.TryGetValue(RelRoot, SelfGenEventRoot) Then
                                    SelfGenEventRoot = New SelfGenEventRoot
                                    With SelfGenEventRoot
                                        .RelIdx = ftRequest.IdxRel
                                        .RootIdx = ActionPath.RootIndex
                                    End With
                                    m_SelfGenEventRoots.Add(RelRoot, SelfGenEventRoot)
                                End If

                                ' This path name
                                Subpath = (ftRequest.Subfolder & ActionPath.FileName).ToUpperInvariant
                                ' The path itself is flagged as a folder truncation only for an
                                ' exclusive rename of a directory, and as a folder security change
                                ' only for a folder security request that has a descriptor. Only
                                ' these flags let SearchEventFilter match the path's descendants.
                                UpdateFilterItem(SelfGenEventRoot, Subpath, EventTime, AllowAddFilter,
                                                ftRequest.IsFolder AndAlso
                                                    ftRequest.FileAction = ActionRequests.frRename AndAlso
                                                    (.Flags And ZendaTec.ActionPath.PathActionFlags.Exclusive) <> 0 AndAlso
                                                    (.SuperOpenParams.CurAttributes And System.IO.FileAttributes.Directory) <> 0,
                                                ftRequest.IsFolder AndAlso
                                                ftRequest.FileAction = ActionRequests.frSecurity AndAlso
                                                .SuperOpenParams.SecurityDescriptor IsNot Nothing)

                                ' Parent folder name
                                Subpath = Cspi.MELRADEX_NoBackslashAtEnd(ftRequest.Subfolder).ToUpperInvariant
                                ' The parent folder and both rename names are filtered with no
                                ' flags, so they match only exact events on those paths.
                                UpdateFilterItem(SelfGenEventRoot, Subpath, EventTime, AllowAddFilter, False, False)
                                ' For renames, the new name and its parent folder receive the same
                                ' expiry, because the rename also raises events on the
                                ' destination.
                                If Len(ActionPath.NewFileName) > 0 Then
                                    ' This path rename 
                                    Subpath = Cspi.MELRADEX_NoBackslashAtEnd(ActionPath.NewFileName).ToUpperInvariant
                                    UpdateFilterItem(SelfGenEventRoot, Subpath, EventTime, AllowAddFilter, False, False)
                                    ' Parent folder of path rename
                                    Subpath = cSPI.MELRADEX_GetDirFromPath(ActionPath.NewFileName, False).ToUpperInvariant
                                    UpdateFilterItem(SelfGenEventRoot, Subpath, EventTime, AllowAddFilter, False, False)
                                End If
                            End If
                        End With
                    Next
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("Total active filters=" & SelfGenChangeEventsCount.ToString("n0"), True, True)
                    End If

                End SyncLock
            End With
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(EnterTraceIdx)
        End Try
    End Sub
    ''' <summary>
    ''' Applies one filter change under the caller's lock. An existing key is refreshed when allowed
    ''' and removed when not. A missing key is added only when allowed. It also keeps the root's
    ''' earliest expiry and its expiry queue up to date.
    ''' </summary>
    Private Sub UpdateFilterItem(SelfGenEventRoot As SelfGenEventRoot,
                                 Subpath As String,
                                 EventTime As DateTime,
                                 AllowAddFilter As Boolean,
                                 IsFolderTrunc As Boolean,
                                 IsFolderSecurityChange As Boolean)
        Dim SelfGenChangeEvents As SelfGenEventRoot
        Dim SelfGenEvent As SelfGenEventRoot.SelfGenEvent
        SelfGenChangeEvents = SelfGenEventRoot

        SelfGenEvent = Nothing
        If SelfGenChangeEvents.SelfGenChangeEvents.TryGetValue(Subpath, SelfGenEvent) Then
            If AllowAddFilter Then
                ' Rewriting with the same time does nothing. This also avoids enqueuing the
                ' subpath again when the completion time happens to equal the stored one.
                If SelfGenEvent.ExpireTime <> EventTime Then
                    If cSPI.cMELRADEXLog.LogIsActive Then _
                        cSPI.cMELRADEXLog.InsertMsg( _
                            String.Format(
                                "UpdateFilterItem Updating RelIdx={0}, RootIdx={1}, Subpath={2}, EventTime.ToLocalTime={3:yyyy-MM-dd HH:mm:ss}, IsFolderTrunc={4}, IsFolderSecurityChange={5}",
                                SelfGenEventRoot.RelIdx,
                                SelfGenEventRoot.RootIdx,
                                Subpath,
                                EventTime.ToLocalTime,
                                IsFolderTrunc,
                                IsFolderSecurityChange), True, True)
                    ' The flags are only ever raised here, never cleared, so a later plain update
                    ' keeps an earlier truncation or security mark.
                    If IsFolderTrunc Then SelfGenChangeEvents.SelfGenChangeEvents(Subpath).IsFolderTrunc = True
                    If IsFolderSecurityChange Then SelfGenChangeEvents.SelfGenChangeEvents(Subpath).IsFolderSecurityChange = True
                    SelfGenChangeEvents.SelfGenChangeEvents(Subpath).ExpireTime = EventTime
                    ' NextSelfChangeExpire only ever moves earlier here, so it holds the soonest
                    ' expiry written through this method.
                    If EventTime < SelfGenChangeEvents.NextSelfChangeExpire Then SelfGenChangeEvents.NextSelfChangeExpire = EventTime
                    ' Only finite expiries are queued. Start-of-task entries at DBDateSafeMax stay
                    ' off the expiry queue until completion rewrites them.
                    If EventTime < DBDateSafeMax Then SelfGenChangeEvents.NextSelfGenExpires.Enqueue(Subpath)
                End If
            Else
                If cSPI.cMELRADEXLog.LogIsActive Then _
                    cSPI.cMELRADEXLog.InsertMsg(
                        String.Format(
                            "UpdateFilterItem removing RelIdx={0}, RootIdx={1}, Subpath={2}",
                            SelfGenEventRoot.RelIdx,
                            SelfGenEventRoot.RootIdx,
                            Subpath), True, True)
                ' Removing a missing key would be a no-op, but this branch only runs when the key
                ' exists.
                SelfGenChangeEvents.SelfGenChangeEvents.Remove(Subpath)
            End If
        ElseIf AllowAddFilter Then
            If cSPI.cMELRADEXLog.LogIsActive Then _
                cSPI.cMELRADEXLog.InsertMsg(
                    String.Format(
                        "UpdateFilterItem Adding RelIdx={0}, RootIdx={1}, Subpath={2}, EventTime.ToLocalTime={3:yyyy-MM-dd HH:mm:ss}, IsFolderTrunc={4}, IsFolderSecurityChange={5}",
                        SelfGenEventRoot.RelIdx,
                        SelfGenEventRoot.RootIdx,
                        Subpath,
                        EventTime.ToLocalTime,
                        IsFolderTrunc,
                        IsFolderSecurityChange), True, True)
            ' A new entry takes the flags and expiry exactly as passed.
            Dim NewEvent As New SelfGenEventRoot.SelfGenEvent With {
                .IsFolderTrunc = IsFolderTrunc,
                .IsFolderSecurityChange = IsFolderSecurityChange,
                .ExpireTime = EventTime}
            SelfGenChangeEvents.SelfGenChangeEvents.Add(Subpath, NewEvent)
            If EventTime < SelfGenChangeEvents.NextSelfChangeExpire Then SelfGenChangeEvents.NextSelfChangeExpire = EventTime
            ' As with updates, only entries with a finite expiry join NextSelfGenExpires.
            If EventTime < DBDateSafeMax Then SelfGenChangeEvents.NextSelfGenExpires.Enqueue(Subpath)
        End If
    End Sub

End Class
End Namespace
