/*
 * Describes one file copy request as two data contracts. MELRADEXFileRequest holds the open
 * parameters, sizes, stream info, request flags and paths, and may carry a MELRADEXFileRequest2
 * with current and new file times, attributes, size, security descriptor and a second flag set.
 * File times are Windows FILETIME longs in which 0 means unset. Their DateTime views map 0 to
 * MELRADEXBase.DBDateZero, and most of them clamp to MinFileTime and MaxFileTime. Both ToString
 * methods produce multi-line trace text; the second is indented and can decode the security
 * descriptor.
 */
namespace ZendaTec;

using System;
using System.IO;
using System.Runtime.Serialization;
using System.Text;
using VelvaTec;
using LandaRia;
using ElvaVo;

[DataContract]
public class MELRADEXFileRequest
{
    [DataMember(Order = 1)] public int ErrorCode { get; set; }

    [DataMember(Order = 2)] public long TotalFileSize { get; set; }

    [DataMember(Order = 3)] public long RecoveredFileSize { get; set; }

    [DataMember(Order = 4)] public long LastWriteTime { get; set; }

    [DataMember(Order = 5)] public MELRADEXEnums.AccessFlags FileAccess { get; set; }

    [DataMember(Order = 6)] public MELRADEXEnums.ShareFlags FileShareMode { get; set; }

    [DataMember(Order = 7)] public MELRADEXEnums.CreationFlags FileDisposition { get; set; }

    [DataMember(Order = 8)] public int FileFlagsAttr { get; set; }

    /// <summary>
    /// FileHTemplate has no DataMember attribute, so it is not serialized and is IntPtr.Zero on a
    /// deserialized request; ToString still prints it in hex.
    /// </summary>
    public IntPtr FileHTemplate { get; set; }

    [DataMember(Order = 9)] public int NumStreams { get; set; }

    [DataMember(Order = 10)] public bool HasNonDataStreams { get; set; }

    [DataMember(Order = 11)] public MELRADEX_File_Request_Flags Flags { get; set; }

    [DataMember(Order = 12)] public string TempName { get; set; }

    [DataMember(Order = 13)] public MELRADEXPathInfo FileName { get; set; }

    [DataMember(Order = 14)] public MELRADEXPathInfo DeltaPath { get; set; }

    /// <summary>
    /// Optional second part; null is allowed, and ToString skips it.
    /// </summary>
    [DataMember(Order = 15)] public MELRADEXFileRequest2 FileRequest2 { get; set; }

    [DataMember(Order = 16)] public int Version { get; set; }

    public override string ToString()
    {
        var TraceStr = new StringBuilder(4096);
        // Values go on four-space indented lines under the header, and sizes use n0 for group
        // separators.
        TraceStr.AppendFormat("MELRADEXFileRequest StructVersion={0}", this.Version);
        TraceStr.AppendFormat(", ErrorCode={0}", this.ErrorCode);
        TraceStr.Append(System.Environment.NewLine);
        TraceStr.AppendFormat("    TotalFileSize={0:n0}", this.TotalFileSize);
        TraceStr.AppendFormat(", RecoveredFileSize={0:n0}", this.RecoveredFileSize);
        TraceStr.AppendFormat(", FileAccess={0}", this.FileAccess.ToString());
        TraceStr.Append(System.Environment.NewLine);
        TraceStr.AppendFormat("    FileShareMode={0}", this.FileShareMode.ToString());
        TraceStr.AppendFormat(", FileDisposition={0}", this.FileDisposition.ToString());
        TraceStr.AppendFormat(", FileFlagsAttr={0}", this.FileFlagsAttr);
        // ToInt64 gives the handle as a long for hex formatting, so a handle of 4096 prints as
        // 0x1000.
        TraceStr.AppendFormat(", FileHTemplate=0x{0:x}", this.FileHTemplate.ToInt64());
        TraceStr.Append(System.Environment.NewLine);
        TraceStr.AppendFormat("    NumStreams={0:n0}", this.NumStreams);
        TraceStr.AppendFormat(", HasNonDataStreams={0}", this.HasNonDataStreams);
        // Because several flag names share a value, the text for Flags may show an alias such as
        // UseBackupReadApi instead of ioUseBackupRead.
        TraceStr.AppendFormat(", Flags={0}", this.Flags);
        TraceStr.Append(System.Environment.NewLine);
        TraceStr.AppendFormat("    TempName={0}", this.TempName);
        TraceStr.Append(System.Environment.NewLine);
        // FileName is dereferenced without a null check, so it must be set before tracing;
        // DeltaPath and FileRequest2 are optional and printed only when present.
        TraceStr.AppendFormat("    FileName.FullPath={0}", this.FileName.FullPath);
        if (this.DeltaPath != null)
        {
            TraceStr.Append(System.Environment.NewLine);
            TraceStr.AppendFormat("    DeltaPath.FullPath={0}", this.DeltaPath.FullPath);
        }

        if (this.FileRequest2 != null)
        {
            TraceStr.AppendFormat(System.Environment.NewLine);
            // The second request is traced with its default indent of 0 and no security decoding.
            TraceStr.Append(this.FileRequest2.ToString());
        }

        return TraceStr.ToString();
    }

