''' <summary>
''' PurgeLogs (the log clean-up the desktop and the scheduler start) against the database stand-in:
''' which rows it takes for old under the configured retention.
''' </summary>
<Collection("Database")>
Public Class PurgeLogsTests

    ' Under Mono no query of SureSyncEntities runs yet: Entity Framework reads every type of
    ' SyncSQLDBLib to map the model, and that assembly's WPF windows and converters don't load here
    ' (asked of 019). Remove the Skip once 019 loads under Mono.
    Private Const WaitsOn019 As String = "SyncSQLDBLib's types don't load under Mono (WPF types in the model assembly)"

    Private Shared Function ControlRow(Name As String, Value As Long) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
            {"ItemName", Name}, {"CurrencyValue", 0D}, {"DateValue", New Date(1900, 1, 1)}, {"FloatValue", 0.0},
            {"BigIntValue", Value}, {"ItemDescription", ""}, {"StringValue", ""}, {"AlterDate", Date.UtcNow}, {"AlterUser", "test"}}
    End Function

    ''' <summary>Runs the purge as a non-desktop program does (on every start) and returns the commands sent.</summary>
    Private Shared Function RunPurge(Db As FakeDatabase) As List(Of FakeDatabase.Command)
        SyncSQLDB.DBProviderConnectionString = "Data Source=localhost,1;Initial Catalog=SyncData;Integrated Security=True;Connect Timeout=1"
        Dim Access = CType(FormatterServices.GetUninitializedObject(GetType(SyncSQLDB)), SyncSQLDB)
        DbInterception.Add(Db)
        Try
            PurgeLogs.StartPurgeTask(Access).Wait()
        Finally
            DbInterception.Remove(Db)
        End Try
        Return Db.Commands
    End Function

    Private Shared Function Cutoffs(Commands As List(Of FakeDatabase.Command), TableText As String) As List(Of Date)
        Return (From c In Commands Where c.Text.Contains(TableText) From v In c.Values Where TypeOf v Is Date Select CDate(v)).ToList
    End Function

    Private Shared Sub AssertDaysAgo(Days As Integer, Value As Date)
        Assert.InRange(Value, Date.UtcNow.AddDays(-Days).AddMinutes(-5), Date.UtcNow.AddDays(-Days).AddMinutes(5))
    End Sub

    <Fact(Skip:=WaitsOn019)>
    Public Sub Purge_TakesLogsAndAlertsOlderThanTheIntervalAndStatisticsOlderThanTwice()
        Dim Db As New FakeDatabase
        Db.Tables("SPI_Controls") = New List(Of Dictionary(Of String, Object)) From {ControlRow("PurgeLogInterval", 10)}
        Db.Tables("JobLogs") = New List(Of Dictionary(Of String, Object)) From {New Dictionary(Of String, Object) From {{"ExecId", 7}}}
        Dim Commands = RunPurge(Db)

        ' Job log rows: the executions selected and deleted are those older than 10 days.
        Dim LogCutoffs = Cutoffs(Commands, "JobLogs")
        Assert.NotEmpty(LogCutoffs)
        For Each Cutoff In LogCutoffs
            AssertDaysAgo(10, Cutoff)
        Next
        Assert.Contains(Commands, Function(c) c.Text.StartsWith("Delete Joblogs WHERE ExecId = @P0") AndAlso c.Values.Contains(7))
        ' Statistics are kept twice as long.
        Dim StatCutoffs = Cutoffs(Commands, "JobStatistics")
        Assert.Single(StatCutoffs)
        AssertDaysAgo(20, StatCutoffs(0))
        ' Alerts: unresolved after the interval, resolved after ResolvedAlertRetention (3 days unset).
        Dim AlertCutoffs = Cutoffs(Commands, "Delete Alerts")
        Assert.Equal(2, AlertCutoffs.Count)
        AssertDaysAgo(10, AlertCutoffs(0))
        AssertDaysAgo(3, AlertCutoffs(1))
    End Sub

    <Fact(Skip:=WaitsOn019)>
    Public Sub Purge_WithIntervalZero_DeletesNothing()
        Dim Db As New FakeDatabase
        Db.Tables("SPI_Controls") = New List(Of Dictionary(Of String, Object)) From {ControlRow("PurgeLogInterval", 0)}
        Dim Commands = RunPurge(Db)
        Assert.NotEmpty(Commands)
        Assert.DoesNotContain(Commands, Function(c) c.Text.TrimStart.StartsWith("Delete", StringComparison.OrdinalIgnoreCase))
    End Sub

End Class
