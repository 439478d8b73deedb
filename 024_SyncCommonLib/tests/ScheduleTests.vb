''' <summary>
''' When a scheduled job runs next (SyncCommon.LoadTSchedList and GetNextExecutionDateAndTime, as the
''' scheduler and Reschedule use them). Dates lie in the future so today's date plays no part.
''' </summary>
Public Class ScheduleTests

    Private Shared ReadOnly Common As New SyncCommon(New MELRADEXBase("Test", MELRADEXBase.ProductIds.Undefined, "1.0", "1.0"), Nothing)

    Private Shared Function NextRun(Row As SyncSQLDBLib.Schedule) As SyncSQLDBLib.Schedule
        Dim List As SyncCommon.TSchedList
        Common.LoadTSchedList(Row, List)
        Common.GetNextExecutionDateAndTime(List)
        Return Row
    End Function

    Private Shared Function Weekly(From As Date, Weekdays As String, Days As String) As SyncSQLDBLib.Schedule
        Return New SyncSQLDBLib.Schedule With {.ScheduleName = "Nightly", .Status = "A", .SchedInterval = 2, .NextExecution = From,
            .RunTime = 10 * 3600, .Weekdays = Weekdays, .Weeks = "11111", .Days = Days, .Months = New String("1"c, 12),
            .Terminate = MELRADEXBase.DBDateZero}
    End Function

    <Fact>
    Public Sub NextRun_IsTheFirstAllowedWeekdayAtTheRunTime()
        ' 2 January 2030 is a Wednesday; Monday and Friday allowed (index 1 is Sunday).
        Dim Row = NextRun(Weekly(New Date(2030, 1, 2), "0100010", New String("1"c, 32)))
        Assert.Equal(New Date(2030, 1, 4, 10, 0, 0), Row.NextExecution)
        Assert.Equal(Row.NextExecution, Row.NextSchedExec)
    End Sub

    <Fact>
    Public Sub NextRun_OnTheLastDayOfTheMonth_FindsTheEndOfAShortMonth()
        Dim Row = NextRun(Weekly(New Date(2030, 2, 2), "1111111", New String("0"c, 31) & "1"))
        Assert.Equal(New Date(2030, 2, 28, 10, 0, 0), Row.NextExecution)
    End Sub

    <Fact>
    Public Sub NextRun_OnOrAfterTheTerminateDate_PutsTheScheduleOnHold()
        Dim Row = Weekly(New Date(2030, 1, 2), "1111111", New String("1"c, 32))
        Row.Terminate = New Date(2030, 1, 1)
        Row.Repeat = 1
        NextRun(Row)
        Assert.Equal(ElvaVo.SureSyncEnums.ScheduleStatus_Hold, Row.Status)
        Assert.Equal(0, CInt(Row.Repeat))
        Assert.Equal(MELRADEXBase.DBDateZero, Row.Terminate)
    End Sub

End Class
