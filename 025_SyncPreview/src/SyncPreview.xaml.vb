' A Telerik ribbon window that previews sync actions, with a lazily expanded node tree, a file
' grid, filter check boxes, a status bar and a busy indicator. The constructor must run first: it
' creates the shared cSPI, cSPIW and g_WPFThemes objects that every handler below uses for tracing
' and theming. Initialized then starts the log, and Loaded runs AppInitializePreview, publishes
' the window through cSyncPreview and binds the status objects. Worker threads may call
' SetBusyIndicator and SetFileGridItemsSource, which marshal onto the UI thread. Every handler
' wraps its body in MELRADEXEnter/MELRADEXExit trace calls.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Ink
Imports System.Windows.Markup
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports ValriRiaLib
Imports SPIComServiceSetLib
Imports WelreRix
Imports ZendaTec
Imports SPILicenseLib
Imports LandaRia
Imports SPIStdBaseWLib
Imports ElvaVo
Imports GalbeTec
Imports SyncSQLDBLib
Imports SyncCommonLib
Imports SyncObjSecurityLib
Imports QuaroTo
Imports Telerik.Windows.Controls
Imports System.Windows.Input

Namespace SyncPreview
Partial Public Class SyncPreview
    Inherits Telerik.Windows.Controls.RadRibbonWindow
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Prefix for the trace names, so each traced method is logged as this prefix, a dot, then the
    ''' method name.
    ''' </summary>
    Private Const ModuleName As String = "PreviewForm"

    ''' <summary>
    ''' Stays Nothing until Loaded creates it and makes it the DataContext of both the status bar
    ''' and the busy indicator.
    ''' </summary>
    Friend cStatusBarMsg As StatusBarMsg = Nothing

    Friend SelectedFolder As TreeNodeItem = Nothing
    Friend SelectedRelation As String = ""    ' Relation Name (Description) of current tree
    Friend SelectedRelationId As String = ""  ' Relation Id of current tree
    Friend OverrideSourcePathId As Guid
    Friend OverrideDestRootIds As New List(Of Guid)

    ''' <summary>
    ''' Always the same collection the FileGrid shows, because _SetFileGridItemsSource is the only
    ''' place that assigns it.
    ''' </summary>
    Private m_CurrentFileGridObjects As ObservableCollection(Of FilePreviewItem)
    ''' <summary>
    ''' Created once with the window and exposed through NodesCollection, so tree bindings keep one
    ''' instance for the window's lifetime.
    ''' </summary>
    Private m_TreeNodeCollection As New ObservableCollection(Of TreeNodeItem)

    Private m_NumFiles As Integer
    Private m_NumBytesToCopy As Long
    Private m_jetConnection As OleDbConnection = Nothing
    Private m_jetCommand As OleDbCommand = Nothing
    Private m_jetReader As OleDbDataReader = Nothing
    Private m_CurReaderPos As Integer = 0
    Private m_MaxQuerySize As Integer = 5000

    Private m_Unloading As Boolean
    Private m_SyncFired As Boolean

    Private m_DisplayFolders As Boolean
    Private m_FilterItemsChanged As Boolean = False
    ''' <summary>
    ''' Topic that the F1 binding shows; it starts at "0" and Actions_GotFocus switches it.
    ''' </summary>
    Friend m_HelpTopicId As String = "0"
    Friend m_SubMethod As SubFolderMethods = SubFolderMethods.Unknown

    ''' <summary>
    ''' Raised by the RunningArchive and RunningRestore setters so bindings against DataContext = Me
    ''' refresh.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#Region "New (Code used to create this window dynamically)"
    ''' <summary>
    ''' Callable from any thread. On the UI thread it runs directly; otherwise Dispatcher.Invoke
    ''' blocks the caller until the UI thread has applied the state, so a worker sees it in place
    ''' when the call returns.
    ''' </summary>
    Friend Sub SetBusyIndicator(ByVal IsBusy As Boolean, Optional ByVal ExpandTreeRoot As Boolean = False)
        If Thread.CurrentThread Is Me.Dispatcher.Thread Then
            _SetBusyIndicator(IsBusy, ExpandTreeRoot)
        Else
            Me.Dispatcher.Invoke(DispatcherPriority.Normal, New VoidCallback(Sub() _SetBusyIndicator(IsBusy, ExpandTreeRoot)))
        End If
    End Sub

    ''' <summary>
    ''' Reads the indicator and tree through cSyncPreview, so it needs Loaded to have assigned that
    ''' global first.
    ''' </summary>
    Private Sub _SetBusyIndicator(ByVal IsBusy As Boolean, ByVal ExpandTreeRoot As Boolean)
        cSyncPreview.BusyIndicator.IsBusy = IsBusy
        ' Makes WPF re-query CanExecute on all commands, so command-bound buttons enable or
        ' disable as the busy state changes.
        CommandManager.InvalidateRequerySuggested()
        If (ExpandTreeRoot AndAlso cSyncPreview.NodesTree.HasItems) Then
            ' Only the first root item is expanded. If it has no generated container yet, the
            ' check below skips expansion.
            Dim treeItem As RadTreeViewItem = NodesTree.ContainerFromItemRecursive(NodesTree.Items(0))
            If Not treeItem Is Nothing Then
                treeItem.IsExpanded = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the same thread marshalling as SetBusyIndicator, so worker threads can hand over a
    ''' newly built collection.
    ''' </summary>
    Private Sub SetFileGridItemsSource(ByVal NewData As ObservableCollection(Of FilePreviewItem))
        If Thread.CurrentThread Is Me.Dispatcher.Thread Then
            _SetFileGridItemsSource(NewData)
        Else
            Me.Dispatcher.Invoke(DispatcherPriority.Normal, New VoidCallback(Sub() _SetFileGridItemsSource(NewData)))
        End If
    End Sub

    Private Sub _SetFileGridItemsSource(ByVal NewData As ObservableCollection(Of FilePreviewItem))
        ' Clearing the source first forces the grid to rebind even when NewData is the instance it
        ' already shows.
        Me.FileGrid.ItemsSource = Nothing
        m_CurrentFileGridObjects = NewData
        Me.FileGrid.ItemsSource = NewData
    End Sub

    ''' <summary>
    ''' Creates cSPI first, because cSPIW and the theme both take it. FileGrid only gets its theme
    ''' after InitializeComponent, because the grid does not exist before that call.
    ''' </summary>
    Public Sub New()
        SPICommonSource.cSPI = New MELRADEXBase("SureSync", MELRADEXBase.ProductIds.SureSync, SPI_ProductVersion(), SPI_AssemblyFileVersion(), True, MELRADEXBase.MELRADEXProgramIds.SyncPreview)
        cSPIW = New SPIBaseW(cSPI)
        '***   Create the Wpf Theme
        g_WPFThemes = New WPFTheme(cSPI, System.Windows.Application.Current, "")

        InitializeComponent()
        '****  we need to manually set the theme for the FileGrid (and other RadGridViews)
        g_WPFThemes.SetRadGridviewTheme(FileGrid)

        ' ** Set F1 key
        Dim cBinding As New CommandBinding(ApplicationCommands.Help)
        AddHandler cBinding.CanExecute, AddressOf Help_CanExecute
        AddHandler cBinding.Executed, AddressOf Help_Executed
        Me.CommandBindings.Add(cBinding)

        PreviewEventId = -1
    End Sub
#End Region

    Private Property PreviewEventId As Integer

    Public ReadOnly Property NodesCollection As ObservableCollection(Of TreeNodeItem)
        Get
            Return m_TreeNodeCollection
        End Get
    End Property

    Private m_RunningArchive As Boolean
    ''' <summary>
    ''' Raises PropertyChanged on every set, even if the value is unchanged. RunningRestore, by
    ''' contrast, only raises it on a real change.
    ''' </summary>
    Public Property RunningArchive As Boolean
        Get
            Return m_RunningArchive
        End Get
        Set(ByVal value As Boolean)
            m_RunningArchive = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RunningArchive"))
        End Set
    End Property

    Private m_RunningRestore As Boolean = False
    Public Property RunningRestore As Boolean
        Get
            Return m_RunningRestore
        End Get
        Set(ByVal value As Boolean)
            ' Skips the event when the value is the same, so repeated sets cause no extra binding
            ' updates.
            If (m_RunningRestore <> value) Then
                m_RunningRestore = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RunningRestore"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Runs before Loaded. If anything throws before MELRADEXEnter returns, TraceId stays 0, and
    ''' the Finally only exits the trace once the common layer reports it is initialized.
    ''' </summary>
    Private Sub SyncPreview_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        Dim TraceId As Integer
        Try
            Thread.CurrentThread.Name = "Main Thread"

            ' A matching product name replaces the title and the icon, which is loaded from a pack
            ' URI resource.
            If cSPI.ProductName = "MigratePro" Then
                Title = SPI_Msg(SPIMessages.MProWindowTitle)
                Dim uriString As String = "pack://application:,,,/SyncStatusD;component/Graphics/MProSyncStatusD.ico"
                Icon = BitmapFrame.Create(New System.Uri(uriString, System.UriKind.RelativeOrAbsolute))
            End If

            ' The file-name settings are assigned before LogStart, so the log it opens uses the
            ' prefix and the undated name.
            cSPI.cMELRADEXLog.StartFileNameWithDate = False
            cSPI.cMELRADEXLog.LogFileNamePrefix = (cSPI.ProductTracePrefix + "SyncPreview")
            cSPI.cMELRADEXLog.LogStart(True, True, 1000)
            TraceId = cSPI.MELRADEXEnter(ModuleName & ".SyncPreview_Initialized", SPILogIds.EnterExit1)
        Catch excep As Exception
            SPI_AssertNotify(excep, "", "")
        Finally
            If IsSPICommonInitialized Then
                cSPI.MELRADEXExit(TraceId)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Publishes the window in cSyncPreview before AppInit runs, because _SetBusyIndicator reaches
    ''' the controls through that global. If AppInit fails, the window closes and the rest is
    ''' skipped, while the Finally still exits the trace.
    ''' </summary>
    Private Sub SyncPreview_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim TraceId As Integer

        Try
            TraceId = cSPI.MELRADEXEnter(ModuleName & ".SyncPreview_Loaded", SPILogIds.EnterExit1)

            Dim InitializeApp As AppInitializePreview
            cSyncPreview = Me

            InitializeApp = New AppInitializePreview()
            If Not InitializeApp.AppInit() Then
                Me.Close()
                Exit Sub
            End If

            ' ************************************************
            ' ********   Configure the Status Bars   *********
            ' ************************************************
            cStatusBarMsg = New StatusBarMsg()
            cStatusBarMsg.StatusMsg = SPI_Msg(SPIMessages.Ready)
            cStatusBarMsg.FileListStatusMsg = ""
            cStatusBarMsg.BusyIndicatorMessage = SPI_Msg(SPIMessages.BusyIndicatorMsg1) & SPI_Msg(SPIMessages.BusyIndicatorMsg2)
            ' Both controls share one StatusBarMsg, so a message set on it shows in the status bar
            ' and the busy indicator alike.
            Me.StatusBar.DataContext = cStatusBarMsg
            Me.BusyIndicator.DataContext = cStatusBarMsg

            g_WPFThemes.SetWindowToTheme(Me)
            g_WPFThemes.SetRadGridviewTheme(Me.FileGrid)
            g_WPFThemes.SetPanelToTheme(Me.checksItemsToDisplay, Nothing, Nothing, Nothing, True, True, False)
            g_WPFThemes.SetPanelToTheme(Me.panelFilterPaths, Nothing, Nothing, Nothing, True, True, False)

            ' g_CurrentStatus is shared state, so it is written only while holding
            ' g_LockCurrentStatus.
            SyncLock g_LockCurrentStatus
                g_CurrentStatus.Messages = SPI_Msg(SPIMessages.PreviewWindowTitle)
            End SyncLock

            RegistryValuesGet()
            cSyncCommon.SyncOptionsGet()
            ' Registry values and sync options are read first, so the names are loaded by now. A
            ' non-empty ScheduleName wins; for example, ScheduleName "Nightly" gives the product
            ' name, " - ", then "Nightly". Otherwise RelationName is used.
            If (Len(ScheduleName) > 0) Then
                Title = cSPI.ProductName & " - " & ScheduleName   'Set Window Title
            Else
                Title = cSPI.ProductName & " - " & RelationName   'Set Window Title
            End If
            GalbeTec.WPFScreen.FitOntoScreen(Me)
            ' Binding the window to itself lets XAML reach NodesCollection, RunningArchive and
            ' RunningRestore directly.
            Me.DataContext = Me
        Catch excep As Exception
            SPI_AssertNotify(excep, "", "")
        Finally
            cSPI.MELRADEXExit(TraceId)
        End Try
    End Sub

    Private Sub menuExit_Click(sender As Object, e As RoutedEventArgs)
        Dim TraceId As Integer
        Try
            TraceId = cSPI.MELRADEXEnter(ModuleName & ".menuExit_Click", SPILogIds.EnterExit1)

            Me.Close()
        Catch excep As Exception
            g_WPFThemes.DebugNotify(excep, Me, "", "")
        Finally
            cSPI.MELRADEXExit(TraceId)
        End Try
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        Dim TraceId As Integer
        Try
            TraceId = cSPI.MELRADEXEnter(ModuleName & ".btnHelp_Click", SPILogIds.EnterExit1)
            ' Always opens topic "1", whatever control has focus. F1 instead uses m_HelpTopicId.
            cSyncCommon.DisplayHelpTopic("1")
        Catch excep As Exception
            g_WPFThemes.DebugNotify(excep, Me, "", "")
        Finally
            cSPI.MELRADEXExit(TraceId)
        End Try
    End Sub

    ''' <summary>
    ''' The description text depends on the product category. MELRADEXExit sits after the Try rather
    ''' than in a Finally, and it still runs after a caught exception.
    ''' </summary>
    Private Sub btnAbout_Click(sender As Object, e As RoutedEventArgs)
        Dim TraceId As Integer
        Try
            TraceId = cSPI.MELRADEXEnter(ModuleName & ".About_Click", SPILogIds.EnterExit1)
            Dim sz As String
            If cSPI.ProductCategory = MELRADEXBase.ProductCategories.MigratePro Then
                sz = SPI_Msg(SPIMessages.MPAboutDesc)
            Else
                sz = SPI_Msg(SPIMessages.About)
            End If

            Dim aboutWindow As About = New About(cSPI)
            aboutWindow.Owner = Me             'Handles when the window is moved
            ' The year range runs from 1997 to the current year. The version shows the product
            ' version with the executing assembly's file build part in brackets, so version V and
            ' build 12 display as "V (12)".
            aboutWindow.DisplayAbout(cSPI.ProductName, sz, "1997-" + Year(Now()).ToString, SPI_ProductVersion() & " (" & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileBuildPart & ")", "", "", "")
        Catch excep As Exception
            PreviewAssertNotify(excep, "", "", MsgBoxStyle.Critical)
        End Try
        cSPI.MELRADEXExit(TraceId)
    End Sub

    Private Sub btnWebSite_Click(sender As Object, e As RoutedEventArgs)
        Dim TraceId As Integer
        Try
            TraceId = cSPI.MELRADEXEnter(ModuleName & ".btnWebSite_Click", SPILogIds.EnterExit1)
            ' The address is built from the product name and opened by the shell's default handler
            ' for http links.
            System.Diagnostics.Process.Start("http://" + cSPI.ProductName + ".com")
        Catch excep As Exception
            g_WPFThemes.DebugNotify(excep, Me, "", "")
        Finally
            cSPI.MELRADEXExit(TraceId)
        End Try
    End Sub

    ''' <summary>
    ''' Called when a tree item is expanded on demand. A node with no children gets load-on-demand
    ''' turned off, so the tree stops offering to expand it.
    ''' </summary>
    Private Sub NodesTree_LoadOnDemand(sender As Object, e As Telerik.Windows.RadRoutedEventArgs)
        Dim TraceId As Integer
        Try
            TraceId = cSPI.MELRADEXEnter(ModuleName & ".NodesTree_LoadOnDemand", SPILogIds.EnterExit1)

            Dim node As TreeNodeItem
            Dim treeItem As RadTreeViewItem

            treeItem = DirectCast(e.OriginalSource, RadTreeViewItem)
            node = DirectCast(treeItem.Item, TreeNodeItem)

            If node.Children.Count = 0 Then
                treeItem.IsLoadOnDemandEnabled = False
            End If
        Catch excep As Exception
            PreviewAssertNotify(excep, "", "", MsgBoxStyle.Critical)
        Finally
            cSPI.MELRADEXExit(TraceId)
        End Try
    End Sub

    ''' <summary>
    ''' Clears all seven display-filter check boxes one by one.
    ''' </summary>
    Private Sub btnFilterItemsClearAll_Click(sender As Object, e As RoutedEventArgs)
        Dim TraceId As Integer
        Try
            TraceId = cSPI.MELRADEXEnter(ModuleName & ".btnFilterItemsClearAll_Click", SPILogIds.EnterExit1)

            chkDisplayAdds.IsChecked = False
            chkDisplayReplaces.IsChecked = False
            chkDisplayDeletes.IsChecked = False
            chkDisplayAlters.IsChecked = False
            chkDisplaySource.IsChecked = False
            chkDisplayNoAction.IsChecked = False
            chkDisplayFolders.IsChecked = False
        Catch excep As Exception
            g_WPFThemes.DebugNotify(excep, Me, "", "")
        Finally
            cSPI.MELRADEXExit(TraceId)
        End Try
    End Sub

    ''' <summary>
    ''' Ticks all seven display-filter check boxes one by one.
    ''' </summary>
    Private Sub btnFilterItemsSetAll_Click(sender As Object, e As RoutedEventArgs)
        Dim TraceId As Integer
        Try
            TraceId = cSPI.MELRADEXEnter(ModuleName & ".btnFilterItemsSetAll_Click", SPILogIds.EnterExit1)

            chkDisplayAdds.IsChecked = True
            chkDisplayReplaces.IsChecked = True
            chkDisplayDeletes.IsChecked = True
            chkDisplayAlters.IsChecked = True
            chkDisplaySource.IsChecked = True
            chkDisplayNoAction.IsChecked = True
            chkDisplayFolders.IsChecked = True
        Catch excep As Exception
            g_WPFThemes.DebugNotify(excep, Me, "", "")
        Finally
            cSPI.MELRADEXExit(TraceId)
        End Try
    End Sub

    Private Sub Help_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim TraceId As Integer
        Try
            TraceId = cSPI.MELRADEXEnter(ModuleName & ".Help_CanExecute", SPILogIds.EnterExit1)
            ' Help is always available, so F1 works from anywhere in the window.
            e.CanExecute = True
        Catch excep As Exception
            g_WPFThemes.DebugNotify(excep, Me, "", "")
        Finally
            cSPI.MELRADEXExit(TraceId)
        End Try
    End Sub

    Private Sub Help_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim TraceId As Integer
        Try
            TraceId = cSPI.MELRADEXEnter(ModuleName & ".Help_Executed", SPILogIds.EnterExit1)

            cSyncCommon.DisplayHelpTopic(m_HelpTopicId)
            ' Marking the command handled stops it routing any further up the element tree.
            e.Handled = True
        Catch excep As Exception
            g_WPFThemes.DebugNotify(excep, Me, "", "")
        Finally
            cSPI.MELRADEXExit(TraceId)
        End Try
    End Sub

    ''' <summary>
    ''' Focus on the actions area switches the F1 topic. It keeps that value until m_HelpTopicId is
    ''' changed again.
    ''' </summary>
    Private Sub Actions_GotFocus(sender As Object, e As RoutedEventArgs)
        Dim TraceId As Integer
        Try
            TraceId = cSPI.MELRADEXEnter(ModuleName & ".Actions_GotFocus", SPILogIds.EnterExit1)
            m_HelpTopicId = "82"                'preview syncs actions
        Catch excep As Exception
            g_WPFThemes.DebugNotify(excep, Me, "", "")
        Finally
            cSPI.MELRADEXExit(TraceId)
        End Try
    End Sub

End Class
End Namespace
