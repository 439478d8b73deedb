Imports ValriRiaLib.ValriRiaEnums
Imports ValriRiaLib
Imports AltaNix
Imports SPIComServiceSetLib
Imports ZendaTec
Imports SPILicenseLib
Imports SPILicenseLib.SPILicense
Imports RalveTec
Imports LandaRia
Imports SPIStdBaseWLib
Imports ElvaVo
Imports System.Runtime.InteropServices
Imports System.ServiceModel
Imports System.ServiceModel.Channels

Partial Public Class MELRADEXStatus
    Inherits MELRADEXServiceBase

#Region "ISPI interface"
    ''' <summary>
    ''' Restarts the services only when the caller sends the key computed from today's UTC date. Any
    ''' other value returns silently with no error, so a caller cannot tell a rejected key from a
    ''' call that restarted.
    ''' </summary>
    Public Sub RestartService(AuthKey As String) Implements ISPIStatus.RestartService
        Dim expect As String
        ' The numeric part is day times year, minus month, plus 826, all read from
        ' DateTime.UtcNow, so the expected key changes once per UTC day; the literal suffix is
        ' appended unchanged.
        expect = $"*1{DateTime.UtcNow.Day * DateTime.UtcNow.Year - DateTime.UtcNow.Month + 826}RESTART_KEY_PLACEHOLDER"
        ' Only an exact match restarts; nothing is logged either way.
        If AuthKey = expect Then
            RestartServices()
        End If
    End Sub

    ''' <summary>
    ''' Exchanges license information with each connected scheduler subscriber through two
    ''' callbacks. The first call sends no activations and learns whether workstations are
    ''' available. The second sends the current sync endpoint activations and free count, and the
    ''' scheduler's reply becomes the new local state. Runs only when m_NeedClientLicenseExchange
    ''' has been set, and clears it.
    ''' </summary>
    Private Sub SendLicenseUpdates()
        Dim iMethodId As Integer
        Dim lstSinceId As HashSet(Of Guid)
        Dim pSubscription As Subscription
        Dim clsLicenseUpdate As LicenseUpdate
        Dim clsLicFromSched As LicenseUpdate

        Try
            cSPI.LogTaskId = m_ServiceLogTaskId
            ' The id returned here is handed back to MELRADEXExit in the Finally block, so entry
            ' and exit stay paired even when an exception ends the method.
            iMethodId = cSPI.MELRADEXEnter(ModuleName & ".SendLicenseUpdates")

            ' The write lock on m_LockLicenseCheck serializes whole exchanges and is held across
            ' the loop and every callback. The lock order is license check write, then
            ' subscription dictionary read, then m_Lock_Activations.
            using( MELRADEXReaderWriterWait.CreateWriteLock( m_LockLicenseCheck ))
                If m_NeedClientLicenseExchange = False Then Return '    Important: maintain this order of reader-writer locks in the program or you risk deadlock.
                ' Cleared before any callback, so a failed exchange is not retried until something
                ' sets the flag again.
                m_NeedClientLicenseExchange = False

                ' Holds the keys of subscribers already handled. Each pass picks one unvisited
                ' scheduler. Example: with schedulers A and B, pass one picks A, pass two skips A
                ' and picks B, and pass three finds none and exits.
                lstSinceId = New HashSet(Of Guid)
                Do   'Loop through each agent
                    pSubscription = Nothing
                    ' The read lock is held only while the next subscriber is chosen and is
                    ' released before the remote callbacks run.
                    Using MELRADEXReaderWriterWait.CreateReadLock( m_LockSubscriptionDictionary )
                        For Each kvp As KeyValuePair( Of Guid, Subscription ) In m_Subscriptions
                            If kvp.Value.Request.SubscriberType = MELRADEXBase.MELRADEXProgramIds.SS_Scheduler _
                              AndAlso Not lstSinceId.Contains( kvp.Key ) Then
                                pSubscription = kvp.Value
                                lstSinceId.Add( kvp.Key )
                                Exit For
                            End If
                        Next
                    End Using
                    If pSubscription Is Nothing Then Exit Do

                    ' The first probe has an empty activation list and zero counts, so the reply
                    ' reports the scheduler's availability without the service sending any
                    ' activations of its own.
                    clsLicenseUpdate = New LicenseUpdate()
                    SyncLock m_Lock_Activations
                        With clsLicenseUpdate
                            .RequestId = Guid.NewGuid
                            .Activations = New List( Of SPI_ActiveMachine )
                            .Flags = 0
                            'Shift ProductID for sync clients as a different licensewas originally set up for development and two ways sync.
                            If cSPI.MELRADEX_ProductId = MELRADEXBase.ProductIds.SPIHUBSYNC Then .ProductIntId = MELRADEXBase.ProductIds.SPICONNECTION
                            .ServersAvailable = 0
                            .WorkstationsAvailable = 0
                        End With
                    End SyncLock
                    clsLicFromSched = Nothing
                    Try
                        ' If the callback throws, the error is logged and the subscriber dropped.
                        ' clsLicFromSched then stays Nothing, so the check below moves on to the
                        ' next scheduler.
                        clsLicFromSched = pSubscription.CallbackContext.CallbackLicenseUpdate( clsLicenseUpdate )
                    Catch ex As Exception
                        cSPI.MELRADEX_ErrAttach(0, , , , , , , ex)
                        DropSubscription( pSubscription.Key, pSubscription.Request.SubscriberType )
                    End Try
                    If clsLicFromSched Is Nothing Then Continue Do


                    'Since clsLicFromSched is not nothing, we know the service is up
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("CallbackLicenseUpdate ServiceLicenses:" & System.Environment.NewLine & clsLicenseUpdate.ToString & System.Environment.NewLine & "LicFromSched: " & clsLicFromSched.ToString, True, True)

                    'Allow initial LockStatus to happen.
                    SyncLock m_Lock_Activations
                        ' Sync lock status may be used only when the scheduler reports at least
                        ' one workstation; zero or a negative count disables it.
                        m_AllowSyncLockStatusUse = clsLicFromSched.WorkstationsAvailable > 0
                    End SyncLock

                    ' The second call carries the current sync endpoint activations and free
                    ' count. For sync hubs it uses the SPIHUBSYNCCLIENTZ product id instead of the
                    ' first call's SPICONNECTION.
                    clsLicenseUpdate = New LicenseUpdate
                    SyncLock m_Lock_Activations
                        With clsLicenseUpdate
                            .RequestId = Guid.NewGuid
                            ' The new list is built from the dictionary values while the lock is
                            ' held, so it holds the activations as they were at that moment.
                            .Activations = New List( Of SPI_ActiveMachine )( m_SyncEndpointActivations.Values )
                            .Flags = 0
                            'Shift ProductID for sync clients as a different licensewas originally set up for development and two ways sync.
                            If cSPI.MELRADEX_ProductId = MELRADEXBase.ProductIds.SPIHUBSYNC Then .ProductIntId = MELRADEXBase.ProductIds.SPIHUBSYNCCLIENTZ
                            .ServersAvailable = 0
                            .WorkstationsAvailable = m_AvailSyncEndpointLicenses
                        End With
                    End SyncLock
                    clsLicFromSched = Nothing
                    Try
                        clsLicFromSched = pSubscription.CallbackContext.CallbackLicenseUpdate( clsLicenseUpdate )
                    Catch ex As Exception
                        cSPI.MELRADEX_ErrAttach(0, , , , , , , ex)
                        DropSubscription( pSubscription.Key, pSubscription.Request.SubscriberType )
                    End Try
                    If clsLicFromSched Is Nothing Then Continue Do


                    'Since clsLicFromSched is not nothing, we know the service is up
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("CallbackLicenseUpdate ServiceLicenses:" & System.Environment.NewLine & clsLicenseUpdate.ToString & System.Environment.NewLine & "LicFromSched: " & clsLicFromSched.ToString(), True, True)

                    SyncLock m_Lock_Activations
                        ' The reply replaces local state outright: the free count is taken as is
                        ' and the activation table is rebuilt from the reply's list. A reply with
                        ' no activation list leaves the table empty.
                        m_AvailSyncEndpointLicenses = clsLicFromSched.WorkstationsAvailable

                        m_SyncEndpointActivations.Clear()
                        If clsLicFromSched.Activations IsNot Nothing Then
                            For Each objSPI_ActiveMachine As SPI_ActiveMachine In clsLicFromSched.Activations
                                ' Keys are upper-cased invariantly, so names differing only in
                                ' case map to one entry. Two reply entries for the same name make
                                ' Add throw, which ends the whole loop through the outer Catch
                                ' with the table only partly rebuilt.
                                Dim sComputerName As String = objSPI_ActiveMachine.ComputerName.ToUpperInvariant
                                m_SyncEndpointActivations.Add( sComputerName, objSPI_ActiveMachine )
                            Next
                        End If
                    End SyncLock

                Loop
            End Using

        Catch ex As Exception
            ' Any failure here ends the loop for the remaining subscribers, and the need-exchange
            ' flag stays cleared.
            SPI_AssertErrAttach(ex)
        Finally
            cSPI.MELRADEXExit(iMethodId)
            cSPI.ThreadRelease()
        End Try
    End Sub

    ''' <summary>
    ''' Removes cached status that belongs to the database, schedule and rule set named by ObjChange
    ''' from each subscription. This covers publisher status packages, endpoint client entries and
    ''' the current publisher status. Matching packages that already carry a delete change are kept.
    ''' </summary>
    Private Sub RemoveDeletedObjStatus(ObjChange As ObjectChange)
        Dim iMethodId As Integer
        Dim pSubscription As Subscription
        Dim lstKeys As List(Of String)
        Dim lstRemoveFromClientDict As List(Of String)

        Try
            iMethodId = cSPI.MELRADEXEnter(ModuleName & ".RemoveDeletedObjStatus")

            For Each pSubscription In SubscriptionDictionary.Values
                Using MELRADEXReaderWriterWait.CreateReadLock( m_LockSubscriptionDictionary )
                    ' A subscription whose SubscriptionLock is Nothing is treated as disposed: it
                    ' is logged and skipped. Continue For still leaves the Using block, so the
                    ' read lock is released.
                    If pSubscription.SubscriptionLock Is Nothing Then
                        If cSPI.cMELRADEXLog.LogIsActive Then
                            cSPI.cMELRADEXLog.InsertMsg($"Subscription disposed. LastUpdateTime={pSubscription.LastUpdateTime:yyyy-MM-dd HH:mm:ss}, SubscriberType={pSubscription.Request.SubscriberType}" & System.Environment.NewLine &
                                                   If(pSubscription.PublisherCurrentStatus Is Nothing, "    PublisherCurrentStatus=Nothing", $"    PublisherType={pSubscription.PublisherCurrentStatus.PublisherType}, Flags={pSubscription.PublisherCurrentStatus.Flags}"), True, True)
                        End If

                        Continue For
                    End If
                End Using
                ' The per-subscription write lock guards the three status collections changed
                ' below.
                Using MELRADEXReaderWriterWait.CreateWriteLock( pSubscription.SubscriptionLock )
                    ' Matching keys are collected first and removed after the scan, because
                    ' removing from a dictionary while enumerating it throws.
                    lstKeys = New List(Of String)

                    If pSubscription.PublisherStatus IsNot Nothing Then
                        For Each kvp As KeyValuePair(Of String, StatusPackage) In pSubscription.PublisherStatus
                            If kvp.Value.DBGuid = ObjChange.DBGuid AndAlso
                              kvp.Value.ScheduleId = ObjChange.ScheduleId AndAlso
                              kvp.Value.RuleSetId = ObjChange.RuleSetId Then
                                ' A matching package is kept when its change list holds any entry
                                ' with the Delete flag; FirstOrDefault yields True for such an
                                ' entry and False when there is none. Example: a package with one
                                ' Delete-flagged change among others stays, while a package with
                                ' no Delete-flagged change is removed.
                                If kvp.Value.ObjectChangeList.Count > 0 AndAlso
                                  kvp.Value.ObjectChangeList.Where(Function(c) CBool(c.Flags And ObjectChange.ChangeFlags.Delete)).Select(Function(c) True).FirstOrDefault Then
                                    Continue For
                                End If
                                lstKeys.Add(kvp.Key)
                            End If
                        Next
                    End If

                    ' The Count value converts to Boolean, so any nonzero count runs the removal.
                    If lstKeys.Count Then
                        For Each sKey As String In lstKeys
                            ' Each removal is logged without the LogIsActive check used elsewhere.
                            cSPI.cMELRADEXLog.InsertMsg($"Removing status package key={sKey}" & System.Environment.NewLine &
                                "Package=" & pSubscription.PublisherStatus(sKey).ToString, True, True)
                            pSubscription.PublisherStatus.Remove(sKey)
                        Next
                    End If

                    ' Endpoint client entries match on the same three ids, with no delete-flag
                    ' exception. Their keys are again gathered before removal.
                    If pSubscription.EndpointClientStatus IsNot Nothing Then
                        lstRemoveFromClientDict = New List(Of String)

                        For Each kvp As KeyValuePair(Of String, PublisherInfo) In pSubscription.EndpointClientStatus
                            If kvp.Value.DBGuid = ObjChange.DBGuid AndAlso
                              kvp.Value.ScheduleId = ObjChange.ScheduleId AndAlso
                              kvp.Value.RuleSetId = ObjChange.RuleSetId Then
                                cSPI.cMELRADEXLog.InsertMsg($"Removing status from endpoint clients key={kvp.Key}, Pubinfo={kvp.Value}", True, True)
                                lstRemoveFromClientDict.Add(kvp.Key)
                            End If
                        Next
                        For Each sComputerName As String In lstRemoveFromClientDict
                            pSubscription.EndpointClientStatus.Remove(sComputerName)
                        Next
                    End If

                    ' The current publisher status is cleared only when it refers to the same
                    ' database, schedule and rule set.
                    If pSubscription.PublisherCurrentStatus IsNot Nothing AndAlso
                      pSubscription.PublisherCurrentStatus.DBGuid = ObjChange.DBGuid AndAlso
                      pSubscription.PublisherCurrentStatus.ScheduleId = ObjChange.ScheduleId AndAlso
                      pSubscription.PublisherCurrentStatus.RuleSetId = ObjChange.RuleSetId Then
                        cSPI.cMELRADEXLog.InsertMsg("Clearing PublisherCurrentStatus", True, True)
                        pSubscription.PublisherCurrentStatus = Nothing
                    End If

                End Using
            Next

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
        Finally
            cSPI.MELRADEXExit(iMethodId)
        End Try
    End Sub

    ''' <summary>
    ''' Accepts agent configuration from a subscriber, possibly in several chunks, and merges it
    ''' into the service configuration. After a successful merge it reloads each service item's
    ''' computer config. It then applies trace path and trace flag changes to the local log and to
    ''' the IO and journal buses. Returns Nothing on success, or exception data when a call fails.
    ''' </summary>
    Public Function MergeConfig(ConnectionDB As String, JobDisplayId As String, Options As Integer) As MELRADEXExceptionData Implements ISPIStatus.MergeConfig
        'Request from a subscriber to reload a particular subscriber type into current config.
        ' In occasional laest column instances, same package may not contain entire chunck.
        ' So cumulative appened was added with a flag MergerConfig_Options.PartialPacket to indicate 
        ' that the package contains partiation of the xml. 
        ' When flag is not present as only partial cumulative data is received upto this package will 
        ' be appened to partially already stored data and processed. Any remaining data will be appended 
        ' and processed as no flag is added again.
        Static dictCumulative As New Dictionary(Of String, String)(256, StringComparer.OrdinalIgnoreCase)
        Dim iMethodId As Integer
        Dim clsReturn As MELRADEXExceptionData

        clsReturn = Nothing
        Try
            cSPI.LogTaskId = m_ServiceLogTaskId
            iMethodId = cSPI.MELRADEXEnter(ModuleName & ".MergeConfig")

            ' Options arrive as an Integer and are tested below as MergeConfig_Options bits.
            Dim iOptions As StatusServiceStatus.MergeConfig_Options = CType(Options, StatusServiceStatus.MergeConfig_Options)

            Dim SourceMachine As String = ""
            Dim SessionId As String = ""
            Dim SourceId As Guid
            ' Fills the three values from message headers, or from local defaults when there is no
            ' operation context.
            ExtractHeaderValues(SourceId, SessionId, SourceMachine)
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"SourceMachine={SourceMachine}, Options={iOptions}, SourceId={SourceId},SessionId={SessionId}")

            ' A hub product refuses configuration pushed over a service call; an in-process call
            ' with no operation context still passes.
            If cSPI.ProductCategory = MELRADEXBase.ProductCategories.ProductMFTHUB AndAlso OperationContext.Current IsNot Nothing Then 'Raise Exception.
                Throw New MELRADEXException(cSPI, Nothing, 0, "Ignoring publish of agent configuration data to a different MFT Hub. ")
            End If

            If OperationContext.Current IsNot Nothing Then
                ' Only an Opened or Opening channel is accepted. Created, Closing, Closed and
                ' Faulted all throw before anything is buffered.
                If Not OperationContext.Current.Channel.State.Equals(CommunicationState.Opened) Then  'Both MFTC and MFTS status adapter closes channel when done with the service. For SPI & other clients
                    'channel will be available at time of this call as it is explicitly dropped when client diconnects.
                    If Not OperationContext.Current.Channel.State.Equals(CommunicationState.Opening) Then
                        Throw New MELRADEXException(cSPI, Nothing, 0, "Unable to process connect request. Callback channel is closed. ", MELRADEXBase.EventSeverity.ESError)
                    End If
                End If

                'Check that SourceMachine matches the request source unless it is an internal MFTHub for the qualification.
                Dim msgProps As MessageProperties = OperationContext.Current.IncomingMessageProperties
                Dim prop As RemoteEndpointMessageProperty
                ' The sender check runs only when the transport supplies a remote endpoint
                ' property; without it the source machine is not compared with any address.
                If msgProps.Keys.Contains(RemoteEndpointMessageProperty.Name) Then
                    'Figure out who sent this message.
                    prop = CType(msgProps(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty)

                    ' prop.Address contains values like this for different component callers.
                    '   with Named Pipe File IO implementation.
                    '   MMCMSI  net.pipe://localhost/d4031a30-2ae3-42e5-ac5e-580f551c5319
                    '   SSReportBus  net.pipe://localhost/0c22436c-7301-41de-be1d-ccb21d41d553
                    '   SSMgmt   net.pipe://localhost/28141c47-c02c-43f9-92de-30f96246194c
                    '
                    Dim sAdr As String = prop.Address
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"MergeConfig from {sAdr}:{prop.Port}")


                    ' An empty machine name is rejected as a critical security event; otherwise
                    ' ValidateSendersIPAddress compares the claimed machine with the remote
                    ' address.
                    If Len(SourceMachine) = 0 Then
                        Throw New MELRADEXException(cSPI, Nothing, 0, "Machine identification is missing. ", MELRADEXBase.EventSeverity.ESCritical, MELRADEXBase.EventCategory.ECSecurity)
                    Else
                        m_clsValriRia.ValidateSendersIPAddress(SourceMachine, sAdr)
                    End If
                End If
            End If

            ' dictCumulative is a Static local, so it persists across calls on this instance and
            ' holds partial text per session id, with ids compared ignoring case. Reset drops any
            ' saved text first, so a packet flagged both reset and partial starts a fresh buffer
            ' with its own chunk.
            If 0 <> (iOptions And StatusServiceStatus.MergeConfig_Options.PartialPacketReset) Then
                dictCumulative.Remove(SessionId)
            End If

            ' Partial packets are only buffered, and the call returns without merging. Example:
            ' "AB" and "CD" sent as partial, then "EF" without the flag, are validated and merged
            ' as "ABCDEF".
            If 0 <> (iOptions And StatusServiceStatus.MergeConfig_Options.PartialPacket) Then
                If dictCumulative.ContainsKey(SessionId) Then
                    dictCumulative.Item(SessionId) &= ConnectionDB
                Else
                    dictCumulative.Add(SessionId, ConnectionDB)
                End If
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Saved partial configuration from {SourceMachine}. {dictCumulative(SessionId).Length:n0} characters saved for SessionId={SessionId}")
            Else
                ' A final packet is prefixed with whatever the session saved. The buffer is
                ' removed before parsing, so a parse failure leaves no saved text behind.
                If dictCumulative.ContainsKey(SessionId) Then
                    ConnectionDB = dictCumulative(SessionId) & ConnectionDB
                    dictCumulative.Remove(SessionId)
                End If

                Dim clsDBAgentConfig As DBAgentConfig
                ' Validation runs on the joined text; a single unflagged packet with nothing saved
                ' is parsed as is.
                clsDBAgentConfig = m_clsValriRia.ReadAndValidateDB(ConnectionDB, True)
                ' The flags and trace path are captured before the merge so that the changes it
                ' makes can be detected below.
                Dim clsComputerConfig As ComputerConfig = m_ServiceSet.LocalServiceItem.ComputerConfig
                Dim iscsFlags As MFTEnums.Server_ServiceConfigsFlags = clsComputerConfig.ServiceConfigsFlags
                Dim sPriorTrace As String = clsComputerConfig.TracePath

                ' Everything below runs only when MergeConfiguration returns True; a False result
                ' leaves configs, traces and buses untouched.
                If m_clsValriRia.MergeConfiguration(clsDBAgentConfig, SourceMachine) Then
                    'Reload the computer configuration of each service item, so later requests get the most up to date config
                    Dim lstComServiceItem As New List(Of ComServiceItem)(m_ServiceSet.Values)
                    For Each pComputer As ComServiceItem In lstComServiceItem
                        pComputer.ComputerConfig = m_clsValriRia.ReloadComputerConfig(pComputer.ComServerName)
                    Next
                    ' Re-read after the reload so the checks below see the merged local
                    ' configuration.
                    clsComputerConfig = m_ServiceSet.LocalServiceItem.ComputerConfig
                    ' The trace path counts as changed only when it differs from the old value
                    ' ignoring case, is not empty, and differs from the current log folder once a
                    ' trailing backslash is added. Clearing the path leaves logging where it was.
                    If Not String.Equals(sPriorTrace, clsComputerConfig.TracePath, StringComparison.OrdinalIgnoreCase) AndAlso
                      Len(clsComputerConfig.TracePath) > 0 AndAlso
                      Not cSPI.cMELRADEXLog.LogFolder.ToUpperInvariant = cSPI.MELRADEX_BackslashAtEnd(clsComputerConfig.TracePath).ToUpperInvariant Then
                        'TracePath parameter has changed. Close trace so a new trace will be created in new path.
                        If cSPI.cMELRADEXLog.LogIsOpen Then
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Closing trace to change trace path to " & clsComputerConfig.TracePath)
                            ' An open log is stopped, moved, and restarted only if LogToFile is
                            ' set; the hi-res flag selects the LogStart call with the 1 GB limit.
                            ' A closed log only gets the new folder for its next start.
                            cSPI.cMELRADEXLog.LogStop()
                            'init LogFolder
                            cSPI.cMELRADEXLog.LogFolder = clsComputerConfig.TracePath
                            If 0 <> (clsComputerConfig.ServiceConfigsFlags And MFTEnums.Server_ServiceConfigsFlags.LogToFile) Then
                                If 0 <> (clsComputerConfig.ServiceConfigsFlags And MFTEnums.Server_ServiceConfigsFlags.TraceHiResTimeStamp) Then
                                    cSPI.cMELRADEXLog.LogStart(, True, MELRADEXLog.enumLimitLogSize.LimitLogTo1Gb)
                                Else
                                    cSPI.cMELRADEXLog.LogStart(, True)
                                End If
                            End If
                        Else
                            'init LogFolder
                            cSPI.cMELRADEXLog.LogFolder = clsComputerConfig.TracePath
                        End If
                    End If

                    ' Any change in the service config flags, not only the logging bits, restarts
                    ' or stops the local log and resends trace requests to both buses.
                    If clsComputerConfig.ServiceConfigsFlags <> iscsFlags Then
                        'Start new trace
                        If 0 <> (clsComputerConfig.ServiceConfigsFlags And MFTEnums.Server_ServiceConfigsFlags.LogToFile) Then
                            If 0 <> (clsComputerConfig.ServiceConfigsFlags And MFTEnums.Server_ServiceConfigsFlags.TraceHiResTimeStamp) Then
                                cSPI.cMELRADEXLog.LogStart(, True, MELRADEXLog.enumLimitLogSize.LimitLogTo1Gb)
                            Else
                                cSPI.cMELRADEXLog.LogStart(, True)
                            End If
                        Else
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Stopping trace because status trace is no longer requested. ")
                            cSPI.cMELRADEXLog.LogStop()
                        End If

                        ' One RequestTrace object is built here and sent to the IO bus with the
                        ' SSTRACE settings. It is then changed in place for the SSJAT settings and
                        ' sent to the journal bus, so the SSJAT block must stay after the first
                        ' ExecuteRequest.
                        Dim clsRequestTrace As New RequestTrace
                        clsRequestTrace.RequestId = Guid.NewGuid
                        clsRequestTrace.ComServiceId = Guid.Empty
                        clsRequestTrace.JobDisplayId = ""   'Disables job trace. Job trace is plugin implementation specific.
                        clsRequestTrace.JobId = Guid.Empty  'Disables SPI Engine job trace
                        clsRequestTrace.JobKey = Guid.Empty
                        clsRequestTrace.LogDetailLevel = MELRADEXEnums.LogDetailLevels.Always
                        clsRequestTrace.RequestorMachine = MachineName.LocalMachine.ComputerName
                        clsRequestTrace.RequestorUserId = "System"
                        clsRequestTrace.RequestType = RequestTrace.RequestTypes.Request_StartLogging
                        clsRequestTrace.TraceFolder = clsComputerConfig.TracePath

                        'Check for Trace Flag
                        If 0 <> (clsComputerConfig.ServiceConfigsFlags And MFTEnums.Server_ServiceConfigsFlags.SSTRACE) Then
                            If 0 <> (clsComputerConfig.ServiceConfigsFlags And MFTEnums.Server_ServiceConfigsFlags.SSTRACEVerbose) Then
                                clsRequestTrace.LogDetailLevel = MELRADEXEnums.LogDetailLevels.SSSRCCVerbose
                            Else
                                clsRequestTrace.LogDetailLevel = MELRADEXEnums.LogDetailLevels.Always
                            End If
                            If 0 <> (clsComputerConfig.ServiceConfigsFlags And MFTEnums.Server_ServiceConfigsFlags.TraceReset) Then
                                clsRequestTrace.RequestType = RequestTrace.RequestTypes.Request_StartNewLogging
                            Else
                                clsRequestTrace.RequestType = RequestTrace.RequestTypes.Request_StartLogging
                            End If

                        Else
                            clsRequestTrace.RequestType = RequestTrace.RequestTypes.Request_StopLogging
                        End If

                        SPIIOBus.ExecuteRequest(clsRequestTrace)

                        'Check for Trace Flag
                        If 0 <> (clsComputerConfig.ServiceConfigsFlags And MFTEnums.Server_ServiceConfigsFlags.SSJAT) Then
                            If 0 <> (clsComputerConfig.ServiceConfigsFlags And MFTEnums.Server_ServiceConfigsFlags.SSJATLimit) Then
                                clsRequestTrace.LogDetailLevel = MELRADEXEnums.LogDetailLevels.SPIJ_HiResTime
                            Else
                                clsRequestTrace.LogDetailLevel = MELRADEXEnums.LogDetailLevels.Always
                            End If
                            If 0 <> (clsComputerConfig.ServiceConfigsFlags And MFTEnums.Server_ServiceConfigsFlags.SSJATLowOverhead) Then
                                clsRequestTrace.LogDetailLevel = clsRequestTrace.LogDetailLevel Or MELRADEXEnums.LogDetailLevels.SPIJ_LowOverhead
                            End If
                            If 0 <> (clsComputerConfig.ServiceConfigsFlags And MFTEnums.Server_ServiceConfigsFlags.SSJTReset) Then
                                clsRequestTrace.RequestType = RequestTrace.RequestTypes.Request_StartNewLogging
                            Else
                                clsRequestTrace.RequestType = RequestTrace.RequestTypes.Request_StartLogging
                            End If

                        Else
                            clsRequestTrace.RequestType = RequestTrace.RequestTypes.Request_StopLogging
                        End If

                        MELRADEXJrnlBus.ExecuteRequest(clsRequestTrace)
                    End If
                End If
            End If
        Catch ex As MELRADEXException
            ' Service exceptions become the return value without an assert.
            clsReturn = New MELRADEXExceptionData(ex)
        Catch ex As Exception
            ' Any other exception is asserted and then also returned as exception data.
            SPI_AssertErrAttach(ex)
            clsReturn = New MELRADEXExceptionData(ex)
        Finally
            cSPI.MELRADEXExit(iMethodId)
        End Try
        Return clsReturn
    End Function
    ''' <summary>
    ''' Extracts header values from SPI IO  ClientInfoHdr class and places them in variabels
    '''   passed ByRef.
    ''' </summary>
    ''' <param name="SourceId"></param>
    ''' <param name="SessionId"></param>
    ''' <param name="SourceMachine"></param>
    Private Sub ExtractHeaderValues(ByRef SourceId As Guid, ByRef SessionId As String, ByRef SourceMachine As String)
        ' Without an operation context the call is in-process. It then falls back to the service
        ' bus session id, the local machine's upper-case name and an empty source id.
        If OperationContext.Current Is Nothing Then
            ' For reply to catch up with subscriptions.
            SessionId = m_ServiceBusSessionId  'Exists on entry to SPIStatus_Connect
            SourceMachine = MachineName.LocalMachine.ComputerNameUpper
            SourceId = Guid.Empty
            Return
        End If

        SessionId = OperationContext.Current.SessionId
        ' Appending "" turns a missing header into an empty string before upper-casing.
        SourceMachine = (MELRADEXMsgHeader(Of String).ValueFromHeaders(OperationContext.Current.IncomingMessageHeaders, "SourceMachine") & "").ToUpperInvariant()
        SourceId = MELRADEXMsgHeader(Of Guid).ValueFromHeaders(OperationContext.Current.IncomingMessageHeaders, "SourceId")

        ' An empty header falls back to the local ComputerName, not the upper-case form used in
        ' the no-context branch.
        If Len(SourceMachine) = 0 Then SourceMachine = MachineName.LocalMachine.ComputerName
    End Sub
    ''' <summary>
    ''' Deletes the subscription unless its type is SC_Trace, SS_Authenticated_Trusted or SS_Pulse,
    ''' which the empty Case branches leave in place. SendLicenseUpdates calls this when a callback
    ''' fails.
    ''' </summary>
    Private Sub DropSubscription(SubscriberJobId As Guid, SubscriberType As MELRADEXBase.MELRADEXProgramIds)
        Select Case SubscriberType
            Case MELRADEXBase.MELRADEXProgramIds.SC_Trace
            Case MELRADEXBase.MELRADEXProgramIds.SS_Authenticated_Trusted
            Case MELRADEXBase.MELRADEXProgramIds.SS_Pulse
            Case Else
                DeleteSubscription(SubscriberJobId, "DropSubscription request. ")
        End Select

    End Sub
#End Region
End Class
