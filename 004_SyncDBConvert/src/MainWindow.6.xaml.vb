' Converts an older sync database into a newly created SQL database from a WPF window. The user
' first opens the source database, which is accepted only when its stored version (ten times the
' release number) falls in the supported range. Next the user creates and validates an empty
' target, which enables Convert, and ConvertDatabase then runs on a background task. Steps such as
' ConvertSecurity and ConvertPriorityDefinitions read source rows through a DbDataReader over SQL
' Server or OLE DB, choose column names by m_SourceDBVersion, and collect new records in
' m_MigratedSecurity and m_MigratedPriorityDefinitions. Stored passwords are re-encrypted by
' UpgradeTranslations, and MaxTextValue shortens over-long text while noting each cut in
' m_TruncatedText. SetStatusMessage lets worker code append to the status box safely from any
' thread, and CancelRequested is the flag the Cancel button raises.
Imports System.Reflection
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.Common
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Threading

Imports LandaRia.MELRADEXBase
Imports ElvaVo.WinAPIs
Imports SPIDBLib
Imports SPIDBLib.MELRADEXAdoNet
Imports SPIStdBaseWLib.SPIBaseW
Imports SPIDBLib.SPIAdoNetW
Imports ValriRiaLib
Imports ValriRiaLib.ValriRia
Imports SPICommonSource
Imports SyncDBLib
Imports SyncDBLib.SyncDBAccess
Imports SyncDBLib.SyncIniAccess
Imports SyncDBLib.DBTables
Imports SyncCommonLib
Imports SyncCommonLib.SyncCommon
Imports SyncSQLDBLib.SyncSQLDB
Imports SyncSQLDBLib
Imports GalbeTec
Imports SPILicenseLib

Partial Public Class MainWindow
    Inherits Window

#Region "Global members"

