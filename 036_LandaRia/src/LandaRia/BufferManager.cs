using System;
using System.Collections.Generic;
using System.Linq;

namespace LandaRia
{
    public class BufferManager
    {
        // This class implements a simple static buffer pool that can be used by MELRADEXBase derived objects. 
        // To use, classes need to call GetBuffer to get an empty buffer of a byte[] of at-least the size
        // entered. When the buffer is done being used by the derived object it should release it using
        // ReleaseBuffer so it can be re-used when needed instead of letting .Net throw it away and allocate 
        // a new one.

        // Only buffers larger than MinBuffsizeToPool (16KB), will be added to the pool. Any buffer added 
        // to the pool will get a timestamp added to it that will expire in 1 minute. There is an internal 
        // garbage collector to remove expired buffers.

        private static int m_MinBuffsizeToPool = 16 * 1024;    // Caller asks for exact buffer, so no point in keeping extremely small buffers. 
        /// <summary>
        /// The total length of all buffers now in the pool. It is raised on release and lowered on
        /// reuse, eviction and purge.
        /// </summary>
        private static long m_BytesInPool;
        private class BufferDefn
        {
            public DateTime Expiration;
            public byte[] Bytes;
        }

        private static LinkedList<BufferDefn> m_BufferList = new LinkedList<BufferDefn>();
        /// <summary>
        /// The earliest expiration of any pooled buffer. While it is DBDateMax, purges return
        /// without scanning.
        /// </summary>
        private static DateTime m_NextExpire = MELRADEXBase.DBDateMax; 

