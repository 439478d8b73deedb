''' <summary>
''' The agent's start (SPIComService.OnStart): the status, journal and file I/O services open on the
''' endpoints that clients of the listen connection are sent to.
''' </summary>
<Collection("SPIComService")>
Public Class StartTests
    Implements IDisposable

    Private ReadOnly m_Service As New SyncAgent.SPIComService
    Private ReadOnly m_Folder As String = Path.Combine(Path.GetTempPath(), "SyncAgentStart" & Guid.NewGuid.ToString("N")) & Path.DirectorySeparatorChar
    Private m_ConfigPath As String
    Private m_ConfigFound As Byte()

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
        ' The agent reads the machine's configuration file: for the test it holds one plain TCP listen
        ' connection, and what it held before is put back afterwards.
        Dim cSPI = CType(GetType(SyncAgent.SPIComService).Assembly.GetTypes.Single(Function(t) t.Name = "SPICommonSource").GetProperty("cSPI", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), MELRADEXBase)
        Dim Config As New ValriRia(cSPI)
        m_ConfigPath = Config.ConfigPath
        If File.Exists(m_ConfigPath) Then m_ConfigFound = File.ReadAllBytes(m_ConfigPath) : File.Delete(m_ConfigPath)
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
        If Directory.Exists(m_Folder) Then Directory.Delete(m_Folder, True)
        If m_ConfigFound IsNot Nothing Then
            File.WriteAllBytes(m_ConfigPath, m_ConfigFound)
        ElseIf m_ConfigPath IsNot Nothing AndAlso File.Exists(m_ConfigPath) Then
            File.Delete(m_ConfigPath)
        End If
    End Sub
End Class
