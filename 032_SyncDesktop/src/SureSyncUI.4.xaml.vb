' Runs three commands from the tree view for schedules and jobs: rescanning root files, scanning
' backup folders and deleting file history. Each public command reads the node selected in
' treeObjects and resolves it to a schedule or a job. It then asks the user to confirm or, for a
' busy job in the two scan commands, to enter a subfolder. For an idle object the work is done in
' the database: root checkpoints are reset, QueuedScans rows are added or delete requests are
' queued. For a busy object the scan commands send a live request to the agent's communication
' service on a background task through the two private Send methods, while DeleteFileHistory
' refuses. Every method pairs cSPI.MELRADEXEnter with MELRADEXExit in Finally and sends exceptions
' to DebugNotify.
Imports LandaRia
Imports ElvaVo
Imports ZendaTec
Imports QuaroTo
Imports SPIComServiceSetLib
Imports WelreRix
Imports SyncSQLDBLib
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Telerik.Windows.Controls.Navigation
Imports System.ServiceProcess
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Linq
Imports System.Data.SqlClient
Imports System.Data
Imports System.Runtime.CompilerServices
Imports Telerik.Windows.Data
Imports Telerik.Windows.Controls.TreeView
Imports System.ComponentModel
Imports SyncCommonLib

Namespace SyncDesktop
Partial Public Class SureSyncUI
    Inherits UserControl
    Implements INotifyPropertyChanged

#Region " MetaData Node Methods"

#Region " Rescan Files Methods"

#Region " Rescan Root Files Methods"


