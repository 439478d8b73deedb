' Keeps an in-memory cache of server (agent) records from the sync database and turns it into the
' agent configuration dataset used by the service set. InitializeFromDatabase loads the server
' rows into a bindable collection and an id-keyed dictionary, then attaches agent configs to each
' server. BuildDBConfigDataset copies the cached servers, their listen configs and the agent
' connections into a new DBAgentConfig dataset and hands it to the service set. UpdateDatabase
' writes pending server changes back and clears the change flags. The constructor must run first,
' because every method relies on the shared cSPI, g_SyncDB and g_ServiceSet it assigns; public
' methods that touch the collection move themselves onto the Dispatcher thread when one is set.
Imports ValriRiaLib.DBAgentConfig
Imports SPIComServiceSetLib
Imports System.Collections.ObjectModel
Imports System.Data.Entity
Imports WelreRix.EntityHelper
Imports ZendaTec
Imports LandaRia
Imports LandaRia.MELRADEXBase
Imports LandaRia.MELRADEXException
Imports SPIStdBaseWLib
Imports SPIStdBaseWLib.SPIBaseW
Imports ElvaVo
Imports ElvaVo.MELRADEXEnums
Imports SyncSQLDBLib

Namespace QuaroTo
''' <summary>
''' Servers and m_ServersById must always hold the same items; CreateServerItem, Remove,
''' InitializeFromDatabase and Dispose are the only members that change both, and each also attaches
''' or detaches the GettingServerInfo handler.
''' </summary>
Public Class MELRADEXServerSet : Implements IDisposable

Private Const ModuleName = "MELRADEXServerSet"

''' <summary>
''' True when the constructor had to build its own ComServiceSet, so Dispose knows to dispose that
''' set too.
''' </summary>
Dim m_LocalAgentSet As Boolean
''' <summary>
''' Lookup by ServerId; Dictionary.Add in CreateServerItem throws if an id is already cached, so a
''' server id can appear at most once.
''' </summary>
Dim m_ServersById As New Dictionary(Of Integer, MELRADEXServerItem)

Private WithEvents _Servers As New ObservableCollection(Of MELRADEXServerItem)
Public ReadOnly Property Servers() As ObservableCollection(Of MELRADEXServerItem)
	Get
		Return _Servers
	End Get
End Property

''' <summary>
''' Dictionary indexer, so an id that is not cached throws KeyNotFoundException rather than
''' returning Nothing.
''' </summary>
Public Default ReadOnly Property ServersById(ServerId As Integer) As MELRADEXServerItem
	Get
		ServersById = m_ServersById(ServerId)
	End Get
End Property

''' <summary>
''' Set in the Finally of InitializeFromDatabase, so it records the last attempt, including attempts
''' that failed.
''' </summary>
Private _LastInitializeFromDatabase As DateTime = LandaRia.MELRADEXBase.DBDateZero
Public Property LastInitializeFromDatabase As DateTime
	Get
		Return _LastInitializeFromDatabase
	End Get
	Private Set(value As DateTime)
		_LastInitializeFromDatabase = value
	End Set
End Property

''' <summary>
''' When set, InitializeFromDatabase, Remove and UpdateDatabase re-run themselves on this
''' dispatcher's thread, keeping the ObservableCollection changes on the thread that owns it.
''' </summary>
Public Dispatcher As System.Windows.Threading.Dispatcher

Public Event ServerSet_LogEvent(ByVal EventSeverity As LandaRia.MELRADEXBase.EventSeverity, ByVal EventCategory As LandaRia.MELRADEXBase.EventCategory, ByVal EventDesc As String, ByVal FileName As String, ByVal ForceEntry As Boolean, ByVal AgentName As String, ByVal MELRADEXException As LandaRia.MELRADEXException)
Public Event GettingServerInfo(ServerName As String)

Public ServerRecReChecks As Integer

Public ReadOnly Property SyncEndpointClients As MELRADEXServerItem()
    Get
        ' The flags are masked with IsEndpointClient and any non-zero result counts as True; the
        ' result is an array snapshot, not a live view.
        SyncEndpointClients = (From fn In Servers Where fn.Flags And SureSyncEnums.ServersFlags.IsEndpointClient).ToArray()
    End Get
End Property

Dim _ConfigTables As ValriRiaLib.DBAgentConfig
Friend Property ConfigTables As ValriRiaLib.DBAgentConfig
    Get
        ConfigTables = _ConfigTables
    End Get
    Set(value As ValriRiaLib.DBAgentConfig)
        _ConfigTables = value
    End Set
End Property

Public ReadOnly Property HasChanges() As Boolean
	Get
		' Stops at the first server with changes; an empty collection leaves the default False.
		For Each Svr As MELRADEXServerItem In Servers
			If Svr.HasChanges Then
				HasChanges = True
				Exit Property
			End If
		Next
	End Get
End Property

Dim _LocalServer As MELRADEXServerItem

''' <summary>
''' A pseudo-class constant to get to the local agent
''' </summary>
Public ReadOnly Property LocalServer As MELRADEXServerItem
	Get
		' Looked up lazily by this machine's computer name; if no server matches, the field stays
		' Nothing and the search (including the database query in FindServerByName) runs again on
		' the next access.
		If _LocalServer Is Nothing Then
            _LocalServer = FindServerByName(MachineName.LocalMachine.ComputerName)
		End If

        LocalServer = _LocalServer
	End Get
End Property

