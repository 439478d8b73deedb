' Wraps one folder row as a change-notifying node for a WPF tree, loading its subfolders from the
' sync database the first time Children is read. Each node keeps a reference to its parent, and
' FullPath and SubFolderPath are built by recursing up that chain. A null parent marks the root
' for path building. A ParentFolderId of 0 marks a top-level node for the icon. Setters raise
' PropertyChanged only on real changes, and they also raise it for the properties derived from
' them.
Imports System.ComponentModel
Imports System.Data.Entity
Imports System.Security.Permissions
Imports LandaRia.CommonIncludes
Imports LandaRia.cFileFolderInfo
Imports WelreRix
Imports System.Windows
Imports System.Collections.ObjectModel
Imports LandaRia
Imports ValriRiaLib
Imports QuaroTo
Imports ZendaTec
Imports SPILicenseLib
Imports ElvaVo
Imports SPIStdBaseWLib
Imports SyncSQLDBLib
Imports SyncCommonLib
Imports SPIComServiceSetLib

Namespace SyncPreview
Public Class TreeNodeItem
    Implements Global.System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Stays empty until Children is first read. A count of zero is treated as "not loaded", so a
    ''' folder without subfolders is queried again on every read.
    ''' </summary>
    Private m_Children As New ObservableCollection(Of TreeNodeItem)()

    ' Property values as saved in database
    Private m_FolderName As String
    Private m_RelationId As Integer = 0
    Private m_FolderId As Long = 0
    Private m_ParentFolderId As Long = 0

    ' Constructor - copies from database row into new tree node
    Sub New(ByVal FolderRow As FileAction, ByVal ParentItem As TreeNodeItem)
        With FolderRow
            m_FolderName = .FileName
            m_RelationId = .RelationId
            m_FolderId = .FileId
            ' A missing parent id is stored as 0, which Icon treats as the top level of a
            ' relation.
            If .ParentFileId Is Nothing Then
                m_ParentFolderId = 0
            Else
                m_ParentFolderId = .ParentFileId
            End If
        End With
        ' Nothing for a root node; the path properties depend on this link.
        Me.ParentItem = ParentItem
    End Sub

    ' Folder name as saved in datatabase
    Public Property NodeName As String
        Get
            Return m_FolderName
        End Get
        Set(ByVal value As String)
            ' DisplayName is derived from the same field, so both names are raised.
            If value <> m_FolderName Then
                m_FolderName = value
                OnPropertyChanged("NodeName")
                OnPropertyChanged("DisplayName")
            End If
        End Set
    End Property

    Public ReadOnly Property DisplayName As String
        Get
            Return cSPI.MELRADEX_NoBackslashAtEnd(m_FolderName, "")
        End Get
    End Property

    Public Property RelationId As Integer
        Get
            Return m_RelationId
        End Get
        Set(ByVal value As Integer)
            If m_RelationId <> value Then
                m_RelationId = value
                OnPropertyChanged("RelationId")
            End If
        End Set
    End Property

    Public Property FolderId As Long
        Get
            Return m_FolderId
        End Get
        Set(ByVal value As Long)
            If m_FolderId <> value Then
                m_FolderId = value
                OnPropertyChanged("FolderId")
            End If
        End Set
    End Property

    Public Property ParentFolderId As Long
        Get
            Return m_ParentFolderId
        End Get
        Set(ByVal value As Long)
            If m_ParentFolderId <> value Then
                m_ParentFolderId = value
                OnPropertyChanged("ParentFolderId")
                ' Icon depends on ParentFolderId and must be refreshed with it.
                OnPropertyChanged("Icon")
            End If
        End Set
    End Property

    Private _ParentItem As TreeNodeItem
    Public Property ParentItem As TreeNodeItem
        Get
            Return _ParentItem
        End Get
        Set(ByVal value As TreeNodeItem)
            ' No notification is raised, and FullPath and SubFolderPath are not refreshed when the
            ' parent changes.
            _ParentItem = value
        End Set
    End Property

    Public ReadOnly Property Icon As Object
        Get
            If ParentFolderId = 0 Then
                Return Application.Current.Resources("NewRelationIcon")
            Else
                Return Application.Current.Resources("FolderIcon")
            End If
        End Get
    End Property

    Public ReadOnly Property FullPath As String
        Get
            If Not ParentItem Is Nothing Then
                ' Recurses to the root. For example, a root displaying "Root" with child "Sub"
                ' gives "Root\Sub".
                Return ParentItem.FullPath & "\" & DisplayName
            Else
                Return DisplayName
            End If
        End Get
    End Property

    Public ReadOnly Property SubFolderPath As String
        Get
            If Not ParentItem Is Nothing Then
                ' The root yields "\", and children append their stored name with no separator.
                ' For example, a child stored as "Docs\" under the root gives "\Docs\".
                Return ParentItem.SubFolderPath & m_FolderName
            Else
                Return "\"
            End If
        End Get
    End Property

    Public ReadOnly Property Children As ObservableCollection(Of TreeNodeItem)
        Get
            Try
                If m_Children.Count = 0 Then
                    ' Note we are using a different technique to fill in collection. For other collections
                    ' We dimension collection for maximum number of entries and then
                    ' fill it in. Iterating through the list is more expensive than indexing
                    ' through it. However, odd ascending is more conveniently done with
                    ' Enumeration.
                    Using DbContext = GlobalsPreview.cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                        ' Selects folders of the same relation that have flag bit 2048 clear and a
                        ' ParentFileId equal to this node's FolderId, ordered by FileNameKey.
                        ' ToList runs inside the lambda so the rows are materialized before the
                        ' Using block disposes the context. AsNoTracking fits because the rows are
                        ' only copied into nodes.
                        Dim sortedFolders = EntityHelper.ExecuteLinqQuery(Of List(Of FileAction))(Function()
                                                                                                      Return (From r In DbContext.FileActions.AsNoTracking
                                                                                                              Where r.RelationId = Me.RelationId AndAlso (r.Flags And 2048) = 0 AndAlso r.IsFolder AndAlso r.ParentFileId = Me.FolderId
                                                                                                              Order By r.FileNameKey Ascending
                                                                                                              Select r).ToList
                                                                                                  End Function, "ChildFolders")

                        For Each FolderRow In sortedFolders
                            ' Each child gets this node as its parent, so path properties resolve
                            ' through it.
                            Dim TreeNodeObj = New TreeNodeItem(FolderRow, Me)
                            m_Children.Add(TreeNodeObj)
                        Next
                    End Using
                End If
            Catch ex As Exception
                ' The failure is reported and the collection is returned as it stands. If some
                ' nodes were already added, the count is nonzero and no reload is attempted.
                PreviewAssertNotify(ex, "", "", MsgBoxStyle.Critical)
            End Try

            Return m_Children
        End Get
    End Property

    Private Sub OnPropertyChanged(ByVal propname As String)
        ' Empty names are skipped, so no empty-name change event is ever raised.
        If Not String.IsNullOrEmpty(propname) Then
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propname))
        End If
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
End Namespace
