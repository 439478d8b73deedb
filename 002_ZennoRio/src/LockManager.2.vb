' Completes one asynchronous receive from a file-system locking driver and decides what to do with
' the message. LockingGetMessagesEnd waits for the pending overlapped read, decodes the message
' header, the path and the SID, and runs the owning job's rules. It then updates the shared master
' lock list and the job's active locks, and queues lock statuses for sending. All of that shared
' state is changed under the write lock on s_LockLockManager. When the driver asked for a reply,
' it sends an allow or deny outside that lock, then calls LockingGetMessagesBegin from Finally to
' arm the next receive.
Option Compare Binary
Option Explicit On
Option Strict On

Imports ZendaTec
Imports System.Runtime.InteropServices
Imports LandaRia
Imports SPIStdBaseWLib
Imports ElvaVo
Imports System.ServiceModel
Imports AltaNix

Partial Friend Class LockManager
   Implements IDisposable
   ''' <summary>
   ''' Locks known to this service, looked up by the uppercased full path of the file, so paths that
   ''' differ only in letter case find the same MasterLockItem.
   ''' </summary>
   Private m_MasterLockList As Dictionary(Of String, MasterLockItem)
   ''' <summary>
   ''' Counts every message that got past the buffer-size check, whether or not a rule applied.
   ''' </summary>
   Private m_LockRecordsProcessed As Long
   ''' <summary>
   ''' Incremented only in the reply step when the decision was AllowLock, before that value is
   ''' converted to AllowOpen for the driver.
   ''' </summary>
   Private m_LocksCreated As Long
   ''' <summary>
   ''' Incremented only in the reply step when the decision was DenyOpen.
   ''' </summary>
   Private m_LockBlockedOpens As Long

#Region "locking"
   'WriteLock needed for any change in the state of the above collections or items thereof.
