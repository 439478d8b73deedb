' Reads alert filters and servers from a source database into in-memory AlertFilter and Server
' objects, collected in m_MigratedAlertFilters and m_MigratedServers. Each record is shaped by the
' source schema version in m_SourceDBVersion. Both methods pick a SqlClient or OleDb reader
' through cAdoNet, wrap their work in cSPI enter/exit tracing, reset the copy counter first, and
' call Copy_TestCancel once per row read. Below version 80, ConvertAlertFilters builds filters
' from m_AlertFiltersToUpgrade and looks up cSyncDBAccess.Tables.AlertDefns, so both must be
' filled before it runs.
Imports System.Data.SqlClient
Imports System.Windows
Imports LandaRia
Imports GalbeTec
Imports SPIDBLib
Imports SyncDBLib
Imports SyncDBLib.DBTables
Imports SyncDBConvert.Globals
Imports SyncSQLDBLib
Imports SyncCommonLib
Imports SPIStdBaseWLib
Imports ElvaVo
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports ValriRiaLib

Partial Public Class MainWindow
    Inherits Window
    Implements INotifyPropertyChanged
#Region "Global Properties"

#End Region
    ''' <summary>
    ''' Fills m_MigratedAlertFilters in one of two ways: for sources below version 80 it builds new
    ''' filters from pending upgrade entries, and otherwise it copies each row of the source
    ''' AlertFilters table. The AlertFilters DataTable is cleared and bound to an adapter on entry,
    ''' then freed and cleared again in Finally; the results of this method live only in
    ''' m_MigratedAlertFilters.
    ''' </summary>
    Private Sub ConvertAlertFilters()

        ' Task     : Convert Data from SQL Database to CCT Database
        ' Comments : Open the database
        Dim Rec As AlertFilter
        Dim enterLevel As Integer
        Dim sqlCmd As SqlCommand
        Dim oleDBCmd As OleDb.OleDbCommand
        Dim pDbReader As System.Data.Common.DbDataReader = Nothing

        Try
            ' The level returned here is handed back to MELRADEXExit in Finally, so trace nesting
            ' is unwound on every exit path, including errors and the early Exit Sub.
            enterLevel = (cSPI.MELRADEXEnter("MainWindow.ConvertAlertFilters"))
            BusyTaskMessage = "Converting AlertFilters..."

            Copy_ResetCounter()

            cAdoNet.OpenDatabase()
            cSyncDBAccess.Tables.AlertFilters.Clear()
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.AlertFilters)

            ' Below version 80 no rows are read from the source; each entry in
            ' m_AlertFiltersToUpgrade becomes a set of filters whose types depend on its
            ' AlertThreshold and ScheduleType. An empty list exits at once, and Finally still
            ' runs.
            If m_SourceDBVersion < 80 Then
                ' Upgrade from the Version 20 "AlertThreshold" to V30 "AlertFilters"
                If m_AlertFiltersToUpgrade.Count = 0 Then Exit Sub

                For Each alertFilterToUpgrade As AlertFilterUpgrade In m_AlertFiltersToUpgrade
                    ' Takes the AlertDefnId of the first AlertDefns row whose AlertUserId matches.
                    ' FirstOrDefault yields Nothing when there is no match, and Len(Nothing) is 0,
                    ' so the next test covers both a missing row and an empty id.
                    Dim alertDefnId As String = cSyncDBAccess.Tables.AlertDefns.
                        Where(Function(x As AlertDefnsRow) x.AlertUserId = alertFilterToUpgrade.AlertUserId).
                        Select(Function(x As AlertDefnsRow) x.AlertDefnId).FirstOrDefault
                    If Len(alertDefnId) = 0 Then
                        ' An unmatched entry is only reported to the user and skipped. The loop
                        ' goes on with the next entry, so one missing definition does not stop the
                        ' conversion.
                        g_WPFThemes.DisplayAlert(String.Format("Alert Name={0} was not found and Alert Filter was not created. ", alertFilterToUpgrade.AlertUserId))
                    Else
                        ' The threshold tests are cumulative, not exclusive. A threshold of 20
                        ' with an AlertMatch schedule produces FilterTypes 10, 9, 8, 7, 6, 4, 2,
                        ' 5, 3, 1 (ten filters). A threshold of 20 with any other schedule
                        ' produces the same set without 10. A threshold of 40 produces 8, 7, 6, 4,
                        ' 2, 5, 3, 1, and a threshold of 60 produces only 3 and 1.
                        If alertFilterToUpgrade.AlertThreshold <= 20 AndAlso
                            alertFilterToUpgrade.ScheduleType = SureSyncEnums.ScheduleTypes.AlertMatch Then
                            ' Handle Alert Match, and Contact-Only Alerts that specified a Threshold
                            Rec = New AlertFilter
                            ' New Guid(String) throws if the stored AlertDefnId text is not a
                            ' valid GUID. The exception passes through the Catch unchanged and
                            ' ends the whole conversion.
                            Rec.AlertDefnId = New Guid(alertDefnId)
                            ' Every generated filter gets its own fresh id, so the several filters
                            ' made from one upgrade entry never share a key.
                            Rec.AlertFilterId = Guid.NewGuid
                            Rec.AlterDate = Date.UtcNow
                            Rec.AlterUser = "System"
                            Rec.FilterType = 10
                            Rec.FilterValue = 0
                            Rec.Flags = 0
                            Rec.RelationId = 0
                            Rec.ScheduleId = alertFilterToUpgrade.ScheduleId
                            ' The record is logged before it is queued, so the trace shows every
                            ' filter produced, even if a later step fails.
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(Rec.ToString, True, True)
                            m_MigratedAlertFilters.Add(Rec)
                        End If
                        ' This adds FilterType 9 for any threshold of 30 or less, whatever the
                        ' schedule type.
                        If alertFilterToUpgrade.AlertThreshold <= 30 Then
                            ' Handle Alert Match, and Contact-Only Alerts that specified a Threshold
                            Rec = New AlertFilter
                            Rec.AlertDefnId = New Guid(alertDefnId)
                            Rec.AlertFilterId = Guid.NewGuid
                            Rec.AlterDate = Date.UtcNow
                            Rec.AlterUser = "System"
                            Rec.FilterType = 9
                            Rec.FilterValue = 0
                            Rec.Flags = 0
                            Rec.RelationId = 0
                            Rec.ScheduleId = alertFilterToUpgrade.ScheduleId
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(Rec.ToString, True, True)
                            m_MigratedAlertFilters.Add(Rec)
                        End If
                        ' For thresholds of 50 or less, six filters are added in the order 8, 7,
                        ' 6, 4, 2, 5. All of them share the entry's AlertDefnId and ScheduleId,
                        ' and their other values are 0.
                        If alertFilterToUpgrade.AlertThreshold <= 50 Then
                            ' Handle Alert Match, and Contact-Only Alerts that specified a Threshold
                            Rec = New AlertFilter
                            Rec.AlertDefnId = New Guid(alertDefnId)
                            Rec.AlertFilterId = Guid.NewGuid
                            Rec.AlterDate = Date.UtcNow
                            Rec.AlterUser = "System"
                            Rec.FilterType = 8
                            Rec.FilterValue = 0
                            Rec.Flags = 0
                            Rec.RelationId = 0
                            Rec.ScheduleId = alertFilterToUpgrade.ScheduleId
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(Rec.ToString, True, True)
                            m_MigratedAlertFilters.Add(Rec)

                            Rec = New AlertFilter
                            Rec.AlertDefnId = New Guid(alertDefnId)
                            Rec.AlertFilterId = Guid.NewGuid
                            Rec.AlterDate = Date.UtcNow
                            Rec.AlterUser = "System"
                            Rec.FilterType = 7
                            Rec.FilterValue = 0
                            Rec.Flags = 0
                            Rec.RelationId = 0
                            Rec.ScheduleId = alertFilterToUpgrade.ScheduleId
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(Rec.ToString, True, True)
                            m_MigratedAlertFilters.Add(Rec)

                            Rec = New AlertFilter
                            Rec.AlertDefnId = New Guid(alertDefnId)
                            Rec.AlertFilterId = Guid.NewGuid
                            Rec.AlterDate = Date.UtcNow
                            Rec.AlterUser = "System"
                            Rec.FilterType = 6
                            Rec.FilterValue = 0
                            Rec.Flags = 0
                            Rec.RelationId = 0
                            Rec.ScheduleId = alertFilterToUpgrade.ScheduleId
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(Rec.ToString, True, True)
                            m_MigratedAlertFilters.Add(Rec)

                            Rec = New AlertFilter
                            Rec.AlertDefnId = New Guid(alertDefnId)
                            Rec.AlertFilterId = Guid.NewGuid
                            Rec.AlterDate = Date.UtcNow
                            Rec.AlterUser = "System"
                            Rec.FilterType = 4
                            Rec.FilterValue = 0
                            Rec.Flags = 0
                            Rec.RelationId = 0
                            Rec.ScheduleId = alertFilterToUpgrade.ScheduleId
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(Rec.ToString, True, True)
                            m_MigratedAlertFilters.Add(Rec)

                            Rec = New AlertFilter
                            Rec.AlertDefnId = New Guid(alertDefnId)
                            Rec.AlertFilterId = Guid.NewGuid
                            Rec.AlterDate = Date.UtcNow
                            Rec.AlterUser = "System"
                            Rec.FilterType = 2
                            Rec.FilterValue = 0
                            Rec.Flags = 0
                            Rec.RelationId = 0
                            Rec.ScheduleId = alertFilterToUpgrade.ScheduleId
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(Rec.ToString, True, True)
                            m_MigratedAlertFilters.Add(Rec)

                            Rec = New AlertFilter
                            Rec.AlertDefnId = New Guid(alertDefnId)
                            Rec.AlertFilterId = Guid.NewGuid
                            Rec.AlterDate = Date.UtcNow
                            Rec.AlterUser = "System"
                            Rec.FilterType = 5
                            Rec.FilterValue = 0
                            Rec.Flags = 0
                            Rec.RelationId = 0
                            Rec.ScheduleId = alertFilterToUpgrade.ScheduleId
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(Rec.ToString, True, True)
                            m_MigratedAlertFilters.Add(Rec)
                        End If

                        ' Handle "Normal" alerts
                        Rec = New AlertFilter
                        ' FilterTypes 3 and 1 are added for every entry whose definition was
                        ' found, whatever its threshold or schedule, so each matched entry yields
                        ' at least two filters.
                        Rec.AlertDefnId = New Guid(alertDefnId)
                        Rec.AlertFilterId = Guid.NewGuid
                        Rec.AlterDate = Date.UtcNow
                        Rec.AlterUser = "System"
                        Rec.FilterType = 3
                        Rec.FilterValue = 0
                        Rec.Flags = 0
                        Rec.RelationId = 0
                        Rec.ScheduleId = alertFilterToUpgrade.ScheduleId
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(Rec.ToString, True, True)
                        m_MigratedAlertFilters.Add(Rec)

                        Rec = New AlertFilter
                        Rec.AlertDefnId = New Guid(alertDefnId)
                        Rec.AlertFilterId = Guid.NewGuid
                        Rec.AlterDate = Date.UtcNow
                        Rec.AlterUser = "System"
                        Rec.FilterType = 1
                        Rec.FilterValue = 0
                        Rec.Flags = 0
                        Rec.RelationId = 0
                        Rec.ScheduleId = alertFilterToUpgrade.ScheduleId
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(Rec.ToString, True, True)
                        m_MigratedAlertFilters.Add(Rec)
                    End If
                Next

            Else
                ' Both branches return a DbDataReader, so the column mapping below does not depend
                ' on the provider. The 300-second timeout applies to running the SELECT.
                If cAdoNet.IsSqlServer Then
                    sqlCmd = New SqlCommand("SELECT * from AlertFilters", cAdoNet.SQLDBConnection)
                    sqlCmd.CommandTimeout = 300
                    pDbReader = sqlCmd.ExecuteReader
                Else
                    oleDBCmd = New System.Data.OleDb.OleDbCommand("SELECT * from AlertFilters", cAdoNet.OleDBConnection)
                    oleDBCmd.CommandTimeout = 300
                    pDbReader = oleDBCmd.ExecuteReader
                End If
                With pDbReader
                    ' Ordinals are looked up by name once, before the loop, so the column order in
                    ' the source table does not matter. GetOrdinal throws if a column is missing,
                    ' which aborts the conversion before any row is read.
                    Dim nAlertFilterId = .GetOrdinal("AlertFilterId")
                    Dim nAlertDefnId = .GetOrdinal("AlertDefnId")
                    Dim nScheduleId = .GetOrdinal("ScheduleId")
                    Dim nRelationId = .GetOrdinal("RelationId")
                    Dim nFilterType = .GetOrdinal("FilterType")
                    Dim nFilterValue = .GetOrdinal("FilterValue")
                    Dim nFlags = .GetOrdinal("Flags")
                    Dim nAlterDate = .GetOrdinal("AlterDate")
                    Dim nAlterUser = .GetOrdinal("AlterUser")

                    Do While pDbReader.Read
                        ' Checked once per row, so a cancel request takes effect between records
                        ' rather than after the whole table.
                        Copy_TestCancel(100)
                        Rec = New AlertFilter
                        ' The id columns are read as text and parsed into Guids. The typed getters
                        ' throw on DBNull or on a column of another type, so one null or mistyped
                        ' value in any mapped column aborts the conversion.
                        Rec.AlertFilterId = New Guid(.GetString(nAlertFilterId))
                        Rec.AlertDefnId = New Guid(.GetString(nAlertDefnId))
                        Rec.ScheduleId = .GetInt32(nScheduleId)
                        Rec.RelationId = .GetInt32(nRelationId)
                        ' GetInt16 requires FilterType and FilterValue to be stored as 16-bit
                        ' integers; the reader does not widen or narrow the value.
                        Rec.FilterType = .GetInt16(nFilterType)
                        Rec.FilterValue = .GetInt16(nFilterValue)
                        Rec.Flags = .GetInt32(nFlags)
                        Rec.AlterDate = .GetDateTime(nAlterDate)
                        Rec.AlterUser = .GetString(nAlterUser)
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(Rec.ToString, True, True)
                        m_MigratedAlertFilters.Add(Rec)
                    Loop
                End With
                ' The reader is closed as soon as the rows are consumed and set to Nothing, so the
                ' same check in Finally does not close it a second time.
                If Not pDbReader Is Nothing Then
                    pDbReader.Close()
                    pDbReader = Nothing
                End If
            End If

        Catch ex As Exception
            ' Rethrows with the original stack after Finally has released the reader, the adapter
            ' and the trace level.
            Throw
        Finally
            If Not pDbReader Is Nothing Then
                pDbReader.Close()
                pDbReader = Nothing
            End If
            ' This runs on every exit path, including the early Exit Sub when nothing is to be
            ' upgraded, so the AlertFilters table is never left bound or filled.
            cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.AlertFilters)
            cSyncDBAccess.Tables.AlertFilters.Clear()
            cSPI.MELRADEXExit(enterLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Reads every row of the source Servers table. It first resolves the ordinals of the columns
    ''' that exist in the source schema version, then builds one Server per row, normalizing flags
    ''' and filling defaults for fields the version lacks. Each Server is added to m_MigratedServers
    ''' under its ServerId, and the one whose name matches the local computer is kept in
    ''' g_LocalServer.
    ''' </summary>
    Private Sub ConvertServers()

        ' Task     : Read all "Servers" Record from SQL Data Reader and Inserts
        '              all of them to the CCT Database
        Dim enterLevel As Integer
        Dim dynSQL As String
        Dim pDbReader As System.Data.Common.DbDataReader = Nothing
        Dim nPortNumber As Integer
        Dim pServer As Server
        Dim nTimeoutSeconds As Integer


        ' SQL Specification related 
        Dim nServerName As Int32
        ' These hold column ordinals. Any ordinal not looked up for the current source version
        ' stays 0, so a column may only be read inside the same version test that resolved its
        ' ordinal.
        Dim nFlags As Int32
        Dim nProvider As Int32
        Dim nNetType As Int32
        Dim nNetSubType As Int32
        Dim nSV_Type As Int32
        Dim nVersionMajor As Int32
        Dim nVersionMinor As Int32
        Dim nSecurity2 As Int32
        Dim nDateChecked As Int32
        Dim nAgentReg1 As Int32
        Dim nAgentReg2 As Int32
        Dim nSID As Int32
        Dim nDomainName As Int32
        Dim nSV_Flags As Int32
        Dim nPortNumber_70 As Int32
        Dim nStorageType As Int32
        Dim nStorageAccessName As Int32
        Dim nSendIPAddress As Int32
        Dim nAgentOptions As Int32
        Dim nAlterDate As Int32
        Dim nAlterUser As Int32
        Dim nIsEnabled As Int32
        Dim nPriorityAdjust As Int32
        Dim nDBReg1 As Int32
        Dim nDBReg2 As Int32
        Dim nCertFindType As Int32
        Dim nCertMatchValue As Int32
        Dim nMaxFileCopies As Int32
        Dim nMaxDiskBusy As Int32
        Dim nServiceConfigFlags As Int32
        Dim nServiceVersion As Int32
        Dim nHasScheduler As Int32
        Dim nSchedBusyProcessId As Int32
        Dim nAgentTracePath As Int32
        Dim nMonitorId As Int32
        Dim nClientId As Int32
        Dim nLicenses As Int32
        Dim nProductUse As Int32

        Dim nSystemLimitBytesPerMS As Int32 ' At Version 73
        Dim nSystemLimitPercentOfNet As Int32 ' At Version 73
        Dim nServerId As Int32
        Dim nAgentAccessName As Int32

        Try
            enterLevel = (cSPI.MELRADEXEnter("MainWindow.ConvertServers"))
            BusyTaskMessage = "Converting Servers..."

            Copy_ResetCounter()

            Dim pDistinctTempTable As New Dictionary(Of String, Integer)


            Copy_ResetCounter()

            ' ***************************************************************************
            '   Migrated Servers
            ' ***************************************************************************
            cAdoNet.OpenDatabase()
            ' The same provider choice as for alert filters: SqlClient when cAdoNet reports SQL
            ' Server, OleDb otherwise. Both commands run with a 300-second timeout.
            dynSQL = "SELECT * from Servers"
            If cAdoNet.IsSqlServer Then
                Dim pSqlServerCmd As New SqlCommand(dynSQL, cAdoNet.SQLDBConnection)
                pSqlServerCmd.CommandTimeout = 300
                pDbReader = pSqlServerCmd.ExecuteReader
            Else
                Dim pOleDBCmd As New System.Data.OleDb.OleDbCommand(dynSQL, cAdoNet.OleDBConnection)
                pOleDBCmd.CommandTimeout = 300
                pDbReader = pOleDBCmd.ExecuteReader
            End If
            With pDbReader
                nServerName = .GetOrdinal("ServerName")
                nFlags = .GetOrdinal("Flags")
                ' TimeoutSeconds is only present from version 84.
                If m_SourceDBVersion >= 84 Then nTimeoutSeconds = .GetOrdinal("TimeoutSeconds")

                ' Storage, certificate, registration and throttling columns are only looked up for
                ' sources at version 80 or later.
                If m_SourceDBVersion >= 80 Then
                    nStorageType = .GetOrdinal("StorageType")
                    nStorageAccessName = .GetOrdinal("StorageAccessName")
                    nSendIPAddress = .GetOrdinal("SendIPAddress")
                    nAgentOptions = .GetOrdinal("AgentOptions")
                    nAlterDate = .GetOrdinal("AlterDate")
                    nAlterUser = .GetOrdinal("AlterUser")
                    nIsEnabled = .GetOrdinal("IsEnabled")
                    nPriorityAdjust = .GetOrdinal("PriorityAdjust")
                    nDBReg1 = .GetOrdinal("DBReg1")
                    nDBReg2 = .GetOrdinal("DBReg2")
                    nCertFindType = .GetOrdinal("CertFindType")
                    nCertMatchValue = .GetOrdinal("CertMatchValue")
                    nMaxFileCopies = .GetOrdinal("MaxFileCopies")
                    nMaxDiskBusy = .GetOrdinal("MaxDiskBusy")
                End If

                If m_SourceDBVersion >= 73 Then
                    nSystemLimitBytesPerMS = .GetOrdinal("SystemLimitBytesPerMS")
                    nSystemLimitPercentOfNet = .GetOrdinal("SystemLimitPercentOfNet")
                End If
                ' For version 32 and below, the jump skips every remaining lookup, so only
                ' ServerName and Flags have resolved ordinals when rows are read.
                If m_SourceDBVersion <= 32 Then GoTo Read_Server_Records

                nServerId = .GetOrdinal("ServerId")
                nProvider = .GetOrdinal("Provider")
                nNetType = .GetOrdinal("NetType")
                nNetSubType = .GetOrdinal("NetSubType")
                nSV_Type = .GetOrdinal("SV_Type")
                nVersionMajor = .GetOrdinal("VersionMajor")
                nVersionMinor = .GetOrdinal("VersionMinor")
                nSecurity2 = .GetOrdinal("Security2")
                nDateChecked = .GetOrdinal("DateChecked")
                nAgentReg1 = .GetOrdinal("AgentReg1")
                nAgentReg2 = .GetOrdinal("AgentReg2")
                nSID = .GetOrdinal("SID")
                nDomainName = .GetOrdinal("DomainName")
                nSV_Flags = .GetOrdinal("SV_Flags")
                ' PortNumber is looked up only for versions 50 to 69. Below 50, Usage and NAUsage
                ' are looked up instead, so a missing column still makes GetOrdinal throw.
                If m_SourceDBVersion >= 50 Then
                    If m_SourceDBVersion < 70 Then nPortNumber_70 = .GetOrdinal("PortNumber")
                Else
                    Dim nUsage = .GetOrdinal("Usage")
                    Dim nNAUsage = .GetOrdinal("NAUsage")
                End If

                ' Service columns exist from version 70. The trace path column is named TracePath
                ' before version 80 and AgentTracePath from 80 on.
                If m_SourceDBVersion >= 70 Then
                    nHasScheduler = .GetOrdinal("HasScheduler")
                    nSchedBusyProcessId = .GetOrdinal("SchedBusyProcessId")
                    nServiceConfigFlags = .GetOrdinal("ServiceConfigFlags")
                    nServiceVersion = .GetOrdinal("ServiceVersion")
                    If m_SourceDBVersion >= 80 Then
                        nAgentTracePath = .GetOrdinal("AgentTracePath")
                    Else
                        nAgentTracePath = .GetOrdinal("TracePath")
                    End If
                ElseIf m_SourceDBVersion < 70 Then
                    nAgentAccessName = .GetOrdinal("AgentAccessName")
                End If

                ' Below version 71 the monitor, client and licensing columns are skipped. Those
                ' values are instead derived from Flags inside the loop.
                If m_SourceDBVersion < 71 Then GoTo Read_Server_Records
                nMonitorId = .GetOrdinal("MonitorId")
                nClientId = .GetOrdinal("ClientId")
                nLicenses = .GetOrdinal("LicensedUse")
                nProductUse = .GetOrdinal("ProductUse")

