' Event handlers and helpers for a preview window that lists the stored preview records for the
' folder picked in a tree. Selecting a tree node, or closing the filter dropdown after the filter
' items changed, calls BuildFileList. BuildFileList queries the Previews table for that relation
' and folder, applies the preview and root-path filters, folds same-name neighbours into one row
' and binds the result to the file grid. Closing the window sets m_Unloading, cancels the
' outstanding job through the status server unless sync was fired, then saves settings and
' disposes the shared objects.
Imports System.Collections.ObjectModel
Imports System.Data.Entity
Imports System.IO
Imports System.Security.Principal
Imports System.Windows
Imports ZendaTec
Imports WelreRix.EntityHelper
Imports System.Runtime.Remoting.Messaging

Imports LandaRia.MELRADEXBase
Imports SyncSQLDBLib
Imports SyncCommonLib
Imports SyncPreview.SPICommonSource
Imports System.Threading.Tasks

Namespace SyncPreview
Partial Public Class SyncPreview
    Inherits Telerik.Windows.Controls.RadRibbonWindow

#Region "Events"
    Private Async Sub btnFilterItemsDropDown_Closed(Sender As Object, Args As RoutedEventArgs)
        Dim TraceId As Integer
        Try
            TraceId = cSPI.MELRADEXEnter("PreviewForm.btnFilterItemsDropDown_Closed")

            ' Rebuilds only when a folder is selected and the filter items were marked as changed,
            ' so closing the dropdown without edits leaves the grid as it is.
            If SelectedFolder IsNot Nothing AndAlso m_FilterItemsChanged Then
                Dim RelationId As Integer = SelectedFolder.RelationId
                Dim FolderId As Long = SelectedFolder.FolderId
                Await BuildFileList(RelationId, FolderId)
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)

        Finally
            Call cSPI.MELRADEXExit(TraceId)
        End Try
    End Sub

    Private Async Sub SyncPreview_Closed(Sender As Object, Args As EventArgs) Handles Me.Closed
        Dim TraceId As Integer
        Try
            TraceId = cSPI.MELRADEXEnter("PreviewForm.SyncPreview_Closed")

            ' Set before SendCancelJob runs, so that it neither calls Close on this already closed
            ' window nor gives its alert an owner that is going away.
            m_Unloading = True

            ' A job that was fired for real is left running, and only a preview that never fired
            ' is cancelled.
            If Not m_SyncFired Then
                Await SendCancelJob()
            End If

            'Let any SPI function, loops, or other process abort
            cSPI.MELRADEX_TerminateProgram = True

            'destroy the SPIServerSet object
            If ServiceSet IsNot Nothing Then
                ServiceSet.Dispose()
                ServiceSet = Nothing
            End If

            ' Registry values and sync options are saved before cSyncCommon is disposed and
            ' cleared, since SyncOptionsSet is called on that same object.
            Me.RegistryValuesSet()

            cSyncCommon.SyncOptionsSet()

            'destroy the SyncCommon object
            cSyncCommon.Dispose()
            cSyncCommon = Nothing

        Catch ex As Exception
            SPI_AssertNotify(ex)

        Finally
            cSPI.MELRADEXExit(TraceId)
            ' The log is stopped after the exit trace, so that exit can still be logged.
            cSPI.cMELRADEXLog.LogStop()
        End Try
    End Sub

    Private Async Sub NodesTree_SelectionChanged(ByVal Sender As Object, ByVal Args As System.Windows.Controls.SelectionChangedEventArgs)
        Dim TraceId As Integer
        Try
            TraceId = cSPI.MELRADEXEnter("PreviewForm.NodesTree_SelectionChanged")

            Dim RelationId As Integer
            Dim FolderId As Long

            ' Exit Try still runs the Finally block, so every Enter keeps its matching Exit.
            If NodesTree.SelectedItem Is Nothing Then Exit Try

            Dim TreeNode As TreeNodeItem = TryCast(NodesTree.SelectedItem, TreeNodeItem)
            SelectedFolder = TreeNode

            ' A ParentFolderId of zero marks a top-level node, and only such nodes rebuild the
            ' filter path pulldown.
            If TreeNode.ParentFolderId = 0 Then   'Doesn't matter which filter path we use to build pulldown, so just use RelationId
                BuildFilterPathsColl(TreeNode.RelationId)
            End If

            RelationId = TreeNode.RelationId
            FolderId = TreeNode.FolderId
            Await BuildFileList(RelationId, FolderId)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)

        Finally
            Call cSPI.MELRADEXExit(TraceId)
        End Try
    End Sub
