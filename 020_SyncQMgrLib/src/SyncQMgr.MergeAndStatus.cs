using System;
using System.Collections.Generic;
using System.Linq;
using LandaRia;
using ElvaVo;
using SPIComServiceSetLib;
using ZendaTec;
using System.Threading.Tasks;
using SyncSQLDBLib;

namespace SyncQMgrLib
{
	using static MELRADEXBaseSource;

	public partial class SyncQMgr : IDisposable
	{
		/// <summary>
		/// Try to merge the Request with an existing one.
		/// Merged requests will have their ActionResult flags updated to reflect the work done in the Request.
		/// If a merge is successful, the Request is considered COMPLETE and doesn't need further processing.
		/// </summary>
		private bool MergeRequestActions(FileTaskRequest ftRequest)
		{
			// Returns true when the new request is already covered by queued, busy or completed
			// work, so the caller need not process it. Candidates are searched in that order:
			// queued first, then busy, then completed. A request found in one list is never
			// compared with the other two.
			bool boolRetVal = false;
			int intTrace = 0;
			try
			{ // Procedure.Try
				intTrace = cMELRADEX.MELRADEXEnter("SyncQMgr.MergeRequestActions",
					LandaRia.MELRADEXBase.EnterExitTraceLevels.PRIVATE);

				// First, try and merge this request with Requests that are already queued to be processed.
				// If they get merged, they don't need to be processed.
				FileTaskRequest queuedRequest = FindRequest(ftRequest.NodeItemId, ftRequest.PrimaryFileName, false);

				if (queuedRequest == null)
				{
					// Next, try and merge this request with Requests that are currently being processed
					foreach (FileTaskRequest busyRequest in m_BusyRequests.Values)
					{
						if ((busyRequest.NodeItemId == ftRequest.NodeItemId) &&
						    (busyRequest.PrimaryFileName.Equals(ftRequest.PrimaryFileName,
							    StringComparison.InvariantCultureIgnoreCase)))
						{
							// A forwarded request is compared by the action it forwards, so a
							// forward of a copy can absorb a plain copy of the same file.
							FileTaskRequest.ActionRequests
								BusyRequestActionType =
									busyRequest.FileAction; // what 'busyRequest' is doing, unless it's a Forwarded Request, in which case...
							if (BusyRequestActionType == FileTaskRequest.ActionRequests.ForwardRequest)
								BusyRequestActionType =
									busyRequest.ForwardedFileAction; // ...use the request that's getting Forwarded.

							if ((ftRequest.FileAction != BusyRequestActionType) ||
							    (ftRequest.SourcePathIdx != busyRequest.SourcePathIdx))
							{
								if (cMELRADEX.cMELRADEXLog.LogIsActive)
								{
									cMELRADEX.cMELRADEXLog.InsertMsg(String.Format(
										"Matched busy request, but FileAction or Source is different. FileAction={0}, SourcePathIdx={1}. ",
										ftRequest.FileAction, ftRequest.SourcePathIdx), true);
								}

								goto RequestNotMerged;
							}

							// Make sure that the same path actions for have been completed for the same destinations
							foreach (ActionPath thisActionPath in ftRequest.ActionPaths)
							{
								// Only paths of the new request that are still READY need to be
								// matched. Paths already finished by the new request cannot
								// conflict. Paths are paired by IdxPath, so both requests must use
								// the same index layout.
								if (thisActionPath.ActionResult == ActionPath.ActionResults.READY)
								{ // ignore completed ActionPaths
									// First make sure that the destination path objects are the same
									if (
										// The destination path objects are different
										(thisActionPath.ActionResult !=
										 busyRequest.ActionPaths[thisActionPath.IdxPath].ActionResult) ||
										// The destination files happen to be read-only
										((thisActionPath.SuperOpenParams.CurAttributes !=
										  busyRequest.ActionPaths[thisActionPath.IdxPath].SuperOpenParams
											  .CurAttributes) ||
										 ((!busyRequest.IsFolder) &&
										  (thisActionPath.SuperOpenParams.CurFileSize !=
										   busyRequest.ActionPaths[thisActionPath.IdxPath].SuperOpenParams
											   .CurFileSize ||
										   thisActionPath.SuperOpenParams.NewFileSize !=
										   busyRequest.ActionPaths[thisActionPath.IdxPath].SuperOpenParams
											   .NewFileSize ||
										   thisActionPath.SuperOpenParams.NewLastWriteTime !=
										   busyRequest.ActionPaths[thisActionPath.IdxPath].SuperOpenParams
											   .NewLastWriteTime || // new timestamp for requested copy
										   thisActionPath.SuperOpenParams.CurLastWriteTime !=
										   busyRequest.ActionPaths[thisActionPath.IdxPath].SuperOpenParams
											   .CurLastWriteTime)) || // current timestamp on the copy
										 thisActionPath.SuperOpenParams.NewAttributes !=
										 busyRequest.ActionPaths[thisActionPath.IdxPath].SuperOpenParams
											 .NewAttributes)
									)
									{
										if (cMELRADEX.cMELRADEXLog.LogIsActive)
										{
											cMELRADEX.cMELRADEXLog.InsertMsg(String.Format(
												"Busy request found, but path action is different. ActionResult={0}, IdxPath={1}. ",
												thisActionPath.ActionResult, thisActionPath.IdxPath), true);
										}

										goto RequestNotMerged;
									}
								}
							}

							// YES! If we reach this point, then all paths are equal, so we don't have to queue this request to do file management
							if (cMELRADEX.cMELRADEXLog.LogIsActive)
							{
								cMELRADEX.cMELRADEXLog.InsertMsg(String.Format(
									"Request merged into Busy request. NodeItemId={0}, FileName={1}. ",
									ftRequest.NodeItemId, ftRequest.PrimaryFileName), true);
							}

							boolRetVal = true;
							// Jumping past the finally block still runs it, so the exit trace is
							// always written.
							goto NextExit;
						} // if NodeItemId matches...
					} // foreach(busyRequest)

					// Also check to see if an existing Completed Request is pertinent
					foreach (FileTaskRequest completedRequest in m_CompletedRequestQueue)
					{
						if ((completedRequest.NodeItemId == ftRequest.NodeItemId) &&
						    (completedRequest.PrimaryFileName.Equals(ftRequest.PrimaryFileName,
							    StringComparison.InvariantCultureIgnoreCase)))
						{
							if ((ftRequest.FileAction != completedRequest.FileAction) ||
							    (ftRequest.SourcePathIdx != completedRequest.SourcePathIdx))
							{
								if (cMELRADEX.cMELRADEXLog.LogIsActive)
								{
									cMELRADEX.cMELRADEXLog.InsertMsg(String.Format(
										"Completed request found, but FileAction or Source is different. FileAction={0}, SourcePathIdx={1}. ",
										ftRequest.FileAction, ftRequest.SourcePathIdx), true);
								}

								goto RequestNotMerged;
							}

							// Make sure that the same path actions for have been completed for the same destinations
							foreach (ActionPath thisActionPath in ftRequest.ActionPaths)
							{
								if (thisActionPath.ActionResult ==
								    ActionPath.ActionResults.READY) // ignore completed ActionPaths
								{
									// A completed request only absorbs this one if that path
									// finished OK with the same target attributes. For files it
									// also needs the same new size and the same new write time.
									if (
										// The path wasn't completed...
										((completedRequest.ActionPaths[thisActionPath.IdxPath].ActionResult !=
										  ActionPath.ActionResults.OK) ||
										 // ...or the folder Attributes were wrong in the FileIO operation
										 (thisActionPath.SuperOpenParams.NewAttributes !=
										  completedRequest.ActionPaths[thisActionPath.IdxPath].SuperOpenParams
											  .NewAttributes) ||
										 // ...or the file was the wrong size
										 ((!completedRequest.IsFolder) &&
										  (thisActionPath.SuperOpenParams.NewFileSize !=
										   completedRequest.ActionPaths[thisActionPath.IdxPath].SuperOpenParams
											   .NewFileSize ||
										   thisActionPath.SuperOpenParams.NewLastWriteTime !=
										   completedRequest.ActionPaths[thisActionPath.IdxPath].SuperOpenParams
											   .NewLastWriteTime))) // new timestamp for requested copy
									)
									{
										if (cMELRADEX.cMELRADEXLog.LogIsActive)
										{
											cMELRADEX.cMELRADEXLog.InsertMsg(String.Format(
												"Completed request found, but path action is different. Completed ActionResult={0}. ",
												completedRequest.ActionPaths[thisActionPath.IdxPath].ActionResult), true);
										}

										goto RequestNotMerged;
									}
								}
							}

							if (cMELRADEX.cMELRADEXLog.LogIsActive)
							{
								cMELRADEX.cMELRADEXLog.InsertMsg(String.Format(
									"Request merged into Completed request. NodeItemId={0}, FileName={1}. ",
									ftRequest.NodeItemId, ftRequest.PrimaryFileName), true);
							}

							boolRetVal = true;
							goto NextExit;
						} // if NodeItemId matches...
					} // foreach(completedRequest)

					// It wasn't merged.
					goto RequestNotMerged;
				} // if no request found for merge

				// Added 1-6-19 - If one is Ftp, both have to be
				if ((ftRequest.HasFtpActionPath) || (queuedRequest.HasFtpActionPath))
				{
					// Merging is refused when exactly one of the two requests has an FTP path.
					// When both do, every READY path on each side must itself be FTP.
					bool unableToMerge = ((!ftRequest.HasFtpActionPath) || (!queuedRequest.HasFtpActionPath));
					if (!unableToMerge)
					{
						// Checking for both cases of Ftp mismatch, one more time in case of partially done multiple actionpath requests.
						// If the Ftp source is not Ftp, all destinations better be Ftp
						foreach (ActionPath thisActionPath in ftRequest.ActionPaths)
						{
							// Null slots are skipped here but not in the later path loops, so
							// those loops depend on the arrays having no null entries.
							if (thisActionPath == null)
								continue;
							if (!thisActionPath.IsFTP && thisActionPath.ActionResult == ActionPath.ActionResults.READY)
							{
								unableToMerge = true;
								break;
							}
						}

						// If the Queued source is not Ftp, all destinations better be Ftp
						if (!unableToMerge)
						{
							foreach (ActionPath thisActionPath in queuedRequest.ActionPaths)
							{
								if (thisActionPath == null)
									continue;
								if (!thisActionPath.IsFTP &&
								    thisActionPath.ActionResult == ActionPath.ActionResults.READY)
								{
									unableToMerge = true;
									break;
								}
							}
						}
					} // if (!unableToMerge) - avoid second guess on which source to use for FTP test

					if (unableToMerge)
					{
						if (cMELRADEX.cMELRADEXLog.LogIsActive)
						{
							cMELRADEX.cMELRADEXLog.InsertMsg(String.Format(
								"Unable to merge Requests due to mix of Ftp and non-Ftp paths. NodeItemId={0}, FileName={1}. ",
								ftRequest.NodeItemId, ftRequest.PrimaryFileName), true);
						}

						goto RequestNotMerged;
					}
				} // if one request has FTP ActioPaths

				// They match by name & path, make sure they match by requested action and number of paths
				if ((ftRequest.FileAction != queuedRequest.FileAction) ||
				    (ftRequest.SourcePathIdx != queuedRequest.SourcePathIdx) ||
				    // We're going to queue this if the paths aren't precisely the same. E.g. Symbolic Links might send out events without reporting the source path.
				    (ftRequest.ActionPaths.Count() != queuedRequest.ActionPaths.Count()))
				{
					if (cMELRADEX.cMELRADEXLog.LogIsActive)
					{
						cMELRADEX.cMELRADEXLog.InsertMsg(String.Format(
							"Unable to merge Requests due to different FileAction, source, or path count. FileAction={0}, SourcePathIdx={1}. ",
							ftRequest.FileAction, ftRequest.SourcePathIdx), true);
					}

					goto RequestNotMerged;
				}

				// Update any forward looking ActionPaths with newly completed works.
				foreach (ActionPath thisActionPath in ftRequest.ActionPaths)
				{
					// Find forward looking paths, then merge completed works
					if ((ftRequest.ActionPaths[thisActionPath.IdxPath].ActionResult ==
					     ActionPath.ActionResults.READY) &&
					    (!ftRequest.ActionPaths[thisActionPath.IdxPath].IsSourcePath))
					{
						foreach (ActionPath queuedPath in queuedRequest.ActionPaths)
						{
							// A READY destination in the queued request whose type flags overlap
							// this path means both would write the same kind of destination, so
							// the requests stay separate. RefreshRequestPathInfo is exempt, since
							// both of its sides can be READY at once.
							if ((!queuedPath.IsSourcePath) && // some path for the same host & port...
							    (queuedPath.ActionResult ==
							     ActionPath.ActionResults.READY) && // that's ready for action &...
							    (ftRequest.FileAction !=
							     FileTaskRequest.ActionRequests.RefreshRequestPathInfo) &&
							    // RefreshRequestPathInfo is a special case.  where they can both be READY.
							    ((thisActionPath.DestinationTypeFlag & queuedPath.DestinationTypeFlag) !=
							     0)) // Remaining destination flags are checked at a lower level so we can report more granularly
							{
								// Going to add this to the queue, they're not equal.
								if (cMELRADEX.cMELRADEXLog.LogIsActive)
								{
									cMELRADEX.cMELRADEXLog.InsertMsg(String.Format(
										"Unable to merge Requests due to differing destination types. NodeItemId={0}, FileName={1}, DestinationTypeFlags={2}. ",
										ftRequest.NodeItemId, ftRequest.PrimaryFileName,
										thisActionPath.DestinationTypeFlag.ToString()), true);
								}

								goto RequestNotMerged;
							}
						}
					}
				} // foreach(ftRequest.ActionPath)

				foreach (ActionPath thisActionPath in ftRequest.ActionPaths)
				{
					if ((ftRequest.ActionPaths[thisActionPath.IdxPath].ActionResult ==
					     ActionPath.ActionResults.READY) &&
					    (!ftRequest.ActionPaths[thisActionPath.IdxPath].IsSourcePath))
					{
						// Okay, merge this completed path present in the queued path
						queuedRequest.ActionPaths[thisActionPath.IdxPath] = thisActionPath;
					}
				}

				// If we've made it here, the Request has been completed by the current operation.
				if (cMELRADEX.cMELRADEXLog.LogIsActive)
				{
					cMELRADEX.cMELRADEXLog.InsertMsg(String.Format(
						"Request merged into queued request. NodeItemId={0}, FileName={1}. ", ftRequest.NodeItemId,
						ftRequest.PrimaryFileName), true);
				}

				// The label sits after the success assignment, so every jump to it leaves the
				// result false.
				boolRetVal = true;
				RequestNotMerged:
				;
			}
			catch (Exception e)
			{
				MELRADEX_AssertErrAttach(e);
				throw;
			} // procedure.catch
			finally
			{
				cMELRADEX.MELRADEXExit(intTrace);
			} // procedure.try

			NextExit:
			;
			return boolRetVal;
		} // MergeRequestActions()



