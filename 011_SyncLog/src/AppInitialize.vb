Imports System.Reflection
Imports System.Resources
Imports System.Text

Imports Telerik.Windows.Controls

Imports LandaRia
Imports SPILicenseLib
Imports ElvaVo
Imports SyncSQLDBLib
Imports SyncSQLDBLib.SyncSQLDB

#Disable Warning IDE1006 ' Naming Styles


Namespace SyncLog
''' <summary>
''' Startup for SyncLog. AppInit returns True only when the command line parsed cleanly, the
''' database opened and any /G value matched; it returns False otherwise, including when an
''' exception is caught.
''' </summary>
Friend Class AppInitialize
    Const ModuleName As String = "AppInitialize"


    Private m_paramTraceWrap As Boolean

    Public Function AppInit() As Boolean

        Dim AppInitDone As Boolean = False

        Try
            Dim enterLevel As Integer = cSPI.MELRADEXEnter(ModuleName & ".AppInit", EnterExitTraceLevels.Low)

            ' Instantiate the syncsql db access
            Globals.cSyncDBAccess = New SyncSQLDBLib.SyncSQLDB(cSPI, g_WPFThemes) ' assign the WPF themes for the alerts.

            ' Instantiate the SyncCommon object
            Globals.cSyncCommon = New SyncCommonLib.SyncCommon(cSPI, cSPIW, True, Globals.cSyncDBAccess)

            Globals.g_ExecId = -1  ' initialize the g_ExecId to an invalid value. This value may be set by command line parameters.

            Dim mLocMgr As New ResourceManager(Assembly.GetExecutingAssembly().GetName().Name & ".SPIResources", Assembly.GetExecutingAssembly())

            ' The command line must be processed first because it opens the database that
            ' SyncOptionsGet and ControlValueGet read from.
            If ProcessCommandLine() Then  ' if false then the command line or the db was invalid
                cSyncCommon.SyncOptionsGet()   ' get saved SyncLog options

                ' The defaults, False and 50, apply when the control values are absent; 50 is cast
                ' to EventSeverity as it stands.
                Dim traceWrapped As Boolean = cSyncCommon.cSyncDBAccess.ControlValueGet("TraceWrap", False)
                cSyncCommon.NTLogLevel = CType(cSyncCommon.cSyncDBAccess.ControlValueGet("NTLogLevel", 50), EventSeverity)

                ' The UI trace goes in the UI trace folder
                If cSPI.cMELRADEXLog.LogIsOpen() = False Then  ' Don't change trace folders if already open and future processing opens a new file
                    cSPI.cMELRADEXLog.LogFolder = cSyncCommon.OptUITraceFolder
                End If

                If cSyncCommon.OptTraceUserInterface Then
                    If traceWrapped Then
                        ' These are the same LogStart arguments used for /TW and /T in
                        ' ProcessCommandLine, so the saved option and the switch behave alike.
                        cSPI.cMELRADEXLog.LogStart(True, True, 1000)
                    Else
                        cSPI.cMELRADEXLog.LogStart(True, True, 0)
                    End If
                Else  ' UI trace is off
                    ' A /TW switch keeps the trace running even when the saved options turn UI
                    ' tracing off. A trace started by /T alone is stopped here if its file has not
                    ' been opened yet.
                    If cSPI.cMELRADEXLog.LogIsActive AndAlso cSPI.cMELRADEXLog.LogIsOpen() = False AndAlso m_paramTraceWrap = False Then
                        ' if the decorators are on, and the file hasn't been opened yet then turn the trace off.
                        cSPI.cMELRADEXLog.LogStop()
                    End If
                End If

                AppInitDone = True
            End If

            cSPI.MELRADEXExit(enterLevel)

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            g_WPFThemes.DebugNotify(ex)
        End Try
        Return AppInitDone
    End Function


    ''' <summary>
    ''' Global routine that handles command line switches.
    ''' </summary>
    ''' <returns></returns>
    Private Function ProcessCommandLine() As Boolean
        Dim Line As String
        Dim Delimited As String
        Dim Parm As String
        Dim Value As String
        Dim SyncSQLDB As String = ""
        Dim SyncSQLInstance As String = ""
        Dim SyncSQLDBFailover As String = ""
        Dim CmdMRUDBPw As String = ""
        Dim CmdMRUInstancePw As String = ""
        Dim RegisterGUID As String = ""
        Dim CmdTraceFolder As String = ""
        Dim AlertMessages As New StringBuilder(512)
        Dim TurnTraceOn As Boolean
        Dim enterLevel As Integer

        ProcessCommandLine = False

        Try
            enterLevel = cSPI.MELRADEXEnter(ModuleName & ".ProcessCommandLine", EnterExitTraceLevels.Low)

            Line = Command()

            ' Line changes only through SPI_ParseDelimitedString, so the loop ends once parsing
            ' has consumed the whole argument string.
            Do While Len(Line) <> 0
                Delimited = Trim(cSPI.MELRADEX_ParseDelimitedString(Line, " "))
                If Len(Delimited) <> 0 Then
                    ' The switch is the first two characters, upper-cased, and the rest of the
                    ' token is its value. For example, "/dSales" gives Parm "/D" and Value
                    ' "Sales", and "/TW" gives Parm "/T" and Value "W".
                    Parm = UCase(Left(Delimited, 2))
                    If Len(Delimited) > 2 Then
                        Value = Trim(cSPI.MELRADEX_ParseDelimitedString(Mid(Delimited, 3), " "))
                    Else
                        Value = ""
                    End If


                    Select Case Parm
                        ' Help is shown on its own and the function returns False. Any errors
                        ' gathered from earlier switches are not displayed.
                        Case "/?"   'Help
                            AlertMessages.Append(String.Format(SPI_Msg(2810), cSPI.MELRADEX_ProgramName))   '"The command line switches for {0} are..."
                            AlertMessages.Append(ControlChars.CrLf)
                            AlertMessages.Append(SPI_Msg(2831))             ' one of the following
                            AlertMessages.Append(SPI_Msg(2811))             ' DB name
                            AlertMessages.Append(SPI_Msg(2812))             ' optional SQL instance name
                            AlertMessages.Append(SPI_Msg(2813))             ' renew key 1
                            AlertMessages.Append(SPI_Msg(2814))             ' renew key 2
                            AlertMessages.Append(ControlChars.CrLf)
                            AlertMessages.Append(ControlChars.CrLf)
                            AlertMessages.Append("/?")
                            AlertMessages.Append(ControlChars.Tab)
                            AlertMessages.Append(SPI_Msg(2815))             '   help
                            AlertMessages.Append(ControlChars.CrLf)
                            AlertMessages.Append(ControlChars.Tab)
                            AlertMessages.Append(SPI_Msg(2816))             '   This message.
                            AlertMessages.Append(ControlChars.CrLf)
                            AlertMessages.Append("/T")
                            AlertMessages.Append(ControlChars.Tab)
                            AlertMessages.Append(SPI_Msg(2817))             ' trace
                            AlertMessages.Append(ControlChars.CrLf)
                            AlertMessages.Append("/TW")
                            AlertMessages.Append(ControlChars.Tab)
                            AlertMessages.Append(SPI_Msg(2820))             ' trace wrapped file
                            AlertMessages.Append(ControlChars.CrLf)
                            AlertMessages.Append(SPI_Msg(3630))             ' if no password then ignored.
                            AlertMessages.Append(ControlChars.CrLf)
                            AlertMessages.Append(ControlChars.Tab)
                            AlertMessages.Append(SPI_Msg(2822))             ' maintain displayed when data page is selected. When off trace log is from most recent processing only
                            AlertMessages.Append(ControlChars.CrLf)
                            AlertMessages.Append(ControlChars.CrLf)
                            AlertMessages.Append(SPI_Msg(2829))             ' /P sets the folder path for trace files
                            AlertMessages.Append(ControlChars.CrLf)
                            AlertMessages.Append(ControlChars.Tab)
                            AlertMessages.Append(SPI_Msg(2833))             ' folder name. If blank then default location.
                            AlertMessages.Append(ControlChars.CrLf)
                            AlertMessages.Append(ControlChars.Tab)
                            AlertMessages.Append(SPI_Msg(2834))             ' cannot include the command itself. If need to start automatically specify it when shortcut is defined.
                            AlertMessages.Append(ControlChars.CrLf)
                            AlertMessages.Append(SPI_Msg(2830))    ' The supported command line switches
                            AlertMessages.Append(ControlChars.CrLf)
                            AlertMessages.Append(ControlChars.Tab)
                            AlertMessages.Append(SPI_Msg(2835))   ' /#
                            AlertMessages.Append(ControlChars.CrLf)
                            AlertMessages.Append(SPI_Msg(4445))      ' For example:
                            AlertMessages.Append(ControlChars.CrLf)
                            AlertMessages.Append(ControlChars.Tab)
                            AlertMessages.Append(SPI_Msg(2837))       ' example command line with the /T /TW switches
                            AlertMessages.Append(ControlChars.CrLf)
                            AlertMessages.Append(SPI_Msg(6318))         ' The SyncLog command line has been updated. The renew key X lines define the valid pairs.
                            AlertMessages.Append(ControlChars.CrLf)
                            AlertMessages.Append(ControlChars.CrLf)
                            AlertMessages.Append(ControlChars.Tab)
                            AlertMessages.Append(SPI_Msg(2824))  '     SyncLog.exe /TW
                            AlertMessages.Append(ControlChars.CrLf)
                            AlertMessages.Append(ControlChars.CrLf)

                            g_WPFThemes.DisplayAlert(AlertMessages.ToString)
                            Exit Function

                        Case "/B"  ' Bypass Serial, replace the product ID?
                            ' A non-numeric value makes CInt throw. The outer handler catches it,
                            ' so the result is a debug notification and False rather than an
                            ' alert.
                            cSPI.MELRADEX_ProductId = CInt(Value)

                        Case "/C"  ' set the culture to something other than the OS current language
                            Try
                                Dim modifiedCultureInfo As New System.Globalization.CultureInfo(Value)
                                ' Only the UI culture changes, which affects resource lookup.
                                ' Number and date formatting still follow the OS culture.
                                System.Threading.Thread.CurrentThread.CurrentUICulture = modifiedCultureInfo
                            Catch ex As Exception
                                AlertMessages.Append("Unable to set culture to ")
                                AlertMessages.Append(Value)
                                AlertMessages.Append(". ")
                                AlertMessages.Append(MELRADEXException.MELRADEX_ExceptionMessage(ex))

                            End Try

                        Case "/T"  ' trace
                            ' "/TW" asks for a wrapped trace, "/T" alone turns tracing on, and any
                            ' other suffix is reported as an error.
                            If UCase(Value) = "W" Then
                                m_paramTraceWrap = True ' keep track that the wrap parameter was added (to override the control value)
                            ElseIf Len(Value) = 0 Then
                                TurnTraceOn = True
                            Else
                                AlertMessages.Append(String.Format(SPI_Msg(2825), Parm, Value))
                                AlertMessages.Append(ControlChars.CrLf)
                            End If

                        Case "/X"  ' execution ID
                            ' On a non-numeric value g_ExecId keeps the -1 set in AppInit.
                            If IsNumeric(Value) Then
                                g_ExecId = CInt(Value)
                            Else
                                AlertMessages.Append(String.Format(SPI_Msg(3631), Parm))
                                AlertMessages.Append(ControlChars.CrLf)
                            End If
                        Case "/G"
                            ' A repeated switch is caught only when the earlier occurrence had a
                            ' non-empty value; otherwise the later value silently replaces it.
                            If Len(RegisterGUID) > 0 Then
                                AlertMessages.Append(String.Format(SPI_Msg(2838), Parm))
                                AlertMessages.Append(ControlChars.CrLf)
                            Else
                                RegisterGUID = Value
                            End If

                        Case "/D"
                            If Len(SyncSQLDB) > 0 Then
                                AlertMessages.Append(String.Format(SPI_Msg(2838), Parm))
                                AlertMessages.Append(ControlChars.CrLf)
                            Else
                                If Len(Value) = 0 Then
                                    AlertMessages.Append(SPI_Msg(2840))
                                    AlertMessages.Append(ControlChars.CrLf)
                                Else
                                    SyncSQLDB = Value
                                End If

                            End If

                        Case "/I"
                            If Len(SyncSQLInstance) > 0 Then
                                AlertMessages.Append(String.Format(SPI_Msg(2838), Parm))
                                AlertMessages.Append(ControlChars.CrLf)
                            Else
                                SyncSQLInstance = Value
                            End If

                        Case "/H"  ' failover partner
                            If Len(SyncSQLDBFailover) > 0 Then
                                AlertMessages.Append(String.Format(SPI_Msg(2838), Parm))
                                AlertMessages.Append(ControlChars.CrLf)
                            Else
                                SyncSQLDBFailover = Value
                            End If

                        Case "/P" ' trace path
                            If Len(CmdTraceFolder) > 0 Then
                                AlertMessages.Append(String.Format(SPI_Msg(2838), Parm))
                                AlertMessages.Append(ControlChars.CrLf)
                            Else
                                CmdTraceFolder = Value
                            End If

                        Case "/$"   ' license MRU - database password
                            ' A value starting with "*" is stored unchanged. Any other value is
                            ' translated under the CurrentUser scope, while the instance password
                            ' below uses LocalMachine. Repeats are not checked, so the last one
                            ' wins.
                            If Value.StartsWith("*") Then
                                CmdMRUDBPw = Value
                            Else
                                ' The SPILicense object exists only for the TranslateTo call and
                                ' is disposed right after it.
                                Using New SPILicense(cSPI)
                                    CmdMRUDBPw = SPICrypto.Symmetric.TranslateTo(Value, SPICrypto.ProtectionScope.CurrentUser)
                                End Using
                            End If

                        Case "/#"   ' license MRU - instance password
                            If Value.StartsWith("*") Then
                                CmdMRUInstancePw = Value
                            Else
                                Using New SPILicense(cSPI)
                                    CmdMRUInstancePw = SPICrypto.Symmetric.TranslateTo(Value, SPICrypto.ProtectionScope.LocalMachine)
                                End Using
                            End If

                        Case Else
                            ' The whole token is reported, not just the two-character switch.
                            AlertMessages.Append(String.Format(SPI_Msg(2841), Delimited))
                            AlertMessages.Append(ControlChars.CrLf)
                    End Select

                End If
            Loop

            ' This runs after the loop, so /P takes effect wherever it appears. It is set before
            ' LogStart so the trace file is written to that folder.
            cSPI.cMELRADEXLog.LogFolder = CmdTraceFolder   'change to the path defined on the command line, when no command line parameter then reset to the default location.

            ' When both /TW and /T are given, /TW decides the wrap setting.
            If m_paramTraceWrap Then
                ' if the command line includes the trace wrap parameter then trace is on. With or without the On command. This overrides the control value.
                cSPI.cMELRADEXLog.LogStart(True, True, 1000)
            ElseIf TurnTraceOn Then  ' the command line included the Trace On flag.
                cSPI.cMELRADEXLog.LogStart(True, True, 0)
            End If

            ' Every syntax error is shown together in one alert, and the database is not opened.
            If AlertMessages.Length > 0 Then
                g_WPFThemes.DisplayAlert(AlertMessages.ToString)
                Exit Function
            Else ' else no syntax errors. Wait to verify both of the database links before showing settings. The GUI must be displayed before this routine is called.
                Dim mruItem As DbMRUItem = Nothing
                ' Only /D creates the MRU item. Without it, /I, /H, /$ and /# have no effect, and
                ' ValidateDB receives Nothing.
                If Len(SyncSQLDB) > 0 Then
                    mruItem = New DbMRUItem With {.DatabaseName = SyncSQLDB, .Register1 = CmdMRUDBPw, .Register2 = CmdMRUInstancePw, .SQLInstanceName = SyncSQLInstance, .SQLFailoverPartner = SyncSQLDBFailover}
                End If

                ' A Nothing result means the database opened.
                Dim spiEx As MELRADEXException = Globals.cSyncDBAccess.ValidateDB(ValidateDB_Options.FileOpen, mruItem)
                If spiEx IsNot Nothing Then
                    g_WPFThemes.DisplayAlert(String.Format("Failed to open the database. " & Environment.NewLine & MELRADEXException.MELRADEX_ExceptionMessage(spiEx)))
                    Exit Function
                End If

                ' validate the parameters
                If Len(RegisterGUID) > 0 Then  ' In operation see if the registration can be identified. Otherwise if the database is corrupt the license can't be validated.
                    ' The /G check can run only after the database is open, since it needs the
                    ' stored GUID. The comparison is exact and case-sensitive.
                    If RegisterGUID <> cSyncCommon.GetDatabaseGUID() Then
                        g_WPFThemes.DisplayAlert($"/G{RegisterGUID} does not match the database GUID. " &
                                                 "Processing has been aborted. ")
                        Exit Function
                    End If
                End If

            End If

            ProcessCommandLine = True

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            g_WPFThemes.DebugNotify(ex)
        Finally
            ' Finally makes sure SPIExit is matched on every early Exit Function as well as on
            ' exceptions.
            cSPI.MELRADEXExit(enterLevel)
        End Try

    End Function

End Class
End Namespace

#Enable Warning IDE1006 ' Naming Styles
