Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' The set of agent connections: one item per computer, found by name whatever its case, and the
''' status connection made over the connection the configuration gives (a status service hosted here).
''' </summary>
Public Class ComServiceSetTests
    Implements IDisposable

    Private ReadOnly m_Folder As String = Path.Combine(Path.GetTempPath(), "ComServiceSetTests" & Guid.NewGuid.ToString("N"))
    Private ReadOnly m_cSPI As New MELRADEXBase("ComServiceSetTests", MELRADEXBase.ProductIds.Undefined, "1.0", "1.0")
    Private ReadOnly m_Config As ValriRia

    Public Sub New()
        m_Config = New ValriRia(m_cSPI)
        m_Config.ConfigPath = Path.Combine(m_Folder, "Config.xml")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(m_Folder) Then Directory.Delete(m_Folder, True)
    End Sub

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim Port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return Port
    End Function

    <Fact>
    Public Sub FindOrCreate_OneItemPerComputer()
        Using ServiceSet As New ComServiceSet(m_cSPI, m_Config)
            Assert.Null(ServiceSet.FindServiceByComputerName("AgentA"))
            Dim a = ServiceSet.FindOrCreateServiceItem("AgentA")
            Assert.Same(a, ServiceSet.FindOrCreateServiceItem("agenta"))
            Assert.Same(a, ServiceSet.FindServiceByComputerName("AGENTA"))
            Assert.Null(ServiceSet.FindServiceByComputerName("AgentB"))
            Dim Found As ComServiceItem = Nothing
            Assert.True(ServiceSet.TryGetValue(a.ComServerGuid, Found))
            Assert.Same(a, Found)
            ' The computer gets its configuration with the default TCP connection.
            Dim Config = m_Config.ServiceConfigList.Single(Function(s) s.ComputerNameUpper = "AGENTA")
            Assert.Equal(BindingTypes.NetTcp, a.ComputerConfig.ListenPorts.Single.BindingType)
            Assert.Equal(Config.ServiceConfigId, a.ServiceConfigId)
            Assert.False(a.OnLocalMachine)
            Assert.True(ServiceSet.LocalServiceItem.OnLocalMachine)
            Assert.Equal(2, ServiceSet.Count)

            ServiceSet.RemoveComServiceItem(a)
            Assert.Null(ServiceSet.FindServiceByComputerName("AgentA"))
            Dim b = ServiceSet.FindOrCreateServiceItem("AgentA")
            Assert.NotEqual(a.ComServerGuid, b.ComServerGuid)
        End Using
    End Sub

    <Fact>
    Public Sub StatusConnect_FailsWhereNothingListens()
        m_Config.InitServiceConfig2(False, True)
        m_Config.FindOrCreateServiceConfig("Silent", "localhost", AgentConfig_Flags.None, BindingTypes.NetTcp, EncryptionTypes.None, FreePort)
        Using ServiceSet As New ComServiceSet(m_cSPI, m_Config)
            Dim Item = ServiceSet.FindOrCreateServiceItem("Silent")
            Dim ex As MELRADEXException = Nothing
            Assert.False(Item.StatusConnectToService(ex))
            Assert.NotNull(ex)
            Assert.Contains("Connection to MELRADEXStatus at localhost", ex.Message)
            Assert.False(Item.StatusConnected)
        End Using
    End Sub

    <Fact>
    Public Sub StatusCommand_ReachesTheServiceAndComesBack()
        m_Config.InitServiceConfig2(False, True)
        Dim Port = FreePort()
        Dim Svc = m_Config.FindOrCreateServiceConfig("Agent1", "localhost", AgentConfig_Flags.None, BindingTypes.NetTcp, EncryptionTypes.None, Port)
        Dim Conn = Svc.ListenPorts.Single
        Dim Host As New ServiceHost(GetType(EchoStatus))
        Host.AddServiceEndpoint(GetType(ISPIStatus), m_Config.CreateBinding(BindingTypes.NetTcp, EncryptionTypes.None, 0, True), Conn.EndpointAddress(m_Config.ServiceName_StatusService))
        Host.Open()
        Try
            Using ServiceSet As New ComServiceSet(m_cSPI, m_Config)
                Dim Received As New Threading.ManualResetEventSlim(False)
                Dim Echo As CommandRequest = Nothing
                AddHandler ServiceSet.StatusCommand, Sub(r, id)
                                                         Echo = r
                                                         Received.Set()
                                                     End Sub
                Dim Item = ServiceSet.FindOrCreateServiceItem("AGENT1")
                Dim ex As MELRADEXException = Nothing
                Assert.True(Item.StatusConnectToService(ex), If(ex Is Nothing, "", ex.Message))
                Assert.True(Item.StatusConnected)
                Dim Req As New CommandRequest With {.CommandType = CommandRequest.CommandTypes.StatusPublish, .RequestorMachine = "Tester"}
                Item.StatusSendCommand(Req)
                Assert.True(Received.Wait(TimeSpan.FromSeconds(30)))
                Assert.Equal(Req.RequestId, Echo.RequestId)
                Assert.Equal("Tester", Echo.RequestorMachine)
                Item.DropConnections(False, False, False, "")
                Assert.False(Item.StatusConnected)
            End Using
        Finally
            Host.Abort()
        End Try
    End Sub