		/// <summary>
		/// Maximum number of threads that we want working at any point in time (used to be 'MaxNumberThreads').
		/// This is a heavy CPU intensive task for each thread.
		/// </summary>
		public int MaxThreadPoolSize
		{
			get
			{
				// Zero or a negative value means the size has not been set. The default is the
				// processor count, capped at 16. For example, 24 logical processors give 16, and 8
				// give 8.
				if (_MaxThreadPoolSize <= 0)
				{
					// This will only get the processors for our affinity, which may be less than the total available, but there's no reasonable way to guess which is best, maybe do better in the future.
					_MaxThreadPoolSize = Environment.ProcessorCount;

					// Cap at 16
					if (_MaxThreadPoolSize > 16)
					{ // let's not go overboard...
						_MaxThreadPoolSize = 16;
					} // if
				}

				// Trigger a background task to possibly recompute the value infrequently
				if (DateTime.UtcNow >= m_NextMaxThreadCalc)
				{
					// Pushing the next recompute time to the maximum date stops this getter from
					// starting more background tasks until m_NextMaxThreadCalc is set again.
					m_NextMaxThreadCalc = MELRADEXBase.DBDateSafeMax;

					// Start an async task to compute the max thread count
					Task.Factory.StartNew(() => { ComputeMaxThreads(); });
				}


				// This value is returned right now
				return _MaxThreadPoolSize;
			}

			set
			{
				// Cap at 32, though this is not likely the actual count due to resource constraints
				_MaxThreadPoolSize = value;
				// Values set here are clamped to the range 0 to 32. Setting 0 makes the getter
				// fall back to the processor count on its next read.
				if (_MaxThreadPoolSize > 32)
				{ // let's not go overboard...
					_MaxThreadPoolSize = 32;
				} // if
				else if (_MaxThreadPoolSize < 0)
				{
					_MaxThreadPoolSize = 0;
				} // else
			}
		} // MaxThreadPoolSize property

