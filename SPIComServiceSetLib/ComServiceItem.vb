Imports System.ServiceModel.Channels
Imports LandaRia
Imports ValriRiaLib

''' <summary>
''' The connections of a program to the services of one agent (computer): status (ISPIStatus), file
''' I/O (IFileIOService) and journal (ISPIFileJrnl), WCF duplex clients over the listen connections
''' that the local configuration gives for the computer.
''' </summary>
Public Class ComServiceItem
    Implements IDisposable

    Public Delegate Function FileIOFileTaskRequestDelegate(Request As FileTaskRequest, WaitForResponse As Boolean, TimeoutMS As Integer) As FileTaskRequest

    Private ReadOnly m_Parent As ComServiceSet
    Private ReadOnly m_ComServerName As String
    Private ReadOnly m_Lock As New Object
    Private m_ComputerConfig As ComputerConfig

    Private m_StatusFactory As DuplexChannelFactory(Of ISPIStatus)
    Private m_Status As ISPIStatus
    Private m_FileIOFactory As DuplexChannelFactory(Of IFileIOService)
    Private m_FileIO As IFileIOService
    Private m_JrnlFactory As DuplexChannelFactory(Of ISPIFileJrnl)
    Private m_Jrnl As ISPIFileJrnl
    Private m_Connection As ConnectionConfig
    Private m_Dropping As Boolean

    Private ReadOnly m_StatusCallback As StatusCallback
    Private ReadOnly m_FileIOCallback As FileIOCallback
    Private ReadOnly m_JrnlCallback As JrnlCallback

    Friend Sub New(Parent As ComServiceSet, ComServerName As String)
        m_Parent = Parent
        m_ComServerName = ComServerName
        m_ComputerConfig = Parent.clsValriRia.FindOrCreateComputerConfig(ComServerName)
        m_StatusCallback = New StatusCallback(Me)
        m_FileIOCallback = New FileIOCallback(Me)
        m_JrnlCallback = New JrnlCallback(Me)
    End Sub

#Region "Identity and configuration"
    Public ReadOnly Property ParentClass As ComServiceSet
        Get
            Return m_Parent
        End Get
    End Property

    Private ReadOnly Property cSPI As MELRADEXBase
        Get
            Return m_Parent.cSPI
        End Get
    End Property

    ''' <summary>The id of this item in its set, sent to the services as ComServiceId.</summary>
    Public ReadOnly Property ComServerGuid As Guid = Guid.NewGuid

    Public ReadOnly Property ComServerName As String
        Get
            Return m_ComServerName
        End Get
    End Property

    Public ReadOnly Property ServerName As String
        Get
            Return m_ComServerName
        End Get
    End Property

    Public ReadOnly Property ComServerNameUpper As String
        Get
            Return m_ComServerName.ToUpperInvariant
        End Get
    End Property

    Public ReadOnly Property MachineName As SPIStdBaseWLib.MachineName
        Get
            Return New SPIStdBaseWLib.MachineName(m_ComServerName)
        End Get
    End Property

    Public ReadOnly Property OnLocalMachine As Boolean
        Get
            Return ComServerNameUpper = SPIStdBaseWLib.MachineName.LocalMachine.ComputerNameUpper
        End Get
    End Property

    ''' <summary>The configuration of the computer; a program sets it again after the configuration changed.</summary>
    Public Property ComputerConfig As ComputerConfig
        Get
            Return m_ComputerConfig
        End Get
        Set(value As ComputerConfig)
            m_ComputerConfig = value
        End Set
    End Property

    Public Sub RefreshComputerConfig()
        m_ComputerConfig = m_Parent.clsValriRia.ReloadComputerConfig(m_ComServerName)
    End Sub

    Public ReadOnly Property ServiceConfigId As Guid
        Get
            Return m_ComputerConfig.ServiceConfigId
        End Get
    End Property

    Public ReadOnly Property HasScheduler As Boolean
        Get
            Return m_ComputerConfig.HasScheduler
        End Get
    End Property

    Public ReadOnly Property ClientCreatesConnection As Boolean
        Get
            Return m_ComputerConfig.ClientCreatesConnection
        End Get
    End Property

    ''' <summary>The connection in use (the last one connected), else the computer's first destination.</summary>
    Private ReadOnly Property CurrentConnection As ConnectionConfig
        Get
            If m_Connection IsNot Nothing Then Return m_Connection
            Return m_ComputerConfig.DestinationConfigs.FirstOrDefault
        End Get
    End Property

    Public ReadOnly Property AccessName As String
        Get
            Dim c = CurrentConnection
            Return If(c Is Nothing, m_ComServerName, c.AccessName)
        End Get
    End Property

    Public ReadOnly Property BindingType As BindingTypes
        Get
            Dim c = CurrentConnection
            Return If(c Is Nothing, BindingTypes.NetTcp, c.BindingType)
        End Get
    End Property

    Public ReadOnly Property PortNumber As Integer
        Get
            Dim c = CurrentConnection
            Return If(c Is Nothing, ValriRia.DefaultTCPPortNumber, c.PortResolved)
        End Get
    End Property

    Public ReadOnly Property EncryptionType As EncryptionTypes
        Get
            Dim c = CurrentConnection
            Return If(c Is Nothing, ConnectionConfig.DefaultEncryptionType, c.EncryptionTypeResolved)
        End Get
    End Property

    ''' <summary>The computer name, with the access name when the computer is reached under another one.</summary>
    Public Function DisplayName(Optional WithConnection As Boolean = True) As String
        Dim s = m_ComServerName
        If Not String.Equals(AccessName, m_ComServerName, StringComparison.OrdinalIgnoreCase) Then s &= " (" & AccessName & ")"
        If WithConnection AndAlso CurrentConnection IsNot Nothing Then s &= " [" & CurrentConnection.ConnectionNameDisplay & "]"
        Return s
    End Function

    Public Overrides Function ToString() As String
        Return DisplayName(True)
    End Function

    ''' <summary>Version of the file I/O service, known once it was connected.</summary>
    Public ReadOnly Property FileSvcDLLVersion As String = ""
    Public ReadOnly Property ServerTimeDiff As TimeSpan

    ''' <summary>The bandwidth limit of the computer (bytes per millisecond, 0 for none) from its configuration.</summary>
    Public ReadOnly Property LimitBytesPerMS As Single
        Get
            Return m_ComputerConfig.SystemLimitBytesPerMS
        End Get
    End Property

    ''' <summary>The computer was found by discovery (its connections were announced, not configured).</summary>
    Public ReadOnly Property AutoDiscovered As Boolean
        Get
            Return m_ComputerConfig.ListenPorts.Count > 0 AndAlso
                   m_ComputerConfig.ListenPorts.All(Function(c) (c.AgentConfigFlags And AgentConfig_Flags.Discovered) <> 0)
        End Get
    End Property

    ''' <summary>
    ''' Version of remote differential compression on the agent's computer: known for this machine;
    ''' no contract carries it for another one (0).
    ''' </summary>
    Public ReadOnly Property RDCVersion As Integer
        Get
            If Not OnLocalMachine Then Return 0
            Dim MinimumVersion As Integer
            Return MELRADEXServerInfo.RDCVersion(MinimumVersion)
        End Get
    End Property

    ''' <summary>
    ''' A credential as it is sent to the agent: the stored form ("*8", translated under key slot 1) is
    ''' read back and sealed with the public key the agent gave at its file I/O connection (RSA, OAEP);
    ''' without that key the value goes as stored.
    ''' </summary>
    Public Function ProcessValue(Value As String) As String
        Dim EnterExitId As Integer
        Try
            EnterExitId = cSPI.MELRADEXEnter("ComServiceItem.ProcessValue")
            If String.IsNullOrEmpty(Value) Then Return ""
            If String.IsNullOrEmpty(m_PublicKey) Then Return Value
            Dim Plain As String = Value
            If Value.StartsWith("*8", StringComparison.Ordinal) Then Plain = SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(Value, 1)
            Using Rsa As New Security.Cryptography.RSACryptoServiceProvider()
                Rsa.PersistKeyInCsp = False
                Rsa.FromXmlString(m_PublicKey)
                Return Convert.ToBase64String(Rsa.Encrypt(Text.Encoding.UTF8.GetBytes(Plain), True))
            End Using
        Finally
            cSPI.MELRADEXExit(EnterExitId)
        End Try
    End Function
    Private m_PublicKey As String

    Public ReadOnly Property StatusClientState As CommunicationState
        Get
            Dim co = TryCast(m_Status, ICommunicationObject)
            Return If(co Is Nothing, CommunicationState.Closed, co.State)
        End Get
    End Property

    ''' <summary>The agent's version as a number (from its file I/O connection), 0 before it was connected.</summary>
    Public ReadOnly Property AgentVersion As Integer

    ''' <summary>The agent asked to hold back file copies (its last connection status says so).</summary>
    Public ReadOnly Property DelayFileCopies As Boolean

    ''' <summary>Round-trip time in milliseconds of the last connection test from this agent to each computer (upper-case name).</summary>
    Public ReadOnly Property ConnectionsLatency As New ConcurrentDictionary(Of String, Double)

    ''' <summary>The operating system of the agent's computer, asked of the agent the first time.</summary>
    Public ReadOnly Property OSVersionString As String
        Get
            If m_OSVersionString Is Nothing Then
                Dim ex As MELRADEXException = Nothing
                Dim si = GetServerInfo(m_ComServerName, "", "", 0, ex)
                If si Is Nothing OrElse ex IsNot Nothing Then Return ""
                m_OSVersionString = String.Format("Platform {0}, Version {1}.{2}", si.PlatformID, si.VersionMajor, si.VersionMinor)
            End If
            Return m_OSVersionString
        End Get
    End Property
    Private m_OSVersionString As String

    Public Property ForceSendingTraceCommand As Boolean
    Public Property StatusTracingService As RequestTrace.RequestTypes
    Public Property JrnlTracingService As RequestTrace.RequestTypes
    Public Property TracingIOService As RequestTrace.RequestTypes
#End Region

#Region "Connections"
    Public ReadOnly Property StatusConnected As Boolean
        Get
            Return IsOpen(m_Status)
        End Get
    End Property

    Public ReadOnly Property FileIOConnected As Boolean
        Get
            Return IsOpen(m_FileIO)
        End Get
    End Property

    Public ReadOnly Property JrnlConnected As Boolean
        Get
            Return IsOpen(m_Jrnl)
        End Get
    End Property

    Private Shared Function IsOpen(Channel As Object) As Boolean
        Dim co = TryCast(Channel, ICommunicationObject)
        Return co IsNot Nothing AndAlso co.State = CommunicationState.Opened
    End Function

    ''' <summary>The connections to try: the one asked for, else the computer's destinations in order.</summary>
    Private Function Candidates(AgentConfigId As Guid) As List(Of ConnectionConfig)
        If AgentConfigId <> Guid.Empty Then
            Dim c = m_ComputerConfig.ListenPorts.FirstOrDefault(Function(x) x.AgentConfigId = AgentConfigId)
            If c IsNot Nothing Then Return New List(Of ConnectionConfig) From {c}
        End If
        Return m_ComputerConfig.DestinationConfigs
    End Function

    ''' <summary>
    ''' Opens a duplex channel to a service over the first connection that answers; Check calls the
    ''' service once to prove it. Ex is set when none answered.
    ''' </summary>
    Private Function Connect(Of T)(ServiceName As String, Callback As Object, AgentConfigId As Guid, MaxMessageSize As Integer,
                                   Check As Action(Of T), ByRef Factory As DuplexChannelFactory(Of T), ByRef Channel As T,
                                   ByRef ex As MELRADEXException) As Boolean
        Dim EnterExitId As Integer
        Try
            EnterExitId = cSPI.MELRADEXEnter("ComServiceItem.Connect")
            ex = Nothing
            Dim ToTry = Candidates(AgentConfigId)
            If ToTry.Count = 0 Then
                ex = New MELRADEXException(cSPI, Nothing, 0, String.Format("No connection is configured for {0}. ", m_ComServerName))
                Return False
            End If
            Dim ValriRia = m_Parent.clsValriRia
            For Each Conn In ToTry
                Dim NewFactory As DuplexChannelFactory(Of T) = Nothing
                Try
                    Dim Binding = ValriRia.CreateBinding(Conn.BindingType, Conn.EncryptionTypeResolved, MaxMessageSize, False, Conn.TimeoutSeconds)
                    Dim Address As New EndpointAddress(Conn.EndpointAddress(ServiceName))
                    NewFactory = New DuplexChannelFactory(Of T)(New InstanceContext(Callback), Binding, Address)
                    Dim NewChannel As T = NewFactory.CreateChannel
                    CType(NewChannel, ICommunicationObject).Open()
                    If Check IsNot Nothing Then Check(NewChannel)
                    AddHandler CType(NewChannel, ICommunicationObject).Faulted, Sub(s, e) ChannelLost(ServiceName)
                    Factory = NewFactory
                    Channel = NewChannel
                    m_Connection = Conn
                    m_ComputerConfig.CurConnAgentConfigId = Conn.AgentConfigId
                    ex = Nothing
                    Return True
                Catch e As Exception
                    If NewFactory IsNot Nothing Then NewFactory.Abort()
                    ex = New MELRADEXException(cSPI, e, 0, String.Format("Connection to {0} at {1} failed. ", ServiceName, Conn.ConnectionNameDisplay))
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(ex.Message, True, True)
                End Try
            Next
            Return False
        Finally
            cSPI.MELRADEXExit(EnterExitId)
        End Try
    End Function

    Private Sub ChannelLost(ServiceName As String)
        If m_Dropping Then Return
        m_Parent.SignalConnectionLost(Me, New MELRADEXException(cSPI, Nothing, 0, String.Format("Connection to {0} on {1} was lost. ", ServiceName, m_ComServerName)), ServiceName)
    End Sub

    Private Shared Sub CloseFactory(Of T)(ByRef Factory As DuplexChannelFactory(Of T), ByRef Channel As T)
        If Factory IsNot Nothing Then
            Try
                If Factory.State = CommunicationState.Opened Then Factory.Close(TimeSpan.FromSeconds(5)) Else Factory.Abort()
            Catch
                Factory.Abort()
            End Try
        End If
        Factory = Nothing
        Channel = Nothing
    End Sub

    ''' <summary>Closes the connections; those asked to be kept stay open.</summary>
    Public Sub DropConnections(KeepStatus As Boolean, KeepFileIO As Boolean, KeepJrnl As Boolean, LogTaskId As String)
        Dim EnterExitId As Integer
        Try
            EnterExitId = cSPI.MELRADEXEnter("ComServiceItem.DropConnections")
            SyncLock m_Lock
                m_Dropping = True
                Try
                    If Not KeepStatus Then CloseFactory(m_StatusFactory, m_Status)
                    If Not KeepFileIO Then CloseFactory(m_FileIOFactory, m_FileIO)
                    If Not KeepJrnl Then CloseFactory(m_JrnlFactory, m_Jrnl)
                    If Not KeepStatus AndAlso Not KeepFileIO AndAlso Not KeepJrnl Then m_Connection = Nothing
                Finally
                    m_Dropping = False
                End Try
            End SyncLock
        Finally
            cSPI.MELRADEXExit(EnterExitId)
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        DropConnections(False, False, False, "")
    End Sub

    Private Function ProgramType() As Integer
        Return CInt(If(cSPI Is Nothing, MELRADEXBase.MELRADEXProgramIds.Unknown, cSPI.MELRADEXProgramId))
    End Function

    Private Function ClientVersion() As String
        Return If(cSPI Is Nothing, "", cSPI.AssemblyVersion)
    End Function

    Private Function ThrowIfError(exData As MELRADEXExceptionData) As MELRADEXExceptionData
        If exData IsNot Nothing AndAlso exData.ErrNumber <> 0 Then Throw exData.CreateMELRADEXException(cSPI)
        Return exData
    End Function

    ''' <summary>Sends the trace requests set on the item (when connecting, or when forced).</summary>
    Private Sub SendTraceRequest(RequestType As RequestTrace.RequestTypes, Send As Func(Of RequestTrace, MELRADEXExceptionData))
        Dim EnterExitId As Integer
        Try
            EnterExitId = cSPI.MELRADEXEnter("ComServiceItem.SendTraceRequest")
            If RequestType = RequestTrace.RequestTypes.None AndAlso Not ForceSendingTraceCommand Then Return
            Dim Req As New RequestTrace With {.JobId = m_Parent.JobId, .ComServiceId = ComServerGuid, .JobDisplayId = m_Parent.JobDisplayId,
                                              .RequestType = RequestType, .LogDetailLevel = m_Parent.LogDetailLevel, .RequestId = Guid.NewGuid,
                                              .RequestorMachine = SPIStdBaseWLib.MachineName.LocalMachine.ComputerName, .RequestorUserId = Environment.UserName}
            Send(Req)
        Finally
            cSPI.MELRADEXExit(EnterExitId)
        End Try
    End Sub
