' The agent's file I/O service (contract IFileIOService of 038), created by 003's SPIComService.
' Written from 003's call and the contract: it keeps the jobs connected to it, opens, writes, closes
' and browses through FileIOItem, queues incoming blocks on CopyBlockTask, and is joined to the
' in-process bus (031 SPIIOBus) and hosted through 027's service base.

Namespace Global.MELRADEXFileIOService

    <ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
    Public Class FileIOService
        Inherits AltaNix.MELRADEXServiceBase
        Implements IFileIOService, IDisposable

        Private m_NumActiveFileCopies As Integer
        Private ReadOnly m_ServiceStartTime As DateTime = DateTime.UtcNow
        Private ReadOnly m_Jobs As New Dictionary(Of Guid, JobStateItem)
        Private ReadOnly m_CopyBlockTasks As New Dictionary(Of Guid, CopyBlockTask)
        Private ReadOnly m_Credentials As New Dictionary(Of String, MELRADEXCredentials)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly m_DelayedCopies As New Queue(Of FileTaskRequest)
        Private ReadOnly m_SymKeys As New Dictionary(Of String, String)
        Private ReadOnly m_Browses As New Concurrent.ConcurrentDictionary(Of Guid, Object)
        Private ReadOnly m_Restores As New Concurrent.ConcurrentDictionary(Of Guid, CancellationTokenSource)
        Private ReadOnly m_DiskIOMS As New Concurrent.ConcurrentDictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly m_ValueKey As New Security.Cryptography.RSACryptoServiceProvider(2048) With {.PersistKeyInCsp = False}
        Private ReadOnly m_InactivityTimer As Timer
        Private m_Disposed As Boolean

        ''' <summary>Copies counted as busy at once before further incoming copies wait in the delayed queue.</summary>
        Public Property MaxActiveFileCopies As Integer = 64

        Public Sub New(TraceIOServices As RequestTrace.RequestTypes, TraceRequestFlags As MELRADEXEnums.LogDetailLevels, MemoryStatsActive As Boolean,
                       clsMELRADEX As MELRADEXBase, clsMELRADEXW As SPIBaseW, ServiceSet As ComServiceSet)
            ModuleName = "FileIOService"
            m_clsMELRADEX = clsMELRADEX
            ' The file engine (FileIOItem, CopyBlockTask) traces through this library's cSPI: the host's instance.
            cSPI = clsMELRADEX
            Dim MELRADEXEnterId As Integer
            Try
                MELRADEXEnterId = m_clsMELRADEX.MELRADEXEnter(ModuleName & ".New")
                ' The trace the host asked for on its command line starts with the service.
                If TraceRequestFlags <> MELRADEXEnums.LogDetailLevels.None Then m_clsMELRADEX.cMELRADEXLog.DetailLevel = m_clsMELRADEX.cMELRADEXLog.DetailLevel Or TraceRequestFlags
                ApplyTraceRequest(TraceIOServices)
                Me.ServiceSet = ServiceSet
                If clsMELRADEXW IsNot Nothing Then VelvaTec.IOHelper.SetMELRADEXBase(clsMELRADEX, clsMELRADEXW)
                g_cFileIOService = Me

                ' The in-process bus hands calls from this agent's own components to this instance.
                SPIIOBus.ptrConnectToService = AddressOf ConnectToService
                SPIIOBus.ptrDisconnectFromService = AddressOf DisconnectFromService
                SPIIOBus.ptrFileIORequest = AddressOf FileIORequest
                SPIIOBus.ptrFileIOResponseViaService = AddressOf FileIOResponseViaService
                SPIIOBus.ptrExecuteRequest = AddressOf ExecuteRequest
                SPIIOBus.ptrGetServiceStatus = AddressOf GetServiceStatus
                SPIIOBus.ptrGetCopyProgress = AddressOf GetCopyProgress
                SPIIOBus.ptrBrowse = AddressOf Browse
                SPIIOBus.ptrSendConnectionStatus = AddressOf SendConnectionStatus
                SPIIOBus.ptrPingCopyBlockTask = AddressOf PingCopyBlockTask
                SPIIOBus.ptrSetCredentials = AddressOf SetCredentials
                ' Each minute every copy task checks its inactivity: one left idle too long ends.
                m_InactivityTimer = New Timer(AddressOf CheckCopyBlockTasks, Nothing, TimeSpan.FromMinutes(1), TimeSpan.FromMinutes(1))

                If ServiceSet IsNot Nothing AndAlso ServiceSet.clsValriRia IsNot Nothing Then
                    StartService(GetType(IFileIOService), ServiceSet.clsValriRia.ServiceName_FileIOService, ServiceSet.clsValriRia)
                End If
            Finally
                m_clsMELRADEX.MELRADEXExit(MELRADEXEnterId)
            End Try
        End Sub

        Public ReadOnly Property ServiceSet As ComServiceSet

        Public ReadOnly Property NumActiveFileCopies As Integer
            Get
                Return m_NumActiveFileCopies
            End Get
        End Property

#Region " Helpers FileIOItem and CopyBlockTask call"
        Friend Sub NumActiveFileCopiesIncrement(Count As Integer)
            Interlocked.Add(m_NumActiveFileCopies, Count)
        End Sub

        ''' <summary>Starts the delayed incoming copies while there is room under MaxActiveFileCopies.</summary>
        Friend Sub QueueDelayedFileCopies()
            Dim MELRADEXEnterId As Integer
            Try
                MELRADEXEnterId = m_clsMELRADEX.MELRADEXEnter(ModuleName & ".QueueDelayedFileCopies")
                Do
                    Dim Request As FileTaskRequest = Nothing
                    SyncLock m_DelayedCopies
                        If m_DelayedCopies.Count = 0 OrElse m_NumActiveFileCopies >= MaxActiveFileCopies Then Exit Do
                        Request = m_DelayedCopies.Dequeue()
                    End SyncLock
                    ThreadPool.QueueUserWorkItem(Sub() ProcessRequest(Request))
                Loop
            Finally
                m_clsMELRADEX.MELRADEXExit(MELRADEXEnterId)
            End Try
        End Sub

        ''' <summary>
        ''' A value a client sealed with the public key ConnectToService hands out, decrypted; any
        ''' other value (a stored "*8" form, plain text) as given.
        ''' </summary>
        Friend Function ProcessValue(Value As String) As String
            Dim MELRADEXEnterId As Integer
            Try
                MELRADEXEnterId = m_clsMELRADEX.MELRADEXEnter(ModuleName & ".ProcessValue")
                If String.IsNullOrEmpty(Value) OrElse Value.StartsWith("*8", StringComparison.Ordinal) Then Return If(Value, "")
                Try
                    Return Text.Encoding.UTF8.GetString(m_ValueKey.Decrypt(Convert.FromBase64String(Value), True))
                Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is Security.Cryptography.CryptographicException
                    Return Value
                End Try
            Finally
                m_clsMELRADEX.MELRADEXExit(MELRADEXEnterId)
            End Try
        End Function

        ''' <summary>Counts the disk I/O time of the volume (no I/O budget is configured, so nothing is held back).</summary>
        Friend Sub DelayDiskIO(DriveOrShare As String, ioTime As Double, DataBytes As Long)
            m_DiskIOMS.AddOrUpdate(DriveOrShare, ioTime, Function(k, v) v + ioTime)
        End Sub

        ''' <summary>Seconds of disk I/O on the volume since its last flush (then counted from 0 again); above 0 the flush goes to disk.</summary>
        Friend Function NeedDiskFlush(DriveOrShare As String) As Single
            Dim MS As Double = 0
            m_DiskIOMS.TryRemove(DriveOrShare, MS)
            Return CSng(MS / 1000)
        End Function

        ''' <summary>
        ''' Sends a finished request back to the side that asked for it: through the callback kept
        ''' from its request (a client's channel, or the bus for this process), else to its origin.
        ''' </summary>
        Friend Function FileTaskRequestComplete(Request As FileTaskRequest) As MELRADEXException
            Dim MELRADEXEnterId As Integer
            Try
                MELRADEXEnterId = m_clsMELRADEX.MELRADEXEnter(ModuleName & ".FileTaskRequestComplete")
                ' The errors travel in their serialized form.
                If Request.ex IsNot Nothing Then Request.exData = New MELRADEXExceptionData(Request.ex)
                For Each Path In If(Request.ActionPaths, {}).Where(Function(ap) ap IsNot Nothing AndAlso ap.ResultEx IsNot Nothing)
                    Path.ResultExData = New MELRADEXExceptionData(Path.ResultEx)
                Next
                Dim Callback = TryCast(Request.ServiceItem, IFileIOCallback)
                If Callback IsNot Nothing Then
                    Callback.FileIOResponse(Request)
                Else
                    Dim Item As ComServiceItem = If(ServiceSet Is Nothing, Nothing, ServiceSet.FindServiceByComputerName(Request.OriginComServerName))
                    If Item Is Nothing Then Return New MELRADEXException(m_clsMELRADEX, Nothing, 0, $"No connection to {Request.OriginComServerName} to return request {Request.RequestId}.")
                    Item.FileIOFileTaskRequest(Request, False, 0)
                End If
                Return Nothing
            Catch ex As Exception
                Return New MELRADEXException(m_clsMELRADEX, ex, 0, ex.Message)
            Finally
                m_clsMELRADEX.MELRADEXExit(MELRADEXEnterId)
            End Try
        End Function

        ''' <summary>Replaces a symmetric key id by the key stored for it by SetCredentials.</summary>
        Friend Sub GetSymKey(ByRef SymKey As String)
            SyncLock m_SymKeys
                Dim Key As String = Nothing
                If m_SymKeys.TryGetValue(SymKey, Key) Then SymKey = Key
            End SyncLock
        End Sub

        Friend Sub TerminateCopyBlockTask(OriginFileTaskId As Guid)
            Dim MELRADEXEnterId As Integer
            Try
                MELRADEXEnterId = m_clsMELRADEX.MELRADEXEnter(ModuleName & ".TerminateCopyBlockTask")
                Dim Task As CopyBlockTask = Nothing
                SyncLock m_CopyBlockTasks
                    If m_CopyBlockTasks.TryGetValue(OriginFileTaskId, Task) Then m_CopyBlockTasks.Remove(OriginFileTaskId)
                End SyncLock
                If Task IsNot Nothing Then Task.Dispose()
            Finally
                m_clsMELRADEX.MELRADEXExit(MELRADEXEnterId)
            End Try
        End Sub

        Private Sub CheckCopyBlockTasks(State As Object)
            Dim MELRADEXEnterId As Integer
            Try
                MELRADEXEnterId = m_clsMELRADEX.MELRADEXEnter(ModuleName & ".CheckCopyBlockTasks")
                Dim Tasks As List(Of CopyBlockTask)
                SyncLock m_CopyBlockTasks
                    Tasks = m_CopyBlockTasks.Values.ToList
                End SyncLock
                For Each t In Tasks
                    t.InactivityCheck()
                Next
            Finally
                m_clsMELRADEX.MELRADEXExit(MELRADEXEnterId)
            End Try
        End Sub

        ''' <summary>Waits until every handle is signaled or the time is up; False on time-out.</summary>
        Friend Shared Function WaitOnAllHandles(WaitHandles As IList(Of WaitHandle), Timeout As TimeSpan) As Boolean
            Dim Deadline As DateTime = DateTime.UtcNow + Timeout
            For Each h In WaitHandles
                Dim Left As TimeSpan = Deadline - DateTime.UtcNow
                If Left < TimeSpan.Zero Then Left = TimeSpan.Zero
                If Not h.WaitOne(Left) Then Return False
            Next
            Return True
        End Function

        ''' <summary>The way back to the caller of the running operation: the WCF client's callback, else (a call in this process) the bus.</summary>
        Private Shared Function CallerCallback() As IFileIOCallback
            If OperationContext.Current Is Nothing Then Return New SPIIOBus
            Return OperationContext.Current.GetCallbackChannel(Of IFileIOCallback)()
        End Function

        Private Function GetJob(JobId As Guid, JobDisplayId As String) As JobStateItem
            SyncLock m_Jobs
                Dim Job As JobStateItem = Nothing
                If Not m_Jobs.TryGetValue(JobId, Job) Then
                    Job = New JobStateItem(JobId, If(JobDisplayId, ""))
                    m_Jobs.Add(JobId, Job)
                End If
                Job.LastJobReference = DateTime.UtcNow
                Return Job
            End SyncLock
        End Function
#End Region

#Region " IFileIOService"
        Public Function ConnectToService(Type As Integer, AccessName As String, JobId As Guid, JobDisplayId As String, ClientData As FileIOConnectData) As FileIOConnectData Implements IFileIOService.ConnectToService
            Dim MELRADEXEnterId As Integer
            Try
                MELRADEXEnterId = m_clsMELRADEX.MELRADEXEnter(ModuleName & ".ConnectToService")
                GetJob(JobId, JobDisplayId)
                Dim Reply As New FileIOConnectData
                With Reply
                    .ComputerName = Environment.MachineName
                    .JobKey = JobId
                    .ViaServiceBus = ClientData IsNot Nothing AndAlso ClientData.ViaServiceBus
                    .VersionString = GetType(FileIOService).Assembly.GetName.Version.ToString
                    .PublicCert = m_ValueKey.ToXmlString(False)
                End With
                Return Reply
            Finally
                m_clsMELRADEX.MELRADEXExit(MELRADEXEnterId)
            End Try
        End Function

        ''' <summary>Ends the job here: its copy tasks and open files are released.</summary>
        Public Sub DisconnectFromService(JobId As Guid) Implements IFileIOService.DisconnectFromService
            Dim MELRADEXEnterId As Integer
            Try
                MELRADEXEnterId = m_clsMELRADEX.MELRADEXEnter(ModuleName & ".DisconnectFromService")
                Dim Job As JobStateItem = Nothing
                SyncLock m_Jobs
                    If m_Jobs.TryGetValue(JobId, Job) Then m_Jobs.Remove(JobId)
                End SyncLock
                Dim Tasks As List(Of CopyBlockTask)
                SyncLock m_CopyBlockTasks
                    Tasks = m_CopyBlockTasks.Values.Where(Function(t) t.JobId = JobId).ToList
                    For Each t In Tasks
                        m_CopyBlockTasks.Remove(t.OriginFileTaskId)
                    Next
                End SyncLock
                For Each t In Tasks
                    t.Dispose()
                Next
                If Job IsNot Nothing Then FileIOItem.ReleaseFileIOForJob(Job)
            Finally
                m_clsMELRADEX.MELRADEXExit(MELRADEXEnterId)
            End Try
        End Sub

        Public Sub FileIORequest(Request As FileTaskRequest) Implements IFileIOService.FileIORequest
            Request.ServiceItem = CallerCallback()
            ThreadPool.QueueUserWorkItem(Sub() ProcessRequest(Request))
        End Sub

        Public Function FileIORequestWithReply(Request As FileTaskRequest) As FileTaskRequestReply Implements IFileIOService.FileIORequestWithReply
            Request.ServiceItem = CallerCallback()
            Dim ex As MELRADEXException = ProcessRequest(Request)
            Return New FileTaskRequestReply With {.Message = If(ex Is Nothing, "", ex.Message)}
        End Function

        Public Sub FileIOResponseViaService(Request As FileTaskRequest) Implements IFileIOService.FileIOResponseViaService
            ProcessRequest(Request)
        End Sub

        Public Function FileIOResponseViaServiceWithReply(Request As FileTaskRequest) As FileTaskRequestReply Implements IFileIOService.FileIOResponseViaServiceWithReply
            Return FileIORequestWithReply(Request)
        End Function

        ''' <summary>Trace requests start, wrap, split or stop this service's trace log.</summary>
        Public Function ExecuteRequest(Request As RequestTrace) As MELRADEXExceptionData Implements IFileIOService.ExecuteRequest
            Dim MELRADEXEnterId As Integer
            Try
                MELRADEXEnterId = m_clsMELRADEX.MELRADEXEnter(ModuleName & ".ExecuteRequest")
                If m_clsMELRADEX.cMELRADEXLog.LogIsActive Then m_clsMELRADEX.cMELRADEXLog.InsertMsg(Request.ToString, True, True)
                ApplyTraceRequest(Request.RequestType)
                Return Nothing
            Catch ex As Exception
                Return New MELRADEXExceptionData(m_clsMELRADEX, ex)
            Finally
                m_clsMELRADEX.MELRADEXExit(MELRADEXEnterId)
            End Try
        End Function

        Private Sub ApplyTraceRequest(RequestType As RequestTrace.RequestTypes)
            Dim Log = m_clsMELRADEX.cMELRADEXLog
            Select Case RequestType
                Case RequestTrace.RequestTypes.TraceStart : Log.LogStart()
                Case RequestTrace.RequestTypes.TraceStartWrap : Log.LogStart(WrapTraceSize:=1000)
                Case RequestTrace.RequestTypes.TraceStop : Log.LogStop()
                Case RequestTrace.RequestTypes.TraceSplit : Log.LogStop() : Log.LogStart()
            End Select
        End Sub

        Public Function GetServiceStatus(JobId As Guid, ProgramType As Integer, RequestorMachine As String) As IOServiceStatus Implements IFileIOService.GetServiceStatus
            Dim v = GetType(FileIOService).Assembly.GetName.Version
            Return New IOServiceStatus With {.ServiceVersionString = v.ToString, .ServiceVersion = v.Major, .ServiceRelease = v.Minor,
                                             .DBDateZero = MELRADEXBase.DBDateZero, .CurrentUTCTime = DateTime.UtcNow, .ServiceStartTime = m_ServiceStartTime,
                                             .TimeZoneUtcOffset = CInt(TimeZoneInfo.Local.GetUtcOffset(DateTime.Now).TotalMinutes)}
        End Function

        ''' <summary>One status per incoming copy of the job.</summary>
        Public Function GetCopyProgress(CopyProgressRequest As CopyProgressRequest) As FileActionStatus() Implements IFileIOService.GetCopyProgress
            SyncLock m_CopyBlockTasks
                Return (From t In m_CopyBlockTasks.Values
                        Where CopyProgressRequest Is Nothing OrElse t.JobId = CopyProgressRequest.JobId
                        Select New FileActionStatus With {.FileAction = FileTaskRequest.ActionRequests.WriteFileBlock, .SubFolder = t.AffectedSubfolder,
                                                          .FileName = t.AffectedPrimaryFileName, .RequestId = t.OriginFileTaskId,
                                                          .RetransmitsPerSec = If(ServiceSet Is Nothing, 0, ServiceSet.RetransmitsPerSecond)}).ToArray
            End SyncLock
        End Function

        Public Sub Browse(BrowseRequest As BrowseRequest) Implements IFileIOService.Browse
            BrowseWithReply(BrowseRequest)
        End Sub

        ''' <summary>
        ''' One step of a browse, answered through BrowseResponse: Start reads the folders of Path
        ''' (with ReturnFiles its files too; an empty Path lists the drives) as ShellObjects, or the
        ''' SQL databases or staging folder backups through SPISqlLib; each Start or Continue answers
        ''' the next NumberToReturn of them (EndOfEnumeration with the last), Close ends the browse.
        ''' </summary>
        Public Function BrowseWithReply(BrowseRequest As BrowseRequest) As FileTaskRequestReply Implements IFileIOService.BrowseWithReply
            Dim MELRADEXEnterId As Integer
            Try
                MELRADEXEnterId = m_clsMELRADEX.MELRADEXEnter(ModuleName & ".BrowseWithReply")
                If m_clsMELRADEX.cMELRADEXLog.LogIsActive Then m_clsMELRADEX.cMELRADEXLog.InsertMsg(BrowseRequest.ToString, True, True)
                Dim Id As Guid = BrowseRequest.BrowseClassId
                Dim Session As Object = Nothing
                Try
                    BrowseRequest.ExceptionData = Nothing
                    If Id = Guid.Empty Then Id = Guid.NewGuid : BrowseRequest.BrowseClassId = Id
                    Select Case BrowseRequest.RequestType
                        Case BrowseRequest.RequestTypes.StartEnumeration
                            m_Browses(Id) = New Queue(Of Object)(ShellObjects(BrowseRequest))
                            NextBrowsePage(BrowseRequest)
                        Case BrowseRequest.RequestTypes.ContinueEnumeration, BrowseRequest.RequestTypes.CloseEnumeration
                            NextBrowsePage(BrowseRequest)
                        Case BrowseRequest.RequestTypes.StartSQLDbEnumeration To BrowseRequest.RequestTypes.CloseSQLStagingPathEnumeration
                            If BrowseRequest.RequestType = BrowseRequest.RequestTypes.StartSQLDbEnumeration OrElse BrowseRequest.RequestType = BrowseRequest.RequestTypes.StartSQLStagingPathEnumeration OrElse
                               Not m_Browses.TryGetValue(Id, Session) Then Session = New SPISqlLib.SPISql(m_clsMELRADEX) : m_Browses(Id) = Session
                            If BrowseRequest.RequestType <= BrowseRequest.RequestTypes.CloseSQLDbEnumeration Then CType(Session, SPISqlLib.SPISql).EnumerateServerDbs(BrowseRequest) Else CType(Session, SPISqlLib.SPISql).EnumerateStagingPath(BrowseRequest)
                        Case Else
                            BrowseRequest.ExceptionData = New MELRADEXExceptionData(0, $"{BrowseRequest.RequestType} is not served by the file I/O service on {MachineName.LocalMachine.DisplayName}. ", MELRADEXBase.EventSeverity.Error, MELRADEXBase.EventCategory.FileIO)
                    End Select
                Catch ex As Exception
                    BrowseRequest.ExceptionData = New MELRADEXExceptionData(m_clsMELRADEX, ex)
                End Try
                If BrowseRequest.ExceptionData IsNot Nothing OrElse (BrowseRequest.Flags And BrowseRequest.BrowseFlags.EndOfEnumeration) <> 0 Then m_Browses.TryRemove(Id, Session)
                CallerCallback.BrowseResponse(BrowseRequest)
                Return New FileTaskRequestReply With {.Message = If(BrowseRequest.ExceptionData Is Nothing, "", BrowseRequest.ExceptionData.Message)}
            Finally
                m_clsMELRADEX.MELRADEXExit(MELRADEXEnterId)
            End Try
        End Function

        ''' <summary>The drives (empty path), or the subfolders and, with ReturnFiles, the files of the browsed folder.</summary>
        Private Shared Function ShellObjects(BrowseRequest As BrowseRequest) As IEnumerable(Of Object)
            If String.IsNullOrEmpty(BrowseRequest.Path) Then
                Return From d In IO.DriveInfo.GetDrives Select CObj(New ShellObject With {.DisplayName = d.Name, .ParseName = d.Name,
                    .DescriptionId = If(d.DriveType = IO.DriveType.Fixed, ShellObject.SHDID.SHDID_COMPUTER_FIXED, If(d.DriveType = IO.DriveType.Removable, ShellObject.SHDID.SHDID_COMPUTER_REMOVABLE, ShellObject.SHDID.SHDID_COMPUTER_OTHER))})
            End If
            Dim WithFiles As Boolean = (BrowseRequest.Flags And BrowseRequest.BrowseFlags.ReturnFiles) <> 0
            Return From i In New IO.DirectoryInfo(BrowseRequest.Path).EnumerateFileSystemInfos
                   Let IsFolder = (i.Attributes And IO.FileAttributes.Directory) <> 0
                   Where IsFolder OrElse WithFiles
                   Select CObj(New ShellObject With {.DisplayName = i.Name, .ParseName = i.FullName, .Attributes = CInt(i.Attributes),
                                                     .DescriptionId = If(IsFolder, ShellObject.SHDID.SHDID_FS_DIRECTORY, ShellObject.SHDID.SHDID_FS_FILE)})
        End Function

        ''' <summary>The next NumberToReturn objects of the browse (all when 0); none, with EndOfEnumeration, once it is done or closed.</summary>
        Private Sub NextBrowsePage(BrowseRequest As BrowseRequest)
            Dim Session As Object = Nothing
            Dim Pending = If(BrowseRequest.RequestType <> BrowseRequest.RequestTypes.CloseEnumeration AndAlso m_Browses.TryGetValue(BrowseRequest.BrowseClassId, Session), CType(Session, Queue(Of Object)), New Queue(Of Object))
            SPISqlLib.SPISql.NextPage(BrowseRequest, Pending)
        End Sub

        Public Function BrowseResponseDirect(BrowseRequest As BrowseRequest) As FileTaskRequestReply Implements IFileIOService.BrowseResponseDirect
            Return BrowseWithReply(BrowseRequest)
        End Function

        Public Sub SendConnectionStatus(ConnectionStatus As ConnectionStatus) Implements IFileIOService.SendConnectionStatus
        End Sub

        ''' <summary>A probe of the connection: the reply says this machine is connected.</summary>
        Public Function SendConnectionStatusWithReply(ConnectionStatus As ConnectionStatus) As ConnectionStatus Implements IFileIOService.SendConnectionStatusWithReply
            ConnectionStatus.DestMachineName = MachineName.LocalMachine.ComputerName
            ConnectionStatus.ConnStatus = ConnectionStatus.ConnStatus Or ConnectionStatus.ConnectionStatuses.Connected Or ConnectionStatus.ConnectionStatuses.TestConnectionResponse
            Return ConnectionStatus
        End Function

        ''' <summary>The origin is still sending: the copy task's inactivity clock restarts.</summary>
        Public Sub PingCopyBlockTask(TaskId As Guid) Implements IFileIOService.PingCopyBlockTask
            SyncLock m_CopyBlockTasks
                Dim Task As CopyBlockTask = Nothing
                If m_CopyBlockTasks.TryGetValue(TaskId, Task) Then Task.LastActivityTime = DateTime.UtcNow
            End SyncLock
        End Sub

        Public Function SetCredentials(Credentials As MELRADEXCredentials) As MELRADEXExceptionData Implements IFileIOService.SetCredentials
            Dim MELRADEXEnterId As Integer
            Try
                MELRADEXEnterId = m_clsMELRADEX.MELRADEXEnter(ModuleName & ".SetCredentials")
                If Credentials Is Nothing Then Return New MELRADEXExceptionData(m_clsMELRADEX, New ArgumentNullException(NameOf(Credentials)))
                SyncLock m_Credentials
                    m_Credentials(Credentials.ToString) = Credentials
                End SyncLock
                Return Nothing
            Finally
                m_clsMELRADEX.MELRADEXExit(MELRADEXEnterId)
            End Try
        End Function

        ''' <summary>
        ''' Connects this agent to the destination's file I/O service (over DestConfigId, else its
        ''' connections in turn; a computer the configuration lacks only with CreateDefaultIfNeeded)
        ''' and reports the result: ErrNumber 0 when it answered.
        ''' </summary>
        Public Function TestOutboundConnection(RequestId As Guid, JobDisplayId As String, DestComputerName As String, DestConfigId As Guid, Options As Integer) As MELRADEXExceptionData Implements IFileIOService.TestOutboundConnection
            Dim MELRADEXEnterId As Integer
            Try
                MELRADEXEnterId = m_clsMELRADEX.MELRADEXEnter(ModuleName & ".TestOutboundConnection")
                Dim Local As String = MachineName.LocalMachine.DisplayName
                If (Options And MFTEnums.TestConnection_Options.CreateDefaultIfNeeded) = 0 AndAlso Not ServiceSet.clsValriRia.ServiceConfigList.Any(Function(c) c.ComputerNameUpper = DestComputerName.Trim.ToUpperInvariant) Then
                    Return New MELRADEXExceptionData(CInt(MELRADEXException.ExceptionCodes.Undefined_Exception), $"{DestComputerName} is not in the configuration of {Local}. ", MELRADEXBase.EventSeverity.Error, MELRADEXBase.EventCategory.General)
                End If
                Dim Item As ComServiceItem = ServiceSet.FindOrCreateServiceItem(DestComputerName)
                Dim ex As MELRADEXException = Nothing
                If Not Item.FileIOConnectToService(DestConfigId, ex, Guid.Empty, JobDisplayId, (Options And MFTEnums.TestConnection_Options.DropExistingConnection) <> 0) Then Return New MELRADEXExceptionData(ex)
                Return New MELRADEXExceptionData(0, $"{Local} connected to the file I/O service {Item.FileSvcDLLVersion} of {Item.DisplayName}. ", MELRADEXBase.EventSeverity.Information, MELRADEXBase.EventCategory.General)
            Catch ex As Exception
                Return New MELRADEXExceptionData(m_clsMELRADEX, ex)
            Finally
                m_clsMELRADEX.MELRADEXExit(MELRADEXEnterId)
            End Try
        End Function

        Public Sub SendSPISerialized(MELRADEXSerialized As MELRADEXSerialized) Implements IFileIOService.SendSPISerialized
            SendSPISerializedWithReply(MELRADEXSerialized)
        End Sub

        ''' <summary>The file I/O service takes no serialized objects: the caller gets a fault naming the type.</summary>
        Public Function SendSPISerializedWithReply(MELRADEXSerialized As MELRADEXSerialized) As MELRADEXSerialized Implements IFileIOService.SendSPISerializedWithReply
            Throw New FaultException($"The file I/O service does not accept serialized {MELRADEXSerialized.ObjectType}. ")
        End Function
