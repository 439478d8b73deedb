' Handles the main window's ribbon commands: options, creating schedules, jobs, restores, rules,
' monitors and folders, running, previewing and trial-running jobs, and launching the two status
' programs. Each Executed handler acts on the current ribbon tab (g_SelectedRibbonTab) and the
' tree selection in ctlSureSyncUI. Each CanExecute handler sets False first and enables the
' command only when ctlSureSyncUI exists and the selection allows it. Creation commands call
' BuildObjectWithWPFWizard with flags taken from the tab, and the run-style commands map the
' selected node to a job-level item before calling RunJobNow. The two status launchers build a
' quoted command line and start an executable on a background task.
Imports System.Windows
Imports System.Runtime.InteropServices

Imports SPIEMailLib
Imports SPISqlLib
Imports SyncSQLDBLib
Imports SyncLicenseLib
Imports ValriRiaLib
Imports SPIComServiceSetLib
Imports GalbeTec
Imports QuaroTo
Imports SyncCommonLib
Imports ZendaTec
Imports ElvaVo.MELRADEXEnums
Imports SPIStdBaseWLib
Imports LandaRia
Imports System.Windows.Input
Imports System.Reflection
Imports ElvaVo.MFTEnums

Namespace SyncDesktop
Partial Public Class MainWindow
    Inherits Telerik.Windows.Controls.RadRibbonWindow

