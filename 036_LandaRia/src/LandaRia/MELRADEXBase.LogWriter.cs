using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using static LandaRia.MELRADEXBase;
using static MELRADEXBaseSource;
using System.Linq;

namespace LandaRia
{
    internal class LogWriter : IDisposable
    {
        private static LinkedList<LogWriter> s_WriterList = new LinkedList<LogWriter>();    // Head of linked list of LogWriter objects.
        private static LinkedList<LogWriter> s_LogsWithWork = new LinkedList<LogWriter>(); // List of log writers that have work to do.
        private static ManualResetEvent s_WorkToProcess = new ManualResetEvent(initialState: false);   // Worker thread waits on this event for work. 

        // Per the doc for Task.Start(), it's not necessary to keep references to the Tasks. 
        // It's important for s_WorkerTask to be static, otherwise an instance of s_WorkerTask
        // gets created for each class instance (ie, LogWriter). 
        private static Task s_WorkerTask; // Thread for background writing of log file.
        internal Guid ClassGuid { get; } = Guid.NewGuid(); // Debugging to determine what instance of class is causing an error. 
        private LinkedListNode<LogWriter> m_WriterListNode;  // Our node in s_WriterList
        private LinkedListNode<LogWriter> m_LogsWithWorkNode; // Our node in s_LogsWithWork if we have pending lines to write. 

        private Queue<string> m_MsgQueue = new Queue<string>(s_MsgQueueCapacity); // Log entry lines waiting to be written. 

        private readonly MELRADEXLog m_MELRADEXLog;   // Set in constructor. Can NEVER be null. 
        private StreamWriter m_LogStream;

        // If the message queue has overflowed, the work thread puts a new copy of the queue in the object and
        // trowa away the old copy. This is so messages can continue to be queued (in volume more efficient than
        // one at a time) while the worker thread is trying to process the backlog. 
        private static int s_MsgQueueCapacity = 400;
        private static int s_MsgCount = 0; // Total mesages found in all log write queues.

        // If this is true, we're ok queuing more messages.  If false we've overflowed, and times before
        // messages can be qqueued again if no logwriter have been serviced.

        internal static ManualResetEvent s_MsgsCanBeQueued = new ManualResetEvent (initialState:true); 
        internal bool MsgQueueIsEmpty; 

