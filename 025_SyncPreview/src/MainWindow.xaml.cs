using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data.OleDb;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

using Telerik.Windows;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;

using LandaRia;
using SPIStdBaseWLib;
using ElvaVo;
using GalbeTec;
using VelvaTec;
using WelreRix;
using SyncSQLDBLib;
using ZendaTec;
using System.Text;
using System.IO;
using System.Data;
using System.Data.Entity;


namespace SyncPreview
{
  //------------------------------------------------------------------------
  //
  //------------------------------------------------------------------------
  public partial class MainWindow : RadRibbonWindow, INotifyPropertyChanged
  {
    //------------------------------------------------------------------------
    // Local Objects
    //------------------------------------------------------------------------
    private int PreviewEventId { get; set; }

    /// <summary>
    /// Status text object that is the DataContext of both the status bar and the busy indicator. It
    /// is created in SyncPreview_Loaded, so methods that write to it, such as BuildFileList and
    /// ProcessOverrideRequest, assume the window has already loaded.
    /// </summary>
    internal StatusBarMsg cStatusBarMsg;
    /// <summary>
    /// Tree node last chosen in NodesTree_SelectionChanged. ProcessReturnedBrowseInfo compares it
    /// with a browse reply to decide whether the grid shows the browsed folder, and the filter
    /// drop-down uses it to rebuild the list. ProcessOverrideRequest and OverrideFolder declare a
    /// local or a parameter with the same name, which hides this field inside them.
    /// </summary>
    internal TreeNodeItem SelectedFolder;
    /// <summary>
    /// How OverrideFolder treats folders during a recursive override. With Unknown the folder is
    /// processed, and for a subfolder the options dialog runs first. AskUser asks about each
    /// folder, ProcessAll processes every folder, and DontProcess skips folders and so stops the
    /// descent into children.
    /// </summary>
    public enum SubFolderMethods
    {
      Unknown = 0,
      DontProcess,
      ProcessAll,
      AskUser
    }

    /// <summary>
    /// Root paths of the current relation, each with a checked flag. BuildFileList keeps a row only
    /// if some checked entry matches one of the row's four root ids. BuildFilterPathsColl clears
    /// and refills this same instance, so the list box bound to it keeps working.
    /// </summary>
    internal ObservableCollection<RootPathItem> FilterPathList;
    /// <summary>
    /// Source root chosen for an override, or Guid.Empty for none. OverrideFile and OverrideFolder
    /// copy it into SourceRootId of every row they rewrite, and OverrideFile also uses it to find
    /// the row whose file data becomes the new source data.
    /// </summary>
    internal Guid OverrideSourcePathId;
    /// <summary>
    /// Name of the relation whose roots are in the path filter. BuildFilterPathsColl sets it
    /// together with SelectedRelationId and shows it above the path list.
    /// </summary>
    internal string SelectedRelation = "";
    internal string SelectedRelationId = "";
    /// <summary>
    /// Destination roots that an override applies to. For each id, one Preview row is reused or
    /// created. ProcessOverrideRequest fills the list when no path dialog is used, and OverrideFile
    /// replaces it with every root of the file's relation for Undo.
    /// </summary>
    internal List<Guid> OverrideDestRootIds = new List<Guid>();

    /// <summary>
    /// The collection currently bound to FileGrid. It is kept so that ProcessReturnedBrowseInfo can
    /// add items or path entries to what the user sees without running a new query.
    /// </summary>
    private ObservableCollection<FilePreviewItem> m_CurrentFileGridObjects;
    /// <summary>
    /// Backing store of NodesCollection. BuildTreeView fills it with one node per top-level folder
    /// of each relation.
    /// </summary>
    private ObservableCollection<TreeNodeItem> m_TreeNodeCollection = new ObservableCollection<TreeNodeItem>();

    private int m_NumFiles;
    private long m_NumBytesToCopy;

    private OleDbConnection m_jetConnection;
    private OleDbCommand m_jetCommand;
    private OleDbDataReader m_jetReader;
    private int m_CurReaderPos;

    private const string ModuleName = "PreviewForm";

    /// <summary>
    /// Set at the start of SyncPreview_Closed. SendCancelJob then does not close the window a
    /// second time and shows its alert without an owner.
    /// </summary>
    private bool m_Unloading;
    /// <summary>
    /// Set once SendRunFromPreview has started the status program. The Closed handler then skips
    /// sending a cancel for the job.
    /// </summary>
    private bool m_SyncFired;
    /// <summary>
    /// Copied from the folders checkbox by AddPreviewFilter and read afterward by BuildFileList, so
    /// it reflects the checkbox at the time the last query was built.
    /// </summary>
    private bool m_DisplayFolders;
    /// <summary>
    /// Set by any filter checkbox change and cleared when the filter command runs with its
    /// drop-down shut. btnFilterItemsDropDown_Closed rebuilds the list only when it is set.
    /// </summary>
    private bool m_FilterItemsChanged;

    //set this value prior to opening the help
    internal string m_HelpTopicId = "0";
    /// <summary>
    /// Subfolder choice shared by one tree override. ProcessOverrideRequest resets it to Unknown
    /// before its folder loop, and every recursive OverrideFolder call reads it and may change it
    /// to ProcessAll or DontProcess.
    /// </summary>
    internal SubFolderMethods m_SubMethod;

    private int m_MaxQuerySize = 5000;

    private bool m_RunningArchive;
    private bool m_RunningRestore;

    /// <summary>
    /// Guards SubscribeToEvents so that calling it more than once does not attach the window
    /// handlers twice.
    /// </summary>
    private bool EventsSubscribed;

    // --------------------------------------------------------------------- 
    //
    // ---------------------------------------------------------------------
    internal void SetBusyIndicator(bool IsBusy, bool ExpandTreeRoot)
    {
      // Calls the worker directly on the UI thread and otherwise blocks in Dispatcher.Invoke, so
      // worker-thread callers can toggle the indicator. The worker reaches the controls through
      // GlobalsPreview.cSyncPreview, which is set in SyncPreview_Loaded.
      if (Thread.CurrentThread == Dispatcher.Thread)
      {
        _SetBusyIndicator(IsBusy, ExpandTreeRoot);
      }
      else
      {
        Dispatcher.Invoke(() => _SetBusyIndicator(IsBusy, ExpandTreeRoot));
      }
    }

    private void _SetBusyIndicator(bool IsBusy, bool ExpandTreeRoot)
    {
      GlobalsPreview.cSyncPreview.BusyIndicator.IsBusy = IsBusy;
      // Makes WPF run the CanExecute handlers again at once. The filter commands are enabled only
      // while the indicator is not busy, so their state follows this change immediately.
      CommandManager.InvalidateRequerySuggested();
      if (ExpandTreeRoot)
      {
        if (GlobalsPreview.cSyncPreview.NodesTree.HasItems)
        {
          // Only the first top-level node is expanded. The null check skips the expansion when
          // that node has no generated container yet.
          RadTreeViewItem Item = NodesTree.ContainerFromItemRecursive(NodesTree.Items[0]);
          if (Item != null)
          {
            Item.IsExpanded = true;
          }
        }
      }
    }

    // --------------------------------------------------------------------- 
    //
    // ---------------------------------------------------------------------
    private void SetFileGridItemsSource(ObservableCollection<FilePreviewItem> NewData)
    {
      // Same thread routing as SetBusyIndicator, so BuildFileList can hand over its results from
      // whatever thread it is running on.
      if (Thread.CurrentThread == Dispatcher.Thread)
      {
        _SetFileGridItemsSource(NewData);
      }
      else
      {
        Dispatcher.Invoke(() => _SetFileGridItemsSource(NewData));
      }
    }

    private void _SetFileGridItemsSource(ObservableCollection<FilePreviewItem> NewData)
    {
      // Setting ItemsSource to null first makes the grid drop its old rows even when the same
      // collection is passed in again. The field is updated in between, so later browse merges go
      // into the collection that is actually bound.
      FileGrid.ItemsSource = null;
      m_CurrentFileGridObjects = NewData;
      FileGrid.ItemsSource = NewData;
    }

    //------------------------------------------------------------------------
    // 
    //------------------------------------------------------------------------
    #region constructor
    
    public MainWindow()
    {
      CommandBinding SPIHelpCommandBinding;

      // The logging and base objects are created before InitializeComponent, because the themes
      // object and all later handlers use them. The log started here is stopped in the finally
      // block of SyncPreview_Closed.
      MELRADEXBase.ProductIds SPIProductId = MELRADEXBase.ProductIds.SSProductCategory;

      MELRADEXBaseSource.cMELRADEX = new MELRADEXBase("SureSync", SPIProductId, MELRADEXBaseSource.MELRADEX_ProductVersion(),
                                       MELRADEXBaseSource.MELRADEX_AssemblyFileVersion(), true,
                                       MELRADEXBase.MELRADEXProgramIds.SyncRam);
      MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.StartFileNameWithDate = false;
      MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogFileNamePrefix = MELRADEXBaseSource.cMELRADEX.ProductTracePrefix + "SyncPreview";
      MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogStart(true, true, 1000);

      GlobalsPreview.cSPIW = new SPIBaseW(MELRADEXBaseSource.cMELRADEX);

      IOHelper.SetMELRADEXBase(MELRADEXBaseSource.cMELRADEX, GlobalsPreview.cSPIW);

      GlobalsPreview.g_WPFThemes = new WPFTheme(MELRADEXBaseSource.cMELRADEX, Application.Current);


      // Events are subscribed after InitializeComponent because SubscribeToEvents attaches to
      // MainRibbonBar, which InitializeComponent creates.
      InitializeComponent();
      SubscribeToEvents();

      GlobalsPreview.g_WPFThemes.SetRadGridviewTheme(FileGrid);

      // Routes the standard Help command, for example F1, to Help_Executed, which opens the topic
      // last stored in m_HelpTopicId.
      SPIHelpCommandBinding = new CommandBinding(ApplicationCommands.Help);
      SPIHelpCommandBinding.CanExecute += Help_CanExecute;
      SPIHelpCommandBinding.Executed += Help_Executed;
      CommandBindings.Add(SPIHelpCommandBinding);

      // Rows that this window adds to the Preview table take EventId values counting down from
      // this value. The first new row gets -1, the next -2, and so on, one value per row, for as
      // long as the window is open.
      PreviewEventId = -1;
    }

    #endregion

    /// <summary>
    /// No method in this class sets it. While it is false, the run command and every override
    /// command stay disabled.
    /// </summary>
    public bool PreviewIsReady { get; set; }
    public ObservableCollection<TreeNodeItem> NodesCollection
    {
      get { return m_TreeNodeCollection; }
    }

    /// <summary>
    /// Raises PropertyChanged on every set, while RunningRestore raises it only when the value
    /// changes. Either flag being true enables SelectArchiveVersionCommand.
    /// </summary>
    public bool RunningArchive
    {
      get { return m_RunningArchive; }
      set
      {
        m_RunningArchive = value;
        if (PropertyChanged != null)
        {
          PropertyChanged(this, new PropertyChangedEventArgs("RunningArchive"));
        }
      }
    }

    public bool RunningRestore
    {
      get { return m_RunningRestore; }
      set
      {
        if (m_RunningRestore != value)
        {
          m_RunningRestore = value;
          if (PropertyChanged != null)
          {
            PropertyChanged(this, new PropertyChangedEventArgs("RunningRestore"));
          }
        }
      }
    }


    #region Event Handlers

    //------------------------------------------------------------------------
    // EVENT: window Closed
    //------------------------------------------------------------------------
    private async void SyncPreview_Closed(object sender, EventArgs e)
    {
      // The order matters here: m_Unloading is set before the cancel is sent, so SendCancelJob
      // skips its own Close and shows any alert without an owner window.
      int RoutineIdx = 0;
      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.SyncPreview_Closed", MELRADEXBase.EnterExitTraceLevels.Methods);
        m_Unloading = true;
        if (!m_SyncFired)
        {
          // A cancel is sent only when no run was started from this window. The cleanup below runs
          // after the awaited cancel completes.
          await SendCancelJob();
        }
        // Exit Loop
        MELRADEXBaseSource.cMELRADEX.MELRADEX_TerminateProgram = true;
        // After the await, the service set is disposed and cleared, the window placement and sync
        // options are saved, and the shared common object is disposed and set to null.
        if (GlobalsPreview.ServiceSet != null)
        {
          GlobalsPreview.ServiceSet.Dispose();
          GlobalsPreview.ServiceSet = null;
        }
        RegistryValuesSet();
        GlobalsPreview.cSyncCommon.SyncOptionsSet();
        GlobalsPreview.cSyncCommon.Dispose();
        GlobalsPreview.cSyncCommon = null;
      }
      catch (Exception ex)
      {
        MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
        // Logging stops in the finally block so that it also ends when a cleanup step throws.
        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogStop();
      }
    }

