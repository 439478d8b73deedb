' Runs a connection test from a source server to a destination server and gathers a readable
' report in one StringBuilder, which is shown in an alert at the end. It first connects to the
' source's File I/O service and pushes a configuration XML cloned for the destination. A remote
' source then tests its own outbound connection. When the source is the local server, this code
' walks the destination's connection configs and tries the Status, Journal and File I/O services
' in that order, updating the destination server record when all three connect. On the paths that
' reach them, it then subscribes to status events, verifies the license and reloads the server and
' workstation folders on the UI thread. The Finally block clears the busy message and shows
' whatever report was collected, through the wizard's dispatcher or the main window's.
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading

Namespace SyncDesktop
''' <summary>
''' Has only shared members and keeps no instance state, so every call works only from its arguments
''' and globals.
''' </summary>
Public Class TestConnection
    ''' <summary>
    ''' Prefixed to the method name in the enter trace call, so trace output names this class.
    ''' </summary>
    Private Shared ModuleName As String = "TestConnection"

    ''' <summary>
    ''' Guid.Empty for ConfigIdToTest means every connection config is tested, and for a remote
    ''' source it also asks that existing connections be dropped. DestTreeItem receives progress
    ''' text, DestServerItem may be Nothing, and a non-Nothing WizardForm decides which dispatcher
    ''' shows the final alert.
    ''' </summary>
    Friend Shared Sub TestEachConnection(ConfigIdToTest As Guid, SourceServer As QuaroTo.MELRADEXServerItem, DestServer As QuaroTo.MELRADEXServerItem, DestTreeItem As TreeObjectItem, DestServerItem As ServerItem, WizardForm As WizardForm)
        Dim SPI_Tracking_ As Integer
        ' Holds the report across all steps. The Finally lambdas capture it and read it later on
        ' the UI thread, after this method may have returned.
        Dim TestResult As New StringBuilder(4096)
        Try
            ' The returned tracking value is passed to MELRADEXExit in Finally, so enter and exit
            ' stay paired even when a step throws or uses Exit Try.
            SPI_Tracking_ = cSPI.MELRADEXEnter(ModuleName & ".TestEachConnection", LandaRia.MELRADEXBase.EnterExitTraceLevels.Trace_Level_1)

            ' Reused by each later call; every call is checked right after it runs, so a stale
            ' value from an earlier step is never the one reported.
            Dim SPI_Exp As MELRADEXException = Nothing

            ' If this fails, the source's display name and the exception text are reported, and
            ' Exit Try jumps to Finally, so no configuration is sent and nothing else is tested.
            If SourceServer.ComService.FileIOConnectToService(SPI_Exp) = False Then
                'Need to be sure the File I/O Service is up to date on the config info required.
                TestResult.AppendFormat("Failed to connect to {0} to send your test connection request. ", SourceServer.ComService.DisplayName(False))
                TestResult.Append(vbCrLf & MELRADEXException.MELRADEX_ExceptionMessage(SPI_Exp))
                Exit Try
            End If

            ' Case-insensitive name set given to the config clone. It holds the destination first,
            ' then the local machine and the source if not already there. Example: destination
            ' "host2" and local source "HOST1" give {"HOST2", "HOST1"}.
            Dim validServerNamesListSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            validServerNamesListSet.Add(DestServer.ServerName.ToUpperInvariant())

            If Not validServerNamesListSet.Contains(MachineName.LocalMachine.ComputerNameUpper) Then validServerNamesListSet.Add(MachineName.LocalMachine.ComputerNameUpper)
            If Not validServerNamesListSet.Contains(SourceServer.ServerName.ToUpperInvariant()) Then validServerNamesListSet.Add(SourceServer.ServerName.ToUpperInvariant())

            ' The XML is built from the destination's AgentReg1S and AgentReg2S values, limited by
            ' the name set above.
            Dim ConfigDataXML = Globals.ServiceSet.clsValriRia.CloneDBtoXML(DestServer.AgentReg1S, DestServer.AgentReg2S, validServerNamesListSet)

            Try
                ' A thrown exception is wrapped into SPI_Exp, so the check below handles both
                ' kinds of failure the same way.
                SourceServer.ComService.StatusMergeConfig(ConfigDataXML, "", 0)
            Catch ex As Exception
                SPI_Exp = New MELRADEXException(cSPI, ex, 0, "", EventSeverity.ErrorStop, EventCategory.General, "")
            End Try

            If TestResult.Length > 0 Then TestResult.Append(vbCrLf & vbCrLf)
            If SPI_Exp IsNot Nothing Then
                ' A message starting with "Ignoring publish" does not stop the test; it is noted
                ' and the code goes on. Any other failure is reported and Exit Try skips to
                ' Finally.
                If SPI_Exp.Message.StartsWith("Ignoring publish") Then
                    TestResult.AppendFormat("Configuration data was not sent to '{0}' because it appears to be another Scheduler service. ", SourceServer.ServerName)
                Else
                    TestResult.AppendFormat("Failed while sending configuration to {0}. ", SourceServer.ServerName)
                    TestResult.Append(vbCrLf & MELRADEXException.MELRADEX_ExceptionMessage(SPI_Exp))
                    Exit Try
                End If
            Else
                TestResult.AppendFormat("Configuration was successfully transmitted to {0}. ", SourceServer.ServerName)
            End If

            ' Compares object references with the local server. A remote source runs the test
            ' itself, and its result comes back as one message.
            If SourceServer IsNot Globals.ServerSet.LocalServer Then
                Dim TestConnectionOPtions As TestConnection_Options = TestConnection_Options.None
                ' With no specific config chosen, the remote side is asked to drop existing
                ' connections before testing.
                If ConfigIdToTest = Guid.Empty Then TestConnectionOPtions = TestConnectionOPtions Or TestConnection_Options.DropExistingConnection

                ' A returned exception carries the remote side's result text whether the test
                ' passed or failed; Nothing means no answer came back.
                SPI_Exp = SourceServer.ComService.FileIOTestOutboundConnection(DestServer.ServerName, ConfigIdToTest, TestConnectionOPtions)
                If TestResult.Length > 0 Then TestResult.Append(vbCrLf & vbCrLf)
                If SPI_Exp IsNot Nothing Then
                    TestResult.Append(MELRADEXException.MELRADEX_ExceptionMessage(SPI_Exp))
                Else
                    TestResult.AppendFormat("No test response was received from {0}. ", SourceServer.ServerName)
                End If
                ' Leaves the outer Try, so a remote test skips the subscription, the license check
                ' and the folder reload, and goes straight to Finally.
                Exit Try
            Else
                ' The destination's service config supplies the list of connection configs that
                ' the local test loop walks.
                Dim ServiceConfig = Globals.ServiceSet.clsValriRia.FindOrCreateServiceConfig(DestServer.ServerName, "", AgentConfig_Flags.ComServer, BindingTypes.Tcp, EncryptionTypes.Default, 0, Server_ServiceConfigsFlags.None)
                ' A new list is built so that adding the exchange config does not change
                ' ServiceConfig.DestinationConfigs.
                Dim ConnectionsLst = New List(Of ValriRiaLib.ConnectionConfig)(ServiceConfig.DestinationConfigs)
                ' The exchange config is added only when it is not already in the list, so it is
                ' tested once.
                If ServiceConfig.DestExchangeConfig IsNot Nothing AndAlso ConnectionsLst.Contains(ServiceConfig.DestExchangeConfig) = False Then ConnectionsLst.Add(ServiceConfig.DestExchangeConfig)
                For Each objConn In ConnectionsLst
                    Dim Conn = objConn
                    ' When a specific config id was given, every other connection is skipped.
                    If ConfigIdToTest <> Guid.Empty AndAlso Conn.AgentConfigId <> ConfigIdToTest Then Continue For

                    Dim ServerName As String = Conn.AccessName
                    Dim EncryptionType As EncryptionTypes = Conn.EncryptionType
                    ' Default encryption is resolved for display and for the skip check below. The
                    ' proxy flag picks DefaultConfigEncryptionType; otherwise
                    ' DefaultEncryptionType is used.
                    If EncryptionType = EncryptionTypes.Default Then
                        If (Conn.Flags And AgentConfig_Flags.UseOutboundProxySetting) <> 0 Then
                            EncryptionType = ValriRiaLib.ConnectionConfig.DefaultConfigEncryptionType
                        Else
                            EncryptionType = ValriRiaLib.ConnectionConfig.DefaultEncryptionType
                        End If
                    End If

                    'Prevent hitting server on local box using default (AllowUnEncrypted) when the user has never created an encrypted connection... Otherwise we get a security notification because unencrypted is off by default.
                    If DestServer.ServerName.ToUpperInvariant = MachineName.LocalMachine.ComputerNameUpper AndAlso
                   EncryptionType = EncryptionTypes.From_Settings_Default_AES256 Then Continue For

                    ' Short encryption name used in both the progress messages and the report
                    ' lines.
                    Dim EncrFriendly As String = ValriRiaLib.ConnectionConfig.EncryptionShortName(EncryptionType)
                    ' The progress text on the tree item shows which connection is being tried
                    ' while the calls below block.
                    If Conn.BindingType = BindingTypes.NamedPipe Then
                        DestTreeItem.BusyProgressMessage = String.Format("Connecting to {0} via local Named Pipes...", ServerName)
                    Else
                        DestTreeItem.BusyProgressMessage = String.Format("Connecting to {0}, {1} Port {2}, {3}", ServerName, Conn.BindingTypeShortName, Conn.PortResolved, EncrFriendly)
                    End If

                    ' Existing connections on the destination are dropped before each attempt, so
                    ' the connect calls below open new connections for this config. This is not
                    ' done when destination and source are the same object.
                    If DestServer IsNot SourceServer Then
                        DestServer.ComService.DropConnections(False, False, False, cSPI.LogTaskId)
                    End If

                    ' The Status, Journal and File I/O connects form a chain: each is tried only
                    ' if the one before it succeeded, and the first failure ends the chain for
                    ' this connection and moves on to the next config.
                    DestServer.ComService.StatusConnectToService(Conn.AgentConfigId, SPI_Exp, False)
                    If SPI_Exp IsNot Nothing Then
                        'Failed to connect, no crypt key exchanged so far...
                        If TestResult.Length > 0 Then TestResult.Append(vbCrLf & vbCrLf)
                        If Conn.BindingType = BindingTypes.NamedPipe Then
                            TestResult.AppendFormat("Failed to connect from {0} to the Status Service on {1} via local Named Pipes. ", SourceServer.ServerName, DestServer.ServerName)
                        Else
                            TestResult.AppendFormat("Failed to connect from {0} to the Status Service on {1} via {2} Port {3}, {4}. ", SourceServer.ServerName, DestServer.ServerName, Conn.BindingTypeShortName, Conn.PortResolved, EncrFriendly)
                        End If

                        TestResult.Append("The Communications Service may not be running, communications may be blocked, or you may have specified the DNS name or IP address incorrectly. ")
                        TestResult.Append(vbCrLf & MELRADEXException.MELRADEX_ExceptionMessage(SPI_Exp))
                    Else
                        'Connected.
                        If TestResult.Length > 0 Then TestResult.Append(vbCrLf & vbCrLf)
                        If Conn.BindingType = BindingTypes.NamedPipe Then
                            TestResult.AppendFormat("Successfully connected from {0} to the Status Service on {1} via local Named Pipes. ", SourceServer.ServerName, DestServer.ServerName)
                        Else
                            TestResult.AppendFormat("Successfully connected from {0} to the Status Service on {1} via {2} Port {3}, {4}. ", SourceServer.ServerName, DestServer.ServerName, Conn.BindingTypeShortName, Conn.PortResolved, EncrFriendly)
                        End If

                        DestServer.ComService.JrnlConnectToService(Conn.AgentConfigId, SPI_Exp)
                        If SPI_Exp IsNot Nothing Then
                            'Failed to connect, no crypt key exchanged so far...
                            If TestResult.Length > 0 Then TestResult.Append(vbCrLf & vbCrLf)
                            If Conn.BindingType = BindingTypes.NamedPipe Then
                                TestResult.AppendFormat("Failed to connect from {0} to the Journal Service on {1} via local Named Pipes. ", SourceServer.ServerName, DestServer.ServerName)
                            Else
                                TestResult.AppendFormat("Failed to connect from {0} to the Journal Service on {1} via {2} Port {3}, {4}. ", SourceServer.ServerName, DestServer.ServerName, Conn.BindingTypeShortName, Conn.PortResolved, EncrFriendly)
                            End If

                            TestResult.Append("The Communications Service may not be running, communications may be blocked, or you may have specified the DNS name or IP address incorrectly. ")
                            TestResult.Append(vbCrLf & MELRADEXException.MELRADEX_ExceptionMessage(SPI_Exp))
                        Else
                            'Connected to the Journal Service, Test the File I/O Service.
                            If TestResult.Length > 0 Then TestResult.Append(vbCrLf & vbCrLf)
                            If Conn.BindingType = BindingTypes.NamedPipe Then
                                TestResult.AppendFormat("Successfully connected from {0} to the Journal Service on {1} via local Named Pipes. ", SourceServer.ServerName, DestServer.ServerName)
                            Else
                                TestResult.AppendFormat("Successfully connected from {0} to the Journal Service on {1} via {2} Port {3}, {4}. ", SourceServer.ServerName, DestServer.ServerName, Conn.BindingTypeShortName, Conn.PortResolved, EncrFriendly)
                            End If
                            DestServer.ComService.FileIOConnectToService(Conn.AgentConfigId, SPI_Exp)
                            If SPI_Exp IsNot Nothing Then
                                'Failed to connect, no crypt key exchanged so far...
                                If TestResult.Length > 0 Then TestResult.Append(vbCrLf & vbCrLf)
                                If Conn.BindingType = BindingTypes.NamedPipe Then
                                    TestResult.AppendFormat("Failed to connect from {0} to the File I/O Service on {1} via local Named Pipes. ", SourceServer.ServerName, DestServer.ServerName)
                                Else
                                    TestResult.AppendFormat("Failed to connect from {0} to the File I/O Service on {1} via {2} Port {3}, {4}. ", SourceServer.ServerName, DestServer.ServerName, Conn.BindingTypeShortName, Conn.PortResolved, EncrFriendly)
                                End If

                                TestResult.Append("The Communications Service may not be running, communications may be blocked, or you may have specified the DNS name or IP address incorrectly. ")
                                TestResult.Append(vbCrLf & MELRADEXException.MELRADEX_ExceptionMessage(SPI_Exp))
                            Else
                                'Connected.
                                If TestResult.Length > 0 Then TestResult.Append(vbCrLf & vbCrLf)
                                If Conn.BindingType = BindingTypes.NamedPipe Then
                                    TestResult.AppendFormat("Successfully connected from {0} to the File I/O Service on {1} via local Named Pipes. ", SourceServer.ServerName, DestServer.ServerName)
                                Else
                                    TestResult.AppendFormat("Successfully connected from {0} to the File I/O Service on {1} via {2} Port {3}, {4}. ", SourceServer.ServerName, DestServer.ServerName, Conn.BindingTypeShortName, Conn.PortResolved, EncrFriendly)
                                    ' Latency lines appear only for connections that are not named
                                    ' pipes, only for keys other than the source's own uppercase
                                    ' name, and only when the connection wants all data off the
                                    ' machine. With en-US formatting, n3 turns 1234.5 into
                                    ' "1,234.500ms".
                                    For Each TestLatency In SourceServer.ComService.ConnectionsLatency
                                        If TestLatency.Key <> SourceServer.ServerName.ToUpperInvariant AndAlso Conn.WantsAllDataOffMachine = True Then
                                            TestResult.Append(vbCrLf & vbCrLf)
                                            TestResult.AppendFormat("{0} to {1} Latency={2:n3}ms", SourceServer.ServerName, TestLatency.Key, TestLatency.Value)
                                        End If
                                    Next
                                End If

                                With DestServer
                                    Try
                                        ' Copies the destination's shared-services feature bit
                                        ' into the server flags: a clear bit removes
                                        ' SharedServiceEnabled and a set bit adds it.
                                        If (DestServer.ComService.GetIOServiceStatus().SystemFeatureFlags And ZendaTec.IOServiceStatus.SystemFeatures.SharedServices) = 0 Then
                                            .Flags = .Flags And Not ElvaVo.SureSyncEnums.ServersFlags.SharedServiceEnabled
                                        Else
                                            .Flags = .Flags Or ElvaVo.SureSyncEnums.ServersFlags.SharedServiceEnabled
                                        End If

                                        ' Server info is refreshed and rebound to the live
                                        ' ComService. If the server is then void, its reason is
                                        ' thrown to the Catch below and reported as a login
                                        ' failure.
                                        .ForceNewServerInfo()
                                        .UseServer(.ComService)

                                        If .ServerVoid = True Then Throw .ServerVoidReason

                                        'If the logged in user logged on to multiple servers, make sure they get the newest versions of the service listed.
                                        If Len(.ComService.FileSvcDLLVersion) > 0 Then .ServiceVersion = .ComService.FileSvcDLLVersion

                                        'Reset the password change counter back to 0...
                                        .NumPswdChanges = 0

                                        ' AgentReg2 is overwritten with AgentReg2S in two cases:
                                        ' AgentReg2 starts with "*7" but differs from it, or
                                        ' AgentReg2 lacks "*7" while AgentReg2S has it. Example:
                                        ' AgentReg2 "X" and AgentReg2S "*7Y" give "*7Y" in memory
                                        ' and in the Servers row.
                                        If Len(.AgentReg2) > 0 Then
                                            Dim Reg2 As String = .AgentReg2
                                            Dim S_Reg2 As String = .AgentReg2S
                                            If (.AgentReg2.StartsWith("*7") = True AndAlso Reg2 <> S_Reg2) OrElse
                                           (.AgentReg2.StartsWith("*7") = False AndAlso S_Reg2.StartsWith("*7") = True) Then

                                                'Normalize the *7..., *4...,.. or '8...' version of AgentReg2 to the same in both the XML and the DB.
                                                .AgentReg2 = S_Reg2
                                                ' Uses a separate ReadCommitted context just for
                                                ' this update; @P0 and @P1 are bound in order to
                                                ' S_Reg2 and ServerId.
                                                Using TransDB = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                                                    cSyncDBAccess.ExecuteSqlCommand(TransDB, "Update Servers Set AgentReg2=@P0 Where ServerId=@P1 ", S_Reg2, .ServerId)
                                                End Using
                                            End If
                                        End If

                                        ' Tells bound views that the server item's data may have
                                        ' changed after the updates above.
                                        If DestServerItem IsNot Nothing Then DestServerItem.RaiseHasChangesOnAll()

                                    Catch ex As Exception
                                        ' An error here is reported as a login failure for this
                                        ' connection only; the loop goes on to the next config.
                                        SPI_AssertErrAttach(ex, "", "")

                                        TestResult.Append(vbCrLf)
                                        With Conn
                                            If .BindingType = BindingTypes.NamedPipe Then
                                                TestResult.AppendFormat("Unable to login to {0} via local Named Pipes. ", ServerName)
                                            Else
                                                TestResult.AppendFormat("Unable to login to {0} via {1} Port {2}, {3}. ", ServerName, .BindingTypeShortName, .PortResolved, EncrFriendly)
                                            End If
                                        End With

                                        TestResult.Append(vbCrLf & MELRADEXException.MELRADEX_ExceptionMessage(ex))
                                    End Try
                                End With
                            End If
                        End If
                    End If
                Next
            End If

            Try
                ' Subscribes only when the destination's service is registered in StatusServices
                ' and still status-connected after the tests above; otherwise this step is skipped
                ' silently.
                If StatusServices.Contains(DestServer.ComService) = True AndAlso DestServer.ComService.StatusConnected = True Then
                    Dim SubReq As New ZendaTec.SubscribeRequest
                    ' The database GUID string is parsed by the Guid constructor; a value that
                    ' will not parse throws and is reported by the Catch below.
                    SubReq.DBGuid = New Guid(cSyncCommon.GetDatabaseGUID(False))
                    SubReq.DetailsNeeded = ZendaTec.SubscribeRequest.StatusDetailFlags.MergeStats
                    SubReq.JobId = Nothing
                    SubReq.RequestorGroups = CurUserSecurityGroups
                    DestServer.ComService.StatusSubscribe(SubReq)
                End If
            Catch ex As Exception
                ' A subscription failure is added to the report but does not stop the license
                ' check or the folder reload.
                TestResult.Append(vbCrLf & "An error occurred trying to send a status event subscription. ")
                TestResult.Append(vbCrLf & MELRADEXException.MELRADEX_ExceptionMessage(ex))
            End Try

            cSyncLicense.VerifyLicense(True, True)

            If DestServerItem IsNot Nothing Then
                ' CType gives Nothing when ParentFolder is Nothing, which ends the work here; a
                ' parent of another type throws and goes to the outer Catch.
                Dim ParentSysFolder = CType(DestServerItem.ParentFolder, DesktopSystemFolder)
                If ParentSysFolder Is Nothing Then Exit Try

                ' Reloads only when the item sits in the wrong system folder: a non-server under
                ' the servers page or a server under the workstations page. Both folders are
                ' reloaded so the item can move from one to the other.
                If (ParentSysFolder.SystemFolderType = PropertyPageTypes.ServersPage AndAlso DestServerItem.IsServer = False) OrElse
                    (ParentSysFolder.SystemFolderType = PropertyPageTypes.WorkstationsPage AndAlso DestServerItem.IsServer = True) Then
                    ' The folders are WPF UI state, so off the UI thread the reload is run there
                    ' with Dispatcher.Invoke, which blocks this thread until it finishes.
                    If Thread.CurrentThread Is Application.Current.Dispatcher.Thread Then
                        If DestServerItem.ParentDesktopFolder.ServersSystemFolder IsNot Nothing Then
                            DestServerItem.ParentDesktopFolder.ServersSystemFolder.LoadServersAndWorkStations(DestServerItem.ServerId)
                        End If
                        If DestServerItem.ParentDesktopFolder.WorkstationSystemsFolder IsNot Nothing Then
                            DestServerItem.ParentDesktopFolder.WorkstationSystemsFolder.LoadServersAndWorkStations(DestServerItem.ServerId)
                        End If
                    Else
                        'It is being called from a wizard running in a different thread. 
                        Application.Current.Dispatcher.Invoke(DispatcherPriority.Normal, New Action(Sub()
                                                                                                         If DestServerItem.ParentDesktopFolder.ServersSystemFolder IsNot Nothing Then
                                                                                                             DestServerItem.ParentDesktopFolder.ServersSystemFolder.LoadServersAndWorkStations(DestServerItem.ServerId)
                                                                                                         End If
                                                                                                         If DestServerItem.ParentDesktopFolder.WorkstationSystemsFolder IsNot Nothing Then
                                                                                                             DestServerItem.ParentDesktopFolder.WorkstationSystemsFolder.LoadServersAndWorkStations(DestServerItem.ServerId)
                                                                                                         End If
                                                                                                     End Sub))
                    End If
                End If
            End If
        Catch ex As Exception
            ' Unexpected errors are shown through DebugNotify; the report collected so far is
            ' still displayed in Finally.
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            'CHG0033606 this will prevent the spinning pinwheel from locking the main screen
            DestTreeItem.BusyTaskMessage = ""

            If WizardForm IsNot Nothing Then
                ' BeginInvoke queues the alert without waiting, so the report is read whenever the
                ' wizard's dispatcher runs it.
                WizardForm.Dispatcher.BeginInvoke(Sub()
                                                      g_WPFThemes.DisplayAlert(TestResult.ToString,
                                                                    Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 800)
                                                  End Sub)
            Else
                ' Without a wizard, the main window also signals changes on the item and clears
                ' its own busy message before showing the report.
                g_MainWindow.Dispatcher.BeginInvoke(Sub()
                                                        If DestServerItem IsNot Nothing Then
                                                            DestServerItem.SignalHasChanges()
                                                        End If

                                                        g_MainWindow.BusyTaskMessage = ""
                                                        g_WPFThemes.DisplayAlert(TestResult.ToString,
                                                                            Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 800)
                                                    End Sub)
            End If

            ' Closes the trace entry from the start as the very last step, after the alerts have
            ' been queued.
            cSPI.MELRADEXExit(SPI_Tracking_)
        End Try
    End Sub
End Class
End Namespace
