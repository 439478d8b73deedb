/*
 * Gathers the program's shared vocabulary into one holder class. It has nested enums that name
 * bit-flag columns and code values, some static constants (one-letter codes, fixed Guid ids and
 * size limits), and one static method that turns an alert filter type into a display label. Many
 * enums give one value several names. Several enums repeat another enum's values under other
 * names, so a value cast from one type to the other keeps its meaning. Nothing is computed beyond
 * the static initializers, and no member needs another to be called first; the only writable state
 * is one public static field.
 */
using System;

namespace ElvaVo {
    /// <summary>
    /// Holds only static members and nested types and keeps no instance state, so callers reach
    /// everything through the class name, for example MFTEnums.RuleSet_Flags.
    /// </summary>
    public class MFTEnums {
        /// <summary>
        /// Maps a filter type to its display label with a switch over the enum's numeric values.
        /// Only the eighteen types from JobFail through RestoreActions have labels; every other
        /// value, NotSet included, falls to the default case.
        /// </summary>
        public static string AlertFilter_FilterTypeName(AlertFilter_FilterTypes FilterType) {
            // The cases compare values, so each alias reaches the same case as its target. Login
            // and cLoginFailure both equal AccountAuthentication (7) and return "Login Failure". A
            // value can appear in only one case label, so a second case for an alias would be a
            // duplicate label and would not compile.
            switch (FilterType) {
                case AlertFilter_FilterTypes.JobFail:
                    return "Job Failure";
                case AlertFilter_FilterTypes.Offline:
                    return "Offline";
                case AlertFilter_FilterTypes.DeadlineMissed:
                    return "Schedule Missed";
                case AlertFilter_FilterTypes.MultiChanges:
                    return "File changed in multiple locations";
                case AlertFilter_FilterTypes.Unlicensed:
                    return "Unlicensed";
                case AlertFilter_FilterTypes.MachineAuthentication:
                    return "Machine Identification";
                case AlertFilter_FilterTypes.AccountAuthentication:
                    return "Login Failure";
                case AlertFilter_FilterTypes.Warning:
                    return "Other Warnings";
                case AlertFilter_FilterTypes.Exception:
                    return "Other Exceptions";
                case AlertFilter_FilterTypes.Completion:
                    return "Completion";
                // Case order does not affect the result. RuleSetDisabled (12) is tested before
                // RuleSetEnabled (11) with no effect, since each value matches exactly one case.
                case AlertFilter_FilterTypes.RuleSetDisabled:
                    return "Job Disabled";
                case AlertFilter_FilterTypes.RuleSetEnabled:
                    return "Job Enabled";
                case AlertFilter_FilterTypes.RootPathDisabled:
                    return "Root Path Disabled";
                case AlertFilter_FilterTypes.RootPathEnabled:
                    return "Root Path Enabled";
                case AlertFilter_FilterTypes.ScheduleForRootStarted:
                    return "Schedule Started";
                case AlertFilter_FilterTypes.RuleSetAlters:
                    return "Job or Root Path is Added or Altered";
                case AlertFilter_FilterTypes.RuleSetDeletes:
                    return "Job or Root Path is Deleted";
                case AlertFilter_FilterTypes.RestoreActions:
                    return "Restore Action Completed";
                // Reached by NotSet (0), by every type from Abort (19) to System (47), and by any
                // short cast to this enum that names no member, such as
                // (AlertFilter_FilterTypes)500.
                default:
                    return "Unknown";
            }
        }

        /// <summary>
        /// Bit set for an agent configuration. Each named option is one bit, so options combine
        /// with | and are tested with &amp; or HasFlag. 0x0002 has no name, and the names stop at
        /// 0x08000000, which leaves the four top bits free; Agent_ConfigsFlags.Listen uses one of
        /// them.
        /// </summary>
        [Flags]
        public enum AgentConfig_Flags {
            None = 0x0000,
            AnnounceToDiscovery = 0x0001,
            DiscoveryProxy      = 0x0004,
            Discovered          = 0x0008,
            LocalDefinition     = 0x0010,
            Defaulted           = 0x0020,
            UseForConfiguration = 0x0040,
            OmitAsDefaultConnection = 0x0080,
            // The names the agent, status, scheduler and desktop parts use.
            AnnounceDiscovery   = AnnounceToDiscovery,
            DefaultConfig       = Defaulted,
            /// <summary>
            /// The options from here up are single bits from 0x100 to 0x08000000. Scheduler and
            /// ComServer are aliases, so setting Scheduler and then testing AglFlag_HasScheduler
            /// reports true: an alias and its target can never differ.
            /// </summary>
            AglFlag_HasScheduler = 0x00000100,
            Scheduler           = AglFlag_HasScheduler,
            Agent_ConfigEncrypt = 0x00000200,
            Agent_DoNotUse      = 0x00000400,
            Agent_IsStatusServer = 0x00000800,
            AnnounceOnSureSyncService = 0x00001000,
            ConnectToSureSyncService = 0x00002000,
            ConfigCreatedOnServer = 0x00004000,
            ServerDefaultConfig = 0x00008000,
            FileIOService       = 0x00010000,
            ComServer           = FileIOService,
            InitializedTestEntry = 0x00020000,
            Listen_Binary       = 0x00040000,
            LocalPopulate_WCFCert = 0x00080000,
            OverwriteUserChanges = 0x00100000,
            RequireAgent        = 0x00200000,
            SrvLocalService     = 0x00400000,
            UserHasHitCancelOnFirstConnectPopup = 0x00800000,
            ValidateEncryption  = 0x01000000,
            aFlg_ActionsAppMonitor = 0x02000000,
            acfJob_Remote       = 0x04000000,
            UseOutboundProxySetting = 0x08000000,
        }

        /// <summary>
        /// Connection options. Only Defaulted (0x1) is named, so any other set bit shows as a
        /// number in ToString.
        /// </summary>
        [Flags]
        public enum AgentConnnection_Flags {
            None      = 0x0000,
            Defaulted = 0x0001,
        }

        /// <summary>
        /// Log and WriteToEventLog are the same bit, 0x1. AlertDefnFlags below repeats both bits
        /// under its own names.
        /// </summary>
        [Flags]
        public enum AlertDefn_Flags {
            None            = 0x0000,
            WriteToEventLog = 0x0001,
            SuppressEMail   = 0x0002,
            Log             = WriteToEventLog,
        }

        /// <summary>
        /// Alert filter types are stored as a short, so every member must fit in -32768 to 32767;
        /// the highest, System, is 47. Members without an initializer count on from the one before:
        /// NotSet is 0, JobFail 1, and so on up to RestoreActions at 18.
        /// </summary>
        public enum AlertFilter_FilterTypes : short {
            NotSet,

            // really list of issues
            JobFail,
            Offline,
            DeadlineMissed,
            MultiChanges,
            Unlicensed,
            MachineAuthentication,
            AccountAuthentication,
            Warning,
            Exception,

            // the completions
            Completion,
            RuleSetEnabled,
            RuleSetDisabled,
            RootPathEnabled,

