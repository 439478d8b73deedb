' The file I/O service's shared state and the small job, task and delta helper types that
' FileIOItem, CopyBlockTask and MELRADEXDelta use. Written from their callers in this part.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("GalveZo.Tests")>

Namespace Global.MELRADEXFileIOService

    Public Module FileIOGlobals
        ''' <summary>The one file I/O service of this process; set by its constructor.</summary>
        Friend g_cFileIOService As FileIOService
        Friend g_cVssFunctions As New VssFunctions

        ''' <summary>Name of the work folder kept under each root for partial copies.</summary>
        Public Function SureSyncTempFolder() As String
            Return "$SPITEMP$"
        End Function

        Friend Const MELRADEXLogLevel As MELRADEXBase.EnterExitTraceLevels = MELRADEXBase.EnterExitTraceLevels.Intermediate
        Friend Const BUFFER_SIZE4096 As Integer = 4096
        Friend Const FILE_FLAG_OVERLAPPED As Integer = &H40000000
        Friend Const FILE_ATTRIBUTE_COMPRESSED As Integer = &H800
        Friend Const FILE_ATTRIBUTE_DIRECTORY As Integer = &H10
        Friend Const ERROR_PATH_NOT_FOUND As Integer = 3
        Friend Const ERROR_NO_MORE_FILES As Integer = 18
        Friend Const ERROR_NETNAME_DELETED As Integer = 64
        Friend Const ERROR_ENVVAR_NOT_FOUND As Integer = 203
        Friend Const ERROR_REQUEST_ABORTED As Integer = 1235

        ' MELRADEXFileUtility requests and flags under the names FileIOItem.ExecuteFileUtility tests.
        Friend Const MELRADEXFileUtility_SetFilePos As MELRADEXFileUtility.MELRADEX_File_Utility_Req = MELRADEXFileUtility.MELRADEX_File_Utility_Req.ioReqPosition
        Friend Const MELRADEXFileUtility_CloseFile As MELRADEXFileUtility.MELRADEX_File_Utility_Req = MELRADEXFileUtility.MELRADEX_File_Utility_Req.ioReqClose
        Friend Const MELRADEXFileUtility_SetTime As MELRADEXFileUtility.MELRADEX_File_Utility_Req = MELRADEXFileUtility.MELRADEX_File_Utility_Req.ioReqSetDates
        Friend Const MELRADEXFileUtility_GetStats As MELRADEXFileUtility.MELRADEX_File_Utility_Req = MELRADEXFileUtility.MELRADEX_File_Utility_Req.ioReqGetStatstics
        Friend Const MELRADEXFileUtility_ReReadForCRC As MELRADEXFileUtility.MELRADEX_File_Utility_Req = MELRADEXFileUtility.MELRADEX_File_Utility_Req.ioReqReComputeCRC
        Friend Const MELRADEXFileUtility_Set_Create As MELRADEXFileUtility.MELRADEX_File_Utility_Flags = MELRADEXFileUtility.MELRADEX_File_Utility_Flags.ioCreationTime
        Friend Const MELRADEXFileUtility_Set_LastAcc As MELRADEXFileUtility.MELRADEX_File_Utility_Flags = MELRADEXFileUtility.MELRADEX_File_Utility_Flags.ioLastAccessTime
        Friend Const MELRADEXFileUtility_Set_LastWrt As MELRADEXFileUtility.MELRADEX_File_Utility_Flags = MELRADEXFileUtility.MELRADEX_File_Utility_Flags.ioLastWriteTime
        Friend Const MELRADEXFileUtility_CloseFileArchive As MELRADEXFileUtility.MELRADEX_File_Utility_Flags = MELRADEXFileUtility.MELRADEX_File_Utility_Flags.ioIsArchiveFile
        Friend Const MELRADEXFileUtility_CloseFileBackup As MELRADEXFileUtility.MELRADEX_File_Utility_Flags = MELRADEXFileUtility.MELRADEX_File_Utility_Flags.ioCloseSuccess
        Friend Const MELRADEXFileUtility_CloseFileArchiveTargetToFTPSrc As MELRADEXFileUtility.MELRADEX_File_Utility_Flags = CType(&H4000, MELRADEXFileUtility.MELRADEX_File_Utility_Flags)
    End Module

    ''' <summary>Control codes of DeviceIoControl the file I/O uses.</summary>
    Friend NotInheritable Class FileIOConst
        Friend Const FSCTL_SET_COMPRESSION As Integer = &H9C040
    End Class

    Friend NotInheritable Class APIConstants
        Friend Const FILE_FLAG_BACKUP_SEMANTICS As Integer = &H2000000
    End Class

    <Flags> Friend Enum FileOpenFlags As Integer
        FILE_FLAG_SEQUENTIAL_SCAN = &H8000000
        FILE_FLAG_BACKUP_SEMANTICS = &H2000000
    End Enum

    ''' <summary>Find request bits tested on MELRADEXFindData.Flags, above the bits 038 defines there.</summary>
    <Flags> Friend Enum FindDataRequestFlags As Integer
        M_FRFFindFirstFile = &H10
        M_FRFFindWithFRN = &H20
        M_FRFDetectDuplicates = &H40
    End Enum

    ''' <summary>Detail bits of the trace log that the FTP client tests.</summary>
    <Flags> Friend Enum LoggingDetailLevels As Integer
        BIGFILES = MELRADEXEnums.LogDetailLevels.LogDetail_IODetails
    End Enum

    ''' <summary>
    ''' Raw read of an EFS-encrypted file (Windows OpenEncryptedFileRaw). There is no EFS here:
    ''' OpenFile reports ERROR_NOT_SUPPORTED and the copy of that file fails with it.
    ''' </summary>
    Friend Class SPIEFSStream
        Inherits IO.MemoryStream
        Public ReadOnly Property EOF As Boolean
            Get
                Return Position >= Length
            End Get
        End Property
        Public Function OpenFile(PathInfo As VelvaTec.MELRADEXPathInfo, DesiredAccess As MELRADEXEnums.AccessFlags) As WinAPIs.APIErrors
            Return CType(50, WinAPIs.APIErrors)   ' ERROR_NOT_SUPPORTED
        End Function
    End Class

    ''' <summary>
    ''' Volume snapshots: Windows VSS is not to be had here, so no snapshot is taken and the
    ''' caller goes on with its normal open (the path its False return takes).
    ''' </summary>
    Friend Class VssFunctions
        Private ReadOnly m_InUse As New Dictionary(Of String, Date)(StringComparer.OrdinalIgnoreCase)

        Public Function DoVssSnapshot(DriveOrShare As String, ForceNew As Boolean, ByRef SnapshotPath As String, ByRef SnapshotDateTaken As Date) As Boolean
            SnapshotPath = String.Empty
            Return False
        End Function

        Public Sub SnapshotInUse(SnapshotPath As String)
            SyncLock m_InUse
                m_InUse(SnapshotPath) = Date.UtcNow
            End SyncLock
        End Sub
    End Class

End Namespace

''' <summary>State of one job on this agent, shared by the FileIOItems and copy tasks of the job.</summary>
Friend Class JobStateItem
    Public Sub New(JobId As Guid, JobDisplayId As String)
        Me.JobId = JobId
        Me.JobDisplayId = JobDisplayId
        LastJobReference = DateTime.UtcNow
    End Sub
    Public ReadOnly Property JobId As Guid
    Public ReadOnly Property JobDisplayId As String
    Public Property NumActiveFileIOClasses As Integer
    ''' <summary>Set to stop the job; read by the job's tasks.</summary>
    Public Property CancelException As MELRADEXException
    Public Property LastJobReference As DateTime
    ''' <summary>Bytes per ms the job may use at peak times; 0 is no limit.</summary>
    Public Property PeakBandwidth As Integer
