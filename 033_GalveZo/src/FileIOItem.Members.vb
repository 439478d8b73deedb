' FileIOItem's registry, state fields and read-only views that its other files use but no file declared.

Partial Friend Class FileIOItem

    ''' <summary>Every live FileIOItem by its FileIOGuid; guarded by s_FileIOClassesLock.</summary>
    Private Shared s_FileIOClasses As New Dictionary(Of Guid, FileIOItem)
    Private Shared ReadOnly s_FileIOClassesLock As New Object

    Private ReadOnly m_ClassCreateTime As DateTime = DateTime.UtcNow
    Private m_Volume As String
    Private m_UseOverlapped As Boolean
    Private m_SparseFile As Boolean
    Private m_TotalFileSize As Long
    Private m_RDCSupported As Boolean = True
    Private m_DeltaPath As MELRADEXPathInfo
    Private m_EOF As Boolean
    ''' <summary>Whether reads and writes feed the hash (m_clsHash).</summary>
    Private CalculateCRC As Boolean

    Friend ReadOnly Property FileIOGuid As Guid = Guid.NewGuid
    Friend ReadOnly Property OriginFileTaskId As Guid
    ''' <summary>Log task id the item's lines are written under.</summary>
    Friend Property TraceLogId As String
    ''' <summary>Server of the path this item works on (for privilege resets).</summary>
    Friend Property PathServerName As String
    Friend Property LastMELRADEXException As MELRADEXException

    Friend ReadOnly Property LastError As WinAPIs.APIErrors
        Get
            Return m_LastError
        End Get
    End Property
    Friend ReadOnly Property FileHandle As SafeFileHandle
        Get
            Return m_FileHandle
        End Get
    End Property
    Friend ReadOnly Property FileStream As Stream
        Get
            Return m_FileStream
        End Get
    End Property
    Friend ReadOnly Property FilePath As String
        Get
            Return If(m_FilePathInfo Is Nothing, "", m_FilePathInfo.FullPath)
        End Get
    End Property
    Friend ReadOnly Property DeltaPath As MELRADEXPathInfo
        Get
            Return m_DeltaPath
        End Get
    End Property
    Friend ReadOnly Property IsDisposed As Boolean
        Get
            Return disposedValue
        End Get
    End Property
    Friend ReadOnly Property IsEFS As Boolean
        Get
            Return m_IsEFSFileFormat
        End Get
    End Property
    Friend ReadOnly Property IsFtp As Boolean
        Get
            Return m_IsFtp
        End Get
    End Property
    Friend ReadOnly Property CanWriteStreams As Boolean
        Get
            Return m_CanWriteStreams
        End Get
    End Property
    Friend ReadOnly Property UsingBackupRead As Boolean
        Get
            Return m_UseBackupRead
        End Get
    End Property
    Friend ReadOnly Property AllStreamsSum As Long
        Get
            Return m_AllStreamsBytesWritten
        End Get
    End Property
    Friend ReadOnly Property DataStreamSum As Long
        Get
            Return m_DataStreamBytesWritten
        End Get
    End Property
    Friend Property LastWriteBlockSeqNumber As Integer
        Get
            Return m_lastWriteBlockSequenceNumber
        End Get
        Set(value As Integer)
            m_lastWriteBlockSequenceNumber = value
        End Set
    End Property

    ''' <summary>Set by the read path when the file (or, in backup mode, the whole backup stream) is read to its end.</summary>
    Friend Property EOF As Boolean
        Get
            Return m_EOF
        End Get
        Set(value As Boolean)
            m_EOF = value
        End Set
    End Property

    ''' <summary>End of the current stream: of the backup stream being read, else of the file.</summary>
    Friend ReadOnly Property EndOfStream As Boolean
        Get
            If m_UseBackupRead Then Return m_BytesLeftInStream <= 0
            Return m_EOF
        End Get
    End Property

    Friend ReadOnly Property CurrentFilePosition As Long
        Get
            If m_FileStream IsNot Nothing AndAlso m_FileStream.CanSeek Then Return m_FileStream.Position
            Return m_TotalReadBytes
        End Get
    End Property
    Friend ReadOnly Property CurrentStreamPosition As Long
        Get
            Return CurrentFilePosition
        End Get
    End Property
    Friend ReadOnly Property CurrentFileSize As Long
        Get
            If m_FileStream IsNot Nothing AndAlso m_FileStream.CanSeek Then Return m_FileStream.Length
            Return m_TotalFileSize
        End Get
    End Property
    Friend ReadOnly Property CurrentStreamId As Integer
        Get
            Return m_StreamNumber
        End Get
    End Property
    Friend ReadOnly Property CurrentStreamName As String
        Get
            Return If(m_PrimaryStream, "::$DATA", "")
        End Get
    End Property
    ''' <summary>Header bytes at the front of the last buffer read (backup stream headers).</summary>
    Friend Property HeaderBytesInLastBuffer As Integer

    ''' <summary>The hash of the data written or read, once the last block went through it.</summary>
    Friend ReadOnly Property HashValue As Byte()
        Get
            If m_clsHash Is Nothing Then Return Nothing
            Try
                Return m_clsHash.Value.Bytes
            Catch ex As Security.Cryptography.CryptographicUnexpectedOperationException
                Return Nothing   ' the last block has not gone through it yet
            End Try
        End Get
    End Property
    Friend ReadOnly Property HashValueString As String
        Get
            Dim h = HashValue
            Return If(h Is Nothing, "", MELRADEXBase.DisplayHexFromBytes(h))
        End Get
    End Property

    ''' <summary>Takes this item's paths as FTP or SFTP paths of the server Properties names (as an FTP open does).</summary>
    Friend Sub ConnectFtp(Properties As MELRADEXFtpProperties)
        Dim idx As Integer
        Try
            idx = cSPI.MELRADEXEnter(ModuleName & ".ConnectFtp", MELRADEXBase.EnterExitTraceLevels.Normal)
            m_FtpClass = MELRADEXFtp.GetFTPConnection(Properties)
            m_IsFtp = True
            m_FtpClass.Connect(JobState, "", "")
        Finally
            cSPI.MELRADEXExit(idx)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the Azure error code and status to the MELRADEX exception; True when it did (the
    ''' caller then throws the enriched exception).
    ''' </summary>
    Private Shared Function AddAzureStorageExceptionData(ex As Azure.RequestFailedException, ByRef MELRADEXEx As MELRADEXException) As Boolean
        If ex Is Nothing OrElse MELRADEXEx Is Nothing Then Return False
        MELRADEXEx = New MELRADEXException(cSPI, ex, ex.Status, $"Azure storage error {ex.ErrorCode} (HTTP {ex.Status}): {ex.Message}")
        Return True
    End Function

    ''' <summary>Puts the target of a reparse point into the find data member.</summary>
    Private Sub GetReparseData(WinFindData As WinAPIs.WIN32_FIND_DATA, FindData As MELRADEXFindData, Member As MELRADEXFindDataMember)
        Dim Folder As String = FindData.SearchPath.InternalPath
        Folder = Folder.Substring(0, Math.Max(0, Folder.LastIndexOf("\"c)))
        Member.ReparsePath = GetReparsePath(Folder & "\" & WinFindData.cFileName)
    End Sub

    ''' <summary>Puts the file id (FRN) of a folder into the find data member.</summary>
    Private Sub GetFRNForDataMember(WinFindData As WinAPIs.WIN32_FIND_DATA, FindData As MELRADEXFindData, Member As MELRADEXFindDataMember)
        Dim idx As Integer
        Try
            idx = cSPI.MELRADEXEnter(ModuleName & ".GetFRNForDataMember", MELRADEXBase.EnterExitTraceLevels.Normal)
            Dim Folder As String = FindData.SearchPath.InternalPath
            Folder = Folder.Substring(0, Math.Max(0, Folder.LastIndexOf("\"c)))
            Using h As SafeFileHandle = WinAPIs.CreateFile(Folder & "\" & WinFindData.cFileName, 0, MELRADEXEnums.ShareFlags.ReadWrite, IntPtr.Zero,
                                                           MELRADEXEnums.CreationFlags.OpenExisting, MELRADEXEnums.AttributeFlags.BackupSemantics, IntPtr.Zero)
                If h.IsInvalid Then Exit Sub
                Dim Info As New WinAPIs.BY_HANDLE_FILE_INFORMATION
                If WinAPIs.GetFileInformationByHandle(h, Info) Then
                    Member.FileId = (CLng(Info.nFileIndexHigh) << 32) Or (CLng(Info.nFileIndexLow) And &HFFFFFFFFL)
                End If
            End Using
        Finally
            cSPI.MELRADEXExit(idx)
        End Try
    End Sub

    ''' <summary>
    ''' Win32 CreateFile, which FileIOItem opens its files with. Off Windows there is no kernel32:
    ''' the same open goes through .NET's FileStream, which throws where CreateFile would fail.
    ''' </summary>
    Private Shared Function CreateFile(FileName As String, DesiredAccess As Integer, ShareMode As Integer, SecurityAttributes As IntPtr,
                                       CreationDisposition As Integer, FlagsAndAttributes As Integer, TemplateFile As IntPtr) As SafeFileHandle
        If SPIBaseW.IsWindows Then Return WinAPIs.CreateFile(FileName, DesiredAccess, ShareMode, SecurityAttributes, CreationDisposition, FlagsAndAttributes, TemplateFile)
        Dim Access As FileAccess = If((DesiredAccess And WinAPIs.GENERIC_WRITE) = 0, FileAccess.Read, If((DesiredAccess And WinAPIs.GENERIC_READ) = 0, FileAccess.Write, FileAccess.ReadWrite))
        ' The Win32 dispositions 1 to 5 are FileMode's CreateNew, Create, Open, OpenOrCreate, Truncate.
        Dim Stream As New FileStream(FileName.Replace("\\?\", ""), CType(CreationDisposition, FileMode), Access, CType(ShareMode And 3, FileShare))
        GC.SuppressFinalize(Stream)   ' the handle goes on in the caller's own FileStream
        Return Stream.SafeFileHandle
    End Function

    ''' <summary>Win32 SetLastError; off Windows the next call sets its own error.</summary>
    Private Shared Sub SetLastError(ErrorCode As Integer)
        If SPIBaseW.IsWindows Then WinAPIs.SetLastError(ErrorCode)
    End Sub

    ''' <summary>Off Windows, the Win32 error that the last of these replacements failed with on this thread.</summary>
    <ThreadStatic> Private Shared t_LastError As Integer

    ''' <summary>Marshal.GetLastWin32Error; off Windows the error kept by the replacements here.</summary>
    Private Shared Function GetLastWin32Error() As Integer
        If SPIBaseW.IsWindows Then Return Marshal.GetLastWin32Error
        Return t_LastError
    End Function

    ''' <summary>
    ''' Win32 GetFileAttributesEx, which FileIOItem reads a file's or folder's attributes, times and
    ''' size with. Off Windows the same facts come from .NET's FileInfo or DirectoryInfo; a missing
    ''' path fails with Win32's error for it.
    ''' </summary>
    Private Shared Function GetFileAttributesEx(FileName As String, InfoLevel As WinAPIs.GET_FILEEX_INFO_LEVELS, ByRef Data As WinAPIs.WIN32_FILE_ATTRIBUTE_DATA) As Boolean
        If SPIBaseW.IsWindows Then Return WinAPIs.GetFileAttributesEx(FileName, InfoLevel, Data)
        Dim Info As FileSystemInfo = New FileInfo(FileName.Replace("\\?\", ""))
        If Not Info.Exists Then Info = New DirectoryInfo(Info.FullName)
        If Not Info.Exists Then
            t_LastError = If(Directory.Exists(Path.GetDirectoryName(Info.FullName)), WinAPIs.APIErrors.ERROR_FILE_NOT_FOUND, WinAPIs.APIErrors.ERROR_PATH_NOT_FOUND)
            Return False
        End If
        Data.dwFileAttributes = CType(Info.Attributes, WinAPIs.FileAttributes)
        Data.ftCreationTime = Info.CreationTimeUtc.ToFileTimeUtc
        Data.ftLastAccessTime = Info.LastAccessTimeUtc.ToFileTimeUtc
        Data.ftLastWriteTime = Info.LastWriteTimeUtc.ToFileTimeUtc
        If TypeOf Info Is FileInfo Then MELRADEXBase.MELRADEX_LongToIntegers(Data.nFileSizeHigh, Data.nFileSizeLow, CType(Info, FileInfo).Length)
        Return True
    End Function

    ''' <summary>Win32 GetFileAttributes: the attributes, or -1 when the path can't be read (its error as GetFileAttributesEx keeps it).</summary>
    Private Shared Shadows Function GetFileAttributes(FileName As String) As Integer
        If SPIBaseW.IsWindows Then Return WinAPIs.GetFileAttributes(FileName)
        Dim Data As New WinAPIs.WIN32_FILE_ATTRIBUTE_DATA
        If Not GetFileAttributesEx(FileName, WinAPIs.GET_FILEEX_INFO_LEVELS.GetFileExInfoStandard, Data) Then Return -1
        Return Data.dwFileAttributes
    End Function

    ''' <summary>
    ''' The delta of this open file, made on first use: a destination's seed is the file it
    ''' replaces (DeltaPath); a source makes its own signatures. Nothing when the seed can't be opened.
    ''' </summary>
    Friend Function GetDelta(ParentTask As FileTask, CopyStats As CopyStats) As MELRADEXDelta
        Dim idx As Integer
        Try
            idx = cSPI.MELRADEXEnter(ModuleName & ".GetDelta", MELRADEXBase.EnterExitTraceLevels.Normal)
            If m_MELRADEXDelta Is Nothing Then
                Dim Delta As New MELRADEXDelta(Me, TraceLogId, ParentTask.DataBlockSize)
                If (m_OpenDesiredAccess And MELRADEXEnums.AccessFlags.GenericWrite) <> 0 AndAlso Not Delta.Open(m_DeltaPath.InternalPath, CopyStats, m_HashProvider) Then
                    Delta.Dispose()
                    Return Nothing
                End If
                m_MELRADEXDelta = Delta
            End If
            Return m_MELRADEXDelta
        Finally
            cSPI.MELRADEXExit(idx)
        End Try
    End Function

    ''' <summary>Reads up to Count bytes from Offset into Buffer: the number read (fewer at the end of the file), -1 on error.</summary>
    Friend Function ReadAt(Offset As Long, Buffer As Byte(), Count As Integer) As Integer
        Dim idx As Integer
        Try
            idx = cSPI.MELRADEXEnter(ModuleName & ".ReadAt", MELRADEXBase.EnterExitTraceLevels.Normal)
            If Not SetFilePosition(Offset, SeekOrigin.Begin) Then Return -1
            Dim Done As Integer = 0, NumRead As Integer
            Do While Done < Count
                If Not ReadBlock(Buffer, Done, Count - Done, NumRead) Then Return -1
                If NumRead = 0 Then Exit Do
                Done += NumRead
            Loop
            Return Done
        Finally
            cSPI.MELRADEXExit(idx)
        End Try
    End Function

    ''' <summary>Holds the write back so this destination stays under its bandwidth limit.</summary>
    Private Sub ThrottleDestinationWrites(NumBytes As Integer, DestLimitBytesPerMS As Single, DestMachineUpper As String)
        If DestLimitBytesPerMS <= 0 OrElse NumBytes <= 0 Then Exit Sub
        Dim WantMs As Double = NumBytes / DestLimitBytesPerMS
        Dim Now As Double = SPIStdBaseWLib.SPIBaseW.HighResTimer()
        If m_NextWriteAllowed > Now Then Threading.Thread.Sleep(CInt(Math.Min(60000, m_NextWriteAllowed - Now)))
        m_NextWriteAllowed = Math.Max(Now, m_NextWriteAllowed) + WantMs
    End Sub
    Private m_NextWriteAllowed As Double

    ''' <summary>Tolerances VerifyFile is called with.</summary>
    Friend NotInheritable Class VerifyCheck
        ''' <summary>Seconds of modification time difference taken as unchanged.</summary>
        Friend Const CheckTime As Integer = 4
    End Class
End Class

''' <summary>Header of the reparse data DeviceIoControl(FSCTL_GET_REPARSE_POINT) returns (symbolic link / mount point layout).</summary>
<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
Friend Structure REPARSE_DATA_BUFFER
    Public ReparseTag As UInteger
    Public ReparseDataLength As UShort
    Public Reserved As UShort
    Public SubstituteNameOffset As UShort
    Public SubstituteNameLength As UShort
    Public PrintNameOffset As UShort
    Public PrintNameLength As UShort
    ''' <summary>Path buffer (after the 4-byte flags field for symbolic links).</summary>
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8184)>
    Public ReparseTarget As Char()
End Structure

''' <summary>Feeds a seed signature file to the RDC comparator.</summary>
Friend Class RDCFileReader
    Implements RdcApi.IRdcFileReader

    Private ReadOnly m_Signature As DeltaSignatureItem

    Public Sub New(Signature As DeltaSignatureItem)
        m_Signature = Signature
    End Sub

    Public Sub GetFileSize(ByRef fileSize As Long) Implements RdcApi.IRdcFileReader.GetFileSize
        fileSize = m_Signature.FileSize
    End Sub

    Public Sub Read(offsetFileStart As Long, bytesToRead As Integer, ByRef bytesActuallyRead As Integer, buffer As IntPtr, ByRef eof As Boolean) Implements RdcApi.IRdcFileReader.Read
        Dim Bytes(Math.Max(0, bytesToRead) - 1) As Byte
        m_Signature.FilePosition = offsetFileStart
        bytesActuallyRead = 0
        Do While bytesActuallyRead < bytesToRead
            Dim n As Integer = m_Signature.Read(Bytes, bytesActuallyRead, bytesToRead - bytesActuallyRead)
            If n <= 0 Then Exit Do
            bytesActuallyRead += n
        Loop
        If bytesActuallyRead > 0 Then Marshal.Copy(Bytes, 0, buffer, bytesActuallyRead)
        eof = offsetFileStart + bytesActuallyRead >= m_Signature.FileSize
    End Sub
End Class

''' <summary>Decides on the FTPS server certificate: accepted when valid, or always when told to ignore errors.</summary>
Friend Class RebexCertificateVerifier
    Implements Rebex.Net.ICertificateVerifier

    Private ReadOnly m_MELRADEX As MELRADEXBase
    Private ReadOnly m_IgnoreErrors As Boolean

    Public Sub New(clsMELRADEX As MELRADEXBase, IgnoreCertificateErrors As Boolean)
        m_MELRADEX = clsMELRADEX
        m_IgnoreErrors = IgnoreCertificateErrors
    End Sub

    Public Function Verify(commonName As String, certificate As Security.Cryptography.X509Certificates.X509Certificate, errors As Net.Security.SslPolicyErrors) As Boolean Implements Rebex.Net.ICertificateVerifier.Verify
        If errors = Net.Security.SslPolicyErrors.None OrElse m_IgnoreErrors Then Return True
        If m_MELRADEX.cMELRADEXLog.LogIsActive Then m_MELRADEX.cMELRADEXLog.InsertMsg($"Certificate of {commonName} refused: {errors}")
        Return False
    End Function
End Class

''' <summary>Proxy kinds of MELRADEXFtpProperties.ProxyType, numbered as the FTP client's proxy types.</summary>
Friend Enum MELRADEXFtpProxyType
    None = 0
    Socks4 = 1
    Socks4a = 2
    Socks5 = 3
    HttpConnect = 4
    FtpSite = 5
    FtpUser = 6
    FtpOpen = 7
End Enum

''' <summary>File utility flag bits the FTP write path tests, above those of MELRADEX_File_Utility_Flags.</summary>
<Flags> Friend Enum WriteFileUtilityFlags
    Flag_Reuse_Connection = &H8000
End Enum
