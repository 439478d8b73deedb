Imports ElvaVo.SureSyncEnums
Imports DBZero = LandaRia.MELRADEXBase

' The scheduler's own timing rules that run without a database: the next run time it waits for
' (SetNextRunTime), the next scan time (SetNextScanTime) and the missed-run option that starts
' nothing (ProcessMissedJobs). Reached as the scheduler's worker calls them (private members).
Public Class SchedulingRulesTests

    Private Shared Function Call_(S As Scheduler, Name As String, ParamArray Args() As Object) As Object
        Dim M = GetType(Scheduler).GetMethod(Name, BindingFlags.Instance Or BindingFlags.NonPublic)
        Return M.Invoke(S, Args)
    End Function

    Private Shared Function Field(Of T)(S As Scheduler, Name As String) As T
        Return CType(GetType(Scheduler).GetField(Name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(S), T)
    End Function

    <Fact>
    Public Sub NextRunTime_OnlyMovesEarlier_RelationJobsGetFiveMinutes()
        Dim S As New Scheduler()
        Dim Sched As New SyncSQLDBLib.Schedule With {.ScheduleId = 1}
        Dim T0 As New Date(2026, 1, 10, 10, 0, 0, DateTimeKind.Utc)

        Call_(S, "SetNextRunTime", T0, True, Sched)              ' nothing pending: taken as is
        Assert.Equal(T0, Field(Of Date)(S, "m_NextRunUTC"))
        Call_(S, "SetNextRunTime", T0.AddMinutes(30), True, Sched) ' later: ignored
        Assert.Equal(T0, Field(Of Date)(S, "m_NextRunUTC"))
        Call_(S, "SetNextRunTime", T0.AddMinutes(-30), True, Sched) ' earlier direct schedule: taken
        Assert.Equal(T0.AddMinutes(-30), Field(Of Date)(S, "m_NextRunUTC"))
        Call_(S, "SetNextRunTime", T0.AddMinutes(-60), False, Sched) ' a relation's job: 5 minutes later
        Assert.Equal(T0.AddMinutes(-55), Field(Of Date)(S, "m_NextRunUTC"))
        Call_(S, "SetNextRunTime", T0.AddMinutes(-58), False, Sched) ' +5 is not earlier: kept
        Assert.Equal(T0.AddMinutes(-55), Field(Of Date)(S, "m_NextRunUTC"))
    End Sub

    <Fact>
    Public Sub NextRunTime_NothingPending_RelationJobIsTakenWithFiveMinutes()
        Dim S As New Scheduler()
        Dim T0 As New Date(2026, 1, 10, 10, 0, 0, DateTimeKind.Utc)
        Call_(S, "SetNextRunTime", T0, False, New SyncSQLDBLib.Schedule With {.ScheduleId = 1})
        Assert.Equal(T0.AddMinutes(5), Field(Of Date)(S, "m_NextRunUTC"))
    End Sub

    <Fact>
    Public Sub NextScanTime_EarlierAlarmWins_IntervalOverridesAlarm_AndWakesWorker()
        Dim S As New Scheduler()
        ' The worker (ServiceThread) starts with no scan pending: DBDateZero.
        GetType(Scheduler).GetField("m_NextScanTimeUTC", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(S, DBZero.DBDateZero)
        Dim Wake = Field(Of Threading.ManualResetEvent)(S, "m_WakeServiceEvent")
        Dim Alarm = Date.UtcNow.AddMinutes(10)

        Call_(S, "SetNextScanTime", -1, CType(Alarm, Date?))
        Assert.Equal(Alarm, Field(Of Date)(S, "m_NextScanTimeUTC"))
        Assert.True(Wake.WaitOne(0))
        Wake.Reset()

        Call_(S, "SetNextScanTime", -1, CType(Alarm.AddMinutes(5), Date?)) ' later alarm: ignored, no wake
        Assert.Equal(Alarm, Field(Of Date)(S, "m_NextScanTimeUTC"))
        Assert.False(Wake.WaitOne(0))

        Dim Before = Date.UtcNow
        Call_(S, "SetNextScanTime", 500, CType(Alarm.AddDays(1), Date?)) ' the interval wins over the alarm
        Dim NextScan = Field(Of Date)(S, "m_NextScanTimeUTC")
        Assert.InRange(NextScan, Before.AddMilliseconds(500), Date.UtcNow.AddMilliseconds(500))
        Assert.True(Wake.WaitOne(0))
    End Sub

    <Fact>
    Public Sub Terminate_AfterAStartThatBuiltNoServerSet_StillStopsTheLog()
        Dim S As New Scheduler()
        S.OnStart(New String() {}) ' stops at the signature check: no server set is built
        Dim Log = CType(GetType(Scheduler).Assembly.GetTypes().First(Function(T) T.Name = "SPICommonSource") _
            .GetProperty("cSPI", BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(Nothing), LandaRia.MELRADEXBase).cMELRADEXLog
        Assert.True(Log.LogIsActive)
        Call_(S, "Terminate")
        Assert.False(Log.LogIsActive)
    End Sub

    <Fact>
    Public Sub MissedRun_NeverRun_StartsNothingAndAsksNoRecheck()
        Dim S As New Scheduler()
        Dim Sched As New SyncSQLDBLib.Schedule With {.ScheduleId = 7, .Status = ScheduleStatus_Waiting,
                                                   .NextExecution = Date.UtcNow.AddHours(-2)}
        Dim Recheck = Call_(S, "ProcessMissedJobs", JobMissedOptions.JobMissedNeverRun, TimeSpan.FromHours(1), Sched.NextExecution, Sched)
        Assert.False(CBool(Recheck))
        Assert.Equal(ScheduleStatus_Waiting, Sched.Status)
        Assert.Equal(DBZero.DBDateZero, Field(Of Date)(S, "m_NextRunUTC"))
    End Sub

End Class
