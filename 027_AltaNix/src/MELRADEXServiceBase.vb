Option Explicit On
Imports LandaRia

Imports System.Configuration
Imports System.IO
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Security
Imports SPICommonSource
Imports ValriRiaLib
Imports ElvaVo
Imports ElvaVo.MFTEnums
Imports JalviLia
Imports SPILicenseLib
Imports SPIStdBaseWLib
Imports System.ServiceModel.Discovery
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports System.Xml.Linq

''' <summary>
''' Base for a service object that hosts itself: StartService builds one ServiceHost around this
''' instance from the machine's ComputerConfig, adding one endpoint per listen port and base
''' address. The Shared FindOrCreateCert loads the server certificate and its key XML into Shared
''' fields that StartService later reads. The host events below only write log lines or event-log
''' entries.
''' </summary>
Public MustInherit Class MELRADEXServiceBase

    ''' <summary>
    ''' Prefix for the tags passed to MELRADEXEnter, such as "MELRADEXServiceBase.StartService".
    ''' </summary>
    Protected ModuleName As String = "MELRADEXServiceBase"
    ''' <summary>
    ''' Every instance member uses this without a null check, so it must be assigned before
    ''' StartService, EnablePerformanceCounters or any host event runs.
    ''' </summary>
    Protected m_clsMELRADEX As MELRADEXBase

    ''' <summary>
    ''' WithEvents ties the Opening, Opened, Closing, Closed, Faulted and UnknownMessageReceived
    ''' handlers below to whichever host is currently stored here.
    ''' </summary>
    Protected WithEvents m_ServiceHost As ServiceHost
    ''' <summary>
    ''' Starts as the size StartService chose. Creating a ComplexUDP endpoint overwrites it with the
    ''' UDP limit, so afterwards it reports the size of the last UDP endpoint made.
    ''' </summary>
    Private m_MaxMessageSize As Integer

    Private _ServiceName As String
    Private _ComputerConfig As ComputerConfig

    ''' <summary>
    ''' Shared by every service in the process. FindOrCreateCert sets it, and StartService assigns
    ''' it to the host when an endpoint uses TransportCertEncryption; if FindOrCreateCert has not
    ''' run, that assignment is Nothing.
    ''' </summary>
    Protected Shared _ServerCert As X509Certificate2
    ''' <summary>Holds the Private Key XML for the Server Cert.  This value can be read by clients to avoid having to 
    ''' open a Certificate Store which may not be available.</summary>
    Private Shared _ServerCertPrivateKey As String
    ''' <summary>Holds the Public Key XML for the Server Cert.  This value can be read by clients to avoid having to 
    ''' open a Certificate Store which may not be available.</summary>
    Private Shared _ServerCertPublicKey As String

    Public ReadOnly Property ServiceName As String
        Get
            Return _ServiceName
        End Get
    End Property
    Public ReadOnly Property ComputerConfig As ComputerConfig
        Get
            Return _ComputerConfig
        End Get
    End Property

    Public ReadOnly Property MaxMessageSize As Integer
        Get
            Return Me.m_MaxMessageSize
        End Get
    End Property
    Public ReadOnly Property ServiceHost As ServiceHost
        Get
            Return Me.m_ServiceHost
        End Get
    End Property

    ''' <summary>
    ''' Builds, configures and opens the host, then returns it. Steps run in this order: pick the
    ''' message size, start tracing, create the host, add throttle, debug and audit behaviors, add
    ''' endpoints per listen port, set credentials, add discovery, then Open. Every exception is
    ''' logged to the event log and rethrown, and the Finally always balances MELRADEXEnter.
    ''' </summary>
    Public Function StartService(
            ByVal ServiceContractType As Type,
            ByVal ServiceName As String,
            ByVal clsValriRia As ValriRia,
            Optional ByVal Extension As System.ServiceModel.IExtension(Of ServiceHostBase) = Nothing,
            Optional ByVal MaxMessageSize As Integer = 0,
            Optional ByVal UdpServiceContractType As Type = Nothing) As ServiceHost
        Dim MELRADEXEnterDepth As Integer
        ' The errors this library attaches go to the host's instance, where the Catch below reads them back.
        cSPI = m_clsMELRADEX
        Try
            MELRADEXEnterDepth = m_clsMELRADEX.MELRADEXEnter(ModuleName & ".StartService")
            _ServiceName = ServiceName
            _ComputerConfig = clsValriRia.FindOrCreateComputerConfig(MachineName.LocalMachine.ComputerName)
            ' Zero means "use the defaults": a name ending in "FileIOService" gets
            ' DefaultIOMaxBuffSize and every other service gets DefaultMaxBuffSize. Any non-zero
            ' value passed in is used unchanged.
            If MaxMessageSize = 0 Then 'Allow override to use larger message sizes. 
                If ServiceName.EndsWith("FileIOService") Then
                    MaxMessageSize = clsValriRia.DefaultIOMaxBuffSize
                Else
                    MaxMessageSize = clsValriRia.DefaultMaxBuffSize
                End If
            End If
            m_MaxMessageSize = MaxMessageSize
            m_clsMELRADEX.cMELRADEXLog.InsertMsg($"ServiceName={ServiceName}, MaxMessageSize={MaxMessageSize:n0}")
            ' Only fills an empty log folder, so a folder that is already set is never replaced by
            ' the configured TracePath.
            If Len(ComputerConfig.TracePath) > 0 AndAlso Len(m_clsMELRADEX.cMELRADEXLog.LogFolder) = 0 Then
                m_clsMELRADEX.cMELRADEXLog.LogFolder = ComputerConfig.TracePath
            End If
            ' Each service kind, chosen by name suffix, has its own switch. The dedicated Trace
            ' property starts a plain log, and otherwise the matching ServiceConfigsFlags bit
            ' starts one with WrapTraceSize 1000. A name matching none of the suffixes starts no
            ' log here.
            If ServiceName.EndsWith("FileIOService") Then
                If ComputerConfig.TraceIO Then
                    m_clsMELRADEX.cMELRADEXLog.LogStart()
                ElseIf (ComputerConfig.ServiceConfigsFlags And ServiceConfigsFlags.EnableIOTracing) Then
                    m_clsMELRADEX.cMELRADEXLog.LogStart(WrapTraceSize:=1000)
                End If
            ElseIf ServiceName.EndsWith("MELRADEXStatus") Then
                If ComputerConfig.TraceStatus Then
                    m_clsMELRADEX.cMELRADEXLog.LogStart()
                ElseIf (ComputerConfig.ServiceConfigsFlags And ServiceConfigsFlags.EnableStatusTracing) Then
                    m_clsMELRADEX.cMELRADEXLog.LogStart(WrapTraceSize:=1000)
                End If
            ElseIf ServiceName.EndsWith("MELRADEXFileJrnl") Then
                If ComputerConfig.TraceJournal Then
                    m_clsMELRADEX.cMELRADEXLog.LogStart()
                ElseIf (ComputerConfig.ServiceConfigsFlags And ServiceConfigsFlags.EnableJournalTracing) Then
                    m_clsMELRADEX.cMELRADEXLog.LogStart(WrapTraceSize:=1000)
                End If
            ElseIf ServiceName.EndsWith("MELRADEXHub") Then
                ' The hub has no Trace property, so two different flag bits choose between the
                ' plain log and the wrapped one.
                If ComputerConfig.ServiceConfigsFlags And ServiceConfigsFlags.EnableHubOperationTracing Then
                    m_clsMELRADEX.cMELRADEXLog.LogStart()
                ElseIf ComputerConfig.ServiceConfigsFlags And ServiceConfigsFlags.EnableHubRemoteOperationTracing Then
                    m_clsMELRADEX.cMELRADEXLog.LogStart(WrapTraceSize:=1000)
                End If
            End If
            ' The host serves this very object rather than creating service instances, and its
            ' base addresses come from ComputerConfig for this name and the debug setting.
            m_ServiceHost = New ServiceHost(Me, ComputerConfig.BaseAddresses(ServiceName, m_clsMELRADEX.DebugMode))
            Dim clsThrottle = New ServiceThrottlingBehavior()
            ' These limits are fixed here and are not read from configuration.
            clsThrottle.MaxConcurrentCalls = 5000
            clsThrottle.MaxConcurrentInstances = 1000
            clsThrottle.MaxConcurrentSessions = 10000
            m_ServiceHost.Description.Behaviors.Add(clsThrottle)
            ' Debug mode only: exception details go into faults, and metadata is published over
            ' HTTP at localhost:8000/{ServiceName}/mex, both as an HTTP GET page and as a mex
            ' endpoint.
            If m_clsMELRADEX.DebugMode Then
                ' Enable metadata publishing.
                Dim debugBehavior As ServiceDebugBehavior = m_ServiceHost.Description.Behaviors.Find(Of ServiceDebugBehavior)()

                ' If not, add one
                If debugBehavior Is Nothing Then
                    debugBehavior = New ServiceDebugBehavior()
                    debugBehavior.IncludeExceptionDetailInFaults = True
                    m_ServiceHost.Description.Behaviors.Add(debugBehavior)
                Else
                    debugBehavior.IncludeExceptionDetailInFaults = True
                End If

                If m_clsMELRADEX.cMELRADEXLog.LogIsActive Then
                    m_clsMELRADEX.cMELRADEXLog.InsertMsg("Adding endpoint for metadata exchange at http://localhost:8000/" & ServiceName & "/mex")
                End If
                Dim smb As New ServiceMetadataBehavior()
                smb.HttpGetEnabled = True
                smb.HttpGetUrl = New Uri("http://localhost:8000/" & ServiceName & "/mex")
                m_ServiceHost.Description.Behaviors.Add(smb)
                m_ServiceHost.AddServiceEndpoint(GetType(IMetadataExchange), MetadataExchangeBindings.CreateMexHttpBinding, "http://localhost:8000/" & ServiceName & "/mex")
            End If

            'Security Behavior
            Dim ssb As New System.ServiceModel.Description.ServiceSecurityAuditBehavior
            ' Audits only failed message authentication and failed authorization, to the
            ' Application log. SuppressAuditFailure keeps a failed audit write from failing the
            ' call.
            ssb.AuditLogLocation = System.ServiceModel.AuditLogLocation.Application
            ssb.MessageAuthenticationAuditLevel = System.ServiceModel.AuditLevel.Failure
            ssb.ServiceAuthorizationAuditLevel = System.ServiceModel.AuditLevel.Failure
            ssb.SuppressAuditFailure = True
            ' The audit behavior is replaced only when not running on Mono, where the Mono.Runtime
            ' type is absent; under Mono the host keeps whatever audit behavior it already has.
            If Type.GetType("Mono.Runtime") Is Nothing Then
            m_ServiceHost.Description.Behaviors.Remove(Of ServiceSecurityAuditBehavior)()
            m_ServiceHost.Description.Behaviors.Add(ssb)
            End If

            ' Discovery is only considered for a file IO service, and it turns on if any one of
            ' its listen ports allows service discovery.
            Dim bUsesDiscovery As Boolean = False
            Dim bUsesTransportCertEncrypt As Boolean = False
            If ServiceName.EndsWith("FileIOService") Then
                For Each ipl As OutboundConnection In ComputerConfig.ListenPorts
                    If (ipl.AgentConfigFlags And AgentConfigFlags.AllowsServiceDiscovery) Then
                        bUsesDiscovery = True
                        Exit For
                    End If
                Next
            End If

            ' One endpoint is made per listen port and per base address of that port. Binding
            ' types outside the five listed are skipped silently.
            For Each ipl As OutboundConnection In ComputerConfig.ListenPorts
                With ipl
                    ' ComplexUDP ports are served only by the file IO service, so every other
                    ' service skips them.
                    If ipl.BindingType = BindingTypes.ComplexUDP AndAlso ServiceName.EndsWith("FileIOService") = False Then
                        'Skip - these go to the real file io service
                    ElseIf ipl.BindingType = BindingTypes.NetTCP _
                            OrElse ipl.BindingType = BindingTypes.NetTcpCachedEndpoint _
                            OrElse ipl.BindingType = BindingTypes.NetNamedPipeBinding _
                            OrElse ipl.BindingType = BindingTypes.WebHTTP _
                            OrElse ipl.BindingType = BindingTypes.ComplexUDP Then
                        Dim et As EncryptionTypes = .EncryptionType
                        Dim intMaxMessageSize As Integer = MaxMessageSize
                        ' UDP and named-pipe endpoints always use encryption type 255 whatever the
                        ' port says. UDP also caps the message size at 65507, the largest UDP
                        ' payload over IPv4. For other bindings a zero encryption type falls back
                        ' to ConnectionConfig.DefaultEncryptionType.
                        If ipl.BindingType = BindingTypes.ComplexUDP Then
                            et = 255
                            intMaxMessageSize = 65507
                            m_MaxMessageSize = intMaxMessageSize
                        ElseIf ipl.BindingType = BindingTypes.NetNamedPipeBinding Then
                            et = 255
                        ElseIf et = 0 Then
                            et = ConnectionConfig.DefaultEncryptionType ' Parameter validation.
                        End If
                        ' If any endpoint ends up with certificate transport encryption, the
                        ' server certificate is put on the host after the loop.
                        If et = EncryptionTypes.TransportCertEncryption Then
                            bUsesTransportCertEncrypt = True
                        End If
                        ' The relative address is the service name, or the UDP file IO service
                        ' name for UDP, followed by the encryption type number. For example,
                        ' "XFileIOService" with type 2 gives "XFileIOService2" appended to each
                        ' base URI, so one service can listen once per encryption type.
                        Dim sAddr As String = ServiceName
                        If ipl.BindingType = BindingTypes.ComplexUDP Then
                            sAddr = clsValriRia.ServiceName_UdpFileIOService
                        End If
                        sAddr &= CInt(et).ToString
                        For Each uAddr As Uri In ipl.BaseAddrList
                            ' Mono gives each service host its own TCP listener (.NET shares the port): there a service listens where its clients are sent.
                            If Type.GetType("Mono.Runtime") IsNot Nothing Then uAddr = ipl.ServiceBaseUri(ServiceName)
                            If m_clsMELRADEX.cMELRADEXLog.LogIsActive Then
                                m_clsMELRADEX.cMELRADEXLog.InsertMsg($"Creating Endpoint: {uAddr.ToString & sAddr}" & ControlChars.NewLine & ipl.ToString)
                            End If
                            ' The binding is wrapped in a CustomBinding so its elements can be
                            ' listed, updated and replaced. That wrapper becomes the endpoint's
                            ' binding only once an encoder element is swapped; otherwise the
                            ' original binding b is used.
                            Dim b As Binding = clsValriRia.CreateBinding(ipl.BindingType, et, intMaxMessageSize, True, ipl.TimeoutSeconds)
                            Dim CB As New CustomBinding(b)
                            If m_clsMELRADEX.cMELRADEXLog.LogIsActive Then
                                For Each be As BindingElement In CB.Elements
                                    m_clsMELRADEX.cMELRADEXLog.InsertMsg($"BindingElement Endpoint={uAddr.ToString & sAddr}, Type={be.GetType.ToString}, IsMessageEncodingBindingElement={TypeOf be Is MessageEncodingBindingElement}")
                                Next
                            End If

                            clsValriRia.UpdateBinding(CB, ipl.BindingType, sAddr)

                            ' Upper bound -1 under Mono means the loop never runs there. Elsewhere
                            ' the first MessageEncodingBindingElement is replaced by a
                            ' CountingEncoderBindingElement that wraps it, keyed by host authority
                            ' and relative address.
                            For iEnc As Integer = 0 To If(Type.GetType("Mono.Runtime") Is Nothing, CB.Elements.Count - 1, -1)
                                If TypeOf CB.Elements(iEnc) Is MessageEncodingBindingElement Then
                                    Dim iDTE As CountingEncoderBindingElement = New CountingEncoderBindingElement(m_clsMELRADEX, CType(CB.Elements(iEnc), MessageEncodingBindingElement), uAddr.Authority, sAddr, intMaxMessageSize)
                                    CB.Elements(iEnc) = iDTE
                                    b = CB
                                    Exit For
                                End If
                            Next
                            ' UDP endpoints are bound to UdpServiceContractType instead of the
                            ' main contract. A file IO service with a ComplexUDP port therefore
                            ' needs that parameter, because adding an endpoint for a Nothing
                            ' contract type throws.
                            If ipl.BindingType <> BindingTypes.ComplexUDP Then
                                Dim ie As ServiceEndpoint = m_ServiceHost.AddServiceEndpoint(ServiceContractType, b, uAddr.ToString & sAddr)
                                If ipl.BindingType = BindingTypes.NetNamedPipeBinding Then
                                    For Each v As OutboundConnection In ComputerConfig.ListenPorts
                                        If (v.AgentConfigFlags And AgentConfigFlags.AllowsServiceDiscovery) Then Exit For
                                    Next
                                End If
                                ' Every endpoint of a discovery-using service gets an
                                ' EndpointDiscoveryBehavior. It carries XML metadata (computer,
                                ' host name, binding, port, encryption, flags, version, product)
                                ' and a scope built from the computer name, so finders can tell
                                ' hosts and endpoints apart.
                                If bUsesDiscovery Then
                                    Dim MetaData As XElement = New XElement("root")
                                    MetaData.Add(New XElement("ComServerName", MachineName.LocalMachine.ComputerName))
                                    MetaData.Add(New XElement("AccessName", uAddr.DnsSafeHost))
                                    MetaData.Add(New XElement("BindingType", CInt(ipl.BindingType).ToString))
                                    MetaData.Add(New XElement("Port", ipl.PortResolved.ToString))
                                    MetaData.Add(New XElement("EncryptionType", CInt(ipl.EncryptionTypeResolved).ToString))
                                    MetaData.Add(New XElement("ServiceConfigFlags", CInt(ComputerConfig.ServiceConfigsFlags).ToString))
                                    MetaData.Add(New XElement("AssemblyVersion", m_clsMELRADEX.AssemblyVersion))
                                    MetaData.Add(New XElement("ProductId", CInt(m_clsMELRADEX.MELRADEX_ProductId).ToString))
                                    MetaData.Add(New XElement("AgentConfigFlags", CInt(ipl.AgentConfigFlags).ToString))
                                    Dim disco As EndpointDiscoveryBehavior = New EndpointDiscoveryBehavior
                                    disco.Extensions.Add(MetaData)
                                    disco.Scopes.Add(New Uri($"http://MELRADEXServiceBase.{MachineName.LocalMachine.ComputerName}"))

                                    ' Only endpoints whose own port allows discovery, plus every
                                    ' named-pipe endpoint, are announced. The rest get the
                                    ' behavior with Enabled set to False, which keeps them out of
                                    ' discovery.
                                    If (ipl.AgentConfigFlags And AgentConfigFlags.AllowsServiceDiscovery) _
                                       OrElse ipl.BindingType = BindingTypes.NetNamedPipeBinding Then
                                        disco.Enabled = True
                                        ie.Behaviors.Add(disco)
                                        If m_clsMELRADEX.cMELRADEXLog.LogIsActive Then
                                            m_clsMELRADEX.cMELRADEXLog.InsertMsg($"Added discovery behavior for AccessName={uAddr.DnsSafeHost}, BindingType={ipl.BindingType}, Port={ipl.PortResolved}, EncryptionType={ipl.EncryptionTypeResolved}")
                                        End If
                                    Else
                                        disco.Enabled = False
                                        ie.Behaviors.Add(disco)
                                        If m_clsMELRADEX.cMELRADEXLog.LogIsActive Then
                                            m_clsMELRADEX.cMELRADEXLog.InsertMsg($"Disabling discovery behavior for AccessName={uAddr.DnsSafeHost}, BindingType={ipl.BindingType}, Port={ipl.PortResolved}, EncryptionType={ipl.EncryptionTypeResolved}")
                                        End If
                                    End If
                                End If
                            Else
                                Dim iep As ServiceEndpoint = m_ServiceHost.AddServiceEndpoint(UdpServiceContractType, b, uAddr.ToString & sAddr)
                            End If
                        Next
                    End If
                End With
            Next
            ' Anonymous Windows logons are accepted, and Windows group membership is not added to
            ' the caller's identity.
            m_ServiceHost.Credentials.WindowsAuthentication.AllowAnonymousLogons = True
            m_ServiceHost.Credentials.WindowsAuthentication.IncludeWindowsGroups = False

            ' The certificate comes from the Shared field that FindOrCreateCert filled. Issued
            ' tokens are neither chain-validated nor revocation-checked.
            If bUsesTransportCertEncrypt Then
                m_ServiceHost.Credentials.ServiceCertificate.Certificate = ServerCert

                m_ServiceHost.Credentials.IssuedTokenAuthentication.CertificateValidationMode = X509CertificateValidationMode.None
                m_ServiceHost.Credentials.IssuedTokenAuthentication.RevocationMode = X509RevocationMode.NoCheck
                m_ServiceHost.Credentials.IssuedTokenAuthentication.TrustedStoreLocation = StoreLocation.LocalMachine
                m_clsMELRADEX.cMELRADEXLog.InsertMsg("Credentials.ServiceCertificate.Certificate set")
            End If
            ' Host-level discovery: the host answers UDP discovery probes and announces its
            ' endpoints over UDP. It is added only when at least one listen port allowed
            ' discovery.
            If bUsesDiscovery Then
                If m_clsMELRADEX.cMELRADEXLog.LogIsActive Then
                    m_clsMELRADEX.cMELRADEXLog.InsertMsg("Adding discovery behavior to host.")
                End If
                Dim discoBehavior As ServiceDiscoveryBehavior = New ServiceDiscoveryBehavior()
                m_ServiceHost.Description.Behaviors.Add(discoBehavior)
                Dim announcementEndpoint As UdpAnnouncementEndpoint = New UdpAnnouncementEndpoint()
                discoBehavior.AnnouncementEndpoints.Add(announcementEndpoint)
                ServiceHost.Description.Endpoints.Add(New UdpDiscoveryEndpoint())
            End If
            If Extension IsNot Nothing Then m_ServiceHost.Extensions.Add(Extension)
            ' Open must come last, because behaviors, endpoints and credentials can no longer be
            ' changed once the host is open.
            m_ServiceHost.Open()
            ' Under Mono the host is returned only after WaitForListenerLoops, so an immediate
            ' Close cannot arrive before the accept loops have started.
            If Type.GetType("Mono.Runtime") IsNot Nothing Then WaitForListenerLoops()
            Return m_ServiceHost
        Catch ex As Exception
            ' The message logged to the event log is read back from MELRADEXErr_LastException,
            ' which the attach above sets on the instance assigned to cSPI.
            SPI_AssertErrAttach(ex, "Unexpected Exception" & ControlChars.NewLine & ex.ToString)
            Using oSPIW = New SPIBaseW(m_clsMELRADEX)
                oSPIW.SPI_LogEvent(m_clsMELRADEX.MELRADEXErr_LastException.Message, EventLogEntryType.Error)
            End Using
            Throw
        Finally
            m_clsMELRADEX.MELRADEXExit(MELRADEXEnterDepth)
        End Try
    End Function

    ''' <summary>
    ''' Mono's channel dispatcher accepts on a loop thread whose first step sets its run flag; a Close
    ''' that comes before that step is lost: the loop runs on, the Close waits its whole timeout (60 s)
    ''' and then aborts the TCP listener, whose pending accept may then crash the process ("Not
    ''' listening"). Under Mono the host is handed back once each dispatcher's loop has started.
    ''' </summary>
    Private Sub WaitForListenerLoops()
        Const Flags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        For Each HostDispatcher In m_ServiceHost.ChannelDispatchers
            ' Reads Mono's private loop_manager and its loop flag by reflection. If a field is
            ' absent the null-conditionals yield Nothing and that dispatcher is skipped instead of
            ' failing.
            Dim LoopManager = HostDispatcher.GetType.GetField("loop_manager", Flags)?.GetValue(HostDispatcher)
            Dim LoopStarted = LoopManager?.GetType.GetField("loop", Flags)
            ' Waits at most 10000 ms per dispatcher and then moves on whether or not the flag was
            ' set; no timeout error is raised.
            If LoopStarted IsNot Nothing Then SpinWait.SpinUntil(Function() CBool(LoopStarted.GetValue(LoopManager)), 10000)
        Next
    End Sub

    ''' <summary>
    ''' Sets WCF performance counters to All in the executable's configuration file and saves the
    ''' file. A failure is only logged as an Information event and never thrown to the caller.
    ''' </summary>
    Protected Sub EnablePerformanceCounters()
        Dim MELRADEXEnterDepth As Integer
        Try
            MELRADEXEnterDepth = m_clsMELRADEX.MELRADEXEnter(ModuleName & ".EnablePerformanceCounters")
            Dim config As System.Configuration.Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
            'Diagnostic, MessageLogging, PerformanceCounters, WmiProviderEnabled, EventLogging
            Dim ServiceModelSectionGroup = System.ServiceModel.Configuration.ServiceModelSectionGroup.GetSectionGroup(config)
            ServiceModelSectionGroup.Diagnostic.PerformanceCounters = System.ServiceModel.Diagnostics.PerformanceCounterScope.All
            config.Save()
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "Performance Counters may be corrupted. " & ControlChars.NewLine & ex.ToString)
            Using oSPIW = New SPIBaseW(m_clsMELRADEX)
                oSPIW.SPI_LogEvent(m_clsMELRADEX.MELRADEXErr_LastException.Message,
                                   EventLogEntryType.Information)
            End Using
        Finally
            m_clsMELRADEX.MELRADEXExit(MELRADEXEnterDepth)
        End Try
    End Sub

    ''' <summary>
    ''' Each host event handler sets LogTaskId to the service name first, so its log line is tagged
    ''' with the service that raised it.
    ''' </summary>
    Private Sub m_ServiceHost_Closed(sender As Object, e As EventArgs) Handles m_ServiceHost.Closed
        m_clsMELRADEX.LogTaskId = ServiceName
        m_clsMELRADEX.cMELRADEXLog.InsertMsg("m_ServiceHost_Closed")
    End Sub
    Private Sub m_ServiceHost_Closing(sender As Object, e As EventArgs) Handles m_ServiceHost.Closing
        m_clsMELRADEX.LogTaskId = ServiceName
        m_clsMELRADEX.cMELRADEXLog.InsertMsg("m_ServiceHost_Closing")
    End Sub
    ''' <summary>
    ''' A faulted host is reported as an Error event through a MELRADEXException. Nothing here
    ''' closes, aborts or restarts the host.
    ''' </summary>
    Private Sub m_ServiceHost_Faulted(sender As Object, e As EventArgs) Handles m_ServiceHost.Faulted
        m_clsMELRADEX.LogTaskId = ServiceName
        Dim ex = New MELRADEXException(m_clsMELRADEX, True, Nothing, 0, $"m_ServiceHost_Faulted ServiceName={ServiceName}", MELRADEXBase.EventSeverity.Error, MELRADEXBase.EventCategory.Service, "")
        Using oSPIW = New SPIBaseW(m_clsMELRADEX)
            oSPIW.SPI_LogEvent(ex.Message, EventLogEntryType.Error)
        End Using
    End Sub
    Private Sub m_ServiceHost_Opened(sender As Object, e As EventArgs) Handles m_ServiceHost.Opened
        m_clsMELRADEX.LogTaskId = ServiceName
        m_clsMELRADEX.cMELRADEXLog.InsertMsg("m_ServiceHost_Opened")
    End Sub
    Private Sub m_ServiceHost_Opening(sender As Object, e As EventArgs) Handles m_ServiceHost.Opening
        m_clsMELRADEX.LogTaskId = ServiceName
        m_clsMELRADEX.cMELRADEXLog.InsertMsg("m_ServiceHost_Opening")
    End Sub
    ''' <summary>
    ''' Logs the whole unhandled message text and, when present, the sender's type.
    ''' </summary>
    Private Sub m_ServiceHost_UnknownMessageReceived(sender As Object, e As System.ServiceModel.UnknownMessageReceivedEventArgs) Handles m_ServiceHost.UnknownMessageReceived

        m_clsMELRADEX.LogTaskId = ServiceName
        m_clsMELRADEX.cMELRADEXLog.InsertMsg("m_ServiceHost_UnknownMessageReceived " & e.Message.ToString)
        If sender IsNot Nothing Then m_clsMELRADEX.cMELRADEXLog.InsertMsg("sender.GetType=" & sender.GetType.ToString)
    End Sub

    ''' <summary>
    ''' Loads the Shared server certificate and its public and private key XML. It returns Nothing
    ''' on success or a MELRADEXException describing the failure, and nothing is thrown.
    ''' FindByTimeNotYetValid is used as a request for create-if-missing: the lookup is then by a
    ''' fixed subject, expired certificates are kept, and a self-signed one is made when none is
    ''' found.
    ''' </summary>
    Public Shared Function FindOrCreateCert(clsMELRADEX As MELRADEXBase, CertFindType As X509FindType, CertMatchValue As String) As MELRADEXException
        Dim MELRADEXEnterDepth As Integer
        Dim clsMELRADEXLicense = New SPILicense(clsMELRADEX)
        Dim RetEx As MELRADEXException = Nothing
        Try
            MELRADEXEnterDepth = clsMELRADEX.MELRADEXEnter("MELRADEXServiceBase.FindOrCreateCert")
            ' Cleared first so that any failed path leaves the private key empty rather than
            ' holding an earlier certificate's key.
            ServerCertPrivateKey = ""
            Dim bServerCertExpected As Boolean = False
            If CertFindType = X509FindType.FindByTimeNotYetValid Then
                bServerCertExpected = True
                CertFindType = X509FindType.FindBySubjectDistinguishedName
                CertMatchValue = "CN=SureSyncSSL, O=BravaDor"
            End If
            Dim ii As Integer
            ' The counter is also advanced inside the body before each Continue For, so each retry
            ' jumps it by two. Example: not found on pass 1, so ii goes to 2, sleep 2 s, the loop
            ' makes it 3, then the second and last search runs.
            For ii = 1 To 3
                Dim x509Collection As X509Certificate2Collection = CertificateCreator.FindCerts(StoreLocation.LocalMachine, CertMatchValue, CertFindType)
                _ServerCert = Nothing
                If x509Collection IsNot Nothing Then
                    Dim dExpire As Date = MELRADEXBase.DBDateZero
                    For Each c2 As X509Certificate2 In x509Collection
                        ' Of all matches, the one with the latest NotAfter wins. DBDateZero as the
                        ' start means any real expiry date beats it.
                        If c2.NotAfter > dExpire Then
                            _ServerCert = c2
                            dExpire = c2.NotAfter
                        End If
                    Next
                    ' Unless create-if-missing was asked for, the newest match being already
                    ' expired counts the same as no match.
                    If _ServerCert IsNot Nothing AndAlso bServerCertExpected = False AndAlso _ServerCert.NotAfter < Now Then
                        _ServerCert = Nothing
                    End If
                End If
                If _ServerCert Is Nothing Then
                    ServerCertPublicKey = ""
                    ' With no create-if-missing request, a miss on the first pass is retried once
                    ' after 2 s. A miss after that returns a Warning-severity exception.
                    If bServerCertExpected = False Then
                        If ii = 1 Then
                            ii += 1
                            Thread.Sleep(2000)
                            Continue For
                        End If
                        RetEx = New MELRADEXException(clsMELRADEX, Nothing, 0,
                                            $"Failed to find encryption certificate with CertFindType={CertFindType} and  CertMatchValue={CertMatchValue}. ",
                                            MELRADEXBase.EventSeverity.Warning,
                                            MELRADEXBase.EventCategory.Certificate, "")
                        Exit For
                    End If
                    ' The new certificate goes into the local computer's personal store, valid
                    ' from two days ago until 20 years from now, so clock skew between machines
                    ' does not make it not-yet-valid.
                    _ServerCert = CertificateCreator.CreateSelfSignCertificate(certSubjectName:=New X500DistinguishedName(CertMatchValue),
                                     startTime:=DateTime.UtcNow.AddDays(-2),
                                     endTime:=DateTime.UtcNow.AddYears(20),
                                     certStroreLocations:=CertificateCreator.CertStoreLocations.CurrentComputerPersonal,
                                     keyContainerName:="SureSync Encrypt")
                End If
                Try
                    ServerCertPublicKey = ServerCert.PublicKey.Key.ToXmlString(False)
                    ' A certificate without an accessible private key is retried after 2 s while
                    ' ii is below 3. On the last pass the missing key reaches the Catch, which
                    ' builds the returned exception.
                    If ServerCert.PrivateKey Is Nothing AndAlso ii < 3 Then
                        ii += 1
                        Thread.Sleep(2000)
                        Continue For
                    End If
                    ServerCertPrivateKey = ServerCert.PrivateKey.ToXmlString(True)
                    RetEx = Nothing
                    Exit For
                Catch ex As Exception 'In case of problem certificate
                    SPI_AssertErrAttach(ex)
                    ServerCertPrivateKey = ""
                    ' Only a failure on the last pass sets the result. Earlier failures leave
                    ' RetEx as Nothing, so the loop goes on to the next pass.
                    If ii > 2 Then
                        RetEx = New MELRADEXException(clsMELRADEX, ex,
                                            Desc:=$"Cannot access certificate private key with CertFindType={CertFindType} and  CertMatchValue={CertMatchValue}. ",
                                            EventSeverity:=If(bServerCertExpected, MELRADEXBase.EventSeverity.Information, MELRADEXBase.EventSeverity.Warning),
                                            EventCategory:=MELRADEXBase.EventCategory.Certificate)
                    End If
                End Try
                ' Loop exits: any pending error, or the successful Exit For above with both keys
                ' read.
                If RetEx IsNot Nothing Then Exit For
                If _ServerCert IsNot Nothing Then
                    If bServerCertExpected Then
                        ' In create-if-missing mode, a certificate whose keys could not be read is
                        ' removed from the LocalMachine My store. The next pass then finds nothing
                        ' and creates a fresh one. A failed removal is attached and not thrown.
                        If Len(ServerCertPrivateKey) = 0 OrElse Len(ServerCertPublicKey) = 0 Then
                            Try
                                Dim problemCert As X509Certificate2 = _ServerCert
                                _ServerCert = Nothing
                                Dim store = New X509Store(StoreName.My, StoreLocation.LocalMachine)
                                store.Open(OpenFlags.ReadWrite Or OpenFlags.OpenExistingOnly)
                                Try
                                    store.Remove(problemCert)
                                Finally
                                    store.Close()
                                End Try
                            Catch ex As Exception
                                SPI_AssertErrAttach(ex, $"Unable to delete problem certificate. ")
                            End Try
                        End If
                    End If

                End If
            Next
        Catch ex As Exception
            ' Any unexpected error becomes an Information-severity result, and the private key is
            ' cleared again.
            RetEx = New MELRADEXException(clsMELRADEX, ex,
                                Desc:="Failed to find or create encryption certificate. ",
                                EventSeverity:=MELRADEXBase.EventSeverity.Information,
                                EventCategory:=MELRADEXBase.EventCategory.Certificate)
            ServerCertPrivateKey = ""
        Finally
            clsMELRADEXLicense.Dispose()
            clsMELRADEXLicense = Nothing
            clsMELRADEX.MELRADEXExit(MELRADEXEnterDepth)
        End Try
        ' Nothing means the certificate and both key strings are ready for StartService and for
        ' readers of the key properties.
        Return RetEx
    End Function
    Protected Shared ReadOnly Property ServerCert As X509Certificate2
        Get
            Return _ServerCert
        End Get
    End Property
    ''' <summary>
    ''' Shared, so one value serves every service in the process. FindOrCreateCert empties it
    ''' whenever no usable private key was read.
    ''' </summary>
    Protected Shared Property ServerCertPrivateKey As String
        Get
            Return _ServerCertPrivateKey
        End Get
        Set(value As String)
            _ServerCertPrivateKey = value
        End Set
    End Property

    Protected Shared Property ServerCertPublicKey As String
        Get
            Return _ServerCertPublicKey
        End Get
        Set(value As String)
            _ServerCertPublicKey = value
        End Set
    End Property


End Class