        private static void LogWriterWorker()
        {
            try
            {
                // Flush logs periodically to make problem analysis easier.
                DateTime LastStaleLinesCheck = DateTime.UtcNow.AddSeconds(15); 

                // The loop runs until s_WorkerTask is cleared. The wait times out after 8 seconds
                // so the periodic flush check still runs when no messages arrive.
                while ( s_WorkerTask != null)
                {
                    s_WorkToProcess.WaitOne(millisecondsTimeout: 8000);

                    // Check if it's time to flush all log buffers. 
                    if ((DateTime.UtcNow >= LastStaleLinesCheck) && (s_WorkerTask != null))
                    {
                        LastStaleLinesCheck = DateTime.UtcNow.AddSeconds(15); 
                        // Logs are collected under the list lock and flushed after it is released,
                        // so a slow flush does not block writers from registering or disposing.
                        var LogsToFlush = new List<MELRADEXLog>(); // Temporarily holds logs from s_WriterList so we can make this thread safe with other threads. 

                        lock (s_WriterList)
                        {
                            foreach (var CheckWriter in s_WriterList)
                            {
                                if (CheckWriter.m_MELRADEXLog.BufferedLineCount > 0)
                                {
                                    LogsToFlush.Add(CheckWriter.m_MELRADEXLog);
                                }
                            }
                        }

                        foreach (var FlushLog in LogsToFlush)
                        {
                            try
                            { 
                                FlushLog.FlushBufferedLinesSince(6 * 60);
                            }
                            catch (Exception ex)
                            {
                                MELRADEXBaseSource.cMELRADEX.SPI_LogEvent($"LogWriter.LogWriterWorker error from FlushBufferedLinesSince: {Environment.NewLine}{ex.ToString()}", LogIsError: false, Severity: System.Diagnostics.EventLogEntryType.Warning);
                                // Ignore this, we don't want to crash this wroer thread.
                            }
                        }

                    }

                    LogWriter LogWriterToWork = null;
                    Queue<string> WriteQueue = null;

                    // Get next log to write and take the log entry queue
                    lock (s_LogsWithWork) 
                    {
                        if (s_LogsWithWork.Count > 0)
                        {
                            LogWriterToWork = s_LogsWithWork.First();
                            s_LogsWithWork.RemoveFirst();
                            LogWriterToWork.m_LogsWithWorkNode = null;

                            // This shouldn't happen, but sometimes it does, in which case swim the log work loop and go back and wait.
                            // We musn't hang this work thread up or everything about logging stops. 
                            if (LogWriterToWork.m_MsgQueue.Count == 0)
                            {
                                LogWriterToWork.MsgQueueIsEmpty = true;
                                s_MsgsCanBeQueued.Set();
                                // An empty queue is skipped rather than written, so the worker
                                // never stalls on it.
                                continue;
                            }

                            // The whole queue is swapped out under the lock. Writing then happens
                            // outside the lock, so callers can keep queuing into the fresh queue.
                            WriteQueue = LogWriterToWork.m_MsgQueue;
                            LogWriterToWork.m_MsgQueue = new Queue<string>(50); // New empty queue, we're emptying the old one. 
                            // Records whether callers were being throttled before this batch is
                            // subtracted, so the event is set again only when the count crosses
                            // back below capacity.
                            var NeededToSetEvent = s_MsgCount >= s_MsgQueueCapacity;
                            s_MsgCount -= WriteQueue.Count;
                            // The global count must be zero when no writer has pending work. This
                            // check turns a counting mismatch into an exception, which the outer
                            // handler logs before the worker ends.
                            if (s_MsgCount > 0 && s_LogsWithWork.Count == 0)
                                throw new ApplicationException($"s_LogsWithWork.Count=0 and s_MsgCount={s_MsgCount:n0}");
                            if (NeededToSetEvent && s_MsgCount < s_MsgQueueCapacity)
                            {
                                s_MsgsCanBeQueued.Set(); // Queue is now below capacity, let people queue the next msg. 
                            }
                        }

                        // With no pending writers, throttled callers are released and the work
                        // event is reset, so the next WaitOne blocks until WriteLine sets it.
                        if (s_LogsWithWork.Count==0)
                        {
                            s_MsgsCanBeQueued.Set();
                            s_WorkToProcess.Reset();
                        }


                        // This is reached when there was no work or the stream is already closed
                        // (disposed). In the closed case the taken queue is dropped.
                        if (LogWriterToWork == null || LogWriterToWork.m_LogStream == null)
                            continue;
                    }

                    // Don't let anything bad happen. Like someone decided to write a log to a drive that went offline.
                    try
                    {
                        lock (LogWriterToWork)
                        {
                            if (LogWriterToWork.m_LogStream != null)
                            {
                                while (WriteQueue.Count>0)
                                    LogWriterToWork.m_LogStream.WriteLine( WriteQueue.Dequeue() );
                                // AutoFlush is off, so this explicit flush is what pushes each batch to
                                // disk.
                                LogWriterToWork.m_LogStream.Flush();
                            }
                        }

                        // The check runs under the queue lock, because WriteLine may have enqueued
                        // more lines into the new queue during the write.
                        lock (s_LogsWithWork)
                        {
                            if (LogWriterToWork.m_MsgQueue.Count == 0)
                            {
                                LogWriterToWork.MsgQueueIsEmpty = true;
                                s_MsgsCanBeQueued.Set();
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        MELRADEXBaseSource.cMELRADEX.SPI_LogEvent($"LogWriter.LogWriterWorker error writing or closing log: {Environment.NewLine}{ex.ToString()}", LogIsError: false, Severity: System.Diagnostics.EventLogEntryType.Information);
                        // Ignore this, we don't want to crash this wroer thread.
                    }

                }
            }
                catch (System.Threading.ThreadAbortException)
            {
                // just ignore this error, someone decided to turn off logging. 
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.cMELRADEX.SPI_LogEvent($"Exception from LogWriter.LogWriterWorker: {Environment.NewLine}{ex.ToString()}", LogIsError: false, Severity: System.Diagnostics.EventLogEntryType.Error);
            } 

        }

        internal LogWriter(string LogFullPath, MELRADEXLog MELRADEXLog)
        {
            m_MELRADEXLog = MELRADEXLog; 

            m_LogStream = new StreamWriter(LogFullPath, append: false, encoding: new System.Text.UTF8Encoding(true), bufferSize: 128 * 1024);
            m_LogStream.AutoFlush = false; // Make big memory writes the most efficient way write to disk. 

            lock (s_WriterList)
            {
                m_WriterListNode = s_WriterList.AddLast(this);

                // A single static worker serves every LogWriter. It is created by whichever
                // constructor runs first while holding the writer-list lock.
                if (s_WorkerTask == null)
                {
                    s_WorkerTask = new Task(() => LogWriterWorker(), TaskCreationOptions.LongRunning);
                    s_WorkerTask.Start();
                }
            }

        }

        internal void WriteLine(string Msg)
        {
            // A disposed writer has a null stream, so later lines are silently dropped.
            if (m_LogStream == null)
                return;

            lock (s_LogsWithWork)
            { 
                s_MsgCount++;
                // Reaching the global capacity of 400 pending lines resets the event. Callers that
                // wait on s_MsgsCanBeQueued are then held back until the worker drains below
                // capacity.
                if (s_MsgCount >= s_MsgQueueCapacity)
                    s_MsgsCanBeQueued.Reset(); // No more messages can be queued.

                m_MsgQueue.Enqueue(Msg);
                MsgQueueIsEmpty = false; 

                // If we're the first message in the queue, signal the writer to start work.
                if (m_LogsWithWorkNode == null)
                {
                    m_LogsWithWorkNode = s_LogsWithWork.AddLast(this);
                }

                s_WorkToProcess.Set(); 
            }

        }

        #region IDisposable Support
        private bool disposedValue = false; // To detect redundant calls

        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                disposedValue = true;
                try
                {

                    if (disposing)
                    {
                        lock (s_LogsWithWork)
                        {
                            // Unscheduling happens first, so the worker cannot pick up this writer
                            // after its stream is closed.
                            if (m_LogsWithWorkNode != null)
                            {
                                s_LogsWithWork.Remove(m_LogsWithWorkNode);
                                m_LogsWithWorkNode = null;
                            }
                            s_MsgCount -= m_MsgQueue.Count;
                            m_MsgQueue.Clear();
                        }
                        lock (this)
                        {
                        if (m_LogStream != null)
                        {
                            try
                            {
                                m_LogStream.Flush();
                                m_LogStream.Close();
                                m_LogStream.Dispose();
                            }
                            catch (Exception)
                            {
                                // No big deal, just stop writing to log. 
                            }
                            m_LogStream = null;
                        }
                        }
                        if (m_WriterListNode != null)
                        {
                            lock (s_WriterList)
                            {
                                s_WriterList.Remove(m_WriterListNode);
                                m_WriterListNode = null;
                                // Sets the event so that no caller is left blocked waiting on a
                                // writer that no longer exists.
                                s_MsgsCanBeQueued.Set(); // Make sure no other threads are waiting.
                            }
                        }
                    }
                    // MASSIVE work around for SureSync MFT service log out lining other logs. 
                    lock (s_LogsWithWork) // Probably not using the correct lock for this write, so just use a safe one. 
                    {
                        // Pending lines are dropped and subtracted from the global count, so a
                        // disposed writer cannot hold other logs in the throttled state.
                        s_MsgCount -= m_MsgQueue.Count;
                        m_MsgQueue.Clear();
                    }
                }
                catch (Exception ex)
                {
                    MELRADEXBaseSource.cMELRADEX.SPI_LogEvent($"LogWriter.Dispose error. {Environment.NewLine}{ex.ToString()}", LogIsError: false, Severity: System.Diagnostics.EventLogEntryType.Warning);
                }
            }
        }

        // This code added to correctly implement the disposable pattern.
        public void Dispose()
        {
            // Do not change this code. Put cleanup code in Dispose(bool disposing) above.
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion

    }
}
