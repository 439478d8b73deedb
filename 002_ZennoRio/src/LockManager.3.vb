' Registers and removes per-root locking rules with a file-system filter driver and keeps each
' job's lock bookkeeping in step with them. LockingStartRoot sends an ADDRULE command and stores
' the returned rule index in Root.LockRuleIndex. LockingStopRoot later sends DELRULE with that
' index, and LockingEndJob drops a job's remaining locks. The reader-writer lock s_LockLockManager
' guards m_ActiveJobs, the counters and the worker-thread field. A SyncLock on
' m_LockFilterSendMessage lets only one FilterSendMessage call run at a time. AttachVolume binds
' the filter to a drive letter, and EnablePrivilege turns on a named privilege in the thread's
' token, or the process token when the thread has none.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports Microsoft.Win32.SafeHandles
Imports SPIStdBaseWLib
Imports LandaRia
Imports ElvaVo
Imports ZendaTec
Imports System.Threading

Partial Friend Class LockManager
	Implements IDisposable

	''' <summary>
	''' Background worker thread; LockingStartRoot creates and starts it at most once, under the
	''' write lock.
	''' </summary>
	Private m_Thread As Thread
	''' <summary>
	''' Lock-test count that NextLockTestTime reports to callers under the read lock.
	''' </summary>
	Private m_NumActiveLockTests As Integer

#Region "Engine"
	''' <summary>
	''' Copies a managed string's UTF-16 characters into the unmanaged command buffer, just after
	''' the marshalled SPIMFCmd header.
	''' </summary>
	<DllImport("kernel32", EntryPoint:="RtlMoveMemory", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
	Private Shared Sub CopyMemoryString(ByVal DestinationAddr As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal Source As String, ByVal Length As Integer)
	End Sub

	''' <summary>
	''' Sends a command buffer to the filter's communication port; a return of 0 means success, and
	''' any other value is treated as an HRESULT failure.
	''' </summary>
	<DllImport("FltLib.dll", EntryPoint:="FilterSendMessage", CharSet:=CharSet.Unicode, SetLastError:=True)> _
	Private Shared Function FilterSendMessage( _
		ByVal hPort As SafeFileHandle, _
		ByVal ptrInBuffer As IntPtr, _
		ByVal InBufferSize As Integer, _
		ByVal ptrOutBuffer As IntPtr, _
		ByVal OutBufferSize As Integer, _
		ByRef BytesReturned As Integer) As Integer
	End Function

	''' <summary>
	''' Attaches the named filter instance to a volume and writes the instance name it created into
	''' the StringBuilder.
	''' </summary>
	<DllImport("FltLib.dll", EntryPoint:="FilterAttach", CharSet:=CharSet.Unicode, SetLastError:=True)> _
	Private Shared Function FilterAttach( _
	  ByVal FilterName As String, _
	  ByVal VolumeName As String, _
	  ByVal InstanceName As String, _
	  ByVal CreatedInstanceNameLength As Integer, _
	  ByVal CreatedInstanceName As StringBuilder) As Integer
	End Function

#End Region

	''' <summary>
	''' Sends an ADDRULE command for the root path and records the driver's rule index. If the
	''' command fails, Root.LockRuleIndex stays -1 and LockingStopRoot will skip the driver.
	''' </summary>
	Friend Sub LockingStartRoot(ByVal Root As RootPath, ByRef UNCLockingInitialized As Boolean)
		Dim EnterId As Integer
		Dim CmdBuffer As IntPtr = IntPtr.Zero
		Dim Cmd As SPIMFCmd
		Dim BytesReturned As Integer
		Try
			EnterId = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & ".LockingStartRoot", MELRADEXBase.EnterExitTraceLevels.Normal)
			' Reset first, so an early return or an exception before the driver replies leaves the
			' root marked as having no rule.
			Root.LockRuleIndex = -1
			If m_LockDriverHandle Is Nothing Then
				Return
			End If

			' The check and set of the ByRef flag happen under the write lock, so callers sharing
			' the same flag run InitializeUNCShares only once.
			Using MELRADEXReaderWriterWait.CreateWriteLock(s_LockLockManager)
				If Not UNCLockingInitialized Then
					UNCLockingInitialized = True
					InitializeUNCShares(Root.RootVolume, Root.Job.JobKey)
				End If
			End Using

			Cmd = New SPIMFCmd
			Cmd.AgentProcessID = Process.GetCurrentProcess().Id
			Cmd.bMonSubtree = True
			Cmd.Cmd = SPIMFCmd.CmdCodes.ADDRULE
			Cmd.JobKey = Root.Job.JobKey
			' The buffer holds the struct, 8 more bytes, then the path as UTF-16 with a null
			' terminator. For "C:\Data" (7 chars) the path part is (7+1)*2 = 16 bytes.
			Cmd.Length = Marshal.SizeOf(Cmd) + 8 + (Len(Root.Request.RootPath) + 1) * 2
			Cmd.MonRuleIdx = 0
			Cmd.RelationId = Root.Request.RelationId
			Cmd.RetVal = 0
			Cmd.RootIndex = Root.Request.RootIndex
			Cmd.SessionThreadID = m_ThreadId
			If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
				SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(Cmd.ToString() & Environment.NewLine & "Path=" & Root.Request.RootPath, True, True)
			End If

			CmdBuffer = JrnlGlobals.g_cSPIW.SPI_MemoryAllocate(Cmd.Length)
			Marshal.StructureToPtr(Cmd, CmdBuffer, False)
			' The path goes right after the struct, so the driver finds it at offset
			' SizeOf(SPIMFCmd) in the same allocation.
			CopyMemoryString(CmdBuffer + Marshal.SizeOf(Cmd), Root.Request.RootPath, (Len(Root.Request.RootPath) + 1) * 2)

			Dim HResult As Integer
			' Serialises all messages to the driver port across threads.
			SyncLock m_LockFilterSendMessage
				HResult = FilterSendMessage(m_LockDriverHandle, CmdBuffer, Cmd.Length, IntPtr.Zero, 0, BytesReturned)
			End SyncLock
			' Both the HResult here and Cmd.RetVal below are passed on as non-positive codes. For
			' example, 5 becomes -5, while a negative HResult is kept as it is.
			If HResult <> 0 Then
				Throw New MELRADEXException(SPICommonSource.cSPI, Nothing, If(HResult < 0, HResult, -HResult), String.Format("LockingStartRoot error from Locking driver for Command={2} for drive '{0}:' on {1}. ", Root.RootVolume.DriveLetter, MachineName.LocalMachine.DisplayName, Cmd.Cmd.ToString()), MELRADEXBase.EventSeverity.Severe, MELRADEXBase.EventCategory.FileLocking, "")
			End If

			' No output buffer is passed, so the driver's reply (RetVal and MonRuleIdx) is read
			' back out of the input buffer.
			Cmd = CType(Marshal.PtrToStructure(CmdBuffer, GetType(SPIMFCmd)), SPIMFCmd)
			If Cmd.RetVal <> 0 Then
				Throw New MELRADEXException(SPICommonSource.cSPI, Nothing, If(Cmd.RetVal < 0, Cmd.RetVal, -Cmd.RetVal), String.Format("LockingStartRoot error return code from Locking driver for Command={2} for drive '{0}:' on {1}. ", Root.RootVolume.DriveLetter, MachineName.LocalMachine.DisplayName, Cmd.Cmd.ToString()), MELRADEXBase.EventSeverity.Severe, MELRADEXBase.EventCategory.FileLocking, "")
			End If

			' Only reached when both the send and the driver's RetVal are zero, so a non-negative
			' index here means the rule is active.
			Root.LockRuleIndex = Cmd.MonRuleIdx
			If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
				SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("LockRuleIndex={0:n0} (MonRuleIdx) returned from driver.", Root.LockRuleIndex), True, True)
			End If

			' The worker is started only after the first rule is added successfully. As a
			' background thread, it does not keep the process alive.
			Using MELRADEXReaderWriterWait.CreateWriteLock(s_LockLockManager)
				If m_Thread Is Nothing Then
					m_Thread = New Thread(AddressOf WorkerThread)
					m_Thread.IsBackground = True
					m_Thread.Start()
				End If
			End Using
		Catch ex As Exception
			SPICommonSource.SPI_AssertErrAttach(ex, "", "")
			' A failure is always recorded but is rethrown only for jobs with ReturnLocks set;
			' otherwise the root continues without locking.
			If Root.Job.ReturnLocks Then
				Throw
			End If
		Finally
			' Also runs after the early return for a missing driver handle, when CmdBuffer is
			' still IntPtr.Zero.
			JrnlGlobals.g_cSPIW.SPI_MemoryFree(CmdBuffer)
			SPICommonSource.cSPI.MELRADEXExit(EnterId)
		End Try
	End Sub

	''' <summary>
	''' Sends DELRULE for the root's rule index and then removes every lock this job holds under the
	''' root, whether or not the driver call worked.
	''' </summary>
	Friend Sub LockingStopRoot(ByVal Root As RootPath)
		Dim EnterId As Integer
		Dim CmdBuffer As IntPtr = IntPtr.Zero
		Dim Cmd As SPIMFCmd
		Dim BytesReturned As Integer
		Try
			EnterId = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & ".LockingStopRoot", MELRADEXBase.EnterExitTraceLevels.Normal)
			' Roots whose ADDRULE failed or was never sent keep index -1 and skip the driver, but
			' the Finally block below still purges their locks.
			If Root.LockRuleIndex < 0 OrElse m_LockDriverHandle Is Nothing Then
				Return
			End If

			Cmd = New SPIMFCmd
			Cmd.AgentProcessID = Process.GetCurrentProcess().Id
			Cmd.bMonSubtree = True
			Cmd.Cmd = SPIMFCmd.CmdCodes.DELRULE
			Cmd.JobKey = Root.Job.JobKey
			Cmd.Length = Marshal.SizeOf(Cmd) + 8 + (Len(Root.Request.RootPath) + 1) * 2
			Cmd.MonRuleIdx = Root.LockRuleIndex
			Cmd.RelationId = Root.Request.RelationId
			Cmd.RetVal = 0
			Cmd.RootIndex = Root.Request.RootIndex
			Cmd.SessionThreadID = m_ThreadId
			If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
				SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(Cmd.ToString() & Environment.NewLine & "Path=" & Root.Request.RootPath, True, True)
			End If
			' Cleared before the send, so if the send throws (the error is swallowed below), a
			' later call returns early instead of sending DELRULE again.
			Root.LockRuleIndex = -1

			CmdBuffer = JrnlGlobals.g_cSPIW.SPI_MemoryAllocate(Cmd.Length)
			Marshal.StructureToPtr(Cmd, CmdBuffer, False)
			CopyMemoryString(CmdBuffer + Marshal.SizeOf(Cmd), Root.Request.RootPath, (Len(Root.Request.RootPath) + 1) * 2)

			Dim HResult As Integer
			SyncLock m_LockFilterSendMessage
				HResult = FilterSendMessage(m_LockDriverHandle, CmdBuffer, Cmd.Length, IntPtr.Zero, 0, BytesReturned)
			End SyncLock
			If HResult <> 0 Then
				Throw New MELRADEXException(SPICommonSource.cSPI, Nothing, If(HResult < 0, HResult, -HResult), String.Format("LockingStopRoot error from Locking driver for Command={2} for drive '{0}:' on {1}. ", Root.RootVolume.DriveLetter, MachineName.LocalMachine.DisplayName, Cmd.Cmd.ToString()), MELRADEXBase.EventSeverity.Severe, MELRADEXBase.EventCategory.FileLocking, "")
			End If

			Cmd = CType(Marshal.PtrToStructure(CmdBuffer, GetType(SPIMFCmd)), SPIMFCmd)
			If Cmd.RetVal <> 0 Then
				Throw New MELRADEXException(SPICommonSource.cSPI, Nothing, If(Cmd.RetVal < 0, Cmd.RetVal, -Cmd.RetVal), String.Format("LockingStopRoot error return code from Locking driver for Command={2} for drive '{0}:' on {1}. ", Root.RootVolume.DriveLetter, MachineName.LocalMachine.DisplayName, Cmd.Cmd.ToString()), MELRADEXBase.EventSeverity.Severe, MELRADEXBase.EventCategory.FileLocking, "")
			End If

			' Whatever MonRuleIdx value the driver writes back becomes the root's new index.
			Root.LockRuleIndex = Cmd.MonRuleIdx
		Catch ex As Exception
			' Errors are recorded and not rethrown; the lock purge in Finally still runs.
			SPICommonSource.SPI_AssertErrAttach(ex, "", "")
		Finally
			JrnlGlobals.g_cSPIW.SPI_MemoryFree(CmdBuffer)
			' Purging in Finally under the write lock keeps ActiveLocks and the master list in
			' step, even after an early return or a driver error.
			Using MELRADEXReaderWriterWait.CreateWriteLock(s_LockLockManager)
				Dim JobInfo As ActiveJob = Nothing
				If m_ActiveJobs.TryGetValue(Root.Job.JobKey, JobInfo) Then
					With JobInfo
						' Counting down means the index never points past the end after a Remove
						' shrinks the collection.
						For LockIdx As Integer = .ActiveLocks.Count - 1 To 0 Step -1
							' Values and Keys are read at the same index so the key removed
							' belongs to the lock just matched on RootIndex.
							Dim ExistingLock As LockStatus = .ActiveLocks.Values.ElementAtOrDefault(LockIdx)
							If ExistingLock.RootIndex = Root.Request.RootIndex Then
								Dim LockKey As String = .ActiveLocks.Keys.ElementAtOrDefault(LockIdx)
								.ActiveLocks.Remove(LockKey)
								RemoveLockFromMasterList(ExistingLock, JobInfo)
							End If
						Next
					End With
				End If
			End Using
			SPICommonSource.cSPI.MELRADEXExit(EnterId)
		End Try
	End Sub

	''' <summary>
	''' Removes the job's entry and releases each of its locks from the master list; an unknown job
	''' key does nothing. Errors are rethrown.
	''' </summary>
	Friend Sub LockingEndJob(ByVal Job As Job)
		Dim EnterId As Integer
		Dim JobInfo As ActiveJob
		Try
			EnterId = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & ".LockingEndJob", MELRADEXBase.EnterExitTraceLevels.Normal)
			Using MELRADEXReaderWriterWait.CreateWriteLock(s_LockLockManager)
				JobInfo = Nothing
				If Not m_ActiveJobs.TryGetValue(Job.JobKey, JobInfo) Then
					Return
				End If
				' The job is removed before its locks are released, and both happen under the same
				' write lock, so no reader sees a half-removed job.
				m_ActiveJobs.Remove(Job.JobKey)
				For Each ExistingLock As LockStatus In JobInfo.ActiveLocks.Values
					RemoveLockFromMasterList(ExistingLock, JobInfo)
				Next
			End Using
		Catch ex As Exception
			SPICommonSource.SPI_AssertErrAttach(ex, "", "")
			Throw
		Finally
			SPICommonSource.cSPI.MELRADEXExit(EnterId)
		End Try
	End Sub

	''' <summary>
	''' Attaches the filter to one drive and returns Nothing on success or when already attached.
	''' Failures are returned as an exception object, not thrown.
	''' </summary>
	Private Function AttachVolume(ByVal DriveLetter As String) As MELRADEXException
		Dim EnterId As Integer
		Dim Result As MELRADEXException = Nothing
		' Upper-casing makes "c" and "C" share one "C:" entry in m_VolumeLocks.
		DriveLetter = DriveLetter.ToUpperInvariant()
		' Volumes already recorded are skipped without calling the driver.
		If m_VolumeLocks.Contains(DriveLetter & ":") Then
			If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
				SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("Volume '{0}:' is already initialized for locking. ", DriveLetter), True, True)
			End If
		Else
			Try
				EnterId = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & ".AttachVolume " & DriveLetter, MELRADEXBase.EnterExitTraceLevels.Normal)
				If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
					SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("AttachVolume '{0}', m_LockDriverInstanceName={1}, InstanceAltitude={2}", DriveLetter & ":", m_LockDriverInstanceName, m_InstanceAltitude), True, True)
				End If
				Dim CreatedInstanceName As New StringBuilder(260)
				' The buffer size is in bytes for UTF-16 characters, so a capacity of 260 gives
				' 520.
				Dim HResult As Integer = FilterAttach(m_LockDriverName, DriveLetter & ":", m_LockDriverInstanceName, CreatedInstanceName.Capacity * 2, CreatedInstanceName)
				If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
					SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("FilterAttach HResult=0x{0:x}", HResult), True, True)
				End If
				' Only the 0 case and the two "already attached" codes add the drive to
				' m_VolumeLocks; every other code produces an exception to return.
				Select Case HResult
					Case &H80070032
						If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
							SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("ERROR_NOT_SUPPORTED", True, True)
						End If
						Result = New MELRADEXException(SPICommonSource.cSPI, Nothing, If(HResult < 0, HResult, -HResult), String.Format("ERROR_NOT_SUPPORTED while attaching the {0} driver, required for File Locking, on {1} for drive {2}:. ", m_LockDriverName, MachineName.LocalMachine.DisplayName, DriveLetter), MELRADEXBase.EventSeverity.Severe, MELRADEXBase.EventCategory.FileLocking, "")
					Case &H801F0010, &H801F0013
						Result = New MELRADEXException(SPICommonSource.cSPI, Nothing, If(HResult < 0, HResult, -HResult), String.Format(SPICommonSource.SPI_Msg(4906), m_LockDriverName, MachineName.LocalMachine.DisplayName, DriveLetter), MELRADEXBase.EventSeverity.Severe, MELRADEXBase.EventCategory.FileLocking, "")
					' These codes are treated as success and recorded, so later calls skip the
					' drive.
					Case &H801F0011, &H801F0012
						If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
							SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("HResult=0x{0:x} Already attached", HResult), True, True)
						End If
						m_VolumeLocks.Add(DriveLetter & ":")
					Case &H801F0014
						If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
							SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("ERROR_FLT_VOLUME_NOT_FOUND", True, True)
						End If
						Result = New MELRADEXException(SPICommonSource.cSPI, Nothing, If(HResult < 0, HResult, -HResult), String.Format("ERROR_FLT_VOLUME_NOT_FOUND while attaching the {0} driver, required for File Locking, on {1} for drive {2}:. ", m_LockDriverName, MachineName.LocalMachine.DisplayName, DriveLetter), MELRADEXBase.EventSeverity.Severe, MELRADEXBase.EventCategory.FileLocking, "")
					Case &H801F000F
						If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
							SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("ERROR_FLT_DO_NOT_ATTACH - Volume type not supported", True, True)
						End If
						Result = New MELRADEXException(SPICommonSource.cSPI, Nothing, If(HResult < 0, HResult, -HResult), String.Format("Cannot attaching the {0} driver, required for File Locking, on {1} for drive {2}: because the volume type is not supported. ", m_LockDriverName, MachineName.LocalMachine.DisplayName, DriveLetter), MELRADEXBase.EventSeverity.Severe, MELRADEXBase.EventCategory.FileLocking, "")
					Case 0
						m_VolumeLocks.Add(DriveLetter & ":")
						If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
							SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("Successfully attached {0}:. CreatedInstanceName={1}", DriveLetter, CreatedInstanceName.ToString()), True, True)
						End If
					Case Else
						Result = New MELRADEXException(SPICommonSource.cSPI, Nothing, If(HResult < 0, HResult, -HResult), String.Format(SPICommonSource.SPI_Msg(4906), m_LockDriverName, MachineName.LocalMachine.DisplayName, DriveLetter), MELRADEXBase.EventSeverity.Severe, MELRADEXBase.EventCategory.FileLocking, "")
				End Select
			Catch ex As MELRADEXException
				Result = ex
			Catch ex As Exception
				' Unexpected errors are wrapped with code 0 and an Internal category, so callers
				' always get a MELRADEXException back instead of a throw.
				Result = New MELRADEXException(SPICommonSource.cSPI, ex, 0, "", MELRADEXBase.EventSeverity.Severe, MELRADEXBase.EventCategory.Internal, "")
			Finally
				SPICommonSource.cSPI.MELRADEXExit(EnterId)
			End Try
		End If
		Return Result
	End Function

	''' <summary>
	''' Returns True only when every step succeeds, including AdjustTokenPrivileges leaving the last
	''' error at 0. Handled API failures are logged and return False; other exceptions are rethrown.
	''' </summary>
	Friend Shared Function EnablePrivilege(ByVal PrivilegeName As String) As Boolean
		Const TOKEN_ADJUST_PRIVILEGES_QUERY As Integer = &H28
		Const ERROR_NO_TOKEN As Integer = 1008
		Const SE_PRIVILEGE_ENABLED As Integer = 2
		Dim EnterId As Integer
		Dim TokenPrivileges As WinAPIs.TOKEN_PRIVILEGES
		Dim Result As Boolean
		Dim TokenHandle As IntPtr = IntPtr.Zero
		Result = False
		Try
			EnterId = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & ".EnablePrivilege", MELRADEXBase.EnterExitTraceLevels.Normal)
			Dim ErrorCode As Integer
			Dim ComputerName As String = MachineName.LocalMachine.ComputerName
			If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
				SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("Enabling privilege {0} on {1}", PrivilegeName, ComputerName), True, True)
			End If
			' The thread token is tried first, so an impersonating thread has the privilege
			' enabled on its own token.
			If Not WinAPIs.OpenThreadToken(WinAPIs.GetCurrentThread(), TOKEN_ADJUST_PRIVILEGES_QUERY, True, TokenHandle) Then
				ErrorCode = Marshal.GetLastWin32Error()
				' ERROR_NO_TOKEN means the thread has no token of its own; only that case falls
				' back to the process token.
				If ErrorCode <> ERROR_NO_TOKEN Then
					If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
						SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("OpentThreadToken error=0x{0:x} {1}", ErrorCode, SPIBaseW.DecodeAPIError(ErrorCode)), True, True)
					End If
					Return Result
				End If
				If Not WinAPIs.OpenProcessToken(Process.GetCurrentProcess().Handle, TOKEN_ADJUST_PRIVILEGES_QUERY, TokenHandle) Then
					ErrorCode = Marshal.GetLastWin32Error()
					If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
						SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("OpenProcessToken error=0x{0:x} {1}", ErrorCode, SPIBaseW.DecodeAPIError(ErrorCode)), True, True)
					End If
					Return Result
				End If
			End If
			' The LUID is written straight into the single-entry TOKEN_PRIVILEGES structure that
			' is passed to AdjustTokenPrivileges.
			If Not WinAPIs.LookupPrivilegeValue(ComputerName, PrivilegeName, TokenPrivileges.TheLuid) Then
				ErrorCode = Marshal.GetLastWin32Error()
				If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
					SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("LookupPrivilegeValue error={0:x} {1}", ErrorCode, SPIBaseW.DecodeAPIError(ErrorCode)), True, True)
				End If
				Return Result
			End If
			TokenPrivileges.PrivilegeCount = 1
			TokenPrivileges.Attributes = SE_PRIVILEGE_ENABLED
			' AdjustTokenPrivileges can return success yet set ERROR_NOT_ALL_ASSIGNED when the
			' privilege isn't held. Clearing the error first makes the code read afterwards, not
			' the return value, decide the result.
			WinAPIs.SetLastError(0)
			WinAPIs.AdjustTokenPrivileges(TokenHandle, False, TokenPrivileges, 0, IntPtr.Zero, IntPtr.Zero)
			ErrorCode = Marshal.GetLastWin32Error()
			If ErrorCode <> 0 Then
				If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
					SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("AdjustTokenPrivileges error=0x{0:x} {1}", ErrorCode, SPIBaseW.DecodeAPIError(ErrorCode)), True, True)
				End If
				Return Result
			End If
			Result = True
		Catch ex As Exception
			SPICommonSource.SPI_AssertNotify(ex, "", "")
			Throw
		Finally
			' Whichever token was opened is closed on every exit path.
			If TokenHandle <> IntPtr.Zero Then
				WinAPIs.CloseHandle(TokenHandle)
			End If
			SPICommonSource.cSPI.MELRADEXExit(EnterId)
		End Try
		Return Result
	End Function

	''' <summary>
	''' Chooses the reply to a lock request. With a master item whose ComputerName is set, the reply
	''' is AllowOpen for a locked path and DenyOpen otherwise. In every other case it is AllowLock
	''' when the new event names an owner, else AllowOpen.
	''' </summary>
	Private Function ProcessLocalLockList(ByVal NewLockEvent As LockStatus, ByVal ActiveJob As ActiveJob, ByVal ExistingMasterLockItem As MasterLockItem, ByVal FullPathUpper As String) As MELRADEXFltMsg.LockRequestReplies
		Dim Reply As MELRADEXFltMsg.LockRequestReplies = MELRADEXFltMsg.LockRequestReplies.AllowOpen
		If ExistingMasterLockItem IsNot Nothing Then
			With ExistingMasterLockItem.LockStatus
				If Len(.ComputerName) > 0 Then
					' For a locked path only the lock's test time is updated; the request is
					' allowed and no owner is recorded.
					If ExistingMasterLockItem.IsLockedPath Then
						UpdateLockTestTime(ActiveJob, ExistingMasterLockItem.LockStatus, False)
						Return MELRADEXFltMsg.LockRequestReplies.AllowOpen
					End If
					' BlockedUsers collects each denied owner once; New String(0) makes a
					' one-element array.
					If .BlockedUsers Is Nothing Then
						.BlockedUsers = New String(0) {}
						.BlockedUsers(0) = NewLockEvent.LockOwner
					ElseIf Not .BlockedUsers.Contains(NewLockEvent.LockOwner) Then
						' ReDim takes an upper bound, so a length of 2 becomes 3 and the new owner
						' goes in index 2.
						ReDim Preserve .BlockedUsers(.BlockedUsers.Length)
						.BlockedUsers(.BlockedUsers.Length - 1) = NewLockEvent.LockOwner
					End If
					Reply = MELRADEXFltMsg.LockRequestReplies.DenyOpen
				ElseIf Len(NewLockEvent.LockOwner) > 0 Then
					Reply = MELRADEXFltMsg.LockRequestReplies.AllowLock
				End If
			End With
		ElseIf Len(NewLockEvent.LockOwner) > 0 Then
			Reply = MELRADEXFltMsg.LockRequestReplies.AllowLock
		End If
		Return Reply
	End Function

	''' <summary>
	''' Returns True when the closed file matches a lock held for the same relation and root. A
	''' still-locked entry gets its close test brought forward to 3 seconds from now.
	''' </summary>
	Friend Function LockingProcessCloseJrnlEntry(ByVal MonEvent As MonitorEvent, ByVal Root As RootPath) As Boolean
		Dim Result As Boolean = False
		Dim JobInfo As ActiveJob = Nothing
		Using MELRADEXReaderWriterWait.CreateWriteLock(s_LockLockManager)
			If m_ActiveJobs.TryGetValue(Root.Job.JobKey, JobInfo) Then
				Dim LockKey As String
				Dim ExistingLock As LockStatus
				With MonEvent
					' The key is the RelationId followed by the path after the root, in upper
					' case. For root "C:\DATA\" (length 8) and file "C:\Data\Sub\a.txt", relation
					' 12 gives "12\SUB\A.TXT".
					LockKey = CStr(.RelationId) & (.Subfolder & .FileName).Substring(Root.RootPathUpper.Length - 1).ToUpperInvariant()
				End With
				ExistingLock = Nothing
				If JobInfo.ActiveLocks.TryGetValue(LockKey, ExistingLock) Then
					' A key match from another relation or root leaves the lock alone and returns
					' False.
					If ExistingLock.RelationId <> Root.Request.RelationId OrElse ExistingLock.RootIndex <> Root.Request.RootIndex Then
						Return Result
					End If
					Result = True
					' Entries already flagged Unlocked are still reported as True but are not
					' rescheduled.
					If (ExistingLock.Flags And LockStatus.LockStatus_Flags.Unlocked) = 0 Then
						With ExistingLock
							.Flags = .Flags Or LockStatus.LockStatus_Flags.CloseTestPending
							.NextLockTestTime = DateTime.UtcNow.AddSeconds(3)
						End With
						' The new NextLockTestTime is set on the entry before UpdateLockTestTime
						' is called with it.
						UpdateLockTestTime(JobInfo, ExistingLock, True)
						If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
							SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("Close test expedited for locked file. Key={0}", LockKey), True, True)
						End If
						' Signals the job's RequestPending event once the close test is queued.
						Root.Job.RequestPending.Set()
					End If
				End If
			End If
		End Using
		Return Result
	End Function

	''' <summary>
	''' Guid.Empty returns the total across all jobs; an unknown job key returns 0. The same rule
	''' holds for the two properties below.
	''' </summary>
	Default Friend ReadOnly Property LockRecordsProcessed(ByVal JobKey As Guid) As Long
		Get
			Using MELRADEXReaderWriterWait.CreateReadLock(s_LockLockManager)
				If JobKey = Guid.Empty Then
					Return m_LockRecordsProcessed
				End If
				Dim JobInfo As ActiveJob = Nothing
				If m_ActiveJobs.TryGetValue(JobKey, JobInfo) Then
					Return JobInfo.LockRecordsProcessed
				End If
				Return 0
			End Using
		End Get
	End Property

	Friend ReadOnly Property LocksCreated(ByVal JobKey As Guid) As Long
		Get
			Using MELRADEXReaderWriterWait.CreateReadLock(s_LockLockManager)
				If JobKey = Guid.Empty Then
					Return m_LocksCreated
				End If
				Dim JobInfo As ActiveJob = Nothing
				If m_ActiveJobs.TryGetValue(JobKey, JobInfo) Then
					Return JobInfo.LocksCreated
				End If
				Return 0
			End Using
		End Get
	End Property

	Friend ReadOnly Property LockBlockedOpens(ByVal JobKey As Guid) As Long
		Get
			Using MELRADEXReaderWriterWait.CreateReadLock(s_LockLockManager)
				If JobKey = Guid.Empty Then
					Return m_LockBlockedOpens
				End If
				Dim JobInfo As ActiveJob = Nothing
				If m_ActiveJobs.TryGetValue(JobKey, JobInfo) Then
					Return JobInfo.LockBlockedOpens
				End If
				Return 0
			End Using
		End Get
	End Property

	''' <summary>
	''' Returns the NextLockTestTime of the first entry in the job's LocksToTest. It returns
	''' DBDateZero when the job is unknown, has no active locks or tests, or that time is
	''' DBDateSafeMax.
	''' </summary>
	Friend Function NextLockTestTime(ByVal JobKey As Guid, ByRef NumActiveLockTests As Integer, ByRef NumLocksToTest As Integer) As DateTime
		Dim Result As DateTime = MELRADEXBase.DBDateZero
		Using MELRADEXReaderWriterWait.CreateReadLock(s_LockLockManager)
			' The active-test count is filled in even when the job key is unknown.
			NumActiveLockTests = m_NumActiveLockTests
			Dim JobInfo As ActiveJob = Nothing
			If m_ActiveJobs.TryGetValue(JobKey, JobInfo) Then
				NumLocksToTest = JobInfo.LocksToTest.Count
				If JobInfo.ActiveLocks.Count > 0 AndAlso JobInfo.LocksToTest.Count > 0 Then
					Result = JobInfo.LocksToTest.First.Value.NextLockTestTime
					' DBDateSafeMax is reported as DBDateZero, the same value used when nothing is
					' scheduled.
					If Result = MELRADEXBase.DBDateSafeMax Then
						Result = MELRADEXBase.DBDateZero
					End If
				End If
			Else
				NumLocksToTest = 0
			End If
		End Using
		Return Result
	End Function
End Class
