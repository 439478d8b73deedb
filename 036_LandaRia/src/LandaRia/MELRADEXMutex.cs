/*
 * Wraps a System.Threading.Mutex so that one thread can take it more than once, with each lock
 * logged and timed, and adds a scope helper that holds a mutex for the life of a using block.
 * MELRADEXMutexTraced keeps the owning managed thread id, a nesting count, a per-acquisition
 * LockId and a hold stopwatch. WaitOne and ReleaseMutex change these only inside lock(m_Mutex), so
 * the Mutex object is also the monitor that guards them. Every WaitOne overload takes the same
 * path: a re-entry check under the monitor, then a non-blocking probe, then a blocking wait
 * outside the monitor if the probe fails, then bookkeeping under the monitor again. Each
 * successful WaitOne must be matched by one ReleaseMutex on the same thread, and only the
 * outermost release reaches the OS mutex. MELRADEXMutexWait acquires in its constructor and
 * releases in Dispose.
 */
using System;
using System.Diagnostics;
using System.Linq;
using System.Threading;

namespace LandaRia
{
    /// <summary>
    /// Counts nested acquisitions by one thread, so the OS mutex is acquired and released once per
    /// outermost lock. When the shared log is active, it logs wait time, hold time and nesting
    /// level.
    /// </summary>
    public class MELRADEXMutexTraced : IDisposable
    {
        #region Class Definition

        /// <summary>
        /// Serves both as the OS mutex and as the monitor object for every lock statement in this
        /// class. The constructor with only MutexName keeps this unnamed, not initially owned
        /// instance, and the other constructors replace it.
        /// </summary>
        Mutex m_Mutex = new Mutex();
        /// <summary>
        /// Measures how long the outermost lock is held. It is created on the first outermost
        /// acquisition, restarted on each later one, and read by ReleaseMutex when the nesting
        /// count is 1.
        /// </summary>
        Stopwatch m_LockStopwatch;
        /// <summary>
        /// A label used only in log messages, separate from the system-wide name that some
        /// constructors pass to Mutex.
        /// </summary>
        string m_MutexName;
        /// <summary>
        /// Incremented once per outermost acquisition, after the OS wait succeeds, so nested locks
        /// and their releases all log the same value. A waiting thread logs the LockId of the lock
        /// still held: if the owner holds LockId 7, a waiter logs Waiting LockId=7 and then Locked
        /// LockId=8.
        /// </summary>
        long m_LockId;
        /// <summary>
        /// Number of WaitOne successes not yet matched by ReleaseMutex; 0 means this wrapper holds
        /// nothing. Example: WaitOne, WaitOne, ReleaseMutex, ReleaseMutex gives 1, 2, 1, 0, with
        /// one OS acquisition and one OS release.
        /// </summary>
        int m_NestLevel;
        /// <summary>
        /// Managed thread id of the current owner, or 0 after the outermost release. It is compared
        /// with the caller's id to detect re-entry and only means something while m_NestLevel is
        /// above 0.
        /// </summary>
        int m_MutexThreadId;


        public MELRADEXMutexTraced(string MutexName)
        {
            m_MutexName = MutexName;
        }

        /// <summary>
        /// initiallyOwned goes to the OS mutex, but m_NestLevel stays 0, so ownership taken here is
        /// not counted by this wrapper's bookkeeping.
        /// </summary>
        public MELRADEXMutexTraced(string MutexName, bool initiallyOwned)
        {
            m_MutexName = MutexName;
            m_Mutex = new Mutex(initiallyOwned);
        }

        /// <summary>
        /// name makes the OS mutex shared by that name across processes; MutexName stays only the
        /// log label.
        /// </summary>
        public MELRADEXMutexTraced(string MutexName, bool initiallyOwned, string name)
        {
            m_MutexName = MutexName;
            m_Mutex = new Mutex(initiallyOwned, name);
        }

