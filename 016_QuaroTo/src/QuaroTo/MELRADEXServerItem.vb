' Wraps one row of the Servers table as a bindable item that tracks unsaved edits, holds the
' server's probed system information, and owns the agent listen configurations and outgoing
' connections for that server. ServersRow holds the stored values; m_SvrInfo holds the probed
' ones, which CopySvrInfoToRecord writes into the row. Setters edit the row and call
' OnPropertyChanged, which recomputes ServerHasChanges against a baseline taken by
' SaveOriginalClone. UseServer refreshes the probed values through a ComServiceItem,
' PrepareForWrite queues the row and its children on an Entity Framework context, and
' RejectChanges reloads them.
Imports LandaRia
Imports SyncSQLDBLib
Imports WelreRix
Imports System.Data.Entity
Imports System.Data.Entity.Core.Objects
Imports System.Collections.ObjectModel
Imports System.Threading
Imports System.Security.Cryptography.X509Certificates
Imports SPIStdBaseWLib
Imports System.ComponentModel
Imports SPIComServiceSetLib
Imports System.Text
Imports ElvaVo.MFTEnums

Namespace QuaroTo
''' <summary>
''' Implements INotifyPropertyChanged so that each change flows through OnPropertyChanged, which
''' notifies listeners and refreshes ServerHasChanges. Implements IDisposable to release the license
''' object created in the constructor.
''' </summary>
Public Class MELRADEXServerItem
    Implements IDisposable, INotifyPropertyChanged
    ''' <summary>
    ''' This is an instance field, not a constant. The constructor appends the server id and name,
    ''' for example MELRADEXServerItem[12,FS01], so every MELRADEXEnter trace label and the Finalize
    ''' log entry name the specific server.
    ''' </summary>
    Dim ModuleName As String = "MELRADEXServerItem"
