#Region " Imports "
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.String
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports ZendaTec.MELRADEXEnums
Imports ElvaVo
Imports ElvaVo.MELRADEXAllEnums
Imports ZendaTec
Imports Microsoft.Win32.SafeHandles
Imports System.ServiceModel
Imports System.Reflection
Imports System.Threading.Timer
Imports System.Threading
Imports System.Threading.Monitor
Imports System.Threading.Thread
Imports System.Net.Mime.MediaTypeNames
Imports JalviLia.SPIThrottle
#End Region ' Imports

Partial Friend Class LockManager : Implements IDisposable

    ''' <summary>
    ''' Field order and sizes must follow the native EVENT_TRACE_PROPERTIES. LoggerThreadId is
    ''' pointer-sized, so the structure is larger in a 64-bit process than in a 32-bit one.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> Private Structure EVENT_TRACE_PROPERTIES

        Public Wnode As WNODE_HEADER

        ' data provided by caller
        Public BufferSize As Integer

        ' buffer size for logging (kbytes)
        Public MinimumBuffers As Integer

        ' minimum to preallocate
        Public MaximumBuffers As Integer

        ' maximum buffers allowed
        Public MaximumFileSize As Integer

        ' maximum logfile size (in MBytes)
        Public LogFileMode As EVENT_TRACE_LOGGER_MODES

        ' sequential, circular
        Public FlushTimer As Integer

        ' buffer flush timer, in seconds
        Public EnableFlags As Integer

        ' trace enable flags
        Public AgeLimit As Integer

        ' unused

        ' data returned to caller
        Public NumberOfBuffers As Integer

        ' no of buffers in use
        Public FreeBuffers As Integer

        ' no of buffers free
        Public EventsLost As Integer

        ' event records lost
        Public BuffersWritten As Integer

        ' no of buffers written to file
        Public LogBuffersLost As Integer

        ' no of logfile write failures
        Public RealTimeBuffersLost As Integer

        ' no of rt delivery failures
        Public LoggerThreadId As System.IntPtr

        ' thread id of the logger
        Public LogFileNameOffset As Integer

        ' offset to logfile name string
        Public LoggerNameOffset As Integer

        ' offset to logger name string
        Public Overrides Function ToString() As String

            Dim sb As New System.Text.StringBuilder(4096)
            sb.Append("EVENT_TRACE_PROPERTIES Wnode=")
            sb.Append(Wnode.ToString())
            sb.Append(System.Environment.NewLine)
            sb.AppendFormat("BufferSize={0:n0}", BufferSize)
            sb.AppendFormat(", MinimumBuffers={0:n0}", MinimumBuffers)
            sb.AppendFormat(", MaximumBuffers={0:n0}", MaximumBuffers)
            sb.AppendFormat(", MaximumFileSize={0:n0}", MaximumFileSize)
            sb.AppendFormat(", LogFileMode={0}", LogFileMode.ToString())
            sb.Append(System.Environment.NewLine)
            sb.AppendFormat("FlushTimer={0:n0}", FlushTimer)
            sb.AppendFormat(", EnableFlags=0x{0:x}", EnableFlags)
            sb.AppendFormat(", NumberOfBuffers={0:n0}", NumberOfBuffers)
            sb.AppendFormat(", FreeBuffers={0:n0}", FreeBuffers)
            sb.AppendFormat(", EventsLost={0:n0}", EventsLost)
            sb.Append(System.Environment.NewLine)
            sb.AppendFormat("BuffersWritten={0:n0}", BuffersWritten)
            sb.AppendFormat(", LogBuffersLost={0:n0}", LogBuffersLost)
            sb.AppendFormat(", RealTimeBuffersLost={0:n0}", RealTimeBuffersLost)
            sb.AppendFormat(", LoggerThreadId=0x{0:x}", CType(LoggerThreadId, System.IntPtr).ToInt64())
            sb.AppendFormat(", LogFileNameOffset={0:n0}", LogFileNameOffset)
            sb.AppendFormat(", LoggerNameOffset={0:n0}", LoggerNameOffset)
            Dim f As String
            f = sb.ToString()
            Return f
        End Function

    End Structure

    ''' <summary>
    '''   Message received from the kernel filter
    ''' </summary>
    Friend Structure MELRADEXFltMsg