        /// <summary>
        /// createdNew is filled through the Mutex constructor's out parameter and reports whether
        /// this call created the named mutex rather than opening an existing one.
        /// </summary>
        public MELRADEXMutexTraced(string MutexName, bool initiallyOwned, string name, ref bool createdNew)
        {
            m_MutexName = MutexName;
            m_Mutex = new Mutex(initiallyOwned, name, out createdNew);
        }


        #endregion

        #region Properties

        public string MutexName
        {
            get { return m_MutexName; }
            set { m_MutexName = value; }
        }

        /// <summary>
        /// When true, AddCaller appends a stack frame description to each log line.
        /// </summary>
        public bool DisplayCaller { get; set; }

        /// <summary>
        /// Passes straight through to the wrapped Mutex; setting it swaps the OS handle without
        /// touching the nesting count or owner id.
        /// </summary>
        public Microsoft.Win32.SafeHandles.SafeWaitHandle SafeWaitHandle 
        { 
            get
            {
                return m_Mutex.SafeWaitHandle;
            }

            set
            {
                m_Mutex.SafeWaitHandle = value;
            }
        }
        #endregion

        #region Private Methods

        /// <summary>
        /// Returns the suffix for every log message: a comma plus the caller's frame when
        /// DisplayCaller is set, otherwise an empty string so that concatenation adds nothing.
        /// </summary>
        private string AddCaller()
        {
            string CallerInfo = null;

            if (DisplayCaller)
            {
                // Frame depth 3 is the code that called the public lock method. When that frame
                // belongs to the MELRADEXMutexWait scope helper, one frame deeper is taken, so the
                // log names the code that opened the scope instead of the helper.
                CallerInfo = ", " + MELRADEXBase.StackFrame(true, 3);
                if (CallerInfo.Contains("MELRADEXMutexWait"))
                    CallerInfo = ", " + MELRADEXBase.StackFrame(true, 4);
            }
            else
            {
                CallerInfo = "";
            }

            return(CallerInfo);
        }

        #endregion

        #region Public methods

        /// <summary>
        /// Undoes one WaitOne. It logs first, so the message shows the level before the decrement,
        /// and releases the OS mutex only when the count drops to 0.
        /// </summary>
        public void ReleaseMutex()
        {
            //Only thread owner can release the mutex

            lock (m_Mutex)
            {
                // At level 1 this is the outermost release, so the hold duration is logged; deeper
                // levels log the nesting level instead.
                if (m_NestLevel == 1)
                {
                    TimeSpan LockDuration;

                    // Hold time of the outermost lock, measured from the stopwatch restart made
                    // when the nesting count went from 0 to 1.
                    LockDuration = m_LockStopwatch.Elapsed;

                    if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Releasing Mutex {0}, LockId={1:n0}, LockDuration={2}", m_MutexName, m_LockId, MELRADEXBase.FormatDuration(LockDuration)) + AddCaller(), true, true);
                }
                else
                {
                    if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Releasing Mutex {0}, LockId={1:n0}, NestLevel={2:n0}", m_MutexName, m_LockId, m_NestLevel) + AddCaller(), true, true);
                }

                m_NestLevel--;
                if (m_NestLevel <= 0)
                {
                    // The owner id is cleared and the OS mutex released while still inside the
                    // monitor. A waiter that wakes from the OS wait therefore blocks on the
                    // monitor until this bookkeeping is done, and only then records itself as
                    // owner.
                    m_MutexThreadId = 0;    //Clear ownership.
                    m_Mutex.ReleaseMutex();
                }
            }

        }

