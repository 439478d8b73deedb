' Matches and merges file-task requests across the queued, delayed, busy and completed collections
' of TaskQueueManager, sizes its worker pool, and reports copy progress. FindRequest locates a
' pending request for the same node item and file name. MergeRequestActions uses FindRequest first
' and, failing that, scans busy and then completed requests; it returns True when the incoming
' request's copy paths are already covered or have been folded into a queued request.
' GetActiveFileCopyStatus reads m_BusyRequests while holding LockJrnlQueues, then asks each
' involved ComServer for its own progress after releasing it. The three methods bracket their work
' with cSPI trace enter and exit calls, and report exceptions before rethrowing them.
Imports LandaRia.MELRADEXBase
Imports ElvaVo.MELRADEXEnums
Imports SyncSQLDBLib.SyncEnums
Imports ZendaTec.FileTaskRequest
Imports SPIComServiceSetLib.ComServiceSet

Imports LandaRia
Imports ZendaTec
Imports SPIComServiceSetLib
Imports SyncSQLDBLib
Imports System.Threading
Imports System.Threading.Tasks

Namespace SyncQMgrLib
Partial Public Class TaskQueueManager
    Implements IDisposable

#Region "Initialization and termination"

#End Region

#Region "Find request"
    ''' <summary>
    ''' Returns the first request whose NodeItemId matches exactly and whose PrimaryFileName matches
    ''' ignoring case, or Nothing if none does. It searches m_RequestQueue, then
    ''' m_DelayedRequestQueue, then m_BusyRequests, and the busy set only when IncludeBusy is True.
    ''' Because of this order, a queued request is returned ahead of a delayed or busy one for the
    ''' same file.
    ''' </summary>
    Private Function FindRequest(ByVal NodeItemId As String, ByVal FileName As String, ByVal IncludeBusy As Boolean) As FileTaskRequest
        Dim RetVal As FileTaskRequest = Nothing
        Dim MyTracer As Integer

        Try
            MyTracer = cSPI.MELRADEXEnter("TaskQueueManager.FindRequest", EnterExitTraceLevels.Normal)
            ' Upper-casing once here means each loop only upper-cases the candidate side. A
            ' Nothing FileName throws at this point and goes through the Catch below.
            FileName = FileName.ToUpperInvariant
            For Each MyRq As FileTaskRequest In m_RequestQueue.Values
                If MyRq.NodeItemId = NodeItemId AndAlso MyRq.PrimaryFileName.ToUpperInvariant = FileName Then
                    RetVal = MyRq
                    Return RetVal
                End If
            Next
            For Each MyRq As FileTaskRequest In m_DelayedRequestQueue
                If MyRq.NodeItemId = NodeItemId AndAlso MyRq.PrimaryFileName.ToUpperInvariant = FileName Then
                    RetVal = MyRq
                    Return RetVal
                End If
            Next
            If IncludeBusy Then
                For Each MyRq As FileTaskRequest In m_BusyRequests.Values
                    If MyRq.NodeItemId = NodeItemId AndAlso MyRq.PrimaryFileName.ToUpperInvariant = FileName Then
                        RetVal = MyRq
                        Return RetVal
                    End If
                Next
            End If

        Catch ex As Exception
            ' The error is attached to the log and rethrown, so callers still see the exception,
            ' and the Finally closes the trace entry either way.
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(MyTracer)
        End Try

        ' Reached only when no collection held a match, so RetVal is still Nothing.
        Return RetVal
    End Function
#End Region

#Region "Merge Requests"
    ''' <summary>
    ''' Returns True when ftRequest needs no separate execution. That happens when its copy paths
    ''' match a request already busy or completed, or when they have been copied into a matching
    ''' queued or delayed request. Every Exit Try falls through to the end of the function, which
    ''' returns False, so the caller must handle ftRequest on its own. Only the first busy or
    ''' completed request whose node and name match is examined, and a mismatch there ends the
    ''' search.
    ''' </summary>
    Private Function MergeRequestActions(ByVal ftRequest As FileTaskRequest) As Boolean
        Dim RetVal As Boolean

        Dim MyTracer As Integer

        Try
            MyTracer = cSPI.MELRADEXEnter("TaskQueueManager.MergeRequestActions", EnterExitTraceLevels.Normal)

            'Look for queued request work to merge in to.
            Dim ftMatchedRq As FileTaskRequest
            ' IncludeBusy is False, so only queued and delayed requests can receive paths. Busy
            ' and completed requests below are only checked for coverage and are never modified.
            ftMatchedRq = FindRequest(ftRequest.NodeItemId, ftRequest.PrimaryFileName, False)

            If ftMatchedRq Is Nothing Then
                'Not in Queue, try busy requests
                For Each busyRq As FileTaskRequest In m_BusyRequests.Values
                    With busyRq
                        If .NodeItemId = ftRequest.NodeItemId AndAlso
                                    .PrimaryFileName.Equals(ftRequest.PrimaryFileName, StringComparison.InvariantCultureIgnoreCase) Then
                            ' A busy ProcessForward request is compared by the action it forwards,
                            ' so an incoming request whose FileAction equals the busy
                            ' ForwardedFileAction can still be covered.
                            Dim MyAction As FileTaskRequest.ActionRequests = .FileAction
                            If MyAction = FileTaskRequest.ActionRequests.ProcessForward Then
                                MyAction = .ForwardedFileAction
                            End If
                            If ftRequest.FileAction <> MyAction OrElse ftRequest.SourcePathIdx <> busyRq.SourcePathIdx Then
                                If cSPI.cMELRADEXLog.LogIsActive Then
                                    cSPI.cMELRADEXLog.InsertMsg($"Matched busy request, but FileAction or Source is different. FileAction={ftRequest.FileAction}, SourcePathIdx={ftRequest.SourcePathIdx}. ", True, True)
                                End If
                                Exit Try
                            End If

                            ' For each copy (Comparison) path in the new request, the busy
                            ' request's path at the same IdxPath must also be a Comparison. It
                            ' must have identical current and new attributes and, for files,
                            ' identical current and new sizes and write times. Any difference
                            ' returns False. Indexing busyRq.ActionPaths by IdxPath relies on both
                            ' requests keeping paths in the same position order.
                            For Each cpath As ActionPath In ftRequest.ActionPaths
                                With cpath
                                    If .ActionResult = ActionPath.ActionResults.Comparison Then
                                        'If the busy request has already copied this path, or copy request has been replaced by something different, then ignore.

                                        If Not (
                                            .ActionResult = busyRq.ActionPaths(.IdxPath).ActionResult AndAlso
                                            .SuperOpenParams.CurAttributes = busyRq.ActionPaths(.IdxPath).SuperOpenParams.CurAttributes AndAlso
                                            ((busyRq.IsFolder) OrElse (
                                                (.SuperOpenParams.CurFileSize = busyRq.ActionPaths(.IdxPath).SuperOpenParams.CurFileSize AndAlso
                                                .SuperOpenParams.NewFileSize = busyRq.ActionPaths(.IdxPath).SuperOpenParams.NewFileSize AndAlso
                                                .SuperOpenParams.NewLastWriteTime = busyRq.ActionPaths(.IdxPath).SuperOpenParams.NewLastWriteTime AndAlso
                                                .SuperOpenParams.CurLastWriteTime = busyRq.ActionPaths(.IdxPath).SuperOpenParams.CurLastWriteTime))) AndAlso
                                             .SuperOpenParams.NewAttributes = busyRq.ActionPaths(.IdxPath).SuperOpenParams.NewAttributes
                                        ) Then
                                            'Do not merge in a copy that will apply the same change that is already happening.
                                            If cSPI.cMELRADEXLog.LogIsActive Then
                                                cSPI.cMELRADEXLog.InsertMsg($"Busy request found, but path action is different. ActionResult={ .ActionResult}, IdxPath={ .IdxPath}. ", True, True)
                                            End If
                                            Exit Try
                                        End If
                                    End If
                                End With
                            Next

                            'Happens if all paths are covered under a busy copy request.
                            If cSPI.cMELRADEXLog.LogIsActive Then
                                cSPI.cMELRADEXLog.InsertMsg($"Request merged into Busy request. NodeItemId={ftRequest.NodeItemId}, FileName={ftRequest.PrimaryFileName}. ", True, True)
                            End If
                            ' Every copy path of ftRequest is already being applied by the busy
                            ' request, so nothing is added. A request with no copy paths also ends
                            ' here as covered.
                            Return True
                        End If
                    End With
                Next

                'Next, try under completed tasks
                For Each compTask As FileTaskRequest In m_CompletedRequestQueue
                    ' Completed requests are checked only when no busy request matched. Unlike the
                    ' busy case, ProcessForward is not mapped to ForwardedFileAction here, so the
                    ' raw FileAction must equal the incoming one.
                    With compTask
                        If .NodeItemId = ftRequest.NodeItemId AndAlso
                                    .PrimaryFileName.Equals(ftRequest.PrimaryFileName, StringComparison.InvariantCultureIgnoreCase) Then

                            Dim MyAction As FileTaskRequest.ActionRequests
                            MyAction = .FileAction
                            If ftRequest.FileAction <> MyAction OrElse ftRequest.SourcePathIdx <> compTask.SourcePathIdx Then
                                If cSPI.cMELRADEXLog.LogIsActive Then
                                    cSPI.cMELRADEXLog.InsertMsg($"Completed request found, but FileAction or Source is different. FileAction={ftRequest.FileAction}, SourcePathIdx={ftRequest.SourcePathIdx}. ", True, True)
                                End If
                                Exit Try
                            End If

                            ' For each copy path in the new request, the completed task's path at
                            ' the same IdxPath must have ActionResult Remove with the same new
                            ' attributes. For files, it must also have the same new size and new
                            ' write time. Otherwise the merge is refused and False is returned.
                            For Each cpath As ActionPath In ftRequest.ActionPaths
                                With cpath
                                    If .ActionResult = ActionPath.ActionResults.Comparison Then
                                        'For completed tasks, if the working directory has to remove a path, then the completed version of the path must have already been deleted or renamed,
                                        'in which case we do NOT merge if all paths are gone.
                                        'But if the working instance has to copy a path that is now in completed version, and it does not have all path copies covered,
                                        'then we must merge and have left over paths copied by the working instance.  Bad things happen if a copy is allowed to go past a completed remove action.
                                        'This applies for adds, changes, deletes, renames both ways.
                                        If Not (compTask.ActionPaths(.IdxPath).ActionResult = ActionPath.ActionResults.Remove AndAlso
                                                .SuperOpenParams.NewAttributes = compTask.ActionPaths(.IdxPath).SuperOpenParams.NewAttributes AndAlso
                                            (compTask.IsFolder OrElse (
                                                 (.SuperOpenParams.NewFileSize = compTask.ActionPaths(.IdxPath).SuperOpenParams.NewFileSize AndAlso
                                                 .SuperOpenParams.NewLastWriteTime = compTask.ActionPaths(.IdxPath).SuperOpenParams.NewLastWriteTime))
                                        )) Then
                                            'Removed from completed tasks for this path.  Do not add.
                                            If cSPI.cMELRADEXLog.LogIsActive Then
                                                cSPI.cMELRADEXLog.InsertMsg($"Completed request found, but path action is different. Completed ActionResult={ compTask.ActionPaths(.IdxPath).ActionResult}. ", True, True)
                                            End If
                                            Exit Try
                                        End If
                                    End If
                                End With
                            Next

                            'Happens if all paths are covered under a completed request.
                            If cSPI.cMELRADEXLog.LogIsActive Then
                                cSPI.cMELRADEXLog.InsertMsg($"Request merged into Completed request. NodeItemId={ftRequest.NodeItemId}, FileName={ftRequest.PrimaryFileName}. ", True, True)
                            End If
                            ' Reached only when every copy path passed the check above, or the
                            ' request had none, so the completed task is treated as covering it.
                            Return True
                        End If
                    End With
                Next

                ' No queued, delayed, busy or completed request for this file matched, so there is
                ' nothing to merge into.
                Exit Try
            End If

            ' FTP paths can be merged only when both requests have FTP paths and neither has a
            ' non-FTP copy path. For example, a queued request copying to FTP plus an incoming one
            ' copying to a local destination gives bMix True and returns False.
            If ftRequest.HasFtpActionPath OrElse ftMatchedRq.HasFtpActionPath Then
                ' True when exactly one of the two requests has an FTP path; the scans below are
                ' needed only when both have one.
                Dim bMix As Boolean = Not ftRequest.HasFtpActionPath OrElse Not ftMatchedRq.HasFtpActionPath
                If Not bMix Then
                    'File is going to Ftp and LV, but only one matching request
                    For Each aPath As ActionPath In ftRequest.ActionPaths
                        ' Nothing entries are skipped in these two scans.
                        If aPath IsNot Nothing AndAlso Not aPath.IsFTP AndAlso aPath.ActionResult = ActionPath.ActionResults.Comparison Then
                            bMix = True
                            Exit For
                        End If
                    Next
                    If Not bMix Then
                        For Each aPath As ActionPath In ftMatchedRq.ActionPaths
                            If aPath IsNot Nothing AndAlso Not aPath.IsFTP AndAlso aPath.ActionResult = ActionPath.ActionResults.Comparison Then
                                bMix = True
                                Exit For
                            End If
                        Next
                    End If
                End If
                If bMix Then
                    'Mix of local and remote copies to different Ftp sites.  We will retry by itself.
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg($"Unable to merge Requests due to mix of Ftp and non-Ftp paths. NodeItemId={ftRequest.NodeItemId}, FileName={ftRequest.PrimaryFileName}. ", True, True)
                    End If
                    Exit Try
                End If

            End If

            'OK... we have a matching request.  Make sure the action is the same.
            If ftRequest.FileAction <> ftMatchedRq.FileAction OrElse ftRequest.SourcePathIdx <> ftMatchedRq.SourcePathIdx OrElse ftRequest.ActionPaths.Count <> ftMatchedRq.ActionPaths.Count Then
                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg($"Unable to merge Requests due to different FileAction, source, or path count. FileAction={ftRequest.FileAction}, SourcePathIdx={ftRequest.SourcePathIdx}. ", True, True)
                End If
                'Requests are in different Phases or SourceSide, can't merge them
                Exit Try
            End If

            'Leave sorts along the way.
            'Original path ordered array is the key to everything.
            For Each ppath As ActionPath In ftRequest.ActionPaths
                With ppath
                    ' ftRequest.ActionPaths(.IdxPath) refers to ppath only while each path's
                    ' IdxPath equals its array position, which the whole merge relies on.
                    If ftRequest.ActionPaths(.IdxPath).ActionResult = ActionPath.ActionResults.Comparison AndAlso
                                    Not ftRequest.ActionPaths(.IdxPath).IsSourcePath Then
                        'Already decided to copy to. Check if destination types differ -- may not copy to the same path at the same time, e.g.  RefsData vs LV data
                        For Each op As ActionPath In ftMatchedRq.ActionPaths
                            If Not op.IsSourcePath AndAlso op.ActionResult = ActionPath.ActionResults.Comparison AndAlso
                                        ftRequest.FileAction <> ActionRequests.LegacyRefRecreate AndAlso                        'Don't need to trap DestinationType if splitting file to CSF in Phase 1.
                                        (.DestinationTypeFlag And op.DestinationTypeFlag) <> ActionPath.DestinationTypeFlags.NoType Then
                                If cSPI.cMELRADEXLog.LogIsActive Then
                                    cSPI.cMELRADEXLog.InsertMsg($"Unable to merge Requests due to differing destination types. NodeItemId={ftRequest.NodeItemId}, FileName={ftRequest.PrimaryFileName}, DestinationTypeFlags={.DestinationTypeFlag.ToString}. ", True, True)
                                End If
                                Exit Try
                            End If
                        Next op
                    End If
                End With
            Next ppath

            ' Each non-source copy path of ftRequest replaces the entry at the same IdxPath in
            ' ftMatchedRq, so the queued request will also perform these copies. Its other paths,
            ' including its source path, are kept.
            For Each ppath As ActionPath In ftRequest.ActionPaths
                With ppath
                    If ftRequest.ActionPaths(.IdxPath).ActionResult = ActionPath.ActionResults.Comparison AndAlso
                                    Not ftRequest.ActionPaths(.IdxPath).IsSourcePath Then
                        ftMatchedRq.ActionPaths(.IdxPath) = ppath
                    End If
                End With
            Next ppath

            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg($"Request merged into queued request. NodeItemId={ftRequest.NodeItemId}, FileName={ftRequest.PrimaryFileName}. ", True, True)
            End If
            Return True

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(MyTracer)
        End Try

    End Function


#End Region

#Region "Thread pool size"
    ''' <summary>
    ''' On first read the getter defaults the size to Environment.ProcessorCount capped at 16, so 24
    ''' cores give 16 and 8 give 8. Once m_NextMaxThreadCalc has passed, it starts ComputeMaxThreads
    ''' on a background task but returns the current value without waiting.
    ''' </summary>
    Public Property MaxThreadPoolSize As Integer
        Get
            If _MaxThreadPoolSize <= 0 Then
                _MaxThreadPoolSize = Environment.ProcessorCount
                If _MaxThreadPoolSize > 16 Then
                    _MaxThreadPoolSize = 16
                End If
            End If
            If Date.UtcNow >= m_NextMaxThreadCalc Then
                ' Moving the next-calculation time to DBDateSafeMax before starting the task stops
                ' further reads from launching more computations. Only code that sets
                ' m_NextMaxThreadCalc again re-enables it.
                m_NextMaxThreadCalc = MELRADEXBase.DBDateSafeMax
                Task.Factory.StartNew(Sub()
                                          ComputeMaxThreads()
                                      End Sub)
            End If
            Return _MaxThreadPoolSize
        End Get
        Set(value As Integer)
            ' Values are clamped to 0 through 32: 40 becomes 32 and -5 becomes 0. Zero makes the
            ' next read fall back to the ProcessorCount default.
            _MaxThreadPoolSize = value
            If _MaxThreadPoolSize > 32 Then
                _MaxThreadPoolSize = 32
            ElseIf _MaxThreadPoolSize < 0 Then
                _MaxThreadPoolSize = 0
            End If
        End Set
    End Property