    /// <summary>
    /// Bit flags that describe how the copy is done and record what happened; several may be set
    /// together.
    /// </summary>
    /// <summary>
    /// The kinds of storage an ActionPath.StorageType holds (the values of MFTEnums.StorageTypes).
    /// </summary>
    public enum MELRADEX_File_Storage_Types
    {
        /// <summary>
        /// Values come from ElvaVo.MFTEnums.StorageTypes, so the numbers match it.
        /// </summary>
        FOLDER = ElvaVo.MFTEnums.StorageTypes.WindowsFileSystem,
        AZURE_BLOB = ElvaVo.MFTEnums.StorageTypes.AzureBlob,
        AMAZON_S3_OBJECT = ElvaVo.MFTEnums.StorageTypes.Amazon
    }

    [System.Flags]
    public enum MELRADEX_File_Request_Flags
    {
        None = 0,
        /// <summary>
        /// Each io name is one bit from 0x1 to 0x8000000, so the flags combine with | and are
        /// tested with &amp; or HasFlag.
        /// </summary>
        ioUseBackupRead = 0x1,
        ioUseBackupWrite = 0x2,
        ioStreamsSupport = 0x4,

        // Obsolete
        ioEAStreams = 0x8,

        // Not implemented
        ioRunningCRC = 0x10,
        ioBackupCopySaved = 0x20,
        ioFolderCreated = 0x40,
        ioEFSFormat = 0x80,
        ioDelta = 0x100,
        ioCreateTemp = 0x200,
        ioSparseFile = 0x400,
        ioBackupSecurity = 0x800,
        ioRestoreSecurity = 0x1000,
        ioArchSecurity = 0x2000,
        ioCopySecurity = 0x4000,
        ioDeltaAltName = 0x8000,
        ioCompare = 0x10000,
        ioUseVSSDriver = 0x20000,
        ioPreserveFile = 0x40000,
        ioFileChanged = 0x80000,
        ioDeleteFail = 0x100000,
        ioVerifyAddFail = 0x200000,
        ioUseTmpSubfolder = 0x400000,
        ioExistingFound = 0x800000,
        ioBackupReadNotSupported = 0x1000000,
        ioDeltaForce = 0x2000000,
        ioUsedOpenFile = 0x04000000,
        ioUsedOldSnapshot = 0x8000000,

        // States the agent's file I/O keeps (the last free bits).
        WasHidden = 0x10000000,
        UseOverlappedIO = 0x20000000,
        UseSPIRecover = 0x40000000,
        /// <summary>
        /// The top bit needs unchecked because 0x80000000 exceeds int.MaxValue; as an int the value
        /// is negative (int.MinValue).
        /// </summary>
        SPI_RefreshAttr = unchecked((int)0x80000000),

