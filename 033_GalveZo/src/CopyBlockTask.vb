Imports SPISqlLib
Imports LandaRia
Imports ElvaVo
Imports JalviLia
Imports ZendaTec
Imports ZendaTec.FileTaskRequest
Imports SPILicenseLib
Imports RalveTec
''' This class provides a way to queue file buffers.

Friend Class CopyBlockTask
	Implements IDisposable

	Public Delegate Sub CopyBlockRequestComplete(ByVal Request As FileTaskRequest)

	Private ModuleName As String = "CopyBlockTask"
	''' <summary>
	''' Shared by all instances, so only one task at a time writes non-data (alternate) streams.
	''' </summary>
	Private Shared s_LockAltStreamCopies As New MELRADEXMutexTraced("s_LockAltStreamCopies", False)
	Private m_LockedAltStreams As Boolean
	Private m_BaseFileTaskRequest As FileTaskRequest	'This is the request used for copy state stuff
	'Buffers removed from the following collection and written to file
	Private m_BufferQueue As New Queue(Of FileTaskRequest)
	Private m_LockBufferQueue As New MELRADEXReaderWriterLockSlim("m_LockBufferQueue", Threading.LockRecursionPolicy.SupportsRecursion)
	'Buffers removed from initially appear here and are moved to the above if they are in sequence
	Private m_BuffersOutOfSequence As New SortedList(Of Integer, FileTaskRequest)
	''' <summary>
	''' Set by EnqueueBuffer, CancelCopy, InactivityCheck and Dispose. Reset only by DequeueBuffer.
	''' </summary>
	Private m_BufferAvailable As New Threading.ManualResetEvent(False)
	Private m_Thread As Threading.Thread = Nothing
	Private WithEvents m_MissingBlockTimer As Timers.Timer

	Private m_CancelCopy As Boolean = False
	Private m_CanceledBy As String
	Private m_CopyBlockErrorReturned As Boolean = False
	Private m_FileCopyStates As New List(Of CopyState)
	Private m_JobDisplayId As String
	Private m_RequestComplete As CopyBlockRequestComplete
	Private m_SavedRequestComplete As CopyBlockRequestComplete
	Private m_LastActivityTime As DateTime
	Public Event CopyBlockTaskTerminated(ByVal Id As Guid)
	Private m_OriginFileTaskId As Guid = Guid.Empty
	Private m_LocalWriteBuffer As FileBuffer
	Private m_LocalFileTask As FileTask
	Private m_CountedAsBusyFileCopy As Boolean
	Private m_SymCrypto As SPICrypto.Symmetric
	Private m_ClonedRequest As FileTaskRequest = Nothing
	''' <summary>
	''' Zero means no gap is known. Otherwise this is the block the resend timer asks for.
	''' </summary>
	Private m_LowestMissingSequenceNumber As Integer = 0
	Private m_LastResendRequestTime As Date = MELRADEXBase.DBDateZero
	Private m_ResendsRequested As Integer = 0
	Private m_ThreadPriority As Threading.ThreadPriority
	''' <summary>
	''' Highest sequence number moved to m_BufferQueue. It goes back to 0 after a ResetDestFile
	''' block, so the next file starts at 1.
	''' </summary>
	Private Property LastSequenceNumberQueued As Integer = 0
	Public ReadOnly Property JobState As JobStateItem
	Public ReadOnly Property SourceId As Guid
	Public Property LastActivityTime As DateTime
		Get
			Return m_LastActivityTime
		End Get
		Set(ByVal Value As DateTime)
			m_LastActivityTime = Value
			If cSPI.cMELRADEXLog.LogIsActive Then
				Dim TaskIdSave As String = cSPI.LogTaskId
				cSPI.LogTaskId = m_JobDisplayId
				cSPI.cMELRADEXLog.InsertMsg($"{ModuleName} LastActivityTime.ToLocalTime={LastActivityTime.ToLocalTime():yyyy-MM-dd HH:mm:ss}", True)
				cSPI.LogTaskId = TaskIdSave
			End If
		End Set
	End Property

	Friend ReadOnly Property AffectedSubfolder As String
	Friend ReadOnly Property AffectedPrimaryFileName As String

	''' <summary>
	''' Starts the writer thread at once. A remote copy, with no LocalFileTask, is counted as an
	''' active file copy until Dispose.
	''' </summary>
	Public Sub New(ByVal OriginFileTaskId As Guid, ByVal JobDisplayId As String, ByVal RequestComplete As CopyBlockRequestComplete, _
			ByVal LocalFileTask As FileTask, ByVal JobId As Guid, ByVal JobState As JobStateItem, ByVal TriggeringRequest As FileTaskRequest)
		m_OriginFileTaskId = OriginFileTaskId
		m_JobDisplayId = JobDisplayId
		m_RequestComplete = RequestComplete
		m_LocalFileTask = LocalFileTask
		Me.JobId = JobId
		Me.LastActivityTime = DateTime.UtcNow
		Me.JobState = JobState
		' Captured on the creating thread so CopyBlockThread can set its own priority from it.
		m_ThreadPriority = Threading.Thread.CurrentThread.Priority

		' Appending the origin id keeps log lines of concurrent tasks apart.
		ModuleName += "[" & OriginFileTaskId.ToString & "]"

		Dim MELRADEXEnterId As Integer
		Try
			MELRADEXEnterId = cSPI.MELRADEXEnter(ModuleName & ".New")

			' Never Nothing: a missing value becomes an empty string.
			AffectedSubfolder = If(TriggeringRequest.Subfolder, "")
			AffectedPrimaryFileName = If(TriggeringRequest.PrimaryFileName, "")
			SourceId = TriggeringRequest.SourceId
			If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"JobId={JobId}, SourceId={SourceId}, OriginFileTaskId={OriginFileTaskId}" & Environment.NewLine &
					$"IsLocalSource={CBool(Not LocalFileTask Is Nothing)}, AffectedSubfolder={AffectedSubfolder}, AffectedPrimaryFileName={AffectedPrimaryFileName}")

			If m_LocalFileTask Is Nothing Then
				g_cFileIOService.NumActiveFileCopiesIncrement(1)
				m_CountedAsBusyFileCopy = True
			End If

			m_Thread = New Threading.Thread(AddressOf CopyBlockThread)
			m_Thread.IsBackground = True
			m_Thread.Start()

		Catch ex As Exception
			SPI_AssertErrAttach(ex)
			Throw
		Finally
			cSPI.MELRADEXExit(MELRADEXEnterId)
		End Try
	End Sub

	Public Property JobId As Guid

	Private m_SkipInactivityCheck As Boolean = False
	Public Property SkipInactivityCheck As Boolean
		Get
			Return m_SkipInactivityCheck
		End Get
		Set(ByVal Value As Boolean)
			If Value <> m_SkipInactivityCheck Then
				m_SkipInactivityCheck = Value
				If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"{ModuleName} SkipInactivityCheck={Value}")
				LastActivityTime = DateTime.UtcNow
			End If
		End Set
	End Property

	''' <summary>
	''' Pair with DropLocalReferences. A second call before it overwrites the saved callback.
	''' </summary>
	Public Sub SetupForLocal(ByVal LocalFileTask As FileTask, ByVal RequestComplete As CopyBlockRequestComplete)
		m_SavedRequestComplete = m_RequestComplete
		m_RequestComplete = RequestComplete
		m_LocalFileTask = LocalFileTask
		If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(ModuleName & $" SetupForLocal TaskId={m_LocalFileTask.TaskId}")
	End Sub

	Public Sub DropLocalReferences()
		m_RequestComplete = m_SavedRequestComplete
		m_SavedRequestComplete = Nothing
		m_LocalFileTask = Nothing
	End Sub

	''' <summary>
	''' Single consumer of m_BufferQueue. It ends only on cancel or an exception. The Finally block
	''' always raises CopyBlockTaskTerminated, asks the service to drop this task and disposes it.
	''' </summary>
	Private Sub CopyBlockThread()
		Dim MELRADEXEnterId As Integer
		Dim Request As FileTaskRequest
		Dim FileBuf As FileBuffer
		Try
			cSPI.LogTaskId = m_JobDisplayId
			cSPI.cMELRADEXLog.BufferedLinesMax = ServiceBus.DefaultBufferedLinesMax
			MELRADEXEnterId = cSPI.MELRADEXEnter(ModuleName & ".CopyBlockThread")
			' CLR 4.0 supports thread prioritization.  Typically the main thread runs at normal priority.
			' This thread should therefore run at a lower priority for background file transfer operations.
			' This code assures that our starting thread has the correct background priority.  New thread priority rules do not
			' automatically assure that this happens at thread creation, passing the priority of the current thread blindly to the new thread.
			' We must work with this new approach.
			Select Case m_ThreadPriority
				' Each level is raised one step and Highest stays Highest. A creator at
				' BelowNormal gives this thread Normal.
				Case Threading.ThreadPriority.Lowest
					Threading.Thread.CurrentThread.Priority = Threading.ThreadPriority.BelowNormal
				Case Threading.ThreadPriority.BelowNormal
					Threading.Thread.CurrentThread.Priority = Threading.ThreadPriority.Normal
				Case Threading.ThreadPriority.Normal
					Threading.Thread.CurrentThread.Priority = Threading.ThreadPriority.AboveNormal
				Case Threading.ThreadPriority.AboveNormal
					Threading.Thread.CurrentThread.Priority = Threading.ThreadPriority.Highest
				Case Else 'Highest
					Threading.Thread.CurrentThread.Priority = m_ThreadPriority
			End Select

			If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Processing file writes for FileIaskId={OriginFileTaskId}, IsLocalTask={CBool(Not m_LocalFileTask Is Nothing)}")

			Request = Nothing
			Do
				' The alternate-stream mutex is held for one block at a time. It is released here,
				' on the thread that took it, before blocking in DequeueBuffer, so other tasks'
				' alternate-stream writes are not held up while this one waits.
				If m_LockedAltStreams Then
					s_LockAltStreamCopies.ReleaseMutex()
					m_LockedAltStreams = False
				End If

				Request = DequeueBuffer()
				If CancelCopy Then
					' m_CanceledBy is filled only by the CancelCopy setter and never cleared. A
					' cancel with no recorded caller is undone and the loop keeps waiting; any
					' other cancel ends the thread.
					If Len(m_CanceledBy) = 0 Then
						CancelCopy = False
						If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("**** CopyBlockThread reset Cancel because m_CanceledBy was not set. " + m_CanceledBy, True)
					Else
						If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("CopyBlockThread canceled by: " & m_CanceledBy, True)
						Using MELRADEXReaderWriterWait.CreateWriteLock(m_LockBufferQueue)
							m_BufferQueue.Clear()
						End Using
						Exit Do
					End If
				End If
				If Not Request Is Nothing Then
					If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"CopyBlockThread processing RequestId={Request.RequestId}")
					FileBuf = Request.Buffer

					' Setup locks for alternate streams (VSS) so that they take place without overlap or interruption
					If FileBuf.StreamId <> WinAPIs.StreamIds.DataStream AndAlso Not m_LockedAltStreams Then
						s_LockAltStreamCopies.WaitOne()
						m_LockedAltStreams = True
					ElseIf FileBuf.StreamId = WinAPIs.StreamIds.DataStream AndAlso m_LockedAltStreams Then
						s_LockAltStreamCopies.ReleaseMutex()
						m_LockedAltStreams = False
					End If

					Dim ReportResults As Boolean = False
					' The block below needs to only occur ONCE at the beginning of a copy task
					If m_FileCopyStates.Count = 0 Then
						' Create destination file IO objects
						For Each DestinationPath In From ap In Request.ActionPaths Where Not ap Is Nothing
							With DestinationPath
								' Only destination paths not yet attempted get a CopyState. A
								' failing path is marked Failed and reported below without
								' stopping the others.
								If Not .IsSourcePath AndAlso .ActionResult = ActionPath.ActionResults.NotAttempted Then
									' Destination objects are provided in ActionPath passed in.  Keep track of starting block
									' so we also detect missing starting block from the source
									If .FileIOGuid = Guid.Empty Then
										.ActionResult = ActionPath.ActionResults.Failed
										.ResultEx = New MELRADEXException(cSPI, Nothing, 0, "FileIOGuid not passed.  Cannot process write.")
										If cSPI.cMELRADEXLog.LogIsActive Then
											cSPI.cMELRADEXLog.InsertMsg($"FileIOGuid not passed for AcntPath idx={.IdxPath}")
											cSPI.cMELRADEXLog.InsertMsg(Request.ToString)
										End If
										ReportResults = True
										Continue For
									End If

									Dim TaskThreadPool As ThreadPoolItem = Nothing
									If Not m_LocalFileTask Is Nothing Then
										TaskThreadPool = m_LocalFileTask.ThreadPoolClass
									End If

									Dim DestFIOItem As FileIOItem = FileIOItem.GetFileIOClass(.FileIOGuid, TaskThreadPool)
									If DestFIOItem Is Nothing Then
										.ActionResult = ActionPath.ActionResults.Failed
										.ResultEx = New MELRADEXException(cSPI, Nothing, 0, $"FileIOItem {.FileIOGuid} does not exist.")
										ReportResults = True
										Continue For
									End If

									DestFIOItem.PathServerName = .ServerName

									' PathIdx is the index into ActionPaths. Every later request
									' is read at that same index.
									Dim CopyState As New CopyState
									With CopyState
										.FIOItem = DestFIOItem
										.CopyError = Nothing
										.PathIdx = DestinationPath.IdxPath
										.Stats = New CopyStats

										' Determine Hash type to use
										If (Request.Flags And FileTaskRequest.FileTaskFlags.HashSourceMD5) Then
											.HashProvider = SPICrypto.Hash.Provider.MD5CryptoServiceProvider
										ElseIf (Request.Flags And FileTaskRequest.FileTaskFlags.HashTargetMD5) Then
											.HashProvider = SPICrypto.Hash.Provider.XXHash64
										Else
											.HashProvider = SPICrypto.Hash.Provider.Default
										End If

										.DestLimitBytesPerMS = DestinationPath.DestLimitBytesPerMS
										.DestMachineUpper = DestinationPath.ServerName.ToUpperInvariant

										If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"New CopyState created with HashProvider={ .HashProvider}, Path={DestFIOItem.FilePath}, FileIOGuid={ .FIOItem.FileIOGuid}")
									End With
									m_FileCopyStates.Add(CopyState)
								End If
							End With
						Next

						If ReportResults Then
							' The error goes out as a separate copy without buffers. The block in
							' Request is still written to the paths that succeeded.
							Dim ErrorFileTaskReq As FileTaskRequest = Request.Clone(False, True, True)
							ErrorFileTaskReq.RequestId = Request.RequestId
							ErrorFileTaskReq.Buffer = Nothing
							ErrorFileTaskReq.FileBuffers = Nothing
							ErrorFileTaskReq.FileAction = ActionRequests.ReportPause
							ErrorFileTaskReq.DestinationFileTaskId = ErrorFileTaskReq.OriginFileTaskId
							For Each InvalidPath As ActionPath In (From ActionPath In ErrorFileTaskReq.ActionPaths Where Not ActionPath Is Nothing).ToList()
								If InvalidPath.ActionResult <> ActionPath.ActionResults.Skipped AndAlso InvalidPath.ActionResult <> ActionPath.ActionResults.Failed Then
									ErrorFileTaskReq.ActionPaths(InvalidPath.IdxPath) = Nothing
								End If
							Next
							m_RequestComplete(ErrorFileTaskReq)
							If m_FileCopyStates.Count = 0 Then
								' Flags above criteria are generally used to handle a situation in which the original source file has zero bytes, but
								'	the destination file has appended data which needs to be cleared.
								' If there are no files requiring copy state, then we should rule that nothing needs to be accomplished
								CancelCopy = True
							End If
						End If
					End If

					If m_FileCopyStates.Count <> 0 Then
						If Not CancelCopy Then
							' If encrypted block, decrypt
							If Len(Request.SymKey) > 0 AndAlso (Request.Flags And FileTaskRequest.FileTaskFlags.DoNotUseEncrypt) = 0 AndAlso (FileBuf.BlockType And FileBuffer.sectDescFlags.EncryptListPaths) AndAlso FileBuf.Buffer IsNot Nothing AndAlso FileBuf.DataInBuffer > 0 Then
								If m_SymCrypto Is Nothing Then m_SymCrypto = New SPICrypto.Symmetric(Request.SymKeyType, True)
								g_cFileIOService.GetSymKey(Request.SymKey)

								Dim ByteArrayLoc As Byte() = Nothing
								Dim InData As SPICrypto.Data
								' A payload filling the whole array from offset 0 is decrypted as
								' is. Otherwise the used span is copied into a pooled array first,
								' which is released after decryption.
								If FileBuf.Buffer.Length = FileBuf.DataInBuffer AndAlso FileBuf.BufferOffset = 0 Then
									InData = New SPICrypto.Data(FileBuf.Buffer)
								Else
									ByteArrayLoc = BufferManager.GetBuffer(FileBuf.DataInBuffer - 1)
									Array.Copy(FileBuf.Buffer, FileBuf.BufferOffset, ByteArrayLoc, 0, FileBuf.DataInBuffer)
									InData = New SPICrypto.Data(ByteArrayLoc)
								End If

								' Decrypt Request Buffer
								Dim OutData As SPICrypto.Data = m_SymCrypto.Decrypt(InData)

								' Release original buffer and reset data pointers and length to match decrypted buffer returned
								Dim OriginalBuffer As Byte() = FileBuf.Buffer
								' From here FileBuf.Buffer is the decrypted array, and the
								' received array goes back to the pool.
								FileBuf.Buffer = OutData.Bytes
								FileBuf.BufferOffset = 0
								FileBuf.DataInBuffer = FileBuf.Buffer.Length

								' Release intermediate byte array used for encryption
								If Not ByteArrayLoc Is Nothing Then
									BufferManager.ReleaseBuffer(ByteArrayLoc)
								End If
								' Release original byte array if larger array returned from decryption
								BufferManager.ReleaseBuffer(OriginalBuffer)
							End If

							If Not WriteToFile(FileBuf) Then
								' Handle destination write error by passing results back to origin so that we do not attempt
								' to complete the file
								If (FileBuf.BlockType And FileBuffer.sectDescFlags.ResetDestFile) = 0 Then
									' Walk backwards because RemoveAt runs inside the loop. An
									' overflow error keeps the path and is cleared; any other
									' error drops the path from later writes.
									For idx As Integer = m_FileCopyStates.Count - 1 To 0 Step -1
										Dim CopyState As CopyState = m_FileCopyStates(idx)
										Dim DestinationPath As ActionPath = Request.ActionPaths(CopyState.PathIdx)

										If Not CopyState.CopyError Is Nothing Then
											DestinationPath.ResultEx = CopyState.CopyError
											If DestinationPath.ResultEx.EventCategory <> MELRADEXBase.EventCategory.MELRADEX_EVT_CAT_FILE_WRITE_OVERFLOW Then
												DestinationPath.ActionResult = ActionPath.ActionResults.Skipped
												m_FileCopyStates.RemoveAt(idx)
											Else
												' Do not return this temporary error to the Origin.  Origin now will later request a resend of the entire file.
												CopyState.FIOItem.LastMELRADEXException = Nothing
											End If
										End If
									Next

									' The same request object carries the ReportPause. Buffers and
									' action are restored right after the call, so the rest of
									' this pass still sees the original block.
									Dim RequestAction As FileTaskRequest.ActionRequests = Request.FileAction
									Dim SourceBuffer As FileBuffer = Request.Buffer
									Dim SourceBuffers As List(Of FileBuffer) = Request.FileBuffers
									Request.Buffer = Nothing
									Request.FileBuffers = Nothing
									Request.FileAction = ActionRequests.ReportPause
									Request.DestinationFileTaskId = Request.OriginFileTaskId
									m_RequestComplete(Request)
									Request.FileAction = RequestAction
									Request.Buffer = SourceBuffer
									Request.FileBuffers = SourceBuffers

									' After a cancel, the next DequeueBuffer returns Nothing and
									' the cancel branch at the top ends the loop.
									If CancelCopy Then
										Continue Do
									ElseIf m_FileCopyStates.Count = 0 Then
										' Setup for action above where we remove CopyState objects as they are reported to origin
										CancelCopy = True
										Continue Do
									End If
								End If
							End If

							' ReportPause, ReportSuccess, ReportFileCopySuccess, ReportCopyOrMovePathSuccess, ReportCopyPathFailed
							If (FileBuf.BlockType And FileBuffer.sectDescFlags.ResetDestFile) OrElse Not m_LocalFileTask Is Nothing Then
								' Report status to origin or display, or report complete in case of local FileCopy
								For Each CopyState As CopyState In m_FileCopyStates
									Dim DestinationPath As ActionPath = Request.ActionPaths(CopyState.PathIdx)
									' Capture any instance of Warning. This situation allows the copy to continue, but flags the Origin to request a complete
									'	resend of the whole file.
									If CopyState.CopyError Is Nothing OrElse CopyState.CopyError.EventCategory = MELRADEXBase.EventCategory.MELRADEX_EVT_CAT_FILE_WRITE_OVERFLOW OrElse CopyState.CopyError.EventCategory = MELRADEXBase.EventCategory.MELRADEX_EVT_CAT_FILE_INTEGRITY_ERROR OrElse CopyState.CopyError.EventSeverity < MELRADEXBase.EventSeverity.MELRADEX_EVT_SEV_WARNING Then
										DestinationPath.CopyStats = CopyState.Stats.Clone
										If FileBuf.BlockType And FileBuffer.sectDescFlags.ResetDestFile Then
											' Completed, inform origin entire checksum for path is correct.
											DestinationPath.ActionResult = ActionPath.ActionResults.SuccessfulComplete
											DestinationPath.ResultEx = CopyState.CopyError
											' Clear the copy error var in case it grabbed a warning earlier
											CopyState.CopyError = Nothing
											CopyState.FIOItem.LastWriteBlockSeqNumber = 0
											CopyState.FIOItem.InitializeNewHash(CopyState.HashProvider)
											CopyState.FIOItem.LastMELRADEXException = Nothing
											CopyState.Stats.HashValue = Nothing
										End If
									Else
										DestinationPath.ActionResult = ActionPath.ActionResults.Skipped
										DestinationPath.ResultEx = CopyState.CopyError
									End If
								Next
								Request.DestinationFileTaskId = Request.OriginFileTaskId

							Else
								' Ignore everything except ReportSuccess
								Continue Do
							End If

							' Summed over the remaining paths. Two destinations with 1,000 bytes
							' each report 2,000.
							Request.BytesCopied = 0
							For Each fcsItem In m_FileCopyStates
								Request.BytesCopied += fcsItem.Stats.BytesCopied
							Next
							m_RequestComplete(Request)		' Assure that command/block processessor acknowledges status
						End If
					End If
				End If
			Loop Until False
		Catch Ex As Threading.ThreadAbortException
			'Do nothing
		Catch ex As Exception
			SPI_AssertNotify(ex)
			CancelCopy = True
		Finally
			Try
				' Clear our local buffer queue
				Using MELRADEXReaderWriterWait.CreateWriteLock(m_LockBufferQueue)
					m_BufferQueue.Clear()
				End Using

				' Release any servicebus alternate stream locks
				If m_LockedAltStreams Then
					s_LockAltStreamCopies.ReleaseMutex()
					m_LockedAltStreams = False
				End If
				' Nothing if Dispose has already run.
				If Not m_BufferAvailable Is Nothing Then m_BufferAvailable.Set()

				' Need to release g_cFileIOService if we are a file task in the copy
				RaiseEvent CopyBlockTaskTerminated(OriginFileTaskId)

				' Assure that CopyBlockTask object is released from FileIOService
				g_cFileIOService.TerminateCopyBlockTask(OriginFileTaskId)

				Dispose()
			Catch ex As Exception
				SPI_AssertErrAttach(ex)
			End Try

			cSPI.MELRADEXExit(MELRADEXEnterId)
			cSPI.ThreadRelease()
		End Try
	End Sub

	Friend Property CancelCopy As Boolean
		Get
			Return m_CancelCopy
		End Get
		Set(ByVal Value As Boolean)
			' Only a change acts, so a second True keeps the first recorded caller.
			If Value <> m_CancelCopy Then
				m_CancelCopy = Value
				cSPI.cMELRADEXLog.InsertMsg(ModuleName & $"CancelCopy={Value}, OriginFileTaskId={m_OriginFileTaskId.ToString}")
				' Log who initiated the cancel for future analysis
				If Value Then
					' Record who did the deed
					m_CanceledBy = MELRADEXBase.StackTrace(True, 2)
					' Wakes the thread blocked in DequeueBuffer.
					If Not m_BufferAvailable Is Nothing Then m_BufferAvailable.Set()
				End If
			End If
		End Set
	End Property

	Public ReadOnly Property OriginFileTaskId As Guid
		Get
			Return m_OriginFileTaskId
		End Get
	End Property

	Public Sub EnqueueBuffer(ByVal Request As FileTaskRequest, ByVal FromLocal As Boolean)
		' Static in an instance method, so each task keeps its own counter starting at 1. Only
		' local requests are numbered.
		Static RequestOrder As Integer = 1
		Dim MELRADEXEnterId As Integer
		Dim QueueComplete As Boolean = False
		Try
			cSPI.LogTaskId = m_JobDisplayId
			MELRADEXEnterId = cSPI.MELRADEXEnter(ModuleName & ".EnqueueBuffer")

			If FromLocal Then
				Request.RequestOrder = RequestOrder
				RequestOrder += 1
				Request.WhenToProcess = DateTime.UtcNow
			End If

			If CBool(Request.FileAction = ActionRequests.StopOrigin) Then
				CancelCopy = True
			Else
				' To make sure the packets go in order, we get a lock here.
				Using MELRADEXReaderWriterWait.CreateWriteLock(m_LockBufferQueue)
					Dim FBuf As FileBuffer = Request.Buffer

					LastActivityTime = DateTime.UtcNow
					If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Enqueuing SequenceNumber={FBuf.SequenceNumber:n0}, BlockOffset={FBuf.BlockOffset:n0}, ParentRequestId={Request.ParentRequestId}, m_BufferQueue.Count={m_BufferQueue.Count:n0}" & Environment.NewLine &
							$"Expected Sequence={Me.LastSequenceNumberQueued + 1:n0}, m_BuffersOutOfSequence.Count={m_BuffersOutOfSequence.Count:n0}")

					If CancelCopy Then
						If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Buffer dropped due to cancellation in process.", True)
						Return
					Else
						' Arrival of the block the resend timer is waiting for clears the request.
						' The drain below may record a new gap.
						If FBuf.SequenceNumber = m_LowestMissingSequenceNumber Then
							' Disable request to find a missing sequence block
							m_LowestMissingSequenceNumber = 0
						End If
						If FBuf.SequenceNumber <> Me.LastSequenceNumberQueued + 1 Then
							' If sequence number is the next one we expect to be queued up for writing, place it in the queue to be written.
							' Otherwise, put this buffer into a sorted buffer structure until we do get the next expected sequence number.
							If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Block is out of sequence: Expected={Me.LastSequenceNumberQueued + 1:n0}, Received:{FBuf.SequenceNumber:n0}. ")
							' With 10 last queued, block 7 or an already parked 12 is discarded.
							If FBuf.SequenceNumber <= Me.LastSequenceNumberQueued OrElse m_BuffersOutOfSequence.ContainsKey(FBuf.SequenceNumber) Then
								If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Ignoring duplicate buffer sequence received. Sequence number={FBuf.SequenceNumber}")
								Return
							End If

							' We are only concerned based on buffers missed prior to the last buffer read
							If FBuf.BlockType And FileBuffer.sectDescFlags.EofTransfer Then
								' Only moves the missing number forward. With 40 last queued and 0
								' recorded, the value becomes 41.
								If m_LowestMissingSequenceNumber < LastSequenceNumberQueued Then m_LowestMissingSequenceNumber = LastSequenceNumberQueued + 1
								If m_ClonedRequest Is Nothing Then m_ClonedRequest = Request.Clone(False, False, False)
								If m_MissingBlockTimer Is Nothing Then
									m_MissingBlockTimer = New Timers.Timer
									m_MissingBlockTimer.Interval = 300
									m_MissingBlockTimer.Enabled = True
								End If
								m_BuffersOutOfSequence.Add(FBuf.SequenceNumber, Request)
								Return
							ElseIf m_BuffersOutOfSequence.Count > FileTask.s_MaxOutOfSequence OrElse Math.Abs(FBuf.SequenceNumber - LastSequenceNumberQueued) > FileTask.s_MaxOutOfSequence Then
								' As soon as one comes in too far out of the current sequence, we drop going forward looking for further ones
								CancelCopy = True
								Dim ErrorMsg As String = $"Buffer dropped or received out of sequence. Looking for={Me.LastSequenceNumberQueued + 1:n0}, Last received={FBuf.SequenceNumber:n0}"
								If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(ErrorMsg, True)
								' Only the first sequence error is reported to the origin. The
								' callback runs in the Finally block, after the queue lock is
								' released.
								If m_CopyBlockErrorReturned = False Then
									' Search for the beginning of the path that needs to be sent over
									g_cFileIOService.ServiceSet.ReleaseBuffers(Request)
									Request.Buffer = Nothing
									Request.FileBuffers = Nothing
									Request.FileAction = ActionRequests.ReportPause
									Dim MELRADEXEx As New MELRADEXException(cSPI, Nothing, 0, ErrorMsg, MELRADEXBase.EventSeverity.MELRADEX_EVT_SEV_ERROR, MELRADEXBase.EventCategory.MELRADEX_EVT_CAT_FILE_INVALID_SEQ_NUMBER_RECOVERABLE)
									For Each ap In From a In Request.ActionPaths Where Not a Is Nothing
										ap.ActionResult = ActionPath.ActionResults.Failed
										ap.ResultEx = MELRADEXEx
									Next
									Request.DestinationFileTaskId = Request.OriginFileTaskId
									m_FileCopyStates = New List(Of CopyState)
									QueueComplete = True
								End If
								Return
							Else
								' Out of sequence, but not beyond the window of queue system - handle
								m_BuffersOutOfSequence.Add(FBuf.SequenceNumber, Request)
								Return
							End If
						End If

						m_BufferQueue.Enqueue(Request)
						If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"EnqueueBuffer RequestId={Request.RequestId}, WhenToProcess.ToLocalTime={Request.WhenToProcess.ToLocalTime:yyyy-MM-dd HH:mm:ss}, RequestOrder={Request.RequestOrder:n0}")
						' Pull as many out of the queue that are now in sequence
						If FBuf.BlockType And FileBuffer.sectDescFlags.ResetDestFile Then
							' Last block send the supplemental information, start over with block 1
							' Reset lowest missing sequence number
							Me.LastSequenceNumberQueued = 0
							m_LowestMissingSequenceNumber = 0
							If m_ResendsRequested AndAlso cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Number of resend block requests made = {m_ResendsRequested}")
						Else
							Me.LastSequenceNumberQueued = FBuf.SequenceNumber
						End If
						Dim aRequest As FileTaskRequest = Nothing
						' Check for anything out of order that is now in order and flush it through
						While m_BuffersOutOfSequence.Count
							' Drain parked blocks while they continue the sequence. With 5 last
							' queued and 6, 7 and 9 parked, 6 and 7 are queued and the loop stops
							' at 8. That sets m_LowestMissingSequenceNumber to 8 so the resend
							' timer asks for it.
							If Not m_BuffersOutOfSequence.TryGetValue(Me.LastSequenceNumberQueued + 1, aRequest) Then
								' Nothing sequential has been queued up yet
								m_LowestMissingSequenceNumber = Me.LastSequenceNumberQueued + 1
								Exit While
							End If
							m_BuffersOutOfSequence.Remove(Me.LastSequenceNumberQueued + 1)

							FBuf = aRequest.Buffer
							m_BufferQueue.Enqueue(aRequest)
							' A ResetDestFile block drained from the parked list also restarts
							' numbering at 0.
							If FBuf.BlockType And FileBuffer.sectDescFlags.ResetDestFile Then
								' Start over with block 1
								Me.LastSequenceNumberQueued = 0
							Else
								Me.LastSequenceNumberQueued = FBuf.SequenceNumber
							End If
							If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Enqueued from out of sequence queue, Buffer sequence={FBuf.SequenceNumber:n0}, out of sequence count={m_BuffersOutOfSequence.Count:n0}" & Environment.NewLine &
								$"RequestId={aRequest.RequestId}, WhenToProcess.ToLocalTime={aRequest.WhenToProcess.ToLocalTime:yyyy-MM-dd HH:mm:ss}, RequestOrder={aRequest.RequestOrder:n0}")
						End While
					End If
				End Using
				' Let the world know we probably have a buffer available
				m_BufferAvailable.Set()
			End If
		Catch ex As Exception
			SPI_AssertNotify(ex)
		Finally
			' m_CopyBlockErrorReturned keeps this error report to a single one.
			If QueueComplete Then
				' Pass back to origin an invalid sequence number error for this buffer
				m_RequestComplete(Request)
				m_CopyBlockErrorReturned = True
			End If
			cSPI.MELRADEXExit(MELRADEXEnterId)
		End Try
	End Sub

	Private Function DequeueBuffer() As FileTaskRequest
		Dim MELRADEXEnterId As Integer
		Dim Result As FileTaskRequest = Nothing
		Try
			MELRADEXEnterId = cSPI.MELRADEXEnter(ModuleName & ".DequeueBuffer")

			While Result Is Nothing
				Dim isResumeBuffer As Boolean = False
				' To make sure the packets go in order, we get a lock here.
				Using MELRADEXReaderWriterWait.CreateWriteLock(m_LockBufferQueue)
					If CancelCopy Then
						Exit Try
					Else
						If m_BufferQueue.Count = 0 Then
							' Reset happens only under the lock and only when the queue is empty.
							' Enqueuers add under the same lock and Set afterwards, so a block
							' enqueued between this Reset and the wait below still wakes the
							' thread.
							m_BufferAvailable.Reset()
						Else
							Result = m_BufferQueue.Dequeue
							If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"DequeueBuffer RequestId={Result.RequestId}, WhenToProcess.ToLocalTime={Result.WhenToProcess.ToLocalTime:yyyy-MM-dd HH:mm:ss}, RequestOrder={Result.RequestOrder:n0}, m_BufferQueue.Count={m_BufferQueue.Count:n0}")
							' A ResumeSendsFromOrigin block asks the origin to resume sending once
							' it is taken off the queue. The block itself is still returned for
							' writing.
							isResumeBuffer = CBool(Result.Buffer.BlockType And FileBuffer.sectDescFlags.ResumeSendsFromOrigin)
						End If
					End If
				End Using

				If CancelCopy Then Exit Try
				If Not Result Is Nothing Then
					LastActivityTime = DateTime.UtcNow
					If isResumeBuffer Then
						Dim ResumeReq As FileTaskRequest = Result.Clone(False, False, False)
						ResumeReq.FileBuffers = Nothing
						' The resume request carries only positioning fields plus
						' UseCallingToDestination, no data.
						ResumeReq.Buffer = New FileBuffer With {.BlockType = Result.Buffer.BlockType Or FileBuffer.sectDescFlags.UseCallingToDestination, .BlockOffset = Result.Buffer.BlockOffset, .BytesProcessed = Result.Buffer.BytesProcessed, .SequenceNumber = Result.Buffer.SequenceNumber}
						ResumeReq.FileAction = ActionRequests.Write
						ResumeReq.ActionPaths = Nothing
						ResumeReq.TaskQueueTime = DateTime.UtcNow
						ResumeReq.DestinationFileTaskId = ResumeReq.OriginFileTaskId
						If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Sending resume for Buffer. SequenceNumber={ResumeReq.Buffer.SequenceNumber:n0}, m_BufferQueue.Count={m_BufferQueue.Count:n0}, RequestId={ResumeReq.RequestId.ToString}, ParentRequestId={ResumeReq.ParentRequestId.ToString}")
						Dim wrEx As MELRADEXException = Nothing
						If Not m_LocalFileTask Is Nothing Then
							' Local tasks are resumed directly. Remote origins are reached through
							' the service.
							m_LocalFileTask.PauseOrResumeDestWriter(ResumeReq, False)
						Else
							' Push the delayed processing buffer back out th the full processing of FileTaskRequestComplete
							wrEx = g_cFileIOService.FileTaskRequestComplete(ResumeReq)
						End If

						If Not wrEx Is Nothing Then cSPI.cMELRADEXLog.InsertMsg($"Exception returned trying to resume sends - {wrEx}")
					End If
					Exit Try
				Else
					' Wait here until a buffer becomes available.  We expect to be needing to be canceled at some point
					m_BufferAvailable.WaitOne()
				End If
			End While
		Catch Ex As Threading.ThreadAbortException
			SPI_AssertErrAttach(Ex)
		Catch ex As Exception
			SPI_AssertNotify(ex)
		Finally
			cSPI.MELRADEXExit(MELRADEXEnterId)
		End Try
		Return Result
	End Function

	' Returns True if successful
	Private Function WriteToFile(ByVal FileBuf As FileBuffer) As Boolean
		Dim MELRADEXEnterId As Integer
		Dim SavedBufferedLineCount As Integer

		WriteToFile = True
		Try
			cSPI.LogTaskId = m_JobDisplayId
			SavedBufferedLineCount = cSPI.cMELRADEXLog.BufferedLinesMax
			cSPI.cMELRADEXLog.BufferedLinesMax = ServiceBus.DefaultBufferedLinesMax
			MELRADEXEnterId = cSPI.MELRADEXEnter(ModuleName & ".WriteToFile")

			If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Writing buffer: " + FileBuf.ToString)

			JobState.LastJobReference = DateTime.UtcNow

			' The coalescing buffer is created only for a block under 131,072 bytes that is
			' neither final nor encrypted. It is reused until a ResetDestFile block releases it.
			If m_LocalWriteBuffer Is Nothing AndAlso (FileBuf.BlockType And FileBuffer.sectDescFlags.ResetDestFile) = 0 AndAlso (FileBuf.BlockType And FileBuffer.sectDescFlags.Encrypted) = 0 AndAlso FileBuf.DataInBuffer < 131072 Then
				m_LocalWriteBuffer = New FileBuffer
				With m_LocalWriteBuffer
					.BlockOffset = 0
					.Buffer = BufferManager.GetBuffer(262144)
					.BufferOffset = 0
					.BytesProcessed = 0
					.DataInBuffer = 0
					.HeaderBytesInBuffer = 0
					.SignatureRecursionLevel = 0
					.StreamId = WinAPIs.StreamIds.Invalid
					.StreamName = ""
				End With
			End If

			If (FileBuf.BlockType And FileBuffer.sectDescFlags.Encrypted) AndAlso Not m_LocalWriteBuffer Is Nothing AndAlso m_LocalWriteBuffer.DataInBuffer > 0 Then
				If Not FlushWriteBuffer(m_LocalWriteBuffer) Then
					WriteToFile = False
					Exit Try
				End If
				m_LocalWriteBuffer.DataInBuffer = 0
				m_LocalWriteBuffer.BufferOffset = 0
				m_LocalWriteBuffer.HeaderBytesInBuffer = 0
			End If

			If m_LocalWriteBuffer Is Nothing OrElse (FileBuf.BlockType And FileBuffer.sectDescFlags.Encrypted) Then
				If Not FlushWriteBuffer(FileBuf) Then WriteToFile = False
				Exit Try
			End If

			' With a 262,144-byte array the direct-write threshold is 262,144 - 16,000 = 246,144
			' bytes.
			If FileBuf.DataInBuffer >= (m_LocalWriteBuffer.Buffer.Length - 16000) OrElse (FileBuf.BlockType And FileBuffer.sectDescFlags.ResetDestFile) Then
				If m_LocalWriteBuffer.DataInBuffer > 0 Then
					If Not FlushWriteBuffer(m_LocalWriteBuffer) Then
						WriteToFile = False
						Exit Try
					End If
					m_LocalWriteBuffer.DataInBuffer = 0
					m_LocalWriteBuffer.BufferOffset = 0
					m_LocalWriteBuffer.HeaderBytesInBuffer = 0
				End If
				If Not FlushWriteBuffer(FileBuf) Then
					WriteToFile = False
					Exit Try
				End If
				If (FileBuf.BlockType And FileBuffer.sectDescFlags.ResetDestFile) Then
					BufferManager.ReleaseBuffer(m_LocalWriteBuffer.Buffer)
					m_LocalWriteBuffer = Nothing
				End If
			Else
				' Write what we can to the local write buffer
				Dim BytesMoving As Integer = m_LocalWriteBuffer.Buffer.Length - m_LocalWriteBuffer.DataInBuffer
				If FileBuf.DataInBuffer < BytesMoving Then BytesMoving = FileBuf.DataInBuffer
				Array.Copy(FileBuf.Buffer, 0, m_LocalWriteBuffer.Buffer, m_LocalWriteBuffer.DataInBuffer, BytesMoving)
				m_LocalWriteBuffer.DataInBuffer += BytesMoving
				' The coalesced buffer takes the block type of the last block appended to it.
				m_LocalWriteBuffer.BlockType = FileBuf.BlockType
				m_LocalWriteBuffer.HeaderBytesInBuffer += FileBuf.HeaderBytesInBuffer
				If (m_LocalWriteBuffer.Buffer.Length - m_LocalWriteBuffer.DataInBuffer) < 16000 Then
					' No more room in write buffer, flush and reset
					If Not FlushWriteBuffer(m_LocalWriteBuffer) Then
						WriteToFile = False
						Exit Try
					End If
					m_LocalWriteBuffer.DataInBuffer = 0
					m_LocalWriteBuffer.BufferOffset = 0
					m_LocalWriteBuffer.HeaderBytesInBuffer = 0
					' Check for extra data to place in new buffer
					If BytesMoving < FileBuf.DataInBuffer Then
						Array.Copy(FileBuf.Buffer, BytesMoving, m_LocalWriteBuffer.Buffer, 0, FileBuf.DataInBuffer - BytesMoving)
						m_LocalWriteBuffer.DataInBuffer += (FileBuf.DataInBuffer - BytesMoving)
						m_LocalWriteBuffer.BlockType = FileBuf.BlockType
					End If
				End If
			End If


		Catch Ex As Exception
			' Any exception here marks every path with a write error. The caller then reports them
			' through ReportPause.
			SPI_AssertErrAttach(Ex)
			WriteToFile = False
			For Each fcs In m_FileCopyStates
				fcs.CopyError = New MELRADEXException(cSPI, Ex, 0, "", MELRADEXBase.EventSeverity.MELRADEX_EVT_SEV_ERROR, MELRADEXBase.EventCategory.MELRADEX_EVT_CAT_FILE_WRITE_ERROR)
			Next
		Finally
			cSPI.MELRADEXExit(MELRADEXEnterId)
			cSPI.cMELRADEXLog.BufferedLinesMax = SavedBufferedLineCount
		End Try
	End Function

	Private Function FlushWriteBuffer(ByVal FileBuf As FileBuffer) As Boolean
		Dim BytesProcessed As Integer
		Dim WaitHandlerList As List(Of System.Threading.WaitHandle) = Nothing
		Dim AsyncResultList As List(Of IAsyncResult) = Nothing

		FlushWriteBuffer = True
		Try
			' Write sequence numbers come from the first path's FIOItem counter, not from the
			' sender, because coalescing changes block boundaries. If the counter last wrote 4,
			' this write is 5. The caller must have at least one CopyState.
			FileBuf.SequenceNumber = m_FileCopyStates(0).FIOItem.LastWriteBlockSeqNumber + 1
			If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("FlushWriteBuffer: " & FileBuf.ToString)


			If m_FileCopyStates.Count = 1 Then
				Dim LocCopyState As CopyState = m_FileCopyStates(0)
				FileBuf.BytesProcessed = 0
				If LocCopyState.CopyError Is Nothing Then
					LocCopyState.FIOItem.TraceLogId = m_JobDisplayId
					If Not LocCopyState.FIOItem.Write(FileBuf.Buffer, FileBuf.DataInBuffer, FileBuf.BytesProcessed, BytesProcessed, FileBuf.BlockType, FileBuf.SequenceNumber, FileBuf.HeaderBytesInBuffer, CBool(FileBuf.BlockType And FileBuffer.sectDescFlags.ResumeSendsFromOrigin), LocCopyState.DestLimitBytesPerMS, LocCopyState.DestMachineUpper) Then
						If Not LocCopyState.FIOItem.LastMELRADEXException Is Nothing Then
							LocCopyState.CopyError = LocCopyState.FIOItem.LastMELRADEXException
						Else
							LocCopyState.CopyError = New MELRADEXException(cSPI, Nothing, -LocCopyState.FIOItem.LastError, $"WriteToFile error={LocCopyState.FIOItem.LastError} on path.", MELRADEXBase.EventSeverity.MELRADEX_EVT_SEV_ERROR, MELRADEXBase.EventCategory.MELRADEX_EVT_CAT_FILE_WRITE_ERROR)
						End If
						Return False
					End If
					LocCopyState.CopyError = LocCopyState.FIOItem.LastMELRADEXException
					With LocCopyState.Stats
						.HashValue = LocCopyState.FIOItem.HashValue
						.BytesProcessedAllStreams = LocCopyState.FIOItem.AllStreamsSum
						.BytesProcessedDataStream = LocCopyState.FIOItem.DataStreamSum
						.BytesCopied += FileBuf.BytesProcessed
					End With
				End If
			Else
				AsyncResultList = New List(Of IAsyncResult)
				WaitHandlerList = New List(Of System.Threading.WaitHandle)
				For Each CopyState In m_FileCopyStates
					' The delegate is stored per CopyState so EndInvoke below runs on the same
					' instance that started the write.
					CopyState.WriteDelegate = AddressOf CopyState.FIOItem.Write
					If CopyState.CopyError Is Nothing Then
						CopyState.FIOItem.TraceLogId = m_JobDisplayId
						AsyncResultList.Add(CopyState.WriteDelegate.BeginInvoke(FileBuf.Buffer, FileBuf.DataInBuffer, FileBuf.BytesProcessed, BytesProcessed, FileBuf.BlockType, FileBuf.SequenceNumber, FileBuf.HeaderBytesInBuffer, CBool(FileBuf.BlockType And FileBuffer.sectDescFlags.ResumeSendsFromOrigin), CopyState.DestLimitBytesPerMS, CopyState.DestMachineUpper, Nothing, CopyState))
						WaitHandlerList.Add(AsyncResultList.Last.AsyncWaitHandle)
					End If
				Next
				' When every path already holds an error, nothing is written and True is returned.
				' The errors surface from CopyState.CopyError.
				If WaitHandlerList.Count = 0 Then Return True
				Dim WaitTime As TimeSpan = TimeSpan.FromSeconds(60)
				FileIOService.WaitOnAllHandles(WaitHandlerList, WaitTime)

				' After a cancel the write results are not collected.
				If Not CancelCopy Then
					For Each asyncRes In AsyncResultList
						Dim CopyState As CopyState = asyncRes.AsyncState
						' A write still running after the wait is treated as failed for its path,
						' with the wait time and file path in the message.
						If Not asyncRes.IsCompleted Then
							CopyState.CopyError = New MELRADEXException(cSPI, Nothing, 0, String.Format(SPI_Msg(5787), WaitTime.TotalSeconds, CopyState.FIOItem.FilePath))
							FlushWriteBuffer = False
						Else
							Dim yieldReturn As Boolean
							Try
								yieldReturn = CopyState.WriteDelegate.EndInvoke(FileBuf.BytesProcessed, BytesProcessed, asyncRes)
							Catch exMelradex As MELRADEXException
								yieldReturn = False
								If CopyState.FIOItem.LastMELRADEXException Is Nothing Then CopyState.FIOItem.LastMELRADEXException = exMelradex
							Catch ex As Exception
								yieldReturn = False
								If CopyState.FIOItem.LastMELRADEXException Is Nothing Then CopyState.FIOItem.LastMELRADEXException = New MELRADEXException(cSPI, ex, 0, "", MELRADEXBase.EventSeverity.MELRADEX_EVT_SEV_ERROR, MELRADEXBase.EventCategory.MELRADEX_EVT_CAT_FILE_WRITE_ERROR)
							End Try
							If Not yieldReturn Then
								If Not CopyState.FIOItem.LastMELRADEXException Is Nothing Then
									CopyState.CopyError = CopyState.FIOItem.LastMELRADEXException
								Else
									CopyState.CopyError = New MELRADEXException(cSPI, Nothing, -CopyState.FIOItem.LastError, $"WriteToFile error={CopyState.FIOItem.LastError} on path.", MELRADEXBase.EventSeverity.MELRADEX_EVT_SEV_ERROR, MELRADEXBase.EventCategory.MELRADEX_EVT_CAT_FILE_WRITE_ERROR)
								End If
								FlushWriteBuffer = False
							Else
								CopyState.CopyError = CopyState.FIOItem.LastMELRADEXException
								With CopyState.Stats
									.HashValue = CopyState.FIOItem.HashValue
									.BytesProcessedAllStreams = CopyState.FIOItem.AllStreamsSum
									.BytesProcessedDataStream = CopyState.FIOItem.DataStreamSum
									.BytesCopied += FileBuf.BytesProcessed
									If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"FileCopyState.PathIdx={CopyState.PathIdx:n0}, " & .ToString)
								End With
							End If
						End If
					Next
				End If
			End If
		Catch ex As Exception
			SPI_AssertErrAttach(ex)
			Throw

		Finally
			' Release any disposal needs from wait handlers
			If Not WaitHandlerList Is Nothing Then
				' Only signaled handles are disposed, so the handle of an unfinished write is left
				' alone.
				For Each melradexItem In WaitHandlerList
					SPIComServiceSetLib.ComServiceSet.DisposeWaitHandleIfSignaled(melradexItem)
				Next
				WaitHandlerList = Nothing
			End If
		End Try
	End Function

	' Watchdog check
	Public Sub InactivityCheck()
		If SkipInactivityCheck Then Exit Sub
		Try
			' To make sure the packets go in order, we get a lock here.
			Using MELRADEXReaderWriterWait.CreateWriteLock(m_LockBufferQueue)
				Dim BufferTimeFromNow As TimeSpan = TimeSpan.FromMinutes(5)
				If m_BufferQueue.Count > 0 Then
					BufferTimeFromNow = TimeSpan.FromMinutes(4)
				End If
				If (DateTime.UtcNow - m_LastActivityTime) > BufferTimeFromNow Then
					cSPI.LogTaskId = m_JobDisplayId
					If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(ModuleName & $".InactivityCheck Forcing close due to inactivity. " & Environment.NewLine &
							$"LastActivityTime.ToLocalTime={m_LastActivityTime.ToLocalTime:yyyy-MM-dd HH:mm:ss}, BufferQueue.Count={m_BufferQueue.Count:n0}, m_BuffersOutOfSequence.Count={m_BuffersOutOfSequence.Count:n0}, CancelCopy={CancelCopy}, OriginFileTaskId={OriginFileTaskId}", True)
					CancelCopy = True
					' Release queue to get out of the waitfornext condition
					m_BufferAvailable.Set()
				End If
			End Using
		Catch ex As Exception
			SPI_AssertErrAttach(ex)
		End Try
	End Sub

	''' <summary>
	''' Throttle: the same missing number is requested again no sooner than 3 seconds later, while a
	''' different number is requested at once. The Static counter is per instance.
	''' </summary>
	Private Sub RequestBufferResend(ByVal ResendAll As Boolean)
		Static LocColumnSeqNumber As Integer
		Try
			Dim CheckTime As Date = DateTime.UtcNow

			' Fail safe.  If another request is sent to this function, then enforce a continuing wait to make sure we don't
			' overpressure the system with resend requests
			If LocColumnSeqNumber = m_LowestMissingSequenceNumber AndAlso m_LastResendRequestTime.AddSeconds(3) > CheckTime Then
				Exit Sub
			End If
			' Save the immediate series of the last missing block queued
			LocColumnSeqNumber = m_LowestMissingSequenceNumber

			With m_ClonedRequest
				.UseUdpTransport = False
				.FileBuffers = Nothing
				.Buffer = New FileBuffer With {.BlockType = FileBuffer.sectDescFlags.ResendBufferRequest, .BlockOffset = 0, .BytesProcessed = 0, .SequenceNumber = m_LowestMissingSequenceNumber}
				If ResendAll Then
					.Buffer.BlockType = FileBuffer.sectDescFlags.ResendAllBufferRequest
				End If
				.FileAction = ActionRequests.RetryBlock
				.ActionPaths = Nothing
				.TaskQueueTime = DateTime.UtcNow
				.DestinationFileTaskId = .OriginFileTaskId
				If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Requesting resend for Buffer. SequenceNumber={m_ClonedRequest.Buffer.SequenceNumber:n0}, m_BufferQueue.Count={m_BufferQueue.Count:n0}, RequestId={m_ClonedRequest.RequestId.ToString}, ParentRequestId={m_ClonedRequest.ParentRequestId.ToString}")
				Dim wrEx As MELRADEXException = Nothing
				wrEx = g_cFileIOService.FileTaskRequestComplete(m_ClonedRequest)
				m_ResendsRequested += 1
				If Not wrEx Is Nothing Then cSPI.cMELRADEXLog.InsertMsg($"Exception returned trying to request resend - {wrEx}")
			End With
			m_LastResendRequestTime = CheckTime

		Catch ex As Exception
			Throw
		End Try

	End Sub

	Private Sub m_MissingBlockTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles m_MissingBlockTimer.Elapsed
		Try
			Dim ResendAll As Boolean = False
			' To make sure the packets go in order, we get a lock here.
			Using MELRADEXReaderWriterWait.CreateWriteLock(m_LockBufferQueue)
				If CancelCopy Then Exit Sub
				' Both values being zero means the final ResetDestFile block was queued, so
				' nothing is missing.
				If m_LowestMissingSequenceNumber = 0 AndAlso LastSequenceNumberQueued = 0 Then
					' We must have gotten the EOF send and have everything as we wanted.
					Exit Sub
				End If
				If m_LowestMissingSequenceNumber = 0 Then
					' Get the highest block processed
					If LastSequenceNumberQueued = 0 Then
						Exit Sub
					Else
						If LastActivityTime <= DateTime.UtcNow.AddMilliseconds(-200) Then
							' Assume that we will be asking for last packet to be re-sent.  In the event this value is lower
							' than the expected final packet, then the sender will resend everything...
							m_LowestMissingSequenceNumber = LastSequenceNumberQueued + 1
							ResendAll = True
						Else
							m_MissingBlockTimer.Enabled = True
							Exit Sub
						End If
					End If
				End If
			End Using
			' The resend request is sent outside the queue lock.
			RequestBufferResend(ResendAll)
			m_MissingBlockTimer.Enabled = True

		Catch ex As Exception
			SPI_AssertNotify(ex)
		End Try
	End Sub

	''' <summary>
	''' One per destination path, kept for the life of the task unless the path fails.
	''' </summary>
	Private Class CopyState
		Public Property WriteDelegate As FileIOItem.AsyncWrite
		Public Property FIOItem As FileIOItem
		Public Property CopyError As MELRADEXException
		Public Property PathIdx As Integer
		Public Property Stats As CopyStats
		Public Property HashProvider As SPICrypto.Hash.Provider
		Public Property DestLimitBytesPerMS As Single
		Public Property DestMachineUpper As String
	End Class


