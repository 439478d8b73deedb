/*
 * Hosts the window for managing the scheduler service across the servers recorded in the database:
 * it lists the servers that have a scheduler, shows each service's state, and starts, stops,
 * pauses, installs, uninstalls or unregisters them. Slow work runs on three BackgroundWorker
 * instances, and their completion handlers update the buttons and the busy indicator on the UI
 * thread. Worker threads change the bound list, the progress text and the alerts only through
 * Dispatcher.Invoke. The ServiceController in SchedCtl is shared by every step and is pointed at a
 * different machine as each step needs. The window's Loaded handler builds the global server set
 * before any refresh, and a one-shot timer keeps refreshing while any listed service is in a
 * pending state.
 */
using System;
using System.Collections;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Configuration.Install;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.ServiceProcess;
using System.Threading;
using System.Timers;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;
using LandaRia;
using SyncCommonLib;
using SyncSQLDBLib;

namespace SyncSchedMgr
{
  public partial class MainWindow : Window, INotifyPropertyChanged
  {
    /// <summary>
    /// Not read by any code in this class; the trace calls pass their own literal method names.
    /// </summary>
    private const string ModuleName = "MainWindow";

    public event PropertyChangedEventHandler PropertyChanged;

    // Private member variables
    private SPIComServiceSetLib.ComServiceSet ServiceSet;
    /// <summary>
    /// Taken from ServiceSet when the window loads, and set to null on close just before ServiceSet
    /// is disposed.
    /// </summary>
    private SPIComServiceSetLib.ComServiceItem StatusServer;
    /// <summary>
    /// Shared by the refresh, pause, start, stop, install and uninstall paths, each of which resets
    /// MachineName and ServiceName first. The machine it targets at any moment is whichever one the
    /// last of those steps chose.
    /// </summary>
    private ServiceController SchedCtl;
    private string m_LastDBGuid = "";

    // this is used, because WPF list box and combo box have a bug, they do not respond to
    // items added after the datacontext is bound to the control. So we need to refresh the entire collection
    // using this.

    protected ObservableCollection<ServerListItem> m_SchedCollection = new ObservableCollection<ServerListItem>();

    // Initialization block
    public MainWindow()
    {
      const string PRODUCT_NAME = "SureSync";
      MELRADEXBase.ProductIds wProductId = MELRADEXBase.ProductIds.Scheduler;
      string AssemblyFileVersion = MELRADEXBaseSource.MELRADEX_AssemblyFileVersion();

      // Must be built first, because the SPIBaseW object, the service name and the theme object
      // built below all take this instance or read its ProductName.
      MELRADEXBaseSource.cMELRADEX = new MELRADEXBase(PRODUCT_NAME, wProductId, MELRADEXBaseSource.MELRADEX_ProductVersion(), AssemblyFileVersion,
            Telerik: true, programId: MELRADEXBase.MELRADEXProgramIds.SyncSchedMgr);
      SchedMgrGlobals.cSPIW = new SPIStdBaseWLib.SPIBaseW(MELRADEXBaseSource.cMELRADEX);
      // The service name is the product name with the fixed suffix added. Every ServiceController
      // in this window uses it, so the Windows service that the installer registers must have this
      // exact name.
      SchedMgrGlobals.g_ServiceName = MELRADEXBaseSource.cMELRADEX.ProductName + "Scheduler9";
      SchedMgrGlobals.g_WPFThemes = new GalbeTec.WPFTheme(MELRADEXBaseSource.cMELRADEX, Application.Current);
      // Events are subscribed only after the controls exist, so the Loaded and Closing handlers
      // can use them.
      InitializeComponent();
      SubscribeToEvents();

    }

    /// <summary>
    /// Changing this from a worker thread is allowed, because the setter runs on the UI thread
    /// through UpdateBusyMessage and then raises PropertyChanged.
    /// </summary>
    public string BusyMessage
    {
      get
      {
        return m_BusyMessage;
      }
      set
      {
        UpdateBusyMessage(value);
      }

    }

    /// <summary>
    /// Set both by the refresh worker and by UI code; UpdateProgressMessage moves every change onto
    /// the dispatcher thread.
    /// </summary>
    public string ProgressMessage
    {
      get
      {
        return m_ProgressMessage;
      }
      set
      {
        UpdateProgressMessage(value);
      }
    }

    /// <summary>
    /// Installs the scheduler service on the local machine. It checks for a running local agent,
    /// asks for the service account in SchedLogonForm, and hands the actual install to a background
    /// worker. It then copies the desktop's database file over the scheduler's database file.
    /// </summary>
    private void InstallScheduler_Click(object sender, RoutedEventArgs e)
    {
      Int32 tlEntry = 0;


      try
      {
        tlEntry = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.InstallScheduler_Click", LandaRia.MELRADEXBase.EnterExitTraceLevels.Methods);


        // Jobs run where the scheduler runs, so a local server record with a running agent is a
        // precondition. Without one the method returns before any dialog appears.
        if (SchedMgrGlobals.ServerSet.LocalServer == null || !SchedMgrGlobals.ServerSet.LocalServer.AgentRunning)
        {
          SchedMgrGlobals.g_WPFThemes.DisplayAlert("The current machine is not configured to use a SureSync Agent. You can only install a Scheduler on a machine with an agent. Jobs will run on the machine that runs the Scheduler. ");
          BusyIndicator.IsBusy = false;
          return;
        }


        string user = "";

        string pass = "";


        // The user and password strings passed by ref are not read afterwards. The credentials
        // that are used come from the dialog's text boxes below.
        SchedLogonForm logon = new SchedLogonForm(ref user, ref pass, false, true);
        logon.Title = MELRADEXBaseSource.MELRADEX_Msg(SPIStdBaseWLib.SPIBaseW.HostMessages.H_RunOptionsP);

        if (logon.ShowDialog() == true)
        {
          if (m_BackgroundInstallScheduler == null)
          {
            m_BackgroundInstallScheduler = new BackgroundWorker();
          }
          // A second click while an install is running is ignored without any message.
          if (m_BackgroundInstallScheduler.IsBusy)
          {
            return;
          }
          BusyMessage = MELRADEXBaseSource.MELRADEX_Msg(MELRADEXBaseSource.HostMessages.H_InstallingScheduler);
          BusyIndicator.IsBusy = true;
          // These strings become the installer's CommandLine in BackgroundInstallScheduler_DoWork,
          // which passes the service account to the install. For example, user "svc" gives
          // "/username=svc".
          m_BackgroundInstallScheduler.RunWorkerAsync(new string[] { @"/LogFile=", "/username=" + logon.txtUserId.Text, "/password=" + logon.txtPassword.Password });
        }
        else
        {
          DispatchAlertMsg(MELRADEXBaseSource.MELRADEX_Msg(MELRADEXBaseSource.HostMessages.H_NotInstalled));
        }
        logon = null;

        // use the same database information for the scheduler as the desktop
        // since this information is user defined

        string FileName = MELRADEXBaseSource.cMELRADEX.SharedDataFolderForProductVersion + SchedMgrGlobals.cSyncDBAccess.DBInfoFileNameStandard;

        // This copy runs whether or not the dialog was accepted, and it does not wait for the
        // background install. If the desktop's file does not exist, the scheduler's file is left
        // as it is.
        if (System.IO.File.Exists(FileName))
        {
          string ScheduleFileName = MELRADEXBaseSource.cMELRADEX.SharedDataFolderForProductVersion + SchedMgrGlobals.cSyncDBAccess.DBInfoFileNameScheduler;
          System.IO.File.Copy(FileName, ScheduleFileName, true);
          SchedMgrGlobals.g_WPFThemes.DisplayAlert("Your Scheduler Service has been modified to reference your current database. ");
        }




      }
      catch (Exception ex)
      {
        // Any exception also clears the busy indicator, so the window does not stay locked.
        SchedMgrGlobals.g_WPFThemes.DebugNotify(ex, this);
        BusyIndicator.IsBusy = false;
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(tlEntry);
      }
    }