        // Other names the agent uses for the same bits.
        UseBackupReadApi = ioUseBackupRead,
        UseBackupWriteApi = ioUseBackupWrite,
        AllStreams = ioStreamsSupport,
        UseSPIHash = ioRunningCRC,
        MovedToBackup = ioBackupCopySaved,
        SPICopied_Dest_Prime_Folder = ioFolderCreated,
        EncryptedFileFormat = ioEFSFormat,
        UseRDC = ioDelta,
        CopyToTempFileName = ioCreateTemp,
        SparseFile = ioSparseFile,
        SpiBackup_s = ioBackupSecurity,
        SpiRestore_s = ioRestoreSecurity,
        CopySecurity = ioCopySecurity,
        UseDeltaPath = ioDeltaAltName,
        UseVssSnapshot = ioUseVSSDriver,
        PreserveDestinationOnFailure = ioPreserveFile,
        VerifyFileUnchanged = ioFileChanged,
        FileCouldNotBeDeleted = ioDeleteFail,
        /// <summary>
        /// FileAlreadyExistsWhenNotExpected and SPIDestNotCopiedOverExistingFile are the same bit,
        /// 0x800000, so setting either one makes both test true.
        /// </summary>
        FileAlreadyExistsWhenNotExpected = ioExistingFound,
        OpenedWithoutBackupReadApi = ioBackupReadNotSupported,
        SPIDestNotCopiedOverExistingFile = ioExistingFound,
        OptCheckTempReplaceOnError = ioUseTmpSubfolder,
        ReuseDataFromFileOnDisk = ioDeltaForce,
        UseOpenNew = ioUsedOpenFile,
        ResetSnapshotTimer = ioUsedOldSnapshot,

        // The agent tests these on the second request's flags (MELRADEXFileRequest2.Flags), so
        // they carry those bits.
        SPIPreserveCreationTime = (int)MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.ioReq2_SetCreateDate,
        SPIForceCopyoverDest = (int)MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.ioReq2_ReplaceFile,
        SPICreateShortcut = (int)MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.SPICreateShortcut,
        SPI_Destination_overlays_source = (int)MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.SPI_Destination_overlays_source,
            /// <summary>
            /// CopyStreamHeaders, CopyStreamData and MELRADEX_RENAMED_BACKUP_FILE reuse 0x4000000,
            /// 0x8000000 and 0x10000000, the same bits as UseOpenNew, ResetSnapshotTimer and
            /// WasHidden.
            /// </summary>
            CopyStreamHeaders = ioUsedOpenFile,
            CopyStreamData = ioUsedOldSnapshot,
            MELRADEX_RENAMED_BACKUP_FILE = WasHidden,
        }
}

[DataContract]
public class MELRADEXFileRequest2
{
    /// <summary>
    /// Backing fields for the four clamped FILETIME properties; the other time, BkupFileCreateDate,
    /// is stored without clamping.
    /// </summary>
    private long _CurLastWriteTime;

    private long _NewCreationTime;

    private long _NewLastAccessTime;

    private long _NewLastWriteTime;

    [DataMember(Order = 1)]
    public long CurLastWriteTime
    {
        get => this._CurLastWriteTime;
        set
        {
            // Zero is kept as the unset marker, a nonzero value below MinFileTime is raised to it,
            // and a value above MaxFileTime is lowered to it. The same rule guards the three
            // New*Time setters below, and it also runs on deserialization, because the DataMember
            // is the property.
            if (value != 0L && value < MELRADEXBase.MinFileTime)
            {
                value = MELRADEXBase.MinFileTime;
            }
            else if (value > MELRADEXBase.MaxFileTime)
            {
                value = MELRADEXBase.MaxFileTime;
            }

            this._CurLastWriteTime = value;
        }
    }

    public System.DateTime CurModificationDate
    {
        get
        {
            // 0 maps to DBDateZero; any other value becomes a DateTime of Kind Utc through
            // FromFileTimeUtc.
            if (this.CurLastWriteTime == 0L)
            {
                return MELRADEXBase.DBDateZero;
            }

            return System.DateTime.FromFileTimeUtc(this.CurLastWriteTime);
        }
        set
        {
            // DBDateZero maps back to 0, compared by ticks only. Other dates go through
            // ToFileTimeUtc, which converts a Local date to UTC and takes Unspecified or Utc ticks
            // as they are, and then through the clamping setter.
            if (value == MELRADEXBase.DBDateZero)
            {
                this.CurLastWriteTime = 0L;
            }
            else
            {
                this.CurLastWriteTime = value.ToFileTimeUtc();
            }
        }
    }

    [DataMember(Order = 2)] public WinAPIs.FileAttributes CurAttributes { get; set; }

    public System.IO.FileAttributes CurIOAttributes
    {
        // Views CurAttributes as System.IO.FileAttributes through a plain numeric cast in both
        // directions.
        get => (System.IO.FileAttributes)this.CurAttributes;
        set => this.CurAttributes = (WinAPIs.FileAttributes)value;
    }