#Region "Members"
    ''' <summary>
    ''' Mirrors ServersRow.ServerId and is set by the ServersRow setter and the Friend ServerId
    ''' setter. The connection query in ConnectionsFromAgent, the reload in RejectChanges and the
    ''' reference checks in DeleteServer all filter on it.
    ''' </summary>
    Private m_ServerId As Integer
    ''' <summary>
    ''' Holds the probed system information for the server. The constructor replaces this default
    ''' instance, the ServersRow setter copies row values into it, and UseServer may replace it
    ''' wholesale with the result of GetServerInfo. CopySvrInfoToRecord writes it back to the row.
    ''' </summary>
    Private m_SvrInfo As New VelvaTec.ServerInfo
    Private m_ServerVoid As Boolean
    ''' <summary>
    ''' Caches the service item that the ComService property resolves lazily. It is set back to
    ''' Nothing when AgentRunning flips, or when DeleteServer removes it from g_ServiceSet, so the
    ''' next read resolves it again.
    ''' </summary>
    Friend m_ComService As SPIComServiceSetLib.ComServiceItem
    Private m_ServerActivated As Boolean = True
    Private m_ActivationChecked As Boolean = True
    Friend cMELRADEXLicense As SPILicenseLib.SPILicense
    ''' <summary>
    ''' Baseline for change detection, taken by SaveOriginalClone. Nothing means the row has no
    ''' stored counterpart yet: ServerHasChanges then reports True and PrepareForWrite adds the row
    ''' instead of updating it.
    ''' </summary>
    Private m_OrigServersRow As Server
    Private _ServersRow As Server
    ''' <summary>
    ''' Listen configurations of this agent. FindOrAddListenPort, AddDefaultListenConnections and
    ''' DeleteAllAgentConfigs change the collection; HasChanges, PrepareForWrite, RejectChanges and
    ''' ToString walk it.
    ''' </summary>
    Private WithEvents _AgentConfigs As New ObservableCollection(Of AgentConfig)
    ''' <summary>
    ''' Backing value for ServerHasChanges. It only counts while a row is present, because the
    ''' getter returns False without one.
    ''' </summary>
    Private _ServerHasChanges As Boolean
#End Region
    ''' <summary>
    ''' Raised by UseServer on the calling thread just before it asks the remote side for server
    ''' information, so listeners can react before the probe starts.
    ''' </summary>
    Public Event GettingServerInfo(ServerItem As MELRADEXServerItem)

    ''' <summary>
    ''' Takes the baseline compared by ServerHasChanges from the row's Clone result and clears the
    ''' change flag. The constructor calls it only for rows already in the database, PrepareForWrite
    ''' calls it after queuing a write, and RejectChanges after reloading.
    ''' </summary>
    Private Sub SaveOriginalClone()
        If _ServersRow Is Nothing Then
            m_OrigServersRow = Nothing
        Else
            m_OrigServersRow = _ServersRow.Clone
        End If
        _ServerHasChanges = False
    End Sub

    ''' <summary>
    ''' Friend row accessor. The setter keeps m_SvrInfo in step with the new row and replaces
    ''' Nothing in SID, DomainName and Provider with empty strings on the row itself, so later
    ''' comparisons and ToUpperInvariant see a value. Assigning Nothing also drops the baseline.
    ''' </summary>
    Friend Property ServersRow() As Server
        Get
            Return _ServersRow
        End Get
        Set(value As Server)
            _ServersRow = value
            If _ServersRow IsNot Nothing Then
                m_ServerId = _ServersRow.ServerId
                With _ServersRow
                    ' Each field is copied only when it differs. The If(..., "") guard lets a null
                    ' name in m_SvrInfo compare as an empty string.
                    If If(m_SvrInfo.ServerName, "") <> .ServerName Then
                        m_SvrInfo.ServerName = .ServerName
                    End If
                    ' SV_Type and SV_Flags are stored as integers on the row and as enums on
                    ' m_SvrInfo, which is why the code converts with CInt and CType in both
                    ' directions.
                    If CInt(m_SvrInfo.SV_Type) <> .SV_Type Then
                        m_SvrInfo.SV_Type = CType(.SV_Type, ElvaVo.WinAPIs.SV_101_TYPES)
                    End If
                    .SID = If(.SID, "")
                    If If(m_SvrInfo.SID, "") <> .SID Then
                        m_SvrInfo.SID = .SID
                    End If
                    .DomainName = If(.DomainName, "")
                    If m_SvrInfo.DomainName <> .DomainName Then
                        m_SvrInfo.DomainName = .DomainName
                    End If
                    .Provider = If(.Provider, "")
                    If m_SvrInfo.Provider <> .Provider Then
                        m_SvrInfo.Provider = .Provider
                    End If
                    If m_SvrInfo.VersionMajor <> .VersionMajor Then
                        m_SvrInfo.VersionMajor = .VersionMajor
                    End If
                    If m_SvrInfo.VersionMinor <> .VersionMinor Then
                        m_SvrInfo.VersionMinor = .VersionMinor
                    End If
                    If m_SvrInfo.NetType <> .NetType Then
                        m_SvrInfo.NetType = CInt(.NetType)
                    End If
                    If CInt(m_SvrInfo.Flags) <> .SV_Flags Then
                        m_SvrInfo.Flags = CType(.SV_Flags, VelvaTec.ServerInfo.MELRADEXServerInfoFlags)
                    End If
                End With
            Else
                m_OrigServersRow = Nothing
            End If
            ' This does not force the flag. The ServerHasChanges setter recomputes it by comparing
            ' the row with the baseline, and it returns True outright when there is no baseline.
            ServerHasChanges = True
        End Set
    End Property

    ''' <summary>
    ''' Raises change notifications for the bound properties after a reload. Each OnPropertyChanged
    ''' call recomputes ServerHasChanges, so the last line clears the flag unconditionally and
    ''' leaves the item marked unchanged.
    ''' </summary>
    Private Sub SignalAllPropertiesChanged()
        OnPropertyChanged("IsVista")
        OnPropertyChanged("ServerType")
        OnPropertyChanged("ServerName")
        OnPropertyChanged("SID")
        OnPropertyChanged("Domain")
        OnPropertyChanged("Provider")
        OnPropertyChanged("OperSysName")
        OnPropertyChanged("AgentRunning")
        OnPropertyChanged("LicensedUse")
        OnPropertyChanged("ProductUse")
        OnPropertyChanged("SystemLimitMbps")
        OnPropertyChanged("SystemLimitPercent")
        OnPropertyChanged("TracePath")
        OnPropertyChanged("ServerVoid")
        OnPropertyChanged("ServerId")
        OnPropertyChanged("AgentRunning")
        OnPropertyChanged("RunsScheduler")
        OnPropertyChanged("TraceDriver")
        OnPropertyChanged("TraceTransmissionHeaders")
        OnPropertyChanged("TraceIOService")
        OnPropertyChanged("TraceJrnlService")
        OnPropertyChanged("TraceStatusService")
        OnPropertyChanged("ServiceVersion")
        OnPropertyChanged("Flags")
        OnPropertyChanged("DiscoverOtherServices")
        OnPropertyChanged("AgentReg1C")
        OnPropertyChanged("AgentReg2C")
        OnPropertyChanged("HasScheduler")
        OnPropertyChanged("SchedBusyProcessId")
        OnPropertyChanged("PathAgentReg1")
        OnPropertyChanged("PathAgentReg2")
        OnPropertyChanged("OperSysName")
        ServerHasChanges = False
    End Sub

    ''' <summary>
    ''' Exception that describes why the server is void. It is set by the ServerVoid setter, by
    ''' UseServer on failure and by the constructor's integrity checks. Those same paths clear it
    ''' when they clear the void state.
    ''' </summary>
    Public ReadOnly Property ServerVoidReason() As MELRADEXException
        Get
            Return _ServerVoidReason
        End Get
    End Property

    Public ReadOnly Property AgentConfigs() As ObservableCollection(Of AgentConfig)
        Get
            Return _AgentConfigs
        End Get
    End Property

    ''' <summary>
    ''' Reading returns False whenever no row is set. Writing False clears the flag. Writing True
    ''' recomputes it instead of forcing it: True when there is no baseline, otherwise True only if
    ''' a listed column differs from the baseline. AlterDate and AlterUser are not in the list, so
    ''' changing only those leaves the flag False.
    ''' </summary>
    Public Property ServerHasChanges() As Boolean
        Get
            If ServersRow Is Nothing Then
                Return False
            Else
                Return _ServerHasChanges
            End If
        End Get
        Set(value As Boolean)
            If value Then
                If ServersRow Is Nothing Then
                    _ServerHasChanges = False
                    Exit Property
                End If
                If m_OrigServersRow Is Nothing Then
                    _ServerHasChanges = True
                    Exit Property
                End If
                ' Example: if only MaxFileCopies moved from 2 to 3 since the baseline, the OrElse
                ' chain stops at that comparison and the flag becomes True. If it was set back to
                ' 2, the whole chain evaluates to False.
                _ServerHasChanges = ServersRow.AgentOptions <> m_OrigServersRow.AgentOptions OrElse
                    ServersRow.AgentReg1 <> m_OrigServersRow.AgentReg1 OrElse
                    ServersRow.AgentReg2 <> m_OrigServersRow.AgentReg2 OrElse
                    ServersRow.AgentTracePath <> m_OrigServersRow.AgentTracePath OrElse
                    ServersRow.CertFindType <> m_OrigServersRow.CertFindType OrElse
                    ServersRow.CertMatchValue <> m_OrigServersRow.CertMatchValue OrElse
                    ServersRow.ClientId <> m_OrigServersRow.ClientId OrElse
                    ServersRow.DateChecked <> m_OrigServersRow.DateChecked OrElse
                    ServersRow.DBReg1 <> m_OrigServersRow.DBReg1 OrElse
                    ServersRow.DBReg2 <> m_OrigServersRow.DBReg2 OrElse
                    ServersRow.DomainName <> m_OrigServersRow.DomainName OrElse
                    ServersRow.Flags <> m_OrigServersRow.Flags OrElse
                    ServersRow.HasScheduler <> m_OrigServersRow.HasScheduler OrElse
                    ServersRow.IsEnabled <> m_OrigServersRow.IsEnabled OrElse
                    ServersRow.LicensedUse <> m_OrigServersRow.LicensedUse OrElse
                    ServersRow.MaxDiskBusy <> m_OrigServersRow.MaxDiskBusy OrElse
                    ServersRow.MaxFileCopies <> m_OrigServersRow.MaxFileCopies OrElse
                    ServersRow.MonitorId <> m_OrigServersRow.MonitorId OrElse
                    ServersRow.NetSubType <> m_OrigServersRow.NetSubType OrElse
                    ServersRow.NetType <> m_OrigServersRow.NetType OrElse
                    ServersRow.PriorityAdjust <> m_OrigServersRow.PriorityAdjust OrElse
                    ServersRow.ProductUse <> m_OrigServersRow.ProductUse OrElse
                    ServersRow.Provider <> m_OrigServersRow.Provider OrElse
                    ServersRow.SchedBusyProcessId <> m_OrigServersRow.SchedBusyProcessId OrElse
                    ServersRow.Security <> m_OrigServersRow.Security OrElse
                    ServersRow.Security2 <> m_OrigServersRow.Security2 OrElse
                    ServersRow.SendIPAddress <> m_OrigServersRow.SendIPAddress OrElse
                    ServersRow.ServerName <> m_OrigServersRow.ServerName OrElse
                    ServersRow.ServiceConfigFlags <> m_OrigServersRow.ServiceConfigFlags OrElse
                    ServersRow.ServiceVersion <> m_OrigServersRow.ServiceVersion OrElse
                    ServersRow.SID <> m_OrigServersRow.SID OrElse
                    ServersRow.StorageAccessName <> m_OrigServersRow.StorageAccessName OrElse
                    ServersRow.StorageType <> m_OrigServersRow.StorageType OrElse
                    ServersRow.SV_Flags <> m_OrigServersRow.SV_Flags OrElse
                    ServersRow.SV_Type <> m_OrigServersRow.SV_Type OrElse
                    ServersRow.SystemLimitBytesPerMS <> m_OrigServersRow.SystemLimitBytesPerMS OrElse
                    ServersRow.SystemLimitPercentOfNet <> m_OrigServersRow.SystemLimitPercentOfNet OrElse
                    ServersRow.TimeoutSeconds <> m_OrigServersRow.TimeoutSeconds OrElse
                    ServersRow.VersionMajor <> m_OrigServersRow.VersionMajor OrElse
                    ServersRow.VersionMinor <> m_OrigServersRow.VersionMinor
            Else
                _ServerHasChanges = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' True if the row, any agent configuration or any outgoing connection reports changes. Reading
    ''' ConnectionsFromAgent here loads the connections from the database on first use, so this
    ''' check can issue a query.
    ''' </summary>
    Public ReadOnly Property HasChanges() As Boolean
        Get
            If _ServersRow Is Nothing Then
                Return False
            ElseIf ServerHasChanges Then
                Return True
            Else
                For Each tAgentConfig As AgentConfig In AgentConfigs
                    If tAgentConfig.AgentConfigHasChanges Then
                        Return True
                    End If
                Next
                For Each tConnection As ConnectionItem In ConnectionsFromAgent
                    If tConnection.ConnectionHasChanges Then
                        Return True
                    End If
                Next
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Optional override for the listen access name used by AddDefaultListenConnections. When it is
    ''' empty or Nothing, ServerName is used.
    ''' </summary>
    Public Property NewServerAccessName As String

    Public Property PrivilegesNeeded As ElvaVo.MELRADEXEnums.TokenPrivileges

    Public Property PrivilegesEnabled As ElvaVo.MELRADEXEnums.TokenPrivileges

    Public Property Volumes As Object

    Public Property ShareSet As Object

    ''' <summary>
    ''' Counts accepted AgentReg2 assignments since the last PrepareForWrite that queued a write.
    ''' The AgentReg2 setter refuses further changes once the count reaches 10.
    ''' </summary>
    Public Property NumPswdChanges As Integer

    Public Property RootRefCount As Integer

    ''' <summary>
    ''' Lazily picks the service item. When this server runs no agent, it uses the local item from
    ''' g_ServiceSet; otherwise it finds or creates one for ServerName with the Listen_Binary flag.
    ''' The result stays cached in m_ComService until AgentRunning changes.
    ''' </summary>
    Public ReadOnly Property ComService() As SPIComServiceSetLib.ComServiceItem
        Get
            If m_ComService Is Nothing Then
                If Not AgentRunning Then
                    m_ComService = g_ServiceSet.LocalServiceItem
                Else
                    m_ComService = g_ServiceSet.FindOrCreateServiceItem(ServerName, "", ElvaVo.MFTEnums.AgentConfig_Flags.Listen_Binary)
                End If
            End If
            Return m_ComService
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String
        Get
            Return ServerName
        End Get
    End Property

    ''' <summary>
    ''' Discards unsaved edits by reloading the row from the database and reverting the child items.
    ''' Without a passed context, it creates a temporary one and disposes it in Finally through rc;
    ''' a passed context stays with the caller. Nothing happens when no row is set.
    ''' </summary>
    Public Sub RejectChanges(ByVal EntitiesContext As SureSyncEntities)
        If _ServersRow IsNot Nothing Then
            Dim hDBContext As Integer
            Dim rc As Boolean = False
            Try
                hDBContext = cSPI.MELRADEXEnter(ModuleName & ".RejectChanges")
                If EntitiesContext Is Nothing Then
                    EntitiesContext = g_SyncDB.CreateDBContext
                    rc = True
                End If
                ' AsNoTracking keeps the reloaded row detached, which matches PrepareForWrite
                ' attaching or adding it itself. The field is assigned directly, bypassing the
                ' ServersRow setter, so m_SvrInfo keeps its probed values. If the row no longer
                ' exists, FirstOrDefault yields Nothing and the baseline becomes Nothing too.
                _ServersRow = EntityHelper.ExecuteLinqQuery(Of Server)(Function() (From s In EntitiesContext.Servers.AsNoTracking Where s.ServerId = Me.ServerId Select s).FirstOrDefault, "_ServersRow")
                ServerHasChanges = False
                ' The reloaded row becomes the new baseline, so ServerHasChanges compares against
                ' the stored state from here on.
                SaveOriginalClone()

                Dim tAgentConfig As AgentConfig
                For Each tAgentConfig In AgentConfigs
                    tAgentConfig.RejectChanges(EntitiesContext)
                Next
                Dim tConnection As ConnectionItem
                For Each tConnection In ConnectionsFromAgent
                    tConnection.RejectChanges(EntitiesContext)
                Next
                ' Dropped, so the lazy getter of ConnectionsFromAgent reloads the saved
                ' connections from the database on the next read.
                _ConnectionsFromAgent = Nothing
                SignalAllPropertiesChanged()
            Catch ex As Exception
                SPI_AssertErrAttach(ex)
                Throw
            Finally
                ' Disposes only a context created in this method; rc stays False for a context
                ' supplied by the caller.
                If rc Then
                    EntitiesContext.Dispose()
                    EntitiesContext = Nothing
                End If
                ' Every method here pairs MELRADEXEnter with MELRADEXExit. Placing the exit in
                ' Finally keeps each pair balanced even when the body throws.
                cSPI.MELRADEXExit(hDBContext)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Queues removal of this server and everything pointing at it in EntitiesContext: its own
    ''' outgoing connections, other servers' connections that use it as source, routing or
    ''' destination agent, its agent configurations, and finally its row. Nothing here calls
    ''' SaveChanges on the context.
    ''' </summary>
    Friend Sub DeleteServer(ByVal EntitiesContext As SureSyncEntities)
        Dim hMELRADEX As Integer
        Try
            hMELRADEX = cSPI.MELRADEXEnter(ModuleName & ".DeleteServer")
            Dim MakeAnotherPass As Boolean = True
            ' Each pass deletes the first connection and leaves the For Each at once, so a
            ' collection is never enumerated after it changes. The loop relies on DeleteConnection
            ' taking the item out of _ConnectionsFromAgent and ends on the first pass that finds
            ' it empty. A Nothing collection means connections were never loaded, so none are
            ' deleted here.
            While MakeAnotherPass
                MakeAnotherPass = False
                If _ConnectionsFromAgent IsNot Nothing Then
                    For Each tAgentConnection As ConnectionItem In _ConnectionsFromAgent
                        tAgentConnection.DeleteConnection(EntitiesContext)
                        MakeAnotherPass = True
                        Exit For
                    Next
                End If
            End While
            ' Walks every server in the set, this one included; reading a server's
            ' ConnectionsFromAgent may load it from the database. Items whose entity is already
            ' marked Deleted in the context are only dropped from that collection. Items
            ' referencing this server are deleted. Either change restarts the scan.
            For Each tServerItem As MELRADEXServerItem In ServerSetGlobals.g_ServerSet.Servers
                MakeAnotherPass = True
                While MakeAnotherPass
                    MakeAnotherPass = False
                    For Each tAgentConnection As ConnectionItem In tServerItem.ConnectionsFromAgent
                        If DirectCast(EntitiesContext, DbContext).Entry(Of AgentConnection)(tAgentConnection.AgentConnectionsRow).State = System.Data.Entity.EntityState.Deleted Then
                            tServerItem.ConnectionsFromAgent.Remove(tAgentConnection)
                            MakeAnotherPass = True
                            Exit For
                        ElseIf tAgentConnection.SourceAgentId = Me.ServerId OrElse tAgentConnection.RoutingAgentId = Me.ServerId OrElse tAgentConnection.DestAgentId = Me.ServerId Then
                            tAgentConnection.DeleteConnection(EntitiesContext)
                            MakeAnotherPass = True
                            Exit For
                        End If
                    Next
                End While
            Next
            ' Takes a snapshot with ToList so DeleteConfig can change AgentConfigs without
            ' breaking the enumeration.
            Dim lAgentConfigs = (From c In AgentConfigs).ToList
            For Each tAgentConfig As AgentConfig In lAgentConfigs
                tAgentConfig.DeleteConfig(EntitiesContext)
            Next

            ' Captures the upper-case name before the row is removed, for comparison with the
            ' cached service item's upper-case name below.
            Dim sServerName As String = ServerName.ToUpperInvariant
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg("Deleting: " & ServersRow.ToString, True)
            End If
            EntitiesContext.Servers.Remove(ServersRow)

            ' The cached service item is removed from g_ServiceSet only when its upper-case name
            ' equals this server's. A cached item belonging to another machine stays in the shared
            ' set.
            If m_ComService IsNot Nothing AndAlso m_ComService.ComServerNameUpper = sServerName Then
                g_ServiceSet.RemoveComServiceItem(m_ComService)
                m_ComService = Nothing
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(hMELRADEX)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one log line naming the server's license class and each licensed product, only when
    ''' logging is active. Example: Flags without Workstation and LicensedUse of SureSync Or Locking
    ''' give "&lt;name&gt; is licensed as a Server for: SureSync, Locking, " with the trailing
    ''' separator included.
    ''' </summary>
    Public Sub TraceLicenses()
        If cSPI.cMELRADEXLog.LogIsActive Then
            Dim sbData As New StringBuilder(1024)
            sbData.Append(ServerName)
            If CBool(Flags And ElvaVo.SureSyncEnums.ServersFlags.Workstation) Then
                sbData.Append(" is licensed as a Workstation for: ")
            Else
                sbData.Append(" is licensed as a Server for: ")
            End If
            If (LicensedUse And ElvaVo.SureSyncEnums.ProductFlags.SureSync) <> 0 Then
                sbData.Append("SureSync, ")
            End If
            If (LicensedUse And ElvaVo.SureSyncEnums.ProductFlags.ComService) <> 0 Then
                sbData.Append("Communications Service, ")
            End If
            If (LicensedUse And ElvaVo.SureSyncEnums.ProductFlags.ArchiveSource) <> 0 Then
                sbData.Append("Archive Source, ")
            End If
            If (LicensedUse And ElvaVo.SureSyncEnums.ProductFlags.MigratePro) <> 0 Then
                sbData.Append("MigratePro, ")
            End If
            If (LicensedUse And ElvaVo.SureSyncEnums.ProductFlags.Locking) <> 0 Then
                sbData.Append("Locking, ")
            End If
            If (LicensedUse And ElvaVo.SureSyncEnums.ProductFlags.SureSyncEndpoint) <> 0 Then
                sbData.Append("SureSync Endpoint, ")
            End If
            If (LicensedUse And ElvaVo.SureSyncEnums.ProductFlags.SQLProtect) <> 0 Then
                sbData.Append("SQL Protect, ")
            End If
            cSPI.cMELRADEXLog.InsertMsg(sbData.ToString, True)
        End If
    End Sub

    Private _ServerVoidReason As MELRADEXException
    ''' <summary>
    ''' The setter acts only on a real change. Going void builds a reason from message 5852 with the
    ''' server name; clearing drops the reason. UseServer and the constructor write m_ServerVoid
    ''' directly instead and set their own reasons.
    ''' </summary>
    Public Property ServerVoid As Boolean
        Get
            Return m_ServerVoid
        End Get
        Set(value As Boolean)
            If Not m_ServerVoid = value Then
                m_ServerVoid = value
                If m_ServerVoid Then
                    _ServerVoidReason = New MELRADEXException(cSPI, Nothing, 0, String.Format(SPI_Msg(5852), Me.ServerName), MELRADEXBase.EventSeverity.Fault, MELRADEXBase.EventCategory.Communication, "")
                Else
                    _ServerVoidReason = Nothing
                End If
                OnPropertyChanged("ServerVoid")
            End If
        End Set
    End Property

    Public ReadOnly Property PlatformId() As Integer
        Get
            Return m_SvrInfo.PlatformID
        End Get
    End Property
    ''' <summary>
    ''' Reads straight from the row, so it throws NullReferenceException while no row is set.
    ''' </summary>
    Public ReadOnly Property ServerName() As String
        Get
            Return ServersRow.ServerName
        End Get
    End Property
    '''     Possible limit: (-) 2,147,483,648 to 2,147,483,647.
    Public Property ServerId() As Integer
        Get
            Return m_ServerId
        End Get
        Friend Set(value As Integer)
            ' The Friend setter keeps m_ServerId and the row's ServerId equal, and it notifies
            ' only when the value changes.
            If m_ServerId <> value Then
                m_ServerId = value
                ServersRow.ServerId = m_ServerId
                OnPropertyChanged("ServerId")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The getter returns the probed SID in upper case and needs it to be non-null; the constructor
    ''' and the ServersRow setter store empty strings rather than Nothing. The setter changes only
    ''' m_SvrInfo, and the row's SID follows on the next CopySvrInfoToRecord.
    ''' </summary>
    Public Property [SID]() As String
        Get
            Return m_SvrInfo.SID.ToUpperInvariant
        End Get
        Friend Set(value As String)
            m_SvrInfo.SID = value
        End Set
    End Property
    Public ReadOnly Property SIDNameUse() As ElvaVo.WinAPIs.SID_NAME_USE
        Get
            Return m_SvrInfo.SIDNameUse
        End Get
    End Property
    ''' <summary>
    ''' Formats the probed version as Major.Minor; for example, 6 and 1 give "6.1".
    ''' </summary>
    Public ReadOnly Property NICMAC() As String
        Get
            Return String.Format("{0}.{1}", m_SvrInfo.VersionMajor, m_SvrInfo.VersionMinor)
        End Get
    End Property
    Public ReadOnly Property VersionMajor() As Integer
        Get
            Return m_SvrInfo.VersionMajor
        End Get
    End Property

    Public ReadOnly Property VersionMinor() As Integer
        Get
            Return m_SvrInfo.VersionMinor
        End Get
    End Property
    ''' <summary>
    ''' Records an OS version in both m_SvrInfo and the row, then recomputes Security2 from the row.
    ''' The version fields must be written first because they are inputs to Servers_Security2_Calc.
    ''' </summary>
    Public Sub SetOSVersion(ByVal VersionMajor As Integer, VersionMinor As Integer)
        Dim hMELRADEX As Integer
        Try
            hMELRADEX = cSPI.MELRADEXEnter(ModuleName & ".SetOSVersion")
            m_SvrInfo.VersionMajor = VersionMajor
            m_SvrInfo.VersionMinor = VersionMinor
            With ServersRow
                .VersionMajor = VersionMajor
                .VersionMinor = VersionMinor
                .Security2 = MELRADEXServerSet.Servers_Security2_Calc(.ServerId, .NetType, .NetSubType, .DateChecked, .Flags, .VersionMajor, .VersionMinor, .SV_Type, .SV_Flags, .LicensedUse, .ProductUse)
            End With
            ' Recomputes the flag against the baseline rather than forcing it to True.
            ServerHasChanges = True
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(hMELRADEX)
        End Try
    End Sub
    Public ReadOnly Property ServerType As ElvaVo.WinAPIs.SV_101_TYPES
        Get
            Return m_SvrInfo.SV_Type
        End Get
    End Property
    Public ReadOnly Property [Comment]() As String
        Get
            Return m_SvrInfo.Comment
        End Get
    End Property
    Public ReadOnly Property Domain() As String
        Get
            Return m_SvrInfo.DomainName
        End Get
    End Property
    Public ReadOnly Property Provider() As String
        Get
            Return m_SvrInfo.Provider
        End Get
    End Property
    Public ReadOnly Property NetType() As Integer
        Get
            Return m_SvrInfo.NetType
        End Get
    End Property
    Public ReadOnly Property ProviderVersion() As Integer
        Get
            Return m_SvrInfo.ProviderVersion
        End Get
    End Property
    Public ReadOnly Property IsWinNT() As Boolean
        Get
            ' Tests bit &H1000 of the probed SV_Type.
            Return (m_SvrInfo.SV_Type And &H1000) <> 0
        End Get
    End Property
    Public ReadOnly Property IsWin2K() As Boolean
        Get
            ' Uses the same SV_Type bit as IsWinNT and also needs VersionMajor of 5 or more. With
            ' the bit set, VersionMajor 6 gives True and VersionMajor 4 gives False.
            Return (m_SvrInfo.SV_Type And &H1000) <> 0 AndAlso m_SvrInfo.VersionMajor >= 5
        End Get
    End Property
    Public ReadOnly Property IsServer() As Boolean
        Get
            ' Tests bit 1 of the probed Flags. OperSysName and the UseServer log pass its negation
            ' to GetOperatingSystemName.
            Return (m_SvrInfo.Flags And 1) <> 0
        End Get
    End Property
    Public ReadOnly Property IsNFSServer() As Boolean
        Get
            ' Keeps only the high 16 bits of NetType, the part that CopySvrInfoToRecord stores as
            ' the row's NetType. The sub-type in the low 16 bits therefore has no effect on the
            ' match against the three listed network types.
            Select Case CType(m_SvrInfo.NetType And &HFFFF0000, ElvaVo.WinAPIs.NetworkTypes)
                Case ElvaVo.WinAPIs.NetworkTypes.WNNC_NET_NFS, ElvaVo.WinAPIs.NetworkTypes.WNNC_NET_Office_Access, ElvaVo.WinAPIs.NetworkTypes.WNNC_NET_Server
                    Return True
            End Select
            Return False
        End Get
    End Property
    Public ReadOnly Property IsFTP() As Boolean
        Get
            ' Unlike the probed properties above, these flag properties read ServersRow.Flags, the
            ' stored row.
            Return CBool(ServersRow.Flags And ElvaVo.SureSyncEnums.ServersFlags.ftp)
        End Get
    End Property
    Public ReadOnly Property IsSyncEndpointClient() As Boolean
        Get
            Return CBool(ServersRow.Flags And ElvaVo.SureSyncEnums.ServersFlags.SyncEndpointClient)
        End Get
    End Property
    Public Property IsSyncEndpointClientEnabled() As Boolean
        Get
            Return CBool(ServersRow.Flags And ElvaVo.SureSyncEnums.ServersFlags.SyncEndpointClientEnabled)
        End Get
        Set(value As Boolean)
            ' The flag setters here share one pattern: build the new mask with Or or And Not,
            ' write it only if it differs, then notify. Example: clearing the bit on a row that
            ' already lacks it finds no difference and raises nothing.
            Dim iFlags As Integer = ServersRow.Flags
            If value Then
                iFlags = iFlags Or ElvaVo.SureSyncEnums.ServersFlags.SyncEndpointClientEnabled
            Else
                iFlags = iFlags And Not ElvaVo.SureSyncEnums.ServersFlags.SyncEndpointClientEnabled
            End If
            If ServersRow.Flags <> iFlags Then
                ServersRow.Flags = iFlags
                OnPropertyChanged("IsSyncEndpointClientEnabled")
            End If
        End Set
    End Property
    Public Property IsLogReceiver() As Boolean
        Get
            Return CBool(ServersRow.Flags And ElvaVo.SureSyncEnums.ServersFlags.LogReceiver)
        End Get
        Set(value As Boolean)
            ' Turning this flag on also clears HasScheduler and then RunsScheduler. The order
            ' matters: while HasScheduler is True, the RunsScheduler getter writes the
            ' RunsScheduler bit back into the row, so HasScheduler has to go first.
            Dim iFlags As Integer = ServersRow.Flags
            If value Then
                iFlags = iFlags Or ElvaVo.SureSyncEnums.ServersFlags.LogReceiver
            Else
                iFlags = iFlags And Not ElvaVo.SureSyncEnums.ServersFlags.LogReceiver
            End If
            If ServersRow.Flags <> iFlags Then
                ServersRow.Flags = iFlags
                If value Then
                    HasScheduler = False
                    RunsScheduler = False
                End If
                OnPropertyChanged("IsLogReceiver")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Tells us if this server is running an Agent config
    ''' </summary>
    Public Property AgentRunning() As Boolean
        Get
            ' The agent state is the ComService bit in the row's ProductUse.
            Return CBool(ServersRow.ProductUse And ElvaVo.SureSyncEnums.ProductFlags.ComService)
        End Get
        Set(ByVal value As Boolean)
            ' Exits early when the bit already matches. Otherwise it toggles the bit through
            ' ProductUse, which also trims LicensedUse. It then drops the cached service item so
            ' ComService re-resolves, and when switching on with no configurations it creates the
            ' two default listen configurations.
            If value Then
                If CBool(ProductUse And ElvaVo.SureSyncEnums.ProductFlags.ComService) = False Then
                    ProductUse = ProductUse Or ElvaVo.SureSyncEnums.ProductFlags.ComService
                Else
                    Exit Property
                End If
            Else
                If CBool(ProductUse And ElvaVo.SureSyncEnums.ProductFlags.ComService) Then
                    ProductUse = ProductUse And Not (ElvaVo.SureSyncEnums.ProductFlags.ComService)
                Else
                    Exit Property
                End If
            End If
            m_ComService = Nothing
            If value AndAlso AgentConfigs.Count = 0 Then
                AddDefaultListenConnections()
            End If
            OnPropertyChanged("AgentRunning")
        End Set
    End Property
    ''' <summary>
    ''' Adds two unsaved agent configurations, both TCP on port 0 with the access name from
    ''' NewServerAccessName or ServerName. The first is flagged Listen_Binary with no encryption;
    ''' the second is flagged Listen_Binary Or Listen and uses the library's default encryption
    ''' type. Nothing here writes them to the database; PrepareForWrite hands each configuration its
    ''' context.
    ''' </summary>
    Friend Sub AddDefaultListenConnections()
        Dim hList As Integer
        Try
            ' Builds the trace label through reflection, giving ModuleName followed by the current
            ' method name.
            hList = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name)
            Dim AccessName As String = ServerName
            If Not String.IsNullOrEmpty(NewServerAccessName) Then
                AccessName = NewServerAccessName
            End If
            Dim cSender As New SyncSQLDBLib.AgentConfig
            With cSender
                .AgentConfigId = System.Guid.NewGuid
                .AgentId = ServerId
                .AlterDate = DateTime.UtcNow
                .AlterUser = SPIBaseW.UserAndMachineNames
                .BindingType = BindingTypes.TCP
                .EncryptionType = EncryptionTypes.None
                .Flags = Agent_ConfigsFlags.Listen_Binary
                .ListenAccessName = AccessName
                .PortNumber = 0
                AgentConfigs.Add(New AgentConfig(Me, cSender, False))
            End With
            Dim cListener As New SyncSQLDBLib.AgentConfig
            With cListener
                .AgentConfigId = System.Guid.NewGuid
                .AgentId = ServerId
                .AlterDate = DateTime.UtcNow
                .AlterUser = SPIBaseW.UserAndMachineNames
                .BindingType = BindingTypes.TCP
                .EncryptionType = CInt(ValriRiaLib.ConnectionConfig.DefaultConfigEncryptionType)
                .Flags = Agent_ConfigsFlags.Listen_Binary Or Agent_ConfigsFlags.Listen
                .ListenAccessName = AccessName
                .PortNumber = 0
                AgentConfigs.Add(New AgentConfig(Me, cListener, False))
            End With
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(hList)
        End Try
    End Sub

    ''' <summary>
    ''' Both accessors keep the rule that a server with HasScheduler set also carries the
    ''' RunsScheduler bit. The getter writes the bit into the row when it is missing, so even
    ''' reading this property, as ToString does, can change ServiceConfigFlags. In the setter the
    ''' first branch wins over value: with HasScheduler True and the bit clear, setting False still
    ''' turns the bit on.
    ''' </summary>
    Public Property RunsScheduler() As Boolean
        Get
            If ServersRow.HasScheduler AndAlso (ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.RunsScheduler) = 0 Then
                ServersRow.ServiceConfigFlags = ServersRow.ServiceConfigFlags Or Server_ServiceConfigsFlags.RunsScheduler
            End If
            Return CBool(ServersRow.ServiceConfigFlags And Server_ServiceConfigsFlags.RunsScheduler)
        End Get
        Set(value As Boolean)
            Dim iFlags As Integer = ServersRow.ServiceConfigFlags
            If ServersRow.HasScheduler AndAlso (iFlags And Server_ServiceConfigsFlags.RunsScheduler) = 0 Then
                iFlags = iFlags Or Server_ServiceConfigsFlags.RunsScheduler
            ElseIf value Then
                iFlags = iFlags Or Server_ServiceConfigsFlags.RunsScheduler
            Else
                iFlags = iFlags And Not Server_ServiceConfigsFlags.RunsScheduler
            End If
            If ServersRow.ServiceConfigFlags <> iFlags Then
                ServersRow.ServiceConfigFlags = iFlags
                OnPropertyChanged("RunsScheduler")
            End If
        End Set
    End Property
    Public ReadOnly Property OptionsText() As String
        Get
            Return String.Format(SPI_Msg(4922), DisplayName)
        End Get
    End Property
    ''' <summary>
    ''' Switching this off also clears the wrap bit unless TraceIOForAllRuleSets is still on.
    ''' Together with the TraceIOServiceWrap and TraceIOForAllRuleSets setters, this keeps the wrap
    ''' bit set only while at least one of the two tracing bits is on.
    ''' </summary>
    Public Property TraceIOService() As Boolean
        Get
            Return CBool(ServersRow.ServiceConfigFlags And ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceIOService)
        End Get
        Set(value As Boolean)
            Dim iValue As Integer = ServersRow.ServiceConfigFlags
            If value Then
                iValue = iValue Or ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceIOService
            Else
                iValue = iValue And Not ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceIOService
                If Not TraceIOForAllRuleSets Then
                    iValue = iValue And Not ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceIOServiceWrap
                End If
            End If
            If iValue <> CInt(ServersRow.ServiceConfigFlags) Then
                ServersRow.ServiceConfigFlags = iValue
                OnPropertyChanged("TraceIOServiceWrap")
                OnPropertyChanged("TraceIOService")
            End If
        End Set
    End Property
    ''' <summary>
    ''' A request to set the wrap bit is silently ignored when neither TraceIOService nor
    ''' TraceIOForAllRuleSets is on; the unchanged mask then raises no notification.
    ''' </summary>
    Public Property TraceIOServiceWrap() As Boolean
        Get
            Return CBool(ServersRow.ServiceConfigFlags And ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceIOServiceWrap)
        End Get
        Set(value As Boolean)
            Dim iValue As Integer = ServersRow.ServiceConfigFlags
            If value Then
                If TraceIOService OrElse TraceIOForAllRuleSets Then
                    iValue = iValue Or ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceIOServiceWrap
                End If
            Else
                iValue = iValue And Not ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceIOServiceWrap
            End If
            If iValue <> CInt(ServersRow.ServiceConfigFlags) Then
                ServersRow.ServiceConfigFlags = iValue
                OnPropertyChanged("TraceIOServiceWrap")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Mirrors TraceIOService: switching off drops the wrap bit unless TraceIOService remains on.
    ''' </summary>
    Public Property TraceIOForAllRuleSets() As Boolean
        Get
            Return CBool(ServersRow.ServiceConfigFlags And ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceIOForAllRuleSets)
        End Get
        Set(value As Boolean)
            Dim iValue1 As Integer = ServersRow.ServiceConfigFlags
            If value Then
                iValue1 = iValue1 Or ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceIOForAllRuleSets
            Else
                iValue1 = iValue1 And Not ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceIOForAllRuleSets
                If Not TraceIOService Then
                    iValue1 = iValue1 And Not ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceIOServiceWrap
                End If
            End If
            If iValue1 <> CInt(ServersRow.ServiceConfigFlags) Then
                ServersRow.ServiceConfigFlags = CType(iValue1, ElvaVo.MFTEnums.Server_ServiceConfigsFlags)
                OnPropertyChanged("TraceIOServiceWrap")
                OnPropertyChanged("TraceIOForAllRuleSets")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Switching off clears TraceJrnlDriver together with TraceJrnlService, because TraceDriver
    ''' sets both at once. It also drops the journal wrap bit unless TraceJournalForAllRuleSets is
    ''' on. Example: with Service, Driver and Wrap set and ForAllRuleSets clear, setting False
    ''' leaves none of the three.
    ''' </summary>
    Public Property TraceJrnlService() As Boolean
        Get
            Return CBool(ServersRow.ServiceConfigFlags And ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceJrnlService)
        End Get
        Set(value As Boolean)
            Dim iValue As Integer = ServersRow.ServiceConfigFlags
            If value Then
                iValue = iValue Or ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceJrnlService
            Else
                iValue = iValue And Not (ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceJrnlDriver Or ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceJrnlService)
                If Not TraceJournalForAllRuleSets Then
                    iValue = iValue And Not ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceJrnlServiceWrap
                End If
            End If
            If iValue <> CInt(ServersRow.ServiceConfigFlags) Then
                ServersRow.ServiceConfigFlags = iValue
                OnPropertyChanged("TraceJrnlService")
                OnPropertyChanged("TraceJrnlServiceWrap")
                OnPropertyChanged("TraceDriver")
            End If
        End Set
    End Property
    ''' <summary>
    ''' As with the I/O trace, the wrap bit is accepted only while TraceJrnlService or
    ''' TraceJournalForAllRuleSets is on; otherwise the request has no effect.
    ''' </summary>
    Public Property TraceJrnlServiceWrap() As Boolean
        Get
            Return CBool(ServersRow.ServiceConfigFlags And ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceJrnlServiceWrap)
        End Get
        Set(value As Boolean)
            Dim iValue As Integer = ServersRow.ServiceConfigFlags
            If value Then
                If TraceJrnlService OrElse TraceJournalForAllRuleSets Then
                    iValue = iValue Or ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceJrnlServiceWrap
                End If
            Else
                iValue = iValue And Not ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceJrnlServiceWrap
            End If
            If iValue <> CInt(ServersRow.ServiceConfigFlags) Then
                ServersRow.ServiceConfigFlags = iValue
                OnPropertyChanged("TraceJrnlServiceWrap")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Switching off drops the journal wrap bit unless TraceJrnlService is still on, which keeps
    ''' the same rule as the I/O trace group.
    ''' </summary>
    Public Property TraceJournalForAllRuleSets() As Boolean
        Get
            Return CBool(ServersRow.ServiceConfigFlags And ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceJrnlForAllRuleSets)
        End Get
        Set(value As Boolean)
            Dim iValue1 As Integer = ServersRow.ServiceConfigFlags
            If value Then
                iValue1 = iValue1 Or ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceJrnlForAllRuleSets
            Else
                iValue1 = iValue1 And Not ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceJrnlForAllRuleSets
                If Not TraceJrnlService Then
                    iValue1 = iValue1 And Not ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceJrnlServiceWrap
                End If
            End If
            If iValue1 <> CInt(ServersRow.ServiceConfigFlags) Then
                ServersRow.ServiceConfigFlags = CType(iValue1, ElvaVo.MFTEnums.Server_ServiceConfigsFlags)
                OnPropertyChanged("TraceJrnlServiceWrap")
                OnPropertyChanged("TraceJournalForAllRuleSets")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Setting the driver bit also sets TraceJrnlService, so the driver is never traced without the
    ''' service. Clearing the driver bit leaves the service bit alone.
    ''' </summary>
    Public Property TraceDriver() As Boolean
        Get
            Return CBool(ServersRow.ServiceConfigFlags And ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceJrnlDriver)
        End Get
        Set(value As Boolean)
            Dim iValue As Integer = ServersRow.ServiceConfigFlags
            If value Then
                iValue = iValue Or ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceJrnlDriver Or ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceJrnlService
            Else
                iValue = iValue And Not ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceJrnlDriver
            End If
            If iValue <> CInt(ServersRow.ServiceConfigFlags) Then
                ServersRow.ServiceConfigFlags = iValue
                OnPropertyChanged("TraceJrnlService")
                OnPropertyChanged("TraceDriver")
            End If
        End Set
    End Property
    Public Property TraceTransmissionHeaders() As Boolean
        Get
            ' Backed by the TraceJrnlDriver2 bit of ServiceConfigFlags.
            Return CBool(ServersRow.ServiceConfigFlags And ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceJrnlDriver2)
        End Get
        Set(value As Boolean)
            Dim iValue As Integer = ServersRow.ServiceConfigFlags
            If value Then
                iValue = iValue Or ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceJrnlDriver2
            Else
                iValue = iValue And Not ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceJrnlDriver2
            End If
            If iValue <> CInt(ServersRow.ServiceConfigFlags) Then
                ServersRow.ServiceConfigFlags = iValue
                OnPropertyChanged("TraceTransmissionHeaders")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Clearing the status trace also clears its wrap bit, and TraceStatusServiceWrap sets the
    ''' status bit when switched on. Through these setters, the wrap bit therefore never stands
    ''' alone.
    ''' </summary>
    Public Property TraceStatusService() As Boolean
        Get
            Return CBool(ServersRow.ServiceConfigFlags And ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceStatusService)
        End Get
        Set(value As Boolean)
            Dim iValue As Integer = ServersRow.ServiceConfigFlags
            If value Then
                iValue = iValue Or ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceStatusService
            Else
                iValue = iValue And Not (ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceStatusService Or ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceStatusServiceWrap)
            End If
            If iValue <> CInt(ServersRow.ServiceConfigFlags) Then
                ServersRow.ServiceConfigFlags = iValue
                OnPropertyChanged("TraceStatusService")
                OnPropertyChanged("TraceStatusServiceWrap")
            End If
        End Set
    End Property
    Public Property TraceStatusServiceWrap() As Boolean
        Get
            Return CBool(ServersRow.ServiceConfigFlags And ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceStatusServiceWrap)
        End Get
        Set(value As Boolean)
            Dim iValue As Integer = ServersRow.ServiceConfigFlags
            If value Then
                iValue = iValue Or ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceStatusServiceWrap Or ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceStatusService
            Else
                iValue = iValue And Not ElvaVo.MFTEnums.Server_ServiceConfigsFlags.TraceStatusServiceWrap
            End If
            If iValue <> CInt(ServersRow.ServiceConfigFlags) Then
                ServersRow.ServiceConfigFlags = iValue
                OnPropertyChanged("TraceStatusService")
                OnPropertyChanged("TraceStatusServiceWrap")
            End If
        End Set
    End Property
    Public Property OpenHandlesOnLockedReplicaFiles() As Boolean
        Get
            Return CBool(ServersRow.ServiceConfigFlags And ElvaVo.MFTEnums.Server_ServiceConfigsFlags.OpenHandlesOnLockedReplicaFiles)
        End Get
        Set(value As Boolean)
            Dim iValue As Integer = ServersRow.ServiceConfigFlags
            If value Then
                iValue = iValue Or ElvaVo.MFTEnums.Server_ServiceConfigsFlags.OpenHandlesOnLockedReplicaFiles
            Else
                iValue = iValue And Not ElvaVo.MFTEnums.Server_ServiceConfigsFlags.OpenHandlesOnLockedReplicaFiles
            End If
            If iValue <> CInt(ServersRow.ServiceConfigFlags) Then
                ServersRow.ServiceConfigFlags = iValue
                OnPropertyChanged("OpenHandlesOnLockedReplicaFiles")
            End If
        End Set
    End Property
    Public Property AgentTracePath() As String
        Get
            Return ServersRow.AgentTracePath
        End Get
        Set(value As String)
            If Not value = ServersRow.AgentTracePath Then
                ServersRow.AgentTracePath = value
                OnPropertyChanged("AgentTracePath")
            End If
        End Set
    End Property
    Public Property AlterUser() As String
        Get
            Return ServersRow.AlterUser
        End Get
        Set(value As String)
            ' Nothing becomes an empty string and surrounding blanks are trimmed before the
            ' comparison, so " admin " and "admin" count as the same value.
            value = Trim(If(value, ""))
            If Not value = ServersRow.AlterUser Then
                ServersRow.AlterUser = value
                OnPropertyChanged("AlterUser")
            End If
        End Set
    End Property
    '''     Possible limit: (-) 2,147,483,648 to 2,147,483,647.
    Dim _AgentOptions As Integer
    Public Property AgentOptions() As Integer
        Get
            Return _AgentOptions
        End Get
        Set(value As Integer)
            _AgentOptions = value
        End Set
    End Property
    Public Property CertFindType As X509FindType
        Get
            ' Stored as an integer in the row and exposed as the .NET X509FindType enum.
            Return CType(ServersRow.CertFindType, X509FindType)
        End Get
        Set(v As X509FindType)
            If CInt(v) <> ServersRow.CertFindType Then
                ServersRow.CertFindType = CInt(v)
                OnPropertyChanged("CertFindType")
            End If
        End Set
    End Property

    Public Property CertMatchValue As String
        Get
            Return ServersRow.CertMatchValue
        End Get
        Set(v As String)
            If v <> ServersRow.CertMatchValue Then
                ServersRow.CertMatchValue = v
                OnPropertyChanged("CertMatchValue")
            End If
        End Set
    End Property

    Public Property MaxDiskBusy() As Single
        Get
            Return ServersRow.MaxDiskBusy
        End Get
        Set(value As Single)
            If value <> ServersRow.MaxDiskBusy Then
                ServersRow.MaxDiskBusy = value
                OnPropertyChanged("MaxDiskBusy")
            End If
        End Set
    End Property
    '''     Possible limit: (-) 32,768 to 32,767.
    Public Property MaxFileCopies() As Short
        Get
            Return ServersRow.MaxFileCopies
        End Get
        Set(value As Short)
            If value <> ServersRow.MaxFileCopies Then
                ServersRow.MaxFileCopies = value
                OnPropertyChanged("MaxFileCopies")
            End If
        End Set
    End Property
    '''     Possible limit: (-) 32,768 to 32,767.
    Public Property PriorityAdjust() As Short
        Get
            Return ServersRow.PriorityAdjust
        End Get
        Set(value As Short)
            If value <> ServersRow.PriorityAdjust Then
                ServersRow.PriorityAdjust = value
                OnPropertyChanged("PriorityAdjust")
            End If
        End Set
    End Property
    Public Property AlterDate() As Date
        Get
            Return ServersRow.AlterDate
        End Get
        Set(ByVal value As Date)
            ' Unlike most setters here, this one skips OnPropertyChanged and sets ServerHasChanges
            ' directly. AlterDate is not among the compared columns, so this recompute alone does
            ' not turn the flag on.
            If value <> ServersRow.AlterDate Then
                ServersRow.AlterDate = value
                ServerHasChanges = True
            End If
        End Set
    End Property
    Public Property SendIPAddresses() As String
        Get
            Return ServersRow.SendIPAddress
        End Get
        Set(value As String)
            ' Nothing becomes an empty string and every space is removed, so "a, b" is stored as
            ' "a,b". The outer If maps a Nothing result from Replace to an empty string.
            value = If(Replace(If(value, ""), " ", ""), "")
            If Not value = ServersRow.SendIPAddress Then
                ServersRow.SendIPAddress = value
                OnPropertyChanged("SendIPAddresses")
            End If
        End Set
    End Property
    Public Property ServiceVersion() As String
        Get
            Return ServersRow.ServiceVersion
        End Get
        Set(value As String)
            ' Also notifies OperSysName, because that text appends the service version.
            If value <> ServersRow.ServiceVersion Then
                ServersRow.ServiceVersion = value
                OnPropertyChanged("ServiceVersion")
                OnPropertyChanged("OperSysName")
            End If
        End Set
    End Property
    Public Property Flags() As ElvaVo.SureSyncEnums.ServersFlags
        Get
            Return CType(ServersRow.Flags, ElvaVo.SureSyncEnums.ServersFlags)
        End Get
        Set(ByVal value As ElvaVo.SureSyncEnums.ServersFlags)
            ' Also notifies OperSysName, whose text depends on the RUsn7Period flag.
            If ServersRow.Flags <> CInt(value) Then
                ServersRow.Flags = CInt(value)
                OnPropertyChanged("Flags")
                OnPropertyChanged("OperSysName")
            End If
        End Set
    End Property
    Public Property LicensedUse() As ElvaVo.SureSyncEnums.ProductFlags
        Get
            Return CType(ServersRow.LicensedUse, ElvaVo.SureSyncEnums.ProductFlags)
        End Get
        Set(ByVal value As ElvaVo.SureSyncEnums.ProductFlags)
            If ServersRow.LicensedUse <> CInt(value) Then
                ServersRow.LicensedUse = CInt(value)
                OnPropertyChanged("LicensedUse")
            End If
        End Set
    End Property
    Public Property ProductUse() As ElvaVo.SureSyncEnums.ProductFlags
        Get
            Return CType(ServersRow.ProductUse, ElvaVo.SureSyncEnums.ProductFlags)
        End Get
        Set(ByVal value As ElvaVo.SureSyncEnums.ProductFlags)
            ' Example: LicensedUse of SureSync Or Locking, with ProductUse set to SureSync, leaves
            ' LicensedUse at SureSync alone, because the And keeps only bits present in both.
            If ServersRow.ProductUse <> CInt(value) Then
                ServersRow.ProductUse = CInt(value)
                'make sure we don't make the matching LicensedUse flag on until its on in LicensedUse
                LicensedUse = LicensedUse And value
                OnPropertyChanged("ProductUse")
            End If
        End Set
    End Property
    Public Property DiscoverOtherServices As Boolean
        Get
            Return CBool(ServersRow.ServiceConfigFlags And ElvaVo.MFTEnums.Server_ServiceConfigsFlags.DiscoverOtherServices)
        End Get
        Set(v As Boolean)
            Dim i As ElvaVo.MFTEnums.Server_ServiceConfigsFlags = CType(ServersRow.ServiceConfigFlags, ElvaVo.MFTEnums.Server_ServiceConfigsFlags)
            If v Then
                i = i Or ElvaVo.MFTEnums.Server_ServiceConfigsFlags.DiscoverOtherServices
            Else
                i = i And Not ElvaVo.MFTEnums.Server_ServiceConfigsFlags.DiscoverOtherServices
            End If
            If CInt(i) <> ServersRow.ServiceConfigFlags Then
                ServersRow.ServiceConfigFlags = CInt(i)
                OnPropertyChanged("DiscoverOtherServices")
            End If
        End Set
    End Property
    Public Property SystemLimitBytesPerMS() As Single
        Get
            Return ServersRow.SystemLimitBytesPerMS
        End Get
        Set(value As Single)
            ' Notifies SystemLimitMbps, the derived view of this stored value.
            If value <> ServersRow.SystemLimitBytesPerMS Then
                ServersRow.SystemLimitBytesPerMS = value
                OnPropertyChanged("SystemLimitMbps")
            End If
        End Set
    End Property
    Public Property SystemLimitPercentOfNet() As Single
        Get
            Return ServersRow.SystemLimitPercentOfNet
        End Get
        Set(value As Single)
            If value <> ServersRow.SystemLimitPercentOfNet Then
                ServersRow.SystemLimitPercentOfNet = value
                OnPropertyChanged("SystemLimitPercent")
            End If
        End Set
    End Property
    Public Property SystemLimitMbps() As Double
        Get
            ' Converts bytes per millisecond to megabits per second by multiplying by 8 bits and
            ' dividing by 1000. Example: 125 bytes/ms reads as 125 × 8 / 1000 = 1.0 Mbps, and
            ' setting 1.0 stores 1.0 × 1000 / 8 = 125. The setter compares after rounding to
            ' Single, so a value that rounds to the stored one raises nothing.
            Return ServersRow.SystemLimitBytesPerMS * 8.0F / 1000.0F
        End Get
        Set(value As Double)
            Dim sSystemLimitBytesPerMS As Single = CSng(value * 1000.0# / 8.0#)
            If sSystemLimitBytesPerMS <> ServersRow.SystemLimitBytesPerMS Then
                ServersRow.SystemLimitBytesPerMS = sSystemLimitBytesPerMS
                OnPropertyChanged("SystemLimitMbps")
            End If
        End Set
    End Property

    '''     Possible limit: (-) 32,768 to 32,767.
    Public Property TimeoutSeconds() As Short
        Get
            Return ServersRow.TimeoutSeconds
        End Get
        Set(value As Short)
            If value <> ServersRow.TimeoutSeconds Then
                ServersRow.TimeoutSeconds = value
                OnPropertyChanged("TimeoutSeconds")
            End If
        End Set
    End Property
    Public Property SystemLimitPercent() As Double
        Get
            ' Percent view of the stored fraction: 0.25 reads as 25, and setting 25 stores 25 /
            ' 100 = 0.25.
            Return ServersRow.SystemLimitPercentOfNet * 100
        End Get
        Set(value As Double)
            Dim sSystemLimitPercentOfNet As Single = CSng(value / 100.0#)
            If sSystemLimitPercentOfNet <> ServersRow.SystemLimitPercentOfNet Then
                ServersRow.SystemLimitPercentOfNet = sSystemLimitPercentOfNet
                OnPropertyChanged("SystemLimitPercent")
            End If
        End Set
    End Property
#Region "ConfigResults"

    Public ReadOnly Property AgentAccessName As String
        Get
            ' Uses the primary configuration's listen name when one is set, else ServerName.
            ' FindOrAddListenPort uses this as its default access name.
            If PrimaryAgentConfig Is Nothing Then
                Return ServerName
            Else
                Return PrimaryAgentConfig.ListenAccessName
            End If
        End Get
    End Property
    Private _PrimaryAgentConfig As AgentConfig
    Public Property PrimaryAgentConfig() As AgentConfig
        Get
            Return _PrimaryAgentConfig
        End Get
        Set(v As AgentConfig)
            _PrimaryAgentConfig = v
        End Set
    End Property
    Public Property AgentReg1() As String
        Get
            ' Reads as empty while no agent runs. The setter clears the cached AgentReg1S so the
            ' next read processes the new value.
            If Not AgentRunning Then
                Return ""
            End If
            Return ServersRow.AgentReg1
        End Get
        Set(ByVal value As String)
            If Not ServersRow.AgentReg1 = value Then
                ServersRow.AgentReg1 = value
                _AgentReg1S = Nothing
                ServerHasChanges = True
            End If
        End Set
    End Property
    Dim _AgentReg1S As String
    Public ReadOnly Property AgentReg1S() As String
        Get
            ' Caches the result of ComService.ProcessValue on AgentReg1; both the AgentReg1 and
            ' AgentReg1C setters reset the cache.
            If _AgentReg1S Is Nothing Then
                _AgentReg1S = ComService.ProcessValue(AgentReg1)
            End If
            Return _AgentReg1S
        End Get
    End Property
    Public Property AgentReg1C() As String
        Get
            ' Returns the value translated with key 1. It returns empty when no agent runs, when
            ' the stored value begins with *7, or when translation fails; failures go through
            ' SPI_AssertErrAttach instead of being thrown.
            If Not AgentRunning Then
                Return ""
            End If
            If ServersRow.AgentReg1.StartsWith("*7") Then
                Return ""
            Else
                Try
                    Return SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(ServersRow.AgentReg1, 1)
                Catch ex As Exception
                    SPI_AssertErrAttach(ex)
                    Return ""
                End Try
            End If
        End Get
        Set(ByVal value As String)
            ' A stored value beginning with *7 is always replaced by the translated input, without
            ' any comparison.
            If Len(ServersRow.AgentReg1) > 0 AndAlso ServersRow.AgentReg1.StartsWith("*7") Then
                ServersRow.AgentReg1 = SPILicenseLib.SPICrypto.Symmetric.TranslateTo(value, 1)
                _AgentReg1S = Nothing
                OnPropertyChanged("AgentReg1C")
                Exit Property
            End If
            Dim s1 As String = ""
            Try
                s1 = SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(ServersRow.AgentReg1, 1)
            Catch ex As Exception
                'ignore error
            End Try
            ' Otherwise the row is rewritten when the input differs from the current translation,
            ' or when the stored value does not begin with *8. Only an equal input on a *8 value
            ' leaves the row as it is. A failed TranslateFrom leaves s1 empty, so any non-empty
            ' input then counts as different.
            If value <> s1 OrElse Not ServersRow.AgentReg1.StartsWith("*8") Then
                ServersRow.AgentReg1 = SPILicenseLib.SPICrypto.Symmetric.TranslateTo(value, 1)
                _AgentReg1S = Nothing
                OnPropertyChanged("AgentReg1C")
            End If
        End Set
    End Property

    Public Property AgentReg2() As String
        Get
            If Not AgentRunning Then
                Return ""
            End If
            Return ServersRow.AgentReg2
        End Get
        Set(ByVal value As String)
            ' Accepts at most 10 changes between writes. With NumPswdChanges at 10, an 11th
            ' different value is silently dropped until PrepareForWrite resets the counter.
            If Not ServersRow.AgentReg2 = value AndAlso NumPswdChanges < 10 Then
                ServersRow.AgentReg2 = value
                NumPswdChanges += 1
                ServerHasChanges = True
            End If
        End Set
    End Property
    Public ReadOnly Property AgentReg2S() As String
        Get
            ' Not cached, unlike AgentReg1S: each read calls ProcessValue again.
            Return ComService.ProcessValue(AgentReg2)
        End Get
    End Property

    Public Property AgentReg2C() As String
        Get
            If Not AgentRunning Then
                Return ""
            End If
            ' Uses the same scheme as AgentReg1C with key 2, except that the setter has no
            ' processed-value cache to clear.
            If ServersRow.AgentReg2.StartsWith("*7") Then
                Return ""
            Else
                Try
                    Return SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(ServersRow.AgentReg2, 2)
                Catch ex As Exception
                    SPI_AssertErrAttach(ex)
                    Return ""
                End Try
            End If
        End Get
        Set(ByVal value As String)
            If Len(ServersRow.AgentReg2) > 0 AndAlso ServersRow.AgentReg2.StartsWith("*7") Then
                ServersRow.AgentReg2 = SPILicenseLib.SPICrypto.Symmetric.TranslateTo(value, 2)
                OnPropertyChanged("AgentReg2C")
                Exit Property
            End If
            Dim s2 As String = ""
            Try
                s2 = SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(ServersRow.AgentReg2, 2)
            Catch ex As Exception
                'ignore error
            End Try
            If value <> s2 OrElse Not ServersRow.AgentReg2.StartsWith("*8") Then
                ServersRow.AgentReg2 = SPILicenseLib.SPICrypto.Symmetric.TranslateTo(value, 2)
                OnPropertyChanged("AgentReg2C")
            End If
        End Set
    End Property
    Public Property HasScheduler() As Boolean
        Get
            Return ServersRow.HasScheduler
        End Get
        Set(value As Boolean)
            ' Turning this on also sets the RunsScheduler bit if it is missing, matching the rule
            ' RunsScheduler enforces. Turning it off leaves that bit alone.
            If ServersRow.HasScheduler <> value Then
                ServersRow.HasScheduler = value
                If ServersRow.HasScheduler AndAlso (ServersRow.ServiceConfigFlags And ElvaVo.MFTEnums.Server_ServiceConfigsFlags.RunsScheduler) = 0 Then
                    ServersRow.ServiceConfigFlags = ServersRow.ServiceConfigFlags Or ElvaVo.MFTEnums.Server_ServiceConfigsFlags.RunsScheduler
                    OnPropertyChanged("RunsScheduler")
                End If
                OnPropertyChanged("HasScheduler")
            End If
        End Set
    End Property
    Public Property SchedBusyProcessId() As Integer
        Get
            Return ServersRow.SchedBusyProcessId
        End Get
        Set(value As Integer)
            If ServersRow.SchedBusyProcessId <> value Then
                ServersRow.SchedBusyProcessId = value
                OnPropertyChanged("SchedBusyProcessId")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Force a new ServerInfo to be fetched next time we want access via the UseServer call.
    ''' </summary>
    Public Sub ForceNewServerInfo()
        ' Zeroing SV_Type is what UseServer tests when deciding on a fresh probe. It also makes
        ' OperSysName fall back to message 4924.
        Dim hMELRADEX As Integer
        Try
            hMELRADEX = cSPI.MELRADEXEnter(ModuleName & ".ForceNewServerInfo")
            'want to make sure OS Name is blank when we do a redo of the info
            m_SvrInfo.SV_Type = CType(0, ElvaVo.WinAPIs.SV_101_TYPES)
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(hMELRADEX)
        End Try
    End Sub
    ''' <summary>
    ''' Refreshes the probed server information when needed and reports whether key values changed.
    ''' It returns True when SV_Type, SID, the row's Flags or Security2 differ from their values
    ''' before the probe; it returns False when no probe ran. Failures are not thrown but mark the
    ''' server void. Inside this method the parameter shadows the ComService property.
    ''' </summary>
    Public Function UseServer(ComService As ComServiceItem) As Boolean
        ' A Static local in an instance method, so each server item keeps its own value across
        ' calls. It holds the time the current re-check window opened.
        Static DateForConfirmInActive As Date = MELRADEXBase.DBDateZero
        Dim ReturnValue As Boolean
        Dim hUseServer As Integer
        ' Today is a UTC date, compared below against DateChecked plus six months.
        Dim Today As Date = DateTime.UtcNow.Date
        Try
            hUseServer = cSPI.MELRADEXEnter(ModuleName & ".UseServer")
            'if not used for a long time, must determine if still OK
            If (ServersRow.Flags And ElvaVo.SureSyncEnums.ServersFlags.ftp) <> 0 AndAlso Me.AgentRunning AndAlso (Not ComService Is Nothing) Then
                ServersRow.Flags = ServersRow.Flags And Not ElvaVo.SureSyncEnums.ServersFlags.ftp
                m_SvrInfo.SV_Type = CType(0, ElvaVo.WinAPIs.SV_101_TYPES)
            End If
            Dim DoInfoRecheck As Boolean = m_SvrInfo.SV_Type = 0
            ' Without a user interface, stale information is re-checked too. A DateChecked older
            ' than six months triggers a probe on the first such call, which records the time, and
            ' on later calls within 10 seconds of it. Example: if DateChecked is still old, a call
            ' 5 seconds later probes again and a call 20 seconds later does not.
            If Not DoInfoRecheck AndAlso cSPI.NoUserInterface Then
                '1.10 status engine test
                DoInfoRecheck = ServersRow.DateChecked.AddMonths(6) < Today AndAlso (DateForConfirmInActive = MELRADEXBase.DBDateZero OrElse System.DateTime.UtcNow() < DateForConfirmInActive.AddSeconds(10))
                If DoInfoRecheck AndAlso DateForConfirmInActive = MELRADEXBase.DBDateZero Then
                    DateForConfirmInActive = System.DateTime.UtcNow()
                End If
            End If
            If DoInfoRecheck Then
                ' Clears the void state and snapshots the four values compared at the end for the
                ' return value. ServerRecReChecks counts probes across the whole server set.
                m_ServerVoid = False
                _ServerVoidReason = Nothing
                Dim iSV_Type As ElvaVo.WinAPIs.SV_101_TYPES = m_SvrInfo.SV_Type
                Dim sSID As String = m_SvrInfo.SID
                Dim iServersFlags As Integer = ServersRow.Flags
                Dim iServersSecurity2 As Integer = ServersRow.Security2
                ServerSetGlobals.g_ServerSet.ServerRecReChecks += 1
                ' FTP servers are not probed; fixed values with provider FTP are written instead.
                If (ServersRow.Flags And ElvaVo.SureSyncEnums.ServersFlags.ftp) <> 0 Then
                    With m_SvrInfo
                        .SV_Type = ElvaVo.WinAPIs.SV_101_TYPES.ftp
                        .VersionMajor = 0
                        .VersionMinor = 0
                        .SID = ""
                        .DomainName = ""
                        .Provider = "FTP"
                        .NetType = False
                        .Flags = VelvaTec.ServerInfo.MELRADEXServerInfoFlags.MELRADEX_Server_Info_Flag_None
                    End With
                    ServersRow.DateChecked = DateTime.UtcNow
                    CopySvrInfoToRecord()
                Else
                    'raise event to let UI side know
                    RaiseEvent GettingServerInfo(Me)
                    ' Credentials come from this server when it runs an agent; otherwise they come
                    ' from the server item named after the passed service item's machine. That
                    ' item's ComService property decides whether file I/O is connected, but the
                    ' probe always goes through the passed ComService.
                    Dim tServerItem As MELRADEXServerItem = Me
                    If Not Me.AgentRunning Then
                        tServerItem = g_ServerSet.FindServerByName(ComService.MachineName.ComputerName)
                    End If
                    If tServerItem.ComService.FileIOConnected Then
                        Dim ComErrorInfo As MELRADEXException = Nothing
                        Dim tServerInfo As VelvaTec.ServerInfo = ComService.GetServerInfo(ServerName, _
                                                                                      tServerItem.AgentReg1, tServerItem.AgentReg2, _
                                                                                      PrivilegesNeeded, ComErrorInfo)
                        ' A service-level error is thrown into the Catch below, which marks the
                        ' server void.
                        If ComErrorInfo IsNot Nothing Then
                            Throw ComErrorInfo
                        Else
                            ' A result that names a type and a major version above zero is
                            ' accepted even when it carries an error code; that code is logged and
                            ' zeroed.
                            If tServerInfo.SV_Type <> ElvaVo.WinAPIs.SV_101_TYPES.Null AndAlso tServerInfo.VersionMajor > 0 Then
                                If cSPI.cMELRADEXLog.LogIsActive Then
                                    cSPI.cMELRADEXLog.InsertMsg(String.Format("Ignoring error={0} 0x{0:x} from GetServerInfo", tServerInfo.ErrorCode), True)
                                End If
                                tServerInfo.ErrorCode = 0
                            End If
                            ' On success the returned ServerInfo replaces m_SvrInfo; on error only
                            ' the error code is taken over. Error 53 keeps the earlier values and
                            ' stamps DateChecked, while any other error resets the values to the
                            ' Null type.
                            If tServerInfo.ErrorCode = 0 Then
                                m_SvrInfo = tServerInfo
                            Else
                                m_SvrInfo.ErrorCode = tServerInfo.ErrorCode
                            End If
                            If m_SvrInfo.ErrorCode <> 0 Then
                                If Not m_SvrInfo.ErrorCode = 53 Then
                                    'this error generally means the path does not exist or we have a DRP path connection back...we do not concern ourselves with this.
                                    'have a different type of error.
                                    With m_SvrInfo
                                        .SV_Type = ElvaVo.WinAPIs.SV_101_TYPES.Null
                                        .VersionMajor = 0
                                        .VersionMinor = 0
                                        .SID = ""
                                        .DomainName = ""
                                        .Provider = ""
                                        .NetType = False
                                        .Flags = VelvaTec.ServerInfo.MELRADEXServerInfoFlags.MELRADEX_Server_Info_Flag_None
                                    End With
                                Else
                                    ServersRow.DateChecked = DateTime.UtcNow
                                End If
                            End If
                        End If
                        ServersRow.DateChecked = DateTime.UtcNow
                    End If
                End If
                ' Writes the probe result into the row and sets the Workstation flag from the
                ' probed IsServer flag unless the type is Null. Security2 is recomputed last
                ' because DateChecked and Flags, both just changed, are among its inputs.
                With ServersRow
                    CopySvrInfoToRecord()
                    .DateChecked = DateTime.UtcNow
                    If Not m_SvrInfo.SV_Type = ElvaVo.WinAPIs.SV_101_TYPES.Null Then
                        'store some info in database
                        If CBool(m_SvrInfo.Flags And VelvaTec.ServerInfo.MELRADEXServerInfoFlags.MELRADEX_Server_Info_Flag_IsServer) Then
                            .Flags = .Flags And Not ElvaVo.SureSyncEnums.ServersFlags.Workstation
                        Else
                            .Flags = .Flags Or ElvaVo.SureSyncEnums.ServersFlags.Workstation
                        End If
                    End If
                    .DateChecked = DateTime.UtcNow
                    .Security2 = MELRADEXServerSet.Servers_Security2_Calc(.ServerId, .NetType, .NetSubType, .DateChecked, .Flags, .VersionMajor, .VersionMinor, .SV_Type, .SV_Flags, .LicensedUse, .ProductUse)
                    ReturnValue = iSV_Type <> m_SvrInfo.SV_Type OrElse _
                            sSID <> m_SvrInfo.SID OrElse _
                            iServersFlags <> ServersRow.Flags OrElse _
                            iServersSecurity2 <> .Security2
                End With
            End If
            ' Takes the passed service item's file-service version when it reports one; the
            ' ServiceVersion setter also notifies OperSysName.
            If Len(ComService.FileSvcDLLVersion) > 0 Then
                ServiceVersion = ComService.FileSvcDLLVersion
            End If
            If cSPI.cMELRADEXLog.LogIsActive Then
                Dim NetworkTypeString As String = m_SvrInfo.NetType.ToString
                ' The Try keeps a failed enum conversion from aborting the log entry; in that case
                ' the raw number is used.
                Try
                    NetworkTypeString = CType(CInt(m_SvrInfo.NetType), ElvaVo.WinAPIs.NetworkTypes).ToString
                Catch ex2 As Exception
                    'ignore error
                End Try
                cSPI.cMELRADEXLog.InsertMsg(String.Format("Domain={0}, ServerName={1}, AgentAccessName={2}, ServerVoid={3}", Domain, ServerName, AgentAccessName, m_ServerVoid) & vbNewLine & _
                                       String.Format("Comment={0}, Flags={1}, ErrorCode={2}", Comment, Flags.ToString, m_SvrInfo.ErrorCode) & vbNewLine & _
                                       String.Format("NetType={0}, PlatformId={1}, Version={2} {3}", NetworkTypeString, PlatformId, VersionMajor & "." & VersionMinor, cSPI.GetOperatingSystemName(VersionMajor, VersionMinor, Not IsServer)) & vbNewLine & _
                                       String.Format("ServerType={0}, Provider={1}, ProviderVersion={2}", ServerType.ToString, Provider, ProviderVersion) & vbNewLine & _
                                       String.Format("IsServer={0}, IsWinNT={1}, IsWin2K={2}", IsServer, IsWinNT, IsWin2K), True)
                Me.TraceLicenses()
            End If
            ' Saves through the global server set after every call, whether or not a probe ran.
            ServerSetGlobals.g_ServerSet.UpdateDatabase()
        Catch ex As Exception
            ' Errors end here: the server becomes void with the exception as the inner cause, and
            ' ReturnValue keeps whatever value it had reached.
            cSPI.MELRADEX_ErrAttach(, , , , , , , ex)
            m_ServerVoid = True
            _ServerVoidReason = New MELRADEXException(cSPI, ex, 0, String.Format(SPI_Msg(5852), Me.ServerName), MELRADEXBase.EventSeverity.Fault, MELRADEXBase.EventCategory.Communication, "")
        Finally
            ' These notifications run on every path, and each one recomputes ServerHasChanges
            ' through OnPropertyChanged.
            OnPropertyChanged("ServerVoid")
            OnPropertyChanged("ServiceVersion")
            OnPropertyChanged("Flags")
            OnPropertyChanged("PlatformId")
            OnPropertyChanged("VersionMajor")
            OnPropertyChanged("VersionMinor")
            OnPropertyChanged("Comment")
            OnPropertyChanged("NetType")
            OnPropertyChanged("ProviderVersion")
            OnPropertyChanged("IsServer")
            OnPropertyChanged("IsNFSServer")
            OnPropertyChanged("IsVista")
            OnPropertyChanged("ServerType")
            OnPropertyChanged("ServerName")
            OnPropertyChanged("SID")
            OnPropertyChanged("SIDNameUse")
            OnPropertyChanged("Domain")
            OnPropertyChanged("Provider")
            OnPropertyChanged("OperSysName")
            cSPI.MELRADEXExit(hUseServer)
        End Try
        Return ReturnValue
    End Function

#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Public implementation of Dispose pattern callable by consumers. 
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Passes False, meaning the call does not come from the finalizer, so the license object
        ' is released. The finalizer passes True and only logs.
        Dispose(False)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' With FromFinalize True, it writes a log entry and returns without touching cMELRADEXLicense
    ''' or Volumes.
    ''' </summary>
    Protected Overridable Sub Dispose(FromFinalize As Boolean)
        If FromFinalize Then
            cSPI.cMELRADEXLog.InsertMsg(ModuleName & ".Finalize called", True)
            Exit Sub
        End If
        Try
            Volumes = Nothing
            If cMELRADEXLicense IsNot Nothing Then
                cMELRADEXLicense.Dispose()
                cMELRADEXLicense = Nothing
            End If
            GC.SuppressFinalize(Me)
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        End Try
    End Sub

    Protected Overrides Sub Finalize()
        Dispose(True)
        MyBase.Finalize()
    End Sub

#End Region

    ''' <summary>
    ''' Queues this server and its children on EntitiesContext and returns True when a write was
    ''' queued; it does not call SaveChanges. Server info is copied into the row first, so the
    ''' change check sees the latest probe. A row with no baseline is added; otherwise it is
    ''' attached and marked Modified, which puts every column into the update.
    ''' </summary>
    Friend Function PrepareForWrite(ByVal EntitiesContext As SureSyncEntities) As Boolean
        Dim Rc As Boolean = False
        Dim hWaitForUpdate As Integer
        Try
            hWaitForUpdate = cSPI.MELRADEXEnter(ModuleName & ".PrepareForWrite")
            CopySvrInfoToRecord()
            Dim bDoWrite As Boolean = HasChanges
            If Not AgentRunning Then
                'Note that we need to have changes check before this call to make sure that our AgentReg2 is filled in.
                DeleteAllAgentConfigs(EntitiesContext)
            End If
            If bDoWrite Then
                ' Normalizes the stored AgentReg2 against its processed form. The processed value
                ' replaces the stored one when a *7 value differs from it, or when a value without
                ' *7 processes to one that begins with *7.
                Dim sClearPassword As String = AgentReg2S
                If (ServersRow.AgentReg2.StartsWith("*7") AndAlso ServersRow.AgentReg2 <> sClearPassword) OrElse (Not ServersRow.AgentReg2.StartsWith("*7") AndAlso sClearPassword.StartsWith("*7")) Then
                    ServersRow.AgentReg2 = sClearPassword
                End If
                ' The audit fields are set just before queuing; neither is part of the change
                ' comparison.
                ServersRow.AlterDate = DateTime.UtcNow
                ServersRow.AlterUser = SPIBaseW.UserAndMachineNames
                If m_OrigServersRow Is Nothing Then
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("Adding: " & ServersRow.ToString, True)
                    End If
                    EntitiesContext.Servers.Add(ServersRow)
                Else
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("Updating: " & ServersRow.ToString, True)
                    End If
                    EntitiesContext.Servers.Attach(ServersRow)
                    CType(EntitiesContext, DbContext).Entry(Of Server)(ServersRow).State = System.Data.Entity.EntityState.Modified
                End If
                ' Retakes the baseline before the children are queued, so ServerHasChanges reads
                ' False until the next edit.
                SaveOriginalClone()
                Dim tAgentConfig As AgentConfig
                For Each tAgentConfig In AgentConfigs
                    tAgentConfig.PrepareForWrite(EntitiesContext)
                Next
                Dim tConnection As ConnectionItem
                For Each tConnection In ConnectionsFromAgent
                    tConnection.PrepareForWrite(EntitiesContext)
                Next
                Rc = True
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            ' The password-change counter resets only when a write was queued. When there were no
            ' changes, or on an exception, it keeps counting.
            If Rc Then
                NumPswdChanges = 0
            End If
            cSPI.MELRADEXExit(hWaitForUpdate)
        End Try
        Return Rc
    End Function

    ''' <summary>
    ''' When a dispatcher exists and this is not its thread, the method re-enters itself
    ''' synchronously on that thread, so the ObservableCollection is changed only there. Iterating
    ''' backwards by index lets DeleteConfig remove items without shifting the ones still to visit;
    ''' Clear then empties whatever remains.
    ''' </summary>
    Private Sub DeleteAllAgentConfigs(ByVal EntitiesContext As SureSyncEntities)
        Dim hSender As Integer
        Try
            hSender = cSPI.MELRADEXEnter(ModuleName & ".DeleteAllAgentConfigs")
            If g_ServerSet.Dispatcher IsNot Nothing AndAlso g_ServerSet.Dispatcher.Thread.ManagedThreadId <> System.Threading.Thread.CurrentThread.ManagedThreadId Then
                g_ServerSet.Dispatcher.Invoke(Sub() DeleteAllAgentConfigs(EntitiesContext))
            Else
                For i As Integer = AgentConfigs.Count - 1 To 0 Step -1
                    AgentConfigs(i).DeleteConfig(EntitiesContext)
                Next
                AgentConfigs.Clear()
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(hSender)
        End Try
    End Sub

    ''' <summary>
    ''' Writes changed probe values into the row, then recomputes Security2 from the updated row.
    ''' NetType is split in two: the high 16 bits go to NetType and the low 16 bits to NetSubType,
    ''' so &amp;H00020005 gives NetType 2 and NetSubType 5. CShort throws OverflowException if a
    ''' half does not fit.
    ''' </summary>
    Private Sub CopySvrInfoToRecord()
        With ServersRow
            If .DomainName <> m_SvrInfo.DomainName Then
                .DomainName = m_SvrInfo.DomainName
            End If
            If .Provider <> m_SvrInfo.Provider Then
                .Provider = m_SvrInfo.Provider
            End If
            'Possible limit: -32,768 to 32,767.
            Dim iNetTy As Short = CShort(m_SvrInfo.NetType >> 16)
            If .NetType <> iNetTy Then
                .NetType = iNetTy
            End If
            Dim iNetSubTy As Short = CShort(m_SvrInfo.NetType And &HFFFF)
            If .NetSubType <> iNetSubTy Then
                .NetSubType = iNetSubTy
            End If
            If .VersionMajor <> m_SvrInfo.VersionMajor Then
                .VersionMajor = m_SvrInfo.VersionMajor
            End If
            If .VersionMinor <> m_SvrInfo.VersionMinor Then
                .VersionMinor = m_SvrInfo.VersionMinor
            End If
            If .SV_Type <> CInt(m_SvrInfo.SV_Type) Then
                .SV_Type = CInt(m_SvrInfo.SV_Type)
            End If
            If .SV_Flags <> CInt(m_SvrInfo.Flags) Then
                .SV_Flags = CInt(m_SvrInfo.Flags)
            End If
            If .SID <> m_SvrInfo.SID Then
                .SID = m_SvrInfo.SID
            End If
            Dim Security2 = MELRADEXServerSet.Servers_Security2_Calc(.ServerId, .NetType, .NetSubType, .DateChecked, .Flags, .VersionMajor, .VersionMinor, .SV_Type, .SV_Flags, .LicensedUse, .ProductUse)
            If .Security2 <> Security2 Then
                .Security2 = Security2
            End If
        End With
    End Sub

    Public Property SvrInfo() As VelvaTec.ServerInfo
        Get
            Return m_SvrInfo
        End Get
        Set(value As VelvaTec.ServerInfo)
            ' Replaces the probed info, copies it into the row and notifies, then clears
            ' ServerHasChanges outright. The item therefore reads as unchanged even if
            ' CopySvrInfoToRecord altered row columns.
            m_SvrInfo = value
            CopySvrInfoToRecord()
            OnPropertyChanged("IsVista")
            OnPropertyChanged("ServerType")
            OnPropertyChanged("ServerName")
            OnPropertyChanged("SID")
            OnPropertyChanged("Domain")
            OnPropertyChanged("Provider")
            OnPropertyChanged("OperSysName")
            OnPropertyChanged("AgentRunning")
            OnPropertyChanged("LicensedUse")
            OnPropertyChanged("ProductUse")
            ServerHasChanges = False
        End Set
    End Property
    Public ReadOnly Property OperSysName() As String
        Get
            ' Assembles a status text: message 4924 when SV_Type is zero, otherwise the version
            ' and OS name. It then appends the service version, a note when the cached service
            ' item is connected with RDCVersion 0, and a note for the RUsn7Period flag. Every read
            ' is logged when logging is active.
            Dim retVal As String
            If SvrInfo.SV_Type = 0 Then
                retVal = SPI_Msg(4924)
            Else
                retVal = String.Format("OS Version {0}.{1} {2} ", VersionMajor, VersionMinor, cSPI.GetOperatingSystemName(VersionMajor, VersionMinor, Not IsServer))
            End If
            If Len(ServiceVersion) > 0 Then
                retVal &= String.Format(SPI_Msg(4927), ServiceVersion)
            End If
            If m_ComService IsNot Nothing Then
                If ComService.FileIOConnected Then
                    If ComService.RDCVersion = 0 Then
                        retVal &= vbNewLine & SPI_Msg(4928)
                    End If
                End If
            End If
            If ServersRow IsNot Nothing Then
                If (ServersRow.Flags And ElvaVo.SureSyncEnums.ServersFlags.RUsn7Period) <> 0 Then
                    retVal &= vbNewLine & SPI_Msg(5854)
                End If
            End If
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("MELRADEXServerItem ServerName={0}, OperSysName={1}", ServerName, retVal), True)
            End If
            Return retVal
        End Get
    End Property
    ''' <summary>
    ''' Builds an item either for a row loaded from the database (IsInDatabase True) or for a new
    ''' row. Assigning through ServersRow normalizes null strings before the baseline clone is
    ''' taken. Only stored rows get a baseline, so a new item reports changes and PrepareForWrite
    ''' adds it. m_SvrInfo is then rebuilt from defaults and filled from the row or preset by server
    ''' kind.
    ''' </summary>
    Friend Sub New(ServersRow As Server, IsInDatabase As Boolean)
        Dim hMELRADEX As Integer
        Try
            ModuleName &= String.Format("[{0},{1}]", ServersRow.ServerId, ServersRow.ServerName)
            hMELRADEX = cSPI.MELRADEXEnter(ModuleName & ".New")
            Me.ServersRow = ServersRow
            If IsInDatabase Then
                SaveOriginalClone()
            End If
            cMELRADEXLicense = New SPILicenseLib.SPILicense(cSPI)
            Volumes = Nothing
            m_SvrInfo = New VelvaTec.ServerInfo
            m_SvrInfo.ServerName = ServerName
            m_SvrInfo.Comment = ""
            m_SvrInfo.SV_Type = CType(0, ElvaVo.WinAPIs.SV_101_TYPES)
            m_SvrInfo.VersionMajor = 0
            m_SvrInfo.VersionMinor = 0
            m_SvrInfo.SID = ""
            m_SvrInfo.DomainName = ""
            m_SvrInfo.Provider = ""
            m_SvrInfo.NetType = False
            m_SvrInfo.Flags = VelvaTec.ServerInfo.MELRADEXServerInfoFlags.MELRADEX_Server_Info_Flag_None
            If Not IsInDatabase Then
                With Me.ServersRow
                    ' A new row gets Security from the server name translated with key 3, and
                    ' Security2 from the checksum over the row's fields.
                    .Security = SPILicenseLib.SPICrypto.Symmetric.TranslateTo(.ServerName, 3)
                    .Security2 = MELRADEXServerSet.Servers_Security2_Calc(.ServerId, .NetType, .NetSubType, .DateChecked, .Flags, .VersionMajor, .VersionMinor, .SV_Type, .SV_Flags, .LicensedUse, .ProductUse)
                End With
                ' Presets the probe values by server kind: FTP servers get the ftp type and
                ' provider FTP, sync endpoint clients the async_disconnect type, and all others
                ' the Null type.
                If IsFTP Then
                    With m_SvrInfo
                        .SV_Type = ElvaVo.WinAPIs.SV_101_TYPES.ftp
                        .VersionMajor = 0
                        .VersionMinor = 0
                        .SID = ""
                        .DomainName = ""
                        .Provider = "FTP"
                        .NetType = False
                        .Flags = VelvaTec.ServerInfo.MELRADEXServerInfoFlags.MELRADEX_Server_Info_Flag_None
                    End With
                ElseIf IsSyncEndpointClient Then
                    With m_SvrInfo
                        .SV_Type = ElvaVo.WinAPIs.SV_101_TYPES.async_disconnect
                        .VersionMajor = 0
                        .VersionMinor = 0
                        .SID = ""
                        .DomainName = ""
                        .Provider = ""
                        .NetType = False
                        .Flags = 0 'server
                    End With
                Else
                    With m_SvrInfo
                        .SV_Type = ElvaVo.WinAPIs.SV_101_TYPES.Null
                        .VersionMajor = 0
                        .VersionMinor = 0
                        .SID = ""
                        .DomainName = ""
                        .Provider = ""
                        .NetType = False
                        .Flags = VelvaTec.ServerInfo.MELRADEXServerInfoFlags.MELRADEX_Server_Info_Flag_None
                    End With
                End If
            Else
                With Me.ServersRow
                    m_ServerVoid = False
                    _ServerVoidReason = Nothing
                    ' Integrity check for stored rows: recomputes the checksum for comparison with
                    ' Security2.
                    Dim iCheckSum As Integer = MELRADEXServerSet.Servers_Security2_Calc(.ServerId, .NetType, .NetSubType, .DateChecked, .Flags, .VersionMajor, .VersionMinor, .SV_Type, .SV_Flags, .LicensedUse, .ProductUse)
                    ' Empty Security is repaired at once. Both columns are set on the row and
                    ' written with a separate parameterized UPDATE on a short-lived context,
                    ' outside any pending write. Security2 then equals the checksum, so the
                    ' mismatch branch below is skipped.
                    If Len(.Security) = 0 Then
                        If cSPI.cMELRADEXLog.LogIsActive Then
                            cSPI.cMELRADEXLog.InsertMsg("Correcting security values. ", True)
                        End If
                        .Security2 = iCheckSum
                        .Security = SPILicenseLib.SPICrypto.Symmetric.TranslateTo(.ServerName, 3)
                        Using EntitiesContext As SureSyncEntities = g_SyncDB.CreateDBContext()
                            g_SyncDB.ExecuteSqlCommand(EntitiesContext, "Update Servers Set Security=@P0, Security2=@P1 Where ServerId=@P2 ", .Security, .Security2, .ServerId)
                        End Using
                    End If
                    ' On a mismatch the server becomes void with message 5855 and DateChecked is
                    ' reset. Probe state is zeroed, and the Workstation flag and LicensedUse are
                    ' cleared. These edits come after the baseline clone, so the row can compare
                    ' as changed.
                    If iCheckSum <> .Security2 Then
                        If cSPI.cMELRADEXLog.LogIsActive Then
                            cSPI.cMELRADEXLog.InsertMsg(String.Format("Security2=0x{0:x}", iCheckSum), True)
                        End If
                        .DateChecked = MELRADEXBase.DBDateZero 'Reset this so that we don't see it as currently 'ok'
                        m_SvrInfo.SV_Type = CType(0, ElvaVo.WinAPIs.SV_101_TYPES)
                        m_ServerVoid = True
                        _ServerVoidReason = New MELRADEXException(cSPI, Nothing, 0, String.Format(SPI_Msg(5855), Me.ServerName), MELRADEXBase.EventSeverity.Fault, MELRADEXBase.EventCategory.Communication, "")
                        m_SvrInfo.Flags = VelvaTec.ServerInfo.MELRADEXServerInfoFlags.MELRADEX_Server_Info_Flag_None
                        .Flags = .Flags And Not ElvaVo.SureSyncEnums.ServersFlags.Workstation
                        .LicensedUse = 0
                    ElseIf SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(.Security, 3) <> .ServerName Then
                        m_SvrInfo.SV_Type = CType(0, ElvaVo.WinAPIs.SV_101_TYPES)
                        m_ServerVoid = True
                        _ServerVoidReason = New MELRADEXException(cSPI, Nothing, 0, String.Format(SPI_Msg(5856), Me.ServerName), MELRADEXBase.EventSeverity.Fault, MELRADEXBase.EventCategory.Communication, "")
                        m_SvrInfo.Flags = VelvaTec.ServerInfo.MELRADEXServerInfoFlags.MELRADEX_Server_Info_Flag_None
                        .Flags = .Flags And Not ElvaVo.SureSyncEnums.ServersFlags.Workstation
                        .LicensedUse = 0
                        ' Exit Sub still runs the Finally block, so the trace entry and
                        ' MELRADEXExit happen.
                        Exit Sub
                    Else
                        m_SvrInfo.VersionMajor = .VersionMajor
                        m_SvrInfo.VersionMinor = .VersionMinor
                        ' Rebuilds the combined value from the row, the inverse of
                        ' CopySvrInfoToRecord: NetType shifted into the high 16 bits and
                        ' NetSubType in the low ones, so 2 and 5 give &H00020005.
                        m_SvrInfo.NetType = (CInt(.NetType) << 16) Or .NetSubType
                        m_SvrInfo.ProviderVersion = 0
                        m_SvrInfo.Flags = CType(.SV_Flags, VelvaTec.ServerInfo.MELRADEXServerInfoFlags)
                    End If
                End With
            End If
        Catch ex As Exception
            cSPI.MELRADEX_ErrAttach(, , , , , , , ex)
            Throw
        Finally
            ' ToString reads RunsScheduler here, and that getter can set a bit on the row.
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(ToString, True)
            End If
            cSPI.MELRADEXExit(hMELRADEX)
        End Try
    End Sub

#Region "EventMethods"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Central notification path for the setters. An empty name is ignored. Otherwise
    ''' ServerHasChanges is recomputed against the baseline, the named event is raised, and a second
    ''' event named ClassChanged follows for listeners that watch the item as a whole.
    ''' </summary>
    Private Sub OnPropertyChanged(propname As String)
        If String.IsNullOrEmpty(propname) Then Exit Sub
        ServerHasChanges = True
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propname))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ClassChanged"))
    End Sub
