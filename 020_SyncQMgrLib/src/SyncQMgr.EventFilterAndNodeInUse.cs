/*
 * Tracks two kinds of shared state for the sync queue manager: per-node and per-file in-flight
 * counters in m_QueueIndexes, and "self-generated" event filters in m_SelfGenEventRoots that let
 * USN events on paths the sync itself touched be recognised until an expiry time. SetEventFilter
 * and its helper UpdateFilterItem add, refresh or remove filters, and SearchEventFilter tests an
 * event against a path and its ancestors. DiscardObsoleteEventFilters prunes expired filters
 * through a per-root queue. LockJrnlQueues guards the request queues and m_QueueIndexes, while
 * m_SelfGenChangeEventsLock guards the filters. GetCompletedFileTskReq, FileInUse, NodeInUse and
 * ChildItemInUse read or drain the pending, delayed, busy and completed request collections.
 */
using System;
using LandaRia;
using SPIComServiceSetLib;
using ZendaTec;
using System.Collections.Generic;
using MELRADEXBaseSource;
using ElvaVo;
using SyncSQLDBLib;

namespace SyncQMgrLib
{
    public partial class SyncQMgr : IDisposable
    {
        /// <summary>
        /// Returns returns next completed request and removes it from the queue
        /// </summary>
        /// <param name="AllowReturnOfRename">Returns the next item or null if the rename item is the next in the queue</param>
        public FileTaskRequest GetCompletedFileTskReq(bool AllowReturnOfRename = true)
        {
            // Request stays null unless a dequeued item is found under both of its index keys. The
            // finally block uses it to decide whether to release the item's file id.
            FileTaskRequest Request = null;
            try
            {
                // The early return null just below still runs the finally block and releases this
                // mutex. It does skip the event reset and RequeueDelayedRequests, though.
                LockJrnlQueues.WaitOne();
                string FKey = null;
                // The loop keeps dequeuing until it finds a request whose index keys are both
                // present. A missing file key drops that item and tries the next one. A missing
                // node key drops the item and ends the loop, so null is returned even if more
                // items are queued.
                while (m_CompletedRequestQueue.Count != 0 && Request == null)
                {
                    // this function is also used in testing that completed actions are correct, and in that case it needs to wait for an item to return
                    if (!AllowReturnOfRename && m_CompletedRequestQueue.Peek().FileAction == FileTaskRequest.ActionRequests.RenameFile)
                        return null;

                    // Each completed item decrements two reference counts: one keyed by NodeItemId
                    // alone and one keyed by NodeItemId plus the uppercased PrimaryFileName. For
                    // example, with two completed requests in node "A\" for files x and y, the
                    // "A\" count goes from 2 to 1, and key "A\X" goes from 1 to 0 and is removed.
                    Request = m_CompletedRequestQueue.Dequeue();
                    if (m_QueueIndexes.ContainsKey(Request.NodeItemId))
                    {
                        m_QueueIndexes[Request.NodeItemId] --;
                        if (m_QueueIndexes[Request.NodeItemId] == 0)
                        {
                            // Removing the key at zero is what makes FileInUse and similar lookups
                            // see the node or file as free again.
                            m_QueueIndexes.Remove(Request.NodeItemId);
                            if (cMELRADEX.cMELRADEXLog.LogIsActive)
                                cMELRADEX.cMELRADEXLog.InsertMsg("Removing QueueIndex for NodeItemId=" + Request.NodeItemId);
                        }
                    }
                    else
                    {
                        // The item has already been dequeued, so it is discarded here rather than
                        // returned.
                        cMELRADEX.cMELRADEXLog.InsertMsg("QueueIndex NodeItemId not found=" + Request.NodeItemId);
                        Request = null;
                        break;
                    }
                    // This is reached only with a non-null Request, because the else branch above
                    // breaks out of the loop. The key must be built exactly as in FileInUse, with
                    // the file name uppercased, or the lookups would miss.
                    FKey = Request.NodeItemId + Request.PrimaryFileName.ToUpperInvariant();
                    if (m_QueueIndexes.ContainsKey(FKey))
                    {
                        m_QueueIndexes[FKey] --;
                        if (m_QueueIndexes[FKey] == 0)
                        {
                            m_QueueIndexes.Remove(FKey);
                            if (cMELRADEX.cMELRADEXLog.LogIsActive)
                                cMELRADEX.cMELRADEXLog.InsertMsg("Removing QueueIndex for FileKey=" + FKey);
                        }
                    }
                    else
                    {
                        // The item is discarded and Request is nulled, so the while condition
                        // moves on to the next queued item.
                        cMELRADEX.cMELRADEXLog.InsertMsg("QueueIndex FileKey not found=" + FKey);
                        Request = null;
                    }
                }
                // The completed-queue signal is cleared only once the queue is fully drained. If
                // the loop stopped early with items still queued, the signal stays set.
                if (m_CompletedRequestQueue.Count == 0)
                    m_CompletedRequestQueued.Reset();

                // Ensure each time a completed task is read that we requeue any delayed items.  These 
                // may be re-added to the completed queue if the requeue succeeds which marks them as complete
                RequeueDelayedRequests();
            }
            catch (Exception e)
            {
                // Exceptions are logged and swallowed, not rethrown. The caller receives whatever
                // Request held at that point, which may be a dequeued item if a later step such as
                // RequeueDelayedRequests failed.
                cMELRADEX.MELRADEX_AssertErrAttach(e);
            }
            finally
            {
                // The file id is released only for a request that is actually being returned to
                // the caller.
                if (Request != null)
                    if (Request.FileActionsRow != null)
                        RemoveFileId(((FileAction)Request.FileActionsRow).FileId);
                // The mutex is released last, so RemoveFileId runs while the queues are still
                // locked.
                LockJrnlQueues.ReleaseMutex();
            }
            return Request;
        }

