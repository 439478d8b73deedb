' Drives a wizard that collects a SQL Server, a database, backup files and restore options, then
' sends one restore request to the server's agent and reports its progress. Setting SqlServerName
' or StagingPath queues a thread-pool browse that pages results into SqlServerDbs or
' SqlBackupFiles, changing those bound collections only on the WPF dispatcher thread. RunWizard
' walks the tab list built in the constructor and validates each tab through ValidateInput and
' ValidateProperty before it moves on. RestoreDatabase builds a FileTaskRequest with the database
' in path 0 and one path per entry of FilesToRestore. It also keeps a cloned cancel request for
' CancelRestoreDatabase and lets a one-shot timer refresh the progress properties until the
' blocking call returns.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Threading
Imports System.Threading.Thread
Imports System.Windows
Imports SPIComServiceSetLib
Imports LandaRia
Imports LandaRia.MELRADEXException
Imports SPIStdBaseWLib.MachineName
Imports LandaRia.MELRADEXBase
Imports ElvaVo.MELRADEXEnums
Imports ZendaTec
Imports SyncSQLDBLib
Imports SPISqlLib
Imports System.Data.Entity
Imports System.Security.Cryptography
Imports System.Reflection
Imports System.IO
Imports System.Timers
Imports ElvaVo
Imports System.Windows.Threading
Imports SPILicenseLib

Namespace SyncDesktop
''' <summary>
''' SQL item that represents the restore of a single SQL database from backup files.
''' </summary>
Public Class SQLRestoreItem
	Inherits TreeObjectItem

	''' <summary>
	''' Prefix of every trace entry name passed to MELRADEXEnter in this class.
	''' </summary>
	Private Const ModuleName As String = "SQLRestoreItem"

#Region "Constructors and Private items"

