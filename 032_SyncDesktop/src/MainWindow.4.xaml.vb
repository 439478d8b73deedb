' Ribbon and backstage command handlers for the main window: cancelling a running job, opening its
' log, rescans, tree refresh, database switching, license reload, copy/paste, and agent
' import/export. Most handlers follow one shape: open a trace scope, do the work in Try, report
' any exception through DebugNotify, and close the trace in Finally. Most CanExecute handlers
' start from False and defer to a SelectedItem* property on ctlSureSyncUI, so commands stay
' disabled until that control exists. A cancel runs from CancelJobCommand_Executed to CancelJob,
' which collects the busy state of the selected item on the UI thread. It then hands those values
' to SendCancelToStatusService on a background task, which sends the request to the busy agent's
' com service.
Imports SPIComServiceSetLib
Imports SPIComServiceSetLib.ComServiceItem
Imports SPIExceptionHandler
Imports SPIExceptionHandlerShared
Imports ZendaTec
Imports ZendaTec.MELRADEXExceptionData
Imports QuaroTo
Imports LandaRia
Imports ElvaVo
Imports GalbeTec
Imports GalbeTec.Controls
Imports GalbeTec.Dialogs
Imports SyncCommonLib
Imports SyncCommonLib.SecurityLib
Imports SyncLicenseLib
Imports SyncObjSecurityLib
Imports Telerik.Windows
Imports Telerik.Windows.Controls
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Input
Imports SyncSQLDBLib
Imports System.Windows.Threading
Imports System.Threading

Namespace SyncDesktop
Partial Public Class MainWindow
    Inherits Telerik.Windows.Controls.RadRibbonWindow

#Region "Command Callbacks"