End Class

''' <summary>A status service that sends each command straight back to the caller.</summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerSession, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class EchoStatus
    Implements ISPIStatus

    Public Function SendCommand(CommandRequest As CommandRequest) As MELRADEXExceptionData Implements ISPIStatus.SendCommand
        Dim Callback = OperationContext.Current.GetCallbackChannel(Of ISPIStatusCallback)()
        Threading.Tasks.Task.Run(Sub() Callback.CallbackCommand(CommandRequest, Guid.Empty))
        Return Nothing
    End Function
    Public Function GetServiceStatus(JobId As Guid, ProgramType As Integer, RequestorMachine As String, ClientVersionString As String, ClientFlags As Integer) As StatusServiceStatus Implements ISPIStatus.GetServiceStatus
        Return New StatusServiceStatus With {.ServiceVersionString = "1.0"}
    End Function
    Public Function Publish(PublisherInfo As PublisherInfo) As MELRADEXExceptionData Implements ISPIStatus.Publish
        Throw New NotSupportedException
    End Function
    Public Function Subscribe(Request As SubscribeRequest) As MELRADEXExceptionData Implements ISPIStatus.Subscribe
        Throw New NotSupportedException
    End Function
    Public Function SendCommandCompletion(CommandResponse As CommandRequest) As MELRADEXExceptionData Implements ISPIStatus.SendCommandCompletion
        Throw New NotSupportedException
    End Function
    Public Function TraceRequest(Request As RequestTrace) As MELRADEXExceptionData Implements ISPIStatus.TraceRequest
        Return Nothing
    End Function
    Public Function SendConfiguration(Config As String) As MELRADEXExceptionData Implements ISPIStatus.SendConfiguration
        Throw New NotSupportedException
    End Function
    Public Function GetConfiguration(Options As Integer) As String Implements ISPIStatus.GetConfiguration
        Throw New NotSupportedException
    End Function
    Public Sub RestartService(AuthKey As String) Implements ISPIStatus.RestartService
        Throw New NotSupportedException
    End Sub
    Public Function MergeConfig(ConnectionDB As String, JobDisplayId As String, Options As Integer) As MELRADEXExceptionData Implements ISPIStatus.MergeConfig
        Throw New NotSupportedException
    End Function
    Public Sub SendSPISerialized(MELRADEXSerialized As MELRADEXSerialized) Implements ISPIStatus.SendSPISerialized
        Throw New NotSupportedException
    End Sub
    Public Function SendSPISerializedWithReply(MELRADEXSerialized As MELRADEXSerialized) As MELRADEXSerialized Implements ISPIStatus.SendSPISerializedWithReply
        Throw New NotSupportedException
    End Function
    Public Function GetStatusOperationContext(MachineNameUpper As String) As OperationContext Implements ISPIStatus.GetStatusOperationContext
        Return Nothing
    End Function
End Class