            // alerts
            RootPathDisabled,
            ScheduleForRootStarted,
            RuleSetDeletes,
            RuleSetAlters,

            RestoreActions,

            /// <summary>
            /// LastEnumValue is 18, the value of RestoreActions. A loop from JobFail to
            /// LastEnumValue visits the eighteen labelled types and stops before Abort.
            /// </summary>
            LastEnumValue = RestoreActions,

            // The names the alert parts use for the types above.
            None = NotSet,
            none = NotSet,
            Undefined = NotSet,
            cJobFailure = JobFail,
            Failure = JobFail,
            cOffline = Offline,
            cMissedSchedule = DeadlineMissed,
            Deadline = DeadlineMissed,
            cFileChangeCollision = MultiChanges,
            MultiChange = MultiChanges,
            cUnlicensed = Unlicensed,
            SerialNumber = Unlicensed,
            cMachineIdMismatch = MachineAuthentication,
            MachineId = MachineAuthentication,
            cLoginFailure = AccountAuthentication,
            Login = AccountAuthentication,
            cOtherWarnings = Warning,
            AllOtherWarnings = Warning,
            cOtherExceptions = Exception,
            cScheduleCompletions = Completion,
            Complete = Completion,
            cRuleSetEnabled = RuleSetEnabled,
            cRuleSetDisabled = RuleSetDisabled,
            cRootPathEnabled = RootPathEnabled,
            RootFilePathEnabled = RootPathEnabled,
            cRootPathDisabled = RootPathDisabled,
            RootFilePathDisabled = RootPathDisabled,
            cRootPathScheduleStarted = ScheduleForRootStarted,
            ScheduleStarted = ScheduleForRootStarted,
            cRuleSetDeleted = RuleSetDeletes,
            RuleSetDeleted = RuleSetDeletes,
            cRuleSetChanged = RuleSetAlters,
            RuleSetAltered = RuleSetAlters,
            cAdHocCopyRestore = RestoreActions,
            Restore = RestoreActions,

            // Filter types of the other alert parts that have no type above; they lie beyond
            // LastEnumValue, so the range of the types above is unchanged.
            Abort = 19,
            AllRetriesFailed,
            AllWarnings,
            AutoVerificationFailed,
            ConcurrentJobErrorOrAbort,
            DriverMissing,
            FailedConnection,
            InsufficientDestinationStorage,
            MissedConcurrentJob,
            TerminatedByUser,
            AvgCPUTimeOptIOActionGT,
            TotalCountGT,
            AlertFilter_AnyFile,
            AlertFilter_AnyDirectory,
            AlertFilter_AnyRoot,
            EalrtFilter_Any_Relations,
            File,
            Backup,
            Client,
            DataLoss,
            FilterDataBase,
            Operational,
            Performance,
            RsrchDVD,
            Rules,
            Service,
            Storage,
            SureSync,
            System,
        }

        /// <summary>
        /// AlertDefn_Flags under the names the alert library uses.
        /// </summary>
        [Flags]
        public enum AlertDefnFlags {
            None                   = 0x0000,
            /// <summary>
            /// Defined from AlertDefn_Flags, so IsEventLogAlert is 0x1 and IsEMailAlertSuppressed
            /// is 0x2. A cast between the two enums keeps each option because the bits match.
            /// </summary>
            IsEventLogAlert        = AlertDefn_Flags.WriteToEventLog,
            IsEMailAlertSuppressed = AlertDefn_Flags.SuppressEMail,
        }

        /// <summary>
        /// AlertFilter_Flags under the names the alert parts use; a disabled filter is one that
        /// blocks its alert.
        /// </summary>
        [Flags]
        public enum AlertFilterFlags {
            None                                     = 0x0000,
            /// <summary>
            /// IsDisabled takes its value from BlockAlert (0x1) in AlertFilter_Flags, which is
            /// declared further down; C# lets one enum refer to another regardless of order. The
            /// remaining options are single bits from 0x2 to 0x40.
            /// </summary>
            IsDisabled                               = AlertFilter_Flags.BlockAlert,
            AlertFilterFlags_IncludeResolved         = 0x0002,
            AlertFilterFlags_IncludeUnResolved       = 0x0004,
            AlertFilterFlags_UseScheduleId           = 0x0008,
            AlertFilterFlags_RelationsBroken         = 0x0010,
            AlertFilterFlags_FolderMatchesRelation   = 0x0020,
            AlertFilterFlags_FileNameMatchesRelation = 0x0040,
        }

        /// <summary>
        /// AgentConfig_Flags under the names the server set and the service base use.
        /// </summary>
        [Flags]
        public enum Agent_ConfigsFlags {
            None          = 0x0000,
            /// <summary>
            /// Listen_Binary reuses 0x00040000 from AgentConfig_Flags. Listen (0x10000000) lies
            /// above every bit AgentConfig_Flags names, so a cast into that enum carries Listen
            /// across as an unnamed bit.
            /// </summary>
            Listen_Binary = AgentConfig_Flags.Listen_Binary,
            Listen        = 0x10000000,
        }

        /// <summary>
        /// Has one option, AllowsServiceDiscovery, on the same bit (0x1) as
        /// AgentConfig_Flags.AnnounceToDiscovery.
        /// </summary>
        [Flags]
        public enum AgentConfigFlags {
            None                   = 0x0000,
            AllowsServiceDiscovery = AgentConfig_Flags.AnnounceToDiscovery,
        }

        [Flags]
        public enum AlertFilter_Flags {
            None        = 0x0000,
            BlockAlert  = 0x0001,
        }

        /// <summary>
        /// Not a flags enum: a filter is in exactly one state. None is 0, the default of a new
        /// field. Alert and Add share the value 2, and Block follows at 3.
        /// </summary>
        public enum AlertFilter_States {
            None = 0,
            Inherited = 1,
            Alert,
            Add = Alert,
            Block
        }

        /// <summary>
        /// Two independent bits. A value of 0x3 means the alert came from a completed action and
        /// still has to be sent.
        /// </summary>
        [Flags]
        public enum Alert_Flags {
            None                    = 0x0000,
            FromCompletedAction     = 0x0001,
            AlertNeedsToBeSent      = 0x0002,
        }

        /// <summary>
        /// Each time unit has its own bit, and the IntervalFlag_ names are aliases of the same four
        /// bits. Nothing here stops more than one unit being set at once.
        /// </summary>
        [Flags]
        public enum ArchiveRuleInterval_Flags {
            None    = 0x00000000,
            Days    = 0x00000001,
            Weeks   = 0x00000002,
            Months  = 0x00000004,
            Years   = 0x00000008,
            IntervalFlag_Days   = Days,
            IntervalFlag_Weeks  = Weeks,
            IntervalFlag_Months = Months,
            IntervalFlag_Years  = Years,
        }