#End Region

    ''' <summary>
    ''' Linear search by AgentConfigId that returns the first match, or Nothing.
    ''' </summary>
    Public Function FindAgentConfig(AgentConfigId As Guid) As AgentConfig
        Dim Output As AgentConfig = Nothing
        For Each tAgentConfig As AgentConfig In AgentConfigs
            If tAgentConfig.AgentConfigsRow.AgentConfigId = AgentConfigId Then
                Output = tAgentConfig
                Exit For
            End If
        Next
        Return Output
    End Function
    ''' <summary>
    ''' This will find Listen Port and create if one was not there.
    ''' </summary>
    ''' <param name="PortNumber"></param>
    ''' <param name="BindingType">Derived Connection Type (filter this Connection port is used for: TCP, MAPI, Other)</param>
    ''' <param name="EncryptionType"></param>
    ''' <param name="ErrorMessage"></param>
    ''' <param name="ListenAccessName"></param>
    ''' <remarks>
    ''' Port Matching rules
    ''' 1. If we have a listen port for a Slave receiver, but a connection is setup to send compressed data, we must add a new connection for this. 
    ''' 2. Also on a sender side, we could send to a receiver, or to another agent in receive mode (party line mode for sending) so a connection on a listen port could "not" match a outgoing connection
    ''' N1. This rule can only apply to automatically setup connections, on a user connection, the user must be able to define which connection port is to be used.
    ''' N2. We cannot assume that all compression has to be done on receiver side.  If we have a series of satellite sites going back to a company server, 
    '''     we would prefer compression on the satellite sites.
    ''' N3. A listen port can't receive a connection and listen, encrypted and unencrypted, TCP and AsyncMail, comports etc.
    ''' 3. We will "assume" that the sender will be sending to the agent it's specifying for this connection in all cases except the connection-item
    '''    that is currently used to listen for "this" computer.  If the sender decides to use a different Listen port, he must configure that.  A "given" connection-item
    '''    always goes to the Agent specified.  
    ''' Rule (on rule-set results if we have a sender side to match with this connection.
    '''   We must match all aspects of a connection to its sending partner all characteristics like "Destination", "Ports to use", "bandwidth to use", 
    '''   "compression" for FILETRAN.  Additionally we must make sure that had target mismatches don't exist (two destinations of same name, should
    '''   either be unified into one or we should error out).  
    ''' RuleSet rules (for each rule in a Rule-set)
    '''  1. We try to match rules by "ruletypes" to connection items
    '''  2. If a there is a specified "Connection" in the rule, we must assume (no way to prevent it) that the connection is to the agent named for 
    '''     that Rule.   Even if someone configures a listen port for another agent, our first log on to the "Agent" will only come in to the
    '''     listen port the given connection item was targeted to.  This "Agent" must know how to connect to the Agent
    '''  3. If a given rule specifies no connection, then we need to figure out which agent the rule is specified for and check for available
    '''     Listen Connection items on that "Destination" Agent (see Rule#2).  Now here's where the trick will come in.  
    '''     With Listen connection items, we have two modes, one is to have the source connect and "Push" to the
    '''     agent, the other is to use party line and have the "Agent" make the connection to the Agent it wants to send to.
    ''' Origination of connection items
    '''  a. No connection items exist.  User must configure everything but agent to agent connections.  Here's how the configure both side connections
    '''  b. Sender configured TCP, NamedPipe or Server connection
    '''      We need to see if we have a TCP connection on the receive side.  
    '''      +If we do, we change it to accept receive of the given type (TCP or Named pipe)
    '''      +else we look look for TRUST (US, us with you) or DECLARED(your side defines me) listen connections and if not there we add this as a new listen port 
    '''  c. Sender configured mapped or UNC connection and the Receiving agent is a Windows based system
    '''      We need assume that we create those ports ourselves.  No receive side config items will be setup.
    '''  d. Sender configured mapped or UNC connection and the Receiving agent is another Sync-Endpoint-Client.
    '''       We are guaranteed to have the receiving side already configured before the sender side, the sender
    '''       will upload to a Archive-Source.
    '''  e. Sender configured FTP, FTPS, Local FILETRAN connection 
    '''      The receiving side must already be in place and we do nothing.
    '''  f. Sender configured FILETRAN connection
    '''      This is like "b" above.
    ''' </remarks>
    Public Function FindOrAddListenPort(PortNumber As Integer, BindingType As BindingTypes, EncryptionType As EncryptionTypes, ByRef ErrorMessage As String, EntitiesContext As SureSyncEntities, Optional ByVal ListenAccessName As String = "") As AgentConfig
        Dim hMELRADEX As Integer
        Dim FoundAgentConfig As AgentConfig = Nothing
        ErrorMessage = ""
        Try
            hMELRADEX = cSPI.MELRADEXEnter(ModuleName & ".FindOrAddListenPort")
            ' A zero PortNumber searches for the binding's default port: the library's default TCP
            ' port for TCP, or 80 for HTTP; other bindings keep 0. A match needs equal port,
            ' binding and encryption. Example: port 0 with HTTP looks for an existing
            ' configuration on port 80.
            Dim SearchPortNumber As Integer = PortNumber
            If SearchPortNumber = 0 Then
                Select Case BindingType
                    Case BindingTypes.TCP
                        SearchPortNumber = g_ServiceSet.clsValriRia.DefaultTCPPort
                    Case BindingTypes.HTTP
                        SearchPortNumber = 80
                End Select
            End If

            FoundAgentConfig = Me.AgentConfigs.Where(Function(c) c.PortNumber = SearchPortNumber AndAlso c.BindingType = BindingType AndAlso c.EncryptionType = EncryptionType).Select(Function(c) c).FirstOrDefault
            If FoundAgentConfig IsNot Nothing Then
                'done
            Else
                ' The new configuration keeps the caller's PortNumber, zero included, and uses
                ' ListenAccessName or AgentAccessName. UpdateDatabase runs before the item joins
                ' AgentConfigs.
                Dim cNewAgentConfig As New SyncSQLDBLib.AgentConfig
                With cNewAgentConfig
                    .AgentConfigId = System.Guid.NewGuid
                    .AgentId = Me.ServerId
                    .AlterDate = DateTime.UtcNow
                    .AlterUser = SPIBaseW.UserAndMachineNames
                    .BindingType = CInt(BindingType)
                    .EncryptionType = CInt(EncryptionType)
                    .Flags = 0
                    If Len(ListenAccessName) > 0 Then
                        .ListenAccessName = ListenAccessName
                    Else
                        .ListenAccessName = AgentAccessName
                    End If
                    .PortNumber = PortNumber
                End With
                FoundAgentConfig = New AgentConfig(Me, cNewAgentConfig, False)
                g_ServerSet.UpdateDatabase(EntitiesContext)
                AgentConfigs.Add(FoundAgentConfig)
            End If
        Catch ex As Exception
            ' Errors are reported through ErrorMessage and a Nothing result instead of being
            ' thrown.
            SPI_AssertNotify(ex)
            ErrorMessage = "Unexpected error. " & LandaRia.MELRADEXException.MELRADEX_ExceptionMessage(ex)
            FoundAgentConfig = Nothing
        Finally
            cSPI.MELRADEXExit(hMELRADEX)
        End Try
        Return FoundAgentConfig
    End Function
    ''' <summary>
    ''' Looks up an outgoing connection by source agent and configuration id; exceptions are
    ''' reported and yield Nothing. Reading ConnectionsFromAgent can load the connections from the
    ''' database.
    ''' </summary>
    Public Function FindAgentConnection(SourceAgentId As Integer, AgentConfigId As System.Guid) As ConnectionItem
        Dim hMELRADEX As Integer
        Dim Output As ConnectionItem = Nothing
        Try
            hMELRADEX = cSPI.MELRADEXEnter(ModuleName & ".FindAgentConnection")
            Output = ConnectionsFromAgent.Where(Function(c) c.SourceAgentId = SourceAgentId AndAlso c.AgentConfigId = AgentConfigId).Select(Function(c) c).FirstOrDefault
        Catch ex As Exception
            SPI_AssertNotify(ex)
        Finally
            cSPI.MELRADEXExit(hMELRADEX)
        End Try
        Return Output
    End Function
    ''' <summary>
    ''' Returns the existing connection for the source and configuration, or creates one with
    ''' default values. On error it fills ErrorMessage instead of throwing.
    ''' </summary>
    Public Function FindOrAddAgentConnection(SourceAgentId As Integer, AgentConfigId As System.Guid, ByRef ErrorMessage As String, EntitiesContext As SureSyncEntities) As ConnectionItem
        Dim FoundConnection As ConnectionItem = Nothing
        Dim hFindOrAdd As Integer
        ErrorMessage = ""
        Try
            hFindOrAdd = cSPI.MELRADEXEnter(ModuleName & ".FindOrAddAgentConnection")
            FoundConnection = ConnectionsFromAgent.Where(Function(c) c.SourceAgentId = SourceAgentId AndAlso c.AgentConfigId = AgentConfigId).Select(Function(c) c).FirstOrDefault
            If FoundConnection IsNot Nothing Then
                'good
            Else
                Dim cNewConnection As New AgentConnection
                With cNewConnection
                    .AlterDate = DateTime.UtcNow
                    .AccessName = ""
                    .AgentConfigId = AgentConfigId
                    .BestBytesPerMS = 0
                    .Compression = 0
                    .ConnectionId = System.Guid.NewGuid()
                    .DestAgentId = 0
                    .Flags = 0
                    .Latency = 0
                    .LimitBytesPerMS = 0
                    ' Besides the ids, only Priority 100 and LimitPercentOfNet 1.0 are set to
                    ' non-zero values; the other numeric fields start at zero.
                    .LimitPercentOfNet = 1.0F
                    .PerformanceTestDate = MELRADEXBase.DBDateZero
                    .Priority = 100
                    .RoutingAgentId = 0
                    .SendIPAddress = ""
                    .SourceAgentId = SourceAgentId
                    .TimeoutSeconds = 0
                End With
                FoundConnection = New ConnectionItem(Me, cNewConnection, False)
                g_ServerSet.UpdateDatabase(EntitiesContext)
                ConnectionsFromAgent.Add(FoundConnection)
            End If
        Catch ex As Exception
            SPI_AssertNotify(ex)
            ErrorMessage = "Unexpected error. " & LandaRia.MELRADEXException.MELRADEX_ExceptionMessage(ex)
        Finally
            cSPI.MELRADEXExit(hFindOrAdd)
        End Try
        Return FoundConnection
    End Function
    Dim _ConnectionsFromAgent As ObservableCollection(Of ConnectionItem)
    ''' <summary>
    ''' Loaded on first read with a short-lived context: untracked connection rows whose
    ''' SourceAgentId is this server, ordered by AccessName. The collection then stays in memory
    ''' until RejectChanges sets it back to Nothing. Items added later are appended, not sorted.
    ''' </summary>
    Public ReadOnly Property ConnectionsFromAgent() As ObservableCollection(Of ConnectionItem)
        Get
            If _ConnectionsFromAgent Is Nothing Then
                _ConnectionsFromAgent = New ObservableCollection(Of ConnectionItem)
                Using EntitiesContext As SureSyncEntities = g_SyncDB.CreateDBContext
                    Dim ConnRecords = EntityHelper.ExecuteLinqQuery(Of List(Of AgentConnection))( _
                      Function() _
                      (From c In EntitiesContext.AgentConnections.AsNoTracking Where c.SourceAgentId = Me.ServerId Order By c.AccessName Select c).ToList, "ConnRecords")
                    For Each tConnRec As AgentConnection In ConnRecords
                        _ConnectionsFromAgent.Add(New ConnectionItem(Me, tConnRec, True))
                    Next
                End Using
            End If
            Return _ConnectionsFromAgent
        End Get
    End Property

    ''' <summary>
    ''' Multi-line dump for logs: the row, change and scheduler state, reference count, void state,
    ''' privileges, the probed info and each agent configuration. It needs ServersRow to be set, and
    ''' reading RunsScheduler here can write a bit into the row.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder(4096)
        sb.Append(ServersRow.ToString)
        sb.Append(System.Environment.NewLine)
        sb.AppendFormat("    ServerHasChanges={0}", ServerHasChanges)
        sb.AppendFormat(", HasScheduler={0}", HasScheduler)
        sb.AppendFormat(", DiscoverOtherServices={0}", DiscoverOtherServices)
        sb.AppendFormat(", RunsScheduler={0}", RunsScheduler)
        sb.Append(System.Environment.NewLine)
        sb.AppendFormat("    RootRefCount={0:n0}", RootRefCount)
        sb.AppendFormat(", ServerVoid={0}", ServerVoid)
        sb.Append(System.Environment.NewLine)
        sb.AppendFormat("    PrivilegesNeeded={0}", PrivilegesNeeded)
        sb.AppendFormat(", PrivilegesEnabled={0}", PrivilegesEnabled)
        sb.Append(System.Environment.NewLine)
        sb.Append(SvrInfo.ToString)
        For Each tAgentConfig In AgentConfigs
            sb.Append(System.Environment.NewLine)
            sb.Append(System.Environment.NewLine)
            sb.Append(tAgentConfig.ToString)
        Next
        Return sb.ToString
    End Function
End Class

End Namespace