#End Region

#Region "File copy status"
    ''' <summary>
    ''' True when the previous GetActiveFileCopyStatus call ended with a non-empty list. Its Finally
    ''' uses this flag to detect the change from active to idle.
    ''' </summary>
    Private m_PreviousStatus As Boolean

    ''' <summary>
    ''' Appends one entry per local non-copy busy request, plus whatever each involved ComServer
    ''' reports for its copies. StatusList is created only when first needed, so it can stay Nothing
    ''' when nothing is active, apart from the transition handled in Finally.
    ''' </summary>
    Public Sub GetActiveFileCopyStatus(ByRef StatusList As List(Of FileActionStatus))
        Dim MyTracer As Integer
        Try
            MyTracer = cSPI.MELRADEXEnter("TaskQueueManager.GetActiveFileCopyStatus", EnterExitTraceLevels.Normal)
            ' A case-insensitive set ensures each ComServer is queried once, even when several
            ' busy copies use it.
            Dim ComServerSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            Try
                LockJrnlQueues.WaitOne()  'Prevent request merge while status is being fetched.

                ' Copy actions only record the server of their source copy path. Their progress
                ' comes from the remote GetCopyProgress below, not from a local entry.
                For Each busyrq As FileTaskRequest In m_BusyRequests.Values
                    If busyrq.IsCopyAction Then
                        For idx As Integer = 0 To UBound(busyrq.ActionPaths)
                            With busyrq.ActionPaths(idx)
                                If .ActionResult = ActionPath.ActionResults.Comparison AndAlso .IsSourcePath Then
                                    If Not ComServerSet.Contains(.ComServerNameUpper) Then
                                        ComServerSet.Add(.ComServerNameUpper)
                                    End If
                                End If
                            End With
                        Next
                    Else
                        'Get local NODECOPY progress
                        If (busyrq.Flags2 And FileTaskRequest.RequestFlags2.IsGroupSubRequest) = 0 Then
                            'We could add DB Tasks from phase II, too, even though they don't do a copy.
                            'Actually, copies are done by a ComServer thru IPC to DB process.  ComServerSearch in filelib should handle reporting status for these files.
                            'If we didn't do that and specify ComServerIdTaskCopy, then this would be used instead.

                            'only the local item being copied goes on the list. 
                            If StatusList Is Nothing Then
                                StatusList = New List(Of FileActionStatus)
                                StatusList.Capacity = 16
                            End If
                            ' Sizes and byte counts stay 0; this local entry carries roots,
                            ' action, name and start time.
                            Dim newStatus As New FileActionStatus

                            newStatus.BytesCopied = 0
                            newStatus.BytesTransmitted = 0
                            newStatus.FileSize = 0
                            newStatus.SourceRoot = ""
                            Dim rootlist As New List(Of String)
                            ' Roots are formatted as "[server]root". The last source path found
                            ' becomes SourceRoot, and each non-source copy path adds a destination
                            ' root.
                            For idx As Integer = 0 To UBound(busyrq.ActionPaths)
                                With busyrq.ActionPaths(idx)
                                    If .IsSourcePath Then
                                        newStatus.SourceRoot = $"[{ .ComServerName}]{ .RootPath}"
                                    Else
                                        If .ActionResult = ActionPath.ActionResults.Comparison Then
                                            'Sometimes this action path is busy, sometimes its a queued request and is not busy, but in both cases this is the destination root for the copy.
                                            rootlist.Add($"[{ .ComServerName}]{ .RootPath}")
                                        End If
                                    End If
                                End With
                            Next

                            ' Without a source path, a request with no destinations is skipped
                            ' entirely; otherwise its first destination is used as the source
                            ' root.
                            If Len(newStatus.SourceRoot) = 0 Then
                                'This should never happen.
                                If rootlist.Count = 0 Then
                                    'Not a send or receive action.  No copy can be occurring.  Don't add anything to status list.
                                    Continue For
                                Else
                                    'Use the first dest as the source
                                    newStatus.SourceRoot = rootlist.Item(0)
                                End If
                            End If
                            newStatus.DestRoots = rootlist.ToArray

                            newStatus.FileAction = busyrq.FileAction
                            ' As in MergeRequestActions, a ProcessForward request reports the
                            ' action it forwards.
                            If newStatus.FileAction = ActionRequests.ProcessForward Then
                                newStatus.FileAction = busyrq.ForwardedFileAction
                            End If
                            newStatus.FileName = busyrq.PrimaryFileName
                            newStatus.StartTime = busyrq.TaskStartTime
                            newStatus.SubFolder = busyrq.Subfolder
                            If busyrq.IsFolder Then
                                newStatus.Flags = newStatus.Flags Or FileActionStatus.FileActionFlags.IsFolder
                            End If
                            StatusList.Add(newStatus)
                        End If
                    End If
                Next

            Catch ex As Exception
                Throw
            Finally
                ' The mutex is released before any ComServer call, so the remote progress queries
                ' below run without holding LockJrnlQueues.
                LockJrnlQueues.ReleaseMutex()
            End Try


            For Each ServerName As String In ComServerSet
                ' A server name with no matching service is logged and skipped. A service whose
                ' file IO is not connected is skipped without a message.
                Dim ComSvc As ComServiceItem = m_ComServiceSet.FindServiceByComputerName(ServerName)
                If ComSvc Is Nothing Then
                    cSPI.cMELRADEXLog.InsertMsg($"Failed to find ComServiceItem Id={ServerName}", True, True)
                Else
                    With ComSvc
                        If .FileIOConnected Then
                            Try
                                ' A failing server is logged in the inner Catch, so it does not
                                ' stop the remaining servers or the call as a whole.
                                Dim StatusResults As FileActionStatus() = .GetCopyProgress
                                If StatusResults Is Nothing Then
                                Else
                                    If StatusList Is Nothing Then
                                        StatusList = New List(Of FileActionStatus)
                                        ' Capacity is set only when the list is created here; an
                                        ' existing list simply grows.
                                        StatusList.Capacity = StatusResults.Length
                                    End If
                                    For idx As Integer = 0 To UBound(StatusResults)
                                        Dim item As FileActionStatus = StatusResults(idx)
                                        StatusList.Add(item)
                                    Next
                                End If
                            Catch ex As Exception
                                cSPI.MELRADEX_ErrAttach(0, "", False, -1, False, EventSeverity.None, EventCategory.None, ex, "")
                            End Try
                        End If
                    End With
                End If
            Next
            Exit Try

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            ' This runs even after an exception. On the first call that finds nothing after a call
            ' that found something, StatusList becomes an empty list and the flag is cleared,
            ' while later idle calls leave it Nothing. For example, three calls finding 3 entries,
            ' then none, then none yield a list, an empty list, and then Nothing, if the caller
            ' passed Nothing.
            If m_PreviousStatus Then
                If StatusList Is Nothing OrElse StatusList.Count = 0 Then
                    m_PreviousStatus = False
                    If StatusList Is Nothing Then
                        StatusList = New List(Of FileActionStatus)
                    End If
                End If
            Else
                If Not (StatusList Is Nothing OrElse StatusList.Count = 0) Then
                    m_PreviousStatus = True
                End If
            End If
            cSPI.MELRADEXExit(MyTracer)
        End Try
    End Sub
#End Region


End Class
End Namespace
