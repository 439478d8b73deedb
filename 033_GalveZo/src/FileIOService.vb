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
        Private m_TraceIOServices As Boolean
        Private m_Disposed As Boolean

        ''' <summary>Copies counted as busy at once before further incoming copies wait in the delayed queue.</summary>
        Public Property MaxActiveFileCopies As Integer = 64

        Public Sub New(TraceIOServices As RequestTrace.RequestTypes, TraceRequestFlags As MELRADEXEnums.LogDetailLevels, MemoryStatsActive As Boolean,
                       clsMELRADEX As MELRADEXBase, clsMELRADEXW As SPIBaseW, ServiceSet As ComServiceSet)
            ModuleName = "FileIOService"
            m_clsMELRADEX = clsMELRADEX
            ' The trace the host asked for on its command line starts with the service.
            If TraceRequestFlags <> 0 Then m_clsMELRADEX.cMELRADEXLog.DetailLevel = m_clsMELRADEX.cMELRADEXLog.DetailLevel Or TraceRequestFlags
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

            If ServiceSet IsNot Nothing AndAlso ServiceSet.clsValriRia IsNot Nothing Then
                StartService(GetType(IFileIOService), ServiceSet.clsValriRia.ServiceName_FileIOService, ServiceSet.clsValriRia)
            End If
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
            Do
                Dim Request As FileTaskRequest = Nothing
                SyncLock m_DelayedCopies
                    If m_DelayedCopies.Count = 0 OrElse m_NumActiveFileCopies >= MaxActiveFileCopies Then Exit Do
                    Request = m_DelayedCopies.Dequeue()
                End SyncLock
                ThreadPool.QueueUserWorkItem(Sub() ProcessRequest(Request))
            Loop
        End Sub

        ''' <summary>A stored (encrypted) value as the service uses it; values are kept as given here.</summary>
        Friend Function ProcessValue(Value As String) As String
            Return Value
        End Function

        ''' <summary>Holds disk I/O back while the volume is over its I/O budget (none is configured here).</summary>
        Friend Sub DelayDiskIO(DriveOrShare As String, ioTime As Double, DataBytes As Long)
        End Sub

        ''' <summary>Seconds between forced flushes for the volume; 0 = no forced flush.</summary>
        Friend Function NeedDiskFlush(DriveOrShare As String) As Single
            Return 0
        End Function

        ''' <summary>Sends a finished request back to the side that asked for it.</summary>
        Friend Function FileTaskRequestComplete(Request As FileTaskRequest) As MELRADEXException
            Try
                If SPIIOBus.ptrFileIOResponse IsNot Nothing Then
                    SPIIOBus.ptrFileIOResponse.Invoke(Request)
                Else
                    Dim Item As ComServiceItem = If(ServiceSet Is Nothing, Nothing, ServiceSet.FindServiceByComputerName(Request.OriginComServerName))
                    If Item Is Nothing Then Return New MELRADEXException(m_clsMELRADEX, Nothing, 0, $"No connection to {Request.OriginComServerName} to return request {Request.RequestId}.")
                    Item.FileIOFileTaskRequest(Request, False, 0)
                End If
                Return Nothing
            Catch ex As Exception
                Return New MELRADEXException(m_clsMELRADEX, ex, 0, ex.Message)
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
            Dim Task As CopyBlockTask = Nothing
            SyncLock m_CopyBlockTasks
                If m_CopyBlockTasks.TryGetValue(OriginFileTaskId, Task) Then m_CopyBlockTasks.Remove(OriginFileTaskId)
            End SyncLock
            If Task IsNot Nothing Then Task.Dispose()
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
            GetJob(JobId, JobDisplayId)
            Dim Reply As New FileIOConnectData
            With Reply
                .ComputerName = Environment.MachineName
                .JobKey = JobId
                .ViaServiceBus = ClientData IsNot Nothing AndAlso ClientData.ViaServiceBus
                .VersionString = GetType(FileIOService).Assembly.GetName.Version.ToString
            End With
            Return Reply
        End Function

        ''' <summary>Ends the job here: its copy tasks and open files are released.</summary>
        Public Sub DisconnectFromService(JobId As Guid) Implements IFileIOService.DisconnectFromService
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
        End Sub

        Public Sub FileIORequest(Request As FileTaskRequest) Implements IFileIOService.FileIORequest
            ThreadPool.QueueUserWorkItem(Sub() ProcessRequest(Request))
        End Sub

        Public Function FileIORequestWithReply(Request As FileTaskRequest) As FileTaskRequestReply Implements IFileIOService.FileIORequestWithReply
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
            Try
                ApplyTraceRequest(Request.RequestType)
                Return Nothing
            Catch ex As Exception
                Return New MELRADEXExceptionData(m_clsMELRADEX, ex)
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
            m_TraceIOServices = Log.LogIsActive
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

        ''' <summary>Browse of local folders: the first batch of entries of BrowseRequest.Path.</summary>
        Public Sub Browse(BrowseRequest As BrowseRequest) Implements IFileIOService.Browse
            BrowseWithReply(BrowseRequest)
        End Sub

        Public Function BrowseWithReply(BrowseRequest As BrowseRequest) As FileTaskRequestReply Implements IFileIOService.BrowseWithReply
            Try
                Dim Folder As New IO.DirectoryInfo(BrowseRequest.Path)
                BrowseRequest.EnumeratedObjects = Folder.EnumerateFileSystemInfos().Select(Function(i) CObj(i.FullName)).ToArray
                BrowseRequest.Flags = BrowseRequest.Flags Or BrowseRequest.BrowseFlags.FinalBatch
                Return New FileTaskRequestReply With {.Message = ""}
            Catch ex As Exception
                BrowseRequest.ExceptionData = New MELRADEXExceptionData(m_clsMELRADEX, ex)
                Return New FileTaskRequestReply With {.Message = ex.Message}
            End Try
        End Function

        Public Function BrowseResponseDirect(BrowseRequest As BrowseRequest) As FileTaskRequestReply Implements IFileIOService.BrowseResponseDirect
            Return BrowseWithReply(BrowseRequest)
        End Function

        Public Sub SendConnectionStatus(ConnectionStatus As ConnectionStatus) Implements IFileIOService.SendConnectionStatus
        End Sub

        Public Function SendConnectionStatusWithReply(ConnectionStatus As ConnectionStatus) As ConnectionStatus Implements IFileIOService.SendConnectionStatusWithReply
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
            If Credentials Is Nothing Then Return New MELRADEXExceptionData(m_clsMELRADEX, New ArgumentNullException(NameOf(Credentials)))
            SyncLock m_Credentials
                m_Credentials(Credentials.ToString) = Credentials
            End SyncLock
            Return Nothing
        End Function

        ''' <summary>Checks that this agent reaches the destination's file I/O service.</summary>
        Public Function TestOutboundConnection(RequestId As Guid, JobDisplayId As String, DestComputerName As String, DestConfigId As Guid, Options As Integer) As MELRADEXExceptionData Implements IFileIOService.TestOutboundConnection
            If ServiceSet Is Nothing Then Return New MELRADEXExceptionData(m_clsMELRADEX, New InvalidOperationException("No service set."))
            Dim Item As ComServiceItem = ServiceSet.FindServiceByComputerName(DestComputerName)
            If Item Is Nothing Then Return New MELRADEXExceptionData(m_clsMELRADEX, New InvalidOperationException($"{DestComputerName} is not configured."))
            Dim ex As MELRADEXException = Item.FileIOTestOutboundConnection(DestComputerName, DestConfigId, Options)
            Return If(ex Is Nothing, Nothing, New MELRADEXExceptionData(m_clsMELRADEX, ex))
        End Function

        Public Sub SendSPISerialized(MELRADEXSerialized As MELRADEXSerialized) Implements IFileIOService.SendSPISerialized
        End Sub

        Public Function SendSPISerializedWithReply(MELRADEXSerialized As MELRADEXSerialized) As MELRADEXSerialized Implements IFileIOService.SendSPISerializedWithReply
            Return MELRADEXSerialized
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
            Try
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
                            If Utility.Request = MELRADEXFileUtility.MELRADEX_File_Utility_Req.ioReqClose Then FileIOItem.DisposeFileIOClass(Item)
                        Next
                        Return FileTaskRequestComplete(Request)

                    Case FileTaskRequest.ActionRequests.CancelFileActions
                        TerminateCopyBlockTask(Request.OriginFileTaskId)
                        FileIOItem.ReleaseFileIOForFileTaskId(Request.OriginFileTaskId)
                        Return Nothing

                    Case FileTaskRequest.ActionRequests.CancelJobTasks
                        DisconnectFromService(Request.JobId)
                        Return Nothing

                    Case Else
                        Return New MELRADEXException(m_clsMELRADEX, Nothing, 0, $"FileAction {Request.FileAction} is not served by this file I/O service.")
                End Select
            Catch ex As Exception
                SPI_AssertErrAttach(ex)
                Return New MELRADEXException(m_clsMELRADEX, ex, 0, ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Opens the file of one path: a destination for writing, a source (of a delta copy) for reading.
        ''' Its FileIOGuid goes back on the path.
        ''' </summary>
        Private Sub OpenPath(Job As JobStateItem, Request As FileTaskRequest, Path As ActionPath)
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
                        Opened = Item.OpenFile(OpenRequest, Nothing, Nothing, New CopyStats, False, SPILicenseLib.SPICrypto.Hash.Provider.Default)
                End Select
            Catch ex As Exception
                OpenError = ex
            End Try
            If Opened Then
                Path.FileIOGuid = Item.FileIOGuid
                Path.ActionResult = ActionPath.ActionResults.NotAttempted
            Else
                ' A failed open, thrown or returned, goes back on its path with the request.
                Path.ActionResult = ActionPath.ActionResults.Failed
                Path.ResultEx = New MELRADEXException(m_clsMELRADEX, OpenError, OpenRequest.ErrorCode, $"Open of {OpenRequest.FileName.FullPath} failed, error {OpenRequest.ErrorCode}. {OpenError?.Message}")
                FileIOItem.DisposeFileIOClass(Item)
            End If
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
            If m_Disposed Then Exit Sub
            m_Disposed = True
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
        End Sub
    End Class

End Namespace
