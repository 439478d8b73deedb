// Stand-in for the Windows Remote Differential Compression (RDC) COM class RdcLibrary (msrdc.dll), which can't be
// had here. It does the same job in a plain form of its own: content-defined chunks cut by a rolling hash over the
// hash window (a cut where the hash is a multiple of the horizon), one 20-byte signature per chunk (4-byte length,
// 16-byte MD5), each level chunking the signatures of the level below; the comparator turns source signatures into
// Seed/Source needs against the seed signatures. Its signatures only match those of this stand-in.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Security.Cryptography;

namespace RdcApi
{
    public class RdcLibrary : IRdcLibrary
    {
        public const int MSRDC_VERSION = 0x010000;
        public const int MSRDC_MINIMUM_COMPATIBLE_APP_VERSION = 0x010000;
        public const int MSRDC_MAXIMUM_DEPTH = 8;
        public const int MSRDC_MINIMUM_HASHWINDOWSIZE = 2;
        public const int MSRDC_MAXIMUM_HASHWINDOWSIZE = 96;
        public const int MSRDC_MINIMUM_HORIZONSIZE = 128;
        public const int MSRDC_MAXIMUM_HORIZONSIZE = 1024 * 16;
        internal const int S_OK = 0;
        internal const int E_INVALIDARG = unchecked((int)0x80070057);
        internal const int E_FAIL = unchecked((int)0x80004005);
        internal const int SignatureSize = 20;

        public int GetRDCVersion(ref int currentVersion, ref int minimumCompatibleAppVersion)
        {
            currentVersion = MSRDC_VERSION;
            minimumCompatibleAppVersion = MSRDC_MINIMUM_COMPATIBLE_APP_VERSION;
            return S_OK;
        }

        /// <summary>
        /// One level more for as long as the signatures of the deepest level would exceed 8 KB, using the default
        /// chunk sizes (1024 bytes at level 1, 128 above).
        /// </summary>
        public int ComputeDefaultRecursionDepth(long fileSize, out int depth)
        {
            depth = 0;
            if (fileSize < 0)
            {
                return E_INVALIDARG;
            }
            depth = 1;
            long sigSize = fileSize / 1024 * SignatureSize;
            while (sigSize > 8192 && depth < MSRDC_MAXIMUM_DEPTH)
            {
                depth++;
                sigSize = sigSize / 128 * SignatureSize;
            }
            return S_OK;
        }

        public int CreateGeneratorParameters(GeneratorParametersType parametersType, int level, out IRdcGeneratorParameters generatorParameters)
        {
            generatorParameters = null;
            if (parametersType != GeneratorParametersType.FilterMax || level < 1 || level > MSRDC_MAXIMUM_DEPTH)
            {
                return E_INVALIDARG;
            }
            generatorParameters = new FilterMaxParameters(level == 1 ? 48 : 2, level == 1 ? 1024 : 128);
            return S_OK;
        }

        public int CreateGenerator(int depth, IRdcGeneratorParameters[] generatorParametersArray, out IRdcGenerator generator)
        {
            generator = null;
            if (depth < 1 || depth > MSRDC_MAXIMUM_DEPTH || generatorParametersArray == null || generatorParametersArray.Length < depth)
            {
                return E_INVALIDARG;
            }
            var levels = new ChunkLevel[depth];
            for (int i = 0; i < depth; i++)
            {
                var filterMax = generatorParametersArray[i] as IRdcGeneratorFilterMaxParameters;
                if (filterMax == null)
                {
                    return E_INVALIDARG;
                }
                filterMax.GetHashWindowSize(out int window);
                filterMax.GetHorizonSize(out int horizon);
                levels[i] = new ChunkLevel(window, horizon);
            }
            generator = new RdcGenerator(levels);
            return S_OK;
        }

        public int CreateComparator(IRdcFileReader seedSignaturesFile, int comparatorBufferSize, out IRdcComparator comparator)
        {
            comparator = null;
            if (seedSignaturesFile == null || comparatorBufferSize <= 0)
            {
                return E_INVALIDARG;
            }
            comparator = new RdcComparator(seedSignaturesFile, comparatorBufferSize);
            return S_OK;
        }
    }

    internal class FilterMaxParameters : IRdcGeneratorParameters, IRdcGeneratorFilterMaxParameters
    {
        private int m_HashWindowSize;
        private int m_HorizonSize;

        internal FilterMaxParameters(int hashWindowSize, int horizonSize)
        {
            m_HashWindowSize = hashWindowSize;
            m_HorizonSize = horizonSize;
        }

        public int GetGeneratorParametersType(out GeneratorParametersType parametersType)
        {
            parametersType = GeneratorParametersType.FilterMax;
            return RdcLibrary.S_OK;
        }

