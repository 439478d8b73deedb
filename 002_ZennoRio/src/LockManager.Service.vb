Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.Win32.SafeHandles

''' <summary>
''' The members of the lock manager that its halves call and the tree does not hold: the
''' constructor the journal service calls, the driver message read (begin half), the worker thread
''' that waits on it, the driver version and trace commands. Written from their callers.
''' </summary>
Partial Friend Class LockManager

    Private Const MAX_PATH As Integer = 260
    ''' <summary>HRESULT_FROM_WIN32(ERROR_IO_PENDING): FilterGetMessage started an overlapped read.</summary>
    Private Const HR_IO_PENDING As Integer = &H800703E5

    <DllImport("FltLib.dll", EntryPoint:="FilterGetMessage", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function FilterGetMessage(hPort As SafeFileHandle, ptrMessageBuffer As IntPtr, MessageBufferSize As Integer, ptrOverlapped As IntPtr) As Integer
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function GetOverlappedResult(hFile As SafeFileHandle, ptrOverlapped As IntPtr, ByRef BytesTransferred As Integer, bWait As Boolean) As Boolean
    End Function

    ''' <summary>Task id the log lines of the lock manager carry outside a job.</summary>
    Friend Property ServiceLogTaskId As String

    ''' <summary>Server option: hold a read handle on each file locked on another machine.</summary>
    Friend Property OpenHandlesOnLockedReplicaFiles As Boolean

    ''' <summary>The lock manager of the journal service, Nothing once disposed.</summary>
    Friend Shared ReadOnly Property Instance As LockManager
        Get
            Return _LockManagerInstance
        End Get
    End Property

    Friend Sub New(ServiceLogTaskId As String, OpenHandlesOnLockedReplicaFiles As Boolean)
        ModuleName = "LockManager"
        Me.ServiceLogTaskId = ServiceLogTaskId
        Me.OpenHandlesOnLockedReplicaFiles = OpenHandlesOnLockedReplicaFiles
        If s_LockLockManager Is Nothing Then
            s_LockLockManager = New MELRADEXReaderWriterLockSlim("LockManager", LockRecursionPolicy.SupportsRecursion)
        End If
        m_LockFilterSendMessage = New Object
        m_ActiveJobs = New Dictionary(Of Guid, ActiveJob)
        m_MasterLockList = New Dictionary(Of String, MasterLockItem)(StringComparer.Ordinal)
        m_FolderLockList = New Dictionary(Of String, FolderLock)(StringComparer.Ordinal)
        m_VolumeLocks = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        m_RequestPending = New ManualResetEvent(False)
        m_LockOverlapWaitHandle = New ManualResetEvent(False)
        m_LocalComputerUpper = MachineName.LocalMachine.ComputerNameUpper
        m_LockBufferSize = 4096
        _LockManagerInstance = Me
    End Sub

    ''' <summary>
    ''' Starts the overlapped read of the next driver message into m_ptrLockBuffer;
    ''' LockingGetMessagesEnd takes it when the overlap event is signalled.
    ''' </summary>
    Private Sub LockingGetMessagesBegin()
        If m_Terminate OrElse m_LockDriverHandle Is Nothing Then Exit Sub
        If m_ptrLockBuffer = IntPtr.Zero Then
            m_ptrLockBuffer = JrnlGlobals.g_cSPIW.SPI_MemoryAllocate(m_LockBufferSize)
        End If
        m_LockOverlapWaitHandle.Reset()
        Dim hr As Integer = FilterGetMessage(m_LockDriverHandle, m_ptrLockBuffer, m_LockBufferSize, m_ptrLockOverlap)
        If hr <> HR_IO_PENDING AndAlso hr <> 0 Then
            Throw New MELRADEXException(cSPI, ErrNumber:=If(hr < 0, hr, -hr),
                                        Message:=$"HResult=0x{hr:x} returned from FilterGetMessage on {MachineName.LocalMachine.DisplayName}. ")
        End If
        m_LockIOBusy = True
    End Sub

    ''' <summary>
    ''' Reads the driver's messages until the manager is disposed, then unloads the driver.
    ''' </summary>
    Private Sub WorkerThread()
        m_ThreadId = Thread.CurrentThread.ManagedThreadId
        Thread.CurrentThread.Name = ModuleName
        cSPI.LogTaskId = ServiceLogTaskId
        Try
            LockingGetMessagesBegin()
            Dim Waits As WaitHandle() = {m_LockOverlapWaitHandle, m_RequestPending}
            Do Until m_Terminate
                If WaitHandle.WaitAny(Waits) = 0 AndAlso Not m_Terminate Then
                    m_LockIOBusy = False
                    LockingGetMessagesEnd()
                End If
            Loop
        Catch ex As Exception
            SPI_AssertNotify(ex, "", "")
        Finally
            UnloadDriver()
        End Try
    End Sub

    ''' <summary>Sends one command with no path to the driver and returns the driver's copy.</summary>
    Private Function SendDriverCommand(Command As SPIMFCmd.CmdCodes, JobKey As Guid) As SPIMFCmd
        Dim Cmd As New SPIMFCmd
        Dim BytesReturned As Integer
        Dim CmdBuffer As IntPtr = IntPtr.Zero
        Try
            Cmd.AgentProcessID = Process.GetCurrentProcess().Id
            Cmd.Cmd = Command
            Cmd.JobKey = JobKey
            Cmd.Length = Marshal.SizeOf(Cmd) + 16
            Cmd.MonRuleIdx = -1
            Cmd.SessionThreadID = m_ThreadId
            CmdBuffer = JrnlGlobals.g_cSPIW.SPI_MemoryAllocate(Cmd.Length)
            Marshal.StructureToPtr(Cmd, CmdBuffer, False)
            Dim HResult As Integer
            SyncLock m_LockFilterSendMessage
                HResult = FilterSendMessage(m_LockDriverHandle, CmdBuffer, Cmd.Length, IntPtr.Zero, 0, BytesReturned)
            End SyncLock
            If HResult <> 0 Then
                Throw New MELRADEXException(cSPI, ErrNumber:=If(HResult < 0, HResult, -HResult),
                                            Message:=$"FilterSendMessage error from Locking driver for Command={Command} on {MachineName.LocalMachine.DisplayName}. ")
            End If
            Return CType(Marshal.PtrToStructure(CmdBuffer, GetType(SPIMFCmd)), SPIMFCmd)
        Finally
            JrnlGlobals.g_cSPIW.SPI_MemoryFree(CmdBuffer)
        End Try
    End Function

    ''' <summary>Asks the driver for its version and logs it.</summary>
    Private Sub LockGetDriverVersion()
        Dim Reply As SPIMFCmd = SendDriverCommand(SPIMFCmd.CmdCodes.GETVERSION, Guid.Empty)
        cSPI.cMELRADEXLog.InsertMsg($"Locking driver version: RetVal=0x{Reply.RetVal:x}, Flags=0x{Reply.Flags:x}", True, True)
    End Sub

    ''' <summary>Starts the driver's own trace for the job that asked for it.</summary>
    Private Sub StartDriverTraceForJob(Job As Job)
        Dim Reply As SPIMFCmd = SendDriverCommand(SPIMFCmd.CmdCodes.STARTTRACE, Job.JobKey)
        If Reply.RetVal <> 0 AndAlso cSPI.cMELRADEXLog.LogIsActive Then
            cSPI.cMELRADEXLog.InsertMsg($"STARTTRACE RetVal=0x{Reply.RetVal:x} for JobKey={Job.JobKey}", True, True)
        End If
    End Sub

    ''' <summary>Restarts the journal service's endpoints.</summary>
    Private Sub RestartServicesAsync()
        MELRADEXFileJrnl.Current?.RestartServices()
    End Sub

End Class
