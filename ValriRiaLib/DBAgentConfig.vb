''' <summary>
''' The local configuration database: the source databases it came from, the agent services
''' (one row per computer), their listen connections and the connections between agents. Kept in
''' an XML file by ValriRia and exchanged between machines as XML.
''' A typed data set written by hand: tables, columns and typed rows as the callers use them.
''' </summary>
<Serializable()>
Public Class DBAgentConfig
    Inherits DataSet

    Public Const DBNamespace As String = "http://tempuri.org/DBAgentConfig.xsd"

    Private m_SourceDatabases As SourceDatabasesDataTable
    Private m_ServiceConfigs As ServiceConfigsDataTable
    Private m_AgentConfigs As AgentConfigsDataTable
    Private m_AgentConnections As AgentConnectionsDataTable

    Public Sub New()
        MyBase.New("DBAgentConfig")
        Me.Namespace = DBNamespace
        m_SourceDatabases = New SourceDatabasesDataTable
        m_ServiceConfigs = New ServiceConfigsDataTable
        m_AgentConfigs = New AgentConfigsDataTable
        m_AgentConnections = New AgentConnectionsDataTable
        Tables.Add(m_SourceDatabases)
        Tables.Add(m_ServiceConfigs)
        Tables.Add(m_AgentConfigs)
        Tables.Add(m_AgentConnections)
        ' An agent's listen connections go with its service; connections between agents only
        ' point at services (no constraint: a configuration may be read before its services).
        Dim fk As New ForeignKeyConstraint("FK_ServiceConfigs_AgentConfigs", m_ServiceConfigs.Columns("ServiceConfigId"), m_AgentConfigs.Columns("ServiceConfigId"))
        fk.DeleteRule = Rule.Cascade
        fk.UpdateRule = Rule.Cascade
        m_AgentConfigs.Constraints.Add(fk)
        Relations.Add("ServiceConfigs_AgentConfigs", m_ServiceConfigs.Columns("ServiceConfigId"), m_AgentConfigs.Columns("ServiceConfigId"), False)
        Relations.Add("ServiceConfigs_AgentConnections", m_ServiceConfigs.Columns("ServiceConfigId"), m_AgentConnections.Columns("SourceServiceConfigId"), False)
    End Sub

    Public ReadOnly Property SourceDatabases As SourceDatabasesDataTable
        Get
            Return m_SourceDatabases
        End Get
    End Property

    Public ReadOnly Property ServiceConfigs As ServiceConfigsDataTable
        Get
            Return m_ServiceConfigs
        End Get
    End Property

    Public ReadOnly Property AgentConfigs As AgentConfigsDataTable
        Get
            Return m_AgentConfigs
        End Get
    End Property

    Public ReadOnly Property AgentConnections As AgentConnectionsDataTable
        Get
            Return m_AgentConnections
        End Get
    End Property

    Public Overrides Function Clone() As DataSet
        Dim cln As New DBAgentConfig
        cln.EnforceConstraints = EnforceConstraints
        Return cln
    End Function

