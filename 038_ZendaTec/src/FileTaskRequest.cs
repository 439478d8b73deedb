using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using ElvaVo;
using LandaRia;
using VelvaTec;
using System.Text;
using System.Threading;

#pragma warning disable 1591

namespace ZendaTec
{
    /// <summary>
    /// The FileTaskRequest object is built off information stored in the database (from an response table in this case),
    /// and reflects 1 agent action that it needs to perform (ie, delete file, rename file, copy file, etc)
    /// </summary>
    [DataContract()]
#pragma warning disable 612
    [KnownType(typeof(MELRADEXFindData))]
    [KnownType(typeof(ServerInfo))]
    [KnownType(typeof(MELRADEXPathRequest))]
    [KnownType(typeof(MELRADEXFileUtility))]
    [KnownType(typeof(FileBuffer))]
    [KnownType(typeof(MELRADEXVolumeInfoData))]
#pragma warning restore 612
    [KnownType(typeof(DeltaRequest))]
    public class FileTaskRequest
    {
        /// <remarks>
        /// This is used to order records on the FTRQueue based on the WhenCreated,
        /// because I wasn't able to get the queue time resolution below 15ms in
        /// the W7 kernel. Queue insertions are handled on 1 thread. 
        /// It's guaranteed to be unique, as long as the service is running.
        /// </remarks>
        public static long s_RequestOrder;

        /// <summary>
        /// Unique identifier for this request
        /// </summary>
        [DataMember(Order = 1)]
        public Guid RequestId { get; set; }

        /// <summary>
        /// Used to track requests that are split into Block or FindData responses
        /// </summary>
        [DataMember(Order = 2)]
        public Guid ParentRequestId { get; set; }

        /// <summary>
        /// Job identifier for this operational request.
        /// </summary>
        [DataMember(Order = 3)]
        public Guid JobId { get; set; }

        /// <summary>
        /// Job identifier for job state lookups
        /// </summary>
        [DataMember(Order = 4)]
        public string JobDisplayId { get; set; }

        /// <summary>
        /// File task that created this request (may be different JobId)
        /// </summary>
        [DataMember(Order = 5)]
        public Guid OriginFileTaskId { get; set; }

        /// <summary>
        /// File task that will be based on the results of this request
        /// </summary>
        [DataMember(Order = 6)]
        public Guid DestinationFileTaskId { get; set; }

        DateTime _WhenToProcess;
        /// <summary>
        /// DateTime to Process
        /// </summary>
        [DataMember(Order = 7, IsRequired = true)]
        public DateTime WhenToProcess
        {
            // Reading this property has a side effect. An unset value, at or below DBDateZero, is
            // replaced by the current UTC time on first read and kept from then on. Two reads of a
            // fresh request return the same value.
            get
            {
                if (_WhenToProcess <= MELRADEXBase.DBDateZero)
                {
                    // The kind is forced to Unspecified so that serialization and database round
                    // trips do not shift the value by the local offset.
                    _WhenToProcess = DateTime.SpecifyKind(DateTime.UtcNow, DateTimeKind.Unspecified);
                }
                return _WhenToProcess;
            }
            // Every assigned value is re-tagged Unspecified without conversion. A local-time value
            // keeps its clock digits and loses its kind.
            set { _WhenToProcess = DateTime.SpecifyKind(value, DateTimeKind.Unspecified); }
        }

        /// <summary>
        /// Forward action requested
        /// </summary>
        [DataMember(Order = 8)]
        public ActionRequests FileAction { get; set; }

        /// <summary>
        /// Forward action requested
        /// </summary>
        [DataMember(Order = 9)]
        public ActionRequests ForwardedFileAction { get; set; }

        /// <summary>
        /// It's a folder that's being queued, tells agents to create if doesn't exist
        /// also tells the queue processor the difference between a timebased requeue and a a queued folder
        /// not sure this is still required
        /// </summary>
        [DataMember(Order = 10)]
        public bool IsFolder { get; set; }

        /// <summary>
        /// omitted rootpath
        /// </summary>
        [DataMember(Order = 11)]
        public string Subfolder { get; set; }

        /// <summary>
        /// Usually used to determine the primary data source (when the list of paths
        /// is specified by the sender
        /// </summary>
        [DataMember(Order = 12, IsRequired = true)]
        public int SourcePathIdx { get; set; }

        /// <summary>
        /// the number of times this request has been applied (allows for any file copy errors plus 1)
        /// </summary>
        [DataMember(Order = 13)]
        public int FileRetriesAttempted { get; set; }

        /// <summary>
        /// the number of times this request has been applied (allows for busy files plus 1)
        /// </summary>
        [DataMember(Order = 14)]
        public int OpenRetriesAttempted { get; set; }

#pragma warning disable 612
        /// <summary>
        /// The Order values fix each member's position in the serialized contract. Gaps such as 46,
        /// 47 and 52 are left unused. Reusing or renumbering them would make old and new peers read
        /// fields wrongly.
        /// </summary>
        [DataMember(Order = 15)]
        public MELRADEXExceptionData exData { get; set; }
#pragma warning restore 612

        /// <summary>
        /// Time the request was originally queued to the service
        /// </summary>
        DateTime _TaskQueueTime;
        [DataMember(Order = 16, IsRequired = true)]
        public DateTime TaskQueueTime
        {
            get { return _TaskQueueTime; }
            // As with the other time properties, only the kind is changed; the ticks are stored
            // unchanged.
            set { _TaskQueueTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified); }
        }

        [Flags()]
        public enum FileTaskFlags { None = 0, HashSourceMD5 = RequestFlags.HashSHA256Crypto, HashTargetMD5 = RequestFlags.HashSHA512Crypto, DoNotUseEncrypt = 0x1 }
        [Flags]
        public enum RequestFlags
        {
            None = 0,

            /// <summary>
            /// For Copy Actions with FindData, controls the compare performed
            /// </summary>
            CompareOneCRC =  0x00000001,

            /// <summary>
            /// For Copy Actions with FindData, controls the compare performed
            /// </summary>
            CompareBytes  =  0x00000002,

            /// <summary>
            /// transmit the requestid in the block header
            /// </summary>
            TransmitTaskIdHeader  =  0x00000004,

            /// <summary>
            /// internal use - original task has been requeued for retry, but shouldn't auto induce a refresh
            /// </summary>
            TransmitTaskIdRHeader  =  0x00000008,

            /// <summary>
            /// should the copy use resumes or always start from the beginning of the file
            /// </summary>
            IgnoreFileResumes  =  0x00000010,

            /// <summary>
            /// it will establish a findfirstfile etc before it's copied
            /// </summary>
            FolderScan =  0x00000020,

            /// <summary>
            /// does not going into the change log
            /// </summary>
            DoNotLogAction  =  0x00000040,

            /// <summary>
            /// Copy the $REPARSE_POINT stream
            /// used for Single Instance Stream transformations
            /// </summary>
            CopyReparseStream  =  0x00000080,

            /// <summary>
            /// Service has an Open File Handle to the fileobject, possibly not a
            /// service locked file either - stopsfile delete
            /// </summary>
            FileLockHeld  =  0x00000100,

            /// <summary>
            /// Signals caller that they might see events for this fRN
            /// causes an automatic file lock to be applied
            /// </summary>
            MultiChanges  =  0x00000200,

            /// <summary>
            /// the event was seen once before and the full path had not been created,
            /// check to see if fullname is set before retrying
            /// </summary>
            RetryFileEvent  =  0x00000400,

