''' <summary>
''' The alert filtering itself (AlertsManager.AlertFilterTypes and the query the window builds from
''' it) lives in types that hold WPF values (Visibility fields), which Mono cannot load; these tests
''' cover the schedule key the alerts window preselects its job by.
''' </summary>
Public Class ScheduleListItemTests

    <Fact>
    Public Sub ItemKey_IsUpperCasedServerWithRuleSetOrScheduleAndKeptOnceRead()
        Dim RuleSet As Guid = Guid.NewGuid()
        Dim BySchedule As New ScheduleListItem With {.ServerName = "srv1", .ScheduleId = 7}
        Dim ByRuleSet As New ScheduleListItem With {.ServerName = "Srv2", .ScheduleId = 7, .RuleSetId = RuleSet}

        ' The same form AlertsWindow.DisplayWindow builds for InitalKey.
        Assert.Equal("SRV1|7", BySchedule.ItemKey)
        Assert.Equal("SRV2|" & RuleSet.ToString(), ByRuleSet.ItemKey)

        BySchedule.ScheduleId = 9
        BySchedule.ServerName = "other"
        Assert.Equal("SRV1|7", BySchedule.ItemKey)
    End Sub

End Class