        /// <summary>
        /// Re-entry on the owning thread only raises the count. Otherwise the OS mutex is acquired
        /// with no timeout and a new outermost lock begins.
        /// </summary>
        public bool WaitOne()
        {
            // Returns true if the current instance receives a signal, or false if the current
            // instance does not receive a signal.If the current instance is already signaled, the
            // method returns true immediately without blocking the calling thread.

            // Infinite timeout used since we need a signal

            int ThreadId;
            // ThreadId is captured here and written to m_MutexThreadId only after the OS mutex is
            // acquired in the later monitor block.
            lock (m_Mutex)
            {
                ThreadId = Environment.CurrentManagedThreadId;

                // Both tests are needed: the count stops a leftover id from counting as ownership
                // when nothing is held, and another thread's id falls through to the OS wait.
                if (m_NestLevel > 0 && m_MutexThreadId == ThreadId)
                {
                    // Same thread has control of mutex already
                    m_NestLevel++;

                    if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Locked Mutex {0}, LockId={1:n0}, NestLevel={2:n0}", m_MutexName, m_LockId, m_NestLevel) + AddCaller(), true, true);
                    return(true);
                }
            }

            // The monitor is not held during the OS wait, because holding it would block the
            // owner's ReleaseMutex, which takes the same monitor, and the two threads would
            // deadlock. WaitOne(0) is a non-blocking probe, so the Waiting message and wait timing
            // appear only when another owner holds the mutex.
            Stopwatch WaitStopwatch = null;
            
            //NOTE: This is not fully exception safe since an async or thread abort can occur between here 
            //      and lock - can be ignored.
            if (!m_Mutex.WaitOne(0))
            {
                if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Waiting for Mutex {0}, LockId={1:n0}", m_MutexName, m_LockId) + AddCaller(), true, true);
                WaitStopwatch = Stopwatch.StartNew();
                m_Mutex.WaitOne();
                WaitStopwatch.Stop();
            }
            lock (m_Mutex)
            {
                m_MutexThreadId = ThreadId;
                m_NestLevel++;
                // Only the outermost acquisition starts a new LockId and restarts the hold timer;
                // nested ones reuse both.
                if (m_NestLevel == 1)
                {
                    m_LockId++;
                    if (m_LockStopwatch == null)
                    {
                        m_LockStopwatch = new Stopwatch();
                        m_LockStopwatch.Start();
                    }
                    else
                    {
                        m_LockStopwatch.Restart();
                    }
                }

                // LockWait shows 0.0ms when the probe succeeded without waiting.
                if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Locked Mutex {0}, LockId={1:n0}, LockWait={2}, NestLevel={3:n0}", m_MutexName, m_LockId, WaitStopwatch == null ? "0.0ms" : MELRADEXBase.FormatDuration(WaitStopwatch.Elapsed.TotalMilliseconds), m_NestLevel) + AddCaller(), true, true);
            }

            return(true);
        }

        /// <summary>
        /// Follows the same path as WaitOne(), but the blocking wait is bounded. If it fails, no
        /// counters change and false is returned.
        /// </summary>
        public bool WaitOne(int millisecondsTimeout)
        {
            // Returns true if the current instance receives a signal, or false if the current
            // instance does not receive a signal.If the current instance is already signaled, the
            // method returns true immediately without blocking the calling thread.
            // This method returns false only if this instance does not receive a signal for
            // millisecondsTimeout milliseconds.

            bool Signalled = false;
            int ThreadId;
            lock (m_Mutex)
            {
                ThreadId = Environment.CurrentManagedThreadId;

                if (m_NestLevel > 0 && m_MutexThreadId == ThreadId)
                {
                    // Same thread has control of mutex already
                    m_NestLevel++;

                    if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Locked Mutex {0}, LockId={1:n0}, NestLevel={2:n0}", m_MutexName, m_LockId, m_NestLevel) + AddCaller(), true, true);
                    return (true);
                }
            }

            Stopwatch WaitStopwatch = null;

            if (!m_Mutex.WaitOne(0))
            {
                // A zero timeout means try once: after the failed probe it returns false at once,
                // without a Waiting or Timed out log. Timeout.Infinite (-1) is not 0, so it falls
                // through to an unbounded wait.
                if (millisecondsTimeout == 0)
                    return (false);

                if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Waiting for Mutex {0}, LockId={1:n0}", m_MutexName, m_LockId) + AddCaller(), true, true);

                WaitStopwatch = Stopwatch.StartNew();
                // The full timeout starts after the probe, so the total time spent can slightly
                // exceed millisecondsTimeout.
                Signalled = m_Mutex.WaitOne(millisecondsTimeout);
                WaitStopwatch.Stop();
            }
            else
            {
                Signalled = true;
            }

            // Signalled is true either from the probe or from the bounded wait, and in both cases
            // this thread now holds the OS mutex and must record itself as owner.
            if (Signalled)
            {
                //Need to check again in case an async or thread abort exception has occurred
                lock (m_Mutex)
                {
                    m_MutexThreadId = ThreadId;
                    m_NestLevel++;
                    if (m_NestLevel == 1)
                    {
                        m_LockId++;
                        if (m_LockStopwatch == null)
                        {
                            m_LockStopwatch = new Stopwatch();
                            m_LockStopwatch.Start();
                        }
                        else
                        {
                            m_LockStopwatch.Restart();
                        }
                    }

                    if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Locked Mutex {0}, LockId={1:n0}, LockWait={2}, NestLevel={3:n0}", m_MutexName, m_LockId, WaitStopwatch == null ? "0.0ms" : MELRADEXBase.FormatDuration(WaitStopwatch.Elapsed.TotalMilliseconds), m_NestLevel) + AddCaller(), true, true);
                }
            }
            else
            {
                // Timeout reports the measured wait, not the requested value, and the n0 format
                // rounds it to whole milliseconds. A wait that gave up after 500.4 ms logs
                // Timeout=500ms.
                if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Timed out on Mutex {0}, LockId={1:n0}, Timeout={2:n0}ms", m_MutexName, m_LockId, WaitStopwatch == null ? 0 : WaitStopwatch.Elapsed.TotalMilliseconds) + AddCaller(), true, true);

            }
            return (Signalled);
        }

