Imports ElvaVo.SureSyncEnums
Imports LandaRia
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Data

''' <summary>
''' The log grid's rows (SPIJobLogDataRetriever: one run's log, read page by page from row 0) and the
''' job list (JobListItem.LoadJobList, which RefreshJobList binds) over rows held in memory.
''' </summary>
Public Class LogQueryTests

    Private Shared Function Entry(ExecId As Integer, EventNum As Integer, Hour As Integer, Optional Desc As String = "", Optional ScheduleId As Integer = 0) As JobLog
        Return New JobLog With {.ExecId = ExecId, .EventNum = EventNum, .EventTime = New Date(2024, 5, 1, Hour, 0, 0), .EventDesc = Desc, .ScheduleId = ScheduleId}
    End Function

    ''' <summary>The rows the grid reads, by index from 0 as it scrolls.</summary>
    Private Shared Function Rows(View As VirtualQueryableCollectionView) As Integer()
        Return Enumerable.Range(0, View.Count).Select(Function(i) CType(View(i), JobLog).EventNum).ToArray
    End Function

    <Fact>
    Public Sub TheRunsLogReadsFromRowZeroInLogOrderOrInTheColumnTheUserSorted()
        SyncLog.Globals.cSyncDBAccess.JobLogs.AddRange({Entry(7, 3, 9, "b"), Entry(8, 1, 8, "x"), Entry(7, 1, 11, "c"), Entry(7, 2, 10, "a")})
        Using Log As New SPIJobLogDataRetriever(7)
            Log.CreateNewVirtualList()
            Assert.Equal({1, 2, 3}, Rows(Log.VirtualCollection))

            ' As rgvLog_sorting records a click on a column header, then rebuilds the list.
            Log.SortColumn = "EventTime"
            Log.SortDirection = SortingState.Ascending
            Log.CreateNewVirtualList()
            Assert.Equal({3, 2, 1}, Rows(Log.VirtualCollection))

            ' The description column shows EventDesc.
            Log.SortColumn = "EventDescription"
            Log.SortDirection = SortingState.Descending
            Log.CreateNewVirtualList()
            Assert.Equal({1, 3, 2}, Rows(Log.VirtualCollection))
        End Using
    End Sub

    <Fact>
    Public Sub EachRunInTheJobListCarriesItsSchedulesFlags()
        Dim Db As New DatabaseInMemory
        Db.Schedules.Add(New Schedule With {.ScheduleId = 5, .Flags = SchedulesFlags.cOnlyPushPull})
        Db.Schedules.Add(New Schedule With {.ScheduleId = 6})
        Db.JobLogs.AddRange({Entry(21, 1, 9, ScheduleId:=5), Entry(21, 2, 10, ScheduleId:=5), Entry(22, 1, 11, ScheduleId:=6), Entry(23, 1, 12)})

        Dim Jobs = JobListItem.LoadJobList(Db.CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False), 0, 0, MELRADEXBase.DBDateZero, MELRADEXBase.DBDateSafeMax)

        ' Newest run first; LoadJobsInSchedule shows the endpoint filter for the push/pull schedule's run.
        Assert.Equal({23, 22, 21}, Jobs.Select(Function(j) j.ExecId).ToArray)
        Assert.Equal({SchedulesFlags.None, SchedulesFlags.None, SchedulesFlags.cOnlyPushPull}, Jobs.Select(Function(j) j.SchedFlags).ToArray)
    End Sub

End Class
