' Wraps access to a SQL Server sync database through Entity Framework. A lazily built, cached
' entity connection string feeds CreateDBContext, and the database methods here use it to get a
' context with its timeout, logging and session settings already applied. Control-table numbers
' are handed out in blocks, with optimistic concurrency and an optional mod-11 check digit.
' CreateNewDatabase builds a database, its schema and its default rows. The provider connection
' string and provider name are shared across instances and must be set before any context is
' created. Most public methods are wrapped in paired enter and exit trace calls on cSPI.
Imports LandaRia
Imports System.Windows
Imports System.Data
Imports System.Data.Entity
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports WelreRix.EntityHelper
Imports System.Data.Entity.Core.EntityClient
Imports System.Data.SqlClient
Imports System.IO
Imports ElvaVo
Imports SPIStdBaseWLib

Partial Public Class SyncSQLDB
#Region "Data Members"
  Private Shared ModuleName As String = "SyncSQLDB"

  ''' <summary>
  ''' Applied by CreateDBContext as each new context's command timeout, in seconds. It is shared, so
  ''' a change affects every context created after it, in every instance.
  ''' </summary>
  Public Shared DefaultTimeout As Integer = 300

  Private m_LastConfigOpened As SureSyncDBConfig.DBConfigRow
  Private m_DeleteQueue As New List(Of DeleteJobRequest)
  Private m_DeleteWorkerThread As System.Threading.Thread
  Public BackgroundExceptions As New Queue(Of MELRADEXException)
  Friend SyncDBConfig As SureSyncDBConfig
  Private _SyncDBConfigFolder As String
  Private _DBInfoFolder As String
  Private _DBInfoFileNameStandard As String = "SureSyncDBConfig.xml"
  Private _DBInfoFileNameScheduler As String = "SureSyncSchedulerDBConfig.xml"
#Region "Themes"
  ''' <summary>
  ''' ***FOR INTERNAL DIAGNOSTIC USE ONLY***
  ''' </summary>
  ''' <remarks></remarks>
  Friend Shared Property g_WPFThemes As GalbeTec.WPFTheme
    Get
      ' Made here, at first use, when the constructor was given none: the constructor then names
      ' no WPF type and compiles where WPF is missing (Mono).
      If _g_WPFThemes Is Nothing Then
        _g_WPFThemes = New GalbeTec.WPFTheme(cSPI, Nothing, "")
      End If
      Return _g_WPFThemes
    End Get
    Set(value As GalbeTec.WPFTheme)
      _g_WPFThemes = value
    End Set
  End Property
  ''' <summary>
  ''' Shared backing store for g_WPFThemes. It stays Nothing until the constructor assigns a theme
  ''' or the getter first builds one.
  ''' </summary>
  Private Shared _g_WPFThemes As GalbeTec.WPFTheme
#End Region
#End Region

