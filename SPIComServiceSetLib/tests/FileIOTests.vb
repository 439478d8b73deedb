Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' File I/O requests through an agent's file I/O service (one hosted here): a request that waits
''' gets the answer the service sends back; one the service never answers stops waiting when the
''' request is aborted.
''' </summary>
Public Class FileIOTests
    Implements IDisposable

    Private ReadOnly m_Folder As String = Path.Combine(Path.GetTempPath(), "FileIOTests" & Guid.NewGuid.ToString("N"))
    Private ReadOnly m_cSPI As New MELRADEXBase("FileIOTests", MELRADEXBase.ProductIds.Undefined, "1.0", "1.0")
    Private ReadOnly m_Config As New ValriRia(m_cSPI)
    Private ReadOnly m_Host As ServiceHost

    Public Sub New()
        m_Config.ConfigPath = Path.Combine(m_Folder, "Config.xml")
        m_Config.InitServiceConfig2(False, True)
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim Port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Dim Conn = m_Config.FindOrCreateServiceConfig("IOAgent", "localhost", AgentConfig_Flags.None, BindingTypes.NetTcp, EncryptionTypes.None, Port).ListenPorts.Single
        m_Host = New ServiceHost(GetType(EchoFileIO))
        m_Host.AddServiceEndpoint(GetType(IFileIOService), m_Config.CreateBinding(BindingTypes.NetTcp, EncryptionTypes.None, 0, True), Conn.EndpointAddress(m_Config.ServiceName_FileIOService))
        m_Host.Open()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Host.Abort()
        If Directory.Exists(m_Folder) Then Directory.Delete(m_Folder, True)
    End Sub

    <Fact>
    Public Sub Request_WaitsForItsAnswer_OrForItsAbort()
        Using ServiceSet As New ComServiceSet(m_cSPI, m_Config)
            Dim Item = ServiceSet.FindOrCreateServiceItem("IOAgent")
            Dim ex As MELRADEXException = Nothing
            Assert.True(Item.FileIOConnectToService(ex), If(ex Is Nothing, "", ex.Message))
            Assert.Equal("echo 1.0", Item.FileSvcDLLVersion)

            Dim Req As New FileTaskRequest(1) With {.FileAction = FileTaskRequest.ActionRequests.FileExists}
            Dim Answer = Item.FileIOFileTaskRequest(Req, True, 30000)
            Assert.NotNull(Answer)
            Assert.Equal(Req.RequestId, Answer.RequestId)
            Assert.Equal(ServiceSet.JobId, Answer.JobId)

            ' The service leaves a Delete unanswered: the caller waits until the request is aborted.
            Dim Unanswered As New FileTaskRequest(1) With {.FileAction = FileTaskRequest.ActionRequests.Delete, .RequestId = Guid.NewGuid}
            Dim Waiting = Threading.Tasks.Task.Run(Function() Item.FileIOFileTaskRequest(Unanswered, True, 60000))
            Threading.Thread.Sleep(500)
            Assert.False(Waiting.IsCompleted)
            ServiceSet.FileIORequestAborted(Unanswered.RequestId)
            Assert.True(Waiting.Wait(TimeSpan.FromSeconds(10)))
            Assert.Null(Waiting.Result)
        End Using
    End Sub
End Class

''' <summary>A file I/O service that answers each request (but a Delete) by sending it back.</summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerSession, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class EchoFileIO
    Implements IFileIOService

    Public Function ConnectToService(Type As Integer, AccessName As String, JobId As Guid, JobDisplayId As String, ClientData As FileIOConnectData) As FileIOConnectData Implements IFileIOService.ConnectToService
        Return New FileIOConnectData With {.VersionString = "echo 1.0"}
    End Function
    Public Sub FileIORequest(Request As FileTaskRequest) Implements IFileIOService.FileIORequest
        If Request.FileAction = FileTaskRequest.ActionRequests.Delete Then Return
        Dim Callback = OperationContext.Current.GetCallbackChannel(Of IFileIOCallback)()
        Threading.Tasks.Task.Run(Sub() Callback.FileIOResponse(Request))
    End Sub
    Public Sub DisconnectFromService(JobId As Guid) Implements IFileIOService.DisconnectFromService
    End Sub
    Public Sub FileIOResponseViaService(Request As FileTaskRequest) Implements IFileIOService.FileIOResponseViaService
        Throw New NotSupportedException
    End Sub
    Public Function FileIOResponseViaServiceWithReply(Request As FileTaskRequest) As FileTaskRequestReply Implements IFileIOService.FileIOResponseViaServiceWithReply
        Throw New NotSupportedException
    End Function
    Public Function FileIORequestWithReply(Request As FileTaskRequest) As FileTaskRequestReply Implements IFileIOService.FileIORequestWithReply
        Throw New NotSupportedException
    End Function
    Public Function ExecuteRequest(Request As RequestTrace) As MELRADEXExceptionData Implements IFileIOService.ExecuteRequest
        Return Nothing
    End Function
    Public Function GetServiceStatus(JobId As Guid, ProgramType As Integer, RequestorMachine As String) As IOServiceStatus Implements IFileIOService.GetServiceStatus
        Throw New NotSupportedException
    End Function
    Public Function GetCopyProgress(CopyProgressRequest As CopyProgressRequest) As FileActionStatus() Implements IFileIOService.GetCopyProgress
        Throw New NotSupportedException
    End Function
    Public Sub Browse(BrowseRequest As BrowseRequest) Implements IFileIOService.Browse
        Throw New NotSupportedException
    End Sub
    Public Function BrowseWithReply(BrowseRequest As BrowseRequest) As FileTaskRequestReply Implements IFileIOService.BrowseWithReply
        Throw New NotSupportedException
    End Function
    Public Sub SendConnectionStatus(ConnectionStatus As ConnectionStatus) Implements IFileIOService.SendConnectionStatus
        Throw New NotSupportedException
    End Sub
    Public Function SendConnectionStatusWithReply(ConnectionStatus As ConnectionStatus) As ConnectionStatus Implements IFileIOService.SendConnectionStatusWithReply
        Throw New NotSupportedException
    End Function
    Public Sub PingCopyBlockTask(TaskId As Guid) Implements IFileIOService.PingCopyBlockTask
        Throw New NotSupportedException
    End Sub
    Public Function SetCredentials(Credentials As MELRADEXCredentials) As MELRADEXExceptionData Implements IFileIOService.SetCredentials
        Throw New NotSupportedException
    End Function
    Public Function TestOutboundConnection(RequestId As Guid, JobDisplayId As String, DestComputerName As String, DestConfigId As Guid, Options As Integer) As MELRADEXExceptionData Implements IFileIOService.TestOutboundConnection
        Throw New NotSupportedException
    End Function
    Public Sub SendSPISerialized(MELRADEXSerialized As MELRADEXSerialized) Implements IFileIOService.SendSPISerialized
        Throw New NotSupportedException
    End Sub
    Public Function SendSPISerializedWithReply(MELRADEXSerialized As MELRADEXSerialized) As MELRADEXSerialized Implements IFileIOService.SendSPISerializedWithReply
        Throw New NotSupportedException
    End Function
    Public Function BrowseResponseDirect(BrowseRequest As BrowseRequest) As FileTaskRequestReply Implements IFileIOService.BrowseResponseDirect
        Throw New NotSupportedException
    End Function
End Class
