' Builds and publishes job status blocks for sync schedules, filtered by schedule id and desktop
' folder id, to the status service. One call holds the shared LockTables mutex for its whole run
' and reads folders and schedules through a single database context. It turns each schedule into a
' PublisherInfo carrying connection and permission data, job status and job statistics. It may ask
' a busy agent to republish its alerts. When a full pass is requested, it also rebuilds the shared
' set of stand-alone folder ids and hands them to PublishStandAloneJobs.
Imports System.Data.SqlClient
Imports System.Data.Entity
Imports System.Data.Entity.Core.EntityClient
Imports System.Security.Permissions
Imports System.ServiceProcess
Imports WelreRix.EntityHelper
Imports WelreRix.MELRADEXEntityProbes
Imports LandaRia.MELRADEXBase
Imports LandaRia.BaseCommands
Imports ZendaTec
Imports ZendaTec.MELRADEXExceptionHandling
Imports ZendaTec.MELRADEXEnumerations
Imports ZendaTec.ConfigSettings
Imports SPIStdBaseWLib
Imports ElvaVo.MELRADEXEnums
Imports ElvaVo.SureSyncEnums
Imports QuaroTo
Imports SPIComServiceSetLib

Partial Public Class Scheduler

#Region "Common Variables"

#End Region    ' Common Variables

#Region " Component Variables "

    ' MELRADEXBase (SPIBaseW) is declared in Scheduler.vb

#End Region    ' Component Variables

