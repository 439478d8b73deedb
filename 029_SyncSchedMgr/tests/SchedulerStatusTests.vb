Imports SyncSchedMgr

' The server list shows each scheduler server with the status SchedMgrGlobals.SchedulerStatus
' reads from its service (BackgroundRefreshList_DoWork); the list itself lives in the WPF window.
Public Class SchedulerStatusTests

    <Fact>
    Public Sub AServerWhoseSchedulerCannotBeQueriedIsListedAsUnknown()
        Dim SchedCtl As ServiceController = Nothing
        Dim Desc As String = "before"

        Dim Status As ServiceControllerStatus = SchedMgrGlobals.SchedulerStatus("no-such-host.invalid", SchedCtl, Desc)

        ' -1 is no ServiceControllerStatus member: EnableStartStop then disables Start, Stop and Pause.
        Assert.Equal(-1, CInt(Status))
        Assert.Equal(SyncPreview.SPICommonSource.SPI_Msg(1851), Desc)
        ' The controller is handed back to the caller for the next query.
        Assert.NotNull(SchedCtl)
    End Sub

End Class