        /// <summary>
        /// exitContext goes only to the blocking wait; the zero-timeout probe and the rest of the
        /// flow match WaitOne(int).
        /// </summary>
        public bool WaitOne(int millisecondsTimeout, bool exitContext)
        {
            // Same as WaitOne(int) but passes the context exit flag on to the underlying wait.

            bool Signalled = false;
            int ThreadId;
            lock (m_Mutex)
            {
                ThreadId = Environment.CurrentManagedThreadId;

                if (m_NestLevel > 0 && m_MutexThreadId == ThreadId)
                {
                    // Same thread has control of mutex already
                    m_NestLevel++;

                    if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Locked Mutex {0}, LockId={1:n0}, NestLevel={2:n0}", m_MutexName, m_LockId, m_NestLevel) + AddCaller(), true, true);
                    return (true);
                }
            }

            Stopwatch WaitStopwatch = null;

            if (!m_Mutex.WaitOne(0))
            {
                if (millisecondsTimeout == 0)
                    return (false);

                if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Waiting for Mutex {0}, LockId={1:n0}", m_MutexName, m_LockId) + AddCaller(), true, true);

                WaitStopwatch = Stopwatch.StartNew();
                Signalled = m_Mutex.WaitOne(millisecondsTimeout, exitContext);
                WaitStopwatch.Stop();
            }
            else
            {
                Signalled = true;
            }

            if (Signalled)
            {
                lock (m_Mutex)
                {
                    m_MutexThreadId = ThreadId;
                    m_NestLevel++;
                    if (m_NestLevel == 1)
                    {
                        m_LockId++;
                        if (m_LockStopwatch == null)
                        {
                            m_LockStopwatch = new Stopwatch();
                            m_LockStopwatch.Start();
                        }
                        else
                        {
                            m_LockStopwatch.Restart();
                        }
                    }

                    if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Locked Mutex {0}, LockId={1:n0}, LockWait={2}, NestLevel={3:n0}", m_MutexName, m_LockId, WaitStopwatch == null ? "0.0ms" : MELRADEXBase.FormatDuration(WaitStopwatch.Elapsed.TotalMilliseconds), m_NestLevel) + AddCaller(), true, true);
                }
            }
            else
            {
                if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Timed out on Mutex {0}, LockId={1:n0}, Timeout={2:n0}ms", m_MutexName, m_LockId, WaitStopwatch == null ? 0 : WaitStopwatch.Elapsed.TotalMilliseconds) + AddCaller(), true, true);

            }
            return (Signalled);
        }