#End Region ' Rescan Root Files Methods

    ''' <summary>
    ''' Resets root checkpoints or asks the running agent to rescan, depending on whether the
    ''' selected job or schedule is busy. For an idle object, nonzero USNCheckpoint values are
    ''' zeroed in the database. For a busy object, control falls through to
    ''' SendRescanToStatusService.
    ''' </summary>
    Public Sub RescanFiles()
        Dim CurSub As Integer
        Dim CurExecId As Integer = 0
        Dim NewFolder As String = ""

        Dim PromptInfo() As String = New String() {"", ""}

        Dim Sched As DesktopScheduleItem = Nothing
        Dim Job As DesktopJobItem = Nothing

        Try
            ' The value returned here is passed back to MELRADEXExit in Finally. Finally runs on
            ' every Exit Sub below as well as after an exception.
            CurSub = cSPI.MELRADEXEnter("SureSyncUI.RescanFiles")
            If treeObjects.SelectedItem Is Nothing Then
                DisplayAlert(SPI_Msg(4684))
                Exit Sub
            End If

            ' A job-definition node is replaced by the job item it wraps. The later type checks,
            ' DesktopFolderId and PropTypeName then come from that job item.
            Dim SelObj As TreeObjectItem = treeObjects.SelectedItem
            If SelObj.FolderType = TreeObjectItem.TreeObjectType.JobDefinitions Then
                SelObj = CType(SelObj, JobDefinitionItem).JobItem
            End If

            Dim PromptMsg As String = ""
            Dim JobId As Integer = 0
            Dim BusyJobId As Guid
            Dim ScheduleId As Integer
            Dim Execid As Integer
            Dim ServerId As Integer
            Dim BusyMachine As String
            Dim JobKey As Guid

            ' Rules and rule wrappers resolve to their parent job, so a rescan always acts on a
            ' whole job or schedule. Any other node type is cast directly to a job item, and a
            ' cast that fails ends in the Catch.
            If SelObj.FolderType = TreeObjectItem.TreeObjectType.Schedule Then
                Sched = CType(SelObj, DesktopScheduleItem)
            ElseIf SelObj.FolderType = TreeObjectItem.TreeObjectType.JobDefinitions Then
                Job = CType(SelObj, JobDefinitionItem).JobItem
            ElseIf SelObj.FolderType = TreeObjectItem.TreeObjectType.RuleWrapper Then
                Job = CType(SelObj, DesktopRuleWrapper).RuleItem.ParentJobItem
            ElseIf SelObj.FolderType = TreeObjectItem.TreeObjectType.Rule Then
                Job = CType(SelObj, DesktopRuleItem).ParentJobItem
            Else
                Job = CType(SelObj, DesktopJobItem)
            End If

            ' The confirmation text depends on whether the schedule is a monitor or not, or
            ' whether the target is a job. If neither a schedule nor a job was resolved, the
            ' command ends.
            If Sched IsNot Nothing Then
                If Sched.IsMonitor Then
                    PromptMsg = SPI_Msg(5210)
                Else
                    PromptMsg = SPI_Msg(5211)
                End If
            ElseIf Job IsNot Nothing Then
                PromptMsg = SPI_Msg(5212)
            Else
                Exit Sub
            End If


            JobId = 0
            If Job IsNot Nothing Then
                Execid = Job.BusyExecId
                JobId = Job.JobId
                BusyJobId = Job.BusyJobId
                ServerId = Job.BusyAgentId
                BusyMachine = Job.BusyMachine
                ' ObjectIsBusy picks the branch. A busy job gets a subfolder prompt and a live
                ' request, while an idle job gets its checkpoints reset after confirmation.
                If ObjectIsBusy(Job, Execid) Then
                    Dim NewRootPath As String = ""
                    ' The prompt offers "\" as its default. Cancelling or clearing it gives an
                    ' empty string, which aborts the rescan.
                    NewRootPath = g_WPFThemes.DisplayPrompt(String.Format(SPI_Msg(6423) & SPI_Msg(6424), Job.ObjectName), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, "\")
                    If String.IsNullOrEmpty(NewRootPath) Then Exit Sub
                    NewRootPath = NewRootPath.Trim
                    If Len(NewRootPath) = 0 Then Exit Sub
                    ' Example: an entry of "  Data  " trims to "Data", becomes "\Data", and is
                    ' then passed through MELRADEX_BackslashAtEnd. A plain "\" skips both that
                    ' call and the character check.
                    If Not NewRootPath.StartsWith("\") Then NewRootPath = "\" & NewRootPath
                    If NewRootPath <> "\" Then
                        NewRootPath = cSPI.MELRADEX_BackslashAtEnd(NewRootPath)
                        ' Builds a regex character class from every character that
                        ' Path.GetInvalidPathChars returns. The characters are escaped so that
                        ' regex metacharacters stay literal, and a single match rejects the whole
                        ' entry.
                        Dim InvalidPathRegex As New Regex("[" + Regex.Escape(New String(Path.GetInvalidPathChars)) + "]")
                        If InvalidPathRegex.IsMatch(NewRootPath) Then
                            g_WPFThemes.DisplayAlert(
                                String.Format(SPI_Msg(6425) & SPI_Msg(6426), NewRootPath),
                                Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                            Exit Sub
                        End If
                    End If
                    ' Only this path sets NewFolder, so a rescan sent for a busy schedule carries
                    ' an empty subfolder.
                    NewFolder = NewRootPath
                Else
                    If g_WPFThemes.DisplayConfirm(PromptMsg, Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True) = False Then Exit Sub
                    Using SSE As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                        ' Zeros every nonzero USNCheckpoint for the root paths whose RelationId is
                        ' this job's id. Because of the nonzero filter, the affected-row count
                        ' shows whether anything changed, and that count picks between the two
                        ' messages.
                        If cSyncDBAccess.ExecuteSqlCommand(SSE,
                            "Update ck Set USNCheckpoint=0 from RootCheckpoints as ck inner join RootPaths as rp on rp.RootPathId = ck.RootPathId Where rp.RelationId=@P0 and ck.USNCheckpoint <> 0 ",
                            Job.JobId) > 0 Then
                            DisplayAlert(SPI_Msg(5213))
                        Else
                            DisplayAlert(SPI_Msg(5214))
                        End If
                    End Using
                    Exit Sub
                End If

            ElseIf Sched IsNot Nothing Then
                ' Schedules are confirmed before the busy check. Their ids are captured here so
                ' that the send below can use them.
                If g_WPFThemes.DisplayConfirm(PromptMsg, Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True) = False Then Exit Sub
                Execid = Sched.ExecId
                ScheduleId = Sched.ScheduleId
                ServerId = Sched.BusyAgentId
                BusyJobId = Sched.BusyJobId
                BusyMachine = Sched.BusyMachine
                JobKey = Sched.JobKey

                ' An idle schedule has checkpoints reset for all of its jobs. The SQL repeats the
                ' Busy and BetweenIntervals test against Schedules.Status. A schedule that became
                ' active after the in-memory status was read is therefore left alone and reports
                ' zero rows.
                If Sched.Status <> JobObjectStatus.Busy _
                    AndAlso Sched.Status <> JobObjectStatus.BetweenIntervals Then
                    Using SSE As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                        If cSyncDBAccess.ExecuteSqlCommand(SSE,
                        "Update ck Set USNCheckpoint=0 from RootCheckpoints as ck inner join RootPaths as rp on rp.RootPathId = ck.RootPathId inner join JobDefinitions as d on d.RelationId = rp.RelationId inner join Schedules as s on s.scheduleId = d.ScheduleId Where d.ScheduleId=@P0 and s.Status<>@P1 and s.Status<>@P2 and ck.USNCheckpoint <> 0 ",
                            Sched.ScheduleId, ElvaVo.SureSyncEnums.ScheduleStatus_Busy, ElvaVo.SureSyncEnums.ScheduleStatus_BetweenIntervals) > 0 Then
                            DisplayAlert(SPI_Msg(5215))
                        Else
                            DisplayAlert(String.Format(SPI_Msg(5216), Sched.PropTypeName))
                        End If
                    End Using
                    Exit Sub
                End If
            Else
                Exit Sub
            End If

            ' ServerId comes from BusyAgentId, and when it is 0 nothing is sent and no message
            ' appears. The send runs as a LongRunning task so that the service round trip does not
            ' block the UI thread.
            If ServerId <> 0 Then
                Task.Factory.StartNew(Sub() SendRescanToStatusService(ServerId, BusyJobId, JobId, ScheduleId, Execid, SelObj.DesktopFolderId, SelObj.PropTypeName, NewFolder, JobKey), TaskCreationOptions.LongRunning)
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(CurSub)
        End Try
    End Sub
#End Region ' Rescan Files Methods

#Region " Schedule / Job scan backup folders Methods"

    ''' <summary>
    ''' Requests a scan of backup root folders. An idle job or schedule gets QueuedScans rows for
    ''' its next execution. A busy one gets a live ScanBackupFolders command through
    ''' SendBackupScanToStatusService.
    ''' </summary>
    Public Sub ScanBackupFolders()
        Dim CurSub As Integer
        Dim CurExecId As Integer = 0
        Dim Sched As DesktopScheduleItem = Nothing
        Dim Job As DesktopJobItem = Nothing
        Dim PromptInfo() As String = New String() {"", ""}
        Dim NewFolder As String = ""

        Try
            CurSub = cSPI.MELRADEXEnter("SureSyncUI.ScanBackupFolders")
            If treeObjects.SelectedItem Is Nothing Then
                DisplayAlert("You must select a job in order to perform a scan. ")
                Exit Sub
            End If

            Dim SelObj As TreeObjectItem = treeObjects.SelectedItem
            If SelObj.FolderType = TreeObjectItem.TreeObjectType.JobDefinitions Then
                SelObj = CType(SelObj, JobDefinitionItem).JobItem
            End If

            Dim PromptMsg As String

            ' Rule nodes resolve to their parent job. Any other non-schedule node is cast directly
            ' to a job item.
            If SelObj.FolderType = TreeObjectItem.TreeObjectType.Schedule Then
                Sched = CType(SelObj, DesktopScheduleItem)
                If Sched.IsMonitor Then
                    PromptMsg = "Do you want to scan any Backup Root Folders used by this Real-Time Monitor? "
                Else
                    PromptMsg = "Do you want to scan any Backup Root Folders used by this Schedule? "
                End If
            Else
                If SelObj.FolderType = TreeObjectItem.TreeObjectType.Rule Then
                    Job = CType(SelObj, DesktopRuleItem).ParentJobItem
                Else
                    Job = CType(SelObj, DesktopJobItem)
                End If
                PromptMsg = "Do you want to scan the Backup Root Folders used by this Job? "
            End If

            Dim JobId As Integer = 0
            Dim BusyJobId As Guid
            Dim ScheduleId As Integer
            Dim Execid As Integer
            Dim ServerId As Integer
            Dim BusyMachine As String
            Dim JobKey As Guid

            ' Job and Rule nodes share the job branch, and any other type except Schedule exits
            ' without doing anything. In the busy cases, Exit Select skips the queueing code and
            ' falls through to the send below.
            Select Case SelObj.FolderType
                Case TreeObjectItem.TreeObjectType.Job, TreeObjectItem.TreeObjectType.Rule
                    Execid = Job.BusyExecId
                    If ObjectIsBusy(Job, Execid) Then
                        Dim NewRootPath As String = g_WPFThemes.DisplayPrompt(String.Format("If you wish to scan Backup Folders for {0}, you may enter a sub-folder in box below or leave as ""\"" to re-scan all Backup Folders. To abort the scan, click Cancel", Job.ObjectName), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, "\")
                        If String.IsNullOrEmpty(NewRootPath) Then Exit Sub
                        NewFolder = NewRootPath.Trim
                        ' Accepts "\" or any trimmed entry with no invalid path character, then
                        ' leaves the Select to send it. Unlike RescanFiles, no backslashes are
                        ' added here, so an entry of "Data" is sent as "Data".
                        If NewFolder = "\" OrElse Not New Regex("[" + Regex.Escape(New String(Path.GetInvalidPathChars)) + "]").IsMatch(NewFolder) Then Exit Select
                        g_WPFThemes.DisplayAlert(String.Format("Subfolder '{0}' contains one or more invalid path characters. ", NewFolder) & "Your scan request was aborted. ")
                        Exit Sub
                    End If
                    If g_WPFThemes.DisplayConfirm(PromptMsg, Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True) = False Then Exit Sub

                    Using SSE As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                        ' Looks for a queued scan already recorded for this job with the database
                        ' content id, the BackupFolderChanged reason and an empty trigger root
                        ' path. If one exists, the user is told and nothing new is added.
                        Dim Query = EntityHelper.ExecuteLinqQuery(Function() (From q In SSE.QueuedScans Where q.RelationId = Job.JobId AndAlso q.JobContentId = ContentId_Database AndAlso
                                              q.ScanReason = QueuedScanReason.BackupFolderChanged AndAlso q.TriggerRootPathId = Guid.Empty).Any,
                                               "AlreadyQueued")
                        If Query Then
                            DisplayAlert("This job was already scheduled to scan backup folders on the next execution. ")
                            Exit Sub
                        Else
                            ' The new row is due at once, because WhenToScan is set equal to
                            ' OrigWhenToScan and both hold the current UTC time. Flags, Priority
                            ' and ScanReason are written as the fixed values shown, and the scan
                            ' path is the whole root "\".
                            Dim ReScan As New QueuedScan
                            ReScan.Flags = 17
                            ReScan.FolderId = 0
                            ReScan.OpenRetryCount = 0
                            ReScan.OrigWhenToScan = Date.UtcNow
                            ReScan.Priority = 100
                            ReScan.QueuedScanId = Guid.NewGuid
                            ReScan.RelationId = Job.JobId
                            ReScan.RelativeScanPath = "\"
                            ReScan.RelativeScanPathKey = "\"
                            ReScan.RetryCount = 0
                            ReScan.ScanReason = 24
                            ReScan.TriggerRootPathId = Guid.Empty
                            ReScan.WhenToScan = ReScan.OrigWhenToScan
                            SSE.QueuedScans.Add(ReScan)
                            ' SaveChanges commits the row. The message then tells the user that
                            ' the scan happens on the next execution.
                            cSyncDBAccess.SaveChanges(SSE)
                            DisplayAlert("Backup Folders will be scanned on the next execution. ")
                        End If
                    End Using
                    Exit Sub

                Case TreeObjectItem.TreeObjectType.Schedule
                    If g_WPFThemes.DisplayConfirm(PromptMsg, Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True) = False Then Exit Sub
                    Execid = Sched.ExecId
                    ' A busy or between-intervals schedule leaves the Select so that a live
                    ' request is sent instead of queueing rows.
                    If Sched.Status = JobObjectStatus.Busy _
                        OrElse Sched.Status = JobObjectStatus.BetweenIntervals Then
                        Exit Select
                    End If
                    Using SSE As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                        ' One query returns the RelationId of every job in the schedule that is
                        ' not rule-based and has no matching queued scan yet. Repeated requests
                        ' therefore add nothing for jobs already covered. Example: three jobs, one
                        ' rule-based and one already queued, give a single RelationId.
                        Dim JobsToSchedule = EntityHelper.ExecuteLinqQuery(Function() (From j In SSE.JobDefinitions Where j.ScheduleId = Sched.ScheduleId AndAlso j.JobType <> JobTypes.RuleBased AndAlso
                                              Not (From q In SSE.QueuedScans Where q.RelationId = j.RelationId AndAlso
                                              q.JobContentId = ContentId_Database AndAlso q.ScanReason = QueuedScanReason.BackupFolderChanged AndAlso
                                              q.TriggerRootPathId = Guid.Empty).Any Select j.RelationId).ToList, "AlreadyQueued")
                        If JobsToSchedule.Count = 0 Then
                            DisplayAlert("Jobs were already scheduled to scan backup folders on the next execution. ")
                        Else
                            ' A row is added for each remaining job first, and all of them are
                            ' committed by one SaveChanges call.
                            For Each RelId In JobsToSchedule
                                Dim ReScan As New QueuedScan
                                ReScan.Flags = 17
                                ReScan.FolderId = 0
                                ReScan.OpenRetryCount = 0
                                ReScan.OrigWhenToScan = Date.UtcNow
                                ReScan.Priority = 100
                                ReScan.QueuedScanId = Guid.NewGuid
                                ReScan.RelationId = RelId
                                ReScan.RelativeScanPath = "\"
                                ReScan.RelativeScanPathKey = "\"
                                ReScan.RetryCount = 0
                                ReScan.ScanReason = 24
                                ReScan.TriggerRootPathId = Guid.Empty
                                ReScan.WhenToScan = ReScan.OrigWhenToScan
                                SSE.QueuedScans.Add(ReScan)
                            Next
                            cSyncDBAccess.SaveChanges(SSE)
                            DisplayAlert("Backup Folders will be scanned on the next execution. ")
                        End If
                    End Using
                    Exit Sub
                Case Else
                    Exit Sub
            End Select

            JobId = 0
            ' This point is reached only for busy objects. A schedule supplies its own agent, ids
            ' and key. A job supplies only JobId, agent and machine, so ScheduleId and JobKey keep
            ' their default values.
            If SelObj.FolderType = TreeObjectItem.TreeObjectType.Schedule Then
                ScheduleId = Sched.ScheduleId
                ServerId = Sched.BusyAgentId
                BusyJobId = Sched.BusyJobId
                BusyMachine = Sched.BusyMachine
                JobKey = Sched.JobKey
            Else
                JobId = Job.JobId
                ServerId = Job.BusyAgentId
                BusyMachine = Job.BusyMachine
            End If

            ' As in RescanFiles, nothing is sent when no agent id is recorded, and the send runs
            ' off the UI thread.
            If ServerId <> 0 Then
                Task.Factory.StartNew(Sub() SendBackupScanToStatusService(ServerId, BusyJobId, JobId, ScheduleId, Execid, SelObj.DesktopFolderId, SelObj.PropTypeName, NewFolder, JobKey), TaskCreationOptions.LongRunning)
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(CurSub)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a ReScanRoot CommandRequest and sends it through the ComService of the entry in
    ''' ServerSet for ServerId, then reports the outcome. It runs on the task started by
    ''' RescanFiles. Nothing is sent or shown when Execid is 0 or the entry has no ComService.
    ''' </summary>
    Private Sub SendRescanToStatusService(ServerId As Integer, BusyJobId As Guid, JobId As Integer, SchedId As Integer, Execid As Integer, DesktopFolderId As Integer,
            PropTypeName As String, SubFolderToScan As String, JobKey As Guid)
        Dim CurSub As Integer
        Dim Svc As ComServiceItem = Nothing

        Try
            CurSub = cSPI.MELRADEXEnter("SureSyncUI.SendRescanToStatusService")
            Svc = ServerSet.Item(ServerId).ComService
            If Execid <> 0 AndAlso Svc IsNot Nothing Then
                Dim Req As CommandRequest
                Req = New CommandRequest()
                ' The subfolder travels in CommandText here, whereas the backup-scan request puts
                ' it in FileName.
                Req.CommandText = SubFolderToScan
                Req.CommandType = CommandRequest.CommandTypes.ReScanRoot
                ' The string from GetDatabaseGUID is parsed into a Guid. A malformed value throws
                ' and ends in the Catch.
                Req.DBGuid = New Guid(cSyncCommon.GetDatabaseGUID)
                Req.FolderId = DesktopFolderId
                ' JobId carries the running job's Guid, while RelationId carries the integer job
                ' id, which is 0 for a schedule request.
                Req.JobId = BusyJobId
                Req.PermissionsGranted = PermissionGrantedFlags.Unknown
                Req.ProgramType = cSPI.MELRADEXProgramId
                Req.RelationId = JobId
                ' The current user's security groups are sent along with the request.
                Req.RequestorGroups = CurUserSecurityGroups
                Req.ScheduleId = SchedId
                Req.JobKey = JobKey

                Svc.StatusSendCommand(Req)

                ' StatusSendCommand reports problems in Req.ExData. Error or higher shows the
                ' failure text followed by the service's message. A lower severity is cleared and
                ' the success message follows.
                If Req.ExData IsNot Nothing Then
                    With Req.ExData
                        If .EventSeverity >= MELRADEXBase.EventSeverity.Error Then
                            DisplayAlert(String.Format(SPI_Msg(5217), PropTypeName) & ControlChars.NewLine & .Message)
                            Exit Sub
                        Else
                            Req.ExData = Nothing
                        End If
                    End With
                End If
                DisplayAlert(String.Format(SPI_Msg(5218), PropTypeName))
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(CurSub)
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same flow as SendRescanToStatusService but sends the ScanBackupFolders command.
    ''' The subfolder goes in FileName, and the alerts use literal text instead of message ids.
    ''' </summary>
    Private Sub SendBackupScanToStatusService(ServerId As Integer, BusyJobId As Guid, JobId As Integer, SchedId As Integer, Execid As Integer, DesktopFolderId As Integer,
            PropTypeName As String, SubFolderToScan As String, JobKey As Guid)
        Dim CurSub As Integer
        Dim Svc As ComServiceItem = Nothing

        Try
            CurSub = cSPI.MELRADEXEnter("SureSyncUI.SendBackupScanToStatusService")
            Svc = ServerSet.Item(ServerId).ComService
            If Execid <> 0 AndAlso Svc IsNot Nothing Then
                Dim Req As CommandRequest
                Req = New CommandRequest()
                Req.CommandType = CommandRequest.CommandTypes.ScanBackupFolders
                Req.DBGuid = New Guid(cSyncCommon.GetDatabaseGUID)
                Req.FileName = SubFolderToScan
                Req.FolderId = DesktopFolderId
                Req.JobId = BusyJobId
                Req.PermissionsGranted = PermissionGrantedFlags.Unknown
                Req.ProgramType = cSPI.MELRADEXProgramId
                Req.RelationId = JobId
                Req.RequestorGroups = CurUserSecurityGroups
                Req.ScheduleId = SchedId
                Req.JobKey = JobKey

                Svc.StatusSendCommand(Req)

                ' An Info-level reply is shown as the service's own message in place of the
                ' success message. Other severities below Error are cleared, and the success
                ' message is shown.
                If Req.ExData IsNot Nothing Then
                    With Req.ExData
                        If .EventSeverity >= MELRADEXBase.EventSeverity.Error Then
                            DisplayAlert($"The attempt to send a Backup Scan request to the {PropTypeName} has failed. " & ControlChars.NewLine & .Message)
                            Exit Sub
                        ElseIf .EventSeverity = MELRADEXBase.EventSeverity.Info Then
                            DisplayAlert($"{Req.ExData.Message}")
                            Exit Sub
                        Else
                            Req.ExData = Nothing
                        End If
                    End With
                End If
                DisplayAlert($"Your Backup Folder scan request has been transmitted to the active {PropTypeName}. ")
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(CurSub)
        End Try
    End Sub
#End Region ' Schedule / Job scan backup folders Methods

#Region " Delete File History "


    ''' <summary>
    ''' Queues file-history deletion for all of a schedule's jobs or for a single job, and refuses
    ''' while the object is busy. No deletion happens here; one DeleteJobRequest per RelationId is
    ''' handed to cSyncDBAccess.QueueDeleteJobRequest.
    ''' </summary>
    Public Sub DeleteFileHistory()
        Dim CurSub As Integer
        Dim ExecId As Integer

        Try
            CurSub = cSPI.MELRADEXEnter("SureSyncUI.DeleteFileHistory")
            If treeObjects.SelectedItem Is Nothing Then
                g_WPFThemes.DisplayAlert(SPI_Msg(6073))
                Exit Sub
            End If
            Dim QueryRelId As New List(Of Integer)
            Dim SelObj As TreeObjectItem = treeObjects.SelectedItem
            Dim PromptMsg As String = ""

            ' For a schedule, a Busy or BetweenIntervals status stops the command before any
            ' database read.
            If SelObj.FolderType = TreeObjectItem.TreeObjectType.Schedule Then
                Dim Sched As DesktopScheduleItem = Nothing
                Sched = CType(SelObj, DesktopScheduleItem)
                If Sched.Status = JobObjectStatus.Busy OrElse
                Sched.Status = JobObjectStatus.BetweenIntervals Then
                    g_WPFThemes.DisplayAlert(SPI_Msg(6074)) ' Exit while busy
                    Exit Sub
                End If
                If Sched.IsMonitor Then
                    PromptMsg = SPI_Msg(6075)
                Else
                    PromptMsg = SPI_Msg(6076)
                End If

                Using NewSSE As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                    ' Collects the RelationId of every job definition in the schedule, rule-based
                    ' ones included. A schedule with no jobs leaves the list empty, so confirming
                    ' then queues nothing.
                    Dim Query = EntityHelper.ExecuteLinqQuery(Function() (From q In NewSSE.JobDefinitions Where q.ScheduleId = Sched.ScheduleId Select q.RelationId).ToList, "RelationIdList")
                    For Each Rel In Query
                        QueryRelId.Add(Rel)
                    Next
                End Using
            ElseIf SelObj.FolderType = TreeObjectItem.TreeObjectType.Job Then
                Dim CurJob As DesktopJobItem = Nothing
                CurJob = CType(SelObj, DesktopJobItem)
                QueryRelId.Add(CurJob.JobId)
                ' ObjectIsBusy is given the node itself here rather than a resolved job item. If
                ' it reports busy, the id already added to the list is discarded when the method
                ' exits.
                If ObjectIsBusy(SelObj, ExecId) Then
                    g_WPFThemes.DisplayAlert(SPI_Msg(6074)) ' Exit while busy
                    Exit Sub
                End If
                PromptMsg = SPI_Msg(6077) ' Delete Job file history?
            ElseIf SelObj.FolderType = TreeObjectItem.TreeObjectType.JobDefinitions Then
                Dim CurJob As JobDefinitionItem = Nothing
                CurJob = CType(SelObj, JobDefinitionItem)
                QueryRelId.Add(CurJob.JobId)
                If ObjectIsBusy(SelObj, ExecId) Then
                    g_WPFThemes.DisplayAlert(SPI_Msg(6074)) ' Exit while busy
                    Exit Sub
                End If
                PromptMsg = SPI_Msg(6077) ' Delete Job file history?
            Else
                Exit Sub
            End If

            If Not g_WPFThemes.DisplayConfirm(PromptMsg, Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True) Then
                Exit Sub
            End If

            ' Each request has DeleteJob and DeleteRootPath set to False and RootPathId set to
            ' Guid.Empty. No message confirms the queueing.
            For Each RelId In QueryRelId
                Dim NewDeleteRequest As New DeleteJobRequest
                NewDeleteRequest.DeleteJob = False
                NewDeleteRequest.DeleteRootPath = False
                NewDeleteRequest.RelationId = RelId
                NewDeleteRequest.RootPathId = Guid.Empty
                cSyncDBAccess.QueueDeleteJobRequest(NewDeleteRequest)
            Next
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(CurSub)
        End Try
    End Sub

#End Region ' Delete file history

#End Region ' MetaData Node Methods

End Class
End Namespace
