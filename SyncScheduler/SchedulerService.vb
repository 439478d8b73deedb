' The Windows service that runs the scheduler (SyncSchedulerLib.Scheduler): it creates the scheduler
' and hands the service's start, stop, pause, continue and shutdown on to it.
Public Class SchedulerService
    Inherits System.ServiceProcess.ServiceBase

    Private m_Scheduler As SyncSchedulerLib.Scheduler

    Public Sub New()
        ServiceName = "SureSyncScheduler9"
        CanPauseAndContinue = True
        CanShutdown = True
    End Sub

    Shared Sub Main()
        System.ServiceProcess.ServiceBase.Run(New SchedulerService)
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        m_Scheduler = New SyncSchedulerLib.Scheduler()
        m_Scheduler.OnStart(args)
    End Sub

    Protected Overrides Sub OnStop()
        m_Scheduler.OnStop()
    End Sub

    Protected Overrides Sub OnPause()
        m_Scheduler.OnPause()
    End Sub

    Protected Overrides Sub OnContinue()
        m_Scheduler.OnContinue()
    End Sub

    Protected Overrides Sub OnShutdown()
        m_Scheduler.OnShutdown()
    End Sub
End Class
