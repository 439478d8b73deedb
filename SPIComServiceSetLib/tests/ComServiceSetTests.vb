Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' The set of agent connections: one item per computer, found by name whatever its case, and the
''' status connection made over the connection the configuration gives (the status service itself is
''' tested through 001's service, as the agent hosts it).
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
End Class
