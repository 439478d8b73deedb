''' <summary>
''' StatusMon as the status programs start it: it polls the schedulers of its configuration, and
''' the status packages a scheduler's status service sends back become job items in its lists and
''' in the tree under their folder group.
''' </summary>
Public Class StatusMonTests
    Implements IDisposable

    Private ReadOnly m_Folder As String = Path.Combine(Path.GetTempPath(), "StatusMonTests" & Guid.NewGuid.ToString("N"))
    Private ReadOnly m_cSPI As New MELRADEXBase("StatusMonTests" & Guid.NewGuid.ToString("N"), MELRADEXBase.ProductIds.Undefined, "1.0", "1.0")
    Private ReadOnly m_DBGuid As Guid = Guid.NewGuid
    Private m_Host As ServiceHost
    Private m_Mon As StatusMon
    Private m_Polls As Integer

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Mon IsNot Nothing Then m_Mon.Dispose()
        If m_Host IsNot Nothing Then m_Host.Abort()
        For Each Folder In {m_Folder, Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), m_cSPI.ProductTracePrefix)}
            If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
        Next
    End Sub

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim Port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return Port
    End Function

    ''' <summary>StatusMon as 012 builds it, with one scheduler (a status service hosted here) in its configuration.</summary>
    Private Sub StartMonitor()
        m_Mon = New StatusMon(m_cSPI, "LocalTestMachine")
        Dim Config = m_Mon.ServiceSet.clsValriRia
        Config.ConfigPath = Path.Combine(m_Folder, "Config.xml")
        Dim Port = FreePort()
        Dim Svc = Config.FindOrCreateServiceConfig("Agent1", "localhost", AgentConfig_Flags.None, BindingTypes.NetTcp, EncryptionTypes.None, Port, Server_ServiceConfigsFlags.Scheduler)
        m_Host = New ServiceHost(GetType(SchedulerStatus))
        m_Host.AddServiceEndpoint(GetType(ISPIStatus), Config.CreateBinding(BindingTypes.NetTcp, EncryptionTypes.None, 0, True),
                                  Svc.ListenPorts.Single.EndpointAddress(Config.ServiceName_StatusService))
        m_Host.Open()
    End Sub

    ''' <summary>
    ''' Has the scheduler answer the next poll with these packages, polls, and waits until StatusMon
    ''' has taken them: a last package of another schedule (in another folder) marks the end.
    ''' </summary>
    Private Sub Poll(ParamArray Packages As StatusPackage())
        m_Polls += 1
        Dim Marker = Package(JobObjectStatus.Done, "", 0)
        Marker.ScheduleId = 1000 + m_Polls
        Marker.JobStatus.ScheduleId = Marker.ScheduleId
        Marker.JobStatus.JobName = "Marker" & m_Polls
        Marker.JobStatus.FolderId = 8
        Marker.JobStatus.DesktopFolderName = "Markers"
        SchedulerStatus.Packages = Packages.Concat({Marker}).ToArray
        m_Mon.AskSchedulersForJobsStatus()
        Dim Until = Date.UtcNow.AddSeconds(30)
        While Find(Marker.JobStatus.JobName) Is Nothing
            Assert.True(Date.UtcNow < Until, "the scheduler's status did not arrive")
            Threading.Thread.Sleep(50)
        End While
    End Sub

    Private Function Find(Name As String) As JobStatusItem
        SyncLock m_Mon.JobStatusItems
            Return m_Mon.JobStatusItems.FirstOrDefault(Function(i) i.ScheduleName = Name)
        End SyncLock
    End Function

    Private Function Job() As JobStatusItem
        Return Find("Nightly")
    End Function

    Private Function Package(Status As JobObjectStatus, Messages As String, FilesAdded As Integer) As StatusPackage
        Return New StatusPackage With {
            .DBGuid = m_DBGuid, .ScheduleId = 5, .JobId = Guid.NewGuid, .PublisherMachine = "agent1",
            .PublisherType = MELRADEXBase.MELRADEXProgramIds.melradexMELRADEX, .Messages = Messages,
            .JobStatus = New JobStatus With {.DBGuid = m_DBGuid, .ScheduleId = 5, .JobName = "Nightly", .JobType = SyncObjectTypes.enuSchedule,
                                             .Status = Status, .FolderId = 7, .DesktopFolderName = "Finance", .ServerName = "AGENT1"},
            .JobStatistics = New JobStatistics With {.BytesCopied = 1000, .ActiveBytesCopied = 24, .FilesAdded = FilesAdded, .FoldersAdded = 1}}
    End Function

    <Fact>
    Public Sub Poll_StatusPackageBecomesJobItemUnderItsFolderGroup()
        StartMonitor()
        Poll(Package(JobObjectStatus.Done, "Copying", 3))

        Dim Item = Job()
        Assert.Equal("Nightly", Item.ScheduleName)
        Assert.Equal(JobObjectStatus.Done, Item.JobStatus)
        Assert.Equal("Copying", Item.StatusLine1)
        Assert.StartsWith("Completed", Item.StatusLine2)
        Assert.Equal("ScheduleDoneIcon", Item.StatusIconName)
        Assert.Equal(1024, Item.BytesCopied)
        Assert.Equal(4, Item.ItemsAdded)
        Assert.True(Item.SchedulerList.ContainsKey("AGENT1"))
        Assert.Equal(m_Mon.ServiceSet.FindServiceByComputerName("Agent1").ComServerGuid, Item.ComServiceId)

        ' The job's folder becomes a group at the root of the tree, the job its child, and the
        ' group carries the job's counts.
        Dim Group = m_Mon.JobStatusRootTreeItems.Single(Function(g) g.ScheduleName = "Finance")
        Assert.True(Group.IsGroup)
        Assert.Equal("Finance", Group.ScheduleName)
        Assert.Same(Item, Group.Children.Single)
        Assert.Same(Group, Item.ParentNode)
        Assert.Equal(4, Group.ItemsAdded)
        Assert.Equal(1024, Group.BytesCopied)
    End Sub

    <Fact>
    Public Sub LaterPackages_UpdateTheJobAndItsGroup_ButNotWhileTheJobIsBusy()
        StartMonitor()
        Poll(Package(JobObjectStatus.Done, "Copying", 3))
        Dim Item = Job()
        Dim Group = Item.ParentNode

        ' A finished run's package updates the same item, and the group follows by the difference.
        Poll(Package(JobObjectStatus.Waiting, "Scanned", 9))
        Assert.Same(Item, Job())
        Assert.Equal("Scanned", Item.StatusLine1)
        Assert.Equal(10, Item.ItemsAdded)
        Assert.Equal(10, Group.ItemsAdded)
        Assert.Equal("ScheduleWaitingIcon", Item.StatusIconName)

        ' While the job runs, its line and counts wait for the run's end.
        Poll(Package(JobObjectStatus.Busy, "Running now", 20))
        Assert.Same(Item, Job())
        Assert.Equal("Scanned", Item.StatusLine1)
        Assert.Equal(10, Item.ItemsAdded)
        Assert.Equal(10, Group.ItemsAdded)
    End Sub

    <Fact>
    Public Sub JobInNestedFolder_StandsUnderEachOfItsFolders()
        StartMonitor()
        Dim Pkg = Package(JobObjectStatus.Done, "Copying", 3)
        Pkg.JobStatus.ParentFolderIds = New List(Of Integer) From {3}
        Pkg.JobStatus.ParentFolderNames = New List(Of String) From {"Company"}
        Poll(Pkg)

        Dim Top = m_Mon.JobStatusRootTreeItems.Single(Function(g) g.ScheduleName = "Company")
        Dim Folder = Top.Children.Single
        Assert.Equal("Finance", Folder.ScheduleName)
        Assert.Same(Job(), Folder.Children.Single)
        Assert.Equal(4, Top.ItemsAdded)
    End Sub

    <Fact>
    Public Sub PackageWithoutJobName_AddsNoItem()
        StartMonitor()
        Dim Nameless = Package(JobObjectStatus.Done, "Copying", 3)
        Nameless.JobStatus.JobName = ""
        Poll(Nameless)
        Assert.Null(Job())
    End Sub
