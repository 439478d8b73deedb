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

        [Flags]
        public enum RelationFlags {
            None                    = 0x00000000,
            Deleted                 = 0x00000001,
            NeedsTouch              = 0x00000002,
            TemporaryObject         = 0x00000004,
            DontUseRelationSecurity = 0x00000008,
            MonitorOnly             = (int)SureSyncRelationFlags.MonitorOnly,
            RestoreJob              = (int)SureSyncRelationFlags.RestoreJob,
        }

        /// <summary>
        /// RootPaths.Flags (an Integer column), as the desktop's root path item reads it. Same
        /// meaning, same bit as RootPathFlags.
        /// </summary>
        [Flags]
        public enum RootPathFlagValues {
            None                              = 0x00000000,
            ConvertPathToUNC                  = 0x00000001,
            CreateRoot                        = 0x00000002,
            CopyNoDate                        = 0x00000004,
            IgnoreCase                        = 0x00000008,
            CopyPermissions                   = 0x00000010,
            IsDisabled                        = 0x00000020,
            SuprsVolCheck                     = 0x00000040,
            CopyCreated                       = 0x00000080,
            SqlBackupFirstUseSpecified        = 0x00000100,
            IsArchivePath                     = 0x00000200,
            ArchiveClean                      = 0x00000400,
            ForceDeleting                     = 0x00000800,
            FtpPathIsAbsolute                 = 0x00001000,
            SymbLinksNotAllowed               = 0x00002000,
            IsSyncEndpointRoot                = 0x00004000,
            IsSqlProtect                      = 0x00008000,
            SqlDbFile                         = 0x00010000,
            SqlDbFileLog                      = 0x00020000,
            SqlDbFileSource                   = 0x00040000,
            SqlRelocateAllPaths               = 0x00080000,
            SqlRelocateToPassedPaths          = 0x00100000,
            SqlRestoreRecoveryLeaveDb         = 0x00200000,
            SqlRestoreRecoveryLeaveDbReadOnly = 0x00400000,
            SqlUseAuthAgentContext            = 0x00800000,
            SqlUseAuthTaskContext             = 0x01000000,
            SQLCloseExistingConnections       = 0x02000000,
            VerifySqlBackupBeforeRestore      = 0x04000000,
        }

        /// <summary>
        /// RootPaths.Flags under the names the other parts use. The Complete* and IncludeAlert
        /// bits are what the job import sets from its columns; the import makes file roots, so
        /// they sit on bits that only SQL roots use in RootPathFlagValues.
        /// </summary>
        [Flags]
        public enum RootPathFlags {
            None                     = 0x00000000,
            CreateRoot               = (int)RootPathFlagValues.CreateRoot,
            IgnoreCase               = (int)RootPathFlagValues.IgnoreCase,
            CopyPermissions          = (int)RootPathFlagValues.CopyPermissions,
            SupressVolChanged        = (int)RootPathFlagValues.SuprsVolCheck,
            CopyCreated              = (int)RootPathFlagValues.CopyCreated,
            IsArchivePath            = (int)RootPathFlagValues.IsArchivePath,
            DeleteRoot               = (int)RootPathFlagValues.ForceDeleting,
            Deleted                  = DeleteRoot,
            FtpRootIsAbsolute        = (int)RootPathFlagValues.FtpPathIsAbsolute,
            DisableSymbolicLinkCheck = (int)RootPathFlagValues.SymbLinksNotAllowed,
            FK_Rootset_SyncEndpoint  = (int)RootPathFlagValues.IsSyncEndpointRoot,
            ArchiveBatchDelete       = 0x08000000,
            DoNotSchedule            = 0x10000000,
            BackupPath               = 0x20000000,
            DestinationPath          = 0x40000000,
            cSyncDBUpdated           = unchecked((int)0x80000000),
            IncludeAlert             = 0x00100000,
            CompleteEnabling         = 0x00010000,
            CompleteRecurse          = 0x00020000,
            CompletePurge            = 0x00040000,
            CompleteVerify           = 0x00080000,
            CompleteSecurity         = CopyPermissions,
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
