using System;

namespace ElvaVo {
    /// <summary>
    /// The enums shared by the file I/O, journal, status, scheduler and desktop parts. Members that
    /// stand under several names in the callers are one value under each name.
    /// </summary>
    public class MELRADEXEnums : MFTEnums {
        /// <summary>
        /// Trace level passed to MELRADEXEnter by callers that name no level of their own; the
        /// value of MELRADEXBase.EnterExitTraceLevels.Normal.
        /// </summary>
        public const int Normal = 3;

        /// <summary>
        /// QueuedScans.JobContentId of the scans the desktop queues for a job's backup folders (it
        /// leaves the column at its default) and reads back by this name.
        /// </summary>
        public const byte ContentId_Database = 0;

        /// <summary>
        /// QueuedScans.ScanReason values the desktop writes and reads.
        /// </summary>
        public enum QueuedScanReason : short {
            BackupFolderChanged = 24,
        }

        /// <summary>
        /// JobDefinitions.JobType: 0 a plain job; rule-based jobs get no backup-folder scans.
        /// </summary>
        public enum JobTypes : byte {
            Standard  = 0,
            RuleBased = 1,
        }

        /// <summary>
        /// File masks of editor and office temporary files; jobs that skip temporary files compare
        /// each file name against these with Like.
        /// </summary>
        public static readonly string[] TemporaryFileMasks = { "~$*", "*.tmp", "~*.tmp", "*.~*", ".~lock.*#" };

        /// <summary>
        /// A job or schedule counts as busy while it runs, prepares to run, or waits between the
        /// intervals of one run; status displays hold back their updates while it does.
        /// </summary>
        public static bool JobObjectStatusIsBusy(JobObjectStatus Status) {
            switch (Status) {
                case JobObjectStatus.Busy:
                case JobObjectStatus.BetweenIntervals:
                case JobObjectStatus.JobPrepRunning:
                    return true;
                default:
                    return false;
            }
        }

        /// <summary>
        /// Win32 desired-access rights (CreateFile dwDesiredAccess).
        /// </summary>
        [Flags]
        public enum AccessFlags : int {
            None                     = 0x00000000,
            FileRead                 = 0x00000001,
            FILE_APPEND_DATA         = 0x00000004,
            ReadAttributesExtended   = 0x00000008,
            WriteAttributesExtended  = 0x00000010,
            DesireAccessToAttributes = 0x00000080,
            FILE_WRITE_ATTRIBUTES    = 0x00000100,
            DELETE                   = 0x00010000,
            WriteACL                 = 0x00040000,
            WriteOwner               = 0x00080000,
            SystemSecurity           = 0x01000000,
            FileWrite                = 0x00000002,
            GENERIC_WRITE            = 0x40000000,
            GenericWrite             = GENERIC_WRITE,
            SPI_GENERIC_WRITE        = GENERIC_WRITE | FILE_WRITE_ATTRIBUTES,
            GENERIC_READ             = unchecked((int)0x80000000),
            GenericRead              = GENERIC_READ,
            Generic_Read             = GENERIC_READ,
            Read                     = GENERIC_READ,
        }

        /// <summary>
        /// Kinds of items an archive holds. ARCH_ZIP and ARCH_ZIPX pick the zip writers.
        /// </summary>
        public enum ArchInternalTypes {
            SPIARCH_STDFILE = 0,
            SPIARCH_ACTUALFILE,
            SPIARCH_ADDDIRECTORY,
            SPIARCH_REMOVEDIR,
            SPIARCH_DELETEFILE,
            SPIARCH_ATTRIBUTESNLINKEDSTREAMS,
            SPIARCH_FILECREATEINSIMSTREAM,
            SPIARCH_DIRADDCREATEINSIMSTREAM,
            SPIARCH_ATTRCREATEINSIMSTREAM,
            SPISEC,
            ArchSimStreamSet,
            ArchLockInfo,
            ArchLiteDirObject,
            SerializedStream,
            ArchInternal_ArchiveSubBlob,
            ArchInternal_Zip,
            ArchInternal_TAR,
            ArchInternal_GZip,
            ArchInternal_SevenZip,
            ARCH_ZIP,
            ARCH_ZIPX,
            TAPE_AS_TAR,
            TAPE_AS_ZIP,
            TAPE_AS_PST,
            chInternalZipAll,
            chInternalZipWinCompressFolder,
            chInternal7Zip,
            chInternalWinMSI,
            chInternalDMGCompress,
            chInternalDMGDecompress,
        }