        /// <summary>
        /// Binding kinds stored as an int, not flags, so a connection has a single binding. Every
        /// value from 0 to 18 is named: 1 and 2 are the named-pipe and TCP bindings, 3 to 14 and 18
        /// come from the alias block, and 15 to 17 are UDP, ServiceBus and gRPC.
        /// </summary>
        public enum BindingTypes : int {
            NetNamedPipe    = 1,
            NetTcp          = 2,
            UDP             = 15,
            ServiceBus      = 16,
            gRPC            = 17,
            // The names the connection parts use; the bindings they add fill the gap from 3.
            None            = 0,
            NoneBinding     = None,
            NotSet          = None,
            NamedPipe       = NetNamedPipe,
            NetNamedPipeBinding = NetNamedPipe,
            wcf_netNamedPipeBinding = NetNamedPipe,
            TCP             = NetTcp,
            NetTCP          = NetTcp,
            NetTcpBinding   = NetTcp,
            wcf_netTcpBinding = NetTcp,
            /// <summary>
            /// Primary is another name for NetTcp (2), so asking for the primary binding gives the
            /// same value as asking for TCP.
            /// </summary>
            Primary         = NetTcp,
            ComplexUDP      = UDP,
            HTTP            = 3,
            BasicHTTP       = HTTP,
            wcf_BasicHttpBinding = HTTP,
            WebHTTP         = 4,
            wcf_WSDualHttpBinding = 5,
            wcf_WS2007HttpBinding = 6,
            wcf_WS2007FederationHttpBinding = 7,
            wcf_netMsmqBinding = 8,
            wcf_netTcpBinding_PortSharing = 9,
            wcf_netTcpRelayBinding = 10,
            wcf_BasicHttpRelayBinding = 11,
            json_HttpNetMessage = 12,
            json_WebSocketsNetMessage = 13,
            json_TlsWebSocketsNetMessage = 14,
            NetTcpCachedEndpoint = 18,
        }

        /// <summary>
        /// Eight one-letter codes. Each pair with and without the Cr suffix uses its own letter,
        /// and no two codes share a letter, so a code read back maps to exactly one property. Each
        /// property is get-only with an initializer, so it always returns the same string.
        /// </summary>
        public static string ArchFT_File { get; } = "F";
        public static string ArchFT_FileCr { get; } = "G";
        public static string ArchFT_Delete { get; } = "D";
        public static string ArchFT_DirAdd { get; } = "B";
        public static string ArchFT_DirAddCr { get; } = "C";
        public static string ArchFT_DirDel { get; } = "R";
        public static string ArchFT_Attr { get; } = "A";
        public static string ArchFT_AttrCr { get; } = "K";

        /// <summary>
        /// This set, like several empty flag sets below, names only None. A nonzero value still
        /// casts to it but matches no name.
        /// </summary>
        [Flags]
        public enum ChangeLog_Flags
            {
            None                = 0x00000000,
            }

        [Flags]
        public enum CompletedActions_Flags {
            None    = 0x00000000,
            IsFolder = 0x00000001,
            IsInfo  = 0x00000002,
        }
        /// <summary>
        /// Single bits from 0x1 to 0x100. The 0X prefix in two of the values is the same
        /// hexadecimal prefix as 0x.
        /// </summary>
        [Flags]
        public enum DesktopFolders_Flags {
            None = 0x00000000,
            InheritSecurity = 0x00000001,
            PromptForEnableComment = 0X00000002,
            PromptForDisableComment = 0X00000004,
            IsEndpointGroup = 0x00000008,
            UsesSchedule = 0x00000010,
            Disabled = 0x00000020,
            HoldSchedule = 0x00000040,
            IsRestoreGroup = 0x00000080,
            UseOnlyPreferredHub = 0x00000100,
        }
        /// <summary>
        /// Node kinds of the desktop tree, numbered 1 to 8. IntervalSets and EndpointClients follow
        /// Schedules as 4 and 5, Restores is pinned at 6, and Triggers and TriggerEventGroups
        /// continue at 7 and 8. No member is 0, so a new field holds an unnamed value until it is
        /// set.
        /// </summary>
        public enum DesktopRootNodeTypes {
            Computers = 1,
            RuleSets = 2,
            Schedules = 3,
            IntervalSets,
            EndpointClients,
            Restores = 6,
            Triggers,
            TriggerEventGroups,
        }

        /// <summary>
        /// Encryption choices, one per connection (not flags). The values fall into separate
        /// ranges: 1 to 4, 10 to 13, 20 and 21, 100 to 103, and 255 for None, with 0 as the
        /// default.
        /// </summary>
        public enum EncryptionTypes {
            UseDefault                  = 0,
            Basic256                    = 1,
            Basic256Rsa15               = 2,
            Basic256Sha256              = 3,
            Basic256Sha256Rsa15         = 4,
            TripleDes                   = 10,
            TripleDesRsa15              = 11,
            TripleDesSha256             = 12,
            TripleDesSha256Rsa15        = 13,

            Transport                   = 100,
            TransportWithCredential     = 101,
            None                        = 255,
            // The names the connection parts use.
            NotSet                      = UseDefault,
            Default                     = UseDefault,
            From_Settings_Default_AES256 = UseDefault,
            /// <summary>
            /// Invalid is -1, outside every other range, so it cannot be confused with the default
            /// 0.
            /// </summary>
            Invalid                     = -1,
            CompressOnly                = 20,
            LocalMachine                = 21,
            Certificate                 = 102,
            TransportCertEncryption     = Certificate,
            Required                    = 103,
        }
        [Flags]
        public enum EndpointRootPath_Flags {
            None = 0x00000000,
            ArchiveDestination = 0x00000001,
        }

        [Flags]
        public enum FileIdDefinition_Flags {
            None = 0x00000000,
        }

        /// <summary>
        /// Each option is its own bit, from 0x1 to 0x00020000. SHA512Crypto and SHA256Crypto are
        /// separate bits, so nothing here keeps both from being set at once.
        /// </summary>
        [Flags]
        public enum FileState_Flags {
            None                = 0x00000000,
            MayNotExist         = 0x00000001,
            SHA512Crypto        = 0x00000002,
            SHA256Crypto        = 0x00000004,
            ArchiveAttrsOnly    = 0x00000008,
            ForBackupFile       = 0x00000010,
            FromJournal         = 0x00000020,
            FromMFTAction       = 0x00000040,
            FromScan            = 0x00000080,
            FromRenameNew       = 0x00000100,
            FromRenameOld       = 0x00000200,
            ArchiveFolder       = 0x00000400,
            ArchiveDelete       = 0x00000800,
            ArchiveFile         = 0x00001000,
            SkipChangeCompare   = 0x00002000,
            ArchiveDateStream   = 0x00004000,
            ParentIdInPath      = 0x00008000,
            CreateJournalEvent  = 0x00010000,
            IgnoreInStateLoads  = 0x00020000,
        }

        /// <summary>
        /// A fixed Guid, created once when the class is first used. Guid is a value type, so each
        /// read yields a copy, and == compares the values.
        /// </summary>
        public static Guid AlwaysOnIntervalId { get; } = new Guid("B7999BC2-0E25-44A8-B43A-187434282271");