#Region " System Definitions "

        ''' <summary>
        ''' Each value is a separate bit, so several can be combined in the one Flags field.
        ''' </summary>
        <Flags()>
        Public Enum MELRADEXFltMsg_Flags As Integer
            FLTMSG_FLAG_REPLY = 1                      'Message sent by user-mode back to the kernel filter
            FLTMSG_FLAG_MEMMAP = 2                     'Memory map a GB+ file
            FLTMSG_FLAG_DEL_ON_CLOSE = 4               'Delete-On-Close operation
            FLTMSG_FLAG_READONLY = 8                   'File open as ReadOnly
            FLTMSG_FLAG_FILE_SHARE_WRITE = 16
            FLTMSG_FLAG_FILE_SHARE_READ = 32
        End Enum

        ''' <summary>
        ''' None is 0, so a newly created structure carries no reply.
        ''' </summary>
        Public Enum LockRequestReplies As Integer

            None = 0
            AllowOpen = 1
            AllowLock = 2                               'share mode matches and no other opens
            DenyOpen = 3                                'share mode does not match existing open with locks. Used to prevent simultaneous opens with different sharemodes.
        End Enum

        ''' <summary>
        ''' The first four values are the Windows IRP major function codes. BufferTooSmall uses
        ''' 0xFF, which lies outside that range.
        ''' </summary>
        Public Enum LockEventTypes As Integer
            IRP_MJ_CREATE = 0
            IRP_MJ_CLOSE = &H2
            IRP_MJ_SET_INFORMATION = &H6
            IRP_MJ_CLEANUP = &H12
            BufferTooSmall = &HFF
        End Enum


#End Region ' System Definitions

#Region " Public Instance Variables"

        ''' <summary>
        ''' Fields go out in declaration order and must match the message the filter writes. A
        ''' change in the size or order of one field makes every later field read from the wrong
        ''' bytes.
        ''' </summary>
        Public FileID As Long
        Public FileObject64 As Long
        Public JobKey As Guid
        Public dw64Unused2 As Long
        Public EvtSeqNbr As Long                   'Unique sequence number captured in the filter
        Public RelationId As Integer
        Public RootIndex As Integer
        Public IOCmd As LockEventTypes             'The file system command being requested
        Public FltMsgLen As Integer
        Public Flags As MELRADEXFltMsg_Flags
        Public PathLength As Integer               'Bytes
        Public PathOffset As Integer               'Offset from start of the buffer
        Public SIDLength As Integer                'Bytes
        Public SIDOffset As Integer                'Offset from start of the buffer
        Public ReplyWaitIdx As Integer

#End Region ' Public Instance Variables


        ''' <summary>
        ''' Return a description of the values in the structure as a string
        ''' </summary>
        ''' <remarks></remarks>
        ''' <returns></returns>
        Public Overrides Function ToString() As String

            Dim sb As New StringBuilder(2048)
            sb.AppendFormat("MELRADEXFltMsg FileID=0x{0:x}, FileObject64=0x{1:x}, JobKey={2}", FileID, FileObject64, JobKey.ToString())
            sb.Append(System.Environment.NewLine)
            sb.AppendFormat("EvtSeqNbr={0:n0}, RelationId={1}, RootIndex={2}, IOCmd={3}, FltMsgLen={4:n0}", _
                            EvtSeqNbr, RelationId, RootIndex, IOCmd.ToString(), FltMsgLen)
            sb.Append(System.Environment.NewLine)
            sb.AppendFormat("Flags={0}, PathLength={1:n0}, PathOffset={2:n0}, SIDLength={3:n0}, SIDOffset={4:n0}, ReplyWaitIdx={5:n0}", _
                            Flags.ToString(), PathLength, PathOffset, SIDLength, SIDOffset, ReplyWaitIdx)
            Return sb.ToString()
        End Function

    End Structure
    ''' <summary>
    '''   So we can cast a Long to the IntPtr handle that a SafeWaitHandle wraps and vise versa
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)>
    Friend Structure IntPtr64
        <FieldOffset(0)>
        Public Pointer As IntPtr
        <FieldOffset(0)>
        Public Long64 As Long                      'It's important that the offset for this stays 0
    End Structure
    ''' <summary>
    ''' Declaration order gives the native FILTER_MESSAGE_HEADER layout: 4 bytes of ReplyLength,
    ''' then 4 bytes of padding to align MessageId, for 16 bytes in all.
    ''' </summary>
    Friend Structure FILTER_MESSAGE_HEADER
        Public ReplyLength As Integer
        Public MessageId As Long
    End Structure
    Friend Structure UMAppID
        Public ProcessID As Integer
        Public UMBufLen As Integer
    End Structure
