Imports System.Windows
Imports System.Windows.Input
Imports LandaRia.MELRADEXBaseItem
Imports LandaRia
Imports ElvaVo
Imports SPIComServiceSetLib
Imports FileFolderAccessEnumLib
Imports MELRADEXSecurityLib

Namespace SyncDesktop
''' <summary>
''' Holds one fixed set of context menu entries, built once in the constructor and reconfigured in
''' place for each selection. GetMenuItems hands back the same ContextMenuItem objects every time.
''' Any property a branch does not assign therefore keeps the value left by the previous selection,
''' including Text, IsEnabled and Visibility.
''' </summary>
Public Class TreeViewContextMenuItems
    ''' <summary>
    ''' NameOf is resolved at compile time to the plain class name. Renaming the class therefore
    ''' keeps this constant in step without editing a string literal.
    ''' </summary>
    Const ModuleName As String = NameOf(TreeViewContextMenuItems)

    ''' <summary>
    ''' Keyed by the first constructor argument of each entry. Nested entries live in each item's
    ''' own SubItems dictionary, so keys such as "newmonitor" are reached through
    ''' m_MenuItems("new").SubItems and never at the top level.
    ''' </summary>
    Private m_MenuItems As Dictionary(Of String, ContextMenuItem) = New Dictionary(Of String, ContextMenuItem)()
    Private m_LastPropertyPageType As MELRADEXEnums.PropertyPageTypes = 0

    ''' <summary>
    ''' Builds every entry once. Dictionary.Add throws ArgumentException on a repeated key, so a new
    ''' entry needs a key that no other top-level entry, or sibling in the same SubItems, already
    ''' uses. Entries created Collapsed here stay hidden until a branch in GetMenuItems shows them.
    ''' </summary>
    Sub New()
        ' One variable is reused for every top-level entry. Each New replaces only this local
        ' reference. The entry built before it stays reachable through m_MenuItems, and that
        ' dictionary is what GetMenuItems later reads and returns.
        Dim MenuItem As ContextMenuItem = Nothing

        ' These initial values are what the menu shows for any selection whose branch leaves an
        ' entry unassigned, until another selection changes it.
        MenuItem = New ContextMenuItem("preview", "Preview", "PreviewIcon", False, Visibility.Visible, SureSyncCommands.PreviewJob)
        ' The order of these Add calls is the order GetMenuItems returns, because the result is
        ' built from m_MenuItems.Values. A Dictionary that is only ever added to enumerates in
        ' insertion order in practice, though that order is not part of its contract. To move an
        ' entry in the menu, move its Add call here.
        m_MenuItems.Add(MenuItem.Key, MenuItem)

        ' Run is the entry whose Text is rewritten most often. The job, rule, schedule, job
        ' definition and rule wrapper branches all assign it, mostly from the message table. The
        ' "Run" given here shows only until the first of those selections, because no branch ever
        ' writes "Run" back.
        MenuItem = New ContextMenuItem("run", "Run", "RunNowIcon", False, Visibility.Visible, SureSyncCommands.RunJobNow)
        m_MenuItems.Add(MenuItem.Key, MenuItem)

        ' Text and icon of this entry come from the message table; GetMenuItems reads it as "runsql".
        MenuItem = New ContextMenuItem("runsql", SPICommonSource.SPI_Msg(6099), SPICommonSource.SPI_Msg(6100), _
                                       False, Visibility.Collapsed, Nothing)
        ' runsql has no command of its own, so it acts only as the parent of the three children
        ' below. Only two arms ever show it and set IsEnabled on it: schedules outside the
        ' IsSureSyncObject and IsSyncEndpointObject areas, and IsSqlProtectionObject job
        ' definitions. Every other Case and arm collapses it.
        m_MenuItems.Add(MenuItem.Key, MenuItem)
        ' SubItem aliases the entry just added, so the children below land in its SubItems rather
        ' than at the top level.
        Dim SubItem As ContextMenuItem = MenuItem
        ' All three children bind RunJobNow, the same command as the plain run entry. Their keys are
        ' the parameters RunJobNowCommand_Executed compares; their texts come from the message table.
        Dim ChildItem As ContextMenuItem = New ContextMenuItem("runsqlfull", SPICommonSource.SPI_Msg(6102), _
                                                               "", False, Visibility.Visible, SureSyncCommands.RunJobNow)
        ' GetMenuItems never assigns Visibility or Text on these three children. They keep the
        ' Visible state and message-table text set here for the life of the object, so whether
        ' they appear depends only on the runsql parent. The same duplicate-key rule applies
        ' within this SubItems as at the top level.
        SubItem.SubItems.Add(ChildItem.Key, ChildItem)

        ChildItem = New ContextMenuItem("runsqldiff", SPICommonSource.SPI_Msg(6104), _
                                        String.Empty, False, Visibility.Visible, SureSyncCommands.RunJobNow)
        SubItem.SubItems.Add(ChildItem.Key, ChildItem)

        ChildItem = New ContextMenuItem("runsqllog", SPICommonSource.SPI_Msg(6106), _
                                        String.Empty, False, Visibility.Visible, SureSyncCommands.RunJobNow)
        SubItem.SubItems.Add(ChildItem.Key, ChildItem)
        ' Clearing the alias ends this submenu. It is reassigned to the "new" entry before its
        ' children are added.
        SubItem = Nothing


        ' Trial run has no icon. GetMenuItems changes only its Visibility and never its Text, so
        ' "Trial Run" is the label in every branch that shows it.
        MenuItem = New ContextMenuItem("trialrun", "Trial Run", "", False, Visibility.Visible, SureSyncCommands.TrialRun)
        m_MenuItems.Add(MenuItem.Key, MenuItem)

        ' Stop stays bound to CancelJob whatever its label says. The schedule, job definition and
        ' rule wrapper branches rewrite its Text, but the Job and Rule cases never do. For a job
        ' or rule it therefore keeps the wording the last such branch left, such as "Stop
        ' Schedule", or "Stop" if none has run yet.
        MenuItem = New ContextMenuItem("stop", "Stop", "StopIcon", False, Visibility.Visible, SureSyncCommands.CancelJob)
        m_MenuItems.Add(MenuItem.Key, MenuItem)

        ' Outside the log receiver case and IsSyncEndpointObject schedules, job status is shown
        ' only by the shared test of DetailItem or PrivilegedItem together with IsBusy. Its Text
        ' is never reassigned, so "Job Status" is the label wherever it appears.
        MenuItem = New ContextMenuItem("jobstatusd", "Job Status", "DetailedStatusIcon", False, Visibility.Visible, SureSyncCommands.LaunchDetailStatus)
        m_MenuItems.Add(MenuItem.Key, MenuItem)

        ' The constructor text is the same literal that the Job and job definition branches write
        ' back. Those assignments therefore restore this wording after a schedule or monitor
        ' selection has changed it.
        MenuItem = New ContextMenuItem("lastjoblog", "Log Viewer For Selected job", "JobLogIcon", False, Visibility.Visible, SureSyncCommands.JobLog)
        m_MenuItems.Add(MenuItem.Key, MenuItem)

        ' Rescan is shown only where RescanItem is set in Permissions. That happens only in the
        ' IsSureSyncObject job, rule, schedule, job definition and rule wrapper arms, and in the
        ' IsSyncEndpointObject rule and rule wrapper arms. Every other arm collapses it without
        ' looking at permissions.
        MenuItem = New ContextMenuItem("rescan", "Re-scan Files", "", False, Visibility.Visible, SureSyncCommands.Rescan)
        m_MenuItems.Add(MenuItem.Key, MenuItem)

        ' Scan backup needs the same RescanItem bit as rescan, plus at least one backup root.
        ' Where the roots are looked up depends on the node: a job's own RootSet, a rule's parent
        ' job RootSet, or HasBackupRoots on the schedule that is the node itself, its parent or
        ' its grandparent.
        MenuItem = New ContextMenuItem("scanbackup", "Scan Backup Root Folders", "", False, Visibility.Visible, SureSyncCommands.ScanBackup)
        m_MenuItems.Add(MenuItem.Key, MenuItem)

        ' Starts hidden. Only IsSureSyncObject jobs, schedules and job definitions show it, and
        ' only while IsBusy is False.
        MenuItem = New ContextMenuItem("deletehistory", "Delete file history", "", False, Visibility.Collapsed, SureSyncCommands.DeleteFileHistory)
        m_MenuItems.Add(MenuItem.Key, MenuItem)

        ' Separator with no text or command. GetMenuItems recomputes its visibility at the end of
        ' every pass that completes, so the value set here matters only when a pass fails first.
        MenuItem = New ContextMenuItem("sep1", "", "", True, Visibility.Visible, Nothing)
        ' The fourth constructor argument is True only for this entry. Its Add position, between
        ' deletehistory and new, places it between the action entries and the New submenu in the
        ' returned list. Delete, copy, paste and move follow New with no separator of their own.
        m_MenuItems.Add(MenuItem.Key, MenuItem)

        ' Parent-only entry with no command; it opens the submenu built below, and SubItem now
        ' aliases it.
        MenuItem = New ContextMenuItem("new", "New", "", False, Visibility.Visible, Nothing)
        ' Many branches set IsEnabled on "new" to True, and no line in GetMenuItems ever sets it
        ' to False. Once any of those branches has run, New stays enabled for every later
        ' selection.
        m_MenuItems.Add(MenuItem.Key, MenuItem)
        SubItem = MenuItem

        ' Every branch shows Group Folder except the log receiver case, which collapses the whole
        ' New submenu. It is the one New child whose visibility does not vary by area or node type
        ' elsewhere.
        ChildItem = New ContextMenuItem("newgroupfolder", "Group Folder", "NewFolderIcon", False, Visibility.Visible, SureSyncCommands.NewFolder)
        SubItem.SubItems.Add(ChildItem.Key, ChildItem)

        ' The Job child binds NewRelation, and GetMenuItems never changes its text. The relabel to
        ' "Job" at the top of GetMenuItems targets newschedule, not this entry, so two different
        ' children can carry the word Job.
        ChildItem = New ContextMenuItem("newrelation", "Job", "NewRelationIcon", False, Visibility.Visible, SureSyncCommands.NewRelation)
        SubItem.SubItems.Add(ChildItem.Key, ChildItem)

        ' Restore is collapsed in every arm reached through an IsSyncEndpointObject test. It is
        ' also collapsed in the final Else arms of the Server, Listen and Connection cases and in
        ' the log receiver case. Every other arm that assigns it shows it.
        ChildItem = New ContextMenuItem("newrestore", "Restore", "NewRestoreIcon", False, Visibility.Visible, SureSyncCommands.NewRestore)
        SubItem.SubItems.Add(ChildItem.Key, ChildItem)

        ' Rule and Insert Rule are never both visible after a completed pass. The arms that show
        ' Insert Rule collapse this entry in the same pass, and every other arm collapses Insert
        ' Rule.
        ChildItem = New ContextMenuItem("newrule", "Rule", "NewRuleIcon", False, Visibility.Visible, SureSyncCommands.NewRule)
        SubItem.SubItems.Add(ChildItem.Key, ChildItem)

        ' Insert Rule has no command and starts hidden. It is a third-level parent whose two
        ' children both bind NewRule. Rule and RuleWrapper selections make it visible.
        ChildItem = New ContextMenuItem("insertrule", "Insert Rule", "", False, Visibility.Collapsed, Nothing)
        ' ChildItem.SubItems is filled on the next lines while ChildItem still refers to Insert
        ' Rule. Reassigning ChildItem before those two Add calls would hang Insert Before and
        ' Insert After under whichever entry it then held, and Insert Rule would open an empty
        ' submenu.
        SubItem.SubItems.Add(ChildItem.Key, ChildItem)

        ' Both children bind NewRule, the same command as the plain Rule entry above.
        Dim ChildItem2 As ContextMenuItem = New ContextMenuItem("insertbefore", "Insert Before", "", False, Visibility.Visible, SureSyncCommands.NewRule)
        ' GetMenuItems never touches these two grandchildren. They stay Visible and appear
        ' whenever Insert Rule is shown, so their state is controlled entirely through the parent.
        ChildItem.SubItems.Add(ChildItem2.Key, ChildItem2)
        ChildItem2 = New ContextMenuItem("insertafter", "Insert After", "", False, Visibility.Visible, SureSyncCommands.NewRule)
        ChildItem.SubItems.Add(ChildItem2.Key, ChildItem2)

        ' Its text is reassigned on every GetMenuItems call: "Job" under IsSqlProtectionObject,
        ' "Schedule" otherwise.
        ChildItem = New ContextMenuItem("newschedule", "Schedule", "NewScheduleIcon", False, Visibility.Visible, SureSyncCommands.NewSchedule)
        SubItem.SubItems.Add(ChildItem.Key, ChildItem)

        ' Text and icon are reassigned at the start of every GetMenuItems call, depending on
        ' IsSyncEndpointObject.
        ChildItem = New ContextMenuItem("newmonitor", "Real-Time Monitor", "NewMonitorIcon", False, Visibility.Visible, SureSyncCommands.NewMonitor)
        SubItem.SubItems.Add(ChildItem.Key, ChildItem)

        ' Computer is collapsed in all three Server arms and in the log receiver case. Among the
        ' IsSyncEndpointObject arms, only the root and system folder ones show it; the job, rule,
        ' schedule, job definition and rule wrapper endpoint arms hide it.
        ChildItem = New ContextMenuItem("newserver", "Computer", "NewServerRackIcon", False, Visibility.Visible, SureSyncCommands.NewServer)
        SubItem.SubItems.Add(ChildItem.Key, ChildItem)

        ' Outside the Server case, these two appear only for a system folder of the matching
        ' SystemFolderType. Every other branch collapses both, so neither is ever offered under a
        ' job, schedule or rule.
        ChildItem = New ContextMenuItem("newlistener", "Listen Configuration", "NewListenIcon", False, Visibility.Visible, SureSyncCommands.NewListener)
        SubItem.SubItems.Add(ChildItem.Key, ChildItem)

        ChildItem = New ContextMenuItem("newconnection", "Outbound Connection", "NewConnectionIcon", False, Visibility.Visible, SureSyncCommands.NewConnection)
        SubItem.SubItems.Add(ChildItem.Key, ChildItem)

        ' Delete, copy and paste bind WPF's built-in ApplicationCommands rather than
        ' SureSyncCommands. Their enabled state comes from whatever CanExecute handlers are bound
        ' for those routed commands.
        MenuItem = New ContextMenuItem("delete", "Delete", "ActionDeleteIcon", False, Visibility.Visible, ApplicationCommands.Delete)
        ' Delete is visible in every branch except the SystemFolder case, including log receivers
        ' and running selections. IsBusy never hides it here, so whether it does anything is left
        ' to the command's CanExecute.
        m_MenuItems.Add(MenuItem.Key, MenuItem)

        MenuItem = New ContextMenuItem("copy", "Copy", "", False, Visibility.Visible, ApplicationCommands.Copy)
        ' Copy and Paste get the same Visibility in every branch, so they always appear or
        ' disappear as a pair. A branch that changes one should change the other to keep that
        ' pairing.
        m_MenuItems.Add(MenuItem.Key, MenuItem)

        MenuItem = New ContextMenuItem("paste", "Paste", "", False, Visibility.Visible, ApplicationCommands.Paste)
        m_MenuItems.Add(MenuItem.Key, MenuItem)

        ' Starts hidden. Only the schedule and job definition branches named in GetMenuItems ever
        ' show it.
        MenuItem = New ContextMenuItem("move", "Move ...", "", False, Visibility.Collapsed, SureSyncCommands.MoveToFolderNode)
        m_MenuItems.Add(MenuItem.Key, MenuItem)

    End Sub

    ''' <summary>
    ''' Reconfigures the shared entries for SelectedObject and returns all of them, visible or not.
    ''' Callers must honour each entry's Visibility rather than the list length. IsBusy says whether
    ''' the selection is running; it gates stop, job status and delete history, and for rules and
    ''' rule wrappers it also gates run, preview and trial run. SelectedObject must not be Nothing:
    ''' the first property read throws, the Catch reports it, and the previous menu state is
    ''' returned unchanged.
    ''' </summary>
    Public Function GetMenuItems(ByVal SelectedObject As TreeObjectItem, ByVal IsBusy As Boolean) As List(Of ContextMenuItem)
        Try


            ' This relabel runs before the Select, so it applies to every node type. Both arms
            ' assign text and icon, so after an endpoint selection any other selection restores
            ' the default wording.
            If SelectedObject.IsSyncEndpointObject Then
                ' Only the label and icon change. The entry stays bound to NewMonitor in both
                ' wordings, so the command handler receives the same command for an Endpoint
                ' Monitor as for a Real-Time Monitor. Each line looks the entry up again through
                ' two dictionaries.
                m_MenuItems("new").SubItems("newmonitor").ImageResourceName = "NewMonitorEndpointIcon"
                m_MenuItems("new").SubItems("newmonitor").Text = "Endpoint Monitor"
            Else
                m_MenuItems("new").SubItems("newmonitor").ImageResourceName = "NewMonitorIcon"
                m_MenuItems("new").SubItems("newmonitor").Text = "Real-Time Monitor"
            End If

            ' Under IsSqlProtectionObject, New > Schedule is relabelled "Job". Every branch that
            ' later shows newschedule shows it with the text chosen here.
            If SelectedObject.IsSqlProtectionObject Then
                ' The command stays NewSchedule and only the wording changes. A handler cannot
                ' tell from the command alone which label the user clicked.
                m_MenuItems("new").SubItems("newschedule").Text = "Job"
            Else
                m_MenuItems("new").SubItems("newschedule").Text = "Schedule"
            End If

            ' Because the entries are shared across calls, each Case, and each arm inside it, must
            ' assign every entry it relies on. A FolderType with no Case here leaves all entries
            ' exactly as the previous selection left them. The same holds for an arm that matches
            ' none of its If conditions.
            Select Case SelectedObject.FolderType

                ' Root is the only case whose first arm tests IsSqlProtectionObject. An
                ' IsSureSyncObject root has no arm of its own and is handled by the final Else
                ' arm. A root carrying both the SQL and endpoint flags takes the SQL arm, because
                ' that flag is tested first.
                Case TreeObjectItem.TreeObjectType.Root
                    If SelectedObject.IsSqlProtectionObject Then
                        ' Every literal key used in this method must exist in m_MenuItems, or in
                        ' the SubItems being indexed. A missing key throws KeyNotFoundException.
                        ' The Catch reports it, and every assignment after that point in the pass
                        ' is skipped, including the separator update at the end.
                        m_MenuItems("preview").Visibility = Visibility.Collapsed
                        ' All three Root arms collapse the same ten action entries. A root never
                        ' offers run, status, log or scan commands, so the separator test at the
                        ' end finds none of them visible and collapses sep1 for every root.
                        m_MenuItems("run").Visibility = Visibility.Collapsed
                        m_MenuItems("runsql").Visibility = Visibility.Collapsed
                        m_MenuItems("trialrun").Visibility = Visibility.Collapsed
                        m_MenuItems("stop").Visibility = Visibility.Collapsed

                        m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                        m_MenuItems("lastjoblog").Visibility = Visibility.Collapsed
                        m_MenuItems("rescan").Visibility = Visibility.Collapsed
                        m_MenuItems("scanbackup").Visibility = Visibility.Collapsed
                        m_MenuItems("deletehistory").Visibility = Visibility.Collapsed

                        ' This arm assigns Visibility on "new" but not IsEnabled, so New keeps
                        ' whatever IsEnabled an earlier pass gave it. Because no pass sets it
                        ' False, that is either True or the constructor's state.
                        m_MenuItems("new").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newgroupfolder").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrelation").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrestore").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("insertrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newmonitor").Visibility = Visibility.Collapsed
                        ' This arm runs only for IsSqlProtectionObject, so the Schedule child
                        ' shown here carries the "Job" label set before the Select. New Job
                        ' through newrelation is hidden just above, which leaves a single Job
                        ' entry under New, and that entry is bound to NewSchedule.
                        m_MenuItems("new").SubItems("newschedule").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newserver").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed

                        ' Delete is shown for every root, including the computer root and the log
                        ' receiver root, for which copy and paste stay hidden further down.
                        m_MenuItems("delete").Visibility = Visibility.Visible
                        m_MenuItems("copy").Visibility = Visibility.Collapsed
                        m_MenuItems("paste").Visibility = Visibility.Collapsed
                        ' CType to DesktopFolder throws InvalidCastException if this Root node is
                        ' of another type. The pass then ends with copy and paste left collapsed
                        ' from the lines above.
                        Dim fld As DesktopFolder = CType(SelectedObject, DesktopFolder)
                        ' Copy and paste stay hidden for the computer root and the log receiver
                        ' root. Any other IsSqlProtectionObject root shows both.
                        If fld.IsComputerRoot = False AndAlso fld.IsLogReceiver = False Then
                            m_MenuItems("copy").Visibility = Visibility.Visible
                            m_MenuItems("paste").Visibility = Visibility.Visible
                        End If

                        m_MenuItems("move").Visibility = Visibility.Collapsed

                    ElseIf SelectedObject.IsSyncEndpointObject Then
                        ' Endpoint roots differ from the SQL arm in four New children: they show
                        ' New Job and New Monitor and hide New Restore and New Schedule. They also
                        ' show copy and paste without any computer-root or log-receiver test.
                        m_MenuItems("preview").Visibility = Visibility.Collapsed
                        m_MenuItems("run").Visibility = Visibility.Collapsed
                        m_MenuItems("runsql").Visibility = Visibility.Collapsed
                        m_MenuItems("trialrun").Visibility = Visibility.Collapsed
                        m_MenuItems("stop").Visibility = Visibility.Collapsed

                        m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                        m_MenuItems("lastjoblog").Visibility = Visibility.Collapsed
                        m_MenuItems("rescan").Visibility = Visibility.Collapsed
                        m_MenuItems("scanbackup").Visibility = Visibility.Collapsed
                        m_MenuItems("deletehistory").Visibility = Visibility.Collapsed

                        m_MenuItems("new").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newgroupfolder").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrelation").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrestore").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("insertrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrule").Visibility = Visibility.Collapsed
                        ' Shown with the Endpoint Monitor label and icon, because the relabel
                        ' before the Select ran with IsSyncEndpointObject True for this selection.
                        m_MenuItems("new").SubItems("newmonitor").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newschedule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newserver").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed

                        m_MenuItems("delete").Visibility = Visibility.Visible
                        m_MenuItems("copy").Visibility = Visibility.Visible
                        m_MenuItems("paste").Visibility = Visibility.Visible

                        m_MenuItems("move").Visibility = Visibility.Collapsed

                    Else
                        ' Roots in neither the SQL nor the endpoint area, IsSureSyncObject roots
                        ' included, land here. They show every New child except Insert Rule,
                        ' Listen Configuration and Outbound Connection, and this is the only Root
                        ' arm that sets IsEnabled on New.
                        m_MenuItems("preview").Visibility = Visibility.Collapsed
                        m_MenuItems("run").Visibility = Visibility.Collapsed
                        m_MenuItems("runsql").Visibility = Visibility.Collapsed
                        m_MenuItems("trialrun").Visibility = Visibility.Collapsed
                        m_MenuItems("stop").Visibility = Visibility.Collapsed

                        m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                        m_MenuItems("lastjoblog").Visibility = Visibility.Collapsed
                        m_MenuItems("rescan").Visibility = Visibility.Collapsed
                        m_MenuItems("scanbackup").Visibility = Visibility.Collapsed
                        m_MenuItems("deletehistory").Visibility = Visibility.Collapsed

                        m_MenuItems("new").IsEnabled = True
                        m_MenuItems("new").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newgroupfolder").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrelation").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrestore").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("insertrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrule").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newmonitor").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newschedule").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newserver").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed

                        m_MenuItems("delete").Visibility = Visibility.Visible
                        m_MenuItems("copy").Visibility = Visibility.Visible
                        m_MenuItems("paste").Visibility = Visibility.Visible

                        m_MenuItems("move").Visibility = Visibility.Collapsed
                    End If
                ' System folders never offer delete, copy, paste or move in any area. Apart from
                ' "new", every action entry is hidden for them.
                Case TreeObjectItem.TreeObjectType.SystemFolder
                    If SelectedObject.IsSureSyncObject Then
                        ' As for roots, every system folder arm collapses all ten action entries.
                        ' No system folder ever shows the separator or any run, status or scan
                        ' command.
                        m_MenuItems("preview").Visibility = Visibility.Collapsed
                        m_MenuItems("run").Visibility = Visibility.Collapsed
                        m_MenuItems("runsql").Visibility = Visibility.Collapsed
                        m_MenuItems("trialrun").Visibility = Visibility.Collapsed
                        m_MenuItems("stop").Visibility = Visibility.Collapsed

                        m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                        m_MenuItems("lastjoblog").Visibility = Visibility.Collapsed
                        m_MenuItems("rescan").Visibility = Visibility.Collapsed
                        m_MenuItems("scanbackup").Visibility = Visibility.Collapsed
                        m_MenuItems("deletehistory").Visibility = Visibility.Collapsed

                        ' Each SystemFolder arm first sets the New children that do not depend on
                        ' the folder kind, then casts. The arms differ in which of New Job, Rule,
                        ' Restore, Monitor and Schedule they show, and only this first arm sets
                        ' IsEnabled on New.
                        m_MenuItems("new").IsEnabled = True
                        m_MenuItems("new").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newgroupfolder").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrelation").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrestore").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("insertrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrule").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newmonitor").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newschedule").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newserver").Visibility = Visibility.Visible
                        ' DirectCast requires a DesktopSystemFolder. Any other type throws, and
                        ' the Catch stops the pass with the assignments above already applied.
                        Dim folder As DesktopSystemFolder = DirectCast(SelectedObject, DesktopSystemFolder)
                        ' Only a Connections folder offers New Outbound Connection, and only
                        ' a ListenConfigPage folder offers New Listen Configuration. Any other system
                        ' folder offers neither.
                        If folder.SystemFolderType = MELRADEXEnums.PropertyPageTypes.Connections Then
                            m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                            m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Visible
                        ElseIf folder.SystemFolderType = MELRADEXEnums.PropertyPageTypes.ListenConfigPage Then
                            m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Visible
                            m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed
                        Else
                            m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                            m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed
                        End If

                        m_MenuItems("delete").Visibility = Visibility.Collapsed
                        m_MenuItems("copy").Visibility = Visibility.Collapsed
                        m_MenuItems("paste").Visibility = Visibility.Collapsed

                        m_MenuItems("move").Visibility = Visibility.Collapsed

                    ElseIf SelectedObject.IsSyncEndpointObject Then
                        m_MenuItems("preview").Visibility = Visibility.Collapsed
                        m_MenuItems("run").Visibility = Visibility.Collapsed
                        m_MenuItems("runsql").Visibility = Visibility.Collapsed
                        m_MenuItems("trialrun").Visibility = Visibility.Collapsed
                        m_MenuItems("stop").Visibility = Visibility.Collapsed

                        m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                        m_MenuItems("lastjoblog").Visibility = Visibility.Collapsed
                        m_MenuItems("rescan").Visibility = Visibility.Collapsed
                        m_MenuItems("scanbackup").Visibility = Visibility.Collapsed
                        m_MenuItems("deletehistory").Visibility = Visibility.Collapsed

                        m_MenuItems("new").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newgroupfolder").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrelation").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrestore").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("insertrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newmonitor").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newschedule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newserver").Visibility = Visibility.Visible
                        ' These two assignments are overwritten by the type test after the cast.
                        ' They decide the result only when the DirectCast throws. The
                        ' IsSureSyncObject arm above sets no such defaults, so a failed cast there
                        ' leaves both children as the previous pass set them.
                        m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed
                        Dim folder As DesktopSystemFolder = DirectCast(SelectedObject, DesktopSystemFolder)
                        If folder.SystemFolderType = MELRADEXEnums.PropertyPageTypes.Connections Then
                            m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                            m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Visible
                        ElseIf folder.SystemFolderType = MELRADEXEnums.PropertyPageTypes.ListenConfigPage Then
                            m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Visible
                            m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed
                        Else
                            m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                            m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed
                        End If

                        m_MenuItems("delete").Visibility = Visibility.Collapsed
                        m_MenuItems("copy").Visibility = Visibility.Collapsed
                        m_MenuItems("paste").Visibility = Visibility.Collapsed

                        m_MenuItems("move").Visibility = Visibility.Collapsed
                    Else
                        m_MenuItems("preview").Visibility = Visibility.Collapsed
                        m_MenuItems("run").Visibility = Visibility.Collapsed
                        m_MenuItems("runsql").Visibility = Visibility.Collapsed
                        m_MenuItems("trialrun").Visibility = Visibility.Collapsed
                        m_MenuItems("stop").Visibility = Visibility.Collapsed

                        m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                        m_MenuItems("lastjoblog").Visibility = Visibility.Collapsed
                        m_MenuItems("rescan").Visibility = Visibility.Collapsed
                        m_MenuItems("scanbackup").Visibility = Visibility.Collapsed
                        m_MenuItems("deletehistory").Visibility = Visibility.Collapsed

                        m_MenuItems("new").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newgroupfolder").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrelation").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrestore").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("insertrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newmonitor").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newschedule").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newserver").Visibility = Visibility.Visible
                        ' As in the endpoint arm, these defaults survive only when the DirectCast
                        ' below throws. Otherwise the SystemFolderType test replaces them.
                        m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed
                        Dim folder As DesktopSystemFolder = DirectCast(SelectedObject, DesktopSystemFolder)
                        If folder.SystemFolderType = MELRADEXEnums.PropertyPageTypes.Connections Then
                            m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                            m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Visible
                        ElseIf folder.SystemFolderType = MELRADEXEnums.PropertyPageTypes.ListenConfigPage Then
                            m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Visible
                            m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed
                        Else
                            m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                            m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed
                        End If

                        m_MenuItems("delete").Visibility = Visibility.Collapsed
                        m_MenuItems("copy").Visibility = Visibility.Collapsed
                        m_MenuItems("paste").Visibility = Visibility.Collapsed

                        m_MenuItems("move").Visibility = Visibility.Collapsed
                    End If

                Case TreeObjectItem.TreeObjectType.Job
                    If SelectedObject.IsSureSyncObject Then
                        ' In the IsSureSyncObject job arm, run, preview and trial run are shown
                        ' without any permission or IsBusy test, so a running job still offers
                        ' them. Only stop, job status and delete history react to IsBusy further
                        ' down.
                        m_MenuItems("preview").Visibility = Visibility.Visible
                        m_MenuItems("run").Visibility = Visibility.Visible
                        m_MenuItems("runsql").Visibility = Visibility.Collapsed
                        m_MenuItems("trialrun").Visibility = Visibility.Visible

                        m_MenuItems("lastjoblog").Visibility = Visibility.Visible
                        m_MenuItems("lastjoblog").Text = "Log Viewer For Selected job"
                        ' Permissions is a bit mask, and a nonzero And means the flag is set.
                        ' Example: if only RescanItem is set, rescan shows, and scan backup
                        ' additionally needs at least one backup root path on the job.
                        If (SelectedObject.Permissions And PermissionType.RescanItem) <> 0 Then
                            m_MenuItems("rescan").Visibility = Visibility.Visible
                        Else
                            m_MenuItems("rescan").Visibility = Visibility.Collapsed
                        End If
                        ' AndAlso keeps the cast to DesktopJobItem and the BackupRootPaths read
                        ' off the path when the rescan flag is clear. When the flag is set, the
                        ' cast throws for any node that is not a DesktopJobItem, and the Catch
                        ' ends the pass.
                        If (SelectedObject.Permissions And PermissionType.RescanItem) <> 0 _
                                    AndAlso CType(SelectedObject, DesktopJobItem).RootSet.BackupRootPaths.Count > 0 Then
                            m_MenuItems("scanbackup").Visibility = Visibility.Visible
                        Else
                            m_MenuItems("scanbackup").Visibility = Visibility.Collapsed
                        End If

                        m_MenuItems("new").IsEnabled = True
                        m_MenuItems("new").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newgroupfolder").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrelation").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrestore").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("insertrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrule").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newmonitor").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newschedule").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newserver").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed

                        m_MenuItems("delete").Visibility = Visibility.Visible
                        m_MenuItems("copy").Visibility = Visibility.Visible
                        m_MenuItems("paste").Visibility = Visibility.Visible

                        ' Move is hidden for every job in all three arms. Only the schedule and
                        ' job definition arms listed at the move entry show it.
                        m_MenuItems("move").Visibility = Visibility.Collapsed

                        ' This holds the job whose IsRestore decides the run and preview labels.
                        ' It is Nothing until the If below assigns it, so a cast failure there
                        ' throws before either label changes.
                        Dim SelectedJobDefinition As DesktopJobItem = Nothing
                        If SelectedObject.FolderType = TreeObjectItem.TreeObjectType.Job Then
                            SelectedJobDefinition = CType(SelectedObject, DesktopJobItem)
                        Else
                            SelectedJobDefinition = CType(SelectedObject, JobDefinitionItem).JobItem
                        End If
                        ' Run and preview text switch to messages 4003 and 4004 for a restore job,
                        ' and to 3181 and 4002 otherwise. Both arms assign, so labels left by an
                        ' earlier schedule or monitor selection are always replaced here.
                        If SelectedJobDefinition.IsRestore Then
                            ' For a restore job, both visible start commands take restore wording
                            ' from the message table. Trial run keeps its fixed label in either
                            ' case.
                            m_MenuItems("run").Text = SPICommonSource.SPI_Msg(4003)
                            m_MenuItems("preview").Text = SPICommonSource.SPI_Msg(4004)
                        Else
                            m_MenuItems("run").Text = SPICommonSource.SPI_Msg(3181)
                            ' Messages 3181 and 4002 are also the labels the IsSureSyncObject rule
                            ' arm writes back. A non-restore job and a rule in that area therefore
                            ' share run and preview wording.
                            m_MenuItems("preview").Text = SPICommonSource.SPI_Msg(4002)
                        End If

                        ' Stop needs CancelItem or PrivilegedItem, and the selection must be
                        ' running. PrivilegedItem alone is enough. Example: with Permissions =
                        ' PrivilegedItem and IsBusy = True, Stop shows; with Permissions =
                        ' CancelItem and IsBusy = False, it is hidden. Every job-like branch below
                        ' repeats the same test.
                        If ((SelectedObject.Permissions And PermissionType.CancelItem) <> 0) _
                        OrElse ((SelectedObject.Permissions And PermissionType.PrivilegedItem) <> 0) Then
                            If IsBusy Then
                                m_MenuItems("stop").Visibility = Visibility.Visible
                            Else
                                m_MenuItems("stop").Visibility = Visibility.Collapsed
                            End If
                        Else
                            m_MenuItems("stop").Visibility = Visibility.Collapsed
                        End If
                        ' Job status follows the same rule as stop, with DetailItem in place of
                        ' CancelItem: it needs DetailItem or PrivilegedItem and is shown only
                        ' while IsBusy is True.
                        If ((SelectedObject.Permissions And PermissionType.DetailItem) <> 0 OrElse (SelectedObject.Permissions And PermissionType.PrivilegedItem) <> 0) Then
                            If IsBusy Then
                                m_MenuItems("jobstatusd").Visibility = Visibility.Visible
                            Else
                                m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                            End If
                        Else
                            m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                        End If
                        ' Delete file history is offered only while the job is idle, and is hidden
                        ' as soon as IsBusy is True.
                        If IsBusy = False Then
                            m_MenuItems("deletehistory").Visibility = Visibility.Visible
                        Else
                            m_MenuItems("deletehistory").Visibility = Visibility.Collapsed
                        End If
                    ElseIf SelectedObject.IsSyncEndpointObject Then
                        ' IsSyncEndpointObject jobs keep the log viewer but drop run, preview and
                        ' trial run. Rescan and scan backup are hidden whatever the permissions.
                        m_MenuItems("preview").Visibility = Visibility.Collapsed
                        ' Unlike the IsSureSyncObject arm, this arm does not assign IsEnabled on
                        ' New and never writes run or preview text. The hidden start entries keep
                        ' the labels of earlier passes.
                        m_MenuItems("run").Visibility = Visibility.Collapsed
                        m_MenuItems("runsql").Visibility = Visibility.Collapsed
                        m_MenuItems("trialrun").Visibility = Visibility.Collapsed

                        ' Endpoint jobs keep the log viewer visible with the selected-job wording.
                        ' The final Job arm writes the same text but hides the entry.
                        m_MenuItems("lastjoblog").Visibility = Visibility.Visible
                        m_MenuItems("lastjoblog").Text = "Log Viewer For Selected job"
                        m_MenuItems("rescan").Visibility = Visibility.Collapsed
                        m_MenuItems("scanbackup").Visibility = Visibility.Collapsed
                        m_MenuItems("deletehistory").Visibility = Visibility.Collapsed

                        m_MenuItems("new").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newgroupfolder").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrelation").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrestore").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("insertrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrule").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newmonitor").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newschedule").Visibility = Visibility.Collapsed
                        ' Computer is hidden here, though an IsSyncEndpointObject root or system
                        ' folder offers it. The New children left visible are Group Folder, Job,
                        ' Rule and Monitor, the last with the endpoint wording.
                        m_MenuItems("new").SubItems("newserver").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed


                        m_MenuItems("delete").Visibility = Visibility.Visible
                        m_MenuItems("copy").Visibility = Visibility.Visible
                        m_MenuItems("paste").Visibility = Visibility.Visible

                        m_MenuItems("move").Visibility = Visibility.Collapsed

                        ' Stop and job status follow the same permission and IsBusy rules in all
                        ' three Job arms. For a job those two entries do not depend on the area at
                        ' all.
                        If ((SelectedObject.Permissions And PermissionType.CancelItem) <> 0) _
                        OrElse ((SelectedObject.Permissions And PermissionType.PrivilegedItem) <> 0) Then
                            If IsBusy Then
                                m_MenuItems("stop").Visibility = Visibility.Visible
                            Else
                                m_MenuItems("stop").Visibility = Visibility.Collapsed
                            End If
                        Else
                            m_MenuItems("stop").Visibility = Visibility.Collapsed
                        End If
                        If ((SelectedObject.Permissions And PermissionType.DetailItem) <> 0 OrElse (SelectedObject.Permissions And PermissionType.PrivilegedItem) <> 0) Then
                            If IsBusy Then
                                m_MenuItems("jobstatusd").Visibility = Visibility.Visible
                            Else
                                m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                            End If
                        Else
                            m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                        End If

                    Else
                        ' Jobs in neither the IsSureSyncObject nor the IsSyncEndpointObject area
                        ' hide the log viewer and offer delete but not copy or paste.
                        m_MenuItems("preview").Visibility = Visibility.Collapsed
                        ' This arm covers jobs for which both area tests above are False. It shows
                        ' New Schedule with whatever label the relabel before the Select chose,
                        ' "Job" when IsSqlProtectionObject is set.
                        m_MenuItems("run").Visibility = Visibility.Collapsed
                        m_MenuItems("runsql").Visibility = Visibility.Collapsed
                        m_MenuItems("trialrun").Visibility = Visibility.Collapsed

                        m_MenuItems("lastjoblog").Visibility = Visibility.Collapsed
                        ' The text is set even though the entry is hidden in this arm. It
                        ' persists, so the next selection that shows the log viewer without
                        ' assigning its text, such as a log receiver, shows this wording.
                        m_MenuItems("lastjoblog").Text = "Log Viewer For Selected job"
                        m_MenuItems("rescan").Visibility = Visibility.Collapsed
                        m_MenuItems("scanbackup").Visibility = Visibility.Collapsed
                        m_MenuItems("deletehistory").Visibility = Visibility.Collapsed

                        m_MenuItems("new").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newgroupfolder").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrelation").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrestore").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("insertrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newmonitor").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newschedule").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newserver").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed

                        m_MenuItems("delete").Visibility = Visibility.Visible
                        ' Copy and paste are hidden only in this Job arm; both other Job arms show
                        ' them. Delete stays visible in all three.
                        m_MenuItems("copy").Visibility = Visibility.Collapsed
                        m_MenuItems("paste").Visibility = Visibility.Collapsed

                        m_MenuItems("move").Visibility = Visibility.Collapsed

                        If ((SelectedObject.Permissions And PermissionType.CancelItem) <> 0) _
                        OrElse ((SelectedObject.Permissions And PermissionType.PrivilegedItem) <> 0) Then
                            If IsBusy Then
                                m_MenuItems("stop").Visibility = Visibility.Visible
                            Else
                                m_MenuItems("stop").Visibility = Visibility.Collapsed
                            End If
                        Else
                            m_MenuItems("stop").Visibility = Visibility.Collapsed
                        End If
                        If ((SelectedObject.Permissions And PermissionType.DetailItem) <> 0 OrElse (SelectedObject.Permissions And PermissionType.PrivilegedItem) <> 0) Then
                            If IsBusy Then
                                m_MenuItems("jobstatusd").Visibility = Visibility.Visible
                            Else
                                m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                            End If
                        Else
                            m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                        End If

                    End If
                ' Neither Rule arm assigns Text on stop or on the log viewer. A rule that is
                ' neither IsSureSyncObject nor IsSyncEndpointObject matches no arm, so every
                ' entry, New Rule and Insert Rule included, stays as the previous pass left it.
                Case TreeObjectItem.TreeObjectType.Rule
                    ' IsSureSyncObject rules offer Insert Rule, with its Insert Before and Insert
                    ' After children, instead of New Rule.
                    If SelectedObject.IsSureSyncObject Then
                        m_MenuItems("lastjoblog").Visibility = Visibility.Collapsed
                        m_MenuItems("deletehistory").Visibility = Visibility.Collapsed

                        m_MenuItems("new").IsEnabled = True
                        m_MenuItems("new").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newgroupfolder").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrelation").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrestore").Visibility = Visibility.Visible
                        ' IsEnabled is set True together with Visible, and no branch sets it
                        ' False. After the first rule or wrapper selection, Insert Rule therefore
                        ' stays enabled in every later pass.
                        m_MenuItems("new").SubItems("insertrule").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("insertrule").IsEnabled = True
                        m_MenuItems("new").SubItems("newrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newmonitor").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newschedule").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newserver").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed

                        m_MenuItems("delete").Visibility = Visibility.Visible
                        m_MenuItems("copy").Visibility = Visibility.Visible
                        m_MenuItems("paste").Visibility = Visibility.Visible

                        m_MenuItems("move").Visibility = Visibility.Collapsed

                        If (SelectedObject.Permissions And PermissionType.RescanItem) <> 0 Then
                            m_MenuItems("rescan").Visibility = Visibility.Visible
                        Else
                            m_MenuItems("rescan").Visibility = Visibility.Collapsed
                        End If
                        ' Backup roots for a rule come from its parent job's RootSet. The cast to
                        ' DesktopRuleItem and the ParentJobItem chain are evaluated only when
                        ' RescanItem is set.
                        If (SelectedObject.Permissions And PermissionType.RescanItem) <> 0 _
                                AndAlso CType(SelectedObject, DesktopRuleItem).ParentJobItem.RootSet.BackupRootPaths.Count > 0 Then
                            m_MenuItems("scanbackup").Visibility = Visibility.Visible
                        Else
                            m_MenuItems("scanbackup").Visibility = Visibility.Collapsed
                        End If

                        m_MenuItems("runsql").Visibility = Visibility.Collapsed

                        ' While IsBusy is True the three start commands are hidden. When idle all
                        ' three show, with no permission check.
                        If IsBusy = True Then
                            m_MenuItems("run").Visibility = Visibility.Collapsed
                            m_MenuItems("preview").Visibility = Visibility.Collapsed
                            m_MenuItems("trialrun").Visibility = Visibility.Collapsed
                        Else
                            ' The labels for these three come from the two Text lines at the end
                            ' of this arm. Those lines run after this block whether the commands
                            ' are shown or hidden.
                            m_MenuItems("preview").Visibility = Visibility.Visible
                            m_MenuItems("run").Visibility = Visibility.Visible
                            m_MenuItems("trialrun").Visibility = Visibility.Visible
                        End If

                        If ((SelectedObject.Permissions And PermissionType.CancelItem) <> 0) OrElse ((SelectedObject.Permissions And PermissionType.PrivilegedItem) <> 0) Then
                            If IsBusy Then
                                m_MenuItems("stop").Visibility = Visibility.Visible
                            Else
                                m_MenuItems("stop").Visibility = Visibility.Collapsed
                            End If
                        Else
                            m_MenuItems("stop").Visibility = Visibility.Collapsed
                        End If

                        If ((SelectedObject.Permissions And PermissionType.DetailItem) <> 0 OrElse (SelectedObject.Permissions And PermissionType.PrivilegedItem) <> 0) Then
                            If IsBusy Then
                                m_MenuItems("jobstatusd").Visibility = Visibility.Visible
                            Else
                                m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                            End If
                        Else
                            m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                        End If

                        ' Labels are reset here because a restore job, schedule or monitor
                        ' selected earlier may have left other text on these shared entries.
                        m_MenuItems("run").Text = SPICommonSource.SPI_Msg(3181)
                        m_MenuItems("preview").Text = SPICommonSource.SPI_Msg(4002)
                    ElseIf SelectedObject.IsSyncEndpointObject Then
                        ' IsSyncEndpointObject rules keep rescan and scan backup under the same
                        ' permission and backup-root checks. They never offer run, preview or
                        ' trial run.
                        m_MenuItems("lastjoblog").Visibility = Visibility.Collapsed
                        m_MenuItems("deletehistory").Visibility = Visibility.Collapsed

                        m_MenuItems("new").IsEnabled = True
                        m_MenuItems("new").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newgroupfolder").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrelation").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrestore").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("insertrule").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("insertrule").IsEnabled = True
                        m_MenuItems("new").SubItems("newrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newmonitor").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newschedule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newserver").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed

                        m_MenuItems("delete").Visibility = Visibility.Visible
                        m_MenuItems("copy").Visibility = Visibility.Visible
                        m_MenuItems("paste").Visibility = Visibility.Visible

                        m_MenuItems("move").Visibility = Visibility.Collapsed

                        ' Same RescanItem gate as the IsSureSyncObject rule arm. Endpoint rules
                        ' and rule wrappers are the only IsSyncEndpointObject selections that can
                        ' show rescan and scan backup.
                        If (SelectedObject.Permissions And PermissionType.RescanItem) <> 0 Then
                            m_MenuItems("rescan").Visibility = Visibility.Visible
                        Else
                            m_MenuItems("rescan").Visibility = Visibility.Collapsed
                        End If
                        If (SelectedObject.Permissions And PermissionType.RescanItem) <> 0 _
                                AndAlso CType(SelectedObject, DesktopRuleItem).ParentJobItem.RootSet.BackupRootPaths.Count > 0 Then
                            m_MenuItems("scanbackup").Visibility = Visibility.Visible
                        Else
                            m_MenuItems("scanbackup").Visibility = Visibility.Collapsed
                        End If

                        m_MenuItems("run").Visibility = Visibility.Collapsed
                        m_MenuItems("runsql").Visibility = Visibility.Collapsed
                        m_MenuItems("preview").Visibility = Visibility.Collapsed
                        m_MenuItems("trialrun").Visibility = Visibility.Collapsed

                        If ((SelectedObject.Permissions And PermissionType.CancelItem) <> 0) OrElse ((SelectedObject.Permissions And PermissionType.PrivilegedItem) <> 0) Then
                            If IsBusy Then
                                m_MenuItems("stop").Visibility = Visibility.Visible
                            Else
                                m_MenuItems("stop").Visibility = Visibility.Collapsed
                            End If
                        Else
                            m_MenuItems("stop").Visibility = Visibility.Collapsed
                        End If

                        If ((SelectedObject.Permissions And PermissionType.DetailItem) <> 0 OrElse (SelectedObject.Permissions And PermissionType.PrivilegedItem) <> 0) Then
                            If IsBusy Then
                                m_MenuItems("jobstatusd").Visibility = Visibility.Visible
                            Else
                                m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                            End If
                        Else
                            m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                        End If

                        ' Only the run text is reset in this arm. Preview keeps the text of the
                        ' last pass that set it, though it is hidden here.
                        m_MenuItems("run").Text = SPICommonSource.SPI_Msg(3181)
                    End If

                ' This case, the job definition case and the rule wrapper case are the only places
                ' that write the stop label. The Job, Rule, Server and remaining cases only show
                ' or hide stop, so they display whichever label one of these three cases wrote
                ' last.
                Case TreeObjectItem.TreeObjectType.Schedule
                    Dim fld As DesktopScheduleItem = Nothing
                    ' CType throws InvalidCastException if a Schedule node is not a
                    ' DesktopScheduleItem. The Catch then ends the pass before any entry is
                    ' changed for this case.
                    fld = CType(SelectedObject, DesktopScheduleItem)
                    ' The area test reads fld rather than SelectedObject, but both refer to the
                    ' same object.
                    If fld.IsSureSyncObject Then
                        If (SelectedObject.Permissions And PermissionType.RescanItem) <> 0 Then
                            m_MenuItems("rescan").Visibility = Visibility.Visible
                        Else
                            m_MenuItems("rescan").Visibility = Visibility.Collapsed
                        End If
                        ' For a schedule, the backup-root test is HasBackupRoots on the schedule
                        ' itself rather than a job's RootSet.
                        If (SelectedObject.Permissions And PermissionType.RescanItem) <> 0 _
                                AndAlso fld.HasBackupRoots Then
                            m_MenuItems("scanbackup").Visibility = Visibility.Visible
                        Else
                            m_MenuItems("scanbackup").Visibility = Visibility.Collapsed
                        End If

                        m_MenuItems("new").IsEnabled = True
                        m_MenuItems("new").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newgroupfolder").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrelation").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrestore").Visibility = Visibility.Visible
                        If SelectedObject.FolderType = TreeObjectItem.TreeObjectType.RuleWrapper Then
                            m_MenuItems("new").SubItems("insertrule").Visibility = Visibility.Visible
                            m_MenuItems("new").SubItems("insertrule").IsEnabled = True
                            m_MenuItems("new").SubItems("newrule").Visibility = Visibility.Collapsed
                        Else
                            m_MenuItems("new").SubItems("insertrule").Visibility = Visibility.Collapsed
                            m_MenuItems("new").SubItems("newrule").Visibility = Visibility.Visible
                        End If
                        m_MenuItems("new").SubItems("newmonitor").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newschedule").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newserver").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed

                        m_MenuItems("delete").Visibility = Visibility.Visible
                        m_MenuItems("copy").Visibility = Visibility.Visible
                        m_MenuItems("paste").Visibility = Visibility.Visible

                        ' Move stays hidden for IsSureSyncObject schedules, unlike the other two
                        ' Schedule arms, which show it.
                        m_MenuItems("move").Visibility = Visibility.Collapsed

                        m_MenuItems("runsql").Visibility = Visibility.Collapsed
                        ' A monitor has no preview or trial run. Run is labelled with message
                        ' 5341, and stop and the log viewer get monitor wording. The visibility of
                        ' stop is decided further down by permissions and IsBusy.
                        If fld.IsMonitor Then      'monitor stuff
                            ' Preview and trial run are collapsed while run stays visible with the
                            ' monitor label. Unlike the rule wrapper case, this arm has no IsBusy
                            ' check on run, so a running monitor shows run and, with the right
                            ' permissions, stop at the same time.
                            m_MenuItems("preview").Visibility = Visibility.Collapsed
                            m_MenuItems("trialrun").Visibility = Visibility.Collapsed
                            ' This label is assigned before the permission test decides whether
                            ' stop shows. A hidden stop entry carries it into later passes, where
                            ' a Job or Rule selection may display it.
                            m_MenuItems("stop").Text = "Stop and Hold Real-Time Monitor"
                            m_MenuItems("run").Visibility = Visibility.Visible
                            m_MenuItems("run").Text = SPICommonSource.SPI_Msg(5341)
                            m_MenuItems("lastjoblog").Visibility = Visibility.Visible
                            m_MenuItems("lastjoblog").Text = "Log Viewer for Real-Time Monitor"
                        Else     'not a monitor
                            ' For an ordinary schedule, all three start commands are shown with
                            ' fixed schedule wording whatever IsBusy is. Only stop, job status and
                            ' delete history react to IsBusy below.
                            m_MenuItems("trialrun").Visibility = Visibility.Visible
                            m_MenuItems("run").Visibility = Visibility.Visible
                            m_MenuItems("run").Text = "Run Schedule Now"
                            m_MenuItems("preview").Visibility = Visibility.Visible
                            m_MenuItems("preview").Text = "Preview Schedule Now"
                            m_MenuItems("stop").Text = "Stop Schedule"
                            ' This arm shows the log viewer and assigns its text.
                            m_MenuItems("lastjoblog").Visibility = Visibility.Visible
                            m_MenuItems("lastjoblog").Text = "Log Viewer for Schedule"
                        End If

                        ' These permission tests come after the label block. The monitor or
                        ' schedule stop text is already in place whenever stop is shown.
                        If ((SelectedObject.Permissions And PermissionType.CancelItem) <> 0) OrElse ((SelectedObject.Permissions And PermissionType.PrivilegedItem) <> 0) Then
                            If IsBusy Then
                                m_MenuItems("stop").Visibility = Visibility.Visible
                            Else
                                m_MenuItems("stop").Visibility = Visibility.Collapsed
                            End If
                        Else
                            m_MenuItems("stop").Visibility = Visibility.Collapsed
                        End If

                        If ((SelectedObject.Permissions And PermissionType.DetailItem) <> 0 OrElse (SelectedObject.Permissions And PermissionType.PrivilegedItem) <> 0) Then
                            If IsBusy Then
                                m_MenuItems("jobstatusd").Visibility = Visibility.Visible
                            Else
                                m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                            End If
                        Else
                            m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                        End If
                        If IsBusy = False Then
                            m_MenuItems("deletehistory").Visibility = Visibility.Visible
                        Else
                            m_MenuItems("deletehistory").Visibility = Visibility.Collapsed
                        End If
                    ElseIf SelectedObject.IsSyncEndpointObject Then
                        ' IsSyncEndpointObject schedules are handled as monitors. Run and stop
                        ' become Enable Monitor and Disable Monitor and are gated by permissions
                        ' only, while job status follows the schedule's Status.
                        m_MenuItems("preview").Visibility = Visibility.Collapsed
                        m_MenuItems("run").Visibility = Visibility.Collapsed
                        m_MenuItems("runsql").Visibility = Visibility.Collapsed
                        m_MenuItems("trialrun").Visibility = Visibility.Collapsed

                        ' The log viewer is shown here and relabelled further down in this arm to
                        ' the monitor wording. No path through this arm leaves the selected-job
                        ' wording on it.
                        m_MenuItems("lastjoblog").Visibility = Visibility.Visible
                        m_MenuItems("rescan").Visibility = Visibility.Collapsed
                        m_MenuItems("scanbackup").Visibility = Visibility.Collapsed
                        m_MenuItems("deletehistory").Visibility = Visibility.Collapsed


                        ' New is made visible without an IsEnabled assignment, as in the
                        ' IsSyncEndpointObject arms of the Job and job definition cases.
                        m_MenuItems("new").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newgroupfolder").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrelation").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrestore").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("insertrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newmonitor").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newschedule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newserver").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed

                        m_MenuItems("delete").Visibility = Visibility.Visible
                        m_MenuItems("copy").Visibility = Visibility.Visible
                        m_MenuItems("paste").Visibility = Visibility.Visible

                        ' Move is offered here and for schedules outside the IsSureSyncObject and
                        ' IsSyncEndpointObject areas, and for IsSyncEndpointObject job
                        ' definitions. No other selection shows it.
                        m_MenuItems("move").Visibility = Visibility.Visible

                        m_MenuItems("preview").Visibility = Visibility.Collapsed
                        m_MenuItems("trialrun").Visibility = Visibility.Collapsed
                        ' Whenever stop is shown, this text is replaced by "Disable Monitor"
                        ' below, so it only ever remains on a hidden entry.
                        m_MenuItems("stop").Text = "Stop and Hold Real-Time Monitor"

                        m_MenuItems("lastjoblog").Visibility = Visibility.Visible
                        m_MenuItems("lastjoblog").Text = "Log Viewer for Real-Time Monitor"

                        ' Run was collapsed at the top of this arm and is shown again only when
                        ' HoldItem is set. There is no Else, so without HoldItem it stays
                        ' collapsed and keeps whatever text it last had.
                        If ((SelectedObject.Permissions And PermissionType.HoldItem) <> 0) Then
                            ' Example: Permissions holding HoldItem and CancelItem show Enable
                            ' Monitor and Disable Monitor together, whatever IsBusy is. With only
                            ' HoldItem, Enable Monitor shows and stop is collapsed. With neither
                            ' bit, both are hidden.
                            m_MenuItems("run").Visibility = Visibility.Visible
                            m_MenuItems("run").Text = "Enable Monitor"
                        End If
                        ' Unlike the other schedule arms, stop here does not depend on IsBusy.
                        ' CancelItem or PrivilegedItem alone shows it, always labelled "Disable
                        ' Monitor".
                        If ((SelectedObject.Permissions And PermissionType.CancelItem) <> 0) OrElse ((SelectedObject.Permissions And PermissionType.PrivilegedItem) <> 0) Then
                            m_MenuItems("stop").Text = "Disable Monitor"
                            m_MenuItems("stop").Visibility = Visibility.Visible
                        Else
                            m_MenuItems("stop").Visibility = Visibility.Collapsed
                        End If

                        If ((SelectedObject.Permissions And PermissionType.DetailItem) <> 0 OrElse (SelectedObject.Permissions And PermissionType.PrivilegedItem) <> 0) Then
                            ' Job status here follows the schedule's own Status instead of the
                            ' IsBusy argument. The cast reaches the same object as fld, so this
                            ' equals fld.Status.
                            If CType(SelectedObject, DesktopScheduleItem).Status = MELRADEXEnums.JobObjectStatus.Busy Then
                                m_MenuItems("jobstatusd").Visibility = Visibility.Visible
                            Else
                                m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                            End If
                        Else
                            m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                        End If

                    Else
                        ' A schedule outside the IsSureSyncObject and IsSyncEndpointObject areas
                        ' starts through runsql, which is shown and enabled here. The ordinary
                        ' run, preview and trial run stay hidden.
                        m_MenuItems("preview").Visibility = Visibility.Collapsed
                        m_MenuItems("run").Visibility = Visibility.Collapsed
                        m_MenuItems("runsql").Visibility = Visibility.Visible
                        ' IsEnabled on runsql is set True here and in the IsSqlProtectionObject
                        ' job definition arm, and never set False. After either arm has run,
                        ' runsql stays enabled.
                        m_MenuItems("runsql").IsEnabled = True
                        m_MenuItems("trialrun").Visibility = Visibility.Collapsed

                        m_MenuItems("lastjoblog").Visibility = Visibility.Visible
                        m_MenuItems("rescan").Visibility = Visibility.Collapsed
                        m_MenuItems("scanbackup").Visibility = Visibility.Collapsed
                        m_MenuItems("deletehistory").Visibility = Visibility.Collapsed


                        ' New offers only Group Folder, Restore and Schedule here. With
                        ' IsSqlProtectionObject set, the Schedule child reads "Job".
                        m_MenuItems("new").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newgroupfolder").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrelation").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrestore").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("insertrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newmonitor").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newschedule").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newserver").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed

                        m_MenuItems("delete").Visibility = Visibility.Visible
                        m_MenuItems("copy").Visibility = Visibility.Visible
                        m_MenuItems("paste").Visibility = Visibility.Visible

                        m_MenuItems("move").Visibility = Visibility.Visible


                        If ((SelectedObject.Permissions And PermissionType.CancelItem) <> 0) OrElse ((SelectedObject.Permissions And PermissionType.PrivilegedItem) <> 0) Then
                            If IsBusy Then
                                m_MenuItems("stop").Visibility = Visibility.Visible
                                ' The stop label is assigned only when stop is shown. When hidden
                                ' it keeps its previous text.
                                m_MenuItems("stop").Text = "Stop Schedule"
                            Else
                                m_MenuItems("stop").Visibility = Visibility.Collapsed
                            End If
                        Else
                            m_MenuItems("stop").Visibility = Visibility.Collapsed
                        End If

                        If ((SelectedObject.Permissions And PermissionType.DetailItem) <> 0 OrElse (SelectedObject.Permissions And PermissionType.PrivilegedItem) <> 0) Then
                            If IsBusy Then
                                m_MenuItems("jobstatusd").Visibility = Visibility.Visible
                            Else
                                m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                            End If
                        Else
                            m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                        End If
                        ' The log viewer is relabelled for every schedule in this arm, after the
                        ' stop check, whether or not anything is running.
                        m_MenuItems("lastjoblog").Text = "Log Viewer for Schedule"
                    End If
                ' Job definitions take their Permissions and area flags from SelectedObject, but
                ' their monitor state and backup roots from the parent schedule held in fld.
                Case TreeObjectItem.TreeObjectType.JobDefinitions
                    Dim fld As DesktopScheduleItem = Nothing
                    ' In this case the controlling schedule is the parent node, and its IsMonitor
                    ' and HasBackupRoots drive the menu. If the parent is not a
                    ' DesktopScheduleItem, CType throws. If the parent is Nothing, fld is Nothing
                    ' and the first member read on it throws. Either way the Catch ends the pass.
                    fld = CType(SelectedObject.ParentFolder, DesktopScheduleItem)
                    ' A definition that is none of IsSureSyncObject, IsSyncEndpointObject or
                    ' IsSqlProtectionObject matches no arm. It leaves every entry as the previous
                    ' pass set it.
                    If SelectedObject.IsSureSyncObject Then
                        ' IsSureSyncObject job definitions get the same entries as jobs. Their
                        ' monitor or schedule wording comes from the parent schedule fld.
                        m_MenuItems("preview").Visibility = Visibility.Visible
                        ' These start commands are made visible before the monitor test below,
                        ' which collapses preview and trial run for a monitor parent. No IsBusy
                        ' check follows, so a running definition still shows run.
                        m_MenuItems("run").Visibility = Visibility.Visible
                        m_MenuItems("runsql").Visibility = Visibility.Collapsed
                        m_MenuItems("trialrun").Visibility = Visibility.Visible

                        m_MenuItems("lastjoblog").Visibility = Visibility.Visible
                        m_MenuItems("lastjoblog").Text = "Log Viewer For Selected job"
                        ' As in the other IsSureSyncObject arms, rescan follows RescanItem alone.
                        ' With the bit clear, the scan backup test that follows never reads fld,
                        ' so a Nothing parent first fails at the IsMonitor test below, after the
                        ' entries above are set.
                        If (SelectedObject.Permissions And PermissionType.RescanItem) <> 0 Then
                            m_MenuItems("rescan").Visibility = Visibility.Visible
                        Else
                            m_MenuItems("rescan").Visibility = Visibility.Collapsed
                        End If
                        If (SelectedObject.Permissions And PermissionType.RescanItem) <> 0 _
                                AndAlso fld.HasBackupRoots Then
                            m_MenuItems("scanbackup").Visibility = Visibility.Visible
                        Else
                            m_MenuItems("scanbackup").Visibility = Visibility.Collapsed
                        End If

                        m_MenuItems("new").IsEnabled = True
                        m_MenuItems("new").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newgroupfolder").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrelation").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrestore").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("insertrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrule").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newmonitor").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newschedule").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newserver").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed

                        m_MenuItems("delete").Visibility = Visibility.Visible
                        m_MenuItems("copy").Visibility = Visibility.Visible
                        m_MenuItems("paste").Visibility = Visibility.Visible

                        m_MenuItems("move").Visibility = Visibility.Collapsed

                        ' IsMonitor comes from the parent schedule. Every definition under one
                        ' schedule therefore gets the same run, stop and log viewer wording.
                        If fld.IsMonitor Then       'monitor stuff
                            m_MenuItems("preview").Visibility = Visibility.Collapsed
                            m_MenuItems("trialrun").Visibility = Visibility.Collapsed
                            m_MenuItems("stop").Text = "Stop and Hold Real-Time Monitor"
                            m_MenuItems("run").Visibility = Visibility.Visible
                            m_MenuItems("run").Text = SPICommonSource.SPI_Msg(5341)
                            m_MenuItems("lastjoblog").Visibility = Visibility.Visible
                            m_MenuItems("lastjoblog").Text = "Log Viewer for Real-Time Monitor"
                        Else            'not a monitor
                            m_MenuItems("trialrun").Visibility = Visibility.Visible
                            m_MenuItems("run").Visibility = Visibility.Visible
                            ' Messages 6107 and 6109 label run and preview here and in the
                            ' RuleWrapper case. The Schedule case uses literal wording instead.
                            m_MenuItems("run").Text = SPICommonSource.SPI_Msg(6107)
                            m_MenuItems("preview").Visibility = Visibility.Visible
                            m_MenuItems("preview").Text = SPICommonSource.SPI_Msg(6109)
                            m_MenuItems("stop").Text = "Stop Schedule"
                            ' Only the text changes in this branch. The log viewer stays visible
                            ' from the assignment near the top of this arm, so it shows with the
                            ' schedule wording.
                            m_MenuItems("lastjoblog").Text = "Log Viewer for Schedule"
                        End If

                        If ((SelectedObject.Permissions And PermissionType.CancelItem) <> 0) OrElse ((SelectedObject.Permissions And PermissionType.PrivilegedItem) <> 0) Then
                            If IsBusy Then
                                m_MenuItems("stop").Visibility = Visibility.Visible
                            Else
                                m_MenuItems("stop").Visibility = Visibility.Collapsed
                            End If
                        Else
                            m_MenuItems("stop").Visibility = Visibility.Collapsed
                        End If

                        If ((SelectedObject.Permissions And PermissionType.DetailItem) <> 0 OrElse (SelectedObject.Permissions And PermissionType.PrivilegedItem) <> 0) Then
                            If IsBusy Then
                                m_MenuItems("jobstatusd").Visibility = Visibility.Visible
                            Else
                                m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                            End If
                        Else
                            m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                        End If

                        Dim jobDef As JobDefinitionItem = CType(SelectedObject, JobDefinitionItem)
                        Dim tmpItem = jobDef.JobItem

                        ' For definitions, delete file history follows IsBusy alone, as for jobs
                        ' and IsSureSyncObject schedules, with no permission bit involved.
                        If IsBusy = False Then
                            m_MenuItems("deletehistory").Visibility = Visibility.Visible
                        Else
                            m_MenuItems("deletehistory").Visibility = Visibility.Collapsed
                        End If
                    ElseIf SelectedObject.IsSyncEndpointObject Then
                        ' This arm does not read fld, but the cast above still runs first. A
                        ' parent that is not a DesktopScheduleItem therefore ends the pass before
                        ' any entry changes, even for an endpoint definition.
                        m_MenuItems("preview").Visibility = Visibility.Collapsed
                        m_MenuItems("run").Visibility = Visibility.Collapsed
                        m_MenuItems("runsql").Visibility = Visibility.Collapsed
                        m_MenuItems("trialrun").Visibility = Visibility.Collapsed

                        m_MenuItems("lastjoblog").Visibility = Visibility.Visible
                        ' The selected-job wording is written here and then replaced by the
                        ' monitor wording a few lines below. The later assignment is the one the
                        ' user sees.
                        m_MenuItems("lastjoblog").Text = "Log Viewer For Selected job"
                        m_MenuItems("rescan").Visibility = Visibility.Collapsed
                        m_MenuItems("scanbackup").Visibility = Visibility.Collapsed
                        m_MenuItems("deletehistory").Visibility = Visibility.Collapsed

                        m_MenuItems("new").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newgroupfolder").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrelation").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrestore").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("insertrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrule").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newmonitor").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newschedule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newserver").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed

                        m_MenuItems("delete").Visibility = Visibility.Visible
                        m_MenuItems("copy").Visibility = Visibility.Visible
                        m_MenuItems("paste").Visibility = Visibility.Visible

                        m_MenuItems("move").Visibility = Visibility.Visible

                        m_MenuItems("preview").Visibility = Visibility.Collapsed
                        m_MenuItems("trialrun").Visibility = Visibility.Collapsed
                        m_MenuItems("stop").Text = "Stop and Hold Real-Time Monitor"

                        m_MenuItems("lastjoblog").Visibility = Visibility.Visible
                        m_MenuItems("lastjoblog").Text = "Log Viewer for Real-Time Monitor"

                        ' Stop here depends on IsBusy, unlike an IsSyncEndpointObject schedule,
                        ' where permission alone shows it as Disable Monitor.
                        If ((SelectedObject.Permissions And PermissionType.CancelItem) <> 0) OrElse ((SelectedObject.Permissions And PermissionType.PrivilegedItem) <> 0) Then
                            If IsBusy Then
                                m_MenuItems("stop").Visibility = Visibility.Visible
                            Else
                                m_MenuItems("stop").Visibility = Visibility.Collapsed
                            End If
                        Else
                            m_MenuItems("stop").Visibility = Visibility.Collapsed
                        End If
                        If ((SelectedObject.Permissions And PermissionType.DetailItem) <> 0 OrElse (SelectedObject.Permissions And PermissionType.PrivilegedItem) <> 0) Then
                            If IsBusy Then
                                m_MenuItems("jobstatusd").Visibility = Visibility.Visible
                            Else
                                m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                            End If
                        Else
                            m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                        End If

                    ElseIf SelectedObject.IsSqlProtectionObject Then
                        ' IsSqlProtectionObject job definitions start only through runsql. Copy,
                        ' paste and move are hidden for them.
                        m_MenuItems("preview").Visibility = Visibility.Collapsed
                        ' For a Nothing parent, the first read of fld in this arm is the IsMonitor
                        ' test further down. The entries set above are already applied when the
                        ' Catch takes over.
                        m_MenuItems("run").Visibility = Visibility.Collapsed
                        m_MenuItems("runsql").Visibility = Visibility.Visible
                        m_MenuItems("runsql").IsEnabled = True
                        m_MenuItems("trialrun").Visibility = Visibility.Collapsed

                        m_MenuItems("lastjoblog").Visibility = Visibility.Visible
                        m_MenuItems("lastjoblog").Text = "Log Viewer For Selected job"
                        m_MenuItems("rescan").Visibility = Visibility.Collapsed
                        m_MenuItems("scanbackup").Visibility = Visibility.Collapsed
                        m_MenuItems("deletehistory").Visibility = Visibility.Collapsed


                        ' New shows Group Folder, Restore and Schedule, matching an
                        ' IsSqlProtectionObject root except that Computer is hidden here.
                        m_MenuItems("new").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newgroupfolder").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrelation").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrestore").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("insertrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newmonitor").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newschedule").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newserver").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed

                        m_MenuItems("delete").Visibility = Visibility.Visible
                        m_MenuItems("copy").Visibility = Visibility.Collapsed
                        m_MenuItems("paste").Visibility = Visibility.Collapsed

                        m_MenuItems("move").Visibility = Visibility.Collapsed

                        ' Trial run and preview are already collapsed in this arm. For a
                        ' non-monitor parent, only the stop and log viewer labels change.
                        If fld.IsMonitor = False Then
                            m_MenuItems("trialrun").Visibility = Visibility.Collapsed
                            m_MenuItems("preview").Visibility = Visibility.Collapsed
                            ' Only a non-monitor parent relabels stop and the log viewer. A
                            ' monitor parent leaves both labels as the previous pass set them.
                            m_MenuItems("stop").Text = "Stop Schedule"
                            m_MenuItems("lastjoblog").Text = "Log Viewer for Schedule"
                        End If

                        If ((SelectedObject.Permissions And PermissionType.CancelItem) <> 0) OrElse ((SelectedObject.Permissions And PermissionType.PrivilegedItem) <> 0) Then
                            If IsBusy Then
                                m_MenuItems("stop").Visibility = Visibility.Visible
                            Else
                                m_MenuItems("stop").Visibility = Visibility.Collapsed
                            End If
                        Else
                            m_MenuItems("stop").Visibility = Visibility.Collapsed
                        End If

                        If ((SelectedObject.Permissions And PermissionType.DetailItem) <> 0 OrElse (SelectedObject.Permissions And PermissionType.PrivilegedItem) <> 0) Then
                            If IsBusy Then
                                m_MenuItems("jobstatusd").Visibility = Visibility.Visible
                            Else
                                m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                            End If
                        Else
                            m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                        End If

                    End If

                ' Wrappers reach the schedule through two ParentFolder steps, while job
                ' definitions use one. Both cases read IsMonitor and HasBackupRoots from a
                ' DesktopScheduleItem, at different depths.
                Case TreeObjectItem.TreeObjectType.RuleWrapper
                    Dim fld As DesktopScheduleItem = Nothing
                    ' The controlling schedule sits two ParentFolder steps above the wrapper. Both
                    ' steps must be non-Nothing and the upper one must be a DesktopScheduleItem.
                    ' Otherwise the cast, or the first read of fld, throws and the Catch ends the
                    ' pass.
                    fld = CType(SelectedObject.ParentFolder.ParentFolder, DesktopScheduleItem)
                    ' A wrapper that is neither IsSureSyncObject nor IsSyncEndpointObject matches
                    ' no arm, so every entry keeps its previous state.
                    If SelectedObject.IsSureSyncObject Then
                        ' IsSureSyncObject rule wrappers take rescan and scan backup from the
                        ' rule's permissions, but take monitor status and backup roots from the
                        ' grandparent schedule.
                        m_MenuItems("lastjoblog").Visibility = Visibility.Collapsed
                        m_MenuItems("deletehistory").Visibility = Visibility.Collapsed

                        m_MenuItems("new").IsEnabled = True
                        m_MenuItems("new").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newgroupfolder").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrelation").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrestore").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("insertrule").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("insertrule").IsEnabled = True
                        m_MenuItems("new").SubItems("newrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newmonitor").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newschedule").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newserver").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed

                        m_MenuItems("delete").Visibility = Visibility.Visible
                        m_MenuItems("copy").Visibility = Visibility.Visible
                        m_MenuItems("paste").Visibility = Visibility.Visible

                        m_MenuItems("move").Visibility = Visibility.Collapsed

                        If (SelectedObject.Permissions And PermissionType.RescanItem) <> 0 Then
                            m_MenuItems("rescan").Visibility = Visibility.Visible
                        Else
                            m_MenuItems("rescan").Visibility = Visibility.Collapsed
                        End If
                        If (SelectedObject.Permissions And PermissionType.RescanItem) <> 0 _
                                AndAlso fld.HasBackupRoots Then
                            m_MenuItems("scanbackup").Visibility = Visibility.Visible
                        Else
                            m_MenuItems("scanbackup").Visibility = Visibility.Collapsed
                        End If

                        m_MenuItems("runsql").Visibility = Visibility.Collapsed
                        If fld.IsMonitor Then      'monitor stuff
                            m_MenuItems("preview").Visibility = Visibility.Collapsed
                            m_MenuItems("trialrun").Visibility = Visibility.Collapsed
                            m_MenuItems("stop").Text = "Stop and Hold Real-Time Monitor"
                            m_MenuItems("run").Visibility = Visibility.Visible
                            m_MenuItems("run").Text = SPICommonSource.SPI_Msg(5341)
                            m_MenuItems("lastjoblog").Visibility = Visibility.Visible
                            m_MenuItems("lastjoblog").Text = "Log Viewer for Real-Time Monitor"
                        Else     'not a monitor
                            m_MenuItems("trialrun").Visibility = Visibility.Visible
                            m_MenuItems("run").Visibility = Visibility.Visible
                            m_MenuItems("run").Text = SPICommonSource.SPI_Msg(6107)
                            m_MenuItems("preview").Visibility = Visibility.Visible
                            m_MenuItems("preview").Text = SPICommonSource.SPI_Msg(6109)
                            m_MenuItems("stop").Text = "Stop Schedule"
                            ' The log viewer was collapsed at the top of this arm, and only the
                            ' monitor branch shows it again. For a non-monitor wrapper, this text
                            ' lands on a hidden entry and carries into later passes.
                            m_MenuItems("lastjoblog").Text = "Log Viewer for Schedule"
                        End If

                        ' This check has to come after the monitor and non-monitor block. That
                        ' block makes run visible in both arms and preview and trial run visible
                        ' in one. Moving this check above it would let a running selection show
                        ' the start commands again.
                        If IsBusy = True Then
                            m_MenuItems("run").Visibility = Visibility.Collapsed
                            m_MenuItems("preview").Visibility = Visibility.Collapsed
                            m_MenuItems("trialrun").Visibility = Visibility.Collapsed
                        End If

                        If ((SelectedObject.Permissions And PermissionType.CancelItem) <> 0) OrElse ((SelectedObject.Permissions And PermissionType.PrivilegedItem) <> 0) Then
                            If IsBusy Then
                                m_MenuItems("stop").Visibility = Visibility.Visible
                            Else
                                m_MenuItems("stop").Visibility = Visibility.Collapsed
                            End If
                        Else
                            m_MenuItems("stop").Visibility = Visibility.Collapsed
                        End If

                        If ((SelectedObject.Permissions And PermissionType.DetailItem) <> 0 OrElse (SelectedObject.Permissions And PermissionType.PrivilegedItem) <> 0) Then
                            If IsBusy Then
                                m_MenuItems("jobstatusd").Visibility = Visibility.Visible
                            Else
                                m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                            End If
                        Else
                            m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                        End If
                    ElseIf SelectedObject.IsSyncEndpointObject Then
                        ' IsSyncEndpointObject rule wrappers never offer run, preview or trial
                        ' run. Stop and job status still follow permissions and IsBusy.
                        m_MenuItems("lastjoblog").Visibility = Visibility.Collapsed
                        ' The endpoint wrapper arm writes no Text at all, so run, preview, stop
                        ' and the log viewer keep the labels of earlier passes. Run, preview and
                        ' trial run are hidden here in every case.
                        m_MenuItems("deletehistory").Visibility = Visibility.Collapsed

                        m_MenuItems("new").IsEnabled = True
                        m_MenuItems("new").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newgroupfolder").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrelation").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrestore").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("insertrule").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("insertrule").IsEnabled = True
                        m_MenuItems("new").SubItems("newrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newmonitor").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newschedule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newserver").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed

                        m_MenuItems("delete").Visibility = Visibility.Visible
                        m_MenuItems("copy").Visibility = Visibility.Visible
                        m_MenuItems("paste").Visibility = Visibility.Visible

                        m_MenuItems("move").Visibility = Visibility.Collapsed

                        If (SelectedObject.Permissions And PermissionType.RescanItem) <> 0 Then
                            m_MenuItems("rescan").Visibility = Visibility.Visible
                        Else
                            m_MenuItems("rescan").Visibility = Visibility.Collapsed
                        End If
                        If (SelectedObject.Permissions And PermissionType.RescanItem) <> 0 _
                                AndAlso fld.HasBackupRoots Then
                            m_MenuItems("scanbackup").Visibility = Visibility.Visible
                        Else
                            m_MenuItems("scanbackup").Visibility = Visibility.Collapsed
                        End If

                        m_MenuItems("runsql").Visibility = Visibility.Collapsed

                        m_MenuItems("run").Visibility = Visibility.Collapsed
                        m_MenuItems("preview").Visibility = Visibility.Collapsed
                        m_MenuItems("trialrun").Visibility = Visibility.Collapsed

                        If ((SelectedObject.Permissions And PermissionType.CancelItem) <> 0) OrElse ((SelectedObject.Permissions And PermissionType.PrivilegedItem) <> 0) Then
                            If IsBusy Then
                                m_MenuItems("stop").Visibility = Visibility.Visible
                            Else
                                m_MenuItems("stop").Visibility = Visibility.Collapsed
                            End If
                        Else
                            m_MenuItems("stop").Visibility = Visibility.Collapsed
                        End If

                        If ((SelectedObject.Permissions And PermissionType.DetailItem) <> 0 OrElse (SelectedObject.Permissions And PermissionType.PrivilegedItem) <> 0) Then
                            If IsBusy Then
                                m_MenuItems("jobstatusd").Visibility = Visibility.Visible
                            Else
                                m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                            End If
                        Else
                            m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                        End If
                    End If
                Case TreeObjectItem.TreeObjectType.Server
                    ' No area shows run, status or copy commands for a computer, and none offers
                    ' New Computer beneath one. All three arms offer New Listen Configuration and
                    ' New Outbound Connection.
                    If SelectedObject.IsSureSyncObject Then
                        m_MenuItems("preview").Visibility = Visibility.Collapsed
                        m_MenuItems("run").Visibility = Visibility.Collapsed
                        m_MenuItems("runsql").Visibility = Visibility.Collapsed
                        m_MenuItems("trialrun").Visibility = Visibility.Collapsed
                        m_MenuItems("stop").Visibility = Visibility.Collapsed

                        m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                        m_MenuItems("lastjoblog").Visibility = Visibility.Collapsed
                        m_MenuItems("rescan").Visibility = Visibility.Collapsed
                        m_MenuItems("scanbackup").Visibility = Visibility.Collapsed
                        m_MenuItems("deletehistory").Visibility = Visibility.Collapsed

                        ' New is shown here without IsEnabled, as in all three Server arms.
                        m_MenuItems("new").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newgroupfolder").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrelation").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrestore").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("insertrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newmonitor").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newschedule").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newserver").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Visible

                        ' Delete is shown in all three Server arms, while copy and paste are
                        ' hidden in all three.
                        m_MenuItems("delete").Visibility = Visibility.Visible
                        m_MenuItems("copy").Visibility = Visibility.Collapsed
                        m_MenuItems("paste").Visibility = Visibility.Collapsed

                        m_MenuItems("move").Visibility = Visibility.Collapsed

                    ElseIf SelectedObject.IsSqlProtectionObject Then
                        ' SQL computers show New Job and New Restore but not New Schedule, so the
                        ' "Job" relabel of newschedule has no visible effect here.
                        m_MenuItems("preview").Visibility = Visibility.Collapsed
                        m_MenuItems("run").Visibility = Visibility.Collapsed
                        m_MenuItems("runsql").Visibility = Visibility.Collapsed
                        m_MenuItems("trialrun").Visibility = Visibility.Collapsed

                        m_MenuItems("stop").Visibility = Visibility.Collapsed
                        m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                        m_MenuItems("lastjoblog").Visibility = Visibility.Collapsed
                        m_MenuItems("rescan").Visibility = Visibility.Collapsed
                        m_MenuItems("scanbackup").Visibility = Visibility.Collapsed
                        m_MenuItems("deletehistory").Visibility = Visibility.Collapsed

                        m_MenuItems("new").SubItems("newserver").Visibility = Visibility.Collapsed

                        m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Visible

                        m_MenuItems("new").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newgroupfolder").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrelation").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrestore").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("insertrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newmonitor").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newschedule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newserver").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Visible

                        m_MenuItems("delete").Visibility = Visibility.Visible
                        m_MenuItems("copy").Visibility = Visibility.Collapsed
                        m_MenuItems("paste").Visibility = Visibility.Collapsed

                        m_MenuItems("move").Visibility = Visibility.Collapsed
                    Else
                        ' No Server arm tests IsSyncEndpointObject, so endpoint computers land in
                        ' this Else arm. It shows New Job and New Monitor, the latter with the
                        ' endpoint wording when that flag is set.
                        m_MenuItems("preview").Visibility = Visibility.Collapsed
                        m_MenuItems("run").Visibility = Visibility.Collapsed
                        m_MenuItems("runsql").Visibility = Visibility.Collapsed
                        m_MenuItems("trialrun").Visibility = Visibility.Collapsed

                        m_MenuItems("stop").Visibility = Visibility.Collapsed
                        m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                        m_MenuItems("lastjoblog").Visibility = Visibility.Collapsed
                        m_MenuItems("rescan").Visibility = Visibility.Collapsed
                        m_MenuItems("scanbackup").Visibility = Visibility.Collapsed
                        m_MenuItems("deletehistory").Visibility = Visibility.Collapsed


                        m_MenuItems("new").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newgroupfolder").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrelation").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrestore").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("insertrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newmonitor").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newschedule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newserver").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Visible

                        m_MenuItems("delete").Visibility = Visibility.Visible
                        m_MenuItems("copy").Visibility = Visibility.Collapsed
                        m_MenuItems("paste").Visibility = Visibility.Collapsed

                        m_MenuItems("move").Visibility = Visibility.Collapsed

                    End If
                Case TreeObjectItem.TreeObjectType.Listen
                    ' Listen configurations offer only New and Delete. The New entries differ by
                    ' area, but run, status, copy, paste and move are always hidden.
                    If SelectedObject.IsSureSyncObject Then
                        ' The Listen and Connection cases use the same three area tests as Server,
                        ' but neither ever shows New Listen Configuration or New Outbound
                        ' Connection.
                        m_MenuItems("preview").Visibility = Visibility.Collapsed
                        m_MenuItems("run").Visibility = Visibility.Collapsed
                        m_MenuItems("runsql").Visibility = Visibility.Collapsed
                        m_MenuItems("trialrun").Visibility = Visibility.Collapsed
                        m_MenuItems("stop").Visibility = Visibility.Collapsed

                        m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                        m_MenuItems("lastjoblog").Visibility = Visibility.Collapsed
                        m_MenuItems("rescan").Visibility = Visibility.Collapsed
                        m_MenuItems("scanbackup").Visibility = Visibility.Collapsed
                        m_MenuItems("deletehistory").Visibility = Visibility.Collapsed

                        m_MenuItems("new").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newgroupfolder").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrelation").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrestore").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("insertrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newmonitor").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newschedule").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newserver").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed

                        m_MenuItems("delete").Visibility = Visibility.Visible
                        m_MenuItems("copy").Visibility = Visibility.Collapsed
                        m_MenuItems("paste").Visibility = Visibility.Collapsed

                        m_MenuItems("move").Visibility = Visibility.Collapsed

                    ElseIf SelectedObject.IsSqlProtectionObject Then
                        ' IsSqlProtectionObject listen configurations show New Schedule, worded
                        ' "Job" by the relabel before the Select, and New Computer, but not New
                        ' Job.
                        m_MenuItems("preview").Visibility = Visibility.Collapsed
                        m_MenuItems("run").Visibility = Visibility.Collapsed
                        m_MenuItems("runsql").Visibility = Visibility.Collapsed
                        m_MenuItems("trialrun").Visibility = Visibility.Collapsed
                        m_MenuItems("stop").Visibility = Visibility.Collapsed

                        m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                        m_MenuItems("lastjoblog").Visibility = Visibility.Collapsed
                        m_MenuItems("rescan").Visibility = Visibility.Collapsed
                        m_MenuItems("scanbackup").Visibility = Visibility.Collapsed
                        m_MenuItems("deletehistory").Visibility = Visibility.Collapsed

                        m_MenuItems("new").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newgroupfolder").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrelation").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrestore").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("insertrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newmonitor").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newschedule").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newserver").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed

                        m_MenuItems("delete").Visibility = Visibility.Visible
                        m_MenuItems("copy").Visibility = Visibility.Collapsed
                        m_MenuItems("paste").Visibility = Visibility.Collapsed

                        m_MenuItems("move").Visibility = Visibility.Collapsed

                    Else
                        m_MenuItems("preview").Visibility = Visibility.Collapsed
                        m_MenuItems("run").Visibility = Visibility.Collapsed
                        m_MenuItems("runsql").Visibility = Visibility.Collapsed
                        m_MenuItems("trialrun").Visibility = Visibility.Collapsed
                        m_MenuItems("stop").Visibility = Visibility.Collapsed

                        m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                        m_MenuItems("lastjoblog").Visibility = Visibility.Collapsed
                        m_MenuItems("rescan").Visibility = Visibility.Collapsed
                        m_MenuItems("scanbackup").Visibility = Visibility.Collapsed
                        m_MenuItems("deletehistory").Visibility = Visibility.Collapsed

                        m_MenuItems("new").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newgroupfolder").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrelation").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrestore").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("insertrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newmonitor").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newschedule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newserver").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed

                        m_MenuItems("delete").Visibility = Visibility.Visible
                        m_MenuItems("copy").Visibility = Visibility.Collapsed
                        m_MenuItems("paste").Visibility = Visibility.Collapsed

                        m_MenuItems("move").Visibility = Visibility.Collapsed

                    End If
                Case TreeObjectItem.TreeObjectType.Connection
                    ' Connections are handled like listen configurations: only New and Delete,
                    ' with the New entries depending on the area.
                    If SelectedObject.IsSureSyncObject Then
                        m_MenuItems("preview").Visibility = Visibility.Collapsed
                        m_MenuItems("run").Visibility = Visibility.Collapsed
                        m_MenuItems("runsql").Visibility = Visibility.Collapsed
                        m_MenuItems("trialrun").Visibility = Visibility.Collapsed
                        m_MenuItems("stop").Visibility = Visibility.Collapsed

                        m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                        m_MenuItems("lastjoblog").Visibility = Visibility.Collapsed
                        m_MenuItems("rescan").Visibility = Visibility.Collapsed
                        m_MenuItems("scanbackup").Visibility = Visibility.Collapsed
                        m_MenuItems("deletehistory").Visibility = Visibility.Collapsed

                        m_MenuItems("new").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newgroupfolder").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrelation").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrestore").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("insertrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newmonitor").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newschedule").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newserver").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed

                        m_MenuItems("delete").Visibility = Visibility.Visible
                        m_MenuItems("copy").Visibility = Visibility.Collapsed
                        m_MenuItems("paste").Visibility = Visibility.Collapsed

                        m_MenuItems("move").Visibility = Visibility.Collapsed

                    ElseIf SelectedObject.IsSqlProtectionObject Then
                        ' Unlike the SQL listen arm, SQL connections show New Job and hide New
                        ' Schedule. Both show Restore and Computer.
                        m_MenuItems("preview").Visibility = Visibility.Collapsed
                        m_MenuItems("run").Visibility = Visibility.Collapsed
                        m_MenuItems("runsql").Visibility = Visibility.Collapsed
                        m_MenuItems("trialrun").Visibility = Visibility.Collapsed
                        m_MenuItems("stop").Visibility = Visibility.Collapsed

                        m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                        m_MenuItems("lastjoblog").Visibility = Visibility.Collapsed
                        m_MenuItems("rescan").Visibility = Visibility.Collapsed
                        m_MenuItems("scanbackup").Visibility = Visibility.Collapsed
                        m_MenuItems("deletehistory").Visibility = Visibility.Collapsed

                        m_MenuItems("new").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newgroupfolder").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrelation").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrestore").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("insertrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newmonitor").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newschedule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newserver").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed

                        m_MenuItems("delete").Visibility = Visibility.Visible
                        m_MenuItems("copy").Visibility = Visibility.Collapsed
                        m_MenuItems("paste").Visibility = Visibility.Collapsed

                        m_MenuItems("move").Visibility = Visibility.Collapsed

                    Else
                        ' The last arms of Listen and Connection set identical values. New Job,
                        ' Monitor and Computer are shown; Restore and Schedule are hidden.
                        m_MenuItems("preview").Visibility = Visibility.Collapsed
                        m_MenuItems("run").Visibility = Visibility.Collapsed
                        m_MenuItems("runsql").Visibility = Visibility.Collapsed
                        m_MenuItems("trialrun").Visibility = Visibility.Collapsed
                        m_MenuItems("stop").Visibility = Visibility.Collapsed

                        m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                        m_MenuItems("lastjoblog").Visibility = Visibility.Collapsed
                        m_MenuItems("rescan").Visibility = Visibility.Collapsed
                        m_MenuItems("scanbackup").Visibility = Visibility.Collapsed
                        m_MenuItems("deletehistory").Visibility = Visibility.Collapsed

                        m_MenuItems("new").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newgroupfolder").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrelation").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newrestore").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("insertrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newrule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newmonitor").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newschedule").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newserver").Visibility = Visibility.Visible
                        m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                        m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed

                        m_MenuItems("delete").Visibility = Visibility.Visible
                        m_MenuItems("copy").Visibility = Visibility.Collapsed
                        m_MenuItems("paste").Visibility = Visibility.Collapsed

                        m_MenuItems("move").Visibility = Visibility.Collapsed

                    End If
                Case TreeObjectItem.TreeObjectType.LogReceiver
                    ' A log receiver is handled the same way in every area, without checking
                    ' IsSureSyncObject, IsSyncEndpointObject or IsSqlProtectionObject.
                    m_MenuItems("preview").Visibility = Visibility.Collapsed
                    m_MenuItems("run").Visibility = Visibility.Collapsed
                    m_MenuItems("runsql").Visibility = Visibility.Collapsed
                    m_MenuItems("trialrun").Visibility = Visibility.Collapsed
                    m_MenuItems("stop").Visibility = Visibility.Collapsed

                    m_MenuItems("jobstatusd").Visibility = Visibility.Collapsed
                    ' The log viewer is made visible without a Text assignment. It shows whichever
                    ' of the selected-job, schedule or monitor wordings the last pass wrote.
                    m_MenuItems("lastjoblog").Visibility = Visibility.Visible
                    m_MenuItems("rescan").Visibility = Visibility.Collapsed
                    m_MenuItems("scanbackup").Visibility = Visibility.Collapsed
                    m_MenuItems("deletehistory").Visibility = Visibility.Collapsed

                    ' Collapsing "new" here carries into later passes, because several branches
                    ' assign only IsEnabled on "new" and never its Visibility.
                    m_MenuItems("new").Visibility = Visibility.Collapsed
                    m_MenuItems("new").SubItems("newgroupfolder").Visibility = Visibility.Collapsed
                    m_MenuItems("new").SubItems("newrelation").Visibility = Visibility.Collapsed
                    m_MenuItems("new").SubItems("newrestore").Visibility = Visibility.Collapsed
                    m_MenuItems("new").SubItems("insertrule").Visibility = Visibility.Collapsed
                    m_MenuItems("new").SubItems("newrule").Visibility = Visibility.Collapsed
                    m_MenuItems("new").SubItems("newmonitor").Visibility = Visibility.Collapsed
                    m_MenuItems("new").SubItems("newschedule").Visibility = Visibility.Collapsed
                    m_MenuItems("new").SubItems("newserver").Visibility = Visibility.Collapsed
                    m_MenuItems("new").SubItems("newlistener").Visibility = Visibility.Collapsed
                    m_MenuItems("new").SubItems("newconnection").Visibility = Visibility.Collapsed

                    ' This later assignment overrides the Collapsed set above. As a result, job
                    ' status shows for a log receiver regardless of IsBusy or permissions.
                    m_MenuItems("jobstatusd").Visibility = Visibility.Visible
                    m_MenuItems("delete").Visibility = Visibility.Visible
                    m_MenuItems("copy").Visibility = Visibility.Collapsed
                    m_MenuItems("paste").Visibility = Visibility.Collapsed

                    m_MenuItems("move").Visibility = Visibility.Collapsed


            End Select

            ' This runs after the Select so it sees the final visibility of the action group. The
            ' separator shows when at least one of these eight entries is visible. For example, a
            ' Server selection hides all eight, so no separator comes before New. Leaving
            ' scanbackup and deletehistory out of the test changes nothing for scanbackup, because
            ' every branch shows it only when rescan is also shown.
            If m_MenuItems("rescan").Visibility = Visibility.Visible _
                        OrElse m_MenuItems("lastjoblog").Visibility = Visibility.Visible _
                        OrElse m_MenuItems("jobstatusd").Visibility = Visibility.Visible _
                        OrElse m_MenuItems("stop").Visibility = Visibility.Visible _
                        OrElse m_MenuItems("trialrun").Visibility = Visibility.Visible _
                        OrElse m_MenuItems("run").Visibility = Visibility.Visible _
                        OrElse m_MenuItems("runsql").Visibility = Visibility.Visible _
                        OrElse m_MenuItems("preview").Visibility = Visibility.Visible Then

                ' Example: an idle IsSureSyncObject rule with no permission bits shows preview,
                ' run and trial run, so the separator shows. A Listen selection hides all eight,
                ' so sep1 is collapsed.
                m_MenuItems("sep1").Visibility = Visibility.Visible
            Else
                m_MenuItems("sep1").Visibility = Visibility.Collapsed
            End If
        Catch ex As Exception
            ' Failures are reported and swallowed. The method still returns the entries in
            ' whatever state the pass reached, so a partly updated menu can be shown. Part of it
            ' may still carry values from the previous selection.
            Globals.g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try

        ' Returns every top-level entry, hidden ones included, and submenus travel inside each
        ' entry's SubItems. The list itself is new on each call, but its elements are the shared
        ' instances reconfigured above.
        Return m_MenuItems.Values.ToList()
    End Function
