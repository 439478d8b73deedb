Imports ZendaTec.FileTaskRequest
Imports ZendaTec

Namespace SyncQMgrLib
Partial Public Class TaskQueueManager
	Implements IDisposable

	Private m_AllowDiskBusyThrottle As Boolean = True
	Public SureSyncTempFolder As String = "~~SureSync.tmp"		' Temp folder used to stage files

	Private m_NextMaxThreadCalc As Date = LandaRia.MELRADEXBase.DBDateZero
	''' <summary>
	''' List of pending file action (copy, create folder, ...) requests for a journal item.
	''' Included in journal event period manager.
	''' </summary>
	Private m_JrnlWorkQueue As New SortedList(Of RequestKey, FileTaskRequest)(60)
	''' <summary>
	''' List of filge action requests completed, which are waiting for the pending file lock counter to reach 0 before being deleted.
	''' Excluded from journal event period manager.
	''' </summary>
	Private m_CompletedJrnlWork As New LinkedList(Of FileTaskRequest)

	''' <summary>
	''' For each item in the journal, an identical set of actions will likely be generated as part of the journal processing.
	''' When a new item is added to the journal request queue, check to see if there are any existing items. If there is,
	''' don't create a new queue item. 
	''' </summary>
	Private m_JrnlWorkQueueIndexes As New Dictionary(Of String, FileTaskRequest)(StringComparer.OrdinalIgnoreCase)
	Private m_JrnlWorkQueued As New Threading.ManualResetEvent(False)

	Private m_RequestQueue As New SortedDictionary(Of String, FileTaskRequest)(StringComparer.OrdinalIgnoreCase)
	Private m_RequestQueued As New Threading.ManualResetEvent(False)

	''' <summary>
	''' Used as part of the queue key so it preserves the order in which work items are added to the queue
	''' </summary>
	Private m_FileTaskRequestSuffix As Integer = 0
	''' <summary>
	''' When the lock holder or disk busy is causing a pause in queue processing, the msTimeDelay metric increases the time the affected queue item
	''' can't be processed. The affected queue item is removed from the queue and saved in the delay request queue until the various delays expire.
	''' </summary>
	Private m_DelayedRequestQueue As New LinkedList(Of FileTaskRequest)

	Private m_BusyRequests As New Dictionary(Of Guid, FileTaskRequest)

	''' <summary>
	''' When the state of a job items changes to preprocessing, it needs to be removed from resorting.
	''' </summary>
	''' <remarks></remarks>
	Private m_CompletedRequestQueue As New Queue(Of FileTaskRequest)(128)
	''' <summary>
	''' Raised when a pending request is completed.
	''' </summary>
	''' <remarks></remarks>
	Private m_CompletedRequestQueued As New Threading.ManualResetEvent(False)
	''' <summary>
	''' Prevents adding a duplicate entry to work queue.
	''' Index represents index within m_WorkQueue
	''' </summary>
	''' <remarks></remarks>
	Private m_QueueIndexes As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
	Private m_BusyFolderDeletesAndRenames As New Dictionary(Of String, Guid)(StringComparer.OrdinalIgnoreCase)
	Private m_QueuedFolderDeletes As New Dictionary(Of String, Guid)(StringComparer.OrdinalIgnoreCase)

	''' <summary>
	''' Used to synchronize access to work queues
	''' </summary>
	''' <remarks></remarks>
	Private _LockJrnlQueues As New LandaRia.MELRADEXMutexTraced("LockJrnlQueues")
	Private m_Terminating As Boolean = False
	Private m_TerminatingRelation As Boolean = False

	''' <summary>
	''' Counts when file locks are about to be released.
	''' </summary>
	''' <remarks>Prevents thread pool from being consumed by waiting for a file lock</remarks>
	Private m_PendingLockCloses As Integer = 0

	Private m_SelfGenEventRoots As New Dictionary(Of Long, SelfGenEventRoot)
	Private m_SelfGenChangeEventsLock As New Object
	Private _LatestJrnlEventQueueTime As Date = Date.UtcNow

	' Updated anytime m_JrnlWorkQueue is locked.
	Private _BusyFileIds As New HashSet(Of Long)
	Private m_BusyFileIds As New Dictionary(Of Long, Integer)

	''' <summary>
	''' Used to add JrnlWorkItem to list of completed file action requests
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function ReQueueCompeletedJrnl(QID As Guid, WhenToProcess As Date) As Boolean
		' Moves the first item in m_CompletedJrnlWork with this QID back into m_JrnlWorkQueue with
		' a new WhenToProcess. Returns False when no parked item has the QID.
		Dim _Sts As Integer
		Dim ptrTask As FileTaskRequest
		Dim bReturnStatus As Boolean = False

		Try
			_Sts = cSPI.MELRADEXEnter("TaskQueueManager.ReQueueCompeletedJrnl", LandaRia.MELRADEXBase.EnterExitTraceLevels.Enter)

			LockJrnlQueues.WaitOne()

			For Each ptrTask In m_CompletedJrnlWork
				With ptrTask
					If .QID = QID Then
						' Exit For must follow this Remove. Removing from the LinkedList
						' invalidates the For Each enumerator, so advancing it would throw.
						m_CompletedJrnlWork.Remove(ptrTask)
						bReturnStatus = True
						.WhenToProcess = WhenToProcess
						' RequestKeyValue must not already be in m_JrnlWorkQueue, because
						' SortedList.Add throws on a duplicate key.
						m_JrnlWorkQueue.Add(ptrTask.RequestKeyValue, ptrTask)
						' Uses the same key form as ReleaseIndexesForJournalItem: NodeItemId
						' followed by the upper-cased PrimaryFileName. If another request already
						' holds this key, its entry is kept.
						Dim Key As String = .NodeItemId & .PrimaryFileName.ToUpperInvariant
						If Not m_JrnlWorkQueueIndexes.ContainsKey(Key) Then
							m_JrnlWorkQueueIndexes.Add(Key, ptrTask)
						End If
						' Set even when WhenToProcess is in the future. GetJrnlWork then resets
						' the event and reports the wait in NextAvailTime.
						m_JrnlWorkQueued.Set()
						If cSPI.cMELRADEXLog.LogIsActive Then
							cSPI.cMELRADEXLog.InsertMsg(String.Format("Re-Queued JrnlItemNumber={0}, IdxRel={1}, QID={2}, WhenToProcess.ToLocalTime={3:yyyy-MM-dd HH:mm:ss}" & vbNewLine _
																															& "Path={4}", _
																															.JrnlItemNumber, .IdxRel, .QID.ToString, .WhenToProcess.ToLocalTime, _
																															.NodeItemId & .PrimaryFileName), True, True)
						End If
						Exit For
					End If
				End With
			Next

		Catch ex As Exception
			SPI_AssertErrAttach(ex)
			Throw
		Finally
			cSPI.MELRADEXExit(_Sts)
			LockJrnlQueues.ReleaseMutex()
		End Try
		Return bReturnStatus
	End Function


	''' <summary>
	''' Fetches the next scheduled JrnlWorkItem if LowJrnlDate has elapsed.
	''' Otherwise, resets m_JrnlWorkQueued.
	''' </summary>
	''' <returns>
	''' Next scheduled journal work request.
	''' Nothing if time or queue is empty.
	''' </returns>
	''' <remarks>Call from journal event manager.  When candidate is found, add NodeItem to JrnlTracker and call JrnlTracker.AddJrnlWork</remarks>
	Public Function GetJrnlWork(ByRef NextAvailTime As Date, Optional AllEntries As Boolean = False) As FileTaskRequest
		Dim _Sts As Integer
		Dim JrnlWorkItem As FileTaskRequest = Nothing

		Try
			_Sts = cSPI.MELRADEXEnter("TaskQueueManager.GetJrnlWork", LandaRia.MELRADEXBase.EnterExitTraceLevels.Enter)

			LockJrnlQueues.WaitOne()

			' DBDateZero means there is no wait time. It stays so when an item is returned or the
			' queue is empty.
			NextAvailTime = LandaRia.MELRADEXBase.DBDateZero
			If m_JrnlWorkQueue.Count > 0 Then
				' Only the first entry in RequestKey order is tested. Later entries are not
				' returned ahead of it, even if they are already due.
				JrnlWorkItem = m_JrnlWorkQueue.Values(0)
				If AllEntries OrElse JrnlWorkItem.WhenToProcess <= Date.UtcNow Then
					' If AllEntries is set, it's assumed that the journal work item was successfully queued. 
					' Otherwise see if time has elapsed before returning the item.
					If Not m_JrnlWorkQueue.Remove(m_JrnlWorkQueue.Keys(0)) Then
						Throw New ApplicationException("Failed to remove journal item from queue. " & vbNewLine _
																					 & JrnlWorkItem.ToString)
					End If
					JrnlWorkItem.JrnlStartTime = Date.UtcNow
					JrnlWorkItem.FileAction = ActionRequests.PreProcessJrnlWork

					' Remove the reference for this JrnlWorkItem to block re-processing before returning it. 
					ReleaseIndexesForJournalItem(JrnlWorkItem)

					' Now if the queue is not empty, set the journal queued flag
					If m_JrnlWorkQueue.Count > 0 Then
						m_JrnlWorkQueued.Set()
					Else
						m_JrnlWorkQueued.Reset()
					End If
				Else
					' NextAvailTime was just set to DBDateZero, so this always takes the head
					' entry's WhenToProcess.
					If JrnlWorkItem.WhenToProcess < NextAvailTime OrElse NextAvailTime = LandaRia.MELRADEXBase.DBDateZero Then
						NextAvailTime = JrnlWorkItem.WhenToProcess
					End If
					m_JrnlWorkQueued.Reset()
					JrnlWorkItem = Nothing
				End If
			Else
				' Index entries should leave with their queue items. Leftovers are only logged,
				' not removed, so they are logged again on every call with an empty queue.
				If m_JrnlWorkQueueIndexes.Count <> 0 AndAlso m_JrnlWorkQueue.Count = 0 Then
					' This is an error
					cSPI.cMELRADEXLog.InsertMsg("JrnlWorkQueueIndexes exist when no Journal entries exist. ", True, True)
					For Each kvp As KeyValuePair(Of String, FileTaskRequest) In m_JrnlWorkQueueIndexes
						cSPI.cMELRADEXLog.InsertMsg(String.Format("Key={0}, JrnlItemNumber={1}",
																								 kvp.Key, kvp.Value.JrnlItemNumber), True, True)
					Next
				End If
				m_JrnlWorkQueued.Reset()
				JrnlWorkItem = Nothing
			End If

		Catch ex As Exception
			SPI_AssertErrAttach(ex)
			Throw
		Finally
			If cSPI.cMELRADEXLog.LogIsActive Then
				If JrnlWorkItem IsNot Nothing Then
					cSPI.cMELRADEXLog.InsertMsg("Returning JrnlItemNumber=" & JrnlWorkItem.JrnlItemNumber, True, True)
				Else
					cSPI.cMELRADEXLog.InsertMsg(String.Format("NextAvailTime.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}", NextAvailTime.ToLocalTime), True, True)
				End If
			End If

			cSPI.MELRADEXExit(_Sts)

			LockJrnlQueues.ReleaseMutex()
		End Try
		Return JrnlWorkItem
	End Function

	''' <summary>
	''' Removes the path key plus one key per ActionPath with a nonzero FRN. Removal is by key only,
	''' so an entry under the same key that points at another request is dropped too.
	''' </summary>
	Private Sub ReleaseIndexesForJournalItem(ftRequest As FileTaskRequest)
		' Must be called within scope of JrnlQueue locked by calling procedure

		With ftRequest
			Dim Key As String = .NodeItemId & .PrimaryFileName.ToUpperInvariant
			m_JrnlWorkQueueIndexes.Remove(Key)
			For Each ptrACP As ActionPath In .ActionPaths
				If ptrACP.FRN.FRN1 <> 0 OrElse ptrACP.FRN.FRN2 <> 0 Then
					' The key is IdxRel, VolumeKey and FRN text joined by "~". For IdxRel 2 and
					' VolumeKey "VOL1" it starts "2~VOL1~".
					Dim tsKey As New System.Text.StringBuilder(256)
					tsKey.Append(ftRequest.IdxRel.ToString)
					tsKey.Append("~"c)
					tsKey.Append(ptrACP.VolumeKey)
					tsKey.Append("~"c)
					tsKey.Append(ptrACP.FRN.ToString)
					m_JrnlWorkQueueIndexes.Remove(tsKey.ToString)
					ptrACP.FRN = Nothing
				End If
			Next
		End With
	End Sub

	''' <summary>
	''' Returns True when the item was released or already disposed. Returns False when it was
	''' parked in m_CompletedJrnlWork because its QID is still in use. Only a released item gets its
	''' file lock passed on or released.
	''' </summary>
	Public Function ReleaseJrnlWorkItem(JrnlWorkItem As FileTaskRequest) As Boolean
		Dim _Sts As Integer

		Try
			_Sts = cSPI.MELRADEXEnter("TaskQueueManager.ReleaseJrnlWorkItem", LandaRia.MELRADEXBase.EnterExitTraceLevels.Enter)

			LockJrnlQueues.WaitOne()

			If JrnlWorkItem.ActionPaths Is Nothing Then
				' In case JrnlWorkItem.Dispose() or JrnlWorkItem.ClearData() has been called, just return True
				cSPI.cMELRADEXLog.InsertMsg("JrnlWorkItem already disposed. " & vbNewLine & JrnlWorkItem.ToString, True, True)
				Return True
			End If
			If ReleaseJrnlWorkItem(JrnlWorkItem, True) Then
				If (JrnlWorkItem.Flags And FileTaskRequest.RequestFlags.FileLockHeldFwkSvr) <> 0 Then

					'Find next requestid to use for file lock
					'	Scan existing work items looking for trigger file name or directory (folder-level events only)

					Dim MoveToJrnlItem As FileTaskRequest
					MoveToJrnlItem = Nothing
					' Only the first ActionPath with a NewFileName is used. Exit For ends the
					' trigger search even when no queued item matches.
					If JrnlWorkItem.TriggerPathIdx >= 0 Then
						For Each ptrPath As ActionPath In JrnlWorkItem.ActionPaths
							If ptrPath IsNot Nothing AndAlso Len(ptrPath.NewFileName) > 0 Then
								Dim TriggerFolderPath As String = cSPI.MELRADEX_GetFileFromPath(ptrPath.NewFileName).ToUpperInvariant
								MoveToJrnlItem = (From rq In m_JrnlWorkQueue.Values
																	Where rq.PrimaryFileName.ToUpperInvariant = TriggerFolderPath
																	Select rq).FirstOrDefault
								Exit For
							End If
						Next
					End If
					' Folder fallback: the lock goes to a queued item whose NodeItemId equals this
					' item's NodeItemId, upper-cased PrimaryFileName and a trailing "\".
					If MoveToJrnlItem Is Nothing AndAlso JrnlWorkItem.IsFolder Then
						Dim SearchString As String = JrnlWorkItem.NodeItemId & JrnlWorkItem.PrimaryFileName.ToUpperInvariant & "\"
						MoveToJrnlItem = (From rq In m_JrnlWorkQueue.Values
															Where rq.NodeItemId = SearchString
															Select rq).FirstOrDefault

					End If
					If MoveToJrnlItem IsNot Nothing Then
						' The lock stays held for the receiving item, so ptrReleaseFileLock is not
						' called and m_PendingLockCloses is unchanged.
						MoveToJrnlItem.Flags = MoveToJrnlItem.Flags Or FileTaskRequest.RequestFlags.FileLockHeldFwkSvr
						If cSPI.cMELRADEXLog.LogIsActive Then
							cSPI.cMELRADEXLog.InsertMsg(String.Format("FileLockHeld flag moved from RequestId={0} to RequestId={1}", JrnlWorkItem.RequestId, MoveToJrnlItem.RequestId), True, True)
						End If
					Else
						ptrReleaseFileLock(JrnlWorkItem)
						m_PendingLockCloses -= 1
					End If
				End If
				Return True
			End If
		Catch ex As Exception
			SPI_AssertErrAttach(ex)
			Throw
		Finally
			cSPI.MELRADEXExit(_Sts)
			LockJrnlQueues.ReleaseMutex()
		End Try
		Return False
	End Function

	''' <summary>
	''' Does not take LockJrnlQueues; callers must already hold it.
	''' </summary>
	Private Function ReleaseJrnlWorkItem(JrnlWorkItem As FileTaskRequest, ByVal RemoveFromJrnlQueue As Boolean) As Boolean
		Dim _Sts As Integer

		Try
			_Sts = cSPI.MELRADEXEnter("TaskQueueManager.ReleaseJrnlWorkItem", LandaRia.MELRADEXBase.EnterExitTraceLevels.Enter)
			If JrnlWorkItem.ActionPaths Is Nothing Then
				cSPI.cMELRADEXLog.InsertMsg("JrnlWorkItem already disposed. " & vbNewLine & JrnlWorkItem.ToString, True, True)
				Return True
			End If
			' While terminating, the item is released whatever QIDInUse reports.
			If Not m_TerminatingRelation AndAlso _
				 Not m_Terminating AndAlso _
				 QIDInUse(JrnlWorkItem) Then
				' Don't release the CompleteJrnlItem unless rest of queued requests have been completed. 
				If cSPI.cMELRADEXLog.LogIsActive Then
					cSPI.cMELRADEXLog.InsertMsg(String.Format("JrnlItemNumber={0}, QID={1}, RequestId={2}, not released. ", _
																							 JrnlWorkItem.JrnlItemNumber, JrnlWorkItem.QID.ToString, JrnlWorkItem.RequestId) & vbNewLine _
																							& "Placed in CompletedJrnlWork. ", True, True)
				End If

				' There is no duplicate check. Each call that finds the QID in use appends the
				' item again, and ReQueueCompeletedJrnl takes back only the first match.
				m_CompletedJrnlWork.AddLast(JrnlWorkItem)
				Return False
			Else
				' When the key is no longer queued, as after GetJrnlWork or the purge methods,
				' nothing is removed here. Indexes are then left to the caller, yet the result is
				' still True.
				If RemoveFromJrnlQueue Then
					Dim Key As RequestKey = JrnlWorkItem.RequestKeyValue
					If m_JrnlWorkQueue.ContainsKey(Key) Then
						If cSPI.cMELRADEXLog.LogIsActive Then
							cSPI.cMELRADEXLog.InsertMsg(String.Format("Releasing JrnlItemNumber={0}, QID={1}, RequestId={2}. ", _
																									 JrnlWorkItem.JrnlItemNumber, JrnlWorkItem.QID.ToString, JrnlWorkItem.RequestId), True, True)
						End If

						ReleaseIndexesForJournalItem(JrnlWorkItem)
						m_JrnlWorkQueue.Remove(Key)
					End If
				End If
				Return True
			End If
		Catch ex As Exception
			SPI_AssertErrAttach(ex)
			Throw
		Finally
			cSPI.MELRADEXExit(_Sts)
		End Try
	End Function

	''' <summary>
	''' True if any queued or parked request of the relation has an ActionPath on the volume with a
	''' nonzero USN at or below USN. Example: for USN 500, path USNs 480 and 500 match, while 0 and
	''' 501 do not.
	''' </summary>
	Public Function JrnlWorkHasOlderUSN(RelationIdx As Integer, VolumeKey As String, USN As Long) As Boolean
		Dim _Sts As Integer
		Dim kvp As KeyValuePair(Of RequestKey, FileTaskRequest)
		Dim ftRequest As FileTaskRequest
		Dim ptrTask As FileTaskRequest
		Dim bReturnStatus As Boolean

		Try
			_Sts = cSPI.MELRADEXEnter("TaskQueueManager.JrnlWorkHasOlderUSN", LandaRia.MELRADEXBase.EnterExitTraceLevels.Enter)
			LockJrnlQueues.WaitOne()
			bReturnStatus = False
			VolumeKey = VolumeKey.ToUpperInvariant
			For Each kvp In m_JrnlWorkQueue
				ftRequest = kvp.Value
				If ftRequest.IdxRel = RelationIdx Then
					' A request without ActionPaths was disposed while still queued. This is
					' treated as an error and thrown rather than skipped.
					If ftRequest.ActionPaths Is Nothing Then
						cSPI.cMELRADEXLog.InsertMsg("Disposed request found in JrnlWorkQueue. " & vbNewLine & ftRequest.ToString, True, True)
						Throw New ApplicationException("Disposed request found in JrnlWorkQueue. ")
					End If
					For Each TestPath As ActionPath In ftRequest.ActionPaths
						If TestPath.VolumeKey = VolumeKey AndAlso TestPath.USN <> 0 AndAlso TestPath.USN <= USN Then
							Return True
						End If
					Next
				End If
			Next
			For Each ptrTask In m_CompletedJrnlWork
				If ptrTask.IdxRel = RelationIdx Then
					If ptrTask.ActionPaths Is Nothing Then
						cSPI.cMELRADEXLog.InsertMsg("Disposed request found in JrnlWorkQueue. " & vbNewLine & ptrTask.ToString, True, True)
						Throw New ApplicationException("Disposed request found in JrnlWorkQueue. ")
					End If
					For Each TestPath As ActionPath In ptrTask.ActionPaths
						If TestPath.VolumeKey = VolumeKey AndAlso TestPath.USN <> 0 AndAlso TestPath.USN <= USN Then
							Return True
						End If
					Next
				End If
			Next
		Catch ex As Exception
			SPI_AssertErrAttach(ex)
			Throw
		Finally
			cSPI.MELRADEXExit(_Sts)
			LockJrnlQueues.ReleaseMutex()
		End Try
		Return bReturnStatus
	End Function

	Public Function JrnlWorkQueueCount(ByRef LowJrnlDate As Date) As Integer
		Dim RetVal As Integer

		LockJrnlQueues.WaitOne()
		RetVal = m_JrnlWorkQueue.Count
		' LowJrnlDate is DBDateSafeMax for an empty queue. Otherwise it is the WhenToProcess of
		' the first entry in RequestKey order.
		LowJrnlDate = LandaRia.MELRADEXBase.DBDateSafeMax
		If RetVal > 0 Then
			LowJrnlDate = m_JrnlWorkQueue.Values(0).WhenToProcess
		End If

		If cSPI.cMELRADEXLog.LogIsActive Then
			cSPI.cMELRADEXLog.InsertMsg(String.Format("JrnlWorkQueue.Count={0:n0}, CompletedJrnlWork.Count={1:n0}, BusyFolderDeletesAndRenames.Count={2:n0}, BusyRequests={3:n0} ", _
																					 m_JrnlWorkQueue.Count, m_CompletedJrnlWork.Count, m_BusyFolderDeletesAndRenames.Count, m_BusyRequests.Count) & vbNewLine _
																					 & String.Format("PendingLockCloses={0:n0}, RequestQueue.Count={1:n0}, DelayedRequestQueue.Count={2:n0}, CompletedRequestQueue.Count={3:n0}", _
																					 m_PendingLockCloses, m_RequestQueue.Count, m_DelayedRequestQueue.Count, m_CompletedRequestQueue.Count) & vbNewLine _
																					 & String.Format("LowJrnlDate.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}, m_QueuedFolderDeletes={1:n0}", _
																					 LowJrnlDate.ToLocalTime, m_QueuedFolderDeletes.Count), True, True)
			For Each kvp As KeyValuePair(Of String, Guid) In m_BusyFolderDeletesAndRenames
				cSPI.cMELRADEXLog.InsertMsg(String.Format("Busy folder delete/rename active for RequestId={0}, NodeItemId={1}", kvp.Value, kvp.Key), True, True)
			Next
		End If
		LockJrnlQueues.ReleaseMutex()
		Return RetVal
	End Function

	''' <summary>
	''' Purges all items in the JrnlWorkQueue for folder and subfolder
	''' Items with FileLockHeldFwkSvr flag will not be removed.
	''' </summary>
	''' <param name="ftRequest">Folder to purge from journals</param>
	''' <returns>Count of items purged, _JrnlWorkQueue.Count - items locked with FileLockHeldFwkSvr flag</returns>
	''' <remarks>Called from FilePeriodScan.ResetJrnlCounts</remarks>
	Public Function JrnlPurgeForFolder(ftRequest As FileTaskRequest) As Integer
		' For a wildcard request (PrimaryFileName ending in "*"), removes items of the same
		' relation whose upper-cased Subfolder is Like the request's Subfolder followed by "*".
		' Otherwise removes non-wildcard items with the same NodeItemId. Both branches leave
		' ftRequest itself and items flagged FileLockHeldFwkSvr in the queue.
		Dim _Sts As Integer
		Dim iCount As Integer = 0

		Try
			_Sts = cSPI.MELRADEXEnter("TaskQueueManager.JrnlPurgeForFolder", LandaRia.MELRADEXBase.EnterExitTraceLevels.Enter)

			LockJrnlQueues.WaitOne()

			If ftRequest.PrimaryFileName.EndsWith("*") Then
				Dim SearchString As String = cSPI.SPI_RemoveLikeCharacters(ftRequest.Subfolder).ToUpperInvariant & "*"
				' Walks backwards so RemoveAt does not shift the entries still to be visited.
				For IDX As Integer = m_JrnlWorkQueue.Count - 1 To 0 Step -1
					With m_JrnlWorkQueue.Values(IDX)
						If .IdxRel = ftRequest.IdxRel AndAlso m_JrnlWorkQueue.Values(IDX) IsNot ftRequest AndAlso _
							 .Subfolder.ToUpperInvariant Like SearchString AndAlso _
							 (.Flags And FileTaskRequest.RequestFlags.FileLockHeldFwkSvr) = 0 Then
							Dim jrnlItem As FileTaskRequest = m_JrnlWorkQueue.Values(IDX)
							ReleaseIndexesForJournalItem(jrnlItem)
							m_JrnlWorkQueue.RemoveAt(IDX)

							' The item is already out of m_JrnlWorkQueue, so this call only parks
							' it or finishes the lock handling. It is counted either way.
							If Not ReleaseJrnlWorkItem(jrnlItem) Then
								'  Not all jobs have completed, no point in trying to release the lock on the JrnlWorkItem
							End If
							iCount += 1
						End If
					End With
				Next
			Else
				For IDX As Integer = m_JrnlWorkQueue.Count - 1 To 0 Step -1
					With m_JrnlWorkQueue.Values(IDX)
						If .NodeItemId = ftRequest.NodeItemId AndAlso m_JrnlWorkQueue.Values(IDX) IsNot ftRequest AndAlso _
							 Not .PrimaryFileName.EndsWith("*") AndAlso _
							 (.Flags And FileTaskRequest.RequestFlags.FileLockHeldFwkSvr) = 0 Then
							Dim jrnlItem As FileTaskRequest = m_JrnlWorkQueue.Values(IDX)
							ReleaseIndexesForJournalItem(jrnlItem)
							m_JrnlWorkQueue.RemoveAt(IDX)

							If Not ReleaseJrnlWorkItem(jrnlItem) Then
								'  Not all jobs have completed, no point in trying to release the lock on the JrnlWorkItem
							End If
							iCount += 1
						End If
					End With
				Next
			End If

		Catch ex As Exception
			SPI_AssertErrAttach(ex)
			Throw
		Finally
			cSPI.MELRADEXExit(_Sts)
			LockJrnlQueues.ReleaseMutex()
		End Try
		Return iCount
	End Function

	''' <summary>
	''' Purges all items in the JrnlWorkQueue for select folder and all subfolders
	''' Items with FileLockHeldFwkSvr flag will not be removed.
	''' </summary>
	''' <param name="IdxRel">Relation for __NodeItem.Idxrel__</param>
	''' <param name="Subfolder">Path to parent folder.  "" returns root folder for relation</param>
	''' <returns>Count of items purged, _JrnlWorkQueue.Count - items locked with FileLockHeldFwkSvr flag</returns>
	''' <remarks>
	''' Called from MsgTarget_UpdateVolumeSnapshot - most circumstances
	''' Additional logic must be added to handle partition-level requests
	''' </remarks>
	Public Function JrnlPurgeSubfolders(IdxRel As Integer, Subfolder As String) As Integer
		' Unlike JrnlPurgeForFolder, this also purges items flagged FileLockHeldFwkSvr. Once such
		' an item is released, ReleaseJrnlWorkItem hands its lock on or releases it.
		Dim _Sts As Integer
		Dim iCount As Integer = 0

		Try
			_Sts = cSPI.MELRADEXEnter("TaskQueueManager.JrnlPurgeSubfolders", LandaRia.MELRADEXBase.EnterExitTraceLevels.Enter)

			LockJrnlQueues.WaitOne()

			' The pattern is IdxRel, "|", the subfolder after SPI_BackslashAtEnd and
			' SPI_RemoveLikeCharacters, upper-cased, then "*". It matches NodeItemIds that start
			' with that text.
			Dim SearchString As String = IdxRel.ToString & "|" & cSPI.SPI_RemoveLikeCharacters(cSPI.MELRADEX_BackslashAtEnd(Subfolder, "\")).ToUpperInvariant & "*"
			For IDX As Integer = m_JrnlWorkQueue.Count - 1 To 0 Step -1
				With m_JrnlWorkQueue.Values(IDX)
					If .IdxRel = IdxRel AndAlso .NodeItemId Like SearchString Then
						Dim jrnlItem As FileTaskRequest = m_JrnlWorkQueue.Values(IDX)
						ReleaseIndexesForJournalItem(jrnlItem)
						m_JrnlWorkQueue.RemoveAt(IDX)

						If Not ReleaseJrnlWorkItem(jrnlItem) Then
							'  Not all jobs have completed, no point in trying to release the lock on the JrnlWorkItem
						End If
						iCount += 1
					End If
				End With
			Next

		Catch ex As Exception
			SPI_AssertErrAttach(ex)
			Throw
		Finally
			cSPI.MELRADEXExit(_Sts)
			LockJrnlQueues.ReleaseMutex()
		End Try
		Return iCount
	End Function

	''' <param name="clsSPI">Standard SPI object</param>
	''' <param name="ComServiceSet">Instance of ComServiceSet for CoService requests</param>
	''' <param name="PrivateTracing">If true this taskq manager will maintain detailed trace configuration</param>
	''' <remarks></remarks>
	Public Sub New(clsSPI As LandaRia.MELRADEXBase, ComServiceSet As SPIComServiceSetLib.ComServiceSet, Optional PrivateTracing As Boolean = True)
		Dim _Sts As Integer

		' Assigned before the Try because SPIEnter and the Finally both use cSPI.
		SPICommonSource.cSPI = clsSPI
		Try
			_Sts = cSPI.MELRADEXEnter("TaskQueueManager.New", LandaRia.MELRADEXBase.EnterExitTraceLevels.Enter)
			cSPI.TraceDLLVersion()

			' Holds the most recently constructed manager.
			_cTaskQueueManager = Me
			MaxThreadPoolSize = 0
			m_PrivateTracing = PrivateTracing
			m_ComServiceSet = ComServiceSet

			' PumpRequests starts before New returns, so it can run before the caller assigns
			' public fields such as ptrReleaseFileLock.
			m_PumpReqThread = New Threading.Thread(AddressOf PumpRequests)

			' A background thread does not keep the process alive at shutdown.
			m_PumpReqThread.IsBackground = True

			m_PumpReqThread.Start()
		Catch ex As Exception
			SPI_AssertErrAttach(ex)
			Throw
		Finally
			cSPI.MELRADEXExit(_Sts)
		End Try
	End Sub

End Class
End Namespace