        public int GetHorizonSize(out int horizonSize)
        {
            horizonSize = m_HorizonSize;
            return RdcLibrary.S_OK;
        }

        public int SetHorizonSize(int horizonSize)
        {
            if (horizonSize < RdcLibrary.MSRDC_MINIMUM_HORIZONSIZE || horizonSize > RdcLibrary.MSRDC_MAXIMUM_HORIZONSIZE)
            {
                return RdcLibrary.E_INVALIDARG;
            }
            m_HorizonSize = horizonSize;
            return RdcLibrary.S_OK;
        }

        public int GetHashWindowSize(out int hashWindowSize)
        {
            hashWindowSize = m_HashWindowSize;
            return RdcLibrary.S_OK;
        }

        public int SetHashWindowSize(int hashWindowSize)
        {
            if (hashWindowSize < RdcLibrary.MSRDC_MINIMUM_HASHWINDOWSIZE || hashWindowSize > RdcLibrary.MSRDC_MAXIMUM_HASHWINDOWSIZE)
            {
                return RdcLibrary.E_INVALIDARG;
            }
            m_HashWindowSize = hashWindowSize;
            return RdcLibrary.S_OK;
        }
    }

    /// <summary>Cuts one level's input into chunks and makes a signature for each.</summary>
    internal class ChunkLevel
    {
        private static readonly uint[] s_Table = BuildTable();
        private readonly int m_Window;
        private readonly uint m_Horizon;
        private readonly int m_MaxChunk;
        private readonly byte[] m_Ring;
        private long m_Seen;
        private uint m_Hash;
        private int m_ChunkLength;
        private MD5 m_Md5 = MD5.Create();

        internal ChunkLevel(int window, int horizon)
        {
            m_Window = window;
            m_Horizon = (uint)horizon;
            m_MaxChunk = horizon * 8;
            m_Ring = new byte[window];
        }

        private static uint[] BuildTable()
        {
            // A fixed table, so every machine cuts the same chunks.
            var table = new uint[256];
            ulong x = 0x9E3779B97F4A7C15UL;
            for (int i = 0; i < 256; i++)
            {
                x += 0x9E3779B97F4A7C15UL;
                ulong z = x;
                z = (z ^ (z >> 30)) * 0xBF58476D1CE4E5B9UL;
                z = (z ^ (z >> 27)) * 0x94D049BB133111EBUL;
                table[i] = (uint)(z ^ (z >> 31));
            }
            return table;
        }

        private static uint Rotl(uint v, int n)
        {
            n &= 31;
            return n == 0 ? v : (v << n) | (v >> (32 - n));
        }

        /// <summary>Feeds bytes; each finished chunk's signature is handed to emit.</summary>
        internal void Add(byte[] data, int offset, int count, Action<byte[]> emit)
        {
            int spanStart = offset;
            for (int i = offset; i < offset + count; i++)
            {
                byte b = data[i];
                int slot = (int)(m_Seen % m_Window);
                m_Hash = Rotl(m_Hash, 1) ^ s_Table[b];
                if (m_Seen >= m_Window)
                {
                    m_Hash ^= Rotl(s_Table[m_Ring[slot]], m_Window);
                }
                m_Ring[slot] = b;
                m_Seen++;
                m_ChunkLength++;
                if ((m_ChunkLength >= m_Window && m_Hash % m_Horizon == 0) || m_ChunkLength >= m_MaxChunk)
                {
                    m_Md5.TransformBlock(data, spanStart, i + 1 - spanStart, null, 0);
                    spanStart = i + 1;
                    emit(EndChunk());
                }
            }
            if (spanStart < offset + count)
            {
                m_Md5.TransformBlock(data, spanStart, offset + count - spanStart, null, 0);
            }
        }

        /// <summary>Signature of the last, unfinished chunk; null when there is none.</summary>
        internal byte[] Finish()
        {
            return m_ChunkLength == 0 ? null : EndChunk();
        }

        private byte[] EndChunk()
        {
            m_Md5.TransformFinalBlock(new byte[0], 0, 0);
            var sig = new byte[RdcLibrary.SignatureSize];
            Array.Copy(BitConverter.GetBytes(m_ChunkLength), 0, sig, 0, 4);
            Array.Copy(m_Md5.Hash, 0, sig, 4, 16);
            m_Md5.Dispose();
            m_Md5 = MD5.Create();
            m_ChunkLength = 0;
            return sig;
        }
    }

    /// <summary>Bytes waiting to be handed out.</summary>
    internal class ByteQueue
    {
        private byte[] m_Buffer = new byte[4096];
        private int m_Head;
        private int m_Tail;

