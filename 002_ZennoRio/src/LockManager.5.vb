' Keeps the per-job lock bookkeeping for replicated roots consistent. A lock is recorded once per
' matching root path in m_MasterLockList, keyed by the upper-cased full path. Locks held by this
' service are queued in a per-job list ordered by next test time. For roots other than the one a
' lock came from, read handles are opened on the folder and optionally the file, so others cannot
' rename or delete them. AddLockToMasterList and RemoveLockFromMasterList drive UpdateFolderHandle
' and the test list. The private helpers take no lock themselves, while the Friend entry points
' take s_LockLockManager around their work.
#Region "Imports"
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports Microsoft.Win32.SafeHandles
Imports ZendaTec
Imports LandaRia
Imports SPIStdBaseWLib
Imports ElvaVo
#End Region

Partial Friend Class LockManager : Implements IDisposable
#Region "Classes and Structs"
	''' <summary>Used to determine after which root path an item was locked (used only when not locked by primary).</summary>
	Private Class MasterLockItem
		''' <summary>
		''' Set only when a new entry is created: true when the root path's RootIndex equals the
		''' lock's RootIndex, false for replica roots; a later add for the same path leaves it
		''' unchanged.
		''' </summary>
		Public Property IsLockedPath As Boolean
		''' <summary>
		''' Replaced in place when AddLockToMasterList meets an existing entry for the same full
		''' path.
		''' </summary>
		Public LockStatus As LockStatus
		Public Overrides Function ToString() As String
			Return $"MasterLockItem IsLockedPath={IsLockedPath}{Environment.NewLine}{LockStatus.ToString()}"
		End Function
	End Class
	''' <summary>Open handle to a folder.</summary>
	''' <remarks>Used to protect folders which are locked against renames, deletions, and verifies.</remarks>
	Private Class FolderLock
		''' <summary>
		''' Folder handle shared for read and write but not delete, so while it is open the folder
		''' cannot be renamed or deleted through other handles; set to Nothing once disposed.
		''' </summary>
		Public Property ParentFolderHandle As SafeFileHandle
		''' <summary>
		''' File name to file handle; a value may be Nothing when no file handle was opened, and the
		''' key "\" marks a subfolder lock on the folder itself. Keys come from upper-cased paths,
		''' so ordinal comparison is enough.
		''' </summary>
		Public Property LockKeysInFolder As New Dictionary(Of String, SafeFileHandle)(32, StringComparer.Ordinal)
	End Class
	''' <summary>
	''' Per-job state, looked up in m_ActiveJobs by the job's JobKey.
	''' </summary>
	Private Class ActiveJob
		Public Property Job As Job
		''' <summary>
		''' Keyed by RelationId followed by the upper-cased subfolder and file name, the same key
		''' UpdateFolderLock builds.
		''' </summary>
		Public Property ActiveLocks As New Dictionary(Of String, LockStatus)(256, StringComparer.Ordinal)
		''' <summary>
		''' May be Nothing; when present, each lock queued by AddToLockListToSend has its key
		''' removed from this set.
		''' </summary>
		Public Property OldLockKeys As HashSet(Of String)
		''' <summary>
		''' Kept in ascending NextLockTestTime order by UpdateLockTestTime; each LockStatus keeps
		''' its own node so it can be removed in constant time.
		''' </summary>
		Public Property LocksToTest As New LinkedList(Of LockStatus)
		''' <summary>
		''' Each job starts with a list carrying a freshly generated RequestId.
		''' </summary>
		Public Property LockListToSend As New LockList With {
			.RequestId = Guid.NewGuid()
		}
		Public Property DriverTraceRequested As Boolean
		Public Property LockRecordsProcessed As Long
		Public Property LocksCreated As Long
		Public Property LockBlockedOpens As Long
	End Class
	#Region "Structs"
	'http://msdn.microsoft.com/en-us/library/Aa364482
	<StructLayout(LayoutKind.Explicit, CharSet:=CharSet.Unicode)> Private Structure WNODE_HEADER
		'ULONG BufferSize; // Size of entire buffer inclusive of this ULONG
		<FieldOffset(0)> Public BufferSize As Integer
		'ULONG ProviderId; // Provider Id of driver returning this buffer
		<FieldOffset(4)> Public ProviderId As Integer
		'union
		'{
		'  ULONG HistoricalContext; // Logger use
		<FieldOffset(8)> Public HistoricalContext As Long
		'      struct
		'      {
		'          ULONG Version;  // Reserved
		'          ULONG Linkage;  // Linkage field reserved for WMI
		'      };
		'  };
		'  union
		'  {
		'      HANDLE KernelHandle; // Kernel Handle for handle based IOCTLs
		<FieldOffset(16)> Public KernelHandle As IntPtr
		'      LARGE_INTEGER TimeStamp; // Timestamp as returned in units of 100ns
		<FieldOffset(16)> Public TimeStamp As Long
		'                              // since 1/1/1601
		'  } DUMMYUNIONNAME;
		'  GUID Guid;  // Guid for data block returned with results
		<FieldOffset(24)> Public Guid As Guid
		'  ULONG ClientContext;
		<FieldOffset(40)> Public ClientContext As Integer
		'  ULONG Flags; // Flags, see below
		<FieldOffset(44)> Public Flags As Integer
		'} WNODE_HEADER;
		Public Overrides Function ToString() As String
			' Dumps the header on two lines; ProviderId and KernelHandle are not printed, and
			' because KernelHandle shares offset 16 with TimeStamp, the TimeStamp value shows
			' those same bytes.
			Dim sb As New StringBuilder(2048)
			sb.AppendFormat("WNODE_HEADER BufferSize={0:n0}", BufferSize)
			sb.AppendFormat(", HistoricalContext=0x{0:x}", HistoricalContext)
			sb.AppendFormat(", TimeStamp=0x{0:x}", TimeStamp)
			sb.Append(Environment.NewLine)
			sb.AppendFormat("Guid={0}", Guid.ToString)
			sb.AppendFormat(", ClientContext={0:n0}", ClientContext)
			sb.AppendFormat(", Flags=0x{0:x}", Flags)
			Dim s As String = sb.ToString
			Return s
		End Function
	End Structure

	#End Region
#End Region

	''' <summary>
	''' Keyed by the folder part of a locked path, or by the full path itself for subfolder locks;
	''' entries exist only while their folder handle opened successfully.
	''' </summary>
	Private m_FolderLockList As Dictionary(Of String, FolderLock)

#Region "Lock Test List"
	''' <summary>
	''' Keeps last lock test time updated and in asc time order.
	''' </summary>
	''' <param name="ActiveJob">Provide if calling and not already in a m_ActiveJobs.TryGetValue(.Job.JobKey, ActiveJob) else NOTHING</param>
	''' <param name="LockItem"></param>
	''' <param name="SortIntoList">Anytime it is added to list after start of lock refresh just append to end of list</param>
	''' <remarks>
	''' </remarks>
	Private Sub UpdateLockTestTime(ActiveJob As ActiveJob, LockItem As LockStatus, SortIntoList As Boolean)
		' A job must be found when none is given or when the lock's node belongs to a different
		' job, because the node can only be removed from the list that owns it.
		If ActiveJob Is Nothing OrElse (LockItem.ActiveJobKeyForLockTestNode <> Guid.Empty AndAlso
		 LockItem.ActiveJobKeyForLockTestNode <> ActiveJob.Job.JobKey) Then
			' If the owning job is gone, its node references are stale, so they are cleared and
			' the lock is not re-queued.
			If Not m_ActiveJobs.TryGetValue(LockItem.ActiveJobKeyForLockTestNode, ActiveJob) Then
				If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"UpdateLockTestTime ActiveJobKeyForLockTestNode={LockItem.ActiveJobKeyForLockTestNode} was not found. ", True, True)
				'Drop the invalid values
				LockItem.LockTestNode = Nothing : LockItem.ActiveJobKeyForLockTestNode = Guid.Empty
				Exit Sub
			End If
		End If
		' The old node is always removed first, so a lock never appears twice; a failed removal is
		' reported and the references are still cleared.
		If LockItem.LockTestNode IsNot Nothing Then
			If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Removing LockId={LockItem.LockId} from LocksToTest for ActiveJobKeyForLockTestNode={LockItem.ActiveJobKeyForLockTestNode}", True, True)
			Try
				ActiveJob.LocksToTest.Remove(LockItem.LockTestNode)
			Catch ex As Exception
				SPI_AssertErrAttach(ex, "", "")
			End Try
			LockItem.LockTestNode = Nothing : LockItem.ActiveJobKeyForLockTestNode = Guid.Empty
		End If
		With LockItem
			' Only locks this service holds itself, flagged LockItem and not Unlocked, go back
			' into the list; any other lock just stays out after its removal above.
			If .LockingServiceSID = m_LocalComputerUpper AndAlso (.Flags And LockStatus.LockStatus_Flags.LockItem) <> 0 AndAlso (.Flags And LockStatus.LockStatus_Flags.Unlocked) = 0 Then
				LockItem.ActiveJobKeyForLockTestNode = ActiveJob.Job.JobKey
				If Not SortIntoList Then
					' Append path: the next test is 10 seconds from now and the lock goes last,
					' which keeps the ascending order only while existing entries are due no later
					' than that.
					LockItem.NextLockTestTime = Date.UtcNow.AddSeconds(10)
					LockItem.LockTestNode = ActiveJob.LocksToTest.AddLast(LockItem)
					If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Added to end of LocksToTest: " & Environment.NewLine & LockItem.ToString(), True, True)
				Else
					' Sort path keeps the lock's existing NextLockTestTime and skips entries due
					' at the same time or earlier. For example, with times 5, 10, 10, 20 a lock
					' due at 10 is inserted before 20, after the equal entries.
					Dim CurLock As LinkedListNode(Of LockStatus) = ActiveJob.LocksToTest.First
					While CurLock IsNot Nothing AndAlso CurLock.Value.NextLockTestTime <= LockItem.NextLockTestTime : CurLock = CurLock.Next
					End While
					If CurLock Is Nothing Then
						LockItem.LockTestNode = ActiveJob.LocksToTest.AddLast(LockItem)
					Else
						LockItem.LockTestNode = ActiveJob.LocksToTest.AddBefore(CurLock, LockItem)
					End If
					If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Sorted into LocksToTest: " & Environment.NewLine & LockItem.ToString(), True, True)
				End If
			End If
		End With
	End Sub
	''' <summary>
	''' Takes a lock out of its job's test list without re-adding it; unlike UpdateLockTestTime, a
	''' failing Remove is not caught here.
	''' </summary>
	Private Sub RemoveLockToTest(LockItem As LockStatus)
		If LockItem.ActiveJobKeyForLockTestNode <> Guid.Empty Then
			Dim ActiveJob As ActiveJob = Nothing
			If Not m_ActiveJobs.TryGetValue(LockItem.ActiveJobKeyForLockTestNode, ActiveJob) Then
				If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"RemoveLockToTest failed to find JobKey={LockItem.ActiveJobKeyForLockTestNode}", True, True)
				LockItem.LockTestNode = Nothing : LockItem.ActiveJobKeyForLockTestNode = Guid.Empty
				Exit Sub
			End If
			If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Removing LockId={LockItem.LockId} from LocksToTest for ActiveJobKeyForLockTestNode={LockItem.ActiveJobKeyForLockTestNode}", True, True)
			ActiveJob.LocksToTest.Remove(LockItem.LockTestNode)
			LockItem.LockTestNode = Nothing : LockItem.ActiveJobKeyForLockTestNode = Guid.Empty
		End If
	End Sub
#End Region

	''' <summary>Add item to master list and update folder handle.</summary>
	''' <param name="NewLockItem">So if more than one root path matches can pass by value.</param>
	''' <remarks></remarks>
	Private Sub AddLockToMasterList(NewLockItem As LockStatus, ActiveJob As ActiveJob)
		' One master entry per root path of the job with the lock's RelationId. For example, roots
		' 0 and 1 sharing a relation with a lock from root 0 give two entries: root 0 with
		' IsLockedPath true, and root 1 with IsLockedPath false plus folder handles.
		For Each sjrpItem As RootPath In ActiveJob.Job.RootPaths
			If sjrpItem.Request.RelationId = NewLockItem.RelationId Then
				Dim FullPathUpper As String = (sjrpItem.FullRootPath & NewLockItem.Folder & NewLockItem.FileName).ToUpperInvariant()
				Dim ExistingMasterLock As MasterLockItem = Nothing
				If m_MasterLockList.TryGetValue(FullPathUpper, ExistingMasterLock) Then
					If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"MasterLockList already contains FullPath={FullPathUpper}{Environment.NewLine}RootIndex={sjrpItem.Request.RootIndex}, FullRootPath={sjrpItem.FullRootPath}, LockItem.RootIndex={NewLockItem.RootIndex}{Environment.NewLine}ExistingEntry: {ExistingMasterLock.ToString()}", True, True)
					' On a duplicate path only the LockStatus is swapped; IsLockedPath and any
					' folder handles stay as first set.
					ExistingMasterLock.LockStatus = NewLockItem
				Else
					' The RelationId test is already true from the enclosing If, so IsLockedPath
					' reduces to RootIndex equality.
					Dim MLI As New MasterLockItem With {
						.IsLockedPath = sjrpItem.Request.RelationId = NewLockItem.RelationId AndAlso sjrpItem.Request.RootIndex = NewLockItem.RootIndex, .LockStatus = NewLockItem}
					m_MasterLockList.Add(FullPathUpper, MLI)
					If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Added to MasterLockList FullPath={FullPathUpper}, IsLockedPath={MLI.IsLockedPath}, m_MasterLockList.Count={m_MasterLockList.Count:n0}", True, True)
					' Handles are opened only on replica paths, never on the root the lock was
					' taken on.
					If NewLockItem.RootIndex <> sjrpItem.Request.RootIndex Then
						UpdateFolderHandle(FullPathUpper, NewLockItem)
					End If
				End If
			End If
		Next
	End Sub
	''' <summary>Remove a lock from the master list.</summary>
	''' <param name="LockItem"></param>
	''' <remarks>Used for both unlock of editing locks and locked items</remarks>
	Private Sub RemoveLockFromMasterList(LockItem As LockStatus, ActiveJob As ActiveJob)
		' An empty ComputerName is what UpdateFolderHandle treats as a release, so it must be
		' cleared before the loop calls it.
		LockItem.ComputerName = ""
		For Each sjrpItem As RootPath In ActiveJob.Job.RootPaths
			If sjrpItem.Request.RelationId = LockItem.RelationId Then
				Dim FullPathUpper As String = (sjrpItem.FullRootPath & LockItem.Folder & LockItem.FileName).ToUpperInvariant()
				If m_MasterLockList.Remove(FullPathUpper) Then
					If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Removed from MasterLockList FullPath={FullPathUpper}" & Environment.NewLine & LockItem.ToString(), True, True)
					' Runs on each removed path, but the first call clears
					' ActiveJobKeyForLockTestNode, so later calls do nothing.
					RemoveLockToTest(LockItem)
					' The altered-by owner is saved only for the root the lock originated from and
					' only when an owner is set.
					If Len(LockItem.LockOwner) > 0 AndAlso LockItem.RootIndex = sjrpItem.Request.RootIndex Then
						ActiveJob.Job.SaveAlteredBy(FullPathUpper, LockItem.LockOwner)
					End If
					' Called for every removed path, including the originating root; the release
					' branch does nothing when no folder entry exists.
					UpdateFolderHandle(FullPathUpper, LockItem)
				End If
			End If
		Next
	End Sub
	''' <summary>Get the CreateFile status of the folder for the specified path.</summary>
	''' <remarks>Replicated folders are locked at the folder level to prevent renaming or deletion while others are copying files out.</remarks>
	Private Sub UpdateFolderHandle(FullPathUpper As String, LockEvent As LockStatus)
		' Splits the upper-cased path into folder and file name, which are the two keys into
		' m_FolderLockList and LockKeysInFolder.
		Dim FolderPath As String = cSPI.MELRADEX_GetDirFromPath(FullPathUpper, False)
		' A bare drive such as "C:" (two characters, colon second) is skipped, so no handle is
		' ever held on a drive root.
		If Len(FolderPath) = 2 AndAlso FolderPath.Substring(1, 1) = ":" Then Exit Sub
		Dim FileName As String = cSPI.MELRADEX_GetFileFromPath(FullPathUpper)
		Dim FL As FolderLock = Nothing
		m_FolderLockList.TryGetValue(FolderPath, FL)
		' An empty ComputerName means release; anything else means acquire.
		If Len(LockEvent.ComputerName) = 0 Then
			If FL IsNot Nothing Then
				Dim sfh As SafeFileHandle = Nothing
				' Dispose the file handle if one was opened, then drop the key whether or not it
				' had a handle.
				If FL.LockKeysInFolder.TryGetValue(FileName, sfh) Then
					If sfh IsNot Nothing Then
						If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Releasing file handle on {FullPathUpper}", True, True)
						sfh.Dispose() : sfh = Nothing
					End If
					FL.LockKeysInFolder.Remove(FileName)
				End If
				' When the last key in a folder goes, the folder handle is closed and the folder
				' entry removed, so handle lifetime follows the key count.
				If FL.LockKeysInFolder.Count = 0 Then
					If FL.ParentFolderHandle IsNot Nothing Then
						If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Releasing folder handle on: {FolderPath}", True, True)
						FL.ParentFolderHandle.Dispose() : FL.ParentFolderHandle = Nothing
					End If
					m_FolderLockList.Remove(FolderPath)
				Else
					If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"{FL.LockKeysInFolder.Count:n0} files remain locked within folder={FolderPath}", True, True)
				End If
			End If
		Else
			' Locks taken by this service never get protective handles.
			If LockEvent.LockingServiceSID = m_LocalComputerUpper Then Exit Sub
			If FL Is Nothing Then
				FL = New FolderLock
				If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Opening folder handle on: {FolderPath}", True, True)
				' Read access with read and write sharing but no delete sharing, so other
				' processes can keep working inside the folder but cannot rename or delete it.
				FL.ParentFolderHandle = WinAPIs.CreateFile(FolderPath, MELRADEXEnums.AccessFlags.GENERIC_READ, MELRADEXEnums.ShareFlags.FILE_SHARE_READ Or MELRADEXEnums.ShareFlags.FILE_SHARE_WRITE, IntPtr.Zero, CType(MELRADEXEnums.CreationFlags.OPEN_EXISTING, MELRADEXEnums.CreationFlags), &H2000010, IntPtr.Zero)
				' On failure FL is not registered, so keys added to it below are discarded when
				' the method returns.
				If FL.ParentFolderHandle.IsInvalid Then
					Dim LastError As Int32 = Marshal.GetLastWin32Error()
					'File not found
					'Path not found
					If (LastError = 2 OrElse LastError = 3) AndAlso LockEvent.ComputerName.ToUpperInvariant() = MachineName.LocalMachine.ComputerNameUpper Then
						'The other service may have released a lock or deleted the file
					ElseIf cSPI.cMELRADEXLog.LogIsActive Then
						' The exception is only constructed, and only when logging is active;
						' nothing is thrown and the method carries on.
						Dim SPIex As New MELRADEXException(cSPI, "UpdateFolderHandle failed to open handle. ", -LastError)
					End If
				Else
					m_FolderLockList.Add(FolderPath, FL)
				End If
			End If
			' At most one key per file, so a repeated acquire for the same file opens nothing new.
			If Not FL.LockKeysInFolder.ContainsKey(FileName) Then
				'PERF: Create file handle for read sharing on source file to prevent deletion of file (would need to add code to reopen file and replace all other sync processes)
				Dim sfh As SafeFileHandle = Nothing
				' File handles are opened only for plain file locks and only when
				' OpenHandlesOnLockedReplicaFiles is on; read-only sharing lets others read the
				' file but not write or delete it.
				If (LockEvent.Flags And LockStatus.LockStatus_Flags.LockSubfolders) = 0 AndAlso OpenHandlesOnLockedReplicaFiles Then
					sfh = WinAPIs.CreateFile(FullPathUpper, MELRADEXEnums.AccessFlags.GENERIC_READ, MELRADEXEnums.ShareFlags.FILE_SHARE_READ, IntPtr.Zero,
				  CType(MELRADEXEnums.CreationFlags.OPEN_EXISTING, MELRADEXEnums.CreationFlags), &H2000000, IntPtr.Zero)
					' A failed open is stored as Nothing; the key is still added so the folder
					' keeps counting the file.
					If sfh.IsInvalid Then
						sfh = Nothing
					ElseIf cSPI.cMELRADEXLog.LogIsActive Then
						cSPI.cMELRADEXLog.InsertMsg($"Created file handle for {FullPathUpper}", True, True)
					End If
				End If
				' If the folder was never registered, the file handle is closed immediately so
				' nothing stays open outside the tracked lists.
				If sfh IsNot Nothing AndAlso Not m_FolderLockList.ContainsKey(FolderPath) Then
					sfh.Dispose() : sfh = Nothing
				End If
				FL.LockKeysInFolder.Add(FileName, sfh)
			End If
		End If
		' Subfolder locks also take a separate entry keyed by the full path itself with the pseudo
		' file name "\"; this runs on both acquire and release, after the parent folder has been
		' handled.
		If (LockEvent.Flags And LockStatus.LockStatus_Flags.LockSubfolders) <> 0 Then
			FolderPath = FullPathUpper
			FileName = "\"
			FL = Nothing
			m_FolderLockList.TryGetValue(FolderPath, FL)
			If Len(LockEvent.ComputerName) = 0 Then
				If FL IsNot Nothing Then
					' The "\" key always holds Nothing, so removing it needs no Dispose.
					FL.LockKeysInFolder.Remove(FileName)
					If FL.LockKeysInFolder.Count = 0 Then
						If FL.ParentFolderHandle IsNot Nothing Then
							If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Releasing folder lock handle on: {FolderPath}", True, True)
							FL.ParentFolderHandle.Dispose() : FL.ParentFolderHandle = Nothing
						End If
						m_FolderLockList.Remove(FolderPath)
					ElseIf cSPI.cMELRADEXLog.LogIsActive Then
						cSPI.cMELRADEXLog.InsertMsg($"{FL.LockKeysInFolder.Count:n0} files remain locked within folder={FolderPath}", True, True)
					End If
				End If
			Else
				If FL Is Nothing Then
					FL = New FolderLock
					If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Opening folder lock handle on: {FolderPath}", True, True)
					FL.ParentFolderHandle = WinAPIs.CreateFile(FolderPath, MELRADEXEnums.AccessFlags.GENERIC_READ, MELRADEXEnums.ShareFlags.FILE_SHARE_READ Or MELRADEXEnums.ShareFlags.FILE_SHARE_WRITE, IntPtr.Zero, CType(MELRADEXEnums.CreationFlags.OPEN_EXISTING, MELRADEXEnums.CreationFlags), &H2000010, IntPtr.Zero)
					If FL.ParentFolderHandle.IsInvalid Then
						If cSPI.cMELRADEXLog.LogIsActive Then
							' As above, the exception is built only when logging is active and is
							' not thrown.
							Dim SPIex As New MELRADEXException(cSPI, "Folder lock failed. ", -Marshal.GetLastWin32Error())
						End If
					Else
						m_FolderLockList.Add(FolderPath, FL)
					End If
				End If
				If Not FL.LockKeysInFolder.ContainsKey(FileName) Then
					' Placeholder key with no file handle; it only keeps the folder entry alive.
					FL.LockKeysInFolder.Add(FileName, Nothing)
				End If
			End If
		End If
	End Sub
	''' <summary>Get  which allows the other driver to test if all other locks can be released.</summary>
	''' <remarks>Replicated folders are locked at the folder level to prevent renaming or deletion while others are copying files out.</remarks>
	Friend Sub UpdateFolderLock(Root As RootPath, MonEvent As MonitorEvent)
		' The write lock covers the lookup and handle changes, since UpdateFolderHandle takes no
		' lock.
		Using MELRADEXReaderWriterWait.CreateWriteLock(s_LockLockManager)
			Dim ActiveJob As ActiveJob = Nothing
			If Not m_ActiveJobs.TryGetValue(Root.Job.JobKey, ActiveJob) Then
				Exit Sub
			End If
			Dim FullPathUpper As String
			With MonEvent
				' Builds the ActiveLocks key from the event: RelationId followed by the
				' upper-cased subfolder and file name.
				FullPathUpper = .RelationId & (.Subfolder & .FileName).ToUpperInvariant()
			End With

			Dim LockItem As LockStatus = Nothing
			If Not ActiveJob.ActiveLocks.TryGetValue(FullPathUpper, LockItem) Then Exit Sub
			' Handles are refreshed only when the event's root is a replica of the lock's origin
			' root.
			If LockItem.RootIndex <> Root.Request.RootIndex Then
				Dim FullPathUpper2 As String = (Root.FullRootPath & LockItem.Folder & LockItem.FileName).ToUpperInvariant()
				UpdateFolderHandle(FullPathUpper2, LockItem)
			End If
		End Using
	End Sub
	''' <summary>
	''' Returns the lock owner recorded in the master list, or an empty string when the path is
	''' unknown or has no owner; the caller must pass the path already upper-cased.
	''' </summary>
	Friend Function GetFileAlteredBy(FullPathUpper As String) As String
		Dim rv As String = ""
		Using MELRADEXReaderWriterWait.CreateReadLock(s_LockLockManager)
			Dim ML As MasterLockItem = Nothing
			If m_MasterLockList.TryGetValue(FullPathUpper, ML) Then
				If Len(ML.LockStatus.LockOwner) > 0 Then rv = ML.LockStatus.LockOwner
			End If
		End Using
		Return rv
	End Function
	Friend Sub ReleaseDestinationFileLock(FullPathUpper As String)
		' Does nothing unless file handles are being opened at all.
		If OpenHandlesOnLockedReplicaFiles Then
			Dim ModName As String = ModuleName & "." & MethodInfo.GetCurrentMethod.Name, iEnter As Integer
			Try
				iEnter = cSPI.MELRADEXEnter(ModName, MELRADEXBase.EnterExitTraceLevels.ProcessLockItem)
				Using MELRADEXReaderWriterWait.CreateWriteLock(s_LockLockManager)
					Dim FolderPath As String = cSPI.MELRADEX_GetDirFromPath(FullPathUpper, False)
					' Exiting inside Using and Try still releases the write lock and runs
					' MELRADEXExit in Finally.
					If FolderPath = "\" Then
						Exit Sub
					End If
					Dim FileName As String = cSPI.MELRADEX_GetFileFromPath(FullPathUpper)
					Dim FL As FolderLock = Nothing
					If m_FolderLockList.TryGetValue(FolderPath, FL) Then
						Dim sfh As SafeFileHandle = Nothing
						If FL.LockKeysInFolder.TryGetValue(FileName, sfh) AndAlso sfh IsNot Nothing Then
							If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Releasing file handle on {FullPathUpper}", True, True)
							sfh.Dispose() : sfh = Nothing
							' The key stays with a Nothing value, so the folder handle remains
							' open and the file still counts until RemoveLockFromMasterList
							' releases it.
							FL.LockKeysInFolder(FileName) = Nothing
						End If
					End If
				End Using
			Catch ex As Exception
				SPI_AssertNotify(ex, "", "")
			Finally
				cSPI.MELRADEXExit(iEnter)
			End Try
		End If
	End Sub
	''' <summary>
	''' Queues a lock event for the job's sender when the job returns locks; otherwise the event is
	''' dropped.
	''' </summary>
	Private Sub AddToLockListToSend(ActiveJob As ActiveJob, LockEvent As LockStatus)
		If ActiveJob.Job.ReturnLocks Then
			ActiveJob.LockListToSend.Locks.Add(LockEvent)
			If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Queued to LockListToSend: " & Environment.NewLine & LockEvent.ToString(), True, True)
			' Release events also reset NextLockSend to DBDateZero; every queued event signals
			' SendLockStatus.
			If Len(LockEvent.ComputerName) = 0 Then ActiveJob.Job.NextLockSend = MELRADEXBase.DBDateZero
			ActiveJob.Job.SendLockStatus.Set()
			' Queuing a lock removes its key from OldLockKeys, so locks sent again are no longer
			' counted as old.
			If ActiveJob.OldLockKeys IsNot Nothing Then
				Dim lck As String = GetActiveLocksKey(LockEvent)
				ActiveJob.OldLockKeys.Remove(lck)
			End If
		End If
	End Sub

	Friend Sub ReleaseLocksForRenamedFolder(Root As RootPath, RelativePath As String)
		Dim ModName As String = ModuleName & "." & MethodInfo.GetCurrentMethod.Name, iEnter As Integer
		Try
			iEnter = cSPI.MELRADEXEnter(ModName, MELRADEXBase.EnterExitTraceLevels.ProcessLockItem)
			Dim ActiveJob As ActiveJob = Nothing
			Using MELRADEXReaderWriterWait.CreateWriteLock(s_LockLockManager)
				If Not m_ActiveJobs.TryGetValue(Root.Job.JobKey, ActiveJob) Then
					Exit Sub
				End If
				' Prefix built like the ActiveLocks keys: RelationId followed by the upper-cased
				' relative path, so every lock under the renamed folder matches.
				Dim rpu As String = Root.Request.RelationId & RelativePath.ToUpperInvariant()
				' ToList takes a snapshot, so the loop does not enumerate ActiveLocks while events
				' are being queued.
				For Each LS As LockStatus In (From kvp In ActiveJob.ActiveLocks Where kvp.Key.StartsWith(rpu) Select kvp.Value).ToList()
					' The stored lock is cloned, and the clone becomes a Released event with
					' owner, computer and service cleared and no test-list membership.
					Dim NewLockStatus As LockStatus = LS.Clone()
					With NewLockStatus
						.Flags = LockStatus.LockStatus_Flags.Released
						.LockOwner = ""
						.ComputerName = ""
						.LockingServiceSID = ""
						.LockTestNode = Nothing : .ActiveJobKeyForLockTestNode = Guid.Empty
						QueueLockEventToSend(Root.Job.JobKey, NewLockStatus)
					End With
				Next
			End Using
		Catch ex As Exception
			SPI_AssertNotify(ex, "", "")
		Finally
			cSPI.MELRADEXExit(iEnter)
		End Try
	End Sub

End Class