''' <summary>
''' Sets PrivilegesEnabled to 0 on every cached server; servers loaded later are not touched.
''' </summary>
Public Sub ClearServerPrivileges()
	For Each ser As MELRADEXServerItem In Servers
		ser.PrivilegesEnabled = 0
	Next
End Sub

Public Sub InitializeFromDatabase()

	InitializeFromDatabase(False)

End Sub

''' <summary>
''' Brings the agents and services information into memory, if not there already.
''' After that they are kept updated via direct database saves.
''' </summary>
Public Sub InitializeFromDatabase(ByVal OnlySchedulers As Boolean)
	Dim TraceId As Integer
	Try
		Const METHOD_NAME As String = "MELRADEXServerSet.InitializeFromDatabase"
		TraceId = cSPI.MELRADEXEnter(METHOD_NAME, EnterExitTraceLevels.Detailed)

        ' If called from another thread, the whole reload runs synchronously on the dispatcher
        ' thread and this call returns without doing anything itself.
        If Dispatcher IsNot Nothing AndAlso Dispatcher.Thread.ManagedThreadId <> Threading.Thread.CurrentThread.ManagedThreadId Then
            Dispatcher.Invoke(Sub() InitializeFromDatabase(OnlySchedulers))
            Return
        End If

		Using EntitiesContext As SureSyncEntities = g_SyncDB.CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False)
			' With OnlySchedulers the query keeps only rows with HasScheduler; otherwise all rows
			' are returned, ordered by name and then id so servers sharing a name come out in a
			' fixed order.
			Dim srvList As List(Of Server) = ExecuteLinqQuery(Function() (From s As Server In EntitiesContext.Servers.AsNoTracking Where s.HasScheduler OrElse (Not OnlySchedulers) Order By s.ServerName, s.ServerId Select s).ToList(), "ServerList")

			'sync these rows with database records
			For Each srv As Server In srvList
				If OnlySchedulers AndAlso Not srv.HasScheduler Then
					Continue For
				End If

				Dim SvrItem As MELRADEXServerItem = Nothing

				' An existing item keeps its identity and bindings and only gets the new row; an
				' unknown id becomes a new item, which CreateServerItem adds to both collections.
				If m_ServersById.TryGetValue(srv.ServerId, SvrItem) Then
					'update information
					SvrItem.ServersRow = srv
				Else
					'create new record because it does not exist
					SvrItem = CreateServerItem(srv, True)
				End If

				' Agent configs are cleared here and rebuilt below from the AgentConfigs table, so
				' items left out of the reload keep no stale configs.
				SvrItem.ServerHasChanges = False
				SvrItem.AgentConfigs.Clear()
			Next

			'kick items which are NOT in database
			For i = Servers.Count - 1 To 0 Step -1
				' Walks backwards so RemoveAt(i) does not shift the items still to be visited.
				' With OnlySchedulers, servers without a scheduler are not in srvList and are
				' therefore also dropped from the cache.
				Dim SvrItem As MELRADEXServerItem = Servers.Item(i)

                ' The query yields True when the id is in srvList; FirstOrDefault on an empty
                ' result gives False, which marks the item for removal.
                If Not (From s As Server In srvList Where s.ServerId = SvrItem.ServerId Select True).FirstOrDefault() Then
                    'DON'T delete it from the database, only from the cached ServerSet
                    RemoveHandler SvrItem.GettingServerInfo, AddressOf m_Server_GettingServerInfo
                    m_ServersById.Remove(SvrItem.ServerId)
                    ' Clears the cached local server so the LocalServer property searches again
                    ' instead of returning a disposed item.
                    If SvrItem Is _LocalServer Then _LocalServer = Nothing
                    SvrItem.Dispose()
                    Servers.RemoveAt(i)
				End If
			Next

			' All agent config rows are read; those whose AgentId has no cached server are skipped
			' by the TryGetValue below.
			Dim agconfigs As List(Of SyncSQLDBLib.AgentConfig) = ExecuteLinqQuery(Function() (From s As SyncSQLDBLib.AgentConfig In EntitiesContext.AgentConfigs.AsNoTracking).ToList(), "AgentConfigsList")

			'sync agent configs rows with database records
			For Each rowAgConfig As SyncSQLDBLib.AgentConfig In agconfigs
				Dim SvrItem As MELRADEXServerItem = Nothing
				If m_ServersById.TryGetValue(rowAgConfig.AgentId, SvrItem) Then
					Dim NewAgConfig As New AgentConfig(SvrItem, rowAgConfig, True)
					SvrItem.AgentConfigs.Add(NewAgConfig)
				End If
			Next

			' A running agent with no stored listen configuration gets defaults added, which
			' UpdateDatabase below can then save.
			For Each sv In Servers
				If sv.AgentConfigs.Count = 0 AndAlso sv.AgentRunning Then
					sv.AddDefaultListenConnections()
				End If
			Next

			' Must come after the servers and their agent configs are rebuilt, because the dataset
			' is built from the cached items, not from the database rows.
			BuildDBConfigDataset(OnlySchedulers)

			' Reuses this method's context, so the Using block disposes it rather than
			' UpdateDatabase.
			UpdateDatabase(EntitiesContext)
		End Using


	Catch ex As Exception
		SPI_AssertErrAttach(ex, "", "")
		Throw
	Finally
        LastInitializeFromDatabase = DateTime.UtcNow
        cSPI.MELRADEXExit(TraceId)
	End Try
End Sub

Private Sub BuildDBConfigDataset(ByVal OnlySchedulers As Boolean)
	Dim TraceId As Integer
	Try
		Const METHOD_NAME As String = "MELRADEXServerSet.BuildDBConfigDataset"
		TraceId = cSPI.MELRADEXEnter(METHOD_NAME, EnterExitTraceLevels.Detailed)

		Dim DBConfig As New ValriRiaLib.DBAgentConfig

		' The database identity is stored as a control value; the first call on a database without
		' one creates a new GUID and saves it, so later builds reuse the same id.
		Dim PrevDBGUID As Guid = New Guid(g_SyncDB.ControlValueGet("DatabaseGUID", Guid.Empty.ToString()))

		If PrevDBGUID = Guid.Empty Then
			PrevDBGUID = Guid.NewGuid()
			g_SyncDB.ControlValueSet("DatabaseGUID", PrevDBGUID.ToString())
		End If

		Using EntitiesContext As SureSyncEntities = g_SyncDB.CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False)
			Dim LatestAlterDate As DateTime = DBDateZero

			' An empty table makes FirstOrDefault return DateTime.MinValue, which is never greater
			' than LatestAlterDate, so the starting value stays.
			Dim altDate1 As DateTime = ExecuteLinqQuery(Function() (From a In EntitiesContext.AgentConfigs Order By a.AlterDate Descending Select a.AlterDate).FirstOrDefault(), "LatestAgentConfigsAlter")

			If altDate1 > LatestAlterDate Then
				LatestAlterDate = altDate1
			End If

			Dim altDate2 = ExecuteLinqQuery(Function() (From a In EntitiesContext.AgentConnections Order By a.AlterDate Descending Select a.AlterDate).FirstOrDefault(), "LatestAgentConnectionAlter")

			If altDate2 > LatestAlterDate Then
				LatestAlterDate = altDate2
			End If

			Dim SourceDescription = String.Format("{0} on {1}", g_SyncDB.SQLDatabaseName, g_SyncDB.SQLServerName)

			' A new source database row is added only when the dataset has none for this GUID; its
			' AlterDate is the newer of the latest AgentConfigs and AgentConnections alter dates.
			Dim SourceDBRow = DBConfig.SourceDatabases.FindByDBGUID(PrevDBGUID)

			If (SourceDBRow Is Nothing) Then

				SourceDBRow = DBConfig.SourceDatabases.NewSourceDatabasesRow()
				SourceDBRow.AlterDate = LatestAlterDate

				SourceDBRow.DBDateZero = MELRADEXBase.DBDateZero
				SourceDBRow.DBGUID = PrevDBGUID
				SourceDBRow.Description = SourceDescription
				SourceDBRow.Flags = SQLSourceDatabase_Flags.None
				SourceDBRow.SchemaVersion = g_ServiceSet.clsValriRia.DBSchemaVersion
				DBConfig.SourceDatabases.AddSourceDatabasesRow(SourceDBRow)
			End If

			Dim SvrNameSvrConfigIds As New Dictionary(Of Integer, Guid)
			Dim LocalSvr As MELRADEXServerItem = LocalServer
			For Each SvrItem In Servers
				' Only running agents and the local server get service config rows; with
				' OnlySchedulers, servers without a scheduler are also left out.
				If SvrItem.AgentRunning OrElse SvrItem Is LocalSvr Then
					If Not OnlySchedulers OrElse SvrItem.HasScheduler Then
						' Names are compared upper-cased with the invariant culture, so "srv01"
						' and "SRV01" match the same service config row.
						Dim ComputerNameUpper As String = SvrItem.ServerName.ToUpperInvariant()
						'look for matching ServiceConfigsRow on ComputerName for current SourceDBRow

                        Dim ServiceConfigRow As ServiceConfigsRow = (From s As ServiceConfigsRow In DBConfig.ServiceConfigs Where s.DBGUID = PrevDBGUID AndAlso s.ComputerName.ToUpperInvariant() = ComputerNameUpper Select s).FirstOrDefault

						' A new row gets defaults for its non-nullable columns; an existing row
						' has its null fields filled in. Most of these are then overwritten from
						' the server item below.
						If ServiceConfigRow Is Nothing Then
							ServiceConfigRow = DBConfig.ServiceConfigs.NewServiceConfigsRow()
							ServiceConfigRow.ServiceConfigId = Guid.NewGuid()
                            ServiceConfigRow.SystemLimitBytesPerMS = 0
                            ServiceConfigRow.SystemLimitPercentOfNet = 1.0 '1% is the default requirement for a new row
							ServiceConfigRow.ServerId = SvrItem.ServerId
							ServiceConfigRow.TimeoutSeconds = SvrItem.TimeoutSeconds
							ServiceConfigRow.ComputerName = SvrItem.ServerName
							ServiceConfigRow.DBGUID = PrevDBGUID
							ServiceConfigRow.MaxDiskBusy = 0
							ServiceConfigRow.MaxFileCopies = 0
						Else
							With ServiceConfigRow
								If .IsSystemLimitBytesPerMSNull Then
                                    .SystemLimitBytesPerMS = 0
                                End If
                                If .IsSystemLimitPercentOfNetNull Then
                                    .SystemLimitPercentOfNet = 100.0
                                End If
								If .IsTimeoutSecondsNull Then
									.TimeoutSeconds = 0
								End If
								If .IsMaxDiskBusyNull Then
									.MaxDiskBusy = 0
								End If
								If .IsMaxFileCopiesNull Then
									.MaxFileCopies = 0
								End If
							End With
						End If

						ServiceConfigRow.AgentOptions = SvrItem.AgentOptions
						ServiceConfigRow.AlterDate = SvrItem.ServersRow.AlterDate
						ServiceConfigRow.AlterUser = SvrItem.AlterUser
						ServiceConfigRow.CertFindType = SvrItem.CertFindType
						ServiceConfigRow.CertMatchValue = SvrItem.CertMatchValue
						ServiceConfigRow.ComputerName = SvrItem.ServerName
						ServiceConfigRow.Flags = SvrItem.ServersRow.ServiceConfigFlags
						' Scaled by 100 when copied, so a MaxDiskBusy of 0.5 on the item is stored
						' as 50 in the dataset.
						ServiceConfigRow.MaxDiskBusy = SvrItem.MaxDiskBusy * 100.0F
                        ServiceConfigRow.MaxFileCopies = SvrItem.MaxFileCopies
						ServiceConfigRow.SendIPAddress = SvrItem.SendIPAddresses
						ServiceConfigRow.ServerId = SvrItem.ServerId
						ServiceConfigRow.SID = SvrItem.SID
						ServiceConfigRow.SystemLimitBytesPerMS = SvrItem.SystemLimitBytesPerMS
						ServiceConfigRow.SystemLimitPercentOfNet = SvrItem.SystemLimitPercentOfNet
						ServiceConfigRow.TimeoutSeconds = SvrItem.TimeoutSeconds
						ServiceConfigRow.TracePath = SvrItem.ServersRow.AgentTracePath
						ServiceConfigRow.VersionMajor = SvrItem.ServersRow.VersionMajor
						ServiceConfigRow.VersionMinor = SvrItem.ServersRow.VersionMinor

						' Rows from NewServiceConfigsRow stay Detached until added, so this adds
						' only newly created rows and not ones found in the table.
						If ServiceConfigRow.RowState = DataRowState.Detached Then
							DBConfig.ServiceConfigs.AddServiceConfigsRow(ServiceConfigRow)
						End If
						' Add throws on a repeated ServerId; each server is visited once in this
						' loop.
						SvrNameSvrConfigIds.Add(SvrItem.ServerId, ServiceConfigRow.ServiceConfigId)

						'listen connections

						For Each AgentCfgItem In SvrItem.AgentConfigs
							' Config items without a backing database row are skipped and do not
							' reach the dataset.
							If AgentCfgItem.AgentConfigsRow IsNot Nothing Then
								Dim rowAgConfigId As Guid = AgentCfgItem.AgentConfigsRow.AgentConfigId
								Dim rowAgentConfig As ValriRiaLib.DBAgentConfig.AgentConfigsRow = DBConfig.AgentConfigs.FindByAgentConfigId(rowAgConfigId)

								If rowAgentConfig Is Nothing Then
									rowAgentConfig = DBConfig.AgentConfigs.NewAgentConfigsRow()
									rowAgentConfig.AgentConfigId = rowAgConfigId
								End If

								rowAgentConfig.AccessName = AgentCfgItem.ListenAccessName
								rowAgentConfig.AlterDate = AgentCfgItem.AgentConfigsRow.AlterDate
								rowAgentConfig.AlterUser = AgentCfgItem.AgentConfigsRow.AlterUser
								rowAgentConfig.BindingType = AgentCfgItem.BindingType
								rowAgentConfig.EncryptionType = AgentCfgItem.EncryptionType
								rowAgentConfig.Flags = AgentCfgItem.Flags
                                rowAgentConfig.LimitBytesPerMS = 0
                                rowAgentConfig.LimitPercentOfNet = 1.0
								rowAgentConfig.PortNumber = AgentCfgItem.PortNumber
								rowAgentConfig.ServiceConfigId = ServiceConfigRow.ServiceConfigId
                                rowAgentConfig.TimeoutSeconds = 0
								' The last config with Primary binding for this server becomes its
								' PrimaryAgentConfig.
								If AgentCfgItem.BindingType = ElvaVo.MFTEnums.BindingTypes.Primary Then
                                    SvrItem.PrimaryAgentConfig = AgentCfgItem
								End If
								If rowAgentConfig.RowState = DataRowState.Detached Then
									DBConfig.AgentConfigs.AddAgentConfigsRow(rowAgentConfig)
								End If
							End If
						Next
					End If
				End If
			Next

			' Marks every row as Unchanged before the connection rows are added.
			DBConfig.AcceptChanges()

			Dim agcons As List(Of SyncSQLDBLib.AgentConnection) = ExecuteLinqQuery(Function() (From s As SyncSQLDBLib.AgentConnection In EntitiesContext.AgentConnections.AsNoTracking).ToList(), "AgentConnectionsList")

			'sync agent connections
			For Each agcon As SyncSQLDBLib.AgentConnection In agcons
				' Guid FirstOrDefault gives Guid.Empty when no service config row has this agent's
				' ServerId. A connection is copied only when its source, destination and routing
				' agents all have rows; otherwise it is left out of the dataset.
				Dim SourceSvcConfigId As Guid = (From s As ServiceConfigsRow In DBConfig.ServiceConfigs Where s.ServerId = agcon.SourceAgentId Select s.ServiceConfigId).FirstOrDefault

				If SourceSvcConfigId <> Guid.Empty Then

                    Dim DestSvcConfigId As Guid = (From s As ServiceConfigsRow In DBConfig.ServiceConfigs Where s.ServerId = agcon.DestAgentId Select s.ServiceConfigId).FirstOrDefault

					If DestSvcConfigId <> Guid.Empty Then

                        Dim RouteSvcConfigId As Guid = (From s As ServiceConfigsRow In DBConfig.ServiceConfigs Where s.ServerId = agcon.RoutingAgentId Select s.ServiceConfigId).FirstOrDefault

						If RouteSvcConfigId <> Guid.Empty Then

							Dim RouteAgentCfgId As Guid = agcon.AgentConfigId
							Dim agcnr As ValriRiaLib.DBAgentConfig.AgentConnectionsRow = DBConfig.AgentConnections.NewAgentConnectionsRow()
							agcnr.AccessName = agcon.AccessName
							agcnr.AlterDate = agcon.AlterDate
							agcnr.BestBytesPerMS = agcon.BestBytesPerMS
							agcnr.Compression = agcon.Compression
							agcnr.ConnectionId = agcon.ConnectionId
							agcnr.DestServiceConfigId = DestSvcConfigId
							agcnr.Flags = agcon.Flags
							agcnr.Latency = agcon.Latency
							agcnr.LimitBytesPerMS = agcon.LimitBytesPerMS
							agcnr.LimitPercentOfNet = agcon.LimitPercentOfNet
							agcnr.PerformanceTestDate = agcon.PerformanceTestDate
							agcnr.Priority = agcon.Priority
							agcnr.RouteAgentConfigId = RouteAgentCfgId
							agcnr.RouteServiceConfigId = RouteSvcConfigId
							agcnr.SendIPAddress = agcon.SendIPAddress
							agcnr.SourceServiceConfigId = SourceSvcConfigId
							agcnr.TimeoutSeconds = agcon.TimeoutSeconds

							DBConfig.AgentConnections.AddAgentConnectionsRow(agcnr)
						End If
					End If
				End If
			Next 'AgentConnectionsRow

			' Accepts the connection rows so the dataset passed on has no pending changes.
			DBConfig.AcceptChanges()

			'create the ValriRia in the ComServiceSet
			If OnlySchedulers Then
				' A scheduler-only build is merged into the existing configuration; a full build
				' replaces the whole dataset.
				Dim validationErrs As List(Of String) = Nothing

				g_ServiceSet.clsValriRia.UpdateConfiguration(DBConfig, validationErrs)
			Else
				g_ServiceSet.clsValriRia.ReplaceDataset(DBConfig)
			End If

			'go through all the services (service sets) so they can get their config word up-to-date
			If LocalServer IsNot Nothing Then
				Dim LocalSvcItem = g_ServiceSet.LocalServiceItem
			End If

			' Copied into a list first, so the loop does not enumerate the service set's own
			' collection while each item refreshes.
			Dim svcColls As New List(Of ComServiceItem)(g_ServiceSet.Values)
			For Each SvcConfig As ComServiceItem In svcColls
				SvcConfig.RefreshComputerConfig()
			Next

		End Using

	Catch ex As Exception
		SPI_AssertErrAttach(ex, "", "")
		Throw
	Finally
		cSPI.MELRADEXExit(TraceId)
	End Try
End Sub

''' <summary>
''' Same lookup as the default ServersById property, so an unknown id also throws.
''' </summary>
Public ReadOnly Property Item(ByVal ServerId As Integer) As MELRADEXServerItem
	Get
		Item = m_ServersById(ServerId)
	End Get