        /// <summary>
        /// Win32 file flags (CreateFile dwFlagsAndAttributes).
        /// </summary>
        [Flags]
        public enum AttributeFlags : int {
            None                       = 0x00000000,
            FILE_FLAG_SEQUENTIAL_SCAN  = 0x08000000,
            SequentialScan             = FILE_FLAG_SEQUENTIAL_SCAN,
            FILE_FLAG_BACKUP_SEMANTICS = 0x02000000,
            BackupSemantics            = FILE_FLAG_BACKUP_SEMANTICS,
        }

        [Flags]
        public enum FileFlags : int {
            None                       = 0x00000000,
            FILE_FLAG_SEQUENTIAL_SCAN  = 0x08000000,
            FILE_FLAG_BACKUP_SEMANTICS = 0x02000000,
            FlagBackupSemantics        = FILE_FLAG_BACKUP_SEMANTICS,
        }

        [Flags]
        public enum FileAttributeFlags : int {
            None                       = 0x00000000,
            FILE_FLAG_BACKUP_SEMANTICS = 0x02000000,
        }

        /// <summary>
        /// Win32 creation dispositions (CreateFile dwCreationDisposition).
        /// </summary>
        public enum CreationFlags : int {
            None          = 0,
            CreateNew     = 1,
            CREATE_ALWAYS = 2,
            OPEN_EXISTING = 3,
            OpenExisting  = OPEN_EXISTING,
            ExistingOnly  = OPEN_EXISTING,
            OPEN_ALWAYS   = 4,
        }

        /// <summary>
        /// Win32 share modes (CreateFile dwShareMode).
        /// </summary>
        [Flags]
        public enum ShareFlags : int {
            None             = 0x00000000,
            NONE             = None,
            SHARE_NONE       = None,
            FILE_SHARE_READ  = 0x00000001,
            FileShareRead    = FILE_SHARE_READ,
            Read             = FILE_SHARE_READ,
            FILE_SHARE_WRITE = 0x00000002,
            FileShareWrite   = FILE_SHARE_WRITE,
            Write            = FILE_SHARE_WRITE,
            ReadWrite        = FILE_SHARE_READ | FILE_SHARE_WRITE,
            ShareReadWrite   = ReadWrite,
        }

        /// <summary>
        /// Status of a job, schedule or monitor as the scheduler publishes it. 1 is running, 2 and 3
        /// waiting or ready, 4 held (the desktop tree picks its icons by these numbers).
        /// </summary>
        public enum JobObjectStatus {
            NoJobStatusAvailable = 0,
            Unknown              = NoJobStatusAvailable,
            jsNew                = NoJobStatusAvailable,
            Busy                 = 1,
            Running              = Busy,
            JobRunning           = Busy,
            InProcess            = Busy,
            Active               = Busy,
            Waiting              = 2,
            WaitNextExecution    = Waiting,
            Ready                = 3,
            RunReady             = Ready,
            ScheduledAndReady    = Ready,
            Hold                 = 4,
            ScheduledButOnHold   = Hold,
            BetweenIntervals     = 5,
            DoneBetweenIntervals = BetweenIntervals,
            BetweenSchedules     = BetweenIntervals,
            Done                 = 6,
            Complete             = Done,
            Completed            = Done,
            Success              = Done,
            Disabled             = 7,
            enuDisabled          = Disabled,
            ScheduledDisabled    = Disabled,
            JobPrepRunning       = 8,
            JobQueued            = 9,
            Queued               = JobQueued,
            Sleeping             = 10,
            Idle                 = 11,
            Watching             = 12,
            enuEndpointMonitor   = 13,
            Blocked              = 14,
            FwdReady             = 15,
        }