        internal int Count
        {
            get { return m_Tail - m_Head; }
        }

        internal void Add(byte[] data)
        {
            if (m_Tail + data.Length > m_Buffer.Length)
            {
                var bigger = new byte[Math.Max(m_Buffer.Length, (Count + data.Length) * 2)];
                Array.Copy(m_Buffer, m_Head, bigger, 0, Count);
                m_Tail = Count;
                m_Head = 0;
                m_Buffer = bigger;
            }
            Array.Copy(data, 0, m_Buffer, m_Tail, data.Length);
            m_Tail += data.Length;
        }

        internal void MoveTo(IntPtr destination, int count)
        {
            Marshal.Copy(m_Buffer, m_Head, destination, count);
            m_Head += count;
        }
    }

    internal class RdcGenerator : IRdcGenerator
    {
        private readonly ChunkLevel[] m_Levels;
        private readonly ByteQueue[] m_Pending;
        private bool m_Finished;

        internal RdcGenerator(ChunkLevel[] levels)
        {
            m_Levels = levels;
            m_Pending = new ByteQueue[levels.Length];
            for (int i = 0; i < levels.Length; i++)
            {
                m_Pending[i] = new ByteQueue();
            }
        }

        // A signature of one level is output of that level and input of the next.
        private void Emit(int level, byte[] sig)
        {
            m_Pending[level].Add(sig);
            if (level + 1 < m_Levels.Length)
            {
                m_Levels[level + 1].Add(sig, 0, sig.Length, s => Emit(level + 1, s));
            }
        }

        public int Process(bool endOfInput, ref bool endOfOutput, ref RdcBufferPointer inputBuffer, int depth, IntPtr[] outputBuffers, out RdcError rdcErrorCode)
        {
            rdcErrorCode = RdcError.NoError;
            if (depth != m_Levels.Length || outputBuffers == null || outputBuffers.Length < depth ||
                inputBuffer.Used < 0 || inputBuffer.Used > inputBuffer.Size || (inputBuffer.Size > 0 && inputBuffer.Data == IntPtr.Zero))
            {
                rdcErrorCode = RdcError.ApplicationError;
                return RdcLibrary.E_INVALIDARG;
            }
            int available = inputBuffer.Size - inputBuffer.Used;
            if (available > 0 && !m_Finished)
            {
                var data = new byte[available];
                Marshal.Copy(inputBuffer.Data + inputBuffer.Used, data, 0, available);
                m_Levels[0].Add(data, 0, available, s => Emit(0, s));
                inputBuffer.Used = inputBuffer.Size;
            }
            if (endOfInput && !m_Finished)
            {
                for (int level = 0; level < m_Levels.Length; level++)
                {
                    byte[] last = m_Levels[level].Finish();
                    if (last != null)
                    {
                        Emit(level, last);
                    }
                }
                m_Finished = true;
            }
            bool pendingLeft = false;
            for (int level = 0; level < depth; level++)
            {
                var output = (RdcBufferPointer)Marshal.PtrToStructure(outputBuffers[level], typeof(RdcBufferPointer));
                int count = Math.Min(output.Size - output.Used, m_Pending[level].Count);
                if (count > 0)
                {
                    m_Pending[level].MoveTo(output.Data + output.Used, count);
                    output.Used += count;
                    Marshal.StructureToPtr(output, outputBuffers[level], false);
                }
                pendingLeft |= m_Pending[level].Count > 0;
            }
            endOfOutput = m_Finished && !pendingLeft;
            return RdcLibrary.S_OK;
        }
    }

    internal class RdcComparator : IRdcComparator
    {
        private readonly IRdcFileReader m_SeedReader;
        private readonly int m_ReadSize;
        private Dictionary<(ulong, ulong, int), long> m_SeedChunks;
        private readonly byte[] m_Record = new byte[RdcLibrary.SignatureSize];
        private int m_RecordFill;
        private long m_SourceOffset;
        private readonly Queue<RdcNeed> m_Ready = new Queue<RdcNeed>();
        private RdcNeed m_Open;
        private bool m_HasOpen;
        private bool m_Finished;

        internal RdcComparator(IRdcFileReader seedReader, int readSize)
        {
            m_SeedReader = seedReader;
            m_ReadSize = Math.Max(readSize, RdcLibrary.SignatureSize);
        }

        private static (ulong, ulong, int) Key(byte[] sig, int offset)
        {
            return (BitConverter.ToUInt64(sig, offset + 4), BitConverter.ToUInt64(sig, offset + 12), BitConverter.ToInt32(sig, offset));
        }