End Property

''' <summary>
''' FromFinalize False selects the full cleanup path below.
''' </summary>
Public Overloads Sub Dispose() Implements IDisposable.Dispose
	Dispose(False)
	GC.SuppressFinalize(Me)
End Sub

''' <summary>
''' Disposes and detaches every cached server and empties both collections. Exceptions are logged
''' and not rethrown, so Dispose itself does not throw.
''' </summary>
Protected Overridable Overloads Sub Dispose(ByVal FromFinalize As Boolean)
	Try
		If FromFinalize Then
			cSPI.cMELRADEXLog.InsertMsg("MELRADEXServerSet.Finalize called", True, True)
		Else 'if not from finalize
			Const METHOD_NAME As String = "MELRADEXServerSet.Dispose"
			Dim TraceId As Integer = cSPI.MELRADEXEnter(METHOD_NAME, EnterExitTraceLevels.Detailed)

			For Each Svr In Servers
				RemoveHandler Svr.GettingServerInfo, AddressOf m_Server_GettingServerInfo
				Svr.Dispose()
			Next

			Servers.Clear()
			m_ServersById.Clear()

			'dispose the ServiceSet if it was NOT passed to the constructor
			If m_LocalAgentSet AndAlso g_ServiceSet IsNot Nothing Then
				' Only a service set that the constructor created itself is disposed; one passed
				' in by the caller is left alive.
				g_ServiceSet.Dispose()
				g_ServiceSet = Nothing
			End If

			_LocalServer = Nothing

			cSPI.MELRADEXExit(TraceId)
		End If

	Catch ex As Exception
		SPI_AssertErrAttach(ex, "", "")
	End Try
End Sub

''' <summary>
''' Find/Load a server (agent) MELRADEXServerItem from the database or from memory.
''' </summary>
''' <param name="ServerName">Server NetBIOS name whose MELRADEXServerItem we want</param>
''' <returns>New or existing MELRADEXServerItem for the server name requested</returns>
Public Function FindServerByName(ByVal ServerName As String) As MELRADEXServerItem
	Dim TraceId As Integer
	FindServerByName = Nothing
	Try
        Const METHOD_NAME As String = "MELRADEXServerSet.FindServerByName"
        TraceId = cSPI.MELRADEXEnter(METHOD_NAME, EnterExitTraceLevels.Detailed)
        cSPI.cMELRADEXLog.InsertMsg(String.Format("Requesting ServerName={0}", ServerName), True, True)
        ' Memory is searched first, ignoring case; the first match wins, so when servers share a
        ' name the earliest in the collection is returned.
        For Each Server In Servers
            If Server.ServerName.Equals(ServerName, StringComparison.InvariantCultureIgnoreCase) Then
                FindServerByName = Server
                cSPI.cMELRADEXLog.InsertMsg("Matched on ServerName", True, True)
                Exit Function
            End If
        Next 'Server

        ' On a miss the database is queried and a found row is added to the cache through
        ' CreateServerItem, so a lookup can grow Servers. Returns Nothing when the name is in
        ' neither.
        Using EntitiesContext As SureSyncEntities = g_SyncDB.CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False)
            Dim Server As Server = ExecuteLinqQuery(Function() (From s As Server In EntitiesContext.Servers.AsNoTracking Where s.ServerName = ServerName Select s).FirstOrDefault(), "ServersRow")
            'if we got this far, it is not memory and we have DB Context
            'if it's not in memory yet, try db again and add if needed
            If Server IsNot Nothing Then FindServerByName = CreateServerItem(Server, True)
        End Using

    Catch ex As Exception
        SPI_AssertErrAttach(ex, "", "")
        Throw
    Finally
        cSPI.MELRADEXExit(TraceId)
    End Try