        /// <summary>
        /// Log detail bits; the trace options windows set them in the log's DetailLevel. T_0100,
        /// T_0200 and T_0400 carry their value in their name.
        /// </summary>
        [Flags]
        public enum LogDetailLevels : int {
            None                     = 0x00000000,
            Always                   = 0x00000001,
            Job                      = 0x00000002,
            LogDetail_JobProgress    = Job,
            Details                  = 0x00000004,
            TraceDetail              = Details,
            IO                       = 0x00000008,
            LogDetail_IO             = IO,
            LogDetail_IODetails      = 0x00000010,
            Journal                  = 0x00000020,
            LogDetail_Journal        = Journal,
            Lock                     = 0x00000040,
            LogDetail_Locks          = Lock,
            LockData                 = 0x00000080,
            T_0100                   = 0x00000100,
            T_0200                   = 0x00000200,
            T_0400                   = 0x00000400,
            LogDetail_Drivers        = 0x00000800,
            LogDetail_DriverDetails  = 0x00001000,
            LogDetail_SPIMessaging   = 0x00002000,
            LogDetail_ServerActions  = 0x00004000,
            LogDetail_TTH            = 0x00008000,
            LogDetail_TTB            = 0x00010000,
            Memory                   = 0x00020000,
            MemoryStats              = Memory,
            FileSecurity             = 0x00040000,
            FileServiceTrace         = 0x00080000,
            ValriRiaTrace            = 0x00100000,
            LogWCFDescChanges        = 0x00200000,
            Traffic                  = 0x00400000,
            bkgrndthrottle           = 0x00800000,
            SPIStdBaseTrace          = 0x01000000,
            SPIJ_HiResTime           = 0x02000000,
            SPIJ_LowOverhead         = 0x04000000,
            SSSRCCVerbose            = 0x08000000,
            DebugTrace               = 0x10000000,
            SPITerseBreakpoints      = 0x20000000,
            SPIVerboseBreakpoints    = 0x40000000,
            SPITraceBreakPoints      = SPITerseBreakpoints | SPIVerboseBreakpoints,
            extra1                   = unchecked((int)0x80000000),
        }

        /// <summary>
        /// Types of the simulated streams that carry a file's security and archive dates.
        /// </summary>
        public enum MELRADEX_SimStreamTypes {
            STREAM_SECURITY_DATA = 3,
            MELRADEX_SimStreamTypes_Security = STREAM_SECURITY_DATA,
            MELRADEX_STREAMTYPE_ARCHIVEDATES = 0x100,
            ArchAttr,
            MELRADEX_STREAM_TYPE_AUDIT_STREAM,
            MELRADEX_STREAM_TYPE_MELRADEX_METADATA,
        }

        /// <summary>
        /// How a rule tracks changes (RelationRules.Method); 004 reads name tracking.
        /// </summary>
        public enum MELRADEX_ChangeTrackType {
            ChangeTrackName = 1,
        }

        /// <summary>
        /// RelationRules.Flags bits that 004's rule conversion sets and clears.
        /// </summary>
        [Flags]
        public enum MELRADEX_RuleFlags {
            RuleFlag_UseUSN = 0x1,
            RuleFlag_UseRuleName = 0x2,
        }

        /// <summary>
        /// RelationRules.Flags2 bit: folders use the file attribute filters.
        /// </summary>
        [Flags]
        public enum RuleFlags2 {
            Flag2_IncludeAttrFolder = 0x1,
        }

        /// <summary>
        /// Key slot of SPICrypto.Symmetric.TranslateTo/From for stored Windows credentials (1 and 2 are the licence keys).
        /// </summary>
        public enum TranslateActions {
            WinEncrypt = 3,
        }

