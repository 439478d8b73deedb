' Reads legacy sync tables (agent configurations, adapters, outbound connections, archive rules
' and their intervals) from the source database through cAdoNet and turns each row into a
' new-schema object held in member collections. SQL Server sources use a SqlClient reader and
' other sources an OleDb reader, and both share one row loop. Each routine is gated by
' m_SourceDBVersion, which also chooses which column names it reads, so one routine accepts
' several source layouts. The collections link the routines: connections need m_MigratedServers
' and m_MigratedAgentConfigs, and intervals need m_MigratedArchiveRules, so configs and rules must
' be converted before the routines that look them up. Every routine traces entry and exit, logs
' each built object when the log is active, and closes its reader before rethrowing any error.
Imports System.Data.Common
Imports System.Timers
Imports System.Windows

Imports SPIDBLib.ADODB
Imports SPILicenseLib
Imports LandaRia.MELRADEXBase
Imports SPIStdBaseWLib.SPIBaseW
Imports ElvaVo.MELRADEXEnums
Imports ElvaVo.SPIEnumsBW
Imports GalbeTec
Imports SyncCommonLib.Copy
Imports SyncCommonLib.SyncEnums
Imports SyncDBLib.SyncDatabase
Imports SyncSQLDBLib
Imports System.Data.SqlClient

