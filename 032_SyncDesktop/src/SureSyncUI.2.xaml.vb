' Lets the user control open folder-browse dialogs, react to object-change notices, and start
' jobs, restores, schedules, monitors and SQL-protection schedules as separate processes.
' CheckActionsForInternalObjectChange routes each change: preview and restore requests go to
' RunJobNow, scheduler "processing" notices for monitors run the matching schedule, Control Panel
' schedule and monitor edits make sure a scheduler is active, and job removals refresh every
' schedule's job list. A change that is not consumed along the way is forwarded through
' SendChangeRec. RunJobNow resolves the target, confirms with the user, asks GetScheduler which
' server to use, builds a command line and shells SyncPreview.exe or SyncStatusD.exe. Each method
' pairs MELRADEXEnter with MELRADEXExit in its Finally and reports exceptions instead of
' rethrowing them.
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Data
Imports Telerik.Windows
Imports Telerik.Windows.Controls.Navigation
Imports System.Data.SqlClient
Imports Telerik.Windows.Controls.RadWindowInteropHelper
Imports System.Text
Imports System.Windows.Markup
Imports System.Windows
Imports SPI
Imports ZendaTec
Imports SPIStdBaseWLib
Imports ValriRiaLib
Imports SPIEMailLib
Imports System.Runtime.CompilerServices
Imports SyncCommonLib
Imports ElvaVo.MFTEnums
Imports SPIModServices
Imports LandaRia
Imports SPIComServiceSetLib
Imports QuaroTo
Imports SPISqlLib
Imports ElvaVo
Imports SyncSQLDBLib
Imports SPISyncObjLib
Imports GalbeTec

Namespace SyncDesktop
Partial Public Class SureSyncUI
  Inherits System.Windows.Controls.UserControl