        /// <summary>
        /// Clears the event filter
        /// </summary>
        public void ClearEventFilter()
        {
            // TraceLevel starts at 0 so the Exit call in finally still has a value if the Enter
            // trace throws.
            int TraceLevel = 0;

            try
            {
                TraceLevel = cMELRADEX.MELRADEXEnter("SyncQMgr.ClearEventFilter", MELRADEXBase.EnterExitTraceLevels.FlowDetail);
                // Dropping every root also drops each root's expiry queue, because those queues
                // live inside the root objects.
                lock(m_SelfGenChangeEventsLock)
                    m_SelfGenEventRoots.Clear();
            }
            catch (Exception e)
            {
                cMELRADEX.MELRADEX_AssertErrAttach(e);
                throw;
            }
            finally
            {
                cMELRADEX.MELRADEXExit(TraceLevel);
            }
        }

        /// <summary>
        /// Search for a subpath filter
        /// </summary>
        /// <param name="RelIdx"></param>
        /// <param name="RootIndex"></param>
        /// <param name="Subpath"></param>
        /// <param name="EventTime">Must be DateTimeType.Utc</param>
        /// <param name="USN_ReasonCode"></param>
        public bool SearchEventFilter(int RelIdx, int RootIndex, string Subpath, DateTime EventTime, MELRADEXEnums.USN_ReasonCodes USN_ReasonCode)
        {
            // A true result means the event falls on a path covered by a live self-generated
            // filter. False is returned when the root has no filters or no qualifying filter is
            // found.
            bool Result = false;
            int TraceLevel = 0;

            try
            {
                TraceLevel = cMELRADEX.MELRADEXEnter("SyncQMgr.SearchEventFilter", MELRADEXBase.EnterExitTraceLevels.FlowDetail);
                // RelIdx fills the high 32 bits and RootIndex the low 32 bits. For example, RelIdx
                // 3 and RootIndex 5 give 0x0000000300000005. SetEventFilter and
                // DiscardObsoleteEventFilters build the same key.
                long RootKey = ((((long)RelIdx) << 32) | RootIndex);
                SelfGenEventRoot SelfGenEventRoot = null;
                lock (m_SelfGenChangeEventsLock)
                {
                    if (m_SelfGenEventRoots.TryGetValue(RootKey, out SelfGenEventRoot))
                    {
                        // Trailing backslash removal and uppercasing match the form SetEventFilter
                        // uses to store its keys. Without them, exact matches would fail on case
                        // or a trailing separator.
                        string Path = cMELRADEX.MELRADEX_NoBackslashAtEnd(Subpath, "").ToUpperInvariant();
                        SelfGenEventRoot.SelfGenEvent GenEventFilter = null;
                        if (SelfGenEventRoot.SelfGenChangeEvents.TryGetValue(Path, out GenEventFilter))
                        {
                            // Expired filters are pruned lazily whenever an event later than their
                            // ExpireTime arrives. A filter stored with DBDateSafeMax is
                            // effectively never outdated by this test.
                            if (EventTime > GenEventFilter.ExpireTime)
                            {
                                if (cMELRADEX.cMELRADEXLog.LogIsActive)
                                    cMELRADEX.cMELRADEXLog.InsertMsg($"Removing obsolete filter for RelIdx={RelIdx}, RootIndex={RootIndex}, SubPath={Path}, ExpireTime={GenEventFilter.ExpireTime.ToLocalTime():yyyy-MM-dd HH:mm:ss}, NewEventTime={EventTime.ToLocalTime():yyyy-MM-dd HH:mm:ss}, ");
                                SelfGenEventRoot.SelfGenChangeEvents.Remove(Path);
                            }
                            else
                            {
                                // An unexpired exact-path match counts regardless of the filter's
                                // flags or the event's reason code.
                                Result = true;
                                return Result;
                            }
                        }
                        // Each pass replaces Path with the result of MELRADEX_GetDirFromPath and
                        // tests that shorter path. The loop exits with false when the path runs
                        // out, or breaks to true on a qualifying ancestor.
                        while (true)
                        {
                            // Searching from the longest path and then back to the root of the sync
                            Path = cMELRADEX.MELRADEX_GetDirFromPath(Path, false);
                            // A null path or one shorter than two characters ends the walk with
                            // Result still false.
                            if ((Path ?? "").Length < 2)
                                return Result;

                            if (SelfGenEventRoot.SelfGenChangeEvents.TryGetValue(Path, out GenEventFilter))
                            {
                                if (EventTime > GenEventFilter.ExpireTime)
                                {
                                    if (cMELRADEX.cMELRADEXLog.LogIsActive)
                                        cMELRADEX.cMELRADEXLog.InsertMsg($"Removing obsolete filter for RelIdx={RelIdx}, RootIndex={RootIndex}, SubPath={Path}, ExpireTime={GenEventFilter.ExpireTime.ToLocalTime():yyyy-MM-dd HH:mm:ss}, NewEventTime={EventTime.ToLocalTime():yyyy-MM-dd HH:mm:ss}, ");
                                    SelfGenEventRoot.SelfGenChangeEvents.Remove(Path);
                                    // The continue re-enters the loop, which derives the next
                                    // ancestor from the current Path, so the walk still moves
                                    // upward after pruning.
                                    continue;
                                }

                                // FolderSecurity requires three things: the reason contains
                                // SecurityChange, it contains nothing beyond SecurityChange and
                                // Close, and the filter was marked IsFolderSecurityChange. For
                                // example, SecurityChange|Close qualifies, but
                                // SecurityChange|DataOverwrite does not.
                                bool FolderSecurity = ((USN_ReasonCode & MELRADEXEnums.USN_ReasonCodes.SecurityChange) != 0 && 
                                    (USN_ReasonCode & ~(MELRADEXEnums.USN_ReasonCodes.SecurityChange | MELRADEXEnums.USN_ReasonCodes.Close)) == 0 && GenEventFilter.IsFolderSecurityChange);

                                // An ancestor filter covers the event only when it is a
                                // folder-trunc filter or a matching security-only change. Plain
                                // ancestor filters, such as the parent-folder entries
                                // SetEventFilter adds with both flags false, are passed over and
                                // the walk continues upward.
                                if (GenEventFilter.IsFolderTrunc || FolderSecurity)
                                    break;
                            }
                        }
                        // Event path matches path that we could have created	
                        Result = true;
                    }
                }
            }
            catch (Exception e)
            {
                cMELRADEX.MELRADEX_AssertErrAttach(e);
                throw;
            }
        finally
            {
                cMELRADEX.MELRADEXExit(TraceLevel);
            }

            return Result;
        }

