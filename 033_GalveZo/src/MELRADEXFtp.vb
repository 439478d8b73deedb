REM These functions use Rebex FTP/SSL component.

Imports AltaNix
Imports SPIComServiceSetLib
Imports ValriRiaLib
Imports ZendaTec
Imports SPICommonSource
Imports SPILicenseLib.SPICrypto
Imports Rebex.Net
Imports Rebex
Imports System.IO
Imports System.Threading
Imports ElvaVo
Imports ElvaVo.MELRADEXEnums
Imports LandaRia

''' <summary>
''' Wraps one Rebex Ftp or Sftp client for a single host and credential set, chosen by
''' Properties.IsSftp. Most operations call Connect first. Connect either builds and logs in a new
''' client, or, when the client is already connected, only resets the working folder so relative
''' paths resolve the same way on every call. Instances come only from GetFTPConnection and go back
''' through ReleaseFTPConnection. A file copy runs OpenFile, then PrepareForCopy, then CloseFile,
''' and these share path, access and stream state through instance fields.
''' </summary>
Public Class MELRADEXFtp
    Implements IDisposable

    ''' <summary>
    ''' Shared by every instance, so the temp-folder probe and the directory removals on all
    ''' connections run one at a time. WaitOne is always paired with ReleaseMutex in a Finally
    ''' block.
    ''' </summary>
    Private Shared s_LockTempFolder As New MELRADEXMutexTraced("s_LockTempFolder")
    ''' <summary>
    ''' Serializes MakeNestedDirs across all instances, so two jobs walking and creating the same
    ''' parent chain do not interleave their exists and create checks.
    ''' </summary>
    Private Shared s_LockMakeDirs As New MELRADEXMutexTraced("s_LockMakeDirs")

    ''' <summary>
    ''' Prefix for the trace names passed to MELRADEXEnter, giving entries such as
    ''' "MELRADEXFtp.Connect".
    ''' </summary>
    Dim ModuleName As String = "MELRADEXFtp"
    Dim m_Properties As MELRADEXFtpProperties = Nothing
    ''' <summary>
    ''' Only one of the two clients is created per instance, according to m_Properties.IsSftp. The
    ''' other stays Nothing, and several checks rely on that to tell which protocol is live.
    ''' </summary>
    Private m_FtpClient As Ftp = Nothing
    Private m_SftpClient As Sftp = Nothing
    Private m_TlsParameter As TlsParameters = Nothing
    ''' <summary>
    ''' Server folder reported right after login. On an FTP reuse, Connect changes back to it.
    ''' NormalizePath prefixes relative SFTP paths with it, so NormalizePath gives useful results
    ''' only after a login.
    ''' </summary>
    Dim m_HomeDir As String = String.Empty
    Dim m_RootPath As String = String.Empty
    ''' <summary>
    ''' Set once the probe in CheckTempPathUse has run, whether it succeeded or failed, so the probe
    ''' happens at most once per instance.
    ''' </summary>
    Dim m_HaveCheckedFtpTemp As Boolean = False
    Dim m_LastCommandSent As String = String.Empty
    ''' <summary>
    ''' Last cumulative byte count reported by either client's transfer-progress event.
    ''' </summary>
    Dim m_BytesTransferred As Long = 0
    ''' <summary>
    ''' Listing kept between calls. FillFindData removes entries from the front, so a later
    ''' FillFindData call resumes where the buffer budget ran out.
    ''' </summary>
    Dim m_FtpFileList As FtpItemCollection = Nothing
    Dim m_SftpFileList As SftpItemCollection = Nothing
    Dim m_SearchString As String
    ''' <summary>
    ''' Stream opened by PrepareForCopy. CloseFile closes it and Dispose disposes it.
    ''' </summary>
    Dim m_FileStream As Stream = Nothing
    ''' <summary>
    ''' Path that the copy actually reads or writes. After a successful close it is renamed to
    ''' m_DestFilePath.
    ''' </summary>
    Dim m_FilePath As VelvaTec.MELRADEXPathInfo = Nothing
    Dim m_DestFilePath As VelvaTec.MELRADEXPathInfo = Nothing
    ''' <summary>
    ''' Access flags recorded by OpenFile. PrepareForCopy opens an upload stream only when this
    ''' value equals GENERIC_WRITE exactly.
    ''' </summary>
    Dim m_FileAccess As MELRADEXEnums.AccessFlags = 0
    ''' <summary>
    ''' Stamped each time the instance enters the pool. GetFTPConnection discards entries stamped
    ''' more than three minutes earlier.
    ''' </summary>
    Dim m_WhenAddedToConnectionPool As Date = Date.UtcNow

    ''' <summary>
    ''' Idle connections, guarded by SyncLock on the list itself. Members are removed while they are
    ''' handed out, so an instance is in the list only while no caller holds it.
    ''' </summary>
    Private Shared s_ConnectionPool As New List(Of MELRADEXFtp)

    ''' <summary>
    ''' Returns a pooled connection whose key matches these properties, or a new instance that is
    ''' not yet connected. Callers need not connect it themselves, because the operations call
    ''' Connect. It also attaches the shared listing parser the first time it runs.
    ''' </summary>
    Friend Shared Function GetFTPConnection(Properties As MELRADEXFtpProperties) As MELRADEXFtp
        If Properties Is Nothing Then Throw New ArgumentNullException(NameOf(Properties))
        If String.IsNullOrEmpty(Properties.HostName) Then Throw New ArgumentException(SPI_Msg(4201))
        Dim EnterExit As Integer
        Dim ret As MELRADEXFtp = Nothing
        Try
            EnterExit = cSPI.MELRADEXEnter("MELRADEXFtp.GetFTPConnection", MELRADEXLogLevel)
            SyncLock s_ConnectionPool
                ' Cutoff for reuse: any entry stamped before this moment is treated as stale.
                Dim OldestAllowed As Date = Date.UtcNow.AddMinutes(-3)
                Dim ThisConnectionKey As String = CreateConnectionKey(Properties)
                ' Walks backwards so RemoveAt does not shift entries not yet visited. Since
                ' ReleaseFTPConnection appends, the most recently released match is found first.
                For ndx As Integer = s_ConnectionPool.Count - 1 To 0 Step -1
                    Dim ftp As MELRADEXFtp = s_ConnectionPool(ndx)
                    ' Stale or disconnected entries are disposed during the scan even when their
                    ' key differs, so the pool is pruned on every request and not only for this
                    ' host.
                    If ftp.m_WhenAddedToConnectionPool < OldestAllowed OrElse (ftp.m_FtpClient IsNot Nothing AndAlso ftp.m_FtpClient.State <> FtpState.Connected) OrElse (ftp.m_SftpClient IsNot Nothing AndAlso ftp.m_SftpClient.State <> SftpState.Connected) Then
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Releasing FTP connection for " & ftp.DisplayName, True, True)
                        s_ConnectionPool.RemoveAt(ndx)
                        ftp.Dispose()
                    Else
                        If ftp.ConnectionKey = ThisConnectionKey Then
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Reusing FTP connection for " & ftp.DisplayName, True, True)
                            ' Taken out of the pool before returning, so no other caller can get
                            ' the same client while this one uses it.
                            s_ConnectionPool.RemoveAt(ndx)
                            Return ftp
                        End If
                    End If
                Next
            End SyncLock
            ' Built outside the lock. The constructor only stores the properties and the key, so
            ' no network work happens while other threads wait.
            ret = New MELRADEXFtp(Properties)
            ' Shared flag, so the static ItemParse handler is attached once per process and not
            ' once per connection.
            If Not RebexParseHandlerActive Then
                AddHandler Rebex.Net.FtpItem.ItemParse, New EventHandler(Of FtpItemParseEventArgs)(AddressOf FileCatalystItemParser)
                RebexParseHandlerActive = True
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EnterExit)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Gives an instance back to the pool if its client is still connected. Otherwise it disposes
    ''' the instance, including one that never created a client. The caller must not use the
    ''' instance after this call either way.
    ''' </summary>
    Friend Shared Sub ReleaseFTPConnection(FTPClass As MELRADEXFtp)
        Dim EnterExit As Integer
        Try
            EnterExit = cSPI.MELRADEXEnter("MELRADEXFtp.ReleaseFTPConnection", MELRADEXLogLevel)

            ' Three cases count as invalid: an FTP client not in the Connected state, an SFTP
            ' client not in the Connected state, or no client ever created.
            If (FTPClass.m_FtpClient IsNot Nothing AndAlso FTPClass.m_FtpClient.State <> FtpState.Connected) OrElse (FTPClass.m_SftpClient IsNot Nothing AndAlso FTPClass.m_SftpClient.State <> SftpState.Connected) OrElse ((FTPClass.m_FtpClient Is Nothing) AndAlso (FTPClass.m_SftpClient Is Nothing)) Then
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Disposing invalid FTP connection for " & FTPClass.DisplayName, True, True)
                FTPClass.Dispose()
                Return
            End If
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Saving connection for " & FTPClass.DisplayName, True, True)
            SyncLock s_ConnectionPool
                ' Restamped on each release, so the three-minute limit counts from the last use
                ' and not from creation.
                FTPClass.m_WhenAddedToConnectionPool = Date.UtcNow
                s_ConnectionPool.Add(FTPClass)
            End SyncLock
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EnterExit)
        End Try
    End Sub

    ''' <summary>
    ''' Used only in log text. It reads connection type, host and port, and it returns an empty
    ''' string once Dispose has cleared the properties.
    ''' </summary>
    Public ReadOnly Property DisplayName As String
        Get
            If m_Properties Is Nothing Then Return ""
            With Properties
                Return String.Format("{0} {1}:{2}", .FtpConnectionType.ToString, .HostName, .PortNumber)
            End With
        End Get
    End Property

    ''' <summary>
    ''' Pool identity built from the type, the upper-cased host, the port, the user name and the
    ''' password as stored in the properties, before Connect decodes them. Host name case
    ''' differences still match. Any change of user or password produces a separate pool entry.
    ''' </summary>
    Private Shared Function CreateConnectionKey(Properties As MELRADEXFtpProperties) As String
        With Properties
            Return .FtpConnectionType.ToString & "|" & .HostName.ToUpperInvariant & ":" & .PortNumber & "|" & .UserName & "|" & .UserPassword
        End With
    End Function

    Private _ConnectionKey As String
    Public ReadOnly Property ConnectionKey As String
        Get
            Return _ConnectionKey
        End Get
    End Property

    ''' <summary>
    ''' Private, so GetFTPConnection is the only way to obtain an instance. No connection is made
    ''' here.
    ''' </summary>
    Private Sub New(Properties As MELRADEXFtpProperties)
        Dim EnterExit As Integer
        Try
            EnterExit = cSPI.MELRADEXEnter(ModuleName & ".New", MELRADEXLogLevel)
            m_Properties = Properties
            _ConnectionKey = CreateConnectionKey(Properties)
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("New connection class created for " & DisplayName, True, True)
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EnterExit)
        End Try
    End Sub

#Region " Methods"

    Public Property Properties As MELRADEXFtpProperties
        Private Set(value As MELRADEXFtpProperties)
            m_Properties = value
        End Set
        Get
            Return m_Properties
        End Get
    End Property

    ''' <summary>
    ''' Ensures a logged-in client. A missing or disposed client is built, configured, connected and
    ''' logged in, and its home folder is recorded. A connected client only has its working folder
    ''' reset before returning. The server names affect only the speed limit given to a newly built
    ''' FTP client.
    ''' </summary>
    Friend Sub Connect(JobState As JobStateItem, SourceServerName As String, DestServerName As String)
        Dim EnterExit As Integer
        Try
            EnterExit = cSPI.MELRADEXEnter(ModuleName & ".Connect", MELRADEXLogLevel)

            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("Establishing {0} connection to server {1}", m_Properties.FtpConnectionType, m_Properties.HostName), True, True)
                If Not m_Properties.IsSftp Then
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("..... Port:{0}, Passive:{1}, Security:{2}, Suites:{3}, Versions:{4}, ClearChannelCmds:{5} ", m_Properties.PortNumber, m_Properties.UsePassive, m_Properties.FtpSecurityType, m_Properties.AllowedTlsCipherSuites, m_Properties.AllowedTlsProtocols, IIf(m_Properties.UseClearChannelCmds, "Yes", "No")), True, True)
                Else
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("..... Port:{0} ", m_Properties.PortNumber), True, True)
                End If
                cSPI.cMELRADEXLog.InsertMsg(String.Format("..... ProxyType:{0}, ProxyHost:{1}, ProxyPort:{2}, ProxyUserName:{3}", m_Properties.ProxyType, m_Properties.ProxyHostName, m_Properties.ProxyPortNumber, m_Properties.ProxyUserName), True, True)
            End If

            If Not m_Properties.IsSftp Then
                ' A Disposed client is replaced rather than reused, so the same instance can
                ' re-establish a connection.
                If m_FtpClient Is Nothing OrElse m_FtpClient.State = FtpState.Disposed Then
                    m_FtpClient = New Ftp
                    m_FtpClient.TransferMode = FtpTransferMode.Binary
                    m_FtpClient.UploadBufferLength = 262144
                    m_FtpClient.Settings.UseLargeBuffers = True
                    m_FtpClient.Timeout = 0     'infinity
                    ' TargetBandWidth picks the smallest non-zero limit that applies. The same
                    ' value is used for both directions.
                    m_FtpClient.MaxDownloadSpeed = TargetBandWidth(m_Properties, JobState, SourceServerName, DestServerName)
                    m_FtpClient.MaxUploadSpeed = m_FtpClient.MaxDownloadSpeed
                    ' The verbose library log is written only when the BIGFILES bit is set in the
                    ' log detail level. It goes to RebexLog.txt in the log folder.
                    If (cSPI.cMELRADEXLog.DetailLevel And LoggingDetailLevels.BIGFILES) Then
                        Dim sLogFileName As String = cSPI.cMELRADEXLog.LogFolder & "RebexLog.txt"
                        m_FtpClient.LogWriter = New Rebex.FileLogWriter(sLogFileName, LogLevel.Verbose)
                    End If
                Else
                    Select Case m_FtpClient.State
                        ' A Busy client is not rejected. Control leaves the Select and runs the
                        ' proxy, TLS, connect and login steps below on the existing client.
                        Case FtpState.Busy
                        ' Already connected: return to the home folder so that relative FTP paths,
                        ' which NormalizePath strips of their leading "/", resolve against it.
                        ' Exit Sub still runs the Finally block, so the trace exit is recorded.
                        Case FtpState.Connected
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Changing to folder: " & m_HomeDir, True, True)
                            m_FtpClient.ChangeDirectory(m_HomeDir)
                            Exit Sub
                        Case Else
                            ' Any other state stops the call with an error that names the state.
                            Throw New Exception(String.Format(SPI_Msg(4324), m_FtpClient.State))
                    End Select
                End If

                ' A proxy needs a host name, and an empty one aborts the connect. Stored proxy
                ' credentials pass through ProcessValue and TranslateFrom before use; empty ones
                ' are left as they are.
                If m_Properties.ProxyType <> MELRADEXFtpProxyType.None Then
                    Dim proxy As New Rebex.Net.FtpProxy
                    With proxy
                        If String.IsNullOrEmpty(m_Properties.ProxyHostName) Then
                            Throw New Exception(String.Format(SPI_Msg(4202), m_Properties.HostName))
                        End If
                        .Host = m_Properties.ProxyHostName
                        .Port = m_Properties.ProxyPortNumber
                        .ProxyType = CType(m_Properties.ProxyType, Rebex.Net.FtpProxyType)
                        .UserName = m_Properties.ProxyUserName
                        If Not String.IsNullOrEmpty(.UserName) Then .UserName = SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(g_cFileIOService.ProcessValue(m_Properties.ProxyUserName), 1)
                        .Password = m_Properties.ProxyPassword
                        If Not String.IsNullOrEmpty(.Password) Then .Password = SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(g_cFileIOService.ProcessValue(m_Properties.ProxyPassword), 2)
                    End With
                    m_FtpClient.Proxy = proxy
                End If
                m_FtpClient.Passive = m_Properties.UsePassive
                ' TLS parameters are built only for secured modes. The verifier receives the
                ' IgnoreCertificateErrors setting, and the expected common name is the host name.
                If m_Properties.FtpSecurityType <> Rebex.Net.SslMode.None Then
                    m_TlsParameter = New TlsParameters
                    With m_TlsParameter
                        .AllowedSuites = m_Properties.AllowedTlsCipherSuites
                        .CommonName = m_Properties.HostName
                        .Version = m_Properties.AllowedTlsProtocols
                        .CertificateVerifier = New RebexCertificateVerifier(cSPI, m_Properties.IgnoreCertificateErrors)
                    End With
                End If

                ' Handlers are attached before Connect so that commands and state changes during
                ' the connect are logged too. The log-only handlers are attached only if logging
                ' is active at this moment.
                RegisterForFtpEvents()
                ' The configured security mode goes straight to the library's Connect call.
                m_FtpClient.Connect(m_Properties.HostName, m_Properties.PortNumber, m_Properties.FtpSecurityType)
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Connection to {0} has been established.", m_Properties.HostName), True, True)
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("     Enabled extensions: {0}", m_FtpClient.EnabledExtensions), True, True)

                Dim UserName As String = m_Properties.UserName
                ' User name and password are stored encoded and decoded here, with selector 1 for
                ' the user name and 2 for the password. Empty values are sent unchanged.
                If Not String.IsNullOrEmpty(UserName) Then UserName = SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(g_cFileIOService.ProcessValue(UserName), 1)

                Dim Userpw As String = m_Properties.UserPassword
                If Not String.IsNullOrEmpty(Userpw) Then Userpw = SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(g_cFileIOService.ProcessValue(Userpw), 2)

                m_FtpClient.Login(UserName, Userpw)
                ' Captured after login. Later calls that find the client connected return to this
                ' folder.
                m_HomeDir = m_FtpClient.GetCurrentDirectory()
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Home directory for Ftp server {0} is {1}", m_Properties.HostName, m_HomeDir), True, True)
            Else

                ' SFTP setup follows the FTP setup but sets no transfer mode or speed limit. Path
                ' normalization inside the library is turned off, because NormalizePath builds the
                ' full paths itself.
                If m_SftpClient Is Nothing OrElse m_SftpClient.State = SftpState.Disposed Then
                    m_SftpClient = New Sftp
                    m_SftpClient.Settings.UseLargeBuffers = True
                    m_SftpClient.Settings.DisablePathNormalization = True
                    m_SftpClient.Timeout = 0     'infinity
                    If (cSPI.cMELRADEXLog.DetailLevel And LoggingDetailLevels.BIGFILES) Then
                        Dim sLogFileName As String = cSPI.cMELRADEXLog.LogFolder & "RebexLog.txt"
                        m_SftpClient.LogWriter = New Rebex.FileLogWriter(sLogFileName, LogLevel.Verbose)
                    End If
                Else
                    Select Case m_SftpClient.State
                        Case SftpState.Busy
                        ' WaitingForData leaves the Select and is skipped by the state check
                        ' below, so the call ends without reconnecting or changing folder.
                        Case SftpState.WaitingForData
                        ' Already connected: go to "/", because relative SFTP paths are made
                        ' absolute by NormalizePath anyway. A failure to change folder is only
                        ' logged.
                        Case SftpState.Connected
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Changing to folder: /", True, True)
                            Try
                                m_SftpClient.ChangeDirectory("/")
                            Catch ex As Exception
                                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Error changing to / - {0}", ex), True, True)
                            End Try
                            Exit Sub
                        Case Else
                            Throw New Exception(String.Format(SPI_Msg(4324), m_SftpClient.State))
                    End Select
                End If

                ' Only a newly built client, or a Busy one, goes through the proxy, connect and
                ' login steps.
                If m_SftpClient.State <> SftpState.WaitingForData Then
                    If m_Properties.ProxyType <> MELRADEXFtpProxyType.None Then
                        Dim proxy As New Rebex.Net.Proxy()
                        With proxy
                            If String.IsNullOrEmpty(m_Properties.ProxyHostName) Then
                                Throw New Exception(String.Format(SPI_Msg(4202), m_Properties.HostName))
                            End If
                            .Host = m_Properties.ProxyHostName
                            .Port = m_Properties.ProxyPortNumber
                            .ProxyType = CType(m_Properties.ProxyType, Rebex.Net.ProxyType)
                            If String.IsNullOrEmpty(m_Properties.ProxyUserName) = False Then .UserName = SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(g_cFileIOService.ProcessValue(m_Properties.ProxyUserName), 1)
                            .Password = m_Properties.ProxyPassword
                            If String.IsNullOrEmpty(m_Properties.ProxyPassword) = False Then .Password = SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(g_cFileIOService.ProcessValue(m_Properties.ProxyPassword), 2)
                        End With
                        m_SftpClient.Proxy = proxy
                    End If

                    RegisterForSFtpEvents()
                    m_SftpClient.Connect(m_Properties.HostName, m_Properties.PortNumber)
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Connection to {0} has been established.", m_Properties.HostName), True, True)

                    Dim UserName As String = m_Properties.UserName
                    If String.IsNullOrEmpty(UserName) = False Then UserName = SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(g_cFileIOService.ProcessValue(UserName), 1)

                    Dim Userpw As String = m_Properties.UserPassword
                    If String.IsNullOrEmpty(Userpw) = False Then Userpw = SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(g_cFileIOService.ProcessValue(Userpw), 2)

                    m_SftpClient.Login(UserName, Userpw)
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Login to {0} has completed.", m_Properties.HostName), True, True)

                    m_HomeDir = m_SftpClient.GetCurrentDirectory()
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Home directory for SFTP server {0} is {1}", m_Properties.HostName, m_HomeDir), True, True)
                    ' SFTP connections always use the temp-folder route. CheckTempPathUse returns
                    ' at once for SFTP, so this is where the flag is set for them.
                    m_Properties.UseTempFolder = True
                End If
            End If

        Catch ex As Exception
            ' Errors are attached and re-raised through cSPI. A partly set-up client stays in its
            ' field, and the next Connect reuses or replaces it according to its state.
            SPI_AssertErrAttach(ex, SPI_Msg(389))
            cSPI.MELRADEX_ErrRaise()
        Finally
            cSPI.MELRADEXExit(EnterExit)
        End Try
    End Sub

    ''' <summary>
    ''' FTP only. Probes once per instance whether a temporary subfolder under PathToFile can be
    ''' used for copies. It creates or reuses the subfolder, uploads a small file into it, and
    ''' renames that file up into PathToFile. UseTempFolder ends up True only if every step
    ''' succeeds, and whatever the probe created is removed afterwards.
    ''' </summary>
    Public Sub CheckTempPathUse(PathToFile As String)
        If m_Properties.IsSftp Then Return
        Dim EnterExit As Integer
        Try
            EnterExit = cSPI.MELRADEXEnter(ModuleName & ".CheckTempPathUse", MELRADEXLogLevel)
            s_LockTempFolder.WaitOne()

            If m_HaveCheckedFtpTemp = False Then
                ' Trailing separators are removed first, so each name appended below joins with
                ' exactly one "/".
                Dim NormalizedPath As String = NormalizePath(PathToFile.TrimEnd("\"c).TrimEnd("/"c), m_Properties.FtpPathIsAbsolute)
                Dim Foldercreated As Boolean = False
                Dim fileCreated As Boolean = False

                ' Cleared before the probe, so any failure leaves temp-folder use turned off.
                m_Properties.UseTempFolder = False
                Try
                    ' An existing temp folder counts as created here too, so the cleanup below
                    ' treats it the same as a new one.
                    If m_FtpClient.DirectoryExists(NormalizedPath & "/" & SureSyncTempFolder()) = False Then
                        m_FtpClient.CreateDirectory(NormalizedPath & "/" & SureSyncTempFolder())
                        Foldercreated = True
                    Else
                        Foldercreated = True
                    End If

                    If Foldercreated Then
                        ' Only the upload and the rename matter for the probe; the bytes are never
                        ' read back.
                        Dim tmp() As Byte = {1, 2, 3, 4, 5}
                        Using memStream As New MemoryStream(tmp)
                            m_FtpClient.PutFile(memStream, NormalizedPath & "/" & SureSyncTempFolder() & "/temp")   'upload a file with 5 bytes of data into the folder
                            fileCreated = True
                        End Using
                        ' The rename across folders is the step the temp-folder route depends on.
                        ' If the server refuses it, the exception lands in the Catch and
                        ' UseTempFolder stays False.
                        m_FtpClient.Rename(NormalizedPath & "/" & SureSyncTempFolder() & "/temp", NormalizedPath & "/temp")  'now move the file up to the path before the search
                        m_Properties.UseTempFolder = True
                    End If
                Catch ex As Exception
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Cannot use temporary directory for Ftp copies on {0}, exception={1}", m_Properties.HostName, MELRADEXException.MELRADEX_ExceptionMessage(ex)), True, True)
                Finally
                    'we now know the appropriate temp location, or that we never created a folder...so delete what we created
                    Try
                        ' After a successful rename the probe file sits directly in PathToFile;
                        ' otherwise it is still inside the temp folder.
                        If fileCreated Then
                            If m_Properties.UseTempFolder Then
                                m_FtpClient.DeleteFile(NormalizedPath & "/temp")
                            Else
                                m_FtpClient.DeleteFile(NormalizedPath & "/" & SureSyncTempFolder() & "/temp")
                            End If
                        End If

                        ' The temp folder is removed only when the probe failed. On success it
                        ' stays in place for later copies.
                        If Foldercreated AndAlso m_Properties.UseTempFolder = False Then m_FtpClient.RemoveDirectory(NormalizedPath & "/" & SureSyncTempFolder())     'delete the folder we created at the beginning of the search
                        fileCreated = False
                        Foldercreated = False
                    Catch ex As Exception
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Error deleting temporary files from {0} - {1}, may not have permission to delete files/directories!", m_Properties.HostName, MELRADEXException.MELRADEX_ExceptionMessage(ex)), True, True)
                    End Try
                    ' Marked as checked even when cleanup failed, so the probe never repeats on
                    ' this instance.
                    m_HaveCheckedFtpTemp = True
                End Try
            End If


        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EnterExit)
            ' Released in the outer Finally, so an exception anywhere in the probe does not leave
            ' the shared mutex held.
            s_LockTempFolder.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Records the file and the access wanted; no stream is opened until PrepareForCopy. For writes
    ''' on the temp-folder route, it reports the size and time of any file already at FilePath
    ''' through the ByRef arguments.
    ''' </summary>
    Public Sub OpenFile(FilePath As VelvaTec.MELRADEXPathInfo, _
                        DesiredAccess As ElvaVo.MELRADEXEnums.AccessFlags, _
                        Optional DestFilePath As VelvaTec.MELRADEXPathInfo = Nothing, _
                        Optional ByRef FileSize As Long = Nothing, _
                        Optional ByRef FileTime As Long = Nothing)
        Dim EnterExit As Integer
        Try
            EnterExit = cSPI.MELRADEXEnter(ModuleName & ".OpenFile", MELRADEXLogLevel)
            ' True whenever the GENERIC_WRITE bit is set, even when it is combined with other
            ' flags.
            Dim bWriteAccess As Boolean = (DesiredAccess And AccessFlags.GENERIC_WRITE)
            m_DestFilePath = DestFilePath
            Dim NormalizedPath As String = NormalizePath(FilePath.FullPath, m_Properties.FtpPathIsAbsolute)

            If bWriteAccess AndAlso m_Properties.UseTempFolder Then
                If Not m_Properties.IsSftp Then
                    Try
                        ' Lookup failures are not fatal on FTP. FileSize falls back to 0 and
                        ' FileTime keeps its incoming value.
                        If m_FtpClient.FileExists(NormalizedPath) Then
                            Try
                                FileSize = m_FtpClient.GetFileLength(NormalizedPath)
                                FileTime = m_FtpClient.GetFileDateTime(NormalizedPath).ToFileTime
                            Catch ex As Exception
                                FileSize = 0
                            End Try
                        End If
                    Catch ex As Exception
                        FileSize = 0
                    End Try
                Else
                    ' On SFTP an error from FileExists itself is not caught here and propagates. A
                    ' failure after the existence check sets FileTime to 0, while FileSize keeps
                    ' whatever was already assigned.
                    If m_SftpClient.FileExists(NormalizedPath) Then
                        Try
                            FileSize = m_SftpClient.GetFileLength(NormalizedPath)
                            FileTime = m_SftpClient.GetFileDateTime(NormalizedPath).ToFileTime
                        Catch ex As Exception
                            FileTime = 0
                        End Try
                    End If
                End If
            End If

            ' Stored for PrepareForCopy and CloseFile, which read these fields and so need
            ' OpenFile to run first.
            m_FilePath = FilePath
            m_FileAccess = DesiredAccess
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EnterExit)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the transfer stream for the file recorded by OpenFile, starting at ResumeOffset. The
    ''' stream is returned and also kept in m_FileStream for CloseFile. Up to three attempts are
    ''' made, and only an FtpException whose message contains "Timeout exceeded" is retried.
    ''' </summary>
    Public Function PrepareForCopy(ResumeOffset As Long) As Stream
        Dim EnterExit As Integer
        Dim ErrRetsult As Stream = Nothing

        For PrepATmp As Integer = 1 To 3
            Try
                EnterExit = cSPI.MELRADEXEnter(ModuleName & ".PrepareForCopy", MELRADEXLogLevel)

                Dim NormalizedPath As String = NormalizePath(m_FilePath.FullPath, m_Properties.FtpPathIsAbsolute)
                ' Only an exact GENERIC_WRITE value opens an upload stream; any other flag
                ' combination reads the file.
                If m_FileAccess = AccessFlags.GENERIC_WRITE Then
                    If m_Properties.IsSftp Then
                        ' An offset above 0 opens the existing remote file so the transfer can
                        ' continue, and offset 0 creates or truncates it. Setting Position then
                        ' moves to the offset, so resuming at 1048576 writes from that byte on.
                        m_FileStream = m_SftpClient.GetStream(NormalizedPath, If(ResumeOffset > 0, FileMode.Open, FileMode.Create), FileAccess.Write)
                        m_FileStream.Position = ResumeOffset
                    Else
                        ' The FTP resume offset is handed to the library as a seek from the start,
                        ' so Position is not set afterwards.
                        m_FileStream = m_FtpClient.GetUploadStream(NormalizedPath, SeekOrigin.Begin, ResumeOffset)
                    End If
                Else
                    If m_Properties.IsSftp Then
                        m_FileStream = m_SftpClient.GetDownloadStream(NormalizedPath)
                        m_FileStream.Position = ResumeOffset
                    Else
                        m_FileStream = m_FtpClient.GetDownloadStream(NormalizedPath, SeekOrigin.Begin, ResumeOffset)
                    End If
                End If
                ErrRetsult = m_FileStream
                Exit For
            Catch ex As FtpException
                SPI_AssertErrAttach(ex)
                ' Attempts 1 and 2 that hit the timeout message loop again. A third timeout, or
                ' any other FtpException message, is rethrown.
                If (PrepATmp = 3) OrElse (ex.Message.Contains("Timeout exceeded") = False) Then
                    Throw
                End If
            Catch ex As Exception
                SPI_AssertErrAttach(ex)
                Throw
            Finally
                cSPI.MELRADEXExit(EnterExit)
            End Try
        Next

        Return ErrRetsult
    End Function

    ''' <summary>
    ''' Ends a copy started by OpenFile and PrepareForCopy. On success it closes the stream,
    ''' replaces the destination with the written file by rename, and optionally sets the
    ''' modification time. On failure with DeleteOnClose it deletes the written file and ignores any
    ''' error. It does nothing if no stream was ever opened.
    ''' </summary>
    Friend Sub CloseFile(CloseSucces As Boolean, CopyStats As ZendaTec.CopyStats, JobState As JobStateItem, Optional DeleteOnClose As Boolean = False, Optional FileTimeToSet As Long = Nothing)
        Dim EnterExit As Integer
        Try
            EnterExit = cSPI.MELRADEXEnter(ModuleName & ".CloseFile", MELRADEXLogLevel)

            ' No stream means PrepareForCopy never succeeded, so nothing is finished, not even the
            ' DeleteOnClose step.
            If m_FileStream Is Nothing Then Exit Sub
            Try
                ' An FtpException while closing is logged and rethrown, so the rename below is
                ' never reached for that file.
                m_FileStream.Close()
            Catch ex As FtpException
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Error calling FileStream.Close = {0}", ex), True, True)
                Throw
            End Try

            If CloseSucces Then
                ' The old destination is deleted before the rename, so the rename never targets an
                ' existing name. The delete also counts in CopyStats.NumFiles.
                If FileExists(m_DestFilePath.FullPath, JobState) Then DeleteFile(m_DestFilePath.FullPath, CopyStats, JobState)
                If Not RenameFile(m_FilePath.FullPath, m_DestFilePath.FullPath, JobState) Then
                    Throw New Exception(SPI_Msg(5014))
                End If
                Try
                    ' A Long in an If is true when non-zero, so the default 0 leaves the server
                    ' time unchanged. The value is a UTC file time, converted with
                    ' FromFileTimeUtc.
                    If FileTimeToSet Then
                        If m_Properties.CanSetModTime Then
                            If m_Properties.IsSftp Then
                                m_SftpClient.SetFileDateTime(NormalizePath(m_DestFilePath.FullPath, m_Properties.FtpPathIsAbsolute), Date.FromFileTimeUtc(FileTimeToSet))
                            Else
                                m_FtpClient.SetFileDateTime(NormalizePath(m_DestFilePath.FullPath, m_Properties.FtpPathIsAbsolute), Date.FromFileTimeUtc(FileTimeToSet))
                            End If
                        End If
                    End If
                Catch ex As Exception      'for Sftp we can always set the file date time
                    ' The first failure on FTP clears CanSetModTime on the properties object, so
                    ' later closes that use the same object skip the attempt. For SFTP the flag is
                    ' left set.
                    If Not m_Properties.IsSftp Then m_Properties.CanSetModTime = False
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("SetFileDateTime does not appear to be supported. - {0}.", ex.Message), True, True)
                End Try
            ElseIf DeleteOnClose Then
                Try
                    ' DeleteFile also counts the deletion in CopyStats.NumFiles.
                    DeleteFile(m_FilePath.FullPath, CopyStats, JobState)
                Catch
                    'can't delete the source file, could be Access Denied.  So just ignore the error and go on
                End Try
            End If

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EnterExit)
        End Try
    End Sub

    ''' <summary>
    ''' Creates FolderPath together with any missing parents by calling MakeNestedDirs. An
    ''' FtpException with response code 521, or with a message containing "already exists", is
    ''' swallowed, so a folder that is already there is not an error.
    ''' </summary>
    Friend Sub CreateFolder(FolderPath As String, RootPathLength As Integer, CopyStats As ZendaTec.CopyStats, JobState As JobStateItem) 'just creates the folder
        Dim EnterExit As Integer
        Try
            EnterExit = cSPI.MELRADEXEnter(ModuleName & ".CreateFolder", MELRADEXLogLevel)
            If String.IsNullOrEmpty(FolderPath) Then
                Throw New ArgumentException(SPI_Msg(5015))
            End If
            Dim SourceServerName As String = String.Empty
            Dim DestServerName As String = String.Empty
            ' Empty server names mean that, if this call builds a new client, TargetBandWidth
            ' applies only the system and job limits.
            Connect(JobState, SourceServerName, DestServerName)

            Dim FolderCreated As Boolean
            Dim TempFolderCreated As Boolean
            MakeNestedDirs(FolderPath, RootPathLength, FolderCreated, TempFolderCreated, CopyStats, JobState)
        Catch ex As FtpException
            If ex.Response.Code <> 521 AndAlso ex.Message.ToLower.Contains("already exists") = False Then
                SPI_AssertErrAttach(ex)
                Throw
            End If

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EnterExit)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False instead of throwing on any error, after attaching the error, so a missing file
    ''' and a failed check look the same to the caller.
    ''' </summary>
    Friend Function FileExists(FilePath As String, JobState As JobStateItem) As Boolean
        Dim EnterExit As Integer
        Dim NormalizedPath As String = ""

        FileExists = False
        Try
            EnterExit = cSPI.MELRADEXEnter(ModuleName & ".FileExists", MELRADEXLogLevel)
            NormalizedPath = NormalizePath(FilePath, m_Properties.FtpPathIsAbsolute)
            Dim SourceServerName As String = String.Empty
            Dim DestServerName As String = String.Empty
            Connect(JobState, SourceServerName, DestServerName)

            If m_Properties.IsSftp = False Then
                FileExists = m_FtpClient.FileExists(NormalizedPath)
            Else
                FileExists = m_SftpClient.FileExists(NormalizedPath)
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
        Finally
            cSPI.MELRADEXExit(EnterExit)
        End Try
    End Function

    ''' <summary>
    ''' Errors are rethrown here, unlike in FileExists.
    ''' </summary>
    Friend Function FolderExists(FolderPath As String, JobState As JobStateItem) As Boolean
        Dim EnterExit As Integer

        FolderExists = False
        Try
            EnterExit = cSPI.MELRADEXEnter(ModuleName & ".FolderExists", MELRADEXLogLevel)

            Dim NormalizedPath As String = NormalizePath(FolderPath, m_Properties.FtpPathIsAbsolute)
            Dim SourceServerName As String = String.Empty
            Dim DestServerName As String = String.Empty
            Connect(JobState, SourceServerName, DestServerName)

            ' An empty normalized path counts as existing without a server call. In relative FTP
            ' mode "/" normalizes to "", which is the home folder.
            If String.IsNullOrEmpty(NormalizedPath) Then
                FolderExists = True
                Exit Function
            End If

            If m_Properties.IsSftp = False Then
                FolderExists = m_FtpClient.DirectoryExists(NormalizedPath)
            Else
                FolderExists = m_SftpClient.DirectoryExists(NormalizedPath)
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EnterExit)
        End Try
    End Function

    ''' <summary>
    ''' Counts one file in CopyStats only after the server delete succeeds.
    ''' </summary>
    Friend Sub DeleteFile(FilePath As String, CopyStats As ZendaTec.CopyStats, JobState As JobStateItem) 'just deletes a file
        Dim EnterExit As Integer
        Try
            EnterExit = cSPI.MELRADEXEnter(ModuleName & ".DeleteFile", MELRADEXLogLevel)
            Dim NormalizedPath As String = NormalizePath(FilePath, m_Properties.FtpPathIsAbsolute)
            Dim SourceServerName As String = String.Empty
            Dim DestServerName As String = String.Empty
            Connect(JobState, SourceServerName, DestServerName)

            If m_Properties.IsSftp = False Then
                m_FtpClient.DeleteFile(NormalizedPath)
            Else
                m_SftpClient.DeleteFile(NormalizedPath)
            End If

            CopyStats.NumFiles += 1
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EnterExit)
        End Try
    End Sub

    ''' <summary>
    ''' Removes a directory. With DeleteContents every entry is deleted first, recursively. Without
    ''' it only the temp-folder entry is removed, so the final remove fails if anything else
    ''' remains. One folder is counted on success.
    ''' </summary>
    Friend Function RemoveDirectory(DirectoryPath As String, DeleteContents As Boolean, CopyStats As ZendaTec.CopyStats, JobState As JobStateItem) As Boolean
        Dim EnterExit As Integer

        RemoveDirectory = False
        Try
            EnterExit = cSPI.MELRADEXEnter(ModuleName & ".RemoveDirectory", MELRADEXLogLevel)
            ' Same shared mutex as CheckTempPathUse. The nested RemoveDirectory calls made from
            ' DeleteFolderContents take it again on the same thread.
            s_LockTempFolder.WaitOne()

            Dim NormalizedPath As String = NormalizePath(DirectoryPath, m_Properties.FtpPathIsAbsolute)
            Dim SourceServerName As String = String.Empty
            Dim DestServerName As String = String.Empty
            Connect(JobState, SourceServerName, DestServerName)

            ' The raw DirectoryPath is passed on, because DeleteFolderContents normalizes the path
            ' itself.
            DeleteFolderContents(DirectoryPath, CopyStats, Not DeleteContents, JobState)

            If m_Properties.IsSftp = False Then
                m_FtpClient.RemoveDirectory(NormalizedPath)
            Else
                m_SftpClient.RemoveDirectory(NormalizedPath)
            End If
            CopyStats.NumFolders += 1
            RemoveDirectory = True
        Catch ex As Exception
            cSPI.MELRADEX_ErrAttach(0, , , , , , , ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EnterExit)
            s_LockTempFolder.ReleaseMutex()
        End Try
    End Function

    Friend Function RenameFile(ExistingFileName As String, NewFileName As String, JobState As JobStateItem) As Boolean
        Dim EnterExit As Integer

        RenameFile = False
        Try
            EnterExit = cSPI.MELRADEXEnter(ModuleName & ".RenameFile", MELRADEXLogLevel)
            Dim NormalizedExisting As String = NormalizePath(ExistingFileName, m_Properties.FtpPathIsAbsolute)
            Dim NormalizedNew As String = NormalizePath(NewFileName, m_Properties.FtpPathIsAbsolute)
            Dim SourceServerName As String = String.Empty
            Dim DestServerName As String = String.Empty
            Connect(JobState, SourceServerName, DestServerName)

            If m_Properties.IsSftp = False Then
                m_FtpClient.Rename(NormalizedExisting, NormalizedNew)
            Else
                m_SftpClient.Rename(NormalizedExisting, NormalizedNew)
            End If
            RenameFile = True
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EnterExit)
        End Try
    End Function

    ''' <summary>
    ''' Lists DirectoryPath and deletes its entries, or only the temp-folder entry when
    ''' OnlyTempFolder is set. It returns False without an error when the folder does not exist, and
    ''' an empty path lists "/". The working folder is restored after a successful pass.
    ''' </summary>
    Private Function DeleteFolderContents(DirectoryPath As String, CopyStats As ZendaTec.CopyStats, OnlyTempFolder As Boolean, JobState As JobStateItem) As Boolean
        Dim EnterExit As Integer
        Dim CurrentDirectory As String = ""
        DeleteFolderContents = False

        Try
            EnterExit = cSPI.MELRADEXEnter(ModuleName & ".DeleteFolderContents", MELRADEXLogLevel)
            Dim FtpPath As String = NormalizePath(DirectoryPath, m_Properties.FtpPathIsAbsolute)

            If m_Properties.IsSftp = False Then
                ' Saved so the folder change made for listing can be undone before returning.
                CurrentDirectory = m_FtpClient.GetCurrentDirectory()
                If Len(FtpPath) = 0 OrElse m_FtpClient.DirectoryExists(FtpPath) Then
                    If Len(FtpPath) = 0 Then
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Changing to folder: /", True, True)
                        m_FtpClient.ChangeDirectory("/")
                    Else
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Changing to folder: " & FtpPath, True, True)
                        m_FtpClient.ChangeDirectory(FtpPath)
                    End If
                    ' The listing is taken once, before the loop. The nested calls change folder
                    ' and re-run Connect, but iteration over this snapshot is unaffected.
                    Dim FileList As FtpItemCollection = m_FtpClient.GetList()
                    For Each FtpItemDetails As FtpItem In FileList
                        If OnlyTempFolder = False OrElse FtpItemDetails.Name = SureSyncTempFolder() Then
                            If FtpItemDetails.IsDirectory Then
                                ' Subfolders go through RemoveDirectory with DeleteContents True,
                                ' which removes the tree depth-first. Child paths are built from
                                ' the raw DirectoryPath, so each call normalizes the path exactly
                                ' once.
                                RemoveDirectory(DirectoryPath & "/" & FtpItemDetails.Name, True, CopyStats, JobState)
                            Else
                                DeleteFile(DirectoryPath & "/" & FtpItemDetails.Name, CopyStats, JobState)
                            End If
                        End If
                    Next

                    DeleteFolderContents = True

                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Changing to folder: " & CurrentDirectory, True, True)
                    ' Restored only when the pass succeeds. After an exception the folder stays
                    ' changed until the next Connect on FTP returns it to home.
                    m_FtpClient.ChangeDirectory(CurrentDirectory)
                End If
            Else
                CurrentDirectory = m_SftpClient.GetCurrentDirectory()
                If Len(FtpPath) = 0 OrElse m_SftpClient.DirectoryExists(FtpPath) Then
                    If Len(FtpPath) = 0 Then
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Changing to folder: /", True, True)
                        m_SftpClient.ChangeDirectory("/")
                    Else
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Changing to folder: " & FtpPath, True, True)
                        m_SftpClient.ChangeDirectory(FtpPath)
                    End If
                    Dim FileList As SftpItemCollection = m_SftpClient.GetList()
                    For Each FtpItemDetails As SftpItem In FileList
                        If OnlyTempFolder = False OrElse FtpItemDetails.Name = SureSyncTempFolder() Then
                            If FtpItemDetails.IsDirectory Then
                                RemoveDirectory(DirectoryPath & "/" & FtpItemDetails.Name, True, CopyStats, JobState)
                            Else
                                DeleteFile(DirectoryPath & "/" & FtpItemDetails.Name, CopyStats, JobState)
                            End If
                        End If
                    Next

                    DeleteFolderContents = True
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Changing to folder: " & CurrentDirectory, True, True)
                    m_SftpClient.ChangeDirectory(CurrentDirectory)
                End If
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EnterExit)
        End Try
    End Function

    ''' <summary>
    ''' Ensures every folder in FolderPath exists. It walks up from the full path to the nearest
    ''' existing ancestor, then creates each missing level downward and counts each creation in
    ''' NumFolders. It returns True when done or when the folder already exists, and False when the
    ''' walk reaches RootPathLength. FolderCreated and TempFolderCreated are not assigned here.
    ''' </summary>
    Friend Function MakeNestedDirs(FolderPath As String, RootPathLength As Integer, ByRef FolderCreated As Boolean, ByRef TempFolderCreated As Boolean, CopyStats As ZendaTec.CopyStats, JobState As JobStateItem) As Boolean
        Dim EnterExit As Integer
        Dim Directory As String = ""
        Dim URL As String = ""
        MakeNestedDirs = False

        Try
            EnterExit = cSPI.MELRADEXEnter(ModuleName & ".MakeNestedDirs", MELRADEXLogLevel)
            s_LockMakeDirs.WaitOne()
            Dim SourceServerName As String = String.Empty
            Dim DestServerName As String = String.Empty
            Connect(JobState, SourceServerName, DestServerName)
            ' The scheme and host are removed, and a leading "/" is ensured below, so the length
            ' arithmetic that follows counts from the same root.
            URL = StripFtpRoot(FolderPath)

            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("MakeNestedDirs called for path {0}", URL), True, True)

            URL = cSPI.MELRADEX_NoBackslashAtEnd(URL)
            If Not URL.StartsWith("/") Then URL = "/" & URL

            ' Fast path when there is nothing to create.
            If FolderExists(URL, JobState) Then
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Folder {0} already exists.", URL), True, True)
                Return True
            End If

            Directory = URL
            Do    'work our way up the structure until we find a folder that exists
                ' Each pass moves one level up. An empty result means no ancestor was found, and
                ' creation starts from the first segment.
                Directory = cSPI.MELRADEX_GetDirFromPath(Directory, False)
                If String.IsNullOrEmpty(Directory) Then Exit Do

                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Checking folder: {0}", Directory), True, True)

                If FolderExists(Directory, JobState) Then
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Folder '{0}' already exists.", Directory), True, True)
                    Exit Do
                End If

                ' The walk must not reach the root length the caller gave. An error is attached
                ' and the function returns False without creating anything.
                If Len(Directory) <= RootPathLength Then
                    cSPI.MELRADEX_ErrAttach(0, SPI_Msg(5016), , 3)
                    Exit Function
                End If
            Loop

            ' The part below the existing ancestor, without the separating "/". For URL "/a/b/c"
            ' with Directory "/a" the length is 6-2-1=3, so URLRoot is "b/c". If the walk ended
            ' empty, "/a/b" gives "a/b".
            Dim URLRoot As String = Right(URL, Len(URL) - Len(Directory) - 1)
            Directory = cSPI.MELRADEX_BackslashAtEnd(Directory, "/")
            While Len(URLRoot)
                Dim NextBreak As Integer
                ' Each pass takes one segment including its "/". "b/c" first adds "b/", then adds
                ' "c/" once no "/" remains, so each created path is one level deeper and ends with
                ' "/".
                NextBreak = InStr(URLRoot, "/")

                If NextBreak = 0 Then
                    Directory = Directory & URLRoot & "/"
                    URLRoot = ""
                Else
                    Directory = Directory & Left(URLRoot, NextBreak)
                    URLRoot = Mid(URLRoot, NextBreak + 1)
                End If

                cSPI.MELRADEX_ErrClear()
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Creating folder: {0}", Directory), True, True)
                Try
                    Dim Created As String = ""
                    If m_Properties.IsSftp = False Then
                        Created = m_FtpClient.CreateDirectory(NormalizePath(Directory, m_Properties.FtpPathIsAbsolute))
                    Else
                        Created = m_SftpClient.CreateDirectory(NormalizePath(Directory, m_Properties.FtpPathIsAbsolute))
                    End If
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Created folder {0}", Created), True, True)
                Catch ex As Exception
                    ' A failed create is tolerated if the folder exists anyway, and Continue While
                    ' then skips the NumFolders count for it. Otherwise the original error is
                    ' wrapped with the folder name.
                    Dim FolderExists As Boolean = False
                    Try
                        If m_Properties.IsSftp = False Then
                            FolderExists = m_FtpClient.DirectoryExists(NormalizePath(Directory, m_Properties.FtpPathIsAbsolute))
                        Else
                            FolderExists = m_SftpClient.DirectoryExists(NormalizePath(Directory, m_Properties.FtpPathIsAbsolute))
                        End If
                        If FolderExists = False Then
                            Throw New MELRADEXException(String.Format("Error creating folder {0}", Directory), ex)
                        Else
                            Continue While
                        End If

                    Catch exFolderExist As Exception
                        Throw New MELRADEXException(String.Format("Error creating folder {0}", Directory), ex)
                    End Try

                End Try
                CopyStats.NumFolders += 1
            End While

            MakeNestedDirs = True
        Catch ex As Exception
            cSPI.MELRADEX_ErrAttach(0, , , , , , , ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EnterExit)
            ' Released in the Finally, so a failed create or walk does not leave the other
            ' instances blocked.
            s_LockMakeDirs.ReleaseMutex()
        End Try
    End Function

    ''' <summary>
    ''' Lists the folder part of FindData.SearchPath and fills DataMembersQueue up to
    ''' BuffBytesAvailable. Entries that do not fit stay in the listing field for later FillFindData
    ''' calls. A missing folder returns with the queue untouched.
    ''' </summary>
    Friend Sub EnumerateFolder(FindData As ZendaTec.MELRADEXFindData, DataMembersQueue As Queue(Of ZendaTec.MELRADEXFindDataMember), ByRef BuffBytesAvailable As Integer, JobState As JobStateItem)
        Dim EnterExit As Integer
        Dim CurrentDirectory As String = String.Empty

        Try
            EnterExit = cSPI.MELRADEXEnter(ModuleName & ".EnumerateFolder", MELRADEXLogLevel)
            Dim SourceServerName As String = String.Empty
            Dim DestServerName As String = String.Empty
            Connect(JobState, SourceServerName, DestServerName)
            ' Trailing separators are removed before normalizing. The absolute-path flag and the
            ' protocol come from FindData's properties here, not from m_Properties.
            CurrentDirectory = NormalizePath(FindData.SearchPath.Directory.TrimEnd("\"c).TrimEnd("/"c), FindData.FtpProperties.FtpPathIsAbsolute)
            m_SearchString = FindData.SearchPath.FileNameAndExt

            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Enumerating folder={0}, Search={1}", CurrentDirectory, m_SearchString), True, True)

            If FindData.FtpProperties.IsSftp = False Then
                If Len(CurrentDirectory) > 0 Then
                    If m_FtpClient.DirectoryExists(CurrentDirectory) = False Then
                        Exit Sub
                    End If
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Changing to folder: " & CurrentDirectory, True, True)
                    ' The folder is changed before GetList because GetList without an argument
                    ' lists the current folder.
                    m_FtpClient.ChangeDirectory(CurrentDirectory)
                Else
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Changing to folder: /", True, True)
                    m_FtpClient.ChangeDirectory("/")
                End If

                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Current folder: " & m_FtpClient.GetCurrentDirectory(), True, True)

                ' FTP always lists the whole folder; the name pattern is applied client-side in
                ' FillFindData.
                m_FtpFileList = m_FtpClient.GetList()

                If m_FtpFileList.Count = 0 Then Exit Sub
                FillFindData(FindData, DataMembersQueue, BuffBytesAvailable)
            Else
                If Len(CurrentDirectory) > 0 Then
                    If m_SftpClient.DirectoryExists(CurrentDirectory) = False Then
                        Exit Sub
                    End If
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Changing to folder: " & CurrentDirectory, True, True)
                    m_SftpClient.ChangeDirectory(CurrentDirectory)
                Else
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Changing to folder: /", True, True)
                    m_SftpClient.ChangeDirectory("/")
                End If

                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Current folder: " & m_SftpClient.GetCurrentDirectory(), True, True)

                If Len(m_SearchString) = 0 Then
                    m_SftpFileList = m_SftpClient.GetList()
                Else
                    Try
                        ' SFTP first asks the server to filter. If that call fails, it takes a
                        ' full listing, which FillFindData still filters.
                        m_SftpFileList = m_SftpClient.GetList(m_SearchString)
                    Catch ex As Exception   'if this call fails just try to get the whole list
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Retrying GetList for full folder list.", True, True)
                        m_SftpFileList = m_SftpClient.GetList()
                    End Try
                End If

                If m_SftpFileList.Count = 0 Then Exit Sub
                FillFindData(FindData, DataMembersQueue, BuffBytesAvailable)
            End If

        Catch ex As Exception
            ' Any failure disconnects the client, so ReleaseFTPConnection finds it not Connected
            ' and disposes it instead of pooling it. Errors from Disconnect are ignored, and the
            ' caller sees ex2 with the original exception inside.
            Dim ex2 As New MELRADEXException(cSPI, MELRADEXBase.EventSeverity.Error, MELRADEXBase.EventCategory.NetIOConnect, String.Format("Ftp error returned enumerating folder {0}", CurrentDirectory), Nothing, ex.StackTrace, ex)
            Try
                If m_FtpClient IsNot Nothing Then
                    m_FtpClient.Disconnect()
                ElseIf m_SftpClient IsNot Nothing Then
                    m_SftpClient.Disconnect()
                End If
            Catch
            End Try
            Throw ex2
        Finally
            cSPI.MELRADEXExit(EnterExit)
        End Try
    End Sub

    ''' <summary>
    ''' Moves entries from the saved listing into DataMembersQueue while budget remains. Each entry
    ''' is removed from the front whether or not it matches, so names that fail the pattern are
    ''' dropped for good.
    ''' </summary>
    Public Sub FillFindData(FindData As ZendaTec.MELRADEXFindData, _
                            DataMembersQueue As Queue(Of ZendaTec.MELRADEXFindDataMember), _
                            ByRef BuffBytesAvailable As Integer)
        Dim EnterExit As Integer
        Dim StopTime As Date = Date.UtcNow.AddMinutes(2)
        Try
            EnterExit = cSPI.MELRADEXEnter(ModuleName & ".FillFindData", MELRADEXLogLevel)

            Dim FindDataMember As ZendaTec.MELRADEXFindDataMember = Nothing
            Do While BuffBytesAvailable > 0 OrElse Date.UtcNow > StopTime
                If FindData.FtpProperties.IsSftp Then
                    If m_SftpFileList Is Nothing OrElse m_SftpFileList.Count = 0 Then Exit Do
                    Dim SftpFileItem As SftpItem = m_SftpFileList(0)

                    m_SftpFileList.RemoveAt(0)

                    ' Matching uses the VB Like operator, so a pattern such as "*.txt" keeps
                    ' "a.txt" and skips "a.log".
                    If Len(m_SearchString) > 0 AndAlso Not (SftpFileItem.Name Like m_SearchString) Then Continue Do
                    FindDataMember = New ZendaTec.MELRADEXFindDataMember
                    With FindDataMember
                        .FileName = SftpFileItem.Name
                        If SftpFileItem.IsDirectory Then
                            ' Directory for folders, Normal for files, and 0 for anything else,
                            ' such as links.
                            .FileIOAttributes = FileAttributes.Directory
                        ElseIf SftpFileItem.IsFile Then
                            .FileIOAttributes = FileAttributes.Normal
                        Else
                            .FileIOAttributes = 0
                        End If

                        ' Modified serves as both creation and write time. The last access time is
                        ' used when the server supplied one, otherwise 0.
                        .ftCreationTime = SftpFileItem.Modified.ToFileTimeUtc
                        .ftLastAccessTime = 0
                        If SftpFileItem.LastAccessTime.HasValue Then .ftLastAccessTime = SftpFileItem.LastAccessTime.Value.ToFileTimeUtc
                        .ftLastWriteTime = SftpFileItem.Modified.ToFileTimeUtc
                        .FileSize = SftpFileItem.Length
                    End With
                Else
                    If m_FtpFileList Is Nothing OrElse m_FtpFileList.Count = 0 Then Exit Do

                    Dim FtpFileItem As FtpItem = m_FtpFileList(0)

                    m_FtpFileList.RemoveAt(0)

                    If Len(m_SearchString) > 0 AndAlso Not (FtpFileItem.Name Like m_SearchString) Then Continue Do
                    FindDataMember = New ZendaTec.MELRADEXFindDataMember
                    With FindDataMember
                        .FileName = FtpFileItem.Name
                        If FtpFileItem.IsDirectory Then
                            .FileIOAttributes = FileAttributes.Directory
                        ElseIf FtpFileItem.IsFile Then
                            .FileIOAttributes = FileAttributes.Normal
                        Else
                            .FileIOAttributes = 0
                        End If
                        ' FTP items carry one timestamp, which is used for all three times.
                        .ftCreationTime = FtpFileItem.Modified.ToFileTimeUtc
                        .ftLastAccessTime = FtpFileItem.Modified.ToFileTimeUtc
                        .ftLastWriteTime = FtpFileItem.Modified.ToFileTimeUtc
                        .FileSize = FtpFileItem.Length
                    End With
                End If

                DataMembersQueue.Enqueue(FindDataMember)
                ' The budget is charged 1.3 times the member's ClassSize, rounded by CInt, so 200
                ' costs 260. The check runs before the charge, so the last item can push the
                ' budget below zero.
                BuffBytesAvailable -= CInt(FindDataMember.ClassSize * 1.3)
            Loop
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EnterExit)
        End Try
    End Sub