#Region "Code From ClientMain"

  ''' <summary>
  ''' Hands the work to a new BrowseFolderForm owned by the application's main window, which fills
  ''' the ByRef agent credentials and Options. Returns True only when the form's GetFolder does. An
  ''' exception goes to SPI_AssertNotify and the method returns False.
  ''' </summary>
  Public Function GetFolder(ByVal RootInfo As RootPath, ByRef AgentUserId As String, ByRef AgentPassword As String, Optional ByVal Caption As String = "", Optional ByRef Options As Integer = 0) As Boolean
    Dim iEntry As Integer
    Dim RetVal As Boolean = False
    Try
      ' The token returned here reaches MELRADEXExit in the Finally, so the trace enter and exit
      ' stay paired even when the dialog throws.
      iEntry = cSPI.MELRADEXEnter("SureSyncUI.GetFolder", MELRADEXBase.EnterExitTraceLevels.FuncProcs)
      Dim newWindow As New BrowseFolderForm
      newWindow.Owner = Application.Current.MainWindow
      If newWindow.GetFolder(RootInfo, AgentUserId, AgentPassword, Options, DirectCast(ParentWindow, System.Windows.Window)) Then
        RetVal = True
      End If
    Catch ex As Exception
      SPI_AssertNotify(ex)
    Finally
      cSPI.MELRADEXExit(iEntry)
    End Try
    Return RetVal
  End Function

  ''' <param name="ProcSubfolders">If we are getting subfolders for min body part, we expect ProcSubFolders to be false 
  ''' since this processes as part of each rule. For compare allow selection of subFolders to also process</param>
  Public Function GetSubFolders(ByRef SubFolderList As String, ByVal Paths() As RootPath, ByVal Agents() As Integer, ByVal ProcSubfolders As Boolean) As Boolean
    Dim iEntry As Integer
    Dim RetVal As Boolean = False
    Try
      iEntry = cSPI.MELRADEXEnter("SureSyncUI.GetSubFolders", MELRADEXBase.EnterExitTraceLevels.FuncProcs)
      Dim newwindow As New BrowseFolderForm
      newwindow.Owner = Application.Current.MainWindow
      If newwindow.GetSubFolders(SubFolderList, Paths, Agents, DirectCast(ParentWindow, System.Windows.Window), ProcSubfolders) Then
        RetVal = True
      End If
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me)
    Finally
      cSPI.MELRADEXExit(iEntry)
    End Try
    Return RetVal
  End Function

  ''' <summary>
  ''' The order of the checks matters. Every Exit Sub skips the SendChangeRec call at the end, so
  ''' preview, restore, scheduler-processing and lookup-failure changes are never forwarded. Only
  ''' changes that fall through every block are sent, and SkipSendChanges suppresses even those.
  ''' </summary>
  Private Sub CheckActionsForInternalObjectChange(ByVal ObjChange As ObjectChange, Optional ByVal SkipSendChanges As Boolean = False, Optional ByVal ParentFolder As TreeObjectItem = Nothing)
    Dim iEntry As Integer
    Try
      iEntry = cSPI.MELRADEXEnter("SureSyncUI.CheckActionsForInternalObjectChange", MELRADEXBase.EnterExitTraceLevels.FuncProcs)
      Dim SelectedDesktopTv As TreeObjectItem
      ' Changes flagged as coming from the service are neither acted on nor forwarded.
      If (ObjChange.Flags And MFTEnums.ObjectChangeFlags.FromServiceChange) = MFTEnums.ObjectChangeFlags.FromServiceChange Then
        Exit Sub
      End If
      'handle requests to run now
      If (ObjChange.Flags And ObjectChangeFlags.BeginPreviewMode) <> 0 Then
        'from status collector
        If (ObjChange.Flags And ObjectChangeFlags.RestorePreviewSession) <> 0 Then
          ' Restore sessions from the status collector ask the user to choose preview or restore.
          ' The current override cursor is saved and forced to Arrow while the dialog is up, then
          ' restored after the dialog.
          Dim DisplayPreview As New PreviewRestoreForm
          DisplayPreview.Owner = Application.Current.MainWindow
          Dim Old_Cursor = System.Windows.Input.Mouse.OverrideCursor
          System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
          If DisplayPreview.ShowDialog() Then
            SelectedDesktopTv = CType(treeObjects.SelectedItem, TreeObjectItem)

            ' The job is taken from the tree selection. A rule-type change uses the rule's parent
            ' job, a job-definitions node uses its JobItem, and anything else is cast straight to
            ' a job. CType throws if the selection is another type, and the Catch reports that.
            If DisplayPreview.UserChoice = PreviewRestoreForm.PreviewRestoreChoice.PreviewNow Then
              Dim DesktopJob As DesktopJobItem
              If ObjChange.PropertyType = ElvaVo.MELRADEXEnums.PropertyPageTypes.RuleTypes Then
                DesktopJob = (CType(SelectedDesktopTv, DesktopRuleItem)).ParentJobItem
              ElseIf SelectedDesktopTv.FolderType = TreeObjectItem.TreeObjectType.JobDefinitions Then
                DesktopJob = (CType(SelectedDesktopTv, JobDefinitionItem)).JobItem
              Else
                DesktopJob = CType(SelectedDesktopTv, DesktopJobItem)
              End If
              ' ConfirmRun is False because the user already chose in the dialog. AsPreview makes
              ' RunJobNow launch SyncPreview.exe and omit the /2 /3 /4 id switches.
              RunJobNow(DesktopJob, False, AsPreview:=True)
              Exit Sub

            ElseIf DisplayPreview.UserChoice = PreviewRestoreForm.PreviewRestoreChoice.RunRestore Then
              Dim DesktopJob As DesktopJobItem
              If ObjChange.PropertyType = ElvaVo.MELRADEXEnums.PropertyPageTypes.RuleTypes Then
                DesktopJob = (CType(SelectedDesktopTv, DesktopRuleItem)).ParentJobItem
              ElseIf SelectedDesktopTv.FolderType = TreeObjectItem.TreeObjectType.JobDefinitions Then
                DesktopJob = (CType(SelectedDesktopTv, JobDefinitionItem)).JobItem
              Else
                DesktopJob = CType(SelectedDesktopTv, DesktopJobItem)
              End If
              ' A restore is started as a normal run, with no preview, no trial and no
              ' confirmation prompt.
              RunJobNow(DesktopJob, False, AsTrialRun:=False)
            End If
          End If
          DisplayPreview = Nothing
          System.Windows.Input.Mouse.OverrideCursor = Old_Cursor
          Exit Sub
        Else
          ' The preview prompt appears only when optPreviewPrompt is on. If the option is off or
          ' the user declines, execution falls through to the remaining checks and the change is
          ' eventually forwarded.
          If (Globals.cSyncCommon.optPreviewPrompt AndAlso
                g_WPFThemes.DisplayConfirm("It is recommended that you preview or use a Trail Run of your job before you run it. An error in a Rule could destroy files or produce unexpected results. " & vbCrLf & vbCrLf &
                                           "Would you like to preview this job now? ")) Then
            SelectedDesktopTv = CType(treeObjects.SelectedItem, TreeObjectItem)
            Dim DesktopJob As DesktopJobItem
            If ObjChange.PropertyType = ElvaVo.MELRADEXEnums.PropertyPageTypes.RuleTypes Then
              ' With nothing selected, for example from the monitor screens, the ParentFolder
              ' argument is used. A Rule maps to its parent job, and a RuleWrapper climbs to its
              ' parent JobDefinitionItem and then to that item's job.
              If SelectedDesktopTv Is Nothing Then
                SelectedDesktopTv = ParentFolder
              ElseIf SelectedDesktopTv.FolderType = TreeObjectItem.TreeObjectType.Rule Then
                SelectedDesktopTv = (CType(SelectedDesktopTv, DesktopRuleItem)).ParentJobItem
              ElseIf SelectedDesktopTv.FolderType = TreeObjectItem.TreeObjectType.RuleWrapper Then
                SelectedDesktopTv = SelectedDesktopTv.ParentFolder
                SelectedDesktopTv = (CType(SelectedDesktopTv, JobDefinitionItem)).JobItem 'From monitor screens
              End If
            End If
            If SelectedDesktopTv.FolderType = TreeObjectItem.TreeObjectType.JobDefinitions Then
              DesktopJob = (CType(SelectedDesktopTv, JobDefinitionItem)).JobItem
            Else
              DesktopJob = CType(SelectedDesktopTv, DesktopJobItem)
            End If
            ' Because AsPreview is set, RunJobNow skips its own confirmation, so ConfirmRun True
            ' adds no second prompt here.
            RunJobNow(DesktopJob, True, AsPreview:=True)
            Exit Sub
          End If
        End If
      End If

      ' A monitor-type change with the Processing status bit set starts the matching schedule.
      ' Sync-endpoint schedules and unknown ids are ignored, and in every case the change is not
      ' forwarded.
      If (ObjChange.NewStatus And ElvaVo.MELRADEXEnums.ObjectStatusFlags.Processing) <> 0 AndAlso ObjChange.PropertyType = ElvaVo.MELRADEXEnums.PropertyPageTypes.MonitorTypes Then
        'From scheduler
        Dim SchedItem As DesktopScheduleItem = m_DesktopFoldersSet.GetScheduleBySchedDesktopIds(CType(ObjChange.FolderId, TreeObjectItem.TreeObjectType), ObjChange.ScheduleId)
        If SchedItem IsNot Nothing Then
          If Not SchedItem.IsSyncEndpointObject Then
            RunJobNow(SchedItem, False)
          End If
        End If
        Exit Sub
      End If

      ' Control Panel edits to schedules or monitors reload the server list first, so a changed
      ' ServerId or scheduler flag is seen before a scheduler is chosen.
      If (ObjChange.Flags And MFTEnums.ObjectChangeFlags.FromControlPanel) <> 0 Then
        If ObjChange.PropertyType = ElvaVo.MELRADEXEnums.PropertyPageTypes.ScheduleTypes OrElse ObjChange.PropertyType = ElvaVo.MELRADEXEnums.PropertyPageTypes.MonitorTypes Then
          ' Need to be sure we have latest list of servers and services to make sure we can run this schedule or job from a service that is running
          ' If ServerId on server was altered by Control Panel.
          Globals.ServerSet.InitializeFromDatabase()
          'Double check schedule option to choose a specific server or if this job is running on any server (then we can run until a scheduler is found)
          Dim SchedItem As DesktopScheduleItem = m_DesktopFoldersSet.GetScheduleBySchedDesktopIds(CType(ObjChange.FolderId, TreeObjectItem.TreeObjectType), ObjChange.ScheduleId)
          ' If the schedule cannot be found, the lookup keys are logged when logging is active,
          ' and the method stops without forwarding the change.
          If SchedItem Is Nothing Then
            If cSPI.cMELRADEXLog.LogIsActive Then
              cSPI.cMELRADEXLog.InsertMsg(String.Format("Could not locate Schedule for DesktopId={0}, ScheduleId={1}", ObjChange.FolderId, ObjChange.ScheduleId), True, True)
            End If
            Exit Sub
          End If
          ' With no named scheduler, or run-on-any-server set, a scheduler is activated only when
          ' no busy one exists. If activation fails, an alert is picked by property type, Active
          ' status and whether any scheduler is defined. Processing then continues, so the change
          ' is still forwarded.
          If String.IsNullOrEmpty(SchedItem.DesiredScheduler) OrElse SchedItem.RunOnAnyServer Then
            If FirstBusySchedulerDefined Is Nothing Then
              If Not ParentWindow.ActivateScheduler(MainWindow.LoadSchedPrompt.firstprompt) Then
                'User unable to specify a scheduler, so cancel activation of this job
                If ObjChange.PropertyType = ElvaVo.MELRADEXEnums.PropertyPageTypes.ScheduleTypes Then
                  If (ObjChange.NewStatus And ElvaVo.MELRADEXEnums.ObjectStatusFlags.Active) <> 0 Then
                    g_WPFThemes.DisplayAlert(SPICommonSource.SPI_Msg(5203))
                  ElseIf FirstSchedulerDefined IsNot Nothing Then
                    g_WPFThemes.DisplayAlert(SPICommonSource.SPI_Msg(5204))
                  Else
                    g_WPFThemes.DisplayAlert(SPICommonSource.SPI_Msg(5205) & " ")
                  End If
                Else
                  If FirstSchedulerDefined IsNot Nothing Then
                    g_WPFThemes.DisplayAlert(SPICommonSource.SPI_Msg(5206))
                  Else
                    g_WPFThemes.DisplayAlert(SPICommonSource.SPI_Msg(5679))
                  End If
                End If
              End If
            End If
          Else
            'Confirm the desired server is a scheduler or wait for this scheduler
            Dim IsValid As Boolean = False
            ' For a named scheduler, the server list is scanned for a server with a scheduler
            ' whose name matches case-insensitively. If none matches, an alert is shown and the
            ' change is dropped. Otherwise ActivateScheduler is asked to wait for that server, and
            ' its result is ignored.
            For Each serv As MELRADEXServerItem In Globals.ServerSet.Servers
              If serv.HasScheduler AndAlso serv.ServerName.Equals(SchedItem.DesiredScheduler, StringComparison.InvariantCultureIgnoreCase) Then
                IsValid = True
                Exit For
              End If
            Next
            If Not IsValid Then
              g_WPFThemes.DisplayAlert(String.Format(SPICommonSource.SPI_Msg(3195), SchedItem.DesiredScheduler) &
                                       String.Format(SPICommonSource.SPI_Msg(5196), SchedItem.PropTypeName))
              Exit Sub
            Else
              'Wait for 1 scheduler to activate
              ParentWindow.ActivateScheduler(MainWindow.LoadSchedPrompt.firstprompt, SchedItem.DesiredScheduler)
            End If
          End If
        End If
      End If

      ' When a job is removed, every schedule and monitor in every desktop folder reloads its
      ' available jobs, so the removed job is no longer offered. Cast(Of DesktopScheduleItem)
      ' throws if a folder holds any other item type.
      If (ObjChange.PropertyType = ElvaVo.MELRADEXEnums.PropertyPageTypes.JobTypes AndAlso (ObjChange.Flags And MFTEnums.ObjectChangeFlags.Remove) = MFTEnums.ObjectChangeFlags.Remove) Then
        Dim dft As DesktopFolder
        For Each dft In m_DesktopFoldersSet.DesktopFoldersCollection()
          If dft.SchedulesSystemFolder IsNot Nothing Then
            For Each sched As DesktopScheduleItem In dft.SchedulesSystemFolder.FolderObjects.Cast(Of DesktopScheduleItem)()
              sched.LoadAvailableJobs()
            Next
          End If
          If dft.MonitorsSystemFolder IsNot Nothing Then
            For Each sched As DesktopScheduleItem In dft.MonitorsSystemFolder.FolderObjects.Cast(Of DesktopScheduleItem)()
              sched.LoadAvailableJobs()
            Next
          End If
        Next
      End If

      ' Only changes that were not consumed by the blocks above reach this point.
      If Not SkipSendChanges Then
        SendChangeRec(ObjChange)
      End If
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me)
    Finally
      cSPI.MELRADEXExit(iEntry)
    End Try
  End Sub

  ''' <summary>
  ''' Starts a job, restore, schedule, monitor or SQL-protection schedule in a separate process.
  ''' When DesktopObject is Nothing, ScheduleId is tried before RelationId. The ObjName argument is
  ''' always overwritten with the resolved object's name.
  ''' </summary>
  Public Sub RunJobNow(ByVal DesktopObject As TreeObjectItem, Optional ByVal ConfirmRun As Boolean = True, Optional ByVal ScheduleId As Integer = 0, Optional ByVal RelationId As Integer = 0,
                       Optional ByVal PropertyType As ElvaVo.MELRADEXEnums.PropertyPageTypes = ElvaVo.MELRADEXEnums.PropertyPageTypes.NotSet, Optional ByVal ObjName As String = "", Optional ByVal AsPreview As Boolean = False, Optional ByVal AsTrialRun As Boolean = False, Optional ByVal SQLBkupType As ElvaVo.MELRADEXEnums.SQL_BackupTypes = ElvaVo.MELRADEXEnums.SQL_BackupTypes.Unknown)
    Dim CmdLineSB As New StringBuilder(512)
    Dim JobName As String
    Dim iEntry As Integer
    Dim SchedServer As MELRADEXServerItem

    Try
      iEntry = cSPI.MELRADEXEnter("SureSyncUI.RunJobNow", MELRADEXBase.EnterExitTraceLevels.FuncProcs)

      Dim DesktopSched As DesktopScheduleItem = Nothing
      Dim DesktopJob As DesktopJobItem = Nothing

      ' Only the first desktop folder that holds the id is used. With both ids zero, or no match,
      ' the method beeps and returns.
      If DesktopObject Is Nothing Then
        If ScheduleId <> 0 Then
          For Each dft In m_DesktopFoldersSet.DesktopFoldersCollection()
            DesktopObject = dft.GetScheduleItem(ScheduleId)
            If DesktopObject IsNot Nothing Then Exit For
          Next
        ElseIf RelationId <> 0 Then
          For Each dft In m_DesktopFoldersSet.DesktopFoldersCollection()
            DesktopObject = dft.GetRelationItem(RelationId)
            If DesktopObject IsNot Nothing Then Exit For
          Next
        End If

        If DesktopObject Is Nothing Then
          Beep()
          Exit Sub
        End If
      End If
      ' Sync-endpoint objects never run from here, and SQL-protection objects run only when they
      ' are schedules.
      If DesktopObject.IsSyncEndpointObject Then
        Exit Sub
      End If
      If DesktopObject.IsSqlProtectionObject AndAlso DesktopObject.FolderType <> TreeObjectItem.TreeObjectType.Schedule Then
        Exit Sub
      End If

      Dim ObjDesc As String
      ' Unsaved edits must be applied or cancelled before the launch. The prompt calls the object
      ' a "Job" for job nodes and a "Schedule" for every other type.
      If Not DesktopObject.IsSureSyncObject AndAlso DesktopObject.HasChanges Then
        ObjDesc = "Schedule"
        If DesktopObject.FolderType = TreeObjectItem.TreeObjectType.Job Then
          ObjDesc = "Job"
        End If
        If g_WPFThemes.DisplayConfirm(String.Format(SPICommonSource.SPI_Msg(6068) &
                                                        SPICommonSource.SPI_Msg(808), ObjDesc)) Then
          DesktopObject.ApplyUpdates()
        Else
          DesktopObject.CancelUpdates()
        End If
      End If

      ' After this block exactly one of DesktopSched and DesktopJob is set. A rule resolves to its
      ' parent job, and any other non-schedule object is cast to a job.
      If DesktopObject.FolderType = TreeObjectItem.TreeObjectType.Schedule Then
        DesktopSched = DirectCast(DesktopObject, DesktopScheduleItem)
        ObjName = DesktopSched.ObjectName
      Else
        If DesktopObject.FolderType = TreeObjectItem.TreeObjectType.Rule Then
          DesktopJob = (CType(DesktopObject, DesktopRuleItem)).ParentJobItem
        Else
          DesktopJob = CType(DesktopObject, DesktopJobItem)
        End If
        ObjName = DesktopJob.ObjectName
      End If

      ' This template is filled with a kind word and the object name. SQL-protection schedules use
      ' their own template instead.
      JobName = SPICommonSource.SPI_Msg(739)

      Dim FolderIdArg As Integer = 0
      Dim ScheduleIdArg As Integer = 0
      Dim JobIdArg As Integer = 0
      ' The ids for the unused kind stay 0. For example, a job with folder id 3 and job id 17
      ' later yields " /23 /30 /417 ".
      If DesktopSched IsNot Nothing Then
        FolderIdArg = DesktopSched.ParentDesktopFolder.DesktopFolderId
        ScheduleIdArg = DesktopSched.ScheduleId
        ' The switch depends on the kind: monitors use /M, SQL and plain schedules use /S, and
        ' jobs and restores both use /R. Embedded quotes are doubled, so My "A" job becomes /R"My
        ' ""A"" job".
        If DesktopSched.IsMonitor Then
          JobName = String.Format(JobName, "Real-Time Monitor", ObjName)
          CmdLineSB.Append(" /M""" & Replace(ObjName, """", """""") & """ ")
        ElseIf DesktopSched.IsSqlProtectionObject Then
          ' The backup description defaults to message 6069 unless the backup type is differential
          ' or full.
          Dim SQLBkupMsg As String = SPICommonSource.SPI_Msg(6069)
          If SQLBkupType = ElvaVo.MELRADEXEnums.SQL_BackupTypes.DifferentialBackup Then
            SQLBkupMsg = SPICommonSource.SPI_Msg(6070)
          ElseIf SQLBkupType = ElvaVo.MELRADEXEnums.SQL_BackupTypes.FullBackup Then
            SQLBkupMsg = SPICommonSource.SPI_Msg(6071)
          End If
          JobName = String.Format(SPICommonSource.SPI_Msg(6072), ObjName, SQLBkupMsg)
          CmdLineSB.Append(" /S""" & Replace(ObjName, """", """""") & """ ")
          ' The backup type is passed when a confirmation was requested or a specific type was
          ' given. Otherwise, the /B switch is left off.
          If ConfirmRun OrElse SQLBkupType <> ElvaVo.MELRADEXEnums.SQL_BackupTypes.Unknown Then
            CmdLineSB.AppendFormat(" /B{0} ", CInt(SQLBkupType))
          End If
        Else
          JobName = String.Format(JobName, "Schedule", ObjName)
          CmdLineSB.Append(" /S""" & Replace(ObjName, """", """""") & """ ")
        End If
      Else
        FolderIdArg = DesktopJob.ParentDesktopFolder.DesktopFolderId
        JobIdArg = DesktopJob.JobId
        If DesktopJob.IsRestore Then
          JobName = String.Format(JobName, "Restore", ObjName)
          CmdLineSB.Append(" /R""" & Replace(ObjName, """", """""") & """ ")
        Else
          JobName = String.Format(JobName, "Job", ObjName)
          CmdLineSB.Append(" /R""" & Replace(ObjName, """", """""") & """ ")
        End If
      End If

      ' Previews get no folder, schedule or job id switches.
      If Not AsPreview Then
        CmdLineSB.AppendFormat(" /2{0} /3{1} /4{2} ",
                               FolderIdArg, ScheduleIdArg, JobIdArg)
      End If

      ' Only non-preview runs with ConfirmRun set ask the user. Trial runs show a longer five-part
      ' prompt at width 500, and other runs show the filled JobName text. Declining returns before
      ' anything is launched.
      If ConfirmRun AndAlso Not AsPreview Then
        Dim Result As Boolean
        If AsTrialRun Then
          Result = g_WPFThemes.DisplayConfirm(String.Format(SPICommonSource.SPI_Msg(4678), ObjName) & vbCrLf &
                                           SPICommonSource.SPI_Msg(4679) & SPICommonSource.SPI_Msg(5193) &
                                           SPICommonSource.SPI_Msg(4681) & SPICommonSource.SPI_Msg(4682), , , , , 500)
        Else
          Result = g_WPFThemes.DisplayConfirm(String.Format(JobName))
        End If
        If Not Result Then
          Exit Sub
        End If
      End If

      'Confirm Permission to run current user
      If (DesktopObject.Permissions And ElvaVo.MELRADEXEnums.PermissionGrantedFlags.Read) = 0 Then
        ' The Read permission bit is checked on the object that was passed in or looked up, not on
        ' the parent job resolved from a rule.
        g_WPFThemes.DisplayAlert(String.Format(SPICommonSource.SPI_Msg(5194), DesktopObject.PropTypeName))
        Exit Sub
      End If

      ' The scheduler check uses the job when one was resolved, and otherwise the schedule.
      Dim JobDesktopObjectItem As TreeObjectItem = DesktopSched
      If DesktopJob IsNot Nothing Then
        JobDesktopObjectItem = DesktopJob
      End If
      SchedServer = Nothing
      ' False cancels the run. True with SchedServer left Nothing means no specific scheduler was
      ' chosen, so the local service item is used below.
      If Not GetScheduler(JobDesktopObjectItem, SchedServer) Then
        Exit Sub
      End If

      ' The busy indicator is cleared by DesktopBusyEnd in the Finally on every exit path.
      ParentWindow.DesktopBusyStart(String.Format(SPICommonSource.SPI_Msg(5195), DesktopObject.PropTypeName))

      Dim ServiceItem As SPIComServiceSetLib.ComServiceItem
      ' With a scheduler server, its communications service is used and /L passes that service's
      ' access name for status. The local service adds no /L switch.
      If SchedServer IsNot Nothing Then
        ServiceItem = SchedServer.ComService
        'connect to status service on current scheduler
        CmdLineSB.AppendFormat("/L""{0}"" ", Replace(ServiceItem.AccessName, """", """"""))
      Else
        ServiceItem = ServiceSet.LocalServiceItem
      End If
      ' After reconnecting, the check counts all status services rather than re-testing this
      ' ServiceItem. The launch is abandoned only when none exist at all.
      If Not ServiceItem.StatusConnected Then
        ConnectToStatusServices()
        If StatusServices.Count = 0 Then
          g_WPFThemes.DisplayAlert("No agent is active to supply status. Please start the SureSync Communications Agent service on the machine where your job will run and then try again. ")
          Exit Sub
        End If
      End If

      Dim CFSConfig As ConnectionConfig
      ' /5 packs the binding type, encryption type, port and an empty fourth field separated by
      ' "!". For example, 1, 2 and port 8080 give /5"1!2!8080!". /8 carries the service's server
      ' name and /9 the configuration's access name.
      CFSConfig = ServiceSet.clsValriRia.FindOrCreateServiceConfig(ServiceItem.ComServerName).DestExchangeConfig
      CmdLineSB.AppendFormat("/5""{0}!{1}!{2}!{3}"" /8""{4}"" /9""{5}"" ",
                               CInt(CFSConfig.BindingType), CInt(CFSConfig.EncryptionType), CFSConfig.Port, "", Replace(ServiceItem.ComServerName, """", """"""), Replace(CFSConfig.AccessName, """", """"""))
      CFSConfig = Nothing

      ' /XT marks a trial run.
      If AsTrialRun Then
        CmdLineSB.Append("/XT ")
      End If

      Dim cShellToRun As String
      ' Previews start SyncPreview.exe and all other runs start SyncStatusD.exe, both from the
      ' application path.
      If AsPreview Then
        cShellToRun = SPICommonSource.AppPath & "SyncPreview.exe"
      Else
        cShellToRun = SPICommonSource.AppPath & "SyncStatusD.exe"
      End If
      ' The SQL server, failover partner and database name are always passed. The register values
      ' are added only when non-empty.
      CmdLineSB.AppendFormat(" /I""{0}"" /H""{1}"" /D""{2}"" ", cSyncDBAccess.SQLServerName, cSyncDBAccess.SQLFailoverPartner, cSyncDBAccess.SQLDatabaseName)
      'Always add the register info so we can connect to online help if needed
      If Not String.IsNullOrEmpty(cSyncDBAccess.Register1) Then
        CmdLineSB.AppendFormat(" /$""{0}"" ", cSyncDBAccess.Register1)
      End If
      If Not String.IsNullOrEmpty(cSyncDBAccess.Register2) Then
        CmdLineSB.AppendFormat(" /#""{0}"" ", cSyncDBAccess.Register2)
      End If

      CmdLineSB.Append("/7" & cSyncCommon.GetDatabaseGUID() & " ")
      CmdLineSB.Append("/C""" & Replace(SPIStdBaseWLib.MachineName.LocalMachine.ComputerName, """", """""") & """ ")
      CmdLineSB.Append("/U""" & Replace(Environment.UserDomainName & "\" & Environment.UserName, """", """""") & """ ")
      If Len(cSPI.cMELRADEXLog.LogFolder) > 0 Then
        CmdLineSB.Append("/P""" & cSPI.cMELRADEXLog.LogFolder & """ ")
      End If
      If Globals.cSyncCommon.OptTraceUserInterface Then
        If Globals.OptTraceWrap Then
          CmdLineSB.Append("/TW ")
        Else
          CmdLineSB.Append("/T ")
        End If
      End If

      'Save variables in this function to be used in this thread to avoid accessing variables on a different thread (which tries to update UI elements)
      Dim cCommand As String = """" & cShellToRun & """ " & CmdLineSB.ToString
      ' The full command line is logged before launch when logging is active.
      If cSPI.cMELRADEXLog.LogIsActive Then
        cSPI.cMELRADEXLog.InsertMsg("Shell: " & cCommand, True, True)
      End If
      ' Shell runs on a thread-pool task with Wait False and captures only the finished command
      ' string. The UI thread then sleeps for two seconds with the busy indicator still shown, so
      ' DesktopBusyEnd runs only after that pause.
      Task.Factory.StartNew(
        Sub()
          Interaction.Shell(cCommand, AppWinStyle.NormalFocus, Wait:=False)
        End Sub)
      System.Threading.Thread.Sleep(2000)

      CmdLineSB = Nothing
      Exit Sub

    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me)
    Finally
      ParentWindow.DesktopBusyEnd()
      cSPI.MELRADEXExit(iEntry)
    End Try
  End Sub

  ''' <summary>
  ''' Returns True to proceed. SchedServer is set to a scheduler server, or left Nothing to run
  ''' through the local service. Under the Services product category, it returns True at once with
  ''' no server.
  ''' </summary>
  Private Function GetScheduler(ByVal DesktopObj As TreeObjectItem, ByRef SchedServer As MELRADEXServerItem) As Boolean
    Dim RetVal As Boolean = False
    Dim iEntry As Integer, DesktopScheduler As String = ""
    SchedServer = Nothing
    Try
      iEntry = cSPI.MELRADEXEnter("SureSyncUI.GetScheduler", MELRADEXBase.EnterExitTraceLevels.FuncProcs)

      'Note: This code executes only when the desktop is connected to a service on a scheduler machine.
      If cSPI.ProductCategory = MELRADEXBase.ProductCategories.Services Then
        RetVal = True
        ' A GoTo that leaves the Try still runs the Finally, so the trace exit is recorded before
        ' exit_function.
        GoTo exit_function
      End If

      'Check if this object was set to run on a different scheduler than what we are currently successfully connected to
      '   -scan the services for the busy scheduler

      Globals.ServerSet.InitializeFromDatabase()

      Dim RequireScheduler As Boolean = False
      Dim LaunchFirstScheduler As Boolean = False
      Dim DesktopSchedItem As DesktopScheduleItem = Nothing
      ' Only schedules with a named DesiredScheduler take this branch. Jobs, and schedules without
      ' a name, go straight to the busy-scheduler scan.
      If DesktopObj.FolderType = TreeObjectItem.TreeObjectType.Schedule Then
        DesktopSchedItem = DirectCast(DesktopObj, DesktopScheduleItem)
        DesktopScheduler = DesktopSchedItem.DesiredScheduler
        If Not String.IsNullOrEmpty(DesktopScheduler) Then
          RequireScheduler = DesktopSchedItem.RunOnAnyServer
          '   -get the ServerItem to run this on from the servers in desktop
          SchedServer = Globals.ServerSet.FindServerByName(DesktopScheduler)
          ' Only a server that is found but lacks a scheduler is rejected. A name that matches no
          ' server leaves SchedServer Nothing, yet still goes on to ActivateScheduler.
          If SchedServer IsNot Nothing AndAlso Not SchedServer.HasScheduler Then
            SchedServer = Nothing
          Else
            LaunchFirstScheduler = True
          End If
          If Not LaunchFirstScheduler Then
            g_WPFThemes.DisplayAlert(String.Format(SPICommonSource.SPI_Msg(3195), DesktopScheduler) &
                                                   String.Format(SPICommonSource.SPI_Msg(5196), DesktopObj.PropTypeName))
            GoTo exit_function
          Else
            ' Successful activation returns True with the named server. If activation fails and
            ' RunOnAnyServer is set, the user decides whether to continue. Otherwise execution
            ' falls through to the scan below.
            If ParentWindow.ActivateScheduler(MainWindow.LoadSchedPrompt.firstprompt, DesktopScheduler) Then
              RetVal = True
              GoTo exit_function
            Else
              If RequireScheduler Then
                If g_WPFThemes.DisplayConfirm(String.Format(SPICommonSource.SPI_Msg(5197), DesktopObj.PropTypeName, DesktopScheduler) &
                                              String.Format(SPICommonSource.SPI_Msg(5198), DesktopObj.PropTypeName),, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400, True) Then
                  RetVal = True
                  GoTo exit_function
                Else
                  GoTo exit_function
                End If
              End If
            End If
          End If

        End If
      End If

      ' SchedServer is not reset first, so a named server from the branch above stays selected
      ' unless a busy scheduler is found. When several schedulers are busy, the last one in the
      ' list wins because the loop does not exit early.
      For Each serv As MELRADEXServerItem In ServerSet.Servers
        If serv.HasScheduler AndAlso serv.SchedBusyProcessId <> 0 Then
          SchedServer = serv
        End If
      Next
      ' When no scheduler was found, the user may still proceed, and SchedServer stays Nothing.
      If SchedServer Is Nothing Then
        If g_WPFThemes.DisplayConfirm(
          SPICommonSource.SPI_Msg(5199) &
          String.Format(SPICommonSource.SPI_Msg(5198), DesktopObj.PropTypeName) & vbCrLf & vbCrLf &
          SPICommonSource.SPI_Msg(6421) & SPICommonSource.SPI_Msg(6422),,, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400, True) Then
          RetVal = True
        End If
      Else
        RetVal = True
      End If

    Catch ex As Exception
      ' After an exception, RetVal keeps whatever value it held when the exception was thrown.
      SPI_AssertNotify(ex)
    Finally
      cSPI.MELRADEXExit(iEntry)
    End Try
' Reached both by the GoTo jumps and by normal flow, after the Finally has already run.
exit_function:
    Return RetVal
  End Function

#End Region


End Class

End Namespace
