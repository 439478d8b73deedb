' Keeps two kinds of bookkeeping for the task queue manager: expiring self-generated change
' filters per root, and conflict checks and requeueing for pending file requests.
' DiscardObsoleteEventFilters prunes one root's filters under m_SelfGenChangeEventsLock. FileInUse
' and NodeInUse take the LockJrnlQueues mutex before reading the request collections.
' ChildItemInUse takes no lock of its own. RequeueDelayedRequests and QueueAllDelayedRequests move
' entries from m_DelayedRequestQueue into m_RequestQueue under a time-plus-counter key, then set
' m_RequestQueued so a waiting consumer wakes.
Imports LandaRia
Imports ElvaVo
Imports SPICommonSource.OSIO_Helper
Imports SPICommonSource
Imports SPIComServiceSetLib
Imports ZendaTec

Namespace SyncQMgrLib
Partial Public Class TaskQueueManager
  Implements IDisposable

#Region "Members"

#End Region

  ''' <summary>
  ''' Removes the filters of one root whose expire time is at or before EventTime. ForceScan skips
  ''' the shortcut that returns early when the root's next expiry is still in the future.
  ''' </summary>
  Public Sub DiscardObsoleteEventFilters(ByVal EventTime As Date, _
                                         ByVal RelIdx As Int32, _
                                         ByVal RootIndex As Int32, _
                   Optional ByVal ForceScan As Boolean = False)

    Dim nLogTrace As Int32
    Const cDefTrace As Int32 = 1
    Dim RootKey As Int64
    Dim SelfGenEventRoot As SelfGenEventRoot = Nothing
    Dim nExpireCount As Integer

    ' Packs RelIdx into the high 32 bits and RootIndex into the low 32 bits, because shift binds
    ' tighter than Or. For example, RelIdx=2 and RootIndex=5 give 2<<32 Or 5 = 8589934597.
    RootKey = CLng(RelIdx) << 32 Or RootIndex

    ' The first lock pass only finds the root and decides whether a scan is needed. A root that is
    ' not registered makes the call a no-op.
    SyncLock m_SelfGenChangeEventsLock
      If Not m_SelfGenEventRoots.TryGetValue(RootKey, SelfGenEventRoot) Then
        Exit Sub
      End If
      ' If EventTime is before the root's recorded next expiry, nothing can be due yet, so the
      ' method logs the counts and returns without scanning.
      If EventTime < SelfGenEventRoot.NextSelfChangeExpire AndAlso _
         Not ForceScan Then
        If cSPI.cMELRADEXLog.LogIsActive Then
          With SelfGenEventRoot
            cSPI.cMELRADEXLog.InsertMsg( _
              String.Format("Filters for RelIdx={0}, RootIndex={1}. " & _
                            "SelfGenChangeEvents.Count={2:n0}, " & _
                            "NextSelfChangeExpire.ToLocalTime={3:yyyy-MM-dd HH:mm:ss}, " & _
                            "NextSelfGenExpires.Count={4:n0}", _
                            .RelIdx, .RootIdx, .SelfGenChangeEvents.Count, _
                            .NextSelfChangeExpire.ToLocalTime, .NextSelfGenExpires.Count), True, True)
          End With
        End If
        Exit Sub
      End If
    End SyncLock

    Try
      nLogTrace = cSPI.MELRADEXEnter("TaskQueueManager.DiscardObsoleteEventFilters", cDefTrace)
      With SelfGenEventRoot
        If cSPI.cMELRADEXLog.LogIsActive Then
          cSPI.cMELRADEXLog.InsertMsg( _
            String.Format("ForceScan={0}, EventTime={1:yyyy-MM-dd HH:mm:ss}, RelIdx={2}, " & _
                          "RootIndex={3}, NextSelfGenExpires.Count={4:n0}", _
                          ForceScan, EventTime.ToLocalTime, RelIdx, RootIndex, .NextSelfGenExpires.Count), True, True)
        End If
        ' The lock is taken again for the scan because it was released after the early checks. The
        ' queue and dictionary change only while this lock is held.
        SyncLock m_SelfGenChangeEventsLock
          ' The loop walks the expiry queue from its head, discarding entries until it meets one
          ' that expires after EventTime. The scan therefore relies on earlier-expiring paths
          ' sitting nearer the head.
          While .NextSelfGenExpires.Count > 0
            Dim SubPath As String = .NextSelfGenExpires.Peek
            Dim SelfGenEvent As SelfGenEventRoot.SelfGenEvent = Nothing
            If .SelfGenChangeEvents.TryGetValue(SubPath, SelfGenEvent) Then
              ' A filter at or beyond DBDateSafeMax never expires. Only its queue entry is
              ' dropped, and the filter stays in SelfGenChangeEvents.
              If SelfGenEvent.ExpireTime >= MELRADEXBase.DBDateSafeMax Then
                .NextSelfGenExpires.Dequeue()
              ElseIf SelfGenEvent.ExpireTime > EventTime Then
                If cSPI.cMELRADEXLog.LogIsActive Then
                  cSPI.cMELRADEXLog.InsertMsg( _
                    String.Format("Future expire time found for RelIdx={0}, " & _
                                  "RootIndex={1}, SubPath={2}, " & _
                                  "ExpireTime.ToLocalTime={3:yyyy-MM-dd HH:mm:ss}", _
                                  RelIdx, RootIndex, SubPath, SelfGenEvent.ExpireTime.ToLocalTime), True, True)
                End If
                ' We have gone as far as we can - this is the next time to discard one.
                Exit While
              Else
                If cSPI.cMELRADEXLog.LogIsActive Then
                  cSPI.cMELRADEXLog.InsertMsg( _
                    String.Format("Removing expired filter for RelIdx={0}, " & _
                                  "RootIndex={1}, SubPath={2}, " & _
                                  "ExpireTime.ToLocalTime={3:yyyy-MM-dd HH:mm:ss}", _
                                  RelIdx, RootIndex, SubPath, SelfGenEvent.ExpireTime.ToLocalTime), True, True)
                End If
                ' A due filter is removed from both structures, and nExpireCount feeds the summary
                ' written in Finally.
                .SelfGenChangeEvents.Remove(SubPath)
                .NextSelfGenExpires.Dequeue()
                nExpireCount += 1
              End If
            Else
              ' A queued path with no matching filter is stale, so it is simply dequeued.
              .NextSelfGenExpires.Dequeue()
            End If
          End While
        End SyncLock
      End With
    Catch ex As Exception
      SPI_AssertErrAttach(ex, "", "")
      Throw
    Finally
      ' The summary runs whether or not the scan threw, and it reads the counts under the lock so
      ' they are consistent.
      If cSPI.cMELRADEXLog.LogIsActive Then
        SyncLock m_SelfGenChangeEventsLock
          With SelfGenEventRoot
            cSPI.cMELRADEXLog.InsertMsg( _
              String.Format("Removed {0:n0} filters for RelIdx={1}, " & _
                            "RootIndex={2}. SelfGenChangeEvents.Count={3:n0}, " & _
                            "NextSelfChangeExpire.ToLocalTime={4:yyyy-MM-dd HH:mm:ss}, " & _
                            "NextSelfGenExpires.Count={5:n0}", _
                            nExpireCount, .RelIdx, .RootIdx, _
                .SelfGenChangeEvents.Count, .NextSelfChangeExpire.ToLocalTime, _
                .NextSelfGenExpires.Count), True, True)
          End With
        End SyncLock
      End If
      cSPI.MELRADEXExit(nLogTrace)
    End Try

  End Sub

  ''' <summary>
  ''' Reports whether m_QueueIndexes holds a key for this file. The key is NodeItemId followed by
  ''' the upper-cased file name, so only the file name part is case-insensitive.
  ''' </summary>
  Public Function FileInUse(ByVal NodeItemId As String, _
                            ByVal FileName As String) As Boolean

    Dim nLogTrace As Int32
    Const DefTrace As Int32 = 0

    Try
      nLogTrace = cSPI.MELRADEXEnter("TaskQueueManager.FileInUse", DefTrace)

      ' Every queue read in this file that goes through a public entry point is done while holding
      ' this mutex. It is released in Finally on both the normal path and the exception path.
      LockJrnlQueues.WaitOne()

      ' For example, NodeItemId "N1\" and FileName "a.txt" look up "N1\A.TXT".
      FileInUse = m_QueueIndexes.ContainsKey(NodeItemId & FileName.ToUpperInvariant)
      If FileInUse AndAlso cSPI.cMELRADEXLog.LogIsActive Then
        cSPI.cMELRADEXLog.InsertMsg( _
                  "FileInUse = True in QueueIndexes for " & NodeItemId & FileName.ToUpperInvariant, True, True)
      End If

    Catch ex As Exception
      SPI_AssertErrAttach(ex, "", "")
      Throw
    Finally
      cSPI.MELRADEXExit(nLogTrace)
      LockJrnlQueues.ReleaseMutex()
    End Try

  End Function

  ''' <summary>
  ''' Returns True when another request touches the same folder subtree as Request. It scans the
  ''' request queue and busy requests always, and the delayed and completed queues only when asked.
  ''' It returns on the first hit, and falls through to False.
  ''' </summary>
  Private Function ChildItemInUse(ByVal Request As FileTaskRequest, _
                                  ByVal TestCompleted As Boolean, _
                                  ByVal TestDelayed As Boolean) As Boolean

    Dim nLogTrace As Int32
    Const DefTrace As Int32 = 1
    Dim RequestFolderId As String

    Try
      nLogTrace = cSPI.MELRADEXEnter("TaskQueueManager.ChildItemInUse", DefTrace)

      ' A real folder becomes the prefix "NodeItemId + NAME\", so only items inside that folder
      ' match. A file, or the temp folder, matches on NodeItemId itself, which also covers deeper
      ' items under the same parent.
      If Request.IsFolder AndAlso Request.PrimaryFileName <> SureSyncTempFolder Then
        RequestFolderId = Request.NodeItemId & Request.PrimaryFileName.ToUpperInvariant & "\"
      Else
        RequestFolderId = Request.NodeItemId
      End If

      ' Test Request Queue
      For Each OtherRequest As FileTaskRequest In m_RequestQueue.Values
        ' A temp-folder request sitting exactly at the prefix is excluded. For example, the prefix
        ' "N1\DATA\SUB\" matches an item at "N1\DATA\SUB\X\".
        If OtherRequest.NodeItemId.StartsWith(RequestFolderId) AndAlso Not _
           (OtherRequest.IsFolder AndAlso OtherRequest.PrimaryFileName = SureSyncTempFolder AndAlso _
            OtherRequest.NodeItemId = RequestFolderId) Then

          If cSPI.cMELRADEXLog.LogIsActive Then
            cSPI.cMELRADEXLog.InsertMsg( _
              String.Format("Child request in queue: {0}, RequestId={1}, Path={2}" & vbNewLine & _
                            "New request: {3}, RequestId={4}, Path={5}", _
                            OtherRequest.FileAction.ToString, OtherRequest.RequestId.ToString, OtherRequest.NodeItemId & OtherRequest.PrimaryFileName, _
                            Request.FileAction.ToString, Request.RequestId.ToString, Request.NodeItemId & Request.PrimaryFileName), True, True)
          End If

          Return True
        End If
      Next

      If TestDelayed Then
        'Test DelayedRequestQueue
        For Each OtherRequest As FileTaskRequest In m_DelayedRequestQueue
          ' Request itself may be in the delayed queue, so it is excluded by reference to avoid
          ' matching itself.
          If OtherRequest IsNot Request AndAlso OtherRequest.NodeItemId.StartsWith(RequestFolderId) AndAlso Not _
             (OtherRequest.IsFolder AndAlso OtherRequest.PrimaryFileName = SureSyncTempFolder AndAlso _
            OtherRequest.NodeItemId = RequestFolderId) Then

            If cSPI.cMELRADEXLog.LogIsActive Then
              cSPI.cMELRADEXLog.InsertMsg( _
                String.Format("DelayedRequestQueue item in use: {0}, RequestId={1}, Path={2}" & vbNewLine & _
                              "New request: {3}, RequestId={4}, Path={5}", _
                              OtherRequest.FileAction.ToString, OtherRequest.RequestId.ToString, OtherRequest.NodeItemId & OtherRequest.PrimaryFileName, _
                              Request.FileAction.ToString, Request.RequestId.ToString, Request.NodeItemId & Request.PrimaryFileName), True, True)
            End If
            Return True
          End If
        Next
      End If

      ' Next test busy and completed queues.
      For Each OtherRequest As FileTaskRequest In m_BusyRequests.Values
        If OtherRequest.NodeItemId.StartsWith(RequestFolderId) AndAlso Not _
           (OtherRequest.IsFolder AndAlso OtherRequest.PrimaryFileName = SureSyncTempFolder AndAlso _
            OtherRequest.NodeItemId = RequestFolderId) Then

          If cSPI.cMELRADEXLog.LogIsActive Then
            ' For a forwarding request, the log shows the forwarded action rather than
            ' ForwardingRequest. This affects only the log text.
            Dim FileAction As FileTaskRequest.ActionRequests = OtherRequest.FileAction
            If FileAction = FileTaskRequest.ActionRequests.ForwardingRequest Then
              FileAction = OtherRequest.ForwardedFileAction
            End If
            cSPI.cMELRADEXLog.InsertMsg( _
              String.Format("BusyRequest item in use: {0}, RequestId={1}, Path={2}" & vbNewLine & _
                            "New request: {3}, RequestId={4}, Path={5}", _
                            FileAction.ToString, OtherRequest.RequestId.ToString, OtherRequest.NodeItemId & OtherRequest.PrimaryFileName, _
                            Request.FileAction.ToString, Request.RequestId.ToString, Request.NodeItemId & Request.PrimaryFileName), True, True)
          End If
          Return True
        End If
      Next

      ' The completed queue is checked only when TestCompleted is set. RequeueDelayedRequests
      ' passes False here.
      If TestCompleted Then
        For Each OtherRequest As FileTaskRequest In m_CompletedRequestQueue
          If OtherRequest.NodeItemId.StartsWith(RequestFolderId) AndAlso Not _
             (OtherRequest.IsFolder AndAlso OtherRequest.PrimaryFileName = SureSyncTempFolder AndAlso _
            OtherRequest.NodeItemId = RequestFolderId) Then

            If cSPI.cMELRADEXLog.LogIsActive Then
              cSPI.cMELRADEXLog.InsertMsg( _
                String.Format("CompletedRequestQueue item in use: {0}, RequestId={1}, Path={2}" & vbNewLine & _
                              "New request: {3}, RequestId={4}, Path={5}", _
                              OtherRequest.FileAction.ToString, OtherRequest.RequestId.ToString, OtherRequest.NodeItemId & OtherRequest.PrimaryFileName, _
                              Request.FileAction.ToString, Request.RequestId.ToString, Request.NodeItemId & Request.PrimaryFileName), True, True)
            End If
            Return True
          End If
        Next
      End If

    Catch ex As Exception
      SPI_AssertErrAttach(ex, "", "")
      Throw
    Finally
      cSPI.MELRADEXExit(nLogTrace)
    End Try

  End Function

  ''' <summary>
  ''' Returns True if any request in the request, delayed, busy or completed collections has this
  ''' node. CheckSubNodes selects a prefix match instead of an exact match.
  ''' </summary>
  Public Function NodeInUse(ByVal NodeItemId As String, _
                            ByVal CheckSubNodes As Boolean) As Boolean

    Dim nLogTrace As Int32
    Const DefTrace As Int32 = 1

    Try
      nLogTrace = cSPI.MELRADEXEnter("TaskQueueManager.NodeInUse", DefTrace)

      ' The mutex covers all four scans and the NodeInUseConflicts updates made on matched
      ' requests.
      LockJrnlQueues.WaitOne()

      ' Test Request Queue
      For Each Request As FileTaskRequest In m_RequestQueue.Values
        If CheckSubNodes Then
          ' The function's result variable carries the last comparison. When it is True the loop
          ' exits, and when nothing matches it ends False.
          NodeInUse = Request.NodeItemId.StartsWith(NodeItemId)
        Else
          NodeInUse = (Request.NodeItemId = NodeItemId)
        End If
        If NodeInUse Then
          ' NodeInUseConflicts is created on first use. Each NodeItemId is recorded at most once
          ' per request, and only the first matching request is marked.
          If Request.NodeInUseConflicts Is Nothing Then
            Request.NodeInUseConflicts = New Generic.List(Of String)
          End If
          If Not Request.NodeInUseConflicts.Contains(NodeItemId) Then
            Request.NodeInUseConflicts.Add(NodeItemId)
          End If
          If cSPI.cMELRADEXLog.LogIsActive Then
            cSPI.cMELRADEXLog.InsertMsg( _
              "RequestQueue item in use: " & Request.NodeItemId & Request.PrimaryFileName & _
              vbNewLine & "For NodeItemId=" & NodeItemId, True, True)
          End If
          Exit Function
        End If
      Next

      ' Test DelayedRequestQueue
      For Each Request As FileTaskRequest In m_DelayedRequestQueue
        If CheckSubNodes Then
          NodeInUse = Request.NodeItemId.StartsWith(NodeItemId)
        Else
          NodeInUse = (Request.NodeItemId = NodeItemId)
        End If
        If NodeInUse Then
          If Request.NodeInUseConflicts Is Nothing Then
            Request.NodeInUseConflicts = New Generic.List(Of String)
          End If
          If Not Request.NodeInUseConflicts.Contains(NodeItemId) Then
            Request.NodeInUseConflicts.Add(NodeItemId)
          End If
          If cSPI.cMELRADEXLog.LogIsActive Then
            cSPI.cMELRADEXLog.InsertMsg( _
              "DelayedRequestQueue item in use: " & Request.NodeItemId & Request.PrimaryFileName & _
              vbNewLine & "For NodeItemId=" & NodeItemId, True, True)
          End If
          Exit Function
        End If
      Next

      ' Next test busy and completed queues.
      For Each Request As FileTaskRequest In m_BusyRequests.Values
        If CheckSubNodes Then
          NodeInUse = Request.NodeItemId.StartsWith(NodeItemId)
        Else
          NodeInUse = (Request.NodeItemId = NodeItemId)
        End If
        If NodeInUse Then
          If Request.NodeInUseConflicts Is Nothing Then
            Request.NodeInUseConflicts = New Generic.List(Of String)
          End If
          If Not Request.NodeInUseConflicts.Contains(NodeItemId) Then
            Request.NodeInUseConflicts.Add(NodeItemId)
          End If
          If cSPI.cMELRADEXLog.LogIsActive Then
            cSPI.cMELRADEXLog.InsertMsg( _
              "BusyRequest item in use: " & Request.NodeItemId & Request.PrimaryFileName & _
              vbNewLine & "For NodeItemId=" & NodeItemId, True, True)
          End If
          Exit Function
        End If
      Next

      ' The completed queue is scanned unconditionally here, unlike in ChildItemInUse.
      For Each Request As FileTaskRequest In m_CompletedRequestQueue
        If CheckSubNodes Then
          NodeInUse = Request.NodeItemId.StartsWith(NodeItemId)
        Else
          NodeInUse = (Request.NodeItemId = NodeItemId)
        End If
        If NodeInUse Then
          If Request.NodeInUseConflicts Is Nothing Then
            Request.NodeInUseConflicts = New Generic.List(Of String)
          End If
          If Not Request.NodeInUseConflicts.Contains(NodeItemId) Then
            Request.NodeInUseConflicts.Add(NodeItemId)
          End If
          If cSPI.cMELRADEXLog.LogIsActive Then
            cSPI.cMELRADEXLog.InsertMsg( _
              "CompletedRequestQueue item in use: " & Request.NodeItemId & Request.PrimaryFileName & _
              vbNewLine & "For NodeItemId=" & NodeItemId, True, True)
          End If
          Exit Function
        End If
      Next

    Catch ex As Exception
      SPI_AssertErrAttach(ex, "", "")
      Throw
    Finally
      cSPI.MELRADEXExit(nLogTrace)
      LockJrnlQueues.ReleaseMutex()
    End Try

  End Function

  ''' <summary>
  ''' Moves delayed requests back into m_RequestQueue once they are due or the manager is idle,
  ''' subject to folder-conflict and copy-throttle checks. It takes no lock itself.
  ''' </summary>
  Private Sub RequeueDelayedRequests()

    Dim nLogTrace As Int32
    Const DefTrace As Int32 = 1

    ' The earliest delayed time persists across calls, so most calls return immediately until that
    ' time passes or TestDelayedRequestQueue is set.
    Static NextDelayedDate As Date = MELRADEXBase.DBDateSafeMax

    If Not TestDelayedRequestQueue AndAlso Date.UtcNow < NextDelayedDate Then
      Exit Sub
    End If

    Try
      nLogTrace = cSPI.MELRADEXEnter("TaskQueueManager.RequeueDelayedRequests", DefTrace)
      ' Both the flag and the earliest time are reset before the pass. The pass then recomputes
      ' the earliest time over every item it visits.
      TestDelayedRequestQueue = False
      NextDelayedDate = MELRADEXBase.DBDateSafeMax

      ' This is a list of files that need a time delay before THEY OR SUBSEQUENT RPL FILES are deleted, moved, or renamed.
      Dim NextCopyDate As Date = MELRADEXBase.DBDateZero
      ' The list is walked backwards so that removing the current item does not shift the indexes
      ' still to be visited.
      For Idx As Int32 = m_DelayedRequestQueue.Count - 1 To 0 Step -1
        Dim Node As FileTaskRequest = m_DelayedRequestQueue(Idx)
        Dim Request As FileTaskRequest = Node
        ' The minimum is taken before any move, so it also includes items requeued in this pass.
        If Request.WhenToProcess < NextDelayedDate Then
          NextDelayedDate = Request.WhenToProcess
        End If
        ' An item is released when it is due, or early when both m_RequestQueue and m_BusyRequests
        ' are empty.
        If Request.WhenToProcess <= Date.UtcNow OrElse _
           (m_RequestQueue.Count = 0 AndAlso m_BusyRequests.Count = 0) Then
          Dim Queue As Boolean
          ' Only folder deletes and renames need extra checks. Every other request is queued.
          If Not Request.IsFolder OrElse (Request.FileAction <> _
             FileTaskRequest.ActionRequests.Delete AndAlso Request.FileAction <> _
             FileTaskRequest.ActionRequests.Rename) Then
            Queue = True
          Else
            ' A folder delete or rename waits while any scan is pending for it, or while a child
            ' item is queued, delayed or busy.
            Queue = Not ptrAnyScanPending.Invoke(Node) AndAlso _
              Not ChildItemInUse(Node, False, True)
          End If
          If Queue Then
            ' A request for which IsBusyFolderDeleteOrRename returns True is left in the delayed
            ' queue.
            If Not IsBusyFolderDeleteOrRename(Node, False) Then
              ' With throttling on, a copy stays delayed if any of its copy targets belongs to a
              ' service that reports DelayFileCopies.
              If m_AllowDiskBusyThrottle AndAlso Request.IsCopyAction Then
                ' Delay all copies
                Dim DelayedByThrottle As Boolean = False
                For Each ActionPath As ActionPath In Request.ActionPaths
                  If ActionPath.ActionResult = ActionPath.ActionResults.Copy Then
                    Dim Service As ComServiceItem = m_ComServiceSet.FindServiceByComputerName(ActionPath.ComServerNameUpper)
                    If Service.DelayFileCopies Then
                      If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg(String.Format("{0} is too busy to process a new copy action. ", Service.DisplayName(False)), True, True)
                      End If
                      DelayedByThrottle = True
                      Exit For
                    End If
                  End If
                Next
                ' Continue For leaves the item in the delayed list for a later pass.
                If DelayedByThrottle Then
                  Continue For
                End If
              End If
              m_DelayedRequestQueue.Remove(Node)
              ' A released folder delete or rename is given a processing time half a second from
              ' now.
              If Request.IsFolder AndAlso _
                 (Request.FileAction = FileTaskRequest.ActionRequests.Delete OrElse _
                  Request.FileAction = FileTaskRequest.ActionRequests.Rename) Then
                Request.WhenToProcess = Date.UtcNow.AddSeconds(0.5)
              ElseIf Request.IsCopyAction Then
                ' The first copy with ProcessedSelfGen set in this pass sets NextCopyDate to one
                ' second from now, while keeping its own time. Each copy visited after it, at
                ' lower indexes, is moved to that time.
                If NextCopyDate > MELRADEXBase.DBDateZero Then
                  ' Force all copies to occur after delete or rename completes
                  Request.WhenToProcess = NextCopyDate
                ElseIf (Node.Flags2 And FileTaskRequest.RequestFlags2.ProcessedSelfGen) Then
                  NextCopyDate = Date.UtcNow.AddSeconds(1)
                End If
              End If
              ' The counter makes each key unique, so Add cannot fail on a duplicate key when two
              ' requests share a time. For example, counter 42 is written as "0000000042".
              Dim FolderCount As Int32 = Threading.Interlocked.Increment(m_FileTaskRequestSuffix)
              ' The round-trip "o" format is fixed-width for UTC dates, so ordinal key order
              ' follows processing time first and counter second.
              m_RequestQueue.Add(Request.WhenToProcess.ToString("o") &
                                 FolderCount.ToString("0000000000"), Node)
              ' The consumer is signalled after each requeued item.
              m_RequestQueued.Set()
              If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg( _
                  String.Format( _
                    "Re-Queued to RequestQueue: FileAction={0}, " &
                    "WhenToProcess.ToLocalTime={1:yyyy-MM-dd HH:mm:ss}, " &
                    "Path={2}, RequestId={3}", _
                    Request.FileAction.ToString, Request.WhenToProcess.ToLocalTime, _
                    Request.NodeItemId & Node.PrimaryFileName, _
                    Request.RequestId.ToString), True, True)
              End If
            End If
          End If
        End If
      Next
    Catch ex As Exception
      SPI_AssertErrAttach(ex, "", "")
      Throw
    Finally
      If cSPI.cMELRADEXLog.LogIsActive AndAlso _
        m_DelayedRequestQueue.Count > 0 Then
        cSPI.cMELRADEXLog.InsertMsg( _
          String.Format("{0:n0} items in DelayedRequestQueue. " & _
                        "NextDelayedDate.ToLocalTime={1:yyyy-MM-dd HH:mm:ss}, " & _
                        "m_AllowDiskBusyThrottle={2}", _
                        m_DelayedRequestQueue.Count, _
                        NextDelayedDate.ToLocalTime, _
                        m_AllowDiskBusyThrottle), True, True)
        ' When nothing is queued and the next delayed time is still ahead, the pending delayed
        ' items are logged one by one.
        If m_RequestQueue.Count = 0 AndAlso _
           NextDelayedDate > Date.UtcNow Then
          For Each DelayedRequest As FileTaskRequest In _
            m_DelayedRequestQueue
            cSPI.cMELRADEXLog.InsertMsg( _
              String.Format( _
                "DelayedRequest WhenToProcess.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}, " & _
                "JrnlItemNumber={1}, Path={2}", _
                DelayedRequest.WhenToProcess.ToLocalTime, _
                DelayedRequest.JrnlItemNumber, DelayedRequest.NodeItemId & _
                DelayedRequest.PrimaryFileName), True, True _
              )
          Next
        End If
      End If
      cSPI.MELRADEXExit(nLogTrace)
    End Try

  End Sub

  ''' <summary>
  ''' Moves every delayed request into m_RequestQueue at once, with the current time and without the
  ''' conflict or throttle checks that RequeueDelayedRequests applies.
  ''' </summary>
  Public Sub QueueAllDelayedRequests()

    Dim nLogTrace As Int32
    Const DefTrace As Int32 = 1

    Try
      nLogTrace = cSPI.MELRADEXEnter("TaskQueueManager.QueueAllDelayedRequests", DefTrace)
      LockJrnlQueues.WaitOne()

      ' All items share one timestamp, so their keys differ only by counter. The highest index is
      ' visited first and gets the lowest counter.
      Dim RequestDate As Date = Date.UtcNow
      For Idx As Int32 = m_DelayedRequestQueue.Count - 1 To 0 Step -1
        Dim Request As FileTaskRequest = m_DelayedRequestQueue(Idx)
        m_DelayedRequestQueue.Remove(Request)
        Request.WhenToProcess = RequestDate
        ' As in RequeueDelayedRequests, the padded counter keeps the keys unique.
        Dim FolderCount As Int32 = Threading.Interlocked.Increment(m_FileTaskRequestSuffix)
        m_RequestQueue.Add(Request.WhenToProcess.ToString("o") & _
                           FolderCount.ToString("0000000000"),
                           Request)
        If cSPI.cMELRADEXLog.LogIsActive Then
          cSPI.cMELRADEXLog.InsertMsg( _
            String.Format("Re-Queued to RequestQueue: {0} {1}, RequestId={2}",
                          Request.FileAction.ToString,
                          Request.NodeItemId & Request.PrimaryFileName,
                          Request.RequestId), True, True)
        End If
      Next
      ' The consumer is signalled once after the loop, even when the delayed list was empty.
      m_RequestQueued.Set()
    Catch ex As Exception
      SPI_AssertErrAttach(ex, "", "")
      Throw
    Finally
      cSPI.MELRADEXExit(nLogTrace)
      LockJrnlQueues.ReleaseMutex()
    End Try

  End Sub

End Class
End Namespace