End Function

''' <summary>
''' Create a new MELRADEXServerItem with the specified row from the database
''' </summary>
''' <param name="ServersRow">Server row from database to reference in the MELRADEXServerItem</param>
''' <param name="IsInDatabase">True if this Server record already exists in the database</param>
''' <returns>A new MELRADEXServerItem based on the ServersRow (and/or DB defaults)</returns>
Public Function CreateServerItem(ByVal ServersRow As SyncSQLDBLib.Server, ByVal IsInDatabase As Boolean) As MELRADEXServerItem
	Dim TraceId As Integer
	Try
		CreateServerItem = Nothing
		Const METHOD_NAME As String = "MELRADEXServerSet.CreateServerItem"
		TraceId = cSPI.MELRADEXEnter(METHOD_NAME, EnterExitTraceLevels.Detailed)

		' The new item is put in both the collection and the dictionary; a duplicate ServerId
		' makes the dictionary Add throw after the item is already in Servers.
		Dim ServerItem As New MELRADEXServerItem(ServersRow, IsInDatabase)
		Servers.Add(ServerItem)
		m_ServersById.Add(ServersRow.ServerId, ServerItem)
		AddHandler ServerItem.GettingServerInfo, AddressOf m_Server_GettingServerInfo
		CreateServerItem = ServerItem

	Catch ex As Exception
		SPI_AssertErrAttach(ex, "", "")
		Throw
	Finally
		cSPI.MELRADEXExit(TraceId)
	End Try
