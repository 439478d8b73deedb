Imports ElvaVo.MFTEnums
Imports SyncPreview

' An archive rule keeps file versions in intervals (e.g. 3 versions in the first week, 2 in the
' first month); an interval ends a number of days, weeks, months or years back, stored in seconds
' (a month taken as 30 days, a year as 365) with its unit in Flags, and never beyond 50 years.
Public Class ArchiveRuleIntervalTests

    Private Const SecondsDay As Double = 86400

    Public Sub New()
        ' The intervals take the shared table lock of the program's SyncCommon.
        If SyncDesktop.Globals.cSyncCommon Is Nothing Then
            SyncDesktop.Globals.cSyncCommon = New SyncCommonLib.SyncCommon(SPICommonSource.cSPI, New SPIStdBaseWLib.SPIBaseW(SPICommonSource.cSPI))
        End If
    End Sub

    Private Shared Function Interval(ByVal EndSeconds As Double, ByVal Flags As ArchiveRuleInterval_Flags, Optional ByVal IsNew As Boolean = False) As SyncDesktop.ArchiveRuleInterval
        Dim Row As New SyncSQLDBLib.ArchiveRuleInterval With {.ArchiveRuleIntervalId = Guid.NewGuid, .IntervalEnd = EndSeconds, .Flags = Flags, .MaxVersions = 1}
        Return New SyncDesktop.ArchiveRuleInterval(Row, IsNew)
    End Function

    <Fact>
    Public Sub ChangingTheUnitKeepsTheNumberOfUnits()
        Dim Two = Interval(2 * 7 * SecondsDay, ArchiveRuleInterval_Flags.Weeks)

        Two.IntervalGroupType = ArchiveRuleInterval_Flags.Months
        Assert.Equal(2, Two.IntervalEndNumGroups)
        Two.IntervalGroupType = ArchiveRuleInterval_Flags.Days

        Assert.Equal(2 * SecondsDay, Two.IntervalEnd)
        Assert.True(Two.ClassChanged)
    End Sub

    <Fact>
    Public Sub StoredSecondsAreShownInWholeUnits()
        Assert.Equal(1, Interval(10 * SecondsDay, ArchiveRuleInterval_Flags.Weeks).IntervalEndNumGroups)
        Assert.Equal(2, Interval(11 * SecondsDay, ArchiveRuleInterval_Flags.Weeks).IntervalEndNumGroups)
        Assert.Equal(3, Interval(90 * SecondsDay, ArchiveRuleInterval_Flags.Months).IntervalEndNumGroups)
        Assert.Equal(2, Interval(730 * SecondsDay, ArchiveRuleInterval_Flags.Years).IntervalEndNumGroups)
    End Sub

    <Fact>
    Public Sub AnIntervalBeyondFiftyYearsIsCutToFiftyYears()
        Dim Loaded = Interval(51 * 365 * SecondsDay, ArchiveRuleInterval_Flags.Days)

        Assert.Equal(ArchiveRuleInterval_Flags.Years, Loaded.Flags)
        Assert.Equal(50, Loaded.IntervalEndNumGroups)
        Assert.True(Loaded.ClassChanged)

        Dim Months = Interval(SecondsDay, ArchiveRuleInterval_Flags.Months)
        Months.IntervalEndNumGroups = 600
        Assert.Equal(ArchiveRuleInterval_Flags.Months, Months.Flags)
        Assert.Equal(600, Months.IntervalEndNumGroups)
        Months.IntervalEndNumGroups = 700
        Assert.Equal(ArchiveRuleInterval_Flags.Years, Months.Flags)
        Assert.Equal(50, Months.IntervalEndNumGroups)
    End Sub

    <Fact>
    Public Sub ANewRuleKeepsVersionsThirtyDays()
        Dim Rule As New SyncDesktop.ArchiveRuleItem(Guid.NewGuid, "Documents", 3)
        Assert.Equal(30, Rule.ArchiveRetentionDays)
    End Sub

    <Fact>
    Public Sub AnIntervalWithoutAUnitCountsInDays()
        Dim NoUnit = Interval(3 * SecondsDay, ArchiveRuleInterval_Flags.None)
        Assert.Equal(ArchiveRuleInterval_Flags.Days, NoUnit.IntervalGroupType)
        Assert.Equal(3, NoUnit.IntervalEndNumGroups)

        NoUnit.IntervalEndNumGroups = 5
        Assert.Equal(ArchiveRuleInterval_Flags.Days, NoUnit.Flags)
        Assert.Equal(5 * SecondsDay, NoUnit.IntervalEnd)
        Assert.False(Interval(SecondsDay, ArchiveRuleInterval_Flags.Days).ClassChanged)
    End Sub

End Class