Partial Public Class MainWindow
    Inherits Window
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "Member Variables"
    ''' <summary>
    ''' Version number of the source database. Each routine compares it with thresholds (41, 50, 70,
    ''' 73, 74, 80) to decide whether to run at all and which column names exist in the rows it
    ''' reads.
    ''' </summary>
    Private m_SourceDBVersion As Integer

#End Region

#Region "Convert Base Tables"
    ''' <summary>
    ''' Builds one AgentConfig per source row and stores it in m_MigratedAgentConfigs under the
    ''' source id string, so that ConvertAgentConnections can find it. For sources older than 80 it
    ''' also derives data the old rows held inside the config. When the row has a non-default
    ''' timeout or bandwidth limit, it builds an AgentConnection from them. When the row lacks flag
    ''' bit 64, it adds an extra AgentConfig that carries that bit.
    ''' </summary>
    Private Sub ConvertAgentConfigs()
        'Copy and Convert the Options table entries in SyncData to SyncDB.
        Dim lPos As Integer
        Dim ndxAgentConfigId As Integer
        Dim ndxAgentId As Integer
        Dim ndxAccessName As Integer
        Dim ndxPortNumber As Integer
        Dim ndxBindingType As Integer
        Dim ndxEncryptionType As Integer
        Dim ndxFlags As Integer
        Dim ndxAlterDate As Integer
        Dim ndxAlterUser As Integer
        Dim ndxTimeoutSeconds As Integer
        Dim ndxLimitBytesPerMS As Integer
        Dim ndxLimitPercentOfNet As Integer
        Dim cmd As SqlClient.SqlCommand
        ' Starts as Nothing so that the Finally block can tell whether a reader was ever opened.
        Dim oSqlReader As DbDataReader = Nothing

        Try
            lPos = cSPI.MELRADEXEnter("MainWindow.ConvertAgentConfigs", LandaRia.MELRADEXBase.EnterExitTraceLevels.[Public])

            ' Sources below 70 are not read here, so nothing is converted and the maps stay empty
            ' for ConvertAgentConnections.
            If (m_SourceDBVersion < 70) Then Exit Sub
            BusyTaskMessage = "Converting AgentConfigs..."
            Copy_ResetCounter()

            cAdoNet.OpenDatabase("", False, True)

            Dim m_ConnectionList = New List(Of AgentConnection)()

            Dim sqlQuery = "SELECT * from AgentConfigs"

            ' The command type depends on the provider, but both readers are used as DbDataReader,
            ' so the ordinal and row code below is shared. The 300-second command timeout allows a
            ' slow full-table read.
            If cAdoNet.IsSqlServer Then
                cmd = New SqlClient.SqlCommand(sqlQuery, cAdoNet.SQLDBConnection)
                cmd.CommandTimeout = 300
                oSqlReader = cmd.ExecuteReader()
            Else
                Dim oleDbCmd = New OleDb.OleDbCommand(sqlQuery, cAdoNet.OleDBConnection)
                oleDbCmd.CommandTimeout = 300
                oSqlReader = oleDbCmd.ExecuteReader()
            End If

            ' Ordinals are resolved once before the loop. GetOrdinal throws for a column the
            ' reader does not have, so each version-dependent lookup is guarded. From 80 the name
            ' is read as ListenAccessName and the timeout and limit columns are not read. Below 80
            ' the name is read as AccessName, TimeoutSeconds is read from 74, and the two limit
            ' columns are read from 73.
            With oSqlReader
                ndxAgentConfigId = .GetOrdinal("AgentConfigId")
                ndxAgentId = .GetOrdinal("AgentId")
                ndxPortNumber = .GetOrdinal("PortNumber")
                ndxBindingType = .GetOrdinal("BindingType")
                ndxEncryptionType = .GetOrdinal("EncryptionType")
                ndxFlags = .GetOrdinal("Flags")
                ndxAlterDate = .GetOrdinal("AlterDate")
                ndxAlterUser = .GetOrdinal("AlterUser")
                If m_SourceDBVersion >= 80 Then
                    ndxAccessName = .GetOrdinal("ListenAccessName")
                Else
                    If m_SourceDBVersion >= 74 Then ndxTimeoutSeconds = .GetOrdinal("TimeoutSeconds")
                    If (m_SourceDBVersion >= 73) Then
                        ndxLimitBytesPerMS = .GetOrdinal("LimitBytesPerMS")
                        ndxLimitPercentOfNet = .GetOrdinal("LimitPercentOfNet")
                    End If
                    ndxAccessName = .GetOrdinal("AccessName")
                End If

                Do While oSqlReader.Read()
                    Copy_TestCancel(100)
                    Dim pAgentConfig As New AgentConfig
                    ' The source id is read as text and parsed into a Guid. Text that is not a
                    ' valid Guid makes the Guid constructor throw, which ends the whole conversion
                    ' through the Catch block. The raw string, not the parsed Guid, becomes the
                    ' dictionary key.
                    Dim key = .GetString(ndxAgentConfigId)
                    With pAgentConfig
                        .AgentConfigId = New Guid(key)
                        .AgentId = oSqlReader.GetInt32(ndxAgentId)
                        .PortNumber = oSqlReader.GetInt32(ndxPortNumber)
                        ' For pre-80 sources a stored port of 9033 is written as 0 in the
                        ' converted config. Every other port passes through unchanged.
                        If m_SourceDBVersion < 80 AndAlso .PortNumber = 9033 Then .PortNumber = 0
                        .BindingType = oSqlReader.GetInt32(ndxBindingType)
                        .EncryptionType = oSqlReader.GetInt32(ndxEncryptionType)
                        .Flags = oSqlReader.GetInt32(ndxFlags)
                        'Older configs don't have encryption type.
                        If m_SourceDBVersion < 80 AndAlso .EncryptionType = ValriRiaLib.ConnectionConfig.DefaultConfigEncryptionType Then
                            .Flags = .Flags Or 64
                        End If

                        .ListenAccessName = oSqlReader.GetString(ndxAccessName)
                        .AlterDate = oSqlReader.GetDateTime(ndxAlterDate)
                        .AlterUser = oSqlReader.GetString(ndxAlterUser)
                    End With
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(pAgentConfig.ToString(), True, True)
                    ' Stored under the untouched source string because the AgentConfigId column of
                    ' the source connections table is later matched against this same text.
                    m_MigratedAgentConfigs.Add(key, pAgentConfig)

                    'Copy any information pertinent to the default agent into an agent connection, and switch if over to the legacy encryption mode.
                    If m_SourceDBVersion < 80 Then
                        ' The defaults mean there is nothing to carry over: timeout 0, byte limit
                        ' 0 and percent 1. A stored percent of 0 is also turned into 1, so a
                        ' version-73 row with both limits at 0 produces no connection.
                        Dim defTimeoutSeconds = 0
                        If m_SourceDBVersion >= 74 Then defTimeoutSeconds = .GetInt32(ndxTimeoutSeconds)

                        Dim defLimitBytesPerMS As Double = 0
                        Dim defLimitPercentOfNet As Double = 1
                        If m_SourceDBVersion >= 73 Then
                            defLimitBytesPerMS = .GetDouble(ndxLimitBytesPerMS)
                            defLimitPercentOfNet = .GetDouble(ndxLimitPercentOfNet)
                            If defLimitPercentOfNet = 0 Then defLimitPercentOfNet = 1
                        End If
                        ' For example, a version-74 row with TimeoutSeconds 30, LimitBytesPerMS 0
                        ' and LimitPercentOfNet 0.5 passes this test. It yields a connection with
                        ' source agent 0, and with destination and routing agent both set to the
                        ' config's own AgentId. It gets priority 100 and a fresh ConnectionId, and
                        ' it reuses the config's name and audit values.
                        If defTimeoutSeconds <> 0 OrElse defLimitBytesPerMS <> 0 OrElse defLimitPercentOfNet <> 1 Then
                            'Non-default settings were set. Save those settings as a connection config
                            Dim pConnection As New AgentConnection
                            With pConnection
                                .AccessName = pAgentConfig.ListenAccessName
                                .AgentConfigId = pAgentConfig.AgentConfigId
                                .AlterDate = pAgentConfig.AlterDate
                                .AlterUser = pAgentConfig.AlterUser
                                .BestBytesPerMS = 0
                                .Compression = Byte.MinValue
                                .ConnectionId = Guid.NewGuid
                                .DestAgentId = pAgentConfig.AgentId
                                .Flags = 0
                                .Latency = 0
                                ' The limits are narrowed to Single and the timeout to Short. A
                                ' timeout outside the Short range makes CShort raise an
                                ' OverflowException, which aborts the conversion.
                                .LimitBytesPerMS = CSng(defLimitBytesPerMS)
                                .LimitPercentOfNet = CSng(defLimitPercentOfNet)
                                .PerformanceTestDate = DBDateZero
                                .Priority = 100
                                .RoutingAgentId = pAgentConfig.AgentId
                                .SendIPAddress = ""
                                .SourceAgentId = 0
                                .TimeoutSeconds = CShort(defTimeoutSeconds)
                            End With
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(pConnection.ToString(), True, True)
                            m_MigratedAgentConnections.Add(pConnection)
                        End If

                        'Add a legacy config for the port.
                        If (pAgentConfig.Flags And 64) = 0 Then
                            Dim pLegacyConfig As New AgentConfig
                            pLegacyConfig.AgentConfigId = Guid.NewGuid
                            pLegacyConfig.AgentId = pAgentConfig.AgentId
                            pLegacyConfig.AlterDate = DateTime.UtcNow
                            pLegacyConfig.AlterUser = "Upgrade"
                            pLegacyConfig.BindingType = 2
                            pLegacyConfig.EncryptionType = ValriRiaLib.ConnectionConfig.DefaultConfigEncryptionType
                            pLegacyConfig.Flags = pAgentConfig.Flags Or 64
                            pLegacyConfig.ListenAccessName = pAgentConfig.ListenAccessName
                            pLegacyConfig.PortNumber = pAgentConfig.PortNumber
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(pLegacyConfig.ToString(), True, True)
                            ' Generated configs go into m_GeneratedConfigs rather than
                            ' m_MigratedAgentConfigs, so they can never be found by source id when
                            ' connections are converted.
                            m_GeneratedConfigs.Add(pLegacyConfig)
                        End If
                    End If
                Loop
            End With
            ' Closing here and setting the variable to Nothing stops the Finally block from
            ' closing the reader a second time. When an exception leaves the loop early, the
            ' Finally block still closes it.
            If oSqlReader IsNot Nothing Then
                oSqlReader.Close()
                oSqlReader = Nothing
            End If
            SetStatusMessage(String.Format("Converted {0:n0} Agent Configurations.", m_RecCount))

        Catch ex As Exception
            ' The error is attached through SPI_AssertErrAttach and then rethrown unchanged, so
            ' the caller decides whether the overall conversion stops.
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            If oSqlReader IsNot Nothing Then
                oSqlReader.Close()
                oSqlReader = Nothing
            End If
            ' MELRADEXExit receives the position returned by MELRADEXEnter, which pairs the trace
            ' entry and exit. Because it sits in Finally, it also runs after Exit Sub or an
            ' exception.
            cSPI.MELRADEXExit(lPos)
        End Try
    End Sub

    ''' <summary>
    ''' Copies AgentAdapters rows into AgentAdapter objects collected in m_ConvertedAgentAdapters.
    ''' Only sources at version 80 or later are read. Each adapter gets a new Guid instead of its
    ''' source id, while AgentId keeps linking it to its agent number.
    ''' </summary>
    Private Sub ConvertAgentAdapters()
        Dim lPos As Integer
        Dim ndxAgentAdapterId As Integer
        Dim ndxAgentId As Integer
        Dim ndxAdapterName As Integer
        Dim ndxAdapterId As Integer
        Dim ndxNetworkInterfaceType As Integer
        Dim ndxFlags As Integer
        Dim ndxAlterDate As Integer
        Dim ndxAlterUser As Integer
        Dim cmd As SqlClient.SqlCommand
        Dim oSqlReader As DbDataReader = Nothing

        Try
            lPos = cSPI.MELRADEXEnter("MainWindow.ConvertAgentAdapters", LandaRia.MELRADEXBase.EnterExitTraceLevels.[Public])
            If m_SourceDBVersion < 80 Then Exit Sub
            BusyTaskMessage = "Converting AgentAdapters..."
            Copy_ResetCounter()
            cAdoNet.OpenDatabase("", False, True)

            'Connect to the old DB.
            Dim sqlQuery = "SELECT * from AgentAdapters"

            If cAdoNet.IsSqlServer Then
                cmd = New SqlClient.SqlCommand(sqlQuery, cAdoNet.SQLDBConnection)
                cmd.CommandTimeout = 300
                oSqlReader = cmd.ExecuteReader()
            Else
                Dim oleDbCmd = New OleDb.OleDbCommand(sqlQuery, cAdoNet.OleDBConnection)
                oleDbCmd.CommandTimeout = 300
                oSqlReader = oleDbCmd.ExecuteReader()
            End If

            ' Every column is looked up without a version check, because this routine returns
            ' early for any source below 80.
            With oSqlReader
                ndxAgentAdapterId = .GetOrdinal("AgentAdapterId")
                ndxAgentId = .GetOrdinal("AgentId")
                ndxAdapterName = .GetOrdinal("AdapterName")
                ndxAdapterId = .GetOrdinal("AdapterId")
                ndxNetworkInterfaceType = .GetOrdinal("NetworkInterfaceType")
                ndxFlags = .GetOrdinal("Flags")
                ndxAlterDate = .GetOrdinal("AlterDate")
                ndxAlterUser = .GetOrdinal("AlterUser")

                Do While oSqlReader.Read()
                    Copy_TestCancel(100)
                    Dim pRecord As New AgentAdapter
                    With pRecord
                        .AgentAdapterId = Guid.NewGuid
                        .AgentId = oSqlReader.GetInt32(ndxAgentId)
                        .AdapterName = oSqlReader.GetString(ndxAdapterName)
                        .AdapterId = oSqlReader.GetString(ndxAdapterId)
                        .NetworkInterfaceType = oSqlReader.GetInt32(ndxNetworkInterfaceType)
                        .Flags = oSqlReader.GetInt32(ndxFlags)
                        .AlterDate = oSqlReader.GetDateTime(ndxAlterDate)
                        .AlterUser = oSqlReader.GetString(ndxAlterUser)
                    End With
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(pRecord.ToString(), True, True)
                    m_ConvertedAgentAdapters.Add(pRecord)
                Loop
            End With
            If oSqlReader IsNot Nothing Then
                oSqlReader.Close()
                oSqlReader = Nothing
            End If
            SetStatusMessage(String.Format("Converted {0:n0} Agent Adapters.", m_RecCount))

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            If oSqlReader IsNot Nothing Then
                oSqlReader.Close()
                oSqlReader = Nothing
            End If
            cSPI.MELRADEXExit(lPos)
        End Try
    End Sub

    ''' <summary>
    ''' Converts AgentConnections rows from sources at version 80 or later. A row is kept only when
    ''' its source agent, destination agent, routing agent (when not 0) and AgentConfigId are all
    ''' found in maps built earlier. The first missing reference is logged and the row is skipped,
    ''' so m_MigratedServers and m_MigratedAgentConfigs must be filled before this runs.
    ''' </summary>
    Private Sub ConvertAgentConnections()
        Dim lPos As Integer
        Dim ndxConnectionId As Integer
        Dim ndxSourceAgentId As Integer
        Dim ndxDestAgentId As Integer
        Dim ndxRoutingAgentId As Integer
        Dim ndxAgentConfigId As Integer
        Dim ndxAccessName As Integer
        Dim ndxPriority As Integer
        Dim ndxCompression As Integer
        Dim ndxPerformanceTestDate As Integer
        Dim ndxLatency As Integer
        Dim ndxBestBytesPerMS As Integer
        Dim ndxLimitPercentOfNet As Integer
        Dim ndxLimitBytesPerMS As Integer
        Dim ndxTimeoutSeconds As Integer
        Dim ndxSendIPAddress As Integer
        Dim ndxFlags As Integer
        Dim ndxAlterDate As Integer
        Dim ndxAlterUser As Integer
        Dim cmd As SqlClient.SqlCommand
        Dim oSqlReader As DbDataReader = Nothing

        Try
            lPos = cSPI.MELRADEXEnter("MainWindow.ConvertAgentConnections", LandaRia.MELRADEXBase.EnterExitTraceLevels.[Public])
            If m_SourceDBVersion < 80 Then Exit Sub
            BusyTaskMessage = "Converting AgentConnections..."
            Copy_ResetCounter()
            cAdoNet.OpenDatabase("", False, True)

            'Connect to the old DB.
            Dim sqlQuery = "SELECT * from AgentConnections"

            If cAdoNet.IsSqlServer Then
                cmd = New SqlClient.SqlCommand(sqlQuery, cAdoNet.SQLDBConnection)
                cmd.CommandTimeout = 300
                oSqlReader = cmd.ExecuteReader()
            Else
                Dim oleDbCmd = New OleDb.OleDbCommand(sqlQuery, cAdoNet.OleDBConnection)
                oleDbCmd.CommandTimeout = 300
                oSqlReader = oleDbCmd.ExecuteReader()
            End If

            With oSqlReader
                ndxConnectionId = .GetOrdinal("ConnectionId")
                ndxSourceAgentId = .GetOrdinal("SourceAgentId")
                ndxDestAgentId = .GetOrdinal("DestAgentId")
                ndxRoutingAgentId = .GetOrdinal("RoutingAgentId")
                ndxAgentConfigId = .GetOrdinal("AgentConfigId")
                ndxAccessName = .GetOrdinal("AccessName")
                ndxPriority = .GetOrdinal("Priority")
                ndxCompression = .GetOrdinal("Compression")
                ndxPerformanceTestDate = .GetOrdinal("PerformanceTestDate")
                ndxLatency = .GetOrdinal("Latency")
                ndxBestBytesPerMS = .GetOrdinal("BestBytesPerMS")
                ndxLimitPercentOfNet = .GetOrdinal("LimitPercentOfNet")
                ndxLimitBytesPerMS = .GetOrdinal("LimitBytesPerMS")
                ndxTimeoutSeconds = .GetOrdinal("TimeoutSeconds")
                ndxSendIPAddress = .GetOrdinal("SendIPAddress")
                ndxFlags = .GetOrdinal("Flags")
                ndxAlterDate = .GetOrdinal("AlterDate")
                ndxAlterUser = .GetOrdinal("AlterUser")

                Do While oSqlReader.Read()
                    Copy_TestCancel(100)
                    ' Source and destination ids are looked up as integers in m_MigratedServers,
                    ' and the checks run in that order. For a row whose source agent 12 is
                    ' missing, only the source message naming AgentId=12 is logged before the
                    ' skip.
                    Dim srcAgentId As Integer = .GetInt32(ndxSourceAgentId)
                    Dim pSrcServer As Server = Nothing
                    If Not m_MigratedServers.TryGetValue(srcAgentId, pSrcServer) Then
                        Dim msg = String.Format("Could not find Source Agent for AgentId={0}. Connection skipped.", srcAgentId)
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(msg, True, True)
                        Continue Do
                    End If
                    Dim desAgentId As Integer = .GetInt32(ndxDestAgentId)
                    Dim pDestServer As Server = Nothing
                    If Not m_MigratedServers.TryGetValue(desAgentId, pDestServer) Then
                        Dim msg = String.Format("Could not find Destination Agent for AgentId={0}. Connection skipped.", desAgentId)
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(msg, True, True)
                        Continue Do
                    End If
                    ' A routing agent of 0 means there is no routing agent, and the lookup is
                    ' bypassed. Any other value must exist in m_MigratedServers or the row is
                    ' skipped.
                    Dim routeAgentId = .GetInt32(ndxRoutingAgentId)
                    If routeAgentId <> 0 Then
                        Dim pRouteServer As Server = Nothing
                        If Not m_MigratedServers.TryGetValue(routeAgentId, pRouteServer) Then
                            Dim msg = String.Format("Could not find Routing Agent for AgentId={0}. Connection skipped.", routeAgentId)
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(msg, True, True)
                            Continue Do
                        End If
                        Dim routeServerId = pRouteServer.ServerId
                    End If
                    ' The config id is matched as raw text, so it must be identical to the key
                    ' string ConvertAgentConfigs stored for that config.
                    Dim agentConfigId = .GetString(ndxAgentConfigId)
                    Dim pAgentconfig As AgentConfig = Nothing
                    If Not m_MigratedAgentConfigs.TryGetValue(agentConfigId, pAgentconfig) Then
                        Dim msg = String.Format("Could not find AgentConfig for AgentConfigId={0}. Connection skipped.", agentConfigId)
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(msg, True, True)
                        Continue Do
                    End If
                    ' Unlike configs and adapters, connections keep their source ConnectionId and
                    ' AgentConfigId, and every column is copied as stored. The typed getters
                    ' expect Byte for Priority and Compression, Single for Latency and the rates,
                    ' and Int16 for TimeoutSeconds. A column of another type makes them throw.
                    Dim pAgentConnection As New AgentConnection
                    With pAgentConnection
                        .ConnectionId = New Guid(oSqlReader.GetString(ndxConnectionId))
                        .SourceAgentId = oSqlReader.GetInt32(ndxSourceAgentId)
                        .DestAgentId = oSqlReader.GetInt32(ndxDestAgentId)
                        .RoutingAgentId = oSqlReader.GetInt32(ndxRoutingAgentId)
                        .AgentConfigId = New Guid(oSqlReader.GetString(ndxAgentConfigId))
                        .AccessName = oSqlReader.GetString(ndxAccessName)
                        .Priority = oSqlReader.GetByte(ndxPriority)
                        .Compression = oSqlReader.GetByte(ndxCompression)
                        .PerformanceTestDate = oSqlReader.GetDateTime(ndxPerformanceTestDate)
                        .Latency = oSqlReader.GetFloat(ndxLatency)
                        .BestBytesPerMS = oSqlReader.GetFloat(ndxBestBytesPerMS)
                        .LimitPercentOfNet = oSqlReader.GetFloat(ndxLimitPercentOfNet)
                        .LimitBytesPerMS = oSqlReader.GetFloat(ndxLimitBytesPerMS)
                        .TimeoutSeconds = oSqlReader.GetInt16(ndxTimeoutSeconds)
                        .SendIPAddress = oSqlReader.GetString(ndxSendIPAddress)
                        .Flags = oSqlReader.GetInt32(ndxFlags)
                        .AlterDate = oSqlReader.GetDateTime(ndxAlterDate)
                        .AlterUser = oSqlReader.GetString(ndxAlterUser)
                    End With
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(pAgentConnection.ToString(), True, True)
                    ' This is the same list the pre-80 path of ConvertAgentConfigs fills. That
                    ' path runs only below 80 and this routine only from 80, so a given source
                    ' feeds the list from one of them.
                    m_MigratedAgentConnections.Add(pAgentConnection)
                Loop
            End With
            If oSqlReader IsNot Nothing Then
                oSqlReader.Close()
                oSqlReader = Nothing
            End If
            SetStatusMessage(String.Format("Converted {0:n0} Agent Outbound Connections.", m_RecCount))

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            If oSqlReader IsNot Nothing Then
                oSqlReader.Close()
                oSqlReader = Nothing
            End If
            cSPI.MELRADEXExit(lPos)
        End Try
    End Sub

#End Region

#Region "Convert Archive Rules"

    ''' <summary>
    ''' Rebuilds archive rules, giving each a new Guid and storing it in m_MigratedArchiveRules
    ''' under its old integer id for ConvertArchiveRuleIntervals. Below 70, several rows can share
    ''' an ArchiveRuleId, and each row also becomes an ArchiveRuleInterval of its rule. From 70,
    ''' each distinct id yields one rule, and intervals come from ConvertArchiveRuleIntervals. When
    ''' the first rule is built, the target's existing rules and intervals are deleted once.
    ''' </summary>
    Private Sub ConvertArchiveRules()
        Dim lPos As Integer
        Dim ndxArchiveRuleId As Integer
        Dim ndxArchiveRuleName As Integer
        Dim ndxArchiveRetention As Integer
        Dim ndxRecentVersions As Integer
        Dim ndxIntervalEnd As Integer
        Dim ndxMaxVersions As Integer
        Dim ndxFlags As Integer
        Dim ndxAlterUser As Integer
        Dim ndxAlterDate As Integer
        Dim ndxLastAlter As Integer
        Dim cmd As SqlClient.SqlCommand
        Dim oSqlReader As DbDataReader = Nothing

        Try
            lPos = cSPI.MELRADEXEnter("MainWindow.ConvertArchiveRules", LandaRia.MELRADEXBase.EnterExitTraceLevels.[Public])
            ' The number of seconds in one day, used for the 90-day default retention: 90 * 86400
            ' = 7,776,000 seconds.
            Dim intDay = 86400I
            BusyTaskMessage = "Converting ArchiveRules..."
            Copy_ResetCounter()
            cAdoNet.OpenDatabase("", False, True)

            'Connect to the old DB.
            Dim sqlQuery = "SELECT * from ArchiveRules Order by ArchiveRuleId"

            ' The query orders rows by ArchiveRuleId because the grouping below compares each row
            ' only with the previous one, so rows of one rule must be adjacent.
            If cAdoNet.IsSqlServer Then
                cmd = New SqlClient.SqlCommand(sqlQuery, cAdoNet.SQLDBConnection)
                oSqlReader = cmd.ExecuteReader()
            Else
                Dim oleDbCmd = New OleDb.OleDbCommand(sqlQuery, cAdoNet.OleDBConnection)
                oSqlReader = oleDbCmd.ExecuteReader()
            End If

            With oSqlReader
                ndxArchiveRuleId = .GetOrdinal("ArchiveRuleId")
                ndxArchiveRuleName = .GetOrdinal("ArchiveRuleName")
                ndxFlags = .GetOrdinal("Flags")
                ' Below 70, the per-interval IntervalEnd and MaxVersions are read, and the recent
                ' count comes from MaxDailyVersions; from 70 it comes from RecentVersions. From
                ' 50, ArchiveRetention is read, with audit columns AlterDate/AlterUser from 80 and
                ' LastAlterDate/LastAlterUser before that. Below 50 only LastAlterUser is looked
                ' up, plus LastAlter from 41.
                If m_SourceDBVersion < 70 Then
                    ndxIntervalEnd = .GetOrdinal("IntervalEnd")
                    ndxMaxVersions = .GetOrdinal("MaxVersions")
                    ndxRecentVersions = .GetOrdinal("MaxDailyVersions")
                Else
                    ndxRecentVersions = .GetOrdinal("RecentVersions")
                End If
                If m_SourceDBVersion >= 50 Then
                    ndxArchiveRetention = .GetOrdinal("ArchiveRetention")
                    If m_SourceDBVersion >= 80 Then
                        ndxAlterDate = .GetOrdinal("AlterDate")
                        ndxAlterUser = .GetOrdinal("AlterUser")
                    Else
                        ndxAlterDate = .GetOrdinal("LastAlterDate")
                        ndxAlterUser = .GetOrdinal("LastAlterUser")
                    End If
                Else
                    ndxAlterUser = .GetOrdinal("LastAlterUser")
                    If m_SourceDBVersion >= 41 Then
                        ndxLastAlter = .GetOrdinal("LastAlter")
                    End If
                End If

                Dim pArchiveRule As ArchiveRule = Nothing
                Dim newDailyNeeded As Integer = 0
                ' This flag makes the deletion run only once, when the first rule is built. With
                ' an empty source table no rule is built, so the target's existing rules and
                ' intervals are left untouched.
                Dim bDatabasePrepared As Boolean = False
                ' The first row always starts a rule. Later, a row starts a new rule only when its ArchiveRuleId
                ' differs from the previous row's. Later rows with the same id add intervals to
                ' that rule and never create a second one.
                Dim LastArchiveRuleId = 0
                Do While oSqlReader.Read()
                    Copy_TestCancel(100)
                    Dim archiveRuleId = .GetInt32(ndxArchiveRuleId)
                    ' For example, rows with ids 5, 5, 7 give two rules, one for 5 and one for 7.
                    ' A pre-70 source also gives three intervals, two of them attached to rule 5.
                    If pArchiveRule Is Nothing OrElse archiveRuleId <> LastArchiveRuleId Then
                        LastArchiveRuleId = archiveRuleId
                        'First write a rule - copying the oldest information.
                        pArchiveRule = New ArchiveRule
                        pArchiveRule.ArchiveRuleId = Guid.NewGuid
                        pArchiveRule.ArchiveRuleName = .GetString(ndxArchiveRuleName)
                        pArchiveRule.Flags = .GetInt32(ndxFlags)
                        pArchiveRule.RecentVersions = oSqlReader.GetInt32(ndxRecentVersions)
                        ' From version 50, retention and audit values are copied. Below 50 the
                        ' audit fields become the current UTC time and "Upgrade", and the
                        ' retention is derived.
                        If m_SourceDBVersion >= 50 Then
                            pArchiveRule.ArchiveRetention = .GetDouble(ndxArchiveRetention)
                            pArchiveRule.AlterDate = .GetDateTime(ndxAlterDate)
                            pArchiveRule.AlterUser = .GetString(ndxAlterUser)
                        Else
                            pArchiveRule.AlterDate = DateTime.UtcNow
                            pArchiveRule.AlterUser = "Upgrade"
                            'From a Baseline run of SyncData converting 45 to a levels 70.
                            ' Thu 1/25/2018 14:32:42.847        1.165 CRT(C), ArchiveRule.UpgradeFrom41To42 complete. ArchiveRetention=1564067638.28896 (90 days calculated)
                            ' LastAlter = </LastAlter ArchiveRetention ="457765905.155276">
                            If m_SourceDBVersion >= 41 AndAlso Not .IsDBNull(ndxLastAlter) AndAlso .GetDateTime(ndxLastAlter) > DBDateZero AndAlso .GetDateTime(ndxLastAlter) < #1/1/2003# Then
                                ' For versions 41 to 49, a non-null LastAlter strictly between
                                ' DBDateZero and the cutoff literal is treated as a duration. Its
                                ' distance from DBDateZero in seconds becomes the retention.
                                pArchiveRule.ArchiveRetention = .GetDateTime(ndxLastAlter).Subtract(DBDateZero).TotalSeconds
                            Else
                                ' This default applies below 41, and when LastAlter is null,
                                ' equals DBDateZero or is not before the cutoff.
                                pArchiveRule.ArchiveRetention = 90 * intDay
                            End If
                        End If
                        ' Pre-70 rows hold per-interval flags, so the rule's own flags are zeroed.
                        ' The row's flags are given to its interval below instead.
                        If m_SourceDBVersion < 70 Then pArchiveRule.Flags = 0
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(pArchiveRule.ToString(), True, True)
                        ' Keyed by the old integer id, which ConvertArchiveRuleIntervals uses to
                        ' resolve the new rule Guid.
                        m_MigratedArchiveRules.Add(archiveRuleId, pArchiveRule)
                        newDailyNeeded += 1
                        If Not bDatabasePrepared Then
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Deleting default archive intervals and rules from database creation. ", True, True)
                            ' The delete runs in its own context at ReadCommitted. It removes all
                            ' intervals and every rule except the one excluded by the WHERE
                            ' clause, so defaults present in the target database do not remain
                            ' next to the converted rules.
                            Using sdb = g_cSyncDB.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                                g_cSyncDB.ExecuteSqlCommand(sdb, "DELETE FROM ArchiveRuleIntervals")
                                g_cSyncDB.ExecuteSqlCommand(sdb, "DELETE FROM ArchiveRules WHERE ArchiveRuleId != '00000000-0000-0000-0000-000000000000'")
                                bDatabasePrepared = True
                            End Using
                        End If
                    End If

                    ' For pre-70 sources every row, including the one that started the rule,
                    ' becomes an interval linked to the rule through its new Guid.
                    If m_SourceDBVersion < 70 Then
                        Dim pArchiveRuleInterval = New ArchiveRuleInterval
                        pArchiveRuleInterval.ArchiveRuleId = pArchiveRule.ArchiveRuleId
                        pArchiveRuleInterval.ArchiveRuleIntervalId = Guid.NewGuid
                        pArchiveRuleInterval.Flags = oSqlReader.GetInt32(ndxFlags)
                        pArchiveRuleInterval.IntervalEnd = 0
                        pArchiveRuleInterval.AlterDate = DateTime.UtcNow
                        pArchiveRuleInterval.AlterUser = UserAndMachineNames
                        pArchiveRuleInterval.MaxVersions = oSqlReader.GetInt32(ndxMaxVersions)
                        pArchiveRule.Flags = 0
                        If m_SourceDBVersion >= 50 Then
                            ' For versions 50 to 69, IntervalEnd is already a number and is
                            ' copied. Below 50 it is a DateTime that MELRADEX_DBDuration converts,
                            ' and the result is capped at the seconds between DBDateZero and
                            ' DBDateSafeMax.
                            pArchiveRuleInterval.IntervalEnd = .GetDouble(ndxIntervalEnd)
                        Else
                            pArchiveRuleInterval.IntervalEnd = cSPI.MELRADEX_DBDuration(.GetDateTime(ndxIntervalEnd))
                            If pArchiveRuleInterval.IntervalEnd > DBDateSafeMax.Subtract(DBDateZero).TotalSeconds Then pArchiveRuleInterval.IntervalEnd = DBDateSafeMax.Subtract(DBDateZero).TotalSeconds
                        End If
                        pArchiveRuleInterval.AlterDate = DateTime.UtcNow
                        pArchiveRuleInterval.AlterUser = "Upgrade"
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(pArchiveRuleInterval.ToString(), True, True)
                        m_MigratedArchiveRuleIntervals.Add(pArchiveRuleInterval)
                        newDailyNeeded += 1
                    End If
                Loop
            End With
            If oSqlReader IsNot Nothing Then
                oSqlReader.Close()
                oSqlReader = Nothing
            End If
            SetStatusMessage(String.Format("Converted {0:n0} Archive Rules.", m_RecCount))

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            If oSqlReader IsNot Nothing Then
                oSqlReader.Close()
                oSqlReader = Nothing
            End If
            cSPI.MELRADEXExit(lPos)
        End Try
    End Sub

    ''' <summary>
    ''' Reads ArchiveRuleIntervals from sources at version 70 or later and attaches each one to the
    ''' rule that ConvertArchiveRules created for its old integer ArchiveRuleId, so that routine
    ''' must run first. Below 70 this routine exits and the intervals derived from the rule rows
    ''' stay in place.
    ''' </summary>
    Private Sub ConvertArchiveRuleIntervals()
        Dim lPos As Integer
        Dim ndxArchiveRuleIntervalId As Integer
        Dim ndxArchiveRuleId As Integer
        Dim ndxIntervalEnd As Integer
        Dim ndxMaxVersions As Integer
        Dim ndxFlags As Integer
        Dim ndxAlterUser As Integer
        Dim ndxAlterDate As Integer
        Dim cmd As SqlClient.SqlCommand
        Dim oSqlReader As DbDataReader = Nothing

        Try
            lPos = cSPI.MELRADEXEnter("MainWindow.ConvertArchiveRuleIntervals", LandaRia.MELRADEXBase.EnterExitTraceLevels.[Public])
            'This is converted from the ArchiveRules if the archive rules are from a old version installation.
            If m_SourceDBVersion < 70 Then Exit Sub
            ' The list is emptied before it is filled, so on this path it ends up holding exactly
            ' the intervals read here.
            m_MigratedArchiveRuleIntervals.Clear()
            BusyTaskMessage = "Converting ArchiveRuleIntervals..."
            Copy_ResetCounter()
            cAdoNet.OpenDatabase("", False, True)

            'Connect to the old DB.
            Dim sqlQuery = "SELECT * from ArchiveRuleIntervals Order by ArchiveRuleId"

            If cAdoNet.IsSqlServer Then
                cmd = New SqlClient.SqlCommand(sqlQuery, cAdoNet.SQLDBConnection)
                oSqlReader = cmd.ExecuteReader()
            Else
                Dim oleDbCmd = New OleDb.OleDbCommand(sqlQuery, cAdoNet.OleDBConnection)
                oSqlReader = oleDbCmd.ExecuteReader()
            End If

            With oSqlReader
                ndxArchiveRuleIntervalId = .GetOrdinal("ArchiveRuleIntervalId")
                ndxArchiveRuleId = .GetOrdinal("ArchiveRuleId")
                ndxIntervalEnd = .GetOrdinal("IntervalEnd")
                ndxMaxVersions = .GetOrdinal("MaxVersions")
                ndxFlags = .GetOrdinal("Flags")
                If m_SourceDBVersion >= 80 Then
                    ndxAlterDate = .GetOrdinal("AlterDate")
                    ndxAlterUser = .GetOrdinal("AlterUser")
                Else
                    ndxAlterDate = .GetOrdinal("LastAlterDate")
                    ndxAlterUser = .GetOrdinal("LastAlterUser")
                End If

                Do While oSqlReader.Read()
                    Copy_TestCancel(100)
                    ' Interval ids are kept from the source, parsed from text, while the rule
                    ' reference is replaced by the new rule Guid found through the old integer id.
                    Dim archiveRuleIntervalId = .GetString(ndxArchiveRuleIntervalId)
                    Dim archiveRuleId = .GetInt32(ndxArchiveRuleId)
                    Dim pArchiveRule As ArchiveRule = Nothing
                    ' An interval whose rule was not converted, such as one with ArchiveRuleId=9
                    ' when no rule 9 exists, is logged, reported through SetStatusMessage and
                    ' skipped.
                    If Not m_MigratedArchiveRules.TryGetValue(archiveRuleId, pArchiveRule) Then
                        Dim msg = String.Format("Could not find Archive Rule for ArchiveRuleId={0}. Archive Rule Interval skipped. ", archiveRuleId)
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(msg, True, True)
                        SetStatusMessage(msg)
                        Continue Do
                    End If
                    Dim pArchiveRuleIntervals As New ArchiveRuleInterval
                    With pArchiveRuleIntervals
                        .ArchiveRuleIntervalId = New Guid(archiveRuleIntervalId)
                        .ArchiveRuleId = pArchiveRule.ArchiveRuleId
                        ' IntervalEnd is read with GetDouble, so from version 70 the source column
                        ' must hold a floating-point value or the getter throws.
                        .IntervalEnd = oSqlReader.GetDouble(ndxIntervalEnd)
                        .MaxVersions = oSqlReader.GetInt32(ndxMaxVersions)
                        .Flags = oSqlReader.GetInt32(ndxFlags)
                        .AlterDate = oSqlReader.GetDateTime(ndxAlterDate)
                        .AlterUser = oSqlReader.GetString(ndxAlterUser)
                    End With
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(pArchiveRuleIntervals.ToString(), True, True)
                    m_MigratedArchiveRuleIntervals.Add(pArchiveRuleIntervals)
                Loop
            End With
            If oSqlReader IsNot Nothing Then
                oSqlReader.Close()
                oSqlReader = Nothing
            End If

            SetStatusMessage(String.Format("Converted {0:n0} Archive Rule Intervals.", m_RecCount))

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            If oSqlReader IsNot Nothing Then
                oSqlReader.Close()
                oSqlReader = Nothing
            End If
            cSPI.MELRADEXExit(lPos)
        End Try
    End Sub

#End Region

End Class