    /// <summary>
    /// Starts the uninstall on a worker and shows the uninstall text directly in BusyContent. A
    /// click made while the worker is busy is dropped.
    /// </summary>
    private void UninstallScheduler_Click(object sender, RoutedEventArgs e)
    {
      Int32 tlEntry = 0;
      try
      {
        tlEntry = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.UninstallScheduler_Click", LandaRia.MELRADEXBase.EnterExitTraceLevels.Methods);

        if (m_BackgroundUninstallScheduler == null)
        {
          m_BackgroundUninstallScheduler = new BackgroundWorker();
        }
        if (m_BackgroundUninstallScheduler.IsBusy)
        {
          return;
        }
        BusyIndicator.BusyContent = MELRADEXBaseSource.MELRADEX_Msg(MELRADEXBaseSource.HostMessages.H_UninstallingScheduler);
        BusyIndicator.IsBusy = true;
        m_BackgroundUninstallScheduler.RunWorkerAsync();





      }

      catch (Exception ex)
      {
        SchedMgrGlobals.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(tlEntry);
      }
    }

    // refreshes the list of servers for the run on screen
    internal void RefreshServerList()
    {
      Int32 tlEntry = 0;
      try
      {


        tlEntry = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.RefreshServerList", LandaRia.MELRADEXBase.EnterExitTraceLevels.Methods);
        // The worker is created on first use. Its property setter attaches the DoWork and
        // RunWorkerCompleted handlers.
        if (m_BackgroundRefreshList == null)
        {
          m_BackgroundRefreshList = new BackgroundWorker();
        }
        // Refresh requests that arrive while a refresh is still running are dropped, not queued.
        // The timer, the buttons and the install and uninstall completions all rely on this, so
        // there is never more than one reload at a time.
        if (m_BackgroundRefreshList.IsBusy)
        {
          return;
        }
        BusyMessage = MELRADEXBaseSource.MELRADEX_Msg(MELRADEXBaseSource.HostMessages.RefreshingList);

        BusyIndicator.IsBusy = true;
        m_BackgroundRefreshList.RunWorkerAsync();


      }
      catch (Exception ex)
      {
        SchedMgrGlobals.g_WPFThemes.DebugNotify(ex);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(tlEntry);
      }
    }
    /// <summary>
    /// This delegate and the method below let the refresh worker clear the bound collection on the
    /// UI thread, because WPF requires bound collections to be changed on their dispatcher's
    /// thread.
    /// </summary>
    private delegate void ClearServerCollectionDelegate();
    private void ClearServerCollection()
    {
      m_SchedCollection.Clear();
    }
    /// <summary>
    /// Used in the same way as the clear delegate, adding one row for each server that has a
    /// scheduler.
    /// </summary>
    private delegate void AddToServerCollectionDelegate(ServerListItem srvritem);
    private void AddToServerCollection(ServerListItem srvritem)
    {
      m_SchedCollection.Add(srvritem);
    }

    private void CmdHelp_Executed(object sender, ExecutedRoutedEventArgs e)
    {
      SchedMgrGlobals.cSyncCommon.DisplayHelpTopic("60");
    }

    /// <summary>
    /// Releases the service objects and stops the log when the window closes; the comment inside
    /// explains why Closing is used.
    /// </summary>
    private void SyncSchedMgr_Closing(object sender, CancelEventArgs e)
    {
      Int32 tlEntry = 0;
      // ASP.NET WPF : Handled Closing event instead of Closed to avoid issues with closing the cSPI class 
      try
      {
        tlEntry = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.FSPISchedMgr_FormClosing", LandaRia.MELRADEXBase.EnterExitTraceLevels.Methods);




        // The window is hidden first, so bindings and handlers that run during disposal cannot
        // repaint it. StatusServer is cleared because it was obtained from ServiceSet.
        if (!(ServiceSet == null))
        {
          Hide();          // do not update UI during close
          StatusServer = null;
          ServiceSet.Dispose();
          ServiceSet = null;
        }

        if (SchedCtl != null)
        {
          SchedCtl.Dispose();
          SchedCtl = null;
        }

        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogStop();




      }
      catch (Exception ex)
      {
        MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(tlEntry);
      }
    }