#End Region

   ''' <summary>
   ''' Called once the overlapped FilterGetMessage issued by LockingGetMessagesBegin is ready. Any
   ''' normal exit, including the early returns, reaches Finally and re-arms the receive. A failure
   ''' sets bAssert, so no new receive is issued and the exception propagates.
   ''' </summary>
   Private Sub LockingGetMessagesEnd()
      Dim hr As Integer
      Dim BytesReturned As Int32
      Dim bAssert As Boolean = False
      Try
         ' The log task id starts at the service id and may be switched to the job's display id
         ' once the job is known; the Catch and Finally blocks switch it back.
         cSPI.LogTaskId = ServiceLogTaskId
         ' The hr from entering is handed back to MELRADEXExit in Finally, so entry and exit
         ' logging always pair up.
         hr = cSPI.MELRADEXEnter(ModuleName & ".LockingGetMessagesEnd")
         Dim SPIMFCmd As SPIMFCmd = Nothing
         Dim AssertMsg As String
         Dim ldRequest As RootPath = Nothing
         Dim hrMF As Integer
         ' Everything that reads or changes the master list, the active jobs or lock statuses runs
         ' inside this write lock. The driver reply is sent after the Using block ends, so the
         ' lock is not held during FilterSendMessage.
         Using MELRADEXReaderWriterWait.CreateWriteLock(s_LockLockManager)
            ' With bWait True this blocks until the pending read completes. On failure the Win32
            ' error is forced negative before being thrown.
            If Not GetOverlappedResult(m_LockDriverHandle, m_ptrLockOverlap, BytesReturned, True) Then
               Dim lastError As Integer = Marshal.GetLastWin32Error
               Throw New MELRADEXException(cSPI, , If(lastError < 0, lastError, -lastError), $"Error on FilterGetMessage from locking driver on {MachineName.LocalMachine.DisplayName}. ")
            End If
            ' Copies the overlapped structure back from unmanaged memory, so the managed copy
            ' reflects the completed operation.
            m_LockOverlap = CType(Marshal.PtrToStructure(m_ptrLockOverlap, GetType(System.Threading.NativeOverlapped)), System.Threading.NativeOverlapped)
            ' The driver's payload follows the FILTER_MESSAGE_HEADER directly, so the message
            ' pointer is the buffer start plus the header's marshalled size.
            Dim FilterMessageHeader As FILTER_MESSAGE_HEADER = CType(Marshal.PtrToStructure(m_ptrLockBuffer, GetType(FILTER_MESSAGE_HEADER)), FILTER_MESSAGE_HEADER)
            Dim ptrMsg As IntPtr = m_ptrLockBuffer + Marshal.SizeOf(FilterMessageHeader)
            Dim fltMsg As New MELRADEXFltMsg
            fltMsg = CType(Marshal.PtrToStructure(ptrMsg, GetType(MELRADEXFltMsg)), MELRADEXFltMsg)

            If fltMsg.PathOffset = 0 Then
               'Message was too big to fill in this buffer.
               '  - EXCEPTION(Unexpected) - occurrence most be investigated.
               'The reply will contain the
               'message size we need for the next buffer. Assuming 
               'every thing went OK, we can get a pointer to the 
               'message and use the FilterMessageHeader.

               'release the buffer
               JrnlGlobals.g_cSPIW.SPI_MemoryFree(m_ptrLockBuffer)
               ' The new size is the full message length reported by the driver plus room for the
               ' header, so the next receive can hold the whole message.
               m_LockBufferSize = fltMsg.FltMsgLen + Marshal.SizeOf(FilterMessageHeader)
               'reallocate the buffer
               m_ptrLockBuffer = JrnlGlobals.g_cSPIW.SPI_MemoryAllocate(m_LockBufferSize)
               ' After this Return, Finally calls LockingGetMessagesBegin, which reads the message
               ' again into the larger buffer. No reply is sent for this attempt.
               cSPI.cMELRADEXLog.InsertMsg(
                  $"m_ptrLockBuffer re-allocated to {m_LockBufferSize:n0} bytes. ",
                  True, True)
               'allow the thread to call FilterGetMessage to get the new message from the driver now that we reallocated the buffer
               Return
            End If

            ' Counted here, after the truncated-buffer case has returned, so only fully received
            ' messages count.
            m_LockRecordsProcessed += 1
            ' PathLength is in bytes. Halving it gives UTF-16 characters, and one character is
            ' dropped. For example, a PathLength of 20 reads 9 characters starting at PathOffset.
            Dim FullPath As String = Marshal.PtrToStringUni(ptrMsg + fltMsg.PathOffset, (fltMsg.PathLength >> 1) - 1)
            Dim ptrSID As IntPtr = ptrMsg + fltMsg.SIDOffset
            Dim ActiveJob As ActiveJob = Nothing
            ' An unknown JobKey is only logged. Processing continues with ActiveJob Nothing, so no
            ' rules run, and a requested reply still goes back as AllowOpen.
            If Not m_ActiveJobs.TryGetValue(fltMsg.JobKey, ActiveJob) Then
               cSPI.cMELRADEXLog.InsertMsg($"JobKey={fltMsg.JobKey} was not found.", True, True)
            Else
               cSPI.LogTaskId = ActiveJob.Job.JobDisplayId
               ActiveJob.LockRecordsProcessed += 1
            End If
            ' Trailing blanks are trimmed so the uppercased path used as the master-list key
            ' matches other events for the same file.
            If FullPath.EndsWith(" ") Then
               If cSPI.cMELRADEXLog.LogIsActive Then
                  cSPI.cMELRADEXLog.InsertMsg($"FullPath contained a trailing blank: '{FullPath}'", True, True)
               End If
               FullPath = Trim(FullPath)
            End If
            If cSPI.cMELRADEXLog.LogIsActive Then
               cSPI.cMELRADEXLog.InsertMsg($"{fltMsg.ToString}{Environment.NewLine}{FullPath}", True, True)
            End If

            ' Cleanup events carry no decision. Returning here skips all rule work and the driver
            ' reply, while Finally still re-arms the receive.
            If fltMsg.IOCmd = MELRADEXFltMsg.LockEventTypes.IRP_MJ_CLEANUP Then
               Return
            End If

            'Update the RootIndex for the roots in this job.
            If ActiveJob IsNot Nothing AndAlso
                  ActiveJob.Job.HasOverlappingRoots Then
               ' This applies only to jobs with overlapping roots, when the matched root asks to
               ' skip hiding foreign locks. The event's RootIndex is then replaced with the lowest
               ' RootIndex among roots sharing its RelationId. For example, roots at indexes 3 and
               ' 1 with RelationId 7 both map to 1.
               ldRequest = ActiveJob.Job.FindRootByKey(fltMsg.RelationId, fltMsg.RootIndex)
               If ldRequest IsNot Nothing AndAlso
                     CBool(ldRequest.Request.Flags And RootRequest.RootPathFlags.SkipHidingForeignLocks) Then
                  Dim LastRoot As RootPath = ActiveJob.Job.RootPaths.
                     Where(Function(r) r.RelationId = ldRequest.RelationId).
                     OrderBy(Function(r) r.Request.RootIndex).
                     Select(Function(r) r).FirstOrDefault
                  If LastRoot IsNot Nothing Then
                     If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg($"Changing RootIndex from {fltMsg.RootIndex:n0} to {LastRoot.Request.RootIndex:n0}", True, True)
                     End If
                     fltMsg.RootIndex = LastRoot.Request.RootIndex
                  End If
               End If
            End If

            ' This strips everything from the last colon onward, such as a named stream suffix, so
            ' stream opens map to the base file. A drive colon at index 1 is not past 2 and is
            ' kept. For example, "C:\a\b.txt:s" becomes "C:\a\b.txt", while "C:\a.txt" is left
            ' unchanged.
            Dim ipColon As Integer = FullPath.LastIndexOf(":"c)
            If ipColon > 2 Then
               FullPath = FullPath.Substring(0, ipColon)
            End If
            ' NewEvent describes this access. It is the candidate for a new lock, or the source of
            ' values copied onto an existing one.
            Dim NewEvent As New LockStatus
            With NewEvent
               .ComputerName = SPIStdBaseWLib.MachineName.LocalMachine.ComputerName
               .FileName = cSPI.MELRADEX_GetFileFromPath(FullPath)
               If CBool(fltMsg.Flags And MELRADEXFltMsg.MELRADEXFltMsg_Flags.FLTMSG_FLAG_MEMMAP) Then
                  .Flags = .Flags Or LockStatus.LockStatus_Flags.UseMasterlist
               End If
               .Flags = .Flags Or LockStatus.LockStatus_Flags.UseMasterlist
               .Folder = cSPI.MELRADEX_GetDirFromPath(FullPath, True)
               .JobKey = fltMsg.JobKey
               .LockId = Guid.NewGuid
               .LockingServiceSID = m_LocalComputerUpper
               .LockOwner = ""
               .RelationId = fltMsg.RelationId
               .RootIndex = fltMsg.RootIndex
               ' Preset to -1 so that a value of 0 or more after LockingCheckRules selects the
               ' rule-handling branch below. Otherwise the "No rule applies" branch is taken.
               .RuleIndex = -1
            End With
            ' This default is what the driver receives whenever no branch below chooses
            ' differently.
            Dim lRequestReply As MELRADEXFltMsg.LockRequestReplies = MELRADEXFltMsg.LockRequestReplies.AllowOpen
            If ActiveJob IsNot Nothing Then
               ActiveJob.Job.LockingCheckRules(NewEvent)
            End If
            If ActiveJob IsNot Nothing AndAlso NewEvent.RuleIndex >= 0 Then
               ' The owner is resolved only when the driver supplied a SID. Otherwise LockOwner
               ' stays empty, and the later SaveAlteredBy calls and owner copies are skipped.
               If fltMsg.SIDLength > 0 Then
                  Dim DomainName As New System.Text.StringBuilder(256)
                  Dim AccountName As New System.Text.StringBuilder(256)
                  Dim SnU As SID_NAME_USE
                  ' Passing vbNullString as the system name resolves the SID on the local machine.
                  ' The buffers have capacity 256, and 255 is passed as their size.
                  If LookupAccountSid(vbNullString, ptrSID,
                                      AccountName, 255, DomainName, 255, SnU) Then
                     If DomainName.Length > 0 Then
                        NewEvent.LockOwner = $"{DomainName}\{AccountName}"
                     Else
                        NewEvent.LockOwner = $"{AccountName}"
                     End If
                     ' Access by the well-known SYSTEM account jumps straight to the reply with
                     ' AllowOpen. No lock is recorded and no status is queued.
                     If AccountName.ToString.ToUpperInvariant = "SYSTEM" AndAlso
                           SnU = SID_NAME_USE.SidTypeWellKnownGroup Then
                        GoTo SendReply
                     End If

                  Else
                     ' If name lookup fails, the owner falls back to the SID's string form in
                     ' lowercase. If even that cannot be built, message text 5830 is used.
                     Dim lastError As Integer = Marshal.GetLastWin32Error
                     cSPI.cMELRADEXLog.InsertMsg(
                        $"LookupAccountSid failed. " &
                        $"ptrSID=0x{ptrSID.ToInt64:x}, " &
                        $"ErrorCode=0x{lastError:x} {SPIBaseW.DecodeAPIError(lastError)}",
                           True, True)
                     Try
                        Dim mySID As New System.Security.Principal.SecurityIdentifier(ptrSID)
                        NewEvent.LockOwner = mySID.Value.ToLower
                     Catch ex As Exception
                        cSPI.MELRADEX_ErrAttach(, "SidIdentifier failed.",,,, , , ex)
                        NewEvent.LockOwner = SPI_Msg(5830)
                     End Try
                  End If
               End If
               ' AssertMsg holds the uppercased path. It serves both as the master-list key and as
               ' the file key passed to SaveAlteredBy.
               AssertMsg = FullPath.ToUpperInvariant
               Dim ExistingItem As MasterLockItem = Nothing
               ' When the file is already locked, its existing LockStatus is also registered in
               ' this job's ActiveLocks, so the job tracks a lock that another event created.
               If m_MasterLockList.TryGetValue(AssertMsg, ExistingItem) Then
                  cSPI.cMELRADEXLog.InsertMsg($"ExistingItem found in m_MasterLockList", True, True)
                  'We have already recorded a lock on this file.
                  Dim lockKey As String = GetActiveLocksKey(NewEvent)
                  If ActiveJob IsNot Nothing AndAlso
                        Not ActiveJob.ActiveLocks.ContainsKey(lockKey) Then
                     ActiveJob.ActiveLocks.Add(lockKey, ExistingItem.LockStatus)
                  End If

               End If
               ' A set-information event only records who altered a file that has no lock yet.
               ' Returning here also skips the driver reply.
               If fltMsg.IOCmd = MELRADEXFltMsg.LockEventTypes.IRP_MJ_SET_INFORMATION Then
                  'Set information is not a creation or close event. It's only purpose is to note potential changes.
                  If ExistingItem Is Nothing AndAlso
                        ActiveJob IsNot Nothing Then
                     If Len(NewEvent.LockOwner) > 0 Then
                        ActiveJob.Job.SaveAlteredBy(AssertMsg, NewEvent.LockOwner)
                     End If
                  End If
                  Return
               End If
               ' A close on a locked file does not release it. The lock is marked for a test 3
               ' seconds later, and RequestPending wakes the job to do it. Closes of unknown files
               ' are only logged. Both cases return before the reply step.
               If fltMsg.IOCmd = MELRADEXFltMsg.LockEventTypes.IRP_MJ_CLOSE Then
                  If ExistingItem IsNot Nothing Then
                     With ExistingItem
                        .LockStatus.Flags = .LockStatus.Flags Or LockStatus.LockStatus_Flags.UseMasterlist
                        .LockStatus.NextLockTestTime = Date.UtcNow.AddSeconds(3)
                        UpdateLockTestTime(ActiveJob, ExistingItem.LockStatus, True)
                        If cSPI.cMELRADEXLog.LogIsActive Then
                           cSPI.cMELRADEXLog.InsertMsg($"Lock updated to test close: {ExistingItem.ToString}", True, True)
                        End If
                        If ActiveJob IsNot Nothing Then
                           ActiveJob.Job.RequestPending.Set()
                        End If
                     End With
                  Else
                     If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg(
                           "Close event ignored because we failed to find item in our lock list. " & Environment.NewLine &
                           NewEvent.ToString, True, True)
                     End If
                  End If
                  Return
               End If
               ' Only create events from a known job go through ProcessLocalLockList. Every other
               ' command keeps AllowOpen unless a later step changes it.
               If ActiveJob IsNot Nothing AndAlso
                     fltMsg.IOCmd = MELRADEXFltMsg.LockEventTypes.IRP_MJ_CREATE Then
                  lRequestReply = ProcessLocalLockList(NewEvent, ActiveJob, ExistingItem, AssertMsg)
               End If
               ' A lock granted on a delete-on-close open is downgraded to a plain AllowOpen. The
               ' owner is still saved as the file's alterer.
               If CBool(fltMsg.Flags And MELRADEXFltMsg.MELRADEXFltMsg_Flags.FLTMSG_FLAG_DEL_ON_CLOSE) AndAlso
                           lRequestReply = MELRADEXFltMsg.LockRequestReplies.AllowLock Then
                  'we can not create locks for anything that delete-on-close because they will just fail when the file is deleted.
                  If Len(NewEvent.LockOwner) > 0 AndAlso ActiveJob IsNot Nothing Then
                     ActiveJob.Job.SaveAlteredBy(AssertMsg, NewEvent.LockOwner)
                  End If
                  If cSPI.cMELRADEXLog.LogIsActive Then
                     cSPI.cMELRADEXLog.InsertMsg($"Suppressing lock creation for a delete. ", True, True)
                  End If
                  lRequestReply = MELRADEXFltMsg.LockRequestReplies.AllowOpen
               End If
               ' AllowLock either refreshes an existing master-list item or creates a new lock. In
               ' both cases a copy is queued, and SendLockStatus is signalled. ActiveJob is never
               ' Nothing here, because only ProcessLocalLockList, which needs a job, can return
               ' AllowLock.
               If lRequestReply = MELRADEXFltMsg.LockRequestReplies.AllowLock Then
                  With NewEvent
                     .LockStartTime = Date.UtcNow
                     ' The test time defaults to the database zero date, and becomes now plus 10
                     ' seconds when UseMasterlist is set.
                     .NextLockTestTime = MELRADEXBase.DBDateZero
                     If CBool(.Flags And LockStatus.LockStatus_Flags.UseMasterlist) Then
                        .NextLockTestTime = Date.UtcNow.AddSeconds(10)
                     End If
                     If ExistingItem IsNot Nothing Then
                        With ExistingItem
                           .LockStatus.ComputerName = NewEvent.ComputerName
                           .LockStatus.LockingServiceSID = NewEvent.LockingServiceSID
                           If Len(NewEvent.LockOwner) > 0 Then
                              .LockStatus.LockOwner = NewEvent.LockOwner
                           End If
                           .LockStatus.LockStartTime = NewEvent.LockStartTime
                           .LockStatus.NextLockTestTime = NewEvent.NextLockTestTime
                           .LockStatus.RelationId = NewEvent.RelationId
                           .LockStatus.RootIndex = NewEvent.RootIndex
                           .LockStatus.Folder = NewEvent.Folder
                           UpdateLockTestTime(ActiveJob, ExistingItem.LockStatus, False)
                           ' This keeps the existing flags but clears IsClosed and
                           ' CheckCloseOnReopen, adds UseMasterlist, and ORs in only the
                           ' ShowDeleted, Deleted and ShowAll bits from NewEvent.
                           .LockStatus.Flags = (.LockStatus.Flags And Not (LockStatus.LockStatus_Flags.IsClosed Or LockStatus.LockStatus_Flags.CheckCloseOnReopen)) Or LockStatus.LockStatus_Flags.UseMasterlist Or (NewEvent.Flags And (LockStatus.LockStatus_Flags.ShowDeleted Or LockStatus.LockStatus_Flags.Deleted Or LockStatus.LockStatus_Flags.ShowAll))
                           If cSPI.cMELRADEXLog.LogIsActive Then
                              cSPI.cMELRADEXLog.InsertMsg($"Lock updated from: {NewEvent.ToString}", True, True)
                           End If
                           AddToLockListToSend(ActiveJob, .LockStatus.Clone)
                        End With
                     Else
                        ' For a new lock, the order is: register it in the job's ActiveLocks, add
                        ' it to the master list, schedule its test, then queue a copy for sending.
                        Dim lockKey As String = GetActiveLocksKey(NewEvent)
                        If ActiveJob IsNot Nothing AndAlso
                              Not ActiveJob.ActiveLocks.ContainsKey(lockKey) Then
                           ActiveJob.ActiveLocks.Add(lockKey, NewEvent)
                        End If
                        AddLockToMasterList(NewEvent, ActiveJob)
                        UpdateLockTestTime(ActiveJob, NewEvent, False)
                        If cSPI.cMELRADEXLog.LogIsActive Then
                           cSPI.cMELRADEXLog.InsertMsg($"Lock created: {NewEvent.ToString}", True, True)
                        End If
                        AddToLockListToSend(ActiveJob, NewEvent.Clone)
                     End If
                     ActiveJob.Job.SendLockStatus.Set()
                  End With
               ElseIf lRequestReply = MELRADEXFltMsg.LockRequestReplies.AllowOpen Then
                  ' An allowed open of a file that is already locked changes the item only when it
                  ' is marked closed. In that case the lock is reopened with NewEvent's values.
                  If ExistingItem IsNot Nothing Then
                     'This open is allowed but the lock is stil in effect (must have been opened read-only)

                     If CBool(ExistingItem.LockStatus.Flags And LockStatus.LockStatus_Flags.IsClosed) Then
                        With NewEvent
                           .LockStartTime = Date.UtcNow
                           .NextLockTestTime = MELRADEXBase.DBDateZero
                           If CBool(.Flags And LockStatus.LockStatus_Flags.UseMasterlist) Then
                              .NextLockTestTime = Date.UtcNow.AddSeconds(10)
                           End If
                           ExistingItem.LockStatus.ComputerName = .ComputerName
                           ExistingItem.LockStatus.LockingServiceSID = .LockingServiceSID
                           If Len(.LockOwner) > 0 Then
                              ExistingItem.LockStatus.LockOwner = .LockOwner
                           End If
                           ExistingItem.LockStatus.LockStartTime = .LockStartTime
                           ExistingItem.LockStatus.NextLockTestTime = .NextLockTestTime
                           ExistingItem.LockStatus.RelationId = .RelationId
                           ExistingItem.LockStatus.RootIndex = .RootIndex
                           ExistingItem.LockStatus.Folder = .Folder
                           ' Unlike the AllowLock path, the base flags here come from NewEvent.
                           ' Only the Deleted bit is carried over from the existing item.
                           ExistingItem.LockStatus.Flags = (.Flags And Not (LockStatus.LockStatus_Flags.IsClosed Or LockStatus.LockStatus_Flags.CheckCloseOnReopen)) Or LockStatus.LockStatus_Flags.UseMasterlist Or (ExistingItem.LockStatus.Flags And LockStatus.LockStatus_Flags.Deleted)
                           If cSPI.cMELRADEXLog.LogIsActive Then
                              cSPI.cMELRADEXLog.InsertMsg($"Lock updated from: {NewEvent.ToString}", True, True)
                           End If
                        End With
                        UpdateLockTestTime(ActiveJob, ExistingItem.LockStatus, False)
                        If ActiveJob IsNot Nothing Then
                           AddToLockListToSend(ActiveJob, ExistingItem.LockStatus.Clone)
                        End If

                     End If
                     If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg($"Open allowed for locked file: {ExistingItem.ToString}" & Environment.NewLine &
                                               "NewEvent: " & NewEvent.ToString, True, True)
                     End If
                  Else
                     If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg($"Open allowed for unlocked file: {NewEvent.ToString}", True, True)
                     End If
                  End If
               Else
                  ' A denied open reports the lock. If the lock belongs to the same job, the
                  ' existing status is resent. For another job, NewEvent takes the holder's owner,
                  ' blocked users, machine, service SID, flags and start time, so the blocked
                  ' report shows who holds the file.
                  If ExistingItem IsNot Nothing AndAlso ActiveJob IsNot Nothing Then
                     If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg($"Access blocked to locked file: {ExistingItem.ToString}" &
                                               Environment.NewLine & $"Existing LockId={ExistingItem.LockStatus.LockId}, " &
                                               "NewEvent: " & NewEvent.ToString, True, True)
                     End If
                     If NewEvent.JobKey = ExistingItem.LockStatus.JobKey Then
                        AddToLockListToSend(ActiveJob, ExistingItem.LockStatus.Clone)
                     Else
                        NewEvent.LockOwner = ExistingItem.LockStatus.LockOwner
                        NewEvent.BlockedUsers = ExistingItem.LockStatus.BlockedUsers
                        NewEvent.ComputerName = ExistingItem.LockStatus.ComputerName
                        NewEvent.LockingServiceSID = ExistingItem.LockStatus.LockingServiceSID
                        NewEvent.Flags = ExistingItem.LockStatus.Flags
                        NewEvent.LockStartTime = ExistingItem.LockStatus.LockStartTime
                        UpdateLockTestTime(ActiveJob, NewEvent, False)
                        'We need to send back pending lock to indicate it is blocked.
                        AddToLockListToSend(ActiveJob, NewEvent.Clone)
                     End If
                     'need to send reply that we skip this one, otherwise, will
                     'fill up the mini-filter buffer with pending commands
                     'keeping the system from releasing the locks.
                     ActiveJob.Job.SendLockStatus.Set()
                  Else
                     ' A denied open with no matching master-list entry or no known job is only
                     ' logged. No status is queued.
                     If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg($"Access blocked to file not in lock list: {NewEvent.ToString}", True, True)
                     End If
                  End If
               End If

               ' Else no rule client to send message to
            Else
               If cSPI.cMELRADEXLog.LogIsActive Then
                  cSPI.cMELRADEXLog.InsertMsg($"No rule applies. {NewEvent.ToString}", True, True)
               End If
            End If
' Reached by normal flow or by the SYSTEM-account jump. A reply is built only when the driver
' flagged the message as waiting for one.
SendReply:
            If CBool(fltMsg.Flags And MELRADEXFltMsg.MELRADEXFltMsg_Flags.FLTMSG_FLAG_REPLY) Then
               ' AllowLock is counted as a created lock, then sent to the driver as AllowOpen.
               ' ActiveJob is set whenever this branch runs.
               If lRequestReply = MELRADEXFltMsg.LockRequestReplies.AllowLock Then
                  m_LocksCreated += 1
                  ActiveJob.LocksCreated += 1
                  'convert back to AllowOpen because the driver only
                  'understands AllowOpen
                  lRequestReply = MELRADEXFltMsg.LockRequestReplies.AllowOpen
               ElseIf lRequestReply = MELRADEXFltMsg.LockRequestReplies.DenyOpen Then
                  m_LockBlockedOpens += 1
                  If ActiveJob IsNot Nothing Then
                     ActiveJob.LockBlockedOpens += 1
                  End If
               End If
               SPIMFCmd = New SPIMFCmd()
               SPIMFCmd.AgentProcessID = System.Diagnostics.Process.GetCurrentProcess.Id
               SPIMFCmd.bMonSubtree = True
               SPIMFCmd.Cmd = SPIMFCmd.CmdCodes.REPLY
               ' EvtSeqNbr, ReplyWaitIdx, JobKey, RelationId and RootIndex are echoed from the
               ' message so the driver can match this reply to the request that is waiting.
               ' RootIndex may have been remapped above.
               SPIMFCmd.EvtSeqNbr = fltMsg.EvtSeqNbr
               SPIMFCmd.IOResult = lRequestReply
               SPIMFCmd.JobKey = fltMsg.JobKey
               SPIMFCmd.Length = Marshal.SizeOf(SPIMFCmd) + 8 + 8
               SPIMFCmd.MonRuleIdx = 0
               SPIMFCmd.RelationId = fltMsg.RelationId
               SPIMFCmd.ReplyWaitIdx = fltMsg.ReplyWaitIdx
               SPIMFCmd.RetVal = 0
               SPIMFCmd.RootIndex = fltMsg.RootIndex
               SPIMFCmd.SessionThreadID = m_ThreadId

            End If
         End Using
         ' The reply is written into the same m_ptrLockBuffer the message came from. Everything
         ' needed from the message has already been copied out by this point.
         If SPIMFCmd.IOResult <> 0 Then
            If cSPI.cMELRADEXLog.LogIsActive Then
               cSPI.cMELRADEXLog.InsertMsg($"Sending Reply to driver: {SPIMFCmd.ToString}", True, True)
            End If

            Marshal.StructureToPtr(SPIMFCmd, m_ptrLockBuffer, False)

            Marshal.WriteInt32(m_ptrLockBuffer + Marshal.SizeOf(SPIMFCmd), 0)
            ' Up to three attempts are made. SyncLock serialises use of the driver port with other
            ' senders. The third failure throws with the negated low 16 bits of the result's
            ' absolute value, and earlier failures are only logged.
            For Retries As Integer = 1 To 3
               SyncLock m_LockFilterSendMessage
                  hrMF = FilterSendMessage(m_LockDriverHandle, m_ptrLockBuffer, SPIMFCmd.Length, IntPtr.Zero, 0, BytesReturned)
               End SyncLock
               If hrMF = ElvaVo.WinAPIs.NO_ERROR Then
                  Exit For
               End If
               Dim LowOrder_hrMF As Integer = Math.Abs(hrMF) And 65535
               If Retries >= 3 Then
                  Throw New MELRADEXException(cSPI,
                     ErrNumber:=-(LowOrder_hrMF),
                     Message:=$"HResult={hrMF} 0x{hrMF:x} returned from FilterSendMessage call to driver. ")
               Else
                  If cSPI.cMELRADEXLog.LogIsActive Then
                     cSPI.cMELRADEXLog.InsertMsg(
                        $"HResult={hrMF} 0x{hrMF:x} returned from FilterSendMessage call to driver. ",
                        True, True)
                  End If
               End If
            Next
            ' The command is read back from the buffer, and a nonzero RetVal left there after the
            ' send is raised as an error, forced negative.
            SPIMFCmd = CType(Marshal.PtrToStructure(m_ptrLockBuffer, GetType(SPIMFCmd)), SPIMFCmd)
            If SPIMFCmd.RetVal <> 0 Then
               Throw New MELRADEXException(cSPI,
                  ErrNumber:=If(SPIMFCmd.RetVal < 0, SPIMFCmd.RetVal, -SPIMFCmd.RetVal),
                  Message:=$"RetVal={SPIMFCmd.RetVal} 0x{SPIMFCmd.RetVal:x} returned from Locking driver when sending a reply. ")
            End If
         End If
      Catch ex As Exception
         ' Setting bAssert stops Finally from re-arming the receive after an error, so the loop
         ' ends and the exception is rethrown to the caller.
         bAssert = True
         SPI_AssertErrAttach(ex)
         cSPI.LogTaskId = ServiceLogTaskId
         SPI_AssertErrAttach(ex)
         Throw
      Finally
         cSPI.LogTaskId = ServiceLogTaskId
         cSPI.MELRADEXExit(hr)
         ' This re-arms the driver receive after every normal exit, including the early returns
         ' for cleanup, set-information, close and buffer reallocation.
         If Not bAssert Then LockingGetMessagesBegin()
      End Try

   End Sub
End Class
