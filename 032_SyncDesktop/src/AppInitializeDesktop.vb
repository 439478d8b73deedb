' Starts the desktop application: AppInit builds the shared library objects, shows a splash
' window, reads the command-line switches, opens the database, and then loads options, the service
' and server sets, licensing and security before it marks the program initialized.
' ProcessCommandLine drives ParseCommandLine, which stores the database and license switches in
' the class fields and starts tracing. InitializeDatabase then turns those fields into a
' connection setting through CommandLineDbConfig. The order matters because each stage reads state
' that an earlier stage left in the fields or in Globals. A failed stage ends AppInit with False
' and closes the splash window.
Imports System.Globalization
Imports System.ServiceProcess
Imports SPIComServiceSetLib
Imports SPILicenseLib
Imports QuaroTo
Imports LandaRia
Imports GalbeTec
Imports SyncCommonLib
Imports SyncDesktop.SPICommonSource

Namespace SyncDesktop
Class AppInitializeDesktop
    ''' <summary>
    ''' Prefix for the method names passed to MELRADEXEnter, for example
    ''' "AppInitializeDesktop.AppInit".
    ''' </summary>
    Const ModuleName As String = "AppInitializeDesktop"

#Region "Class Variables"
    Private m_TraceAgent As Boolean     '  Enable trace logging
    ''' <summary>
    ''' Set by /TW. ParseCommandLine uses it to choose the wrapped log start, and AppInit reads it
    ''' again to pick the service set's trace job and to build the LoadDesktopOptions argument.
    ''' </summary>
    Private m_paramTraceWrap As Boolean
    ''' <summary>
    ''' The /J path and the /D name exclude each other: ParseCommandLine rejects whichever comes
    ''' second, so at most one of these two is non-empty.
    ''' </summary>
    Private m_paramJetPath As String = ""
    Private m_paramSQLDB As String = ""
    ''' <summary>
    ''' Instance (/I) and failover partner (/H) names. Each accepts one non-empty value and reports
    ''' a repeat as an error. They stay empty when not given.
    ''' </summary>
    Private m_paramSQLServer As String = ""
    Private m_paramSQLFailServer As String = ""

    Private m_paramReg1 As String = "" ' SPI License 1
    Private m_paramReg2 As String = "" ' SPI License 2