End Class

''' <summary>Worker of the task thread pool; holds the privileges its I/O runs with.</summary>
Friend Class ThreadPoolItem
    ''' <summary>
    ''' Enables the backup/restore/security privileges again for I/O on the given server.
    ''' </summary>
    Public Function ResetPrivileges(ServerName As String) As Boolean
        Dim MELRADEXEnterId As Integer
        Dim Token As IntPtr = IntPtr.Zero
        Try
            MELRADEXEnterId = cSPI.MELRADEXEnter("ThreadPoolItem.ResetPrivileges")
            Const TOKEN_ADJUST_PRIVILEGES As Integer = &H20, TOKEN_QUERY As Integer = &H8, SE_PRIVILEGE_ENABLED As Integer = 2
            If Not WinAPIs.OpenProcessToken(Process.GetCurrentProcess.Handle, TOKEN_ADJUST_PRIVILEGES Or TOKEN_QUERY, Token) Then Return False
            For Each Name In {"SeBackupPrivilege", "SeRestorePrivilege", "SeSecurityPrivilege"}
                Dim tp As New WinAPIs.TOKEN_PRIVILEGES With {.PrivilegeCount = 1, .Attributes = SE_PRIVILEGE_ENABLED}
                If Not WinAPIs.LookupPrivilegeValue(Nothing, Name, tp.TheLuid) Then Return False
                If Not WinAPIs.AdjustTokenPrivileges(Token, False, tp, 0, IntPtr.Zero, IntPtr.Zero) Then Return False
            Next
            Return True
        Catch ex As Exception
            ' No Windows token API here (Mono on Linux): the privileges can't be reset.
            SPI_AssertErrAttach(ex)
            Return False
        Finally
            If Token <> IntPtr.Zero Then WinAPIs.CloseHandle(Token)
            cSPI.MELRADEXExit(MELRADEXEnterId)
        End Try
    End Function