#Region "To be replaced by UI property controls"
	''' <summary>
	''' Backup folder browsed on the server. ValidateProperty clears it whenever
	''' ShouldRecoverDatabase is on, and RestoreDatabase uses it as the root of every backup-file
	''' action path.
	''' </summary>
	Private m_StagingPath As String = ""
	''' <summary>
	''' Key into ServerSet for the browses and the restore. It starts at 0, and SetOriginalValues
	''' replaces it with the local server's id when a local server is known.
	''' </summary>
	Private m_ServerId As Integer = 0
	Private m_AgentId As Integer = 0

	''' <summary>
	''' Held trimmed and upper-cased by the SqlServerName setter. Both browse methods stop early
	''' while it is empty.
	''' </summary>
	Private m_SqlServerName As String = ""
	Private m_SqlDbName As String = ""
	Private m_SqlUserName As String = ""
	Private m_SqlPassword As String = ""
	''' <summary>
	''' Defaults to PassThrough, so the user name and password are neither validated nor sent until
	''' TryNamedAuthentication is chosen.
	''' </summary>
	Private m_SqlAuthorizationType As SQL_DBAuthenticationCodes = SQL_DBAuthenticationCodes.PassThrough
	''' <summary>
	''' Filled page by page by EnumerateSQLServerDbs and cleared at the start of each enumeration.
	''' Both the clear and each add run on the dispatcher thread because the collection is bound to
	''' the UI.
	''' </summary>
	Private m_SqlServerDbs As New ObservableCollection(Of MELRADEXSqlDatabase)
	Private m_SQLBackupType As SQL_BackupTypes = Nothing
	Private m_VerifySqlBackupBeforeRestore As Boolean = False
	''' <summary>
	''' Defaults to NoRecovery. Only the Recovery value adds InvokeSqlRecovery to the database path
	''' in RestoreDatabase.
	''' </summary>
	Private m_RestoreRecoveryState As SQL_RecoveryStates = SQL_RecoveryStates.NoRecovery
	''' <summary>
	''' Everything EnumerateStagingPath found under StagingPath for the current server.
	''' </summary>
	Private m_SqlBackupFiles As New ObservableCollection(Of MELRADEXSqlBackupFile)
	''' <summary>
	''' Files that are actually restored. RestoreDatabase turns entry n into action path n + 1, in
	''' collection order, and BuildFileMap reads their FileItems to build the relocation map.
	''' </summary>
	Private m_FilesToRestore As New ObservableCollection(Of MELRADEXSqlBackupFile)
#End Region

	''' <summary>
	''' One-shot progress poller created for each restore. Its Elapsed handler re-arms it after
	''' every poll, so ticks never overlap.
	''' </summary>
	Private WithEvents m_ProgressTimer As System.Timers.Timer
	''' <summary>
	''' Guards the check-and-use of m_ProgressTimer between the Elapsed handler, which re-enables
	''' it, and RestoreDatabase's Finally, which stops it and sets it to Nothing.
	''' </summary>
	Private ReadOnly m_ProgressTimerLock As New Object
	''' <summary>
	''' Server the running restore was sent to. The progress handler and CancelRestoreDatabase both
	''' talk to its ComService while the request is in flight.
	''' </summary>
	Private m_RestoreServerItem As QuaroTo.MELRADEXServerItem = Nothing

	''' <summary>
	''' Allow an abort
	''' </summary>
	Private m_CancelRestore As Boolean = False

	''' <summary>
	''' m_Action through m_SourceFolder back the progress properties. The Elapsed handler sets them,
	''' and RestoreDatabase resets them to empty or zero before each run.
	''' </summary>
	Private m_Action As String = ""

	Private m_PercentComplete As Single = 0
	Private m_Duration As String = ""
	Private m_FileName As String = ""
	Private m_SourceFolder As String = ""

	''' <summary>
	''' Sets the item type and permissions and takes the local server id. It then builds the five
	''' wizard tabs in display order, adds this same object to RestoreProgress so a progress view
	''' can bind to it, and starts in wizard mode.
	''' </summary>
	Public Sub New()
		MyBase.New()

		Dim TraceToken As Integer
		Try
			'Goes first in routine
			TraceToken = cSPI.MELRADEXEnter(ModuleName & "." & MethodBase.GetCurrentMethod.Name, EnterExitTraceLevels.Top)

			FolderType = TreeObjectType.SqlRestore
			IsSqlProtectionObject = True
			Permissions = PermissionGrantedFlags.fRootPathModify Or PermissionGrantedFlags.fJobScheduling Or PermissionGrantedFlags.fAdvancedOptions Or PermissionGrantedFlags.fJobCommands Or PermissionGrantedFlags.fEncryptDecompressFiles Or PermissionGrantedFlags.fImslCopyFiles Or PermissionGrantedFlags.fIsOperationalCommand

			SetOriginalValues(False, False)

			SetUIProperties()
			' The constructor makes this item the collection's single entry, so a list-style
			' progress view shows just this restore.
			m_RestoreProgress.Add(Me)
			m_AsWizard = True

		Catch ex As Exception
			' Construction errors are reported but not rethrown, so the object is still handed
			' back to the caller.
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")

		Finally
			cSPI.MELRADEXExit(TraceToken)
		End Try

	End Sub

#End Region

	Private m_RestoreProgress As New ObservableCollection(Of SQLRestoreItem)
	Public ReadOnly Property RestoreProgress As ObservableCollection(Of SQLRestoreItem)
		Get
			Return m_RestoreProgress
		End Get
	End Property

	Public ReadOnly Property FilesToRestore As ObservableCollection(Of MELRADEXSqlBackupFile)
		Get
			Return m_FilesToRestore
		End Get
	End Property

	''' <summary>Should the Database be recovered.</summary>
	Public Property ShouldRecoverDatabase As Boolean
		Get
			Return m_ShouldRecoverDatabase
		End Get
		Set(value As Boolean)
			' Turning recovery on switches SqlWillRestore off. Re-validating StagingPath then
			' clears the staging path, both file collections and their errors. Turning it off
			' again makes an empty StagingPath an error on the next validation.
			If Not value = m_ShouldRecoverDatabase Then
				m_ShouldRecoverDatabase = value
				SqlWillRestore = Not m_ShouldRecoverDatabase
				Me.ValidateProperty(NameOf(StagingPath))
				Me.OnPropertyChanged(NameOf(ShouldRecoverDatabase), True, False)
				Me.OnPropertyChanged(NameOf(SqlWillRestore), True, False)
			End If
		End Set
	End Property
	Private m_ShouldRecoverDatabase As Boolean = False

	''' <summary>Should SQL restore the database.</summary>
	Public Property SqlWillRestore As Boolean = True

	Private m_SelectedDataBase As MELRADEXSqlDatabase = Nothing
	''' <summary>Database selected by user, from list of SPISqlDatabase from selected server.</summary>
	Public Property SelectedDatabase As MELRADEXSqlDatabase
		Get
			Return m_SelectedDataBase
		End Get
		Set(value As MELRADEXSqlDatabase)
			' There is no equality check, so bindings are notified even when the same database is
			' set again.
			m_SelectedDataBase = value
			Me.OnPropertyChanged(NameOf(SelectedDatabase), True, False)
		End Set
	End Property

	''' <summary>Maps files from backup to existing or new files on server.</summary>
	Private m_RestoreFileMaps As ObservableCollection(Of SQLRestoreFileMap) = New ObservableCollection(Of SQLRestoreFileMap)
	''' <summary>
	''' The setter swaps the collection without raising a change. BuildFileMap instead replaces the
	''' field and raises RestoreFileMaps itself.
	''' </summary>
	Public Property RestoreFileMaps As ObservableCollection(Of SQLRestoreFileMap)
		Get
			Return m_RestoreFileMaps
		End Get
		Set(value As ObservableCollection(Of SQLRestoreFileMap))
			m_RestoreFileMaps = value
		End Set
	End Property

#Region "UI Properties"
	Public Property SqlServerName As String
		Get
			Return m_SqlServerName
		End Get
		Set(value As String)

			' The comparison ignores case, so retyping the stored SQL01 as "sql01 " neither stores
			' the value again nor starts a new browse. A real change is stored upper-cased.
			If Not String.Compare(m_SqlServerName, value.Trim, True) = 0 Then
				m_SqlServerName = value.Trim.ToUpperInvariant
				Me.ValidateProperty("SqlServerName")

				' The database list is refreshed only for a name that passed validation. The
				' browse runs on a pool thread and reports through the busy messages.
				If Not HasErrors Then
					'If not empty and name is diff then it's changed.
					ThreadPool.QueueUserWorkItem(AddressOf EnumerateSQLServerDbs)
				End If

				Me.OnPropertyChanged("SqlServerName", True, False)
			End If

		End Set
	End Property

	''' <summary>Collection of database names found on SQL server (once validated).</summary>
	Public ReadOnly Property SqlServerDbs As ObservableCollection(Of MELRADEXSqlDatabase)
		Get
			Return m_SqlServerDbs
		End Get
	End Property
	Public ReadOnly Property SqlBackupFiles As ObservableCollection(Of MELRADEXSqlBackupFile)
		Get
			Return m_SqlBackupFiles
		End Get
	End Property

	Public Property SqlDbName As String
		Get
			Return m_SqlDbName
		End Get
		Set(value As String)
			' Compared ignoring case like the server name, but the value keeps the case the user
			' typed. For example, changing "Sales" to " sales " is ignored.
			If Not String.Compare(value.Trim, m_SqlDbName, True) = 0 Then
				m_SqlDbName = value.Trim
				Me.ValidateProperty("SqlDbName")

				Me.OnPropertyChanged("SqlDbName", True, False)
			End If
		End Set
	End Property

	Public Property SqlUserName As String
		Get
			Return m_SqlUserName
		End Get
		Set(value As String)
			' The value is trimmed before the exact comparison, so a change of case alone does
			' count as an edit.
			value = Trim(value)
			If Not value = m_SqlUserName Then
				m_SqlUserName = value
				Me.ValidateProperty("SqlUserName")

				Me.OnPropertyChanged("SqlUserName", True, False)
			End If
		End Set
	End Property

	Public Property SqlPassword As String
		Get
			Return m_SqlPassword
		End Get
		Set(value As String)
			' Surrounding blanks are dropped, so a stored password never begins or ends with a
			' space.
			value = Trim(value)
			If Not m_SqlPassword = value Then
				m_SqlPassword = value
				Me.ValidateProperty("SqlPassword")

				Me.OnPropertyChanged("SqlPassword", True, False)
			End If
		End Set
	End Property

	Public Property SqlAuthorizationType As SQL_DBAuthenticationCodes
		Get
			Return m_SqlAuthorizationType
		End Get
		Set(value As SQL_DBAuthenticationCodes)
			If Not m_SqlAuthorizationType = value Then
				m_SqlAuthorizationType = value
				Me.ValidateProperty("SqlAuthorizationType")

				Me.OnPropertyChanged("SqlAuthorizationType", True, False)
				' AuthNameEnabled is computed from this value, so its change is raised here as
				' well.
				Me.OnPropertyChanged("AuthNameEnabled", True, False)
			End If
		End Set
	End Property

	Public Property Action() As String
		Get
			Return m_Action
		End Get
		Set(value As String)
			If Not m_Action = value Then
				m_Action = value
				Me.OnPropertyChanged(NameOf(Action), True, False)
			End If
		End Set
	End Property

	Public Property PercentComplete() As Single
		Get
			Return m_PercentComplete
		End Get
		Set(value As Single)
			' The equality check skips redundant notifications, because the progress timer writes
			' this value on every tick.
			If Not value = m_PercentComplete Then
				m_PercentComplete = value
				Me.OnPropertyChanged(NameOf(PercentComplete), True, False)
			End If
		End Set
	End Property

	Public Property Duration() As String
		Get
			Return m_Duration
		End Get
		Set(value As String)
			If Not value = m_Duration Then
				m_Duration = value
				Me.OnPropertyChanged(NameOf(Duration), True, False)
			End If
		End Set
	End Property

	Public Property SourceFolder() As String
		Get
			Return m_SourceFolder
		End Get
		Set(value As String)
			' Trimmed like FileName, so a value that differs only in surrounding blanks raises no
			' change.
			value = Trim(value)
			If Not value = m_SourceFolder Then
				m_SourceFolder = value
				Me.OnPropertyChanged(NameOf(SourceFolder), True, False)
			End If
		End Set
	End Property

	Public Property FileName() As String
		Get
			Return m_FileName
		End Get
		Set(value As String)
			value = Trim(value)
			If Not value = m_FileName Then
				m_FileName = value
				Me.OnPropertyChanged(NameOf(FileName), True, False)

			End If
		End Set
	End Property

	Public Property ShowStatusInBusy() As Boolean
		Get
			Return m_ShowStatusInBusy
		End Get
		Set(Value As Boolean)
			If Not Value = m_ShowStatusInBusy Then
				m_ShowStatusInBusy = Value
				Me.OnPropertyChanged("ShowStatusInBusy", True, False)
			End If
		End Set
	End Property
	Private m_ShowStatusInBusy As Boolean = False

	''' <summary>
	''' True only for TryNamedAuthentication. That is also the only case in which the user name and
	''' password are validated and sent.
	''' </summary>
	Public ReadOnly Property AuthNameEnabled As Boolean
		Get
			Return SqlAuthorizationType = SQL_DBAuthenticationCodes.TryNamedAuthentication
		End Get
	End Property

	''' <summary>The AgentId of Server being used.</summary>
	Public Property AgentId As Integer
		Get
			Return m_AgentId
		End Get
		Set(value As Integer)
			If Not value = m_AgentId Then
				m_AgentId = value
				Me.OnPropertyChanged("AgentId", True, False)
			End If
		End Set
	End Property

	''' <summary>
	''' Set primary server id.
	''' </summary>
	Public Property ServerId As Integer
		Get
			Return m_ServerId
		End Get
		Set(value As Integer)

			If Not m_ServerId = value Then
				m_ServerId = value
				Me.OnPropertyChanged("ServerId", True, False)

			End If
		End Set
	End Property

	Public Property VerifySqlBackupBeforeRestore As Boolean
		Get
			Return m_VerifySqlBackupBeforeRestore
		End Get
		Set(value As Boolean)
			If Not m_VerifySqlBackupBeforeRestore = value Then
				m_VerifySqlBackupBeforeRestore = value
				Me.OnPropertyChanged("VerifySqlBackupBeforeRestore", True, False)
			End If
		End Set
	End Property

	Public Property SqlRestoreRecoveryState As SQL_RecoveryStates
		Get
			Return m_RestoreRecoveryState
		End Get
		Set(value As SQL_RecoveryStates)
			If Not m_RestoreRecoveryState = value Then
				m_RestoreRecoveryState = value
				Me.OnPropertyChanged("SqlRestoreRecoveryState", True, False)
			End If
		End Set
	End Property

	Private m_DoNotRelocateFiles As Boolean = True
	Public Property DoNotRelocateFiles() As Boolean
		Get
			Return m_DoNotRelocateFiles
		End Get
		Set(Value As Boolean)
			If Not m_DoNotRelocateFiles = Value Then
				m_DoNotRelocateFiles = Value
				Me.OnPropertyChanged("DoNotRelocateFiles", True, False)
			End If
		End Set
	End Property

	Private m_RelocateToPassedPaths As Boolean = False
	Public Property RelocateToPassedPaths() As Boolean
		Get
			Return m_RelocateToPassedPaths
		End Get
		Set(Value As Boolean)
			If Not m_RelocateToPassedPaths = Value Then
				m_RelocateToPassedPaths = Value
				' Validating this property is what starts BuildFileMap when the option turns on.
				Me.ValidateProperty(NameOf(RelocateToPassedPaths))
				Me.OnPropertyChanged("RelocateToPassedPaths", True, False)
			End If
		End Set
	End Property

	Private m_RelocateAllPaths As Boolean
	''' <summary>
	''' When set, RestoreDatabase uses the common data and log paths and ignores RestoreFileMaps,
	''' even if RelocateToPassedPaths is also on.
	''' </summary>
	Public Property RelocateAllPaths() As Boolean
		Get
			Return m_RelocateAllPaths
		End Get
		Set(Value As Boolean)
			If Not m_RelocateAllPaths = Value Then
				m_RelocateAllPaths = Value
				Me.OnPropertyChanged("RelocateAllPaths", True, False)
			End If
		End Set
	End Property

