' Builds the data behind the preview window: a tree of root folders for each relation, a checked
' list of root paths used for filtering, and grid items assembled from preview rows. It also saves
' and restores the window's placement under the current user's registry key. BuildTreeView walks
' g_RelationNames, adds one node per root folder row and calls BuildFilterPathsColl, which
' replaces the filter list on each call. BuildFilePreviewItem receives the item it returned for
' earlier rows of the same file, so source and destination details build up in one item keyed by
' root path id. Most procedures pair MELRADEXEnter with MELRADEXExit in a Finally block, so the
' trace is closed on both normal and failing paths.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports SyncSql = SyncSQLDBLib
Imports MELRADEXFileIO = ZendaTec
Imports System.Data.SqlClient
Imports System.IO
Imports SPIEnum = ElvaVo
Imports System.Windows.Controls.Primitives
Imports SPIBaseW = SPIStdBaseWLib
Imports Microsoft.Win32
Imports System.Windows.Threading
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Data
Imports SPIEnt = WelreRix
Imports System.Data
Imports Telerik.Windows.Controls.GridView
Imports SPI_BaseW = SPIStdBaseWLib
Imports System.Windows.Documents
Imports MELRADEXBase = LandaRia
Imports GalbeTec

Namespace SyncPreview
Partial Public Class SyncPreview
    Inherits RadRibbonWindow

    ''' <summary>
    ''' Created on first use and cleared by BuildFilterPathsColl, so it only ever holds the roots of
    ''' the relation passed in the latest call.
    ''' </summary>
    Friend FilterPathList As ObservableCollection(Of RootPathItem)      ' List of root paths for the selected relation (checked state) shown on the filter path tab.


    ''' <summary> Fills the tree with Relation Names and Backup Folders specified in the Action Keys </summary>

    Public Sub BuildTreeView()

        Const ProcName As String = "PreviewForm.BuildTreeView"    ' This procedure's name for tracing and error handling

        ' The value returned here is handed back to MELRADEXExit in the Finally block, which
        ' closes this procedure's trace even when an exception is caught.
        Dim rv As Integer = cSPI.MELRADEXEnter(ProcName)

        Try

            m_HelpTopicId = "81"

            ' One context serves the queries for every relation and is disposed at End Using,
            ' including when an exception leaves the loop early.
            Using DBContext = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)

                ' Because BuildFilterPathsColl runs for each relation in turn and clears its list
                ' each time, the filter tab ends up showing the last relation in g_RelationNames.
                For Each RelationItem In g_RelationNames            ' Fetch Relation names from Included PolicySK

                    ' RelationItem
                    '    key     -   Relation Id
                    '    value   -   Relation Name
                    ' For each relation, put back-up folder names in nodes

                    ' Get all the root folders of the relation: its folder rows without a parent folder

                    Dim RelationId As Integer = RelationItem.Key
                    ' Selects the relation's folder rows that have no parent folder, with Distinct
                    ' removing repeated rows, and materialises them as a list through the helper.
                    Dim BakupFolderList As List(Of SyncSql.FileAction) = SPIEnt.EntityHelper.ExecuteLinqQuery(Of List(Of SyncSql.FileAction))(
                        Function() (From react In DBContext.FileActions
                                    Where react.RelationId = RelationId And
                                          react.IsFolder And
                                          react.ParentFileId Is Nothing
                                    Select react
                                    Distinct).ToList(),
                        "RootFolders")

                    ' A relation with no root folder rows adds no nodes but still gets its filter
                    ' paths built below.
                    For Each FileAction In BakupFolderList
                        Dim TreeNode As New TreeNodeItem(FileAction, Nothing)
                        ' Every root folder of a relation carries the relation's name, so a
                        ' relation with three root folders produces three nodes with the same
                        ' name.
                        TreeNode.NodeName = RelationItem.Value         ' Value has the node item
                        m_TreeNodeCollection.Add(TreeNode)
                    Next

                    BuildFilterPathsColl(RelationItem.Key)
                Next
            End Using

            ' Setting the form itself as the data context lets the tree's bindings resolve against
            ' the form's members, such as the node collection filled above.
            NodesTree.DataContext = Me              ' Binds tree with the values assigned to it from this current form

        Catch ex As System.Exception

            ' A failure stops processing of the remaining relations, but nodes already added stay
            ' in the collection and the binding line above is skipped.
            PreviewAssertNotify(ex, String.Empty, String.Empty, MsgBoxStyle.Critical)
            ' Notify the failure and exit this procedure.

        Finally

            cSPI.MELRADEXExit(rv)

        End Try
    End Sub

    ''' <summary> Transfer the contents of a Preview row to a FilePreviewItem that will be displayed
    '''           in a data grid.
    ''' </summary>
    Private Function BuildFilePreviewItem(PreviewRow As SyncSql.Preview, CurrPreviewItem As FilePreviewItem) As FilePreviewItem

        Const ProcName As String = "PreviewForm.BuildFilePreviewItem"
        Dim rv As Integer = cSPI.MELRADEXEnter(ProcName)
        ' Stays Nothing until the first branch below creates an item, so an exception raised
        ' before that point makes the function return Nothing.
        Dim ThisFilePreviewItem As FilePreviewItem = Nothing

        Try
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg("BuildFilePreviewItem called for '" & PreviewRow.FileName & "'")
            End If

            ' For a file's first row, a new item is filled from that row; for later rows, the
            ' existing item is reused and only the per-root-path details below are added.
            If CurrPreviewItem Is Nothing Then        ' Is this the first file action for this file?
                ThisFilePreviewItem = New FilePreviewItem       'Yes, Build a new one
                With ThisFilePreviewItem
                    .FileName = PreviewRow.FileName
                    .RelationId = PreviewRow.RelationId
                    .FileId = PreviewRow.FileId
                    .FolderId = PreviewRow.FolderId
                    .ScheduleId = PreviewRow.ScheduleId
                    .EventId = PreviewRow.EventId
                    .HasOverrides = (PreviewRow.Flags And PreviewUserActionFlag) <> 0
                    .RuleNum = PreviewRow.RuleNum
                    .ArchiveFileVerNum = PreviewRow.ArchiveFileVerNum
                    .USN = PreviewRow.USN
                    .NewFileName = PreviewRow.NewFileName
                    .NewFolderId = PreviewRow.NewFolderId
                    .TriggerRootIdx = PreviewRow.TriggerRootIdx
                    .ArchiveVerPrior = PreviewRow.ArchiveVerPrior
                    .FileHistoryFlags = PreviewRow.FileHistoryFlags
                    .ArchiveType = PreviewRow.ArchiveType
                    .NumVersions = PreviewRow.NumVersions
                    .ArchiveSelVerNum = PreviewRow.ArchiveSelVerNum
                    .SourceRootId = PreviewRow.SourceRootId
                    ' The attributes come from the source side when the row names a source root,
                    ' otherwise from the destination side.
                    If .SourceRootId <> Guid.Empty Then
                        .FileAttrs = PreviewRow.SourceAttr
                    Else
                        .FileAttrs = PreviewRow.DestAttr
                    End If

                    ' The subfolder shown is the folder node's full subfolder; if no node is found
                    ' for the relation and folder ids, it is left empty.
                    Dim NodeItem As NodeItem = NodeItem.LoadNodeFromNodeId(PreviewRow.RelationId, PreviewRow.FolderId)
                    If NodeItem IsNot Nothing Then
                        .SubFolder = NodeItem.FullSubFolder
                    Else
                        .SubFolder = ""
                    End If
                    .Style = ""
                End With

                ' Assign the method
                Dim RulesForRelFileAction As IEnumerable(Of SyncSql.RelationRule) =
                       From r As SyncSql.RelationRule In g_RulesList
                           Where r.RelationId = PreviewRow.RelationId And r.RuleNumber = PreviewRow.RuleNum
                ' Takes the method of the first rule matching both the relation id and the row's
                ' rule number; if nothing matches, FirstOrDefault gives the enum's default value,
                ' and that value goes through the Select Case below like any other.
                Dim Method As SPIEnum.SureSyncEnums.RuleMethods = (From Meth As SyncSql.RelationRule In RulesForRelFileAction Select RuleMethod = Meth.Method).FirstOrDefault
                With ThisFilePreviewItem
                    Select Case Method
                        Case SPIEnum.SureSyncEnums.RuleMethods.ArchiveAdd
                            .Method = SPI_Msg(1961)

                        Case SPIEnum.SureSyncEnums.RuleMethods.ArchiveModify
                            .Method = SPI_Msg(728)

                        Case SPIEnum.SureSyncEnums.RuleMethods.Bidirectional
                            .Method = SPI_Msg(2071)

                        Case SPIEnum.SureSyncEnums.RuleMethods.BidirectionalWithArchive
                            .Method = SPI_Msg(2069)

                        Case SPIEnum.SureSyncEnums.RuleMethods.BidirectionalWithDel
                            .Method = SPI_Msg(2072)

                        Case SPIEnum.SureSyncEnums.RuleMethods.CompleteArchive
                            .Method = SPI_Msg(5469)

                        Case SPIEnum.SureSyncEnums.RuleMethods.CompleteArchiveWithDel
                            .Method = SPI_Msg(4070)

                        Case SPIEnum.SureSyncEnums.RuleMethods.Copy
                            .Method = SPI_Msg(2067)

                        Case SPIEnum.SureSyncEnums.RuleMethods.Delete
                            .Method = SPI_Msg(1763)

                        ' Multi-Mirror is the only method given a literal label; every other case
                        ' uses a message lookup.
                        Case SPIEnum.SureSyncEnums.RuleMethods.MultiMirror
                            .Method = "Multi-Mirror"

                        Case SPIEnum.SureSyncEnums.RuleMethods.Mirror
                            .Method = SPI_Msg(2070)

                        Case SPIEnum.SureSyncEnums.RuleMethods.MoveArchive
                            .Method = SPI_Msg(6451)

                        Case SPIEnum.SureSyncEnums.RuleMethods.MoveArchiveWithDel
                            .Method = SPI_Msg(6452)

                        Case SPIEnum.SureSyncEnums.RuleMethods.NonActive
                            .Method = SPI_Msg(6453)
                        Case SPIEnum.SureSyncEnums.RuleMethods.Replace
                            .Method = SPI_Msg(1767)

                        Case SPIEnum.SureSyncEnums.RuleMethods.UpdateAttribsOnly
                            .Method = SPI_Msg(1851)

                        ' Any method not listed gets the same text as UpdateAttribsOnly.
                        Case Else
                            .Method = SPI_Msg(1851)

                    End Select
                End With

            Else
                ThisFilePreviewItem = CurrPreviewItem
            End If

            ' Note overrides, either a new file preview-item (if the first file-action is overridden) or an existing file preview-item
            If (PreviewRow.Flags And PreviewUserActionFlag) <> 0 Then
                ThisFilePreviewItem.HasOverrides = True
                ThisFilePreviewItem.Method = "(Overridden)"
            End If

            ' Add the root-path-specific information, source first, then dest
            Dim CurrRootPath As Guid = PreviewRow.SourceRootId
            ' A row with no source root falls back to its original source root, so the source path
            ' still appears in the grid with its details.
            If CurrRootPath = Guid.Empty Then
                CurrRootPath = PreviewRow.OrigSourceRootId
            End If
            If CurrRootPath <> Guid.Empty Then
                Dim FileDetails4RootPath As FileDetailsForPath = Nothing
                ' Only the first row that reaches a given source root fills in its details; later
                ' rows with the same root id leave the existing entry as it is.
                If Not ThisFilePreviewItem.FileDetailsForPaths.TryGetValue(CurrRootPath, FileDetails4RootPath) Then
                    FileDetails4RootPath = New FileDetailsForPath
                    ThisFilePreviewItem.FileDetailsForPaths.Add(CurrRootPath, FileDetails4RootPath)
                    With FileDetails4RootPath            ' Note that only the file-action row for the source path has these values, not the dest path rows
                        .ModDate = PreviewRow.SourceModDate
                        .CreateDate = PreviewRow.SourceCreateDate
                        .FileSize = PreviewRow.SourceFileSize
                        .Attr = PreviewRow.SourceAttr
                        .FileAction = PreviewRow.FileAction
                        .IsSourcePath = True
                        ' Example: SourceRootId empty and OrigSourceRootId G1 gives an entry under
                        ' G1 holding the source dates and size, but with action None and
                        ' IsSourcePath False.
                        If PreviewRow.SourceRootId = Guid.Empty Then            ' The source root id being blank indicates no action for the source path
                            .FileAction = MELRADEXFileIO.FileTaskRequest.ActionRequests.None
                            .IsSourcePath = False
                        End If
                        .RootPath = RootPathDisplay(CurrRootPath)
                        ' Note the dest root path, this lets us add file action for the same path under different nodes
                        .DestRootId = CurrRootPath
                        .Style = "StyleActionSourceIcon"
                        .Flags = PreviewRow.Flags
                    End With
                End If
            End If
            ' Unlike the source entry, a destination entry is overwritten by each row that names
            ' the same DestRootId, so the last such row decides its values.
            If PreviewRow.DestRootId <> Guid.Empty Then
                Dim FileDetails4RootPath As FileDetailsForPath = Nothing
                If Not ThisFilePreviewItem.FileDetailsForPaths.TryGetValue(PreviewRow.DestRootId, FileDetails4RootPath) Then
                    FileDetails4RootPath = New FileDetailsForPath
                    ThisFilePreviewItem.FileDetailsForPaths.Add(PreviewRow.DestRootId, FileDetails4RootPath)
                End If
                With FileDetails4RootPath
                    .ModDate = PreviewRow.DestModDate
                    .CreateDate = PreviewRow.DestCreateDate
                    .FileSize = PreviewRow.DestFileSize
                    .Attr = PreviewRow.DestAttr
                    .RootPath = RootPathDisplay(PreviewRow.DestRootId)
                    ' Note the dest root path, this lets us add file action for the same path under different nodes
                    .DestRootId = PreviewRow.DestRootId
                    .FileAction = PreviewRow.FileAction
                    ' Copies the action into a separate variable so the icon can be chosen from a
                    ' display action while the stored FileAction keeps the row's real value.
                    Dim GridViewFileAction As MELRADEXFileIO.FileTaskRequest.ActionRequests = CType(PreviewRow.FileAction, MELRADEXFileIO.FileTaskRequest.ActionRequests)
                    ' Copy and Move both map to the replace icon; when the destination has no
                    ' modification date later than DBDateZero they are shown with Create's add
                    ' icon instead.
                    If GridViewFileAction = MELRADEXFileIO.FileTaskRequest.ActionRequests.Copy Or
                            GridViewFileAction = MELRADEXFileIO.FileTaskRequest.ActionRequests.Move Then
                        ' Example: a Copy row whose destination modification date is not later
                        ' than DBDateZero is stored as Copy but shown with Create's icon.
                        If .ModDate <= MELRADEXBase.MELRADEXBase.DBDateZero Then
                            GridViewFileAction = MELRADEXFileIO.FileTaskRequest.ActionRequests.Create
                        End If
                    End If
                    .IsSourcePath = False
                    ' The icon style comes from the possibly substituted action; an action value
                    ' that GetFileActionIconString does not list gives an empty style after that
                    ' function reports the failure.
                    .Style = GetFileActionIconString(GridViewFileAction)
                    .Flags = PreviewRow.Flags

                    ' If there's an action other than No-Action on the Dest path, mark the source path as some action so the 'Only those with action' works
                    If GridViewFileAction <> MELRADEXFileIO.FileTaskRequest.ActionRequests.None Then
                        ThisFilePreviewItem.Style = "StyleSomeActionIcon"
                    End If
                End With
            End If

            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("FilePreviewItem built for " & ThisFilePreviewItem.FileName)

        Catch ex As System.Exception

            ' The failure is reported and whatever item exists at that point is returned, possibly
            ' only partly filled.
            PreviewAssertNotify(ex, String.Empty, String.Empty, MsgBoxStyle.Critical)

        Finally

            cSPI.MELRADEXExit(rv)

        End Try

        Return ThisFilePreviewItem

    End Function

    Private Sub BuildFilterPathsColl(CurRelationId As Integer)

        Const ProcName As String = "PreviewForm.BuildFilterPathsColl"    ' This procedure's name for tracing and error handling

        Dim rv As Integer = cSPI.MELRADEXEnter(ProcName)
        Dim FilterItem As RootPathItem = Nothing
        Try
            ' Records the relation in form fields, so after BuildTreeView these hold the last
            ' relation it processed.
            RelationId = CurRelationId
            If FilterPathList Is Nothing Then
                FilterPathList = New ObservableCollection(Of RootPathItem)
            End If
            ' Clearing the list instead of replacing it keeps the same collection bound to the
            ' list box, which then sees the change through the observable collection.
            FilterPathList.Clear()
            lbFilterPaths.ItemsSource = FilterPathList

            SelectedRelationId = RelationId.ToString
            ' If the id is not in g_RelationNames, TryGetValue sets SelectedRelation to Nothing
            ' and the label shows no text.
            g_RelationNames.TryGetValue(RelationId, SelectedRelation)
            FilterPathsRelation.Text = SelectedRelation

            Dim FilterRoots As List(Of SyncSql.RootPath) = (From r In g_RootList
                Where r.RelationId = RelationId
                Select r
                ).ToList()              ' Execute query and return list
            For Each RootPath As SyncSql.RootPath In FilterRoots
                FilterItem = New RootPathItem
                FilterItem.RootPath = RootPathDisplay(RootPath.RootPathId)
                ' Every root path starts checked, so the filter initially includes all root paths
                ' of the relation.
                FilterItem.CheckedState = True              ' Set path to be checked

                FilterItem.RootPathId = RootPath.RootPathId
                FilterPathList.Add(FilterItem)
            Next

        Catch ex As System.Exception

            PreviewAssertNotify(ex, String.Empty, String.Empty, MsgBoxStyle.Critical)
            ' Notify the failure and exit this procedure.

        Finally

            cSPI.MELRADEXExit(rv)

        End Try

    End Sub

    ''' <summary> Find the root path corresponding to the given root-path-id </summary>
    Private Function RootPathDisplay(RootPathId As Guid) As String
        Dim PathStr As String = ""
        ' For an unknown id, TryGetValue sets PathStr to Nothing, so the caller gets Nothing
        ' rather than the empty string set above.
        g_RootDisplayNames.TryGetValue(RootPathId, PathStr)
        Return PathStr
    End Function

    Private Sub RegistryValuesGet()

        Dim rgBase As RegistryKey = Nothing

        Const ProcName As String = "PreviewForm.RegistryValuesGet"

        Dim rv As Integer = cSPI.MELRADEXEnter(ProcName)

        Try

            ' The key is opened read-only; if it is missing it is created, and only a failed
            ' create raises an error, which the Catch below reports.
            rgBase = Registry.CurrentUser.OpenSubKey(cSPI.ProductRegBaseKeyWithVer + "\Preview", False)
            If rgBase Is Nothing Then
                rgBase = Registry.CurrentUser.CreateSubKey(cSPI.ProductRegBaseKeyWithVer + "\Preview")
                If rgBase Is Nothing Then
                    cSPI.MELRADEX_ErrAttach(1010,
                                              "Unable to open registry key: " & cSPI.ProductRegBaseKeyWithVer + "\Preview")
                    cSPI.MELRADEX_ErrRaise()
                End If
            End If

            Dim CurVal As Integer

            CurVal = CType(rgBase.GetValue("SplitXPct", 0), Integer)
            ' Clamps the stored split percentage: missing or 0 becomes 20, above 60 becomes 50,
            ' below 10 becomes 10; for example 75 gives 50 and 5 gives 10.
            If CurVal = 0 Then
                CurVal = 20
            ElseIf CurVal > 60 Then
                CurVal = 50
            ElseIf CurVal < 10 Then
                CurVal = 10
            End If

            CurVal = CType(rgBase.GetValue("TabSelected", 0), Integer)


            Dim DoubleVar As Double

            Double.TryParse(rgBase.GetValue("FormWidth"), DoubleVar)
            ' Geometry is restored only when the stored width parses to more than 200, so a
            ' missing or unreadable width keeps the form's default size and position.
            If DoubleVar > 200 Then
                ' Each property is passed by reference, so a value that fails to parse writes 0
                ' back into that property.
                Double.TryParse(rgBase.GetValue("FormLeft"), Me.Left)
                Double.TryParse(rgBase.GetValue("FormHeight"), Me.Height)
                Double.TryParse(rgBase.GetValue("FormTop"), Me.Top)
                Double.TryParse(rgBase.GetValue("FormWidth"), Me.Width)
            End If

            ' Moves or resizes the form as needed after the stored values are applied, so a
            ' position saved for another screen layout still ends up visible.
            WPFScreen.FitOntoScreen(Me)

            CurVal = CType(rgBase.GetValue("FormMax", 0), Integer)

            ' Maximising is applied after the geometry, so the restored size stays as the form's
            ' size when it is not maximised.
            If CurVal <> 0 Then
                Me.WindowState = WindowState.Maximized
            End If

        Catch ex As System.Exception

            ' Registry errors are passed to the theme's debug notifier instead of the critical
            ' preview notification used by the data procedures.
            g_WPFThemes.DebugNotify(ex, Me)

        Finally

            ' Closes the key whether or not reading succeeded, including when a create attempt
            ' threw.
            If rgBase IsNot Nothing Then
                rgBase.Close()
                rgBase = Nothing
            End If

            cSPI.MELRADEXExit(rv)

        End Try

    End Sub

    Private Sub RegistryValuesSet()

        Dim rgBase As RegistryKey = Nothing

        Const ProcName As String = "PreviewForm.RegistryValuesSet"

        Dim rv As Integer = cSPI.MELRADEXEnter(ProcName)

        Try

            ' Opened writable, because the values below are stored; a missing key is created the
            ' same way as when reading.
            rgBase = Registry.CurrentUser.OpenSubKey(cSPI.ProductRegBaseKeyWithVer + "\Preview", True)
            If rgBase Is Nothing Then
                rgBase = Registry.CurrentUser.CreateSubKey(cSPI.ProductRegBaseKeyWithVer + "\Preview")
                If rgBase Is Nothing Then
                    cSPI.MELRADEX_ErrAttach(1010, "Unable to open registry key: " & cSPI.ProductRegBaseKeyWithVer + "\Preview")
                    cSPI.MELRADEX_ErrRaise()
                End If
            End If

            If rgBase IsNot Nothing Then

                ' CInt rounds each coordinate to a whole number before saving, so the next
                ' RegistryValuesGet restores whole-number values.
                rgBase.SetValue("FormWidth", CInt(Me.Width))
                rgBase.SetValue("FormHeight", CInt(Me.Height))
                rgBase.SetValue("FormTop", CInt(Me.Top))
                rgBase.SetValue("FormLeft", CInt(Me.Left))
                ' The maximised state is stored as 1 or 0, matching the non-zero test that
                ' RegistryValuesGet uses when reading it back.
                If Me.WindowState = WindowState.Maximized Then
                    rgBase.SetValue("FormMax", 1)
                Else
                    rgBase.SetValue("FormMax", 0)
                End If

            End If

        Catch ex As System.Exception

            g_WPFThemes.DebugNotify(ex, Me)

        Finally

            If rgBase IsNot Nothing Then
                rgBase.Close()
                rgBase = Nothing
            End If

            cSPI.MELRADEXExit(rv)

        End Try

    End Sub

    Private Function GetOverriderFileAction(ByVal OverrideAction As OverrideMethods) As MELRADEXFileIO.FileTaskRequest.ActionRequests

        ' Starts as None, so UndoOverride, IgnoreOverride, ArchiveVersion and any unlisted method
        ' all return None; only Compare, Copy, Delete and Move map to an action of the same name.
        Dim Result As MELRADEXFileIO.FileTaskRequest.ActionRequests = MELRADEXFileIO.FileTaskRequest.ActionRequests.None
        Select Case OverrideAction
            Case OverrideMethods.Compare
                Result = MELRADEXFileIO.FileTaskRequest.ActionRequests.Compare
            Case OverrideMethods.Copy
                Result = MELRADEXFileIO.FileTaskRequest.ActionRequests.Copy
            Case OverrideMethods.Delete
                Result = MELRADEXFileIO.FileTaskRequest.ActionRequests.Delete
            Case OverrideMethods.Move
                Result = MELRADEXFileIO.FileTaskRequest.ActionRequests.Move
            Case OverrideMethods.UndoOverride
            Case OverrideMethods.IgnoreOverride
            Case OverrideMethods.ArchiveVersion               ' Archive a current version of a file (as obtained from the preview version)
        End Select

        Return Result

    End Function

    ' Given the file action, get the associated characters to display for the 'action'
    Private Function GetFileActionIconString(ByVal InpFileAction As Integer) As String

        Const ProcName As String = "PreviewForm.GetFileActionIconString"    ' This procedure's name for tracing and error handling

        Dim rv As Integer = cSPI.MELRADEXEnter(ProcName)

        Dim Result As String = ""
        Try
            ' Values listed with an empty string are accepted and give no icon; a value that is
            ' not listed reaches Case Else.
            Select Case InpFileAction
                Case 0
                    Result = ""
                Case 4
                    Result = "StyleActionAlterIcon"
                Case 6
                    Result = "StyleActionArchiveAddIcon"
                Case 8
                    Result = "StyleActionArchiveAlterIcon"
                Case 7
                    Result = "StyleActionArchiveDeleteIcon"
                Case 14
                    Result = ""
                Case 15
                    Result = ""
                Case 9
                    Result = ""
                Case 35
                    Result = ""
                Case 1
                    Result = "StyleActionReplaceIcon"
                Case 39
                    Result = ""
                Case 10
                    Result = "StyleActionAddIcon"
                Case 3
                    Result = "StyleActionDeleteIcon"
                Case 19
                    Result = ""
                Case 11
                    Result = ""
                Case 36
                    Result = ""
                Case 30
                    Result = ""
                Case 12
                    Result = ""
                Case 21
                    Result = ""
                Case 22
                    Result = ""
                Case 2
                    Result = "StyleActionReplaceIcon"
                Case 13
                    Result = ""
                Case 32
                    Result = ""
                Case 37
                    Result = ""
                Case 34
                    Result = ""
                Case 16
                    Result = ""
                Case 5
                    Result = ""
                Case 38
                    Result = ""
                Case 20
                    Result = ""
                Case 31
                    Result = ""
                Case 18
                    Result = ""
                Case 33
                    Result = ""
                Case 17
                    Result = ""
                Case Else
                    ' The thrown exception is caught just below and reported, and the function
                    ' then returns the empty string it started with.
                    Throw New ApplicationException("Unexpected FileAction received. ")
            End Select

        Catch ex As System.Exception

            PreviewAssertNotify(ex, String.Empty, String.Empty, MsgBoxStyle.Critical)

        Finally

            cSPI.MELRADEXExit(rv)

        End Try

        Return Result

    End Function

End Class
End Namespace
