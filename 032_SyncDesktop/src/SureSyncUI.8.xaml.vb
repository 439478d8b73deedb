Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports LandaRia
Imports ElvaVo
Imports ElvaVo.MELRADEXEnums
Imports QuaroTo
Imports Telerik.Windows.Controls

Namespace SyncDesktop

''' <summary>
''' The control's start, tree selection, context menu and the members the main window's commands
''' ask of it: what the selected tree object allows, and the create, delete and scroll actions.
''' </summary>
Partial Public Class SureSyncUI
    Inherits System.Windows.Controls.UserControl
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "Start"

    ''' <summary>
    ''' Names of the schedulers whose status is being tested. Callers lock the list itself.
    ''' </summary>
    Public ReadOnly Property TestingSchedulerNames As New List(Of String)

    ''' <summary>
    ''' Nothing while unknown, False while schedulers are being tested, True once a scheduler was
    ''' seen busy.
    ''' </summary>
    Public Property SchedulerActive As Boolean?
        Get
            Return _SchedulerActive
        End Get
        Set(value As Boolean?)
            _SchedulerActive = value
        End Set
    End Property

    Public ReadOnly Property DesktopFoldersSet As DesktopFoldersSet
        Get
            Return m_DesktopFoldersSet
        End Get
    End Property

    ''' <summary>
    ''' Called by MainWindow_Loaded once AppInit has succeeded: joins the status services' object
    ''' changes, binds the tree to the desktop folders, loads them, checks the agents and schedulers,
    ''' and closes the splash window that AppInit left open.
    ''' </summary>
    Public Sub InitializeSureSyncUI()
        Dim hEnter As Integer
        Try
            hEnter = cSPI.MELRADEXEnter("SureSyncUI.InitializeSureSyncUI", MELRADEXBase.EnterExitTraceLevels.Normal)

            ' Object changes the status services report reach the tree through the change processor.
            AddHandler Globals.ServiceSet.StatusObjectChange, AddressOf ServiceSet_StatusObjectChange

            treeObjects.ItemTemplateSelector = New DesktopFolderTemplateSelector
            treeObjects.ItemsSource = m_DesktopFoldersSet.DesktopFoldersCollection

            If Globals.g_SelectedRibbonTab = 0 Then
                LoadDesktopFolders(MainWindow.SelectedTabType.SureSync)
            Else
                LoadDesktopFolders(Globals.g_SelectedRibbonTab)
            End If

            Globals.VerifyAgents()

            AnySchedulerIsActive(False)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            If Globals.g_SplashWindow IsNot Nothing Then
                Globals.g_SplashWindow.StartClose()
                Globals.g_SplashWindow = Nothing
            End If
            cSPI.MELRADEXExit(hEnter)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the tree for a ribbon tab. The property tabs of the old selection are cleared first.
    ''' </summary>
    Public Sub LoadDesktopFolders(ByVal SelectedTabType As MainWindow.SelectedTabType)
        PropControl.DataContext = Nothing
        PropControl.TabControl.Items.Clear()
        m_DesktopFoldersSet.LoadDesktopFolders(SelectedTabType)
        CommandManager.InvalidateRequerySuggested()
    End Sub

    Private Sub SureSyncUI_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If m_ControlLoaded Then Exit Sub
        m_ControlLoaded = True
        m_TreeMenuItems = New TreeViewContextMenuItems
    End Sub

    ''' <summary>
    ''' The main window is closing: unsaved edits of the selected object are applied or dropped as
    ''' the user answers, and the status change processor is stopped.
    ''' </summary>
    Public Sub ParentClosing()
        Try
            Dim SelItem As TreeObjectItem = TryCast(treeObjects.SelectedItem, TreeObjectItem)
            If SelItem IsNot Nothing AndAlso SelItem.HasChanges Then
                If g_WPFThemes.DisplayConfirm(SPI_Msg(807) & SPI_Msg(808), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True) Then
                    SelItem.ApplyUpdates(Nothing)
                Else
                    SelItem.CancelUpdates()
                End If
            End If
            SaveSelectedTreeNode(Globals.g_SelectedRibbonTab)
            If m_ObjChangeCancellationSource IsNot Nothing Then m_ObjChangeCancellationSource.Cancel()
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
        End Try
    End Sub

#End Region

#Region "Tree selection and context menu"

    ''' <summary>
    ''' The selected tree object's property tabs are shown in PropControl, and the commands that
    ''' depend on the selection are asked again.
    ''' </summary>
    Private Sub treeObjects_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles treeObjects.SelectionChanged
        Dim hEnter As Integer
        Try
            hEnter = cSPI.MELRADEXEnter("SureSyncUI.treeObjects_SelectionChanged", MELRADEXBase.EnterExitTraceLevels.Normal)
            Dim SelItem As TreeObjectItem = TryCast(treeObjects.SelectedItem, TreeObjectItem)

            PropControl.TabControl.Items.Clear()
            PropControl.DataContext = SelItem
            If SelItem IsNot Nothing Then
                For Each PropTab As RadTabItem In SelItem.GetPropetyTabs()
                    PropControl.TabControl.Items.Add(PropTab)
                Next
                If PropControl.TabControl.Items.Count > 0 Then PropControl.TabControl.SelectedIndex = 0
                If Len(SelItem.WizardHelpTopicId) > 0 Then Globals.g_HelpTopicId = SelItem.WizardHelpTopicId
            End If

            For Each PropName As String In {"SelectedItemIsRule", "SelectedItemCanCopy", "SelectedItemCanPaste", "SelectedItemCanDelete", "SelectedItemCanModify",
                                            "SelectedItemCanRun", "SelectedItemCanPreview", "SelectedItemCanArchive", "SelectedItemCanCancelOrDisplay",
                                            "SelectedItemCanDisplayLog", "SelectedItemCanMoveToNode", "SelectedItemCanCreateJob", "SelectedItemCanCreateRule",
                                            "SelectedItemCanCreateListener", "SelectedItemCanCreateConnection"}
                RaisePropertyChanged(PropName)
            Next
            CommandManager.InvalidateRequerySuggested()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.MELRADEXExit(hEnter)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the tree's context menu for the selected object from TreeViewContextMenuItems: the
    ''' visible entries in their order, each bound to its command with its key as the parameter.
    ''' </summary>
    Private Sub TreeContextMenu_Opened(sender As Object, e As RoutedEventArgs)
        Try
            ReleaseMenuIcons(TreeContextMenu.Items)
            TreeContextMenu.Items.Clear()
            Dim SelItem As TreeObjectItem = TryCast(treeObjects.SelectedItem, TreeObjectItem)
            If SelItem Is Nothing Then
                TreeContextMenu.IsOpen = False
                Exit Sub
            End If
            If m_TreeMenuItems Is Nothing Then m_TreeMenuItems = New TreeViewContextMenuItems
            AddContextMenuItems(TreeContextMenu.Items, m_TreeMenuItems.GetMenuItems(SelItem, ObjectIsBusy(SelItem, 0)))
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' The icons of the last menu go back, so the next menu can show the same icon resources.
    ''' </summary>
    Private Sub ReleaseMenuIcons(ByVal Items As ItemCollection)
        For Each OldItem As Object In Items
            Dim OldMenuItem As MenuItem = TryCast(OldItem, MenuItem)
            If OldMenuItem Is Nothing Then Continue For
            ReleaseMenuIcons(OldMenuItem.Items)
            OldMenuItem.Icon = Nothing
        Next
    End Sub

    Private Sub AddContextMenuItems(ByVal Target As ItemCollection, ByVal MenuItems As IEnumerable(Of ContextMenuItem))
        For Each Item As ContextMenuItem In MenuItems
            If Item.Visibility <> Visibility.Visible Then Continue For
            If Item.IsSeparator Then
                Target.Add(New Separator)
                Continue For
            End If
            ' An image resource is shown through an Image of its own; an element resource only while no
            ' other element holds it.
            Dim Icon As Object = Item.Icon
            If TypeOf Icon Is Media.ImageSource Then
                Icon = New Image With {.Source = CType(Icon, Media.ImageSource), .Width = 16, .Height = 16}
            ElseIf TypeOf Icon Is FrameworkElement AndAlso CType(Icon, FrameworkElement).Parent IsNot Nothing Then
                Icon = Nothing
            End If
            ' An item with a command takes its enabled state from the command. One with sub-entries is
            ' enabled, so that they show their own states: ContextMenuItem disables a collapsed entry,
            ' and showing it again doesn't enable it.
            Dim NewItem As New RadMenuItem With {.Header = Item.Text, .Icon = Icon}
            If Item.Command IsNot Nothing Then
                NewItem.Command = Item.Command
                NewItem.CommandParameter = Item.Key
                NewItem.CommandTarget = treeObjects
            Else
                NewItem.IsEnabled = Item.IsEnabled OrElse Item.SubItems.Count > 0
            End If
            If Item.SubItems.Count > 0 Then AddContextMenuItems(NewItem.Items, Item.SubItems.Values)
            Target.Add(NewItem)
        Next
    End Sub

    ''' <summary>
    ''' Expands the tree down to the object, opens the system folders of ParentGroup that ExpNodeFlags
    ''' names, and selects the object and brings it into view.
    ''' </summary>
    Friend Sub ScrollTreeNodeIntoView(ByVal TreeItem As TreeObjectItem, Optional ByVal ExpNodeFlags As ExpNode_Flags = ExpNode_Flags.None, Optional ByVal ParentGroup As DesktopFolder = Nothing)
        Try
            If TreeItem Is Nothing Then Exit Sub

            If ParentGroup IsNot Nothing Then
                If (ExpNodeFlags And ExpNode_Flags.RootRels) <> 0 Then ExpandTreeNode(ParentGroup.RelationsSystemFolder)
                If (ExpNodeFlags And ExpNode_Flags.RootScheds) <> 0 Then ExpandTreeNode(ParentGroup.SchedulesSystemFolder)
                If (ExpNodeFlags And ExpNode_Flags.RootMons) <> 0 Then ExpandTreeNode(ParentGroup.MonitorsSystemFolder)
                If (ExpNodeFlags And ExpNode_Flags.RootRests) <> 0 Then ExpandTreeNode(ParentGroup.RestoresSystemFolder)
            End If

            ExpandTreeNode(TreeItem.ParentFolder)

            Dim Container As RadTreeViewItem = treeObjects.ContainerFromItemRecursive(TreeItem)
            If Container IsNot Nothing Then
                Container.IsSelected = True
                Container.BringIntoView()
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Expands an object and every folder above it, from the top down so each container exists
    ''' when it is looked for.
    ''' </summary>
    Private Sub ExpandTreeNode(ByVal TreeItem As TreeObjectItem)
        If TreeItem Is Nothing Then Exit Sub
        ExpandTreeNode(TreeItem.ParentFolder)
        Dim Container As RadTreeViewItem = treeObjects.ContainerFromItemRecursive(TreeItem)
        If Container IsNot Nothing Then
            Container.IsExpanded = True
            Container.UpdateLayout()
        End If
    End Sub

