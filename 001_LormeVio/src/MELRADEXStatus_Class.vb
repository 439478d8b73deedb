' Routes one publisher status event to one subscription. It confirms the subscription still exists
' and computes and caches the subscriber's view permissions for the job. For endpoint-client
' publishers it decides whether to send a combined summary or a single client's status, then hands
' the result through the Pass steps that build the status package. A read lock on the subscription
' dictionary guards the existence check, a read lock on the publisher's own subscription is held
' for the whole update, and a write lock on the subscriber's subscription covers every change to
' its reporting state.
Imports SPIComServiceSetLib.MELRADEXComConstants
Imports AltaNix
Imports RalveTec
Imports LandaRia.MELRADEXErrorClass
Imports LandaRia
Imports ElvaVo.MELRADEXEnums
Imports ValriRiaLib
Imports SPIStdBaseWLib
Imports SPIDBLib
Imports ZendaTec
Imports System.Data.SqlClient
Imports System.Security.Permissions
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Threading
Imports ErrorCode = LandaRia.MELRADEXErrorClass.ErrorCode
Imports Timeout = System.Threading.Timeout
Imports SubFlag = RalveTec.MELRADEXMessage.Flag
Imports System.ServiceModel.Channels

Partial Public Class MELRADEXStatus
	Inherits MELRADEXServiceBase
	Implements ISPIStatus
	Implements IDisposable

