Option Explicit On
Option Strict On
Option Infer Off

Imports System.Reflection
Imports System.ServiceModel
Imports AltaNix
Imports AltaNix.MELRADEXComServiceBase
Imports SPIComServiceSetLib.MELRADEXComServiceSet
Imports SPIDBLib.SPIDB
Imports ZendaTec
Imports ZendaTec.FileTransferFileIOShared
Imports SPILicenseLib.SPILicense
Imports LandaRia
Imports LandaRia.MELRADEXBase
Imports LandaRia.MELRADEXReaderWriterWait
Imports LandaRia.MELRADEXReaderWriterLockSlim
Imports SPIStdBaseWLib
Imports ElvaVo.MELRADEXEnums
Imports RalveTec.ServiceBus

''' <summary>
''' Main class and entry-point for the MELRADEXStatus Com Service
''' </summary>
''' <remarks></remarks>
Partial Public Class MELRADEXStatus
  Inherits MELRADEXServiceBase

#Region "Publishers"
  Private Function PreparePkgsForSub(ForGroups As Boolean, PublisherStatus As Dictionary(Of String, StatusPackage), SubItem As Subscription,
                                      ExpireTime As Date, MaxBytesToSend As Integer, Pkgs As List(Of StatusPackage), SubscriptionDictionaryCopy As Dictionary(Of Guid, Subscription)) As Boolean
    Dim MorePkgs As Boolean = False
    Dim BytesToSend As Integer = 0
    ' Walks from the last entry to the first so that removing the current key does not shift the
    ' entries still to be visited. The index is used on both PublisherStatus and
    ' SubItem.PublisherStatus, so callers must pass the subscription's own dictionary.
    For ndx As Integer = PublisherStatus.Count - 1 To 0 Step -1
      Dim StatusPkg As StatusPackage = PublisherStatus.Values(ndx)
      If ForGroups = False OrElse CBool(StatusPkg.Flags And StatusPackage.StatusPkg_Flags.MFTRuleSet) Then
        Dim SubItemStatusSubscription As Subscription = Nothing
        ' Each key must hold a "|" followed by a Guid, the key of the publisher's own
        ' subscription. Without the "|" the index fails, and a malformed Guid makes New Guid
        ' throw.
        Dim pkgKey() As String = SubItem.PublisherStatus.Keys(ndx).Split("|"c)
        Dim subItemKey As Guid = New Guid(pkgKey(1))
        SubscriptionDictionaryCopy.TryGetValue(subItemKey, SubItemStatusSubscription)
        If cServiceBus.LastWakeTime > StatusPkg.LastChangeDate Then
          StatusPkg.LastChangeDate = cServiceBus.LastWakeTime
        End If
        ' A package is dropped only when both tests hold: it is older than ExpireTime, and its
        ' publisher's subscription is no longer in the copy. Old status from a publisher that is
        ' still subscribed is kept.
        If StatusPkg.LastChangeDate < ExpireTime AndAlso SubItemStatusSubscription Is Nothing Then
          ' This one is too old and the publisher has gone away... Toss it.
          Dim Key As String = SubItem.PublisherStatus.Keys(ndx)
          SubItem.PublisherStatus.Remove(Key)
          If cSPI.cMELRADEXLog.LogIsActive Then
            cSPI.cMELRADEXLog.InsertMsg($"Dropping obsolete status for JobId={Key.ToString}")
          End If
        Else
          If StatusPkg.ChangesPending Then
            ' Stops once less than 4096 bytes of the budget remain. For example, with
            ' MaxBytesToSend = 18,139 the loop exits as soon as BytesToSend passes 14,043, and
            ' MorePkgs tells the caller to come back for the rest.
            If BytesToSend > MaxBytesToSend - 4096 Then  ' Take a shot at getting everything from publisher in one message.
              MorePkgs = True
              Exit For
            End If
            ' Grab the smaller of what's available to send or what's available to fill the buffer.
            ' Otherwise we can end up with a thread fragmentation situation where publishers with a lot of pending changes
            ' hog the whole buffer.
            Dim MoveAmt As Integer = MaxBytesToSend - BytesToSend
            Dim MovedPkg As StatusPackage = StatusPkg.MoveStatus(MoveAmt)
            BytesToSend += MovedPkg.ClassSize
            If cSPI.cMELRADEXLog.LogIsActive Then
              cSPI.cMELRADEXLog.InsertMsg($"Pub Pkg.ChangesPending={StatusPkg.ChangesPending}, BytesToSend={BytesToSend:n0}, BytesAvail={MaxBytesToSend - BytesToSend:n0}, ScheduleId={StatusPkg.ScheduleId:n0}, RuleSetId={StatusPkg.RuleSetId}")
            End If
            If BytesToSend > MaxBytesToSend AndAlso cSPI.cMELRADEXLog.LogIsActive Then
              cSPI.cMELRADEXLog.InsertMsg("Buffer overfilled with package: " & Environment.NewLine & MovedPkg.ToString)
            End If
            Pkgs.Add(MovedPkg)  ' this only makes copies of the package, so I don't free anything up.
            ' This package may never be sent to the subscriber, b/c we're asking about the publisher
            ' itself, but if it gets sent, it's sent to the publisher.
            MorePkgs = MorePkgs OrElse StatusPkg.ChangesPending
          End If
          StatusPkg = Nothing
        End If
      End If
    Next
    Return MorePkgs
  End Function