        [Flags]
        public enum HistoryDatabase_Flags {
            None     = 0x00000000,
        }
        [Flags]
        public enum HubControl_Flags {
            None     = 0x00000000,
        }
        /// <summary>
        /// LessThan, GreaterThan, GreaterThanZero and OnlyZeroBytes are independent bits. Which
        /// combinations make sense is left to the code that reads them.
        /// </summary>
        [Flags]
        public enum IntervalSizeFilter_Flags {
            None            = 0x00000000,
            LessThan        = 0x00000001,
            GreaterThan     = 0x00000002,
            GreaterThanZero = 0x00000004,
            OnlyZeroBytes   = 0x00000008,
        }


        [Flags]
        public enum JobStatistics_Flags {
            None = 0x00000000,
            JobCompleted = 0x00000001,
        }

        /// <summary>
        /// A get-only limit of 768. MaxPathKeyLength next to it is a plain public static field
        /// instead: it starts at 400, and any assignment to it changes the value every later reader
        /// sees.
        /// </summary>
        public static int AzureMaxFolderSize { get; } = 768;
        public static int MaxPathKeyLength = 400;


        /// <summary>
        /// License product bits in an int. The first block uses 0x1 to 0x0800 and leaves 0x0040
        /// unnamed. RelationsFilePath takes 0x1000, and the license analysis bits sit at 0x00010000
        /// to 0x00800000, so the two groups never overlap and one value can carry both.
        /// </summary>
        [Flags]
        public enum ProductFlags {
            none            = 0x0000,
            SureSync        = 0x0001,
            MigratePro      = 0x0002,
            ComAgent        = 0x0004,
            ArchiveSource   = 0x0008,
            Locking         = 0x0010,
            SQLProtect      = 0x0020,
            SyncEndpoint    = 0x0080,
            ComAgentLicenseRequired = 0x0100,
            MFTHub          = 0x0200,
            MFTServer       = 0x0400,
            MFTClient       = 0x0800,
            // The names the license, server and desktop parts use for the same bits.
            kSureSync       = SureSync,
            kMigratePro     = MigratePro,
            /// <summary>
            /// ComService, ProductAgent and kComAgent are three more names for bit 0x0004, so
            /// testing any of them tests the same bit.
            /// </summary>
            ComService      = ComAgent,
            ProductAgent    = ComAgent,
            kComAgent       = ComAgent,
            kArchiveSrc     = ArchiveSource,
            kLocking        = Locking,
            kSQLProtect     = SQLProtect,
            SureSyncEndpoint = SyncEndpoint,
            kSyncEndPoint   = SyncEndpoint,
            kComAgentUse    = ComAgentLicenseRequired,
            RelationsFilePath = 0x1000,
            // Licensed feature bits of the license analysis product.
            spdDir          = 0x00010000,
            spdServer       = 0x00020000,
            spdDel          = 0x00040000,
            spdSqlDir       = 0x00080000,
            spdSLM          = 0x00100000,
            spdSLMAnl       = 0x00200000,
            spdTelLog       = 0x00400000,
            spdDirHist      = 0x00800000,
        }
        /// <summary>
        /// Action codes stored in a byte, so every value must stay within 0 to 255. The codes run 0
        /// to 22, then 30 to 47, 49, 51 and 52. The values 23 to 29, 48 and 50 are unnamed but
        /// still cast to this type without error.
        /// </summary>
        public enum QueuedAction_ActionCodes : byte {
            None        = 0,
            Copy        = 1,
            Move        = 2,
            Delete      = 3,
            Alter       = 4,
            Rename      = 5,
            ArchiveAdd  = 6,
            ArchiveDelete = 7,
            ArchiveAlter= 8,
            Compare     = 9,
            Create      = 10,
            FileExists  = 11,
            FolderExists = 12,
            OpenFile    = 13,
            CloseFile   = 14,
            CloseFileSuccess = 15,
            ReadFileBlock = 16,
            WriteFileBlock = 17,
            StartDeltaCopy = 18,
            DeltaRequest = 19,
            ReturningDeltas = 20,
            JournalEvent = 21,
            JournalEventBusy = 22,
            FindData    = 30,
            ServerInfo  = 31,
            PathInfo    = 32,
            VolumeInfo  = 33,
            PrepareForCopy = 34,
            ConnectToPath = 35,
            FileUtility = 36,
            PauseCopyBlockSends = 37,
            ResumeCopyBlockSends = 38,
            CopyBlockError = 39,
            CancelFileActions = 40,
            SQLBackupDb  = 41,
            ForwardRequest = 42,
            RefreshConfig = 43,
            SQLRestoreDb = 44,
            CancelJobTasks = 45,
            ExecuteStartScript = 46,
            ExecuteEndScript = 47,
            DeleteTempFiles = 49,
            ArchiveDeleteDir = 51,
            ArchiveAlterDir = 52,
            }
        /// <summary>
        /// Queued action options. No member is 0, so a value with no options set prints as 0 in
        /// ToString. The options use the low bits 0x1 to 0x200, and RetryReasonMask covers the high
        /// byte.
        /// </summary>
        [Flags]
        public enum QueuedAction_Flags {
            ForBackupFile     = 0x00000001,
            ForAchiveThin     = 0x00000002,
            AllowCheckpoint   = 0x00000004,
            Folder            = 0x00000008,
            HasStateScanTrigger= 0x00000010,
            SkipChangeCompare = 0x00000020,
            UseSourceInstance = 0x00000040,
            CreateDestAsArchive = 0x00000080,
            AllowTruncateDelete = 0x00000100,
            StoreAndForward   = 0x00000200,
            /// <summary>
            /// 0xff000000 does not fit in an int, so the unchecked cast makes it -16777216, the top
            /// eight bits. A reason is read with flags &amp; RetryReasonMask. Shifting that result
            /// right by 24 on an int sign-extends, so a stored reason of 0x80 comes out as -128
            /// unless it is masked again with 0xff.
            /// </summary>
            RetryReasonMask   = unchecked((int)0xff000000),
        }
        [Flags]
        public enum QueuedArchiveThin_Flags {
            None = 0x00000000,
            ForStateClean       = 0x00000002,
            ForBackupRootThinning = 0x00000004,
        }

