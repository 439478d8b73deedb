Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Security.Cryptography.X509Certificates
Imports ElvaVo.MFTEnums

''' <summary>
''' The configuration of the agent service of one computer (a row of ServiceConfigs) with its listen
''' connections. Values are read from and written to the row, so a change shows in DBHasChanges.
''' </summary>
Public Class ServiceConfig
    Implements INotifyPropertyChanged

    Protected m_Parent As ValriRia
    Protected m_Row As DBAgentConfig.ServiceConfigsRow
    Private ReadOnly m_ListenPorts As New ObservableCollection(Of ConnectionConfig)
    Private m_CurConnAgentConfigId As Guid = Guid.Empty

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Friend Sub New(Parent As ValriRia, Row As DBAgentConfig.ServiceConfigsRow)
        m_Parent = Parent
        m_Row = Row
        RefreshConnections()
    End Sub

    Protected Sub OnPropertyChanged(Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

    ''' <summary>Tells a bound screen that every value may have changed (after a discard).</summary>
    Public Sub AllPropertiesChanged()
        OnPropertyChanged(String.Empty)
    End Sub

    Friend ReadOnly Property Row As DBAgentConfig.ServiceConfigsRow
        Get
            Return m_Row
        End Get
    End Property

    ''' <summary>Builds the connection list again from the rows (after a reload or a discard).</summary>
    Friend Sub RefreshConnections()
        m_ListenPorts.Clear()
        If m_Row.RowState = DataRowState.Detached OrElse m_Row.RowState = DataRowState.Deleted Then Return
        For Each r In m_Row.GetAgentConfigsRows.OrderBy(Function(a) a.BindingType).ThenBy(Function(a) a.PortNumber)
            m_ListenPorts.Add(New ConnectionConfig(m_Parent, r))
        Next
    End Sub

    Public ReadOnly Property ServiceConfigId As Guid
        Get
            Return m_Row.ServiceConfigId
        End Get
    End Property

    Public ReadOnly Property ComputerName As String
        Get
            Return m_Row.ComputerName
        End Get
    End Property

    Public ReadOnly Property ComputerNameUpper As String
        Get
            Return m_Row.ComputerName.ToUpperInvariant
        End Get
    End Property

    Public Function IsFlagsNull() As Boolean
        Return m_Row.IsFlagsNull
    End Function

    Public Property Flags As Server_ServiceConfigsFlags
        Get
            If m_Row.IsFlagsNull Then Return Server_ServiceConfigsFlags.None
            Return CType(m_Row.Flags, Server_ServiceConfigsFlags)
        End Get
        Set(value As Server_ServiceConfigsFlags)
            If m_Row.IsFlagsNull OrElse value <> m_Row.Flags Then
                m_Row.Flags = CInt(value)
                AllPropertiesChanged()
            End If
        End Set
    End Property

    Public Property ConfigFlags As Server_ServiceConfigsFlags
        Get
            Return Flags
        End Get
        Set(value As Server_ServiceConfigsFlags)
            Flags = value
        End Set
    End Property

    Public Property ServiceConfigsFlags As Server_ServiceConfigsFlags
        Get
            Return Flags
        End Get
        Set(value As Server_ServiceConfigsFlags)
            Flags = value
        End Set
    End Property

    Private Function GetFlag(Flag As Server_ServiceConfigsFlags) As Boolean
        Return (Flags And Flag) <> 0
    End Function

    Private Sub SetFlag(Flag As Server_ServiceConfigsFlags, Value As Boolean)
        If Value Then
            Flags = Flags Or Flag
        Else
            Flags = Flags And Not Flag
        End If
    End Sub

    Public Property TraceIO As Boolean
        Get
            Return GetFlag(Server_ServiceConfigsFlags.TraceIO)
        End Get
        Set(value As Boolean)
            SetFlag(Server_ServiceConfigsFlags.TraceIO, value)
        End Set
    End Property

    Public Property TraceJournal As Boolean
        Get
            Return GetFlag(Server_ServiceConfigsFlags.TraceJournal)
        End Get
        Set(value As Boolean)
            SetFlag(Server_ServiceConfigsFlags.TraceJournal, value)
        End Set
    End Property

    Public Property TraceStatus As Boolean
        Get
            Return GetFlag(Server_ServiceConfigsFlags.TraceStatus)
        End Get
        Set(value As Boolean)
            SetFlag(Server_ServiceConfigsFlags.TraceStatus, value)
        End Set
    End Property

    Public Property TraceDriver As Boolean
        Get
            Return GetFlag(Server_ServiceConfigsFlags.TraceDriver)
        End Get
        Set(value As Boolean)
            SetFlag(Server_ServiceConfigsFlags.TraceDriver, value)
        End Set
    End Property

    Public Property DiscoverOtherServices As Boolean
        Get
            Return GetFlag(Server_ServiceConfigsFlags.DiscoverOtherServices)
        End Get
        Set(value As Boolean)
            SetFlag(Server_ServiceConfigsFlags.DiscoverOtherServices, value)
        End Set
    End Property

    Public Property HasScheduler As Boolean
        Get
            Return GetFlag(Server_ServiceConfigsFlags.Scheduler)
        End Get
        Set(value As Boolean)
            SetFlag(Server_ServiceConfigsFlags.Scheduler, value)
        End Set
    End Property

    Public ReadOnly Property ClientCreatesConnection As Boolean
        Get
            Return GetFlag(Server_ServiceConfigsFlags.ClientCreatesConnection)
        End Get
    End Property

    ''' <summary>The bandwidth limit of the computer in bytes per millisecond (0: none).</summary>
    Public ReadOnly Property SystemLimitBytesPerMS As Single
        Get
            If m_Row.IsSystemLimitBytesPerMSNull Then Return 0
            Return m_Row.SystemLimitBytesPerMS
        End Get
    End Property

    Public Property TracePath As String
        Get
            Return m_Row.TracePath
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            If value <> m_Row.TracePath Then
                m_Row.TracePath = value
                OnPropertyChanged("TracePath")
            End If
        End Set
    End Property

    Public ReadOnly Property CertFindType As X509FindType
        Get
            Return CType(m_Row.CertFindType, X509FindType)
        End Get
    End Property

    Public ReadOnly Property CertMatchValue As String
        Get
            Return m_Row.CertMatchValue
        End Get
    End Property

    ''' <summary>The IP addresses this computer sends from (the SendIPAddress column, separated by commas or semicolons).</summary>
    Public Property SendIPAddresses As List(Of String)
        Get
            Return m_Row.SendIPAddress.Split(New Char() {","c, ";"c, " "c}, StringSplitOptions.RemoveEmptyEntries).ToList
        End Get
        Set(value As List(Of String))
            Dim s = If(value Is Nothing, "", String.Join(",", value))
            If s <> m_Row.SendIPAddress Then
                m_Row.SendIPAddress = s
                OnPropertyChanged("SendIPAddresses")
            End If
        End Set
    End Property

    ''' <summary>Description of the source database the service entry came from.</summary>
    Public ReadOnly Property SourceDBName As String
        Get
            Dim db = CType(m_Row.Table.DataSet, DBAgentConfig).SourceDatabases.FindByDBGUID(m_Row.DBGUID)
            If db Is Nothing Then Return ""
            Return db.Description
        End Get
    End Property

    ''' <summary>The listen connections of the service (bound by the configuration screens).</summary>
    Public ReadOnly Property ListenPorts As ObservableCollection(Of ConnectionConfig)
        Get
            Return m_ListenPorts
        End Get
    End Property

    Public ReadOnly Property Connections As ObservableCollection(Of ConnectionConfig)
        Get
            Return m_ListenPorts
        End Get
    End Property

    ''' <summary>
    ''' The connections a caller may use to reach the service: all of them, but named pipes only on
    ''' the machine itself; those flagged not to be used as a default connection come last.
    ''' </summary>
    Public ReadOnly Property DestinationConfigs As List(Of ConnectionConfig)
        Get
            Dim IsLocal = (ComputerNameUpper = SPIStdBaseWLib.MachineName.LocalMachine.ComputerNameUpper)
            Return (From c In m_ListenPorts
                    Where (c.AgentConfigFlags And AgentConfig_Flags.Agent_DoNotUse) = 0 AndAlso
                          (IsLocal OrElse c.BindingType <> BindingTypes.NetNamedPipe)
                    Order By If((c.AgentConfigFlags And AgentConfig_Flags.OmitAsDefaultConnection) <> 0, 1, 0),
                             If(IsLocal AndAlso c.BindingType = BindingTypes.NetNamedPipe, 0, 1)
                    Select c).ToList
        End Get
    End Property

    ''' <summary>The connection that carries configuration to the service: the one flagged for it, else the first destination.</summary>
    Public ReadOnly Property DestExchangeConfig As ConnectionConfig
        Get
            Dim lst = DestinationConfigs
            Dim c = lst.FirstOrDefault(Function(x) (x.AgentConfigFlags And AgentConfig_Flags.UseForConfiguration) <> 0)
            If c Is Nothing Then c = lst.FirstOrDefault(Function(x) x.BindingType <> BindingTypes.NetNamedPipe)
            If c Is Nothing Then c = lst.FirstOrDefault
            Return c
        End Get
    End Property

    ''' <summary>The connection last chosen to reach the service; the first destination when none was chosen.</summary>
    Public Property CurConnAgentConfigId As Guid
        Get
            If m_CurConnAgentConfigId <> Guid.Empty AndAlso m_ListenPorts.Any(Function(x) x.AgentConfigId = m_CurConnAgentConfigId) Then Return m_CurConnAgentConfigId
            Dim First = DestinationConfigs.FirstOrDefault
            If First Is Nothing Then Return Guid.Empty
            Return First.AgentConfigId
        End Get
        Set(value As Guid)
            m_CurConnAgentConfigId = value
        End Set
    End Property

    ''' <summary>Adds a listen connection with the default values (TCP, default port and encryption).</summary>
    Public Function AddConnection() As ConnectionConfig
        Return m_Parent.AddConnectionRow(Me, "", BindingTypes.NetTcp, EncryptionTypes.UseDefault, 0, AgentConfig_Flags.None)
    End Function

    Friend Function AddConnection(Row As DBAgentConfig.AgentConfigsRow) As ConnectionConfig
        Dim c As New ConnectionConfig(m_Parent, Row)
        m_ListenPorts.Add(c)
        OnPropertyChanged("ListenPorts")
        Return c
    End Function

    Public Sub DeleteConnection(AgentConfigId As Guid)
        Dim c = m_ListenPorts.FirstOrDefault(Function(x) x.AgentConfigId = AgentConfigId)
        If c Is Nothing Then Return
        m_ListenPorts.Remove(c)
        c.AgentConfigsRow.Delete()
        OnPropertyChanged("ListenPorts")
    End Sub

    ''' <summary>
    ''' The computer name of another service that already listens under AccessName, or "" when none does.
    ''' </summary>
    Public Function DuplicateAccessNameUse(AccessName As String) As String
        If Len(AccessName) = 0 Then Return ""
        For Each svc In m_Parent.ServiceConfigList
            If svc.ServiceConfigId <> ServiceConfigId Then
                For Each c In svc.ListenPorts
                    If String.Equals(c.AccessName, AccessName, StringComparison.OrdinalIgnoreCase) Then Return svc.ComputerName
                Next
            End If
        Next
        Return ""
    End Function

    Public Overrides Function ToString() As String
        Return String.Format("{0}, ServiceConfigId={1}, Flags={2}, Connections={3}", ComputerName, ServiceConfigId, Flags, m_ListenPorts.Count)
    End Function
End Class

''' <summary>
''' The configuration of a computer as its services read it: flags, trace folder, certificate and the
''' base addresses the services listen on.
''' </summary>
Public Class ComputerConfig
    Inherits ServiceConfig

    Friend Sub New(Parent As ValriRia, Row As DBAgentConfig.ServiceConfigsRow)
        MyBase.New(Parent, Row)
    End Sub

    ''' <summary>The base addresses of a service host: one per listen connection that a service host serves (UDP goes to its own service).</summary>
    Public Function BaseAddresses(ServiceName As String, DebugMode As Boolean) As Uri()
        Dim lst As New List(Of Uri)
        For Each c In ListenPorts
            If c.BindingType <> BindingTypes.UDP Then
                Dim u = c.ServiceBaseUri(ServiceName)
                If Not lst.Any(Function(x) x.Scheme = u.Scheme) Then lst.Add(u)
            End If
        Next
        Return lst.ToArray
    End Function
End Class
