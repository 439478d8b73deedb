Option Strict On
Option Explicit On
Option Infer Off

Imports SPICommonSource
Imports System.ServiceProcess

Namespace SyncSchedMgr
''' <summary>
''' Process-wide objects shared by the scheduler manager, plus helpers that drive the scheduler
''' service on a named machine.
''' </summary>
Module SchedMgrGlobals

    'local constants
    Const ModuleName As String = "SchedMgrGlobals"

    Friend cSPIW As SPIStdBaseWLib.SPIBaseW
    Friend cSyncDBAccess As SyncSQLDBLib.SyncSQLDB
    Friend cSyncCommon As SyncCommonLib.SyncCommon
    Public ResourceMgr As System.Resources.ResourceManager
    Friend ServerSet As QuaroTo.MELRADEXServerSet
    Public SchedulerConfigDiffers As Boolean = False
    Friend g_ServiceName As String
    Friend g_WPFThemes As GalbeTec.WPFTheme        'shared via common file .\SPICommonSource.vb
    Public WrapTracingOn As Boolean

    'return true if success
    Public Function SchedulerStart(ByVal MachineName As String, Optional ByRef SchedCtl As ServiceController = Nothing) As Boolean

        ' Returns True when Continue or Start was requested, or the service was already in another
        ' state. Returns False only when an exception was caught, because the Catch has no Return.
        ' The requests are issued without waiting for the service to reach Running.
        Const ProcName As String = "SchedulerStart"

        Dim SPIContext As Integer

        Try

            'enter procedure, turn on error trapping, don't exit
            SPIContext = cSPI.MELRADEXEnter(ModuleName & "." & ProcName, LandaRia.MELRADEXBase.EnterExitTraceLevels.Wrapper)

            ' SchedCtl is ByRef: a new controller is created when none is passed and handed back
            ' to the caller for reuse.
            If SchedCtl Is Nothing Then
                SchedCtl = New ServiceController
            End If

            'start syncScheduler as a service
            'fix data for processing
            SchedCtl.MachineName = MachineName
            ' All three helpers must build the same service name, the product name followed by
            ' "Scheduler9". The Refresh that follows drops cached state, so a reused controller
            ' reports the current status.
            SchedCtl.ServiceName = cSPI.ProductName + "Scheduler9"      'Constants.cstrServiceName

            'get the current status
            SchedCtl.Refresh()

            'If the service is Paused, continue with start.
            If SchedCtl.Status = ServiceControllerStatus.Paused Then
                SchedCtl.Continue()
                Return True

                'start the service
            ElseIf SchedCtl.Status = ServiceControllerStatus.Stopped Then
                SchedCtl.Start()
                Return True

                ' if service is anything other than paused or stopped, return that it's already started
            Else
                ' Any state other than Paused or Stopped, pending states included, counts as
                ' already started: alert, then still return True.
                g_WPFThemes.DisplayAlert(SPI_Msg(5097))
            End If

            Return True

        Catch ex As Exception

            g_WPFThemes.DisplayAlert(LandaRia.MELRADEXException.MELRADEX_ExceptionMessage(ex))

        Finally

            'exit procedure
            cSPI.MELRADEXExit(SPIContext)

        End Try

    End Function

    'return true if success
    Public Function SchedulerStop(ByVal MachineName As String, ByRef SchedCtl As ServiceController) As Boolean

        ' Returns True when a stop was requested or the service was already stopped. Returns
        ' False, after an alert, when the service cannot be stopped or an exception was caught.
        Const ProcName As String = "SchedulerStop"

        Dim SPIContext As Integer

        Try

            'enter procedure, turn on error trapping, don't exit
            SPIContext = cSPI.MELRADEXEnter(ModuleName & "." & ProcName, LandaRia.MELRADEXBase.EnterExitTraceLevels.Wrapper)

            If SchedCtl Is Nothing Then
                SchedCtl = New ServiceController
            End If

            'Start syncScheduler as a service
            'fix data for processing
            SchedCtl.MachineName = MachineName
            SchedCtl.ServiceName = cSPI.ProductName + "Scheduler9" 'Constants.cstrServiceName

            'get the current status
            SchedCtl.Refresh()

            'if stopped - continue
            If SchedCtl.Status <> ServiceControllerStatus.Stopped Then

                ' When CanStop is False, execution falls through to the end of the function and
                ' returns the default False.
                If SchedCtl.CanStop Then
                    SchedCtl.Stop()
                    Return True
                Else
                    g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(2849), MachineName)) 'Can not stop scheduler service on '{0}'. Scheduler service is not running or cannot be stopped.
                End If

                'everything is OK
            Else
                Return True
            End If

        Catch ex As Exception

            g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(2850), MachineName) + LandaRia.MELRADEXException.MELRADEX_ExceptionMessage(ex))

        Finally

            'exit procedure
            cSPI.MELRADEXExit(SPIContext)

        End Try

    End Function

    ''' <summary>
    ''' Returns the service status and a localized description in StatusDesc. On any failure it
    ''' returns -1 cast to ServiceControllerStatus, which is not a defined member, so callers must
    ''' test for -1 rather than for an enum name.
    ''' </summary>
    Friend Function SchedulerStatus(ByVal MachineName As String, ByRef SchedCtl As ServiceController, Optional ByRef StatusDesc As String = "") As ServiceControllerStatus

        Const ProcName As String = "SchedulerStatus"

        Dim SPIContext As Integer

        Try

            'enter procedure, turn on error trapping, don't exit
            SPIContext = cSPI.MELRADEXEnter(ModuleName & "." & ProcName, LandaRia.MELRADEXBase.EnterExitTraceLevels.Wrapper)

            'get the status of the scheduler service
            If SchedCtl Is Nothing Then
                SchedCtl = New ServiceController
            End If

            'Start syncScheduler as a service
            'fix data for processing
            SchedCtl.MachineName = MachineName
            SchedCtl.ServiceName = cSPI.ProductName + "Scheduler9" 'Constants.cstrServiceName

            'get the current status
            SchedCtl.Refresh()

            'get the status
            SchedulerStatus = SchedCtl.Status
            Select Case SchedCtl.Status
                Case ServiceControllerStatus.ContinuePending
                    StatusDesc = SPI_Msg(2851)
                Case ServiceControllerStatus.Paused
                    StatusDesc = SPI_Msg(2852)
                Case ServiceControllerStatus.PausePending
                    StatusDesc = SPI_Msg(2853)
                Case ServiceControllerStatus.Running
                    StatusDesc = SPI_Msg(2854)
                Case ServiceControllerStatus.StartPending
                    StatusDesc = SPI_Msg(2855)
                Case ServiceControllerStatus.Stopped
                    StatusDesc = SPI_Msg(2856)
                Case ServiceControllerStatus.StopPending
                    StatusDesc = SPI_Msg(2857)
            End Select

            'Handle this case separately
        Catch ex As InvalidOperationException

            ' ServiceController raises InvalidOperationException when the service cannot be found
            ' or opened on the machine. That case is recorded quietly: the error state is cleared
            ' and the message attached, with no assert.
            StatusDesc = SPI_Msg(1851)
            SchedulerStatus = CType(-1, ServiceControllerStatus)
            cSPI.MELRADEX_ErrClear()
            cSPI.MELRADEX_ErrAttach(0, LandaRia.MELRADEXException.MELRADEX_ExceptionMessage(ex))

        Catch ex As Exception

            'set error return values for scheduler status
            StatusDesc = SPI_Msg(1851)
            SchedulerStatus = CType(-1, ServiceControllerStatus)
            SPI_AssertErrAttach(ex, String.Format(SPI_Msg(2858), MachineName))

        Finally

            'exit procedure
            cSPI.MELRADEXExit(SPIContext)

        End Try

    End Function

    Public Sub AssertDebugNotify(Optional ByVal Exception As Exception = Nothing, Optional ByVal OptMsg As String = "", Optional ByVal OptIcon As MsgBoxStyle = MsgBoxStyle.Critical)

        cSyncCommon.DebugNotify(Exception, OptMsg, OptIcon) 'so we don't have to add references everywhere

    End Sub


End Module
End Namespace