            /// <summary>
            /// copy was initiated when file was locked, need to scan when unlocked
            /// </summary>
            CopyWhileLocked  =  0x00000800,

            /// <summary>
            /// Busy/Locked file request split to waiting busy file task + finddata copy task
            /// </summary>
            RequestWasSplit  =  0x00001000,

            /// <summary>
            /// a OneOff or user added request is being re-queued so the original request
            /// order will be preserved
            /// </summary>
            PreserveRequestOrder  =  0x00002000,

            /// <summary>
            /// this can be set when queue pathscan is set, but pathpairs are filtered
            /// No harm just turning off so the queue stats are accurate
            /// </summary>
            PathDroppedDuringProcessing  =  0x00004000,

            /// <summary>
            /// Delete the MELRADEXReplicate.tmp files when closing destination file
            /// </summary>
            DeleteTempFilesOnClose  =  0x00008000,

            /// <summary>
            /// when the source directory gets deleted before the backup is complete or
            /// the user updates the backup configuration tables during long backup
            /// </summary>
            DoNotForceStateScan  =  0x00010000,

            //continues with ScnRsn values

            ScanReasonFlags =  0x00FF0000,
            /// <summary>
            /// Scan reasons are not separate bits. They are 8-bit codes held in the ScanReasonFlags
            /// mask (bits 16 to 23). Read them with Flags &amp; ScanReasonFlags and compare for
            /// equality. For example, 0x000A0000 is JobChanged, while testing with HasFlag would
            /// also match other codes sharing its bits.
            /// </summary>
            ScanReason_ArchiveThin  =  0x00010000,
            /// <summary>
            /// NoJournal (0x00020000) and ArchiveThin (0x00010000) OR together to 0x00030000, which
            /// equals RetryPathTooLong. Set only one reason code at a time.
            /// </summary>
            ScanReason_NoJournal  =  0x00020000,
            ScanReason_RetryPathTooLong =  0x00030000,
            ScanReason_AgentOptimize =  0x00040000,
            ScanReason_RenameUnMon =  0x00050000,
            ScanReason_RenameFail =  0x00060000,
            ScanReason_Rules =  0x00070000,
            ScanReason_Requested =  0x00080000,
            ScanReason_FirstUse =  0x00090000,
            ScanReason_JobChanged =  0x000A0000,
            ScanReason_NotEnoughHistory =  0x000B0000,
            ScanReason_FRNNotFound =  0x000C0000,
            ScanReason_VolChanged =  0x000D0000,
            ScanReason_Retry =  0x000E0000,
            ScanReason_AttemptFolderDelete = 0x000F0000,
            ScanReason_FileSizeRetry =  0x00100000,
            ScanReason_Requeue =  0x00110000,
            ScanReason_TruncateDelete =  0x00120000,
            ScanReason_OpenRetry =  0x00130000,
            ScanReason_Changed =  0x00140000,
            ScanReason_RetryPath =  0x00150000,
            ScanReason_AdvOpenFileRetry =  0x00160000,
            ScanReason_BackupRootThin =  0x00170000,

            /// <summary>
            /// The higher codes sit apart from the sequential run but still lie inside the
            /// ScanReasonFlags mask.
            /// </summary>
            ScanReason_LargeJrnl =  0x00CF0000,
            ScanReason_BadUSN    =  0x00E00000,
            ScanReason_NewJournalId =  0x00F00000, //NTFSJournal.JournalId changed

            /// <summary>
            /// will allow the folder delete to proceed if the directory is empty
            /// </summary>
            AllowFolderDelete  = 0x01000000,

            /// <summary>
            /// prevents agents from posting a response and new request and allows the source process to do something
            /// based on the request.  PathIdx is the reporting path index for the original request  (posted in the
            /// response header).  Stops the agent from filling standard response fields
            /// </summary>
            IsResponse  = 0x02000000,

            /// <summary>
            ///file copies aren't sent until the eof dir action is sent
            /// </summary>
            DelayFileCopies  =  0x04000000,

            /// <summary>
            /// Creates SHA512 encription for Result file hash
            /// Can be encrypted with other Hash crips
            /// Server will convert to Base64
            /// </summary>
            HashSHA512Crypto  = 0x08000000,

            /// <summary>
            /// This request is for a backup file
            /// </summary>
            ForBackupFile     = 0x20000000,
            /// <summary>
            /// Creates SHA256 encription for Result file hash
            /// Can be encrypted with other Hash crips.  Only one hash can be used at a time.
            /// Server will convert to Base64
            /// </summary>
            HashSHA256Crypto = 0x10000000,

            /// <summary>
            /// The SymKey / Kio variable contains a passphrase that must be in base64 format
            /// with 64 bytes for AES256 or 32 bytes for AES128 once decoded
            /// Used to set server controlled keys (symmetric only)
            /// </summary>
            SymKeyForDecryt = 0x40000000,

            /// <summary>
            /// Bit 31 needs unchecked because the enum's underlying type is int, so this member is
            /// negative as a number.
            /// </summary>
            ForArchiveThin = unchecked((int)0x80000000),

            // Other names the task queue uses for the same bits. (LockGranted, MonitorBasisCopy,
            // MonitorContinue and NoMerge are in RequestFlags2: no bit is free here.)
            NoFlag = None,
            FileLockHeldFwkSvr = FileLockHeld,
            DelayFileCopy = DelayFileCopies
        }

        /// <summary>
        /// Bits combine freely except the scan reason range, which holds one code. See
        /// ScanReasonFlags.
        /// </summary>
        [DataMember(Order = 17)]
        public RequestFlags Flags { get; set; }

        [DataMember(Order = 18)]
        public int AgentCompressLevel { get; set; }

        /// <summary>
        /// Pathidx was an FTP path on a copy or delete, so it wasn't shared locked
        /// </summary>
        [DataMember(Order = 19)]
        public bool HasFtpActionPath { get; set; }

        /// <summary>
        /// Files copies require a specific priority, and this is can be escalated as
        /// availability and previous retry counts increase
        /// </summary>
        [DataMember(Order = 20)]
        public ThreadPriority ThreadPriority { get; set; }

        /// <summary>
        /// Controls the maximum bandwidth or calculated network resources required to
        /// support the actions of the fileTaskRequest.  Controls the invervalues
        /// for copies and the agents max load for multiple request processing
        /// </summary>
        [DataMember(Order = 21)]
        public int MaxNetLoad { get; set; }

        [DataMember(Order = 22)]
        public int PeakBandwidth { get; set; }

        [DataMember(Order = 23)]
        public int MaxDataBlocksize { get; set; }

        /// <summary>
        /// Number of data bocks sent to this agent
        /// </summary>
        [DataMember(Order = 24)]
        public int BlocksTransmitted { get; set; }

        /// <summary>
        /// Number of actual bytes transmitted - much larger at 64KB blocks - on
        /// the order of 5x when app overhead is considered
        /// </summary>
        [DataMember(Order = 25)]
        public long BytesTransmitted { get; set; }

        /// <summary>
        /// Number of actual bytes copied (as seen by agent/receiver)
        /// </summary>
        [DataMember(Order = 26)]
        public long BytesCopied { get; set; }

        /// <summary>
        /// Number of seconds spent copying the file (or sending the zero length for now)
        /// </summary>
        [DataMember(Order = 27)]
        public double TransmissionTime { get; set; }

        [DataMember(Order = 28)]
        public string ComServiceAccessName { get; set; }