        /// <summary>
        /// Puts a changed path in the event filter collection
        /// this is filtered out based on time and the system being synched
        /// </summary>
        /// <param name="ftRequest"></param>
        private void SetEventFilter(FileTaskRequest ftRequest, bool ForCompletion)
        {
            // The call mode decides what gets filtered. With ForCompletion false, only Existing or
            // Problem destination paths are filtered, with a DBDateSafeMax expiry. With
            // ForCompletion true, Existing and Problem paths get a UtcNow expiry, None paths are
            // skipped, and any other result removes matching filters instead of adding them.
            int TraceLevel = 0;

            try
            {
                TraceLevel = cMELRADEX.MELRADEXEnter("SyncQMgr.SetEventFilter", MELRADEXBase.EnterExitTraceLevels.FlowDetail);
                // No filter for walk actions (only do file actions below)
                switch (ftRequest.FileAction)
                {
                    // These four folder actions return before any filter is added or removed.
                    case FileTaskRequest.ActionRequests.FolderizeFile:
                    case FileTaskRequest.ActionRequests.UnfolderizeFolder:
                    case FileTaskRequest.ActionRequests.UnsecureFolder:
                    case FileTaskRequest.ActionRequests.SecureFolder:
                        return;
                }
                lock (m_SelfGenChangeEventsLock)
                {
                    // Only destination paths flagged AddSelfGenFilter are considered. Source paths
                    // are never filtered here.
                    foreach (ActionPath CurActionPath in ftRequest.ActionPaths)
                    {
                        if (!CurActionPath.IsSourcePath)
                        {
                            if ((CurActionPath.Flags & ActionPath.ActionPathFlags.AddSelfGenFilter) != 0)
                            {
                                bool AddOnly = true;

                                switch (ForCompletion)
                                {
                                    case true:
                                        switch (CurActionPath.ActionResult)
                                        {
                                            case ActionPath.ActionResults.None:
                                                // The continue in these switches skips to the next
                                                // ActionPath, not out of the switch.
                                                continue;
                                            case ActionPath.ActionResults.Existing:
                                            case ActionPath.ActionResults.Problem:
                                                break;
                                            default:
                                                // AddOnly false makes UpdateFilterItem delete any
                                                // existing filter for each path below instead of
                                                // adding one.
                                                AddOnly = false;
                                                break;
                                        }
                                        break;
                                    case false:
                                        if (!(CurActionPath.ActionResult == ActionPath.ActionResults.Existing || CurActionPath.ActionResult == ActionPath.ActionResults.Problem))
                                            continue;
                                        break;
                                }

                                // The filter's ExpireTime comes from the call mode: UtcNow at
                                // completion, or DBDateSafeMax otherwise. DBDateSafeMax entries
                                // are kept out of the expiry queue, so DiscardObsoleteEventFilters
                                // never prunes them through it.
                                DateTime TimeNow = new DateTime();
                                if (ForCompletion)
                                    TimeNow = DateTime.UtcNow;
                                else
                                    // Could allow second request, but this will be picked up at completion
                                    TimeNow = MELRADEXBase.DBDateSafeMax;

                                // This uses the same high/low packing as SearchEventFilter, so
                                // both methods address the same root.
                                long RootKey = ((((long)ftRequest.IdxRel) << 32) | Convert.ToInt64(CurActionPath.RootIndex));
                                SelfGenEventRoot SelfGenEventRoot = null;
                                // A root is created on first use for this RelIdx and RootIndex
                                // pair.
                                if (!m_SelfGenEventRoots.TryGetValue(RootKey, out SelfGenEventRoot))
                                {
                                    SelfGenEventRoot = new SelfGenEventRoot();
                                    SelfGenEventRoot.RelIdx = ftRequest.IdxRel;
                                    SelfGenEventRoot.RootIdx = CurActionPath.RootIndex;
                                    m_SelfGenEventRoots.Add(RootKey, SelfGenEventRoot);
                                }

                                // uppercase from here on down to match individual filters correctly

                                // Filter actual path
                                string Path = (ftRequest.Subfolder + CurActionPath.FileName).ToUpperInvariant();
                                // The full path is filtered. Its IsFolderTrunc flag is set only
                                // for a folder MoveRenameFile flagged
                                // IsRootRenameBecauseFolderized whose current attributes include
                                // Directory. That flag is what lets SearchEventFilter treat this
                                // entry as covering events below it.
                                UpdateFilterItem(SelfGenEventRoot, Path, TimeNow, AddOnly,
                                    // May also occur from unsecuring
                                    (ftRequest.IsFolder && ftRequest.FileAction == FileTaskRequest.ActionRequests.MoveRenameFile &&
                                        (CurActionPath.Flags & ActionPath.ActionPathFlags.IsRootRenameBecauseFolderized) != 0 &&
                                        ((CurActionPath.SuperOpenParams.CurAttributes & System.IO.FileAttributes.Directory) != 0)),
                                    ftRequest.IsFolder && ftRequest.FileAction == FileTaskRequest.ActionRequests.SecureFolder && CurActionPath.SuperOpenParams.SecurityDescriptor != null);

                                // Filter first parent folder without triggering an IsFolderTrunc check at this level (last parameter = false) or triggering a securitity change event (second last parameter = false)
                                Path = cMELRADEX.MELRADEX_NoBackslashAtEnd(ftRequest.Subfolder, "").ToUpperInvariant();
                                // Because both flags are false, SearchEventFilter matches this
                                // parent entry only on an exact path and never as an ancestor of a
                                // deeper event.
                                UpdateFilterItem(SelfGenEventRoot, Path, TimeNow, AddOnly, false, false);

                                // If rename new name or parent folder new name
                                if ((CurActionPath.NewFileName ?? "").Length > 0)
                                {
                                    // Filter new path relative to root, but without restriciting to IsFolderTrunc events (last paraameter = false) or triggering a securitity change event (second last parameter = false)
                                    Path = cMELRADEX.MELRADEX_NoBackslashAtEnd(CurActionPath.NewFileName).ToUpperInvariant();
                                    // NewFileName is used as a path relative to the root, so the
                                    // new name and its parent are both filtered, again without
                                    // ancestor coverage.
                                    UpdateFilterItem(SelfGenEventRoot, Path, TimeNow, AddOnly, false, false);

                                    // Now add the parent of the new path as well
                                    Path = cMELRADEX.MELRADEX_GetDirFromPath(CurActionPath.NewFileName, false).ToUpperInvariant();
                                    // Filter first parent folder without triggering an IsFolderTrunc check at this level (last parameter = false) or triggering a securitity change event
                                    UpdateFilterItem(SelfGenEventRoot, Path, TimeNow, AddOnly, false, false);
                                }
                            }
                        }
                    }
                    // SelfGenChangeEventsCount is read while the filter lock is still held.
                    if (cMELRADEX.cMELRADEXLog.LogIsActive)
                        cMELRADEX.cMELRADEXLog.InsertMsg($"Total active filters={SelfGenChangeEventsCount:n0}");
                }

            }
            catch (Exception e)
            {
                cMELRADEX.MELRADEX_AssertErrAttach(e);
                throw;
            }
            finally
            {
                cMELRADEX.MELRADEXExit(TraceLevel);
            }
        }

