' The Windows service that runs the scheduler (SyncSchedulerLib.Scheduler): it creates the scheduler
' and hands the service's start and stop on to it.
Public Class SchedulerService
    Inherits System.ServiceProcess.ServiceBase

    Private m_Scheduler As SyncSchedulerLib.Scheduler

    Public Sub New()
        ServiceName = "SureSyncScheduler9"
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
End Class
