' Runs the scheduler manager's start-up steps and reports whether start-up may continue. AppInit
' creates the resource manager and the database and common helper objects, then calls
' ProcessCommandLine. After that it reconciles two database configuration files and validates the
' database. The outcomes go into variables outside this class: ResourceMgr, cSyncDBAccess,
' cSyncCommon, WrapTracingOn and SchedulerConfigDiffers. Both methods pass exceptions to
' SPI_AssertErrAttach and DebugNotify and assign their result in Finally, so an exception yields
' False instead of propagating.
Imports System.IO
Imports LandaRia
Imports SyncSQLDBLib
Imports System.Reflection

Namespace SyncSchedMgr
Friend Class AppInitializeSchedMgr


#Region "Private Constants"

    Const ModuleName As String = "AppInitializeSchedMgr"
#End Region

    Public Sub New()

    End Sub

#Region "Public Methods"
    ''' <summary>
    ''' Returns True only when the command line is accepted and ValidateDB reports no problem. A
    ''' missing or differing configuration file does not by itself make start-up fail.
    ''' </summary>
    Public Function AppInit() As Boolean
        Dim nEntryTraceLocal As Integer
        Dim SchedDBConfigBeforeDir As String
        Dim SchedDBConfigDir As String
        Dim SchedDBConfigBeforeDBFil As String
        Dim SchedDBConfigDBFil As String
        Dim SchedDBConfigBefore As SureSyncDBConfig
        Dim SchedDBConfig As SureSyncDBConfig
        Dim rowBefore As SureSyncDBConfig.DBConfigRow
        Dim row As SureSyncDBConfig.DBConfigRow
        Dim SchedDBConfigBeforeInstance As String
        Dim SchedDBConfigBeforeDatabase As String
        Dim SchedDBConfigInstance As String
        Dim SchedDBConfigDatabase As String
        Dim spiex As LandaRia.MELRADEXException
        Dim bSuccess As Boolean = False

        Try
            nEntryTraceLocal = cSPI.MELRADEXEnter(ModuleName & ".AppInit",
                                             MELRADEXBase.EnterExitTraceLevels.AllExceptBlockIfs)
            ' The resource base name is the executing assembly's name plus ".SchedMgrResources";
            ' for example, an assembly named Foo gives "Foo.SchedMgrResources".
            ResourceMgr = New System.Resources.ResourceManager(
                Assembly.GetExecutingAssembly.GetName.Name & ".SchedMgrResources",
                System.Reflection.Assembly.GetExecutingAssembly)
            ' cSyncCommon takes cSyncDBAccess as an argument, so this order is required. Both
            ' objects are created before the command line is checked, so they exist even when
            ' AppInit returns False.
            cSyncDBAccess = New SyncSQLDBLib.SyncSQLDB(cSPI, Nothing, "")
            cSyncCommon = New SyncCommonLib.SyncCommon(cSPI, cSPIW, True, cSyncDBAccess)

            If Not ProcessCommandLine() Then
                cSPI.cMELRADEXLog.InsertMsg("Command line not valid", True)
                ' Exit Try leaves bSuccess False, and Finally still returns it.
                Exit Try
            End If

            'Pre-6.0, The Scheduler's database configuration file was named SchedMgrDBConfig.xml and was located in SyncSchedMgr's UserApp\sync folder. 
            'In 6.0 this was changed to COM Service's vdir. This code resolves the difference.
            SchedDBConfigBeforeDir = cSyncDBAccess.DBInfoFolder
            ' Both paths now use the same folder; only the file names differ, DBInfoFileName
            ' against DBInfoFileNameStandard.
            SchedDBConfigDir = SchedDBConfigBeforeDir
            SchedDBConfigBeforeDBFil = SchedDBConfigBeforeDir & cSyncDBAccess.DBInfoFileName
            SchedDBConfigDBFil = SchedDBConfigDir & cSyncDBAccess.DBInfoFileNameStandard

            ' If the DBInfoFileName copy is missing, it is seeded from the standard file, so both
            ' exist afterwards whenever the standard one did. If neither exists, an error event is
            ' logged and start-up continues.
            If Not File.Exists(SchedDBConfigBeforeDBFil) Then
                If File.Exists(SchedDBConfigDBFil) Then
                    File.Copy(SchedDBConfigDBFil, SchedDBConfigBeforeDBFil)
                Else
                    cSPIW.SPI_LogEvent("No database definition was found for the Scheduler. ", EventLogEntryType.Error)
                End If
            End If
            If File.Exists(SchedDBConfigBeforeDBFil) AndAlso File.Exists(SchedDBConfigDBFil) Then
                SchedDBConfigBefore = New SureSyncDBConfig
                With SchedDBConfigBefore
                    ' Constraints are turned off and the dataset cleared before ReadXml, so the
                    ' file's rows load unchecked. Only the first DBConfig row of each file is
                    ' compared.
                    .EnforceConstraints = False
                    .Clear()
                    .ReadXml(SchedDBConfigBeforeDBFil, XmlReadMode.Auto)
                End With
                If SchedDBConfigBefore.DBConfig.Count > 0 Then
                    rowBefore = SchedDBConfigBefore.DBConfig.Item(0)
                    SchedDBConfigBeforeInstance = rowBefore.SQLInstanceName
                    SchedDBConfigBeforeDatabase = rowBefore.DatabaseName
                    SchedDBConfig = New SureSyncDBConfig
                    With SchedDBConfig
                        .EnforceConstraints = False
                        .Clear()
                        .ReadXml(SchedDBConfigDBFil, XmlReadMode.Auto)
                    End With
                    If SchedDBConfig.DBConfig.Count > 0 Then
                        row = SchedDBConfig.DBConfig.Item(0)
                        SchedDBConfigInstance = row.SQLInstanceName
                        SchedDBConfigDatabase = row.DatabaseName
                        ' The comparison ignores case through ToUpperInvariant, so instance "Sql1"
                        ' and "SQL1" count as equal. A difference in either the instance or the
                        ' database name sets the flag, and this code only ever sets it to True.
                        If (SchedDBConfigBeforeInstance.ToUpperInvariant <> SchedDBConfigInstance.ToUpperInvariant) OrElse
                                            (SchedDBConfigBeforeDatabase.ToUpperInvariant <> SchedDBConfigDatabase.ToUpperInvariant) Then
                            SchedulerConfigDiffers = True
                        End If
                    End If
                End If
            End If

            ' Validate database
            spiex = cSyncDBAccess.ValidateDB(SyncSQLDBLib.SyncSQLDB.ValidateDB_Options.DBONLY)
            ' ValidateDB reports problems by returning an exception object rather than throwing;
            ' Nothing means the database check passed.
            If spiex IsNot Nothing Then
                ' For the two codes listed below, no alert is shown, but Exit Try still makes
                ' AppInit return False. Any other code shows two alerts in turn.
                If spiex.ErrNumber <> 1001 And spiex.ErrNumber <> -2147217842 Then
                    ' 1001 = Unable to open with MSDE
                    ' -2147217842 = Unable to log in with MSDE
                    g_WPFThemes.DisplayAlert(SPI_Msg(4692) & vbCrLf &
                            SPI_Msg(1871) & cSPI.SPIErr_Number & vbCrLf &
                            cSPI.MELRADEXErr_Description)
                    g_WPFThemes.DisplayAlert("Unable to open database. " & MELRADEXException.MELRADEX_ExceptionMessage(spiex))
                End If
                Exit Try
            End If

            bSuccess = True
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(nEntryTraceLocal)
            ' Assigning the function name in Finally sets the return value on every path,
            ' including after an exception.
            AppInit = bSuccess
        End Try
    End Function
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Turns the process command line into trace and log-folder settings. It returns True for an
    ''' empty command line or when every operand is recognized, and False after showing help or the
    ''' collected errors.
    ''' </summary>
    Private Function ProcessCommandLine() As Boolean
        Dim nEntryTraceLocal As Integer
        Dim Operands As String
        Dim Operand As String
        Dim SubOperand As String
        Dim SubOperandUpper As String
        Dim bResult As Boolean

        Dim LogSearchFolder As String = ""
        Dim LogTrace As Boolean
        Dim sbErrMsg As New System.Text.StringBuilder(512)
        Try
            bResult = False
            nEntryTraceLocal = cSPI.MELRADEXEnter(ModuleName & ".ProcessCommandLine", MELRADEXBase.EnterExitTraceLevels.AllExceptBlockIfs)
            LogTrace = False

            ' Command() gives only the arguments, without the program name.
            Operands = Command()
            Dim OriginalOperands As String = Operands

            cSPI.cMELRADEXLog.InsertMsg("CmdOperands = " & Operands, True)
            ' A blank command line is accepted at once, and no tracing is started.
            If Len(Trim$(Operands)) = 0 Then
                bResult = True
                Exit Try
            End If
            ' Valid option prefixes

            Do Until Len(Operands) = 0
                Operand = Trim$(cSPI.MELRADEX_ParseDelimitedString(Operands, " "))
                If Len(Operand) Then
                    ' The first two characters of each operand select the option, and the rest,
                    ' with no space, is its value. For example, "/TW" gives "/T" with "W", and
                    ' "/Pd:\logs" gives "/P" with "d:\logs".
                    SubOperandUpper = UCase$(Left(Operand, 2))
                    If Len(Operand) > 2 Then
                        SubOperand = Trim$(cSPI.MELRADEX_ParseDelimitedString(Mid$(Operand, 3), " "))
                    Else
                        SubOperand = ""
                    End If
                    Select Case SubOperandUpper
                        ' Help is shown and the method returns False, so /? stops start-up and
                        ' later operands are not examined.
                        Case "/?"           'Help, show usage
                            With sbErrMsg
                                .Append(String.Format(SPI_Msg(2810), cSPI.MELRADEX_ProgramName))
                                .Append(vbNewLine)
                                .Append(SPI_Msg(2831))
                                .Append(SPI_Msg(2811))
                                .Append(SPI_Msg(2812))
                                .Append(SPI_Msg(2813))
                                .Append(SPI_Msg(2814))
                                .Append(vbNewLine)
                                .Append(vbNewLine)
                                .Append("/?")
                                .Append(vbTab)
                                .Append(SPI_Msg(2815))
                                .Append(vbNewLine)
                                .Append(vbTab)
                                .Append(SPI_Msg(2816))
                                .Append(vbNewLine)
                                .Append(vbNewLine)

                            End With
                            g_WPFThemes.DisplayAlert(sbErrMsg.ToString)
                            Exit Try

                        Case "/T"            'Enable tracing
                            ' "/TW" sets wrap tracing and bare "/T" sets full tracing; Continue Do
                            ' moves to the next operand. Any other value falls through to an error
                            ' message.
                            If UCase$(SubOperand) = "W" Then
                                WrapTracingOn = True
                                Continue Do
                            ElseIf Len(SubOperand) = 0 Then
                                LogTrace = True
                                Continue Do
                            End If
                            sbErrMsg.Append(String.Format(SPI_Msg(2825), SubOperandUpper, SubOperand))
                            sbErrMsg.Append(vbNewLine)
                        Case "/P"
                            ' A repeated /P is reported and the first folder is kept; "/Pa /Pb"
                            ' keeps "a".
                            If Len(LogSearchFolder) > 0 Then
                                sbErrMsg.Append(String.Format(SPI_Msg(2838), SubOperandUpper))
                                sbErrMsg.Append(vbNewLine)
                                Continue Do
                            End If

                            LogSearchFolder = SubOperand
                        Case Else
                            ' Errors are collected rather than shown at once, so every bad operand
                            ' appears in a single alert.
                            sbErrMsg.Append(String.Format(SPI_Msg(2841), Operand))
                            sbErrMsg.Append(vbNewLine)
                    End Select
                End If
            Loop

            ' Any collected message rejects the whole command line, but only after all operands
            ' have been read.
            If sbErrMsg.Length > 0 Then
                g_WPFThemes.DisplayAlert(sbErrMsg.ToString)
                Exit Try
            End If

            ' The log folder is set before LogStart, so the log opens in the requested folder with
            ' a trailing backslash added.
            If Len(LogSearchFolder) Then
                cSPI.cMELRADEXLog.LogFolder = cSPI.MELRADEX_BackslashAtEnd(LogSearchFolder)
            End If
            ' /T takes precedence when both /T and /TW are given. The original operands are logged
            ' again once tracing has started.
            If LogTrace Then
                cSPI.cMELRADEXLog.LogStart(True, True, 0)
                cSPI.cMELRADEXLog.InsertMsg("CmdOperands = " & OriginalOperands, True)
            ElseIf WrapTracingOn Then
                cSPI.cMELRADEXLog.LogStart(True, True, 1000)
            End If

            bResult = True

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(nEntryTraceLocal)
            ProcessCommandLine = bResult
        End Try
    End Function
#End Region

End Class
End Namespace