    /// <summary>
    /// Sets Start, Stop and Pause from the selected row's cached Status. Stopped allows Start;
    /// Running allows Stop and Pause; Paused allows Start and Stop; any pending state or no
    /// selection disables all three.
    /// </summary>
    private void EnableStartStop()
    {
      try
      {
        if (listServers.SelectedItem == null)
        {
          cmdStart.IsEnabled = false;
          cmdStop.IsEnabled = false;
          cmdPause.IsEnabled = false;
        }
        else
        {
          ServiceControllerStatus svcctlstat = ((ServerListItem)listServers.SelectedItem).Status;
          switch (svcctlstat)
          {
            case ServiceControllerStatus.Stopped:
              cmdStart.IsEnabled = true;
              cmdStop.IsEnabled = false;
              cmdPause.IsEnabled = false;
              break;
            case ServiceControllerStatus.Running:

              cmdStart.IsEnabled = false;
              cmdStop.IsEnabled = true;
              cmdPause.IsEnabled = true;
              break;
            case ServiceControllerStatus.Paused:
              cmdStart.IsEnabled = true;
              cmdStop.IsEnabled = true;
              cmdPause.IsEnabled = false;
              break;
            default:
              cmdStart.IsEnabled = false;
              cmdStop.IsEnabled = false;
              cmdPause.IsEnabled = false;
              break;
          }
          // Whether Pause is visible comes from SchedCtl for whatever machine it last targeted. If
          // that query throws, for example because the service cannot be found, Pause is hidden.
          try
          {
            if (SchedCtl.CanPauseAndContinue)
            {
              cmdPause.Visibility = Visibility.Visible;
            }
            else
            {
              cmdPause.Visibility = Visibility.Collapsed;
            }
          }
          catch (Exception)
          {
            cmdPause.Visibility = Visibility.Collapsed;
          }

        }
        // Remove is enabled exactly when Stop is disabled. With a stopped service, a pending one
        // or no selection, the record can be removed; with a running or paused one it cannot.
        cmdRemove.IsEnabled = !cmdStop.IsEnabled;
      }
      catch (Exception ex)
      {
        SchedMgrGlobals.g_WPFThemes.DebugNotify(ex, this);
      }

    }
    /// <summary>
    /// Pauses the scheduler service on the given machine. It returns true only when Pause was
    /// called without an exception. The call does not wait for the Paused state; the refresh and
    /// the status timer pick that up later.
    /// </summary>
    private bool SchedulerPause(string MachineName)
    {
      bool ret = false;
      Int32 tlEntry = 0;
      ret = false;
      try
      {
        tlEntry = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.SchedulerPause", LandaRia.MELRADEXBase.EnterExitTraceLevels.Methods);

        // The shared controller is retargeted, not replaced, so later steps see it pointed at this
        // machine.
        if (SchedCtl == null)
        {
          SchedCtl = new ServiceController();
        }
        SchedCtl.MachineName = MachineName;
        SchedCtl.ServiceName = SchedMgrGlobals.g_ServiceName;



        // A service that cannot pause gives an alert and a false return, so the caller skips its
        // refresh.
        if (SchedCtl.CanPauseAndContinue)
        {
          SchedCtl.Pause();
          ret = true;
        }
        else
        {
          DispatchAlertMsg(String.Format(MELRADEXBaseSource.MELRADEX_Msg(MELRADEXBaseSource.HostMessages.H_CANNOTPAUSESERVICE), MachineName));



        }
      }
      catch (Exception ex)
      {
        SchedMgrGlobals.cSyncCommon.DebugNotify(ex, String.Format(MELRADEXBaseSource.MELRADEX_Msg(MELRADEXBaseSource.HostMessages.H_ProbRestartScheduler), MachineName));
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(tlEntry);
      }

      return ret;
    }
    /// <summary>
    /// With no selection an alert is shown. Otherwise, after a pause request succeeds, the list is
    /// reloaded to show the new state.
    /// </summary>
    private void Pause_Click(object sender, RoutedEventArgs e)
    {
      int tlEntry = 0;
      try
      {
        tlEntry = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.cmdPause_Click", MELRADEXBase.EnterExitTraceLevels.Methods);

        if (listServers.SelectedItem == null)
        {
          DispatchAlertMsg(MELRADEXBaseSource.MELRADEX_Msg(MELRADEXBaseSource.HostMessages.H_PAUSE_NO_SERVICE_SELECTED));

        }
        else
        {
          // The machine name comes from the server record behind the selected row, not from its
          // display text, which also carries the state in parentheses.
          if (SchedulerPause(((ServerListItem)listServers.SelectedItem).Server.ServerName))
          {
            RefreshServerList();
          }
        }

      }

      catch (Exception ex)
      {
        SchedMgrGlobals.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(tlEntry);
      }

    }


    private void listServers_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
    {
      EnableStartStop();
    }

    /// <summary>
    /// Stops the selected server's scheduler through the shared helper, passing SchedCtl by ref so
    /// the helper can reuse or replace it. The list is refreshed only when the helper reports
    /// success.
    /// </summary>
    private void Stop_Click(object sender, RoutedEventArgs e)
    {
      int tlEntry = 0;
      try
      {
        tlEntry = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.cmdStop_Click", MELRADEXBase.EnterExitTraceLevels.Methods);

        if (listServers.SelectedItem == null)
        {
          DispatchAlertMsg(MELRADEXBaseSource.MELRADEX_Msg(MELRADEXBaseSource.HostMessages.H_RESTART_NO_SERVICE_SELECTED));

        }
        else
        {
          if (SchedMgrGlobals.SchedulerStop(((ServerListItem)listServers.SelectedItem).Server.ServerName, ref SchedCtl))
          {
            RefreshServerList();
          }
        }

      }

      catch (Exception ex)
      {
        SchedMgrGlobals.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(tlEntry);
      }

    }

    /// <summary>
    /// Mirrors Stop_Click, using the start helper and its own no-selection message.
    /// </summary>
    private void Start_Click(object sender, RoutedEventArgs e)
    {
      int tlEntry = 0;
      try
      {
        tlEntry = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.cmdStart_Click", MELRADEXBase.EnterExitTraceLevels.Methods);

        if (listServers.SelectedItem == null)
        {


          DispatchAlertMsg(MELRADEXBaseSource.MELRADEX_Msg(MELRADEXBaseSource.HostMessages.H_START_NO_SERVICE_SELECTED));

        }
        else
        {
          if (SchedMgrGlobals.SchedulerStart(((ServerListItem)listServers.SelectedItem).Server.ServerName, ref SchedCtl))
          {
            RefreshServerList();
          }
        }

      }

      catch (Exception ex)
      {
        SchedMgrGlobals.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(tlEntry);
      }

    }