#End Region

    ''' <summary>
    ''' Normalizes a database date field: DBNull, or anything IsDate rejects, becomes DBDateZero.
    ''' With ToUTC a real date is converted from local time to UTC, but DBDateZero itself is
    ''' returned unchanged so the sentinel still compares equal afterwards.
    ''' </summary>
    Private Function SPI_UseDBDateZero(ByVal DateObj As Object, Optional ByVal ToUTC As Boolean = False) As Date
        If IsDBNull(DateObj) Then Return DBDateZero
        If Not IsDate(DateObj) Then Return DBDateZero
        Dim ThisDate As Date = DateObj
        If ToUTC AndAlso ThisDate <> DBDateZero Then
            ThisDate = ThisDate.ToUniversalTime
        End If
        Return ThisDate

    End Function

    ''' <summary>
    ''' Re-encrypts one stored secret into the current scheme, chosen by its prefix. "*7"/"*8"
    ''' values pass through untouched, "*4" to "*6" are decrypted and re-encrypted with SPICrypto,
    ''' exactly "*3" becomes empty, and anything else takes the CryptoAPI path. Every failure
    ''' returns the empty string assigned at entry, so callers store an empty value rather than
    ''' stop.
    ''' </summary>
    Private Function UpgradeTranslations(ByVal SourceText As String, ByVal ItemType As Integer) As String
        ' A Static local keeps its value across calls on the same window, so the failure alert
        ' below is shown at most once per window however many values fail.
        Static _staticLocalsReady As Boolean
        ' Assigned first so every Exit Function and every swallowed exception below yields "" as
        ' the result.
        UpgradeTranslations = ""
        Try
            SourceText = Trim(SourceText)

            ' Empty or whitespace-only input, after Trim, returns "" without touching any crypto.
            If Len(SourceText) = 0 Then Return ""
            If SourceText.StartsWith("*7") OrElse SourceText.StartsWith("*8") Then
                'this is a version 8 encryption, so don't compromise it by re-converting it back and forth
                Return SourceText
            End If

            If SourceText.StartsWith("*4") OrElse SourceText.StartsWith("*5") OrElse SourceText.StartsWith("*6") Then
                'version 5 and version 6 used this algorithm
                Using New SPILicense(cSPI)
                    UpgradeTranslations = SPICrypto.Symmetric.TranslateTo(SPICrypto.Symmetric.TranslateFrom(SourceText, ItemType), ItemType)
                End Using
                Exit Function
            End If
            ' A bare "*3" prefix with no payload has nothing to decrypt.
            If SourceText = "*3" Then
                Return ""
            End If

            'this is probably version 3
            Dim hProv As IntPtr = IntPtr.Zero
            ' The CryptoAPI sequence below runs in order: acquire a machine-keyset context, create
            ' an MD5 hash object, derive an RC4 key from it, then decrypt. Any step that returns
            ' False logs the Win32 error when logging is on, shows the one-time alert and exits
            ' with "".
            Dim szProvider As String = "SPIAgentBase"
            Dim szContainer As String = "Microsoft Base Cryptographic Provider v1.0"
            Const CRYPT_NEWKEYSET As Integer = &H8
            Const CRYPT_MACHINE_KEYSET As Integer = &H20
            Const PROV_RSA_FULL As Integer = 1

            'these are the magic values used in SureSync version 3
            Const ALG_CLASS_HASH As Integer = (4 << 13)
            Const ALG_TYPE_ANY As Integer = (0)
            ' CALG_MD5 is composed from the hash class bits, the type bits and the algorithm
            ' number, following the Win32 constant layout.
            Const CALG_MD5 As Integer = (ALG_CLASS_HASH Or ALG_TYPE_ANY Or 3)

            ' create a crypto context and associate it with our "user" keyset
            If Not CryptAcquireContext(hProv, szProvider, szContainer, PROV_RSA_FULL, CRYPT_MACHINE_KEYSET Or CRYPT_NEWKEYSET) Then
                ' The error code is read straight after the failing call so nothing else can
                ' overwrite the last Win32 error; the format prints it in decimal and hex through
                ' {0} and {0:x}.
                If cSPI.cMELRADEXLog.LogIsActive Then
                    Dim iLastError As Integer = Marshal.GetLastWin32Error
                    Dim szErrorDescription As String = String.Format("Error={0} 0x{0:x}, {1}, from CryptAcquireContext. Encrypted value set to an empty string. ", iLastError, SPIStdBaseWLib.SPIBaseW.DecodeAPIError(iLastError))
                    cSPI.cMELRADEXLog.InsertMsg(szErrorDescription, True, True)
                End If
                If Not _staticLocalsReady Then
                    'popup only once
                    Dim szErrorDescription As String = "We are unable to convert the user names And passwords on your agents and paths because you are upgrading from a very old version of SureSync. You will need to manually set these values. "
                    g_WPFThemes.DisplayAlert(szErrorDescription)
                    SetStatusMessage(szErrorDescription)
                    _staticLocalsReady = True
                End If
                Exit Function
            End If

            Dim hHash As IntPtr = IntPtr.Zero

            ' create hash object
            If Not CryptCreateHash(hProv, CALG_MD5, IntPtr.Zero, 0, hHash) Then
                If cSPI.cMELRADEXLog.LogIsActive Then
                    Dim iLastError As Integer = Marshal.GetLastWin32Error
                    Dim szErrorDescription As String = String.Format("Error={0} 0x{0:x}, {1}, from CryptCreateHash. Encrypted value set to an empty string. ", iLastError, SPIStdBaseWLib.SPIBaseW.DecodeAPIError(iLastError))
                    cSPI.cMELRADEXLog.InsertMsg(szErrorDescription, True, True)
                End If
                If Not _staticLocalsReady Then
                    'popup only once
                    Dim szErrorDescription As String = "We are unable to convert the user names and passwords on your agents and paths because you are upgrading from a very old version of SureSync. You will need to manually set these values. "
                    g_WPFThemes.DisplayAlert(szErrorDescription)
                    SetStatusMessage(szErrorDescription)
                    _staticLocalsReady = True
                End If
                Exit Function
            End If

            ' generate the key
            Dim hKey As IntPtr = IntPtr.Zero
            Const CALG_RC4 As Integer = &H6801
            ' Flags of 0 let the provider choose its default RC4 key length.
            If Not CryptDeriveKey(hProv, CALG_RC4, hHash, 0, hKey) Then
                If cSPI.cMELRADEXLog.LogIsActive Then
                    Dim iLastError As Integer = Marshal.GetLastWin32Error
                    Dim szErrorDescription As String = String.Format("Error={0} 0x{0:x}, {1}, from CryptDeriveKey. Encrypted value set to an empty string. ", iLastError, SPIStdBaseWLib.SPIBaseW.DecodeAPIError(iLastError))
                    cSPI.cMELRADEXLog.InsertMsg(szErrorDescription, True, True)
                End If
                If Not _staticLocalsReady Then
                    'popup only once
                    Dim szErrorDescription As String = "We are unable to convert the user names and passwords on your agents and paths because you are upgrading from a very old version of SureSync. You will need to manually set these values. "
                    g_WPFThemes.DisplayAlert(szErrorDescription)
                    SetStatusMessage(szErrorDescription)
                    _staticLocalsReady = True
                End If
                Exit Function
            End If

            ' decrypt data
            Dim pbData As New System.Text.StringBuilder(256)
            ' The StringBuilder capacity of 256 is passed as the buffer length to CryptDecrypt,
            ' and the True argument marks this as the final block.
            If Not CryptDecrypt(hKey, IntPtr.Zero, True, 0, pbData, pbData.Capacity) Then
                If cSPI.cMELRADEXLog.LogIsActive Then
                    Dim iLastError As Integer = Marshal.GetLastWin32Error
                    Dim szErrorDescription As String = String.Format("Error={0} 0x{0:x}, {1}, from CryptDecrypt. Encrypted value set to an empty string. ", iLastError, SPIStdBaseWLib.SPIBaseW.DecodeAPIError(iLastError))
                    cSPI.cMELRADEXLog.InsertMsg(szErrorDescription, True, True)
                End If
                If Not _staticLocalsReady Then
                    'popup only once
                    Dim szErrorDescription As String = "We are unable to convert the user names and passwords on your agents and paths because you are upgrading from a very old version of SureSync. You will need to manually set these values. "
                    g_WPFThemes.DisplayAlert(szErrorDescription)
                    SetStatusMessage(szErrorDescription)
                    _staticLocalsReady = True
                End If
                Exit Function
            End If

            ' Only the key handle is released here; the text in pbData stays available for the
            ' translation below.
            CryptDestroyKey(hKey)

            Using New SPILicense(cSPI)
                'we got the value in version 3 encryption, so translate it from there to the latest
                UpgradeTranslations = SPICrypto.Symmetric.TranslateTo(pbData.ToString, ItemType)
            End Using

        Catch ex As Exception
            ' Any exception is reported through SPI_AssertErrAttach, and the function still
            ' returns "" since the result was set at entry. The alert follows the same
            ' once-per-window rule.
            SPI_AssertErrAttach(ex)
            If Not _staticLocalsReady Then
                'popup only once
                Dim szErrorDescription As String = "We are unable to convert the user names and passwords on your agents and paths because you are upgrading from a very old version of SureSync. You will need to manually set these values. "
                g_WPFThemes.DisplayAlert(szErrorDescription)
                SetStatusMessage(szErrorDescription)
                _staticLocalsReady = True
            End If
        End Try

    End Function

    ''' <summary>
    ''' Appends a line to txtStatus from any thread. Off the UI thread it queues itself through
    ''' Dispatcher.BeginInvoke and returns at once, so the caller never blocks and messages appear
    ''' later in queue order; on the UI thread it logs and appends.
    ''' </summary>
    Private Sub SetStatusMessage(ByVal Message As String)
        If Not Dispatcher.CheckAccess() Then
            ' We're not in the UI thread, so we need to call BeginInvoke
            Dispatcher.BeginInvoke(Sub()
                                       SetStatusMessage(Message)
                                   End Sub)
            Return
        End If

        If cSPI.cMELRADEXLog.LogIsActive Then
            cSPI.cMELRADEXLog.InsertMsg("Status Message: " & Message, True, True)
        End If
        'we're in the UIThread, so it is safe to manipulate the UI object
        If Len(txtStatus.Text) > 0 Then
            ' A newline is added only when text already exists, so the box never starts with a
            ' blank line. Example: "A" then "B" gives "A", NewLine, "B".
            txtStatus.Text &= Environment.NewLine
        End If
        txtStatus.Text &= Message

    End Sub

    ''' <summary>
    ''' Caps text at cAdoNet.MaxTextLengthNum, whose limit is looked up with AsIndex. Example: with
    ''' a limit of 255, a 300-character value returns its first 255 characters and IdText is added
    ''' as one line to m_TruncatedText so the cut can be reported. Shorter or equal values are
    ''' returned unchanged and nothing is recorded.
    ''' </summary>
    Private Function MaxTextValue(ByVal SourceText As String, ByVal IdText As String, Optional ByVal AsIndex As Boolean = False) As String
        If Len(SourceText) > cAdoNet.MaxTextLengthNum(AsIndex) Then
            MaxTextValue = Strings.Left(SourceText, cAdoNet.MaxTextLengthNum(AsIndex))
            m_TruncatedText &= IdText & Environment.NewLine
        Else
            Return SourceText
        End If

    End Function

    ''' <summary>
    ''' If AppInit fails the window closes at once; Exit Try skips setting DataContext, but the
    ''' Finally still closes the log scope. DataContext = Me makes the window's own properties the
    ''' binding source.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim lLogLevel As Integer
        Try
            lLogLevel = cSPI.MELRADEXEnter("MainWindow." & MethodBase.GetCurrentMethod.Name)

            Dim appInit As New AppInitializeUtil

            If Not appInit.AppInit() Then
                Close()
                Exit Try
            End If
            DataContext = Me

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(lLogLevel)
        End Try
    End Sub

    Private Sub cmdOpenSureSyncDB_Click(sender As Object, e As RoutedEventArgs) Handles cmdOpenSureSyncDB.Click
        Dim lLogLevel As Integer
        Try
            lLogLevel = cSPI.MELRADEXEnter("MainWindow." & MethodBase.GetCurrentMethod.Name)

            ' Any earlier source connection is closed and disposed first, so choosing another
            ' database does not leave the old one open. cSyncDBAccess is rebuilt because it wraps
            ' the new cAdoNet.
            If cAdoNet IsNot Nothing Then
                cAdoNet.CloseDB(False)
                cAdoNet.Dispose()
                cAdoNet = Nothing
            End If
            cAdoNet = New MELRADEXAdoNet(cSPI)

            cSyncDBAccess = New SyncDBAccess(cSPI, cAdoNet)

            Dim dlgOpenDB As New OpenDatabase()
            SetWinOwner(dlgOpenDB)

            ' When OpenExistingDB returns False, the new unopened cAdoNet stays in place and the
            ' panels are unchanged.
            If Not dlgOpenDB.OpenExistingDB() Then
                Exit Try
            End If


            ' Opens the database chosen in the dialog; GetSourceDatabaseVersion calls OpenDatabase
            ' again on its own.
            cAdoNet.OpenDatabase("", False, True)

            ' Versions are ten times the release number, so 40 means 4.0. A stored 32 (3.2) is
            ' rejected below, as is anything above m_MaxSourceDBVersionSupported and the 0
            ' returned when no version could be read.
            m_SourceDBVersion = GetSourceDatabaseVersion()

            If m_SourceDBVersion < 40 OrElse m_SourceDBVersion > m_MaxSourceDBVersionSupported Then
                'we are no longer compatible with this DB
                g_WPFThemes.DisplayAlert("Your database was Not recognized as a valid SureSync database. Your source database must be from SureSync 4 through version 8.1. ")
                Exit Try
            End If

            ' The change notification refreshes bindings to OldSureSyncDBDisplayName, and the
            ' panel swap moves the user on to the target database step.
            WindowPropertyChanged("OldSureSyncDBDisplayName")
            panelOpenSureSyncDB.Visibility = Windows.Visibility.Collapsed
            grpMFTDB.Visibility = Windows.Visibility.Visible

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(lLogLevel)
        End Try
    End Sub

    Private Sub cmdCreateDB_Click(sender As Object, e As RoutedEventArgs) Handles cmdCreateDB.Click
        Dim lLogLevel As Integer
        Try
            lLogLevel = cSPI.MELRADEXEnter("MainWindow." & MethodBase.GetCurrentMethod.Name)

            'validate the database object we are creating now
            'note we do not tell the OS about it here, only set the MRU item on save
            Dim cSPICom As New ValriRia(cSPI)
            ' ValidateDB returns Nothing on success; any other result aborts before g_cSyncCommon
            ' is built, leaving Convert disabled.
            g_cSyncDB = New SyncSQLDB(cSPI, g_WPFThemes)
            If g_cSyncDB.ValidateDB(SyncSQLDB.ValidateDB_Options.Create) IsNot Nothing Then Exit Try
            g_cSyncCommon = New SyncCommon(cSPI, g_cSPIW, True, g_cSyncDB)

            ' The target must be empty: any RelationJobs row, or more than one Servers row,
            ' rejects it, since one entry for the local machine is expected. FirstOrDefault over
            ' "Select True" yields False for an empty table.
            Using dbContext As SureSyncEntities = g_cSyncDB.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)

                If (From rs In dbContext.RelationJobs Select True).FirstOrDefault Then
                    'we already have a job in this database but really couldn't happen because it is a new DB
                    g_WPFThemes.DisplayAlert("Your new SureSync database already contains a Job and cannot be used. ")
                    Exit Try
                End If
                If (From rs In dbContext.Servers Select rs).Count > 1 Then
                    'we have more than a reference to the local server so it cannot be used
                    g_WPFThemes.DisplayAlert("Your new SureSync database already contains a machine reference other than the local machine and cannot be used. ")
                    Exit Try
                End If
            End Using
            ' Convert becomes available only after both checks pass, so conversion cannot start
            ' without an accepted target.
            WindowPropertyChanged("OutputDBDisplayName")
            panelCreateNewDB.Visibility = Windows.Visibility.Collapsed
            cmdConvert.IsEnabled = True

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(lLogLevel)
        End Try

    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        Dim lLogLevel As Integer
        Try
            lLogLevel = cSPI.MELRADEXEnter("MainWindow." & MethodBase.GetCurrentMethod.Name)

            ' Only the flag is set here; the conversion already running on the background task is
            ' not stopped by this handler.
            CancelRequested = True

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(lLogLevel)
        End Try
    End Sub

#Region "Convert to SQL"

    ''' <summary>
    ''' Resets the cancel flag from any earlier run and switches the window into busy mode: Convert
    ''' disabled, Cancel shown, Close hidden. It then starts ConvertDatabase on a task so the UI
    ''' thread stays free to show SetStatusMessage updates.
    ''' </summary>
    Private Sub cmdConvert_Click(sender As Object, e As RoutedEventArgs) Handles cmdConvert.Click
        Dim lLogLevel As Integer
        Try
            lLogLevel = cSPI.MELRADEXEnter("MainWindow." & MethodBase.GetCurrentMethod.Name)

            CancelRequested = False
            BusyTaskMessage = "Converting your SureSync database..."
            cmdConvert.IsEnabled = False
            cmdCancel.Visibility = Windows.Visibility.Visible
            cmdClose.Visibility = Windows.Visibility.Collapsed
            panelMessages.Visibility = Windows.Visibility.Visible

            SetStatusMessage("Converting your SureSync database...")

            ' The surrounding Try only covers starting the task, so exceptions thrown inside
            ' ConvertDatabase are not caught by this handler. LongRunning hints the scheduler to
            ' use a dedicated thread instead of a pool thread.
            Task.Factory.StartNew(
                Sub()
                    ConvertDatabase()
                End Sub,
                TaskCreationOptions.LongRunning)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(lLogLevel)
        End Try
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As RoutedEventArgs) Handles cmdClose.Click
        Close()
    End Sub

    ''' <summary>
    ''' Reads the source version as an integer ten times the release number, trying three sources in
    ''' turn and moving on only while the result is still 0. Exceptions in each attempt are
    ''' swallowed, so a failed read just falls through, and the function returns 0 when all three
    ''' fail.
    ''' </summary>
    Private Function GetSourceDatabaseVersion() As Integer
        Dim lLogLevel As Integer
        Try
            lLogLevel = cSPI.MELRADEXEnter("MainWindow." & MethodBase.GetCurrentMethod.Name)

            cAdoNet.OpenDatabase("", False, True)

            GetSourceDatabaseVersion = 0
            Dim iDBVersion As Integer = 0
            'get the current database version
            Try
                ' First try: the DBVersion control value, read with an Integer default of 0.
                iDBVersion = cSyncDBAccess.ControlValueGet("DBVersion", iDBVersion)
                ' Second try reads the legacy numeric form with a Double default of 1.0 and
                ' multiplies by 10. If that default comes back, the result is 10, which is
                ' nonzero, so the direct query below is skipped and the caller rejects 10 as below
                ' 40.
                If iDBVersion = 0 Then
                    'this is a legacy value, but try to get this as last resort, stored as a number rather than a string
                    iDBVersion = cSyncDBAccess.ControlValueGet("DBVersion", 1.0) * 10    'get 32 instead of 3.2
                End If
            Catch ex As Exception
                'do nothing but we tried
            End Try

            If iDBVersion = 0 Then
                Try
                    'need access to the control table to determine the database version
                    Dim tblControl As New DataTable
                    ' Third try queries the Control table directly with a 600-second timeout. A
                    ' CurrencyValue of 3.2 becomes 32 and 8.1 becomes 81, the Double product being
                    ' converted to Integer on assignment.
                    cAdoNet.FillDataTable("Select CurrencyValue from Control Where ItemCode='DBVersion'", Nothing, CommandType.Text, 600, Nothing, Nothing, False, tblControl, 0, Nothing, Nothing, False)

                    If tblControl.Rows.Count > 0 Then
                        iDBVersion = CDbl(tblControl.Rows(0)("CurrencyValue")) * 10   'get 32 instead of 3.2
                    End If
                    tblControl.Dispose()
                Catch ex As Exception

                End Try
            End If
            Return iDBVersion

        Catch ex As Exception
            ' On an unexpected failure the error is shown and the function returns its default of
            ' 0, which the caller rejects.
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(lLogLevel)
        End Try
    End Function