End Function

Public Sub Remove(ByVal ServerId As Integer, Optional ByVal DeleteServerRow As Boolean = False)
    Dim TraceId As Integer
    Try
        Const METHOD_NAME As String = "MELRADEXServerSet.Remove"
        TraceId = cSPI.MELRADEXEnter(METHOD_NAME, EnterExitTraceLevels.Detailed)

        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("ServerId={0}, DeleteServerRow={1}", ServerId, DeleteServerRow), True, True)

        ' Marshals to the dispatcher thread and returns; the real removal runs in the nested call.
        If Dispatcher IsNot Nothing AndAlso Dispatcher.Thread.ManagedThreadId <> Threading.Thread.CurrentThread.ManagedThreadId Then
            Dispatcher.Invoke(Sub() Me.Remove(ServerId, DeleteServerRow))
            Return
        End If

        Dim SvrItem As MELRADEXServerItem = Nothing

        ' An id that is not cached does nothing, and in that case the database row is not deleted
        ' even when DeleteServerRow is True.
        If m_ServersById.TryGetValue(ServerId, SvrItem) Then
            Dim ServerToRemove As MELRADEXServerItem = SvrItem

            m_ServersById.Remove(ServerId)
            Me.Servers.Remove(SvrItem)
            If SvrItem Is _LocalServer Then _LocalServer = Nothing

            ' The row is deleted with a parameterized command through its own context, after the
            ' item has left the cache and before it is disposed.
            If DeleteServerRow Then
                Using edSync As SureSyncEntities = g_SyncDB.CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False)
                    g_SyncDB.ExecuteSqlCommand(edSync, "Delete s From Servers as s Where s.ServerId=@P0 ", ServerId)
                End Using
            End If

            RemoveHandler ServerToRemove.GettingServerInfo, AddressOf m_Server_GettingServerInfo
            ServerToRemove.Dispose()
            ServerToRemove = Nothing
        End If
    Catch ex As Exception
        SPI_AssertErrAttach(ex, "", "")
        Throw
    Finally
        cSPI.MELRADEXExit(TraceId)
    End Try

