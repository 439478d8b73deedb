' Stores the list of database configurations in an XML file, and opens, checks and upgrades the
' SQL Server database that one of those entries describes. ValidateDB chooses a configuration row
' from an MRU item, from the most recently used row, or from an open dialog. It then recovers the
' stored credentials, builds a connection string with ProviderConnectionString, tests the
' connection and checks the stored schema version. After that it saves the configuration through
' SaveSyncDbConfig and rebuilds DbMRUList. Failures loop back to the dialog when prompting is
' allowed and otherwise become the returned error. SaveSyncDbConfig keeps one .bak copy of the
' previous file when any setting other than the access time changes.
Imports LandaRia.MELRADEXBase
Imports LandaRia.Windows.Services
Imports System.Data.SqlClient

Imports System.Threading
Imports System.IO
Imports SureSyncLib
Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Controls
Imports GalbeTec
Imports System.Data.Common.CommandTrees.ExpressionBuilder
Imports System.Xaml
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.ComponentModel
Imports System.Security.Principal
Imports SPILicenseLib.SPICrypto
Imports System.Linq
Imports System.Data.Entity.Core.EntityClient
Imports System.Data.Common
Imports System.Data.Entity
Imports System.Data.Entity.Core
Imports System.Data.Entity.Core.Metadata.Edm
Imports System.Data.Entity.Core.Objects
Imports System.Data.Entity.Core.Mapping