Read_Server_Records:
                Do While pDbReader.Read()
                    Copy_TestCancel(100)

                    ' ***************************************************************************
                    '   Read the current record
                    ' ***************************************************************************
                    Dim lServerId As Int32 = 0
                    ' Sources at version 32 and below have no ServerId column, so their servers
                    ' are keyed with 0.
                    If m_SourceDBVersion > 32 Then lServerId = .GetInt32(nServerId)
                    Dim sMakeMeLong As String = .GetString(nServerName)
                    pServer = New Server()
                    pServer.ServerId = lServerId
                    pServer.ServerName = sMakeMeLong

                    pServer.Flags = .GetInt32(nFlags)
                    ' Below version 70, Flags is masked with 16272895 before any other bit test,
                    ' so the bit checks that follow see only the bits this mask keeps.
                    If m_SourceDBVersion < 70 Then pServer.Flags = pServer.Flags And 16272895

                    If m_SourceDBVersion <> 32 Then

                        ' The value is read and discarded; only the column lookup and the read
                        ' happen.
                        If m_SourceDBVersion < 70 Then .GetString(nAgentAccessName)

                        pServer.Provider = .GetString(nProvider)
                        pServer.NetType = .GetInt16(nNetType)
                        pServer.NetSubType = .GetInt32(nNetSubType)
                        pServer.SV_Type = .GetInt32(nSV_Type)
                        pServer.VersionMajor = .GetInt32(nVersionMajor)
                        pServer.VersionMinor = .GetInt32(nVersionMinor)
                        ' GetValue is used rather than GetDateTime, so a DBNull value reaches
                        ' SPI_UseDBDateZero instead of throwing here.
                        pServer.DateChecked = SPI_UseDBDateZero(.GetValue(nDateChecked))


                        ' OrElse short-circuits, so GetString is never called on a DBNull. Null
                        ' and empty values both become "", and any other value passes through
                        ' UpgradeTranslations with selector 1, or 2 for AgentReg2.
                        If .IsDBNull(nAgentReg1) OrElse Len(.GetString(nAgentReg1)) = 0 Then
                            pServer.AgentReg1 = ""
                        Else
                            pServer.AgentReg1 = UpgradeTranslations(.GetString(nAgentReg1), 1)
                        End If
                        If .IsDBNull(nAgentReg2) OrElse Len(.GetString(nAgentReg2)) = 0 Then
                            pServer.AgentReg2 = ""
                        Else
                            pServer.AgentReg2 = UpgradeTranslations(.GetString(nAgentReg2), 2)
                        End If
                        pServer.DomainName = .GetString(nDomainName)

                        pServer.SV_Flags = .GetInt32(nSV_Flags)
                        If m_SourceDBVersion >= 50 Then
                            If m_SourceDBVersion < 70 Then nPortNumber = .GetInt32(nPortNumber_70)
                        End If

                    End If
                    ' SID is blanked for every server, whatever the source holds.
                    pServer.SID = ""

                    ' Below version 60, SV_Type is kept only when Flags bit 2 is set. For example,
                    ' Flags = 3 keeps it, while Flags = 1 sets it to 0.
                    If m_SourceDBVersion < 60 AndAlso
                            (pServer.Flags And 2) = 0 Then pServer.SV_Type = 0

                    ' Sources below 70 get fixed service defaults: no scheduler, empty trace path
                    ' and service version, and config flags 0.
                    If m_SourceDBVersion >= 70 Then
                        pServer.HasScheduler = .GetBoolean(nHasScheduler)
                        pServer.AgentTracePath = .GetString(nAgentTracePath)
                        pServer.ServiceConfigFlags = .GetInt32(nServiceConfigFlags)
                        pServer.ServiceVersion = .GetString(nServiceVersion)
                    Else
                        pServer.HasScheduler = False
                        pServer.AgentTracePath = ""
                        pServer.ServiceConfigFlags = 0
                        pServer.ServiceVersion = ""
                    End If

                    If m_SourceDBVersion >= 71 Then
                        pServer.MonitorId = .GetInt32(nMonitorId)
                        pServer.ClientId = .GetString(nClientId)
                        ' For sources at 71 and later, LicensedUse is set to 0 and ProductUse is
                        ' copied from the source.
                        pServer.LicensedUse = 0
                        pServer.ProductUse = .GetInt32(nProductUse)

                    Else
                        ' Below 71, ProductUse and LicensedUse are built up from individual Flags
                        ' bits. For example, Flags = 129 (bits 128 and 1) gives LicensedUse 4 Or 1
                        ' = 5 and ProductUse 4 Or 1 = 5. Flags = 16392 (bits 8 and 16384) gives
                        ' ProductUse 4 Or 8 = 12 and LicensedUse 0.
                        pServer.MonitorId = 0
                        pServer.ClientId = ""
                        pServer.LicensedUse = 0
                        pServer.ProductUse = 0

                        Dim flag = pServer.Flags
                        If (flag And 8) <> 0 Then pServer.ProductUse = pServer.ProductUse Or 4
                        If (flag And 4194304) <> 0 Then pServer.ProductUse = pServer.ProductUse Or 4
                        If (flag And 16384) <> 0 Then pServer.ProductUse = pServer.ProductUse Or 8

                        If (flag And 2097152) <> 0 Then pServer.ProductUse = pServer.ProductUse Or 16
                        If (flag And 16777216) <> 0 Then pServer.ProductUse = pServer.ProductUse Or 32

                        If (flag And 128) <> 0 Then
                            pServer.LicensedUse = pServer.LicensedUse Or 4
                            pServer.ProductUse = pServer.ProductUse Or 4
                        End If

                        If (flag And 256) <> 0 Then pServer.LicensedUse = pServer.LicensedUse Or 8

                        If (flag And 524288) <> 0 Then pServer.LicensedUse = pServer.LicensedUse Or 16
                        If (flag And 16) <> 0 Then pServer.LicensedUse = pServer.LicensedUse Or 2

                        If (flag And 1024) <> 0 Then pServer.LicensedUse = pServer.LicensedUse Or 32
                        If (flag And 1) <> 0 Then
                            pServer.LicensedUse = pServer.LicensedUse Or 1
                            pServer.ProductUse = pServer.ProductUse Or 1

                        End If

                        ' This mask must come after the bit tests above; applied earlier, it could
                        ' clear bits that those tests turn into ProductUse or LicensedUse.
                        pServer.Flags = (pServer.Flags And 8389218)
                    End If

                    ' The throttle columns are read as Single from version 80 and as Double for
                    ' versions 73 to 79. Older sources default to 0 and 1.
                    If m_SourceDBVersion >= 73 Then
                        If m_SourceDBVersion >= 80 Then
                            pServer.SystemLimitBytesPerMS = .GetFloat(nSystemLimitBytesPerMS)
                            pServer.SystemLimitPercentOfNet = .GetFloat(nSystemLimitPercentOfNet)
                        Else
                            pServer.SystemLimitBytesPerMS = .GetDouble(nSystemLimitBytesPerMS)
                            pServer.SystemLimitPercentOfNet = .GetDouble(nSystemLimitPercentOfNet)
                        End If
                    Else
                        pServer.SystemLimitBytesPerMS = 0
                        pServer.SystemLimitPercentOfNet = 1
                    End If

                    ' Below version 84, TimeoutSeconds is not assigned and keeps whatever value a
                    ' new Server starts with.
                    If m_SourceDBVersion >= 84 Then
                        pServer.TimeoutSeconds = .GetInt16(nTimeoutSeconds)
                    End If

                    ' From version 80 the storage, certificate and limit fields are copied from
                    ' the source. Older sources get fixed defaults, with IsEnabled True,
                    ' CertFindType 7 and MaxDiskBusy 1. AlterDate and AlterUser are stamped on
                    ' both paths.
                    If m_SourceDBVersion >= 80 Then
                        pServer.StorageType = .GetInt16(nStorageType)
                        pServer.StorageAccessName = .GetString(nStorageAccessName)
                        pServer.SendIPAddress = .GetString(nSendIPAddress)
                        pServer.AgentOptions = .GetInt32(nAgentOptions)
                        pServer.AlterDate = Date.UtcNow
                        pServer.AlterUser = "Upgrade"
                        pServer.IsEnabled = .GetBoolean(nIsEnabled)
                        pServer.PriorityAdjust = .GetInt16(nPriorityAdjust)
                        pServer.DBReg1 = .GetString(nDBReg1)
                        pServer.DBReg2 = .GetString(nDBReg2)
                        pServer.CertFindType = .GetInt32(nCertFindType)
                        ' For sources below version 90, a CertFindType of 0 is replaced with 7,
                        ' the same value older sources get by default.
                        If m_SourceDBVersion < 90 AndAlso pServer.CertFindType = 0 Then pServer.CertFindType = 7
                        pServer.CertMatchValue = .GetString(nCertMatchValue)
                        pServer.MaxFileCopies = .GetInt16(nMaxFileCopies)
                        pServer.MaxDiskBusy = .GetFloat(nMaxDiskBusy)
                    Else
                        pServer.StorageType = 0
                        pServer.StorageAccessName = ""
                        pServer.SendIPAddress = ""
                        pServer.AgentOptions = 0
                        pServer.AlterDate = Date.UtcNow
                        pServer.AlterUser = "Upgrade"
                        pServer.IsEnabled = True
                        pServer.PriorityAdjust = 0
                        pServer.DBReg1 = ""
                        pServer.DBReg2 = ""
                        pServer.CertFindType = 7
                        pServer.CertMatchValue = ""
                        pServer.MaxFileCopies = 0
                        pServer.MaxDiskBusy = 1

                    End If

                    ' This runs after the version-specific blocks, so Flags bit 64 overrides any
                    ' StorageType read from the source with 1. An empty access name falls back to
                    ' the server name, and the change is logged.
                    If (pServer.Flags And 64) <> 0 Then
                        pServer.StorageType = 1
                        If String.IsNullOrEmpty(pServer.StorageAccessName) Then
                            pServer.StorageAccessName = pServer.ServerName ' Default the access name to the Server Name
                            Dim msg As String = String.Format("Access Name for FTP Server '{0}' defaulted to '{0}'.", pServer.ServerName)
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(msg, True, True)
                        End If
                    End If

                    ' Every migrated server gets the current UTC time and a blank Security and
                    ' Security2, whatever the source held.
                    pServer.AlterDate = Date.UtcNow
                    pServer.Security = ""
                    pServer.Security2 = 0

                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(pServer.ToString, True, True)
                    ' The ServerId is the key, so every row from a version 32 or older source uses
                    ' key 0.
                    m_MigratedServers.Add(lServerId, pServer)

                    ' The names are compared in upper case against the local computer name. If
                    ' several rows match, the last one read stays in g_LocalServer.
                    If pServer.ServerName.ToUpperInvariant = MachineName.LocalMachine.ComputerNameUpper Then
                        g_LocalServer = pServer
                    End If

                Loop
            End With
            If Not pDbReader Is Nothing Then
                pDbReader.Close()
                pDbReader = Nothing
            End If
            ' ***************************************************************************
            '   Migrated Servers
            ' ***************************************************************************
            SetStatusMessage(String.Format("Converted {0:n0} Machine definitions.", m_RecCount))
            ' Exit Sub still runs Finally, which releases the trace level.
            Exit Sub
        Catch ex As Exception
            ' On failure the error is attached, pending changes to the Servers DataTable are
            ' rolled back with RejectChanges, and the exception is rethrown.
            SPI_AssertErrAttach(ex)
            cSyncDBAccess.Tables.Servers.RejectChanges()
            Throw
        Finally
            ' The reader is closed here only if the normal path did not reach its own close, for
            ' example after an exception in the middle of the loop.
            If Not pDbReader Is Nothing Then
                pDbReader.Close()
                pDbReader = Nothing
            End If
            cSPI.MELRADEXExit(enterLevel)
        End Try
    End Sub

End Class
