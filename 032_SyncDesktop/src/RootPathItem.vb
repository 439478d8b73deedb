Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.Entity
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading
Imports LandaRia
Imports ElvaVo
Imports ElvaVo.SureSyncEnums
Imports SPILicenseLib.SPICrypto.Symmetric
Imports WelreRix
Imports QuaroTo
Imports SPIComServiceSetLib
Imports SPIStdBaseWLib
Imports ZendaTec
Imports SPICommonSource
Imports SPISqlLib
Imports SyncSQLDBLib
Imports Telerik.Windows.Controls
Imports GalbeTec

Namespace SyncDesktop
Public Class RootPathItem
  Inherits TreeObjectItem

  ''' <summary>
  ''' Arguments for ValidateSqlDatabase. CalledByDestination set to True stops a source root from
  ''' flagging the job's destination SQL root for a file-map rebuild; BuildFileMap passes True when
  ''' it validates the source database itself, so that validation cannot start another BuildFileMap
  ''' through SqlSourceDbUpdated.
  ''' </summary>
  Public Class ValidateDbArgs
    Public Property DbName As String
    Public Property CalledByDestination As Boolean
  End Class
#Region "Private Variables"
  ''' <summary>
  ''' Name prefix passed to cSPI.MELRADEXEnter; SetOriginalValues replaces it with
  ''' "RootPathItem[path]" so each enter call and message names the root it belongs to.
  ''' </summary>
  Private Property ModuleName As String = "RootPathItem"
  Private Property m_ServerId As Integer
  ''' <summary>
  ''' Entity row behind every persisted property. CreateNewRoot builds a fresh one, the existing-row
  ''' constructor takes the caller's, and CancelUpdates swaps in a copy read again from the
  ''' database. Most members use it without a Nothing check, so any constructor other than the
  ''' parameterless one sets it before SetOriginalValues runs.
  ''' </summary>
  Private m_RootPathsRow As RootPath = Nothing, m_RootPathId As Guid
  Private m_ServerItem As MELRADEXServerItem = Nothing
  Private m_AgentId As Integer = 0
  Private m_JobId As Integer = 0
  Private m_SqlServerName As String = "", m_SqlDbName As String = ""
  Private m_SqlUserName As String = "", m_SqlPassword As String = ""
  ''' <summary>
  ''' SetOriginalValues only assigns this when one of the two authentication flag bits is set on the
  ''' row, so otherwise it keeps its initial 0 or the value it already had.
  ''' </summary>
  Private m_SqlAuthorizationType As MELRADEXEnums.SQL_DBAuthenticationCodes = 0
  ''' <summary>
  ''' Databases found by EnumerateSQLServerDbs and exposed through SqlServerDbs for binding; it is
  ''' only changed on the dispatcher thread. ValidateProperty("SqlDbName") searches it to decide
  ''' whether a typed name still needs a round trip to the server.
  ''' </summary>
  Private m_SqlDataBaseNames As ObservableCollection(Of MELRADEXSqlDatabase) = New ObservableCollection(Of MELRADEXSqlDatabase)
  Private m_VerifySqlBackupBeforeRestore As Boolean = False
  Private m_SqlRestoreRecoveryState As MELRADEXEnums.SQL_RecoveryStates = MELRADEXEnums.SQL_RecoveryStates.RestoreToSourceState
  ''' <summary>
  ''' Three relocation modes. SetOriginalValues sets exactly one of them from the flag bits: all
  ''' paths, passed paths, or, when neither bit is set, do not relocate.
  ''' </summary>
  Private m_DoNotRelocateFiles As Boolean
  Private m_RelocateToPassedPaths As Boolean
  Private m_RelocateAllPaths As Boolean
  Private m_CommonRelocatedDataPath As String
  Private m_CommonRelocatedLogPath As String
  ''' <summary>
  ''' Restore file pairs built by BuildFileMap; the RestoreFileMaps getter builds it on first read,
  ''' and ValidateProperty clears it when the relocation mode or the destination database changes.
  ''' </summary>
  Private m_RestoreFileMaps As ObservableCollection(Of SQLRestoreFileMap)
  ''' <summary>
  ''' Every SQL file child loaded by LoadSqlDbFiles, whatever its side. ApplyUpdates and
  ''' ValidateProperty delete these when the relocation mode changes.
  ''' </summary>
  Private m_DatabaseFileRoots As New Dictionary(Of Guid, RootPathItem)
  ''' <summary>
  ''' Source-side file children: rows whose SqlDbFileSource bit is clear, plus children that
  ''' UpdateDbFileRoots adds for the source database.
  ''' </summary>
  Private m_SourceDbFileRoots As New Dictionary(Of Guid, RootPathItem)
  ''' <summary>
  ''' Destination-side file children: rows whose SqlDbFileSource bit is set, plus children added by
  ''' UpdateDbFileRoots, BuildFileMap and the common relocation paths in ApplyUpdates.
  ''' SetOriginalValues reads the common paths back from here.
  ''' </summary>
  Private m_DestDbFileRoots As New Dictionary(Of Guid, RootPathItem)

  ''' <summary>
  ''' File-child state; the restore-file constructor sets these before CreateNewRoot because that
  ''' method turns them into the SqlDbFile, SqlDbFileSource and SqlDbFileLog bits.
  ''' </summary>
  Private m_IsSqlDatabaseFile As Boolean = False
  Private m_IsSqlDbFileForDest As Boolean
  Private m_IsSqlDbLogFile As Boolean
  ''' <summary>
  ''' Set by ValidateSqlDatabase to the first object the browse returns. BuildFileMap treats Nothing
  ''' as "destination database not yet validated" and reads the source root's value to list the
  ''' source files.
  ''' </summary>
  Private m_SelectedDatabase As MELRADEXSqlDatabase = Nothing
  Private m_SqlDbFileLogicalName As String = ""
  Private m_SyncEndpointMachineName As String = ""
  Private m_IsEnabled As Boolean = False
  Private m_IsSyncEndpointRoot As Boolean = False
  Private m_IsSyncEndpointEnabled As Boolean = False
  Private m_CreateRoot As Boolean = False
  Private m_ConvertUNC As Boolean = True
  Private m_CopyPermissions As Boolean = False
  Private m_VerifyVolChange As Boolean = False
  Private m_CopyCreated As Boolean = False
  Private m_EnableMonitoring As Boolean = False
  Private m_IsArchivePath As Boolean = False
  Private m_ArchiveClean As Boolean = False
  Private m_ValidateSymbolicLinks As Boolean = True
  Private m_IgnoreCase As Boolean = False
  Private m_FtpPathIsAbsolute As Boolean = False
  Private m_FtpRegister1 As String = ""
  Private m_FtpRegister2 As String = ""
  Private m_FtpProfileId As Integer = 0
  Private m_AgentReg1 As String = ""
  Private m_AgentReg2 As String = ""
  ''' <summary>
  ''' Parent RootPathSet, set when the parent folder is one. For SQL file children the parent is the
  ''' owning RootPathItem, so this stays Nothing and the members that read it are only reached on
  ''' ordinary roots.
  ''' </summary>
  Private m_ParentRootSet As RootPathSet = Nothing

  ''' <summary>
  ''' Stamped in the Finally block of EnumerateSQLServerDbs, so it also moves forward after a failed
  ''' enumeration.
  ''' </summary>
  Private m_LastSQLDbRefresh As DateTime = MELRADEXBase.DBDateZero
  Private m_FirstUse As Boolean = False
  Private m_NoDates As Boolean = False
  Private m_SuprsVolCheck As Boolean = False
  ''' <summary>
  ''' Guard so only one EnumerateSQLServerDbs runs at a time on this item; set and cleared inside
  ''' that method.
  ''' </summary>
  Private m_SQLEnumBusy As Boolean = False
  Private m_IsBackupPath As Boolean = False
  Private m_BackupRetention As Integer = 0
  Private m_IsDestination As Boolean = False
  Private m_SQLCloseExistingConnections As Boolean = False
  ''' <summary>
  ''' True from CreateNewRoot until ApplyUpdates adds the row to the context; decides between Add
  ''' and Attach there and lets DeleteItem skip the database for rows never saved.
  ''' </summary>
  Private _IsNewItem As Boolean
#End Region

  ''' <summary>
  ''' Builds an item with no row and no parent; IsDestination is the only member here that tests for
  ''' a missing row.
  ''' </summary>
  Public Sub New()
    'each jobdefinition entity has zero or one root sets...
    'each rootset contains several rootpaths...
    'each rootpath is assigned to a particular server...
    'each server contains a single path that records the change journal


  End Sub

#Region "New RootPath"
  ''' <summary>
  ''' Creates a root that is not yet in the database. Wizard mode, SQL and endpoint kind and
  ''' permissions are copied from the parent before CreateNewRoot because that method reads
  ''' IsSqlProtectionObject to pick flag bits. The parent must be a RootPathSet, or the CType below
  ''' throws InvalidCastException.
  ''' </summary>
  Public Sub New(ByVal ParentDesktopFolder As DesktopFolder,
                 ByVal ParentFolder As TreeObjectItem,
                 ByVal ServerId As Integer,
                 ByVal RootPath As String,
                 ByVal SqlServerName As String,
                 ByVal SqlDbName As String,
                 ByVal SqlUserName As String,
                 ByVal SqlPasswd As String,
                 ByVal SqlAuthType As MELRADEXEnums.SQL_DBAuthenticationCodes,
                 ByVal JobId As Integer,
                 ByVal RootPathId As Guid,
                 ByVal IsSyncEndpointClientPath As Boolean)
    Dim EnterId As Integer = 0
    Try
      EnterId = cSPI.MELRADEXEnter(ModuleName & ".New(Create)")
      m_AsWizard = ParentFolder.AsWizard
      FolderType = TreeObjectType.RootPath
      IsSqlProtectionObject = ParentFolder.IsSqlProtectionObject
      IsSyncEndpointObject = ParentFolder.IsSyncEndpointObject
      Me.ParentFolder = ParentFolder
      Me.ParentDesktopFolder = ParentDesktopFolder
      m_ParentRootSet = CType(ParentFolder, RootPathSet)
      Permissions = ParentFolder.Permissions
      m_JobId = JobId
      m_RootPathId = RootPathId
      m_ServerId = ServerId
      MustRaiseParentHasChanges = True
      ' Passing False for the last argument builds an ordinary root, not a backup root; the row
      ' gets the given id, and _IsNewItem becomes True so ApplyUpdates adds it.
      CreateNewRoot(ServerId, RootPath, RootPathId, SqlServerName, SqlDbName, SqlUserName, SqlPasswd, SqlAuthType, IsSyncEndpointClientPath, False)
      ' Loads any saved file children of this job before the baseline is taken, because
      ' SetOriginalValues derives the common relocation paths from m_DestDbFileRoots. At this
      ' point no relocate field is set yet, so no file map is built.
      LoadSqlDbFiles()
      ' Takes the fresh row as the unchanged baseline, so a new root reports no property changes
      ' until it is edited; it stays new through _IsNewItem.
      SetOriginalValues(True)
      Return
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex)
      Throw
    Finally
      cSPI.MELRADEXExit(EnterId)
    End Try
  End Sub
#End Region

#Region "Existing RootPath"
  ''' <summary>
  ''' Wraps a row already read from the database. The parent is only taken as the RootPathSet when
  ''' its FolderType is RootSet; LoadSqlDbFiles builds file children with the SQL root itself as
  ''' parent.
  ''' </summary>
  Public Sub New(ByVal RootPath As RootPath,
                 ByVal ParentDesktopFolder As DesktopFolder,
                 ByVal ParentFolder As TreeObjectItem,
                 ByVal IsSqlObject As Boolean,
                 ByVal IsSourcePath As Boolean)
    Dim EnterId As Integer = 0
    Try
      EnterId = cSPI.MELRADEXEnter(ModuleName & ".New(Existing)")
      If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(RootPath.ToString, , True)
      m_RootPathsRow = RootPath
      If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(m_RootPathsRow.ToString, , True)
      FolderType = TreeObjectType.RootPath
      IsSqlProtectionObject = IsSqlObject
      IsSyncEndpointObject = ParentFolder.IsSyncEndpointObject
      Me.ParentFolder = ParentFolder
      Me.ParentDesktopFolder = ParentDesktopFolder
      m_RootPathId = m_RootPathsRow.RootPathId
      m_JobId = m_RootPathsRow.RelationId
      Me.IsSourcePath = IsSourcePath
      Permissions = ParentFolder.Permissions
      If ParentFolder.FolderType = TreeObjectType.RootSet Then m_ParentRootSet = CType(ParentFolder, RootPathSet)
      MustRaiseParentHasChanges = True
      ' Only a root that is not itself a database file loads file children. This ends the
      ' recursion: LoadSqlDbFiles builds each file row through this same constructor, and those
      ' rows carry SqlDbFile. m_RelocateToPassedPaths is read from the flags first because
      ' LoadSqlDbFiles tests RelocateToPassedPaths, and the True argument keeps the file map from
      ' being built during construction.
      If ((m_RootPathsRow.Flags And RootPathFlagValues.SqlDbFile) = 0) Then
        m_RelocateToPassedPaths = (m_RootPathsRow.Flags And RootPathFlagValues.SqlRelocateToPassedPaths) <> 0
        LoadSqlDbFiles(True)
      End If
      SetOriginalValues(False)
      Return
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex)
      Throw
    Finally
      cSPI.MELRADEXExit(EnterId)
    End Try
  End Sub
#End Region
#Region "SQL Restore File Item"
  ''' <summary>
  ''' Builds an unsaved child root for one SQL database file under a SQL root. Its kind fields are
  ''' set before CreateNewRoot because that method reads IsSqlDatabaseFile, IsSourcePath,
  ''' IsSqlDbLogFile and both relocate fields to set the file bits.
  ''' </summary>
  Public Sub New(ByVal RestoreFile As SqlFileItem,
                 ByVal MappingForAllFiles As Boolean,
                 ByVal IsForSource As Boolean,
                 ByVal IsLogFile As Boolean,
                 ByVal SqlServerName As String,
                 ByVal SqlDbName As String,
                 ByVal RelationId As Integer,
                 ByVal ParentFolder As TreeObjectItem,
                 ByVal ServerId As Integer)
    'This is used to add a child file item under a SQL Restore agent...
    Dim EnterId As Integer = 0
    Try
      EnterId = cSPI.MELRADEXEnter(ModuleName & ".New (RestoreFile)")
      m_JobId = RelationId
      Me.ParentFolder = ParentFolder
      IsSqlProtectionObject = True
      IsSyncEndpointObject = False
      m_IsSqlDatabaseFile = True
      IsSourcePath = IsForSource
      ' A file on the destination side is one not built for the source; CreateNewRoot sets
      ' SqlDbFileSource for it, the bit LoadSqlDbFiles later uses to sort it into
      ' m_DestDbFileRoots.
      m_IsSqlDbFileForDest = Not IsSourcePath
      m_RelocateAllPaths = MappingForAllFiles
      ' The two relocate modes are set as opposites: MappingForAllFiles True gives all-paths mode,
      ' False gives passed-paths mode.
      m_RelocateToPassedPaths = Not m_RelocateAllPaths
      m_IsSqlDbLogFile = IsLogFile
      m_ServerId = ServerId
      MustRaiseParentHasChanges = True
      ' The logical name and group name ride in the SQL user and password arguments, so
      ' CreateNewRoot stores TranslateTo of them in FtpRegister1 and FtpRegister2;
      ' SqlRestoreFileLogicalName and SqlRestoreFileGroupName read them back with TranslateFrom.
      ' Authentication code 0 sets neither authentication bit.
      CreateNewRoot(m_ServerId,
                    RestoreFile.FileName,
                    RestoreFile.RootPathId,
                    SqlServerName, SqlDbName,
                    TranslateTo(RestoreFile.LogicalName),
                    TranslateTo(RestoreFile.GroupName, 2),
                    0,
                    False, False)
      SetOriginalValues(False)
      Return
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex)
      Throw
    Finally
      cSPI.MELRADEXExit(EnterId)
    End Try
  End Sub
