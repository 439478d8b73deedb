Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports SPILicenseLib.SPICrypto

''' <summary>
''' 033's FTP path with the trace on, against a local FTP server (Debian's python3-pyftpdlib, which
''' .ci/run installs) holding two files: the agent's file I/O service made as 003 makes it (over a
''' configuration of its own on a free port), a listing through FileIOItem.FindFirstFile, then
''' MELRADEXFtp's calls as FileIOItem makes them: connect, exists, open, copy, close, folders.
''' </summary>
Public Class FtpTests
    Implements IDisposable

    Private ReadOnly m_Folder As String = Path.Combine(Path.GetTempPath(), "FtpTests" & Guid.NewGuid.ToString("N"))
    Friend ReadOnly m_Root As String = Path.Combine(m_Folder, "ftp")
    Private ReadOnly m_Server As Process
    Friend ReadOnly m_Port As Integer

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(m_Root, "in"))
        File.WriteAllText(Path.Combine(m_Root, "in", "a.txt"), "alpha")
        File.WriteAllText(Path.Combine(m_Root, "in", "b.txt"), "bravo bravo")
        ' The server that "python3 -m pyftpdlib -w -u user -P secret" starts, plus a user "sub" whose login folder is /home,
        ' below the served root, as on servers whose home is not their root.
        File.WriteAllText(Path.Combine(m_Folder, "server.py"), "import sys
from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.handlers import FTPHandler
from pyftpdlib.servers import FTPServer
from pyftpdlib.log import config_logging
class Handler(FTPHandler):
    def on_login(self, username):
        if username == 'sub': self.fs.cwd = '/home'
Handler.authorizer = DummyAuthorizer()
for name in ('user', 'sub'): Handler.authorizer.add_user(name, 'secret', sys.argv[1], perm='elradfmwMT')
config_logging()
FTPServer(('127.0.0.1', 0), Handler).serve_forever()
")
        Directory.CreateDirectory(Path.Combine(m_Root, "home"))
        m_Server = Process.Start(New ProcessStartInfo("python3", $"""{Path.Combine(m_Folder, "server.py")}"" ""{m_Root}""") With {
                                 .UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True})
        Do
            Dim Line = m_Server.StandardError.ReadLine()
            If Line Is Nothing Then Throw New InvalidOperationException("The FTP server did not start.")
            Dim Started = Regex.Match(Line, "starting FTP server on 127\.0\.0\.1:(\d+)")
            If Started.Success Then m_Port = CInt(Started.Groups(1).Value) : Exit Do
        Loop
        Threading.Tasks.Task.Run(Sub() m_Server.StandardError.ReadToEnd())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not m_Server.HasExited Then m_Server.Kill()
        GalveZo.SyncPreview.SPICommonSource.cSPI.cMELRADEXLog.LogStop()
        Directory.Delete(m_Folder, True)
    End Sub

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    ''' <summary>The local agent's configuration that the file I/O service under 033's FTP path reads; under Mono file I/O listens on port + 1.</summary>
    Private Function LocalAgentConfig(cSPI As LandaRia.MELRADEXBase) As ValriRiaLib.ValriRia
        LocalAgentConfig = New ValriRiaLib.ValriRia(cSPI) With {.ConfigPath = Path.Combine(m_Folder, "Config.xml")}
        LocalAgentConfig.InitServiceConfig2(False)
        LocalAgentConfig.FindOrCreateServiceConfig(SPIStdBaseWLib.MachineName.LocalMachine.ComputerName, "127.0.0.1", ElvaVo.MFTEnums.AgentConfig_Flags.None,
                                                   ElvaVo.MFTEnums.BindingTypes.NetTcp, ElvaVo.MFTEnums.EncryptionTypes.None, FreePort() - 1)
    End Function

    ''' <summary>The test server's FTP connection for one of its users.</summary>
    Private Function Login(UserName As String) As ZendaTec.MELRADEXFtpProperties
        Return New ZendaTec.MELRADEXFtpProperties With {.FtpConnectionType = 1, .HostName = "127.0.0.1", .PortNumber = m_Port, .UsePassive = True,
                                                        .UserName = Symmetric.TranslateTo(UserName, 1), .UserPassword = Symmetric.TranslateTo("secret", 2)}
    End Function

    <Fact>
    Public Sub FtpPath_ListsCopiesAndMakesFolders_WithTheTraceOn()
        Dim cSPI = GalveZo.SyncPreview.SPICommonSource.cSPI ' the base 033's FTP code traces through
        cSPI.cMELRADEXLog.LogFolder = m_Folder & "/"
        cSPI.cMELRADEXLog.LogStart()
        Using ServiceSet As New SPIComServiceSetLib.ComServiceSet(cSPI, LocalAgentConfig(cSPI)),
              Service As New MELRADEXFileIOService.FileIOService(ZendaTec.RequestTrace.RequestTypes.None, 0, False, cSPI, Nothing, ServiceSet)
            Dim Props = Login("user")
            Dim Job As New GalveZo.JobStateItem(Guid.NewGuid, "FTP")
            Dim Stats As New ZendaTec.CopyStats

            ' The listing: FindFirstFile hands an FTP path to MELRADEXFtp.EnumerateFolder.
            Dim Find As New ZendaTec.MELRADEXFindData With {.IsFTPPath = True, .FtpProperties = Props, .SearchPath = New VelvaTec.MELRADEXPathInfo("ftp://127.0.0.1/in/*")}
            Dim Found As New Queue(Of ZendaTec.MELRADEXFindDataMember)
            Dim Room As Integer = 1000000, AtEOF As Boolean
            Assert.True(GalveZo.FileIOItem.CreateFileIOItem(Job, Guid.NewGuid, 0).FindFirstFile(Find, Found, Room, AtEOF))
            Assert.Equal({"a.txt", "b.txt"}, Found.Select(Function(m) m.FileName).OrderBy(Function(n) n))
            Assert.Equal(11L, Found.Single(Function(m) m.FileName = "b.txt").FileSize)

            Dim Ftp = GalveZo.MELRADEXFtp.GetFTPConnection(Props)
            Ftp.Connect(Job, "", "")
            Assert.True(Ftp.FileExists("/in/a.txt", Job))
            Assert.False(Ftp.FileExists("/in/missing.txt", Job))

            ' A source read to its end, then a destination written under a temporary name and renamed on a successful close.
            Ftp.OpenFile(New VelvaTec.MELRADEXPathInfo("/in/b.txt"), ElvaVo.MELRADEXEnums.AccessFlags.GENERIC_READ)
            Dim Data As Byte()
            Using Copy As New MemoryStream
                Ftp.PrepareForCopy(0).CopyTo(Copy)
                Data = Copy.ToArray
            End Using
            Ftp.CloseFile(False, Stats, Job)
            Ftp.CreateFolder("/out/x/y", 0, Stats, Job)
            Assert.True(Ftp.FolderExists("/out/x/y", Job))
            Ftp.OpenFile(New VelvaTec.MELRADEXPathInfo("/out/x/y/b.tmp"), ElvaVo.MELRADEXEnums.AccessFlags.GENERIC_WRITE, New VelvaTec.MELRADEXPathInfo("/out/x/y/b.txt"))
            Ftp.PrepareForCopy(0).Write(Data, 0, Data.Length)
            Ftp.CloseFile(True, Stats, Job)
            GalveZo.MELRADEXFtp.ReleaseFTPConnection(Ftp)

            Assert.Equal("bravo bravo", File.ReadAllText(Path.Combine(m_Root, "out", "x", "y", "b.txt")))
            Assert.False(File.Exists(Path.Combine(m_Root, "out", "x", "y", "b.tmp")))
        End Using
        cSPI.cMELRADEXLog.FlushBufferedLinesAllThreads()
        Assert.Contains("Enabled extensions:", File.ReadAllText(Directory.GetFiles(m_Folder, "*.MELRADEX_Log").Single))
    End Sub

    <Fact>
    Public Sub FtpCreateFolder_RelativePath_IsMadeUnderTheLoginFolder()
        Dim cSPI = GalveZo.SyncPreview.SPICommonSource.cSPI
        Using ServiceSet As New SPIComServiceSetLib.ComServiceSet(cSPI, LocalAgentConfig(cSPI)),
              Service As New MELRADEXFileIOService.FileIOService(ZendaTec.RequestTrace.RequestTypes.None, 0, False, cSPI, Nothing, ServiceSet)
            Dim Props = Login("sub")
            Dim Job As New GalveZo.JobStateItem(Guid.NewGuid, "FTP")
            Dim Ftp = GalveZo.MELRADEXFtp.GetFTPConnection(Props)
            Ftp.CreateFolder("/out/x/y", 0, New ZendaTec.CopyStats, Job)
            Assert.True(Ftp.FolderExists("/out/x/y", Job))
            GalveZo.MELRADEXFtp.ReleaseFTPConnection(Ftp)
        End Using
        Assert.True(Directory.Exists(Path.Combine(m_Root, "home", "out", "x", "y")))
        Assert.False(Directory.Exists(Path.Combine(m_Root, "out")))
    End Sub

End Class
