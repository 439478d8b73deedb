Imports System.ServiceProcess
Imports LandaRia
Imports LandaRia.MELRADEXBase
Imports LandaRia.MELRADEXException
Imports SPIStdBaseWLib
Imports ValriRiaLib.ComputerConfig
Imports GalveZo
Imports ZennoRio
Imports LormeVio
Imports SPIComServiceSetLib
Imports ElvaVo.MELRADEXEnums.LogDetailLevels

''' <summary>
''' Windows service that owns the shared SPICommonSource.cSPI instance. The constructor creates it,
''' and OnStop or OnShutdown disposes it and sets it to Nothing, so any code that runs after that
''' must check IsSPICommonInitialized first.
''' </summary>
Public Class SPIComService
    Inherits System.ServiceProcess.ServiceBase
#Region "Windows Service Generated code"
    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
    'The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New SPIComService}
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub
    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer
    'Required method for Designer support - do not modify 
    'the contents of this method with the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.CanHandlePowerEvent = True
        Me.CanPauseAndContinue = True
        Me.CanShutdown = True
        Me.ServiceName = ModuleName
    End Sub
#End Region

    Private Const ModuleName As String = "SPIComService"
    Private m_FileIOService As FileIOService
    Private cSPIW As SPIStdBaseWLib.SPIBaseW
    Private m_Config As ValriRiaLib.ServiceConfig
    Private m_FileJrnl As ZennoRio.MELRADEXFileJrnl
    Private m_StatusService As LormeVio.MELRADEXStatus
    Private m_ServiceSet As SPIComServiceSetLib.ComServiceSet
    Private WithEvents m_ServiceBus As RalveTec.ServiceBus

    ' Default to no tracing enabled
    Private m_TraceIOServices As ZendaTec.RequestTrace.RequestTypes = _
        ZendaTec.RequestTrace.RequestTypes.None
    Private m_TraceJrnlServices As ZendaTec.RequestTrace.RequestTypes = _
        ZendaTec.RequestTrace.RequestTypes.None
    Private m_TraceStatusServices As ZendaTec.RequestTrace.RequestTypes = _
        ZendaTec.RequestTrace.RequestTypes.None
    Private m_TraceRequestFlags As ElvaVo.MELRADEXEnums.LogDetailLevels
    '
    ' Override OnStart to do any initialization before starting
    Protected Overrides Sub OnStart(ByVal args() As String)
        Dim Rc As Integer
        Dim CmdLineString As String

        Try
            SPICommonSource.cSPI.LogTaskId = ModuleName
            ' Allow the base Windows Service class enough time to perform startup activities before we start processing
            ' Mono's ServiceBase has no service control manager to ask (NotImplementedException there).
            If Type.GetType("Mono.Runtime") Is Nothing Then RequestAdditionalTime(8000)
            ' Set the current thread name for debugging purposes
            If Len(Threading.Thread.CurrentThread.Name) = 0 Then
                Threading.Thread.CurrentThread.Name = "Service Thread"
            End If

            Rc = SPICommonSource.cSPI.MELRADEXEnter("SPIComService.OnStart")
            ' Parse and accumulate the Command line operands
            CmdLineString = Join(args, " ")
            ' Invalid operands are reported to the event log inside ProcessCommandLine and do not
            ' stop startup. Trace and culture options are settled here, before any service is
            ' constructed with them.
            ProcessCommandLine(CmdLineString)
            ' In order to use the EventVwr, we need to declare as a POLICY service and allow
            AutoLog = True

            m_ServiceBus = New RalveTec.ServiceBus(SPICommonSource.cSPI)

            Dim ConfigMgr As New ValriRiaLib.ValriRia(SPICommonSource.cSPI)
            ConfigMgr.InitServiceConfig2(True, True)
            Dim ComputerConfig As ValriRiaLib.ComputerConfig = _
                ConfigMgr.FindOrCreateComputerConfig(SPIStdBaseWLib.MachineName.LocalMachine.ComputerName)

            Dim ChkCert As MELRADEXException
            ' The log is closed here only when ProcessCommandLine stopped it because no
            ' per-service trace was requested. So the config trace flags take effect only when the
            ' command line asked for none.
            If SPICommonSource.cSPI.cMELRADEXLog.LogIsOpen = False Then
                With ComputerConfig
                    If (.ServiceConfigsFlags And _
                        (ValriRiaLib.ValriRia.ServiceConfigFlagValues.BitMask_TraceFlagsMask Or _
                        (ValriRiaLib.ValriRia.ServiceConfigFlagValues.SPIPrimaryTraceFilesOpen))) <> 0 Then
                        ' A folder set by /P on the command line wins over the configured
                        ' TracePath.
                        If Len(SPICommonSource.cSPI.cMELRADEXLog.LogFolder) = 0 Then
                            SPICommonSource.cSPI.cMELRADEXLog.LogFolder = .TracePath
                        End If
                        ' LogStart gets 0 if any enabled trace file still allows async IO, and
                        ' 1000 only when every enabled file has async IO disabled.
                        If ((.ServiceConfigsFlags And ValriRiaLib.ValriRia.ServiceConfigFlagValues.SPIPrimaryTraceFilesOpen) <> 0 AndAlso _
                            ((.ServiceConfigsFlags And ValriRiaLib.ValriRia.ServiceConfigFlagValues.LogAsyncIODisabled) = 0)) OrElse _
                            ((.ServiceConfigsFlags And ValriRiaLib.ValriRia.ServiceConfigFlagValues.OpenClientIPTraceFile) <> 0 AndAlso _
                            ((.ServiceConfigsFlags And ValriRiaLib.ValriRia.ServiceConfigFlagValues.ClientIPTraceAsyncIODisabled) = 0)) OrElse _
                            ((.ServiceConfigsFlags And ValriRiaLib.ValriRia.ServiceConfigFlagValues.OpenJournalTraceFile) <> 0 AndAlso _
                            ((.ServiceConfigsFlags And ValriRiaLib.ValriRia.ServiceConfigFlagValues.JournalTraceAsyncIODisabled) = 0)) OrElse _
                            ((.ServiceConfigsFlags And ValriRiaLib.ValriRia.ServiceConfigFlagValues.OpenStatusSrvTraceFile) <> 0 AndAlso _
                            ((.ServiceConfigsFlags And ValriRiaLib.ValriRia.ServiceConfigFlagValues.StatusSrvTraceAsyncIODisabled) = 0)) Then
                            SPICommonSource.cSPI.cMELRADEXLog.LogStart(True, True, 0)
                        Else
                            SPICommonSource.cSPI.cMELRADEXLog.LogStart(True, True, 1000)
                        End If
                    End If
                End With
            End If
            ChkCert = AltaNix.MELRADEXServiceBase.FindOrCreateCert(SPICommonSource.cSPI, ComputerConfig.CertFindType, ComputerConfig.CertMatchValue)
            If ChkCert IsNot Nothing Then
                ' On startup we tolerate cert issues without giving up since the exied and maintained certs may allow sessions to come up
                cSPIW.SPI_LogEvent(MELRADEX_ExceptionMessage(ChkCert), EventLogEntryType.Warning, 0)
            End If

            ' Set the priority to High priority class
            Try
                Process.GetCurrentProcess.PriorityClass = ProcessPriorityClass.High
            Catch ex As System.ComponentModel.Win32Exception When Type.GetType("Mono.Runtime") IsNot Nothing
                ' Under Mono only a privileged user may raise it; the agent runs on at normal priority.
                cSPIW.SPI_LogEvent(MELRADEX_ExceptionMessage(ex), EventLogEntryType.Warning, 0)
            End Try

            ' Create the collection of services
            m_ServiceSet = New SPIComServiceSetLib.ComServiceSet(SPICommonSource.cSPI, ConfigMgr)

            ' Create the File Journal (JS) service
            m_FileJrnl = New ZennoRio.MELRADEXFileJrnl(m_TraceJrnlServices, m_TraceRequestFlags, _
                                                        m_ServiceSet.clsValriRia, _
                                                        SPICommonSource.cSPI.cMELRADEXLog.MemoryStatsActive, SPICommonSource.cSPI, _
                                                        cSPIW, m_ServiceSet)
            ' Put the task id back to this module after each service constructor, so the trace
            ' lines that follow are attributed to the service host.
            SPICommonSource.cSPI.LogTaskId = ModuleName

            ' Create the File IO Service for business logic
            m_FileIOService = New FileIOService(m_TraceIOServices, m_TraceRequestFlags, _
                                                SPICommonSource.cSPI.cMELRADEXLog.MemoryStatsActive, SPICommonSource.cSPI, cSPIW, m_ServiceSet)
            SPICommonSource.cSPI.LogTaskId = ModuleName

            ' Create the Facility Administration Web Service
            m_StatusService = New LormeVio.MELRADEXStatus(m_TraceStatusServices, m_TraceRequestFlags, _
                                                      SPICommonSource.cSPI.cMELRADEXLog.MemoryStatsActive, _
                                                      m_ServiceSet.clsValriRia, SPICommonSource.cSPI, _
                                                      m_ServiceSet)
            SPICommonSource.cSPI.LogTaskId = ModuleName

            Exit Sub
        Catch ex As Exception
            ' On any startup failure the service stops itself. OnStop null-checks each field, so
            ' only the services already built are disposed.
            SPI_AssertNotify(ex, "", "")
            Me.Stop()
            Exit Sub
        Finally
            ' This runs on every path, including the Exit Sub above, and pairs with the SPIEnter
            ' call.
            SPICommonSource.cSPI.MELRADEXExit(Rc)
        End Try
    End Sub
    ' Override OnStop to close all open resources prior to a Stop command
    Protected Overrides Sub OnStop()
        ' SPI protocol states the activities in this method be traced (IE -000 = BEGIN PROGRAM OpSrc
        Dim Rc As Integer
        ' OnStop and OnShutdown both dispose cSPI, so whichever runs second does nothing.
        If IsSPICommonInitialized Then
            Try
                SPICommonSource.cSPI.LogTaskId = ModuleName
                Rc = SPICommonSource.cSPI.MELRADEXEnter("SPIComService.OnStop")

                SPICommonSource.cSPI.MELRADEX_TerminateProgram = True

                ' Ask OS to delay stopping for up to 20 seconds in order for us to gracefully close 
                ' Mono's ServiceBase has no service control manager to ask (NotImplementedException there).
                If Type.GetType("Mono.Runtime") Is Nothing Then RequestAdditionalTime(20000)

                ' Default Service exit code to Success; individual services can indicate an error to the COMSC for a given request
                ExitCode = 0

                ' Destroy the FileIOService instance to close any open resources and prepare for EXE termination
                If m_FileIOService IsNot Nothing Then
                    ' Dispose order is FileIO, journal, status, then the service set last, because
                    ' all three services were built with that set.
                    m_FileIOService.Dispose()
                    m_FileIOService = Nothing
                End If
                If m_FileJrnl IsNot Nothing Then
                    m_FileJrnl.Dispose()
                    m_FileJrnl = Nothing
                End If
                ' Destroy the Facility Administration Web Service instance
                If m_StatusService IsNot Nothing Then
                    m_StatusService.Dispose()
                    m_StatusService = Nothing
                End If

                If m_ServiceSet IsNot Nothing Then
                    m_ServiceSet.Dispose()
                    m_ServiceSet = Nothing
                End If
            Catch ex As Exception
                SPI_AssertErrAttach(ex, "", "")
            Finally
                ' SPIExit must run before cSPI is disposed. After this point cSPI is Nothing.
                SPICommonSource.cSPI.MELRADEXExit(Rc)
                ' Release the reference to the SPIBase class instance,
                ' thus disposing that instance as well
                SPICommonSource.cSPI.Dispose()
                SPICommonSource.cSPI = Nothing
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Parses "/Xoperand" tokens separated by spaces, first token type wins where noted. Returns
    ''' True only when every operand was accepted. Exceptions are logged rather than thrown, and any
    ''' operands after the failing one are left unprocessed.
    ''' </summary>
    Private Function ProcessCommandLine(ByVal CmdOperands As String) As Boolean
        Dim Rc As Integer
        Dim DataPath As String = ""
        Dim LogMsg As New System.Text.StringBuilder(512)

        '
        ' Loop through CmdOperands and process:
        '   "CmdToken[Operand][ CmdToken[Operand...][ CmdToken...]]"
        '
        Dim OrgCmdLine As String = CmdOperands
        ProcessCommandLine = False
        Try
            Rc = SPICommonSource.cSPI.MELRADEXEnter("SPIComService.ProcessCommandLine")
            ' Look for a quoted program name
            If Len(CmdOperands) > 0 AndAlso CmdOperands.StartsWith("""") Then
                Dim PgmNameEndPos As Integer = CmdOperands.IndexOf(""""c, 1)
                If PgmNameEndPos > 0 Then
                    If PgmNameEndPos >= CmdOperands.Length - 1 Then
                        CmdOperands = ""
                    Else
                        CmdOperands = CmdOperands.Substring(PgmNameEndPos + 1)
                    End If

                End If
            End If

            Dim CmdToken As String
            Dim Operand As String
            Dim UcCmdToken As String
            Do While Len(CmdOperands) <> 0
                ' Get the "/[XY]..." command
                CmdToken = Trim(SPICommonSource.cSPI.MELRADEX_ParseDelimitedString(CmdOperands, " "))
                If Len(CmdToken) <> 0 Then
                    ' The command is the first two characters, uppercased, and the operand is the
                    ' rest up to any space. Example: "/tjsw" gives "/T" with operand "jsw", which
                    ' the /T case uppercases to "JSW".
                    UcCmdToken = UCase(Left(CmdToken, 2))
                    If Len(CmdToken) > 2 Then
                        Operand = Trim(SPICommonSource.cSPI.MELRADEX_ParseDelimitedString(Mid(CmdToken, 3), " "))
                    Else
                        Operand = ""
                    End If
                    Select Case UcCmdToken
                        Case "/T"  ' Trace request parms (ex: /TF for full tracing)
                            Dim TraceCmdVerb As String = UCase(Operand)
                            ' The per-service verbs assign a level, so a later /T for the same
                            ' service replaces an earlier one. The flag verbs OR into
                            ' m_TraceRequestFlags and accumulate.
                            Select Case TraceCmdVerb
                                Case "JS"
                                    ' Require distinct start command for FileJrnl tracing...
                                    m_TraceJrnlServices = ZendaTec.RequestTrace.RequestTypes.StartTraceBasic
                                Case "JSW"
                                    ' Require distinct start command for FileJrnl tracing...
                                    m_TraceJrnlServices = ZendaTec.RequestTrace.RequestTypes.StartTraceFull
                                Case "JJ"
                                    m_TraceRequestFlags = m_TraceRequestFlags Or ElvaVo.MELRADEXEnums.LogDetailLevels.ValriRiaTrace
                                Case "IS"
                                    ' Require distinct start command for FileIO tracing...
                                    m_TraceIOServices = ZendaTec.RequestTrace.RequestTypes.StartTraceBasic
                                Case "ISW"
                                    ' Require distinct start command for FileIO tracing...
                                    m_TraceIOServices = ZendaTec.RequestTrace.RequestTypes.StartTraceFull
                                Case "IJ"
                                    m_TraceRequestFlags = m_TraceRequestFlags Or ElvaVo.MELRADEXEnums.LogDetailLevels.FileServiceTrace
                                Case "SS"
                                    ' Require distinct start command for Status tracing...
                                    m_TraceStatusServices = ZendaTec.RequestTrace.RequestTypes.StartTraceBasic
                                Case "SSW"
                                    ' Require distinct start command for Status tracing...
                                    m_TraceStatusServices = ZendaTec.RequestTrace.RequestTypes.StartTraceFull
                                ' A bare "/T" (empty operand) behaves like "/TA".
                                Case "A", ""
                                    m_TraceJrnlServices = ZendaTec.RequestTrace.RequestTypes.StartTraceBasic
                                    m_TraceIOServices = ZendaTec.RequestTrace.RequestTypes.StartTraceBasic
                                    m_TraceStatusServices = ZendaTec.RequestTrace.RequestTypes.StartTraceBasic
                                    m_TraceRequestFlags = m_TraceRequestFlags Or _
                                        ElvaVo.MELRADEXEnums.LogDetailLevels.ValriRiaTrace Or _
                                        ElvaVo.MELRADEXEnums.LogDetailLevels.FileServiceTrace
                                Case "AW"
                                    m_TraceJrnlServices = ZendaTec.RequestTrace.RequestTypes.StartTraceFull
                                    m_TraceIOServices = ZendaTec.RequestTrace.RequestTypes.StartTraceFull
                                    m_TraceStatusServices = ZendaTec.RequestTrace.RequestTypes.StartTraceFull
                                    m_TraceRequestFlags = m_TraceRequestFlags Or _
                                        ElvaVo.MELRADEXEnums.LogDetailLevels.ValriRiaTrace Or _
                                        ElvaVo.MELRADEXEnums.LogDetailLevels.FileServiceTrace
                                Case "M"
                                    SPICommonSource.cSPI.cMELRADEXLog.MemoryStatsStart()
                                    m_TraceRequestFlags = m_TraceRequestFlags Or ElvaVo.MELRADEXEnums.LogDetailLevels.MemoryStats
                                Case "D"
                                    ' Trace into SPIDebug.LOG
                                    m_TraceRequestFlags = m_TraceRequestFlags Or ElvaVo.MELRADEXEnums.LogDetailLevels.DebugTrace
                                Case "S"
                                    ' Trace SPI to SPlus.LOG
                                    m_TraceRequestFlags = m_TraceRequestFlags Or ElvaVo.MELRADEXEnums.LogDetailLevels.SPIStdBaseTrace
                                Case "TB"   ' Trace breakpoints 
                                    m_TraceRequestFlags = m_TraceRequestFlags Or _
                                         ElvaVo.MELRADEXEnums.LogDetailLevels.SPITraceBreakPoints Or _
                                         ElvaVo.MELRADEXEnums.LogDetailLevels.SPITerseBreakpoints Or _
                                         ElvaVo.MELRADEXEnums.LogDetailLevels.SPIVerboseBreakpoints
                                Case "TH"   ' Trace headings 
                                    m_TraceRequestFlags = m_TraceRequestFlags Or _
                                         ElvaVo.MELRADEXEnums.LogDetailLevels.SPITerseBreakpoints Or _
                                         ElvaVo.MELRADEXEnums.LogDetailLevels.SPIVerboseBreakpoints
                                Case "TS"   ' Trace verbose detailed SPI "Spi_Trace statements
                                    m_TraceRequestFlags = m_TraceRequestFlags Or _
                                         ElvaVo.MELRADEXEnums.LogDetailLevels.SPIVerboseBreakpoints
                                Case Else
                                    ' An unknown trace verb is only logged. It makes the function
                                    ' return False but sets nothing.
                                    LogMsg.Append(String.Format(SPICommonSource.SPI_Msg(2825), UcCmdToken, Operand) & vbCrLf)
                            End Select
                        Case "/P" ' Instantiation Data Path
                            ' The first /P wins, and any repeat is reported as an error.
                            If Len(DataPath) > 0 Then
                                LogMsg.Append(String.Format(SPICommonSource.SPI_Msg(2838), UcCmdToken))
                                LogMsg.Append(vbCrLf)
                            Else
                                DataPath = Operand
                            End If

                        Case "/D" ' Current default location is in a development environment
                            SPICommonSource.cSPI.DebugMode = True
                        Case "/M"
                            ' Operand "T[n]" adds the task-specific option and sets
                            ' SPIAppOptionInt1 to n, and "B[n]" sets SPIAppOptionInt2. Example:
                            ' "/MT5" sets Int1 to 5. A non-numeric n is reported, and TryParse
                            ' leaves the target at 0.
                            If Operand.ToUpper.StartsWith("T") Then
                                SPICommonSource.cSPI.SPIAppOptions = SPICommonSource.cSPI.SPIAppOptions Or SPIAppOption.SPIAppOptTaskSpecificAsc
                                If Len(Operand) > 1 Then
                                    If Not Integer.TryParse(Operand.Substring(1), SPICommonSource.cSPI.SPIAppOptionInt1) Then
                                        LogMsg.AppendFormat(SPICommonSource.SPI_Msg(6310), Operand)
                                        LogMsg.Append(vbCrLf)
                                    End If
                                End If
                            End If
                            If Operand.ToUpper.StartsWith("B") Then
                                If Len(Operand) > 1 Then
                                    If Not Integer.TryParse(Operand.Substring(1), SPICommonSource.cSPI.SPIAppOptionInt2) Then
                                        LogMsg.AppendFormat(SPICommonSource.SPI_Msg(6310), Operand)
                                        LogMsg.Append(vbCrLf)
                                    End If
                                End If
                            End If
                        Case "/Z"
                            ' A 5-character operand such as "en-US" sets both cultures. A
                            ' 10-character operand such as "en-USfr-FR" uses the first 5 for
                            ' formatting and the last 5 for the UI. An unknown culture name
                            ' throws, which ends parsing in the outer Catch.
                            If Len(Operand) = 5 Then
                                Dim CultureOptions As Globalization.CultureInfo
                                ' Establish the defined culture for both Date and UI cultures
                                CultureOptions = Globalization.CultureInfo.CreateSpecificCulture(Operand)
                                ' These defaults apply to threads that have not set their own
                                ' culture, including the service threads started later.
                                Globalization.CultureInfo.DefaultThreadCurrentCulture = CultureOptions
                                Globalization.CultureInfo.DefaultThreadCurrentUICulture = CultureOptions
                            ElseIf Len(Operand) = 10 Then
                                ' Establish different date and UI cultures
                                Globalization.CultureInfo.DefaultThreadCurrentCulture = _
                                    Globalization.CultureInfo.CreateSpecificCulture(Operand.Substring(0, 5))
                                Globalization.CultureInfo.DefaultThreadCurrentUICulture = _
                                    Globalization.CultureInfo.CreateSpecificCulture(Operand.Substring(5))
                            Else
                                LogMsg.AppendFormat("Invalid /Z operand: {0}", Operand)
                                LogMsg.Append(vbCrLf)
                            End If
                        Case Else
                            LogMsg.Append(String.Format(SPICommonSource.SPI_Msg(2841), CmdToken))
                            LogMsg.Append(vbCrLf)
                    End Select
                End If
            Loop
            ' If an alternate trace location was passed in the CMDline, use it; else default location
            If Len(DataPath) > 0 Then
                SPICommonSource.cSPI.cMELRADEXLog.LogFolder = DataPath
            End If
            ' Basic is tested before Full, so if any one service asks for basic tracing the basic
            ' branch wins, even when another asks for full. With no per-service trace request the
            ' log is stopped, closing the one the constructor opened; OnStart may then reopen it
            ' from the computer config flags.
            If m_TraceIOServices = ZendaTec.RequestTrace.RequestTypes.StartTraceBasic OrElse _
                    m_TraceJrnlServices = ZendaTec.RequestTrace.RequestTypes.StartTraceBasic OrElse _
                    m_TraceStatusServices = ZendaTec.RequestTrace.RequestTypes.StartTraceBasic Then
                ' Start Standard Trace logging if it hasn't been started already
                SPICommonSource.cSPI.cMELRADEXLog.LogStart(True, True, 0)
            ElseIf m_TraceIOServices = ZendaTec.RequestTrace.RequestTypes.StartTraceFull OrElse _
                    m_TraceJrnlServices = ZendaTec.RequestTrace.RequestTypes.StartTraceFull OrElse _
                    m_TraceStatusServices = ZendaTec.RequestTrace.RequestTypes.StartTraceFull Then
                ' Start Full Trace logging if it hasn't been started already
                SPICommonSource.cSPI.cMELRADEXLog.LogStart(True, True, 1000)
            Else
                SPICommonSource.cSPI.cMELRADEXLog.LogStop()
            End If
            ' Generate an event log entry detailing the startup command line
            SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Command Line: " & OrgCmdLine, True, True)
            ' Log any "ProcessCmd" failures here after .SPI_TraceOpen()
            If LogMsg.Length > 0 Then
                ' All operand errors are reported together in one event log entry.
                cSPIW.SPI_LogEvent(LogMsg.ToString, EventLogEntryType.Error, 0)
            Else
                ProcessCommandLine = True
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            cSPIW.SPI_LogEvent(MELRADEX_ExceptionMessage(ex), EventLogEntryType.Error, 0)
        End Try

        SPICommonSource.cSPI.MELRADEXExit(Rc)
        Exit Function
    End Function

    ''' <summary>
    ''' Same dispose order as OnStop for the three services, guarded the same way against a second
    ''' call.
    ''' </summary>
    Protected Overrides Sub OnShutdown()
        ' Call distinct OnStop handling
        MyBase.OnShutdown()

        ' Release Open File resources, if necessary, forcing all open files to close.
        Dim Rc As Integer
        If IsSPICommonInitialized Then
            Try
                SPICommonSource.cSPI.LogTaskId = ModuleName
                Rc = SPICommonSource.cSPI.MELRADEXEnter("SPIComService.OnShutdown")
                SPICommonSource.cSPI.MELRADEX_TerminateProgram = True

                If m_FileIOService IsNot Nothing Then
                    m_FileIOService.Dispose()
                    m_FileIOService = Nothing
                End If
                If m_FileJrnl IsNot Nothing Then
                    m_FileJrnl.Dispose()
                    m_FileJrnl = Nothing
                End If
                If m_StatusService IsNot Nothing Then
                    m_StatusService.Dispose()
                    m_StatusService = Nothing
                End If

            Catch ex As Exception
                ' An exception here can occur after cSPI was already released, so check again
                ' before using it.
                If IsSPICommonInitialized Then
                    SPI_AssertErrAttach(ex, "", "")
                End If
            Finally
                ' Rechecked because the Try block may have failed before or after cSPI was
                ' released.
                If IsSPICommonInitialized Then
                    SPICommonSource.cSPI.MELRADEXExit(Rc)
                    SPICommonSource.cSPI.Dispose()
                    SPICommonSource.cSPI = Nothing
                End If

            End Try
        End If
    End Sub

    'Class constructor
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        Dim Rc As Integer
        Try
            'Construct the global module class for the transient library
            ' (All of the required constructor arguments are specified except for CallerTaskId
            ' which is set to the appropriate task id as the thread executes COMM modules)
            SPICommonSource.cSPI = New MELRADEXBase(ModuleName, ProductIds.SPIComSvcApp, SPICommonSource.SPI_ProductVersion(), _
                SPICommonSource.SPI_AssemblyFileVersion, _
                False, MELRADEXProgramIds.PolicyAdmin)
            SPICommonSource.cSPI.LogTaskId = ModuleName
            ' A fixed file name without a date means each start writes to the same prefixed log
            ' file.
            SPICommonSource.cSPI.cMELRADEXLog.StartFileNameWithDate = False
            SPICommonSource.cSPI.cMELRADEXLog.LogFileNamePrefix = SPICommonSource.cSPI.ProductTracePrefix & "ComService"
            ' The log is opened before the command line is known, so the constructor and early
            ' OnStart tracing are captured. ProcessCommandLine may stop it again.
            SPICommonSource.cSPI.cMELRADEXLog.LogStart(True, True, 1000)
            cSPIW = New SPIStdBaseWLib.SPIBaseW(SPICommonSource.cSPI)
            Rc = SPICommonSource.cSPI.MELRADEXEnter("SPIComService.New")
            CanShutdown = True
            ' Registered once per service instance, for the life of the process.
            AddHandler Threading.Tasks.TaskScheduler.UnobservedTaskException, AddressOf HandleUnobserveredTaskExceptions
        Catch ex As Exception
            SPI_AssertNotify(ex, "", "")
        Finally
            SPICommonSource.cSPI.MELRADEXExit(Rc)
        End Try
    End Sub

    ''' <summary>
    ''' The runtime raises this event on the finalizer thread. SetObserved stops the runtime
    ''' escalation policy from being applied. The empty Catch keeps the handler from throwing on
    ''' that thread.
    ''' </summary>
    Private Sub HandleUnobserveredTaskExceptions(ByVal sender As Object, ByVal args As Threading.Tasks.UnobservedTaskExceptionEventArgs)
        Try
            ' Skipped after OnStop or OnShutdown has released cSPI, since logging would need it.
            If IsSPICommonInitialized Then
                args.SetObserved()
                cSPIW.SPI_LogEvent(String.Format("UnobservedTaskException caught - {0}", args.Exception), EventLogEntryType.Warning, 0)
                SPICommonSource.cSPI.DumpWrapTracesForAllTasks()
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class

Public Class SPILockStatusConfig
End Class