        /// <summary>
        /// TimeSpan form of WaitOne(int): TimeSpan.Zero acts as the zero timeout and returns false
        /// after a failed probe.
        /// </summary>
        public bool WaitOne(TimeSpan timeout)
        {
            // Returns true if the current instance receives a signal, or false if the current
            // instance does not receive a signal.If the current instance is already signaled, the
            // method returns true immediately without blocking the calling thread.
            // This method returns false only if this instance does not receive a signal for
            // millisecondsTimeout milliseconds.

            bool Signalled = false;

            int ThreadId;
            lock (m_Mutex)
            {
                ThreadId = Environment.CurrentManagedThreadId;

                if (m_NestLevel > 0 && m_MutexThreadId == ThreadId)
                {
                    // Same thread has control of mutex already
                    m_NestLevel++;

                    if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Locked Mutex {0}, LockId={1:n0}, NestLevel={2:n0}", m_MutexName, m_LockId, m_NestLevel) + AddCaller(), true, true);
                    return (true);
                }
            }

            Stopwatch WaitStopwatch = null;

            if (!m_Mutex.WaitOne(0))
            {
                if (timeout == TimeSpan.Zero)
                    return (false);

                if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Waiting for Mutex {0}, LockId={1:n0}", m_MutexName, m_LockId) + AddCaller(), true, true);
                WaitStopwatch = Stopwatch.StartNew();
                Signalled = m_Mutex.WaitOne(timeout);
                WaitStopwatch.Stop();
            }
            else
            {
                Signalled = true;
            }

            if (Signalled)
            {
                //Need to check again in case an async or thread abort exception has occurred
                lock (m_Mutex)
                {
                    m_MutexThreadId = ThreadId;
                    m_NestLevel++;
                    if (m_NestLevel == 1)
                    {
                        m_LockId++;
                        if (m_LockStopwatch == null)
                        {
                            m_LockStopwatch = new Stopwatch();
                            m_LockStopwatch.Start();
                        }
                        else
                        {
                            m_LockStopwatch.Restart();
                        }
                    }

                    if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Locked Mutex {0}, LockId={1:n0}, LockWait={2}, NestLevel={3:n0}", m_MutexName, m_LockId, WaitStopwatch == null ? "0.0ms" : MELRADEXBase.FormatDuration(WaitStopwatch.Elapsed.TotalMilliseconds), m_NestLevel) + AddCaller(), true, true);
                }
            }
            else
            {
                if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Timed out on Mutex {0}, LockId={1:n0}, Timeout={2:n0}ms", m_MutexName, m_LockId, WaitStopwatch == null ? 0 : WaitStopwatch.Elapsed.TotalMilliseconds) + AddCaller(), true, true);

            }
            return (Signalled);
        }

