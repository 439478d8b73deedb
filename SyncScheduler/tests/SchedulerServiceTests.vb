' The scheduler's service host as the service controller drives it (mono-service reaches the
' protected ServiceBase members the same way): it starts, then is paused, continued and shut down,
' and each call reaches the scheduler the host created at its start.
Public Class SchedulerServiceTests

    Private Shared Function Member(Of T)(Target As Object, Name As String) As T
        Return CType(Target.GetType().GetField(Name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Target), T)
    End Function

    Private Shared Sub Control(Host As SyncScheduler.SchedulerService, Name As String, ParamArray Args() As Object)
        GetType(SyncScheduler.SchedulerService).GetMethod(Name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Host, Args)
    End Sub

    <Fact>
    Public Sub PauseContinueShutdown_ReachTheSchedulerTheHostStarted()
        Dim Host As New SyncScheduler.SchedulerService
        Assert.True(Host.CanPauseAndContinue)
        Assert.True(Host.CanShutdown)
        Control(Host, "OnStart", New Object() {New String() {}})
        Dim Started = Member(Of SyncSchedulerLib.Scheduler)(Host, "m_Scheduler")

        Control(Host, "OnPause")
        Assert.True(Member(Of Boolean)(Started, "m_Paused"))
        Control(Host, "OnContinue")
        Assert.False(Member(Of Boolean)(Started, "m_Paused"))
        Control(Host, "OnShutdown")
        Assert.True(Member(Of Boolean)(Started, "m_TerminationPending"))
    End Sub

End Class