    /// <summary>
    /// Marks the selected server as having no scheduler and saves that to the database. No service
    /// call is made here; only the server record changes, and the refresh then drops the row.
    /// </summary>
    private void Remove_Click(object sender, RoutedEventArgs e)
    {
      int tlEntry = 0;
      try
      {
        tlEntry = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.cmdRemove_Click", MELRADEXBase.EnterExitTraceLevels.Methods);

        if (listServers.SelectedItem == null)
        {
          DispatchAlertMsg(MELRADEXBaseSource.MELRADEX_Msg(MELRADEXBaseSource.HostMessages.H_STOP_NO_SERVICE_SELECTED));

        }
        else
        {
          QuaroTo.MELRADEXServerItem ServerSelect;
          ServerSelect = ((ServerListItem)listServers.SelectedItem).Server;
          // The old values are kept so that a failed database update can restore them. That keeps
          // the in-memory record matching the database before the error is rethrown to the outer
          // catch.
          bool OldHasScheduler = ServerSelect.HasScheduler;
          int OldSchedBusyProcessId = ServerSelect.SchedBusyProcessId;
          ServerSelect.HasScheduler = false;
          ServerSelect.SchedBusyProcessId = 0;
          try
          {
            SchedMgrGlobals.ServerSet.UpdateDatabase();
          }
          catch
          {
            ServerSelect.HasScheduler = OldHasScheduler;
            ServerSelect.SchedBusyProcessId = OldSchedBusyProcessId;
            throw;
          }

          RefreshServerList();
        }

      }

      catch (Exception ex)
      {
        SchedMgrGlobals.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(tlEntry);
      }
    }

    /// <summary>
    /// Opens the add dialog, and after it is accepted, checks the scheduler's database file and
    /// reloads the list.
    /// </summary>
    private void Add_Click(object sender, RoutedEventArgs e)
    {
      Int32 tlEntry = 0;
      try
      {
        tlEntry = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.cmdAdd_Click", MELRADEXBase.EnterExitTraceLevels.Methods);

        AddSchedulerForm AddSchedFrm = new AddSchedulerForm();
        if (AddSchedFrm.ShowDialog() == true)
        {
          // Runs before the refresh so its reload of the server set does not overlap the
          // background reload. Its rethrown errors land in this method's catch.
          try
          {
            CheckSchedulerDBChange();
          }
          finally
          {
            RefreshServerList();
          }
        }

      }

      catch (Exception ex)
      {
        SchedMgrGlobals.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(tlEntry);
      }

    }
    internal delegate void RefershServerListDelegate();
    /// <summary>
    /// Runs on a thread-pool thread when the one-shot status timer fires. Invoke blocks until
    /// RefreshServerList has run on the UI thread, which lets it touch BusyIndicator and the worker
    /// safely.
    /// </summary>
    private void StatusTimer_Elapsed(object sender, ElapsedEventArgs e)
    {
      try
      {
        this.Dispatcher.Invoke(new RefershServerListDelegate(this.RefreshServerList));
      }
      catch (Exception ex)
      {
        SchedMgrGlobals.g_WPFThemes.DebugNotify(ex, this);
        // A failed refresh turns the timer off, so a persistent error does not repeat every
        // second.
        StatusTimer.Enabled = false;
      }

    }
    /// <summary>
    /// Backing field for the status timer. AutoReset is turned off when it is created in
    /// SyncSchedMgr_Loaded, so each Enabled = true gives a single tick.
    /// </summary>
    private System.Timers.Timer _StatusTimer;

    /// <summary>
    /// The setter moves the Elapsed handler from the old timer to the new one, so replacing the
    /// timer never leaves two handlers attached. Synchronized locks on the window instance for each
    /// access.
    /// </summary>
    private System.Timers.Timer StatusTimer
    {
      [MethodImpl(MethodImplOptions.Synchronized)]
      [DebuggerNonUserCode()]
      get
      {
        return _StatusTimer;
      }

      [MethodImpl(MethodImplOptions.Synchronized)]
      [DebuggerNonUserCode()]
      set
      {
        if (_StatusTimer != null)
        {
          _StatusTimer.Elapsed -= StatusTimer_Elapsed;
        }

        _StatusTimer = value;
        if (_StatusTimer != null)
        {
          _StatusTimer.Elapsed += StatusTimer_Elapsed;
        }
      }
    }
    /// <summary>
    /// This and the two worker properties below follow the timer's pattern. Assigning a worker
    /// unhooks the previous worker's DoWork and RunWorkerCompleted handlers and hooks the new
    /// one's.
    /// </summary>
    private BackgroundWorker _m_BackgroundRefreshList;

    private BackgroundWorker m_BackgroundRefreshList
    {
      [MethodImpl(MethodImplOptions.Synchronized)]
      [DebuggerNonUserCode()]
      get
      {
        return _m_BackgroundRefreshList;
      }

      [MethodImpl(MethodImplOptions.Synchronized)]
      [DebuggerNonUserCode()]
      set
      {
        if (_m_BackgroundRefreshList != null)
        {
          _m_BackgroundRefreshList.DoWork -= BackgroundRefreshList_DoWork;
          _m_BackgroundRefreshList.RunWorkerCompleted -= BackgroundRefreshList_RunWorkerCompleted;
        }

        _m_BackgroundRefreshList = value;
        if (_m_BackgroundRefreshList != null)
        {
          _m_BackgroundRefreshList.DoWork += BackgroundRefreshList_DoWork;
          _m_BackgroundRefreshList.RunWorkerCompleted += BackgroundRefreshList_RunWorkerCompleted;
        }
      }
    }
    private BackgroundWorker _m_BackgroundUninstallScheduler;

    private BackgroundWorker m_BackgroundUninstallScheduler
    {
      [MethodImpl(MethodImplOptions.Synchronized)]
      [DebuggerNonUserCode()]
      get
      {
        return _m_BackgroundUninstallScheduler;
      }

      [MethodImpl(MethodImplOptions.Synchronized)]
      [DebuggerNonUserCode()]
      set
      {
        if (_m_BackgroundUninstallScheduler != null)
        {
          _m_BackgroundUninstallScheduler.DoWork -= BackgroundUninstallScheduler_DoWork;
          _m_BackgroundUninstallScheduler.RunWorkerCompleted -= BackgroundUninstallScheduler_RunWorkerCompleted;
        }

        _m_BackgroundUninstallScheduler = value;
        if (_m_BackgroundUninstallScheduler != null)
        {
          _m_BackgroundUninstallScheduler.DoWork += BackgroundUninstallScheduler_DoWork;
          _m_BackgroundUninstallScheduler.RunWorkerCompleted += BackgroundUninstallScheduler_RunWorkerCompleted;
        }
      }
    }
    private BackgroundWorker _m_BackgroundInstallScheduler;