#Region "File"

    ''' <summary>
    ''' Works out which tree item holds the busy run, optionally asks the user to confirm, checks
    ''' the Action permission, then sends the cancel off the UI thread. ConfirmCancel False skips
    ''' the dialog but not the permission check.
    ''' </summary>
    Public Sub CancelJob(ConfirmCancel As Boolean)
        Dim _spiTrace As Integer
        Try
            Dim ThisTreeItem As TreeObjectItem
            Dim BusyMachine As String

            ' The handle returned here goes to MELRADEXExit in Finally, so the trace closes on the
            ' early Returns as well.
            _spiTrace = SPICommonSource.cSPI.MELRADEXEnter("MainWindow.CancelJob", MELRADEXBase.EnterExitTraceLevels.Normal)

            Dim _busyExecId As Integer
            Dim _busyAgentId As Integer
            Dim _busyJobId As Guid
            Dim _jobId As Integer
            Dim _schedId As Integer
            Dim _jobKey As Guid
            Dim _PropTypeName As String
            Dim _DesktopFolderID As Integer


            ThisTreeItem = ctlSureSyncUI.treeObjects.SelectedItem

            ' A JobDefinitions node stands for the job it wraps, so it is swapped for its JobItem
            ' before the type checks below.
            If ThisTreeItem.FolderType = TreeObjectItem.TreeObjectType.JobDefinitions Then
                ThisTreeItem = CType(ThisTreeItem, JobDefinitionItem).JobItem
            End If
            ' Stops when nothing resolves or the user declines; the confirm text is built from
            ' message 5178 and the item's type name.
            If ThisTreeItem Is Nothing OrElse (ConfirmCancel AndAlso Not Globals.g_WPFThemes.DisplayConfirm(String.Format(SPICommonSource.SPI_Msg(5178), ThisTreeItem.PropTypeName), Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400, True)) Then
                Return
            End If

            'properly disable if no permissions on thisTreeItem
            If (ThisTreeItem.Permissions And MELRADEXEnums.PermissionGrantedFlags.Action) = 0 Then
                ' Without the Action permission bit the user gets an alert and nothing is sent;
                ' this happens before the busy indicator starts.
                Globals.DisplayAlert(String.Format(SPICommonSource.SPI_Msg(5179), ThisTreeItem.PropTypeName), Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400)
                Return
            End If

            ' When reached through CancelJobCommand_Executed, that handler's Finally ends this
            ' busy state as soon as this method returns, before the background send finishes.
            DesktopBusyStart(String.Format(SPICommonSource.SPI_Msg(6404), ThisTreeItem.PropTypeName))
            ' Only the schedule paths fill _schedId and _jobKey, and only the rule and job paths
            ' fill _jobId. The request therefore carries 0 or Guid.Empty for whichever kind does
            ' not apply.
            _schedId = 0
            _jobId = 0
            _jobKey = Guid.Empty

            ' A schedule holds its own busy state and uses ExecId, while job items expose
            ' BusyExecId.
            If ThisTreeItem.FolderType = TreeObjectItem.TreeObjectType.Schedule Then
                With CType(ThisTreeItem, DesktopScheduleItem)
                    _busyAgentId = .BusyAgentId
                    _busyJobId = .BusyJobId
                    _busyExecId = .ExecId
                    BusyMachine = .BusyMachine
                    _schedId = .ScheduleId
                    _jobKey = .JobKey
                End With
            Else
                If ThisTreeItem.FolderType = TreeObjectItem.TreeObjectType.RuleWrapper Then
                    ' A rule wrapper sits two levels below its schedule: wrapper, then
                    ' JobDefinitionItem, then DesktopScheduleItem. The busy state is read from
                    ' that schedule.
                    With CType(CType(CType(ThisTreeItem, DesktopRuleWrapper).ParentFolder, JobDefinitionItem).ParentFolder, DesktopScheduleItem)
                        _busyAgentId = .BusyAgentId
                        _busyJobId = .BusyJobId
                        _busyExecId = .ExecId
                        BusyMachine = .BusyMachine
                        _schedId = .ScheduleId
                        _jobKey = .JobKey
                    End With
                Else
                    If ThisTreeItem.FolderType = TreeObjectItem.TreeObjectType.Rule Then
                        ' A rule takes its busy state from the job that owns it.
                        With CType(ThisTreeItem, DesktopRuleItem).ParentJobItem
                            _busyAgentId = .BusyAgentId
                            _busyJobId = .BusyJobId
                            _busyExecId = .BusyExecId
                            BusyMachine = .BusyMachine
                            _jobId = .JobId
                        End With
                    Else
                        ' Every other type is cast to DesktopJobItem; an item of any other class
                        ' raises InvalidCastException, which the Catch below reports.
                        With CType(ThisTreeItem, DesktopJobItem)
                            _busyAgentId = .BusyAgentId
                            _busyJobId = .BusyJobId
                            _busyExecId = .BusyExecId
                            BusyMachine = .BusyMachine
                            _jobId = .JobId
                        End With
                    End If
                End If
            End If
            ' These values are copied into locals so the background lambda captures plain values
            ' and does not read the tree item from another thread.
            _DesktopFolderID = ThisTreeItem.DesktopFolderId
            _PropTypeName = ThisTreeItem.PropTypeName
            'ok, we must cancel the job...thus:
            'we need the busy agent machine object
            'we will tell the monitor running on that object the job to cancel
            Dim op = New Action(Sub()
                                    SendCancelToStatusService(_busyAgentId, _busyJobId, _busyExecId, _DesktopFolderID, _jobId, _schedId, _PropTypeName, _jobKey)
                                End Sub)
            ' The task is not awaited, so CancelJob returns at once. LongRunning asks the
            ' scheduler for a dedicated thread rather than a pool thread.
            Task.Factory.StartNew(op, TaskCreationOptions.LongRunning)
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            SPICommonSource.cSPI.MELRADEXExit(_spiTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the background task started by CancelJob. It returns quietly when there is no busy
    ''' agent (id 0), no execution id (0), or no com service for that agent.
    ''' </summary>
    Private Sub SendCancelToStatusService(BusyAgentId As Integer, BusyJobId As Guid, ExecId As Integer, _
                DesktopFolderId As Integer, JobId As Integer, SchedId As Integer, PropTypeName As String, _
                JobKey As Guid)
        Dim _spiTrace As Integer
        Try
            _spiTrace = SPICommonSource.cSPI.MELRADEXEnter("MainWindow.SendCancelToStatusService", MELRADEXBase.EnterExitTraceLevels.Normal)
            Dim _ComService As SPIComServiceSetLib.ComServiceItem = Nothing
            If BusyAgentId = 0 Then Return
            ' Looks up the agent by id in ServerSet; the id comes from the busy state read in
            ' CancelJob.
            _ComService = ServerSet.Item(BusyAgentId).ComService
            If ExecId = 0 OrElse _ComService Is Nothing Then
                Return
            End If
            ' JobId carries the busy run's Guid, while RelationId carries the integer job id;
            ' SchedId and JobKey are 0/Guid.Empty for job cancels. GetDatabaseGUID must return a
            ' GUID string, otherwise New Guid throws and the Catch reports it.
            Dim _Request As New CommandRequest With {
                .CommandText = "",
                .CommandType = CommandRequest.CommandTypes.CancelJob,
                .DBGuid = New Guid(cSyncCommon.GetDatabaseGUID(False)),
                .FolderId = DesktopFolderId,
                .JobId = BusyJobId,
                .PermissionsGranted = MELRADEXEnums.PermissionGrantedFlags.None,
                .ProgramType = SPICommonSource.cSPI.MELRADEXProgramId,
                .RelationId = JobId,
                .RequestorGroups = CurUserSecurityGroups,
                .ScheduleId = SchedId,
                .JobKey = JobKey}

            ' The service reports problems back on the same request object through ExData, so the
            ' result is read from _Request after this call.
            _ComService.StatusSendCommand(_Request)
            If _Request.ExData IsNot Nothing Then
                With _Request.ExData
                    ' Only severities at or above Error alert the user, combining message 5181
                    ' with the service's own message. Lower severities pass silently.
                    If Not .EventSeverity < MELRADEXBase.EventSeverities.Error Then           'command has not been sent because of whatever
                        Globals.DisplayAlert(
                          String.Format(SPICommonSource.SPI_Msg(5181), PropTypeName) _
                          & vbNewLine & .Message, Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400)
                        ' Exit Sub still runs the Finally, so the trace closes.
                        Exit Sub
                    End If
                End With
            End If

        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            SPICommonSource.cSPI.MELRADEXExit(_spiTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Entry point of the Cancel command. Items with unsaved edits are refused, endpoint schedules
    ''' get stop-and-hold, and all other items go through CancelJob with confirmation.
    ''' </summary>
    Private Sub CancelJobCommand_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim _spiTrace As Integer
        Try
            _spiTrace = SPICommonSource.cSPI.MELRADEXEnter("MainWindow.CancelJobCommand_Executed", MELRADEXBase.EnterExitTraceLevels.Normal)
            If ctlSureSyncUI.treeObjects.SelectedItem Is Nothing Then Exit Sub

            Dim _treeItem As TreeObjectItem = ctlSureSyncUI.treeObjects.SelectedItem

            ' The alert joins messages 807 and 6405; nothing is cancelled while the item has
            ' pending changes.
            If _treeItem.HasChanges Then
                Globals.g_WPFThemes.DisplayAlert(SPICommonSource.SPI_Msg(807) _
                                                     & SPICommonSource.SPI_Msg(6405),
                                                     Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400)
                Exit Sub
            End If

            ' For endpoint objects only schedules can be cancelled, by setting StopAndHoldMonitor
            ' and applying the update. Other endpoint node types simply return.
            If _treeItem.IsSyncEndpointObject() Then
                'cancel stop and hold
                If _treeItem.FolderType <> TreeObjectItem.TreeObjectType.Schedule Then Return
                With CType(_treeItem, DesktopScheduleItem)
                    .StopAndHoldMonitor = True
                    .ApplyUpdates(Nothing)
                End With
            Else
                'SureSync path
                CancelJob(True)
            End If
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            ' Runs on every exit, including the early ones, and ends the busy state that CancelJob
            ' starts.
            DesktopBusyEnd("")
            SPICommonSource.cSPI.MELRADEXExit(_spiTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Log receiver nodes are never cancellable; every other selection defers to
    ''' SelectedItemCanCancelOrDisplay. An exception leaves the command disabled.
    ''' </summary>
    Private Sub CancelJobCommand_CanExecute(ByVal sender As System.Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = False
        Try
            If ctlSureSyncUI IsNot Nothing Then
                If ctlSureSyncUI.treeObjects.SelectedItem IsNot Nothing AndAlso _
                   CType(ctlSureSyncUI.treeObjects.SelectedItem, TreeObjectItem).FolderType = TreeObjectItem.TreeObjectType.LogReceiver Then
                    e.CanExecute = False
                Else
                    e.CanExecute = ctlSureSyncUI.SelectedItemCanCancelOrDisplay
                End If
            End If
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the "/X&lt;execId&gt;" argument for ShowJobLog. It starts at "/X0" and stays there
    ''' when the selection cannot display a log or its type matches none of the branches. ShowJobLog
    ''' is called in every case that reaches it.
    ''' </summary>
    Private Sub JobLogCommand_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim _spiTrace As Integer
        Try
            _spiTrace = SPICommonSource.cSPI.MELRADEXEnter("MainWindow.JobLogCommand_Executed", MELRADEXBase.EnterExitTraceLevels.Normal)
            Dim _treeItem As TreeObjectItem
            Dim ObjectTypeParm As String = "/X0"
            If ctlSureSyncUI.SelectedItemCanDisplayLog Then                                 'if available, we can always see a log of any size

                _treeItem = CType(ctlSureSyncUI.treeObjects.SelectedItem, TreeObjectItem)
                ' Definition and wrapper nodes are moved up to their owner first. A JobDefinitions
                ' node goes up one level and a RuleWrapper node two, so the exec id comes from the
                ' job or schedule.
                If _treeItem.FolderType = TreeObjectItem.TreeObjectType.JobDefinitions Then
                    _treeItem = _treeItem.ParentFolder
                Else
                    If _treeItem.FolderType = TreeObjectItem.TreeObjectType.RuleWrapper Then
                        _treeItem = _treeItem.ParentFolder.ParentFolder
                    End If
                End If

                If _treeItem.FolderType = TreeObjectItem.TreeObjectType.Job Then
                    ' For example, a job whose BusyExecId is 42 produces "/X42".
                    ObjectTypeParm = String.Format("/X{0}", CType(_treeItem, DesktopJobItem).BusyExecId)
                Else
                    If _treeItem.FolderType = TreeObjectItem.TreeObjectType.Schedule Then
                        ObjectTypeParm = String.Format("/X{0}", CType(_treeItem, DesktopScheduleItem).ExecId)
                    Else
                        ' A rule uses its parent job's BusyExecId, so a rule's log is the log of
                        ' the job run it belongs to.
                        If _treeItem.FolderType = TreeObjectItem.TreeObjectType.Rule Then
                            With CType(_treeItem, DesktopRuleItem)
                                ObjectTypeParm = String.Format("/X{0}", .ParentJobItem.BusyExecId)
                            End With
                        Else
                            If _treeItem.FolderType = TreeObjectItem.TreeObjectType.LogReceiver Then
                                With CType(_treeItem, LogReceiverItem)
                                    ObjectTypeParm = String.Format("/X{0}", .ExecId)
                                End With
                            End If
                        End If
                    End If
                End If
            End If

            Globals.cSyncCommon.ShowJobLog(ObjectTypeParm)

        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            SPICommonSource.cSPI.MELRADEXExit(_spiTrace)
        End Try
    End Sub


    ''' <summary>
    ''' Rescan is passed to the control, which applies it to the selected tab.
    ''' </summary>
    Private Sub RescanCommand_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim _spiTrace As Integer
        Try
            _spiTrace = SPICommonSource.cSPI.MELRADEXEnter("MainWindow.RescanCommand_Executed", MELRADEXBase.EnterExitTraceLevels.Normal)
            If ctlSureSyncUI IsNot Nothing Then
                'funnel rescan actions back to control t be done on the selected tab
                ctlSureSyncUI.RescanFiles()
            End If
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            SPICommonSource.cSPI.MELRADEXExit(_spiTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Enabled whenever the control exists; what to rescan is decided inside RescanFiles.
    ''' </summary>
    Private Sub RescanCommand_CanExecute(ByVal sender As System.Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = False
        Try
            If ctlSureSyncUI IsNot Nothing Then
                e.CanExecute = True
            End If
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as RescanCommand_Executed, but for backup folder scans.
    ''' </summary>
    Private Sub ScanBackupCommand_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim _spiTrace As Integer
        Try
            _spiTrace = SPICommonSource.cSPI.MELRADEXEnter("MainWindow.ScanBackupCommand_Executed", MELRADEXBase.EnterExitTraceLevels.Normal)
            If ctlSureSyncUI IsNot Nothing Then
                'funnel scan actions back to control t be done on the selected tab
                ctlSureSyncUI.ScanBackupFolders()
            End If
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            SPICommonSource.cSPI.MELRADEXExit(_spiTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Enabled whenever the control exists.
    ''' </summary>
    Private Sub ScanBackupCommand_CanExecute(ByVal sender As System.Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = False
        Try
            If ctlSureSyncUI IsNot Nothing Then
                e.CanExecute = True
            End If
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Deletes file history through the control when it exists.
    ''' </summary>
    Private Sub DeleteFileHistoryCommand_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim _spiTrace As Integer
        Try
            _spiTrace = SPICommonSource.cSPI.MELRADEXEnter("MainWindow.DeleteFileHistoryCommand_Executed", MELRADEXBase.EnterExitTraceLevels.Normal)

            If ctlSureSyncUI IsNot Nothing Then
                ctlSureSyncUI.DeleteFileHistory()
            End If
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            SPICommonSource.cSPI.MELRADEXExit(_spiTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Always enabled, since the Executed handler checks for the control itself.
    ''' </summary>
    Private Sub DeleteFileHistoryCommand_CanExecute(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    ''' <summary>
    ''' Saves the selected node for the current ribbon tab, rebuilds the desktop folders, then
    ''' restores the selection. The save must come before the reload, because the reload rebuilds
    ''' the tree the selection lives in.
    ''' </summary>
    Private Sub RefreshCommand_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim _spiTrace As Integer
        Try
            _spiTrace = SPICommonSource.cSPI.MELRADEXEnter("MainWindow.RefreshCommand_Executed", MELRADEXBase.EnterExitTraceLevels.Normal)
            If ctlSureSyncUI IsNot Nothing Then
                If ctlSureSyncUI.treeObjects.SelectedItem IsNot Nothing Then
                    Dim _selTreeItem As TreeObjectItem = ctlSureSyncUI.treeObjects.SelectedItem
                End If
                ctlSureSyncUI.SaveSelectedTreeNode(Globals.g_SelectedRibbonTab)
                ctlSureSyncUI.LoadDesktopFolders(Globals.g_SelectedRibbonTab)
                ctlSureSyncUI.SelectSavedTreeNode()
            End If
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            SPICommonSource.cSPI.MELRADEXExit(_spiTrace)
        End Try
    End Sub

    Private Sub RefreshCommand_CanExecute(ByVal sender As System.Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    ''' <summary>
    ''' Refuses to switch while TestingSchedulerNames has entries. Otherwise it switches according
    ''' to the command parameter, then closes the backstage and restores the tree selection.
    ''' </summary>
    Private Sub SwitchDatabaseCommand_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim _spiTrace As Integer
        Try
            _spiTrace = SPICommonSource.cSPI.MELRADEXEnter("MainWindow.SwitchDatabaseCommand_Executed", MELRADEXBase.EnterExitTraceLevels.Normal)
            ' The count is read under a lock on the same collection, so it matches what other
            ' holders of that lock see; Exit Sub inside SyncLock still releases it.
            SyncLock ctlSureSyncUI.TestingSchedulerNames
                If ctlSureSyncUI.TestingSchedulerNames.Count > 0 Then
                    Globals.g_WPFThemes.DisplayAlert("You cannot switch databases while there is an active query for a Scheduler's status. ", Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400)
                    Exit Sub
                End If
            End SyncLock

            ' The cached global options object is cleared before any switch happens.
            m_GlobalOptionsObj = Nothing
            Dim _CMDParm As String = e.Parameter
            Dim _mruitem As DbMRUItem
            ' A "mrulist|..." parameter picks the MRU entry whose MRUCommandParm equals the whole
            ' parameter; the first match wins. With no match nothing is switched, but the tab is
            ' still reselected.
            If _CMDParm.StartsWith("mrulist|") Then
                For Each _mruitem In DbMRUList
                    If _mruitem.MRUCommandParm = _CMDParm Then
                        ctlSureSyncUI.SwitchDatabase(SyncSQLDB.ValidateDB_Options.Existing, _mruitem)
                        Exit For
                    End If
                Next
                ribbonBar.SelectedItem = tabSureSync
                Exit Sub
            End If

            Select Case _CMDParm
                ' A bare "mrulist" takes the entry from the clicked ribbon button's DataContext
                ' and ignores any other source or context type.
                Case "mrulist"
                    Dim _mrubutton As RadRibbonButton
                    If TypeOf e.OriginalSource Is RadRibbonButton Then
                        _mrubutton = e.OriginalSource
                        If _mrubutton.DataContext IsNot Nothing AndAlso TypeOf _mrubutton.DataContext Is DbMRUItem Then
                            ctlSureSyncUI.SwitchDatabase(SyncSQLDB.ValidateDB_Options.Existing, _mrubutton.DataContext)
                        End If
                    End If
                Case "existing"
                    ' "existing" uses ExistingNoLicense and "new" uses CreateNew, while MRU picks
                    ' use Existing. Any other parameter switches nothing.
                    ctlSureSyncUI.SwitchDatabase(SyncSQLDB.ValidateDB_Options.ExistingNoLicense, Nothing)
                Case "new"
                    ctlSureSyncUI.SwitchDatabase(SyncSQLDB.ValidateDB_Options.CreateNew, Nothing)
            End Select
            ribbonBar.SelectedItem = tabSureSync
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            ' Runs on every outcome, including the refusal under the lock, so the backstage always
            ' closes and the saved tree node is reselected.
            ribbonBar.IsBackstageOpen = False
            ctlSureSyncUI.SelectSavedTreeNode()
            SPICommonSource.cSPI.MELRADEXExit(_spiTrace)
        End Try
    End Sub
#End Region

#Region "Jobs"

    ''' <summary>
    ''' Passes the archive action to the control when it exists.
    ''' </summary>
    Private Sub ArchiveRuleConfig_Click(sender As Object, e As RoutedEventArgs)
        If ctlSureSyncUI IsNot Nothing Then
            ctlSureSyncUI.ArchiveRulesConfig()
        End If
    End Sub

    ''' <summary>
    ''' Gathers tree properties for the selected item (or Nothing when nothing is selected) on a
    ''' thread-pool task, so the UI thread does not wait.
    ''' </summary>
    Private Sub RefreshTree_Click(sender As Object, e As RoutedEventArgs)
        Dim _spiTrace As Integer
        Try
            _spiTrace = SPICommonSource.cSPI.MELRADEXEnter("MainWindow." & MethodBase.GetCurrentMethod().Name, MELRADEXBase.EnterExitTraceLevels.Normal)
            If ctlSureSyncUI IsNot Nothing Then
                Dim that As MainWindow = Me
                Dim _TreeItem As TreeObjectItem = Nothing
                If ctlSureSyncUI.treeObjects.SelectedItem IsNot Nothing Then
                    _TreeItem = ctlSureSyncUI.treeObjects.SelectedItem
                End If

                ' The selected item is captured before the task starts, so later selection changes
                ' do not affect this run. The one-second sleep happens on the worker thread after
                ' the gather.
                Dim _copy = Sub()
                                Try
                                    If _TreeItem Is Nothing Then
                                        cSyncCommon.GatherTreeProps(Nothing)
                                    Else
                                        cSyncCommon.GatherTreeProps(_TreeItem)
                                    End If
                                    Thread.Sleep(1 * 1000)
                                Catch ex As Exception
                                    g_WPFThemes.DebugNotify(ex, , MethodBase.GetCurrentMethod.Name)
                                End Try
                            End Sub

                ' The task is not awaited; exceptions inside the lambda are caught and reported
                ' there.
                Task.Factory.StartNew(New Action(AddressOf _copy.Invoke))
            End If
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            SPICommonSource.cSPI.MELRADEXExit(_spiTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads licenses and closes the window when that fails. It then resets the licensed flags,
    ''' refreshes the tabs and asks busy schedulers for fresh status.
    ''' </summary>
    Private Sub Licenses_Click(sender As Object, e As RoutedEventArgs)
        Dim _spiTrace As Integer
        Try
            _spiTrace = SPICommonSource.cSPI.MELRADEXEnter("MainWindow.Licenses_Click", MELRADEXBase.EnterExitTraceLevels.Normal)

            DesktopBusyStart(SPICommonSource.SPI_Msg(706))
            ' Passing Me makes this window the owner for any license UI; a False result closes the
            ' main window, and the rest of the handler still runs.
            If Not cSyncLicense.GetSureSyncLicenses(Me, True) Then
                Me.Close()
            End If
            ' All three flags are cleared before SetLicensedTabs, so it sees them as False.
            g_IsLicensedForSyncEndpoint = False
            g_IsLicensedForSQL = False
            g_IsLicensedForSuresync = False
            SetLicensedTabs()
            'now get an update of the status of everything
            For Each _server As QuaroTo.MELRADEXServerItem In ServerSet.Servers
                ' Because of AndAlso, ComService is only touched for servers that have a scheduler
                ' with a non-zero busy process id. A request is sent only when the status link is
                ' connected.
                If _server.HasScheduler AndAlso _server.SchedBusyProcessId <> 0 AndAlso _server.ComService.StatusConnected Then
                    _server.ComService.StatusGetServiceStatus(StatusServiceStatus.Status_Flags.SchedulerBusy)
                End If
            Next
            ' The status bar is rebuilt only while the window is visible.
            If Visibility = System.Windows.Visibility.Visible Then
                BuildStatusBar()
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            ' Ends the busy state started above on every path, including when the window was
            ' closed.
            DesktopBusyEnd("")
            SPICommonSource.cSPI.MELRADEXExit(_spiTrace)
        End Try
    End Sub

#End Region

#Region "Treeview"
    ''' <summary>
    ''' Copy is enabled by SelectedItemCanCopy once the control exists, otherwise it stays False.
    ''' </summary>
    Private Sub btnCopy_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = False
        If ctlSureSyncUI IsNot Nothing Then
            e.CanExecute = ctlSureSyncUI.SelectedItemCanCopy
        End If
    End Sub

    ''' <summary>
    ''' Paste is enabled by SelectedItemCanPaste once the control exists.
    ''' </summary>
    Private Sub btnPaste_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = False
        If ctlSureSyncUI IsNot Nothing Then
            e.CanExecute = ctlSureSyncUI.SelectedItemCanPaste
        End If
    End Sub

    ''' <summary>
    ''' Pasting is done by the control, which decides where the item goes.
    ''' </summary>
    Private Sub btnPaste_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        If ctlSureSyncUI IsNot Nothing Then
            ctlSureSyncUI.PasteItem()
        End If
    End Sub

    ''' <summary>
    ''' Copies the selected item to the clipboard through the control.
    ''' </summary>
    Private Sub btnCopy_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        If ctlSureSyncUI IsNot Nothing Then
            ctlSureSyncUI.CopyItemToClipboard()
        End If
    End Sub

#End Region

#Region "Help"
    ''' <summary>
    ''' One handler for four hyperlinks; it opens each link's NavigateUri through Process.Start,
    ''' which passes it to the shell's default handler. A sender that is not a Hyperlink fails the
    ''' cast and is reported.
    ''' </summary>
    Private Sub linkSupportMail_Click(sender As Object, e As RoutedEventArgs) Handles linkGetUpdates.Click, linkSupportMail.Click, linkSalesMail.Click, linkSPIWebsite.Click
        Try
            Process.Start(CType(sender, System.Windows.Documents.Hyperlink).NavigateUri.AbsoluteUri)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

#End Region

#Region "Import/export agent and replace server"
    ''' <summary>
    ''' Shows the import dialog modally, then reloads the server and workstation folders of the
    ''' first desktop folder. When a Server node is selected its ServerId is passed, otherwise 0.
    ''' </summary>
    Private Sub ImportAgentsCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Dim _spiTrace As Integer
        Try
            Dim _DesktopFolder As DesktopFolder
            Dim _ParentServerId As Integer
            _spiTrace = SPICommonSource.cSPI.MELRADEXEnter("MainWindow.ImportAgentsCommand_Executed", MELRADEXBase.EnterExitTraceLevels.Normal)

            Dim ImpForm As New ImportAgentsForm
            ImpForm.Owner = Me
            ImpForm.ShowDialog()

            _DesktopFolder = ctlSureSyncUI.DesktopFoldersSet.DesktopFoldersCollection(0)
            Dim _ThisTreeItem As TreeObjectItem = ctlSureSyncUI.treeObjects.SelectedItem
            _ParentServerId = 0
            If _ThisTreeItem.FolderType = TreeObjectItem.TreeObjectType.Server Then
                _ParentServerId = CType(_ThisTreeItem, ServerItem).ServerId
            End If

            ' Runs the reload directly when already on the UI thread; otherwise Dispatcher.Invoke
            ' runs it there and blocks until it finishes.
            If Thread.CurrentThread Is Application.Current.Dispatcher.Thread Then
                If _DesktopFolder.ServersSystemFolder IsNot Nothing Then
                    _DesktopFolder.ServersSystemFolder.LoadServersAndWorkStations(_ParentServerId)
                End If
                If _DesktopFolder.WorkstationSystemsFolder IsNot Nothing Then
                    _DesktopFolder.WorkstationSystemsFolder.LoadServersAndWorkStations(_ParentServerId)
                End If
            Else
                Application.Current.Dispatcher.Invoke(DispatcherPriority.Normal, New Action(Sub()
                                                                                               If _DesktopFolder.ServersSystemFolder IsNot Nothing Then
                                                                                                   CType(_DesktopFolder.ServersSystemFolder, DesktopSystemFolder).LoadServersAndWorkStations(_ParentServerId)
                                                                                               End If
                                                                                               If _DesktopFolder.WorkstationSystemsFolder IsNot Nothing Then
                                                                                                   CType(_DesktopFolder.WorkstationSystemsFolder, DesktopSystemFolder).LoadServersAndWorkStations(_ParentServerId)
                                                                                               End If
                                                                                           End Sub))
            End If
            ' After the import the ribbon returns to the tabSureSync tab.
            ribbonBar.SelectedItem = tabSureSync
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            SPICommonSource.cSPI.MELRADEXExit(_spiTrace)
        End Try
    End Sub

    Private Sub ImportAgentsCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    ''' <summary>
    ''' Shows the export dialog modally and returns to the same ribbon tab afterwards.
    ''' </summary>
    Private Sub ExportAgentsCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Dim _spiTrace As Integer
        Try
            _spiTrace = SPICommonSource.cSPI.MELRADEXEnter("MainWindow.ExportAgentsCommand_Executed", MELRADEXBase.EnterExitTraceLevels.Normal)
            Dim ImpForm As New ExportAgentsForm

            ImpForm.Owner = Me
            ImpForm.ShowDialog()
            ribbonBar.SelectedItem = tabSureSync
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            SPICommonSource.cSPI.MELRADEXExit(_spiTrace)
        End Try
    End Sub

    Private Sub ExportAgentsCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    ''' <summary>
    ''' Passes the relation import to the control when it exists.
    ''' </summary>
    Private Sub ImportRelationsCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        If ctlSureSyncUI IsNot Nothing Then
            ctlSureSyncUI.ImportRelations()
        End If
    End Sub

    Private Sub ImportRelationsCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    ''' <summary>
    ''' After the modal dialog closes, the desktop folders are reloaded for the fixed
    ''' SelectedTabType.SureSync value, not the current ribbon tab as in RefreshCommand_Executed.
    ''' </summary>
    Private Sub ReplaceMachineReferences_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim _spiTrace As Integer
        Try
            _spiTrace = SPICommonSource.cSPI.MELRADEXEnter("MainWindow.ReplaceMachineReferences_Executed", MELRADEXBase.EnterExitTraceLevels.Normal)
            Dim RefForm As New ReplaceServerForm

            RefForm.Owner = Me
            RefForm.ShowDialog()
            ctlSureSyncUI.LoadDesktopFolders(SelectedTabType.SureSync)

            ribbonBar.SelectedItem = tabSureSync
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            SPICommonSource.cSPI.MELRADEXExit(_spiTrace)
        End Try
    End Sub


    ''' <summary>
    ''' Delete is enabled by SelectedItemCanDelete; an exception leaves it disabled.
    ''' </summary>
    Private Sub btnDelete_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = False
        Try
            If ctlSureSyncUI IsNot Nothing Then
                e.CanExecute = ctlSureSyncUI.SelectedItemCanDelete
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try

    End Sub
#End Region

#End Region
End Class
End Namespace