End Class

''' <summary>
''' What a tree object allows by its type, its rights (TreeObjectItem.Permissions) and whether it
''' runs: the rules behind the control's SelectedItemCan... answers.
''' </summary>
Public Module TreeItemRules

    ''' <summary>
    ''' Linear search over the ParamArray; Array.IndexOf returns the first matching position or -1.
    ''' Example: IsAnyOf(Job, Schedule, Job, Rule) finds Job at 1 and returns True, while
    ''' IsAnyOf(Server, Schedule, Job, Rule) gets -1 and returns False. With no types listed, the
    ''' empty array always yields False.
    ''' </summary>
    Private Function IsAnyOf(ByVal FolderType As TreeObjectItem.TreeObjectType, ByVal ParamArray Types() As TreeObjectItem.TreeObjectType) As Boolean
        Return Array.IndexOf(Types, FolderType) >= 0
    End Function

    ''' <summary>
    ''' Bitwise test that is True when Permissions and Right share at least one set bit. Example:
    ''' Permissions holding EditRun and Status with Right = Status gives a nonzero And, so True;
    ''' Permissions holding only Status with Right = EditRun gives zero, so False. A Right of zero
    ''' always yields False, and a Right with several bits is satisfied by any one of them.
    ''' </summary>
    Private Function HasRight(ByVal Permissions As MELRADEXEnums.PermissionGrantedFlags, ByVal Right As MELRADEXEnums.PermissionGrantedFlags) As Boolean
        Return (Permissions And Right) <> 0
    End Function

    ''' <summary>
    ''' Rule and RuleWrapper both count as rules; no other type does.
    ''' </summary>
    Public Function IsRule(ByVal FolderType As TreeObjectItem.TreeObjectType) As Boolean
        Return IsAnyOf(FolderType, TreeObjectItem.TreeObjectType.Rule, TreeObjectItem.TreeObjectType.RuleWrapper)
    End Function

    ''' <summary>
    ''' Updating an object, or making one under it, needs the EditRun right (as CanUpdate reads it).
    ''' </summary>
    Public Function CanModify(ByVal Permissions As MELRADEXEnums.PermissionGrantedFlags) As Boolean
        ' Only the EditRun bit counts here. The menu lets PrivilegedItem (AlterRights) stand in
        ' for CancelItem, which is EditRun, but in this function AlterRights alone gives False.
        Return HasRight(Permissions, MELRADEXEnums.PermissionGrantedFlags.EditRun)
    End Function

    ''' <summary>
    ''' Only schedules, jobs and rules are copied (CopyItemToClipboard beeps for anything else).
    ''' </summary>
    Public Function CanCopy(ByVal FolderType As TreeObjectItem.TreeObjectType) As Boolean
        ' The answer depends on the type alone, not on Permissions, IsBusy or area. It is
        ' independent of the Visibility that GetMenuItems gives the copy entry.
        Return IsAnyOf(FolderType, TreeObjectItem.TreeObjectType.Schedule, TreeObjectItem.TreeObjectType.Job, TreeObjectItem.TreeObjectType.Rule)
    End Function

    ''' <summary>
    ''' A paste lands in a folder, schedule, job or rule whose owner may add objects.
    ''' </summary>
    Public Function CanPaste(ByVal FolderType As TreeObjectItem.TreeObjectType, ByVal Permissions As MELRADEXEnums.PermissionGrantedFlags) As Boolean
        ' Both conditions must hold: a target type from the list and the AddObjects bit. Example:
        ' a Job with AddObjects answers True. A RuleWrapper with AddObjects answers False, because
        ' RuleWrapper is not listed, and a Root without AddObjects answers False.
        Return IsAnyOf(FolderType, TreeObjectItem.TreeObjectType.Root, TreeObjectItem.TreeObjectType.SystemFolder, TreeObjectItem.TreeObjectType.Schedule,
                       TreeObjectItem.TreeObjectType.Job, TreeObjectItem.TreeObjectType.JobDefinitions, TreeObjectItem.TreeObjectType.Rule) _
            AndAlso HasRight(Permissions, MELRADEXEnums.PermissionGrantedFlags.AddObjects)
    End Function

    ''' <summary>
    ''' Objects that stand on their own are deleted with the DeletePermissions right while idle; the
    ''' system folders and the parts of a job (roots, rule sets, rule paths) are not.
    ''' </summary>
    Public Function CanDelete(ByVal FolderType As TreeObjectItem.TreeObjectType, ByVal Permissions As MELRADEXEnums.PermissionGrantedFlags, ByVal IsBusy As Boolean) As Boolean
        ' The busy test comes first, so a running object cannot be deleted whatever its type or
        ' rights.
        If IsBusy Then Return False
        ' Part types and system folders are refused next, regardless of Permissions.
        If IsAnyOf(FolderType, TreeObjectItem.TreeObjectType.SystemFolder, TreeObjectItem.TreeObjectType.RootPath, TreeObjectItem.TreeObjectType.RootSet,
                   TreeObjectItem.TreeObjectType.RuleSet, TreeObjectItem.TreeObjectType.RulePath) Then Return False
        ' Any other idle type needs the DeletePermissions bit. Example: an idle Schedule with
        ' DeletePermissions answers True, while an idle RootPath with the same bit has already
        ' answered False at the type test.
        Return HasRight(Permissions, MELRADEXEnums.PermissionGrantedFlags.DeletePermissions)
    End Function

    ''' <summary>
    ''' Jobs, schedules and what stands for a job in a schedule run while idle with the EditRun
    ''' right; of the endpoint objects only a schedule (its monitor is released).
    ''' </summary>
    Public Function CanRun(ByVal FolderType As TreeObjectItem.TreeObjectType, ByVal Permissions As MELRADEXEnums.PermissionGrantedFlags, ByVal IsBusy As Boolean,
                           ByVal IsSyncEndpointObject As Boolean) As Boolean
        ' Running objects and callers without EditRun are turned away before the type is
        ' considered.
        If IsBusy OrElse Not HasRight(Permissions, MELRADEXEnums.PermissionGrantedFlags.EditRun) Then Return False
        ' For IsSyncEndpointObject, only a Schedule can run. A Job, JobDefinitions or RuleWrapper
        ' in that area answers False here and never reaches the general list.
        If IsSyncEndpointObject Then Return FolderType = TreeObjectItem.TreeObjectType.Schedule
        ' Example: an idle, non-endpoint RuleWrapper with EditRun answers True, while a Rule
        ' answers False because Rule is not in this list.
        Return IsAnyOf(FolderType, TreeObjectItem.TreeObjectType.Job, TreeObjectItem.TreeObjectType.Schedule, TreeObjectItem.TreeObjectType.JobDefinitions,
                       TreeObjectItem.TreeObjectType.RuleWrapper)
    End Function

    ''' <summary>
    ''' Previews are of the main product's jobs only, on the same terms as a run.
    ''' </summary>
    Public Function CanPreview(ByVal FolderType As TreeObjectItem.TreeObjectType, ByVal Permissions As MELRADEXEnums.PermissionGrantedFlags, ByVal IsBusy As Boolean,
                               ByVal IsSureSyncObject As Boolean) As Boolean
        ' The four conditions are joined with AndAlso and evaluated left to right, so an
        ' IsSureSyncObject of False stops the test before the rights are read. Schedule is absent
        ' from this list although CanRun accepts it, so an idle schedule with EditRun can run but
        ' not preview.
        Return IsSureSyncObject AndAlso Not IsBusy AndAlso HasRight(Permissions, MELRADEXEnums.PermissionGrantedFlags.EditRun) _
            AndAlso IsAnyOf(FolderType, TreeObjectItem.TreeObjectType.Job, TreeObjectItem.TreeObjectType.JobDefinitions, TreeObjectItem.TreeObjectType.RuleWrapper)
    End Function

    ''' <summary>
    ''' A restore is made from the main product's objects by who may add objects.
    ''' </summary>
    Public Function CanArchive(ByVal Permissions As MELRADEXEnums.PermissionGrantedFlags, ByVal IsSureSyncObject As Boolean) As Boolean
        ' Type, IsBusy and the other area flags play no part. AddObjects on an IsSureSyncObject
        ' selection is enough.
        Return IsSureSyncObject AndAlso HasRight(Permissions, MELRADEXEnums.PermissionGrantedFlags.AddObjects)
    End Function

    ''' <summary>
    ''' Cancel and the detail status are for a run in progress.
    ''' </summary>
    Public Function CanCancelOrDisplay(ByVal FolderType As TreeObjectItem.TreeObjectType, ByVal IsBusy As Boolean) As Boolean
        ' No permission bit is checked: any listed type that is running answers True, a log
        ' receiver included. Example: a busy Rule answers True, a busy Server answers False, and
        ' any idle object answers False.
        Return IsBusy AndAlso CanDisplayLog(FolderType)
    End Function

    ''' <summary>
    ''' The answer depends on the type alone. Server, Listen, Connection, Root and SystemFolder
    ''' answer False.
    ''' </summary>
    Public Function CanDisplayLog(ByVal FolderType As TreeObjectItem.TreeObjectType) As Boolean
        Return IsAnyOf(FolderType, TreeObjectItem.TreeObjectType.Job, TreeObjectItem.TreeObjectType.Schedule, TreeObjectItem.TreeObjectType.Rule,
                       TreeObjectItem.TreeObjectType.JobDefinitions, TreeObjectItem.TreeObjectType.RuleWrapper, TreeObjectItem.TreeObjectType.LogReceiver)
    End Function

    ''' <summary>
    ''' MoveSelectedItem moves SQL protection schedules, and endpoint schedules and job definitions;
    ''' nothing on the main tab.
    ''' </summary>
    Public Function CanMoveToNode(ByVal FolderType As TreeObjectItem.TreeObjectType, ByVal Permissions As MELRADEXEnums.PermissionGrantedFlags, ByVal OnMainTab As Boolean,
                                  ByVal IsSqlProtectionObject As Boolean, ByVal IsSyncEndpointObject As Boolean) As Boolean
        ' The main-tab test and the EditRun check through CanModify come first; either one failing
        ' answers False.
        If OnMainTab OrElse Not CanModify(Permissions) Then Return False
        ' The IsSqlProtectionObject flag is tested before the endpoint flag, so an object carrying
        ' both can move only if it is a Schedule.
        If IsSqlProtectionObject Then Return FolderType = TreeObjectItem.TreeObjectType.Schedule
        If IsSyncEndpointObject Then Return IsAnyOf(FolderType, TreeObjectItem.TreeObjectType.Schedule, TreeObjectItem.TreeObjectType.JobDefinitions)
        ' Objects in neither area never move.
        Return False
    End Function

    ''' <summary>
    ''' SQL protection and endpoint jobs are made in a selected schedule; other jobs anywhere the
    ''' user may modify.
    ''' </summary>
    Public Function CanCreateJob(ByVal FolderType As TreeObjectItem.TreeObjectType, ByVal Permissions As MELRADEXEnums.PermissionGrantedFlags,
                                 ByVal IsSqlProtectionObject As Boolean, ByVal IsSyncEndpointObject As Boolean) As Boolean
        ' Without EditRun nothing can be created, whatever the type or area.
        If Not CanModify(Permissions) Then Return False
        ' For SQL protection or endpoint selections, only a Schedule qualifies; a Job or Root in
        ' those areas answers False.
        If IsSqlProtectionObject OrElse IsSyncEndpointObject Then Return FolderType = TreeObjectItem.TreeObjectType.Schedule
        ' Every other selection with EditRun answers True whatever its type, including a Server or
        ' LogReceiver.
        Return True
    End Function

End Module
End Namespace

Namespace FileFolderAccessEnumLib

''' <summary>
''' The rights the tree's context menu tests on TreeObjectItem.Permissions, as bits of
''' PermissionGrantedFlags.
''' </summary>
<Flags>
Public Enum PermissionType
    ''' <summary>Stop a run: the EditRun right that CancelJob checks.</summary>
    CancelItem = ElvaVo.MELRADEXEnums.PermissionGrantedFlags.EditRun
    ''' <summary>Watch a run in the detail status.</summary>
    DetailItem = ElvaVo.MELRADEXEnums.PermissionGrantedFlags.Status
    ''' <summary>Rescan files and backup folders (a job command).</summary>
    RescanItem = ElvaVo.MELRADEXEnums.PermissionGrantedFlags.JobControl
    ''' <summary>Hold or release a monitor (schedule control).</summary>
    HoldItem = ElvaVo.MELRADEXEnums.PermissionGrantedFlags.ScheduleControl
    ''' <summary>Full rights on the object, which stand for each of the others.</summary>
    PrivilegedItem = ElvaVo.MELRADEXEnums.PermissionGrantedFlags.AlterRights
End Enum

End Namespace
