''' <summary>
''' SureSyncEntities (019) runs under MELRADEXEntityConfiguration; this context names it the same
''' way. Its model is compiled for SQL Server 2008 so no server is asked for a version.
''' </summary>
<DbConfigurationType(GetType(MELRADEXEntityConfiguration))>
Public Class ProbeContext
	Inherits DbContext

	Shared Sub New()
		Database.SetInitializer(Of ProbeContext)(Nothing)
	End Sub

	Public Sub New(ConnectionString As String)
		MyBase.New(New SqlConnection(ConnectionString), New DbModelBuilder().Build(New DbProviderInfo("System.Data.SqlClient", "2008")).Compile, True)
	End Sub
End Class

''' <summary>
''' Stands where SQL Server would be: each time Entity Framework opens the connection, the next
''' SqlException of the list is thrown instead.
''' </summary>
Public Class FailingOpen
	Implements IDbConnectionInterceptor
	Public Failures As Queue(Of SqlException)
	Public Opens As Integer

	Public Sub Opening(connection As DbConnection, interceptionContext As DbConnectionInterceptionContext) Implements IDbConnectionInterceptor.Opening
		Opens += 1
		interceptionContext.Exception = Failures.Dequeue
	End Sub

	Public Sub BeginningTransaction(connection As DbConnection, interceptionContext As BeginTransactionInterceptionContext) Implements IDbConnectionInterceptor.BeginningTransaction
	End Sub
	Public Sub BeganTransaction(connection As DbConnection, interceptionContext As BeginTransactionInterceptionContext) Implements IDbConnectionInterceptor.BeganTransaction
	End Sub
	Public Sub Closing(connection As DbConnection, interceptionContext As DbConnectionInterceptionContext) Implements IDbConnectionInterceptor.Closing
	End Sub
	Public Sub Closed(connection As DbConnection, interceptionContext As DbConnectionInterceptionContext) Implements IDbConnectionInterceptor.Closed
	End Sub
	Public Sub ConnectionStringGetting(connection As DbConnection, interceptionContext As DbConnectionInterceptionContext(Of String)) Implements IDbConnectionInterceptor.ConnectionStringGetting
	End Sub
	Public Sub ConnectionStringGot(connection As DbConnection, interceptionContext As DbConnectionInterceptionContext(Of String)) Implements IDbConnectionInterceptor.ConnectionStringGot
	End Sub
	Public Sub ConnectionStringSetting(connection As DbConnection, interceptionContext As DbConnectionPropertyInterceptionContext(Of String)) Implements IDbConnectionInterceptor.ConnectionStringSetting
	End Sub
	Public Sub ConnectionStringSet(connection As DbConnection, interceptionContext As DbConnectionPropertyInterceptionContext(Of String)) Implements IDbConnectionInterceptor.ConnectionStringSet
	End Sub
	Public Sub ConnectionTimeoutGetting(connection As DbConnection, interceptionContext As DbConnectionInterceptionContext(Of Integer)) Implements IDbConnectionInterceptor.ConnectionTimeoutGetting
	End Sub
	Public Sub ConnectionTimeoutGot(connection As DbConnection, interceptionContext As DbConnectionInterceptionContext(Of Integer)) Implements IDbConnectionInterceptor.ConnectionTimeoutGot
	End Sub
	Public Sub DatabaseGetting(connection As DbConnection, interceptionContext As DbConnectionInterceptionContext(Of String)) Implements IDbConnectionInterceptor.DatabaseGetting
	End Sub
	Public Sub DatabaseGot(connection As DbConnection, interceptionContext As DbConnectionInterceptionContext(Of String)) Implements IDbConnectionInterceptor.DatabaseGot
	End Sub
	Public Sub DataSourceGetting(connection As DbConnection, interceptionContext As DbConnectionInterceptionContext(Of String)) Implements IDbConnectionInterceptor.DataSourceGetting
	End Sub
	Public Sub DataSourceGot(connection As DbConnection, interceptionContext As DbConnectionInterceptionContext(Of String)) Implements IDbConnectionInterceptor.DataSourceGot
	End Sub
	Public Sub Disposing(connection As DbConnection, interceptionContext As DbConnectionInterceptionContext) Implements IDbConnectionInterceptor.Disposing
	End Sub
	Public Sub Disposed(connection As DbConnection, interceptionContext As DbConnectionInterceptionContext) Implements IDbConnectionInterceptor.Disposed
	End Sub
	Public Sub EnlistingTransaction(connection As DbConnection, interceptionContext As EnlistTransactionInterceptionContext) Implements IDbConnectionInterceptor.EnlistingTransaction
	End Sub
	Public Sub EnlistedTransaction(connection As DbConnection, interceptionContext As EnlistTransactionInterceptionContext) Implements IDbConnectionInterceptor.EnlistedTransaction
	End Sub
	Public Sub Opened(connection As DbConnection, interceptionContext As DbConnectionInterceptionContext) Implements IDbConnectionInterceptor.Opened
	End Sub
	Public Sub ServerVersionGetting(connection As DbConnection, interceptionContext As DbConnectionInterceptionContext(Of String)) Implements IDbConnectionInterceptor.ServerVersionGetting
	End Sub
	Public Sub ServerVersionGot(connection As DbConnection, interceptionContext As DbConnectionInterceptionContext(Of String)) Implements IDbConnectionInterceptor.ServerVersionGot
	End Sub
	Public Sub StateGetting(connection As DbConnection, interceptionContext As DbConnectionInterceptionContext(Of ConnectionState)) Implements IDbConnectionInterceptor.StateGetting
	End Sub
	Public Sub StateGot(connection As DbConnection, interceptionContext As DbConnectionInterceptionContext(Of ConnectionState)) Implements IDbConnectionInterceptor.StateGot
	End Sub