#Region " FltMgr/Kernel Flag Definitions "

    ''' <summary>
    ''' Field order, sizes and packing must match the filter's command layout. bMonSubtree marshals
    ''' as a 4-byte Win32 BOOL by default, so changing its type or adding MarshalAs moves every
    ''' offset after it.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=8, CharSet:=Runtime.InteropServices.CharSet.Unicode)>
    Friend Structure SPIMFCmd
        Public FLink As Long
        Public BLink As Long
        Public EvtSeqNbr As Long                   'Unique sequence number captured in the filter
        Public JobKey As System.Guid
        Public Length As Integer                   'Length of the structure as the filter sees it
        Public Cmd As CmdCodes                    'Commands that are written to the message filter subsystem
        Public RelationId As Integer               'Specifies the relation id of the job
        Public RootIndex As Integer                'Index of the root path of the user-mode root

        Public AgentProcessID As Integer           'Agent's process ID. Note that some systems re-use 
        'process IDs as soon as the original process
        'with the same ID disappears.
        Public SessionThreadID As Integer          'Agent's CLR ManagedThreadID
        Public MonRuleIdx As Integer               'Index of Monitoring rule within job's list of filemasks
        Public RetVal As Integer                   'HRESULT code from calling program
        Public MonFilter As Integer                'Specifies whether files, folders, last access, or subtree should be monitored 
        Public IOResult As MELRADEXFltMsg.LockRequestReplies
        Public ReplyWaitIdx As Integer
        Public bMonSubtree As Boolean
        Public bUnused1 As Integer


        Public Flags As Integer

        ''' <summary>
        ''' Only ADDRULE has an explicit value and the rest count up from it, so DELRULE is 2 and
        ''' REPLY is 13. Inserting or reordering a member shifts every later code away from what the
        ''' filter expects.
        ''' </summary>
        Public Enum CmdCodes As Integer
            ADDRULE = 1
            DELRULE
            STARTIOTRACE
            STARTTRACE
            STOPTRACE
            STOPIOTRACE
            DUMPTRACE
            QUERYRULES
            GETVERSION
            ADDSHARE
            DELSHARE
            QUERYSHARES
            REPLY
        End Enum

        <Flags()>
        Public Enum SPIMFCmd_Flags As Integer
            None = 0
            ReturnAllOpens = 1
        End Enum

        Public Overrides Function ToString() As String
            Return String.Format("SPIMFCmd Cmd={0}, JobKey={1}, AgentProcessID={2}, bMonSubtree={3}" + System.Environment.NewLine + _
                                 "RelationId={4}, RootIndex={5}, MonRuleIdx={6}, Length={7}, MonFilter={8}, RetVal={9}, SessionThreadID={10}", _
                                 Cmd.ToString(), JobKey.ToString(), AgentProcessID, bMonSubtree, RelationId, RootIndex, MonRuleIdx, Length, MonFilter.ToString(), RetVal, SessionThreadID) + System.Environment.NewLine + _
                    String.Format("EvtSeqNbr={0:n0}, ReplyWaitIdx={1:n0}, IOResult={2}, Flags={3}", EvtSeqNbr, ReplyWaitIdx, IOResult.ToString(), Flags.ToString())
        End Function

    End Structure
    ''' <summary>
    ''' Values for SetThreadPriority(HANDLE hThread, int nPriority);
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum SetThreadPriorities As Integer
        THREAD_MODE_BACKGROUND_BEGIN = &H10000
        THREAD_MODE_BACKGROUND_END = &H20000
        THREAD_PRIORITY_IDLE = -15
        THREAD_PRIORITY_LOWEST = -2
        THREAD_PRIORITY_BELOW_NORMAL = -1
        THREAD_PRIORITY_NORMAL = 0
        THREAD_PRIORITY_ABOVE_NORMAL = 1
        THREAD_PRIORITY_HIGHEST = 2
        THREAD_PRIORITY_TIME_CRITICAL = 15
    End Enum

    <Flags()>
    Private Enum EVENT_TRACE_LOGGER_MODES As Integer
        EVENT_TRACE_FILE_MODE_NONE = &H0
        EVENT_TRACE_FILE_MODE_SEQUENTIAL = &H1
        EVENT_TRACE_FILE_MODE_CIRCULAR = &H2
        EVENT_TRACE_FILE_MODE_APPEND = &H4
        EVENT_TRACE_FILE_MODE_PREALLOCATE = &H20
        EVENT_TRACE_REAL_TIME_MODE = &H100
        EVENT_TRACE_DELAY_OPEN_FILE_MODE = &H200
        EVENT_TRACE_BUFFERING_MODE = &H400
        EVENT_TRACE_PRIVATE_LOGGER_MODE = &H800
        EVENT_TRACE_ADD_HEADER_MODE = &H1000
        EVENT_TRACE_USE_GLOBAL_SEQUENCE = &H4000
        EVENT_TRACE_USE_LOCAL_SEQUENCE = &H8000

        EVENT_TRACE_RELOG_MODE = &H10000

        EVENT_TRACE_USE_PAGED_MEMORY = &H1000000

        EVENT_TRACE_NO_PER_PROCESSOR_BUFFERING = &H10000000
    End Enum

    Private Enum EVENT_TRACE_CONTROL_CODES As Integer
        EVENT_TRACE_CONTROL_QUERY = 0
        EVENT_TRACE_CONTROL_STOP = 1
        EVENT_TRACE_CONTROL_UPDATE = 2
        EVENT_TRACE_CONTROL_FLUSH = 3
    End Enum
#End Region ' FltMGr Flag Definitions

    ''' <summary>
    ''' The task id is assigned inside the lambda, so it takes effect when the queued task runs, not
    ''' when it is queued. The call inside goes to the parameterless overload, not back to this
    ''' method.
    ''' </summary>
    Private Sub RestartServicesAsync(sTaskId As String)
        gTaskMgr.QueueTask(sTaskId,
                           Sub()
                               cSPI.LogTaskId = sTaskId
                               RestartServicesAsync()
                           End Sub)
    End Sub