        /// <summary>
        /// Packs three fields into one int: options in the low bits (0x1 to 0x40, with 0x2
        /// unnamed), a scan reason in bits 16 to 23 selected by ScanReasonMask, and a retry reason
        /// in the high byte as in QueuedAction_Flags.
        /// </summary>
        [Flags]
        public enum QueuedFolderScan_Flags {
            None                  = 0x00000000,
            ScanSubfolders        = 0x00000001,
            Scheduled             = 0x00000004,
            FromSubfolder         = 0x00000008,
            RescanFolder          = 0x00000010,
            ForRelativeDateRule   = 0x00000020,
            IsFolder              = 0x00000040,
            /// <summary>
            /// The ScanReason_ members are numbers placed in bits 16 to 23, not single bits, so
            /// they overlap. RetryPathTooLong (0x00030000) contains the bits of ArchiveThin and
            /// NoJournal, so HasFlag(ScanReason_ArchiveThin) is true for it. Compare a reason with
            /// (flags &amp; ScanReasonMask) == reason instead; for 0x00030001 that gives
            /// RetryPathTooLong with ScanSubfolders set.
            /// </summary>
            ScanReasonMask        = 0x00ff0000,
            ScanReason_ArchiveThin          = 0x00010000,
            ScanReason_NoJournal            = 0x00020000,
            ScanReason_RetryPathTooLong     = 0x00030000,
            ScanReason_AgentOptimize        = 0x00040000,
            ScanReason_RenameUnMon          = 0x00050000,
            ScanReason_RenameFail           = 0x00060000,
            ScanReason_Rules                = 0x00070000,
            ScanReason_Requested            = 0x00080000,
            ScanReason_FirstUse             = 0x00090000,
            ScanReason_JobChanged           = 0x000a0000,
            ScanReason_NotEnoughHistory     = 0x000b0000,
            ScanReason_FRNNotFound          = 0x000c0000,
            ScanReason_VolChanged           = 0x000d0000,
            ScanReason_Retry                = 0x000e0000,
            ScanReason_AttemptFolderDelete  = 0x000f0000,
            /// <summary>
            /// Counting in hexadecimal, FileSizeRetry follows AttemptFolderDelete (0x0f) as 0x10,
            /// and the run continues to BackupRootThin at 0x17.
            /// </summary>
            ScanReason_FileSizeRetry        = 0x00100000,
            ScanReason_Requeue              = 0x00110000,
            ScanReason_TruncateDelete       = 0x00120000,
            ScanReason_OpenRetry            = 0x00130000,
            ScanReason_Changed              = 0x00140000,
            ScanReason_RetryPath            = 0x00150000,
            ScanReason_AdvOpenFileRetry     = 0x00160000,
            ScanReason_BackupRootThin       = 0x00170000,
            /// <summary>
            /// LargeJrnl, BadUSN and NewJournalId sit at 0xD0, 0xE0 and 0xF0 in the reason field.
            /// New running codes up to 0xCF therefore do not collide with them.
            /// </summary>
            ScanReason_LargeJrnl            = 0x00D00000,
            ScanReason_BadUSN               = 0x00E00000,
            ScanReason_NewJournalId         = 0x00F00000,
            RetryReasonMask       = unchecked((int)0xff000000),
            }
        /// <summary>
        /// Uses the same values as QueuedFolderScan_Flags for ScanSubfolders, RescanFolder,
        /// ForRelativeDateRule, IsFolder and both masks. A value cast between the two keeps these
        /// options and the reason fields; scan reasons themselves are not named here.
        /// </summary>
        [Flags]
        public enum QueuedStateScan_Flags {
            None                  = 0x00000000,
            ScanSubfolders        = 0x00000001,
            RescanFolder          = 0x00000010,
            ForRelativeDateRule   = 0x00000020,
            IsFolder              = 0x00000040,
            ScanReasonMask        = 0x00ff0000,
            RetryReasonMask       = unchecked((int)0xff000000),
        }
        [Flags]
        public enum RootCheckpoint_Flags {
            None = 0x00000000,
        }
        [Flags]
        public enum RootGroup_Flags {
            None = 0x00000000,
            RootGroupIsBeingDeleted = 0x00000001,
        }
        /// <summary>
        /// Root path options as single bits from 0x1 to 0x00400000. Names shared with RuleSet_Flags
        /// do not share bits: InheritSecurity is 0x00010000 here but 0x20 there, so casting one
        /// enum to the other does not carry the option across.
        /// </summary>
        [Flags]
        public enum RootPath_Flags {
            None                    = 0x00000000,
            ConvertUNC              = 0x00000001,
            CreateRoot              = 0x00000002,
            NoDates                 = 0x00000004,
            IgnoreCase              = 0x00000008,
            Permissions             = 0x00000010,
            RasAutoClose            = 0x00000020,
            SuprsVolCheck           = 0x00000040,
            DateCreated             = 0x00000080,
            FirstUse                = 0x00000100,
            Archive                 = 0x00000200,
            ArchiveClean            = 0x00000400,
            Delete                  = 0x00000800,
            FtpPathAbsolute         = 0x00001000,
            RuleSetChanged          = 0x00002000,
            DisableMonitoring       = 0x00004000,
            BlockFileActions        = 0x00008000,
            InheritSecurity         = 0x00010000,
            FirstLevelFolders       = 0x00020000,
            ScanNotNeededOnScheduleStart = 0x00040000,
            ClientMachineVariableSubstituted = 0x00080000,
            HoldSchedule            = 0x00100000,
            RemoveDuplicateArchiveAttributes = 0x00200000,
            RootIsBeingDeleted      = 0x00400000,
        }
        /// <summary>
        /// Job options, one bit each from 0x1 to 0x00020000 with none skipped. The trace options
        /// are kept separately in RuleSet_Flags2.
        /// </summary>
        [Flags]
        public enum RuleSet_Flags {
            None                    = 0x00000000,
            UseLocking              = 0x00000001,
            CopyEvenIfStreams       = 0x00000002,
            UseChangeJournals       = 0x00000004,
            NoFolderTruncate        = 0x00000008,
            FirstLevelFolders       = 0x00000010,
            InheritSecurity         = 0x00000020,
            BlockFileActions        = 0x00000040,
            SkipTemporaryFiles      = 0x00000080,
            SkipHiddenSystemFiles   = 0x00000100,
            IsRestoreRuleSet        = 0x00000200,
            AllowStoreAndForward    = 0x00000400,
            AdHoc                   = 0x00000800,
            DeleteFilesOutsideRules = 0x00001000,
            UsesSchedule            = 0x00002000,
            HoldSchedule            = 0x00004000,
            UseOnlyPreferredHub     = 0x00008000,
            DeltaLAN                = 0x00010000,
            CompressTransmissions   = 0x00020000,
        }
        /// <summary>
        /// Trace bits. 0x4, 0x10 and 0x20 are unnamed.
        /// </summary>
        [Flags]
        public enum RuleSet_Flags2 {
            None                       = 0x00000000,
            TraceWrap                  = 0x00000001,
            TraceHubActions            = 0x00000002,
            TraceHubScanning           = 0x00000008,
            TraceFileIO                = 0x00000040,
            TraceJournal               = 0x00000080,
            TraceMemory                = 0x00000100,
            TraceSecurityDescriptors   = 0x00000200,
            TraceSkippedEvents         = 0x00000400,
            TraceTransmissionBuffers   = 0x00000800,
            TraceTransmissionHeader    = 0x00001000,
            TraceTransmissionSizes     = 0x00002000,
        }
        /// <summary>
        /// Rule kinds numbered without gaps from Unknown (0) through RestoreLatest (13).
        /// </summary>
        public enum Rule_DefTypes {
            Unknown = 0,
            Mirror,
            MultiMirror,
            Exchanging,
            RecentMaster,
            DifferingMaster,
            ForcedMaster,
            Skip,
            Delete,
            Move,
            Compare,
            RestoreAll,
            RestoreDiff,
            RestoreLatest,
            /// <summary>
            /// MaxIdx equals the highest value, 13, so an array indexed by these values needs 14
            /// entries. Skip, Delete, Move and the three restore kinds have the same numbers as in
            /// Rule_Methods (7, 8, 9, 11, 12, 13), so a cast between the two enums keeps them.
            /// </summary>
            MaxIdx = RestoreLatest,
            }
        /// <summary>
        /// All 32 bits of the int are in play. ForceDeltasOn uses the sign bit through an unchecked
        /// cast, which makes it int.MinValue, while 0x2, 0x00020000 and 0x00100000 are unnamed.
        /// ForceDeltasOff and ForceDeltasOn are separate bits and can both be set.
        /// </summary>
        [Flags]
        public enum Rule_Flags {
            None                    = 0x00000000,
            CopyLatest              = 0x00000001,
            AttrOnCopies            = 0x00000004,
            Permissions             = 0x00000008,
            Auditing                = 0x00000010,
            CopyOwner               = 0x00000020,
            ClearSourceArchive      = 0x00000040,
            CopyOpen                = 0x00000080,
            ForceDestClosed         = 0x00000100,
            FileMustExist           = 0x00000200,
            FolderMustExist         = 0x00000400,
            KeepOrigSecurity        = 0x00000800,
            CopyFolderSecurity      = 0x00001000,
            CopyFileSecurity        = 0x00002000,
            SizeDiffDateSame        = 0x00004000,
            SizeDiffDateSameOpts    = 0x00008000,
            AllDestinations         = 0x00010000,
            CompareBytes            = 0x00040000,
            CompareOneCRC           = 0x00080000,
            RestorePermissions      = 0x00200000,
            ArchivingSecurity       = 0x00400000,
            ArchiveAccessInherit    = 0x00800000,
            ArchiveAccessCopied     = 0x01000000,
            ArchiveAccessCustom     = 0x02000000,
            ScanAllSecurity         = 0x04000000,
            OnlyUserAlters          = 0x08000000,
            AdvCopyOpen             = 0x10000000,
            AdvCopyOpenForce        = 0x20000000,
            ForceDeltasOff          = 0x40000000,
            ForceDeltasOn           = unchecked((int)0x80000000),
        }
        /// <summary>
        /// Each Use...Method option is its own bit, from 0x00400000 to 0x08000000. Nothing here
        /// limits a rule to one of them.
        /// </summary>
        [Flags]
        public enum Rule_Flags2 {
            None                    = 0x00000000,
            AlwaysCompress          = 0x00004000,
            MatchSourceCompression  = 0x00008000,
            InheritCompression      = 0x00010000,
            DoNotCopyStreams        = 0x00020000,
            CopyReparseStream       = 0x00080000,
            CopyIndexAttr           = 0x00200000,
            UseMirrorMethod         = 0x00400000,
            UseDifferingMethod      = 0x00800000,
            UseRecentMethod         = 0x01000000,
            UseForcedMethod         = 0x02000000,
            UseMultiWayMethod       = 0x04000000,
            UseExchangingMethod     = 0x08000000,
            DoNotMoveFolders        = 0x10000000,
        }
        /// <summary>
        /// Methods stored as a short. Unknown is 0 and Copy 1; Skip is pinned at 7, so Delete and
        /// Move follow as 8 and 9; RestoreAll is pinned at 11, with RestoreDiff and RestoreLatest
        /// at 12 and 13. Values 2 to 6 and 10 have no name. Casting Rule_DefTypes.Mirror (1)
        /// therefore gives Copy, while MultiMirror (2) gives an unnamed method.
        /// </summary>
        public enum Rule_Methods : short {
            Unknown = 0,
            Copy,
            Skip = 7,
            Delete,
            Move,
            RestoreAll = 11,
            RestoreDiff,
            RestoreLatest,
            MaxIdx = RestoreLatest,
            }
        /// <summary>
        /// RuleCopyAllSecurityObj (0x7) is the union of the three copy bits, so
        /// HasFlag(RuleCopyAllSecurityObj) is true only when permissions, auditing and owner are
        /// all set. RuleCopyNoSecurity is 0, and HasFlag with a zero argument returns true for any
        /// value.
        /// </summary>
        [Flags]
        public enum Rule_PermissionMaskEnum {
            RuleCopyNoSecurity      = 0x00000000,
            RuleCopyPermissions     = 0x00000001,
            RuleCopyAuditing        = 0x00000002,
            RuleCopyOwner           = 0x00000004,
            RuleCopyAllSecurityObj  = 0x00000007
        }
        /// <summary>
        /// Schedule options as single bits from 0x1 to 0x00200000, then RemoteStartScript and
        /// RemoteEndScript at 0x08000000 and 0x10000000. The bits between them are unnamed.
        /// </summary>
        [Flags]
        public enum Schedule_Flags
        {
            None                       = 0x00000000,
            WasHeld                    = 0x00000001,
            WasDone                    = 0x00000002,
            Retry                      = 0x00000004,
            InheritSecurity            = 0x00000008,
            AlertMissed                = 0x00000010,
            DailyTerm                  = 0x00000020,
            AnyServer                  = 0x00000040,
            TraceJob                   = 0x00000080,
            TraceWrap                  = 0x00000100,
            TraceIO                    = 0x00000200,
            TraceJrnl                  = 0x00000400,
            TraceJrnlSkipped           = 0x00000800,
            BlockLevel                 = 0x00001000,
            LockFiles                  = 0x00002000,
            TraceDriver                = 0x00004000,
            WriteFileStatistics        = 0x00008000,
            CancelCopiesAtIntervalEnd  = 0x00010000,
            TraceDetails               = 0x00020000,
            Held                       = 0x00040000,
            ClearLocks                 = 0x00080000,
            TraceTransHeaders                 = 0x00100000,
            TraceMemory                = 0x00200000,
            RemoteStartScript          = 0x08000000,
            RemoteEndScript            = 0x10000000,
          }
        /// <summary>
        /// Stored as a byte: None 0, FromStart 1, FromEnd 2. A schedule repeats in one mode only,
        /// so these are not flags.
        /// </summary>
        public enum Schedule_RepeatValues : byte {
            None        = 0,
            FromStart,
            FromEnd,
            }
        /// <summary>
        /// No member is 0, so a folder with neither option set holds an unnamed value.
        /// </summary>
        [Flags]
        public enum ServerFolder_Flags {
            InheritSecurity = 0x01,
            IsStatic        = 0x02,
        }

