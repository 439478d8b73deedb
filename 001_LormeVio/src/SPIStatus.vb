Imports System ' Get the definition of Exception.
Imports System.IO ' Get the definition of stream objects.
Imports System.Runtime.CompilerServices
Imports System.ServiceModel
Imports System.Threading
Imports SPICommonSource
Imports SPIDB
Imports ZendaTec
Imports SPILicenseLib.SPILicense
Imports RalveTec.MELRADEXStatusBus
Imports LandaRia
Imports LandaRia.MELRADEXBase
Imports SPIStdBaseWLib
Imports ElvaVo.MELRADEXEnums

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple, Namespace:="http://status.example/SPIStatus")>
Partial Public Class MELRADEXStatus
    Inherits AltaNix.MELRADEXServiceBase
    Implements ZendaTec.ISPIStatus, IDisposable
#Region "Private Vars and Property Accessors"

    ''' <summary>
    ''' A single-instance, multi-threaded WCF status service: subscribers register through
    ''' Subscribe, publishers push job status through Publish, and TraceRequest controls the
    ''' service's own logging. Subscribe looks up, creates, replaces or drops entries in
    ''' m_Subscriptions while holding m_LockSubscriptionDictionary, runs ClientLicenseCheck for
    ''' scheduler and endpoint clients, and flags publishers for refresh. It then wakes the sender
    ''' by lowering m_NextSendToSubscribers and setting m_WorkPending. Publish normalizes the
    ''' incoming PublisherInfo, translating remote IDs to local ones for re-published jobs, and
    ''' passes it with the caller's operation context to UpdatePublisher. License state is read
    ''' under m_LockLicenseCheck's read lock plus a SyncLock on m_Lock_Activations, and
    ''' m_NeedClientLicenseExchange tells Subscribe to schedule an immediate send.
    ''' </summary>
    Private m_ServiceLogTaskId As String
    Private m_ServiceStartTime As Date
    ''' <summary>
    ''' The maximum number of pending push notifications that we will allow at a time.
    ''' </summary>
    Private m_LimitSendWorkers As Threading.Semaphore
    ''' <summary>
    ''' Used to coordinate access to the Subscription List.
    ''' </summary>
    Private m_LockSubscriptionDictionary As MELRADEXReaderWriterLockSlim
    ''' <summary>
    ''' A worker thread on a timer to send messages under the timing policy of the subscriber. 
    ''' </summary>
    Private m_WorkerThread As Threading.Thread
    ''' <summary>
    ''' Limits the total number of publisher threads that can work concurrently in the cache.
    ''' </summary>
    Private m_PublishWorkersSemaphore As Threading.Semaphore
    ''' <summary>
    ''' The number of worker threads that are currently processing the queue.
    ''' Always accesss this under the protection of a thread lock to the publish queue.
    ''' </summary>
    Private m_NumActiveWorkers As Integer

    ''' <summary>
    ''' A queue of publishers to drain into the cache.
    ''' </summary>
    Private m_PublishQueue As Queue(Of PubInfoWrapper)
    ''' <summary>
    ''' This is used to find a duplicate request to coalesce with an existing request.
    ''' </summary>
    Private m_PublishQueueByKey As Dictionary(Of Guid, PubInfoWrapper)
    ''' <summary>
    ''' Set by Subscribe whenever it moves m_NextSendToSubscribers earlier, so whatever waits on
    ''' this event learns that the send time changed.
    ''' </summary>
    Private m_WorkPending As Threading.ManualResetEvent
    ''' <summary>
    ''' The time to next process the publisher queue to send updates to the subscribers.
    ''' </summary>
    Private _m_NextSendToSubscribers As Date
    ''' <summary>
    ''' Writes through this property are logged in local time only when the value really changes.
    ''' </summary>
    Private Property m_NextSendToSubscribers() As Date
        Get
            Return _m_NextSendToSubscribers
        End Get
        Set(ByVal value As Date)
            ' Subscribe can assign DBDateZero on every call while a license exchange is pending;
            ' this comparison keeps those repeated writes from flooding the log.
            If DateTime.Compare(value, _m_NextSendToSubscribers) <> 0 Then
                _m_NextSendToSubscribers = value
                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg($"m_NextSendToSubscribers.ToLocalTime={_m_NextSendToSubscribers.ToLocalTime():yyyy-MM-dd HH:mm:ss.FFF}", True, True)
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Holds the sticky Lock and LockData bits. TraceStart and TraceStillLive requests turn them on
    ''' or off and OR them into each such request's detail level.
    ''' </summary>
    Private m_ServiceTraceFlags As LogDetailLevels
    Private m_clsValriRia As ValriRiaLib.ValriRia
    Private m_ServiceSet As SPIComServiceSetLib.ComServiceSet
    Private m_MultiSegmentSupported As Integer
    Private m_ServiceBusSessionId As String