		/// <summary>
		/// Determines copied files, not synchronized.
		/// </summary>
		public void GetActiveFileCopyStatus(ref List<ZendaTec.FileActionStatus> StatusList)
		{
			int intTrace = 0;
			try
			{ // Procedure.Try
				intTrace = cMELRADEX.MELRADEXEnter("SyncQMgr.GetActiveFileCopyStatus",
					LandaRia.MELRADEXBase.EnterExitTraceLevels.PRIVATE /* overrides method default of PRIVATE */);

				// Host names are collected case-insensitively, so each remote host is asked for
				// copy progress once per call.
				HashSet<string> ServerNamesToQuery = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

				// Copied from SyncImportQMgrPane.GetQueuedStatus()
				try
				{
					// The lock only covers the walk over the busy requests. It is released before
					// any remote host is called, so slow socket calls never hold up the queues.
					LockJrnlQueues.WaitOne();

					// Iterate the busy requests, reporting transfers in progress
					foreach (FileTaskRequest busyRequest in m_BusyRequests.Values)
					{
						if (busyRequest.IsCopyAction)
						{
							// Remember which servers refer to this ActionPost
							for (int i = 0; i <= busyRequest.ActionPaths.GetUpperBound(0); i++)
							{
								ActionPath currPath = busyRequest.ActionPaths[i];

								// Only source paths qualify since we don't know which destination is responsible for this
								if ((currPath.ActionResult == ActionPath.ActionResults.READY) && currPath.IsSourcePath)
								{
									// Make sure we don't put this host in the list more than once
									if (!ServerNamesToQuery.Contains(currPath.ComServerNameUpper))
									{
										ServerNamesToQuery.Add(currPath.ComServerNameUpper);
									}
								}
							} // for(thisActionPath)
						}
						else if ((busyRequest.Flags & FileTaskRequestFlags.HoldForWorkInProcess) == 0)
						{
							// Build a list of IO tasks that are active but not part of a transfer
							if (StatusList == null)
							{
								StatusList = new List<FileActionStatus>();
								StatusList.Capacity = 16;
							}

							FileActionStatus newStatus = new FileActionStatus();
							newStatus.BytesCopied = 0;
							newStatus.BytesTransmitted = 0;
							newStatus.FileSize = 0;
							newStatus.SourceRoot = "";

							// Make up for servers that aren't visible to SureSync
							List<string> DestinationRoots = new List<string>();

							for (int i = 0; i <= busyRequest.ActionPaths.GetUpperBound(0); i++)
							{
								ActionPath currPath = busyRequest.ActionPaths[i];

								if (currPath.IsSourcePath)
								{
									newStatus.SourceRoot = String.Format("[{0}]{1}", currPath.ComServerName,
										currPath.RootPath);
								} // if()
								else if (currPath.ActionResult == ActionPath.ActionResults.READY)
								{
									DestinationRoots.Add(String.Format("[{0}]{1}", currPath.ComServerName,
										currPath.RootPath)); // ...building the FileRoots list.
								}
							} // for

							// Two possible failures, if no source found, or no destinations
							if ((newStatus.SourceRoot ?? "").Length == 0)
							{
								// No Source found, if no destinations too, then the path is completed and no status's are needed - skip this ActionPath
								if (DestinationRoots.Count == 0)
									continue; // out of foreach() path since this path is uninteresting

								newStatus.SourceRoot = DestinationRoots[0];
							}

							newStatus.DestRoots = DestinationRoots.ToArray();

							newStatus.FileAction =
								busyRequest.FileAction; // ...show what is actually being performed.
							if (busyRequest.FileAction == FileTaskRequest.ActionRequests.ForwardRequest)
								newStatus.FileAction = busyRequest
									.ForwardedFileAction; // ...which case, report the forwarded action.
							newStatus.FileName = busyRequest.PrimaryFileName;
							newStatus.StartTime = busyRequest.TaskStartTime;
							newStatus.SubFolder = busyRequest.Subfolder;
							if (busyRequest.IsFolder)
							{
								newStatus.Flags |=
									FileActionStatus.FileActionFlags
										.IsFolder; // ... so can be identified when actual file size isn't reported (e.g. Source connection is a part-time device and that device is in standby)
							} // if()

							StatusList.Add(newStatus);
						}
					} // foreach(busyRequest)
				}
				catch (Exception e)
				{
					MELRADEX_AssertErrAttach(e);
					throw;
				} // try / finally
				finally
				{
					LockJrnlQueues.ReleaseMutex();
				} // try / finally

				// ...while still intending to iterate the mapped error list...
				foreach (string trgHostNameUpper in ServerNamesToQuery)
				{
					// Find the com object for the source computer
					ComServiceItem TargetService = m_ComServiceSet.FindServiceByComputerName(trgHostNameUpper);

					// To guard against recoverable, but unexpected, problems (such as a host to strip out previously installed)
					if (TargetService == null)
					{
						cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Failed to find ComServiceItem Id={0}", trgHostNameUpper),
							true, true);
						continue; // foreach()
					}

					// Hosts without a FileIO connection are skipped rather than contacted, so this
					// status call does not wait on a connection.
					if (TargetService
						.FileIOConnected) /* don't want long socket operations in process while holding the lock */
					{
						try
						{
							FileActionStatus[] CopyStatus = TargetService.GetCopyProgress();

							// A null return value implies that remote procedure was never even called
							if (CopyStatus != null)
							{
								// Went out to the remote host, wasn't busy, so enumerate this status and forget about the remote host until we need it again.
								if (StatusList == null)
								{
									StatusList = new List<FileActionStatus>();
									StatusList.Capacity = CopyStatus.Length;
								} // if()

								// A null return from the remote host adds nothing. A non-null
								// array is appended whole.
								for (int i = 0; i <= CopyStatus.GetUpperBound(0); i++)
								{
									StatusList.Add(CopyStatus[i]);
								}
							}
						} // try
						catch (Exception e)
						{
							// A failure on one host is logged as a warning and the loop moves on
							// to the next host, so one bad host does not stop the report.
							cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, MELRADEXBase.EventSeverity.spiErrSeverityWarning,
								MELRADEXBase.EventCategory.spiErrCategoryFileIO, e);
						} // catch
					} // if(target.IsConnected)
				} // foreach(targetHostError)
			}
			catch (Exception e)
			{
				MELRADEX_AssertErrAttach(e);
				throw;
			} // procedure.catch
			finally
			{
				// If will return a zero-length array after returning records, make sure that the other app stops collecting data (one empty response) before we resume sending data.
				if ((GetActiveFileCopyStatus_PriorRequestReturnedRecords) &&
				    ((StatusList == null) || (StatusList.Count == 0)))
				{
					GetActiveFileCopyStatus_PriorRequestReturnedRecords = false;

					// But since it's not null...
					if (StatusList == null)
						StatusList = new List<FileActionStatus>();
				} // if(initialize array)

				// Note the most recently returned valid data
				if ((StatusList != null) && (StatusList.Count > 0))
				{
					GetActiveFileCopyStatus_PriorRequestReturnedRecords = true;
				} // if(note reset condition)

				cMELRADEX.MELRADEXExit(intTrace);
			} // procedure.try
		}

		/// <summary>
		/// Determine work outstanding, not started
		/// </summary>
		public void GetQueuedEventStatus(ref List<FileActionStatus> StatusList, ref int LastQueueCount,
			ref string LastQueuedPath)
		{
			int intTrace = 0;
			try
			{ // Procedure.Try
				intTrace = cMELRADEX.MELRADEXEnter("SyncQMgr.GetQueuedEventStatus",
					LandaRia.MELRADEXBase.EnterExitTraceLevels.PRIVATE /* overrides method default of PRIVATE */);

				// Copied from SyncImportQMgrPane.GetQueueStatus()
				LockJrnlQueues.WaitOne();

				//-----------------------
				// Determine queue counts
				int CountToReport = (
					from r in m_RequestQueue.Values
					where (!r.IsFolder || r.PrimaryFileName != SureSyncTempFolder)
					select r.QID
					).Count();
				int NumDelayedRequestQueue = (
					from ftReq in m_DelayedRequestQueue
					where (!ftReq.IsFolder || ftReq.PrimaryFileName != SureSyncTempFolder)
					select ftReq.QID
					).Count();
				CountToReport += NumDelayedRequestQueue;

				// What to report on the way out...
				int TotalQueued = m_RequestQueue.Count + m_DelayedRequestQueue.Count;
				if (cMELRADEX.cMELRADEXLog.LogIsActive)
				{
					cMELRADEX.cMELRADEXLog.InsertMsg(
						String.Format("TotalQueued={0:n0}, CountToReport={1:n0}, m_DelayedRequestQueue.Count={2:n0}",
							TotalQueued, CountToReport, m_DelayedRequestQueue.Count), true);
				}

				//--------------------------
				// Determine if grid updates
				if ((LastQueueCount != CountToReport) ||
				    ((m_RequestQueue.Count > 0) && (LastQueuedPath !=
				                                    (m_RequestQueue.Values.ElementAt(0).NodeItemId +
				                                     m_RequestQueue.Values.ElementAt(0).PrimaryFileName))))
				{
					//---------------------------------
					// Create a list of STATUS RECORDS, representing queued FileTask requests. 
					//------
					// Report for active request queue origins
					foreach (KeyValuePair<string, FileTaskRequest> qRequestElem in m_RequestQueue)
					{
						FileTaskRequest queuedRequest = qRequestElem.Value;

						// Only report up to 20 requests to user
						if (queuedRequest.PrimaryFileName != SureSyncTempFolder)
						{
							if (StatusList == null)
							{
								StatusList = new List<FileActionStatus>();

								// I don't want the grid to have so many elements, setting this could be ignored as a hint, but whatever - this is the HOPE
								if (CountToReport >= 20)
									StatusList.Capacity = 20;
								else
									StatusList.Capacity = CountToReport;
							} // if()

							FileActionStatus newStatus = new FileActionStatus();
							newStatus.BytesCopied = 0;
							newStatus.BytesTransmitted = 0;
							newStatus.FileSize = 0;

							List<string> DestinationRoots = new List<string>();
							for (int i = 0; i <= queuedRequest.ActionPaths.GetUpperBound(0); i++)
							{
								ActionPath currPath = queuedRequest.ActionPaths[i];

								// Not interested in queued work for paths that won't do anything.
								if (currPath.ActionResult == ActionPath.ActionResults.READY)
								{
									// The size is taken only from the source path, because a
									// destination can report a size that differs from what will be
									// copied.
									if (currPath.IsSourcePath)
									{
										newStatus.SourceRoot = String.Format("[{0}]{1}", currPath.ComServerName,
											currPath.RootPath);
										// Only take size from the source action, because NTFS can often grow beyond expectation.
										if (currPath.SuperOpenParams != null)
											newStatus.FileSize = currPath.SuperOpenParams.CurFileSize;
									} // if()
									else
									{
										DestinationRoots.Add(String.Format("[{0}]{1}", currPath.ComServerName,
											currPath.RootPath)); // ...building the FileRoots list.
									} // else
								} // if(work will happen)
							} // for

							newStatus.DestRoots = DestinationRoots.ToArray();

							newStatus.FileAction =
								queuedRequest.FileAction; // ...show what will actually be performed.
							newStatus.FileName = queuedRequest.PrimaryFileName;
							// For queued work, StartTime shows when the request is due to run, not
							// when it started.
							newStatus.StartTime = queuedRequest.WhenToProcess;
							newStatus.SubFolder = queuedRequest.Subfolder;
							StatusList.Add(newStatus);

							if (StatusList.Count >= 20)
								break; // foreach(), only 20 on the top of the queue.
						}
					} // foreach(rqQueuedRequest)


					//---------------------------------
					// Create a list of STATUS RECORDS, representing queued FileTask requests. 
					//------
					// Report for active request queue origins
					foreach (FileTaskRequest queuedRequest in m_DelayedRequestQueue)
					{
						if ((StatusList != null) && (StatusList.Count >= 20))
							break;
						// Only report up to 20 requests to user
						if (queuedRequest.PrimaryFileName != SureSyncTempFolder)
						{
							if (StatusList == null)
							{
								StatusList = new List<FileActionStatus>();

								// I don't want the grid to have so many elements, setting this could be ignored as a hint, but whatever - this is the HOPE
								if (CountToReport >= 20)
									StatusList.Capacity = 20;
								else
									StatusList.Capacity = CountToReport;
							} // if()

							FileActionStatus newStatus = new FileActionStatus();
							newStatus.BytesCopied = 0;
							newStatus.BytesTransmitted = 0;
							newStatus.FileSize = 0;

							List<string> DestinationRoots = new List<string>();
							for (int i = 0; i <= queuedRequest.ActionPaths.GetUpperBound(0); i++)
							{
								ActionPath currPath = queuedRequest.ActionPaths[i];

								// Not interested in queued work for paths that won't do anything.
								if (currPath.ActionResult == ActionPath.ActionResults.READY)
								{
									if (currPath.IsSourcePath)
									{
										newStatus.SourceRoot = String.Format("[{0}]{1}", currPath.ComServerName,
											currPath.RootPath);
										// Only take size from the source action, because NTFS can often grow beyond expectation.
										if (currPath.SuperOpenParams != null)
											newStatus.FileSize = currPath.SuperOpenParams.CurFileSize;
									} // if()
									else
									{
										DestinationRoots.Add(String.Format("[{0}]{1}", currPath.ComServerName,
											currPath.RootPath)); // ...building the FileRoots list.
									} // else
								} // if(work will happen)
							} // for

							newStatus.DestRoots = DestinationRoots.ToArray();

							newStatus.FileAction =
								queuedRequest.FileAction; // ...show what will actually be performed.
							newStatus.FileName = queuedRequest.PrimaryFileName;
							newStatus.StartTime = queuedRequest.WhenToProcess;
							newStatus.SubFolder = queuedRequest.Subfolder;
							StatusList.Add(newStatus);

							if (StatusList.Count >= 20)
								break; // foreach(), only 20 on the top of the queue.
						}
					} // foreach(rqQueuedRequest)

					LastQueueCount = CountToReport;
					// When the main queue is empty, the head marker is cleared even if delayed
					// requests remain. A later non-empty queue then always differs from it.
					if ((LastQueueCount > 0) && (m_RequestQueue.Count > 0))
					{
						LastQueuedPath = m_RequestQueue.Values.ElementAt(0).NodeItemId +
						                 m_RequestQueue.Values.ElementAt(0).PrimaryFileName;
					} // if
					else
					{
						LastQueuedPath = "";
					} // else
				} // if
			}
			catch (Exception e)
			{
				MELRADEX_AssertErrAttach(e);
				throw;
			} // procedure.catch
			finally
			{
				cMELRADEX.MELRADEXExit(intTrace);
				LockJrnlQueues.ReleaseMutex();
			} // procedure.try
		} // GetQueuedEventStatus()


		/// <summary>
		/// Marks every READY path on the lost root as OFFLINE in this relationship's queued and
		/// delayed requests. Any request left with no other pending destination is dropped.
		/// </summary>
		public void MarkLostPaths(int IdxRel, int IdxRoot /* determined by caller, likely NodeMgr.SyncNodeToUI */)
		{
			int intTrace = 0;
			try
			{ // Procedure.Try
				intTrace = cMELRADEX.MELRADEXEnter("SyncQMgr.MarkLostPaths",
					LandaRia.MELRADEXBase.EnterExitTraceLevels.PRIVATE /* overrides method default of PRIVATE */);

				// Only mess with requests after taking the lock
				LockJrnlQueues.WaitOne();

				// Empty and remove any cached event history for the affected lost root.
				lock (m_SelfGenChangeEventsLock)
				{
					// The key packs IdxRel into the high 32 bits and IdxRoot into the low 32 bits.
					// For example, IdxRel 3 and IdxRoot 5 give 0x0000000300000005, which is
					// 12884901893.
					long elemKey = ((long) IdxRel << 32) | IdxRoot;
					SelfGenEventRoot selfGenRoot = null;
					if (m_SelfGenEventRoots.TryGetValue(elemKey, out selfGenRoot))
					{
						// Simulate that these self-genned events expired without being consumed
						selfGenRoot.SelfGenChangeEvents.Clear();
						selfGenRoot.NextSelfGenExpires.Clear();
						selfGenRoot.NextSelfChangeExpire = MELRADEXBase.DBDateSafeMax;
					} // if()
				} // lock(m_SelfGenChangeEventsLock)

				// Early on, we did a top-down.  With work in process, we may have already
				// processed the relationship before all prior jobs finished.  It should take
				// one extra pass through here to find and abandon those prior requests.
				bool changed;
				FileTaskRequest queuedRequest;
				// Removing an entry invalidates the enumeration, so each removal breaks out and
				// the scan starts again. The loop ends after a pass that removes nothing.
				do
				{
					changed = false;

					foreach (KeyValuePair<string, FileTaskRequest> kpItem in m_RequestQueue)
					{
						queuedRequest = kpItem.Value;
						if (queuedRequest.IdxRel == IdxRel)
						{
							int idxOtherHostPath = 0;
							foreach (ActionPath thisActionResult in queuedRequest.ActionPaths)
							{
								// Paths that are already finished or offline are neither changed
								// nor counted.
								if ((thisActionResult.ActionResult != ActionPath.ActionResults.READY)) continue;

								if (
									// This path matched the lost root...
									(thisActionResult.RootIndex == IdxRoot))
								{
									// Change the status of this path so when the request returns, it will get purged
									thisActionResult.ActionResult = ActionPath.ActionResults.OFFLINE;
									if (cMELRADEX.cMELRADEXLog.LogIsActive)
									{
										cMELRADEX.cMELRADEXLog
											.InsertMsg(String.Format(
												"Offline path set for RequestId={0}, RootPath={1}",
												queuedRequest.RequestId, thisActionResult.RootPath), true);
									}
								} // if(setting status)
								else if (!thisActionResult.IsSourcePath)
								{
									// Any other destination still waiting for useful work
									idxOtherHostPath++;
								} // else
							} // foreach(ActionPath 

							if (idxOtherHostPath == 0)
							{
								// Recursive Directory Scans indirectly create EventLog entries via the tree structure.
								// To avoid memory leaks and force a re-scan to get up-to-date date, erase this request and all associated memory.
								if (m_RequestQueue[kpItem.Key].FileActionsRow != null)
									RemoveFileId(((SyncSQLDBLib.FileAction)(object)m_RequestQueue[kpItem.Key].FileActionsRow).FileId);

								m_RequestQueue.Remove(kpItem.Key);
								FileTaskRequest returnRequest = kpItem.Value;
								// Dropped requests still go through the normal completion path, so
								// their OFFLINE results are reported like any other finished work.
								FileTaskRequestComplete(ref returnRequest);

								changed = true;
								break;
							} // if(other active work to do)
						} // if(found relationship)
					} // foreach
				} while (changed);

				// Also search thru the delayed requests
				do
				{
					changed = false;

					foreach (FileTaskRequest delayedRequest in m_DelayedRequestQueue)
					{
						if (delayedRequest.IdxRel == IdxRel)
						{
							int idxOtherHostPath = 0;
							foreach (ActionPath thisActionResult in delayedRequest.ActionPaths)
							{
								if ((thisActionResult.ActionResult != ActionPath.ActionResults.READY)) continue;

								if (
									// This path matched the lost root...
									(thisActionResult.RootIndex == IdxRoot))
								{
									// Change the status of this path so when the request returns, it will get purged
									thisActionResult.ActionResult = ActionPath.ActionResults.OFFLINE;
									if (cMELRADEX.cMELRADEXLog.LogIsActive)
									{
										cMELRADEX.cMELRADEXLog
											.InsertMsg(String.Format(
												"Offline path set for RequestId={0}, RootPath={1}",
												delayedRequest.RequestId, thisActionResult.RootPath), true);
									}
								} // if(setting status)
								else if (!thisActionResult.IsSourcePath)
								{
									// Any other destination still waiting for useful work
									idxOtherHostPath++;
								} // else
							} // foreach(ActionPath)

							if (idxOtherHostPath == 0)
							{
								// Recursive Directory Scans indirectly create EventLog entries via the tree structure.
								// To avoid memory leaks and force a re-scan to get up-to-date date, erase this request and all associated memory.
								m_DelayedRequestQueue.Remove(delayedRequest);
								FileTaskRequest returnRequest = delayedRequest;
								FileTaskRequestComplete(ref returnRequest);

								changed = true;

								break;
							} // if(other active work to do)
						} // if(found relationship)
					} // foreach
				} while (changed);

				// Adding this here is probably a better spot.
				RequeueDelayedRequests();
			}
			catch (Exception e)
			{
				MELRADEX_AssertErrAttach(e);
				throw;
			} // procedure.catch
			finally
			{
				cMELRADEX.MELRADEXExit(intTrace);
				LockJrnlQueues.ReleaseMutex();
			} // procedure.try
		} // MarkLostPaths()


		/// <summary>
		/// Use this instead of pulling things out of the Async Pool. It applies timing rules.
		/// </summary>
		/// <returns>FileTaskRequest or null.</returns>
		public FileTaskRequest FindCompletedJrnlItem()
		{
			int intTrace = 0;
			int intNumDelayedRequestQueue = 0;
			int intNumCompletedRequestQueue = 0;

			int intNumBusyRequest = 0;
			int intNumJrnlWorkQueue = 0;
			int intNumRequestQueue = 0;

			try
			{ // Procedure.Try
				intTrace = cMELRADEX.MELRADEXEnter("SyncQMgr.FindCompletedJrnlItem",
					LandaRia.MELRADEXBase.EnterExitTraceLevels.PRIVATE /* overrides method default of PRIVATE */);

				LockJrnlQueues.WaitOne();

				// When nothing is busy, the delayed queue is checked regardless of its usual
				// timing.
				if (m_BusyRequests.Count == 0)
					TestDelayedRequestQueue = true;
				RequeueDelayedRequests();

				// Returns the first completed item whose QID is not in use by any other queue.
				// That item is removed before it is returned, so no other caller can receive it.
				foreach (FileTaskRequest ftRequed in m_CompletedJrnlWork)
				{
					if (!QIDInUseCounts(ftRequed, ref intNumJrnlWorkQueue, ref intNumRequestQueue,
						ref intNumDelayedRequestQueue, ref intNumCompletedRequestQueue, ref intNumBusyRequest))
					{
						m_CompletedJrnlWork.Remove(ftRequed);
						return ftRequed;
					}
				}

				// If we make it here, all requests are in use
				return null;
			}
			catch (Exception e)
			{
				MELRADEX_AssertErrAttach(e);
				throw;
			} // procedure.catch
			finally
			{
				if (cMELRADEX.cMELRADEXLog.LogIsActive)
				{
					cMELRADEX.cMELRADEXLog.InsertMsg(string.Format(
						"QIDInUseCounts NumBusyRequest={0:n0}, NumCompletedRequestQueue={1:n0}, m_CompletedJrnlWork={2:n0}\r\n" +
						"    NumDelayedRequestQueue={3:n0}, NumJrnlWorkQueue={4:n0}, NumRequestQueue={5:n0}",
						intNumBusyRequest, intNumCompletedRequestQueue, m_CompletedJrnlWork.Count,
						intNumDelayedRequestQueue, intNumJrnlWorkQueue, intNumRequestQueue), true);
				}

				cMELRADEX.MELRADEXExit(intTrace);
				LockJrnlQueues.ReleaseMutex();
			} // procedure.try
		} // FindCompletedJrnlItem()


		/// <summary>
		/// For NodeMgr - To avoid overlaps in CompletedJrnlWork InUse Count filtering.
		/// </summary>
		public int NumBusyRequests
		{
			// Read without taking the queue lock, so the value can change immediately after it is
			// returned.
			get { return this.m_BusyRequests.Count; }
		} // NumBusyRequests


		/// <summary>
		/// Informs the caller how many scans are scheduled to occur to a tree. 
		/// </summary>
		public int NumCompletedJrnlScans(int IdxRel)
		{
			int intNumScans = 0;
			int intTrace = 0;

			intNumScans = 0;
			try
			{ // Procedure.Try
				intTrace = cMELRADEX.MELRADEXEnter("SyncQMgr.NumCompletedJrnlScans",
					LandaRia.MELRADEXBase.EnterExitTraceLevels
						.PRIVATE /* overrides method default of PRIVATE */);

				LockJrnlQueues.WaitOne();

				foreach (FileTaskRequest ftw in m_CompletedJrnlWork)
				{
					// Only full folder scans count, meaning folder-scan requests for this
					// relationship whose file name is "*".
					if ((ftw.IdxRel == IdxRel) && (ftw.IsFolderScan) && (ftw.PrimaryFileName == "*"))
						intNumScans++;
				}
			}
			catch (Exception e)
			{
				MELRADEX_AssertErrAttach(e);
				throw;
			} // procedure.catch
			finally
			{
				if (cMELRADEX.cMELRADEXLog.LogIsActive)
				{
					cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("NumCompletedJrnlScans={0:n0} for IdxRel={1:n0}", intNumScans,
						IdxRel), true);
				}

				cMELRADEX.MELRADEXExit(intTrace);
				LockJrnlQueues.ReleaseMutex();
			} // procedure.try

			return intNumScans;
		} // NumCompletedJrnlScans()
	} // class SyncQMgr
} // namespace