#End Region

#Region "Status service"
    Public Function StatusConnectToService(ByRef ex As MELRADEXException) As Boolean
        Return StatusConnectToService(Guid.Empty, ex, True)
    End Function

    Public Function StatusConnectToService(AgentConfigId As Guid, ByRef ex As MELRADEXException, Optional KeepCurrent As Boolean = True) As Boolean
        Dim EnterExitId As Integer
        Try
            EnterExitId = cSPI.MELRADEXEnter("ComServiceItem.StatusConnectToService")
            SyncLock m_Lock
                If KeepCurrent AndAlso StatusConnected AndAlso (AgentConfigId = Guid.Empty OrElse (m_Connection IsNot Nothing AndAlso m_Connection.AgentConfigId = AgentConfigId)) Then
                    ex = Nothing
                    Return True
                End If
                CloseFactory(m_StatusFactory, m_Status)
                Dim Local = SPIStdBaseWLib.MachineName.LocalMachine.ComputerName
                Dim Ok = Connect(Of ISPIStatus)(m_Parent.clsValriRia.ServiceName_StatusService, m_StatusCallback, AgentConfigId, m_Parent.clsValriRia.DefaultMaxBuffSize,
                                                Sub(ch)
                                                    Dim st = ch.GetServiceStatus(m_Parent.JobId, ProgramType, Local, ClientVersion, 0)
                                                    If st IsNot Nothing Then _ServerTimeDiff = st.CurrentUTCTime - Date.UtcNow
                                                End Sub, m_StatusFactory, m_Status, ex)
                If Ok Then SendTraceRequest(If(StatusTracingService <> RequestTrace.RequestTypes.None, StatusTracingService, m_Parent.TraceStatusServices), Function(r) m_Status.TraceRequest(r))
                Return Ok
            End SyncLock
        Finally
            cSPI.MELRADEXExit(EnterExitId)
        End Try
    End Function

    Private Function StatusChannel() As ISPIStatus
        Dim ex As MELRADEXException = Nothing
        If Not StatusConnected AndAlso Not StatusConnectToService(ex) Then Throw ex
        Return m_Status
    End Function

    ''' <summary>
    ''' Subscribes under the set's job id, as this machine, user and program where the caller names no
    ''' other; a request that names no details subscribes to all status messages.
    ''' </summary>
    Public Function StatusSubscribe(Request As SubscribeRequest) As MELRADEXExceptionData
        Dim EnterExitId As Integer
        Try
            EnterExitId = cSPI.MELRADEXEnter("ComServiceItem.StatusSubscribe")
            If Request.ComServiceId = Guid.Empty Then Request.ComServiceId = ComServerGuid
            If Request.DetailsNeeded = SubscribeRequest.StatusDetailFlags.None Then Request.DetailsNeeded = SubscribeRequest.StatusDetailFlags.AllNeeded
            If Request.RequestorJobId = Guid.Empty Then Request.RequestorJobId = m_Parent.JobId
            If Len(Request.RequestorMachine) = 0 Then Request.RequestorMachine = SPIStdBaseWLib.MachineName.LocalMachine.ComputerName
            If Len(Request.RequestorUserId) = 0 Then Request.RequestorUserId = Environment.UserName
            If Request.SubscriberType = MELRADEXBase.MELRADEXProgramIds.Unknown Then Request.SubscriberType = CType(ProgramType(), MELRADEXBase.MELRADEXProgramIds)
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(Request.ToString, True, True)
            Return ThrowIfError(StatusChannel.Subscribe(Request))
        Finally
            cSPI.MELRADEXExit(EnterExitId)
        End Try
    End Function

    ''' <summary>Publishes as this program, machine and user where the publisher names no other.</summary>
    Public Function StatusPublish(PublisherInfo As PublisherInfo) As MELRADEXExceptionData
        Dim EnterExitId As Integer
        Try
            EnterExitId = cSPI.MELRADEXEnter("ComServiceItem.StatusPublish")
            If PublisherInfo.PublisherType = MELRADEXBase.MELRADEXProgramIds.Unknown Then PublisherInfo.PublisherType = CType(ProgramType(), MELRADEXBase.MELRADEXProgramIds)
            If Len(PublisherInfo.PublisherMachine) = 0 Then PublisherInfo.PublisherMachine = SPIStdBaseWLib.MachineName.LocalMachine.ComputerName
            If Len(PublisherInfo.PublisherUserId) = 0 Then PublisherInfo.PublisherUserId = Environment.UserName
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(PublisherInfo.ToString, True, True)
            Return ThrowIfError(StatusChannel.Publish(PublisherInfo))
        Finally
            cSPI.MELRADEXExit(EnterExitId)
        End Try
    End Function

    ''' <summary>The requester of a command (set's job id, this machine, user and program) where the caller names none.</summary>
    Private Sub FillRequestor(Request As CommandRequest)
        If Request.RequestId = Guid.Empty Then Request.RequestId = Guid.NewGuid
        If Request.ComServiceId = Guid.Empty Then Request.ComServiceId = ComServerGuid
        If Request.RequestorJobId = Guid.Empty Then Request.RequestorJobId = m_Parent.JobId
        If Len(Request.RequestorMachine) = 0 Then Request.RequestorMachine = SPIStdBaseWLib.MachineName.LocalMachine.ComputerName
        If Len(Request.RequestorUserId) = 0 Then Request.RequestorUserId = Environment.UserName
        If Request.ProgramType = MELRADEXBase.MELRADEXProgramIds.Unknown Then Request.ProgramType = CType(ProgramType(), MELRADEXBase.MELRADEXProgramIds)
    End Sub

    ''' <summary>Sends a command; what the service answers (e.g. no subscriber for it) is also set as its ExData.</summary>
    Public Function StatusSendCommand(Request As CommandRequest) As MELRADEXExceptionData
        Dim EnterExitId As Integer
        Try
            EnterExitId = cSPI.MELRADEXEnter("ComServiceItem.StatusSendCommand")
            FillRequestor(Request)
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(Request.ToString, True, True)
            Dim exData = ThrowIfError(StatusChannel.SendCommand(Request))
            If exData IsNot Nothing Then Request.ExData = exData
            Return exData
        Finally
            cSPI.MELRADEXExit(EnterExitId)
        End Try
    End Function

    ''' <summary>
    ''' Sends a command and waits for its completion (within the connection's timeout, at least
    ''' 60 s): the fields of the completion but its routing JobId are copied into Request. Returns
    ''' Request.ExData: the completion's, the service's answer when it was not sent on, or a timeout.
    ''' </summary>
    Public Function StatusSendCommandAsync(Request As CommandRequest) As Task(Of MELRADEXExceptionData)
        FillRequestor(Request)
        Return Task.Run(Function()
                            Dim EnterExitId As Integer
                            Dim Pending = m_Parent.AddPending(Request.RequestId)
                            Try
                                EnterExitId = cSPI.MELRADEXEnter("ComServiceItem.StatusSendCommandAsync")
                                If StatusSendCommand(Request) IsNot Nothing Then Return Request.ExData
                                If Not Pending.Done.Wait(TimeSpan.FromSeconds(Math.Max(60, CurrentTimeoutSeconds))) OrElse Pending.Aborted Then
                                    Request.ExData = New MELRADEXExceptionData(New TimeoutException(String.Format("No completion of {0} from {1}.", Request.CommandType, m_ComServerName)))
                                    Return Request.ExData
                                End If
                                For Each p In GetType(CommandRequest).GetProperties
                                    If p.IsDefined(GetType(Runtime.Serialization.DataMemberAttribute), False) AndAlso p.Name <> NameOf(CommandRequest.JobId) Then p.SetValue(Request, p.GetValue(Pending.Response))
                                Next
                                Return Request.ExData
                            Finally
                                m_Parent.RemovePending(Request.RequestId)
                                cSPI.MELRADEXExit(EnterExitId)
                            End Try
                        End Function)
    End Function

    ''' <summary>Sends the completion of a command back to its requester.</summary>
    Public Function StatusSendCommandCompletion(Request As CommandRequest) As MELRADEXExceptionData
        Dim EnterExitId As Integer
        Try
            EnterExitId = cSPI.MELRADEXEnter("ComServiceItem.StatusSendCommandCompletion")
            FillRequestor(Request)
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(Request.ToString, True, True)
            Return ThrowIfError(StatusChannel.SendCommandCompletion(Request))
        Finally
            cSPI.MELRADEXExit(EnterExitId)
        End Try
    End Function

    Public Function StatusGetServiceStatus(Optional Flags As StatusServiceStatus.Status_Flags = StatusServiceStatus.Status_Flags.None) As StatusServiceStatus
        Dim st = StatusChannel.GetServiceStatus(m_Parent.JobId, ProgramType, SPIStdBaseWLib.MachineName.LocalMachine.ComputerName, ClientVersion, CInt(Flags))
        If st IsNot Nothing Then _ServerTimeDiff = st.CurrentUTCTime - Date.UtcNow
        Return st
    End Function

    ''' <summary>Sends a configuration (XML of DBAgentConfig) to the agent's status service to merge.</summary>
    Public Function StatusMergeConfig(ConnectionDB As String, JobDisplayId As String, Options As Integer) As MELRADEXExceptionData
        If Len(JobDisplayId) = 0 Then JobDisplayId = m_Parent.JobDisplayId
        Return ThrowIfError(StatusChannel.MergeConfig(ConnectionDB, JobDisplayId, Options))
    End Function