    [DataMember(Order = 4)] public long CurFileSize { get; set; }

    [DataMember(Order = 5)]
    public long NewCreationTime
    {
        get => this._NewCreationTime;
        set
        {
            if (value != 0L && value < MELRADEXBase.MinFileTime)
            {
                value = MELRADEXBase.MinFileTime;
            }
            else if (value > MELRADEXBase.MaxFileTime)
            {
                value = MELRADEXBase.MaxFileTime;
            }

            this._NewCreationTime = value;
        }
    }

    public System.DateTime NewCreateDate
    {
        get
        {
            // Same 0 and DBDateZero mapping as CurModificationDate, over NewCreationTime.
            if (this.NewCreationTime == 0L)
            {
                return MELRADEXBase.DBDateZero;
            }

            return System.DateTime.FromFileTimeUtc(this.NewCreationTime);
        }
        set
        {
            if (value == MELRADEXBase.DBDateZero)
            {
                this.NewCreationTime = 0L;
            }
            else
            {
                this.NewCreationTime = value.ToFileTimeUtc();
            }
        }
    }

    [DataMember(Order = 6)]
    public long NewLastAccessTime
    {
        get => this._NewLastAccessTime;
        set
        {
            if (value != 0L && value < MELRADEXBase.MinFileTime)
            {
                value = MELRADEXBase.MinFileTime;
            }
            else if (value > MELRADEXBase.MaxFileTime)
            {
                value = MELRADEXBase.MaxFileTime;
            }

            this._NewLastAccessTime = value;
        }
    }

    public System.DateTime NewLastAccessDate
    {
        get
        {
            if (this.NewLastAccessTime == 0L)
            {
                return MELRADEXBase.DBDateZero;
            }

            return System.DateTime.FromFileTimeUtc(this.NewLastAccessTime);
        }
        set
        {
            if (value == MELRADEXBase.DBDateZero)
            {
                this.NewLastAccessTime = 0L;
            }
            else
            {
                this.NewLastAccessTime = value.ToFileTimeUtc();
            }
        }
    }

    [DataMember(Order = 7)]
    public long NewLastWriteTime
    {
        get => this._NewLastWriteTime;
        set
        {
            if (value != 0L && value < MELRADEXBase.MinFileTime)
            {
                value = MELRADEXBase.MinFileTime;
            }
            else if (value > MELRADEXBase.MaxFileTime)
            {
                value = MELRADEXBase.MaxFileTime;
            }

            this._NewLastWriteTime = value;
        }
    }

    public System.DateTime NewModificationDate
    {
        get
        {
            if (this.NewLastWriteTime == 0L)
            {
                return MELRADEXBase.DBDateZero;
            }

            return System.DateTime.FromFileTimeUtc(this.NewLastWriteTime);
        }
        set
        {
            if (value == MELRADEXBase.DBDateZero)
            {
                this.NewLastWriteTime = 0L;
            }
            else
            {
                this.NewLastWriteTime = value.ToFileTimeUtc();
            }
        }
    }

    [DataMember(Order = 8)] public long NewFileSize { get; set; }

    [DataMember(Order = 9)] public WinAPIs.FileAttributes NewAttributes { get; set; }

    public System.IO.FileAttributes NewIOAttributes
    {
        get => (System.IO.FileAttributes)this.NewAttributes;
        set => this.NewAttributes = (WinAPIs.FileAttributes)value;
    }

    /// <summary>
    /// Raw security descriptor bytes; null and empty both mean none, and Clone gives the copy its
    /// own array.
    /// </summary>
    [DataMember(Order = 11)] public byte[] SecurityDescriptor { get; set; }

    [DataMember(Order = 12)] public WinAPIs.SECURITY_INFORMATION SecInfo { get; set; }

    [DataMember(Order = 13)] public MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags SecFlags { get; set; }

    [DataMember(Order = 14)] public int NetType { get; set; }

    [DataMember(Order = 15)] public MELRADEX_File_Request_Flags2 Flags { get; set; }

    /// <summary>
    /// Held as a FILETIME long like the others but without clamping; BackupCreateDate maps it to
    /// and from DateTime the same way.
    /// </summary>
    [DataMember(Order = 16)] public long BkupFileCreateDate { get; set; }