#Region " Pubishing Status "

    ''' <summary>
    ''' Publishes the status for the specified ScheduleId, and relationid.  If both are zero, then it publishes
    ''' all the statuses.
    ''' </summary>
    ''' <param name="ScheduleId">ScheduleId to update, 0 for all schedules.</param>
    ''' <param name="RelationId">RelationId to upda, 0 for all relationss.</param>
    Private Sub PublishScheduleStatus(ByVal ScheduleId As Integer, ByVal RefreshAlerts As Boolean, ByVal RelationId As Integer, Optional ByVal FolderId As Integer = 0)

        ' Static local, so its value persists between calls on the same Scheduler instance; it
        ' marks that a full-status pass is running so that another full request arriving meanwhile
        ' is dropped rather than queued.
        Static FullStatusUpdateInProgress As Boolean = False
        ' Per-call flag recording whether this call is the one that set
        ' FullStatusUpdateInProgress, so that only that call clears it in the Finally block.
        Dim GettingFullStatus As Boolean = False
        Dim LogIndent As Integer

        Try
            ' The returned indent is handed back to MELRADEXExit in Finally, so enter and exit
            ' trace entries stay paired even when the body exits early or throws.
            LogIndent = cSPI.MELRADEXEnter("Scheduler.PublishScheduleStatus", EnterExitTraceLevels.Normal)
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("ScheduleId={0}, RelationId={1}, FolderId={2}, RefreshAlerts={3}, PublishStandAloneJobs={4}", ScheduleId, RelationId, FolderId, RefreshAlerts, m_PublishStandAloneJobs), True, True)
            End If

            ' Taken before any reading or writing of schedule rows and released only in Finally,
            ' so every path through the body, including Exit Try and exceptions, gives the mutex
            ' back.
            cSyncCommon.LockTables.WaitOne()
            ' A request is a full one only when all three ids are zero and RefreshAlerts is False;
            ' for example (0, False, 0, 0) is full, while (0, True, 0, 0) is not and is never
            ' suppressed as a duplicate.
            If ScheduleId = 0 AndAlso RelationId = 0 AndAlso FolderId = 0 AndAlso Not RefreshAlerts Then
                If FullStatusUpdateInProgress Then
                    ' don't publish a detail request if a request is already in progress, multiple submissions are possible
                    ' over multiple events.  Get one done then get the next when necessary.
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("Ignoring duplicate full status request. ", True, True)
                    End If
                    ' Exit Try still runs Finally, which ends the trace and releases the mutex;
                    ' GettingFullStatus is still False here, so the running pass keeps its
                    ' in-progress flag.
                    Exit Try
                End If
                ' full status gets generated whenever we boot up or whenever a subscriber asks for it.
                FullStatusUpdateInProgress = True
                GettingFullStatus = True
            End If

            ' One context serves the whole pass: folder lookups, schedule reads, the BusyAgentId
            ' update, statistics and parent-folder lookups all use it, and it is disposed only
            ' after the stand-alone publishing below.
            Using Context = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)

                ' Folders are loaded into memory once so that each schedule's folder is found with
                ' an in-memory search rather than a query per schedule.
                Dim DesktopFolderList = ExecuteLinqQuery(Of List(Of SyncSQLDBLib.DesktopFolder)) _
                                        (Function() (From f In Context.DesktopFolders Select f).ToList(), "DesktopFolderList")

                ' get all jobs to report on
                Dim Schedules As IQueryable(Of SyncSQLDBLib.Schedule) = From s In Context.Schedules.AsNoTracking _
                    Where (s.Flags And &H4000000) = 0 AndAlso (s.Flags And &H2000000) = 0 _
                    Select s
                ' The filters compose on a deferred IQueryable and run only at the ToList below;
                ' with ScheduleId=5 and FolderId=3, the result is schedule 5 only if its
                ' DesktopFolderId is 3, else empty.
                If ScheduleId <> 0 Then
                    Schedules = From s In Schedules Where s.ScheduleId = ScheduleId Select s
                End If
                If FolderId <> 0 Then
                    Schedules = From s In Schedules Where s.DesktopFolderId = FolderId Select s
                End If
                Dim SchedList = ExecuteLinqQuery(Of List(Of SyncSQLDBLib.Schedule))(Function() Schedules.ToList(), "SchedulesList")

                Using cSyncObjSecurity As New SyncObjSecurityLib.SyncObjSecurity(cSPI, MelradexBase, cSyncCommon)
                    ' loop through each job
                    For Each Schedule In SchedList

                        ' Always generate status for jobs running on ME or if they sync on differnt servers, see if the other server is running them
                        If Schedule.SchedServer.Length > 0 AndAlso
                           Not Schedule.SchedServer.Equals(MachineName.LocalMachine.ComputerName, StringComparison.InvariantCultureIgnoreCase) AndAlso
                           (Schedule.Flags And &H40) = 0 Then
                            ' A schedule assigned to another server is skipped unless its flag bit
                            ' 0x40 is set; an empty SchedServer or one equal to the local computer
                            ' name (any case) is always processed.
                            Continue For
                        End If
                        ' build the publication block

                        Dim PublishInfo As New PublisherInfo

                        With PublishInfo
                            .DBGuid = m_OurDBGUID
                            .Flags = 0
                            ' A remote-agent flag takes precedence, so a schedule has at most one
                            ' of IsRemoteAgent and IsAlternateAgent. Because the query excluded
                            ' bits 0x4000000 and 0x2000000, only bit 0x40000 of the 0x6040000 mask
                            ' can match in the ElseIf.
                            If (Schedule.Flags And &H1000000) <> 0 Then
                                .Flags = .Flags Or StatusPackage.StatusPkg_Flags.IsRemoteAgent
                            ElseIf (Schedule.Flags And &H6040000) <> 0 Then
                                .Flags = .Flags Or StatusPackage.StatusPkg_Flags.IsAlternateAgent
                            End If

                            ' Yields Nothing when the schedule's DesktopFolderId has no loaded
                            ' folder row, which the next check relies on.
                            Dim Folder = (From df In DesktopFolderList _
                                         Where df.DesktopFolderId = Schedule.DesktopFolderId _
                                         Select df.Flags, df.FolderDescription, df.FolderName).FirstOrDefault

                            If Folder Is Nothing Then
                                If cSPI.cMELRADEXLog.LogIsActive Then
                                    cSPI.cMELRADEXLog.InsertMsg(String.Format("DesktopFolder was not found for ScheduleId={0}, ScheduleName={1}", Schedule.ScheduleId, Schedule.ScheduleName), True, True)
                                End If
                                ' A schedule whose folder is missing is logged and skipped before
                                ' anything is published for it.
                                Continue For
                            End If


                            ' Folder flag bit 0x10 maps to SchedulingDisabled and bit 0x20 to
                            ' FolderNotActive; both may be set together.
                            If (Folder.Flags And &H10) <> 0 Then
                                .Flags = .Flags Or StatusPackage.StatusPkg_Flags.SchedulingDisabled
                            End If
                            If (Folder.Flags And &H20) <> 0 Then
                                .Flags = .Flags Or StatusPackage.StatusPkg_Flags.FolderNotActive
                            End If
                            Dim BusyJobId As Guid = Schedule.BusyJobId
                            ' An empty BusyJobId means no run is in progress. The status then gets
                            ' a fresh JobId on every publish, and BusyAgentId is reset to 0.
                            If BusyJobId = Guid.Empty Then
                                ' job's done, we create a JobId for the status and clear the busy agent in the schedule.
                                .JobId = Guid.NewGuid
                                Schedule.BusyAgentId = 0
                                ' The schedule rows were read with AsNoTracking, so changing the
                                ' entity property alone would not persist; the reset is written
                                ' with an explicit SQL update.
                                cSyncDBAccess.ExecuteSqlCommand(Context, "Update Schedules Set BusyAgentId=@P0 Where ScheduleId=@P1 ", Schedule.BusyAgentId, Schedule.ScheduleId)
                            Else
                                .JobId = BusyJobId
                            End If
                            .ScheduleId = Schedule.ScheduleId
                            .JobKey = Schedule.JobKey
                            .PublisherDetailLevel = SubscribeRequest.StatusDetailFlags.JobStatus
                            ' StatusChange starts with RelationRunTime and gains JobStatus and
                            ' JobStatistics below, so each published block carries all three
                            ' flags.
                            .StatusChange = PublisherInfo.StatusChangeFlags.RelationRunTime
                            ' first do the db connect info, which now contains the permissions granted
                            .DBConnectInfo = New DBConnectInfo
                            With .DBConnectInfo
                                .DBGuid = PublishInfo.DBGuid
                                .JetPath = ""
                                .SQLDBName = cSyncDBAccess.SQLDatabaseName
                                .SQLServerName = cSyncDBAccess.SQLServerName
                                .Register1 = cSyncDBAccess.Register1
                                .Register2 = cSyncDBAccess.Register2
                                .SQLFailServer = cSyncDBAccess.SQLFailoverPartner
                                Dim PermissionsGranted() As ElvaVo.MELRADEXEnums.PermissionGrantedFlags = Nothing
                                ' Bit 0x8 of the schedule flags is passed as a Boolean, and the
                                ' permission groups and granted flags come back through the last
                                ' two arguments.
                                cSyncObjSecurity.JobPermissions(Schedule.DesktopFolderId, Schedule.ScheduleId, 0, (Schedule.Flags And &H8) <> 0, .PermissionsGroups, PermissionsGranted)
                                ' The granted flags are cast element by element between the two
                                ' PermissionGrantedFlags enum types, so their numeric values carry
                                ' over unchanged.
                                .PermissionsGranted = Array.ConvertAll(PermissionsGranted, Function(p) CType(p, ZendaTec.MELRADEXEnumerations.PermissionGrantedFlags))
                            End With
                            ' we get the job status portion first.
                            .JobStatus = New JobStatus
                            .StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.JobStatus

                            With .JobStatus
                                .CurStep = 0
                                .DBGuid = PublishInfo.DBGuid
                                .ExecId = Schedule.ExecId
                                .FolderId = Schedule.DesktopFolderId
                                .JobCompletedTime = Schedule.LastCompleted
                                .JobDisplayId = ""
                                .JobName = GetScheduleName(Schedule)
                                .JobStartTime = Schedule.LastStarted
                                ' Any schedule status value outside the five listed constants is
                                ' published as NoJobStatusAvailable rather than failing.
                                Select Case Schedule.Status
                                    Case ScheduleStatus_Hold
                                        .Status = JobObjectStatus.ScheduledButOnHold
                                    Case ScheduleStatus_Busy
                                        .Status = JobObjectStatus.Busy
                                    Case ScheduleStatus_Done
                                        .Status = JobObjectStatus.Done
                                    Case ScheduleStatus_BetweenIntervals
                                        .Status = JobObjectStatus.DoneBetweenIntervals
                                    Case ScheduleStatus_Ready
                                        .Status = JobObjectStatus.ScheduledAndReady
                                    Case Else
                                        .Status = JobObjectStatus.NoJobStatusAvailable
                                End Select
                                ' Monitor maps to an interval job, Task to daily and Remote to
                                ' at-startup. Any other type throws, which ends the whole loop in
                                ' the Catch below, so schedules after it in the list are not
                                ' published on this call.
                                If Schedule.ScheduleType = ScheduleType.Monitor Then
                                    .JobType = SyncObjectTypes.JobTypeInterval
                                ElseIf Schedule.ScheduleType = ScheduleType.Task Then
                                    .JobType = SyncObjectTypes.JobTypeDaily
                                ElseIf Schedule.ScheduleType = ScheduleType.Remote Then
                                    .JobType = SyncObjectTypes.JobTypeAtStartup
                                Else
                                    Throw New ApplicationException("Unrecognized ScheduleType")
                                End If

                                .NextExecution = Schedule.NextExecution
                                ' Job-level status is published as one step with no current
                                ' relation: RelationId 0 and a zero relation start time.
                                .NumSteps = 1
                                .RelationId = 0
                                .RelationStartTime = DBDateZero
                                .ScheduleId = Schedule.ScheduleId
                                .ServerName = Schedule.SchedServer
                                .PreferredSchedulerName = Schedule.SchedServer
                                ' Only the displayed server name falls back to the local machine;
                                ' PreferredSchedulerName keeps the schedule's value, which may be
                                ' empty.
                                If Len(.ServerName) = 0 Then .ServerName = MachineName.LocalMachine.ComputerName
                                If Len(Schedule.Description) > 0 Then
                                    .ParseStartStopMessages(Schedule.Description)
                                End If
                                ' The folder description is used for start/stop prompts only when
                                ' the schedule description produced neither prompt.
                                If Len(.PromptForStartMessage) = 0 AndAlso Len(.PromptForStopMessage) = 0 Then
                                    .ParseStartStopMessages(Folder.FolderDescription)
                                End If

                                .FolderId = Schedule.DesktopFolderId
                                .DesktopFolderName = Folder.FolderName

                                .ParentFolderIds = GetParentFolderIds(Schedule.DesktopFolderId, .ParentFolderNames, Context)

                            End With
                            ' get the status relevant to the current relation
                            Dim RemoteJobInfo As RemoteJobInfo = Nothing
                            ' Remote values are keyed by JobKey; with no entry, RemoteJobInfo
                            ' stays Nothing and statistics come from the database instead.
                            m_RemoteToLocalValues.TryGetValue(Schedule.JobKey, RemoteJobInfo)

                            'Statistics may arrive from a Remote even if we are not Busy locally.
                            If RemoteJobInfo IsNot Nothing AndAlso RemoteJobInfo.JobStatistics IsNot Nothing Then
                                ' Remote statistics take precedence, and in this branch no
                                ' database statistics are read and no alert refresh is sent.
                                .JobStatistics = RemoteJobInfo.JobStatistics.Clone
                                .StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.JobStatistics
                            Else

                                ' get or update the latest statistics data
                                Dim StatsRow = ExecuteLinqQuery(Of SyncSQLDBLib.JobStatistic)(Function() (From r In Context.JobStatistics Where r.JobId = Schedule.BusyJobId).AsNoTracking.FirstOrDefault, "StatsRow")

                                .JobStatistics = New JobStatistics
                                .StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.JobStatistics
                                With .JobStatistics
                                    If StatsRow IsNot Nothing Then
                                        .BytesCopied = StatsRow.BytesCopied
                                        .BytesTransmitted = StatsRow.BytesTransmitted
                                        .FilesAdded = StatsRow.FilesAdded
                                        .FilesAltered = StatsRow.FilesAltered
                                        .FilesDeleted = StatsRow.FilesRemoved
                                        .FilesReplaced = StatsRow.FilesReplaced
                                        .FilesScanned = StatsRow.FilesScanned
                                        ' Scan, journal, lock and queue counters have no database
                                        ' column here and are published as zero; NumWarnings is
                                        ' taken from NumErrors.
                                        .FolderAndSubScans = 0
                                        .FolderRootScans = 0
                                        .FoldersAdded = StatsRow.FoldersAdded
                                        .FoldersAltered = StatsRow.FoldersAltered
                                        .FoldersDeleted = StatsRow.FoldersRemoved
                                        .FolderSingleScans = 0
                                        .FoldersScanned = StatsRow.FoldersScanned
                                        .JournalItemsProcessed = 0
                                        .JournalItemsSkipped = 0
                                        .NumActiveTasks = 0
                                        .NumExceptions = StatsRow.NumExceptions
                                        .NumLocks = 0
                                        .NumQueuedForRetry = 0
                                        .NumQueuedTasks = 0
                                        .NumWarnings = StatsRow.NumErrors
                                    End If

                                    ' Alert counts are taken for the schedule from its LastStarted
                                    ' time onward, and they are filled whether or not a statistics
                                    ' row was found.
                                    Dim AlertStats = cSyncCommon.cAlertMessage.GetAlertStatistics(Schedule.ScheduleId, Schedule.LastStarted)
                                    .NumAlerts = AlertStats.NumCurrentAlerts
                                    .NumResolvedAlerts = AlertStats.NumCurrentResolvedAlerts
                                    .TotalAlerts = AlertStats.PriorAlerts
                                End With

                                ' An alert refresh is sent only when asked, only for non-remote
                                ' schedules, and only when the job is Busy or BetweenIntervals, so
                                ' that an agent is still attached to the job.
                                If RefreshAlerts AndAlso Schedule.ScheduleType <> ScheduleType.Remote Then
                                    ' if the job is busy or between intervals, just tell its agent to republish the alerts.
                                    If Schedule.Status = ScheduleStatus_Busy OrElse
                                        Schedule.Status = ScheduleStatus_BetweenIntervals Then
                                        Dim ba As Integer = Schedule.BusyAgentId
                                        Dim bj As Guid = Schedule.BusyJobId
                                        ' The agent's com service is picked from ServerSet by the
                                        ' schedule's BusyAgentId.
                                        Dim cs = (ServerSet(ba).ComService)
                                        Dim cr As New CommandRequest
                                        cr.RequestId = Guid.NewGuid
                                        cr.CommandType = CommandRequest.CommandTypes.UpdateAlertStatistics
                                        ' This command's database GUID is fetched from
                                        ' cSyncCommon, separately from m_OurDBGUID used in the
                                        ' status block.
                                        cr.DBGuid = New Guid(cSyncCommon.GetDatabaseGUID(False))
                                        cr.JobId = bj
                                        cr.PermissionsGranted = 0
                                        cr.ProgramType = cSPI.MELRADEXProgramId
                                        cr.RelationId = 0
                                        cr.RequestorGroups = ""
                                        cr.RequestorMachine = MachineName.LocalMachine.ComputerName
                                        cr.RequestorUserId = "System"
                                        cr.ScheduleId = Schedule.ScheduleId
                                        cr.JobKey = Schedule.JobKey
                                        ' The command goes to the busy agent under the busy job
                                        ' id, asking it to update its alert statistics; a "System"
                                        ' requestor with no groups and zero permissions is used.
                                        cs.StatusSendCommand(cr)
                                    End If
                                End If
                            End If
                        End With

                        ' now, push the status back into this agent's status file
                        ' first make sure that the status coms service is running

                        If ConnectToStatusService() Then
                            ' Publishing happens only when the status service connection succeeds;
                            ' otherwise this schedule's block is not sent and the loop moves on.
                            StatusServer.StatusPublish(PublishInfo)
                        End If
                    Next
                End Using

                ' Stand-alone folders are handled only when ScheduleId is 0, so a single-schedule
                ' request never touches m_StandAloneFolderIds.
                If m_PublishStandAloneJobs AndAlso ScheduleId = 0 Then
                    ' The shared id list is cleared and refilled under its own lock, so other code
                    ' holding that lock never sees it half rebuilt.
                    SyncLock m_StandAloneFolderIds
                        m_StandAloneFolderIds.Clear()
                        For Each DesktopFolder In DesktopFolderList
                            ' Folders with flag bit 0x8 are collected; a nonzero FolderId limits
                            ' the set to that one folder.
                            If (DesktopFolder.Flags And &H8) <> 0 Then
                                If FolderId = 0 OrElse DesktopFolder.DesktopFolderId = FolderId Then
                                    m_StandAloneFolderIds.Add(DesktopFolder.DesktopFolderId)
                                End If
                            End If
                        Next
                    End SyncLock
                    If m_StandAloneFolderIds.Count > 0 Then
                        ' The already loaded folder list is passed on so that stand-alone
                        ' publishing need not query folders again.
                        PublishStandAloneJobs(RefreshAlerts, RelationId, DesktopFolderList)
                    End If
                End If
            End Using

        Catch ex As Exception
            ' Any exception is reported through DebugNotify and swallowed, so callers never see a
            ' failure from this method.
            cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)

        Finally
            ' Only the call that started a full pass clears the in-progress flag, so a dropped
            ' duplicate cannot clear the flag of the pass still running.
            If GettingFullStatus Then
                FullStatusUpdateInProgress = False
            End If

            cSPI.MELRADEXExit(LogIndent)
            ' Released last, after tracing ends, pairing with the WaitOne at the start on every
            ' path.
            cSyncCommon.LockTables.ReleaseMutex()
        End Try

    End Sub

#End Region    ' Pubishing Status

End Class