#Region "Table base"
    ''' <summary>A table of typed rows; each table names its columns and its key.</summary>
    <Serializable()>
    Public MustInherit Class ConfigDataTable(Of TRow As DataRow)
        Inherits TypedTableBase(Of TRow)

        Protected Sub New(TableName As String)
            MyBase.New()
            Me.TableName = TableName
            Me.Namespace = DBNamespace
        End Sub

        Protected Function AddColumn(Name As String, ColType As Type, Optional DefaultValue As Object = Nothing) As DataColumn
            Dim col As New DataColumn(Name, ColType)
            If DefaultValue IsNot Nothing Then col.DefaultValue = DefaultValue
            Columns.Add(col)
            Return col
        End Function

        Protected Sub SetKey(Name As String)
            Dim col = Columns(Name)
            col.AllowDBNull = False
            PrimaryKey = New DataColumn() {col}
        End Sub

        Protected Overrides Function GetRowType() As Type
            Return GetType(TRow)
        End Function

        Default Public Overloads ReadOnly Property Item(index As Integer) As TRow
            Get
                Return CType(Rows(index), TRow)
            End Get
        End Property

        Protected Function NewTypedRow() As TRow
            Return CType(NewRow(), TRow)
        End Function

        Protected Sub AddTypedRow(row As TRow)
            Rows.Add(row)
        End Sub

        Protected Function FindTyped(Key As Object) As TRow
            Return CType(Rows.Find(Key), TRow)
        End Function
    End Class

    ''' <summary>Row base: typed reads that fail on a null like a generated typed data set.</summary>
    Public MustInherit Class ConfigDataRow
        Inherits DataRow

        Protected Sub New(rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Protected Function GetValue(Of T)(Name As String) As T
            Dim v = Me(Name)
            If IsDBNull(v) Then
                Throw New StrongTypingException(String.Format("The value for column '{0}' in table '{1}' is DBNull.", Name, Table.TableName))
            End If
            Return CType(v, T)
        End Function

        Protected Function GetText(Name As String) As String
            Dim v = Me(Name)
            If IsDBNull(v) Then Return ""
            Return CStr(v)
        End Function
    End Class
#End Region

#Region "SourceDatabases"
    <Serializable()>
    Public Class SourceDatabasesDataTable
        Inherits ConfigDataTable(Of SourceDatabasesRow)

        Public Sub New()
            MyBase.New("SourceDatabases")
            AddColumn("DBGUID", GetType(Guid))
            AddColumn("AlterDate", GetType(Date))
            AddColumn("DBDateZero", GetType(Date))
            AddColumn("Description", GetType(String), "")
            AddColumn("Flags", GetType(Integer), 0)
            AddColumn("SchemaVersion", GetType(Integer), 0)
            SetKey("DBGUID")
        End Sub

        Protected Overrides Function NewRowFromBuilder(builder As DataRowBuilder) As DataRow
            Return New SourceDatabasesRow(builder)
        End Function

        Protected Overrides Function CreateInstance() As DataTable
            Return New SourceDatabasesDataTable
        End Function

        Public Function NewSourceDatabasesRow() As SourceDatabasesRow
            Return NewTypedRow()
        End Function

        Public Sub AddSourceDatabasesRow(row As SourceDatabasesRow)
            AddTypedRow(row)
        End Sub

        Public Function FindByDBGUID(DBGUID As Guid) As SourceDatabasesRow
            Return FindTyped(DBGUID)
        End Function
    End Class

    Public Class SourceDatabasesRow
        Inherits ConfigDataRow

        Friend Sub New(rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public Property DBGUID As Guid
            Get
                Return GetValue(Of Guid)("DBGUID")
            End Get
            Set(value As Guid)
                Me("DBGUID") = value
            End Set
        End Property
        Public Property AlterDate As Date
            Get
                Return GetValue(Of Date)("AlterDate")
            End Get
            Set(value As Date)
                Me("AlterDate") = value
            End Set
        End Property
        Public Property DBDateZero As Date
            Get
                Return GetValue(Of Date)("DBDateZero")
            End Get
            Set(value As Date)
                Me("DBDateZero") = value
            End Set
        End Property
        Public Property Description As String
            Get
                Return GetText("Description")
            End Get
            Set(value As String)
                Me("Description") = value
            End Set
        End Property
        Public Property Flags As Integer
            Get
                Return GetValue(Of Integer)("Flags")
            End Get
            Set(value As Integer)
                Me("Flags") = value
            End Set
        End Property
        Public Property SchemaVersion As Integer
            Get
                Return GetValue(Of Integer)("SchemaVersion")
            End Get
            Set(value As Integer)
                Me("SchemaVersion") = value
            End Set
        End Property
    End Class
#End Region

#Region "ServiceConfigs"
    <Serializable()>
    Public Class ServiceConfigsDataTable
        Inherits ConfigDataTable(Of ServiceConfigsRow)

        Public Sub New()
            MyBase.New("ServiceConfigs")
            AddColumn("ServiceConfigId", GetType(Guid))
            AddColumn("DBGUID", GetType(Guid))
            AddColumn("ServerId", GetType(Integer), 0)
            AddColumn("ComputerName", GetType(String), "")
            AddColumn("Flags", GetType(Integer), 0)
            AddColumn("AgentOptions", GetType(Integer), 0)
            AddColumn("AlterDate", GetType(Date))
            AddColumn("AlterUser", GetType(String), "")
            AddColumn("CertFindType", GetType(Integer), 0)
            AddColumn("CertMatchValue", GetType(String), "")
            AddColumn("MaxDiskBusy", GetType(Single))
            AddColumn("MaxFileCopies", GetType(Short))
            AddColumn("SendIPAddress", GetType(String), "")
            AddColumn("SID", GetType(String), "")
            AddColumn("SystemLimitBytesPerMS", GetType(Single))
            AddColumn("SystemLimitPercentOfNet", GetType(Single))
            AddColumn("TimeoutSeconds", GetType(Short))
            AddColumn("TracePath", GetType(String), "")
            AddColumn("VersionMajor", GetType(Integer), 0)
            AddColumn("VersionMinor", GetType(Integer), 0)
            SetKey("ServiceConfigId")
        End Sub

        Protected Overrides Function NewRowFromBuilder(builder As DataRowBuilder) As DataRow
            Return New ServiceConfigsRow(builder)
        End Function

        Protected Overrides Function CreateInstance() As DataTable
            Return New ServiceConfigsDataTable
        End Function

        Public Function NewServiceConfigsRow() As ServiceConfigsRow
            Return NewTypedRow()
        End Function

        Public Sub AddServiceConfigsRow(row As ServiceConfigsRow)
            AddTypedRow(row)
        End Sub

        Public Function FindByServiceConfigId(ServiceConfigId As Guid) As ServiceConfigsRow
            Return FindTyped(ServiceConfigId)
        End Function
    End Class

    Public Class ServiceConfigsRow
        Inherits ConfigDataRow

        Friend Sub New(rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public Function GetAgentConfigsRows() As AgentConfigsRow()
            Return GetChildRows("ServiceConfigs_AgentConfigs").Cast(Of AgentConfigsRow).ToArray
        End Function

        Public Property ServiceConfigId As Guid
            Get
                Return GetValue(Of Guid)("ServiceConfigId")
            End Get
            Set(value As Guid)
                Me("ServiceConfigId") = value
            End Set
        End Property
        Public Property DBGUID As Guid
            Get
                Return GetValue(Of Guid)("DBGUID")
            End Get
            Set(value As Guid)
                Me("DBGUID") = value
            End Set
        End Property
        Public Property ServerId As Integer
            Get
                Return GetValue(Of Integer)("ServerId")
            End Get
            Set(value As Integer)
                Me("ServerId") = value
            End Set
        End Property
        Public Property ComputerName As String
            Get
                Return GetText("ComputerName")
            End Get
            Set(value As String)
                Me("ComputerName") = value
            End Set
        End Property
        Public Property Flags As Integer
            Get
                Return GetValue(Of Integer)("Flags")
            End Get
            Set(value As Integer)
                Me("Flags") = value
            End Set
        End Property
        Public Function IsFlagsNull() As Boolean
            Return IsNull("Flags")
        End Function
        Public Property AgentOptions As Integer
            Get
                Return GetValue(Of Integer)("AgentOptions")
            End Get
            Set(value As Integer)
                Me("AgentOptions") = value
            End Set
        End Property
        Public Property AlterDate As Date
            Get
                Return GetValue(Of Date)("AlterDate")
            End Get
            Set(value As Date)
                Me("AlterDate") = value
            End Set
        End Property
        Public Property AlterUser As String
            Get
                Return GetText("AlterUser")
            End Get
            Set(value As String)
                Me("AlterUser") = value
            End Set
        End Property
        Public Property CertFindType As Integer
            Get
                Return GetValue(Of Integer)("CertFindType")
            End Get
            Set(value As Integer)
                Me("CertFindType") = value
            End Set
        End Property
        Public Property CertMatchValue As String
            Get
                Return GetText("CertMatchValue")
            End Get
            Set(value As String)
                Me("CertMatchValue") = value
            End Set
        End Property
        Public Property MaxDiskBusy As Single
            Get
                Return GetValue(Of Single)("MaxDiskBusy")
            End Get
            Set(value As Single)
                Me("MaxDiskBusy") = value
            End Set
        End Property
        Public Function IsMaxDiskBusyNull() As Boolean
            Return IsNull("MaxDiskBusy")
        End Function
        Public Property MaxFileCopies As Short
            Get
                Return GetValue(Of Short)("MaxFileCopies")
            End Get
            Set(value As Short)
                Me("MaxFileCopies") = value
            End Set
        End Property
        Public Function IsMaxFileCopiesNull() As Boolean
            Return IsNull("MaxFileCopies")
        End Function
        Public Property SendIPAddress As String
            Get
                Return GetText("SendIPAddress")
            End Get
            Set(value As String)
                Me("SendIPAddress") = value
            End Set
        End Property
        Public Property SID As String
            Get
                Return GetText("SID")
            End Get
            Set(value As String)
                Me("SID") = value
            End Set
        End Property
        Public Property SystemLimitBytesPerMS As Single
            Get
                Return GetValue(Of Single)("SystemLimitBytesPerMS")
            End Get
            Set(value As Single)
                Me("SystemLimitBytesPerMS") = value
            End Set
        End Property
        Public Function IsSystemLimitBytesPerMSNull() As Boolean
            Return IsNull("SystemLimitBytesPerMS")
        End Function
        Public Property SystemLimitPercentOfNet As Single
            Get
                Return GetValue(Of Single)("SystemLimitPercentOfNet")
            End Get
            Set(value As Single)
                Me("SystemLimitPercentOfNet") = value
            End Set
        End Property
        Public Function IsSystemLimitPercentOfNetNull() As Boolean
            Return IsNull("SystemLimitPercentOfNet")
        End Function
        Public Property TimeoutSeconds As Short
            Get
                Return GetValue(Of Short)("TimeoutSeconds")
            End Get
            Set(value As Short)
                Me("TimeoutSeconds") = value
            End Set
        End Property
        Public Function IsTimeoutSecondsNull() As Boolean
            Return IsNull("TimeoutSeconds")
        End Function
        Public Property TracePath As String
            Get
                Return GetText("TracePath")
            End Get
            Set(value As String)
                Me("TracePath") = value
            End Set
        End Property
        Public Property VersionMajor As Integer
            Get
                Return GetValue(Of Integer)("VersionMajor")
            End Get
            Set(value As Integer)
                Me("VersionMajor") = value
            End Set
        End Property
        Public Property VersionMinor As Integer
            Get
                Return GetValue(Of Integer)("VersionMinor")
            End Get
            Set(value As Integer)
                Me("VersionMinor") = value
            End Set
        End Property
    End Class
#End Region

#Region "AgentConfigs"
    <Serializable()>
    Public Class AgentConfigsDataTable
        Inherits ConfigDataTable(Of AgentConfigsRow)

        Public Sub New()
            MyBase.New("AgentConfigs")
            AddColumn("AgentConfigId", GetType(Guid))
            AddColumn("ServiceConfigId", GetType(Guid))
            AddColumn("AccessName", GetType(String), "")
            AddColumn("AlterDate", GetType(Date))
            AddColumn("AlterUser", GetType(String), "")
            AddColumn("BindingType", GetType(Integer), 0)
            AddColumn("EncryptionType", GetType(Integer), 0)
            AddColumn("Flags", GetType(Integer), 0)
            AddColumn("LimitBytesPerMS", GetType(Single), 0.0F)
            AddColumn("LimitPercentOfNet", GetType(Single), 0.0F)
            AddColumn("PortNumber", GetType(Integer), 0)
            AddColumn("TimeoutSeconds", GetType(Short), CShort(0))
            SetKey("AgentConfigId")
        End Sub

        Protected Overrides Function NewRowFromBuilder(builder As DataRowBuilder) As DataRow
            Return New AgentConfigsRow(builder)
        End Function

        Protected Overrides Function CreateInstance() As DataTable
            Return New AgentConfigsDataTable
        End Function

        Public Function NewAgentConfigsRow() As AgentConfigsRow
            Return NewTypedRow()
        End Function

        Public Sub AddAgentConfigsRow(row As AgentConfigsRow)
            AddTypedRow(row)
        End Sub

        Public Function FindByAgentConfigId(AgentConfigId As Guid) As AgentConfigsRow
            Return FindTyped(AgentConfigId)
        End Function
    End Class

    Public Class AgentConfigsRow
        Inherits ConfigDataRow

        Friend Sub New(rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public ReadOnly Property ServiceConfigsRow As ServiceConfigsRow
            Get
                Return CType(GetParentRow("ServiceConfigs_AgentConfigs"), ServiceConfigsRow)
            End Get
        End Property

        Public Property AgentConfigId As Guid
            Get
                Return GetValue(Of Guid)("AgentConfigId")
            End Get
            Set(value As Guid)
                Me("AgentConfigId") = value
            End Set
        End Property
        Public Property ServiceConfigId As Guid
            Get
                Return GetValue(Of Guid)("ServiceConfigId")
            End Get
            Set(value As Guid)
                Me("ServiceConfigId") = value
            End Set
        End Property
        Public Property AccessName As String
            Get
                Return GetText("AccessName")
            End Get
            Set(value As String)
                Me("AccessName") = value
            End Set
        End Property
        Public Property AlterDate As Date
            Get
                Return GetValue(Of Date)("AlterDate")
            End Get
            Set(value As Date)
                Me("AlterDate") = value
            End Set
        End Property
        Public Property AlterUser As String
            Get
                Return GetText("AlterUser")
            End Get
            Set(value As String)
                Me("AlterUser") = value
            End Set
        End Property
        Public Property BindingType As Integer
            Get
                Return GetValue(Of Integer)("BindingType")
            End Get
            Set(value As Integer)
                Me("BindingType") = value
            End Set
        End Property
        Public Property EncryptionType As Integer
            Get
                Return GetValue(Of Integer)("EncryptionType")
            End Get
            Set(value As Integer)
                Me("EncryptionType") = value
            End Set
        End Property
        Public Property Flags As Integer
            Get
                Return GetValue(Of Integer)("Flags")
            End Get
            Set(value As Integer)
                Me("Flags") = value
            End Set
        End Property
        Public Property LimitBytesPerMS As Single
            Get
                Return GetValue(Of Single)("LimitBytesPerMS")
            End Get
            Set(value As Single)
                Me("LimitBytesPerMS") = value
            End Set
        End Property
        Public Property LimitPercentOfNet As Single
            Get
                Return GetValue(Of Single)("LimitPercentOfNet")
            End Get
            Set(value As Single)
                Me("LimitPercentOfNet") = value
            End Set
        End Property
        Public Property PortNumber As Integer
            Get
                Return GetValue(Of Integer)("PortNumber")
            End Get
            Set(value As Integer)
                Me("PortNumber") = value
            End Set
        End Property
        Public Property TimeoutSeconds As Short
            Get
                Return GetValue(Of Short)("TimeoutSeconds")
            End Get
            Set(value As Short)
                Me("TimeoutSeconds") = value
            End Set
        End Property
    End Class
#End Region

#Region "AgentConnections"
    <Serializable()>
    Public Class AgentConnectionsDataTable
        Inherits ConfigDataTable(Of AgentConnectionsRow)

        Public Sub New()
            MyBase.New("AgentConnections")
            AddColumn("ConnectionId", GetType(Guid))
            AddColumn("SourceServiceConfigId", GetType(Guid))
            AddColumn("DestServiceConfigId", GetType(Guid))
            AddColumn("RouteServiceConfigId", GetType(Guid))
            AddColumn("RouteAgentConfigId", GetType(Guid))
            AddColumn("AccessName", GetType(String), "")
            AddColumn("AlterDate", GetType(Date))
            AddColumn("BestBytesPerMS", GetType(Single), 0.0F)
            AddColumn("Compression", GetType(Byte), CByte(0))
            AddColumn("Flags", GetType(Integer), 0)
            AddColumn("Latency", GetType(Single), 0.0F)
            AddColumn("LimitBytesPerMS", GetType(Single), 0.0F)
            AddColumn("LimitPercentOfNet", GetType(Single), 0.0F)
            AddColumn("PerformanceTestDate", GetType(Date))
            AddColumn("Priority", GetType(Byte), CByte(0))
            AddColumn("SendIPAddress", GetType(String), "")
            AddColumn("TimeoutSeconds", GetType(Short), CShort(0))
            SetKey("ConnectionId")
        End Sub

        Protected Overrides Function NewRowFromBuilder(builder As DataRowBuilder) As DataRow
            Return New AgentConnectionsRow(builder)
        End Function

        Protected Overrides Function CreateInstance() As DataTable
            Return New AgentConnectionsDataTable
        End Function

        Public Function NewAgentConnectionsRow() As AgentConnectionsRow
            Return NewTypedRow()
        End Function

        Public Sub AddAgentConnectionsRow(row As AgentConnectionsRow)
            AddTypedRow(row)
        End Sub

        Public Function FindByConnectionId(ConnectionId As Guid) As AgentConnectionsRow
            Return FindTyped(ConnectionId)
        End Function
    End Class

    Public Class AgentConnectionsRow
        Inherits ConfigDataRow

        Friend Sub New(rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public Property ConnectionId As Guid
            Get
                Return GetValue(Of Guid)("ConnectionId")
            End Get
            Set(value As Guid)
                Me("ConnectionId") = value
            End Set
        End Property
        Public Property SourceServiceConfigId As Guid
            Get
                Return GetValue(Of Guid)("SourceServiceConfigId")
            End Get
            Set(value As Guid)
                Me("SourceServiceConfigId") = value
            End Set
        End Property
        Public Property DestServiceConfigId As Guid
            Get
                Return GetValue(Of Guid)("DestServiceConfigId")
            End Get
            Set(value As Guid)
                Me("DestServiceConfigId") = value
            End Set
        End Property
        Public Property RouteServiceConfigId As Guid
            Get
                Return GetValue(Of Guid)("RouteServiceConfigId")
            End Get
            Set(value As Guid)
                Me("RouteServiceConfigId") = value
            End Set
        End Property
        Public Property RouteAgentConfigId As Guid
            Get
                Return GetValue(Of Guid)("RouteAgentConfigId")
            End Get
            Set(value As Guid)
                Me("RouteAgentConfigId") = value
            End Set
        End Property
        Public Property AccessName As String
            Get
                Return GetText("AccessName")
            End Get
            Set(value As String)
                Me("AccessName") = value
            End Set
        End Property
        Public Property AlterDate As Date
            Get
                Return GetValue(Of Date)("AlterDate")
            End Get
            Set(value As Date)
                Me("AlterDate") = value
            End Set
        End Property
        Public Property BestBytesPerMS As Single
            Get
                Return GetValue(Of Single)("BestBytesPerMS")
            End Get
            Set(value As Single)
                Me("BestBytesPerMS") = value
            End Set
        End Property
        Public Property Compression As Byte
            Get
                Return GetValue(Of Byte)("Compression")
            End Get
            Set(value As Byte)
                Me("Compression") = value
            End Set
        End Property
        Public Property Flags As Integer
            Get
                Return GetValue(Of Integer)("Flags")
            End Get
            Set(value As Integer)
                Me("Flags") = value
            End Set
        End Property
        Public Property Latency As Single
            Get
                Return GetValue(Of Single)("Latency")
            End Get
            Set(value As Single)
                Me("Latency") = value
            End Set
        End Property
        Public Property LimitBytesPerMS As Single
            Get
                Return GetValue(Of Single)("LimitBytesPerMS")
            End Get
            Set(value As Single)
                Me("LimitBytesPerMS") = value
            End Set
        End Property
        Public Property LimitPercentOfNet As Single
            Get
                Return GetValue(Of Single)("LimitPercentOfNet")
            End Get
            Set(value As Single)
                Me("LimitPercentOfNet") = value
            End Set
        End Property
        Public Property PerformanceTestDate As Date
            Get
                Return GetValue(Of Date)("PerformanceTestDate")
            End Get
            Set(value As Date)
                Me("PerformanceTestDate") = value
            End Set
        End Property
        Public Property Priority As Byte
            Get
                Return GetValue(Of Byte)("Priority")
            End Get
            Set(value As Byte)
                Me("Priority") = value
            End Set
        End Property
        Public Property SendIPAddress As String
            Get
                Return GetText("SendIPAddress")
            End Get
            Set(value As String)
                Me("SendIPAddress") = value
            End Set
        End Property
        Public Property TimeoutSeconds As Short
            Get
                Return GetValue(Of Short)("TimeoutSeconds")
            End Get
            Set(value As Short)
                Me("TimeoutSeconds") = value
            End Set
        End Property
    End Class
#End Region

End Class