        /// <summary>
        /// Folder kinds stored in a byte and numbered 1 to 10. Each kind except UserDefined has a
        /// fixed id among the ServerFolderId_ properties at the end of the class.
        /// </summary>
        public enum ServerFolder_Types : byte {
            Hubs = 1,
            Servers,
            Workstations,
            UserDefined,
            StorageAccounts,
            AmazonAccounts,
            AzureAccounts,
            GoogleAccounts,
            FTPServers,
            FileCatalystServers
        }

        /// <summary>
        /// Server options as single bits from 0x1 to 0x00040000, then RequiresActivation at
        /// 0x00800000. The bits 0x00080000 to 0x00400000 are unnamed.
        /// </summary>
        [Flags]
        public enum Server_Flags {
            None                        = 0x00000000,
            HubCanInitiateConnection    = 0x00000001,
            Workstation                 = 0x00000002,
            CheckLicense                = 0x00000004,
            TraceAllJobsHub             = 0x00000008,
            TraceAllJobsWrap            = 0x00000010,
            DFS_Root                    = 0x00000020,
            FTP                         = 0x00000040,
            TraceAllJobsIO              = 0x00000080,
            InheritSecurity             = 0x00000100,
            LockingDriverInstalled      = 0x00000200,
            EndpointClient              = 0x00000400,
            EndpointClientEnabled       = 0x00000800,
            UseSQLWindowsAuth           = 0x00001000,
            UseSQLAuth                  = 0x00002000,
            CompressTransmissions       = 0x00004000,
            ForceUDPProtocol            = 0x00008000,
            BlockFileActions            = 0x00010000,
            TraceAllJobsJournal         = 0x00020000,
            UseLocalSystemForIO         = 0x00040000,
            RequiresActivation          = 0x00800000,
        }
        /// <summary>
        /// Service options, one bit each from 0x1 to 0x04000000 in this first block.
        /// </summary>
        [Flags]
        public enum Server_ServiceConfigsFlags {
            None = 0x00000000,
            TraceIO                          = 0x00000001,
            TraceIOWrap                      = 0x00000002,
            TraceJournal                     = 0x00000004,
            TraceJournalWrap                 = 0x00000008,
            TraceStatus                      = 0x00000010,
            TraceStatusWrap                  = 0x00000020,
            DiscoverOtherServices            = 0x00000040,
            Scheduler                        = 0x00000080,
            TraceDriver                      = 0x00000100,
            ImportedConfig                   = 0x00000200,
            ManualAdd                        = 0x00000400,
            IsWorkstation                    = 0x00000800,
            TraceClientJob                   = 0x00001000,
            TraceClientIO                    = 0x00002000,
            TraceClientJournal               = 0x00004000,
            TraceClientWrap                  = 0x00008000,
            TraceTrayApp                     = 0x00010000,
            TraceHubService                  = 0x00020000,
            TraceHubServiceWrap              = 0x00040000,
            DisplayUACPrompt                 = 0x00080000,
            TraceIOForAllRuleSets            = 0x00100000,
            TraceJournalForAllRuleSets       = 0x00200000,
            ImportedConfigFile               = 0x00400000,
            IncludeStandAloneJobs            = 0x00800000,
            ClientCreatesConnection          = 0x01000000,
            OpenHandlesOnLockedReplicaFiles  = 0x02000000,
            TraceTransmissionHeaders         = 0x04000000,
            // The names the service, status and connection parts use. The column is 32 bits wide,
            // so where a name has no match above it takes a bit whose name above no part uses;
            // no two options the parts use share a bit.
            AllowDiscovery                   = DiscoverOtherServices,
            /// <summary>
            /// RunsScheduler, scfScheduler and WmiScanTasks all equal Scheduler (0x80). Setting any
            /// of them sets them all, and the flags cannot tell which name a caller meant.
            /// </summary>
            RunsScheduler                    = Scheduler,
            scfScheduler                     = Scheduler,
            ConfiguredLocal                  = ManualAdd,
            DeployLocallyConfigured          = ImportedConfig,
            scfJustCreated                   = ImportedConfigFile,
            scfHubOnly                       = TraceHubService,
            TraceIOService                   = TraceIO,
            TraceIOServiceWrap               = TraceIOWrap,
            TraceJrnlService                 = TraceJournal,
            TraceJrnlServiceWrap             = TraceJournalWrap,
            TraceStatusService               = TraceStatus,
            TraceStatusServiceWrap           = TraceStatusWrap,
            TraceJrnlDriver                  = TraceDriver,
            TraceJrnlForAllRuleSets          = TraceJournalForAllRuleSets,
            SSTRACE                          = TraceClientJob,
            SSTRACEVerbose                   = TraceClientWrap,
            SSJAT                            = TraceClientJournal,
            SSJATLowOverhead                 = TraceClientIO,
            SSJATLimit                       = TraceTrayApp,
            SSJTReset                        = TraceHubServiceWrap,
            TraceReset                       = DisplayUACPrompt,
            TraceHiResTimeStamp              = TraceTransmissionHeaders,
            LogToFile                        = IncludeStandAloneJobs,
            /// <summary>
            /// TraceJrnlDriver2, UseUniqueListenPorts2, ErrorCheckFailover and IsDirty take the
            /// free bits 0x08000000 to 0x40000000. RequireHTTPS takes the sign bit, which the
            /// unchecked cast turns into int.MinValue.
            /// </summary>
            TraceJrnlDriver2                 = 0x08000000,
            LocalPopulate_WCFName            = ClientCreatesConnection,
            UseUniqueListenPorts2            = 0x10000000,
            ErrorCheckFailover               = 0x20000000,
            IsDirty                          = 0x40000000,
            RequireHTTPS                     = unchecked((int)0x80000000),
            // 017 gives a computer it adds this flag and lists the computers with Scheduler.
            WmiScanTasks                     = Scheduler,
            // 021 StatusMon: registering with a scheduler leaves its disabled schedules disabled (no part sets it).
            AglFlag_LeaveEnabled             = TraceHubServiceWrap,
        }
        [Flags]
        public enum SmtpProfile_Flags {
            None = 0x00000000,
            UseTLSEncryption = 0x00000001,
        }

