// Stand-in for the Windows Remote Differential Compression (RDC) COM interop (msrdc.dll), which can't be had
// here. It holds only the types and members that 018 VelvaTec and 033 GalveZo call; RdcLibrary.cs does the work.
using System;
using System.Runtime.InteropServices;

namespace RdcApi
{
    public enum RdcError
    {
        NoError = 0,
        HeaderVersionNewer,
        HeaderVersionOlder,
        HeaderMissingOrCorrupt,
        HeaderWrongType,
        DataMissingOrCorrupt,
        DataTooManyRecords,
        FileChecksumMismatch,
        ApplicationError,
        Aborted,
        Win32Error
    }

    public enum GeneratorParametersType
    {
        Unused = 0,
        FilterMax = 1
    }

    public enum RdcNeedType
    {
        Source = 0,
        Target = 1,
        Seed = 2,
        SeedMax = 255
    }

    /// <summary>A caller-owned unmanaged buffer: Size bytes at Data, of which Used are filled or consumed.</summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct RdcBufferPointer
    {
        public int Size;
        public int Used;
        public IntPtr Data;
    }

    /// <summary>Room for Size RdcNeed records at Data; Used is the number written.</summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct RdcNeedPointer
    {
        public int Size;
        public int Used;
        public IntPtr Data;
    }

    /// <summary>One block of the file being rebuilt: BlockLength bytes taken from the source or the seed at FileOffset.</summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct RdcNeed
    {
        public RdcNeedType BlockType;
        public ulong FileOffset;
        public ulong BlockLength;
    }

    /// <summary>Read access to a signature file; the caller implements it.</summary>
    public interface IRdcFileReader
    {
        void GetFileSize(out long fileSize);
        void Read(long offsetFileStart, int bytesToRead, ref int bytesActuallyRead, IntPtr buffer, ref bool eof);
    }

    public interface IRdcGeneratorParameters
    {
        int GetGeneratorParametersType(out GeneratorParametersType parametersType);
    }

    public interface IRdcGeneratorFilterMaxParameters
    {
        int GetHorizonSize(out int horizonSize);
        int SetHorizonSize(int horizonSize);
        int GetHashWindowSize(out int hashWindowSize);
        int SetHashWindowSize(int hashWindowSize);
    }

    public interface IRdcGenerator
    {
        int Process(bool endOfInput, ref bool endOfOutput, ref RdcBufferPointer inputBuffer, int depth, IntPtr[] outputBuffers, out RdcError rdcErrorCode);
    }

    public interface IRdcComparator
    {
        int Process(bool endOfInput, ref bool endOfOutput, ref RdcBufferPointer inputBuffer, ref RdcNeedPointer outputBuffer, out RdcError rdcErrorCode);
    }

    /// <summary>Declared by 033's delta copy; no member of it is called.</summary>
    public interface IRdcSimilarityGenerator
    {
    }

    public interface IRdcLibrary
    {
        int ComputeDefaultRecursionDepth(long fileSize, out int depth);
        int CreateGeneratorParameters(GeneratorParametersType parametersType, int level, out IRdcGeneratorParameters generatorParameters);
        int CreateGenerator(int depth, IRdcGeneratorParameters[] generatorParametersArray, out IRdcGenerator generator);
        int CreateComparator(IRdcFileReader seedSignaturesFile, int comparatorBufferSize, out IRdcComparator comparator);
        int GetRDCVersion(ref int currentVersion, ref int minimumCompatibleAppVersion);
    }
}