#End Region

	Private m_CommonRelocatedDataPath As String
	Public Property CommonRelocatedDataPath() As String
		Get
			Return m_CommonRelocatedDataPath
		End Get
		Set(Value As String)
			' Compared ignoring case and stored trimmed. An empty value means RestoreDatabase adds
			' no data-file entry to the relocation list.
			If Not String.Compare(m_CommonRelocatedDataPath, Value.Trim, True) = 0 Then
				m_CommonRelocatedDataPath = Value.Trim
				Me.OnPropertyChanged("CommonRelocatedDataPath", True, False)

			End If
		End Set
	End Property

	Private m_CommonRelocatedLogPath As String
	Public Property CommonRelocatedLogPath() As String
		Get
			Return m_CommonRelocatedLogPath
		End Get
		Set(Value As String)
			If Not String.Compare(m_CommonRelocatedLogPath, Value.Trim, True) = 0 Then
				m_CommonRelocatedLogPath = Value.Trim
				Me.OnPropertyChanged("CommonRelocatedLogPath", True, False)

			End If
		End Set
	End Property

	''' <summary>The folder where to find backups.</summary>
	Public Property StagingPath As String
		Get
			Return m_StagingPath
		End Get
		Set(value As String)
			' Validation comes before the browse because, with ShouldRecoverDatabase on,
			' validating resets this property to empty, and an empty path starts no browse.
			If Not String.Compare(m_StagingPath, value.Trim, True) = 0 Then
				m_StagingPath = value.Trim
				Me.ValidateProperty(NameOf(StagingPath))

				If Not String.IsNullOrEmpty(m_StagingPath) Then
					'Kick off the search.
					ThreadPool.QueueUserWorkItem(AddressOf EnumerateStagingPath)
				End If

				Me.OnPropertyChanged(NameOf(StagingPath), True, False)

			End If

		End Set
	End Property

	Public WriteOnly Property CancelRestore As Boolean
		Set(value As Boolean)

			' Only True does anything. Setting False is ignored.
			If value Then
				'Cancel restore process.

				CancelRestoreDatabase()

			End If

		End Set
	End Property

	''' <summary>
	''' The only value set here is ServerId, which comes from the local server. Without a local
	''' server it stays 0.
	''' </summary>
	Protected Overrides Sub SetOriginalValues(Optional IsNewItem As Boolean = False, Optional RaiseChangeEvents As Boolean = False)
		Dim TraceToken As Integer
		Try
			'Goes first in routine
			TraceToken = cSPI.MELRADEXEnter(ModuleName & "." & NameOf(SetOriginalValues), EnterExitTraceLevels.Top)

			If Not ServerSet.LocalServer Is Nothing Then
				m_ServerId = ServerSet.LocalServer.ServerId
			End If
		Catch
			Throw
		Finally
			cSPI.MELRADEXExit(TraceToken)
		End Try
	End Sub

	''' <summary>
	''' The order here is the wizard order that RunWizard walks and that WizPropertyIdx counts:
	''' server 0, database 1, backup files 2, options 3, restore files 4. Errors are reported and
	''' rethrown.
	''' </summary>
	Private Sub SetUIProperties()

		Try
			UIPropertyControls.Add(UIPropertyTabs.SQLServer)
			UIPropertyControls.Add(UIPropertyTabs.SQLDatabase)
			UIPropertyControls.Add(UIPropertyTabs.SQLBackupFiles)
			UIPropertyControls.Add(UIPropertyTabs.SQLRestoreOptions)
			UIPropertyControls.Add(UIPropertyTabs.RestoreFiles)

		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
			Throw
		End Try
	End Sub

	''' <summary>
	''' Records or clears one property's error in the base error table, then raises change events
	''' for every property whose error state changed. Two cases have side effects: StagingPath can
	''' wipe the staging data, and RelocateToPassedPaths queues BuildFileMap.
	''' </summary>
	Protected Overrides Sub ValidateProperty(PropName As String)
		Dim TraceToken As Integer
		Try

			'Goes first in routine
			TraceToken = cSPI.MELRADEXEnter(ModuleName & "." & NameOf(ValidateProperty), EnterExitTraceLevels.Top)

			Select Case PropName
				Case NameOf(SqlServerName)
					If String.IsNullOrEmpty(SqlServerName) Then
						Me.UpdatePropertyError(PropName, SPI_Msg(6041))
					Else
						Me.UpdatePropertyError(PropName, "")
					End If

				Case NameOf(SqlUserName)
					If SqlAuthorizationType = SQL_DBAuthenticationCodes.TryNamedAuthentication Then
						' With named authentication, the user name must be non-empty both as
						' stored and after TranslateFrom. With pass-through the error is simply
						' cleared.
						If String.IsNullOrEmpty(SqlUserName) OrElse String.IsNullOrEmpty(SPICrypto.Symmetric.TranslateFrom(SqlUserName, 1)) Then
							Me.UpdatePropertyError(PropName, SPI_Msg(6026))
						Else
							Me.UpdatePropertyError(PropName, "")
						End If
					Else
						Me.UpdatePropertyError(PropName, "")
					End If

				Case NameOf(SqlPassword)
					If SqlAuthorizationType = SQL_DBAuthenticationCodes.TryNamedAuthentication Then
						If String.IsNullOrEmpty(SqlPassword) OrElse String.IsNullOrEmpty(SPICrypto.Symmetric.TranslateFrom(SqlPassword, 2)) Then
							Me.UpdatePropertyError(PropName, SPI_Msg(6027))
						Else
							Me.UpdatePropertyError(PropName, "")
						End If
					Else
						Me.UpdatePropertyError(PropName, "")
					End If

				Case NameOf(SqlAuthorizationType)
					If Not (SqlAuthorizationType = SQL_DBAuthenticationCodes.TryNamedAuthentication OrElse SqlAuthorizationType = SQL_DBAuthenticationCodes.PassThrough) Then
						Me.UpdatePropertyError(PropName, SPI_Msg(6028))
					Else
						Me.UpdatePropertyError(PropName, "")
					End If

					' Switching to pass-through drops any leftover user and password errors and
					' re-raises those properties, so their fields stop showing the error.
					If SqlAuthorizationType = SQL_DBAuthenticationCodes.PassThrough Then
						If m_PropertiesWithErrors.ContainsKey(NameOf(SqlUserName)) Then
							UpdatePropertyError(NameOf(SqlUserName), "")
							OnPropertyChanged(NameOf(SqlUserName), True, False)
						End If
						If m_PropertiesWithErrors.ContainsKey(NameOf(SqlPassword)) Then
							UpdatePropertyError(NameOf(SqlPassword), "")
							OnPropertyChanged(NameOf(SqlPassword), True, False)
						End If
					End If

				Case NameOf(SqlDbName)
					If String.IsNullOrEmpty(SqlDbName) Then
						Me.UpdatePropertyError(SPI_Msg(6042), SPI_Msg(6043))
					Else
						Me.UpdatePropertyError(NameOf(SqlDbName), "")
					End If

				Case NameOf(StagingPath)
					' Setting StagingPath to empty here re-enters this case once through the
					' setter. On that second pass the setter finds the value already empty and
					' does nothing, so the recursion ends after one level.
					If ShouldRecoverDatabase Then
						StagingPath = ""
						FilesToRestore.Clear()
						SqlBackupFiles.Clear()
						UpdatePropertyError(NameOf(StagingPath), "")
						UpdatePropertyError(NameOf(FilesToRestore), "")
						UpdatePropertyError(NameOf(SqlBackupFiles), "")
					Else
						If String.IsNullOrEmpty(StagingPath) Then
							Me.UpdatePropertyError(SPI_Msg(6044), SPI_Msg(6045))
						Else
							Me.UpdatePropertyError(NameOf(StagingPath), "")
							UpdatePropertyError(NameOf(FilesToRestore), "")
						End If
					End If

				Case NameOf(FilesToRestore)
					' An empty selection is an error only while SQL will restore. A recovery-only
					' run needs no backup files.
					If FilesToRestore.Count = 0 AndAlso SqlWillRestore Then
						Me.UpdatePropertyError(SPI_Msg(6046), SPI_Msg(6047))
						Me.UpdatePropertyError(SPI_Msg(6048), SPI_Msg(6047))
					Else
						Me.UpdatePropertyError(NameOf(FilesToRestore), "")
						Me.UpdatePropertyError(NameOf(SqlBackupFiles), "")
					End If

				Case NameOf(SqlRestoreRecoveryState)
					If Not (SqlRestoreRecoveryState = SQL_RecoveryStates.Recovery OrElse SqlRestoreRecoveryState = SQL_RecoveryStates.NoRecovery) Then
						Me.UpdatePropertyError(SPI_Msg(6049), SPI_Msg(6050))

					Else
						Me.UpdatePropertyError("SqlRestoreRecoveryState", "")
					End If

				Case NameOf(RelocateToPassedPaths)
					' Turning the option on rebuilds RestoreFileMaps on a pool thread. Turning it
					' off leaves the last map in place.
					If RelocateToPassedPaths Then
						ThreadPool.QueueUserWorkItem(AddressOf BuildFileMap)
					End If
			End Select

			' Runs after every case, so the UI sees any error set or cleared above.
			RaisePropChngOnChangedPropertyErrors()

		Catch
			Throw
		Finally
			cSPI.MELRADEXExit(TraceToken)
		End Try
	End Sub

	''' <summary>
	''' Moves WizPropertyIdx through UIPropertyControls according to WizNav.NextOperation and
	''' returns the control for the tab it reaches. After Cancel, Finish or a validation failure it
	''' returns Nothing. An index of -1 means navigation has not started. Errors thrown inside are
	''' caught and shown as alerts, so the caller sees them only through the returned value.
	''' </summary>
	Public Overrides Function RunWizard(ByRef WizNav As WizardNavigation) As Object
		Dim TraceToken As Integer
		Dim SkipAhead As Boolean = False
		Dim WizardControl As Object = Nothing
		Try
			TraceToken = cSPI.MELRADEXEnter(ModuleName & "." & NameOf(RunWizard), EnterExitTraceLevels.Top)

			' The loop repeats the same operation while it lands on a skipped tab. Example with
			' five tabs and recovery on: Next from index 2 lands on options (3) and skips it. Next
			' runs again, validates options and lands on restore files (4), which is skipped too.
			' Being the last tab, the operation becomes Finish, which validates tab 4 and ends the
			' wizard returning Nothing.
			Do
				SkipAhead = False

				WizNav.HasErrors = False
				Select Case WizNav.NextOperation
					Case WizardNavigation.Direction.Start
						'Go to first control
						Me.WizPropertyIdx = 0

					Case WizardNavigation.Direction.GoToNext
						If WizPropertyIdx = -1 Then
							Throw New ArgumentException("Must first Start wizard navigation", "NextOperation")
						End If

						ValidateInput(UIPropertyControls(WizPropertyIdx))
						If HasErrors Then
							Dim AlertMsg As New Text.StringBuilder(SPI_Msg(5910) & ControlChars.NewLine, 1024)
							If (Not String.IsNullOrEmpty(Me.Error)) Then AlertMsg.AppendFormat("{0}" & ControlChars.NewLine, Me.Error)
							g_WPFThemes.DisplayAlert(AlertMsg.ToString, Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
							RaisePropChngOnChangedPropertyErrors()
							WizNav.HasErrors = True
							' Exit Try leaves the index unchanged and returns Nothing, so the
							' caller keeps showing the current tab.
							Exit Try
						End If

						WizPropertyIdx += 1
						If WizPropertyIdx >= UIPropertyControls.Count Then
							' Steps back before throwing, so the index stays on the last valid
							' tab.
							WizPropertyIdx -= 1
							Throw New ArgumentException("Already at end of wizard navigation", "NextOperation")
						End If

					Case WizardNavigation.Direction.GoToPrevious
						If WizPropertyIdx = -1 Then
							Throw New ArgumentException("Must first Start wizard navigation", "NextOperation")
						End If
						If WizPropertyIdx = 0 Then
							Throw New ArgumentException("Already at beginning of wizard navigation", "NextOperation")
						End If

						'Don't validate input for current PropControl, just clear out any errors and let them skip back.
						m_PropertiesWithErrors.Clear()

						' Going back discards all recorded errors without validating. With
						' recovery on, Previous from 4 skips tab 3 and lands on tab 2.
						WizPropertyIdx -= 1

					Case WizardNavigation.Direction.Cancel
						' Cancel also empties the tab list, so a later Start finds no tab to show.
						WizPropertyIdx = -1
						'Clear for next diff collection.
						UIPropertyControls.Clear()
						Exit Try

					Case WizardNavigation.Direction.Finish
						'Validate input
						ValidateInput(UIPropertyControls(WizPropertyIdx))
						If HasErrors Then
							Dim AlertMsg As New Text.StringBuilder(SPI_Msg(5910) & ControlChars.NewLine, 1024)
							If (Not String.IsNullOrEmpty(Me.Error)) Then AlertMsg.AppendFormat("{0}" & ControlChars.NewLine, Me.Error)
							g_WPFThemes.DisplayAlert(AlertMsg.ToString, Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
							RaisePropChngOnChangedPropertyErrors()

							WizNav.HasErrors = True
							Exit Try
						End If

						' Finishing leaves wizard mode and returns Nothing, which tells the caller
						' that no tab follows.
						WizPropertyIdx = -1

						m_AsWizard = False
						Exit Try

					Case Else
						Throw New ArgumentException("Invalid NextOperation passed.")
				End Select

				'Update wizard nav flags.
				With WizNav
					' HasNext is false on the last tab, and HasPrevious is false only on the
					' first.
					.HasNext = WizPropertyIdx < UIPropertyControls.Count - 1
					.HasPrevious = WizPropertyIdx <> 0

				End With

				'Return current property collection to display.
				Select Case UIPropertyControls(WizPropertyIdx)
					Case UIPropertyTabs.SQLServer
						m_SrvrCnrl.DataContext = Me
						WizardControl = m_SrvrCnrl
						WizardHeader = "Select SQL Server"
						WizardHelpTopicId = "420"
					Case UIPropertyTabs.SQLDatabase
						m_DbCntrl.DataContext = Me
						WizardControl = m_DbCntrl
						WizardHeader = "Select SQL Database"
						WizardHelpTopicId = "421"
					Case UIPropertyTabs.SQLBackupFiles
						m_BkupFiles.DataContext = Me
						WizardControl = m_BkupFiles
						WizardHeader = "Select Backup Files to Restore"
						WizardHelpTopicId = "422"
					Case UIPropertyTabs.SQLRestoreOptions
						' With recovery on, the options tab and the restore-files tab are never
						' shown. The loop moves past them in the current direction.
						If m_ShouldRecoverDatabase Then
							SkipAhead = True
						End If

						m_RestoreOpts.DataContext = Me
						WizardControl = m_RestoreOpts
						WizardHeader = "Set Options"
						WizardHelpTopicId = "423"
					Case UIPropertyTabs.RestoreFiles
						If m_ShouldRecoverDatabase Then
							SkipAhead = True
						End If

						m_RestFiles.DataContext = Me
						WizardControl = m_RestFiles
						WizardHeader = "Select Restore Files Location"
						WizardHelpTopicId = "424"
				End Select
				'Exit loop if we aren't skipping ahead to a later option.
				If SkipAhead AndAlso WizPropertyIdx = UIPropertyControls.Count - 1 Then
					'Automatically finish in this situation.
					WizNav.NextOperation = WizardNavigation.Direction.Finish

				End If

			Loop While SkipAhead
		Catch ex As Exception
			' Errors are shown as an alert instead of propagating. The method then returns the
			' control picked on an earlier pass of the loop, or Nothing.
			g_WPFThemes.DisplayAlert(MELRADEX_ExceptionMessage(ex), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
		Finally
			cSPI.MELRADEXExit(TraceToken)
		End Try
		Return WizardControl
	End Function

	''' <summary>
	''' Validates the properties that belong to one tab, or to every tab when None is passed, and
	''' raises error changes after each group. The backup-file checks are skipped while
	''' ShouldRecoverDatabase is on, and the restore-files tab has no checks of its own.
	''' </summary>
	Public Overrides Sub ValidateInput(UITabType As UIPropertyTabs)
		Dim TraceToken As Integer
		Try
			'Goes first in routine
			TraceToken = cSPI.MELRADEXEnter(ModuleName & "." & NameOf(ValidateInput), EnterExitTraceLevels.Top)

			If UITabType = UIPropertyTabs.None OrElse UITabType = UIPropertyTabs.SQLServer Then
				ValidateProperty(NameOf(SqlServerName))
				ValidateProperty(NameOf(SqlAuthorizationType))
				ValidateProperty(NameOf(SqlUserName))
				ValidateProperty(NameOf(SqlPassword))
				RaisePropChngOnChangedPropertyErrors()
			End If

			If UITabType = UIPropertyTabs.None OrElse UITabType = UIPropertyTabs.SQLDatabase Then
				ValidateProperty(NameOf(SqlDbName))
				RaisePropChngOnChangedPropertyErrors()
			End If

			If UITabType = UIPropertyTabs.None OrElse UITabType = UIPropertyTabs.SQLBackupFiles Then
				If Not ShouldRecoverDatabase Then
					ValidateProperty(NameOf(StagingPath))
					ValidateProperty(NameOf(FilesToRestore))
				End If

				RaisePropChngOnChangedPropertyErrors()
			End If

			If UITabType = UIPropertyTabs.None OrElse UITabType = UIPropertyTabs.SQLRestoreOptions Then
				ValidateProperty(NameOf(SqlRestoreRecoveryState))
				RaisePropChngOnChangedPropertyErrors()
			End If

			If UITabType = UIPropertyTabs.None OrElse UITabType = UIPropertyTabs.RestoreFiles Then
				RaisePropChngOnChangedPropertyErrors()
			End If

		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
			Throw
		Finally
			cSPI.MELRADEXExit(TraceToken)
		End Try
	End Sub