#Region "User Table (ControlNew and Config)"

#End Region

#Region "Security Table"

    ''' <summary>
    ''' Reads every Security row from the source through a forward-only reader and adds each as a
    ''' SecurityDefn to m_MigratedSecurity, re-encrypting the password part of the SID on the way.
    ''' The cSyncDBAccess Security table is cleared before and after, around DataAdapterInit,
    ''' DataAdapterUpdate and DataAdapterFree called in that order.
    ''' </summary>
    Private Sub ConvertSecurity()
        Dim lLogLevel As Integer
        Dim objReader As DbDataReader = Nothing

        Try
            lLogLevel = cSPI.MELRADEXEnter("MainWindow.ConvertSecurity")

            BusyTaskMessage = "Converting Security Table."

            Copy_ResetCounter()

            cSyncDBAccess.Tables.Security.Clear()

            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Security, True, False, "")

            Dim cmd As Common.DbCommand
            Const szSelSecurity As String = "SELECT * from Security"

            ' The command type follows the open connection: SqlCommand for SQL Server,
            ' OleDbCommand otherwise, both used through the DbCommand base. The 300-second timeout
            ' applies to executing the reader.
            If cAdoNet.IsSqlServer Then
                cmd = New SqlCommand(szSelSecurity, cAdoNet.SQLDBConnection)
            Else
                cmd = New OleDbCommand(szSelSecurity, cAdoNet.OleDBConnection)
            End If
            cmd.CommandTimeout = 300
            objReader = cmd.ExecuteReader()

            With objReader
                ' Ordinals are looked up once before the loop. GetOrdinal throws when a column is
                ' absent, so a source lacking any of these columns fails before any row is read.
                Dim iDesktopFolderIdOrdinal As Integer = .GetOrdinal("DesktopFolderId")
                Dim iScheduleIdOrdinal As Integer = .GetOrdinal("ScheduleId")
                Dim iRelationIdOrdinal As Integer = .GetOrdinal("RelationId")
                Dim iSecurityIdOrdinal As Integer = .GetOrdinal("SecurityId")
                Dim iSIDOrdinal As Integer = .GetOrdinal("SID")
                Dim iGroupNameOrdinal As Integer = .GetOrdinal("GroupName")
                Dim iPermissionsOrdinal As Integer = .GetOrdinal("Permissions")
                Dim iAlterDateOrdinal As Integer
                Dim iAlterUserOrdinal As Integer
                Dim iFlagsOrdinal As Integer = .GetOrdinal("Flags")
                ' Sources at version 80 and above name the audit columns AlterDate and AlterUser;
                ' older ones use LastAlterDate and LastAlterUser.
                If m_SourceDBVersion >= 80 Then
                    iAlterDateOrdinal = .GetOrdinal("AlterDate")
                    iAlterUserOrdinal = .GetOrdinal("AlterUser")
                Else
                    iAlterDateOrdinal = .GetOrdinal("LastAlterDate")
                    iAlterUserOrdinal = .GetOrdinal("LastAlterUser")
                End If

                While .Read
                    ' Copy_TestCancel(100) is called once per row.
                    Copy_TestCancel(100)

                    Dim NewSecurity As New SecurityDefn
                    NewSecurity.DesktopFolderId = .GetInt32(iDesktopFolderIdOrdinal)
                    NewSecurity.ScheduleId = .GetInt32(iScheduleIdOrdinal)
                    NewSecurity.RelationId = .GetInt32(iRelationIdOrdinal)
                    NewSecurity.SecurityId = .GetInt32(iSecurityIdOrdinal)
                    NewSecurity.SID = .GetString(iSIDOrdinal)
                    Dim SIDParts() As String
                    ' The SID column holds a name and an encrypted password separated by "|". Only
                    ' the part after the first "|" goes through UpgradeTranslations with item type
                    ' 3 before being rejoined. Example: "acct|secret" is stored as "acct|" plus
                    ' the re-encrypted secret, or as "acct|" if conversion fails. A SID with no
                    ' "|" makes SIDParts(1) throw, and that exception is rethrown to the caller.
                    SIDParts = Split(NewSecurity.SID, "|")
                    Dim szPasswordEncrypted As String = SIDParts(1)
                    szPasswordEncrypted = UpgradeTranslations(szPasswordEncrypted, 3)
                    NewSecurity.SID = SIDParts(0) & "|" & szPasswordEncrypted
                    NewSecurity.GroupName = .GetString(iGroupNameOrdinal)
                    NewSecurity.Permissions = .GetInt32(iPermissionsOrdinal)
                    ' GetDateTime and GetString throw on DBNull, so each of these columns must be
                    ' non-null in every source row.
                    NewSecurity.AlterDate = .GetDateTime(iAlterDateOrdinal)
                    NewSecurity.AlterUser = .GetString(iAlterUserOrdinal)
                    NewSecurity.Flags = .GetInt32(iFlagsOrdinal)
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg(NewSecurity.ToString, True, True)
                    End If
                    m_MigratedSecurity.Add(NewSecurity)
                End While
            End With

            ' The reader is closed here, before DataAdapterUpdate, so no reader stays open during
            ' the update. The Finally block repeats the close only when an exception skipped this
            ' step.
            If objReader IsNot Nothing Then
                objReader.Close()
                objReader = Nothing
            End If
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Security)

            cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.Security)

            cSyncDBAccess.Tables.Security.Clear()

        Catch ex As Exception
            ' Throw without an argument keeps the original stack trace, and the Finally still
            ' closes the reader and the log scope.
            Throw
        Finally
            If objReader IsNot Nothing Then
                objReader.Close()
                objReader = Nothing
            End If
            cSPI.MELRADEXExit(lLogLevel)
        End Try

    End Sub