#End Region

#Region " Private Functions"

    Private Function StripFtpRoot(Path As String) As String
        Dim upperPath As String = Path.ToUpperInvariant
        If upperPath.StartsWith("FTP://") Then
            StripFtpRoot = Path.Substring(6)
        ElseIf upperPath.StartsWith("SFTP://") OrElse upperPath.StartsWith("FTPS://") Then
            StripFtpRoot = Path.Substring(7)
        Else
            StripFtpRoot = Path
        End If
        ' A port the path names after the host goes with the host.
        Dim HostPort As String = m_Properties.HostName & ":" & m_Properties.PortNumber
        If StripFtpRoot.StartsWith(HostPort, StringComparison.OrdinalIgnoreCase) Then StripFtpRoot = m_Properties.HostName & StripFtpRoot.Substring(HostPort.Length)

        ' The host comparison ignores case, and a path that is only the host name becomes "/".
        If String.IsNullOrEmpty(m_Properties.HostName) = False AndAlso LCase(Left(StripFtpRoot, Len(m_Properties.HostName))) = LCase(m_Properties.HostName) Then
            If Len(StripFtpRoot) > Len(m_Properties.HostName) Then
                StripFtpRoot = Mid(StripFtpRoot, Len(m_Properties.HostName) + 1)
            Else
                StripFtpRoot = "/"
            End If
        End If

        StripFtpRoot = StripFtpRoot.Replace("\", "/")
    End Function

    ''' <summary>
    ''' Turns a caller path into a client path. In absolute mode only StripFtpRoot applies. Relative
    ''' SFTP paths get m_HomeDir prefixed without doubling "/", so home "/home/u/" and "/a" give
    ''' "/home/u/a". Relative FTP paths lose the leading "/", so "/a/b" becomes "a/b" and resolves
    ''' against the current folder, which Connect resets to home.
    ''' </summary>
    Private Function NormalizePath(FilePath As String, PathIsAbsolute As Boolean) As String
        NormalizePath = StripFtpRoot(FilePath)
        If PathIsAbsolute = False Then
            If m_Properties.IsSftp = True Then
                If m_HomeDir.EndsWith("/") AndAlso NormalizePath.StartsWith("/") Then
                    NormalizePath = m_HomeDir & NormalizePath.Substring(1)
                Else
                    NormalizePath = m_HomeDir & NormalizePath
                End If
            Else
                If NormalizePath.StartsWith("/") Then
                    NormalizePath = NormalizePath.Substring(1)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' The progress handler is always attached. The three log-only handlers are attached only when
    ''' logging is active at registration time.
    ''' </summary>
    Private Sub RegisterForSFtpEvents()
        With m_SftpClient
            AddHandler .TransferProgressChanged, AddressOf SFtpClient_TransferProgress
            If cSPI.cMELRADEXLog.LogIsActive Then
                AddHandler .CommandSent, AddressOf SFtpClient_CommandSent
                AddHandler .ResponseRead, AddressOf SFtpClient_ResponseRead
                AddHandler .StateChanged, AddressOf SFtpClient_StateChanged
            End If
        End With
    End Sub

    ''' <summary>
    ''' Removes the same handlers as RegisterForSFtpEvents. It checks the logging state at the
    ''' moment of removal.
    ''' </summary>
    Private Sub UnregistersFtpEvents(ByVal sFtpClient As Sftp)
        With sFtpClient
            RemoveHandler .TransferProgressChanged, AddressOf SFtpClient_TransferProgress
            If cSPI.cMELRADEXLog.LogIsActive Then
                RemoveHandler .CommandSent, AddressOf SFtpClient_CommandSent
                RemoveHandler .ResponseRead, AddressOf SFtpClient_ResponseRead
                RemoveHandler .StateChanged, AddressOf SFtpClient_StateChanged
            End If
        End With
    End Sub

    Private Sub SFtpClient_CommandSent(ByVal sender As Object, ByVal e As SftpCommandSentEventArgs)
        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Host: {0}, Command Sent: {1}", IIf(m_Properties Is Nothing, "Unknown", m_Properties.HostName), e.Command), True, True)
    End Sub

    Private Sub SFtpClient_ResponseRead(sender As Object, e As SftpResponseReadEventArgs)
        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Host: {0}, Response Read: {1}", IIf(m_Properties Is Nothing, "Unknown", m_Properties.HostName), e.Response), True, True)
    End Sub

    Private Sub SFtpClient_StateChanged(ByVal sender As Object, ByVal e As SftpStateChangedEventArgs)
        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Host: {0}, Sftp Connection state changed from {1} to {2}", IIf(m_Properties Is Nothing, "Unknown", m_Properties.HostName), e.OldState, e.NewState), True, True)
    End Sub

    Private Sub SFtpClient_TransferProgress(sender As Object, e As SftpTransferProgressChangedEventArgs)
        ' Stores the cumulative count for the transfer, not the bytes since the last event.
        m_BytesTransferred = e.BytesTransferred
        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Host: {0}, Transfer Progress: {1:n0} of {2:n0} Bytes Transferred, {3:n0} Bytes since last event", IIf(m_Properties Is Nothing, "Unknown", m_Properties.HostName), e.BytesTransferred, e.BytesTotal, e.BytesSinceLastEvent), True, True)
    End Sub

    Private Sub RegisterForFtpEvents()
        With m_FtpClient
            AddHandler .TransferProgressChanged, AddressOf FtpClient_TransferProgress
            If cSPI.cMELRADEXLog.LogIsActive Then
                AddHandler .CommandSent, AddressOf FtpClient_CommandSent
                AddHandler .ResponseRead, AddressOf FtpClient_ResponseRead
                AddHandler .StateChanged, AddressOf FtpClient_StateChanged
            End If
        End With
    End Sub

    Private Sub UnregisterFtpEvents(ftpClient As Ftp)
        With ftpClient
            RemoveHandler .TransferProgressChanged, AddressOf FtpClient_TransferProgress
            If cSPI.cMELRADEXLog.LogIsActive Then
                RemoveHandler .CommandSent, AddressOf FtpClient_CommandSent
                RemoveHandler .ResponseRead, AddressOf FtpClient_ResponseRead
                RemoveHandler .StateChanged, AddressOf FtpClient_StateChanged
            End If
        End With
    End Sub

    Private Sub FtpClient_CommandSent(sender As Object, e As FtpCommandSentEventArgs)
        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Host: {0}, Command Sent: {1}", IIf(m_Properties Is Nothing, "Unknown", m_Properties.HostName), e.Command), True, True)
        ' Keeps the last FTP command sent, which FtpClient_ResponseRead compares against.
        m_LastCommandSent = e.Command
    End Sub

    Private Sub FtpClient_ResponseRead(sender As Object, e As FtpResponseReadEventArgs)
        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Host: {0}, Response Read: {1}", IIf(m_Properties Is Nothing, "Unknown", m_Properties.HostName), e.Response), True, True)
        If m_LastCommandSent.ToLower = "feat" Then
        End If
    End Sub

    Private Sub FtpClient_StateChanged(sender As Object, e As FtpStateChangedEventArgs)
        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Host: {0}, FTP Connection state changed from {1} to {2}", IIf(m_Properties Is Nothing, "Unknown", m_Properties.HostName), e.OldState, e.NewState), True, True)
    End Sub

    ''' <summary>
    ''' Same as the SFTP progress handler: it keeps the cumulative count and logs totals when
    ''' logging is on.
    ''' </summary>
    Private Sub FtpClient_TransferProgress(sender As Object, e As FtpTransferProgressChangedEventArgs)
        m_BytesTransferred = e.BytesTransferred
        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Host: {0}, Transfer Progress: {1:n0} of {2:n0} Bytes Transferred, {3:n0} Bytes since last event", IIf(m_Properties Is Nothing, "Unknown", m_Properties.HostName), e.BytesTransferred, e.BytesTotal, e.BytesSinceLastEvent), True, True)
    End Sub

#End Region

#Region " File Catalyst Item Parse"
    ''' <summary>
    ''' Serializes the shared parser, since ItemParse is a static event and may fire from listings
    ''' on several connections at once.
    ''' </summary>
    Private Shared RebexParserLock As New Object()
    ''' <summary>
    ''' Set when GetFTPConnection first attaches FileCatalystItemParser.
    ''' </summary>
    Private Shared Property RebexParseHandlerActive As Boolean

    ''' <summary>
    ''' Fallback parser for listing lines the library could not parse. It fills e.Item only when no
    ''' named item was produced and the raw line is not empty.
    ''' </summary>
    Private Shared Sub FileCatalystItemParser(sender As Object, e As FtpItemParseEventArgs)
        Try
            SyncLock RebexParserLock
                If (e.Item IsNot Nothing AndAlso String.IsNullOrEmpty(e.Item.Name) = False) OrElse String.IsNullOrEmpty(e.RawLine) Then
                    Exit Sub
                End If

                ' a file catalyst response line looks like: -rw-rw-rw- 1 user group             114 Jul 16 08:53 1. Lifes a beach.mp3
                '     First char is d for directory, - for file or l for link
                '     Then three sets of rwx for read, write, execute permissions for user group all
                '     column 2 if for links, not relevant for files or directories
                '     The user and group names are a single "word", no spaces
                '     There are a variable number of spaces between the group name and the file size
                '     The file size alway seems to be 14 chars long on FileCatalyst servers
                '     One space between the size and date.
                '     The file date seems to always be 12 characters (year with d status messages, MMM DD HH:MM with m status messages).
                '         But there may not be a 12 character field, there be a space between the size and date for the longest representation
                '     The file name is a variable number of spaces from the end of the file date.

                Dim split As String() = e.RawLine.Split(vbTab)
                ' With fewer than four tab-separated fields, the line is left unparsed.
                If split.Length < 4 Then Exit Sub

                ' The trimmed last field is read as a size, a space, two space-separated date
                ' tokens, another space, and then the name. The name takes everything after that,
                ' so names containing spaces survive. A field without any space makes Substring
                ' throw; the error is attached and e.Item stays unset.
                Dim LastColumn As String = Trim(split.Last)
                Dim SpaceLocation As Integer = LastColumn.IndexOf(" "c)
                Dim FileLength As Long = 0
                ' TryParse leaves 0 for an unreadable size. An unreadable date likewise leaves the
                ' default DateTime, and the item is still created.
                Long.TryParse(LastColumn.Substring(0, SpaceLocation), FileLength)
                Dim lastSpaceLocation As Integer = LastColumn.IndexOf(" "c, SpaceLocation + 1)
                lastSpaceLocation = LastColumn.IndexOf(" "c, lastSpaceLocation + 1)
                Dim FileModTime As DateTime = Nothing
                Date.TryParse(LastColumn.Substring(SpaceLocation + 1, lastSpaceLocation - SpaceLocation), FileModTime)
                Dim fileName As String = LastColumn.Substring(lastSpaceLocation + 1)
                Dim itemtype As Rebex.Net.FtpItemType = Rebex.Net.FtpItemType.File
                ' A "d" at the start of the raw line marks a directory; everything else, including
                ' links, becomes File.
                If e.RawLine.StartsWith("d") = True Then itemtype = Rebex.Net.FtpItemType.Directory
                e.Item = New FtpItem(fileName, FileLength, itemtype, FileModTime, Nothing)
            End SyncLock
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Speed limit for a new FTP client. It starts from TargetTransferRate integer-divided by 8.
    ''' Each non-zero limit (system, source server, destination server, job peak) replaces the value
    ''' when the value is 0 or the limit is lower, which yields the smallest non-zero limit.
    ''' Example: 80000\8=10000, system 5000 gives 5000, destination 7000 is not lower, peak 0 is
    ''' skipped, result 5000.
    ''' </summary>
    Friend Shared Function TargetBandWidth(FTPProperties As MELRADEXFtpProperties, _
                                           JobState As JobStateItem, _
                                           SourceServerName As String, DestServerName As String) As Integer

        TargetBandWidth = FTPProperties.TargetTransferRate \ 8

        ' An Integer limit used in an If counts as set when it is non-zero.
        If g_cFileIOService.ServiceSet.SystemLimitBytesPerMS Then
            If TargetBandWidth = 0 OrElse g_cFileIOService.ServiceSet.SystemLimitBytesPerMS < TargetBandWidth Then
                TargetBandWidth = g_cFileIOService.ServiceSet.SystemLimitBytesPerMS
            End If
        End If

        'for now we will limit the max bandwith by the lowest value in the service set
        If Len(SourceServerName) > 0 Then
            ' The server is looked up by computer name. An unknown name or a zero limit leaves the
            ' value unchanged.
            Dim SourceServer As ComServiceItem = g_cFileIOService.ServiceSet.FindServiceByComputerName(SourceServerName)
            If SourceServer IsNot Nothing AndAlso SourceServer.LimitBytesPerMS Then
                If TargetBandWidth = 0 OrElse SourceServer.LimitBytesPerMS < TargetBandWidth Then
                    TargetBandWidth = SourceServer.LimitBytesPerMS
                End If
            End If
        End If

        If Len(DestServerName) > 0 Then
            Dim DestServer As ComServiceItem = g_cFileIOService.ServiceSet.FindServiceByComputerName(DestServerName)
            If DestServer IsNot Nothing AndAlso DestServer.LimitBytesPerMS Then
                If TargetBandWidth = 0 OrElse DestServer.LimitBytesPerMS < TargetBandWidth Then
                    TargetBandWidth = DestServer.LimitBytesPerMS
                End If
            End If
        End If

        ' The job's peak bandwidth is applied last, under the same smallest non-zero rule.
        If JobState.PeakBandwidth Then
            If TargetBandWidth = 0 OrElse JobState.PeakBandwidth < TargetBandWidth Then
                TargetBandWidth = JobState.PeakBandwidth
            End If
        End If
    End Function

#Region " IDisposable Support"
    ''' <summary>
    ''' Records the first Dispose, so later calls do nothing.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        Dim EnterExit As Integer
        If Not disposedValue Then
            If disposing Then
                Try
                    EnterExit = cSPI.MELRADEXEnter(ModuleName & ".Dispose", MELRADEXLogLevel)
                    If m_FtpClient IsNot Nothing Then
                        Try
                            m_FtpClient.Disconnect()
                        Catch
                        End Try
                        m_FtpClient.Dispose()
                        m_FtpClient = Nothing
                    ElseIf m_SftpClient IsNot Nothing Then
                        If m_SftpClient IsNot Nothing Then
                            Try
                                m_SftpClient.Disconnect()
                            Catch
                            End Try
                            m_SftpClient.Dispose()
                            m_SftpClient = Nothing
                        End If
                    End If
                    If m_SftpFileList IsNot Nothing Then
                        m_SftpFileList.Clear()
                        m_SftpFileList = Nothing
                    End If
                    If m_FtpFileList IsNot Nothing Then
                        m_FtpFileList.Clear()
                        m_FtpFileList = Nothing
                    End If

                    If m_FtpClient IsNot Nothing Then
                        m_FtpClient.Dispose()
                        m_FtpClient = Nothing
                    End If

                    ' Disposes a client the first block skipped, such as an SFTP client when an
                    ' FTP client also existed. That client is disposed without a Disconnect call.
                    If m_SftpClient IsNot Nothing Then
                        m_SftpClient.Dispose()
                        m_SftpClient = Nothing
                    End If

                    If m_FileStream IsNot Nothing Then
                        m_FileStream.Dispose()
                        m_FileStream = Nothing
                    End If

                    m_Properties = Nothing
                    m_TlsParameter = Nothing
                    m_FilePath = Nothing
                    m_DestFilePath = Nothing
                Catch ex As Exception
                    SPI_AssertErrAttach(ex)
                    Throw
                Finally
                    cSPI.MELRADEXExit(EnterExit)
                End Try
            End If

        End If
        ' Set even when disposing is False, so a later Dispose(True) does no cleanup.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Private Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