#Region " IDisposable Support "
	Private disposedValue As Boolean   ' To detect redundant calls

	' IDisposable
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		Dim melradexEnterId As Integer
		Dim saveBufferedLineCount As Integer
		If Not Me.disposedValue Then
			If disposing Then
				Try
					cSPI.LogTaskId = m_JobDisplayId
					saveBufferedLineCount = cSPI.cMELRADEXLog.BufferedLinesMax
					cSPI.cMELRADEXLog.BufferedLinesMax = ServiceBus.DefaultBufferedLinesMax
					melradexEnterId = cSPI.MELRADEXEnter(ModuleName & ".Dispose")

					' Make sure the copy block thread shuts down
					CancelCopy = True
					If m_LockedAltStreams Then
						s_LockAltStreamCopies.ReleaseMutex()
						m_LockedAltStreams = False
					End If
					If Not m_MissingBlockTimer Is Nothing Then
						m_MissingBlockTimer.Enabled = False
						m_MissingBlockTimer.Dispose()
						m_MissingBlockTimer = Nothing
					End If
					If Not m_Thread Is Nothing Then
						' Joining the current thread would never return.
						If m_Thread.IsAlive AndAlso m_Thread.ManagedThreadId <> Threading.Thread.CurrentThread.ManagedThreadId Then
							Try
								If Not m_BufferAvailable Is Nothing Then m_BufferAvailable.Set()
								m_Thread.Join(TimeSpan.FromSeconds(60))
							Catch Ex2 As Exception
								SPI_AssertErrAttach(Ex2)
							End Try
						End If
						m_Thread = Nothing
					End If
					If OriginFileTaskId <> Guid.Empty Then FileIOItem.ReleaseFileIOForFileTaskId(OriginFileTaskId)
					Using MELRADEXReaderWriterWait.CreateWriteLock(m_LockBufferQueue)
						m_BufferQueue.Clear()
					End Using

					' Parked blocks never reached the writer, so their arrays go back to the pool
					' here.
					If Not m_BuffersOutOfSequence Is Nothing Then
						Dim FBuf As FileBuffer
						For Each Request As FileTaskRequest In m_BuffersOutOfSequence.Values
							FBuf = Request.Buffer
							BufferManager.ReleaseBuffer(FBuf.Buffer)
						Next
						m_BuffersOutOfSequence.Clear()
						m_BuffersOutOfSequence = Nothing
					End If
					If Not m_BufferAvailable Is Nothing Then
						m_BufferAvailable.Dispose()
						m_BufferAvailable = Nothing
					End If
					If Not m_LocalWriteBuffer Is Nothing Then
						BufferManager.ReleaseBuffer(m_LocalWriteBuffer.Buffer)
						m_LocalWriteBuffer = Nothing
					End If
					If Not m_FileCopyStates Is Nothing Then
						m_FileCopyStates.Clear()
						m_FileCopyStates = Nothing
					End If
					' Pairs with the increment in the constructor. Delayed copies may start once
					' the count drops.
					If m_CountedAsBusyFileCopy Then
						g_cFileIOService.NumActiveFileCopiesIncrement(-1)
						g_cFileIOService.QueueDelayedFileCopies()
					End If
					If Not m_SymCrypto Is Nothing Then
						m_SymCrypto.Dispose()
						m_SymCrypto = Nothing
					End If
					If Not m_LockBufferQueue Is Nothing Then
						m_LockBufferQueue.Dispose()
						m_LockBufferQueue = Nothing
					End If
					m_RequestComplete = Nothing
					_JobState = Nothing
					m_ClonedRequest = Nothing
				Catch ex As Exception
					SPI_AssertNotify(ex)
				Finally
					cSPI.MELRADEXExit(melradexEnterId)
					cSPI.cMELRADEXLog.BufferedLinesMax = saveBufferedLineCount
				End Try
			End If

		End If
		' Also set when disposing is False.
		disposedValue = True
	End Sub

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region

	Public Overrides Function ToString() As String
		Dim SB As New System.Text.StringBuilder(2048)
		Using MELRADEXReaderWriterWait.CreateReadLock(m_LockBufferQueue)
			With SB
				.AppendFormat("CopyBlockTask JobDisplayId={0}, JobId={1}", JobState.JobDisplayId, JobState.JobId)
				.Append(Environment.NewLine)
				.AppendFormat("    OriginFileTaskId={0}", OriginFileTaskId)
				.AppendFormat(", m_BufferQueue.Count={0:n0}", m_BufferQueue.Count)
				Return .ToString
			End With
		End Using
	End Function

End Class