#End Region

#Region "Priority Definitions"

    ''' <summary>
    ''' Reads every PriorityDefinitions row into a PriorityDefinition added to
    ''' m_MigratedPriorityDefinitions, mapping column names, value types and priority codes that
    ''' differ between source versions. The cSyncDBAccess PriorityDefinitions table is initialized
    ''' and filled first.
    ''' </summary>
    Private Sub ConvertPriorityDefinitions()
        Dim lLogLevel As Integer
        Dim objReader As DbDataReader = Nothing

        Try
            lLogLevel = cSPI.MELRADEXEnter("MainWindow.CopyPriorityDefinitionsTable")

            BusyTaskMessage = "Converting PriorityDefinitions..."

            Copy_ResetCounter()

            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.PriorityDefinitions, True, False, "")

            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.PriorityDefinitions, False, 0)

            Copy_ResetCounter()

            Const szSelPriorityDefinitions As String = "SELECT * from PriorityDefinitions"

            Dim cmd As Common.DbCommand

            If cAdoNet.IsSqlServer Then
                cmd = New SqlCommand(szSelPriorityDefinitions, cAdoNet.SQLDBConnection)
                objReader = CType(cmd, SqlCommand).ExecuteReader()
            Else
                cmd = New OleDbCommand(szSelPriorityDefinitions, cAdoNet.OleDBConnection)
                objReader = CType(cmd, OleDbCommand).ExecuteReader()
            End If

            With objReader
                Dim iPriorityNameOrdinal As Integer = .GetOrdinal("PriorityName")
                Dim iPriorityIdOrdinal As Integer = .GetOrdinal("PriorityId")

                Dim iMaxNetLoadOrdinal As Integer = .GetOrdinal("MaxNetLoad")
                Dim iTaskPriorityOrdinal As Integer = .GetOrdinal("TaskPriority")
                Dim iFlagsOrdinal As Integer = .GetOrdinal("Flags")
                Dim iLastAlterDateOrdinal As Integer
                Dim iEventDelayOrdinal As Integer = .GetOrdinal("EventDelay")
                Dim iAlterDateOrdinal As Integer

                Dim iMaxSduSizeOrdinal As Integer
                Dim iPeakBandwidthOrdinal As Integer
                ' For versions above 32 the QoS columns are looked up only so that a source
                ' missing any of them fails here. Just MaxSduSize and PeakBandwidth keep their
                ' ordinals, and those are read only from version 60 on.
                If m_SourceDBVersion > 32 Then
                    .GetOrdinal("UseQOS")
                    .GetOrdinal("DelayVariation")
                    .GetOrdinal("Latency")
                    iMaxSduSizeOrdinal = .GetOrdinal("MaxSduSize")
                    .GetOrdinal("MinPolicedSize")
                    iPeakBandwidthOrdinal = .GetOrdinal("PeakBandwidth")
                    .GetOrdinal("ServiceType")
                    .GetOrdinal("TokenBucketSize")
                    .GetOrdinal("TokenRate")
                End If
                Dim iAlterUserOrdinal As Integer
                ' Audit columns depend on version: 80 and above use AlterDate/AlterUser, 50 to 79
                ' use LastAlterDate/LastAlterUser, and below 50 the date is LastAlter, kept in
                ' iLastAlterDateOrdinal. The date read below must use the ordinal set by the
                ' branch taken here.
                If m_SourceDBVersion >= 50 Then
                    If m_SourceDBVersion >= 80 Then
                        iAlterDateOrdinal = .GetOrdinal("AlterDate")
                        iAlterUserOrdinal = .GetOrdinal("AlterUser")
                    Else
                        iAlterDateOrdinal = .GetOrdinal("LastAlterDate")
                        iAlterUserOrdinal = .GetOrdinal("LastAlterUser")
                    End If
                Else
                    iLastAlterDateOrdinal = .GetOrdinal("LastAlter")
                    iAlterUserOrdinal = .GetOrdinal("LastAlterUser")
                End If

                Dim iNumThreadsOrdinal As Integer
                ' NumThreads exists only from version 60; below that its ordinal stays 0 and is
                ' never read.
                If m_SourceDBVersion >= 60 Then
                    iNumThreadsOrdinal = .GetOrdinal("NumThreads")
                End If

                While .Read
                    Copy_TestCancel(100)

                    Dim NewPriorityDefinition As New SyncSQLDBLib.PriorityDefinition
                    NewPriorityDefinition.PriorityName = .GetString(iPriorityNameOrdinal)
                    NewPriorityDefinition.AlterUser = .GetString(iAlterUserOrdinal)
                    NewPriorityDefinition.PriorityId = .GetInt32(iPriorityIdOrdinal)
                    ' MaxNetLoad is read with GetValue, so whatever numeric type the source uses
                    ' is converted on assignment.
                    NewPriorityDefinition.MaxNetLoad = .GetValue(iMaxNetLoadOrdinal)
                    NewPriorityDefinition.Flags = .GetInt32(iFlagsOrdinal)

                    NewPriorityDefinition.NumThreads = 0

                    ' From version 60 the task priority is already in the new numbering and is
                    ' copied as is. Older sources store a process priority class, which is mapped;
                    ' real-time is lowered to High, and any unrecognized value becomes Normal.
                    If m_SourceDBVersion >= 60 Then
                        NewPriorityDefinition.TaskPriority = CInt(.GetValue(iTaskPriorityOrdinal))
                    Else
                        Select Case CType(.GetValue(iTaskPriorityOrdinal), OldTaskPriorities)
                            Case OldTaskPriorities.ABOVE_NORMAL_PRIORITY_CLASS
                                NewPriorityDefinition.TaskPriority = TaskPriorities.Above_Normal_Priority
                            Case OldTaskPriorities.BELOW_NORMAL_PRIORITY_CLASS
                                NewPriorityDefinition.TaskPriority = TaskPriorities.BELOW_Normal_Priority
                            Case OldTaskPriorities.HIGH_PRIORITY_CLASS
                                NewPriorityDefinition.TaskPriority = TaskPriorities.High_Priority
                            Case OldTaskPriorities.IDLE_PRIORITY_CLASS
                                NewPriorityDefinition.TaskPriority = TaskPriorities.IDLE_Priority
                            Case OldTaskPriorities.NORMAL_PRIORITY_CLASS
                                NewPriorityDefinition.TaskPriority = TaskPriorities.Normal_Priority
                            Case OldTaskPriorities.REALTIME_PRIORITY_CLASS
                                NewPriorityDefinition.TaskPriority = TaskPriorities.High_Priority
                            Case Else
                                NewPriorityDefinition.TaskPriority = TaskPriorities.Normal_Priority
                        End Select
                    End If

                    ' The version decides how the date and EventDelay are read. At 50 and above,
                    ' the AlterDate ordinal is used and EventDelay is read as a Double. Version 32
                    ' and every other version below 50 read LastAlter and turn EventDelay, stored
                    ' as a DateTime, into a duration with MELRADEX_DBDuration. Example: version 45
                    ' falls to Case Else and takes the DateTime path.
                    Select Case m_SourceDBVersion
                        Case 32
                            NewPriorityDefinition.AlterDate = .GetDateTime(iLastAlterDateOrdinal)
                            NewPriorityDefinition.EventDelay = cSPI.MELRADEX_DBDuration(.GetDateTime(iEventDelayOrdinal))
                        Case Is >= 50
                            NewPriorityDefinition.AlterDate = .GetDateTime(iAlterDateOrdinal)
                            NewPriorityDefinition.EventDelay = .GetDouble(iEventDelayOrdinal)
                        Case Else
                            NewPriorityDefinition.AlterDate = .GetDateTime(iLastAlterDateOrdinal)
                            NewPriorityDefinition.EventDelay = cSPI.MELRADEX_DBDuration(.GetDateTime(iEventDelayOrdinal))
                    End Select

                    ' Below version 60, thread count, block size and peak bandwidth are set to 0;
                    ' from 60 on, MaxSduSize is carried over as MaxBlockSize.
                    If m_SourceDBVersion >= 60 Then
                        NewPriorityDefinition.NumThreads = .GetInt32(iNumThreadsOrdinal)
                        NewPriorityDefinition.MaxBlockSize = .GetInt32(iMaxSduSizeOrdinal)
                        NewPriorityDefinition.PeakBandwidth = .GetInt32(iPeakBandwidthOrdinal)
                    Else
                        NewPriorityDefinition.NumThreads = 0
                        NewPriorityDefinition.MaxBlockSize = 0
                        NewPriorityDefinition.PeakBandwidth = 0
                    End If

                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg(NewPriorityDefinition.ToString, True, True)
                    End If
                    m_MigratedPriorityDefinitions.Add(NewPriorityDefinition)
                End While
            End With

            ' The reader is closed once the loop has consumed every row.
            If objReader IsNot Nothing Then
                objReader.Close()
                objReader = Nothing
            End If

        Catch ex As Exception
            Throw
        End Try
        cSPI.MELRADEXExit(lLogLevel)
    End Sub

#End Region

#End Region


End Class