        public static byte[] GetBuffer(int BytesNeeded, bool ExactSize = false)
        {
            // Returns a new byte[] from the pool with at least BytesNeeded. 
            // The returned buffer could be larger the the size neede. 
            // Caller should call ReleaseBuffer when done using it. 
            //
            // If ExactSize is set true, then the buffer will be the exact size specified by BytesNeeded.
            // Otherwise that buffer could have a bit larger memory allocated to it. 

            byte[] Buffer = null;

            // Zero or negative requests get an empty array that is never pooled, so the caller can
            // always rely on a non-null result.
            if (BytesNeeded <= 0)
            {
                Buffer = new byte[0];
                return Buffer;
            }

            // Don't bother creating a pool of small buffers because we give back the exact size to the caller.
            if (BytesNeeded < m_MinBuffsizeToPool)
            {
                // Below the pooling threshold the buffer is the exact size requested and is never
                // taken from the pool.
                Buffer = new byte[BytesNeeded];
                if (MELRADEXBaseSource.IsMELRADEXCommonInitialized && MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                {
                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg($"GetBuffer created non-pooled buffer with Bytes={BytesNeeded:n0}", true, true);
                }
                return Buffer;
            }

            // Because we're reusing buffers that might contain old data, caller will have to
            // identify bytes it cannot use itself. 

            int MaxBytesNeeded = BytesNeeded + (64 * 1024);

            // Every change to the pool list, the byte count and the next-expire time happens under
            // this one lock.
            lock (m_BufferList)
            {
                BufferDefn gResult = null;

                // Scans the whole pool. An exact length match ends the scan at once; otherwise the
                // smallest buffer that fits within the 64K margin wins.
                foreach (var CheckDefn in m_BufferList)
                {
                    if (CheckDefn.Bytes.Length >= BytesNeeded)
                    {
                        // Exact match. 
                        if (CheckDefn.Bytes.Length == BytesNeeded)
                        {
                            gResult = CheckDefn;
                            break;
                        }

                        // A larger buffer is only taken when the caller accepts extra size, and
                        // only up to 64K over the request, so a big pooled buffer is not tied up
                        // by a much smaller request.
                        if (!ExactSize && CheckDefn.Bytes.Length <= MaxBytesNeeded)
                        {
                            // Buffer is bigger than bytes needed, but ony use it if it's smaller than the buffer we already 
                            // have for our result. That way we reuse smaller buffers first. 
                            if (gResult == null || CheckDefn.Bytes.Length < gResult.Bytes.Length)
                            {
                                gResult = CheckDefn;
                            }
                        }
                    }
                }

                if (gResult != null)
                {
                    // The buffer leaves the pool before it is returned, so two callers can never
                    // get the same array. The byte count drops to match.
                    m_BufferList.Remove(gResult);
                    Buffer = gResult.Bytes;
                    m_BytesInPool -= Buffer.Length;
                    if (MELRADEXBaseSource.IsMELRADEXCommonInitialized && MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                    {
                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg($"GetBuffer re-using buffer with Bytes={gResult.Bytes.Length:n0}, BytesNeeded={BytesNeeded:n0}, Pool Count={m_BufferList.Count:n0}, Pool Bytes={m_BytesInPool:n0}", true, true);
                    }
                }
                else
                {
                    // Memory is tracked as 64K allocations. Round up to nearest 64K, except when asked for exact size.
                    if (ExactSize)
                    {
                        Buffer = new byte[BytesNeeded];
                    }
                    else
                    {
                        // Rounds up to a whole multiple of 64K: adding 65535 then shifting right
                        // and left by 16 clears the low 16 bits. For example 70,000 becomes
                        // 135,535, which rounds down to 131,072.
                        Buffer = new byte[((BytesNeeded + (64 * 1024 - 1)) >> 16) << 16 ];

                    }
                    if (MELRADEXBaseSource.IsMELRADEXCommonInitialized && MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                    {
                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg($"GetBuffer created new buffer. Bytes={Buffer.Length:n0}, BytesNeeded={BytesNeeded:n0}, Pool Count={m_BufferList.Count:n0}, Pool Bytes={m_BytesInPool:n0}",
                            true, true);
                    }
                }

                // Occasionally remove old buffers from the pool (if they're expires, otherwise they're not making room for new buffers).
                PurgeExpiredBuffers();
            }
            return Buffer; 
        }

        public static void ReleaseBuffer(ref byte[] Buffer)
        {
            // NOTE: Makes caller set Buffer to null so caller cannot continue to use the buffer
            //       and all references might not get cleared.

            if (Buffer == null)
                return;

            lock (m_BufferList)
            {
                // If buffer is too small to pool bufer or we have a lot of outstanding buffers already, then just release old buffer.
                // Large (64K) buffers are generally in the file IO path and most large buffers are only allocated a few bytes at a time.
                if ((Buffer.Length < m_MinBuffsizeToPool)
                    || ((m_BufferList.Count >= 50) && Buffer.Length < 256 * 1024))
                {
                    if (MELRADEXBaseSource.IsMELRADEXCommonInitialized && MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                    {
                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg($"ReleaseBuffer released non-pooled buffer with Bytes={Buffer.Length:n0}",
                            true, true);
                    }
                    Buffer = null;
                    return;
                }
                var NewDefn = new BufferDefn();
                NewDefn.Bytes = Buffer;
                // Each buffer stays in the pool for one minute after it is released, unless it is
                // reused, evicted or purged first.
                NewDefn.Expiration = DateTime.UtcNow.AddMinutes(1);
                m_BytesInPool += NewDefn.Bytes.Count();
                if (MELRADEXBaseSource.IsMELRADEXCommonInitialized && MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                {
                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg($"ReleaseBuffer Bytes={NewDefn.Bytes.Length:n0}, Pool Count={m_BufferList.Count+1:n0}, Pool Bytes={m_BytesInPool:n0}",
                        true, true);
                }
                // Keeps the next-expire time no later than this buffer's expiry, so a purge never
                // skips it.
                if (NewDefn.Expiration < m_NextExpire)
                {
                    m_NextExpire = NewDefn.Expiration;
                }
                // New buffers go at the head, which leaves the oldest at the tail for eviction.
                m_BufferList.AddFirst(NewDefn);

                // Don't allow too many buffers to grow out of control. Remove last buffer if we have too many in pool.
                if (m_BufferList.Count > 50)
                {
                    var LastDefn = m_BufferList.Last;
                    m_BufferList.Remove(LastDefn);
                    m_BytesInPool -= LastDefn.Value.Bytes.Length;
                    if (MELRADEXBaseSource.IsMELRADEXCommonInitialized && MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                    {
                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg($"Released old buffer. Bytes={LastDefn.Value.Bytes.Length:n0}, Pool Count={m_BufferList.Count:n0}, Pool Bytes={m_BytesInPool:n0}", true, true);
                    }

                    LastDefn.Value.Bytes = null;
                }

                // Clears the caller's reference through ref once ownership has passed to the pool.
                Buffer = null;

                PurgeExpiredBuffers();
            }

            return;
        }

        public static void PurgeExpiredBuffers()
        {
            // Call this ocassionally to remove or expired buffers.

            lock (m_BufferList)
            {
                // Fast path: nothing can have expired before the earliest recorded expiry.
                if (DateTime.UtcNow < m_NextExpire)
                    return;

                // Expires everything at or before the earliest recorded time, then rebuilds the
                // next-expire time from the entries that remain.
                DateTime ExpiredBefore = m_NextExpire;
                m_NextExpire = MELRADEXBase.DBDateMax;

                if (m_BufferList.Count > 0) {  
                    var CheckDefn = m_BufferList.First;
                    do
                    {
                        if (CheckDefn.Value.Expiration <= ExpiredBefore)
                        {
                            var RemDefn = CheckDefn;
                            // The iterator moves on before removal, because Remove detaches the
                            // node and its Next would become null.
                            CheckDefn = CheckDefn.Next; 
                            m_BufferList.Remove(RemDefn);
                            m_BytesInPool -= RemDefn.Value.Bytes.Length;
                            if (MELRADEXBaseSource.IsMELRADEXCommonInitialized && MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                            {
                                MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg($"PurgeExpiredBuffers released old buffer. Bytes={RemDefn.Value.Bytes.Length:n0}, Pool Count={m_BufferList.Count:n0}, Pool Bytes={m_BytesInPool:n0}",
                                    true, true);
                            }
                            RemDefn.Value.Bytes = null; 
                        }
                        else
                        {
                            if (CheckDefn.Value.Expiration < m_NextExpire)
                            {
                                m_NextExpire = CheckDefn.Value.Expiration;
                            }
                            CheckDefn = CheckDefn.Next;
                        }
                    }
                    while (CheckDefn != null); 

                }
            }
        }
    
    }
}