Public Partial Class SyncSQLDB

    ''' <summary>
    ''' Schema version the code expects. ValidateDB raises a version 90 or 91 database to this value
    ''' one step at a time and rejects any other mismatch.
    ''' </summary>
    Private Const CurrentDbVersion As Int32 = 92

    ''' <summary>
    ''' Worked out on first use and cached in _SyncDBConfigFolder. When the running executable is
    ''' MFTUTIL.EXE (compared case-insensitively), a fixed subfolder of the shared data folder is
    ''' used. Otherwise the per-product-version shared folder is used. DBInfoFileName is appended
    ''' with no separator, so the folder string must end in a backslash.
    ''' </summary>
    Private ReadOnly Property SyncDBConfigFolder As String
        Get
            If _SyncDBConfigFolder Is Nothing Then
                If cSPI.MELRADEX_GetFileFromPath(Process.GetCurrentProcess().MainModule.FileName).ToUpperInvariant() = "MFTUTIL.EXE" Then
                    _SyncDBConfigFolder = cSPI.SharedDataFolder & "\BravaDor\SureSync9\"
                Else
                    _SyncDBConfigFolder = cSPI.SharedDataFolderForProductVersion
                End If
            End If
            Return _SyncDBConfigFolder
        End Get
    End Property

    ''' <summary>
    ''' Writes SyncDBConfig to the configuration XML file. An existing file is left alone when the
    ''' dataset reports no pending changes. An existing file is first moved to a single .bak copy
    ''' when ConfigToOpen is Nothing or when that modified row differs in any column other than
    ''' LastAccess. A file that does not exist yet is always written.
    ''' </summary>
    Public Sub SaveSyncDbConfig(ConfigToOpen As SureSyncDBConfig.DBConfigRow)
        Dim ProcName As String = ModuleName & ".SaveSyncDbConfig"
        Dim CallEnter As Int32
        Try
            CallEnter = cSPI.MELRADEXEnter(ProcName, EnterExitTraceLevels.Minimum)
            Dim mydbl = DbMRUList
            Dim syncConfigFilePath As String = SyncDBConfigFolder & DBInfoFileName
            If Not Directory.Exists(SyncDBConfigFolder) Then
                Directory.CreateDirectory(SyncDBConfigFolder)
            End If
            If File.Exists(syncConfigFilePath) Then
                ' Exit Sub still runs the Finally block, so the enter/exit trace stays balanced.
                If Not SyncDBConfig.HasChanges Then
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("No changes are present in the configuration file. ", True, True)
                    End If
                    Exit Sub
                End If
                Dim Replacing As Boolean = False

                If ConfigToOpen Is Nothing Then
                    Replacing = True
                Else
                    ' Only a row in the Modified state is compared. An Added or Unchanged row
                    ' never causes a backup, so a new entry overwrites the file in place.
                    If ConfigToOpen.RowState = DataRowState.Modified Then
                        For Each col As DataColumn In SyncDBConfig.DBConfig.Columns
                            ' Changes to LastAccess are ignored, so simply reopening a database
                            ' does not rotate the backup.
                            If col.ColumnName <> "LastAccess" Then
                                ' A DBNull in either the original or the current version counts as
                                ' a change, even when both are null.
                                If IsDBNull(ConfigToOpen(col, DataRowVersion.Original)) OrElse IsDBNull(ConfigToOpen(col)) Then
                                    Replacing = True
                                    Exit For
                                Else
                                    ' Values are compared in their displayed text form, so two
                                    ' values that render the same are treated as equal.
                                    If DisplayObject(ConfigToOpen(col)) <> DisplayObject(ConfigToOpen(col, DataRowVersion.Original)) Then
                                        Replacing = True
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If

                If Replacing Then
                    ' Move the last one to a backup
                    If File.Exists(syncConfigFilePath & ".bak") Then
                        File.Delete(syncConfigFilePath & ".bak")
                    End If
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg($"Saving backup DB configuration to {syncConfigFilePath & ".bak"}", True, True)
                    End If
                    File.Move(syncConfigFilePath, syncConfigFilePath & ".bak")
                End If

            End If

            ' AcceptChanges must come after the comparison above, because that comparison reads
            ' DataRowVersion.Original. It also removes rows marked Deleted and makes HasChanges
            ' False for the next call.
            SyncDBConfig.AcceptChanges()
            ForceAllUTCTimes(SyncDBConfig)

            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg($"Saving updated DB configuration to {syncConfigFilePath}", True, True)
            End If
            ' IgnoreSchema writes only the data, so reading the file back depends on the typed
            ' dataset's own schema.
            SyncDBConfig.WriteXml(syncConfigFilePath, XmlWriteMode.IgnoreSchema)

        Catch ex As Exception
            ' The error is attached and then rethrown unchanged. The Finally block still closes
            ' the trace.
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(CallEnter)
        End Try
    End Sub

    ''' <summary>
    ''' The SQL Server connection string for a configured database and its decoded credentials.
    ''' </summary>
    Friend Shared Function ProviderConnectionString(DBInfo As SureSyncDBConfig.DBConfigRow, User1 As String, Pwd1 As String) As String
            With New SqlConnectionStringBuilder
                .ApplicationName = "EntityFramework"
                .DataSource = DBInfo.SQLInstanceName
                .FailoverPartner = If(DBInfo.FailoverPartner, "")
                .InitialCatalog = DBInfo.DatabaseName
                .MultipleActiveResultSets = True
                If Len(Pwd1) > 0 Then
                    .IntegratedSecurity = False
                    .UserID = User1
                    .Password = Pwd1
                Else
                    .IntegratedSecurity = True
                End If
                Return .ConnectionString
            End With
    End Function

    ''' <summary>
    ''' Validate and open if needed the DB.
    ''' </summary>
    Public Function ValidateDB(Options As ValidateDB_Options, Optional MRUItem As DbMRUItem = Nothing, Optional ParentWindow As System.Windows.Window = Nothing) As MELRADEXException
        ' Errors are returned, not thrown. Every exception inside the Try ends up in AuditErr, and
        ' Nothing means the database is open and validated.
        Dim AuditErr As MELRADEXException = Nothing

        ' Kept so the Finally block can restore the previous connection string when this attempt
        ' fails.
        Dim SaveDBProviderConnectionString As String = DBProviderConnectionString

        Dim Lic As SPILicenseLib.SPILicense = New SPILicenseLib.SPILicense(cSPI)

        Dim CallEnter As Int32

        Try
            Dim ProcName As String = ModuleName & ".ValidateDB"

            CallEnter = cSPI.MELRADEXEnter(ProcName, EnterExitTraceLevels.Minimum)

            ' Force non-valid
            _DBGuid = Guid.Empty

            If Len(DBProviderName) = 0 Then
                Throw New ApplicationException("You cannot access the database before setting DBProviderName.")
            End If

            ' ForcePrompt always implies PromptOnError, so a forced dialog can also report errors
            ' interactively.
            If (Options And ValidateDB_Options.ForcePrompt) <> 0 Then
                Options = Options Or ValidateDB_Options.PromptOnError
            End If
            'Don't force prompts in non-interactive sessions
            If Environment.UserInteractive = False Then
                ' In a non-interactive session the dialog-related flags are stripped, so every
                ' failure throws instead of prompting. Example: ForcePrompt Or CreateNewDB becomes
                ' 0.
                Options = Options And Not (ValidateDB_Options.ForcePrompt Or ValidateDB_Options.PromptOnError Or ValidateDB_Options.CreateNewDB)
            End If

            If SyncDBConfig Is Nothing Then
                LoadSyncDbConfig()
            End If

            Dim DBInfo As SureSyncDBConfig.DBConfigRow = Nothing

            If Not MRUItem Is Nothing Then
                ' An empty id means an unsaved entry, so a fresh id is assigned.
                ' NewDBConfigRow creates a row that is not yet in the table; it is added once
                ' the database has opened.
                If MRUItem.DBConfigId = Guid.Empty Then
                    ' The very first entry, added while the table is empty, opens the dialog
                    ' whenever a user interface is available. This can add ForcePrompt back even
                    ' after the non-interactive stripping above.
                    If SyncDBConfig.DBConfig.Count = 0 Then
                        If Not cSPI.NoUserInterface Then
                            Options = Options Or ValidateDB_Options.ForcePrompt
                        End If
                    End If
                    DBInfo = SyncDBConfig.DBConfig.NewDBConfigRow
                    DBInfo.CertFindType = X509FindType.FindByThumbprint
                    DBInfo.CertMatchValue = ""
                    DBInfo.DatabaseName = MRUItem.DatabaseName
                    DBInfo.DBConfigId = Guid.NewGuid
                    DBInfo.FailoverPartner = MRUItem.SQLFailoverPartner
                    DBInfo.Flags = 0
                    DBInfo.LastAccess = Date.UtcNow
                    DBInfo.Register1 = MRUItem.Register1
                    DBInfo.Register2 = MRUItem.Register2
                    DBInfo.SQLInstanceName = MRUItem.SQLInstanceName
                Else
                    Dim q = From c As SureSyncDBConfig.DBConfigRow In SyncDBConfig.DBConfig
                            Where c.DBConfigId = MRUItem.DBConfigId
                            Select c
                    ' If the id is no longer in the table (for example, after pruning), the entry
                    ' is rebuilt as a detached row that keeps the MRU item's id.
                    DBInfo = q.FirstOrDefault
                    If DBInfo Is Nothing Then
                        DBInfo = SyncDBConfig.DBConfig.NewDBConfigRow
                        DBInfo.CertFindType = X509FindType.FindByThumbprint
                        DBInfo.CertMatchValue = ""
                        DBInfo.DatabaseName = MRUItem.DatabaseName
                        DBInfo.DBConfigId = MRUItem.DBConfigId
                        DBInfo.FailoverPartner = MRUItem.SQLFailoverPartner
                        DBInfo.Flags = 0
                        DBInfo.LastAccess = Date.UtcNow
                        DBInfo.Register1 = MRUItem.Register1
                        DBInfo.Register2 = MRUItem.Register2
                        DBInfo.SQLInstanceName = MRUItem.SQLInstanceName
                    Else
                        DBInfo.LastAccess = Date.UtcNow
                    End If
                End If
            Else
                Dim q = From c As SureSyncDBConfig.DBConfigRow In SyncDBConfig.DBConfig
                        Order By c.LastAccess Descending
                        Select c
                ' Without an MRU item, the row with the latest LastAccess is used. An empty table
                ' gives Nothing.
                DBInfo = q.FirstOrDefault
            End If

            If DBInfo Is Nothing Then
                ' Having no configuration at all is fatal unless prompting is allowed, in which
                ' case the dialog is forced.
                If (Options And ValidateDB_Options.PromptOnError) = 0 Then
                    Throw New MELRADEXException(cSPI, Nothing, 0, "No database has been configured. ",
                            EventSeverity.Error,
                            EventCategory.Configuration, "")
                Else
                    Options = Options Or ValidateDB_Options.ForcePrompt
                End If
            End If

            If DBInfo IsNot Nothing Then
                ' A missing certificate setting falls back to the machine subject name.
                ' Example: computer HOST1 gives "CN=SPISureSync-HOST1, O=BravaDor".
                If DBInfo.IsCertMatchValueNull OrElse Len(DBInfo.CertMatchValue) = 0 OrElse DBInfo.IsCertFindTypeNull Then
                    DBInfo.CertFindType = X509FindType.FindBySubjectDistinguishedName
                    DBInfo.CertMatchValue = String.Format("CN={0}, O=BravaDor", "SPISureSync-" & SPIStdBaseWLib.MachineName.LocalMachine.ComputerName)
                End If
            End If

            ' Sets a four-minute window in which severe SQL errors are retried automatically even
            ' without prompting.
            Dim FailoverStart As Date = Date.UtcNow
            Dim FailoverStop As Date = FailoverStart.AddMinutes(4)