#Region "Command Handlers"

    ''' <summary>
    ''' Shows the options dialog and applies any change to the trace settings. It then has every job
    ''' and schedule in each desktop folder reload its alert filters.
    ''' </summary>
    Private Sub Options_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim idx As Integer
        Dim sOrigUITraceFolder As String
        Dim bOrigUITrace As Boolean
        Dim bOrigUITraceWrap As Boolean

        Try
            ' The index returned here is handed back to MELRADEXExit in the Finally block, so each
            ' trace enter is paired with an exit even when an exception is thrown.
            idx = cSPI.MELRADEXEnter("MainWindow.Options_Click")

            DesktopBusyStart(SPI_Msg(5177))

            ' This runs before the trace settings are captured, so the comparison after the dialog
            ' is made against the state it leaves behind.
            Globals.cSyncCommon.SyncOptionsSet()

            ' These three values are saved so that changes made in the dialog can be detected once
            ' it closes.
            bOrigUITrace = Globals.cSyncCommon.OptTraceUserInterface
            sOrigUITraceFolder = Globals.cSyncCommon.OptUITraceFolder
            bOrigUITraceWrap = OptTraceWrap

            ' The help topic is saved and restored around the modal dialog, so a topic set while
            ' the dialog is open does not stay in effect after it closes.
            Dim helpTopicID As String = Globals.g_HelpTopicId
            Dim wnd As New OptionsWindow With {.Owner = Me}
            wnd.ShowDialog()
            Globals.g_HelpTopicId = helpTopicID

            ' OptTraceWrap is not updated by the dialog itself. It is read again from the stored
            ' control value, with False as the default.
            OptTraceWrap = Globals.cSyncDBAccess.ControlValueGet("TraceWrap", False)

            ' The folder is compared without regard to case, so changing "C:\Logs" to "c:\logs"
            ' alone does not restart the log. A change in the trace flag or the wrap flag does
            ' restart it.
            If Not Globals.cSyncCommon.OptUITraceFolder.Equals(sOrigUITraceFolder, StringComparison.InvariantCultureIgnoreCase) _
                OrElse Not Globals.cSyncCommon.OptTraceUserInterface = bOrigUITrace _
                OrElse Not OptTraceWrap = bOrigUITraceWrap Then
                ' The log is stopped on any detected change but started again only when UI tracing
                ' is still on. Turning tracing off therefore leaves logging stopped.
                cSPI.cMELRADEXLog.LogStop()

                ' The new folder is set before LogStart so that a restarted log writes to the
                ' folder just chosen.
                cSPI.cMELRADEXLog.LogFolder = Globals.cSyncCommon.OptUITraceFolder
                ' Only the last argument differs between the two starts: 1000 when wrap is on and
                ' 0 when it is off.
                If Globals.cSyncCommon.OptTraceUserInterface Then
                    If OptTraceWrap = True Then
                        cSPI.cMELRADEXLog.LogStart(True, True, 1000)
                    Else
                        cSPI.cMELRADEXLog.LogStart(True, True, 0)
                    End If
                End If
            End If

            'notify server of folder's filters and alerts so they can be applied
            For Each folder As DesktopFolder In Me.ctlSureSyncUI.DesktopFoldersSet.DesktopFoldersCollection
                ' Any of the four system folders may be Nothing and is skipped if so. The For Each
                ' casts each member to DesktopJobItem or DesktopScheduleItem, so an object of
                ' another type would throw into the Catch.
                If folder.RelationsSystemFolder IsNot Nothing Then
                    For Each job As DesktopJobItem In folder.RelationsSystemFolder.FolderObjects
                        job.LoadAlertFilters()
                    Next
                End If
                If folder.RestoresSystemFolder IsNot Nothing Then
                    For Each job As DesktopJobItem In folder.RestoresSystemFolder.FolderObjects
                        job.LoadAlertFilters()
                    Next
                End If
                If folder.SchedulesSystemFolder IsNot Nothing Then
                    For Each sch As DesktopScheduleItem In folder.SchedulesSystemFolder.FolderObjects
                        sch.LoadAlertFilters()
                    Next
                End If
                If folder.MonitorsSystemFolder IsNot Nothing Then
                    For Each sch As DesktopScheduleItem In folder.MonitorsSystemFolder.FolderObjects
                        sch.LoadAlertFilters()
                    Next
                End If
            Next

        Catch ex As Exception
            ' Exceptions are reported here rather than propagated. The Finally block still runs.
            g_WPFThemes.DebugNotify(ex, Me)

        Finally
            ' This pairs with the DesktopBusyStart call above and runs on both the success path
            ' and the exception path.
            DesktopBusyEnd()
            cSPI.MELRADEXExit(idx)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing on the SyncEndpoint tab. On the other tabs it opens the schedule wizard and
    ''' passes True as the fourth argument only when the SQLProtection tab is selected.
    ''' </summary>
    Private Sub NewScheduleCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            If g_SelectedRibbonTab = SelectedTabType.SyncEndpoint Then
                Return
            End If

            Me.ctlSureSyncUI.BuildObjectWithWPFWizard(ElvaVo.MELRADEXEnums.PropertyPageTypes.PPT_Schedules, , False, g_SelectedRibbonTab = SelectedTabType.SQLProtection)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' The tab is not checked here. The command can be enabled on the SyncEndpoint tab, and the
    ''' Executed handler then returns without acting.
    ''' </summary>
    Private Sub NewScheduleCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = False
        Try
            If Me.ctlSureSyncUI IsNot Nothing Then
                e.CanExecute = Me.ctlSureSyncUI.SelectedItemCanModify
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Since only one tab can be selected, at most one of the two trailing flags (SQLProtection,
    ''' SyncEndpoint) is True.
    ''' </summary>
    Private Sub NewJobCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            Me.ctlSureSyncUI.BuildObjectWithWPFWizard(ElvaVo.MELRADEXEnums.PropertyPageTypes.PPT_Group, , False, g_SelectedRibbonTab = SelectedTabType.SQLProtection, g_SelectedRibbonTab = SelectedTabType.SyncEndpoint)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try
    End Sub

    Private Sub NewJobCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = False
        Try
            If Me.ctlSureSyncUI IsNot Nothing Then
                e.CanExecute = Me.ctlSureSyncUI.SelectedItemCanCreateJob
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' On the SQLProtection tab this runs a wizard over a new SQLRestoreItem and then opens a
    ''' modeless SQLRestoreWindow on that same object. On the SureSync tab it opens the restore
    ''' wizard. Any other tab does nothing.
    ''' </summary>
    Private Sub NewRestoreCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Dim idx As Integer

        Try
            idx = cSPI.MELRADEXEnter("MainWindow." & System.Reflection.MethodBase.GetCurrentMethod().Name)

            If g_SelectedRibbonTab = SelectedTabType.SQLProtection Then
                Dim oData As New SQLRestoreItem
                Dim frm As New WizardForm(oData, False)
                frm.Owner = System.Windows.Application.Current.MainWindow
                frm.Title = SPI_Msg(6008)
                ' Leaving the wizard without a True result returns before the restore window is
                ' created.
                If Not frm.ShowDialog Then
                    Return
                End If

                ' Show rather than ShowDialog is used, so the handler returns while the restore
                ' window stays open.
                Dim wnd As New SQLRestoreWindow(oData) With {.Owner = Me, .Icon = g_MainIcon}
                wnd.Show()

            ElseIf g_SelectedRibbonTab = SelectedTabType.SureSync Then
                Me.ctlSureSyncUI.BuildObjectWithWPFWizard(ElvaVo.MELRADEXEnums.PropertyPageTypes.PPT_Restores)
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.MELRADEXExit(idx)

        End Try
    End Sub

    ''' <summary>
    ''' Enabled on the SQLProtection tab and disabled on the SyncEndpoint tab, in both cases
    ''' whatever is selected. On any other tab SelectedItemCanArchive decides.
    ''' </summary>
    Private Sub NewRestoreCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = False
        Try
            If Me.ctlSureSyncUI IsNot Nothing Then
                If g_SelectedRibbonTab = SelectedTabType.SQLProtection Then
                    e.CanExecute = True
                ElseIf g_SelectedRibbonTab = SelectedTabType.SyncEndpoint Then
                    e.CanExecute = False
                Else
                    e.CanExecute = Me.ctlSureSyncUI.SelectedItemCanArchive
                End If
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    Private Sub NewRuleCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            Dim oCmd As System.Windows.Input.RoutedUICommand = e.Command

            ' The command parameter is passed to NewRule unchanged.
            Me.ctlSureSyncUI.NewRule(e.Parameter)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")

        End Try
    End Sub

    Private Sub NewRuleCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = False
        Try
            If Me.ctlSureSyncUI IsNot Nothing Then
                e.CanExecute = Me.ctlSureSyncUI.SelectedItemCanCreateRule
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    Private Sub NewMonitorCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            ' Acts only on the SureSync and SyncEndpoint tabs. The fifth argument is True only for
            ' SyncEndpoint, and the arguments in between keep their defaults.
            If g_SelectedRibbonTab = SelectedTabType.SureSync OrElse g_SelectedRibbonTab = SelectedTabType.SyncEndpoint Then
                Me.ctlSureSyncUI.BuildObjectWithWPFWizard(ElvaVo.MELRADEXEnums.PropertyPageTypes.PPT_Monitors, , , , g_SelectedRibbonTab = SelectedTabType.SyncEndpoint)
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try
    End Sub

    Private Sub NewMonitorCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = False
        Try
            If Me.ctlSureSyncUI IsNot Nothing Then
                ' Disabled on the SQLProtection tab. On the other tabs SelectedItemCanModify
                ' decides, which matches the tabs that Executed acts on.
                If Not g_SelectedRibbonTab = SelectedTabType.SQLProtection Then
                    e.CanExecute = Me.ctlSureSyncUI.SelectedItemCanModify
                End If
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' The fourth or fifth wizard flag is chosen from the tab. SureSync passes neither,
    ''' SyncEndpoint passes the fifth, and every other tab value, SQLProtection included, passes the
    ''' fourth.
    ''' </summary>
    Private Sub NewFolderCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            If g_SelectedRibbonTab = SelectedTabType.SureSync Then
                Me.ctlSureSyncUI.BuildObjectWithWPFWizard(ElvaVo.MELRADEXEnums.PropertyPageTypes.PPT_Folders)

            ElseIf g_SelectedRibbonTab = SelectedTabType.SyncEndpoint Then
                Me.ctlSureSyncUI.BuildObjectWithWPFWizard(ElvaVo.MELRADEXEnums.PropertyPageTypes.PPT_Folders,
                                                          , , , True)

            Else
                Me.ctlSureSyncUI.BuildObjectWithWPFWizard(ElvaVo.MELRADEXEnums.PropertyPageTypes.PPT_Folders,
                                                          , , True)
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try
    End Sub

    Private Sub NewFolderCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = False
        Try
            If Me.ctlSureSyncUI IsNot Nothing Then
                e.CanExecute = Me.ctlSureSyncUI.SelectedItemCanModify
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Runs the selected item. A null selection would throw, and the Catch would report it.
    ''' </summary>
    Private Sub RunJobNowCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            Dim oItem As TreeObjectItem = Me.ctlSureSyncUI.treeObjects.SelectedItem

            ' For a schedule on the SyncEndpoint tab, "running" means clearing StopAndHoldMonitor
            ' and applying the update rather than calling RunJobNow. Other SyncEndpoint node types
            ' do nothing.
            If oItem.IsSyncEndpointObject Then
                If oItem.FolderType = TreeObjectItem.TreeObjectType.Schedule Then
                    Dim schItem As DesktopScheduleItem = oItem
                    schItem.StopAndHoldMonitor = False
                    schItem.ApplyUpdates()
                End If
                Exit Sub
            End If

            ' The selection is climbed to the job level. A job definition moves up one level to
            ' its parent, and a rule wrapper moves up two. This differs from PreviewJob, which
            ' uses JobItem instead.
            If oItem.FolderType = TreeObjectItem.TreeObjectType.JobDefinitions Then
                oItem = oItem.ParentFolder
            ElseIf oItem.FolderType = TreeObjectItem.TreeObjectType.RuleWrapper Then
                oItem = oItem.ParentFolder.ParentFolder
            End If

            ' Stays 0 unless this is an SQL protection item and the parameter is exactly
            ' "runsqldiff" or "runsqllog". A missing parameter becomes "" through CStr, so it also
            ' leaves 0.
            Dim backupType As ElvaVo.MELRADEXEnums.SQL_BackupTypes = 0
            If oItem.IsSqlProtectionObject Then
                If CStr(e.Parameter) = "runsqldiff" Then
                    backupType = ElvaVo.MELRADEXEnums.SQL_BackupTypes.SQL_BackupTypes_Diff
                ElseIf CStr(e.Parameter) = "runsqllog" Then
                    backupType = ElvaVo.MELRADEXEnums.SQL_BackupTypes.SQL_BackupTypes_Log
                End If
            End If

            ' The backup type is the ninth argument, and every argument before it keeps its
            ' default.
            Me.ctlSureSyncUI.RunJobNow(oItem, , , , , , , , backupType)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    Private Sub RunJobNowCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = False
        Try
            If Me.ctlSureSyncUI IsNot Nothing Then
                ' Log receiver nodes are disabled explicitly before SelectedItemCanRun is
                ' consulted. The DirectCast would throw if the selection were not a
                ' TreeObjectItem, and the Catch leaves the command disabled.
                If Me.ctlSureSyncUI.treeObjects.SelectedItem IsNot Nothing AndAlso DirectCast(Me.ctlSureSyncUI.treeObjects.SelectedItem, TreeObjectItem).FolderType = TreeObjectItem.TreeObjectType.LogReceiver Then
                    e.CanExecute = False
                    Return
                End If
                e.CanExecute = Me.ctlSureSyncUI.SelectedItemCanRun
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Previews the selection. A job definition is replaced by its JobItem, and a rule wrapper by
    ''' the JobItem of its parent job definition. The seventh RunJobNow argument is True.
    ''' </summary>
    Private Sub PreviewJobCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            Dim oItem As TreeObjectItem = Me.ctlSureSyncUI.treeObjects.SelectedItem

            If oItem.FolderType = TreeObjectItem.TreeObjectType.JobDefinitions Then
                oItem = DirectCast(oItem, JobDefinitionItem).JobItem
            ElseIf oItem.FolderType = TreeObjectItem.TreeObjectType.RuleWrapper Then
                oItem = DirectCast(oItem.ParentFolder, JobDefinitionItem).JobItem
            End If

            Me.ctlSureSyncUI.RunJobNow(oItem, , , , , , True)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    Private Sub PreviewJobCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = False
        Try
            If Me.ctlSureSyncUI IsNot Nothing Then
                e.CanExecute = Me.ctlSureSyncUI.SelectedItemCanPreview
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Only a job definition is mapped to its JobItem, and any other node is passed as it is. True
    ''' goes in the eighth argument, one position after the preview flag.
    ''' </summary>
    Private Sub TrialRunCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            Dim oItem As TreeObjectItem = Me.ctlSureSyncUI.treeObjects.SelectedItem

            If oItem.FolderType = TreeObjectItem.TreeObjectType.JobDefinitions Then
                oItem = DirectCast(oItem, JobDefinitionItem).JobItem
            End If

            Me.ctlSureSyncUI.RunJobNow(oItem, , , , , , , True)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the enterprise status command line from the current log settings. For example, with
    ''' folder C:\Logs, tracing on, wrap on and the TTB bit set, it produces
    ''' "&lt;AppPath&gt;SyncEntStatus.exe" followed by /P"C:\Logs" /TW /TTB.
    ''' </summary>
    Private Sub LaunchEnterpriseStatusCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            Dim recursionObject As New EnterpriseStatusLauncher
            Dim sExePath As String
            Dim sCmdLine As String

            sCmdLine = ""
            sExePath = AppPath & "SyncEntStatus.exe"
            ' The folder is wrapped in quotes but its content is not escaped. The detail launcher
            ' below does escape /C and /U.
            If Len(cSPI.cMELRADEXLog.LogFolder) > 0 Then
                sCmdLine = sCmdLine & " /P" & """" & cSPI.cMELRADEXLog.LogFolder & """"
            End If

            If Globals.cSyncCommon.OptTraceUserInterface Then
                If OptTraceWrap Then
                    sCmdLine = sCmdLine & " /TW"
                Else
                    sCmdLine = sCmdLine & " /T"
                End If

                ' The masked value is nonzero when the bit is set, which VB treats as True. TTB is
                ' tested first, so if both bits are set only /TTB is appended.
                If (cSPI.cMELRADEXLog.DetailLevel And ElvaVo.MELRADEXEnums.LogDetailLevels.LogDetail_TTB) Then
                    sCmdLine = sCmdLine & " /TTB"
                ElseIf (cSPI.cMELRADEXLog.DetailLevel And ElvaVo.MELRADEXEnums.LogDetailLevels.LogDetail_TTH) Then
                    sCmdLine = sCmdLine & " /TTH"
                End If
            End If

            ' Each fragment starts with a space and one more is added after the quoted path, so
            ' the executable and the first switch end up separated by two spaces.
            recursionObject.cmdline = """" & sExePath & """ " & sCmdLine

            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg("Shell: " & recursionObject.cmdline)
            End If

            ' The process is started on a thread-pool task, so the UI thread does not wait for it.
            ' Exceptions raised inside the task do not reach this Catch.
            Task.Factory.StartNew(Sub() recursionObject.RunProcess())

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Enabled only when the resolved item has bit value 16 set in Permissions. Exceptions leave
    ''' the command disabled without any notification.
    ''' </summary>
    Private Sub LaunchEnterpriseStatusCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = False
        Try
            If Me.ctlSureSyncUI IsNot Nothing AndAlso Me.ctlSureSyncUI.treeObjects.SelectedItem IsNot Nothing Then
                Dim oItem As TreeObjectItem = Me.ctlSureSyncUI.treeObjects.SelectedItem
                If oItem.FolderType = TreeObjectItem.TreeObjectType.JobDefinitions Then
                    Dim defItem As JobDefinitionItem = DirectCast(oItem, JobDefinitionItem)
                    ' A job definition without a JobItem keeps the command disabled. Otherwise the
                    ' JobItem, or a rule wrapper's RuleItem, is used for the permission check.
                    If defItem.JobItem Is Nothing Then Exit Sub
                    oItem = defItem.JobItem
                End If

                If oItem.FolderType = TreeObjectItem.TreeObjectType.RuleWrapper Then
                    oItem = DirectCast(oItem, DesktopRuleWrapper).RuleItem
                End If

                If (oItem.Permissions And 16) = 0 Then
                    Exit Sub
                End If

                e.CanExecute = True
            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Launches the detail status program for the busy job behind the selected node. The command
    ''' line carries the machine, the user, the trace settings, the job and database GUIDs, and the
    ''' connection details of the status service.
    ''' </summary>
    Private Sub LaunchDetailStatusCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            Dim recursionObject As New DetailStatusLauncher

            If Me.ctlSureSyncUI.treeObjects.SelectedItem Is Nothing Then
                Exit Sub
            End If

            Dim oItem As TreeObjectItem = Me.ctlSureSyncUI.treeObjects.SelectedItem

            Dim sExePath As String
            Dim sCmdLine = ""
            sExePath = AppPath & "SyncStatusD.exe"

            ' Embedded quotes are doubled so the value stays one quoted argument. For example, a
            ' user name a"b becomes /U"DOMAIN\a""b".
            sCmdLine = sCmdLine & " /C""" & Replace(MachineName.LocalMachine.ComputerName, """", """""") & """"
            sCmdLine = sCmdLine & " /U""" & Replace(Environment.UserDomainName & "\" & Environment.UserName, """", """""") & """"

            If Len(cSPI.cMELRADEXLog.LogFolder) > 0 Then
                sCmdLine = sCmdLine & " /P""" & cSPI.cMELRADEXLog.LogFolder & """"
            End If

            If Globals.cSyncCommon.OptTraceUserInterface Then

                If OptTraceWrap Then
                    sCmdLine = sCmdLine & " /TW"
                Else
                    sCmdLine = sCmdLine & " /T"
                End If

                If (cSPI.cMELRADEXLog.DetailLevel And ElvaVo.MELRADEXEnums.LogDetailLevels.LogDetail_TTB) Then
                    sCmdLine = sCmdLine & " /TTB"
                ElseIf (cSPI.cMELRADEXLog.DetailLevel And ElvaVo.MELRADEXEnums.LogDetailLevels.LogDetail_TTH) Then
                    sCmdLine = sCmdLine & " /TTH"
                End If
            End If

            Dim jobId As Guid = Guid.Empty
            Dim agentId As Integer

            ' The busy agent and job IDs come from the node itself, from the parent job, or from
            ' the rule's parent job, depending on the node type. Any type not listed is cast to
            ' DesktopJobItem, and a type that cannot be cast throws into the Catch.
            If oItem.FolderType = TreeObjectItem.TreeObjectType.Schedule Then
                Dim oSchedItem As DesktopScheduleItem = oItem
                agentId = oSchedItem.BusyAgentId
                jobId = oSchedItem.BusyJobId

            ElseIf oItem.FolderType = TreeObjectItem.TreeObjectType.JobDefinitions Then
                Dim oJobDefItem As JobDefinitionItem = oItem
                agentId = oJobDefItem.JobItem.BusyAgentId
                jobId = oJobDefItem.JobItem.BusyJobId

            ElseIf oItem.FolderType = TreeObjectItem.TreeObjectType.RuleWrapper Then
                Dim oRuleWrapper As DesktopRuleWrapper = oItem
                agentId = oRuleWrapper.RuleItem.ParentJobItem.BusyAgentId
                jobId = oRuleWrapper.RuleItem.ParentJobItem.BusyJobId

            ElseIf oItem.FolderType = TreeObjectItem.TreeObjectType.Rule Then
                Dim oRuleItem As DesktopRuleItem = oItem
                agentId = oRuleItem.ParentJobItem.BusyAgentId
                jobId = oRuleItem.ParentJobItem.BusyJobId

            ElseIf oItem.FolderType = TreeObjectItem.TreeObjectType.LogReceiver Then
                Dim oLRItem As LogReceiverItem = oItem
                agentId = oLRItem.BusyAgentId
                jobId = oLRItem.BusyJobId
            Else
                Dim oJobItem As DesktopJobItem = oItem
                agentId = oJobItem.BusyAgentId
                jobId = oJobItem.BusyJobId
            End If

            Dim serverId As Integer = agentId
            ' An agent ID of 0 falls back to the local server's ID, if a local server is known.
            If serverId = 0 AndAlso ServerSet.LocalServer IsNot Nothing Then
                ' shouldn't happen, but just in case, use the local machine ID
                serverId = ServerSet.LocalServer.ServerId
            End If

            ' The GUID follows the switch directly with no separator or quotes, in the default
            ' hyphenated form.
            sCmdLine = sCmdLine & " /6" & jobId.ToString

            sCmdLine = sCmdLine & " /7" & cSyncCommon.GetDatabaseGUID

            Dim objServer As MELRADEXServerItem = ServerSet(serverId)
            Dim objComService As ComServiceItem = ServiceSet.FindOrCreateServiceItem(objServer.ServerName, "", AgentConfig_Flags.Agent_IsStatusServer)

            Dim objConn As ConnectionConfig

            ' When the status service is not connected, the status connections are refreshed. The
            ' launch is abandoned only if no status services exist at all. If at least one exists,
            ' the code continues even if this particular service is still not connected.
            If Not objComService.StatusConnected Then
                'If there is not connection with the default service, then
                '   refresh the connections with the status server/service and
                '   try again
                Me.ctlSureSyncUI.ConnectToStatusServices(False)

                If StatusServices.Count = 0 Then
                    g_WPFThemes.DisplayAlert("No agent is active to supply status. Please start the SureSync Communications Agent service on the machine where your job will run and then try again. ", Nothing, Nothing, WindowStartupLocation.CenterOwner)
                    Exit Sub
                End If

            End If

            objConn = ServiceSet.clsValriRia.FindOrCreateServiceConfig(objComService.ComServerName, "", AgentConfig_Flags.Agent_IsStatusServer).DestExchangeConfig
            ' /5 packs the binding type, encryption type and port, separated by "!", with an empty
            ' fourth field. For example, values 1, 2 and 9000 give /5"1!2!9000!". Quotes in the
            ' server name and the access name are doubled.
            sCmdLine = sCmdLine & String.Format(" /5""{0}!{1}!{2}!{3}"" /8""{4}"" /9""{5}"" ", CInt(objConn.BindingType), CInt(objConn.EncryptionType), objConn.Port, "", Replace(objComService.ComServerName, """", """"""), Replace(objConn.AccessName, """", """"""))
            objConn = Nothing

            recursionObject.cmdline = """" & sExePath & """ " & sCmdLine

            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg("Shell: " & recursionObject.cmdline)
            End If

            ' As with the enterprise launcher, the process runs on a background task and the
            ' handler returns at once.
            Task.Factory.StartNew(Sub() recursionObject.RunProcessD())

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Enabled only when SelectedItemCanCancelOrDisplay allows it. The Executed handler still
    ''' checks for an empty selection on its own.
    ''' </summary>
    Private Sub LaunchDetailStatusCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = False
        Try
            If Me.ctlSureSyncUI IsNot Nothing Then
                e.CanExecute = Me.ctlSureSyncUI.SelectedItemCanCancelOrDisplay
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

#End Region

End Class

End Namespace
