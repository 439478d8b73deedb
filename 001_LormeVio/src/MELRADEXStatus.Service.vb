''' <summary>
''' The members of the status service that its halves call and the tree does not hold: the
''' constructor 003's SPIComService calls, the ISPIStatus operations without a body, command
''' routing, and Dispose. Written from their callers and the ISPIStatus contract of 038.
''' </summary>
Partial Public Class MELRADEXStatus

    ''' <summary>Published job permissions, read when a subscriber's view rights are worked out.</summary>
    Private ReadOnly JobPermissions As New PublishedJobPermissions

    ''' <summary>
    ''' Sets up the caches, starts the trace the agent was asked for, starts the worker that drains
    ''' the publish queue and sends to the subscribers, joins the in-process status bus (031) and
    ''' opens the WCF host (027).
    ''' </summary>
    Public Sub New(TraceStatusServices As RequestTrace.RequestTypes, TraceRequestFlags As ElvaVo.MELRADEXEnums.LogDetailLevels,
                   MemoryStatsActive As Boolean, clsValriRia As ValriRiaLib.ValriRia, clsMELRADEX As MELRADEXBase,
                   ServiceSet As SPIComServiceSetLib.ComServiceSet)
        ModuleName = "MELRADEXStatus"
        m_clsMELRADEX = clsMELRADEX
        m_ServiceLogTaskId = ModuleName
        m_ServiceStartTime = Date.UtcNow
        m_ServiceTraceFlags = TraceRequestFlags
        m_clsValriRia = clsValriRia
        m_ServiceSet = ServiceSet
        m_ServiceBusSessionId = Guid.NewGuid.ToString

        ' Mono's WCF is not safe for concurrent sends through one listener (its channels share one
        ' binary encoder's dictionary session, and the callback formatter fills its serializer cache
        ' unlocked): there the status packages go out to one subscriber at a time.
        m_LimitSendWorkers = If(Type.GetType("Mono.Runtime") Is Nothing, New Threading.Semaphore(10, 10), New Threading.Semaphore(1, 1))
        m_PublishWorkersSemaphore = New Threading.Semaphore(10, 10)
        m_LockSubscriptionDictionary = New MELRADEXReaderWriterLockSlim("SubscriptionDictionary", Threading.LockRecursionPolicy.SupportsRecursion)
        m_LockLicenseCheck = New MELRADEXReaderWriterLockSlim("LicenseCheck", Threading.LockRecursionPolicy.SupportsRecursion)
        m_PublishQueue = New Queue(Of PubInfoWrapper)
        m_PublishQueueByKey = New Dictionary(Of Guid, PubInfoWrapper)
        m_WorkPending = New Threading.ManualResetEvent(False)
        m_Subscriptions = New Dictionary(Of Guid, Subscription)
        m_Lock_Activations = New Object
        m_SyncEndpointActivations = New Dictionary(Of String, SPILicenseLib.SPILicense.SPI_ActiveMachine)(StringComparer.OrdinalIgnoreCase)
        m_ServiceStatusOperationContexts = New Dictionary(Of String, ServiceModel.OperationContext)
        m_RemoteToLocalScheduleId = New Dictionary(Of Guid, Integer)
        m_RemoteToLocalExecId = New Dictionary(Of Guid, Integer)
        m_NextSendToSubscribers = DBDateZero

        ' The in-process status bus relays to this instance.
        RalveTec.MELRADEXStatusBus.ptrSubscribe = AddressOf Subscribe
        RalveTec.MELRADEXStatusBus.ptrTraceRequest = AddressOf TraceRequest
        RalveTec.MELRADEXStatusBus.ptrPublish = AddressOf Publish
        RalveTec.MELRADEXStatusBus.ptrSendCommand = AddressOf SendCommand
        RalveTec.MELRADEXStatusBus.ptrSendCommandResponse = AddressOf SendCommandCompletion
        RalveTec.MELRADEXStatusBus.ptrGetServiceStatus = AddressOf GetServiceStatus
        RalveTec.MELRADEXStatusBus.ptrGetConfiguration = AddressOf GetConfiguration
        RalveTec.MELRADEXStatusBus.ptrRestartService = AddressOf RestartService
        RalveTec.MELRADEXStatusBus.ptrGetServiceOperationContext = AddressOf GetStatusOperationContext

        ' Tracing asked for on the agent's command line (/T).
        If MemoryStatsActive Then
            cSPI.cMELRADEXLog.MemoryStatsStart()
        End If
        If TraceStatusServices <> RequestTrace.RequestTypes.None Then
            TraceRequest(New RequestTrace With {.RequestType = TraceStatusServices, .LogDetailLevel = TraceRequestFlags})
        End If

        m_WorkerThread = New Threading.Thread(AddressOf StatusWorker) With {.IsBackground = True, .Name = ModuleName}
        m_WorkerThread.Start()

        StartService(GetType(ISPIStatus), clsValriRia.ServiceName_StatusService, clsValriRia)
    End Sub

    ''' <summary>
    ''' A requester that has not subscribed is subscribed for the command's completion on the
    ''' channel it sends from.
    ''' </summary>
    Public Function SendCommand(CommandRequest As CommandRequest) As MELRADEXExceptionData Implements ISPIStatus.SendCommand
        cSPI.LogTaskId = m_ServiceLogTaskId
        If CommandRequest.RequestorJobId <> Guid.Empty AndAlso FindSubscription(CommandRequest.RequestorJobId) Is Nothing Then
            Subscribe(New SubscribeRequest With {.SubscriberType = CommandRequest.ProgramType, .RequestorJobId = CommandRequest.RequestorJobId,
                .ComServiceId = CommandRequest.ComServiceId, .RequestorMachine = CommandRequest.RequestorMachine, .RequestorUserId = CommandRequest.RequestorUserId,
                .RequestorGroups = CommandRequest.RequestorGroups, .DetailsNeeded = SubscribeRequest.StatusDetailFlags.CommandResponses})
        End If
        Return SendCommandOrResponse(CommandRequest, True)
    End Function

    ''' <summary>
    ''' The reply to a command goes back to the job that asked for it.
    ''' </summary>
    Public Function SendCommandCompletion(CommandResponse As CommandRequest) As MELRADEXExceptionData Implements ISPIStatus.SendCommandCompletion
        cSPI.LogTaskId = m_ServiceLogTaskId
        CommandResponse.JobId = CommandResponse.RequestorJobId
        Return SendCommandOrResponse(CommandResponse)
    End Function

    ''' <summary>
    ''' Queues a command on the subscription of its JobId; a command that names no job
    ''' (ToScheduler) goes to the schedulers, the subscribers of the command channel, of its
    ''' database (of every database when it names none). The worker sends it on its next pass.
    ''' </summary>
    Private Function SendCommandOrResponse(Cmd As CommandRequest, Optional ToScheduler As Boolean = False) As MELRADEXExceptionData
        Dim intCurEnter As Integer
        Try
            intCurEnter = cSPI.MELRADEXEnter(ModuleName & ".SendCommandOrResponse")
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(Cmd.ToString, True, True)
            End If
            Dim DestSubs As List(Of Subscription)
            If ToScheduler AndAlso Cmd.JobId = Guid.Empty Then
                DestSubs = SubscriptionDictionary.Values.Where(Function(s) (s.Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.Commands) <> 0 AndAlso
                                                                   (Cmd.DBGuid = Guid.Empty OrElse s.Request.DBGuid = Cmd.DBGuid)).ToList
            Else
                DestSubs = New List(Of Subscription) From {FindSubscription(Cmd.JobId)}
            End If
            DestSubs.RemoveAll(Function(s) s Is Nothing OrElse s.SubscriptionLock Is Nothing)
            If DestSubs.Count = 0 Then
                Return New MELRADEXExceptionData(0, $"No subscriber for JobId={Cmd.JobId}, DBGuid={Cmd.DBGuid}. ", EventSeverity.Warning, EventCategory.General)
            End If
            For Each DestSub In DestSubs
                Using MELRADEXReaderWriterWait.CreateWriteLock(DestSub.SubscriptionLock)
                    If DestSub.Commands Is Nothing Then
                        DestSub.Commands = New Queue(Of CommandRequest)
                    End If
                    DestSub.Commands.Enqueue(If(DestSubs.Count = 1, Cmd, Cmd.Clone))
                End Using
            Next
            m_NextSendToSubscribers = DBDateZero
            m_WorkPending.Set()
            Return Nothing
        Catch ex As Exception
            SPI_AssertNotify(ex)
            Return New MELRADEXExceptionData(ex)
        Finally
            cSPI.MELRADEXExit(intCurEnter)
        End Try
    End Function

    ''' <summary>
    ''' A whole configuration sent to the service is merged like MergeConfig without options.
    ''' </summary>
    Public Function SendConfiguration(Config As String) As MELRADEXExceptionData Implements ISPIStatus.SendConfiguration
        Return MergeConfig(Config, "", 0)
    End Function

    Public Sub SendSPISerialized(MELRADEXSerialized As MELRADEXSerialized) Implements ISPIStatus.SendSPISerialized
        SendSPISerializedWithReply(MELRADEXSerialized)
    End Sub

    ''' <summary>
    ''' The only serialized object type (StatusPackages) is what this service sends out; it takes
    ''' none in, so the caller gets a fault naming the type.
    ''' </summary>
    Public Function SendSPISerializedWithReply(MELRADEXSerialized As MELRADEXSerialized) As MELRADEXSerialized Implements ISPIStatus.SendSPISerializedWithReply
        Throw New ServiceModel.FaultException($"The status service does not accept serialized {MELRADEXSerialized.ObjectType}. ")
    End Function

    ''' <summary>
    ''' Pairs a subscriber with a publisher: the publisher sends its status to the subscriber and
    ''' refreshes what it publishes.
    ''' </summary>
    Private Sub ActivateSubscription(SubItem As Subscription, PubSub As Subscription)
        Dim PubLock As MELRADEXReaderWriterLockSlim = PubSub.SubscriptionLock
        If PubLock Is Nothing Then Exit Sub
        Using MELRADEXReaderWriterWait.CreateWriteLock(PubLock)
            If PubSub.SubscriberKeys.Add(SubItem.Key) Then
                PubSub.PublisherNeedsRefresh = True
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Closes the WCF host and opens it again.
    ''' </summary>
    Private Sub RestartServices()
        If m_ServiceHost IsNot Nothing Then
            m_ServiceHost.Close()
        End If
        StartService(GetType(ISPIStatus), m_clsValriRia.ServiceName_StatusService, m_clsValriRia)
    End Sub

    ''' <summary>
    ''' Closes the WCF host and leaves the status bus. The worker ends with the program
    ''' (MELRADEX_TerminateProgram).
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If disposedValue Then Exit Sub
        disposedValue = True
        If RalveTec.MELRADEXStatusBus.ptrPublish IsNot Nothing AndAlso RalveTec.MELRADEXStatusBus.ptrPublish.Target Is Me Then
            RalveTec.MELRADEXStatusBus.ptrSubscribe = Nothing
            RalveTec.MELRADEXStatusBus.ptrTraceRequest = Nothing
            RalveTec.MELRADEXStatusBus.ptrPublish = Nothing
            RalveTec.MELRADEXStatusBus.ptrSendCommand = Nothing
            RalveTec.MELRADEXStatusBus.ptrSendCommandResponse = Nothing
            RalveTec.MELRADEXStatusBus.ptrGetServiceStatus = Nothing
            RalveTec.MELRADEXStatusBus.ptrGetConfiguration = Nothing
            RalveTec.MELRADEXStatusBus.ptrRestartService = Nothing
            RalveTec.MELRADEXStatusBus.ptrGetServiceOperationContext = Nothing
        End If
        If m_ServiceHost IsNot Nothing Then
            Try
                m_ServiceHost.Close()
            Catch ex As Exception
                m_ServiceHost.Abort()
            End Try
        End If
        m_WorkPending.Set()
    End Sub

End Class