End Class

''' <summary>
''' A scheduler's status service: a subscriber's status connection is kept, and a register
''' command from it is answered with the packages of the test over that connection.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerSession, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class SchedulerStatus
    Implements ISPIStatus

    Public Shared Packages As StatusPackage()
    Private m_Subscriber As Guid

    Public Function Subscribe(Request As SubscribeRequest) As MELRADEXExceptionData Implements ISPIStatus.Subscribe
        m_Subscriber = Request.ComServiceId
        Return Nothing
    End Function
    Public Function SendCommand(CommandRequest As CommandRequest) As MELRADEXExceptionData Implements ISPIStatus.SendCommand
        Dim Callback = OperationContext.Current.GetCallbackChannel(Of ISPIStatusCallback)()
        If CommandRequest.CommandType = CommandRequest.CommandTypes.RegisterStatusProviderEx OrElse
            CommandRequest.CommandType = CommandRequest.CommandTypes.GetStatus Then
            Dim Pkgs = Packages
            Dim Subscriber = m_Subscriber
            Threading.Tasks.Task.Run(Sub() Callback.CallbackStatusPackages(Pkgs, Subscriber))
        End If
        Return Nothing
    End Function
    Public Function GetServiceStatus(JobId As Guid, ProgramType As Integer, RequestorMachine As String, ClientVersionString As String, ClientFlags As Integer) As StatusServiceStatus Implements ISPIStatus.GetServiceStatus
        Return New StatusServiceStatus With {.ServiceVersionString = "1.0"}
    End Function
    Public Function TraceRequest(Request As RequestTrace) As MELRADEXExceptionData Implements ISPIStatus.TraceRequest
        Return Nothing
    End Function
    Public Function Publish(PublisherInfo As PublisherInfo) As MELRADEXExceptionData Implements ISPIStatus.Publish
        Throw New NotSupportedException
    End Function
    Public Function SendCommandCompletion(CommandResponse As CommandRequest) As MELRADEXExceptionData Implements ISPIStatus.SendCommandCompletion
        Throw New NotSupportedException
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
