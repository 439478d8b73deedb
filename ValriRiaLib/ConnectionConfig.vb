Imports System.ComponentModel
Imports ElvaVo.MFTEnums

''' <summary>
''' One listen connection of an agent service (a row of AgentConfigs): binding, access name, port
''' and encryption. An outbound connection to a machine is the same row seen from the caller.
''' </summary>
Public MustInherit Class OutboundConnection
    Implements INotifyPropertyChanged

    Protected m_Row As DBAgentConfig.AgentConfigsRow
    Protected m_Parent As ValriRia

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub New(Parent As ValriRia, Row As DBAgentConfig.AgentConfigsRow)
        m_Parent = Parent
        m_Row = Row
    End Sub

    Protected Sub OnPropertyChanged(Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

    ''' <summary>Tells a bound screen that every value may have changed (after a discard).</summary>
    Public Sub AllPropertiesChanged()
        OnPropertyChanged(String.Empty)
    End Sub

    Public ReadOnly Property AgentConfigsRow As DBAgentConfig.AgentConfigsRow
        Get
            Return m_Row
        End Get
    End Property

    Public ReadOnly Property AgentConfigId As Guid
        Get
            Return m_Row.AgentConfigId
        End Get
    End Property

    Public ReadOnly Property ServiceConfigId As Guid
        Get
            Return m_Row.ServiceConfigId
        End Get
    End Property

    ''' <summary>The computer name of the service the connection belongs to.</summary>
    Public ReadOnly Property ComputerName As String
        Get
            Dim svc = m_Row.ServiceConfigsRow
            If svc Is Nothing Then Return ""
            Return svc.ComputerName
        End Get
    End Property

    ''' <summary>The name (or address) the connection listens on or is reached by; the computer name when none is set.</summary>
    Public Property AccessName As String
        Get
            Dim s = m_Row.AccessName
            If Len(s) = 0 Then s = ComputerName
            Return s
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            If value.Trim = ComputerName Then value = ""
            If value <> m_Row.AccessName Then
                m_Row.AccessName = value.Trim
                OnPropertyChanged("AccessName")
                OnPropertyChanged("ConnectionNameDisplay")
            End If
        End Set
    End Property

    Public Property BindingType As BindingTypes
        Get
            Return CType(m_Row.BindingType, BindingTypes)
        End Get
        Set(value As BindingTypes)
            If value <> m_Row.BindingType Then
                m_Row.BindingType = CInt(value)
                OnPropertyChanged("BindingType")
                OnPropertyChanged("ConnectionNameDisplay")
            End If
        End Set
    End Property

    Public Property EncryptionType As EncryptionTypes
        Get
            Return CType(m_Row.EncryptionType, EncryptionTypes)
        End Get
        Set(value As EncryptionTypes)
            If value <> m_Row.EncryptionType Then
                m_Row.EncryptionType = CInt(value)
                OnPropertyChanged("EncryptionType")
                OnPropertyChanged("ConnectionNameDisplay")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The encryption in force, as the service names its endpoint: none on named pipes and UDP, the
    ''' default where the connection sets none.
    ''' </summary>
    Public ReadOnly Property EncryptionTypeResolved As EncryptionTypes
        Get
            If BindingType = BindingTypes.NetNamedPipe OrElse BindingType = BindingTypes.UDP Then Return EncryptionTypes.None
            Dim et = EncryptionType
            If et = EncryptionTypes.UseDefault Then et = ConnectionConfig.DefaultEncryptionType
            Return et
        End Get
    End Property

    ''' <summary>The configured port; 0 means the binding's default.</summary>
    Public Property Port As Integer
        Get
            Return m_Row.PortNumber
        End Get
        Set(value As Integer)
            If value <> m_Row.PortNumber Then
                m_Row.PortNumber = value
                OnPropertyChanged("Port")
                OnPropertyChanged("PortResolved")
                OnPropertyChanged("ConnectionNameDisplay")
            End If
        End Set
    End Property

    ''' <summary>The port in use: the configured one, else the default of the binding (TCP port of the configuration, 80 for HTTP, none for pipes).</summary>
    Public ReadOnly Property PortResolved As Integer
        Get
            If m_Row.PortNumber <> 0 Then Return m_Row.PortNumber
            Select Case BindingType
                Case BindingTypes.NetTcp, BindingTypes.NetTcpCachedEndpoint, BindingTypes.wcf_netTcpBinding_PortSharing, BindingTypes.wcf_netTcpRelayBinding, BindingTypes.UDP
                    Return If(m_Parent Is Nothing, ValriRia.DefaultTCPPortNumber, m_Parent.DefaultTCPPort)
                Case BindingTypes.HTTP, BindingTypes.WebHTTP, BindingTypes.wcf_WSDualHttpBinding, BindingTypes.wcf_WS2007HttpBinding,
                     BindingTypes.json_HttpNetMessage, BindingTypes.json_WebSocketsNetMessage
                    Return 80
                Case BindingTypes.wcf_WS2007FederationHttpBinding, BindingTypes.wcf_BasicHttpRelayBinding, BindingTypes.json_TlsWebSocketsNetMessage
                    Return 443
                Case Else
                    Return 0
            End Select
        End Get
    End Property

    Public Property TimeoutSeconds As Short
        Get
            Return m_Row.TimeoutSeconds
        End Get
        Set(value As Short)
            If value <> m_Row.TimeoutSeconds Then
                m_Row.TimeoutSeconds = value
                OnPropertyChanged("TimeoutSeconds")
            End If
        End Set
    End Property

    Public Property AgentConfigFlags As AgentConfig_Flags
        Get
            Return CType(m_Row.Flags, AgentConfig_Flags)
        End Get
        Set(value As AgentConfig_Flags)
            If value <> m_Row.Flags Then
                m_Row.Flags = CInt(value)
                OnPropertyChanged("AgentConfigFlags")
                OnPropertyChanged("Flags")
            End If
        End Set
    End Property

    Public Property Flags As AgentConfig_Flags
        Get
            Return AgentConfigFlags
        End Get
        Set(value As AgentConfig_Flags)
            AgentConfigFlags = value
        End Set
    End Property

    ''' <summary>The configuration window's "Announce" box: the connection carries AnnounceToDiscovery.</summary>
    Public Property AnnounceToDiscovery As Boolean
        Get
            Return (AgentConfigFlags And AgentConfig_Flags.AnnounceToDiscovery) <> 0
        End Get
        Set(value As Boolean)
            If value Then AgentConfigFlags = AgentConfigFlags Or AgentConfig_Flags.AnnounceToDiscovery Else AgentConfigFlags = AgentConfigFlags And Not AgentConfig_Flags.AnnounceToDiscovery
            OnPropertyChanged("AnnounceToDiscovery")
        End Set
    End Property

    ''' <summary>The configuration window's "Used for configuration only" box: the connection carries UseForConfiguration.</summary>
    Public Property WantsAllDataOffMachine As Boolean
        Get
            Return (AgentConfigFlags And AgentConfig_Flags.UseForConfiguration) <> 0
        End Get
        Set(value As Boolean)
            If value Then AgentConfigFlags = AgentConfigFlags Or AgentConfig_Flags.UseForConfiguration Else AgentConfigFlags = AgentConfigFlags And Not AgentConfig_Flags.UseForConfiguration
            OnPropertyChanged("WantsAllDataOffMachine")
        End Set
    End Property

    Public ReadOnly Property IsNetTcp As Boolean
        Get
            Return BindingType = BindingTypes.NetTcp
        End Get
    End Property

    Public ReadOnly Property IsWSDualHttp As Boolean
        Get
            Return BindingType = BindingTypes.wcf_WSDualHttpBinding
        End Get
    End Property

    Public ReadOnly Property BindingTypeShortName As String
        Get
            Return ConnectionConfig.BindingShortName(BindingType)
        End Get
    End Property

    ''' <summary>
    ''' The base address of the connection: net.tcp://name:port/, http://name:port/ (https for the
    ''' secure HTTP bindings), net.pipe://localhost/ for named pipes (a pipe is local to the machine),
    ''' soap.udp://name:port/ for UDP. Service names are appended to it.
    ''' </summary>
    Public ReadOnly Property BaseUri As Uri
        Get
            Dim Host As String = AccessName
            Select Case BindingType
                Case BindingTypes.NetTcp, BindingTypes.NetTcpCachedEndpoint, BindingTypes.wcf_netTcpBinding_PortSharing, BindingTypes.wcf_netTcpRelayBinding
                    Return New Uri(String.Format("net.tcp://{0}:{1}/", Host, PortResolved))
                Case BindingTypes.HTTP, BindingTypes.WebHTTP, BindingTypes.wcf_WSDualHttpBinding, BindingTypes.wcf_WS2007HttpBinding,
                     BindingTypes.json_HttpNetMessage, BindingTypes.json_WebSocketsNetMessage
                    Return New Uri(String.Format("http://{0}:{1}/", Host, PortResolved))
                Case BindingTypes.wcf_WS2007FederationHttpBinding, BindingTypes.wcf_BasicHttpRelayBinding, BindingTypes.json_TlsWebSocketsNetMessage
                    Return New Uri(String.Format("https://{0}:{1}/", Host, PortResolved))
                Case BindingTypes.NetNamedPipe
                    Return New Uri("net.pipe://localhost/")
                Case BindingTypes.UDP
                    Return New Uri(String.Format("soap.udp://{0}:{1}/", Host, PortResolved))
                Case BindingTypes.wcf_netMsmqBinding
                    Return New Uri(String.Format("net.msmq://{0}/", Host))
                Case Else
                    Throw New ApplicationException("Unknown binding type " & CInt(BindingType).ToString & ".")
            End Select
        End Get
    End Property

    ''' <summary>The base addresses a service listens on for this connection (one per connection).</summary>
    Public ReadOnly Property BaseAddrList As List(Of Uri)
        Get
            Return New List(Of Uri) From {BaseUri}
        End Get
    End Property

    ''' <summary>The address of a service reached through this connection: base address, service name, encryption number.</summary>
    Public Function EndpointAddress(ServiceName As String) As Uri
        Return New Uri(ServiceBaseUri(ServiceName).ToString & ServiceName & CInt(EncryptionTypeResolved).ToString)
    End Function

    ''' <summary>
    ''' The base address a service of this connection listens on and is reached at: BaseUri. .NET shares a TCP port
    ''' between the service hosts of a process; Mono gives each host its own listener, so under Mono the file I/O and
    ''' journal services of a TCP connection take the two ports after the connection's port (status keeps it).
    ''' </summary>
    Public Function ServiceBaseUri(ServiceName As String) As Uri
        Dim Offset As Integer = If(m_Parent Is Nothing, -1, Array.IndexOf({m_Parent.ServiceName_StatusService, m_Parent.ServiceName_FileIOService, m_Parent.ServiceName_JrnlService}, ServiceName))
        If Type.GetType("Mono.Runtime") Is Nothing OrElse Offset <= 0 OrElse BaseUri.Scheme <> "net.tcp" Then Return BaseUri
        Return New UriBuilder(BaseUri) With {.Port = PortResolved + Offset}.Uri
    End Function

    Public ReadOnly Property ConnectionNameDisplay As String
        Get
            If BindingType = BindingTypes.NetNamedPipe Then Return String.Format("{0}, {1}", AccessName, BindingTypeShortName)
            Return String.Format("{0}, {1}, Port={2}, {3}", AccessName, BindingTypeShortName, PortResolved, ConnectionConfig.EncryptionShortName(EncryptionTypeResolved))
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return String.Format("AgentConfigId={0}, {1}, Flags={2}", AgentConfigId, ConnectionNameDisplay, AgentConfigFlags)
    End Function
End Class

''' <summary>A listen connection of a service in the local configuration.</summary>
Public Class ConnectionConfig
    Inherits OutboundConnection

    ''' <summary>The encryption of a connection that sets none.</summary>
    Public Const DefaultEncryptionType As EncryptionTypes = EncryptionTypes.Basic256Sha256
    ''' <summary>The encryption of a connection that carries configuration and sets none.</summary>
    Public Const DefaultConfigEncryptionType As EncryptionTypes = EncryptionTypes.TransportCertEncryption

    Friend Sub New(Parent As ValriRia, Row As DBAgentConfig.AgentConfigsRow)
        MyBase.New(Parent, Row)
    End Sub

    ''' <summary>The encryption choices a screen offers: the values themselves, so a list bound to a connection's EncryptionType selects its own.</summary>
    Public Shared ReadOnly Property DisplayEncryptionTypes As List(Of EncryptionTypes)
        Get
            Return [Enum].GetValues(GetType(EncryptionTypes)).Cast(Of EncryptionTypes).Where(Function(e) e <> EncryptionTypes.Invalid).Distinct.OrderBy(Function(e) CInt(e)).ToList
        End Get
    End Property

    Public Shared Function EncryptionShortName(EncryptionType As EncryptionTypes) As String
        Select Case EncryptionType
            Case EncryptionTypes.UseDefault : Return "Default (" & EncryptionShortName(DefaultEncryptionType) & ")"
            Case EncryptionTypes.Basic256 : Return "AES256"
            Case EncryptionTypes.Basic256Rsa15 : Return "AES256 RSA15"
            Case EncryptionTypes.Basic256Sha256 : Return "AES256 SHA256"
            Case EncryptionTypes.Basic256Sha256Rsa15 : Return "AES256 SHA256 RSA15"
            Case EncryptionTypes.TripleDes : Return "3DES"
            Case EncryptionTypes.TripleDesRsa15 : Return "3DES RSA15"
            Case EncryptionTypes.TripleDesSha256 : Return "3DES SHA256"
            Case EncryptionTypes.TripleDesSha256Rsa15 : Return "3DES SHA256 RSA15"
            Case EncryptionTypes.Transport : Return "Transport"
            Case EncryptionTypes.TransportWithCredential : Return "Transport with credential"
            Case EncryptionTypes.Certificate : Return "Certificate"
            Case EncryptionTypes.Required : Return "Required"
            Case EncryptionTypes.CompressOnly : Return "Compress only"
            Case EncryptionTypes.LocalMachine : Return "Local machine"
            Case EncryptionTypes.None : Return "None"
            Case Else : Return "Encryption " & CInt(EncryptionType).ToString
        End Select
    End Function

    Public Shared Function BindingShortName(BindingType As BindingTypes) As String
        Select Case BindingType
            Case BindingTypes.NetTcp : Return "TCP"
            Case BindingTypes.NetTcpCachedEndpoint : Return "TCP cached"
            Case BindingTypes.wcf_netTcpBinding_PortSharing : Return "TCP shared"
            Case BindingTypes.wcf_netTcpRelayBinding : Return "TCP relay"
            Case BindingTypes.NetNamedPipe : Return "Named Pipe"
            Case BindingTypes.HTTP : Return "HTTP"
            Case BindingTypes.WebHTTP : Return "Web HTTP"
            Case BindingTypes.wcf_WSDualHttpBinding : Return "WS Dual HTTP"
            Case BindingTypes.wcf_WS2007HttpBinding : Return "WS HTTP"
            Case BindingTypes.UDP : Return "UDP"
            Case Else : Return BindingType.ToString
        End Select
    End Function
End Class
