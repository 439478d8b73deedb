' Sends batches of file task requests to their com services asynchronously and keeps the journal
' work queue, where monitor events for the same item are merged. AsyncSendRequests starts up to 30
' requests at a time through delegate BeginInvoke and waits for the whole group. It swaps each
' original request for the one the service returned and folds all results into the first request,
' which goes to FileTaskRequestComplete. Under LockJrnlQueues it then clears the requests from
' m_BusyRequests, decrements m_SentToServiceCount and sets m_RequestQueued. QueueJrnlWork and
' ReQueueJrnlWork hold the same mutex while editing m_JrnlWorkQueue (keyed by RequestKeyValue, so
' an item is removed and re-added whenever its WhenToProcess changes) and m_JrnlWorkQueueIndexes
' (lookup by path key or rename FRN key), and set m_JrnlWorkQueued to wake whoever waits on it.
Imports LandaRia.SPIHelper
Imports ElvaVo.MELRADEXEnums
Imports SyncSQLDBLib
Imports ZendaTec
Imports LandaRia
Imports SPIComServiceSetLib
Imports System.Text
Imports System.Threading

Namespace SyncQMgrLib
Partial Public Class TaskQueueManager
    Implements IDisposable

    ''' <summary>
    ''' RequestsToSend must hold at least one request: Item(0) is read after the batches, and an
    ''' empty list throws there, which the outer Catch only reports. The Finally block still runs in
    ''' every case, so busy entries and the sent count are released whether sending succeeded or
    ''' not.
    ''' </summary>
    Friend Sub AsyncSendRequests(ByVal RequestsToSend As Generic.List(Of FileTaskRequest))

        Dim methodReturn As Integer = 0
        Try
            ' Log lines are held in a buffer during the call and written out by FlushBufferedLines
            ' as the very last step of the outer Finally.
            cSPI.cMELRADEXLog.BufferedLinesMax = 30
            Dim enterExitLevel As Integer = 1
            methodReturn = cSPI.MELRADEXEnter("TaskQueueManager.AsyncSendRequests", enterExitLevel)
            Dim RequestCount As Integer
            Dim TotalRequestsHandled As Integer = 0

            ' Each pass handles at most 30 requests, starting at TotalRequestsHandled; 65 requests
            ' are sent as passes of 30, 30 and 5. Keeping a batch at 30 also keeps the handle
            ' array well under WaitHandle.WaitAll's limit of 64 handles.
            While TotalRequestsHandled < RequestsToSend.Count

                RequestCount = 0

                ' waitHandles, dels and ars are parallel lists: entry r of each belongs to request
                ' TotalRequestsHandled + r, which the result loop below relies on.
                Dim waitHandles As Generic.List(Of WaitHandle) = New Generic.List(Of WaitHandle)
                Dim dels As Generic.List(Of ComServiceItem.FileIOFileTaskRequestDelegate) = New Generic.List(Of ComServiceItem.FileIOFileTaskRequestDelegate)
                Dim ars As Generic.List(Of IAsyncResult) = New Generic.List(Of IAsyncResult)

                Try
                    For i As Integer = TotalRequestsHandled To RequestsToSend.Count - 1
                        If RequestCount >= 30 Then Exit For
                        RequestCount += 1
                        Dim req As ZendaTec.FileTaskRequest = RequestsToSend.Item(i)
                        Dim svc As ComServiceItem = m_ComServiceSet.FindServiceByComputerName(req.ComServerName)
                        ' With no service for the server name, only the still-Pending action paths
                        ' are marked ErrorComServiceNotFound. An already-signaled ManualResetEvent
                        ' and Nothing entries keep the three lists aligned, so WaitAll does not
                        ' block on this request and no EndInvoke is attempted for it.
                        If svc Is Nothing Then
                            For Each ap As ZendaTec.ActionPath In req.ActionPaths
                                If ap.ActionResult = ActionPath.ActionResults.Pending Then
                                    ap.ActionResult = ActionPath.ActionResults.ErrorComServiceNotFound
                                    ap.ResultEx = New MELRADEXException(cSPI, Nothing, 3, String.Format(SPI_Msg(5483), req.ComServerName), MELRADEXBase.EventSeverity.Error, MELRADEXBase.EventCategory.ComServerError)
                                End If
                            Next
                            waitHandles.Add(New ManualResetEvent(True))  'Add a dummy requestion handle
                            ars.Add(Nothing)
                            dels.Add(Nothing)
                        Else
                            ''Forward Copy actions to source location only if communicating with a remote SPIService
                            ''Checked svc against m_ComServiceSet.LocalServiceItem() instead of IPC_Address 
                            ''  incase the SPI plugin was setup to run as a service.
                            If (svc IsNot m_ComServiceSet.LocalServiceItem) AndAlso req.IsFolder = False AndAlso req.IsCopyAction Then
                                ' A non-folder copy bound for a remote service is sent as
                                ' ForwardCopy through the local service instead. The real action
                                ' is kept in ForwardedFileAction and restored on the original
                                ' request after the batch completes.
                                req.ForwardedFileAction = req.FileAction
                                req.FileAction = FileTaskRequest.ActionRequests.ForwardCopy
                                svc = m_ComServiceSet.LocalServiceItem
                            End If
                            ' The delegate is bound to the chosen service's FileIOFileTaskRequest,
                            ' and BeginInvoke runs it in the background with (req, True,
                            ' Int32.MaxValue), so every request in the batch is started before any
                            ' result is awaited.
                            Dim del As ComServiceItem.FileIOFileTaskRequestDelegate = New ComServiceItem.FileIOFileTaskRequestDelegate(AddressOf svc.FileIOFileTaskRequest)
                            If cSPI.cMELRADEXLog.LogIsActive Then
                                cSPI.cMELRADEXLog.InsertMsg(String.Format("AsyncCall to FileIOFileTaskRequest for RequestId={0} on {1}", req.RequestId, req.ComServerName))
                            End If
                            Dim ar As IAsyncResult = del.BeginInvoke(req, True, Int32.MaxValue, Nothing, Nothing)
                            dels.Add(del)
                            ars.Add(ar)
                            waitHandles.Add(ar.AsyncWaitHandle)  'This array reference is used to wait for the ARs in the group to complete!

                            'If file/folder was being copied to destination make sure to sleep 500 ms.  
                            'Otherwise it is possible to access a file before it is committed locally.
                            'Noticed issue where SPI misses lastaccessed event when watching on Copy/CO volumes.
                            If req.IsCopyAction AndAlso (req.Flags2 And FileTaskRequest.RequestFlags2.MonitorBasisCopy) <> FileTaskRequest.RequestFlags2.None Then
                                ' Because this sleep is inside the dispatch loop, each such copy
                                ' request delays the start of the next request in the batch by 500
                                ' ms.
                                System.Threading.Thread.Sleep(500)
                                svc.GetIOServiceStatus()
                            End If
                        End If
                    Next
                    Dim r As Integer
                    ' WaitAll with no timeout blocks until every handle in the batch is signaled.
                    ' Both branches set r to -1 because the loop below increments r before using
                    ' it, so its first index is 0.
                    If System.Threading.WaitHandle.WaitAll(waitHandles.ToArray) Then
                        r = -1
                    Else
                        r = -1
                    End If
                    ' This loop walks the same index range as the dispatch loop and stops once r
                    ' passes the last handle of this batch. In the second pass over 65 requests, i
                    ' starts at 30 and the loop exits at i = 60, when r reaches 30.
                    For i As Integer = TotalRequestsHandled To RequestsToSend.Count - 1
                        r += 1
                        If r >= waitHandles.Count Then Exit For
                        Dim reqOrig As ZendaTec.FileTaskRequest = RequestsToSend.Item(i)
                        ' The original FileAction is restored whatever the outcome, so a
                        ' ForwardCopy never remains on the caller's request.
                        If reqOrig.FileAction = FileTaskRequest.ActionRequests.ForwardCopy Then
                            reqOrig.FileAction = reqOrig.ForwardedFileAction
                        End If
                        ' WaitOne(0) tests the handle without blocking. An unsignaled handle marks
                        ' the request's Pending paths as failed and skips EndInvoke for it.
                        If waitHandles.Item(r).WaitOne(0) = False Then
                            For Each ap As ZendaTec.ActionPath In reqOrig.ActionPaths
                                If ap.ActionResult = ActionPath.ActionResults.Pending Then
                                    ap.ActionResult = ActionPath.ActionResults.ErrorComServiceNotFound
                                    ap.ResultEx = New MELRADEXException(cSPI, Nothing, 0, String.Format(SPI_Msg(6214), reqOrig.ComServerName), MELRADEXBase.EventSeverity.Error, MELRADEXBase.EventCategory.ComServerError)
                                End If
                            Next
                            ' Requests that failed dont get sent to their target 
                        ElseIf dels.Item(r) IsNot Nothing Then
                            Try
                                Dim reqComplt As FileTaskRequest = Nothing
                                ' EndInvoke returns the request as the service sent it back.
                                ' Members of the original request and of each action path are
                                ' merged into it, and a zero OpenRetryDelay is refilled from the
                                ' original. The returned request then takes the original's slot in
                                ' the list. Paths are merged by index, so reqComplt needs at least
                                ' as many action paths as reqOrig.
                                reqComplt = dels.Item(r).EndInvoke(ars.Item(r))
                                reqComplt.MergeUnSerializedMembers(reqOrig)
                                'Ensure client retry properties are set
                                If reqComplt.OpenRetryDelay = 0 Then reqComplt.OpenRetryDelay = reqOrig.OpenRetryDelay
                                For i2 As Integer = 0 To reqOrig.ActionPaths.Count - 1
                                    If reqOrig.ActionPaths(i2) IsNot Nothing Then reqComplt.ActionPaths(i2).MergeUnSerializedMembers(reqOrig.ActionPaths(i2))
                                Next
                                RequestsToSend.Item(i) = reqComplt
                            Catch excInvk As Exception
                                ' A failure at this point is kept on the request's ex only when
                                ' none is set yet, so the first error wins, and the remaining
                                ' requests in the batch are still processed.
                                SPI_AssertErrAttach(excInvk)
                                If RequestsToSend.Item(i).ex Is Nothing Then RequestsToSend.Item(i).ex = New MELRADEXException(cSPI, excInvk)
                            End Try
                        End If
                    Next
                Catch excSend As Exception
                    SPI_AssertErrAttach(excSend)
                    ' Rethrowing skips all remaining batches and FileTaskRequestComplete. The
                    ' outer Catch only reports the error, and the Finally blocks still run.
                    Throw
                Finally
                    ' Every handle in the batch is disposed on every pass, both the dummy
                    ' ManualResetEvents and the async wait handles, even when the batch threw.
                    For Each hnd As IDisposable In waitHandles
                        hnd.Dispose()
                    Next
                End Try
                ' The count includes requests whose service was not found, so they are never
                ' retried in a later pass.
                TotalRequestsHandled += RequestCount
            End While
            ' With several requests, the first one collects everything. The first non-null ex
            ' found in a later request is kept only if the first request has none. Any later
            ' action path whose result is not None overwrites the path at the same index, so the
            ' last such request wins. This assumes later requests have no more action paths than
            ' the first one.
            Dim exReq As FileTaskRequest = RequestsToSend.Item(0)
            If RequestsToSend.Count <> 1 Then
                'Transfer result and ex objects to the first request so that the code below ensures the jrnlQueue items are processed
                For i As Integer = 1 To RequestsToSend.Count - 1
                    If RequestsToSend.Item(i).ex IsNot Nothing AndAlso exReq.ex Is Nothing Then exReq.ex = RequestsToSend.Item(i).ex
                    For i2 As Integer = 0 To RequestsToSend.Item(i).ActionPaths.Count - 1
                        If RequestsToSend.Item(i).ActionPaths(i2).ActionResult <> ActionPath.ActionResults.None Then exReq.ActionPaths(i2) = RequestsToSend.Item(i).ActionPaths(i2)
                    Next
                Next
            End If
            ' MonitorBasisCopy is cleared on the combined request before it is completed, so the
            ' completion step never sees that flag.
            exReq.Flags2 = exReq.Flags2 And (Not FileTaskRequest.RequestFlags2.MonitorBasisCopy)
            Me.FileTaskRequestComplete(exReq)
        Catch ex As Exception
            ' Errors are reported and not rethrown, because this method runs asynchronously and
            ' has no caller to receive them.
            SPI_AssertNotify(ex)
        Finally
            Try
                ' Under the journal mutex, each request id is dropped from m_BusyRequests and
                ' m_SentToServiceCount is decremented once per call, not once per request.
                ' m_RequestQueued is then set so that waiting code can look at the queues again.
                If LockJrnlQueues IsNot Nothing Then
                    LockJrnlQueues.WaitOne()
                    If RequestsToSend IsNot Nothing Then
                        For Each req As FileTaskRequest In RequestsToSend
                            m_BusyRequests.Remove(req.RequestId)
                        Next
                    End If
                    Interlocked.Decrement(m_SentToServiceCount)

                    m_RequestQueued.Set()
                End If
            Catch ex As Exception
                SPI_AssertNotify(ex)
            Finally
                ' ReleaseMutex sits in the inner Finally, so the mutex is released even if the
                ' cleanup above throws, and the buffered log lines are flushed after it.
                cSPI.MELRADEXExit(methodReturn)
                If LockJrnlQueues IsNot Nothing Then LockJrnlQueues.ReleaseMutex()
                cSPI.cMELRADEXLog.FlushBufferedLines()
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' The event returned here is set whenever QueueJrnlWork adds a new item or ReQueueJrnlWork
    ''' reschedules one; merging into an existing item does not set it.
    ''' </summary>
    Public ReadOnly Property JrnlWorkQueued() As EventWaitHandle
        Get
            Return Me.m_JrnlWorkQueued
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when the request becomes a new queue item; merging into an existing item
    ''' returns False. RenameMatched is True only for a full rename matched by FRN. A null request
    ''' throws after the mutex is taken, and the error is logged and rethrown. Null ActionPaths is
    ''' logged and returns False. The mutex is released in Finally on every path.
    ''' </summary>
    Public Function QueueJrnlWork(ByVal Request As FileTaskRequest, Optional ByRef RenameMatched As Boolean = False, Optional ByVal ClearFRN As Boolean = False) As Boolean
        Dim methodReturn As Integer
        Dim ExistingRequest As FileTaskRequest = Nothing
        Try
            methodReturn = cSPI.MELRADEXEnter("TaskQueueManager.QueueJrnlWork", 1)
            Me.LockJrnlQueues.WaitOne()
            RenameMatched = False
            If Request Is Nothing Then Throw New ApplicationException("FileTaskRequest is nothing.")
            With Request
                If .ActionPaths Is Nothing Then
                    cSPI.cMELRADEXLog.InsertMsg("FileTaskRequest ActionPaths is nothing. ", True, True)
                    Exit Try
                End If
                ' Every action path except the trigger path loses its FRN, and the trigger path
                ' loses it too when ClearFRN is set. At most the trigger path can therefore carry
                ' an FRN into the matching below.
                If Request.ActionPaths IsNot Nothing Then
                    For Each action As ActionPath In Request.ActionPaths
                        If action.IdxPath <> .TriggerPathIdx Then
                            action.FRN = New FRN With {.FRN1 = 0, .FRN2 = 0}
                        Else
                            If ClearFRN Then
                                action.FRN = New FRN With {.FRN1 = 0, .FRN2 = 0}
                            End If
                        End If
                    Next
                End If
                Dim RenameFRNKey As StringBuilder = Nothing
                ' Every queued request is turned into a ProcessJournalEvent action, whatever
                ' action it had before.
                .FileAction = FileTaskRequest.ActionRequests.ProcessJournalEvent