#End Region

#Region " Request dispatch"
        ''' <summary>
        ''' Carries out one file task request here: open (a FileIOItem per destination path, its guid
        ''' written back on the path), data blocks (queued on the copy task of the origin), file
        ''' utility and close (on the FileIOItem of the path), cancels. The request goes back with the
        ''' results on its paths.
        ''' </summary>
        Friend Function ProcessRequest(Request As FileTaskRequest) As MELRADEXException
            Dim MELRADEXEnterId As Integer
            Try
                MELRADEXEnterId = m_clsMELRADEX.MELRADEXEnter(ModuleName & ".ProcessRequest")
                If m_clsMELRADEX.cMELRADEXLog.LogIsActive Then m_clsMELRADEX.cMELRADEXLog.InsertMsg(Request.ToString, True, True)
                Dim Job As JobStateItem = GetJob(Request.JobId, Request.JobDisplayId)
                Select Case Request.FileAction
                    Case FileTaskRequest.ActionRequests.OpenFile, FileTaskRequest.ActionRequests.PrepareForCopy
                        For Each Path In From ap In Request.ActionPaths Where ap IsNot Nothing AndAlso Not ap.IsSourcePath
                            OpenPath(Job, Request, Path)
                        Next
                        Return FileTaskRequestComplete(Request)

                    Case FileTaskRequest.ActionRequests.StartDeltaCopy
                        Return StartDeltaCopy(Job, Request)

                    Case FileTaskRequest.ActionRequests.DeltaRequest
                        Return ServeDeltaRequest(Request)

                    Case FileTaskRequest.ActionRequests.ReturningDeltas
                        Return ReceiveDeltas(Request)

                    Case FileTaskRequest.ActionRequests.WriteFileBlock
                        SyncLock m_DelayedCopies
                            If m_NumActiveFileCopies >= MaxActiveFileCopies AndAlso Not HasCopyTask(Request.OriginFileTaskId) Then
                                m_DelayedCopies.Enqueue(Request)
                                Return Nothing
                            End If
                        End SyncLock
                        GetCopyTask(Job, Request).EnqueueBuffer(Request, False)
                        Return Nothing

                    Case FileTaskRequest.ActionRequests.FileUtility, FileTaskRequest.ActionRequests.CloseFile, FileTaskRequest.ActionRequests.CloseFileSuccess
                        For Each Path In From ap In Request.ActionPaths Where ap IsNot Nothing AndAlso ap.FileIOGuid <> Guid.Empty
                            Dim Item As FileIOItem = FileIOItem.GetFileIOClass(Path.FileIOGuid)
                            If Item Is Nothing Then
                                Path.ActionResult = ActionPath.ActionResults.Failed
                                Continue For
                            End If
                            Dim Utility As MELRADEXFileUtility = If(Request.FileUtility, New MELRADEXFileUtility With {.Request = MELRADEXFileUtility.MELRADEX_File_Utility_Req.ioReqClose})
                            If Request.FileAction = FileTaskRequest.ActionRequests.CloseFileSuccess Then Utility.Flags = Utility.Flags Or MELRADEXFileUtility.MELRADEX_File_Utility_Flags.ioCloseSuccess
                            Dim ok As Boolean = Item.ExecuteFileUtility(Utility, New CopyStats, SPILicenseLib.SPICrypto.Hash.Provider.Default, New FileActionStatus, Request, Path)
                            Path.ActionResult = If(ok, ActionPath.ActionResults.SuccessfulComplete, ActionPath.ActionResults.Failed)
                            If Not ok Then Path.ResultEx = New MELRADEXException(m_clsMELRADEX, Item.LastMELRADEXException, If(Item.LastMELRADEXException Is Nothing, -Utility.ErrorCode, 0), $"{Request.FileAction} failed. ")
                            If Utility.Request = MELRADEXFileUtility.MELRADEX_File_Utility_Req.ioReqClose Then FileIOItem.DisposeFileIOClass(Item)
                        Next
                        Return FileTaskRequestComplete(Request)

                    Case FileTaskRequest.ActionRequests.FindData
                        Return ServePaths(Job, Request, Sub(Item, Path, FullPath)
                                                            Request.FindData = New MELRADEXFindData With {.SearchPath = FullPath, .ServerName = Path.ComServerName, .RequiredPrivileges = Path.RequiredPrivileges,
                                                                                                          .IsFTPPath = Path.IsFTP, .FtpProperties = Path.FtpProperties}
                                                            If Item.GetFindData(Request.FindData) Then
                                                                Path.ActionResult = ActionPath.ActionResults.Success
                                                            Else
                                                                Dim Err As Integer = Request.FindData.ErrorCode
                                                                Path.ActionResult = If(Err = WinAPIs.APIErrors.ERROR_FILE_NOT_FOUND OrElse Err = ERROR_PATH_NOT_FOUND, ActionPath.ActionResults.Does_Not_Exist, ActionPath.ActionResults.Failed)
                                                                Path.ResultEx = New MELRADEXException(m_clsMELRADEX, Nothing, -Err, $"No information on {FullPath.FullPath}. ")
                                                            End If
                                                        End Sub)

                    Case FileTaskRequest.ActionRequests.ConnectToPath
                        Return ServePaths(Job, Request, Sub(Item, Path, FullPath)
                                                            If Path.IsFTP Then Item.ConnectFtp(Path.FtpProperties)
                                                            If Item.FolderExists(FullPath) Then
                                                                Path.ActionResult = ActionPath.ActionResults.Success
                                                            Else
                                                                Path.ActionResult = ActionPath.ActionResults.Failed
                                                                Path.ResultEx = New MELRADEXException(m_clsMELRADEX, Nothing, -CInt(Item.LastError), $"{FullPath.FullPath} is no folder this agent reaches. ")
                                                            End If
                                                        End Sub)

                    Case FileTaskRequest.ActionRequests.PathInfo
                        With Request.PathRequest
                            .FilePathInfo = New MELRADEXPathInfo(.FilePath, (.Flags And MELRADEXPathRequest.MELRADEX_PathParts_Flags.MELRADEX_PathParts_Flag_Expand) <> 0,
                                                                 (.Flags And MELRADEXPathRequest.MELRADEX_PathParts_Flags.MELRADEX_PathParts_Flag_SetServer) <> 0, .RootPathLength,
                                                                 (.Flags And MELRADEXPathRequest.MELRADEX_PathParts_Flags.MELRADEX_PathParts_Flag_MakeUNC) <> 0, .NetType, .ServerName)
                            .ErrorCode = .FilePathInfo.LastError
                        End With
                        Return FileTaskRequestComplete(Request)

                    Case FileTaskRequest.ActionRequests.ServerInfo
                        Dim Info As New MELRADEXServerInfo With {.ServerName = Request.ServerInfo.ServerName}
                        Dim Privileges As MELRADEXEnums.TokenPrivileges = Request.ServerInfo.RequiredPrivileges
                        Info.EnablePrivileges(Privileges, Request.ServerInfo.ServerName)
                        Request.ServerInfo = Info.ServerInfo
                        Request.ServerInfo.RequiredPrivileges = Privileges
                        Return FileTaskRequestComplete(Request)

                    Case FileTaskRequest.ActionRequests.RefreshConfig
                        ServiceSet.clsValriRia.ReloadComputerConfig(MachineName.LocalMachine.ComputerName)
                        For Each Item In ServiceSet.Values
                            Item.RefreshComputerConfig()
                        Next
                        Return FileTaskRequestComplete(Request)

                    Case FileTaskRequest.ActionRequests.SQLRestoreDb
                        Using Cancel As New CancellationTokenSource
                            m_Restores(Request.RequestId) = Cancel
                            Try
                                Call New SPISqlLib.SPISql(m_clsMELRADEX).RestoreDatabase(Request, Cancel.Token)
                            Finally
                                m_Restores.TryRemove(Request.RequestId, Nothing)
                            End Try
                        End Using
                        Return FileTaskRequestComplete(Request)

                    Case FileTaskRequest.ActionRequests.CancelFileActions, FileTaskRequest.ActionRequests.CancelRequest
                        ' A cancel is a clone of the request it stops: a restore under the id it was cloned from, the copy of its file task.
                        Dim Restore As CancellationTokenSource = Nothing
                        If m_Restores.TryGetValue(Request.ParentRequestId, Restore) Then Restore.Cancel()
                        TerminateCopyBlockTask(Request.OriginFileTaskId)
                        FileIOItem.ReleaseFileIOForFileTaskId(Request.OriginFileTaskId)
                        Return Nothing

                    Case FileTaskRequest.ActionRequests.CancelJobTasks
                        DisconnectFromService(Request.JobId)
                        Return Nothing

                    Case Else
                        Throw New NotSupportedException($"FileAction {Request.FileAction} is not served by this file I/O service.")
                End Select
            Catch ex As Exception
                ' The request goes back with the error; an API only Windows has is named as such.
                SPI_AssertErrAttach(ex)
                Dim Failure As New MELRADEXException(m_clsMELRADEX, ex, 0, If(TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException,
                    $"{Request.FileAction} needs a Windows API that the file I/O service on {MachineName.LocalMachine.DisplayName} does not have. ", ex.Message))
                Request.exData = New MELRADEXExceptionData(Failure)
                FileTaskRequestComplete(Request)
                Return Failure
            Finally
                m_clsMELRADEX.MELRADEXExit(MELRADEXEnterId)
            End Try
        End Function

        ''' <summary>Runs Serve on a FileIOItem of the job for each path of the request, with the path's full name; the request goes back with the results.</summary>
        Private Function ServePaths(Job As JobStateItem, Request As FileTaskRequest, Serve As Action(Of FileIOItem, ActionPath, MELRADEXPathInfo)) As MELRADEXException
            Dim MELRADEXEnterId As Integer
            Try
                MELRADEXEnterId = m_clsMELRADEX.MELRADEXEnter(ModuleName & ".ServePaths")
                For i As Integer = 0 To Request.ActionPaths.Length - 1
                    If Request.ActionPaths(i) Is Nothing Then Continue For
                    Dim Path As ActionPath = Request.ActionPaths(i), FullPath As New MELRADEXPathInfo(Request.FullPath(i))
                    If FullPath.IsFTP AndAlso Path.FtpProperties Is Nothing Then
                        ' A path the desktop names by its ftp, ftps or sftp root alone is served on that server, with the user and password it stored on the path.
                        Dim Server As New Uri(FullPath.DriveOrShare), Scheme As Integer = Array.IndexOf({"ftp", "sftp", "ftps"}, Server.Scheme)
                        Path.IsFTP = True
                        Path.FtpProperties = New MELRADEXFtpProperties With {.FtpConnectionType = If(Scheme = 1, MELRADEXFtpProperties.ConnectionType.SFTP, MELRADEXFtpProperties.ConnectionType.FTP), .HostName = Server.Host, .PortNumber = If(Server.Port > 0, Server.Port, {21, 22, 990}(Scheme)),
                                                                             .FtpSecurityType = If(Scheme = 2, MELRADEXEnums.SslMode.Implicit, MELRADEXEnums.SslMode.None), .UserName = Path.PathUserId, .UserPassword = Path.PathPassword}
                    End If
                    Dim Item As FileIOItem = FileIOItem.CreateFileIOItem(Job, Request.OriginFileTaskId, 0)
                    Try
                        Serve(Item, Path, FullPath)
                    Finally
                        FileIOItem.DisposeFileIOClass(Item)
                    End Try
                Next
                Return FileTaskRequestComplete(Request)
            Finally
                m_clsMELRADEX.MELRADEXExit(MELRADEXEnterId)
            End Try
        End Function

        ''' <summary>
        ''' Opens the file of one path: a destination for writing, a source (of a delta copy) for reading.
        ''' Its FileIOGuid goes back on the path.
        ''' </summary>
        Private Sub OpenPath(Job As JobStateItem, Request As FileTaskRequest, Path As ActionPath)
            Dim MELRADEXEnterId As Integer
            Try
                MELRADEXEnterId = m_clsMELRADEX.MELRADEXEnter(ModuleName & ".OpenPath")
                Dim Item As FileIOItem = FileIOItem.CreateFileIOItem(Job, Request.OriginFileTaskId, 0)
                Dim OpenRequest As New MELRADEXFileRequest With {
                    .FileName = New VelvaTec.MELRADEXPathInfo(Request.FullPath(Path.IdxPath)),
                    .FileAccess = If(Path.IsSourcePath, MELRADEXEnums.AccessFlags.GenericRead, MELRADEXEnums.AccessFlags.GenericWrite),
                    .FileShareMode = MELRADEXEnums.ShareFlags.FileShareRead,
                    .FileDisposition = If(Path.IsSourcePath, MELRADEXEnums.CreationFlags.OPEN_EXISTING, MELRADEXEnums.CreationFlags.CREATE_ALWAYS),
                    .Flags = Path.OpenFlags,
                    .FileRequest2 = Path.SuperOpenParams}
                Item.PathServerName = Path.ServerName
                Dim Opened As Boolean, OpenError As Exception = Nothing
                Try
                    ' Cloud paths open as FileIOItem closes them: by the path's storage type.
                    Select Case Path.StorageType
                        Case MELRADEXFileRequest.MELRADEX_File_Storage_Types.AZURE_BLOB
                            Opened = Item.OpenAzureBlob(Request, Path.IdxPath, New CopyStats, OpenRequest.FileName, Request.MaxDataBlocksize, SPILicenseLib.SPICrypto.Hash.Provider.Default, Request.ThreadPriority)
                        Case MELRADEXFileRequest.MELRADEX_File_Storage_Types.AMAZON_S3_OBJECT
                            Opened = Item.OpenAmazonS3(Request, Path.IdxPath, New CopyStats, OpenRequest.FileName, SPILicenseLib.SPICrypto.Hash.Provider.Default, Request.ThreadPriority)
                        Case Else
                            Opened = Item.OpenFile(OpenRequest, Path.FtpProperties, New FileTask(Request, Nothing), New CopyStats, False, SPILicenseLib.SPICrypto.Hash.Provider.Default)
                            ' An FTP file's transfer stream is asked for once it is open.
                            If Opened AndAlso Item.IsFtp Then Item.PrepareFtpForCopy(0, False)
                    End Select
                Catch ex As Exception
                    OpenError = ex
                    Opened = False
                End Try
                If Opened Then
                    Path.FileIOGuid = Item.FileIOGuid
                    Path.ActionResult = ActionPath.ActionResults.NotAttempted
                Else
                    ' A failed open, thrown or returned, goes back on its path with the request.
                    Path.ActionResult = ActionPath.ActionResults.Failed
                    Path.ResultEx = New MELRADEXException(m_clsMELRADEX, OpenError, OpenRequest.ErrorCode, $"Open of {OpenRequest.FileName.FullPath} failed: {If(OpenError?.Message, $"error {OpenRequest.ErrorCode}.")}")
                    FileIOItem.DisposeFileIOClass(Item)
                End If
            Finally
                m_clsMELRADEX.MELRADEXExit(MELRADEXEnterId)
            End Try
        End Sub

        Private Function HasCopyTask(OriginFileTaskId As Guid) As Boolean
            SyncLock m_CopyBlockTasks
                Return m_CopyBlockTasks.ContainsKey(OriginFileTaskId)
            End SyncLock
        End Function

        Private Function GetCopyTask(Job As JobStateItem, Request As FileTaskRequest) As CopyBlockTask
            SyncLock m_CopyBlockTasks
                Dim Task As CopyBlockTask = Nothing
                If Not m_CopyBlockTasks.TryGetValue(Request.OriginFileTaskId, Task) Then
                    Task = New CopyBlockTask(Request.OriginFileTaskId, Request.JobDisplayId, AddressOf CopyBlockRequestComplete, Nothing, Request.JobId, Job, Request)
                    m_CopyBlockTasks.Add(Request.OriginFileTaskId, Task)
                End If
                Return Task
            End SyncLock
        End Function

        Private Sub CopyBlockRequestComplete(Request As FileTaskRequest)
            FileTaskRequestComplete(Request)
        End Sub
#End Region

        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            Dim MELRADEXEnterId As Integer
            Try
                MELRADEXEnterId = m_clsMELRADEX.MELRADEXEnter(ModuleName & ".Dispose")
                If m_Disposed Then Exit Sub
                m_Disposed = True
                m_InactivityTimer.Dispose()
                Dim Jobs As List(Of Guid)
                SyncLock m_Jobs
                    Jobs = m_Jobs.Keys.ToList
                End SyncLock
                For Each JobId In Jobs
                    DisconnectFromService(JobId)
                Next
                If ServiceHost IsNot Nothing Then
                    Try
                        ServiceHost.Close()
                    Catch ex As Exception
                        ServiceHost.Abort()
                    End Try
                End If
                If g_cFileIOService Is Me Then g_cFileIOService = Nothing
            Finally
                m_clsMELRADEX.MELRADEXExit(MELRADEXEnterId)
            End Try
        End Sub
    End Class

End Namespace
