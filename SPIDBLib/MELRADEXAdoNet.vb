Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports LandaRia

''' <summary>
''' ADO.NET helper around one database, either SQL Server (SqlClient) or a Jet .mdb file (OleDb).
''' SaveConnectionInfo names the database, OpenDatabase opens it, and the command, fill and adapter
''' helpers open it when needed. LockAdoNet serialises the users of one instance; it is a Mutex, so
''' the owning thread may take it again.
''' </summary>
Public Class MELRADEXAdoNet
    Implements IDisposable

    Private Const JetProvider As String = "Microsoft.Jet.OLEDB.4.0"
    Private ReadOnly m_cSPI As MELRADEXBase

    Public ReadOnly Property LockAdoNet As New Threading.Mutex()
    ''' <summary>Full path and file name of a Jet database.</summary>
    Public Property JetPath As String = ""
    Public Property SQLServerName As String = ""
    Public Property SQLDBName As String = ""
    Public Property SQLFailoverPartner As String = ""
    ''' <summary>SQL account and password as translated with SPICrypto key slots 1 and 2; empty for Windows authentication.</summary>
    Public Property Register1 As String = ""
    Public Property Register2 As String = ""
    Public ReadOnly Property SQLDBConnection As SqlConnection
    Public ReadOnly Property OleDBConnection As OleDbConnection

    Public Sub New(ByVal clsMELRADEX As MELRADEXBase)
        m_cSPI = clsMELRADEX
    End Sub

    ''' <summary>
    ''' A Jet database is one named by JetPath with no SQL database name; anything else is SQL Server.
    ''' </summary>
    Public ReadOnly Property IsJet As Boolean
        Get
            Return Len(JetPath) > 0 AndAlso Len(SQLDBName) = 0
        End Get
    End Property

    Public ReadOnly Property IsSqlServer As Boolean
        Get
            Return Not IsJet
        End Get
    End Property

    ''' <summary>File name of the Jet database, or the SQL database name.</summary>
    Public ReadOnly Property DatabaseName As String
        Get
            If IsJet Then Return IO.Path.GetFileName(JetPath)
            Return SQLDBName
        End Get
    End Property

    ''' <summary>
    ''' Longest text a column takes: 255 characters for Jet, 4000 for SQL Server (nvarchar), 450 for a
    ''' SQL Server index key (900 bytes).
    ''' </summary>
    Public Function MaxTextLengthNum(Optional ByVal AsIndex As Boolean = False) As Integer
        If IsJet Then Return 255
        If AsIndex Then Return 450
        Return 4000
    End Function

    ''' <summary>
    ''' Stores where the database is. The connection already open is closed, so the next use opens the
    ''' new database. ConnectionString, when given, is used for SQL Server as it stands.
    ''' </summary>
    Public Sub SaveConnectionInfo(ByVal ConnectionString As String, ByVal FailoverPartner As String, ByVal DBJetPath As String,
                                  Optional ByVal ServerName As String = "", Optional ByVal DBName As String = "")
        CloseDB(True)
        m_ConnectionString = ConnectionString
        SQLFailoverPartner = FailoverPartner
        JetPath = DBJetPath
        SQLServerName = ServerName
        SQLDBName = DBName
    End Sub
    Private m_ConnectionString As String = ""

    Private Function BuildConnectionString() As String
        If IsJet Then
            Return New OleDbConnectionStringBuilder() With {.Provider = JetProvider, .DataSource = JetPath}.ConnectionString
        End If
        If Len(m_ConnectionString) > 0 Then Return m_ConnectionString
        Dim csb As New SqlConnectionStringBuilder() With {.DataSource = SQLServerName, .InitialCatalog = SQLDBName}
        If Len(SQLFailoverPartner) > 0 Then csb.FailoverPartner = SQLFailoverPartner
        If Len(Register1) > 0 Then
            csb.UserID = SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(Register1, 1)
            csb.Password = SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(Register2, 2)
        Else
            csb.IntegratedSecurity = True
        End If
        Return csb.ConnectionString
    End Function

    ''' <summary>
    ''' Opens the database named by SaveConnectionInfo. DBName, when given, replaces the Jet path or
    ''' the SQL database name. Exclusive opens a Jet file in exclusive share mode. With UseOpenConnection
    ''' an open connection is kept as it is; otherwise it is closed and opened again.
    ''' </summary>
    Public Sub OpenDatabase(Optional ByVal DBName As String = "", Optional ByVal Exclusive As Boolean = False, Optional ByVal UseOpenConnection As Boolean = True)
        Dim lMethEnter As Integer = m_cSPI.MELRADEXEnter("MELRADEXAdoNet.OpenDatabase", MELRADEXBase.EnterExitTraceLevels.enhance)
        Try
            LockAdoNet.WaitOne()
            If Len(DBName) > 0 Then
                If IsJet Then JetPath = DBName Else SQLDBName = DBName
            End If
            Dim Conn As DbConnection = If(IsJet, CType(_OleDBConnection, DbConnection), _SQLDBConnection)
            If UseOpenConnection AndAlso Conn IsNot Nothing AndAlso Conn.State = ConnectionState.Open Then Exit Try
            CloseDB(True)
            Dim ConnString As String = BuildConnectionString()
            If IsJet Then
                If Exclusive Then ConnString &= ";Mode=Share Exclusive"
                _OleDBConnection = New OleDbConnection(ConnString)
                _OleDBConnection.Open()
            Else
                _SQLDBConnection = New SqlConnection(ConnString)
                _SQLDBConnection.Open()
            End If
        Finally
            LockAdoNet.ReleaseMutex()
            m_cSPI.MELRADEXExit(lMethEnter)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the connections. ReleaseConnections also disposes them, so the next OpenDatabase makes new ones.
    ''' </summary>
    Public Sub CloseDB(Optional ByVal ReleaseConnections As Boolean = True)
        If _SQLDBConnection IsNot Nothing Then
            _SQLDBConnection.Close()
            If ReleaseConnections Then
                _SQLDBConnection.Dispose()
                _SQLDBConnection = Nothing
            End If
        End If
        If _OleDBConnection IsNot Nothing Then
            _OleDBConnection.Close()
            If ReleaseConnections Then
                _OleDBConnection.Dispose()
                _OleDBConnection = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Turns the neutral markers of the given SQL into the dialect of the open database: "&lt;DELETE *&gt;"
    ''' is "DELETE" for SQL Server and "DELETE *" for Jet.
    ''' </summary>
    Public Function FormatSQLCommands(ByVal SQL As String) As String
        Return SQL.Replace("<DELETE *>", If(IsJet, "DELETE *", "DELETE"))
    End Function

    Private Function NewCommand(ByVal SQL As String, ByVal CmdType As CommandType, ByVal Timeout As Integer,
                                ByVal ParmValues() As Object, ByVal ParmNames() As String) As DbCommand
        OpenDatabase()
        Dim Cmd As DbCommand = If(IsJet, CType(New OleDbCommand(SQL, _OleDBConnection), DbCommand), New SqlCommand(SQL, _SQLDBConnection))
        Cmd.CommandType = CmdType
        Cmd.CommandTimeout = Timeout
        If ParmValues IsNot Nothing Then
            ' OleDb binds by position; the names serve SqlClient.
            For i As Integer = 0 To ParmValues.Length - 1
                Dim Parm As DbParameter = Cmd.CreateParameter()
                If ParmNames IsNot Nothing AndAlso i < ParmNames.Length Then Parm.ParameterName = ParmNames(i)
                Parm.Value = If(ParmValues(i), DBNull.Value)
                Cmd.Parameters.Add(Parm)
            Next
        End If
        Return Cmd
    End Function

    ''' <summary>
    ''' Runs a command with its parameter values (bound in order to ParmNames). With Scalar, the first
    ''' column of the first row goes to ScalarResult (Nothing when no row is returned, DBNull for a NULL)
    ''' and the call returns 0; otherwise the call returns the number of rows affected.
    ''' </summary>
    Public Function ExecuteCmd(ByVal SQL As String, ByVal CmdType As CommandType, ByVal Timeout As Integer,
                               ByVal ParmValues() As Object, ByVal ParmNames() As String,
                               ByRef ScalarResult As Object, ByVal Scalar As Boolean) As Integer
        Try
            LockAdoNet.WaitOne()
            Using Cmd As DbCommand = NewCommand(SQL, CmdType, Timeout, ParmValues, ParmNames)
                If Scalar Then
                    ScalarResult = Cmd.ExecuteScalar()
                    Return 0
                End If
                Return Cmd.ExecuteNonQuery()
            End Using
        Finally
            LockAdoNet.ReleaseMutex()
        End Try
    End Function

    ''' <summary>
    ''' Loads the rows of a query into dt (emptied first unless Append), at most MaxRecords when that is
    ''' above 0, and returns the rows loaded. Constraints of ds, when given, are off while it loads. With
    ''' KeepAdapter the adapter that read the rows is handed back in daSQL or daOle for a later update;
    ''' otherwise it is disposed.
    ''' </summary>
    Public Function FillDataTable(ByVal SQL As String, ByVal ds As DataSet, ByVal CmdType As CommandType, ByVal Timeout As Integer,
                                  ByVal ParmValues() As Object, ByVal ParmNames() As String, ByVal Append As Boolean,
                                  ByVal dt As DataTable, ByVal MaxRecords As Integer,
                                  ByRef daSQL As SqlDataAdapter, ByRef daOle As OleDbDataAdapter, ByVal KeepAdapter As Boolean) As Integer
        Dim da As DbDataAdapter = Nothing
        Try
            LockAdoNet.WaitOne()
            Dim Cmd As DbCommand = NewCommand(SQL, CmdType, Timeout, ParmValues, ParmNames)
            If IsJet Then
                da = New OleDbDataAdapter(CType(Cmd, OleDbCommand))
            Else
                da = New SqlDataAdapter(CType(Cmd, SqlCommand))
            End If
            If Not Append Then dt.Clear()
            Return FillTable(da, dt, ds, MaxRecords)
        Finally
            If KeepAdapter AndAlso da IsNot Nothing Then
                If IsJet Then daOle = CType(da, OleDbDataAdapter) Else daSQL = CType(da, SqlDataAdapter)
            ElseIf da IsNot Nothing Then
                da.SelectCommand.Dispose()
                da.Dispose()
            End If
            LockAdoNet.ReleaseMutex()
        End Try
    End Function

    Private Shared Function FillTable(ByVal da As DbDataAdapter, ByVal dt As DataTable, ByVal ds As DataSet, ByVal MaxRecords As Integer) As Integer
        Dim Enforce As Boolean = ds IsNot Nothing AndAlso ds.EnforceConstraints
        If Enforce Then ds.EnforceConstraints = False
        Try
            If MaxRecords > 0 Then Return da.Fill(0, MaxRecords, dt)
            Return da.Fill(dt)
        Finally
            If Enforce Then ds.EnforceConstraints = True
        End Try
    End Function

    ''' <summary>
    ''' Makes a new adapter (a former one is disposed) of the open database type for the table,
    ''' selecting SelectStmt or all rows of the table named by Tbl.TableName. BuildCmds joins a command
    ''' builder that makes its insert, update and delete commands from the select; LoadSchema loads the
    ''' database's columns and keys into Tbl.
    ''' </summary>
    Public Sub DataAdapterInit(ByVal Tbl As DataTable, ByVal BuildCmds As Boolean,
                               ByRef daSQL As SqlDataAdapter, ByRef daOle As OleDbDataAdapter,
                               Optional ByVal LoadSchema As Boolean = False, Optional ByVal SelectStmt As String = "")
        Try
            LockAdoNet.WaitOne()
            OpenDatabase()
            If Len(SelectStmt) = 0 Then SelectStmt = "SELECT * FROM [" & Tbl.TableName & "]"
            Dim da As DbDataAdapter
            Dim cb As DbCommandBuilder = Nothing
            If IsJet Then
                If daOle IsNot Nothing Then daOle.Dispose()
                daOle = New OleDbDataAdapter(New OleDbCommand(SelectStmt, _OleDBConnection))
                If BuildCmds Then cb = New OleDbCommandBuilder(daOle)
                da = daOle
            Else
                If daSQL IsNot Nothing Then daSQL.Dispose()
                daSQL = New SqlDataAdapter(New SqlCommand(SelectStmt, _SQLDBConnection))
                If BuildCmds Then cb = New SqlCommandBuilder(daSQL)
                da = daSQL
            End If
            If cb IsNot Nothing Then
                ' The builder stays joined to the adapter and makes the commands from the select at
                ' the first update, so a table without a key still loads.
                cb.QuotePrefix = "["
                cb.QuoteSuffix = "]"
            End If
            If LoadSchema Then da.FillSchema(Tbl, SchemaType.Mapped)
        Finally
            LockAdoNet.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Loads Tbl through its adapter (emptied first unless Append); RecordsLoaded gets the rows loaded.
    ''' </summary>
    Public Sub DataAdapterFill(ByVal Tbl As DataTable, ByVal ds As DataSet, ByVal daSQL As SqlDataAdapter, ByVal daOle As OleDbDataAdapter,
                               Optional ByVal Append As Boolean = False, Optional ByRef RecordsLoaded As Integer = 0)
        Try
            LockAdoNet.WaitOne()
            OpenDatabase()
            If Not Append Then Tbl.Clear()
            RecordsLoaded = FillTable(AdapterOf(Tbl, daSQL, daOle), Tbl, ds, 0)
        Finally
            LockAdoNet.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Writes the changed rows of Tbl to the database and returns the rows affected.
    ''' </summary>
    Public Function DataAdapterUpdate(ByVal Tbl As DataTable, ByVal daSQL As SqlDataAdapter, ByVal daOle As OleDbDataAdapter) As Integer
        Try
            LockAdoNet.WaitOne()
            OpenDatabase()
            Return AdapterOf(Tbl, daSQL, daOle).Update(Tbl)
        Finally
            LockAdoNet.ReleaseMutex()
        End Try
    End Function

    Private Function AdapterOf(ByVal Tbl As DataTable, ByVal daSQL As SqlDataAdapter, ByVal daOle As OleDbDataAdapter) As DbDataAdapter
        Dim da As DbDataAdapter = If(IsJet, CType(daOle, DbDataAdapter), daSQL)
        If da Is Nothing Then Throw New InvalidOperationException("No data adapter for table " & Tbl.TableName & "; DataAdapterInit first.")
        ' The adapter keeps the connection it was made with; it follows a reopened database.
        If IsJet Then
            daOle.SelectCommand.Connection = _OleDBConnection
            For Each Cmd As OleDbCommand In {daOle.InsertCommand, daOle.UpdateCommand, daOle.DeleteCommand}
                If Cmd IsNot Nothing Then Cmd.Connection = _OleDBConnection
            Next
        Else
            daSQL.SelectCommand.Connection = _SQLDBConnection
            For Each Cmd As SqlCommand In {daSQL.InsertCommand, daSQL.UpdateCommand, daSQL.DeleteCommand}
                If Cmd IsNot Nothing Then Cmd.Connection = _SQLDBConnection
            Next
        End If
        Return da
    End Function

    ''' <summary>
    ''' Copies the value of each column of Table from SourceRow (a row of Table) into DestRow, a row of
    ''' Table or of a table of the same shape in another data set, by column name. Computed (expression)
    ''' columns take no value and are left out.
    ''' </summary>
    Public Shared Sub CopyDataRow(ByVal Table As DataTable, ByVal SourceRow As DataRow, ByVal DestRow As DataRow)
        For Each Col As DataColumn In Table.Columns
            If Len(Col.Expression) = 0 Then DestRow(Col.ColumnName) = SourceRow(Col)
        Next
    End Sub

    ''' <summary>
    ''' Next number after WithCheckDigit (a number whose last digit is its mod 11 check digit) that has a
    ''' valid check digit, check digit appended. For example 1236 (base 123) gives 1244 (base 124).
    ''' </summary>
    Public Function CheckDigitMod11Next(ByVal WithCheckDigit As Integer) As Integer
        Dim NextNum As Integer = WithCheckDigit \ 10
        Dim Result As Integer
        Do
            NextNum += 1
            Result = CheckDigitMod11(NextNum)
        Loop While Result <= 0
        Return Result
    End Function

    ''' <summary>
    ''' Digits weighted from the right by 2 to 9 (then 2 again); the check digit is 11 minus the sum mod
    ''' 11. A base whose check digit would be 10 or 11 has none and gives 0.
    ''' </summary>
    Private Shared Function CheckDigitMod11(ByVal WithoutCheckDigit As Integer) As Integer
        Dim Temp As Integer = WithoutCheckDigit
        Dim Multiple As Integer = 2, Product As Integer = 0
        Do Until Temp = 0
            Product += (Temp Mod 10) * Multiple
            Multiple += 1
            If Multiple > 9 Then Multiple = 2
            Temp \= 10
        Loop
        Dim Remainder As Integer = 11 - (Product Mod 11)
        If Remainder > 9 Then Return 0
        Return WithoutCheckDigit * 10 + Remainder
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        CloseDB(True)
        LockAdoNet.Dispose()
        GC.SuppressFinalize(Me)
    End Sub
End Class