#Region "Set JrnlMonitor queue delay"
                ' LatestJrnlEventQueueTime only moves forward, and only for first attempts (no
                ' open retries, at most one file retry) that are due within the hour. A request
                ' due in 5 s updates it; one due in 2 h is ignored.
                If .OpenRetriesAttempted = 0 AndAlso .FileRetriesAttempted <= 1 AndAlso .WhenToProcess > LatestJrnlEventQueueTime AndAlso
                        .WhenToProcess < Date.UtcNow.AddHours(1) Then _LatestJrnlEventQueueTime = .WhenToProcess
#End Region
                ' The path key joins NodeItemId with the upper-cased PrimaryFileName, so path
                ' matching ignores the case of the file name.
                Dim PathKey As String = .NodeItemId & .PrimaryFileName.ToUpperInvariant
                ' Only events whose trigger path has a non-zero FRN and a rename reason get an FRN
                ' key, of the form IdxRel~VolumeKey~FRN. Other events with an FRN have it cleared
                ' at the Else below, so only rename events are ever indexed by FRN.
                If .TriggerPathIdx >= 0 Then
                    Dim TriggerPathFRN = .ActionPaths(.TriggerPathIdx).FRN
                    If TriggerPathFRN.FRN1 <> 0 OrElse TriggerPathFRN.FRN2 <> 0 Then
                        If (.MonReason And (USN_ReasonCodes.RENAME_NEW_NAME Or USN_ReasonCodes.RENAME_OLD_NAME)) <> 0 Then
                            RenameFRNKey = New StringBuilder(256)
                            RenameFRNKey.Append(.IdxRel.ToString)
                            RenameFRNKey.Append("~"c)
                            RenameFRNKey.Append(.ActionPaths(.TriggerPathIdx).VolumeKey)
                            RenameFRNKey.Append("~"c)
                            RenameFRNKey.Append(.ActionPaths(.TriggerPathIdx).FRN.ToString)
                            m_JrnlWorkQueueIndexes.TryGetValue(RenameFRNKey.ToString, ExistingRequest)

                            ' A match by FRN key counts only when both requests have the same
                            ' trigger path index.
                            If ExistingRequest IsNot Nothing AndAlso .TriggerPathIdx = ExistingRequest.TriggerPathIdx Then
                                cSPI.cMELRADEXLog.InsertMsg("Matched on FRN Key=" & RenameFRNKey.ToString, True, True)
                                If (.MonReason And USN_ReasonCodes.RENAME_NEW_NAME) = 0 Then
                                    'An existing jrnl was for a creation/or name change already.  Make sure 
                                    '   this Rename Old request doesn't merge w/ that type of MonReason while
                                    '   we still match/merge requests by FRN.  
                                    .ActionPaths(.TriggerPathIdx).FRN = New FRN With {.FRN1 = 0, .FRN2 = 0}
                                    ' Once demoted like this, the request no longer has a rename
                                    ' key, so it can only join an existing item through the path
                                    ' key match below.
                                    .MonReason = USN_ReasonCodes.BASIS_INFORMATION_CHANGE
                                    RenameFRNKey = Nothing
                                    ExistingRequest = Nothing
                                    If cSPI.cMELRADEXLog.LogIsActive Then
                                        cSPI.cMELRADEXLog.InsertMsg("Preventing the merge of a new Rename Old into an existing rename. ", True, True)
                                    End If
                                ElseIf (ExistingRequest.MonReason And USN_ReasonCodes.RENAME_NEW_NAME) <> 0 AndAlso ExistingRequest.TriggerPathIdx >= 0 _
                                        AndAlso .Subfolder & .PrimaryFileName <> ExistingRequest.ActionPaths(ExistingRequest.TriggerPathIdx).NewFileName Then
                                    'An existing jrnl was for a creation already.  Make sure 
                                    '   this Rename New request doesn't merge w/ that type of MonReason while
                                    '   we still match/merge requests by FRN.  
                                    .ActionPaths(.TriggerPathIdx).FRN = New FRN With {.FRN1 = 0, .FRN2 = 0}
                                    .MonReason = USN_ReasonCodes.BASIS_INFORMATION_CHANGE
                                    RenameFRNKey = Nothing
                                    ExistingRequest = Nothing
                                    If cSPI.cMELRADEXLog.LogIsActive Then
                                        cSPI.cMELRADEXLog.InsertMsg("Preventing the merge of a new Rename New into an existing rename. ", True, True)
                                    End If
                                ElseIf ExistingRequest.TriggerPathIdx < 0 Then
                                    'This is a first/confirm event so just let the logic later in this sub handle merging
                                Else
                                    ' The existing item's expected name is the NewFileName on its
                                    ' trigger path, or its own Subfolder plus PrimaryFileName when
                                    ' that is empty. A name that differs only by case counts as a
                                    ' case change: "Dir\a.txt" against "dir\A.TXT" leaves
                                    ' RenameMatched False.
                                    Dim MatchedNewName As String = ExistingRequest.ActionPaths(ExistingRequest.TriggerPathIdx).NewFileName
                                    If Len(MatchedNewName) = 0 Then MatchedNewName = ExistingRequest.Subfolder & ExistingRequest.PrimaryFileName
                                    If Not (.Subfolder & .PrimaryFileName).Equals(MatchedNewName, StringComparison.InvariantCultureIgnoreCase) Then
                                        RenameMatched = True
                                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Matched for full rename on JrnlItemNumber={0}. NewName={1}", ExistingRequest.JrnlItemNumber, .Subfolder & .PrimaryFileName), True, True)
                                    Else

                                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Matched for case change rename on JrnlItemNumber={0}. NewName={1}", ExistingRequest.JrnlItemNumber, .Subfolder & .PrimaryFileName), True, True)
                                    End If
                                    ' Reason bits are OR-ed in, and each existing action path gets
                                    ' this event's name as NewFileName. The loop bound comes from
                                    ' this request, so the existing item needs at least as many
                                    ' action paths.
                                    ExistingRequest.MonReason = ExistingRequest.MonReason Or .MonReason
                                    For idx As Integer = 0 To UBound(.ActionPaths)
                                        ExistingRequest.ActionPaths(idx).NewFileName = .Subfolder & .PrimaryFileName
                                    Next
                                    ' m_PendingLockCloses rises once per queued request, when it
                                    ' first gains the held file lock flag, not once per merged event.
                                    If (.Flags And FileTaskRequest.RequestFlags.FileLockHeldFwkSvr) <> 0 AndAlso (ExistingRequest.Flags And FileTaskRequest.RequestFlags.FileLockHeldFwkSvr) = FileTaskRequest.RequestFlags.NoFlag Then
                                        ExistingRequest.Flags = ExistingRequest.Flags Or .Flags
                                        m_PendingLockCloses += 1
                                    End If
                                    ' An item not yet due is rescheduled to 3 s from now and
                                    ' re-keyed by removing and re-adding it. This can move it
                                    ' earlier or later. Exit Try then skips all path merging, so
                                    ' the function returns False.
                                    If ExistingRequest.WhenToProcess >= Date.UtcNow Then
                                        m_JrnlWorkQueue.Remove(ExistingRequest.RequestKeyValue)
                                        ExistingRequest.WhenToProcess = Date.UtcNow.AddSeconds(3)
                                        m_JrnlWorkQueue.Add(ExistingRequest.RequestKeyValue, ExistingRequest)
                                    End If
                                    Exit Try
                                End If
                            Else
                                'The first/confirm event will not have a FRN entry in its Action but this event has one here.  Clear the FRN value
                                '   so that if this event is merged w/ the existing trigger request that has the FRN, there won't be duplicate FRNs.
                                If (.MonReason And USN_ReasonCodes.RENAME_OLD_NAME) = 0 Then
                                    ' The FRN and key are kept only for a rename-old event. In
                                    ' that case an ExistingRequest found with a different trigger
                                    ' index also stays set and is merged below without a path
                                    ' lookup.
                                    .ActionPaths(.TriggerPathIdx).FRN = New FRN With {.FRN1 = 0, .FRN2 = 0}
                                    RenameFRNKey = Nothing
                                    ExistingRequest = Nothing
                                End If
                            End If
                        Else
                            ' A non-rename event with an FRN is stripped of it, so it can only be
                            ' matched by path.
                            .ActionPaths(.TriggerPathIdx).FRN = New FRN With {.FRN1 = 0, .FRN2 = 0}
                        End If
                    End If
                End If