        [DataMember(Order = 29)]
        public string OriginServiceAccessName { get; set; }

        /// <summary>
        /// Used in agentControlSvc with Encrypted NetPaths, agent needs the user/pwd
        /// </summary>
        [DataMember(Order = 30)]
        public string AgentReg1 { get; set; }

        /// <summary>
        /// Used in agentControlSvc with Encrypted NetPaths, agent needs the user/pwd
        /// </summary>
        [DataMember(Order = 31)]
        public string AgentReg2 { get; set; }

        [DataMember(Order = 32)]
        public MELRADEXFileUtility FileUtility { get; set; }
        /// <summary>
        /// Serializable, !MELRADEXMember FindData class used
        /// by the MELRADEXFileUtility class to return FileAttributeInformation
        /// </summary>
        [DataMember(Order = 33)]
        public MELRADEXFindData FindData { get; set; }
        [DataMember(Order = 34)]
        public ServerInfo ServerInfo { get; set; }
        [DataMember(Order = 35)]
        public MELRADEXPathRequest PathRequest { get; set; }
        [DataMember(Order = 36)]
        public MELRADEXVolumeInfoData VolumeInfo { get; set; }
        [DataMember(Order = 37)]
        public FileBuffer Buffer { get; set; }
        [DataMember(Order = 38)]
        public DeltaRequest DeltaRequest { get; set; }

        /// <summary>
        /// This private field is serialized directly, so deserialization bypasses the
        /// PrimaryFileName setter. Neither Flags nor the action path names are adjusted on arrival.
        /// </summary>
        [DataMember(Order = 39)]
        private string _PrimaryFileName = "";

        [Flags()]
        public enum FileActionsFlags
        {
            None = 0,
            HasSubs = 1,
            MultRules = 2,
            Folder = 4,
            RuleParent = 8,
            Actions = 16,
            DontScan = 0x40,
            UnNestDir = 0x80,
            /// <summary>
            //this request was overridden by something higher up, so it doesn't have
            //needs in the QueuedActions table.  It's really just here to override as part of initial queuing
            ///</summary>
            Overridden = 0x1000,

            /// <summary>
            ///setting means skip this one, used for ruleprocessors requirement to create a best-fit rule for the folders
            /// </summary>
            NoRuleApplies = 0x2000,

            /// <summary>
            /// copy operations will create an *.MELRADEXReplicate.tmp file if the source root file
            /// has these attributes set, this is so the Media Companion apps don't try to copy
            /// the files while there being copied
            /// </summary>
            SkipTemporaryFiles = 0x4000,
            SkipHiddenSystemFiles = 0x8000,
            IsRestoreCopyAction = 0x10000,
            UsesUNCConnection = 0x20000,

            /// <summary>
            /// files actions are only created on server for folder requests, so an individual item returned here isn't a folder pair, but it is a folder item below a folder pair
            /// </summary>
            Folder2 = unchecked((int)0x80000000) //(1U << 31)
        }
        [DataMember(Order = 40)]
        public FileActionsFlags FileActnFlags { get; set; }

        /// <summary>
        /// The creation time is serialized as a private field and has no setter. The only ways it
        /// changes are deserialization and MergeUnSerializedMembers.
        /// </summary>
        [DataMember(Order = 41)]
        DateTime m_WhenCreated = DateTime.SpecifyKind(DateTime.UtcNow, DateTimeKind.Unspecified);
        public DateTime WhenCreated {
          get { return m_WhenCreated; }
        }

        /// <summary>
        /// IsRequired means deserialization fails when this member is absent from the incoming
        /// data.
        /// </summary>
        [DataMember(Order = 42, IsRequired = true)]
        public ActionPath[] ActionPaths { get; set; }

        string _ComServerName;
        /// <summary>
        /// The hostname of the server the task will eventually connect to
        /// </summary>
        [DataMember(Order = 43)]
        public string ComServerName
        {
            get { return _ComServerName; }
            // Setting the server name also refreshes the upper-case form used for comparisons and
            // drops the cached ServiceItem. Any service bound to the old name must be resolved
            // again.
            set
            {
                _ComServerName = value;
                if (_ComServerName != null)
                {
                    ComServerNameUpper = _ComServerName.ToUpperInvariant();
                }
                else
                {
                    ComServerNameUpper = null;
                }
                ServiceItem = null;
            }
        }

        [DataMember(Order = 44)]
        public string OriginComServerName {get; set;}

        /// <summary>
        /// This task was received via service Bus (Sender = GUID, ServiceBusCloudServer)
        /// Can be used to determine whether to sent responses direct or through sb
        /// </summary>
        [DataMember(Order = 45)]
        public bool ViaServiceBus { get; set; }

        [DataMember(Order = 48)]
        public long QueuedActionId { get; set; }

        /// <summary>
        /// This value is used to order the request on the queue, in the order re-queued or retried due to copy errors
        /// </summary>
        [DataMember(Order = 49)]
        public long RequestOrder { get; set; }

        [DataMember(Order = 50)]
        public int OpenRetryDelay { get; set; }

        /// <summary>
        /// FileBuffers > 1 (out of order write blocks), can only be sent via TCP channel
        /// </summary>
        [DataMember(Order = 51)]
        public List<FileBuffer> FileBuffers { get; set; }

        /// <summary>
        /// This value is set by the server or userconfig when the file task requests might
        /// travel between hubs as actual files.  Setting this value allows the queueing
        /// servers in-route to stamp the subnet address.
        /// </summary>
        [DataMember(Order = 53)]
        public string HubServerName { get; set; }

        /// <summary>
        /// The key (must be base64 formatted string)
        /// IF using SymKeyForDecrypt, use the Kio field for the initial Vector
        /// </summary>
        [DataMember(Order = 54)]
        public string SymKey { get; set; }

        /// <summary>
        /// SymKey Values used if decrypt
        /// </summary>
        [DataMember(Order = 55)]
        public SPICryptoLib.SPICrypto.Symmetric.Provider SymKeyType { get; set; } = SPICryptoLib.SPICrypto.Symmetric.Provider.Crypto;

        /// <summary>
        /// This value is set by the agent when the file task requests are on the local subnet
        /// as they allow the agents to send the requests via port 54323.
        /// </summary>
        [DataMember(Order = 56)]
        public bool UseUdpTransport { get;set; }
        [Flags()]
        public enum RequestFlags2
        {
            None = 0,
            /// <summary>
            /// Set by the thick client to signal the user to proceed or cancel the request.  This value cascades
            /// to the children (which is a bug) and the Android client have to reset this value
            /// </summary>
            PossibleDuplicate = 0x1,
            ReturnSubfolders = 0x2, //not sent by the server, only by the client
            UseLocalSystemForIO = 0x4, // value for the filetask requets - for the resources

            // Task queue states; RequestFlags has no free bit left for them.
            LockGranted = 0x8,
            MonitorBasisCopy = 0x10,
            MonitorContinue = 0x20,
            NoMerge = 0x40,
            ProcessedSelfGen = 0x80,
            IsGroupSubRequest = 0x100
        }
        [DataMember(Order = 57)]
        public RequestFlags2 Flags2 { get; set; }

        /// <summary>
        /// This allows the agent to send multiple finddata responses without causing a MaxItemsExceeded
        /// exception. The source shouldn't request too many items since they'll all be loaded into memory
        /// on both the agent and the server.
        /// </summary>
        [DataMember(Order = 58)]
        public List<MELRADEXFindData> FindDataList { get; set; }