#Region "Publisher Queue/Worker Process"

  Private Sub StatusWorker()

    Dim EnterExitId As Integer
    Try
      cSPI.LogTaskId = m_ServiceLogTaskId
      ' There is a worker process invoked by the DBLink Component Services when
      ' this is started.  This process removes the next status package from the queue.
      EnterExitId = cSPI.MELRADEXEnter(ModuleName & "." & MethodBase.GetCurrentMethod.Name, LandaRia.MELRADEXBase.EnterExitTraceLevels.High)

      While cSPI.MELRADEX_TerminateProgram = False
        Dim PubWrapper As PubInfoWrapper
        Dim ThisTimeout As TimeSpan = TimeSpan.FromMilliseconds(15)
        ' The wait is 15 ms when an immediate send is pending. Otherwise it lasts until the next
        ' send, clamped to between 15 ms and 5 minutes. A send due in 2 s waits 2 s, one due in
        ' 10 minutes waits 5 minutes, and one already past waits 15 ms. Setting m_WorkPending
        ' ends the wait early.
        If m_NextSendToSubscribers <> DBDateZero Then
          ThisTimeout = m_NextSendToSubscribers - Date.UtcNow
          If ThisTimeout.TotalMinutes > 5 Then
            ThisTimeout = TimeSpan.FromMinutes(5)
          ElseIf ThisTimeout.TotalMilliseconds < 15 Then
            ThisTimeout = TimeSpan.FromMilliseconds(15)
          End If
        End If
        m_WorkPending.WaitOne(ThisTimeout)
        If cSPI.MELRADEX_TerminateProgram Then
          Exit While
        End If
        PubWrapper = Nothing
        ' When 10 or more workers are running and the send is due, no item is dequeued on this
        ' pass, so the send to subscribers below still runs instead of blocking on the worker
        ' semaphore.
        If m_NumActiveWorkers < 10 OrElse Date.UtcNow < m_NextSendToSubscribers Then
          SyncLock m_PublishQueue
            If cSPI.cMELRADEXLog.LogIsActive Then
              cSPI.cMELRADEXLog.InsertMsg($"m_PublishQueue.Count={m_PublishQueue.Count:n0}, m_NextSendToSubscribers.ToLocalTime={m_NextSendToSubscribers.ToLocalTime:yyyy-MM-dd HH:mm:ss.fff}")
            End If
            If m_PublishQueue.Count = 0 Then
              ' Reset only when the queue is empty, so the wait above times out instead of
              ' spinning while there is nothing to do.
              m_WorkPending.Reset()
            Else
              PubWrapper = m_PublishQueue.Dequeue
              If PubWrapper.JobPubSub IsNot Nothing Then
                ' A dequeued wrapper is no longer pending, so its JobId entry is removed.
                ' Wrappers without a JobPubSub are not removed here.
                m_PublishQueueByKey.Remove(PubWrapper.PublisherInfo.JobId)
              End If
            End If
          End SyncLock
        End If
        ' Read before the worker starts, because ProcessPublish can set m_NextSendToSubscribers
        ' to DBDateZero at any time. DBDateZero here means an immediate send was asked for, and
        ' that is passed on as ForceSends.
        Dim ChangesOnly As Boolean = m_NextSendToSubscribers = DBDateZero
        If PubWrapper IsNot Nothing Then
          ' This pauses the thread if we've got max active workers maxed.
          m_PublishWorkersSemaphore.WaitOne()
          Threading.Interlocked.Increment(m_NumActiveWorkers)
          If cSPI.cMELRADEXLog.LogIsActive Then
            cSPI.cMELRADEXLog.InsertMsg($"Starting ProcessPublish on worker thread. m_NumActiveWorkers={m_NumActiveWorkers:n0}")
          End If
          Task.Factory.StartNew(Sub()
                                  ProcessPublish(PubWrapper)
                                End Sub)
        End If

        ' DBDateZero is earlier than any current time, so an immediate request always passes
        ' this test. The next time is set before sending, so a publish that asks for an earlier
        ' send while this one runs is not overwritten afterwards.
        If Date.UtcNow >= m_NextSendToSubscribers Then
          m_NextSendToSubscribers = Date.UtcNow.AddMinutes(5)
          ProcessSendToSubscribers(ChangesOnly)
        End If
      End While
    Catch ex As Exception
      SPI_AssertNotify(ex)
    Finally
      cSPI.MELRADEXExit(EnterExitId)
    End Try
  End Sub
  ''' <summary>
  ''' Each status publish consists of a package of information from an MELRADEX Component Service regarding the
  ''' features it has provided.  These features consist of primarily diagnostic information about the status
  ''' of processing done by the component service.
  ''' </summary>
  ''' <param name="PubInfoWrapper"></param>
  ''' <remarks></remarks>
  Private Sub ProcessPublish(PubInfoWrapper As PubInfoWrapper)
    Dim EnterExitId As Integer
    Try
      cSPI.LogTaskId = m_ServiceLogTaskId
      ' Directly insert the status passed to the database.
      EnterExitId = cSPI.MELRADEXEnter(ModuleName & "." & MethodBase.GetCurrentMethod.Name, LandaRia.MELRADEXBase.EnterExitTraceLevels.High)

      Dim PublisherInfo As PublisherInfo = PubInfoWrapper.PublisherInfo
      If cSPI.cMELRADEXLog.LogIsActive Then
        cSPI.cMELRADEXLog.InsertMsg($"PublisherInfo RequestId={PublisherInfo.RequestId}, m_PublishQueue.Count={m_PublishQueue.Count:n0}, m_NumActiveWorkers={m_NumActiveWorkers:n0}" &
                               Environment.NewLine &
                               $"    PublisherType={PublisherInfo.PublisherType}, Flags={PublisherInfo.Flags}")
      End If
      Dim SavePubInfo As Boolean = False
      If PubInfoWrapper.JobPubSub IsNot Nothing Then
        SavePubInfo = SavePublisherStatus(PubInfoWrapper)
      End If

      ' A delete clears the deleted object's status only when it names a schedule or rule set
      ' and is not a TrustedDirectories change. The list below follows the same rule.
      If PublisherInfo.ObjectChange IsNot Nothing AndAlso
         (PublisherInfo.ObjectChange.ScheduleId <> 0 OrElse PublisherInfo.ObjectChange.RuleSetId <> Guid.Empty) AndAlso
         CBool(PublisherInfo.ObjectChange.Flags And ObjectChange.ChangeFlags.Delete) AndAlso
         PublisherInfo.ObjectChange.PropertyType <> PropertyPageTypes.TrustedDirectories Then
        RemoveDeletedObjStatus(PublisherInfo.ObjectChange)
      End If

      If PublisherInfo.ObjectChangeList IsNot Nothing Then
        For Each OC As ObjectChange In PublisherInfo.ObjectChangeList
          If CBool(OC.Flags And ObjectChange.ChangeFlags.Delete) Then
            If OC.ScheduleId <> 0 OrElse OC.RuleSetId <> Guid.Empty Then
              If OC.PropertyType <> PropertyPageTypes.TrustedDirectories Then
                RemoveDeletedObjStatus(OC)
              End If
            End If
          End If
        Next
      End If

      'Check if this publisher is in the job permissions table. 
      'A programmatic publisher will call PopulatePublisherJobReqs from the component service. 
      JobPermissions.SavePublishedPermissions(PublisherInfo)

      ' Look for subscribers
      Dim SubDict As Dictionary(Of Guid, Subscription) = SubscriptionDictionary()
      ' Holds subscriber keys that no longer exist in the subscription dictionary. They are
      ' removed later under the write lock, because SubscriberKeys is being enumerated here.
      Dim SubscriptionCopy As New List(Of Guid)
      Dim Subscribers As New List(Of Subscription)
      Dim EndpointClientStatus As Dictionary(Of String, PublisherInfo) = Nothing
      Dim CurrentStatus As PublisherInfo = Nothing
      Dim PublisherJobKey As Guid = Guid.Empty
      Dim LockStatuses As Dictionary(Of Guid, LockStatus) = Nothing
      ' Get the subscribers with Job Reqs
      Dim LocalJobPubScrb As Subscription = PubInfoWrapper.JobPubSub
      ' The publisher's data is copied under its read lock so UpdateStatusForSubscriber can work
      ' without holding that lock.
      If LocalJobPubScrb IsNot Nothing AndAlso LocalJobPubScrb.SubscriptionLock IsNot Nothing Then
        ' Take a copy of the publisher stuff while in the lock for thread safety.
        Using MELRADEXReaderWriterWait.CreateReadLock(LocalJobPubScrb.SubscriptionLock)
          For Each PubSubScr As Guid In LocalJobPubScrb.SubscriberKeys
            Dim JobSubItem As Subscription = Nothing
            If SubDict.TryGetValue(PubSubScr, JobSubItem) Then
              Subscribers.Add(JobSubItem)
            Else
              SubscriptionCopy.Add(PubSubScr)
            End If
          Next
          If LocalJobPubScrb.EndpointClientStatus IsNot Nothing Then
            EndpointClientStatus = New Dictionary(Of String, PublisherInfo)(LocalJobPubScrb.EndpointClientStatus)
          End If
          If LocalJobPubScrb.PublisherCurrentStatus IsNot Nothing Then
            CurrentStatus = LocalJobPubScrb.PublisherCurrentStatus.Clone
          End If
          PublisherJobKey = LocalJobPubScrb.PublishersJobKey
          ' The job key is looked up once, from the first lock status, and stored on the
          ' subscription. It stays Guid.Empty when no lock status exists.
          If PublisherJobKey = Guid.Empty Then
            If PublisherInfo.LockStatuses IsNot Nothing AndAlso PublisherInfo.LockStatuses.Count > 0 Then
              PublisherJobKey = PublisherInfo.LockStatuses(0).JobKey
            ElseIf LocalJobPubScrb.PublisherLockStatus IsNot Nothing AndAlso LocalJobPubScrb.PublisherLockStatus.Count > 0 Then
              PublisherJobKey = LocalJobPubScrb.PublisherLockStatus.Values(0).JobKey
            End If
            LocalJobPubScrb.PublishersJobKey = PublisherJobKey
          End If
          If LocalJobPubScrb.PublisherLockStatus IsNot Nothing Then
            LockStatuses = New Dictionary(Of Guid, LockStatus)(LocalJobPubScrb.PublisherLockStatus)
          End If
        End Using
        ' Make sure the subscriber is still there before updating the status on them.
        Using MELRADEXReaderWriterWait.CreateReadLock(m_LockSubscriptionDictionary)
          ' Checked again here because the lock may have been cleared after the copy above.
          If LocalJobPubScrb.SubscriptionLock Is Nothing Then
            ' If this occurs, the subscription is about to be removed from the subscription
            ' dictionary.
            If cSPI.cMELRADEXLog.LogIsActive Then
              cSPI.cMELRADEXLog.InsertMsg($"Subscription disposed. LastUpdateTime={LocalJobPubScrb.LastUpdateTime:yyyy-MM-dd HH:mm:ss}, SubscriberType={LocalJobPubScrb.Request.SubscriberType}" & Environment.NewLine &
                                      If(LocalJobPubScrb.PublisherCurrentStatus Is Nothing, "    PublisherCurrentStatus=Nothing", $"    PublisherType={LocalJobPubScrb.PublisherCurrentStatus.PublisherType}, Flags={LocalJobPubScrb.PublisherCurrentStatus.Flags}"))
            End If
          Else
            Using MELRADEXReaderWriterWait.CreateWriteLock(LocalJobPubScrb.SubscriptionLock)
              For Each GoneSub As Guid In SubscriptionCopy
                If cSPI.cMELRADEXLog.LogIsActive Then
                  cSPI.cMELRADEXLog.InsertMsg($"Removing SubscriptionKey={GoneSub}")
                End If
                LocalJobPubScrb.SubscriberKeys.Remove(GoneSub)
              Next
            End Using
          End If
        End Using
      Else
        ' Use all the subscribers to get info about the publisher
        Using MELRADEXReaderWriterWait.CreateReadLock(m_LockSubscriptionDictionary)
          For Each SubScrb As Subscription In m_Subscriptions.Values
            If (SubScrb.Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.IndicateDirectPublisherStatus) <> 0 Then
              Subscribers.Add(SubScrb)
            End If
          Next
        End Using
      End If

      For Each SubItem As Subscription In Subscribers
        UpdateStatusForSubscriber(SubItem, LocalJobPubScrb, PublisherInfo, SavePubInfo, EndpointClientStatus, CurrentStatus, PublisherJobKey, LockStatuses)
      Next

      If LocalJobPubScrb IsNot Nothing AndAlso
         LocalJobPubScrb.PublisherCurrentStatus IsNot Nothing AndAlso LocalJobPubScrb.SubscriptionLock IsNot Nothing Then
        ' Get rid of the changes, keeping only the flags in the status change mask.
        Using MELRADEXReaderWriterWait.CreateWriteLock(LocalJobPubScrb.SubscriptionLock)
          ' Runs after every subscriber has been updated, so each of them saw the full change
          ' set before the bits outside the mask are cleared.
          LocalJobPubScrb.PublisherCurrentStatus.StatusChange = LocalJobPubScrb.PublisherCurrentStatus.StatusChange And CType(6153, PublisherInfo.StatusChangeFlags)
        End Using
      End If
      If CBool(PublisherInfo.Flags And PublishFlags.BeingLocked) Then
        ' If this is a publisher lock request, then it is being processed by another server, 
        ' so we need to block the other server from sending the status message right away.
        If PublisherInfo.PublisherType = MELRADEXProgramIds.SGMGR OrElse PublisherInfo.PublisherMachine.ToUpperInvariant <> MachineName.LocalMachine.ComputerNameUpper Then
          PublisherInfo.SendImmediately = False
        End If
      End If
      ' DBDateZero makes the worker loop wake within 15 ms and send with ForceSends set.
      ' Otherwise the send is only ever pulled earlier, never pushed later. A send 5 minutes
      ' away becomes 1 s away, while one already 0.5 s away stays as it is.
      If PublisherInfo.SendImmediately Then
        m_NextSendToSubscribers = DBDateZero
      Else
        Dim SendTime As Date = Date.UtcNow.AddSeconds(1)
        If SendTime < m_NextSendToSubscribers Then
          m_NextSendToSubscribers = SendTime
        End If
      End If
      m_WorkPending.Set()
    Catch ex As Exception
      SPI_AssertNotify(ex)
    Finally
      cSPI.MELRADEXExit(EnterExitId)
      ' In Finally so the worker count and semaphore are given back even when processing throws.
      ' Otherwise StatusWorker would eventually block on the semaphore forever.
      Threading.Interlocked.Decrement(m_NumActiveWorkers)
      If cSPI.cMELRADEXLog.LogIsActive Then
        cSPI.cMELRADEXLog.InsertMsg($"m_NumActiveWorkers={m_NumActiveWorkers:n0}")
      End If
      m_PublishWorkersSemaphore.Release()
    End Try
  End Sub
  ''' <summary>
  ''' Main routine that takes the next pending status package from the Process Queue and sends it to all
  ''' clients.
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub ProcessSendToSubscribers(ForceSends As Boolean)

    Dim EnterExitId As Integer
    Try
      EnterExitId = cSPI.MELRADEXEnter(ModuleName & "." & MethodBase.GetCurrentMethod.Name, LandaRia.MELRADEXBase.EnterExitTraceLevels.High)

      ' We only need to find the first subscriber that has something pending to send.
      Dim SubscriberId As MELRADEXProgramIds
      Dim CommandsToSend As Queue(Of CommandRequest)
      Dim ChangesToSend As List(Of ObjectChange)
      Dim PkgsToSend As List(Of StatusPackage)
      Dim PublisherNeeds As Dictionary(Of Guid, SubscribeRequest.StatusDetailFlags)
      Dim CbToLow As New Action(Sub()
                                  SendLicenseUpdates()  ' should set m_NeedClientLicenseExchange to false
                                End Sub)
      ' License updates run on their own task so the send loop is not delayed.
      If m_NeedClientLicenseExchange Then
        Task.Factory.StartNew(CbToLow)
      End If
      ' Status unchanged for more than 6 minutes is treated as expired by PreparePkgsForSub.
      ' That is one full 5-minute send cycle plus a minute.
      Dim MinAgeForForcedSend As Date = Date.UtcNow.AddMinutes(-6)
      PublisherNeeds = New Dictionary(Of Guid, SubscribeRequest.StatusDetailFlags)

      While True
        PkgsToSend = New List(Of StatusPackage)
        CommandsToSend = Nothing
        ChangesToSend = Nothing
        Dim CallbackContext As ISPIStatusCallback
        Dim OpContext As OperationContext
        Dim SubscriberJobId As Guid = Guid.Empty
        Dim SubscriberUserId As String = ""
        Dim SubscriberMachine As String = ""
        Dim SubscriberNeeds As SubscribeRequest.StatusDetailFlags = CType(0, SubscribeRequest.StatusDetailFlags)
        Dim ComServiceId As Guid = Guid.Empty
        ' Budget for status packages per message. For example, a MaxMessageSize of 65,536 gives
        ' (65,536 - 2,048) / 3.5 = 18,139 after rounding.
        Dim BufferSize As Integer = CType((MaxMessageSize - 2048) / 3.5, Integer)
        Dim ClientVersion As Integer
        ' One subscription is handled per pass. The loop ends when FindSubscriptionToProcess
        ' returns Nothing.
        Dim SubItem As Subscription = FindSubscriptionToProcess(ForceSends, MinAgeForForcedSend, PublisherNeeds)
        If SubItem Is Nothing Then
          Exit While
        End If
        ' A callback channel that is neither open nor opening cannot be sent to, so the
        ' subscription is deleted. Opening is kept.
        If SubItem.OpContext IsNot Nothing AndAlso
           SubItem.OpContext.Channel.State <> CommunicationState.Opened AndAlso SubItem.OpContext.Channel.State <> CommunicationState.Opening Then
          DeleteSubscription(SubItem.Key, $"Callback not open. ")
        Else
          If SubItem.SubscriptionLock IsNot Nothing Then
            Dim SubDict As Dictionary(Of Guid, Subscription) = SubscriptionDictionary()
            Using MELRADEXReaderWriterWait.CreateWriteLock(SubItem.SubscriptionLock)
              With SubItem
                SubscriberId = .Request.SubscriberType
                SubscriberJobId = .Request.RequestorJobId
                SubscriberUserId = .Request.RequestorUserId
                SubscriberMachine = .Request.RequestorMachine
                SubscriberNeeds = .Request.DetailsNeeded
                ComServiceId = .Request.ComServiceId
                ClientVersion = .Request.ClientVersion
                ' Now form the messages that we need to transmit to the client.
                If cSPI.cMELRADEXLog.LogIsActive Then
                  cSPI.cMELRADEXLog.InsertMsg($"Preparing msg for SubscriberJobId={SubscriberJobId}, SubscriberMachine={SubscriberMachine}, SubscriberType={SubscriberId}")
                End If
                OpContext = .OpContext
                CallbackContext = .CallbackContext
                ' Only one kind of work goes out per pass, in this priority: commands, then
                ' object changes, then status. Taken collections are set to Nothing under the
                ' write lock, so anything arriving later starts a new collection.
                If .Commands IsNot Nothing AndAlso .Commands.Count > 0 Then
                  CommandsToSend = .Commands
                  .Commands = Nothing
                ElseIf .ObjectChanges IsNot Nothing AndAlso .ObjectChanges.Count > 0 Then
                  ChangesToSend = .ObjectChanges
                  .ObjectChanges = Nothing
                ElseIf .PublisherStatus IsNot Nothing AndAlso .PublisherStatus.Count > 0 Then
                  Dim AddedMFTPkg As Boolean = False
                  ' For these three subscriber types under MFT, MFT packages are prepared first.
                  ' A full pass runs only if that one left nothing pending.
                  If cSPI.IsMFT Then
                    If SubItem.Request.SubscriberType = MELRADEXProgramIds.ControlCenter OrElse
                       SubItem.Request.SubscriberType = MELRADEXProgramIds.WebController OrElse
                       SubItem.Request.SubscriberType = MELRADEXProgramIds.SGMGRTray Then
                      AddedMFTPkg = PreparePkgsForSub(True, .PublisherStatus, SubItem, MinAgeForForcedSend, BufferSize, PkgsToSend, SubDict)
                    End If
                  End If
                  If Not AddedMFTPkg Then  ' prioritize the MFT group condensing into non-MFT packages
                    AddedMFTPkg = PreparePkgsForSub(False, .PublisherStatus, SubItem, MinAgeForForcedSend, BufferSize, PkgsToSend, SubDict)
                  End If
                  ' Recomputed after preparing the packages, so the subscription stays pending
                  ' while status remains or while commands or changes exist.
                  .ChangesPending = AddedMFTPkg OrElse (.Commands IsNot Nothing AndAlso .Commands.Count > 0) OrElse (.ObjectChanges IsNot Nothing AndAlso .ObjectChanges.Count > 0)
                  If CommandsToSend Is Nothing AndAlso PkgsToSend.Count = 0 AndAlso ChangesToSend Is Nothing Then
                    .ChangesPending = False
                    Continue While
                  Else
                    .LastUpdateTime = Date.UtcNow
                  End If
                Else
                  .ChangesPending = False
                  Continue While
                End If
              End With
            End Using

            If CommandsToSend IsNot Nothing Then
              Dim SendCallback As ISPIStatusCallback = CallbackContext
              Dim SendOpContext As OperationContext = OpContext
              Dim SendJobId As Guid = SubscriberJobId
              Dim SendUserId As String = SubscriberUserId
              Dim SendMachine As String = SubscriberMachine
              Dim SendNeeds As SubscribeRequest.StatusDetailFlags = SubscriberNeeds
              Dim SendComSvcId As Guid = ComServiceId
              Dim SendSubscriberId As MELRADEXProgramIds = SubscriberId
              Dim SendClientVersion As Integer = ClientVersion
              ' The task gets its own copy of the collection and of every value it needs, so
              ' later passes of this loop cannot change what it sends.
              Dim SendCommands As New Queue(Of CommandRequest)(CommandsToSend)
              If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg($"Starting SendCommandToDest task to send {SendCommands.Count:n0} command to {SendMachine}")
              End If
              Task.Factory.StartNew(Sub()
                                      SendCommandToDest(SendCommands, SendSubscriberId, SendJobId, SendUserId, SendMachine, SendNeeds, SendComSvcId, SendClientVersion, SendCallback, SendOpContext)
                                    End Sub)
            ElseIf ChangesToSend IsNot Nothing AndAlso ChangesToSend.Count > 0 Then
              ' Send only changes that may have occurred.  The point of the program logic for this is
              ' that some changes may be missed, because the status changes will only reflect the largest
              ' version number and the most recent properties.  This can cause properties to be missed
              ' when multiple property changes are flushed to the status service before it is retrieved.

              ' A partial solution to this is for the SGTray or Control Center to check the version numbers
              ' when retrieving the status list from the service as opposed to checking the version number
              ' on disk.  Thus the more agile processes are able to keep pace with updates and catch all other
              ' or simultaneous updates that might otherwise be missed.
              Dim SendCallback As ISPIStatusCallback = CallbackContext
              Dim SendOpContext As OperationContext = OpContext
              Dim SendJobId As Guid = SubscriberJobId
              Dim SendUserId As String = SubscriberUserId
              Dim SendMachine As String = SubscriberMachine
              Dim SendNeeds As SubscribeRequest.StatusDetailFlags = SubscriberNeeds
              Dim SendComSvcId As Guid = ComServiceId
              Dim SendSubscriberId As MELRADEXProgramIds = SubscriberId
              Dim SendChanges As New List(Of ObjectChange)(ChangesToSend)
              If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg($"Starting SendObjChangeToDest task to send {SendChanges.Count:n0} Object Changes to {SendMachine}")
              End If
              Task.Factory.StartNew(Sub()
                                      SendObjChangeToDest(SendChanges, SendSubscriberId, SendJobId, SendUserId, SendMachine, SendNeeds, SendComSvcId, SendOpContext, SendCallback)
                                    End Sub)
            ElseIf PkgsToSend.Count > 0 Then
              ' Any one message package may not fully prepare. The Server task then runs 
              ' in a loop trying to prepare packages until ChangesPending becomes no longer true, or the subscriber doesn't ack a msg.
              Dim SendCallback As ISPIStatusCallback = CallbackContext
              Dim SendOpContext As OperationContext = OpContext
              Dim SendJobId As Guid = SubscriberJobId
              Dim SendUserId As String = SubscriberUserId
              Dim SendMachine As String = SubscriberMachine
              Dim SendNeeds As SubscribeRequest.StatusDetailFlags = SubscriberNeeds
              Dim SendComSvcId As Guid = ComServiceId
              Dim SendSubscriberId As MELRADEXProgramIds = SubscriberId
              Dim SendPkgs As New List(Of StatusPackage)(PkgsToSend)
              If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg($"Starting SendPkgsToDest task to send {SendPkgs.Count:n0} StatusPackages to {SendMachine}, MaxBytesToSend={BufferSize:n0}, MaxMessageSize={MaxMessageSize:n0}")
              End If
              ' Each one of these takes over a megabtye of stack user address space. Thus they can cause a strain on resources.
              ' Limit them with a semaphore count
              m_LimitSendWorkers.WaitOne()
              Task.Factory.StartNew(Sub()
                                      SendPkgsToDest(SendPkgs, SendSubscriberId, SendJobId, SendUserId, SendMachine, SendNeeds, SendComSvcId, SendCallback, SendOpContext)
                                    End Sub)
            End If
          End If
        End If
      End While

      ' PublisherNeeds was passed to every FindSubscriptionToProcess call above, and that data
      ' is used here.
      NotifyPublishers(PublisherNeeds)

    Catch ex As Exception
      SPI_AssertNotify(ex)
    Finally
      cSPI.MELRADEXExit(EnterExitId)
    End Try
  End Sub
  ''' <summary>
  ''' If publishers have no subscribers, set their level of requested detail to none--otherwise set it to all.
  ''' This ensures that EndpointclientStatus will be populated under the publisher, and that subscribers for
  ''' Endpoint client status will receive real time status pushes. 
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub NotifyPublishers(PublisherNeeds As Dictionary(Of Guid, SubscribeRequest.StatusDetailFlags))

    Dim EnterExitId As Integer
    Try
      EnterExitId = cSPI.MELRADEXEnter(ModuleName & "." & MethodBase.GetCurrentMethod.Name, LandaRia.MELRADEXBase.EnterExitTraceLevels.High)

      Dim ServiceId As Guid
      Dim NeedsDetailedPubStatus As SubscribeRequest.StatusDetailFlags
      While True
        Dim PubCallback As ISPIStatusCallback = Nothing
        Dim OpCxt As OperationContext = Nothing
        Dim PubJob As Guid = Guid.Empty
        Dim PubMachine As String = ""
        ' One publisher is notified per pass. After a deletion the scan restarts, because the
        ' dictionary being enumerated has changed.
        For Each Subscriber As Subscription In SubscriptionDictionary.Values
          If Subscriber.OpContext IsNot Nothing AndAlso
              Subscriber.OpContext.Channel.State <> CommunicationState.Opened AndAlso Subscriber.OpContext.Channel.State <> CommunicationState.Opening Then
            ' Service bus subscriptions are never deleted here, even with a closed channel.
            If Subscriber.Request.SubscriberType = MELRADEXProgramIds.MELRADEXServiceBus OrElse
               Subscriber.Request.SubscriberType = MELRADEXProgramIds.ServiceBusUM OrElse
               Subscriber.Request.SubscriberType = MELRADEXProgramIds.SBManageBackup Then
              Continue For
            Else
              DeleteSubscription(Subscriber.Key, $"Callback is not open. ")
              Continue While
            End If
          End If
          If CBool(Subscriber.Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.RequestPublisherDetails) Then
            NeedsDetailedPubStatus = CType(0, SubscribeRequest.StatusDetailFlags)
            If PublisherNeeds.ContainsKey(Subscriber.Request.RequestorJobId) Then
              ' IncludesMFTStatus is always stripped from what a publisher is told.
              NeedsDetailedPubStatus = PublisherNeeds.Item(Subscriber.Request.RequestorJobId) And (Not CType(SubscribeRequest.StatusDetailFlags.IncludesMFTStatus, SubscribeRequest.StatusDetailFlags))
            End If
            ' PublisherDetailLevel is updated before the notify task starts, so the next scan
            ' skips this subscriber and the loop ends.
            If NeedsDetailedPubStatus <> Subscriber.PublisherDetailLevel OrElse Subscriber.PublisherNeedsRefresh Then
              OpCxt = Subscriber.OpContext
              PubCallback = Subscriber.CallbackContext
              ServiceId = Subscriber.Request.ComServiceId
              PubJob = Subscriber.Request.RequestorJobId
              PubMachine = Subscriber.Request.RequestorMachine
              Subscriber.PublisherDetailLevel = NeedsDetailedPubStatus
              Subscriber.PublisherNeedsRefresh = False
              Exit For
            End If
          End If
          Subscriber = Nothing
        Next
        If PubCallback Is Nothing Then
          Exit While
        End If
        Dim SubRequest As New PublisherRequest
        SubRequest.ComServiceId = ServiceId
        SubRequest.DetailsNeeded = NeedsDetailedPubStatus
        Dim NotifyCallback As ISPIStatusCallback = PubCallback
        Dim NotifyOpContext As OperationContext = OpCxt
        Dim NotifyJobId As Guid = PubJob
        Dim NotifyMachine As String = PubMachine
        Task.Factory.StartNew(Sub()
                                CallbackToPublisher(SubRequest, NotifyCallback, NotifyOpContext, NotifyJobId, NotifyMachine)
                              End Sub)
      End While
    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      ' Unlike the other routines, this rethrows, so ProcessSendToSubscribers' handler reports
      ' the error.
      Throw
    Finally
      cSPI.MELRADEXExit(EnterExitId)
    End Try
  End Sub

#End Region

#End Region

End Class