#Region " UpdateStatusForSubscriber "

	Private Sub UpdateStatusForSubscriber(
			ByVal SubItem As Subscription,
			ByVal PubSub As Subscription,
			ByVal PublisherInfo As PublisherInfo,
			ByVal RefreshLockList As Boolean,
			ByVal Pub_EndpointClientStatus As Dictionary(Of String, PublisherInfo),
			ByVal Pub_PublisherCurrentStatus As PublisherInfo,
			ByVal PublishersJobKey As Guid,
			ByVal Pub_PublisherLockStatus As Dictionary(Of Guid, LockStatus)
		)
		Dim EnterTicks As Int32
		Dim objSubscriptionLockForPublisher As MELRADEXReaderWriterWait = Nothing
		Try
			' The tick count returned here is handed to MELRADEXExit in Finally, so entry and exit
			' tracing pair up on every path, including early returns.
			EnterTicks = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name)

			'Get the read lock to see from the object changing whether it is still valid or not.
			Using (MELRADEXReaderWriterWait.CreateReadLock(m_LockSubscriptionDictionary))
				' A Nothing SubscriptionLock is how a disposed subscription is recognized; the
				' method returns here, before trying to take a write lock on it.
				If SubItem.SubscriptionLock Is Nothing Then
					'Subscription can be disposed while processing publication
					If cSPI.cMELRADEXLog.LogIsActive Then
						cSPI.cMELRADEXLog.InsertMsg(
							String.Format("Subscription disposed. LastUpdateTime={0:yyyy-MM-dd HH:mm:ss}, SubscriberType={1}",
								SubItem.LastUpdateTime,
								SubItem.Request.SubscriberType) &
							Environment.NewLine &
							If(SubItem.PublisherCurrentStatus Is Nothing,
								"    PublisherCurrentStatus=Nothing",
								String.Format("    PublisherType={0}, Flags={1}",
									SubItem.PublisherCurrentStatus.PublisherType,
									SubItem.PublisherCurrentStatus.Flags)),
							True, True)
					End If
					Return
				End If
			End Using

			If (Not PubSub Is Nothing) Then
				If (Not PubSub.SubscriptionLock Is Nothing) Then
					' The publisher's subscription stays read-locked until Finally, so this lock
					' is taken before the subscriber's write lock and released after it, and every
					' early Exit Sub still reaches that release.
					objSubscriptionLockForPublisher = MELRADEXReaderWriterWait.CreateReadLock(PubSub.SubscriptionLock)
				End If
			End If
			Using (MELRADEXReaderWriterWait.CreateWriteLock(SubItem.SubscriptionLock))
				With SubItem
					Dim StatusPkg As StatusPackage = Nothing
					' Captured before the endpoint logic can set ChangesPending to True, so
					' PassJobStatus receives the value as it stood on entry.
					Dim ChangesPending As Boolean = .ChangesPending
					If cSPI.cMELRADEXLog.LogIsActive Then
						cSPI.cMELRADEXLog.InsertMsg(
							String.Format("UpdateStatusForSubscriber SubscriberType={0}, SubscriptionKey={1}" & Environment.NewLine &
							"    PublishersJobKey={2}",
								.Request.SubscriberType,
								.Key,
								PublishersJobKey),
							True, True)
					End If

					'---------------------------------------------
					'	Check view-status permission.
					'---------------------------------------------
					Dim PublisherMachine As String = PublisherInfo.PublisherMachine.ToUpperInvariant
					Dim EffectivePermissions As PermissionGrantedFlags
					Dim GotPermsForJob As Boolean = False
					' Permissions are cached per job, by RuleSetId for MFT jobs and otherwise by
					' ScheduleId, so JobPermissions.EffectivePermissions runs only on the first
					' event a subscription sees for that job.
					If PublisherInfo.RuleSetId <> Guid.Empty Then
						If SubItem.EffectivePermissionsForMFT.TryGetValue(PublisherInfo.RuleSetId, EffectivePermissions) Then GotPermsForJob = True
					Else
						If SubItem.EffectivePermissionsForSureSync.TryGetValue(PublisherInfo.ScheduleId, EffectivePermissions) Then GotPermsForJob = True
					End If
					If Not GotPermsForJob Then
						EffectivePermissions = JobPermissions.EffectivePermissions(
							.Request.RequestorGroups,
							SubItem.Request.SubscriberType,
							PublisherInfo.RuleSetId,
							PublisherInfo.ScheduleId,
							SubItem.Request.RequestorMachine)
						' Admin adds Status to the computed flags; the MFT programs and OdbcDbMgr
						' replace them with a fixed set; StatusService and any other type keep the
						' computed value unchanged.
						Select Case SubItem.Request.SubscriberType
							Case MELRADEXProgramIds.AdminPgm
								'	If it's an Admin, let it view status.
								EffectivePermissions = EffectivePermissions Or
									PermissionGrantedFlags.Status

							Case MELRADEXProgramIds.MFTAgent,
									MELRADEXProgramIds.MFTServer,
									MELRADEXProgramIds.MFTScheduler
								EffectivePermissions =
									PermissionGrantedFlags.JobDefinition Or
									PermissionGrantedFlags.Status Or
									PermissionGrantedFlags.StatusControl Or
									PermissionGrantedFlags.Audit Or
									PermissionGrantedFlags.DetailedAudit

							Case MELRADEXProgramIds.OdbcDbMgr
								EffectivePermissions = PermissionGrantedFlags.ScheduleControl Or
									PermissionGrantedFlags.JobDefinition Or
									PermissionGrantedFlags.JobControl Or
									PermissionGrantedFlags.Status Or
									PermissionGrantedFlags.StatusControl

							Case MELRADEXProgramIds.StatusService
							Case Else
								'Other types of subscribers get no authorizations.
						End Select
						' Add follows a failed TryGetValue on the same dictionary and key, within
						' this write lock.
						If PublisherInfo.RuleSetId <> Guid.Empty Then
							SubItem.EffectivePermissionsForMFT.Add(PublisherInfo.RuleSetId, EffectivePermissions)
						Else
							SubItem.EffectivePermissionsForSureSync.Add(PublisherInfo.ScheduleId, EffectivePermissions)
						End If
					End If

					' Without the Status bit nothing is sent; Exit Sub leaves through the Using
					' and the Finally, so both locks are released.
					If (EffectivePermissions And PermissionGrantedFlags.Status) = 0 Then
						'Subscriber can't monitor this publisher.
						If cSPI.cMELRADEXLog.LogIsActive Then
							cSPI.cMELRADEXLog.InsertMsg(
								String.Format("Subscriber lacks permission to view status of this job, RuleSetId={0}, ScheduleId={1}, EffectivePermissions={2}",
								PublisherInfo.RuleSetId,
								PublisherInfo.ScheduleId,
								EffectivePermissions) & Environment.NewLine &
								SubItem.Request.ToString, True, True)
						End If
						If cSPI.DebugMode OrElse
								((cSPI.cMELRADEXLog.DetailLevel And LogDetailLevels.Details) <> 0) Then
							If cSPI.cMELRADEXLog.LogIsActive Then
								cSPI.cMELRADEXLog.InsertMsg("RequestorGroups=" & SubItem.Request.RequestorGroups, True, True)
							End If
						End If
						Exit Sub
					End If

					' An empty Request.JobId acts as a wildcard matching every publisher job;
					' otherwise the IDs must be equal. Events that skip this block go straight to
					' the Pass steps with PublisherInfo unchanged.
					If ((.Request.JobId = PublisherInfo.JobId) OrElse
							(.Request.JobId = Guid.Empty)) Then
						'			Since the JobID matching is used as the way to pass along
						'			subscribers, the JobID should always match. We could return
						'			any status change at any time.
						If (PublisherInfo.Flags And ZendaTec.PublisherInfo.PIFlags.EndPointDetails) <> 0 Then
							' Endpoint handling applies when the publisher runs on another
							' machine, or is SureSync without EnvironmentDetails in its change
							' flags; a local publisher with those details falls through to the
							' normal path.
							If PublisherMachine <> SPIStdBaseWLib.MachineName.LocalMachine.ComputerNameUpper OrElse
									(PublisherInfo.PublisherType = MELRADEXProgramIds.SureSync AndAlso
									(PublisherInfo.StatusChange And StatusChangeDetailFlags.EnvironmentDetails) = 0) Then
								'Remote Publisher sending endpoint status. Add
								'a final summary status record with current INfo.
								If (.Request.SubscriberType <> MELRADEXProgramIds.StatusPgm) AndAlso
										(.Request.SubscriberType <> MELRADEXProgramIds.NotifyPgm) AndAlso
										(.Request.SubscriberType <> MELRADEXProgramIds.StatusProxy) Then
									' Only StatusPgm, NotifyPgm and StatusProxy subscribers
									' receive endpoint status; any other type gets nothing for
									' this event.
									cSPI.cMELRADEXLog.InsertMsg("Endpoint status is ignoring non-status Subscription", True, True)
									Exit Sub
								End If
								Dim SubscriberClientMachine As String = ""
								If Len(.Request.ClientMachine) > 0 Then SubscriberClientMachine = .Request.ClientMachine.ToUpperInvariant
								' AndAlso binds tighter than OrElse, so this reads: not NotifyPgm,
								' or no client machine, or (client equals publisher machine and
								' the job key is set and that client has no entry in
								' Pub_EndpointClientStatus). A StatusPgm subscriber therefore
								' always gets the summary, while a NotifyPgm on machine B whose
								' client B is listed goes to the ElseIf.
								If (.Request.SubscriberType <> MELRADEXProgramIds.NotifyPgm) OrElse
										Len(.Request.ClientMachine) = 0 OrElse
										(SubscriberClientMachine = PublisherMachine) AndAlso
										(PublishersJobKey <> Guid.Empty) AndAlso
										(Pub_EndpointClientStatus Is Nothing OrElse
										Not Pub_EndpointClientStatus.ContainsKey(SubscriberClientMachine)) Then
									Dim SaveStatusChange As ZendaTec.PublisherInfo.StatusChangeFlags = PublisherInfo.StatusChange
									' When a current status exists, the combined totals replace
									' the incoming event as the status to report, with the message
									' text set to name them as totals.
									If Not Pub_PublisherCurrentStatus Is Nothing Then
										'When not ending status updates, just return the last known or
										'current statuses.
										PublisherInfo = Pub_PublisherCurrentStatus
										PublisherInfo.Messages = "Totals from all SureSync Endpoint Clients"
									End If
									' Switching from per-client to summary reporting forces a full
									' StatusChange and marks changes pending so the subscriber
									' refreshes everything; while already in summary mode the
									' event's own flags are kept.
									If Not .ReportingEndpointSummary Then
										.ReportingEndpointSummary = True
										.ChangesPending = True
										PublisherInfo.StatusChange =
										ZendaTec.PublisherInfo.StatusChangeFlags.All
									Else
										PublisherInfo.StatusChange = SaveStatusChange
									End If
								ElseIf SubscriberClientMachine = PublisherMachine Then
									Dim SaveStatusChange As ZendaTec.PublisherInfo.StatusChangeFlags = PublisherInfo.StatusChange
									Dim ClientInfo As ZendaTec.PublisherInfo = Nothing
									' The stored status of the subscriber's own client replaces
									' the event when the dictionary has it; otherwise the incoming
									' event is reported as is.
									If Pub_EndpointClientStatus IsNot Nothing AndAlso Pub_EndpointClientStatus.TryGetValue(SubscriberClientMachine, ClientInfo) Then PublisherInfo = ClientInfo
									If .ReportingEndpointSummary Then
										.ReportingEndpointSummary = False
										PublisherInfo.StatusChange =
										ZendaTec.PublisherInfo.StatusChangeFlags.All
									Else
										PublisherInfo.StatusChange = SaveStatusChange
									End If
									' A change of reported client also forces a full refresh, even
									' when the subscription was already in per-client mode.
									If Not SubscriberClientMachine = .LastClientReported Then
										.LastClientReported = SubscriberClientMachine
										PublisherInfo.StatusChange =
										ZendaTec.PublisherInfo.StatusChangeFlags.All
									End If
								Else
									'Ignoring event for client not assigned to this 
									'process.
									cSPI.cMELRADEXLog.InsertMsg("Ignoring event for filtered Endpoint client", True, True)
									Exit Sub
								End If

								'When we add client machines, or remove client machines from the wait list,
								'pass it back to the subscriber for display client activity.
								Dim EndpointClientMachines As String = ""
								If Pub_EndpointClientStatus IsNot Nothing Then
									EndpointClientMachines = String.Join("|", Pub_EndpointClientStatus.Keys)
								End If

								' The key list joined with "|" is compared with the last string
								' sent; keys A and B give "A|B", and a package carrying
								' ClientMachines is built only when that string differs, such as
								' after C joins. An empty dictionary and Nothing both give an
								' empty string.
								If EndpointClientMachines <> .LastClientMachineListReported Then
									.LastClientMachineListReported = EndpointClientMachines
									GetStatusPkgForPublisher(SubItem, StatusPkg, PublisherInfo)
									StatusPkg.StatusChange = PublisherInfo.StatusChange Or ZendaTec.PublisherInfo.StatusChangeFlags.ClientMachines
									If Pub_EndpointClientStatus Is Nothing Then
										StatusPkg.ClientMachines = Nothing
									Else
										StatusPkg.ClientMachines = New List(Of String)(Pub_EndpointClientStatus.Keys)
									End If
								End If
							End If
						End If

					End If

					'Call Status base class to set the latest base values.
					If Not PassSummaryInfo(SubItem, PublisherInfo, StatusPkg) Then Exit Sub
					' Reached only if PassSummaryInfo accepted the event; the remaining steps run
					' in this order on the same SubItem, PublisherInfo and StatusPkg.
					PassDatabaseInfo(SubItem, PublisherInfo, StatusPkg)
					' Shared by PassObjectChanges and PassDetailedStatus, which receive the same
					' list in this order.
					Dim ObjectChangeList As New List(Of ObjectChange)
					PassObjectChanges(SubItem, PublisherInfo, StatusPkg, ObjectChangeList)
					PassDetailedStatus(SubItem, PublisherInfo, StatusPkg, ObjectChangeList)
					PassLockStatus(SubItem, PublisherInfo, StatusPkg, RefreshLockList, PublishersJobKey, Pub_PublisherLockStatus)
					PassJobStatus(SubItem, PublisherInfo, StatusPkg, ChangesPending)
				End With
			End Using
		Catch ex As Exception
			' Exceptions go to MELRADEX_AssertErrAttach; Finally still releases the publisher lock
			' and closes the entry trace.
			SPI_AssertErrAttach(ex)
		Finally
			' Releases the publisher read lock taken before the write lock, whether the method
			' finished, exited early or threw.
			If Not objSubscriptionLockForPublisher Is Nothing Then
				objSubscriptionLockForPublisher.Dispose()
				objSubscriptionLockForPublisher = Nothing
			End If
			cSPI.MELRADEXExit(EnterTicks)
		End Try
	End Sub

#End Region


End Class
