''' <summary>
''' One subscriber or publisher known to the status service, keyed by its job id. A disposed
''' subscription has no SubscriptionLock; the status service tests for that before it locks one.
''' </summary>
Friend Class Subscription
    Implements IDisposable

    Public Sub New(Key As Guid)
        Me.Key = Key
        SubscriptionLock = New LandaRia.MELRADEXReaderWriterLockSlim("Subscription " & Key.ToString, Threading.LockRecursionPolicy.SupportsRecursion)
    End Sub

    Public ReadOnly Property Key As Guid
    Public Property SubscriptionLock As LandaRia.MELRADEXReaderWriterLockSlim
    Public Property Request As ZendaTec.SubscribeRequest
    Public Property OpContext As ServiceModel.OperationContext
    Public Property CallbackContext As ZendaTec.ISPIStatusCallback
    Public Property LastUpdateTime As Date
    Public Property LastMsgSent As Date
    Public Property NextSendTime As Date
    Public Property ChangesPending As Boolean

    ' Work waiting for this subscriber.
    Public Property Commands As Queue(Of ZendaTec.CommandRequest)
    Public Property ObjectChanges As List(Of ZendaTec.ObjectChange)
    ''' <summary>Status packages per publisher, keyed "ScheduleId|JobId".</summary>
    Public Property PublisherStatus As Dictionary(Of String, ZendaTec.StatusPackage)

    ' Publisher side.
    ''' <summary>Keys of the subscriptions that receive this publisher's status.</summary>
    Public ReadOnly Property SubscriberKeys As New HashSet(Of Guid)
    Public Property PublisherCurrentStatus As ZendaTec.PublisherInfo
    Public Property PublisherDetailLevel As ZendaTec.SubscribeRequest.StatusDetailFlags
    Public Property PublisherNeedsRefresh As Boolean
    Public Property PublisherLockStatus As Dictionary(Of Guid, ZendaTec.LockStatus)
    Public Property PublishersJobKey As Guid
    Public Property EndpointClientStatus As Dictionary(Of String, ZendaTec.PublisherInfo)
    Public Property EndpointCounterClearTime As Date

    ' Subscriber side.
    Public ReadOnly Property EffectivePermissionsForMFT As New Dictionary(Of Guid, ElvaVo.MELRADEXEnums.PermissionGrantedFlags)
    Public ReadOnly Property EffectivePermissionsForSureSync As New Dictionary(Of Integer, ElvaVo.MELRADEXEnums.PermissionGrantedFlags)
    Public Property ReportingEndpointSummary As Boolean
    Public Property LastClientReported As String = ""
    Public Property LastClientMachineListReported As String = ""

    ''' <summary>
    ''' Marks the subscription disposed. The lock itself is left to the collector: a thread that
    ''' still holds it releases it normally.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SubscriptionLock = Nothing
    End Sub
End Class
