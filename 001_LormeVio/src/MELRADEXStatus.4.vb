' Manages the status service's subscription table, where publishers and subscribers are both
' stored as Subscription entries in m_Subscriptions. That table is guarded by
' m_LockSubscriptionDictionary, and each entry also has its own SubscriptionLock. UpdatePublisher
' takes an incoming publisher status and, for certain publisher types, makes sure a dedicated
' publisher subscription exists. It then queues the status in m_PublishQueue, or merges it into an
' entry already queued for the same JobId. FindSubscriptionToProcess scans a snapshot of the table
' to collect what subscribers need from each publisher, expire idle entries and pick the next
' subscription due for a send. PassJobStatus and PassLockStatus copy relation statistics and lock
' lists into one subscriber's StatusPackage and mark it pending, so a later scan selects it.
Imports System.ServiceModel
Imports ZendaTec
Imports LandaRia
Imports LandaRia.MELRADEXBase
Imports ElvaVo
Imports RalveTec
Imports RalveTec.ServiceBus
Imports AltaNix
Imports SPIComServiceSetLib
Imports System.Runtime.InteropServices
Imports SPIStdBaseWLib
Imports SPICommonSource.cSPI

Partial Public Class MELRADEXStatus
    Inherits MELRADEXServiceBase


#Region "Private Methods"
    ''' <summary>
    ''' Makes one pass over a snapshot of the table and returns the first subscription that is due
    ''' and has pending changes, commands or object changes, or Nothing. Along the way it ORs each
    ''' subscriber's DetailsNeeded into PublisherNeeds, keyed by publisher job id. It also raises
    ''' LastUpdateTime to the bus wake time and deletes expired entries. An expired or disposed
    ''' entry ends the scan with Nothing, even if a subscription was already picked. ForceSends
    ''' makes every subscription due regardless of NextSendTime.
    ''' </summary>
    Private Function FindSubscriptionToProcess(ForceSends As Boolean,
                                               ExpireTime As DateTime,
                                               PublisherNeeds As Dictionary(Of Guid, SubscribeRequest.StatusDetailFlags)) _
                                                                                             As Subscription
        Dim Subs As Subscription = Nothing
        ' Iterates a copy returned by SubscriptionDictionary, so DeleteSubscription can remove
        ' entries from m_Subscriptions inside this loop without breaking the enumeration. The
        ' Subscription objects themselves are the same instances as in the table.
        For Each SubItem As Subscription In SubscriptionDictionary.Values
            With SubItem
                ' Entries without the IsPublisher flag are subscribers, and only subscribers add
                ' their needs to PublisherNeeds.
                If (.Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.IsPublisher) = 0 Then
                    'This is a subscriber            
                    If .Request.JobId = Guid.Empty Then
                        'This Subscriber wants all jobs (probably a gui).
                        For Each NewSub As Subscription In SubscriptionDictionary.Values
                            ' A wildcard subscriber is matched with every publisher subscription.
                            ' The key is RequestorJobId, which UpdatePublisher sets to the
                            ' publisher's JobId. So if one wildcard subscriber wants LockStatus
                            ' and another wants RelationStatistics, each publisher's entry ends up
                            ' holding both flags.
                            If (NewSub.Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.IsPublisher) Then
                                If PublisherNeeds.ContainsKey(NewSub.Request.RequestorJobId) Then
                                    PublisherNeeds(NewSub.Request.RequestorJobId) =
                                                                PublisherNeeds(NewSub.Request.RequestorJobId) Or
                                                                                        .Request.DetailsNeeded
                                Else
                                    PublisherNeeds.Add(NewSub.Request.RequestorJobId, .Request.DetailsNeeded)
                                End If
                                ActivateSubscription(SubItem, NewSub)
                            End If
                        Next
                    Else
                        ' A specific subscriber's JobId doubles as the key of the publisher
                        ' subscription it wants, because UpdatePublisher creates that subscription
                        ' keyed by the publisher's JobId.
                        Dim PubJobId As Guid = .Request.JobId
                        Dim NewSub As Subscription = FindSubscription(PubJobId)
                        ' The found entry must still be flagged IsPublisher and still hold a
                        ' SubscriptionLock, which this code treats as the sign that it has not
                        ' been disposed.
                        If NewSub IsNot Nothing AndAlso
                           (NewSub.Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.IsPublisher) AndAlso
                           NewSub.SubscriptionLock IsNot Nothing Then
                            ' PublisherNeeds is merged under the publisher's write lock, and
                            ' ActivateSubscription is called only after that lock is released.
                            Using MELRADEXReaderWriterWait.CreateWriteLock(NewSub.SubscriptionLock)
                                If PublisherNeeds.ContainsKey(PubJobId) Then
                                    PublisherNeeds(PubJobId) = PublisherNeeds(PubJobId) Or .Request.DetailsNeeded
                                Else
                                    PublisherNeeds.Add(PubJobId, .Request.DetailsNeeded)
                                End If
                            End Using
                            ActivateSubscription(SubItem, NewSub)
                        End If

                        ' At most once every 30 seconds per specific subscriber, status packages
                        ' that changed within the last 90 seconds are marked pending again so they
                        ' get resent. For example, a package changed 60 seconds ago is re-marked,
                        ' but one changed 100 seconds ago is not. LastMsgSent is stamped before
                        ' any checks, so even a skipped pass waits another 30 seconds.
                        If .LastMsgSent.AddSeconds(30) < DateTime.UtcNow Then
                            .LastMsgSent = DateTime.UtcNow
                            ' The disposal check runs under the table's read lock. A disposed
                            ' entry skips the rest of this iteration, including the expiry and
                            ' send checks below.
                            Using MELRADEXReaderWriterWait.CreateReadLock(m_LockSubscriptionDictionary)
                                If SubItem.SubscriptionLock Is Nothing Then
                                    'This subscription has been disposed.
                                    If cSPI.cMELRADEXLog.LogIsActive Then
                                        cSPI.cMELRADEXLog.InsertMsg("Subscription disposed. LastUpdateTime=" &
                                                          SubItem.LastUpdateTime.ToString("yyyy-MM-dd HH:mm:ss") &
                                              ", SubscriberType=" & SubItem.Request.SubscriberType.ToString() & Environment.NewLine &
                                              If(SubItem.PublisherCurrentStatus Is Nothing,
                                                 "    PublisherCurrentStatus=Nothing",
                                                 "    PublisherType=" & SubItem.PublisherCurrentStatus.PublisherType.ToString() & ", Flags=" & SubItem.PublisherCurrentStatus.Flags.ToString()), True, True)
                                    End If
                                    Continue For
                                End If
                            End Using
                            Using MELRADEXReaderWriterWait.CreateReadLock(SubItem.SubscriptionLock)
                                If .PublisherStatus IsNot Nothing Then
                                    For Each StatusPkg As StatusPackage In .PublisherStatus.Values
                                        If StatusPkg.LastChangeDate.AddSeconds(90) > DateTime.UtcNow Then
                                            StatusPkg.ChangesPending = True
                                            .ChangesPending = True
                                        End If
                                    Next
                                End If
                            End Using
                        End If
                    End If

                End If
                ' Raises every subscription's LastUpdateTime to the bus's last wake time, so the
                ' expiry test below compares ExpireTime with whichever of the two is later.
                If cServiceBus.LastWakeTime > .LastUpdateTime Then
                    .LastUpdateTime = cServiceBus.LastWakeTime
                End If
                ' Expiry needs all three conditions: older than ExpireTime, updated at least once
                ' (DBDateZero means never), and a subscriber type other than SPISC. The inner test
                ' then spares publishers whose status reports services running or whose type is
                ' MELRADEXStd, MELRADEXStdW or SPISC. A subscription without
                ' PublisherCurrentStatus is always removed.
                If .LastUpdateTime < ExpireTime AndAlso .LastUpdateTime <> DBDateZero AndAlso Not .Request.SubscriberType = MELRADEXProgramIds.SPISC Then
                    'This subscription has been inactive too long, delete it.

                    'Unless the publisher is a service.
                    If .PublisherCurrentStatus Is Nothing OrElse
                         (Not CBool(.PublisherCurrentStatus.Flags And PublisherInfo.StatusChangeFlags.MELRADEXServicesRunning) AndAlso
                          Not .PublisherCurrentStatus.PublisherType = MELRADEXProgramIds.MELRADEXStd AndAlso
                          Not .PublisherCurrentStatus.PublisherType = MELRADEXProgramIds.MELRADEXStdW AndAlso
                          Not .PublisherCurrentStatus.PublisherType = MELRADEXProgramIds.SPISC) Then
                        If cSPI.cMELRADEXLog.LogIsActive Then
                            cSPI.cMELRADEXLog.InsertMsg("Subscription expired. LastUpdateTime=" & .LastUpdateTime.ToString("yyyy-MM-dd HH:mm:ss") &
                                              ", ExpireTime=" & ExpireTime.ToString("yyyy-MM-dd HH:mm:ss") &
                          ", SubscriberType=" & .Request.SubscriberType.ToString() & Environment.NewLine &
                          If(.PublisherCurrentStatus Is Nothing,
                             "    PublisherCurrentStatus=Nothing",
                             "    PublisherType=" & .PublisherCurrentStatus.PublisherType.ToString() & ", Flags=" & .PublisherCurrentStatus.Flags.ToString()), True, True)
                        End If
                        ' Deleting changes m_Subscriptions, so the scan stops here and returns
                        ' Nothing. This also drops any subscription picked earlier in the loop.
                        ' Resetting m_NextSendToSubscribers and returning Nothing is shared with
                        ' the disposed case below.
                        DeleteSubscription(SubItem.Key, "Subscription expired. ")
                        m_NextSendToSubscribers = DBDateZero
                        Subs = Nothing
                        Exit For
                    End If
                End If
                ' A subscription whose SubscriptionLock is gone counts as disposed. It ends the
                ' scan with Nothing instead of going on to the read lock in the send check below.
                If SubItem.SubscriptionLock Is Nothing Then
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("Subscription disposed. LastUpdateTime=" &
                                          .LastUpdateTime.ToString("yyyy-MM-dd HH:mm:ss") &
                              ", ExpireTime=" & ExpireTime.ToString("yyyy-MM-dd HH:mm:ss") &
              ", SubscriberType=" & .Request.SubscriberType.ToString() & Environment.NewLine &
              If(.PublisherCurrentStatus Is Nothing,
                 "    PublisherCurrentStatus=Nothing",
                 "    PublisherType=" & .PublisherCurrentStatus.PublisherType.ToString() & ", Flags=" & .PublisherCurrentStatus.Flags.ToString()), True, True)
                    End If
                    m_NextSendToSubscribers = DBDateZero
                    Subs = Nothing
                    Exit For
                End If
                ' Only the first due subscription is chosen. Later entries still go through the
                ' need merging and expiry checks above but skip this block.
                If Subs Is Nothing Then
                    Using MELRADEXReaderWriterWait.CreateReadLock(SubItem.SubscriptionLock)
                        ' Without ForceSends, a subscription that is not yet due is skipped, and
                        ' its NextSendTime lowers m_NextSendToSubscribers when smaller. That field
                        ' therefore ends the scan holding the soonest future send time it saw.
                        If Not ForceSends AndAlso .NextSendTime > DateTime.UtcNow Then
                            If .NextSendTime < m_NextSendToSubscribers Then
                                m_NextSendToSubscribers = .NextSendTime
                            End If
                            Continue For
                        End If
                        ' NextSendTime is pushed forward whether or not anything is pending. A
                        ' screen or job subscriber checked at second 0 is next due at second 2;
                        ' any other subscriber is next due at second 1.
                        If .Request.SubscriberType = MELRADEXProgramIds.MELRADEXScreen OrElse
                           .Request.SubscriberType = MELRADEXProgramIds.MELRADEXJob Then
                            'Let's send outstanding messages 2 seconds after the last update and limiting messages to 1 per 2 seconds
                            .NextSendTime = DateTime.UtcNow.AddSeconds(2)
                        Else
                            'Let's send outstanding messages 1 seconds after the last update and limiting messages to 2 per 2 seconds
                            .NextSendTime = DateTime.UtcNow.AddSeconds(1)
                        End If
                        ' A due subscription is picked only when it has pending status changes,
                        ' queued commands or object changes. Otherwise the scan moves on, and the
                        ' new NextSendTime still stands.
                        If .ChangesPending OrElse
                             (.Commands IsNot Nothing AndAlso .Commands.Count > 0) OrElse
                             (.ObjectChanges IsNot Nothing AndAlso .ObjectChanges.Count > 0) Then
                            'Not trying to send real-time updates because we don't do that in Com services.
                            Subs = SubItem
                        End If
                    End Using
                End If
            End With
        Next
        ' Nothing means either that no subscription needs a send now, or that the scan was cut
        ' short by an expiry or a disposed entry.
        Return Subs
    End Function

    ''' <summary>
    ''' Adds a subscription to m_Subscriptions and links it with existing entries. The whole method
    ''' holds the table's write lock and takes the new entry's write lock inside it. Dictionary.Add
    ''' throws on a duplicate key, so callers must check first, as UpdatePublisher does with
    ''' FindSubscription.
    ''' </summary>
    Private Sub AddSubscriptionToList(NewSubscription As Subscription, Reason As String, NewPublisher As Boolean)
        Using MELRADEXReaderWriterWait.CreateWriteLock(m_LockSubscriptionDictionary)
            m_Subscriptions.Add(NewSubscription.Key, NewSubscription)
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg("AddSubscriptionToList added Key=" & NewSubscription.Key.ToString() & ", " & Reason & ", NewPublisher=" & NewPublisher.ToString(), True, True)
            End If
            Using MELRADEXReaderWriterWait.CreateWriteLock(NewSubscription.SubscriptionLock)
                ' A new publisher collects the keys of every subscriber whose JobId is empty or
                ' equals the publisher's key. The new entry is a publisher, so the IsPublisher
                ' test keeps it out of its own list.
                If NewPublisher Then
                    For Each Sub1 As Subscription In m_Subscriptions.Values
                        If (Sub1.Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.IsPublisher) = 0 Then
                            If Sub1.Request.JobId = Guid.Empty OrElse Sub1.Request.JobId = NewSubscription.Key Then
                                'This Subscriber currently wants all pubs. Let's make sure this new pub is in their list.
                                NewSubscription.SubscriberKeys.Add(Sub1.Key)
                            End If
                        End If
                    Next
                Else
                    ' A new subscriber is added to SubscriberKeys of each publisher whose
                    ' Request.JobId is empty or equals the subscriber's key, and that publisher is
                    ' flagged PublisherNeedsRefresh. Publisher subscriptions created by
                    ' UpdatePublisher have an empty Request.JobId, so they all match.
                    For Each Sub1 As Subscription In m_Subscriptions.Values
                        If Sub1.Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.IsPublisher Then
                            If Sub1.Request.JobId = Guid.Empty OrElse Sub1.Request.JobId = NewSubscription.Key Then
                                'This Publisher is wanted by someone. Let's make sure the Subscriber is in their list.
                                Sub1.SubscriberKeys.Add(NewSubscription.Key)
                                Sub1.PublisherNeedsRefresh = True
                            End If
                        End If
                    Next
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Removes the entry under the table's write lock and logs a miss when the key is absent, which
    ''' leaves the table unchanged. The removed subscription is disposed only after the table lock
    ''' has been released.
    ''' </summary>
    Private Sub DeleteSubscription(SubscriptionKey As Guid, Reason As String)
        Dim Sub1 As Subscription = Nothing
        Using MELRADEXReaderWriterWait.CreateWriteLock(m_LockSubscriptionDictionary)
            If m_Subscriptions.TryGetValue(SubscriptionKey, Sub1) Then
                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg("DeleteSubscription JobId=" & SubscriptionKey.ToString() & ". " & Reason, True, True)
                End If
                m_Subscriptions.Remove(SubscriptionKey)
            Else
                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg("DeleteSubscription failed to find JobId=" & SubscriptionKey.ToString() & ". " & Reason, True, True)
                End If
            End If
        End Using
        If Sub1 IsNot Nothing Then
            'Somebody may still have Sub1 which contains a SubscriptionLock. If we dispose of SubscriptionLock it will throw exception later.
            Sub1.Dispose()
            Sub1 = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Returns a shallow copy taken under the read lock. Callers can enumerate it without holding
    ''' the lock, even while entries are added or removed, but the Subscription objects are shared
    ''' with the live table.
    ''' </summary>
    Private Function SubscriptionDictionary() As Dictionary(Of Guid, Subscription)
        Dim CopyDictionary As Dictionary(Of Guid, Subscription)
        Using MELRADEXReaderWriterWait.CreateReadLock(m_LockSubscriptionDictionary)
            CopyDictionary = New Dictionary(Of Guid, Subscription)(m_Subscriptions)
        End Using
        Return CopyDictionary
    End Function

    ''' <summary>
    ''' Looks up a key under the read lock and returns Nothing when it is absent. Publisher
    ''' subscriptions are found here by the publisher's JobId.
    ''' </summary>
    Private Function FindSubscription(SubscriptionKey As Guid) As Subscription
        Dim Sub1 As Subscription = Nothing
        Using MELRADEXReaderWriterWait.CreateReadLock(m_LockSubscriptionDictionary)
            m_Subscriptions.TryGetValue(SubscriptionKey, Sub1)
        End Using
        Return Sub1
    End Function
    ''' <summary>
    ''' Queues one incoming publisher status, and for scheduler publishers also refreshes the cached
    ''' remote-to-local id maps. For the publisher types tested below, it ensures a publisher
    ''' subscription keyed by JobId exists and stores it in JobPubSub. It then renews that
    ''' subscription's LastUpdateTime and merges the status into any entry already queued for the
    ''' JobId. Other publishers are always enqueued as separate entries. m_WorkPending is set only
    ''' when a new entry is enqueued, not on a merge.
    ''' </summary>
    Private Sub UpdatePublisher(PubInfoWrapper As PubInfoWrapper)

        ' Both are reset first, so JobPubSub stays Nothing for publishers that get no dedicated
        ' subscription.
        PubInfoWrapper.RefreshLockList = False
        PubInfoWrapper.JobPubSub = Nothing

        With PubInfoWrapper.PublisherInfo
            ' The caches are replaced wholesale by the latest SPISC publisher's values, and a
            ' Nothing map leaves the previous cache in place. m_LocalDBGuid is updated only
            ' together with the schedule map.
            If .RemoteToLocalScheduleId IsNot Nothing AndAlso .PublisherType = MELRADEXProgramIds.SPISC Then
                'If the Publisher is a Scheduler, let's cache the RemoteToLocalScheduleId for processing tasks.
                SyncLock m_RemoteToLocalScheduleId
                    m_RemoteToLocalScheduleId = .RemoteToLocalScheduleId
                    m_LocalDBGuid = .DBGuid
                End SyncLock
            End If
            If .RemoteToLocalExecId IsNot Nothing AndAlso .PublisherType = MELRADEXProgramIds.SPISC Then
                'If the Publisher is a Scheduler, let's cache the RemoteToLocalExecId for processing tasks.
                SyncLock m_RemoteToLocalExecId
                    m_RemoteToLocalExecId = .RemoteToLocalExecId
                End SyncLock
            End If
            ' Scheduler publishers qualify only while MELRADEXServicesRunning is set in their
            ' Flags.
            If .PublisherType = MELRADEXProgramIds.SPIFE OrElse
               .PublisherType = MELRADEXProgramIds.MELRADEXStd OrElse
               .PublisherType = MELRADEXProgramIds.MELRADEXStdW OrElse
               (.PublisherType = MELRADEXProgramIds.SPISC AndAlso CBool(.Flags And PublisherInfo.StatusChangeFlags.MELRADEXServicesRunning)) Then
                'If this is a Job Publisher or a Schedule publisher. Let's make sure we have a dedicated subscription for it.
                Using MELRADEXReaderWriterWait.CreateUpgradableReadLock(m_LockSubscriptionDictionary)
                    ' The lookup and the add both run while this upgradable lock is held, so
                    ' finding or creating the subscription for a JobId happens in one locked
                    ' region.
                    PubInfoWrapper.JobPubSub = FindSubscription(.JobId)
                    If PubInfoWrapper.JobPubSub Is Nothing Then
                        'Well then, we need to add it.
                        PubInfoWrapper.JobPubSub = New Subscription(.JobId)
                        With PubInfoWrapper.JobPubSub
                            .Request = New SubscribeRequest
                            .Request.RequestId = Guid.NewGuid()
                            .OpContext = PubInfoWrapper.OpContext
                            ' With no WCF operation context, callbacks go to
                            ' MELRADEXStatusBus.CallbackStatus. Otherwise the calling client's
                            ' callback channel is used.
                            If .OpContext Is Nothing Then
                                .CallbackContext = MELRADEXStatusBus.CallbackStatus
                            Else
                                .CallbackContext = .OpContext.GetCallbackChannel(Of ISPIStatusCallback)()
                            End If
                            .LastUpdateTime = DateTime.UtcNow
                            ' The expiry test in FindSubscriptionToProcess reads this stored
                            ' status for the services-running flag and the publisher type.
                            .PublisherCurrentStatus = PubInfoWrapper.PublisherInfo.Clone(PublisherInfo.StatusChangeFlags.AllPublisherSendFlags)
                            .PublisherDetailLevel = PubInfoWrapper.PublisherInfo.PublisherDetailLevel
                            .PublisherLockStatus = New Dictionary(Of Guid, LockStatus)
                            With .Request
                                .ClientVersion = PubInfoWrapper.PublisherInfo.ClientVersion
                                .ComServiceId = PubInfoWrapper.PublisherInfo.ComServiceId
                                .DBGuid = PubInfoWrapper.PublisherInfo.DBGuid
                                .SubscriberType = PubInfoWrapper.PublisherInfo.PublisherType
                                ' The IsPublisher flag makes FindSubscriptionToProcess and
                                ' AddSubscriptionToList treat this entry as a publisher. The empty
                                ' JobId makes it match every new subscriber in
                                ' AddSubscriptionToList. RequestorJobId is the key wildcard needs
                                ' are stored under in PublisherNeeds.
                                .DetailsNeeded = SubscribeRequest.StatusDetailFlags.LockIds Or
                                                 SubscribeRequest.StatusDetailFlags.PendingActions Or
                                                 SubscribeRequest.StatusDetailFlags.IsPublisher
                                .JobId = Guid.Empty
                                .RequestorJobId = PubInfoWrapper.PublisherInfo.JobId
                                .RequestorGroups = ""
                                .RequestorUserId = ""
                                .RequestorMachine = MachineName.LocalMachine.ComputerName
                            End With
                        End With
                        AddSubscriptionToList(PubInfoWrapper.JobPubSub, "Publisher Subscription", True)
                    End If
                End Using
                ' Renewed on every status, whether the subscription is new or existing, so an
                ' active publisher's subscription does not age past ExpireTime.
                PubInfoWrapper.JobPubSub.LastUpdateTime = DateTime.UtcNow
                ' m_PublishQueue and m_PublishQueueByKey change together under this lock. The
                ' ByKey map lets a second status for the same JobId merge into the queued entry
                ' instead of being queued twice.
                SyncLock m_PublishQueue
                    Dim RawPubInfoWrapper As PubInfoWrapper = Nothing
                    If m_PublishQueueByKey.TryGetValue(.JobId, RawPubInfoWrapper) Then
                        If cSPI.cMELRADEXLog.LogIsActive Then
                            cSPI.cMELRADEXLog.InsertMsg("Merging status into existing queued status, RequestId=" & RawPubInfoWrapper.PublisherInfo.RequestId.ToString() & ".", True, True)
                        End If
                        'Instead of adding it, just make this message overlay the existing
                        With RawPubInfoWrapper.PublisherInfo
                            ' Fields guarded by a StatusChange flag are taken from the new status
                            ' only when that flag is set. DBConnectInfo, JobStatistics,
                            ' JobStatisticsL and JobStatus also require a non-Nothing value, while
                            ' the other flagged fields are overwritten even with Nothing. Flags,
                            ' Messages, NumSystemUnresolvedAlerts, RequestId and ScanSubFolder are
                            ' always overwritten.
                            If PubInfoWrapper.PublisherInfo.DBConnectInfo IsNot Nothing AndAlso CBool(PubInfoWrapper.PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.DBConnectInfo) Then .DBConnectInfo = PubInfoWrapper.PublisherInfo.DBConnectInfo
                            If (PubInfoWrapper.PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.FileActionStatuses) Then .FileActionStatuses = PubInfoWrapper.PublisherInfo.FileActionStatuses
                            .Flags = PubInfoWrapper.PublisherInfo.Flags
                            If PubInfoWrapper.PublisherInfo.JobStatistics IsNot Nothing AndAlso CBool(PubInfoWrapper.PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.JobStatistics) Then .JobStatistics = PubInfoWrapper.PublisherInfo.JobStatistics
                            If PubInfoWrapper.PublisherInfo.JobStatisticsL IsNot Nothing AndAlso CBool(PubInfoWrapper.PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.JobStatisticsL) Then .JobStatisticsL = PubInfoWrapper.PublisherInfo.JobStatisticsL
                            If PubInfoWrapper.PublisherInfo.JobStatus IsNot Nothing AndAlso CBool(PubInfoWrapper.PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.JobStatus) Then .JobStatus = PubInfoWrapper.PublisherInfo.JobStatus
                            ' New lock statuses are appended to the queued ones, unless the new
                            ' list starts with an empty LockId, in which case it replaces them.
                            ' For example, queued A,B plus new C gives A,B,C, while queued A,B
                            ' plus new (empty),C gives (empty),C.
                            If PubInfoWrapper.PublisherInfo.LockStatuses IsNot Nothing AndAlso CBool(PubInfoWrapper.PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.LockStatuses) Then
                                Dim LockList As New List(Of LockStatus)
                                If .LockStatuses IsNot Nothing Then
                                    LockList.AddRange(.LockStatuses)
                                    If PubInfoWrapper.PublisherInfo.LockStatuses.Count >= 1 AndAlso
                            PubInfoWrapper.PublisherInfo.LockStatuses(0).LockId = Guid.Empty Then LockList.Clear()
                                End If
                                LockList.AddRange(PubInfoWrapper.PublisherInfo.LockStatuses)
                                .LockStatuses = New LockStatus(LockList.Count - 1) {}
                                .LockStatuses = LockList.ToArray
                            End If
                            .Messages = PubInfoWrapper.PublisherInfo.Messages
                            .NumSystemUnresolvedAlerts = PubInfoWrapper.PublisherInfo.NumSystemUnresolvedAlerts
                            ' A single ObjectChange is first folded into the incoming
                            ' ObjectChangeList, which modifies the incoming status. The whole list
                            ' is then appended to the queued entry, so object changes accumulate
                            ' instead of overwriting each other.
                            If PubInfoWrapper.PublisherInfo.ObjectChange IsNot Nothing Then
                                If PubInfoWrapper.PublisherInfo.ObjectChangeList Is Nothing Then PubInfoWrapper.PublisherInfo.ObjectChangeList = New List(Of ObjectChange)
                                PubInfoWrapper.PublisherInfo.ObjectChangeList.Add(PubInfoWrapper.PublisherInfo.ObjectChange)
                                PubInfoWrapper.PublisherInfo.ObjectChange = Nothing
                            End If
                            If PubInfoWrapper.PublisherInfo.ObjectChangeList IsNot Nothing Then
                                If .ObjectChangeList Is Nothing Then .ObjectChangeList = New List(Of ObjectChange)
                                .ObjectChangeList.AddRange(PubInfoWrapper.PublisherInfo.ObjectChangeList)
                            End If
                            If CBool(PubInfoWrapper.PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.PendingActions) Then .PendingActions = PubInfoWrapper.PublisherInfo.PendingActions
                            If CBool(PubInfoWrapper.PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.Permissions) Then .PermissionsDictionary = PubInfoWrapper.PublisherInfo.PermissionsDictionary
                            If .PublisherDetailLevel <> PubInfoWrapper.PublisherInfo.PublisherDetailLevel Then
                                If cSPI.cMELRADEXLog.LogIsActive Then
                                    cSPI.cMELRADEXLog.InsertMsg("Changing PublisherDetailLevel from " & .PublisherDetailLevel.ToString() &
                                                      " to " & PubInfoWrapper.PublisherInfo.PublisherDetailLevel.ToString() & ", JobId=" & PubInfoWrapper.PublisherInfo.JobId.ToString(), True, True)
                                End If
                                .PublisherDetailLevel = PubInfoWrapper.PublisherInfo.PublisherDetailLevel
                            End If
                            If (PubInfoWrapper.PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.QueuedForRetry) Then .QueuedForRetry = PubInfoWrapper.PublisherInfo.QueuedForRetry
                            If (PubInfoWrapper.PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.RelationStatistics) Then .RelationStatistics = PubInfoWrapper.PublisherInfo.RelationStatistics
                            .RequestId = PubInfoWrapper.PublisherInfo.RequestId
                            .ScanSubFolder = PubInfoWrapper.PublisherInfo.ScanSubFolder
                            ' SendImmediately and StatusChange are ORed, so the queued entry keeps
                            ' every change flag raised by either status, and the flagged fields
                            ' above stay marked for sending.
                            .SendImmediately = .SendImmediately Or PubInfoWrapper.PublisherInfo.SendImmediately
                            .StatusChange = .StatusChange Or PubInfoWrapper.PublisherInfo.StatusChange
                        End With
                    Else
                        'Enqueue a new entry.
                        m_PublishQueue.Enqueue(PubInfoWrapper)
                        ' Indexed by JobId so later statuses for this publisher merge into this
                        ' entry. The TryGetValue above, under the same lock, ensures Add does not
                        ' meet an existing key.
                        m_PublishQueueByKey.Add(.JobId, PubInfoWrapper)
                        m_WorkPending.Set()
                    End If
                End SyncLock
            Else
                ' Other publishers get no ByKey entry, so each of their statuses is queued and
                ' processed separately.
                SyncLock m_PublishQueue
                    'Can't just change an existing entry if it's in progress. Enqueue a new entry.
                    m_PublishQueue.Enqueue(PubInfoWrapper)
                    m_WorkPending.Set()
                End SyncLock
            End If
        End With
    End Sub
    ''' <summary>
    ''' Copies a publisher's relation statistics into the subscriber's StatusPackage when the
    ''' subscriber asked for RelationStatistics and both job id and DBGuid match, with empty meaning
    ''' any. A change is detected only on BytesCopied or FilesScanned: stored 100 bytes and 5 files
    ''' against new 100 and 5 counts as no change. OrigChangesPending is only read here, to log when
    ''' the subscription's ChangesPending differs from it.
    ''' </summary>
    Private Sub PassJobStatus(SubItem As Subscription, PublisherInfo As PublisherInfo, StatusPkg As StatusPackage, ByRef OrigChangesPending As Boolean)
        With SubItem
            If (.Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.RelationStatistics) Then
                If PublisherInfo.RelationStatistics IsNot Nothing Then
                    If PublisherInfo.JobId = .Request.JobId OrElse .Request.JobId = Guid.Empty Then
                        If .Request.DBGuid = Guid.Empty OrElse .Request.DBGuid = PublisherInfo.DBGuid Then
                            'If Job has been switched, this code will add the payload.
                            GetStatusPkgForPublisher(SubItem, StatusPkg, PublisherInfo)
                            With StatusPkg
                                If .RelationStatistics Is Nothing OrElse
                                   .RelationStatistics.BytesCopied <> PublisherInfo.RelationStatistics.BytesCopied OrElse
                                   .RelationStatistics.FilesScanned <> PublisherInfo.RelationStatistics.FilesScanned Then
                                    .RelationStatistics = PublisherInfo.RelationStatistics
                                    .StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.RelationStatistics
                                    .ChangesPending = True
                                    If cSPI.cMELRADEXLog.LogIsActive Then
                                        cSPI.cMELRADEXLog.InsertMsg("Updated  RelationStatistics.", True, True)
                                    End If
                                End If
                                ' A package still pending from earlier also marks the
                                ' subscription. LastUpdateTime is renewed so
                                ' FindSubscriptionToProcess does not expire the subscription.
                                If .ChangesPending Then
                                    SubItem.ChangesPending = True
                                    SubItem.LastUpdateTime = DateTime.UtcNow
                                End If
                            End With
                            If .ChangesPending <> OrigChangesPending AndAlso cSPI.cMELRADEXLog.LogIsActive Then
                                cSPI.cMELRADEXLog.InsertMsg("PassJobStatus PublisherJobId=" & PublisherInfo.JobId.ToString() & ", RequestorJobId=" & .Request.RequestorJobId.ToString() & ", ChangesPending=" & .ChangesPending.ToString(), True, True)
                            End If
                        End If
                    End If
                End If
            End If
        End With
    End Sub
    ''' <summary>
    ''' Builds the lock list one subscriber should receive from one publisher.
    ''' SubItem.PublisherLockStatus records what has been sent, per LockId. Pub_PublisherLockStatus
    ''' is the publisher's current lock set, and PublishersJobKey marks that publisher's entries.
    ''' Locks no longer held become delete markers, while new locks and locks with a later
    ''' NextLockTestTime go out as clones. RefreshLockList forces this pass even when the status
    ''' carries no locks.
    ''' </summary>
    Private Sub PassLockStatus(SubItem As Subscription,
                               PublisherInfo As PublisherInfo,
                               StatusPkg As StatusPackage,
                               RefreshLockList As Boolean,
                               PublishersJobKey As Guid,
                               Pub_PublisherLockStatus As Dictionary(Of Guid, LockStatus))
        With SubItem
            If (PublisherInfo.LockStatuses IsNot Nothing AndAlso
                  PublisherInfo.LockStatuses.Count > 0) OrElse
                 RefreshLockList Then
                If .Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.LockStatus Then
                    If PublisherInfo.JobId = .Request.JobId OrElse .Request.JobId = Guid.Empty Then
                        GetStatusPkgForPublisher(SubItem, StatusPkg, PublisherInfo)
                        If SubItem.PublisherLockStatus Is Nothing Then
                            SubItem.PublisherLockStatus = New Dictionary(Of Guid, LockStatus)
                        End If
                        ' Starts from what is already waiting in the package, deduplicated by
                        ' LockId with the first occurrence kept, so entries not yet sent from
                        ' earlier passes are not lost.
                        Dim LockListToSend As New Dictionary(Of Guid, LockStatus)
                        If StatusPkg.LockStatuses IsNot Nothing Then
                            For Each Lck As LockStatus In StatusPkg.LockStatuses
                                If Not LockListToSend.ContainsKey(Lck.LockId) Then
                                    LockListToSend.Add(Lck.LockId, Lck)
                                End If
                            Next
                        End If
                        'At this point, the PublisherLockStatus list contains everything we've sent or at least tried to send.
                        For I1 As Integer = SubItem.PublisherLockStatus.Count - 1 To 0 Step -1
                            ' Walks the sent list downward by position because entries are removed
                            ' inside the loop. Only entries carrying this publisher's JobKey are
                            ' considered, so other publishers' locks are left alone.
                            With SubItem.PublisherLockStatus.Values(I1)
                                If .JobKey = PublishersJobKey Then
                                    If Not Pub_PublisherLockStatus.ContainsKey(.LockId) Then
                                        If cSPI.cMELRADEXLog.LogIsActive Then
                                            cSPI.cMELRADEXLog.InsertMsg("Deleting LockId=" & .LockId.ToString() &
                                                      ", JobKey=" & .JobKey.ToString() &
                                                      ", for Subscriber JobId=" & SubItem.Request.JobId.ToString(), True, True)
                                        End If
                                        If LockListToSend.ContainsKey(.LockId) Then
                                            LockListToSend.Remove(.LockId)
                                        End If
                                        ' A LockStatus holding only a LockId stands for a removal
                                        ' and replaces any pending update for that lock. The sent
                                        ' record is dropped, so if the lock reappears later it
                                        ' counts as new.
                                        Dim DelLock As New LockStatus With {
                                            .LockId = SubItem.PublisherLockStatus.Values(I1).LockId
                                        }
                                        LockListToSend.Add(.LockId, DelLock)
                                        SubItem.PublisherLockStatus.Remove(.LockId)
                                    End If
                                End If
                            End With
                        Next
                        ' RequestorUserId is upper-cased and split on commas, so owner and
                        ' blocked-user matches ignore case. For example, "usera,userb" matches a
                        ' lock owned by "UserB".
                        Dim UserParts As String() = .Request.RequestorUserId.ToUpperInvariant.Split(","c)
                        For Each CurrentStatus As LockStatus In Pub_PublisherLockStatus.Values
                            'This loop finds the locks that should be sent to the Subscriber and queues them to be sent.
                            If .Request.JobId = Guid.Empty Then
                                ' A wildcard subscriber gets a lock with an empty ComputerName
                                ' only if that lock was sent before. A lock owned by another user
                                ' is sent only when one of the subscriber's users is in its
                                ' BlockedUsers.
                                With CurrentStatus
                                    If Len(.ComputerName) = 0 Then
                                        'Let's send this list back only if it was there before.
                                        If Not SubItem.PublisherLockStatus.ContainsKey(.LockId) Then
                                            'No sense sending a remove of something that was never in the list to begin with.
                                            Continue For
                                        End If
                                    Else
                                        If Not UserParts.Contains(.LockOwner.ToUpperInvariant) Then
                                            'Not your lock. Still want to send if you are blocked and on blocked list.
                                            If .BlockedUsers Is Nothing OrElse .BlockedUsers.Length = 0 Then
                                                Continue For
                                            Else
                                                Dim Blocked As Boolean = False
                                                For Each BlkUser As String In .BlockedUsers
                                                    If UserParts.Contains(BlkUser.ToUpperInvariant) Then
                                                        Blocked = True
                                                        Exit For
                                                    End If
                                                Next
                                                If Not Blocked Then
                                                    Continue For
                                                End If
                                            End If
                                        End If
                                    End If
                                End With
                            Else
                                'LockListToSend always has everything the Subscriber wants. In this case, the Subscriber
                                'only wants locks that block the publisher from running or locks where the Publisher
                                'is requesting it be unblocked.
                                If Not CBool(.Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.LockListIgnoreBlocked) AndAlso
                             Not CBool(CurrentStatus.Flags And LockStatus.StatusFlags.NotReallyBlocked) AndAlso
                             (CurrentStatus.BlockedUsers Is Nothing OrElse
                              CurrentStatus.BlockedUsers.Count = 0) Then
                                    'If nothing was in the list to begin with, why send a remove message?
                                    'Unless the Sub wants all the info regardless if it affects the publisher.
                                    Continue For
                                End If
                            End If
                            ' A lock that was already sent is resent only when its
                            ' NextLockTestTime is later than the recorded one. The record is then
                            ' replaced, so the next pass compares against the newest copy.
                            Dim PrevStatus As LockStatus = Nothing
                            If SubItem.PublisherLockStatus.TryGetValue(CurrentStatus.LockId, PrevStatus) Then
                                If CurrentStatus.NextLockTestTime > PrevStatus.NextLockTestTime Then
                                    Dim LockCopy As LockStatus = CurrentStatus.Clone()
                                    If LockListToSend.ContainsKey(LockCopy.LockId) Then
                                        LockListToSend(LockCopy.LockId) = LockCopy
                                    Else
                                        LockListToSend.Add(LockCopy.LockId, LockCopy)
                                    End If
                                    SubItem.PublisherLockStatus(LockCopy.LockId) = LockCopy
                                    If cSPI.cMELRADEXLog.LogIsActive Then
                                        cSPI.cMELRADEXLog.InsertMsg("Updated LockId=" & LockCopy.LockId.ToString() &
                                              ", JobKey=" & LockCopy.JobKey.ToString() &
                                              ", for Subscriber JobId=" & SubItem.Request.JobId.ToString(), True, True)
                                    End If
                                End If
                            Else
                                'Any time a new thing comes in, put it in the list of those to send.
                                Dim LockCopy As LockStatus = CurrentStatus.Clone()
                                If LockListToSend.ContainsKey(LockCopy.LockId) Then
                                    LockListToSend(LockCopy.LockId) = LockCopy
                                Else
                                    LockListToSend.Add(LockCopy.LockId, LockCopy)
                                End If
                                SubItem.PublisherLockStatus.Add(LockCopy.LockId, LockCopy)
                                If cSPI.cMELRADEXLog.LogIsActive Then
                                    cSPI.cMELRADEXLog.InsertMsg("Adding LockId=" & LockCopy.LockId.ToString() &
                                              ", JobKey=" & LockCopy.JobKey.ToString() &
                                              ", for Subscriber JobId=" & SubItem.Request.JobId.ToString(), True, True)
                                End If
                            End If
                        Next
                        ' The package's list is replaced even when it is empty, which drops
                        ' earlier pending entries. Change flags, ChangesPending and LastUpdateTime
                        ' are set only when something is to be sent.
                        StatusPkg.LockStatuses = LockListToSend.Values.ToArray()
                        If LockListToSend.Count > 0 Then
                            StatusPkg.StatusChange = StatusPkg.StatusChange Or PublisherInfo.StatusChangeFlags.LockStatuses
                            StatusPkg.ChangesPending = True
                            'This is a fix for what happened earlier where it loses its lastsendtime and thinks it is the first time
                            If StatusPkg.ChangesPending Then
                                SubItem.ChangesPending = True
                                SubItem.LastUpdateTime = DateTime.UtcNow
                            End If
                            If cSPI.cMELRADEXLog.LogIsActive Then
                                cSPI.cMELRADEXLog.InsertMsg("Updated  LockListToSend.", True, True)
                            End If
                        End If
                    End If
                End If
            End If
        End With
    End Sub
#End Region 'Private Methods
End Class
