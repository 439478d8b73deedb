' Builds an agent-configuration dataset for a calling machine and returns it as XML.
' GetConfiguration validates the dataset it gets from CloneConfigDataset and then either returns
' that whole dataset or builds a smaller one. The smaller one holds flagged services with their
' flagged agents, a service row that stands for the caller, and copies of this machine's
' qualifying connections pointed at that row. Each copied row gets a fresh GUID, and a dictionary
' ties each source service ID to its copy so that later connections reuse that copy instead of
' adding another. Tracing opens on entry and closes in Finally, and any failure reaches the client
' as a FaultException.
#Region "Imports"
Imports System.IO

Imports System.ServiceModel

Imports ValriRiaLib
Imports AltaNix
Imports SPIComServiceSetLib
Imports SPIDBLib.MELRADEXAdoNet
Imports LandaRia.MELRADEXBase
Imports SPIStdBaseWLib
Imports ElvaVo
Imports ZendaTec
#End Region

Partial Public Class MELRADEXStatus
    Inherits MELRADEXServiceBase
    Implements ISPIStatus

#Region "Implementation of ISPIStatus interface"
    ''' <summary>
    ''' Options is a GetConfigurationOptions value passed as an integer. The result is the XML of
    ''' the chosen dataset written without schema, or Nothing when that dataset has no service rows.
    ''' </summary>
    Public Function GetConfiguration(ByVal Options As Integer) As String Implements ISPIStatus.GetConfiguration
        Const DBGUID_STATUS As String = "{16F6B3D7-09F9-488B-A8C7-2C22DBD8E1F9}"

        Dim ModuleId As Integer
        Dim GetConfigOptions As CommandRequest.GetConfigurationOptions
        Dim SentFrom As Guid
        Dim HdrVer As String = ""
        Dim SourceMachine As String = ""

        Dim sConfigString As String = Nothing

        ' As a Static local, this is built once and kept for later calls. It is stamped as DBGUID
        ' on the subset's SourceDatabases row and on every service row copied into the subset.
        Static DDLGUID As New Guid(DBGUID_STATUS)

        Try
            cSPI.LogTaskId = m_ServiceLogTaskId
            ' The ModuleId returned here is what the Finally block passes to MELRADEXExit.
            ModuleId = cSPI.MELRADEXEnter(ModuleName & ".GetConfiguration", LandaRia.MELRADEXBase.EnterExitTraceLevels.TRACE_INFO)
            ' The integer is cast without range checks, so any value other than exactly
            ' FullConfigDatabase takes the subset branch below.
            GetConfigOptions = CType(Options, ZendaTec.CommandRequest.GetConfigurationOptions)
            ' Only SourceMachine is used later, to find or create the caller's service row.
            ' SentFrom and HdrVer are filled but not read again in this method.
            ExtractHeaderValues(SentFrom, HdrVer, SourceMachine)
            If cSPI.cMELRADEXLog.LogIsActive = True Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("Options={0}, SourceMachine={1}", GetConfigOptions, SourceMachine), True, True)
            End If

            Dim AgentConfig As New DBAgentConfig
            Dim SourceConfig2 As DBAgentConfig

            AgentConfig = m_clsValriRia.CloneConfigDataset

            If cSPI.cMELRADEXLog.LogIsActive = True Then
                ' The full row dump is written only in debug mode or when bit 128 of the log
                ' detail level is set.
                If cSPI.DebugMode = True OrElse ((cSPI.cMELRADEXLog.DetailLevel And 128) <> 0) Then
                    cSPI.cMELRADEXLog.InsertMsg("From CloneConfigDataset: " & Environment.NewLine & DisplayDatasetRows(AgentConfig, True), True, True)
                End If
            End If

            ' Validation runs first and AcceptChanges follows, so every row is Unchanged before
            ' constraints are turned on. If the data breaks a constraint, enabling
            ' EnforceConstraints throws and the catch turns that into a fault.
            m_clsValriRia.ValidateConfigDB(AgentConfig)
            AgentConfig.AcceptChanges()
            AgentConfig.EnforceConstraints = True

            ' This tests for equality, not a bit. If FullConfigDatabase is combined with another
            ' flag, the subset is built instead of the full dataset.
            If GetConfigOptions = CommandRequest.GetConfigurationOptions.FullConfigDatabase Then
                SourceConfig2 = AgentConfig
            Else
                ' The subset is a new, empty dataset. Its single SourceDatabases row carries
                ' DDLGUID and the current schema version, so the copied rows have a database entry
                ' to belong to.
                SourceConfig2 = New DBAgentConfig

                Dim rowSrcDBSvc1 As DBAgentConfig.SourceDatabasesRow
                rowSrcDBSvc1 = SourceConfig2.SourceDatabases.NewSourceDatabasesRow
                rowSrcDBSvc1.AlterDate = Date.UtcNow
                rowSrcDBSvc1.DBDateZero = DBDateZero
                rowSrcDBSvc1.DBGUID = DDLGUID
                rowSrcDBSvc1.Description = "GetConfiguration dataset"
                rowSrcDBSvc1.Flags = 0
                rowSrcDBSvc1.SchemaVersion = m_clsValriRia.DBSchemaVersion
                SourceConfig2.SourceDatabases.AddSourceDatabasesRow(rowSrcDBSvc1)
                ' Maps each source service ID to its re-keyed copy in the subset.
                Dim dictSvcCopies As New Dictionary(Of Guid, DBAgentConfig.ServiceConfigsRow)
                For Each rowSvcSrc As DBAgentConfig.ServiceConfigsRow In AgentConfig.ServiceConfigs.Rows
                    ' The option bit is tested inside the loop. When ServicesAgentsConnections is
                    ' not requested, no service or agent is copied here.
                    If (GetConfigOptions And CommandRequest.GetConfigurationOptions.ServicesAgentsConnections) <> 0 Then
                        If (rowSvcSrc.Flags And 128) <> 0 Then
                            Dim sSvcComputerName As String = rowSvcSrc.ComputerName.ToUpperInvariant()
                            ' FirstOrDefault over Booleans gives False when nothing matches, so
                            ' this means no service for this computer has been copied yet. Names
                            ' are compared upper-cased, so only the first bit-128 service per
                            ' computer, in row order, is copied.
                            If SourceConfig2.ServiceConfigs.Where(Function(s) s.ComputerName.ToUpperInvariant = sSvcComputerName).Select(Function(s) True).FirstOrDefault = False Then
                                Dim rowSvcNew As DBAgentConfig.ServiceConfigsRow = SourceConfig2.ServiceConfigs.NewServiceConfigsRow
                                CopyDataRow(AgentConfig.ServiceConfigs, rowSvcSrc, rowSvcNew)
                                rowSvcNew.DBGUID = DDLGUID
                                ' The copy keeps every source flag except bit 1024. The new ID
                                ' keeps it from clashing with the source row, and the dictionary
                                ' entry records which source service it came from.
                                rowSvcNew.Flags = (rowSvcNew.Flags And (Not 1024))
                                rowSvcNew.ServiceConfigId = Guid.NewGuid
                                dictSvcCopies(rowSvcSrc.ServiceConfigId) = rowSvcNew
                                SourceConfig2.ServiceConfigs.AddServiceConfigsRow(rowSvcNew)

                                ' Add public agents for this service
                                For Each rowAgentSrc1 As DBAgentConfig.AgentConfigsRow In rowSvcSrc.GetAgentConfigsRows()
                                    ' Only agents with bit 64 are copied. Each copy gets a new ID,
                                    ' is attached to the copied service, and has bit 8 set.
                                    If (rowAgentSrc1.Flags And 64) <> 0 Then
                                        Dim rowAgentNew As DBAgentConfig.AgentConfigsRow = SourceConfig2.AgentConfigs.NewAgentConfigsRow
                                        CopyDataRow(AgentConfig.AgentConfigs, rowAgentSrc1, rowAgentNew)
                                        rowAgentNew.AgentConfigId = System.Guid.NewGuid
                                        rowAgentNew.ServiceConfigId = rowSvcNew.ServiceConfigId
                                        rowAgentNew.Flags = rowAgentNew.Flags Or 8
                                        SourceConfig2.AgentConfigs.AddAgentConfigsRow(rowAgentNew)
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next
                ' Get or create service entry
                Dim rowSvcSrc1 As DBAgentConfig.ServiceConfigsRow
                Dim sComputerName As String = SourceMachine.ToUpperInvariant()
                ' If the caller's machine already has a copied service, that row becomes the
                ' source service of every connection added below. Otherwise one is created.
                rowSvcSrc1 = SourceConfig2.ServiceConfigs.Where(Function(s) s.ComputerName.ToUpperInvariant = sComputerName).Select(Function(s) s).FirstOrDefault

                If rowSvcSrc1 Is Nothing Then
                    ' Copy source row to config table with DBGUID_STATUS
                    rowSvcSrc1 = SourceConfig2.ServiceConfigs.NewServiceConfigsRow
                    ' Ordering by the key just used to filter does not change which row is picked,
                    ' so the first service in row order that carries DDLGUID is used as a
                    ' template.
                    Dim rowSvcSrc2 As DBAgentConfig.ServiceConfigsRow = AgentConfig.ServiceConfigs.Where(Function(s) s.DBGUID = DDLGUID).OrderBy(Function(s) s.DBGUID).Select(Function(s) s).FirstOrDefault
                    If rowSvcSrc2 IsNot Nothing Then
                        CopyDataRow(AgentConfig.ServiceConfigs, rowSvcSrc2, rowSvcSrc1)
                        rowSvcSrc1.DBGUID = DDLGUID
                        rowSvcSrc1.Flags = rowSvcSrc1.Flags And Not 1024
                        rowSvcSrc1.ServiceConfigId = Guid.NewGuid
                    Else
                        ' Create a ServiceConfigsRow so we can connect an agent to Status.  
                        ' We will not assign any agents to it so it is not technically a service.
                        rowSvcSrc1.AgentOptions = 0
                        ' Every column is set explicitly, so the row can be added even though no
                        ' template row exists.
                        rowSvcSrc1.AlterDate = Date.UtcNow()
                        rowSvcSrc1.AlterUser = "System"
                        rowSvcSrc1.CertFindType = 7
                        rowSvcSrc1.CertMatchValue = ""
                        rowSvcSrc1.ComputerName = SourceMachine
                        rowSvcSrc1.DBGUID = DDLGUID
                        rowSvcSrc1.Flags = 0 'ACTION_NONE 
                        rowSvcSrc1.MaxDiskBusy = CShort(0)
                        rowSvcSrc1.MaxFileCopies = CShort(0)
                        rowSvcSrc1.SendIPAddress = ""
                        rowSvcSrc1.ServerId = 0
                        rowSvcSrc1.ServiceConfigId = Guid.NewGuid
                        rowSvcSrc1.SID = ""
                        rowSvcSrc1.SystemLimitBytesPerMS = 0.0
                        rowSvcSrc1.SystemLimitPercentOfNet = 1.0
                        rowSvcSrc1.TracePath = ""
                        rowSvcSrc1.VersionMajor = 0
                        rowSvcSrc1.VersionMinor = 0
                    End If
                    SourceConfig2.ServiceConfigs.AddServiceConfigsRow(rowSvcSrc1)
                End If

                ' Make connections from all Agents on Status.
                ' Make sure there is an Agent configured for that service
                Dim listAgentConnections As List(Of DBAgentConfig.AgentConnectionsRow) = (From c In AgentConfig.AgentConnections
                                                                                          Join s In AgentConfig.ServiceConfigs On c.SourceServiceConfigId Equals s.ServiceConfigId
                                                                                          Join d In AgentConfig.ServiceConfigs On c.DestServiceConfigId Equals d.ServiceConfigId
                                                                                          Join a In AgentConfig.AgentConfigs On c.RouteAgentConfigId Equals a.AgentConfigId
                                                                                          Where (s.ComputerName.ToUpperInvariant = MachineName.LocalMachine.ComputerNameUpper) AndAlso
                                                                                                (d.Flags And 128) <> 0 AndAlso
                                                                                                (a.BindingType <> 1) AndAlso
                                                                                                (a.Flags And 64) <> 0
                                                                                          Select c).ToList

                For Each rowConnSrc As DBAgentConfig.AgentConnectionsRow In listAgentConnections

                    Dim rowConnDest As DBAgentConfig.AgentConnectionsRow = SourceConfig2.AgentConnections.NewAgentConnectionsRow
                    CopyDataRow(AgentConfig.AgentConnections, rowConnSrc, rowConnDest)
                    With rowConnDest
                        ' Each copy gets a new ID and an empty SendIPAddress, and it starts from
                        ' the caller's service row instead of the local one.
                        .ConnectionId = Guid.NewGuid
                        .SendIPAddress = ""
                        .SourceServiceConfigId = rowSvcSrc1.ServiceConfigId
                    End With

                    ' This finds the route agent together with the service that owns it, for the
                    ' copies made below.
                    Dim rowRoute = (From a In AgentConfig.AgentConfigs
                                    Join s In AgentConfig.ServiceConfigs On a.ServiceConfigId Equals s.ServiceConfigId
                                    Where a.AgentConfigId = rowConnSrc.RouteAgentConfigId
                                    Select a, s).FirstOrDefault

                    ' If not already there, then copy needed Route service and agent.
                    Dim rowSvc As DBAgentConfig.ServiceConfigsRow = Nothing
                    ' When the route service has not been copied yet, its service and route agent
                    ' are copied together. The new agent becomes the connection's route agent.
                    dictSvcCopies.TryGetValue(rowConnSrc.RouteServiceConfigId, rowSvc)
                    If rowSvc Is Nothing Then
                        rowSvc = SourceConfig2.ServiceConfigs.NewServiceConfigsRow
                        CopyDataRow(AgentConfig.ServiceConfigs, rowRoute.s, rowSvc)
                        rowSvc.DBGUID = DDLGUID
                        rowSvc.Flags = rowSvc.Flags And Not 1024
                        rowSvc.ServiceConfigId = Guid.NewGuid
                        SourceConfig2.ServiceConfigs.AddServiceConfigsRow(rowSvc)
                        dictSvcCopies(rowConnSrc.RouteServiceConfigId) = rowSvc
                        Dim rowAgent As DBAgentConfig.AgentConfigsRow = SourceConfig2.AgentConfigs.NewAgentConfigsRow
                        CopyDataRow(AgentConfig.AgentConfigs, rowRoute.a, rowAgent)
                        With rowAgent
                            .AgentConfigId = Guid.NewGuid
                            .ServiceConfigId = rowSvc.ServiceConfigId
                            .Flags = rowAgent.Flags Or 8
                        End With
                        rowConnDest.RouteAgentConfigId = rowAgent.AgentConfigId
                        SourceConfig2.AgentConfigs.AddAgentConfigsRow(rowAgent)
                    Else
                        ' The route service is already in the subset, so an existing subset agent
                        ' with the same port and encryption is reused. Example: PortNumber 0 with
                        ' EncryptionType 3 becomes DefaultTCPPort and matches only an agent with
                        ' type 3. EncryptionType 1 matches an agent on that port with type 0.
                        Dim iPortNumber As Integer = rowRoute.a.PortNumber
                        If iPortNumber = 0 Then
                            iPortNumber = m_clsValriRia.DefaultTCPPort
                        End If

                        Dim iTCPEncryption As Integer = 0
                        iTCPEncryption = rowRoute.a.EncryptionType
                        If iTCPEncryption = 0 Then
                            iTCPEncryption = ConnectionConfig.DefaultEncryptionType
                        End If
                        Dim rowExist As DBAgentConfig.AgentConfigsRow = SourceConfig2.AgentConfigs.Where(Function(a) a.PortNumber = iPortNumber AndAlso ((iTCPEncryption = 3 AndAlso a.EncryptionType = iTCPEncryption) OrElse
                                                                                                                                                          (iTCPEncryption <> 3 AndAlso a.EncryptionType = 0))).Select(Function(a) a).FirstOrDefault
                        ' When no agent matches, the route agent is copied into the already-copied
                        ' route service with a new ID and bit 8 set.
                        If rowExist Is Nothing Then
                            rowExist = SourceConfig2.AgentConfigs.NewAgentConfigsRow
                            CopyDataRow(AgentConfig.AgentConfigs, rowRoute.a, rowExist)
                            rowExist.AgentConfigId = Guid.NewGuid
                            rowExist.ServiceConfigId = rowSvc.ServiceConfigId
                            rowExist.Flags = rowExist.Flags Or 8
                            SourceConfig2.AgentConfigs.AddAgentConfigsRow(rowExist)
                        End If
                        rowConnDest.RouteAgentConfigId = rowExist.AgentConfigId
                    End If
                    ' rowSvc is always the subset copy at this point, from either branch, so the
                    ' route points inside the subset.
                    rowConnDest.RouteServiceConfigId = rowSvc.ServiceConfigId

                    ' Make sure there is a service entry to connect to Dest (only needed for Log Servers for now) so we don't get faults when trying to connect a new job
                    If rowConnSrc.RouteServiceConfigId = rowConnSrc.DestServiceConfigId Then
                        rowConnDest.DestServiceConfigId = rowConnDest.RouteServiceConfigId
                    Else
                        ' Other destinations are copied once through the dictionary, with the same
                        ' DBGUID, bit-1024 and new-ID handling as other service copies.
                        Dim rowSvcSrc2 As DBAgentConfig.ServiceConfigsRow = AgentConfig.ServiceConfigs.Where(Function(srv) srv.ServiceConfigId = rowConnSrc.DestServiceConfigId).Select(Function(srv) srv).FirstOrDefault
                        Dim rowSvc2 As DBAgentConfig.ServiceConfigsRow = Nothing
                        dictSvcCopies.TryGetValue(rowSvcSrc2.ServiceConfigId, rowSvc2)
                        If rowSvc2 Is Nothing Then
                            rowSvc2 = SourceConfig2.ServiceConfigs.NewServiceConfigsRow
                            CopyDataRow(AgentConfig.ServiceConfigs, rowSvcSrc2, rowSvc2)
                            rowSvc2.DBGUID = DDLGUID
                            rowSvc2.Flags = rowSvc2.Flags And Not 1024
                            rowSvc2.ServiceConfigId = Guid.NewGuid
                            dictSvcCopies(rowSvcSrc2.ServiceConfigId) = rowSvc2
                            SourceConfig2.ServiceConfigs.AddServiceConfigsRow(rowSvc2)
                        End If
                        rowConnDest.DestServiceConfigId = rowSvc2.ServiceConfigId
                    End If
                    ' A connection is added only if none with the same source and route service
                    ' exists yet. Example: two local connections routed through the same service
                    ' give one entry. A skipped rowConnDest is dropped without being added.
                    If SourceConfig2.AgentConnections.Where(Function(c) c.SourceServiceConfigId = rowConnDest.SourceServiceConfigId AndAlso
                                                            c.RouteServiceConfigId = rowConnDest.RouteServiceConfigId).Select(Function(c) True).FirstOrDefault = False Then
                        SourceConfig2.AgentConnections.AddAgentConnectionsRow(rowConnDest)
                    End If
                Next
                ' This commits every added row, so the subset is returned with all rows Unchanged.
                SourceConfig2.AcceptChanges()
            End If

            If cSPI.cMELRADEXLog.LogIsActive = True Then
                If cSPI.DebugMode = True OrElse ((cSPI.cMELRADEXLog.DetailLevel And 128) <> 0) Then
                    cSPI.cMELRADEXLog.InsertMsg("GetConfiguration: " & Environment.NewLine & DisplayDatasetRows(SourceConfig2, True), True, True)
                End If
            End If
            ' In the subset branch the caller's service row is always added, so an empty table can
            ' only occur on the full branch. In that case sConfigString stays Nothing.
            If SourceConfig2.ServiceConfigs.Rows.Count > 0 Then
                ' Date columns are forced to UTC before writing, which fits the UtcNow values set
                ' above.
                ForceAllUTCTimes(SourceConfig2)
                Using SW As New StringWriter
                    ' IgnoreSchema writes only the data, so the receiver needs the DBAgentConfig
                    ' schema on its side to read it back.
                    SourceConfig2.WriteXml(SW, Data.XmlWriteMode.IgnoreSchema)
                    sConfigString = SW.GetStringBuilder.ToString
                End Using
            End If
            If cSPI.cMELRADEXLog.LogIsActive = True Then
                cSPI.cMELRADEXLog.InsertMsg("Returning dataset: " & Environment.NewLine & sConfigString, True, True)
            End If

        Catch ex As Exception
            ' The error is recorded before it is rethrown.
            SPI_AssertErrAttach(ex, "", "")
            ' Rethrowing as a FaultException sends only the formatted message to the service-model
            ' client, not the original exception.
            Throw New FaultException(LandaRia.MELRADEXException.MELRADEX_ExceptionMessage(ex))
        Finally
            ' Always runs, pairing with MELRADEXEnter, including after a fault.
            cSPI.MELRADEXExit(ModuleId)
        End Try
        ' This is reached only when no exception was thrown, and it returns Nothing when no XML
        ' was written.
        Return sConfigString
    End Function


#End Region
End Class