#End Region

#Region "Create and delete"

    ''' <summary>
    ''' A new rule for the selected job. Parameter "insertbefore" or "insertafter" places it before
    ''' or after the selected rule; anything else adds it after the last rule.
    ''' </summary>
    Public Sub NewRule(ByVal Parameter As Object)
        Try
            Dim SelItem As TreeObjectItem = TryCast(treeObjects.SelectedItem, TreeObjectItem)
            Dim Job As DesktopJobItem = SelectedRuleJob(SelItem)
            If Job Is Nothing Then Exit Sub

            Dim NewRuleNum As Integer = 0
            Dim Rule As DesktopRuleItem = SelectedRule(SelItem)
            If Rule IsNot Nothing Then
                If CStr(Parameter) = "insertbefore" Then
                    NewRuleNum = Rule.RuleNumber
                ElseIf CStr(Parameter) = "insertafter" Then
                    NewRuleNum = Rule.RuleNumber + 1
                End If
            End If

            Job.RuleSet.CreateNewRule(NewRuleNum)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    Public Sub CreateNewListener()
        CreateNewServerChild(True)
    End Sub

    Public Sub CreateNewConnection()
        CreateNewServerChild(False)
    End Sub

    ''' <summary>
    ''' A listen configuration or outbound connection of the selected computer, made through the
    ''' wizard and then shown in the tree like the other wizard objects.
    ''' </summary>
    Private Sub CreateNewServerChild(ByVal IsListener As Boolean)
        Dim hEnter As Integer
        Try
            hEnter = cSPI.MELRADEXEnter("SureSyncUI.CreateNewServerChild", MELRADEXBase.EnterExitTraceLevels.Normal)
            Dim Server As ServerItem = SelectedServer(TryCast(treeObjects.SelectedItem, TreeObjectItem))
            If Server Is Nothing Then Exit Sub

            Dim NewItem As TreeObjectItem
            If IsListener Then
                NewItem = New ListenItem(Server.ParentDesktopFolder, Server.ListenSysFolder, Server)
            Else
                NewItem = New ConnectionItem(Server.ParentDesktopFolder, Server.ConnectionSysFolder, Server)
            End If

            Dim wcd As New WizardForm(NewItem, False)
            wcd.Owner = Application.Current.MainWindow
            If wcd.ShowDialog() <> True Then Exit Sub

            ' The wizard saved the item (and told the other consoles); it joins its computer's folder.
            NewItem.ParentFolder.AddChildObject(NewItem)
            ScrollTreeNodeIntoView(NewItem)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.MELRADEXExit(hEnter)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the selected object; the object asks for confirmation and updates the tree itself.
    ''' A rule, also one shown under a job definition, is deleted through its rule set.
    ''' </summary>
    Public Sub DeleteSyncObject()
        Dim hEnter As Integer
        Try
            hEnter = cSPI.MELRADEXEnter("SureSyncUI.DeleteSyncObject", MELRADEXBase.EnterExitTraceLevels.Normal)
            If Not SelectedItemCanDelete Then Exit Sub
            Dim SelItem As TreeObjectItem = CType(treeObjects.SelectedItem, TreeObjectItem)
            If SelItem.FolderType = TreeObjectItem.TreeObjectType.RuleWrapper Then
                SelItem = CType(SelItem, DesktopRuleWrapper).RuleItem
            End If
            If SelItem.FolderType = TreeObjectItem.TreeObjectType.Rule Then
                ' A rule goes through its rule set, which asks, renumbers the rules after it and saves.
                Dim Rule As DesktopRuleItem = CType(SelItem, DesktopRuleItem)
                Rule.ParentRuleSet.DeleteRuleItem(Rule, True)
            Else
                SelItem.DeleteItem()
            End If
            CommandManager.InvalidateRequerySuggested()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.MELRADEXExit(hEnter)
        End Try
    End Sub

