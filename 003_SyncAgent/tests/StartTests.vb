''' <summary>
''' The agent's start (SPIComService.OnStart): the status, journal and file I/O services open on the
''' endpoints that clients of the listen connection are sent to.
''' </summary>
<Collection("SPIComService")>
Public Class StartTests
    Implements IDisposable

    Private ReadOnly m_Service As New SyncAgent.SPIComService
    Private ReadOnly m_Folder As String = Path.Combine(Path.GetTempPath(), "SyncAgentStart" & Guid.NewGuid.ToString("N")) & Path.DirectorySeparatorChar
    Private m_ConfigFolder As String

    Private Function Member(Name As String) As Object
        Return GetType(SyncAgent.SPIComService).GetField(Name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(m_Service)
    End Function

    ''' <summary>A port with the two after it free (under Mono the file I/O and journal services listen there).</summary>
    Private Shared Function FreePorts() As Integer
        Do
            Dim l As New TcpListener(IPAddress.Any, 0)
            l.Start()
            Dim Port = CType(l.LocalEndpoint, IPEndPoint).Port
            l.Stop()
            Try
                For Each p In {Port + 1, Port + 2}
                    Dim t As New TcpListener(IPAddress.Any, p)
                    t.Start()
                    t.Stop()
                Next
                Return Port
            Catch ex As SocketException
            End Try
        Loop
    End Function

    <Fact>
    Public Sub OnStart_OpensTheThreeServicesWhereTheirClientsAreSent()
        ' The agent reads the configuration file of its product: a product name of the test's own, with
        ' one plain TCP listen connection.
        Dim cSPI = CType(GetType(SyncAgent.SPIComService).Assembly.GetTypes.Single(Function(t) t.Name = "SPICommonSource").GetProperty("cSPI", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), MELRADEXBase)
        cSPI.ProductName = "SyncAgentTests" & Guid.NewGuid.ToString("N")
        Dim Config As New ValriRia(cSPI)
        m_ConfigFolder = Path.GetDirectoryName(Config.ConfigPath)
        Config.InitServiceConfig2(False)
        Dim Conn = Config.FindOrCreateServiceConfig(MachineName.LocalMachine.ComputerName, "localhost", AgentConfig_Flags.None, BindingTypes.NetTcp, EncryptionTypes.None, FreePorts).ListenPorts.Single
        Config.WriteXMLDatabase()

        GetType(SyncAgent.SPIComService).GetMethod("OnStart", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(m_Service, {New String() {"/P" & m_Folder}})

        For Each Name In {"m_StatusService", "m_FileJrnl", "m_FileIOService"}
            Dim Svc = CType(Member(Name), AltaNix.MELRADEXServiceBase)
            Assert.NotNull(Svc)
            Assert.Equal(CommunicationState.Opened, Svc.ServiceHost.State)
            Assert.Equal(Conn.EndpointAddress(Svc.ServiceName), Svc.ServiceHost.Description.Endpoints.Single.Address.Uri)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        GetType(SyncAgent.SPIComService).GetMethod("OnStop", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(m_Service, Nothing)
        For Each f In {m_Folder, m_ConfigFolder}
            If f IsNot Nothing AndAlso Directory.Exists(f) Then Directory.Delete(f, True)
        Next
    End Sub
End Class
