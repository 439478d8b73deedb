Imports SyncSQLDBLib

' The preview's folder tree as the window builds it from the job's FileActions rows (BuildTreeView and
' TreeNodeItem.Children). The rows are made here: the database queries and the WPF window don't run
' under Mono. NodeItem (the folder of a preview row) isn't tested: it reads GlobalsPreview, whose
' field cSyncPreview holds the WPF window, and Mono can't load that module.
Public Class PreviewTreeTests

    Private Shared Function FolderRow(RelationId As Integer, FileId As Long, ParentFileId As Long?, FileName As String) As FileAction
        Return New FileAction With {.RelationId = RelationId, .FileId = FileId, .ParentFileId = ParentFileId, .FileName = FileName, .IsFolder = True}
    End Function

    <Fact>
    Public Sub ARootFolderRowIsTheRelationNodeAndItsSubfoldersGiveTheBrowseAndOverridePaths()
        ' BuildTreeView: a folder row without a parent becomes a node named after the relation.
        Dim Root As New TreeNodeItem(FolderRow(12, 7, Nothing, "D:\Data\"), Nothing)
        Root.NodeName = "Payroll"
        ' Children: each folder row below it becomes a node with that node as parent.
        Dim Docs As New TreeNodeItem(FolderRow(12, 8, 7, "Docs\"), Root)
        Dim Archive As New TreeNodeItem(FolderRow(12, 9, 8, "2024 Q1\"), Docs)

        ' A parent id of 0 marks the relation root (its icon); the others keep their parent's id.
        Assert.Equal(0L, Root.ParentFolderId)
        Assert.Equal(8L, Archive.ParentFolderId)
        Assert.Equal(9L, Archive.FolderId)
        Assert.Equal(12, Archive.RelationId)

        ' SendBrowseCommand sends SubFolderPath: the path below the relation's roots.
        Assert.Equal("\", Root.SubFolderPath)
        Assert.Equal("\Docs\2024 Q1\", Archive.SubFolderPath)
        ' OverrideFolder asks about FullPath: the relation name and the folder names, no trailing "\".
        Assert.Equal("Docs", Docs.DisplayName)
        Assert.Equal("Payroll\Docs\2024 Q1", Archive.FullPath)
    End Sub

End Class