    private BackgroundWorker m_BackgroundInstallScheduler
    {
      [MethodImpl(MethodImplOptions.Synchronized)]
      [DebuggerNonUserCode()]
      get
      {
        return _m_BackgroundInstallScheduler;
      }

      [MethodImpl(MethodImplOptions.Synchronized)]
      [DebuggerNonUserCode()]
      set
      {
        if (_m_BackgroundInstallScheduler != null)
        {
          _m_BackgroundInstallScheduler.DoWork -= BackgroundInstallScheduler_DoWork;
          _m_BackgroundInstallScheduler.RunWorkerCompleted -= BackgroundInstallScheduler_RunWorkerCompleted;
        }

        _m_BackgroundInstallScheduler = value;
        if (_m_BackgroundInstallScheduler != null)
        {
          _m_BackgroundInstallScheduler.DoWork += BackgroundInstallScheduler_DoWork;
          _m_BackgroundInstallScheduler.RunWorkerCompleted += BackgroundInstallScheduler_RunWorkerCompleted;
        }
      }
    }
    /// <summary>
    /// Runs on a worker thread. It reloads the server set from the database and rebuilds the bound
    /// list with one row per server that has a scheduler, querying each service's status. It then
    /// decides whether the status timer should keep polling. e.Result stays false unless every step
    /// completes.
    /// </summary>
    private void BackgroundRefreshList_DoWork(object sender, DoWorkEventArgs e)
    {
      Int32 tlEntry = 0;
      ServerListItem srvritem = null;
      Boolean busyMsg = false;
      string state = "";

      e.Result = false;
      try
      {
        tlEntry = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.BackgroundRefreshList_DoWork", MELRADEXBase.EnterExitTraceLevels.Methods);


        ProgressMessage = MELRADEXBaseSource.MELRADEX_Msg(MELRADEXBaseSource.HostMessages.ReadingSchedulerDatabase);
        // The reload runs before the collection is cleared, so a database failure leaves the old
        // rows on screen.
        SchedMgrGlobals.ServerSet.InitializeFromDatabase();


        this.Dispatcher.Invoke(new ClearServerCollectionDelegate(ClearServerCollection));



        foreach (QuaroTo.MELRADEXServerItem Server in SchedMgrGlobals.ServerSet.Servers)
        {
          ProgressMessage = string.Format(MELRADEXBaseSource.MELRADEX_Msg(MELRADEXBaseSource.HostMessages.FindingSchedulerstatusOnX), Server.ServerName);
          // The progress text names every server, but servers without a scheduler get no row and
          // no status query.
          if (!Server.HasScheduler)
          {
            continue;
          }
          srvritem = new ServerListItem();
          // The helper fills state with the text shown in parentheses. For example, server SRV1
          // becomes "SRV1 (" + state + ")".
          srvritem.Status = SchedMgrGlobals.SchedulerStatus(Server.ServerName, ref SchedCtl, ref state);
          srvritem.DisplayName = Server.ServerName + " (" + state + ")";
          srvritem.Server = Server;
          // Any row in a Start, Stop, Continue or Pause pending state sets busyMsg. Once set, it
          // stays set for the rest of the loop.
          switch (srvritem.Status)
          {
            case ServiceControllerStatus.StartPending:
            case ServiceControllerStatus.StopPending:
            case ServiceControllerStatus.ContinuePending:
            case ServiceControllerStatus.PausePending:
              busyMsg = true;
              break;
          }
          this.Dispatcher.Invoke(new AddToServerCollectionDelegate(AddToServerCollection), srvritem);
        }
        // With one pending service the timer fires one second later and refreshes again. Each
        // refresh re-arms it until no listed service is pending, then disables it.
        if (busyMsg)
        {
          StatusTimer.Interval = 1000;
          StatusTimer.Enabled = true;
        }
        else
        {
          StatusTimer.Enabled = false;
        }
        e.Result = true;

      }
      catch (Exception ex)
      {
        SchedMgrGlobals.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(tlEntry);
      }
    }

    /// <summary>
    /// Runs on the UI thread after the refresh. It probes the local scheduler service to choose
    /// between Install and Uninstall, updates Start, Stop and Pause, and always clears the progress
    /// text and the busy indicator.
    /// </summary>
    private void BackgroundRefreshList_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
    {
      try
      {
        if (e.Error == null)
        {
          try
          {
            ProgressMessage = MELRADEXBaseSource.MELRADEX_Msg(MELRADEXBaseSource.HostMessages.CheckingAdmmininstrator);
            // The controller is pointed at the local machine, because Install and Uninstall act
            // only there. This is also the target that EnableStartStop later reads
            // CanPauseAndContinue from.
            if (SchedCtl == null)
            {
              SchedCtl = new ServiceController();
            }
            SchedCtl.MachineName = SPIStdBaseWLib.MachineName.LocalMachine.ComputerNameUpper;
            SchedCtl.ServiceName = SchedMgrGlobals.g_ServiceName;
            // Reading this property queries the service, and ServiceController throws when the
            // service does not exist. That exception is what selects the not-installed branch
            // below.
            if (SchedCtl.CanPauseAndContinue)
            {
              cmdPause.Visibility = Visibility.Visible;
            }
            else
            {
              cmdPause.Visibility = Visibility.Collapsed;

            }

            cmdInstall.IsEnabled = false;
            cmdUninstall.IsEnabled = true;


          }
          catch (Exception)
          {

            // The local service could not be queried, so it is treated as not installed: Install
            // is enabled and Uninstall is disabled.
            cmdInstall.IsEnabled = true;
            cmdUninstall.IsEnabled = false;
          }
          // Runs after Install and Uninstall are set, because SchedCtl now targets the local
          // machine.
          EnableStartStop();
        }
      }
      catch (Exception ex)
      {
        SchedMgrGlobals.g_WPFThemes.DebugNotify(ex);
      }
      finally
      {
        // This runs even when the worker reported an error, so the busy indicator never stays on
        // after a refresh.
        ProgressMessage = "";
        BusyIndicator.IsBusy = false;
      }


    }

