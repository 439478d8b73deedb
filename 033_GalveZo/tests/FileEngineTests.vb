Imports ZendaTec

''' <summary>
''' The file engine as the service joins it: FileIOService takes each request as FileIORequestWithReply
''' hands it in, and the results are read on the request's paths, as the service completes it.
''' </summary>
Public Class FileEngineTests
    Implements IDisposable

    Private ReadOnly m_Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "FileEngineTests" & Guid.NewGuid.ToString("N")) & "/"
    Private ReadOnly m_Service As New MELRADEXFileIOService.FileIOService(RequestTrace.RequestTypes.None, 0, False, SPICommonSource.cSPI, New SPIStdBaseWLib.SPIBaseW(SPICommonSource.cSPI), Nothing)

    Public Sub New()
        IO.Directory.CreateDirectory(m_Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Service.Dispose()
        IO.Directory.Delete(m_Folder, True)
    End Sub

    Private Shared Function NewRequest(Action As FileTaskRequest.ActionRequests, FileName As String, ParamArray Paths As ActionPath()) As FileTaskRequest
        For i As Integer = 0 To Paths.Length - 1
            Paths(i).IdxPath = i
        Next
        Return New FileTaskRequest With {.JobId = Guid.Empty, .JobDisplayId = "T", .OriginFileTaskId = Guid.NewGuid, .RequestId = Guid.NewGuid,
                                         .FileAction = Action, .Subfolder = "", .ActionPaths = Paths, .PrimaryFileName = FileName}
    End Function

    Private Function Destination(Folder As String, Flags As MELRADEXFileRequest.MELRADEX_File_Request_Flags) As ActionPath
        IO.Directory.CreateDirectory(m_Folder & Folder)
        Return New ActionPath With {.RootPath = m_Folder & Folder, .ServerName = "LOCAL", .OpenFlags = Flags, .ActionResult = ActionPath.ActionResults.NotAttempted}
    End Function

    Private Sub Close(Path As ActionPath)
        m_Service.FileIORequestWithReply(NewRequest(FileTaskRequest.ActionRequests.CloseFile, "", Path))
        Assert.Equal(ActionPath.ActionResults.SuccessfulComplete, Path.ActionResult)
    End Sub

    ' A destination opens, takes the copy's blocks, reports its hash with the last one and closes
    ' with the data written.
    <Fact>
    Public Sub DestinationIsOpenedWrittenHashedAndClosed()
        Dim Data(300000) As Byte
        Call New Random(3).NextBytes(Data)
        Dim Dest = Destination("", MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseSPIHash)
        Dim Open = NewRequest(FileTaskRequest.ActionRequests.OpenFile, "out.bin", Dest)
        m_Service.FileIORequestWithReply(Open)
        Assert.NotEqual(Guid.Empty, Dest.FileIOGuid)

        For Seq As Integer = 1 To 2
            Dim Part As Byte() = Data.Skip((Seq - 1) * 150000).Take(If(Seq = 1, 150000, Data.Length)).ToArray
            Dim Block = NewRequest(FileTaskRequest.ActionRequests.WriteFileBlock, "out.bin", Dest)
            Block.OriginFileTaskId = Open.OriginFileTaskId
            Block.Buffer = New FileBuffer With {.SequenceNumber = Seq, .Buffer = Part, .DataInBuffer = Part.Length, .StreamId = 1,
                                                .BlockType = FileBuffer.sectDescFlags.secData Or If(Seq = 2, FileBuffer.sectDescFlags.secEndOfData Or FileBuffer.sectDescFlags.ResetDestFile, 0)}
            Assert.Equal("", m_Service.FileIORequestWithReply(Block).Message)
        Next
        ' The copy task reports the last block on the request's path when it has written it.
        Dim Deadline As Date = Date.UtcNow.AddSeconds(30)
        Do While Dest.ActionResult <> ActionPath.ActionResults.SuccessfulComplete AndAlso Date.UtcNow < Deadline
            Threading.Thread.Sleep(20)
        Loop
        Assert.Equal(ActionPath.ActionResults.SuccessfulComplete, Dest.ActionResult)
        Assert.Equal(New Security.Cryptography.SHA256Managed().ComputeHash(Data), Dest.CopyStats.HashValue)

        Close(Dest)
        Assert.Equal(Data, IO.File.ReadAllBytes(m_Folder & "out.bin"))
    End Sub

    ' An open that fails (here its folder is missing) goes back failed on its path, with the error.
    <Fact>
    Public Sub FailedOpenIsReturnedOnItsPath()
        Dim Dest As New ActionPath With {.RootPath = m_Folder & "missing/", .ServerName = "LOCAL", .ActionResult = ActionPath.ActionResults.NotAttempted}
        m_Service.FileIORequestWithReply(NewRequest(FileTaskRequest.ActionRequests.OpenFile, "out.bin", Dest))
        Assert.Equal(ActionPath.ActionResults.Failed, Dest.ActionResult)
        Assert.Equal(Guid.Empty, Dest.FileIOGuid)
        Assert.Contains("missing/out.bin", Dest.ResultEx.Message)
    End Sub

End Class
