/*
 * Keeps the journal work queue for file change events: QueueJrnlWork files each incoming request
 * into m_JrnlWorkQueue, a sorted list whose first entry GetJrnlWork hands out once due. Each
 * request is also indexed in m_JrnlWorkQueueIndexes by a folder+name key and, for renames, by a
 * volume+FRN key, so later events for the same file merge into the queued item instead of adding a
 * second one. GetJrnlWork drops those keys as it dequeues, ReQueueJrnlWork and
 * ReQueueCompeletedJrnl put items back with a new time, and ReleaseJrnlWorkItem closes an item's
 * file lock or hands it to a queued folder item. Every public method takes the LockJrnlQueues
 * mutex right after entering the trace and releases it in finally. m_PendingLockCloses counts
 * items holding FileLockHeld: it is raised when such an item is queued or the flag is merged into
 * a queued item, and lowered when ReleaseJrnlWorkItem releases the lock itself.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using ZendaTec;
using static ZendaTec.FileTaskRequest;
using static LandaRia.MELRADEXBase;
using static LandaRia.MELRADEXBaseSource;
using static ElvaVo.MELRADEXEnums;
using LandaRia;

namespace SyncQMgrLib
{
    public partial class SyncQMgr : IDisposable
    {
        /// <summary>
        /// Queues or merges one journal event and returns true only when Request is added as a new
        /// queue item; merges into an existing item, dropped duplicates and a null ActionPaths all
        /// return false. RenameMatched comes back true when the event completes a rename of an item
        /// already queued under the same FRN key; Request is then scheduled one second after that
        /// item. ClearFRN lets the trigger path's FRN be cleared as well.
        /// </summary>
        public bool QueueJrnlWork(FileTaskRequest Request, ref bool RenameMatched, bool ClearFRN)
        {
            bool ReturnCode = false;

            int PMId = 0;
            // The queued item the request merges into, set by the FRN lookup or the folder lookup;
            // the catch block logs it if something fails.
            FileTaskRequest matchedJrnlItem = null;

            try
            {
                PMId = cMELRADEX.MELRADEXEnter("SyncQMgr.QueueJrnlWork", EnterExitTraceLevels.Low);
                // From here on the mutex guards both queue collections, the counters and the
                // latest-time field; the finally block releases it on every exit, including the
                // early returns.
                LockJrnlQueues.WaitOne();
                // Reset up front so every early return and merge path reports false unless the
                // full-rename branch sets it.
                RenameMatched = false;
                if (Request == null)
                {
                    throw new ApplicationException("FileTaskRequest is nothing.");
                }
                // A request without paths cannot be keyed or merged, so it is logged and left out
                // of the queue.
                if (Request.ActionPaths == null)
                {
                    cMELRADEX.cMELRADEXLog.InsertMsg("FileTaskRequest ActionPaths is nothing. ", true, true);
                    return ReturnCode;
                }

                // A request that is already due keeps the priority it arrived with.
                if (Request.WhenToProcess > DateTime.UtcNow)
                {
                    Request.QueuePriority = 100;   //Any items queued to the future should be queued low
                }

                //Default to not clearing an existing FRN
                foreach (ActionPath ap in Request.ActionPaths)
                {
                    // Only the trigger path may keep its FRN. Every other path gets an empty FRN
                    // and so can never produce an FRN index key. With ClearFRN false, the trigger
                    // path keeps the FRN it arrived with, and later steps use it as a rename key.
                    if (ap.IdxPath != Request.TriggerPathIdx)
                    {
                        ap.FRN = new FRN();   //Not the trigger path always clear
                    }
                    else if (ClearFRN == true)
                    {
                        ap.FRN = new FRN();   //Clear on Trigger path as incoming event indicates this
                    }
                }

                // Stays null unless a rename keeps its FRN key. If it is still non-null at the
                // end, it is added as a second index entry pointing at the queued or merged item.
                StringBuilder PathFRNKey = null;
                // Marks the request as queued; GetJrnlWork changes this to SyncOnceJrnlStarted
                // when it hands the item out.
                Request.FileAction = ActionRequests.MonJrnlQueued;

                // Only first attempts move _LatestJrnlEventQueueTime, only forward, and only
                // within the next hour. For example, with the latest at 12:00:00, a first-try
                // request due at 12:00:05 moves it to 12:00:05, while a retry or a request due
                // more than an hour ahead leaves it alone.
                if ((Request.OpenRetriesAttempted == 0)
                    && (Request.FileRetriesAttempted <= 1))
                {
                    if (Request.WhenToProcess > LatestJrnlEventQueueTime)
                    {
                        if (Request.WhenToProcess < DateTime.UtcNow.AddHours(1))
                        {
                            _LatestJrnlEventQueueTime = Request.WhenToProcess;
                        }
                    }
                }
                // Case-insensitive folder+name key: NodeItemId "A" with PrimaryFileName "b.txt"
                // gives "AB.TXT". ReQueueCompeletedJrnl and ReleaseIndexesForJournalItem build the
                // same string, so a change here alone would leave keys that are never matched or
                // removed.
                string FolderKey = Request.NodeItemId + Request.PrimaryFileName.ToUpperInvariant();

                // FRN handling needs a trigger path; with a negative TriggerPathIdx the request
                // can only match by folder key.
                if (Request.TriggerPathIdx >= 0)
                {
                    // An all-zero FRN means no file reference is known, so no FRN key is built and
                    // only the folder key applies.
                    if (Request.ActionPaths[Request.TriggerPathIdx].FRN.FRN1 != 0
                            || Request.ActionPaths[Request.TriggerPathIdx].FRN.FRN2 != 0)
                    {
                        //Check for match to any rename, attempt to merge if possible
                        if ((Request.MonReason & (USN_ReasonCodes.RENAME_OLD_NAME | USN_ReasonCodes.RENAME_NEW_NAME)) != 0)
                        {
                            // The FRN key has the form IdxRel~VolumeKey~FRN; IdxRel 3, VolumeKey
                            // "V" and FRN text "F" give "3~V~F". The merge step below and
                            // ReleaseIndexesForJournalItem build it the same way.
                            PathFRNKey = new StringBuilder(256);
                            PathFRNKey.Append(Request.IdxRel.ToString());
                            PathFRNKey.Append('~');
                            PathFRNKey.Append(Request.ActionPaths[Request.TriggerPathIdx].VolumeKey);
                            PathFRNKey.Append('~');
                            PathFRNKey.Append(Request.ActionPaths[Request.TriggerPathIdx].FRN.ToString());

                            // m_JrnlWorkQueueIndexes holds folder keys and FRN keys side by side,
                            // each pointing at its queued item, so a hit here is an item indexed
                            // by this rename's FRN.
                            m_JrnlWorkQueueIndexes.TryGetValue(PathFRNKey.ToString(), out matchedJrnlItem);
                            //Do no merge with items for different types - Add future types in as indicated
                            if (matchedJrnlItem != null
                                && (Request.TriggerPathIdx == matchedJrnlItem.TriggerPathIdx))
                            {
                                cMELRADEX.cMELRADEXLog.InsertMsg("Matched on FRN Key=" + PathFRNKey.ToString(), true, true);
                                // A request without RENAME_NEW_NAME carries only the old-name half
                                // of a rename and is not merged into the matched rename. Its FRN
                                // is dropped and its MonReason becomes BASIC_INFO_CHANGE. It then
                                // falls through to the plain folder-key match or is queued on its
                                // own.
                                if ((Request.MonReason & USN_ReasonCodes.RENAME_NEW_NAME) == 0)
                                {
                                    Request.ActionPaths[Request.TriggerPathIdx].FRN = new FRN();
                                    Request.MonReason = USN_ReasonCodes.BASIC_INFO_CHANGE;     // force code to not take FRN path
                                    PathFRNKey = null;
                                    matchedJrnlItem = null;
                                    if (cMELRADEX.cMELRADEXLog.LogIsActive)
                                    {
                                        cMELRADEX.cMELRADEXLog.InsertMsg("Preventing the merge of a new Rename Old into an existing rename. ", true, true);
                                    }
                                }
                                else if ((matchedJrnlItem.MonReason & USN_ReasonCodes.RENAME_NEW_NAME) != 0
                                            && matchedJrnlItem.TriggerPathIdx >= 0
                                            && Request.Subfolder + Request.PrimaryFileName != matchedJrnlItem.ActionPaths[matchedJrnlItem.TriggerPathIdx].NewFileName)
                                {
                                    //Do not merge or allow FRN into another rename trigger.  Can happen in testing.
                                    Request.ActionPaths[Request.TriggerPathIdx].FRN = new FRN();
                                    // This branch runs when the queued item already holds
                                    // RENAME_NEW_NAME and its trigger NewFileName differs from the
                                    // request's Subfolder+PrimaryFileName, compared
                                    // case-sensitively. The request is then stripped of its FRN
                                    // and reason exactly as in the branch above.
                                    Request.MonReason = USN_ReasonCodes.BASIC_INFO_CHANGE;     // force code to not take FRN path
                                    PathFRNKey = null;
                                    matchedJrnlItem = null;
                                    if (cMELRADEX.cMELRADEXLog.LogIsActive)
                                    {
                                        cMELRADEX.cMELRADEXLog.InsertMsg("Preventing the merge of a new Rename New into an existing rename. ", true, true);
                                    }
                                }
                                else if (matchedJrnlItem.TriggerPathIdx >= 0)
                                {
                                    // The name compared against is the new name already merged
                                    // into the matched item. If no new name has been merged yet,
                                    // the item's own subfolder and file name are used.
                                    string MatchedNewName = matchedJrnlItem.ActionPaths[matchedJrnlItem.TriggerPathIdx].NewFileName;
                                    if (string.IsNullOrEmpty(MatchedNewName))
                                    {
                                        MatchedNewName = matchedJrnlItem.Subfolder + matchedJrnlItem.PrimaryFileName;
                                    }
                                    // A name that differs even when case is ignored is a full
                                    // rename: Request stays a separate item queued after the
                                    // match. A name that differs only in case is folded into the
                                    // match, and Request is not queued.
                                    if (!(Request.Subfolder + Request.PrimaryFileName).Equals(MatchedNewName, StringComparison.InvariantCultureIgnoreCase))
                                    {
                                        RenameMatched = true;
                                        if (cMELRADEX.cMELRADEXLog.LogIsActive)
                                        {
                                            cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Matched for full rename on JrnlItemNumber={0}. NewName={1}",
                                                                                        matchedJrnlItem.JrnlItemNumber, Request.Subfolder + Request.PrimaryFileName), true, true);
                                        }
                                    }
                                    else if (cMELRADEX.cMELRADEXLog.LogIsActive)
                                    {
                                        cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Matched for case change rename on JrnlItemNumber={0}. NewName={1}",
                                                                                    matchedJrnlItem.JrnlItemNumber, Request.Subfolder + Request.PrimaryFileName), true, true);
                                    }

                                    // The FRN key is removed and the matched item's trigger FRN
                                    // cleared, so a further rename event for the same file cannot
                                    // merge through this key again. The name is kept in
                                    // NewFileName on the paths instead.
                                    m_JrnlWorkQueueIndexes.Remove(PathFRNKey.ToString());    //Remove key with existing values
                                    matchedJrnlItem.ActionPaths[matchedJrnlItem.TriggerPathIdx].FRN = new FRN();
                                    matchedJrnlItem.MonReason |= Request.MonReason;
                                    // Loops over the request's path count but writes into the
                                    // matched item's paths, so both are expected to have the same
                                    // number of paths.
                                    for (int iPath = 0; iPath <= Request.ActionPaths.GetUpperBound(0); iPath++)
                                    {
                                        matchedJrnlItem.ActionPaths[iPath].NewFileName = Request.Subfolder + Request.PrimaryFileName;
                                    }
                                    // A held file lock is carried over only once: if the matched
                                    // item already has FileLockHeld, m_PendingLockCloses is not
                                    // raised a second time.
                                    if ((Request.Flags & RequestFlags.FileLockHeld) != 0
                                            && (matchedJrnlItem.Flags & RequestFlags.FileLockHeld) == 0)
                                    {
                                        matchedJrnlItem.Flags |= Request.Flags;
                                        m_PendingLockCloses++;
                                    }

                                    // A matched item still waiting (due now or later) is pulled to
                                    // three seconds from now at priority 100; for example, an item
                                    // due in ten seconds becomes due in three. An overdue item
                                    // keeps its time. Remove runs before the time and priority
                                    // change and Add runs after, so the item is re-filed in the
                                    // sorted queue under its new values.
                                    if (matchedJrnlItem.WhenToProcess >= DateTime.UtcNow)
                                    {
                                        m_JrnlWorkQueue.Remove(matchedJrnlItem.RequestKeyValue);
                                        matchedJrnlItem.WhenToProcess = DateTime.UtcNow.AddSeconds(3);
                                        matchedJrnlItem.QueuePriority = 100;
                                        if (matchedJrnlItem.WhenToProcess > _LatestJrnlEventQueueTime)
                                        {
                                            _LatestJrnlEventQueueTime = matchedJrnlItem.WhenToProcess;
                                        }
                                        m_JrnlWorkQueue.Add(matchedJrnlItem.RequestKeyValue, matchedJrnlItem);
                                    }
                                    if (cMELRADEX.cMELRADEXLog.LogIsActive)
                                    {
                                        cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Merged result: WhenToProcess.ToLocalTime={0:yyyy-MM-dd HH:mm:ss.fff}, MonReason={1}, Flags={2}",
                                                                                    matchedJrnlItem.WhenToProcess.ToLocalTime(), matchedJrnlItem.MonReason, matchedJrnlItem.Flags),
                                                                true, true);
                                    }
                                    // Case-only rename: Request has been fully absorbed into the
                                    // matched item and is not queued, so false is returned.
                                    if (RenameMatched == false)
                                    {
                                        return ReturnCode;
                                    }
                                    else
                                    {
                                        //New item has to be queued later than match to make sure it is processed in the right order
                                        Request.WhenToProcess = matchedJrnlItem.WhenToProcess.AddSeconds(1);
                                        // For example, a matched item pulled to now+3s puts
                                        // Request at now+4s, which also raises
                                        // _LatestJrnlEventQueueTime if that is later.
                                        if (Request.WhenToProcess > _LatestJrnlEventQueueTime)
                                        {
                                            _LatestJrnlEventQueueTime = Request.WhenToProcess;
                                        }
                                        if (Request.WhenToProcess > DateTime.UtcNow)
                                        {
                                            Request.QueuePriority = 100;   //Any items queued to the future should be queued low
                                        }
                                        //Unset any index on Rename - first Rename seen will be retained - then when it is reprocessed it needs to be reset
                                        Request.ActionPaths[Request.TriggerPathIdx].FRN = new FRN();
                                        // With the key and match cleared but RenameMatched true,
                                        // the folder-key lookup below is skipped. Request is then
                                        // queued as a new item unless its folder key is already
                                        // indexed, in which case it is dropped.
                                        PathFRNKey = null;
                                        matchedJrnlItem = null;
                                    }
                                }
                            }
                            else if ((Request.MonReason & USN_ReasonCodes.RENAME_OLD_NAME) == 0)
                            {
                                //Remove unused index on RENAME_NEW_NAME items
                                Request.ActionPaths[Request.TriggerPathIdx].FRN = new FRN();
                                // Reached when no rename item with the same trigger path was found
                                // and the request lacks RENAME_OLD_NAME. Only an old-name event
                                // keeps its FRN key for indexing, so the new-name half that
                                // follows can find it.
                                PathFRNKey = null;
                                matchedJrnlItem = null;
                            }
                        }
                        else
                        {
                            // Non-rename events never index by FRN, so the trigger FRN is dropped.
                            Request.ActionPaths[Request.TriggerPathIdx].FRN = new FRN();
                        }
                    }
                }

                //If no FRN match, then match on folder+files
                if (matchedJrnlItem == null && !RenameMatched)
                {
                    // The folder-key lookup runs only when the FRN step found nothing to merge
                    // into and did not split off a full rename.
                    if (m_JrnlWorkQueueIndexes.TryGetValue(FolderKey, out matchedJrnlItem))
                    {
                        // Matched on exact name - Remove any matching temporary FRN index
                        if (cMELRADEX.cMELRADEXLog.LogIsActive)
                        {
                            cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Matched on path for JrnlItemNumber={0}, QID={1}",
                                                                    matchedJrnlItem.JrnlItemNumber, matchedJrnlItem.QID.ToString()), true, true);
                        }
                        // A PathFRNKey that is still set means Request is an old-name rename that
                        // will take over the matched item's FRN index. Any other FRN key the
                        // matched item holds is removed and its FRN cleared, so only the new key
                        // remains.
                        if (PathFRNKey != null)
                        {
                            foreach (ActionPath ap in matchedJrnlItem.ActionPaths)
                            {
                                if (ap.FRN.FRN1 == 0
                                        && ap.FRN.FRN2 == 0)
                                {
                                    continue;
                                }
                                StringBuilder PathFRNKeyMatchedPath = new StringBuilder(256);
                                PathFRNKeyMatchedPath.Append(matchedJrnlItem.IdxRel.ToString());
                                PathFRNKeyMatchedPath.Append('~');
                                PathFRNKeyMatchedPath.Append(ap.VolumeKey);
                                PathFRNKeyMatchedPath.Append('~');
                                PathFRNKeyMatchedPath.Append(ap.FRN.ToString());
                                if (PathFRNKeyMatchedPath.ToString() != PathFRNKey.ToString())
                                {
                                    m_JrnlWorkQueueIndexes.Remove(PathFRNKeyMatchedPath.ToString());
                                    ap.FRN = new FRN();
                                }
                            }
                        }
                    }
                }

                // Merge path: Request's data is folded into the existing item, Request itself is
                // never queued, and the method returns false.
                if (matchedJrnlItem != null)
                {
                    if (cMELRADEX.cMELRADEXLog.LogIsActive)
                    {
                        cMELRADEX.cMELRADEXLog.InsertMsg(
                            string.Format("New jrnl WhenToProcess.ToLocalTime={0:yyyy-MM-dd HH:mm:ss.fff}, Flags={1}, MonReason={2}",
                                                Request.WhenToProcess.ToLocalTime(), Request.Flags, Request.MonReason) + Environment.NewLine
                            + string.Format("    Existing jrnl WhenToProcess.ToLocalTime={0:yyyy-MM-dd HH:mm:ss.fff}, Flags={1}, MonReason={2}",
                                                matchedJrnlItem.WhenToProcess.ToLocalTime(), matchedJrnlItem.Flags, matchedJrnlItem.MonReason), true, true);
                    }
                    // Also covers an FRN hit whose trigger path differs from the request's, which
                    // the FRN step leaves in matchedJrnlItem for old-name renames. The request's
                    // FRN and key are dropped so that no index points across different trigger
                    // paths.
                    if (Request.TriggerPathIdx >= 0 && Request.TriggerPathIdx != matchedJrnlItem.TriggerPathIdx)
                    {
                        //Remove and clear any mismatched index
                        Request.ActionPaths[Request.TriggerPathIdx].FRN = new FRN();
                        PathFRNKey = null;
                        //Attempt to send correct folder events when FRN is from an offsite DB.
                        if (Request.ActionPaths[Request.TriggerPathIdx].USN != 0 &&
                            matchedJrnlItem.TriggerPathIdx >= 0 && matchedJrnlItem.ActionPaths[matchedJrnlItem.TriggerPathIdx].USN != 0)
                        {
                            //Clear monitor last syncto update if the USN was 0 as this indicates is was not known due to being from an object sync
                            // and USN was not at issue
                            matchedJrnlItem.Flags |= RequestFlags.UpdateOnlyMonitorUSN;
                        }
                    }

                    // Non-CLOSE events take the matched item's time when that item is a retry for
                    // monitor updates, so the earlier-time check below cannot move it forward. A
                    // CLOSE event keeps its own time and can still pull the item forward.
                    if ((Request.MonReason & USN_ReasonCodes.CLOSE) == 0)
                    {
                        //Do not overwrite a restored time from a retry with this item since it is newest and oldest
                        if (matchedJrnlItem.RetryReason == EventCategory.PendingMonitorUpdates
                            || matchedJrnlItem.RetryReason == EventCategory.SendMonitorUpdates)
                        {
                            Request.WhenToProcess = matchedJrnlItem.WhenToProcess;
                            if (Request.WhenToProcess > DateTime.UtcNow)
                            {
                                Request.QueuePriority = 100;   //Any items queued to the future should be queued low
                            }
                        }
                    }

                    // Reasons accumulate by bitwise OR, so the merged item ends up with every
                    // reason seen for the file.
                    matchedJrnlItem.MonReason |= Request.MonReason;
                    // Once the matched item's ChangeEvent is ChangesMade it stays that way; any
                    // other value is replaced by the newest event's.
                    if (matchedJrnlItem.ChangeEvent != MonitorChangeEvents.ChangesMade)
                    {
                        matchedJrnlItem.ChangeEvent = Request.ChangeEvent;
                    }
                    // Do not remove, it is necessary on the USN based check syncs to all the indexes and needed for this latest rename fix.
                    // During initial checking syncs, only the first index is checked, in offsite or latest rename merge cases, one or the other could be checked.
                    for (int Index = 0; Index < Request.ActionPaths.Count(); Index++)
                    {
                        // Indexes the matched item's paths by the request's path count and skips
                        // null paths on either side. A USN is copied only where the matched item's
                        // USN is zero, so the first known USN per path is kept.
                        if (matchedJrnlItem.ActionPaths[Index] != null
                            && Request.ActionPaths[Index] != null)
                        {
                            if (matchedJrnlItem.ActionPaths[Index].USN == 0)
                            {
                                matchedJrnlItem.ActionPaths[Index].USN = Request.ActionPaths[Index].USN;
                            }
                        }
                    }
                    // Lock transfer works as in the rename merge: the flags are OR'd, and the
                    // pending count is raised only when the matched item did not yet hold
                    // FileLockHeld.
                    if ((Request.Flags & RequestFlags.FileLockHeld) != 0
                            && (matchedJrnlItem.Flags & RequestFlags.FileLockHeld) == 0)
                    {
                        matchedJrnlItem.Flags |= Request.Flags;
                        m_PendingLockCloses++;
                        // The item is moved to now only when neither side involves a create or a
                        // rename, and only if it is still waiting; an overdue item keeps its time.
                        if ((matchedJrnlItem.MonReason & USN_ReasonCodes.FILE_CREATE) == 0
                                && (matchedJrnlItem.MonReason & USN_ReasonCodes.RENAME_OLD_NAME) == 0
                                && (matchedJrnlItem.MonReason & USN_ReasonCodes.RENAME_NEW_NAME) == 0
                                && (Request.MonReason & USN_ReasonCodes.RENAME_OLD_NAME) == 0
                                && (Request.MonReason & USN_ReasonCodes.RENAME_NEW_NAME) == 0)
                        {
                            //If the FileLockHeld flag is set, then we need to attempt to get the file open the earliest opportunity
                            //Modified file Imports etc could be slow, this just attempts to close app.exe that is holding the file open.
                            if (matchedJrnlItem.WhenToProcess >= DateTime.UtcNow)
                            {
                                m_JrnlWorkQueue.Remove(matchedJrnlItem.RequestKeyValue);
                                matchedJrnlItem.WhenToProcess = DateTime.UtcNow;
                                m_JrnlWorkQueue.Add(matchedJrnlItem.RequestKeyValue, matchedJrnlItem);
                            }
                        }
                    }
                    else if (Request.WhenToProcess < matchedJrnlItem.WhenToProcess
                                && (matchedJrnlItem.MonReason & USN_ReasonCodes.RENAME_OLD_NAME) == 0
                                && (matchedJrnlItem.MonReason & USN_ReasonCodes.RENAME_NEW_NAME) == 0
                                && (Request.MonReason & USN_ReasonCodes.RENAME_OLD_NAME) == 0
                                && (Request.MonReason & USN_ReasonCodes.RENAME_NEW_NAME) == 0)
                    {
                        // Otherwise an earlier Request time moves the matched item forward, unless
                        // a rename is involved on either side. For example, an existing item due
                        // in 30s merged with a new event due in 5s becomes due in 5s. A later time
                        // never pushes an item back.
                        m_JrnlWorkQueue.Remove(matchedJrnlItem.RequestKeyValue);
                        matchedJrnlItem.WhenToProcess = Request.WhenToProcess;
                        if (matchedJrnlItem.WhenToProcess > DateTime.UtcNow)
                        {
                            matchedJrnlItem.QueuePriority = 100;   //Any items queued to the future should be queued low
                        }
                        m_JrnlWorkQueue.Add(matchedJrnlItem.RequestKeyValue, matchedJrnlItem);
                    }

                    // Moves the FRN index onto the merged item: its old FRN key at the request's
                    // trigger index is removed, it takes the request's FRN, and PathFRNKey is
                    // added pointing at it. Reached only for a rename carrying RENAME_OLD_NAME
                    // whose key survived the steps above.
                    if (PathFRNKey != null && Request.TriggerPathIdx >= 0)
                    {
                        if (matchedJrnlItem.TriggerPathIdx >= 0)
                        {
                            if (matchedJrnlItem.ActionPaths[Request.TriggerPathIdx].FRN.FRN1 != 0
                                    || matchedJrnlItem.ActionPaths[Request.TriggerPathIdx].FRN.FRN2 != 0)
                            {
                                StringBuilder OldKey = new StringBuilder(256);
                                OldKey.Append(matchedJrnlItem.IdxRel.ToString());
                                OldKey.Append('~');
                                OldKey.Append(matchedJrnlItem.ActionPaths[Request.TriggerPathIdx].VolumeKey);
                                OldKey.Append('~');
                                OldKey.Append(matchedJrnlItem.ActionPaths[Request.TriggerPathIdx].FRN.ToString());
                                m_JrnlWorkQueueIndexes.Remove(OldKey.ToString());
                            }
                        }
                        matchedJrnlItem.ActionPaths[Request.TriggerPathIdx].FRN = Request.ActionPaths[Request.TriggerPathIdx].FRN;
                        m_JrnlWorkQueueIndexes.Add(PathFRNKey.ToString(), matchedJrnlItem);
                        if (cMELRADEX.cMELRADEXLog.LogIsActive)
                        {
                            cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("JrnlWorkQueueIndexes entry added for JrnlItemNumber={0}, Key={1}",
                                                                    matchedJrnlItem.JrnlItemNumber, PathFRNKey.ToString()), true, true);
                        }
                    }
                    return ReturnCode;
                }
                else if (m_JrnlWorkQueueIndexes.ContainsKey(FolderKey))
                {
                    // Only reachable when RenameMatched skipped the folder lookup: an item already
                    // indexed under the same folder key exists, so the new event is dropped rather
                    // than queued a second time.
                    if (cMELRADEX.cMELRADEXLog.LogIsActive)
                    {
                        cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Ignoring new event because FolderKey={0} already exists. ", FolderKey), true, true);
                    }
                    return ReturnCode;
                }

                // m_JrnlItemNumber is raised under the mutex, giving each newly queued item the
                // next number.
                m_JrnlItemNumber++;
                Request.JrnlItemNumber = m_JrnlItemNumber;
                // Counted here because the item enters the queue holding a lock that
                // ReleaseJrnlWorkItem must later close or hand on.
                if ((Request.Flags & RequestFlags.FileLockHeld) != 0)
                {
                    m_PendingLockCloses++;
                }

                // The queue entry and its index entries are written together, so
                // ReleaseIndexesForJournalItem finds every key when GetJrnlWork takes the item
                // out.
                m_JrnlWorkQueue.Add(Request.RequestKeyValue, Request);

                // Indexed by folder key so later events for the same file merge into this item; a
                // surviving PathFRNKey adds a second entry for the rename's FRN.
                m_JrnlWorkQueueIndexes.Add(FolderKey, Request);
                if (cMELRADEX.cMELRADEXLog.LogIsActive)
                {
                    cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("JrnlWorkQueueIndexes entry added for JrnlItemNumber={0}, Key={1}",
                                                            Request.JrnlItemNumber, FolderKey), true, true);
                }
                if (PathFRNKey != null)
                {
                    m_JrnlWorkQueueIndexes.Add(PathFRNKey.ToString(), Request);
                    if (cMELRADEX.cMELRADEXLog.LogIsActive)
                    {
                        cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("JrnlWorkQueueIndexes entry added for JrnlItemNumber={0}, Key={1}",
                                                                Request.JrnlItemNumber, PathFRNKey.ToString()), true, true);
                    }
                }
                // Wakes a consumer waiting on m_JrnlWorkQueued; the merge paths above do not
                // signal.
                m_JrnlWorkQueued.Set();

                ReturnCode = true;

                if (cMELRADEX.cMELRADEXLog.LogIsActive)
                {
                    cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Queued JrnlItemNumber={0}, IdxRel={1}, QID={2}, WhenToProcess.ToLocalTime={3:yyyy-MM-dd HH:mm:ss.fff}" + "\r\n"
                                                            + "Path={4}",
                                                Request.JrnlItemNumber, Request.IdxRel, Request.QID.ToString(), Request.WhenToProcess.ToLocalTime(),
                                                Request.NodeItemId + Request.PrimaryFileName), true, true);
                }
            }
            catch (Exception exc)
            {
                // The error is attached to the trace, the request and any matched item are logged
                // for diagnosis, and the exception is rethrown; finally still releases the mutex.
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(exc, "", "");
                if (Request != null)
                {
                    if (cMELRADEX.cMELRADEXLog.LogIsActive)
                    {
                        cMELRADEX.cMELRADEXLog.InsertMsg("Request to Queue: " + Request.ToString(), true, true);
                    }
                }
                if (matchedJrnlItem != null)
                {
                    cMELRADEX.cMELRADEXLog.InsertMsg("ExistingQueueItem: " + matchedJrnlItem.ToString(), true, true);
                }
                throw;
            }
            finally
            {
                cMELRADEX.MELRADEXExit(PMId);
                LockJrnlQueues.ReleaseMutex();
            }
            return ReturnCode;
        }

        /// <summary>
        /// Reschedules an item in m_JrnlWorkQueue by removing it under the key it had before the
        /// change and adding it back under the new one. Only the queue is touched; the item's index
        /// entries are left as they are. If Request is not in the queue, Remove does nothing and
        /// Add still inserts it.
        /// </summary>
        public void ReQueueJrnlWork(FileTaskRequest Request, DateTime NewWhenToProcess)
        {
            int PMId = 0;
            try
            {
                PMId = cMELRADEX.MELRADEXEnter("SyncQMgr.ReQueueJrnlWork", EnterExitTraceLevels.Low);
                LockJrnlQueues.WaitOne();

                // The key is captured before WhenToProcess and QueuePriority change, so the entry
                // filed under the old values can be removed.
                RequestKey OldKey = Request.RequestKeyValue;
                m_JrnlWorkQueue.Remove(OldKey);
                Request.WhenToProcess = NewWhenToProcess;
                if (Request.WhenToProcess > DateTime.UtcNow)
                {
                    Request.QueuePriority = 100;   //Any items queued to the future should be queued low
                }
                m_JrnlWorkQueue.Add(Request.RequestKeyValue, Request);

                // Signalled even when the new time is in the future; GetJrnlWork then reports the
                // wait time and resets the event.
                m_JrnlWorkQueued.Set();

                if (cMELRADEX.cMELRADEXLog.LogIsActive)
                {
                    cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Re-Queued JrnlItemNumber={0}, IdxRel={1}, QID={2}, WhenToProcess.ToLocalTime={3:yyyy-MM-dd HH:mm:ss}" + "\r\n"
                                                            + "Path={4}",
                                                Request.JrnlItemNumber, Request.IdxRel, Request.QID.ToString(), Request.WhenToProcess.ToLocalTime(),
                                                Request.NodeItemId + Request.PrimaryFileName), true, true);
                }
            }
            catch (Exception exc)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(exc, "", "");
                throw;
            }
            finally
            {
                cMELRADEX.MELRADEXExit(PMId);
                LockJrnlQueues.ReleaseMutex();
            }
        }

        /// <summary>
        /// Moves the first item in m_CompletedJrnlWork with the given QID back into the journal
        /// queue at WhenToProcess and returns true, or returns false if no item has that QID. Only
        /// the folder key is re-indexed; no FRN key is added.
        /// </summary>
        public bool ReQueueCompeletedJrnl(Guid QID, DateTime WhenToProcess)
        {
            bool ReturnCode = false;
            int PMId = 0;
            ReturnCode = false;
            try
            {
                PMId = cMELRADEX.MELRADEXEnter("SyncQMgr.ReQueueCompeletedJrnl", EnterExitTraceLevels.Low);
                LockJrnlQueues.WaitOne();

                // Linear search by QID; only the first match is moved.
                foreach (FileTaskRequest Request in m_CompletedJrnlWork)
                {
                    if (Request.QID == QID)
                    {
                        // The collection is changed inside its own foreach, and the break right
                        // after means the enumerator is never advanced again.
                        m_CompletedJrnlWork.Remove(Request);
                        ReturnCode = true;

                        Request.WhenToProcess = WhenToProcess;
                        if (Request.WhenToProcess > DateTime.UtcNow)
                        {
                            Request.QueuePriority = 100;   //Any items queued to the future should be queued low
                        }
                        m_JrnlWorkQueue.Add(Request.RequestKeyValue, Request);

                        string FolderKey = Request.NodeItemId + Request.PrimaryFileName.ToUpperInvariant();

                        // If another queued item already owns this folder key, the re-queued item
                        // runs without a folder index, and new events for the file merge into that
                        // other item instead.
                        if (!m_JrnlWorkQueueIndexes.ContainsKey(FolderKey))
                        {
                            m_JrnlWorkQueueIndexes.Add(FolderKey, Request);
                        }

                        m_JrnlWorkQueued.Set();

                        if (cMELRADEX.cMELRADEXLog.LogIsActive)
                        {
                            cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Re-Queued JrnlItemNumber={0}, IdxRel={1}, QID={2}, WhenToProcess.ToLocalTime={3:yyyy-MM-dd HH:mm:ss}" + "\r\n"
                                                                    + "Path={4}",
                                                    Request.JrnlItemNumber, Request.IdxRel, Request.QID.ToString(), Request.WhenToProcess.ToLocalTime(),
                                                    Request.NodeItemId + Request.PrimaryFileName), true, true);
                        }
                        break;
                    }
                }
            }
            catch (Exception exc)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(exc, "", "");
                throw;
            }
            finally
            {
                cMELRADEX.MELRADEXExit(PMId);
                LockJrnlQueues.ReleaseMutex();
            }
            return ReturnCode;
        }

        /// <summary>
        /// Hands out the first entry of the sorted m_JrnlWorkQueue when it is due, or any first
        /// entry when AllEntries is true, removing it from the queue and the indexes. If the first
        /// entry is not yet due, it returns null and NextAvailTime gives that entry's time. With an
        /// empty queue, NextAvailTime stays DBDateZero. Only the first entry is examined, so its
        /// position by key decides what is taken next.
        /// </summary>
        public FileTaskRequest GetJrnlWork(ref DateTime NextAvailTime, bool AllEntries = false)
        {
            FileTaskRequest ReturnValue = null;
            int PMId = 0;
            ReturnValue = null;
            FileTaskRequest NextAvailRequest = null;

            try
            {
                PMId = cMELRADEX.MELRADEXEnter("SyncQMgr.GetJrnlWork", EnterExitTraceLevels.Low);
                LockJrnlQueues.WaitOne();

                // DBDateZero tells the caller no next time is known, unless a waiting head entry
                // replaces it below.
                NextAvailTime = DBDateZero;
                if (m_JrnlWorkQueue.Count > 0)
                {
                    // Values[0] is the entry with the lowest key, and Keys[0] below is that same
                    // entry's key.
                    ReturnValue = m_JrnlWorkQueue.Values[0];
                    if (AllEntries
                            || ReturnValue.WhenToProcess <= DateTime.UtcNow)
                    {
                        // A failed removal is raised as an error carrying the item's text, and
                        // nothing is handed out.
                        if (!m_JrnlWorkQueue.Remove(m_JrnlWorkQueue.Keys[0]))
                        {
                            throw new ApplicationException("Failed to remove journal item from queue. " + "\r\n" + ReturnValue.ToString());
                        }
                        // The start time and action mark the item as in progress for whatever
                        // processes it next.
                        ReturnValue.JrnlStartTime = DateTime.UtcNow;
                        ReturnValue.FileAction = ActionRequests.SyncOnceJrnlStarted;
                        // Once the indexes are dropped, events arriving while this item runs no
                        // longer merge into it and start a new queue item instead. The item's FRNs
                        // are cleared as well.
                        ReleaseIndexesForJournalItem(ReturnValue);
                        // The event stays set while items remain so the consumer loops again, and
                        // is reset once the queue is empty.
                        if (m_JrnlWorkQueue.Count > 0)
                        {
                            m_JrnlWorkQueued.Set();
                        }
                        else
                        {
                            m_JrnlWorkQueued.Reset();
                        }
                    }
                    else
                    {
                        // The head's time is reported when it is earlier than NextAvailTime or,
                        // with NextAvailTime still DBDateZero, earlier than DBDateSafeMax;
                        // otherwise NextAvailTime stays DBDateZero.
                        if (ReturnValue.WhenToProcess < NextAvailTime
                                || (NextAvailTime == DBDateZero && ReturnValue.WhenToProcess < DBDateSafeMax))
                        {
                            NextAvailTime = ReturnValue.WhenToProcess;
                            NextAvailRequest = ReturnValue;
                        }
                        // Reset so the consumer waits for the reported time or for a new item to
                        // set the event again.
                        m_JrnlWorkQueued.Reset();
                        ReturnValue = null;
                    }
                }
                else
                {
                    // With an empty queue, any index entries are leftovers that no dequeue will
                    // remove; they are logged key by key but kept.
                    if (m_JrnlWorkQueueIndexes.Count != 0 && m_JrnlWorkQueue.Count == 0)
                    {
                        cMELRADEX.cMELRADEXLog.InsertMsg("JrnlWorkQueueIndexes exist when no Journal entries exist. ", true, true);
                        foreach (KeyValuePair<string, FileTaskRequest> entry in m_JrnlWorkQueueIndexes)
                        {
                            cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Key={0}, JrnlItemNumber={1}", entry.Key, entry.Value.JrnlItemNumber), true, true);
                        }
                    }
                    m_JrnlWorkQueued.Reset();
                    ReturnValue = null;
                }
            }
            catch (Exception exc)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(exc, "", "");
                throw;
            }
            finally
            {
                if (cMELRADEX.cMELRADEXLog.LogIsActive)
                {
                    if (ReturnValue != null)
                    {
                        cMELRADEX.cMELRADEXLog.InsertMsg("Returning JrnlItemNumber=" + ReturnValue.JrnlItemNumber.ToString(), true, true);
                    }
                    else if (NextAvailRequest != null)
                    {
                        cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("NextAvailTime.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}, QID={1}, QueuePriority={2:n0}",
                                                                NextAvailTime.ToLocalTime(), NextAvailRequest.QID, NextAvailRequest.QueuePriority), true, true);
                    }
                    else
                    {
                        cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("NextAvailTime.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}", NextAvailTime.ToLocalTime()), true, true);
                    }
                }
                cMELRADEX.MELRADEXExit(PMId);
                LockJrnlQueues.ReleaseMutex();
            }
            return ReturnValue;
        }

        /// <summary>
        /// Removes every index entry for ftRequest: its folder key, plus one FRN key per path with
        /// a nonzero FRN, built the same way as in QueueJrnlWork. It takes no lock itself, so
        /// callers must hold LockJrnlQueues, as GetJrnlWork does.
        /// </summary>
        private void ReleaseIndexesForJournalItem(FileTaskRequest ftRequest)
        {
            // Must match the folder key built in QueueJrnlWork; otherwise the entry stays behind
            // and a later event for the file would merge into this already-dequeued item.
            string FolderKey = ftRequest.NodeItemId + ftRequest.PrimaryFileName.ToUpperInvariant();
            m_JrnlWorkQueueIndexes.Remove(FolderKey);
            foreach (ActionPath ap in ftRequest.ActionPaths)
            {
                if (ap.FRN.FRN1 == 0
                        && ap.FRN.FRN2 == 0)
                {
                    continue;
                }
                StringBuilder FRNKeyPath = new StringBuilder(256);
                FRNKeyPath.Append(ftRequest.IdxRel.ToString());
                FRNKeyPath.Append('~');
                FRNKeyPath.Append(ap.VolumeKey);
                FRNKeyPath.Append('~');
                FRNKeyPath.Append(ap.FRN.ToString());
                m_JrnlWorkQueueIndexes.Remove(FRNKeyPath.ToString());
                //Unset the FRN since using it at all is only allowed if the Journal is not removing items
                ap.FRN = new FRN();
            }
        }

        /// <summary>
        /// Finishes with an item taken from the queue. The two-argument overload is called first
        /// with true, and a false result from it is returned unchanged. An item whose ActionPaths
        /// is null counts as already disposed and returns true without any lock handling. For an
        /// item with FileLockHeld, a queued folder item for the same folder takes over the lock;
        /// otherwise the lock is released through ptrReleaseFileLock and m_PendingLockCloses drops
        /// by one.
        /// </summary>
        public bool ReleaseJrnlWorkItem(FileTaskRequest JrnlWorkItem)
        {
            int PMId = 0;
            try
            {
                PMId = cMELRADEX.MELRADEXEnter("SyncQMgr.ReleaseJrnlWorkItem", EnterExitTraceLevels.Low);
                LockJrnlQueues.WaitOne();

                if (JrnlWorkItem.ActionPaths != null)
                {
                    if (!ReleaseJrnlWorkItem(JrnlWorkItem, true))
                    {
                        return false;
                    }
                }
                else
                {
                    cMELRADEX.cMELRADEXLog.InsertMsg("JrnlWorkItem already disposed. " + "\r\n" + JrnlWorkItem.ToString(), true, true);
                    return true;
                }

                // Lock handling happens only for items that carried FileLockHeld into this call.
                if ((JrnlWorkItem.Flags & RequestFlags.FileLockHeld) != 0)
                {
                    //Move close flag to a folder item to close a delete lock since delete locks work via folder close.
                    FileTaskRequest FolderJrnlWorkItem = null;

                    if (FolderJrnlWorkItem == null)
                    {
                        if (JrnlWorkItem.IsFolder)
                        {
                            // The folder item is found by a NodeItemId equal to this folder's own
                            // key plus a backslash; NodeItemId "A" and name "b" give "AB\". Its
                            // PrimaryFileName must be "*", and only queued items already carrying
                            // FileLockHeld qualify.
                            string ItemId = JrnlWorkItem.NodeItemId + JrnlWorkItem.PrimaryFileName.ToUpperInvariant() + "\\";
                            FolderJrnlWorkItem = (from j in m_JrnlWorkQueue.Values
                                                    where (j.NodeItemId == ItemId)
                                                            && j.PrimaryFileName == "*"
                                                            && ((j.Flags & RequestFlags.FileLockHeld) != 0)
                                                    select j).FirstOrDefault();
                        }
                    }

                    // When the lock is handed on, the pending count is not lowered, because the
                    // lock still waits to be closed through the folder item.
                    if (FolderJrnlWorkItem != null)
                    {
                        FolderJrnlWorkItem.Flags |= RequestFlags.FileLockHeld;

                        if (cMELRADEX.cMELRADEXLog.LogIsActive)
                        {
                            cMELRADEX.cMELRADEXLog.InsertMsg(
                                string.Format("FileLockHeld flag moved from RequestId={0} to RequestId={1}",
                                                JrnlWorkItem.RequestId, FolderJrnlWorkItem.RequestId), true, true);
                        }
                    }
                    else
                    {
                        // No folder item can take the lock, so it is released here and the pending
                        // count is lowered to match the increment made when the item was queued or
                        // merged.
                        ptrReleaseFileLock(JrnlWorkItem);
                        m_PendingLockCloses--;
                    }
                }

            }
            catch (Exception exc)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(exc, "", "");
                throw;
            }
            finally
            {
                cMELRADEX.MELRADEXExit(PMId);
                LockJrnlQueues.ReleaseMutex();
            }
            return true;
        }
    }
}
