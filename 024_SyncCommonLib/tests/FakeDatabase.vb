Imports System.Text.RegularExpressions

''' <summary>
''' Stands where SQL Server would be, under Entity Framework's interception: connections open and
''' transactions run without a server, every command is recorded with its parameter values, a
''' query is answered with the rows the test gives for the table it reads (columns named as the
''' query names them), and any other command reports no rows changed.
''' </summary>
Public Class FakeDatabase
    Implements IDbConnectionInterceptor, IDbCommandInterceptor, IDbTransactionInterceptor

    Public Class Command
        Public Text As String
        Public Values As New List(Of Object)
    End Class

    Public ReadOnly Commands As New List(Of Command)
    Private ReadOnly Transactions As New Dictionary(Of DbTransaction, DbConnection)
    ''' <summary>Rows answered for a query that reads the table named by the key.</summary>
    Public ReadOnly Tables As New Dictionary(Of String, List(Of Dictionary(Of String, Object)))(StringComparer.OrdinalIgnoreCase)

    Private Function Record(Cmd As DbCommand) As Command
        Dim Entry As New Command With {.Text = Cmd.CommandText}
        For Each P As DbParameter In Cmd.Parameters
            Entry.Values.Add(P.Value)
        Next
        SyncLock Commands
            Commands.Add(Entry)
        End SyncLock
        Return Entry
    End Function

    Private Function Answer(Cmd As DbCommand) As DbDataReader
        Dim Asked = Record(Cmd)
        Dim Result As New DataTable
        Dim Columns = (From m As Match In Regex.Matches(Cmd.CommandText, "AS \[(\w+)\]") Select m.Groups(1).Value).Distinct.ToList
        Dim TableName = Regex.Match(Cmd.CommandText, "FROM \[dbo\]\.\[(\w+)\]").Groups(1).Value
        Dim Rows As List(Of Dictionary(Of String, Object)) = Nothing
        If Not Tables.TryGetValue(TableName, Rows) Then Rows = New List(Of Dictionary(Of String, Object))
        ' A row with an ItemName is a setting: only the setting the query asks for answers.
        Rows = Rows.Where(Function(r) Not r.ContainsKey("ItemName") OrElse Asked.Values.Contains(r("ItemName"))).ToList
        ' The outer select names the columns the materializer reads, in its order. A query for
        ' columns the rows don't hold (an Any over the table) is answered with no rows.
        Dim OuterColumns = If(Rows.Count > 0, Columns.Where(Function(c) Rows(0).ContainsKey(c)).ToList, New List(Of String))
        If OuterColumns.Count = 0 Then
            Rows = New List(Of Dictionary(Of String, Object))
            OuterColumns = Columns.Take(1).ToList
        End If
        For Each Name In OuterColumns
            Result.Columns.Add(Name, If(Rows.Count > 0, Rows(0)(Name).GetType, GetType(Object)))
        Next
        For Each Row In Rows
            Result.Rows.Add((From Name In OuterColumns Select If(Row.ContainsKey(Name), Row(Name), DBNull.Value)).ToArray)
        Next
        Return Result.CreateDataReader
    End Function

    Public Sub ReaderExecuting(command As DbCommand, interceptionContext As DbCommandInterceptionContext(Of DbDataReader)) Implements IDbCommandInterceptor.ReaderExecuting
        interceptionContext.Result = Answer(command)
    End Sub
    Public Sub NonQueryExecuting(command As DbCommand, interceptionContext As DbCommandInterceptionContext(Of Integer)) Implements IDbCommandInterceptor.NonQueryExecuting
        Record(command)
        interceptionContext.Result = 0
    End Sub
    Public Sub ScalarExecuting(command As DbCommand, interceptionContext As DbCommandInterceptionContext(Of Object)) Implements IDbCommandInterceptor.ScalarExecuting
        Record(command)
        interceptionContext.Result = Nothing
    End Sub
    Public Sub NonQueryExecuted(command As DbCommand, interceptionContext As DbCommandInterceptionContext(Of Integer)) Implements IDbCommandInterceptor.NonQueryExecuted
    End Sub
    Public Sub ReaderExecuted(command As DbCommand, interceptionContext As DbCommandInterceptionContext(Of DbDataReader)) Implements IDbCommandInterceptor.ReaderExecuted
    End Sub
    Public Sub ScalarExecuted(command As DbCommand, interceptionContext As DbCommandInterceptionContext(Of Object)) Implements IDbCommandInterceptor.ScalarExecuted
    End Sub

    ' A connection counts as open from its Open to its Close; the change is announced as the
    ' connection itself would (Entity Framework follows it through StateChange).
    Private ReadOnly OpenConnections As New HashSet(Of DbConnection)
    Private Sub ChangeState(Connection As DbConnection, Opened As Boolean)
        SyncLock OpenConnections
            If Opened Then OpenConnections.Add(Connection) Else OpenConnections.Remove(Connection)
        End SyncLock
        Dim Args = If(Opened, New Data.StateChangeEventArgs(ConnectionState.Closed, ConnectionState.Open), New Data.StateChangeEventArgs(ConnectionState.Open, ConnectionState.Closed))
        GetType(DbConnection).GetMethod("OnStateChange", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Connection, {Args})
    End Sub
    Public Sub Opening(connection As DbConnection, interceptionContext As DbConnectionInterceptionContext) Implements IDbConnectionInterceptor.Opening
        interceptionContext.SuppressExecution()
        ChangeState(connection, True)
    End Sub
    Public Sub Closing(connection As DbConnection, interceptionContext As DbConnectionInterceptionContext) Implements IDbConnectionInterceptor.Closing
        interceptionContext.SuppressExecution()
        ChangeState(connection, False)
    End Sub
    Public Sub StateGetting(connection As DbConnection, interceptionContext As DbConnectionInterceptionContext(Of ConnectionState)) Implements IDbConnectionInterceptor.StateGetting
        SyncLock OpenConnections
            interceptionContext.Result = If(OpenConnections.Contains(connection), ConnectionState.Open, ConnectionState.Closed)
        End SyncLock
    End Sub
    Public Sub BeginningTransaction(connection As DbConnection, interceptionContext As BeginTransactionInterceptionContext) Implements IDbConnectionInterceptor.BeginningTransaction
        ' A SqlTransaction that no server holds, live (an inner transaction on an inner connection)
        ' so it names its connection; commit, rollback and dispose are suppressed below.
        Dim SqlAssembly = GetType(SqlClient.SqlTransaction).Assembly
        Dim Inner = FormatterServices.GetUninitializedObject(SqlAssembly.GetType("System.Data.SqlClient.SqlInternalTransaction"))
        SetField(Inner, "_innerConnection", FormatterServices.GetUninitializedObject(SqlAssembly.GetType("System.Data.SqlClient.SqlInternalConnectionTds")))
        SetField(Inner, "_transactionState", 1)
        Dim Transaction = CType(FormatterServices.GetUninitializedObject(GetType(SqlClient.SqlTransaction)), DbTransaction)
        SetField(Transaction, "_internalTransaction", Inner)
        SetField(Transaction, "_connection", connection)
        SyncLock Transactions
            Transactions(Transaction) = connection
        End SyncLock
        interceptionContext.Result = Transaction
    End Sub
    Private Shared Sub SetField(Target As Object, Name As String, Value As Object)
        Dim Field = Target.GetType.GetField(Name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Field.SetValue(Target, If(Field.FieldType.IsEnum, [Enum].ToObject(Field.FieldType, Value), Value))
    End Sub
    Public Sub Committing(transaction As DbTransaction, interceptionContext As DbTransactionInterceptionContext) Implements IDbTransactionInterceptor.Committing
        interceptionContext.SuppressExecution()
    End Sub
    Public Sub RollingBack(transaction As DbTransaction, interceptionContext As DbTransactionInterceptionContext) Implements IDbTransactionInterceptor.RollingBack
        interceptionContext.SuppressExecution()
    End Sub
    Public Sub Disposing(transaction As DbTransaction, interceptionContext As DbTransactionInterceptionContext) Implements IDbTransactionInterceptor.Disposing
        interceptionContext.SuppressExecution()
    End Sub
    Public Sub ConnectionGetting(transaction As DbTransaction, interceptionContext As DbTransactionInterceptionContext(Of DbConnection)) Implements IDbTransactionInterceptor.ConnectionGetting
        SyncLock Transactions
            interceptionContext.Result = Transactions(transaction)
        End SyncLock
    End Sub
    Public Sub IsolationLevelGetting(transaction As DbTransaction, interceptionContext As DbTransactionInterceptionContext(Of IsolationLevel)) Implements IDbTransactionInterceptor.IsolationLevelGetting
        interceptionContext.Result = IsolationLevel.ReadCommitted
    End Sub

    Public Sub BeganTransaction(connection As DbConnection, interceptionContext As BeginTransactionInterceptionContext) Implements IDbConnectionInterceptor.BeganTransaction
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
    Public Sub StateGot(connection As DbConnection, interceptionContext As DbConnectionInterceptionContext(Of ConnectionState)) Implements IDbConnectionInterceptor.StateGot
    End Sub
    Public Sub Committed(transaction As DbTransaction, interceptionContext As DbTransactionInterceptionContext) Implements IDbTransactionInterceptor.Committed
    End Sub
    Public Sub ConnectionGot(transaction As DbTransaction, interceptionContext As DbTransactionInterceptionContext(Of DbConnection)) Implements IDbTransactionInterceptor.ConnectionGot
    End Sub
    Public Sub Disposed(transaction As DbTransaction, interceptionContext As DbTransactionInterceptionContext) Implements IDbTransactionInterceptor.Disposed
    End Sub
    Public Sub IsolationLevelGot(transaction As DbTransaction, interceptionContext As DbTransactionInterceptionContext(Of IsolationLevel)) Implements IDbTransactionInterceptor.IsolationLevelGot
    End Sub
    Public Sub RolledBack(transaction As DbTransaction, interceptionContext As DbTransactionInterceptionContext) Implements IDbTransactionInterceptor.RolledBack
    End Sub
End Class
