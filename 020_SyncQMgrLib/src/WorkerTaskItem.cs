/*
 * Keeps a pool of long-running worker tasks that send batches of file task requests through
 * SyncQMgr.cTaskQueueManager.AsyncSendRequests. StartTask takes an idle worker or creates one,
 * hands it the batch and signals its event. The worker sends the batch, then moves itself from the
 * active list to the front of the idle list with a two-minute expiry. Expired idle workers are
 * reaped on later StartTask calls, and TerminateAllTasks flags and wakes every worker and waits
 * for each. Both lists and m_NextIdleExpire change only under m_LockThreadPool.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using LandaRia;
using ZendaTec;
using static MELRADEXBaseSource;

namespace SyncQMgrLib {
    internal class WorkerTaskItem : IDisposable {

        private static string ModuleName = "WorkerThreadItem";

        // Static -- managed -- resources
        private static LinkedList<WorkerTaskItem> m_ActiveWorkerTasks = new LinkedList<WorkerTaskItem>();
        private static LinkedList<WorkerTaskItem> m_IdleTaskPool = new LinkedList<WorkerTaskItem>();
        private static object m_LockThreadPool = new object();
        /// <summary>
        /// Holds the earliest expiry among idle workers; DBDateSafeMax means no reap pass is due.
        /// </summary>
        private static DateTime m_NextIdleExpire = MELRADEXBase.DBDateSafeMax; //Time next idle worker thread expires, and none are suppoposed to be cleaned up


        // Instance -- managed -- resorces
        private ManualResetEvent m_WaitForWork = new ManualResetEvent(false);
        private List<FileTaskRequest> m_RequestsToSend;
        private DateTime m_IdleExpiration { get; set; }

        internal bool TerminateTask { get; set; }
        protected Task m_WorkerTask { get; set; }

        internal static void StartTask(List<FileTaskRequest> RequestsToSend) {

            WorkerTaskItem TaskToUse = null;

            lock (m_LockThreadPool) {
                if (m_IdleTaskPool.Count > 0) {
                    // The first idle node is taken, and since workers go idle with AddFirst, the
                    // most recently idled worker is reused while older ones are left to reach
                    // their expiry.
                    TaskToUse = m_IdleTaskPool.ElementAtOrDefault(0);
                    m_IdleTaskPool.RemoveFirst();

                    if (cMELRADEX.cMELRADEXLog.LogIsActive)
                        cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Idle Task re-used. TaskKey=T{0}, m_IdleTaskPool.Count={1:n0}", TaskToUse.m_WorkerTask.Id, m_IdleTaskPool.Count));
                }
                else {

                    TaskToUse = new WorkerTaskItem();
                    // A new task blocks in WaitOne until the Set at the end of this method, so
                    // m_RequestsToSend is already assigned when it wakes.
                    TaskToUse.m_WorkerTask = Task.Factory.StartNew((() => { TaskToUse.WorkerTask(); }), TaskCreationOptions.LongRunning);

                    if (cMELRADEX.cMELRADEXLog.LogIsActive)
                        cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("New worker task created. TaskKey=T{0}", TaskToUse.m_WorkerTask.Id));

                }

                m_ActiveWorkerTasks.AddLast(TaskToUse);

                // Clears the terminate flag and any idle expiry left from the worker's previous
                // run before it is handed the new batch.
                TaskToUse.TerminateTask = false;
                TaskToUse.m_RequestsToSend = RequestsToSend;
                TaskToUse.m_IdleExpiration = MELRADEXBase.DBDateSafeMax;

                if (DateTime.UtcNow >= m_NextIdleExpire) {
                    m_NextIdleExpire = MELRADEXBase.DBDateSafeMax;

                    // Walks the idle list backwards by index, terminating each worker whose expiry
                    // has passed and recomputing m_NextIdleExpire as the soonest remaining one.
                    // For example, idle expiries 30 s past and 30 s ahead leave one worker and set
                    // the next pass 30 s ahead.
                    for (int iPos = m_IdleTaskPool.Count - 1; iPos >= 0; iPos += -1) {
                        var IdleTask = m_IdleTaskPool.ElementAtOrDefault(iPos);

                        if (DateTime.UtcNow >= IdleTask.m_IdleExpiration) {

                            m_IdleTaskPool.Remove(IdleTask);

                            if (cMELRADEX.cMELRADEXLog.LogIsActive)
                                cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Releasing idle TaskKey=T{0}, m_IdleThreadPool.Count={1:n0}", IdleTask.m_WorkerTask.Id, m_IdleTaskPool.Count));

                            // The terminated worker wakes, sees TerminateTask and leaves its loop;
                            // its finally removes it from the lists and disposes it.
                            IdleTask.TerminateTask = true;
                            IdleTask.m_WaitForWork.Set();
                        }
                        else if (IdleTask.m_IdleExpiration < m_NextIdleExpire)
                        {
                            m_NextIdleExpire = IdleTask.m_IdleExpiration;
                        }
                    } //for
                } //m_NextIdleExpire
            } //lock

            // Signaled after the lock is released; the event is manual-reset, so it stays set
            // until the worker resets it after finishing the batch.
            TaskToUse.m_WaitForWork.Set();
        } //StartTask

        /// <summary>
        /// Every active and idle worker is flagged and woken under the lock, then waited on outside
        /// it. The worker's finally needs m_LockThreadPool, so waiting while holding the lock would
        /// stall each wait to its full 5 seconds. The total wait can still reach 5 seconds per
        /// worker.
        /// </summary>
        internal static void TerminateAllTasks() {

            int iEnter = 0;

            try {
                iEnter = cMELRADEX.MELRADEXEnter(ModuleName + ".TerminateAllTasks", MELRADEXBase.EnterExitTraceLevels.All);

                var Tasks = new List<WorkerTaskItem>();

                lock (m_LockThreadPool) {
                    foreach (var Task in m_ActiveWorkerTasks) {
                        Tasks.Add(Task);
                        Task.TerminateTask = true;
                        Task.m_WaitForWork.Set();
                    }
                    foreach (var Task in m_IdleTaskPool) {
                        Tasks.Add(Task);
                        Task.TerminateTask = true;
                        Task.m_WaitForWork.Set();
                    }
                }

                foreach (var Task in Tasks) {
                    System.Threading.Tasks.Task WorkerTask = null;

                    lock (m_LockThreadPool) {
                        WorkerTask = Task.m_WorkerTask;
                    }
                    if (WorkerTask != null)
                        WorkerTask.Wait(5000);//5 seconds for task exit, else loss
                }
            }
            catch (Exception ex) {
                MELRADEX_AssertErrAttach(ex);
            }
            finally {
                cMELRADEX.MELRADEXExit(iEnter);
            }
        } //TerminateAllTasks

        /// <summary>
        /// This is the body of one pooled worker: it waits for a signal, sends the assigned batch,
        /// then parks in the idle pool until it is signaled again or told to terminate.
        /// </summary>
        private void WorkerTask() {

            int iEnter = 0;

            if (string.IsNullOrEmpty(Thread.CurrentThread.Name))
                Thread.CurrentThread.Name = "WorkerTask";

            try {
                iEnter = cMELRADEX.MELRADEXEnter(ModuleName + ".WorkerTask", MELRADEXBase.EnterExitTraceLevels.All);

                while (!TerminateTask) {

                    m_WaitForWork.WaitOne();

                    if (TerminateTask)
                        break;

                    SyncQMgr.cTaskQueueManager.AsyncSendRequests(m_RequestsToSend);

                    // Breaking here leaves this task in the active list; the cleanup in finally
                    // removes it.
                    if (TerminateTask) //Got a signal to terminate but still active, continue here, where data exists if it happens to still be set
                        break;

                    lock (m_LockThreadPool) {

                        // The reset happens under the lock together with the move to idle; if the
                        // event stayed set, the next WaitOne would return at once and send the
                        // same batch again.
                        m_WaitForWork.Reset(); //make sure the signal has been cleared.  Do not configure AutoReset because we need extra waits

                        // An idle worker is kept for 2 minutes before a reap pass in StartTask may
                        // end it, and the shared next-expiry only ever moves earlier here.
                        m_IdleExpiration = DateTime.UtcNow.AddMinutes(2);
                        if (m_IdleExpiration < m_NextIdleExpire)
                            m_NextIdleExpire = m_IdleExpiration;
                        m_ActiveWorkerTasks.Remove(this);
                        m_IdleTaskPool.AddFirst(this);

                    }
                } //while

            }
            catch (Exception ex) {
                MELRADEX_AssertErrAttach(ex);
            }
            finally {
                // The worker is removed from whichever list still holds it before it is disposed,
                // so StartTask no longer finds it in the idle pool.
                lock (m_LockThreadPool) {

                    m_WaitForWork.Reset(); //make sure the signal has been cleared.  Do not configure AutoReset because we need extra waits
                    if (m_ActiveWorkerTasks.Contains(this))
                        m_ActiveWorkerTasks.Remove(this);
                    if (m_IdleTaskPool.Contains(this))
                        m_IdleTaskPool.Remove(this);

                } //lock
                cMELRADEX.MELRADEXExit(iEnter);
                Dispose();
                cMELRADEX.ThreadRelease();
            }
        } //WorkerTask



        #region disposing -- almost no managed or unmanaged resources, but weird enough it needed dispsal //

        private bool disposedValue;

        protected virtual void Dispose(bool disposing) {
            if (!disposedValue) {
                if (disposing) {

                    int iEnter = 0;
                    try {
                        iEnter = cMELRADEX.MELRADEXEnter(ModuleName + ".Dispose", MELRADEXBase.EnterExitTraceLevels.All);

                        lock (m_LockThreadPool) {
                            // m_RequestsToSend is the list object passed to StartTask, so Clear
                            // also empties the caller's list, not just this reference.
                            if (m_RequestsToSend != null) {
                                m_RequestsToSend.Clear();
                                m_RequestsToSend = null;
                            }
                            if (m_WaitForWork != null) {
                                m_WaitForWork.Dispose();
                                m_WaitForWork = null;
                            }
                        } //lock
                    }
                    catch (Exception ex) {
                        MELRADEX_AssertErrAttach(ex);
                    }
                    finally {
                        cMELRADEX.MELRADEXExit(iEnter);
                    }
                }
            }
            disposedValue = true;
        } //Dispose

        // This code added by Visual Basic to correctly implement the disposable pattern.
        // Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        public void Dispose() {
            Dispose(true);
            GC.SuppressFinalize(this);
        } //Dispose

        #endregion
    }
}