        public enum MonitorChangeEvents {
            ChangeReported = 0,
            ChangesMade,
        }

        [Flags]
        public enum ObjectStatusFlags {
            None       = 0x00000000,
            Active     = 0x00000001,
            Processing = 0x00000002,
        }

        /// <summary>
        /// Rights a user holds on a folder, job or schedule. A security record's Permissions holds
        /// this value, and EffectiveRights reads the same field as PermissionGroupFlags: the bits
        /// 0x100 to 0x2000 are the group's deny bits, so no right stands on them. EditRun (bit 2) is
        /// the right to update and run an object. Names for the same right share its bit.
        /// </summary>
        [Flags]
        public enum PermissionGrantedFlags : int {
            None                    = 0x00000000,
            NoPermission            = None,
            cpNone                  = None,
            Unknown                 = None,
            Read                    = 0x00000001,
            ReadPermissions         = Read,
            ViewPermissions         = Read,
            EditRun                 = 0x00000002,
            EditPermissions         = EditRun,
            Action                  = EditRun,
            ActionWrite             = EditRun,
            fEncryptDecompressFiles = EditRun,
            GrantAddDel             = 0x00000004,
            AddObjects              = GrantAddDel,
            DeletePermissions       = GrantAddDel,
            pgShareFolderTask       = GrantAddDel,
            InhEditRun              = 0x00000008,
            InhGrantAddDel          = 0x00000010,
            AlterRights             = 0x00000020,
            ManagePermission        = AlterRights,
            fAdvancedOptions        = AlterRights,
            AlterRightsInh          = 0x00000040,
            Status                  = 0x00000080,
            JobControl              = 0x00004000,
            ExecPermissions         = JobControl,
            ExecutePermissions      = JobControl,
            fJobCommands            = JobControl,
            fImslCopyFiles          = JobControl,
            ScheduleControl         = 0x00008000,
            RunSchedPermissions     = ScheduleControl,
            fJobScheduling          = ScheduleControl,
            StatusControl           = 0x00010000,
            fIsOperationalCommand   = StatusControl,
            JobDefinition           = 0x00020000,
            fRootPathModify         = JobDefinition,
            Audit                   = 0x00040000,
            DetailedAudit           = 0x00080000,
            SetAlertPermissions     = 0x00100000,
            ViewAlertsPermissions   = 0x00200000,
            AcceptAllAlertsPerms    = 0x00400000,
            StopAllAlertsPerms      = 0x00800000,
            LocalNeedToUse          = 0x01000000,
            OS_Admin                = 0x02000000,
            AdminView               = 0x04000000,
            SignedIntoLinkedAcct    = 0x08000000,
            LinkedAcctAdminRO       = 0x10000000,
            LinkedAcctAdminRW       = 0x20000000,
            Purchased_Sync_Recover  = 0x40000000,
            DefaultPermissions      = Read | Status,
            /// <summary>
            /// Every right on an object but changing its security: what the default security
            /// records get, and what a user with GrantAddDel is given (who may add or delete may
            /// see everything).
            /// </summary>
            User                    = Read | EditRun | GrantAddDel | InhEditRun | InhGrantAddDel | Status | JobControl
                                      | ScheduleControl | StatusControl | JobDefinition | Audit | DetailedAudit
                                      | SetAlertPermissions | ViewAlertsPermissions | AcceptAllAlertsPerms | StopAllAlertsPerms,
            FullControl             = User | AlterRights | AlterRightsInh,
            pgFullAccess            = FullControl,
            AllPermissions          = FullControl,
        }

