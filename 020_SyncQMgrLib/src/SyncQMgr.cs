/*
 * Queues file task requests and hands them to the I/O service. QueueFileTaskRequest stamps each
 * request, counts it per file and per node in m_QueueIndexes, and either merges it into a matching
 * queued action or files it in the time-keyed request queue or the delayed queue. PathRestored
 * moves requests parked at DBDateSafeMax back to the present. SendRequestToService works out which
 * servers must act, clones the request once per server if needed, registers the clones in
 * m_BusyRequests and starts a worker. AsyncSendRequests sends them in batches, folds the results
 * into one request and completes it. The shared queues and counters are read and changed under the
 * LockJrnlQueues mutex, and m_SentToServiceCount is decremented once on each path that finishes a
 * send.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Diagnostics;
using System.Threading;
using System.Threading.Tasks;
using ZendaTec;
using SyncSQLDBLib;
using LandaRia;
using ElvaVo;
using SPIComServiceSetLib;

namespace SyncQMgrLib
{
    using static MELRADEXBaseSource;
    using static LandaRia.MELRADEXBase;

    public partial class SyncQMgr : IDisposable
    {
        private const string ModuleName = "SyncQMgr";

        /// <summary>
        /// Calls RtlMoveMemory to copy Length bytes from Source to DestinationAddr; the two regions
        /// may overlap.
        /// </summary>
        [DllImport("kernel32", EntryPoint = "RtlMoveMemory", CharSet = CharSet.Ansi, ExactSpelling = true, SetLastError = true)]
        private static extern void CopyMemory(IntPtr DestinationAddr, IntPtr Source, Int32 Length);
        /// <summary>
        /// Same entry point, but Source is marshalled as a UTF-16 string through MarshalAs, so
        /// Length counts bytes (two per character), not characters; the Ansi CharSet does not apply
        /// to it.
        /// </summary>
        [DllImport("kernel32", EntryPoint = "RtlMoveMemory", CharSet = CharSet.Ansi, ExactSpelling = true, SetLastError = true)]
        private static extern void CopyMemoryString(IntPtr DestinationAddr, [MarshalAs(UnmanagedType.LPWStr)] string Source, Int32 Length);

        public ReleaseFileLock ptrReleaseFileLock;

        private Task m_PumpRequestTask;
        public AnyScanPending ptrAnyScanPending;
        /// <summary>
        /// The single shared manager instance, read through cTaskQueueManager.
        /// </summary>
        private static SyncQMgr _cTaskQueueManager;
        /// <summary>
        /// Source of the ten-digit suffix on request queue keys; it is only raised with
        /// Interlocked.Increment, so every key gets a distinct, rising suffix.
        /// </summary>
        private int m_FileTaskRequestSuffix;
        private bool m_Terminating;
        private bool m_TerminatingRelation;
        /// <summary>
        /// Counts requests handed to the service and not yet finished; every exit path of
        /// SendRequestToService and the finally block of AsyncSendRequests decrement it and then
        /// signal m_RequestQueued.
        /// </summary>
        private int m_SentToServiceCount;
        private bool m_PrivateTracing = false;
        private ComServiceSet m_ComServiceSet;

        private int m_JrnlItemNumber;

        /// <summary>
        /// Read only under LockJrnlQueues, through PendingLockCloses.
        /// </summary>
        private int m_PendingLockCloses;

        private PerformanceCounter m_CPUCounter;

        private int _MaxThreadPoolSize;

        private bool GetActiveFileCopyStatus_PriorRequestReturnedRecords = false;
        private bool disposedValue;


        /// <summary>
        /// Set to true when a request goes onto the delayed queue or when SendRequestToService
        /// completes a request that has no remaining action; nothing here sets it back to false.
        /// </summary>
        public bool TestDelayedRequestQueue { get; set;}

        internal static SyncQMgr cTaskQueueManager
        {
            get { return _cTaskQueueManager; }
        }

        public DateTime LatestJrnlEventQueueTime
        {
            get { return _LatestJrnlEventQueueTime; }
        }

        /// <summary>
        /// Takes LockJrnlQueues for the read. System.Threading.Mutex lets the thread that owns it
        /// enter again, so QueueFileTaskRequest can call this while it already holds the mutex.
        /// </summary>
        public int PendingLockCloses
        {
            get
            {
                LockJrnlQueues.WaitOne();
                int Result = m_PendingLockCloses;
                LockJrnlQueues.ReleaseMutex();
                return Result;
            }
        }

        /// <summary>
        /// Adds up the SelfGenChangeEvents counts of every root under m_SelfGenChangeEventsLock, so
        /// the total comes from one consistent snapshot; with no roots it is 0.
        /// </summary>
        public int SelfGenChangeEventsCount
        {
            get
            {
                int iResult = 0;

                iResult = 0;
                lock (m_SelfGenChangeEventsLock)
                {
                    foreach (SelfGenEventRoot v in m_SelfGenEventRoots.Values)
                    {
                        iResult += v.SelfGenChangeEvents.Count;
                    }
                }
                return iResult;
            }
        }

        /// <summary>
        /// Re-entrant like PendingLockCloses, so it can be called while the caller already holds
        /// LockJrnlQueues.
        /// </summary>
        public int RequestQueueCount
        {
            get
            {
                LockJrnlQueues.WaitOne();
                int Result = m_RequestQueue.Count;
                LockJrnlQueues.ReleaseMutex();
                return Result;
            }
        }

        public int DelayedRequestQueueCount
        {
            get
            {
                // Reads the count without taking LockJrnlQueues.
                return m_DelayedRequestQueue.Count;
            }
        }

        /// <summary>
        /// Counts delayed requests whose PrimaryFileName is not SureSyncTempFolder, under the
        /// mutex. An empty queue returns 0 straight away.
        /// </summary>
        public int DelayedRequestCountForNonTemp
        {
            get
            {
                int iResult = 0;

                LockJrnlQueues.WaitOne();

                if (m_DelayedRequestQueue.Count == 0)
                {
                    iResult = 0;
                }
                else
                {
                    iResult = m_DelayedRequestQueue.Where(d => d.PrimaryFileName != SureSyncTempFolder).Count();
                }

                LockJrnlQueues.ReleaseMutex();
                return iResult;
            }
        }

        public bool Terminating
        {
            get { return m_Terminating; }
        }

        /// <summary>
        /// Runs entirely under LockJrnlQueues, which the finally block releases, including on the
        /// early return after a merge.
        /// </summary>
        public void QueueFileTaskRequest(FileTaskRequest Request)
        {
            int iTrace = 0;

            try
            {
                iTrace = cMELRADEX.MELRADEXEnter("SyncQMgr.QueueFileTaskRequest");

                LockJrnlQueues.WaitOne();

                if (Request.IsCopyAction)
                {
                    // Only copy actions trigger this, and it runs before the new request is
                    // counted or queued.
                    RequeueDelayedRequests();
                }

                cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("RequestQueueCount={0:n0}, PendingLockCloses={1:n0}", RequestQueueCount, PendingLockCloses), true, true);

                Boolean PlacedOnDelayedRequestQ = false;
                // The queue time is stamped even when the request is merged away below.
                Request.TaskQueueTime = DateTime.UtcNow;

                if (Request.FileActionsRow != null)
                {
                    AddFileId(((FileAction)(object)Request.FileActionsRow).FileId);
                }

                // FileKey joins the node id with the upper-cased file name, so keys that differ
                // only in case count as one file.
                string FileKey = Request.NodeItemId + Request.PrimaryFileName.ToUpperInvariant();
                if (m_QueueIndexes.ContainsKey(FileKey))
                {
                    // Requests triggered by a file lock close are never merged. They always get
                    // their own queue entry and raise the file's count.
                    if ((Request.Flags & FileTaskRequest.RequestFlags.TriggeredByFileLockClose) == 0)
                    {
                        // Event is not FileLockClose so try to merge with a matching action.
                        if (MergeRequestActions(Request))
                        {
                            // Adjusted existing action to include request so no new action.
                            return;
                        }
                    }
                    // The count goes up only when no merge happened, because a successful merge
                    // returns before this.
                    m_QueueIndexes[FileKey] += 1;
                }
                else
                {
                    m_QueueIndexes.Add(FileKey, 1);
                    if (cMELRADEX.cMELRADEXLog.LogIsActive)
                    {
                        cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("QueueIndex created for FileKey={0}", FileKey), true, true);
                    }
                }
                // A request for a child path never gets merged with an existing request so always increase the index.
                if (m_QueueIndexes.ContainsKey(Request.NodeItemId))
                {
                    m_QueueIndexes[Request.NodeItemId] += 1;
                    if (cMELRADEX.cMELRADEXLog.LogIsActive)
                    {
                        cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("QueueIndex count incremented to {0:n0} for NodeItemId={1}", m_QueueIndexes[Request.NodeItemId], Request.NodeItemId), true, true);
                    }
                }
                else
                {
                    m_QueueIndexes.Add(Request.NodeItemId, 1);
                    if (cMELRADEX.cMELRADEXLog.LogIsActive)
                    {
                        cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("QueueIndex created for NodeItemId={0}", Request.NodeItemId), true, true);
                    }
                }

                // The inner test repeats the FileAction check. Only folder deletes reach the
                // recycle and temp-folder handling.
                if (Request.FileAction == FileTaskRequest.ActionRequests.FolderDelete && Request.IsFolder)
                {
                    if (Request.FileAction == FileTaskRequest.ActionRequests.FolderDelete)
                    {
                        bool RecycleEnabled = false;
                        foreach (ActionPath ap in Request.ActionPaths)
                        {
                            // One action path with the Side20SureSyncRecycle flag is enough to
                            // record the folder.
                            if ((ap.Flags & ActionPath.ActionPathFlags.Side20SureSyncRecycle) != 0)
                            {
                                RecycleEnabled = true;
                                break;
                            }
                        }

                        if (RecycleEnabled)
                        {
                            // Ending this key with a backslash keeps it distinct from the FileKey
                            // built above for the same path. If the folder is already recorded,
                            // the first RequestId stays.
                            string sFolderToDelte = Request.NodeItemId + Request.PrimaryFileName.ToUpperInvariant() + "\\";
                            if (!m_QueuedFolderDeletes.ContainsKey(sFolderToDelte))
                            {
                                m_QueuedFolderDeletes.Add(sFolderToDelte, Request.RequestId);
                            }
                        }
                    }
                    if (Request.PrimaryFileName == SureSyncTempFolder)
                    {
                        // A temp-folder delete is held back while its WhenToProcess is still in
                        // the future or ChildItemInUse reports an item in use; any other request
                        // goes straight to the main queue.
                        PlacedOnDelayedRequestQ = Request.WhenToProcess > DateTime.UtcNow || ChildItemInUse(Request, false, true);
                    }
                }

                if (PlacedOnDelayedRequestQ)
                {
                    m_DelayedRequestQueue.AddLast(Request);
                    TestDelayedRequestQueue = true;
                    if (cMELRADEX.cMELRADEXLog.LogIsActive)
                    {
                        cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Request placed on DelayedRequestQueue. Count={0:n0}, RequestId={1}, QID={2}\r\n" + "FileAction={3} for {4}",
                                               m_DelayedRequestQueue.Count, Request.RequestId.ToString(), Request.QID, Request.FileAction.ToString(), Request.NodeItemId + Request.PrimaryFileName), true, true);
                    }
                }
                else
                {
                    // The key is the round-trip ("o") text of WhenToProcess, which has a fixed
                    // width, followed by the suffix padded to ten digits (42 becomes
                    // "0000000042"). Text order of the keys therefore follows time, and requests
                    // with equal times stay in the order they were queued.
                    int Suffix = Interlocked.Increment(ref m_FileTaskRequestSuffix);
                    m_RequestQueue.Add(Request.WhenToProcess.ToString("o") + Suffix.ToString("0000000000"), Request);
                    // Wakes whatever waits on m_RequestQueued. Only the main queue signals; the
                    // delayed queue does not.
                    m_RequestQueued.Set();

                    if (cMELRADEX.cMELRADEXLog.LogIsActive)
                    {
                        cMELRADEX.cMELRADEXLog.InsertMsg(string.Format
                            ("RequestQueue.Count={0:n0}, DelayedRequestQueue.Count={1:n0}, MaxThreadPoolSize={2:n0}, MaxNetLoad={3}\r\n" +
                               "FileAction={4} for {5}\r\n" +
                               "RequestId={6}, QID={7}, WhenToProcess={8}\r\n" +
                               "m_SentToServiceCount={9:n0}, MaxThreadPoolSize={10:n0}",
                               m_RequestQueue.Count, m_DelayedRequestQueue.Count, MaxThreadPoolSize, Request.MaxNetLoad, Request.FileAction.ToString(), Request.NodeItemId + Request.PrimaryFileName,
                               Request.RequestId.ToString(), Request.QID.ToString(), Request.WhenToProcess.ToLocalTime(),
                               m_SentToServiceCount, MaxThreadPoolSize), true, true);
                    }
                }
            }
            catch (Exception e)
            {
                MELRADEX_AssertErrAttach(e, "", "");
                throw;
            }
            finally
            {
                cMELRADEX.MELRADEXExit(iTrace);
                LockJrnlQueues.ReleaseMutex();
            }
        }

        /// <summary>
        /// Takes back requests for relation IdxRel that were parked by setting WhenToProcess to
        /// DBDateSafeMax or later, from both the request queue and the journal work queue, and
        /// schedules them for now.
        /// </summary>
        public void PathRestored(int IdxRel)
        {
            int iTrace = 0;

            try
            {
                iTrace = cMELRADEX.MELRADEXEnter("SyncQMgr.PathRestored IdxRel=" + IdxRel.ToString());

                LockJrnlQueues.WaitOne();

                List<FileTaskRequest> lRequests = new List<FileTaskRequest>();
                for (int I = m_RequestQueue.Count - 1; I >= 0; I--)
                {
                    FileTaskRequest Request = m_RequestQueue.Values.ElementAt(I);
                    if (Request.WhenToProcess >= DBDateSafeMax && Request.IdxRel == IdxRel)
                    {
                        lRequests.Add(Request);
                        m_RequestQueue.Remove(m_RequestQueue.Keys.ElementAt(I));
                    }
                }
                // The backward walk collected the entries in reverse. For example, parked A, B, C
                // come out as C, B, A, and Reverse restores A, B, C before they are re-added.
                lRequests.Reverse();
                foreach (FileTaskRequest Request in lRequests)
                {
                    Request.WhenToProcess = DateTime.UtcNow;
                    int Suffix = Interlocked.Increment(ref m_FileTaskRequestSuffix);
                    // Each entry gets a fresh time and a rising suffix, so A, B, C keep their
                    // relative order near the front of the time-ordered keys.
                    m_RequestQueue.Add(Request.WhenToProcess.ToString("o") + Suffix.ToString("0000000000"), Request);
                    cMELRADEX.cMELRADEXLog.InsertMsg("Re-queued file action: " + Request.ToString(), true, true);
                }
                // Signals only if something was moved.
                if (lRequests.Count > 0)
                {
                    m_RequestQueued.Set();
                }

                // The list is reused for the journal work queue, which is handled the same way but
                // keyed by RequestKeyValue.
                lRequests.Clear();
                for (int I = m_JrnlWorkQueue.Count - 1; I >= 0; I--)
                {
                    if (m_JrnlWorkQueue.Values[I].WhenToProcess >= DBDateSafeMax && m_JrnlWorkQueue.Values[I].IdxRel == IdxRel)
                    {
                        lRequests.Add(m_JrnlWorkQueue.Values[I]);
                        m_JrnlWorkQueue.Remove(m_JrnlWorkQueue.Keys[I]);
                    }
                }
                lRequests.Reverse();
                foreach (FileTaskRequest Request in lRequests)
                {
                    Request.WhenToProcess = DateTime.UtcNow;
                    m_JrnlWorkQueue.Add(Request.RequestKeyValue, Request);
                    cMELRADEX.cMELRADEXLog.InsertMsg("Re-queued journal request: " + Request.ToString(), true, true);
                }
                if (lRequests.Count > 0)
                {
                    m_JrnlWorkQueued.Set();
                }
            }
            catch (Exception e)
            {
                MELRADEX_AssertErrAttach(e, "", "");
                throw;
            }
            finally
            {
                cMELRADEX.MELRADEXExit(iTrace);
                LockJrnlQueues.ReleaseMutex();
            }
        }

        /// <summary>
        /// Expects the caller to hold LockJrnlQueues, since LockJrnlQHeld starts true and this
        /// method never takes the mutex itself. The mutex is released either just before the worker
        /// starts or in the finally block.
        /// </summary>
        private void SendRequestToService(FileTaskRequest Request)
        {
            int iTrace = 0;
            List<string> lstSvcAccessName = new List<string>();
            List<string> lstComputerName = new List<string>();

            bool LockJrnlQHeld = true;
            try
            {
                iTrace = cMELRADEX.MELRADEXEnter("SyncQMgr.SendRequestToService");

                int I = 0;
                // Counts the action paths that still need work. Source paths are left out because
                // they are read, not written.
                foreach (ActionPath a in Request.ActionPaths)
                {
                    if (a.ActionResult == ActionPath.ActionResults.NoAction && !a.IsSourcePath)
                    {
                        I += 1;
                    }
                }
                if (I == 0)
                {
                    // This is possible if a file action is pending and another identical file action is queued
                    // so both file actions are merged and then all child journals that describe file actions are
                    // disabled so neither file action is necessary.  On the next file scan It is possible that
                    // all related NodeInstances will not report changes.  This notification merge logic for file actions
                    // does not occur on all scans so this problem is rare or should be rare.
                    cMELRADEX.MELRADEX_ErrClear();
                    // With nothing left to do, the request completes with a log-only error. The
                    // sent count is undone and the queue is signalled so the pump can move on.
                    Request.ex = new MELRADEXException(cMELRADEX, null, 0, MELRADEX_Msg(6455), EventSeverity.ErrorLogOnly, EventCategory.ConfigLogicIssue, "");
                    TestDelayedRequestQueue = true;
                    FileTaskRequestComplete(ref Request);
                    Interlocked.Decrement(ref m_SentToServiceCount);
                    m_RequestQueued.Set();
                    return;
                }

                // A file copy with a known source path is routed to the server of the source path.
                if (Request.SourcePathIdx != -1 && !Request.IsFolder && Request.IsCopyAction)
                {
                    // If the source path already has a result, the copy cannot go ahead and the
                    // request completes here. Deferred and PermanentlyDisabled results that have
                    // no exception get an informational one (6456) first.
                    if (Request.ActionPaths[Request.SourcePathIdx].ActionResult != ActionPath.ActionResults.NoAction)
                    {
                        {
                            if (Request.ActionPaths[Request.SourcePathIdx].ResultEx == null)
                            {
                                cMELRADEX.MELRADEX_ErrClear();
                                if (Request.ActionPaths[Request.SourcePathIdx].ActionResult == ActionPath.ActionResults.Deferred
                                    || Request.ActionPaths[Request.SourcePathIdx].ActionResult == ActionPath.ActionResults.PermanentlyDisabled)
                                {
                                    Request.ActionPaths[Request.SourcePathIdx].ResultEx = new MELRADEXException(cMELRADEX, null, 0, MELRADEX_Msg(6456), EventSeverity.Info, EventCategory.QueueManager, "");
                                }
                            }
                            FileTaskRequestComplete(ref Request);
                            Interlocked.Decrement(ref m_SentToServiceCount);
                            m_RequestQueued.Set();
                            return;
                        }
                    }
                    else
                    {
                        lstSvcAccessName.Add(Request.ActionPaths[Request.SourcePathIdx].ComServiceAccessName);
                        lstComputerName.Add(Request.ActionPaths[Request.SourcePathIdx].ComServerNameUpper);
                        Request.ComServiceAccessName = Request.ActionPaths[Request.SourcePathIdx].ComServiceAccessName;
                        Request.ComServerName = Request.ActionPaths[Request.SourcePathIdx].ComServerName;
                        Request.AgentReg1 = Request.ActionPaths[Request.SourcePathIdx].AgentReg1;
                        Request.AgentReg2 = Request.ActionPaths[Request.SourcePathIdx].AgentReg2;
                    }
                }
                else if (Request.ActionPaths.Count() == 1)
                {
                    lstSvcAccessName.Add(Request.ActionPaths[0].ComServiceAccessName);
                    lstComputerName.Add(Request.ActionPaths[0].ComServerNameUpper);
                    Request.ComServiceAccessName = Request.ActionPaths[0].ComServiceAccessName;
                    Request.ComServerName = Request.ActionPaths[0].ComServerName;
                    Request.AgentReg1 = Request.ActionPaths[0].AgentReg1;
                    Request.AgentReg2 = Request.ActionPaths[0].AgentReg2;
                }
                else
                {
                    // Otherwise every path still in NoAction adds its server once, by upper-cased
                    // name. Folder requests skip their source path. The request's own service
                    // fields end up set to the last new server found.
                    foreach (ActionPath a in Request.ActionPaths)
                    {
                        if (a.ActionResult == ActionPath.ActionResults.NoAction)
                        {
                            if (!Request.IsFolder || !a.IsSourcePath)
                            {
                                if (!lstComputerName.Contains(a.ComServerNameUpper))
                                {
                                    lstSvcAccessName.Add(a.ComServiceAccessName);
                                    lstComputerName.Add(a.ComServerNameUpper);
                                    Request.ComServiceAccessName = a.ComServiceAccessName;
                                    Request.ComServerName = a.ComServerName;
                                    Request.AgentReg1 = a.AgentReg1;
                                    Request.AgentReg2 = a.AgentReg2;
                                }
                            }
                        }
                    }
                }

                if (lstSvcAccessName.Count == 0)
                {
                    // This is unlikely but it might be posssible if a file action is pending and another identical
                    // file action is queued so both file actions are merged and then all child journals that describe file actions are
                    // disabled so neither file action is necessary.  On the next file scan It is possible that
                    // all related NodeInstances will not report changes.  This notification merge logic for file actions
                    // does not occur on all scans so this problem is rare or should be rare.
                    cMELRADEX.MELRADEX_ErrClear();
                    // No server was found, so the request completes with a warning.
                    Request.ex = new MELRADEXException(cMELRADEX, null, 0, MELRADEX_Msg(6457), EventSeverity.Warning, EventCategory.QueueManager, "");
                    FileTaskRequestComplete(ref Request);
                    Interlocked.Decrement(ref m_SentToServiceCount);
                    m_RequestQueued.Set();
                    return;
                }

                List<FileTaskRequest> RequestsToSend = new List<FileTaskRequest>();

                // With one server the request goes as it is. With several, each server gets a
                // clone in which only its own paths can act.
                if (lstSvcAccessName.Count == 1)
                {
                    RequestsToSend.Add(Request);
                    m_BusyRequests.Add(Request.RequestId, Request);
                }
                else
                {
                    for (int J = 0; J < lstSvcAccessName.Count; J += 1)
                    {
                        // The clone shares the original's FileActionsRow and each path's
                        // FileHistoryRow, so results written through them land on the same rows.
                        FileTaskRequest NewRequest = Request.Clone(false, true, false);
                        NewRequest.FileActionsRow = Request.FileActionsRow;
                        NewRequest.ComServiceAccessName = lstSvcAccessName[J];
                        NewRequest.ComServerName = lstComputerName[J];
                        bool AtLeastOne = false;
                        for (int K = 0; K < NewRequest.ActionPaths.Length; K += 1)
                        {
                            ActionPath a = NewRequest.ActionPaths[K];
                            a.FileHistoryRow = Request.ActionPaths[K].FileHistoryRow;
                            if (a.ActionResult == ActionPath.ActionResults.NoAction)
                            {
                                if (a.ComServerNameUpper != lstComputerName[J])
                                {
                                    // Marking other servers' paths Pending keeps this server off
                                    // them. AsyncSendRequests later uses the non-Pending paths of
                                    // each clone to know which results to take. For example, with
                                    // p0 on S1 and p1 on S2, the S1 clone has p1 Pending and the
                                    // S2 clone has p0 Pending.
                                    a.ActionResult = ActionPath.ActionResults.Pending;
                                }
                                else
                                {
                                    NewRequest.AgentReg1 = a.AgentReg1;
                                    NewRequest.AgentReg2 = a.AgentReg2;
                                    AtLeastOne = true;
                                }
                            }
                        }
                        if (AtLeastOne)
                        {
                            RequestsToSend.Add(NewRequest);
                            m_BusyRequests.Add(NewRequest.RequestId, NewRequest);
                        }
                    }
                }

                // If no clone had a path left, the request completes here instead of starting a
                // worker.
                if (RequestsToSend.Count == 0)
                {
                    m_BusyRequests.Remove(Request.RequestId);
                    FileTaskRequestComplete(ref Request);
                    Interlocked.Decrement(ref m_SentToServiceCount);
                    m_RequestQueued.Set();
                    return;
                }

                // The service processes the data that we are about to send so we can release the LockJrnlQueues mutex.
                LockJrnlQueues.ReleaseMutex();
                // Clearing the flag stops the finally block from releasing the mutex a second
                // time. From here, removing the busy entries and decrementing the sent count fall
                // to the code that processes RequestsToSend; AsyncSendRequests does both in its
                // finally block.
                LockJrnlQHeld = false;
                SetEventFilter(Request, false);
                WorkerTaskItem.StartTask(RequestsToSend);
            }
            catch (Exception e)
            {
                MELRADEX_AssertErrAttach(e, "", "");
                Interlocked.Decrement(ref m_SentToServiceCount);
                // The mutex is still released in the finally block unless it was already released
                // above.
                m_RequestQueued.Set();
            }
            finally
            {
                cMELRADEX.MELRADEXExit(iTrace);
                if (LockJrnlQHeld)
                {
                    LockJrnlQueues.ReleaseMutex();
                }
            }
        }

        /// <summary>
        /// Decrement m_SentToServiceCount - starts this thread.
        /// </summary>
        /// <param name="RequestsToSend"></param>
        internal void AsyncSendRequests(List<FileTaskRequest> RequestsToSend)
        {
            int iTrace = 0;
            try
            {
                // Log lines are buffered here and flushed in the outer finally block.
                cMELRADEX.cMELRADEXLog.BufferedLinesMax = 30;
                iTrace = cMELRADEX.MELRADEXEnter("SyncQMgr.AsyncSendRequests");

                int Processed = 0;
                // Requests go out in batches of at most 30 calls. For example, 65 requests make
                // batches of 30, 30 and 5. ReqCount also counts requests with no service, so
                // Processed always moves forward.
                while (Processed < RequestsToSend.Count)
                {
                    int ReqCount = 0;
                    List<Task<FileTaskRequest>> lRequestTasks = new List<Task<FileTaskRequest>>();
                    List<Int32> lIndexIntoRequestsToSend = new List<Int32>();
                    try
                    {
                        for (int I = Processed; I < RequestsToSend.Count; I += 1)
                        {
                            if (ReqCount >= 30) break;
                            ReqCount += 1;
                            FileTaskRequest RequestToProcess = RequestsToSend[I];
                            ComServiceItem Service = m_ComServiceSet.FindServiceByComputerName(RequestToProcess.ComServerName);
                            if (Service == null)
                            {
                                // With no service for the named server, the request is not sent.
                                // Its open paths are marked ComServerMissing with error 5483
                                // naming the server.
                                foreach (ActionPath ap in RequestToProcess.ActionPaths)
                                {
                                    if (ap.ActionResult == ActionPath.ActionResults.NoAction)
                                    {
                                        ap.ActionResult = ActionPath.ActionResults.ComServerMissing;
                                        ap.ResultEx = new MELRADEXException(cMELRADEX, null, 3, string.Format(MELRADEX_Msg(5483), RequestToProcess.ComServerName), EventSeverity.ErrorLogOnly, EventCategory.UnManagedException, "");
                                    }
                                }
                            }
                            else
                            {
                                if (Service != m_ComServiceSet.LocalServiceItem)
                                {
                                    // A file copy aimed at a remote server is sent to the local
                                    // service as ForwardedFileCopy. The real action is kept in
                                    // ForwardedFileAction and put back after the batch.
                                    if (!RequestToProcess.IsFolder && RequestToProcess.IsCopyAction)
                                    {
                                        RequestToProcess.ForwardedFileAction = RequestToProcess.FileAction;
                                        RequestToProcess.FileAction = FileTaskRequest.ActionRequests.ForwardedFileCopy;
                                        Service = m_ComServiceSet.LocalServiceItem;
                                    }
                                }
                                // Each call runs on its own task, so the calls in a batch run at
                                // the same time.
                                Task<FileTaskRequest> tsk = Task.Run(() => Service.FileIOFileTaskRequest(RequestToProcess, true, int.MaxValue));
                                lRequestTasks.Add(tsk);
                                lIndexIntoRequestsToSend.Add(I);
                                if (RequestToProcess.IsCopyAction && (RequestToProcess.Flags & FileTaskRequest.RequestFlags.NotifyCopyComplete) != 0)
                                {
                                    // For copies that ask for a completion notice, this pauses 500
                                    // ms and then polls the service status before starting the
                                    // next call in the batch.
                                    Thread.Sleep(500);
                                    Service.GetIOServiceStatus();
                                }
                            }
                        }

                        if (lRequestTasks.Count > 0)
                        {
                            Task[] arrTasks = lRequestTasks.ToArray();
                            try
                            {
                                // WaitAll returns only after every task has ended, whether it ran
                                // to completion, failed or was cancelled.
                                Task.WaitAll(arrTasks);
                            }
                            catch (AggregateException)
                            {
                                // All tasks have finished; each failed one is handled on its own below.
                            }

                            for (Int32 I = 0; I < lRequestTasks.Count; I += 1)
                            {
                                Task<FileTaskRequest> tsk = lRequestTasks[I];
                                int RequestIndex = lIndexIntoRequestsToSend[I];
                                FileTaskRequest OriginalRequest = RequestsToSend[RequestIndex];
                                if (OriginalRequest.FileAction == FileTaskRequest.ActionRequests.ForwardedFileCopy)
                                    OriginalRequest.FileAction = OriginalRequest.ForwardedFileAction;

                                try
                                {
                                    // Result throws again for a failed task, and the catch below
                                    // handles that request alone.
                                    FileTaskRequest Result = tsk.Result;
                                    Result.MergeUnSerializedMembers(OriginalRequest);
                                    for (Int32 K = 0; K < OriginalRequest.ActionPaths.Count(); K += 1)
                                    {
                                        if (OriginalRequest.ActionPaths[K] != null)
                                        {
                                            Result.ActionPaths[K].MergeUnSerializedMembers(OriginalRequest.ActionPaths[K]);
                                        }
                                    }
                                    // The returned object takes the original's slot, after
                                    // MergeUnSerializedMembers has brought the original request's
                                    // state and that of each non-null action path into it.
                                    RequestsToSend[RequestIndex] = Result;
                                }
                                catch (Exception ex)
                                {
                                    MELRADEX_AssertErrAttach(ex, "", "");
                                    // A failed call keeps any error the request already had.
                                    // Otherwise it records a COM remoting error that wraps the
                                    // exception.
                                    if (RequestsToSend[RequestIndex].ex == null)
                                    {
                                        RequestsToSend[RequestIndex].ex = new MELRADEXException(cMELRADEX, ex, 0, "", EventSeverity.ErrorLogOnly, EventCategory.COMRemotingException, "");
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        MELRADEX_AssertErrAttach(e, "", "");
                        throw;
                    }
                    finally
                    {
                        foreach (Task<FileTaskRequest> tsk in lRequestTasks)
                        {
                            tsk.Dispose();
                        }
                        lRequestTasks.Clear();
                    }
                    Processed += ReqCount;
                }

                // SendRequestToService starts a worker only with at least one request, so index 0
                // exists. The first entry collects the results of all the others.
                FileTaskRequest FinishedRequest = RequestsToSend[0];
                if (RequestsToSend.Count != 1)
                {
                    for (int I = 1; I < RequestsToSend.Count; I += 1)
                    {
                        // The first error from the other requests is kept only if the first
                        // request has none.
                        if (RequestsToSend[I].ex != null && FinishedRequest.ex == null)
                        {
                            FinishedRequest.ex = RequestsToSend[I].ex;
                        }
                        for (int iActionPath = RequestsToSend[I].ActionPaths.Count(); iActionPath > 0; iActionPath -= 1)
                        {
                            // Paths an entry handled, meaning any not marked Pending, overwrite
                            // the same index in the finished request. In the p0/p1 example, the
                            // finished S1 request takes p1 from the S2 result.
                            if (RequestsToSend[I].ActionPaths[iActionPath - 1].ActionResult != ActionPath.ActionResults.Pending)
                            {
                                FinishedRequest.ActionPaths[iActionPath - 1] = RequestsToSend[I].ActionPaths[iActionPath - 1];
                            }
                        }
                    }
                }
                // The notice flag is cleared before completion, so the completed request no longer
                // carries it.
                FinishedRequest.Flags = FinishedRequest.Flags & ~FileTaskRequest.RequestFlags.NotifyCopyComplete;
                FileTaskRequestComplete(ref FinishedRequest);
            }
            catch (Exception e)
            {
                MELRADEX_AssertErrAttach(e, "", "");
            }
            finally
            {
                try
                {
                    // lock(cSPI) is likely to lead to deadlock (eg. when the destructor is being called).
                    if (LockJrnlQueues != null)
                    {
                        // The busy entries, the sent count and the signal are handled here whether
                        // or not the sends succeeded, so the pump is always freed.
                        LockJrnlQueues.WaitOne();
                        if (RequestsToSend != null)
                        {
                            foreach (FileTaskRequest Request in RequestsToSend)
                            {
                                // Removal uses the RequestId of whatever object now sits in each
                                // slot, which is the service's result where a call succeeded.
                                m_BusyRequests.Remove(Request.RequestId);
                            }
                        }
                        Interlocked.Decrement(ref m_SentToServiceCount);
                        m_RequestQueued.Set();
                    }
                }
                // This exception is likely if the destructor is being called.
                catch (Exception e)
                {
                    MELRADEX_AssertErrAttach(e, "", "");
                }
                finally
                {
                    cMELRADEX.MELRADEXExit(iTrace);
                    if (LockJrnlQueues != null)
                    {
                        // Released in its own finally block so the mutex is let go even if the
                        // cleanup above throws.
                        LockJrnlQueues.ReleaseMutex();
                    }
                    cMELRADEX.cMELRADEXLog.FlushBufferedLines();
                }
            }
        }

        public EventWaitHandle JrnlWorkQueued
        {
            get
            {
                return m_JrnlWorkQueued;
            }
        }

        /// <summary>
        /// Forwards with false as the third argument and passes the caller's RenameMatched through.
        /// </summary>
        public bool QueueJrnlWork(FileTaskRequest Request, ref Boolean RenameMatched)
        {
            return QueueJrnlWork(Request, ref RenameMatched, false);
        }

        /// <summary>
        /// Same as above, but the RenameMatched result is thrown away.
        /// </summary>
        public bool QueueJrnlWork(FileTaskRequest Request)
        {
            Boolean RenameMatched = false;
            return QueueJrnlWork(Request, ref RenameMatched, false);
        }
    }
}