        // m_SelfGenChangeEventsLock is already locked outside of this function call
        private void UpdateFilterItem(SelfGenEventRoot SelfGenEventRoot, string Subpath, DateTime EventTime, bool AllowAddFilter, bool IsFolderTrunc, bool IsFolderSecurityChange)
        {
            // The caller must hold m_SelfGenChangeEventsLock. With an existing filter,
            // AllowAddFilter true refreshes it and false removes it. With no filter, true adds one
            // and false does nothing.
            SelfGenEventRoot.SelfGenEvent GenEventFilter = null;
            // Update an existing entry if one is already there
            if (SelfGenEventRoot.SelfGenChangeEvents.TryGetValue(Subpath, out GenEventFilter))
            {
                // Update the filter, but only if needed
                if (AllowAddFilter)
                {
                    // When the expiry is unchanged, nothing happens: the flags are not merged and
                    // no duplicate queue entry is made.
                    if (GenEventFilter.ExpireTime != EventTime)
                    {
                        if (cMELRADEX.cMELRADEXLog.LogIsActive)
                            cMELRADEX.cMELRADEXLog.InsertMsg($"UpdateFilterItem Updating RelIdx={SelfGenEventRoot.RelIdx}, RootIdx={SelfGenEventRoot.RootIdx}, Subpath={Subpath}, EventTime.ToLocalTime={EventTime.ToLocalTime():yyyy-MM-dd HH:mm:ss}, IsFolderTrunc={IsFolderTrunc}, IsFolderSecurityChange={IsFolderSecurityChange}");

                        // Flags are only ever set here, never cleared, so once a path is marked
                        // IsFolderTrunc it stays marked for the life of the entry.
                        if (IsFolderTrunc)
                            SelfGenEventRoot.SelfGenChangeEvents[Subpath].IsFolderTrunc = true;

                        if (IsFolderSecurityChange)
                            SelfGenEventRoot.SelfGenChangeEvents[Subpath].IsFolderSecurityChange = true;

                        SelfGenEventRoot.SelfGenChangeEvents[Subpath].ExpireTime = EventTime;
                        // NextSelfChangeExpire is only lowered, here and at creation below. It
                        // therefore holds the earliest expiry ever recorded for the root, which
                        // DiscardObsoleteEventFilters uses as its cheap skip test.
                        if (EventTime < SelfGenEventRoot.NextSelfChangeExpire)
                            SelfGenEventRoot.NextSelfChangeExpire = EventTime;

                        // Do not track "permanent" filters in this list
                        if (EventTime < MELRADEXBase.DBDateSafeMax)
                            SelfGenEventRoot.NextSelfGenExpires.Enqueue(Subpath);
                    }
                }
                // Remove the filter that is already there
                else
                {
                    if (cMELRADEX.cMELRADEXLog.LogIsActive)
                        cMELRADEX.cMELRADEXLog.InsertMsg($"UpdateFilterItem removing RelIdx={SelfGenEventRoot.RelIdx}, RootIdx={SelfGenEventRoot.RootIdx}, Subpath={Subpath}");
                    // Any queue entries for this path are left in place.
                    // DiscardObsoleteEventFilters dequeues them later when the dictionary lookup
                    // misses.
                    SelfGenEventRoot.SelfGenChangeEvents.Remove(Subpath);
                }
            }
            // No filter with the required name currently exists, so create one if needed 
            else if (AllowAddFilter)
            {
                if (cMELRADEX.cMELRADEXLog.LogIsActive)
                    cMELRADEX.cMELRADEXLog.InsertMsg($"UpdateFilterItem Adding RelIdx={SelfGenEventRoot.RelIdx}, RootIdx={SelfGenEventRoot.RootIdx}, Subpath={Subpath}, EventTime.ToLocalTime={EventTime.ToLocalTime():yyyy-MM-dd HH:mm:ss}, IsFolderTrunc={IsFolderTrunc}, IsFolderSecurityChange={IsFolderSecurityChange}");
                SelfGenEventRoot.SelfGenEvent NewGenEventFilter = new SelfGenEventRoot.SelfGenEvent
                {
                    IsFolderTrunc = IsFolderTrunc,
                    IsFolderSecurityChange = IsFolderSecurityChange,
                    ExpireTime = EventTime
                };
                // Add cannot collide here because TryGetValue has just reported the key as absent.
                SelfGenEventRoot.SelfGenChangeEvents.Add(Subpath, NewGenEventFilter);
                if (EventTime < SelfGenEventRoot.NextSelfChangeExpire)
                    SelfGenEventRoot.NextSelfChangeExpire = EventTime;

                // Do not track "permanaent" filters in this list
                if (EventTime < MELRADEXBase.DBDateSafeMax)
                    SelfGenEventRoot.NextSelfGenExpires.Enqueue(Subpath);
            }
        }

