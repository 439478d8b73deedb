Imports S = SyncDesktop.DesktopScheduleItem
Imports JS = ElvaVo.MELRADEXEnums.JobObjectStatus

' A schedule's run dates follow its weekday, week, day and month patterns ('0'/'1', Sunday and
' January first; day 32 is the last day of the month, week 5 also the last seven days). The item
' refuses a frequency the scheduler could never place, and shows the status the scheduler wrote.
Public Class ScheduleRulesTests

    Private Const Days31Only As String = "00000000000000000000000000000010"
    Private Const LastDayOnly As String = "00000000000000000000000000000001"

    <Fact>
    Public Sub ARunOnceScheduleTakesTheStartDateWhateverItsPatterns()
        Assert.Equal(New Date(2024, 3, 5), S.NextRunDate(New Date(2024, 3, 5, 14, 30, 0), 0, "0100000", "00001", Days31Only, "010000000000").Value)
    End Sub

    <Fact>
    Public Sub ARepeatingScheduleRunsOnTheFirstDateEveryPatternAllows()
        ' 2024-03-03 is a Sunday; Mondays only.
        Assert.Equal(New Date(2024, 3, 4), S.NextRunDate(New Date(2024, 3, 3), 1, "0100000", S.AllWeeks, S.AllDays, S.AllMonths).Value)
        ' A pattern with no day chosen allows every day.
        Assert.Equal(New Date(2024, 3, 3), S.NextRunDate(New Date(2024, 3, 3), 1, "0000000", S.AllWeeks, S.AllDays, S.AllMonths).Value)
        ' The 31st in a month without one moves on to the next month that has it.
        Assert.Equal(New Date(2024, 5, 31), S.NextRunDate(New Date(2024, 4, 2), 1, S.AllWeekdays, S.AllWeeks, Days31Only, S.AllMonths).Value)
    End Sub

    <Fact>
    Public Sub TheLastDayAndTheLastSevenDaysFollowTheLengthOfTheMonth()
        Assert.Equal(New Date(2024, 2, 29), S.NextRunDate(New Date(2024, 2, 10), 1, S.AllWeekdays, S.AllWeeks, LastDayOnly, S.AllMonths).Value)
        Assert.Equal(New Date(2023, 2, 28), S.NextRunDate(New Date(2023, 2, 10), 1, S.AllWeekdays, S.AllWeeks, LastDayOnly, S.AllMonths).Value)
        Assert.Equal(New Date(2024, 3, 25), S.NextRunDate(New Date(2024, 3, 1), 1, S.AllWeekdays, "00001", S.AllDays, S.AllMonths).Value)
        ' The 29th of February waits for the next leap year.
        Dim Day29 As String = New String("0"c, 28) & "1000"
        Assert.Equal(New Date(2028, 2, 29), S.NextRunDate(New Date(2025, 1, 1), 1, S.AllWeekdays, S.AllWeeks, Day29, "010000000000").Value)
    End Sub

    <Fact>
    Public Sub AFrequencyThatNeverFallsOnADateOrRepeatsWithoutAnIntervalIsRefused()
        Assert.Null(S.NextRunDate(New Date(2024, 1, 1), 1, S.AllWeekdays, S.AllWeeks, Days31Only, "010000000000"))
        Assert.NotEqual("", S.FrequencyError(1, S.AllWeekdays, S.AllWeeks, Days31Only, "010000000000", 0, 0))
        Assert.NotEqual("", S.FrequencyError(1, S.AllWeekdays, S.AllWeeks, S.AllDays, S.AllMonths, 1, 0))
        Assert.Equal("", S.FrequencyError(1, S.AllWeekdays, S.AllWeeks, S.AllDays, S.AllMonths, 1, 900))
        ' Run once: the patterns are not used.
        Assert.Equal("", S.FrequencyError(0, S.AllWeekdays, S.AllWeeks, Days31Only, "010000000000", 0, 0))
    End Sub

    <Fact>
    Public Sub TheStatusTextTheSchedulerWritesIsShownAsTheTreeStatus()
        Assert.Equal(JS.Hold, S.StatusFromText("H"))
        Assert.Equal(JS.Busy, S.StatusFromText("b"))
        Assert.Equal(JS.Success, S.StatusFromText("D"))
        Assert.Equal(JS.BetweenIntervals, S.StatusFromText("I"))
        Assert.Equal(JS.Ready, S.StatusFromText("R"))
        Assert.Equal(JS.Waiting, S.StatusFromText("W"))
        Assert.Equal(JS.Unknown, S.StatusFromText("N"))
        Assert.Equal(JS.Unknown, S.StatusFromText(Nothing))
    End Sub
End Class
