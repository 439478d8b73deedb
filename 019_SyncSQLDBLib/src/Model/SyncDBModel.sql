-- SQL Server script that creates the tables of the sync database (the EF6 model SyncDBModel.csdl/.ssdl/.msl of 019).
-- The program makes the same tables itself when it creates a new database (SyncSQLDB.CreateNewDatabase: the model's
-- CreateDatabaseScript, the collation changes and DBInitialize.sql below, then its default rows). Run this in an empty
-- database (SQL Server 2008 or later, e.g. sqlcmd -S <server> -d <database> -i SyncDBModel.sql); the DBVersion row at the
-- end makes the program accept the database as current.

create table [dbo].[AgentAdapters] (
    [AgentAdapterId] [uniqueidentifier] not null,
    [AgentId] [int] not null,
    [AdapterName] [nvarchar](max) null,
    [AdapterId] [nvarchar](max) null,
    [NetworkInterfaceType] [int] not null,
    [Flags] [int] not null,
    [AlterDate] [datetime2](7) not null,
    [AlterUser] [nvarchar](max) null,
    primary key ([AgentAdapterId])
)
GO
create table [dbo].[AgentConfigs] (
    [AgentConfigId] [uniqueidentifier] not null,
    [AgentId] [int] not null,
    [PortNumber] [int] not null,
    [BindingType] [int] not null,
    [EncryptionType] [int] not null,
    [ListenAccessName] [nvarchar](max) null,
    [Flags] [int] not null,
    [AlterDate] [datetime2](7) not null,
    [AlterUser] [nvarchar](max) null,
    primary key ([AgentConfigId])
)
GO
create table [dbo].[AgentConnections] (
    [ConnectionId] [uniqueidentifier] not null,
    [SourceAgentId] [int] not null,
    [DestAgentId] [int] not null,
    [RoutingAgentId] [int] not null,
    [AgentConfigId] [uniqueidentifier] not null,
    [AccessName] [nvarchar](max) null,
    [BestBytesPerMS] [real] not null,
    [Compression] [tinyint] not null,
    [Latency] [real] not null,
    [LimitPercentOfNet] [real] not null,
    [LimitBytesPerMS] [real] not null,
    [PerformanceTestDate] [datetime2](7) not null,
    [Priority] [tinyint] not null,
    [SendIPAddress] [nvarchar](max) null,
    [TimeoutSeconds] [smallint] not null,
    [Flags] [int] not null,
    [AlterDate] [datetime2](7) not null,
    [AlterUser] [nvarchar](max) null,
    primary key ([ConnectionId])
)
GO
create table [dbo].[AlertDefns] (
    [AlertDefnId] [uniqueidentifier] not null,
    [AlertName] [nvarchar](max) null,
    [AlertAddresses] [nvarchar](max) null,
    [SMTPProfileId] [uniqueidentifier] not null,
    [Flags] [int] not null,
    [AlterDate] [datetime2](7) not null,
    [AlterUser] [nvarchar](max) null,
    primary key ([AlertDefnId])
)
GO
create table [dbo].[AlertFilters] (
    [AlertFilterId] [uniqueidentifier] not null,
    [AlertDefnId] [uniqueidentifier] not null,
    [ScheduleId] [int] not null,
    [RelationId] [int] not null,
    [FilterType] [smallint] not null,
    [FilterValue] [smallint] not null,
    [Flags] [int] not null,
    [AlterDate] [datetime2](7) not null,
    [AlterUser] [nvarchar](max) null,
    primary key ([AlertFilterId])
)
GO
create table [dbo].[Alerts] (
    [AlertId] [int] not null,
    [ScheduleId] [int] not null,
    [RelationId] [int] not null,
    [SourceRootId] [uniqueidentifier] not null,
    [DestRootId] [uniqueidentifier] not null,
    [FolderId] [bigint] not null,
    [FileName] [nvarchar](max) null,
    [DisplayPath] [nvarchar](max) null,
    [EventTime] [datetime2](7) not null,
    [ReportTime] [datetime2](7) not null,
    [IsResolved] [bit] not null,
    [ResolvedByUser] [nvarchar](max) null,
    [LastError] [int] not null,
    [EventSeverity] [tinyint] not null,
    [EventCategory] [smallint] not null,
    [AlertType] [smallint] not null,
    [Message] [nvarchar](max) null,
    [Flags] [int] not null,
    primary key ([AlertId])
)
GO
create table [dbo].[ArchiveRuleIntervals] (
    [ArchiveRuleIntervalId] [uniqueidentifier] not null,
    [ArchiveRuleId] [uniqueidentifier] not null,
    [IntervalEnd] [float] not null,
    [MaxVersions] [int] not null,
    [Flags] [int] not null,
    [AlterDate] [datetime2](7) not null,
    [AlterUser] [nvarchar](max) null,
    primary key ([ArchiveRuleIntervalId])
)
GO
create table [dbo].[ArchiveRules] (
    [ArchiveRuleId] [uniqueidentifier] not null,
    [ArchiveRuleName] [nvarchar](max) null,
    [ArchiveRetention] [float] not null,
    [RecentVersions] [int] not null,
    [Flags] [int] not null,
    [AlterDate] [datetime2](7) not null,
    [AlterUser] [nvarchar](max) null,
    primary key ([ArchiveRuleId])
)
GO
create table [dbo].[DesktopFolders] (
    [DesktopFolderId] [int] not null,
    [ParentDesktopFolderId] [int] null,
    [FolderName] [nvarchar](max) null,
    [FolderDescription] [nvarchar](max) null,
    [FolderGuid] [uniqueidentifier] null,
    [SystemFlags] [int] null,
    [NextSecurityId] [int] not null,
    [Flags] [int] not null,
    [AlterDate] [datetime2](7) not null,
    [AlterUser] [nvarchar](max) null,
    primary key ([DesktopFolderId])
)
GO
create table [dbo].[FileActions] (
    [RelationId] [int] not null,
    [FileId] [bigint] not null,
    [ParentFileId] [bigint] null,
    [FileNameKey] [nvarchar](255) not null,
    [FileName] [nvarchar](255) not null,
    [Method] [tinyint] not null,
    [IsFolder] [bit] not null,
    [SaveHistory] [bit] not null,
    [RuleNumber] [smallint] not null,
    [ArchiveVersion] [int] not null,
    [NextArchiveThin] [datetime2](7) null,
    [NextBackupThin] [datetime2](7) null,
    [Flags] [int] not null,
    primary key ([RelationId], [FileId])
)
GO
create table [dbo].[FileHistories] (
    [RelationId] [int] not null,
    [RootPathId] [uniqueidentifier] not null,
    [FileId] [bigint] not null,
    [FileName] [nvarchar](max) null,
    [FileAction] [tinyint] not null,
    [OrigFileAction] [tinyint] not null,
    [DirAction] [tinyint] not null,
    [OrigDirAction] [tinyint] not null,
    [ModificationDate] [datetime2](7) not null,
    [OrigModDate] [datetime2](7) not null,
    [CreateDate] [datetime2](7) not null,
    [Attributes] [int] not null,
    [OrigAttr] [int] not null,
    [FileSize] [bigint] not null,
    [Flags] [int] not null,
    primary key ([RelationId], [RootPathId], [FileId])
)
GO
create table [dbo].[FtpProfiles] (
    [FtpProfileID] [int] not null,
    [ProfileName] [nvarchar](max) null,
    [ConnectionType] [int] not null,
    [HostName] [nvarchar](max) null,
    [Port] [int] not null,
    [FtpSecurity] [int] not null,
    [ProxyType] [int] not null,
    [ProxyName] [nvarchar](max) null,
    [ProxyPort] [int] not null,
    [ProxyUserName] [nvarchar](max) null,
    [ProxyPassword] [nvarchar](max) null,
    [ProxyBypass] [nvarchar](max) null,
    [Passive] [bit] not null,
    [CertificatePath] [nvarchar](max) null,
    [CertificatePassword] [nvarchar](max) null,
    [CertificateStoreLocation] [int] not null,
    [CertificateStoreName] [int] not null,
    [TlsProtocols] [int] not null,
    [TlsCipherSuites] [int] not null,
    [UseClearCommandChannel] [bit] not null,
    [SSHFingerPrint] [nvarchar](max) null,
    [CertificateHash] [nvarchar](max) null,
    [ClientIdentifier] [nvarchar](max) null,
    [LocalWorkingDirectory] [nvarchar](max) null,
    [CongestionControlStrategy] [int] not null,
    [CongestionControlAggression] [int] not null,
    [Flags] [int] not null,
    [Flags2] [int] not null,
    [AlterDate] [datetime2](7) not null,
    [AlterUser] [nvarchar](max) null,
    primary key ([FtpProfileID])
)
GO
create table [dbo].[JobDefinitions] (
    [ScheduleId] [int] not null,
    [JobStep] [smallint] not null,
    [RelationId] [int] not null,
    [Flags] [int] not null,
    [AlterDate] [datetime2](7) not null,
    [AlterUser] [nvarchar](max) null,
    [JobType] [tinyint] not null default 0,
    primary key ([ScheduleId], [JobStep])
)
GO
create table [dbo].[JobLogs] (
    [ExecId] [int] not null,
    [EventNum] [int] not null,
    [EventTime] [datetime2](7) not null,
    [EventSeverity] [smallint] not null,
    [EventCategory] [smallint] not null,
    [EventDesc] [nvarchar](max) null,
    [AgentName] [nvarchar](max) null,
    [FileName] [nvarchar](max) null,
    [EventSource] [nvarchar](max) null,
    [UserId] [nvarchar](max) null,
    [ErrNum] [int] not null,
    [ScheduleId] [int] not null,
    [RelationId] [int] not null,
    [BytesCopied] [bigint] not null,
    [Duration] [float] not null,
    [Flags] [int] not null,
    primary key ([ExecId], [EventNum])
)
GO
create table [dbo].[JobStatistics] (
    [ExecId] [int] not null,
    [EventNum] [int] not null,
    [ScheduleId] [int] not null,
    [RelationId] [int] not null,
    [RootPathId] [uniqueidentifier] not null,
    [JobId] [uniqueidentifier] not null,
    [StartTime] [datetime2](7) not null,
    [CompletionTime] [datetime2](7) not null,
    [Duration] [float] not null,
    [BytesCopied] [bigint] not null,
    [BytesDeleted] [bigint] not null,
    [BytesTransmitted] [bigint] not null,
    [SourceBytes] [bigint] not null,
    [SourceBytesForDelta] [bigint] not null,
    [LocalDeltaBytes] [bigint] not null,
    [DeltaEfficiency] [real] not null,
    [FoldersAdded] [int] not null,
    [FoldersAltered] [int] not null,
    [FoldersRemoved] [int] not null,
    [FoldersScanned] [int] not null,
    [FilesAdded] [int] not null,
    [FilesReplaced] [int] not null,
    [FilesAltered] [int] not null,
    [FilesRemoved] [int] not null,
    [FilesScanned] [int] not null,
    [NumErrors] [int] not null,
    [NumExceptions] [int] not null,
    [Server] [nvarchar](max) null,
    [UserId] [nvarchar](max) null,
    [Subfolder] [nvarchar](max) null,
    [FileName] [nvarchar](max) null,
    [FileAction] [int] not null,
    [IsSource] [bit] not null,
    [UsedDeltas] [bit] not null,
    [Flags] [int] not null,
    primary key ([ExecId], [EventNum])
)
GO
create table [dbo].[Licenses] (
    [Serial] [nvarchar](128) not null,
    [License1] [nvarchar](max) null,
    [Flags] [int] not null,
    [AlterDate] [datetime2](7) not null,
    [AlterUser] [nvarchar](max) null,
    primary key ([Serial])
)
GO
create table [dbo].[SPI_Controls] (
    [ItemName] [nvarchar](128) not null,
    [CurrencyValue] [decimal](19, 4) not null,
    [DateValue] [datetime2](7) not null,
    [FloatValue] [float] not null,
    [BigIntValue] [bigint] not null,
    [ItemDescription] [nvarchar](max) null,
    [StringValue] [nvarchar](max) null,
    [AlterDate] [datetime2](7) not null,
    [AlterUser] [nvarchar](max) null,
    primary key ([ItemName])
)
GO
create table [dbo].[MonitorIntervals] (
    [IntervalId] [int] not null,
    [ScheduleId] [int] not null,
    [Weekdays] [nvarchar](max) null,
    [StartTime] [float] not null,
    [EndTime] [float] not null,
    [PriorityId] [int] not null,
    [FilterFileSize] [bigint] not null,
    [Flags] [int] not null,
    [AlterDate] [datetime2](7) not null,
    [AlterUser] [nvarchar](max) null,
    primary key ([IntervalId])
)
GO
create table [dbo].[Previews] (
    [ScheduleId] [int] not null,
    [RelationId] [int] not null,
    [EventId] [int] not null,
    [SourceRootId] [uniqueidentifier] not null,
    [OrigSourceRootId] [uniqueidentifier] not null,
    [FolderId] [bigint] not null,
    [FileName] [nvarchar](max) null,
    [FileAction] [tinyint] not null,
    [OrigFileAction] [tinyint] not null,
    [SourceModDate] [datetime2](7) not null,
    [SourceAttr] [int] not null,
    [SourceFileSize] [bigint] not null,
    [DestRootId] [uniqueidentifier] not null,
    [OrigDestRootId] [uniqueidentifier] not null,
    [DestModDate] [datetime2](7) not null,
    [DestCreateDate] [datetime2](7) not null,
    [DestAttr] [int] not null,
    [DestFileSize] [bigint] not null,
    [RuleNum] [smallint] not null,
    [ArchiveFileVerNum] [int] not null,
    [USN] [bigint] not null,
    [FileId] [bigint] not null,
    [NewFolderId] [bigint] not null,
    [NewFileName] [nvarchar](max) null,
    [TriggerRootIdx] [smallint] not null,
    [ArchiveVerPrior] [int] not null,
    [FileHistoryFlags] [int] not null,
    [ArchiveType] [tinyint] not null,
    [NumVersions] [smallint] not null,
    [ArchiveSelVerNum] [int] not null,
    [SourceCreateDate] [datetime2](7) not null,
    [Flags] [int] not null,
    primary key ([ScheduleId], [RelationId], [EventId])
)
GO
create table [dbo].[PriorityDefinitions] (
    [PriorityId] [int] not null,
    [PriorityName] [nvarchar](max) null,
    [MaxNetLoad] [tinyint] not null,
    [EventDelay] [float] not null,
    [TaskPriority] [int] not null,
    [NumThreads] [int] not null,
    [Flags] [int] not null,
    [AlterDate] [datetime2](7) not null,
    [AlterUser] [nvarchar](max) null,
    [PeakBandwidth] [int] not null,
    [MaxBlockSize] [int] not null,
    [RelationPriority] [int] not null,
    [StatisticPriority] [int] not null,
    primary key ([PriorityId])
)
GO
create table [dbo].[QueuedScans] (
    [QueuedScanId] [uniqueidentifier] not null,
    [RelationId] [int] not null,
    [FolderId] [bigint] not null,
    [RelativeScanPathKey] [nvarchar](400) not null,
    [RelativeScanPath] [nvarchar](max) not null,
    [WhenToScan] [datetime2](7) not null,
    [OrigWhenToScan] [datetime2](7) not null,
    [TriggerRootPathId] [uniqueidentifier] not null,
    [ScanReason] [smallint] not null,
    [RetryCount] [smallint] not null,
    [OpenRetryCount] [smallint] not null,
    [Priority] [tinyint] not null,
    [Flags] [int] not null,
    [JobContentId] [tinyint] not null default 0,
    primary key ([QueuedScanId])
)
GO
create table [dbo].[RelationJobs] (
    [RelationId] [int] not null,
    [DesktopFolderId] [int] not null,
    [RelationName] [nvarchar](max) null,
    [RelationDesc] [nvarchar](max) null,
    [RelationType] [tinyint] not null default 0,
    [LastExecuted] [datetime2](7) not null,
    [BusyMachine] [nvarchar](max) null,
    [LastScheduleId] [int] not null,
    [BusyScheduleId] [int] not null,
    [BusyExecId] [int] not null,
    [BusyProcessId] [int] not null,
    [BusyAgentId] [int] not null,
    [BusyJobId] [uniqueidentifier] not null,
    [UserId] [nvarchar](max) null,
    [SchedulerUsed] [nvarchar](max) null,
    [LastDuration] [float] not null,
    [LastBlocksize] [int] not null,
    [LastNumFiles] [int] not null,
    [LastNumScanned] [int] not null,
    [LastBytesPerSecond] [float] not null,
    [RetryFileCount] [smallint] not null,
    [RetryFileWait] [float] not null,
    [PriorityId] [int] not null,
    [Compression] [int] not null,
    [Encryption] [int] not null,
    [MaxDeletesWarning] [int] not null,
    [MaxDeletesCancel] [int] not null,
    [ScanSecurDate] [datetime2](7) not null,
    [NextSecurityId] [int] not null,
    [LastCompleted] [datetime2](7) not null,
    [LastFullScanDate] [datetime2](7) not null,
    [LastFullScanFiles] [int] not null,
    [LastFullScanDuration] [float] not null,
    [IsEndpointJob] [bit] not null,
    [Flags] [int] not null,
    [AlterDate] [datetime2](7) not null,
    [AlterUser] [nvarchar](max) null,
    primary key ([RelationId])
)
GO
create table [dbo].[RelationRulePaths] (
    [RelationId] [int] not null,
    [RootPathId] [uniqueidentifier] not null,
    [RuleNumber] [smallint] not null,
    [Action] [tinyint] not null,
    [Flags] [int] not null,
    [AlterDate] [datetime2](7) not null,
    [AlterUser] [nvarchar](max) null,
    primary key ([RelationId], [RootPathId], [RuleNumber])
)
GO
create table [dbo].[RelationRules] (
    [RelationId] [int] not null,
    [RuleNumber] [smallint] not null,
    [SubDir] [nvarchar](max) null,
    [FileMask] [nvarchar](max) null,
    [Method] [smallint] not null,
    [SaveHistory] [bit] not null,
    [DoSubs] [bit] not null,
    [IncludeAttr] [int] not null,
    [ExcludeAttr] [int] not null,
    [ForceAttrOn] [int] not null,
    [ForceAttrOff] [int] not null,
    [DateLow] [datetime2](7) not null,
    [DateHigh] [datetime2](7) not null,
    [DateRelative] [bit] not null,
    [RetryBusyCount] [smallint] not null,
    [RetryBusyWait] [float] not null,
    [FilterFileSize] [bigint] not null,
    [DeleteFileSize] [bigint] not null,
    [ArchiveRuleId] [uniqueidentifier] not null,
    [RestoreDate] [datetime2](7) not null,
    [MigratedUserPassword] [nvarchar](max) null,
    [NewUserName] [nvarchar](max) null,
    [NewGroupName] [nvarchar](max) null,
    [NewShareName] [nvarchar](max) null,
    [FolderIncludeAttr] [int] not null,
    [FolderExcludeAttr] [int] not null,
    [FolderForceAttrOn] [int] not null,
    [FolderForceAttrOff] [int] not null,
    [PriorityAdjust] [smallint] not null,
    [Flags] [int] not null,
    [Flags2] [int] not null,
    [AlterDate] [datetime2](7) not null,
    [AlterUser] [nvarchar](max) null,
    primary key ([RelationId], [RuleNumber])
)
GO
create table [dbo].[RootCheckpoints] (
    [RootPathId] [uniqueidentifier] not null,
    [JournalId] [bigint] not null,
    [USNCheckpoint] [bigint] not null,
    [LastJournalEventTime] [datetime2](7) not null,
    [Flags] [int] not null,
    primary key ([RootPathId])
)
GO
create table [dbo].[RootPaths] (
    [RootPathId] [uniqueidentifier] not null,
    [RelationId] [int] not null,
    [Path] [nvarchar](max) null,
    [SQLInstance] [nvarchar](max) null,
    [SQLDatabase] [nvarchar](max) null,
    [FtpRegister1] [nvarchar](max) null,
    [FtpRegister2] [nvarchar](max) null,
    [LastVolumeSerial] [int] not null,
    [LastVolumeName] [nvarchar](max) null,
    [EnableMonitoring] [bit] not null,
    [FtpProfileID] [int] not null,
    [AgentId] [int] not null,
    [ServerId] [int] not null,
    [DateChecked] [datetime2](7) not null,
    [Security] [int] not null,
    [ZoneAdj] [smallint] not null,
    [IsSource] [bit] not null,
    [IsBackupRoot] [bit] not null,
    [PriorityAdjust] [smallint] not null,
    [BackupRootPathId] [uniqueidentifier] not null,
    [AlertDefnId] [uniqueidentifier] not null,
    [AlertFilter] [int] not null,
    [BackupRetention] [int] not null,
    [LastBackupPurgeDate] [datetime2](7) not null,
    [StorageType] [smallint] not null,
    [AltRootPath] [nvarchar](max) null,
    [Flags] [int] not null,
    [AlterDate] [datetime2](7) not null,
    [AlterUser] [nvarchar](max) null,
    primary key ([RootPathId])
)
GO
create table [dbo].[Schedules] (
    [ScheduleId] [int] not null,
    [DesktopFolderId] [int] not null,
    [ScheduleName] [nvarchar](max) null,
    [ScheduleType] [tinyint] not null,
    [Description] [nvarchar](max) null,
    [Status] [nvarchar](max) null,
    [NextExecution] [datetime2](7) not null,
    [NextSchedExec] [datetime2](7) not null,
    [RunTime] [float] not null,
    [Terminate] [datetime2](7) not null,
    [SchedServer] [nvarchar](max) null,
    [ExecId] [int] not null,
    [UserId] [nvarchar](max) null,
    [SchedulerUsed] [nvarchar](max) null,
    [LastStarted] [datetime2](7) not null,
    [LastCompleted] [datetime2](7) not null,
    [LastDuration] [float] not null,
    [LastNumFilesScanned] [int] not null,
    [LastNumFiles] [int] not null,
    [LastBytesPerSecond] [float] not null,
    [SchedInterval] [tinyint] not null,
    [Weekdays] [nvarchar](max) null,
    [Days] [nvarchar](max) null,
    [Weeks] [nvarchar](max) null,
    [Months] [nvarchar](max) null,
    [Repeat] [tinyint] not null,
    [RepeatInterval] [float] not null,
    [RepeatUntil] [float] not null,
    [ScriptOnStart] [nvarchar](max) null,
    [ScriptWait] [float] not null,
    [ScriptOnFinish] [nvarchar](max) null,
    [RetryCount] [smallint] not null,
    [FailCount] [smallint] not null,
    [RetryWait] [float] not null,
    [FilterFileSize] [bigint] not null,
    [PriorityId] [int] not null,
    [BusyMachine] [nvarchar](max) null,
    [BusyProcessId] [int] not null,
    [BusyAgentId] [int] not null,
    [BusyJobId] [uniqueidentifier] not null,
    [MaxErrorForScript] [smallint] not null,
    [StatsResetInterval] [float] not null,
    [EventLogLevel] [smallint] not null,
    [LoggingLevel] [smallint] not null,
    [LogPath] [nvarchar](max) null,
    [NextSecurityId] [int] not null,
    [PrimaryScheduleId] [int] not null,
    [JobKey] [uniqueidentifier] not null,
    [Flags] [int] not null,
    [AlterDate] [datetime2](7) not null,
    [AlterUser] [nvarchar](max) null,
    primary key ([ScheduleId])
)
GO
create table [dbo].[SecurityDefns] (
    [DesktopFolderId] [int] not null,
    [ScheduleId] [int] not null,
    [RelationId] [int] not null,
    [SecurityId] [int] not null,
    [GroupName] [nvarchar](max) null,
    [SID] [nvarchar](max) null,
    [Permissions] [int] not null,
    [Flags] [int] not null,
    [AlterDate] [datetime2](7) not null,
    [AlterUser] [nvarchar](max) null,
    primary key ([DesktopFolderId], [ScheduleId], [RelationId], [SecurityId])
)
GO
create table [dbo].[Servers] (
    [ServerId] [int] not null,
    [ServerName] [nvarchar](max) null,
    [IsEnabled] [bit] not null,
    [SV_Type] [int] not null,
    [VersionMajor] [int] not null,
    [VersionMinor] [int] not null,
    [Provider] [nvarchar](max) null,
    [PriorityAdjust] [smallint] not null,
    [NetType] [smallint] not null,
    [NetSubType] [int] not null,
    [SV_Flags] [int] not null,
    [Security] [nvarchar](max) null,
    [Security2] [int] not null,
    [DateChecked] [datetime2](7) not null,
    [AgentReg1] [nvarchar](max) null,
    [AgentReg2] [nvarchar](max) null,
    [DBReg1] [nvarchar](max) null,
    [DBReg2] [nvarchar](max) null,
    [DomainName] [nvarchar](max) null,
    [SID] [nvarchar](max) null,
    [CertFindType] [int] not null,
    [CertMatchValue] [nvarchar](max) null,
    [ClientId] [nvarchar](max) null,
    [ServiceConfigFlags] [int] not null,
    [LicensedUse] [int] not null,
    [ProductUse] [int] not null,
    [MaxFileCopies] [smallint] not null,
    [MaxDiskBusy] [real] not null,
    [SystemLimitBytesPerMS] [real] not null,
    [SystemLimitPercentOfNet] [real] not null,
    [AgentTracePath] [nvarchar](max) null,
    [AgentOptions] [int] not null,
    [ServiceVersion] [nvarchar](max) null,
    [StorageType] [smallint] not null,
    [StorageAccessName] [nvarchar](max) null,
    [SendIPAddress] [nvarchar](max) null,
    [HasScheduler] [bit] not null,
    [SchedBusyProcessId] [int] not null,
    [MonitorId] [int] not null,
    [TimeoutSeconds] [smallint] not null,
    [Flags] [int] not null,
    [AlterDate] [datetime2](7) not null,
    [AlterUser] [nvarchar](max) null,
    primary key ([ServerId])
)
GO
create table [dbo].[SmtpProfiles] (
    [SMTPProfileId] [uniqueidentifier] not null,
    [ProfileName] [nvarchar](max) null,
    [SmtpAddress] [nvarchar](max) null,
    [SmtpRegister1] [nvarchar](max) null,
    [SmtpRegister2] [nvarchar](max) null,
    [SmtpPort] [int] not null,
    [SenderName] [nvarchar](max) null,
    [SenderAddress] [nvarchar](max) null,
    [ReplyAddress] [nvarchar](max) null,
    [Flags] [int] not null,
    [AlterDate] [datetime2](7) not null,
    [AlterUser] [nvarchar](max) null,
    primary key ([SMTPProfileId])
)
GO
create table [dbo].[Tombstones] (
    [TombstoneId] [uniqueidentifier] not null,
    [GuidKey] [uniqueidentifier] not null,
    [GuidKey2] [uniqueidentifier] not null,
    [BigIntKey] [bigint] not null,
    [BigIntKey2] [bigint] not null,
    [DeleteType] [smallint] not null,
    [DeleteDate] [datetime2](7) not null,
    [Description] [nvarchar](max) null,
    [Flags] [int] not null,
    primary key ([TombstoneId])
)
GO
alter table [dbo].[AgentConnections] add constraint [FK_AgentConnections_AgentConfigs] foreign key ([AgentConfigId]) references [dbo].[AgentConfigs]([AgentConfigId]) on delete cascade
GO
alter table [dbo].[AlertFilters] add constraint [FK_AlertFilters_AlertDefns] foreign key ([AlertDefnId]) references [dbo].[AlertDefns]([AlertDefnId]) on delete cascade
GO
alter table [dbo].[ArchiveRuleIntervals] add constraint [FK_ArchiveRuleIntervals_ArchiveRules] foreign key ([ArchiveRuleId]) references [dbo].[ArchiveRules]([ArchiveRuleId]) on delete cascade
GO
alter table [dbo].[FileActions] add constraint [FK_FileActions_RelationJobs] foreign key ([RelationId]) references [dbo].[RelationJobs]([RelationId]) on delete cascade
GO
alter table [dbo].[FileHistories] add constraint [FK_FileHistories_FileActions] foreign key ([RelationId], [FileId]) references [dbo].[FileActions]([RelationId], [FileId]) on delete cascade
GO
alter table [dbo].[JobDefinitions] add constraint [FK_JobDefinitions_RelationJobs] foreign key ([RelationId]) references [dbo].[RelationJobs]([RelationId]) on delete cascade
GO
alter table [dbo].[JobDefinitions] add constraint [FK_JobDefinitions_Schedules] foreign key ([ScheduleId]) references [dbo].[Schedules]([ScheduleId]) on delete cascade
GO
alter table [dbo].[MonitorIntervals] add constraint [FK_MonitorIntervals_Schedules] foreign key ([ScheduleId]) references [dbo].[Schedules]([ScheduleId]) on delete cascade
GO
alter table [dbo].[QueuedScans] add constraint [FK_QueuedScans_RelationJobs] foreign key ([RelationId]) references [dbo].[RelationJobs]([RelationId]) on delete cascade
GO
alter table [dbo].[RelationJobs] add constraint [FK_RelationJobs_DesktopFolders] foreign key ([DesktopFolderId]) references [dbo].[DesktopFolders]([DesktopFolderId])
GO
alter table [dbo].[RelationRulePaths] add constraint [FK_RelationRulePaths_RelationJobs] foreign key ([RelationId]) references [dbo].[RelationJobs]([RelationId]) on delete cascade
GO
alter table [dbo].[RelationRulePaths] add constraint [FK_RelationRulePaths_RootPaths] foreign key ([RootPathId]) references [dbo].[RootPaths]([RootPathId])
GO
alter table [dbo].[RelationRules] add constraint [FK_RelationRules_RelationJobs] foreign key ([RelationId]) references [dbo].[RelationJobs]([RelationId]) on delete cascade
GO
alter table [dbo].[RootCheckpoints] add constraint [FK_RootCheckpoints_RootPaths] foreign key ([RootPathId]) references [dbo].[RootPaths]([RootPathId]) on delete cascade
GO
alter table [dbo].[RootPaths] add constraint [FK_RootPaths_RelationJobs] foreign key ([RelationId]) references [dbo].[RelationJobs]([RelationId]) on delete cascade
GO
alter table [dbo].[Schedules] add constraint [FK_Schedules_DesktopFolders] foreign key ([DesktopFolderId]) references [dbo].[DesktopFolders]([DesktopFolderId])
GO
-- File and scan path names compare by code point (SyncSQLDB.CreateNewDatabase).
ALTER TABLE FileActions ALTER COLUMN [FileName] [nvarchar](255) COLLATE Latin1_General_BIN2 NOT NULL
GO
ALTER TABLE FileActions ALTER COLUMN [FileNameKey] [nvarchar](255) COLLATE Latin1_General_BIN2 NOT NULL
GO
ALTER TABLE QueuedScans ALTER COLUMN [RelativeScanPathKey] [nvarchar](400) COLLATE Latin1_General_BIN2 NOT NULL
GO
ALTER TABLE QueuedScans ALTER COLUMN [RelativeScanPath] [nvarchar](MAX) COLLATE Latin1_General_BIN2 NOT NULL
GO
-- Indexes for the searches the programs make by time (log and statistics purges) and by parent folder.
CREATE INDEX IX_JobLogs_EventTime ON dbo.JobLogs (EventTime)
GO
CREATE INDEX IX_JobStatistics_CompletionTime ON dbo.JobStatistics (CompletionTime)
GO
CREATE INDEX IX_FileActions_ParentFileId ON dbo.FileActions (RelationId, ParentFileId)
GO
-- The version SyncSQLDB.ValidateDB expects (CurrentDbVersion) and the database's own id.
INSERT INTO SPI_Controls (ItemName, CurrencyValue, DateValue, FloatValue, BigIntValue, ItemDescription, StringValue, AlterDate, AlterUser) VALUES ('DBVersion', 0, '1900-01-01', 0, 92, '', '', SYSUTCDATETIME(), 'Script')
INSERT INTO SPI_Controls (ItemName, CurrencyValue, DateValue, FloatValue, BigIntValue, ItemDescription, StringValue, AlterDate, AlterUser) VALUES ('DatabaseGuid', 0, '1900-01-01', 0, 0, '', CONVERT(nvarchar(36), NEWID()), SYSUTCDATETIME(), 'Script')
GO
