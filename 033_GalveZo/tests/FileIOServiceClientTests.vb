''' <summary>
''' The file I/O service as the agent (003) hosts it, on free ports of this machine, asked by a
''' client built as the desktop builds it: a ComServiceSet item of the computer "IOAgent", which the
''' shared configuration reaches at localhost. The answers come back through the client's callback.
''' </summary>
Public Class FileIOServiceClientTests
    Implements IDisposable

    Private ReadOnly m_Folder As String = Path.Combine(Path.GetTempPath(), "FileIOServiceClientTests" & Guid.NewGuid.ToString("N"))
    Private ReadOnly m_cSPI As LandaRia.MELRADEXBase = SPICommonSource.cSPI
    Private ReadOnly m_AgentSet As ComServiceSet
    Private ReadOnly m_Service As MELRADEXFileIOService.FileIOService
    Private ReadOnly m_ClientSet As ComServiceSet
    Private ReadOnly m_Agent As ComServiceItem
    Private ReadOnly m_Port As Integer

    Public Sub New()
        Directory.CreateDirectory(m_Folder)
        Dim ConfigPath = Path.Combine(m_Folder, "Config.xml")
        m_Port = FreePorts()
        Dim AgentConfig As New ValriRia(m_cSPI) With {.ConfigPath = ConfigPath}
        AgentConfig.InitServiceConfig2(False)
        For Each Computer In {SPIStdBaseWLib.MachineName.LocalMachine.ComputerName, "IOAgent"}
            AgentConfig.FindOrCreateServiceConfig(Computer, "localhost", AgentConfig_Flags.None, BindingTypes.NetTcp, EncryptionTypes.None, m_Port)
        Next
        AgentConfig.WriteXMLDatabase()
        m_AgentSet = New ComServiceSet(m_cSPI, AgentConfig)
        m_Service = New MELRADEXFileIOService.FileIOService(RequestTrace.RequestTypes.None, 0, False, m_cSPI, New SPIStdBaseWLib.SPIBaseW(m_cSPI), m_AgentSet)

        Dim ClientConfig As New ValriRia(m_cSPI) With {.ConfigPath = ConfigPath}
        ClientConfig.InitServiceConfig2(False)
        m_ClientSet = New ComServiceSet(m_cSPI, ClientConfig)
        m_Agent = m_ClientSet.FindOrCreateServiceItem("IOAgent")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_ClientSet.Dispose()
        m_Service.Dispose()
        m_AgentSet.Dispose()
        Directory.Delete(m_Folder, True)
    End Sub

    ''' <summary>A port with the two after it free (under Mono the file I/O service listens on the next).</summary>
    Private Shared Function FreePorts() As Integer
        Do
            Dim l As New TcpListener(IPAddress.Any, 0)
            l.Start()
            Dim Port = CType(l.LocalEndpoint, IPEndPoint).Port
            l.Stop()
            Try
                For Each p In {Port + 1, Port + 2}
                    Dim t As New TcpListener(IPAddress.Any, p)
                    t.Start()
                    t.Stop()
                Next
                Return Port
            Catch ex As SocketException
            End Try
        Loop
    End Function

    ''' <summary>Sends a request and returns the agent's answer to it.</summary>
    Private Function Ask(Request As FileTaskRequest) As FileTaskRequest
        Dim Answer = m_Agent.FileIOFileTaskRequest(Request, True, 30000)
        Assert.NotNull(Answer)
        Return Answer
    End Function

    ' The parts of a path, worked out by the agent.
    <Fact>
    Public Sub PathInfo_IsWorkedOutByTheAgent()
        Dim ex As LandaRia.MELRADEXException = Nothing
        Dim Info = m_Agent.GetFilePathInfo(m_Folder & "/", False, True, False, 0, 0, "", 0, "", "", ex)
        Assert.Null(ex)
        Assert.Equal(m_Folder, Info.FullPath)
        Assert.Equal(SPIStdBaseWLib.MachineName.LocalMachine.ComputerName, Info.ServerName)
    End Sub

    ' A browse answers ShellObjects a page at a time: the subfolders, with ReturnFiles the files too.
    <Fact>
    Public Sub Browse_AnswersTheFolderAsShellObjects()
        Dim Folder = Path.Combine(m_Folder, "Browse")
        Directory.CreateDirectory(Path.Combine(Folder, "Sub"))
        File.WriteAllText(Path.Combine(Folder, "a.txt"), "a")
        File.WriteAllText(Path.Combine(Folder, "b.txt"), "b")
        Dim Br As New BrowseRequest With {.Path = Folder, .RequestType = BrowseRequest.RequestTypes.BrowseFirst, .Flags = BrowseRequest.BrowseFlags.ReturnFiles, .NumberToReturn = 2}
        m_Agent.FileIOBrowse(Br)
        Assert.Null(Br.ExceptionData)
        Dim Found = Br.EnumeratedObjects.Cast(Of ShellObject).ToList
        Assert.Equal(2, Found.Count)
        Assert.Equal(0, Br.Flags And BrowseRequest.BrowseFlags.CloseBrowser)
        Br.RequestType = BrowseRequest.RequestTypes.GetNextSet
        Br.EnumeratedObjects = Nothing
        m_Agent.FileIOBrowse(Br)
        Found.AddRange(Br.EnumeratedObjects.Cast(Of ShellObject))
        Assert.NotEqual(0, Br.Flags And BrowseRequest.BrowseFlags.CloseBrowser)
        Assert.Equal({"Sub", "a.txt", "b.txt"}, Found.Select(Function(o) o.DisplayName).OrderBy(Function(n) n, StringComparer.Ordinal))
        Assert.False(Found.Single(Function(o) o.DisplayName = "Sub").IsFile)
        Assert.Equal(Path.Combine(Folder, "a.txt"), Found.Single(Function(o) o.DisplayName = "a.txt").ParseName)
        Assert.True(Found.Single(Function(o) o.DisplayName = "a.txt").IsFile)

        Dim FoldersOnly As New BrowseRequest With {.Path = Folder, .RequestType = BrowseRequest.RequestTypes.BrowseFirst, .NumberToReturn = 20}
        m_Agent.FileIOBrowse(FoldersOnly)
        Assert.Equal("Sub", FoldersOnly.EnumeratedObjects.Cast(Of ShellObject).Single.DisplayName)
    End Sub

    ''' <summary>Opens a destination of the agent and writes Data to it in two blocks; the answer to the last block.</summary>
    Private Function OpenAndWrite(Dest As ActionPath, Data As Byte(), Optional Encrypt As Boolean = False) As ActionPath
        Dim Open As New FileTaskRequest(1) With {.FileAction = FileTaskRequest.ActionRequests.OpenFile, .OriginFileTaskId = Guid.NewGuid, .Subfolder = "", .PrimaryFileName = "out.bin"}
        Open.ActionPaths(0) = Dest
        Dest = Ask(Open).ActionPaths(0)
        Assert.NotEqual(Guid.Empty, Dest.FileIOGuid)
        For Seq As Integer = 1 To 2
            Dim Part As Byte() = Data.Skip((Seq - 1) * 150000).Take(If(Seq = 1, 150000, Data.Length)).ToArray
            Dim Block As New FileTaskRequest With {.FileAction = FileTaskRequest.ActionRequests.WriteFileBlock, .OriginFileTaskId = Open.OriginFileTaskId, .ActionPaths = {Dest},
                .Buffer = New FileBuffer With {.SequenceNumber = Seq, .Buffer = Part, .DataInBuffer = Part.Length, .StreamId = ElvaVo.WinAPIs.StreamIds.BACKUP_DATA,
                                               .BlockType = FileBuffer.sectDescFlags.secData Or If(Seq = 2, FileBuffer.sectDescFlags.secEndOfData Or FileBuffer.sectDescFlags.ResetDestFile, 0)}}
            If Encrypt Then
                ' As a sender encrypts a block for the wire: the block flagged, the request naming a key.
                Block.SymKey = "key"
                Block.Buffer.Buffer = New SPILicenseLib.SPICrypto.Symmetric(SPILicenseLib.SPICrypto.Symmetric.Provider.Crypto, True).Encrypt(New SPILicenseLib.SPICrypto.Data(Part)).Bytes
                Block.Buffer.DataInBuffer = Block.Buffer.Buffer.Length
                Block.Buffer.BlockType = Block.Buffer.BlockType Or FileBuffer.sectDescFlags.EncryptListPaths
            End If
            If Seq = 1 Then
                m_Agent.FileIOFileTaskRequest(Block, False, 0)
            Else
                Dest = Ask(Block).ActionPaths(0)
                Assert.Equal(ActionPath.ActionResults.Success, Dest.ActionResult)
            End If
        Next
        Return Dest
    End Function

    ' A destination opens, takes a copy's blocks (the last one is answered once written, with the
    ' hash of what was written) and closes with the data in place.
    <Fact>
    Public Sub Destination_IsOpenedWrittenHashedAndClosed()
        Dim Data(300000) As Byte
        Call New Random(5).NextBytes(Data)
        Dim Dest = OpenAndWrite(New ActionPath With {.RootPath = m_Folder & "/", .ServerName = "IOAgent", .OpenFlags = MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseSPIHash}, Data)
        Assert.Equal(New Security.Cryptography.SHA256Managed().ComputeHash(Data), Dest.CopyStats.HashValue)

        Dim Close = Ask(New FileTaskRequest With {.FileAction = FileTaskRequest.ActionRequests.CloseFile, .ActionPaths = {Dest}})
        Assert.Equal(ActionPath.ActionResults.Success, Close.ActionPaths(0).ActionResult)
        Assert.Equal(Data, File.ReadAllBytes(Path.Combine(m_Folder, "out.bin")))
    End Sub

    ' Blocks that come encrypted are written as they were before they were encrypted.
    <Fact>
    Public Sub EncryptedBlocks_AreWrittenDecrypted()
        Dim Data(300000) As Byte
        Call New Random(8).NextBytes(Data)
        Dim Dest = OpenAndWrite(New ActionPath With {.RootPath = m_Folder & "/", .ServerName = "IOAgent"}, Data, True)
        Assert.Equal(ActionPath.ActionResults.Success, Ask(New FileTaskRequest With {.FileAction = FileTaskRequest.ActionRequests.CloseFile, .ActionPaths = {Dest}}).ActionPaths(0).ActionResult)
        Assert.Equal(Data, File.ReadAllBytes(Path.Combine(m_Folder, "out.bin")))
    End Sub

    ' The successful close of a destination written to a temporary file replaces the old file by
    ' it. Off Windows the replace (Windows API code) fails, and the close says so on its path.
    <Fact>
    Public Sub CloseFileSuccess_ReplacesTheOldFile()
        Dim Data(300000) As Byte
        Call New Random(6).NextBytes(Data)
        File.WriteAllText(Path.Combine(m_Folder, "out.bin"), "old")
        Dim Dest = OpenAndWrite(New ActionPath With {.RootPath = m_Folder & "/", .ServerName = "IOAgent", .OpenFlags = MELRADEXFileRequest.MELRADEX_File_Request_Flags.CopyToTempFileName,
                                                     .SuperOpenParams = New MELRADEXFileRequest2 With {.Flags = MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.MELRADEX_Overwrite_Always, .NewFileSize = Data.Length}}, Data)

        Dim Closed = Ask(New FileTaskRequest With {.FileAction = FileTaskRequest.ActionRequests.CloseFileSuccess, .ActionPaths = {Dest}}).ActionPaths(0)
        If SPIStdBaseWLib.SPIBaseW.IsWindows Then
            Assert.Equal(ActionPath.ActionResults.SuccessfulComplete, Closed.ActionResult)
            Assert.Equal(Data, File.ReadAllBytes(Path.Combine(m_Folder, "out.bin")))
        Else
            Assert.Equal(ActionPath.ActionResults.Failed, Closed.ActionResult)
            Assert.Contains("CloseFileSuccess failed", Closed.ResultEx.Message)
            Assert.Equal("old", File.ReadAllText(Path.Combine(m_Folder, "out.bin")))
        End If
    End Sub

    ' An open that fails (here its folder is missing) goes back failed on its path, with the open's error.
    <Fact>
    Public Sub FailedOpen_IsReturnedOnItsPath()
        Dim Open As New FileTaskRequest(1) With {.FileAction = FileTaskRequest.ActionRequests.OpenFile, .OriginFileTaskId = Guid.NewGuid, .Subfolder = "", .PrimaryFileName = "out.bin"}
        Open.ActionPaths(0).RootPath = Path.Combine(m_Folder, "missing") & "/"
        Open.ActionPaths(0).ServerName = "IOAgent"
        Dim Failed = Ask(Open).ActionPaths(0)
        Assert.Equal(ActionPath.ActionResults.Failed, Failed.ActionResult)
        Assert.Equal(Guid.Empty, Failed.FileIOGuid)
        Assert.Contains($"Open of {Path.Combine(m_Folder, "missing", "out.bin")} failed: ", Failed.ResultEx.Message)
        Assert.DoesNotContain("error 0", Failed.ResultEx.Message)
    End Sub

    ' A delta copy between two versions of a file: the destination, written to a temporary file
    ' beside the old version, is rebuilt from the old one's unchanged parts and the source's changed
    ' ones, asked for level by level; the StartDeltaCopy is answered with the destination done.
    <Fact>
    Public Sub DeltaCopy_RebuildsTheNewVersionFromTheOld()
        Dim Lines = Enumerable.Range(0, 40000).Select(Function(i) $"line {i}: the quick brown fox jumps over the lazy dog").ToList
        Dim OldText As String = String.Join(vbLf, Lines)
        Lines.RemoveRange(12000, 50)
        Lines.Insert(30000, "an inserted line")
        Lines(35000) = "a changed line"
        Dim NewData As Byte() = Text.Encoding.UTF8.GetBytes(String.Join(vbLf, Lines))
        Dim Source As New ActionPath With {.RootPath = Path.Combine(m_Folder, "src") & "/", .ServerName = "IOAgent", .IsSourcePath = True}
        Directory.CreateDirectory(Source.RootPath)
        File.WriteAllBytes(Source.RootPath & "doc.txt", NewData)
        Dim Open As New FileTaskRequest(1) With {.FileAction = FileTaskRequest.ActionRequests.OpenFile, .OriginFileTaskId = Guid.NewGuid, .Subfolder = "", .PrimaryFileName = "doc.txt"}
        Open.ActionPaths(0).RootPath = Path.Combine(m_Folder, "dst") & "/"
        Open.ActionPaths(0).ServerName = "IOAgent"
        Open.ActionPaths(0).OpenFlags = MELRADEXFileRequest.MELRADEX_File_Request_Flags.CopyToTempFileName Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseSPIHash
        Directory.CreateDirectory(Open.ActionPaths(0).RootPath)
        File.WriteAllText(Open.ActionPaths(0).RootPath & "doc.txt", OldText)
        Dim Dest = Ask(Open).ActionPaths(0)
        Dest.IdxPath = 1

        Dim Done = Ask(New FileTaskRequest With {.FileAction = FileTaskRequest.ActionRequests.StartDeltaCopy, .OriginFileTaskId = Open.OriginFileTaskId,
                                                 .Subfolder = "", .PrimaryFileName = "doc.txt", .ActionPaths = {Source, Dest}})
        Assert.Equal(FileTaskRequest.ActionRequests.StartDeltaCopy, Done.FileAction)
        Assert.Equal(ActionPath.ActionResults.SuccessfulComplete, Done.ActionPaths(1).ActionResult)
        Assert.Equal(New Security.Cryptography.SHA256Managed().ComputeHash(NewData), Done.ActionPaths(1).CopyStats.HashValue)
        Assert.Equal(CLng(NewData.Length), Done.ActionPaths(1).CopyStats.BytesCopied)

        For Each Opened In Done.ActionPaths
            Assert.Equal(ActionPath.ActionResults.Success, Ask(New FileTaskRequest With {.FileAction = FileTaskRequest.ActionRequests.CloseFile, .ActionPaths = {Opened}}).ActionPaths(0).ActionResult)
        Next
        Dim Written = Directory.GetFiles(Dest.RootPath).Single(Function(f) Not f.EndsWith("doc.txt"))
        Assert.Equal(NewData, File.ReadAllBytes(Written))
        Assert.Equal(OldText, File.ReadAllText(Dest.RootPath & "doc.txt"))
    End Sub

    ' The agent tests its connection to a computer of its configuration (its own file I/O service
    ' here) and refuses one it doesn't know, until another program adds it and asks for a refresh.
    <Fact>
    Public Sub OutboundTest_ReachesTheComputersOfTheConfiguration()
        Dim Passed = m_Agent.FileIOTestOutboundConnection("IOAgent", Guid.Empty, 0)
        Assert.Equal(0, Passed.ErrNumber)
        Assert.Contains("connected to the file I/O service", Passed.Message)
        Dim Unknown = m_Agent.FileIOTestOutboundConnection("Later", Guid.Empty, 0)
        Assert.NotEqual(0, Unknown.ErrNumber)
        Assert.Contains("Later is not in the configuration", Unknown.Message)

        Dim Editor As New ValriRia(m_cSPI) With {.ConfigPath = Path.Combine(m_Folder, "Config.xml")}
        Editor.InitServiceConfig2(False)
        Editor.FindOrCreateServiceConfig("Later", "localhost", AgentConfig_Flags.None, BindingTypes.NetTcp, EncryptionTypes.None, m_Port)
        Editor.WriteXMLDatabase()
        Ask(New FileTaskRequest With {.FileAction = FileTaskRequest.ActionRequests.RefreshConfig})
        Assert.Equal(0, m_Agent.FileIOTestOutboundConnection("Later", Guid.Empty, 0).ErrNumber)
    End Sub

    ' Requests that fail come back failed: one the service has no handler for, the close of a file
    ' it doesn't hold, a block for such a file (the origin is told to pause).
    <Fact>
    Public Sub Failures_ComeBackToTheClient()
        Dim Unserved = Ask(New FileTaskRequest With {.FileAction = FileTaskRequest.ActionRequests.SQLBackupDb})
        Assert.Contains("SQLBackupDb is not served", Unserved.exData.Message)

        Dim Gone As New ActionPath With {.FileIOGuid = Guid.NewGuid, .ServerName = "IOAgent"}
        Dim Close = Ask(New FileTaskRequest With {.FileAction = FileTaskRequest.ActionRequests.CloseFile, .ActionPaths = {Gone}})
        Assert.Equal(ActionPath.ActionResults.Failed, Close.ActionPaths(0).ActionResult)

        Dim Block = Ask(New FileTaskRequest With {.FileAction = FileTaskRequest.ActionRequests.WriteFileBlock, .OriginFileTaskId = Guid.NewGuid, .ActionPaths = {Gone},
                        .Buffer = New FileBuffer With {.SequenceNumber = 1, .Buffer = New Byte(15) {}, .DataInBuffer = 16}})
        Assert.Equal(FileTaskRequest.ActionRequests.ReportPause, Block.FileAction)
        Assert.Equal(ActionPath.ActionResults.Failed, Block.ActionPaths(0).ActionResult)
    End Sub

    ' A SQL restore comes back with its outcome on the database path: here the server named does
    ' not answer, and none of the backup files is restored.
    <Fact>
    Public Sub SqlRestore_ReportsItsFailureOnTheDatabasePath()
        Dim Restore As New FileTaskRequest(2) With {.FileAction = FileTaskRequest.ActionRequests.SqlRestoreDb}
        Restore.ActionPaths(0).RootPath = "127.0.0.1," & FreePorts()
        Restore.ActionPaths(0).FileName = "Sales"
        Restore.ActionPaths(1).RootPath = m_Folder
        Restore.ActionPaths(1).FileName = "Sales.bak"
        Dim Answer = Ask(Restore)
        Assert.Equal(ActionPath.ActionResults.Failed, Answer.ActionPaths(0).ActionResult)
        Assert.Contains("The restore of Sales on 127.0.0.1", Answer.ActionPaths(0).ResultEx.Message)
        Assert.Equal(ActionPath.ActionResults.NoAction, Answer.ActionPaths(1).ActionResult)
    End Sub

    ' Find answers a file's name, size, time and attributes; a missing file comes back as not
    ' existing, with the agent's error.
    <Fact>
    Public Sub Find_AnswersAFilesInfo_AndAMissingFileAsNotExisting()
        Dim Written As New DateTime(2024, 3, 1, 12, 0, 0, DateTimeKind.Utc)
        File.WriteAllText(Path.Combine(m_Folder, "info.txt"), "twelve bytes")
        File.SetLastWriteTimeUtc(Path.Combine(m_Folder, "info.txt"), Written)
        Dim Answers = {"info.txt", "gone.txt"}.Select(Function(Name)
                                                          Dim Find As New FileTaskRequest(1) With {.FileAction = FileTaskRequest.ActionRequests.GetSingleFileInfo, .Subfolder = "", .PrimaryFileName = Name}
                                                          Find.ActionPaths(0).RootPath = m_Folder & "/"
                                                          Return Ask(Find)
                                                      End Function).ToArray
        Assert.Equal(ActionPath.ActionResults.Success, Answers(0).ActionPaths(0).ActionResult)
        Dim Member = Answers(0).FindData.FindDataMembers.Single
        Assert.Equal("info.txt", Member.FileName)
        Assert.Equal(12, Member.FileSize)
        Assert.Equal(Written, Member.Modified)
        Assert.Equal(0, Member.FileIOAttributes And FileAttributes.Directory)

        Assert.Equal(ActionPath.ActionResults.Does_Not_Exist, Answers(1).ActionPaths(0).ActionResult)
        Assert.Contains("No information on " & Path.Combine(m_Folder, "gone.txt"), Answers(1).ActionPaths(0).ResultEx.Message)
    End Sub

    ' Connecting to a path reaches a folder of the agent and refuses one that is missing.
    <Fact>
    Public Sub ConnectToPath_ReachesAFolder_AndRefusesAMissingOne()
        Dim Results = {m_Folder, Path.Combine(m_Folder, "gone")}.Select(Function(Folder)
                                                                            Dim Connect As New FileTaskRequest(1) With {.FileAction = FileTaskRequest.ActionRequests.ConnectToPath}
                                                                            Connect.ActionPaths(0).RootPath = Folder
                                                                            Return Ask(Connect).ActionPaths(0)
                                                                        End Function).ToArray
        Assert.Equal(ActionPath.ActionResults.Success, Results(0).ActionResult)
        Assert.Equal(ActionPath.ActionResults.Failed, Results(1).ActionResult)
        Assert.Contains("is no folder this agent reaches", Results(1).ResultEx.Message)
    End Sub

    ' FTP paths are served as the request's paths name them (IsFTP, FtpProperties), on a local FTP
    ' server: the root is reached, a file's find data comes back, a root named by its path alone is
    ' tested, and a destination is opened, written and closed there.
    <Fact>
    Public Sub FtpPaths_AreServedOnTheFtpServer()
        Using Ftp As New FtpTests
            Dim Props As New MELRADEXFtpProperties With {.FtpConnectionType = 1, .HostName = "127.0.0.1", .PortNumber = Ftp.m_Port, .UsePassive = True,
                                                         .UserName = SPILicenseLib.SPICrypto.Symmetric.TranslateTo("user", 1), .UserPassword = SPILicenseLib.SPICrypto.Symmetric.TranslateTo("secret", 2)}
            Dim OnFtp = Function(Action As FileTaskRequest.ActionRequests, Root As String, Name As String)
                            Dim Request As New FileTaskRequest(1) With {.FileAction = Action, .OriginFileTaskId = Guid.NewGuid, .Subfolder = "", .PrimaryFileName = Name}
                            With Request.ActionPaths(0)
                                .RootPath = Root : .ServerName = "IOAgent" : .IsFTP = True : .FtpProperties = Props
                            End With
                            Return Request
                        End Function
            Assert.Equal(ActionPath.ActionResults.Success, Ask(OnFtp(FileTaskRequest.ActionRequests.TestRootPath, "ftp://127.0.0.1/in", "")).ActionPaths(0).ActionResult)
            Dim Info = Ask(OnFtp(FileTaskRequest.ActionRequests.GetSingleFileInfo, "ftp://127.0.0.1/in/", "b.txt"))
            Assert.Equal(ActionPath.ActionResults.Success, Info.ActionPaths(0).ActionResult)
            Assert.Equal(11L, Info.FindData.FindDataMembers.Single.FileSize)
            ' A root as the desktop's Browse tests it: its path alone, with the credentials it stored.
            Dim Roots = {"in", "gone"}.Select(Function(Folder)
                                                  Dim Test As New FileTaskRequest(1) With {.FileAction = FileTaskRequest.ActionRequests.TestRootPath, .IsFolder = True}
                                                  With Test.ActionPaths(0)
                                                      .RootPath = $"ftp://127.0.0.1:{Ftp.m_Port}/{Folder}" : .PathUserId = Props.UserName : .PathPassword = Props.UserPassword
                                                  End With
                                                  Return Ask(Test).ActionPaths(0).ActionResult
                                              End Function).ToArray
            Assert.Equal({ActionPath.ActionResults.Success, ActionPath.ActionResults.Failed}, Roots)

            Dim Open = OnFtp(FileTaskRequest.ActionRequests.OpenFile, "ftp://127.0.0.1/in/", "c.txt")
            Dim Dest = Ask(Open).ActionPaths(0)
            Assert.NotEqual(Guid.Empty, Dest.FileIOGuid)
            Dim Data = Text.Encoding.ASCII.GetBytes("charlie")
            Dim Block As New FileTaskRequest With {.FileAction = FileTaskRequest.ActionRequests.WriteFileBlock, .OriginFileTaskId = Open.OriginFileTaskId, .ActionPaths = {Dest},
                .Buffer = New FileBuffer With {.SequenceNumber = 1, .Buffer = Data, .DataInBuffer = Data.Length, .StreamId = ElvaVo.WinAPIs.StreamIds.BACKUP_DATA,
                                               .BlockType = FileBuffer.sectDescFlags.secData Or FileBuffer.sectDescFlags.secEndOfData Or FileBuffer.sectDescFlags.ResetDestFile}}
            Assert.Equal(ActionPath.ActionResults.Success, Ask(Block).ActionPaths(0).ActionResult)
            Assert.Equal(ActionPath.ActionResults.Success, Ask(New FileTaskRequest With {.FileAction = FileTaskRequest.ActionRequests.CloseFile, .ActionPaths = {Dest}}).ActionPaths(0).ActionResult)
            Assert.Equal("charlie", File.ReadAllText(Path.Combine(Ftp.m_Root, "in", "c.txt")))
        End Using
    End Sub

    ' What the agent knows of its own machine: its name and system. The account (SID) is a Windows
    ' fact: elsewhere it stays empty and the answer carries ERROR_NOT_SUPPORTED.
    <Fact>
    Public Sub ServerInfo_NamesTheAgentsMachineAndSystem()
        Dim ex As LandaRia.MELRADEXException = Nothing
        Dim Info = m_Agent.GetServerInfo("", "", "", 0, ex)
        Assert.Null(ex)
        Assert.Equal(SPIStdBaseWLib.MachineName.LocalMachine.ComputerName, Info.ServerName)
        Assert.True(Info.VersionMajor > 0)
        If Type.GetType("Mono.Runtime") IsNot Nothing Then
            Assert.Equal(CInt(PlatformID.Unix), Info.PlatformID)
            Assert.Equal("", Info.SID)
            Assert.Equal(50, Info.ErrorCode)
        Else
            Assert.NotEqual("", Info.SID)
        End If
    End Sub

    ' A cancel gets no answer: a caller waiting for one stops when the request is aborted.
    <Fact>
    Public Sub UnansweredRequest_StopsWaitingWhenAborted()
        Dim Cancel As New FileTaskRequest With {.FileAction = FileTaskRequest.ActionRequests.CancelFileActions, .RequestId = Guid.NewGuid, .OriginFileTaskId = Guid.NewGuid}
        Dim ex As LandaRia.MELRADEXException = Nothing
        Assert.True(m_Agent.FileIOConnectToService(ex))
        Dim Answer As FileTaskRequest = Cancel
        Dim Waiting As New Threading.Thread(Sub() Answer = m_Agent.FileIOFileTaskRequest(Cancel, True, 60000))
        Waiting.Start()
        Assert.False(Waiting.Join(1000))
        m_ClientSet.FileIORequestAborted(Cancel.RequestId)
        Assert.True(Waiting.Join(TimeSpan.FromSeconds(10)))
        Assert.Null(Answer)
    End Sub

End Class