        /// <summary>
        /// Removes the items from the event filter that are older than EventTime
        /// </summary>
        /// <param name="EventTime"></param>
        /// <param name="RelIdx"></param>
        /// <param name="RootIndex"></param>
        public void DiscardObsoleteEventFilters(DateTime EventTime, int RelIdx, int RootIndex, bool ForceScan = false)
        {
            int TraceLevel = 0;
            long RootKey = ((((long)RelIdx) << 32) | RootIndex);
            SelfGenEventRoot SelfGenEventRoot = null;

            // This first lock is only a quick exit check. It is released and taken again below, so
            // filters can change between the check and the scan.
            lock (m_SelfGenChangeEventsLock)
            {
                if (!m_SelfGenEventRoots.TryGetValue(RootKey, out SelfGenEventRoot))
                    return;
                // The scan is skipped unless EventTime has reached the root's earliest recorded
                // expiry or ForceScan is set. Because that value is never raised in this code,
                // once it is passed every later call proceeds to the scan.
                if (EventTime < SelfGenEventRoot.NextSelfChangeExpire && !ForceScan)
                {
                    if (cMELRADEX.cMELRADEXLog.LogIsActive)
                        cMELRADEX.cMELRADEXLog.InsertMsg($"Filters for RelIdx={SelfGenEventRoot.RelIdx}, RootIndex={SelfGenEventRoot.RootIdx}. SelfGenChangeEvents.Count={SelfGenEventRoot.SelfGenChangeEvents.Count:n0}, NextSelfChangeExpire.ToLocalTime={SelfGenEventRoot.NextSelfChangeExpire.ToLocalTime():yyyy-MM-dd HH:mm:ss}, NextSelfGenExpires.Count={SelfGenEventRoot.NextSelfGenExpires.Count:n0}");
                    return;
                }
            }

            int TotalRemoved = 0;
            try
            {
                TraceLevel = cMELRADEX.MELRADEXEnter("SyncQMgr.DiscardObsoleteEventFilters", MELRADEXBase.EnterExitTraceLevels.FlowDetail);
                if (cMELRADEX.cMELRADEXLog.LogIsActive)
                    cMELRADEX.cMELRADEXLog.InsertMsg($"ForceScan={ForceScan}, EventTime={EventTime.ToLocalTime():yyyy-MM-dd HH:mm:ss}, RelIdx={RelIdx}, RootIndex={RootIndex}, NextSelfGenExpires.Count={SelfGenEventRoot.NextSelfGenExpires.Count:n0}");
                // The lock covers only the scan. Trace entry, and the log line reading the queue
                // count, happen outside it.
                lock (m_SelfGenChangeEventsLock)
                {
                    // The queue is processed in insertion order. As called from SetEventFilter,
                    // finite expiries come from DateTime.UtcNow at insertion, so the order roughly
                    // follows expiry time. That is why the scan can stop at the first future
                    // entry.
                    while(SelfGenEventRoot.NextSelfGenExpires.Count > 0)
                    {
                        string Path = SelfGenEventRoot.NextSelfGenExpires.Peek();
                        SelfGenEventRoot.SelfGenEvent GenEventFilter = null;
                        if (SelfGenEventRoot.SelfGenChangeEvents.TryGetValue(Path, out GenEventFilter))
                        {
                            // Skip "permanent" filters that may have been stored in this list
                            if (GenEventFilter.ExpireTime >= MELRADEXBase.DBDateSafeMax)
                            {
                                SelfGenEventRoot.NextSelfGenExpires.Dequeue();
                                continue;
                            }

                            // Remove the event from the dictionary
                            if (GenEventFilter.ExpireTime > EventTime)
                            {
                                if (cMELRADEX.cMELRADEXLog.LogIsActive)
                                    cMELRADEX.cMELRADEXLog.InsertMsg($"Future expire time found for RelIdx={RelIdx}, RootIndex={RootIndex}, SubPath={Path}, ExpireTime.ToLocalTime={GenEventFilter.ExpireTime.ToLocalTime():yyyy-MM-dd HH:mm:ss}");
                                // Returning here still runs the finally block, which logs the
                                // totals and exits the trace.
                                return;
                            }
                            else
                            {
                                if (cMELRADEX.cMELRADEXLog.LogIsActive)
                                    cMELRADEX.cMELRADEXLog.InsertMsg($"Removing expired filter for RelIdx={RelIdx}, RootIndex={RootIndex}, SubPath={Path}, ExpireTime.ToLocalTime={GenEventFilter.ExpireTime.ToLocalTime():yyyy-MM-dd HH:mm:ss}");
                                SelfGenEventRoot.SelfGenChangeEvents.Remove(Path);
                                SelfGenEventRoot.NextSelfGenExpires.Dequeue();
                                TotalRemoved++;
                            }
                        }
                        else
                            // Dump the queue item if it's not in the dictionary (this should not normally be possible)
                            SelfGenEventRoot.NextSelfGenExpires.Dequeue();
                    }
                }
            }
            catch (Exception e)
            {
                cMELRADEX.MELRADEX_AssertErrAttach(e);
                throw;
            }
            finally
            {
                // The lock is retaken just to read consistent counts for the summary log line.
                if (cMELRADEX.cMELRADEXLog.LogIsActive)
                    lock (m_SelfGenChangeEventsLock)
                        cMELRADEX.cMELRADEXLog.InsertMsg($"Removed {TotalRemoved:n0} filters for RelIdx={SelfGenEventRoot.RelIdx}, RootIndex={SelfGenEventRoot.RootIdx}. SelfGenChangeEvents.Count={SelfGenEventRoot.SelfGenChangeEvents.Count:n0}, NextSelfChangeExpire.ToLocalTime={SelfGenEventRoot.NextSelfChangeExpire.ToLocalTime():yyyy-MM-dd HH:mm:ss}, NextSelfGenExpires.Count={SelfGenEventRoot.NextSelfGenExpires.Count:n0}");
                cMELRADEX.MELRADEXExit(TraceLevel);
            }
        }

