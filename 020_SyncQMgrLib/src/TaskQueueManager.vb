' Queues file task requests under the shared LockJrnlQueues mutex and hands them to worker tasks.
' QueueFileTaskRequest stamps each request, counts it per file and per node in m_QueueIndexes, and
' may merge it into a request already queued for the same file. Requests for folder deletes of
' SureSyncTempFolder can be diverted to m_DelayedRequestQueue; all others go into m_RequestQueue
' under a key of WhenToProcess plus a running suffix. PathRestored moves requests parked at
' DBDateSafeMax for one IdxRel back to the present in both m_RequestQueue and m_JrnlWorkQueue.
' SendRequestToService expects its caller to hold LockJrnlQueues and releases it exactly once on
' every path, either before starting worker tasks or in its Finally block.
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports LandaRia
Imports ElvaVo
Imports ZendaTec
Imports SPIComServiceSetLib
Imports System.Diagnostics


Namespace SyncQMgrLib

    Partial Public Class TaskQueueManager
        Implements IDisposable

        Private Const ModuleName As String = "TaskQueueManager"

        ''' <summary>Pointer to the function in ServiceEngine class to release a file lock.</summary>
        Public ptrReleaseFileLock As TaskQueueManager.ReleaseFileLock

        ''' <summary>Thread to pump requests from the JrnlEventRequestQueue when work is done.</summary>
        Private m_PumpReqThread As Thread

        ''' <summary>Pointer to the function in ServiceEngine class to determine if any scan is 
        ''' currently pending. If any scan is pending when the existing bulk load queue is completed
        ''' successfully, the bulk load queue is marked as completed. Then no other bulk load queue
        ''' is initiated until after the next scan is completed. This is needed to ensure that 
        ''' bulk load events, created when jobs or other actions are changed, are not lost, such as, 
        ''' adding or deleting a folder to a backup, that must be reflected in the journal scan.
        ''' Such a job change action will likely generate bulk load events after (but almost simult-
        ''' aneously with) the launch of another bulk load cycle with the scan that initiated the
        ''' journal scan. These bulk load events are not necessary since a scan is about to happen
        ''' and they could cause changed folder names to miss certain journal events, since some
        ''' may have been generated before those folder names were changed in the journal scan.</summary>
        Public ptrAnyScanPending As AnyScanPending

        ''' <summary>
        ''' Set to True here whenever a request is placed on m_DelayedRequestQueue or is completed
        ''' because it has no pending target path. No code shown here sets it back to False.
        ''' </summary>
        Private _TestDelayedRequestQueue As Boolean

        Public Property TestDelayedRequestQueue() As Boolean
            Get
                Return _TestDelayedRequestQueue
            End Get
            Set(value As Boolean)
                _TestDelayedRequestQueue = value
            End Set
        End Property

        Private Shared _cTaskQueueManager As TaskQueueManager
        Friend Shared ReadOnly Property cTaskQueueManager() As TaskQueueManager
            Get
                Return _cTaskQueueManager
            End Get
        End Property

        Public ReadOnly Property LockJrnlQueues() As MELRADEXMutexTraced
            Get
                Return _LockJrnlQueues
            End Get
        End Property
        Public ReadOnly Property Terminating As Boolean
            Get
                Return m_Terminating
            End Get
        End Property
        ''' <summary>Count of requests sent to the service but not yet acknowledged as completed.</summary>
        Private m_SentToServiceCount As Integer
        ''' <summary>A copy of LLObjRequestQueue.TraceMe for quicker performance.</summary>
        Private m_PrivateTracing As Boolean
        Private m_ComServiceSet As ComServiceSet
        ''' <summary>Sequence number for journal events for debugging purposes.</summary>
        Private m_JrnlItemNumber As Integer

        Public ReadOnly Property LatestJrnlEventQueueTime() As DateTime
            Get
                Return _LatestJrnlEventQueueTime
            End Get
        End Property

        Private disposedValue As Boolean

        ''' <summary>
        ''' RtlMoveMemory copies Length bytes from Source to DestinationAddr. The caller supplies
        ''' both addresses and must make sure the destination is large enough.
        ''' </summary>
        Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByVal DestinationAddr As IntPtr, ByVal Source As IntPtr, ByVal Length As Integer)
        ''' <summary>
        ''' The string is marshalled as a UTF-16 pointer, so Length is in bytes. For example, "abc"
        ''' with its terminating null needs 8 bytes.
        ''' </summary>
        Private Declare Sub CopyMemoryString Lib "kernel32" Alias "RtlMoveMemory" (ByVal DestinationAddr As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal Source As String, ByVal Length As Integer)

        ''' <summary>
        ''' Takes LockJrnlQueues only for the read, so the returned value can be out of date as soon
        ''' as it is returned.
        ''' </summary>
        Public ReadOnly Property PendingLockCloses() As Integer
            Get
                LockJrnlQueues.WaitOne()
                Dim Count As Integer = m_PendingLockCloses
                LockJrnlQueues.ReleaseMutex()
                Return Count
            End Get
        End Property

        ''' <summary>
        ''' Guarded by m_SelfGenChangeEventsLock rather than LockJrnlQueues. It sums the event
        ''' counts across every root, so two roots holding 3 and 4 events give 7.
        ''' </summary>
        Public ReadOnly Property SelfGenChangeEventsCount() As Integer
            Get
                Dim Count As Integer = 0
                'This is the only Lock on Lock/Unlock needed in this class.
                SyncLock m_SelfGenChangeEventsLock
                    For Each SelfGenEventRoot As SelfGenEventRoot In m_SelfGenEventRoots.Values
                        Count += SelfGenEventRoot.SelfGenChangeEvents.Count
                    Next
                End SyncLock
                Return Count
            End Get
        End Property

        Public ReadOnly Property RequestQueueCount() As Integer
            Get
                LockJrnlQueues.WaitOne()
                Dim Count As Integer = m_RequestQueue.Count
                LockJrnlQueues.ReleaseMutex()
                Return Count
            End Get
        End Property

        Public ReadOnly Property DelayedRequestQueueCount() As Integer
            Get
                Return m_DelayedRequestQueue.Count()
            End Get
        End Property

        ''' <summary>
        ''' Counts delayed requests whose PrimaryFileName differs from SureSyncTempFolder. For
        ''' example, three delayed requests, two of them on the temp folder, give 1.
        ''' </summary>
        Public ReadOnly Property DelayedRequestCountForNonTemp As Integer
            Get
                LockJrnlQueues.WaitOne()
                Dim Count As Integer
                If m_DelayedRequestQueue.Count = 0 Then
                    Count = 0
                Else
                    Count = (From FTR As FileTaskRequest In 
                             m_DelayedRequestQueue Where
                              FTR.PrimaryFileName <> SureSyncTempFolder 
                                Select FTR).Count
                End If
                LockJrnlQueues.ReleaseMutex()
                Return Count
            End Get
        End Property

        ''' <summary>
        ''' Adds one request under LockJrnlQueues. The request is either merged into an existing
        ''' entry, placed on the delayed list, or added to the time-ordered request queue. Any
        ''' exception is attached to the error log and rethrown.
        ''' </summary>
        Public Sub QueueFileTaskRequest(ByVal Request As FileTaskRequest)
            Dim EnterId As Integer
            Dim Delay As Boolean
            Dim FileKey As String
            Dim IsFolderDelete As Boolean
            Try
                EnterId = SPICommonSource.cSPI.MELRADEXEnter("TaskQueueManager.QueueFileTaskRequest", MELRADEXBase.EnterExitTraceLevels.Normal)
                ' The mutex is held for the whole method, including the merge path's early Return.
                ' The Finally block releases it on every exit.
                LockJrnlQueues.WaitOne()
                If Request.IsCopyAction Then
                    ' A copy action first moves delayed requests back out while the lock is
                    ' already held. Delayed requests are therefore reconsidered before the new
                    ' request is counted.
                    RequeueDelayedRequests()
                End If
                SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("RequestQueueCount={0:n0}, PendingLockCloses={1:n0}", RequestQueueCount, PendingLockCloses), True, True)
                Delay = False
                With Request
                    ' TaskQueueTime is stamped with UTC time at the moment the request is queued.
                    ' It is separate from WhenToProcess, which decides the request's place in the
                    ' queue.
                    .TaskQueueTime = DateTime.UtcNow
                    If .FileActionsRow IsNot Nothing Then
                        AddFileId(CType(.FileActionsRow, SyncSQLDBLib.FileAction).FileId)
                    End If
                    ' The per-file key is the node id followed by the upper-cased path. For
                    ' example, NodeItemId "N1" with path "c:\a.txt" gives "N1C:\A.TXT", so the
                    ' same file is matched regardless of case.
                    FileKey = .NodeItemId & .PrimaryFileName.ToUpperInvariant()
                    If m_QueueIndexes.ContainsKey(FileKey) Then
                        ' When a request is already queued for this file and NoMerge is clear,
                        ' MergeRequestActions may absorb the new request. In that case the method
                        ' returns without adding it to any queue and without raising either count.
                        If (.Flags2 And FileTaskRequest.RequestFlags2.NoMerge) = 0 AndAlso MergeRequestActions(Request) Then
                            Return
                        End If
                        m_QueueIndexes(FileKey) += 1
                    Else
                        m_QueueIndexes.Add(FileKey, 1)
                        If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
                            SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("QueueIndex created for FileKey={0}", FileKey), True, True)
                        End If
                    End If
                    ' The same dictionary also keeps a per-node total under the bare NodeItemId.
                    ' Each request queued for the node raises that count, whichever file it names.
                    If m_QueueIndexes.ContainsKey(.NodeItemId) Then
                        m_QueueIndexes(.NodeItemId) += 1
                        If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
                            SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("QueueIndex count incremented to {0:n0} for NodeItemId={1}", m_QueueIndexes(.NodeItemId), .NodeItemId), True, True)
                        End If
                    Else
                        m_QueueIndexes.Add(.NodeItemId, 1)
                        If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
                            SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("QueueIndex created for NodeItemId={0}", .NodeItemId), True, True)
                        End If
                    End If
                End With
                ' Only folder deletes reach this block. Within it, only temp-folder deletes can be
                ' delayed.
                If Request.FileAction = FileTaskRequest.ActionRequests.Delete AndAlso Request.IsFolder Then
                    If Request.FileAction = FileTaskRequest.ActionRequests.Delete Then
                        ' The request counts as a folder delete if at least one of its action
                        ' paths carries the DeleteFolder flag.
                        For Each ActPath As ActionPath In Request.ActionPaths
                            If (ActPath.Flags And ActionPath.PathFlags.DeleteFolder) <> 0 Then
                                IsFolderDelete = True
                                Exit For
                            End If
                        Next
                        If IsFolderDelete Then
                            ' The trailing backslash marks the key as a folder. For example, "N1"
                            ' with "c:\data" gives "N1C:\DATA\". Only the first RequestId recorded
                            ' for a folder key is kept.
                            Dim FolderKey As String = Request.NodeItemId & Request.PrimaryFileName.ToUpperInvariant() & "\"
                            If Not m_QueuedFolderDeletes.ContainsKey(FolderKey) Then
                                m_QueuedFolderDeletes.Add(FolderKey, Request.RequestId)
                            End If
                        End If
                    End If
                    If Request.PrimaryFileName = SureSyncTempFolder Then
                        ' The temp-folder delete is delayed if it is scheduled for later than now,
                        ' or if ChildItemInUse reports an item under the folder as in use.
                        Delay = Request.WhenToProcess > DateTime.UtcNow OrElse ChildItemInUse(Request, False, True)
                    End If
                End If
                If Delay Then
                    m_DelayedRequestQueue.AddLast(Request)
                    TestDelayedRequestQueue = True
                    If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
                        SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("Request placed on DelayedRequestQueue. Count={0:n0}, RequestId={1}, QID={2}" & vbCrLf & "FileAction={3} for {4}", m_DelayedRequestQueue.Count, Request.RequestId.ToString(), Request.QID, Request.FileAction.ToString(), Request.NodeItemId & Request.PrimaryFileName), True, True)
                    End If
                Else
                    ' The suffix is drawn with Interlocked, so no two queue keys share one. It is
                    ' padded to ten digits, so 42 becomes "0000000042". Keys with the same
                    ' timestamp therefore sort in the order their requests arrived.
                    Dim Suffix As Integer = Interlocked.Increment(m_FileTaskRequestSuffix)
                    ' The round-trip "o" format writes the time with fixed-width fields. Keys for
                    ' UTC times therefore sort as text in time order, and the suffix is appended
                    ' after the time.
                    m_RequestQueue.Add(Request.WhenToProcess.ToString("o") & Suffix.ToString("0000000000"), Request)
                    ' Signals any thread waiting on m_RequestQueued that new work is available.
                    m_RequestQueued.Set()
                    If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
                        SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("RequestQueue.Count={0:n0}, DelayedRequestQueue.Count={1:n0}, MaxThreadPoolSize={2:n0}, MaxNetLoad={3}" & vbCrLf & "FileAction={4} for {5}" & vbCrLf & "RequestId={6}, QID={7}, WhenToProcess={8}", m_RequestQueue.Count, m_DelayedRequestQueue.Count, MaxThreadPoolSize, Request.MaxNetLoad, Request.FileAction.ToString(), Request.NodeItemId & Request.PrimaryFileName, Request.RequestId.ToString(), Request.QID.ToString(), Request.WhenToProcess.ToLocalTime()) & Environment.NewLine & String.Format("m_SentToServiceCount={0:n0}, MaxThreadPoolSize={1:n0}", m_SentToServiceCount, MaxThreadPoolSize), True, True)
                    End If
                End If
            Catch ex As Exception
                ' The exception is recorded and then rethrown to the caller. The Finally block
                ' still leaves the trace scope and releases the mutex.
                SPICommonSource.SPI_AssertErrAttach(ex, "", "")
                Throw
            Finally
                SPICommonSource.cSPI.MELRADEXExit(EnterId)
                LockJrnlQueues.ReleaseMutex()
            End Try
        End Sub

        ''' <summary>
        ''' Returns requests parked for the given IdxRel to active processing. A request counts as
        ''' parked when its WhenToProcess is at or beyond DBDateSafeMax. The method works on both
        ''' m_RequestQueue and m_JrnlWorkQueue under LockJrnlQueues.
        ''' </summary>
        Public Sub PathRestored(ByVal IdxRel As Integer)
            Dim EnterId As Integer
            Dim ReqList As List(Of FileTaskRequest)
            Dim Index As Integer
            Dim Req As FileTaskRequest
            Dim Suffix As Integer
            Dim JIndex As Integer
            Try
                EnterId = SPICommonSource.cSPI.MELRADEXEnter("TaskQueueManager.PathRestored IdxRel=" & IdxRel, MELRADEXBase.EnterExitTraceLevels.Normal)
                LockJrnlQueues.WaitOne()
                ReqList = New List(Of FileTaskRequest)
                ' The loop walks backwards so that removing the entry at Index does not shift the
                ' positions of entries not yet visited.
                For Index = m_RequestQueue.Count - 1 To 0 Step -1
                    If m_RequestQueue.Values.ElementAtOrDefault(Index).WhenToProcess >= MELRADEXBase.DBDateSafeMax AndAlso m_RequestQueue.Values.ElementAtOrDefault(Index).IdxRel = IdxRel Then
                        ReqList.Add(m_RequestQueue.Values.ElementAtOrDefault(Index))
                        m_RequestQueue.Remove(m_RequestQueue.Keys.ElementAtOrDefault(Index))
                    End If
                Next
                ' They are re-added rather than edited in place because the key embeds
                ' WhenToProcess. Each re-added request gets a new suffix, so their relative order
                ' follows the list, which is first put back in its original queue order.
                ReqList.Reverse()
                For Each Req In ReqList
                    ' Setting the time to now places each re-added request among current work
                    ' instead of after everything else in the queue.
                    Req.WhenToProcess = DateTime.UtcNow
                    Suffix = Interlocked.Increment(m_FileTaskRequestSuffix)
                    m_RequestQueue.Add(Req.WhenToProcess.ToString("o") & Suffix.ToString("0000000000"), Req)
                    SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Re-queued file action: " & Req.ToString(), True, True)
                Next
                ' m_RequestQueued is signalled only when at least one request actually moved.
                If ReqList.Count > 0 Then
                    m_RequestQueued.Set()
                End If
                ' The same list is emptied and reused for the journal queue. The re-added file
                ' requests stay in m_RequestQueue.
                ReqList.Clear()
                ' The journal queue is scanned backwards for the same reason as the request queue.
                ' Matching entries are removed so they can be re-added with the new time.
                For JIndex = m_JrnlWorkQueue.Count - 1 To 0 Step -1
                    If m_JrnlWorkQueue.Values(JIndex).WhenToProcess >= MELRADEXBase.DBDateSafeMax AndAlso m_JrnlWorkQueue.Values(JIndex).IdxRel = IdxRel Then
                        ReqList.Add(m_JrnlWorkQueue.Values(JIndex))
                        m_JrnlWorkQueue.Remove(m_JrnlWorkQueue.Keys(JIndex))
                    End If
                Next
                ReqList.Reverse()
                For Each JrnlReq As FileTaskRequest In ReqList
                    JrnlReq.WhenToProcess = DateTime.UtcNow
                    ' Journal entries are re-keyed by their own RequestKeyValue, so no suffix is
                    ' drawn for them.
                    m_JrnlWorkQueue.Add(JrnlReq.RequestKeyValue, JrnlReq)
                    SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Re-queued journal request: " & JrnlReq.ToString(), True, True)
                Next
                If ReqList.Count > 0 Then
                    m_JrnlWorkQueued.Set()
                End If
            Catch ex As Exception
                SPICommonSource.SPI_AssertErrAttach(ex, "", "")
                Throw
            Finally
                SPICommonSource.cSPI.MELRADEXExit(EnterId)
                LockJrnlQueues.ReleaseMutex()
            End Try
        End Sub

        ''' <summary>
        ''' Chooses the servers that a request must reach and splits the request into one copy per
        ''' server. Each copy is registered in m_BusyRequests and the copies are started as worker
        ''' tasks. Every early exit completes the request, decrements m_SentToServiceCount and
        ''' signals m_RequestQueued.
        ''' </summary>
        Private Sub SendRequestToService(ByVal Request As FileTaskRequest)
            Dim EnterId As Integer
            Dim ServiceNames As New List(Of String)
            Dim ServerNames As New List(Of String)
            ' This stays True until the mutex is released ahead of StartTask. The Finally block
            ' then does not release it a second time.
            Dim ReleaseLock As Boolean = True
            Dim Requests As List(Of FileTaskRequest)
            Dim TargetCount As Integer
            Try
                EnterId = SPICommonSource.cSPI.MELRADEXEnter("TaskQueueManager.SendRequestToService", MELRADEXBase.EnterExitTraceLevels.Normal)
                With Request
                    ' Counts the pending paths that are not the source. Those are the targets
                    ' still waiting for work.
                    For Each ActPath As ActionPath In .ActionPaths
                        With ActPath
                            If .ActionResult = ActionPath.ActionResults.Pending AndAlso Not .IsSourcePath Then
                                TargetCount += 1
                            End If
                        End With
                    Next
                    ' With no pending target the request is completed at once, carrying the error
                    ' built from message 6455.
                    If TargetCount = 0 Then
                        SPICommonSource.cSPI.MELRADEX_ErrClear()
                        Request.ex = New MELRADEXException(SPICommonSource.cSPI, Nothing, 0, SPICommonSource.SPI_Msg(6455), MELRADEXBase.EventSeverity.Error, MELRADEXBase.EventCategory.FileAction, "")
                        TestDelayedRequestQueue = True
                        FileTaskRequestComplete(Request)
                        Interlocked.Decrement(m_SentToServiceCount)
                        m_RequestQueued.Set()
                        Return
                    End If
                    ' For a file copy with a source path, the source's server handles the request.
                    ' If the source has already left the Pending state, the request is completed
                    ' without being sent.
                    If .SourcePathIdx <> -1 AndAlso Not .IsFolder AndAlso .IsCopyAction Then
                        If .ActionPaths(.SourcePathIdx).ActionResult <> ActionPath.ActionResults.Pending Then
                            If .ActionPaths(.SourcePathIdx).ResultEx Is Nothing Then
                                SPICommonSource.cSPI.MELRADEX_ErrClear()
                                ' An Offline or Unreachable source that has no recorded exception
                                ' gets an informational one built from message 6456 before
                                ' completion.
                                If .ActionPaths(.SourcePathIdx).ActionResult = ActionPath.ActionResults.Offline OrElse .ActionPaths(.SourcePathIdx).ActionResult = ActionPath.ActionResults.Unreachable Then
                                    .ActionPaths(.SourcePathIdx).ResultEx = New MELRADEXException(SPICommonSource.cSPI, Nothing, 0, SPICommonSource.SPI_Msg(6456), MELRADEXBase.EventSeverity.Information, MELRADEXBase.EventCategory.ComService, "")
                                End If
                            End If
                            FileTaskRequestComplete(Request)
                            Interlocked.Decrement(m_SentToServiceCount)
                            m_RequestQueued.Set()
                            Return
                        End If
                        ServiceNames.Add(.ActionPaths(.SourcePathIdx).ComServiceAccessName)
                        ServerNames.Add(.ActionPaths(.SourcePathIdx).ComServerNameUpper)
                        .ComServiceAccessName = .ActionPaths(.SourcePathIdx).ComServiceAccessName
                        .ComServerName = .ActionPaths(.SourcePathIdx).ComServerName
                        .AgentReg1 = .ActionPaths(.SourcePathIdx).AgentReg1
                        .AgentReg2 = .ActionPaths(.SourcePathIdx).AgentReg2
                    ' With exactly one path, that path's service and server are used directly.
                    ElseIf .ActionPaths.Count() = 1 Then
                        ServiceNames.Add(.ActionPaths(0).ComServiceAccessName)
                        ServerNames.Add(.ActionPaths(0).ComServerNameUpper)
                        .ComServiceAccessName = .ActionPaths(0).ComServiceAccessName
                        .ComServerName = .ActionPaths(0).ComServerName
                        .AgentReg1 = .ActionPaths(0).AgentReg1
                        .AgentReg2 = .ActionPaths(0).AgentReg2
                    Else
                        ' Collects one service per distinct server among the pending paths,
                        ' skipping the source path for folders. The request's own fields end up
                        ' holding the last new server found. For example, pending paths on servers
                        ' A, B and A give ServerNames A and B.
                        For Each TargetPath As ActionPath In .ActionPaths
                            If TargetPath.ActionResult = ActionPath.ActionResults.Pending Then
                                If Not .IsFolder OrElse Not TargetPath.IsSourcePath Then
                                    If Not ServerNames.Contains(TargetPath.ComServerNameUpper) Then
                                        ServiceNames.Add(TargetPath.ComServiceAccessName)
                                        ServerNames.Add(TargetPath.ComServerNameUpper)
                                        .ComServiceAccessName = TargetPath.ComServiceAccessName
                                        .ComServerName = TargetPath.ComServerName
                                        .AgentReg1 = TargetPath.AgentReg1
                                        .AgentReg2 = TargetPath.AgentReg2
                                    End If
                                End If
                            End If
                        Next
                    End If
                End With
                ' No server could be chosen, so the request completes with the warning built from
                ' message 6457.
                If ServiceNames.Count = 0 Then
                    SPICommonSource.cSPI.MELRADEX_ErrClear()
                    Request.ex = New MELRADEXException(SPICommonSource.cSPI, Nothing, 0, SPICommonSource.SPI_Msg(6457), MELRADEXBase.EventSeverity.Warning, MELRADEXBase.EventCategory.ComService, "")
                    FileTaskRequestComplete(Request)
                    Interlocked.Decrement(m_SentToServiceCount)
                    m_RequestQueued.Set()
                    Return
                End If
                Requests = New List(Of FileTaskRequest)
                ' With a single service the original request is sent as it is and registered under
                ' its own RequestId.
                If ServiceNames.Count = 1 Then
                    Requests.Add(Request)
                    m_BusyRequests.Add(Request.RequestId, Request)
                Else
                    For Index As Integer = 0 To ServiceNames.Count - 1
                        ' Each clone's rows are assigned from the original so that it refers to
                        ' the same rows. The path loop below indexes the original by the clone's
                        ' positions, so the two must list paths in the same order.
                        Dim NewRequest As FileTaskRequest = Request.Clone(False, True, False)
                        NewRequest.FileActionsRow = Request.FileActionsRow
                        NewRequest.ComServiceAccessName = ServiceNames(Index)
                        NewRequest.ComServerName = ServerNames(Index)
                        Dim HasPath As Boolean = False
                        For PathIndex As Integer = 0 To NewRequest.ActionPaths.Length - 1
                            Dim NewPath As ActionPath = NewRequest.ActionPaths(PathIndex)
                            NewPath.FileHistoryRow = Request.ActionPaths(PathIndex).FileHistoryRow
                            If NewPath.ActionResult = ActionPath.ActionResults.Pending Then
                                ' A pending path on another server is set to None in this clone,
                                ' so each clone acts only on its own server's paths. With servers
                                ' A, B and A, the clone for A keeps paths 0 and 2 and the clone
                                ' for B keeps path 1.
                                If NewPath.ComServerNameUpper <> ServerNames(Index) Then
                                    NewPath.ActionResult = ActionPath.ActionResults.None
                                Else
                                    NewRequest.AgentReg1 = NewPath.AgentReg1
                                    NewRequest.AgentReg2 = NewPath.AgentReg2
                                    HasPath = True
                                End If
                            End If
                        Next
                        ' A clone left with no pending path on its server is dropped and is not
                        ' registered as busy.
                        If HasPath Then
                            Requests.Add(NewRequest)
                            m_BusyRequests.Add(NewRequest.RequestId, NewRequest)
                        End If
                    Next
                End If
                ' No clone survived, so the original is taken out of m_BusyRequests and completed
                ' without being sent.
                If Requests.Count = 0 Then
                    m_BusyRequests.Remove(Request.RequestId)
                    FileTaskRequestComplete(Request)
                    Interlocked.Decrement(m_SentToServiceCount)
                    m_RequestQueued.Set()
                    Return
                End If
                ' The mutex is released before SetEventFilter and StartTask, so those calls run
                ' without holding the queue lock.
                LockJrnlQueues.ReleaseMutex()
                ReleaseLock = False
                SetEventFilter(Request, False)
                WorkerThreadItem.StartTask(Requests)
            Catch ex As Exception
                ' Exceptions are reported rather than rethrown. The count is still decremented and
                ' m_RequestQueued set, so waiting threads are not left blocked on this request.
                SPICommonSource.SPI_AssertNotify(ex, "", "")
                Interlocked.Decrement(m_SentToServiceCount)
                m_RequestQueued.Set()
            Finally
                ' The mutex is released here only when the method has not already released it
                ' before starting the tasks.
                SPICommonSource.cSPI.MELRADEXExit(EnterId)
                If ReleaseLock Then
                    LockJrnlQueues.ReleaseMutex()
                End If
            End Try
        End Sub

    End Class

End Namespace