        /// <summary>
        /// A security group's Permissions as EffectiveRights reads them: the grant bits are those of
        /// PermissionGrantedFlags, each with a deny bit of its own.
        /// </summary>
        [Flags]
        public enum PermissionGroupFlags : int {
            None               = 0x00000000,
            EditRun            = PermissionGrantedFlags.EditRun,
            GrantAddDel        = PermissionGrantedFlags.GrantAddDel,
            InhEditRun         = PermissionGrantedFlags.InhEditRun,
            InhGrantAddDel     = PermissionGrantedFlags.InhGrantAddDel,
            AlterRights        = PermissionGrantedFlags.AlterRights,
            AlterRightsInh     = PermissionGrantedFlags.AlterRightsInh,
            EditRunDeny        = 0x00000100,
            GrantAddDelDeny    = 0x00000200,
            InhEditRunDeny     = 0x00000400,
            InhGrantAddDelDeny = 0x00000800,
            AlterRightsDeny    = 0x00001000,
            AlterRightsInhDeny = 0x00002000,
        }

        /// <summary>
        /// DesktopFolders.Flags. SqlSchedules and EndpointSchedules sit on the bits of
        /// SObjectFlags.SqlProtected and SyncEndpoint.
        /// </summary>
        [Flags]
        public enum JobGroupFlags : int {
            None                  = 0x00000000,
            IsRoot                = 0x00000001,
            DisplaySA_Jobs        = 0x00000002,
            PromptForStartComment = 0x00000004,
            PromptForStopComment  = 0x00000008,
            LogReceivers          = 0x00000010,
            EndpointSchedules     = 0x00000100,
            SqlSchedules          = 0x00000200,
        }

        /// <summary>
        /// Flags of a folder or schedule row that say what kind of object it is. Inheritance is
        /// Schedules.Flags' DontUseScheduleSecurity: the schedule takes its folder's security.
        /// </summary>
        [Flags]
        public enum SObjectFlags : int {
            None          = 0x00000000,
            Inheritance   = 0x00000004,
            SyncEndpoint  = 0x00000100,
            SqlProtected  = 0x00000200,
        }

        /// <summary>
        /// JobLogs.EventCategory of the file actions a job logs; 1 is a record with no file event.
        /// </summary>
        public enum SPIEventCategory : short {
            NoEvent                      = 1,
            PerformingFileCopy           = 2,
            PerformingDirectoryCopy      = 3,
            PerformingFileDelete         = 4,
            PerformingDirectoryDelete    = 5,
            PerformingPurge              = 6,
            PerformingNoAction_File      = 7,
            PerformingNoAction_Directory = 8,
        }

        /// <summary>
        /// What a status request asks the status service to fill in.
        /// </summary>
        [Flags]
        public enum StatusDetailsNeededValues : int {
            None              = 0x00000000,
            // Tested against SubscribeRequest.DetailsNeeded (038's StatusDetailFlags), on bits it leaves free.
            DesktopFolderName = 0x04000000,
            CheckSubscriber   = 0x08000000,
            All_Clients       = 0x10000000,
            LicenseCheck      = 0x20000000,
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
        /// Servers.Flags bit of a machine removed from the server set; SureSyncEnums.ServersFlags
        /// names the other bits of the same field.
        /// </summary>
        [Flags]
        public enum ComputerFlags {
            None           = 0x00000000,
            MachineDeleted = 0x00000800,
        }

        /// <summary>
        /// The view right of an object, under the name the log receiver item uses.
        /// </summary>
        [Flags]
        public enum SObjectPermissions {
            None = 0x00000000,
            View = PermissionGrantedFlags.Read,
        }