#Region "Entity Framework"
  ''' <summary>
  ''' If desired, the default connection string can be overridden. The property will be set to the connection string as it is created.
  ''' </summary>
  ''' <remarks></remarks>
  Public Shared Property DBProviderConnectionString As String

  ''' <summary>
  ''' Hides credentials before the string is logged. It keeps the text before "User ID=", adds "(SQL
  ''' credentials);", then skips the User ID segment and the segment after it. For example, "Data
  ''' Source=X;User ID=u;Password=p;Initial Catalog=D" becomes "Data Source=X;(SQL
  ''' credentials);Initial Catalog=D". A string without "User ID=" comes back unchanged.
  ''' </summary>
  Private Shared Function DisplayableConnectionString(ConnectionString As String) As String
    Dim idx As Integer
    idx = ConnectionString.IndexOf("User ID=")
    If idx < 0 Then
      Return ConnectionString
    End If
    Dim Result As String = If(idx > 0, ConnectionString.Substring(0, idx), "")
    Result += "(SQL credentials);"
    ' The first semicolon found ends the User ID segment and the second ends the following one.
    ' Whatever comes after both is appended; if either is missing, nothing more is added.
    idx = ConnectionString.IndexOf(";", idx)
    If idx > 0 Then
      idx += 1
      If idx < ConnectionString.Length Then
        idx = ConnectionString.IndexOf(";", idx)
        If idx > 0 Then
          idx += 1
          If idx < ConnectionString.Length Then
            Result += ConnectionString.Substring(idx)
          End If
        End If
      End If
    End If
    Return Result
  End Function

  ''' <summary>
  ''' DBProviderName can be set to database provider name other than "System.Data.SqlClient".
  ''' </summary>
  ''' <remarks></remarks>
  Private Shared Property DBProviderName As String = "System.Data.SqlClient"

  Private Shared ReadOnly Property IsSQLServer As Boolean
    Get
      ' An exact, case-sensitive comparison, so any other provider name or spelling counts as not
      ' SQL Server.
      Return (DBProviderName = "System.Data.SqlClient")
    End Get
  End Property

  Public Sub DisplayHelpTopic(Optional HelpTopicId As String = "")
    Dim Accessor As Integer
    Try
      Accessor = cSPI.MELRADEXEnter(ModuleName + ".DisplayHelpTopic", MELRADEXBase.EnterExitTraceLevels.Normal)
      'if help topic Id is ommitted or empty, reference ID 1 in the help. 
      If String.IsNullOrEmpty(HelpTopicId) Then
        HelpTopicId = "1"
      End If

      'This method logic is copied from the source code of Help.ShowHelp method located in assembly System.Windows.Forms, method ShowHelp(Control, String, HelpNavigator, Object)
      'The only difference is that we build the CHM file name from the Language-specific folder instead of the parent folder where the executable file is located.
      Dim LanguageName = System.Threading.Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName.ToLower
      ' Tries the help file for the current UI language first, e.g. AppPath & "de\" & ProductName
      ' & ".de.chm", and falls back to the file directly under AppPath if that one does not exist.
      Dim ChmFileName = AppPath & LanguageName & "\" + cSPI.ProductName & "." & LanguageName & ".chm"
      If Not File.Exists(ChmFileName) Then
        ChmFileName = AppPath & cSPI.ProductName + ".chm"
      End If
      ' The current directory is moved to the help file's folder before showing it. This changes
      ' the process-wide working directory for the rest of the run.
      System.Environment.CurrentDirectory = cSPI.MELRADEX_GetDirFromPath(ChmFileName, False)
      System.Windows.Forms.Help.ShowHelp(New System.Windows.Forms.Form, ChmFileName, System.Windows.Forms.HelpNavigator.TopicId, HelpTopicId)
    Catch ex As Exception
      ' Errors are reported through the theme helper and not rethrown, so a missing help file
      ' never stops the caller.
      g_WPFThemes.DebugNotify(ex, Nothing, "", "")
    Finally
      cSPI.MELRADEXExit(Accessor)
    End Try
  End Sub

  Private _PendingDeleteCount As Long
  Public Property PendingDeleteCount As Long
    Get
      Return _PendingDeleteCount
    End Get
    Private Set(value As Long)
      ' The event fires only when the value actually changes, so setting the same count twice
      ' raises it once.
      If value <> _PendingDeleteCount Then
        _PendingDeleteCount = value
        RaiseEvent PendingDeleteCountChanged(_PendingDeleteCount)
      End If
    End Set
  End Property
  Public Event PendingDeleteCountChanged As PendingDeleteCountChangedEventHandler

  Private _DbMRUList As ObservableCollection(Of DbMRUItem)
  Public ReadOnly Property DbMRUList As ObservableCollection(Of DbMRUItem)
    Get
      ' Built once, on first read, and cached. Later changes to the configuration are not
      ' reflected until a new instance is made.
      If _DbMRUList Is Nothing Then
        If SyncDBConfig Is Nothing Then
          LoadSyncDbConfig()
        End If
        '  Note that Config is a DataTable objects. And just like any datatable object you can initiate a linq query against it. If you have not seen this before, it is totally awesome! 
        Dim VarMRUList = From DBConfig In SyncDBConfig.DBConfig Order By DBConfig.LastAccess Descending Select New DbMRUItem With {.DatabaseName = DBConfig.DatabaseName, .DBConfigId = DBConfig.DBConfigId, .LastAccess = DBConfig.LastAccess, .Ordinal = 0, .Register1 = DBConfig.Register1, .Register2 = DBConfig.Register2, .SQLInstanceName = DBConfig.SQLInstanceName, .SQLFailoverPartner = DBConfig.FailoverPartner}
        Dim TempList As List(Of DbMRUItem) = VarMRUList.ToList
        Dim Count As Integer = TempList.Count
        ' Ordinals are 1-based and follow the LastAccess-descending order, so the most recently
        ' used database gets Ordinal 1.
        For i As Integer = 1 To Count
          TempList.Item(i - 1).Ordinal = i
        Next i

        _DbMRUList = New ObservableCollection(Of DbMRUItem)(TempList)

      End If
      Return _DbMRUList
    End Get
  End Property
  Private _EntityConnectionString As String

  Public Function CreateDBContext(Optional IsolationLevel As System.Data.IsolationLevel = IsolationLevel.ReadCommitted, Optional DeadlockPriority As Integer = 0, Optional SuspendExecutionStrategy As Boolean = False) As SureSyncEntities
    ' The entity connection string is built from the shared provider settings on first use and
    ' then reused. CreateNewDatabase clears the cache so that the next call rebuilds it.
    If Len(_EntityConnectionString) = 0 Then
      If Len(SyncSQLDB.DBProviderConnectionString) = 0 Then
        Throw New ApplicationException("You cannot access the database before setting DBProviderConnectionString.")
      ElseIf Len(SyncSQLDB.DBProviderName) = 0 Then
        Throw New ApplicationException("You cannot access the database before setting DBProviderName.")
      End If
      Dim efBuilder = New EntityConnectionStringBuilder
      With efBuilder
        ' Points Entity Framework at the SyncDBModel conceptual, storage and mapping resources
        ' embedded in the loaded assemblies.
        .Metadata = "res://*/SyncDBModel.csdl|res://*/SyncDBModel.ssdl|res://*/SyncDBModel.msl"
        .Provider = SyncSQLDB.DBProviderName
        .ProviderConnectionString = SyncSQLDB.DBProviderConnectionString
      End With
      _EntityConnectionString = efBuilder.ConnectionString
    End If

    Dim NewDBContext As SureSyncEntities
    NewDBContext = New SureSyncEntities(_EntityConnectionString)
    ' SQL text is routed to the activity log only when logging is active and the SQL-commands
    ' detail bit is set in DetailLevel.
    If cSPI.cMELRADEXLog.LogIsActive AndAlso (cSPI.cMELRADEXLog.DetailLevel And cSPI.cMELRADEXLog.lvlEnum.lvl_SqlCommands) <> 0 Then
      NewDBContext.Database.Log = AddressOf cSPI.cMELRADEXLog.mthActivityLogText
    End If
    NewDBContext.Database.CommandTimeout = DefaultTimeout
    ' Deadlock priority 0 and ReadCommitted are treated as the defaults and cost no extra round
    ' trip. Any other value issues a SET statement through the new context.
    If DeadlockPriority <> 0 Then
      SetDeadlockPriority(DeadlockPriority, NewDBContext)
    End If
    If IsolationLevel <> IsolationLevel.ReadCommitted Then
      SetIsolationLevel(IsolationLevel, NewDBContext)
    End If
    ' This is assigned through a type-qualified name on every call, not per context, so the value
    ' from the most recent call is the one in effect.
    WelreRix.MELRADEXEntityConfiguration.SuspendExecutionStrategy = SuspendExecutionStrategy
    If cSPI.cMELRADEXLog.LogIsActive Then
      cSPI.cMELRADEXLog.InsertMsg($"Created MFTEntitiesContext. {NameOf(DefaultTimeout)}={DefaultTimeout:n0}, {NameOf(DeadlockPriority)}={DeadlockPriority:n0}, {NameOf(SuspendExecutionStrategy)}={SuspendExecutionStrategy}, {NameOf(IsolationLevel)}={IsolationLevel}", True, True)
    End If

    Return NewDBContext
  End Function

  Public Sub SetDeadlockPriority(ByVal DeadlockPriority As Integer, ByVal EntitiesContext As SureSyncEntities)
    ' The integer is concatenated directly into the SET statement. The value 5, for example,
    ' produces "SET DEADLOCK_PRIORITY 5".
    ExecuteSqlCommand(EntitiesContext, "SET DEADLOCK_PRIORITY " & DeadlockPriority)
  End Sub
  Public Sub SetIsolationLevel(ByVal IsolationLevel As IsolationLevel, ByVal EntitiesContext As SureSyncEntities)
    Select Case IsolationLevel
      Case IsolationLevel.ReadCommitted
        ExecuteSqlCommand(EntitiesContext, "SET TRANSACTION ISOLATION LEVEL READ COMMITTED")
      Case IsolationLevel.ReadUncommitted
        ExecuteSqlCommand(EntitiesContext, "SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED")
      Case IsolationLevel.RepeatableRead
        ExecuteSqlCommand(EntitiesContext, "SET TRANSACTION ISOLATION LEVEL REPEATABLE READ")
      Case IsolationLevel.Serializable
        ExecuteSqlCommand(EntitiesContext, "SET TRANSACTION ISOLATION LEVEL SERIALIZABLE")
      Case IsolationLevel.Snapshot
        ExecuteSqlCommand(EntitiesContext, "SET TRANSACTION ISOLATION LEVEL SNAPSHOT")
      ' Chaos, Unspecified and any other level are only logged, never thrown. The context keeps
      ' its current isolation level.
      Case Else
        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"{NameOf(IsolationLevel)}={IsolationLevel} is unsupported. ", True, True)
    End Select
  End Sub