#End Region
#Region "BackupPath"
  ''' <summary>
  ''' Builds an unsaved backup root with an empty path; AddOrEditBackupRoot passes this root's agent
  ''' as ServerId and lets the folder browser fill ObjectName. No parent is attached, so it has the
  ''' defaults of a non-SQL item.
  ''' </summary>
  Public Sub New(ByVal ServerId As Integer, ByVal RootPathId As Guid, ByVal IsBackupRoot As Boolean, ByVal JobId As Integer)
    Dim EnterId As Integer = 0
    Try
      EnterId = cSPI.MELRADEXEnter(ModuleName & ".New (BackupPath)")
      m_JobId = JobId
      m_ServerId = ServerId
      CreateNewRoot(ServerId, "", RootPathId, "", "", "", "", 0, False, IsBackupRoot)
      SetOriginalValues(False)
      Return
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex)
      Throw
    Finally
      cSPI.MELRADEXExit(EnterId)
    End Try
  End Sub

#End Region
#Region "Public Properties"
#Region "Primary Properties"

  Public ReadOnly Property IsBackupPath As Boolean
    Get
      Return m_IsBackupPath
    End Get
  End Property

  ''' <summary>
  ''' Looks for a rule path of this root's job that refers to this root with the DestNode bit;
  ''' FirstOrDefault of a Boolean gives False when no row matches. Each read opens a context and
  ''' runs a query, and BackupCmdVisibility reads it, so bindings to that property reach the
  ''' database.
  ''' </summary>
  Public ReadOnly Property IsDestination As Boolean
    Get
      'this is only needed for checking when to include the backup cmd/editor...
      'Item here is to detect if the root path is used as a destination. A path that is a
      'source root in one job, and a destination root path in another job will return True
      If m_RootPathsRow Is Nothing Then Return True
      Using DBContext = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
        Return EntityHelper.ExecuteLinqQuery(Function() (From r As RelationRulePath In DBContext.RelationRulePaths
                                                         Where r.RelationId = m_RootPathsRow.RelationId AndAlso r.RootPathId = m_RootPathsRow.RootPathId AndAlso (r.Flags And RelationRulePathFlagValues.DestNode) <> 0
                                                         Select (r.RelationId <> 0)).FirstOrDefault, "IsDestination")
      End Using
    End Get
  End Property

  Public Property RootPathId As Guid
    Get
      Return m_RootPathId
    End Get
    Set(ByVal value As Guid)
      If m_RootPathId <> value Then
        m_RootPathId = value
        OnPropertyChanged("RootPathId")
      End If
    End Set
  End Property

  Public ReadOnly Property ParentJobItem As DesktopJobItem
    Get
      ' Assumes the parent is a RootPathSet; for a SQL file child, whose parent is a RootPathItem,
      ' the CType throws.
      Return If(ParentFolder Is Nothing, Nothing, CType(ParentFolder, RootPathSet).ParentJob)
    End Get
  End Property


  Public ReadOnly Property RootPathRow As RootPath
    Get
      Return m_RootPathsRow
    End Get
  End Property

  Public ReadOnly Property JobId As Integer
    Get
      Return m_JobId
    End Get
  End Property

  ''' <summary>
  ''' Besides the cases in its comment, SqlWillRestore, SQLCanUseCompression, BuildFileMap and the
  ''' SQL validation rules branch on this value.
  ''' </summary>
  Public Property IsSourcePath As Boolean            ' These are set only when first loaded or when adding the root of a Sql backup cmd or ftp path.
  Public Property IsArchivePath As Boolean
    Get
      Return m_IsArchivePath
    End Get
    Set(ByVal value As Boolean)
      ' ValidateProperty("IsArchivePath") runs before the change is raised: it forces the field
      ' back to False when the path starts with "ftp:" and sets m_EnableMonitoring to False, in
      ' either direction of the change.
      If value <> m_IsArchivePath Then
        m_IsArchivePath = value
        ValidateProperty("IsArchivePath")
        OnPropertyChanged("IsArchivePath")
        OnPropertyChanged("PropTypeImage", True)
      End If
    End Set
  End Property

  Public ReadOnly Property AgentAndRootName As String
    Get
      ' With no agent (0) only the path is shown; otherwise the agent's name is prefixed in
      ' brackets, e.g. agent name SRV1 and path D:\Data give "[SRV1]D:\Data".
      If m_AgentId = 0 Then Return String.Format("{0}", ObjectName)
      Return String.Format("[{0}]{1}", AgentName, ObjectName)
    End Get
  End Property

  Public Property SqlServerName As String
    Get
      Return m_SqlServerName
    End Get
    Set(ByVal value As String)
      ' The value is trimmed and compared upper-cased, so changing only the letter case does
      ' nothing. A leading "." stands for this computer: ".\SQLEXPRESS" on a machine named HOST is
      ' stored as "HOST\SQLEXPRESS", and "." alone as "HOST".
      value = If(value, "").Trim
      If value.ToUpperInvariant <> m_SqlServerName Then
        m_SqlServerName = value.ToUpperInvariant
        If m_SqlServerName.StartsWith(".") Then
          If Len(m_SqlServerName) > 1 Then
            m_SqlServerName = MachineName.LocalMachine.ComputerNameUpper & m_SqlServerName.Substring(1)
          Else
            m_SqlServerName = MachineName.LocalMachine.ComputerNameUpper
          End If
        End If
        ' Order matters: ProcessSqlServerNameChange may reset ServerId, AgentId, the path and
        ' SqlDbName for the new server before the database list for that server is requested on a
        ' thread-pool thread.
        ValidateProperty("SqlServerName")
        ProcessSqlServerNameChange()
        ThreadPool.QueueUserWorkItem(AddressOf EnumerateSQLServerDbs)
        OnPropertyChanged("SqlServerName")
      End If
    End Set
  End Property

  Public Property SqlDbName As String
    Get
      Return m_SqlDbName
    End Get
    Set(ByVal value As String)
      ' Trim is called on the value, so the setter expects a non-Nothing string. The comparison
      ' ignores case, so "Sales" to "SALES" is not a change.
      If String.Compare(value.Trim, m_SqlDbName, True) <> 0 Then
        m_SqlDbName = value.Trim
        ValidateProperty("SqlDbName")
        OnPropertyChanged("SqlDbName")
        OnPropertyChanged("SqlWillRestore", True) ' this affects whether backup cmd/editor will be enabled or not...
      End If
    End Set
  End Property

  Public ReadOnly Property LastSQLDbRefresh As Date
    Get
      Return m_LastSQLDbRefresh
    End Get
  End Property

  Public Property FirstUse As Boolean
    Get
      Return m_FirstUse
    End Get
    Set(ByVal value As Boolean)
      If value <> m_FirstUse Then
        m_FirstUse = value
        OnPropertyChanged("FirstUse")
      End If
    End Set
  End Property

  Public Property NoDates As Boolean
    Get
      Return m_NoDates
    End Get
    Set(ByVal value As Boolean)
      If value <> m_NoDates Then
        m_NoDates = value
        OnPropertyChanged("NoDates")
      End If
    End Set
  End Property

  Public Property SuprsVolCheck As Boolean
    Get
      Return m_SuprsVolCheck
    End Get
    Set(ByVal value As Boolean)
      If value <> m_SuprsVolCheck Then
        m_SuprsVolCheck = value
        OnPropertyChanged("SuprsVolCheck")
      End If
    End Set
  End Property

  Public Property FtpProfileId As Integer
    Get
      Return m_FtpProfileId
    End Get
    Set(ByVal value As Integer)
      If value <> m_FtpProfileId Then
        m_FtpProfileId = value
        OnPropertyChanged("FtpProfileId")
        OnPropertyChanged("BackupCmdVisibility", True)
        OnPropertyChanged("BackupEditVisibility", True)
      End If
    End Set
  End Property

  Public Property SqlUserName As String
    Get
      Return m_SqlUserName
    End Get
    Set(ByVal value As String)
      ' VB Trim returns an empty string for Nothing, so this setter, unlike SqlDbName, accepts
      ' Nothing. The comparison is by plain string equality.
      value = Trim(value)
      If value <> m_SqlUserName Then
        m_SqlUserName = value
        ValidateProperty("SqlUserName")
        OnPropertyChanged("SqlUserName")
      End If
    End Set
  End Property

  Public Property SqlPassword As String
    Get
      Return m_SqlPassword
    End Get
    Set(ByVal value As String)
      value = Trim(value)
      If m_SqlPassword <> value Then
        m_SqlPassword = value
        ValidateProperty("SqlPassword")
        OnPropertyChanged("SqlPassword")
      End If
    End Set
  End Property

  Public Property SqlAuthorizationType As MELRADEXEnums.SQL_DBAuthenticationCodes
    Get
      Return m_SqlAuthorizationType
    End Get
    Set(ByVal value As MELRADEXEnums.SQL_DBAuthenticationCodes)
      If m_SqlAuthorizationType <> value Then
        m_SqlAuthorizationType = value
        ValidateProperty("SqlAuthorizationType")
        OnPropertyChanged("SqlAuthorizationType")
        OnPropertyChanged("AuthNameEnabled", True)
      End If
    End Set
  End Property

  Public ReadOnly Property SqlWillRestore As Boolean
    Get
      ' True only for a destination root with a database name, e.g. destination with SqlDbName
      ' "Sales" gives True; any source root gives False.
      Return (IsSourcePath = False) AndAlso Not (String.IsNullOrEmpty(m_SqlDbName))
    End Get
  End Property

  Public Property VerifySqlBackupBeforeRestore As Boolean
    Get
      Return m_VerifySqlBackupBeforeRestore
    End Get
    Set(ByVal value As Boolean)
      If m_VerifySqlBackupBeforeRestore <> value Then
        m_VerifySqlBackupBeforeRestore = value
        OnPropertyChanged("VerifySqlBackupBeforeRestore")
      End If
    End Set
  End Property

  Public Property SQLCloseExistingConnections As Boolean
    Get
      Return m_SQLCloseExistingConnections
    End Get
    Set(ByVal value As Boolean)
      If value <> m_SQLCloseExistingConnections Then
        m_SQLCloseExistingConnections = value
        OnPropertyChanged("SQLCloseExistingConnections")
      End If
    End Set
  End Property
  Public Property SqlRestoreRecoveryState As MELRADEXEnums.SQL_RecoveryStates
    Get
      Return m_SqlRestoreRecoveryState
    End Get
    Set(ByVal value As MELRADEXEnums.SQL_RecoveryStates)
      If m_SqlRestoreRecoveryState <> value Then
        m_SqlRestoreRecoveryState = value
        OnPropertyChanged("SqlRestoreRecoveryState")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Turning any of the three relocation modes on runs ValidateProperty, which empties the
  ''' file-child dictionaries and may reload the saved children or rebuild the file map. The setters
  ''' do not switch the other two modes off; SetOriginalValues and ApplyUpdates treat them as a
  ''' single choice.
  ''' </summary>
  Public Property DoNotRelocateFiles As Boolean
    Get
      Return m_DoNotRelocateFiles
    End Get
    Set(ByVal value As Boolean)
      If m_DoNotRelocateFiles <> value Then
        m_DoNotRelocateFiles = value
        ValidateProperty("DoNotRelocateFiles")
        OnPropertyChanged("DoNotRelocateFiles")
      End If
    End Set
  End Property

  Public Property RelocateToPassedPaths As Boolean
    Get
      Return m_RelocateToPassedPaths
    End Get
    Set(ByVal value As Boolean)
      If m_RelocateToPassedPaths <> value Then
        m_RelocateToPassedPaths = value
        ValidateProperty("RelocateToPassedPaths")
        OnPropertyChanged("RelocateToPassedPaths")
      End If
    End Set
  End Property

  Public Property RelocateAllPaths As Boolean
    Get
      Return m_RelocateAllPaths
    End Get
    Set(ByVal value As Boolean)
      If m_RelocateAllPaths <> value Then
        m_RelocateAllPaths = value
        ValidateProperty("RelocateAllPaths")
        OnPropertyChanged("RelocateAllPaths")
      End If
    End Set
  End Property

  Public Property CommonRelocatedDataPath As String
    Get
      Return m_CommonRelocatedDataPath
    End Get
    Set(ByVal value As String)
      ' Trim is called on the value, so it must not be Nothing; the comparison ignores case. In
      ' all-paths mode ApplyUpdates keeps this path as a destination file child with the logical
      ' name "CommonRelocatedDataPath".
      If String.Compare(m_CommonRelocatedDataPath, value.Trim, True) <> 0 Then
        m_CommonRelocatedDataPath = value.Trim
        ValidateProperty("CommonRelocatedDataPath")
        OnPropertyChanged("CommonRelocatedDataPath")
      End If
    End Set
  End Property

  Public Property CommonRelocatedLogPath As String
    Get
      Return m_CommonRelocatedLogPath
    End Get
    Set(ByVal value As String)
      ' Same rules as the data path; ApplyUpdates keeps it as a destination log child with the
      ' logical name "CommonRelocatedLogPath".
      If String.Compare(m_CommonRelocatedLogPath, value.Trim, True) <> 0 Then
        m_CommonRelocatedLogPath = value.Trim
        ValidateProperty("CommonRelocatedLogPath")
        OnPropertyChanged("CommonRelocatedLogPath")
      End If
    End Set
  End Property

  Public Property SqlDbFileLogicalName As String
    Get
      Return m_SqlDbFileLogicalName
    End Get
    Set(ByVal value As String)
      ' The logical name is the key that pairs source and destination file children in
      ' UpdateDbFileRoots, BuildFileMap and the common-path lookup in ApplyUpdates.
      If String.Compare(m_SqlDbFileLogicalName, value.Trim, True) <> 0 Then
        m_SqlDbFileLogicalName = value.Trim
        ValidateProperty("SqlDbFileLogicalName")
        OnPropertyChanged("SqlDbFileLogicalName")
      End If
    End Set
  End Property

  Public Property SyncEndpointMachineName As String
    Get
      Return m_SyncEndpointMachineName
    End Get
    Set(ByVal value As String)
      ' ApplyUpdates resolves this name to a server entry and points the row's server and agent at
      ' it.
      If String.Compare(value.Trim, m_SyncEndpointMachineName, True) <> 0 Then
        m_SyncEndpointMachineName = value.Trim
        OnPropertyChanged("SyncEndpointMachineName")
      End If
    End Set
  End Property

  Public Property IsEnabled As Boolean
    Get
      Return m_IsEnabled
    End Get
    Set(ByVal value As Boolean)
      If value <> m_IsEnabled Then
        m_IsEnabled = value
        OnPropertyChanged("IsEnabled")
      End If
    End Set
  End Property

  Public ReadOnly Property IsSyncEndpointRoot As Boolean
    Get
      Return m_IsSyncEndpointRoot
    End Get
  End Property

  Public Property IsSyncEndpointEnabled As Boolean
    'This is the copy of the property stored in the server...
    Get
      ' Read from the server entry, not from the field; it defaults to True when there is no
      ' server id or no entry for it.
      Dim Enabled As Boolean = True
      If Not m_ServerId = 0 Then
        Dim ServerItem As MELRADEXServerItem = ServerSet(m_ServerId)
        If ServerItem IsNot Nothing Then
          Enabled = ServerItem.IsSyncEndpointClientEnabled
        End If
      End If

      Return Enabled
    End Get
    Set(ByVal value As Boolean)
      ' Writes through to the server entry; ApplyUpdates saves that through
      ' ServerSet.UpdateDatabase when ServerSet reports changes and writes nothing to this row for
      ' it. The field keeps the value for the baseline.
      Dim ServerItem As MELRADEXServerItem = ServerSet(m_ServerId)
      If ServerItem IsNot Nothing Then ServerItem.IsSyncEndpointClientEnabled = value
      m_IsSyncEndpointEnabled = value
      OnPropertyChanged("IsSyncEndpointEnabled")
    End Set
  End Property


  Public Property CreateRoot As Boolean
    Get
      Return m_CreateRoot
    End Get
    Set(ByVal value As Boolean)
      If value <> m_CreateRoot Then
        m_CreateRoot = value
        OnPropertyChanged("CreateRoot")
      End If
    End Set
  End Property

  Public ReadOnly Property ConvertUNC As Boolean
    Get
      Return m_ConvertUNC
    End Get
  End Property

  Public Property CopyPermissions As Boolean
    Get
      Return m_CopyPermissions
    End Get
    Set(ByVal value As Boolean)
      If value <> m_CopyPermissions Then
        m_CopyPermissions = value
        OnPropertyChanged("CopyPermissions")
      End If
    End Set
  End Property

  Public Property VerifyVolChange As Boolean
    Get
      Return m_VerifyVolChange
    End Get
    Set(ByVal value As Boolean)
      If value <> m_VerifyVolChange Then
        m_VerifyVolChange = value
        OnPropertyChanged("VerifyVolChange")
      End If
    End Set
  End Property

  Public Property CopyCreated As Boolean
    Get
      Return m_CopyCreated
    End Get
    Set(ByVal value As Boolean)
      If value <> m_CopyCreated Then
        m_CopyCreated = value
        OnPropertyChanged("CopyCreated")
      End If
    End Set
  End Property

  Public Property EnableMonitoring As Boolean
    Get
      Return m_EnableMonitoring
    End Get
    Set(ByVal value As Boolean)
      If value <> m_EnableMonitoring Then
        m_EnableMonitoring = value
        OnPropertyChanged("EnableMonitoring")
      End If
    End Set
  End Property

  Public Property ArchiveClean As Boolean
    Get
      Return m_ArchiveClean
    End Get
    Set(ByVal value As Boolean)
      If value <> m_ArchiveClean Then
        m_ArchiveClean = value
        OnPropertyChanged("ArchiveClean")
      End If
    End Set
  End Property

  Public Property ValidateSymbolicLinks As Boolean
    Get
      Return m_ValidateSymbolicLinks
    End Get
    Set(ByVal value As Boolean)
      If value <> m_ValidateSymbolicLinks Then
        m_ValidateSymbolicLinks = value
        OnPropertyChanged("ValidateSymbolicLinks")
      End If
    End Set
  End Property

  Public Property IgnoreCase As Boolean
    Get
      Return m_IgnoreCase
    End Get
    Set(ByVal value As Boolean)
      If value <> m_IgnoreCase Then
        m_IgnoreCase = value
        OnPropertyChanged("IgnoreCase")
      End If
    End Set
  End Property

  Public ReadOnly Property IsFtp As Boolean
    Get
      ' Any non-zero FTP profile id makes this an FTP root.
      Return (m_FtpProfileId <> 0)
    End Get
  End Property

  Public Property FtpPathIsAbsolute As Boolean
    Get
      Return m_FtpPathIsAbsolute
    End Get
    Set(ByVal value As Boolean)
      If value <> m_FtpPathIsAbsolute Then
        m_FtpPathIsAbsolute = value
        OnPropertyChanged("FtpPathIsAbsolute")
      End If
    End Set
  End Property

  Public Property FtpRegister1 As String
    Get
      Return m_FtpRegister1
    End Get
    Set(ByVal value As String)
      value = Trim(value)
      If value <> m_FtpRegister1 Then
        m_FtpRegister1 = value
        OnPropertyChanged("FtpRegister1")
      End If
    End Set
  End Property

  Public Property FtpRegister2 As String
    Get
      Return m_FtpRegister2
    End Get
    Set(ByVal value As String)
      value = Trim(value)
      If value <> m_FtpRegister2 Then
        m_FtpRegister2 = value
        OnPropertyChanged("FtpRegister2")
      End If
    End Set
  End Property

  Public Property AgentReg1() As String
    Get
      Return m_AgentReg1
    End Get
    Set(ByVal value As String)
      value = Trim(value)
      If value <> m_AgentReg1 Then
        m_AgentReg1 = value
        OnPropertyChanged("AgentReg1")
      End If
    End Set
  End Property

  Public Property AgentReg2() As String
    Get
      Return m_AgentReg2
    End Get
    Set(ByVal value As String)
      value = Trim(value)
      If value <> m_AgentReg2 Then
        m_AgentReg2 = value
        OnPropertyChanged("AgentReg2")
      End If
    End Set
  End Property

  Public WriteOnly Property SqlSourceDbUpdated As Boolean
    Set(ByVal value As Boolean)
      ' Write-only trigger set by a source root after it validates its database. Setting True on a
      ' root in passed-paths mode rebuilds the file map on a thread-pool task with SourceDbUpdated
      ' True, so the source files are taken from the source root's SelectedDatabase without
      ' validating it again.
      If value AndAlso RelocateToPassedPaths Then
        Task.Factory.StartNew(Sub()
                                BuildFileMap(True, False)
                              End Sub)
      End If
    End Set
  End Property

  Public Property RestoreFileMaps As ObservableCollection(Of SQLRestoreFileMap)
    Get
      ' Builds the map on the caller's thread at first read, with BuildingFromProperty True so no
      ' RestoreFileMaps change is raised from inside the getter. When BuildFileMap leaves early
      ' (not passed-paths mode, or a source root) the getter returns Nothing.
      If m_RestoreFileMaps Is Nothing Then
        BuildFileMap(False, True)
      End If
      Return m_RestoreFileMaps
    End Get
    Set(value As ObservableCollection(Of SQLRestoreFileMap))
      m_RestoreFileMaps = value
    End Set
  End Property

  Public Property AgentId As Integer
    Get
      Return m_AgentId
    End Get
    Set(ByVal value As Integer)
      If value <> m_AgentId Then
        m_AgentId = value
        OnPropertyChanged("AgentId")
        OnPropertyChanged("AgentName", True)
        OnPropertyChanged("AgentAndRootName", True)
      End If
    End Set
  End Property

  Public ReadOnly Property AgentName() As String
    Get
      ' Expects an entry in ServerSet for the agent id and falls back to its ServerName when the
      ' display name is empty; AgentAndRootName calls it only for a non-zero agent.
      Dim DispName As String = ServerSet(m_AgentId).DisplayName
      If String.IsNullOrEmpty(DispName) Then DispName = ServerSet(m_AgentId).ServerName
      Return DispName
    End Get
  End Property

  Public Property ServerId As Integer
    Get
      Return m_ServerId
    End Get
    Set(ByVal value As Integer)
      If m_ServerId <> value Then
        m_ServerId = value
        OnPropertyChanged("ServerId")
        OnPropertyChanged("Serveritem", True)
        OnPropertyChanged("SQLCanUseCompression", True)
        ' After a server change the job's compression is switched off when this root cannot
        ' compress; SQLCanUseCompression reads m_ParentRootSet, so on SQL destination roots the
        ' parent must be a RootPathSet.
        If SQLCanUseCompression = False Then ParentJobItem.UseCompression = False
      End If
    End Set
  End Property

  Public ReadOnly Property SQLCanUseCompression As Boolean
    Get
      ' True only for a SQL destination root on a different server from the job's source SQL root:
      ' source on server 4 and this root on 7 gives True, both on 4 gives False. AndAlso stops
      ' before m_ParentRootSet is read for non-SQL or source roots.
      Return (IsSqlProtectionObject AndAlso Not IsSourcePath AndAlso Not (m_ServerId = m_ParentRootSet.SourceSQLRootPath.m_ServerId))
    End Get
  End Property

#End Region
#Region "SQL File Properties"

  Public Property IsSqlDatabaseFile As Boolean
    Get
      Return m_IsSqlDatabaseFile
    End Get
    Set(ByVal value As Boolean)
      If m_IsSqlDatabaseFile <> value Then
        m_IsSqlDatabaseFile = value
        ValidateProperty("IsSqlDatabaseFile")
        OnPropertyChanged("IsSqlDatabaseFile")
      End If
    End Set
  End Property

  Public Property IsSqlDbFileForDest As Boolean
    Get
      Return m_IsSqlDbFileForDest
    End Get
    Set(ByVal value As Boolean)
      If m_IsSqlDbFileForDest <> value Then
        m_IsSqlDbFileForDest = value
        ValidateProperty("IsSqlDbFileForDest")
        OnPropertyChanged("IsSqlDbFileForDest")
      End If
    End Set
  End Property

  Public Property IsSqlDbLogFile As Boolean
    Get
      Return m_IsSqlDbLogFile
    End Get
    Set(ByVal value As Boolean)
      If m_IsSqlDbLogFile <> value Then
        m_IsSqlDbLogFile = value
        ValidateProperty("IsSqlDbLogFile")
        OnPropertyChanged("IsSqlDbLogFile")
      End If
    End Set
  End Property

  Public Property SelectedDatabase As MELRADEXSqlDatabase
    Get
      Return m_SelectedDatabase
    End Get
    Set(ByVal value As MELRADEXSqlDatabase)
      ' Assigned without a change notification; BuildFileMap and UpdateDbFileRoots read it
      ' directly.
      If m_SelectedDatabase IsNot value Then
        m_SelectedDatabase = value
      End If
    End Set
  End Property

  Public Property BackupRetention As Integer
    Get
      Return m_BackupRetention
    End Get
    Set(ByVal value As Integer)
      If value <> m_BackupRetention Then
        m_BackupRetention = value
        OnPropertyChanged("BackupRetention")
      End If
    End Set
  End Property

#End Region
#End Region
#Region "Need to refactor for SQL"
  Public ReadOnly Property IsNewItem() As Boolean
    Get
      Return _IsNewItem
    End Get
  End Property

  Public ReadOnly Property PathNameChanged() As Boolean
    Get
      ' True while the path has an uncommitted edit, since m_ChangedHash is cleared by
      ' SetOriginalValues and DbUpdateCompleted.
      Return m_ChangedHash.Contains("ObjectName")
    End Get
  End Property

  Public ReadOnly Property SqlRestoreFileLogicalName() As String
    Get
      Dim tmpSqlFileItem As String = ""
      ' Returns TranslateFrom of the row's FtpRegister1, the slot where the file constructor and
      ' ApplyUpdates store TranslateTo of the logical name; an empty slot gives "".
      If Not String.IsNullOrEmpty(m_RootPathsRow.FtpRegister1) Then
        tmpSqlFileItem = TranslateFrom(m_RootPathsRow.FtpRegister1)
      End If
      Return tmpSqlFileItem
    End Get
  End Property

  Public ReadOnly Property SqlRestoreFileGroupName() As String
    Get
      Dim tmpSqlGroupName As String = ""
      ' The guard reads the field copy of FtpRegister2 taken by SetOriginalValues; the value comes
      ' from the row with the same 2 argument that the file constructor used with TranslateTo.
      If Not String.IsNullOrEmpty(m_FtpRegister2) Then
        tmpSqlGroupName = TranslateFrom(m_RootPathsRow.FtpRegister2, 2)
      End If
      Return tmpSqlGroupName
    End Get
  End Property
#End Region
#Region "UI bindings for TreeView"

  Public ReadOnly Property AuthNameEnabled() As Boolean
    Get
      ' The SQL user name and password are only editable under SQL authentication.
      Return (SqlAuthorizationType = MELRADEXEnums.SQL_DBAuthenticationCodes.UseSQLAuthentication)
    End Get
  End Property

  Public ReadOnly Property BackupCmdVisibility As Visibility
    Get
      Dim IsVisible As Visibility = Visibility.Visible
      ' Hidden for FTP roots and for roots that no rule path uses as a destination; IsDestination
      ' runs a query on each evaluation.
      If IsFtp OrElse Not IsDestination Then IsVisible = Visibility.Collapsed
      Return IsVisible
    End Get
  End Property

  Public ReadOnly Property BackupEditVisibility As Visibility
    Get
      ' Reading BackupRootPath may fetch the backup root from the parent set's BackupRootPaths on
      ' first use.
      If BackupRootPath Is Nothing Then
        Return Visibility.Collapsed
      End If
      Return Visibility.Visible
    End Get
  End Property
#End Region
#Region "Common overridables"
  Public Overrides ReadOnly Property HasChanges As Boolean
    Get
      ' A root also counts as changed when any SQL file child or its backup root has changes, so
      ' its ApplyUpdates and the parent's change state cover them.
      Return MyBase.HasChanges OrElse DbFileRootsHasChanges() OrElse (BackupRootPath IsNot Nothing AndAlso BackupRootPath.HasChanges)
    End Get
  End Property

  Public ReadOnly Property NeedReScan As Boolean
    Get
      ' Returns False when nothing changed. Otherwise it compares the row's agent, monitoring
      ' flag, path (ignoring case) and server with the values cached by SetOriginalValues. The row
      ' only takes the edited values inside ApplyUpdates, so the result reflects edits after
      ' ApplyUpdates has run with a caller's context and before DbUpdateCompleted takes a new
      ' baseline.
      If Not HasChanges Then Return HasChanges
      Dim RelPath = RootPathRow
      Return (RelPath.AgentId <> CInt(m_OriginalHash("AgentId")) OrElse
              RelPath.EnableMonitoring <> CBool(m_OriginalHash("EnableMonitoring")) OrElse
              Not RelPath.Path.ToUpperInvariant = CStr(m_OriginalHash("ObjectName")).ToUpperInvariant OrElse
              Not RelPath.ServerId = CInt(m_OriginalHash("ServerId"))
             )
    End Get
  End Property
#End Region
#Region "Public SureSync Classes"
  Public ReadOnly Property SqlServerDbs() As ObservableCollection(Of MELRADEXSqlDatabase)
    Get
      ' Bound list of databases for the current SQL server; its contents change only on the
      ' dispatcher thread.
      Return m_SqlDataBaseNames
    End Get
  End Property
#End Region
#Region "Public BackupRoot Property"
  ''' <summary>
  ''' Cached backup root; Nothing when none is set or it has not been fetched yet.
  ''' </summary>
  Private _BackupRootPath As RootPathItem
  Public Property BackupRootPath As RootPathItem
    Get
      ' The backup root is fetched from the parent set by the row's BackupRootPathId only for an
      ' ordinary root (not a backup root, not a SQL file, not deleted). TryGetValue leaves Nothing
      ' when the id is missing, so the lookup is tried again on each read.
      If Not IsBackupPath AndAlso Not IsSqlDatabaseFile AndAlso Not IsDeleted AndAlso _BackupRootPath Is Nothing AndAlso m_RootPathsRow.BackupRootPathId <> Guid.Empty Then
        m_ParentRootSet.BackupRootPaths.TryGetValue(m_RootPathsRow.BackupRootPathId, _BackupRootPath)
      End If
      Return _BackupRootPath
    End Get
    Private Set(value As RootPathItem)
      ' The private setter raises the visibility changes because both backup command bindings
      ' depend on whether a backup root exists.
      If value IsNot _BackupRootPath Then
        _BackupRootPath = value
        OnPropertyChanged("BackupRootPath", True)
        OnPropertyChanged("BackupCmdVisibility", True)
        OnPropertyChanged("BackupEditVisibility", True)
      End If
    End Set
  End Property