        public bool WaitOne(TimeSpan timeout, bool exitContext)
        {
            // Same as WaitOne(TimeSpan) but passes the context exit flag on to the underlying wait.

            bool Signalled = false;

            int ThreadId;
            lock (m_Mutex)
            {
                ThreadId = Environment.CurrentManagedThreadId;

                if (m_NestLevel > 0 && m_MutexThreadId == ThreadId)
                {
                    // Same thread has control of mutex already
                    m_NestLevel++;

                    if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Locked Mutex {0}, LockId={1:n0}, NestLevel={2:n0}", m_MutexName, m_LockId, m_NestLevel) + AddCaller(), true, true);
                    return (true);
                }
            }

            Stopwatch WaitStopwatch = null;

            if (!m_Mutex.WaitOne(0))
            {
                if (timeout == TimeSpan.Zero)
                    return (false);

                if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Waiting for Mutex {0}, LockId={1:n0}", m_MutexName, m_LockId) + AddCaller(), true, true);
                WaitStopwatch = Stopwatch.StartNew();
                Signalled = m_Mutex.WaitOne(timeout, exitContext);
                WaitStopwatch.Stop();
            }
            else
            {
                Signalled = true;
            }

            if (Signalled)
            {
                lock (m_Mutex)
                {
                    m_MutexThreadId = ThreadId;
                    m_NestLevel++;
                    if (m_NestLevel == 1)
                    {
                        m_LockId++;
                        if (m_LockStopwatch == null)
                        {
                            m_LockStopwatch = new Stopwatch();
                            m_LockStopwatch.Start();
                        }
                        else
                        {
                            m_LockStopwatch.Restart();
                        }
                    }

                    if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Locked Mutex {0}, LockId={1:n0}, LockWait={2}, NestLevel={3:n0}", m_MutexName, m_LockId, WaitStopwatch == null ? "0.0ms" : MELRADEXBase.FormatDuration(WaitStopwatch.Elapsed.TotalMilliseconds), m_NestLevel) + AddCaller(), true, true);
                }
            }
            else
            {
                if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Timed out on Mutex {0}, LockId={1:n0}, Timeout={2:n0}ms", m_MutexName, m_LockId, WaitStopwatch == null ? 0 : WaitStopwatch.Elapsed.TotalMilliseconds) + AddCaller(), true, true);

            }
            return (Signalled);
        }

        #endregion


        #region IDisposable Support

        bool disposedValue = false; // To detect redundant calls

        /// <summary>
        /// Stops the hold timer if it is running and disposes the OS mutex without releasing it.
        /// m_Mutex is then null, so a later WaitOne or ReleaseMutex throws at lock(m_Mutex),
        /// because lock rejects a null reference.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    if (m_LockStopwatch != null && m_LockStopwatch.IsRunning)
                    {
                        m_LockStopwatch.Stop();
                        m_LockStopwatch = null;
                    }
                    if (m_Mutex != null)
                    {
                        m_Mutex.Dispose();
                        m_Mutex = null;
                    }
                }

                disposedValue = true;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }

    /// <summary>
    /// Scope helper for a using block: the constructor blocks with no timeout until the mutex is
    /// owned, and Dispose releases it. Construction and disposal must happen on the same thread,
    /// because the OS mutex ties ownership to the acquiring thread.
    /// </summary>
    public class MELRADEXMutexWait : IDisposable
    {
        #region Class Definition
        /// <summary>
        /// Only one of these two fields is set, depending on the constructor used, and Dispose
        /// releases whichever is non-null.
        /// </summary>
        Mutex m_Mutex;
        MELRADEXMutexTraced m_MutexTraced;
        public MELRADEXMutexWait(Mutex Mutex)
        {
            m_Mutex = Mutex;
            m_Mutex.WaitOne();
        }

        /// <summary>
        /// Going through the traced wrapper means that re-entry on the same thread is counted and
        /// logged rather than taken again from the OS mutex.
        /// </summary>
        public MELRADEXMutexWait(MELRADEXMutexTraced Mutex)
        {
            m_MutexTraced = Mutex;
            m_MutexTraced.WaitOne();
        }


        #endregion


        #region IDisposable Support
        bool disposedValue = false; // To detect redundant calls

        /// <summary>
        /// Each field is nulled after its release, and disposedValue stops repeat calls, so a
        /// second Dispose releases nothing.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    try
                    {
                        if (m_Mutex != null)
                        {
                            m_Mutex.ReleaseMutex();
                            m_Mutex = null;
                        }
                        if (m_MutexTraced != null)
                        {
                            m_MutexTraced.ReleaseMutex();
                            m_MutexTraced = null;
                        }
                    }
                    catch (Exception Ex)
                    {
                        // A release error, such as a release from a thread that does not own the
                        // mutex, is reported through MELRADEX_ErrAttach with trace severity and
                        // the exception. It is then swallowed, so Dispose does not throw at the
                        // end of a using block.
                        MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(0, "Ignoring mutex release error. ", false, -1, false, MELRADEXBase.EventSeverity.Event_Trace, MELRADEXBase.EventCategory.None, Ex, "");
                    }
                }

                disposedValue = true;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }


        #endregion

    }

}