#Region "Overriden and Unneeded methods."
	''' <summary>
	''' This item is not saved, refreshed or deleted through the base tree update paths. Each of
	''' these four overrides throws NotSupportedException.
	''' </summary>
	Public Overrides Sub ApplyUpdates(Optional PassedContext As SureSyncEntities = Nothing)
		Throw New NotSupportedException
	End Sub

	Public Overrides Sub DbUpdateCompleted(UpdatePerformed As UpdateType, Optional SkipObjectChanges As Boolean = False)
		Throw New NotSupportedException
	End Sub

	Public Overrides Function DeleteItem(Optional ForceDelete As Boolean = False, Optional PassedContext As SureSyncEntities = Nothing) As Boolean
		Throw New NotSupportedException
	End Function

	''' <summary>Changes to top-level Folder object.</summary>
	Public Overrides Function UpdateFolderItem(ArgClass As ZendaTec.ObjectChange) As TreeObjectItem
		Throw New NotSupportedException
	End Function

#End Region

	''' <summary>
	''' Lists the databases on SqlServerName through the agent of ServerSet(ServerId), page by page.
	''' The first request is EnumerateDatabases and later ones are EnumerateDatabasesMore, until the
	''' AllObjectsReturned flag comes back. A final EnumerateDatabasesDone then closes the browse. A
	''' local agent is served in process by SPISql, and a remote one through FileIOBrowse.
	''' </summary>
	Public Sub EnumerateSQLServerDbs(Optional state As Object = Nothing)
		Dim TraceToken As Integer
		Try
			'Goes first in routine
			TraceToken = cSPI.MELRADEXEnter(ModuleName & "." & NameOf(EnumerateSQLServerDbs), EnterExitTraceLevels.Top)

			' The list is bound to the UI, so it changes only on the dispatcher thread. Called
			' from the pool, Invoke blocks until the clear has run.
			If CurrentThread Is Application.Current.Dispatcher.Thread Then
				m_SqlServerDbs.Clear()
			Else
				Application.Current.Dispatcher.Invoke(DispatcherPriority.Normal, New System.Action(Sub() m_SqlServerDbs.Clear()))
			End If
			' Without a server name there is nothing to browse, so the database name is cleared as
			' well.
			If String.IsNullOrEmpty(SqlServerName) Then
				' Need a valid server before continuing.
				SqlDbName = ""
				Exit Sub
			End If

			Dim ServerItem As QuaroTo.MELRADEXServerItem
			ServerItem = ServerSet(ServerId)

			Dim TheBrowseRequest As New BrowseRequest
			With TheBrowseRequest
				.AgentReg1 = ServerItem.AgentReg1
				.AgentReg2 = ServerItem.AgentReg2
				' Each round trip asks for at most 20 entries. currentRecord counts round trips
				' for the progress message, so three pages show 1, 2 and 3.
				.NumberToReturn = 20
				.Flags = ZendaTec.BrowseRequest.BrowseFlags.None
				' Credentials are sent only for named authentication, and the flag assignment
				' replaces None.
				If SqlAuthorizationType = SQL_DBAuthenticationCodes.TryNamedAuthentication Then
					.Flags = ZendaTec.BrowseRequest.BrowseFlags.UseSQLPasswdCred
					.SQLReg1 = SqlUserName
					.SQLReg2 = SqlPassword
				End If
				.RequestType = ZendaTec.BrowseRequest.RequestTypes.EnumerateDatabases
				.SQLServer = SqlServerName
			End With

			Dim TheComService As ComServiceItem = ServerItem.ComService
			Dim TheSql As SPISql = Nothing
			BusyTaskMessage = String.Format(SPI_Msg(6051), SqlServerName)

			Dim currentRecord As Integer = 1
			Do

				' The local check is made on every page, but the SPISql instance is created once
				' and reused, so the closing request below reaches the same object.
				If TheComService.OnLocalMachine Then
					If TheSql Is Nothing Then
						TheSql = New SPISql(cSPI, Nothing)
					End If
					TheSql.EnumerateServerDbs(TheBrowseRequest)

				Else

					Dim ConnectEx As MELRADEXException = Nothing
					' A failed connection is recorded as an error carrying the service's access
					' name and the exception, and SqlServerName is re-raised so the form updates.
					If Not TheComService.FileIOConnectToService(ConnectEx) Then

						UpdatePropertyError(SPI_Msg(6052), String.Format(SPI_Msg(6018) & ControlChars.NewLine & "{1}", TheComService.AccessName, ConnectEx))

						OnPropertyChanged(NameOf(SqlServerName), True, False)
						Exit Sub
					End If

					TheComService.FileIOBrowse(TheBrowseRequest)
				End If

				' Any error reported by the agent becomes the server name's error and ends the
				' browse at once.
				If Not TheBrowseRequest.ExceptionData Is Nothing Then
					UpdatePropertyError(NameOf(SqlServerName), TheBrowseRequest.ExceptionData.Message)
					Exit Sub
				End If

				BusyProgressMessage = String.Format(SPI_Msg(6019), currentRecord)
				currentRecord += 1

				For Each sqlDbLvl2 As ZendaTec.MELRADEXSqlDatabase In TheBrowseRequest.EnumeratedObjects.Cast(Of ZendaTec.MELRADEXSqlDatabase)()
					If cSPI.cMELRADEXLog.LogIsActive Then
						cSPI.cMELRADEXLog.InsertMsg($"{sqlDbLvl2}", True, True)
					End If

					If CurrentThread Is Application.Current.Dispatcher.Thread Then
						m_SqlServerDbs.Add(sqlDbLvl2)
					Else
						Application.Current.Dispatcher.Invoke(DispatcherPriority.Normal, New System.Action(Sub()
																											   m_SqlServerDbs.Add(sqlDbLvl2)
																										   End Sub))
					End If

				Next

				' Need to request more and send back what was returned.
				TheBrowseRequest.RequestType = ZendaTec.BrowseRequest.RequestTypes.EnumerateDatabasesMore
				TheBrowseRequest.EnumeratedObjects = Nothing

				' The agent marks the last page through AllObjectsReturned in Flags. Until then
				' another page is requested.
				If TheBrowseRequest.Flags And ZendaTec.BrowseRequest.BrowseFlags.AllObjectsReturned Then Exit Do
			Loop

			' Save and exit.
			TheBrowseRequest.RequestType = ZendaTec.BrowseRequest.RequestTypes.EnumerateDatabasesDone
			' The closing request goes to the side that served the pages, because TheSql exists
			' only for a local agent.
			If Not TheSql Is Nothing Then
				TheSql.EnumerateServerDbs(TheBrowseRequest)
			Else
				TheComService.FileIOBrowse(TheBrowseRequest)
			End If
			' Reaching this point clears any earlier error on the server name.
			UpdatePropertyError(NameOf(SqlServerName), "")
		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
			' Any other failure is recorded with the server name and the exception message, and
			' SqlServerName is re-raised so the field shows it.
			Me.UpdatePropertyError(SPI_Msg(6052), String.Format(SPI_Msg(6053), SqlServerName, ex.Message))
			OnPropertyChanged(NameOf(SqlServerName), True, False)
		Finally
			' The busy messages are cleared on every exit path, including the early ones.
			BusyTaskMessage = ""
			BusyProgressMessage = ""
			cSPI.MELRADEXExit(TraceToken)
		End Try
	End Sub

	''' <summary>
	''' Uses the same paged browse as EnumerateSQLServerDbs, but sends SelectSQLDbFiles requests
	''' over StagingPath and fills SqlBackupFiles. It needs a server name, and it also stops paging
	''' when a page carries no objects.
	''' </summary>
	Public Sub EnumerateStagingPath(Optional state As Object = Nothing)
		Dim TraceToken As Integer
		Try
			'Goes first in routine
			TraceToken = cSPI.MELRADEXEnter(ModuleName & "." & NameOf(EnumerateStagingPath), EnterExitTraceLevels.Top)

			If CurrentThread Is Application.Current.Dispatcher.Thread Then
				m_SqlBackupFiles.Clear()
			Else
				Application.Current.Dispatcher.Invoke(DispatcherPriority.Normal, Sub() m_SqlBackupFiles.Clear())
			End If

			' Backup files are listed through the server's SQL agent, so without a server name the
			' list just stays empty.
			If String.IsNullOrEmpty(SqlServerName) Then
				' Need a valid server before continuing.

				Exit Sub
			End If


			Dim ServerItem As QuaroTo.MELRADEXServerItem
			ServerItem = ServerSet(ServerId)

			Dim BrowseRequest As New ZendaTec.BrowseRequest
			With BrowseRequest
				.AgentReg1 = ServerItem.AgentReg1
				.AgentReg2 = ServerItem.AgentReg2
				.NumberToReturn = 20
				.Flags = ZendaTec.BrowseRequest.BrowseFlags.None
				If SqlAuthorizationType = SQL_DBAuthenticationCodes.TryNamedAuthentication Then
					.Flags = ZendaTec.BrowseRequest.BrowseFlags.UseSQLPasswdCred
					.SQLReg1 = SqlUserName
					.SQLReg2 = SqlPassword
				End If
				.RequestType = ZendaTec.BrowseRequest.RequestTypes.SelectSQLDbFiles
				.Path = StagingPath
				.SQLDb = ""
				.SQLServer = SqlServerName
			End With

			Dim TheComService As ComServiceItem = ServerItem.ComService
			Dim TheSql As SPISql = Nothing
			BusyTaskMessage = String.Format(SPI_Msg(6054), TheComService.AccessName)

			Dim currentRecord As Integer = 1
			Do

				If TheComService.OnLocalMachine Then
					If TheSql Is Nothing Then
						TheSql = New SPISql(cSPI, Nothing)
					End If
					TheSql.EnumerateStagingPath(BrowseRequest)

				Else
					Dim ConnectEx As MELRADEXException = Nothing
					If Not TheComService.FileIOConnectToService(ConnectEx) Then
						' Unlike the database browse, a connection failure here is shown as an
						' alert instead of being recorded as a property error.
						g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(6018) & ControlChars.NewLine & "{1}", TheComService.AccessName, ConnectEx), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
						Exit Sub
					End If

					TheComService.FileIOBrowse(BrowseRequest)
				End If

				If Not BrowseRequest.ExceptionData Is Nothing Then
					' Agent errors are recorded against SqlServerName, not StagingPath.
					UpdatePropertyError(NameOf(SqlServerName), BrowseRequest.ExceptionData.Message)
					Exit Sub
				End If

				BusyProgressMessage = String.Format(SPI_Msg(6055), currentRecord)
				currentRecord += 1

				' A page with no objects also ends paging, but the closing request below is still
				' sent.
				If BrowseRequest.EnumeratedObjects Is Nothing Then Exit Do

				For Each backupFile As MELRADEXSqlBackupFile In BrowseRequest.EnumeratedObjects.Cast(Of ZendaTec.MELRADEXSqlBackupFile)()
					If CurrentThread Is Application.Current.Dispatcher.Thread Then
						m_SqlBackupFiles.Add(backupFile)
					Else
						Application.Current.Dispatcher.Invoke(DispatcherPriority.Normal, Sub()
																							 m_SqlBackupFiles.Add(backupFile)
																						 End Sub)
					End If

				Next


				' Need to request more and send back what was returned.
				BrowseRequest.RequestType = ZendaTec.BrowseRequest.RequestTypes.SelectSQLDbFilesMore
				BrowseRequest.EnumeratedObjects = Nothing

				If BrowseRequest.Flags And ZendaTec.BrowseRequest.BrowseFlags.AllObjectsReturned Then Exit Do
			Loop

			' Save and exit.
			BrowseRequest.RequestType = ZendaTec.BrowseRequest.RequestTypes.SelectSqlDbFilesDone
			If Not TheSql Is Nothing Then
				TheSql.EnumerateStagingPath(BrowseRequest)
			Else
				TheComService.FileIOBrowse(BrowseRequest)
			End If

			UpdatePropertyError(NameOf(SqlServerName), "")
		Catch ex As Exception
			' Other failures are only reported, and SqlBackupFiles keeps whatever was added before
			' the error.
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")


		Finally
			BusyTaskMessage = ""
			BusyProgressMessage = ""


			cSPI.MELRADEXExit(TraceToken)
		End Try
	End Sub

	''' <summary>
	''' Set only while RestoreDatabase runs. Together with m_CancelRestoreRequest, it tells
	''' CancelRestoreDatabase whether there is anything to cancel.
	''' </summary>
	Private m_BusyRestoreJobId As Guid = Guid.Empty
	Private m_RestoreRequest As FileTaskRequest = Nothing
	Private m_CancelRestoreRequest As FileTaskRequest = Nothing
	''' <summary>
	''' Stays -1 until RestoreDatabase takes an ExecId. Until then LaunchJobLog falls back to /X0.
	''' </summary>
	Private m_Execid As Integer = -1

	''' <summary>
	''' The wizard pages are created once per item and reused. RunWizard points each page's
	''' DataContext at this item before returning it.
	''' </summary>
	Private m_SrvrCnrl As New SQLServerControl
	Private m_DbCntrl As New SqlDatabaseControl
	Private m_BkupFiles As New SQLBackupFiles
	Private m_RestoreOpts As New SQLRestoreOptions
	Private m_RestFiles As New RestoreFilesControl

	''' <summary>
	''' Perform the restore.
	''' 1. Open connection to the server. Use a Task request object.
	''' 2. Send Restore request.
	''' 3. Wait for completion.
	''' </summary>
	''' <param name="state"></param>
	Public Sub RestoreDatabase(Optional state As Object = Nothing)
		Dim TraceToken As Integer
		' Taken before anything else, so the Finally can log the whole elapsed time, failures
		' included.
		Dim StartTime As Date = Date.Now

		Try
			'Goes first in routine
			TraceToken = cSPI.MELRADEXEnter(ModuleName & "." & NameOf(RestoreDatabase), EnterExitTraceLevels.Top)

			'Update progress vars.
			Action = ""
			FileName = ""
			SourceFolder = ""
			Duration = ""
			PercentComplete = 0
			' Kept in a field because the progress timer and CancelRestoreDatabase use the same
			' server while the request is in flight.
			m_RestoreServerItem = ServerSet(ServerId)

			' Create the request and its paths.
			Dim NumberOfRequests As Integer = 1
			' One path for the database plus one per backup file. With three files selected, the
			' request has four paths, indexed 0 to 3.
			If m_FilesToRestore.Count > 0 Then
				NumberOfRequests += m_FilesToRestore.Count
			End If

			m_RestoreRequest = New FileTaskRequest(NumberOfRequests)

			' Get a SuperExecId.
			cSyncCommon.LockTables.WaitOne()
			' The ExecId counter is incremented under the shared table mutex, and the Finally
			' releases the mutex even when the increment throws.
			Try
				m_Execid = CInt(cSyncDBAccess.ControlNumIncrement("ExecId", 1, False, 0, 0))
			Finally
				cSyncCommon.LockTables.ReleaseMutex()
			End Try

			' The same id is later passed to the job log as /X followed by the number.
			cSyncCommon.ExecId = m_Execid

			If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Running with ExecId={m_Execid}", True, True)

			BusyTaskMessage = String.Format(SPI_Msg(6056), SqlServerName, SqlDbName)
			' The start event records the server, database, user, machine and process id. It also
			' records a version made of the product version plus this assembly's file build
			' number.
			cSyncCommon.LogEvent(MELRADEXBase.EventSeverity.Information, MELRADEXBase.EventCategory.DefaultCategory, String.Format("{0} started: {1}\{2}, by {3} on {4}. Process ID={5}, Ver={6}.", "SQL Restore", SqlServerName, SqlDbName, Environment.UserDomainName & "\" & Environment.UserName, LocalMachine.ComputerName, CStr(WinAPIs.GetCurrentProcessId()), SPI_ProductVersion() & "." & CStr(FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location).FileBuildPart)), Nothing, "", True, "", False, 0, 0, -1, False, True, Nothing, Nothing, 0, "", 0)


			' Fill in the request status.
			With m_RestoreRequest
				.AgentCompressLevel = 0
				.ComServerName = m_RestoreServerItem.ServerName
				.ComServiceAccessName = m_RestoreServerItem.AgentAccessName
				.ex = Nothing
				.EventTime = Date.UtcNow
				.FileAction = FileTaskRequest.ActionRequests.SqlRestoreDb
				.FileActnFlags = FileTaskRequest.FileActionsFlags.None
				.FileRetriesAllowed = 0
				.FileRetriesAttempted = 0
				.FileRetryDelay = 0
				.IdxRel = 0
				.FromQueuedScan = False
				.IsFolder = False
				.HasFtpActionPath = False
				.NodeItemId = ""
				.OpenRetriesAllowed = 0
				.OpenRetriesAttempted = 0
				.OpenRetryDelay = 0
				.PrimaryFileName = SqlDbName
				.QID = Guid.Empty
				.RuleNum = 0
				.SourcePathIdx = -1
				.Subfolder = "\"
				.TaskFinishTime = DBDateZero
				.TriggerPathIdx = 0
				.WhenToProcess = Date.UtcNow
				.MaxNetLoad = 0
				.PeakBandwidth = 0
				.MaxDataBlocksize = 0
				.ThreadPriority = ThreadPriority.Normal
				.Flags = FileTaskRequest.RequestFlags.None
				' This job id is later copied to m_BusyRestoreJobId, which CancelRestoreDatabase
				' requires to be non-empty.
				.JobId = ServiceSet.JobId
				' The cancel below is cloned from this request: its ParentRequestId is this id.
				.RequestId = Guid.NewGuid
			End With

			Dim PathCntr As Integer
			For PathCntr = 0 To m_RestoreRequest.ActionPaths.Count - 1

				Dim ap As ActionPath = m_RestoreRequest.ActionPaths(PathCntr)

				' Fill in the request status.
				With ap
					.ActionResult = ActionPath.ActionResults.NotDone
					.AgentTimeDiff = New TimeSpan(0)
					.ArchiveVersion = 0
					.ArchiveVersionPrior = 0
					.ComServerName = m_RestoreServerItem.ServerName
					.ComServiceAccessName = m_RestoreServerItem.AgentAccessName
					.CopyStats = New CopyStats
					.BytesDeleted = 0
					.FileHistFlags = ActionPath.FileHistoryFlags.None
					.FRN = New FRN With {.FRN1 = 0, .FRN2 = 0}
					.Flags = ActionPath.ActionPathFlags.None
					.FtpProperties = Nothing
					.IdxPath = PathCntr
					.IsFTP = False
					.IsSourcePath = False
					.NewFileName = ""
					.RootIndex = 0
					.SuperOpenParams = Nothing
					.USN = 0
					.USNDate = DBDateZero
					.VolumeKey = ""
					.OpenFlags = MELRADEXFileRequest.MELRADEX_File_Request_Flags.None
					.RequiredPrivileges = m_RestoreServerItem.PrivilegesNeeded
					.AgentReg1 = m_RestoreServerItem.AgentReg1
					.AgentReg2 = m_RestoreServerItem.AgentReg2

				End With

				' Every path gets the same agent values from m_RestoreServerItem, so the request
				' ends up with values identical to the first path's.
				m_RestoreRequest.AgentReg1 = ap.AgentReg1
				m_RestoreRequest.AgentReg2 = ap.AgentReg2

				' Path 0 describes the target database, with the server name as its root and the
				' database name as its file name.
				If PathCntr = 0 Then
					' This is the database. Fill that in.
					ap.IsSQLDb = True
					ap.SQLAuthType = SqlAuthorizationType
					ap.RootPath = SqlServerName
					ap.FileName = SqlDbName
					If ap.SQLAuthType <> 1 Then
						ap.PathUserId = SqlUserName
						ap.PathPassword = SqlPassword
					End If

					' Verify and recovery are independent flags, each OR-ed onto the database
					' path.
					If VerifySqlBackupBeforeRestore Then
						ap.Flags = ap.Flags Or ActionPath.ActionPathFlags.InvokeSqlVerify
					End If

					If m_RestoreRecoveryState = SQL_RecoveryStates.Recovery Then
						ap.Flags = ap.Flags Or ActionPath.ActionPathFlags.InvokeSqlRecovery
					End If

					Dim RestoreMap As New List(Of ZendaTec.SqlFileItem)
					'SQLDB Relocation
					If Me.RelocateAllPaths Then
						ap.Flags = ap.Flags Or ActionPath.ActionPathFlags.InvokeSqlRelocation
						' Each common path adds one entry with no logical or group name, so the
						' list holds at most one data entry and one log entry.
						If Not String.IsNullOrEmpty(m_CommonRelocatedDataPath) Then
							Dim DataFileItem As New ZendaTec.SqlFileItem
							With DataFileItem
								.FileName = m_CommonRelocatedDataPath
								.GroupName = ""
								.LogicalName = ""
								.IsLogFile = False
							End With
							RestoreMap.Add(DataFileItem)
						End If

						If Not String.IsNullOrEmpty(m_CommonRelocatedLogPath) AndAlso Not String.IsNullOrEmpty(m_CommonRelocatedLogPath) Then
							Dim LogFileItem As New ZendaTec.SqlFileItem
							With LogFileItem
								.FileName = m_CommonRelocatedLogPath
								.GroupName = ""
								.LogicalName = ""
								.IsLogFile = True
							End With
							RestoreMap.Add(LogFileItem)
						End If
						ap.SQLRelocationFiles = RestoreMap.ToArray

					ElseIf Me.RelocateToPassedPaths Then
						ap.Flags = ap.Flags Or ActionPath.ActionPathFlags.RelocateSqlFilesToPassedPaths
						' Only each map's destination item is sent, taken from the maps
						' BuildFileMap last produced.
						For Each RestoreFileMap As SQLRestoreFileMap In m_RestoreFileMaps
							RestoreMap.Add(RestoreFileMap.DestFileItem)
						Next
						ap.SQLRelocationFiles = RestoreMap.ToArray
					End If

				Else
					' Path n names backup file n - 1 under StagingPath. For PathCntr 2, that is
					' the second entry of FilesToRestore.
					ap.RootPath = StagingPath
					ap.FileName = m_FilesToRestore(PathCntr - 1).BkupFileName

					' Each of the three known backup types maps onto its own file type, and any
					' other type is sent as Missing.
					Select Case m_FilesToRestore(PathCntr - 1).BackupType
						Case SQL_BackupTypes.Complete
							ap.SQLBackupFileType = MELRADEXSqlBackupFile.SQLBackupFileTypes.FullBackup

						Case SQL_BackupTypes.TransactionLog
							ap.SQLBackupFileType = MELRADEXSqlBackupFile.SQLBackupFileTypes.TransactionLogBackup

						Case SQL_BackupTypes.Differential
							ap.SQLBackupFileType = MELRADEXSqlBackupFile.SQLBackupFileTypes.DifferentialLogBackup

						Case Else
							ap.SQLBackupFileType = MELRADEXSqlBackupFile.SQLBackupFileTypes.Missing
					End Select

				End If
			Next

			' Prepare in event we want to cancel.
			m_CancelRestoreRequest = m_RestoreRequest.Clone(False, False, False)
			m_CancelRestoreRequest.ActionPaths = Nothing
			m_CancelRestoreRequest.FileAction = FileTaskRequest.ActionRequests.CancelRestore
			m_BusyRestoreJobId = m_RestoreRequest.JobId

			Dim ConnectException As MELRADEXException = Nothing
			' If the agent cannot be reached, the failure is logged. The Finally still logs the
			' duration, opens the job log and clears state.
			If Not m_RestoreServerItem.ComService.FileIOConnectToService(ConnectException) Then
				cSyncCommon.LogEvent(ConnectException, "", "", False, 0, 0, -1, Nothing, Nothing, 0, "", 0)
				Exit Sub
			End If

			ShowStatusInBusy = True
			' With AutoReset False, the 2-second timer fires once, and the Elapsed handler re-arms
			' it after each poll.
			m_ProgressTimer = New System.Timers.Timer
			m_ProgressTimer.AutoReset = False
			m_ProgressTimer.Interval = 2000
			m_ProgressTimer.Enabled = True

			Dim fiotr As ComServiceItem.FileIOFileTaskRequestDelegate = AddressOf m_RestoreServerItem.ComService.FileIOFileTaskRequest

			' The request runs on a delegate thread. This thread waits in 5-second slices, so a
			' set m_CancelRestore can end the wait early.
			Dim iasync As IAsyncResult = fiotr.BeginInvoke(m_RestoreRequest, True, Integer.MaxValue, Nothing, Nothing)
			Do
			Loop Until m_CancelRestore OrElse iasync.AsyncWaitHandle.WaitOne(5000)

			' EndInvoke still waits for the request to finish even if the wait loop ended early,
			' and it rethrows any exception the request raised.
			Dim retfr As FileTaskRequest = fiotr.EndInvoke(iasync)

			If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Returned request: {retfr}", True, True)

			If Not retfr.ex Is Nothing Then
				cSyncCommon.LogEvent(retfr.ex, "", "", False, 0, 0, -1, Nothing, Nothing, 0, "", 0)
			End If

			' Each failed path is attached as the current error and logged with its full path,
			' built from the original request.
			For Each path As ActionPath In retfr.ActionPaths
				If Not path.ResultEx Is Nothing Then
					With path
						cSPI.MELRADEX_ErrAttach(0, "", False, -1, False, 0, 0, .ResultEx, "")
						cSyncCommon.LogEvent(0, 0, "", m_RestoreRequest.TaskFinishTime, m_RestoreRequest.FullPath(.IdxPath, True), False, m_RestoreServerItem.ComService.ComServerName, False, 0, 0, -1, False, True, Nothing, Nothing, 0, "", 0)
					End With
				End If

			Next


		Catch ex As Exception
			' Errors propagate to the caller after the Finally has run.
			Throw
		Finally
			' Clearing the job id first turns any later cancel into a no-op.
			m_BusyRestoreJobId = Guid.Empty

			Dim ElapsedTimeSpan As Double = (Date.Now - StartTime).TotalSeconds
			cSyncCommon.LogEvent(MELRADEXBase.EventSeverity.Information, MELRADEXBase.EventCategory.RestoreStatistics, String.Format(SPI_Msg(6057) & SPI_Msg(6058), SqlServerName, SqlDbName, cSPI.SPI_FormatDuration(ElapsedTimeSpan, False, True, False)), Nothing, "", False, "", False, 0, 0, -1, False, True, Nothing, Nothing, 0, "", 0)
			' Force a zero.
			cSyncCommon.LogEvent(0, 0, "", Nothing, "", False, "", False, 0, 0, -1, True, True, Nothing, Nothing, 0, "", 0)
			LaunchJobLog()

			' Under the lock, a concurrent Elapsed handler either re-arms the timer before it is
			' stopped here or finds the field Nothing and leaves it stopped.
			SyncLock m_ProgressTimerLock
				If Not m_ProgressTimer Is Nothing Then
					m_ProgressTimer.Enabled = False
					m_ProgressTimer = Nothing
				End If
			End SyncLock

			m_RestoreRequest = Nothing
			m_CancelRestoreRequest = Nothing

			BusyTaskMessage = ""
			BusyProgressMessage = ""
			ShowStatusInBusy = False

			cSPI.MELRADEXExit(TraceToken)
		End Try
	End Sub

	''' <summary>
	''' Set the values of the progress for the UI.
	''' </summary>
	''' <param name="sender">The timer.</param>
	''' <param name="e">Event information (time, Enabled, etc.)</param>
	Private Sub m_ProgressTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles m_ProgressTimer.Elapsed
		' Polls the agent's copy progress and copies the SQL restore entry into the bound progress
		' properties. The action text comes from the first matching flag, checked in the order
		' database, differential, transaction log, verify, and falls back to the action's name.
		Try
			Dim copyStatus() As FileActionStatus = Nothing

			' Status is read from the server that RestoreDatabase saved. If several restore
			' entries come back, the last one wins.
			copyStatus = m_RestoreServerItem.ComService.GetCopyProgress
			cSPI.cMELRADEXLog.InsertMsg($"CopyStatus.Count={copyStatus.Count}", True, True)
			For Each fas As FileActionStatus In copyStatus
				If fas.FileAction = FileTaskRequest.ActionRequests.SqlRestoreDb Then
					FileName = fas.FileName
					If (fas.Flags And FileActionStatus.FileActionStatusFlags.SqlRestoreDatabase) Then
						Action = SPI_Msg(6059)
					ElseIf (fas.Flags And FileActionStatus.FileActionStatusFlags.SqlRestoreDifferential) Then
						Action = SPI_Msg(6060)
					ElseIf (fas.Flags And FileActionStatus.FileActionStatusFlags.SqlRestoreTransactionLog) Then
						Action = SPI_Msg(6061)
					ElseIf (fas.Flags And FileActionStatus.FileActionStatusFlags.SqlVerifyBackup) Then
						Action = SPI_Msg(6062)
					Else
						Action = fas.FileAction.ToString
					End If

					' BytesCopied divided by 100 becomes PercentComplete, so a reported value of
					' 4200 shows as 42.
					PercentComplete = fas.BytesCopied / 100
					SourceFolder = fas.SourceRoot & fas.SubFolder
				End If
			Next
		Catch ex As Exception
			' Errors during a poll are only reported, and the Finally still re-arms the timer.
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
		Finally
			'Setup for next event.
			SyncLock m_ProgressTimerLock
				If Not m_ProgressTimer Is Nothing Then
					m_ProgressTimer.Enabled = True
				End If
			End SyncLock
		End Try
	End Sub


	''' <summary>
	''' Pairs each logical file listed in the backups with the file of the same logical name in
	''' SelectedDatabase, and gives each unmatched backup file a new destination item. The result
	''' replaces RestoreFileMaps, which RestoreDatabase sends when RelocateToPassedPaths is on.
	''' </summary>
	Private Sub BuildFileMap(state As Object)
		Dim TraceToken As Integer
		Try
			'Goes first in routine
			TraceToken = cSPI.MELRADEXEnter(ModuleName & "." & NameOf(BuildFileMap), EnterExitTraceLevels.Top)

			BusyTaskMessage = SPI_Msg(6063)

			'Make dictionary from backup files.
			Dim RestoreMaps As New Dictionary(Of String, SQLRestoreFileMap)(256, StringComparer.OrdinalIgnoreCase)
			For Each ffile As MELRADEXSqlBackupFile In m_FilesToRestore
				If Not ffile.FileItems Is Nothing Then
					For Each bfile As SqlFileItem In ffile.FileItems
						If Not RestoreMaps.ContainsKey(bfile.LogicalName) Then
							Dim restoreMap As New SQLRestoreFileMap
							restoreMap.SourceFileItem = bfile
							RestoreMaps.Add(bfile.LogicalName, restoreMap)
						End If
					Next
				End If

				' This match runs once per backup file inside the outer loop, so names added by
				' later backup files are still matched. A database file with no counterpart is
				' only logged.
				If Not m_SelectedDataBase Is Nothing AndAlso Not m_SelectedDataBase.FileList Is Nothing Then
					For Each dbFile As SqlFileItem In m_SelectedDataBase.FileList
						Dim restoreMap As SQLRestoreFileMap = Nothing
						If RestoreMaps.TryGetValue(dbFile.LogicalName, restoreMap) Then
							restoreMap.DestFileItem = dbFile
						Else
							If cSPI.cMELRADEXLog.LogIsActive Then
								cSPI.cMELRADEXLog.InsertMsg($"Existing Server file {dbFile.LogicalName}/{dbFile.FileName} will be deleted by this restore.", True, True)
							End If
						End If
					Next
				End If
			Next

			' Example: the backups list Data and Log, and the database has only data. Data pairs
			' with data ignoring case, while Log gets a new item named Log, marked as a log file,
			' with an empty group.
			For Each FileMap As SQLRestoreFileMap In RestoreMaps.Values
				If FileMap.DestFileItem Is Nothing Then
					Dim NewFileItem As New SqlFileItem
					NewFileItem.LogicalName = FileMap.LogicalFileName
					NewFileItem.IsLogFile = FileMap.SourceFileItem.IsLogFile
					NewFileItem.GroupName = ""
					FileMap.DestFileItem = NewFileItem
				End If
			Next

			' The collection is replaced rather than edited, so the change notice in the Finally
			' is what updates the bindings.
			m_RestoreFileMaps = New ObservableCollection(Of SQLRestoreFileMap)(RestoreMaps.Values)

		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
		Finally

			BusyTaskMessage = ""
			' Raised even after a failure, so the UI shows whichever map is current.
			Me.OnPropertyChanged(NameOf(RestoreFileMaps), True, False)
			cSPI.MELRADEXExit(TraceToken)
		End Try
	End Sub

	''' <summary>
	''' Sends the prepared cancel request to the same agent with a 10-second timeout, but only while
	''' a restore is marked busy.
	''' </summary>
	Private Sub CancelRestoreDatabase()
		Dim TraceToken As Integer
		Try
			'Goes first in routine
			TraceToken = cSPI.MELRADEXEnter(ModuleName & "." & NameOf(CancelRestoreDatabase), EnterExitTraceLevels.Top)

			If Not m_BusyRestoreJobId = Guid.Empty AndAlso Not m_CancelRestoreRequest Is Nothing Then
				Try
					m_RestoreServerItem.ComService.FileIOFileTaskRequest(m_CancelRestoreRequest, False, 10000)
				Catch ex As Exception
					' If the cancel cannot be delivered, the error is recorded and the original
					' request is marked aborted by its RequestId.
					cSPI.MELRADEX_ErrAttach(0, "", False, -1, False, 0, 0, ex, "")
					ServiceSet.FileIORequestAborted(m_RestoreRequest.RequestId)
				End Try
			End If

		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
		Finally

			BusyProgressMessage = ""
			cSPI.MELRADEXExit(TraceToken)
		End Try
	End Sub

	''' <summary>
	''' Empties and refills FilesToRestore with the same items in the same order. Bound views
	''' receive a reset followed by one add per item and redraw them.
	''' </summary>
	Public Sub ReloadFilesToRestore()
		Dim oldItems() As MELRADEXSqlBackupFile = m_FilesToRestore.ToArray
		m_FilesToRestore.Clear()

		For Each item As MELRADEXSqlBackupFile In oldItems
			m_FilesToRestore.Add(item)
		Next
	End Sub

	''' <summary>
	''' Shows the job log for the current ExecId.
	''' </summary>
	Private Sub LaunchJobLog()
		Dim TraceToken As Integer
		Try
			'Goes first in routine
			TraceToken = cSPI.MELRADEXEnter(ModuleName & "." & "JobLogCommand_Executed", EnterExitTraceLevels.Top)

			' With ExecId 57 the job log opens with /X57. Before any ExecId has been taken it
			' opens with /X0.
			Dim CommandLine As String = "/X0"
			If m_Execid <> -1 Then CommandLine = $"/X{m_Execid}"

			cSyncCommon.ShowJobLog(CommandLine)

		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
		Finally
			cSPI.MELRADEXExit(TraceToken)
		End Try
	End Sub


End Class

End Namespace