        /// <summary>
        /// Test requests queues to see if this node is in use
        /// </summary>
        /// <param name="NodeItemId">File Id to check for</param>
        public bool FileInUse(string NodeItemId, string FileName)
        {
            // The test consults only the per-file reference count in m_QueueIndexes, not the
            // request queues themselves. The key is NodeItemId plus the uppercased FileName, the
            // same key GetCompletedFileTskReq decrements.
            int TraceLevel = 0;
            bool Result = false;

            try
            {
                TraceLevel = cMELRADEX.MELRADEXEnter("SyncQMgr.FileInUse", MELRADEXBase.EnterExitTraceLevels.AllDetail);
                LockJrnlQueues.WaitOne();

                // A null FileName throws here. The exception is logged and rethrown, and the
                // finally block still releases the mutex.
                Result = m_QueueIndexes.ContainsKey(NodeItemId + FileName.ToUpperInvariant());
                if (Result && cMELRADEX.cMELRADEXLog.LogIsActive)
                    cMELRADEX.cMELRADEXLog.InsertMsg("FileInUse = True in QueueIndexes for " + NodeItemId + FileName.ToUpperInvariant());
            }
            catch (Exception e)
            {
                cMELRADEX.MELRADEX_AssertErrAttach(e);
                throw;
            }
            finally
            {
                cMELRADEX.MELRADEXExit(TraceLevel);
                LockJrnlQueues.ReleaseMutex();
            }

            return Result;
        }