#End Region

#Region "File I/O service"
    Public Function FileIOConnectToService(ByRef ex As MELRADEXException) As Boolean
        Return FileIOConnectToService(Guid.Empty, ex, Guid.Empty, "", False)
    End Function

    Public Function FileIOConnectToService(AgentConfigId As Guid, ByRef ex As MELRADEXException) As Boolean
        Return FileIOConnectToService(AgentConfigId, ex, Guid.Empty, "", False)
    End Function

    ''' <summary>Connects to the file I/O service (for the given job, the set's own job when none); Reconnect drops an open connection first.</summary>
    Public Function FileIOConnectToService(AgentConfigId As Guid, ByRef ex As MELRADEXException, JobId As Guid, JobDisplayId As String, Reconnect As Boolean) As Boolean
        Dim EnterExitId As Integer
        Try
            EnterExitId = cSPI.MELRADEXEnter("ComServiceItem.FileIOConnectToService")
            SyncLock m_Lock
                If Not Reconnect AndAlso FileIOConnected AndAlso (AgentConfigId = Guid.Empty OrElse (m_Connection IsNot Nothing AndAlso m_Connection.AgentConfigId = AgentConfigId)) Then
                    ex = Nothing
                    Return True
                End If
                CloseFactory(m_FileIOFactory, m_FileIO)
                If JobId = Guid.Empty Then JobId = m_Parent.JobId
                If Len(JobDisplayId) = 0 Then JobDisplayId = m_Parent.JobDisplayId
                Dim ConnectReply As FileIOConnectData = Nothing
                Dim Ok = Connect(Of IFileIOService)(m_Parent.clsValriRia.ServiceName_FileIOService, m_FileIOCallback, AgentConfigId, m_Parent.clsValriRia.DefaultIOMaxBuffSize,
                                                    Sub(ch)
                                                        Dim ClientData As New FileIOConnectData With {.ComputerName = SPIStdBaseWLib.MachineName.LocalMachine.ComputerName,
                                                            .VersionString = ClientVersion(), .JobKey = ComServerGuid}
                                                        ConnectReply = ch.ConnectToService(ProgramType, AccessName, JobId, JobDisplayId, ClientData)
                                                        If ConnectReply IsNot Nothing Then ThrowIfError(ConnectReply.ExData)
                                                    End Sub, m_FileIOFactory, m_FileIO, ex)
                If Ok Then
                    If ConnectReply IsNot Nothing Then
                        _FileSvcDLLVersion = If(ConnectReply.VersionString, "")
                        _AgentVersion = ConnectReply.VersionInt
                        m_PublicKey = ConnectReply.PublicCert
                    End If
                    Dim TraceType = If(TracingIOService <> RequestTrace.RequestTypes.None, TracingIOService, m_Parent.TraceIOJob)
                    SendTraceRequest(TraceType, Function(r) m_FileIO.ExecuteRequest(r))
                End If
                Return Ok
            End SyncLock
        Finally
            cSPI.MELRADEXExit(EnterExitId)
        End Try
    End Function

    Private Function FileIOChannel() As IFileIOService
        Dim ex As MELRADEXException = Nothing
        If Not FileIOConnected AndAlso Not FileIOConnectToService(ex) Then Throw ex
        Return m_FileIO
    End Function

    ''' <summary>
    ''' Sends a request to the file I/O service. With WaitForResponse the answer (the request sent back
    ''' through FileIOResponse) is returned, or Nothing when none came within TimeoutMS or the request
    ''' was aborted; else Nothing at once.
    ''' </summary>
    Public Function FileIOFileTaskRequest(Request As FileTaskRequest, WaitForResponse As Boolean, TimeoutMS As Integer) As FileTaskRequest
        Dim EnterExitId As Integer
        Try
            EnterExitId = cSPI.MELRADEXEnter("ComServiceItem.FileIOFileTaskRequest")
            If Request.RequestId = Guid.Empty Then Request.RequestId = Guid.NewGuid
            If Request.JobId = Guid.Empty Then Request.JobId = m_Parent.JobId
            If Len(Request.JobDisplayId) = 0 Then Request.JobDisplayId = m_Parent.JobDisplayId
            Dim Channel = FileIOChannel()
            If Not WaitForResponse Then
                Channel.FileIORequest(Request)
                Return Nothing
            End If
            Dim Pending = m_Parent.AddPending(Request.RequestId)
            Try
                Channel.FileIORequest(Request)
                If Not Pending.Done.Wait(If(TimeoutMS <= 0, Threading.Timeout.Infinite, TimeoutMS)) OrElse Pending.Aborted Then Return Nothing
                Return TryCast(Pending.Response, FileTaskRequest)
            Finally
                m_Parent.RemovePending(Request.RequestId)
            End Try
        Finally
            cSPI.MELRADEXExit(EnterExitId)
        End Try
    End Function

    ''' <summary>Runs a browse step at the agent and fills Request with its answer (objects, exception, flags).</summary>
    Public Sub FileIOBrowse(ByRef Request As BrowseRequest)
        Dim EnterExitId As Integer
        Try
            EnterExitId = cSPI.MELRADEXEnter("ComServiceItem.FileIOBrowse")
            If Request.RequestId = Guid.Empty Then Request.RequestId = Guid.NewGuid
            If Len(Request.JobDisplayId) = 0 Then Request.JobDisplayId = m_Parent.JobDisplayId
            Request.SourceMachine = SPIStdBaseWLib.MachineName.LocalMachine.ComputerName
            Request.SourceId = m_Parent.SourceId
            Dim Channel = FileIOChannel()
            Dim Pending = m_Parent.AddPending(Request.RequestId)
            Try
                Channel.BrowseWithReply(Request)
                If Pending.Done.Wait(TimeSpan.FromSeconds(Math.Max(60, CurrentTimeoutSeconds))) AndAlso Not Pending.Aborted Then
                    Dim Answer = TryCast(Pending.Response, BrowseRequest)
                    If Answer IsNot Nothing Then Request = Answer
                Else
                    Request.ExceptionData = New MELRADEXExceptionData(New TimeoutException("No browse answer from " & m_ComServerName & "."))
                End If
            Finally
                m_Parent.RemovePending(Request.RequestId)
            End Try
        Finally
            cSPI.MELRADEXExit(EnterExitId)
        End Try
    End Sub

    Private Function CurrentTimeoutSeconds() As Integer
        Dim c = CurrentConnection
        Return If(c Is Nothing, 0, CInt(c.TimeoutSeconds))
    End Function

    Public Function GetIOServiceStatus() As IOServiceStatus
        Return FileIOChannel.GetServiceStatus(m_Parent.JobId, ProgramType, SPIStdBaseWLib.MachineName.LocalMachine.ComputerName)
    End Function

    ''' <summary>The progress of this program's block copies at the agent.</summary>
    Public Function GetCopyProgress() As FileActionStatus()
        Return FileIOChannel.GetCopyProgress(New CopyProgressRequest With {.JobId = m_Parent.JobId, .ComServiceId = ComServerGuid, .RequestId = Guid.NewGuid})
    End Function

    ''' <summary>
    ''' Has the agent test its outbound connection to another computer (all its connections when
    ''' DestConfigId is empty). The agent's report comes back, passed (ErrNumber 0) or failed;
    ''' Nothing when it sent none.
    ''' </summary>
    Public Function FileIOTestOutboundConnection(DestComputerName As String, DestConfigId As Guid, Options As Integer) As MELRADEXException
        Dim EnterExitId As Integer
        Try
            EnterExitId = cSPI.MELRADEXEnter("ComServiceItem.FileIOTestOutboundConnection")
            Try
                Dim Channel = FileIOChannel()
                Dim Watch = Stopwatch.StartNew
                Dim exData = Channel.TestOutboundConnection(Guid.NewGuid, m_Parent.JobDisplayId, DestComputerName, DestConfigId, Options)
                If exData Is Nothing Then Return Nothing
                If exData.ErrNumber = 0 Then ConnectionsLatency(DestComputerName.ToUpperInvariant) = Watch.Elapsed.TotalMilliseconds
                Return exData.CreateMELRADEXException(cSPI)
            Catch ex As MELRADEXException
                Return ex
            Catch ex As Exception
                Return New MELRADEXException(cSPI, ex, 0, "Test of the outbound connection failed. ")
            End Try
        Finally
            cSPI.MELRADEXExit(EnterExitId)
        End Try
    End Function

    ''' <summary>
    ''' The parts of a path as the agent sees them (variables expanded, server set, UNC form as asked).
    ''' Worked out here for this machine; else asked of the agent. Ex is set when that failed.
    ''' </summary>
    Public Function GetFilePathInfo(FilePath As String, ExpandVariables As Boolean, SetServerName As Boolean, SetUNCPath As Boolean,
                                    RootPathLength As Integer, NetType As Integer, ServerName As String, Privileges As MELRADEXEnums.TokenPrivileges,
                                    AgentReg1 As String, AgentReg2 As String, ByRef ex As MELRADEXException) As MELRADEXPathInfo
        Dim EnterExitId As Integer
        Try
            EnterExitId = cSPI.MELRADEXEnter("ComServiceItem.GetFilePathInfo")
            ex = Nothing
            Try
                If OnLocalMachine Then
                    Return New MELRADEXPathInfo(FilePath, ExpandVariables, SetServerName, RootPathLength, SetUNCPath, NetType, ServerName)
                End If
                Dim Flags = MELRADEXPathRequest.MELRADEX_PathParts_Flags.None
                If ExpandVariables Then Flags = Flags Or MELRADEXPathRequest.MELRADEX_PathParts_Flags.MELRADEX_PathParts_Flag_Expand
                If SetServerName Then Flags = Flags Or MELRADEXPathRequest.MELRADEX_PathParts_Flags.MELRADEX_PathParts_Flag_SetServer
                If SetUNCPath Then Flags = Flags Or MELRADEXPathRequest.MELRADEX_PathParts_Flags.MELRADEX_PathParts_Flag_MakeUNC
                Dim Req As New FileTaskRequest With {.FileAction = FileTaskRequest.ActionRequests.PathInfo, .AgentReg1 = AgentReg1, .AgentReg2 = AgentReg2,
                    .PathRequest = New MELRADEXPathRequest With {.FilePath = FilePath, .Flags = Flags, .RootPathLength = RootPathLength, .NetType = NetType, .ServerName = ServerName}}
                Dim Answer = FileIOFileTaskRequest(Req, True, 60000)
                If Answer Is Nothing Then Throw New TimeoutException(String.Format("No path information from {0} for {1}.", m_ComServerName, FilePath))
                If Answer.exData IsNot Nothing AndAlso Answer.exData.ErrNumber <> 0 Then Throw Answer.exData.CreateMELRADEXException(cSPI)
                If Answer.PathRequest Is Nothing OrElse Answer.PathRequest.FilePathInfo Is Nothing Then Throw New InvalidOperationException(String.Format("{0} returned no path information for {1}.", m_ComServerName, FilePath))
                Return Answer.PathRequest.FilePathInfo
            Catch e As MELRADEXException
                ex = e
            Catch e As Exception
                ex = New MELRADEXException(cSPI, e, 0, "Path information not had. ")
            End Try
            Return Nothing
        Finally
            cSPI.MELRADEXExit(EnterExitId)
        End Try
    End Function

    ''' <summary>What the agent knows of a server (platform, version, domain, SID, the privileges it holds there). Ex is set when that failed.</summary>
    Public Function GetServerInfo(ServerName As String, AgentReg1 As String, AgentReg2 As String, Privileges As MELRADEXEnums.TokenPrivileges,
                                  ByRef ex As MELRADEXException) As ServerInfo
        Dim EnterExitId As Integer
        Try
            EnterExitId = cSPI.MELRADEXEnter("ComServiceItem.GetServerInfo")
            ex = Nothing
            Try
                Dim Req As New FileTaskRequest With {.FileAction = FileTaskRequest.ActionRequests.ServerInfo, .AgentReg1 = AgentReg1, .AgentReg2 = AgentReg2,
                    .ServerInfo = New ServerInfo With {.ServerName = ServerName, .RequiredPrivileges = Privileges}}
                Dim Answer = FileIOFileTaskRequest(Req, True, 60000)
                If Answer Is Nothing Then Throw New TimeoutException(String.Format("No server information from {0} for {1}.", m_ComServerName, ServerName))
                If Answer.exData IsNot Nothing AndAlso Answer.exData.ErrNumber <> 0 Then Throw Answer.exData.CreateMELRADEXException(cSPI)
                Return Answer.ServerInfo
            Catch e As MELRADEXException
                ex = e
            Catch e As Exception
                ex = New MELRADEXException(cSPI, e, 0, "Server information not had. ")
            End Try
            Return Nothing
        Finally
            cSPI.MELRADEXExit(EnterExitId)
        End Try
    End Function

    Friend Sub OnConnectionStatus(Status As ConnectionStatus)
        _DelayFileCopies = (Status.ConnStatus And ConnectionStatus.ConnectionStatuses.DelayFileCopies) <> 0
    End Sub

    ''' <summary>An answer of the agent: its errors, sent in their serialized form, are set again as exceptions (ex, each path's ResultEx).</summary>
    Friend Sub OnFileIOResponse(Request As FileTaskRequest)
        Dim EnterExitId As Integer
        Try
            EnterExitId = cSPI.MELRADEXEnter("ComServiceItem.OnFileIOResponse")
            If Request.exData IsNot Nothing Then Request.ex = Request.exData.CreateMELRADEXException(cSPI)
            For Each Path In If(Request.ActionPaths, {}).Where(Function(ap) ap IsNot Nothing AndAlso ap.ResultExData IsNot Nothing)
                Path.ResultEx = Path.ResultExData.CreateMELRADEXException(cSPI)
            Next
            m_Parent.CompletePending(Request.RequestId, Request)
        Finally
            cSPI.MELRADEXExit(EnterExitId)
        End Try
    End Sub

    Friend Sub OnBrowseResponse(Request As BrowseRequest)
        m_Parent.CompletePending(Request.RequestId, Request)
    End Sub
#End Region

#Region "Journal service"
    Public Function JrnlConnectToService(ByRef ex As MELRADEXException) As Boolean
        Return JrnlConnectToService(Guid.Empty, ex)
    End Function

    Public Function JrnlConnectToService(AgentConfigId As Guid, ByRef ex As MELRADEXException) As Boolean
        Dim EnterExitId As Integer
        Try
            EnterExitId = cSPI.MELRADEXEnter("ComServiceItem.JrnlConnectToService")
            SyncLock m_Lock
                If JrnlConnected AndAlso (AgentConfigId = Guid.Empty OrElse (m_Connection IsNot Nothing AndAlso m_Connection.AgentConfigId = AgentConfigId)) Then
                    ex = Nothing
                    Return True
                End If
                CloseFactory(m_JrnlFactory, m_Jrnl)
                Dim Local = SPIStdBaseWLib.MachineName.LocalMachine.ComputerName
                Dim Ok = Connect(Of ISPIFileJrnl)(m_Parent.clsValriRia.ServiceName_JrnlService, m_JrnlCallback, AgentConfigId, m_Parent.clsValriRia.DefaultMaxBuffSize,
                                                  Sub(ch) ch.GetServiceStatus(m_Parent.JobId, ProgramType, Local, ClientVersion, 0), m_JrnlFactory, m_Jrnl, ex)
                If Ok Then SendTraceRequest(JrnlTracingService, Function(r) m_Jrnl.ExecuteRequest(r))
                Return Ok
            End SyncLock
        Finally
            cSPI.MELRADEXExit(EnterExitId)
        End Try
    End Function
#End Region

#Region "Callbacks"
    ''' <summary>What the status service sends back: handed to the set's events.</summary>
    <CallbackBehavior(ConcurrencyMode:=ConcurrencyMode.Multiple, UseSynchronizationContext:=False)>
    Private Class StatusCallback
        Implements ISPIStatusCallback
        Private ReadOnly m_Item As ComServiceItem

        Public Sub New(Item As ComServiceItem)
            m_Item = Item
        End Sub

        Private ReadOnly Property SetOf As ComServiceSet
            Get
                Return m_Item.m_Parent
            End Get
        End Property

        Public Sub CallbackObjectChanged(ObjectChange As ObjectChange, ComServiceId As Guid) Implements ISPIStatusCallback.CallbackObjectChanged
            SetOf.OnStatusObjectChange(ObjectChange, ComServiceId)
        End Sub
        Public Function CallbackObjectChangedWithReply(ObjectChange As ObjectChange, ComServiceId As Guid) As String Implements ISPIStatusCallback.CallbackObjectChangedWithReply
            CallbackObjectChanged(ObjectChange, ComServiceId)
            Return ""
        End Function
        Public Sub CallbackStatusPublisherRequest(StatusNeedChangeInfo As PublisherRequest) Implements ISPIStatusCallback.CallbackStatusPublisherRequest
        End Sub
        Public Function CallbackStatusPublisherRequestWithReply(StatusNeedChangeInfo As PublisherRequest) As String Implements ISPIStatusCallback.CallbackStatusPublisherRequestWithReply
            Return ""
        End Function
        Public Sub CallbackStatusPackages(StatusPackages() As StatusPackage, ComServiceId As Guid) Implements ISPIStatusCallback.CallbackStatusPackages
            SetOf.OnStatusPackages(StatusPackages, ComServiceId)
        End Sub
        Public Function CallbackStatusPackagesWithReply(StatusPackages() As StatusPackage, ComServiceId As Guid) As String Implements ISPIStatusCallback.CallbackStatusPackagesWithReply
            CallbackStatusPackages(StatusPackages, ComServiceId)
            Return ""
        End Function
        ''' <summary>A command that names this set as its requester is the completion of one it sent: it goes to the caller waiting for it.</summary>
        Public Sub CallbackCommand(CommandRequest As CommandRequest, ComServiceId As Guid) Implements ISPIStatusCallback.CallbackCommand
            If CommandRequest.RequestorJobId = SetOf.JobId Then
                CallbackCommandCompleted(CommandRequest, ComServiceId)
            Else
                SetOf.OnStatusCommand(CommandRequest, ComServiceId)
            End If
        End Sub
        Public Function CallbackCommandWithReply(CommandRequest As CommandRequest, ComServiceId As Guid) As String Implements ISPIStatusCallback.CallbackCommandWithReply
            CallbackCommand(CommandRequest, ComServiceId)
            Return ""
        End Function
        Public Sub CallbackCommandCompleted(CommandRequest As CommandRequest, ComServiceId As Guid) Implements ISPIStatusCallback.CallbackCommandCompleted
            SetOf.CompletePending(CommandRequest.RequestId, CommandRequest)
        End Sub
        Public Function CallbackCommandCompletedWithReply(CommandRequest As CommandRequest, ComServiceId As Guid) As String Implements ISPIStatusCallback.CallbackCommandCompletedWithReply
            CallbackCommandCompleted(CommandRequest, ComServiceId)
            Return ""
        End Function
        Public Function CallbackLicenseUpdate(ServiceLicenses As LicenseUpdate) As LicenseUpdate Implements ISPIStatusCallback.CallbackLicenseUpdate
            Return SetOf.OnLicenseUpdate(ServiceLicenses)
        End Function
        Public Function MergeConfigCallback(ConnectionDB As String, JobDisplayId As String, Options As Integer) As MELRADEXExceptionData Implements ISPIStatusCallback.MergeConfigCallback
            Dim EnterExitId As Integer
            Try
                EnterExitId = m_Item.cSPI.MELRADEXEnter("ComServiceItem.MergeConfigCallback")
                Try
                    Dim ds = SetOf.clsValriRia.ReadAndValidateDB(ConnectionDB, True)
                    SetOf.clsValriRia.MergeConfiguration(ds, m_Item.ComServerName)
                    Return Nothing
                Catch ex As Exception
                    Return New MELRADEXExceptionData(ex)
                End Try
            Finally
                m_Item.cSPI.MELRADEXExit(EnterExitId)
            End Try
        End Function
        ''' <summary>The service sends status packages serialized (StatusPackages) over a connection.</summary>
        Public Sub CallbackMELRADEXSerialized(MELRADEXSerialized As MELRADEXSerialized) Implements ISPIStatusCallback.CallbackMELRADEXSerialized
            If MELRADEXSerialized.ObjectType <> MELRADEXSerialized.ObjectTypes.StatusPackages Then Return
            Dim Pkgs = MELRADEXSerialized.Deserialize(Of StatusPackages)()
            SetOf.OnStatusPackages(Pkgs.Packages, Pkgs.ComServiceId)
        End Sub
        Public Function CallbackMELRADEXSerializedWithReply(MELRADEXSerialized As MELRADEXSerialized) As MELRADEXSerialized Implements ISPIStatusCallback.CallbackMELRADEXSerializedWithReply
            CallbackMELRADEXSerialized(MELRADEXSerialized)
            Return Nothing
        End Function
        Public Function CallbackTraceRequest(Request As RequestTrace) As MELRADEXExceptionData Implements ISPIStatusCallback.CallbackTraceRequest
            Return Nothing
        End Function
        Public Function CallbackGetServiceStatus(JobId As Guid, ProgramType As Integer, RequestorMachine As String, ClientVersionString As String, ClientFlags As Integer) As StatusServiceStatus Implements ISPIStatusCallback.CallbackGetServiceStatus
            Return New StatusServiceStatus With {.ServiceVersionString = m_Item.ClientVersion}
        End Function
        Public Sub CallbackRestartService(AuthKey As String) Implements ISPIStatusCallback.CallbackRestartService
        End Sub
    End Class

    ''' <summary>What the file I/O service sends back: answers to waiting requests and browses.</summary>
    <CallbackBehavior(ConcurrencyMode:=ConcurrencyMode.Multiple, UseSynchronizationContext:=False)>
    Private Class FileIOCallback
        Implements IFileIOCallback
        Private ReadOnly m_Item As ComServiceItem

        Public Sub New(Item As ComServiceItem)
            m_Item = Item
        End Sub

        Public Sub FileIOResponse(Request As FileTaskRequest) Implements IFileIOCallback.FileIOResponse
            m_Item.OnFileIOResponse(Request)
        End Sub
        Public Function FileIOResponseWithReply(Request As FileTaskRequest) As FileTaskRequestReply Implements IFileIOCallback.FileIOResponseWithReply
            m_Item.OnFileIOResponse(Request)
            Return New FileTaskRequestReply
        End Function
        Public Sub FileIORequestViaCallback(Request As FileTaskRequest) Implements IFileIOCallback.FileIORequestViaCallback
            m_Item.OnFileIOResponse(Request)
        End Sub
        Public Function FileIORequestViaCallbackWithReply(Request As FileTaskRequest) As FileTaskRequestReply Implements IFileIOCallback.FileIORequestViaCallbackWithReply
            m_Item.OnFileIOResponse(Request)
            Return New FileTaskRequestReply
        End Function
        Public Sub BrowseResponse(BrowseRequest As BrowseRequest) Implements IFileIOCallback.BrowseResponse
            m_Item.OnBrowseResponse(BrowseRequest)
        End Sub
        Public Function BrowseResponseWithReply(BrowseRequest As BrowseRequest) As FileTaskRequestReply Implements IFileIOCallback.BrowseResponseWithReply
            m_Item.OnBrowseResponse(BrowseRequest)
            Return New FileTaskRequestReply
        End Function
        Public Sub CallbackConnectionStatus(ConnectionStatus As ConnectionStatus) Implements IFileIOCallback.CallbackConnectionStatus
            m_Item.OnConnectionStatus(ConnectionStatus)
        End Sub
        Public Function CallbackConnectionStatusWithReply(ConnectionStatus As ConnectionStatus) As ConnectionStatus Implements IFileIOCallback.CallbackConnectionStatusWithReply
            m_Item.OnConnectionStatus(ConnectionStatus)
            Return ConnectionStatus
        End Function
        Public Sub CallbackPingCopyBlockTask(TaskId As Guid) Implements IFileIOCallback.CallbackPingCopyBlockTask
        End Sub
        Public Function CallbackPingCopyBlockTaskWithReply(TaskId As Guid) As String Implements IFileIOCallback.CallbackPingCopyBlockTaskWithReply
            Return ""
        End Function
        Public Sub CallbackMELRADEXSerialized(MELRADEXSerialized As MELRADEXSerialized) Implements IFileIOCallback.CallbackMELRADEXSerialized
        End Sub
        Public Function CallbackMELRADEXSerializedWithReply(MELRADEXSerialized As MELRADEXSerialized) As MELRADEXSerialized Implements IFileIOCallback.CallbackMELRADEXSerializedWithReply
            Return Nothing
        End Function
        Public Function CallbackConnectToService(Type As Integer, AccessName As String, JobId As Guid, JobDisplayId As String, ClientData As FileIOConnectData) As FileIOConnectData Implements IFileIOCallback.CallbackConnectToService
            Return New FileIOConnectData With {.ComputerName = SPIStdBaseWLib.MachineName.LocalMachine.ComputerName, .VersionString = m_Item.ClientVersion}
        End Function
        Public Function CallbackGetCopyProgress(CopyProgressRequest As CopyProgressRequest) As FileActionStatus() Implements IFileIOCallback.CallbackGetCopyProgress
            Return New FileActionStatus() {}
        End Function
        Public Function CallbackBrowse(BrowseRequest As BrowseRequest) As FileTaskRequestReply Implements IFileIOCallback.CallbackBrowse
            Return New FileTaskRequestReply
        End Function
        Public Function CallbackExecuteRequest(Request As RequestTrace) As MELRADEXExceptionData Implements IFileIOCallback.CallbackExecuteRequest
            Return Nothing
        End Function
        Public Function CallbackGetServiceStatus(JobId As Guid, ProgramType As Integer, RequestorMachine As String) As IOServiceStatus Implements IFileIOCallback.CallbackGetServiceStatus
            Return New IOServiceStatus With {.ServiceVersionString = m_Item.ClientVersion}
        End Function
        Public Function CallbackSetCredentials(Credentials As MELRADEXCredentials) As MELRADEXExceptionData Implements IFileIOCallback.CallbackSetCredentials
            Return Nothing
        End Function
    End Class

    ''' <summary>What the journal service sends back to a client that only queries it.</summary>
    <CallbackBehavior(ConcurrencyMode:=ConcurrencyMode.Multiple, UseSynchronizationContext:=False)>
    Private Class JrnlCallback
        Implements ISPIFileJrnlCallback
        Private ReadOnly m_Item As ComServiceItem

        Public Sub New(Item As ComServiceItem)
            m_Item = Item
        End Sub

        Public Function CallbackMonitorEvents(ResponseMon As ResponseMonitorEvents) As Boolean Implements ISPIFileJrnlCallback.CallbackMonitorEvents
            Return True
        End Function
        Public Sub CallbackQueryJournal(ResponseQuery As ResponseQueryJournal) Implements ISPIFileJrnlCallback.CallbackQueryJournal
        End Sub
        Public Function CallbackQueryJournalWithReply(ResponseQuery As ResponseQueryJournal) As String Implements ISPIFileJrnlCallback.CallbackQueryJournalWithReply
            Return ""
        End Function
        Public Sub CallbackResponse(ResponseReq As ResponseToRequest) Implements ISPIFileJrnlCallback.CallbackResponse
        End Sub
        Public Function CallbackResponseWithReply(ResponseReq As ResponseToRequest) As String Implements ISPIFileJrnlCallback.CallbackResponseWithReply
            Return ""
        End Function
        Public Sub CallbackLockList(LockList As LockList) Implements ISPIFileJrnlCallback.CallbackLockList
        End Sub
        Public Function CallbackLockListWithReply(LockList As LockList) As String Implements ISPIFileJrnlCallback.CallbackLockListWithReply
            Return ""
        End Function
        Public Function CallbackQueueRequest(Request As RequestMonitor) As MELRADEXExceptionData Implements ISPIFileJrnlCallback.CallbackQueueRequest
            Return Nothing
        End Function
        Public Sub CallbackExchangeLockLists(LockList As LockList) Implements ISPIFileJrnlCallback.CallbackExchangeLockLists
        End Sub
        Public Function CallbackExchangeLockListsWithReply(LockList As LockList) As String Implements ISPIFileJrnlCallback.CallbackExchangeLockListsWithReply
            Return ""
        End Function
        Public Function CallbackExecuteRequest(Request As RequestTrace) As MELRADEXExceptionData Implements ISPIFileJrnlCallback.CallbackExecuteRequest
            Return Nothing
        End Function
        Public Function CallbackGetServiceStatus(JobId As Guid, ProgramType As Integer, RequestorMachine As String, ClientVersionString As String, ClientFlags As Integer) As JrnlServiceStatus Implements ISPIFileJrnlCallback.CallbackGetServiceStatus
            Return New JrnlServiceStatus With {.ServiceVersionString = m_Item.ClientVersion}
        End Function
        Public Sub CallbackMELRADEXSerialized(MELRADEXSerialized As MELRADEXSerialized) Implements ISPIFileJrnlCallback.CallbackMELRADEXSerialized
        End Sub
        Public Function CallbackMELRADEXSerializedWithReply(MELRADEXSerialized As MELRADEXSerialized) As MELRADEXSerialized Implements ISPIFileJrnlCallback.CallbackMELRADEXSerializedWithReply
            Return Nothing
        End Function
    End Class
#End Region

End Class