    /// <summary>
    /// Runs the service uninstaller against the scheduler executable and then checks whether the
    /// service still exists. e.Result becomes true only when the whole sequence, including the
    /// database update, finishes without an exception.
    /// </summary>
    private void BackgroundUninstallScheduler_DoWork(object sender, DoWorkEventArgs e)
    {

      int tlEntry = 0;

      e.Result = false;

      try
      {
        tlEntry = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.BackgroundUninstallScheduler_DoWork", MELRADEXBase.EnterExitTraceLevels.Methods);


        AssemblyInstaller MyInstaller = new AssemblyInstaller();

        Hashtable MyHashTable = new Hashtable();

        // The executable is expected in the application folder. AppPath is joined directly, so it
        // must end with a path separator.
        MyInstaller.Path = MELRADEXBaseSource.AppPath + "SyncScheduler.exe";
        // The install path, by contrast, uses a new context; here the context is built explicitly
        // on the next lines.
        MyInstaller.UseNewContext = false;


        // Actually set the Context for the install
        MyInstaller.Context = new InstallContext();

        MyHashTable.Clear();
        MyInstaller.Uninstall(MyHashTable);

        // After the uninstall the service is probed again. A readable Status means the service is
        // still registered, so the in-use message is shown and the server record is left alone.
        try
        {
          SchedCtl = new ServiceController();
          SchedCtl.MachineName = SPIStdBaseWLib.MachineName.LocalMachine.ComputerNameUpper;
          SchedCtl.ServiceName = SchedMgrGlobals.g_ServiceName;

          // The value is not used; only whether reading it throws matters.
          ServiceControllerStatus SchedStatus = SchedCtl.Status;

          DispatchAlertMsg(MELRADEXBaseSource.MELRADEX_Msg(MELRADEXBaseSource.HostMessages.H_REMOVE_FAILED_SERVICE_IN_USE));
        }
        catch (Exception)
        {
          // Reaching here means the status query failed and the service is gone. The local server
          // record is then marked as having no scheduler and saved.
          DispatchAlertMsg(string.Format(MELRADEXBaseSource.MELRADEX_Msg(MELRADEXBaseSource.HostMessages.H_REMOVE_FAILED_SHOW_MSG), SPIStdBaseWLib.MachineName.LocalMachine.ComputerName));
          QuaroTo.MELRADEXServerItem ServerSelect;
          ServerSelect = SchedMgrGlobals.ServerSet.FindServerByName(SPIStdBaseWLib.MachineName.LocalMachine.ComputerNameUpper);
          // The local record is looked up by its upper-case computer name. A missing record is an
          // error that the outer catch reports, and e.Result stays false.
          if (ServerSelect == null)
          {
            throw new ApplicationException("Server record was not found. ");
          }
          ServerSelect.HasScheduler = false;
          SchedMgrGlobals.ServerSet.UpdateDatabase();
        }


        e.Result = true;
      }
      catch (Exception ex)
      {
        SchedMgrGlobals.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(tlEntry);
      }
    }

    /// <summary>
    /// Runs on the UI thread. On success it flips Install and Uninstall and refreshes, and the
    /// refresh then clears the busy indicator. Otherwise it clears the busy indicator itself.
    /// </summary>
    private void BackgroundUninstallScheduler_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
    {
      Int32 tlEntry = 0;
      try
      {
        tlEntry = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.BackgroundUninstallScheduler_RunWorkerCompleted", LandaRia.MELRADEXBase.EnterExitTraceLevels.Methods);

        // Both the worker's error and its result are checked, because DoWork catches most
        // exceptions itself and only leaves e.Result false.
        if (e.Error == null && Convert.ToBoolean(e.Result))
        {
          cmdInstall.IsEnabled = true;
          cmdUninstall.IsEnabled = false;
          RefreshServerList();
        }
        else
        {
          BusyIndicator.IsBusy = false;
        }

      }

      catch (Exception ex)
      {
        SchedMgrGlobals.g_WPFThemes.DebugNotify(ex);
        BusyIndicator.IsBusy = false;
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(tlEntry);
      }
    }
    /// <summary>
    /// Installs and commits the scheduler service with the command line built in
    /// InstallScheduler_Click. It then requires the new service to report Stopped before it marks
    /// the local server as having a scheduler. Only that path sets e.Result to true.
    /// </summary>
    private void BackgroundInstallScheduler_DoWork(object sender, DoWorkEventArgs e)
    {

      Int32 tlEntry = 0;
      e.Result = false;
      try
      {
        tlEntry = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.cmdInstall_Click", LandaRia.MELRADEXBase.EnterExitTraceLevels.Methods);


        AssemblyInstaller MyInstaller = new AssemblyInstaller();

        Hashtable MyHashTable = new Hashtable();

        MyInstaller.Path = MELRADEXBaseSource.AppPath + "SyncScheduler.exe";
        // e.Argument is the string array passed to RunWorkerAsync, carrying the log file option
        // and the service account.
        MyInstaller.CommandLine = (string[])e.Argument;
        MyInstaller.UseNewContext = true;


        MyHashTable.Clear();

        // Install and Commit share the same state table, which the installer fills during Install
        // and reads back during Commit.
        MyInstaller.Install(MyHashTable);
        MyInstaller.Commit(MyHashTable);

        // Cleared so the status helper, which receives it by ref, works with a controller for the
        // local machine and not the one left from an earlier step.
        SchedCtl = null;


        // A freshly installed service is expected to be Stopped. Any other status, including one
        // the helper cannot read, takes the failure message branch and leaves the database
        // unchanged.
        if (SchedMgrGlobals.SchedulerStatus(SPIStdBaseWLib.MachineName.LocalMachine.ComputerNameUpper, ref SchedCtl) == ServiceControllerStatus.Stopped)
        {

          QuaroTo.MELRADEXServerItem ServerSelect;

          ServerSelect = SchedMgrGlobals.ServerSet.FindServerByName(SPIStdBaseWLib.MachineName.LocalMachine.ComputerNameUpper);
          if (ServerSelect == null)
          {
            throw new ApplicationException("Server record was not found. ");
          }
          ServerSelect.HasScheduler = true;
          SchedMgrGlobals.ServerSet.UpdateDatabase();



          DispatchAlertMsg(string.Format(MELRADEXBaseSource.MELRADEX_Msg(MELRADEXBaseSource.HostMessages.H_SCHED_INSTALLED), SPIStdBaseWLib.MachineName.LocalMachine.ComputerName));
          e.Result = true;
        }
        else
        {
          // The message joins several stored texts, a blank line and the last recorded error
          // description.
          DispatchAlertMsg(MELRADEXBaseSource.MELRADEX_Msg(MELRADEXBaseSource.HostMessages.H_SCHED_NOT_INSTALLED) + MELRADEXBaseSource.MELRADEX_Msg(MELRADEXBaseSource.HostMessages.H_INSTALLED_BUT_NOT_RUNNING)
            + MELRADEXBaseSource.MELRADEX_Msg(MELRADEXBaseSource.HostMessages.H_PLEASE_CONTACT_SIS) + MELRADEXBaseSource.MELRADEX_Msg(MELRADEXBaseSource.HostMessages.H_UNCERTAIN_PROBLEM) + Environment.NewLine
                + Environment.NewLine + MELRADEXBaseSource.cMELRADEX.MELRADEXErr_Description);
        }




      }
      catch (System.ComponentModel.Win32Exception)
      {
        // A Win32Exception from the installer is reported, then rethrown. The worker then
        // completes with e.Error set, which makes the completion handler clear the busy indicator;
        // other exceptions only leave e.Result false.
        DispatchAlertMsg(MELRADEXBaseSource.MELRADEX_Msg(MELRADEXBaseSource.HostMessages.H_SCHED_NOT_INSTALLED) + MELRADEXBaseSource.MELRADEX_Msg(MELRADEXBaseSource.HostMessages.INSTALLATION_ABORTED)
            + MELRADEXBaseSource.MELRADEX_Msg(MELRADEXBaseSource.HostMessages.H_PLEASE_CONTACT_SIS) + MELRADEXBaseSource.MELRADEX_Msg(MELRADEXBaseSource.HostMessages.H_UNCERTAIN_PROBLEM) + Environment.NewLine
                + Environment.NewLine + MELRADEXBaseSource.cMELRADEX.MELRADEXErr_Description);
        throw;
      }
      catch (Exception ex)
      {
        SchedMgrGlobals.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(tlEntry);
      }
    }