        [Flags]
        public enum SmtpProfileFlags {
            None  = 0x00000000,
            /// <summary>
            /// IsSsl is defined from UseTLSEncryption (0x1), so a cast between SmtpProfile_Flags
            /// and SmtpProfileFlags keeps the option.
            /// </summary>
            IsSsl = SmtpProfile_Flags.UseTLSEncryption,
        }

        /// <summary>
        /// The trace options of Server_ServiceConfigsFlags under the names the service base uses.
        /// </summary>
        [Flags]
        public enum ServiceConfigsFlags {
            /// <summary>
            /// Only five bits are named: 0x1, 0x4, 0x10, 0x00020000 and 0x00040000. Casting a
            /// Server_ServiceConfigsFlags value keeps every other bit too, so a value read through
            /// this type may carry unnamed bits.
            /// </summary>
            None                            = 0x00000000,
            EnableIOTracing                 = Server_ServiceConfigsFlags.TraceIO,
            EnableJournalTracing            = Server_ServiceConfigsFlags.TraceJournal,
            EnableStatusTracing             = Server_ServiceConfigsFlags.TraceStatus,
            EnableHubOperationTracing       = Server_ServiceConfigsFlags.TraceHubService,
            EnableHubRemoteOperationTracing = Server_ServiceConfigsFlags.TraceHubServiceWrap,
        }