End Sub

Public Function UpdateDatabase(Optional ByVal EntitiesContext As SureSyncEntities = Nothing) As Boolean
	Dim TraceId As Integer
	Dim LocalEC As Boolean = False 'was the EC set locally just for this method call?
	UpdateDatabase = False
	Try
		Const METHOD_NAME As String = "MELRADEXServerSet.UpdateDatabase"
		TraceId = cSPI.MELRADEXEnter(METHOD_NAME, EnterExitTraceLevels.Detailed)

		' Runs on the dispatcher thread and returns that call's result.
		If Dispatcher IsNot Nothing AndAlso Dispatcher.Thread.ManagedThreadId <> Threading.Thread.CurrentThread.ManagedThreadId Then
            Return Dispatcher.Invoke(Of Boolean)(Function() UpdateDatabase(EntitiesContext))
		End If

		' Builds a full configuration first if the service set has none loaded yet, so the reloads
		' after saving have a dataset to work on.
		If g_ServiceSet.clsValriRia Is Nothing OrElse Not g_ServiceSet.clsValriRia.DBConfigLoaded() Then
			If cSPI.cMELRADEXLog.LogIsActive() Then cSPI.cMELRADEXLog.InsertMsg("Loading the configuration because it is not yet loaded. ", True, True)
			BuildDBConfigDataset(False)
		End If

		' A context created here is marked so the Finally disposes it; a context passed in belongs
		' to the caller.
		If EntitiesContext Is Nothing Then
			EntitiesContext = g_SyncDB.CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False)
			LocalEC = True
		End If

		'NAME IS NOT UNIQUE; THERE CAN BE MULTIPLE SERVERS WITH SAME NAME, JUST DIFFERENT ID
		'DON'T UPDATE SVC CONFIGS HERE BECAUSE YOU DON'T HAVE THE NEW SERVER ID YET
		'instead update ID once you READ them back from db
        Dim ServiceItemsToUpdate As New List(Of String)

		' Each server stages its own pending changes in the context; the name of each server that
		' staged something is kept for the reload after saving.
		For Each Svr In Servers
			If Svr.PrepareForWrite(EntitiesContext) Then
                ServiceItemsToUpdate.Add(Svr.ServerName)
			End If
		Next

		' Nothing staged means no save, no flag reset, and a result of False.
		If ServiceItemsToUpdate.Count = 0 Then Exit Function

		Dim Records As Integer = g_SyncDB.SaveChanges(EntitiesContext)

		'rebuild the ComServiceConfig saving the info that just got saved in the database,
		' so all is up to date
		For Each svcName In ServiceItemsToUpdate
            ' Service items are refreshed after SaveChanges so they see the stored rows, including
            ' ids assigned by the database.
            g_ServiceSet.FindOrCreateServiceItem(svcName, "", ElvaVo.MFTEnums.AgentConfig_Flags.OverwriteUserChanges)
			g_ServiceSet.clsValriRia.ReloadComputerConfig(svcName)
		Next

		' Every server, config and connection has its change flag cleared, including ones that had
		' nothing staged.
		For Each Svr In Servers
			Svr.ServerHasChanges = False

			For Each cfg In Svr.AgentConfigs
				cfg.AgentConfigHasChanges = False
			Next

			For Each Connection In Svr.ConnectionsFromAgent
				Connection.ConnectionHasChanges = False
			Next
		Next
		' True only when SaveChanges reports at least one written record.
		UpdateDatabase = Records > 0

	Catch ex As Exception
		SPI_AssertErrAttach(ex, "", "")
		Throw
	Finally
		If LocalEC Then
			EntitiesContext.Dispose()
			EntitiesContext = Nothing
		End If
		cSPI.MELRADEXExit(TraceId)
	End Try
End Function

''' <summary>
''' This function identifies if any root path uses the agent, leaving out the root path
''' and the relation given to be excluded.
''' </summary>
''' <param name="AgentId">Server Id of Agent to test</param>
''' <returns>True if a root path uses the agent, false if not.</returns>
Public Function IsAgent(ByVal AgentId As Integer, Optional ByVal ExcludeRootPathId As Nullable(Of Guid) = Nothing, Optional ByVal ExcludeRelId As Integer = 0) As Boolean
    Const METHOD_NAME As String = "MELRADEXServerSet.IsAgent"
    Dim TraceId As Integer
    IsAgent = False
    Try
        TraceId = cSPI.MELRADEXEnter(METHOD_NAME, EnterExitTraceLevels.Detailed)
        Using edSync As SureSyncEntities = g_SyncDB.CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False)
            ' Guid.Empty stands for "no root path excluded", so rows whose RootPathId is
            ' Guid.Empty are also excluded.
            Dim ExcludeRootId As Guid = Guid.Empty
            If ExcludeRootPathId.HasValue Then
                ExcludeRootId = ExcludeRootPathId.Value
            End If
            ' The default ExcludeRelId of 0 also drops root paths whose RelationId is 0. The query
            ' yields True per match, and FirstOrDefault gives False when nothing matches.
            IsAgent = ExecuteLinqQuery(Function() (From s As RootPath In edSync.RootPaths Where s.AgentId = AgentId AndAlso (s.RootPathId <> ExcludeRootId) AndAlso (s.RelationId <> ExcludeRelId) Select True).FirstOrDefault(), "IsAgent")
        End Using
    Catch ex As Exception
        SPI_AssertErrAttach(ex, "", "")
        Throw
    End Try
    cSPI.MELRADEXExit(TraceId)
