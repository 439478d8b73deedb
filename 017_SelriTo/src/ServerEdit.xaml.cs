/*
 * Drives a WPF window that edits the machines in ClientConfigGlobals.g_Servers and, for the
 * selected machine, its connection entries, and that tests a connection on a background worker.
 * Selecting a machine loads its connections. Selecting a connection makes it the tracked
 * m_LastAgentConfig. Save, Add, a change of connection selection and, when changes are pending,
 * Test first pass that tracked entry through SaveNewListenerChange, which validates it and writes
 * the XML database if the store reports changes. SetButtonStates ties Save and Cancel to the
 * store's DBHasChanges flag and locks machine selection while changes are pending. The test worker
 * fills m_TestConnectionMessage on its own thread, and the completion handler shows it on the UI
 * thread.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Threading;
using Telerik.Windows.Controls;
using SPIStdBaseWLib;
using LandaRia;
using ElvaVo;
using GalbeTec;
using System.Collections.ObjectModel;
using ValriRiaLib;
using SPIComServiceSetLib;
using ZendaTec;
using static ElvaVo.MFTEnums;

namespace SelriTo
{
    using static MELRADEXBaseSource;

    /// <summary>
    /// Interaction logic for ServerEdit.xaml
    /// </summary>
    /// 
    internal partial class ServerEdit : Window
    {
        private const string ModuleName = "ServerEdit";
        #region Local variables
        /// <summary>
        /// The connection currently shown in the editor. The connection-selection handler saves it
        /// before the selection moves, so code that changes the selection without saving sets this
        /// to null first.
        /// </summary>
        ConnectionConfig m_LastAgentConfig = null;
        private BackgroundWorker _m_TestConnectionThread;
        private string m_TestConnectionMessage;
        /// <summary>
        /// Connection id of the selected machine, captured when a test starts.
        /// </summary>
        private Guid m_TestAgentConfigId;
        private string m_ClientConfigFile;
        /// <summary>
        /// Guards SubscribeToEvents so a second call does not attach every handler twice.
        /// </summary>
        private bool EventsSubscribed;
        /// <summary>
        /// Set when the window tried to close while a test was running. The completion handler
        /// reads it and closes the window instead of showing the test result.
        /// </summary>
        private bool m_CloseAfterTest;
        #endregion
        #region Private Properties
        /// <summary>
        /// Swapping the worker through this setter removes the handlers from the old worker and
        /// adds them to the new one. An earlier worker that is still running therefore no longer
        /// reaches this window's DoWork or completion handlers. Assigning null only detaches. The
        /// setter is synchronized because the property is also read from the worker thread.
        /// </summary>
        private BackgroundWorker m_TestConnectionThread
        {
            get => _m_TestConnectionThread;
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                if (_m_TestConnectionThread != null)
                {
                    _m_TestConnectionThread.DoWork -= m_TestConnectionThread_DoWork;
                    _m_TestConnectionThread.RunWorkerCompleted -= m_TestConnectionThread_RunWorkerCompleted;
                }
                _m_TestConnectionThread = value;
                if (value != null)
                {
                    _m_TestConnectionThread.DoWork += m_TestConnectionThread_DoWork;
                    _m_TestConnectionThread.RunWorkerCompleted += m_TestConnectionThread_RunWorkerCompleted;
                }
            }
        }
        #endregion
        #region properties
        public string LabelSelectComputer => MELRADEX_Msg("6917|Select Machine");
        public string LabelMachineEmptyList => MELRADEX_Msg("6918|Click 'Add new machine' below to add a machine to communicate with.");
        public string LabelAddNewMachine => MELRADEX_Msg("6919|Add New Machine");
        public string LabelDeleteNewMachine => MELRADEX_Msg("6920|Delete this machine");
        /// <summary>
        /// Picks one of four strings. The product id is tested first and the category second. For
        /// example, one of the two listed product ids together with the Endpoint category returns
        /// the first literal, and any other product in a non-Endpoint category returns the
        /// Scheduler text.
        /// </summary>
        public string LabelSchedulerRuns
        {
            get
            {
                if (ClientConfigGlobals.ServiceSet.clsValriRia.ProductId == MELRADEXBase.ProductIds.SureLockMFT ||
                    ClientConfigGlobals.ServiceSet.clsValriRia.ProductId == MELRADEXBase.ProductIds.SureIDMFT)
                {
                    if (ClientConfigGlobals.ServiceSet.clsValriRia.ProductCategory == MELRADEXBase.ProductCategories.Endpoint)
                        return "This SureSync MFT Hub runs jobs that synchronize with this machine. ";
                    else
                        return MELRADEX_Msg("6921|This MFT Hub runs jobs that use this computer.  ");
                }
                if (ClientConfigGlobals.ServiceSet.clsValriRia.ProductCategory == MELRADEXBase.ProductCategories.Endpoint)
                    return MELRADEXBaseSource.MELRADEX_Msg("6277|This SureSync Server runs jobs that synchronize with this machine. ");
                else
                    return MELRADEX_Msg("6922|This Scheduler runs jobs that use this computer.  ");

            }
        }
        public string LabelOnlyQueries => MELRADEX_Msg("6923|Only queries and configuration.  Jobs will not run.");
        public string LabelDisplayStandAlone => MELRADEX_Msg("6924|Include standalone jobs.");
        public string LabelDisplayStandAloneTooltip => MELRADEX_Msg("6925|Standalone jobs are independent of any scheduler.");
        public string LabelDefineConnection 
            => MELRADEX_Msg("6926|Define Client Connection") + MELRADEX_Msg("6927|(click on values into the edit controls)");
        public string LabelSelectAddRemove => MELRADEX_Msg("6928|Select a connection to edit, other connections are above and below");
        public string LabelConnectionEmpty => MELRADEX_Msg("6929|A connection is empty, click ADD to setup a connection.");
        public string LabelAddConnection => MELRADEX_Msg("6930|Add another Connection");
        public string LabelRemoveConnection => MELRADEX_Msg("6931|Remove This Connection");
        public string LabelConnectionConfigured => MELRADEX_Msg("6932|A connection is already configured, click ADD to setup another connection.");
        public string LabelAccessName => MELRADEX_Msg("6902|Access Name");
        public string LabelDNSName => MELRADEX_Msg("6903|DNS Computer Name (May contain a path as IIS/ScheduleService)");
        public string LabelDNSNameTooltip => MELRADEX_Msg("6904|Matches DNS of a server. Hidden in 'Required' connection mode.");
        public string LabelPort => "_Port";
        public string LabelPortDescription => ClientConfigGlobals.ServiceSet.clsValriRia.PortDescription;
        public string LabelTimeout => "_Timeout";
        /// <summary>
        /// Built from three separately looked-up message fragments joined end to end, so any
        /// spacing between them comes from the fragments themselves.
        /// </summary>
        public string LabelTimeoutDescription => MELRADEX_Msg("6933|Timeout in seconds.") + MELRADEX_Msg("6934|( 0 = no timeout.") + MELRADEX_Msg("6935|  Upper limit 3600 seconds, 60 minutes)");
        public string LabelEncryption => "_Encryption";
        public string LabelEncryptDesc1 => MELRADEX_Msg("6936|If encryption is required access") + MELRADEX_Msg("6937|must match listener encryption.") ;
        public string LabelEncryptDesc2 => MELRADEX_Msg("6938|ERROR - Obsolete, change to Required!");
        public string LabelTestConnection => MELRADEX_Msg("6939|_Test Connection");
        public string LabelCancel => MELRADEX_Msg("3|Cancel");
        public string LabelSave => MELRADEX_Msg("6271|Save");
        /// <summary>
        /// Binds the machine list straight to the shared global collection, so removing an item
        /// here also removes it from every other view bound to that collection.
        /// </summary>
        public ObservableCollection<SchedulerServiceItem> Servers => ClientConfigGlobals.g_Servers;
        /// <summary>
        /// The getter and the setter fetch the local-machine service config with identical
        /// arguments, so both act on the same entry. Only the AllowDiscovery bit of its ConfigFlags
        /// is read or changed.
        /// </summary>
        public bool? AutoDiscover
        {
            get
            {
                if (((ClientConfigGlobals.ServiceSet.clsValriRia.FindOrCreateServiceConfig(SPIStdBaseWLib.MachineName.LocalMachine.ComputerName, "",
                        AgentConfig_Flags.InitializedTestEntry,
                        BindingTypes.NetTcpBinding, EncryptionTypes.Required, 0, Server_ServiceConfigsFlags.RequireHTTPS) as ServiceConfig).ConfigFlags
                    & Server_ServiceConfigsFlags.AllowDiscovery) != 0)
                    return true;
                else
                    return false;
            }
            set
            {
                ServiceConfig StationConfig = (ClientConfigGlobals.ServiceSet.clsValriRia.FindOrCreateServiceConfig(SPIStdBaseWLib.MachineName.LocalMachine.ComputerName, "",
                        AgentConfig_Flags.InitializedTestEntry,
                        BindingTypes.NetTcpBinding, EncryptionTypes.Required, 0, Server_ServiceConfigsFlags.RequireHTTPS) as ServiceConfig);
                // A null value from a three-state control fails this test and clears the bit, the
                // same as false.
                if (value == true)
                    StationConfig.ConfigFlags |= Server_ServiceConfigsFlags.AllowDiscovery;
                else
                    StationConfig.ConfigFlags &= ~Server_ServiceConfigsFlags.AllowDiscovery;
                // Refreshes Save, Cancel and the machine lock after the flag edit.
                SetButtonStates();
            }
        }
        #endregion
        public ServerEdit()
        {
            InitializeComponent();
            SubscribeToEvents();
        }
        /// <summary>
        /// Called from the constructor. Two handler sharings are deliberate: the timeout box reuses
        /// the port handler and the standalone-jobs box reuses the scheduler handler, because both
        /// only refresh button states.
        /// </summary>
        private void SubscribeToEvents()
        {
            if (EventsSubscribed)
                return;
            EventsSubscribed = true;
            Closing += MainWindow_Closing;
            Loaded += ServerEdit_Loaded;
            btnSaveConfig.Click += btnSaveConfig_Click;
            numListenPort.ValueChanged += numListenPort_ValueChanged;
            numTimeoutSeconds.ValueChanged += numListenPort_ValueChanged;
            btnCancelConfig.Click += btnCancelOptions_Click;
            comboListeners.SelectionChanged += lstListeners_SelectionChanged;
            btnConfigAdd.Click += btnConfigAdd_Click;
            btnConfigRemove.Click += btnConfigRemove_Click;
            comboEncryption.SelectionChanged += comboEncryption_SelectionChanged;
            comboMachineName.SelectionChanged += comboMachineName_SelectionChanged;
            btnNewServer.Click += btnNewServer_Click;
            btnTestConnection.Click += btnTestConnection_Click;
            btnDeleteServer.Click += btnDeleteServer_Click;
            chkScheduler.Click += chkScheduler_Click;
            chkIncludeStandAloneJobs.Click += chkScheduler_Click;
            txtAccessName.TextChanged += txtAccessName_TextChanged;
            SizeChanged += ServerEdit_SizeChanged;
        }
        #region Event Handlers
        /// <summary>
        /// With unsaved changes, the user can cancel the close. Otherwise edits are discarded
        /// before the worker check, so a close deferred by a running test does not prompt again on
        /// the second pass.
        /// </summary>
        private void MainWindow_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // The trace index starts at 0 so the finally block can call MELRADEXExit even if
            // MELRADEXEnter throws. Every traced method in this window uses the same pattern.
            int Melradex_Ndx = 0;
            try
            {
                Melradex_Ndx = cMELRADEX.MELRADEXEnter("ServerEdit.MainWindow_Closing", MELRADEXBase.EnterExitTraceLevels.All);
                if (HasUnsavedChanges && !ClientConfigGlobals.g_WPFThemes.DisplayConfirm(MELRADEX_Msg("807|The current Job file has been changed.") + MELRADEX_Msg("4863|Are you sure you want to discard the changes?"), this))
                {
                    // Cancel the closing event
                    e.Cancel = true;
                }
                else
                {
                    DiscardChanges();
                    // Gracefully cancel test thread if it's running, don't allow the window to close
                    // until the thread cancels gracefully.
                    if (m_TestConnectionThread != null)
                    {
                        // CancelAsync only sets CancellationPending; the worker checks it once,
                        // after the status call, so the close is put off until RunWorkerCompleted
                        // runs on this thread and closes the window again.
                        if (m_TestConnectionThread.IsBusy)
                        {
                            // BackgroundWorker allows CancelAsync only because
                            // btnTestConnection_Click set WorkerSupportsCancellation to true.
                            m_TestConnectionThread.CancelAsync();  // The Test Connection thread probably will be sleeping waiting for results.
                            m_CloseAfterTest = true;
                            e.Cancel = true;
                            return;
                        }
                        // The worker is idle here. Assigning null through the property detaches
                        // its handlers before the window goes away.
                        m_TestConnectionThread = null;
                    }
                }
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
            }
            finally
            {
                cMELRADEX.MELRADEXExit(Melradex_Ndx);
            }
        }
        /// <summary>
        /// Inferred from the Save button rather than kept as a separate flag. The Save button is
        /// enabled by SetButtonStates from DBHasChanges, or forced on by typing in the access name.
        /// </summary>
        private bool HasUnsavedChanges => btnSaveConfig.IsEnabled;
        /// <summary>
        /// LoadSchedulersOntoForm runs before DataContext is set, so the first machine is already
        /// selected when the bindings to the Label properties and Servers first resolve.
        /// </summary>
        private void ServerEdit_Loaded(object sender, RoutedEventArgs e)
        {
            int Melradex_Ndx = 0;
            try
            {
                Melradex_Ndx = cMELRADEX.MELRADEXEnter("ServerEdit.ServerEdit_Loaded", MELRADEXBase.EnterExitTraceLevels.All);
                LoadSchedulersOntoForm();
                DataContext = this;
                ClientConfigGlobals.g_WPFThemes.SetWindowToTheme(this);
                ClientConfigGlobals.g_WPFThemes.SetPanelToTheme(panelPage);
                ClientConfigGlobals.g_WPFThemes.SetNonRadControlToTheme(lblAccessName);
                ClientConfigGlobals.g_WPFThemes.SetNonRadControlToTheme(lblListenPort);
                ClientConfigGlobals.g_WPFThemes.SetNonRadControlToTheme(lblEncryption);
                SetButtonStates();
                Title = MELRADEX_Msg("6940|Server Edit");
                // The standalone-jobs checkbox is shown only for the MFT category, or for the
                // ManageComputer program when it is not running as MFT.
                if (ClientConfigGlobals.ServiceSet.clsValriRia.ProductCategory == MELRADEXBase.ProductCategories.MFT ||
                    (cMELRADEX.MELRADEXProgramId == MELRADEXBase.MELRADEXProgramIds.ManageComputer && !cMELRADEX.IsMFT))
                    chkIncludeStandAloneJobs.Visibility = Visibility.Visible;
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
            }
            finally
            {
                cMELRADEX.MELRADEXExit(Melradex_Ndx);
            }
        }
        /// <summary>
        /// The Endpoint and SSPendantAgent categories open a web help page through the shell. Every
        /// other category opens compiled help by topic id: "2" by default, or "1048" for the two
        /// product ids tested. The current directory is set to the help file's folder before
        /// ShowHelp is called.
        /// </summary>
        private void ShowHelp()
        {
            int Melradex_Ndx = 0;
            try
            {
                Melradex_Ndx = cMELRADEX.MELRADEXEnter("ServerEdit.ShowHelp", MELRADEXBase.EnterExitTraceLevels.All);
                if (ClientConfigGlobals.ServiceSet.clsValriRia.ProductCategory == MELRADEXBase.ProductCategories.Endpoint)
                {
                    System.Diagnostics.Process.Start(new ProcessStartInfo("http://www.help-vendor.example/suresync/HelpFile_v7/#endpoint/endpoint_client/communications.htm%3FTocPath%3DEndpoint|Endpoint%2520Client|_____1"));
                }
                else if (ClientConfigGlobals.ServiceSet.clsValriRia.ProductCategory == MELRADEXBase.ProductCategories.SSPendantAgent)
                {
                    System.Diagnostics.Process.Start(new ProcessStartInfo("http://www.help-vendor.example/suresync/HelpFile_v7/#suresync/suresync_add-ons/synclockstatus/synclockstatus_client/connections.htm%3FTocPath%3DSureSync|SureSync%2520Add-ons|SyncLockStatus|SyncLockStatus%2520Client|_____3"));
                }
                else
                {
                    string HelpParam = "2";
                    if (ClientConfigGlobals.ServiceSet.clsValriRia.ProductId == MELRADEXBase.ProductIds.SureLockMFT ||
                        ClientConfigGlobals.ServiceSet.clsValriRia.ProductId == MELRADEXBase.ProductIds.SureIDMFT)
                    {
                        HelpParam = "1048";  // There is an MFT topic for us.
                    }
                    Environment.CurrentDirectory = cMELRADEX.MELRADEX_GetDirFromPath(ClientConfigGlobals.g_ClientConfig.HelpNameSpace, false);
                    System.Windows.Forms.Help.ShowHelp(new System.Windows.Forms.Form(), ClientConfigGlobals.g_ClientConfig.HelpNameSpace, System.Windows.Forms.HelpNavigator.TopicId, HelpParam);
                }
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
            }
            finally
            {
                cMELRADEX.MELRADEXExit(Melradex_Ndx);
            }
        }
        private void CmdHelp_Executed(object sender, System.Windows.Input.ExecutedRoutedEventArgs e)
        {
            ShowHelp();
        }
        /// <summary>
        /// Setting -1 first guarantees that a selection change fires when index 0 is chosen.
        /// Selector raises no event if the index does not change, so the connection list would
        /// otherwise not load when index 0 was already selected.
        /// </summary>
        private void LoadSchedulersOntoForm()
        {
            comboMachineName.SelectedIndex = -1;
            if (this.Servers.Count > 0)
            {
                comboMachineName.SelectedIndex = 0;
            }
        }
        /// <summary>
        /// Without a selected machine, only an alert is shown. Otherwise the tracked connection is
        /// validated and stored, and the database is written again whether or not
        /// SaveNewListenerChange wrote it. Validation messages from SaveNewListenerChange come back
        /// here as a MELRADEXException and are shown to the user.
        /// </summary>
        private void btnSaveConfig_Click(object sender, RoutedEventArgs e)
        {
            int Melradex_Ndx = 0;
            try
            {
                Melradex_Ndx = cMELRADEX.MELRADEXEnter("ServerEdit.btnSaveConfig_Click", MELRADEXBase.EnterExitTraceLevels.All);
                SchedulerServiceItem ss = comboMachineName.SelectedItem as SchedulerServiceItem;
                if (ss == null)
                {
                    ClientConfigGlobals.g_WPFThemes.DisplayAlert(
                        MELRADEXBaseSource.MELRADEX_Msg("4612|Please select the name of the machine that you want to communicate with. "
                            + "  You may save the settings for more than one machine, so select the machine that you wish "
                            + "to configure.  Or add a new machine target."), this);
                }
                else
                {
                    SaveNewListenerChange();
                    ClientConfigGlobals.ServiceSet.clsValriRia.WriteXMLDatabase();
                    SetButtonStates();
                    // A machine without a live ComService has nothing to refresh.
                    if (ss.ComService != null)
                    {
                        // Update the assigned service set with the reloaded connection info.
                        ss.ComService.ComputerConfig = ClientConfigGlobals.ServiceSet.clsValriRia.ReloadComputerConfig(ss.ComService.ComServerName);
                    }
                }
            }
            catch (MELRADEXException Ex)
            {
                ClientConfigGlobals.g_WPFThemes.DisplayAlert(MELRADEXException.MELRADEX_ExceptionMessage(Ex), this);
            }
            catch (Exception Ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(Ex);
            }
            finally
            {
                cMELRADEX.MELRADEXExit(Melradex_Ndx);
            }
        }
        private void numListenPort_ValueChanged(object sender, RadRangeBaseValueChangedEventArgs e)
        {
            SetButtonStates();
        }
        private void btnCancelOptions_Click(object sender, RoutedEventArgs e)
        {
            int Melradex_Ndx = 0;
            try
            {
                Melradex_Ndx = cMELRADEX.MELRADEXEnter("ServerEdit.btnCancelOptions_Click", MELRADEXBase.EnterExitTraceLevels.All);
                DiscardChanges();
                this.Close();
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
            }
            finally
            {
                cMELRADEX.MELRADEXExit(Melradex_Ndx);
            }
        }
        /// <summary>
        /// m_LastAgentConfig is cleared before the two combos are deselected. Their selection
        /// handlers then find nothing to save, and the edits just discarded in the store are not
        /// written back. Errors are rethrown so Cancel and Closing see them.
        /// </summary>
        private void DiscardChanges()
        {
            int Melradex_Ndx = 0;
            try
            {
                Melradex_Ndx = cMELRADEX.MELRADEXEnter("ServerEdit.DiscardChanges", MELRADEXBase.EnterExitTraceLevels.All);
                m_LastAgentConfig = null;
                ClientConfigGlobals.ServiceSet.clsValriRia.DiscardChanges();
                comboListeners.SelectedIndex = -1;
                comboMachineName.SelectedIndex = -1;
                SetButtonStates();
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                throw;
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(Melradex_Ndx);
            }
        }
        /// <summary>
        /// While Save is enabled the machine combo is disabled, so the user must save or cancel
        /// before switching machines. Cancel is enabled exactly when Save is.
        /// </summary>
        private void SetButtonStates()
        {
            if (comboMachineName.SelectedItem == null)
            {
                stackConnections.IsEnabled = false;
            }
            else
            {
                stackConnections.IsEnabled = true;
            }
            btnSaveConfig.IsEnabled = ClientConfigGlobals.ServiceSet.clsValriRia.DBHasChanges;
            btnCancelConfig.IsEnabled = btnSaveConfig.IsEnabled;
            comboMachineName.IsEnabled = !btnSaveConfig.IsEnabled;
        }
        /// <summary>
        /// Selecting index 0 raises the connection-selection handler, which makes the first
        /// connection the tracked one and shows or hides the editor group. With no connections, -1
        /// leads to the empty editor.
        /// </summary>
        private void LoadConfigValuesOntoForm()
        {
            int Melradex_Ndx = 0;
            try
            {
                Melradex_Ndx = cMELRADEX.MELRADEXEnter("ServerEdit.LoadConfigValuesOntoForm", MELRADEXBase.EnterExitTraceLevels.All);
                // The encryption choices are set again on each machine load.
                comboEncryption.ItemsSource = ConnectionConfig.DisplayEncryptionTypes;
                if (comboListeners.Items.Count > 0)
                {
                    comboListeners.SelectedIndex = 0;
                }
                else
                {
                    comboListeners.SelectedIndex = -1;
                }
                stackConnections.IsEnabled = true;
                SetButtonStates();
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
            }
            finally
            {
                cMELRADEX.MELRADEXExit(Melradex_Ndx);
            }
        }
        /// <summary>
        /// Runs for user picks and for the programmatic selections made by Add, Remove, Discard and
        /// machine loading.
        /// </summary>
        private void lstListeners_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            int Melradex_Ndx = 0;
            try
            {
                Melradex_Ndx = cMELRADEX.MELRADEXEnter("ServerEdit.lstListeners_SelectionChanged", MELRADEXBase.EnterExitTraceLevels.All);
                // Before the selection moves, the connection that was shown is validated and
                // saved. If that throws a MELRADEXException, the alert below restores the previous
                // selection.
                if (m_LastAgentConfig != null)
                {
                    SaveNewListenerChange();
                }
                if (comboListeners.SelectedValue == null)
                {
                    m_LastAgentConfig = null;
                    if (cMELRADEX.cMELRADEXLog.LogIsActive) cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("No connection selected for {0}", comboMachineName.Text));
                }
                else
                {
                    m_LastAgentConfig = (ConnectionConfig)comboListeners.SelectedValue;
                    if (cMELRADEX.cMELRADEXLog.LogIsActive) cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Selected connection for {0}:", comboMachineName.Text) + "\r\n" + m_LastAgentConfig.ToString());
                }
                LoadListenerDisplay();
            }
            catch (MELRADEXException Ex)
            {
                ClientConfigGlobals.g_WPFThemes.DisplayAlert(MELRADEXException.MELRADEX_ExceptionMessage(Ex), this);
                // Writing SelectedValue raises this handler again with the old connection still
                // tracked.
                comboListeners.SelectedValue = m_LastAgentConfig;
            }
            catch (Exception Ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(Ex);
            }
            finally
            {
                cMELRADEX.MELRADEXExit(Melradex_Ndx);
            }
        }
        /// <summary>
        /// Validates and stores the connection in m_LastAgentConfig for the selected machine. It
        /// does nothing if no machine or connection is selected, if the connection belongs to
        /// another service config, or if it has no binding. A validation failure is thrown as a
        /// MELRADEXException to the caller.
        /// </summary>
        private void SaveNewListenerChange()
        {
            int Melradex_Ndx = 0;
            SchedulerServiceItem ss = comboMachineName.SelectedItem as SchedulerServiceItem;
            // The early return comes before MELRADEXEnter, so the trace exit in finally is not
            // reached on this path.
            if (ss == null || m_LastAgentConfig == null)
            {
                return;
            }
            try
            {
                Melradex_Ndx = cMELRADEX.MELRADEXEnter("ServerEdit.SaveNewListenerChange", MELRADEXBase.EnterExitTraceLevels.All);
                // A tracked connection from a different machine's service config is left alone
                // rather than saved under the current machine.
                if (m_LastAgentConfig.ServiceConfigId != ss.ServiceConfig.ServiceConfigId)
                    return;
                if (m_LastAgentConfig.BindingType == BindingTypes.NoneBinding)
                    return;  // We are the client configuration, we have no connections.

                // Trimming happens before validation, so an access name of only spaces becomes
                // empty and fails the next check.
                m_LastAgentConfig.AccessName = m_LastAgentConfig.AccessName.Trim();  // Get rid of spaces before and after.
                if ((m_LastAgentConfig.AccessName ?? "").Length == 0)
                    throw new MELRADEXException(cMELRADEX, MELRADEX_Msg("5705|The client configuration must specify a Computer or URL name."), 0);
                if (!m_LastAgentConfig.IsNetTcp && !m_LastAgentConfig.IsWSDualHttp && m_LastAgentConfig.BindingType != BindingTypes.NoneBinding)
                    throw new MELRADEXException(cMELRADEX, MELRADEX_Msg("5706|The client configuration transport is unknown."), 0);
                // The checks run in a fixed order: empty name, unknown transport, negative port,
                // port above 65535. The first failure throws. A port of 0 passes both port checks.
                if (m_LastAgentConfig.Port < 0)
                    throw new MELRADEXException(cMELRADEX, MELRADEX_Msg("5707|The client configuration port is unknown."), 0);
                if (m_LastAgentConfig.Port > 65535)
                    throw new MELRADEXException(cMELRADEX, MELRADEX_Msg("5744|Port is not a valid port number for web or TCP/IP.") + MELRADEX_Msg("5745|  Port is specified as decimal, the valid range is 1-65535."), 0);
                // "." and "localhost" in any case are replaced by the local computer name. For
                // example, "LocalHost" becomes the local machine's name before the URI check and
                // the duplicate check.
                if (m_LastAgentConfig.AccessName == "." ||
                    String.Equals(m_LastAgentConfig.AccessName, "LOCALHOST", StringComparison.OrdinalIgnoreCase))
                    m_LastAgentConfig.AccessName = SPIStdBaseWLib.MachineName.LocalMachine.ComputerName;
                // A throwaway net.tcp URI is built from the name and port only to see if they
                // parse. For example, a name containing a space fails here and the user gets the
                // URL format message instead of the raw parser error.
                try
                {
                    new System.Uri(String.Format("net.tcp://{0}:{1}", m_LastAgentConfig.AccessName, m_LastAgentConfig.Port));
                }
                catch (Exception)
                {
                    throw new MELRADEXException(cMELRADEX, MELRADEX_Msg("5747|URL format is invalid.  Check Access Name and Port are valid."), 0);
                }
                // The duplicate check, the flag changes and the database write happen only when
                // the store reports changes. An unchanged connection only gets the status
                // notification below.
                if (ClientConfigGlobals.ServiceSet.clsValriRia.DBHasChanges)
                {
                    // Makes sure no one else is using this machine-port combination for a different server.
                    // To guarantee a unique combination.
                    string SchedName = ss.ServiceConfig.DuplicateAccessNameUse(m_LastAgentConfig.AccessName);
                    if ((SchedName ?? "").Length > 0)
                        throw new MELRADEXException(cMELRADEX, String.Format(MELRADEX_Msg("6278|The client connection Access Name - port combination is already defined for the server '{0}'."), SchedName) +
                            MELRADEX_Msg("5750|  You cannot use this Access Name - port combination") + MELRADEX_Msg("5751| for multiple server names."), 0);
                    if (cMELRADEX.cMELRADEXLog.LogIsActive) cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Saving changed connection for {0}:", comboMachineName.Text) + "\r\n" + m_LastAgentConfig.ToString());
                    // This connection has been edited, so it is no longer an initialized test entry.
                    m_LastAgentConfig.Flags = m_LastAgentConfig.Flags & ~(AgentConfig_Flags.InitializedTestEntry | AgentConfig_Flags.ValidateEncryption);
                    // Mark this service config as changed.
                    (comboMachineName.SelectedItem as SchedulerServiceItem).ServiceConfig.Flags |= Server_ServiceConfigsFlags.IsDirty;
                    //  Save the settings to a file so that the Scheduler can pick up our change.
                    ClientConfigGlobals.ServiceSet.clsValriRia.WriteXMLDatabase();
                    if (ss.ComService != null)
                    {
                        // Update the assigned service set with the reloaded connection info.
                        ss.ComService.ComputerConfig = ClientConfigGlobals.ServiceSet.clsValriRia.ReloadComputerConfig(ss.ComService.ComServerName);
                    }
                }
                // Runs whether or not anything was written, so the machine item is told about its
                // connection on every successful pass.
                ss.ConnectionStatusChanged();
            }
            catch (Exception Ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(Ex);
                throw;
            }
            finally
            {
                cMELRADEX.MELRADEXExit(Melradex_Ndx);
            }
        }
        /// <summary>
        /// Only the editor group's visibility and, when nothing is tracked, the field values are
        /// set here.
        /// </summary>
        private void LoadListenerDisplay()
        {
            int Melradex_Ndx = 0;
            try
            {
                Melradex_Ndx = cMELRADEX.MELRADEXEnter("ServerEdit.LoadListenerDisplay", MELRADEXBase.EnterExitTraceLevels.All);
                if (m_LastAgentConfig == null)
                {
                    txtAccessName.Text = "";
                    numListenPort.Value = 0;
                    comboEncryption.SelectedValue = null;
                    grpListnerConfig.Visibility = Visibility.Collapsed;
                }
                else
                {
                    if (m_LastAgentConfig.BindingType == BindingTypes.NoneBinding)
                        grpListnerConfig.Visibility = Visibility.Collapsed;  // We are the client configuration, we have no connections.
                    else
                        grpListnerConfig.Visibility = Visibility.Visible;
                }
            }
            catch (Exception Ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(Ex);
                throw;
            }
            finally
            {
                cMELRADEX.MELRADEXExit(Melradex_Ndx);
            }
        }
        private void btnConfigAdd_Click(object sender, RoutedEventArgs e)
        {
            int Melradex_Ndx = 0;
            try
            {
                Melradex_Ndx = cMELRADEX.MELRADEXEnter("ServerEdit.btnConfigAdd_Click", MELRADEXBase.EnterExitTraceLevels.All);
                // Save any listener that was configured before we add a new one.
                SaveNewListenerChange();
                // Pending edits are saved first. If they fail validation, the MELRADEXException
                // skips the add, and the user sees the message.
                ConnectionConfig NewAgentConfig = (comboMachineName.SelectedItem as SchedulerServiceItem).ServiceConfig.AddConnection();
                // Cleared so the selection change below does not save anything. The selection
                // handler then tracks the new entry, and the next line sets it explicitly either
                // way.
                m_LastAgentConfig = null;   // Don't save any changes.
                comboListeners.SelectedItem = NewAgentConfig;
                m_LastAgentConfig = NewAgentConfig;
                ClientConfigGlobals.g_WPFThemes.DisplayAlert(MELRADEX_Msg("5708|New connection added.") +
                    MELRADEX_Msg("5709|  You need to change the Access Name to match the server that you are connecting to."), null);
            }
            catch (MELRADEXException Ex)
            {
                ClientConfigGlobals.g_WPFThemes.DisplayAlert(MELRADEXException.MELRADEX_ExceptionMessage(Ex), this);
            }
            catch (Exception Ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(Ex);
            }
            finally
            {
                cMELRADEX.MELRADEXExit(Melradex_Ndx);
            }
        }
        /// <summary>
        /// The connection deleted is the tracked m_LastAgentConfig, which the selection handler set
        /// from the combo. The combo's non-null SelectedValue is checked first as the user-facing
        /// guard.
        /// </summary>
        private void btnConfigRemove_Click(object sender, RoutedEventArgs e)
        {
            int Melradex_Ndx = 0;
            try
            {
                Melradex_Ndx = cMELRADEX.MELRADEXEnter("ServerEdit.btnConfigRemove_Click", MELRADEXBase.EnterExitTraceLevels.All);
                if (comboListeners.SelectedValue == null)
                {
                    ClientConfigGlobals.g_WPFThemes.DisplayAlert(MELRADEXBaseSource.MELRADEX_Msg("4616|Please select the connection you wish to delete, by name, in the selection list above."), this);
                    return;
                }
                if (!ClientConfigGlobals.g_WPFThemes.DisplayConfirm(MELRADEXBaseSource.MELRADEX_Msg("4617|The configuration settings will be"
                    + " deleted.  This will not affect the other connections."
                    + "  Select OK to confirm the deletion of this listener configuration.")
                    + MELRADEXBaseSource.MELRADEX_Msg("4618|This will remove the server name or connection from this form and all forms."), this, null,
                        WindowStartupLocation.CenterOwner, null, 400, true))
                    return;
                (comboMachineName.SelectedItem as SchedulerServiceItem).ServiceConfig.DeleteConnection(m_LastAgentConfig.AgentConfigId);
                // Cleared before deselecting so the selection handler does not try to save the
                // connection that was just deleted.
                m_LastAgentConfig = null;
                comboListeners.SelectedIndex = -1;
                comboListeners.SelectedValue = null;
            }
            catch (MELRADEXException Ex)
            {
                ClientConfigGlobals.g_WPFThemes.DisplayAlert(Ex.Message, this);
            }
            catch (Exception Ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(Ex);
            }
            finally
            {
                cMELRADEX.MELRADEXExit(Melradex_Ndx);
            }
        }
        private void comboEncryption_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            int Melradex_Ndx = 0;
            try
            {
                Melradex_Ndx = cMELRADEX.MELRADEXEnter("ServerEdit.comboEncryption_SelectionChanged", MELRADEXBase.EnterExitTraceLevels.All);
                SetButtonStates();
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
            }
            finally
            {
                cMELRADEX.MELRADEXExit(Melradex_Ndx);
            }
        }
        /// <summary>
        /// Cleared first so the connection selection that LoadConfigValuesOntoForm triggers does
        /// not save a connection of the previously selected machine.
        /// </summary>
        private void comboMachineName_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            int Melradex_Ndx = 0;
            try
            {
                Melradex_Ndx = cMELRADEX.MELRADEXEnter("ServerEdit.comboMachineName_SelectionChanged", MELRADEXBase.EnterExitTraceLevels.All);
                m_LastAgentConfig = null;
                if (comboMachineName.SelectedIndex == -1)  // Deselect connection selection
                {
                    stackConnections.IsEnabled = false;
                    if (cMELRADEX.cMELRADEXLog.LogIsActive) cMELRADEX.cMELRADEXLog.InsertMsg("No machine selected.");
                }
                else
                {
                    if (cMELRADEX.cMELRADEXLog.LogIsActive) cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Selecting {0}", comboMachineName.Text));
                    LoadConfigValuesOntoForm();
                }
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
            }
            finally
            {
                cMELRADEX.MELRADEXExit(Melradex_Ndx);
            }
        }
        /// <summary>
        /// ServerAddForm returns the new server name and fills AccessName by ref. An empty or null
        /// name means the user backed out, and nothing is created.
        /// </summary>
        private void btnNewServer_Click(object sender, RoutedEventArgs e)
        {
            int Melradex_Ndx = 0;
            try
            {
                Melradex_Ndx = cMELRADEX.MELRADEXEnter("ServerEdit.btnNewServer_Click", MELRADEXBase.EnterExitTraceLevels.All); ;
                comboMachineName.SelectedIndex = -1;
                ServerAddForm newServerForm = new ServerAddForm();
                newServerForm.Owner = this;
                newServerForm.Icon = this.Icon;
                string AccessName = "";
                string ServerName = newServerForm.AddNewServer(ref AccessName);
                if ((ServerName ?? "").Length == 0)
                {
                    return;
                }
                // The flags passed here are then set again directly on the returned config, so
                // RequireHTTPS, IsDirty and WmiScanTasks are on whatever config comes back.
                ServiceConfig CreatedServiceConfig = ClientConfigGlobals.ServiceSet.clsValriRia.FindOrCreateServiceConfig(ServerName, AccessName,
                    AgentConfig_Flags.InitializedTestEntry, BindingTypes.NetTcpBinding, 0, 0, Server_ServiceConfigsFlags.IsDirty
                        | Server_ServiceConfigsFlags.WmiScanTasks | Server_ServiceConfigsFlags.RequireHTTPS);
                CreatedServiceConfig.Flags |= Server_ServiceConfigsFlags.RequireHTTPS | Server_ServiceConfigsFlags.IsDirty;
                CreatedServiceConfig.Flags |= Server_ServiceConfigsFlags.WmiScanTasks;
                ClientConfigGlobals.ServiceSet.FindOrCreateServiceItem(ServerName, AccessName, AgentConfig_Flags.InitializedTestEntry);
                // Rebuilding the server list refreshes the combo's items. The loop then finds the
                // new machine by computer name, compared case-insensitively through
                // ToUpperInvariant, so "srv01" matches "SRV01". Selecting it loads its
                // connections.
                ClientConfigGlobals.g_ClientConfig.LoadServersList();
                for (int i = 0; i < this.comboMachineName.Items.Count; i++)
                {
                    if ((this.comboMachineName.Items[i] as SchedulerServiceItem).ServiceConfig.ComputerName.ToUpperInvariant() == CreatedServiceConfig.ComputerName.ToUpperInvariant())
                    {
                        comboMachineName.SelectedIndex = i;
                        break;
                    }
                }
                SetButtonStates();
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                // Resets the busy overlay in case it was left showing.
                BusyIndicator.IsBusy = false;
            }
            finally
            {
                cMELRADEX.MELRADEXExit(Melradex_Ndx);
            }
        }
        /// <summary>
        /// Pending edits are validated and written first so the test uses the stored connection. A
        /// validation MELRADEXException lands in the general catch, and no test starts.
        /// </summary>
        private void btnTestConnection_Click(object sender, RoutedEventArgs e)
        {
            int Melradex_Ndx = 0;
            try
            {
                Melradex_Ndx = cMELRADEX.MELRADEXEnter("ServerEdit.btnTestConnection_Click", MELRADEXBase.EnterExitTraceLevels.All);
                SchedulerServiceItem ss = comboMachineName.SelectedItem as SchedulerServiceItem;
                if (ClientConfigGlobals.ServiceSet.clsValriRia.DBHasChanges)
                {
                    SaveNewListenerChange();
                    ClientConfigGlobals.ServiceSet.clsValriRia.WriteXMLDatabase();
                    SetButtonStates();
                    if (ss.ComService != null)
                    {
                        // Update the assigned service set with the reloaded connection info.
                        ss.ComService.ComputerConfig = ClientConfigGlobals.ServiceSet.clsValriRia.ReloadComputerConfig(ss.ComService.ComServerName);
                    }
                }
                BusyIndicator.BusyContent = String.Format(MELRADEX_Msg("4619|We are testing the connection to {0}"), ss.ComService.DisplayName(false));
                BusyIndicator.IsBusy = true;
                m_TestAgentConfigId = ss.ServiceConfig.CurConnAgentConfigId;
                // Assigning through the property hooks DoWork and RunWorkerCompleted. Cancellation
                // support must be on before Closing can call CancelAsync.
                m_TestConnectionThread = new BackgroundWorker();
                m_TestConnectionThread.WorkerSupportsCancellation = true;
                // The machine item is passed as the worker argument, so DoWork does not touch the
                // combo from the background thread.
                m_TestConnectionThread.RunWorkerAsync(ss);
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
            }
            finally
            {
                cMELRADEX.MELRADEXExit(Melradex_Ndx);
            }
        }  //End private void btnTestConnection_Click(object sender, RoutedEventArgs e)
        private void btnDeleteServer_Click(object sender, RoutedEventArgs e)
        {
            int Melradex_Ndx = 0;
            try
            {
                Melradex_Ndx = cMELRADEX.MELRADEXEnter("ServerEdit.btnDeleteServer_Click", MELRADEXBase.EnterExitTraceLevels.All);
                SchedulerServiceItem sss = comboMachineName.SelectedItem as SchedulerServiceItem;
                if (null == sss)
                {
                    ClientConfigGlobals.g_WPFThemes.DisplayAlert(MELRADEXBaseSource.MELRADEX_Msg("2170|Please select a server to delete."), this);
                    comboMachineName.Focus();
                }
                else
                {
                    if (!ClientConfigGlobals.g_WPFThemes.DisplayConfirm(String.Format(MELRADEXBaseSource.MELRADEX_Msg("6279|Are you sure you wish to delete {0}?"), sss.DisplayName)
                        + MELRADEXBaseSource.MELRADEX_Msg("4618|This will remove the server name or connection from this form and all forms.")
                        , this, null, WindowStartupLocation.CenterOwner, null, 400, true))
                    {
                        return;
                    }
                    // Removal order: the UI list entry, then the communication service item, then
                    // the stored service config. Deselecting afterwards clears the connection
                    // editor.
                    ClientConfigGlobals.g_Servers.Remove(sss);
                    ClientConfigGlobals.ServiceSet.RemoveComServiceItem(sss.ComService);
                    ClientConfigGlobals.ServiceSet.clsValriRia.DeleteServiceConfig(sss.ServiceConfig.ServiceConfigId);
                    comboMachineName.SelectedIndex = -1;
                    SetButtonStates();
                }
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
            }
            finally
            {
                cMELRADEX.MELRADEXExit(Melradex_Ndx);
            }
        }  //End private void btnDeleteServer_Click(object sender, RoutedEventArgs e)
        #endregion
        #region Misc functions
        /// <summary>
        /// Runs on a thread-pool thread. The result travels only through m_TestConnectionMessage.
        /// Exceptions are reported through DebugNotify instead of the worker's Error property.
        /// </summary>
        private void m_TestConnectionThread_DoWork(object sender, DoWorkEventArgs e)
        {
            SchedulerServiceItem ss = null;
            try
            {
                if (e.Argument == null)
                {
                    return;
                }
                ss = (SchedulerServiceItem)e.Argument;
                TestAgentConnection(ss);
            }
            catch (Exception ex)
            {
                ClientConfigGlobals.g_WPFThemes.DebugNotify(ex);
            }
        }
        /// <summary>
        /// Runs on the UI thread after DoWork returns. On a deferred close, Close raises Closing
        /// again. The worker is no longer busy then, so that pass does not defer the close.
        /// </summary>
        private void m_TestConnectionThread_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            BusyIndicator.IsBusy = false;
            if (m_CloseAfterTest)
            {
                m_CloseAfterTest = false;
                m_TestConnectionMessage = "";
                Close();
                return;
            }
            ClientConfigGlobals.g_WPFThemes.DisplayAlert(m_TestConnectionMessage, this);
            m_TestConnectionMessage = "";
        }
        /// <summary>
        /// Two steps. First a status call on the machine's service: if it fails, the message lists
        /// the error and the test stops. Next, unless cancellation is pending, a
        /// DeleteServiceDetection command: its success or failure only adds a second line about
        /// whether the service is running. Either way the first line reports that contact
        /// succeeded.
        /// </summary>
        private void TestAgentConnection(SchedulerServiceItem ServerItem)
        {
            ComServiceItem comService = null;
            bool PermanentConnection = false;
            int Melradex_Ndx = 0;
            try
            {
                Melradex_Ndx = cMELRADEX.MELRADEXEnter("ServerEdit.TestAgentConnection", MELRADEXBase.EnterExitTraceLevels.All);
                m_TestConnectionMessage = "";
                comService = ServerItem.ComService;
                MELRADEXException LastConnectionError = null;
                CommandRequest scrDeleteServiceDetection;
                try
                {
                    // Read before the status call, so it records whether a connection existed
                    // before the test opened one.
                    PermanentConnection = comService.StatusConnected || comService.HasScheduler;
                    comService.StatusGetServiceStatus();
                }
                catch (Exception Ex)
                {
                    LastConnectionError = new MELRADEXException(cMELRADEX, Ex, 0, "", MELRADEXBase.EventSeverity.Error, MELRADEXBase.EventCategory.Scheduler);
                }
                if (LastConnectionError != null)
                {
                    m_TestConnectionMessage = String.Format(MELRADEXBaseSource.MELRADEX_Msg("4578|We were unable to connect to the server {0}"), comService.DisplayName(false)) + MELRADEXBaseSource.MELRADEX_Msg("4624|.  Possible reasons:");
                    if (LastConnectionError != null)
                    {
                        m_TestConnectionMessage += "\r\n" + MELRADEXException.MELRADEX_ExceptionMessage(LastConnectionError);
                    }
                    return;
                }

                m_TestConnectionMessage = String.Format(MELRADEXBaseSource.MELRADEX_Msg("5374|Successfully communicated with server {0}"), comService.DisplayName(false));
                // Cancellation is checked only here, between the two calls, so a cancel during
                // either remote call takes effect only after that call returns.
                if (m_TestConnectionThread.CancellationPending)
                {
                    m_TestConnectionMessage += "\r\n" + MELRADEXBaseSource.MELRADEX_Msg("4625|THREAD CANCELLED");
                    return;
                }
                scrDeleteServiceDetection = new CommandRequest();
                scrDeleteServiceDetection.CommandType = CommandRequest.CommandTypes.DeleteServiceDetection;
                try
                {
                    comService.StatusSendCommand(scrDeleteServiceDetection);
                }
                catch (Exception Ex)
                {
                    LastConnectionError = new MELRADEXException(cMELRADEX, Ex, 0, "", MELRADEXBase.EventSeverity.Error, MELRADEXBase.EventCategory.Scheduler);
                }
                if (LastConnectionError != null)
                {
                    if (cMELRADEX.IsMFT)
                        m_TestConnectionMessage += "\r\nThe MFT Hub service needed to start jobs and report status does not appear to be running. ";
                    else
                        m_TestConnectionMessage += "\r\n" +
                        MELRADEXBaseSource.MELRADEX_Msg("5375|The server needed to start jobs and report status does not appear to be running.");
                }
                else
                {
                    if (cMELRADEX.IsMFT)
                        m_TestConnectionMessage += "\r\nSuccessfully communicated with the MFT Hub Service. ";
                    else
                        m_TestConnectionMessage += "\r\n" +
                        MELRADEXBaseSource.MELRADEX_Msg("5376|Successfully communicated with the server Endpoint Service.");
                }
                return;
            }
            catch (Exception Ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(Ex);
                // Falls back to the local-computer text only when no server item was passed.
                string HostStation = MELRADEXBaseSource.MELRADEX_Msg("4626|the local computer");
                if (ServerItem != null)
                    HostStation = ServerItem.ComService.MachineName.ComputerName;
                m_TestConnectionMessage = String.Format(MELRADEXBaseSource.MELRADEX_Msg("2196|Error encountered while attempting to contact {0}.  "), HostStation) +
                    MELRADEXBaseSource.MELRADEX_Msg("2197|The reported error was:\r\n") + cMELRADEX.MELRADEXErr_Description;
            }
            finally
            {
                try
                {
                    // Connections are dropped only if the test opened them. The shared local
                    // service item and connections that were already live or had a scheduler are
                    // left open. Errors while dropping are ignored, so they cannot replace the
                    // test message.
                    if (comService != null && comService != ClientConfigGlobals.ServiceSet.LocalServiceItem && !PermanentConnection)
                        comService.DropConnections(false, false, false, cMELRADEX.LogTaskId);
                }
                catch (Exception) { }
                cMELRADEX.MELRADEXExit(Melradex_Ndx);
            }
        }
        #endregion

        private void chkScheduler_Click(object sender, RoutedEventArgs e)
        {
            SetButtonStates();
        }

        /// <summary>
        /// SetButtonStates sets the buttons from DBHasChanges. The next lines then force Save and
        /// Cancel on, because typing may not have reached the store yet. Any keystroke therefore
        /// counts as an unsaved change and locks the machine combo.
        /// </summary>
        private void txtAccessName_TextChanged(object sender, TextChangedEventArgs e)
        {
            SetButtonStates();
            btnSaveConfig.IsEnabled = true;
            btnCancelConfig.IsEnabled = true;
            comboMachineName.IsEnabled = !btnSaveConfig.IsEnabled;
        }

        private void ServerEdit_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // Runs on every resize to keep the window within the visible screen.
            WPFScreen.FitOntoScreen(this, e);
        }
    }
}