#Region "To Combine Jrnl Monitor Queue Items"
                ' Path matching is tried only when no FRN match is held. When this event brings a
                ' rename key, every other FRN key of the matched item is removed from the index
                ' and that path's FRN zeroed. The item is then indexed by at most the new key, and
                ' an entry equal to the new key is left in place.
                If ExistingRequest Is Nothing AndAlso Me.m_JrnlWorkQueueIndexes.TryGetValue(PathKey, ExistingRequest) Then

                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg(String.Format("Matched on path for JrnlItemNumber={0}, QID={1}", ExistingRequest.JrnlItemNumber, ExistingRequest.QID.ToString), True, True)
                    End If

                    'Remove any existing FRN entries in the JrnlWorkQueueIndexes
                    If RenameFRNKey IsNot Nothing Then
                        For Each action As ActionPath In ExistingRequest.ActionPaths
                            If action.FRN.FRN1 = 0 AndAlso action.FRN.FRN2 = 0 Then Continue For
                            Dim RemFRNKey As New StringBuilder(256)

                            RemFRNKey.Append(ExistingRequest.IdxRel.ToString)
                            RemFRNKey.Append("~"c)
                            RemFRNKey.Append(action.VolumeKey)
                            RemFRNKey.Append("~"c)
                            RemFRNKey.Append(action.FRN.ToString)
                            If RemFRNKey.ToString <> RenameFRNKey.ToString Then
                                m_JrnlWorkQueueIndexes.Remove(RemFRNKey.ToString)
                                action.FRN = New FRN With {.FRN1 = 0, .FRN2 = 0}
                            End If
                        Next
                    End If

                End If
