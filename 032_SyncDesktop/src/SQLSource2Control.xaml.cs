/*
 * Code-behind for a WPF control that edits the SQL source root path of the DesktopJobItem held in
 * DataContext. The browse commands copy root-path and server values into locals, pass them by ref
 * to a BrowseFolderForm dialog, and write the results back. The password box and the stored
 * SqlPassword are kept in step through SPICrypto.Symmetric TranslateTo and TranslateFrom with
 * argument 2. The IgnorePasswordChange flag stops code-driven password updates from being stored
 * again. Database names are enumerated on long-running background tasks, and opening the dropdown
 * does this at most once a minute.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

using System.Threading.Tasks;

using SPICryptoLib;
using LandaRia;
using ElvaVo;
using GalbeTec;

using QuaroTo;

namespace SyncDesktop
{
  /// <summary>
  /// Interaction logic for SQLSource2Control.xaml
  /// </summary>
  public partial class SQLSource2Control : UserControl
  {
    private const string ModuleName = nameof(SQLSource2Control);

    /// <summary>
    /// When true, the alert shown on a server change is suppressed.
    /// </summary>
    private bool m_RunningAsWizard;
    private bool m_ControlLoaded = false;
    /// <summary>
    /// Set just before code assigns the password box, because that assignment raises
    /// PasswordChanged, and reset in finally blocks. While it is set, the handler does not store
    /// the box text into SqlPassword.
    /// </summary>
    private bool IgnorePasswordChange;


    public SQLSource2Control(bool RunningAsWizard=false)
    {
      InitializeComponent();
      m_RunningAsWizard = RunningAsWizard;

      // Runs after InitializeComponent because the handlers attach to named child controls created
      // there.
      SubscribeToEvents();
    }

    private void BrowseFolders_Executed(object sender, ExecutedRoutedEventArgs e)
    {   
      // The id from MELRADEXEnter is passed to MELRADEXExit in finally, so every exit path closes
      // the entry.
      int EnterId = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter(nameof(SQLSource2Control) + "." + nameof(BrowseFolders_Executed));

      try {
        BrowseFolderForm cWindow = new BrowseFolderForm();
        cWindow.Owner = System.Windows.Application.Current.MainWindow;

        RootPathItem cRoot = ((DesktopJobItem)this.DataContext).SourceSQLRootPath; 

        // Properties cannot be passed by ref, so each value goes into a local for the dialog and
        // is copied back afterwards.
        MELRADEXServerItem cServer = Globals.ServerSet[cRoot.ServerId];  //need local copy cuz its passed byRef
        int AgentId = cRoot.AgentId;
        int ServerId = cRoot.ServerId;
        string Reg1 = cServer.AgentReg1;
        string Reg2 = cServer.AgentReg2;
        string PathStem = cRoot.ObjectName;

        // Both branches copy back the same values, so whatever the dialog left in the locals is
        // stored whether it returned true or false.
        if (cWindow.GetFolder(ref AgentId, ref ServerId, ref Reg1, ref Reg2, ref PathStem, getFiles:true, getDirectories:true, UPAFolderSimple:false))
        {
          cRoot.ObjectName = PathStem;
          cServer.AgentReg2 = Reg2;
          cServer.AgentReg1 = Reg1;
          cRoot.ServerId = ServerId;
          cRoot.AgentId = AgentId;
        } else {
          cRoot.ObjectName = PathStem;
          cServer.AgentReg2 = Reg2;
          cServer.AgentReg1 = Reg1;
          cRoot.ServerId = ServerId;
          cRoot.AgentId = AgentId;
        }
      }
      catch (Exception Exception) {
        Globals.g_WPFThemes.DebugNotify(Exception, this);
      }
      finally {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(EnterId);
      }

    }

    private void BrowseSQLServers_Executed(object sender, ExecutedRoutedEventArgs e)
    {   
      int EnterId = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter(nameof(SQLSource2Control) + "." + nameof(BrowseSQLServers_Executed));

      try {
        BrowseFolderForm cWindow = new BrowseFolderForm();
        cWindow.Owner = System.Windows.Application.Current.MainWindow;

        RootPathItem cRoot = ((DesktopJobItem)this.DataContext).SourceSQLRootPath;
        string Password = "";
        string User = "";
        MELRADEXServerItem cServer = Globals.ServerSet[cRoot.ServerId];  //need local copy cuz its passed byRef
        int AgentId = cRoot.AgentId;
        int ServerId = cRoot.ServerId;
        string SqlServerName = cRoot.SqlServerName;
        string ServerReg1 = cServer.AgentReg1;
        string ServerReg2 = cServer.AgentReg2;
        MELRADEXEnums.SQL_DBAuthenticationCodes Auth = cRoot.SqlAuthorizationType;

        // On success, the authentication type and server registration values are stored first;
        // server, agent, name and credentials are then handled below.
        if (cWindow.GetSqlServer(ref ServerReg1, ref ServerReg2, ref Auth, ref User, ref Password, ref SqlServerName, ref AgentId, ref ServerId, false)) {
          cRoot.SqlAuthorizationType = Auth;
          cServer.AgentReg2 = ServerReg2;
          cServer.AgentReg1= ServerReg1;

          // Changing the server or agent clears the database name and object path, since they
          // refer to the previous server. A ServerId of 0 marks a new job, so only the ids are set
          // and no alert is shown.
          if (ServerId != cRoot.ServerId || AgentId != cRoot.AgentId) {  //if different server changed need to clear path stem and sql dbname
            if (cRoot.ServerId != 0) {  //dont show message for new job, that would biug me already
              if (!m_RunningAsWizard) {
                Globals.g_WPFThemes.DisplayAlert(MELRADEXBaseSource.MELRADEX_Msg(6264) +
                  MELRADEXBaseSource.MELRADEX_Msg(6265), this);
                }

              cRoot.AgentId = AgentId;
              cRoot.ServerId = ServerId;
              cRoot.SqlDbName = "";
              cRoot.ObjectName = "";
            } else { //new job
              cRoot.AgentId = AgentId;
              cRoot.ServerId = ServerId;
            }
          }

          cRoot.SqlServerName = SqlServerName;
          // Windows authentication blanks both credential boxes. Otherwise, the user name is
          // decoded with argument 1 and the password with 2 for display, and the password is
          // stored in the form the dialog returned.
          if (cRoot.SqlAuthorizationType == MELRADEXEnums.SQL_DBAuthenticationCodes.Windows) {
            this.txtSourceUserName.CurrentText = "";
            IgnorePasswordChange = true;
            this.txtSourcePassword.Password = "";
          } else {
            this.txtSourceUserName.CurrentText = SPICrypto.Symmetric.TranslateFrom(User, 1);
            IgnorePasswordChange = true;
            this.txtSourcePassword.Password = SPICrypto.Symmetric.TranslateFrom(Password, 2);
            cRoot.SqlPassword = Password;
          }
        } else {
          cRoot.SqlAuthorizationType = Auth;
          cServer.AgentReg2 = ServerReg2;
          cServer.AgentReg1= ServerReg1;
        }
      }
      catch (Exception Exception) {
        Globals.g_WPFThemes.DebugNotify(Exception, this);

      }
      finally {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(EnterId);
        // Reset here so a failure while the password box was being set cannot leave later user
        // edits ignored.
        IgnorePasswordChange = false;
      }
    }

    private void EnumerateSQLServerDbs_Executed(object sender, ExecutedRoutedEventArgs e)
    {
      try { 
        if (this.DataContext == null) return;

        DesktopJobItem cJob = (DesktopJobItem)this.DataContext;
        RootPathItem RootPath = cJob.SourceSQLRootPath;

        // Enumeration runs on a long-running task so the UI thread is not blocked; the catch only
        // covers the cast and the task start.
        Task.Factory.StartNew(() => {
          RootPath.EnumerateSQLServerDbs();
        }, TaskCreationOptions.LongRunning);
      }
      catch (Exception Exception) {
        Globals.g_WPFThemes.DebugNotify(Exception, this);
      }
    }

    private void SQLRestoreWindow_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
    {
      try {
        if (e.NewValue == null) return;
        if (this.DataContext == null) return;
        
        // Any other DataContext type leaves the password box unchanged.
        if (this.DataContext is DesktopJobItem) {
          RootPathItem cRoot = ((DesktopJobItem)this.DataContext).SourceSQLRootPath;
          if (cRoot == null) return;

          // Loading the decoded password must not trigger the change handler, which would encode
          // it and write it straight back.
          IgnorePasswordChange = true;
          txtSourcePassword.Password=SPICrypto.Symmetric.TranslateFrom(cRoot.SqlPassword, 2);
        }

      }
      catch (Exception Exception) {
        Globals.g_WPFThemes.DebugNotify(Exception, this);
      }
      finally {
        IgnorePasswordChange = false;
      }
    }

    private void txtPassword_PasswordChanged(object sender, RoutedEventArgs e)
    {
      try {
        if (IgnorePasswordChange) return;
        
        // The stored value is the trimmed box text, encoded with argument 2, matching the decode
        // done on load. Marking the event handled stops it bubbling further.
        if (e.OriginalSource is PasswordBox)
        {
          ((DesktopJobItem)this.DataContext).SourceSQLRootPath.SqlPassword=
            SPICrypto.Symmetric.TranslateTo(txtSourcePassword.Password.Trim(), 2);
          e.Handled = true;
        }

      }
      catch (Exception Exception) {
        Globals.g_WPFThemes.DebugNotify(Exception, this);
      }
    }

    private void SQlSourceControl_Loaded(object sender, RoutedEventArgs e)
    {
      // Loaded can fire more than once for the same control, so theming is applied only the first
      // time.
      if (!m_ControlLoaded) {
        Globals.g_WPFThemes.SetControlToTheme(this);  //this will set the background for all child controls
        Globals.g_WPFThemes.SetPanelToTheme(panelPage, null, null, null, true, true, false);

        m_ControlLoaded = true;
      }
    }

    bool EventsSubscribed = false;
    private void SubscribeToEvents()
    {
      // Guards against attaching every handler a second time, which would make each event run
      // twice.
      if (EventsSubscribed) return;  //only subscribe once
      EventsSubscribed = true;

      this.DataContextChanged += new DependencyPropertyChangedEventHandler(SQLRestoreWindow_DataContextChanged);

      txtSourcePassword.PasswordChanged += new RoutedEventHandler(txtPassword_PasswordChanged);

      this.Loaded += new RoutedEventHandler(SQlSourceControl_Loaded);
      comboSouceDatabase.DropDownOpened += new EventHandler(comboSouceDatabase_DropDownOpened);    }

    private void comboSouceDatabase_DropDownOpened(object sender, EventArgs e)
    {
      try {
        DesktopJobItem cJob = (DesktopJobItem)this.DataContext;

        RootPathItem RootPath = cJob.SourceSQLRootPath;
        // DBDateZero means no refresh has been recorded yet, so enumeration starts. The window is
        // measured against UtcNow: a refresh 40 seconds ago gives a time 20 seconds in the future
        // and returns, while one 61 seconds ago re-enumerates.
        if (RootPath.LastSQLDbRefresh != MELRADEXBase.DBDateZero) {
          if (RootPath.LastSQLDbRefresh.AddMinutes(1) > DateTime.UtcNow) {  //refresh occures every minute
            return;  //we only want to load db names once a minute, clicking the down arrow multiple times only loads once if inside that time window
          }
        }

        Task.Factory.StartNew(() => {
          RootPath.EnumerateSQLServerDbs();
        }, TaskCreationOptions.LongRunning);

      }
      catch (Exception Exception) {
        Globals.g_WPFThemes.DebugNotify(Exception, this);
      }
    }
  }
}