#End Region

#Region "Database Info"
  ''' <summary>
  ''' Return <see cref="DBGuid"/> if present, or <see cref="Guid.Empty"/> if not.
  ''' </summary>
  ''' <remarks></remarks>
  Public ReadOnly Property DBGuid As Guid
    Get
      ' Guid.Empty doubles as "not looked up yet". While the database has no stored guid, every
      ' read repeats the ControlValueGet lookup.
      If _DBGuid = Guid.Empty Then  'if we have not found the guid before ...
        _DBGuid = ControlValueGet("DatabaseGuid", _DBGuid)  ' ... find it (or determine there is no guid).
      End If
      Return _DBGuid
    End Get
  End Property
  Private _DBGuid As Guid = Guid.Empty

  ''' <summary>
  ''' Returns the next number for ItemName and reserves a block of Increment numbers in the control
  ''' table. The last reserved number comes back in EndOfRange, and LastNumAllocated is set to the
  ''' returned number. Pass both back on later calls to draw from the block without touching the
  ''' database. For example, if the stored value is 100 and Increment is 10, the call returns 101,
  ''' sets EndOfRange to 110 and stores 110. Passing 101 and 110 back then yields 102 through 109
  ''' from the block.
  ''' </summary>
  Public Function ControlNumIncrement(ItemName As String, Optional Increment As Integer = 1, Optional Mod11 As Boolean = False, Optional ByRef LastNumAllocated As Long = 0, Optional ByRef EndOfRange As Long = 0) As Long
    ' A Static local in an instance method is per instance. This unnamed mutex therefore
    ' serializes calls on one object within the process only. Other instances and other processes
    ' rely on the conditional UPDATE below.
    Static g_Mutex_ControlNumIncrement As New System.Threading.Mutex
    Dim Accessor As Integer
    Dim ReturnNum As Long = 0
    Try
      g_Mutex_ControlNumIncrement.WaitOne()
      Accessor = cSPI.MELRADEXEnter(ModuleName + ".ControlNumIncrement", MELRADEXBase.EnterExitTraceLevels.Normal)
      If LastNumAllocated <> 0 AndAlso EndOfRange <> 0 Then  'Used allocated numbers which are in a cache until exhausted
        If Mod11 Then
          ReturnNum = CheckDigitMod11Next(LastNumAllocated)
        Else
          ReturnNum = LastNumAllocated + 1
        End If
        ' A number reaching EndOfRange is not served from the block. Control falls through to the
        ' database, which reserves a new block starting after the stored value. With EndOfRange
        ' 110, the call that would produce 110 fetches 111 instead.
        If ReturnNum < EndOfRange Then
          ' Exit Try still runs the Finally block, so LastNumAllocated is updated and the mutex is
          ' released on this path too.
          Exit Try
        End If
      End If
      Do

        Using EntitiesContext = CreateDBContext()
          Dim ItemDB = ExecuteLinqQuery(Of MELRADEX_Control)(Function() (From ControlItem In EntitiesContext.MELRADEX_Controls Where ControlItem.ItemName = ItemName).FirstOrDefault, "ControlItem")

          If ItemDB Is Nothing Then
            ItemDB = New MELRADEX_Control With {.ItemName = ItemName, .BigIntValue = 0, .AlterUser = "", .ItemDescription = "", .StringValue = ""}
            EntitiesContext.MELRADEX_Controls.Add(ItemDB)
            ' Before the value can grow past Int32.MaxValue, the counter wraps back to 1. The
            ' numbers after that restart from 2, or from the next valid check-digit number.
            If ItemDB.BigIntValue >= Int32.MaxValue - Increment Then ItemDB.BigIntValue = 1
            If Mod11 Then
              ItemDB.BigIntValue = CheckDigitMod11Next(CInt(ItemDB.BigIntValue))
            Else
              ItemDB.BigIntValue += 1
            End If
            ReturnNum = CInt(ItemDB.BigIntValue)
            EndOfRange = (ReturnNum + Increment) - 1
            ' A zero or negative Increment would give an end below the returned number. The end is
            ' clamped so that the block holds exactly one number.
            If EndOfRange < ReturnNum Then EndOfRange = ReturnNum
            ItemDB.BigIntValue = EndOfRange
            ItemDB.AlterDate = Date.UtcNow
            ItemDB.AlterUser = SPIBaseW.UserAndMachineNames
            SaveChanges(EntitiesContext)
            Exit Do
          Else
            Dim BigVal = ItemDB.BigIntValue
            ' BigVal keeps the value as read, for the concurrency check in the UPDATE below.
            If ItemDB.BigIntValue >= Int32.MaxValue - Increment Then ItemDB.BigIntValue = 1
            If Mod11 Then
              ItemDB.BigIntValue = CheckDigitMod11Next(CInt(ItemDB.BigIntValue))
            Else
              ItemDB.BigIntValue += 1
            End If
            ReturnNum = CInt(ItemDB.BigIntValue)
            EndOfRange = (ReturnNum + Increment) - 1
            If EndOfRange < ReturnNum Then EndOfRange = ReturnNum
            ItemDB.BigIntValue = EndOfRange
            ItemDB.AlterDate = Date.UtcNow
            ItemDB.AlterUser = SPIBaseW.UserAndMachineNames
            ' Optimistic concurrency: the row is written only if BigIntValue still equals the
            ' value read. If another writer got there first, zero rows change and the loop retries
            ' with a fresh context and a fresh read.
            Dim SQLSaved = ExecuteSqlCommand(EntitiesContext, "Update SPI_Controls Set BigIntValue=@P0, AlterDate=@P1, AlterUser=@P2 Where ItemName=@P3 and BigIntValue=@P4 ", ItemDB.BigIntValue, ItemDB.AlterDate, ItemDB.AlterUser, ItemName, BigVal)
            If SQLSaved > 0 Then Exit Do
          End If
        End Using 'EntitiesContext used only for getting the control item
      Loop
    Catch ex As Exception
      SPI_AssertErrAttach(ex, "", "")
      Throw
    Finally
      ' Runs on every exit path, including the cached one, so the caller's LastNumAllocated always
      ' ends up as the number returned.
      LastNumAllocated = ReturnNum
      If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Returning {NameOf(ItemName)}={ItemName}, NextNum={LastNumAllocated:n0}, {NameOf(EndOfRange)}={EndOfRange:n0}", True, True)
      cSPI.MELRADEXExit(Accessor)
      g_Mutex_ControlNumIncrement.ReleaseMutex()
    End Try
    Return ReturnNum
  End Function
  ''' <summary>
  ''' Takes a number that already ends in its check digit, drops that digit, and steps the base up
  ''' until a base has a valid mod-11 digit. For example, 1236 gives base 123, then 124, which
  ''' yields 1244. An input of 0 gives base 1, which yields 19.
  ''' </summary>
  Private Function CheckDigitMod11Next(WithCheckDigit As Long) As Long
    Dim NextNum = WithCheckDigit \ 10
    Dim Result As Long
    Do
      NextNum += 1
      Result = CheckDigitMod11(NextNum)
    Loop While Result <= 0
    Return Result
  End Function
  ''' <summary>
  ''' Weights the digits from the right with 2, 3 up to 9, then restarts at 2. The check digit is 11
  ''' minus the sum mod 11. For example, 123 gives 3*2 + 2*3 + 1*4 = 16, 16 mod 11 = 5, and check
  ''' digit 6, so the result is 1236. A result of 10 or 11 has no single digit and returns 0, which
  ''' CheckDigitMod11Next treats as "try the next base".
  ''' </summary>
  Private Function CheckDigitMod11(WithoutCheckDigit As Long) As Long
    Dim Temp As Long = WithoutCheckDigit
    Dim Multiple As Integer = 2, Product As Long = 0
    Dim Remainder As Long
    Do Until Temp = 0
      Remainder = Temp Mod 10
      Product += Remainder * Multiple
      Multiple += 1
      If Multiple > 9 Then Multiple = 2
      Temp = Temp \ 10
    Loop
    Remainder = 11 - (Product Mod 11)
    If Remainder > 9 Then
      Return 0
    Else
      Return WithoutCheckDigit * 10 + Remainder
    End If
  End Function

  Public Function SaveChanges(EntitiesContext As SureSyncEntities) As Integer
    ' Captures the frame two levels up, the code that called this method, so the helper can report
    ' where the save came from.
    Dim CallerFrame As String = MELRADEXBase.StackFrame(True, 2)
    Return WelreRix.EntityHelper.SaveChanges(EntitiesContext, DBProviderConnectionString, CallerFrame)
  End Function
#End Region

#Region "Constructor"
  Public Sub New(clsSPI As MELRADEXBase, Optional clsWPFThemes As GalbeTec.WPFTheme = Nothing, Optional DBConnectionString As String = "")
    ' cSPI is assigned before the Try, because the enter call and the Finally exit both use it.
    cSPI = clsSPI
    Dim Accessor As Integer
    Try
      Accessor = cSPI.MELRADEXEnter(ModuleName + ".New", MELRADEXBase.EnterExitTraceLevels.Normal)
      cSPI.TraceDLLVersion()
      SetMELRADEXCommon(clsSPI)
      ' Nothing is allowed here. The g_WPFThemes getter then builds a default theme on first use.
      g_WPFThemes = clsWPFThemes
      If Len(DBConnectionString) > 0 Then
        ' This writes the shared property's backing field, so the connection string applies to
        ' every instance in the process.
        _DBProviderConnectionString = DBConnectionString
      End If
      Exit Sub
    Catch ex As Exception
      SPI_AssertErrAttach(ex, "", "")
      Throw
    Finally
      cSPI.MELRADEXExit(Accessor)
    End Try
  End Sub

  Public ReadOnly Property SQLDatabaseName As String
    Get
      If Len(DBProviderConnectionString) = 0 Then Return ""
      ' The string is parsed again on each read. These properties return "" only when no
      ' connection string is set.
      Dim SqlBuilder = New System.Data.SqlClient.SqlConnectionStringBuilder(DBProviderConnectionString)
      Return SqlBuilder.InitialCatalog
    End Get
  End Property

  Public ReadOnly Property SQLServerName As String
    Get
      If Len(DBProviderConnectionString) = 0 Then Return ""
      Dim SqlBuilder = New System.Data.SqlClient.SqlConnectionStringBuilder(DBProviderConnectionString)
      Return SqlBuilder.DataSource
    End Get
  End Property

  Public ReadOnly Property SQLFailoverPartner As String
    Get
      If Len(DBProviderConnectionString) = 0 Then Return ""
      Dim SqlBuilder = New System.Data.SqlClient.SqlConnectionStringBuilder(DBProviderConnectionString)
      Return SqlBuilder.FailoverPartner
    End Get
  End Property

  Public Property Register1 As String
  Public Property Register2 As String

#End Region

#Region "Database Schema and Setup"
  Friend Sub CreateNewDatabase(SQLInstanceName As String, DatabaseName As String, DatabasePath As String, Register1 As String, Register2 As String, FailoverServer As String, ParentWindow As Window)
    Dim Accessor As Integer
    Try
      Accessor = cSPI.MELRADEXEnter(ModuleName + ".CreateNewDatabase", MELRADEXBase.EnterExitTraceLevels.Normal)
      ' Resets the cached guid so that DBGuid looks it up again once the new database has one.
      _DBGuid = Guid.Empty
      Dim DBConnectionBuilder As New SqlConnectionStringBuilder
      With DBConnectionBuilder
        .ApplicationName = "EntityFramework"
        .DataSource = SQLInstanceName
        .FailoverPartner = FailoverServer
        .InitialCatalog = DatabaseName
        .MultipleActiveResultSets = True ' Avoid problems with deferred execution of Linq ToList queries and SaveChanges within While query.Read statements.
        ' A non-empty Register2 selects SQL authentication, with Register1 as the user and
        ' Register2 as the password. Otherwise Windows integrated security is used.
        If Len(Register2) > 0 Then
          .IntegratedSecurity = False
          .UserID = Register1
          .Password = Register2
        Else
          .IntegratedSecurity = True
        End If
      End With
      DBProviderConnectionString = DBConnectionBuilder.ConnectionString
      ' Clears the cached entity string so that CreateDBContext rebuilds it from the connection
      ' string just set.
      _EntityConnectionString = ""
      DBConnectionBuilder = Nothing
      Using EntitiesContext As SureSyncEntities = CreateDBContext()
        If Not EntitiesContext.Database.Exists() Then
          ' Connects without an initial catalog, because the target database does not exist yet
          ' and CREATE DATABASE must run from another database.
          Dim MasterDbConnectionBuilder As New SqlConnectionStringBuilder
          With MasterDbConnectionBuilder
            .ApplicationName = "EntityFramework"
            .DataSource = SQLInstanceName
            If Len(Register2) > 0 Then
              .IntegratedSecurity = False
              .UserID = Register1
              .Password = Register2
            Else
              .IntegratedSecurity = True
            End If
          End With
          Using MasterDbConnection As New SqlConnection(MasterDbConnectionBuilder.ConnectionString)
            MasterDbConnection.Open()
            ' The name is bracket-escaped for the identifier and quote-escaped for the file
            ' logical names, so odd characters in the name cannot break the statement.
            Dim QuotedDatabaseName As String = DatabaseName.Replace("]", "]]")
            Dim DatabaseNameLiteral As String = DatabaseName.Replace("'", "''")
            ' The log file path is DatabasePath minus its last four characters, plus "_log.ldf".
            ' For example, "C:\Data\Sync.mdf" becomes "C:\Data\Sync_log.ldf". DatabasePath must
            ' therefore be at least four characters long.
            Using CreateDBCommand As New SqlCommand(String.Format("CREATE DATABASE [{0}] ON PRIMARY (NAME = '{1}', FILENAME='{2}', FILEGROWTH = 50MB) LOG ON (NAME = '{1}_Log', FILENAME = '{3}', SIZE = 20, FILEGROWTH = 20%) COLLATE Latin1_General_CI_AS_KS_WS ", QuotedDatabaseName, DatabaseNameLiteral, DatabasePath.Replace("'", "''"), (DatabasePath.Substring(0, DatabasePath.Length - 4) & "_log.ldf").Replace("'", "''")), MasterDbConnection)
              CreateDBCommand.ExecuteNonQuery()
            End Using
            Using AutoCloseOff As New SqlCommand(String.Format("ALTER DATABASE [{0}] SET AUTO_CLOSE OFF WITH ROLLBACK AFTER 30 SECONDS", QuotedDatabaseName), MasterDbConnection)
              AutoCloseOff.ExecuteNonQuery()
            End Using
            Using AutoShrinkOff As New SqlCommand(String.Format("ALTER DATABASE [{0}] SET AUTO_SHRINK OFF WITH ROLLBACK AFTER 30 SECONDS", QuotedDatabaseName), MasterDbConnection)
              AutoShrinkOff.ExecuteNonQuery()
            End Using
          End Using
        Else
          Using ExistingDb As New SqlConnection(DBProviderConnectionString)
            ExistingDb.Open()
            ' An existing database is accepted only if it has no user tables apart from those
            ' whose names begin with "sys". Otherwise creation stops with an error rather than
            ' mixing schemas.
            Using CheckUserTable As New SqlCommand("select count(*) from sys.Tables where type='U' and name not like 'sys%'", ExistingDb)
              If CInt(CheckUserTable.ExecuteScalar()) > 0 Then
                Throw New MELRADEXException(cSPI, Nothing, 0, String.Format("The database ({0}, {1}) contains user tables and cannot be used. ", SQLInstanceName, DatabaseName), MELRADEXBase.EventSeverity.Error, MELRADEXBase.EventCategory.Database, "")
              End If
            End Using
          End Using
        End If

        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Creating tables and schema for connection: " & DisplayableConnectionString(DBProviderConnectionString), True, True)
        ' The model's own DDL script is then run directly. This creates the tables whether or not
        ' Initialize created them.
        EntitiesContext.Database.Initialize(True)
        Using NewDBConnection As New SqlClient.SqlConnection(DBProviderConnectionString)
          Dim s As String = CType(EntitiesContext, System.Data.Entity.Infrastructure.IObjectContextAdapter).ObjectContext.CreateDatabaseScript
          NewDBConnection.Open()
          If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Creating tables:" + Environment.NewLine + s, True, True)
          Using cmd As New SqlClient.SqlCommand(s, NewDBConnection)
            cmd.ExecuteNonQuery()
          End Using
        End Using

        ' Switches these name and path columns to a binary collation, so comparisons on them are
        ' case- and accent-sensitive, unlike the database default set at creation.
        ExecuteSqlCommand(EntitiesContext, "ALTER TABLE FileActions ALTER COLUMN [FileName] [nvarchar](255) COLLATE Latin1_General_BIN2 NOT NULL ")
        ExecuteSqlCommand(EntitiesContext, "ALTER TABLE FileActions ALTER COLUMN [FileNameKey] [nvarchar](255) COLLATE Latin1_General_BIN2 NOT NULL ")

        ExecuteSqlCommand(EntitiesContext, "ALTER TABLE QueuedScans ALTER COLUMN [RelativeScanPathKey] [nvarchar](400) COLLATE Latin1_General_BIN2 NOT NULL ")
        ExecuteSqlCommand(EntitiesContext, "ALTER TABLE QueuedScans ALTER COLUMN [RelativeScanPath] [nvarchar](MAX) COLLATE Latin1_General_BIN2 NOT NULL ")

        ' Runs the embedded DBInitialize script. The default folders, priorities and archive rules
        ' are then created on the same new database.
        Dim s1 As String = My.Resources.DBInitialize
        ExecuteSQLScript(s1, EntitiesContext)
        CreateDesktopFoldersTable()
        CreateDefaultPriorities()
        CreateDefaultArchiveRules()
      End Using
      ' These run after the context is disposed, while the new connection string is still set.
      ' They store the schema version, a fresh database guid and the product name.
      ControlValueSet("DBVersion", CurrentDbVersion)
      ControlValueSet("DatabaseGuid", Guid.NewGuid)
      ControlValueSet("ProductName", cSPI.ProductName)

    Catch ex As Exception
      SPI_AssertErrAttach(ex, "", "")
      Throw
    Finally
      ' The shared connection string is cleared on success and on failure, so the SQL* properties
      ' return "" afterwards. The cached entity string is not cleared, however, so CreateDBContext
      ' keeps connecting to the new database until something resets that cache.
      DBProviderConnectionString = ""
      cSPI.MELRADEXExit(Accessor)
    End Try
  End Sub

#End Region

End Class