        /// <summary>
        /// The property pages and tree objects of the desktop program. Names from each version of
        /// the callers stand side by side; each one is its own page.
        /// </summary>
        public enum PropertyPageTypes {
            NotSet = 0,
            All,
            Agt_Folder,
            AttributesAllServers,
            AttributesAllWorkstations,
            AttributesEndpoint,
            AttributesGeneral,
            AttributesJobOptions,
            AttributesPathInfo,
            AttributesRelations,
            AttributesRestores,
            AttributesSqlSchedules,
            ComputerFoldersDbLocal,
            Computers_AgentLocationList,
            Connection,
            Connections,
            ConnectionsGroup,
            Contact,
            DefaultOptionsObject,
            Definition_Job,
            Definition_Restore,
            Directory,
            DirectoryPermissions,
            FolderObject,
            FolderPairObject,
            FolderPairTemplateObject,
            Job,
            JobProgressementPage,
            JobRule,
            JobTypes,
            JobsPage,
            LicenseObject,
            ListenConfigPage,
            ListenGroup,
            Monitor,
            MonitorTypes,
            Options,
            OptionsObject,
            Queue_Status,
            RealTimeMonitorsPage,
            Relation_Status,
            RestoreJobObject,
            RestoreJobsPage,
            Restore_Status,
            Rule,
            RuleConnection,
            RuleTypes,
            Rule_Definition,
            SchedProgressionPage,
            Schedule,
            ScheduleBasicsPage,
            ScheduleObject,
            ScheduleTemplateObject,
            ScheduleTypes,
            Schedule_Monitor,
            Schedule_Status,
            Schedule_Status_Monitor,
            Scheduler,
            SchedulesPage,
            SecurityDefn,
            ServerObject,
            ServerSettings,
            ServersPage,
            Servers_AgentLocationList,
            Sync,
            Sync_CommonJob,
            Sync_Descriptor,
            SystemFolderEndpoint,
            SystemFolderRelations,
            SystemFolderRestores,
            SystemFolderSqlSchedules,
            TrustedDirectories,
            WorkstationsPage,
            ePropertyJobDesktopRule,
            ptAdminGroup,
            ptComputerAccounts,
            ptMasterComputers,
            ptMonitorScheds,
            ptRelationJobs,
            ptRoot,
            ptRule,
            ptSchedules,
            ptSysRelationJobs,
            ptUserProfile,
            // The ribbon's names for the wizard pages (one page each).
            PPT_Folders = FolderObject,
            PPT_Group = FolderPairObject,
            PPT_Restores = FolderPairTemplateObject,
            PPT_Schedules = ScheduleObject,
            PPT_Monitors = ScheduleTemplateObject,
            // The computer page of the New Computer command.
            ServerComm = ServerObject,
        }

        /// <summary>
        /// SQL Server backup types, numbered as SQL Server's RESTORE HEADERONLY reports them.
        /// </summary>
        public enum SQL_BackupTypes {
            Unknown               = 0,
            Full                  = 1,
            FullBackup            = Full,
            Complete              = Full,
            Log                   = 2,
            TransactionLog        = Log,
            SQL_BackupTypes_Log   = Log,
            Differential          = 5,
            DifferentialBackup    = Differential,
            SQL_BackupTypes_Diff  = Differential,
        }

        public enum SQL_DBAuthenticationCodes {
            NotApplicable            = 0,
            Default                  = NotApplicable,
            UseWindowsAuthentication = 1,
            Windows                  = UseWindowsAuthentication,
            Integrated               = UseWindowsAuthentication,
            UseSQLAuthentication     = 2,
            SQLAuthentication        = UseSQLAuthentication,
            AuthWindowsAccount       = 3,
            PassThrough              = 4,
            TryNamedAuthentication   = 5,
        }

        public enum SQL_RecoveryStates {
            RestoreToSourceState        = 0,
            RecoverDatabaseAfterRestore = 1,
            Recovery                    = RecoverDatabaseAfterRestore,
            NoRecoveryRestoringMore     = 2,
            NoRecovery                  = NoRecoveryRestoringMore,
        }

        public enum ScheduleType {
            Task = 0,
            Monitor,
            Remote,
            ScheduleTypeRegion,
        }

        public enum ScheduleTypes {
            Job = 0,
            ScheduleTypeNormal = Job,
            RealTimeMonitor = 1,
            ScheduleTypeMonitor = RealTimeMonitor,
            smMonitor = RealTimeMonitor,
            ChangeJournal,
            BackupOnSchedule,
            AlertMatch,
            smAdvanced,
        }

        public enum SslMode {
            None = 0,
            Implicit,
            Explicit,
        }