End Class

''' <summary>One block handed to FileIOItem's stream write/hash path.</summary>
Friend Class StreamState
    Public Property Buffer As Byte()
    Public Property Offset As Integer
    Public Property BytesToProcess As Integer
    Public Property LastBlock As Boolean
End Class

''' <summary>The origin-side task of one file copy: its request, status and where its results go.</summary>
Friend Class FileTask
    ''' <summary>Blocks a writer may hold out of sequence before it asks for a resend.</summary>
    Friend Shared s_MaxOutOfSequence As Integer = 64

    Public Sub New(Request As FileTaskRequest, RequestComplete As CopyBlockTask.CopyBlockRequestComplete, Optional DataBlockSize As Integer = 0)
        CurrentFileTaskRequest = Request
        Me.RequestComplete = RequestComplete
        Me.DataBlockSize = DataBlockSize
        FileCopyStatus = New FileActionStatus
    End Sub

    Public ReadOnly Property TaskId As Guid = Guid.NewGuid
    Public Property CurrentFileTaskRequest As FileTaskRequest
    Public Property DataBlockSize As Integer
    Public Property FileCopyStatus As FileActionStatus
    Public Property ThreadPoolClass As ThreadPoolItem
    Public Property RequestComplete As CopyBlockTask.CopyBlockRequestComplete
    Public ReadOnly Property DestWriterPaused As Boolean
        Get
            Return m_Paused
        End Get
    End Property
    Private m_Paused As Boolean

    ''' <summary>Name of an archive member: the file name, its version and the member type.</summary>
    Public Shared Function ArchiveBuildName(FileName As String, VersionNum As Integer, ArchType As MELRADEXEnums.ArchInternalTypes) As String
        Return String.Format("{0}.{1:D5}.{2:D2}", FileName, VersionNum, CInt(ArchType))
    End Function

    ''' <summary>Pauses the destination writer, or resumes it by handing the request on.</summary>
    Public Sub PauseOrResumeDestWriter(Request As FileTaskRequest, Pause As Boolean)
        m_Paused = Pause
        If Not Pause AndAlso RequestComplete IsNot Nothing Then RequestComplete.Invoke(Request)
    End Sub

    ''' <summary>Sends one delta block back to the side that asked for it.</summary>
    Public Sub ReturnDeltaBlock(Block As FileBuffer, State As DeltaRequestState)
        Dim MELRADEXEnterId As Integer
        Try
            MELRADEXEnterId = cSPI.MELRADEXEnter("FileTask.ReturnDeltaBlock")
            Dim Reply As FileTaskRequest = CurrentFileTaskRequest.Clone(False, False, False)
            Reply.Buffer = Block
            Reply.FileBuffers = Nothing
            If State IsNot Nothing AndAlso State.DestFileTaskId <> Guid.Empty Then Reply.DestinationFileTaskId = State.DestFileTaskId
            If RequestComplete IsNot Nothing Then
                RequestComplete.Invoke(Reply)
            ElseIf g_cFileIOService IsNot Nothing Then
                g_cFileIOService.FileTaskRequestComplete(Reply)
            End If
        Finally
            cSPI.MELRADEXExit(MELRADEXEnterId)
        End Try
    End Sub
End Class

