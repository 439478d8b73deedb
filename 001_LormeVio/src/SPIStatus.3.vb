Imports System.ServiceModel
Imports SPICommonSource
Imports ZendaTec
Imports LandaRia
Imports LandaRia.MELRADEXBase
Imports SPIStdBaseWLib


Partial Public Class MELRADEXStatus
    Inherits AltaNix.MELRADEXServiceBase

    '
    ' Code stored here are
    ' implementations of interface specifications listed in ..\..\ZendaTec\ComInterfaces\ISPIStatus.vb
    '
#Region "ISPIStatus Class Methods"

    Public Function GetServiceStatus(ByVal JobId As System.Guid, ByVal ProgramType As Integer, ByVal RequestorMachine As String, ByVal ClientVersionString As String, ByVal ClientFlags As Integer) As StatusServiceStatus Implements ISPIStatus.GetServiceStatus

        Dim lMyEnterExitToken As Integer
        Dim clsServiceStatus As StatusServiceStatus = New StatusServiceStatus

        Try
            '
            ' If this is called during construction SPIEnter and Exit will throw errors.
            '
            cSPI.LogTaskId = m_ServiceLogTaskId
            ' If SPIEnter throws, the token stays 0 and SPIExit is still called with it in
            ' Finally.
            lMyEnterExitToken = cSPI.MELRADEXEnter(ModuleName & ".GetServiceStatus", MELRADEXBase.EnterExitTraceLevels.Lite)


            Dim lClientFlags As StatusServiceStatus.Status_Flags
            lClientFlags = CType(ClientFlags, StatusServiceStatus.Status_Flags)

            With clsServiceStatus
                ' Work backwards to detect versions of clients that
                ' do not support a feature. Attempts to detect legacy 
                ' clients that don't still don't return anything from GetServiceStatus

                .CurrentUTCTime = System.DateTime.UtcNow
                .DBDateZero = MELRADEXBase.DBDateZero
                ' Flags start empty on every call so only flags set below reach the client.
                .Flags = CType(0, StatusServiceStatus.Status_Flags)
                .ServiceStartTime = m_ServiceStartTime
                .ServiceVersionString = SPI_AssemblyFileVersion()
                .ServiceVersion = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMajorPart
                .ServiceRelease = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMinorPart
                ' BaseUtcOffset ignores daylight saving; a zone at UTC-5 reports -300 minutes all
                ' year.
                .TimeZoneUtcOffset = CInt(System.TimeZoneInfo.Local.BaseUtcOffset.TotalMinutes)

                If Len(ClientVersionString) = 0 Then
                    ' No version passed in then client is older than 
                    ' supported.
                    Dim lSourceMachine As String = MachineName.LocalMachine.ComputerNameUpper
                    If Not OperationContext.Current Is Nothing Then
                        ' A missing SourceMachine header falls back to an empty string.
                        lSourceMachine = If(MELRADEXMsgHeader(Of String).ValueFromHeaders(OperationContext.Current.IncomingMessageHeaders, "SourceMachine"), "").ToUpperInvariant
                    End If
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg(String.Format("ClientVersionString is missing. ClientMustUpgrade. SourceMachine={0}", lSourceMachine), True, True)
                    End If
                    .Flags = .Flags Or StatusServiceStatus.Status_Flags.ClientMustUpgrade
                    ' Exit Try skips version checks, callback registration and the license
                    ' exchange request, but Finally still logs and calls SPIExit, and the status
                    ' is returned with ClientMustUpgrade set.
                    Exit Try
                Else
                    If ClientVersionString.Split(New Char() {"."c}).Length <> 4 Then
                        .Flags = .Flags Or StatusServiceStatus.Status_Flags.ClientMustUpgrade
                        Exit Try
                    End If
                End If
                '
                ' Check to make sure the version is supported
                '
                Dim lVXBytes() As Byte
                Dim lClientVersion As Integer
                Dim lMinimumSupported As Integer
                '
                ' Get minimum supported version
                '
                lVXBytes = cSPI.ParseVersionString(ClientVersionString)
                lClientVersion = cSPI.BytesToInt(lVXBytes)

                ' The minimum is built through the same BytesToInt conversion as the client
                ' version so both are compared in the same form.
                lMinimumSupported = cSPI.BytesToInt(New Byte() {8, 0, 1, 1})
                If lClientVersion < lMinimumSupported Then
                    ' Earlier versions are not supported.
                    .Flags = .Flags Or StatusServiceStatus.Status_Flags.ClientMustUpgrade
                    Exit Try
                End If

                Dim lMin As Integer
                Dim lMax As Integer

                lMin = 3
                lMax = 8
                '
                Dim lSubscription As Subscription
                ' An unknown JobId is ignored; only a found subscription has its update time
                ' refreshed.
                lSubscription = FindSubscription(JobId)
                If Not lSubscription Is Nothing Then
                    lSubscription.LastUpdateTime = System.DateTime.UtcNow
                End If
                .JobRequestDelay = cSPI.GetRandomNumber(lMin, lMax)

            End With

            '
            ' Make sure we have valid callback operationxontext for this client machine
            ' so that the service can send unsolicited responses to the client.
            '
            Dim lAddedCallback As Boolean
            Dim lOperationContext As System.ServiceModel.OperationContext

            lAddedCallback = False
            lOperationContext = OperationContext.Current
            If Not lOperationContext Is Nothing Then
                SyncLock m_ServiceStatusOperationContexts
                    Dim lOldOperationContext As OperationContext = Nothing

                    ' Entries are keyed by the upper-cased machine name, so lookups here and in
                    ' GetStatusOperationContext match regardless of case. A null RequestorMachine
                    ' throws here and ends in the Catch block with no callback stored.
                    If m_ServiceStatusOperationContexts.TryGetValue(RequestorMachine.ToUpperInvariant, lOldOperationContext) Then
                        '
                        ' If different then remove from the dictionary to force re-add below
                        ' unless the old one is still open. If open then remove the new one.
                        '
                        If Not lOperationContext.SessionId = lOldOperationContext.SessionId Then
                            If cSPI.cMELRADEXLog.LogIsActive Then
                                cSPI.cMELRADEXLog.InsertMsg("OperationContext changed. Removing old reference.", True, True)
                            End If
                            lOldOperationContext = Nothing
                            m_ServiceStatusOperationContexts.Remove(RequestorMachine.ToUpperInvariant)
                        Else
                            Dim lTmp1 As System.ServiceModel.ICommunicationObject
                            lTmp1 = DirectCast(lOldOperationContext.GetCallbackChannel(Of ISPIStatusCallback), System.ServiceModel.ICommunicationObject)

                            ' Same session but its callback channel is no longer Opened or
                            ' Opening: the entry is removed and both contexts are cleared, so
                            ' nothing is stored on this call and the next poll registers a fresh
                            ' one.
                            If Not (lTmp1.State = System.ServiceModel.CommunicationState.Opened OrElse lTmp1.State = System.ServiceModel.CommunicationState.Opening) Then
                                If cSPI.cMELRADEXLog.LogIsActive Then
                                    cSPI.cMELRADEXLog.InsertMsg("Removing callback connection that is not open. ", True, True)
                                End If
                                lOperationContext = Nothing
                                lOldOperationContext = Nothing
                                m_ServiceStatusOperationContexts.Remove(RequestorMachine.ToUpperInvariant)
                            End If

                        End If
                    End If
                    ' An existing entry for the same session with a live channel is kept as is,
                    ' leaving lAddedCallback False so connection recovery is signalled only on a
                    ' new registration.
                    If Not lOperationContext Is Nothing AndAlso lOldOperationContext Is Nothing Then
                        '
                        ' Only add what is expected.
                        Select Case ProgramType
                            Case MELRADEXProgramIds.ProfileStatus,
                                 MELRADEXProgramIds.StatusClient
                                ' A callback is stored only when this machine's configuration says
                                ' the client creates the connection.
                                If m_clsValriRia.FindOrCreateComputerConfig(RequestorMachine).ClientCreatesConnection Then
                                    m_ServiceStatusOperationContexts.Add(RequestorMachine.ToUpperInvariant, lOperationContext)
                                    lAddedCallback = True
                                End If
                        End Select
                    End If
                End SyncLock
            End If
            If lAddedCallback Then
                '
                ' Look for any other service sets and based on their current state
                ' setup the client that just connected.
                '
                ' This client just re-connected. Can this service set talk to it directly?
                '
                ' If we have more than one computer on this server, then this may not be
                ' the correct service to send the message. Update the correct service set's
                ' state for each computer based on reconnected client.
                '
                Dim lServiceIsp As SPIComServiceSetLib.ComServiceItem

                lServiceIsp = m_ServiceSet.FindServiceByComputerName(RequestorMachine)
                If Not lServiceIsp Is Nothing Then
                    ' The signal goes to the service set registered for the requesting machine,
                    ' which may not be this service.
                    Call m_ServiceSet.SignalConnectionRecovered(lServiceIsp, m_ServiceSet.clsValriRia.ServiceName_StatusService)
                End If
            End If

            ' The flag and the cleared send time are set before m_WorkPending is signalled, so the
            ' woken worker sees both.
            If (lClientFlags And StatusServiceStatus.Status_Flags.ProfileStatusClientIsStarted) <> 0 Then
                ' Client has restarted and needs a license before being ready.
                m_NeedClientLicenseExchange = True
                m_NextSendToSubscribers = DBDateZero
                m_WorkPending.Set()
            End If

        Catch ex As System.Exception
            SPI_AssertNotify(ex, "", "")
        Finally
            '
            ' Debug statements.
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(clsServiceStatus.ToString & System.Environment.NewLine & String.Format("    RequestorProgramType={0}, RequestorMachine={1}, RequestorJobId={2}", (CType(ProgramType, MELRADEXBase.MELRADEXProgramIds)).ToString, RequestorMachine, JobId.ToString) & System.Environment.NewLine & String.Format("    ClientVersionString={0}, ClientFlags={1}", ClientVersionString, ClientFlags.ToString), True, True)
            End If

            Call cSPI.MELRADEXExit(lMyEnterExitToken)
        End Try

        Return clsServiceStatus

    End Function

    Public Function GetStatusOperationContext(ByVal MachineNameUpper As String) As System.ServiceModel.OperationContext Implements ISPIStatus.GetStatusOperationContext

        Dim lOperationContext As OperationContext = Nothing

        Try
            SyncLock m_ServiceStatusOperationContexts
                ' Returns Nothing when the machine has no stored context or the lookup fails.
                m_ServiceStatusOperationContexts.TryGetValue(MachineNameUpper.ToUpperInvariant, lOperationContext)
            End SyncLock
        Catch ex As System.Exception
            SPI_AssertNotify(ex, "", "")
        End Try
        Return lOperationContext

    End Function


#End Region
End Class