End Function

''' <summary>
''' Parse a path to get its information (PathInfo), taking into account the server name in the path
''' if any, and using the service specified to finish the parsing.
''' </summary>
''' <param name="Path">Path that needs to be parsed</param>
''' <param name="PathInfo">PathInfo structure details to be returned to user function caller</param>
''' <param name="ComService">Com Service Item who's config file to use to parse this information</param>
''' <param name="GetServerName">Flag to request the server name be filled in into the PathInfo instance</param>
''' <param name="SubVariables">Substitute variables using idle and/or local database.</param>
''' <param name="ConvertToUNC">SubVariables should also do UNC conversion for remote paths.</param>
''' <param name="RequireComSvc">True means cannot execute this code unless com svc is specified, to avoid crash.</param>
Public Sub ParsePath(ByVal Path As String, ByRef PathInfo As VelvaTec.MELRADEXPathInfo, ByVal ComService As SPIComServiceSetLib.ComServiceItem, Optional ByVal GetServerName As Boolean = False, Optional ByVal SubVariables As Boolean = True, Optional ByVal ConvertToUNC As Boolean = False, Optional ByVal RequireComSvc As Boolean = True)
    Const METHOD_NAME As String = "MELRADEXServerSet.ParsePath"
    Dim TraceId As Integer
    Dim MachineName As String = ""
    Dim ReslvAddrSvr As Boolean
    Try
        TraceId = cSPI.MELRADEXEnter(METHOD_NAME, EnterExitTraceLevels.Detailed)

        ' Without a com service this throws only when RequireComSvc is True; otherwise parsing
        ' goes on with a plain PathInfo.
        If ComService Is Nothing Then
            If RequireComSvc Then
                Throw New ArgumentNullException(NameOf(ComService))
            End If
        End If

        If Left$(Path, 2) = "\\" Then
            ' For "\\srv\share\x" the next backslash is at 6, so Mid$(Path, 3, 3) gives "srv"; for
            ' "\\srv" with no backslash, the end is Len+1 = 6 and the name is still "srv".
            Dim lngMachnEnd As Integer = InStr(3, Path, "\")
            If lngMachnEnd = 0 Then
                lngMachnEnd = Len(Path) + 1
            End If
            MachineName = Mid$(Path, 3, lngMachnEnd - 3)
        ElseIf Path.ToLower().StartsWith("c:") AndAlso ComService IsNot Nothing Then
            MachineName = ComService.ComServerName
        End If

        ' A machine name that is a known server skips the com service and takes the plain PathInfo
        ' branch; FindServerByName may load that server into the cache as a side effect.
        If Len(MachineName) > 0 AndAlso FindServerByName(MachineName) IsNot Nothing Then
            ReslvAddrSvr = False
            RequireComSvc = False
        End If

        If RequireComSvc Then
            If ComService Is Nothing Then
                Throw New ArgumentNullException(NameOf(ComService))
            End If

            'get the address/account information for this server, no matter what credentials.
            Dim sOneServer As MELRADEXServerItem = FindServerByName(ComService.ComServerName)

            ' Registration values and privileges default to empty or None when the com service's
            ' server is not found.
            Dim AgReg1 As String = ""
            Dim AgReg2 As String = ""
            Dim Privileges As TokenPrivileges = TokenPrivileges.None
            If sOneServer IsNot Nothing Then
                AgReg1 = sOneServer.AgentReg1
                AgReg2 = sOneServer.AgentReg2
                Privileges = sOneServer.PrivilegesNeeded
            End If
            Dim melradexEx As MELRADEXException = Nothing
            PathInfo = ComService.GetFilePathInfo(Path, ReslvAddrSvr, False, False, 0, 0, "", Privileges, AgReg1, AgReg2, melradexEx)

            ' Any error reported through melradexEx is replaced by a plain PathInfo for the
            ' unparsed path instead of being thrown.
            If Not melradexEx Is Nothing Then
                PathInfo = New MELRADEXPathInfo(Path, False, False, 0, False, 0, "")
            End If
        Else
            PathInfo = New MELRADEXPathInfo(Path, False, False, 0, False, 0, "")
        End If

        ' The server name comes from the UNC prefix or the com service's server name; for other
        ' paths it is empty.
        If GetServerName Then
            If Not ReslvAddrSvr Then
                PathInfo.SetServerName(MachineName)
            End If
        End If

    Catch ex As Exception
        SPI_AssertErrAttach(ex, "", "")
        Throw
    Finally
        cSPI.MELRADEXExit(TraceId)
    End Try
End Sub

''' <summary>
''' Shared, so it reads only its arguments and no instance or cached state.
''' </summary>
Public Shared Function Servers_Security2_Calc(ByVal ServerId As Integer, ByVal NetType As Short, ByVal NetSubType As Integer, ByVal DateChecked As Date, ByVal Flags As Integer, ByVal VersionMajor As Integer, ByVal VersionMinor As Integer, ByVal SV_Type As Integer, ByVal SV_Flags As Integer, ByVal LicensedUse As Integer, ByVal ProductUse As Integer) As Integer
	Try
        ' VB applies Mod before + and -, so "17 * ProductUse Mod 13" is (17 * ProductUse) Mod 13,
        ' and Flags, SV_Type and SV_Flags are each reduced before they are added.
        Dim Total As Decimal = ServerId + NetType + NetSubType + 2 * LicensedUse - 17 * ProductUse Mod 13 + Flags Mod 4800 + DateChecked.Year + DateChecked.Month + DateChecked.Day _
                    + VersionMajor + VersionMinor + SV_Type Mod 800 + SV_Flags Mod 613

        ' For a four-digit year, 13 * Year is far below Int32.MaxValue, so the loop body does not
        ' run.
        Dim YearFactor As Decimal = 13 * DateChecked.Year
        While YearFactor > 2147483647
            YearFactor -= 2147483626
        End While
        Total *= (YearFactor Mod 37 + DateChecked.Month)

        Total = Total + (Flags * 3) + (DateChecked.Day * ServerId)
        Total += ((VersionMinor * 4) + (SV_Flags * 7)) \ 3

        ' Reducing modulo 16777216 keeps the final sum well inside Int32, so the CInt below cannot
        ' overflow for non-negative totals.
        Total = Total Mod 16777216

        Servers_Security2_Calc = CInt(Total + 13 + (Total Mod 17))
	Catch ex As Exception
		SPI_AssertErrAttach(ex, "", "")
		Throw
	End Try