#End Region

                If ExistingRequest IsNot Nothing Then
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg(
                            String.Format("New jrnl WhenToProcess.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}, Flags={1}, MonReason={2}", .WhenToProcess.ToLocalTime, .Flags, .MonReason) &
                            Environment.NewLine &
                            String.Format("Existing jrnl WhenToProcess.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}, Flags={1}, MonReason={2}", ExistingRequest.WhenToProcess.ToLocalTime, ExistingRequest.Flags, ExistingRequest.MonReason),
                            True, True)
                    End If

                    ' When the trigger paths differ, this event gives up its FRN and rename key.
                    ' If both trigger paths have a non-zero USN, the existing item is flagged
                    ' MonitorContinue.
                    If .TriggerPathIdx >= 0 AndAlso .TriggerPathIdx <> ExistingRequest.TriggerPathIdx Then
                        .ActionPaths(.TriggerPathIdx).FRN = New FRN With {.FRN1 = 0, .FRN2 = 0}
                        RenameFRNKey = Nothing
                        If .ActionPaths(.TriggerPathIdx).USN <> 0 AndAlso ExistingRequest.TriggerPathIdx >= 0 AndAlso
                                ExistingRequest.ActionPaths(ExistingRequest.TriggerPathIdx).USN <> 0 Then
                            ExistingRequest.Flags2 = ExistingRequest.Flags2 Or FileTaskRequest.RequestFlags2.MonitorContinue
                        End If
                    End If

                    If (.MonReason And USN_ReasonCodes.CLOSE) = 0 AndAlso _
                            (ExistingRequest.RetryReason = MELRADEXBase.EventCategory.JrnlEventForOfflineSPIObject OrElse ExistingRequest.RetryReason = MELRADEXBase.EventCategory.VolumeIsNotMounted) Then
                        ' An event without CLOSE that joins an item waiting on an offline object
                        ' or an unmounted volume takes that item's time, so the earlier-time check
                        ' further down cannot pull the item forward.
                        .WhenToProcess = ExistingRequest.WhenToProcess
                    End If

                    ' Reason bits accumulate, ChangeEvent is replaced unless the existing item
                    ' already has ChangeReported, and USN is filled only where the existing path
                    ' has 0, so the first USN for each path is kept.
                    ExistingRequest.MonReason = ExistingRequest.MonReason Or .MonReason

                    If ExistingRequest.ChangeEvent <> MonitorChangeEvents.ChangeReported Then
                        ExistingRequest.ChangeEvent = .ChangeEvent
                    End If
                    For i As Integer = 0 To (.ActionPaths.Count - 1)
                        If ExistingRequest.ActionPaths(i) IsNot Nothing AndAlso .ActionPaths(i) IsNot Nothing AndAlso ExistingRequest.ActionPaths(i).USN = 0 Then
                            ExistingRequest.ActionPaths(i).USN = .ActionPaths(i).USN
                        End If
                    Next
                    If (.Flags And FileTaskRequest.RequestFlags.FileLockHeldFwkSvr) <> 0 AndAlso (ExistingRequest.Flags And FileTaskRequest.RequestFlags.FileLockHeldFwkSvr) = FileTaskRequest.RequestFlags.NoFlag Then
                        'Jrnl monitor doesn't get opportunity to lock target path
                        ExistingRequest.Flags = ExistingRequest.Flags Or .Flags
                        ' The lock-held flag is counted once, when the existing item first gains
                        ' it. An item without FILE_CREATE that is not yet due is then moved to now
                        ' and re-keyed.
                        m_PendingLockCloses += 1

                        'Don't let a new event delay the queue item's original process time
                        If (ExistingRequest.MonReason And USN_ReasonCodes.FILE_CREATE) = 0 AndAlso ExistingRequest.WhenToProcess >= Date.UtcNow Then
                            m_JrnlWorkQueue.Remove(ExistingRequest.RequestKeyValue)
                            ExistingRequest.WhenToProcess = Date.UtcNow
                            m_JrnlWorkQueue.Add(ExistingRequest.RequestKeyValue, ExistingRequest)
                        End If
                    Else
                        ' Without a new lock, the earlier of the two times wins. The item is
                        ' removed under its old key before WhenToProcess changes and added back
                        ' under the new one.
                        If .WhenToProcess < ExistingRequest.WhenToProcess Then
                            m_JrnlWorkQueue.Remove(ExistingRequest.RequestKeyValue)
                            ExistingRequest.WhenToProcess = .WhenToProcess
                            m_JrnlWorkQueue.Add(ExistingRequest.RequestKeyValue, ExistingRequest)
                        End If
                    End If

                    ' The rename key passes to the existing item. Its old FRN key for this trigger
                    ' index is dropped from the index, the FRN is copied from this request, and
                    ' the existing item is indexed under the new key.
                    If RenameFRNKey IsNot Nothing AndAlso .TriggerPathIdx >= 0 Then
                        If ExistingRequest.TriggerPathIdx >= 0 AndAlso
                            (ExistingRequest.ActionPaths(.TriggerPathIdx).FRN.FRN1 <> 0 OrElse ExistingRequest.ActionPaths(.TriggerPathIdx).FRN.FRN2 <> 0) Then
                            'Remove the existing rename FRN key
                            Dim RemFRNKey As New StringBuilder(256)
                            RemFRNKey.Append(ExistingRequest.IdxRel.ToString)
                            RemFRNKey.Append("~"c)
                            RemFRNKey.Append(ExistingRequest.ActionPaths(.TriggerPathIdx).VolumeKey)
                            RemFRNKey.Append("~"c)
                            RemFRNKey.Append(ExistingRequest.ActionPaths(.TriggerPathIdx).FRN.ToString)
                            m_JrnlWorkQueueIndexes.Remove(RemFRNKey.ToString)
                        End If
                        ExistingRequest.ActionPaths(.TriggerPathIdx).FRN = Request.ActionPaths(.TriggerPathIdx).FRN
                        Me.m_JrnlWorkQueueIndexes.Add(RenameFRNKey.ToString, ExistingRequest)
                        If cSPI.cMELRADEXLog.LogIsActive Then
                            cSPI.cMELRADEXLog.InsertMsg(String.Format("JrnlWorkQueueIndexes entry added for JrnlItemNumber={0}, Key={1}", ExistingRequest.JrnlItemNumber, RenameFRNKey.ToString), True, True)
                        End If
                    End If
                Else

                    'If we make it here then this request is a first event. Assign the next jrnl item number and queue the event.

                    m_JrnlItemNumber += 1
                    ' A first event gets the next item number, is counted in m_PendingLockCloses
                    ' if it holds the lock flag, and is entered in the queue and under its path
                    ' key. It is also indexed under its FRN key when it kept one. Only this branch
                    ' sets m_JrnlWorkQueued and returns True.
                    .JrnlItemNumber = m_JrnlItemNumber
                    If (.Flags And FileTaskRequest.RequestFlags.FileLockHeldFwkSvr) <> 0 Then m_PendingLockCloses += 1
                    m_JrnlWorkQueue.Add(Request.RequestKeyValue, Request)
                    m_JrnlWorkQueueIndexes.Add(PathKey, Request)
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg(String.Format("JrnlWorkQueueIndexes entry added for JrnlItemNumber={0}, Key={1}", Request.JrnlItemNumber, PathKey), True, True)
                    End If
                    If RenameFRNKey IsNot Nothing Then
                        m_JrnlWorkQueueIndexes.Add(RenameFRNKey.ToString, Request)
                        If cSPI.cMELRADEXLog.LogIsActive Then
                            cSPI.cMELRADEXLog.InsertMsg(String.Format("JrnlWorkQueueIndexes entry added for JrnlItemNumber={0}, Key={1}", Request.JrnlItemNumber, RenameFRNKey.ToString), True, True)
                        End If
                    End If

                    m_JrnlWorkQueued.Set()
                    QueueJrnlWork = True
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg(String.Format("Queued JrnlItemNumber={0}, IdxRel={1}, QID={2}, WhenToProcess.ToLocalTime={3:yyyy-MM-dd HH:mm:ss}" &
                            vbCrLf & "Path={4}", .JrnlItemNumber, .IdxRel, .QID.ToString, .WhenToProcess.ToLocalTime, .NodeItemId & .PrimaryFileName),
                            True, True)
                    End If

                End If
            End With
        Catch ex As Exception
            ' The request and any matched queue item are logged to help diagnosis before the error
            ' is rethrown; the mutex is still released in Finally.
            SPI_AssertErrAttach(ex, "", "")
            If Request IsNot Nothing Then
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Request to Queue: " & Request.ToString, True, True)
            End If
            If ExistingRequest IsNot Nothing Then cSPI.cMELRADEXLog.InsertMsg("ExistingQueueItem: " & ExistingRequest.ToString, True, True)
            Throw
        Finally
            cSPI.MELRADEXExit(methodReturn)
            Me.LockJrnlQueues.ReleaseMutex()
        End Try

    End Function

    ''' <summary>
    ''' The item is removed under its old key before WhenToProcess changes and added back
    ''' afterwards. Doing this in the other order would leave an entry under a stale key. The index
    ''' entries are not touched, since they still point to the same request object. A null request
    ''' fails inside the Try, and the mutex is still released.
    ''' </summary>
    Public Sub ReQueueJrnlWork(ByVal Request As FileTaskRequest, ByVal NewWhenToProcess As Date)

        Dim methodReturn As Integer

        Try
            methodReturn = cSPI.MELRADEXEnter("TaskQueueManager.ReQueueJrnlWork", 1)

            Me.LockJrnlQueues.WaitOne()

            With Request
                m_JrnlWorkQueue.Remove(Request.RequestKeyValue)
                'Because the request.WhenToProcess is changing, it's SortedList.Key must also change
                .WhenToProcess = NewWhenToProcess
                m_JrnlWorkQueue.Add(Request.RequestKeyValue, Request)
                m_JrnlWorkQueued.Set()
                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("Re-Queued JrnlItemNumber={0}, IdxRel={1}, QID={2}, WhenToProcess.ToLocalTime={3:yyyy-MM-dd HH:mm:ss}" &
                                vbCrLf & "Path={4}", .JrnlItemNumber, .IdxRel, .QID.ToString, .WhenToProcess.ToLocalTime, .NodeItemId & .PrimaryFileName),
                                True, True)
                End If
            End With

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(methodReturn)
            Me.LockJrnlQueues.ReleaseMutex()
        End Try

    End Sub
End Class

End Namespace
