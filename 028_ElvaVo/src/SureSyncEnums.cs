using System;

namespace ElvaVo {
    /// <summary>
    /// The sync enums: root path, rule, relation, server and schedule flags, sync actions, rule
    /// methods and the schedule status codes. It derives from MELRADEXEnums (which derives from
    /// MFTEnums), so a name the callers reach through more than one of these classes is one type,
    /// and a file importing several of them finds no ambiguity.
    /// </summary>
    public class SureSyncEnums : MELRADEXEnums {
        // Schedules.Status holds one of these letters; readers compare it upper-cased.
        public const string ScheduleStatus_Waiting          = "W";
        public const string ScheduleStatus_Ready            = "R";
        public const string ScheduleStatus_Busy             = "B";
        public const string ScheduleStatus_BetweenIntervals = "I";
        public const string ScheduleStatus_Hold             = "H";
        public const string ScheduleStatus_Done             = "D";
        public const string ScheduleStatus_NoJob            = "N"; // a schedule without a job (008 leaves it out)

        /// <summary>
        /// Length of the QueuedScans.RelativeScanPathKey column; longer paths are cut to it.
        /// </summary>
        public const int QueuedScan_RelativeScanPathKey_MaxLength = 400;

        public enum FtpAccessMethods {
            Direct          = 0,
            SocksPassive    = 1,
            SocksNotPassive = 2,
            FtpProxy        = 3,
            HttpProxy       = 4,
        }

        [Flags]
        public enum IntervalFlags {
            None       = 0x00000000,
            MostRecent = 0x00000001,
            Recent     = 0x00000002,
            Older      = 0x00000004,
            Old        = 0x00000008,
        }

        public enum JobMissedOptions {
            RunASAP                = 0,
            RunWithinMax           = 1,
            Skip                   = 2,
            JobMissedSkipMissed    = Skip,
            JobMissedNeverRun      = 3,
            JobMissedNotifyLastDay = 4,
        }

        [Flags]
        public enum MFTFeatureFlags {
            None         = 0x00000000,
            OutCloneAttr = 0x00000001,
        }

        [Flags]
        public enum QueuedScan_Flags {
            None           = 0x00000000,
            Recurse        = 0x00000001,
            FromMonitor    = 0x00000002,
        }

        /// <summary>
        /// RelationRulePaths.Flags.
        /// </summary>
        [Flags]
        public enum RelationRulePathFlagValues {
            None     = 0x00000000,
            DestNode = 0x00000001,
        }

        [Flags]
        public enum RootPathTypeFlags {
            None       = 0x00000000,
            IsEndpoint = (int)RootPathFlagValues.IsSyncEndpointRoot,
        }

        /// <summary>
        /// Rule methods, as RelationRules.Method stores them. Names of each version stand side by
        /// side; each is its own method.
        /// </summary>
        public enum RuleMethods : short {
            NotSet = 0,
            None = NotSet,
            NonActive,
            DoNothing,
            Mirror,
            MirrorCopy,
            MultiMirror,
            TwoWaySync,
            Synchronize,
            Bidirectional,
            BidirectionalWithDel,
            BidirectionalWithArchive,
            Copy,
            ForceCopy,
            Update,
            UpdateAttribsOnly,
            UpdateMultiSources,
            UpdatePlusDelete,
            UpdatePlusDeleteBothDirections,
            Replace,
            Replicate,
            ReplicateDestReplicaMultipleSources,
            MirrorDestMirrorMultipleSources,
            PositionalMergeMaster,
            Delete,
            Vault,
            CachedEndpoint,
            ArchiveAdd,
            ArchiveAddSubFolder,
            ArchiveModify,
            ArchiveOnly,
            ArchivePlusReorgPlusDelete,
            CompleteArchive,
            CompleteArchiveWithDel,
            MoveArchive,
            MoveArchiveWithDel,
            RestoreBackedUp,
            RestoreSelectedVersion,
            CopyPrimary,
            CopySecondary,
            MirrorPrimary,
            MirrorSecondary,
            MovePrimary,
            MoveSecondary,
            DeletePrimaryNotSecondary,
            DeletePrimaryOrSecondaryOlder,
            MultiWaySync,
            Deposit,
            Echo,
            Pull,
            Push,
            Simple,
            LeftOverIsInclude,
            LogPresent,
            SQLBackup,
            SQLRestore,
            DBSyncClientPushToMaster,
            DBSyncImportFiles,
            DBSyncLoadSPIRule,
            DBSynchBestSource,
            DBSynchMasterToClient,
            eArchive,
            eArchiveAndRemoveDups,
            eCopyNewSpecialFiles,
            eCopyNewUpdatedFiles,
            eFreshenDestinationFiles,
            eFullSynchronize,
            eMirror,
            eMirrorWithBackupDeck,
            eMoveAllNoFileDelete,
            eMoveAllReplaceChanged,
            eMoveChangedReplaceChanged,
            eReplicate,
            eRestoreAllFiles,
            eRestoreNewerFiles,
            eRestoreToMatchPriorTime,
        }

        [Flags]
        public enum RulesFlags {
            None           = 0x00000000,
            DoSubs         = 0x00000001,
            SaveHistory    = 0x00000002,
        }

        [Flags]
        public enum RulesFlags2 {
            None = 0x00000000,
        }