        /// <summary>
        /// Storage kinds of a path, numbered as MFTEnums.StorageTypes so a find-data StorageType
        /// compares with either.
        /// </summary>
        public enum StorageModeEnum : short {
            chWindowsFileSystem = 0,
            chFTP               = 1,
            chAzureBlobStorage  = 2,
            chAmazonS3          = 6,
            chBackBlaze         = 9,
        }

        /// <summary>
        /// Relation (job) flag bits that decide under which system folder a job is shown.
        /// </summary>
        [Flags]
        public enum SureSyncRelationFlags {
            None        = 0x00000000,
            MonitorOnly = 0x00000100,
            RestoreJob  = 0x00000200,
        }

        public enum SyncObjectTypes {
            Sync_Job = 0,
            enuJob = Sync_Job,
            Schedule,
            enuSchedule = Schedule,
            sotSchedule = Schedule,
            Monitor,
            Status_Monitor = Monitor,
            sotMonitor = Monitor,
            GroupL,
            enuGroup = GroupL,
            Audit_Job,
            StandAlone,
            JobTypeAtStartup,
            JobTypeDaily,
            JobTypeInterval,
            melradexMELRADEX,
            melradexMFT,
        }

        [Flags]
        public enum TlsCipherSuite {
            None               = 0x00000000,
            tcSecureSuitesOnly = 0x00000001,
            tcAllSuites        = 0x7FFFFFFF,
        }

        [Flags]
        public enum TlsVersion {
            None   = 0x00000000,
            SSL30  = 0x00000001,
            TLS10  = 0x00000002,
            TLS11  = 0x00000004,
            TLS12  = 0x00000008,
            TLS13  = 0x00000010,
        }

        /// <summary>
        /// Privileges a server or path needs, one bit each.
        /// </summary>
        [Flags]
        public enum TokenPrivileges {
            None                            = 0x00000000,
            SeAssignPrimaryTokenPrivilege   = 0x00000001,
            SeAuditPrivilege                = 0x00000002,
            SeBackupPrivilege               = 0x00000004,
            SeChangeNotifyPrivilege         = 0x00000008,
            SeCreatePagefilePrivilege       = 0x00000010,
            SeCreatePermanentPrivilege      = 0x00000020,
            SeCreateTokenPrivilege          = 0x00000040,
            SeDebugPrivilege                = 0x00000080,
            SeIncreaseBasePriorityPrivilege = 0x00000100,
            SeIncreaseQuotaPrivilege        = 0x00000200,
            SeLoadDriverPrivilege           = 0x00000400,
            SeLockMemoryPrivilege           = 0x00000800,
            SeMachineAccountPrivilege       = 0x00001000,
            SeProfileSingleProcessPrivilege = 0x00002000,
            SeRemoteShutdownPrivilege       = 0x00004000,
            SeRestorePrivilege              = 0x00008000,
            SeSecurityPrivilege             = 0x00010000,
            SeShutdownPrivilege             = 0x00020000,
            SeSystemEnvironmentPrivilege    = 0x00040000,
            SeSystemProfilePrivilege        = 0x00080000,
            SeSystemtimePrivilege           = 0x00100000,
            SeTakeOwnershipPrivilege        = 0x00200000,
            SeUnsolicitedInputPrivilege     = 0x00400000,
        }

        /// <summary>
        /// Change journal reason bits, as Windows writes them in USN_RECORD.Reason.
        /// </summary>
        [Flags]
        public enum USN_ReasonCodes : uint {
            None                     = 0x00000000,
            FILE_CREATE              = 0x00000100,
            RENAME_OLD_NAME          = 0x00001000,
            RENAME_NEW_NAME          = 0x00002000,
            BASIC_INFO_CHANGE        = 0x00008000,
            BASIS_INFORMATION_CHANGE = BASIC_INFO_CHANGE,
            SecurityChange           = 0x00000800,
            CLOSE                    = 0x80000000,
            Close                    = CLOSE,
        }

        public enum eSPICryptoInterfaceAssets {
            EncryptEncryptOK = 1,
            EncryptDecryptOK,
        }
    }
}