#Region "Alerts Subscription Dictionary Props"

    ''' <summary>
    ''' Subscriptions keyed by the subscriber's RequestorJobId. Subscribe enumerates the values
    ''' under m_LockSubscriptionDictionary and reads Count in its Finally block.
    ''' </summary>
    Private m_Subscriptions As Dictionary(Of System.Guid, Subscription)
    ''' <summary>
    ''' When False, ClientLicenseCheck rejects every SyncSchedulerGUI subscriber with an
    ''' Alert-severity exception, and Subscribe then deletes that subscription.
    ''' </summary>
    Private m_AllowSyncLockStatusUse As Boolean


    ''' <summary>
    ''' Monitor object for the endpoint activation table and license count. ClientLicenseCheck only
    ''' takes it while it already holds the read lock of m_LockLicenseCheck.
    ''' </summary>
    Private m_Lock_Activations As Object
    ''' <summary>
    ''' SureSync Endpoint activations keyed by the upper-invariant machine name, so lookups ignore
    ''' case.
    ''' </summary>
    Private m_SyncEndpointActivations As Dictionary(Of String, SPI_ActiveMachine)
    ''' <summary>
    ''' Checked before a machine without an activation is granted one; a value of zero or less
    ''' refuses the request.
    ''' </summary>
    Private m_AvailSyncEndpointLicenses As Integer
    ''' <summary>
    ''' Set when an activation is added, expired, unlicensed or refused, and when an engine service
    ''' subscribes. While it is True, every Subscribe call zeroes the next send time and signals
    ''' m_WorkPending.
    ''' </summary>
    Private m_NeedClientLicenseExchange As Boolean
    Private m_LockLicenseCheck As MELRADEXReaderWriterLockSlim

    Private m_ServiceStatusOperationContexts As Dictionary(Of String, OperationContext)

    ''' <summary>
    ''' Maps a remote JobKey to a local schedule id for InvokeJobs publishes. Publish locks on the
    ''' dictionary object itself while reading it.
    ''' </summary>
    Private m_RemoteToLocalScheduleId As Dictionary(Of Guid, Integer)
    ''' <summary>
    ''' Maps a remote JobKey to a local execution id; optional, because a miss leaves the published
    ''' ExecId unchanged.
    ''' </summary>
    Private m_RemoteToLocalExecId As Dictionary(Of Guid, Integer)
    ''' <summary>
    ''' Stamped onto every re-published InvokeJobs status and object change, so they appear to come
    ''' from the local database.
    ''' </summary>
    Private m_LocalDBGuid As Guid

    Private disposedValue As Boolean

#End Region

#End Region

    ''' <summary>
    ''' Registers or refreshes the caller's subscription, or with the CheckSubscriber bit drops an
    ''' existing one. Returns Nothing on plain success, a Warning when a license has an expiration
    ''' date, and exception data on failure. An Alert or worse also deletes the subscription.
    ''' </summary>
    Public Function Subscribe(ByVal Request As SubscribeRequest) As MELRADEXExceptionData Implements ISPIStatus.Subscribe

        Dim intCurEnter As Integer
        Dim cSub As Subscription = Nothing
        ' Nothing means success with no warning; the Finally block relies on this to tell rejected
        ' calls apart.
        Subscribe = Nothing

        Try
            cSPI.LogTaskId = m_ServiceLogTaskId
            intCurEnter = cSPI.MELRADEXEnter(ModuleName & ".Subscribe")

            'Debug Trace Code Start
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(Request.ToString, True, True)
            End If
            'Debug Trace Code End

            Dim dtExpires As Date = DBDateZero

            ' When the caller gives only a command text, the matching JobId is resolved from the
            ' publishers already known; if nothing matches, JobId stays empty.
            If Request.JobId = Guid.Empty AndAlso Len(Request.CommandText) > 0 Then
                'We need the consumer of this method to translate the desktop name to the right Job ID.
                'Probably this should be handled in the desktop app.
                'Search status list for the live status that matches the Command Text and use that Job ID.
                'If we find no Live Status, then leave it at zero and set the detail level to serialize (1).
                '
                'If it takes too long thru the desktop application, then move this stuff here.


                Using CreateReadLock(m_LockSubscriptionDictionary)

                    ' Only desktop-type subscribers that have a current JobStatus are searched,
                    ' and the loop stops at the first match. A match is made on the desktop folder
                    ' name when that bit is requested, otherwise on the job name, ignoring case in
                    ' both.
                    For Each cSub In m_Subscriptions.Values
                        If Not cSub.PublisherCurrentStatus Is Nothing AndAlso ( _
                                Not cSub.PublisherCurrentStatus.JobStatus Is Nothing) Then

                            If cSub.Request.SubscriberType = MELRADEXProgramIds.ExecProgressDesktop OrElse cSub.Request.SubscriberType = MELRADEXProgramIds.eSyncDesktop OrElse cSub.Request.SubscriberType = MELRADEXProgramIds.SPIEngineGUI Then
                                If Request.DetailsNeeded And StatusDetailsNeededValues.DesktopFolderName Then
                                    If cSub.PublisherCurrentStatus.JobStatus.DesktopFolderName.ToUpperInvariant <> Request.CommandText.ToUpperInvariant Then
                                        'no match
                                    Else
                                        Request.JobId = cSub.PublisherCurrentStatus.JobId
                                        Exit For
                                    End If
                                ElseIf cSub.PublisherCurrentStatus.JobStatus.JobName.ToUpperInvariant = Request.CommandText.ToUpperInvariant Then
                                    Request.JobId = cSub.PublisherCurrentStatus.JobId
                                    Exit For
                                End If
                            End If

                        End If
                    Next
                End Using
            End If

            ' The lookup and any add, replace or drop that follows are done inside one lock scope,
            ' so the check for an existing subscription is not separated from the change.
            Using CreateUpgradableReadLock(m_LockSubscriptionDictionary)

                cSub = FindSubscription(Request.RequestorJobId)
                If cSub Is Nothing Then

                    ' A request with the CheckSubscriber bit and no existing subscription creates
                    ' nothing, so a check can never register a new subscriber.
                    If (Request.DetailsNeeded And StatusDetailsNeededValues.CheckSubscriber) = StatusDetailsNeededValues.None Then
                        cSub = New Subscription(Request.RequestorJobId)

                        With cSub
                            .Request = Request
                            ' With no WCF operation context, for example a call arriving through
                            ' the status bus, callbacks go through the bus's CallbackStatus.
                            ' Otherwise they go through the caller's duplex channel.
                            .OpContext = OperationContext.Current
                            If .OpContext Is Nothing Then
                                .CallbackContext = RalveTec.MELRADEXStatusBus.CallbackStatus
                            Else
                                .CallbackContext = .OpContext.GetCallbackChannel(Of ISPIStatusCallback)()
                            End If
                            .LastUpdateTime = Date.UtcNow
                            ' Only desktop-type subscribers get a lock-status table, keyed by
                            ' publisher Guid.
                            If .Request.SubscriberType = MELRADEXProgramIds.ExecProgressDesktop OrElse .Request.SubscriberType = MELRADEXProgramIds.eSyncDesktop OrElse .Request.SubscriberType = MELRADEXProgramIds.SPIEngineGUI Then
                                .PublisherLockStatus = New Dictionary(Of Guid, LockStatus)
                            End If

                            AddSubscriptionToList(cSub, "Subscribe Request", False)
                        End With
                        ' A command subscriber subscribing again (a restarted scheduler) replaces its older subscription.
                        For Each OldSub In SubscriptionDictionary.Values.Where(Function(s) s.Key <> Request.RequestorJobId AndAlso (s.Request.DetailsNeeded And Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.Commands) <> 0 AndAlso
                                s.Request.SubscriberType = Request.SubscriberType AndAlso s.Request.DBGuid = Request.DBGuid AndAlso String.Equals(s.Request.RequestorMachine, Request.RequestorMachine, StringComparison.OrdinalIgnoreCase))
                            ' Removes other subscriptions whose key differs but which share the
                            ' Commands bit with this request and have the same subscriber type, DB
                            ' Guid and machine (machine compared ignoring case). For example, a
                            ' scheduler restarting under a new RequestorJobId on the same machine
                            ' displaces its old entry.
                            DeleteSubscription(OldSub.Key, "Replaced by a new subscription of its subscriber. ")
                        Next
                    End If
                Else
                    ' A CheckSubscriber request for an existing subscription drops it instead of
                    ' refreshing it.
                    If (Request.DetailsNeeded And StatusDetailsNeededValues.CheckSubscriber) Then
                        DropSubscription(Request.RequestorJobId, Request.SubscriberType)

                        ' Clearing cSub keeps the Finally block's rejection path from deleting
                        ' anything for this dropped entry.
                        cSub = Nothing
                    Else
                        ' Re-subscribing keeps the existing Subscription object and its state;
                        ' only the request, the callback route and the update time are replaced.
                        With cSub
                            .Request = Request
                            .OpContext = OperationContext.Current
                            If .OpContext Is Nothing Then
                                .CallbackContext = RalveTec.MELRADEXStatusBus.CallbackStatus
                            Else
                                .CallbackContext = .OpContext.GetCallbackChannel(Of ISPIStatusCallback)()
                            End If
                            .LastUpdateTime = Date.UtcNow
                        End With
                    End If
                End If
            End Using

            'Check for license or error or whatever just to send it to client

            If (Request.DetailsNeeded And StatusDetailsNeededValues.CheckSubscriber) = StatusDetailsNeededValues.None Then
                ' A refused license throws an Alert-severity exception. The Catch block turns it
                ' into return data, and the Finally block then deletes the subscription just
                ' created.
                If Not cSPI.IsMFT Then
                    ' Returns the endpoint activation's expiration, or DBDateZero for scheduler
                    ' GUIs and requests that skip the check.
                    dtExpires = ClientLicenseCheck(cSub)
                End If

                ' All_Clients asks for a resend. An empty JobId (including a command text that
                ' matched nothing) flags every desktop-type publisher; otherwise only the
                ' subscription with that JobId is flagged.
                If (Request.DetailsNeeded And StatusDetailsNeededValues.All_Clients) <> StatusDetailsNeededValues.None Then

                    If Request.JobId = Guid.Empty Then
                        'Special requset to get all statuses
                        For Each cSubItem As Subscription In SubscriptionDictionary().Values
                            If cSubItem.Request.SubscriberType = MELRADEXProgramIds.ExecProgressDesktop OrElse
                                        cSubItem.Request.SubscriberType = MELRADEXProgramIds.eSyncDesktop OrElse
                                        cSubItem.Request.SubscriberType = MELRADEXProgramIds.SPIEngineGUI Then
                                ' Marks this publisher's status for a full resend to subscribers.
                                cSubItem.PublisherNeedsRefresh = True
                            End If
                        Next
                    Else
                        'Special request to get a specific status.
                        Dim cJobSub As Subscription = FindSubscription(Request.JobId)
                        ' A JobId with no subscription is ignored silently.
                        If Not cJobSub Is Nothing Then
                            cJobSub.PublisherNeedsRefresh = True
                        End If
                    End If
                End If
            End If

            If Request.SubscriberType = MELRADEXProgramIds.SPIEngineService AndAlso
                    (Request.DetailsNeeded And StatusDetailsNeededValues.CheckSubscriber) = StatusDetailsNeededValues.None Then
                ' A real (non-check) subscription from the engine service forces a license
                ' exchange with clients on the next send.
                m_NeedClientLicenseExchange = True
            End If
            ' Any non-zero expiration produces a Warning, even one that has not yet passed. A
            ' newly granted endpoint activation (15 days) therefore always gets this message.
            If dtExpires <> DBDateZero Then
                If Request.SubscriberType = MELRADEXProgramIds.SureSyncEndpoint Then
                    Subscribe = New MELRADEXExceptionData(0, $"Your temporary SureSync Endpoint license expires on {dtExpires:d}. ",
                                                     EventSeverity.Warning, EventCategory.Licensing)
                Else
                    ' SPI_Msg(LicenseExpiration) is used as a composite format string with the
                    ' expiration date as argument {0}.
                    Subscribe = New MELRADEXExceptionData(0, String.Format(SPI_Msg(SPI_Msgs.LicenseExpiration), dtExpires), EventSeverity.Warning, EventCategory.Licensing)
                End If
            End If
        Catch ex As MELRADEXException

            ' MELRADEX exceptions are attached to the error context and returned as data rather
            ' than thrown back to the client.
            cSPI.MELRADEX_ErrAttach(, , , , , , , ex)

            Subscribe = New MELRADEXExceptionData(ex)
        Catch ex As Exception
            SPI_AssertNotify(ex)
            Subscribe = New MELRADEXExceptionData(ex)
        Finally
            ' Only a severity of Alert or higher rejects the subscription; the Warning for a
            ' license expiry leaves it in place.
            If Subscribe IsNot Nothing Then
                If CInt(Subscribe.EventSeverity) >= EventSeverity.Alert Then
                    If cSub IsNot Nothing Then
                        DeleteSubscription(cSub.Request.RequestorJobId, "Subscription rejected. ")
                    End If
                End If
            End If
            ' A pending license exchange sets the send time to DBDateZero, the earliest possible
            ' date, so the send happens at once. Otherwise the send is pulled to within one
            ' second, but only if that is earlier. For example, a send due in 5 s moves to now+1 s
            ' and the event is set; a send due in 0.5 s is left as it is.
            If m_NeedClientLicenseExchange Then
                m_NextSendToSubscribers = DBDateZero
                m_WorkPending.Set()
            ElseIf m_Subscriptions.Count > 0 Then
                'Might want this in a CriticalSection to keep multiple threads from smashing it.
                Dim dtWorkPendingTime As Date = Date.UtcNow.AddSeconds(1)
                If dtWorkPendingTime < m_NextSendToSubscribers Then
                    m_NextSendToSubscribers = dtWorkPendingTime
                    m_WorkPending.Set()
                End If
            End If
            ' Balances MELRADEXEnter on every path, including returns from the Catch blocks.
            cSPI.MELRADEXExit(intCurEnter)
        End Try

    End Function

    ''' <summary>
    ''' Applies to SyncSchedulerGUI subscribers always, and to SureSync Endpoint subscribers only
    ''' when they ask for LicenseCheck. Throws an Alert-severity MELRADEXException to refuse. For
    ''' endpoints it returns the activation's expiration; otherwise it returns DBDateZero.
    ''' </summary>
    Private Function ClientLicenseCheck(ByVal SubItem As Subscription) As Date
        'FYI: Localizing is causing a license length exception during instalation.

        Dim cSub As Subscription = SubItem
        ClientLicenseCheck = DBDateZero
        If cSub.Request.SubscriberType = MELRADEXProgramIds.SyncSchedulerGUI OrElse cSub.Request.SubscriberType = MELRADEXProgramIds.SureSyncEndpoint _
            Then
            If (cSub.Request.DetailsNeeded And StatusDetailsNeededValues.LicenseCheck) <> StatusDetailsNeededValues.None OrElse cSub.Request.SubscriberType <> MELRADEXProgramIds.SureSyncEndpoint Then

                ' Lock order is the license-check read lock first, then m_Lock_Activations, so any
                ' code that changes activations while holding the write lock cannot overlap with
                ' this check.
                Using CreateReadLock(m_LockLicenseCheck)
                    'It does impact throughput, however all subsequent changes to code protected by the m_Lock_Activations must be done under the read lock.

                    SyncLock (m_Lock_Activations)
                        Dim objLicense As SPI_ActiveMachine = Nothing
                        ' Upper-casing matches the keys used in m_SyncEndpointActivations.
                        Dim strMachineId As String = cSub.Request.RequestorMachine.ToUpperInvariant

                        Select Case SubItem.Request.SubscriberType
                            Case MELRADEXProgramIds.SyncSchedulerGUI

                                If Not m_AllowSyncLockStatusUse Then
                                    Throw New MELRADEXException(cSPI, Nothing, 0, SPI_Msg(SPI_Msgs.SPIMainAppsNotLicensed) & SPI_Msg(SPI_Msgs.SPIServiceLockStatus),
                                                           EventSeverity.Alert, EventCategory.Licensing, "")

                                End If
                            Case MELRADEXProgramIds.SureSyncEndpoint

                                'dtExpires is previously set to DBDateZero, if no errors find the record
                                'Else need to set initial value and any errors.

                                If Not m_SyncEndpointActivations.TryGetValue(strMachineId, objLicense) Then
                                    ' An unknown machine is refused when no licenses are left. An
                                    ' empty activation table gets a different message than an
                                    ' exhausted one, and both paths request a license exchange.
                                    If m_AvailSyncEndpointLicenses <= 0 Then
                                        m_NeedClientLicenseExchange = True
                                        If m_SyncEndpointActivations.Count = 0 Then
                                            Throw New MELRADEXException(cSPI, Nothing, 0, "No SureSync Endpoint licenses were found. Perhaps SyncScheduler is not running. ",
                                                                   EventSeverity.Alert, EventCategory.Licensing, "")
                                        Else
                                            Throw New MELRADEXException(cSPI, Nothing, 0, "There are no more available SureSync Endpoint licenses. ",
                                                                   EventSeverity.Alert, EventCategory.Licensing, "")
                                        End If
                                    End If

                                    'This machine isn't licensed so look for more licenses
                                    objLicense = New SPI_ActiveMachine
                                    ' A new activation is a licensed 15-day grant from now,
                                    ' counted as one workstation. It then goes through the expiry
                                    ' checks below, so for example a grant made at 10:00 UTC
                                    ' returns an expiration of 10:00 UTC fifteen days later.
                                    With objLicense
                                        .SID = cSub.Request.RequestorSID
                                        .ComputerName = cSub.Request.RequestorMachine
                                        .Expiration = DateTime.UtcNow.AddDays(15)
                                        .IsLicensed = True
                                        .WorkstationCount = 1
                                        .Flags = Activations_Flags.Is_Server
                                        m_SyncEndpointActivations.Add(strMachineId, objLicense)
                                        m_NeedClientLicenseExchange = True
                                    End With

                                End If
                                With objLicense
                                    ClientLicenseCheck = .Expiration
                                    ' A zero expiration means no time limit. Compare returns a
                                    ' positive value only once the current UTC time is past the
                                    ' expiration.
                                    If DateTime.Compare(.Expiration, DBDateZero) <> 0 Then
                                        If DateTime.Compare(DateTime.UtcNow, .Expiration) > 0 Then
                                            Dim strExpire As String = $"The temporary SureSync Endpoint license on this machine expired on {.Expiration:d}. "
                                            ' For activations that came from a temporary license,
                                            ' the no-permanent-license message is appended.
                                            If .FromTempLicense Then
                                                strExpire &= SPI_Msg(SPI_Msgs.NoPermLicense)
                                            End If
                                            m_NeedClientLicenseExchange = True
                                            Throw New MELRADEXException(cSPI, Nothing, 0, strExpire, EventSeverity.Alert, EventCategory.Licensing, "")
                                        End If
                                    End If
                                    ' A deactivated or unlicensed entry is refused even when its
                                    ' date has not passed.
                                    If Not .IsLicensed Then
                                        m_NeedClientLicenseExchange = True
                                        Throw New MELRADEXException(cSPI, Nothing, 0,
                                            "A valid SureSync Endpoint license is not available for this machine. The license might have expired or been deactivated. ",
                                            EventSeverity.Alert, EventCategory.Licensing, "")
                                    End If

                                End With

                        End Select
                    End SyncLock
                End Using
                cSub = Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Starts, refreshes, stops, splits, dumps or clears the service's log. Acts only when JobId is
    ''' empty. Returns Nothing on success or when ignored, and exception data with a "Trace request
    ''' failed" prefix on any error.
    ''' </summary>
    Public Function TraceRequest(Request As RequestTrace) As MELRADEXExceptionData Implements ISPIStatus.TraceRequest

        Dim intCurEnter As Integer
        TraceRequest = Nothing
        Try
            cSPI.LogTaskId = m_ServiceLogTaskId

            intCurEnter = cSPI.MELRADEXEnter(ModuleName & ".TraceRequest")
            With Request
                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg(Request.ToString, True, True)
                End If

                ' On this product category, calls that carry a WCF operation context are ignored
                ' and return Nothing; only context-free calls go on.
                If cSPI.ProductCategory = ProductCategories.FileCloudCommandPlatform AndAlso OperationContext.Current IsNot Nothing Then
                    'This method is exposed through SPIServiceConnector.SPICalllbackChanne0, 
                    'These callbacks are only generated by the services, which runs on the hub.
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("Ignoring TraceRequest that is not from the hub service. ", True, True)
                    End If
                    Exit Function

                End If

                ' A request naming a JobId does nothing here and returns Nothing.
                If Request.JobId = Guid.Empty Then

                    Select Case .RequestType
                        Case RequestTrace.RequestTypes.TraceStillLive, RequestTrace.RequestTypes.TraceStart
                            ' The LockData bit of each start request switches both Lock and
                            ' LockData on or off in m_ServiceTraceFlags. For example, a start with
                            ' LockData turns them on, and a later start without it turns them off
                            ' again.
                            If (.LogDetailLevel And LogDetailLevels.LockData) <> LogDetailLevels.None Then
                                'Lock level is too chatty when running in normal schedule mode.
                                'But good for interactive mode from desktop.
                                'Even though this flag is included in the intial request from the scheduler service,
                                'we have ALLOW_LOCK_TRACE set to 0 because it gets too deep in the code and there is too much 
                                'logger id information to walk thru to work in general.
                                m_ServiceTraceFlags = m_ServiceTraceFlags Or LogDetailLevels.Lock Or LogDetailLevels.LockData
                            Else
                                m_ServiceTraceFlags = m_ServiceTraceFlags And Not (LogDetailLevels.Lock Or LogDetailLevels.LockData)

                            End If
                            ' Sticky flags are merged in before the folder change and LogStart, so
                            ' the new log opens in the requested folder at the combined detail
                            ' level.
                            .LogDetailLevel = .LogDetailLevel Or m_ServiceTraceFlags
                            TraceSetNewTracePath(.TraceFolder)
                            cSPI.cMELRADEXLog.DetailLevel = CInt(.LogDetailLevel)
                            If .RequestType = RequestTrace.RequestTypes.TraceStillLive Then
                                cSPI.cMELRADEXLog.LogStart(True, True, 1000)
                            Else
                                cSPI.cMELRADEXLog.LogStart(True, True)
                            End If
                            If (.LogDetailLevel And LogDetailLevels.Memory) <> LogDetailLevels.None Then
                                cSPI.cMELRADEXLog.MemoryStatsStart()
                            End If
                            If Len(.RequestorUserId) > 0 Then
                                cSPI.cMELRADEXLog.InsertMsg($"Trace Start received from '{.RequestorUserId}' on {.RequestorMachine}. ", True, True)
                            End If
                        Case RequestTrace.RequestTypes.TraceStop
                            If Len(.RequestorUserId) > 0 Then
                                cSPI.cMELRADEXLog.InsertMsg($"Trace Stop received from '{.RequestorUserId}' on {.RequestorMachine}. ", True, True)
                            End If

                            ' Logging and memory stats are stopped before the folder changes, so
                            ' the next start writes to the new folder.
                            cSPI.cMELRADEXLog.LogStop()
                            cSPI.cMELRADEXLog.MemoryStatsStop()

                            TraceSetNewTracePath(.TraceFolder)
                        Case RequestTrace.RequestTypes.TraceSplit
                            If Len(.RequestorUserId) > 0 Then
                                cSPI.cMELRADEXLog.InsertMsg($"Trace Split received from '{.RequestorUserId}' on {.RequestorMachine}. ", True, True)
                            End If
                            ' A split closes the log, switches the folder and settings, and
                            ' reopens only if the log was open. The split message is written once
                            ' to the old log and once to the new one.
                            Dim bolLogIsOpen As Boolean = cSPI.cMELRADEXLog.LogIsOpen
                            If bolLogIsOpen Then
                                cSPI.cMELRADEXLog.LogStop()
                            End If

                            TraceSetNewTracePath(.TraceFolder)

                            cSPI.cMELRADEXLog.DetailLevel = CInt(.LogDetailLevel)
                            If (.LogDetailLevel And LogDetailLevels.Memory) <> LogDetailLevels.None Then
                                cSPI.cMELRADEXLog.MemoryStatsStart()
                            End If

                            If bolLogIsOpen Then
                                cSPI.cMELRADEXLog.LogStart(True, True)
                                If Len(.RequestorUserId) > 0 Then
                                    cSPI.cMELRADEXLog.InsertMsg($"Trace Split received from '{.RequestorUserId}' on {.RequestorMachine}. ", True, True)
                                End If
                            End If
                        Case RequestTrace.RequestTypes.TraceDump, RequestTrace.RequestTypes.TraceClear
                            TraceSetNewTracePath(.TraceFolder)
                            ' True is passed only for TraceClear; TraceDump passes False.
                            cSPI.cMELRADEXLog.DumpWrapTrace((.RequestType = RequestTrace.RequestTypes.TraceClear))
                        Case Else
                            ' Unknown request types raise an exception that the Catch block
                            ' returns as exception data.
                            Throw New ApplicationException("Unrecognized Request Type=" & CInt(.RequestType))
                    End Select
                End If
            End With
        Catch ex As Exception
            'Don't let exceptions bubble up here. Probably should have thunk and back-up for Clear/Dump, etc...
            SPI_AssertNotify(ex)
            ' Exceptions are never rethrown; the caller receives the message prefixed with "Trace
            ' request failed."
            TraceRequest = New MELRADEXExceptionData(ex)
            With TraceRequest
                .Message = "Trace request failed. " & Environment.NewLine & (.ToString)

            End With
        Finally
            cSPI.MELRADEXExit(intCurEnter)
        End Try
    End Function

    ''' <summary>
    ''' An empty folder leaves the current folder unchanged. A different folder stops an open log
    ''' before switching, and the log stays closed until a caller starts it again.
    ''' </summary>
    Private Sub TraceSetNewTracePath(TraceFolder As String)
        If Len(TraceFolder) > 0 Then
            If cSPI.cMELRADEXLog.LogFolder <> TraceFolder Then
                If cSPI.cMELRADEXLog.LogIsOpen Then

                    cSPI.cMELRADEXLog.LogStop()
                End If
                cSPI.cMELRADEXLog.LogFolder = TraceFolder
            End If
        End If
    End Sub

    ''' <summary>
    ''' Normalizes a status update and passes it to UpdatePublisher. Returns Nothing on success, and
    ''' also when an InvokeJobs publish has no local schedule mapping, in which case nothing is
    ''' queued.
    ''' </summary>
    Public Function Publish(ByVal PublisherInfo As PublisherInfo) As MELRADEXExceptionData Implements ISPIStatus.Publish
        Dim intCurEnter As Integer
        Publish = Nothing

        Try
            cSPI.LogTaskId = m_ServiceLogTaskId

            intCurEnter = cSPI.MELRADEXEnter(ModuleName & ".Publish")

            With PublisherInfo
                ' Statistics are kept only in the set this host serves: MFT drops SPIStatistics
                ' and JobStatistics, and every other host drops JobStatisticsL.
                If cSPI.IsMFT Then
                    'SPI does not maintain SPIStatistics in cloud because it can keep track of these locally.
                    .StatusChange = .StatusChange And Not PublisherInfo.StatusChangeFlags.SPIStatistics
                    'Write-only pull api's don't see the JobStatistics, so don't host them,
                    .JobStatistics = Nothing
                Else
                    'Write-only s3 api's don't see the JobStatisticsL, so don't host them,
                    .StatusChange = .StatusChange And Not PublisherInfo.StatusChangeFlags.JobStatisticsL
                    .JobStatisticsL = Nothing
                End If

                ' Each optional array is kept only when its StatusChange flag is set. A set flag
                ' with Nothing becomes an empty array, and a clear flag discards any data sent.
                If (.StatusChange And PublisherInfo.StatusChangeFlags.FileActions) <> PublisherInfo.StatusChangeFlags.None Then
                    If .FileActionStatuses Is Nothing Then
                        .FileActionStatuses = New FileActionStatus() {}
                    End If
                Else
                    .FileActionStatuses = Nothing
                End If
                If (.StatusChange And PublisherInfo.StatusChangeFlags.PendingActions) <> PublisherInfo.StatusChangeFlags.None Then
                    If .PendingActions Is Nothing Then
                        .PendingActions = New FileActionStatus() {}
                    End If
                Else
                    .PendingActions = Nothing
                End If
                If (.StatusChange And PublisherInfo.StatusChangeFlags.RetryAlertData) <> PublisherInfo.StatusChangeFlags.None Then
                    If .QueuedForRetry Is Nothing Then
                        .QueuedForRetry = New String() {}
                    End If
                Else
                    .QueuedForRetry = Nothing
                End If
                If (.StatusChange And PublisherInfo.StatusChangeFlags.LockStatus) <> PublisherInfo.StatusChangeFlags.None Then
                    If .LockStatuses Is Nothing Then
                        .LockStatuses = New LockStatus() {}
                    End If
                Else
                    .LockStatuses = Nothing
                End If

                ' A ".\" server name is made absolute with the publisher's machine, for example
                ' PublisherMachine HOSTA with ".\SQLEXPRESS" becomes "HOSTA\SQLEXPRESS". Appending
                ' "" turns Nothing into an empty string before StartsWith.
                If .DBConnectInfo IsNot Nothing Then
                    If (.DBConnectInfo.SQLServerName & "").StartsWith(".\") Then
                        .DBConnectInfo.SQLServerName = .PublisherMachine & .DBConnectInfo.SQLServerName.Substring(1)
                    End If
                    If (.DBConnectInfo.SQLFailServer & "").StartsWith(".\") Then
                        .DBConnectInfo.SQLFailServer = .PublisherMachine & .DBConnectInfo.SQLFailServer.Substring(1)
                    End If
                End If

                ' A single ObjectChange is moved into ObjectChangeList and cleared, so later code
                ' only has to handle the list.
                If Not .ObjectChange Is Nothing Then

                    If .ObjectChangeList Is Nothing Then
                        .ObjectChangeList = New List(Of ObjectChange)
                    End If
                    .ObjectChangeList.Add(PublisherInfo.ObjectChange)
                    .ObjectChange = Nothing
                End If

                ' Outside FileCloud, a publish flagged as a log with a JobStatus has its
                ' completion time zeroed.
                If (.Flags And PublisherInfo.Flags_Values.Log) <> PublisherInfo.Flags_Values.None AndAlso cSPI.ProductCategory <> ProductCategories.FileCloud AndAlso
                    Not .JobStatus Is Nothing Then
                    'This filters if we update the subscriber, but we don't want to update the publisher if we get a complete daily log.
                    .JobStatus.JobCompletedTime = DBDateZero
                End If

                ' InvokeJobs publishes are rewritten as if they came from this machine and
                ' database.
                If (.Flags And PublisherInfo.Flags_Values.InvokeJobs) <> PublisherInfo.Flags_Values.None Then
                    'This is an API call to run a job that is internally mapped to the service.
                    'This use is only available for re-publishing our local status to cloud hub status. 
                    'Our local status can then be exchanged with other comGateway servers through cloud.
                    SyncLock m_RemoteToLocalScheduleId

                        ' The ScheduleId property is passed ByRef, so VB copies the looked-up
                        ' value back into it. On a miss the function returns Nothing, and leaving
                        ' the SyncLock through Exit Function still releases the lock.
                        If Not m_RemoteToLocalScheduleId.TryGetValue(.JobKey, .ScheduleId) Then
                            If cSPI.cMELRADEXLog.LogIsActive Then
                                cSPI.cMELRADEXLog.InsertMsg($"Ignoring publish because we have no translation of the remote JobKet to the ScheduleId. " &
                                                       Environment.NewLine & .ToString, True, True)
                            End If
                            Exit Function
                        End If

                    End SyncLock

                    If Not .ObjectChange Is Nothing Then
                        .ObjectChange.ScheduleId = .ScheduleId
                        .ObjectChange.DBGuid = m_LocalDBGuid
                    End If
                    If Not .ObjectChangeList Is Nothing Then
                        For Each objChange In .ObjectChangeList
                            objChange.ScheduleId = .ScheduleId
                            objChange.DBGuid = m_LocalDBGuid
                        Next
                    End If

                    ' Connection info and job parameters from the remote side are stripped; the
                    ' database Guid, server name and publisher machine are replaced with local
                    ' values.
                    .DBConnectInfo = Nothing

                    .StatusChange = .StatusChange And Not PublisherInfo.StatusChangeFlags.JobParameters

                    .DBGuid = m_LocalDBGuid

                    If Not .JobStatus Is Nothing Then
                        .JobStatus.ServerName = MachineName.LocalMachine.ComputerNameUpper
                        .JobStatus.ScheduleId = .ScheduleId
                        .JobStatus.DBGuid = m_LocalDBGuid
                    End If
                    .PublisherMachine = MachineName.LocalMachine.ComputerNameUpper

                    ' A remote JobKey with no execution-id mapping keeps the ExecId it was
                    ' published with.
                    SyncLock m_RemoteToLocalExecId
                        Dim intLocal As Integer
                        If m_RemoteToLocalExecId.TryGetValue(.JobKey, intLocal) Then
                            If Not .JobStatus Is Nothing Then
                                .JobStatus.ExecId = intLocal
                            End If
                        End If
                    End SyncLock
                End If
            End With

            'Debug Trace Code Start
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(PublisherInfo.ToString, True, True)
            End If


            ' The wrapper carries the caller's operation context, which is Nothing for calls that
            ' do not arrive through WCF.
            Dim objWrapper As New PubInfoWrapper With {
                .OpContext = OperationContext.Current,
                .PublisherInfo = PublisherInfo
            }

            UpdatePublisher(objWrapper)

        Catch ex As Exception
            ' Errors are returned as exception data; the publisher never gets an exception thrown
            ' back.
            SPI_AssertNotify(ex)
            Publish = New MELRADEXExceptionData(ex)
        Finally

            cSPI.MELRADEXExit(intCurEnter)
        End Try
    End Function
End Class