End Class

''' <summary>
''' The commands of 019 (ExecuteSqlCommand with its DBProviderConnectionString) through Entity
''' Framework: which execution strategy runs, when EntityHelper runs the command again, and what the
''' caller is given when it fails.
''' </summary>
<Collection("EntityHelper")>
Public Class EntityCommandTests

	Const ConnectionString As String = "Data Source=dbhost;Initial Catalog=SyncData;Integrated Security=True"

	Private Shared Function RunCommand(Interceptor As FailingOpen) As MELRADEXException
		DbInterception.Add(Interceptor)
		Try
			Using Context As New ProbeContext(ConnectionString)
				Return Assert.Throws(Of MELRADEXException)(Sub() EntityHelper.ExecuteSqlCommand(Context, "Update Schedules Set BusyAgentId=@P0", ConnectionString, 0))
			End Using
		Finally
			DbInterception.Remove(Interceptor)
		End Try
	End Function

	<Fact>
	Public Sub SuspendExecutionStrategy_SwitchesTheRetryingStrategyOffAndOn()
		Try
			Using Context As New ProbeContext(ConnectionString)
				Dim Key As New ExecutionStrategyKey("System.Data.SqlClient", "dbhost")
				MELRADEXEntityConfiguration.SuspendExecutionStrategy = False
				Assert.True(DbConfiguration.DependencyResolver.GetService(Of Func(Of IDbExecutionStrategy))(Key)().RetriesOnFailure)
				MELRADEXEntityConfiguration.SuspendExecutionStrategy = True
				Assert.False(DbConfiguration.DependencyResolver.GetService(Of Func(Of IDbExecutionStrategy))(Key)().RetriesOnFailure)
			End Using
		Finally
			MELRADEXEntityConfiguration.SuspendExecutionStrategy = False
		End Try
	End Sub

	<Fact>
	Public Sub ExecuteSqlCommand_WithStrategyOn_LeavesRetriesToEntityFramework_AndReportsTheSqlError()
		MELRADEXEntityConfiguration.SuspendExecutionStrategy = False
		Dim Interceptor As New FailingOpen With {.Failures = New Queue(Of SqlException)({EntityHelperTests.NewSqlException(547, 16, "The UPDATE statement conflicted with the FOREIGN KEY constraint.")})}
		Dim Ex As MELRADEXException = RunCommand(Interceptor)
		Assert.Equal(1, Interceptor.Opens)
		' The exception chain first, then the summary of the SQL error.
		Assert.Contains("The UPDATE statement conflicted with the FOREIGN KEY constraint.", Ex.Message)
		Assert.Contains("SqlError.State=1, Severity/Class=16, SqlError.Number=547, Server=testserver", Ex.Message)
		Assert.IsAssignableFrom(Of EntityException)(Ex.InnerException)
	End Sub

	<Fact>
	Public Sub ExecuteSqlCommand_WithStrategySuspended_RunsADeadlockVictimAgain()
		MELRADEXEntityConfiguration.SuspendExecutionStrategy = True
		Try
			Dim Interceptor As New FailingOpen With {.Failures = New Queue(Of SqlException)({
				EntityHelperTests.NewSqlException(1205, 13, "Transaction was deadlocked."),
				EntityHelperTests.NewSqlException(547, 16, "The UPDATE statement conflicted with the FOREIGN KEY constraint.")})}
			Dim Ex As MELRADEXException = RunCommand(Interceptor)
			' The deadlock is run again; the constraint error that follows is not.
			Assert.Equal(2, Interceptor.Opens)
			Assert.Contains("SqlError.Number=547", Ex.Message)
			Assert.DoesNotContain("SqlError.Number=1205", Ex.Message)
		Finally
			MELRADEXEntityConfiguration.SuspendExecutionStrategy = False
		End Try
	End Sub

End Class
