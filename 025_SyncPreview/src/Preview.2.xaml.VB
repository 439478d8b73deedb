Imports System.Collections.ObjectModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Input

Imports LandaRia.MELRADEXBase
Imports ElvaVo.MELRADEXEnums
Imports ZendaTec

Imports SyncSQLDBLib.CSyncSQLDB
Imports SyncCommonLib.modWindowsAPI.SyncConstants
Imports WelreRix

Namespace SyncPreview
Partial Public Class SyncPreview
    Inherits Telerik.Windows.Controls.RadRibbonWindow

#Region "Overrides"

    Private Function MatchesOverrideSourceRoot(ByVal p As SyncSQLDBLib.Preview) As Boolean
        Return p.DestRootId = OverrideSourcePathId OrElse
            p.OrigDestRootId = OverrideSourcePathId
    End Function

    ''' <summary> Overrides a folder: its own Preview rows, the files the filter shows in it and, as the
    '''           user chooses (m_SubMethod), its subfolders. </summary>
    Private Async Function OverrideFolder(ByVal Action As OverrideMethods, ByVal SelectedFolder As TreeNodeItem, ByVal AlterAllPaths As Boolean, ByVal IsSubfolder As Boolean) As Task(Of Boolean)
        Dim RoutineIdx As Integer = 0
        Dim RetVal As Boolean = False

        Try
            RoutineIdx = cSPI.MELRADEXEnter("PreviewForm.OverrideFolder", LandaRia.MELRADEXBase.EnterExitTraceLevels.Methods)

            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg("Overriding '" & SelectedFolder.DisplayName & "' with Action=" & Action.ToString, True, True)
            End If

            Dim FullFolderName As String = SelectedFolder.FullPath
            Dim FolderName As String = SelectedFolder.DisplayName
            Dim RelationId As Integer = SelectedFolder.RelationId
            Dim FolderId As Long = SelectedFolder.FolderId

            ' Skip or Delete on all paths forces ProcessAll, so subfolders are processed without asking.
            If Action = OverrideMethods.Delete OrElse Action = OverrideMethods.Skip Then
                If AlterAllPaths Then
                    m_SubMethod = SubFolderMethods.ProcessAll
                End If
            End If

            ' A subfolder reached while the mode is still Unknown asks the user how subfolders should
            ' be handled. Declining that dialog returns False before anything is written.
            If m_SubMethod = SubFolderMethods.Unknown Then
                If IsSubfolder Then
                    Dim SubItemOptions As New SubfolderOptionsForm()
                    SubItemOptions.Owner = Me
                    SubItemOptions.DataContext = SubItemOptions
                    If Not SubItemOptions.GetUserResponse(Action) Then
                        Return RetVal
                    End If
                End If
            End If

            ' AskUser asks Yes/No/Cancel for each folder. No skips only this folder; Cancel switches to
            ' DontProcess, which makes this call and every later call return False.
            Dim Process As Boolean = False
            If m_SubMethod = SubFolderMethods.AskUser Then
                Dim YesNoCancel As MessageBoxResult = MessageBoxResult.None
                Select Case Action
                    Case OverrideMethods.Skip
                        YesNoCancel = MessageBox.Show(SPI_Msg(1714, FullFolderName), SPI_Msg(1715), MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                    Case OverrideMethods.UndoOverride
                        YesNoCancel = MessageBox.Show(SPI_Msg(1716, FullFolderName), SPI_Msg(1715), MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                    Case OverrideMethods.Compare
                        YesNoCancel = MessageBox.Show(SPI_Msg(2194) & vbCrLf & FullFolderName, SPI_Msg(1715), MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                    Case Else
                        YesNoCancel = MessageBox.Show(SPI_Msg(1717, FullFolderName), SPI_Msg(1715), MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                End Select
                If YesNoCancel = MessageBoxResult.Cancel Then
                    m_SubMethod = SubFolderMethods.DontProcess
                ElseIf YesNoCancel = MessageBoxResult.Yes Then
                    Process = True
                End If
            ElseIf m_SubMethod = SubFolderMethods.ProcessAll Then
                Process = True
            ElseIf m_SubMethod = SubFolderMethods.Unknown Then
                Process = True
            End If

            If Not Process Then
                Return RetVal
            End If

            ' Browsing first adds Preview rows for files that exist on the roots but were not in the
            ' plan, so the file pass below also overrides them.
            Await SendBrowseCommand(SelectedFolder)

            Using EntitiesContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                ' The folder's own rows: those in FolderId whose FileName is the folder's display name.
                Dim ExistingPreviewRows As List(Of SyncSQLDBLib.Preview) = EntityHelper.ExecuteLinqQuery(Function() EntitiesContext.Previews.Where(Function(r) r.RelationId = SelectedFolder.RelationId AndAlso r.FolderId = SelectedFolder.FolderId AndAlso r.FileName = FolderName).OrderBy(Function(r) r.SourceRootId).ThenBy(Function(r) r.OrigDestRootId).ToList(), "ExistingPreviewRows")
                If ExistingPreviewRows.Count > 0 Then
                    ' Clear out the SourceRootId and the DestRootId
                    For Each PreviewRow As SyncSQLDBLib.Preview In ExistingPreviewRows
                        If PreviewRow.SourceRootId <> Guid.Empty Then PreviewRow.SourceRootId = Guid.Empty
                        If PreviewRow.DestRootId <> Guid.Empty Then PreviewRow.DestRootId = Guid.Empty
                        If PreviewRow.FileAction <> FileTaskRequest.ActionRequests.None Then
                            PreviewRow.FileAction = CByte(FileTaskRequest.ActionRequests.None)
                        End If
                    Next

                    For Each DestRootId As Guid In OverrideDestRootIds
                        Dim TargetFilePreviewRow As SyncSQLDBLib.Preview = ExistingPreviewRows.Where(Function(p) p.DestRootId = DestRootId OrElse p.OrigDestRootId = DestRootId).FirstOrDefault()
                        If TargetFilePreviewRow Is Nothing Then
                            If Action = OverrideMethods.UndoOverride Then
                                Continue For
                            End If
                            ' The header fields are copied from the first existing row.
                            Dim FirstRow As SyncSQLDBLib.Preview = ExistingPreviewRows(0)
                            TargetFilePreviewRow = New SyncSQLDBLib.Preview With {
                                .OrigDestRootId = Guid.Empty, .OrigSourceRootId = Guid.Empty,
                                .RelationId = SelectedFolder.RelationId,
                                .OrigFileAction = CByte(FileTaskRequest.ActionRequests.None),
                                .FileName = FolderName, .FileId = FirstRow.FileId, .FolderId = SelectedFolder.FolderId,
                                .ScheduleId = FirstRow.ScheduleId, .EventId = PreviewEventId,
                                .RuleNum = FirstRow.RuleNum, .ArchiveFileVerNum = FirstRow.ArchiveFileVerNum, .USN = FirstRow.USN,
                                .NewFileName = FirstRow.NewFileName, .NewFolderId = FirstRow.NewFolderId,
                                .TriggerRootIdx = FirstRow.TriggerRootIdx, .ArchiveVerPrior = FirstRow.ArchiveVerPrior,
                                .FileHistoryFlags = FirstRow.FileHistoryFlags, .ArchiveType = FirstRow.ArchiveType,
                                .NumVersions = FirstRow.NumVersions, .ArchiveSelVerNum = FirstRow.ArchiveSelVerNum,
                                .SourceModDate = LandaRia.MELRADEXBase.DBDateZero, .SourceCreateDate = LandaRia.MELRADEXBase.DBDateZero,
                                .SourceFileSize = 0, .SourceAttr = 0,
                                .DestModDate = LandaRia.MELRADEXBase.DBDateZero, .DestCreateDate = LandaRia.MELRADEXBase.DBDateZero,
                                .DestFileSize = 0, .DestAttr = 0,
                                .Flags = PreviewUserActionFlag}
                            ' Rows made by this screen take negative EventIds (-1, -2, ...), apart from the job's.
                            PreviewEventId -= 1
                            EntitiesContext.Previews.Add(TargetFilePreviewRow)
                        End If

                        SetOverrideAction(TargetFilePreviewRow, Action, DestRootId)
                    Next
                    cSyncDBAccess.SaveChanges(EntitiesContext)
                End If
            End Using

            Using EntitiesContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                ' The file pass uses the grid's filter (AddPreviewFilter): only files shown under it
                ' get the folder override.
                Dim RawQuery As IQueryable(Of SyncSQLDBLib.Preview) = EntitiesContext.Previews.AsNoTracking().Where(Function(r) r.RelationId = RelationId AndAlso r.FolderId = FolderId)
                RawQuery = AddPreviewFilter(RawQuery)
                Dim PreviewRows As List(Of SyncSQLDBLib.Preview) = EntityHelper.ExecuteLinqQuery(Function() RawQuery.OrderBy(Function(r) r.FileName).ThenBy(Function(r) r.SourceRootId).ThenBy(Function(r) r.DestRootId).ToList(), "PreviewRowsInFolder")

                Dim PreviousFileName As String = ""
                Dim TargetFile As FilePreviewItem = Nothing
                Dim SelectedVersion As FileVersion = Nothing
                For Each PreviewRow As SyncSQLDBLib.Preview In PreviewRows
                    ' Rows marked as directories on either side are left to the pass over Children.
                    If (PreviewRow.DestAttr And System.IO.FileAttributes.Directory) = 0 AndAlso (PreviewRow.SourceAttr And System.IO.FileAttributes.Directory) = 0 Then
                        If PreviewRow.FileName <> PreviousFileName Then
                            ' A file's override is written once its last row has been seen.
                            If TargetFile IsNot Nothing Then
                                OverrideFile(Action, TargetFile, SelectedVersion, EntitiesContext, False)
                            End If
                            PreviousFileName = PreviewRow.FileName
                            SelectedVersion = Nothing
                            TargetFile = BuildFilePreviewItem(PreviewRow, Nothing)
                            If Action = OverrideMethods.ArchiveVersion Then
                                Dim VersionList As ObservableCollection(Of FileVersion) = Await GetFileVersions(TargetFile)
                                If VersionList IsNot Nothing AndAlso VersionList.Count > 0 Then
                                    Dim VersionSelect As New SelectVersionForm(cSPI.MELRADEX_BackslashAtEnd(SelectedFolder.FullPath, "\") & PreviewRow.FileName, VersionList)
                                    VersionSelect.Owner = Me
                                    ' Cancelling or skipping leaves SelectedVersion Nothing; the file is
                                    ' still overridden without a version.
                                    If VersionSelect.ShowDialog() = True Then
                                        If VersionSelect.SelectedVersion IsNot Nothing AndAlso Not VersionSelect.SkipFile Then
                                            SelectedVersion = VersionSelect.SelectedVersion
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            TargetFile = BuildFilePreviewItem(PreviewRow, TargetFile)
                        End If
                    End If
                Next
                If TargetFile IsNot Nothing Then
                    OverrideFile(Action, TargetFile, SelectedVersion, EntitiesContext, False)
                End If
                cSyncDBAccess.SaveChanges(EntitiesContext)

                ' DontProcess set by a Cancel anywhere below stops recursion from this level on.
                If m_SubMethod <> SubFolderMethods.DontProcess Then
                    For Each Child As TreeNodeItem In SelectedFolder.Children
                        Dim ChildItem As Telerik.Windows.Controls.RadTreeViewItem = NodesTree.ContainerFromItemRecursive(Child)
                        ' Children not shown expanded have their own child list emptied before recursing.
                        If ChildItem Is Nothing OrElse Not ChildItem.IsExpanded Then
                            Child.Children.Clear()
                        End If
                        Await OverrideFolder(Action, Child, AlterAllPaths, True)
                    Next
                End If
            End Using
            RetVal = True
        Catch ex As Exception
            PreviewAssertNotify(ex)
        Finally
            cSPI.MELRADEXExit(RoutineIdx)
        End Try

        Return RetVal
    End Function

    ''' <summary> Overrides one file of the grid: its Preview rows for the chosen destination roots
    '''           (OverrideDestRootIds) take the override's action and source (OverrideSourcePathId). </summary>
    Private Function OverrideFile(ByVal Action As OverrideMethods, ByVal SelectedFile As FilePreviewItem, ByVal SelectedVersion As FileVersion, ByVal EntitiesContext As SyncSQLDBLib.SureSyncEntities, Optional ByVal UpdateDBOnExit As Boolean = True) As Boolean
        Dim RoutineIdx As Integer = 0
        Dim RetVal As Boolean = False

        Try
            RoutineIdx = cSPI.MELRADEXEnter("PreviewForm.OverrideFile", LandaRia.MELRADEXBase.EnterExitTraceLevels.Methods)

            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg("Overriding '" & SelectedFile.FileName & "' with Action=" & Action.ToString, True, True)
            End If

            ' The first per-path entry decides whether this item is a folder; a folder returns False.
            If (SelectedFile.FileDetailsForPaths.Values.ElementAtOrDefault(0).Attr And System.IO.FileAttributes.Directory) <> 0 Then
                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg("'" & SelectedFile.FileName & "' is a folder, override skipped", True, True)
                End If
                Return RetVal
            End If

            ' Undo always works on every root of the file's relation, whatever the path dialog chose.
            If Action = OverrideMethods.UndoOverride Then
                OverrideDestRootIds.Clear()
                OverrideDestRootIds = g_RootList.Where(Function(rp) rp.RelationId = SelectedFile.RelationId).Select(Function(rp) rp.RootPathId).ToList()
            End If

            Dim ExistingPreviewRows As List(Of SyncSQLDBLib.Preview) = EntityHelper.ExecuteLinqQuery(Function() EntitiesContext.Previews.Where(Function(r) r.RelationId = SelectedFile.RelationId AndAlso r.FolderId = SelectedFile.FolderId AndAlso r.FileName = SelectedFile.FileName).OrderBy(Function(r) r.SourceRootId).ThenBy(Function(r) r.OrigDestRootId).ToList(), "ExistingPreviewRows")

            ' All rows are reset to no roots and action None; a row whose destination is not chosen
            ' drops out of the plan and keeps its Orig* columns for Undo.
            Dim OriginalSource As SyncSQLDBLib.Preview = Nothing
            For Each PreviewRow As SyncSQLDBLib.Preview In ExistingPreviewRows
                If PreviewRow.OrigSourceRootId <> Guid.Empty Then
                    OriginalSource = PreviewRow
                End If
                If PreviewRow.SourceRootId <> Guid.Empty Then PreviewRow.SourceRootId = Guid.Empty
                If PreviewRow.DestRootId <> Guid.Empty Then PreviewRow.DestRootId = Guid.Empty
                If PreviewRow.FileAction <> FileTaskRequest.ActionRequests.None Then
                    PreviewRow.FileAction = CByte(FileTaskRequest.ActionRequests.None)
                End If
            Next

            Dim SourcePreviewRow As SyncSQLDBLib.Preview = Nothing
            If OverrideSourcePathId <> Guid.Empty Then
                ' Choosing the original source root again reuses the row that held it.
                If OriginalSource IsNot Nothing AndAlso OverrideSourcePathId = OriginalSource.OrigSourceRootId Then
                    SourcePreviewRow = OriginalSource
                Else
                    SourcePreviewRow = ExistingPreviewRows.Where(AddressOf MatchesOverrideSourceRoot).FirstOrDefault()
                End If
            End If

            For Each DestRootId As Guid In OverrideDestRootIds
                Dim TargetFilePreviewRow As SyncSQLDBLib.Preview = ExistingPreviewRows.Where(Function(p) p.DestRootId = DestRootId OrElse p.OrigDestRootId = DestRootId).FirstOrDefault()
                If TargetFilePreviewRow Is Nothing Then
                    If Action = OverrideMethods.UndoOverride Then
                        Continue For
                    End If
                    TargetFilePreviewRow = New SyncSQLDBLib.Preview With {
                        .OrigDestRootId = Guid.Empty, .OrigSourceRootId = Guid.Empty,
                        .RelationId = SelectedFile.RelationId,
                        .OrigFileAction = CByte(FileTaskRequest.ActionRequests.None),
                        .FileName = SelectedFile.FileName, .FileId = SelectedFile.FileId, .FolderId = SelectedFile.FolderId,
                        .ScheduleId = SelectedFile.ScheduleId, .EventId = PreviewEventId,
                        .RuleNum = CShort(SelectedFile.RuleNum), .ArchiveFileVerNum = SelectedFile.ArchiveFileVerNum, .USN = SelectedFile.USN,
                        .NewFileName = SelectedFile.NewFileName, .NewFolderId = SelectedFile.NewFolderId,
                        .TriggerRootIdx = CShort(SelectedFile.TriggerRootIdx), .ArchiveVerPrior = SelectedFile.ArchiveVerPrior,
                        .FileHistoryFlags = SelectedFile.FileHistoryFlags, .ArchiveType = CByte(SelectedFile.ArchiveType),
                        .NumVersions = CShort(SelectedFile.NumVersions), .ArchiveSelVerNum = SelectedFile.ArchiveSelVerNum,
                        .DestModDate = LandaRia.MELRADEXBase.DBDateZero, .DestCreateDate = LandaRia.MELRADEXBase.DBDateZero,
                        .DestFileSize = 0, .DestAttr = 0,
                        .Flags = PreviewUserActionFlag}
                    PreviewEventId -= 1
                    ' A new destination row starts with the original source's stats as its destination side.
                    If OriginalSource IsNot Nothing Then
                        TargetFilePreviewRow.DestAttr = OriginalSource.SourceAttr
                        TargetFilePreviewRow.DestCreateDate = OriginalSource.SourceCreateDate
                        TargetFilePreviewRow.DestFileSize = OriginalSource.SourceFileSize
                        TargetFilePreviewRow.DestModDate = OriginalSource.SourceModDate
                    End If
                    If SourcePreviewRow Is Nothing Then
                        TargetFilePreviewRow.SourceModDate = LandaRia.MELRADEXBase.DBDateZero
                        TargetFilePreviewRow.SourceCreateDate = LandaRia.MELRADEXBase.DBDateZero
                        TargetFilePreviewRow.SourceFileSize = 0
                        TargetFilePreviewRow.SourceAttr = 0
                    ElseIf SourcePreviewRow.SourceRootId = OverrideSourcePathId Then
                        ' The chosen root was the source of that row: its source columns are used.
                        TargetFilePreviewRow.SourceModDate = SourcePreviewRow.SourceModDate
                        TargetFilePreviewRow.SourceCreateDate = SourcePreviewRow.SourceCreateDate
                        TargetFilePreviewRow.SourceFileSize = SourcePreviewRow.SourceFileSize
                        TargetFilePreviewRow.SourceAttr = SourcePreviewRow.SourceAttr
                    Else
                        ' The chosen root was a destination of that row: its destination columns
                        ' become the new source stats.
                        TargetFilePreviewRow.SourceModDate = SourcePreviewRow.DestModDate
                        TargetFilePreviewRow.SourceCreateDate = SourcePreviewRow.DestCreateDate
                        TargetFilePreviewRow.SourceFileSize = SourcePreviewRow.DestFileSize
                        TargetFilePreviewRow.SourceAttr = SourcePreviewRow.DestAttr
                    End If
                    EntitiesContext.Previews.Add(TargetFilePreviewRow)
                End If

                SetOverrideAction(TargetFilePreviewRow, Action, DestRootId)
                ' A chosen archive version replaces the source stats and both version numbers.
                If Action <> OverrideMethods.UndoOverride AndAlso SelectedVersion IsNot Nothing Then
                    TargetFilePreviewRow.SourceAttr = CInt(SelectedVersion.FileAttributes)
                    TargetFilePreviewRow.SourceCreateDate = SelectedVersion.CreateDate
                    TargetFilePreviewRow.SourceFileSize = SelectedVersion.FileSize
                    TargetFilePreviewRow.SourceModDate = SelectedVersion.ModDate
                    TargetFilePreviewRow.ArchiveSelVerNum = SelectedVersion.VersionNumber
                    TargetFilePreviewRow.ArchiveFileVerNum = SelectedVersion.VersionNumber
                    TargetFilePreviewRow.ArchiveType = CByte(SelectedVersion.ArchiveType)
                End If
            Next
            ' Folder overrides pass False and save once after the whole folder.
            If UpdateDBOnExit Then
                cSyncDBAccess.SaveChanges(EntitiesContext)
            End If
            RetVal = True
        Catch ex As Exception
            PreviewAssertNotify(ex)
        Finally
            cSPI.MELRADEXExit(RoutineIdx)
        End Try

        Return RetVal
    End Function

    ''' <summary> Flags bit of a Preview row that marks a user override (read as HasOverrides). </summary>
    Private Const PreviewUserActionFlag As Integer = 4096

    ''' <summary> Undo puts back the action and roots of the Orig* columns; any other override points
    '''           the row at DestRootId with the override's action. </summary>
    Private Sub SetOverrideAction(ByVal TargetFilePreviewRow As SyncSQLDBLib.Preview, ByVal Action As OverrideMethods, ByVal DestRootId As Guid)
        If Action = OverrideMethods.UndoOverride Then
            TargetFilePreviewRow.FileAction = TargetFilePreviewRow.OrigFileAction
            TargetFilePreviewRow.SourceRootId = TargetFilePreviewRow.OrigSourceRootId
            TargetFilePreviewRow.DestRootId = TargetFilePreviewRow.OrigDestRootId
            TargetFilePreviewRow.Flags = TargetFilePreviewRow.Flags And Not PreviewUserActionFlag
        Else
            TargetFilePreviewRow.DestRootId = DestRootId
            TargetFilePreviewRow.SourceRootId = OverrideSourcePathId
            ' Skip, Undo and ArchiveVersion map to None: a skip is a row with a destination and no action.
            TargetFilePreviewRow.FileAction = CByte(GetOverriderFileAction(Action))
            TargetFilePreviewRow.Flags = TargetFilePreviewRow.Flags Or PreviewUserActionFlag
        End If
    End Sub

#End Region '//Overrides

#Region "Handle Browse Folder"

    Private Async Function SendBrowseCommand(ByVal FolderToBrowse As TreeNodeItem) As Task

        Dim enter As Integer

        Try
            enter = cSPI.MELRADEXEnter("PreviewForm.SendBrowseCommand")
            Dim CommandRequest As New CommandRequest
            Dim cmdInfo = CommandRequest
            cmdInfo.CommandType = CommandRequest.CommandTypes.BrowseFolder
            cmdInfo.ProgramType = MELRADEXProgramIds.SyncPreview
            cmdInfo.PermissionsGranted = PermissionGrantedFlags.None
            cmdInfo.RequestorGroups = SecurityUserGroups
            cmdInfo.DBGuid = New Guid(cSyncCommon.GetDatabaseGUID(False))
            cmdInfo.JobId = g_JobIdForJob
            cmdInfo.RelationId = FolderToBrowse.RelationId
            cmdInfo.ScheduleId = ScheduleId
            cmdInfo.NodeId = CInt(FolderToBrowse.FolderId)
            cmdInfo.FileName = FolderToBrowse.SubFolderPath

            Do
                Await ServiceSet.LocalServiceItem.StatusSendCommandAsync(CommandRequest)

                If CommandRequest.ExData IsNot Nothing Then
                    Dim spix As LandaRia.MELRADEXException = CommandRequest.ExData.CreateMELRADEXException(cSPI)
                    spix.AddMessagePrefix(SPI_Msg(5480))
                    cSPIW.SPI_LogEvent(LandaRia.MELRADEXException.MELRADEX_ExceptionMessage(spix), EventLogEntryType.Warning, 0)
                    g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(5481) & "{0}", spix.ToString), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                    Exit Do
                Else
                    If Thread.CurrentThread Is Dispatcher.Thread Then
                        ProcessReturnedBrowseInfo(CommandRequest)
                    Else
                        Me.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal,
                                             New BrowseResultDelegate(Sub() ProcessReturnedBrowseInfo(CommandRequest)))
                    End If
                End If

                If (CommandRequest.Flags And CommandRequest.CommandFlags.MoreData) = CommandRequest.CommandFlags.MoreData Then
                    Continue Do
                Else
                    Exit Do
                End If
            Loop

        Catch ex As System.Exception
            PreviewAssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            SetBusyIndicator(False, False)
            cSPI.MELRADEXExit(enter)
        End Try

    End Function

    Private Async Sub BrowseFolderCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)

        Try
            If NodesTree.SelectedItem Is Nothing Then Exit Sub

            Dim SelectedNode As TreeNodeItem = CType(NodesTree.SelectedItem, TreeNodeItem)
            SetBusyIndicator(True, False)
            Await SendBrowseCommand(SelectedNode)

        Catch ex As System.Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try

    End Sub

    ''' <summary> Merges one chunk of a browse reply into the file grid: a file already listed gets the
    '''           new root path, a file found only by browsing gets a Preview row, and a grid row when the grid shows its folder. </summary>
    Private Sub ProcessReturnedBrowseInfo(ByVal BrowseRequest As CommandRequest)
        Dim RoutineIdx As Integer = 0
        Dim NewFileAtPath As FileDetailsForPath = Nothing
        Dim RequeryGrid As Boolean = False
        ' Browsed files are merged into the grid only when the grid shows the browsed folder.
        Dim GridShowsFolder As Boolean = SelectedFolder IsNot Nothing AndAlso SelectedFolder.RelationId = BrowseRequest.RelationId AndAlso SelectedFolder.FolderId = BrowseRequest.NodeId

        Try
            RoutineIdx = cSPI.MELRADEXEnter("PreviewForm.ProcessReturnedBrowseInfo", LandaRia.MELRADEXBase.EnterExitTraceLevels.Methods)
            If BrowseRequest.FileVerisons Is Nothing OrElse BrowseRequest.FileVerisons.Count() = 0 Then
                Return
            End If
            Using EntitiesContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                For Each FileInfo As FileVersion In BrowseRequest.FileVerisons
                    If FileInfo Is Nothing Then Continue For
                    Dim AddNewItem As Boolean = True
                    If m_CurrentFileGridObjects IsNot Nothing AndAlso GridShowsFolder Then
                        For Each Item As FilePreviewItem In m_CurrentFileGridObjects
                            ' Files are matched to grid rows by name, ignoring case; a path already
                            ' listed is left unchanged.
                            If String.Compare(Item.FileName, FileInfo.FileName, True) = 0 Then
                                AddNewItem = False
                                NewFileAtPath = Nothing
                                If Not Item.FileDetailsForPaths.TryGetValue(FileInfo.RootPathId, NewFileAtPath) Then
                                    Item.FileDetailsForPaths.Add(FileInfo.RootPathId, BrowsedFileDetails(FileInfo))
                                    RequeryGrid = True
                                End If
                            End If
                        Next
                    ElseIf Not GridShowsFolder Then
                        AddNewItem = Not EntitiesContext.Previews.Any(Function(r) r.RelationId = BrowseRequest.RelationId AndAlso r.FolderId = BrowseRequest.NodeId AndAlso r.FileName = FileInfo.FileName)
                    End If
                    ' A file found only by browsing gets a Preview row with the same root as source and
                    ' destination and action None: a file with no planned action.
                    If AddNewItem Then
                        Dim NewItem As New FilePreviewItem With {
                            .FileName = FileInfo.FileName, .RelationId = BrowseRequest.RelationId, .FileId = 0,
                            .FolderId = BrowseRequest.NodeId, .ScheduleId = BrowseRequest.ScheduleId, .EventId = 0,
                            .HasOverrides = False, .RuleNum = 0, .ArchiveFileVerNum = FileInfo.VersionNumber, .USN = 0,
                            .NewFileName = "", .NewFolderId = -1, .TriggerRootIdx = 0, .ArchiveVerPrior = FileInfo.VersionNumber,
                            .FileHistoryFlags = 0, .ArchiveType = CInt(FileInfo.ArchiveType), .NumVersions = 0,
                            .ArchiveSelVerNum = 0, .SourceRootId = FileInfo.RootPathId, .Method = "Unknown"}
                        NewItem.FileDetailsForPaths.Add(FileInfo.RootPathId, BrowsedFileDetails(FileInfo))

                        Dim TargetFilePreviewRow As New SyncSQLDBLib.Preview With {
                            .OrigDestRootId = Guid.Empty, .OrigSourceRootId = Guid.Empty,
                            .RelationId = BrowseRequest.RelationId,
                            .OrigFileAction = CByte(FileTaskRequest.ActionRequests.None),
                            .FileAction = CByte(FileTaskRequest.ActionRequests.None),
                            .FileName = FileInfo.FileName, .FileHistoryFlags = 0, .FileId = 0, .Flags = 0,
                            .FolderId = BrowseRequest.NodeId, .ScheduleId = BrowseRequest.ScheduleId,
                            .EventId = PreviewEventId, .RuleNum = 0, .ArchiveFileVerNum = FileInfo.VersionNumber,
                            .USN = 0, .NewFileName = "", .NewFolderId = -1, .TriggerRootIdx = 0,
                            .ArchiveVerPrior = FileInfo.VersionNumber, .ArchiveType = CByte(FileInfo.ArchiveType),
                            .NumVersions = 0, .ArchiveSelVerNum = 0,
                            .DestRootId = FileInfo.RootPathId, .DestModDate = FileInfo.ModDate,
                            .DestCreateDate = FileInfo.CreateDate, .DestFileSize = FileInfo.FileSize,
                            .DestAttr = CInt(FileInfo.FileAttributes),
                            .SourceRootId = FileInfo.RootPathId, .SourceModDate = FileInfo.ModDate,
                            .SourceCreateDate = FileInfo.CreateDate, .SourceFileSize = FileInfo.FileSize,
                            .SourceAttr = CInt(FileInfo.FileAttributes)}
                        PreviewEventId -= 1
                        EntitiesContext.Previews.Add(TargetFilePreviewRow)
                        If Not GridShowsFolder Then Continue For

                        If m_CurrentFileGridObjects Is Nothing Then
                            m_CurrentFileGridObjects = New ObservableCollection(Of FilePreviewItem)
                        End If
                        ' This text must match the placeholder BuildFileList writes.
                        If m_CurrentFileGridObjects.Count = 1 AndAlso m_CurrentFileGridObjects(0).FileName = "There are no files in the selected folder" Then
                            m_CurrentFileGridObjects.RemoveAt(0)
                        End If
                        m_CurrentFileGridObjects.Add(NewItem)
                    End If
                Next
                cSyncDBAccess.SaveChanges(EntitiesContext)
            End Using
        Catch ex As Exception
            PreviewAssertNotify(ex)
        Finally
            ' Paths added to existing rows need a rebind: the per-path dictionary raises no change events.
            If RequeryGrid Then
                FileGrid.Rebind()
            End If
            cSPI.MELRADEXExit(RoutineIdx)
        End Try
    End Sub

    ''' <summary> The grid's entry for a root path where browsing found a file (no action on it). </summary>
    Private Function BrowsedFileDetails(ByVal FileInfo As FileVersion) As FileDetailsForPath
        Return New FileDetailsForPath With {
            .Attr = CInt(FileInfo.FileIOAttributes), .CreateDate = FileInfo.CreateDate, .DestRootId = FileInfo.RootPathId,
            .FileAction = FileTaskRequest.ActionRequests.None, .FileSize = FileInfo.FileSize, .Flags = 0,
            .IsSourcePath = False, .ModDate = FileInfo.ModDate, .RootPath = RootPathDisplay(FileInfo.RootPathId), .Style = ""}
    End Function

#End Region '//Handle browse folder

#Region "Get File Versions"

    Private Async Function GetFileVersions(SelectedPreviewItem As FilePreviewItem) As Task(Of ObservableCollection(Of FileVersion))

        Dim Results = New ObservableCollection(Of FileVersion)
        Dim enter As Integer

        Try
            enter = cSPI.MELRADEXEnter("PreviewForm.GetFileVersions")

            Dim CommandRequest As New CommandRequest
            With CommandRequest
                .CommandType = CommandRequest.CommandTypes.Versions
                .ProgramType = MELRADEXProgramIds.SyncPreview
                .PermissionsGranted = PermissionGrantedFlags.ActionWrite
                .RequestorGroups = SecurityUserGroups
                .DBGuid = New Guid(cSyncCommon.GetDatabaseGUID(False))
                .JobId = g_JobIdForJob
                .RelationId = SelectedPreviewItem.RelationId
                .NodeId = CInt(SelectedPreviewItem.FolderId)
                .FileName = SelectedPreviewItem.SubFolder & SelectedPreviewItem.FileName
            End With

            Do
                Await ServiceSet.LocalServiceItem.StatusSendCommandAsync(CommandRequest)

                If CommandRequest.ExData IsNot Nothing Then
                    ' the current exception
                    Dim spix As LandaRia.MELRADEXException = CommandRequest.ExData.CreateMELRADEXException(cSPI)
                    spix.AddMessagePrefix(SPI_Msg(5480))
                    cSPIW.SPI_LogEvent(LandaRia.MELRADEXException.MELRADEX_ExceptionMessage(spix), EventLogEntryType.Warning, 0)
                    g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(5482) & "{0}", spix.ToString), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                    Exit Do
                End If

                If CommandRequest.FileVerisons IsNot Nothing Then
                    For Each info As FileVersion In CommandRequest.FileVerisons
                        Results.Add(info)
                    Next
                End If

                If (CommandRequest.Flags And CommandRequest.CommandFlags.MoreData) = CommandRequest.CommandFlags.MoreData Then
                    Continue Do
                Else
                    Exit Do
                End If
            Loop

        Catch ex As System.Exception
            PreviewAssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cSPI.MELRADEXExit(enter)
        End Try

        Return Results

    End Function

#End Region '//Get File Versions

End Class
End Namespace
