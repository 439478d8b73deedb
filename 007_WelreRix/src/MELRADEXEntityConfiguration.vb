Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure
Imports System.Data.Entity.SqlServer

''' <summary>
''' The Entity Framework configuration that SureSyncEntities names through DbConfigurationType.
''' SQL Server connections run under SqlAzureExecutionStrategy, which retries transient failures on
''' its own, unless SuspendExecutionStrategy is set. Then the default strategy runs the command once
''' and EntityHelper decides on the retries itself (ProcessSQLException, ExecuteLinqQuery).
''' </summary>
Public Class MELRADEXEntityConfiguration
	Inherits DbConfiguration

	Public Sub New()
		' The programs' config files name no provider, so SQL Server's is registered here.
		SetProviderServices(SqlProviderServices.ProviderInvariantName, SqlProviderServices.Instance)
		' The factory runs for every command, so a change of SuspendExecutionStrategy takes effect
		' at the next command.
		SetExecutionStrategy(SqlProviderServices.ProviderInvariantName, Function() If(SuspendExecutionStrategy, CType(New DefaultExecutionStrategy, IDbExecutionStrategy), New SqlAzureExecutionStrategy))
	End Sub

	''' <summary>
	''' True switches SqlAzureExecutionStrategy off (needed for transactions the code starts
	''' itself), False switches it back on. A shared setting: the latest CreateDBContext decides it.
	''' </summary>
	Public Shared Property SuspendExecutionStrategy As Boolean

End Class
