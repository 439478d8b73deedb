using System;
using System.Threading;

namespace LandaRia
{
    /// <summary>
    /// A reader/writer lock with a name for the trace. MELRADEXReaderWriterWait holds it for a
    /// using block.
    /// </summary>
    public class MELRADEXReaderWriterLockSlim : ReaderWriterLockSlim
    {
        public MELRADEXReaderWriterLockSlim(string LockName, LockRecursionPolicy RecursionPolicy = LockRecursionPolicy.NoRecursion)
            : base(RecursionPolicy)
        {
            this.LockName = LockName;
        }

        public string LockName { get; private set; }
    }

    /// <summary>
    /// A scope helper: the Create methods block until the lock is held in the asked mode, and
    /// Dispose releases it. A wait for a lock another thread holds is traced.
    /// </summary>
    public class MELRADEXReaderWriterWait : IDisposable
    {
        private enum LockModes { Read, UpgradableRead, Write }

        private MELRADEXReaderWriterLockSlim m_Lock;
        private readonly LockModes m_Mode;

        private MELRADEXReaderWriterWait(MELRADEXReaderWriterLockSlim Lock, LockModes Mode)
        {
            m_Mode = Mode;
            if (!TryEnter(Lock, Mode, 0))
            {
                if (MELRADEXBaseSource.IsMELRADEXCommonInitialized && MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Waiting for {0} lock {1}", Mode, Lock.LockName), true, true);
                TryEnter(Lock, Mode, Timeout.Infinite);
            }
            m_Lock = Lock;
        }

        private static bool TryEnter(MELRADEXReaderWriterLockSlim Lock, LockModes Mode, int Timeout)
        {
            switch (Mode)
            {
                case LockModes.Read: return Lock.TryEnterReadLock(Timeout);
                case LockModes.UpgradableRead: return Lock.TryEnterUpgradeableReadLock(Timeout);
                default: return Lock.TryEnterWriteLock(Timeout);
            }
        }

        public static MELRADEXReaderWriterWait CreateReadLock(MELRADEXReaderWriterLockSlim Lock)
        {
            return new MELRADEXReaderWriterWait(Lock, LockModes.Read);
        }

        public static MELRADEXReaderWriterWait CreateUpgradableReadLock(MELRADEXReaderWriterLockSlim Lock)
        {
            return new MELRADEXReaderWriterWait(Lock, LockModes.UpgradableRead);
        }

        public static MELRADEXReaderWriterWait CreateWriteLock(MELRADEXReaderWriterLockSlim Lock)
        {
            return new MELRADEXReaderWriterWait(Lock, LockModes.Write);
        }

        public void Dispose()
        {
            // The reference is cleared first, so a second Dispose releases nothing.
            MELRADEXReaderWriterLockSlim Lock = m_Lock;
            m_Lock = null;
            if (Lock == null)
                return;
            switch (m_Mode)
            {
                case LockModes.Read: Lock.ExitReadLock(); break;
                case LockModes.UpgradableRead: Lock.ExitUpgradeableReadLock(); break;
                default: Lock.ExitWriteLock(); break;
            }
        }
    }
}