#End Region

#Region "Public Methods"
  Overrides Sub ApplyUpdates(Optional ByVal PassedContext As SureSyncEntities = Nothing)
    'This is always called indirectly from DesktopJobItem.ApplyUpdates()
    'Update flag bits in m_RootPathsRow.Flags as needed
    'Also note that .Security is updated when saving changes to m_RootPathsRow.
    'Caller should not be issuing a .savechanges as we may need to update the serverset object first and then save that one too.
    Dim EnterId As Integer = 0
    ' The context belongs to this call only when the caller passes none; that ownership decides
    ' both the save at the end and the Dispose in Finally.
    Dim DBContext As SureSyncEntities = PassedContext
    Try
      EnterId = cSPI.MELRADEXEnter(ModuleName & ".ApplyUpdates")
      ' A deleted item is not written here; DeleteItem already recorded the deletion.
      If Me.IsDeleted Then Exit Sub
      ' Full validation (tab None); any error shows an alert, marks the bad properties and leaves
      ' all edits pending without touching the row.
      ValidateInput(UIPropertyTabs.None)
      If HasErrors Then
        Dim Sb As StringBuilder = New StringBuilder(SPI_Msg(5919) & ControlChars.NewLine, 1024)
        Sb.AppendFormat("{0}" & ControlChars.NewLine, [Error])
        g_WPFThemes.DisplayAlert(Sb.ToString, Nothing)
        RaisePropChngOnChangedPropertyErrors()
        Exit Sub
      End If
      If DBContext Is Nothing Then DBContext = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
      Dim DetectedChanges As Boolean = False
      ' Each changed property name is mapped to its column or flag bit; a name without a mapping
      ' writes nothing but still counts as a detected change.
      For Each PropName As String In m_ChangedHash.Keys
        Select Case PropName
          Case "ObjectName" : m_RootPathsRow.Path = ObjectName.Trim
          Case "SqlServerName" : m_RootPathsRow.SQLInstance = SqlServerName
          Case "SqlDbName" : m_RootPathsRow.SQLDatabase = SqlDbName
          ' FtpRegister1 and FtpRegister2 also receive the FTP registers and, for file children,
          ' the logical name, so several of these cases write the same two columns.
          Case "SqlPassword" : m_RootPathsRow.FtpRegister2 = m_SqlPassword
          Case "SqlUserName" : m_RootPathsRow.FtpRegister1 = m_SqlUserName
          Case "AgentId" : m_RootPathsRow.AgentId = m_AgentId
          Case "ServerId"
            m_RootPathsRow.ServerId = m_ServerId
            ParentDesktopFoldersSet.VerifyServerExistsInTree(m_ServerId)
          Case "SqlAuthorizationType"
            ' Both authentication bits are cleared first so the row holds at most one. A type
            ' other than the two known codes leaves neither bit, and SetOriginalValues then leaves
            ' the field unchanged when reading it back.
            m_RootPathsRow.Flags = m_RootPathsRow.Flags And Not (RootPathFlagValues.SqlUseAuthAgentContext Or RootPathFlagValues.SqlUseAuthTaskContext)
            If SqlAuthorizationType = MELRADEXEnums.SQL_DBAuthenticationCodes.UseSQLAuthentication Then
              m_RootPathsRow.Flags = m_RootPathsRow.Flags Or RootPathFlagValues.SqlUseAuthTaskContext
            ElseIf SqlAuthorizationType = MELRADEXEnums.SQL_DBAuthenticationCodes.UseWindowsAuthentication Then
              m_RootPathsRow.Flags = m_RootPathsRow.Flags Or RootPathFlagValues.SqlUseAuthAgentContext
            End If
          Case "VerifySqlBackupBeforeRestore"
            If m_VerifySqlBackupBeforeRestore Then
              m_RootPathsRow.Flags = m_RootPathsRow.Flags Or RootPathFlagValues.VerifySqlBackupBeforeRestore
            Else
              m_RootPathsRow.Flags = m_RootPathsRow.Flags And Not RootPathFlagValues.VerifySqlBackupBeforeRestore
            End If
          Case "SQLCloseExistingConnections"
            If m_SQLCloseExistingConnections Then
              m_RootPathsRow.Flags = m_RootPathsRow.Flags Or RootPathFlagValues.SQLCloseExistingConnections
            Else
              m_RootPathsRow.Flags = m_RootPathsRow.Flags And Not RootPathFlagValues.SQLCloseExistingConnections
            End If
          Case "SqlRestoreRecoveryState"
            ' Both recovery bits are cleared first. RecoverDatabaseAfterRestore is stored as
            ' SqlRestoreRecoveryLeaveDb, NoRecoveryRestoringMore as
            ' SqlRestoreRecoveryLeaveDbReadOnly, and RestoreToSourceState as neither, matching the
            ' mapping in SetOriginalValues.
            m_RootPathsRow.Flags = m_RootPathsRow.Flags And Not (RootPathFlagValues.SqlRestoreRecoveryLeaveDb Or RootPathFlagValues.SqlRestoreRecoveryLeaveDbReadOnly)
            If SqlRestoreRecoveryState = MELRADEXEnums.SQL_RecoveryStates.RecoverDatabaseAfterRestore Then
              m_RootPathsRow.Flags = m_RootPathsRow.Flags Or RootPathFlagValues.SqlRestoreRecoveryLeaveDb
            ElseIf m_SqlRestoreRecoveryState = MELRADEXEnums.SQL_RecoveryStates.NoRecoveryRestoringMore Then
              m_RootPathsRow.Flags = m_RootPathsRow.Flags Or RootPathFlagValues.SqlRestoreRecoveryLeaveDbReadOnly
            End If
          ' The mode that was turned on does the work: every file child loaded by LoadSqlDbFiles
          ' is deleted and both relocate bits are cleared. A mode that was turned off writes
          ' nothing here.
          Case "DoNotRelocateFiles"
            If DoNotRelocateFiles Then
              For Each RootPath As RootPathItem In m_DatabaseFileRoots.Values
                RootPath.DeleteItem()
              Next
              m_RootPathsRow.Flags = m_RootPathsRow.Flags And Not (RootPathFlagValues.SqlRelocateToPassedPaths Or RootPathFlagValues.SqlRelocateAllPaths)
            End If
          ' Passed-paths mode: the loaded file children are deleted and the row keeps only the
          ' SqlRelocateToPassedPaths bit; the children now in the source and destination
          ' dictionaries are saved by the loops further down.
          Case "RelocateToPassedPaths"
            If RelocateToPassedPaths Then
              For Each RootPath As RootPathItem In m_DatabaseFileRoots.Values
                RootPath.DeleteItem()
              Next
              m_RootPathsRow.Flags = m_RootPathsRow.Flags And Not (RootPathFlagValues.SqlRelocateToPassedPaths Or RootPathFlagValues.SqlRelocateAllPaths)
              m_RootPathsRow.Flags = m_RootPathsRow.Flags Or RootPathFlagValues.SqlRelocateToPassedPaths
            End If
          ' All-paths mode: the loaded children are deleted and only SqlRelocateAllPaths is kept;
          ' the common paths below become the new destination children.
          Case "RelocateAllPaths"
            If RelocateAllPaths Then
              For Each RootPath As RootPathItem In m_DatabaseFileRoots.Values
                RootPath.DeleteItem()
              Next
              m_RootPathsRow.Flags = m_RootPathsRow.Flags And Not (RootPathFlagValues.SqlRelocateToPassedPaths Or RootPathFlagValues.SqlRelocateAllPaths)
              If RelocateAllPaths Then
                m_RootPathsRow.Flags = m_RootPathsRow.Flags Or RootPathFlagValues.SqlRelocateAllPaths
              End If
            End If
          Case "IsSqlDatabaseFile", "IsSqlDbFileForDest", "IsSqlDbLogFile"
            ' The three file bits are rebuilt together from the fields whenever any of them
            ' changed; SqlDbFileSource follows IsSqlDbFileForDest, the same bit CreateNewRoot sets
            ' for files that are not on the source side.
            m_RootPathsRow.Flags = m_RootPathsRow.Flags And Not (RootPathFlagValues.SqlDbFile Or RootPathFlagValues.SqlDbFileSource Or RootPathFlagValues.SqlDbFileLog)
            If m_IsSqlDatabaseFile Then
              m_RootPathsRow.Flags = m_RootPathsRow.Flags Or RootPathFlagValues.SqlDbFile
              If IsSqlDbFileForDest Then m_RootPathsRow.Flags = m_RootPathsRow.Flags Or RootPathFlagValues.SqlDbFileSource
              If IsSqlDbLogFile Then m_RootPathsRow.Flags = m_RootPathsRow.Flags Or RootPathFlagValues.SqlDbFileLog
            End If
          Case "SqlDbFileLogicalName"
            If String.IsNullOrEmpty(m_SqlDbFileLogicalName) Then
              m_RootPathsRow.FtpRegister1 = ""
            Else
              m_RootPathsRow.FtpRegister1 = TranslateTo(m_SqlDbFileLogicalName)
            End If
          Case "CommonRelocatedDataPath"
            ' In all-paths mode the common data folder lives as a destination child whose logical
            ' name is the literal "CommonRelocatedDataPath". It is created when missing and
            ' non-empty, deleted when cleared, and renamed otherwise; a new one is added to
            ' m_DestDbFileRoots, whose loop below passes this context to children that report
            ' changes.
            If RelocateAllPaths Then
              Dim CommonDataRoot As RootPathItem = Nothing
              CommonDataRoot = (From fn In m_DestDbFileRoots.Values Where fn.SqlDbFileLogicalName = "CommonRelocatedDataPath").FirstOrDefault
              If CommonDataRoot Is Nothing Then
                If Not String.IsNullOrEmpty(CommonRelocatedDataPath) Then
                  Dim SqlFileItem As SqlFileItem
                  Dim NewRootPath As RootPathItem
                  SqlFileItem = New SqlFileItem
                  SqlFileItem.IsLogFile = False
                  SqlFileItem.GroupName = ""
                  SqlFileItem.LogicalName = "CommonRelocatedDataPath"
                  SqlFileItem.RootPathId = Guid.NewGuid
                  SqlFileItem.FileName = m_CommonRelocatedDataPath
                  NewRootPath = New RootPathItem(SqlFileItem, RelocateAllPaths, IsSourcePath, SqlFileItem.IsLogFile, SqlServerName, SqlDbName, JobId, Me, ServerId)
                  m_DestDbFileRoots.Add(NewRootPath.RootPathId, NewRootPath)
                End If
              ElseIf String.IsNullOrEmpty(CommonRelocatedDataPath) Then
                CommonDataRoot.DeleteItem()
              Else
                CommonDataRoot.ObjectName = m_CommonRelocatedDataPath
              End If
            End If
          Case "CommonRelocatedLogPath"
            ' Same handling for the common log folder, keyed by the literal logical name
            ' "CommonRelocatedLogPath" and created as a log file child.
            If RelocateAllPaths Then
              Dim CommonLogRoot As RootPathItem = Nothing
              CommonLogRoot = (From fn In m_DestDbFileRoots.Values Where fn.SqlDbFileLogicalName = "CommonRelocatedLogPath").FirstOrDefault
              If CommonLogRoot Is Nothing Then
                If Not String.IsNullOrEmpty(CommonRelocatedLogPath) Then
                  Dim LogFileItem As SqlFileItem
                  Dim NewLogRoot As RootPathItem
                  LogFileItem = New SqlFileItem
                  LogFileItem.IsLogFile = True
                  LogFileItem.GroupName = ""
                  LogFileItem.LogicalName = "CommonRelocatedLogPath"
                  LogFileItem.RootPathId = Guid.NewGuid
                  LogFileItem.FileName = m_CommonRelocatedLogPath
                  NewLogRoot = New RootPathItem(LogFileItem, RelocateAllPaths, False, LogFileItem.IsLogFile, SqlServerName, SqlDbName, JobId, Me, ServerId)
                  m_DestDbFileRoots.Add(NewLogRoot.RootPathId, NewLogRoot)
                End If
              ElseIf String.IsNullOrEmpty(CommonRelocatedLogPath) Then
                CommonLogRoot.DeleteItem()
              Else
                CommonLogRoot.ObjectName = m_CommonRelocatedLogPath
              End If
            End If
          Case "SyncEndpointMachineName"
            Dim epServer As MELRADEXServerItem = Nothing
            ' An unknown machine name leaves the row unchanged here; ValidateInput reports names
            ' of servers missing from ServerSet in wizard mode. The row is only repointed when the
            ' found server is not already both the agent and the server.
            epServer = ServerSet.FindServerByName(SyncEndpointMachineName)
            If epServer IsNot Nothing AndAlso Not (epServer.ServerId = m_AgentId AndAlso epServer.ServerId = m_ServerId) Then
              m_RootPathsRow.ServerId = epServer.ServerId
              m_RootPathsRow.AgentId = epServer.ServerId
            End If
          Case "IsEnabled"
            If m_IsEnabled Then
              ' The row stores the opposite sense: the IsDisabled bit is set when the root is not
              ' enabled.
              m_RootPathsRow.Flags = m_RootPathsRow.Flags And Not RootPathFlagValues.IsDisabled
            Else
              m_RootPathsRow.Flags = m_RootPathsRow.Flags Or RootPathFlagValues.IsDisabled
            End If

          Case "CreateRoot"
            If m_CreateRoot Then
              m_RootPathsRow.Flags = m_RootPathsRow.Flags Or RootPathFlagValues.CreateRoot
            Else
              m_RootPathsRow.Flags = m_RootPathsRow.Flags And Not RootPathFlagValues.CreateRoot
            End If
          Case "CopyPermissions"
            If m_CopyPermissions Then
              m_RootPathsRow.Flags = m_RootPathsRow.Flags Or RootPathFlagValues.CopyPermissions
            Else
              m_RootPathsRow.Flags = m_RootPathsRow.Flags And Not RootPathFlagValues.CopyPermissions
            End If
          Case "VerifyVolChange"
            ' VerifyVolChange and SuprsVolCheck drive the same bit with opposite sense:
            ' VerifyVolChange True clears SuprsVolCheck.
            If m_VerifyVolChange Then
              m_RootPathsRow.Flags = m_RootPathsRow.Flags And Not (RootPathFlagValues.SuprsVolCheck)
            Else
              m_RootPathsRow.Flags = m_RootPathsRow.Flags Or (RootPathFlagValues.SuprsVolCheck)
            End If
          Case "CopyCreated"
            If m_CopyCreated Then
              m_RootPathsRow.Flags = m_RootPathsRow.Flags Or RootPathFlagValues.CopyCreated
            Else
              m_RootPathsRow.Flags = m_RootPathsRow.Flags And Not RootPathFlagValues.CopyCreated
            End If
          Case "EnableMonitoring" : m_RootPathsRow.EnableMonitoring = m_EnableMonitoring
          Case "IsArchivePath"
            If m_IsArchivePath Then
              m_RootPathsRow.Flags = m_RootPathsRow.Flags Or RootPathFlagValues.IsArchivePath
            Else
              m_RootPathsRow.Flags = m_RootPathsRow.Flags And Not (RootPathFlagValues.IsArchivePath)
            End If
          Case "ArchiveClean"
            If m_ArchiveClean Then
              m_RootPathsRow.Flags = m_RootPathsRow.Flags Or RootPathFlagValues.ArchiveClean
            Else
              m_RootPathsRow.Flags = m_RootPathsRow.Flags And Not RootPathFlagValues.ArchiveClean
            End If
          Case "ValidateSymbolicLinks"
            If m_ValidateSymbolicLinks Then
              m_RootPathsRow.Flags = m_RootPathsRow.Flags And Not RootPathFlagValues.SymbLinksNotAllowed
            Else
              m_RootPathsRow.Flags = m_RootPathsRow.Flags Or RootPathFlagValues.SymbLinksNotAllowed
            End If
          Case "IgnoreCase"
            If m_IgnoreCase Then
              m_RootPathsRow.Flags = m_RootPathsRow.Flags Or RootPathFlagValues.IgnoreCase
            Else
              m_RootPathsRow.Flags = m_RootPathsRow.Flags And Not RootPathFlagValues.IgnoreCase
            End If
          Case "FtpPathIsAbsolute"
            If m_FtpPathIsAbsolute Then
              m_RootPathsRow.Flags = m_RootPathsRow.Flags Or RootPathFlagValues.FtpPathIsAbsolute
            Else
              m_RootPathsRow.Flags = m_RootPathsRow.Flags And Not (RootPathFlagValues.FtpPathIsAbsolute)
            End If
          Case "FirstUse"
            If m_FirstUse Then
              m_RootPathsRow.Flags = m_RootPathsRow.Flags Or RootPathFlagValues.SqlBackupFirstUseSpecified
            Else
              m_RootPathsRow.Flags = m_RootPathsRow.Flags And Not RootPathFlagValues.SqlBackupFirstUseSpecified
            End If
          Case "NoDates"
            If m_NoDates Then
              m_RootPathsRow.Flags = m_RootPathsRow.Flags Or RootPathFlagValues.CopyNoDate
            Else
              m_RootPathsRow.Flags = m_RootPathsRow.Flags And Not RootPathFlagValues.CopyNoDate
            End If
          Case "SuprsVolCheck" 'these flag options really should allow all 3 states, set, not set, and not specified
            If m_SuprsVolCheck Then
              m_RootPathsRow.Flags = m_RootPathsRow.Flags Or RootPathFlagValues.SuprsVolCheck
            Else
              m_RootPathsRow.Flags = m_RootPathsRow.Flags And Not RootPathFlagValues.SuprsVolCheck
            End If
          Case "FtpRegister1" : m_RootPathsRow.FtpRegister1 = m_FtpRegister1
          Case "FtpRegister2" : m_RootPathsRow.FtpRegister2 = m_FtpRegister2
          Case "AgentReg1"
          Case "AgentReg2"
          Case "FtpProfileId" : m_RootPathsRow.FtpProfileID = m_FtpProfileId
          Case "BackupRetention"
            ' UpdateBackupThinDates must run before the row takes the new retention, because it
            ' compares the new field value with the old row value.
            If m_RootPathsRow.BackupRetention <> m_BackupRetention Then
              UpdateBackupThinDates()
            End If
            m_RootPathsRow.BackupRetention = m_BackupRetention
          Case "IsSyncEndpointEnabled"
        End Select
        DetectedChanges = True
      Next
      ' A live backup root is written in this same context and its id linked into this row; a
      ' deleted one is unlinked by emptying BackupRootPathId.
      If BackupRootPath IsNot Nothing AndAlso BackupRootPath.HasChanges Then
        If BackupRootPath.IsDeleted = False Then
          BackupRootPath.ApplyUpdates(DBContext)
          m_RootPathsRow.BackupRootPathId = BackupRootPath.RootPathRow.RootPathId
        ElseIf Not IsDeleted Then
          m_RootPathsRow.BackupRootPathId = Guid.Empty
          BackupRootPath = Nothing
        End If
        DetectedChanges = True
      End If

      ' File children are written with this context so they are saved in the same SaveChanges as
      ' this row.
      If m_SourceDbFileRoots IsNot Nothing Then
        For Each RootPath As RootPathItem In m_SourceDbFileRoots.Values
          If RootPath.HasChanges Then
            RootPath.ApplyUpdates(DBContext)
            DetectedChanges = True
          End If
        Next
      End If
      If m_DestDbFileRoots IsNot Nothing Then
        For Each RootPath As RootPathItem In m_DestDbFileRoots.Values
          If RootPath.HasChanges Then
            RootPath.ApplyUpdates(DBContext)
            DetectedChanges = True
          End If
        Next
      End If
      ' A new row is added to the context; an existing row is attached and marked Modified, which
      ' makes Entity Framework write every column, not only the edited ones. Security is computed
      ' again from the job, server, agent and flags in both cases.
      If IsNewItem Then
        DBContext.RootPaths.Add(m_RootPathsRow)
        m_RootPathsRow.AlterDate = DateTime.UtcNow
        m_RootPathsRow.AlterUser = SPIBaseW.UserAndMachineNames
        m_RootPathsRow.Security = cSyncCommon.RootPaths_Security_Calc(m_JobId, 0, m_RootPathsRow.ServerId, m_RootPathsRow.AgentId, m_RootPathsRow.Flags)
        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Adding: " & m_RootPathsRow.ToString, , True)
        _IsNewItem = False
        DetectedChanges = True
      ElseIf Me.HasChanges Then
        DBContext.RootPaths.Attach(m_RootPathsRow)
        DBContext.Entry(Of RootPath)(m_RootPathsRow).State = EntityState.Modified
        m_RootPathsRow.AlterDate = DateTime.UtcNow
        m_RootPathsRow.AlterUser = SPIBaseW.UserAndMachineNames
        m_RootPathsRow.Security = cSyncCommon.RootPaths_Security_Calc(m_JobId, 0, m_RootPathsRow.ServerId, m_RootPathsRow.AgentId, m_RootPathsRow.Flags)
        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Updating: " & m_RootPathsRow.ToString, , True)
        DetectedChanges = True
      End If
      ' Only the owner of the context saves: server changes first, then the context, then
      ' DbUpdateCompleted takes the new baseline. With a passed context nothing is saved here and
      ' DbUpdateCompleted is not called.
      If DetectedChanges AndAlso PassedContext Is Nothing Then
        If ServerSet.HasChanges Then ServerSet.UpdateDatabase()
        cSyncDBAccess.SaveChanges(DBContext)
        DbUpdateCompleted(UpdateType.Update)
      End If
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex)
      Throw
    Finally
      If PassedContext Is Nothing AndAlso DBContext IsNot Nothing Then DBContext.Dispose()
      cSPI.MELRADEXExit(EnterId)
    End Try
  End Sub

  ''' <summary>
  ''' Runs after a save: clears the change and deleted-security sets, reloads the SQL file children,
  ''' registers or removes the backup root in the parent set by id, and takes a new baseline unless
  ''' the item is deleted. Wizard mode is always switched off in Finally.
  ''' </summary>
  Overrides Sub DbUpdateCompleted(ByVal UpdatePerformed As UpdateType, Optional SkipObjectChanges As Boolean = False)
    Try
      m_ChangedHash.Clear()
      m_DeletedSecurityItems.Clear()
      ' Reloading rebuilds the child dictionaries from the saved rows, so children created during
      ' editing are replaced by items read back from the database; in passed-paths mode the file
      ' map is rebuilt too.
      If IsSqlProtectionObject AndAlso Not IsSqlDatabaseFile Then LoadSqlDbFiles()
      ' A backup root saved through this root's context still reports changes here, since its own
      ' DbUpdateCompleted has not run; it is completed with SkipObjectChanges True.
      If BackupRootPath IsNot Nothing AndAlso BackupRootPath.HasChanges Then
        BackupRootPath.DbUpdateCompleted(UpdateType.Update, True)
        If m_ParentRootSet.BackupRootPaths.ContainsKey(BackupRootPath.RootPathId) Then
          If BackupRootPath.IsDeleted Then
            m_ParentRootSet.BackupRootPaths.Remove(BackupRootPath.RootPathId)
            BackupRootPath = Nothing
          Else
            m_ParentRootSet.BackupRootPaths(BackupRootPath.RootPathId) = BackupRootPath
          End If
        ElseIf Not BackupRootPath.IsDeleted Then
          m_ParentRootSet.BackupRootPaths.Add(BackupRootPath.RootPathId, BackupRootPath)
        End If
      End If
      If Not Me.IsDeleted Then SetOriginalValues()
      RaiseHasChanges()
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex)
      Throw
    Finally
      m_AsWizard = False
    End Try
  End Sub


  ''' <summary>
  ''' Requires an existing backup root. Its deletion is recorded by its own DeleteItem, it is
  ''' removed from the parent set and unlinked from this row, and ApplyUpdates then runs with its
  ''' own context.
  ''' </summary>
  Public Sub DeleteBackupRoot()
    Dim EnterId As Integer = 0
    Try
      EnterId = cSPI.MELRADEXEnter(ModuleName & "." & Reflection.MethodBase.GetCurrentMethod.Name)
      BackupRootPath.DeleteItem()
      m_ParentRootSet.BackupRootPaths.Remove(BackupRootPath.RootPathId)
      m_RootPathsRow.BackupRootPathId = Guid.Empty
      BackupRootPath = Nothing
      ApplyUpdates()
    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.MELRADEXExit(EnterId)
    End Try
  End Sub

  ''' <summary>
  ''' Returns True if successfully marked the item for instant delete in the db.
  ''' Returns False if unable to delete the item.
  ''' DBContext.SaveChanges is not issued here.
  ''' The Security is changed to 0 so all users no longer have access the item.
  ''' The delete flag bit is set so the combination of the two would allow the item
  ''' to be deleted on next save of the TreeObjectItem.
  ''' This function is called by DeleteItems when multiple items in the treeview are selected and multiple
  ''' folder items are deleted in a single operation.
  ''' </summary>
  ''' <param name="ForceDelete"></param>
  ''' <param name="PassedContext">If PassedContext is supplied, the item is marked for delete in the context but the dbcontext.savechanges is not called</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Overrides Function DeleteItem(Optional ByVal ForceDelete As Boolean = False,
                                       Optional ByVal PassedContext As SureSyncEntities = Nothing) As Boolean
    Dim EnterId As Integer = 0
    Try
      EnterId = cSPI.MELRADEXEnter(ModuleName & "." & Reflection.MethodBase.GetCurrentMethod.Name)
      ' A new item has no row in the database, so it is only marked deleted. For a saved item the
      ' backup root is deleted first, with the same context, and unlinked.
      If Not (IsNewItem) Then
        If _BackupRootPath IsNot Nothing Then
          _BackupRootPath.DeleteItem(, PassedContext)
          m_ParentRootSet.BackupRootPaths.Remove(_BackupRootPath.RootPathId)
          m_RootPathsRow.BackupRootPathId = Guid.Empty
          BackupRootPath = Nothing
        End If
        ' With a context the ForceDeleting bit is set on the attached row for the caller's save;
        ' without one, a direct UPDATE ORs the bit into Flags at once, so the row is flagged even
        ' if later edits are abandoned.
        If PassedContext IsNot Nothing Then
          PassedContext.RootPaths.Attach(m_RootPathsRow)
          PassedContext.Entry(Of RootPath)(m_RootPathsRow).State = EntityState.Modified
          m_RootPathsRow.Flags = m_RootPathsRow.Flags Or RootPathFlagValues.ForceDeleting
          If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Delete Flagged: " & m_RootPathsRow.ToString, , True)
        Else 'Saving the instant delete bit along with all of the delete flagged jobdefinitions in the database.
          Using DBContext As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted) 'This new dbcontext is only used to flag this job delete.
            cSyncDBAccess.ExecuteSqlCommand(DBContext, "Update RootPaths Set Flags = Flags | @P0 Where RootPathId=@P1 ", RootPathFlagValues.ForceDeleting, RootPathId)
          End Using
        End If
      End If
      IsDeleted = True
      DeleteItem = True
      ' Background deletion is started in every path through here, including for new items.
      cSyncDBAccess.StartBackgroundDeletes()
    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.MELRADEXExit(EnterId)
    End Try
  End Function

  Overrides Function RunWizard(ByRef WizNav As WizardNavigation) As Object
    ' A root path has no wizard of its own; this always throws NotSupportedException.
    Throw New NotSupportedException()
  End Function

  ''' <summary>
  ''' Copies the row into every field and caches each one as the baseline, after clearing both
  ''' hashes, so afterwards only later edits count as changes. Fields are assigned directly, not
  ''' through setters, so no validation, server lookup or enumeration runs. RaiseChangeEvents is
  ''' passed to CacheOriginalPropertyValue; CancelUpdates sets it True so bindings show the restored
  ''' values.
  ''' </summary>
  Protected Overrides Sub SetOriginalValues(Optional ByVal IsNewItem As Boolean = False, Optional ByVal RaiseChangeEvents As Boolean = False)
    Dim EnterId As Integer = 0
    Try
      EnterId = cSPI.MELRADEXEnter(ModuleName & ".SetOriginalValues")
      'm_OriginalHash will be set by CacheOriginalPropertyValue()
      m_OriginalHash.Clear()
      m_ChangedHash.Clear()
      m_ObjectName = m_RootPathsRow.Path
      ModuleName = String.Format("RootPathItem[{0}]", m_ObjectName)
      CacheOriginalPropertyValue("ObjectName", RaiseChangeEvents)
      m_SqlServerName = m_RootPathsRow.SQLInstance
      CacheOriginalPropertyValue("SqlServerName", RaiseChangeEvents)
      m_SqlDbName = m_RootPathsRow.SQLDatabase
      CacheOriginalPropertyValue("SqlDbName", RaiseChangeEvents)
      m_SqlPassword = m_RootPathsRow.FtpRegister2
      CacheOriginalPropertyValue("SqlPassword", RaiseChangeEvents)
      m_SqlUserName = m_RootPathsRow.FtpRegister1
      CacheOriginalPropertyValue("SqlUserName", RaiseChangeEvents)
      m_AgentId = m_RootPathsRow.AgentId
      CacheOriginalPropertyValue("AgentId", RaiseChangeEvents)
      m_ServerId = m_RootPathsRow.ServerId
      CacheOriginalPropertyValue("ServerId", RaiseChangeEvents)
      ' SqlUseAuthTaskContext is tested first, so if both bits were set SQL authentication wins;
      ' with neither bit no baseline is cached for the type.
      If (m_RootPathsRow.Flags And RootPathFlagValues.SqlUseAuthTaskContext) <> 0 Then
        m_SqlAuthorizationType = MELRADEXEnums.SQL_DBAuthenticationCodes.UseSQLAuthentication
        CacheOriginalPropertyValue("SqlAuthorizationType", RaiseChangeEvents)
      ElseIf (m_RootPathsRow.Flags And RootPathFlagValues.SqlUseAuthAgentContext) <> 0 Then
        m_SqlAuthorizationType = MELRADEXEnums.SQL_DBAuthenticationCodes.UseWindowsAuthentication
        CacheOriginalPropertyValue("SqlAuthorizationType", RaiseChangeEvents)
      End If
      m_VerifySqlBackupBeforeRestore = (m_RootPathsRow.Flags And RootPathFlagValues.VerifySqlBackupBeforeRestore) <> 0
      CacheOriginalPropertyValue("VerifySqlBackupBeforeRestore", RaiseChangeEvents)
      m_SQLCloseExistingConnections = (m_RootPathsRow.Flags And RootPathFlagValues.SQLCloseExistingConnections) <> 0
      CacheOriginalPropertyValue("SQLCloseExistingConnections", RaiseChangeEvents)
      If (m_RootPathsRow.Flags And RootPathFlagValues.SqlRestoreRecoveryLeaveDb) <> 0 Then
        m_SqlRestoreRecoveryState = MELRADEXEnums.SQL_RecoveryStates.RecoverDatabaseAfterRestore
      ElseIf (m_RootPathsRow.Flags And RootPathFlagValues.SqlRestoreRecoveryLeaveDbReadOnly) <> 0 Then
        m_SqlRestoreRecoveryState = MELRADEXEnums.SQL_RecoveryStates.NoRecoveryRestoringMore
      Else
        m_SqlRestoreRecoveryState = MELRADEXEnums.SQL_RecoveryStates.RestoreToSourceState
      End If
      CacheOriginalPropertyValue("SqlRestoreRecoveryState", RaiseChangeEvents)
      ' SqlRelocateAllPaths wins if both relocate bits are set; no bit means do-not-relocate.
      If (m_RootPathsRow.Flags And RootPathFlagValues.SqlRelocateAllPaths) <> 0 Then
        m_DoNotRelocateFiles = False
        m_RelocateToPassedPaths = False
        m_RelocateAllPaths = True
      ElseIf (m_RootPathsRow.Flags And RootPathFlagValues.SqlRelocateToPassedPaths) <> 0 Then
        m_DoNotRelocateFiles = False
        m_RelocateAllPaths = False
        m_RelocateToPassedPaths = True
      Else
        m_DoNotRelocateFiles = True
        m_RelocateAllPaths = False
        m_RelocateToPassedPaths = False
      End If
      CacheOriginalPropertyValue("DoNotRelocateFiles", RaiseChangeEvents)
      CacheOriginalPropertyValue("RelocateToPassedPaths", RaiseChangeEvents)
      CacheOriginalPropertyValue("RelocateAllPaths", RaiseChangeEvents)
      m_IsSqlDatabaseFile = (m_RootPathsRow.Flags And RootPathFlagValues.SqlDbFile) <> 0
      CacheOriginalPropertyValue("IsSqlDatabaseFile", RaiseChangeEvents)
      m_IsSqlDbFileForDest = (m_RootPathsRow.Flags And RootPathFlagValues.SqlDbFileSource) <> 0
      CacheOriginalPropertyValue("IsSqlDbFileForDest", RaiseChangeEvents)
      m_IsSqlDbLogFile = (m_RootPathsRow.Flags And RootPathFlagValues.SqlDbFileLog) <> 0
      CacheOriginalPropertyValue("IsSqlDbLogFile", RaiseChangeEvents)
      m_FirstUse = (m_RootPathsRow.Flags And RootPathFlagValues.SqlBackupFirstUseSpecified) <> 0
      CacheOriginalPropertyValue("FirstUse", RaiseChangeEvents)
      m_SuprsVolCheck = (m_RootPathsRow.Flags And RootPathFlagValues.SuprsVolCheck) <> 0
      CacheOriginalPropertyValue("SuprsVolCheck", RaiseChangeEvents)
      ' The common relocation paths are not columns; they are recovered from the destination file
      ' children, which the constructors load before this call. Each data child overwrites the
      ' data path and each log child the log path, so the last one seen of each kind is kept.
      m_CommonRelocatedDataPath = ""
      m_CommonRelocatedLogPath = ""
      If RelocateAllPaths Then
        For Each RootPath As RootPathItem In m_DestDbFileRoots.Values
          If RootPath.IsSqlDbLogFile Then
            m_CommonRelocatedLogPath = RootPath.ObjectName
          Else
            m_CommonRelocatedDataPath = RootPath.ObjectName
          End If
        Next
      End If
      CacheOriginalPropertyValue("CommonRelocatedDataPath", RaiseChangeEvents)
      CacheOriginalPropertyValue("CommonRelocatedLogPath", RaiseChangeEvents = RaiseChangeEvents)
      ' Only database file children decode a logical name from FtpRegister1; other roots keep the
      ' previous value.
      If IsSqlDatabaseFile Then
        If String.IsNullOrEmpty(m_RootPathsRow.FtpRegister1) Then
          m_SqlDbFileLogicalName = ""
        Else
          m_SqlDbFileLogicalName = TranslateFrom(m_RootPathsRow.FtpRegister1)
        End If
        CacheOriginalPropertyValue("SqlDbFileLogicalName", True)
      End If
      ' For an endpoint root the machine name comes from the agent's server entry; a failed lookup
      ' is logged and leaves the name empty.
      If IsSyncEndpointObject AndAlso (m_RootPathsRow.Flags And RootPathFlagValues.IsSyncEndpointRoot) <> 0 Then
        m_SyncEndpointMachineName = ""
        If Not (m_AgentId = 0) Then
          Try
            m_SyncEndpointMachineName = ServerSet(m_AgentId).ServerName
          Catch ex As Exception
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Error setting server name for serverid={0}", m_AgentId))
          End Try
        End If
        CacheOriginalPropertyValue("SyncEndpointMachineName", RaiseChangeEvents)
      End If
      m_IsEnabled = (m_RootPathsRow.Flags And RootPathFlagValues.IsDisabled) = 0
      CacheOriginalPropertyValue("IsEnabled", RaiseChangeEvents)
      m_CreateRoot = (m_RootPathsRow.Flags And RootPathFlagValues.CreateRoot) <> 0
      CacheOriginalPropertyValue("CreateRoot", RaiseChangeEvents)
      m_CopyPermissions = (m_RootPathsRow.Flags And RootPathFlagValues.CopyPermissions) <> 0
      CacheOriginalPropertyValue("CopyPermissions", RaiseChangeEvents)
      ' Inverse of the SuprsVolCheck bit: bit set gives SuprsVolCheck True and VerifyVolChange
      ' False.
      m_VerifyVolChange = Not (m_RootPathsRow.Flags And RootPathFlagValues.SuprsVolCheck) <> 0
      CacheOriginalPropertyValue("VerifyVolChange", RaiseChangeEvents)
      m_CopyCreated = (m_RootPathsRow.Flags And RootPathFlagValues.CopyCreated) <> 0
      CacheOriginalPropertyValue("CopyCreated", RaiseChangeEvents)
      m_EnableMonitoring = m_RootPathsRow.EnableMonitoring
      CacheOriginalPropertyValue("EnableMonitoring", RaiseChangeEvents)
      m_IsArchivePath = ((m_RootPathsRow.Flags And RootPathFlagValues.IsArchivePath) = RootPathFlagValues.IsArchivePath)
      CacheOriginalPropertyValue("IsArchivePath", RaiseChangeEvents)
      m_ArchiveClean = ((m_RootPathsRow.Flags And RootPathFlagValues.ArchiveClean) = RootPathFlagValues.ArchiveClean)
      CacheOriginalPropertyValue("ArchiveClean", RaiseChangeEvents)
      m_ValidateSymbolicLinks = ((m_RootPathsRow.Flags And RootPathFlagValues.SymbLinksNotAllowed) = 0)
      CacheOriginalPropertyValue("ValidateSymbolicLinks", RaiseChangeEvents)
      m_IgnoreCase = ((m_RootPathsRow.Flags And RootPathFlagValues.IgnoreCase) <> 0)
      CacheOriginalPropertyValue("IgnoreCase", RaiseChangeEvents)
      m_FtpPathIsAbsolute = ((m_RootPathsRow.Flags And RootPathFlagValues.FtpPathIsAbsolute) = RootPathFlagValues.FtpPathIsAbsolute)
      CacheOriginalPropertyValue("FtpPathIsAbsolute", RaiseChangeEvents)
      m_FtpRegister1 = m_RootPathsRow.FtpRegister1
      CacheOriginalPropertyValue("FtpRegister1", RaiseChangeEvents)
      m_FtpRegister2 = m_RootPathsRow.FtpRegister2
      CacheOriginalPropertyValue("FtpRegister2", RaiseChangeEvents)
      m_NoDates = (m_RootPathsRow.Flags And RootPathFlagValues.CopyNoDate) <> 0
      CacheOriginalPropertyValue("NoDates", RaiseChangeEvents)
      m_FtpProfileId = m_RootPathsRow.FtpProfileID
      CacheOriginalPropertyValue("FtpProfileId", RaiseChangeEvents)
      ' AgentReg1 and AgentReg2 have no column here; they restart empty on each baseline and
      ' ApplyUpdates writes nothing for them.
      m_AgentReg1 = ""
      m_AgentReg2 = ""
      CacheOriginalPropertyValue("AgentReg1", RaiseChangeEvents)
      CacheOriginalPropertyValue("AgentReg2", RaiseChangeEvents)
      m_IsSyncEndpointRoot = ((m_RootPathsRow.Flags And RootPathFlagValues.IsSyncEndpointRoot) <> 0)
      ' Unlike the property getter, this reads the server entry directly, so an endpoint root with
      ' a non-zero server id expects that entry to exist in ServerSet.
      If IsSyncEndpointRoot Then
        m_IsSyncEndpointEnabled = True
        If Not m_ServerId = 0 Then
          Dim ServerItem As MELRADEXServerItem = ServerSet(m_ServerId)
          m_IsSyncEndpointEnabled = ServerItem.IsSyncEndpointClientEnabled
        End If
        CacheOriginalPropertyValue("IsSyncEndpointEnabled", RaiseChangeEvents)
      End If
      ' ConvertUNC and IsBackupPath are read-only, so they are refreshed from the row without a
      ' baseline entry.
      m_ConvertUNC = ((m_RootPathsRow.Flags And RootPathFlagValues.ConvertPathToUNC) <> 0)
      m_IsBackupPath = m_RootPathsRow.IsBackupRoot
      m_BackupRetention = m_RootPathsRow.BackupRetention
      CacheOriginalPropertyValue("BackupRetention", RaiseChangeEvents)
      MustRaiseParentHasChanges = True
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex)
      Throw
    Finally
      ' CanUpdate is raised even when loading the baseline fails.
      OnPropertyChanged("CanUpdate", True)
      cSPI.MELRADEXExit(EnterId)
    End Try
  End Sub

  ''' <summary>
  ''' For now not implemented for RootPaths.
  ''' </summary>
  ''' <param name="ArgClass"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Overrides Function UpdateFolderItem(ByVal ArgClass As ObjectChange) As TreeObjectItem
    Throw New NotSupportedException
  End Function

#End Region
#Region "Private Methods used by the Constructor for both New and Existing RootPaths"
  ''' <summary>
  ''' Builds a fresh RootPath row with default columns and flag bits derived from the item's current
  ''' kind, and marks the item new. Because it reads IsSqlProtectionObject, IsArchivePath,
  ''' IsSqlDatabaseFile, IsSourcePath, IsSqlDbLogFile and both relocate fields, every caller sets
  ''' those before calling it.
  ''' </summary>
  Private Sub CreateNewRoot(ByVal ServerId As Integer,
                         ByVal RootPath As String,
                         ByVal RootPathId As Guid,
                         ByVal SqlServerName As String, ByVal SqlDbName As String,
                         ByVal SqlUserName As String, ByVal SqlPasswd As String,
                         ByVal SqlAuthType As MELRADEXEnums.SQL_DBAuthenticationCodes,
                         ByVal IsSyncEndpointPath As Boolean,
                         ByVal IsBackupRoot As Boolean)
    Dim EnterId As Integer = 0
    Try
      EnterId = cSPI.MELRADEXEnter(ModuleName & ".CreateNewRoot")
      m_RootPathsRow = New RootPath
      _IsNewItem = True
      With m_RootPathsRow
        ' The agent starts as the same server as the path.
        .AgentId = ServerId
        .AlertDefnId = Guid.Empty
        .AlertFilter = 0
        .AlterDate = DateTime.UtcNow
        .AlterUser = SPIBaseW.UserAndMachineNames
        .AltRootPath = ""
        .BackupRetention = 0
        .BackupRootPathId = Guid.Empty
        .DateChecked = MELRADEXBase.DBDateZero
        ' Monitoring starts off for SQL protection items.
        .EnableMonitoring = Not (IsSqlProtectionObject OrElse IsBackupPath)
        ' Starting flag set; the steps below only add or clear single bits on top of it.
        .Flags = 304
        If IsArchivePath AndAlso Not IsSqlProtectionObject Then
          .Flags = .Flags Or RootPathFlagValues.IsArchivePath
        Else
          .Flags = .Flags And Not RootPathFlagValues.IsArchivePath
        End If
        ' UNC conversion follows the global option and is never set for SQL items.
        If cSyncCommon.optUNCPaths AndAlso Not Me.IsSqlProtectionObject Then .Flags = .Flags Or RootPathFlagValues.ConvertPathToUNC
        If IsSyncEndpointPath Then
          .Flags = .Flags Or RootPathFlagValues.IsSyncEndpointRoot
        End If
        ' SQL items always get IsSqlProtect and SqlRestoreRecoveryLeaveDb, so a new SQL root reads
        ' back in SetOriginalValues as RecoverDatabaseAfterRestore. File children also get their
        ' file bits and the relocation mode passed in by their constructor.
        If IsSqlProtectionObject Then
          .Flags = .Flags Or RootPathFlagValues.IsSqlProtect
          If SqlAuthType = MELRADEXEnums.SQL_DBAuthenticationCodes.UseSQLAuthentication Then
            .Flags = .Flags Or RootPathFlagValues.SqlUseAuthTaskContext
          ElseIf SqlAuthType = MELRADEXEnums.SQL_DBAuthenticationCodes.UseWindowsAuthentication Then
            .Flags = .Flags Or RootPathFlagValues.SqlUseAuthAgentContext
          End If
          If IsSqlDatabaseFile Then
            .Flags = .Flags Or RootPathFlagValues.SqlDbFile
            ' SqlDbFileSource marks a file that is not on the source side; LoadSqlDbFiles sorts on
            ' this bit.
            If IsSourcePath = False Then .Flags = .Flags Or RootPathFlagValues.SqlDbFileSource
            If IsSqlDbLogFile Then .Flags = .Flags Or RootPathFlagValues.SqlDbFileLog
            If RelocateAllPaths Then .Flags = .Flags Or RootPathFlagValues.SqlRelocateAllPaths
            If RelocateToPassedPaths Then .Flags = .Flags Or RootPathFlagValues.SqlRelocateToPassedPaths
          End If
          .Flags = .Flags Or RootPathFlagValues.SqlRestoreRecoveryLeaveDb
        End If
        .FtpProfileID = 0   ' needs to be nulled by class...

        ' FtpRegister1 and FtpRegister2 carry the SQL user and password, or for file children the
        ' translated logical and group names; a Nothing password becomes "".
        .FtpRegister1 = SqlUserName
        .FtpRegister2 = ""    ' this offset may not be the same for different versions of SBS
        If Not (SqlPasswd Is Nothing) Then .FtpRegister2 = SqlPasswd
        .IsBackupRoot = IsBackupRoot
        .IsSource = False   ' this needs to be set to the proper value
        .LastBackupPurgeDate = MELRADEXBase.DBDateZero
        .LastVolumeName = ""
        .LastVolumeSerial = 0
        .PriorityAdjust = 0
        .RelationId = m_JobId
        .RootPathId = RootPathId
        .Path = RootPath
        .Security = 0   ' this needs to be set to the proper value
        .ServerId = ServerId
        .SQLDatabase = ""
        .SQLInstance = ""
        ' A backup root with no agent uses its server as agent.
        If IsBackupRoot AndAlso .AgentId = 0 Then
          .AgentId = .ServerId
        End If
        .StorageType = 0 ' needs to be set by class...
        .ZoneAdj = 0
      End With
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex)
      Throw
    Finally
      cSPI.MELRADEXExit(EnterId)
    End Try
  End Sub
#End Region
#Region "Used only by modSynctool ..."
  ''' <summary>
  ''' Fills SqlServerDbs by paging a browse request, 20 entries per request, for the current SQL
  ''' server: in process when the agent's communication service is on this machine, otherwise
  ''' through that service, until the EndOfDirectory flag comes back, then a close request goes the
  ''' same way. A set database name is then validated again and the server-name error cleared.
  ''' Exceptions are reported and not rethrown, since this usually runs on a thread-pool thread; the
  ''' busy messages and the busy flag are reset in Finally.
  ''' </summary>
  Public Sub EnumerateSQLServerDbs(Optional ByVal state As Object = Nothing)
    'this is the entry point if calling from the threadpool with a state that we can ignore...
    If m_SQLEnumBusy Then Return        ' multiple threads in startsqlserverdbenum, first toggling value wins...
    m_SQLEnumBusy = True

    Dim EnterId As Integer = 0
    Try
      EnterId = cSPI.MELRADEXEnter(String.Concat(ModuleName, ".EnumerateSQLServerDbs"))
      ' Dispatcher.Invoke blocks until the UI thread has cleared the list, so no stale entries
      ' remain when new pages are added.
      If Thread.CurrentThread Is Application.Current.Dispatcher.Thread Then
        m_SqlDataBaseNames.Clear()
      Else
        Application.Current.Dispatcher.Invoke(DispatcherPriority.Normal, Sub() m_SqlDataBaseNames.Clear())
      End If
      ' Without a server name the database name is cleared through its setter, which raises
      ' notifications and runs validation.
      If String.IsNullOrEmpty(SqlServerName) Then         ' exit if no servername specified, user still needs to type the server name or change to an option where it is selected
        SqlDbName = ""
        Exit Sub
      End If
      ' Expects an entry in ServerSet for the current server id; its agent registers go into the
      ' request.
      Dim AgentItem As MELRADEXServerItem = ServerSet(ServerId)
      Dim BrowseRequest As BrowseRequest = New BrowseRequest With {.AgentReg1 = AgentItem.AgentReg1, .AgentReg2 = AgentItem.AgentReg2,
                                                                   .NumberToReturn = 20, .Flags = 0}
      ' SQL authentication adds the user and password and replaces Flags with UseSQLAuth.
      If m_SqlAuthorizationType = MELRADEXEnums.SQL_DBAuthenticationCodes.UseSQLAuthentication Then
        BrowseRequest.Flags = BrowseRequest.BrowseFlags.UseSQLAuth
        BrowseRequest.SQLReg1 = SqlUserName
        BrowseRequest.SQLReg2 = SqlPassword
      End If
      BrowseRequest.RequestType = BrowseRequest.RequestTypes.BrowseSqlServerDbs
      BrowseRequest.SQLServer = SqlServerName
      Dim CS As ComServiceItem = AgentItem.ComService
      Dim Sql As SPISql = Nothing
      ParentFolder.BusyTaskMessage = String.Format(SPI_Msg(6017), SqlServerName, CS.AccessName)
      ' Page counter shown in the progress message: the first page shows 1, the second 2.
      Dim ResultsCount As Integer = 1
      Do 'Filling the droplist happens so fast you think the cursor is not doing anything
        If CS.OnLocalMachine Then
          If Sql Is Nothing Then
            Sql = New SPISql(cSPI)
          End If
          Sql.EnumerateServerDbs(BrowseRequest)
        Else 'Already setup to enumerate from a remote service...
          Dim SPIEx As MELRADEXException = Nothing
          ' When the remote service cannot be reached the user is told and the enumeration ends;
          ' Finally still clears the busy state.
          If Not (CS.FileIOConnectToService(SPIEx)) Then
            g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(6018) & vbCrLf & "{1}", CS.AccessName, SPIEx))
            Exit Sub
          End If
          CS.FileIOBrowse(BrowseRequest)
        End If
        ' A browse error is recorded against SqlServerName and ends the enumeration.
        If BrowseRequest.ExceptionData IsNot Nothing Then
          Me.UpdatePropertyError("SqlServerName", BrowseRequest.ExceptionData.Message)
          Exit Sub
        Else
          ParentFolder.BusyProgressMessage = String.Format(SPI_Msg(6019), ResultsCount)
          ResultsCount += 1
          ' EnumeratedObjects is treated as an object array and cast element by element to
          ' MELRADEXSqlDatabase; each add is handed to the dispatcher when off the UI thread.
          For Each SqlDatabase As MELRADEXSqlDatabase In CType(BrowseRequest.EnumeratedObjects, Object()).Cast(Of MELRADEXSqlDatabase)()
            If Thread.CurrentThread Is Application.Current.Dispatcher.Thread Then
              m_SqlDataBaseNames.Add(SqlDatabase)
            Else
              Application.Current.Dispatcher.Invoke(DispatcherPriority.Normal, Sub() m_SqlDataBaseNames.Add(SqlDatabase))
            End If

          Next
        End If
        ' Later requests continue the same browse; the returned objects are cleared so this page's
        ' entries are not carried into the next one.
        BrowseRequest.RequestType = BrowseRequest.RequestTypes.ContinueBrowseSqlServerDbs
        BrowseRequest.EnumeratedObjects = Nothing
      Loop Until CBool(BrowseRequest.Flags And BrowseRequest.BrowseFlags.EndOfDirectory)

      ' The close request goes the same way as the pages: the local object only exists when the
      ' service is on this machine.
      BrowseRequest.RequestType = BrowseRequest.RequestTypes.CloseBrowseSqlServers
      If Sql IsNot Nothing Then
        Sql.EnumerateServerDbs(BrowseRequest)
      Else
        CS.FileIOBrowse(BrowseRequest)
      End If

      If Not String.IsNullOrEmpty(SqlDbName) Then
        Dim ValidateArgs As ValidateDbArgs = New ValidateDbArgs
        ValidateArgs.DbName = m_SqlDbName
        ' A source root passes False here, so a successful validation also flags the destination
        ' SQL root to rebuild its file map.
        ValidateArgs.CalledByDestination = Not IsSourcePath
        ValidateSqlDatabase(ValidateArgs)
      End If
      UpdatePropertyError("SqlServerName", "")
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex)
    Finally
      m_LastSQLDbRefresh = DateTime.UtcNow
      ParentFolder.BusyTaskMessage = ""
      ParentFolder.BusyProgressMessage = ""
      cSPI.MELRADEXExit(EnterId)
      m_SQLEnumBusy = False
    End Try
  End Sub

  ''' <summary>
  ''' Asks for one named database (the name goes in BrowseRequest.Path) through the same
  ''' local-or-remote route as EnumerateSQLServerDbs and stores the first returned object as
  ''' SelectedDatabase. A browse error becomes a SqlDbName error; exceptions are reported and not
  ''' rethrown. Finally raises SqlDbName so bindings read the error state again.
  ''' </summary>
  Public Sub ValidateSqlDatabase(ByVal ArgClass As ValidateDbArgs)
    Dim EnterId As Integer = 0
    Try
      EnterId = cSPI.MELRADEXEnter(String.Concat(ModuleName, ".ValidateSqlDatabase"))
      If ArgClass Is Nothing Then Exit Sub ' something is wrong, abort check, validate should happen on the next scan if necessary
      Dim DbName As String = ArgClass.DbName

      Dim CalledByDestination As Boolean = ArgClass.CalledByDestination
      Dim AgentItem As MELRADEXServerItem = ServerSet(ServerId)
      Dim BrowseRequest As BrowseRequest = New BrowseRequest With {.AgentReg1 = AgentItem.AgentReg1, .AgentReg2 = AgentItem.AgentReg2,
                                                                     .NumberToReturn = 20, .Flags = 0}
      If m_SqlAuthorizationType = MELRADEXEnums.SQL_DBAuthenticationCodes.UseSQLAuthentication Then
        BrowseRequest.Flags = BrowseRequest.BrowseFlags.UseSQLAuth
        BrowseRequest.SQLReg1 = SqlUserName
        BrowseRequest.SQLReg2 = SqlPassword
      End If
      BrowseRequest.RequestType = BrowseRequest.RequestTypes.BrowseSqlServerDbs
      BrowseRequest.SQLServer = SqlServerName
      BrowseRequest.Path = DbName
      Dim ComService As ComServiceItem = AgentItem.ComService
      Dim Sql As SPISql = Nothing
      ParentFolder.BusyTaskMessage = String.Format(SPI_Msg(6020), DbName, SqlServerName)
      If ComService.OnLocalMachine Then
        If Sql Is Nothing Then
          Sql = New SPISql(cSPI)
        End If
        Sql.EnumerateServerDbs(BrowseRequest)
      Else
        Dim SPIEx As MELRADEXException = Nothing
        If Not (ComService.FileIOConnectToService(SPIEx)) Then
          g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(6018) & vbCrLf & "{1}", ComService.AccessName, SPIEx))
          Exit Sub
        End If
        ComService.FileIOBrowse(BrowseRequest)
      End If
      If BrowseRequest.ExceptionData IsNot Nothing Then
        Me.UpdatePropertyError("SqlDbName", BrowseRequest.ExceptionData.Message)
        Exit Sub
      End If
      SelectedDatabase = CType(BrowseRequest.EnumeratedObjects, Object())(0)
      ' A source root validated on its own behalf flags the job's destination SQL root; calls made
      ' for the destination side skip this so BuildFileMap does not start itself again.
      If IsSourcePath AndAlso Not CalledByDestination Then
        Dim JobItem As DesktopJobItem = Nothing
        ' An ordinary source root reaches the job through its RootPathSet parent; a database file
        ' child sits one level deeper, under its SQL root.
        If IsSqlDatabaseFile = False Then
          JobItem = DirectCast(CType(ParentFolder, RootPathSet).ParentFolder, DesktopJobItem)
        Else
          'this must be an existing path in a child sql restore path, update the dest sql change count
          JobItem = DirectCast(CType(ParentFolder.ParentFolder, RootPathSet).ParentFolder, DesktopJobItem)
        End If
        JobItem.DestSQLRootPath.SqlSourceDbUpdated = True 'This will cause a scan and build the filemap, collections of source and destination roots, when the screen is done changing...
      End If
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex)
    Finally
      ParentFolder.BusyTaskMessage = ""
      ParentFolder.BusyProgressMessage = ""
      OnPropertyChanged("SqlDbName", True)
      cSPI.MELRADEXExit(EnterId)
    End Try
  End Sub

  ''' <summary>
  ''' Full validation for a save or a tab: the path must not be empty, the backup root is checked,
  ''' the SQL fields are checked for SQL roots that are not file children, and endpoint roots are
  ''' checked for duplicate or unknown machine names. Skipped while CancelUpdates runs.
  ''' RaiseHasErrors runs in Finally even after an exception.
  ''' </summary>
  Public Overrides Sub ValidateInput(ByVal TabType As UIPropertyTabs)
    Dim EnterId As Integer = 0
    Try
      EnterId = cSPI.MELRADEXEnter(String.Concat(ModuleName, ".ValidateInput"))
      If CancelingUpdates Then Exit Sub
      Me.ValidateProperty("ObjectName")
      ' The empty-path message depends on the kind: a general one, or one for the SQL source or
      ' the SQL destination.
      If String.IsNullOrEmpty(ObjectName) Then
        Dim ErrMsg As String = SPI_Msg(6021)
        If IsSqlProtectionObject Then
          If IsSourcePath Then
            ErrMsg = SPI_Msg(6022)
          Else
            ErrMsg = SPI_Msg(6023)
          End If
        End If
        Me.UpdatePropertyError("ObjectName", ErrMsg)
      Else
        Me.UpdatePropertyError("ObjectName", "")
      End If
      ValidateBackupRoot()
      If IsSqlProtectionObject AndAlso Not IsSqlDatabaseFile Then
        ValidateProperty("SqlServerName")
        ValidateProperty("SqlDbName")
        ValidateProperty("SqlUserName")
        ValidateProperty("SqlPassword")
        ValidateProperty("SqlAuthorizationType")
      End If
      If IsSyncEndpointObject Then
        Me.UpdatePropertyError("SyncEndpointMachineName", "")
        ValidateProperty("SyncEndpointMachineName")
        ' In wizard mode an endpoint root whose server id has no entry in ServerSet is reported
        ' under the machine name.
        If AsWizard AndAlso Not (m_ServerId = 0) AndAlso ServerSet(m_ServerId) Is Nothing Then
          UpdatePropertyError("SyncEndpointMachineName", String.Format(SPI_Msg(6409), m_SyncEndpointMachineName))
        End If
      End If
      ' Only a full validation (tab None, as ApplyUpdates calls it) runs this database check, and
      ' only for a monitored, non-backup root in a job that uses change journals.
      If TabType = UIPropertyTabs.None AndAlso Not IsBackupPath AndAlso EnableMonitoring AndAlso ParentJobItem.UseChangeJournals AndAlso m_RootPathsRow IsNot Nothing Then
        ' A path counts as a drive only when its second character is a colon: "D:\Data" passes,
        ' "\\srv\share" does not. For other paths an error is raised only if the job has a
        ' change-journal schedule.
        If Len(ObjectName) < 2 OrElse Not ObjectName.Substring(1, 1) = ":" Then  ' disallow monitoring on anything but drives... objectname starts with the drive letter... 
          Using DBContext As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
            If EntityHelper.ExecuteLinqQuery(Function() (
                                                From r As Schedule In DBContext.Schedules.AsNoTracking
                                                     Join d As JobDefinition In DBContext.JobDefinitions On r.ScheduleId Equals d.ScheduleId
                                                     Where d.RelationId = m_RootPathsRow.RelationId AndAlso r.ScheduleType = ScheduleTypes.ChangeJournal
                                                     Select True).FirstOrDefault, "UsedInMonitor") Then

              UpdatePropertyError("EnableMonitoring", String.Concat(String.Format("Root Path '{0}' cannot be monitored and cannot be used in a Monitor. ", ObjectName),
                                                                    "You can only monitor local drive letters. You can disable monitoring of the root path to ignore all change events on that root path. "))
            End If
          End Using
        End If
      End If
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex)
    Finally
      RaiseHasErrors()
      cSPI.MELRADEXExit(EnterId)
    End Try
  End Sub

  ''' <summary>
  ''' Rule for one property; some rules also change state, such as setting CreateRoot, clearing
  ''' child collections, deleting file children or starting a file-map build. Skipped while
  ''' cancelling; exceptions are reported and not rethrown.
  ''' </summary>
  Protected Overrides Sub ValidateProperty(ByVal PropName As String)
    Try
      If CancelingUpdates Then Exit Sub
      Select Case PropName
        Case "ObjectName"
          ' An endpoint path that is not the endpoint root and contains at least two percent
          ' signs, e.g. "D:\%NAME%\Data", gets the CreateRoot bit on the row and the property
          ' switched on.
          If Len(ObjectName) > 0 AndAlso IsSyncEndpointObject AndAlso Not IsSyncEndpointRoot AndAlso
             ObjectName Like "*%*%*" Then
            m_RootPathsRow.Flags = m_RootPathsRow.Flags Or RootPathFlagValues.CreateRoot
            Me.CreateRoot = True
          End If

        Case "SqlServerName"
          ' The server name is required on a source root only.
          If IsSourcePath AndAlso String.IsNullOrEmpty(SqlServerName) Then
            UpdatePropertyError(PropName, SPI_Msg(6024))
          End If
        Case "SqlDbName"
          ' The old error is cleared first. A database name without a server is an error; on a
          ' source root an empty name is an error, a name missing from the enumerated list is
          ' checked against the server, and a listed name flags the destination root to rebuild
          ' its map.
          UpdatePropertyError(PropName, "")
          If String.IsNullOrEmpty(m_SqlServerName) AndAlso Not String.IsNullOrEmpty(m_SqlDbName) Then
            UpdatePropertyError(PropName, SPI_Msg(6410))
          ElseIf IsSourcePath Then 'Check if we should enable the generate backup command editor
            If String.IsNullOrEmpty(SqlDbName) Then
              UpdatePropertyError(PropName, SPI_Msg(6025))
            Else
              'check if the name is on list of enumerated/validated sql databases for the SqlServerName
              Dim SqlDbExists As Boolean = False
              For Each SqlDb As MELRADEXSqlDatabase In m_SqlDataBaseNames
                If String.Compare(SqlDb.DBName, m_SqlDbName, True) = 0 Then
                  SqlDbExists = True
                  Exit For
                End If
              Next
              If SqlDbExists = False Then
                'validate Change Count for Sql DB
                Dim ValidateArgs As ValidateDbArgs = New ValidateDbArgs
                ValidateArgs.DbName = SqlDbName
                ValidateArgs.CalledByDestination = Not IsSourcePath
                ValidateSqlDatabase(ValidateArgs)
              Else
                ' The destination SQL root may not exist yet, e.g. while the job is being built;
                ' then there is nothing to flag.
                Dim JobItem As DesktopJobItem = CType(CType(ParentFolder, RootPathSet).ParentFolder, DesktopJobItem)
                If JobItem.DestSQLRootPath Is Nothing Then Exit Sub
                JobItem.DestSQLRootPath.SqlSourceDbUpdated = True 'This will cause a scan and build the filemap, collections of source and destination roots, when the screen is done changing...
                Exit Sub
              End If
            End If
          ElseIf String.IsNullOrEmpty(SqlDbName) Then 'Is Destination Path
            ' A destination with no database drops its restore mapping: maps and children are
            ' cleared, the mode becomes do-not-relocate through its setter, which runs its own
            ' rule, and every loaded file child is deleted.
            If Not m_RestoreFileMaps Is Nothing Then m_RestoreFileMaps.Clear()
            m_SourceDbFileRoots.Clear()
            m_DestDbFileRoots.Clear()
            Me.DoNotRelocateFiles = True
            If m_DatabaseFileRoots IsNot Nothing Then
              For Each kvp In m_DatabaseFileRoots
                kvp.Value.DeleteItem()
              Next
            End If
          End If
        Case "SqlUserName"
          If SqlAuthorizationType = MELRADEXEnums.SQL_DBAuthenticationCodes.UseSQLAuthentication Then
            ' Under SQL authentication both the stored text and its TranslateFrom result must be
            ' non-empty; under any other type the error is cleared.
            If String.IsNullOrEmpty(SqlUserName) OrElse String.IsNullOrEmpty(TranslateFrom(SqlUserName)) Then
              UpdatePropertyError(PropName, SPI_Msg(6026))
            End If
          Else
            UpdatePropertyError(PropName, "")
          End If
        Case "SqlPassword"
          If SqlAuthorizationType = MELRADEXEnums.SQL_DBAuthenticationCodes.UseSQLAuthentication Then
            ' Same rule as the user name, using TranslateFrom with the 2 argument.
            If String.IsNullOrEmpty(SqlPassword) OrElse String.IsNullOrEmpty(TranslateFrom(SqlPassword, 2)) Then
              UpdatePropertyError(PropName, SPI_Msg(6027))
            End If
          Else
            UpdatePropertyError(PropName, "")
          End If
        Case "SqlAuthorizationType"
          ' Only the two known authentication codes are valid; switching to Windows authentication
          ' also clears leftover user and password errors and raises those properties so the
          ' bindings drop them.
          If Not ((SqlAuthorizationType = MELRADEXEnums.SQL_DBAuthenticationCodes.UseSQLAuthentication) OrElse
                  (SqlAuthorizationType = MELRADEXEnums.SQL_DBAuthenticationCodes.UseWindowsAuthentication)
                 ) Then
            UpdatePropertyError(PropName, SPI_Msg(6028))
          Else
            UpdatePropertyError(PropName, "")
          End If
          If SqlAuthorizationType = MELRADEXEnums.SQL_DBAuthenticationCodes.UseWindowsAuthentication Then
            If m_PropertiesWithErrors.ContainsKey("SqlUserName") Then
              UpdatePropertyError("SqlUserName", "")
              OnPropertyChanged("SqlUserName", True)
            End If
            If m_PropertiesWithErrors.ContainsKey("SqlPassword") Then
              UpdatePropertyError("SqlPassword", "")
              OnPropertyChanged("SqlPassword", True)
            End If
          End If
        Case "RelocateToPassedPaths"
          ' Turning passed-paths on empties both child dictionaries and the common paths. If the
          ' saved mode was already passed paths, the saved children are reloaded, which also
          ' builds the map; otherwise, with no map, a build starts on a background task.
          If RelocateToPassedPaths Then
            If Not m_DestDbFileRoots Is Nothing Then m_DestDbFileRoots.Clear()
            If Not m_SourceDbFileRoots Is Nothing Then m_SourceDbFileRoots.Clear()
            CommonRelocatedDataPath = ""
            CommonRelocatedLogPath = ""
            If CBool(m_OriginalHash("RelocateToPassedPaths")) Then LoadSqlDbFiles()
            If m_RestoreFileMaps Is Nothing Then
              Task.Factory.StartNew(Sub()
                                      BuildFileMap(False, False)
                                    End Sub)
            End If
          End If
        Case "RelocateAllPaths"
          ' Turning all-paths on clears the map and both dictionaries and reloads the saved
          ' children only when the saved mode was already all paths; the common paths are kept
          ' because this mode uses them.
          If RelocateAllPaths Then
            If Not m_RestoreFileMaps Is Nothing Then m_RestoreFileMaps.Clear()
            If Not m_DestDbFileRoots Is Nothing Then m_DestDbFileRoots.Clear()
            If Not m_SourceDbFileRoots Is Nothing Then m_SourceDbFileRoots.Clear()
            If CBool(m_OriginalHash("RelocateAllPaths")) Then LoadSqlDbFiles()
          End If
        Case "DoNotRelocateFiles"
          ' Turning do-not-relocate on clears the map, both dictionaries and the common paths.
          If DoNotRelocateFiles Then
            If Not m_RestoreFileMaps Is Nothing Then m_RestoreFileMaps.Clear()
            If Not m_DestDbFileRoots Is Nothing Then m_DestDbFileRoots.Clear()
            If Not m_SourceDbFileRoots Is Nothing Then m_SourceDbFileRoots.Clear()
            CommonRelocatedDataPath = ""
            CommonRelocatedLogPath = ""
          End If
        Case "CommonRelocatedDataPath"
        Case "CommonRelocatedLogPath"
        Case "SourceDbFileItems" 'Should not have any validation rules at the moment...
        Case "SyncEndpointMachineName"
          UpdatePropertyError("SyncEndpointMachineName", "")
          For Each RPI As RootPathItem In CType(ParentFolder, RootPathSet).SyncEndpointRootPaths
            ' Endpoint machine names must be unique among the live endpoint roots of the same set;
            ' the comparison ignores case and skips this item.
            If Not RPI Is Me AndAlso Not RPI.IsDeleted AndAlso String.Compare(RPI.SyncEndpointMachineName, m_SyncEndpointMachineName, True) = 0 Then
              UpdatePropertyError(SPI_Msg(6029),
                                  String.Format(SPI_Msg(6030) &
                                                SPI_Msg(6031), m_SyncEndpointMachineName))
              Exit For
            End If
          Next
        Case "IsArchivePath"
          ' Paths starting with "ftp:" (any case) cannot be archive paths; monitoring is switched
          ' off in the field whenever this rule runs.
          If ObjectName.StartsWith("ftp:", StringComparison.CurrentCultureIgnoreCase) Then
            m_IsArchivePath = False
          End If
          m_EnableMonitoring = False
      End Select
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Discards edits by reading this root's row again, skipping rows flagged ForceDeleting, and
  ''' taking a new baseline with change events raised. If no such row exists, as for a never-saved
  ''' or force-deleted item, it stops after the base cancel. CancelingUpdates suppresses validation
  ''' throughout and is reset in Finally.
  ''' </summary>
  Public Overrides Sub CancelUpdates()
    Try
      cSPI.MELRADEXEnter(ModuleName & "." & Reflection.MethodBase.GetCurrentMethod.Name)
      CancelingUpdates = True
      PropertiesWithErrors.Clear()
      MyBase.CancelUpdates()
      Using DBContext As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
        Dim CurrentRootRow As RootPath = EntityHelper.ExecuteLinqQuery(Of RootPath)(Function() (From r As RootPath In DBContext.RootPaths.AsNoTracking
                                                                                                Where r.RootPathId = Me.RootPathId AndAlso
                                                                                                      (r.Flags And RootPathFlagValues.ForceDeleting) = 0
                                                                                                Select r).FirstOrDefault, "CurrentRootRow")
        If CurrentRootRow Is Nothing Then
          'Deleted object that was included in the collections of a job to be legally 
          'deleted so not available from the cache collections.
          'nothing needs to be done.
          Exit Sub
        End If
        m_RootPathsRow = CurrentRootRow
      End Using
      IsDeleted = False
      ' A never-saved backup root is simply dropped; a saved one cancels its own edits.
      If BackupRootPath IsNot Nothing Then
        If BackupRootPath.IsNewItem Then
          BackupRootPath = Nothing
        Else
          BackupRootPath.CancelUpdates()
        End If
      End If
      'Database restore files will not have backups configured.
      'Copy source files will always use live drives, or they may be irelevant if using change jounals to copy, 
      ' so check below, do not need to worry about BackupRootPath for a copy file root path...
      If Not IsSqlDatabaseFile AndAlso Not IsSourcePath Then
        ' Changed file children are cancelled first, then the map is cleared and the children
        ' reloaded from the database so added or removed children are undone.
        For Each RPI As RootPathItem In m_DatabaseFileRoots.Values
          If RPI.HasChanges Then RPI.CancelUpdates()
        Next
        If Not m_RestoreFileMaps Is Nothing Then m_RestoreFileMaps.Clear()
        LoadSqlDbFiles()
      End If
      SetOriginalValues(False, True)
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex)
    Finally
      CancelingUpdates = False
    End Try
  End Sub