    /// <summary>
    /// Runs on the UI thread after the install. On success it makes sure the scheduler has a
    /// database definition file and then refreshes; on failure it just clears the busy indicator.
    /// </summary>
    private void BackgroundInstallScheduler_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
    {
      Int32 tlEntry = 0;
      try
      {
        tlEntry = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.BackgroundInstallScheduler_RunWorkerCompleted", LandaRia.MELRADEXBase.EnterExitTraceLevels.Methods);

        if (e.Error == null && Convert.ToBoolean(e.Result))
        {
          cmdInstall.IsEnabled = false;
          cmdUninstall.IsEnabled = true;
          // The standard file is copied only when the scheduler's file is missing, and without
          // overwrite, so an existing definition is kept. If neither file exists, an error is
          // written to the event log.
          if (!System.IO.File.Exists(SchedMgrGlobals.cSyncDBAccess.DBInfoFolder + SchedMgrGlobals.cSyncDBAccess.DBInfoFileName))
          {
            string DBInfoFileName = SchedMgrGlobals.cSyncDBAccess.DBInfoFolder + SchedMgrGlobals.cSyncDBAccess.DBInfoFileNameStandard;
            if (System.IO.File.Exists(DBInfoFileName))
            {
              System.IO.File.Copy(DBInfoFileName, SchedMgrGlobals.cSyncDBAccess.DBInfoFolder + SchedMgrGlobals.cSyncDBAccess.DBInfoFileName);
            }
            else
            {
              SchedMgrGlobals.cSPIW.SPI_LogEvent("No database definition was found for the Scheduler. ", EventLogEntryType.Error);
            }
          }

          RefreshServerList();
        }
        else
        {
          BusyIndicator.IsBusy = false;
        }

      }

      catch (Exception ex)
      {
        SchedMgrGlobals.g_WPFThemes.DebugNotify(ex);
        BusyIndicator.IsBusy = false;
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(tlEntry);
      }
    }
    /// <summary>
    /// Blocks the calling thread until the UI thread has stored the text. A worker that sets
    /// ProgressMessage twice therefore shows each value in order.
    /// </summary>
    private void UpdateProgressMessage(string msg)
    {

      this.Dispatcher.Invoke(DispatcherPriority.Normal, new SetProgressDelegate(SetProgressMessage), msg);

    }
    private delegate void SetProgressDelegate(string msg);
    /// <summary>
    /// Null and empty input both become "", so bindings never receive null. The change is announced
    /// through PropertyChanged, and the BusyIndicator's data context, which is this window, picks
    /// it up.
    /// </summary>
    private void SetProgressMessage(string msg)
    {
      string checkedMsg = msg;
      if (msg == null)
        checkedMsg = string.Empty;


      if (checkedMsg.Length == 0)
        m_ProgressMessage = "";
      else
        m_ProgressMessage = msg;

      if (PropertyChanged != null)
      {
        PropertyChanged(this, new PropertyChangedEventArgs("ProgressMessage"));
      }
    }

    /// <summary>
    /// The same marshalling as UpdateProgressMessage, applied to the busy text.
    /// </summary>
    private void UpdateBusyMessage(string msg)
    {
      this.Dispatcher.Invoke(DispatcherPriority.Normal, new SetBusyMessageDelegate(SetBusyMessage), msg);

    }
    private delegate void SetBusyMessageDelegate(string msg);
    private void SetBusyMessage(string msg)
    {
      m_BusyMessage = msg;
      if (PropertyChanged != null)
      {
        PropertyChanged(this, new PropertyChangedEventArgs("BusyMessage"));
      }
    }


    /// <summary>
    /// Alerts can come from both the UI thread and worker threads. The UI thread shows them
    /// directly, because Invoke from the dispatcher's own thread is unnecessary. A worker waits
    /// until the user has seen the alert before it continues.
    /// </summary>
    private void DispatchAlertMsg(string Message)
    {

      if (System.Threading.Thread.CurrentThread == this.Dispatcher.Thread)
      {
        DisplayAlert(Message);
      }
      else
      {
        this.Dispatcher.Invoke(DispatcherPriority.Normal, new DisplayAlertDelegate(DisplayAlert), Message);
      }

    }
    private delegate void DisplayAlertDelegate(string Message);
    private void DisplayAlert(string Message)
    {

      SchedMgrGlobals.g_WPFThemes.DisplayAlert(Message, this);

    }

    private string m_BusyMessage = "Loading ...";
    private string m_ProgressMessage = "";

