' Starts the status application. AppInit creates the shared sync-common object and reads its
' options, then parses the command line. Only if the command line is accepted does it create the
' global status monitor and fill its service set with schedulers and client database objects.
' Options must be read first because ProcessCommandLine uses the trace folder and UI trace
' settings from cSyncCommon. Each method pairs a trace enter with an exit in its Finally block, so
' the exit is logged on every path.
Imports System.IO
Imports System.Text
Imports System.Windows
Imports ValriRiaLib
Imports SPIComServiceSetLib
Imports SPICommonSource
Imports ZendaTec
Imports QuaroTo
Imports ObleRen
Imports LandaRia
Imports SPIStdBaseWLib
Imports GalbeTec
Imports SyncCommonLib
Imports SelriTo
Imports Telerik.Windows.Controls
Imports SyncSQLDBLib

Friend Class AppInitialize
    Const ModuleName As String = "AppInitialize"


    ''' <summary>
    ''' Returns True only after the command line is accepted and the monitor is set up; the early
    ''' exit on a bad command line and any caught exception both leave the default False.
    ''' </summary>
    Public Function AppInit() As Boolean
        Dim EnterID As Integer

        Try
            EnterID = cSPI.MELRADEXEnter("AppInitialize.AppInit", MELRADEXBase.EnterExitTraceLevels.Normal)
            cSyncCommon = New SyncCommonLib.SyncCommon(cSPI, cSPIW, True, Nothing)
            cSyncCommon.SyncOptionsGet()

            ' A rejected command line, including a /? help request, stops startup before the
            ' status monitor is created.
            If Not ProcessCommandLine() Then
                cSPI.cMELRADEXLog.InsertMsg("Command line not valid", True, True)
                Exit Function
            End If

            'Create the StatusMon object
            '----------------------------
            g_cStatusMon = New StatusMon(cSPI, MachineName.LocalMachine.ComputerName)
            ' A missing service set configuration file counts as the first run, and only then does
            ' the loader seed schedulers from the database.
            Dim firstUse As Boolean = Not File.Exists(g_cStatusMon.ServiceSet.clsValriRia.ConfigPath)
            DatabaseLoadFromXML(firstUse)


            Return True

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            cSPI.MELRADEXExit(EnterID)
        End Try
    End Function

    ''' <summary>
    ''' Schedulers come from the database only on first use. A client SQL object is then created for
    ''' each scheduler in the set, and an empty set gives the user guidance instead of an error.
    ''' </summary>
    Private Sub DatabaseLoadFromXML(FirstUse As Boolean)
        Dim EnterID As Integer
        Try
            EnterID = cSPI.MELRADEXEnter("AppInitialize.DatabaseLoadFromXML", MELRADEXBase.EnterExitTraceLevels.Normal)

            'Load any existing Schedulers from the database connection string in
            'the SyncOptions file
            '
            If FirstUse Then
                LoadSchedulersFromDatabase()
            End If

            'Create the Client SQL DB objects from each Scheduler defined in the 
            'resulting Service Set
            '
            CreateClientsFromDB()

            If g_cStatusMon.ServiceSet.Count = 0 Then
                g_WPFThemes.DisplayAlert("You do not have any connections defined to any Schedulers. Before you can view status you need to use the Schedulers button on the Ribbon Bar to define a connection to each Scheduler. ", Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Exit Sub
            End If

        Catch ex As MELRADEXException
            ' Library exceptions carry a message meant for the user and are shown as an alert,
            ' while any other exception goes to the debug notifier.
            g_WPFThemes.DisplayAlert(MELRADEXException.MELRADEX_ExceptionMessage(ex), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            cSPI.MELRADEXExit(EnterID)
        End Try
    End Sub


#Region "Command Line Processing"


    ''' <summary>
    ''' Splits each space-separated operand into an item and a value: the item is its first two
    ''' characters upper-cased, the value is the rest. For example, /TW gives item /T and value W,
    ''' and /PC:\Logs gives item /P and value C:\Logs. Problems are gathered in ReportBuilder so
    ''' they are all shown at once.
    ''' </summary>
    Private Function ProcessCommandLine() As Boolean
        Dim EnterID As Integer
        Dim CmdOperands As String
        Dim CmdOperandsOrig As String
        Dim Operand As String
        Dim Item As String
        Dim Value As String
        Dim LogWrap = False
        Dim LogThreadMem = False
        Dim TraceUIFolder = ""
        Dim ReportBuilder As New StringBuilder(512)

        Try
            EnterID = cSPI.MELRADEXEnter("AppInitialize.ProcessCommandLine", MELRADEXBase.EnterExitTraceLevels.Normal)
            ' CmdOperandsOrig keeps the untouched operands so they can be logged again once
            ' tracing starts.
            CmdOperands = Trim(Command)
            CmdOperandsOrig = CmdOperands
            cSPI.cMELRADEXLog.InsertMsg("CmdOperands = " & CmdOperands, True, True)

            'Process command line entry parms
            '--------------------------------
            Do While Len(CmdOperands)
                ' The loop ends only when CmdOperands is empty, so this call must remove the
                ' leading token on each pass; an empty token is skipped by the length check.
                Operand = Trim(cSPI.MELRADEX_ParseDelimitedString(CmdOperands, " "))
                If Len(Operand) Then
                    Item = UCase(Left(Operand, 2))
                    If Len(Operand) > 2 Then
                        Value = Trim(cSPI.MELRADEX_ParseDelimitedString(Mid(Operand, 3), " "))
                    Else
                        Value = ""
                    End If
                    Select Case Item
                        ' The help text goes into the same builder, so errors from earlier
                        ' operands appear above it. The jump to the exit label skips all tracing
                        ' setup and returns False.
                        Case "/?"
                            'Display allowable options
                            With ReportBuilder
                                .Append(String.Format(SPI_Msg(2810), cSPI.MELRADEX_ProgramName))
                                .Append(vbCrLf)
                                .Append(SPI_Msg(2831))
                                .Append(SPI_Msg(2811))
                                .Append(SPI_Msg(2812))
                                .Append(SPI_Msg(2813))
                                .Append(SPI_Msg(2814))
                                .Append(vbCrLf)
                                .Append(vbCrLf)
                                .Append("/?")
                                .Append(vbTab)
                                .Append(SPI_Msg(2815))
                                .Append(vbCrLf)
                                .Append(vbTab)
                                .Append(SPI_Msg(2816))
                                .Append(vbCrLf)
                                .Append("/T")
                                .Append(vbTab)
                                .Append(SPI_Msg(3426))
                                .Append(vbCrLf)
                                .Append("/TW")
                                .Append(vbTab)
                                .Append(SPI_Msg(3427))
                                .Append(vbCrLf)
                                .Append(SPI_Msg(3428))
                                .Append(vbCrLf)
                                .Append(vbTab)
                                .Append(SPI_Msg(2822))
                                .Append(vbCrLf)
                                .Append(vbCrLf)
                                .Append("/G")
                                .Append(vbTab)
                                .Append(SPI_Msg(5543))
                                .Append(vbCrLf)

                            End With
                            g_WPFThemes.DisplayAlert(ReportBuilder.ToString, Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                            GoTo ProcessCmdLineErrExit

                        ' Only the value is upper-cased here, so /tw and /TW behave alike. W and M
                        ' set flags applied after the loop, TB and TH change the detail level at
                        ' once, a bare /T requests wrap logging, and any other value is reported.
                        Case "/T"
                            Select Case UCase(Value)

                                Case "W"
                                    WrapTracingOn = True

                                Case "M"
                                    LogThreadMem = True

                                Case "TB"
                                    cSPI.cMELRADEXLog.DetailLevel = 1792

                                Case "TH"
                                    cSPI.cMELRADEXLog.DetailLevel = 1536

                                Case Else

                                    If Len(Value) = 0 Then
                                        LogWrap = True
                                    Else
                                        ReportBuilder.Append(String.Format(SPI_Msg(2825), Item, Value))
                                        ReportBuilder.Append(vbCrLf)
                                    End If
                            End Select

                        ' Removes EStatusGrid.xml from a fixed subfolder of the user's Documents
                        ' folder, if it exists.
                        Case "/G"
                            'delete EStatusGrid.xml
                            Dim myPath As String
                            myPath = cSPI.MELRADEX_NoBackslashAtEnd(System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments),
                                                                "") & "\BravaDor\SureSync\EStatusGrid.xml"
                            If File.Exists(myPath) Then
                                File.Delete(myPath)
                            End If

                        ' Only the first /P is kept; a second one is reported rather than
                        ' overriding it.
                        Case "/P"
                            If Len(TraceUIFolder) > 0 Then
                                ReportBuilder.Append(String.Format(SPI_Msg(2838), Item))
                                ReportBuilder.Append(vbCrLf)
                            Else
                                TraceUIFolder = Value
                            End If

                        Case "/D"
                            cSPI.DebugMode = True

                        Case Else
                            ReportBuilder.Append(String.Format(SPI_Msg(2841), Operand))
                            ReportBuilder.Append(vbCrLf)
                    End Select
                End If
            Loop

            ' Any reported problem rejects the whole line, even though valid operands such as /G
            ' have already taken effect.
            If ReportBuilder.Length Then
                g_WPFThemes.DisplayAlert(ReportBuilder.ToString, Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                ProcessCommandLine = False
                GoTo ProcessCmdLineErrExit
            End If

            'If there is a logfolder specified in the options, apply it here
            '--------------------------------------------------------------
            If Len(cSyncCommon.OptUITraceFolder) > 0 Then
                ' The options folder is applied first, so a folder given with /P, set below, takes
                ' precedence.
                cSPI.cMELRADEXLog.LogFolder = cSyncCommon.OptUITraceFolder
            End If

            'Apply the logfolder from Command Line
            '---------------------------------------------
            If cSyncCommon.OptTraceUserInterface Then
                LogWrap = True
            End If
            If Len(TraceUIFolder) > 0 Then
                cSPI.cMELRADEXLog.LogFolder = cSPI.MELRADEX_BackslashAtEnd(TraceUIFolder, "\")
            End If

            'Start wrap tracing if requested
            '---------------------------------------
            If LogWrap Then
                ' A bare /T or the options setting starts the log with 0 as its last argument, and
                ' /TW alone uses 1000; when both apply, the LogWrap branch wins. The operands are
                ' logged again so they appear in the newly started log.
                cSPI.cMELRADEXLog.LogStart(True, True, 0)
                cSPI.cMELRADEXLog.InsertMsg("CmdOperands = " & CmdOperandsOrig, True, True)
            ElseIf WrapTracingOn Then
                cSPI.cMELRADEXLog.LogStart(True, True, 1000)
            End If

            'Start memory monitoring if requested
            '--------------------------------------
            If cSPI.cMELRADEXLog.LogIsActive Then
                ' /TM takes effect only if the log is active at this point.
                If LogThreadMem Then
                    cSPI.cMELRADEXLog.MemoryStatsStart()
                End If
            End If

            Return True

ProcessCmdLineErrExit:

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            cSPI.MELRADEXExit(EnterID)
        End Try

    End Function

#End Region 'Command Line Processing
End Class
