' Reports on, prunes and looks up the request queues that TaskQueueManager keeps, and tears the
' manager down on dispose. Most public methods take the shared LockJrnlQueues mutex and release it
' in Finally, so m_RequestQueue, m_DelayedRequestQueue, m_JrnlWorkQueue and m_CompletedJrnlWork
' are read and changed by one thread at a time; most also bracket their work with
' cSPI.MELRADEXEnter and MELRADEXExit. MarkLostPaths removes requests whose last pending
' destinations are lost and then calls RequeueDelayedRequests, which FindCompletedJrnlItem also
' calls before handing back a completed journal item. AddFileId and RemoveFileId keep a per-FileId
' reference count in step with the BusyFileIds set.
Imports SPIComServiceSetLib
Imports System.Runtime.InteropServices
Imports System.Runtime.Remoting.Contexts
Imports System.Threading
Imports LandaRia
Imports ElvaVo
Imports ZendaTec
Imports ZendaTec.ActionPath
Imports System.IO
Imports SyncSQLDBLib
Imports ZendaTec.FileTaskRequest

Namespace SyncQMgrLib
Partial Public Class TaskQueueManager
    Implements IDisposable

    ''' <summary>
    ''' Builds a list of at most 20 status rows from the regular queue first and then the delayed
    ''' queue. The list is rebuilt only when the queued count or the head of m_RequestQueue differs
    ''' from what the caller passed in, so a caller that keeps LastQueueCount and LastQueuedPath
    ''' between calls skips the rebuild when nothing changed. An existing StatusList is added to,
    ''' not cleared.
    ''' </summary>
    Public Sub GetQueuedEventStatus(ByRef StatusList As List(Of FileActionStatus),
                                ByRef LastQueueCount As Integer,
                                ByRef LastQueuedPath As String)
        Dim Level As Integer

        Try
            Level = cSPI.MELRADEXEnter("TaskQueueManager.GetQueuedEventStatus")
            LockJrnlQueues.WaitOne()

            ' Leaves out only folder entries whose name is SureSyncTempFolder, so non-folder
            ' requests always count.
            Dim NumQueued = (From r In m_RequestQueue.Values _
                             Where r.IsFolder = False OrElse Not r.PrimaryFileName = SureSyncTempFolder Select r.QID).Count

            Dim NumDelayedQueued = (From r In m_DelayedRequestQueue _
                         Where r.IsFolder = False OrElse Not r.PrimaryFileName = SureSyncTempFolder Select r.QID).Count
            NumQueued = NumQueued + NumDelayedQueued

            ' TotalQueued includes the temp-folder entries and is used only in the log line below.
            Dim TotalQueued = m_RequestQueue.Count + m_DelayedRequestQueue.Count

            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("TotalQueued={0:n0}, CountToReport={1:n0}, m_DelayedRequestQueue.Count={2:n0}",
                                                     TotalQueued, NumQueued, m_DelayedRequestQueue.Count))
            End If
            ' The head key is NodeItemId joined to PrimaryFileName of the first value in
            ' m_RequestQueue; a new head triggers a rebuild even when the count stays the same.
            If (LastQueueCount <> NumQueued) OrElse
                ((m_RequestQueue.Count > 0) AndAlso (Not LastQueuedPath = (m_RequestQueue.Values(0).NodeItemId & m_RequestQueue.Values(0).PrimaryFileName))) Then
                For Each kvp In m_RequestQueue

                    Dim RequestInfo As FileTaskRequest = kvp.Value
                    If Not RequestInfo.PrimaryFileName = SureSyncTempFolder Then
                        ' The list is created lazily, so StatusList stays Nothing when every entry
                        ' is a temp-folder request. Capacity is capped at 20 to match the row
                        ' limit.
                        If StatusList Is Nothing Then
                            StatusList = New List(Of FileActionStatus)

                            If NumQueued >= 20 Then
                                StatusList.Capacity = 20
                            Else
                                StatusList.Capacity = NumQueued
                            End If
                        End If

                        Dim ActionStatus As New FileActionStatus
                        ActionStatus.BytesCopied = 0
                        ActionStatus.BytesTransmitted = 0
                        ActionStatus.FileSize = 0
                        ' Only Pending paths are reported. A pending source path sets SourceRoot
                        ' and, if its open parameters exist, FileSize; every other pending path
                        ' becomes a "[server]root" destination string. If several pending source
                        ' paths exist, the last one wins.
                        Dim ActionPaths As New List(Of String)
                        For idx = 0 To UBound(RequestInfo.ActionPaths)
                            Dim ActionPath As ZendaTec.ActionPath = RequestInfo.ActionPaths(idx)

                            If ActionPath.ActionResult = ZendaTec.ActionPath.ActionResults.Pending Then
                                If ActionPath.IsSourcePath Then
                                    ActionStatus.SourceRoot = String.Format("[{0}]{1}",
                                                        ActionPath.ComServerName,
                                                        ActionPath.RootPath)
                                    If Not ActionPath.SuperOpenParams Is Nothing Then
                                        ActionStatus.FileSize = ActionPath.SuperOpenParams.CurFileSize
                                    End If
                                Else
                                    ActionPaths.Add(String.Format("[{0}]{1}",
                                                    ActionPath.ComServerName,
                                                    ActionPath.RootPath))
                                End If
                            End If
                        Next

                        ' BytesCopied and BytesTransmitted stay 0 here; this method reports queue
                        ' contents, not transfer progress.
                        ActionStatus.DestRoots = ActionPaths.ToArray
                        ActionStatus.FileAction = RequestInfo.FileAction
                        ActionStatus.FileName = RequestInfo.PrimaryFileName
                        ActionStatus.StartTime = RequestInfo.WhenToProcess
                        ActionStatus.SubFolder = RequestInfo.Subfolder

                        StatusList.Add(ActionStatus)

                        If StatusList.Count >= 20 Then
                            Exit For
                        End If
                    End If
                Next
                ' Repeats the row building for the delayed queue. The limit is checked first so
                ' that a list already holding 20 rows from the regular queue gets nothing more.
                For Each RequestInfo In m_DelayedRequestQueue
                    If StatusList IsNot Nothing AndAlso StatusList.Count >= 20 Then
                        Exit For
                    End If

                    If Not RequestInfo.PrimaryFileName = SureSyncTempFolder Then
                        If StatusList Is Nothing Then
                            StatusList = New List(Of FileActionStatus)

                            If NumQueued >= 20 Then
                                StatusList.Capacity = 20
                            Else
                                StatusList.Capacity = NumQueued
                            End If
                        End If

                        Dim ActionStatus As New FileActionStatus
                        ActionStatus.BytesCopied = 0
                        ActionStatus.BytesTransmitted = 0
                        ActionStatus.FileSize = 0
                        Dim ActionPaths As New List(Of String)
                        For idx = 0 To UBound(RequestInfo.ActionPaths)
                            Dim ActionPath As ZendaTec.ActionPath = RequestInfo.ActionPaths(idx)

                            If ActionPath.ActionResult = ZendaTec.ActionPath.ActionResults.Pending Then
                                If ActionPath.IsSourcePath Then
                                    ActionStatus.SourceRoot = String.Format("[{0}]{1}",
                                                        ActionPath.ComServerName,
                                                        ActionPath.RootPath)
                                    If Not ActionPath.SuperOpenParams Is Nothing Then
                                        ActionStatus.FileSize = ActionPath.SuperOpenParams.CurFileSize
                                    End If
                                Else
                                    ActionPaths.Add(String.Format("[{0}]{1}",
                                                    ActionPath.ComServerName,
                                                    ActionPath.RootPath))
                                End If
                            End If
                        Next

                        ActionStatus.DestRoots = ActionPaths.ToArray
                        ActionStatus.FileAction = RequestInfo.FileAction
                        ActionStatus.FileName = RequestInfo.PrimaryFileName
                        ActionStatus.StartTime = RequestInfo.WhenToProcess
                        ActionStatus.SubFolder = RequestInfo.Subfolder

                        StatusList.Add(ActionStatus)

                        If StatusList.Count >= 20 Then
                            Exit For
                        End If
                    End If
                Next
                ' Saves the count and head key the caller will pass back next time. The path is
                ' cleared when m_RequestQueue is empty, even if delayed requests remain.
                LastQueueCount = NumQueued
                If LastQueueCount > 0 AndAlso (m_RequestQueue.Count > 0) Then
                    LastQueuedPath = (m_RequestQueue.Values(0).NodeItemId & m_RequestQueue.Values(0).PrimaryFileName)
                Else
                    LastQueuedPath = ""
                End If
            End If

        Catch ex As Exception
            ' Errors are attached and rethrown; Finally still releases the mutex.
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(Level)
            LockJrnlQueues.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Handles a root of a relationship going offline. Self-generated change events for that root
    ''' are dropped, its pending paths in both queues become PathLost, and any request left with no
    ''' pending non-source path is removed and completed. Delayed requests that are no longer
    ''' blocked are then requeued.
    ''' </summary>
    Public Sub MarkLostPaths(ByVal IdxRel As Integer, _
                             ByVal IdxRoot As Integer)
        Dim Level As Integer

        Try
            Level = cSPI.MELRADEXEnter("TaskQueueManager.MarkLostPaths")
            LockJrnlQueues.WaitOne()

            'Remove self generated change events from this root from the Self Generated Change Event lists
            SyncLock m_SelfGenChangeEventsLock
                ' Packs both indexes into one Long key, with IdxRel in the high 32 bits. For
                ' example, IdxRel=2 and IdxRoot=5 give 2*2^32+5 = 8589934597.
                Dim IdOfRoot As Long = (CLng(IdxRel) << 32) Or IdxRoot
                Dim SelfGenEventRoot As SelfGenEventRoot = Nothing
                If m_SelfGenEventRoots.TryGetValue(IdOfRoot, SelfGenEventRoot) Then
                    SelfGenEventRoot.SelfGenChangeEvents.Clear()
                    SelfGenEventRoot.NextSelfGenExpires.Clear()
                    SelfGenEventRoot.NextSelfChangeExpire = MELRADEXBase.DBDateSafeMax
                End If
            End SyncLock

            'Mark paths from this rel and root as lost in m_RequestQueue
            Dim RepeatEnum As Boolean
            ' Removing an entry from m_RequestQueue invalidates the For Each enumerator. The loop
            ' therefore stops after each removal and starts a new scan until a full pass removes
            ' nothing.
            Do
                RepeatEnum = False
                For Each kvp In m_RequestQueue

                    Dim RequestInfo As FileTaskRequest = kvp.Value
                    ' Only requests of this relationship are touched. Any pending path on the lost
                    ' root is marked PathLost, a source path included, because the root test comes
                    ' before the source test.
                    If RequestInfo.IdxRel = IdxRel Then
                        Dim PendingNonSourceRoots As Integer = 0
                        For Each ActionPath In RequestInfo.ActionPaths
                            If ActionPath.ActionResult = ZendaTec.ActionPath.ActionResults.Pending Then
                                If ActionPath.RootIndex = IdxRoot Then
                                    ActionPath.ActionResult = ZendaTec.ActionPath.ActionResults.PathLost
                                    If cSPI.cMELRADEXLog.LogIsActive Then
                                        cSPI.cMELRADEXLog.InsertMsg(String.Format("Offline path set for RequestId={0}, RootPath={1}",
                                                                             RequestInfo.RequestId, ActionPath.RootPath))
                                    End If
                                Else
                                    If Not ActionPath.IsSourcePath Then
                                        PendingNonSourceRoots += 1
                                    End If
                                End If
                            End If
                        Next
                        ' With no pending destination left, the request cannot make progress. Its
                        ' FileId reference, when it has a FileActionsRow, is released before the
                        ' entry leaves the queue.
                        If PendingNonSourceRoots = 0 Then
                            If Not m_RequestQueue(kvp.Key).FileActionsRow Is Nothing Then
                                RemoveFileId(DirectCast(m_RequestQueue(kvp.Key).FileActionsRow, FileAction).FileId)
                            End If
                            m_RequestQueue.Remove(kvp.Key)
                            FileTaskRequestComplete(kvp.Value)
                            ' Forces another pass of the Do loop with a fresh enumerator.
                            RepeatEnum = True
                            Exit For
                        End If
                    End If
                Next
            Loop Until RepeatEnum = False

            'Mark paths from this rel and root as lost in m_DelayedRequestQueue
            Do
                RepeatEnum = False
                ' Same pruning for the delayed queue, restarted after each Remove for the same
                ' enumerator reason; here no FileId is released.
                For Each RequestInfo In m_DelayedRequestQueue
                    If RequestInfo.IdxRel = IdxRel Then
                        Dim PendingNonSourceRoots As Integer = 0
                        For Each ActionPath In RequestInfo.ActionPaths
                            If ActionPath.ActionResult = ZendaTec.ActionPath.ActionResults.Pending Then
                                If ActionPath.RootIndex = IdxRoot Then
                                    ActionPath.ActionResult = ZendaTec.ActionPath.ActionResults.PathLost
                                    If cSPI.cMELRADEXLog.LogIsActive Then
                                        cSPI.cMELRADEXLog.InsertMsg(String.Format("Offline path set for RequestId={0}, RootPath={1}",
                                                                             RequestInfo.RequestId, ActionPath.RootPath))
                                    End If
                                Else
                                    If Not ActionPath.IsSourcePath Then
                                        PendingNonSourceRoots += 1
                                    End If
                                End If
                            End If
                        Next
                        ' Once both queues are pruned, RequeueDelayedRequests runs after this
                        ' loop, so delayed requests that were blocked by the removed ones can move
                        ' on.
                        If PendingNonSourceRoots = 0 Then
                            m_DelayedRequestQueue.Remove(RequestInfo)
                            FileTaskRequestComplete(RequestInfo)
                            RepeatEnum = True
                            Exit For
                        End If
                    End If
                Next
            Loop Until RepeatEnum = False

            'Requeue any tasks on m_DelayedRequestQueue that are no longer being blocked by other requests
            RequeueDelayedRequests()

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(Level)
            LockJrnlQueues.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first item in m_CompletedJrnlWork whose QID no queue or busy request still uses,
    ''' and removes it from that list. Returns Nothing when every completed item is still referenced
    ''' or the list is empty.
    ''' </summary>
    Public Function FindCompletedJrnlItem() As FileTaskRequest
        Dim Level As Integer
        Dim RtnItem As FileTaskRequest = Nothing

        Try
            Level = cSPI.MELRADEXEnter("TaskQueueManager.FindCompletedJrnlItem")
            LockJrnlQueues.WaitOne()

            ' The TestDelayedRequestQueue flag is set only when no request is busy, just before
            ' the requeue pass.
            If m_BusyRequests.Count = 0 Then
                Me.TestDelayedRequestQueue = True
            End If
            'Requeue any tasks on m_DelayedRequestQueue that are no longer being blocked by other requests
            RequeueDelayedRequests()

            Dim NumCompletedRequestQueue As Integer
            Dim NumBusyRequest As Integer
            Dim NumRequestQueue As Integer
            Dim NumJrnlWorkQueue As Integer
            Dim NumDelayedRequestQueue As Integer
            ' QIDInUseCounts fills the five counters by reference on each call. They are logged
            ' only when no item is returned, and then hold the counts for the last item checked.
            For Each RequestInfo In m_CompletedJrnlWork
                'No active or completed requests found, must return this one
                If Not QIDInUseCounts(RequestInfo,
                                   NumJrnlWorkQueue, NumRequestQueue, NumDelayedRequestQueue, NumCompletedRequestQueue, NumBusyRequest) Then
                    ' Removing inside For Each is allowed here only because Exit Try leaves the
                    ' loop at once. The Finally block still releases the mutex, and the logging
                    ' below is skipped.
                    RtnItem = RequestInfo
                    m_CompletedJrnlWork.Remove(RequestInfo)
                    Exit Try
                End If
            Next
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("QIDInUseCounts NumBusyRequest={0:n0}, NumCompletedRequestQueue={1:n0}" & vbCrLf &
                                                     "NumDelayedRequestQueue={2:n0}, NumJrnlWorkQueue={3:n0}, NumRequestQueue={4:n0}",
                NumBusyRequest, NumCompletedRequestQueue, NumDelayedRequestQueue, NumJrnlWorkQueue, NumRequestQueue))
            End If

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(Level)
            LockJrnlQueues.ReleaseMutex()
        End Try
        Return RtnItem
    End Function
    ''' <summary>
    ''' Reads the count without taking LockJrnlQueues.
    ''' </summary>
    Public ReadOnly Property NumBusyRequests As Integer
        Get
            Return m_BusyRequests.Count
        End Get
    End Property

    ''' <summary>
    ''' Counts completed full-folder scans for one relationship, meaning folder scans whose
    ''' PrimaryFileName is "*". The log line sits in Finally, so it is written even when the loop
    ''' throws.
    ''' </summary>
    Public Function NumCompletedJrnlScans(ByVal IdxRel As Integer) As Integer
        Dim Level As Integer
        Dim Count As Integer = 0

        Try
            Level = cSPI.MELRADEXEnter("TaskQueueManager.NumCompletedJrnlScans")
            LockJrnlQueues.WaitOne()

            For Each RequestInfo In m_CompletedJrnlWork
                If RequestInfo.IdxRel = IdxRel AndAlso
                    RequestInfo.IsFolderScan AndAlso
                    RequestInfo.PrimaryFileName = "*" Then

                    Count += 1
                End If
            Next

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("NumCompletedJrnlScans={0:n0} for IdxRel={1:n0}", Count, IdxRel))
            End If
            cSPI.MELRADEXExit(Level)
            LockJrnlQueues.ReleaseMutex()
        End Try
        Return Count
    End Function
    ''' <summary>
    ''' Looks for a journal item for this relationship and path, first among queued journal work and
    ''' then among completed work. Returns its QID, or Guid.Empty when neither holds it. A queued
    ''' item can only be moved earlier, never later.
    ''' </summary>
    Public Function JrnlItemAlreadyQueued(ByVal IdxRel As Integer,
                             ByVal Path As String,
                             ByVal NewProcessTime As Date) As Guid
        Dim Level As Integer
        Dim RtnGuid As Guid = Guid.Empty

        Try
            Level = cSPI.MELRADEXEnter("TaskQueueManager.JrnlItemAlreadyQueued")
            LockJrnlQueues.WaitOne()

            ' Key format is IdxRel, a pipe, then the upper-cased path. For example, IdxRel=3 with
            ' "\Docs\a.txt" gives "3|\DOCS\A.TXT".
            Dim IndexKey = IdxRel.ToString & "|" & Path.ToUpperInvariant
            Dim RequestInfo As FileTaskRequest = Nothing
            If m_JrnlWorkQueueIndexes.TryGetValue(IndexKey, RequestInfo) Then
                'OK, we found a queued Jrnl, then update the processing schedule if it would be earlier than what is currently set
                If RequestInfo.WhenToProcess > NewProcessTime Then
                    ' OldRequestInfo and RequestInfo refer to the same object. The entry is
                    ' removed under its current RequestKeyValue before WhenToProcess and
                    ' JrnlItemNumber change, then added back under the key read after the change.
                    Dim OldRequestInfo = RequestInfo
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg(String.Format("Altering JrnlWorkQueue JrnlItemNumber={0} to JrnlItemNumber={1}, WhenToProcess from {2} to {3}",
                                                             OldRequestInfo.JrnlItemNumber, m_JrnlItemNumber + 1,
                                                             OldRequestInfo.WhenToProcess.ToLocalTime, NewProcessTime.ToLocalTime))
                    End If
                    m_JrnlWorkQueue.Remove(OldRequestInfo.RequestKeyValue)
                    OldRequestInfo.WhenToProcess = NewProcessTime
                    m_JrnlItemNumber += 1
                    OldRequestInfo.JrnlItemNumber = m_JrnlItemNumber
                    m_JrnlWorkQueue.Add(RequestInfo.RequestKeyValue, RequestInfo)
                    ' Signals m_JrnlWorkQueued so a thread waiting on it sees the new schedule.
                    m_JrnlWorkQueued.Set()
                End If

                cSPI.cMELRADEXLog.InsertMsg("Found queued Jrnl: " &
                            String.Format("QID={0}, JrnlItemNumber={1}, WhenToProcess.ToLocalTime={2:yyyy-MM-dd HH:mm:ss}, Path={3}{4}",
                                          RequestInfo.QID.ToString,
                                          RequestInfo.JrnlItemNumber,
                                          RequestInfo.WhenToProcess.ToLocalTime,
                                          RequestInfo.Subfolder,
                                          RequestInfo.PrimaryFileName))
                ' The QID is returned whether or not the schedule changed.
                RtnGuid = RequestInfo.QID
            Else
                'No already queued Jrnl, next see if the Jrnl is already completed but waiting to be moved to the SQL DB
                For Each kvp In m_CompletedJrnlWork
                    Dim JrnlInfo = kvp

                    ' Completed items are matched by a linear scan of m_CompletedJrnlWork rather
                    ' than through an index.
                    If (JrnlInfo.NodeItemId & JrnlInfo.PrimaryFileName.ToUpperInvariant) = IndexKey Then
                        RequestInfo = JrnlInfo
                        Exit For
                    End If
                Next

                If RequestInfo Is Nothing Then
                    'No we did not find it queued at all
                    Exit Try
                Else
                    Dim JrnlInfo = RequestInfo
                    cSPI.cMELRADEXLog.InsertMsg("Found completed Jrnl: " &
                                String.Format("QID={0}, JrnlItemNumber={1}, Path={2}{3}",
                                              JrnlInfo.QID.ToString,
                                              JrnlInfo.JrnlItemNumber,
                                              JrnlInfo.Subfolder,
                                              JrnlInfo.PrimaryFileName))
                    RtnGuid = JrnlInfo.QID
                End If
            End If

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(Level)
            LockJrnlQueues.ReleaseMutex()
        End Try
        Return RtnGuid
    End Function
    ''' <summary>
    ''' Reports whether m_QueueIndexes already holds a key for this request.
    ''' </summary>
    Public Function RequestAlreadyExists(ByVal Request As FileTaskRequest) As Boolean
        Dim Level As Integer
        Dim RtnExists As Boolean

        Try
            Level = cSPI.MELRADEXEnter("TaskQueueManager.RequestAlreadyExists")
            LockJrnlQueues.WaitOne()

            ' Only PrimaryFileName is upper-cased, so the match ignores case in the file name but
            ' not in NodeItemId.
            Dim IndexKey = Request.NodeItemId & Request.PrimaryFileName.ToUpperInvariant
            RtnExists = m_QueueIndexes.ContainsKey(IndexKey)
            If RtnExists AndAlso cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("Request key={0} is already in QueueIndexes", IndexKey))
            End If

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(Level)
            LockJrnlQueues.ReleaseMutex()
        End Try
        'Return False not found, True if found
        Return RtnExists
    End Function

    ''' <summary>
    ''' Stops the worker threads before disposing the mutex and wait handles they use; that order
    ''' matters because a thread still running could otherwise wait on or signal a disposed handle.
    ''' disposedValue is set even on the finalizer path, where nothing is released.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        Dim Level As Integer
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    Level = cSPI.MELRADEXEnter("TaskQueueManager.Dispose")

                    ' Setting m_RequestQueued wakes the pump thread so it can see shutdown. If it
                    ' has not ended within 3 seconds it is aborted.
                    If Not (m_PumpReqThread Is Nothing) Then
                        m_RequestQueued.Set()
                        ' Join returns False on timeout, which is the only case that reaches
                        ' Abort.
                        If Not m_PumpReqThread.Join(TimeSpan.FromSeconds(3)) Then
                            m_PumpReqThread.Abort()
                        End If
                        m_PumpReqThread = Nothing
                    End If

                    ' Runs after the pump thread stops and before LockJrnlQueues is disposed.
                    WorkerThreadItem.TerminateAllThreads()

                    If Not (LockJrnlQueues Is Nothing) Then
                        LockJrnlQueues.Dispose()
                        _LockJrnlQueues = Nothing
                    End If

                    If Not (m_JrnlWorkQueued Is Nothing) Then
                        m_JrnlWorkQueued.Dispose()
                        m_JrnlWorkQueued = Nothing
                    End If
                    If Not (m_RequestQueued Is Nothing) Then
                        m_RequestQueued.Dispose()
                        m_RequestQueued = Nothing
                    End If
                    If Not (m_CompletedRequestQueued Is Nothing) Then
                        m_CompletedRequestQueued.Dispose()
                        m_CompletedRequestQueued = Nothing
                    End If

                Catch ex As Exception
                    SPI_AssertNotify(ex)
                Finally
                    cSPI.MELRADEXExit(Level)
                End Try
            End If
        End If
        ' Marks the object disposed, so a second Dispose call does nothing.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Public Sub CancelActiveRequests(ByVal ServiceItem As ComServiceItem)
    End Sub

    ''' <summary>
    ''' True when a busy folder delete or rename covers this request's NodeItemId, meaning it should
    ''' wait. A folder delete itself is never held back by this check. The method takes no lock
    ''' itself.
    ''' </summary>
    Private Function IsBusyFolderDeleteOrRename(ByVal Request As FileTaskRequest,
                                                ByVal Trace As Boolean) As Boolean
        With Request
            If .FileAction = FileTaskRequest.ActionRequests.DeleteFile AndAlso
                       .IsFolder = True Then
                Return False
            End If

            ' A key matches when NodeItemId starts with it, so a busy folder blocks every request
            ' whose NodeItemId begins with that folder's node id.
            For Each kvp In m_BusyFolderDeletesAndRenames
                If .NodeItemId.StartsWith(kvp.Key) Then
                    'Delay this GoRequest until the married previous delete is complete
                    If Trace AndAlso cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg(String.Format("Delaying RequestId={0} because an active folder delete or rename was found for RequestId={1}, NodeItemId={2}",
                                                                     .RequestId, kvp.Value.ToString, kvp.Key))
                    End If
                    Return True
                End If
            Next

            Return False
        End With
    End Function
    ''' <summary>
    ''' Same prefix test as above, but against queued folder deletes and under LockJrnlQueues. When
    ''' m_RequestQueue is empty it returns False without looking at m_QueuedFolderDeletes.
    ''' </summary>
    Public Function IsFolderDeleteQueued(ByVal Request As FileTaskRequest,
                                         ByVal Trace As Boolean) As Boolean
        Dim Found As Boolean = False
        Try
            LockJrnlQueues.WaitOne()
            If m_RequestQueue.Count = 0 Then Exit Try

            With Request
                For Each kvp In m_QueuedFolderDeletes
                    If .NodeItemId.StartsWith(kvp.Key) Then
                        'Delay this GoRequest until the married previous delete is complete
                        If Trace AndAlso cSPI.cMELRADEXLog.LogIsActive Then
                            cSPI.cMELRADEXLog.InsertMsg(String.Format("Delaying RequestId={0} because a folder delete is queued for RequestId={1}, NodeItemId={2}",
                                                                 .RequestId, kvp.Value.ToString, kvp.Key))
                        End If
                        Found = True
                        Exit Try
                    End If
                Next
            End With

        Catch ex As Exception
            Throw
        Finally
            LockJrnlQueues.ReleaseMutex()
        End Try
        Return Found
    End Function

    ''' <summary>
    ''' Returns the live set, not a copy, and reads it without taking LockJrnlQueues.
    ''' </summary>
    Public ReadOnly Property BusyFileIds As HashSet(Of Long)
        Get
            Return _BusyFileIds
        End Get
    End Property

    ''' <summary>
    ''' Reference-counts busy file ids. m_BusyFileIds holds the count, and _BusyFileIds holds each
    ''' id whose count is above zero. For example, adding 7 twice gives a count of 2, and the id
    ''' stays in the set until both references are removed.
    ''' </summary>
    Private Sub AddFileId(ByVal FileId As Long)
        If m_BusyFileIds.ContainsKey(FileId) Then
            m_BusyFileIds(FileId) += 1
        Else
            m_BusyFileIds.Add(FileId, 1)
            _BusyFileIds.Add(FileId)
        End If
    End Sub
    ''' <summary>
    ''' Releases one reference. The id leaves both collections when its count drops to zero, and an
    ''' id that is not present is ignored.
    ''' </summary>
    Private Sub RemoveFileId(ByVal FileId As Long)
        If m_BusyFileIds.ContainsKey(FileId) Then
            m_BusyFileIds(FileId) -= 1
            If m_BusyFileIds(FileId) <= 0 Then
                m_BusyFileIds.Remove(FileId)
                _BusyFileIds.Remove(FileId)
            End If
        End If
    End Sub
End Class
End Namespace