#End Region
#Region "Methods Specific to SQL Databases"
  ''' <summary>
  ''' Rebuilds the three file-child dictionaries from a no-tracking snapshot of this job's rows that
  ''' carry SqlDbFile and not SqlRestoreRecoveryLeaveDbReadOnly; non-SQL items return at once. Each
  ''' child is built through the existing-row constructor with this item as parent; since their rows
  ''' carry SqlDbFile they load no children of their own. In passed-paths mode the map is built
  ''' afterwards unless the caller skips it.
  ''' </summary>
  Private Sub LoadSqlDbFiles(Optional SkipBuildingFileMap As Boolean = False)
    Dim EnterId As Integer = 0
    Try
      EnterId = cSPI.MELRADEXEnter(ModuleName & ".LoadSqlDbFiles")
      If Not IsSqlProtectionObject Then
        'called by this classes .ctor after cSyncDBAccess is declared and m_RootPathsRow is inherited...
        Exit Sub
      End If
      'build the object classes for property editing and bind to treeview
      m_DatabaseFileRoots.Clear()
      m_SourceDbFileRoots.Clear()
      m_DestDbFileRoots.Clear()
      Using DBContext As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
        Dim NewRootPath As RootPathItem
        'build a collection of SqlDbFiles and add child RootPaths
        'This returns a snapshot list of all the database related root paths
        Dim SQLRootRows As List(Of RootPath) = EntityHelper.ExecuteLinqQuery(Of List(Of RootPath))(Function() (
                                                                               From r As RootPath In DBContext.RootPaths.AsNoTracking
                                                                               Where r.RelationId = JobId AndAlso
                  (r.Flags And RootPathFlagValues.SqlRestoreRecoveryLeaveDbReadOnly) = 0 AndAlso
                  (r.Flags And RootPathFlagValues.SqlDbFile) <> 0
                                                                               Select r).ToList(), "SQLRootRows")
        ' The source flag passed to each child is the inverse of SqlDbFileSource, the same test
        ' used below to pick its dictionary.
        For Each Row As RootPath In SQLRootRows
          'This next block will call itself within the repath restore dialog when working with mapping...
          NewRootPath = New RootPathItem(Row, ParentDesktopFolder, Me, IsSqlProtectionObject, (Row.Flags And RootPathFlagValues.SqlDbFileSource) = 0)
          m_DatabaseFileRoots.Add(NewRootPath.m_RootPathId, NewRootPath)
          If ((Row.Flags And RootPathFlagValues.SqlDbFileSource) = 0) Then
            m_SourceDbFileRoots.Add(NewRootPath.m_RootPathId, NewRootPath)
          Else
            m_DestDbFileRoots.Add(NewRootPath.m_RootPathId, NewRootPath)
          End If
        Next
        If RelocateToPassedPaths AndAlso Not SkipBuildingFileMap Then
          BuildFileMap(False, False)
        End If
      End Using

    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex)
      Throw
    Finally
      cSPI.MELRADEXExit(EnterId)
    End Try
  End Sub

  ''' <summary>
  ''' Reconciles one side's children with a database's file list by logical name. An unknown name
  ''' gets a new child with a fresh id, a known name gets its path updated when it differs (ignoring
  ''' case), and children whose names no longer appear are deleted and dropped. Example: files Data1
  ''' and Log1 against children Data1 and Old gives a new Log1, Data1 kept, Old deleted. Nothing
  ''' happens for a Nothing database; exceptions are reported and not rethrown.
  ''' </summary>
  Public Sub UpdateDbFileRoots(ForSource As Boolean, UpdatedDatabase As MELRADEXSqlDatabase)
    Dim EnterId As Integer = 0
    Try
      EnterId = cSPI.MELRADEXEnter(ModuleName & ".UpdateDbFileRoots")
      Dim FileNames As List(Of String) = New List(Of String)
      If UpdatedDatabase Is Nothing Then Exit Sub

      For Each SqlFile As SqlFileItem In UpdatedDatabase.FileList
        Dim MappedRoot As RootPathItem = Nothing
        If ForSource Then
          MappedRoot = (From fn In m_SourceDbFileRoots.Values Where fn.SqlDbFileLogicalName = SqlFile.LogicalName).FirstOrDefault
        Else ' ForDest
          MappedRoot = (From fn In m_DestDbFileRoots.Values Where fn.SqlDbFileLogicalName = SqlFile.LogicalName).FirstOrDefault
        End If
        'Add a rootpath for each new file
        If MappedRoot Is Nothing Then
          ' The new id is written onto the database's own file item before the child is built from
          ' it.
          SqlFile.RootPathId = Guid.NewGuid
          Dim NewRoot As RootPathItem = New RootPathItem(SqlFile, RelocateAllPaths, ForSource, SqlFile.IsLogFile, SqlServerName, SqlDbName, JobId, Me, ServerId)
          If ForSource Then
            m_SourceDbFileRoots.Add(NewRoot.RootPathId, NewRoot)
          Else
            m_DestDbFileRoots.Add(NewRoot.RootPathId, NewRoot)
          End If
          FileNames.Add(SqlFile.LogicalName)
        Else
          If Not String.Compare(SqlFile.FileName, MappedRoot.ObjectName, True) = 0 Then
            MappedRoot.ObjectName = SqlFile.FileName
            FileNames.Add(SqlFile.LogicalName)
          Else 'File already exists.
            FileNames.Add(SqlFile.LogicalName)
          End If
        End If
      Next

      If ForSource Then
        '  See if this file still exists and add/remove RootPath As required...
        Dim DeleteRoute As List(Of Guid) = New List(Of Guid)
        ' Ids are collected first and removed after the loop, because removing from a Dictionary
        ' while enumerating its Values throws.
        For Each MappedRoot As RootPathItem In m_SourceDbFileRoots.Values
          If Not FileNames.Contains(MappedRoot.SqlDbFileLogicalName) Then
            DeleteRoute.Add(MappedRoot.RootPathId)
            MappedRoot.DeleteItem()
          End If
        Next
        For Each Root In DeleteRoute
          m_SourceDbFileRoots.Remove(Root)
        Next
      Else
        Dim DeleteRoute As List(Of Guid) = New List(Of Guid)
        For Each MappedRoot As RootPathItem In m_DestDbFileRoots.Values
          If Not FileNames.Contains(MappedRoot.SqlDbFileLogicalName) Then
            DeleteRoute.Add(MappedRoot.RootPathId)
            MappedRoot.DeleteItem()
          End If
        Next
        For Each Root In DeleteRoute
          m_DestDbFileRoots.Remove(Root)
        Next
      End If
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex)
    Finally
      cSPI.MELRADEXExit(EnterId)
    End Try
  End Sub

  ''' <summary>
  ''' True when any source or destination file child reports changes; an exception is reported and
  ''' leaves the result as set so far.
  ''' </summary>
  Private Function DbFileRootsHasChanges() As Boolean
    DbFileRootsHasChanges = False
    Try
      If m_DestDbFileRoots IsNot Nothing Then
        For Each RootPath As RootPathItem In m_DestDbFileRoots.Values
          If RootPath.HasChanges Then
            DbFileRootsHasChanges = True
            Exit For
          End If
        Next
      End If
      If m_SourceDbFileRoots IsNot Nothing Then
        For Each RootPath As RootPathItem In m_SourceDbFileRoots.Values
          If RootPath.HasChanges Then
            DbFileRootsHasChanges = True
            Exit For
          End If
        Next
      End If
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex)
    End Try
  End Function

  ''' <summary>
  ''' Pairs each source file child with the destination child of the same logical name in
  ''' SQLRestoreFileMap entries, and creates an empty-path destination child for any source file
  ''' without one. Only destination roots in passed-paths mode build a map. The map is keyed by
  ''' logical name ignoring case, so two source files whose names differ only in case make Add
  ''' throw, which ends the build in the Catch without a new map.
  ''' </summary>
  Private Sub BuildFileMap(ByVal SourceDbUpdated As Boolean, ByVal BuildingFromProperty As Boolean)
    Dim EnterId As Integer = 0
    Try
      EnterId = cSPI.MELRADEXEnter(ModuleName & ".BuildFileMap")
      If Not RelocateToPassedPaths OrElse IsSourcePath Then Exit Sub
      Dim FileMap As New Dictionary(Of String, SQLRestoreFileMap)(256, StringComparer.OrdinalIgnoreCase)
      Dim SourceRootPath As RootPathItem = CType(CType(ParentFolder, RootPathSet).ParentFolder, DesktopJobItem).SourceSQLRootPath
      ' The source side is refreshed when it has no children or when SourceDbUpdated is set; in
      ' the first case the source database is validated here first, with CalledByDestination True
      ' so that validation does not flag this root again.
      If (m_SourceDbFileRoots.Count = 0) OrElse SourceDbUpdated Then
        If Not SourceDbUpdated Then
          ParentFolder.BusyTaskMessage = String.Format(SPI_Msg(6032), SourceRootPath.SqlDbName, SourceRootPath.SqlServerName)
          Dim ArgClass As New ValidateDbArgs With {.DbName = SourceRootPath.SqlDbName, .CalledByDestination = True}
          SourceRootPath.ValidateSqlDatabase(ArgClass)
        End If
        UpdateDbFileRoots(True, SourceRootPath.SelectedDatabase)
      End If
      ' The destination side is filled from its own database only when it has no children and has
      ' not been validated yet.
      If (m_DestDbFileRoots.Count = 0) AndAlso (m_SelectedDatabase Is Nothing) Then
        ParentFolder.BusyTaskMessage = String.Format(SPI_Msg(6032), SqlDbName, SqlServerName)
        Dim ArgClass As New ValidateDbArgs With {.DbName = SqlDbName, .CalledByDestination = True}
        ValidateSqlDatabase(ArgClass)
        UpdateDbFileRoots(False, SelectedDatabase)
      End If
      ParentFolder.BusyTaskMessage = SPI_Msg(6033)
      For Each RootPath As RootPathItem In m_SourceDbFileRoots.Values
        If Not RootPath.IsDeleted Then
          Dim SqlFileMap As SQLRestoreFileMap = New SQLRestoreFileMap
          SqlFileMap.SourceRootPath = RootPath
          FileMap.Add(RootPath.SqlDbFileLogicalName, SqlFileMap)
          ' Each destination child is attached to an entry already present under its name; entries
          ' for later source files are matched on their own pass.
          For Each DestRoot In m_DestDbFileRoots.Values
            Dim ExistingFileMap As SQLRestoreFileMap = Nothing
            If FileMap.TryGetValue(DestRoot.SqlDbFileLogicalName, ExistingFileMap) Then
              ExistingFileMap.DestRootPath = DestRoot
              ExistingFileMap.ParentFolder = ParentFolder
            End If
          Next
        End If
      Next
      For Each RestoreMap As SQLRestoreFileMap In FileMap.Values
        ' A source file without a destination gets a new destination child. Example: source Data1
        ' and Log1 against destination Data1 gives Log1 a new child with an empty file name, the
        ' source's log flag and group name, for the user to fill in.
        If RestoreMap.DestRootPath Is Nothing Then ' Then we have a new restore file
          Dim NewSqlFileItem = New SqlFileItem
          NewSqlFileItem.LogicalName = RestoreMap.LogicalFileName
          NewSqlFileItem.IsLogFile = RestoreMap.SourceRootPath.IsSqlDbLogFile
          NewSqlFileItem.FileName = ""
          NewSqlFileItem.GroupName = RestoreMap.SourceRootPath.SqlRestoreFileGroupName
          If NewSqlFileItem.GroupName Is Nothing Then NewSqlFileItem.GroupName = ""
          NewSqlFileItem.RootPathId = Guid.NewGuid()
          ' False for MappingForAllFiles gives the new child passed-paths mode, matching this
          ' root.
          Dim NewRootPath = New RootPathItem(NewSqlFileItem, False, IsSourcePath, NewSqlFileItem.IsLogFile, SqlServerName, SqlDbName, JobId, Me, ServerId)
          m_DestDbFileRoots.Add(NewRootPath.RootPathId, NewRootPath)
          RestoreMap.DestRootPath = NewRootPath
        End If
      Next
      ' A new collection replaces the old one; the change is raised unless the build came from the
      ' RestoreFileMaps getter.
      m_RestoreFileMaps = New ObservableCollection(Of SQLRestoreFileMap)(FileMap.Values)
      If Not BuildingFromProperty Then OnPropertyChanged("RestoreFileMaps", True)
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex)
    Finally
      ParentFolder.BusyTaskMessage = ""
      cSPI.MELRADEXExit(EnterId)
    End Try
  End Sub

  Public Sub EditRootOptions()
    Dim EnterId As Integer = 0
    Try
      EnterId = cSPI.MELRADEXEnter(ModuleName & ".EditRootOptions")
      ' Modal dialog bound to this item, so the options window edits these properties directly;
      ' its result is not acted on here.
      Dim EditPathOptionsForm As New SyncEndpointRootOptionsWindow With {.Owner = Application.Current.MainWindow,
                                                     .DataContext = Me}
      EditPathOptionsForm.RootPathOptions.CurrentPath = ObjectName.Trim
      Dim DialogResult As Nullable(Of Boolean) = EditPathOptionsForm.ShowDialog()
      If Not DialogResult Then Exit Try 'Nothing changed.
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex)
    Finally
      cSPI.MELRADEXExit(EnterId)
    End Try
  End Sub

  Friend Sub ValidateRootPathName()
    ' Lets other types in the assembly run the path rule, which may switch on CreateRoot for
    ' endpoint paths.
    Me.ValidateProperty("ObjectName")
  End Sub
#End Region
#Region "Backup Path"
  ''' <summary>
  ''' Uses the existing backup root, or a new unsaved one on this root's agent, and lets the user
  ''' pick a folder for it. Cancelling the dialog changes nothing. An empty folder drops a new
  ''' backup root or deletes a saved one; a non-empty folder attaches a new root and validates it.
  ''' ApplyUpdates later saves it and writes its id into this row.
  ''' </summary>
  Public Sub AddOrEditBackupRoot()
    Dim EnterId As Integer = 0
    Try
      EnterId = cSPI.MELRADEXEnter(ModuleName & ".AddOrEditBackupRoot")
      Dim RPI As RootPathItem = BackupRootPath
      If RPI Is Nothing Then
        RPI = New RootPathItem(m_AgentId, Guid.NewGuid, True, m_JobId)
      End If
      Dim BrowseFolder As BrowseFolderForm = New BrowseFolderForm With {.Owner = Application.Current.MainWindow}
      Dim Result As Boolean = BrowseFolder.GetFolder(RPI, False)
      If Not Result Then Exit Sub
      If String.IsNullOrEmpty(RPI.ObjectName) Then
        If BackupRootPath Is Nothing Then Exit Try

        If BackupRootPath.IsNewItem Then
          BackupRootPath = Nothing
          ValidateBackupRoot()
          Exit Sub
        Else
          BackupRootPath.DeleteItem()
        End If
      Else
        If BackupRootPath Is Nothing Then BackupRootPath = RPI
        ValidateBackupRoot()
      End If
      OnPropertyChanged("BackupRootPath", True)
      RaiseHasChanges()
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex)
    Finally
      cSPI.MELRADEXExit(EnterId)
    End Try
  End Sub

  ''' <summary>
  ''' Checks only a live backup root with a path and pending changes. It must be on the same drive
  ''' or share as this root, must not lie inside this root, and must not match the path of another
  ''' root on the same server. Errors go under the "BackupPath" key; Finally raises the change and
  ''' error notifications even when a check fails.
  ''' </summary>
  Private Sub ValidateBackupRoot()
    Try
      UpdatePropertyError("BackupPath", "")
      If BackupRootPath Is Nothing OrElse BackupRootPath.IsDeleted OrElse String.IsNullOrEmpty(BackupRootPath.ObjectName) OrElse BackupRootPath.HasChanges = False Then
        Exit Sub
      End If
      Dim BackupPath As VelvaTec.MELRADEXPathInfo = New VelvaTec.MELRADEXPathInfo(BackupRootPath.ObjectName)
      Dim SourcePath As VelvaTec.MELRADEXPathInfo = New VelvaTec.MELRADEXPathInfo(m_ObjectName)
      If Not String.Compare(BackupPath.DriveOrShare(), SourcePath.DriveOrShare(), StringComparison.CurrentCultureIgnoreCase) = 0 Then
        UpdatePropertyError("BackupPath", SPI_Msg(6639))
        Exit Sub
      End If
      ' A trailing backslash is added to both paths before the prefix test, so source "D:\Data"
      ' rejects "D:\Data\Bk" but accepts "D:\Data2".
      If cSPI.MELRADEX_BackslashAtEnd(BackupRootPath.ObjectName, "\").StartsWith(cSPI.MELRADEX_BackslashAtEnd(m_ObjectName, "\"), StringComparison.CurrentCultureIgnoreCase) Then
        UpdatePropertyError("BackupPath", String.Format(SPI_Msg(6640), SourcePath.FullPath))
        Exit Sub
      End If

      Using DBContext As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
        ' Candidate rows on the backup root's server are read without tracking; the loop then
        ' rejects the backup path when any of them has the same path, compared after upper-casing.
        Dim RootRows As List(Of RootPath) = EntityHelper.ExecuteLinqQuery(Of List(Of RootPath))(Function() (
                                                                               From r As RootPath In DBContext.RootPaths.AsNoTracking
                                                                               Where r.ServerId = BackupRootPath.ServerId AndAlso
                                                                                     (r.Flags And RootPathFlagValues.SqlRestoreRecoveryLeaveDbReadOnly) = 0 AndAlso
                                                                                     Not (r.RelationId = m_ParentRootSet.JobId AndAlso Not (r.Flags And RootPathFlagValues.SqlRestoreRecoveryLeaveDbReadOnly) = 0) AndAlso
                                                                                     (r.BackupRootPathId <> BackupRootPath.RootPathId OrElse Not r.IsBackupRoot) AndAlso
                                                                                     (r.Flags And RootPathFlagValues.SqlRestoreRecoveryLeaveDbReadOnly) = 0
                                                                               Select r).ToList, "RootRows")
        For Each RP As RootPath In RootRows
          If RP.ServerId = BackupRootPath.ServerId AndAlso
             BackupPath.FullPath.ToUpperInvariant = RP.Path.ToUpperInvariant Then
            UpdatePropertyError("BackupPath", "The backup path is already in use.")
            Exit Sub
          End If
        Next
      End Using
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex)
    Finally
      OnPropertyChanged("BackupRootPath", True)
      RaisePropChngOnChangedPropertyErrors()
    End Try
  End Sub

  ''' <summary>
  ''' Moves the next thinning date of this job's folder rows using the new retention in the field
  ''' and the old one still in the row. New 0 sets every date to DBDateSafeMax; old 0 and new 30
  ''' sets now plus 30 days; old 30 and new 45 sets now plus 15 days; old 30 and new 10 sets now
  ''' minus 20 days. It runs at once in its own context, outside the save it is called from, and
  ''' rethrows failures.
  ''' </summary>
  Private Sub UpdateBackupThinDates()
    Dim EnterId As Integer = 0
    Try
      EnterId = cSPI.MELRADEXEnter(ModuleName & ".UpdateBackupThinDates")
      Using DBContext As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
        If m_BackupRetention = 0 Then
          cSyncDBAccess.ExecuteSqlCommand(DBContext, "Update FileActions Set NextBackupThin=@P0 Where RelationId=@P1 and NextBackupThin <> @P0 and IsFolder=1 ", MELRADEXBase.DBDateSafeMax, m_RootPathsRow.RelationId)
        ElseIf m_RootPathsRow.BackupRetention = 0 Then
          cSyncDBAccess.ExecuteSqlCommand(DBContext, "Update FileActions Set NextBackupThin=DateAdd(Day,@P0,GETUTCDATE()) Where RelationId=@P1 and IsFolder=1 ", BackupRetention, m_RootPathsRow.RelationId)
        Else
          Dim NewThinDate As Integer = m_BackupRetention - m_RootPathsRow.BackupRetention
          cSyncDBAccess.ExecuteSqlCommand(DBContext, "Update FileActions Set NextBackupThin=DateAdd(Day,@P0,GETUTCDATE()) Where RelationId=@P1 and IsFolder=1 ", NewThinDate, m_RootPathsRow.RelationId)
        End If
      End Using
    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.MELRADEXExit(EnterId)
    End Try
  End Sub

