''' <summary>
''' Third argument of SPI_LogEvent in the service updater, which passes NoClear where the other
''' callers pass event id 0.
''' </summary>
Public Enum SPIMsgInfoClearCacheFlag
    NoClear = 0
End Enum

''' <summary>
''' Windows helpers built on the base object: Windows event log entries, UNC paths of mapped drives,
''' unmanaged buffers for API calls, the decoding of API error numbers and a millisecond timer.
''' Programs keep one for their lifetime (cSPIW) or open one in a Using block around a call.
''' </summary>
Public Class SPIBaseW
    Implements IDisposable

    Private Const ModuleName As String = "SPIBaseW"

    ''' <summary>
    ''' Message numbers of the host programs (read with SPI_Msg).
    ''' </summary>
    Public NotInheritable Class HostMessages
        ''' <summary>Title of the scheduler's logon dialog.</summary>
        Public Const H_RunOptionsP As Integer = LandaRia.MELRADEXBase.MELRADEXMessageCode.MSG_ScheduleLogonTitle
    End Class

    ' An event log entry holds at most 31839 characters; a longer message is cut there.
    Private Const MaxEventMessageLength As Integer = 31839

    Private m_cSPI As LandaRia.MELRADEXBase
    Private m_EventLog As EventLog
    Private ReadOnly m_LockEventLog As New Object
    Private m_Disposed As Boolean

    Public Sub New(ByVal clsSPI As LandaRia.MELRADEXBase)
        m_cSPI = clsSPI
    End Sub

#Region "Windows API"

    Private Const FORMAT_MESSAGE_IGNORE_INSERTS As Integer = &H200
    Private Const FORMAT_MESSAGE_FROM_HMODULE As Integer = &H800
    Private Const FORMAT_MESSAGE_FROM_SYSTEM As Integer = &H1000
    Private Const LOAD_LIBRARY_AS_DATAFILE As Integer = &H2
    Private Const NERR_BASE As Integer = 2100
    Private Const MAX_NERR As Integer = 2999
    Private Const ERROR_MORE_DATA As Integer = 234
    Private Const WAIT_IO_COMPLETION As Integer = &HC0
    Private Const VER_NT_WORKSTATION As Byte = 1

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure OSVERSIONINFOEX
        Public dwOSVersionInfoSize As Integer
        Public dwMajorVersion As Integer
        Public dwMinorVersion As Integer
        Public dwBuildNumber As Integer
        Public dwPlatformId As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Public szCSDVersion As String
        Public wServicePackMajor As Short
        Public wServicePackMinor As Short
        Public wSuiteMask As Short
        Public wProductType As Byte
        Public wReserved As Byte
    End Structure

    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function FormatMessage(ByVal dwFlags As Integer, ByVal lpSource As IntPtr, ByVal dwMessageId As Integer, ByVal dwLanguageId As Integer,
                                          ByVal lpBuffer As System.Text.StringBuilder, ByVal nSize As Integer, ByVal Arguments As IntPtr) As Integer
    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function LoadLibraryEx(ByVal lpFileName As String, ByVal hFile As IntPtr, ByVal dwFlags As Integer) As IntPtr
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function FreeLibrary(ByVal hModule As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll")>
    Private Shared Function SleepEx(ByVal dwMilliseconds As Integer, ByVal bAlertable As Boolean) As Integer
    End Function

    <DllImport("mpr.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function WNetGetConnection(ByVal lpLocalName As String, ByVal lpRemoteName As System.Text.StringBuilder, ByRef lpnLength As Integer) As Integer
    End Function

    <DllImport("ntdll.dll")>
    Private Shared Function RtlGetVersion(ByRef lpVersionInformation As OSVERSIONINFOEX) As Integer
    End Function

    Public Shared ReadOnly Property IsWindows() As Boolean
        Get
            Return Environment.OSVersion.Platform = PlatformID.Win32NT
        End Get
    End Property

#End Region

#Region "Shared helpers"

    ''' <summary>
    ''' "DOMAIN\user on COMPUTER": who made a change, as stored with the database rows (AlterUser)
    ''' and busy marks (UserId).
    ''' </summary>
    Public Shared ReadOnly Property UserAndMachineNames() As String
        Get
            Return Environment.UserDomainName & "\" & Environment.UserName & " on " & MachineName.LocalMachine.ComputerName
        End Get
    End Property

    ''' <summary>
    ''' The system's text for a Windows API error number (GetLastError, WNet and Net API results),
    ''' without the line break Windows ends it with. Network errors (2100 to 2999) are read from
    ''' netmsg.dll.
    ''' </summary>
    Public Shared Function DecodeAPIError(ByVal ErrorCode As Integer) As String
        Dim Text As String = Nothing
        If IsWindows Then
            Dim Buffer As New System.Text.StringBuilder(1024)
            Dim hModule As IntPtr = IntPtr.Zero
            Dim Flags As Integer = FORMAT_MESSAGE_FROM_SYSTEM Or FORMAT_MESSAGE_IGNORE_INSERTS
            If ErrorCode >= NERR_BASE AndAlso ErrorCode <= MAX_NERR Then
                hModule = LoadLibraryEx("netmsg.dll", IntPtr.Zero, LOAD_LIBRARY_AS_DATAFILE)
                If hModule <> IntPtr.Zero Then Flags = Flags Or FORMAT_MESSAGE_FROM_HMODULE
            End If
            Try
                Dim Length As Integer = FormatMessage(Flags, hModule, ErrorCode, 0, Buffer, Buffer.Capacity, IntPtr.Zero)
                If Length > 0 Then Text = Buffer.ToString(0, Length)
            Finally
                If hModule <> IntPtr.Zero Then FreeLibrary(hModule)
            End Try
        Else
            Text = New System.ComponentModel.Win32Exception(ErrorCode).Message
        End If
        If String.IsNullOrEmpty(Text) Then Return String.Format("Unknown error 0x{0:x}", ErrorCode)
        Return Text.TrimEnd(ControlChars.Cr, ControlChars.Lf, " "c)
    End Function

    ''' <summary>
    ''' Milliseconds from the high-resolution performance counter, with fractions. Only differences
    ''' between two readings mean anything.
    ''' </summary>
    Public Shared Function HighResTimer() As Double
        Return Stopwatch.GetTimestamp() * 1000.0R / Stopwatch.Frequency
    End Function

    ''' <summary>
    ''' Waits Milliseconds (fractions included) measured on HighResTimer. Whole milliseconds are
    ''' slept; the last part below one millisecond is waited out by yielding. With Alertable the
    ''' wait ends early when a queued I/O completion routine or APC has run on this thread.
    ''' </summary>
    Public Shared Sub SleepHighRes(ByVal Milliseconds As Double, ByVal Alertable As Boolean)
        Dim WakeAt As Double = HighResTimer() + Milliseconds
        Dim Remaining As Double = Milliseconds
        Do While Remaining > 0
            If Remaining >= 1 Then
                If IsWindows Then
                    If SleepEx(CInt(Math.Floor(Remaining)), Alertable) = WAIT_IO_COMPLETION Then Exit Do
                Else
                    Threading.Thread.Sleep(CInt(Math.Floor(Remaining)))
                End If
            Else
                Threading.Thread.Yield()
            End If
            Remaining = WakeAt - HighResTimer()
        Loop
    End Sub

#End Region

    ''' <summary>
    ''' True on a client edition of Windows, False on a server edition. Where there is no Windows
    ''' product type to read, the computer is taken for a workstation.
    ''' </summary>
    Public ReadOnly Property IsWorkstation() As Boolean
        Get
            If Not IsWindows Then Return True
            Dim Info As New OSVERSIONINFOEX
            Info.dwOSVersionInfoSize = Marshal.SizeOf(GetType(OSVERSIONINFOEX))
            If RtlGetVersion(Info) <> 0 Then Return True
            Return Info.wProductType = VER_NT_WORKSTATION
        End Get
    End Property

    ''' <summary>
    ''' Writes Msg to the Windows Application event log under the product's name as source, with the
    ''' given entry type and event id, and copies it to the trace log when that is active. Where the
    ''' event log can't be written (no right to register the source, no event log), the entry goes
    ''' to the trace log only: callers log from their error handlers and must not fail here.
    ''' </summary>
    Public Sub SPI_LogEvent(ByVal Msg As String, Optional ByVal Severity As EventLogEntryType = EventLogEntryType.Error, Optional ByVal EventId As Integer = 0)
        If Msg Is Nothing Then Msg = String.Empty
        If Msg.Length > MaxEventMessageLength Then Msg = Msg.Substring(0, MaxEventMessageLength)
        Dim TraceMsg As String = Nothing
        Try
            SyncLock m_LockEventLog
                If m_EventLog Is Nothing Then
                    Dim Source As String = EventSource()
                    If Not EventLog.SourceExists(Source) Then EventLog.CreateEventSource(Source, "Application")
                    m_EventLog = New EventLog("Application", ".", Source)
                End If
                m_EventLog.WriteEntry(Msg, Severity, EventId)
            End SyncLock
            TraceMsg = String.Format("{0}.SPI_LogEvent {1}, EventId={2}: {3}", ModuleName, Severity, EventId, Msg)
        Catch ex As Exception
            TraceMsg = String.Format("{0}.SPI_LogEvent could not write the event log ({1}). {2}, EventId={3}: {4}", ModuleName, ex.Message, Severity, EventId, Msg)
        End Try
        If m_cSPI IsNot Nothing AndAlso m_cSPI.cMELRADEXLog.LogIsActive Then m_cSPI.cMELRADEXLog.InsertMsg(TraceMsg, True, True)
    End Sub

    Private Function EventSource() As String
        If m_cSPI IsNot Nothing AndAlso Not String.IsNullOrEmpty(m_cSPI.ProductName) Then Return m_cSPI.ProductName
        Return Process.GetCurrentProcess().ProcessName
    End Function

    ''' <summary>
    ''' The UNC form of a path on a drive letter that is connected to a share: "X:\dir\file" becomes
    ''' "\\server\share\dir\file". UNC paths, relative paths and paths on local drives are returned
    ''' as given, and so is any path whose drive can't be asked about.
    ''' </summary>
    Public Function SPI_UNCPath(ByVal Path As String) As String
        If Path Is Nothing OrElse Path.Length < 2 OrElse Path.Chars(1) <> ":"c OrElse Not IsWindows Then Return Path
        Dim Drive As String = Path.Substring(0, 2).ToUpperInvariant()
        Dim RemoteName As New System.Text.StringBuilder(260)
        Dim Length As Integer = RemoteName.Capacity
        Dim Result As Integer = WNetGetConnection(Drive, RemoteName, Length)
        If Result = ERROR_MORE_DATA Then
            RemoteName.Capacity = Length
            Result = WNetGetConnection(Drive, RemoteName, Length)
        End If
        If Result <> 0 Then
            ' ERROR_NOT_CONNECTED (2250) for a local drive.
            If m_cSPI IsNot Nothing AndAlso m_cSPI.cMELRADEXLog.LogIsActive Then
                m_cSPI.cMELRADEXLog.InsertMsg(String.Format("{0}.SPI_UNCPath WNetGetConnection({1}) Error={2} {3}", ModuleName, Drive, Result, DecodeAPIError(Result)), True, True)
            End If
            Return Path
        End If
        Return RemoteName.ToString() & Path.Substring(2)
    End Function

    ''' <summary>
    ''' A zero-filled unmanaged buffer of Size bytes for API calls; SPI_MemoryFree releases it.
    ''' </summary>
    Public Function SPI_MemoryAllocate(ByVal Size As Integer) As IntPtr
        Dim Buffer As IntPtr = Marshal.AllocHGlobal(Size)
        Dim Offset As Integer = 0
        Do While Offset + 8 <= Size
            Marshal.WriteInt64(Buffer, Offset, 0)
            Offset += 8
        Loop
        Do While Offset < Size
            Marshal.WriteByte(Buffer, Offset, 0)
            Offset += 1
        Loop
        Return Buffer
    End Function

    ''' <summary>
    ''' Releases a buffer from SPI_MemoryAllocate and sets Buffer to IntPtr.Zero, so a second call
    ''' for the same variable (in a Finally after an earlier free) does nothing.
    ''' </summary>
    Public Sub SPI_MemoryFree(ByRef Buffer As IntPtr)
        If Buffer = IntPtr.Zero Then Exit Sub
        Marshal.FreeHGlobal(Buffer)
        Buffer = IntPtr.Zero
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Disposed Then Exit Sub
        m_Disposed = True
        SyncLock m_LockEventLog
            If m_EventLog IsNot Nothing Then
                m_EventLog.Dispose()
                m_EventLog = Nothing
            End If
        End SyncLock
        m_cSPI = Nothing
    End Sub

End Class