        /// <summary>Maps each seed chunk (first of equal ones) to its offset in the seed data.</summary>
        private bool LoadSeed()
        {
            m_SeedReader.GetFileSize(out long size);
            if (size < 0 || size % RdcLibrary.SignatureSize != 0)
            {
                return false;
            }
            m_SeedChunks = new Dictionary<(ulong, ulong, int), long>();
            int step = m_ReadSize - m_ReadSize % RdcLibrary.SignatureSize;
            var managed = new byte[step];
            IntPtr buffer = Marshal.AllocHGlobal(step);
            try
            {
                long position = 0;
                long seedOffset = 0;
                while (position < size)
                {
                    int toRead = (int)Math.Min(step, size - position);
                    int read = 0;
                    bool eof = false;
                    m_SeedReader.Read(position, toRead, ref read, buffer, ref eof);
                    if (read != toRead)
                    {
                        return false;
                    }
                    Marshal.Copy(buffer, managed, 0, read);
                    for (int i = 0; i < read; i += RdcLibrary.SignatureSize)
                    {
                        var key = Key(managed, i);
                        if (key.Item3 <= 0)
                        {
                            return false;
                        }
                        if (!m_SeedChunks.ContainsKey(key))
                        {
                            m_SeedChunks.Add(key, seedOffset);
                        }
                        seedOffset += key.Item3;
                    }
                    position += read;
                }
            }
            finally
            {
                Marshal.FreeHGlobal(buffer);
            }
            return true;
        }

        // Adjoining blocks of one kind are joined into one need.
        private void AddNeed(RdcNeedType type, long offset, int length)
        {
            if (m_HasOpen && m_Open.BlockType == type && (long)(m_Open.FileOffset + m_Open.BlockLength) == offset)
            {
                m_Open.BlockLength += (ulong)length;
                return;
            }
            if (m_HasOpen)
            {
                m_Ready.Enqueue(m_Open);
            }
            m_Open = new RdcNeed { BlockType = type, FileOffset = (ulong)offset, BlockLength = (ulong)length };
            m_HasOpen = true;
        }

        public int Process(bool endOfInput, ref bool endOfOutput, ref RdcBufferPointer inputBuffer, ref RdcNeedPointer outputBuffer, out RdcError rdcErrorCode)
        {
            rdcErrorCode = RdcError.NoError;
            if (inputBuffer.Used < 0 || inputBuffer.Used > inputBuffer.Size || outputBuffer.Used < 0 || outputBuffer.Used > outputBuffer.Size)
            {
                rdcErrorCode = RdcError.ApplicationError;
                return RdcLibrary.E_INVALIDARG;
            }
            if (m_SeedChunks == null && !LoadSeed())
            {
                rdcErrorCode = RdcError.DataMissingOrCorrupt;
                return RdcLibrary.E_FAIL;
            }
            int available = inputBuffer.Size - inputBuffer.Used;
            if (available > 0 && !m_Finished)
            {
                var data = new byte[available];
                Marshal.Copy(inputBuffer.Data + inputBuffer.Used, data, 0, available);
                for (int i = 0; i < available; i++)
                {
                    m_Record[m_RecordFill++] = data[i];
                    if (m_RecordFill < RdcLibrary.SignatureSize)
                    {
                        continue;
                    }
                    m_RecordFill = 0;
                    var key = Key(m_Record, 0);
                    if (key.Item3 <= 0)
                    {
                        rdcErrorCode = RdcError.DataMissingOrCorrupt;
                        return RdcLibrary.E_FAIL;
                    }
                    if (m_SeedChunks.TryGetValue(key, out long seedOffset))
                    {
                        AddNeed(RdcNeedType.Seed, seedOffset, key.Item3);
                    }
                    else
                    {
                        AddNeed(RdcNeedType.Source, m_SourceOffset, key.Item3);
                    }
                    m_SourceOffset += key.Item3;
                }
                inputBuffer.Used = inputBuffer.Size;
            }
            if (endOfInput && !m_Finished)
            {
                if (m_RecordFill != 0)
                {
                    rdcErrorCode = RdcError.DataMissingOrCorrupt;
                    return RdcLibrary.E_FAIL;
                }
                if (m_HasOpen)
                {
                    m_Ready.Enqueue(m_Open);
                    m_HasOpen = false;
                }
                m_Finished = true;
            }
            int needSize = Marshal.SizeOf(typeof(RdcNeed));
            while (outputBuffer.Used < outputBuffer.Size && m_Ready.Count > 0)
            {
                Marshal.StructureToPtr(m_Ready.Dequeue(), outputBuffer.Data + outputBuffer.Used * needSize, false);
                outputBuffer.Used++;
            }
            endOfOutput = m_Finished && m_Ready.Count == 0;
            return RdcLibrary.S_OK;
        }
    }
}