    //------------------------------------------------------------------------
    // EVENT: window Load
    //------------------------------------------------------------------------
    private void SyncPreview_Loaded(object sender, RoutedEventArgs e)
    {
      int RoutineIdx = 0;
      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.SyncPreview_Loaded", MELRADEXBase.EnterExitTraceLevels.Methods);
        // The window registers itself globally first, because later code, including
        // SetBusyIndicator, reaches its controls through GlobalsPreview.cSyncPreview.
        GlobalsPreview.cSyncPreview = this;
        AppInitializePreview Init = new AppInitializePreview();
        // If application initialization fails, the window closes before any status text, theme or
        // registry setup is done.
        if (!Init.AppInit())
        {
          Close();
          return;
        }

        cStatusBarMsg = new StatusBarMsg();
        // Initial status bar and busy indicator texts. BuildFileList later replaces them while it
        // loads a folder.
        cStatusBarMsg.StatusMsg = MELRADEXBaseSource.MELRADEX_Msg(6213);
        cStatusBarMsg.FileListStatusMsg = "";
        cStatusBarMsg.BusyIndicatorMessage = MELRADEXBaseSource.MELRADEX_Msg(6211) + MELRADEXBaseSource.MELRADEX_Msg(6212);
        StatusBar.DataContext = cStatusBarMsg;
        BusyIndicator.DataContext = cStatusBarMsg;


        GlobalsPreview.g_WPFThemes.SetWindowToTheme(this);
        
        GlobalsPreview.g_WPFThemes.SetRadGridviewTheme(FileGrid);
        GlobalsPreview.g_WPFThemes.SetPanelToTheme(checksItemsToDisplay, null, null, null);
        GlobalsPreview.g_WPFThemes.SetPanelToTheme(panelFilterPaths, null, null, null);

        // The shared status object is written under its lock, the same lock StartJobLog takes when
        // it reads the job status.
        lock (GlobalsPreview.g_LockCurrentStatus)
        {
          GlobalsPreview.g_CurrentStatus.Messages = MELRADEXBaseSource.MELRADEX_Msg(4386);
        }

        // Window placement is read from the registry here and written back in SyncPreview_Closed.
        // Sync options are loaded here and saved at close as well.
        RegistryValuesGet();
        GlobalsPreview.cSyncCommon.SyncOptionsGet();

        // The title names the schedule when one is given and the relation otherwise. A null
        // schedule name counts as empty.
        if ((GlobalsPreview.ScheduleName ?? string.Empty).Length > 0)
        {
          Title = MELRADEXBaseSource.cMELRADEX.ProductName + " - " + GlobalsPreview.ScheduleName;
        }
        else
        {
          Title = MELRADEXBaseSource.cMELRADEX.ProductName + " - " + GlobalsPreview.RelationName;
        }

        WPFScreen.FitOntoScreen(this);
        // Makes this window the binding source, so XAML bindings can reach properties such as
        // PreviewIsReady, NodesCollection and the running flags.
        DataContext = this;
      }
      catch (Exception ex)
      {
        MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

 


    //------------------------------------------------------------------------
    // EVENT: menuExit_Click
    //------------------------------------------------------------------------
    private void menuExit_Click(object sender, RoutedEventArgs e)
    {
      int RoutineIdx = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.menuExit_Click", MELRADEXBase.EnterExitTraceLevels.Methods);
        Close();
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    //------------------------------------------------------------------------
    // EVENT: btnHelp_Click
    //------------------------------------------------------------------------
    private void btnHelp_Click(object sender, RoutedEventArgs e)
    {
      int RoutineIdx = 0;
      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.btnHelp_Click", MELRADEXBase.EnterExitTraceLevels.Methods);
        GlobalsPreview.cSyncCommon.DisplayHelpTopic("1");
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    // --------------------------------------------------------------------- 
    // EVENT: btnAbout_Click
    // ---------------------------------------------------------------------
    private void btnAbout_Click(object sender, RoutedEventArgs e)
    {
      int RoutineIdx = 0;
      string ModuleDesc = null;
      About aboutForm;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.About_Click", MELRADEXBase.EnterExitTraceLevels.Methods);
        // The module description in the About box depends on the product category reported by the
        // base object.
        if (MELRADEXBaseSource.cMELRADEX.ProductCategory == MELRADEXBase.ProductCategories.SureSyncVSPro)
        {
          ModuleDesc = MELRADEXBaseSource.MELRADEX_Msg(3994);
        }
        else
        {
          ModuleDesc = MELRADEXBaseSource.MELRADEX_Msg(3415);
        }

        aboutForm = new About(MELRADEXBaseSource.cMELRADEX);
        aboutForm.Owner = this;
        // The version text is the product version followed by the build part of this assembly's
        // file version in parentheses.
        aboutForm.DisplayAbout(MELRADEXBaseSource.cMELRADEX.ProductName, ModuleDesc, "1997-" + System.DateTime.Now.Year.ToString(), MELRADEXBaseSource.MELRADEX_ProductVersion() + " (" + FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileBuildPart.ToString() + ")", "", "", "");
      }
      catch (Exception ex)
      {
        GlobalsPreview.PreviewAssertNotify(ex);
      }
      MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
    }

    //------------------------------------------------------------------------
    // EVENT: btnWebSite_Click
    //------------------------------------------------------------------------
    private void btnWebSite_Click(object sender, RoutedEventArgs e)
    {
      int RoutineIdx = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.btnWebSite_Click", MELRADEXBase.EnterExitTraceLevels.Methods);
        // Opens a web address built from the product name through the shell. Failures go to
        // DebugNotify.
        Process.Start("http://" + MELRADEXBaseSource.cMELRADEX.ProductName + ".com");
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    //------------------------------------------------------------------------
    // EVENT: NodesTree_LoadOnDemand
    // make sure to turn off the expander for items with no children
    //------------------------------------------------------------------------
    private void NodesTree_LoadOnDemand(object sender, Telerik.Windows.RadRoutedEventArgs e)
    {
      int RoutineIdx = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.NodesTree_LoadOnDemand", MELRADEXBase.EnterExitTraceLevels.Methods);
        RadTreeViewItem FolderItem = (RadTreeViewItem)e.OriginalSource;
        // Reads the node's data item to check whether it has any children.
        if (((TreeNodeItem)FolderItem.Item).Children.Count == 0)
        {
          FolderItem.IsLoadOnDemandEnabled = false;
        }
      }
      catch (Exception ex)
      {
        GlobalsPreview.PreviewAssertNotify(ex);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    //------------------------------------------------------------------------
    // EVENT: NodesTree_SelectionChanged
    //------------------------------------------------------------------------
    private async void NodesTree_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
      int RoutineIdx = 0;
      TreeNodeItem SelectedItem;
      int RelationId;
      long FolderId;


      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.NodesTree_SelectionChanged", MELRADEXBase.EnterExitTraceLevels.Methods);
        if (NodesTree.SelectedItem != null)
        {
          SelectedItem = NodesTree.SelectedItem as TreeNodeItem;
          // The field is updated so that browse merging and filter rebuilds know which folder the
          // grid shows.
          SelectedFolder = SelectedItem;

          // A top-level node, one with ParentFolderId 0, switches the path filter to its relation
          // before the list is built. BuildFileList then filters against that relation's roots.
          if (SelectedItem.ParentFolderId == 0)
          {
            BuildFilterPathsColl(SelectedItem.RelationId);
          }

          // The ids are copied before the await, so the query uses the node that was chosen at
          // this moment.
          RelationId = SelectedItem.RelationId;
          FolderId = SelectedItem.FolderId;

          // ************
          // ** called with 'await' because this will launch as a seperate thread
          // ** otherwise will hang the screen
          await BuildFileList(RelationId, FolderId);
          // ************
        }
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    //------------------------------------------------------------------------
    // EVENT: btnFilterItemsClearAll_Click
    //------------------------------------------------------------------------
    private void btnFilterItemsClearAll_Click(object sender, RoutedEventArgs e)
    {
      int RoutineIdx = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.btnFilterItemsClearAll_Click", MELRADEXBase.EnterExitTraceLevels.Methods);
        // With every box cleared, AddPreviewFilter adds no action condition, so rows of every
        // action show again, while folder rows are hidden because m_DisplayFolders becomes false.
        chkDisplayAdds.IsChecked = false;
        chkDisplayReplaces.IsChecked = false;
        chkDisplayDeletes.IsChecked = false;
        chkDisplayAlters.IsChecked = false;
        chkDisplaySource.IsChecked = false;
        chkDisplayNoAction.IsChecked = false;
        chkDisplayFolders.IsChecked = false;
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    //------------------------------------------------------------------------
    // EVENT: btnFilterItemsSetAll_Click
    //------------------------------------------------------------------------
    private void btnFilterItemsSetAll_Click(object sender, RoutedEventArgs e)
    {
      int RoutineIdx = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.btnFilterItemsSetAll_Click", MELRADEXBase.EnterExitTraceLevels.Methods);
        // With every box set, the action list holds all the listed actions and folder rows are
        // shown.
        chkDisplayAdds.IsChecked = true;
        chkDisplayReplaces.IsChecked = true;
        chkDisplayDeletes.IsChecked = true;
        chkDisplayAlters.IsChecked = true;
        chkDisplaySource.IsChecked = true;
        chkDisplayNoAction.IsChecked = true;
        chkDisplayFolders.IsChecked = true;
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    #endregion



    #region Toolbar Command Event Handlers

    //------------------------------------------------------------------------
    // EVENT: Help_CanExecute
    //                      
    //------------------------------------------------------------------------
    private void Help_CanExecute(object sender, CanExecuteRoutedEventArgs e)
    {
      int RoutineIdx = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.Help_CanExecute", MELRADEXBase.EnterExitTraceLevels.Methods);
        // Help is always available, regardless of busy state or selection.
        e.CanExecute = true;
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    //------------------------------------------------------------------------
    // EVENT: Help_Executed
    //                      
    //------------------------------------------------------------------------
    private void Help_Executed(object sender, ExecutedRoutedEventArgs e)
    {
      int RoutineIdx = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.Help_Executed", MELRADEXBase.EnterExitTraceLevels.Methods);
        // Opens whatever topic was last stored in m_HelpTopicId by the focus, tree and command
        // handlers.
        GlobalsPreview.cSyncCommon.DisplayHelpTopic(m_HelpTopicId);
        e.Handled = true;
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    private void Actions_GotFocus(object sender, RoutedEventArgs e)
    {
      int RoutineIdx = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.Actions_GotFocus", MELRADEXBase.EnterExitTraceLevels.Methods);
        m_HelpTopicId = "82";
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    #endregion

    #region Toolbar Command Methods

    //---------------------------------------------------
    // 
    //---------------------------------------------------
    public void BuildTreeView()
    {
      int RoutineIdx = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.BuildTreeView", MELRADEXBase.EnterExitTraceLevels.Methods);
        // Records the help topic used for the tree while it is being built.
        m_HelpTopicId = "81";

        List<FileAction> RootFolders;

        using (SureSyncEntitiesWrapper EntitiesWrapper = GlobalsPreview.cSyncDBAccess.CreateSureSyncEntitiesWrapper())
        {
          SureSyncEntities EntitiesContext = EntitiesWrapper.SureSyncEntities;
          // One pass per relation. Each relation's top-level folders become tree nodes labeled
          // with the relation name, not with the folder name.
          foreach (KeyValuePair<int, string> rn in GlobalsPreview.g_RelationNames)
          {
            int RelId = rn.Key;
            // Top-level folders are rows of the relation that are folders, have no parent, and do
            // not carry the AttrDirOffline flag, sorted by FileNameKey. AsNoTracking is used
            // because the nodes only read these rows.
            RootFolders = EntityHelper.ExecuteLinqQuery(() => EntitiesContext.FileActions.AsNoTracking().Where(r => r.RelationId == RelId && (r.Flags & (int)ActionStateCodes.AttrDirOffline) == 0 && r.IsFolder && r.ParentFileId == null).OrderBy(r => r.FileNameKey).ToList()
                                            , "RootFolders"
                                            );
            foreach (FileAction RootFolder in RootFolders)
            {
              TreeNodeItem Node = new TreeNodeItem(RootFolder);
              Node.NodeName = rn.Value;
              m_TreeNodeCollection.Add(Node);
            }
            // Each call clears and refills FilterPathList and sets GlobalsPreview.RelationId, so
            // after the loop both belong to the last relation in g_RelationNames.
            BuildFilterPathsColl(RelId);
          }
        }

        // The tree binds to NodesCollection through this window once all nodes have been added.
        NodesTree.DataContext = this;
      }
      catch (Exception ex)
      {
        GlobalsPreview.PreviewAssertNotify(ex);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    //---------------------------------------------------
    // Called when the user selects a folder from the tree
    //---------------------------------------------------
    public async Task BuildFileList(int RelationId, long FolderId)
    {
      int RoutineIdx = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.BuildFileList", MELRADEXBase.EnterExitTraceLevels.Methods);
        // Busy state and status messages are set first. The finally block restores them even when
        // the query or the grouping fails.
        SetBusyIndicator(true, false);
        cStatusBarMsg.StatusMsg = MELRADEXBaseSource.MELRADEX_Msg(5463);
        cStatusBarMsg.FileListStatusMsg = "";
        cStatusBarMsg.BusyIndicatorMessage = MELRADEXBaseSource.MELRADEX_Msg(5464);

        if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
        {
          MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("BuildFileList called for RelationId=" + RelationId.ToString() + ", FolderId=" + FolderId.ToString(), true, true);
        }

        List<Preview> PreviewRows;
        FilePreviewItem FileDetails;
        ObservableCollection<FilePreviewItem> NewData = new ObservableCollection<FilePreviewItem>();

        using (SureSyncEntitiesWrapper EntitiesWrapper = GlobalsPreview.cSyncDBAccess.CreateSureSyncEntitiesWrapper())
        {
          SureSyncEntities EntitiesContext = EntitiesWrapper.SureSyncEntities;
          // Reads the rows of one relation and one folder without tracking. AddPreviewFilter adds
          // action conditions only when at least one action box is checked.
          IQueryable<Preview> RawQuery = EntitiesContext.Previews.AsNoTracking().Where(r => r.RelationId == RelationId && r.FolderId == FolderId);
          RawQuery = AddPreviewFilter(RawQuery);

          // Sorting by file name and then by source and destination roots keeps all rows of one
          // file next to each other. The grouping loop below depends on that order.
          PreviewRows = await EntityHelper.ExecuteLinqQuery(() => RawQuery.OrderBy(r => r.FileName).ThenBy(r => r.SourceRootId).ThenBy(r => r.DestRootId).ToListAsync(), "RelationJobsRow");
          if (PreviewRows.Count > 0)
          {
            FilePreviewItem CurrPreviewItem = null;
            int Counter = 0;

            foreach (Preview PreviewRow in PreviewRows)
            {
              Counter += 1;
              // The busy text is refreshed every 100 rows. For example, at row 300 of 1250 the
              // message is formatted with 300 and 1250.
              if (Counter % 100 == 0)
              {
                cStatusBarMsg.BusyIndicatorMessage = MELRADEXBaseSource.MELRADEX_Msg(5464) + "\r\n" + String.Format(MELRADEXBaseSource.MELRADEX_Msg(5465), Counter, PreviewRows.Count);
              }
              // A row whose source attribute has bit 16 set is kept only when the folders checkbox
              // was on at the last filter build.
              if (m_DisplayFolders || (PreviewRow.SourceAttr & 16) == 0)
              {
                // With a non-empty path filter, a row survives only if a checked entry equals its
                // source, destination, original source or original destination root. For example,
                // with only root B checked, a row going from A to C is dropped, while a row whose
                // original destination was B is kept.
                if (FilterPathList != null && FilterPathList.Count > 0)
                {
                  bool Process = false;
                  foreach (RootPathItem p in FilterPathList)
                  {
                    if (p.CheckedState)
                    {
                      if (p.RootPathId == PreviewRow.SourceRootId || p.RootPathId == PreviewRow.DestRootId || p.RootPathId == PreviewRow.OrigSourceRootId || p.RootPathId == PreviewRow.OrigDestRootId)
                      {
                        Process = true;
                        break;
                      }
                    }
                  }
                  if (!Process)
                  {
                    if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                    {
                      MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("'" + PreviewRow.FileName + "' skipped due to path filter", true, true);
                    }
                    continue;
                  }
                }
                if (CurrPreviewItem != null)
                {
                  // Rows are folded by name without regard to case. Consecutive rows a.txt, A.TXT
                  // and b.txt give two items, and the first item holds both a.txt rows.
                  if (!CurrPreviewItem.FileName.Equals(PreviewRow.FileName, StringComparison.InvariantCultureIgnoreCase))
                  {
                    CurrPreviewItem = null;
                  }
                }
                // A null current item makes BuildFilePreviewItem create a new item. Otherwise the
                // row is merged into the existing item.
                FileDetails = BuildFilePreviewItem(PreviewRow, CurrPreviewItem);
                if (CurrPreviewItem == null)
                {
                  // Only a new item is added to the data. A continued item is already in the
                  // collection and was updated in place.
                  NewData.Add(FileDetails);
                }
                CurrPreviewItem = FileDetails;
              }
            }
            // Rows existed but none survived the folder and path filters, so a single placeholder
            // item explains why the grid is empty.
            if (NewData.Count == 0)
            {
              FileDetails = new FilePreviewItem();
              FileDetails.FileName = "There are no files that match the filtering specifications";
              NewData.Add(FileDetails);
            }
          }
          else
          {
            // The query itself returned no rows for this folder. ProcessReturnedBrowseInfo looks
            // for this exact text to remove the placeholder when browsing finds files.
            FileDetails = new FilePreviewItem();
            FileDetails.FileName = "There are no files in the selected folder";
            NewData.Add(FileDetails);
          }
          // SetFileGridItemsSource works from any thread, so the new data is bound safely whatever
          // thread resumed after the await.
          SetFileGridItemsSource(NewData);
        }
      }
      catch (Exception ex)
      {
        GlobalsPreview.PreviewAssertNotify(ex);
      }
      finally
      {
        // Runs on success and on failure, so the indicator is never left spinning after a failed
        // query.
        cStatusBarMsg.StatusMsg = MELRADEXBaseSource.MELRADEX_Msg(5442);
        cStatusBarMsg.FileListStatusMsg = "";
        SetBusyIndicator(false, false);
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    //---------------------------------------------------
    // This method updates or builds up the FilePreviewItem with the
    // information from a single preview table's row
    //---------------------------------------------------
    private FilePreviewItem BuildFilePreviewItem(Preview PreviewRow, FilePreviewItem CurrPreviewItem)
    {
      int RoutineIdx = 0;
      FilePreviewItem FileDetails = null;

      FileDetails = null;
      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.BuildFilePreviewItem", MELRADEXBase.EnterExitTraceLevels.Methods);
        Guid RootPathKey;
        if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
        {
          MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("BuildFilePreviewItem called for '" + PreviewRow.FileName + "'", true, true);
        }

        // With no current item, a new item is built from this row's fields. Otherwise the row only
        // adds or updates path entries on the current item.
        if (CurrPreviewItem == null)
        {
          FileDetails = new FilePreviewItem();
          FileDetails.FileName = PreviewRow.FileName;
          FileDetails.RelationId = PreviewRow.RelationId;
          FileDetails.FileId = PreviewRow.FileId;
          FileDetails.FolderId = PreviewRow.FolderId;
          FileDetails.ScheduleId = PreviewRow.ScheduleId;
          FileDetails.EventId = PreviewRow.EventId;

          // Set from the first row here; the check further down also applies it for every later
          // row of the same file.
          FileDetails.HasOverrides = (PreviewRow.Flags & (int)ActionStateCodes.AttrUserAction) != 0 ? true : false;
          FileDetails.RuleNum = PreviewRow.RuleNum;
          FileDetails.ArchiveFileVerNum = PreviewRow.ArchiveFileVerNum;
          FileDetails.USN = PreviewRow.USN;
          FileDetails.NewFileName = PreviewRow.NewFileName;
          FileDetails.NewFolderId = PreviewRow.NewFolderId;
          FileDetails.TriggerRootIdx = PreviewRow.TriggerRootIdx;
          FileDetails.ArchiveVerPrior = PreviewRow.ArchiveVerPrior;
          FileDetails.FileHistoryFlags = PreviewRow.FileHistoryFlags;
          FileDetails.ArchiveType = PreviewRow.ArchiveType;
          FileDetails.NumVersions = PreviewRow.NumVersions;
          FileDetails.ArchiveSelVerNum = PreviewRow.ArchiveSelVerNum;
          FileDetails.SourceRootId = PreviewRow.SourceRootId;
          // The item's attributes come from the source side when the row has a source root, and
          // from the destination side otherwise.
          if (FileDetails.SourceRootId != Guid.Empty)
          {
            FileDetails.FileAttrs = PreviewRow.SourceAttr;
          }
          else
          {
            FileDetails.FileAttrs = PreviewRow.DestAttr;
          }

          // The subfolder text comes from the node with this folder id, and is empty when no such
          // node is found.
          NodeItem Item = NodeItem.LoadNodeFromNodeId(PreviewRow.RelationId, PreviewRow.FolderId);
          if (Item != null)
          {
            FileDetails.SubFolder = Item.FullSubFolder;
          }
          else
          {
            FileDetails.SubFolder = "";
          }
          // Style starts empty and becomes StyleSomeActionIcon below once any destination row of
          // the file has an action other than None.
          FileDetails.Style = "";

          // The method label comes from the first rule in g_RulesList that has the row's relation
          // and rule number. A rule method that is not listed in this switch gets the generic
          // message of the default case.
          switch ((SureSyncEnums.RuleMethods)GlobalsPreview.g_RulesList.Where(r => r.RelationId == PreviewRow.RelationId && r.RuleNumber == PreviewRow.RuleNum).Select(r => r.Method).FirstOrDefault())
          {
            case SureSyncEnums.RuleMethods.DoNothing:
              FileDetails.Method = MELRADEXBaseSource.MELRADEX_Msg(1961);
              break;
            case SureSyncEnums.RuleMethods.Mirror:
              FileDetails.Method = MELRADEXBaseSource.MELRADEX_Msg(728);
              break;
            case SureSyncEnums.RuleMethods.UpdatePlusDelete:
              FileDetails.Method = MELRADEXBaseSource.MELRADEX_Msg(2071);
              break;
            case SureSyncEnums.RuleMethods.Update:
              FileDetails.Method = MELRADEXBaseSource.MELRADEX_Msg(2069);
              break;
            case SureSyncEnums.RuleMethods.UpdatePlusDeleteBothDirections:
              FileDetails.Method = MELRADEXBaseSource.MELRADEX_Msg(2072);
              break;
            case SureSyncEnums.RuleMethods.ArchivePlusReorgPlusDelete:
              FileDetails.Method = MELRADEXBaseSource.MELRADEX_Msg(5469);
              break;
            case SureSyncEnums.RuleMethods.ArchiveOnly:
              FileDetails.Method = MELRADEXBaseSource.MELRADEX_Msg(4070);
              break;
            case SureSyncEnums.RuleMethods.MirrorDestMirrorMultipleSources:
              FileDetails.Method = MELRADEXBaseSource.MELRADEX_Msg(2067);
              break;
            case SureSyncEnums.RuleMethods.ReplicateDestReplicaMultipleSources:
              FileDetails.Method = MELRADEXBaseSource.MELRADEX_Msg(1763);
              break;
            case SureSyncEnums.RuleMethods.MultiMirror:
              FileDetails.Method = "Multi-Mirror";
              break;
            case SureSyncEnums.RuleMethods.UpdateMultiSources:
              FileDetails.Method = MELRADEXBaseSource.MELRADEX_Msg(2070);
              break;
            case SureSyncEnums.RuleMethods.RestoreBackedUp:
              FileDetails.Method = MELRADEXBaseSource.MELRADEX_Msg(6451);
              break;
            case SureSyncEnums.RuleMethods.RestoreSelectedVersion:
              FileDetails.Method = MELRADEXBaseSource.MELRADEX_Msg(6452);
              break;
            case SureSyncEnums.RuleMethods.PositionalMergeMaster:
              FileDetails.Method = MELRADEXBaseSource.MELRADEX_Msg(6453);
              break;
            case SureSyncEnums.RuleMethods.ArchiveAddSubFolder:
              FileDetails.Method = MELRADEXBaseSource.MELRADEX_Msg(1767);
              break;
            default:
              FileDetails.Method = MELRADEXBaseSource.MELRADEX_Msg(1851);
              break;
          }
        }
        else
        {
          FileDetails = CurrPreviewItem;
        }

        // A user-action flag on any row of the file, not only the first, marks the whole item as
        // overridden and replaces the method label.
        if ((PreviewRow.Flags & (int)ActionStateCodes.AttrUserAction) != 0)
        {
          FileDetails.HasOverrides = true;
          FileDetails.Method = "(Overridden)";
        }

        // The source entry is keyed by the current source root or, if that is empty, by the
        // original source root. A row with neither root adds no source entry.
        RootPathKey = PreviewRow.SourceRootId;
        if (RootPathKey == Guid.Empty)
        {
          RootPathKey = PreviewRow.OrigSourceRootId;
        }

        if (RootPathKey != Guid.Empty)
        {
          FileDetailsForPath FileDataForPath = null;
          // The source entry is written only the first time its key is seen. Later rows of the
          // file with the same source root leave it unchanged.
          if (!FileDetails.FileDetailsForPaths.TryGetValue(RootPathKey, out FileDataForPath))
          {
            FileDataForPath = new FileDetailsForPath();
            FileDetails.FileDetailsForPaths.Add(RootPathKey, FileDataForPath);
            FileDataForPath.ModDate = PreviewRow.SourceModDate;
            FileDataForPath.CreateDate = PreviewRow.SourceCreateDate;
            FileDataForPath.FileSize = PreviewRow.SourceFileSize;
            FileDataForPath.Attr = (FileAttributes)PreviewRow.SourceAttr;
            FileDataForPath.FileAction = PreviewRow.FileAction;
            FileDataForPath.IsSourcePath = true;

            // A row that keeps only its original source root shows that root as a plain path with
            // action None, not as the source.
            if (PreviewRow.SourceRootId == Guid.Empty)
            {
              FileDataForPath.FileAction = (int)FileTaskRequest.ActionRequests.None;
              FileDataForPath.IsSourcePath = false;
            }
            FileDataForPath.RootPath = RootPathDisplay(RootPathKey);
            FileDataForPath.DestRootId = RootPathKey;
            FileDataForPath.Style = "StyleActionSourceIcon";
            FileDataForPath.Flags = PreviewRow.Flags;
          }
        }
        // Destination entries are created on first sight and overwritten by each later row with
        // the same destination root, so the last such row in sort order wins. When a destination
        // root equals the source entry's key, that same entry is reused and becomes a non-source
        // path.
        if (PreviewRow.DestRootId != Guid.Empty)
        {
          FileDetailsForPath FileData = null;
          if (!FileDetails.FileDetailsForPaths.TryGetValue(PreviewRow.DestRootId, out FileData))
          {
            FileData = new FileDetailsForPath();
            FileDetails.FileDetailsForPaths.Add(PreviewRow.DestRootId, FileData);
          }
          FileData.ModDate = PreviewRow.DestModDate;
          FileData.CreateDate = PreviewRow.DestCreateDate;
          FileData.FileSize = PreviewRow.DestFileSize;
          FileData.Attr = (FileAttributes)PreviewRow.DestAttr;
          FileData.RootPath = RootPathDisplay(PreviewRow.DestRootId);
          FileData.DestRootId = PreviewRow.DestRootId;
          FileData.FileAction = PreviewRow.FileAction;
          FileData.Flags = PreviewRow.Flags;

          FileTaskRequest.ActionRequests Action = (FileTaskRequest.ActionRequests)PreviewRow.FileAction;
          // A Replace onto a destination with no real modification date is shown with the Add
          // icon. For example, a Replace row whose DestModDate is DBDateZero gets
          // StyleActionAddIcon. Only the icon changes; the FileAction stored in the entry stays
          // the same.
          if (Action == FileTaskRequest.ActionRequests.Replace || Action == FileTaskRequest.ActionRequests.ReplaceWithChild)
          {
            if (FileData.ModDate <= MELRADEXBase.DBDateZero)
            {
              Action = FileTaskRequest.ActionRequests.Add;
            }
          }

          FileData.IsSourcePath = false;
          FileData.Style = GetFileActionIconString((int)Action);

          // Any planned destination action flags the whole item with the action style.
          if (Action != FileTaskRequest.ActionRequests.None)
          {
            FileDetails.Style = "StyleSomeActionIcon";
          }
        }

        if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
        {
          MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("FilePreviewItem built for " + FileDetails.FileName, true, true);
        }
      }
      catch (Exception ex)
      {
        GlobalsPreview.PreviewAssertNotify(ex);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
      return FileDetails;
    }

    //-------------------------------------------
    //  
    //-------------------------------------------
    private void BuildFilterPathsColl(int CurRelationId)
    {
      int RoutineIdx = 0;
      RootPathItem NewItem = null;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.BuildFilterPathsColl", MELRADEXBase.EnterExitTraceLevels.Methods);
        // The relation becomes the global current relation. Other code reads it from there,
        // including the /4 switch that SendRunFromPreview builds.
        GlobalsPreview.RelationId = CurRelationId;

        if (FilterPathList == null)
        {
          FilterPathList = new ObservableCollection<RootPathItem>();
        }
        // The same collection is cleared rather than replaced, and is then assigned again as the
        // list box source.
        FilterPathList.Clear();
        lbFilterPaths.ItemsSource = FilterPathList;

        SelectedRelationId = GlobalsPreview.RelationId.ToString();
        // SelectedRelation receives the relation's name, which is shown above the path list.
        GlobalsPreview.g_RelationNames.TryGetValue(GlobalsPreview.RelationId, out SelectedRelation);

        FilterPathsRelation.Text = SelectedRelation;

        // Every root of the relation starts checked, so a freshly built path filter lets every row
        // through.
        List<RootPath> RootPaths = GlobalsPreview.g_RootList.Where(r => r.RelationId == GlobalsPreview.RelationId).ToList();
        foreach (RootPath rp in RootPaths)
        {
          NewItem = new RootPathItem();
          NewItem.RootPath = RootPathDisplay(rp.RootPathId);
          NewItem.CheckedState = true;
          NewItem.RootPathId = rp.RootPathId;
          FilterPathList.Add(NewItem);
        }
      }
      catch (Exception ex)
      {
        GlobalsPreview.PreviewAssertNotify(ex);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    //-------------------------------------------
    //  
    //-------------------------------------------
    private string RootPathDisplay(Guid RootPathId)
    {
      string DisplayPath;
      DisplayPath = "";
      // Looks up the display text for a root id in the shared display-name table.
      GlobalsPreview.g_RootDisplayNames.TryGetValue(RootPathId, out DisplayPath);
      return DisplayPath;
    }

    //-------------------------------------------
    //  
    //-------------------------------------------
    private async Task SendCancelJob()
    {
      int RoutineIdx = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.SendCancelJob", MELRADEXBase.EnterExitTraceLevels.Methods);
        // Nothing is sent without a job id or a status server, or while a cancel is already
        // running. The finally block still runs in these cases, so a cancel started from the
        // command closes the window anyway.
        if (GlobalsPreview.g_JobIdForJob == Guid.Empty || GlobalsPreview.StatusServer == null || GlobalsPreview.g_CancellingPreview)
        {
          return;
        }
        // Setting the flag before the request disables the run and cancel commands through their
        // CanExecute handlers and blocks a second cancel from being sent.
        GlobalsPreview.g_CancellingPreview = true;
        CommandRequest Command = new CommandRequest();
        Command.CommandText = "";
        Command.CommandType = CommandRequest.CommandTypes.PreviewCan;
        Command.DBGuid = new Guid(GlobalsPreview.cSyncCommon.GetDatabaseGUID(false));
        Command.FolderId = 0;
        Command.JobId = GlobalsPreview.g_JobIdForJob;
        Command.PermissionsGranted = MELRADEXEnums.PermissionGrantedFlags.NoPermission;
        Command.RelationId = 0;
        Command.RequestorGroups = GlobalsPreview.SecurityUserGroups;

        // The reply comes back in the same request object, which is why ExData is read from
        // Command after the await.
        await GlobalsPreview.StatusServer.StatusSendCommandAsync(Command);

        if (Command.ExData != null)
        {
          MELRADEXExceptionData ExData = Command.ExData;
          ContentControl Owner = this;
          // During unload the alert is shown without an owner, because the window is already
          // closing.
          if (m_Unloading)
          {
            Owner = null;
          }
          GlobalsPreview.g_WPFThemes.DisplayAlert(MELRADEXBaseSource.MELRADEX_Msg(4388) + "\r\n" + ExData.Message, Owner);
        }
        // Clearing the job id means any later cancel or run sends nothing.
        GlobalsPreview.g_JobIdForJob = Guid.Empty; 
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        // The window is closed unless it is already unloading, and the busy indicator set by
        // CancelJobCommand_Executed is turned off.
        if (!m_Unloading)
        {
          Close();
        }
        SetBusyIndicator(false, false);
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    //-------------------------------------------
    //  
    //-------------------------------------------
    private async Task SendRunFromPreview()
    {
      int RoutineIdx = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.SendRunFromPreview", MELRADEXBase.EnterExitTraceLevels.Methods);
        // A run needs both a job id and a status server; without either, the method returns and
        // the window stays open.
        if (GlobalsPreview.g_JobIdForJob == Guid.Empty || GlobalsPreview.StatusServer == null)
        {
          return;
        }

        CommandRequest Command = new CommandRequest();
        Command.CommandText = "";
        Command.CommandType = CommandRequest.CommandTypes.SyncFromPreview;
        Command.DBGuid = new Guid(GlobalsPreview.cSyncCommon.GetDatabaseGUID(false));
        Command.FolderId = 0;
        Command.JobId = GlobalsPreview.g_JobIdForJob;
        Command.PermissionsGranted = MELRADEXEnums.PermissionGrantedFlags.NoPermission;
        Command.RelationId = 0;
        Command.RequestorGroups = GlobalsPreview.SecurityUserGroups;

        await GlobalsPreview.StatusServer.StatusSendCommandAsync(Command);

        // A server error stops the run with an alert, leaving the window open and m_SyncFired
        // false, so closing the window later still sends a cancel.
        if (Command.ExData != null)
        {
          GlobalsPreview.g_WPFThemes.DisplayAlert(MELRADEXBaseSource.MELRADEX_Msg(5476) + "\r\n" + Command.ExData.Message, this);
          return;
        }

        // From here on the job belongs to the status program, so SyncPreview_Closed must not
        // cancel it.
        m_SyncFired = true;

        StringBuilder Args = new StringBuilder(128);
        // Builds the status program's command line. Quotes inside names are doubled, so a schedule
        // named a"b gives /S"a""b". A relation name is used with /R only when there is no schedule
        // name.
        Args.Append("/XP ");

        if ((GlobalsPreview.ScheduleName ?? string.Empty).Length > 0)
        {
          Args.Append("/S\"");
          Args.Append(GlobalsPreview.ScheduleName.Replace("\"", "\"\""));
          Args.Append("\"");
        }
        else
        {
          Args.Append("/R\"");
          Args.Append(GlobalsPreview.RelationName.Replace("\"", "\"\""));
          Args.Append("\"");
        }

        // At most one trace switch is added: /TW wins over /T when both parameters are set.
        if (GlobalsPreview.paramTraceWrap)
        {
          Args.Append(" /TW");
        }
        else if (GlobalsPreview.paramTrace)
        {
          Args.Append(" /T");
        }
        // The log folder is passed only when one is configured, so the started program logs to the
        // same place.
        if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogFolder.Length > 0)
        {
          Args.Append(" /P\"");
          Args.Append(MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogFolder);
          Args.Append("\"");
        }

        Args.Append(" /C\"");
        Args.Append(SPIStdBaseWLib.MachineName.LocalMachine.ComputerName);
        Args.Append("\"");

        Args.Append(" /U\"");
        Args.Append(System.Environment.UserDomainName + "\\" + System.Environment.UserName);
        Args.Append("\"");

        // The job id and the global folder, schedule and relation ids follow, with no separator
        // between switch and value. For example, relation 7 gives /47.
        Args.AppendFormat(" /6{0}", GlobalsPreview.g_JobIdForJob.ToString());
        Args.AppendFormat(" /2{0}", GlobalsPreview.FolderId);
        Args.AppendFormat(" /3{0}", GlobalsPreview.ScheduleId);
        Args.AppendFormat(" /4{0}", GlobalsPreview.RelationId);

        // The status connection switches are added only when the connection, the computer and the
        // access name are all non-empty. The computer and access name have their quotes doubled;
        // the connection string does not.
        if ((GlobalsPreview.g_paramStatusConnection ?? string.Empty).Length != 0)
        {
          if ((GlobalsPreview.g_paramStatusComputer ?? string.Empty).Length != 0)
          {
            if ((GlobalsPreview.g_paramStatusAccessName ?? string.Empty).Length != 0)
            {
              Args.AppendFormat(" /5\"{0}\" /8\"{1}\" /9\"{2}\" ", GlobalsPreview.g_paramStatusConnection,
                                GlobalsPreview.g_paramStatusComputer.Replace("\"", "\"\""), GlobalsPreview.g_paramStatusAccessName.Replace("\"", "\"\""));
            }
          }
        }

        // The status program in the application folder is started through the shell with error
        // dialogs off. After it starts, the arguments are logged and the preview window closes.
        Process Proc;
        Proc = new Process();
        Proc.StartInfo.WorkingDirectory = MELRADEXBaseSource.AppPath;
        Proc.StartInfo.FileName = "SyncStatusD.exe";
        Proc.StartInfo.Arguments = Args.ToString();
        Proc.StartInfo.ErrorDialog = false;
        Proc.StartInfo.UseShellExecute = true;
        Proc.StartInfo.Verb = "Open";
        Proc.Start();

        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("FileSyncArgs=" + Args.ToString() + "\r\nWorkingDirectory=" + Proc.StartInfo.WorkingDirectory, true, true);
        this.Close();
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    //-------------------------------------------
    //  
    //-------------------------------------------
    private async Task StartJobLog()
    {
      int RoutineIdx = 0;
      int JobExecId = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.StartJobLog", MELRADEXBase.EnterExitTraceLevels.Methods);

        // The exec id and the database connection are read under g_LockCurrentStatus. The
        // connection details are copied into the globals only when both are present.
        lock (GlobalsPreview.g_LockCurrentStatus)
        {
          JobExecId = GlobalsPreview.g_CurrentStatus.JobStatus.ExecId;

          if (GlobalsPreview.g_CurrentStatus.DBConnectInfo != null && JobExecId != 0)
          {
            DBConnectInfo DBConnection = GlobalsPreview.g_CurrentStatus.DBConnectInfo;
            GlobalsPreview.g_JetPath = DBConnection.JetPath;
            GlobalsPreview.g_SQLDBName = DBConnection.SQLDBName;
            GlobalsPreview.g_SQLDBServerName = DBConnection.SQLServerName;
            GlobalsPreview.g_SQLFailServer = DBConnection.SQLFailServer ?? "";
          }
        }

        // Without a running job or connection details there is no log to show, so only an alert
        // appears.
        if (JobExecId == 0 || GlobalsPreview.g_CurrentStatus.DBConnectInfo == null)
        {
          GlobalsPreview.g_WPFThemes.DisplayAlert(MELRADEXBaseSource.MELRADEX_Msg(5477), this);
          return;
        }

        CommandRequest Command = new CommandRequest();
        // The request carries the text from m_OutputCmd and the database guid from g_DBGuid.
        Command.CommandText = GlobalsPreview.m_OutputCmd.ToString();
        Command.CommandType = CommandRequest.CommandTypes.JobLog;
        Command.DBGuid = GlobalsPreview.g_DBGuid;
        Command.FolderId = 0;
        Command.JobId = GlobalsPreview.g_JobIdForJob;
        Command.PermissionsGranted = MELRADEXEnums.PermissionGrantedFlags.NoPermission;
        Command.RelationId = 0;
        Command.RequestorGroups = GlobalsPreview.SecurityUserGroups;

        // Any failure of the server request, whether thrown or reported in ExData, is turned into
        // LocalNeedToUse, so the log is then shown locally.
        try
        {
          await GlobalsPreview.StatusServer.StatusSendCommandAsync(Command);

          if (Command.ExData != null)
          {
            Command.PermissionsGranted = MELRADEXEnums.PermissionGrantedFlags.LocalNeedToUse;
          }
        }
        catch (Exception)
        {
          Command.PermissionsGranted = MELRADEXEnums.PermissionGrantedFlags.LocalNeedToUse;
        }

        // When LocalNeedToUse is set on the request after the exchange, the local job log viewer
        // opens with /X followed by the exec id. For example, exec id 42 gives " /X42".
        if ((Command.PermissionsGranted & MELRADEXEnums.PermissionGrantedFlags.LocalNeedToUse) != 0)
        {
          GlobalsPreview.cSyncCommon.ShowJobLog(" /X" + JobExecId.ToString());
          return;
        }

        // The request succeeded without asking for local display, so only a message is shown.
        GlobalsPreview.g_WPFThemes.DisplayAlert(MELRADEXBaseSource.MELRADEX_Msg(5478), this);
      }
      catch (MELRADEXException exSPI)
      {
        GlobalsPreview.g_WPFThemes.DisplayAlert(MELRADEXBaseSource.MELRADEX_Msg(5479) + MELRADEXException.MELRADEX_ExceptionMessage(exSPI), this);
      }
      catch (Exception ex)
      {
        GlobalsPreview.PreviewAssertNotify(ex, MELRADEXBaseSource.MELRADEX_Msg(5479));
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }

    }

    //-------------------------------------------
    // Windows Registry value handling
    //-------------------------------------------

    //-------------------------------------------
    private void RegistryValuesGet()
    {
      Microsoft.Win32.RegistryKey RegKey = null;
      double FormWidth;
      double FormLeft;
      double FormTop;
      double FormHeight;
      int SplitXPct;
      int TabSelected;

      int RoutineIdx = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.RegistryValuesGet", MELRADEXBase.EnterExitTraceLevels.Methods);

        // The per-user Preview key under the product's registry base is opened read-only and
        // created when missing. If creation also fails, an error is raised into the catch block.
        RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(MELRADEXBaseSource.cMELRADEX.ProductRegBaseKeyWithVer + "\\Preview", false);
        if (RegKey == null)
        {
          RegKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(MELRADEXBaseSource.cMELRADEX.ProductRegBaseKeyWithVer + "\\Preview");
          if (RegKey == null)
          {
            MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(1010, "Unable to open registry key: " + MELRADEXBaseSource.cMELRADEX.ProductRegBaseKeyWithVer + "\\Preview");
            MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrRaise();
          }
        }

        SplitXPct = Convert.ToInt32(RegKey.GetValue("SplitXPct", 0));
        if (SplitXPct == 0)
        {
          SplitXPct = 20;
        }
        else
        {
          if (SplitXPct > 60)
          {
            SplitXPct = 50;
          }
          else
          {
            if (SplitXPct < 10)
            {
              SplitXPct = 10;
            }
          }
        }

        TabSelected = Convert.ToInt32(RegKey.GetValue("TabSelected", 0));
        FormWidth = 0.0;
        double.TryParse(RegKey.GetValue("FormWidth") == null ? null : Convert.ToString(RegKey.GetValue("FormWidth")), out FormWidth);
        // Saved placement is used only when a stored width over 200 exists. Each of left, height,
        // top and width is then applied only when it is nonzero. For example, a stored width of
        // 150 leaves the default size and position.
        if (FormWidth > 200)
        {
          FormLeft = 0.0;
          double.TryParse(RegKey.GetValue("FormLeft") == null ? null : Convert.ToString(RegKey.GetValue("FormLeft")), out FormLeft);
          if (FormLeft != 0)
          {
            Left = FormLeft;
          }

          FormHeight = 0.0;
          double.TryParse(RegKey.GetValue("FormHeight") == null ? null : Convert.ToString(RegKey.GetValue("FormHeight")), out FormHeight);
          if (FormHeight != 0)
          {
            Height = FormHeight;
          }

          FormTop = 0.0;
          double.TryParse(RegKey.GetValue("FormTop") == null ? null : Convert.ToString(RegKey.GetValue("FormTop")), out FormTop);
          if (FormTop != 0)
          {
            Top = FormTop;
          }

          FormWidth = 0.0;
          double.TryParse(RegKey.GetValue("FormWidth") == null ? null : Convert.ToString(RegKey.GetValue("FormWidth")), out FormWidth);
          if (FormWidth != 0)
          {
            Width = FormWidth;
          }
        }

        WPFScreen.FitOntoScreen(this);

        // A nonzero FormMax maximizes the window after its normal size and position have been set.
        if (Convert.ToInt32(RegKey.GetValue("FormMax", 0)) != 0)
        {
          WindowState = WindowState.Maximized;
        }
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        // The key is closed in the finally block so it is released even when reading fails.
        if (RegKey != null)
        {
          RegKey.Close();
          RegKey = null;
        }
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    //-------------------------------------------
    private void RegistryValuesSet()
    {
      Microsoft.Win32.RegistryKey RegKey = null;

      int RoutineIdx = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.RegistryValuesSet", MELRADEXBase.EnterExitTraceLevels.Methods);

        RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(MELRADEXBaseSource.cMELRADEX.ProductRegBaseKeyWithVer + "\\Preview", true);
        if (RegKey == null)
        {
          RegKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(MELRADEXBaseSource.cMELRADEX.ProductRegBaseKeyWithVer + "\\Preview");
          if (RegKey == null)
          {
            MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(1010, "Unable to open registry key: " + MELRADEXBaseSource.cMELRADEX.ProductRegBaseKeyWithVer + "\\Preview");
            MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrRaise();
          }
        }

        if (RegKey != null)
        {
          // Size and position are stored as whole numbers. Width and Height are truncated by the
          // cast, while Top and Left are rounded by Convert.ToInt32. For example, 100.6 is stored
          // as 100 for the width and as 101 for the left edge.
          RegKey.SetValue("FormWidth", (int)Width);
          RegKey.SetValue("FormHeight", (int)Height);
          RegKey.SetValue("FormTop", Convert.ToInt32(Top));
          RegKey.SetValue("FormLeft", Convert.ToInt32(Left));
          // FormMax records whether the window was maximized, and RegistryValuesGet maximizes the
          // window again on the next start.
          if (WindowState == WindowState.Maximized)
          {
            RegKey.SetValue("FormMax", 1);
          }
          else
          {
            RegKey.SetValue("FormMax", 0);
          }
        }
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        if (RegKey != null)
        {
          RegKey.Close();
          RegKey = null;
        }
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    //-------------------------------------------
    private async void ProcessOverrideRequest(GlobalsPreview.OverrideMethods Action, bool AlterAllPaths, bool AskForPaths)
    {
      int RoutineIdx = 0;
      ObservableCollection<object> ItemList = null;
      FilePreviewItem SelectedFile = null;
      ObservableCollection<object> NodeList = null;
      // This local hides the SelectedFolder field, which stays unchanged during an override.
      TreeNodeItem SelectedFolder = null;
      long FileId = 0;
      int RelationId = 0;
      long FolderId = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.ProcessOverrideRequest", MELRADEXBase.EnterExitTraceLevels.Methods);
        // The status text is restored to the ready message in the finally block.
        cStatusBarMsg.StatusMsg = MELRADEXBaseSource.MELRADEX_Msg(3570);
        if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
        {
          MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("Action=" + Action.ToString() + ", AlterAllPaths=" + AlterAllPaths.ToString() + ", AskForPaths=" + AskForPaths.ToString(), true, true);
        }

        SelectedFile = null;
        ItemList = null;
        SelectedFolder = null;
        NodeList = null;
        // A grid selection wins over a tree selection. Its first item supplies the relation,
        // folder and file ids that are used for the dialog.
        if (FileGrid.SelectedItems.Count > 0) 
        {
          ItemList = FileGrid.SelectedItems;
          SelectedFile = (FilePreviewItem)ItemList[0];
          RelationId = SelectedFile.RelationId;
          FolderId = SelectedFile.FolderId;
          FileId = SelectedFile.FileId;
        }
        else if (NodesTree.SelectedItems.Count > 0)
        {
          // For a tree selection the first node supplies the ids, and FileId stays 0.
          NodeList = NodesTree.SelectedItems;
          SelectedFolder = (TreeNodeItem)NodeList[0];
          RelationId = SelectedFolder.RelationId;
          FolderId = SelectedFolder.FolderId;
          FileId = 0;
        }
        else
        {
          // With nothing selected in either place, the user is told to select something first and
          // nothing changes.
          GlobalsPreview.g_WPFThemes.DisplayAlert(MELRADEXBaseSource.MELRADEX_Msg(3571) + MELRADEXBaseSource.MELRADEX_Msg(3572), this);
          return;
        }

        if (AskForPaths)
        {
          // When the dialog is used, this method leaves OverrideSourcePathId and
          // OverrideDestRootIds as they are, and the override methods read those fields afterward.
          OverrideForm OverrideWindow = new OverrideForm();

          OverrideWindow.Owner = this;
          OverrideWindow.DataContext = OverrideWindow;
          OverrideWindow.Initialize(FileId, RelationId, Action);
          // Cancelling the dialog ends the request before any row is changed.
          if (!OverrideWindow.WaitForUser())
          {
            return;
          }
        }
        else
        {
          // Without the path dialog, no source root is set. Destinations are every root of the
          // selected item's relation for an all-paths request or Undo, and none otherwise.
          OverrideSourcePathId = Guid.Empty;
          OverrideDestRootIds.Clear();
          if (AlterAllPaths || Action == GlobalsPreview.OverrideMethods.UndoOverride)
          {
            OverrideDestRootIds = GlobalsPreview.g_RootList.Where(rp => rp.RelationId == RelationId).Select(rp => rp.RootPathId).ToList();
          }
        }

        if (ItemList != null)
        {
          ObservableCollection<ZendaTec.FileVersion> VersionList;
          SelectVersionForm VersionSelect;
          ZendaTec.FileVersion SelectedVersion;

          // One database context serves all selected files. Each OverrideFile call saves its own
          // changes through it.
          using (SureSyncEntitiesWrapper EntitiesWrapper = GlobalsPreview.cSyncDBAccess.CreateSureSyncEntitiesWrapper())
          {
            SureSyncEntities EntitiesContext = EntitiesWrapper.SureSyncEntities;
            foreach (FilePreviewItem SelectedFileWithinLoop in ItemList)
            {
              SelectedFile = SelectedFileWithinLoop;
              SelectedVersion = null;
              // For an archive-version override, the versions of each file are fetched. A file
              // with no versions gets an alert and is skipped.
              if (Action == GlobalsPreview.OverrideMethods.ArchiveVersion)
              {
                VersionList = await GetFileVersions(SelectedFileWithinLoop);
                if (VersionList.Count == 0)
                {
                  GlobalsPreview.g_WPFThemes.DisplayAlert(String.Format("No version information returned for {0}." + System.Environment.NewLine + "Skipping file.", SelectedFileWithinLoop.FileName), null, null, WindowStartupLocation.CenterOwner, "Select Versions");
                  continue;
                }
                if (VersionList == null || VersionList.Count == 0)
                {
                  return;
                }
                // The user picks a version for this one file in a dialog owned by this window.
                VersionSelect = new SelectVersionForm(SelectedFileWithinLoop.FileName, VersionList);
                VersionSelect.Owner = this;
                if (!VersionSelect.ShowDialog() == true)
                {
                  return;
                }
                if (VersionSelect.SelectedVersion != null)
                {
                  // A chosen version with SkipFile set skips this file. With no version chosen,
                  // the file is still overridden, only without version data.
                  if (VersionSelect.SkipFile)
                  {
                    continue;
                  }
                  SelectedVersion = VersionSelect.SelectedVersion;
                }  
              }
              // A failed override stops the loop. Files handled before it keep their saved
              // changes.
              if (!OverrideFile(Action, SelectedFileWithinLoop, SelectedVersion, EntitiesContext))
              {
                break;
              }
              SelectedVersion = null;
            }
          }
          // The grid is rebuilt for the folder of the last file the loop reached.
          int Rel = SelectedFile.RelationId;
          long Folder = SelectedFile.FolderId;


          // ************
          // ** called with 'await' because this will launch as a seperate thread
          // ** otherwise will hang the screen
          await BuildFileList(Rel, Folder);
          // ************
        }
        else if (NodeList != null)
        {
          // Each tree request starts with no subfolder choice, so the subfolder question is asked
          // again for this request.
          m_SubMethod = SubFolderMethods.Unknown;
          foreach (TreeNodeItem FolderToUpdate in NodeList)
          {
            // A folder that is skipped, refused in the dialog or fails returns false and ends the
            // loop over the selected folders.
            if (! await OverrideFolder(Action, FolderToUpdate, AlterAllPaths, false))
            {
              break;
            }
            // After each folder the grid is rebuilt from the ids of the first selected node.
            await BuildFileList(RelationId, FolderId);
          }
        }

      }
      catch (Exception ex)
      {
        GlobalsPreview.PreviewAssertNotify(ex);
      }
      finally
      {
        cStatusBarMsg.StatusMsg = MELRADEXBaseSource.MELRADEX_Msg(5442);
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    //-------------------------------------------
    //
    //-------------------------------------------
    private async Task<bool> OverrideFolder(GlobalsPreview.OverrideMethods Action, TreeNodeItem SelectedFolder, bool AlterAllPaths, bool IsSubfolder)
    {
      int RoutineIdx = 0;
      bool RetVal = false;
      
      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.OverrideFolder", MELRADEXBase.EnterExitTraceLevels.Methods);

        if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
        {
          MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("Overriding '" + SelectedFolder.DisplayName + "' with Action=" + Action.ToString(), true, true);
        }

        string FullFolderName = SelectedFolder.FullPath;
        string FolderName = SelectedFolder.DisplayName;
        int RelationId = SelectedFolder.RelationId;
        long FolderId = SelectedFolder.FolderId;

        // Delete or Skip on all paths processes every subfolder without asking.
        if (Action == GlobalsPreview.OverrideMethods.Delete || Action == GlobalsPreview.OverrideMethods.Skip)
        {
          if (AlterAllPaths)
          {
            m_SubMethod = SubFolderMethods.ProcessAll;
          }
        }

        // For a subfolder with no choice made yet, the options dialog runs first. Dismissing it
        // returns false and leaves this subfolder untouched.
        if (m_SubMethod == SubFolderMethods.Unknown)
        {
          if (IsSubfolder)
          {
            SubfolderOptionsForm SubItemOptions;
            SubItemOptions = new SubfolderOptionsForm();
            SubItemOptions.Owner = this;
            SubItemOptions.DataContext = SubItemOptions;
            if (!SubItemOptions.GetUserResponse(Action))
            {
              return RetVal;
            }
          }
        }

        bool Process;
        Process = false;
        // With AskUser each folder is asked about separately. Yes processes it. No skips it and
        // its children. Cancel skips it as well and sets DontProcess, so later folders are skipped
        // too. ProcessAll and Unknown process the folder, and DontProcess skips it.
        if (m_SubMethod == SubFolderMethods.AskUser)
        {
          MessageBoxResult YesNoCancel = MessageBoxResult.None;
          switch (Action)
          {
            case GlobalsPreview.OverrideMethods.Skip:
              {
                YesNoCancel = MessageBox.Show(MELRADEXBaseSource.MELRADEX_Msg(1714, FullFolderName), MELRADEXBaseSource.MELRADEX_Msg(1715), MessageBoxButton.YesNoCancel, MessageBoxImage.Question);
                break;
              }
            case GlobalsPreview.OverrideMethods.UndoOverride:
              {
                YesNoCancel = MessageBox.Show(MELRADEXBaseSource.MELRADEX_Msg(1716, FullFolderName), MELRADEXBaseSource.MELRADEX_Msg(1715), MessageBoxButton.YesNoCancel, MessageBoxImage.Question);
                break;
              }
            case GlobalsPreview.OverrideMethods.Compare:
              {
                YesNoCancel = MessageBox.Show(MELRADEXBaseSource.MELRADEX_Msg(2194) + "\r\n" + FullFolderName, MELRADEXBaseSource.MELRADEX_Msg(1715), MessageBoxButton.YesNoCancel, MessageBoxImage.Question);
                break;
              }
            default:
              {
                YesNoCancel = MessageBox.Show(MELRADEXBaseSource.MELRADEX_Msg(1717, FullFolderName), MELRADEXBaseSource.MELRADEX_Msg(1715), MessageBoxButton.YesNoCancel, MessageBoxImage.Question);
                break;
              }
          }
          if (YesNoCancel == MessageBoxResult.Cancel)
          {
            m_SubMethod = SubFolderMethods.DontProcess;
          }
          else if (YesNoCancel == MessageBoxResult.Yes)
          {
            Process = true;
          }
        }
        else if (m_SubMethod == SubFolderMethods.ProcessAll)
        {
          Process = true;
        }
        else if (m_SubMethod == SubFolderMethods.Unknown)
        {
          Process = true;
        }

        if (!Process)
        {
          return RetVal;
        }

        // The folder is browsed first, so files that exist on disk but have no Preview row get one
        // before the overrides below run.
        await SendBrowseCommand(SelectedFolder);

        using (SureSyncEntitiesWrapper EntitiesWrapper = GlobalsPreview.cSyncDBAccess.CreateSureSyncEntitiesWrapper())
        {
          SureSyncEntities EntitiesContext = EntitiesWrapper.SureSyncEntities;

          // This first pass rewrites the folder's own rows: those in the folder whose name is the
          // folder's display name. The rows are tracked, so the changes can be saved.
          List<Preview> ExistingPreviewRows = EntityHelper.ExecuteLinqQuery(() => EntitiesContext.Previews.Where(r => r.RelationId == SelectedFolder.RelationId && r.FolderId == SelectedFolder.FolderId && r.FileName == SelectedFolder.DisplayName).OrderBy(r => r.SourceRootId).ThenBy(r => r.OrigDestRootId).ToList()
                                                                          , "ExistingPreviewRows"
                                                                          );
          if (ExistingPreviewRows.Count > 0)
          {
            // Clear out the SourceRootId and the DestRootId
            foreach (Preview PreviewRow in ExistingPreviewRows)
            {
              // later will set the Source and DestRootId fields
              if (PreviewRow.SourceRootId != Guid.Empty)
              {
                PreviewRow.SourceRootId = Guid.Empty;
              }
              if (PreviewRow.DestRootId != Guid.Empty)
              {
                PreviewRow.DestRootId = Guid.Empty;
              }
              if (PreviewRow.FileAction != (int)FileTaskRequest.ActionRequests.None)
              {
                PreviewRow.FileAction = Convert.ToByte(FileTaskRequest.ActionRequests.None);
              }
            }
            // The loop below gives each chosen destination root one row, either an existing one or
            // a new one.
            Preview TargetFilePreviewRow;

            // So above added all potential DestRootId's
            foreach (Guid DestRootId in OverrideDestRootIds)
            {
              // A row is reused when its current or original destination is this root. Undo never
              // creates rows, so a root without a row is skipped.
              TargetFilePreviewRow = ExistingPreviewRows.Where(p => p.DestRootId == DestRootId || p.OrigDestRootId == DestRootId).FirstOrDefault();
              if (TargetFilePreviewRow == null)
              {
                if (Action == GlobalsPreview.OverrideMethods.UndoOverride)
                {
                  continue;
                }
                // A new row takes its identity and archive fields from the first existing row, has
                // zero dates, sizes and attributes, and starts with the user-action flag.
                TargetFilePreviewRow = new Preview();
                TargetFilePreviewRow.OrigDestRootId = Guid.Empty;
                TargetFilePreviewRow.OrigSourceRootId = Guid.Empty;
                TargetFilePreviewRow.RelationId = SelectedFolder.RelationId;
                TargetFilePreviewRow.OrigFileAction = (int)FileTaskRequest.ActionRequests.None;
                TargetFilePreviewRow.FileName = FolderName;
                TargetFilePreviewRow.FileId = ExistingPreviewRows[0].FileId;
                TargetFilePreviewRow.FolderId = SelectedFolder.FolderId;
                TargetFilePreviewRow.ScheduleId = ExistingPreviewRows[0].ScheduleId;
                // Each new row gets the next negative event id, for example -3 after -1 and -2
                // have been used.
                TargetFilePreviewRow.EventId = PreviewEventId;
                PreviewEventId -= 1;
                TargetFilePreviewRow.RuleNum = ExistingPreviewRows[0].RuleNum;
                TargetFilePreviewRow.ArchiveFileVerNum = ExistingPreviewRows[0].ArchiveFileVerNum;
                TargetFilePreviewRow.USN = ExistingPreviewRows[0].USN;
                TargetFilePreviewRow.NewFileName = ExistingPreviewRows[0].NewFileName;
                TargetFilePreviewRow.NewFolderId = ExistingPreviewRows[0].NewFolderId;
                TargetFilePreviewRow.TriggerRootIdx = ExistingPreviewRows[0].TriggerRootIdx;
                TargetFilePreviewRow.ArchiveVerPrior = ExistingPreviewRows[0].ArchiveVerPrior;
                TargetFilePreviewRow.FileHistoryFlags = ExistingPreviewRows[0].FileHistoryFlags;
                TargetFilePreviewRow.ArchiveType = ExistingPreviewRows[0].ArchiveType;
                TargetFilePreviewRow.NumVersions = ExistingPreviewRows[0].NumVersions;
                TargetFilePreviewRow.ArchiveSelVerNum = ExistingPreviewRows[0].ArchiveSelVerNum;
                TargetFilePreviewRow.SourceModDate = MELRADEXBase.DBDateZero;
                TargetFilePreviewRow.SourceCreateDate = MELRADEXBase.DBDateZero;
                TargetFilePreviewRow.SourceFileSize = 0;
                TargetFilePreviewRow.SourceAttr = 0;
                TargetFilePreviewRow.DestModDate = MELRADEXBase.DBDateZero;
                TargetFilePreviewRow.DestCreateDate = MELRADEXBase.DBDateZero;
                TargetFilePreviewRow.DestFileSize = 0;
                TargetFilePreviewRow.DestAttr = 0;
                TargetFilePreviewRow.Flags = (int)ActionStateCodes.AttrUserAction;

                EntitiesContext.Previews.Add(TargetFilePreviewRow);
              }

              // Undo restores the original action and roots and clears the user-action flag. Every
              // other method sets this destination, the chosen source and the mapped action, and
              // sets the flag.
              if (Action == GlobalsPreview.OverrideMethods.UndoOverride)
              {
                TargetFilePreviewRow.FileAction = Convert.ToByte(TargetFilePreviewRow.OrigFileAction);
                TargetFilePreviewRow.SourceRootId = TargetFilePreviewRow.OrigSourceRootId;
                TargetFilePreviewRow.DestRootId = TargetFilePreviewRow.OrigDestRootId;
                TargetFilePreviewRow.Flags &= ~(int)ActionStateCodes.AttrUserAction;
              }
              else
              {
                TargetFilePreviewRow.DestRootId = DestRootId;
                if (OverrideSourcePathId != Guid.Empty)
                {
                  TargetFilePreviewRow.SourceRootId = OverrideSourcePathId;
                }
                else
                {
                  TargetFilePreviewRow.SourceRootId = Guid.Empty;
                }
                TargetFilePreviewRow.FileAction = Convert.ToByte(GetOverriderFileAction(Action));
                TargetFilePreviewRow.Flags |= (int)ActionStateCodes.AttrUserAction;
              }
            }
            // The folder-row changes are saved only when the folder had rows to change.
            GlobalsPreview.cSyncDBAccess.SaveChanges(EntitiesContext);
          }
        }
        // The second pass uses a fresh context to read the folder's filtered rows and overrides
        // every file in it. Rows whose source or destination attributes carry the directory bit
        // are left out.
        using (SureSyncEntitiesWrapper EntitiesWrapper = GlobalsPreview.cSyncDBAccess.CreateSureSyncEntitiesWrapper())
        {
          SureSyncEntities EntitiesContext = EntitiesWrapper.SureSyncEntities;

          IQueryable<Preview> RawQuery = EntitiesContext.Previews.AsNoTracking().Where(r => r.RelationId == RelationId && r.FolderId == FolderId);
          RawQuery = AddPreviewFilter(RawQuery);
          List<Preview> PreviewRows = EntityHelper.ExecuteLinqQuery(() => RawQuery.OrderBy(r => r.FileName).ThenBy(r => r.SourceRootId).ThenBy(r => r.DestRootId).ToList()
                                                                    , "PreviewRowsInFolder"
                                                                    );

          string PreviousFileName = "";
          FilePreviewItem TargetFile = null;
          ZendaTec.FileVersion SelectedVersion = null;
          foreach (Preview PreviewRow in PreviewRows)
          {
            if ((PreviewRow.DestAttr & (int)FileAttributes.Directory) == 0 && (PreviewRow.SourceAttr & (int)FileAttributes.Directory) == 0)
            {
              // Rows with the same name are folded into one item. When the name changes, the
              // finished item is overridden without saving and an item for the new name is
              // started. Names are compared with case here.
              if (PreviewRow.FileName != PreviousFileName)
              {
                if (TargetFile != null)
                {
                  OverrideFile(Action, TargetFile, SelectedVersion, EntitiesContext, false);
                }
                PreviousFileName = PreviewRow.FileName;
                SelectedVersion = null;
                TargetFile = BuildFilePreviewItem(PreviewRow, null);
                // For an archive-version override a version is picked for each file. A cancelled
                // dialog, an empty list or SkipFile leave SelectedVersion null, and the file is
                // then overridden without version data.
                if (Action == GlobalsPreview.OverrideMethods.ArchiveVersion)
                {
                  ObservableCollection<ZendaTec.FileVersion> VersionList = await GetFileVersions(TargetFile);

                  if (VersionList != null && VersionList.Count > 0)
                  {
                    SelectVersionForm VersionSelect = new SelectVersionForm(MELRADEXBaseSource.cMELRADEX.MELRADEX_BackslashAtEnd(SelectedFolder.FullPath, @"\") + PreviewRow.FileName, VersionList);
                    VersionSelect.Owner = this;
                    if (VersionSelect.ShowDialog() == true)
                    {
                      if (VersionSelect.SelectedVersion != null && VersionSelect.SkipFile == false)
                      {
                        SelectedVersion = VersionSelect.SelectedVersion;
                      }
                    }
                  }

                }
              }
              else
              {
                TargetFile = BuildFilePreviewItem(PreviewRow, TargetFile);
              }
            }
          }
          // The last group has no following name change, so it is overridden here.
          if (TargetFile != null)
          {
            OverrideFile(Action, TargetFile, SelectedVersion, EntitiesContext, false);
            TargetFile = null;
          }
          // One save covers all the files of the folder.
          GlobalsPreview.cSyncDBAccess.SaveChanges(EntitiesContext);

          if (m_SubMethod != SubFolderMethods.DontProcess)
          {
            // Child nodes whose tree item is not expanded have their Children emptied before the
            // recursive call. The result of each call is not checked, so one failing subfolder
            // does not stop its siblings.
            foreach (TreeNodeItem Child in SelectedFolder.Children)
            {
              RadTreeViewItem ParentNodeItem = NodesTree.ContainerFromItemRecursive(Child);
              if (ParentNodeItem == null || !ParentNodeItem.IsExpanded)
              {
                Child.Children.Clear();
              }
              await OverrideFolder(Action, Child, AlterAllPaths, true);
            }
          }
        }
        // True tells ProcessOverrideRequest that this folder was processed, so it continues with
        // the next selected folder.
        RetVal = true;
      }
      catch (Exception ex)
      {
        GlobalsPreview.PreviewAssertNotify(ex);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }

      return RetVal;
    }

    //-------------------------------------------
    //
    //-------------------------------------------
    private bool OverrideFile(GlobalsPreview.OverrideMethods Action, FilePreviewItem SelectedFile, ZendaTec.FileVersion SelectedVersion, SureSyncEntities EntitiesContext, bool UpdateDBOnExit = true)
    {
      int RoutineIdx = 0;
      bool RetVal = false;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.OverrideFile", MELRADEXBase.EnterExitTraceLevels.Methods);

        if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
        {
          MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("Overriding '" + SelectedFile.FileName + "' with Action=" + Action.ToString(), true, true);
        }

        // A file item whose first path entry has the directory attribute is left alone and false
        // is returned, which ends ProcessOverrideRequest's grid loop.
        if (SelectedFile.FileDetailsForPaths.Values.ElementAtOrDefault(0).Attr.HasFlag(FileAttributes.Directory))
        {
          if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
          {
            MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("'" + SelectedFile.FileName + "' is a folder, override skipped", true, true);
          }
          return RetVal;
        }

        // Undo always works on every root of the file's relation, so any row of the file
        // that once had one of those roots as a destination can be restored. Whatever the path
        // dialog chose is replaced.
        if (Action == GlobalsPreview.OverrideMethods.UndoOverride)
        {
          OverrideDestRootIds.Clear();
          OverrideDestRootIds = GlobalsPreview.g_RootList.Where(rp => rp.RelationId == SelectedFile.RelationId).Select(rp => rp.RootPathId).ToList();
        }

        // Tracked query of every row of the file, sorted by source root and original destination,
        // so the changes below are saved through EntitiesContext.
        List<Preview> ExistingPreviewRows = EntityHelper.ExecuteLinqQuery(() => EntitiesContext.Previews.Where(r => r.RelationId == SelectedFile.RelationId && r.FolderId == SelectedFile.FolderId && r.FileName == SelectedFile.FileName).OrderBy(r => r.SourceRootId).ThenBy(r => r.OrigDestRootId).ToList()
                                                                    , "ExistingPreviewRows"
                                                                    );

        // Clear out the SourceRootId and the DestRootId
        Preview OriginalSource = null;
        // Every row of the file is first cleared of source, destination and action, so roots that
        // are not in OverrideDestRootIds end up with none of them. OriginalSource becomes the last
        // row in sort order that has an original source root.
        foreach (Preview PreviewRow in ExistingPreviewRows)
        {
          if (PreviewRow.OrigSourceRootId != Guid.Empty)
          {
            OriginalSource = PreviewRow;
          }
          // later will set the Source and DestRootId fields
          if (PreviewRow.SourceRootId != Guid.Empty)
          {
            PreviewRow.SourceRootId = Guid.Empty;
          }
          if (PreviewRow.DestRootId != Guid.Empty)
          {
            PreviewRow.DestRootId = Guid.Empty;
          }
          if (PreviewRow.FileAction != (int)FileTaskRequest.ActionRequests.None)
          {
            PreviewRow.FileAction = Convert.ToByte(FileTaskRequest.ActionRequests.None);
          }
        }
        Preview SourcePreviewRow = null;
        // With a chosen source, its file data comes from the row that originally had it as source
        // or, failing that, from a row that had it as a destination.
        if (OverrideSourcePathId != Guid.Empty)
        {
          if (OriginalSource != null && OverrideSourcePathId == OriginalSource.OrigSourceRootId)
          {
            SourcePreviewRow = OriginalSource;
          }
          else
          {
            SourcePreviewRow = ExistingPreviewRows.Where(p => p.DestRootId == OverrideSourcePathId || p.OrigDestRootId == OverrideSourcePathId).FirstOrDefault();
          }
        }

        // So above added all potential DestRootId's
        foreach (Guid DestRootId in OverrideDestRootIds)
        {
          // For example, Delete with roots A, B and C reuses the row whose original destination is
          // B and creates rows for A and C. All three get their destination set, FileAction Delete
          // and the user-action flag.
          Preview TargetFilePreviewRow = ExistingPreviewRows.Where(p => p.DestRootId == DestRootId || p.OrigDestRootId == DestRootId).FirstOrDefault();
          if (TargetFilePreviewRow == null)
          {
            if (Action == GlobalsPreview.OverrideMethods.UndoOverride)
            {
              continue;
            }
            // A new row takes its identity, rule and archive fields from the grid item. Narrower
            // columns take cast values.
            TargetFilePreviewRow = new Preview();
            TargetFilePreviewRow.OrigDestRootId = Guid.Empty;
            TargetFilePreviewRow.OrigSourceRootId = Guid.Empty;
            TargetFilePreviewRow.RelationId = SelectedFile.RelationId;
            TargetFilePreviewRow.OrigFileAction = (int)FileTaskRequest.ActionRequests.None;
            TargetFilePreviewRow.FileName = SelectedFile.FileName;
            TargetFilePreviewRow.FileId = SelectedFile.FileId;
            TargetFilePreviewRow.FolderId = SelectedFile.FolderId;
            TargetFilePreviewRow.ScheduleId = SelectedFile.ScheduleId;
            TargetFilePreviewRow.EventId = PreviewEventId;
            PreviewEventId -= 1;
            TargetFilePreviewRow.RuleNum = (short)SelectedFile.RuleNum;
            TargetFilePreviewRow.ArchiveFileVerNum = SelectedFile.ArchiveFileVerNum;
            TargetFilePreviewRow.USN = SelectedFile.USN;
            TargetFilePreviewRow.NewFileName = SelectedFile.NewFileName;
            TargetFilePreviewRow.NewFolderId = SelectedFile.NewFolderId;
            TargetFilePreviewRow.TriggerRootIdx = (short)SelectedFile.TriggerRootIdx;
            TargetFilePreviewRow.ArchiveVerPrior = SelectedFile.ArchiveVerPrior;
            TargetFilePreviewRow.FileHistoryFlags = SelectedFile.FileHistoryFlags;
            TargetFilePreviewRow.ArchiveType = (byte)SelectedFile.ArchiveType;
            TargetFilePreviewRow.NumVersions = (short)SelectedFile.NumVersions;
            TargetFilePreviewRow.ArchiveSelVerNum = SelectedFile.ArchiveSelVerNum;
            TargetFilePreviewRow.DestModDate = MELRADEXBase.DBDateZero;
            TargetFilePreviewRow.DestCreateDate = MELRADEXBase.DBDateZero;
            TargetFilePreviewRow.DestFileSize = 0;
            TargetFilePreviewRow.DestAttr = 0;
            TargetFilePreviewRow.Flags = (int)ActionStateCodes.AttrUserAction;
            // With an original source known, the new destination row shows that source's file data
            // as its destination data.
            if (OriginalSource != null)
            {
              TargetFilePreviewRow.DestAttr = OriginalSource.SourceAttr;
              TargetFilePreviewRow.DestCreateDate = OriginalSource.SourceCreateDate;
              TargetFilePreviewRow.DestFileSize = OriginalSource.SourceFileSize;
              TargetFilePreviewRow.DestModDate = OriginalSource.SourceModDate;
            }
            // The new row's source data comes from the row that holds the chosen source, read from
            // its source or its destination side; with no such row the source data stays zero.
            if (SourcePreviewRow != null)
            {
              if (SourcePreviewRow.SourceRootId == OverrideSourcePathId)
              {
                TargetFilePreviewRow.SourceModDate = SourcePreviewRow.SourceModDate;
                TargetFilePreviewRow.SourceCreateDate = SourcePreviewRow.SourceCreateDate;
                TargetFilePreviewRow.SourceFileSize = SourcePreviewRow.SourceFileSize;
                TargetFilePreviewRow.SourceAttr = SourcePreviewRow.SourceAttr;
              }
              else
              {
                TargetFilePreviewRow.SourceModDate = SourcePreviewRow.DestModDate;
                TargetFilePreviewRow.SourceCreateDate = SourcePreviewRow.DestCreateDate;
                TargetFilePreviewRow.SourceFileSize = SourcePreviewRow.DestFileSize;
                TargetFilePreviewRow.SourceAttr = SourcePreviewRow.DestAttr;
              }
            }
            else
            {
              TargetFilePreviewRow.SourceModDate = MELRADEXBase.DBDateZero;
              TargetFilePreviewRow.SourceCreateDate = MELRADEXBase.DBDateZero;
              TargetFilePreviewRow.SourceFileSize = 0;
              TargetFilePreviewRow.SourceAttr = 0;
            }

            // The new row is only added to the context here; it is written to the table by the
            // save below or by the caller.
            EntitiesContext.Previews.Add(TargetFilePreviewRow);
          }

          // Undo puts back the original action and roots that were cleared above and removes the
          // user-action flag.
          if (Action == GlobalsPreview.OverrideMethods.UndoOverride)
          {
            TargetFilePreviewRow.FileAction = Convert.ToByte(TargetFilePreviewRow.OrigFileAction);
            TargetFilePreviewRow.SourceRootId = TargetFilePreviewRow.OrigSourceRootId;
            TargetFilePreviewRow.DestRootId = TargetFilePreviewRow.OrigDestRootId;
            TargetFilePreviewRow.Flags &= ~(int)ActionStateCodes.AttrUserAction;
          }
          else
          {
            // Every other method points the row at this destination and the chosen source, or at
            // no source, and stores the mapped action.
            TargetFilePreviewRow.DestRootId = DestRootId;
            if (OverrideSourcePathId != Guid.Empty)
            {
              TargetFilePreviewRow.SourceRootId = OverrideSourcePathId;
            }
            else
            {
              TargetFilePreviewRow.SourceRootId = Guid.Empty;
            }
            TargetFilePreviewRow.FileAction = Convert.ToByte(GetOverriderFileAction(Action));
            TargetFilePreviewRow.Flags |= (int)ActionStateCodes.AttrUserAction; 
            
            // A chosen archive version replaces the source data and sets both archive version
            // numbers to that version.
            if (SelectedVersion != null)
            {
              TargetFilePreviewRow.SourceAttr = (int)SelectedVersion.FileAttributes;
              TargetFilePreviewRow.SourceCreateDate = SelectedVersion.CreateDate;
              TargetFilePreviewRow.SourceFileSize = SelectedVersion.FileSize;
              TargetFilePreviewRow.SourceModDate = SelectedVersion.ModDate;
              TargetFilePreviewRow.ArchiveSelVerNum = SelectedVersion.VersionNumber;
              TargetFilePreviewRow.ArchiveFileVerNum = SelectedVersion.VersionNumber;
              TargetFilePreviewRow.ArchiveType = Convert.ToByte(SelectedVersion.ArchiveType);
              TargetFilePreviewRow.Flags |= (int)ActionStateCodes.AttrUserAction;
            }
          }
        }
        // OverrideFolder passes false and saves once for the whole folder.
        if (UpdateDBOnExit)
        {
          GlobalsPreview.cSyncDBAccess.SaveChanges(EntitiesContext);
        }
        RetVal = true;
      }
      catch (Exception ex)
      {
        GlobalsPreview.PreviewAssertNotify(ex);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }

      return RetVal;
    }

    //-------------------------------------------
    //  
    //-------------------------------------------
    private FileTaskRequest.ActionRequests GetOverriderFileAction(GlobalsPreview.OverrideMethods OverrideAction)
    {
      FileTaskRequest.ActionRequests InpAction = FileTaskRequest.ActionRequests.None;

      InpAction = FileTaskRequest.ActionRequests.None;
      // Copy maps to Replace, and Compare, Delete and Move map to their own actions. Undo, Ignore,
      // ArchiveVersion and any method not listed, such as Skip, give None.
      switch (OverrideAction)
      {
        case GlobalsPreview.OverrideMethods.Compare:
          InpAction = FileTaskRequest.ActionRequests.Compare;
          break;
        case GlobalsPreview.OverrideMethods.Copy:
          InpAction = FileTaskRequest.ActionRequests.Replace;
          break;
        case GlobalsPreview.OverrideMethods.Delete:
          InpAction = FileTaskRequest.ActionRequests.Delete;
          break;
        case GlobalsPreview.OverrideMethods.Move:
          InpAction = FileTaskRequest.ActionRequests.Move;
          break;
        case GlobalsPreview.OverrideMethods.UndoOverride:
          break;                    
        case GlobalsPreview.OverrideMethods.IgnoreOverride:
          break;                    
        case GlobalsPreview.OverrideMethods.ArchiveVersion:
          break;                    
      }
      return InpAction;
    }

    //-------------------------------------------
    //  
    //-------------------------------------------
    private string GetFileActionIconString(int InpFileAction)
    {
      int RoutineIdx = 0;
      FileTaskRequest.ActionRequests FileAction = FileTaskRequest.ActionRequests.None;
      String IconStyle = "";

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.GetFileActionIconString", MELRADEXBase.EnterExitTraceLevels.Methods);
        FileAction = (FileTaskRequest.ActionRequests)InpFileAction;
        // Actions without an icon return an empty style, and Move reuses the Replace icon. A value
        // outside the listed actions throws, is reported through PreviewAssertNotify, and yields
        // an empty style.
        switch (FileAction)
        {
          case FileTaskRequest.ActionRequests.None:
            {
              IconStyle = "";
              break;
            }
          case FileTaskRequest.ActionRequests.Alter:
            {
              IconStyle = "StyleActionAlterIcon";
              break;
            }
          case FileTaskRequest.ActionRequests.ArchiveAdd:
            {
              IconStyle = "StyleActionArchiveAddIcon";
              break;
            }
          case FileTaskRequest.ActionRequests.ArchiveAlter:
            {
              IconStyle = "StyleActionArchiveAlterIcon";
              break;
            }
          case FileTaskRequest.ActionRequests.ArchiveDelete:
            {
              IconStyle = "StyleActionArchiveDeleteIcon";
              break;
            }
          case FileTaskRequest.ActionRequests.ArchiveMove:
            {
              IconStyle = "";
              break;
            }
          case FileTaskRequest.ActionRequests.ArchiveRename:
            {
              IconStyle = "";
              break;
            }
          case FileTaskRequest.ActionRequests.Compare:
            {
              IconStyle = "";
              break;
            }
          case FileTaskRequest.ActionRequests.CompareRow:
            {
              IconStyle = "";
              break;
            }
          case FileTaskRequest.ActionRequests.Replace:
            {
              IconStyle = "StyleActionReplaceIcon";
              break;
            }
          case FileTaskRequest.ActionRequests.ReplaceUpdated:
            {
              IconStyle = "";
              break;
            }
          case FileTaskRequest.ActionRequests.Add:
            {
              IconStyle = "StyleActionAddIcon";
              break;
            }
          case FileTaskRequest.ActionRequests.Delete:
            {
              IconStyle = "StyleActionDeleteIcon";
              break;
            }
          case FileTaskRequest.ActionRequests.FileDBVerify:
            {
              IconStyle = "";
              break;
            }
          case FileTaskRequest.ActionRequests.ArchiveUpdate:
            {
              IconStyle = "";
              break;
            }
          case FileTaskRequest.ActionRequests.ArchiveRestoreUpdated:
            {
              IconStyle = "";
              break;
            }
          case FileTaskRequest.ActionRequests.UndeleteAdd:
            {
              IconStyle = "";
              break;
            }
          case FileTaskRequest.ActionRequests.ArchiveRestore:
            {
              IconStyle = "";
              break;
            }
          case FileTaskRequest.ActionRequests.AlterSource:
            {
              IconStyle = "";
              break;
            }
          case FileTaskRequest.ActionRequests.ArchiveAlterSource:
            {
              IconStyle = "";
              break;
            }
          case FileTaskRequest.ActionRequests.Move:
            {
              IconStyle = "StyleActionReplaceIcon";
              break;
            }
          case FileTaskRequest.ActionRequests.ReplaceWithChild:
            {
              IconStyle = "";
              break;
            }
          case FileTaskRequest.ActionRequests.AddSubtree:
            {
              IconStyle = "";
              break;
            }
          case FileTaskRequest.ActionRequests.Compress:
            {
              IconStyle = "";
              break;
            }
          case FileTaskRequest.ActionRequests.EncyptAdd:
            {
              IconStyle = "";
              break;
            }
          case FileTaskRequest.ActionRequests.Archive:
            {
              IconStyle = "";
              break;
            }
          case FileTaskRequest.ActionRequests.EncyptUpdate:
            {
              IconStyle = "";
              break;
            }
          case FileTaskRequest.ActionRequests.Sanitize:
            {
              IconStyle = "";
              break;
            }
          case FileTaskRequest.ActionRequests.ReadFile:
            {
              IconStyle = "";
              break;
            }
          case FileTaskRequest.ActionRequests.DeleteTracking:
            {
              IconStyle = "";
              break;
            }
          case FileTaskRequest.ActionRequests.InitReplicaTime:
            {
              IconStyle = "";
              break;
            }
          case FileTaskRequest.ActionRequests.ArchiveDeleteTracking:
            {
              IconStyle = "";
              break;
            }
          case FileTaskRequest.ActionRequests.ArchiveInit:
            {
              IconStyle = "";
              break;
            }

          default:
            throw new System.ApplicationException("Unexpected FileAction received. ");

        }
      }
      catch (Exception ex)
      {
        GlobalsPreview.PreviewAssertNotify(ex);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
      return IconStyle;
    }


    //-------------------------------------------
    //  3 types of filters are currently possible
    //  Actions to display
    //  Check to see if source is included (checked by default)
    //  Check time stamps on Adds (if dest = zero when it's an add because it 
    //  wasn't previously there so can be added)
    //  Replaces should always show, but adding a timestamp check just in case.
    //-------------------------------------------
    private IQueryable<Preview> AddPreviewFilter(IQueryable<Preview> RawQuery)
    {
      IQueryable<Preview> FinalQuery = null;
      FinalQuery = RawQuery;
      // Side effect: the folders box is captured here for BuildFileList, which applies it in
      // memory after the query has run.
      m_DisplayFolders = Convert.ToBoolean(chkDisplayFolders.IsChecked);
      List<int> ActionsList = new List<int>();

      if (chkDisplayAdds.IsChecked == true)
      {
        ActionsList.Add((int)FileTaskRequest.ActionRequests.Add);
      }
      if (chkDisplayReplaces.IsChecked == true)
      {
        // The Replaces box lists only ReplaceWithChild. Plain Replace rows enter through the date
        // tests in the query below.
        ActionsList.Add((int)FileTaskRequest.ActionRequests.ReplaceWithChild);
      }
      if (chkDisplayDeletes.IsChecked == true)
      {
        ActionsList.Add((int)FileTaskRequest.ActionRequests.Delete);
        ActionsList.Add((int)FileTaskRequest.ActionRequests.ArchiveDelete);
      }
      if (chkDisplayAlters.IsChecked == true)
      {
        ActionsList.Add((int)FileTaskRequest.ActionRequests.Alter);
        ActionsList.Add((int)FileTaskRequest.ActionRequests.ArchiveAlter);
        ActionsList.Add((int)FileTaskRequest.ActionRequests.ArchiveRestore);
      }
      if (chkDisplayNoAction.IsChecked == true)
      {
        ActionsList.Add((int)FileTaskRequest.ActionRequests.None);
      }

      DateTime DateZero;
      // With no action box checked, the query is returned without filtering, so rows of every
      // action show.
      if (ActionsList.Count > 0)
      {
        bool IncludeSource;
        bool IncludeAdds;
        bool IncludeReplace;

        // The checkbox states and the zero date are copied into locals, so the query captures
        // plain values rather than control properties.
        IncludeSource = Convert.ToBoolean(chkDisplaySource.IsChecked);
        IncludeReplace = Convert.ToBoolean(chkDisplayReplaces.IsChecked);
        IncludeAdds = Convert.ToBoolean(chkDisplayAdds.IsChecked);
        DateZero = MELRADEXBase.DBDateZero;
        // A row passes when its action is listed, or it was overridden, or the source and date
        // tests hold. For example, a Replace row with DestModDate equal to DBDateZero passes with
        // Adds checked but not with only Replaces checked, while a Replace row with a real
        // destination date passes with Replaces checked.
        FinalQuery = FinalQuery.Where(r => ActionsList.Contains(r.FileAction)
                                        || r.FileAction != r.OrigFileAction
                                        || (IncludeSource && r.SourceRootId != Guid.Empty && r.FileAction != 0)
                                        || (IncludeAdds && r.DestModDate == DateZero && (r.FileAction == (int)FileTaskRequest.ActionRequests.Replace || r.FileAction == (int)FileTaskRequest.ActionRequests.ArchiveAdd))
                                        || (IncludeReplace && r.DestModDate != DateZero && r.FileAction == (int)FileTaskRequest.ActionRequests.Replace));
      }
      return FinalQuery;
    }

    //-------------------------------------------
    //  
    //-------------------------------------------
    private async void RunJobNowCommand_Executed(object sender, ExecutedRoutedEventArgs e)
    {
      int RoutineIdx = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.RunJobNowCommand_Executed", MELRADEXBase.EnterExitTraceLevels.Methods);
        // All work, including closing the window, happens in SendRunFromPreview.
        await SendRunFromPreview();
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    private void RunJobNowCommand_CanExecute(object sender, CanExecuteRoutedEventArgs e)
    {
      // Running needs a ready preview and no cancel in progress.
      e.CanExecute = (PreviewIsReady && !GlobalsPreview.g_CancellingPreview);
    }

    //-------------------------------------------
    //  
    //-------------------------------------------
    private async void CancelJobCommand_Executed(object sender, ExecutedRoutedEventArgs e)
    {
      int RoutineIdx = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.CancelJobCommand_Executed", MELRADEXBase.EnterExitTraceLevels.Methods);
        // The busy indicator shows while the cancel is sent; SendCancelJob turns it off in its
        // finally block.
        cStatusBarMsg.BusyIndicatorMessage = MELRADEXBaseSource.MELRADEX_Msg(6454);
        SetBusyIndicator(true, false);
        await SendCancelJob();
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    private void CancelJobCommand_CanExecute(object sender, CanExecuteRoutedEventArgs e)
    {
      // Disabled as soon as SendCancelJob sets g_CancellingPreview, which blocks a second cancel.
      e.CanExecute = (!GlobalsPreview.g_CancellingPreview);
    }

    //-------------------------------------------
    //  
    //-------------------------------------------
    private void OverrideCommand_Executed(object sender, ExecutedRoutedEventArgs e)
    {
      int RoutineIdx = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.OverrideCommand_Executed", MELRADEXBase.EnterExitTraceLevels.Methods);
        // Opening the override menu only records its help topic; the actual overrides run from
        // their own commands.
        m_HelpTopicId = "84";
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    //-------------------------------------------
    //        
    //-------------------------------------------
    private void OverrideCommand_CanExecute(object sender, CanExecuteRoutedEventArgs e)
    {
      e.CanExecute = false;
      // A "grid" parameter means the command came from the grid and needs a grid selection. Any
      // other parameter falls back to the tree selection. Nothing is enabled until PreviewIsReady
      // is true.
      if (PreviewIsReady)
      {
        if (e.Parameter != null && e.Parameter is string)
        {
          if (Convert.ToString(e.Parameter) == "grid")
          {
            e.CanExecute = FileGrid.SelectedItems != null && FileGrid.SelectedItems.Count != 0;
            return;
          }
        }
        e.CanExecute = NodesTree.SelectedItems != null && NodesTree.SelectedItems.Count != 0;
      }
    }

    //-------------------------------------------
    //  
    //-------------------------------------------
    private void FilterItemsCommand_Executed(object sender, ExecutedRoutedEventArgs e)
    {
      int RoutineIdx = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.FilterItemsCommand_Executed", MELRADEXBase.EnterExitTraceLevels.Methods);
        // The help topic is recorded while the drop-down is open. With the drop-down shut, the
        // changed flag is cleared so that only later checkbox changes trigger a rebuild.
        if (btnFilterItemsDropDown.IsOpen)
        {
          m_HelpTopicId = "83";
        }
        else
        {
          m_FilterItemsChanged = false;
        }
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    private void FilterItemsCommand_CanExecute(object sender, CanExecuteRoutedEventArgs e)
    {
      e.CanExecute = false;
      // Filter commands stay disabled while the busy indicator shows, and also before
      // BusyIndicator exists.
      if (BusyIndicator != null)
      {
        e.CanExecute = !BusyIndicator.IsBusy;
      }
    }

    //-------------------------------------------
    //  
    //-------------------------------------------
    private void FilterPathsCommand_Executed(object sender, ExecutedRoutedEventArgs e)
    {
      int RoutineIdx = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.FilterPathsCommand_Executed", MELRADEXBase.EnterExitTraceLevels.Methods);
        if (btnFilterPathsDropDown.IsOpen)
        {
          m_HelpTopicId = "83";
        }
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    private void FilterPathsCommand_CanExecute(object sender, CanExecuteRoutedEventArgs e)
    {
      e.CanExecute = false;
      if (BusyIndicator != null)
      {
        e.CanExecute = !BusyIndicator.IsBusy;
      }
    }

    //-------------------------------------------
    //  
    //-------------------------------------------
    private async void JobLogCommand_Executed(object sender, ExecutedRoutedEventArgs e)
    {
      int RoutineIdx = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.JobLogCommand_Executed", MELRADEXBase.EnterExitTraceLevels.Methods);
        await StartJobLog();
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    private void JobLogCommand_CanExecute(object sender, CanExecuteRoutedEventArgs e)
    {
      // The job log is always available; StartJobLog itself checks for a running job.
      e.CanExecute = true;
    }

    //-------------------------------------------
    //  
    //-------------------------------------------
    private void OverrideCopyCommand_Executed(object sender, ExecutedRoutedEventArgs e)
    {
      int RoutineIdx = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.OverrideCopyCommand_Executed", MELRADEXBase.EnterExitTraceLevels.Methods);
        btnOverrideDropDown.KeepOpen = false;
        // Copy, Move, Skip-some and Delete-some show the path dialog. Skip-all and Delete-all skip
        // it and target every root of the relation, and Undo skips it as well.
        ProcessOverrideRequest(GlobalsPreview.OverrideMethods.Copy, false, true);
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    private void OverrideCopyCommand_CanExecute(object sender, CanExecuteRoutedEventArgs e)
    {
      e.CanExecute = false;
      if (PreviewIsReady)
      {
        if (e.Parameter != null && e.Parameter is string)
        {
          if (Convert.ToString(e.Parameter) == "grid")
          {
            // Same selection rule as OverrideCommand_CanExecute: a grid parameter checks the grid,
            // otherwise the tree.
            e.CanExecute = FileGrid.SelectedItems != null && FileGrid.SelectedItems.Count != 0;
            return;
          }
        }
        e.CanExecute = NodesTree.SelectedItems != null && NodesTree.SelectedItems.Count != 0;
      }
    }

    //-------------------------------------------
    //  
    //-------------------------------------------
    private void OverrideMoveCommand_Executed(object sender, ExecutedRoutedEventArgs e)
    {
      int RoutineIdx = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.OverrideMoveCommand_Executed", MELRADEXBase.EnterExitTraceLevels.Methods);
        ProcessOverrideRequest(GlobalsPreview.OverrideMethods.Move, false, true);
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    private void OverrideMoveCommand_CanExecute(object sender, CanExecuteRoutedEventArgs e)
    {
      e.CanExecute = false;
      if (PreviewIsReady)
      {
        if (e.Parameter != null && e.Parameter is string)
        {
          if (Convert.ToString(e.Parameter) == "grid")
          {
            e.CanExecute = FileGrid.SelectedItems != null && FileGrid.SelectedItems.Count != 0;
            return;
          }
        }
        e.CanExecute = NodesTree.SelectedItems != null && NodesTree.SelectedItems.Count != 0;
      }
    }

    //-------------------------------------------
    //  
    //-------------------------------------------
    private void OverrideSkipAllCommand_Executed(object sender, ExecutedRoutedEventArgs e)
    {
      int RoutineIdx = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.btnOverrideSkipAll_Click", MELRADEXBase.EnterExitTraceLevels.Methods);
        // AlterAllPaths true with no dialog targets every root of the relation and makes
        // OverrideFolder process all subfolders without asking.
        ProcessOverrideRequest(GlobalsPreview.OverrideMethods.Skip, true, false);
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    private void OverrideSkipAllCommand_CanExecute(object sender, CanExecuteRoutedEventArgs e)
    {
      e.CanExecute = false;
      if (PreviewIsReady)
      {
        if (e.Parameter != null && e.Parameter is string)
        {
          if (Convert.ToString(e.Parameter) == "grid")
          {
            e.CanExecute = FileGrid.SelectedItems != null && FileGrid.SelectedItems.Count != 0;
            return;
          }
        }
        e.CanExecute = NodesTree.SelectedItems != null && NodesTree.SelectedItems.Count != 0;
      }
    }

    //-------------------------------------------
    //  
    //-------------------------------------------
    private void OverrideSkipSomeCommand_Executed(object sender, ExecutedRoutedEventArgs e)
    {
      int RoutineIdx = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.OverrideSkipSomeCommand_Executed", MELRADEXBase.EnterExitTraceLevels.Methods);
        ProcessOverrideRequest(GlobalsPreview.OverrideMethods.Skip, false, true);
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    private void OverrideSkipSomeCommand_CanExecute(object sender, CanExecuteRoutedEventArgs e)
    {
      e.CanExecute = false;
      if (PreviewIsReady)
      {
        if (e.Parameter != null && e.Parameter is string)
        {
          if (Convert.ToString(e.Parameter) == "grid")
          {
            e.CanExecute = FileGrid.SelectedItems != null && FileGrid.SelectedItems.Count != 0;
            return;
          }
        }
        e.CanExecute = NodesTree.SelectedItems != null && NodesTree.SelectedItems.Count != 0;
      }
    }

    //-------------------------------------------
    //  
    //-------------------------------------------
    private void OverrideDeleteAllCommand_Executed(object sender, ExecutedRoutedEventArgs e)
    {
      int RoutineIdx = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.OverrideDeleteAllCommand_Executed", MELRADEXBase.EnterExitTraceLevels.Methods);
        // Same as skip-all but deletes: every root of the relation gets a Delete row.
        ProcessOverrideRequest(GlobalsPreview.OverrideMethods.Delete, true, false);
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    private void OverrideDeleteAllCommand_CanExecute(object sender, CanExecuteRoutedEventArgs e)
    {
      e.CanExecute = false;
      if (PreviewIsReady)
      {
        if (e.Parameter != null && e.Parameter is string)
        {
          if (Convert.ToString(e.Parameter) == "grid")
          {
            e.CanExecute = FileGrid.SelectedItems != null && FileGrid.SelectedItems.Count != 0;
            return;
          }
        }
        e.CanExecute = NodesTree.SelectedItems != null && NodesTree.SelectedItems.Count != 0;
      }
    }

    //-------------------------------------------
    //  
    //-------------------------------------------
    private void OverrideDeleteSomeCommand_Executed(object sender, ExecutedRoutedEventArgs e)
    {
      int RoutineIdx = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.OverrideDeleteSomeCommand_Executed", MELRADEXBase.EnterExitTraceLevels.Methods);
        ProcessOverrideRequest(GlobalsPreview.OverrideMethods.Delete, false, true);
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    private void OverrideDeleteSomeCommand_CanExecute(object sender, CanExecuteRoutedEventArgs e)
    {
      e.CanExecute = false;
      if (PreviewIsReady)
      {
        if (e.Parameter != null && e.Parameter is string)
        {
          if (Convert.ToString(e.Parameter) == "grid")
          {
            e.CanExecute = FileGrid.SelectedItems != null && FileGrid.SelectedItems.Count != 0;
            return;
          }
        }
        e.CanExecute = NodesTree.SelectedItems != null && NodesTree.SelectedItems.Count != 0;
      }
    }

    //-------------------------------------------
    //  
    //-------------------------------------------
    private void OverrideUndoCommand_Executed(object sender, ExecutedRoutedEventArgs e)
    {
      int RoutineIdx = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.OverrideUndoCommand_Executed", MELRADEXBase.EnterExitTraceLevels.Methods);
        // Undo needs no paths; OverrideDestRootIds is filled with every root of the relation, and
        // OverrideFile fills it again for each file.
        ProcessOverrideRequest(GlobalsPreview.OverrideMethods.UndoOverride, false, false);
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    private void OverrideUndoCommand_CanExecute(object sender, CanExecuteRoutedEventArgs e)
    {
      e.CanExecute = false;
      if (PreviewIsReady)
      {
        if (e.Parameter != null && e.Parameter is string)
        {
          if (Convert.ToString(e.Parameter) == "grid")
          {
            e.CanExecute = FileGrid.SelectedItems != null && FileGrid.SelectedItems.Count != 0;
            return;
          }
        }
        e.CanExecute = NodesTree.SelectedItems != null && NodesTree.SelectedItems.Count != 0;
      }
    }
    #endregion

    #region File Browse Processing

    private async Task SendBrowseCommand(TreeNodeItem FolderToBrowse)
    {
      int RoutineIdx = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.SendBrowseCommand", MELRADEXBase.EnterExitTraceLevels.Methods);

        CommandRequest BrowseRequest = new CommandRequest();
        // The request names the folder by its subfolder path and its folder id, narrowed to int,
        // under the current job and schedule.
        BrowseRequest.CommandType = CommandRequest.CommandTypes.Browse;
        BrowseRequest.ProgramType = MELRADEXBase.MELRADEXProgramIds.SyncRam;
        BrowseRequest.PermissionsGranted = MELRADEXEnums.PermissionGrantedFlags.NoPermission;
        BrowseRequest.RequestorGroups = GlobalsPreview.SecurityUserGroups;
        BrowseRequest.DBGuid = new Guid(GlobalsPreview.cSyncCommon.GetDatabaseGUID(false));
        BrowseRequest.JobId = GlobalsPreview.g_JobIdForJob;
        BrowseRequest.RelationId = FolderToBrowse.RelationId;
        BrowseRequest.ScheduleId = GlobalsPreview.ScheduleId;
        BrowseRequest.NodeId = (int)FolderToBrowse.FolderId;
        BrowseRequest.FileName = FolderToBrowse.SubFolderPath;

        // The service answers in batches. The same request object is sent again while the reply
        // sets MoreData, and each batch is merged as it arrives.
        do
        {
          await GlobalsPreview.ServiceSet.LocalServiceItem.StatusSendCommandAsync(BrowseRequest);
          // A reported error is written as a warning to the event log, shown to the user, and ends
          // the loop; batches merged before it stay merged.
          if (BrowseRequest.ExData != null)
          {
            MELRADEXException SPIExceptionObj = BrowseRequest.ExData.CreateMELRADEXException(MELRADEXBaseSource.cMELRADEX);
            SPIExceptionObj.AddMessagePrefix(MELRADEXBaseSource.MELRADEX_Msg(5480));
            GlobalsPreview.cSPIW.SPI_LogEvent(MELRADEXException.MELRADEX_ExceptionMessage(SPIExceptionObj), EventLogEntryType.Warning, 0);
            GlobalsPreview.g_WPFThemes.DisplayAlert(String.Format(MELRADEXBaseSource.MELRADEX_Msg(5481) + "{0}", SPIExceptionObj.ToString()), null);
            break;
          }
          // Merging touches grid data and controls, so it runs on the UI thread.
          if (Thread.CurrentThread == Dispatcher.Thread)
          {
             ProcessReturnedBrowseInfo(BrowseRequest);
          }
          else
          {
            Dispatcher.Invoke(() => ProcessReturnedBrowseInfo(BrowseRequest));
          }
        }
        while ((BrowseRequest.Flags & CommandRequest.ReturnFlags.MoreData) != 0);
      }
      catch (Exception ex)
      {
        GlobalsPreview.PreviewAssertNotify(ex);
      }
      finally
      {
        // The busy indicator is cleared here, so callers such as OverrideFolder also end up with
        // it turned off.
        SetBusyIndicator(false, false);
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }


    //-------------------------------------------
    //
    //-------------------------------------------
    private async Task<ObservableCollection<ZendaTec.FileVersion>> GetFileVersions(FilePreviewItem SelectedPreviewItem)
    {
      int RoutineIdx = 0;
      // Starts empty and is returned even after an error, so callers always get a list, never
      // null, though it may be partial.
      ObservableCollection<ZendaTec.FileVersion> VersionListToReturn = new ObservableCollection<ZendaTec.FileVersion>();
      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.GetFileVersions", MELRADEXBase.EnterExitTraceLevels.Methods);

        CommandRequest SelectedVersionsRequest = new CommandRequest();
        SelectedVersionsRequest.CommandType = CommandRequest.CommandTypes.GetFileVersions;
        SelectedVersionsRequest.ProgramType = MELRADEXBase.MELRADEXProgramIds.SyncRam;
        SelectedVersionsRequest.PermissionsGranted = MELRADEXEnums.PermissionGrantedFlags.Read;
        SelectedVersionsRequest.RequestorGroups = GlobalsPreview.SecurityUserGroups;
        SelectedVersionsRequest.DBGuid = new Guid(GlobalsPreview.cSyncCommon.GetDatabaseGUID(false));
        SelectedVersionsRequest.JobId = GlobalsPreview.g_JobIdForJob;
        SelectedVersionsRequest.RelationId = SelectedPreviewItem.RelationId;
        SelectedVersionsRequest.NodeId = (int)SelectedPreviewItem.FolderId;
        // The file is named by its subfolder text followed by its file name.
        SelectedVersionsRequest.FileName = SelectedPreviewItem.SubFolder + SelectedPreviewItem.FileName;

        do
        {
          await GlobalsPreview.ServiceSet.LocalServiceItem.StatusSendCommandAsync(SelectedVersionsRequest);
          if (SelectedVersionsRequest.ExData != null)
          {
            MELRADEXException SPIExceptionObj = SelectedVersionsRequest.ExData.CreateMELRADEXException(MELRADEXBaseSource.cMELRADEX);
            SPIExceptionObj.AddMessagePrefix(MELRADEXBaseSource.MELRADEX_Msg(5480));
            GlobalsPreview.cSPIW.SPI_LogEvent(MELRADEXException.MELRADEX_ExceptionMessage(SPIExceptionObj), EventLogEntryType.Warning, 0);
            GlobalsPreview.g_WPFThemes.DisplayAlert(String.Format(MELRADEXBaseSource.MELRADEX_Msg(5482) + "{0}", SPIExceptionObj.ToString()), null);
            break;
          }
          // Versions of every batch are appended in the order they arrive.
          if (SelectedVersionsRequest.FileVerisons != null)
          {
            foreach (FileVersion Version in SelectedVersionsRequest.FileVerisons)
            {
              VersionListToReturn.Add(Version);
            }
          }
        }
        while ((SelectedVersionsRequest.Flags & CommandRequest.ReturnFlags.MoreData) != 0);
      }
      catch (Exception ex)
      {
        GlobalsPreview.PreviewAssertNotify(ex);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
      return VersionListToReturn;
    }

    #endregion

    public event PropertyChangedEventHandler PropertyChanged;


    private void TreeViewContextMenu_Opened(object sender, RoutedEventArgs e)
    {
      try
      {
        // Right-clicking selects the clicked node so the tree commands act on it. A click off any
        // node closes the menu.
        RadContextMenu Element = (RadContextMenu)sender;
        RadTreeViewItem Item = Element.GetClickedElement<RadTreeViewItem>();

        if (Item == null)
        {
          Element.IsOpen = false;
          return;
        }
        Item.IsSelected = true;
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
    }

    private async void BrowseFolderCommand_Executed(object sender, ExecutedRoutedEventArgs e)
    {
      try
      {
        // Nothing happens without a selected node. The busy flag set below is cleared by
        // SendBrowseCommand.
        if (NodesTree.SelectedItem == null)
        {
          return;
        }
        TreeNodeItem FolderToBrowse = (TreeNodeItem)NodesTree.SelectedItem;
        SetBusyIndicator(true, false);
        await SendBrowseCommand(FolderToBrowse);
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
    }

    private void ProcessReturnedBrowseInfo(CommandRequest BrowseRequest)
    {
      int RoutineIdx = 0;
      FileDetailsForPath NewFileAtPath = null;
      // Set when an existing grid item gains a path entry, a change the grid does not see by
      // itself.
      bool ReqeryGrid = false;
      // Browsed files are merged into the grid only when the grid shows the browsed folder.
      bool GridShowsFolder = SelectedFolder != null && SelectedFolder.RelationId == BrowseRequest.RelationId && SelectedFolder.FolderId == BrowseRequest.NodeId;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.ProcessReturnedBrowseInfo", MELRADEXBase.EnterExitTraceLevels.Methods);
        // An empty reply batch changes nothing.
        if (BrowseRequest.FileVerisons == null || BrowseRequest.FileVerisons.Count() == 0)
        {
          return;
        }
        using (SureSyncEntitiesWrapper EntitiesWrapper = GlobalsPreview.cSyncDBAccess.CreateSureSyncEntitiesWrapper())
        {
          SureSyncEntities EntitiesContext = EntitiesWrapper.SureSyncEntities;

          foreach (FileVersion FileInfo in BrowseRequest.FileVerisons)
          {
            if (FileInfo != null)
            {
              bool AddNewItem = true;
              // When the grid shows the browsed folder, every grid item with the same name,
              // compared without case, is checked for this root.
              if (m_CurrentFileGridObjects != null && GridShowsFolder)
              {
                foreach (FilePreviewItem Item in m_CurrentFileGridObjects)
                {
                  if (String.Compare(Item.FileName, FileInfo.FileName, true) == 0)
                  {
                    AddNewItem = false;
                    NewFileAtPath = null;
                    // An existing item that lacks this root gets a path entry with action None.
                    // Only the grid changes here; no Preview row is written for the extra root.
                    if (!Item.FileDetailsForPaths.TryGetValue(FileInfo.RootPathId, out NewFileAtPath))
                    {
                      NewFileAtPath = new FileDetailsForPath();
                      NewFileAtPath.Attr = FileInfo.FileIOAttributes;
                      NewFileAtPath.CreateDate = FileInfo.CreateDate;
                      NewFileAtPath.DestRootId = FileInfo.RootPathId;
                      NewFileAtPath.FileAction = (int)FileTaskRequest.ActionRequests.None;
                      NewFileAtPath.FileSize = FileInfo.FileSize;
                      NewFileAtPath.Flags = 0;
                      NewFileAtPath.IsSourcePath = false;
                      NewFileAtPath.ModDate = FileInfo.ModDate;
                      NewFileAtPath.RootPath = RootPathDisplay(FileInfo.RootPathId);
                      NewFileAtPath.Style = "";
                      Item.FileDetailsForPaths.Add(FileInfo.RootPathId, NewFileAtPath);
                      ReqeryGrid = true;
                    }
                  }
                }
              }
              else if (!GridShowsFolder)
              {
                // When the grid shows another folder, the table decides instead: a file that
                // already has a Preview row in this folder is not added again.
                AddNewItem = !EntitiesContext.Previews.Any(r => r.RelationId == BrowseRequest.RelationId && r.FolderId == BrowseRequest.NodeId && r.FileName == FileInfo.FileName);
              }
              // A file found only by browsing gets a new Preview row, and a grid row when the grid
              // shows its folder. That row has
              // the same root as source and destination and action None, so it appears as a file
              // with no planned action.
              if (AddNewItem)
              {
                // The new item has no rule, no file id and method text Unknown, and holds one path
                // entry for the root where the file was found.
                FilePreviewItem NewItem = new FilePreviewItem();
                NewItem.FileName = FileInfo.FileName;
                NewItem.RelationId = BrowseRequest.RelationId;
                NewItem.FileId = 0;
                NewItem.FolderId = BrowseRequest.NodeId;
                NewItem.ScheduleId = BrowseRequest.ScheduleId;
                NewItem.EventId = 0;

                NewItem.HasOverrides = false;
                NewItem.RuleNum = 0;
                NewItem.ArchiveFileVerNum = FileInfo.VersionNumber;
                NewItem.USN = 0;
                NewItem.NewFileName = "";
                NewItem.NewFolderId = -1;
                NewItem.TriggerRootIdx = 0;
                NewItem.ArchiveVerPrior = NewItem.ArchiveFileVerNum;
                NewItem.FileHistoryFlags = 0;
                NewItem.ArchiveType = (int)FileInfo.ArchiveType;
                NewItem.NumVersions = 0;
                NewItem.ArchiveSelVerNum = 0;

                NewItem.SourceRootId = FileInfo.RootPathId;

                NewItem.Method = "Unknown";
                NewFileAtPath = new FileDetailsForPath();
                NewFileAtPath.Attr = FileInfo.FileIOAttributes;
                NewFileAtPath.CreateDate = FileInfo.CreateDate;
                NewFileAtPath.DestRootId = FileInfo.RootPathId;
                NewFileAtPath.FileAction = (int)FileTaskRequest.ActionRequests.None;
                NewFileAtPath.FileSize = FileInfo.FileSize;
                NewFileAtPath.Flags = 0;
                NewFileAtPath.IsSourcePath = false;
                NewFileAtPath.ModDate = FileInfo.ModDate;
                NewFileAtPath.RootPath = RootPathDisplay(FileInfo.RootPathId);
                NewFileAtPath.Style = "";
                NewItem.FileDetailsForPaths.Add(FileInfo.RootPathId, NewFileAtPath);

                // The new Preview row has action None for both current and original action, so
                // AddPreviewFilter shows it only with No Action checked or with no action box
                // checked.
                Preview TargetFilePreviewRow = new Preview();
                TargetFilePreviewRow.OrigDestRootId = Guid.Empty;
                TargetFilePreviewRow.OrigSourceRootId = Guid.Empty;
                TargetFilePreviewRow.RelationId = BrowseRequest.RelationId;
                TargetFilePreviewRow.OrigFileAction = (int)FileTaskRequest.ActionRequests.None;
                TargetFilePreviewRow.FileAction = Convert.ToByte(FileTaskRequest.ActionRequests.None);
                TargetFilePreviewRow.FileName = FileInfo.FileName;
                TargetFilePreviewRow.FileHistoryFlags = 0;
                TargetFilePreviewRow.FileId = 0;
                TargetFilePreviewRow.Flags = 0;
                TargetFilePreviewRow.FolderId = BrowseRequest.NodeId;
                TargetFilePreviewRow.ScheduleId = BrowseRequest.ScheduleId;
                // Each new row takes the next negative event id, shared with the override methods.
                TargetFilePreviewRow.EventId = PreviewEventId;
                PreviewEventId -= 1;
                TargetFilePreviewRow.RuleNum = 0;
                TargetFilePreviewRow.ArchiveFileVerNum = FileInfo.VersionNumber;
                TargetFilePreviewRow.USN = 0;
                TargetFilePreviewRow.NewFileName = "";
                TargetFilePreviewRow.NewFolderId = -1;
                TargetFilePreviewRow.TriggerRootIdx = 0;
                TargetFilePreviewRow.ArchiveVerPrior = FileInfo.VersionNumber;
                TargetFilePreviewRow.FileHistoryFlags = 0;
                TargetFilePreviewRow.ArchiveType = Convert.ToByte(FileInfo.ArchiveType);
                TargetFilePreviewRow.NumVersions = 0;
                TargetFilePreviewRow.ArchiveSelVerNum = 0;
                TargetFilePreviewRow.DestRootId = FileInfo.RootPathId;
                TargetFilePreviewRow.DestModDate = FileInfo.ModDate;
                TargetFilePreviewRow.DestCreateDate = FileInfo.CreateDate;
                TargetFilePreviewRow.DestFileSize = FileInfo.FileSize;
                TargetFilePreviewRow.DestAttr = (int)FileInfo.FileAttributes;

                // Source and destination are the same root with the same file data, so the file
                // appears as present with nothing planned.
                TargetFilePreviewRow.SourceRootId = TargetFilePreviewRow.DestRootId;
                TargetFilePreviewRow.SourceModDate = TargetFilePreviewRow.DestModDate;
                TargetFilePreviewRow.SourceCreateDate = TargetFilePreviewRow.DestCreateDate;
                TargetFilePreviewRow.SourceFileSize = TargetFilePreviewRow.DestFileSize;
                TargetFilePreviewRow.SourceAttr = TargetFilePreviewRow.DestAttr;

                EntitiesContext.Previews.Add(TargetFilePreviewRow);
                // Rows for a folder that is not on display are saved but not added to the grid.
                if (!GridShowsFolder)
                {
                  continue;
                }
                if (m_CurrentFileGridObjects == null)
                {
                  m_CurrentFileGridObjects = new ObservableCollection<FilePreviewItem>();
                }
                // The no-files placeholder is removed only when it is the sole item, before the
                // first real file is added.
                if (m_CurrentFileGridObjects.Count == 1 && m_CurrentFileGridObjects[0].FileName == "There are no files in the selected folder")
                {
                  m_CurrentFileGridObjects.RemoveAt(0);
                }
                m_CurrentFileGridObjects.Add(NewItem);
              }
            }
          }
          // One save covers all new rows of this batch.
          GlobalsPreview.cSyncDBAccess.SaveChanges(EntitiesContext);
        }
      }
      catch (Exception ex)
      {
        GlobalsPreview.PreviewAssertNotify(ex);
      }
      finally
      {
        // Rebinding is done only when an existing item gained a path entry, since that change
        // happens inside an item.
        if (ReqeryGrid)
        {
          FileGrid.Rebind();
        }
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    private void SelectArchiveVersionCommand_CanExecute(object sender, CanExecuteRoutedEventArgs e)
    {
      // Version selection is offered only while an archive or restore run is flagged.
      e.CanExecute = (RunningRestore || RunningArchive);
    }

    private void SelectArchiveVersionCommand_Executed(object sender, ExecutedRoutedEventArgs e)
    {
      int RoutineIdx = 0;
      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.SelectArchiveVersionCommand_Executed", MELRADEXBase.EnterExitTraceLevels.Methods);
        // Archive-version overrides show the path dialog and then ask for a version for each file.
        ProcessOverrideRequest(GlobalsPreview.OverrideMethods.ArchiveVersion, false, true);
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    private void ExpandAllGridItems_Executed(object sender, ExecutedRoutedEventArgs e)
    {
      FileGrid.ExpandAllHierarchyItems();
    }

    private void ExpandAllGridItems_CanExecute(object sender, CanExecuteRoutedEventArgs e)
    {
      e.CanExecute = false;
      if (FileGrid != null)
      {
        // Expanding and collapsing need at least one grid item.
        e.CanExecute = FileGrid.HasItems;
      }
    }

    private void CollapseAllGridItems_Executed(object sender, ExecutedRoutedEventArgs e)
    {
      FileGrid.CollapseAllHierarchyItems();
    }

    private void CollapseAllGridItems_CanExecute(object sender, CanExecuteRoutedEventArgs e)
    {
      e.CanExecute = false;
      if (FileGrid != null)
      {
        e.CanExecute = FileGrid.HasItems;
      }
    }

    private async void btnFilterItemsDropDown_Closed(object sender, RoutedEventArgs e)
    {
      int RoutineIdx = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.btnFilterItemsDropDown_Closed", MELRADEXBase.EnterExitTraceLevels.Methods);
        // The list is rebuilt when the drop-down closes, but only when a filter box changed since
        // the flag was last cleared and a folder is selected.
        if (SelectedFolder != null && m_FilterItemsChanged)
        {
          int Relation = SelectedFolder.RelationId;
          long Folder = SelectedFolder.FolderId;
          await BuildFileList(Relation, Folder);
        }
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    private void chkFilterItems_Checked(object sender, RoutedEventArgs e)
    {
      // Any checkbox change marks the filter as changed; the rebuild waits until the drop-down
      // closes.
      m_FilterItemsChanged = true;
    }

    private void gridPathDetails_SelectionChanged(object sender, SelectionChangeEventArgs e)
    {
      int RoutineIdx = 0;

      try
      {
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm.gridPathDetails_SelectionChanged", MELRADEXBase.EnterExitTraceLevels.Methods);
        // A selection inside a nested path grid selects its parent row instead: the outer grid's
        // selection is cleared and only that parent row is selected.
        GridViewRow ParentRow = ((RadGridView)((RoutedEventArgs)e).Source).ParentRow;
        ((GridViewRowItem)ParentRow).GridViewDataControl.SelectedItems.Clear();
        ((RadRowItem)ParentRow).IsSelected = true;
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }      
    }

    private void gridPathDetails_MouseLeftButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
    {
    }
  
    private void GridViewContextMenu_Opening(object sender, RadRoutedEventArgs e)
    {
      try
      {
        GridViewRow Item = null;
        // Right-clicking a row selects it so that the grid commands act on it. A click off any row
        // marks the event handled.
        Item = ((RadContextMenu)sender).GetClickedElement<GridViewRow>();
        if (Item == null)
        {
          e.Handled = true;
          return;
        }
        if (!Item.IsSelected)
        {
          Item.IsSelected = true;
        }
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex);
      }
    }
    private void TreeContextMenu_Opening(object sender, RadRoutedEventArgs e)
    {
      try
      {
        RadTreeViewItem Item = null;
        // Same rule for the tree: the clicked node is selected, and a click off any node marks the
        // event handled.
        Item = ((RadContextMenu)sender).GetClickedElement<RadTreeViewItem>();
        if (Item == null)
        {
          e.Handled = true;
          return;
        }
        if (!Item.IsSelected)
        {
          Item.IsSelected = true;
        }

      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex);
      }
    }

    #region Command Routed Events
    private void MainRibbonBar_HelpRequested(object sender, RadRoutedEventArgs e)
    {
      int RoutineIdx = 0;
      try
      {
        // The trace name is built from the current method's name by reflection instead of a fixed
        // string.
        RoutineIdx = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("PreviewForm." + System.Reflection.MethodBase.GetCurrentMethod().Name, MELRADEXBase.EnterExitTraceLevels.Methods);
        GlobalsPreview.cSyncCommon.DisplayHelpTopic("1");
      }
      catch (Exception ex)
      {
        GlobalsPreview.g_WPFThemes.DebugNotify(ex, this);
      }
      finally
      {
        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RoutineIdx);
      }
    }

    #endregion Command Routed Events

    private void SubscribeToEvents()
    {
      // A second call returns at once, so the handlers are attached only once.
      if (EventsSubscribed)
      {
        return;
      }
      EventsSubscribed = true;

      this.Closed += new EventHandler(SyncPreview_Closed);
      this.Loaded += new RoutedEventHandler(SyncPreview_Loaded);
      MainRibbonBar.HelpRequested += new EventHandler<RadRoutedEventArgs>(MainRibbonBar_HelpRequested);
    }
  }
}
