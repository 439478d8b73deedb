/*
 * Moves delayed file task requests back into the keyed request queue when they fall due, cancels a
 * job by asking busy services to abort and then emptying every queue, and answers whether a queue
 * id or a whole batch of work is still outstanding. Requeued entries are keyed by the round-trip
 * timestamp of WhenToProcess plus a counter drawn from m_FileTaskRequestSuffix, and
 * m_RequestQueued is set after queue changes so whatever waits on it wakes. Most methods take the
 * LockJrnlQueues mutex, which its owning thread may take again, so ClearQueues and ClearJrnlQueue
 * can nest inside callers that already hold it. The m_Terminating flag short-circuits the queries:
 * QID checks report in use, and completion checks clear the queues and report done. Every method
 * attaches any exception to the MELRADEX trace and rethrows it, and all but QIDInUseCounts bracket
 * their work with MELRADEXEnter and MELRADEXExit.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using System.Linq;
using SPIComServiceSetLib;
using ZendaTec;
using SyncSQLDBLib;
using LandaRia;
using ElvaVo;
using System.Security.Principal;
using System.Runtime.InteropServices;
using System.Threading;
using static LandaRia.MELRADEXBase;

namespace SyncQMgrLib
{
    public partial class SyncQMgr : IDisposable
    {
        /// <summary>
        /// Moves due requests from m_DelayedRequestQueue into m_RequestQueue and keeps the earliest
        /// WhenToProcess seen in RequeueDelayedRequests_NextDelayedDate, so later calls return at
        /// once until that time. A request leaves the delayed queue only if it is due or nothing is
        /// queued or busy, it is not a folder rename or delete blocked by a pending scan or a child
        /// in use, no busy folder delete or rename conflicts with it, and disk-busy throttling does
        /// not hold back its copy.
        /// </summary>
        private void RequeueDelayedRequests()
        {
            // TestDelayedRequestQueue forces a pass even before the next date; it is cleared as
            // soon as the pass begins.
            if (!TestDelayedRequestQueue && DateTime.UtcNow < RequeueDelayedRequests_NextDelayedDate)
                return;                                                             // only execute when the time to so has arrived.
            // The tick returned by MELRADEXEnter is handed back to MELRADEXExit in the finally
            // block; the early return above happens before any Enter.
            int DelayedTick = 0;
            try
            {
                DelayedTick = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("SyncQMgr.RequeueDelayedRequests");
                TestDelayedRequestQueue = false;
                // The date starts at DBDateSafeMax and is lowered to the smallest WhenToProcess
                // visited, including requests moved out in this same pass; with an empty queue it
                // stays at the maximum, so only TestDelayedRequestQueue can trigger the next pass.
                RequeueDelayedRequests_NextDelayedDate = DBDateSafeMax;             // assume no pending items;
                // Release time shared by the copy actions of this pass; DBDateZero means no copy
                // flagged to hold copy starts has been met yet.
                DateTime CopyStartsHoldReleased = DBDateZero;
                // Walking from the last index down means removing the current entry does not shift
                // the entries still to be visited.
                for (int idxReq = m_DelayedRequestQueue.Count - 1; idxReq >= 0; idxReq--)
                {
                    var DelayedRequest = m_DelayedRequestQueue.ElementAt(idxReq);
                    if (DelayedRequest.WhenToProcess < RequeueDelayedRequests_NextDelayedDate)
                        RequeueDelayedRequests_NextDelayedDate = DelayedRequest.WhenToProcess;  // set time for next pending item.
                    // && binds tighter than ||, so a request is taken when it is due, or, whatever
                    // its time, when m_RequestQueue and m_BusyRequests are both empty. Example: an
                    // item due in five seconds is released now if nothing else is queued or busy.
                    if (DelayedRequest.WhenToProcess <= DateTime.UtcNow || m_RequestQueue.Count == 0 && m_BusyRequests.Count == 0)
                    {
                        // process this request, but only when folder delete and folder renames are not scan pending, not delete or rename busy and the target folder
                        // is not in use by a busy item
                        bool Check = !DelayedRequest.IsFolder || DelayedRequest.FileAction != FileTaskRequest.ActionRequests.FileFolderRenamed && DelayedRequest.FileAction != FileTaskRequest.ActionRequests.FileFolderDeleted;
                        // Only folder renames and folder deletes reach this; they pass only when
                        // ptrAnyScanPending reports nothing pending for the request and
                        // ChildItemInUse finds no child in use.
                        if (!Check)
                            Check = !ptrAnyScanPending(DelayedRequest) && !ChildItemInUse(DelayedRequest, false, true);
                        if (Check)
                        {
                            // normal process path
                            if (!IsBusyFolderDeleteOrRename(DelayedRequest, false))
                            {
                                // With throttling on, a copy action is held back if any of its
                                // Move action paths names a service whose DelayFileCopies is set;
                                // the first such path is logged and ends the search.
                                if (m_AllowDiskBusyThrottle)
                                {
                                    if (DelayedRequest.IsCopyAction)
                                    {
                                        bool DelayCopy = false;
                                        foreach (var AP in DelayedRequest.ActionPaths)
                                        {
                                            if (AP.ActionResult == ActionPath.ActionResults.Move)
                                            {
                                                // Services are looked up by the upper-case computer
                                                // name stored on the action path.
                                                var CSIEntry = m_ComServiceSet.FindServiceByComputerName(AP.ComServerNameUpper);
                                                if (CSIEntry.DelayFileCopies)
                                                {
                                                    if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                                                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg($"{CSIEntry.DisplayName()} is too busy to process a new copy action. ");
                                                    DelayCopy = true;
                                                    break;
                                                }
                                            }
                                        }
                                        // A held copy stays in the delayed queue unchanged; its
                                        // time has already lowered the next date, so a later pass
                                        // visits it again.
                                        if (DelayCopy)
                                            continue;   // go onto the next delayed request.
                                    }
                                }
                                // Removal comes only after every check has passed, so a request
                                // that fails any check stays in the delayed queue.
                                m_DelayedRequestQueue.Remove(DelayedRequest);
                                if (DelayedRequest.IsFolder && (DelayedRequest.FileAction == FileTaskRequest.ActionRequests.FileFolderRenamed || DelayedRequest.FileAction == FileTaskRequest.ActionRequests.FileFolderDeleted))
                                {
                                    // Folder Deletes and Folder Renames delayed 500 ms when encountered to allow scanning client to create new folder, so mark this as delayed
                                    // If crross over computers, must give destinatopm folder time to propagate SMB timing., plus destination must be scanned prior to giving them 
                                    // anu priority as bad objects result preventing tracking changes in the folder they belong to.
                                    DelayedRequest.WhenToProcess = DateTime.UtcNow.AddMilliseconds(500);
                                    // The new time lies half a second ahead, so this test holds
                                    // and the folder request is given QueuePriority 100.
                                    if (DelayedRequest.WhenToProcess > DateTime.UtcNow)
                                        DelayedRequest.QueuePriority = 100;
                                }
                                else if (DelayedRequest.IsCopyAction)
                                {
                                    // Hold up release of all copy actions a second so dependencies are established prior to starting copies.
                                    if (CopyStartsHoldReleased > DBDateZero)
                                    {
                                        // Copies visited after a flagged copy in the same pass
                                        // take its release time. Example: if the copy at index 5
                                        // carries FileFolderTaskHoldFolderCopyStarts and the pass
                                        // runs at time T, copies at indices 4 down to 0 get
                                        // WhenToProcess T+1s and QueuePriority 100, while copies
                                        // above index 5 were already released unchanged.
                                        DelayedRequest.WhenToProcess = CopyStartsHoldReleased;
                                        if (DelayedRequest.WhenToProcess > DateTime.UtcNow)
                                            DelayedRequest.QueuePriority = 100;
                                    }
                                    else if ((DelayedRequest.Flags & FileTaskRequest.FlagBits.FileFolderTaskHoldFolderCopyStarts) != 0)
                                    {
                                        // The flagged copy keeps its own WhenToProcess and only
                                        // starts the one-second hold; once the hold is set, the
                                        // branch above handles every later copy, so the hold
                                        // starts at most once per pass.
                                        CopyStartsHoldReleased = DateTime.UtcNow.AddSeconds(1);
                                    }
                                }

                                // now queue the retry.
                                int Suffix = Interlocked.Increment(ref m_FileTaskRequestSuffix);
                                // The key is the round-trip ("o") form of WhenToProcess followed
                                // by the counter padded to ten digits, e.g. suffix 42 becomes
                                // 0000000042; requests with equal times still get distinct keys,
                                // and for UTC times the key's string order follows time first and
                                // then arrival.
                                m_RequestQueue.Add(DelayedRequest.WhenToProcess.ToString("o") + Suffix.ToString("0000000000"), DelayedRequest);
                                // Set after each add so anything waiting on m_RequestQueued sees
                                // the new work.
                                m_RequestQueued.Set();
                                if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg($"Re-Queued to RequestQueue: FileAction={DelayedRequest.FileAction.ToString()}, WhenToProcess.ToLocalTime={DelayedRequest.WhenToProcess.ToLocalTime():yyyy-MM-dd HH:mm:ss}, Path={DelayedRequest.NodeItemId + DelayedRequest.PrimaryFileName}, RequestId={DelayedRequest.RequestId.ToString()}");
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // The exception is attached to the trace and rethrown with throw; which keeps the
                // original stack; the same pattern closes every method here.
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                throw;
            }
            finally
            {
                // The queue state is logged only when logging is on and delayed requests remain
                // after the pass.
                if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive && m_DelayedRequestQueue.Count > 0)
                {
                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg($"{m_DelayedRequestQueue.Count:n0} items in DelayedRequestQueue. NextDelayedDate.ToLocalTime={RequeueDelayedRequests_NextDelayedDate.ToLocalTime():yyyy-MM-dd HH:mm:ss}, m_AllowDiskBusyThrottle={m_AllowDiskBusyThrottle}");
                    // Each remaining delayed request is listed only when the request queue is
                    // empty and the next date is still ahead, that is, when all pending work is
                    // waiting on time alone.
                    if (m_RequestQueue.Count == 0 && RequeueDelayedRequests_NextDelayedDate > DateTime.UtcNow)
                    {
                        foreach (var DelayedRequest in m_DelayedRequestQueue)
                            MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg($"DelayedRequest WhenToProcess.ToLocalTime={DelayedRequest.WhenToProcess.ToLocalTime():yyyy-MM-dd HH:mm:ss}, JrnlItemNumber={DelayedRequest.JrnlItemNumber}, Path={DelayedRequest.NodeItemId + DelayedRequest.PrimaryFileName}");
                    }
                }
                // Exit pairs with the Enter above on every path, including when the loop throws.
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(DelayedTick);
            }
        }
        /// <summary>
        /// Moves every delayed request into the request queue at once, ignoring due times,
        /// throttling and folder checks. All moved requests share one timestamp, so their order
        /// among themselves comes from the counter alone; since the walk runs from the last index
        /// down, later entries get smaller suffixes.
        /// </summary>
        public void QueueAllDelayedRequests()
        {
            // Called when child request complete - parent folder create is waiting for this.
            int DelayedTick = 0;
            try
            {
                DelayedTick = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("SyncQMgr.QueueAllDelayedRequests");
                // The lock is held across the whole move, so no other thread holding
                // LockJrnlQueues sees a request that is in neither queue.
                LockJrnlQueues.WaitOne();
                DateTime ReadyToProcess = DateTime.UtcNow;
                for (int idxReq = m_DelayedRequestQueue.Count - 1; idxReq >= 0; idxReq--)
                {
                    var DelayedRequest = m_DelayedRequestQueue.ElementAt(idxReq);
                    m_DelayedRequestQueue.Remove(DelayedRequest);
                    // Every moved request gets this same time, taken once before the loop.
                    DelayedRequest.WhenToProcess = ReadyToProcess;
                    int Suffix = Interlocked.Increment(ref m_FileTaskRequestSuffix);
                    m_RequestQueue.Add(DelayedRequest.WhenToProcess.ToString("o") + Suffix.ToString("0000000000"), DelayedRequest);
                    if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg($"Re-Queued to RequestQueue: {DelayedRequest.FileAction.ToString()} {DelayedRequest.NodeItemId + DelayedRequest.PrimaryFileName}, RequestId={DelayedRequest.RequestId}");
                }
                // Set once after the whole batch rather than after each request.
                m_RequestQueued.Set();
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                throw;
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(DelayedTick);
                LockJrnlQueues.ReleaseMutex();
            }
        }
        /// <summary>
        /// Stops a job or only its relationship: raises the matching termination flag, optionally
        /// asks each busy service to abort, waits up to ten seconds for m_BusyRequests to drain,
        /// then empties every queue through ClearQueues. CancelRelationOnly sets only
        /// m_TerminatingRelation, which is cleared again at the end; a full cancel sets
        /// m_Terminating, which stays set afterwards.
        /// </summary>
        public void CancelJob(bool CancelRelationOnly, bool CancelBusyTasks = true)
        {
            int CancelTick = 0;
            try
            {
                CancelTick = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("SyncQMgr.CancelJob");
                if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg($"CancelRelationOnly={CancelRelationOnly}, CancelBusyTasks={CancelBusyTasks}");
                // Prevent new requests.
                if (CancelRelationOnly)
                    m_TerminatingRelation = true;
                else
                    m_Terminating = true;

                // With CancelBusyTasks false no abort is sent; the method only waits for busy
                // requests, polling every two seconds instead of every half second.
                if (CancelBusyTasks)
                {
                    // Force scan queues loop to exit.
                    m_RequestQueued.Set();
                    // Request all busy tasks for all services to abend due to relationship/set termination
                    try
                    {
                        LockJrnlQueues.WaitOne();
                        if (m_BusyRequests.Count > 0)
                        {
                            // Only one abort is sent per distinct ComServerNameUpper; for example
                            // three busy requests spread over two computers produce two abort
                            // requests.
                            List<string> UsedComputers = new List<string>();
                            foreach (var ftRequest in m_BusyRequests.Values)
                            {
                                if (!UsedComputers.Contains(ftRequest.ComServerNameUpper))
                                {
                                    UsedComputers.Add(ftRequest.ComServerNameUpper);
                                    var CSIEntry = m_ComServiceSet.FindServiceByComputerName(ftRequest.ComServerName);
                                    // Without a file I/O connection nothing is sent; the busy
                                    // request that first named this computer is passed to
                                    // FileIORequestAborted instead.
                                    if (!CSIEntry.FileIOConnected)
                                    {
                                        // do not attempt anything as it is not connected
                                        m_ComServiceSet.FileIORequestAborted(ftRequest.RequestId);
                                    }
                                    else
                                    {
                                        FileTaskRequest AbortRequest;
                                        AbortRequest = ftRequest.Clone(false, false, false);    // just the basics needed
                                        AbortRequest.ActionPaths = null;
                                        // The abort carries the busy request's identity with no
                                        // action paths and the AbortAllTasksInQueue action.
                                        AbortRequest.FileAction = FileTaskRequest.ActionRequests.AbortAllTasksInQueue;
                                        try
                                        {
                                            CSIEntry.FileIOFileTaskRequest(AbortRequest, false);     // do not await response from this task.
                                        }
                                        catch (Exception ex)
                                        {
                                            // A failed send is logged without rethrowing and that
                                            // request is marked aborted, so the loop goes on to
                                            // the remaining computers.
                                            MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, default(MELRADEXBase.EventSeverity), default(MELRADEXBase.EventCategory), ex, "");
                                            m_ComServiceSet.FileIORequestAborted(ftRequest.RequestId);  // purge from busy request queue
                                        }
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception exSps)
                    {
                        MELRADEXBaseSource.MELRADEX_AssertErrAttach(exSps);
                        // The inner finally releases the mutex before the exception reaches the
                        // outer catch, which attaches it again and rethrows.
                        throw;
                    }
                    finally
                    {
                        LockJrnlQueues.ReleaseMutex();
                    }
                }
                // m_Terminating may also be set from an earlier call even when only the relation
                // is cancelled now; the event is set again to wake the pump task, and a ten-second
                // timeout is only logged and does not stop the cancel.
                if (m_Terminating)
                {
                    m_RequestQueued.Set();
                    if (m_PumpRequestTask != null && !m_PumpRequestTask.Wait(TimeSpan.FromSeconds(10)))
                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("Failed to terminate PumpRequests thread. ");
                }
                // Allow up to a few seconds for busy items to complete or abend - interleaving to check for thread termination check signals.
                DateTime LoopTimeout = DateTime.UtcNow.AddSeconds(10);
                // The mutex is taken only to read m_BusyRequests and is released before each sleep
                // so other threads can take it meanwhile; every way out of the loop releases it
                // exactly once. At 500 ms per sleep the ten-second limit allows about twenty
                // checks, at 2000 ms about five.
                while (true)
                {
                    LockJrnlQueues.WaitOne();
                    if (m_BusyRequests.Count == 0)
                    {
                        LockJrnlQueues.ReleaseMutex();
                        break;              // nothing to wait on
                    }
                    // On timeout the remaining busy requests are logged and the wait ends; the
                    // queues below are cleared anyway.
                    if (DateTime.UtcNow > LoopTimeout)
                    {
                        if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                        {
                            StringBuilder LogText = new StringBuilder(4096);
                            LogText.AppendFormat($"Aborting wait for task completion with m_BusyRequests.Count={m_BusyRequests.Count:n0}. ");
                            foreach (FileTaskRequest ftRequest in m_BusyRequests.Values)
                            {
                                LogText.Append("\r\n");
                                LogText.AppendLine(ftRequest.ToString());
                            }
                            MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(LogText.ToString());
                        }
                        LockJrnlQueues.ReleaseMutex();
                        break;
                    }
                    LockJrnlQueues.ReleaseMutex();
                    short WaitTimeMs = 500;
                    if (!CancelBusyTasks)
                        WaitTimeMs = 2000;      // Just wait for busy tasks to complete
                    Thread.Sleep(WaitTimeMs);       // busy task requests are not being terminated, just waiting a while for them to complete.
                }
                // ClearQueues always sets m_TerminatingRelation, so it is reset right after;
                // m_Terminating is left as it was.
                ClearQueues(CancelRelationOnly);
                m_TerminatingRelation = false;              // allow future tasks, if any
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                throw;
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(CancelTick);
            }
        }
        /// <summary>
        /// Only traces entry and exit before returning.
        /// </summary>
        public void AgentDropped(Guid ServiceGuid)
        {
            int ADTick = 0;
            try
            {
                ADTick = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("SyncQMgr.AgentDropped");
                return;
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                throw;
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(ADTick);
            }
        }
        /// <summary>
        /// Drops journal work through ClearJrnlQueue, then empties every request collection and
        /// busy-tracking set under LockJrnlQueues, calls CancelActiveRequests(null) and sets
        /// m_RequestQueued so waiters see the empty state. It always sets m_TerminatingRelation,
        /// and m_Terminating too unless CancelRelationOnly, so a caller that wants work to resume
        /// must reset the relation flag itself, as CancelJob does.
        /// </summary>
        private void ClearQueues(bool CancelRelationOnly)
        {
            int CancelTick = 0;
            try
            {
                CancelTick = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("SyncQMgr.ClearQueues");
                // A mutex admits its owning thread again, so this also works when called from
                // AllTaskRequestsComplete with the lock already held; each WaitOne is matched by
                // the ReleaseMutex in finally.
                LockJrnlQueues.WaitOne();
                // ClearJrnlQueue runs before the other collections are emptied and takes the same
                // mutex once more, adding another level of ownership that it releases itself.
                ClearJrnlQueue();
                if (!CancelRelationOnly)
                    m_Terminating = true;
                m_TerminatingRelation = true;
                m_RequestQueue.Clear();
                m_DelayedRequestQueue.Clear();
                m_QueueIndexes.Clear();
                m_BusyFolderDeletesAndRenames.Clear();
                m_QueuedFolderDeletes.Clear();
                m_BusyFileIds.Clear();
                _BusyFileIds.Clear();
                CancelActiveRequests(null);
                m_RequestQueued.Set();
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                throw;
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(CancelTick);
                LockJrnlQueues.ReleaseMutex();
            }
        }
        /// <summary>
        /// Empties the journal work queue: each item is passed to ReleaseJrnlWorkItem, and when
        /// that returns true and the item had a file write lock, the lock is released and
        /// m_PendingLockCloses goes down by one. The queue and its index are then cleared and
        /// JrnlWorkQueued is reset so waiters are not woken for work that no longer exists.
        /// </summary>
        private void ClearJrnlQueue()
        {
            int CancelTick = 0;
            try
            {
                CancelTick = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("SyncQMgr.ClearJrnlQueue");
                LockJrnlQueues.WaitOne();
                foreach (var ftRequest in m_JrnlWorkQueue)
                {
                    // An item whose release returns false keeps its file lock and leaves
                    // m_PendingLockCloses unchanged.
                    if (ReleaseJrnlWorkItem(ftRequest.Value, false))
                    {
                        if ((ftRequest.Value.Flags & FileTaskRequest.FlagBits.HadFileWriteLock) != 0)
                        {
                            ptrReleaseFileLock(ftRequest.Value);
                            m_PendingLockCloses--;
                        }
                    }
                }
                m_JrnlWorkQueue.Clear();
                m_JrnlWorkQueueIndexes.Clear();
                JrnlWorkQueued.Reset();
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                throw;
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(CancelTick);
                LockJrnlQueues.ReleaseMutex();
            }
        }
        /// <summary>
        /// Reports whether another request shares ftRequest's QID, scanning journal work, the
        /// request queue, the delayed queue, completed requests and busy requests in that order and
        /// stopping at the first hit. The request itself is skipped in every scan except
        /// m_BusyRequests; m_CompletedJrnlWork is not scanned here, unlike in the Guid overload.
        /// </summary>
        public bool QIDInUse(FileTaskRequest ftRequest)
        {
            int QIDOk = 0;
            try
            {
                QIDOk = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter($"SyncQMgr.QIDInUse QID={ftRequest.QID}");
                LockJrnlQueues.WaitOne();
                // An empty QID is never in use; the early return still passes through finally,
                // which releases the mutex.
                if (ftRequest.QID == Guid.Empty)
                    return false;
                // While terminating, every QID counts as in use whatever the queues hold.
                if (m_Terminating)
                {
                    if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("Terminating, so QIDInUse forced True.");
                    return true;
                }

                foreach (FileTaskRequest ftTemp in m_JrnlWorkQueue.Values)
                {
                    if (ftTemp.QID == ftRequest.QID && ftTemp != ftRequest)
                    {
                        if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                            MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("QID in use in JrnlWorkQueue. ");
                        return true;
                    }
                }

                foreach (FileTaskRequest ftTemp in m_RequestQueue.Values)
                {
                    if (ftTemp.QID == ftRequest.QID && ftTemp != ftRequest)
                    {
                        // In the request and delayed queues a folder rename whose PrimaryFileName
                        // equals SureSyncTempFolder is not counted as a use; a non-folder, any
                        // other action or any other name is.
                        if (!ftTemp.IsFolder || ftTemp.FileAction != FileTaskRequest.ActionRequests.FileFolderRenamed || ftTemp.PrimaryFileName != SureSyncTempFolder)
                        {
                            if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                                MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("QID in use in RequestQueue. ");
                            return true;
                        }
                    }
                }

                foreach (FileTaskRequest ftTemp in m_DelayedRequestQueue)
                {
                    if (ftTemp.QID == ftRequest.QID && ftTemp != ftRequest)
                    {
                        if(!ftTemp.IsFolder || ftTemp.FileAction != FileTaskRequest.ActionRequests.FileFolderRenamed || ftTemp.PrimaryFileName != SureSyncTempFolder)
                        { 
                            if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                                MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("QID in use in DelayedRequestQueue. ");
                            return true;
                        }
                    }
                }

                foreach (FileTaskRequest ftTemp in m_CompletedRequestQueue)
                {
                    if (ftTemp.QID == ftRequest.QID && ftTemp != ftRequest)
                    {
                        if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                            MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("QID in use in CompletedRequestQueue. ");
                        return true;
                    }
                }

                // Busy requests have no self-exclusion, so ftRequest counts here even if it is
                // itself busy.
                foreach (FileTaskRequest ftTemp in m_BusyRequests.Values)
                {
                    if (ftTemp.QID == ftRequest.QID)
                    {
                        if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                            MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("QID in use in BusyRequest. ");
                        return true;
                    }
                }
                return false;       // nothing found
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                throw;
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(QIDOk);
                LockJrnlQueues.ReleaseMutex();
            }
        }
        /// <summary>
        /// Runs the same search as QIDInUse(FileTaskRequest) but raises the ref counter for the
        /// queue where a match is found, and writes no MELRADEXEnter trace. Outside the delayed
        /// queue a match raises one counter and returns at once; in the delayed queue several
        /// matches can each raise NumDelayedRequestQueue while the scan continues. Counters are
        /// only incremented, so the caller's totals accumulate across calls.
        /// </summary>
        private bool QIDInUseCounts(FileTaskRequest ftRequest, ref int NumJrnlWorkQueue, ref int NumRequestQueue, 
                                        ref int NumDelayedRequestQueue, ref int NumCompletedRequestQueue, ref int NumBusyRequest)
        {
            try
            {
                LockJrnlQueues.WaitOne();
                if (ftRequest.QID == Guid.Empty)
                    return false;
                if (m_Terminating)
                {
                    if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("Terminating, so QIDInUseCounts forced True.");
                    return true;
                }

                foreach (FileTaskRequest ftTemp in m_JrnlWorkQueue.Values)
                {
                    if (ftTemp.QID == ftRequest.QID && ftTemp != ftRequest)
                    {
                        NumJrnlWorkQueue++;
                        if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                            MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg($"QIDInUseCounts QID={ftRequest.QID} in use in m_JrnlWorkQueue. ");
                        return true;
                    }
                }

                foreach (FileTaskRequest ftTemp in m_RequestQueue.Values)
                {
                    if (ftTemp.QID == ftRequest.QID && ftTemp != ftRequest)
                    {
                        if (!ftTemp.IsFolder || ftTemp.FileAction != FileTaskRequest.ActionRequests.FileFolderRenamed || ftTemp.PrimaryFileName != SureSyncTempFolder)
                        {
                            NumRequestQueue++;
                            if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                                MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg($"QIDInUseCounts QID={ftRequest.QID} in use in m_RequestQueue. ");
                            return true;
                        }
                    }
                }

                foreach (FileTaskRequest ftTemp in m_DelayedRequestQueue)
                {
                    if (ftTemp.QID == ftRequest.QID && ftTemp != ftRequest)
                    {
                        if (!ftTemp.IsFolder || ftTemp.FileAction != FileTaskRequest.ActionRequests.FileFolderRenamed || ftTemp.PrimaryFileName != SureSyncTempFolder)
                        {
                            // A delayed match with the same subfolder and file name, compared
                            // case-insensitively, is counted but not reported. Example: ftRequest
                            // in "Docs" named "a.txt" and a delayed entry in "DOCS" named "A.TXT"
                            // raise the counter and the scan goes on; a different name returns
                            // true. A null ftRequest.PrimaryFileName compares unequal and so
                            // counts as a use.
                            NumDelayedRequestQueue++;
                            // Exception:  Failed Folder Copies are retried with new QID.  While the other usages were to the same file, this is important for debugging.
                            if (ftRequest.Subfolder.ToUpperInvariant() != ftTemp.Subfolder.ToUpperInvariant() || ftRequest.PrimaryFileName?.ToUpperInvariant() != ftTemp.PrimaryFileName.ToUpperInvariant())
                            {
                                if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg($"QIDInUseCounts QID={ftRequest.QID} in use in m_DelayedRequestQueue. ");
                                return true;
                            }
                        }
                    }
                }

                foreach (FileTaskRequest ftTemp in m_CompletedRequestQueue)
                {
                    if (ftTemp.QID == ftRequest.QID && ftTemp != ftRequest)
                    {
                        NumCompletedRequestQueue++;
                        if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                            MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg($"QIDInUseCounts QID={ftRequest.QID} in use in m_CompletedRequestQueue. ");
                        return true;
                    }
                }

                // As in QIDInUse, busy requests are matched on QID alone, including ftRequest
                // itself.
                foreach (FileTaskRequest ftTemp in m_BusyRequests.Values)
                {
                    if (ftTemp.QID == ftRequest.QID)
                    {
                        NumBusyRequest++;
                        if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                            MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg($"QIDInUseCounts QID={ftRequest.QID} in use in m_BusyRequests. ");
                        return true;
                    }
                }
                return false;       // nothing found
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                throw;
            }
            finally
            {
                LockJrnlQueues.ReleaseMutex();
            }
        }
        /// <summary>
        /// Checks a bare QID with no request to exclude, so every match counts, temp-folder renames
        /// included; it also scans m_CompletedJrnlWork, which the request overload does not.
        /// </summary>
        public bool QIDInUse(Guid QID)
        {
            int QIDOk = 0;
            try
            {
                QIDOk = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter($"SyncQMgr.QIDInUse QID={QID.ToString()}");
                LockJrnlQueues.WaitOne();
                // The empty QID returns false before the terminating check, so it is not in use
                // even during termination.
                if (QID == Guid.Empty)
                    return false;
                if (m_Terminating)
                {
                    if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("Terminating, so QIDInUse forced True.");
                    return true;
                }

                foreach (FileTaskRequest ftTemp in m_JrnlWorkQueue.Values)
                {
                    if (ftTemp.QID == QID)
                    {
                        if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                            MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("QID in use in JrnlWorkQueue. ");
                        return true;
                    }
                }

                foreach (FileTaskRequest ftTemp in m_RequestQueue.Values)
                {
                    if (ftTemp.QID == QID)
                    {
                        if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                            MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("QID in use in RequestQueue. ");
                        return true;
                    }
                }

                foreach (FileTaskRequest ftTemp in m_DelayedRequestQueue)
                {
                    if (ftTemp.QID == QID)
                    {
                        if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                            MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("QID in use in DelayedRequestQueue. ");
                        return true;
                    }
                }

                // Completed journal work still holds its QID here, so a QID stays in use until
                // that work is also removed.
                foreach (FileTaskRequest ftTemp in m_CompletedJrnlWork)
                {
                    if (ftTemp.QID == QID)
                    {
                        if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                            MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("QID in use in CompletedJrnlWork. ");
                        return true;
                    }
                }

                foreach (FileTaskRequest ftTemp in m_CompletedRequestQueue)
                {
                    if (ftTemp.QID == QID)
                    {
                        if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                            MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("QID in use in CompletedRequestQueue. ");
                        return true;
                    }
                }

                foreach (FileTaskRequest ftTemp in m_BusyRequests.Values)
                {
                    if (ftTemp.QID == QID)
                    {
                        if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                            MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("QID in use in BusyRequest. ");
                        return true;
                    }
                }
                return false;       // nothing found
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                throw;
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(QIDOk);
                LockJrnlQueues.ReleaseMutex();
            }
        }
        /// <summary>
        /// Completion is judged by m_QueueIndexes being empty; entries left while every queue is
        /// empty are logged and count as complete.
        /// </summary>
        public bool AllTaskRequestsComplete()
        {
            // This method must not be called excessively.
            int CompleteTick = 0;
            try
            {
                CompleteTick = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("SyncQMgr.AllTaskRequestsComplete");
                LockJrnlQueues.WaitOne();
                // ClearQueues runs while this method still holds the mutex, which works because
                // the owner may take it again; the answer is then true whatever was pending.
                if (m_Terminating)
                {
                    ClearQueues(false);
                    if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("Forcing AllTaskRequestsComplete=True because Terminating=True");
                    return true;
                }

                if (m_QueueIndexes.Count > 0)
                {
                    if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                    {
                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg($"QueueIndexes={m_QueueIndexes.Count:n0}, " +
                                            $"JrnlWorkQueueIndexes={m_JrnlWorkQueueIndexes.Count:n0}, " +
                                            $"JrnlWorkQueue={m_JrnlWorkQueue.Count:n0}, " +
                                            $"CompletedJrnlWork={m_CompletedJrnlWork.Count:n0}, " +
                                            $"BusyRequests={m_BusyRequests.Count:n0}" + Environment.NewLine +
                                            $"SentToService={m_SentToServiceCount:n0}, " +
                                            $"DelayedRequestQueue={m_DelayedRequestQueue.Count:n0}, " +
                                            $"RequestQueue={m_RequestQueue.Count:n0}, " +
                                            $"CompletedRequestQueue={m_CompletedRequestQueue.Count:n0}");
                    }
                    // Indexes remain but no queue holds work; this is treated as complete so
                    // the caller is not kept waiting on leftover index entries.
                    if (m_BusyRequests.Count == 0 && m_SentToServiceCount == 0 && m_RequestQueue.Count == 0 && m_DelayedRequestQueue.Count == 0 && m_CompletedRequestQueue.Count == 0)
                    {
                        // Inconsistency that may require special handling.
                        StringBuilder LogOut = new StringBuilder(1024);
                        // The journal work queues are not part of the idle test above, so leftover
                        // indexes are reported as complete even if journal work remains.
                        foreach (var ixQueueIndex in m_QueueIndexes)
                        {
                            LogOut.Append("Unexpected QueueIndex Key=");
                            LogOut.Append(ixQueueIndex.Key);
                            LogOut.Append(", Value=");
                            LogOut.Append(ixQueueIndex.Value);
                            LogOut.Append("\r\n");
                        }
                        // The leftover list is written even when LogIsActive is false; the length
                        // test only skips an empty builder.
                        if (LogOut.Length > 0)
                            MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(LogOut.ToString());
                        return true;
                    }
                    return false;
                }
                else
                    return true;
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                throw;
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(CompleteTick);
                LockJrnlQueues.ReleaseMutex();
            }
        }
        /// <summary>
        /// Journal completion depends only on m_JrnlWorkQueue being empty; m_CompletedJrnlWork is
        /// logged but does not affect the answer. As in AllTaskRequestsComplete, m_Terminating
        /// clears every queue and returns true.
        /// </summary>
        public bool AllJrnlRequestsComplete()
        {
            // This method must not be called excessively.
            int CompleteTick = 0;
            try
            {
                CompleteTick = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("SyncQMgr.AllJrnlRequestsComplete");
                LockJrnlQueues.WaitOne();
                if (m_Terminating)
                {
                    ClearQueues(false);
                    if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("Forcing AllJrnlRequestsComplete=True because Terminating=True");
                    return true;
                }
                if (m_JrnlWorkQueue.Count > 0)
                {
                    if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg($"JrnlWorkQueue.Count={m_JrnlWorkQueue.Count:n0}, CompletedJrnlWork.Count={m_CompletedJrnlWork.Count:n0} ");
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                throw;
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(CompleteTick);
                LockJrnlQueues.ReleaseMutex();
            }
        }
        /// <summary>
        /// Returns the first request matching NodeItemId and FileName, searching m_RequestQueue,
        /// then m_DelayedRequestQueue, then m_BusyRequests when IncludeBusy; null when none match.
        /// NodeItemId is compared exactly while file names are compared after ToUpperInvariant, so
        /// "Report.DOCX" matches "report.docx".
        /// </summary>
        private FileTaskRequest FindRequest(string NodeItemId, string FileName, bool IncludeBusy)
        {
            int FindTick = 0;
            try
            {
                FindTick = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("SyncQMgr.FindRequest");
                // A null FileName throws here; the exception is attached and rethrown like any
                // other.
                FileName = FileName.ToUpperInvariant();
                foreach (var ftRequest in m_RequestQueue.Values)
                {
                    if (ftRequest.NodeItemId == NodeItemId && ftRequest.PrimaryFileName.ToUpperInvariant() == FileName)
                        return ftRequest;
                }
                foreach (var ftRequest in m_DelayedRequestQueue)
                {
                    if (ftRequest.NodeItemId == NodeItemId && ftRequest.PrimaryFileName.ToUpperInvariant() == FileName)
                        return ftRequest;
                }
                if (IncludeBusy)
                {
                    foreach (var ftRequest in m_BusyRequests.Values)
                    {
                        if (ftRequest.NodeItemId == NodeItemId && ftRequest.PrimaryFileName.ToUpperInvariant() == FileName)
                            return ftRequest;
                    }
                }
                return null;
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                throw;
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(FindTick);
            }
        }
    }
}
