''' <summary>
''' The status service as the agent (003) hosts it: MELRADEXStatus opens its WCF endpoint on a
''' local TCP port and joins the in-process status bus. Subscribers reach it over WCF or the bus.
''' </summary>
Public Class StatusServiceTests
    Implements IDisposable

    Private ReadOnly m_Folder As String = Path.Combine(Path.GetTempPath(), "StatusServiceTests" & Guid.NewGuid.ToString("N"))
    Private ReadOnly m_cSPI As New MELRADEXBase("StatusServiceTests", MELRADEXBase.ProductIds.Undefined, "1.0", "1.0")
    Private ReadOnly m_Config As ValriRia
    Private ReadOnly m_Connection As ConnectionConfig
    Private ReadOnly m_ServiceSet As SPIComServiceSetLib.ComServiceSet
    Private ReadOnly m_Status As MELRADEXStatus
    Private ReadOnly m_Local As String = SPIStdBaseWLib.MachineName.LocalMachine.ComputerName

    Public Sub New()
        ' The agent creates the service bus before the services; the status worker reads its wake time.
        Dim Bus As New RalveTec.ServiceBus(m_cSPI)
        m_Config = New ValriRia(m_cSPI)
        m_Config.ConfigPath = Path.Combine(m_Folder, "Config.xml")
        m_Config.InitServiceConfig2(False)
        m_Connection = m_Config.FindOrCreateServiceConfig(m_Local, "localhost", AgentConfig_Flags.None, BindingTypes.NetTcp, EncryptionTypes.None, FreePort).ListenPorts.Single
        m_ServiceSet = New SPIComServiceSetLib.ComServiceSet(m_cSPI, m_Config)
        m_Status = New MELRADEXStatus(RequestTrace.RequestTypes.None, ElvaVo.MELRADEXEnums.LogDetailLevels.None, False, m_Config, m_cSPI, m_ServiceSet)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Status.Dispose()
        m_ServiceSet.Dispose()
        RalveTec.MELRADEXStatusBus.ptrCallbackCommand = Nothing
        If Directory.Exists(m_Folder) Then Directory.Delete(m_Folder, True)
    End Sub

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim Port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return Port
    End Function

    ''' <summary>A WCF subscriber connected as SPIComServiceSetLib connects to the status service.</summary>
    Private Function Connect(Callback As StatusCallback) As DuplexChannelFactory(Of ISPIStatus)
        Dim Binding = m_Config.CreateBinding(m_Connection.BindingType, m_Connection.EncryptionTypeResolved, m_Config.DefaultMaxBuffSize, False, m_Connection.TimeoutSeconds)
        Return New DuplexChannelFactory(Of ISPIStatus)(New InstanceContext(Callback), Binding, New EndpointAddress(m_Connection.EndpointAddress(m_Config.ServiceName_StatusService)))
    End Function

    Private Shared Function NextPackage(Callback As StatusCallback) As StatusPackage
        Dim Pkg As StatusPackage = Nothing
        Assert.True(Callback.Packages.TryTake(Pkg, TimeSpan.FromSeconds(30)), "No status package arrived.")
        Return Pkg
    End Function

    ' A job publisher's status reaches a WCF subscriber as a status package, and a later publish is
    ' merged into the package the subscriber holds: the new message with the job status sent before.
    <Fact>
    Public Sub Publish_IsMergedIntoTheSubscribersStatusPackage()
        Dim Callback As New StatusCallback
        Dim Factory = Connect(Callback)
        Try
            Dim Channel = Factory.CreateChannel
            Assert.Null(Channel.Subscribe(New SubscribeRequest With {
                .SubscriberType = MELRADEXBase.MELRADEXProgramIds.StatusPgm, .RequestorJobId = Guid.NewGuid,
                .RequestorMachine = "Tester", .RequestorUserId = "tester", .RequestorGroups = "",
                .DetailsNeeded = SubscribeRequest.StatusDetailFlags.Summary}))

            Dim JobId = Guid.NewGuid
            Dim DBGuid = Guid.NewGuid
            Assert.Null(RalveTec.MELRADEXStatusBus.Publish(New PublisherInfo With {
                .PublisherType = MELRADEXBase.MELRADEXProgramIds.SPIFE, .JobId = JobId, .DBGuid = DBGuid, .ScheduleId = 7,
                .PublisherMachine = m_Local, .Messages = "Scanning", .SendImmediately = True,
                .JobStatus = New JobStatus With {.Status = ElvaVo.MELRADEXEnums.JobObjectStatus.JobRunning, .CurStep = 1},
                .StatusChange = PublisherInfo.StatusChangeFlags.Basic Or PublisherInfo.StatusChangeFlags.JobStatus}))
            Dim First = NextPackage(Callback)
            Assert.Equal(JobId, First.JobId)
            Assert.Equal(DBGuid, First.DBGuid)
            Assert.Equal(7, First.ScheduleId)
            Assert.Equal("Scanning", First.Messages)
            Assert.Equal(ElvaVo.MELRADEXEnums.JobObjectStatus.JobRunning, First.JobStatus.Status)

            Assert.Null(RalveTec.MELRADEXStatusBus.Publish(New PublisherInfo With {
                .PublisherType = MELRADEXBase.MELRADEXProgramIds.SPIFE, .JobId = JobId, .DBGuid = DBGuid, .ScheduleId = 7,
                .PublisherMachine = m_Local, .Messages = "Copying", .SendImmediately = True,
                .StatusChange = PublisherInfo.StatusChangeFlags.Basic}))
            Dim Second = NextPackage(Callback)
            Assert.Equal(JobId, Second.JobId)
            Assert.Equal("Copying", Second.Messages)
            Assert.True((Second.StatusChange And PublisherInfo.StatusChangeFlags.Basic) <> 0)
        Finally
            Factory.Abort()
        End Try
    End Sub

    ' A job's published permissions decide what a subscriber sees: a subscriber whose groups hold
    ' no status right on the job gets no package, one whose group does gets it.
    <Fact>
    Public Sub Publish_ReachesOnlySubscribersWithTheStatusRight()
        Dim Denied As New StatusCallback
        Dim Allowed As New StatusCallback
        Dim DeniedFactory = Connect(Denied)
        Dim AllowedFactory = Connect(Allowed)
        Try
            For Each Item In {Tuple.Create(DeniedFactory, "DOM/Guests"), Tuple.Create(AllowedFactory, "DOM/Users,DOM/Operators")}
                Assert.Null(Item.Item1.CreateChannel.Subscribe(New SubscribeRequest With {
                    .SubscriberType = MELRADEXBase.MELRADEXProgramIds.StatusPgm, .RequestorJobId = Guid.NewGuid,
                    .RequestorMachine = "Tester", .RequestorUserId = "tester", .RequestorGroups = Item.Item2,
                    .DetailsNeeded = SubscribeRequest.StatusDetailFlags.Summary}))
            Next
            Dim JobId = Guid.NewGuid
            Assert.Null(RalveTec.MELRADEXStatusBus.Publish(New PublisherInfo With {
                .PublisherType = MELRADEXBase.MELRADEXProgramIds.SPIFE, .JobId = JobId, .DBGuid = Guid.NewGuid, .ScheduleId = 11,
                .PublisherMachine = m_Local, .Messages = "Guarded", .SendImmediately = True,
                .PermissionsDictionary = New Dictionary(Of String, ElvaVo.MELRADEXEnums.PermissionGrantedFlags) From {
                    {"DOM/Operators", ElvaVo.MELRADEXEnums.PermissionGrantedFlags.Status},
                    {"DOM/Guests", ElvaVo.MELRADEXEnums.PermissionGrantedFlags.Read}},
                .StatusChange = PublisherInfo.StatusChangeFlags.Basic Or PublisherInfo.StatusChangeFlags.Permissions}))
            Assert.Equal("Guarded", NextPackage(Allowed).Messages)
            Dim Pkg As StatusPackage = Nothing
            Assert.False(Denied.Packages.TryTake(Pkg, TimeSpan.FromSeconds(3)))
        Finally
            DeniedFactory.Abort()
            AllowedFactory.Abort()
        End Try
    End Sub

    ' A job scheduler's new status for a job is a job status change of the package kept for a
    ' subscriber, whether the package still holds the status it had or holds none since its last send.
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub SchedulerJobStatus_IsAJobStatusChangeOfThePackage(PackageHoldsStatus As Boolean)
        Dim JobId = Guid.NewGuid
        Dim DBGuid = Guid.NewGuid
        Dim SubType = GetType(MELRADEXStatus).Assembly.GetType("LormeVio.Subscription")
        Dim SubItem = Activator.CreateInstance(SubType, Guid.NewGuid)
        SubType.GetProperty("Request").SetValue(SubItem, New SubscribeRequest With {
            .SubscriberType = MELRADEXBase.MELRADEXProgramIds.StatusPgm, .DetailsNeeded = SubscribeRequest.StatusDetailFlags.Summary})
        Dim Pkg As New StatusPackage With {.JobId = JobId, .DBGuid = DBGuid, .ScheduleId = 5, .PublisherMachine = m_Local,
            .PublisherType = MELRADEXBase.MELRADEXProgramIds.JobScheduler}
        If PackageHoldsStatus Then Pkg.JobStatus = New JobStatus With {.Status = ElvaVo.MELRADEXEnums.JobObjectStatus.JobRunning}
        Dim Pub As New PublisherInfo With {.PublisherType = MELRADEXBase.MELRADEXProgramIds.JobScheduler, .JobId = JobId, .DBGuid = DBGuid,
            .ScheduleId = 5, .PublisherMachine = m_Local, .JobStatus = New JobStatus With {.Status = ElvaVo.MELRADEXEnums.JobObjectStatus.ScheduledAndReady}}

        Assert.True(CBool(GetType(MELRADEXStatus).GetMethod("PassSummaryInfo", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(m_Status, {SubItem, Pub, Pkg})))
        Assert.Equal(ElvaVo.MELRADEXEnums.JobObjectStatus.ScheduledAndReady, Pkg.JobStatus.Status)
        Assert.True((Pkg.StatusChange And PublisherInfo.StatusChangeFlags.JobStatus) <> 0)
        Assert.True(Pkg.ChangesPending)
    End Sub

    ' A command for a job goes to that job's subscription and is delivered through its callback
    ' (here the in-process bus); the completion goes back to the job that asked.
    <Fact>
    Public Sub SendCommand_ReachesTheJobAndTheCompletionReturnsToTheRequestor()
        Dim Received As New Concurrent.BlockingCollection(Of CommandRequest)
        RalveTec.MELRADEXStatusBus.ptrCallbackCommand = Sub(Sent, ComServiceId) Received.Add(Sent)
        Dim Target = Guid.NewGuid
        Dim Requestor = Guid.NewGuid
        For Each Job In {Target, Requestor}
            Assert.Null(RalveTec.MELRADEXStatusBus.Subscribe(New SubscribeRequest With {
                .SubscriberType = MELRADEXBase.MELRADEXProgramIds.SPIFE, .RequestorJobId = Job,
                .RequestorMachine = m_Local, .RequestorUserId = "", .RequestorGroups = ""}))
        Next

        Dim Cmd As New CommandRequest With {.CommandType = CommandRequest.CommandTypes.StartJob, .JobId = Target,
                                            .RequestorJobId = Requestor, .RequestorMachine = m_Local, .CommandText = "run"}
        Assert.Null(RalveTec.MELRADEXStatusBus.SendCommand(Cmd))
        Dim Got As CommandRequest = Nothing
        Assert.True(Received.TryTake(Got, TimeSpan.FromSeconds(30)))
        Assert.Equal(Target, Got.JobId)
        Assert.Equal(CommandRequest.CommandTypes.StartJob, Got.CommandType)
        Assert.Equal("run", Got.CommandText)

        Got.CommandType = CommandRequest.CommandTypes.Reply
        Got.CommandText = "done"
        Assert.Null(RalveTec.MELRADEXStatusBus.SendCommandCompletion(Got))
        Dim Reply As CommandRequest = Nothing
        Assert.True(Received.TryTake(Reply, TimeSpan.FromSeconds(30)))
        Assert.Equal(Requestor, Reply.JobId)
        Assert.Equal("done", Reply.CommandText)
    End Sub

    ' A command for a job nothing has subscribed for comes back as a warning.
    <Fact>
    Public Sub SendCommand_ToAnUnknownJobIsAWarning()
        Dim Result = m_Status.SendCommand(New CommandRequest With {.CommandType = CommandRequest.CommandTypes.Ping, .JobId = Guid.NewGuid})
        Assert.NotNull(Result)
        Assert.Equal(MELRADEXBase.EventSeverity.Warning, Result.EventSeverity)
    End Sub

    ''' <summary>A program's client set, its status connection made as the programs make it.</summary>
    Private Function NewClient() As SPIComServiceSetLib.ComServiceSet
        Return New SPIComServiceSetLib.ComServiceSet(m_cSPI, m_Config)
    End Function

    ''' <summary>
    ''' Subscribes as the scheduler does (command channel of its database) and answers each command
    ''' as its ProcessCommand does, on a thread of its own as the scheduler's service thread.
    ''' </summary>
    Private Sub SubscribeAsScheduler(Scheduler As SPIComServiceSetLib.ComServiceSet, DBGuid As Guid, Received As Concurrent.BlockingCollection(Of CommandRequest))
        Dim Item = Scheduler.LocalServiceItem
        AddHandler Scheduler.StatusCommand, Sub(Command, ComServiceId)
                                                Received.Add(Command)
                                                Command.PermissionsGranted = ElvaVo.MELRADEXEnums.PermissionGrantedFlags.None
                                                Command.ExData = New MELRADEXExceptionData(0, "No start permission. ", MELRADEXBase.EventSeverity.Err, MELRADEXBase.EventCategory.CommandFailure)
                                                Task.Run(Sub() Item.StatusSendCommandCompletion(Command))
                                            End Sub
        Assert.Null(Item.StatusSubscribe(New SubscribeRequest With {.RequestId = Guid.NewGuid, .DBGuid = DBGuid,
            .DetailsNeeded = SubscribeRequest.StatusDetailFlags.ObjChanges Or SubscribeRequest.StatusDetailFlags.Commands, .JobId = Guid.Empty, .RequestorGroups = ""}))
    End Sub

    ' SyncCmd's /XStart command names no job: it reaches the scheduler of its database with the
    ' sender's identity, and the scheduler's completion reaches the sender awaiting it, its fields
    ' copied into the request sent. The scheduler stays subscribed for the next one.
    <Fact>
    Public Sub StartCommand_ReachesTheSchedulerAndItsCompletionTheSender()
        Dim DBGuid = Guid.NewGuid
        Dim Received As New Concurrent.BlockingCollection(Of CommandRequest)
        Using Scheduler = NewClient(), Sender = NewClient()
            SubscribeAsScheduler(Scheduler, DBGuid, Received)
            For Each Job In {" /S""Nightly""", " /R""Copy"""}
                Dim Request As New CommandRequest With {.CommandText = Job & " /C""HOST"" /U""DOM\user""", .CommandType = CommandRequest.CommandTypes.StyLaunchQry,
                    .DBGuid = DBGuid, .RequestorGroups = "DOM/Operators", .PermissionsGranted = ElvaVo.MELRADEXEnums.PermissionGrantedFlags.Status}
                Dim Reply = Sender.LocalServiceItem.StatusSendCommandAsync(Request).Result

                Dim Got = Received.Take
                Assert.Equal(CommandRequest.CommandTypes.CommandStartScheduleJob, Got.CommandType)
                Assert.Equal(Request.CommandText, Got.CommandText)
                Assert.Equal(Sender.JobId, Got.RequestorJobId)
                Assert.Equal(m_Local, Got.RequestorMachine)
                Assert.Equal("No start permission. ", Reply.Message)
                Assert.Same(Reply, Request.ExData)
                Assert.Equal(ElvaVo.MELRADEXEnums.PermissionGrantedFlags.None, Request.PermissionsGranted)
                Assert.Equal(Guid.Empty, Request.JobId)
            Next
        End Using
    End Sub

    ''' <summary>A scheduler's client set: 008 runs as program SyncCmd.</summary>
    Private Function NewScheduler() As SPIComServiceSetLib.ComServiceSet
        Return New SPIComServiceSetLib.ComServiceSet(New MELRADEXBase("Scheduler", MELRADEXBase.ProductIds.Undefined, "1.0", "1.0", False, MELRADEXBase.MELRADEXProgramIds.SyncCmd), m_Config)
    End Function

    ' What the scheduler publishes as 008 builds it (no publisher type, machine or user; a schedule's
    ' job status with the empty permission lists of a job without security records, and an object
    ' change under the scheduler's own job id after it subscribed) reaches a monitor subscribed as
    ' 021's StatusMon subscribes; the permission lists arrive as the lists StatusMon reads.
    <Fact>
    Public Sub SchedulerPublish_ReachesAStatusMonitor()
        Dim DBGuid = Guid.NewGuid
        Dim JobId = Guid.NewGuid
        Dim Packages As New Concurrent.BlockingCollection(Of StatusPackage)
        Using Scheduler = NewScheduler(), Monitor = NewClient()
            AddHandler Monitor.StatusPackages, Sub(Pkgs, ComServiceId)
                                                   For Each p In Pkgs
                                                       Packages.Add(p)
                                                   Next
                                               End Sub
            Assert.Null(Monitor.LocalServiceItem.StatusSubscribe(New SubscribeRequest With {.DBGuid = Guid.Empty, .DetailsNeeded = SubscribeRequest.StatusDetailFlags.AllNeeded, .JobId = Guid.Empty}))
            SubscribeAsScheduler(Scheduler, DBGuid, New Concurrent.BlockingCollection(Of CommandRequest))

            Assert.Null(Scheduler.LocalServiceItem.StatusPublish(New PublisherInfo With {.DBGuid = DBGuid, .Flags = 0, .JobId = JobId, .ScheduleId = 5,
                .JobKey = Guid.NewGuid, .PublisherDetailLevel = SubscribeRequest.StatusDetailFlags.JobStatus,
                .StatusChange = PublisherInfo.StatusChangeFlags.RelationRunTime Or PublisherInfo.StatusChangeFlags.JobStatus Or PublisherInfo.StatusChangeFlags.JobStatistics,
                .DBConnectInfo = New DBConnectInfo With {.DBGuid = DBGuid, .JetPath = "", .SQLDBName = "Sync", .SQLServerName = m_Local,
                    .PermissionsGroups = New String() {}, .PermissionsGranted = New MELRADEXEnumerations.PermissionGrantedFlags() {}},
                .JobStatus = New JobStatus With {.DBGuid = DBGuid, .JobName = "Nightly", .ScheduleId = 5, .NumSteps = 1, .ServerName = m_Local,
                    .Status = ElvaVo.MELRADEXEnums.JobObjectStatus.ScheduledAndReady, .JobType = ElvaVo.MELRADEXEnums.SyncObjectTypes.JobTypeDaily},
                .JobStatistics = New JobStatistics With {.FilesScanned = 12}}))
            Dim Pkg As StatusPackage = Nothing
            Assert.True(Packages.TryTake(Pkg, TimeSpan.FromSeconds(30)), "The schedule's status did not reach the monitor.")
            Assert.Equal(JobId, Pkg.JobId)
            Assert.Equal(5, Pkg.ScheduleId)
            Assert.Equal(ElvaVo.MELRADEXEnums.JobObjectStatus.ScheduledAndReady, Pkg.JobStatus.Status)
            Assert.Equal(MELRADEXBase.MELRADEXProgramIds.SPISC, Pkg.PublisherType)
            Assert.Equal(m_Local, Pkg.PublisherMachine)
            Assert.Empty(Pkg.DBConnectInfo.PermissionsGroups)
            Assert.Empty(Pkg.DBConnectInfo.PermissionsGranted)

            Assert.Null(Scheduler.LocalServiceItem.StatusPublish(New PublisherInfo With {.DBGuid = DBGuid, .JobId = Scheduler.JobId, .ScheduleId = 5,
                .StatusChange = PublisherInfo.StatusChangeFlags.Schedule_UnitChange,
                .ObjectChange = New ObjectChange With {.DBGuid = DBGuid, .JobId = Scheduler.JobId, .JobName = "Nightly", .ScheduleId = 5,
                    .Flags = ObjectChange.ObjChangeFlags.JobStatusChange Or ObjectChange.ObjChangeFlags.NewJob, .PropertyType = ElvaVo.MELRADEXEnums.PropertyPageTypes.Sync}}))
            Do
                Assert.True(Packages.TryTake(Pkg, TimeSpan.FromSeconds(30)), "The schedule's object change did not reach the monitor.")
            Loop Until Pkg.ObjectChangeList IsNot Nothing
            Assert.Equal("Nightly", Pkg.ObjectChangeList.Single.JobName)
            Assert.Equal(MELRADEXBase.MELRADEXProgramIds.SPISC, Pkg.ObjectChangeList.Single.PublisherType)
        End Using
    End Sub

    ' A restarted scheduler subscribes under a new job id while the old one's subscription is still
    ' there: the first start is answered by the new scheduler, not failed by the gone one.
    <Fact>
    Public Sub StartCommand_AfterTheSchedulerRestarted_IsAnsweredByTheNewScheduler()
        Dim DBGuid = Guid.NewGuid
        Dim Received As New Concurrent.BlockingCollection(Of CommandRequest)
        Using Sender = NewClient()
            Using Gone = NewScheduler()
                SubscribeAsScheduler(Gone, DBGuid, New Concurrent.BlockingCollection(Of CommandRequest))
            End Using
            Using Restarted = NewScheduler()
                SubscribeAsScheduler(Restarted, DBGuid, Received)
                Dim Request As New CommandRequest With {.CommandText = " /R""Copy""", .CommandType = CommandRequest.CommandTypes.StyLaunchQry, .DBGuid = DBGuid, .RequestorGroups = ""}
                Dim Reply = Sender.LocalServiceItem.StatusSendCommandAsync(Request).Result
                Assert.Equal(CommandRequest.CommandTypes.CommandStartScheduleJob, Received.Take.CommandType)
                Assert.Equal("No start permission. ", Reply.Message)
                Assert.NotEqual(CommandRequest.CommandTypes.CommandFailed, Request.CommandType)
            End Using
        End Using
    End Sub

    ' Two programs subscribed to one agent keep their own subscriptions (each under its set's job
    ' id): a job's published status reaches both.
    <Fact>
    Public Sub TwoSubscribers_KeepTheirOwnSubscriptions()
        Using First = NewClient(), Second = NewClient()
            Dim Reached As New Concurrent.ConcurrentDictionary(Of Guid, Boolean)
            Dim Both As New Threading.ManualResetEventSlim(False)
            For Each Client In {First, Second}
                AddHandler Client.StatusPackages, Sub(Pkgs, ComServiceId)
                                                      If Pkgs.Any(Function(p) p.Messages = "Scanning") Then Reached(ComServiceId) = True
                                                      If Reached.Count = 2 Then Both.Set()
                                                  End Sub
                Assert.Null(Client.LocalServiceItem.StatusSubscribe(New SubscribeRequest With {.DetailsNeeded = SubscribeRequest.StatusDetailFlags.Summary, .RequestorGroups = ""}))
            Next
            Assert.Null(RalveTec.MELRADEXStatusBus.Publish(New PublisherInfo With {
                .PublisherType = MELRADEXBase.MELRADEXProgramIds.SPIFE, .JobId = Guid.NewGuid, .DBGuid = Guid.NewGuid, .ScheduleId = 3,
                .PublisherMachine = m_Local, .Messages = "Scanning", .SendImmediately = True, .StatusChange = PublisherInfo.StatusChangeFlags.Basic}))
            Assert.True(Both.Wait(TimeSpan.FromSeconds(30)), "The status did not reach both subscribers.")
            Assert.Contains(First.LocalServiceItem.ComServerGuid, Reached.Keys)
            Assert.Contains(Second.LocalServiceItem.ComServerGuid, Reached.Keys)
        End Using
    End Sub

    ' A configuration can come in parts: each part but the last is kept, the first one drops what an
    ' earlier unfinished send left, and the last one merges the whole into this machine's configuration.
    <Fact>
    Public Sub MergeConfig_JoinsThePartsOfAConfigurationBeforeMerging()
        Dim Sender As New ValriRia(m_cSPI) With {.ConfigPath = Path.Combine(m_Folder, "Sender.xml")}
        Sender.InitServiceConfig2(False)
        Sender.FindOrCreateServiceConfig("Remote3", "remote3.example", AgentConfig_Flags.None, BindingTypes.NetTcp, EncryptionTypes.None, 9300)
        Dim Xml = Sender.CloneDBtoXML("", "", {"REMOTE3"})
        Dim Half = Xml.Length \ 2

        Assert.Null(m_Status.MergeConfig("<left from an earlier send", "", StatusServiceStatus.MergeConfig_Options.PartialPacket))
        Assert.Null(m_Status.MergeConfig(Xml.Substring(0, Half), "", StatusServiceStatus.MergeConfig_Options.PartialPacket Or StatusServiceStatus.MergeConfig_Options.PartialPacketReset))
        Assert.DoesNotContain(m_Config.ServiceConfigList, Function(s) s.ComputerNameUpper = "REMOTE3")
        Assert.Null(m_Status.MergeConfig(Xml.Substring(Half), "", StatusServiceStatus.MergeConfig_Options.None))
        Assert.Equal(9300, m_Config.ServiceConfigList.Single(Function(s) s.ComputerNameUpper = "REMOTE3").ListenPorts.Single.Port)
    End Sub

    ' Clients name their version; one without a version, with a malformed one or older than 8.0.1.1
    ' must upgrade.
    <Theory>
    <InlineData("", True)>
    <InlineData("9.1", True)>
    <InlineData("8.0.1.0", True)>
    <InlineData("8.0.1.1", False)>
    <InlineData("10.2.0.5", False)>
    Public Sub GetServiceStatus_TellsOldClientsToUpgrade(ClientVersion As String, MustUpgrade As Boolean)
        Dim Status = RalveTec.MELRADEXStatusBus.GetServiceStatus(Guid.Empty, CInt(MELRADEXBase.MELRADEXProgramIds.StatusPgm), m_Local, ClientVersion, 0)
        Assert.Equal(MustUpgrade, (Status.Flags And StatusServiceStatus.Status_Flags.ClientMustUpgrade) <> 0)
    End Sub
End Class

''' <summary>A WCF subscriber's callback: keeps the status packages the service sends.</summary>
<CallbackBehavior(ConcurrencyMode:=ConcurrencyMode.Multiple, UseSynchronizationContext:=False)>
Public Class StatusCallback
    Implements ISPIStatusCallback

    Public ReadOnly Packages As New Concurrent.BlockingCollection(Of StatusPackage)

    Public Sub CallbackMELRADEXSerialized(MELRADEXSerialized As MELRADEXSerialized) Implements ISPIStatusCallback.CallbackMELRADEXSerialized
        For Each Pkg In MELRADEXSerialized.Deserialize(Of StatusPackages)().Packages
            Packages.Add(Pkg)
        Next
    End Sub
    Public Sub CallbackStatusPackages(StatusPackages() As StatusPackage, ComServiceId As Guid) Implements ISPIStatusCallback.CallbackStatusPackages
        For Each Pkg In StatusPackages
            Packages.Add(Pkg)
        Next
    End Sub
    Public Function CallbackStatusPackagesWithReply(StatusPackages() As StatusPackage, ComServiceId As Guid) As String Implements ISPIStatusCallback.CallbackStatusPackagesWithReply
        CallbackStatusPackages(StatusPackages, ComServiceId)
        Return Nothing
    End Function
    Public Function CallbackMELRADEXSerializedWithReply(MELRADEXSerialized As MELRADEXSerialized) As MELRADEXSerialized Implements ISPIStatusCallback.CallbackMELRADEXSerializedWithReply
        CallbackMELRADEXSerialized(MELRADEXSerialized)
        Return Nothing
    End Function
    Public Sub CallbackObjectChanged(ObjectChange As ObjectChange, ComServiceId As Guid) Implements ISPIStatusCallback.CallbackObjectChanged
    End Sub
    Public Function CallbackObjectChangedWithReply(ObjectChange As ObjectChange, ComServiceId As Guid) As String Implements ISPIStatusCallback.CallbackObjectChangedWithReply
        Return Nothing
    End Function
    Public Sub CallbackStatusPublisherRequest(StatusNeedChangeInfo As PublisherRequest) Implements ISPIStatusCallback.CallbackStatusPublisherRequest
    End Sub
    Public Function CallbackStatusPublisherRequestWithReply(StatusNeedChangeInfo As PublisherRequest) As String Implements ISPIStatusCallback.CallbackStatusPublisherRequestWithReply
        Return Nothing
    End Function
    Public Sub CallbackCommand(CommandRequest As CommandRequest, ComServiceId As Guid) Implements ISPIStatusCallback.CallbackCommand
    End Sub
    Public Function CallbackCommandWithReply(CommandRequest As CommandRequest, ComServiceId As Guid) As String Implements ISPIStatusCallback.CallbackCommandWithReply
        Return Nothing
    End Function
    Public Sub CallbackCommandCompleted(CommandRequest As CommandRequest, ComServiceId As Guid) Implements ISPIStatusCallback.CallbackCommandCompleted
    End Sub
    Public Function CallbackCommandCompletedWithReply(CommandRequest As CommandRequest, ComServiceId As Guid) As String Implements ISPIStatusCallback.CallbackCommandCompletedWithReply
        Return Nothing
    End Function
    Public Function CallbackLicenseUpdate(ServiceLicenses As LicenseUpdate) As LicenseUpdate Implements ISPIStatusCallback.CallbackLicenseUpdate
        Return Nothing
    End Function
    Public Function MergeConfigCallback(ConnectionDB As String, JobDisplayId As String, Options As Integer) As MELRADEXExceptionData Implements ISPIStatusCallback.MergeConfigCallback
        Return Nothing
    End Function
    Public Function CallbackTraceRequest(Request As RequestTrace) As MELRADEXExceptionData Implements ISPIStatusCallback.CallbackTraceRequest
        Return Nothing
    End Function
    Public Function CallbackGetServiceStatus(JobId As Guid, ProgramType As Integer, RequestorMachine As String, ClientVersionString As String, ClientFlags As Integer) As StatusServiceStatus Implements ISPIStatusCallback.CallbackGetServiceStatus
        Return Nothing
    End Function
    Public Sub CallbackRestartService(AuthKey As String) Implements ISPIStatusCallback.CallbackRestartService
    End Sub
End Class