SearchAgain:

            ' Each pass clears both connection strings so that values from a failed pass do not
            ' carry over.
            _EntityConnectionString = Nothing
            DBProviderConnectionString = ""

            ' When the program is terminating, AuditErr is set and the connection attempt is
            ' skipped by jumping to NoAudit.
            If cSPI.MELRADEX_TerminateProgram Then
                AuditErr = New MELRADEXException(cSPI, Nothing, 0, "Program is terminating.",
                        EventSeverity.Information,
                        EventCategory.AppShutdown, "")
                GoTo NoAudit
            End If

            ' Applied again on every pass because the retry paths below add ForcePrompt before
            ' jumping back.
            If (Options And ValidateDB_Options.ForcePrompt) <> 0 Then
                Options = Options Or ValidateDB_Options.PromptOnError
            End If
            Dim User As String = ""
            Dim Pwd As String = ""
            ' The dialog returns the chosen or created row and can fill User and Pwd. Cancelling
            ' throws, and that exception becomes the returned error.
            If (Options And ValidateDB_Options.ForcePrompt) <> 0 OrElse (Options And ValidateDB_Options.CreateNewDB) <> 0 Then
                Dim dlg As New OpenDatabase
                If Not ParentWindow Is Nothing Then
                    dlg.Owner = ParentWindow
                Else
                    dlg.WindowStartupLocation = WindowStartupLocation.CenterScreen
                End If
                DBInfo = dlg.OpenOrCreateDatabase(User, Pwd, Me)
                If DBInfo Is Nothing Then
                    Throw New MELRADEXException(cSPI, Nothing, 0, "Database open dialog was canceled. ",
                        EventSeverity.Information,
                        EventCategory.Configuration, "")
                End If
            End If

            Dim User1 As String = ""
            Dim Pwd1 As String = ""

            ' The stored credential fields are copied as they are. They are replaced below only
            ' when the dialog supplied a new password.
            Register1 = DBInfo.Register1
            Register2 = DBInfo.Register2

            If Len(DBInfo.Register1) > 0 Then
                ' A Register1 value beginning with "*7" marks credentials encrypted to a
                ' certificate in the LocalMachine store. Any other non-empty value is translated
                ' with the symmetric routine.
                If DBInfo.Register1.StartsWith("*7") Then

                    Dim Subject = "SPISureSync-" & SPIStdBaseWLib.MachineName.LocalMachine.ComputerName

                    Dim findType As X509FindType = DBInfo.CertFindType
                    Dim findValue As String = DBInfo.CertMatchValue
                    If findType = X509FindType.FindByTimeExpired Then
                        ' Force change for old style certificate which had an issue.
                        findType = X509FindType.FindBySubjectDistinguishedName
                        findValue = $"CN={Subject}, O=BravaDor"
                    End If
                    Dim Cert = SPILicenseLib.CertificateCreator.FindCert(StoreLocation.LocalMachine, findValue, findType)
                    Dim RSAPRoviderXml As String

                    ' When the certificate is missing, an administrator who can be prompted is
                    ' sent back to the dialog to supply credentials again. Everyone else gets an
                    ' error.
                    If Cert Is Nothing Then
                        If (Options And ValidateDB_Options.PromptOnError) <> 0 Then
                            Dim WindowsID As WindowsIdentity = WindowsIdentity.GetCurrent
                            Dim p As WindowsPrincipal = New WindowsPrincipal(WindowsID)
                            If p.IsInRole(WindowsBuiltInRole.Administrator) Then
                                g_WPFThemes.DisplayAlert("The required database certificate was not found. A new certificate must be created by supplying credentials for a database. You will be prompted to create a new database or open a database. If you open your database, be sure to click the credentials button. ", Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                                Options = Options Or ValidateDB_Options.ForcePrompt
                                DBInfo = Nothing
                                GoTo SearchAgain
                            Else
                                Throw New MELRADEXException(cSPI, Nothing, 0, "The required database certificate was not found. Create a new certificate by starting the Desktop as Administrator and re-opening your database explicitly or create a new database. You will need to provide new credentials for your database to trigger creating the certificate. ",
                                    EventSeverity.Error,
                                    EventCategory.Configuration, "")
                            End If
                        Else
                            Throw New MELRADEXException(cSPI, Nothing, 0, "The required database certificate was not found. Create a new certificate by starting the Desktop as Administrator and re-opening your database explicitly or create a new database. You will need to provide new credentials for your database to trigger creating the certificate. ",
                                EventSeverity.Error,
                                EventCategory.Configuration, "")
                        End If
                    Else
                        ' The private key is exported with its private parameters because Decrypt
                        ' needs it to recover both fields.
                        RSAPRoviderXml = Cert.PrivateKey.ToXmlString(True)
                    End If

                    Using Sym = New SPILicenseLib.SPICrypto.Asymmetric

                        ' The two-character prefix is stripped and the rest is decrypted as
                        ' Base64.
                        User1 = Sym.Decrypt(New SPILicenseLib.SPICrypto.Data With {.Base64 = DBInfo.Register1.Substring(2)}, RSAPRoviderXml).Text
                        Pwd1 = Sym.Decrypt(New SPILicenseLib.SPICrypto.Data With {.Base64 = DBInfo.Register2.Substring(2)}, RSAPRoviderXml).Text

                    End Using

                Else

                    ' Selector 1 is used for the user field and selector 2 for the password field,
                    ' as in the write-back below.
                    User1 = Symmetric.TranslateFrom(DBInfo.Register1, 1)
                    Pwd1 = Symmetric.TranslateFrom(DBInfo.Register2, 2)

                End If
            ElseIf Len(Pwd) > 0 Then
                User1 = User
                Pwd1 = Symmetric.TranslateFrom(Pwd, 2)
                Register1 = Symmetric.TranslateTo(User1, 1)
                Register2 = Pwd
            End If

            DBProviderConnectionString = ProviderConnectionString(DBInfo, User1, Pwd1)

            ' Test the connection validity
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(DisplayableConnectionString(DBProviderConnectionString), True, True)
            End If

            Dim ConnectSuccess As Boolean = False
            Dim ConnectErr As Exception = Nothing
            Dim MayRetry As Boolean
            Dim DbVersion As Int32
            Try

                ' Opens and immediately closes a connection only to prove the server and database
                ' are reachable. The schema version is read afterwards, and 0 means no stored
                ' value.
                Using dbConnection As SqlConnection = New SqlConnection(DBProviderConnectionString)
                    dbConnection.Open()
                    ConnectSuccess = True
                End Using

                DbVersion = ControlValueGet("DBVersion", 0)

            Catch exsql As SqlException
                ConnectErr = New MELRADEXException(cSPI, exsql, 0, "Unable to open database.",
                        EventSeverity.Error,
                        EventCategory.Configuration, "")
                ' Only SqlException severity 20 or higher (connection-level failures) may be
                ' retried. Example: a severity-20 error two minutes in, with no prompting, is
                ' retried. The same error five minutes in is not.
                MayRetry = exsql.Class >= 20 AndAlso ((Options And ValidateDB_Options.PromptOnError) <> 0 OrElse Date.UtcNow < FailoverStop)
            Catch ex As Exception
                ' Any other failure is logged as a warning and is never retried.
                ConnectErr = ex
                cSPI.MELRADEX_ErrAttach(0, "", False, -1, False, EventSeverity.Warning, EventCategory.General, ex, "")
            End Try

            If Not ConnectSuccess Then

                ' When prompting, the user decides whether to retry. Otherwise the retry happens
                ' automatically inside the window. With 10-second pauses that allows at most about
                ' 24 attempts, fewer once connection timeouts are counted.
                If MayRetry Then
                    If (Options And ValidateDB_Options.PromptOnError) <> 0 Then
                        MayRetry = g_WPFThemes.DisplayConfirm($"The database ({DBInfo.SQLInstanceName}, {DBInfo.DatabaseName}) does not exist or cannot be opened. " + "Do you want to retry opening the database? " + System.Environment.NewLine + System.Environment.NewLine + MELRADEXException.MELRADEX_ExceptionMessage(ConnectErr), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True)
                    End If
                    If MayRetry Then
                        Thread.Sleep(10000)
                        GoTo SearchAgain
                    End If
                End If

                ' A failure that is not retried either sends the user back to the dialog with
                ' DBInfo cleared or throws when prompting is not allowed.
                If (Options And ValidateDB_Options.PromptOnError) <> 0 Then
                    'GUI interface 
                    g_WPFThemes.DisplayAlert($"The database ({DBInfo.SQLInstanceName}, {DBInfo.DatabaseName}) does not exist or cannot be opened. " +
                        "You will be prompted to create a new database or open another existing database. " + System.Environment.NewLine + System.Environment.NewLine + MELRADEXException.MELRADEX_ExceptionMessage(ConnectErr), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                    Options = Options Or ValidateDB_Options.ForcePrompt
                    DBInfo = Nothing
                    GoTo SearchAgain
                Else
                    Throw New MELRADEXException(cSPI, ConnectErr, 0, $"The database ({DBInfo.SQLInstanceName}, {DBInfo.DatabaseName}) does not exist or cannot be opened. ",
                        EventSeverity.Error,
                        EventCategory.Configuration, "")
                End If
            End If

            ' A database with no version value is treated as foreign when it already holds user
            ' tables (names not starting with "sys"). An empty database gets the schema created in
            ' place, but only when prompting is allowed.
            If DbVersion = 0 Then

                If (Options And ValidateDB_Options.PromptOnError) = 0 Then
                    Throw New MELRADEXException(cSPI, Nothing, 0, $"The database ({DBInfo.SQLInstanceName}, {DBInfo.DatabaseName}) does not appear to be a SureSync database. ",
                        EventSeverity.Error,
                        EventCategory.Configuration, "")
                Else

                    Using dbConnection As SqlConnection = New SqlConnection(DBProviderConnectionString)
                        dbConnection.Open()

                        Using SqlCmd As New SqlCommand("select count(*) from sys.Tables where type='U' and name not like 'sys%'", dbConnection)
                            Dim ct As Integer = CType(SqlCmd.ExecuteScalar, Integer)
                            If ct > 0 Then
                                g_WPFThemes.DisplayAlert($"The database ({DBInfo.SQLInstanceName}, {DBInfo.DatabaseName}) does not appear to be a SureSync database. " +
                                    "You will be prompted to create a new database or open another existing database. ",
                                    Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                                Options = Options Or ValidateDB_Options.ForcePrompt
                                DBInfo = Nothing
                                GoTo SearchAgain
                            End If
                        End Using
                    End Using
                    'Create a new database
                    CreateNewDatabase(DBInfo.SQLInstanceName, DBInfo.DatabaseName, "", User1, Pwd1, DBInfo.FailoverPartner, Nothing)
                    ' The schema was just created at the current level, so no conversion runs.
                    DbVersion = CurrentDbVersion
                End If
            End If

            ' Conversions chain from one version to the next, and each step advances only when it
            ' reports success. Example: 90 becomes 91 and then 92. If the first step fails, the
            ' database stays at 90 and is rejected. IgnoreDBVersion skips all of this.
            If DbVersion <> CurrentDbVersion AndAlso (Options And ValidateDB_Options.IgnoreDBVersion) = 0 Then
                ' Convert or reject
                If DbVersion = 90 Then
                    If ConvertDatabase90to91() Then
                        DbVersion = 91
                    End If
                End If
                If DbVersion = 91 Then
                    If ConvertDatabase91to92() Then
                        DbVersion = 92
                    End If
                End If
                If DbVersion <> CurrentDbVersion Then
                    If (Options And ValidateDB_Options.PromptOnError) = 0 Then
                        Throw New MELRADEXException(cSPI, Nothing, 0, $"The database ({DBInfo.SQLInstanceName}, {DBInfo.DatabaseName}) is not at a compatible version level. ",
                            EventSeverity.Error,
                            EventCategory.Configuration, "")
                    Else

                        g_WPFThemes.DisplayAlert($"Your requested database is not at a compatible version level. " +
                            "You will be prompted to create a new database or open another existing database. ", Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                        Options = Options Or ValidateDB_Options.ForcePrompt
                        DBInfo = Nothing
                        GoTo SearchAgain
                    End If
                End If
            End If

            ' Success path: the access time is refreshed and the row is remembered before saving.
            ' Because only LastAccess changed on an existing row, this save does not rotate the
            ' backup.
            DBInfo.LastAccess = Date.UtcNow
            m_LastConfigOpened = DBInfo
            ' An entry built above from an MRU item is not in the table yet. It joins it now that
            ' the database has opened, so it is saved and listed.
            If DBInfo.RowState = DataRowState.Detached Then SyncDBConfig.DBConfig.AddDBConfigRow(DBInfo)
            SaveSyncDbConfig(DBInfo)

NoAudit:
            ' Guards the trim and MRU steps, which assume a usable connection string was built.
            If Len(DBProviderConnectionString) = 0 Then
                Throw New ApplicationException("You cannot access the database before setting DBProviderConnectionString.")
            End If

            ' Trim the list
            Dim ThresholdDate = Date.UtcNow.AddDays(-180)
            ' Entries not used for 180 days are marked Deleted. The row just opened is kept
            ' because its LastAccess is now. Example: an entry last used 200 days ago is removed.
            Dim q2 = (From c As SureSyncDBConfig.DBConfigRow In SyncDBConfig.DBConfig
                      Where c.LastAccess < ThresholdDate
                      Select c).ToList
            For Each del In q2
                del.Delete()
            Next
            ' The second save persists the deletions, and its AcceptChanges removes the deleted
            ' rows from the table.
            SaveSyncDbConfig(DBInfo)

            'Set the (MRUList)
            If Not DbMRUList Is Nothing Then
                ' The MRU list is rebuilt from the remaining rows, newest first, with 1-based
                ' ordinals. Example: three rows get ordinals 1, 2 and 3, with 1 the most recent.
                Dim q = (From c As SureSyncDBConfig.DBConfigRow In SyncDBConfig.DBConfig
                         Order By c.LastAccess Descending
                         Select New DbMRUItem With {.DatabaseName = c.DatabaseName,
                             .DBConfigId = c.DBConfigId,
                             .LastAccess = c.LastAccess,
                             .Ordinal = 0,
                             .Register1 = c.Register1,
                             .Register2 = c.Register2,
                             .SQLInstanceName = c.SQLInstanceName,
                             .SQLFailoverPartner = c.FailoverPartner}).ToList
                DbMRUList.Clear()
                For i = 1 To q.Count
                    q(i - 1).Ordinal = i
                    DbMRUList.Add(q(i - 1))
                Next
            End If
        Catch exs As MELRADEXException
            ' Errors already in the application's own exception type are returned as they are. Any
            ' other exception is wrapped as an Alert.
            AuditErr = exs
        Catch ex As Exception
            AuditErr = New MELRADEXException(cSPI, True, ex, 0, "Unable to open the SureSync database. ",
                EventSeverity.Alert,
                EventCategory.License, "")
        Finally

            ' After any error, the caller keeps the connection string it had before the call, and
            ' the entity connection string is cleared so it is rebuilt from that restored value.
            If Not AuditErr Is Nothing Then
                'Discard any partial open
                DBProviderConnectionString = SaveDBProviderConnectionString
                _EntityConnectionString = Nothing
            End If

            ' The licence object is disposed on every path, including early failures.
            Lic.Dispose()
            Lic = Nothing
            cSPI.MELRADEXExit(CallEnter)

        End Try

        Return AuditErr

    End Function

End Class