        /// <summary>
        /// Reports whether any queued, busy or (optionally) delayed or completed request lies in
        /// the same node as Request or beneath it. This method takes no lock of its own while it
        /// enumerates the shared collections.
        /// </summary>
        private bool ChildItemInUse(FileTaskRequest Request, bool TestCompleted, bool TestDelayed)
        {
            bool Result = false;
            int TraceLevel = 0;

            try
            {
                TraceLevel = cMELRADEX.MELRADEXEnter("SyncQMgr.ChildItemInUse", MELRADEXBase.EnterExitTraceLevels.FlowDetail);
                string CompareId = null;
                // For a folder other than SureSyncTempFolder, CompareId names the folder itself
                // with a trailing backslash. For example, NodeItemId "DOCS\" and folder "Reports"
                // give "DOCS\REPORTS\", which matches any request whose NodeItemId starts with
                // that. Otherwise CompareId is the node alone, which matches that node and
                // everything below it.
                if (Request.IsFolder && Request.PrimaryFileName != SureSyncTempFolder)
                    CompareId = Request.NodeItemId + Request.PrimaryFileName.ToUpperInvariant() + "\\";
                else
                    // Allow same action if forward action tries to do exact same item
                    CompareId = Request.NodeItemId;
                // Test requests queue
                foreach (FileTaskRequest EvalRequest in m_RequestQueue.Values)
                {
                    // The test compares NodeItemId prefixes only. File names are ignored, so any
                    // request in a matching node counts.
                    if (EvalRequest.NodeItemId.StartsWith(CompareId))
                    {
                        // Allow same action if forward action tries to do exact same item
                        if (EvalRequest.IsFolder && EvalRequest.PrimaryFileName == SureSyncTempFolder && EvalRequest.NodeItemId == CompareId)
                            continue;

                        if (cMELRADEX.cMELRADEXLog.LogIsActive)
                            cMELRADEX.cMELRADEXLog.InsertMsg($"Child request in queue: {EvalRequest.FileAction.ToString()}, RequestId={EvalRequest.RequestId.ToString()}, Path={EvalRequest.NodeItemId + EvalRequest.PrimaryFileName}\r\n" +
                                                   $"New request: {Request.FileAction.ToString()}, RequestId={Request.RequestId.ToString()}, Path={Request.NodeItemId + Request.PrimaryFileName}");
                        Result = true;
                        return Result;
                    }
                }
                // Test delayed requests queue
                if (TestDelayed)
                    foreach (FileTaskRequest EvalRequest in m_DelayedRequestQueue)
                    {
                        // Do not evaluate itself
                        if (EvalRequest == Request)
                            continue;

                        if (EvalRequest.NodeItemId.StartsWith(CompareId))
                        {
                            // Allow same action if forward action tries to do exact same item
                            if (EvalRequest.IsFolder && EvalRequest.PrimaryFileName == SureSyncTempFolder && EvalRequest.NodeItemId == CompareId)
                                continue;

                            if (cMELRADEX.cMELRADEXLog.LogIsActive)
                                cMELRADEX.cMELRADEXLog.InsertMsg($"DelayedRequestQueue item in use: {EvalRequest.FileAction.ToString()}, RequestId={EvalRequest.RequestId.ToString()}, Path={EvalRequest.NodeItemId + EvalRequest.PrimaryFileName}\r\n" +
                                                       $"New request: {Request.FileAction.ToString()}, RequestId={Request.RequestId.ToString()}, Path={Request.NodeItemId + Request.PrimaryFileName}");
                            Result = true;
                            return Result;
                        }
                    }

                // Child request may be busy
                foreach (FileTaskRequest EvalRequest in m_BusyRequests.Values)
                {
                    if (EvalRequest.NodeItemId.StartsWith(CompareId))
                    {
                        // Allow same action if forward action tries to do exact same item
                        if (EvalRequest.IsFolder && EvalRequest.PrimaryFileName == SureSyncTempFolder && EvalRequest.NodeItemId == CompareId)
                            continue;

                        if (cMELRADEX.cMELRADEXLog.LogIsActive)
                            cMELRADEX.cMELRADEXLog.InsertMsg(
                                $"BusyRequest item in use: {(EvalRequest.FileAction == FileTaskRequest.ActionRequests.MoveRenameFileDelayed ? EvalRequest.ForwardedFileAction.ToString() : EvalRequest.FileAction.ToString())}, RequestId={EvalRequest.RequestId.ToString()}, Path={EvalRequest.NodeItemId + EvalRequest.PrimaryFileName}\r\n" +
                                $"New request: {Request.FileAction.ToString()}, RequestId={Request.RequestId.ToString()}, Path={Request.NodeItemId + Request.PrimaryFileName}");
                        Result = true;

                        return Result;
                    }
                }
                // Child request may have completed but not been picked up by queue manager
                if (TestCompleted)
                    foreach (FileTaskRequest EvalRequest in m_CompletedRequestQueue)
                    {
                        if (EvalRequest.NodeItemId.StartsWith(CompareId))
                        {
                            // Allow same action if forward action tries to do exact same item
                            if (EvalRequest.IsFolder && EvalRequest.PrimaryFileName == SureSyncTempFolder && EvalRequest.NodeItemId == CompareId)
                                continue;

                            if (cMELRADEX.cMELRADEXLog.LogIsActive)
                                cMELRADEX.cMELRADEXLog.InsertMsg($"CompletedRequestQueue item in use: {EvalRequest.FileAction.ToString()}, RequestId={EvalRequest.RequestId.ToString()}, Path={EvalRequest.NodeItemId + EvalRequest.PrimaryFileName}\r\n" +
                                                       $"New request: {Request.FileAction.ToString()}, RequestId={Request.RequestId.ToString()}, Path={Request.NodeItemId + Request.PrimaryFileName}");
                            Result = true;
                            return Result;
                        }
                    }
            }
            catch (Exception e)
            {
                cMELRADEX.MELRADEX_AssertErrAttach(e);
                throw;
            }
            finally
            {
                cMELRADEX.MELRADEXExit(TraceLevel);
            }

            return Result;
        }