        public enum ScanReasons {
            Unknown = 0,
            ScheduleStart,
            MonitorEvent,
            RetryAfterError,
            BackupFolderChanged,
        }

        /// <summary>
        /// Schedules.ScheduleType: 0 a scheduled job, 1 a real-time monitor.
        /// </summary>
        public enum SchedTypes : byte {
            Scheduled   = 0,
            RealTimeMon = 1,
        }

        public enum SchedTypeEnum : byte {
            Normal  = 0,
            Monitor = 1,
        }

        /// <summary>
        /// Schedules.Flags. SchedulesFlags names more bits of the same field; SObjectFlags reads
        /// Inheritance, SyncEndpoint and SqlProtected from it.
        /// </summary>
        [Flags]
        public enum ScheduleFlags {
            None                    = 0x00000000,
            NoChanges               = 0x00000001,
            KeepSource              = 0x00000002,
            DontUseScheduleSecurity = (int)SObjectFlags.Inheritance,
            IsSQLDifferential       = 0x00000008,
            DifferentialPending     = 0x00000010,
            HoldJobEvents           = 0x00000020,
            SchedulerLocked         = 0x00000040,
        }

        [Flags]
        public enum SchedulesFlags {
            None          = 0x00000000,
            cOnlyPushPull = 0x00000080,
            Endpoint      = (int)SObjectFlags.SyncEndpoint,
            SqlProtected  = (int)SObjectFlags.SqlProtected,
        }

        public enum ScheduleMsg {
            SPI_SSR_NoStart = 1,
            SPI_SSR_NoStartUnauth,
            SPI_SSR_NoStopUnauth,
            SPI_SSR_NotAuthenticated,
            SPI_SSR_NotConfigured,
            SPI_SSR_UpgradeReqCommand,
        }

        /// <summary>
        /// Servers.Flags.
        /// </summary>
        [Flags]
        public enum ServersFlags {
            NoFlagsSet                = 0x00000000,
            Workstation               = 0x00000001,
            ftp                       = 0x00000002,
            IsFtpServer               = ftp,
            Expired                   = 0x00000004,
            SyncEndpointClient        = 0x00000008,
            IsEndpointClient          = SyncEndpointClient,
            SyncEndpointClientEnabled = 0x00000010,
            SharedServiceEnabled      = 0x00000020,
            LogReceiver               = 0x00000040,
            FileAttributes            = 0x00000080,
            RUsn7Period               = 0x00000100,
            SFE_AGENT_WAS_DISABLED    = 0x00000200,
            SFE_READ_COMPRESSED_DATA  = 0x00000400,
            MachineDeleted            = (int)ComputerFlags.MachineDeleted,
        }

        /// <summary>
        /// RootPaths.Flags under the name the license library tests: a root that keeps deleted
        /// files is an archive path.
        /// </summary>
        [Flags]
        public enum RootFlags {
            None               = 0x00000000,
            BackupDeletedFiles = (int)RootPathFlagValues.IsArchivePath,
        }

        /// <summary>
        /// Flags of the server information an agent returns.
        /// </summary>
        [Flags]
        public enum ServerFlags {
            None               = 0x00000000,
            SVF_SUREFS_SERVICE = 0x00000001,
        }

        public enum SourceAgents1_StorageTypes : short {
            None = 0,
            FileSystem,
            Ftp,
            AzureBlob,
            AmazonS3,
        }

        [Flags]
        public enum StatusAlertFlags {
            None                   = 0x00000000,
            IncludeOtherSchedules  = 0x00000001,
            IncludeOtherRelations  = 0x00000002,
            ExcludeFolderIds       = 0x00000004,
            ExcludeFileNames       = 0x00000008,
        }

        /// <summary>
        /// RelationRulePaths.Action: what a root path does under a rule.
        /// </summary>
        public enum SyncActions {
            Ignore = 0,
            SkipAll,
            FolderSource,
            SyncRuleSrc,
            FolderMultiwayDest,
            DestCopy,
            DestDeltaSync,
            DestVaultSync,
            DeleteFilesDest,
            Delete,
            cDIRECTORY,
            cEXCLUDEDIR,
            cPossibleBackup,
            cReference,
        }

        /// <summary>
        /// RelationJobs.Flags as 019's delete worker sets them: DeleteInProgress is the Deleted bit
        /// of RelationFlags.
        /// </summary>
        [Flags]
        public enum RelationJobFlags {
            None             = 0x00000000,
            DeleteInProgress = RelationFlags.Deleted,
        }

        /// <summary>
        /// Schedules.Repeat (a tinyint), as 019's Schedule prints it; the values of
        /// Schedule_RepeatValues.
        /// </summary>
        public enum SchedulesRepeatValues : byte {
            None      = Schedule_RepeatValues.None,
            FromStart = Schedule_RepeatValues.FromStart,
            FromEnd   = Schedule_RepeatValues.FromEnd,
        }

        /// <summary>
        /// DesktopFolders.Flags of the folder 019 makes in a new database.
        /// </summary>
        public enum DesktopFolderStatus {
            Normal = 0,
        }

        /// <summary>
        /// Run status of a sync; callers compare by order (a worse status is larger).
        /// </summary>
        public enum SyncStsTypes {
            SyncOK         = 0,
            kSyncWarning   = 1,
            Critical       = 2,
            SyncFailed     = 3,
            SyncTerminated = 4,
        }
    }
}
