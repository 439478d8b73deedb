' Builds an in-memory folder tree for a sync relation from FileActions rows, with one node per
' folder. Each node takes its display name, its path ending in a backslash and an id of the form
' relation|folder from its parent. It then registers itself in a shared dictionary and adds itself
' to its parent's child list. LoadNodeFromNodeId reaches a node by walking parent rows upward,
' while SubNodes fills in children downward from the database on first request; both check the
' shared dictionary, so one folder maps to one node. Dispose tears down a subtree and unregisters
' it.
Imports System.Data.Entity
Imports SyncSQLDBLib
Imports WelreRix
Imports LandaRia

Namespace SyncPreview
Public Class NodeItem
    Implements IComparable(Of NodeItem), IDisposable

    ''' <summary>
    ''' Shared by every instance and keyed by NodeItemId. Nodes enter it in the constructor and
    ''' leave it only in Dispose, so a disposed node is rebuilt on the next lookup.
    ''' </summary>
    Private Shared s_Nodes As New Dictionary(Of String, NodeItem)
    ''' <summary>
    ''' Starts as the type name for tracing and is replaced in the constructor once the id is known.
    ''' </summary>
    Private ModuleName As String = "NodeItem"

    Private _RelationId As Integer
    Private _FolderId As Long
    Private _ParentNodeItem As NodeItem
    Private _NodeName As String
    Private _FullSubFolder As String
    Private _NodeItemId As String
    Private _RelationName As String
    Private _SubNodes As New List(Of NodeItem)
    ''' <summary>
    ''' Set only after a full database read of the children succeeds, so later SubNodes(True) calls
    ''' return the cached list without another query.
    ''' </summary>
    Private _SubNodesLoadedFromDatabase As Boolean

    Public ReadOnly Property RelationId As Integer
        Get
            Return _RelationId
        End Get
    End Property

    Public ReadOnly Property FolderId As Long
        Get
            Return _FolderId
        End Get
    End Property

    Public ReadOnly Property ParentNodeItem As NodeItem
        Get
            Return _ParentNodeItem
        End Get
    End Property

    Public ReadOnly Property NodeName As String
        Get
            Return _NodeName
        End Get
    End Property

    Public ReadOnly Property FullSubFolder As String
        Get
            Return _FullSubFolder
        End Get
    End Property

    Public ReadOnly Property NodeItemId As String
        Get
            Return _NodeItemId
        End Get
    End Property

    ''' <summary>
    ''' A missing FolderId becomes 0. Paths build on the parent: a root is "\", a child named "Docs"
    ''' under it gets "\Docs\", and "Reports" under that gets "\Docs\Reports\". Relation 7 with
    ''' folder 42 gets the id "7|42".
    ''' </summary>
    Public Sub New(RelationId As Integer, ParentNode As NodeItem, FolderId As Long?, NodeName As String)
        Dim Lvl As Integer = 0

        Try
            Lvl = cSPI.MELRADEXEnter(ModuleName & ".New", MELRADEXBase.EnterExitTraceLevels.Normal)
            _RelationId = RelationId
            If Not FolderId.HasValue Then
                _FolderId = 0
            Else
                _FolderId = FolderId.Value
            End If
            _ParentNodeItem = ParentNode
            _NodeName = NormalizeNodeName(NodeName)
            If _ParentNodeItem Is Nothing Then
                _FullSubFolder = "\"
            Else
                _FullSubFolder = _ParentNodeItem.FullSubFolder & _NodeName
            End If
            _NodeItemId = _RelationId.ToString & "|" & _FolderId.ToString
            ModuleName = "SPINodeItem[" & NodeItemId & "]"
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg("New NodeItemId=" & NodeItemId, True, True)
            End If
            ' If the id is already registered, Add throws. The catch only reports it, so that node
            ' is neither cached nor attached to its parent.
            s_Nodes.Add(NodeItemId, Me)
            If _ParentNodeItem IsNot Nothing Then
                ' Creating a child is what fills the parent's SubNodes list, because the link is
                ' made here.
                _ParentNodeItem.AddSubNode(Me)
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            cSPI.MELRADEXExit(Lvl)
        End Try
    End Sub

    ''' <summary>
    ''' Root constructor: folder 0 and name "\" give the path "\" and an id such as "7|0". The
    ''' relation name is stored only here, on the root.
    ''' </summary>
    Public Sub New(RelationId As Integer, RelationName As String)
        Me.New(RelationId, Nothing, 0, "\")
        _RelationName = RelationName
    End Sub

    Public ReadOnly Property RelationName As String
        Get
            ' Len treats Nothing as zero, so a child with no stored name copies the root's name
            ' once and keeps it.
            If Len(_RelationName) = 0 Then
                _RelationName = RootNode.RelationName
            End If
            Return _RelationName
        End Get
    End Property

    ''' <summary>
    ''' Climbs parent links recursively until it reaches a node without a parent.
    ''' </summary>
    Protected ReadOnly Property RootNode As NodeItem
        Get
            If _ParentNodeItem Is Nothing Then
                Return Me
            Else
                Return _ParentNodeItem.RootNode
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the cached node if there is one. Otherwise it reads the FileActions row and throws
    ''' ApplicationException if none exists. It loads the parent chain first, recursively, so the
    ''' parent's path exists before this node builds its own. A row with no ParentFileId becomes a
    ''' parentless node with path "\", keyed by its own FileId rather than 0.
    ''' </summary>
    Friend Shared Function LoadNodeFromNodeId(RelId As Integer, FolderId As Long) As NodeItem
        Dim BrowseNode As NodeItem = Nothing
        Dim NodeId As String = RelId.ToString & "|" & FolderId.ToString

        If Not s_Nodes.TryGetValue(NodeId, BrowseNode) Then
            Using cSureSync As SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False)
                Dim Folder As FileAction = EntityHelper.ExecuteLinqQuery(Of FileAction)(Function()
                                                                                            Return (From r As FileAction In cSureSync.FileActions.AsNoTracking
                                                                                                    Where r.RelationId = RelId AndAlso r.FileId = FolderId
                                                                                                    Select r).FirstOrDefault
                                                                                        End Function, "FolderRow")
                If Folder Is Nothing Then
                    Throw New ApplicationException("Failed to find FileActions row for FileId=" & FolderId)
                End If
                Dim ParentNode As NodeItem = Nothing
                If Folder.ParentFileId.HasValue Then
                    ParentNode = LoadNodeFromNodeId(RelId, CInt(Folder.ParentFileId.Value))
                End If
                BrowseNode = New NodeItem(RelId, ParentNode, FolderId, Folder.FileName)
            End Using
        End If

        Return BrowseNode
    End Function

    ''' <summary>
    ''' Without FromDatabase, or after a successful load, returns the current list unchanged, which
    ''' holds only the children created so far.
    ''' </summary>
    Public ReadOnly Property SubNodes(Optional FromDatabase As Boolean = False) As List(Of NodeItem)
        Get
            Dim Lvl As Integer = 0

            If FromDatabase AndAlso Not _SubNodesLoadedFromDatabase Then
                Try
                    Lvl = cSPI.MELRADEXEnter(ModuleName & ".SubNodes", MELRADEXBase.EnterExitTraceLevels.Normal)

                    Using cSureSync As SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False)
                        Dim Children As List(Of FileAction) = EntityHelper.ExecuteLinqQuery(Of List(Of FileAction))(Function()
                                                                                                                        ' For the root (FolderId 0), the filter takes folder
                                                                                                                        ' rows whose parent is null or 0. For other nodes it
                                                                                                                        ' takes folder rows whose parent equals this
                                                                                                                        ' FolderId.
                                                                                                                        Return (From r As FileAction In cSureSync.FileActions.AsNoTracking
                                                                                                                                Where r.RelationId = RelationId AndAlso r.IsFolder AndAlso ((r.ParentFileId Is Nothing AndAlso FolderId = 0) OrElse r.ParentFileId = FolderId)
                                                                                                                                Select r).ToList
                                                                                                                    End Function, "ChildItems")
                        For Each Child As FileAction In Children
                            Dim ChildId As String = _RelationId.ToString & "|" & Child.FileId.ToString
                            ' Children already in the shared dictionary are skipped. New ones add
                            ' themselves to _SubNodes through the constructor.
                            If Not s_Nodes.ContainsKey(ChildId) Then
                                Dim ChildNode As New NodeItem(_RelationId, Me, Child.FileId, Child.FileName)
                            End If
                        Next
                        _SubNodesLoadedFromDatabase = True
                    End Using
                Catch ex As Exception
                    ' Errors are attached and rethrown, leaving the loaded flag false so the next
                    ' request tries again.
                    SPI_AssertErrAttach(ex, "", "")
                    Throw
                Finally
                    cSPI.MELRADEXExit(Lvl)
                End Try
            End If

            Return _SubNodes
        End Get
    End Property

    Protected Sub AddSubNode(SubNode As NodeItem)
        _SubNodes.Add(SubNode)
    End Sub

    ''' <summary>
    ''' Empty or Nothing becomes "\". Otherwise trailing spaces are trimmed, one leading backslash
    ''' is removed and a trailing one is ensured, so "\Docs " becomes "Docs\" while "\" stays as it
    ''' is.
    ''' </summary>
    Private Function NormalizeNodeName(NodeName As String) As String
        Dim Normalized As String

        If Len(NodeName) = 0 Then
            Normalized = "\"
        Else
            Normalized = RTrim(NodeName)
        End If
        If Normalized <> "\" Then
            If Normalized.StartsWith("\") Then
                Normalized = Normalized.Remove(0, 1)
            End If
            If Not Normalized.EndsWith("\") Then
                Normalized = Normalized & "\"
            End If
        End If

        Return Normalized
    End Function

#Region "IComparable"

    Public Function CompareTo(other As NodeItem) As Integer Implements IComparable(Of NodeItem).CompareTo
        ' Ordering uses the upper-cased full paths, so sorting ignores case and a parent's path,
        ' being a prefix, sorts before its children's.
        Return FullSubFolder.ToUpperInvariant.CompareTo(other.FullSubFolder.ToUpperInvariant)
    End Function

#End Region

#Region "ToString"

    Public Overrides Function ToString() As String
        Dim Displayed As String
        If _ParentNodeItem Is Nothing Then
            Displayed = SPI_Msg(5455)
        Else
            ' Drops the trailing backslash that NormalizeNodeName guarantees, so "Docs\" is shown
            ' as "Docs".
            Displayed = _NodeName.Substring(0, _NodeName.Length - 1)
        End If

        Return Displayed
    End Function

#End Region

#Region "IDisposable Support"

    Private disposedValue As Boolean

    ''' <summary>
    ''' Disposes the whole subtree depth-first and removes each node from the shared dictionary. The
    ''' flag makes a second call do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                For Each SubNode In _SubNodes
                    SubNode.Dispose()
                Next
                _SubNodes = Nothing
                s_Nodes.Remove(NodeItemId)
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class
End Namespace
