using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace LandaRia
{
    /// <summary>
    /// Base object of every program: product identity, the trace log (cMELRADEXLog), enter/exit
    /// tracing per thread, the per-thread error state and common helpers.
    /// </summary>
    public partial class MELRADEXBase : IDisposable
    {
        #region Enums and constants

        public enum ProductIds
        {
            None = 0, NotSet, Undefined, Unknown, Empty, kNull,
            Agent6, Agent8, BasePac, Client, DirHist, IISService, Lib, MELRADEX, MELRADEXComService9, MELRADEXCommonDesktop,
            MELRADEXCommonWeb, MELRADEXDel, MELRADEXDir, MELRADEXDirLight, MELRADEXDirSync, MELRADEXDirSyncLight, MELRADEXReports,
            MELRADEXService, MFT, MFTAgent, MFTAgentService, MFTClientN, MFTClientW, MFTHub, MFTHubService, MFTServerW, MFTService,
            MirrorSyncWin, OBTain, Onsite, OnsiteMac, OnsiteServer, OnsiteServerGroupWorkstation, OnsiteWindows, PI_SPIKA_ADV,
            PI_SPIKA_FJS, PI_SPIKA_STD, PI_SPIKA_WBS, ProDBSyncId, ProDirSyncId, ProFileSyncId, ProductBaseId, ProductID_SureSync,
            RealTimeSyncWin, ReplicatePath, Reports, S0736SPILogFileManager, SPIA, SPIABranded, SPIAHubServer, SPIBOT, SPIC, SPICL,
            SPICONNECTION, SPIComSvc, SPIComSvcApp, SPIComSvcMon, SPIComSvcSet, SPIDBAgents, SPIDDel, SPIE, SPIHUBSYNC,
            SPIHUBSYNCCLIENTZ, SPIMFT, SPIP, SPIS, SPIServerManager, SPISvcCEmbed, SPIWeb, SPI_PRODUCT_ID_RENVERIX, SPI_SE, SPI_SQ,
            SPIe2eVersionControl, SPVAnl, SPVPerf, SPVPlus, SPX_516, SQLProtect9, SQLSure, SS8SGWorkstation, SS9SGServer,
            SS9SGWorkstation, SS9Server, SS9SingleWorkstation, SS9Workstation, SSHubx64, SSHubx86, SSProductCategory, Scheduler,
            SqlDir, SqlDirLight, SureIDMFT, SureLockMFT, SureSync, SureSync9, SureSync9Agent, SureSync9Editor, SureSync9Service,
            SureSync9Status, SureSyncBEDTPlus, SureSyncBusiness, SureSyncDTCloud, SureSyncDTPlus, SureSyncEndpoint,
            SureSyncLinux, SureSyncMFT, SureSyncMFTAgent, SureSyncMFTEditor, SureSyncPremium, SureSyncUnix, SureSyncWin,
            SureSyncWinAgent, SureSyncWinMFT1, SureSyncWinMFT2, SureSyncWinMFTAgent, SureSyncWindows, Sync9,
            Sync9ConfigurationTester, Sync9Service, Sync9Utilities, SyncComputerMFT, SyncDesktop, SyncEndpoint9, SyncLockStatus9,
            SyncRegistry, SyncServer, SyncServerMFT, SyncServer_LicenseUploadTool, SyncServiceX, Sync_516, TaskManager, TaskMonitor,
            TaskScheduler, TelHost, TelLog, TelLogLight, ThroughAgent, UseLicenseTextResource_SS8AlwaysRunning,
            UseLicenseTextResource_SS9orNewer, VmWareCbt, eSureSync, esfMELRADEXCluster, esfMELRADEXNotify,
            esfMELRADEXSureSyncEnterprise, esfMELRADEXSureSyncLivex64, esfSPIEPlatform, esfSPIEPlatformMigAdmin, esfSPIRMTService,
            esfSPISSWorkbench, kArchiveSource, kComAgentLicDummy, kEndPoint, kLocking, kMigratePro, kSQLProtect, kSureSync, pidSingular
        }

        public enum MELRADEXProgramIds
        {
            Unknown = 0, Undefined, None, Empty, MELRADEX_NULL, SPI_Unknown,
            AFAnalyzer, AdminPgm, AlertAdmin, Client, CmdLine, ComConfig, ControlCenter, Convert, Desktop, ExecProgressDesktop,
            FileChangeAgent, Gizmo, JobScheduler, JournalService, MELRADEXJob, MELRADEXScreen, MELRADEXServiceBus, MELRADEXStd,
            MELRADEXStdW, MELRADEXWinMFTError, MFTAgent, MFTScheduler, MFTServer, ManageComputer, MergeActivity, NotifyPgm,
            OdbcDbMgr, PolicyAdmin, ProfileStatus, S1523SPILogFileManager, SBManageBackup, SC_Trace, SGMGR, SGMGRTray, SPIEngineGUI,
            SPIEngineService, SPIFE, SPIFileIOPublisher, SPIFileIOServices, SPISC, SPI_ComRemote, SPI_Desktop, SPI_Preview,
            SPI_Scheduler, SPI_Status, SPI_StatusD, SPI_SyncFiles, SS_Authenticated_Trusted, SS_Pulse, SS_Scheduler, Scheduler,
            SchedulerPRO, ServiceBusUM, StartupLogger, StatusClient, StatusPgm, StatusProxy, StatusService, SureSync, SureSyncAgent,
            SureSyncEndpoint, SureSyncEndpointService, SyncPreview, SyncRam, SyncRpt64, SyncSchedMgr, SyncSchedulerGUI,
            SyncServ64, SyncView, VaultSvcs, WebController, eDesktop, eSyncDesktop, kSQLSyncConsole, kSQLSyncScheduler,
            melradexMELRADEX, melradexMELRADEXBatch, melradexMFT, melradexSPMgr, mftwmi,
            // The scheduler runs as SyncCmd (008) and is SPISC to the status service (001): one program.
            SyncCmd = SPISC
        }

        public enum ProductCategories
        {
            pcStandard = 0, BackupAndReplication, Endpoint, FileCloud, FileCloudCommandPlatform, Free, Lite, MFT, MigratePro, Proc,
            ProductCategoryDBSync, ProductCategoryDirSync, ProductCategoryFileBackup, ProductCategoryFileSync, ProductMFTHUB,
            S0006SVR, S0009Client, SSPendantAgent, Services, SureMirror, SureSyncEndpoint, SureSyncVSPro, Web, WebUI, cBACKUP,
            cOuromisAdvisor, cOuromisAdvisorDirigo, cSinag, kComAgentProd
        }

        /// <summary>
        /// Level given to MELRADEXEnter. The names are grouped in bands: None, Always, low, normal, methods, detailed, all.
        /// </summary>
        public enum EnterExitTraceLevels
        {
            None = 0,
            Always = 1,
            Low = 2, Basic = 2, Brief = 2, Lite = 2, Level1 = 2, Trace_Level_1 = 2, Minimum = 2, j2Minimum = 2, Quiet = 2, Top = 2, O = 2,
            Normal = 3, eNormal = 3, Default = 3, Standard = 3, Typical = 3, Medium = 3, Moderate = 3, Intermediate = 3, Enter = 3,
            EnterExit = 3, Entry_Exit = 3, BeginEnd = 3, S0148DisplayEnterExitMessages = 3, enhance = 3, Wrapper = 3, PRIVATE = 3,
            Inputs = 3, L4_Init = 3, Form = 3, Component = 3, WorkTasks = 3, ProcessLockItem = 3, NonCriticalError = 3, InfoTrace = 3,
            TRACE_INFO = 3, spiTraceInfo = 3, BothDebugEnterLeaveAberrant = 3, ENTER_EXIT_TraceEvent = 3,
            Methods = 4, Function = 4, FunctionEnter = 4, FunctionEntryAndExit = 4, FunctionOnly = 4, FuncProcs = 4, Procedures = 4,
            Routines = 4, AllRoutines = 4, Public = 4, PublicMethods = 4, ProgramFunctionTracing = 4, etl1MethodsExternal = 4, extlMethod = 4,
            fcnTL = 4, spioMethod = 4, traceMethod = 4,
            Detailed = 5, AllDetail = 5, mDetail = 5, FlowDetail = 5, Full = 5, High = 5, Verbose = 5, VerboseIO = 5, Diagnostics = 5,
            FunctionSpew = 5, Trace = 5, TraceLevel3 = 5,
            All = 6, AllExceptBlockIfs = 6
        }

        /// <summary>The level of the detailed enter/exit traces.</summary>
        public const EnterExitTraceLevels ETERDetailedTrace = EnterExitTraceLevels.Detailed;

        /// <summary>
        /// Severity of an event or error; ordered, so severities compare with &lt; and &gt;.
        /// 0 none, 10 trace, 20 information, 30 warning, 40-45 lesser errors, 50 error, 70 fatal.
        /// </summary>
        public enum EventSeverity
        {
            Event_None = 0, Undefined = 0, None = 0, NA = 0, NotSpecified = 0, Unknown = 0, Severity_None = 0, DebugInfoNone = 0,
            DebugInfoOff = 0, nsNoAction = 0,
            Event_Trace = 10, DebugInfoDetail = 10, DebugInfoVerbose = 10, Diagnostic = 10, Info_FileOps = 10, Technical = 10,
            eFileDetail = 10, nsVerbose = 10,
            Event_Info = 20, Info = 20, Information = 20, Informational = 20, Connection = 20, DebugInfoInfo = 20, Message = 20,
            Success = 20, Severity_Information = 20, eInformation = 20, kEvSevTypicalInfo = 20, nsAction = 20, nsActionCat = 20,
            nsInformation = 20, ssEvSevAll = 20, MainSchedTaskStarted = 20, MainSyncTaskCanceled = 20, MainSyncTaskStopped = 20,
            ProgSchedTaskCanceled = 20, ProgSchedTaskStarted = 20, ProgSchedTaskStopped = 20,
            Event_Warning = 30, Warning = 30, DebugInfoWarning = 30, MELRADEX_EVT_SEV_WARNING = 30, Severity_Warning = 30,
            eSeveritySignificant = 30, nsWarn = 30, ssEvSevWarning = 30, spiErrSeverityWarning = 30,
            ErrorNonCritical = 40, ErrorLogOnly = 45, ErrorNoAlert = 45, eSPIErrorMed = 45, nsIncomplete = 45,
            Event_Error = 50, Error = 50, Error_Severity = 50, Alert = 50, Bad = 50, DebugInfoError = 50, Err = 50,
            ErrAlert = 50, Fault = 50, MELRADEX_EVT_SEV_ERROR = 50, Severity_Error = 50, StdErr = 50, eSev03_Error = 50, esError = 50,
            nsError = 50,
            Event_Fatal_Error = 70, Fatal = 70, Critical = 70, Catastrophe = 70, AbnormalTaskStop = 70, ESCritical = 70, ErrorStop = 70,
            Failure = 70, MELRADEXSeverity_Failure = 70, ResponseRequired = 70, Severe = 70, Severity_Failed = 70, Severity_Fatal = 70,
            Terminate = 70, eSeverityCritical = 70, esFatal = 70, kEvSevCritical = 70, nsFatal = 70, sevFatalServiceError = 70
        }

        public enum EventCategory
        {
            None = 0, Undefined = 0, Unknown = 0, NotSpecified = 0, Category_None = 0,
            AppShutdown = 1, Appl, BeginJob, COMRemotingException, CategoryApplication, CategoryConfig, Category_BUSchedulerRunning,
            Category_ComServices, Category_DBMaintFailed, Category_DatabaseError, Category_DatabaseFull, Category_DestinationInvalid,
            Category_EmailQuotaExceeded, Category_EmailSendFailed, Category_ExternalEvent, Category_FullLogLock,
            Category_InternalError, Category_NoFileAccessRules, Category_OperationCanceled, Category_ReadOnly, Category_Schedule,
            Category_ScheduleExpired, Category_ScheduleInfo, Category_SourceDeviceEmpty, Category_SureSyncResolve,
            Category_SyncAllreadyUnderway, Category_SyncDataOutOfDate, Certificate, CodeDefect, ComServerError, ComService,
            CommandFailure, Communication, Communications, Compression, ConfigLogicIssue, Configuration, CopyFileSecurity, Database,
            DefaultCategory, DeltaCopy, DevWarning, ECSecurity, Exception, ExceptionRollbackAlertThird, File, FileAction, FileIO,
            FileLocking, General, GenericText, IO, ImageTagging, Internal, JrnlEventForOfflineSPIObject, License, Licensing,
            MELRADEXCategory_LoadBalance, MELRADEXService, MELRADEX_EVT_CAT_FILE_INTEGRITY_ERROR,
            MELRADEX_EVT_CAT_FILE_INVALID_SEQ_NUMBER_RECOVERABLE, MELRADEX_EVT_CAT_FILE_WRITE_ERROR,
            MELRADEX_EVT_CAT_FILE_WRITE_OVERFLOW, MoveFile, NetIOConnect, NetworkMachineOffline, PartEndJob, PendingMonitorUpdates,
            Permission, Program, ProgramError, QueueManager, RestoreStatistics, Schedule, Scheduler, Security, SecurityAccessDenied,
            SendMonitorUpdates, Service, SetFileAttributes, SetFileSecurity, SetFileTimes, Stream, SystemError, UnManagedException,
            VerifyFileExists, VolumeIsNotMounted, eSPIFileIO, ecFileIO, ecInternalError, kEvCatLicensing, nsAdd, nsAddToArchive,
            nsAlter, nsAlterInArchive, nsDelete, nsDeleteFromArchive, nsReplace, spiErrCategoryFileIO, ssEvCatAll, ssEvCatServer,
            sysAppError
        }

        public const string CRLF = "\r\n";

        /// <summary>Database durations and ages count seconds since DBDateZero: the seconds of a day and of a year.</summary>
        public const double DBDateTicksPerDay = 86400;
        public const double DBDateTicksPerYear = 365.25 * 86400;

        /// <summary>The zero date of the database (SQL Server datetime 0); stands for "no date".</summary>
        public static readonly DateTime DBDateZero = new DateTime(1900, 1, 1);
        /// <summary>The zero date of Visual Basic (Nothing).</summary>
        public static readonly DateTime DateZero = DateTime.MinValue;
        /// <summary>The largest date the database holds.</summary>
        public static readonly DateTime DBDateMax = new DateTime(9999, 12, 31);
        /// <summary>A far date that still leaves room for date arithmetic.</summary>
        public static readonly DateTime DBDateSafeMax = new DateTime(9000, 1, 1);
        /// <summary>
        /// The range of Windows file times (FILETIME, 100 ns since 1601) kept on files: a day in from
        /// each end of what DateTime holds, so that a conversion to local time stays in range.
        /// </summary>
        public static readonly long MinFileTime = TimeSpan.TicksPerDay;
        public static readonly long MaxFileTime = DateTime.MaxValue.AddDays(-1).ToFileTimeUtc();

        #endregion

        #region Construction

        private readonly Guid m_InstanceId = Guid.NewGuid();
        private readonly bool m_Telerik;

        public MELRADEXBase(string ProductName, ProductIds ProductId, string ProductVersion, string AssemblyVersion, bool Telerik = false, MELRADEXProgramIds programId = MELRADEXProgramIds.Unknown)
        {
            this.ProductName = ProductName ?? "";
            this.MELRADEX_ProductId = ProductId;
            this.ProductVersion = ProductVersion ?? "";
            this.AssemblyVersion = AssemblyVersion ?? "";
            this.m_Telerik = Telerik;
            this.MELRADEXProgramId = programId;
            this.NoUserInterface = !Environment.UserInteractive;
            this.cMELRADEXLog = new MELRADEXLog(this);
            // The log is written by a background worker: at the end of the process the lines still
            // queued are written and the file is closed.
            AppDomain.CurrentDomain.ProcessExit += (Sender, Args) => cMELRADEXLog.LogStop();
        }

        public Guid InstanceId { get { return m_InstanceId; } }

        public MELRADEXLog cMELRADEXLog { get; private set; }

        public void Dispose()
        {
            if (cMELRADEXLog != null)
                cMELRADEXLog.Dispose();
        }

        #endregion

        #region Product and program

        public string ProductName { get; set; }
        public ProductIds MELRADEX_ProductId { get; set; }
        public string ProductVersion { get; set; }
        public string AssemblyVersion { get; set; }
        public MELRADEXProgramIds MELRADEXProgramId { get; set; }
        public ProductCategories ProductCategory { get; set; }
        public bool IsMFT { get; set; }
        public bool DebugMode { get; set; }
        public bool NoUserInterface { get; set; }
        public bool MELRADEX_TerminateProgram { get; set; }
        public int MELRADEX_ErrorCountCritical { get; set; }
        public int MELRADEX_ErrorCountWarnings { get; set; }
        public int MELRADEX_ErrorCountMaxCritical { get; set; } = 10;
        public int MELRADEX_ErrorCountMaxWarnings { get; set; } = 50;

        /// <summary>Name of the running program (the entry assembly, else the process).</summary>
        public string MELRADEX_ProgramName
        {
            get
            {
                Assembly Entry = Assembly.GetEntryAssembly();
                if (Entry != null)
                    return Entry.GetName().Name;
                return Process.GetCurrentProcess().ProcessName;
            }
        }

        /// <summary>The first part of the product version, 0 when it is no number.</summary>
        private int MainVersion
        {
            get
            {
                int Main;
                int.TryParse((ProductVersion ?? "").Split('.')[0], out Main);
                return Main;
            }
        }

        /// <summary>Product name fit for a file name; it starts the names of the product's trace files.</summary>
        public string ProductTracePrefix
        {
            get { return ForceValidFileName(ProductName).Replace(" ", ""); }
        }

        /// <summary>The product's folder below a parent folder, with a leading backslash.</summary>
        public string BaseFolderForProduct
        {
            get { return @"\" + ForceValidFileName(ProductName); }
        }

        /// <summary>The folder of data shared by all users (no backslash at the end).</summary>
        public string SharedDataFolder
        {
            get { return MELRADEX_NoBackslashAtEnd(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)); }
        }

        /// <summary>The shared data folder of this product and main version, with a backslash at the end.</summary>
        public string SharedDataFolderForProductVersion
        {
            get
            {
                int Main = MainVersion;
                return SharedDataFolder + BaseFolderForProduct + (Main == 0 ? "" : Main.ToString()) + @"\";
            }
        }

        /// <summary>The registry key of this product and main version (below HKLM or HKCU).</summary>
        public string ProductRegBaseKeyWithVer
        {
            get
            {
                int Main = MainVersion;
                return @"SOFTWARE\" + ProductName + (Main == 0 ? "" : " " + Main.ToString());
            }
        }

        public string MELRADEX_ProductNameFromId(ProductIds ProductId)
        {
            if (ProductId == MELRADEX_ProductId && !string.IsNullOrWhiteSpace(ProductName))
                return ProductName;
            return ProductId.ToString();
        }

        public string MELRADEX_ProductNameAndVersionFromId(ProductIds ProductId)
        {
            string Name = MELRADEX_ProductNameFromId(ProductId);
            if (ProductId == MELRADEX_ProductId && !string.IsNullOrWhiteSpace(ProductVersion))
                return Name + " " + ProductVersion;
            return Name;
        }

        /// <summary>The folder of the running program, with a backslash at the end.</summary>
        public string MELRADEX_GetAppPath()
        {
            string Location = null;
            Assembly Entry = Assembly.GetEntryAssembly();
            if (Entry != null)
                Location = Entry.Location;
            if (string.IsNullOrEmpty(Location))
                Location = Process.GetCurrentProcess().MainModule.FileName;
            return MELRADEX_BackslashAtEnd(Path.GetDirectoryName(Location), Path.DirectorySeparatorChar.ToString());
        }

        public string MELRADEX_GetLogonId()
        {
            return Environment.UserName;
        }

        public string SPI_GetLogonId()
        {
            return MELRADEX_GetLogonId();
        }

        public bool Is_x64Mode
        {
            get { return Environment.Is64BitProcess; }
        }

        /// <summary>Name of the cluster this machine belongs to; empty when it is in none.</summary>
        public static string LocalMachineClusterName
        {
            get { return ""; }
        }

        public string GetOperatingSystemName(int VersionMajor, int VersionMinor, bool Workstation)
        {
            if (VersionMajor == 0)
            {
                VersionMajor = Environment.OSVersion.Version.Major;
                VersionMinor = Environment.OSVersion.Version.Minor;
                if (Environment.OSVersion.Platform != PlatformID.Win32NT)
                    return Environment.OSVersion.VersionString;
            }
            switch (VersionMajor * 10 + VersionMinor)
            {
                case 50: return "Windows 2000";
                case 51: return "Windows XP";
                case 52: return Workstation ? "Windows XP x64" : "Windows Server 2003";
                case 60: return Workstation ? "Windows Vista" : "Windows Server 2008";
                case 61: return Workstation ? "Windows 7" : "Windows Server 2008 R2";
                case 62: return Workstation ? "Windows 8" : "Windows Server 2012";
                case 63: return Workstation ? "Windows 8.1" : "Windows Server 2012 R2";
                case 100: return Workstation ? "Windows 10" : "Windows Server 2016";
                default: return string.Format("Windows {0}.{1}", VersionMajor, VersionMinor);
            }
        }

        #endregion

        #region Tasks and threads

        private readonly AsyncLocal<string> m_LogTaskId = new AsyncLocal<string>();
        private readonly AsyncLocal<string> m_ThreadSessionId = new AsyncLocal<string>();

        /// <summary>Id of the logical task whose lines the log writes now; it flows into awaited code.</summary>
        public string LogTaskId
        {
            get { return m_LogTaskId.Value ?? ""; }
            set { m_LogTaskId.Value = value; }
        }

        /// <summary>Session whose lines the log writes now; empty for none.</summary>
        public string ThreadSessionId
        {
            get { return m_ThreadSessionId.Value ?? ""; }
            set { m_ThreadSessionId.Value = value; }
        }

        public static int MELRADEXThreadId
        {
            get { return Environment.CurrentManagedThreadId; }
        }

        /// <summary>Key of the running task, or of the thread when no task runs; the log keeps its buffers by it.</summary>
        public string CurrentTaskKey()
        {
            int? TaskId = Task.CurrentId;
            if (TaskId.HasValue)
                return "Task" + TaskId.Value.ToString();
            return "Thread" + MELRADEXThreadId.ToString();
        }

        public string ThreadIdDisplay()
        {
            return "ThreadId=" + MELRADEXThreadId.ToString();
        }

        /// <summary>Call when a thread or task ends: writes its held log lines and drops its trace state.</summary>
        public void ThreadRelease()
        {
            cMELRADEXLog.ThreadRelease(CurrentTaskKey());
            m_RoutineStack.Value = null;
        }

        #endregion

        #region Enter and exit tracing

        private class RoutineEntry
        {
            public string Name;
            public EnterExitTraceLevels Level;
            public Stopwatch Watch;
        }

        private readonly ThreadLocal<List<RoutineEntry>> m_RoutineStack = new ThreadLocal<List<RoutineEntry>>();

        private List<RoutineEntry> RoutineStack
        {
            get
            {
                List<RoutineEntry> Stack = m_RoutineStack.Value;
                if (Stack == null)
                {
                    Stack = new List<RoutineEntry>();
                    m_RoutineStack.Value = Stack;
                }
                return Stack;
            }
        }

        /// <summary>Number of routines entered and not yet left on this thread; the log indents by it.</summary>
        public int MELRADEX_StackEntries
        {
            get
            {
                List<RoutineEntry> Stack = m_RoutineStack.Value;
                return Stack == null ? 0 : Stack.Count;
            }
        }

        /// <summary>
        /// Records the entry into a routine on this thread's stack and traces it. Returns the new
        /// depth, which MELRADEXExit takes back.
        /// </summary>
        public int MELRADEXEnter(string strMethodName, EnterExitTraceLevels iTraceLevel = EnterExitTraceLevels.Normal)
        {
            List<RoutineEntry> Stack = RoutineStack;
            if (iTraceLevel != EnterExitTraceLevels.None && cMELRADEXLog.LogIsActive)
                cMELRADEXLog.InsertMsg("Enter " + strMethodName, true, true);
            Stack.Add(new RoutineEntry { Name = strMethodName, Level = iTraceLevel, Watch = Stopwatch.StartNew() });
            return Stack.Count;
        }

        /// <summary>
        /// Leaves the routine that MELRADEXEnter returned EnterId for. Routines entered after it and
        /// not left (an exception passed them) are left with it. An id that is not on the stack
        /// (0, or already left) changes nothing.
        /// </summary>
        public void MELRADEXExit(int EnterId)
        {
            List<RoutineEntry> Stack = m_RoutineStack.Value;
            if (Stack == null || EnterId < 1 || EnterId > Stack.Count)
                return;
            RoutineEntry Entry = Stack[EnterId - 1];
            int Skipped = Stack.Count - EnterId;
            Stack.RemoveRange(EnterId - 1, Stack.Count - EnterId + 1);
            if (Entry.Level != EnterExitTraceLevels.None && cMELRADEXLog.LogIsActive)
            {
                string Msg = "Exit " + Entry.Name + ", Duration=" + FormatDuration(Entry.Watch.Elapsed.TotalMilliseconds);
                if (Skipped > 0)
                    Msg += string.Format(", {0} routine(s) left without exit", Skipped);
                cMELRADEXLog.InsertMsg(Msg, true, true);
            }
        }

        /// <summary>The routine names on this thread's stack, innermost last.</summary>
        public string[] MELRADEX_RoutineNames()
        {
            List<RoutineEntry> Stack = m_RoutineStack.Value;
            if (Stack == null)
                return new string[0];
            return Stack.ConvertAll(E => E.Name).ToArray();
        }

        #endregion

        #region Errors

        private readonly ThreadLocal<MELRADEXException> m_ThreadException = new ThreadLocal<MELRADEXException>();
        private MELRADEXException m_LastException;
        private string m_LastErrorSource;

        /// <summary>The error attached on this thread since the last MELRADEX_ErrClear (null when none).</summary>
        public MELRADEXException MELRADEX_ThreadException
        {
            get { return m_ThreadException.Value; }
        }

        /// <summary>The error attached last, on this thread, or else on any thread.</summary>
        public MELRADEXException MELRADEXErr_LastException
        {
            get { return m_ThreadException.Value ?? m_LastException; }
        }

        /// <summary>
        /// Attaches an error to this thread: builds a MELRADEXException of the given number,
        /// description, severity, category and exception, logs it and keeps it as the thread's
        /// error. ThrowException throws it at once.
        /// </summary>
        public MELRADEXException MELRADEX_ErrAttach(int Number = 0, string Desc = "", bool NoConsoleThreadExit = false, int LogErrLevel = -1, bool ThrowException = false, EventSeverity Severity = EventSeverity.Undefined, EventCategory Category = EventCategory.Undefined, Exception Exception = null, string Suffix = "")
        {
            MELRADEXException NewException = new MELRADEXException(this, true, Exception, Number, Desc, Severity, Category, Suffix);
            m_ThreadException.Value = NewException;
            m_LastException = NewException;
            string[] Routines = MELRADEX_RoutineNames();
            m_LastErrorSource = Routines.Length > 0 ? Routines[Routines.Length - 1] : "";
            if (ThrowException)
                throw NewException;
            return NewException;
        }

        /// <summary>Clears this thread's error.</summary>
        public void MELRADEX_ErrClear()
        {
            m_ThreadException.Value = null;
        }

        /// <summary>Throws this thread's error, when one is attached.</summary>
        public void MELRADEX_ErrRaise()
        {
            MELRADEXException Ex = m_ThreadException.Value;
            if (Ex != null)
                throw Ex;
        }

        public string MELRADEXErr_Description
        {
            get
            {
                MELRADEXException Ex = MELRADEXErr_LastException;
                return Ex == null ? "" : Ex.Message;
            }
            set
            {
                MELRADEXException Ex = m_ThreadException.Value;
                if (Ex == null)
                    MELRADEX_ErrAttach(0, value);
                else
                    Ex.SetMessage(value);
            }
        }

        public int SPIErr_Number
        {
            get
            {
                MELRADEXException Ex = MELRADEXErr_LastException;
                return Ex == null ? 0 : Ex.ErrNumber;
            }
        }

        /// <summary>Writes a line to the system event log of the product, and to the trace when LogIsError.</summary>
        public void SPI_LogEvent(string Message, bool LogIsError = true, EventLogEntryType Severity = EventLogEntryType.Error)
        {
            if (LogIsError && cMELRADEXLog != null && cMELRADEXLog.LogIsActive)
                cMELRADEXLog.InsertMsg("Event log (" + Severity.ToString() + "): " + Message, true, true);
            try
            {
                string Source = string.IsNullOrWhiteSpace(ProductName) ? "Application" : ProductName;
                EventLog.WriteEntry(Source, Message, Severity);
            }
            catch (Exception)
            {
                // No event log here (no rights, or not Windows): the trace is all there is.
                Trace.WriteLine(Severity.ToString() + ": " + Message);
            }
        }

        #endregion

        #region Strings, paths and formats

        public static string Left(string Text, int Length)
        {
            if (Text == null)
                return "";
            return Length >= Text.Length ? Text : Text.Substring(0, Math.Max(Length, 0));
        }

        /// <summary>Like Visual Basic's Mid: Start counts from 1.</summary>
        public static string Mid(string Text, int Start, int Length = -1)
        {
            if (Text == null || Start > Text.Length)
                return "";
            int From = Math.Max(Start, 1) - 1;
            if (Length < 0 || From + Length > Text.Length)
                return Text.Substring(From);
            return Text.Substring(From, Length);
        }

        /// <summary>
        /// Path with Separator at its end. A rooted Unix path (under Mono) takes '/' in place of the
        /// default backslash.
        /// </summary>
        public string MELRADEX_BackslashAtEnd(string Path, string Separator = @"\")
        {
            Path = Path ?? "";
            Separator = UnixSeparator(Path, Separator);
            if (string.IsNullOrEmpty(Separator) || Path.EndsWith(Separator))
                return Path;
            return Path + Separator;
        }

        public string MELRADEX_NoBackslashAtEnd(string Path, string Separator = @"\")
        {
            Path = Path ?? "";
            Separator = UnixSeparator(Path, Separator);
            if (string.IsNullOrEmpty(Separator))
                return Path.TrimEnd('\\', '/');
            while (Path.Length > 0 && Path.EndsWith(Separator))
                Path = Path.Substring(0, Path.Length - Separator.Length);
            return Path;
        }

        private static string UnixSeparator(string Path, string Separator)
        {
            if (Separator == @"\" && System.IO.Path.DirectorySeparatorChar == '/' && Path.StartsWith("/"))
                return "/";
            return Separator;
        }

        private static int LastSeparator(string FullPath)
        {
            return Math.Max(FullPath.LastIndexOf('\\'), FullPath.LastIndexOf('/'));
        }

        /// <summary>The folder part of a path; WithBackslash keeps the separator at its end.</summary>
        public string MELRADEX_GetDirFromPath(string FullPath, bool WithBackslash = true)
        {
            FullPath = FullPath ?? "";
            int Pos = LastSeparator(FullPath);
            if (Pos < 0)
                return "";
            return FullPath.Substring(0, WithBackslash ? Pos + 1 : Pos);
        }

        public string MELRADEX_GetFileFromPath(string FullPath)
        {
            FullPath = FullPath ?? "";
            return FullPath.Substring(LastSeparator(FullPath) + 1);
        }

        /// <summary>
        /// Takes the first item off Source and returns it: the text up to the first Delimiter that
        /// stands outside double quotes. Source keeps the rest. An item that is all in quotes is
        /// returned without them.
        /// </summary>
        public string MELRADEX_ParseDelimitedString(ref string Source, string Delimiter)
        {
            string Text = Source ?? "";
            if (string.IsNullOrEmpty(Delimiter))
                Delimiter = " ";
            if (Delimiter == " ")
                Text = Text.TrimStart(' ');
            bool InQuotes = false;
            int Pos = 0;
            while (Pos < Text.Length)
            {
                if (Text[Pos] == '"')
                    InQuotes = !InQuotes;
                else if (!InQuotes && string.CompareOrdinal(Text, Pos, Delimiter, 0, Delimiter.Length) == 0)
                    break;
                Pos++;
            }
            string Item = Text.Substring(0, Pos);
            Source = Pos < Text.Length ? Text.Substring(Pos + Delimiter.Length) : "";
            if (Delimiter == " ")
                Source = Source.TrimStart(' ');
            if (Item.Length >= 2 && Item.StartsWith("\"") && Item.EndsWith("\""))
                Item = Item.Substring(1, Item.Length - 2);
            return Item;
        }

        /// <summary>Replaces the characters a Windows file name can't hold with '_'.</summary>
        public string ForceValidFileName(string Name)
        {
            StringBuilder Valid = new StringBuilder(Name ?? "");
            for (int i = 0; i < Valid.Length; i++)
            {
                char C = Valid[i];
                if (C < ' ' || "\\/:*?\"<>|".IndexOf(C) >= 0)
                    Valid[i] = '_';
            }
            return Valid.ToString();
        }

        /// <summary>Removes every part in parentheses, e.g. the parameter lists of a stack trace.</summary>
        public static string MELRADEX_RemoveStringsInParens(string Text)
        {
            if (string.IsNullOrEmpty(Text))
                return "";
            StringBuilder Result = new StringBuilder(Text.Length);
            int Depth = 0;
            foreach (char C in Text)
            {
                if (C == '(')
                    Depth++;
                else if (C == ')' && Depth > 0)
                    Depth--;
                else if (Depth == 0)
                    Result.Append(C);
            }
            return Result.ToString();
        }

        /// <summary>A duration in milliseconds, short: "12.3ms", "4.56s", or h:mm:ss above a minute.</summary>
        public static string FormatDuration(double Milliseconds)
        {
            if (Milliseconds < 1000)
                return Milliseconds.ToString("0.0") + "ms";
            if (Milliseconds < 60000)
                return (Milliseconds / 1000).ToString("0.00") + "s";
            TimeSpan Span = TimeSpan.FromMilliseconds(Milliseconds);
            return string.Format("{0}:{1:00}:{2:00}", (int)Span.TotalHours, Span.Minutes, Span.Seconds);
        }

        public static string FormatDuration(TimeSpan Duration)
        {
            return FormatDuration(Duration.TotalMilliseconds);
        }

        /// <summary>A count of bytes in the largest unit that keeps it at 1 or more: "512 bytes", "1.5 KB", "2.00 GB".</summary>
        public static string FormatByteCount(long Bytes)
        {
            string[] Units = { "KB", "MB", "GB", "TB", "PB" };
            if (Math.Abs(Bytes) < 1024)
                return Bytes.ToString("n0") + " bytes";
            double Value = Bytes;
            int Unit = -1;
            while (Math.Abs(Value) >= 1024 && Unit < Units.Length - 1)
            {
                Value /= 1024;
                Unit++;
            }
            return Value.ToString(Math.Abs(Value) < 10 ? "0.00" : Math.Abs(Value) < 100 ? "0.0" : "n0") + " " + Units[Unit];
        }

        /// <summary>The system's text for a Windows (API) error code; a negative code is taken as its positive; "" for 0.</summary>
        public static string DecodeAPIError(int ErrorCode)
        {
            if (ErrorCode == 0)
                return "";
            if (ErrorCode < 0 && ErrorCode != int.MinValue)
                ErrorCode = -ErrorCode;
            try
            {
                return "API Error " + ErrorCode.ToString() + ": " + new System.ComponentModel.Win32Exception(ErrorCode).Message;
            }
            catch (Exception)
            {
                return "API Error " + ErrorCode.ToString();
            }
        }

        #endregion

        #region Stack traces

        /// <summary>
        /// The calling stack as text, one frame a line, leaving out SkipFrames frames above the
        /// caller. Full adds file and line where known.
        /// </summary>
        public static string StackTrace(bool Full = true, int SkipFrames = 1)
        {
            StackTrace Trace = new StackTrace(Math.Max(SkipFrames, 0) + 1, Full);
            StringBuilder Text = new StringBuilder();
            foreach (StackFrame Frame in Trace.GetFrames() ?? new StackFrame[0])
            {
                if (Text.Length > 0)
                    Text.Append(Environment.NewLine);
                Text.Append("   at ").Append(FrameText(Frame, Full));
            }
            return Text.ToString();
        }

        /// <summary>One frame of the calling stack: SkipFrames 1 is the caller of the caller.</summary>
        public static string StackFrame(bool Full, int SkipFrames)
        {
            StackFrame Frame = new StackFrame(Math.Max(SkipFrames, 0) + 1, Full);
            if (Frame.GetMethod() == null)
                return "";
            return FrameText(Frame, Full);
        }

        private static string FrameText(StackFrame Frame, bool Full)
        {
            MethodBase Method = Frame.GetMethod();
            string Text = Method == null ? "?" : (Method.DeclaringType == null ? "" : Method.DeclaringType.FullName + ".") + Method.Name;
            if (Full && !string.IsNullOrEmpty(Frame.GetFileName()))
                Text += " in " + Path.GetFileName(Frame.GetFileName()) + ":line " + Frame.GetFileLineNumber().ToString();
            return Text;
        }

        #endregion
    }
}