#End Region
#Region "Private Classes and Methods"
  ''' <summary>
  ''' Maps the SQL instance name to a server entry by the part before the backslash
  ''' ("HOST\SQLEXPRESS" gives "HOST"), creating and saving a new server entry when none exists. If
  ''' that server differs from the current one, the path is cleared; server and agent then both
  ''' point at it and the database name is cleared through the setters, so their own rules run.
  ''' Outside the wizard the user is told to check the database and path. Skipped while cancelling;
  ''' exceptions are reported and not rethrown.
  ''' </summary>
  Private Sub ProcessSqlServerNameChange()
    Dim EnterId As Integer = 0
    Try
      EnterId = cSPI.MELRADEXEnter(ModuleName & "." & Reflection.MethodBase.GetCurrentMethod.Name)
      If CancelingUpdates Then Exit Sub
      Dim ServerName As String = m_SqlServerName
      Dim SlashPosn As Integer = ServerName.IndexOf("\"c)
      If Not (SlashPosn = -1) Then
        ServerName = ServerName.Substring(0, SlashPosn)
      End If
      Dim NewServerItem As MELRADEXServerItem = ServerSet.FindServerByName(ServerName.ToUpperInvariant)
      If NewServerItem Is Nothing Then
        Dim DBServersRow As Server = ServerSet.CreateNewServersRow(ServerName, SureSyncEnums.ServersFlags.NoFlagsSet)
        NewServerItem = ServerSet.CreateServerItem(DBServersRow, False)
        ServerSet.UpdateDatabase()
      End If
      If Not (NewServerItem.ServerId = ServerId) Then
        ObjectName = ""
      End If
      ServerId = NewServerItem.ServerId
      AgentId = NewServerItem.ServerId
      SqlDbName = ""
      If Not m_AsWizard Then
        g_WPFThemes.DisplayAlert("The source SQL server instance has changed. " &
                                 "Please check your selected database and staging path. ")
      End If
      Exit Sub
    Catch ex As Exception
      SPI_AssertErrAttach(ex)
    Finally
      cSPI.MELRADEXExit(EnterId)
    End Try
  End Sub

#End Region

End Class
End Namespace
