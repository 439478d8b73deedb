' Builds and sends one status package for each stand-alone relation job, so that a status listener
' can show the job's state and reach its database. Jobs are read from RelationJobs in order of
' LastCompleted and filtered. Each job is matched against the caller's desktop folder list and
' then wrapped in a PublisherInfo that carries connection details, permissions, job status,
' statistics and alert counts. Where asked, a RefreshAlerts command also goes to the agent that is
' running the job. One database context and one security object are shared by every job in the
' loop. The first error ends the run.
Option Strict Off


Imports SyncSQLDBLib
Imports WelreRix
Imports ZendaTec.MELRADEXEnumerations
Imports ZendaTec
Imports SyncCommonLib
Imports SPICommonSource
Imports SPIComServiceSetLib
Imports SPIStdBaseWLib
Imports ElvaVo
Imports LandaRia
Imports ValriRiaLib
Imports QuaroTo
Imports SPILicenseLib
Imports GalbeTec
Imports System.Data.Entity
Imports System.Data.Entity.ModelConfiguration.Conventions
Partial Public Class Scheduler


#Region "Private Methods"


    ''' <summary>
    ''' RelationId 0 publishes every qualifying stand-alone job, and any other value limits the run
    ''' to that relation. RefreshAlerts only has an effect for jobs whose BusyProcessId is nonzero.
    ''' DesktopFolders is searched in memory and is not read from the database here.
    ''' </summary>
    Private Sub PublishStandAloneJobs(RefreshAlerts As Boolean, RelationId As Integer, DesktopFolders As List(Of DesktopFolder))
        Dim LogIndex As Integer

        Try
            ' The returned LogIndex is passed to MELRADEXExit in the outer Finally, so the
            ' enter/exit trace stays paired even when an exception is thrown.
            LogIndex = cSPI.MELRADEXEnter("Scheduler.PublishStandAloneJobs", LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal)
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("RelationId={0}, RefreshAlerts={1}", RelationId, RefreshAlerts), True, True)
            ' This context is shared by the job query, the BusyAgentId update, the parent-folder
            ' lookup and the statistics query. The inner Finally disposes it even if creating the
            ' security object fails.
            Dim dbContext As SureSyncEntities = Me.cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
            Try
                Using cObjSecurity As New SyncObjSecurityLib.SyncObjSecurity(cSPI, MELRADEXBase, cSyncCommon)
                    'First update all of the stand-alone job's statuses
                    Dim RelationJobsList As List(Of RelationJob) = EntityHelper.ExecuteLinqQuery(Of List(Of RelationJob))(Function() _
                                                            (From rw In dbContext.RelationJobs
                                                             Where rw.RelationType = 1 And rw.LastExecuted <> LandaRia.MELRADEXBase.DBDateZero
                                                             Where (rw.Flags And 4) > 0
                                                             Order By rw.LastCompleted).ToList, "JobsList")
                    ' Because the query is ordered by LastCompleted, the packages are published in
                    ' that order.
                    For Each Job In RelationJobsList
                        ' Endpoint jobs and jobs with flag bit 16384 set are skipped without any
                        ' publish.
                        If (Not Job.IsEndpointJob) AndAlso (Job.Flags And 16384) = 0 Then
                            If RelationId = 0 OrElse Job.RelationId = RelationId Then
                                ' A new PublisherInfo is built for each job that passes the
                                ' filters, so no values carry over from one job to the next.
                                Dim Publish As New PublisherInfo, CurFolder As DesktopFolder = Nothing
                                With Publish
                                    .DBGuid = Me.m_OurDBGUID
                                    .Flags = 0
                                    'Find the Desktop Folder they refer to
                                    Dim DFolders = (From rw In DesktopFolders
                                                    Where rw.DesktopFolderId = Job.DesktopFolderId _
                                                     AndAlso rw.FolderGuid Is Nothing _
                                                     AndAlso rw.Flags >= 0 _
                                                     AndAlso (rw.SystemFlags Is Nothing OrElse (rw.SystemFlags And MELRADEXEnumerations.ServerFolderSystemFlags.SystemFolder_Recycle) = 0)
                                                    Select rw.Flags, rw.FolderDescription, rw.FolderName).FirstOrDefault
                                    ' No package is sent for a job if its folder is missing from
                                    ' the list, has a FolderGuid, has negative Flags, or is marked
                                    ' as the recycle system folder.
                                    If DFolders Is Nothing Then Continue For
                                    ' Folder bits 16 and 32 map to publish bits 32 and 64. For
                                    ' example, folder Flags 48 gives publish Flags 96. The bare
                                    ' integer test depends on Option Strict Off, which treats any
                                    ' nonzero value as True.
                                    If (DFolders.Flags And 16) Then .Flags = .Flags Or 32
                                    If (DFolders.Flags And 32) Then .Flags = .Flags Or 64
                                    Dim tmpJobId As Guid = Job.BusyJobId
                                    ' A job with no busy job id gets a new id for this package
                                    ' only, since this method never writes it back to the row. In
                                    ' that case BusyAgentId is also reset to 0, both on the entity
                                    ' and in the database.
                                    If tmpJobId = Guid.Empty Then
                                        .JobId = Guid.NewGuid
                                        Job.BusyAgentId = 0
                                        ' The update matches on RelationId alone, so every
                                        ' RelationJobs row for that relation gets BusyAgentId 0.
                                        Me.cSyncDBAccess.ExecuteSqlCommand(dbContext, "Update RelationJobs Set BusyAgentId=@P0 Where RelationId=@P1 ", Job.BusyAgentId, Job.RelationId)
                                    Else
                                        .JobId = tmpJobId
                                    End If
                                    ' Stand-alone jobs are keyed by the negated relation id, so
                                    ' relation 12 becomes ScheduleId -12. The statistics and alert
                                    ' lookups below use the same convention.
                                    .ScheduleId = -Job.RelationId
                                    .JobKey = Guid.Empty
                                    'Include the connection information required to get here so that this installation can find and communicate
                                    ' with this database by itself
                                    .PublisherDetailLevel = ZendaTec.SubscribeRequest.StatusDetailFlags.JobStatus
                                    ' StatusChange starts with DBConnectionChanged.
                                    ' JobStatusChanged and StatsChanged are OR-ed in later, so the
                                    ' finished package reports all three changes.
                                    .StatusChange = PublisherInfo.StatusChangeFlags.DBConnectionChanged
                                    .DBConnectInfo = New DBConnectInfo
                                    With .DBConnectInfo
                                        .DBGuid = Publish.DBGuid
                                        .JetPath = ""
                                        .SQLDBName = Me.cSyncDBAccess.SQLDatabaseName
                                        .SQLServerName = Me.cSyncDBAccess.SQLServerName
                                        .Register1 = Me.cSyncDBAccess.Register1
                                        .Register2 = Me.cSyncDBAccess.Register2
                                        .SQLFailServer = Me.cSyncDBAccess.SQLFailoverPartner
                                        Dim PermGrantedFlags() As ElvaVo.MELRADEXEnums.PermissionGrantedFlags = Nothing
                                        ' JobPermissions fills PermissionsGroups and
                                        ' PermGrantedFlags for this folder and relation. Job flag
                                        ' bit 2048 is passed in as a Boolean.
                                        cObjSecurity.JobPermissions(Job.DesktopFolderId, 0, Job.RelationId, CBool(Job.Flags And 2048), .PermissionsGroups, PermGrantedFlags)
                                        ' Each flag is cast from one PermissionGrantedFlags enum
                                        ' to the other one with the same name, so the underlying
                                        ' numeric values carry across unchanged.
                                        .PermissionsGranted = Array.ConvertAll(PermGrantedFlags, Function(p) CType(p, ZendaTec.MELRADEXEnumerations.PermissionGrantedFlags))
                                    End With
                                    'Include the JobStatus information (this was previously packaged into the
                                    ' JOB_COMPONENTRUNNING publish. This way, when it completes, the user will
                                    ' receive a complete STATUSPACKAGE with no other packaging (except maybe Properties
                                    ' when the status is changed by the user)
                                    .JobStatus = New JobStatus
                                    .StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.JobStatusChanged
                                    With .JobStatus
                                        .CurStep = 0
                                        .DBGuid = Publish.DBGuid
                                        .ExecId = Job.BusyExecId
                                        .FolderId = Job.DesktopFolderId
                                        .JobCompletedTime = Job.LastCompleted
                                        .JobDisplayId = ""
                                        .JobName = Job.RelationName
                                        .JobStartTime = Job.LastExecuted
                                        ' A BusyProcessId of 0 means no process is running the
                                        ' job, so it is reported as ScheduledDisabled. Any other
                                        ' value is reported as Active.
                                        If Job.BusyProcessId = 0 Then
                                            .Status = JobObjectStatus.ScheduledDisabled
                                        Else
                                            .Status = JobObjectStatus.Active
                                        End If
                                        .JobType = SyncObjectTypes.StandAlone
                                        .NextExecution = LandaRia.MELRADEXBase.DBDateZero
                                        .NumSteps = 1
                                        .RelationId = Job.RelationId
                                        .RelationName = Job.RelationName
                                        .RelationStartTime = LandaRia.MELRADEXBase.DBDateZero
                                        .ScheduleId = -Job.RelationId
                                        .ServerName = MachineName.LocalMachine.ComputerName

                                        ' The relation description is tried first for start and
                                        ' stop prompts. The folder description is used only when
                                        ' neither prompt was found there.
                                        If Len(Job.RelationDesc) > 0 Then .ParseStartStopMessages(Job.RelationDesc)
                                        If Len(.PromptForStartMessage) = 0 AndAlso Len(.PromptForStopMessage) = 0 Then .ParseStartStopMessages(DFolders.FolderDescription)
                                        .FolderId = Job.DesktopFolderId
                                        .DesktopFolderName = DFolders.FolderName
                                        ' GetParentFolderIds returns the ancestor ids and also
                                        ' fills ParentFolderNames, using the same database
                                        ' context.
                                        .ParentFolderIds = GetParentFolderIds(Job.DesktopFolderId, .ParentFolderNames, dbContext)
                                    End With

                                    'Include the current JobStatistics
                                    Dim StatsRow As JobStatistic = EntityHelper.ExecuteLinqQuery(Of JobStatistic)(Function() _
                                        (From rsw In dbContext.JobStatistics
                                         Where rsw.RelationId = -Job.RelationId AndAlso rsw.ExecId = Job.BusyExecId
                                         Select rsw).FirstOrDefault, "StatsRow")
                                    ' The statistics row is matched on the negated relation id
                                    ' together with BusyExecId. If no row exists, the counters
                                    ' keep their default values and only the alert counts below
                                    ' are set.
                                    .JobStatistics = New JobStatistics
                                    .StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.StatsChanged
                                    With .JobStatistics
                                        If Not StatsRow Is Nothing Then
                                            .BytesCopied = StatsRow.BytesCopied
                                            .BytesTransmitted = StatsRow.BytesTransmitted
                                            .FilesAdded = StatsRow.FilesAdded
                                            .FilesAltered = StatsRow.FilesAltered
                                            ' The names differ between the row and the package:
                                            ' FilesRemoved maps to FilesDeleted, FoldersRemoved to
                                            ' FoldersDeleted, and NumErrors to NumWarnings.
                                            .FilesDeleted = StatsRow.FilesRemoved
                                            .FilesReplaced = StatsRow.FilesReplaced
                                            .FilesScanned = StatsRow.FilesScanned
                                            ' Scan, journal, lock and queue counters have no
                                            ' column in JobStatistics, so they are sent as zero.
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
                                    End With
                                    'Add the alert status to the mix
                                    Dim AStatus = cSyncCommon.cAlertMessage.GetAlertStatistics(-Job.RelationId, Job.LastExecuted)
                                    ' Alert counts come from the negated relation id and the job's
                                    ' LastExecuted time. They are applied whether or not a
                                    ' statistics row was found.
                                    With .JobStatistics
                                        .NumAlerts = AStatus.NumCurrentAlerts
                                        .NumResolvedAlerts = AStatus.NumCurrentResolvedAlerts
                                        .TotalAlerts = AStatus.PriorAlerts
                                    End With

                                    'Finally, if required to refresh any outstanding alerts, then send the request to the agent
                                    If RefreshAlerts AndAlso Job.BusyProcessId <> 0 Then
                                        ' Job.BusyAgentId may already have been set to 0 above
                                        ' when the job had no busy job id.
                                        Dim AgentId As Integer = Job.BusyAgentId
                                        Dim BusyJobId As Guid = Job.BusyJobId
                                        ' The agent's communication service is looked up in
                                        ' ServerSet by agent id.
                                        With Me.ServerSet(AgentId).ComService
                                            Dim Request As New CommandRequest
                                            With Request
                                                .RequestId = Guid.NewGuid
                                                .CommandType = CommandRequest.CommandTypes.RefreshAlerts
                                                ' The database GUID for the command comes from
                                                ' cSyncCommon, not from m_OurDBGUID, which is used
                                                ' in the published package.
                                                .DBGuid = New Guid(cSyncCommon.GetDatabaseGUID(False))
                                                .JobId = BusyJobId
                                                ' The command is sent as the "System" user with
                                                ' default permissions and no requestor groups.
                                                .PermissionsGranted = ElvaVo.MELRADEXEnums.PermissionGrantedFlags.DefaultPermissions
                                                .ProgramType = cSPI.MELRADEXProgramId
                                                .RelationId = Job.RelationId
                                                .RequestorGroups = ""
                                                .RequestorMachine = MachineName.LocalMachine.ComputerName
                                                .RequestorUserId = "System"
                                                .ScheduleId = 0
                                                .JobKey = Guid.Empty
                                            End With
                                            ' The refresh command is sent before the package below
                                            ' is published.
                                            .StatusSendCommand(Request)
                                        End With
                                    End If

                                End With
                                ' If the status service cannot be reached, this job's package is
                                ' dropped with no retry, and the loop moves on to the next job.
                                If Me.ConnectToStatusService() Then Me.StatusServer.StatusPublish(Publish)
                            End If
                        End If
                    Next

                End Using
            Finally
                ' Explicit disposal is needed here because the context is not held in a Using
                ' block.
                If Not dbContext Is Nothing Then dbContext.Dispose()
            End Try
        Catch ex As Exception
            ' An exception from any job ends the whole loop, so the jobs after it are not
            ' published in this call.
            cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
        Finally
            ' This closes the trace entry opened at the start of the method, whatever the outcome.
            cSPI.MELRADEXExit(LogIndex)
        End Try
    End Sub
#End Region



End Class
