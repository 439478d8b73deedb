' Prepares the application at startup: it resets the shared job status, registers the local
' service configuration, loads the sync options and then turns the command line into global
' settings, log settings and a connection to a status service. AppInit must run first because
' ProcessCommandLine reads the option values that AppInit loads into cSyncCommon, and it receives
' the ValriRia object that AppInit creates. ProcessCommandLine parses every switch and collects
' all problems in one message, then applies trace and log folders and builds the start operands
' for a job that is not yet running. Finally it picks either the local service or a remote
' scheduler endpoint and connects to it. Both methods signal failure only through a False result,
' after showing an alert or a debug notice.
Option Explicit On
Option Strict On
Option Infer On
Imports ValriRiaLib
Imports SPIComServiceSetLib
Imports ZendaTec
Imports LandaRia
Imports ElvaVo
Imports System.IO
Imports System.Threading

''' <summary>
''' Holds no fields; its state lives in the shared globals (g_CurrentStatus, cSyncCommon,
''' ServiceSet, StatusServer, g_StartCmdOperands and the g_ option values) that these two methods
''' fill.
''' </summary>
Friend Class AppInitialize

    Private Const ModuleName As String = "AppInitialize"

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Returns True only when every step succeeds and the command line is accepted; any exception
    ''' or a rejected command line leaves the result False.
    ''' </summary>
    Public Function AppInit() As Boolean

        Dim nRetVal As Boolean
        Dim iEnter As Integer

        Const MethodName As String = "AppInit"

        Try

            ' The handle from Enter is passed to Exit in the Finally block, so the pairing holds
            ' on every path out of the Try, including the GoTo and exceptions.
            iEnter = cSPI.MELRADEXEnter(ModuleName & "." & MethodName)

            ' Starts from a clean status: new JobStatus and JobStatistics objects replace any
            ' earlier ones, and the three times are set to the library's zero date rather than
            ' left at their defaults.
            With g_CurrentStatus

                .Messages = SPI_Msg(658)
                .ScanSubFolder = ""

                .JobStatus = New JobStatus

                With g_CurrentStatus.JobStatus
                    .JobCompletedTime = MELRADEXBase.DBDateZero
                    .JobStartTime = MELRADEXBase.DBDateZero
                    .RelationStartTime = MELRADEXBase.DBDateZero
                    .ServerName = ""
                End With

                .JobStatistics = New JobStatistics

            End With

            ' This ValriRia instance is later handed to ProcessCommandLine and on to the
            ' ComServiceSet, so the service config registered here is the one the local service
            ' item is built from.
            Dim clsValriRia As New ValriRia(cSPI, MELRADEXBase.ProductIds.None)

            clsValriRia.InitServiceConfig2(False)

            ' Registers a TCP, compress-only config for the local machine flagged as the local
            ' service; ProcessCommandLine falls back to this entry when no complete remote
            ' scheduler connection is given.
            clsValriRia.FindOrCreateServiceConfig(SPIStdBaseWLib.MachineName.LocalMachine.ComputerName, "", MFTEnums.AgentConfig_Flags.SrvLocalService,
                                                      MFTEnums.BindingTypes.TCP, MFTEnums.EncryptionTypes.CompressOnly, 0, MFTEnums.Server_ServiceConfigsFlags.None)

            ' Must be created and its options read before ProcessCommandLine runs, because that
            ' method reads OptUITraceFolder and OptTraceUserInterface from this object.
            cSyncCommon = New SyncCommonLib.SyncCommon(cSPI, cSPIW, , Nothing)          'Start SyncCommonLib
            cSyncCommon.SyncOptionsGet()                                                      'get all the system options.

            ' A False result covers help output (/?), rejected operands and a failed connection,
            ' so the log line is written in all of those cases.
            If ProcessCommandLine(clsValriRia) = False Then                                    'Handle operands from Command Line
                cSPI.cMELRADEXLog.InsertMsg("Command line not valid", True)
                GoTo AppInitExit
            End If

            ' Skipped by the GoTo above, so a rejected command line returns False.
            nRetVal = True

' The label sits inside the Try, so jumping here still runs the Finally block before the function
' returns.
AppInitExit:
        Catch ex As Exception

            ' Exceptions are reported but not rethrown; the caller only sees the False result.
            Call SPI_AssertErrAttach(ex)
            g_WPFThemes.DebugNotify(New MELRADEXException(cSPI, ex))

        Finally

            cSPI.MELRADEXExit(iEnter)

        End Try

        Return nRetVal

    End Function


    ''' <summary>
    ''' Parses the program's command line into local option values and globals, reports every
    ''' invalid switch in one alert, sets up tracing, builds g_StartCmdOperands when no job id was
    ''' passed in, then creates ServiceSet, picks StatusServer and connects it. It returns True for
    ''' an empty command line or a successful connection, and False otherwise.
    ''' </summary>
    Private Function ProcessCommandLine(clsValriRia As ValriRia) As Boolean
        Dim nRetVal As Boolean

        Dim CmdLineOperands As String

        Dim nEnter As Integer
        Dim Arguments As String
        Dim Argument As String
        Dim Operand As String
        Dim Operand2 As String

        Dim sOption_JetPath As String = ""
        Dim sOption_SQLDBName As String = ""
        Dim sOption_SQLDBServerName As String = ""
        Dim sOption_SQLFailServer As String = ""
        Dim sOption_JobName As String = ""
        Dim sOption_ScheduleName As String = ""
        Dim sOption_MonName As String = ""
        Dim sOption_SchedulerService As String = ""
        Dim sOption_SchedulerServiceServerName As String = ""
        Dim sOption_UITraceFolder As String = ""
        Dim sOption_JobIdAdditional As String = ""
        Dim sOption_Description As String = ""
        Dim sOption_UserName As String = ""

        ' Collects every error message; after parsing, any text in it makes the whole command line
        ' fail, even for messages that say the option was only ignored.
        Dim ErrorMessage As New System.Text.StringBuilder(512)   ' Var to hold error msg, used to display error later
        Dim TraceUserInterface As Boolean
        Dim bTraceScanWarn As Boolean
        Dim OptionXT As Boolean

        Dim sOption_DefaultToTabNum As String = ""

        Const MethodName As String = "ProcessCommandLine"

        Dim ServerFlags As String = ""
        Dim SchedulerEndpoint As String = ""

        ' Holds the /B value; it is passed on in the start operands only when it was set to 0, 1
        ' or 2.
        Dim nDisplayType As Integer = -1  ' -1 = none given, 0=hover, 1=toast, 2 = toast, no auto dismiss

        Try
            nEnter = cSPI.MELRADEXEnter(ModuleName & "." & MethodName)

            ' Command() yields the raw argument text after the program name, as one string.
            CmdLineOperands = Command()                        'Get all the Cmd line Operands

            Operand = CmdLineOperands
            cSPI.cMELRADEXLog.InsertMsg("CmdOperands = " & CmdLineOperands, True)

            ' An empty or blank command line returns True at once, so none of the later steps run:
            ' no job id is generated, no start operands are built and no service connection is
            ' made.
            If Len(Trim(CmdLineOperands)) = 0 Then
                nRetVal = True
                GoTo ProcessCmdExit
            End If

            ' The loop ends only when Operand is empty, so it relies on the parse call consuming
            ' one space-delimited token from Operand on each pass.
            While Len(Operand) <> 0
                Arguments = Trim(cSPI.MELRADEX_ParseDelimitedString(Operand, " "))
                If Len(Arguments) <> 0 Then
                    ' The switch is always the first two characters, upper-cased, so /d and /D
                    ' match the same case; for "/TW" Argument is "/T" and Operand2 is "W".
                    Argument = UCase(Left(Arguments, 2))
                    If Len(Arguments) > 2 Then
                        ' The value is the text after the two-character switch, passed through the
                        ' same parser and trimmed; a bare switch such as "/T" gives an empty
                        ' Operand2.
                        Operand2 = Trim(cSPI.MELRADEX_ParseDelimitedString(Mid(Arguments, 3), " "))
                    Else
                        Operand2 = ""
                    End If

                    ' Each Continue While below skips storing that option and moves to the next
                    ' token; since nothing follows the Select inside the loop, the message it
                    ' appended is what matters.
                    Select Case Argument
                        ' Builds the help text and shows it, then jumps out with the result still
                        ' False, so AppInit treats a help request as an invalid command line and
                        ' stops.
                        Case "/?"                                        'Check for Help
                            With ErrorMessage
                                .Append(String.Format(SPI_Msg(2810), cSPI.MELRADEX_ProgramName))                         '2810	The following commands can be used with
                                .Append(vbCrLf)
                                .Append(SPI_Msg(2831))                                                  '2831	If a command contains spaces it must be enclosed in quotes.
                                .Append(SPI_Msg(2811))                                                  '2811	 Example: MyCmd /A"Option Test"
                                .Append(SPI_Msg(2812))                                                  '2812	 Options /A and /B are mutually exclusive, do not use both.
                                .Append(SPI_Msg(2813))                                                  '2813	 The apostrophe ('), Double-Quotes ("), Back-Quotes (`) and
                                .Append(SPI_Msg(2814))                                                  '2814	Tab (0x09) characters should not be used in quoted commands.
                                .Append(vbCrLf)
                                .Append(vbCrLf)
                                .Append("/?")
                                .Append(vbTab)
                                .Append(SPI_Msg(2815))                                                  '2815	This command
                                .Append(vbCrLf)
                                .Append(vbTab)
                                .Append(SPI_Msg(2816))                                                  '2816	Help <cont>
                                .Append(vbCrLf)
                                .Append(vbCrLf)
                                .Append("/E""Product code""")
                                .Append(vbCrLf)
                                .Append(vbCrLf)
                                .Append(SPI_Msg(5583))                                '5583	Specify the product in which this program should run.
                                .Append(vbCrLf)
                                .Append(SPI_Msg(5584))                                '5584	This Setting should normally not be specified.
                                .Append(vbCrLf)
                                .Append(SPI_Msg(2829))                                                  '2829	/T"W"		     Enable TraceStatus at Warning log level.
                                .Append(vbCrLf)
                                .Append(vbTab)
                                .Append(SPI_Msg(3430))                                                  '3430	/T"W"		will display any NT level start error messages.	
                                .Append(vbCrLf)
                                .Append(vbTab)
                                .Append(SPI_Msg(3431))                                                  '3431	Normal operation uses this tracing level.
                                .Append(vbCrLf)
                                .Append(SPI_Msg(2830))                                                  '2830	/T"A"		     Enable TraceStatus at All log level.
                                .Append(vbCrLf)
                                .Append(vbTab)
                                .Append(SPI_Msg(3431))                                                  '3431	Normal operation uses this tracing level.
                                .Append(vbCrLf)
                                .Append(SPI_Msg(4445))                                                  '4445	/T		         Enable TraceStatus for All.
                                .Append(vbCrLf)
                                .Append(vbTab)
                                .Append(SPI_Msg(2837))                                                  '2837	This adds memory usage statistics to the log file.
                                .Append(vbCrLf)
                                .Append(vbCrLf)
                                .Append(SPI_Msg(4700))                                                  '4700	/D"Database Name"                                 
                                .Append(vbCrLf)
                                .Append(SPI_Msg(3434))                                                  '3434	Required - Database Name for job to run.
                                .Append(vbCrLf)
                                .Append(SPI_Msg(6130))                                                  '6130	In older versions this was the name of the ODBC Data Source Name.
                                .Append(vbCrLf)
                                .Append(SPI_Msg(4701))                                                  '4701	If this option is present, the /J option must not be present.
                                .Append(vbCrLf)
                                .Append(vbCrLf)

                                .Append("/L""Scheduler Service DNS Name or IP address"" to identify the Scheduler Service to use to launch the job. ")
                                .Append(vbCrLf)
                                .Append(vbTab)
                                .Append(SPI_Msg(5410))  'Specify the name (or IP address) of the machine hosting the scheduler service.
                                .Append(vbCrLf)

                                .Append("/5port" & vbTab & "to override the default listening port used by the communications")
                                .Append(vbCrLf)
                                .Append(vbTab)
                                .Append(SPI_Msg(5411)) 'Scheduler Service (or Status Server or Config Server) in place of the default port (2145).
                                .Append(vbCrLf)
                                .Append("/XT") : .Append(vbTab)
                                .Append(SPI_Msg(5585))                                '5585	Required if the forced termination option was used before.
                                .Append(vbCrLf)
                            End With

                            ' The help alert also shows any errors from switches parsed before /?,
                            ' since they share this builder.
                            g_WPFThemes.DisplayAlert(ErrorMessage.ToString)
                            GoTo ProcessCmdExit
                        Case "/E"                                       'Spi Product ID
                            ' A non-numeric value makes CInt throw; that is not caught here, so
                            ' the outer Catch reports it and the method returns False.
                            cSPI.MELRADEX_ProductId = CType(CInt(Operand2), MELRADEXBase.ProductIds)
                        Case "/T"                                        'Trace
                            ' W selects warning-level tracing, A or an empty value selects full
                            ' tracing, M starts memory statistics, and TB and TH set the log
                            ' detail level; the tracing choice only takes effect after the loop.
                            If UCase(Operand2) = "W" Then
                                bTraceScanWarn = True
                            ElseIf UCase(Operand2) = "M" Then
                                cSPI.cMELRADEXLog.MemoryStatsStart()
                            ElseIf UCase(Operand2) = "A" Then
                                TraceUserInterface = True
                            ElseIf UCase(Operand2) = "TB" Then
                                cSPI.cMELRADEXLog.DetailLevel = 1792
                            ElseIf UCase(Operand2) = "TH" Then
                                cSPI.cMELRADEXLog.DetailLevel = 1536
                            Else
                                If Len(Operand2) = 0 Then
                                    TraceUserInterface = True
                                Else
                                    ErrorMessage.Append(String.Format(SPI_Msg(2825), Argument, Operand2))       ' "2825     INVALID trace option '&1 &2'"
                                    ErrorMessage.Append(vbCrLf)
                                    Continue While
                                End If
                            End If

                        Case "/G"
                            ' Builds the path of the grid settings file under the user's Personal
                            ' (Documents) folder; /G deletes it if it exists and sets nothing
                            ' else.
                            Dim JobLocation = cSPI.MELRADEX_NoBackslashAtEnd(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "") & "\Example Vendor\ExampleSync\StatusDGrid.xml"

                            If File.Exists(JobLocation) Then
                                File.Delete(JobLocation)
                            End If


                        Case "/L"
                            ' Like most value options below, a second occurrence is rejected and
                            ' the first value kept, and an empty value is rejected; either message
                            ' then makes the command line fail.
                            If Len(sOption_SchedulerService) > 0 Then
                                ErrorMessage.Append(String.Format(SPI_Msg(2838), Argument))   ' 2838 = Option specified more than once. Ignored - '&1'
                                ErrorMessage.Append(vbCrLf)
                                Continue While
                            End If
                            If Len(Operand2) = 0 Then
                                ErrorMessage.Append(String.Format(SPI_Msg(5412), Argument))   ' 5412 =  Option specified but no value was supplied. Ignored - '&1'
                                ErrorMessage.Append(vbCrLf)
                                Continue While
                            End If
                            sOption_SchedulerService = Operand2

                        Case "/5"
                            If Len(ServerFlags) > 0 Then
                                ErrorMessage.Append(String.Format(SPI_Msg(2838), Argument))   ' 2838 = Option specified more than once. Ignored - '&1'
                                ErrorMessage.Append(vbCrLf)
                                Continue While
                            End If
                            If Len(Operand2) = 0 Then
                                ErrorMessage.Append(String.Format(SPI_Msg(5413), Argument))   ' 5413 =  Option specified but no value was supplied. Ignored - '&1'
                                ErrorMessage.Append(vbCrLf)
                                Continue While
                            End If
                            ServerFlags = Operand2

                        Case "/8"
                            If Len(SchedulerEndpoint) > 0 Then
                                ErrorMessage.Append(String.Format(SPI_Msg(2838), Argument))   ' 2838 = Option specified more than once. Ignored - '&1'
                                ErrorMessage.Append(vbCrLf)
                                Continue While
                            End If
                            If Len(Operand2) = 0 Then
                                ErrorMessage.Append(String.Format(SPI_Msg(5413), Argument))   ' 5413 =  Option specified but no value was supplied. Ignored - '&1'
                                ErrorMessage.Append(vbCrLf)
                                Continue While
                            End If
                            SchedulerEndpoint = Operand2

                        Case "/9"
                            If Len(sOption_SchedulerServiceServerName) > 0 Then
                                ErrorMessage.Append(String.Format(SPI_Msg(2838), Argument))   ' 2838 = Option specified more than once. Ignored - '&1'
                                ErrorMessage.Append(vbCrLf)
                                Continue While
                            End If
                            If Len(Operand2) = 0 Then
                                ErrorMessage.Append(String.Format(SPI_Msg(5413), Argument))   ' 5413 =  Option specified but no value was supplied. Ignored - '&1'
                                ErrorMessage.Append(vbCrLf)
                                Continue While
                            End If
                            sOption_SchedulerServiceServerName = Operand2

                        Case "/J"
                            ' /J and /D exclude each other in both orders: whichever appears first
                            ' wins and the other is reported. /H and /I are stored without that
                            ' check.
                            If Len(sOption_JetPath) > 0 Then
                                ErrorMessage.Append(String.Format(SPI_Msg(2838), Argument))    ' '2838	Option specified more than once. Ignored - '&1'
                                ErrorMessage.Append(vbCrLf)
                                Continue While
                            End If

                            If Len(sOption_SQLDBName) > 0 Then
                                ErrorMessage.Append(SPI_Msg(2839))                             '2839	/J and /D and /H are mutually exclusive, do not use both.
                                ErrorMessage.Append(vbCrLf)
                                Continue While
                            End If

                            sOption_JetPath = Operand2

                            ' The global is set as soon as the value is accepted, so later code
                            ' can read it even though the local copy drives the start operands.
                            g_JetPath = sOption_JetPath

                        Case "/D"
                            If Len(sOption_SQLDBName) > 0 Then
                                ErrorMessage.Append(String.Format(SPI_Msg(2838), Argument))    ' 2838 = Option specified more than once. Ignored - '&1'
                                ErrorMessage.Append(vbCrLf)
                                Continue While
                            End If
                            If Len(sOption_JetPath) > 0 Then
                                ErrorMessage.Append(SPI_Msg(2839))                             ' 2839 = /J and /D and /H are mutually exclusive, do not use both.
                                ErrorMessage.Append(vbCrLf)
                                Continue While
                            End If

                            If Len(Operand2) = 0 Then
                                ErrorMessage.Append(SPI_Msg(2840))                             ' 2840 = /D cannot be empty.
                                ErrorMessage.Append(vbCrLf)
                                Continue While
                            End If

                            sOption_SQLDBName = Operand2

                            g_SQLDBName = sOption_SQLDBName

                        Case "/I"
                            If Len(sOption_SQLDBServerName) > 0 Then
                                ErrorMessage.Append(String.Format(SPI_Msg(2838), Argument))    ' '2838	Option specified more than once. Ignored - '&1'
                                ErrorMessage.Append(vbCrLf)
                                Continue While
                            End If

                            sOption_SQLDBServerName = Operand2

                            g_SQLDBServerName = sOption_SQLDBServerName

                        Case "/H"
                            If Len(sOption_SQLFailServer) > 0 Then
                                ErrorMessage.Append(String.Format(SPI_Msg(2838), Argument))    ' '2838	Option specified more than once. Ignored - '&1'
                                ErrorMessage.Append(vbCrLf)
                                Continue While
                            End If

                            sOption_SQLFailServer = Operand2

                            g_SQLFailServer = sOption_SQLFailServer


                        Case "/R"
                            If Len(sOption_JobName) > 0 Then
                                ErrorMessage.Append(String.Format(SPI_Msg(2838), Argument))    ' '2838	Option specified more than once. Ignored - '&1'
                                ErrorMessage.Append(vbCrLf)
                                Continue While
                            End If
                            ' /R, /S and /M identify the job to start and exclude each other; the
                            ' first one given is kept and any later one is reported as a possible
                            ' conflict.
                            If Len(sOption_ScheduleName) > 0 Or Len(sOption_MonName) > 0 Then
                                ErrorMessage.Append(SPI_Msg(3352))     '3352	Options specified that may conflict.
                                ErrorMessage.Append(vbCrLf)
                                Continue While
                            End If
                            sOption_JobName = Operand2

                        Case "/S"
                            If Len(sOption_ScheduleName) > 0 Then
                                ErrorMessage.Append(String.Format(SPI_Msg(2838), Argument))    ' '2838	Option specified more than once. Ignored - '&1'
                                ErrorMessage.Append(vbCrLf)
                                Continue While
                            End If
                            If Len(sOption_JobName) > 0 Or Len(sOption_MonName) > 0 Then
                                ErrorMessage.Append(SPI_Msg(3352))     '3352	Options specified that may conflict.
                                ErrorMessage.Append(vbCrLf)
                                Continue While
                            End If
                            sOption_ScheduleName = Operand2

                        Case "/M"
                            If Len(sOption_MonName) > 0 Then
                                ErrorMessage.Append(String.Format(SPI_Msg(2838), Argument))    ' '2838	Option specified more than once. Ignored - '&1'
                                ErrorMessage.Append(vbCrLf)
                                Continue While
                            End If
                            If Len(sOption_ScheduleName) > 0 Or Len(sOption_JobName) > 0 Then
                                ErrorMessage.Append(SPI_Msg(3352))     '3352	Options specified that may conflict.
                                ErrorMessage.Append(vbCrLf)
                                Continue While
                            End If
                            sOption_MonName = Operand2

                        Case "/P"
                            If Len(sOption_UITraceFolder) > 0 Then
                                ErrorMessage.Append(String.Format(SPI_Msg(2838), Argument))   ' 2838 = Option specified more than once. Ignored - '&1'
                                ErrorMessage.Append(vbCrLf)
                                Continue While
                            End If
                            sOption_UITraceFolder = Operand2

                        Case "/U"
                            If Len(sOption_UserName) > 0 Then
                                ErrorMessage.Append(String.Format(SPI_Msg(2838), Argument))   ' 2838 = Option specified more than once. Ignored - '&1'
                                ErrorMessage.Append(vbCrLf)
                                Continue While
                            End If
                            sOption_UserName = Operand2

                        Case "/C"
                            If Len(sOption_DefaultToTabNum) > 0 Then
                                ErrorMessage.Append(String.Format(SPI_Msg(2838), Argument))   ' 2838 = Option specified more than once. Ignored - '&1'
                                ErrorMessage.Append(vbCrLf)
                                Continue While
                            End If
                            sOption_DefaultToTabNum = Operand2

                        Case "/N"
                            If Len(sOption_Description) > 0 Then
                                ErrorMessage.Append(String.Format(SPI_Msg(2838), Argument))   ' 2838 = Option specified more than once. Ignored - '&1'
                                ErrorMessage.Append(vbCrLf)
                                Continue While
                            End If
                            sOption_Description = Operand2

                        Case "/2", "/3", "/4"    ' used by preview
                            ' Each of these switches is appended with a leading space and its
                            ' switch text, e.g. "/2abc /3x" gives " /2abc /3x", and may repeat;
                            ' the result is passed on unchanged in the start operands.
                            sOption_JobIdAdditional &= " " & Argument & Operand2

                        Case "/6"  ' JobidforJob
                            ' An empty GUID counts as not set, so a given job id later marks the
                            ' job as already active and skips building start operands.
                            If g_JobIdForJob <> Guid.Empty Then
                                ErrorMessage.Append(String.Format(SPI_Msg(2838), Argument) & vbCrLf) 'Option specified more than once. Ignored - '&1'
                                Continue While
                            End If
                            Try
                                g_JobIdForJob = New Guid(Operand2)
                            Catch ex1 As Exception
                                ErrorMessage.Append(String.Format(SPI_Msg(4703), Operand2) & vbCrLf) '4703	'&1' is not a valid Job Id.                     
                            End Try

                        Case "/7"   ' DB GUID
                            If g_DBGuid <> Guid.Empty Then
                                ErrorMessage.Append(String.Format(SPI_Msg(2838), Argument) & vbCrLf) 'Option specified more than once. Ignored - '&1'
                                Continue While
                            End If
                            Try
                                ' An invalid GUID string makes the constructor throw; the message
                                ' is added and the global stays empty.
                                g_DBGuid = New Guid(Operand2)
                            Catch ex1 As Exception
                                ErrorMessage.Append(String.Format(SPI_Msg(5414), Operand2) & vbCrLf) ' 5414	 Value '&1' is not a valid for this option.
                            End Try

                        Case "/X"
                            ' P marks the run as coming from preview, which later turns off
                            ' scheduler mode; T is passed on as /XT in the start operands; any
                            ' other value is reported.
                            If UCase(Operand2) = "P" Then
                                g_FromPreview = True
                            ElseIf UCase(Operand2) = "T" Then
                                OptionXT = True
                            Else
                                ErrorMessage.Append(String.Format(SPI_Msg(2838), Argument))
                                ErrorMessage.Append(vbCrLf)
                                Continue While
                            End If

                        Case "/Z"
                            Try
                                ' Sets the UI culture of the current thread only; an unknown
                                ' culture name throws and is reported with the exception text.
                                Dim uiCulture = New System.Globalization.CultureInfo(Operand2)
                                Thread.CurrentThread.CurrentUICulture = uiCulture
                            Catch ex As Exception
                                ErrorMessage.AppendFormat(SPI_Msg(2865), Operand2)  '2865	Invalid culture '&1'
                                ErrorMessage.Append(MELRADEXException.MELRADEX_ExceptionMessage(ex))
                            End Try


                        Case "/B"   ' how to display Alerts
                            Try
                                ' Only 0, 1 and 2 are accepted; another number is reported and a
                                ' non-number throws in Integer.Parse, which is also reported.
                                Dim nValue As Integer = Integer.Parse(Operand2)
                                If nValue = 0 Or nValue = 1 Or nValue = 2 Then
                                    nDisplayType = nValue
                                Else
                                    ErrorMessage.AppendFormat(SPI_Msg(6131), Operand2)
                                    '6131	Number '&1' invalid - alert display option is set to Hover'
                                End If
                            Catch ex As Exception
                                ErrorMessage.AppendFormat(SPI_Msg(6132), Operand2)  '6132	Invalid number '&1' for alert option override on command line. Option ignored.
                                ErrorMessage.Append(MELRADEXException.MELRADEX_ExceptionMessage(ex))
                            End Try

                        Case "/$"
                            ' A value that begins with "*" is stored unchanged; any other value is
                            ' transformed by TranslateTo, with 1 for /$ and 2 for /#, while a
                            ' license object is held open. Both are passed on only with a /D
                            ' database.
                            If Operand2.StartsWith("*") Then
                                g_Register1 = Operand2
                            Else
                                Using LicenseH As New SPILicenseLib.SPILicense(cSPI)
                                    g_Register1 = SPILicenseLib.SPICrypto.Symmetric.TranslateTo(Operand2, 1)
                                End Using
                            End If


                        Case "/#"
                            If Operand2.StartsWith("*") Then
                                g_Register2 = Operand2
                            Else
                                Using LicenseH As New SPILicenseLib.SPILicense(cSPI)
                                    g_Register2 = SPILicenseLib.SPICrypto.Symmetric.TranslateTo(Operand2, 2)
                                End Using
                            End If
                        ' Reports the whole token, not just the two-character switch, so the user
                        ' sees the text as typed.
                        Case Else
                            ErrorMessage.Append(String.Format(SPI_Msg(2841), Arguments))   '2841	'&1' is not a valid operand
                            ErrorMessage.Append(vbCrLf)
                            Continue While
                    End Select
                End If
            End While

            ' Any collected message fails the whole command line, even when every problem was an
            ' ignored duplicate.
            If ErrorMessage.Length > 0 Then

                g_WPFThemes.DisplayAlert(ErrorMessage.ToString)
                nRetVal = False
                GoTo ProcessCmdExit
            End If

            ' With no /6 value a fresh job id is made and passed on in the start operands; with
            ' one, the job is treated as already running.
            If g_JobIdForJob = Guid.Empty Then
                g_JobIdForJob = Guid.NewGuid()
            Else
                g_ActiveJob = True
            End If

            ' Preview runs never go through the scheduler; /L below sets scheduler mode only for
            ' jobs that are not active, and preview is not excluded there.
            If g_FromPreview Then
                g_ViaScheduler = False
            End If

            ' The folder from the sync options is applied first, so a /P folder set below replaces
            ' it.
            If Len(cSyncCommon.OptUITraceFolder) > 0 Then
                cSPI.cMELRADEXLog.LogFolder = cSyncCommon.OptUITraceFolder
            End If

            If cSyncCommon.OptTraceUserInterface Then
                TraceUserInterface = True
            End If

            ' The /P folder gets a trailing backslash added before it is used as the log folder.
            If Len(sOption_UITraceFolder) > 0 Then
                cSPI.cMELRADEXLog.LogFolder = cSPI.MELRADEX_BackslashAtEnd(sOption_UITraceFolder, "\")
            End If

            ' Full tracing (level 0) wins over warning tracing (level 1000); with neither, logging
            ' is stopped. The command line is logged again after the log restarts so it appears in
            ' the new log.
            If TraceUserInterface Then
                cSPI.cMELRADEXLog.LogStart(True, True, 0)
                cSPI.cMELRADEXLog.InsertMsg("CmdOperands = " & CmdLineOperands, True)
            ElseIf bTraceScanWarn Then
                cSPI.cMELRADEXLog.LogStart(True, True, 1000)   'Start Trace with a Warning level
            Else
                cSPI.cMELRADEXLog.LogStop()
            End If

            ' This app can only be run by the Job Scheduler as a snap in control or by the user to specify a Job Name to status
            If Len(sOption_SchedulerService) > 0 Then
                ' A scheduler service name selects scheduler mode only for jobs that were not
                ' already given a job id.
                If g_ActiveJob = False Then   'Is user initiated job.
                    g_ViaScheduler = True
                End If
            End If

            ' A job that is not yet running must be named by /R, /S or /M; otherwise the start
            ' operands cannot identify it and the method fails.
            If g_ActiveJob = False Then
                If Len(sOption_ScheduleName) = 0 AndAlso
                   Len(sOption_MonName) = 0 AndAlso
                   Len(sOption_JobName) = 0 Then
                    g_WPFThemes.DisplayAlert("The job to start was not identified by a Job, Schedule, or Real-Time Monitor name. ")
                    nRetVal = False
                    GoTo ProcessCmdExit
                End If

                ' Appends to g_StartCmdOperands without clearing it first; the operands rebuild a
                ' command line for the job from the accepted options.
                With g_StartCmdOperands
                    If Len(sOption_JetPath) > 0 Then
                        .Append(" /J""")
                        ' Embedded quotes are doubled inside the quoted value, e.g. a path a"b
                        ' becomes /J"a""b".
                        .Append(Replace(sOption_JetPath, """", """"""))
                        .Append("""")
                    ElseIf Len(sOption_SQLDBName) > 0 Then
                        ' With /D the server names are always written, even when empty; e.g.
                        ' /DSales with no /I or /H gives ' /I"" /H"" /D"Sales" '.
                        .AppendFormat(" /I""{0}"" /H""{1}"" /D""{2}"" ", Replace(sOption_SQLDBServerName, """", """"""),
                                      Replace(sOption_SQLFailServer, """", """"""), Replace(sOption_SQLDBName, """", """"""))
                        ' The register values are written inside quotes without doubling embedded
                        ' quotes.
                        If (Not String.IsNullOrEmpty(g_Register1)) Then
                            .AppendFormat(" /$""{0}"" ", g_Register1)
                        End If
                        If (Not String.IsNullOrEmpty(g_Register2)) Then
                            .AppendFormat(" /#""{0}"" ", g_Register2)
                        End If
                    End If
                    If OptionXT Then .Append(" /XT")
                    ' At most one of /R, /S and /M can be set after parsing, so this order only
                    ' picks the one present.
                    If Len(sOption_JobName) > 0 Then
                        .Append(" /R""")
                        .Append(Replace(sOption_JobName, """", """"""))
                        .Append("""")
                    ElseIf Len(sOption_ScheduleName) > 0 Then
                        .Append(" /S""")
                        .Append(Replace(sOption_ScheduleName, """", """"""))
                        .Append("""")
                    ElseIf Len(sOption_MonName) > 0 Then
                        .Append(" /M""")
                        .Append(Replace(sOption_MonName, """", """"""))
                        .Append("""")
                    End If
                    If nDisplayType <> -1 Then
                        .AppendFormat(" /B{0} ", nDisplayType)
                    End If
                    If Len(sOption_JobIdAdditional) > 0 Then .Append(sOption_JobIdAdditional)
                    .AppendFormat(" /C""{0}""", SPIStdBaseWLib.MachineName.LocalMachine.ComputerName)
                    .AppendFormat(" /U""{0}""", System.Environment.UserDomainName & "\" & System.Environment.UserName)
                    If Len(sOption_Description) > 0 Then
                        .AppendFormat(" /N""{0}""", Replace(sOption_Description, """", """"""))
                    End If
                    ' The job id always comes last, so the started job carries the same id as this
                    ' run.
                    .AppendFormat(" /6{0}", g_JobIdForJob.ToString)
                End With

            End If

            ' Created on every path that reaches here, before deciding between the local and
            ' remote service.
            ServiceSet = New ComServiceSet(cSPI, clsValriRia)
            ' Scheduler mode needs the /5 connection flags; the scheduler host from /9 defaults to
            ' the /L name when not given.
            If g_ViaScheduler Then
                If Len(ServerFlags) = 0 Then
                    g_WPFThemes.DisplayAlert($"The connection information for the Scheduler Service on '{sOption_SchedulerService}' was not passed. " &
                                             "The job cannot be started. ")
                    nRetVal = False
                    GoTo ProcessCmdExit
                End If
                If Len(sOption_SchedulerServiceServerName) = 0 Then
                    sOption_SchedulerServiceServerName = sOption_SchedulerService
                End If
            End If

            ' A remote connection needs all three of /5, /8 and a server name; if any is missing,
            ' the local service entry registered in AppInit is used.
            If Len(ServerFlags) = 0 OrElse Len(SchedulerEndpoint) = 0 OrElse Len(sOption_SchedulerServiceServerName) = 0 Then

                StatusServer = ServiceSet.LocalServiceItem

            Else

                ' The flags are "!"-separated fields: binding type, encryption type, port and a
                ' name, e.g. "1!0!9000!name" gives binding 1, encryption 0 and port 9000.
                Dim elements() As String = ServerFlags.Split("!"c)
                Dim BindingType As MFTEnums.BindingTypes
                Dim Encryption As MFTEnums.EncryptionTypes
                Dim PortSpec As Integer = 0
                Dim AuthName As String

                Dim errmesg As String = ""
                Try
                    ' A non-numeric field makes the conversion throw, and fewer than four fields
                    ' makes the index throw; both are caught and turned into a message that
                    ' includes the raw flags.
                    BindingType = CType(elements(0), MFTEnums.BindingTypes)
                    Encryption = CType(elements(1), MFTEnums.EncryptionTypes)
                    PortSpec = CInt(elements(2))
                    AuthName = elements(3)
                Catch ex As Exception
                    SPI_AssertErrAttach(ex)
                    errmesg = SPI_Msg(5418) & ServerFlags
                End Try

                If Len(errmesg) > 0 Then
                    g_WPFThemes.DisplayAlert(errmesg & "The job cannot be started. ")
                    nRetVal = False
                    GoTo ProcessCmdExit
                End If

                ' The config is stored under the /8 endpoint text, and the service item below is
                ' looked up by the same text, so the two calls must use the same value.
                ServiceSet.clsValriRia.FindOrCreateServiceConfig(SchedulerEndpoint, sOption_SchedulerServiceServerName, MFTEnums.AgentConfig_Flags.None,
                                                                     BindingType, Encryption, PortSpec, MFTEnums.Server_ServiceConfigsFlags.None)

                StatusServer = ServiceSet.FindOrCreateServiceItem(SchedulerEndpoint)
            End If

            Dim connectError As MELRADEXException = Nothing
            ' On failure connectError carries the reason; both branches jump to the exit label
            ' with the result set.
            If StatusServer.StatusConnectToService(connectError) Then
                nRetVal = True
                GoTo ProcessCmdExit
            Else
                Dim sMsg As String = connectError.Message
                ' For an endpoint-not-found error the message names the service and adds the
                ' second line of the original error text.
                If connectError.Message.Contains("EndpointNotFoundException") Then
                    Dim errMsg() As String = connectError.Message.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                    sMsg = $"{String.Format(SPI_Msg(5587), StatusServer.DisplayName(False))}" +
                            SPI_Msg(5588) +  '5588 = Verify that the Scheduler Service is installed and running.
                            vbNewLine + vbNewLine +
                            errMsg(1)
                Else
                    sMsg = connectError.Message
                End If
                g_WPFThemes.DisplayAlert(sMsg)
                nRetVal = False
                GoTo ProcessCmdExit
            End If

        Catch ex As Exception
            ' Any exception not handled above, including those from /E, /G or the service calls,
            ' is reported and the method returns False.
            Call SPI_AssertErrAttach(ex)
            g_WPFThemes.DebugNotify(New MELRADEXException(cSPI, ex))
        Finally

            ' Runs on every path, including each GoTo to the label below, since the label lies
            ' outside the Try.
            cSPI.MELRADEXExit(nEnter)

        End Try

' All early exits land here; nRetVal is False unless a path above set it to True.
ProcessCmdExit:
        Return nRetVal

    End Function

End Class                                                 ' End of Class AppInitialize
