/*
 * Holds the queues of a file task manager and runs a background pump that hands ready requests to
 * a service set. Journal work items sit in a list sorted by request key, and file requests wait in
 * a dictionary sorted by string key. The pump thread started by the constructor wakes on
 * m_RequestQueued or when a due time passes, asks GetNextFileTaskRequest for a request that may
 * run now, and passes it to SendRequestToService. Requests blocked by a folder scan, a busy child
 * item, an active folder delete or rename, or a server asking for delayed copies are moved to
 * m_DelayedRequestQueue. FileTaskRequestComplete clears folder busy marks, lets delayed requests
 * be retried and posts the finished request to the completed queue and its event. Queue access in
 * the public methods, the completion path and the pump happens under LockJrnlQueues, and
 * GetNextFileTaskRequest relies on the pump having taken it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using LandaRia;
using ZendaTec;
using SPIComServiceSetLib;

namespace SyncQMgrLib
{
    using static MELRADEXBaseSource;

    public partial class SyncQMgr : IDisposable
    {

        /// <summary>
        /// When false, GetNextFileTaskRequest takes a request right after the busy-folder test and
        /// never checks whether a target server asked for delayed copies.
        /// </summary>
        bool m_AllowDiskBusyThrottle = true;

        /// <summary>
        /// Compared with PrimaryFileName: a folder delete or rename with this name uses NodeItemId
        /// alone as its busy key, instead of NodeItemId plus the uppercased name and a backslash.
        /// </summary>
        public string SureSyncTempFolder = "~~SureSync.tmp";

        DateTime m_NextMaxThreadCalc = MELRADEXBase.DBDateZero;

        /// <summary>
        /// Journal work items ordered by RequestKey. JrnlWorkQueueCount treats Values[0], the
        /// lowest key, as the next item, and the purge methods walk it by index. The capacity of 60
        /// only presizes the list.
        /// </summary>
        SortedList<FileTaskRequest.RequestKey, FileTaskRequest> m_JrnlWorkQueue =
            new SortedList<FileTaskRequest.RequestKey, FileTaskRequest>(60);

        /// <summary>
        /// Journal items that ReleaseJrnlWorkItem kept because QIDInUse reported them in use.
        /// JrnlWorkHasOlderUSN searches them alongside m_JrnlWorkQueue, so their USNs still count
        /// as pending.
        /// </summary>
        LinkedList<FileTaskRequest> m_CompletedJrnlWork = new LinkedList<FileTaskRequest>();

        /// <summary>
        /// Case-insensitive map from a string to a journal item, held apart from the sorted queue
        /// above.
        /// </summary>
        Dictionary<string, FileTaskRequest> m_JrnlWorkQueueIndexes =
            new Dictionary<string, FileTaskRequest>(StringComparer.OrdinalIgnoreCase);

        ManualResetEvent m_JrnlWorkQueued = new ManualResetEvent(false);

        /// <summary>
        /// File requests waiting to run, keyed by a string compared without case.
        /// GetNextFileTaskRequest always tests the lowest key first, so key order, not
        /// WhenToProcess, decides which request is looked at next.
        /// </summary>
        SortedDictionary<string, FileTaskRequest> m_RequestQueue =
            new SortedDictionary<string, FileTaskRequest>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// Wakes the pump. GetNextFileTaskRequest and the pool-size check reset it when nothing can
        /// be taken, so the pump then sleeps until it is set again or the next due time passes.
        /// </summary>
        ManualResetEvent m_RequestQueued = new ManualResetEvent(false);

        /// <summary>
        /// Requests set aside because a folder scan, a busy child item, an active folder delete or
        /// rename, or a busy server blocked them. RequeueDelayedRequests runs after each completion
        /// reported through FileTaskRequestComplete.
        /// </summary>
        LinkedList<FileTaskRequest> m_DelayedRequestQueue = new LinkedList<FileTaskRequest>();

        /// <summary>
        /// Requests currently executing, keyed by Guid. A folder delete or rename is delayed while
        /// any entry's NodeItemId lies under that folder.
        /// </summary>
        Dictionary<Guid, FileTaskRequest> m_BusyRequests = new Dictionary<Guid, FileTaskRequest>();

        /// <summary>
        /// Finished requests in completion order, filled by FileTaskRequestComplete.
        /// m_CompletedRequestQueued is set each time one is added.
        /// </summary>
        Queue<FileTaskRequest> m_CompletedRequestQueue = new Queue<FileTaskRequest>(128);

        /// <summary>
        /// This code only sets the event. CompletedRequestAvailable polls it, and
        /// CompletedRequestReady hands it out for waiting.
        /// </summary>
        ManualResetEvent m_CompletedRequestQueued = new ManualResetEvent(false);

        Dictionary<string, int> m_QueueIndexes = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// Maps the busy key of each folder delete or rename selected to run to its RequestId.
        /// GetNextFileTaskRequest adds the entry and FileTaskRequestComplete removes it, so a
        /// second delete or rename of the same folder waits in between.
        /// </summary>
        Dictionary<string, Guid> m_BusyFolderDeletesAndRenames = new Dictionary<string, Guid>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// Maps folder busy keys to a Guid. FileTaskRequestComplete removes the entry for a
        /// completed folder delete or rename whose name is not SureSyncTempFolder.
        /// </summary>
        Dictionary<string, Guid> m_QueuedFolderDeletes = new Dictionary<string, Guid>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// Shared by the pump thread and outside callers. It guards the journal queue, the request
        /// and delayed queues, the busy maps and the completed queues.
        /// </summary>
        public MELRADEXMutexTraced LockJrnlQueues = new MELRADEXMutexTraced("LockJrnlQueues");

        Dictionary<long, SyncQMgr.SelfGenEventRoot> m_SelfGenEventRoots = new Dictionary<long, SyncQMgr.SelfGenEventRoot>();

        object m_SelfGenChangeEventsLock = new object();

        DateTime RequeueDelayedRequests_NextDelayedDate = MELRADEXBase.DBDateSafeMax;

        DateTime _LatestJrnlEventQueueTime = DateTime.UtcNow;

        HashSet<long> _BusyFileIds = new HashSet<long>();

        Dictionary<long, int> m_BusyFileIds = new Dictionary<long, int>();

        /// <summary>
        /// Creates the queue manager and starts the request pump.
        /// </summary>
        /// <param name="clsSPI">The shared base object.</param>
        /// <param name="ComServiceSet">The set of services requests are sent to.</param>
        /// <param name="PrivateTracing">True if tracing is private to the creating client.</param>
        public SyncQMgr(MELRADEXBase clsSPI, ComServiceSet ComServiceSet, bool PrivateTracing = true)
        {
            // cMELRADEX must be assigned first, because the trace enter, the catch and the finally
            // all go through it.
            cMELRADEX = clsSPI;
            int TraceEnterObjId = 0;
            try
            {
                TraceEnterObjId = cMELRADEX.MELRADEXEnter("SyncQMgr.New");
                cMELRADEX.TraceDLLVersion();
                // Registers this instance in _cTaskQueueManager before the pump is started.
                _cTaskQueueManager = this;
                // With MaxThreadPoolSize at 0, the pump's check m_SentToServiceCount >=
                // MaxThreadPoolSize holds for any non-negative count, so nothing is dispatched
                // until the size is raised.
                MaxThreadPoolSize = 0;
                m_PrivateTracing = PrivateTracing;
                m_ComServiceSet = ComServiceSet;
                // The pump runs as a long-running task, so its blocking waits are not parked on an
                // ordinary pool thread. Every field it reads is set above, before it starts.
                m_PumpRequestTask = Task.Factory.StartNew(() => PumpRequests(), TaskCreationOptions.LongRunning);
                return;
            }
            catch (Exception ex)
            {
                // On failure the error is attached for tracing and rethrown, so the caller never
                // receives a partly built manager.
                MELRADEX_AssertErrAttach(ex, "", "");
                throw;
            }
            finally
            {
                cMELRADEX.MELRADEXExit(TraceEnterObjId);
            }
        }

        /// <summary>
        /// Gets whether a completed request is available.
        /// </summary>
        public bool CompletedRequestAvailable
        {
            // WaitOne(0) tests the event without blocking: it returns true while the event is
            // signalled and false otherwise.
            get { return this.m_CompletedRequestQueued.WaitOne(0); }
        }
        /// <summary>
        /// Exposes the same event, so a caller can block on it or combine it with other wait
        /// handles instead of polling.
        /// </summary>
        public ManualResetEvent CompletedRequestReady
        {
            get { return this.m_CompletedRequestQueued; }
        }

        /// <summary>
        /// Removes a journal item from the journal queue when it is no longer needed.
        /// </summary>
        /// <param name="JrnlWorkItem">The journal work item to release.</param>
        /// <param name="RemoveFromJrnlQueue">True to remove the item from the journal work queue.</param>
        /// <returns>True if the item was released; False if a file request is still using it (placed in the completed queue).</returns>
        private bool ReleaseJrnlWorkItem(ZendaTec.FileTaskRequest JrnlWorkItem, bool RemoveFromJrnlQueue)
        {
            int TraceEnterObjId = 0;
            try
            {
                TraceEnterObjId = cMELRADEX.MELRADEXEnter("SyncQMgr.ReleaseJrnlWorkItem");
                // A null ActionPaths marks an item that is already disposed. It is logged and
                // reported as released without touching any queue.
                if (JrnlWorkItem.ActionPaths == null)
                {
                    cMELRADEX.cMELRADEXLog.InsertMsg("JrnlWorkItem already disposed. " + "\r\n" + JrnlWorkItem.ToString(), true, true);
                    return true;
                }

                // Keep the item while a file request is still using it, unless terminating.
                if (!m_TerminatingRelation && !m_Terminating && QIDInUse(JrnlWorkItem) == true)
                {
                    // Reached only when neither termination flag is set and QIDInUse reports the
                    // item in use. During termination the item is released even if it is still in
                    // use.
                    if (cMELRADEX.cMELRADEXLog.LogIsActive)
                    {
                        cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("JrnlItemNumber={0}, QID={1}, RequestId={2}, not released. ", JrnlWorkItem.JrnlItemNumber, JrnlWorkItem.QID.ToString(), JrnlWorkItem.RequestId) + Environment.NewLine + "Placed in CompletedJrnlWork. ", true, true);
                    }
                    // Save to see when file request queue releases it.
                    m_CompletedJrnlWork.AddLast(JrnlWorkItem);
                    // Returning false tells the caller the item stays alive. It also stays in
                    // m_JrnlWorkQueue, because the removal below is skipped.
                    return false;
                }

                // With RemoveFromJrnlQueue false, the item is reported as released but remains in
                // m_JrnlWorkQueue.
                if (RemoveFromJrnlQueue)
                {
                    ZendaTec.FileTaskRequest.RequestKey JrnlWorkItemKey = JrnlWorkItem.RequestKeyValue;
                    // The ContainsKey check makes a second release of the same item a no-op for
                    // the queue.
                    if (m_JrnlWorkQueue.ContainsKey(JrnlWorkItemKey))
                    {
                        if (cMELRADEX.cMELRADEXLog.LogIsActive)
                        {
                            cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Releasing JrnlItemNumber={0}, QID={1}, RequestId={2}. ", JrnlWorkItem.JrnlItemNumber, JrnlWorkItem.QID.ToString(), JrnlWorkItem.RequestId), true, true);
                        }
                        // Remove any journal queue indexes created for this journal Work item.
                        ReleaseIndexesForJournalItem(JrnlWorkItem);
                        // Indexes were released just above, while the item was still in the list;
                        // the entry is removed only after that.
                        m_JrnlWorkQueue.Remove(JrnlWorkItemKey);
                    }
                }

                return true;

            }
            catch (Exception ex)
            {
                MELRADEX_AssertErrAttach(ex, "", "");
                throw;
            }
            finally
            {
                cMELRADEX.MELRADEXExit(TraceEnterObjId);
            }
        }

        /// <summary>
        /// Determines whether a path has a journal item in the journal work queue with a lower or equal USN. Journal request are 
        /// always selected in USN order.
        /// </summary>
        /// <param name="RelationIdx">The relation index.</param>
        /// <param name="VolumeKey">The volume key.</param>
        /// <param name="USN">The USN.</param>
        /// <returns>True if a journal request is found with a lower or equal USN than the given USN.</returns>
        public bool JrnlWorkHasOlderUSN(int RelationIdx, string VolumeKey, long USN)
        {
            // Scans the relation's journal items, first in m_JrnlWorkQueue and then in
            // m_CompletedJrnlWork, and returns true at the first path on the same volume with a
            // non-zero USN at or below the given one. For USN 500, a path with USN 480 or 500
            // gives true, while USN 0 or 501 does not.
            int TraceEnterObjId = 0;
            bool HasOlderUSN = false;
            try
            {
                TraceEnterObjId = cMELRADEX.MELRADEXEnter("SyncQMgr.JrnlWorkHasOlderUSN");

                // The lock is held for the whole scan and released in finally, so neither list can
                // change while it is read. The early returns inside the loops still pass through
                // finally.
                LockJrnlQueues.WaitOne();
                // The VolumeKey comparison below uses string equality, which is ordinal and
                // case-sensitive. The argument is therefore uppercased, and stored ActionPath keys
                // only match if they are uppercase too.
                HasOlderUSN = false;

                // Ensure VolumeKey is uppercase.
                VolumeKey = VolumeKey.ToUpperInvariant();

                // Test journal request queue.
                foreach (KeyValuePair<FileTaskRequest.RequestKey, FileTaskRequest> FromList in m_JrnlWorkQueue)
                {
                    ZendaTec.FileTaskRequest Request = FromList.Value;
                    if (Request.IdxRel == RelationIdx)
                    {
                        // An item with null ActionPaths counts as disposed. Finding one here is
                        // treated as an error, logged and thrown, rather than skipped.
                        if (Request.ActionPaths == null)
                        {
                            cMELRADEX.cMELRADEXLog.InsertMsg("Disposed request found in JrnlWorkQueue. " + "\r\n" + Request.ToString(), true, true);
                            throw new ApplicationException("Disposed request found in JrnlWorkQueue. ");
                        }

                        foreach (ActionPath ActPath in Request.ActionPaths)
                        {
                            // USN 0 is skipped, so paths with no recorded USN never count as
                            // older.
                            if (ActPath.VolumeKey == VolumeKey && ActPath.USN != 0 && ActPath.USN <= USN)
                            {
                                return true;
                            }
                        }
                    }
                }

                // Test journal completed work queue.
                foreach (ZendaTec.FileTaskRequest Request in m_CompletedJrnlWork)
                {
                    // Items held back in m_CompletedJrnlWork still hold back newer USNs until they
                    // are released.
                    if (Request.IdxRel == RelationIdx)
                    {
                        if (Request.ActionPaths == null)
                        {
                            cMELRADEX.cMELRADEXLog.InsertMsg("Disposed request found in JrnlWorkQueue. " + "\r\n" + Request.ToString(), true, true);
                            throw new ApplicationException("Disposed request found in JrnlWorkQueue. ");
                        }

                        foreach (ActionPath ActPath in Request.ActionPaths)
                        {
                            if (ActPath.VolumeKey == VolumeKey && ActPath.USN != 0 && ActPath.USN <= USN)
                            {
                                return true;
                            }
                        }
                    }
                }

                // Reached only when no match was found, so HasOlderUSN is still false here.
                return HasOlderUSN;

            }
            catch (Exception ex)
            {
                MELRADEX_AssertErrAttach(ex, "", "");
                throw;
            }
            finally
            {
                cMELRADEX.MELRADEXExit(TraceEnterObjId);
                LockJrnlQueues.ReleaseMutex();
            }
        }


        /// <summary>
        /// Gets the number of journal requests queued to execute. 
        /// </summary>
        /// <param name="LowJrnlDate">Earliest journal request date.</param>
        /// <returns>The count of journal items queued for execution.
        /// If the return > 0 then LowJrnlDate is the processing time of the next journal item.</returns>
        public int JrnlWorkQueueCount(ref DateTime LowJrnlDate)
        {
            // Under the lock, reads the count and sets LowJrnlDate to DBDateSafeMax when the queue
            // is empty, or otherwise to WhenToProcess of Values[0], the item with the lowest
            // RequestKey. With logging on, it also writes the size of every queue and each busy
            // folder delete or rename.
            int QueuedRequests = 0;

            LockJrnlQueues.WaitOne();
            QueuedRequests = m_JrnlWorkQueue.Count;

            // Callers can read DBDateSafeMax as "no journal work queued", since only a non-empty
            // queue overwrites it.
            LowJrnlDate = MELRADEXBase.DBDateSafeMax;
            string addDiag = "";
            if (QueuedRequests > 0)
            {
                // Peek at the first request.
                ZendaTec.FileTaskRequest NextRequest = null;
                NextRequest = m_JrnlWorkQueue.Values[0];
                LowJrnlDate = NextRequest.WhenToProcess;
                addDiag = Environment.NewLine + string.Format("    NextRequest QueuePriority={0:n0}, QID={1}",
                    NextRequest.QueuePriority, NextRequest.QID);
            }

            if (cMELRADEX.cMELRADEXLog.LogIsActive)
            {
                cMELRADEX.cMELRADEXLog.InsertMsg(string.Format(
                    "JrnlWorkQueue.Count={0:n0}, CompletedJrnlWork.Count={1:n0}, " +
                        "BusyFolderDeletesAndRenames.Count={2:n0}, BusyRequests={3:n0} ",
                    m_JrnlWorkQueue.Count, m_CompletedJrnlWork.Count, m_BusyFolderDeletesAndRenames.Count, m_BusyRequests.Count) + "\r\n" +
                    string.Format("    PendingLockCloses={0:n0}, RequestQueue.Count={1:n0}, DelayedRequestQueue.Count={2:n0}, " +
                        "CompletedRequestQueue.Count={3:n0}",
                    m_PendingLockCloses, m_RequestQueue.Count, m_DelayedRequestQueue.Count, m_CompletedRequestQueue.Count) + "\r\n" +
                    string.Format("    LowJrnlDate.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}, m_QueuedFolderDeletes={1:n0}",
                    LowJrnlDate.ToLocalTime(), m_QueuedFolderDeletes.Count) +
                    addDiag, true, true);

                // Trace m_BusyFolderDeletesAndRenames and NodeItemIds.
                foreach (var explore in m_BusyFolderDeletesAndRenames)
                {
                    cMELRADEX.cMELRADEXLog.InsertMsg(string.Format(
                        "Busy folder delete/rename active for RequestId={0}, NodeItemId={1}", explore.Value, explore.Key), true, true);
                }
            }

            // Released on the single exit path, after the logging that reads the other queues.
            LockJrnlQueues.ReleaseMutex();
            return QueuedRequests;

        }


        /// <summary>
        /// Removes a file/folder change events for a folder that is waiting to be executed.
        /// </summary>
        /// <param name="ftRequest">The file/folder task request for the folder. Wild card requests
        /// are removed if PrimaryFileName has a trailing "*".</param>
        /// <returns>The count of deleted file/folder task requests.</returns>
        public int JrnlPurgeForFolder(ZendaTec.FileTaskRequest ftRequest)
        {
            // Removes queued journal items made redundant by ftRequest and returns how many were
            // removed. ftRequest itself and items flagged JrnlNoOptimization are always kept.
            int TraceEnterObjId = 0;
            int DeletedCount = 0;
            try
            {
                TraceEnterObjId = cMELRADEX.MELRADEXEnter("SyncQMgr.JrnlPurgeForFolder");
                DeletedCount = 0;

                LockJrnlQueues.WaitOne();
                // A trailing asterisk in PrimaryFileName selects the subtree form, which removes
                // every item of the same relation whose Subfolder matches the folder mask.
                // Otherwise only items with the same NodeItemId that are not wildcard items are
                // removed.
                if (ftRequest.PrimaryFileName.EndsWith("*"))
                {
                    // Wild card - find any items to remove.
                    string DeleteMask = cMELRADEX.SPI_RemoveLikeCharacters(ftRequest.Subfolder).ToUpperInvariant() + "*";

                    // Iterate in reverse because the request is removed when found.
                    for (int JrnlCount = m_JrnlWorkQueue.Count - 1; JrnlCount >= 0; JrnlCount--)
                    {
                        // Walking from the end means RemoveAt only shifts entries already visited.
                        // With 5 items, removing index 3 leaves indexes 0 to 2 unchanged for the
                        // steps still to come.
                        ZendaTec.FileTaskRequest JrnlWorkItem = m_JrnlWorkQueue.Values[JrnlCount];
                        // The reference comparison keeps ftRequest itself when it is also in the
                        // queue. The mask was built from the cleaned, uppercased Subfolder, and
                        // the item's Subfolder is uppercased too before SPILike compares them.
                        if (JrnlWorkItem.IdxRel == ftRequest.IdxRel
                            && m_JrnlWorkQueue.Values[JrnlCount] != ftRequest
                            && MELRADEXBase.SPILike(JrnlWorkItem.Subfolder.ToUpperInvariant(), DeleteMask)
                            && !(JrnlWorkItem.Flags.HasFlag(FileTaskRequest.RequestFlags.JrnlNoOptimization)))
                        {
                            ZendaTec.FileTaskRequest RemivedJrnlWorkItem = m_JrnlWorkQueue.Values[JrnlCount];
                            // Indexes are released first, then the list entry is removed, then
                            // ReleaseJrnlWorkItem is called. Every purge loop here uses this same
                            // order.
                            ReleaseIndexesForJournalItem(RemivedJrnlWorkItem);
                            m_JrnlWorkQueue.RemoveAt(JrnlCount);
                            ReleaseJrnlWorkItem(RemivedJrnlWorkItem);
                            DeletedCount = DeletedCount + 1;
                        }
                    }
                }
                else
                {
                    // Remove any matches for NodeItemId.
                    for (int JrnlCount = m_JrnlWorkQueue.Count - 1; JrnlCount >= 0; JrnlCount--)
                    {
                        ZendaTec.FileTaskRequest JrnlWorkItem = m_JrnlWorkQueue.Values[JrnlCount];
                        // Matching on NodeItemId alone leaves wildcard items for that node in
                        // place; only the asterisk branch removes items by folder mask.
                        if (JrnlWorkItem.NodeItemId == ftRequest.NodeItemId
                            && m_JrnlWorkQueue.Values[JrnlCount] != ftRequest
                            && !(JrnlWorkItem.PrimaryFileName.EndsWith("*"))
                            && !(JrnlWorkItem.Flags.HasFlag(FileTaskRequest.RequestFlags.JrnlNoOptimization)))
                        {
                            ZendaTec.FileTaskRequest RemivedJrnlWorkItem = m_JrnlWorkQueue.Values[JrnlCount];
                            ReleaseIndexesForJournalItem(RemivedJrnlWorkItem);
                            m_JrnlWorkQueue.RemoveAt(JrnlCount);
                            ReleaseJrnlWorkItem(RemivedJrnlWorkItem);
                            DeletedCount = DeletedCount + 1;
                        }
                    }
                }
                // The return passes through finally, which ends the trace and releases the lock.
                return DeletedCount;

            }
            catch (Exception ex)
            {
                MELRADEX_AssertErrAttach(ex, "", "");
                throw;
            }
            finally
            {
                cMELRADEX.MELRADEXExit(TraceEnterObjId);
                LockJrnlQueues.ReleaseMutex();
            }
        }

        /// <summary>
        /// Removes a file/folder change events for sub-folders of a folder that is waiting to be executed.
        /// </summary>
        /// <param name="IdxRel">The relation index number.</param>
        /// <param name="Subfolder">Folder to test as parent item for sub-folders.</param>
        /// <returns>The count of deleted file/folder task requests.</returns>
        public int JrnlPurgeSubfolders(int IdxRel, string Subfolder)
        {
            // Removes every journal item of the relation whose NodeItemId matches a mask made of
            // IdxRel, a bar, the Subfolder passed through MELRADEX_BackslashAtEnd, cleaned and
            // uppercased, and a final asterisk. For IdxRel 3 the mask starts with "3|". Unlike
            // JrnlPurgeForFolder, it does not spare items flagged JrnlNoOptimization.
            int TraceEnterObjId = 0;
            int DeletedCount = 0;
            try
            {
                TraceEnterObjId = cMELRADEX.MELRADEXEnter("SyncQMgr.JrnlPurgeSubfolders");
                DeletedCount = 0;

                LockJrnlQueues.WaitOne();

                // The mask starts with the relation number, so only NodeItemIds beginning with it
                // can match. The IdxRel test below also compares the item's own relation field.
                string SubMask = IdxRel.ToString() + "|" + cMELRADEX.SPI_RemoveLikeCharacters(cMELRADEX.MELRADEX_BackslashAtEnd(Subfolder, "\\")).ToUpperInvariant() + "*";

                // Iterate in reverse because the request is removed when found.
                for (int JrnlCount = m_JrnlWorkQueue.Count - 1; JrnlCount >= 0; JrnlCount--)
                {
                    ZendaTec.FileTaskRequest JrnlWorkItem = m_JrnlWorkQueue.Values[JrnlCount];
                    if (JrnlWorkItem.IdxRel == IdxRel && MELRADEXBase.SPILike(JrnlWorkItem.NodeItemId, SubMask))
                    {
                        ZendaTec.FileTaskRequest RemivedJrnlWorkItem = m_JrnlWorkQueue.Values[JrnlCount];
                        ReleaseIndexesForJournalItem(RemivedJrnlWorkItem);
                        m_JrnlWorkQueue.RemoveAt(JrnlCount);
                        ReleaseJrnlWorkItem(RemivedJrnlWorkItem);
                        DeletedCount = DeletedCount + 1;
                    }
                }
                return DeletedCount;

            }
            catch (Exception ex)
            {
                MELRADEX_AssertErrAttach(ex, "", "");
                throw;
            }
            finally
            {
                cMELRADEX.MELRADEXExit(TraceEnterObjId);
                LockJrnlQueues.ReleaseMutex();
            }

        }

        /// <summary>
        /// Called when a file task request has completed; queues it on the completed request queue.
        /// </summary>
        /// <param name="Request">The completed request. Set to null on return.</param>
        private void FileTaskRequestComplete(ref ZendaTec.FileTaskRequest Request)
        {
            // Records the finish, clears the folder busy state, lets delayed requests be retried
            // and posts the request to m_CompletedRequestQueue.
            int TraceEnterObjId = 0;
            bool LockJrnlQueuesHeld = false;

            // During shutdown, or when the lock object is gone, nothing is recorded and the
            // caller's reference is left untouched.
            if (cMELRADEX.MELRADEX_TerminateProgram || LockJrnlQueues == null)
            {
                // Nothing to do if already terminating.
                return;
            }

            // Lock request queues and protect entry with try/finally.
            try
            {
                TraceEnterObjId = cMELRADEX.MELRADEXEnter("SyncQMgr.FileTaskRequestComplete");

                // Take ownership of the request.
                ZendaTec.FileTaskRequest localRequest = Request;
                // The caller's variable is cleared at once, so after this line the request is
                // reachable only through localRequest.
                Request = null;

                if (cMELRADEX.cMELRADEXLog.LogIsActive)
                {
                    cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Completed RequestId={0}", localRequest.RequestId), true, true);
                }

                // Mark lost paths for loopback results.
                foreach (ActionPath thisStatus in localRequest.ActionPaths)
                {
                    // Each path with a loopback result marks lost paths for that root index of the
                    // relation.
                    if (thisStatus.ActionResult == ActionPath.ActionResults.PathIsLoopback)
                    {
                        MarkLostPaths(localRequest.IdxRel, thisStatus.RootIndex);
                    }
                }

                // The finish time and the event filter are set before the lock is taken, so this
                // work does not hold up other queue users.
                localRequest.TaskFinishTime = DateTime.UtcNow;
                SetEventFilter(localRequest, true);

                LockJrnlQueues.WaitOne();
                // The flag lets finally release only a lock that this call actually took. An error
                // before WaitOne returns leaves the lock alone.
                LockJrnlQueuesHeld = true;

                // Folder requests?
                if (localRequest.IsFolder)
                {
                    if (localRequest.FileAction == ZendaTec.FileTaskRequest.ActionRequests.Delete
                        || localRequest.FileAction == ZendaTec.FileTaskRequest.ActionRequests.Rename)
                    {
                        if (cMELRADEX.cMELRADEXLog.LogIsActive)
                        {
                            cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Completed folder delete/rename with RequestId={0}, NodeItemId={1}, PrimaryFileName={2}",
                                localRequest.RequestId, localRequest.NodeItemId, localRequest.PrimaryFileName), true, true);
                        }
                        // The busy key is built exactly as in GetNextFileTaskRequest, so the entry
                        // added at selection is the one removed here. For example, NodeItemId
                        // "3|DATA\" with PrimaryFileName "Old" gives "3|DATA\OLD\", while a
                        // SureSyncTempFolder name gives "3|DATA\".
                        string busyFolderName = null;
                        if (localRequest.PrimaryFileName == SureSyncTempFolder)
                        {
                            busyFolderName = localRequest.NodeItemId;
                        }
                        else
                        {
                            busyFolderName = localRequest.NodeItemId + localRequest.PrimaryFileName.ToUpperInvariant() + @"\";
                            if (m_QueuedFolderDeletes.ContainsKey(busyFolderName))
                            {
                                m_QueuedFolderDeletes.Remove(busyFolderName);
                            }
                        }
                        // Dictionary.Remove on a missing key just returns false, so a request that
                        // was never marked busy passes here without error.
                        m_BusyFolderDeletesAndRenames.Remove(busyFolderName);
                    }
                }

                // A completed request may release delayed requests.
                TestDelayedRequestQueue = true;
                // Runs under the lock taken above and before the request is posted, so requests
                // freed by this completion are back in play first.
                RequeueDelayedRequests();

                // The event is set only after the enqueue, so a waiter woken by it finds the
                // request already in the queue.
                m_CompletedRequestQueue.Enqueue(localRequest);
                m_CompletedRequestQueued.Set();
                return;
            }
            catch (Exception ex)
            {
                MELRADEX_AssertErrAttach(ex, "", "");
                throw;
            }
            finally
            {
                cMELRADEX.MELRADEXExit(TraceEnterObjId);
                if (LockJrnlQueuesHeld)
                {
                    LockJrnlQueues.ReleaseMutex();
                }
            }
        }

        /// <summary>
        /// Loop of the pump thread. It sleeps until a request is queued or the next delayed one is
        /// due, then under LockJrnlQueues asks GetNextFileTaskRequest for a runnable request and
        /// sends it on. It repeats until m_Terminating is set or an error stops it.
        /// </summary>
        private void PumpRequests()
        {
            int TraceEnterObjId = 0;
            try
            {
                // The buffered log cap is set to 20 here and again on each pass, because the
                // dispatch path below sets it to 0.
                cMELRADEX.cMELRADEXLog.BufferedLinesMax = 20;
                TraceEnterObjId = cMELRADEX.MELRADEXEnter("SyncQMgr.PumpRequests");

                // DBDateZero means no due time is known, so the next wait has no timeout.
                DateTime NextAvailableRequest = LandaRia.MELRADEXBase.DBDateZero;

                while (true)
                {
                    cMELRADEX.cMELRADEXLog.BufferedLinesMax = 20;

                    // Work queue ready?
                    if (NextAvailableRequest != LandaRia.MELRADEXBase.DBDateZero)
                    {
                        // Wait until the next delayed request is due.
                        TimeSpan ElapsedTime = NextAvailableRequest - DateTime.UtcNow;
                        // A request due 3 seconds ahead gives a 3-second wait. One already past
                        // due gives a negative span, which is raised to 500 ms. A newly queued
                        // request ends the wait early in either case.
                        if (ElapsedTime.TotalMilliseconds < 500)
                        {
                            // Not less than 0.5 seconds.
                            ElapsedTime = TimeSpan.FromMilliseconds(500);
                        }
                        m_RequestQueued.WaitOne(ElapsedTime);

                    }
                    else
                    {
                        // Wait until a request is queued.
                        m_RequestQueued.WaitOne();
                    }

                    // Checked right after waking, so a wake-up after m_Terminating is set ends the
                    // loop before the lock is taken.
                    if (m_Terminating)
                    {
                        break;
                    }

                    LockJrnlQueues.WaitOne();
                    // Don't exceed maximum pool size.
                    if (m_SentToServiceCount >= MaxThreadPoolSize)
                    {
                        // At the pool limit the event is reset so the next wait blocks instead of
                        // spinning. The last NextAvailableRequest still bounds that wait, and a
                        // new signal wakes the loop to test the count again.
                        m_RequestQueued.Reset();     // Prevent looping.
                        LockJrnlQueues.ReleaseMutex();
                    }
                    else
                    {
                        // Get the next request that is ready to process.
                        ZendaTec.FileTaskRequest Request = GetNextFileTaskRequest(ref NextAvailableRequest);

                        // GetNextFileTaskRequest sets m_Terminating when it fails, so this check
                        // also stops the pump after an error during selection.
                        if (m_Terminating)
                        {
                            LockJrnlQueues.ReleaseMutex();
                            break;
                        }
                        else if (Request != null)
                        {
                            // The count is raised before the send, so the limit check on the next
                            // pass already includes this request.
                            Interlocked.Increment(ref this.m_SentToServiceCount);
                            cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Queuing to worker thread: FileAction=" +
                                "{0}, RequestId={1}, m_RequestQueue.Count={2:n0}" + Environment.NewLine +
                                "m_DelayedRequestQueue.Count={3:n0}, m_BusyRequests.Count={4:n0}, m_SentToServiceCount={5:n0}",
                                Request.FileAction.ToString(), Request.RequestId.ToString(),
                                m_RequestQueue.Count, m_DelayedRequestQueue.Count, m_BusyRequests.Count, m_SentToServiceCount), true, true);
                            cMELRADEX.cMELRADEXLog.BufferedLinesMax = 0;  // Don't let queuing to worker thread go to buffered log lines

                            // The lock taken above is still held when SendRequestToService is
                            // called; this branch has no ReleaseMutex of its own.
                            this.SendRequestToService(Request);


                        }
                        else
                        {
                            LockJrnlQueues.ReleaseMutex();
                        }
                    }

                }
                return;
            }
            catch (Exception ex)
            {
                // Any error ends the pump for good. It is traced, the wrapped trace is dumped, and
                // both termination flags are set so the rest of the program sees the stop.
                MELRADEX_AssertErrAttach(ex, "", "");
                cMELRADEX.cMELRADEXLog.DumpWrapTrace(false); // Warn.
                cMELRADEX.MELRADEX_TerminateProgram = true;
                m_Terminating = true;

                return;
            }
            finally
            {
                cMELRADEX.MELRADEXExit(TraceEnterObjId);
                // ThreadRelease runs on every exit, whether normal or after an error.
                cMELRADEX.ThreadRelease();
            }

        }
        /// <summary>
        /// Gets the next file task request.
        /// </summary>
        /// <param name="NextAvailTime">Time of the next available delayed request.</param>
        /// <returns>The request to process.</returns>
        private ZendaTec.FileTaskRequest GetNextFileTaskRequest(ref DateTime NextAvailTime)
        {
            // Loops over the head of m_RequestQueue. It returns null when terminating, when the
            // queue is empty, or when the head is not yet due. Blocked requests move to
            // m_DelayedRequestQueue and the next head is tried, and the first request allowed to
            // run breaks the loop. It takes no lock itself; the pump calls it while holding
            // LockJrnlQueues.
            int TraceEnterObjId = 0;
            ZendaTec.FileTaskRequest ftRequest = null;
            KeyValuePair<string, ZendaTec.FileTaskRequest> Request;

            // Set to DBDateZero first, so the pump waits without a timeout unless a head that is
            // not yet due supplies a time below.
            NextAvailTime = MELRADEXBase.DBDateZero;
            try
            {
                TraceEnterObjId = cMELRADEX.MELRADEXEnter("SyncQMgr.GetNextFileTaskRequest");

                while (true)
                {
                    if (this.m_Terminating || this.m_TerminatingRelation)
                    {
                        if (cMELRADEX.cMELRADEXLog.LogIsActive)
                        {
                            cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("m_Terminating={0}, m_TerminatingRelation={1}", m_Terminating, m_TerminatingRelation), true, true);
                        }
                        // Resetting the event on each null return keeps the pump asleep until new
                        // work is signalled or the returned due time passes.
                        this.m_RequestQueued.Reset();
                        ftRequest = null;
                        return ftRequest;
                    }
                    if (this.m_RequestQueue.Count == 0)
                    {
                        if (cMELRADEX.cMELRADEXLog.LogIsActive)
                        {
                            cMELRADEX.cMELRADEXLog.InsertMsg("RequestQueue is empty.", true, true);
                        }
                        this.m_RequestQueued.Reset();
                        ftRequest = null;
                        return ftRequest;
                    }

                    Request = this.m_RequestQueue.ElementAt(0);
                    ftRequest = Request.Value;
                    // The one-second margin lets a request due within the next second run now. One
                    // due 0.8 s ahead is taken, while one due 5 s ahead stays queued and its time
                    // goes back as NextAvailTime. A later-keyed request that is already due is not
                    // tried on this call.
                    if (ftRequest.WhenToProcess > DateTime.UtcNow.AddSeconds(1))
                    {
                        NextAvailTime = ftRequest.WhenToProcess;
                        this.m_RequestQueued.Reset();
                        ftRequest = null;
                        if (cMELRADEX.cMELRADEXLog.LogIsActive)
                        {
                            cMELRADEX.cMELRADEXLog.InsertMsg(
                             string.Format("Next request scheduled to run at LocalTime={0:yyyy-MM-dd HH:mm:ss}, m_RequestQueue.Count={1:n0}, m_DelayedRequestQueue.Count={2:n0}",
                             NextAvailTime.ToLocalTime(), m_RequestQueue.Count, m_DelayedRequestQueue.Count), true, true);
                        }
                        return ftRequest;
                    }

                    // Always remove the request from the queue - if used or not.
                    this.m_RequestQueue.Remove(Request.Key);

                    // Additional testing for folder delete or rename requests.
                    if (ftRequest.IsFolder)
                    {
                        if (ftRequest.FileAction == FileTaskRequest.ActionRequests.Delete
                            || ftRequest.FileAction == FileTaskRequest.ActionRequests.Rename)
                        {
                            // A pending scan of the folder or one of its subfolders, as reported
                            // by ptrAnyScanPending, delays the delete or rename.
                            if (ptrAnyScanPending.Invoke(ftRequest))
                            {
                                m_DelayedRequestQueue.AddLast(ftRequest);
                                if (cMELRADEX.cMELRADEXLog.LogIsActive)
                                {
                                    cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Scan pending for folder or subfolder. " + "QID={0} placed on DelayedRequestQueue, Count={1:n0}, RequestId={2}",
                                        ftRequest.QID, m_DelayedRequestQueue.Count, ftRequest.RequestId.ToString()), true, true);
                                }
                                ftRequest = null;
                                continue;

                            }


                            // Also prevent delete/rename of folders while a child item is in use.
                            if (ChildItemInUse(ftRequest, false, true) == true)
                            {
                                // Delay the event until the child item's event has completed.
                                m_DelayedRequestQueue.AddLast(ftRequest);
                                TestDelayedRequestQueue = true;
                                if (cMELRADEX.cMELRADEXLog.LogIsActive)
                                {
                                    cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Child item in use. RequestId={0} placed on DelayedRequestQueue, Count={1:n0}", ftRequest.RequestId.ToString(), m_DelayedRequestQueue.Count), true, true);
                                }
                                ftRequest = null;
                                continue;
                            }

                            // Prevent rename of folders and sub folders if a request is executing.

                            // Search BusyRequests.
                            bool ActiveTaskFound = false;
                            // Prefix example: folder NodeItemId "3|DATA\" with PrimaryFileName
                            // "Old" gives "3|DATA\OLD\". A busy request with NodeItemId
                            // "3|DATA\OLD\SUB\" blocks it, while "3|DATA\OLDER\" does not, because
                            // of the trailing backslash.
                            foreach(FileTaskRequest aRequest in m_BusyRequests.Values)
                            {
                                if(aRequest.NodeItemId.StartsWith(ftRequest.NodeItemId + ftRequest.PrimaryFileName.ToUpperInvariant() + @"\"))
                                {
                                    if(cMELRADEX.cMELRADEXLog.LogIsActive)
                                    {
                                        cMELRADEX.cMELRADEXLog.InsertMsg("Placed on DelayedRequestQueue because active task found in folder or subfolder for NodeItemId=" + ftRequest.NodeItemId, true, true);
                                    }
                                    ActiveTaskFound = true;
                                    break;
                                }
                            }
                            if (ActiveTaskFound)
                            {
                                m_DelayedRequestQueue.AddLast(ftRequest);
                                TestDelayedRequestQueue = true;
                                ftRequest = null;
                                continue;
                            }


                            /////////////////////////////////////
                            // Prevent busy folder select/scan. 
                            string busyFolderName = null;
                            if (ftRequest.PrimaryFileName == SureSyncTempFolder)
                            {
                                busyFolderName = ftRequest.NodeItemId;
                            }
                            else
                            {
                                busyFolderName = ftRequest.NodeItemId + ftRequest.PrimaryFileName.ToUpperInvariant() + @"\";
                            }
                            if (m_BusyFolderDeletesAndRenames.ContainsKey(busyFolderName))
                            {
                                if (cMELRADEX.cMELRADEXLog.LogIsActive)
                                {
                                    cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Moved to DelayedRequestQueue because folder delete/rename is already active blocking RequestId={0}, NodeItemId={1}, PrimaryFileName={2}",
                                        ftRequest.RequestId, ftRequest.NodeItemId, ftRequest.PrimaryFileName), true, true);
                                }
                                m_DelayedRequestQueue.AddLast(ftRequest);
                                TestDelayedRequestQueue = true;
                                ftRequest = null;
                                continue;
                            }
                            else
                            {
                                if (cMELRADEX.cMELRADEXLog.LogIsActive)
                                {
                                    cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Selecting folder delete/rename with RequestId={0}, NodeItemId={1}, PrimaryFileName={2}",
                                        ftRequest.RequestId, ftRequest.NodeItemId, ftRequest.PrimaryFileName), true, true);
                                }
                                // Marking the folder busy here, while the pump still holds the
                                // lock, makes a second delete or rename of the same folder wait
                                // until FileTaskRequestComplete removes the key. The break that
                                // follows leaves the loop at once, so a selected folder delete or
                                // rename skips the checks below.
                                m_BusyFolderDeletesAndRenames.Add(busyFolderName, ftRequest.RequestId);
                            }
                            // End of prevent busy folder select
                            /////////////////////////////////////
                            break;
                        }
                    }
                    // Every other request, including folder requests that are neither deletes nor
                    // renames, is tested against active folder deletes and renames.
                    if (IsBusyFolderDeleteOrRename(ftRequest, true))
                    {
                        if (cMELRADEX.cMELRADEXLog.LogIsActive)
                        {
                            cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Moved to DelayedRequestQueue because IsBusyFolderDelete=True. "+
                                "RequestId={0}, NodeItemId={1}, PrimaryFileName={2}",
                                ftRequest.RequestId, ftRequest.NodeItemId, ftRequest.PrimaryFileName), true, true);
                        }
                        m_DelayedRequestQueue.AddLast(ftRequest);
                        TestDelayedRequestQueue = true;
                        ftRequest = null;
                        continue;
                    }
                    else
                    {
                        // With throttling off, or for a request that is not a copy, the request is
                        // taken without asking the servers.
                        if (!m_AllowDiskBusyThrottle)
                        {
                            break;
                        }
                        // Find copy modifications going to the target path to check if the server is busy.
                        if (!ftRequest.IsCopyAction)
                        {
                            break;
                        }
                        // Test servers for the delay flag.
                        bool ServerIsBusy = false;
                        foreach (ActionPath ap in ftRequest.ActionPaths)
                        {
                            // Only paths still in the Queued state are checked, and the first
                            // server found with DelayFileCopies is enough to delay the whole
                            // request.
                            if (ap.ActionResult == ActionPath.ActionResults.Queued)
                            {
                                if (m_ComServiceSet.FindServiceByComputerName(ap.ComServerNameUpper).DelayFileCopies)
                                {
                                    if (cMELRADEX.cMELRADEXLog.LogIsActive)
                                    {
                                        cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Moved to DelayedRequestQueue because {3} set DelayFileCopies. RequestId={0}, NodeItemId={1}, "+
                                            "PrimaryFileName={2}", ftRequest.RequestId, ftRequest.NodeItemId, ftRequest.PrimaryFileName, ap.ComServerName), true, true);
                                    }
                                    // The flag set next stays on the request object while it waits
                                    // in m_DelayedRequestQueue.
                                    ServerIsBusy = true;
                                    // Server was marked busy. Timeout and retries will be extended.
                                    ftRequest.Flags = ftRequest.Flags | FileTaskRequest.RequestFlags.ReqTimeoutExtendedFlag;
                                    break;
                                }
                            }
                        }
                        if (!ServerIsBusy)
                        {
                            break;
                        }

                        m_DelayedRequestQueue.AddLast(ftRequest);
                        TestDelayedRequestQueue = true;
                        ftRequest = null;
                        continue;
                    }
                }

                // Found a viable file request.
                ftRequest.TaskStartTime = DateTime.UtcNow;
                // Only the returned request gets a start time here; delayed requests are left
                // without one.
                return ftRequest;

            }
            catch (Exception ex)
            {
                // On error the whole program is flagged to terminate and null is returned, and the
                // pump then sees m_Terminating and stops.
                MELRADEX_AssertErrAttach(ex, "", "");
                cMELRADEX.cMELRADEXLog.DumpWrapTrace(false); // Warn.
                cMELRADEX.MELRADEX_TerminateProgram = true;
                m_Terminating = true;
                return null;
            }
            finally
            {
                cMELRADEX.MELRADEXExit(TraceEnterObjId);
            }
        }

    }
}