    /// <summary>
    /// Starts the log and applies the theme, then runs the application initialization. If that
    /// fails, the window closes. If it succeeds, the method builds the service set and the global
    /// server set, binds the list to the collection and starts the first refresh.
    /// </summary>
    private void SyncSchedMgr_Loaded(object sender, RoutedEventArgs e)
    {

      AppInitializeSchedMgr tAppInit = new AppInitializeSchedMgr();

      Int32 tlEntry = 0;
      try
      {

        // Logging starts before the first Enter call, so this method's own trace is written.
        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.StartFileNameWithDate = false;
        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogFileNamePrefix = MELRADEXBaseSource.cMELRADEX.ProductTracePrefix + "SyncSchedMgr";
        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogStart();

        tlEntry = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.Form_Load", MELRADEXBase.EnterExitTraceLevels.Methods);

        SchedMgrGlobals.g_WPFThemes.SetWindowToTheme(this);

        SchedMgrGlobals.g_WPFThemes.SetPanelToTheme(panelPage, null, null, null, true);
        SchedMgrGlobals.g_WPFThemes.SetPanelToTheme(panelBusy, null, null, null, true);

        BusyIndicator.DataContext = this;
        ValriRiaLib.ValriRia mValriRia = new ValriRiaLib.ValriRia(MELRADEXBaseSource.cMELRADEX);

        // A false result closes the window before any server data or timer is created.
        Boolean InitResult = tAppInit.AppInit();
        tAppInit = null;

        this.Icon = (ImageSource)Application.Current.Resources["SureSyncIcon"];

        if (InitResult)
        {
          // Assigning through the property attaches StatusTimer_Elapsed. The timer stays disabled
          // until a refresh finds a pending service.
          StatusTimer = new System.Timers.Timer();
          // One tick per arming; the refresh worker decides each time whether to arm it again.
          StatusTimer.AutoReset = false;

          BusyIndicator.IsBusy = true;
          ServiceSet = new SPIComServiceSetLib.ComServiceSet(MELRADEXBaseSource.cMELRADEX, mValriRia);
          SchedMgrGlobals.ServerSet = new QuaroTo.MELRADEXServerSet(MELRADEXBaseSource.cMELRADEX, ServiceSet, cSyncStaticDataApp: SchedMgrGlobals.cSyncDBAccess);
          SchedMgrGlobals.ServerSet.InitializeFromDatabase();
          StatusServer = ServiceSet.LocalServiceItem;


          // The list reads through this view source, which wraps m_SchedCollection. The worker
          // therefore fills the same collection instance on every refresh instead of swapping it.
          CollectionViewSource collectionViewSource = (CollectionViewSource)this.Resources["ServerListCollection"];
          collectionViewSource.Source = this.m_SchedCollection;



          RefreshServerList();

          // This warning is shown while the first refresh is still running in the background.
          if (SchedMgrGlobals.SchedulerConfigDiffers)
          {

            SchedMgrGlobals.g_WPFThemes.DisplayAlert("Caution: The database being used for the Scheduler is not the current machine referenced by the Desktop program. ");
          }
        }
        else
        {
          Close();
        }
      }
      catch (Exception ex)
      {
        SchedMgrGlobals.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(tlEntry);
      }

    }



    private void SyncSchedMgr_SizeChanged(object sender, SizeChangedEventArgs e)
    {
      GalbeTec.WPFScreen.FitOntoScreen(this, e);
    }
    /// <summary>
    /// Makes sure the scheduler's database file points at the same SQL server, failover partner and
    /// database as the current database settings. It reloads the server set first, then compares
    /// the first row of the scheduler's file. Exceptions are logged and rethrown to the caller.
    /// </summary>
    private void CheckSchedulerDBChange()
    {
      Int32 tlEntry = 0;
      try
      {
        tlEntry = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("MainWindow.CheckSchedulerDBChange", LandaRia.MELRADEXBase.EnterExitTraceLevels.Methods);


        // The reload is needed because a scheduler may have just been added, and
        // LocalServer.HasScheduler decides whether the file is checked at all.
        SchedMgrGlobals.ServerSet.InitializeFromDatabase();

        Boolean UpdateSchedFile = false;
        string ScheduleFileName = MELRADEXBaseSource.cMELRADEX.SharedDataFolderForProductVersion + SchedMgrGlobals.cSyncDBAccess.DBInfoFileNameScheduler;

        if (SchedMgrGlobals.ServerSet.LocalServer != null && SchedMgrGlobals.ServerSet.LocalServer.HasScheduler)
        {
          string SQLName = "";
          string FailoverPartner = "";
          string DatabaseName = "";

          // A missing file leaves all three names empty, and the empty database name below then
          // forces the copy.
          if (System.IO.File.Exists(ScheduleFileName))
          {


            // read the xml file from the scheduler.dbc 
            SyncSQLDBLib.SureSyncDBConfig SSDBConfig = new SureSyncDBConfig();
            SSDBConfig.EnforceConstraints = false;
            SSDBConfig.Clear();

            SSDBConfig.ReadXml(ScheduleFileName, XmlReadMode.Auto);
            // Rows without a Flags value are given 0 before changes are accepted and constraints
            // are turned back on.
            foreach (SyncSQLDBLib.SureSyncDBConfig.DBConfigRow rw in SSDBConfig.DBConfig)
            {
              if (rw.IsFlagsNull())
              {
                rw.Flags = 0;

              }
            }
            SSDBConfig.AcceptChanges();
            SSDBConfig.EnforceConstraints = true;

            // Only the first row is compared; any further rows are ignored.
            if (SSDBConfig.DBConfig.Count > 0)
            {
              SureSyncDBConfig.DBConfigRow DBRow = SSDBConfig.DBConfig[0];

              SQLName = DBRow.SQLInstanceName;
              DatabaseName = DBRow.DatabaseName;
              _ = DBRow.Register1;
              _ = DBRow.Register2;
              FailoverPartner = DBRow.FailoverPartner;
            }
          }

          // The names are compared without regard to case. For example, "SRV\SQL" against
          // "srv\sql" matches, while a different database name or failover partner forces the copy
          // and an alert.
          if ((DatabaseName ?? "") == string.Empty || DatabaseName.ToLower() != SchedMgrGlobals.cSyncDBAccess.SQLDatabaseName.ToLower() || SQLName.ToLower() != SchedMgrGlobals.cSyncDBAccess.SQLServerName.ToLower() || FailoverPartner.ToLower() != SchedMgrGlobals.cSyncDBAccess.SQLFailoverPartner.ToLower())
          {
            UpdateSchedFile = true;
            SchedMgrGlobals.g_WPFThemes.DisplayAlert("Your Scheduler Service has been modified to reference your current database. ");
          }
        }

        if (UpdateSchedFile)
        {

          System.IO.File.Copy(MELRADEXBaseSource.cMELRADEX.SharedDataFolderForProductVersion + SchedMgrGlobals.cSyncDBAccess.DBInfoFileNameStandard, ScheduleFileName, true);

        }
      }
      catch (Exception ex)
      {
        MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
        // Rethrown so that Add_Click's outer catch reports it; its finally still runs the refresh.
        throw;
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(tlEntry);
      }

    }

    #region "Event Subscription"
    /// <summary>
    /// Guards SubscribeToEvents so that calling it again cannot attach the Closing, Loaded and
    /// SizeChanged handlers twice.
    /// </summary>
    private bool EventsSubscribed = false;
    private void SubscribeToEvents()
    {
      if (this.EventsSubscribed)
      {
        return;
      }
      this.EventsSubscribed = true;
      this.Closing += SyncSchedMgr_Closing;
      this.Loaded += SyncSchedMgr_Loaded;
      this.SizeChanged += SyncSchedMgr_SizeChanged;


    }
    #endregion
  }
}
