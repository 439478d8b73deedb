''' <summary>
''' Typed data set of the databases a program has opened (one DBConfig row per database), kept
''' as XML in SureSyncDBConfig.xml / SureSyncSchedulerDBConfig.xml.
''' </summary>
<Serializable>
Partial Public Class SureSyncDBConfig
    Inherits DataSet

    Private _DBConfig As DBConfigDataTable

    Public Sub New()
        MyBase.New("SureSyncDBConfig")
        Me.Namespace = "http://tempuri.org/SureSyncDBConfig.xsd"
        _DBConfig = New DBConfigDataTable
        Tables.Add(_DBConfig)
    End Sub

    Public ReadOnly Property DBConfig As DBConfigDataTable
        Get
            Return _DBConfig
        End Get
    End Property

    Public Overrides Function Clone() As DataSet
        Return New SureSyncDBConfig
    End Function

    Public Class DBConfigDataTable
        Inherits TypedTableBase(Of DBConfigRow)

        Public Sub New()
            MyBase.New()
            TableName = "DBConfig"
            Dim IdColumn = Columns.Add("DBConfigId", GetType(Guid))
            IdColumn.AllowDBNull = False
            Columns.Add("SQLInstanceName", GetType(String))
            Columns.Add("FailoverPartner", GetType(String))
            Columns.Add("DatabaseName", GetType(String))
            Columns.Add("Register1", GetType(String))
            Columns.Add("Register2", GetType(String))
            Columns.Add("CertFindType", GetType(Integer))
            Columns.Add("CertMatchValue", GetType(String))
            Columns.Add("LastAccess", GetType(Date))
            Columns.Add("Flags", GetType(Integer))
            PrimaryKey = New DataColumn() {IdColumn}
        End Sub

        Default Public ReadOnly Property Item(Index As Integer) As DBConfigRow
            Get
                Return CType(Rows(Index), DBConfigRow)
            End Get
        End Property

        Public Function NewDBConfigRow() As DBConfigRow
            Return CType(NewRow(), DBConfigRow)
        End Function

        Public Sub AddDBConfigRow(Row As DBConfigRow)
            Rows.Add(Row)
        End Sub

        Protected Overrides Function NewRowFromBuilder(Builder As DataRowBuilder) As DataRow
            Return New DBConfigRow(Builder)
        End Function

        Protected Overrides Function GetRowType() As Type
            Return GetType(DBConfigRow)
        End Function

        Protected Overrides Function CreateInstance() As DataTable
            Return New DBConfigDataTable
        End Function
    End Class

    ''' <summary>
    ''' A text column that holds no value reads as Nothing; the other columns throw
    ''' StrongTypingException then (test them with the Is...Null functions).
    ''' </summary>
    Public Class DBConfigRow
        Inherits DataRow

        Friend Sub New(Builder As DataRowBuilder)
            MyBase.New(Builder)
        End Sub

        Private Function Typed(Of T)(ColumnName As String) As T
            Dim Value = Me(ColumnName)
            If IsDBNull(Value) Then Throw New StrongTypingException($"The value for column '{ColumnName}' in table 'DBConfig' is DBNull.", Nothing)
            Return CType(Value, T)
        End Function

        Private Function Text(ColumnName As String) As String
            Dim Value = Me(ColumnName)
            Return If(IsDBNull(Value), Nothing, CStr(Value))
        End Function

        Public Property DBConfigId As Guid
            Get
                Return Typed(Of Guid)("DBConfigId")
            End Get
            Set(value As Guid)
                Me("DBConfigId") = value
            End Set
        End Property
        Public Property SQLInstanceName As String
            Get
                Return Text("SQLInstanceName")
            End Get
            Set(value As String)
                Me("SQLInstanceName") = value
            End Set
        End Property
        Public Property FailoverPartner As String
            Get
                Return Text("FailoverPartner")
            End Get
            Set(value As String)
                Me("FailoverPartner") = value
            End Set
        End Property
        Public Property DatabaseName As String
            Get
                Return Text("DatabaseName")
            End Get
            Set(value As String)
                Me("DatabaseName") = value
            End Set
        End Property
        Public Property Register1 As String
            Get
                Return Text("Register1")
            End Get
            Set(value As String)
                Me("Register1") = value
            End Set
        End Property
        Public Property Register2 As String
            Get
                Return Text("Register2")
            End Get
            Set(value As String)
                Me("Register2") = value
            End Set
        End Property
        Public Property CertFindType As Integer
            Get
                Return Typed(Of Integer)("CertFindType")
            End Get
            Set(value As Integer)
                Me("CertFindType") = value
            End Set
        End Property
        Public Property CertMatchValue As String
            Get
                Return Text("CertMatchValue")
            End Get
            Set(value As String)
                Me("CertMatchValue") = value
            End Set
        End Property
        Public Property LastAccess As Date
            Get
                Return Typed(Of Date)("LastAccess")
            End Get
            Set(value As Date)
                Me("LastAccess") = value
            End Set
        End Property
        Public Property Flags As Integer
            Get
                Return Typed(Of Integer)("Flags")
            End Get
            Set(value As Integer)
                Me("Flags") = value
            End Set
        End Property

        Public Function IsCertFindTypeNull() As Boolean
            Return IsNull("CertFindType")
        End Function
        Public Function IsCertMatchValueNull() As Boolean
            Return IsNull("CertMatchValue")
        End Function
        Public Function IsFlagsNull() As Boolean
            Return IsNull("Flags")
        End Function
        Public Function IsLastAccessNull() As Boolean
            Return IsNull("LastAccess")
        End Function
    End Class
End Class