        /// <summary>
        /// Test requests queues to see if this file, or a parent item, has changed,
        /// as other actions involving this file cannot be performed during this time
        /// (also tests completed request queue)
        /// </summary>
        /// <param name="NodeItemId">NodeItemIde to check for</param>
        /// <param name="CheckSubNodes">If True, checks NodeItemIds that begin with NodeItemId</param>
        public bool NodeInUse(string NodeItemId, bool CheckSubNodes)
        {
            // The four collections are checked under LockJrnlQueues in this order: pending,
            // delayed, busy, completed. The first match returns true after recording NodeItemId in
            // that request's NodeInUseConflicts. With CheckSubNodes, "A\" also matches "A\B\";
            // without it, only "A\" matches.
            int TraceLevel = 0;
            bool Result = false;

            try
            {
                TraceLevel = cMELRADEX.MELRADEXEnter("SyncQMgr.NodeInUse", MELRADEXBase.EnterExitTraceLevels.FlowDetail);
                LockJrnlQueues.WaitOne();

                // Test requests queue
                foreach (FileTaskRequest CurRequest in m_RequestQueue.Values)
                {
                    // Result is overwritten on every pass, so it stays false if no request in any
                    // collection matches.
                    Result = (CheckSubNodes) ? CurRequest.NodeItemId.StartsWith(NodeItemId) : CurRequest.NodeItemId == NodeItemId;
                    if (Result)
                    {
                        // The conflict list is created on first use, and a given NodeItemId is
                        // recorded at most once per request.
                        if (CurRequest.NodeInUseConflicts == null)
                            CurRequest.NodeInUseConflicts = new List<string>();
                        if (!CurRequest.NodeInUseConflicts.Contains(NodeItemId))
                            CurRequest.NodeInUseConflicts.Add(NodeItemId);

                        if (cMELRADEX.cMELRADEXLog.LogIsActive)
                            cMELRADEX.cMELRADEXLog.InsertMsg("RequestQueue item in use: " + CurRequest.NodeItemId + CurRequest.PrimaryFileName + "\r\nFor NodeItemId=" + NodeItemId);
                        Result = true;
                        return Result;
                    }
                }
                // Test delayed requests queue
                foreach (FileTaskRequest CurRequest in m_DelayedRequestQueue)
                {
                    Result = (CheckSubNodes) ? CurRequest.NodeItemId.StartsWith(NodeItemId) : CurRequest.NodeItemId == NodeItemId;
                    if (Result)
                    {
                        if (CurRequest.NodeInUseConflicts == null)
                            CurRequest.NodeInUseConflicts = new List<string>();
                        if (!CurRequest.NodeInUseConflicts.Contains(NodeItemId))
                            CurRequest.NodeInUseConflicts.Add(NodeItemId);

                        if (cMELRADEX.cMELRADEXLog.LogIsActive)
                            cMELRADEX.cMELRADEXLog.InsertMsg("DelayedRequestQueue item in use: " + CurRequest.NodeItemId + CurRequest.PrimaryFileName + "\r\nFor NodeItemId=" + NodeItemId);
                        Result = true;
                        return Result;
                    }
                }
                // Test busy requests queue
                foreach (FileTaskRequest CurRequest in m_BusyRequests.Values)
                {
                    Result = (CheckSubNodes) ? CurRequest.NodeItemId.StartsWith(NodeItemId) : CurRequest.NodeItemId == NodeItemId;
                    if (Result)
                    {
                        if (CurRequest.NodeInUseConflicts == null)
                            CurRequest.NodeInUseConflicts = new List<string>();
                        if (!CurRequest.NodeInUseConflicts.Contains(NodeItemId))
                            CurRequest.NodeInUseConflicts.Add(NodeItemId);

                        if (cMELRADEX.cMELRADEXLog.LogIsActive)
                            cMELRADEX.cMELRADEXLog.InsertMsg("BusyRequest item in use: " + CurRequest.NodeItemId + CurRequest.PrimaryFileName + "\r\nFor NodeItemId=" + NodeItemId);
                        Result = true;
                        return Result;
                    }
                }
                // Test completed requests queue
                foreach (FileTaskRequest CurRequest in m_CompletedRequestQueue)
                {
                    Result = (CheckSubNodes) ? CurRequest.NodeItemId.StartsWith(NodeItemId) : CurRequest.NodeItemId == NodeItemId;
                    if (Result)
                    {
                        if (CurRequest.NodeInUseConflicts == null)
                            CurRequest.NodeInUseConflicts = new List<string>();
                        if (!CurRequest.NodeInUseConflicts.Contains(NodeItemId))
                            CurRequest.NodeInUseConflicts.Add(NodeItemId);

                        if (cMELRADEX.cMELRADEXLog.LogIsActive)
                            cMELRADEX.cMELRADEXLog.InsertMsg("CompletedRequestQueue item in use: " + CurRequest.NodeItemId + CurRequest.PrimaryFileName + "\r\nFor NodeItemId=" + NodeItemId);
                        Result = true;
                        return Result;
                    }
                }
            }
            catch (Exception e)
            {
                cMELRADEX.MELRADEX_AssertErrAttach(e);
                throw;
            }
            finally
            {
                cMELRADEX.MELRADEXExit(TraceLevel);
                // The mutex is released on every path, including the early returns and rethrown
                // exceptions.
                LockJrnlQueues.ReleaseMutex();
            }

            return Result;
        }
    }
}