End Class

''' <summary>
''' One monitored root of a job. While it lives it holds an open directory handle on the root, and
''' Dispose releases that handle and removes the root from its volume's list.
''' </summary>
Friend Class RootPath : Implements IDisposable

    Private ModuleName As String                        'Name of this module

    Private m_Job As Job
    Private m_Request As ZendaTec.RequestMonitor
    Private _RootIsIdle As Boolean
    Private _JobId As Guid
    Private _RootPathUpper As String
    Private _RootVolume As Volume
    Private _JobVolJournalIO As JournalIO
    Private _JrnlStopUSN As Long
    Private _JournalEndWasPassed As Boolean
    Private _LastUSNReported As Long
    Private _LockRuleIndex As Integer
    Private _FolderLockHandle As SafeFileHandle

#Region " Constructors"

    Public Sub New(Request As ZendaTec.RequestMonitor, Job As Job)

        ModuleName = "RootPath"
        ' -1 means no lock rule index has been assigned yet.
        LockRuleIndex = -1
        Dim MELRADEXEnterID As Integer
        Try
            m_Job = Job
            m_Request = Request
            ' The trailing backslash must be in place before the uppercase copy below is taken,
            ' since FullRootPath strips the last character on the assumption that it is a
            ' backslash. This appends to the request's own RootPath.
            If Not m_Request.RootPath.EndsWith("\") Then
                m_Request.RootPath += "\"
            End If
            ModuleName += "[" & m_Request.RootKey & "]"
            ' Entered only after ModuleName carries the root key, so the trace name identifies the
            ' root.
            MELRADEXEnterID = cSPI.MELRADEXEnter(ModuleName & ".New", LandaRia.MELRADEXBase.EnterExitTraceLevels.Moderate)
            ' Drops the first two characters, the drive letter and colon, and keeps the trailing
            ' backslash added above. For example "c:\Data\" becomes "\DATA\". A root path shorter
            ' than two characters throws here.
            _RootPathUpper = m_Request.RootPath.ToUpperInvariant().Substring(2)

            ' Masks are uppercased with the invariant culture, the same way as the root path, so
            ' both are held in one case form.
            For Each Rule As ZendaTec.MonitorRule In m_Request.Rules
                Dim subFolder As ZendaTec.MonitorRule.TSubfolder
                For Each subFolder In Rule.Subfolders
                    subFolder.SubfolderMask = subFolder.SubfolderMask.ToUpperInvariant()
                Next
                Dim FileExp As ZendaTec.MonitorRule.TFileMask
                For Each FileExp In Rule.FileMasks
                    FileExp.Mask = FileExp.Mask.ToUpperInvariant()
                Next
            Next

            'Create the root folder handle which prevents the folder from being renamed or deleted.
            'This check is only really needed for the root folder itself, not subfolders.  If the 
            'job lock for the root folder is removed, the RenameFolder and 
            'DeleteFolder commands break because any subfolder of this root folder will have a file 
            'handle open
            FolderLockHandle = WinAPIs.CreateFile(Request.RootPath, WinAPIDefines.GENERIC_READ, _
                                                  MELRADEXEnums.ShareFlags.ShareReadWrite, IntPtr.Zero, _
                                                  MELRADEXEnums.CreationFlags.OpenExisting, &H2000010, IntPtr.Zero) 'FILE_FLAG_BACKUP_SEMANTICS Or FILE_ATTRIBUTE_DIRECTORY
            ' The handle is opened with read and write sharing but without delete sharing, which
            ' is what blocks renames and deletes of the root while it is held. A failed open does
            ' not throw, so the root is built without its lock. The Win32 error is only captured,
            ' negated (5 becomes -5), when logging is active.
            If FolderLockHandle.IsInvalid AndAlso cSPI.cMELRADEXLog.LogIsActive Then
                Dim W32Err As Integer = System.Runtime.InteropServices.Marshal.GetLastWin32Error()
                Dim Cause As String = "Root Folder lock failed. "
                Dim MELRADEXExcept As New LandaRia.MELRADEXException(cSPI, Cause, -W32Err)
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(MELRADEXEnterID)
        End Try
    End Sub


#End Region ' Constructors 

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                'dispose managed state (managed objects).
                Dim MELRADEXEnterID As Integer
                Try
                    MELRADEXEnterID = cSPI.MELRADEXEnter(ModuleName & ".Dispose", LandaRia.MELRADEXBase.EnterExitTraceLevels.Moderate)

                    ' Removal has to happen while RootVolume is still set, since it is cleared
                    ' further down. The collection is locked on itself while this root is taken
                    ' out.
                    If Not RootVolume Is Nothing Then
                        'remove SELF from any volume collections first
                        SyncLock RootVolume.RootsOnVolume
                            RootVolume.RootsOnVolume.Remove(Me)
                        End SyncLock
                    End If

                    ' An invalid handle is left as it is. Disposing a valid one releases the
                    ' folder so it can be renamed or deleted again.
                    If Not FolderLockHandle Is Nothing Then
                        If Not FolderLockHandle.IsInvalid Then
                            FolderLockHandle.Dispose()
                            FolderLockHandle = Nothing
                        End If
                    End If

                    RootVolume = Nothing

                Catch ex As Exception
                    SPI_AssertErrAttach(ex, "", "")
                    Throw
                Finally
                    cSPI.MELRADEXExit(MELRADEXEnterID)
                End Try
            End If
        End If
        ' A throw in the cleanup above skips this line, so a failed Dispose leaves the object
        ' undisposed and a later call tries the cleanup again.
        Me.disposedValue = True
    End Sub
#Region "IDisposable Support"
    'Do not change this code.  put cleanup code in Dispose(disposing as Boolean) above.
    Private disposedValue As Boolean ' To detect redundant calls

    'This code added by Visual Basic to correctly implement the disposable pattern.  
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region " Properties "

    Public Property RootIsIdle() As Boolean
        Get
            Return _RootIsIdle
        End Get
        Set(Value As Boolean)
            _RootIsIdle = Value
        End Set
    End Property

    Public Property JobId As Guid
        Get
            Return _JobId
        End Get
        Set(value As Guid)
            _JobId = value
        End Set
    End Property

    ''' <summary>
    ''' Get the monitor request of the root that we are locking
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public ReadOnly Property Request() As ZendaTec.RequestMonitor
        Get
            Return m_Request
        End Get
    End Property


    Public ReadOnly Property RootPathUpper As String
        Get
            RootPathUpper = _RootPathUpper
        End Get
    End Property

    Public ReadOnly Property FullRootPath() As String
        Get
            ' Rebuilds the path from the volume's drive letter and drops the trailing backslash,
            ' so "\DATA\" on drive D gives "D:\DATA". This throws once RootVolume is Nothing,
            ' which Dispose sets.
            Return RootVolume.DriveLetter & ":" & _RootPathUpper.Substring(0, _RootPathUpper.Length() - 1)
        End Get
    End Property

    ''' <summary>
    ''' Get or set a reference to the volume class that controls monitoring of this root
    ''' </summary>
    ''' <value></value>
    ''' <returns>Volume</returns>
    Public Property RootVolume() As Volume
        Get
            Return _RootVolume
        End Get
        Set(Value As Volume)
            _RootVolume = Value
        End Set
    End Property

    Public Property JobVolJournalIO() As JournalIO
        Get
            Return _JobVolJournalIO
        End Get
        Set(Value As JournalIO)
            _JobVolJournalIO = Value
        End Set
    End Property

    ''' <summary>
    ''' The USN that we are processing entries up to in response to a LockScope.GrantLocks(True) command.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Property JrnlStopUSN As Long
        Get
            Return _JrnlStopUSN
        End Get
        Set(value As Long)
            _JrnlStopUSN = value
        End Set
    End Property

    Friend Property JournalEndWasPassed As Boolean
        Get
            Return _JournalEndWasPassed
        End Get
        Set(value As Boolean)
            _JournalEndWasPassed = value
        End Set
    End Property

    Friend Property LastUSNReported As Long
        Get
            Return _LastUSNReported
        End Get
        Set(value As Long)
            _LastUSNReported = value
        End Set
    End Property

    Public ReadOnly Property Job() As Job
        Get
            Return m_Job
        End Get
    End Property
    Public ReadOnly Property RelationId As Integer
        Get
            Return m_Request.RelationId
        End Get
    End Property
    Friend Property LockRuleIndex As Integer
        Get
            Return _LockRuleIndex
        End Get
        Set(Value As Integer)
            _LockRuleIndex = Value
        End Set
    End Property
#End Region ' Properties

    Private Property FolderLockHandle As SafeFileHandle
        Get
            Return _FolderLockHandle
        End Get
        Set(value As SafeFileHandle)
            _FolderLockHandle = value
        End Set
    End Property

End Class