    public System.DateTime BackupCreateDate
    {
        get
        {
            if (this.BkupFileCreateDate == 0L)
            {
                return MELRADEXBase.DBDateZero;
            }

            return System.DateTime.FromFileTimeUtc(this.BkupFileCreateDate);
        }
        set
        {
            if (value == MELRADEXBase.DBDateZero)
            {
                this.BkupFileCreateDate = 0L;
            }
            else
            {
                this.BkupFileCreateDate = value.ToFileTimeUtc();
            }
        }
    }

    [DataMember(Order = 17)] public long CurInstanceId { get; set; }

    /// <summary>
    /// Starts at DBDateZero for an instance created with new.
    /// </summary>
    private System.DateTime _NewEventDate = MELRADEXBase.DBDateZero;

    [DataMember(Order = 18)]
    public System.DateTime NewEventDate
    {
        get => this._NewEventDate;
        // SpecifyKind keeps the ticks and drops only the Kind, so a UTC or local time is stored as
        // the same clock reading with Unspecified kind; no time-zone conversion happens.
        set => this._NewEventDate = System.DateTime.SpecifyKind(value, DateTimeKind.Unspecified);
    }

    [System.Flags]
    public enum MELRADEX_File_Request_Flags2
    {
        None = 0,
        ioReq2_ReplaceFile = 0x1,
        ioReq2_DeleteOld = 0x2,
        ioReq2_OpenFile = 0x4,
        ioReq2_AdvOpenFile = 0x8,
        ioReq2_SrcArchive = 0x10,
        ioReq2_LockDest = 0x20,
        ioReq2_SetCreateDate = 0x40,
        ioReq2_UseReplacedSecur = 0x80,
        ioReq2_ForceClose = 0x100,
        ioReq2_VerifyAdd = 0x200,
        ioReq2_SrcAccessDate = 0x400,
        ioReq2_NoOpenVerify = 0x800,
        ioReq2_NTFSCompressUseSrc = 0x1000,
        ioReq2_NTFSCompressAlways = 0x2000,
        ioReq2_NTFSCompressInherit = 0x4000,
        ioReq2_NTFSCompressNever = 0x8000,
        ioReq2_CreateFolders = 0x10000,
        ioReq2_InheritIndexing = 0x20000,
        SPICreateShortcut = 0x40000,
        SPI_Destination_overlays_source = 0x80000,
        UseVssSnapshot = 0x100000,
            /// <summary>
            /// Names from here on either repeat an earlier bit (Overwrite,
            /// MELRADEX_Overwrite_Always and MELRADEX_Always_Replace all equal 0x1) or take the
            /// bits from 0x200000 up to 0x20000000.
            /// </summary>
            Overwrite = ioReq2_ReplaceFile,
            MELRADEX_Overwrite_Always = ioReq2_ReplaceFile,
            MELRADEX_Always_Replace = ioReq2_ReplaceFile,
            Existing = ioReq2_OpenFile,
            MELRADEX_Force_Close = ioReq2_ForceClose,
            MELRADEX_SET_ACCESS_TIME = ioReq2_SrcAccessDate,
            MELRADEX_COPY_COMPRESSION = ioReq2_NTFSCompressUseSrc,
            MELRADEX_SET_COMPRESSED = ioReq2_NTFSCompressAlways,
            MELRADEX_SETDESTROOTCOMPRESSED = ioReq2_NTFSCompressInherit,
            MELRADEX_CLEAR_COMPRESSED = ioReq2_NTFSCompressNever,
            AllowUseVssSnapShot = UseVssSnapshot,
            SkipFileChecks = ioReq2_NoOpenVerify,
            VerifyOverwriteFileUnchanged = ioReq2_VerifyAdd,
            MELRADEX_SET_SECURITY = ioReq2_UseReplacedSecur,
            RestoreSecurityDescriptor = ioReq2_UseReplacedSecur,
            CreateNew = 0x200000,
            OpenForReadShared = 0x400000,
            OpenHiddenOrSystem = 0x800000,
            InUseAllowSharing = 0x1000000,
            BackupSecurityDescriptor = 0x2000000,
            CopySecurity = 0x4000000,
            UseDeltaPath = 0x8000000,
            MELRADEX_CLEAR_ARCHIVE = 0x10000000,
            MELRADEX_BYPASS_COMPRESSION = 0x20000000,
        }

