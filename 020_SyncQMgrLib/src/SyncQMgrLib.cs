/*
 * Queries and maintains file-task queues that share one mutex, LockJrnlQueues: a sorted journal
 * work queue with an index by relation and path, completed journal work, the request, delayed,
 * busy and completed request collections, and the folder delete and rename maps. Public lookups
 * take the mutex, read or adjust those collections, and release it in finally. Callers use them to
 * tell whether a change is already queued, whether it must wait behind a folder delete or rename,
 * and which requests are in flight under a path. Busy file ids are reference-counted, the worker
 * pool size follows CPU load, and disposal stops the pump and worker tasks before releasing the
 * mutex and events.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Diagnostics;
using LandaRia;
using ZendaTec;
using SyncSQLDBLib;
using static MELRADEXBaseSource;

namespace SyncQMgrLib
{
    public partial class SyncQMgr : IDisposable
    {
        #region Disposal implementation //

        /// <summary>
        /// Releases resources in a fixed order: wake the pump task and wait briefly for it, stop
        /// all pooled worker tasks, then dispose and null the mutex and the three events. The body
        /// runs once; a second call finds disposedValue set and does nothing. Exceptions from the
        /// body are logged and not rethrown.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    int iEnter = 0;
                    try
                    {
                        iEnter = cMELRADEX.MELRADEXEnter("SyncQMgr.Dispose", MELRADEXBase.EnterExitTraceLevels.All);

                        if (m_PumpRequestTask != null)
                        {
                            // Signaling m_RequestQueued wakes the pump task if it is blocked
                            // waiting for queued requests, so it gets a chance to run and finish
                            // within the bounded wait below.
                            m_RequestQueued.Set();

                            // The wait is capped at 3 seconds, and the reference is cleared
                            // whether or not the task finished, so a slow task does not block
                            // disposal.
                            m_PumpRequestTask.Wait(TimeSpan.FromSeconds(3));
                            m_PumpRequestTask = null;
                        }

                        // Worker tasks are stopped, up to 5 seconds each, before the mutex and
                        // events below are disposed; once they are nulled, any later WaitOne on
                        // LockJrnlQueues from this instance throws NullReferenceException.
                        WorkerTaskItem.TerminateAllTasks();

                        if (LockJrnlQueues != null)
                        {
                            LockJrnlQueues.Dispose();
                            LockJrnlQueues = null;
                        }

                        if (m_JrnlWorkQueued != null)
                        {
                            m_JrnlWorkQueued.Dispose();
                            m_JrnlWorkQueued = null;
                        }
                        if (m_RequestQueued != null)
                        {
                            m_RequestQueued.Dispose();
                            m_RequestQueued = null;
                        }
                        if (m_CompletedRequestQueued != null)
                        {
                            m_CompletedRequestQueued.Dispose();
                            m_CompletedRequestQueued = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        MELRADEX_AssertErrAttach(ex, "");
                    }
                    finally
                    {
                        cMELRADEX.MELRADEXExit(iEnter);
                    }
                }
            }
            // Set even when disposing is false, so a later Dispose(true) skips the managed
            // cleanup.
            disposedValue = true;
        }

        // This code added by Visual Basic to correctly implement the disposable pattern.
        public void Dispose()
        {
            // Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion

        public void CancelActiveRequests(SPIComServiceSetLib.ComServiceItem ServiceItem)
        {
        }

        public delegate bool AnyScanPending(FileTaskRequest ftRequest);

        public delegate void ReleaseFileLock(FileTaskRequest ftRequest);

        #region Startup module Task that listens for and pumps queued SyncQMgr.SyncQMgr SendRequest() calls //

        /// <summary>
        /// Returns the QID of a journal item already known for this relation index and path, or
        /// Guid.Empty. A queued match scheduled later than NewProcessTime is pulled forward and
        /// renumbered; otherwise it is left as is. When nothing is queued, completed journal work
        /// is scanned. LockJrnlQueues is held for the whole lookup, and exceptions are logged and
        /// rethrown.
        /// </summary>
        public Guid JrnlItemAlreadyQueued(int IdxRel, string Path, DateTime NewProcessTime)
        {
            Guid iRC = Guid.Empty;
            int iEnter = 0;

            iRC = Guid.Empty;
            try
            {
                iEnter = cMELRADEX.MELRADEXEnter("SyncQMgr.JrnlItemAlreadyQueued", MELRADEXBase.EnterExitTraceLevels.All);

                LockJrnlQueues.WaitOne();

                // The key joins the index and the upper-cased path, e.g. IdxRel 3 and "docs\a.txt"
                // give "3|DOCS\A.TXT", so lookups ignore path case.
                var Key = IdxRel.ToString() + "|" + Path.ToUpperInvariant();
                FileTaskRequest JrnlItem = null;
                if (m_JrnlWorkQueueIndexes.TryGetValue(Key, out JrnlItem))
                {
                    // Schedules only move earlier: an item due in 60 s is rescheduled when
                    // NewProcessTime is 10 s out, but one 90 s out leaves the earlier time in
                    // place.
                    if (JrnlItem.WhenToProcess > NewProcessTime)
                    { //Reset queued schedule item

                        // RKey is captured before the item changes because the entry in the sorted
                        // list is stored under the key built from the old WhenToProcess and
                        // JrnlItemNumber; removing by a rebuilt key would miss it and leave the
                        // old entry behind.
                        var RKey = JrnlItem.RequestKeyValue;

                        if (cMELRADEX.cMELRADEXLog.LogIsActive)
                            cMELRADEX.cMELRADEXLog.InsertMsg($"Altering JrnlWorkQueue JrnlItemNumber={JrnlItem.JrnlItemNumber} to JrnlItemNumber={m_JrnlItemNumber + 1}, WhenToProcess from {JrnlItem.WhenToProcess.ToLocalTime()} to {NewProcessTime.ToLocalTime()}");

                        m_JrnlWorkQueue.Remove(RKey); //Remove before changing WhenToProcess that is already in SortedList tree

                        JrnlItem.WhenToProcess = NewProcessTime;

                        // Priority 100 is set only when the new time is still in the future;
                        // rescheduling to now or the past keeps the item's current priority.
                        if (JrnlItem.WhenToProcess > DateTime.UtcNow)
                            JrnlItem.QueuePriority = 100;
                        // This is a compound increment: with m_JrnlItemNumber at 41, both the
                        // field and the item become 42, so each reschedule gets a number above
                        // every one issued before.
                        JrnlItem.JrnlItemNumber = m_JrnlItemNumber+=1;

                        m_JrnlWorkQueue.Add(JrnlItem.RequestKeyValue, JrnlItem); //Add back with new JrnlItemNumber and WhenToProcess values
                    
                        m_JrnlWorkQueued.Set(); //May have inserted sooner in queue than was already there
                    }

                    cMELRADEX.cMELRADEXLog.InsertMsg("Found queued Jrnl: " + 
                        $"QID={JrnlItem.QID.ToString()}, JrnlItemNumber={JrnlItem.JrnlItemNumber}, WhenToProcess.ToLocalTime={JrnlItem.WhenToProcess.ToLocalTime():yyyy-MM-dd HH:mm:ss}, Path={JrnlItem.Subfolder}{JrnlItem.PrimaryFileName}");

                    iRC = JrnlItem.QID;
                    // Returning inside try still runs finally, so the mutex is released on this
                    // path too.
                    return iRC;
                }

                // Linear scan of completed journal work, where the first entry whose NodeItemId
                // plus upper-cased PrimaryFileName equals Key wins.
                foreach (var CompleteItem in m_CompletedJrnlWork)
                {
                    if (CompleteItem.NodeItemId + CompleteItem.PrimaryFileName.ToUpperInvariant() == Key)
                    {
                        JrnlItem = CompleteItem;
                        break;
                    }
                }
                if (JrnlItem != null)
                {
                    cMELRADEX.cMELRADEXLog.InsertMsg("Found completed Jrnl: " + $"QID={JrnlItem.QID.ToString()}, JrnlItemNumber={JrnlItem.JrnlItemNumber}, Path={JrnlItem.Subfolder}{JrnlItem.PrimaryFileName}");

                    iRC = JrnlItem.QID;
                }
            }
            catch (Exception ex)
            {
                MELRADEX_AssertErrAttach(ex, "");
                throw;
            }
            finally
            {
                cMELRADEX.MELRADEXExit(iEnter);
                LockJrnlQueues.ReleaseMutex();
            }

            // Guid.Empty here means neither a queued nor a completed entry matched.
            return iRC;
        }

        /// <summary>
        /// Reports whether m_QueueIndexes already holds this request's NodeItemId plus upper-cased
        /// file name, e.g. "\Docs\" and "a.txt" give "\Docs\A.TXT". Only that index is consulted,
        /// not the journal queues, and the check runs under LockJrnlQueues.
        /// </summary>
        public bool RequestAlreadyExists(FileTaskRequest Request)
        {
            var iRC = false;
            int iEnter = 0;

            try
            {
                iEnter = cMELRADEX.MELRADEXEnter("SyncQMgr.RequestAlreadyExists", MELRADEXBase.EnterExitTraceLevels.All);

                LockJrnlQueues.WaitOne();

                var Key = Request.NodeItemId + Request.PrimaryFileName.ToUpperInvariant();
                iRC = m_QueueIndexes.ContainsKey(Key);
                if (iRC)
                    if (cMELRADEX.cMELRADEXLog.LogIsActive)
                        cMELRADEX.cMELRADEXLog.InsertMsg($"Request key={Key} is already in QueueIndexes");
            }
            catch (Exception ex)
            {
                MELRADEX_AssertErrAttach(ex, "");
                throw;
            }
            finally
            {
                cMELRADEX.MELRADEXExit(iEnter);
                LockJrnlQueues.ReleaseMutex();
            }

            return iRC;
        }

        /// <summary>
        /// Returns true when the request lies under a folder with a delete or rename in progress: a
        /// busy key "\Proj\" holds back a NodeItemId of "\Proj\Sub\". Folder deletes are never held
        /// back by this check. It reads m_BusyFolderDeletesAndRenames without taking LockJrnlQueues
        /// itself.
        /// </summary>
        private bool IsBusyFolderDeleteOrRename(FileTaskRequest Request, bool Trace)
        {
            if (Request.FileAction == FileTaskRequest.ActionRequests.FileDelete && Request.IsFolder)
                return false; //previous folder delete should not hold back a second folder delete for same folder

            foreach (var Folder in m_BusyFolderDeletesAndRenames)
            {

                // String.StartsWith(string) compares culture-sensitively and case-sensitively, so
                // stored keys and NodeItemId values must use the same casing to match.
                if (Request.NodeItemId.StartsWith(Folder.Key))
                {
                    if (Trace)
                        if (cMELRADEX.cMELRADEXLog.LogIsActive)
                            cMELRADEX.cMELRADEXLog.InsertMsg($"Delaying RequestId={Request.RequestId} because an active folder delete or rename was found for RequestId={Folder.Value.ToString()}, NodeItemId={Folder.Key}");

                    return true; //Disallow all items dependent on a folder that includes file being deleted or renamed already Busy on request queue
                }
            }
            return false; //allow folder delete when all other folder deletes and renames complete
        }

        /// <summary>
        /// Returns true on the first queued folder delete whose key prefixes the request's
        /// NodeItemId. When m_RequestQueue is empty the scan is skipped and false is returned, even
        /// if m_QueuedFolderDeletes still has entries. Runs under LockJrnlQueues and rethrows
        /// logged exceptions.
        /// </summary>
        public bool IsFolderDeleteQueued(FileTaskRequest Request, bool Trace)
        {

            var iRC = false;
            iRC = false;

            try
            {
                LockJrnlQueues.WaitOne();

                if (m_RequestQueue.Count > 0)
                {

                    foreach (var Folder in m_QueuedFolderDeletes)
                    {
                        if (Request.NodeItemId.StartsWith(Folder.Key))
                        {
                            if (Trace)
                                if (cMELRADEX.cMELRADEXLog.LogIsActive)
                                    cMELRADEX.cMELRADEXLog.InsertMsg($"Delaying RequestId={Request.RequestId} because a folder delete is queued for RequestId={Folder.Value.ToString()}, NodeItemId={Folder.Key}");
                            iRC = true;
                            break;
                        }
                    }

                }

            }
            catch (Exception ex)
            {
                MELRADEX_AssertErrAttach(ex, "");
                throw;
            }
            finally
            {
                LockJrnlQueues.ReleaseMutex();
            }
        // No previous events block this event from proceeding

            return iRC;
        }


        #region BusyFileIds //

        /// <summary>
        /// Returns the live _BusyFileIds set, not a copy, so callers see ids appear and disappear
        /// as AddFileId and RemoveFileId run.
        /// </summary>
        public HashSet<long> BusyFileIds
        { //Current collection of FileIds used by queued and active events
            get { return _BusyFileIds; }
        }

        /// <summary>
        /// Reference-counts file ids: m_BusyFileIds holds the counts and _BusyFileIds mirrors only
        /// the ids whose count is above zero. Adding id 7 twice gives a count of 2, and the set
        /// gains 7 only on the first add.
        /// </summary>
        private void AddFileId(long FileId)
        {
            if (m_BusyFileIds.ContainsKey(FileId))
                m_BusyFileIds[FileId]++;
            else
            {
                m_BusyFileIds.Add(FileId, 1);
                _BusyFileIds.Add(FileId);
            }
        }

        /// <summary>
        /// After two adds of 7, one remove leaves a count of 1 with 7 still busy, and a second
        /// remove drops it from both collections. Removing an absent id does nothing. Neither this
        /// method nor AddFileId takes a lock.
        /// </summary>
        private void RemoveFileId(long FileId)
        {
            if (m_BusyFileIds.ContainsKey(FileId))
            {
                m_BusyFileIds[FileId]--;
                if (m_BusyFileIds[FileId] <= 0)
                {
                    m_BusyFileIds.Remove(FileId);
                    _BusyFileIds.Remove(FileId);
                }
            }
        }

        #endregion

        /// <summary>
        /// Find all provider items on the way to the given destination.  The caller is expected to wait for these to complete before starting to work.
        /// </summary>
        public List<FileTaskRequest> ActiveActions(string NodeItemId)
        {
            List<FileTaskRequest> iRC = null;
            int iEnter = 0;

            // The list is created before try, so a path with no matches yields an empty list
            // rather than null.
            iRC = new List<FileTaskRequest>();

            try
            {
                iEnter = cMELRADEX.MELRADEXEnter("SyncQMgr.ActiveActions", MELRADEXBase.EnterExitTraceLevels.All);

                LockJrnlQueues.WaitOne();

                // The four request collections are scanned in turn (queued, delayed, busy,
                // completed), and every request whose NodeItemId starts with the given NodeItemId
                // is added, except those whose PrimaryFileName equals the temp-folder name.
                foreach (var Request in m_RequestQueue.Values)
                {
                    if (Request.NodeItemId.StartsWith(NodeItemId))
                        if (Request.PrimaryFileName != SureSyncTempFolder)
                        {
                            if (cMELRADEX.cMELRADEXLog.LogIsActive)
                                cMELRADEX.cMELRADEXLog.InsertMsg("RequestQueue item in use: " + Request.NodeItemId + Request.PrimaryFileName);

                            iRC.Add(Request);
                        }
                }
                foreach (var Request in m_DelayedRequestQueue)
                {
                    if (Request.NodeItemId.StartsWith(NodeItemId))
                        if (Request.PrimaryFileName != SureSyncTempFolder)
                        {
                            if (cMELRADEX.cMELRADEXLog.LogIsActive)
                                cMELRADEX.cMELRADEXLog.InsertMsg("DelayedRequestQueue item in use: " + Request.NodeItemId + Request.PrimaryFileName);

                            iRC.Add(Request);
                        }
                }
                foreach (var Request in m_BusyRequests.Values)
                {
                    if (Request.NodeItemId.StartsWith(NodeItemId))
                        if (Request.PrimaryFileName != SureSyncTempFolder)
                        {
                            if (cMELRADEX.cMELRADEXLog.LogIsActive)
                                cMELRADEX.cMELRADEXLog.InsertMsg("BusyRequest item in use: " + Request.NodeItemId + Request.PrimaryFileName);

                            iRC.Add(Request);
                        }
                }
                foreach (var Request in m_CompletedRequestQueue)
                {
                    if (Request.NodeItemId.StartsWith(NodeItemId))
                        if (Request.PrimaryFileName != SureSyncTempFolder)
                        {
                            if (cMELRADEX.cMELRADEXLog.LogIsActive)
                                cMELRADEX.cMELRADEXLog.InsertMsg("CompletedRequestQueue item in use: " + Request.NodeItemId + Request.PrimaryFileName);

                            iRC.Add(Request);
                        }
                }

                if (iRC.Count > 0)
                    if (cMELRADEX.cMELRADEXLog.LogIsActive)
                        cMELRADEX.cMELRADEXLog.InsertMsg($"{iRC.Count:n0} ActiveActions found for NodeItemId={NodeItemId}");

            }
            catch (Exception ex)
            {
                MELRADEX_AssertErrAttach(ex, "");
                throw;
            }
            finally
            {
                cMELRADEX.MELRADEXExit(iEnter);
                LockJrnlQueues.ReleaseMutex();
            }

            return iRC;
        }

        /// <summary>
        /// Sets the thread count based on current CPU utilization
        /// </summary>
        private void ComputeMaxThreads()
        {
            // The first call only creates the total-CPU counter, takes one reading and returns,
            // leaving _MaxThreadPoolSize and m_NextMaxThreadCalc unchanged. A "% Processor Time"
            // counter's first NextValue returns 0, so a usable reading needs a later call.
            int iEnter = 0;
            try
            {
                iEnter = cMELRADEX.MELRADEXEnter("SyncQMgr." + System.Reflection.MethodBase.GetCurrentMethod().Name, MELRADEXBase.EnterExitTraceLevels.All);

                float CPUUtil = 0;

                if (m_CPUCounter == null)
                {
                    m_CPUCounter = new PerformanceCounter("Processor", "% Processor Time", "_Total");
                    CPUUtil = m_CPUCounter.NextValue();
                    return;
                }

                CPUUtil = m_CPUCounter.NextValue();

                // Starts from the core count and applies the first load band whose test passes;
                // each band after the first only applies when it lowers the count. For example, 8
                // cores give 4 at 75%, 2 at 85% and 1 at 95%, while 2 cores at 85% stay at 2 and
                // 32 cores at 30% are capped at 16.
                int MaxThreads = Environment.ProcessorCount;

                if (CPUUtil >= 90)
                    MaxThreads = 1;
                else if (CPUUtil > 80 && MaxThreads > 2)
                    MaxThreads = 2;
                else if (CPUUtil > 70 && MaxThreads > 4)
                    MaxThreads = 4;
                else if (CPUUtil > 60 && MaxThreads > 5)
                    MaxThreads = 5;
                else if (CPUUtil > 50 && MaxThreads > 6)
                    MaxThreads = 6;
                else if (MaxThreads > 16) //Limit parallel active files to 16 for now = too many file handles makes synccli unmanageable in memory
                    MaxThreads = 16;

                if (cMELRADEX.cMELRADEXLog.LogIsActive)
                    if (_MaxThreadPoolSize != MaxThreads)
                        cMELRADEX.cMELRADEXLog.InsertMsg($"MaxThreadPoolSize limited to {MaxThreads:n0} due to CPU utilization of {CPUUtil:n0}%");

                _MaxThreadPoolSize = MaxThreads;

                // Schedules the next recalculation 10 seconds out; an exception skips this line
                // and keeps the previous pool size.
                m_NextMaxThreadCalc = DateTime.UtcNow.AddSeconds((10));
            }
            catch (Exception ex)
            {
                MELRADEX_AssertErrAttach(ex, "");
            }
            finally
            {
                cMELRADEX.MELRADEXExit(iEnter);
            }
        }
        #endregion

        /// <summary>
        /// Holds self-generated change events for one relation and root pair. SelfGenChangeEvents
        /// is keyed by path with OrdinalIgnoreCase, so "A\b.txt" and "a\B.TXT" share one entry, and
        /// 500 is only its initial capacity.
        /// </summary>
        private class SelfGenEventRoot
        {
            public int RelIdx { get; set; }
            public int RootIdx { get; set; }
            public Dictionary<string, SelfGenEvent> SelfGenChangeEvents = new Dictionary<string, SelfGenEvent>(500, StringComparer.OrdinalIgnoreCase);


            public class SelfGenEvent
            {
                public bool IsFolderTrunc { get; set; }
                public bool IsFolderSecurityChange { get; set; }
                public DateTime ExpireTime { get; set; }
            }
            public Queue<string> NextSelfGenExpires { get; set; } = new Queue<string>(200); //path\file bey which self generated changes can be removed
            /// <summary>
            /// Defaults to DBDateSafeMax, so no expiry is due until an earlier time is stored.
            /// </summary>
            public DateTime NextSelfChangeExpire { get; set; } = MELRADEXBase.DBDateSafeMax; //set to time of soonest m_NextExpire if all items greated than it have been removed

        }
    

        /// <summary>
        /// Return upt to 1000 active QIDs for display and cleanup only.  These write in telemetry if delayed, displayed in SureSync GUI Manager Form, and written to Journal DB for require queue item use at startup, or end of failed use
        /// </summary>
        public List<Guid> JournalActiveQIDs()
        {
            // QIDs from queued and completed journal work go into a HashSet, so an id in both
            // appears once, and the order of the returned list is not defined. The using scope
            // disposes the MELRADEXMutexWait wrapper on every exit, including the return inside
            // it.
            using (new MELRADEXMutexWait(LockJrnlQueues)){ 

                var IDs = new HashSet<Guid>();

                foreach (var Item in m_JrnlWorkQueue.Values)
                    IDs.Add(Item.QID);
                foreach (var Item in m_CompletedJrnlWork)
                    IDs.Add(Item.QID);

                return new List<Guid>(IDs);
            };
        }


        /// <summary>
        /// Builds a text dump with one section per queue and folder map, each headed by its name
        /// and count and followed by one entry per item, separated by blank lines. The 4096
        /// capacity is only an initial size, and the builder grows for larger queues.
        /// </summary>
        public string DisplayAllQueued()
        {
            var x = new StringBuilder(4096);
            using (new MELRADEXMutexWait(LockJrnlQueues))
            {

            // The n0 format groups digits, e.g. 1234 prints as "1,234" under an en-US culture.
            x.AppendFormat("m_CompletedJrnlWork={0:n0}", m_CompletedJrnlWork.Count);
            foreach (var Request in m_CompletedJrnlWork)
            {
                x.Append(Environment.NewLine);
                x.Append(Environment.NewLine);
                x.Append("CompletedJrnlWork: ");
                x.Append(Request.ToString());
            }

            x.Append(Environment.NewLine);
            x.Append(Environment.NewLine);
            x.AppendFormat("m_BusyRequests={0:n0}", m_BusyRequests.Count);

            foreach (var Request in m_BusyRequests.Values)
            {
                x.Append(Environment.NewLine);
                x.Append(Environment.NewLine);
                x.Append("BusyRequest: ");
                x.Append(Request.ToString());
            }

            x.Append(Environment.NewLine);
            x.Append(Environment.NewLine);
            x.AppendFormat("m_DelayedRequestQueue={0:n0}", m_DelayedRequestQueue.Count);

            foreach (var Request in m_DelayedRequestQueue)
            {
                x.Append(Environment.NewLine);
                x.Append(Environment.NewLine);
                x.Append("DelayedRequest: ");
                x.Append(Request.ToString());
            }

            x.Append(Environment.NewLine);
            x.Append(Environment.NewLine);
            x.AppendFormat("m_JrnlWorkQueue={0:n0}", m_JrnlWorkQueue.Count);

            foreach (var Request in m_JrnlWorkQueue.Values)
            {
                x.Append(Environment.NewLine);
                x.Append(Environment.NewLine);
                x.Append("JrnlWorkQueue: ");
                x.Append(Request.ToString());
            }

            x.Append(Environment.NewLine);
            x.Append(Environment.NewLine);
            x.AppendFormat("m_RequestQueue={0:n0}", m_RequestQueue.Count);

            foreach (var Request in m_RequestQueue.Values)
            {
                x.Append(Environment.NewLine);
                x.Append(Environment.NewLine);
                x.Append("RequestQueue: ");
                x.Append(Request.ToString());
            }

            x.Append(Environment.NewLine);
            x.Append(Environment.NewLine);
            x.AppendFormat("m_BusyFolderDeletesAndRenames={0:n0}", m_BusyFolderDeletesAndRenames.Count);

            foreach (var Request in m_BusyFolderDeletesAndRenames)
            {
                x.Append(Environment.NewLine);
                x.Append(Environment.NewLine);
                // For the folder maps the value prints as the RequestId and the key as the folder
                // path.
                x.AppendFormat("BusyFolderDeletesAndRenames: RequestId={0}, Path={1}",Request.Value,Request.Key);
            }

            x.Append(Environment.NewLine);
            x.Append(Environment.NewLine);
            x.AppendFormat("m_QueuedFolderDeletes={0:n0}", m_QueuedFolderDeletes.Count);

            foreach (var Request in m_QueuedFolderDeletes)
            {
                x.Append(Environment.NewLine);
                x.Append(Environment.NewLine);
                x.AppendFormat("QueuedFolderDeletes: RequestId={0}, Path={1}",Request.Value,Request.Key);
            }
            return x.ToString();
            }
        }


    }
}
