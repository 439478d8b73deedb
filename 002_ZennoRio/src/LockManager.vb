' Manages the lifetime of a file-system minifilter used for file locking. LoadDriver writes the
' registry instance settings, loads the filter, takes a per-product named mutex and connects to
' the filter's communication port. UnloadDriver reverses these steps, and it unloads the filter
' only when no mutex of the listed sibling products is held. InitializeLockingVolume is the entry
' point: it loads the driver, attaches the volume and records the job. InitializeUNCShares
' attaches to the network redirector device and uses WMI to pass each share on the job's drive to
' the filter through AddShareToDriver. Driver state changes run under the shared writer lock
' s_LockLockManager, and port sends are serialized on m_LockFilterSendMessage.
Imports System
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Security.Permissions
Imports System.Security.Principal
Imports System.ServiceModel
Imports System.Text
Imports System.Threading
Imports Microsoft.Win32
Imports Microsoft.Win32.SafeHandles

Imports ValriRiaLib.ConfigData

Imports ZennoRio.JrnlGlobals

Imports SigningLib = ZendaTec.SigningLib

Imports LandaRia
Imports LandaRia.MELRADEXBase
Imports LandaRia.VI
Imports SPIStdBaseWLib

Imports ElvaVo.WinAPIs

Partial Friend Class LockManager
    Implements IDisposable

    ''' <summary>
    ''' True once FilterLoad succeeded or reported that the filter was already loaded; LoadDriver
    ''' returns early and UnloadDriver does nothing based on this flag.
    ''' </summary>
    Private m_DriverLoaded As Boolean
    ''' <summary>
    ''' Named mutex held by this process while the driver is in use, so other processes probing the
    ''' same name pattern in UnloadDriver can see it. It stays Nothing when the mutex could not be
    ''' taken without waiting, and then UnloadDriver has nothing to release.
    ''' </summary>
    Private m_DriverSystemLock As Mutex
    ''' <summary>
    ''' Lock object for SyncLock around FilterSendMessage; it must be non-null before
    ''' AddShareToDriver runs, because SyncLock on Nothing throws.
    ''' </summary>
    Private m_LockFilterSendMessage As Object
    ''' <summary>
    ''' Copied into SessionThreadID of every command sent to the filter.
    ''' </summary>
    Private m_ThreadId As Integer
    ''' <summary>
    ''' Client end of the filter communication port; Nothing means not connected, and LoadDriver
    ''' uses that to decide whether to connect.
    ''' </summary>
    Private m_LockDriverHandle As SafeFileHandle
    ''' <summary>
    ''' Unmanaged buffer freed in UnloadDriver when non-zero.
    ''' </summary>
    Private m_ptrLockBuffer As IntPtr
    ''' <summary>
    ''' Sent to the driver as UMBufLen in the connection context.
    ''' </summary>
    Private m_LockBufferSize As Integer
    Private m_LocalComputerUpper As String
    ''' <summary>
    ''' Overlapped structure whose EventHandle is the raw handle of m_LockOverlapWaitHandle; an
    ''' unmanaged copy lives at m_ptrLockOverlap.
    ''' </summary>
    Private m_LockOverlap As NativeOverlapped
    ''' <summary>
    ''' Fixed unmanaged address of the overlapped copy, so asynchronous I/O keeps a stable pointer
    ''' that the garbage collector cannot move; freed in UnloadDriver.
    ''' </summary>
    Private m_ptrLockOverlap As IntPtr
    ''' <summary>
    ''' Completion event for overlapped I/O; it must already exist when LoadDriver connects, because
    ''' its handle is copied into the overlapped structure.
    ''' </summary>
    Private m_LockOverlapWaitHandle As ManualResetEvent
    ''' <summary>
    ''' Connection context for FilterConnectCommunicationPort, holding this process id and the
    ''' buffer size.
    ''' </summary>
    Private m_UMAppID As UMAppID
    Private m_LockDriverName As String
    Private m_LockDriverInstanceName As String
    ''' <summary>
    ''' Altitude written to the instance registry key; LoadDriver may switch it from the 1009xx
    ''' values to 3633xx values depending on the service Group.
    ''' </summary>
    Private m_InstanceAltitude As String
    ''' <summary>
    ''' Volume names the filter instance was attached to by this manager; UnloadDriver detaches each
    ''' one, and InitializeUNCShares checks it to avoid attaching twice.
    ''' </summary>
    Private m_VolumeLocks As HashSet(Of String)
    ''' <summary>
    ''' Jobs using the lock manager, keyed by JobKey; LoadDriver scans them for one that requests
    ''' driver tracing.
    ''' </summary>
    Private m_ActiveJobs As Dictionary(Of Guid, ActiveJob)
    ''' <summary>
    ''' True while an asynchronous read or write on the port is pending; UnloadDriver cancels that
    ''' I/O before closing the handle.
    ''' </summary>
    Private m_LockIOBusy As Boolean

    Private Shared ModuleName As String
    Private Shared s_LockLockManager As MELRADEXReaderWriterLockSlim

    ''' --------------------------------------------------------------------------------------------------
    ''' <summary>Sets up the registry entries for the locking driver, loads it and connects to its
    ''' communication port.</summary>
    ''' --------------------------------------------------------------------------------------------------
    Private Sub LoadDriver()
        Dim l_rc As Integer
        Dim l_nTraceCookie As Integer

        ' The writer lock makes the loaded check and the whole load sequence atomic; a second
        ' caller waits, then finds m_DriverLoaded set and leaves. Exit Sub inside the Using block
        ' still releases the lock.
        Using l_CS_Locks = MELRADEXReaderWriterWait.CreateWriteLock(s_LockLockManager)
            If m_DriverLoaded Then Exit Sub

            Try
                ' The cookie is paired with MELRADEXExit in Finally, so enter and exit stay
                ' balanced on every path.
                l_nTraceCookie = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & ".LoadDriver", MELRADEXBase.EnterExitTraceLevels.BothDebugEnterLeaveAberrant)

                ' FilterLoad needs this privilege enabled in the process token.
                Call EnablePrivilege("SeLoadDriverPrivilege")

                '   Setup Locking MiniFilter Driver information.
                m_LocalComputerUpper = MachineName.LocalMachine.ComputerNameUpper
                ' Default load-order group; l_FilterGroupNameCorrect starts equal to it and is
                ' replaced by the existing Group value on the upgrade path.
                Dim l_FilterGroupName = "FSFilter Open File"
                Dim l_FilterGroupNameCorrect = l_FilterGroupName

                ' Both variants use the same service name but different instance names and
                ' altitudes; for example, non-MFT gives instance "MELRADEXLock8Instance" at
                ' altitude "100900".
                If SPICommonSource.cSPI.IsMFT Then
                    m_LockDriverName = "MELRADEXLock8"          ' Name in services
                    m_LockDriverInstanceName = m_LockDriverName & "MFTInstance"
                    m_InstanceAltitude = "100901"
                Else
                    m_LockDriverName = "MELRADEXLock8"
                    m_LockDriverInstanceName = m_LockDriverName & "Instance"
                    m_InstanceAltitude = "100900"
                End If

                '   Make sure the instance is setup for the presets we are expecting for version 8 and later
                Dim l_hKeyServices As RegistryKey = Nothing
                Dim l_hKeyInstances As RegistryKey = Nothing
                Dim l_hKeyInstance As RegistryKey = Nothing
                Try
                    ' Opened writable because Group and instance values may be rewritten; if the
                    ' key is missing, the registry step is skipped but FilterLoad is still
                    ' attempted.
                    l_hKeyServices = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Default).OpenSubKey("System\CurrentControlSet\Services\" & m_LockDriverName, True)
                    If l_hKeyServices Is Nothing Then
                        If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Failed to find registry root key.", True, True)
                        Exit Try
                    End If

                    ' GetValue gives Nothing when Group is absent, and VB string "=" treats
                    ' Nothing as an empty string, so a missing Group compares as different from
                    ' the default.
                    Dim l_FilterGroupNameCurrent As String = l_hKeyServices.GetValue("Group")

                    l_hKeyInstances = l_hKeyServices.OpenSubKey("Instances", True)
                    If l_hKeyInstances Is Nothing Then
                        If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Filed to find registry Instances key.", True, True)
                        Exit Try
                    End If
                    ' Exactly one subkey under Instances is treated as a fresh install. Any other
                    ' count, including zero, takes the upgrade path and keeps the existing Group.
                    If l_hKeyInstances.SubKeyCount = 1 Then
                        '       This is a newly installed agent so make sure the group name is correct
                        If Not l_FilterGroupNameCurrent = l_FilterGroupNameCorrect Then
                            l_hKeyServices.SetValue("Group", l_FilterGroupNameCorrect)

                            ' Only an existing FileLocking instance is adjusted; if it is absent,
                            ' the group change alone is written.
                            l_hKeyInstance = l_hKeyInstances.OpenSubKey("FileLocking", True)
                            If Not l_hKeyInstance Is Nothing Then
                                'Have to change the FileLocking instance entry to 100902.  This will allow the registry key to be written and 
                                'the correct instance to be added in the section below.
                                Dim l_instanceAlititude As String = l_hKeyInstance.GetValue("Altitude")
                                If Not l_instanceAlititude = "100902" Then
                                    l_hKeyInstance.SetValue("Altitude", "100902")
                                End If
                                l_hKeyInstance.Close()
                                l_hKeyInstance = Nothing
                            End If
                        End If
                    Else
                        '       Upgrade so make sure group matches current value
                        l_FilterGroupNameCorrect = l_FilterGroupNameCurrent
                    End If

                    '       Set the instance altitude new style for the file opens
                    If Not l_FilterGroupNameCorrect = l_FilterGroupName Then
                        ' Reached only on the upgrade path, because a fresh install always keeps
                        ' the default group. Example: an upgrade whose Group is not "FSFilter Open
                        ' File" on a non-MFT agent gets altitude "363301".
                        If SPICommonSource.cSPI.IsMFT Then
                            m_InstanceAltitude = "363300"
                        Else
                            m_InstanceAltitude = "363301"
                        End If
                    End If

                    '       Now look for the instance
                    l_hKeyInstance = l_hKeyInstances.OpenSubKey(m_LockDriverInstanceName, True)
                    ' A missing instance key is created with the chosen altitude and Flags 0; an
                    ' existing one has its Altitude rewritten only when it differs.
                    If l_hKeyInstance Is Nothing Then
                        '       Appears to need to be created
                        l_hKeyInstance = l_hKeyInstances.CreateSubKey(m_LockDriverInstanceName, RegistryKeyPermissionCheck.ReadWriteSubTree)
                        If Not l_hKeyInstance Is Nothing Then
                            l_hKeyInstance.SetValue("Altitude", m_InstanceAltitude)
                            l_hKeyInstance.SetValue("Flags", 0)
                            l_hKeyInstance.Close()
                            l_hKeyInstance = Nothing
                        End If
                    Else
                        '       The instance does exist, but make sure the Altitude is set correctly
                        Dim l_instanceAlititude As String = l_hKeyInstance.GetValue("Altitude")
                        If Not l_instanceAlititude = m_InstanceAltitude Then
                            l_hKeyInstance.SetValue("Altitude", m_InstanceAltitude)
                        End If
                        l_hKeyInstance.Close()
                        l_hKeyInstance = Nothing
                    End If

                    '       Should then be able to call FilterLoad successfully
                Catch ex As Exception
                    ' Registry failures are logged as critical but not rethrown, so loading
                    ' continues with whatever is registered.
                    SPICommonSource.cSPI.MELRADEX_ErrAttach(0, "Unable to set Altitude registry key for driver.", False, -1, False, EventSeverity.Critical, EventCategory.None, ex, "")
                Finally
                    ' Releases any key left open by Exit Try or an exception; the branches above
                    ' set their keys to Nothing after closing them, so no key is closed twice.
                    If Not l_hKeyInstance Is Nothing Then l_hKeyInstance.Close()
                    If Not l_hKeyInstances Is Nothing Then l_hKeyInstances.Close()
                    If Not l_hKeyServices Is Nothing Then
                        l_hKeyServices.Close()
                        l_hKeyServices = Nothing
                    End If
                End Try

                If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then _
                    SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("DriverName={0}, InstanceName={1}, InstanceAltitude={2}, FilterGroupName={3}", _
                                                                    m_LockDriverName, m_LockDriverInstanceName, _
                                                                    m_InstanceAltitude, l_FilterGroupNameCorrect), True, True)

                '   Then load it
                l_rc = FilterLoad(m_LockDriverName) And 65535
                ' FilterLoad returns an HRESULT, and And 65535 keeps its low 16 bits so the result
                ' can be compared with plain error numbers; for example, 0x8007ABCD becomes
                ' 0xABCD. Code 2 alone raises message 4904, and the code is negated so the
                ' exception always carries a negative value.
                If l_rc = 2 Then
                    Throw New MELRADEXException(SPICommonSource.cSPI,
                                           Nothing,
                                           If(l_rc < 0, l_rc, -l_rc),
                                           String.Format(SPICommonSource.SPI_Msg(4904), m_LockDriverName, MachineName.LocalMachine.DisplayName), _
                                              EventSeverity.Error, EventCategory.FileIO, "")
                End If

                ' 0 means a fresh load. The two "already" codes are treated as success because
                ' another process loaded the filter. Anything else throws with message 4905.
                Select Case l_rc
                    Case 0
                        '   Load successful
                        If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Driver loaded successfully.", True, True)
                        m_DriverLoaded = True
                        ' The mutex is named per product id, as "MELRADEXLockManager-<id>", and is
                        ' created once per manager.
                        If m_DriverSystemLock Is Nothing Then
                            ' The mutex is created not owned, and WaitOne(0) tries to take it
                            ' without blocking. If another process of the same product holds it,
                            ' this manager disposes its copy and keeps Nothing.
                            m_DriverSystemLock = New Mutex(False, String.Format("MELRADEXLockManager-{0}", CInt(SPICommonSource.cSPI.MELRADEX_ProductId)))
                            If m_DriverSystemLock.WaitOne(0) Then
                                If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then _
                                    SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("Created and locked MELRADEXLockManager-{0} for {1}", CInt(SPICommonSource.cSPI.MELRADEX_ProductId), SPICommonSource.cSPI.MELRADEX_ProductId), True, True)
                            Else
                                If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then _
                                    SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("Failed to lock MELRADEXLockManager-{0} for {1}", CInt(SPICommonSource.cSPI.MELRADEX_ProductId), SPICommonSource.cSPI.MELRADEX_ProductId), True, True)
                                m_DriverSystemLock.Dispose()
                                m_DriverSystemLock = Nothing
                            End If
                        End If
                    Case APIErrors.ERROR_ALREADY_EXISTS, APIErrors.ERROR_SERVICE_ALREADY_RUNNING
                        '   Already loaded - should be ok
                        If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg( _
                            String.Format( _
                            "Driver was already loaded. HResult=0x{0:x} {1}", _
                                l_rc, _
                                CType(l_rc, APIErrors)), True, True)
                        m_DriverLoaded = True
                        ' The same per-product marker is taken when the filter was already loaded,
                        ' so this process is still visible to other products' unload checks.
                        If m_DriverSystemLock Is Nothing Then
                            m_DriverSystemLock = New Mutex(False, String.Format("MELRADEXLockManager-{0}", CInt(SPICommonSource.cSPI.MELRADEX_ProductId)))
                            If Not m_DriverSystemLock.WaitOne(0) Then
                                If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("Failed to lock MELRADEXLockManager-{0}", CInt(SPICommonSource.cSPI.MELRADEX_ProductId)), True, True)
                                m_DriverSystemLock.Dispose()
                                m_DriverSystemLock = Nothing
                            Else
                                If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("Created and locked MELRADEXLockManager-{0}", CInt(SPICommonSource.cSPI.MELRADEX_ProductId)), True, True)
                            End If
                        End If
                    Case Else
                        '   An error occured that we need to deal with.
                        Throw New MELRADEXException(SPICommonSource.cSPI,
                                               Nothing,
                                               If(l_rc < 0, l_rc, -l_rc),
                                               String.Format(SPICommonSource.SPI_Msg(4905), m_LockDriverName, MachineName.LocalMachine.DisplayName), _
                                                  EventSeverity.Error, EventCategory.FileIO, "")
                End Select

                ' The port is connected only when no handle exists; UnloadDriver sets the handle
                ' back to Nothing so a later load reconnects.
                If m_LockDriverHandle Is Nothing Then

                    '   Set up unmanaged version of  UMAppID
                    m_UMAppID.ProcessID = GetCurrentProcessId()
                    m_UMAppID.UMBufLen = m_LockBufferSize

                    '   Opens a communication channel to the communication port of the filter.
                    m_LockDriverHandle = New SafeFileHandle(IntPtr.Zero, False)
                    ' The port name is the driver name with a leading backslash, for example
                    ' "\MELRADEXLock8". The connection context carries this process id and the
                    ' buffer size.
                    l_rc = FilterConnectCommunicationPort("\" & m_LockDriverName,
                                                          0,
                                                          m_UMAppID,
                                                          Marshal.SizeOf(Of UMAppID)(m_UMAppID),
                                                          System.IntPtr.Zero,
                                                          m_LockDriverHandle)
                    ' Any nonzero HRESULT is a failure; the handle is disposed and cleared so a
                    ' later call tries to connect again instead of reusing a bad handle.
                    If l_rc Then
                        If m_LockDriverHandle IsNot Nothing Then
                            m_LockDriverHandle.Dispose()
                            m_LockDriverHandle = Nothing
                        End If

                        Throw New MELRADEXException(SPICommonSource.cSPI, _
                                               Nothing, _
                                               If(l_rc < 0, l_rc, -l_rc), _
                                               "Unexpected error on FilterConnectCommunicationPort for the MELRADEXLock driver required for file locking", _
                                                  EventSeverity.Error, EventCategory.FileIO, "")
                    End If

                    '   We will need to use ReadFile and WriteFile which need an overlap parameter so it can signal completion.
                    m_LockOverlap = New NativeOverlapped()
                    With m_LockOverlap
                        ' The raw event handle is borrowed, not duplicated, so
                        ' m_LockOverlapWaitHandle must outlive every I/O that uses this overlapped
                        ' structure.
                        .EventHandle = m_LockOverlapWaitHandle.SafeWaitHandle.DangerousGetHandle()
                        .OffsetHigh = 0
                        .OffsetLow = 0
                    End With
                    ' Copying the structure to unmanaged memory gives it a stable address for
                    ' asynchronous calls; the copy is freed in UnloadDriver.
                    m_ptrLockOverlap = JrnlGlobals.g_cSPIW.SPI_MemoryAllocate(Marshal.SizeOf(m_LockOverlap))
                    Marshal.StructureToPtr(m_LockOverlap, m_ptrLockOverlap, False)

                    SPICommonSource.cSPI.cMELRADEXLog.InsertMsg( _
                        String.Format("FilterConnectCommunicationPort successful. LockDriverHandle=0x{0:x},ProcessID={1}, UMBufLen={2:n0}", _
                                      m_LockDriverHandle.DangerousGetHandle.ToInt64, _
                                      m_UMAppID.ProcessID, _
                                      m_UMAppID.UMBufLen), True, True)

                    ' Runs only after a successful connect, because the query goes through the
                    ' port handle.
                    Call LockGetDriverVersion()

                    ' If the new instance is trace enabled then turn on the trace
                    ' Get a job that uses trace, from the list of JobKeys that use the locking manager.
                    Dim l_TraceJob As Job = Nothing
                    ' Only the first active job with tracing requested and a Job reference is
                    ' used, since the driver trace is started once for the new instance.
                    For Each l_job In m_ActiveJobs.Values
                        If l_job.DriverTraceRequested AndAlso l_job.Job IsNot Nothing Then
                            l_TraceJob = l_job.Job
                            Exit For
                        End If
                    Next
                    If l_TraceJob IsNot Nothing Then
                        StartDriverTraceForJob(l_TraceJob)
                    End If
                End If

            Catch ex As Exception
                ' The exception is attached and rethrown; InitializeLockingVolume turns it into
                ' its return value.
                SPICommonSource.SPI_AssertErrAttach(ex, "", "")
                Throw
            Finally
                SPICommonSource.cSPI.MELRADEXExit(l_nTraceCookie)
            End Try
        End Using
    End Sub

    Private Sub UnloadDriver()
        Dim l_rc As Integer
        Dim l_nTraceCookie As Integer

        Try

            ' Unlike LoadDriver, the trace entry here happens before the writer lock is taken.
            l_nTraceCookie = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & ".UnloadDriver", MELRADEXBase.EnterExitTraceLevels.BothDebugEnterLeaveAberrant)

            Using l_CS_Locks = MELRADEXReaderWriterWait.CreateWriteLock(s_LockLockManager)
                '   If we had not loaded it successfully, no need to unload it.
                If Not m_DriverLoaded Then Exit Sub

                If Not m_LockDriverHandle Is Nothing Then
                    ' Pending I/O is cancelled before the handle is closed, so no outstanding
                    ' operation still uses the overlapped memory freed below.
                    If m_LockIOBusy Then
                        Try
                            Call CancelIo(m_LockDriverHandle)
                            m_LockIOBusy = False
                        Catch ex As Exception
                            SPICommonSource.cSPI.MELRADEX_ErrAttach(0, "", False, -1, False, EventSeverity.None, EventCategory.None, ex, "")
                        End Try
                    End If

                    '   Stop communicating with this instance of the filter.
                    m_LockDriverHandle.Dispose()
                    m_LockDriverHandle = Nothing


                    ' Each detach failure is only logged, so the remaining volumes are still
                    ' detached before the set is cleared.
                    For Each l_VolumeLock As String In m_VolumeLocks
                        SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("FilterDetach m_LockDriverName={0}, VolumeLock={1}", m_LockDriverName, l_VolumeLock), True, True)
                        l_rc = FilterDetach(m_LockDriverName, l_VolumeLock, m_LockDriverInstanceName)
                        If l_rc Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("Error Code=0x{0:x} returned from FilterDetach", l_rc), True, True)
                    Next
                    m_VolumeLocks.Clear()
                End If

                If m_ptrLockOverlap <> IntPtr.Zero Then g_cSPIW.SPI_MemoryFree(m_ptrLockOverlap)
                If m_ptrLockBuffer <> IntPtr.Zero Then g_cSPIW.SPI_MemoryFree(m_ptrLockBuffer)

                ' Closed after the overlapped memory is freed, because that memory holds this
                ' event's raw handle.
                Call m_LockOverlapWaitHandle.Close()
                m_DriverLoaded = False

                ' Only a mutex actually taken at load time is released. Releasing it before the
                ' probes below means this process's own hold cannot block the unload when its
                ' product id is among those probed.
                If Not m_DriverSystemLock Is Nothing Then
                    Try
                        m_DriverSystemLock.ReleaseMutex()
                        m_DriverSystemLock.Dispose()
                    Catch ex As Exception
                        SPICommonSource.SPI_AssertErrAttach(ex, "", "")
                    End Try
                    m_DriverSystemLock = Nothing
                End If

                ' The probes below run only while l_doUnload is still true, so the first held
                ' mutex stops the remaining checks and keeps the filter loaded.
                Dim l_doUnload As Boolean = True

                '   Make sure other products are not using the locking driver before unloading.
                If l_doUnload Then
                    ' WaitOne(0) succeeds only when no other process holds that product's mutex,
                    ' and a successful probe is released at once. If a holder exited without
                    ' releasing, WaitOne throws AbandonedMutexException, which the outer Catch
                    ' reports, and the unload is skipped.
                    Using l_mtxOther = New Mutex(False, String.Format("MELRADEXLockManager-{0}", CInt(ProductIds.PI_SPIKA_STD)))
                        If l_mtxOther.WaitOne(0) Then
                            l_mtxOther.ReleaseMutex()
                        Else
                            l_doUnload = False
                        End If
                    End Using

                    If Not l_doUnload AndAlso SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then _
                    SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("Skipping unload because a {0} agent appears to be using the locking driver. ", CType(ProductIds.PI_SPIKA_STD, ProductIds)), True, True)
                End If
                If l_doUnload Then
                    ' Example: if a PI_SPIKA_ADV process holds its mutex, the STD probe passes,
                    ' this probe fails, the FJS and WBS probes are skipped, and FilterUnload is
                    ' never called.
                    Using l_Mutex = New Mutex(False, String.Format("MELRADEXLockManager-{0}", CInt(ProductIds.PI_SPIKA_ADV)))
                        If l_Mutex.WaitOne(0) Then
                            l_Mutex.ReleaseMutex()
                        Else
                            l_doUnload = False
                        End If
                    End Using
                    If Not l_doUnload AndAlso SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then _
                        SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("Skipping unload because a {0} agent appears to be using the locking driver. ", CType(ProductIds.PI_SPIKA_ADV, ProductIds)), True, True)
                End If
                If l_doUnload Then
                    Using l_Mutex = New Mutex(False, String.Format("MELRADEXLockManager-{0}", CInt(ProductIds.PI_SPIKA_FJS)))
                        If l_Mutex.WaitOne(0) Then
                            l_Mutex.ReleaseMutex()
                        Else
                            l_doUnload = False
                        End If
                    End Using
                    If Not l_doUnload AndAlso SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then _
                        SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("Skipping unload because a {0} agent appears to be using the locking driver. ", CType(ProductIds.PI_SPIKA_FJS, ProductIds)), True, True)
                End If
                If l_doUnload Then
                    Using l_Mutex = New Mutex(False, String.Format("MELRADEXLockManager-{0}", CInt(ProductIds.PI_SPIKA_WBS)))
                        If l_Mutex.WaitOne(0) Then
                            l_Mutex.ReleaseMutex()
                        Else
                            l_doUnload = False
                        End If
                    End Using
                    If Not l_doUnload AndAlso SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then _
                        SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("Skipping unload because a {0} agent appears to be using the locking driver. ", CType(ProductIds.PI_SPIKA_WBS, ProductIds)), True, True)
                End If

                If l_doUnload Then
                    SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("FilterUnload m_LockDriverName={0}", m_LockDriverName), True, True)
                    ' The result is masked to its low 16 bits as in LoadDriver; a failure is only
                    ' logged.
                    l_rc = FilterUnload(m_LockDriverName) And 65535
                    If l_rc Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("Error Code=0x{0:x} returned from FilterUnload", l_rc), True, True)
                End If
            End Using
        Catch ex As Exception
            ' Errors are reported but not rethrown, so callers of UnloadDriver continue even when
            ' unloading fails.
            SPICommonSource.SPI_AssertNotify(ex, "", "")
        Finally
            SPICommonSource.cSPI.MELRADEXExit(l_nTraceCookie)
        End Try
    End Sub

    ''' ***************************************************************
    ''' <summary>
    ''' Call filter manager api to pass all shares
    ''' </summary>
    ''' ***************************************************************
    Private Sub InitializeUNCShares(Volume As Volume, JobKey As Guid)
        Dim l_nTraceCookie As Integer
        Dim l_context As WindowsImpersonationContext = Nothing
        Dim l_TokenDuplicate As IntPtr = IntPtr.Zero

        Try
            '   Makes sure the trace log will be happy when exiting all the nested functions
            l_nTraceCookie = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & ".InitializeUNCShares", MELRADEXBase.EnterExitTraceLevels.BothDebugEnterLeaveAberrant)

            '   Make sure we attach to the LanmanRedirector volume
            Dim l_VolumeToAttach = "\Device\LanmanRedirector"
            ' On Vista and later the network redirector is reached through the Mup device; earlier
            ' systems use LanmanRedirector.
            If SPICommonSource.cSPI.SPI_IsVista Then
                l_VolumeToAttach = "\Device\Mup"
            End If

            '   Check to make sure this is not already in the list of ones we have attached and set this volumelock.
            '   If we are doing a subsequent only be let here once.
            If Not m_VolumeLocks.Contains(l_VolumeToAttach) Then
                '   Now attach the driver instance to the LanmanRedirector volume and get the locking instance name.
                Dim l_LockInstanceName As New StringBuilder(MAX_PATH)
                ' The buffer size is passed in bytes, twice the character capacity, because the
                ' name is returned as UTF-16.
                Dim l_rc = FilterAttach(m_LockDriverName, l_VolumeToAttach, m_LockDriverInstanceName, (l_LockInstanceName.Capacity * 2), l_LockInstanceName)
                Select Case CType(l_rc, APIErrors)
                    ' A name collision or an existing attachment is treated as success, so the
                    ' volume is still added to m_VolumeLocks and later calls skip the attach.
                    Case APIErrors.FLT_E_INSTANCE_NAME_COLLISION, APIErrors.FLTP_ALREADY_ATTACHED
                        If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then _
                            SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("HResult=0x{0:x} Already attached", l_rc), True, True)

                    Case 0

                    Case Else
                        Throw New MELRADEXException(SPICommonSource.cSPI, _
                                               Nothing, _
                                               If(l_rc < 0, l_rc, -l_rc), _
                                               String.Format(SPICommonSource.SPI_Msg(4906), m_LockDriverName, MachineName.LocalMachine.DisplayName, l_VolumeToAttach), _
                                                  EventSeverity.Error, EventCategory.FileIO, "")
                End Select

                SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("Attached VolName={0}, HResult=0x{1:x}", l_VolumeToAttach, l_rc), True, True)

                '   Adjust the locking drivers volume lock list.
                m_VolumeLocks.Add(l_VolumeToAttach)
            End If

            SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("Current user={0}\{1}", Environment.UserDomainName, Environment.UserName), True, True)
            ' When running as SYSTEM, the code logs on as NetworkService and falls back to
            ' LocalService; the WMI query below then runs under that identity until Finally undoes
            ' the impersonation.
            If Environment.UserName.ToUpperInvariant = "SYSTEM" Then
                ' Try login in as Network Service
                If Not LogonUser("NetworkService", "NT AUTHORITY", "", LogonType.LOGON32_LOGON_SERVICE, LogonProvider.LOGON32_PROVIDER_DEFAULT, l_TokenDuplicate) Then
                    ' Built before the second attempt, so if both logons fail the thrown error
                    ' carries the NetworkService failure code and message 4907.
                    Dim l_MELRADEXException As New MELRADEXException(SPICommonSource.cSPI,
                                                           Nothing,
                                                           -Marshal.GetLastWin32Error,
                                                           SPICommonSource.SPI_Msg(4907),
                                                           EventSeverity.Warning, EventCategory.Permission, "")

                    If Not LogonUser("LocalService", "NT AUTHORITY", "", LogonType.LOGON32_LOGON_SERVICE, LogonProvider.LOGON32_PROVIDER_DEFAULT, l_TokenDuplicate) Then
                        Throw l_MELRADEXException
                    End If
                End If

                ' must use ImpersonateLoggedOnUser to complete the logon process on Windows 2003
                l_context = (New WindowsIdentity(l_TokenDuplicate)).Impersonate
                SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Successful login as NETWORK SERVICE", True, True)
            End If

            '   Use WMI to find the list of shared names.
            Using l_Class = New Management.ManagementClass(String.Format("\\{0}\root\cimv2:Win32_Share", MachineName.LocalMachine.ComputerName))
                ' Enumerates Win32_Share instances on the local machine through the root\cimv2
                ' namespace.
                For Each l_Object As Management.ManagementObject In l_Class.GetInstances
                    Dim l_UNCShareName As String = l_Object.Properties("Name").Value
                    Dim l_LocalPath As String = l_Object.Properties("Path").Value

                    ' Only shares rooted on the job's drive pass. For example, "D:\Data" with
                    ' DriveLetter "D" is passed on, while "C:" (too short) or a path without ":\"
                    ' after the letter is skipped. The first character is upper-cased before
                    ' comparing, so DriveLetter is matched as an upper-case letter.
                    If Len(l_LocalPath) > 2 AndAlso l_LocalPath.Substring(0, 1).ToUpperInvariant = Volume.DriveLetter AndAlso l_LocalPath.Substring(1, 2) = ":\" Then
                        AddShareToDriver(l_UNCShareName, l_LocalPath, JobKey)
                    Else
                        If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then _
                            SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("Skipping ShareName={0}, LocalPath={1}", l_UNCShareName, l_LocalPath), True, True)
                    End If
                    ' Each WMI object is disposed as soon as its share is handled, instead of
                    ' waiting for the enumeration to end.
                    l_Object.Dispose()
                Next
            End Using

        Catch ex As Exception
            SPICommonSource.SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            ' Impersonation is undone before the logon token is closed.
            If Not l_context Is Nothing Then
                '      Undo impersonation.
                l_context.Undo()
                l_context.Dispose()
                l_context = Nothing

                If Not l_TokenDuplicate = IntPtr.Zero Then
                    CloseHandle(l_TokenDuplicate)
                    l_TokenDuplicate = IntPtr.Zero
                End If
            End If

            SPICommonSource.cSPI.MELRADEXExit(l_nTraceCookie)
        End Try
    End Sub


    ''' --------------------------------------------------------------------------------------------------
    ''' <summary>Command to lock manager to pass one share to the filter.</summary>
    ''' <param name="ShareName">Name of the share to be reported.</param>
    ''' <param name="LocalPath">Local path that the share is mapped to.</param>
    ''' <remarks>No return value.</remarks>
    ''' --------------------------------------------------------------------------------------------------
    Private Sub AddShareToDriver(ShareName As String, LocalPath As String, JobKey As Guid)
        Dim l_nTraceCookie As Integer
        Dim l_ptrBuffer As IntPtr

        Dim l_mfcmd As SPIMFCmd
        Dim l_dwBytesReturned As Integer

        Try
            '       Needs to know who to pass the share to, so must be a handle to the specific lock agent.
            l_nTraceCookie = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & ".AddShareToDriver", MELRADEXBase.EnterExitTraceLevels.BothDebugEnterLeaveAberrant)

            If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg( _
                String.Format("Passing UNC share to drive for ShareName={0}, LocalPath={1}", ShareName, LocalPath), True, True)
            ' Byte lengths include the terminating null in UTF-16; for example, "Data" gives (4 +
            ' 1) * 2 = 10 bytes.
            Dim l_ShareNameLen As Integer = (ShareName.Length + 1) * 2
            Dim l_LocalPathLen As Integer = (LocalPath.Length + 1) * 2

            '       Initialize the buffer
            l_mfcmd = New SPIMFCmd
            l_mfcmd.AgentProcessID = Process.GetCurrentProcess.Id
            l_mfcmd.Cmd = SPIMFCmd.CmdCodes.ADDSHARE
            l_mfcmd.JobKey = JobKey
            ' The total length is the header structure, both strings and 16 extra bytes. Example:
            ' "Data" (10 bytes) and "D:\Data" (16 bytes) give the header size + 42.
            l_mfcmd.Length = Marshal.SizeOf(l_mfcmd) + l_ShareNameLen + l_LocalPathLen + 16
            ' Fixed values for an ADDSHARE command: no monitor rule, relation or root.
            l_mfcmd.MonRuleIdx = -1
            l_mfcmd.RelationId = 0
            l_mfcmd.RetVal = 0
            l_mfcmd.RootIndex = 0
            l_mfcmd.SessionThreadID = m_ThreadId

            l_ptrBuffer = JrnlGlobals.g_cSPIW.SPI_MemoryAllocate(l_mfcmd.Length)
            ' The header goes at the start of the buffer, and the strings follow directly after
            ' it.
            Marshal.StructureToPtr(l_mfcmd, l_ptrBuffer, False)

            '       Append the strings to the buffer
            Dim l_ptrIntoBuffer As IntPtr = l_ptrBuffer + Marshal.SizeOf(l_mfcmd)

            '       Append the share name
            MoveMemory(l_ptrIntoBuffer, ShareName, l_ShareNameLen)

            '       Now the local path
            MoveMemory(l_ptrIntoBuffer + l_ShareNameLen, LocalPath, l_LocalPathLen)

            ' So that the sends can be serialized, lock all the sends after
            '   the canceldriver section so that RecWorker thread does not cancel them or
            '   read from m_LockDriverHandle while ReadFile or WriteFile is being called
            Dim l_rc As Integer
            ' The call sends only; no output buffer is given, so nothing comes back beyond the
            ' return code.
            SyncLock m_LockFilterSendMessage
                l_rc = FilterSendMessage(m_LockDriverHandle,
                               l_ptrBuffer,
                               l_mfcmd.Length,
                               IntPtr.Zero,
                               0,
                               l_dwBytesReturned)
            End SyncLock
            ' A nonzero HRESULT dumps the buffer to the log and throws. The Catch below attaches
            ' the error without rethrowing, so InitializeUNCShares continues with the next share.
            If l_rc Then
                SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(SPICommonSource.cSPI.MELRADEX_DumpMemory(l_ptrBuffer, l_mfcmd.Length), True, True)
                Throw New MELRADEXException(SPICommonSource.cSPI, False, Nothing, If(l_rc < 0, l_rc, -l_rc), String.Format("FilterSendMessage error from Locking driver for Command={1} on {0}. ", MachineName.LocalMachine.DisplayName, l_mfcmd.Cmd.ToString), EventSeverity.Error, EventCategory.FileIO, "")
            End If

        Catch ex As Exception
            SPICommonSource.SPI_AssertErrAttach(ex, "", "")

        Finally
            ' The buffer is freed on every path once the command has been sent or has failed.
            JrnlGlobals.g_cSPIW.SPI_MemoryFree(l_ptrBuffer)
            SPICommonSource.cSPI.MELRADEXExit(l_nTraceCookie)
        End Try
    End Sub

    ''' ***************************************************************
    ''' <summary>
    '''     Attempt lock of the volume
    ''' </summary>
    ''' ***************************************************************
    Friend Function InitializeLockingVolume(Job As Job, Volume As Volume) As MELRADEXException
        Dim l_nTraceCookie As Integer
        Dim l_MELRADEXEx As MELRADEXException = Nothing

        Try
            l_nTraceCookie = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & ".InitializeLockingVolume", MELRADEXBase.EnterExitTraceLevels.BothDebugEnterLeaveAberrant)

            ' Called before taking the writer lock because LoadDriver takes the same lock itself;
            ' after the first successful load it returns at once.
            LoadDriver()

            ' Attaching the volume and registering the job happen under one writer lock, so
            ' LoadDriver's scan of m_ActiveJobs never sees a half-added entry.
            Using l_CS_Locks = MELRADEXReaderWriterWait.CreateWriteLock(s_LockLockManager)
                ' Attach the lock driver to the volume
                l_MELRADEXEx = AttachVolume(Volume.DriveLetter)
                If l_MELRADEXEx IsNot Nothing Then
                    GoTo Done
                End If

                Dim job_value As ActiveJob = Nothing
                ' An existing entry is reused, so a job with the same JobKey on a second volume
                ' does not make Add throw; its Job reference is refreshed.
                If Not m_ActiveJobs.TryGetValue(Job.JobKey, job_value) Then
                    job_value = New ActiveJob
                    m_ActiveJobs.Add(Job.JobKey, job_value)
                End If
                job_value.Job = Job

            End Using

        Catch ex As Exception
            ' return error to be sent back to Job Engine
            l_MELRADEXEx = New MELRADEXException(SPICommonSource.cSPI, ex, 0, "", EventSeverity.Error, EventCategory.Permission, "")
        Finally
            SPICommonSource.cSPI.MELRADEXExit(l_nTraceCookie)
        End Try
Done:
        ' Nothing means the volume is ready for locking; otherwise the caller gets the error as a
        ' value instead of an exception.
        Return l_MELRADEXEx
    End Function

End Class
