Imports LandaRia
Imports SPIStdBaseWLib
Imports QuaroTo
Imports SPIComServiceSetLib
Imports ValriRiaLib
Imports SyncCommonLib
Imports SyncSQLDBLib
Imports SyncLicenseLib
Imports SyncObjSecurityLib
Imports SPILicenseLib
Imports ZendaTec
Imports System.Threading
Imports ElvaVo
Imports System.IO
Imports WelreRix

Partial Public Class Scheduler

    Private Const ModuleName As String = "Scheduler"

    Friend Shared MELRADEXBase As SPIBaseW

    Friend cSyncDBAccess As SyncSQLDB
    Friend cSyncCommon As SyncCommon

    Friend WithEvents ServerSet As MELRADEXServerSet
    Friend WithEvents ServiceSet As ComServiceSet
    Friend StatusServer As ComServiceItem
    ''' <summary>
    ''' A manual-reset event stays set until it is reset, so a wake issued before the worker starts
    ''' waiting is not lost.
    ''' </summary>
    Dim m_WakeServiceEvent As New ManualResetEvent(False)
    Dim m_NextScanTimeUTC As DateTime 'If set the Scheduler will scan for objects or maintenance actions when scanning any object
    Dim m_LockNextScanTime As New Object
    Dim m_threadService As System.Threading.Thread

    Dim paramTrace As Boolean 'Activate the trace of service activity 
    Dim paramTraceWrap As Boolean 'List calls from called procedures (in module)
    Dim paramTraceAgent As Boolean 'dll trace
    Dim paramInitialWait As Integer = 500 'Wait n miliseconds before starting jobs

    Dim m_SchedInitialized As Boolean
    Dim m_SchedInitException As Exception
    Dim m_OurDBGUID As System.Guid

    Dim m_Paused As Boolean

    Dim m_ArgString As String
    Dim m_NextRunUTC As DateTime = LandaRia.MELRADEXBase.DBDateZero
    Dim m_TerminationPending As Boolean

    Dim m_AllowedMonitors As Integer = Integer.MaxValue
    Dim m_AllowedSchedules As Integer
    Dim m_optMaxJobs As Integer

    Dim m_RequestorGroups As String
    Dim m_LogPurgeTask As System.Threading.Tasks.Task
    Dim m_CommandQueue As New System.Collections.Generic.Queue(Of CommandRequest)
    Dim m_LockCommandQueue As Object = New Object
    Dim m_cSyncLicense As SyncLicense
    Dim m_LockLicenses As New MELRADEXMutexTraced("m_LockLicenses")
    Dim m_NeedLicenseSave As Boolean
    Dim m_NeedLicenseRefresh As Boolean = True
    Dim m_StartedSchedules As New Dictionary(Of Integer, Integer)
    Dim m_PublishStandAloneJobs As Boolean
    Dim m_StandAloneFolderIds As New HashSet(Of Integer)
    Dim m_SyncLockStatusMachines As New Dictionary(Of String, SPILicense.SPI_ActiveMachine)
    Dim m_SyncEndpointStatusMachines As New Dictionary(Of String, SPILicense.SPI_ActiveMachine)
    Dim m_RemoteToLocalValues As New Dictionary(Of Guid, RemoteJobInfo)


    Private myServiceStatus As SERVICE_STATUS
    Dim m_KnownDesktopFolders As New Dictionary(Of Integer, KnownDesktopFolder)

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal clsSPI As LandaRia.MELRADEXBase, ByVal cSyncCommon As SyncCommon, ByVal ServiceSet As ComServiceSet, ArgString As String)
        MyBase.New()

        SPICommonSource.cSPI = clsSPI
        ' SpiBase is Shared, so each construction replaces it for every instance.
        MELRADEXBase = New SPIBaseW(SPICommonSource.cSPI)

        Dim lIndent As Integer
        Try
            'Main diagnostic log starts in the routine that begins processing

            'This new method is called if the Scheduler is started from within Studio
            lIndent = SPICommonSource.cSPI.MELRADEXEnter("Scheduler.New", LandaRia.MELRADEXBase.EnterExitTraceLevels.EnterExit)
            SPICommonSource.cSPI.TraceDLLVersion()

            Me.cSyncCommon = cSyncCommon
            cSyncDBAccess = cSyncCommon.cSyncDBAccess

            Me.ServiceSet = ServiceSet
            m_ArgString = ArgString
            SPI_MsgToken(6801470203690309862UL, True) 'Scheduler is initializing.

            'Now start a thread
            m_threadService = New System.Threading.Thread(AddressOf ServiceThread)
            m_threadService.Start()

        Catch ex As Exception

            SPI_AssertErrAttach(ex)

            ' Unlike OnStart, this constructor rethrows, so a failure here stops creation of the
            ' scheduler.
            Throw

        Finally
            SPICommonSource.cSPI.MELRADEXExit(lIndent)
        End Try

    End Sub

    Public Sub OnStart(ByVal args() As String)
        cSPI = New LandaRia.MELRADEXBase("SureSync", LandaRia.MELRADEXBase.ProductIds.SureSync, SPI_ProductVersion(), SPI_AssemblyFileVersion(), False, LandaRia.MELRADEXBase.MELRADEXProgramIds.SyncCmd)
        cSPI.cMELRADEXLog.StartFileNameWithDate = False
        cSPI.cMELRADEXLog.LogFileNamePrefix = cSPI.ProductTracePrefix & ModuleName
        cSPI.cMELRADEXLog.LogStart()
        ' The service start builds the SPIBaseW that SyncCommon and the event log calls use, as New does.
        MELRADEXBase = New SPIBaseW(SPICommonSource.cSPI)

        Dim lIndent As Integer
        Try
            'Main diagnostic log starts in the routine that begins processing

            lIndent = SPICommonSource.cSPI.MELRADEXEnter("Scheduler.OnStart", LandaRia.MELRADEXBase.EnterExitTraceLevels.EnterExit)

            'Connect to db
            cSyncDBAccess = New SyncSQLDB(SPICommonSource.cSPI)

            'Read db specs from info file.
            If SPICommonSource.cSPI.MELRADEXProgramId = LandaRia.MELRADEXBase.MELRADEXProgramIds.SyncCmd Then
                ' An existing local info file is never overwritten. The standard-location copy is
                ' used only when no local file exists.
                If Not IO.File.Exists(cSyncDBAccess.DBInfoFolder & cSyncDBAccess.DBInfoFileName) Then
                    'If we are the Windows Scheduler, look for the file in the standard location
                    'this allows the config to be saved onto the system drive as needed while being accessible before the vols are mounted
                    Dim std_db_info_file As String = cSyncDBAccess.DBInfoFolder & cSyncDBAccess.DBInfoFileNameStandard
                    If IO.File.Exists(std_db_info_file) Then
                        'copy it locally so we have it
                        IO.File.Copy(std_db_info_file, cSyncDBAccess.DBInfoFolder & cSyncDBAccess.DBInfoFileName)
                    Else
                        ' Start-up continues without a database definition. Only this event-log
                        ' entry records the problem.
                        MELRADEXBase.SPI_LogEvent("No database definition was found for the Scheduler. ", EventLogEntryType.Error)
                    End If
                End If
            End If

            cSyncCommon = New SyncCommon(SPICommonSource.cSPI, MELRADEXBase, True, cSyncDBAccess)

            ' The arguments are joined with single spaces. An empty argument list gives an empty
            ' string.
            m_ArgString = Join(args)

            SPI_MsgToken(6801470203690309862UL, True) 'Scheduler is initializing.

            'Now process background events
            '=============================
            m_threadService = New System.Threading.Thread(AddressOf ServiceThread)
            m_threadService.Start()

        Catch ex As Exception
            ' Errors are reported but not rethrown, so the caller always sees OnStart return
            ' normally.
            SPI_AssertNotify(ex)

        Finally
            SPICommonSource.cSPI.MELRADEXExit(lIndent)
        End Try

    End Sub

    Public Sub OnStop()
        Dim lIndent As Integer
        Try
            lIndent = SPICommonSource.cSPI.MELRADEXEnter("Scheduler.OnStop", LandaRia.MELRADEXBase.EnterExitTraceLevels.EnterExit)

            ' Detached first, so a lost connection during shutdown no longer reaches
            ' ServiceSet_ConnectionLost.
            If ServiceSet IsNot Nothing Then RemoveHandler ServiceSet.ConnectionLost, AddressOf ServiceSet_ConnectionLost

            ' Set before anything else, so Terminate can tell an external stop request from an
            ' internal shutdown.
            m_TerminationPending = True
            If m_SchedInitialized Then
                SPICommonSource.cSPI.MELRADEX_TerminateProgram = True
                m_WakeServiceEvent.Set()

                ' Only a task already running is waited for, and for at most 15 seconds.
                If m_LogPurgeTask IsNot Nothing AndAlso m_LogPurgeTask.Status = System.Threading.Tasks.TaskStatus.Running Then
                    m_LogPurgeTask.Wait(15000)
                    m_LogPurgeTask = Nothing
                End If

                ' The wait is capped at 30 seconds. OnStop returns even if the worker has not
                ' finished.
                m_threadService.Join(30000)
            Else
                MELRADEXBase.SPI_LogEvent(MELRADEXException.MELRADEX_ExceptionMessage(m_SchedInitException), EventLogEntryType.Error)
            End If

        Catch ex As Exception
            SPI_AssertNotify(ex)

        Finally
            SPICommonSource.cSPI.MELRADEXExit(lIndent)

        End Try
    End Sub

    Public Sub OnPause()
        Dim lIndent As Integer
        Try
            lIndent = SPICommonSource.cSPI.MELRADEXEnter("Scheduler.OnPause", LandaRia.MELRADEXBase.EnterExitTraceLevels.EnterExit)
            ' Only the flag changes here. The worker is not woken.
            m_Paused = True

        Catch ex As Exception
            SPI_AssertNotify(ex)

        Finally
            SPICommonSource.cSPI.MELRADEXExit(lIndent)

        End Try
    End Sub

    Public Sub OnContinue()
        Dim lIndent As Integer
        Try
            lIndent = SPICommonSource.cSPI.MELRADEXEnter("Scheduler.OnContinue", LandaRia.MELRADEXBase.EnterExitTraceLevels.EnterExit)
            m_Paused = False
            ' Asks for an immediate scan. Because the earliest time wins, this always wakes the
            ' worker.
            SetNextScanTime(, DateTime.UtcNow)

        Catch ex As Exception
            SPI_AssertNotify(ex)

        Finally
            SPICommonSource.cSPI.MELRADEXExit(lIndent)

        End Try
    End Sub

    Private Sub SetNextScanTime(Optional ByVal NewInterval As Integer = -1,
                               Optional ByVal NewAlarmTimeUTC As DateTime? = Nothing)
        ' With no alarm time given, DBDateZero is used.
        If NewAlarmTimeUTC Is Nothing Then NewAlarmTimeUTC = LandaRia.MELRADEXBase.DBDateZero

        Dim lIndent As Integer
        Try
            lIndent = SPICommonSource.cSPI.MELRADEXEnter("Scheduler.SetNextScanTime", LandaRia.MELRADEXBase.EnterExitTraceLevels.EnterExit)

            SyncLock m_LockNextScanTime
                ' A non-negative interval overrides any alarm time passed in. For example, 500
                ' gives a time half a second from now.
                If NewInterval >= 0 Then NewAlarmTimeUTC = DateTime.UtcNow.AddMilliseconds(NewInterval)
                ' Only an earlier time replaces the pending one, and DBDateZero means nothing is
                ' pending. With 10:05 pending, 10:10 is ignored, while 10:02 replaces it and wakes
                ' the worker.
                If NewAlarmTimeUTC < m_NextScanTimeUTC OrElse m_NextScanTimeUTC = LandaRia.MELRADEXBase.DBDateZero Then
                    m_NextScanTimeUTC = NewAlarmTimeUTC
                    If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Next local scan time set to " & m_NextScanTimeUTC.ToLocalTime.ToString)

                    ' Signalled inside the lock, so the worker never wakes before the new time is
                    ' stored.
                    m_WakeServiceEvent.Set()
                End If
            End SyncLock

        Catch ex As Exception
            cSyncCommon.DebugNotify(ex)

        Finally
            SPICommonSource.cSPI.MELRADEXExit(lIndent)

        End Try
    End Sub


    Private Sub InitializeScheduler()

        Dim lIndent As Integer
        Static InitializingScheduler As Boolean = False

        ' Repeat or overlapping calls return at once, so initialization runs to completion at most
        ' once.
        If m_SchedInitialized OrElse InitializingScheduler Then Return

        Try
            lIndent = SPICommonSource.cSPI.MELRADEXEnter("Scheduler.InitializeScheduler", LandaRia.MELRADEXBase.EnterExitTraceLevels.EnterExit)

            InitializingScheduler = True
            'We must wait here for the DB layer to init before firing off any calls that attempt bus access
            cSyncCommon.LockTables.WaitOne()

            SPICommonSource.cSPI.TraceDLLVersion()

            If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("SQLServerName={0}, SQLDatabaseName={1}, SQLFailoverPartner={2}", cSyncDBAccess.SQLServerName, cSyncDBAccess.SQLDatabaseName, cSyncDBAccess.SQLFailoverPartner), True, True)

            'Get our database GUID to be used to clear 'DB Service' records
            m_OurDBGUID = New Guid(cSyncCommon.GetDatabaseGUID(False))

            'Get the users security groups (the scheduler currently runs as system - could be modified to get the user that installed the service in future
            Using cSyncObjectSecurity As New SyncObjSecurity(cSPI, MELRADEXBase, cSyncCommon)
                m_RequestorGroups = cSyncObjectSecurity.GetUserGroups()
            End Using


            'ComConfigFile default (not specify a file name)
            If ServiceSet Is Nothing Then
                Dim comConfig As New ValriRia(cSPI)
                ServiceSet = New ComServiceSet(cSPI, comConfig)
            End If

            'Get all connected database server names
            ServerSet = New MELRADEXServerSet(cSPI, ServiceSet, cSyncDBAccess)
            ServerSet.InitializeFromDatabase()

            'Get Status Server now that is initialized with latest data
            StatusServer = ServiceSet.LocalServiceItem

            ' SyncLicense is created only while m_LockLicenses is held.
            Using New MELRADEXMutexWait(m_LockLicenses)
                m_cSyncLicense = New SyncLicense(cSPI, MELRADEXBase, cSyncCommon, ServiceSet, ServerSet, Nothing)
            End Using

            'Connect this to the status server
            ConnectToStatusService()

            'Is the computer set up for scheduling?
            If ServerSet.LocalServer Is Nothing OrElse ServerSet.LocalServer.HasScheduler = False Then
                ' Throwing here skips marking the scheduler busy, leaves m_SchedInitialized False
                ' and keeps the exception for OnStop to write to the event log.
                Throw New ApplicationException(SPI_Msg(5495)) 'Windows Scheduler is not enabled on this computer. See the Advanced Configure setting.
            End If

            'Indicate in the DB that we are running and the DB GUID for that computer
            MarkSchedulerAsBusyInDB()

            'set-up the default level of logging required
            cSyncCommon.NTLogLevel = cSyncDBAccess.ControlValueGet("NTLogLevel", LandaRia.MELRADEXBase.EventSeverity.Message)

            'Start async deletes now (load last status) once we know the default log level
            cSyncDBAccess.StartBackgroundDeletes()

            ' Set only after every step above succeeded. OnStop relies on it to decide whether a
            ' worker exists to signal and join.
            m_SchedInitialized = True

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            m_SchedInitialized = False
            ' Kept so OnStop can report why initialization failed.
            m_SchedInitException = ex

        Finally
            InitializingScheduler = False
            SPICommonSource.cSPI.MELRADEXExit(lIndent)
            cSyncCommon.LockTables.ReleaseMutex()
        End Try

    End Sub

    Private Sub Terminate()
        Dim lIndent As Integer
        Try
            lIndent = SPICommonSource.cSPI.MELRADEXEnter("Scheduler.Terminate", LandaRia.MELRADEXBase.EnterExitTraceLevels.EnterExit)

            'Set status that we are quiting
            If ServerSet IsNot Nothing Then MarkSchedulerAsStoppedInDB(ServerSet.LocalServer) 'Send status back

            'do not logstop yet, so we still have error logging for termination errors
            SPICommonSource.cSPI.MELRADEX_TerminateProgram = False

            If ServerSet IsNot Nothing Then
                ServerSet.Dispose()
                ServerSet = Nothing
            End If

            SPICommonSource.cSPI.MELRADEX_TerminateProgram = True
            If ServiceSet IsNot Nothing Then
                ServiceSet.Dispose()
                ServiceSet = Nothing
            End If

            'Attempt to stop the windows scheduler  - do not do so if we have an error on startup (the service would already be marked as stopped and we would fail to stop it)
            If m_TerminationPending = False Then 'if we are shutting down due to an internal error, then not
                Try
                    Using sc As New ServiceProcess.ServiceController
                        sc.MachineName = MachineName.LocalMachine.ComputerName
                        sc.ServiceName = cSPI.ProductName & "Scheduler9"

                        sc.Refresh()
                        ' Stop is attempted only when the service is running and accepts a stop. A
                        ' failure is logged and not rethrown, so LogStop still runs.
                        If sc.Status = ServiceProcess.ServiceControllerStatus.Running Then
                            'if the service is running then we should stop - if not then no need
                            If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Attempting to stop the Scheduler service.")
                            If sc.CanStop Then sc.Stop()
                        End If
                    End Using
                Catch ex As Exception
                    SPICommonSource.cSPI.MELRADEX_ErrAttach(, , , , , , , ex)
                End Try
            End If

            ' Stopped last so errors from the steps above are still written to the log.
            SPICommonSource.cSPI.cMELRADEXLog.LogStop()

        Catch ex As Exception
            cSyncCommon.DebugNotify(ex)

        Finally
            m_TerminationPending = False
            SPICommonSource.cSPI.MELRADEXExit(lIndent)
        End Try

    End Sub


    ''' <summary>
    ''' SetLastError is True, so the Win32 error from a failed call can be read with
    ''' Marshal.GetLastWin32Error.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("ADVAPI32.DLL", CharSet:=System.Runtime.InteropServices.CharSet.Auto, SetLastError:=True)>
    Private Shared Function SetServiceStatus(ByVal hServiceStatus As IntPtr, ByVal lpServiceStatus As SERVICE_STATUS) As Boolean
    End Function

End Class