End Function

Friend Sub LogEvent(Optional ByVal EventSeverity As LandaRia.MELRADEXBase.EventSeverity = Nothing, Optional ByVal EventCategory As LandaRia.MELRADEXBase.EventCategory = Nothing, Optional ByVal EventDesc As String = "", Optional ByVal FileName As String = "", Optional ByVal ForceEntry As Boolean = False, Optional ByVal AgentName As String = "", Optional ByVal ForceErrUse As Boolean = False, Optional ByVal MELRADEXException As MELRADEXException = Nothing)
	'If the caller did not specifiy a category, inherit it from the exception passed
	If MELRADEXException Is Nothing Then
		' When no exception is passed, a Failure-or-worse severity, or ForceErrUse, picks up the
		' last recorded exception instead.
		If CInt(EventSeverity) >= EventSeverity.Failure OrElse ForceErrUse Then
            MELRADEXException = cSPI.MELRADEXErr_LastException
		End If
	End If
	' A zero severity or category is taken from the exception; values given by the caller are
	' kept.
	If MELRADEXException IsNot Nothing Then
		If EventSeverity = 0 Then EventSeverity = MELRADEXException.EventSeverity
		If EventCategory = 0 Then EventCategory = MELRADEXException.EventCategory
	End If

	RaiseEvent ServerSet_LogEvent(EventSeverity, EventCategory, EventDesc, FileName, ForceEntry, AgentName, MELRADEXException)
End Sub

''' <summary>
''' Assigns the shared cSPI, g_ServerSet, g_SyncDB and g_ServiceSet that every other member uses, so
''' it must complete before any other call.
''' </summary>
Sub New(ByVal clsMELRADEX As MELRADEXBase, ByVal ComServiceSet As ComServiceSet, ByVal cSQLDB As SyncSQLDBLib.SyncSQLDB)
	ConfigTables = New ValriRiaLib.DBAgentConfig
	cSPI = clsMELRADEX
	Dim TraceId As Integer
	Try
		Const METHOD_NAME As String = "MELRADEXServerSet.New"

		TraceId = cSPI.MELRADEXEnter(METHOD_NAME, EnterExitTraceLevels.Detailed)
		cSPI.TraceDLLVersion()
		g_ServerSet = Me

		g_SyncDB = cSQLDB

		g_ServiceSet = ComServiceSet

		' Without a supplied service set, one is built over a new configuration object, and
		' m_LocalAgentSet records that Dispose owns it.
		If g_ServiceSet Is Nothing Then
			m_LocalAgentSet = True
            Dim ComConfig As New ValriRiaLib.ValriRia(cSPI, LandaRia.MELRADEXBase.ProductIds.None)
			g_ServiceSet = New ComServiceSet(cSPI, ComConfig)
		End If

		SPI_MsgToken(5179994158829308045UL, True)

	Catch ex As Exception
		SPI_AssertErrAttach(ex, "", "")
		Throw
	Finally
		cSPI.MELRADEXExit(TraceId)
	End Try
End Sub

''' <summary>
''' Forwards a server item's event as the item's display name; the handler is attached in
''' CreateServerItem and detached wherever an item is removed.
''' </summary>
Private Sub m_Server_GettingServerInfo(ServerItem As MELRADEXServerItem)
	RaiseEvent GettingServerInfo(ServerItem.DisplayName)
End Sub


''' <summary>
''' In order to create a new server entry
''' </summary>
Function CreateNewServersRow(ByVal ServerName As String, ByVal ServerFlags As ElvaVo.SureSyncEnums.ServersFlags) As SyncSQLDBLib.Server

	' The new id is the highest stored ServerId plus 1; an empty Servers table makes
	' FirstOrDefault return 0, so the first id is 1.
	Dim MaxServerId As Integer = 0
	Using EntitiesContext As SureSyncEntities = g_SyncDB.CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False)
		MaxServerId = (From s As Server In EntitiesContext.Servers Order By s.ServerId Descending Select s.ServerId).FirstOrDefault() + 1
	End Using

	' The row is only built and returned; it is not added to any context or saved here.
	Dim NewRow As New SyncSQLDBLib.Server
	With NewRow
		.ServerId = MaxServerId
		.AgentOptions = 0
		.AgentReg1 = ""
		.AgentReg2 = ""
		.AgentTracePath = ""
		.AlterDate = DateTime.UtcNow()
		.AlterUser = SPIStdBaseWLib.SPIBaseW.UserAndMachineNames
		.CertFindType = 7
		.CertMatchValue = ""
		.ClientId = ""
		.DateChecked = MELRADEXBase.DBDateZero
		.DBReg1 = ""
		.DBReg2 = ""
		.DomainName = ""
		.Flags = ServerFlags
		.HasScheduler = False
		.IsEnabled = True
		.LicensedUse = 0
		.MaxDiskBusy = 1.0
		.MaxFileCopies = 0
		.MonitorId = 0
		.NetSubType = 0
		.NetType = 0
		.PriorityAdjust = 0
		.ProductUse = 0
		.Provider = ""
		.SchedBusyProcessId = 0
		.Security = ""
		.Security2 = 0
		.SendIPAddress = ""
		.ServerName = ServerName
		.ServiceConfigFlags = 0
		.ServiceVersion = ""
		.SID = ""
		.StorageAccessName = ""
		.StorageType = SureSyncEnums.SourceAgents1_StorageTypes.None
		.SV_Flags = 0
		.SV_Type = 0
		.SystemLimitBytesPerMS = 0 'no limit
		.SystemLimitPercentOfNet = 1.0
		.TimeoutSeconds = 0
		.VersionMajor = 0
		.VersionMinor = 0
	End With
	CreateNewServersRow = NewRow
End Function

End Class
End Namespace
