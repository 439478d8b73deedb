' Holds one source-to-destination pairing of a SQL database file for a forced restore, where each
' side is either an SqlFileItem or a RootPathItem. The read-only properties derive the logical
' name, source file name and file type from the source side, always preferring the file item over
' the root path. DestinationFileName reads the destination side the same way, renames it, and
' raises a change notification. The tree-item operations for applying updates, deleting, wizards
' and folder updates throw NotSupportedException, so the mapping cannot be saved or removed
' through them.
Imports LandaRia.MELRADEXBase
Imports ZendaTec
Imports SyncSQLDBLib

Namespace SyncDesktop
''' <summary>
''' Class that contains possible file dependency mapping for forced restore.
''' </summary>
Public Class SQLRestoreFileMap
    Inherits TreeObjectItem

    ''' <summary>
    ''' Used as the prefix of the trace name passed to MELRADEXEnter in the constructor.
    ''' </summary>
    Dim ModuleName As String = "SQLRestoreFileMap"

    'These are of type SqlFileItem and are kept in the sync object table as SqlFile type
    Dim m_SourceFileItem As SqlFileItem = Nothing
    Dim m_DestFileItem As SqlFileItem = Nothing

    'These are kept in the sync object table as SqlDbFile type
    Dim m_SourceRootPath As RootPathItem = Nothing
    Dim m_DestRootPath As RootPathItem = Nothing

    Public Sub New()
        Dim EnterLevel As Integer
        Try
            ' The level returned here is handed to MELRADEXExit in Finally, so enter and exit stay
            ' paired even when the constructor throws; the exception is attached and then
            ' rethrown.
            EnterLevel = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Me.MustRaiseParentHasChanges = True
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EnterLevel)
        End Try
    End Sub


    Public Property SourceFileItem() As SqlFileItem
        Get
            Return m_SourceFileItem
        End Get
        Set(ByVal value As SqlFileItem)
            m_SourceFileItem = value
        End Set
    End Property

    Public Property DestFileItem() As SqlFileItem
        Get
            Return m_DestFileItem
        End Get
        Set(ByVal value As SqlFileItem)
            m_DestFileItem = value
        End Set
    End Property

    Public Property SourceRootPath() As RootPathItem
        Get
            Return m_SourceRootPath
        End Get
        Set(ByVal value As RootPathItem)
            m_SourceRootPath = value
        End Set
    End Property

    Public Property DestRootPath() As RootPathItem
        Get
            Return m_DestRootPath
        End Get
        Set(ByVal value As RootPathItem)
            m_DestRootPath = value
        End Set
    End Property

    
    ''' <summary>
    ''' Uses the source file item's LogicalName when it is set, even if a root path is also set;
    ''' otherwise the root path's SqlDbFileLogicalName; with neither set, the result is an empty
    ''' string.
    ''' </summary>
    Public ReadOnly Property LogicalFileName() As String
        Get
            LogicalFileName = ""
            If Not m_SourceFileItem Is Nothing Then
                LogicalFileName = m_SourceFileItem.LogicalName
            ElseIf Not m_SourceRootPath Is Nothing Then
                LogicalFileName = m_SourceRootPath.SqlDbFileLogicalName
            End If
        End Get
    End Property

    ''' <summary>
    ''' Follows the same priority: the file item's FileName first, then the root path's ObjectName,
    ''' else an empty string.
    ''' </summary>
    Public ReadOnly Property SourceFileName() As String
        Get
            SourceFileName = ""
            If Not m_SourceFileItem Is Nothing Then
                SourceFileName = m_SourceFileItem.FileName
            ElseIf Not Me.SourceRootPath Is Nothing Then
                SourceFileName = m_SourceRootPath.ObjectName
            End If
        End Get
    End Property

    Public Property DestinationFileName() As String
        Get
            DestinationFileName = ""
            If Not (m_DestFileItem Is Nothing) Then
                DestinationFileName = m_DestFileItem.FileName
            ElseIf Not (m_DestRootPath Is Nothing) Then
                DestinationFileName = m_DestRootPath.ObjectName
            End If
        End Get
        Set(ByVal value As String)
            ' Changes something only when the trimmed value differs, ignoring case, from the
            ' current name. For example, "DATA.mdf " against "data.MDF" is equal, so nothing is
            ' written and no event is raised. If both sides are set and only the root path name
            ' differs, the file item branch still runs: it rewrites the file item's name and marks
            ' it Updated, while the root path keeps its name.
            If ((Not Me.DestFileItem Is Nothing) AndAlso (String.Compare(m_DestFileItem.FileName, value.Trim(), True) <> 0)) OrElse _
               ((Not m_DestRootPath Is Nothing) AndAlso (String.Compare(m_DestRootPath.ObjectName, value.Trim(), True) <> 0)) Then
                If Not (m_DestFileItem Is Nothing) Then
                    m_DestFileItem.FileName = value.Trim()
                    ' Only the file item is flagged Updated; a rename through the root path
                    ' changes ObjectName alone.
                    m_DestFileItem.State = TreeObjectItem.DBObjectStates.Updated
                ElseIf Not (m_DestRootPath Is Nothing) Then
                    m_DestRootPath.ObjectName = value.Trim()
                End If
                OnPropertyChanged("DestinationFileName")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns whether the item under consideration is for a transaction log or data file
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FileType() As String
        Get
            ' Reports "Log" when either source kind says it is a log file; anything else,
            ' including no source at all, counts as "Data".
            If (Not Me.SourceFileItem Is Nothing AndAlso Me.SourceFileItem.IsLogFile) OrElse _
               (Not Me.SourceRootPath Is Nothing AndAlso Me.SourceRootPath.IsSqlDbLogFile) Then
                FileType = "Log"
            Else
                FileType = "Data"
            End If
        End Get
    End Property



#Region "Virtual Members To Define or Note Not Supported On This Class"
    ' Always Implement The Following Virtual Methods
    ' --------------------------------------------------------------------------------------------------------------

    Public Overrides Sub ApplyUpdates(Optional ByVal PassedContext As SureSyncEntities = Nothing)
        ' Calling any of these unsupported overrides on a mapping throws immediately.
        Throw New NotSupportedException()
    End Sub

    Public Overrides Sub DbUpdateCompleted(ByVal UpdatePerformed As UpdateType, Optional ByVal SkipObjectChanges As Boolean = False)
        Throw New NotSupportedException()
    End Sub

    Public Overrides Function DeleteItem(Optional ByVal ForceDelete As Boolean = False, Optional ByVal PassedContext As SureSyncEntities = Nothing) As Boolean
        Throw New NotSupportedException()
    End Function

    Public Overrides Function RunWizard(ByRef WizNav As WizardNavigation) As Object
        Throw New NotSupportedException()
    End Function

    Protected Overrides Sub SetOriginalValues(Optional ByVal IsNewItem As Boolean = False, Optional ByVal RaiseChangeEvents As Boolean = False)
        Dim EnterLevel As Integer

        Try
            ' Only traces entry and exit; no original values are recorded, so there is nothing for
            ' this item to restore.
            EnterLevel = cSPI.MELRADEXEnter("SetOriginalValues")

        Catch ex As Exception
            Throw
        Finally
            cSPI.MELRADEXExit(EnterLevel)
        End Try

    End Sub

    Public Overrides Function UpdateFolderItem(ByVal ArgClass As ObjectChange) As TreeObjectItem
        Throw New NotSupportedException()
    End Function

    ''' <summary>
    ''' Both validation overrides are empty, so this item never reports input or property errors.
    ''' </summary>
    Public Overrides Sub ValidateInput(ByVal TabType As UIPropertyTabs)
    End Sub
    Protected Overrides Sub ValidateProperty(ByVal PropName As String)
    End Sub
#End Region

End Class
End Namespace