#End Region

#Region "Misc"
    Public Async Function BuildFileList(RelationId As Integer, FolderId As Long) As Task
        Dim TraceId As Integer
        Try
            TraceId = cSPI.MELRADEXEnter("PreviewForm.BuildFileList")

            'Don't attempt to show files until reading has finished
            SetBusyIndicator(True)
            ' The busy indicator and messages are set before any query, and the Finally block
            ' below resets them even when the query throws.
            cStatusBarMsg.StatusMsg = SPI_Msg(5463)
            cStatusBarMsg.FileListStatusMsg = ""
            cStatusBarMsg.BusyIndicatorMessage = SPI_Msg(5464)

            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg("BuildFileList called for RelationId=" & RelationId & ", FolderId=" & FolderId, True)
            End If

            Dim NewItem As FilePreviewItem
            Dim RootPathItem As RootPathItem = Nothing

            'Build file list if the RelationId has been selected
            Dim FileItems As New ObservableCollection(Of FilePreviewItem)
            ' Counts every record, including those skipped later, so progress text shows records
            ' read. With 250 records the message is refreshed at 100 and 200.
            Dim ProcessedCount As Integer = 0
            Using DbContext As SureSyncEntities = cSyncDBAccess.CreateDBContext()
                ' AsNoTracking loads the rows read-only, so the context keeps no change tracking
                ' for them.
                Dim Query = From r In DbContext.Previews.AsNoTracking() Where r.RelationId = RelationId AndAlso r.FolderId = FolderId Select r
                Query = AddPreviewFilter(Query)
                Dim previewList = Await ExecuteLinqQuery(Function() Query.ToListAsync(), "RelationJobsRow")

                Dim L_PreviewCount As Integer
                L_PreviewCount = previewList.Count
                If L_PreviewCount > 0 Then
                    Dim PrevRecord As FilePreviewItem = Nothing
                    For Each Preview As Preview In previewList
                        ProcessedCount += 1
                        If ProcessedCount Mod 100 = 0 Then
                            cStatusBarMsg.BusyIndicatorMessage = SPI_Msg(5464) & vbCrLf &
                                                                 String.Format(SPI_Msg(5465), ProcessedCount, L_PreviewCount)
                        End If

                        ' A nonzero result of the vbDirectory bit test marks a folder, and folders
                        ' are dropped unless m_DisplayFolders is set.
                        If Not m_DisplayFolders AndAlso (Preview.SourceAttr And vbDirectory) Then
                            Continue For
                        End If

                        'if a folder has been specified (the default is the Root path), check to see if the current file's relation matches
                        '   the currently selected root path (in FilterPathData). If not, skip file
                        If FilterPathList IsNot Nothing AndAlso FilterPathList.Count > 0 Then
                            ' A record passes when any checked root path matches its source,
                            ' destination, original source or original destination root id. A
                            ' Nothing or empty FilterPathList turns this filter off.
                            Dim foundit As Boolean = False
                            For Each RootPathItem In FilterPathList
                                If RootPathItem.CheckedState Then
                                    If (RootPathItem.RootPathId = Preview.SourceRootId OrElse RootPathItem.RootPathId = Preview.DestRootId OrElse
                                        RootPathItem.RootPathId = Preview.OrigSourceRootId OrElse RootPathItem.RootPathId = Preview.OrigDestRootId) Then
                                        foundit = True
                                        Exit For
                                    End If
                                End If
                            Next
                            If Not foundit Then
                                If cSPI.cMELRADEXLog.LogIsActive Then
                                    cSPI.cMELRADEXLog.InsertMsg("'" & Preview.FileName & "' skipped due to path filter", True)
                                End If
                                Continue For
                            End If
                        End If

                        ' PrevRecord is kept only while the file name matches case-insensitively,
                        ' so only adjacent records group. For the names A, a, B, the second record
                        ' is passed to BuildFilePreviewItem with the A item and adds no row, and B
                        ' starts a new row.
                        If PrevRecord Is Nothing OrElse Not PrevRecord.FileName.Equals(Preview.FileName, StringComparison.InvariantCultureIgnoreCase) Then
                            PrevRecord = Nothing
                        End If
                        NewItem = BuildFilePreviewItem(Preview, PrevRecord)
                        If PrevRecord Is Nothing Then
                            'add current item to FileItems
                            FileItems.Add(NewItem)
                            PrevRecord = NewItem
                        End If
                    Next
                    ' Records existed but every one was filtered out, so a single placeholder row
                    ' says so.
                    If FileItems.Count = 0 Then
                        NewItem = New FilePreviewItem
                        NewItem.FileName = "There are no files that match the filtering specifications"
                        FileItems.Add(NewItem)
                    End If
                Else
                    'add current item to FileItems
                    NewItem = New FilePreviewItem
                    ' This message differs from the filtered case, so an empty folder can be told
                    ' apart from one whose records were all filtered out.
                    NewItem.FileName = "There are no files in the selected folder"
                    FileItems.Add(NewItem)
                End If

                ' The grid is bound while the context is still open, and the items passed in were
                ' built from rows loaded without tracking.
                Me.SetFileGridItemsSource(FileItems)
            End Using

        Catch ex As Exception
            Call PreviewAssertNotify(ex)

        Finally
            ' The ready message and idle indicator are restored whether the list was built or an
            ' exception was reported.
            cStatusBarMsg.StatusMsg = SPI_Msg(5442)
            cStatusBarMsg.FileListStatusMsg = ""
            SetBusyIndicator(False)

            Call cSPI.MELRADEXExit(TraceId)
        End Try
    End Function

    ''' <summary>
    ''' Asks the status server to cancel the job in g_JobIdForJob, shows any error data it sends
    ''' back, and closes the window unless it is already closing.
    ''' </summary>
    Private Async Function SendCancelJob() As Task
        Dim TraceId As Integer
        Try
            TraceId = cSPI.MELRADEXEnter("PreviewForm.SendCancelJob")

            ' No job id, no status server, or a cancel already under way means nothing is sent.
            ' The Finally block still runs and may close the window.
            If g_JobIdForJob = Guid.Empty OrElse StatusServer Is Nothing OrElse g_CancellingPreview Then Exit Try

            ' The flag is set before the await, so a second call during the round trip returns at
            ' the guard above.
            g_CancellingPreview = True
            Dim Request As New CommandRequest
            With Request
                .CommandText = ""
                .CommandType = CommandRequest.CommandTypes.CancelJob
                ' The database GUID string is parsed into a Guid. A malformed value throws here
                ' and is reported by the Catch block before any command is sent.
                .DBGuid = New Guid(cSyncCommon.GetDatabaseGUID(False))
                .FolderId = 0
                .JobId = g_JobIdForJob
                .PermissionsGranted = ElvaVo.MELRADEXEnums.PermissionGrantedFlags.None
                .RelationId = 0
                .RequestorGroups = SecurityUserGroups
            End With
            Await StatusServer.StatusSendCommandAsync(Request)

            ' Error data on the request after the call is treated as a failed cancel and shown to
            ' the user.
            If Request.ExData IsNot Nothing Then
                Dim ExceptionData As MELRADEXExceptionData = Request.ExData
                Dim AlertOwner As System.Windows.Controls.ContentControl = Me
                ' While unloading, the alert gets no owner because this window is closing.
                If m_Unloading Then
                    AlertOwner = Nothing
                End If
                g_WPFThemes.DisplayAlert(SPI_Msg(4388) & vbCrLf & ExceptionData.Message, AlertOwner, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                ExceptionData = Nothing
            End If

            ' The job id is cleared only when no exception was thrown, including after a cancel
            ' that returned error data.
            g_JobIdForJob = Guid.Empty

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)

        Finally
            ' Called from the Closed handler, m_Unloading is already set, so the window is not
            ' closed a second time.
            If Not m_Unloading Then
                Me.Close()
            End If
            SetBusyIndicator(False)
            Call cSPI.MELRADEXExit(TraceId)
        End Try
    End Function
#End Region
End Class
End Namespace