''' <summary>One need being answered by ReturnSignatures.</summary>
Friend Class NeedCopyState
    Public Property FileOffset As Long
    Public Property BytesRemaining As Long
    Public Property CompressClass As MELRADEXCompress
    Public Property CompressedBuffer As FileBuffer
End Class

''' <summary>A delta request being answered, with the sequence of the blocks returned.</summary>
Friend Class DeltaRequestState
    Public Property DeltaRequestNowProcessing As DeltaRequest
    Public Property CurrentNeed As NeedCopyState
    Public Property DestComServerName As String
    Public Property DestFileTaskId As Guid
    Public Property LastDeltaBlockSeq As Integer
End Class

''' <summary>
''' The signature file of one recursion level, kept in a temporary file: written sequentially,
''' read back whole or through a view of a range.
''' </summary>
Friend Class DeltaSignatureItem
    Implements IDisposable

    Private ReadOnly m_Path As String
    Private m_Stream As FileStream
    Private m_EOF As Boolean

    Public Sub New(RecursionLevel As Integer, ExpectedSize As Long, ParentTask As FileTask)
        Me.RecursionLevel = RecursionLevel
        m_Path = Path.Combine(Path.GetTempPath(), $"sig_{If(ParentTask Is Nothing, Guid.NewGuid, ParentTask.TaskId)}_{RecursionLevel}_{Guid.NewGuid:N}.tmp")
        m_Stream = New FileStream(m_Path, FileMode.Create, FileAccess.ReadWrite, FileShare.Read, 65536, FileOptions.DeleteOnClose)
    End Sub

    Public ReadOnly Property RecursionLevel As Integer
    Public ReadOnly Property FileSize As Long
        Get
            Return m_Stream.Length
        End Get
    End Property
    Public Property FilePosition As Long
        Get
            Return m_Stream.Position
        End Get
        Set(value As Long)
            m_Stream.Position = value
        End Set
    End Property

    Public Sub Write(Buffer As Byte(), Offset As Integer, Count As Integer, ByRef BytesWritten As Integer)
        m_Stream.Write(Buffer, Offset, Count)
        BytesWritten = Count
    End Sub

    Public Sub Write(Data As IntPtr, Count As Integer, ByRef BytesWritten As Integer)
        Dim Bytes(Count - 1) As Byte
        If Count > 0 Then Runtime.InteropServices.Marshal.Copy(Data, Bytes, 0, Count)
        Write(Bytes, 0, Count, BytesWritten)
    End Sub

    Public Function Read(Buffer As Byte(), Offset As Integer, Count As Integer) As Integer
        Return m_Stream.Read(Buffer, Offset, Count)
    End Function

    ''' <summary>The file is complete: later reads see its end.</summary>
    Public Sub MarkEOF()
        m_Stream.Flush()
        m_EOF = True
    End Sub

    ''' <summary>A read-only view of Length bytes from Offset (0 = to the end) of the mapped file.</summary>
    Public Function GetReadView(Offset As Long, Length As Long) As IO.MemoryMappedFiles.MemoryMappedViewStream
        m_Stream.Flush()
        If Length <= 0 OrElse Offset + Length > m_Stream.Length Then Length = Math.Max(0, m_Stream.Length - Offset)
        Using Map = IO.MemoryMappedFiles.MemoryMappedFile.CreateFromFile(m_Stream, Nothing, 0, IO.MemoryMappedFiles.MemoryMappedFileAccess.ReadWrite, Nothing, HandleInheritability.None, True)
            Return Map.CreateViewStream(Offset, Length, IO.MemoryMappedFiles.MemoryMappedFileAccess.Read)
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Stream IsNot Nothing Then
            m_Stream.Dispose()
            m_Stream = Nothing
        End If
    End Sub
End Class

Partial Friend Class FileIOItem
    ''' <summary>The form of Write that CopyBlockTask calls asynchronously for each destination.</summary>
    Friend Delegate Function AsyncWrite(Buffer() As Byte, NumBytesToWrite As Integer, ByRef NumBytesWritten As Integer, ByRef DataBytesWritten As Integer,
                                        BlockType As FileBuffer.sectDescFlags, SequenceNumber As Integer, HeaderBytesInBuffer As Integer, FlushStream As Boolean,
                                        DestLimitBytesPerMS As Single, DestMachineUpper As String) As Boolean
End Class