#End Region

#Region "What the selection allows"

    Private ReadOnly Property SelectedTreeItem As TreeObjectItem
        Get
            If treeObjects Is Nothing Then Return Nothing
            Return TryCast(treeObjects.SelectedItem, TreeObjectItem)
        End Get
    End Property

    Public ReadOnly Property SelectedItemIsRule As Boolean
        Get
            Dim SelItem As TreeObjectItem = SelectedTreeItem
            Return SelItem IsNot Nothing AndAlso TreeItemRules.IsRule(SelItem.FolderType)
        End Get
    End Property

    Public ReadOnly Property SelectedItemCanModify As Boolean
        Get
            Dim SelItem As TreeObjectItem = SelectedTreeItem
            Return SelItem IsNot Nothing AndAlso TreeItemRules.CanModify(SelItem.Permissions)
        End Get
    End Property

    Public ReadOnly Property SelectedItemCanCopy As Boolean
        Get
            Dim SelItem As TreeObjectItem = SelectedTreeItem
            Return SelItem IsNot Nothing AndAlso TreeItemRules.CanCopy(SelItem.FolderType)
        End Get
    End Property

    ''' <summary>
    ''' The clipboard must hold a copied job, schedule or rule that the selection can take.
    ''' </summary>
    Public ReadOnly Property SelectedItemCanPaste As Boolean
        Get
            Dim ClipText As String = ""
            Try
                If Clipboard.ContainsText Then ClipText = Clipboard.GetText
            Catch ex As Exception
                ' The clipboard is held by another program: nothing to paste now.
            End Try
            Dim SelItem As TreeObjectItem = SelectedTreeItem
            Return SelItem IsNot Nothing AndAlso cSPI.MELRADEX_ParseDelimitedString(ClipText, ",").Trim() = cSPI.ProductName _
                AndAlso TreeItemRules.CanPaste(SelItem.FolderType, SelItem.Permissions)
        End Get
    End Property

    Public ReadOnly Property SelectedItemCanDelete As Boolean
        Get
            Dim SelItem As TreeObjectItem = SelectedTreeItem
            Return SelItem IsNot Nothing AndAlso TreeItemRules.CanDelete(SelItem.FolderType, SelItem.Permissions, ObjectIsBusy(SelItem, 0))
        End Get
    End Property

    Public ReadOnly Property SelectedItemCanRun As Boolean
        Get
            Dim SelItem As TreeObjectItem = SelectedTreeItem
            Return SelItem IsNot Nothing AndAlso TreeItemRules.CanRun(SelItem.FolderType, SelItem.Permissions, ObjectIsBusy(SelItem, 0), SelItem.IsSyncEndpointObject)
        End Get
    End Property

    Public ReadOnly Property SelectedItemCanPreview As Boolean
        Get
            Dim SelItem As TreeObjectItem = SelectedTreeItem
            Return SelItem IsNot Nothing AndAlso TreeItemRules.CanPreview(SelItem.FolderType, SelItem.Permissions, ObjectIsBusy(SelItem, 0), SelItem.IsSureSyncObject)
        End Get
    End Property

    Public ReadOnly Property SelectedItemCanArchive As Boolean
        Get
            Dim SelItem As TreeObjectItem = SelectedTreeItem
            Return SelItem IsNot Nothing AndAlso TreeItemRules.CanArchive(SelItem.Permissions, SelItem.IsSureSyncObject)
        End Get
    End Property

    Public ReadOnly Property SelectedItemCanCancelOrDisplay As Boolean
        Get
            Dim SelItem As TreeObjectItem = SelectedTreeItem
            Return SelItem IsNot Nothing AndAlso TreeItemRules.CanCancelOrDisplay(SelItem.FolderType, ObjectIsBusy(SelItem, 0))
        End Get
    End Property

    Public ReadOnly Property SelectedItemCanDisplayLog As Boolean
        Get
            Dim SelItem As TreeObjectItem = SelectedTreeItem
            Return SelItem IsNot Nothing AndAlso TreeItemRules.CanDisplayLog(SelItem.FolderType)
        End Get
    End Property

    Public ReadOnly Property SelectedItemCanMoveToNode As Boolean
        Get
            Dim SelItem As TreeObjectItem = SelectedTreeItem
            Return SelItem IsNot Nothing AndAlso TreeItemRules.CanMoveToNode(SelItem.FolderType, SelItem.Permissions, Globals.g_SelectedRibbonTab = MainWindow.SelectedTabType.SureSync,
                                                                             SelItem.IsSqlProtectionObject, SelItem.IsSyncEndpointObject)
        End Get
    End Property

    Public ReadOnly Property SelectedItemCanCreateJob As Boolean
        Get
            Dim SelItem As TreeObjectItem = SelectedTreeItem
            Return SelItem IsNot Nothing AndAlso TreeItemRules.CanCreateJob(SelItem.FolderType, SelItem.Permissions, SelItem.IsSqlProtectionObject, SelItem.IsSyncEndpointObject)
        End Get
    End Property

    Public ReadOnly Property SelectedItemCanCreateRule As Boolean
        Get
            Dim Job As DesktopJobItem = SelectedRuleJob(SelectedTreeItem)
            ' Main product and endpoint jobs take rules (as their context menus offer); SQL jobs do not.
            Return Job IsNot Nothing AndAlso Not Job.IsSqlProtectionObject AndAlso Job.CanUpdate
        End Get
    End Property

    Public ReadOnly Property SelectedItemCanCreateListener As Boolean
        Get
            Dim Server As ServerItem = SelectedServer(SelectedTreeItem)
            Return Server IsNot Nothing AndAlso Server.ListenSysFolder IsNot Nothing AndAlso TreeItemRules.CanModify(Server.Permissions)
        End Get
    End Property

    Public ReadOnly Property SelectedItemCanCreateConnection As Boolean
        Get
            Dim Server As ServerItem = SelectedServer(SelectedTreeItem)
            Return Server IsNot Nothing AndAlso Server.ConnectionSysFolder IsNot Nothing AndAlso TreeItemRules.CanModify(Server.Permissions)
        End Get
    End Property

    ''' <summary>
    ''' The job a new rule goes into: the selected job, the job of a job definition, or the job of
    ''' the selected rule.
    ''' </summary>
    Private Function SelectedRuleJob(ByVal SelItem As TreeObjectItem) As DesktopJobItem
        If SelItem Is Nothing Then Return Nothing
        Select Case SelItem.FolderType
            Case TreeObjectItem.TreeObjectType.Job
                Return TryCast(SelItem, DesktopJobItem)
            Case TreeObjectItem.TreeObjectType.JobDefinitions
                Return CType(SelItem, JobDefinitionItem).JobItem
            Case TreeObjectItem.TreeObjectType.Rule, TreeObjectItem.TreeObjectType.RuleWrapper
                Dim Rule As DesktopRuleItem = SelectedRule(SelItem)
                If Rule IsNot Nothing Then Return Rule.ParentJobItem
        End Select
        Return Nothing
    End Function

    Private Function SelectedRule(ByVal SelItem As TreeObjectItem) As DesktopRuleItem
        If SelItem Is Nothing Then Return Nothing
        If SelItem.FolderType = TreeObjectItem.TreeObjectType.RuleWrapper Then Return CType(SelItem, DesktopRuleWrapper).RuleItem
        If SelItem.FolderType = TreeObjectItem.TreeObjectType.Rule Then Return TryCast(SelItem, DesktopRuleItem)
        Return Nothing
    End Function

    ''' <summary>
    ''' The computer of the selection: the computer itself, or the computer above a listen
    ''' configuration, an outbound connection or their folders.
    ''' </summary>
    Private Function SelectedServer(ByVal SelItem As TreeObjectItem) As ServerItem
        Do While SelItem IsNot Nothing
            If SelItem.FolderType = TreeObjectItem.TreeObjectType.Server Then Return TryCast(SelItem, ServerItem)
            SelItem = SelItem.ParentFolder
        Loop
        Return Nothing
    End Function

    ''' <summary>
    ''' Whether the job, schedule or log receiver behind a tree object is running. ExecId returns the
    ''' run's execution id (0 when idle) unless the caller already has one.
    ''' </summary>
    Private Function ObjectIsBusy(ByVal Obj As TreeObjectItem, ByRef ExecId As Integer) As Boolean
        If Obj Is Nothing Then Return False
        Dim Job As DesktopJobItem = Nothing
        Select Case Obj.FolderType
            Case TreeObjectItem.TreeObjectType.Job
                Job = CType(Obj, DesktopJobItem)
            Case TreeObjectItem.TreeObjectType.JobDefinitions
                Job = CType(Obj, JobDefinitionItem).JobItem
            Case TreeObjectItem.TreeObjectType.Rule, TreeObjectItem.TreeObjectType.RuleWrapper
                Job = SelectedRule(Obj).ParentJobItem
            Case TreeObjectItem.TreeObjectType.Schedule
                With CType(Obj, DesktopScheduleItem)
                    If ExecId = 0 Then ExecId = .ExecId
                    Return .Status = JobObjectStatus.Busy OrElse .Status = JobObjectStatus.BetweenIntervals
                End With
            Case TreeObjectItem.TreeObjectType.LogReceiver
                With CType(Obj, LogReceiverItem)
                    If ExecId = 0 Then ExecId = .ExecId
                    Return .Status = JobObjectStatus.Busy
                End With
        End Select
        If Job Is Nothing Then Return False
        If ExecId = 0 Then ExecId = Job.BusyExecId
        Return Job.Status <> JobObjectStatus.Idle
    End Function

    ''' <summary>
    ''' The first server whose scheduler holds a busy process, or Nothing.
    ''' </summary>
    Private ReadOnly Property FirstBusySchedulerDefined As MELRADEXServerItem
        Get
            For Each aServer As MELRADEXServerItem In Globals.ServerSet.Servers
                If aServer.HasScheduler AndAlso aServer.SchedBusyProcessId <> 0 Then Return aServer
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The first server that has a scheduler, or Nothing.
    ''' </summary>
    Private ReadOnly Property FirstSchedulerDefined As MELRADEXServerItem
        Get
            For Each aServer As MELRADEXServerItem In Globals.ServerSet.Servers
                If aServer.HasScheduler Then Return aServer
            Next
            Return Nothing
        End Get
    End Property

#End Region

End Class

End Namespace
