Imports System.IO

''' <summary>
''' The local configuration as the programs use it: kept in its XML file, merged from another
''' machine's configuration, and turned into the addresses the agent services are reached at.
''' </summary>
Public Class ValriRiaTests
    Implements IDisposable

    Private ReadOnly m_Folder As String = Path.Combine(Path.GetTempPath(), "ValriRiaTests" & Guid.NewGuid.ToString("N"))
    Private ReadOnly m_cSPI As New MELRADEXBase("ValriRiaTests", MELRADEXBase.ProductIds.Undefined, "1.0", "1.0")
    Private ReadOnly m_Local As String = SPIStdBaseWLib.MachineName.LocalMachine.ComputerName

    Private Function NewConfig() As ValriRia
        Dim v As New ValriRia(m_cSPI)
        v.ConfigPath = Path.Combine(m_Folder, "Config.xml")
        v.InitServiceConfig2(False, True)
        Return v
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(m_Folder) Then Directory.Delete(m_Folder, True)
    End Sub

    ''' <summary>A test on the machine's own configuration file, which is put back as it was afterwards.</summary>
    Private Shared Sub OnMachineConfig(Test As Action)
        Dim MachinePath = New ValriRia(Nothing).ConfigPath
        Dim Found = If(File.Exists(MachinePath), File.ReadAllBytes(MachinePath), Nothing)
        Try
            If Found IsNot Nothing Then File.Delete(MachinePath)
            Test()
        Finally
            If Found IsNot Nothing Then
                File.WriteAllBytes(MachinePath, Found)
            ElseIf File.Exists(MachinePath) Then
                File.Delete(MachinePath)
            End If
        End Try
    End Sub

    <Fact>
    Public Sub Connection_SavedAsTheConfigurationWindowSavesIt_IsTheOneEveryProgramReads()
        OnMachineConfig(
            Sub()
                ' The configuration window (006) loads the configuration (its defaults written at once),
                ' adds a listen connection, edits and saves it, then removes the defaults and saves.
                Dim Window As New ValriRia(New MELRADEXBase("MELRADEXComService", MELRADEXBase.ProductIds.Agent6, "1.0", "1.0"), MELRADEXBase.ProductIds.None)
                Window.ForLocalConfigUtility = True
                Window.InitServiceConfig2(False, True)
                Dim Local = Window.FindOrCreateServiceConfig(m_Local, "")
                Window.WriteXMLDatabase()
                Dim Added = Window.FindOrCreateServiceConfig(m_Local.ToUpperInvariant, "").AddConnection
                Added.AccessName = "127.0.0.1"
                Added.Port = 9133
                Added.EncryptionType = EncryptionTypes.None
                Added.Flags = Added.Flags And Not AgentConfig_Flags.UserHasHitCancelOnFirstConnectPopup
                Local.Flags = Local.Flags Or Server_ServiceConfigsFlags.UseUniqueListenPorts2
                Window.WriteXMLDatabase()
                For Each Defaulted In Local.ListenPorts.Where(Function(c) c IsNot Added).ToList
                    Local.DeleteConnection(Defaulted.AgentConfigId)
                Next
                Window.WriteXMLDatabase()

                ' The agent (003) and the desktop, each under its own product, read that connection.
                For Each Product In {"SPIComService", "Desktop"}
                    Dim Reader As New ValriRia(New MELRADEXBase(Product, MELRADEXBase.ProductIds.Undefined, "1.0", "1.0"))
                    Reader.InitServiceConfig2(True, True)
                    Dim Computer = Reader.FindOrCreateComputerConfig(m_Local)
                    Assert.Equal({New Uri("net.tcp://127.0.0.1:9133/")}, Computer.BaseAddresses(Reader.ServiceName_StatusService, False))
                    Assert.Equal(Added.AgentConfigId, Computer.DestExchangeConfig.AgentConfigId)
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub Configuration_WrittenAndReadBack()
        Dim v = NewConfig()
        ' A new configuration holds the local machine with its default connections.
        Dim Local = v.FindOrCreateServiceConfig(m_Local, "")
        Assert.Contains(Local.ListenPorts, Function(c) c.BindingType = BindingTypes.NetTcp AndAlso c.Port = 0)
        Assert.Contains(Local.ListenPorts, Function(c) c.BindingType = BindingTypes.NetNamedPipe)
        Local.TracePath = "/var/trace"
        Local.TraceIO = True
        Dim Added = Local.AddConnection
        Added.Port = 9100
        Added.AccessName = "agent.example"
        Added.EncryptionType = EncryptionTypes.TripleDes
        Dim Remote = v.FindOrCreateServiceConfig("Remote1", "remote1.example", AgentConfig_Flags.Scheduler, BindingTypes.HTTP, EncryptionTypes.None, 8080, Server_ServiceConfigsFlags.Scheduler)
        Assert.True(v.DBHasChanges)
        v.WriteXMLDatabase()
        Assert.False(v.DBHasChanges)
        Assert.True(File.Exists(v.ConfigPath))

        Dim r = NewConfig()
        Assert.False(r.DBHasChanges)
        Assert.Equal(2, r.ServiceConfigList.Count)
        Dim Local2 = r.FindOrCreateComputerConfig(m_Local.ToLowerInvariant)
        Assert.Equal(Local.ServiceConfigId, Local2.ServiceConfigId)
        Assert.Equal("/var/trace", Local2.TracePath)
        Assert.True(Local2.TraceIO)
        Dim Added2 = Local2.ListenPorts.Single(Function(c) c.AgentConfigId = Added.AgentConfigId)
        Assert.Equal(9100, Added2.PortResolved)
        Assert.Equal("agent.example", Added2.AccessName)
        Assert.Equal(EncryptionTypes.TripleDes, Added2.EncryptionType)
        Dim Remote2 = r.FindOrCreateServiceConfig("REMOTE1", "")
        Assert.True(Remote2.HasScheduler)
        Dim Http = Remote2.ListenPorts.Single
        Assert.Equal(BindingTypes.HTTP, Http.BindingType)
        Assert.Equal("remote1.example", Http.AccessName)
        ' Asking again for the same connection adds none.
        r.FindOrCreateServiceConfig("Remote1", "remote1.example", AgentConfig_Flags.Scheduler, BindingTypes.HTTP, EncryptionTypes.None, 8080)
        Assert.False(r.DBHasChanges)
    End Sub

    <Fact>
    Public Sub Changes_DiscardedOrDeleted()
        Dim v = NewConfig()
        Dim Local = v.FindOrCreateServiceConfig(m_Local, "")
        v.WriteXMLDatabase()
        Dim Before = Local.ListenPorts.Count
        Local.AddConnection()
        Local.TracePath = "changed"
        v.DiscardChanges()
        Assert.False(v.DBHasChanges)
        Assert.Equal(Before, Local.ListenPorts.Count)
        Assert.Equal("", Local.TracePath)

        ' Deleting a service takes its listen connections and the connections to it along.
        Dim Remote = v.FindOrCreateServiceConfig("Remote2", "")
        Dim ds = v.CloneConfigDataset
        Dim c = ds.AgentConnections.NewAgentConnectionsRow
        c.ConnectionId = Guid.NewGuid
        c.SourceServiceConfigId = Local.ServiceConfigId
        c.DestServiceConfigId = Remote.ServiceConfigId
        c.RouteServiceConfigId = Remote.ServiceConfigId
        c.RouteAgentConfigId = Remote.ListenPorts(0).AgentConfigId
        ds.AgentConnections.AddAgentConnectionsRow(c)
        v.ReplaceDataset(ds)
        Assert.Equal(1, v.CloneConfigDataset.AgentConnections.Count)
        v.DeleteServiceConfig(v.FindOrCreateServiceConfig("Remote2", "").ServiceConfigId)
        Dim After = v.CloneConfigDataset
        Assert.Equal(0, After.AgentConnections.Count)
        Assert.DoesNotContain(After.ServiceConfigs, Function(s) s.ComputerName = "Remote2")
        Assert.DoesNotContain(After.AgentConfigs, Function(a) a.ServiceConfigId = Remote.ServiceConfigId)
    End Sub

    <Fact>
    Public Sub BaseUri_ByBinding()
        Dim v = NewConfig()
        Dim Svc = v.FindOrCreateServiceConfig("Host1", "")
        Dim c = Svc.ListenPorts.Single
        ' TCP without a port: the default TCP port; the service name and encryption number follow.
        Assert.Equal(New Uri("net.tcp://Host1:9033/"), c.BaseUri)
        Assert.Equal("net.tcp://host1:9033/MELRADEXStatus" & CInt(ConnectionConfig.DefaultEncryptionType).ToString, c.EndpointAddress(v.ServiceName_StatusService).ToString)
        c.Port = 9200
        c.AccessName = "host1.example"
        Assert.Equal(New Uri("net.tcp://host1.example:9200/"), c.BaseUri)
        c.BindingType = BindingTypes.wcf_WSDualHttpBinding
        c.Port = 0
        Assert.Equal(New Uri("http://host1.example:80/"), c.BaseUri)
        c.BindingType = BindingTypes.NetNamedPipe
        c.EncryptionType = EncryptionTypes.None
        Assert.Equal(New Uri("net.pipe://localhost/"), c.BaseUri)
        Assert.Equal("net.pipe://localhost/FileIOService255", c.EndpointAddress(v.ServiceName_FileIOService).ToString)
        c.BindingType = CType(99, BindingTypes)
        Assert.Throws(Of ApplicationException)(Function() c.BaseUri)
    End Sub

    <Fact>
    Public Sub Merge_TakesRemoteServices_KeepsLocalListeners()
        Dim Sender = NewConfig()
        Sender.ConfigPath = Path.Combine(m_Folder, "Sender.xml")
        Dim SenderLocal = Sender.FindOrCreateServiceConfig(m_Local, "")
        SenderLocal.ListenPorts(0).Port = 1234
        Sender.FindOrCreateServiceConfig("Remote3", "remote3.example", 0, BindingTypes.NetTcp, EncryptionTypes.None, 9300)
        Dim Xml = Sender.CloneDBtoXML("", "", New String() {m_Local, "REMOTE3"})

        Dim Receiver = NewConfig()
        Dim LocalPorts = Receiver.FindOrCreateServiceConfig(m_Local, "").ListenPorts.Select(Function(c) c.Port).ToList
        Dim ds = Receiver.ReadAndValidateDB(Xml, True)
        Assert.True(Receiver.MergeConfiguration(ds, "Sender"))
        Dim Remote = Receiver.ServiceConfigList.Single(Function(s) s.ComputerNameUpper = "REMOTE3")
        Assert.Equal(9300, Remote.ListenPorts.Single.Port)
        Assert.Equal(LocalPorts, Receiver.FindOrCreateServiceConfig(m_Local, "").ListenPorts.Select(Function(c) c.Port).ToList)
        ' The merge was written to the file; the same configuration again changes nothing.
        Assert.True(File.Exists(Receiver.ConfigPath))
        Assert.False(Receiver.MergeConfiguration(Receiver.ReadAndValidateDB(Xml, True), "Sender"))
    End Sub

    <Fact>
    Public Sub Validate_DropsOrphansAndDuplicates()
        Dim v = NewConfig()
        Dim ds As New DBAgentConfig
        ds.EnforceConstraints = False
        For Each Name In {"Dup", "DUP", ""}
            Dim s = ds.ServiceConfigs.NewServiceConfigsRow
            s.ServiceConfigId = Guid.NewGuid
            s.ComputerName = Name
            ds.ServiceConfigs.AddServiceConfigsRow(s)
        Next
        Dim a = ds.AgentConfigs.NewAgentConfigsRow
        a.AgentConfigId = Guid.NewGuid
        a.ServiceConfigId = Guid.NewGuid
        ds.AgentConfigs.AddAgentConfigsRow(a)
        Dim Errs = v.ValidateConfigDB(ds)
        ds.AcceptChanges()
        Assert.Equal(3, Errs.Count)
        Assert.Equal("Dup", ds.ServiceConfigs.Single.ComputerName)
        Assert.Empty(ds.AgentConfigs)
    End Sub
End Class