    /// <summary>
    /// Default trace, with no indent and no decoding of the security descriptor.
    /// </summary>
    public override string ToString() => this.ToString(0, MELRADEXEnums.LogDetailLevels.None);

    public string ToString(int Indent, MELRADEXEnums.LogDetailLevels DetailLevel = MELRADEXEnums.LogDetailLevels.None)
    {
        var TraceStr = default(string);
        var IndentStr = "";
        if (Indent > 0)
        {
            // Indent is a count of spaces, and zero or negative means none. Every line of the
            // block starts with it, including the four-space continuation lines.
            IndentStr = new String(' ', Indent);
        }

        // Placeholders 13 and 14 (CurInstanceId and NewEventDate) appear in the text before later
        // indices but are the last two arguments. FFF prints milliseconds with trailing zeros
        // dropped, so 12:00:00.500 shows as 12:00:00.5, and an exact second shows no fraction.
        TraceStr = string.Format(
            IndentStr +
            "MELRADEXFileRequest2 CurModificationDate={0:yyyy-MM-dd HH:mm:ss.FFF}, CurIOAttributes={1}" +
            System.Environment.NewLine + IndentStr +
            "    CurFileSize={2:n0}, CurInstanceId={13:n0}, NewCreateDate={3:yyyy-MM-dd HH:mm:ss.FFF}" +
            System.Environment.NewLine + IndentStr +
            "    NewModificationDate={4:yyyy-MM-dd HH:mm:ss.FFF}, NewLastAccessDate={5:yyyy-MM-dd HH:mm:ss}, NewFileSize={6:n0}" +
            System.Environment.NewLine + IndentStr +
            "    NewIOAttributes={7}, NewEventDate={14:yyyy-MM-dd HH:mm:ss}" + System.Environment.NewLine + IndentStr +
            "    SecInfo={8}, SecFlags={9}, NetType={10}" + System.Environment.NewLine + IndentStr +
            "    Flags={11}" + System.Environment.NewLine + IndentStr +
            "    BackupCreateDate={12:yyyy-MM-dd HH:mm:ss}", this.CurModificationDate, this.CurIOAttributes.ToString(),
            this.CurFileSize, this.NewCreateDate, this.NewModificationDate, this.NewLastAccessDate, this.NewFileSize,
            this.NewIOAttributes.ToString(), this.SecInfo.ToString(), this.SecFlags.ToString(), this.NetType.ToString(),
            this.Flags.ToString(), this.BackupCreateDate, this.CurInstanceId, this.NewEventDate);
        TraceStr += System.Environment.NewLine;
        // There are three outcomes: Nothing for a null or empty descriptor, a full decoded listing
        // when DetailLevel has the FileSecurity flag, and otherwise just the byte length.
        if (this.SecurityDescriptor == null || this.SecurityDescriptor.Length == 0)
        {
            TraceStr = TraceStr + IndentStr + "    SecurityDescriptor=Nothing";
        }
        else if (DetailLevel.HasFlag(MELRADEXEnums.LogDetailLevels.FileSecurity))
        {
            // The bytes are parsed as a non-container, non-directory-service descriptor starting
            // at offset 0, and the listing is indented four spaces more than this object's own
            // lines.
            var xSecDesc = new System.Security.AccessControl.CommonSecurityDescriptor(false, false,
                this.SecurityDescriptor, 0);
            TraceStr += MELRADEXSecurityDescriptor.TraceSecurityDescriptor(xSecDesc, Indent + 4);
        }
        else
        {
            TraceStr = TraceStr + IndentStr + string.Format("    SecurityDescriptor.Length={0:n0}",
                                                this.SecurityDescriptor.Length);
        }

        return TraceStr;
    }

    public MELRADEXFileRequest2 Clone()
    {
        var ClonedRequest = default(MELRADEXFileRequest2);
        // MemberwiseClone already copies every value field, including the backing time fields;
        // only the descriptor array would be shared, so it is copied into a new array of the same
        // length.
        ClonedRequest = (MELRADEXFileRequest2)this.MemberwiseClone();
        if (this.SecurityDescriptor != null)
        {
            ClonedRequest.SecurityDescriptor = new byte[this.SecurityDescriptor.Length];
            System.Array.Copy(this.SecurityDescriptor, ClonedRequest.SecurityDescriptor, this.SecurityDescriptor.Length);
        }

        return ClonedRequest;
    }
}