        #region " not serialized "
        /// <summary>
        /// A fixed estimate used for sizing, not measured from the actual serialized form.
        /// </summary>
        public static int SerializedOverheadSize = 2800; //not measured since Dto conversion to byte[]
        public string ComServerNameUpper { get; set; }

        public DateTime TaskStartTime
        {
            get { return _TaskStartTime; }
            set { _TaskStartTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified); }
        }
        DateTime _TaskStartTime;
        public DateTime TaskFinishTime
        {
            get { return _TaskFinishTime; }
            set { _TaskFinishTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified); }
        }
        DateTime _TaskFinishTime;
        public DateTime JrnlStartTime
        {
            get { return _JrnlStartTime; }
            set { _JrnlStartTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified); }
        }
        DateTime _JrnlStartTime;

        public MELRADEXException ex {get; set;}

        public int OpenRetriesAllowed { get; set; }

        public int FileRetriesAllowed { get; set; }

        /// <summary>
        /// The delay to apply when a file retry is encountered
        /// </summary>
        public int FileRetryDelay {get;set;}

        /// <summary>
        /// StartDeltaCopy counts as a copy only when requested directly. It is not counted when
        /// wrapped in a ForwardRequest.
        /// </summary>
        public bool IsCopyAction
        {
            get
            {
                switch (FileAction)
                {
                    case ActionRequests.Copy:
                    case ActionRequests.Move:
                    case ActionRequests.Compare:
                    case ActionRequests.StartDeltaCopy:
                        return true;
                    case ActionRequests.ForwardRequest:
                        switch (ForwardedFileAction)
                        {
                            case ActionRequests.Copy:
                            case ActionRequests.Move:
                            case ActionRequests.Compare:
                                return true;
                            default:
                                return false;
                        }
                    default:
                        return false;
                }
            }
        }
        DateTime _EventTime;
        public DateTime EventTime 
        { 
            get { return  _EventTime; }
            set { _EventTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified); }
        }
        public int JrnlItemNumber { get; set; }

        public Object JobState {get;set;}

        public Object ServiceItem {get;set;}

        public Guid SourceId {get;set;}

        public string PrimaryFileName
        {
            get { return _PrimaryFileName; }
            set
            {
                _PrimaryFileName = value;
                // A name of "." or one ending in "*" marks a folder scan. Any other name clears
                // the FolderScan flag, so the flag follows the last name assigned.
                if (_PrimaryFileName==".")
                {
                    Flags |= RequestFlags.FolderScan;
                }
                else if (_PrimaryFileName.EndsWith("*"))
                {
                    Flags |= RequestFlags.FolderScan;
                }
                else
                {
                    // Every RequestFlags member except FolderScan is in this mask, so the effect
                    // is to clear FolderScan and keep all other bits. This includes the whole
                    // ScanReasonFlags range. A flag added to the enum later must be added here, or
                    // it will be cleared whenever a plain file name is set.
                    Flags &= (RequestFlags.CompareOneCRC | RequestFlags.CompareBytes | RequestFlags.TransmitTaskIdHeader
                        | RequestFlags.TransmitTaskIdRHeader | RequestFlags.IgnoreFileResumes |RequestFlags.DoNotLogAction
                        | RequestFlags.CopyReparseStream | RequestFlags.FileLockHeld
                        | RequestFlags.MultiChanges | RequestFlags.RetryFileEvent
                        | RequestFlags.CopyWhileLocked | RequestFlags.RequestWasSplit | RequestFlags.PreserveRequestOrder
                        | RequestFlags.PathDroppedDuringProcessing | RequestFlags.DeleteTempFilesOnClose | RequestFlags.ScanReasonFlags
                        | RequestFlags.AllowFolderDelete | RequestFlags.IsResponse | RequestFlags.DelayFileCopies
                        | RequestFlags.HashSHA512Crypto | RequestFlags.HashSHA256Crypto | RequestFlags.ForBackupFile | RequestFlags.SymKeyForDecryt | RequestFlags.ForArchiveThin);
                }
                //reset this since the overridden qSources won't have been to properly set the FolderScan Flag
                foreach (var pPath in ActionPaths)
                {
                    pPath.FileName = _PrimaryFileName;
                }
            }
        }
        public bool IsFolderScan
        {
            get { return ((Flags & RequestFlags.FolderScan) != 0); }
        }

        /// <summary>
        /// The specific index of the action path
        /// </summary>
        public int IdxRel { get; set; }

        /// <summary>
        /// The nodeitemid (for the Json Directory Service TreeId
        /// </summary>
        public string NodeItemId { get; set; }

        /// <summary>
        /// The MonitorItem Id (db row from the rule table)
        /// </summary>
        public int RuleNum { get; set; }

        public MELRADEXEnums.MonitorChangeEvents ChangeEvent { get; set; }
        public MELRADEXEnums.USN_ReasonCodes MonReason { get; set; }
        public MELRADEXBase.EventCategory RetryReason { get; set; }
        public int TriggerPathIdx { get; set; }
        public Guid QID { get; set; }
        public List<String> NodeInUseConflicts { get; set; }
        /// <summary>
        /// Controls the OnQueueScan event to call or not call processor.StartProcessingCurrentQueue (another
        /// worker thread may so this for us on a new queue or subsequent queue requests.
        /// </summary>
        public bool FromQueuedScan { get;set;}

        public Object FileActionsRow { get; set; }

        /// <summary>
        /// initial queue pri order, and then if alloweed retries or any queue pri
        /// order keeps the same request for a retry, retry counts
        /// </summary>
        public short QueuePriority { get; set; } = 100;
        #endregion

        private long _InstanceId;
        static long s_InstanceId;
        /// <summary>
        /// InstanceId is assigned once in the constructors and is not serialized. A deserialized
        /// request, being constructed afresh, gets a new id; a copy made by CloneExact keeps the
        /// source's id, because MemberwiseClone copies the field, while Clone assigns a new one.
        /// </summary>
        internal long InstanceId
        {
            get { return _InstanceId; }
        }

        /// <summary>
        /// The default constructor sets the time fields to DBDateZero and leaves ActionPaths as an
        /// empty array, never null.
        /// </summary>
        public FileTaskRequest()
        {
            TaskQueueTime = MELRADEXBase.DBDateZero;
            SourcePathIdx = -1;
            ActionPaths = new  ActionPath[0];
            OriginFileTaskId = Guid.Empty;
            DestinationFileTaskId = Guid.Empty;
            TriggerPathIdx = -1;
            EventTime = MELRADEXBase.DBDateZero;
            JrnlStartTime = MELRADEXBase.DBDateZero;
            TaskStartTime = MELRADEXBase.DBDateZero;
            TaskFinishTime = MELRADEXBase.DBDateZero;
            // Interlocked keeps ids unique when requests are built on several threads. The counter
            // restarts with the process.
            _InstanceId = Interlocked.Increment(ref s_InstanceId);
        }

        /// <summary>
        /// This constructor fills every slot with a new ActionPath. It does not set TaskQueueTime,
        /// EventTime or the other time fields, so they stay at DateTime's default rather than
        /// DBDateZero.
        /// </summary>
        public FileTaskRequest(int NumPaths)
        {
            SourcePathIdx = -1;
            TriggerPathIdx = -1;
            ActionPaths = new ActionPath[NumPaths];
            OriginFileTaskId = Guid.Empty;
            DestinationFileTaskId = Guid.Empty;
            _InstanceId = Interlocked.Increment(ref s_InstanceId);
            // A NumPaths of zero gives an empty array. A negative value throws when the array is
            // created.
            for ( int idx = 0 ; idx <= ActionPaths.GetUpperBound(0) ; idx ++ )
            {
                ActionPaths[idx] = new ActionPath();
            }
        }

        /// <summary>
        /// ToString Function
        /// </summary>
        public override string ToString()
        {
            return ToString(MELRADEXEnums.LogDetailLevels.None);
        }

        /// <summary>
        /// Convert the FileTaskRequest to an Trace formatted string
        /// </summary>
        /// <param name="DetailLevel"></param>
        /// <returns>Trace-formatted string</returns>
        public string ToString(MELRADEXEnums.LogDetailLevels DetailLevel)
        {
            StringBuilder sb = new StringBuilder(4096);
            sb.Append("FileTaskRequest ");
            sb.Append("FileAction=");
            sb.Append(FileAction.ToString());
            sb.Append(", ForwardedFileAction=");
            sb.Append(ForwardedFileAction.ToString());
            sb.AppendFormat(", ViaServiceBus={0}", ViaServiceBus);
            // Measuring the serialized size serializes the whole request, so this tracing switch
            // adds that cost to every ToString call.
            if (SharedHelper.TraceSerializedSizes)
            {
                sb.AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize(this));
            }
            sb.Append(Environment.NewLine);
            sb.AppendFormat("    IdxRel={0:n0}", IdxRel);
            sb.Append(", Subfolder=");
            sb.Append(Subfolder);
            sb.Append(", PrimaryFileName=");
            sb.Append(PrimaryFileName);
            sb.Append(Environment.NewLine);
            sb.Append("    IsFolder=");
            sb.Append(IsFolder.ToString());
            
            sb.Append(", NodeItemId=");
            sb.Append(NodeItemId);
            sb.Append(", AgentCompressLevel=");
            sb.Append(AgentCompressLevel.ToString());
            sb.Append(", HasFtpActionPath=");
            sb.Append(HasFtpActionPath.ToString());
            sb.AppendFormat(", JrnlItemNumber={0}", JrnlItemNumber);
            sb.Append(Environment.NewLine);
            sb.Append("    ChangeEvent=");
            sb.Append(ChangeEvent.ToString());
            
            sb.Append(", MonReason=");
            sb.Append(MonReason.ToString());
            sb.Append(", TriggerPathIdx=");
            sb.Append(TriggerPathIdx);
            sb.Append(", QID=");
            sb.Append(QID.ToString());
            sb.Append(", FromQueuedScan=");
            sb.Append(FromQueuedScan.ToString());
            if (NodeInUseConflicts != null)
            {
                foreach (var c in NodeInUseConflicts)
                {
                    sb.Append(Environment.NewLine);
                    sb.AppendFormat("    NodeInUseConflict={0}", c);
                }
            }
            sb.Append(Environment.NewLine);
            sb.AppendFormat("    FileRetriesAllowed={0:n0}", FileRetriesAllowed);
            sb.AppendFormat(", FileRetriesAttempted={0:n0}", FileRetriesAttempted);
            sb.AppendFormat(", FileRetryDelay={0:n0}", FileRetryDelay);
            sb.AppendFormat(", OpenRetriesAllowed={0:n0}", OpenRetriesAllowed);
            sb.AppendFormat(", OpenRetriesAttempted={0:n0}", OpenRetriesAttempted);
            sb.AppendFormat(", OpenRetryDelay={0:n0}", OpenRetryDelay);
            sb.Append(Environment.NewLine);
            sb.AppendFormat("    RequestOrder={0:n0}", RequestOrder);
            sb.AppendFormat(", RetryReason={0}", RetryReason);
            sb.Append(", WhenToProcess=");
            sb.Append(WhenToProcess.ToString());
            sb.AppendFormat(", EventTime={0:yyyy-MM-dd HH:mm:ss}", EventTime);
            sb.Append(", WhenCreated=");
            sb.Append(WhenCreated.ToString());
            sb.AppendFormat(", InstanceId={0:n0}", InstanceId);
            sb.Append(Environment.NewLine);
            sb.AppendFormat("    JrnlStartTime={0:yyyy-MM-dd HH:mm:ss}", JrnlStartTime);
            sb.AppendFormat(", TaskQueueTime={0:yyyy-MM-dd HH:mm:ss}", TaskQueueTime);
            sb.AppendFormat(", TaskStartTime={0:yyyy-MM-dd HH:mm:ss}", TaskStartTime);
            sb.AppendFormat(", TaskFinishTime={0:yyyy-MM-dd HH:mm:ss}", TaskFinishTime);
            sb.Append(Environment.NewLine);
            sb.Append("    RuleNum=");
            sb.Append(RuleNum.ToString());
            sb.Append(", SourcePathIdx=");
            sb.Append(SourcePathIdx.ToString());
            sb.Append(", FileActnFlags=");
            sb.Append(FileActnFlags.ToString());
            sb.Append(Environment.NewLine);
            sb.AppendFormat("    Flags={0}", Flags);
            sb.AppendFormat(", Flags2={0}", Flags2);
            sb.Append(Environment.NewLine);
            sb.Append("    MaxNetLoad=");
            sb.Append(MaxNetLoad.ToString());
            sb.AppendFormat(", MaxDataBlocksize={0:n0}", MaxDataBlocksize);
            sb.AppendFormat(", PeakBandwidth={0:n0}", PeakBandwidth);
            sb.AppendFormat(", QueuePriority={0:n0}", QueuePriority);
            sb.Append(Environment.NewLine);
            sb.AppendFormat("    BlocksTransmitted={0:n0}", BlocksTransmitted);
            sb.AppendFormat(", BytesTransmitted={0:n0}", BytesTransmitted);
            sb.AppendFormat(", BytesCopied={0:n0}", BytesCopied);
            sb.AppendFormat(", TransmissionTime={0:n2}", TransmissionTime);
            sb.Append(Environment.NewLine);
            sb.Append("    ComServerName=");
            sb.Append(ComServerName);
            sb.Append(", ComServiceAccessName=");
            sb.Append(ComServiceAccessName);
            // Only the presence of a key is logged, never its value.
            if ((SymKey ?? "").Length > 0)
            {
                sb.AppendFormat(", SymKey=(Present), SymKeyType={0}", SymKeyType);
            }
            sb.Append(Environment.NewLine);
            sb.Append("    OriginComServerName=");
            sb.Append(OriginComServerName);
            sb.Append(", OriginServiceAccessName=");
            sb.Append(OriginServiceAccessName);
            sb.AppendFormat(", HubServerName={0}", HubServerName);
            sb.AppendFormat(", UseUdpIfAvailable={0}", UseUdpTransport);
            sb.Append(Environment.NewLine);
            sb.AppendFormat("    SourceId={0}", SourceId);
            sb.Append(", AgentReg1=");
            // At most the first two characters of these values reach the log. Values of two
            // characters or fewer print nothing at all.
            if ((AgentReg1 ?? "").Length > 2)
            {
                sb.AppendFormat("{0}...", AgentReg1.Substring(0, 2));
            }
            sb.Append(", AgentReg2=");
            if ((AgentReg2 ?? "").Length > 2)
            {
                sb.AppendFormat("{0}...", AgentReg2.Substring(0, 2));
            }
            sb.Append(Environment.NewLine);
            sb.AppendFormat("    RequestId={0}", RequestId.ToString());
            sb.AppendFormat(", OriginFileTaskId={0}", OriginFileTaskId.ToString());
            sb.Append(Environment.NewLine);
            sb.AppendFormat("    DestinationFileTaskId={0}", DestinationFileTaskId.ToString());
            sb.AppendFormat(", ParentRequestId={0}", ParentRequestId.ToString());
            sb.Append(Environment.NewLine);
            sb.AppendFormat("    JobDisplayId={0}, JobId={1}, QueuedActionId={2:n0}", JobDisplayId, JobId.ToString(), QueuedActionId);

            if (FileActionsRow == null)
            {
                sb.Append(", FileActionsRow=(Nothing)");
            }
            else
            {
                sb.Append(", FileActionsRow=(Present)");
            }
            if (ex != null)
            {
                sb.Append(Environment.NewLine);
                sb.Append(Environment.NewLine);
                sb.Append("ex=");
                sb.Append(ex.ToString());
            }
            else if (exData != null)
            {
                sb.Append(Environment.NewLine);
                sb.Append(Environment.NewLine);
                sb.Append("exdata=");
                sb.Append(exData.ToString());
            }
            if (FileUtility != null)
            {
                sb.Append(Environment.NewLine);
                sb.Append(Environment.NewLine);
                sb.Append(FileUtility.ToString());
            }
            if (FindData != null)
            {
                sb.Append(Environment.NewLine);
                sb.Append(Environment.NewLine);
                sb.Append(FindData.ToString());
            }
            if (FindDataList != null)
            {
                foreach (var fd in FindDataList)
                {
                    sb.Append(Environment.NewLine);
                    sb.Append(Environment.NewLine);
                    sb.Append(fd.ToString());
                }
            }
            if (PathRequest != null)
            {
                sb.Append(Environment.NewLine);
                sb.Append(Environment.NewLine);
                sb.Append(PathRequest.ToString());
            }
            if (ServerInfo != null)
            {
                sb.Append(Environment.NewLine);
                sb.Append(Environment.NewLine);
                sb.Append(ServerInfo.ToString());
            }
            if (VolumeInfo != null)
            {
                sb.Append(Environment.NewLine);
                sb.Append(Environment.NewLine);
                sb.Append(VolumeInfo.ToString());
            }
            if (Buffer != null)
            {
                sb.Append(Environment.NewLine);
                sb.Append(Environment.NewLine);
                sb.Append(Buffer.ToString());
            }
            if (FileBuffers != null)
            {
                foreach (var fb in FileBuffers)
                {
                    sb.Append(Environment.NewLine);
                    sb.Append(Environment.NewLine);
                    sb.Append(fb.ToString());
                }
            }
            if (DeltaRequest != null)
            {
                sb.Append(Environment.NewLine);
                sb.Append(Environment.NewLine);
                sb.Append(DeltaRequest.ToString());
            }
            if (((ActionPaths != null) 
                && (ActionPaths.Length > 0)))
            {
                sb.Append(Environment.NewLine);
                sb.Append(Environment.NewLine);
                sb.AppendFormat("ActionPaths.Length={0:n0}", ActionPaths.Length);
                // Null slots are filtered before the loop, so the inner null check never fails.
                foreach (var ap in ActionPaths.Where(ap => ap != null))
                {
                    if (ap != null)
                    {
                        sb.Append(Environment.NewLine);
                        sb.Append(ap.ToString(0, DetailLevel));
                        sb.Append(Environment.NewLine);
                    }
                }
            }
            sb.Append(Environment.NewLine);
            return sb.ToString();
        }

        /// <summary>
        /// This clone keeps RequestId, ParentRequestId, statistics and results. It deep-copies the
        /// nested objects through their own Clone methods. ServiceItem and JobState are shared by
        /// reference, and FileActionsRow is dropped. FindDataList and NodeInUseConflicts stay
        /// shared with the original, because MemberwiseClone copies only the list reference.
        /// </summary>
        public FileTaskRequest CloneExact()
        {
            FileTaskRequest Cloned = null;
            Cloned = (FileTaskRequest) this.MemberwiseClone();
            Cloned.ServiceItem = this.ServiceItem;
            Cloned.FileActionsRow = null;
            if (this.ActionPaths != null)
            {
                // The array is recreated at the same length. Null slots stay null rather than
                // being filled.
                Cloned.ActionPaths = new ActionPath[this.ActionPaths.GetUpperBound(0) + 1];
                for (int idx = 0; idx <= Cloned.ActionPaths.GetUpperBound(0); idx++)
                {
                    if (this.ActionPaths[idx] != null)
                    {
                        Cloned.ActionPaths[idx] = this.ActionPaths[idx].Clone();
                    }
                }
            }
            if (this.exData != null)
            {
                Cloned.exData = this.exData.Clone();
            }
            if (ex != null)
            {
                Cloned.ex = ex.Clone();
            }
            if (this.FileUtility != null)
            {
                Cloned.FileUtility = this.FileUtility.Clone();
            }
            if (this.FindData != null)
            {
                Cloned.FindData = this.FindData.Clone();
            }
            if (this.ServerInfo != null)
            {
                Cloned.ServerInfo = this.ServerInfo.Clone();
            }
            if (this.PathRequest != null)
            {
                Cloned.PathRequest = this.PathRequest.Clone();
            }
            if (this.VolumeInfo != null)
            {
                Cloned.VolumeInfo = this.VolumeInfo.Clone();
            }
            if (this.Buffer != null)
            {
                Cloned.Buffer = this.Buffer.Clone();
            }
            if (this.DeltaRequest != null)
            {
                Cloned.DeltaRequest = this.DeltaRequest.Clone();
            }
            if (this.FileBuffers != null)
            {
                Cloned.FileBuffers = new List<FileBuffer>(this.FileBuffers.Count);
                foreach (var fb in FileBuffers)
                {
                    Cloned.FileBuffers.Add(fb.Clone());
                }
            }
            return Cloned;
        }

        /// <summary>
        /// Clone
        /// </summary>
        /// <param name="ForRetry">true if the file task is for a file retry</param>
        /// <param name="KeepActionResults"></param>
        /// <param name="KeepStats">Default is False, which is the course to take when you're (the method) not 100% sure of the call stack.</param>
        /// <remarks>
        /// KeepActionResults is needed by the queue manager to handle the self-requeueing of file tasks
        /// Keep Stats is used when confirming the tasks for skip/waiting/duplicate tasks, where we just dump all the bytes statistics.
        /// </remarks>
        public FileTaskRequest Clone(bool ForRetry = false, bool KeepActionResults = false, bool KeepStats = false)
        {
            // Unlike CloneExact, this produces a new request identity. It gets a fresh RequestId,
            // and ParentRequestId points at the root of the clone chain: the source's parent if it
            // has one, otherwise the source itself. Nested objects other than ActionPaths remain
            // shared with the source.
            FileTaskRequest Cloned = (FileTaskRequest) this.MemberwiseClone();
            Cloned._InstanceId = Interlocked.Increment(ref s_InstanceId);
            Cloned.ServiceItem = this.ServiceItem;
            Cloned.FileActionsRow = null;
            Cloned.RequestId = Guid.NewGuid();
            //ServerCommunicationsService requires a response after sending FindData, so ensure the request -> response handling code has a response
            Cloned.ForwardedFileAction = ActionRequests.None;
            Cloned.ParentRequestId = this.ParentRequestId;
            if (Cloned.ParentRequestId == Guid.Empty)
            {
                Cloned.ParentRequestId = this.RequestId;
            }

            if (this.ActionPaths != null)
            {
                Cloned.ActionPaths = new ActionPath[this.ActionPaths.GetUpperBound(0) + 1];
                for (int idx = 0; idx <= Cloned.ActionPaths.GetUpperBound(0); idx++)
                {
                    if (this.ActionPaths[idx] != null)
                    {
                        Cloned.ActionPaths[idx] = this.ActionPaths[idx].Clone();
                    }
                }
            }
            if (KeepActionResults)
            {
                // With KeepActionResults the exception objects are shared by reference, not
                // cloned.
                Cloned.ex = ex;
                Cloned.exData = exData;
            }
            else
            {
                Cloned.ex = null;
                Cloned.exData = null;
            }

            // Statistics are reset by default, so a retried copy reports only its own transfer.
            // Pass KeepStats only where the byte counts must survive, such as confirming skip,
            // waiting or duplicate tasks.
            if (!KeepStats)
            {
                Cloned.BlocksTransmitted = 0;
                Cloned.BytesCopied = 0L;
                Cloned.BytesTransmitted = 0L;
                Cloned.TransmissionTime = 0.0;
            }

            if (this.ActionPaths != null)
            {
                for (int idx = 0; idx <= Cloned.ActionPaths.GetUpperBound(0); idx++)
                {
                    if (Cloned.ActionPaths[idx] != null)
                    {
                        var clonedActionPath = Cloned.ActionPaths[idx];
                        // ForRetry takes precedence over KeepActionResults for the ActionResult.
                        // Paths needing a retry, and the source path, go back to Busy. Other paths
                        // keep the result copied by ActionPath.Clone.
                        if (ForRetry)
                        {
                            //reset any retrying paths to busy
                            if ((this.ActionPaths[idx].ActionResult == ActionPath.ActionResults.NeedsRetry
                            || this.ActionPaths[idx].ActionResult == ActionPath.ActionResults.NeedsOpenRetry
                            || this.ActionPaths[idx].IsSourcePath))
                            {
                                clonedActionPath.ActionResult = ActionPath.ActionResults.Busy;
                                clonedActionPath.ResultEx = null;
                            }
                        }
                        else if (KeepActionResults)
                        {
                            clonedActionPath.ActionResult = this.ActionPaths[idx].ActionResult;
                            clonedActionPath.ResultEx = null;
                        }
                        else
                        {
                            clonedActionPath.ActionResult = ActionPath.ActionResults.NoAction;
                            clonedActionPath.ResultEx = null;
                        }
                        if (!KeepStats)
                        {
                            clonedActionPath.BytesDeleted = 0;
                            clonedActionPath.CopyStats = null;
                        }
                        if (!KeepActionResults)
                        {
                            clonedActionPath.NewFileName = "";
                        }
                        // This flag is only ever OR-ed on, never cleared. A source request that
                        // already had it set passes it on even if no FTP path is busy in the
                        // clone.
                        Cloned.HasFtpActionPath = Cloned.HasFtpActionPath | (clonedActionPath.IsFTP && clonedActionPath.ActionResult == ActionPath.ActionResults.Busy);
                    }
                }
            }
            return Cloned;
        }

        /// <summary>
        /// Copies RequestId and fresh copies of the nested payload objects into an existing
        /// request. Other fields of the destination are left as they are. The buffers also get
        /// their own CloneReferences pass after cloning. ActionPaths and ex are not touched.
        /// </summary>
        public void CloneReferences(FileTaskRequest Destination)
        {
            Destination.RequestId = this.RequestId;
            if (this.Buffer != null)
            {
                Destination.Buffer = this.Buffer.Clone();
                this.Buffer.CloneReferences(Destination.Buffer);
            }
            if (this.DeltaRequest != null)
            {
                Destination.DeltaRequest = this.DeltaRequest.Clone();
            }
            if (this.FileBuffers != null)
            {
                Destination.FileBuffers = new List<FileBuffer>(this.FileBuffers.Count);
                foreach (var sb in FileBuffers)
                {
                    var fb = sb.Clone();
                    sb.CloneReferences(fb);
                    Destination.FileBuffers.Add(fb);
                }
            }
            if (this.FileUtility != null)
            {
                Destination.FileUtility = this.FileUtility.Clone();
            }
            if (this.FindData != null)
            {
                Destination.FindData = this.FindData.Clone();
            }
            if (this.PathRequest != null)
            {
                Destination.PathRequest = this.PathRequest.Clone();
            }
            if (this.ServerInfo != null)
            {
                Destination.ServerInfo = this.ServerInfo.Clone();
            }
            if (this.VolumeInfo != null)
            {
                Destination.VolumeInfo = this.VolumeInfo.Clone();
            }
            if (this.exData != null)
            {
                Destination.exData = this.exData.Clone();
            }
        }

		//to support 9426, FtpActionPath methods need to handle this differently
		public string FullPath(int PathIndex, bool ForPath=false)
        {
            // A PathIndex outside the ActionPaths array throws IndexOutOfRangeException before
            // this fallback text is ever used. The text only covers a null slot.
            String FullPath = String.Format("[Unknown Root Idx {0}]", PathIndex);
            bool IsInvalid = true;
            if (this.ActionPaths[PathIndex]!=null)
            {
                FullPath = this.ActionPaths[PathIndex].RootPath;
                IsInvalid = false;
            }
    		// The per-path FileName is used when the caller asks for it, or when the root is null
    		// or empty. Otherwise the result is root + Subfolder + PrimaryFileName. For example,
    		// root "C:\\a\\", Subfolder "b\\" and PrimaryFileName "f.txt" give "C:\\a\\b\\f.txt".
    		// No separators are inserted, so each part must carry its own.
    		if (ForPath || String.IsNullOrEmpty(FullPath))
            {
                if (!IsInvalid)
                {
                    return FullPath + this.Subfolder + this.ActionPaths[PathIndex].FileName;
                }
                else
                {
                    // The root is null or empty here, so the returned string begins with
                    // Subfolder.
                    return FullPath + this.Subfolder + "[PathIndex Invalid]";
                }
            }
            return FullPath + this.Subfolder + this.PrimaryFileName;
        }

        /// <summary>
        /// Merges the private members only accessable from internal classes
        /// </summary>
        public void MergeUnSerializedMembers(FileTaskRequest SourceFileTask)
        {
            this.EventTime = SourceFileTask.EventTime;
            this.JrnlItemNumber = SourceFileTask.JrnlItemNumber;
            this.FileRetriesAllowed = SourceFileTask.FileRetriesAllowed;
            this.FileRetryDelay = SourceFileTask.FileRetryDelay;
            this.OpenRetriesAllowed = SourceFileTask.OpenRetriesAllowed;
            this.JrnlStartTime = SourceFileTask.JrnlStartTime;
            this.TaskStartTime = SourceFileTask.TaskStartTime;
            this.TaskFinishTime = SourceFileTask.TaskFinishTime;
            this.IdxRel = SourceFileTask.IdxRel;
            this.NodeItemId = SourceFileTask.NodeItemId;
            this.RuleNum = SourceFileTask.RuleNum;
      		this.ChangeEvent = SourceFileTask.ChangeEvent;
            this.MonReason = SourceFileTask.MonReason;
            this.TriggerPathIdx = SourceFileTask.TriggerPathIdx;
            this.QID = SourceFileTask.QID;
            this.FromQueuedScan = SourceFileTask.FromQueuedScan;
            // The source's creation time is adopted, so the merged request keeps its original
            // creation time rather than the time it was rebuilt.
            this.m_WhenCreated = SourceFileTask.WhenCreated;
            this.NodeInUseConflicts = SourceFileTask.NodeInUseConflicts;
            //don't copy overridden values since this can cause v1.x clients to crash
            if (this.FileActionsRow == null)
            {
                this.FileActionsRow = SourceFileTask.FileActionsRow;
            }
        }

        /// <summary>
        /// Key Value used to order the queue entry
        /// </summary>
        public RequestKey RequestKeyValue
        {
            // Reading WhenToProcess here can stamp the current time into the request if it was
            // unset. Building the key therefore fixes the process time.
            get
            {
                return new RequestKey {QueuePriority=QueuePriority, WhenToProcess = WhenToProcess, InstanceId = InstanceId};
            }
        }

        public struct RequestKey : IComparable<RequestKey>
        {
            public short QueuePriority { get; set; }
            public DateTime WhenToProcess { get; set; }
            public long InstanceId { get; set; }

            /// <summary>
            /// Higher QueuePriority sorts first, because the operands are swapped here (other
            /// compared to this). WhenToProcess breaks ties next, then InstanceId. For example,
            /// priorities 120 and 100 give a negative result for the 120 key, so it goes ahead.
            /// </summary>
            public int CompareTo(RequestKey other)
            {
                //the instances later in the class copies/subclasses and are declared in highest-to-lowest priority order
                var CompRes = other.QueuePriority.CompareTo(QueuePriority);

                //no two tasks with the same value and no two filerequests with the same 
                //instance ID can have the same WhenToProcess
                if (CompRes == 0)
                {
                    // Time is compared only when both keys hold a real time, above DBDateZero. If
                    // either side is unset, the order falls straight to InstanceId.
                    if (this.WhenToProcess > MELRADEXBase.DBDateZero &&
                        other.WhenToProcess > MELRADEXBase.DBDateZero)
                    {
                        CompRes = this.WhenToProcess.CompareTo(other.WhenToProcess);
                    }
                    if (CompRes == 0)
                    {
                        // InstanceId is unique within the process, so two different requests never
                        // compare equal here. A request compares equal only to a key built from
                        // itself.
                        CompRes = this.InstanceId.CompareTo(other.InstanceId);
                    }
                }
                return CompRes;

            }
            public static bool operator >(RequestKey operand1, RequestKey operand2)
            {
                return (operand1.CompareTo(operand2) > 0);
            }

            public static bool operator <(RequestKey operand1, RequestKey operand2)
            {
                return (operand1.CompareTo(operand2) < 0);
            }

            public static bool operator >=(RequestKey operand1, RequestKey operand2)
            {
                return (operand1.CompareTo(operand2) >= 0);
            }

            public static bool operator <=(RequestKey operand1, RequestKey operand2)
            {
                return (operand1.CompareTo(operand2) <= 0);
            }
        }

        /// <summary>
        /// The key is built from current values each time it is read. Changing QueuePriority,
        /// WhenToProcess or RequestOrder while the request sits in a sorted structure leaves that
        /// structure out of order.
        /// </summary>
        public BlockSequenceKey BlockSequenceKeyValue
        {
            get
            {
                return new BlockSequenceKey {QueuePriority = QueuePriority, 
                    WhenToProcess = WhenToProcess, RequestOrder = RequestOrder};
            }
        }
        public struct BlockSequenceKey : IComparable<BlockSequenceKey>
        {
            public short QueuePriority { get; set; }
            public DateTime WhenToProcess { get; set; }
            public long RequestOrder { get; set; }

            /// <summary>
            /// Lower QueuePriority sorts first here. For example, 100 comes before 120. RequestKey
            /// does the reverse.
            /// </summary>
            public int CompareTo(BlockSequenceKey other)
            {
                int CompRes = 0;

                //the instances later in the class copies/subclasses and are declared in highest-to-lowest priority order
                CompRes = this.QueuePriority.CompareTo(other.QueuePriority);
                //no two tasks with the same value and no two filerequests with the same 
                //instance ID can have the same WhenToProcess
                if (CompRes == 0)
                {
                    // As in RequestKey, an unset WhenToProcess on either side skips the time
                    // comparison.
                    if (this.WhenToProcess > MELRADEXBase.DBDateZero &&
                        other.WhenToProcess > MELRADEXBase.DBDateZero)
                    {
                        CompRes = this.WhenToProcess.CompareTo(other.WhenToProcess);
                    }

                    if (CompRes == 0)
                    {
                        // RequestOrder is the final tie-break. It is not guaranteed unique, so two
                        // keys can compare equal and the caller's collection must tolerate
                        // duplicates.
                        CompRes = this.RequestOrder.CompareTo(other.RequestOrder);
                    }
                }
                return CompRes;
            }
        }

        /// <summary>
        /// The node lets the owning queue unlink this request directly without searching. While the
        /// request is queued, the node belongs to that list.
        /// </summary>
        public LinkedListNode<FileTaskRequest> FileTaskRequestNode { get; set; }

        public enum ActionRequests
        {
            None = 0,
            Copy = 1,
            Move = 2,
            Delete = 3,
            Alter = 4,
            Rename = 5,
            ArchiveAdd = 6,
            ArchiveDelete = 7,
            ArchiveAlter = 8,
            Compare = 9,
            Create = 10,
            FileExists = 11,
            FolderExists = 12,
            OpenFile = 13,
            CloseFile = 14,
            CloseFileSuccess = 15,
            ReadFileBlock = 16,
            WriteFileBlock = 17,
            StartDeltaCopy = 18,
            DeltaRequest = 19,
            ReturningDeltas = 20,
            JournalEvent = 21,
            JournalEventBusy = 22,
            FindData = 30,
            ServerInfo = 31,
            PathInfo = 32,
            VolumeInfo = 33,
            PrepareForCopy = 34,
            ConnectToPath = 35,
            FileUtility = 36,
            PauseCopyBlockSends = 37,
            ResumeCopyBlockSends = 38,
            CopyBlockError = 39,
            CancelFileActions = 40,
            SQLBackupDb = 41,
            ForwardRequest = 42,
            RefreshConfig = 43,
            SQLRestoreDb = 44,
            CancelJobTasks = 45,
            ExecuteStartScript = 46,
            ExecuteEndScript = 47,
            ResendBlock = 48,
            DeleteTempFiles = 49,
            CancelRequest=50,
            ArchiveDeleteDir = 51,
            ArchiveAlterDir = 52,

            // Steps of the agent's task queue.
            ForwardCopy = 53,
            ProcessForward = 54,
            ProcessJournalEvent = 55,
            frRename = 56,
            frSourceDelete = 57,
            PreProcessJrnlWork = 58,
            frTempFileRemove = 59,
            frFolderTempRemove = 60,
            frTempBackupRemove = 61,
            frHistSafeCopyRemove = 62,
            frSecurity = 63,
            LegacyRefRecreate = 64,

            // Other names the programs use for the same requests (same values).
            DeleteFile = Delete,
            GetSingleFileInfo = FindData,
            TestRootPath = ConnectToPath,
            ForwardingRequest = ForwardRequest,
            CancelRestore = CancelRequest,
            Write = WriteFileBlock,
            RetryBlock = ResendBlock,
            ReportPause = PauseCopyBlockSends,
            StopOrigin = CancelFileActions,
        }
    }
}
#pragma warning restore 1591
