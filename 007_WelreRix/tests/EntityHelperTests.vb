''' <summary>
''' Rules the database jobs rest on, through EntityHelper as the parts call it: ExecuteLinqQuery
''' (every query of the desktop, scheduler and preview) decides which SQL errors run the query
''' again, and ForceAllUTCTimes (the table copy of SyncCommon) changes only the Kind of the times.
''' </summary>
<Collection("EntityHelper")>
Public Class EntityHelperTests

	Shared Sub New()
		EntityHelper.SetMELRADEXCommon(New MELRADEXBase("SPI", MELRADEXBase.ProductIds.NotSet, "", ""))
	End Sub

	''' <summary>
	''' SqlException has no public constructor; this builds one the way SqlClient does, from one
	''' SqlError with the given number, severity class and message.
	''' </summary>
	Friend Shared Function NewSqlException(Number As Integer, ErrorClass As Byte, Message As String) As SqlException
		Dim ErrorCtor As ConstructorInfo = GetType(SqlError).GetConstructors(BindingFlags.NonPublic Or BindingFlags.Instance).OrderByDescending(Function(c) c.GetParameters.Length).First
		Dim Args As New List(Of Object)
		Dim Strings As New Queue(Of String)({"testserver", Message, "", ""})
		For Each P As ParameterInfo In ErrorCtor.GetParameters
			Select Case P.ParameterType
				Case GetType(Integer) : Args.Add(If(Args.Count = 0, Number, 0))
				Case GetType(Byte) : Args.Add(If(Args.Count = 1, CByte(1), ErrorClass))
				Case GetType(String) : Args.Add(Strings.Dequeue)
				Case GetType(UInteger) : Args.Add(0UI)
				Case Else : Args.Add(Nothing)
			End Select
		Next
		Dim Errors As SqlErrorCollection = CType(GetType(SqlErrorCollection).GetConstructors(BindingFlags.NonPublic Or BindingFlags.Instance).First.Invoke(Nothing), SqlErrorCollection)
		GetType(SqlErrorCollection).GetMethod("Add", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Errors, {ErrorCtor.Invoke(Args.ToArray)})
		Dim Create As MethodInfo = GetType(SqlException).GetMethods(BindingFlags.NonPublic Or BindingFlags.Static).Where(Function(m) m.Name = "CreateException" AndAlso m.GetParameters.Length = 2 AndAlso m.GetParameters(1).ParameterType Is GetType(String)).First
		Return CType(Create.Invoke(Nothing, {Errors, "11.0.0"}), SqlException)
	End Function

	''' <summary>
	''' Runs ExecuteLinqQuery with a query that throws the given exceptions in turn and then
	''' returns 42. Returns how many times the query ran.
	''' </summary>
	Private Shared Function RunQuery(ByRef Result As Integer, ParamArray Failures() As Exception) As Integer
		Dim Calls As Integer = 0
		Result = EntityHelper.ExecuteLinqQuery(Of Integer)(Function()
															   Calls += 1
															   If Calls <= Failures.Length Then Throw Failures(Calls - 1)
															   Return 42
														   End Function, "test")
		Return Calls
	End Function

	<Fact>
	Public Sub ExecuteLinqQuery_WithStrategyOn_RetriesLostConnectionsTimeoutsAndDeadlocks_AtMostThreeTimes()
		MELRADEXEntityConfiguration.SuspendExecutionStrategy = False
		Dim Result As Integer
		Dim Deadlock As SqlException = NewSqlException(1205, 13, "Transaction (Process ID 61) was deadlocked on lock resources with another process.")
		Dim Timeout As SqlException = NewSqlException(-2, 11, "Execution Timeout Expired. The wait operation timed out.")
		' The SqlException is also found as the inner exception that Entity Framework wraps it in.
		Assert.Equal(3, RunQuery(Result, Deadlock, New EntityCommandExecutionException("wrapped", Timeout)))
		Assert.Equal(42, Result)

		' The third failure is not retried: the query's own exception reaches the caller.
		Dim Thrown As Exception = Assert.ThrowsAny(Of Exception)(Sub() RunQuery(Result, Deadlock, Deadlock, Timeout))
		Assert.Same(Timeout, Thrown)

		' Other SQL errors (here a foreign key conflict) are not retried at all.
		Dim ForeignKey As SqlException = NewSqlException(547, 16, "The DELETE statement conflicted with the REFERENCE constraint.")
		Assert.Same(ForeignKey, Assert.ThrowsAny(Of Exception)(Sub() RunQuery(Result, ForeignKey)))
	End Sub

	<Fact>
	Public Sub ExecuteLinqQuery_WithStrategySuspended_RetriesDeadlockAndTimeoutNumbersOnly()
		MELRADEXEntityConfiguration.SuspendExecutionStrategy = True
		Try
			Dim Result As Integer
			' Number 1205 (deadlock victim) and -2 (timeout) are retried, after a random pause.
			Assert.Equal(3, RunQuery(Result, NewSqlException(1205, 13, "deadlock victim"), NewSqlException(-2, 11, "Timeout expired")))
			Assert.Equal(42, Result)
			' Decided by the number, not by the text: a lost connection is not retried here.
			Dim Lost As SqlException = NewSqlException(10054, 20, "Physical connection is not usable")
			Dim Calls As Integer = 0
			Assert.Same(Lost, Assert.ThrowsAny(Of Exception)(Sub() Calls = RunQuery(Result, Lost)))
			Dim ForeignKey As SqlException = NewSqlException(547, 16, "The DELETE statement conflicted with the REFERENCE constraint.")
			Assert.Same(ForeignKey, Assert.ThrowsAny(Of Exception)(Sub() RunQuery(Result, ForeignKey)))
		Finally
			MELRADEXEntityConfiguration.SuspendExecutionStrategy = False
		End Try
	End Sub

	<Fact>
	Public Sub ExecuteLinqQuery_WithStrategySuspended_ReportsSevereErrorsToTheCallback()
		MELRADEXEntityConfiguration.SuspendExecutionStrategy = True
		Dim Reported As New List(Of String)
		EntityHelper.SevereDBErrorCallback = Sub(Msg) Reported.Add(Msg)
		Try
			Dim Result As Integer
			Assert.ThrowsAny(Of Exception)(Sub() RunQuery(Result, NewSqlException(10054, 20, "A transport-level error has occurred.")))
			' Class 20 and above is severe; the text holds the error summary and the full exception.
			Dim Msg As String = Assert.Single(Reported)
			Assert.Contains("Severity/Class=20", Msg)
			Assert.Contains("SqlError.Number=10054", Msg)
			Assert.Contains("A transport-level error has occurred.", Msg)
			' A class below 20 is not reported.
			Assert.ThrowsAny(Of Exception)(Sub() RunQuery(Result, NewSqlException(547, 16, "conflict")))
			Assert.Single(Reported)
		Finally
			EntityHelper.SevereDBErrorCallback = Nothing
			MELRADEXEntityConfiguration.SuspendExecutionStrategy = False
		End Try
	End Sub

	<Fact>
	Public Sub ForceAllUTCTimes_MakesKindUnspecified_KeepsClockAndRowState()
		Dim Table As New DataTable("Schedules")
		Table.Columns.Add("ScheduleId", GetType(Integer))
		Table.Columns.Add("LastStarted", GetType(DateTime))
		Dim Utc As New DateTime(2024, 3, 10, 10, 30, 0, DateTimeKind.Utc)
		Table.Rows.Add(1, Utc)
		Table.Rows.Add(2, DBNull.Value)
		Table.AcceptChanges()
		Table.Rows.Add(3, New DateTime(2024, 3, 11, 8, 0, 0, DateTimeKind.Local))
		Dim Ds As New DataSet
		Ds.Tables.Add(Table)

		EntityHelper.ForceAllUTCTimes(Ds)

		Dim Changed As DateTime = CDate(Table.Rows(0)("LastStarted"))
		Assert.Equal(DateTimeKind.Unspecified, Changed.Kind)
		Assert.Equal(Utc.Ticks, Changed.Ticks)
		' An unchanged row stays unchanged, so the adjustment is not saved back; an added row stays added.
		Assert.Equal(DataRowState.Unchanged, Table.Rows(0).RowState)
		Assert.True(IsDBNull(Table.Rows(1)("LastStarted")))
		Assert.Equal(DateTimeKind.Unspecified, CDate(Table.Rows(2)("LastStarted")).Kind)
		Assert.Equal(8, CDate(Table.Rows(2)("LastStarted")).Hour)
		Assert.Equal(DataRowState.Added, Table.Rows(2).RowState)
	End Sub

End Class
