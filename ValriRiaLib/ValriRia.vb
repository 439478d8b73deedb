Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports ElvaVo.MFTEnums
Imports LandaRia

''' <summary>
''' The local configuration: which agent services (computers) this machine knows, how each one is
''' reached (listen connections: binding, name, port, encryption), and the connections between them.
''' Kept in an XML file (ConfigPath) as the data set DBAgentConfig; read by every program that talks
''' to an agent, written by the configuration screens and by the status service when a configuration
''' is sent to it.
''' </summary>
Public Class ValriRia

    ''' <summary>The port of a TCP connection that names none.</summary>
    Public Const DefaultTCPPortNumber As Integer = 9033
    Public Const ConfigFileName As String = "ValriRiaConfig.xml"
    ''' <summary>The folder of the configuration in the shared data folder: the agent's (003), for every program of the machine.</summary>
    Public Const ConfigFolderName As String = "SPIComService"

    ''' <summary>
    ''' Trace options of the service configuration word (Server_ServiceConfigsFlags) as the agent host
    ''' reads them. The word has no bit for the "asynchronous trace writes disabled" options, so
    ''' those are never set (value 0).
    ''' </summary>
    <Flags()>
    Public Enum ServiceConfigFlagValues
        OpenClientIPTraceFile = Server_ServiceConfigsFlags.TraceIO
        OpenJournalTraceFile = Server_ServiceConfigsFlags.TraceJournal
        OpenStatusSrvTraceFile = Server_ServiceConfigsFlags.TraceStatus
        SPIPrimaryTraceFilesOpen = Server_ServiceConfigsFlags.LogToFile
        BitMask_TraceFlagsMask = Server_ServiceConfigsFlags.TraceIO Or Server_ServiceConfigsFlags.TraceJournal Or
                                 Server_ServiceConfigsFlags.TraceStatus Or Server_ServiceConfigsFlags.TraceDriver
        LogAsyncIODisabled = 0
        ClientIPTraceAsyncIODisabled = 0
        JournalTraceAsyncIODisabled = 0
        StatusSrvTraceAsyncIODisabled = 0
    End Enum

    Private ReadOnly m_cSPI As MELRADEXBase
    Private ReadOnly m_Lock As New Object
    Private m_DB As DBAgentConfig
    Private m_Loaded As Boolean
    Private m_LoadedFileTime As Date = Date.MinValue
    Private ReadOnly m_Services As New Dictionary(Of Guid, ComputerConfig)
    Private m_ConfigPath As String
    Private m_ProductId As MELRADEXBase.ProductIds

    Public Sub New(clsMELRADEX As MELRADEXBase, Optional ProductId As MELRADEXBase.ProductIds = MELRADEXBase.ProductIds.None)
        m_cSPI = clsMELRADEX
        m_ProductId = ProductId
        If m_ProductId = MELRADEXBase.ProductIds.None AndAlso clsMELRADEX IsNot Nothing Then m_ProductId = clsMELRADEX.MELRADEX_ProductId
        m_DB = New DBAgentConfig
    End Sub

#Region "Product and names"
    Public Property ProductId As MELRADEXBase.ProductIds
        Get
            Return m_ProductId
        End Get
        Set(value As MELRADEXBase.ProductIds)
            m_ProductId = value
        End Set
    End Property

    Public ReadOnly Property ProductCategory As MELRADEXBase.ProductCategories
        Get
            If m_cSPI Is Nothing Then Return MELRADEXBase.ProductCategories.pcStandard
            Return m_cSPI.ProductCategory
        End Get
    End Property

    ''' <summary>The configuration utility edits the local machine's own configuration; other programs share it.</summary>
    Public Property ForLocalConfigUtility As Boolean

    Public ReadOnly Property DefaultTCPPort As Integer
        Get
            Return DefaultTCPPortNumber
        End Get
    End Property

    Public ReadOnly Property PortDescription As String
        Get
            Return String.Format("TCP port the agent listens on; 0 means the default port {0}.", DefaultTCPPort)
        End Get
    End Property

    ''' <summary>Largest message of the status and journal services.</summary>
    Public ReadOnly Property DefaultMaxBuffSize As Integer
        Get
            Return 16 * 1024 * 1024
        End Get
    End Property

    ''' <summary>Largest message of the file I/O service (file blocks).</summary>
    Public ReadOnly Property DefaultIOMaxBuffSize As Integer
        Get
            Return 64 * 1024 * 1024
        End Get
    End Property

    Public ReadOnly Property ServiceName_StatusService As String
        Get
            Return "MELRADEXStatus"
        End Get
    End Property

    Public ReadOnly Property ServiceName_FileIOService As String
        Get
            Return "FileIOService"
        End Get
    End Property

    Public ReadOnly Property ServiceName_JrnlService As String
        Get
            Return "MELRADEXFileJrnl"
        End Get
    End Property

    Public ReadOnly Property ServiceName_UdpFileIOService As String
        Get
            Return "UdpFileIOService"
        End Get
    End Property

    ''' <summary>Version of the configuration tables.</summary>
    Public ReadOnly Property DBSchemaVersion As Integer
        Get
            Return 1
        End Get
    End Property