        /// <summary>
        /// Bits of an ObjectChange's Flags (ZendaTec ObjectChange.ObjChangeFlags) under the names
        /// the desktop tests, on the same bits: Deleted 0x2, Preview 0x8, Restore 0x20,
        /// SignalFromExternal 0x80. FromControlPanel takes a bit ObjChangeFlags leaves free.
        /// </summary>
        [Flags]
        public enum ObjectChangeFlags {
            None                  = 0x00000000,
            /// <summary>
            /// Remove and Delete name the same bit, so HasFlag(Delete) is true for a value built
            /// with Remove.
            /// </summary>
            Remove                = 0x00000002,
            Delete                = Remove,
            BeginPreviewMode      = 0x00000008,
            RestorePreviewSession = 0x00000020,
            FromServiceChange     = 0x00000080,
            FromControlPanel      = 0x20000000,
        }

        /// <summary>
        /// Kind of machine a server entry is; Unknown until the machine has answered.
        /// </summary>
        public enum ComServerTypes {
            /// <summary>
            /// Unknown is 0, the default of a new field, so an entry reads Unknown until a value is
            /// assigned.
            /// </summary>
            Unknown = 0,
            Workstation,
            Server,
            Ftp,
        }

        /// <summary>
        /// Storage kinds stored as a short, not flags. WindowsFileSystem is 0 and so the default. 3
        /// is unnamed, and pinning the next member at 4 makes the later ones 5 to 8.
        /// </summary>
        public enum StorageTypes : short {
            WindowsFileSystem = 0,
            FTP,
            AzureBlob,
            AzureTable = 4,
            AzureFile,
            Amazon,
            Google,
            FileCatalyst,
        }

        /// <summary>
        /// A fixed Guid created once at type initialization. As with AlwaysOnIntervalId, each read
        /// returns an equal copy.
        /// </summary>
        public static Guid ManualStartScheduleId { get; } = new Guid("18B95A17-18F0-4FFE-9F18-7946A17235CE");

        /// <summary>
        /// Independent options for a connection test; 0 means none are set.
        /// </summary>
        [Flags]
        public enum TestConnection_Options : int {
            None                    = 0x00000000,
            CreateDefaultIfNeeded   = 0x00000001,
            DropExistingConnection  = 0x00000002,
            Exchange_Suppress       = 0x00000004,
            Exchange_OnlyDestOutbound = 0x00000008,
        }
        /// <summary>
        /// Kinds of deleted object: None is 0, then RootPath 1 counting up to RootGroup 5.
        /// </summary>
        public enum Tombstone_DeleteTypes {
            None = 0,
            RootPath = 1,
            Volume,
            RuleSet,
            Server,
            RootGroup
            }
        [Flags]
        public enum Tombstone_Flags {
            None                   = 0x00000000,
        }

        [Flags]
        public enum TriggerAction_Flags {
            None = 0x00000000,
            OnlyOnSuccess = 0x00000001,
        }
        [Flags]
        public enum TriggerAction_Flags2 {
            None = 0x00000000,
            }
        /// <summary>
        /// Short codes starting at 1: RunSchedule is 1 and RunScript 2. 0 has no name.
        /// </summary>
        public enum TriggerAction_Types : short {
            RunSchedule = 1,
            RunScript,
        }
        /// <summary>
        /// LogicalOR, LogicalAND and LogicalNOT are separate bits (0x1, 0x2, 0x8), with
        /// InheritSecurity between them at 0x4. Nothing here prevents OR and AND being set
        /// together.
        /// </summary>
        [Flags]
        public enum TriggerEventGroup_Flags {
            None            = 0x00000000,
            LogicalOR       = 0x00000001,
            LogicalAND      = 0x00000002,
            InheritSecurity = 0x00000004,
            LogicalNOT      = 0x00000008,
        }
        [Flags]
        public enum TriggerEvent_Flags {
            None = 0x00000000,
            OnlyOnSuccess = 0x00000001,
        }

        /// <summary>
        /// Event kinds stored as a short, numbered 1 to 6 from ScheduleComplete to EventGroup. 0
        /// has no name.
        /// </summary>
        public enum TriggerEvent_TriggerEventTypes : short {
            ScheduleComplete = 1,
            RootFullySynced,
            TriggerSatisfied,
            TriggerActionCompleted,
            FileChanged,
            EventGroup,
        }
        [Flags]
        public enum Trigger_Flags {
            None = 0x00000000,
            InheritSecurity = 0x00000001,
        }
        /// <summary>
        /// Only None (0) is named, so any other short cast to this type matches no member.
        /// </summary>
        public enum Trigger_Types : short {
            None = 0x00,
        }
        /// <summary>
        /// Volume properties as single bits. 0x4 is unnamed, and NTFS and ReFS are separate bits.
        /// </summary>
        [Flags]
        public enum Volume_Flags {
            None                        = 0x00000000,
            NTFS                        = 0x00000001,
            ReFS                        = 0x00000002,
            UnexpectedVolumeChange      = 0x00000008,
            SupportsStreams             = 0x00000010,
            SupportsEncryption          = 0x00000020,
            UsesLocalTimeZones          = 0x00000040,
            SupportsPersistantACLs      = 0x00000080,
            VolumeIsBeingDeleted        = 0x00000100,
        }
        /// <summary>
        /// Fixed ids, one for each folder kind in ServerFolder_Types except UserDefined. Each is
        /// parsed from its braced string once, when the class is first used; the braces do not
        /// change the resulting Guid.
        /// </summary>
        public static Guid ServerFolderId_Hubs { get; } = new Guid("{F4AA7D87-1A86-4F98-95CC-8BE1B6D7D05F}");
        public static Guid ServerFolderId_Servers { get; } = new Guid("{17FC5A06-22B7-4B41-998D-29F36F9BB411}");
        public static Guid ServerFolderId_Workstations { get; } = new Guid("{32D96F10-A29D-46B8-8DBD-90506E50084A}");
        public static Guid ServerFolderId_StorageAccounts { get; } = new Guid("{19C844D4-0A2A-4EAB-A6E0-4EF6B9D680D5}");
        public static Guid ServerFolderId_AmazonAccounts { get; } = new Guid("{EB774E54-FA91-45CF-9BD8-1B2CAD74F9C8}");
        public static Guid ServerFolderId_AzureAccounts {  get; } = new Guid("{0E8D8AB1-1430-4DEE-84E7-6B9A744D5F3B}");
        public static Guid ServerFolderId_GoogleAccounts { get; } = new Guid("{1777DAE2-9637-47E4-AA7F-1AFD22BC88F1}");
        public static Guid ServerFolderId_FTPServers { get; } = new Guid("{9194241D-464C-4254-85E9-9576D6EC5EF8}");
        public static Guid ServerFolderId_FileCatalystServers { get; } = new Guid("{803C7D33-A3E0-4ABF-A7E5-697356E44A42}");
        }
    }
