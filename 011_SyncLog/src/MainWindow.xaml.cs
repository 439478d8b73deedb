/*
 * A ribbon window for browsing, filtering, exporting and deleting job log rows stored in a
 * database. SyncLog_Loaded restores the window layout and the detail level from the registry,
 * loads the recent-database list and the filter lists, then calls RefreshJobList. Picking an
 * instance sets Globals.g_ExecId, and RefreshLog or RefreshLogAsync builds a new
 * SPIJobLogDataRetriever from the filter fields and binds its virtual collection to rgvLog. Export
 * and delete work runs on background tasks and reports through BusyTaskMessage and
 * BusyProgressMessage, which marshal to the UI thread. Connection state, dictionaries and the
 * current instance are shared through Globals.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data.Entity;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using Microsoft.Win32;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;
using Telerik.Windows.Data;
using MELRADEXBase = LandaRia.MELRADEXBase;
using SyncSQLDBSource = SyncSQLDBLib;
using SyncSQLEnumSource = ElvaVo.SureSyncEnums;

namespace SyncLog
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : RadRibbonWindow, INotifyPropertyChanged
    {
        #region classes


        /// <summary>
        /// One entry of the job-within-schedule combo. JobId holds the RelationId of a job
        /// definition in the selected schedule. LoadJobsInSchedule always puts a "[No Job Filter]"
        /// entry with JobId 0 first, and SetLogDetailsFilter reads 0 as no job filter.
        /// </summary>
        public class JobInSchedule
        {
            public string JobName { get; set; }
            public int JobId { get; set; }
        }

        /// <summary>
        /// Groups the same values that DeleteLogsFromDb receives as separate parameters: the
        /// message to show, the severity cutoff and the delete mode flags with the age cutoff.
        /// </summary>
        private class DeleteLogParms
        {
            public string MsgToDisplay { get; set; }
            public int LogFilter { get; set; }
            public bool DeleteCurrentJob { get; set; }
            public bool DeleteAll { get; set; }
            public bool KeepUnscheduled { get; set; }
            public DateTime DeleteOlderThan { get; set; }
        }

        /// <summary>
        /// An entry of the rcbJobs combo. JobSelectionChanged copies ExecId into Globals.g_ExecId
        /// and ScheduleId into m_SelectedScheduleId. It passes SchedFlags to LoadJobsInSchedule,
        /// where the Endpoint bit decides whether the endpoint filter panel is shown.
        /// </summary>
        public class JobListItem
        {
            public string JobName { get; set; }
            public SyncSQLEnumSource.SchedulesFlags SchedFlags { get; set; }
            public DateTime EventTime { get; set; }
            public int ExecId { get; set; }
            public int RelationId { get; set; }
            public int ScheduleId { get; set; }
        }

        private delegate void OneParmDelegate(string value);

        #endregion

        #region constants

        private const string ModuleName = "MainWindow";

        #endregion

        #region private members and constants

        /// <summary>
        /// The grid's current data source. RefreshLog and RefreshLogAsync dispose the existing
        /// instance before creating the next one, so only one is alive at a time. rgvLog_sorting
        /// writes its sort settings to whichever instance is current.
        /// </summary>
        private SPIJobLogDataRetriever m_JobLogDataProvider;
        /// <summary>
        /// Created unsignalled. SwitchDatabase resets it, calls RefreshJobList and then waits on it
        /// with no timeout, so the calling thread stays blocked until something sets it.
        /// </summary>
        private ManualResetEvent m_RefreshJobListExited = new ManualResetEvent(false);

        /// <summary>
        /// Schedule and relation ids for the job list. A value of 0 means no filter, which matches
        /// the id 0 carried by the placeholder entry at index 0 of each filter list.
        /// </summary>
        private int m_JobScheduleFilter;
        private int m_JobRelationFilter;
        /// <summary>
        /// DBDateZero and DBDateSafeMax act as an open date range. LogSelectionGroupTitle compares
        /// against exactly these two values to decide whether the title says the selection is
        /// filtered.
        /// </summary>
        private DateTime m_JobStartDateFilter = MELRADEXBase.DBDateZero;
        private DateTime m_JobEndDateFilter = MELRADEXBase.DBDateSafeMax;

        /// <summary>
        /// Filters for the rows inside one instance. RefreshLog and RefreshLogAsync copy them into
        /// the retriever. The event dates start at the same open bounds as the job dates.
        /// </summary>
        private MELRADEXBase.EventSeverity m_LogLevelOfDetailsFilter;
        private DateTime m_LogStartDateFilter = MELRADEXBase.DBDateZero;
        private DateTime m_LogEndDateFilter = MELRADEXBase.DBDateSafeMax;
        /// <summary>
        /// Raw text typed into txtFileFilter. The FileNameFilter getter turns it into a wildcard
        /// pattern on every read.
        /// </summary>
        private string m_LogFileNameFilter = "";
        /// <summary>
        /// Both collections are filled once in SyncLog_Loaded and handed to CollectionViewSource
        /// resources. One holds the levels for viewing and the other the cutoffs for deleting.
        /// </summary>
        private ObservableItemCollection<LevelOfDetailsFilterItem> m_FileDetailsFilterCollection = new ObservableItemCollection<LevelOfDetailsFilterItem>();
        private ObservableItemCollection<LevelOfDetailsFilterItem> m_DetailsLevelToDeleteCollection = new ObservableItemCollection<LevelOfDetailsFilterItem>();

        /// <summary>
        /// The detail level read from the registry at load time. ClearDetailFilters_Click restores
        /// this value rather than a fixed default.
        /// </summary>
        private MELRADEXBase.EventSeverity m_LevelOfDetailsOnEntry;
        /// <summary>
        /// Greater than 0 when the selected job list entry is a schedule. It drives
        /// SelectedItemIsSchedule and whether LoadJobsInSchedule queries any jobs.
        /// </summary>
        private int m_SelectedScheduleId;
        /// <summary>
        /// -1 means no reselection is pending. Any other value is the ExecId that ReselectLog tries
        /// to select again after the job list reloads; ReselectLog then sets it back to -1.
        /// </summary>
        private int m_SelectedExecIdOnRefresh = -1;
        /// <summary>
        /// RelationId of the job chosen inside a schedule, or 0 for all jobs. It is passed to the
        /// retriever as JobIdInSchedule.
        /// </summary>
        private int m_JobIdInScheduleFilter;

        /// <summary>
        /// Topic handed to DisplayHelpTopic. The drop-down open and close handlers swap this value,
        /// so help follows whichever ribbon panel is open.
        /// </summary>
        private string m_HelpTopicId = "61";

        /// <summary>
        /// Holds the background export task started by menuExport_Click.
        /// </summary>
        private Task m_ExportTask;
        /// <summary>
        /// Set by the first SubscribeToEvents call so a second call attaches no duplicate handlers.
        /// </summary>
        private bool EventsSubscribed;

        #endregion

        /// <summary>
        /// Raised by hand for BusyTaskMessage, BusyProgressMessage, SelectedItemIsSchedule,
        /// JobsInSchedule and LogSelectionGroupTitle.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        #region constructor
        public MainWindow()
        {
            // The shared cMELRADEX object is created first, because every later step goes through
            // it, including the trace Enter and Exit calls in each handler and the logging in the
            // busy-message setters.
            MELRADEXBaseSource.cMELRADEX = new LandaRia.MELRADEXBase("SureSync", MELRADEXBase.ProductIds.S0736SPILogFileManager, MELRADEXBaseSource.MELRADEX_ProductVersion(),
                MELRADEXBaseSource.MELRADEX_AssemblyFileVersion(), true, MELRADEXBase.MELRADEXProgramIds.S1523SPILogFileManager);
            // The file name prefix and the date option are set before LogStart is called so that
            // they apply to the log it starts.
            MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogFileNamePrefix = MELRADEXBaseSource.cMELRADEX.ProductTracePrefix + "SyncLog";
            MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.StartFileNameWithDate = false;
            MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogStart(true, true);
            // Globals.cSPIW and the theme helper are built on the same cMELRADEX instance.
            Globals.cSPIW = new SPIStdBaseWLib.SPIBaseW(MELRADEXBaseSource.cMELRADEX);

            Globals.g_WPFThemes = new GalbeTec.WPFTheme(MELRADEXBaseSource.cMELRADEX, Application.Current, "");


            // InitializeComponent creates the named controls. The grid theme call below depends on
            // rgvLog already existing.
            InitializeComponent();
            Globals.g_WPFThemes.SetRadGridviewTheme(rgvLog);

            // The window is its own DataContext, so XAML bindings resolve against the public
            // properties declared here.
            this.DataContext = this;
            // Attaches Loaded, Closed, Activated and the menu and drop-down handlers. The real
            // initialization starts in SyncLog_Loaded, not in the constructor.
            SubscribeToEvents();

        }
        #endregion

        #region helper methods

        /// <summary>
        /// Severity choices for viewing the log. Their display texts come from numbered messages,
        /// and the list is bound through the "LevelOfDetailsFilter" resource in SyncLog_Loaded.
        /// </summary>
        protected ObservableItemCollection<LevelOfDetailsFilterItem> FileDetailsFilterCollection
        {
            get { return m_FileDetailsFilterCollection; }
        }

        /// <summary>
        /// Severity cutoffs offered for deletion. The selected item's Value becomes LogFilter in
        /// DeleteLogEntries_Click.
        /// </summary>
        protected ObservableItemCollection<LevelOfDetailsFilterItem> LevelOfDetailsToDeleteCollection
        {
            get
            {
                return m_DetailsLevelToDeleteCollection;
            }
        }


        #endregion

        #region busytaskmessage binding interface properties

        string _BusyTaskMessage;
        /// <summary>
        /// Can be set from any thread. On the UI thread it updates the controls directly; otherwise
        /// it queues the update with BeginInvoke and returns at once. Only non-empty text turns the
        /// busy indicator on, so both "" and null hide it.
        /// </summary>
        public string BusyTaskMessage
        {
            set
            {
                _BusyTaskMessage = value;
                // The message is traced only while the log is active. The backing field is stored
                // before the thread check, so the getter returns the new text at once.
                if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                {
                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("BusyTaskMessage=" + _BusyTaskMessage, true, true);
                }
                // WPF controls belong to their dispatcher thread, and touching
                // DetailLogBusyIndicator from a worker thread would throw. For example,
                // ExportLogFiles clears this message from its background task and takes the
                // BeginInvoke path.
                if (Thread.CurrentThread == this.Dispatcher.Thread)
                {
                    DetailLogBusyIndicator.IsBusy = (_BusyTaskMessage ?? string.Empty).Length > 0;
                    lblBusyTaskMessage.Text = _BusyTaskMessage;
                    if (this.PropertyChanged != null)
                        this.PropertyChanged(this, new PropertyChangedEventArgs("BusyTaskMessage"));
                }
                else
                {
                    // The queued lambda reads _BusyTaskMessage when it runs, not when it is
                    // queued. Two quick sets from a worker thread therefore both show the later
                    // text.
                    this.Dispatcher.BeginInvoke(new Action(() =>
                        {
                            DetailLogBusyIndicator.IsBusy = (_BusyTaskMessage ?? string.Empty).Length > 0;
                            lblBusyTaskMessage.Text = _BusyTaskMessage;
                            if (this.PropertyChanged != null)
                                this.PropertyChanged(this, new PropertyChangedEventArgs("BusyTaskMessage"));
                        }));
                }
            }
            get
            {
                return _BusyTaskMessage;
            }
        }

        string _BusyProgressMessage;
        /// <summary>
        /// Uses the same thread-marshalling pattern as BusyTaskMessage, but it only updates
        /// lblBusyProgressMessage and never toggles the busy indicator. ExportLogFiles sets it once
        /// for each instance it exports.
        /// </summary>
        public string BusyProgressMessage
        {
            set
            {
                _BusyProgressMessage = value;

                if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                {
                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("BusyProgressMessage=" + _BusyProgressMessage, true, true);
                }
                if (Thread.CurrentThread == this.Dispatcher.Thread)
                {
                    lblBusyProgressMessage.Text = _BusyProgressMessage;
                    if (this.PropertyChanged != null)
                        this.PropertyChanged(this, new PropertyChangedEventArgs("BusyProgressMessage"));
                }
                else
                {
                    this.Dispatcher.BeginInvoke(new Action(() =>
                    {
                        lblBusyProgressMessage.Text = _BusyProgressMessage;
                        if (this.PropertyChanged != null)
                            this.PropertyChanged(this, new PropertyChangedEventArgs("BusyProgressMessage"));
                    }));
                }


            }
            get
            {
                return _BusyProgressMessage;
            }
        }

        /// <summary>
        /// A computed value with no setter. JobSelectionChanged raises its PropertyChanged after
        /// changing m_SelectedScheduleId so bindings re-read it.
        /// </summary>
        public bool SelectedItemIsSchedule
        {
            get
            {
                return m_SelectedScheduleId > 0;
            }
        }

        /// <summary>
        /// Rebuilt by LoadJobsInSchedule each time a job list entry is selected. The first item is
        /// always the JobId 0 placeholder when a schedule is selected.
        /// </summary>
        private ObservableCollection<JobInSchedule> m_JobsInSchedule = new ObservableCollection<JobInSchedule>();
        public ObservableCollection<JobInSchedule> JobsInSchedule
        {
            get { return m_JobsInSchedule; }
        }


        /// <summary>
        /// Endpoint machine name used to narrow the log rows; an empty string means all machines.
        /// SetLogDetailsFilter sets it and LoadJobsInSchedule clears it on every selection.
        /// </summary>
        private string m_LoggingMachineName = "";

        /// <summary>
        /// Filled by LoadJobsInSchedule only when the selected schedule has the Endpoint flag.
        /// </summary>
        private ObservableCollection<string> _EndpointMachines = new ObservableCollection<string>();
        public ObservableCollection<string> EndpointMachines
        {
            get { return _EndpointMachines; }
        }

        #endregion

        #region filter binding interface properties

        /// <summary>
        /// Each of the four job filter setters raises a change for LogSelectionGroupTitle, because
        /// the title is computed from exactly these four values.
        /// </summary>
        private DateTime JobStartDateFilter
        {
            get
            {
                return m_JobStartDateFilter;
            }
            set
            {
                m_JobStartDateFilter = value;
                if (this.PropertyChanged != null)
                    this.PropertyChanged(this, new PropertyChangedEventArgs("LogSelectionGroupTitle"));
            }
        }

        private DateTime JobEndDateFilter
        {
            get
            {
                return m_JobEndDateFilter;
            }
            set
            {
                m_JobEndDateFilter = value;
                if (this.PropertyChanged != null)
                    this.PropertyChanged(this, new PropertyChangedEventArgs("LogSelectionGroupTitle"));
            }
        }

        private int JobScheduleFilter
        {
            get
            {
                return m_JobScheduleFilter;
            }
            set
            {
                m_JobScheduleFilter = value;
                if (this.PropertyChanged != null)
                    this.PropertyChanged(this, new PropertyChangedEventArgs("LogSelectionGroupTitle"));
            }
        }

        private int JobRelationFilter
        {
            get
            {
                return m_JobRelationFilter;
            }
            set
            {
                m_JobRelationFilter = value;
                if (this.PropertyChanged != null)
                    this.PropertyChanged(this, new PropertyChangedEventArgs("LogSelectionGroupTitle"));
            }
        }

        /// <summary>
        /// Unlike the job filters, the detail filter properties raise no change notification.
        /// Nothing bound shows them directly; they are copied into the retriever on refresh.
        /// </summary>
        private MELRADEXBase.EventSeverity LevelOfDetailsFilter
        {
            get { return m_LogLevelOfDetailsFilter; }
            set { m_LogLevelOfDetailsFilter = value; }
        }

        private DateTime EventStartDateFilter
        {
            get { return m_LogStartDateFilter; }
            set { m_LogStartDateFilter = value; }
        }

        /// <summary>
        /// Upper bound on event time, stored as UTC by SetLogDetailsFilter.
        /// </summary>
        private DateTime EventEndDateFitler
        {
            get { return m_LogEndDateFilter; }
            set { m_LogEndDateFilter = value; }
        }

        /// <summary>
        /// An empty filter reads back as a single "%". Otherwise each '*' becomes '%' and the text
        /// is wrapped in '%'. For example, "report" becomes "%report%" and "*.log" becomes
        /// "%%.log%". RefreshLog and RefreshLogAsync compare the result with "%" to send an empty
        /// filter instead.
        /// </summary>
        private string FileNameFilter
        {
            get { if (string.IsNullOrEmpty(m_LogFileNameFilter)) return "%"; else return "%" + m_LogFileNameFilter.Replace("*", "%") + "%"; }
            set { m_LogFileNameFilter = value; }
        }

        /// <summary>
        /// File event type codes used to narrow file rows. The list is rebuilt in SyncLog_Loaded
        /// and SetLogDetailsFilter and handed to the retriever as the same list object, so clearing
        /// it later changes what that retriever was given.
        /// </summary>
        public List<short> FileEventFilter { get; set; } = new List<short>();

        #endregion

        #region binding interface properties

        /// <summary>
        /// Read-only text from cMELRADEX, exposed for the window's bindings.
        /// </summary>
        public string ProductName
        {
            get { return MELRADEXBaseSource.cMELRADEX.ProductName; }
        }

        /// <summary>
        /// Returns the filtered title when any job filter is off its default: a non-zero id, or a
        /// date other than DBDateZero or DBDateSafeMax.
        /// </summary>
        public string LogSelectionGroupTitle
        {
            get
            {
                if (JobScheduleFilter != 0 || JobRelationFilter != 0 || JobStartDateFilter != MELRADEXBase.DBDateZero || JobEndDateFilter != MELRADEXBase.DBDateSafeMax)
                    return "Log Selection (Filtered)";
                else
                    return "Log Selection";
            }
        }

        #endregion


        #region SyncLogForm Event procedures

        /// <summary>
        /// SyncLog_Loaded sets MELRADEX_TerminateProgram when AppInit fails. The next activation
        /// closes the window here instead of showing an uninitialized log.
        /// </summary>
        private void SyncLog_Activated(object sender, EventArgs e)
        {
            if (MELRADEXBaseSource.cMELRADEX.MELRADEX_TerminateProgram)
                this.Close();
        }

        /// <summary>
        /// Performs all start-up work in order: app init, recent databases, registry layout, filter
        /// lists, themes, preselecting a job filter for the starting instance, then the first job
        /// list load.
        /// </summary>
        private void SyncLog_Loaded(object sender, RoutedEventArgs e)
        {
            int RoutineIdx = 0;
            try
            {
                // The index returned by MELRADEXEnter is handed back to MELRADEXExit in the
                // finally block. Every traced method in this window keeps this pairing, including
                // on early return.
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.SyncLog_Loaded", MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);
                // The window is published in Globals before AppInit runs.
                Globals.g_MainLogForm = this;
                // When AppInit fails, the method only sets the terminate flag and returns, and the
                // finally block still calls MELRADEXExit.
                bool AppInitialized = new AppInitialize().AppInit();
                if (!AppInitialized)
                {
                    MELRADEXBaseSource.cMELRADEX.MELRADEX_TerminateProgram = true;
                    return;
                }

                // MRUDatabaseLoad must run first, because MRUDatabaseUpdate looks the current
                // connection up in the list that load fills. The update also builds the schedule
                // and job name filter lists.
                MRUDatabaseLoad();
                MRUDatabaseUpdate();
                // Remembers the instance the program started with, so the first job list load can
                // select it again.
                m_SelectedExecIdOnRefresh = Globals.g_ExecId;

                // The JobLog subkey is opened writable and created when missing. If creation also
                // fails, an error is raised and caught below, so the rest of loading is skipped.
                RegistryKey oRegSubkey = Registry.CurrentUser.OpenSubKey(MELRADEXBaseSource.cMELRADEX.ProductRegBaseKeyWithVer + @"\JobLog", true);
                if (oRegSubkey == null)
                {
                    oRegSubkey = Registry.CurrentUser.CreateSubKey(MELRADEXBaseSource.cMELRADEX.ProductRegBaseKeyWithVer + @"\JobLog");
                    if (oRegSubkey == null)
                    {
                        MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(1010, MELRADEXBaseSource.MELRADEX_Msg(2872) + MELRADEXBaseSource.cMELRADEX.ProductRegBaseKeyWithVer + @"\JobLog");
                        MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrRaise();
                    }
                }

                // Restore the saved window placement only when a usable width was stored
                if (ReadRegistryDouble(oRegSubkey, "LogWidth") > 200)
                {
                    // Each saved value is applied only when it is positive. A stored 0 or
                    // unreadable text leaves the size or position from XAML.
                    double SavedValue = ReadRegistryDouble(oRegSubkey, "LogWidth");
                    if (SavedValue > 0)
                        this.Width = SavedValue;
                    SavedValue = ReadRegistryDouble(oRegSubkey, "LogHeight");
                    if (SavedValue > 0)
                        this.Height = SavedValue;
                    SavedValue = ReadRegistryDouble(oRegSubkey, "LogLeft");
                    if (SavedValue > 0)
                        this.Left = SavedValue;
                    SavedValue = ReadRegistryDouble(oRegSubkey, "LogTop");
                    if (SavedValue > 0)
                        this.Top = SavedValue;
                }
                // Called after the saved placement has been applied, so it works on the restored
                // values.
                GalbeTec.WPFScreen.FitOntoScreen(this);
                // A non-zero LogMaximize opens the window maximized. The default of 0 leaves it in
                // its normal state.
                if (Convert.ToInt32(oRegSubkey.GetValue("LogMaximize", 0)) != 0)
                {
                    this.WindowState = WindowState.Maximized;
                }

                // The six viewing levels are added in a fixed order; their display texts come from
                // numbered messages.
                FileDetailsFilterCollection.Add(new LevelOfDetailsFilterItem() { DisplayText = MELRADEXBaseSource.MELRADEX_Msg(160), Value = MELRADEXBase.EventSeverity.Connection });
                FileDetailsFilterCollection.Add(new LevelOfDetailsFilterItem() { DisplayText = MELRADEXBaseSource.MELRADEX_Msg(161), Value = MELRADEXBase.EventSeverity.Warning });
                FileDetailsFilterCollection.Add(new LevelOfDetailsFilterItem() { DisplayText = MELRADEXBaseSource.MELRADEX_Msg(50), Value = MELRADEXBase.EventSeverity.Info });
                FileDetailsFilterCollection.Add(new LevelOfDetailsFilterItem() { DisplayText = MELRADEXBaseSource.MELRADEX_Msg(162), Value = MELRADEXBase.EventSeverity.Success });
                FileDetailsFilterCollection.Add(new LevelOfDetailsFilterItem() { DisplayText = MELRADEXBaseSource.MELRADEX_Msg(163), Value = MELRADEXBase.EventSeverity.Error });
                FileDetailsFilterCollection.Add(new LevelOfDetailsFilterItem() { DisplayText = MELRADEXBaseSource.MELRADEX_Msg(52), Value = MELRADEXBase.EventSeverity.Terminate });
                ((CollectionViewSource)this.Resources["LevelOfDetailsFilter"]).Source = FileDetailsFilterCollection;

                // The deletion cutoffs. The last item is kept in a variable so the combo can start
                // on it.
                LevelOfDetailsToDeleteCollection.Add(new LevelOfDetailsFilterItem() { DisplayText = MELRADEXBaseSource.MELRADEX_Msg(5383), Value = MELRADEXBase.EventSeverity.Connection });
                LevelOfDetailsToDeleteCollection.Add(new LevelOfDetailsFilterItem() { DisplayText = MELRADEXBaseSource.MELRADEX_Msg(5384), Value = MELRADEXBase.EventSeverity.Warning });
                LevelOfDetailsToDeleteCollection.Add(new LevelOfDetailsFilterItem() { DisplayText = MELRADEXBaseSource.MELRADEX_Msg(5385), Value = MELRADEXBase.EventSeverity.Info });
                LevelOfDetailsToDeleteCollection.Add(new LevelOfDetailsFilterItem() { DisplayText = MELRADEXBaseSource.MELRADEX_Msg(3636), Value = MELRADEXBase.EventSeverity.Success });
                LevelOfDetailsFilterItem DeleteAllLevelsItem = new LevelOfDetailsFilterItem() { DisplayText = MELRADEXBaseSource.MELRADEX_Msg(5386), Value = MELRADEXBase.EventSeverity.Diagnostic };
                LevelOfDetailsToDeleteCollection.Add(DeleteAllLevelsItem);
                ((CollectionViewSource)this.Resources["LevelOfDetailsToDelete"]).Source = LevelOfDetailsToDeleteCollection;
                // Preselects that last item, so DeleteLogEntries_Click reads its Diagnostic value
                // unless the user picks another cutoff.
                rcbLevelToDelete.SelectedIndex = LevelOfDetailsToDeleteCollection.IndexOf(DeleteAllLevelsItem);

                // Each row pairs a registry value name with a grid column's unique name.
                // MainWindow_Closed writes the same four pairs.
                string[,] ColumnWidthValues =
                {
                    { "WidthDate", "EventTime" },
                    { "WidthDesc", "EventDescription" },
                    { "WidthAgent", "AgentName" },
                    { "WidthFileName", "FileName" }
                };
                for (int i = 0; i < ColumnWidthValues.GetLength(0); i++)
                {
                    // A missing value reads as "". Empty values and "auto", compared without
                    // regard to case, are skipped, so the column keeps its XAML width.
                    object RegValue = oRegSubkey.GetValue(ColumnWidthValues[i, 0], "");
                    string SavedWidth = RegValue == null ? null : Convert.ToString(RegValue);
                    if (!string.IsNullOrEmpty(SavedWidth) && string.Compare(SavedWidth, "auto", true) != 0)
                    {
                        SetColumnWidth(ColumnWidthValues[i, 1], SavedWidth);
                    }
                }

                // DetailLevel defaults to Info when absent. The stored integer is cast straight to
                // the enum, and SetLogDetailsFilter writes it back whenever filters are applied.
                LevelOfDetailsFilter = (MELRADEXBase.EventSeverity)oRegSubkey.GetValue("DetailLevel", Convert.ToInt32(MELRADEXBase.EventSeverity.Info));
                // This copy is what ClearDetailFilters_Click restores.
                m_LevelOfDetailsOnEntry = LevelOfDetailsFilter;
                lbLevelOfDetails.SelectedValue = LevelOfDetailsFilter;
                // The key is closed here; nothing later in this method uses oRegSubkey.
                oRegSubkey.Close();

                // Follows the same rules as the block in SetLogDetailsFilter, so the two must stay
                // in step. When the level compares above Warning, the list stays empty.
                FileEventFilter.Clear();
                if (LevelOfDetailsFilter <= MELRADEXBase.EventSeverity.Warning)
                {
                    if (chkAdds.IsChecked == true)
                    {
                        // Adds, alters and deletes each contribute both their right-only and
                        // left-only codes. Replaces contributes only RightOnlyReplace.
                        FileEventFilter.Add((short)MELRADEXBase.FileEventType.RightOnlyAdd);
                        FileEventFilter.Add((short)MELRADEXBase.FileEventType.LeftOnlyAdd);
                    }
                    if (chkAlters.IsChecked == true)
                    {
                        FileEventFilter.Add((short)MELRADEXBase.FileEventType.RightOnlyAlter);
                        FileEventFilter.Add((short)MELRADEXBase.FileEventType.LeftOnlyAlter);
                    }
                    if (chkDeletes.IsChecked == true)
                    {
                        FileEventFilter.Add((short)MELRADEXBase.FileEventType.RightOnlyDelete);
                        FileEventFilter.Add((short)MELRADEXBase.FileEventType.LeftOnlyDelete);
                    }
                    if (chkReplaces.IsChecked == true)
                    {
                        FileEventFilter.Add((short)MELRADEXBase.FileEventType.RightOnlyReplace);
                    }
                }

                rrbWebSite.DataContext = this;
                Globals.g_WPFThemes.SetControlToTheme(this, null, null, rcbJobs.BorderBrush, false);
                Globals.g_WPFThemes.SetRadGridviewTheme(rgvLog);
                // All five ribbon panels get the same theme arguments.
                foreach (System.Windows.Controls.Panel ThemedPanel in new System.Windows.Controls.Panel[] { panelRecentDB, panelFilterJobs, panelFilterDetails, panelEvents, panelLogMaint })
                {
                    Globals.g_WPFThemes.SetPanelToTheme(ThemedPanel, null, null, null, true, true, false);
                }

                // Preselect the job filter that matches the log instance we were started with
                if (Globals.g_ExecId > 0)
                {
                    // The wrapper is disposed by using, so the connection it wraps does not
                    // outlive this lookup.
                    using (SyncSQLDBSource.SureSyncEntitiesWrapper EntitiesContextWrapper = Globals.cSyncDBAccess.CreateSureSyncEntitiesWrapper(System.Data.IsolationLevel.ReadCommitted, 0, false))
                    {
                        // Takes the first log row of the starting instance that names a schedule
                        // or a relation. When no such row exists, the result is null and both job
                        // filters stay at 0.
                        var JobIds = EntitiesContextWrapper.SureSyncEntities.JobLogs
                            .Where(l => l.ExecId == Globals.g_ExecId && (l.ScheduleId != 0 || l.RelationId != 0))
                            .Select(l => new { l.ScheduleId, l.RelationId })
                            .FirstOrDefault();
                        if (JobIds != null)
                        {
                            // A schedule id wins over a relation id. The setter raises the title
                            // change, and the combo's SelectedValue keeps the UI showing the same
                            // filter.
                            if (JobIds.ScheduleId != 0)
                            {
                                JobScheduleFilter = JobIds.ScheduleId;
                                cmbJobNameFilter.SelectedValue = JobScheduleFilter;
                            }
                            else if (JobIds.RelationId != 0)
                            {
                                JobRelationFilter = JobIds.RelationId;
                                cmbRelationNameFilter.SelectedValue = JobRelationFilter;
                            }
                        }
                    }
                }

                // The busy text stays up while the job list loads. ReselectLog clears it in its
                // finally block.
                BusyTaskMessage = "Loading log entries...";
                RefreshJobList();
            }
            catch (Exception ex)
            {
                // Errors during loading are attached through MELRADEX_AssertErrAttach instead of
                // DebugNotify, which the other handlers use.
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
            }
        }

        /// <summary>
        /// A missing value gives null, and TryParse fails and leaves 0. A DWORD of 1024 reads as
        /// the text "1024" and returns 1024. MainWindow_Closed stores the placement as integers.
        /// </summary>
        private static double ReadRegistryDouble(RegistryKey oRegSubkey, string ValueName)
        {
            object RegValue = oRegSubkey.GetValue(ValueName);
            double Result = 0;
            double.TryParse(RegValue == null ? null : Convert.ToString(RegValue), out Result);
            return Result;
        }

        /// <summary>
        /// Accepts a width from 50 to 1000 as stored. Failing that, it retries with '.' replaced by
        /// the current culture's decimal separator. If neither works, it sets Auto. Text that does
        /// not parse at all returns at once and leaves the XAML width.
        /// </summary>
        private void SetColumnWidth(string ColumnName, string RegValue)
        {
            double ColumnWidth = 0;
            if (!double.TryParse(RegValue, out ColumnWidth))
                return;

            // A parsed width inside 50 to 1000 is used as is.
            if (ColumnWidth >= 50 && ColumnWidth <= 1000)
            {
                rgvLog.Columns[ColumnName].Width = new GridViewLength(ColumnWidth);
                return;
            }

            // The value may have been saved with a different decimal separator
            if (RegValue.Contains("."))
            {
                // In a culture that uses ',' for decimals and '.' for grouping, "120.5" first
                // parses as 1205, which is out of range. After replacement it becomes "120,5",
                // which parses as 120.5. On this retry only the upper limit is checked.
                RegValue = RegValue.Replace(".", Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator);
                if (double.TryParse(RegValue, out ColumnWidth) && ColumnWidth <= 1000)
                {
                    rgvLog.Columns[ColumnName].Width = new GridViewLength(ColumnWidth);
                    return;
                }
            }
            // Reached when the width was out of range and the retry did not apply or failed.
            rgvLog.Columns[ColumnName].Width = GridViewLength.Auto;
        }

        /// <summary>
        /// Activating a row toggles its details. A row whose DetailsVisibility has no value counts
        /// as collapsed, so the first activation opens the details.
        /// </summary>
        private void rgvLog_RowActivated(object sender, RowEventArgs e)
        {
            GridViewRow ActivatedRow = e.Row as GridViewRow;
            if (ActivatedRow == null)
                return;

            if (!ActivatedRow.DetailsVisibility.HasValue || ActivatedRow.DetailsVisibility.Value == Visibility.Collapsed)
                ActivatedRow.DetailsVisibility = Visibility.Visible;
            else
                ActivatedRow.DetailsVisibility = Visibility.Collapsed;
        }

        /// <summary>
        /// Writes the placement, the maximize state and the column widths to the JobLog subkey,
        /// then shuts down the shared cMELRADEX object.
        /// </summary>
        private void MainWindow_Closed(object sender, EventArgs e)
        {
            int RoutineIdx = 0;
            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.MainWindow_Closed", MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);


                RegistryKey oRegSubkey = Registry.CurrentUser.OpenSubKey(MELRADEXBaseSource.cMELRADEX.ProductRegBaseKeyWithVer + @"\JobLog", true);
                if (oRegSubkey == null)
                {
                    oRegSubkey = Registry.CurrentUser.CreateSubKey(MELRADEXBaseSource.cMELRADEX.ProductRegBaseKeyWithVer + @"\JobLog");
                    if (oRegSubkey == null)
                    {
                        MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(1010, MELRADEXBaseSource.MELRADEX_Msg(2872) + MELRADEXBaseSource.cMELRADEX.ProductRegBaseKeyWithVer + @"\JobLog");
                        MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrRaise();
                    }
                }

                // Bounds are stored only in the Normal state, so a maximized or minimized size
                // never replaces the last normal one. Width and height are truncated by the cast
                // (812.6 becomes 812), while Left and Top are rounded by Convert.ToInt32.
                if (this.WindowState == WindowState.Normal)
                {
                    oRegSubkey.SetValue("LogWidth", (int)this.Width);
                    oRegSubkey.SetValue("LogHeight", (int)this.Height);
                    oRegSubkey.SetValue("LogLeft", Convert.ToInt32(this.Left));
                    oRegSubkey.SetValue("LogTop", Convert.ToInt32(this.Top));
                }
                // LogMaximize is written as 1 when maximized and 0 when normal. When the window is
                // minimized, the previous value is kept.
                if (this.WindowState == WindowState.Maximized)
                {
                    oRegSubkey.SetValue("LogMaximize", 1);
                }
                else if (this.WindowState == WindowState.Normal)
                {
                    oRegSubkey.SetValue("LogMaximize", 0);
                }

                // Width is an object rather than a string or number, so RegistryKey.SetValue
                // stores its text. SyncLog_Loaded reads that text back through SetColumnWidth.
                oRegSubkey.SetValue("WidthDate", rgvLog.Columns["EventTime"].Width);
                oRegSubkey.SetValue("WidthDesc", rgvLog.Columns["EventDescription"].Width);
                oRegSubkey.SetValue("WidthAgent", rgvLog.Columns["AgentName"].Width);
                oRegSubkey.SetValue("WidthFileName", rgvLog.Columns["FileName"].Width);
                oRegSubkey.Close();
            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);

                // Dispose and null come after MELRADEXExit. Any call through
                // MELRADEXBaseSource.cMELRADEX after this line throws a NullReferenceException, so
                // this must stay the last step of closing.
                MELRADEXBaseSource.cMELRADEX.Dispose();
                MELRADEXBaseSource.cMELRADEX = null;
            }
        }

        #endregion



        #region JobLog Filter panel Event procedures
        /// <summary>
        /// Runs when an instance is picked in rcbJobs. It records the instance and schedule,
        /// rebuilds the job-within-schedule list, then reloads the grid synchronously.
        /// </summary>
        private void JobSelectionChanged(object sender, global::System.Windows.Controls.SelectionChangedEventArgs e)
        {
            int RoutineIdx = 0;
            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.JobSelectionChanged", MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);
                // With nothing selected, there is no instance to load.
                if (rcbJobs.SelectedItem == null)
                    return;

                BusyTaskMessage = "Loading log entries...";
                JobListItem tmpJob = (JobListItem)rcbJobs.SelectedItem;
                // Globals.g_ExecId is the instance the next SPIJobLogDataRetriever is built for.
                Globals.g_ExecId = tmpJob.ExecId;
                m_SelectedScheduleId = tmpJob.ScheduleId;
                SyncSQLEnumSource.SchedulesFlags SchedFlags = tmpJob.SchedFlags;

                //If selected job is a schedule then load JobIdInSchedule combobox with all the jobs
                if (this.PropertyChanged != null)
                    this.PropertyChanged(this, new PropertyChangedEventArgs("SelectedItemIsSchedule"));

                // LoadJobsInSchedule reads m_SelectedScheduleId, which is set above, so this call
                // must follow that assignment.
                LoadJobsInSchedule(SchedFlags);

                // Uses the blocking RefreshLog; SetLogDetailsFilter uses RefreshLogAsync instead.
                RefreshLog();
            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
            }
        }

        /// <summary>
        /// Rebuilds the job-within-schedule list and the endpoint machine list for the selected
        /// schedule, and resets both filters to their first entry.
        /// </summary>
        private void LoadJobsInSchedule(SyncSQLEnumSource.SchedulesFlags SchedFlags)
        {
            int RoutineIdx = 0;
            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.LoadJobsInSchedule", MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);
                m_JobsInSchedule.Clear();
                m_LoggingMachineName = "";
                // A plain job rather than a schedule clears the in-schedule job filter, hides the
                // endpoint panel and returns before any query.
                if (m_SelectedScheduleId <= 0)
                {
                    rcbJobFilter.SelectedIndex = 0;
                    m_JobIdInScheduleFilter = 0;
                    panelEndpointFilter.Visibility = Visibility.Collapsed;
                    return;
                }

                EndpointMachines.Clear();
                // The Endpoint bit in the schedule flags alone decides whether the endpoint filter
                // panel is shown.
                if ((SchedFlags & SyncSQLEnumSource.SchedulesFlags.Endpoint) == 0)
                {
                    panelEndpointFilter.Visibility = Visibility.Collapsed;
                }
                else
                {
                    panelEndpointFilter.Visibility = Visibility.Visible;
                }
                using (SyncSQLDBSource.SureSyncEntitiesWrapper EntitiesContextWrapper = Globals.cSyncDBAccess.CreateSureSyncEntitiesWrapper(System.Data.IsolationLevel.ReadCommitted, 0, false))
                {
                    SyncSQLDBSource.SureSyncEntities EntitiesContext = EntitiesContextWrapper.SureSyncEntities;
                    // Loads the job definitions of this schedule, ordered by relation name and
                    // projected to JobInSchedule with the RelationId as JobId.
                    List<JobInSchedule> OurJobs = EntitiesContext.JobDefinitions.Where(jd => jd.ScheduleId == m_SelectedScheduleId).OrderBy(jd => jd.RelationJob.RelationName).Select(jd => new JobInSchedule() { JobId = jd.RelationId, JobName = jd.RelationJob.RelationName }).ToList();
                    m_JobsInSchedule.Clear();
                    // The placeholder goes in at index 0, so SelectedIndex 0 means no job filter.
                    // SetLogDetailsFilter then reads JobId 0.
                    m_JobsInSchedule.Insert(0, new JobInSchedule() { JobId = 0, JobName = "[No Job Filter]" });
                    foreach (JobInSchedule x in OurJobs)
                    {
                        m_JobsInSchedule.Add(x);
                        if ((SchedFlags & SyncSQLEnumSource.SchedulesFlags.Endpoint) != 0)
                        {
                            // Endpoint names come from root paths flagged IsEndpoint joined to
                            // their servers, as distinct server names in name order.
                            List<string> endpoints = EntitiesContext.RootPaths.Join(EntitiesContext.Servers, rp => rp.ServerId, s => s.ServerId, (rp, s) => new { rp, s }).Where(h => (h.rp.Flags & (int)SyncSQLEnumSource.RootPathTypeFlags.IsEndpoint) != 0).OrderBy(h => h.s.ServerName).Select(h => h.s.ServerName).Distinct().ToList();
                            foreach (string s in endpoints)
                            {
                                EndpointMachines.Add(s);
                            }
                        }
                    }
                }
                // Puts the combo back on the placeholder and raises a change for JobsInSchedule.
                rcbJobFilter.SelectedIndex = 0;
                if (this.PropertyChanged != null)
                    this.PropertyChanged(this, new PropertyChangedEventArgs("JobsInSchedule"));

            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
            }
        }

        /// <summary>
        /// Selects the job list entry whose ExecId was remembered in m_SelectedExecIdOnRefresh,
        /// then makes Globals.g_ExecId match whatever entry ends up selected.
        /// </summary>
        private void ReselectLog()
        {
            int RoutineIdx = 0;

            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.ReselectLog", MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);
                // Whether or not a match is found, the pending id goes back to -1, so only the
                // next reload after a request tries to reselect.
                if (m_SelectedExecIdOnRefresh != -1)
                {
                    foreach (JobListItem x in rcbJobs.Items)
                    {
                        if (x.ExecId == m_SelectedExecIdOnRefresh)
                        {
                            rcbJobs.SelectedItem = x;
                            break;
                        }
                    }
                    m_SelectedExecIdOnRefresh = -1;
                }
                // When the remembered instance is gone, the current selection, if any, still
                // defines Globals.g_ExecId.
                if (rcbJobs.SelectedItem != null)
                {
                    Globals.g_ExecId = ((JobListItem)rcbJobs.SelectedItem).ExecId;
                }
            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
            }
            finally
            {
                // Clears the busy text set by the caller that started the load, even when an error
                // occurred.
                BusyTaskMessage = "";
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
            }
        }

        #endregion


        /// <summary>
        /// Load or Reload the Virtual collection datasource with new filter criteria
        /// </summary>
        public async Task<bool> RefreshLogAsync()
        {
            int RoutineIdx = 0;
            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.RefreshLogAsync", MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);
                // The old retriever is disposed before its replacement is built. The grid keeps
                // its old ItemsSource until the assignment below.
                if (m_JobLogDataProvider != null)
                {
                    m_JobLogDataProvider.Dispose();
                    m_JobLogDataProvider = null;
                }
                // Every filter is copied into the new retriever before the virtual list is
                // created, because the list is built from these settings.
                m_JobLogDataProvider = new SPIJobLogDataRetriever(Globals.g_ExecId);
                m_JobLogDataProvider.LevelOfDetailFilter = LevelOfDetailsFilter;
                m_JobLogDataProvider.EventsEndDateFilter = EventEndDateFitler;
                m_JobLogDataProvider.EventsStartDateFilter = EventStartDateFilter;
                m_JobLogDataProvider.FileEventsFilter = FileEventFilter;
                m_JobLogDataProvider.JobIdInSchedule = m_JobIdInScheduleFilter;
                m_JobLogDataProvider.LoggingMachineName = m_LoggingMachineName;


                // A bare "%" means no file name filter, so the retriever gets an empty string
                // instead.
                if (FileNameFilter == "%")
                {
                    m_JobLogDataProvider.FileNameFilter = "";
                }
                else
                {
                    m_JobLogDataProvider.FileNameFilter = FileNameFilter;
                }
                // Awaited from UI-thread callers, so the continuation returns to the UI thread and
                // assigning rgvLog.ItemsSource below is allowed.
                await m_JobLogDataProvider.CreateNewVirtualListAsync();
                rgvLog.ItemsSource = m_JobLogDataProvider.VirtualCollection;

                // Returns true on success and false after an exception has been reported.
                return true;
            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
                return false;
            }
            finally
            {
                // Clears the busy text set by the caller once loading ends or fails.
                BusyTaskMessage = "";
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
            }
        }

        /// <summary>
        /// The synchronous twin of RefreshLogAsync, with identical filter setup. A filter added to
        /// one must be added to the other.
        /// </summary>
        public void RefreshLog()
        {
            int RoutineIdx = 0;
            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.RefreshLog", MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);
                if (m_JobLogDataProvider != null)
                {
                    m_JobLogDataProvider.Dispose();
                    m_JobLogDataProvider = null;
                }

                m_JobLogDataProvider = new SPIJobLogDataRetriever(Globals.g_ExecId);
                m_JobLogDataProvider.LevelOfDetailFilter = LevelOfDetailsFilter;
                m_JobLogDataProvider.EventsEndDateFilter = EventEndDateFitler;
                m_JobLogDataProvider.EventsStartDateFilter = EventStartDateFilter;
                m_JobLogDataProvider.FileEventsFilter = FileEventFilter;
                m_JobLogDataProvider.JobIdInSchedule = m_JobIdInScheduleFilter;
                m_JobLogDataProvider.LoggingMachineName = m_LoggingMachineName;

                if (FileNameFilter == "%")
                {
                    m_JobLogDataProvider.FileNameFilter = "";
                }
                else
                {
                    m_JobLogDataProvider.FileNameFilter = FileNameFilter;
                }
                // Blocks the calling thread until the virtual list is built.
                m_JobLogDataProvider.CreateNewVirtualList();

                rgvLog.ItemsSource = m_JobLogDataProvider.VirtualCollection;


            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
            }
            finally
            {
                BusyTaskMessage = "";
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
            }
        }

        /// <summary>
        /// Reads up to six recent database entries from the Options subkey into DbMRUList and binds
        /// the list to the "dbMRUView" resource.
        /// </summary>
        private void MRUDatabaseLoad()
        {
            RegistryKey oRegSubkey = null;
            int RoutineIdx = 0;
            int MRULocalIndex = 0;
            string RegValue = null;

            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.MRUDatabaseLoad", MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);
                // The Options subkey is opened writable and created when missing, as the JobLog
                // subkey is elsewhere.
                oRegSubkey = Registry.CurrentUser.OpenSubKey(MELRADEXBaseSource.cMELRADEX.ProductRegBaseKeyWithVer + @"\Options", true);
                if (oRegSubkey == null)
                {
                    oRegSubkey = Registry.CurrentUser.CreateSubKey(MELRADEXBaseSource.cMELRADEX.ProductRegBaseKeyWithVer + @"\Options");
                    if (oRegSubkey == null)
                    {
                        MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(1010, MELRADEXBaseSource.MELRADEX_Msg(2872) + MELRADEXBaseSource.cMELRADEX.ProductRegBaseKeyWithVer + @"\Options");
                        MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrRaise();
                    }
                }

                // MRULocalIndex counts accepted entries from 1 and becomes each entry's MRUOrder.
                // MRUIndex walks the value names DBMRU0, DBMRU1 and so on.
                MRULocalIndex = 1;
                int MRUIndex = 0;
                do
                {
                    // A missing value reads as "" through the default, which ends the loop.
                    RegValue = oRegSubkey.GetValue("DBMRU" + MRUIndex.ToString(), "") == null ? null : Convert.ToString(oRegSubkey.GetValue("DBMRU" + MRUIndex.ToString(), ""));
                    if ((RegValue ?? string.Empty).Length > 0)
                    {
                        MRUDbItem MRUItem = new MRUDbItem();
                        MRUItem.MRUOrder = MRULocalIndex;

                        // Bracketed values are database entries in the form "[server]db" or
                        // "[server|failover]db|reg1|reg2"; anything else is a file path. For
                        // example, "[SRV|SRV2]Data|a|b" gives server SRV, failover SRV2, database
                        // Data and registers a and b.
                        if (RegValue.StartsWith("["))
                        {
                            int Idx = RegValue.IndexOf("]");
                            // A value with no closing bracket is skipped. The continue jumps to
                            // the loop condition, which sees a non-empty value, so the scan goes
                            // on with the next name.
                            if (Idx == -1)
                            {
                                MRUIndex = MRUIndex + 1;
                                continue;
                            }
                            MRUItem.IsSQL = true;
                            MRUItem.SqlServerName = RegValue.Substring(1, Idx - 1);
                            MRUItem.SqlDbName = RegValue.Substring(Idx + 1);
                            if (MRUItem.SqlServerName.Contains("|"))
                            {
                                // Splitting into at most two parts keeps any further '|' inside
                                // the failover name.
                                string[] Parms = MRUItem.SqlServerName.Split(new char[] { '|' }, 2);
                                MRUItem.SqlServerName = Parms[0];
                                MRUItem.SqlFailServer = Parms[1];
                            }
                            if (MRUItem.SqlDbName.Contains('|'))
                            {
                                string[] Parms = MRUItem.SqlDbName.Split(new char[] { '|' });
                                MRUItem.SqlDbName = Parms[0];
                                // Registers are taken only when there are exactly three parts.
                                // "Data|a" keeps the database name Data and drops "a".
                                if (Parms.Length == 3)
                                {
                                    MRUItem.Register1 = Parms[1];
                                    MRUItem.Register2 = Parms[2];
                                }
                            }
                        }
                        else
                        {
                            MRUItem.JetPath = RegValue;
                        }
                        // An entry equal to one already in the list is skipped and uses up no
                        // order number.
                        if (!DbMRUList.Contains(MRUItem))
                        {
                            DbMRUList.Add(MRUItem);
                            MRULocalIndex++;
                        }
                    }

                    // The loop stops after six accepted entries, when MRULocalIndex reaches 7, or
                    // at the first missing or empty name. If DBMRU2 is missing, DBMRU3 is never
                    // read.
                    MRUIndex = MRUIndex + 1;
                } while (MRULocalIndex < 7 && !string.IsNullOrEmpty(RegValue));
                ((CollectionViewSource)this.Resources["dbMRUView"]).Source = DbMRUList;
            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
            }
            finally
            {
                if (oRegSubkey != null)
                {
                    oRegSubkey.Close();
                    oRegSubkey = null;
                }
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
            }
        }

        #region Database MRU

        /// <summary>
        /// Holds the recent database entries. MRUOrder 1 is the most recent, and entries with
        /// MRUOrder 0 are left out of reordering and of the registry write. The list's own order is
        /// not the recency order.
        /// </summary>
        private ObservableItemCollection<MRUDbItem> m_DbMRUList = new ObservableItemCollection<MRUDbItem>();
        protected ObservableItemCollection<MRUDbItem> DbMRUList
        {
            get { return m_DbMRUList; }
            set { m_DbMRUList = value; }
        }

        /// <summary>
        /// Moves the connection now in use to the front of the recent list and rewrites the
        /// registry values. It then reloads the schedule and job name filter lists from that
        /// database.
        /// </summary>
        private void MRUDatabaseUpdate()
        {
            RegistryKey oRegSubkey = null;
            int RoutineIdx = 0;
            MRUDbItem DbMruItem = null;
            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.MRUDatabaseUpdate", MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);
                // Builds an entry from the current connection settings so it can be matched
                // against the list.
                DbMruItem = new MRUDbItem();
                DbMruItem.IsSQL = true;
                DbMruItem.Register1 = Globals.cSyncDBAccess.Register1;
                DbMruItem.Register2 = Globals.cSyncDBAccess.Register2;
                DbMruItem.SqlDbName = Globals.cSyncDBAccess.SQLDatabaseName;
                DbMruItem.SqlServerName = Globals.cSyncDBAccess.SQLServerName;
                DbMruItem.SqlFailServer = Globals.cSyncDBAccess.SQLFailoverPartner;

                // IndexOf uses MRUDbItem's own equality to find an existing entry for this
                // connection.
                int MruIndex = DbMRUList.IndexOf(DbMruItem);
                MRUDbItem MruItem = null;

                if (MruIndex != -1)
                {
                    MruItem = DbMRUList[MruIndex];
                    // An existing entry not already first moves to order 1. Entries ahead of it
                    // shift back by one. With the match at order 3, orders 1 and 2 become 2 and 3.
                    if (MruItem.MRUOrder != 1)
                    {
                        for (int i = 0; i < DbMRUList.Count; i++)
                        {
                            if (DbMRUList[i].MRUOrder != 0 && DbMRUList[i].MRUOrder < MruItem.MRUOrder)
                            {
                                DbMRUList[i].MRUOrder++;
                            }
                        }
                        MruItem.MRUOrder = 1;
                    }
                }
                else
                {
                    // A new connection takes order 1, and every ordered entry shifts back by one.
                    // The entry at order 6 is removed instead, so at most six stay ordered.
                    DbMruItem.MRUOrder = 1;
                    MRUDbItem MRUItemToDelete = null;
                    foreach (MRUDbItem x in DbMRUList)
                    {
                        if (x.MRUOrder != 0)
                        {
                            if (x.MRUOrder == 6)
                            {
                                MRUItemToDelete = x;
                            }
                            else
                            {
                                x.MRUOrder++;
                            }
                        }
                    }
                    // Add appends at the end of the list; only MRUOrder carries the recency.
                    DbMRUList.Add(DbMruItem);
                    if (MRUItemToDelete != null)
                    {
                        DbMRUList.Remove(MRUItemToDelete);
                    }
                }
                ((CollectionViewSource)this.Resources["dbMRUView"]).View.Refresh();
                {
                    // Writes the list back to the Options subkey, creating the key when needed.
                    oRegSubkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(MELRADEXBaseSource.cMELRADEX.ProductRegBaseKeyWithVer + @"\Options", true);
                    if (oRegSubkey == null)
                    {
                        oRegSubkey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(MELRADEXBaseSource.cMELRADEX.ProductRegBaseKeyWithVer + @"\Options");
                        if (oRegSubkey == null)
                        {
                            MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(1010, MELRADEXBaseSource.MELRADEX_Msg(2872) + MELRADEXBaseSource.cMELRADEX.ProductRegBaseKeyWithVer + @"\Options");
                            MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrRaise();
                        }
                    }
                    int MaxMruIndex = 0;
                    foreach (MRUDbItem x in DbMRUList)
                    {
                        if (x.MRUOrder != 0 && !x.IsSeparator)
                        {
                            // Database entries are written as "[server|failover]db" or "[server]
                            // db", with "|reg1|reg2" appended when Register1 is not empty. Other
                            // entries are written as their file path.
                            string RegValue = x.JetPath;

                            if (x.IsSQL)
                            {
                                if ((x.SqlFailServer ?? string.Empty).Length > 0)
                                {
                                    RegValue = string.Format("[{0}|{1}]{2}", x.SqlServerName, x.SqlFailServer, x.SqlDbName);
                                }
                                else
                                {
                                    RegValue = "[" + x.SqlServerName + "] " + x.SqlDbName;
                                }
                                if ((x.Register1 ?? string.Empty).Length > 0)
                                {
                                    RegValue = RegValue + "|" + x.Register1 + "|" + x.Register2;
                                }
                            }
                            // The value name comes from the order, so order 1 is stored as DBMRU0.
                            oRegSubkey.SetValue("DBMRU" + Convert.ToString(x.MRUOrder - 1), RegValue);
                            if (x.MRUOrder > MaxMruIndex)
                                MaxMruIndex = x.MRUOrder;
                        }
                    }
                    // With fewer than six entries, the stale names above the last one are removed.
                    // A highest order of 3 deletes DBMRU3 through DBMRU6. Passing false keeps
                    // DeleteValue from throwing when a name is absent.
                    if (MaxMruIndex < 6)
                    {
                        MruIndex = MaxMruIndex + 1;
                        while (MruIndex <= 7)
                        {
                            oRegSubkey.DeleteValue("DBMRU" + Convert.ToString(MruIndex - 1), false);
                            MruIndex = MruIndex + 1;
                        }
                    }

                }
            }
            catch (Exception ex)
            {
                // A registry failure is reported here. The second try block below still rebuilds
                // the filter lists.
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
            }
            finally
            {
                if (oRegSubkey != null)
                {
                    oRegSubkey.Close();
                    oRegSubkey = null;
                }
            }

            // Reload the schedule and job name lists of the job filter from the current database
            try
            {
                // A separate read-committed context is used for the filter lists.
                using (SyncSQLDBSource.SureSyncEntitiesWrapper EntitiesContextWrapper = Globals.cSyncDBAccess.CreateSureSyncEntitiesWrapper(System.Data.IsolationLevel.ReadCommitted, 0, false))
                {
                    SyncSQLDBSource.SureSyncEntities EntitiesContext = EntitiesContextWrapper.SureSyncEntities;

                    // The schedule names are kept in a Globals dictionary keyed by ScheduleId, and
                    // the same values feed the schedule filter list.
                    Globals.g_ScheduleNameDictionary = EntitiesContext.Schedules
                        .OrderBy(s => s.ScheduleName)
                        .Select(s => new ScheduleNameListItem() { ScheduleId = s.ScheduleId, ScheduleName = s.ScheduleName })
                        .ToDictionary(x => x.ScheduleId);
                    List<ScheduleNameListItem> ScheduleList = new List<ScheduleNameListItem>(Globals.g_ScheduleNameDictionary.Values);
                    // The placeholder entry with ScheduleId 0 goes first, and selecting index 0
                    // resets the combo to it. SetJobFilter reads that 0 as no schedule filter.
                    ScheduleList.Insert(0, new ScheduleNameListItem() { ScheduleName = " <Do not filter by Schedule or Monitor>", ScheduleId = 0 });
                    ((CollectionViewSource)this.Resources["SchedulesView"]).Source = ScheduleList;
                    cmbJobNameFilter.SelectedIndex = 0;

                    // The relation names are kept in a Globals dictionary keyed by RelationId.
                    Globals.g_JobNameDictionary = EntitiesContext.RelationJobs
                        .OrderBy(j => j.RelationName)
                        .Select(j => new JobNameListItem() { RelationId = j.RelationId, RelationName = j.RelationName })
                        .ToDictionary(x => x.RelationId);

                    // Only jobs that are not part of any schedule are offered in the job name filter
                    List<JobNameListItem> JobList = (from j in EntitiesContext.RelationJobs
                                                     from sd in EntitiesContext.JobDefinitions.Where(x => x.RelationId == j.RelationId).DefaultIfEmpty()
                                                     where sd == null
                                                     orderby j.RelationName
                                                     select new JobNameListItem() { RelationId = j.RelationId, RelationName = j.RelationName }).ToList();
                    // A RelationId 0 placeholder leads the list, as it does for schedules.
                    JobList.Insert(0, new JobNameListItem() { RelationName = " <Do not filter by Job Name>", RelationId = 0 });
                    ((CollectionViewSource)this.Resources["RelationsView"]).Source = JobList;
                    cmbRelationNameFilter.SelectedIndex = 0;
                }
            }
            catch (Exception ex)
            {
                Globals.cSyncCommon.DebugNotify(ex, "");
            }
            finally
            {
                // This method calls MELRADEXExit once, in this second finally, which pairs with
                // the MELRADEXEnter at the top; the first finally only closes the key.
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
            }

        }

        #endregion

        #region main window Command Buttons panel event procedures

        /// <summary>
        /// Occurs when user changes the Sync database using the Menu drop down
        /// </summary>
        private void SwitchDatabase(string NewSQLDBName, string NewSQLServer, string NewSQLFailServer, string Register1, string Register2)
        {

            // Switches to another database. If validation fails, it reconnects to the previous
            // one, then reloads the job list and the recent database list whichever connection
            // ends up in use.
            int RoutineIdx = 0;
            string PreviousSqlDatabaseName = "";
            string PreviousSqlServerName = "";
            string PreviousSQLFailoverPartner = "";
            string PreviousRegister1 = "";
            string PreviousRegister2 = "";

            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.SwitchDatabase", MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);
                // If the switch fails and the old database is restored, the same instance is
                // selected again. On success this value is set to -1 further down.
                m_SelectedExecIdOnRefresh = Globals.g_ExecId;
                // The current connection is captured before validation so it can be restored.
                PreviousSqlDatabaseName = Globals.cSyncDBAccess.SQLDatabaseName;
                PreviousSqlServerName = Globals.cSyncDBAccess.SQLServerName;
                PreviousSQLFailoverPartner = Globals.cSyncDBAccess.SQLFailoverPartner;
                PreviousRegister1 = Globals.cSyncDBAccess.Register1;
                PreviousRegister2 = Globals.cSyncDBAccess.Register2;

                BusyTaskMessage = "Switching databases...";

                // The error state is cleared so that SPIErr_Number afterwards refers only to this
                // validation.
                MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrClear();
                SyncSQLDBSource.SyncSQLDB.ValidateDB_Options ValidationOption = SyncSQLDBSource.SyncSQLDB.ValidateDB_Options.SilentOnPreviousFailure;

                // An empty database name, as from menuSwitchDB_Click or an entry with MRUOrder 0,
                // uses SilentOnPreviousFailure. Any given name uses ConnectSyncingDB.
                if ((NewSQLDBName ?? string.Empty).Length > 0)
                    ValidationOption = SyncSQLDBSource.SyncSQLDB.ValidateDB_Options.ConnectSyncingDB;
                SyncSQLDBSource.DbMRUItem DbMruItem = new SyncSQLDBSource.DbMRUItem() { DatabaseName = NewSQLDBName, Register1 = Register1, Register2 = Register2, SQLInstanceName = NewSQLServer, SQLFailoverPartner = NewSQLFailServer };
                // ValidateDB returns null on success and an exception object on failure.
                LandaRia.MELRADEXException ValidateFailure = Globals.cSyncDBAccess.ValidateDB(ValidationOption, DbMruItem);

                if (ValidateFailure != null)
                {
                    // The failure text is copied into MELRADEXErr_Description so the alert below
                    // can show it.
                    MELRADEXBaseSource.cMELRADEX.MELRADEXErr_Description = LandaRia.MELRADEXException.MELRADEX_ExceptionMessage(ValidateFailure);
                    if (MELRADEXBaseSource.cMELRADEX.SPIErr_Number != 1001 && MELRADEXBaseSource.cMELRADEX.SPIErr_Number != -2147217842) //not license or db mismatch error
                    {
                        Globals.g_WPFThemes.DisplayAlert(MELRADEXBaseSource.MELRADEX_Msg(4692) + System.Environment.NewLine + MELRADEXBaseSource.MELRADEX_Msg(1871) + MELRADEXBaseSource.cMELRADEX.SPIErr_Number.ToString() + System.Environment.NewLine + MELRADEXBaseSource.cMELRADEX.MELRADEXErr_Description, this);
                    }

                    // Attempt previous database config
                    DbMruItem = new SyncSQLDBSource.DbMRUItem() { DatabaseName = PreviousSqlDatabaseName, Register1 = PreviousRegister1, Register2 = PreviousRegister2, SQLInstanceName = PreviousSqlServerName, SQLFailoverPartner = PreviousSQLFailoverPartner };
                    // Reconnects with the captured settings. If that also fails, an alert is shown
                    // and the window is closed.
                    ValidateFailure = Globals.cSyncDBAccess.ValidateDB(SyncSQLDBSource.SyncSQLDB.ValidateDB_Options.ConnectSyncingDB, DbMruItem);
                    if (ValidateFailure != null)
                    {
                        Globals.g_WPFThemes.DisplayAlert(MELRADEXBaseSource.MELRADEX_Msg(786) + LandaRia.MELRADEXException.MELRADEX_ExceptionMessage(ValidateFailure) + System.Environment.NewLine + System.Environment.NewLine + MELRADEXBaseSource.MELRADEX_Msg(3184), this);
                        Close();
                    }
                }
                else
                {
                    m_SelectedExecIdOnRefresh = -1;
                }
            }
            catch (Exception ex)
            {
                // An unexpected exception triggers the same reconnect to the previous database. A
                // failure of that reconnect, whether returned or thrown, shows an alert and closes
                // the window.
                Globals.cSyncCommon.DebugNotify("", true, "", "", ex);
                try
                {
                    SyncSQLDBSource.DbMRUItem PreviousDbMruItem = new SyncSQLDBSource.DbMRUItem() { DatabaseName = PreviousSqlDatabaseName, Register1 = PreviousRegister1, Register2 = PreviousRegister2, SQLInstanceName = PreviousSqlServerName, SQLFailoverPartner = PreviousSQLFailoverPartner };
                    LandaRia.MELRADEXException PreviousFailure = Globals.cSyncDBAccess.ValidateDB(SyncSQLDBSource.SyncSQLDB.ValidateDB_Options.ConnectSyncingDB, PreviousDbMruItem);
                    if (PreviousFailure != null)
                    {
                        Globals.g_WPFThemes.DisplayAlert(MELRADEXBaseSource.MELRADEX_Msg(786) + LandaRia.MELRADEXException.MELRADEX_ExceptionMessage(PreviousFailure) + System.Environment.NewLine + System.Environment.NewLine + MELRADEXBaseSource.MELRADEX_Msg(3184), this);
                        Close();
                    }
                }
                catch (Exception exPrevious)
                {
                    Globals.g_WPFThemes.DisplayAlert(MELRADEXBaseSource.MELRADEX_Msg(786) + MELRADEXBaseSource.MELRADEX_Msg(3184) + "\r\n" + LandaRia.MELRADEXException.MELRADEX_ExceptionMessage(exPrevious), this);
                    Close();
                }
            }

            try
            {
                // refresh job list and log entries
                Globals.cSyncCommon.GetDatabaseGUID(true);
                // The busy text is set again before the reload.
                BusyTaskMessage = "Switching databases...";
                // Resetting first makes WaitOne return only for a signal raised after this point,
                // not one left from an earlier refresh.
                m_RefreshJobListExited.Reset();
                RefreshJobList();
                m_RefreshJobListExited.WaitOne();
                // Runs after the reload, so the connection now in use, new or restored, moves to
                // the top of the recent list.
                MRUDatabaseUpdate();

            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
            }
            finally
            {
                // Clears the busy text whatever happened above.
                BusyTaskMessage = "";
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
            }
        }

        /// <summary>
        /// The Exit menu closes the window, and MainWindow_Closed then saves the layout.
        /// </summary>
        private void menuExit_Click(object sender, RoutedEventArgs e)
        {
            int RoutineIdx = 0;
            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.menuExit_Click", MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);
                Close();
            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
            }
        }

        /// <summary>
        /// Passes empty values, so SwitchDatabase validates with SilentOnPreviousFailure.
        /// </summary>
        private void menuSwitchDB_Click(object sender, RoutedEventArgs e)
        {
            int RoutineIdx = 0;
            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.menuSwitchDB_Click", MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);
                SwitchDatabase("", "", "", "", "");
            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
            }
        }

        /// <summary>
        /// Asks for an export folder and options, then starts ExportLogFiles on a long-running task
        /// and returns at once.
        /// </summary>
        private void menuExport_Click(object sender, RoutedEventArgs e)
        {
            int RoutineIdx = 0;
            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.menuExport_Click", MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);
                ExportSelectWindow ExportSelect = new ExportSelectWindow();
                ExportSelect.Owner = this;
                bool ExportAll = false;
                bool ExportSingle = false;
                bool DeleteLogs = false;
                // DisplayExportSelect returns the folder and sets the three flags by reference. An
                // empty folder means the dialog was cancelled.
                string ExportFolder = ExportSelect.DisplayExportSelect(ref ExportAll, ref ExportSingle, ref DeleteLogs);
                if ((ExportFolder ?? string.Empty).Length == 0)
                    return;

                // Unless everything is exported, continue where the previous export stopped
                DateTime ExportStartDate = MELRADEXBase.DBDateZero;
                if (!ExportAll)
                {
                    // LastLogExportDate defaults to DBDateZero, so the first export with no stored
                    // value starts from the beginning.
                    ExportStartDate = Globals.cSyncDBAccess.ControlValueGet("LastLogExportDate", MELRADEXBase.DBDateZero);
                }

                BusyTaskMessage = "Exporting log entries...";
                // LongRunning asks the scheduler for a dedicated thread. ExportLogFiles clears the
                // busy text itself when it ends.
                m_ExportTask = Task.Factory.StartNew(() => ExportLogFiles(ExportStartDate, ExportFolder, ExportSingle, DeleteLogs), TaskCreationOptions.LongRunning);
            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
            }
        }

        /// <summary>
        /// Writes the log of each job instance to tab separated text files, one file per instance and day
        /// </summary>
        private void ExportLogFiles(DateTime ExportStartDate, string ExportFolder, bool ExportSingle, bool DeleteLogs)
        {
            // A day holding more than 64000 rows of one instance is split across several files.
            // For example, 150000 rows give files of 64000, 64000 and 22000, and each file starts
            // after the last EventNum of the one before.
            const int MaxRowsPerFile = 64000;
            int RoutineIdx = 0;
            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.ExportLogFiles", MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);
                // Ensures the folder ends with a backslash so file names can be appended directly.
                ExportFolder = MELRADEXBaseSource.cMELRADEX.MELRADEX_BackslashAtEnd(ExportFolder, "\\");
                // Uses a read-uncommitted context for the export reads.
                using (SyncSQLDBSource.SureSyncEntitiesWrapper EntitiesContextWrapper = Globals.cSyncDBAccess.CreateSureSyncEntitiesWrapper(System.Data.IsolationLevel.ReadUncommitted, 0, false))
                {
                    SyncSQLDBSource.SureSyncEntities EntitiesContext = EntitiesContextWrapper.SureSyncEntities;

                    // Left joins give one row per log row with its schedule and relation names, or
                    // "" when the schedule or relation row is missing.
                    var JobsQuery = from l in EntitiesContext.JobLogs
                                    from s in EntitiesContext.Schedules.Where(x => x.ScheduleId == l.ScheduleId).DefaultIfEmpty()
                                    from r in EntitiesContext.RelationJobs.Where(x => x.RelationId == l.RelationId).DefaultIfEmpty()
                                    select new
                                    {
                                        l.ExecId,
                                        l.ScheduleId,
                                        l.RelationId,
                                        l.EventTime,
                                        ScheduleName = s == null ? "" : s.ScheduleName,
                                        RelationName = r == null ? "" : r.RelationName
                                    };
                    // A single export takes every row of the current instance, with the start date
                    // reset, and leaves the export marker alone.
                    if (ExportSingle)
                    {
                        ExportStartDate = MELRADEXBase.DBDateZero;
                        JobsQuery = JobsQuery.Where(r => r.ExecId == Globals.g_ExecId);
                    }
                    else
                    {
                        // Otherwise only rows from the stored or reset start date onward are
                        // taken.
                        JobsQuery = JobsQuery.Where(r => r.EventTime >= ExportStartDate);
                    }
                    // Sorting by ExecId keeps each instance's rows together. The loop below
                    // handles only the first item of each ExecId.
                    var JobsList = JobsQuery.Distinct().OrderBy(r => r.ExecId).ThenBy(r => r.EventTime).ToList();

                    DateTime LastEventTime = MELRADEXBase.DBDateZero;
                    // Holds the ExecId handled last; later items with the same ExecId are skipped.
                    int PreviousExecId = -2;
                    int FilesExported = 0;
                    int RecordsExported = 0;

                    foreach (var JobsListItem in JobsList)
                    {
                        if (JobsListItem.ExecId == PreviousExecId)
                            continue;
                        PreviousExecId = JobsListItem.ExecId;

                        // The name used in the file name and progress text is the schedule name,
                        // else the relation name, else "System" for ScheduleId 0, else "(Deleted
                        // job)".
                        string JobName = JobsListItem.ScheduleName;
                        if (string.IsNullOrEmpty(JobName))
                        {
                            JobName = JobsListItem.RelationName;
                            if (string.IsNullOrEmpty(JobName))
                            {
                                JobName = JobsListItem.ScheduleId == 0 ? "System" : "(Deleted job)";
                            }
                        }
                        // This runs on the worker thread; the setter marshals the text to the UI.
                        BusyProgressMessage = string.Format("Exporting {0}, Instance={1}", JobName, JobsListItem.ExecId);

                        // Finds the earliest event of this instance at or after the start date. A
                        // result at or below DBDateZero skips the instance.
                        DateTime JobStartTimeUTC = EntitiesContext.JobLogs
                            .Where(l => l.ExecId == JobsListItem.ExecId && l.EventTime >= ExportStartDate)
                            .OrderBy(l => l.EventTime)
                            .Select(l => l.EventTime)
                            .FirstOrDefault();
                        if (JobStartTimeUTC <= MELRADEXBase.DBDateZero)
                            continue;

                        int FileSuffix = 0;
                        int StartEventNum = -1;
                        // Each pass writes one file covering at most MaxRowsPerFile rows of one
                        // local calendar day of this instance.
                        while (true)
                        {
                            DateTime JobStartTimeLocal = JobStartTimeUTC.ToLocalTime();
                            // The window ends at the next local midnight. A start of 14:30 local
                            // plus 24 hours gives 14:30 the next day, and .Date gives the midnight
                            // that ends the starting day; that midnight is then converted to UTC.
                            DateTime JobEndTimeUTC = JobStartTimeLocal.AddHours(24).Date.ToUniversalTime();

                            // AsNoTracking loads rows without change tracking. Rows are taken in
                            // EventNum order, after StartEventNum and inside the day window.
                            List<SyncSQLDBSource.JobLog> LogRows = EntitiesContext.JobLogs.AsNoTracking()
                                .Where(l => l.ExecId == JobsListItem.ExecId && l.EventNum > StartEventNum && l.EventTime >= JobStartTimeUTC && l.EventTime < JobEndTimeUTC)
                                .OrderBy(l => l.EventNum)
                                .Take(MaxRowsPerFile)
                                .ToList();
                            // An empty window ends this instance when the window reaches past now,
                            // or when no rows of the instance lie beyond the window.
                            if (LogRows.Count == 0)
                            {
                                if (JobEndTimeUTC > DateTime.UtcNow)
                                    break;
                                bool HasLaterRows = EntitiesContext.JobLogs
                                    .Where(l => l.ExecId == JobsListItem.ExecId && l.EventTime >= JobEndTimeUTC)
                                    .Select(l => true)
                                    .FirstOrDefault();
                                if (!HasLaterRows)
                                    break;
                            }

                            // Builds a name such as "05-042 yyMMdd Name" for ScheduleId 5 and
                            // ExecId 42. The job name is cut to 50 characters and made valid for a
                            // file name.
                            string BaseFileName = string.Format("{0:00}-{1:000} {2:yyMMdd} {3}", JobsListItem.ScheduleId, JobsListItem.ExecId, JobStartTimeLocal, MELRADEXBaseSource.cMELRADEX.ForceValidFileName(MELRADEXBase.Left(JobName, 50)));
                            string ExportFileName = ExportFolder + BaseFileName + ".txt";
                            // An existing file is never overwritten. The suffix counts up as "
                            // 001", " 002" and so on until the name is free.
                            while (File.Exists(ExportFileName))
                            {
                                FileSuffix++;
                                ExportFileName = ExportFolder + BaseFileName + string.Format(" {0:000}.txt", FileSuffix);
                            }

                            StringBuilder LineBuilder = new StringBuilder(2048);
                            // Each file is written with StreamWriter's default UTF-8 encoding and
                            // closed before the next pass.
                            using (StreamWriter ExportWriter = new StreamWriter(ExportFileName))
                            {
                                FilesExported++;
                                LineBuilder.Clear();
                                // A header of fifteen tab-separated columns. It is counted in
                                // RecordsExported, so the total includes one header per file.
                                LineBuilder.Append(string.Join("\t", new string[] { "ScheduleId", "ExecId", "EventNum", "LocalEventTime", "UTCEventTime", "RelationId", "EventSeverity", "EventCategory", "EventDesc", "AgentName", "FileName", "BytesCopied", "Duration", "Flags", "Source" }));
                                ExportWriter.WriteLine(LineBuilder.ToString());
                                RecordsExported++;

                                foreach (SyncSQLDBSource.JobLog LogRow in LogRows)
                                {
                                    // StartEventNum moves to the last written row, so a full chunk
                                    // continues after it in the next pass. LastEventTime keeps the
                                    // newest event time seen.
                                    StartEventNum = LogRow.EventNum;
                                    if (LogRow.EventTime > LastEventTime)
                                        LastEventTime = LogRow.EventTime;

                                    LineBuilder.Clear();
                                    LineBuilder.Append(LogRow.ScheduleId).Append('\t');
                                    LineBuilder.Append(LogRow.ExecId).Append('\t');
                                    LineBuilder.Append(LogRow.EventNum).Append('\t');
                                    // The local time is written, then the stored UTC time, both in
                                    // the current culture's default DateTime format.
                                    LineBuilder.Append(LogRow.EventTime.ToLocalTime()).Append('\t');
                                    LineBuilder.Append(LogRow.EventTime).Append('\t');
                                    LineBuilder.Append(LogRow.RelationId).Append('\t');
                                    LineBuilder.Append(LogRow.EventSeverity).Append('\t');
                                    LineBuilder.Append(LogRow.EventCategory).Append('\t');
                                    // Descriptions are quoted, with CRLF turned into "; ", tabs
                                    // into spaces and quotes doubled. Copy "a.txt" followed by a
                                    // line break and Done becomes "Copy ""a.txt""; Done" in
                                    // quotes.
                                    LineBuilder.Append('"').Append(LogRow.EventDesc.Replace("\r\n", "; ").Replace('\t', ' ').Replace("\"", "\"\"")).Append('"').Append('\t');
                                    LineBuilder.Append(LogRow.AgentName).Append('\t');
                                    LineBuilder.Append(LogRow.FileName).Append('\t');
                                    LineBuilder.Append(LogRow.BytesCopied).Append('\t');
                                    LineBuilder.Append(LogRow.Duration).Append('\t');
                                    LineBuilder.Append(LogRow.Flags).Append('\t');
                                    // The source column is filled only for non-empty sources at
                                    // Error severity or above; otherwise the line ends after the
                                    // Flags tab.
                                    if ((LogRow.EventSource ?? string.Empty).Length > 0 && LogRow.EventSeverity >= (int)MELRADEXBase.EventSeverity.Error)
                                    {
                                        LineBuilder.Append('"').Append(LogRow.EventSource.Replace("\r\n", "; ").Replace("\"", "\"\"")).Append('"');
                                    }
                                    ExportWriter.WriteLine(LineBuilder.ToString());
                                    RecordsExported++;
                                }

                                if (DeleteLogs)
                                {
                                    // Job start lines are kept so that the job list stays complete
                                    foreach (SyncSQLDBSource.JobLog LogRow in LogRows)
                                    {
                                        // Info rows of the Program category, and rows of category
                                        // 62, stay. Every other row written to this file is
                                        // removed.
                                        if (LogRow.EventSeverity != (int)MELRADEXBase.EventSeverity.Info || (LogRow.EventCategory != (int)MELRADEXBase.EventCategory.Program && LogRow.EventCategory != 62))
                                        {
                                            // Rows loaded with AsNoTracking are not tracked, so
                                            // each must be attached before Remove can mark it for
                                            // deletion.
                                            EntitiesContext.JobLogs.Attach(LogRow);
                                            EntitiesContext.JobLogs.Remove(LogRow);
                                        }
                                    }
                                    // Deletes are saved once per file, after that file has been
                                    // written.
                                    Globals.cSyncDBAccess.SaveChanges(EntitiesContext);
                                }
                            }

                            // A full chunk keeps the same day so the rest of its rows go to
                            // another file. A shorter chunk moves the window to the next day.
                            if (LogRows.Count < MaxRowsPerFile)
                            {
                                JobStartTimeUTC = JobEndTimeUTC;
                            }
                        }
                    }

                    // Only a range export moves LastLogExportDate, to the newest event time
                    // written.
                    if (!ExportSingle)
                    {
                        Globals.cSyncDBAccess.ControlValueSet("LastLogExportDate", LastEventTime);
                    }
                    // Reports how many files and lines were written.
                    Globals.g_WPFThemes.DisplayAlert("Export complete. \r\n" + string.Format("{0:n0} files exported, {1:n0} records exported. ", FilesExported, RecordsExported), this);
                }
                // After deleting rows, the job list is reloaded to match the database.
                if (DeleteLogs)
                {
                    RefreshJobList();
                }
            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
            }
            finally
            {
                // Clears the busy text set by menuExport_Click once the export ends or fails.
                BusyTaskMessage = "";
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
            }
        }

        #endregion

        #region Database Event Procedures

        /// <summary>
        /// Shows the help topic of whichever panel is current.
        /// </summary>
        private void HelpRequested(object sender, Telerik.Windows.RadRoutedEventArgs e)
        {
            int RoutineIdx = 0;
            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.HelpRequested", MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);
                Globals.cSyncCommon.DisplayHelpTopic(m_HelpTopicId);
            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
            }
        }

        /// <summary>
        /// The Help command shows the same current topic.
        /// </summary>
        private void CmdHelp_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            int RoutineIdx = 0;
            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.CmdHelp_Executed", MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);
                Globals.cSyncCommon.DisplayHelpTopic(m_HelpTopicId);
            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
            }
        }
        #endregion

        #region Global toolbar button event procedures

        /// <summary>
        /// This handler calls DisplayHelpTopic directly, with no trace or error handling.
        /// </summary>
        private void Help_Click(object sender, RoutedEventArgs e)
        {
            Globals.cSyncCommon.DisplayHelpTopic(m_HelpTopicId);
        }

        /// <summary>
        /// Chooses the product type text from the product category and shows the About window. The
        /// version string includes the assembly's file build number. MELRADEXExit runs after the
        /// try and catch rather than in a finally, and it is still reached because the catch
        /// swallows errors.
        /// </summary>
        private void About_Click(object sender, RoutedEventArgs e)
        {
            int RoutineIdx = 0;
            string ProductType = null;
            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.About_Click", MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);
                if (MELRADEXBaseSource.cMELRADEX.ProductCategory == MELRADEXBase.ProductCategories.S0006SVR)
                {
                    ProductType = MELRADEXBaseSource.MELRADEX_Msg(3994);
                }
                else if (MELRADEXBaseSource.cMELRADEX.ProductCategory == MELRADEXBase.ProductCategories.S0009Client)
                {
                    ProductType = "SureSync Endpoint";
                }
                else
                {
                    ProductType = MELRADEXBaseSource.MELRADEX_Msg(3415);
                }
                About oAboutWindow = new About(MELRADEXBaseSource.cMELRADEX);
                oAboutWindow.Owner = this;
                oAboutWindow.DisplayAbout(MELRADEXBaseSource.cMELRADEX.ProductName, ProductType, "1997-" + DateTime.Now.Year.ToString(), MELRADEXBaseSource.MELRADEX_ProductVersion() + " (" + System.Diagnostics.FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileBuildPart + ")");
            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
            }
            MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
        }

        /// <summary>
        /// Hovering an application menu item closes the menu's open internal popups.
        /// </summary>
        private void RibbonApplicationMenuItem_Hover(object sender, Telerik.Windows.RadRoutedEventArgs e)
        {
            RibbonBar.ApplicationMenu.HideInternalPopups();
        }

        #endregion

        #region web site ribbon item


        /// <summary>
        /// Process.Start hands the address to the shell's default handler. Failures are reported,
        /// not thrown.
        /// </summary>
        private void Website_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                System.Diagnostics.Process.Start("http://www.sync-product.example");

            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
            }
        }
        #endregion

        /// <summary>
        /// Marks the SelectionChanged event of the filter controls as handled.
        /// </summary>
        private void CancelSelection(object sender, global::System.Windows.Controls.SelectionChangedEventArgs e)
        {
            e.Handled = true;
        }

        #region File Details filter event procedures

        /// <summary>
        /// Resets every detail filter control: both dates cleared, text emptied, the level back to
        /// its value on entry, all four event boxes checked, and both combos on their first entry.
        /// SetLogDetailsFilter then reads the controls back and reloads.
        /// </summary>
        private async void ClearDetailFilters_Click(object sender, RoutedEventArgs e)
        {
            int RoutineIdx = 0;
            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.ClearDetailFilters_Click", MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);

                // Null picker values become the open DBDateZero and DBDateSafeMax bounds in
                // SetLogDetailsFilter.
                rdtLogStartDate.SelectedValue = null;
                rdtLogEndDate.SelectedValue = null;
                txtFileFilter.Text = string.Empty;
                LevelOfDetailsFilter = m_LevelOfDetailsOnEntry;
                lbLevelOfDetails.SelectedValue = LevelOfDetailsFilter;
                chkAdds.IsChecked = true;
                chkAlters.IsChecked = true;
                chkDeletes.IsChecked = true;
                chkReplaces.IsChecked = true;
                rcbJobFilter.SelectedIndex = 0;
                rcbEndpointFilter.SelectedIndex = 0;

                await SetLogDetailsFilter();

            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
            }
        }

        #endregion

        #region JobFilters event procedures

        /// <summary>
        /// Puts both job filter combos on their id 0 placeholders and clears both dates, then
        /// applies the result through SetJobFilter.
        /// </summary>
        private void ClearJobFilters_Click(object sender, RoutedEventArgs e)
        {
            int RoutineIdx = 0;
            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow." + MethodBase.GetCurrentMethod().Name, MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);

                cmbJobNameFilter.SelectedIndex = 0;
                cmbRelationNameFilter.SelectedIndex = 0;
                rdtJobEndTime.SelectedValue = null;
                rdtJobStartTime.SelectedValue = null;
                SetJobFilter(sender, e);
            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
            }
        }

        /// <summary>
        /// Reads the job filter controls into the four filter properties, which raise the title
        /// change, then reloads the job list.
        /// </summary>
        private void SetJobFilter(object sender, RoutedEventArgs e)
        {
            int RoutineIdx = 0;
            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.SetJobFilter", MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);
                BusyTaskMessage = "Updating log filters...";

                //Take Schedule/Relation Filter 
                ScheduleNameListItem SchedItem = (ScheduleNameListItem)(cmbJobNameFilter.SelectedItem);
                JobNameListItem RelationItem = (JobNameListItem)(cmbRelationNameFilter.SelectedItem);

                // The placeholder entries carry id 0, which means no schedule or relation filter.
                JobScheduleFilter = SchedItem.ScheduleId;
                JobRelationFilter = RelationItem.RelationId;

                //Take Start Date filter
                JobStartDateFilter = MELRADEXBase.DBDateZero;

                if (rdtJobStartTime.SelectedValue.HasValue)
                {
                    // The picker's local value is converted to UTC; without a value the start
                    // stays at DBDateZero.
                    JobStartDateFilter = rdtJobStartTime.SelectedValue.Value.ToUniversalTime();
                }

                //Take End Date filter
                JobEndDateFilter = MELRADEXBase.DBDateSafeMax;
                if (rdtJobEndTime.SelectedValue.HasValue)
                {
                    // Without a value, the end stays at DBDateSafeMax, giving an open upper bound.
                    JobEndDateFilter = rdtJobEndTime.SelectedValue.Value.ToUniversalTime();
                }

                //Refresh Job List
                RefreshJobList();


            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
            }
        }


        #endregion

        /// <summary>
        /// Reads every detail filter control into the fields and saves the detail level to the
        /// registry. It reloads the grid only when an instance is selected. Returns true on success
        /// and false after reporting an error.
        /// </summary>
        private async Task<bool> SetLogDetailsFilter()
        {
            int RoutineIdx = 0;
            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.SetLogDetailsFilter", MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);

                //First get the joblog instance number of job selected in a schedule
                m_JobIdInScheduleFilter = 0;

                // With no selection, the in-schedule job filter stays 0.
                if (rcbJobFilter.SelectedItem != null)
                {
                    m_JobIdInScheduleFilter = ((JobInSchedule)rcbJobFilter.SelectedItem).JobId;
                }

                // No selection or index 0 leaves the machine filter empty. Any later entry's
                // displayed text becomes the filter.
                if (rcbEndpointFilter.SelectedIndex > 0)
                {
                    m_LoggingMachineName = rcbEndpointFilter.Text;
                }
                else
                {
                    m_LoggingMachineName = "";
                }

                //Now get the rest of the filters

                FileNameFilter = txtFileFilter.Text;
                // The chosen level is written to DetailLevel below, so the next start opens with
                // it.
                LevelOfDetailsFilter = ((LevelOfDetailsFilterItem)(lbLevelOfDetails.SelectedItem)).Value;

                EventStartDateFilter = MELRADEXBase.DBDateZero;
                if (rdtLogStartDate.SelectedValue.HasValue)
                {
                    // Picker values are converted to UTC; unset pickers keep the open bounds.
                    EventStartDateFilter = Convert.ToDateTime(rdtLogStartDate.SelectedValue).ToUniversalTime();
                }

                EventEndDateFitler = MELRADEXBase.DBDateSafeMax;
                if (rdtLogEndDate.SelectedValue.HasValue)
                {
                    EventEndDateFitler = Convert.ToDateTime(rdtLogEndDate.SelectedValue).ToUniversalTime();
                }

                // Builds the list with the same rules as SyncLog_Loaded.
                FileEventFilter.Clear();
                if (LevelOfDetailsFilter <= MELRADEXBase.EventSeverity.Warning)
                {
                    if (chkAdds.IsChecked == true)
                    {
                        FileEventFilter.Add((short)MELRADEXBase.FileEventType.RightOnlyAdd);
                        FileEventFilter.Add((short)MELRADEXBase.FileEventType.LeftOnlyAdd);
                    }
                    if (chkAlters.IsChecked == true)
                    {
                        FileEventFilter.Add((short)MELRADEXBase.FileEventType.RightOnlyAlter);
                        FileEventFilter.Add((short)MELRADEXBase.FileEventType.LeftOnlyAlter);
                    }
                    if (chkDeletes.IsChecked == true)
                    {
                        FileEventFilter.Add((short)MELRADEXBase.FileEventType.RightOnlyDelete);
                        FileEventFilter.Add((short)MELRADEXBase.FileEventType.LeftOnlyDelete);
                    }
                    if (chkReplaces.IsChecked == true)
                    {
                        FileEventFilter.Add((short)MELRADEXBase.FileEventType.RightOnlyReplace);
                    }
                }
                // The level is stored in the JobLog subkey, which is created when missing.
                RegistryKey oRegSubkey = Registry.CurrentUser.OpenSubKey(MELRADEXBaseSource.cMELRADEX.ProductRegBaseKeyWithVer + @"\JobLog", true);
                if (oRegSubkey == null)
                {
                    oRegSubkey = Registry.CurrentUser.CreateSubKey(MELRADEXBaseSource.cMELRADEX.ProductRegBaseKeyWithVer + @"\JobLog");
                    if (oRegSubkey == null)
                    {
                        MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(1010, MELRADEXBaseSource.MELRADEX_Msg(2872) + MELRADEXBaseSource.cMELRADEX.ProductRegBaseKeyWithVer + @"\JobLog");
                        MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrRaise();
                    }
                }
                oRegSubkey.SetValue("DetailLevel", Convert.ToInt32(LevelOfDetailsFilter));
                oRegSubkey.Close();

                // With no instance selected, the filters are only stored and apply to the next
                // selection.
                if (rcbJobs.SelectedItem != null)
                {
                    BusyTaskMessage = "Loading log entries...";
                    await RefreshLogAsync();
                }
                return true;
            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
                return false;
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
            }

        }

        /// <summary>
        /// Stores the grid's sort column and new direction on the current retriever; this handler
        /// reloads nothing. The busy text is set and cleared within the same call.
        /// </summary>
        private void rgvLog_sorting(object sender, Telerik.Windows.Controls.GridViewSortingEventArgs e)
        {
            int RoutineIdx = 0;
            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.rgvLog_sorting", MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);
                BusyTaskMessage = "Sorting log entries...";

                m_JobLogDataProvider.SortColumn = e.Column.UniqueName;
                m_JobLogDataProvider.SortDirection = e.NewSortingState;
            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
            }
            finally
            {
                BusyTaskMessage = "";
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
            }
        }


        /// <summary>
        /// Reads the delete options from the controls on the UI thread, then runs the database work
        /// and the job list reload on a background task.
        /// </summary>
        private void DeleteLogEntries_Click(object sender, RoutedEventArgs e)
        {
            int RoutineIdx = 0;
            // Diagnostic is used when no cutoff is selected. SyncLog_Loaded preselects the item
            // holding that value.
            MELRADEXBase.EventSeverity LogFilter = MELRADEXBase.EventSeverity.Diagnostic;
            string Msg = "";
            bool DeleteJob = false;
            bool DeleteAll = false;
            bool KeepUnscheduled = false;
            DateTime DeleteOlderThan = MELRADEXBase.DBDateZero;
            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.DeleteLogEntries_Click", MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);

                BusyTaskMessage = "Deleting log entries...";
                if (rcbLevelToDelete.SelectedIndex > -1)
                {
                    LogFilter = ((LevelOfDetailsFilterItem)rcbLevelToDelete.SelectedItem).Value;
                }

                // The checked radio button picks exactly one mode. KeepUnscheduled can only be set
                // together with DeleteAll.
                if (rbDeleteJob.IsChecked == true)
                {
                    DeleteJob = true;
                }
                else if (rbDeleteAll.IsChecked == true)
                {
                    DeleteAll = true;
                    if (chkDontDeleteUncsheduled.IsChecked == true)
                        KeepUnscheduled = true;
                }
                else if (rbDeleteByAge.IsChecked == true)
                {
                    // rnupDays sits inside rbDeleteByAge's content, so it is found through the
                    // visual tree. A value of 30 gives a cutoff of the current UTC time minus 30
                    // days.
                    RadNumericUpDown nudDays = FindVisualChildByName<RadNumericUpDown>(rbDeleteByAge, "rnupDays");
                    if (nudDays != null)
                    {
                        DeleteOlderThan = DateTime.UtcNow.AddDays(-Convert.ToDouble(nudDays.Value));
                    }
                    else
                    {
                        // When the control is not found, the cutoff stays DBDateZero. No delete
                        // branch in DeleteLogsFromDb then matches, and only this message is shown.
                        Msg = MELRADEXBaseSource.MELRADEX_Msg(5381) + MELRADEXBaseSource.MELRADEX_Msg(4721);
                    }
                }
                else
                {
                    Msg = MELRADEXBaseSource.MELRADEX_Msg(5382);
                }

                // The locals are captured by the lambda. Errors inside the task are handled by
                // DeleteLogsFromDb itself; this try only covers starting the task.
                Task.Factory.StartNew(() =>
                {
                    // A copy is passed by reference so DeleteLogsFromDb can replace it with its
                    // result. If no branch runs, the message prepared above is shown unchanged.
                    string Msg2Display = Msg;
                    DeleteLogsFromDb(ref Msg2Display, LogFilter, DeleteJob, DeleteAll, KeepUnscheduled, DeleteOlderThan);
                    Globals.g_WPFThemes.DisplayAlert(Msg2Display, this);

                    RefreshJobList();

                });

            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
            }

        }
        #region telerik ui visual tree navigation helper methods


        /// <summary>
        /// Find a named visual child control of given type
        /// </summary>
        /// <typeparam name="T">Type of the control to return</typeparam>
        /// <param name="parent">Element whose visual tree is searched</param>
        /// <param name="name">Name of the control, compared case-insensitively</param>
        /// <returns>The control found, or null</returns>
        public static T FindVisualChildByName<T>(DependencyObject parent, string name) where T : DependencyObject
        {
            // Searches the visual tree depth first and returns the first element whose Name
            // matches without regard to case. It returns null when nothing matches. The match is
            // cast to T.
            T ReturnValue = default(T);
            int RoutineIdx = 0;
            ReturnValue = null;
            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow." + MethodBase.GetCurrentMethod().Name, MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);
                // Upper holds the child count, read once before the loop.
                for (int i = 0, Upper = VisualTreeHelper.GetChildrenCount(parent); i < Upper; i++)
                {
                    var child = VisualTreeHelper.GetChild(parent, i);
                    if (child.GetValue(FrameworkElement.NameProperty).ToString().ToLower() == name.ToLower())
                    {
                        ReturnValue = (T)child;
                        break;
                    }
                    else
                    {
                        var result = FindVisualChildByName<T>(child, name);
                        if (result != null)
                        {
                            ReturnValue = (T)result;
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                // The error is attached to the log, then rethrown to the caller.
                throw;
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
            }
            return ReturnValue;
        }

        /// <summary>
        /// Checks the modes in order: current instance, all rows, then older than a date; the first
        /// one set wins. With none set, nothing is deleted and MsgToDisplay keeps its incoming
        /// text.
        /// </summary>
        private void DeleteLogsFromDb(ref string MsgToDisplay, MELRADEXBase.EventSeverity LogFilter, bool DeleteCurrentJob, bool DeleteAll, bool KeepUnscheduled, DateTime DeleteOlderThan)
        {
            int RoutineIdx = 0;
            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.DeleteLogsFromDb", MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);

                using (SyncSQLDBSource.SureSyncEntitiesWrapper EntitiesContextWrapper = Globals.cSyncDBAccess.CreateSureSyncEntitiesWrapper(System.Data.IsolationLevel.ReadCommitted, 0, false))
                {
                    SyncSQLDBSource.SureSyncEntities EntitiesContext = EntitiesContextWrapper.SureSyncEntities;
                    if (DeleteCurrentJob)
                    {
                        // CommandTimeout is in seconds, so each batch statement may run up to 300
                        // seconds.
                        EntitiesContext.Database.CommandTimeout = 300;
                        // Each statement deletes up to 1000 rows of the current instance at or
                        // below the severity cutoff, and the loop repeats while a full batch was
                        // deleted. For 2500 rows that means 1000, 1000, then 500, which stops it.
                        while (Globals.cSyncDBAccess.ExecuteSqlCommand(EntitiesContext, "Delete d from (Select top 1000 * from JobLogs Where ExecId=@P0 and EventSeverity<=@P1) as d ", Globals.g_ExecId, Convert.ToInt32(LogFilter)) >= 1000)
                        { }
                        MsgToDisplay = MELRADEXBaseSource.MELRADEX_Msg(246);
                    }
                    else if (DeleteAll)
                    {
                        if (KeepUnscheduled)
                        {
                            // A fixed far-future cutoff lets every row pass the time test, so only
                            // severity limits what is deleted.
                            DelJobLog(new DateTime(2099, 1, 1), LogFilter, EntitiesContext);
                            // The batch deletes skip Info rows of the category named in their SQL.
                            // Those start lines are removed by a separate call only when the
                            // cutoff is Info or higher.
                            if (LogFilter >= MELRADEXBase.EventSeverity.Info)
                                DelJobLogStartLines(new DateTime(2099, 1, 1), EntitiesContext);
                        }
                        else
                        {
                            DelJobLogAndUnsched(new DateTime(2099, 1, 1), (int)LogFilter, EntitiesContext);
                            if (LogFilter >= MELRADEXBase.EventSeverity.Info)
                                DelJobLogStartLines(new DateTime(2099, 1, 1), EntitiesContext);
                        }
                        MsgToDisplay = MELRADEXBaseSource.MELRADEX_Msg(247);
                    }
                    else if (DeleteOlderThan != MELRADEXBase.DBDateZero)
                    {
                        if (KeepUnscheduled)
                        {
                            DelJobLog(DeleteOlderThan, LogFilter, EntitiesContext);
                            if (LogFilter >= MELRADEXBase.EventSeverity.Info)
                                DelJobLogStartLines(DeleteOlderThan, EntitiesContext);
                        }
                        else
                        {
                            DelJobLogAndUnsched(DeleteOlderThan, (int)LogFilter, EntitiesContext);
                            if (LogFilter >= MELRADEXBase.EventSeverity.Info)
                                DelJobLogStartLines(DeleteOlderThan, EntitiesContext);
                        }
                        // The message shows the cutoff in the short date format.
                        MsgToDisplay = string.Format("Deleted log records older than {0:d}", DeleteOlderThan);
                    }
                }
            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
            }
        }
        // session/server logs are not deleted if the associated schedule is running
        void DelJobLogStartLines(DateTime EventTime, SyncSQLDBSource.SureSyncEntities EntitiesContext)
        {
            int RoutineIdx = 0;
            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow." + MethodBase.GetCurrentMethod().Name, MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);
                // A single statement with no batching. The left join lets rows whose schedule no
                // longer exists qualify, because their Status is null.
                Globals.cSyncDBAccess.ExecuteSqlCommand(EntitiesContext, "DELETE j FROM JobLogs as j LEFT JOIN Schedules ON j.ScheduleId = Schedules.ScheduleId WHERE j.EventTime < @P0 AND j.EventSeverity = @P1 AND j.EventCategory = @P2 AND (Schedules.Status Is Null OR NOT (Schedules.Status In('B','M') AND j.ExecId = Schedules.ExecId))", EventTime, Convert.ToInt32(MELRADEXBase.EventSeverity.Info), Convert.ToInt32(MELRADEXBase.EventCategory.Program));
            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);

            }
        }

        /// <summary>
        /// Deletes rows before the cutoff at or below the severity, in batches of 1000, keeping
        /// Info rows of the category in the SQL text. Unlike DelJobLog, it includes rows whose
        /// ExecId is 0.
        /// </summary>
        void DelJobLogAndUnsched(DateTime EventDate, int EventSeverity, SyncSQLDBSource.SureSyncEntities EntitiesContext)
        {
            int RoutineIdx = 0;
            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow." + MethodBase.GetCurrentMethod().Name, MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);

                EntitiesContext.Database.CommandTimeout = 300;
                while (Globals.cSyncDBAccess.ExecuteSqlCommand(EntitiesContext, "Delete d from (Select top 1000 * from JobLogs Where EventTime < @P0 and EventSeverity <= @P1 and not (EventSeverity = @P2 and EventCategory = 1)) as d ", EventDate, EventSeverity, Convert.ToInt32(MELRADEXBase.EventSeverity.Info), Convert.ToInt32(MELRADEXBase.EventCategory.Program)) >= 1000)
                {

                }
            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
            }
        }

        /// <summary>
        /// Works like DelJobLogAndUnsched but only on rows with a non-zero ExecId. This is the path
        /// taken when the unscheduled rows are to be kept.
        /// </summary>
        void DelJobLog(DateTime EventDate, MELRADEXBase.EventSeverity EventSeverity, SyncSQLDBSource.SureSyncEntities EntitiesContext)
        {
            int RoutineIdx = 0;
            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow." + MethodBase.GetCurrentMethod().Name, MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);
                EntitiesContext.Database.CommandTimeout = 300;
                while (Globals.cSyncDBAccess.ExecuteSqlCommand(EntitiesContext, "Delete d from (Select top 1000 * from JobLogs Where EventTime < @P0 and ExecId <> 0 and EventSeverity <= @P1 and not (EventSeverity = @P2 and EventCategory = 1)) as d ", EventDate, Convert.ToInt32(EventSeverity), Convert.ToInt32(MELRADEXBase.EventSeverity.Info), Convert.ToInt32(MELRADEXBase.EventCategory.Program)) >= 1000)
                {

                }
            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
            }
        }

        /// <summary>
        /// Builds a multi-line text from one log row, adding schedule and relation names from
        /// separate short-lived lookups, and puts it on the clipboard. A null row does nothing.
        /// </summary>
        private void CopyDetailsToClipboard(SyncSQLDBSource.JobLog JobLogRow)
        {
            int RoutineIdx = 0;
            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow." + System.Reflection.MethodBase.GetCurrentMethod().Name, MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);
                if (JobLogRow != null)
                {
                    StringBuilder LogDetail = new StringBuilder(4096);
                    // The first line is the local event time in the full date and time pattern
                    // "F".
                    LogDetail.AppendFormat("{0:F} ", JobLogRow.EventTime.ToLocalTime());
                    LogDetail.Append("\r\n");
                    // Known severities add their name on a line; an unknown value adds only a
                    // blank line.
                    switch ((MELRADEXBase.EventSeverity)JobLogRow.EventSeverity)
                    {
                        case MELRADEXBase.EventSeverity.Connection: LogDetail.AppendLine("Connection"); break;
                        case MELRADEXBase.EventSeverity.Warning: LogDetail.AppendLine("Warning"); break;
                        case MELRADEXBase.EventSeverity.Info: LogDetail.AppendLine("Information"); break;
                        case MELRADEXBase.EventSeverity.Success: LogDetail.AppendLine("Success"); break;
                        case MELRADEXBase.EventSeverity.Error: LogDetail.AppendLine("Error"); break;
                        case MELRADEXBase.EventSeverity.Terminate: LogDetail.AppendLine("Terminate"); break;
                        case MELRADEXBase.EventSeverity.Diagnostic: LogDetail.AppendLine("Diagnostic"); break;
                        default: LogDetail.Append("\r\n"); break;
                    }
                    // The byte count line appears only when bytes were copied.
                    if (JobLogRow.BytesCopied > 0)
                    {
                        LogDetail.AppendFormat(MELRADEXBaseSource.MELRADEX_Msg(6191), MELRADEXBaseSource.cMELRADEX.MELRADEX_ByteCountToString(JobLogRow.BytesCopied));
                        LogDetail.Append("\r\n");
                    }
                    LogDetail.Append(MELRADEXBaseSource.MELRADEX_Msg(5394));
                    LogDetail.Append(JobLogRow.EventDesc);
                    LogDetail.Append("\r\n");
                    if ((JobLogRow.FileName ?? string.Empty).Length > 0)
                    {
                        // The path is shown as "[agent]file" and only when a file name exists.
                        LogDetail.AppendFormat("Path: [{0}]{1}", JobLogRow.AgentName, JobLogRow.FileName);
                        LogDetail.Append("\r\n");
                    }
                    if (JobLogRow.ScheduleId > 0)
                    {
                        using (SyncSQLDBSource.SureSyncEntitiesWrapper EntitiesContextWrapper = Globals.cSyncDBAccess.CreateSureSyncEntitiesWrapper(System.Data.IsolationLevel.ReadCommitted, 0, false))
                        {
                            // A ScheduleType of 1 uses one numbered message format and any other
                            // type the second.
                            var ScheduleInfo = EntitiesContextWrapper.SureSyncEntities.Schedules.Where(s => s.ScheduleId == JobLogRow.ScheduleId).Select(s => new { s.ScheduleType, s.ScheduleName }).FirstOrDefault();

                            if (ScheduleInfo != null)
                            {
                                if (ScheduleInfo.ScheduleType == 1)
                                {
                                    LogDetail.AppendFormat(MELRADEXBaseSource.MELRADEX_Msg(5395), ScheduleInfo.ScheduleName);

                                }
                                else
                                {
                                    LogDetail.AppendFormat(MELRADEXBaseSource.MELRADEX_Msg(5396), ScheduleInfo.ScheduleName);
                                }
                                LogDetail.Append("\r\n");

                            }
                        }
                    }

                    if (JobLogRow.RelationId > 0)
                    {
                        using (SyncSQLDBSource.SureSyncEntitiesWrapper EntitiesContextWrapper = Globals.cSyncDBAccess.CreateSureSyncEntitiesWrapper(System.Data.IsolationLevel.ReadCommitted, 0, false))
                        {
                            var relationjobname = EntitiesContextWrapper.SureSyncEntities.RelationJobs.Where(s => s.RelationId == JobLogRow.RelationId).Select(s => s.RelationName).FirstOrDefault();

                            if (!string.IsNullOrEmpty(relationjobname))
                            {
                                LogDetail.AppendFormat(MELRADEXBaseSource.MELRADEX_Msg(5397), relationjobname);
                                LogDetail.Append("\r\n");
                            }
                        }
                    }

                    if ((JobLogRow.EventSource ?? string.Empty).Length > 0)
                    {
                        LogDetail.AppendFormat(MELRADEXBaseSource.MELRADEX_Msg(5398), JobLogRow.EventSource);
                        LogDetail.Append("\r\n");
                    }
                    // The clipboard is cleared before the text is set. This method is reached from
                    // a button click, so it runs on the UI thread, which the clipboard requires.
                    Clipboard.Clear();
                    Clipboard.SetText(LogDetail.ToString());
                }
            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);

            }
        }
        #endregion

        /// <summary>
        /// Closing the job filter drop-down returns help to the default topic, and opening it
        /// switches help to the filter topic.
        /// </summary>
        private void rddbFilterJobs_DropDownClosed(object sender, RoutedEventArgs e)
        {
            m_HelpTopicId = "61";
        }

        private void rddbFilterJobs_DropDownOpened(object sender, RoutedEventArgs e)
        {
            m_HelpTopicId = "70";

        }

        /// <summary>
        /// The detail filter drop-down uses the same two topics as the job filter drop-down.
        /// </summary>
        private void rddbFilterDetails_DropDownClosed(object sender, RoutedEventArgs e)
        {
            m_HelpTopicId = "61";

        }

        private void rddbFilterDetails_DropDownOpened(object sender, RoutedEventArgs e)
        {
            m_HelpTopicId = "70";
        }

        private void rddDeleteLogs_DropDownClosed(object sender, RoutedEventArgs e)
        {
            m_HelpTopicId = "61";

        }

        /// <summary>
        /// Opening the delete drop-down switches help to its own topic; closing it restores the
        /// default.
        /// </summary>
        private void rddDeleteLogs_DropDownOpened(object sender, RoutedEventArgs e)
        {
            m_HelpTopicId = "69";
        }

        /// <summary>
        /// The button's DataContext is expected to be the row's JobLog. The as-cast yields null for
        /// anything else, and CopyDetailsToClipboard then does nothing.
        /// </summary>
        private void btnCopyDetails_Click(object sender, RoutedEventArgs e)
        {
            int RoutineIdx = 0;
            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.btnCopyDetails_Click", MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);
                SyncSQLDBSource.JobLog JobLogRow = ((FrameworkElement)sender).DataContext as SyncSQLDBSource.JobLog;
                CopyDetailsToClipboard(JobLogRow);
            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
            }
        }


        /// <summary>
        /// Remembers the selected instance so it is selected again after the job list reloads.
        /// </summary>
        private void RefreshCommand_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            int RoutineIdx = 0;
            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindowRefreshCommand_Executed.", MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);
                BusyTaskMessage = "Refreshing display...";

                if (rcbJobs.SelectedItem != null)
                {
                    JobListItem tmpJob = (JobListItem)rcbJobs.SelectedItem;
                    m_SelectedExecIdOnRefresh = tmpJob.ExecId;
                }
                RefreshJobList();
            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
            }
        }

        #region database mru event procedures

        /// <summary>
        /// Closes the backstage, then switches database from one of two sources: a command
        /// parameter starting with "mrulist|", or a ribbon button whose DataContext is a
        /// recent-list entry.
        /// </summary>
        private void SwitchDatabase_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            int RoutineIdx = 0;
            MRUDbItem DbMruItem = null;
            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.SwitchDatabase_Executed", MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);
                RibbonBar.IsBackstageOpen = false;
                string Parms = e.Parameter == null ? null : Convert.ToString(e.Parameter);

                string SqlServer = "", FailServer = "", SQLDBName = "";
                // The parameter is compared with each entry's MRUCommandParm. The first match
                // switches the database and refreshes the recent list view.
                if (Parms.StartsWith("mrulist|"))
                {
                    foreach (MRUDbItem x in DbMRUList)
                    {
                        if (x.MRUCommandParm == Parms)
                        {
                            SqlServer = "";
                            FailServer = "";
                            SQLDBName = "";
                            SqlServer = x.SqlServerName;
                            SQLDBName = x.SqlDbName;
                            FailServer = x.SqlFailServer;
                            SwitchDatabase(SQLDBName, SqlServer, FailServer, x.Register1, x.Register2);
                            ((CollectionViewSource)this.Resources["dbMRUView"]).View.Refresh();
                            break;
                        }
                    }
                }
                else if (e.OriginalSource is RadRibbonButton)
                {
                    RadRibbonButton btn = (RadRibbonButton)(e.OriginalSource);
                    if (btn.DataContext != null)
                    {
                        if (btn.DataContext is MRUDbItem)
                        {
                            DbMruItem = (MRUDbItem)(btn.DataContext);
                            SQLDBName = "";
                            SqlServer = "";
                            FailServer = "";
                            // An entry with MRUOrder 0 passes empty names, so SwitchDatabase
                            // validates with SilentOnPreviousFailure.
                            if (DbMruItem.MRUOrder != 0)
                            {
                                SqlServer = DbMruItem.SqlServerName;
                                SQLDBName = DbMruItem.SqlDbName;
                                FailServer = DbMruItem.SqlFailServer;
                            }
                            SwitchDatabase(SQLDBName, SqlServer, FailServer, DbMruItem.Register1, DbMruItem.Register2);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // The error is attached first, then DebugNotify is called with no arguments.
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                Globals.cSyncCommon.DebugNotify();
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
            }
        }
        #endregion

        /// <summary>
        /// The ribbon's help request shows the current topic, as the other help handlers do.
        /// </summary>
        private void RibbonBar_HelpRequested(object sender, Telerik.Windows.RadRoutedEventArgs e)
        {
            int RoutineIdx = 0;
            try
            {
                RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow." + MethodBase.GetCurrentMethod().Name, MELRADEXBase.EnterExitTraceLevels.S0148DisplayEnterExitMessages);
                Globals.cSyncCommon.DisplayHelpTopic(m_HelpTopicId);
            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex, this, "");
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
            }
        }

        /// <summary>
        /// The flag makes repeat calls harmless, so each handler is attached once.
        /// </summary>
        private void SubscribeToEvents()
        {
            if (EventsSubscribed)
                return;
            else
                EventsSubscribed = true;
            Activated += SyncLog_Activated;
            Closed += MainWindow_Closed;
            Loaded += SyncLog_Loaded;
            rgvLog.RowActivated += rgvLog_RowActivated;
            menuExit.Click += menuExit_Click;
            menuSwitchDB.Click += menuSwitchDB_Click;
            menuExport.Click += menuExport_Click;
            rddbFilterJobs.DropDownClosed += rddbFilterJobs_DropDownClosed;
            rddbFilterJobs.DropDownOpened += rddbFilterJobs_DropDownOpened;
            rddbFilterDetails.DropDownClosed += rddbFilterDetails_DropDownClosed;
            rddbFilterDetails.DropDownOpened += rddbFilterDetails_DropDownOpened;
            rddDeleteLogs.DropDownClosed += rddDeleteLogs_DropDownClosed;
            rddDeleteLogs.DropDownOpened += rddDeleteLogs_DropDownOpened;
            RibbonBar.HelpRequested += RibbonBar_HelpRequested;
        }

        /// <summary>
        /// Applies the detail filters. SetLogDetailsFilter catches its own errors, so nothing
        /// escapes this async void handler.
        /// </summary>
        private async void btnSetLogDetails_Click(object sender, RoutedEventArgs e)
        {
            await SetLogDetailsFilter();
        }
    }
}