#End Region

    ''' <summary>
    ''' Runs the whole startup sequence and returns True only when every stage passed.
    ''' </summary>
    Public Function AppInit() As Boolean
        Dim methodTraceLevel As Integer
        Dim success = False

        ' A stage that fails leaves through Exit Try, so Finally still runs and pairs the trace
        ' exit. Exceptions, including the ones InitializeDatabase rethrows, end in the Catch with
        ' success still False.
        Try
            methodTraceLevel = cSPI.MELRADEXEnter(ModuleName & ".AppInit", MELRADEXBase.EnterExitTraceLevels.Normal)

            ' Created before the command line is read and with no settings, because cSyncCommon
            ' below needs it. The real database is chosen later, in InitializeDatabase.
            Globals.cSyncDBAccess = New SyncSQLDBLib.SyncSQLDB(cSPI, Nothing, "")


            '  Initialize shared library objects - Not based on licensing
            Globals.cSyncCommon = New SyncCommonLib.SyncCommon(cSPI, Globals.cSPIW, True, Globals.cSyncDBAccess)

            ' Shown early, before the slow steps. On success it stays open here; only a failure
            ' closes it in Finally.
            Globals.g_SplashWindow = New Splash()
            Globals.g_SplashWindow.Show()

            '  Load critical program variables, connection settings etc.
            If Not ProcessCommandLine() Then Exit Try

            SPI_MsgToken(12511225109924897339UL, True)
            ' Must succeed before anything that reads the database, such as GetDatabaseGUID,
            ' LoadDesktopOptions and ServerSet.InitializeFromDatabase.
            If Not InitializeDatabase() Then Exit Try

            ' In the next call, LoadDesktopOptions receives True only when logging is active, no
            ' log file is open and /TW was not given. With /TW it always receives False.
            Globals.cSyncCommon.GetDatabaseGUID(False)

            '  Get Desktop specific options now that DB is initialized
            Globals.LoadDesktopOptions(cSPI.cMELRADEXLog.LogIsActive AndAlso Not cSPI.cMELRADEXLog.LogIsOpen() AndAlso Not m_paramTraceWrap)

            ' Pumps both the Windows Forms and the WPF message queues so that pending messages,
            ' such as splash painting, are handled before the next blocking steps.
            System.Windows.Forms.Application.DoEvents()
            WPFTheme.DoEvents()

            '  Load service Config and Settings objects
            Dim clsValriRia = New ValriRiaLib.ValriRia(cSPI, 0)
            ' The ValriRia object goes into the service set here. Its ProductId is overwritten
            ' further down, once licensing has chosen the product.
            Globals.ServiceSet = New SPIComServiceSetLib.ComServiceSet(cSPI, clsValriRia)
            Globals.ServiceSet.JobDisplayId = cSPI.ProductTracePrefix & "Desktop"

            ' The service set's trace job is set only when logging is active. /TW selects a wrapped
            ' trace, and any other trace switch a plain one.
            If cSPI.cMELRADEXLog.LogIsActive Then
                If m_paramTraceWrap Then
                    Globals.ServiceSet.TraceIOJob = ZendaTec.RequestTrace.RequestTypes.TraceStartWrap
                Else
                    Globals.ServiceSet.TraceIOJob = ZendaTec.RequestTrace.RequestTypes.TraceStart
                End If
            End If

            '  Initialize Server Set object - handles communications with the Windows Services.
            Globals.ServerSet = New MELRADEXServerSet(cSPI, Globals.ServiceSet, Globals.cSyncDBAccess)
            ' Loads the server settings from the database that is now open. SyncLicense below
            ' takes this ServerSet, so it has to exist first.
            Globals.ServerSet.InitializeFromDatabase()

            '  Initialize Objects sets licensing information and you need to wait
            '    for the dialog to close before proceeding
            Globals.cSyncLicense = New SyncLicenseLib.SyncLicense(cSPI, Globals.cSPIW, Globals.cSyncCommon, Globals.ServiceSet, Globals.ServerSet, Globals.g_WPFThemes)
            ' Taken from cSyncLicense, so both globals refer to that object's license instance.
            Globals.cSPILicense = Globals.cSyncLicense.cSPILicense

            ' Status services are connected before the licenses are read. A second connect runs on
            ' a worker task near the end.
            Globals.g_MainWindow.ctlSureSyncUI.ConnectToStatusServices(False)

            Globals.cSyncLicense.GetSureSyncLicenses(Nothing, False)

            ' Depends on the licensed flags that GetSureSyncLicenses has just filled in.
            Globals.SetLicensedTabs()

            '  Check and see whether the SureSync base license has been purchased
            If Not Globals.g_IsLicensedForSuresync Then
                ' Without the base license the product id falls back. The endpoint license wins
                ' over the SQL one, and with neither license the id is left as it was.
                If Globals.g_IsLicensedForSyncEndpoint Then
                    cSPI.MELRADEX_ProductId = MELRADEXBase.ProductIds.SPI_SE
                ElseIf Globals.g_IsLicensedForSQL Then
                    cSPI.MELRADEX_ProductId = MELRADEXBase.ProductIds.SPI_SQ
                End If
            End If

            ' Copies the product id chosen above into the service set's ValriRia, so both carry
            ' the same product before VerifyLicense runs.
            Globals.ServiceSet.clsValriRia.ProductId = cSPI.MELRADEX_ProductId

            Globals.cSyncLicense.VerifyLicense(False, False)

            ' Created only when absent, so a security object that already exists is kept.
            If Globals.cObjSecurity Is Nothing Then
                Globals.cObjSecurity = New SyncObjSecurityLib.SyncObjSecurity(cSPI, Globals.cSPIW, Globals.cSyncCommon)
            End If

            Globals.cSyncDBAccess.StartBackgroundDeletes()

            ' Started as a task, so AppInit does not wait for this connection before it marks
            ' startup done.
            Task.Factory.StartNew(Sub() Globals.g_MainWindow.ctlSureSyncUI.ConnectToStatusServices(False))

            ' Reached only after every stage above has passed.
            Globals.Initialized = True

            success = True

        Catch ex As System.Exception

            SPI_AssertErrAttach(ex, "", "")

            Globals.g_WPFThemes.DebugNotify(ex, Nothing, "", "")

        Finally
            ' On failure the splash is closed and cleared from Globals. On success it is left
            ' open.
            If Not success AndAlso Globals.g_SplashWindow IsNot Nothing Then
                Globals.g_SplashWindow.Close()
                Globals.g_SplashWindow = Nothing
            End If
            cSPI.MELRADEXExit(methodTraceLevel)
        End Try
        Return success
    End Function


    ''' <summary>
    ''' Parses the argument string from Command() and returns True only when there was no help
    ''' request and no switch was rejected. The help text goes to an alert and collected errors go
    ''' to DebugNotify; either way startup stops.
    ''' </summary>
    Private Function ProcessCommandLine() As Boolean

        Dim methodTraceLevel As Integer
        Dim success = False

        ' Receives either the help text or one message per rejected switch.
        Dim startupError As New System.Text.StringBuilder(512)

        Try
            methodTraceLevel = cSPI.MELRADEXEnter(ModuleName & ".ProcessCommandLine", MELRADEXBase.EnterExitTraceLevels.Normal)

            If Not ParseCommandLine(Command(), startupError) Then
                Globals.g_WPFThemes.DisplayAlert(startupError.ToString(), Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400)
                Exit Try
            End If

            ' ParseCommandLine returns True even after recording bad switches, so a non-empty
            ' buffer here means something was rejected. For example, "/Q" adds the unknown-switch
            ' message and startup fails.
            If startupError.Length > 0 Then
                Err.Clear()
                Globals.g_WPFThemes.DebugNotify(Nothing, Nothing, startupError.ToString(), "")
            Else
                success = True
            End If

        Catch ex As System.Exception
            SPI_AssertErrAttach(ex, "", "")
            Globals.g_WPFThemes.DebugNotify(ex, Nothing, "", "")

        Finally
            cSPI.MELRADEXExit(methodTraceLevel)
        End Try
        Return success

    End Function

    ''' <summary>
    ''' Parses the switches of cmdLine into the fields and starts tracing. The message of each bad
    ''' switch is appended to startupError. Returns False when the help text was asked for:
    ''' startupError then holds it.
    ''' </summary>
    Friend Function ParseCommandLine(ByVal cmdLine As String, ByVal startupError As System.Text.StringBuilder) As Boolean

        ' True for /T with no argument or for /TA. Together with m_paramTraceWrap, it decides
        ' after the loop whether the log is started.
        Dim paramTraceOn As Boolean
        Dim paramTracePrefix = ""
        Dim cmdLineWork As String

            ' Each pass takes one space-separated token. The loop ends only because
            ' MELRADEX_ParseDelimitedString shortens cmdLine, since nothing else here changes it.
            Do While Len(cmdLine) <> 0
                Dim cmdLineParm As String
                Dim cmdLineArg As String

                cmdLineWork = cSPI.MELRADEX_ParseDelimitedString(cmdLine, " ").Trim

                If Len(cmdLineWork) <> 0 Then
                    ' The switch name is the first two characters, upper-cased, and the argument
                    ' is the rest of the same token with no space in between. "/tw" gives "/T" and
                    ' "w", "/Dsales" gives "/D" and "sales", and "/D" alone gives an empty
                    ' argument.
                    cmdLineParm = UCase(Microsoft.VisualBasic.Left(cmdLineWork, 2))  ' Command Line Parameter Name

                    If Len(cmdLineWork) > 2 Then
                        cmdLineArg = cSPI.MELRADEX_ParseDelimitedString(Mid(cmdLineWork, 3), " ").Trim
                    Else
                        cmdLineArg = ""
                    End If

                    Select Case cmdLineParm

                        '  Display the command line help
                        Case "/?"
                            ' Builds the help screen from message-table text and literal switch
                            ' names. Returning False here stops parsing, so later switches are
                            ' ignored and tracing is never started.
                            With startupError
                                .Append(String.Format(SPI_Msg(2810), cSPI.MELRADEX_ProgramName))
                                .Append(ControlChars.CrLf)
                                .Append(SPI_Msg(2831))
                                .Append(SPI_Msg(2811))
                                .Append(SPI_Msg(2812))
                                .Append(SPI_Msg(2813))
                                .Append(SPI_Msg(2814))
                                .Append(ControlChars.CrLf)
                                .Append(ControlChars.CrLf)
                                .Append("/?")
                                .Append(ControlChars.Tab)
                                .Append(SPI_Msg(2815))
                                .Append(ControlChars.CrLf)
                                .Append(ControlChars.Tab)
                                .Append(SPI_Msg(2816))
                                .Append(ControlChars.CrLf)
                                .Append("/T")
                                .Append(ControlChars.Tab)
                                .Append(SPI_Msg(2817))
                                .Append(ControlChars.CrLf)
                                .Append("/TA")
                                .Append(ControlChars.Tab)
                                .Append("Trace Communications Service I/O")
                                .Append(SPI_Msg(3738))
                                .Append(ControlChars.CrLf)
                                .Append("/TM")
                                .Append(ControlChars.Tab)
                                .Append(SPI_Msg(3730))
                                .Append(ControlChars.CrLf)
                                .Append("/TW")
                                .Append(ControlChars.Tab)
                                .Append(SPI_Msg(2820))
                                .Append(ControlChars.CrLf)
                                .Append(SPI_Msg(2828))
                                .Append(SPI_Msg(2821))
                                .Append(SPI_Msg(2822))
                                .Append(ControlChars.CrLf)
                                .Append(ControlChars.CrLf)
                                .Append(SPI_Msg(2829))
                                .Append(ControlChars.CrLf)
                                .Append(ControlChars.Tab)
                                .Append(SPI_Msg(2833))
                                .Append(ControlChars.CrLf)
                                .Append(ControlChars.Tab)
                                .Append(SPI_Msg(2834))
                                .Append(ControlChars.CrLf)
                                .Append(SPI_Msg(2830))
                                .Append(ControlChars.CrLf)
                                .Append(ControlChars.Tab)
                                .Append(SPI_Msg(2835))
                                .Append(ControlChars.CrLf)
                                .Append(SPI_Msg(4445))
                                .Append(ControlChars.CrLf)
                                .Append(SPI_Msg(6318))
                                .Append(ControlChars.CrLf)
                                .Append(ControlChars.Tab)
                                .Append(SPI_Msg(2837))
                                .Append(ControlChars.CrLf)
                                .Append(ControlChars.CrLf)
                                .Append("/AA")
                                .Append(ControlChars.Tab)
                                .Append(SPI_Msg(2823))
                                .Append(ControlChars.CrLf)
                                .Append(ControlChars.Tab)
                                .Append(SPI_Msg(2824))
                                .Append(ControlChars.CrLf)
                                .Append(ControlChars.CrLf)
                            End With
                            Return False

                        '  Determine whether a culture was specified 

                        Case "/Z"
                            ' An unknown culture name makes the CultureInfo constructor throw. The
                            ' error is recorded and parsing continues with the old UI culture.
                            ' Only the current thread's UI culture changes.
                            Try
                                Dim paramCulture As New CultureInfo(cmdLineArg)
                                System.Threading.Thread.CurrentThread.CurrentUICulture = paramCulture
                            Catch ex As System.Exception
                                startupError.Append(String.Format(SPI_Msg(2865), cmdLineArg))
                                startupError.Append(MELRADEXException.MELRADEX_ExceptionMessage(ex))
                            End Try

                            '  See if caller wants agent or data set trace enabled
                        Case "/T"
                            ' W selects wrapped tracing, A turns on tracing and m_TraceAgent, M
                            ' starts memory statistics, TB and TH only set the detail level
                            ' without turning tracing on, and no argument gives plain tracing.
                            ' Anything else, such as /TX, is reported. Arguments are compared
                            ' upper-cased.
                            If UCase(cmdLineArg) = "W" Then
                                m_paramTraceWrap = True
                            ElseIf UCase(cmdLineArg) = "A" Then
                                m_TraceAgent = True
                                paramTraceOn = True
                            ElseIf UCase(cmdLineArg) = "M" Then
                                cSPI.cMELRADEXLog.MemoryStatsStart()
                            ElseIf UCase(cmdLineArg) = "TB" Then
                                cSPI.cMELRADEXLog.DetailLevel = MELRADEXBase.EnterExitTraceLevels.Brief + MELRADEXBase.EnterExitTraceLevels.Inputs
                            ElseIf UCase(cmdLineArg) = "TH" Then
                                cSPI.cMELRADEXLog.DetailLevel = MELRADEXBase.EnterExitTraceLevels.Brief
                            ElseIf Len(cmdLineArg) = 0 Then
                                paramTraceOn = True
                            Else
                                startupError.Append(String.Format(SPI_Msg(2825), cmdLineParm, cmdLineArg))
                                startupError.Append(ControlChars.CrLf)
                            End If

                            '  Get database file path
                        Case "/J"
                            ' A second /J is reported as a duplicate, and /J after /D as a
                            ' conflict, so only the first accepted path is kept.
                            If Len(m_paramJetPath) > 0 Then
                                startupError.Append(String.Format(SPI_Msg(2838), cmdLineParm))
                                startupError.Append(ControlChars.CrLf)
                            ElseIf Len(m_paramSQLDB) > 0 Then
                                startupError.Append(SPI_Msg(2839))
                                startupError.Append(ControlChars.CrLf)
                            Else
                                m_paramJetPath = cmdLineArg
                            End If

                            '  SQL: Database name and associated service set
                        Case "/D"
                            ' A bare /D turns on debug mode instead of naming a database. A second
                            ' named /D, or one after /J, is reported.
                            If Len(cmdLineArg) = 0 Then
                                cSPI.DebugMode = True
                            ElseIf Len(m_paramSQLDB) > 0 Then
                                startupError.Append(String.Format(SPI_Msg(2838), cmdLineParm))
                                startupError.Append(ControlChars.CrLf)
                            ElseIf Len(m_paramJetPath) > 0 Then
                                startupError.Append(SPI_Msg(2839))
                                startupError.Append(ControlChars.CrLf)
                            ElseIf Len(cmdLineArg) = 0 Then
                                startupError.Append(SPI_Msg(2840))
                                startupError.Append(ControlChars.CrLf)
                            Else
                                m_paramSQLDB = cmdLineArg
                            End If


                            '  /I the SQL database instance
                        Case "/I"
                            ' An empty /I stores an empty string, so a later /I is still accepted.
                            ' The same holds for /H and /P.
                            If Len(m_paramSQLServer) > 0 Then
                                startupError.Append(String.Format(SPI_Msg(2838), cmdLineParm))
                                startupError.Append(ControlChars.CrLf)
                            Else
                                m_paramSQLServer = cmdLineArg
                            End If

                            '  /H the SQL database failover partner
                        Case "/H"
                            If Len(m_paramSQLFailServer) > 0 Then
                                startupError.AppendFormat(SPI_Msg(2838), cmdLineParm)
                                startupError.Append(ControlChars.CrLf)
                            Else
                                m_paramSQLFailServer = cmdLineArg
                            End If

                            '  /P Trace directory path
                        Case "/P"
                            If Len(paramTracePrefix) > 0 Then
                                startupError.Append(String.Format(SPI_Msg(2838), cmdLineParm))
                                startupError.Append(ControlChars.CrLf)
                            Else
                                paramTracePrefix = cmdLineArg
                            End If

                            '  Register 1 parameter - The SPI License number
                        Case "/$"
                            ' A value starting with "*" is stored untouched. Any other value goes
                            ' through TranslateTo with 1, or 2 for /#. Repeats are not checked, so
                            ' the last one wins.
                            If cmdLineArg.StartsWith("*") Then
                                m_paramReg1 = cmdLineArg
                            Else
                                m_paramReg1 = SPICrypto.Symmetric.TranslateTo(cmdLineArg, 1)
                            End If

                            '  Register 2 parameter - The SPI License number
                        Case "/#"
                            If cmdLineArg.StartsWith("*") Then
                                m_paramReg2 = cmdLineArg
                            Else
                                m_paramReg2 = SPICrypto.Symmetric.TranslateTo(cmdLineArg, 2)
                            End If

                        Case Else

                            ' The whole token, not just its two-character prefix, is put in the
                            ' message.
                            startupError.Append(String.Format(SPI_Msg(2841), cmdLineWork))
                            startupError.Append(ControlChars.CrLf)

                    End Select
                End If
            Loop


            ' Assigned even when /P was absent, so in that case the log folder is set to an empty
            ' string.
            cSPI.cMELRADEXLog.LogFolder = paramTracePrefix

            ' /TW takes precedence: when both /TW and /T are given, the log starts through this
            ' branch with 1000 instead of 0.
            If m_paramTraceWrap Then
                cSPI.cMELRADEXLog.LogStart(True, True, 1000)
            ElseIf paramTraceOn Then
                cSPI.cMELRADEXLog.LogStart(True, True, 0)
            End If

        ' True only says that help was not requested. Any errors are left in startupError for the
        ' caller to check.
        Return True

    End Function


    ''' <summary>
    ''' Opens and validates the database chosen by the switches. ValidateDB reports a problem as a
    ''' returned exception, which is shown to the user and yields False. A thrown exception is
    ''' attached and rethrown to AppInit's handler.
    ''' </summary>
    Private Function InitializeDatabase() As Boolean

        Dim methodTraceLevel As Integer
        Dim success = False

        Try
            methodTraceLevel = cSPI.MELRADEXEnter(ModuleName & ".InitializeDatabase", MELRADEXBase.EnterExitTraceLevels.Normal)

            ' Nothing unless /D named a database.
            Dim customDbConfig As SyncSQLDBLib.DbMRUItem = CommandLineDbConfig()

            Dim ex = Globals.cSyncDBAccess.ValidateDB(SyncSQLDBLib.SyncSQLDB.ValidateDB_Options.ValidateFromParams, customDbConfig, Nothing)

            If ex IsNot Nothing Then
                Globals.g_WPFThemes.DisplayAlert($"Error opening the {cSPI.ProductName} database. " & Environment.NewLine & MELRADEXException.MELRADEX_ExceptionMessage(ex), Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400)
            Else
                success = True
            End If

        Catch ex As System.Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw

        Finally
            cSPI.MELRADEXExit(methodTraceLevel)
        End Try
        Return success

    End Function

    ''' <summary>
    ''' The database the switches name, or Nothing.
    ''' </summary>
    Friend Function CommandLineDbConfig() As SyncSQLDBLib.DbMRUItem
        ' Built only when /D named a database. The license, instance and failover values are
        ' copied as parsed and are empty when not given. Each call gets a new DBConfigId.
        Dim customDbConfig As SyncSQLDBLib.DbMRUItem = Nothing

        If Len(m_paramSQLDB) > 0 Then  ' If a SQL database name was specified on the command line
            customDbConfig = New SyncSQLDBLib.DbMRUItem With {
                .DBConfigId = Guid.NewGuid,
                .Register1 = m_paramReg1,
                .Register2 = m_paramReg2,
                .DatabaseName = m_paramSQLDB,
                .SQLFailoverPartner = m_paramSQLFailServer,
                .SQLInstanceName = m_paramSQLServer
            }
        End If
        Return customDbConfig
    End Function

    Private Sub SyncLicense_GettingServerInfo(ByVal ServerName As String)
    End Sub

End Class

End Namespace