#End Region

#Region "XML database"
    ''' <summary>The XML file of the configuration: one for all programs of the machine, whatever their product.</summary>
    Public Property ConfigPath As String
        Get
            If m_ConfigPath Is Nothing Then
                m_ConfigPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), ConfigFolderName, ConfigFileName)
            End If
            Return m_ConfigPath
        End Get
        Set(value As String)
            m_ConfigPath = value
        End Set
    End Property

    Private Sub LogMsg(Msg As String)
        If m_cSPI IsNot Nothing AndAlso m_cSPI.cMELRADEXLog IsNot Nothing AndAlso m_cSPI.cMELRADEXLog.LogIsActive Then m_cSPI.cMELRADEXLog.InsertMsg("ValriRia: " & Msg)
    End Sub

    ''' <summary>
    ''' Reads the configuration file. A file that cannot be read leaves an empty configuration when
    ''' a configuration is required (the local entry is then created with its defaults), else it is
    ''' an error. RequireInitialConnect: the caller connects at once, so the local entry must exist.
    ''' </summary>
    Public Sub InitServiceConfig2(RequireInitialConnect As Boolean, Optional RequireServiceConfig As Boolean = False)
        SyncLock m_Lock
            Try
                LoadFromFile()
            Catch ex As Exception
                LogMsg("Configuration file " & ConfigPath & " not read: " & ex.Message)
                If Not RequireServiceConfig Then Throw
                SetDataset(New DBAgentConfig)
            End Try
            m_Loaded = True
            If RequireServiceConfig OrElse RequireInitialConnect Then
                FindOrCreateServiceConfig(SPIStdBaseWLib.MachineName.LocalMachine.ComputerName, "")
            End If
        End SyncLock
    End Sub

    Private Sub LoadFromFile()
        Dim ds As New DBAgentConfig
        If File.Exists(ConfigPath) Then
            ds.ReadXml(ConfigPath, XmlReadMode.IgnoreSchema)
            ds.AcceptChanges()
            ValidateConfigDB(ds)
            ds.AcceptChanges()
            m_LoadedFileTime = File.GetLastWriteTimeUtc(ConfigPath)
        Else
            m_LoadedFileTime = Date.MinValue
        End If
        SetDataset(ds)
    End Sub

    Private Sub SetDataset(ds As DBAgentConfig)
        m_DB = ds
        m_Services.Clear()
    End Sub

    Public Function DBConfigLoaded() As Boolean
        Return m_Loaded
    End Function

    Public ReadOnly Property DBHasChanges As Boolean
        Get
            Return m_DB.HasChanges
        End Get
    End Property

    Public ReadOnly Property AnyChangesPending As Boolean
        Get
            Return m_DB.HasChanges
        End Get
    End Property

    ''' <summary>Writes the configuration to its file (through a temporary file, so a reader never sees half of it).</summary>
    Public Sub WriteXMLDatabase()
        SyncLock m_Lock
            Dim Folder = Path.GetDirectoryName(ConfigPath)
            If Len(Folder) > 0 AndAlso Not Directory.Exists(Folder) Then Directory.CreateDirectory(Folder)
            m_DB.AcceptChanges()
            Dim TempPath = ConfigPath & ".tmp"
            m_DB.WriteXml(TempPath, XmlWriteMode.IgnoreSchema)
            If File.Exists(ConfigPath) Then File.Delete(ConfigPath)
            File.Move(TempPath, ConfigPath)
            m_LoadedFileTime = File.GetLastWriteTimeUtc(ConfigPath)
            LogMsg("Configuration written to " & ConfigPath)
        End SyncLock
    End Sub

    ''' <summary>Deletes the configuration file and starts again from an empty configuration.</summary>
    Public Sub DeleteXMLDatabase(clsMELRADEX As MELRADEXBase)
        SyncLock m_Lock
            If File.Exists(ConfigPath) Then File.Delete(ConfigPath)
            SetDataset(New DBAgentConfig)
            m_LoadedFileTime = Date.MinValue
        End SyncLock
    End Sub

    ''' <summary>Drops the changes made since the last read or write.</summary>
    Public Sub DiscardChanges()
        SyncLock m_Lock
            m_DB.RejectChanges()
            For Each id In m_Services.Keys.ToList
                Dim svc = m_Services(id)
                If svc.Row.RowState = DataRowState.Detached Then
                    m_Services.Remove(id)
                Else
                    svc.RefreshConnections()
                    svc.AllPropertiesChanged()
                End If
            Next
        End SyncLock
    End Sub
#End Region

#Region "Services"
    Private Function WrapService(Row As DBAgentConfig.ServiceConfigsRow) As ComputerConfig
        Dim svc As ComputerConfig = Nothing
        If Not m_Services.TryGetValue(Row.ServiceConfigId, svc) OrElse svc.Row IsNot Row Then
            svc = New ComputerConfig(Me, Row)
            m_Services(Row.ServiceConfigId) = svc
        End If
        Return svc
    End Function

    Private Function FindServiceRow(ComputerName As String) As DBAgentConfig.ServiceConfigsRow
        Dim NameUpper = ComputerName.Trim.ToUpperInvariant
        Return (From r As DBAgentConfig.ServiceConfigsRow In m_DB.ServiceConfigs.Rows
                Where r.RowState <> DataRowState.Deleted AndAlso r.ComputerName.ToUpperInvariant = NameUpper
                Select r).FirstOrDefault
    End Function

    ''' <summary>Every service of the configuration, by computer name.</summary>
    Public Function ServiceConfigList() As List(Of ServiceConfig)
        SyncLock m_Lock
            Return (From r As DBAgentConfig.ServiceConfigsRow In m_DB.ServiceConfigs.Rows
                    Where r.RowState <> DataRowState.Deleted
                    Order By r.ComputerName
                    Select CType(WrapService(r), ServiceConfig)).ToList
        End SyncLock
    End Function

    ''' <summary>
    ''' The service of a computer, created when the configuration has none (with ServiceFlags). A
    ''' binding given asks for a connection of that binding, access name, encryption and port; it is
    ''' added when missing. A service without connections gets the default ones: TCP on the default
    ''' port and, on this machine, a named pipe.
    ''' </summary>
    Public Function FindOrCreateServiceConfig(ComputerName As String, Optional AccessName As String = "",
                                              Optional AgentFlags As AgentConfig_Flags = AgentConfig_Flags.None,
                                              Optional BindingType As BindingTypes = BindingTypes.NotSet,
                                              Optional EncryptionType As EncryptionTypes = EncryptionTypes.UseDefault,
                                              Optional PortNumber As Integer = 0,
                                              Optional ServiceFlags As Server_ServiceConfigsFlags = Server_ServiceConfigsFlags.None) As ServiceConfig
        If Len(ComputerName) = 0 Then Throw New ArgumentException("A computer name is required.", NameOf(ComputerName))
        If AccessName Is Nothing Then AccessName = ""
        SyncLock m_Lock
            Dim Row = FindServiceRow(ComputerName)
            If Row Is Nothing Then
                Row = m_DB.ServiceConfigs.NewServiceConfigsRow
                Row.ServiceConfigId = Guid.NewGuid
                Row.DBGUID = Guid.Empty
                Row.ComputerName = ComputerName.Trim
                Row.Flags = CInt(ServiceFlags)
                Row.AlterDate = Date.UtcNow
                Row.AlterUser = Environment.UserName
                m_DB.ServiceConfigs.AddServiceConfigsRow(Row)
            End If
            Dim svc = WrapService(Row)
            If BindingType <> BindingTypes.NotSet Then
                Dim Match = svc.ListenPorts.FirstOrDefault(Function(c) c.BindingType = BindingType AndAlso
                                                               String.Equals(c.AccessName, If(Len(AccessName) = 0, svc.ComputerName, AccessName), StringComparison.OrdinalIgnoreCase) AndAlso
                                                               c.EncryptionType = EncryptionType AndAlso c.Port = PortNumber)
                If Match Is Nothing Then
                    AddConnectionRow(svc, AccessName, BindingType, EncryptionType, PortNumber, AgentFlags)
                End If
            ElseIf svc.ListenPorts.Count = 0 Then
                AddConnectionRow(svc, AccessName, BindingTypes.NetTcp, EncryptionTypes.UseDefault, 0, AgentFlags Or AgentConfig_Flags.Defaulted)
                If svc.ComputerNameUpper = SPIStdBaseWLib.MachineName.LocalMachine.ComputerNameUpper Then
                    AddConnectionRow(svc, "", BindingTypes.NetNamedPipe, EncryptionTypes.None, 0, AgentConfig_Flags.Defaulted)
                End If
            End If
            Return svc
        End SyncLock
    End Function

    Friend Function AddConnectionRow(Service As ServiceConfig, AccessName As String, BindingType As BindingTypes, EncryptionType As EncryptionTypes,
                                     PortNumber As Integer, Flags As AgentConfig_Flags) As ConnectionConfig
        Dim r = m_DB.AgentConfigs.NewAgentConfigsRow
        r.AgentConfigId = Guid.NewGuid
        r.ServiceConfigId = Service.ServiceConfigId
        r.AccessName = If(AccessName, "")
        r.BindingType = CInt(BindingType)
        r.EncryptionType = CInt(EncryptionType)
        r.PortNumber = PortNumber
        r.Flags = CInt(Flags)
        r.AlterDate = Date.UtcNow
        r.AlterUser = Environment.UserName
        m_DB.AgentConfigs.AddAgentConfigsRow(r)
        Return Service.AddConnection(r)
    End Function

    Public Function FindOrCreateComputerConfig(ComputerName As String) As ComputerConfig
        Return CType(FindOrCreateServiceConfig(ComputerName, ""), ComputerConfig)
    End Function

    ''' <summary>
    ''' The computer's configuration as it stands now: the file is read again when another program
    ''' wrote it since it was read here (and nothing is pending here).
    ''' </summary>
    Public Function ReloadComputerConfig(ComputerName As String) As ComputerConfig
        SyncLock m_Lock
            If Not m_DB.HasChanges AndAlso File.Exists(ConfigPath) AndAlso File.GetLastWriteTimeUtc(ConfigPath) <> m_LoadedFileTime Then
                LoadFromFile()
            End If
            Return FindOrCreateComputerConfig(ComputerName)
        End SyncLock
    End Function

    ''' <summary>Removes a service with its listen connections and the connections that start or end at it.</summary>
    Public Sub DeleteServiceConfig(ServiceConfigId As Guid)
        SyncLock m_Lock
            Dim Row = m_DB.ServiceConfigs.FindByServiceConfigId(ServiceConfigId)
            If Row Is Nothing Then Return
            For Each c In m_DB.AgentConnections.Where(Function(x) x.RowState <> DataRowState.Deleted AndAlso
                                                          (x.SourceServiceConfigId = ServiceConfigId OrElse x.DestServiceConfigId = ServiceConfigId OrElse x.RouteServiceConfigId = ServiceConfigId)).ToList
                c.Delete()
            Next
            Row.Delete()
            m_Services.Remove(ServiceConfigId)
        End SyncLock
    End Sub
#End Region

#Region "Data set exchange"
    ''' <summary>A copy of the configuration as it stands (changes not yet written included).</summary>
    Public Function CloneConfigDataset() As DBAgentConfig
        SyncLock m_Lock
            Dim cpy = CType(m_DB.Copy, DBAgentConfig)
            cpy.AcceptChanges()
            Return cpy
        End SyncLock
    End Function

    ''' <summary>
    ''' Removes what would break the configuration: services without a computer name or named twice,
    ''' listen connections of no service, connections between services that are not there.
    ''' Returns what was removed.
    ''' </summary>
    Public Function ValidateConfigDB(ds As DBAgentConfig) As List(Of String)
        Dim Errs As New List(Of String)
        Dim Names As New HashSet(Of String)
        For Each r In ds.ServiceConfigs.Where(Function(x) x.RowState <> DataRowState.Deleted).ToList
            If Len(r.ComputerName.Trim) = 0 Then
                Errs.Add("Service " & r.ServiceConfigId.ToString & " has no computer name.")
                r.Delete()
            ElseIf Not Names.Add(r.ComputerName.Trim.ToUpperInvariant) Then
                Errs.Add("Computer " & r.ComputerName & " is configured twice.")
                r.Delete()
            End If
        Next
        Dim Ids As New HashSet(Of Guid)(ds.ServiceConfigs.Where(Function(x) x.RowState <> DataRowState.Deleted).Select(Function(x) x.ServiceConfigId))
        For Each a In ds.AgentConfigs.Where(Function(x) x.RowState <> DataRowState.Deleted).ToList
            If Not Ids.Contains(a.ServiceConfigId) Then
                Errs.Add("Listen connection " & a.AgentConfigId.ToString & " belongs to no service.")
                a.Delete()
            End If
        Next
        For Each c In ds.AgentConnections.Where(Function(x) x.RowState <> DataRowState.Deleted).ToList
            If Not Ids.Contains(c.SourceServiceConfigId) OrElse Not Ids.Contains(c.DestServiceConfigId) OrElse Not Ids.Contains(c.RouteServiceConfigId) Then
                Errs.Add("Connection " & c.ConnectionId.ToString & " refers to a service that is not configured.")
                c.Delete()
            End If
        Next
        For Each e In Errs
            LogMsg(e)
        Next
        Return Errs
    End Function

    ''' <summary>Reads a configuration sent as XML (data only), checked when Validate is set.</summary>
    Public Function ReadAndValidateDB(ConnectionDB As String, Validate As Boolean) As DBAgentConfig
        Dim ds As New DBAgentConfig
        Using sr As New StringReader(ConnectionDB)
            ds.ReadXml(sr, XmlReadMode.IgnoreSchema)
        End Using
        ds.AcceptChanges()
        If Validate Then
            ValidateConfigDB(ds)
            ds.AcceptChanges()
        End If
        Return ds
    End Function

    ''' <summary>
    ''' The configuration of the given computers (services, their listen connections, the connections
    ''' among them) as XML, to be sent to an agent. The agent's registration (Reg1, Reg2) is not part
    ''' of the configuration and is not sent.
    ''' </summary>
    Public Function CloneDBtoXML(Reg1 As String, Reg2 As String, ServerNames As IEnumerable(Of String)) As String
        Dim ds = CloneConfigDataset()
        If ServerNames IsNot Nothing Then
            Dim Keep As New HashSet(Of String)(ServerNames.Select(Function(s) s.ToUpperInvariant))
            For Each r In ds.ServiceConfigs.Where(Function(x) Not Keep.Contains(x.ComputerName.ToUpperInvariant)).ToList
                r.Delete()
            Next
            ValidateConfigDB(ds)
        End If
        ds.AcceptChanges()
        Using sw As New StringWriter
            ds.WriteXml(sw, XmlWriteMode.IgnoreSchema)
            Return sw.ToString
        End Using
    End Function

    ''' <summary>
    ''' Takes in a configuration sent by another machine: services are matched by computer name, listen
    ''' connections and connections by their ids; new ones are added, changed ones updated. The local
    ''' machine's own listen connections stay as they are here. Written to the file when anything changed.
    ''' </summary>
    Public Function MergeConfiguration(ds As DBAgentConfig, SourceMachine As String) As Boolean
        Dim Errs As List(Of String) = Nothing
        Dim Changed As Boolean
        SyncLock m_Lock
            Changed = MergeRows(ds, Errs, True)
            If Changed Then
                LogMsg("Configuration merged from " & SourceMachine)
                WriteXMLDatabase()
            End If
        End SyncLock
        Return Changed
    End Function

    ''' <summary>Takes in a configuration built from the database (no write); ValidationErrs gets what was dropped.</summary>
    Public Sub UpdateConfiguration(ds As DBAgentConfig, ByRef ValidationErrs As List(Of String))
        SyncLock m_Lock
            MergeRows(ds, ValidationErrs, False)
        End SyncLock
    End Sub

    ''' <summary>Replaces the whole configuration by another one.</summary>
    Public Sub ReplaceDataset(ds As DBAgentConfig)
        SyncLock m_Lock
            Dim cpy = CType(ds.Copy, DBAgentConfig)
            ValidateConfigDB(cpy)
            cpy.AcceptChanges()
            SetDataset(cpy)
            m_Loaded = True
            ' The file as it stands now is older than this configuration: no reload replaces it.
            If File.Exists(ConfigPath) Then m_LoadedFileTime = File.GetLastWriteTimeUtc(ConfigPath)
        End SyncLock
    End Sub

    Private Function MergeRows(Src As DBAgentConfig, ByRef Errs As List(Of String), KeepLocalListen As Boolean) As Boolean
        Dim Incoming = CType(Src.Copy, DBAgentConfig)
        Errs = ValidateConfigDB(Incoming)
        Incoming.AcceptChanges()
        Dim Changed As Boolean = False
        Dim LocalUpper = SPIStdBaseWLib.MachineName.LocalMachine.ComputerNameUpper
        Dim IdMap As New Dictionary(Of Guid, Guid)

        For Each db In Incoming.SourceDatabases
            Dim mine = m_DB.SourceDatabases.FindByDBGUID(db.DBGUID)
            If mine Is Nothing Then
                mine = m_DB.SourceDatabases.NewSourceDatabasesRow
                mine.ItemArray = db.ItemArray
                m_DB.SourceDatabases.AddSourceDatabasesRow(mine)
                Changed = True
            Else
                Changed = CopyValues(db, mine, Nothing) Or Changed
            End If
        Next

        For Each svc In Incoming.ServiceConfigs
            Dim mine = FindServiceRow(svc.ComputerName)
            If mine Is Nothing Then
                mine = m_DB.ServiceConfigs.NewServiceConfigsRow
                mine.ItemArray = svc.ItemArray
                If m_DB.ServiceConfigs.FindByServiceConfigId(svc.ServiceConfigId) IsNot Nothing Then mine.ServiceConfigId = Guid.NewGuid
                m_DB.ServiceConfigs.AddServiceConfigsRow(mine)
                Changed = True
            Else
                Changed = CopyValues(svc, mine, "ServiceConfigId") Or Changed
            End If
            IdMap(svc.ServiceConfigId) = mine.ServiceConfigId
            Dim IsLocal = (mine.ComputerName.ToUpperInvariant = LocalUpper)
            If IsLocal AndAlso KeepLocalListen AndAlso mine.GetAgentConfigsRows.Length > 0 Then Continue For
            For Each a In svc.GetAgentConfigsRows
                Dim ma = m_DB.AgentConfigs.FindByAgentConfigId(a.AgentConfigId)
                If ma Is Nothing Then
                    ma = m_DB.AgentConfigs.NewAgentConfigsRow
                    ma.ItemArray = a.ItemArray
                    ma.ServiceConfigId = mine.ServiceConfigId
                    m_DB.AgentConfigs.AddAgentConfigsRow(ma)
                    Changed = True
                Else
                    Changed = CopyValues(a, ma, "ServiceConfigId") Or Changed
                    If ma.ServiceConfigId <> mine.ServiceConfigId Then
                        ma.ServiceConfigId = mine.ServiceConfigId
                        Changed = True
                    End If
                End If
            Next
        Next

        For Each c In Incoming.AgentConnections
            Dim srcId As Guid, dst As Guid, rte As Guid
            If Not IdMap.TryGetValue(c.SourceServiceConfigId, srcId) OrElse Not IdMap.TryGetValue(c.DestServiceConfigId, dst) OrElse
               Not IdMap.TryGetValue(c.RouteServiceConfigId, rte) Then Continue For
            Dim mc = m_DB.AgentConnections.FindByConnectionId(c.ConnectionId)
            If mc Is Nothing Then
                mc = m_DB.AgentConnections.NewAgentConnectionsRow
                mc.ItemArray = c.ItemArray
                m_DB.AgentConnections.AddAgentConnectionsRow(mc)
                Changed = True
            Else
                Changed = CopyValues(c, mc, Nothing) Or Changed
            End If
            If mc.SourceServiceConfigId <> srcId Then mc.SourceServiceConfigId = srcId : Changed = True
            If mc.DestServiceConfigId <> dst Then mc.DestServiceConfigId = dst : Changed = True
            If mc.RouteServiceConfigId <> rte Then mc.RouteServiceConfigId = rte : Changed = True
        Next

        For Each svc In m_Services.Values.ToList
            If svc.Row.RowState = DataRowState.Detached OrElse svc.Row.RowState = DataRowState.Deleted Then
                m_Services.Remove(svc.ServiceConfigId)
            Else
                svc.RefreshConnections()
            End If
        Next
        Return Changed
    End Function

    Private Shared Function CopyValues(Src As DataRow, Dest As DataRow, SkipColumn As String) As Boolean
        Dim Changed = False
        For Each col As DataColumn In Src.Table.Columns
            If col.ColumnName = SkipColumn Then Continue For
            If Not Equals(Src(col.ColumnName), Dest(col.ColumnName)) Then
                Dest(col.ColumnName) = Src(col.ColumnName)
                Changed = True
            End If
        Next
        Return Changed
    End Function
#End Region

#Region "Senders, adapters"
    ''' <summary>
    ''' Checks that a configuration sent by SourceMachine came from one of its addresses: the local
    ''' machine (loopback, pipes), an address the configuration lists for it, or one its name resolves to.
    ''' </summary>
    Public Sub ValidateSendersIPAddress(SourceMachine As String, SenderAddress As String)
        Dim Addr As IPAddress = Nothing
        If Len(SenderAddress) = 0 OrElse SenderAddress.StartsWith("net.pipe:", StringComparison.OrdinalIgnoreCase) Then Return
        If Not IPAddress.TryParse(SenderAddress, Addr) Then
            Throw New MELRADEXException(m_cSPI, Nothing, 0, String.Format("The sender address {0} of {1} is not an IP address. ", SenderAddress, SourceMachine), MELRADEXBase.EventSeverity.ESCritical, MELRADEXBase.EventCategory.ECSecurity)
        End If
        If IPAddress.IsLoopback(Addr) Then Return
        If Addr.IsIPv4MappedToIPv6 Then Addr = Addr.MapToIPv4
        Dim Row = FindServiceRow(SourceMachine)
        If Row IsNot Nothing Then
            For Each s In New ServiceConfig(Me, Row).SendIPAddresses
                Dim a As IPAddress = Nothing
                If IPAddress.TryParse(s, a) AndAlso a.Equals(Addr) Then Return
            Next
        End If
        Try
            For Each a In Dns.GetHostAddresses(SourceMachine)
                If a.IsIPv4MappedToIPv6 Then a = a.MapToIPv4
                If a.Equals(Addr) Then Return
            Next
        Catch ex As Exception
            LogMsg("Name " & SourceMachine & " not resolved: " & ex.Message)
        End Try
        Throw New MELRADEXException(m_cSPI, Nothing, 0, String.Format("Machine {0} is not known at address {1}. ", SourceMachine, SenderAddress), MELRADEXBase.EventSeverity.ESCritical, MELRADEXBase.EventCategory.ECSecurity)
    End Sub

    ''' <summary>The network adapters of this machine; a checked one is used to send from (its addresses are the local send addresses).</summary>
    Public ReadOnly Property AllAdapters As List(Of NetworkAdapterItem)
        Get
            Dim Local = FindOrCreateServiceConfig(SPIStdBaseWLib.MachineName.LocalMachine.ComputerName, "")
            Dim lst As New List(Of NetworkAdapterItem)
            For Each nic In NetworkInterface.GetAllNetworkInterfaces
                If nic.NetworkInterfaceType <> NetworkInterfaceType.Loopback Then
                    lst.Add(New NetworkAdapterItem(Local, nic))
                End If
            Next
            Return lst
        End Get
    End Property
#End Region

#Region "Bindings"
    ''' <summary>
    ''' The WCF binding of a connection: net.tcp, named pipe, HTTP (dual HTTP for the duplex
    ''' contracts), web HTTP or UDP, with the security its encryption type asks for.
    ''' </summary>
    Public Function CreateBinding(BindingType As BindingTypes, EncryptionType As EncryptionTypes, MaxMessageSize As Integer,
                                  IsService As Boolean, Optional TimeoutSeconds As Integer = 0) As Binding
        If EncryptionType = EncryptionTypes.UseDefault Then EncryptionType = ConnectionConfig.DefaultEncryptionType
        If MaxMessageSize <= 0 Then MaxMessageSize = DefaultMaxBuffSize
        Dim b As Binding
        Select Case BindingType
            Case BindingTypes.NetNamedPipe
                Dim p As New NetNamedPipeBinding(NetNamedPipeSecurityMode.None)
                p.MaxReceivedMessageSize = MaxMessageSize
                p.MaxBufferSize = MaxMessageSize
                p.ReaderQuotas.MaxArrayLength = MaxMessageSize
                p.ReaderQuotas.MaxStringContentLength = MaxMessageSize
                b = p
            Case BindingTypes.HTTP, BindingTypes.wcf_WSDualHttpBinding, BindingTypes.wcf_WS2007HttpBinding
                Dim h As New WSDualHttpBinding(If(IsMessageEncryption(EncryptionType), WSDualHttpSecurityMode.Message, WSDualHttpSecurityMode.None))
                h.MaxReceivedMessageSize = MaxMessageSize
                h.ReaderQuotas.MaxArrayLength = MaxMessageSize
                h.ReaderQuotas.MaxStringContentLength = MaxMessageSize
                If IsMessageEncryption(EncryptionType) Then h.Security.Message.AlgorithmSuite = AlgorithmSuite(EncryptionType)
                b = h
            Case BindingTypes.WebHTTP
                Dim w As New BasicHttpBinding(BasicHttpSecurityMode.None)
                w.MaxReceivedMessageSize = MaxMessageSize
                w.MaxBufferSize = MaxMessageSize
                b = w
            Case BindingTypes.UDP
                b = CreateUdpBinding(MaxMessageSize)
            Case Else
                Dim t As New NetTcpBinding(SecurityMode.None)
                Select Case EncryptionType
                    Case EncryptionTypes.None, EncryptionTypes.CompressOnly, EncryptionTypes.LocalMachine
                        t.Security.Mode = SecurityMode.None
                    Case EncryptionTypes.Transport
                        t.Security.Mode = SecurityMode.Transport
                        t.Security.Transport.ClientCredentialType = TcpClientCredentialType.Windows
                    Case EncryptionTypes.TransportWithCredential
                        t.Security.Mode = SecurityMode.TransportWithMessageCredential
                        t.Security.Message.ClientCredentialType = MessageCredentialType.Windows
                    Case EncryptionTypes.Certificate, EncryptionTypes.Required
                        t.Security.Mode = SecurityMode.Transport
                        t.Security.Transport.ClientCredentialType = TcpClientCredentialType.None
                    Case Else
                        t.Security.Mode = SecurityMode.Message
                        t.Security.Message.ClientCredentialType = MessageCredentialType.Windows
                        t.Security.Message.AlgorithmSuite = AlgorithmSuite(EncryptionType)
                End Select
                t.MaxReceivedMessageSize = MaxMessageSize
                t.MaxBufferSize = MaxMessageSize
                t.ReaderQuotas.MaxArrayLength = MaxMessageSize
                t.ReaderQuotas.MaxStringContentLength = MaxMessageSize
                b = t
        End Select
        If TimeoutSeconds > 0 Then
            b.OpenTimeout = TimeSpan.FromSeconds(TimeoutSeconds)
            b.SendTimeout = TimeSpan.FromSeconds(TimeoutSeconds)
        End If
        ' A service keeps an idle session open; a client notices a dead one through its own timeouts.
        b.ReceiveTimeout = If(IsService, TimeSpan.MaxValue, TimeSpan.FromHours(24))
        Return b
    End Function

    ''' <summary>Kept apart: the UDP binding's assembly is loaded only when a UDP connection is made.</summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Shared Function CreateUdpBinding(MaxMessageSize As Integer) As Binding
        Dim u As New UdpBinding()
        u.MaxReceivedMessageSize = MaxMessageSize
        Return u
    End Function

    Private Shared Function IsMessageEncryption(et As EncryptionTypes) As Boolean
        Return et >= EncryptionTypes.Basic256 AndAlso et <= EncryptionTypes.TripleDesSha256Rsa15
    End Function

    Private Shared Function AlgorithmSuite(et As EncryptionTypes) As Security.SecurityAlgorithmSuite
        Select Case et
            Case EncryptionTypes.Basic256 : Return Security.SecurityAlgorithmSuite.Basic256
            Case EncryptionTypes.Basic256Rsa15 : Return Security.SecurityAlgorithmSuite.Basic256Rsa15
            Case EncryptionTypes.Basic256Sha256Rsa15 : Return Security.SecurityAlgorithmSuite.Basic256Sha256Rsa15
            Case EncryptionTypes.TripleDes : Return Security.SecurityAlgorithmSuite.TripleDes
            Case EncryptionTypes.TripleDesRsa15 : Return Security.SecurityAlgorithmSuite.TripleDesRsa15
            Case EncryptionTypes.TripleDesSha256 : Return Security.SecurityAlgorithmSuite.TripleDesSha256
            Case EncryptionTypes.TripleDesSha256Rsa15 : Return Security.SecurityAlgorithmSuite.TripleDesSha256Rsa15
            Case Else : Return Security.SecurityAlgorithmSuite.Basic256Sha256
        End Select
    End Function

    ''' <summary>
    ''' Names the custom binding of an endpoint after its address and keeps TCP connections of
    ''' different endpoints out of each other's pool.
    ''' </summary>
    Public Sub UpdateBinding(CB As CustomBinding, BindingType As BindingTypes, EndpointName As String)
        CB.Name = EndpointName
        Dim tcp = CB.Elements.Find(Of TcpTransportBindingElement)()
        If tcp IsNot Nothing Then tcp.ConnectionPoolSettings.GroupName = EndpointName
        Dim pipe = CB.Elements.Find(Of NamedPipeTransportBindingElement)()
        If pipe IsNot Nothing Then pipe.ConnectionPoolSettings.GroupName = EndpointName
    End Sub
#End Region

End Class

''' <summary>A network adapter of this machine, checked when its addresses are the ones the machine sends from.</summary>
Public Class NetworkAdapterItem
    Private ReadOnly m_Local As ServiceConfig
    Private ReadOnly m_Addresses As List(Of String)

    Friend Sub New(Local As ServiceConfig, Nic As NetworkInterface)
        m_Local = Local
        RAdapterName = Nic.Name
        m_Addresses = (From u In Nic.GetIPProperties.UnicastAddresses Select Addr = u.Address.ToString).ToList
        If m_Addresses.Count > 0 Then RAdapterName &= " (" & String.Join(", ", m_Addresses) & ")"
    End Sub

    Public ReadOnly Property RAdapterName As String

    Public Property BeingConfiguredAtAllON As Boolean
        Get
            Dim Sends = m_Local.SendIPAddresses
            Return m_Addresses.Count > 0 AndAlso m_Addresses.Any(Function(a) Sends.Contains(a))
        End Get
        Set(value As Boolean)
            Dim Sends = m_Local.SendIPAddresses.Where(Function(a) Not m_Addresses.Contains(a)).ToList
            If value Then Sends.AddRange(m_Addresses)
            m_Local.SendIPAddresses = Sends
        End Set
    End Property
End Class
