Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports System.ServiceProcess
Imports ElvaVo.SureSyncEnums
Imports LandaRia
Imports SPIStdBaseWLib
Imports GalbeTec
Imports QuaroTo
Imports ZendaTec
Imports SyncSQLDBLib
Imports SyncCommonLib
Imports SPIComServiceSetLib
Imports ValriRiaLib
Imports WelreRix
Imports System.Data.Entity

Partial Public Class Scheduler

#Region "Methods"

#Region "Command Handlers"

    'Fully handles a <CommandRequest> coming in from ANY source
    ' Invalid requests get an error in ExData
    Private Sub ProcessCommand(ByVal Command As ZendaTec.CommandRequest)
        ' Every branch leaves its outcome in Command.ExData, which is Nothing on success. The
        ' Finally block sends the completion and, when PublishStatus was set, republishes status
        ' using SchedId and RelId. Only branches that change a job's state fill those three
        ' locals, so an early exit publishes nothing.
        Dim EntObj As Integer
        Dim PublishStatus As Boolean = False
        Dim SchedId, RelId As Integer
        Try 'Debug Recovery Block
            EntObj = cSPI.MELRADEXEnter("Scheduler.ProcessCommand", SPI_TRACE)
            ' The incoming command text is written out only while the trace log is active.
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(Command.ToString)

            ' Exit Sub here still runs the Finally block, so a completion is sent during shutdown,
            ' before ExData has been cleared.
            If cSPI.MELRADEX_TerminateProgram Then Exit Sub

            With Command
                ' Reply fields are reset so nothing from the sender's copy is echoed back.
                ' PermissionsGranted starts at zero and is raised only by the permission checks
                ' below.
                .ExData = Nothing
                .FileVerisons = Nothing
                .PermissionsGranted = CType(0, ElvaVo.MELRADEXEnums.PermissionGrantedFlags)
                ' A Nothing group list becomes an empty string so StartsWith cannot fail. A value
                ' starting with "*" is passed through SPICrypto.Symmetric.TranslateFrom while an
                ' SPILicense instance is open, and the result replaces it.
                If .RequesterGroups Is Nothing Then .RequesterGroups = ""
                If .RequesterGroups.StartsWith("*") Then
                    Using cSPIL As SPILicenseLib.SPILicense = New SPILicenseLib.SPILicense(cSPI)
                        .RequesterGroups = SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(.RequesterGroups)
                    End Using
                End If

                'Check for terminal dependent commands
                If (.Flags And CommandRequest.CommandFlagMask.TermDependent) <> 0 AndAlso .CommandType <> CommandRequest.CommandTypes.CommandSubmitLogRecord Then
                    ' Commands flagged TermDependent are refused here, except log record
                    ' submissions, which go on to their own branch.
                    .ExData = New MELRADEXExceptionData(0, "The command is not valid for this object type. ",
                        LandaRia.MELRADEXBase.EventSeverity.Err, LandaRia.MELRADEXBase.EventCategory.CommandFailure)
                    Exit Sub
                End If

                ' Any branch that throws, including Case Else for unknown types, is caught below,
                ' and its exception becomes ExData.
                Select Case .CommandType

                    Case CommandRequest.CommandTypes.CommandStartScheduleJob
                        'Got a request to start a schedule job
                        'If the schedule was not triggered by schedule, first parse the command text
                        If .ScheduleId = 0 AndAlso .RelationId = 0 Then
                            ' When neither id was supplied, both are filled from switches in
                            ' CommandText. Ids that stay zero still go through the permission
                            ' check below.
                            ParseCommandText(Command)
                        End If

                        'Need to get permissions to run
                        Dim Processor As String
                        ' Rights are computed while holding the LockTables mutex, the same lock
                        ' that ParseCommandText and the database readers take, so other holders of
                        ' that lock are excluded meanwhile.
                        Using mtx As New MELRADEXMutexWait(cSyncCommon.LockTables)
                            Using S As New SyncObjSecurityLib.SyncObjSecurity(cSPI, MELRADEXBase, cSyncCommon)
                                .PermissionsGranted = S.EffectiveRights(.FolderId, .ScheduleId, .RelationId,
                                    True, .RequestorGroups)
                            End Using
                        End Using
                        ' Starting needs either the OBJECT_FULL or the OBJECT_START bit. With
                        ' neither, nothing is launched and no status is published.
                        If (.PermissionsGranted And (SyncObjSecurityLib.SyncObjSecurity.PermissionsFlags.OBJECT_FULL Or
                            SyncObjSecurityLib.SyncObjSecurity.PermissionsFlags.OBJECT_START)) = 0 Then
                            'Permission denied
                            .ExData = New MELRADEXExceptionData(0, SPI_Msg(ScheduleMsg.SPI_SSR_NoStart),
                                LandaRia.MELRADEXBase.EventSeverity.Err, LandaRia.MELRADEXBase.EventCategory.CommandFailure)
                            Exit Sub
                        End If

                        ' The launch line is AppPath, then "SyncFiles.exe ", then the raw
                        ' CommandText, for example "<AppPath>SyncFiles.exe /S1".
                        Processor = AppPath
                        Using cDbAccess As SureSyncEntities = cSyncDBAccess.CreateDBContext
                            Processor = Processor + "SyncFiles.exe "
                            ' Shell is called with Wait set to False, so this returns as soon as
                            ' the process starts, and its exit code is never seen here.
                            Interaction.Shell((Processor & Command.CommandText), AppWinStyle.NormalFocus, False)

                            ' Under Option Strict Off a nonzero ScheduleId counts as True. Only a
                            ' schedule start, not a relation-only start, records LastStarted in
                            ' UTC and the local machine name.
                            If .ScheduleId Then
                                cSyncDBAccess.ExecuteSqlCommand(cDbAccess,
                                    "Update Schedules Set LastStarted=@P0, SchedulerUsed=@P1 where ScheduleId=@P2 ",
                                    New Object() {DateTime.UtcNow, MachineName.LocalMachine.ComputerName, .ScheduleId})
                            End If
                        End Using

                        ' Status is published for both ids in Finally, after the completion is
                        ' sent.
                        PublishStatus = True
                        SchedId = .ScheduleId
                        RelId = .RelationId

                    Case CommandRequest.CommandTypes.CommandSetTrace
                        With .RequestTrace
                            ' The VMStat bit is checked on every SetTrace request, so a request
                            ' without it stops memory statistics even if it only meant to change
                            ' logging.
                            If (.LogDetailLevel And RequestTrace.LogDetailTypes.VMStat) <> 0 Then
                                cSPI.cMELRADEXLog.MemoryStatsStart()
                            Else
                                cSPI.cMELRADEXLog.MemoryStatsStop()
                            End If

                            Select Case .RequestType
                                Case RequestTrace.RequestTypes.LogStart
                                    cSPI.cMELRADEXLog.LogStart(True, True, 0)
                                Case RequestTrace.RequestTypes.LogStartLimit
                                    ' LogStartLimit differs from LogStart only in passing 1000
                                    ' instead of 0 as the third LogStart argument.
                                    cSPI.cMELRADEXLog.LogStart(True, True, 1000)
                                Case RequestTrace.RequestTypes.LogStop
                                    cSPI.cMELRADEXLog.LogStop()
                                Case RequestTrace.RequestTypes.LogRecycle
                                    ' Recycle restarts the log only if one is open; on a closed
                                    ' log it does nothing.
                                    If cSPI.cMELRADEXLog.LogIsOpen Then
                                        cSPI.cMELRADEXLog.LogStop()
                                        cSPI.cMELRADEXLog.LogStart(True, True, 0)
                                    End If
                                Case RequestTrace.RequestTypes.LogDumpWrap
                                    cSPI.cMELRADEXLog.DumpWrapTrace(False)
                                Case RequestTrace.RequestTypes.LogDumpWrapClear
                                    cSPI.cMELRADEXLog.DumpWrapTrace(True)
                            End Select
                        End With

                    Case CommandRequest.CommandTypes.CommandEndScheduleJob
                        'Got a stop all schedule processing for a task or sequence
                        PublishStatus = True
                        SchedId = .ScheduleId
                        RelId = .RelationId

                        If (.Flags And CommandRequest.CommandFlagMask.StandAlone) Then
                            m_PublishStandAloneJobs = True
                        End If

                    Case CommandRequest.CommandTypes.CommandSyncJob
                        ' ProcessSyncEndpointJob reports a refusal through ExData rather than by
                        ' throwing, so status is still published for a refused requester.
                        ProcessSyncEndpointJob(Command)
                        PublishStatus = True
                        SchedId = .ScheduleId
                        RelId = .RelationId

                    Case CommandRequest.CommandTypes.CommandSubmitLogRecord
                        ' Log submissions are the only type that gets no completion message; see
                        ' Finally.
                        ProcessJobLog(Command)

                    Case CommandRequest.CommandTypes.CommandResyncLog
                        ProcessReturnLogRecords(Command)

                    Case CommandRequest.CommandTypes.CommandResyncLogMetadata
                        ProcessReturnLogJobList(Command)
                    Case CommandRequest.CommandTypes.CommandHoldSyncEndpointJob, CommandRequest.CommandTypes.CommandEnableSyncEndpoint
                        ' Hold and Enable publish only the schedule id, so RelId stays 0.
                        ProcessSyncEndpointEnableDisable(Command)
                        PublishStatus = True
                        SchedId = Command.ScheduleId

                    Case CommandRequest.CommandTypes.CommandAlertQuery
                        ProcessAlertQuery(Command)

                    Case CommandRequest.CommandTypes.CommandAlertSatisfy
                        'Need to get permissions to Stop
                        Using mtx As New MELRADEXMutexWait(cSyncCommon.LockTables)
                            ' Resolving an alert reuses the same rights computation as starting a
                            ' job, but it requires OBJECT_FULL or OBJECT_STOP instead.
                            Using S As New SyncObjSecurityLib.SyncObjSecurity(cSPI, MELRADEXBase, cSyncCommon)
                                .PermissionsGranted = S.EffectiveRights(.FolderId, .ScheduleId, .RelationId,
                                    True, .RequestorGroups)
                            End Using
                        End Using
                        If (.PermissionsGranted And (SyncObjSecurityLib.SyncObjSecurity.PermissionsFlags.OBJECT_FULL Or
                            SyncObjSecurityLib.SyncObjSecurity.PermissionsFlags.OBJECT_STOP)) = 0 Then
                            'Permission denied
                            .ExData = New MELRADEXExceptionData(0, "You lack sufficient permissions to resolve Alerts for this job. Job Stop permission is required. ",
                                LandaRia.MELRADEXBase.EventSeverity.Err, LandaRia.MELRADEXBase.EventCategory.CommandFailure)
                            Exit Sub
                        End If
                        ProcessSatisfyAlert(Command)
                        PublishStatus = True
                        SchedId = Command.ScheduleId
                        RelId = Command.RelationId

                    Case CommandRequest.CommandTypes.CommandAlertRetry
                        ' Retry and query requests skip the permission check that Satisfy
                        ' performs, and they publish no status.
                        ProcessRetryAlert(Command)

                    ' This type is accepted and ignored, so it avoids the Case Else exception and
                    ' completes with an empty ExData.
                    Case CommandRequest.CommandTypes.CommandSubmitJob
                        'Should NOT be sending these out to self

                    Case Else
                        ' Unknown command types throw here. The Catch turns the exception into
                        ' ExData, so the requester still gets a completion that carries the
                        ' message.
                        Throw New ApplicationException(String.Format("CommandType={0} is not supported by the Scheduler. ", Command.CommandType.ToString))
                End Select
            End With

        Catch ex As Exception
            ' DebugNotify reports the exception at critical level. The exception is then stored so
            ' the error travels back with the completion instead of escaping.
            cSyncCommon.DebugNotify(ex, , MsgBoxStyle.Critical)
            Command.ExData = New MELRADEXExceptionData(ex)

        Finally
            ' Finally runs after every Exit Sub above, so each rejected command still gets its
            ' completion unless it is a log record.
            If Command.CommandType <> CommandRequest.CommandTypes.CommandSubmitLogRecord Then
                'Don't send completion for LogRecords - to avoid unnecessary traffic
                StatusServer.StatusSendCommandCompletion(Command)
            End If
            If PublishStatus Then
                ' Publishing comes after the completion and uses zero for any id the branch did
                ' not set.
                PublishScheduleStatus(SchedId, False, RelId, 0)
            End If
            Call cSPI.MELRADEXExit(EntObj)
        End Try
    End Sub

    'Handle Disable/Enable SyncEndpoint status request
    Private Sub ProcessSyncEndpointEnableDisable(Command As CommandRequest)
        ' Sets a schedule to Hold or Ready in the database. On Ready it makes sure an
        ' ActiveSyncEndpointJob with a fresh ExecId exists, then passes the reloaded schedule to
        ' SendObjChange. Errors are attached and rethrown to ProcessCommand, which stores them in
        ' ExData.
        Dim EntObj As Integer
        Try
            EntObj = cSPI.MELRADEXEnter("Scheduler.ProcessSyncEndpointEnableDisable", SPI_TRACE)
            Using db As SureSyncEntities = cSyncDBAccess.CreateDBContext()
                ' Any command type other than HoldSyncEndpointJob yields Ready, so
                ' CommandEnableSyncEndpoint needs no explicit test.
                Dim newStatus As String = ScheduleStatus_Ready
                If Command.CommandType = CommandRequest.CommandTypes.CommandHoldSyncEndpointJob Then
                    newStatus = ScheduleStatus_Hold
                End If

                ' The status is written by direct SQL before the in-memory job table is touched.
                cSyncDBAccess.ExecuteSqlCommand(db, "Update Schedules Set Status=@P0 Where ScheduleId=@P1",
                                                New Object() {newStatus, Command.ScheduleId})
                If newStatus = ScheduleStatus_Ready Then
                    'Make Endpoint "ready for Exec"
                    Dim AAJ As ActiveSyncEndpointJob = Nothing
                    ' The shared ActiveSyncEndpointJobs dictionary is keyed by ScheduleId. An
                    ' untracked schedule gets a new entry, so enabling works even for a job not
                    ' yet held in memory.
                    If ActiveSyncEndpointJob.ActiveSyncEndpointJobs.TryGetValue(Command.ScheduleId, AAJ) = False Then
                        'We don't know anything about the task.  Create a new ActiveSyncEndpointJob
                        AAJ = New ActiveSyncEndpointJob() With {.ScheduleId = Command.ScheduleId}
                        ActiveSyncEndpointJob.ActiveSyncEndpointJobs.Add(Command.ScheduleId, AAJ)
                    End If
                    ' Each enable allocates a new ExecId, even when the entry already existed.
                    AAJ.GetNewExecId(cSyncDBAccess)
                End If

                'Send complete schedule
                Dim Sched As Schedule
                ' The schedule is reread after the update so the status just written is included.
                ' If no row matches, Sched is Nothing, and that is what gets sent.
                Using mtx As New MELRADEXMutexWait(cSyncCommon.LockTables)
                    Sched = EntityHelper.ExecuteLinqQuery(Of Schedule)(
                        Function() (From S In db.Schedules Where S.ScheduleId = Command.ScheduleId).FirstOrDefault(),
                        "SchedRow")
                End Using
                SendObjChange(Sched)
            End Using

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw

        Finally
            cSPI.MELRADEXExit(EntObj)
        End Try
    End Sub

    'Handle StartSyncEndpoint status request
    Private Sub ProcessSyncEndpointJob(ByVal Command As CommandRequest)
        ' Checks that the requesting machine is a known server whose Flags carry bit 2048. Each
        ' refusal is stored in ExData with the Security category and returns normally; only
        ' unexpected errors are rethrown.
        Dim EntObj As Integer
        Try
            EntObj = cSPI.MELRADEXEnter("Scheduler.ProcessSyncEndpointJob", SPI_TRACE)
            'Confirm authenticated request

            ServerSet.InitializeFromDatabase() 'Make sure we have active data
            ' ServerSet was just refreshed from the database, and whatever DBGuid the requester
            ' sent is replaced with this database's GUID.
            Command.DBGuid = New Guid(cSyncCommon.GetDatabaseGUID()) 'Use local DBGuid

            ' Server names are compared case-insensitively with RequestorMachine, and the first
            ' match is used.
            Dim epl As IEnumerable(Of MELRADEXServerItem) = ServerSet.Servers.Where(Function(s) String.Compare(s.ServerName, Command.RequestorMachine, True) = 0)
            Dim MatchingServer As MELRADEXServerItem = epl.Select(Function(s) s).FirstOrDefault

            If MatchingServer Is Nothing Then
                Command.ExData = New MELRADEXExceptionData(0,
                    String.Format(SPI_Msg(ScheduleMsg.SPI_SSR_NotAuthenticated) +
                    SPI_Msg(ScheduleMsg.SPI_SSR_NoStartUnauth), Command.RequestorMachine),
                    LandaRia.MELRADEXBase.EventSeverity.Technical, LandaRia.MELRADEXBase.EventCategory.Security)
                Exit Sub
            End If

            ' Neither bit set gives the not-configured message. For example, Flags 1024 passes
            ' this test but fails the next one, which gives the upgrade message, while 2048 or
            ' 3072 pass both.
            If (MatchingServer.Flags And (1024 Or 2048)) = 0 Then
                'No Permission grant
                Command.ExData = New MELRADEXExceptionData(0,
                    String.Format(SPI_Msg(ScheduleMsg.SPI_SSR_NotConfigured) +
                    SPI_Msg(ScheduleMsg.SPI_SSR_NoStopUnauth), Command.RequestorMachine),
                    LandaRia.MELRADEXBase.EventSeverity.Technical, LandaRia.MELRADEXBase.EventCategory.Security)
                Exit Sub
            End If

            If (MatchingServer.Flags And 2048) = 0 Then
                'Upgrade required
                Command.ExData = New MELRADEXExceptionData(0,
                    String.Format(SPI_Msg(ScheduleMsg.SPI_SSR_UpgradeReqCommand) +
                    SPI_Msg(ScheduleMsg.SPI_SSR_NoStopUnauth), Command.RequestorMachine),
                    LandaRia.MELRADEXBase.EventSeverity.Technical, LandaRia.MELRADEXBase.EventCategory.Security)
                Exit Sub
            End If

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw

        Finally
            cSPI.MELRADEXExit(EntObj)
        End Try
    End Sub

#Region "Log Support Processing"

    'Routines to send/receive/manage Log Synchronization requests
    Private Function GetLocalExecId(ByVal LogRecord As LogRecord, ByVal JobKey As Guid, ByVal JobId As Guid) As Integer

        ' Maps a remote job, keyed by JobKey, to the ExecId used in this database. A BeginJob
        ' record allocates a new local ExecId and marks the schedule busy, and completion records
        ' write end time and duration. Every other record just returns the cached id, or 0 when
        ' none was recorded.
        GetLocalExecId = 0
        Dim rji As RemoteJobInfo = Nothing
        ' rji stays Nothing for a JobKey seen for the first time; the BeginJob branch relies on
        ' this to choose between adding and updating.
        If m_RemoteToLocalValues.TryGetValue(JobKey, rji) Then GetLocalExecId = rji.LocalExecId
        If LogRecord.EventCategory = LandaRia.MELRADEXBase.EventCategory.BeginJob OrElse
            LogRecord.EventCategory = LandaRia.MELRADEXBase.EventCategory.PartEndJob OrElse
            LogRecord.EventCategory = LandaRia.MELRADEXBase.EventCategory.ExceptionRollbackAlertThird Then
            'Replace the logged ExecuteId with the "local" one.
            Using mtx As MELRADEXMutexWait = New MELRADEXMutexWait(cSyncCommon.LockTables)
                ' The LockTables mutex is taken before the context is created, so reading and
                ' saving the schedule row happen as one step with respect to other lock holders.
                Using cDbAccess As SureSyncEntities = cSyncDBAccess.CreateDBContext()
                    Dim Sched As Schedule = EntityHelper.ExecuteLinqQuery(Of Schedule)(
                        Function() (From Sc In cDbAccess.Schedules Where Sc.ScheduleId = LogRecord.ScheduleId).FirstOrDefault(),
                        "SchedulesRow")

                    If LogRecord.EventCategory = LandaRia.MELRADEXBase.EventCategory.BeginJob Then
                        ' A BeginJob always gets a fresh number from the "ExecId" counter, even
                        ' when the JobKey already had one, so a restarted remote job is logged
                        ' under a new local execution.
                        GetLocalExecId = GetNewControlNum("ExecId", 1)
                        If rji Is Nothing Then
                            rji = New RemoteJobInfo() With {.LocalExecId = GetLocalExecId}
                            m_RemoteToLocalValues.Add(JobKey, rji)
                        Else
                            rji.LocalExecId = GetLocalExecId
                        End If
                        ' A missing schedule row skips the save, but the mapping is still kept and
                        ' published.
                        If Sched IsNot Nothing Then
                            Sched.ExecId = GetLocalExecId
                            Sched.LastStarted = LogRecord.EventTime

                            'Update Schedule.Status here, because the local DB can get out of sync with the Remote
                            Sched.Status = ScheduleStatus_Busy
                            ' The busy fields name the local server as the agent and the remote
                            ' JobId as the job.
                            Sched.BusyAgentId = ServerSet.LocalServer.ServerId
                            Sched.BusyJobId = JobId
                            cSyncDBAccess.SaveChanges(cDbAccess)
                        End If
                        ' The updated map is published after the save, while the mutex is still
                        ' held.
                        PublishRemoteToLocalValues()
                    ElseIf LogRecord.EventCategory = LandaRia.MELRADEXBase.EventCategory.PartEndJob OrElse LogRecord.EventCategory = LandaRia.MELRADEXBase.EventCategory.ExceptionRollbackAlertThird Then
                        'Post completion information
                        If Sched IsNot Nothing Then
                            ' Both completion categories write LastCompleted and LastDuration from
                            ' the record but leave Status unchanged.
                            Sched.LastCompleted = LogRecord.EventTime
                            Sched.LastDuration = LogRecord.Duration
                            cSyncDBAccess.SaveChanges(cDbAccess)
                        End If
                    End If
                End Using
            End Using
        End If
    End Function

    ''' <summary>
    ''' Reads the version and OS values a client reports in its start message. If any differ from
    ''' the stored server entry, it updates that entry and saves the server set. Unknown machines
    ''' and messages without "Ver=" are ignored.
    ''' </summary>
    Private Sub UpdateEndpointClientVersion(ByVal StartMsg As String, ByVal MachineName As String)
        Dim EntObj As Integer
        Try
            EntObj = cSPI.MELRADEXEnter("Scheduler.UpdateEndpointClientVersion", SPI_TRACE)
            Dim s As MELRADEXServerItem = ServerSet.FindServerByName(MachineName)
            If s Is Nothing Then Exit Sub
            'Find the Version (SureSync 9.3.0)
            Dim si As Integer = StartMsg.LastIndexOf("Ver=")
            If si < 0 Then Exit Sub
            ' Ver takes everything after the last "Ver=" up to the end of the message, minus
            ' trailing periods, so the version has to be the last item in the message.
            Dim Ver As String = StartMsg.Substring(si + 4).TrimEnd("."c)
            ' The stored OS numbers serve as defaults and are kept when there is no "OS=" part.
            Dim VerMajor As Integer = s.VersionMajor
            Dim VerMinor As Integer = s.VersionMinor
            'Find the OS (OS=6.3, local)
            Dim VerI As Integer = StartMsg.LastIndexOf("OS=")
            ' The test is VerI > 0 rather than >= 0, so an "OS=" at the very start is ignored.
            ' From "OS=6.3, local", the text before the comma, "6.3", splits into 6 and 3. A part
            ' that fails to parse sets its value to 0.
            If VerI > 0 Then
                Dim VerAry As String() = StartMsg.Substring(VerI + 3).Split(","c)(0).Split("."c)
                Integer.TryParse(VerAry(0), VerMajor)
                Integer.TryParse(VerAry(1), VerMinor)
            End If
            ' Only a change triggers a database write, and SetOSVersion is called only when the OS
            ' numbers changed.
            If Ver <> s.ServiceVersion OrElse s.VersionMajor <> VerMajor OrElse s.VersionMinor <> VerMinor Then
                'we have a new version - hooray
                s.ServiceVersion = Ver
                If s.VersionMajor <> VerMajor OrElse s.VersionMinor <> VerMinor Then s.SetOSVersion(VerMajor, VerMinor)
                Using db As SureSyncEntities = cSyncDBAccess.CreateDBContext
                    ServerSet.UpdateDatabase(db)
                End Using
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EntObj)
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' Holds the LockTables mutex for its whole run and releases it in Finally, so every early Exit
    ''' Sub still frees it.
    ''' </summary>
    Private Sub ParseCommandText(ByVal Command As ZendaTec.CommandRequest)
        'In this routine, look thru the CommandText for all known parameters
        '  and fill in Command.FolderId, Command.ScheduleId or Command.RelationId
        Dim EntObj As Integer
        Try
            EntObj = cSPI.MELRADEXEnter("Scheduler.ParseCommandText", SPI_TRACE)
            cSyncCommon.LockTables.WaitOne()
            Dim Tokens As String = If(Command.CommandText, "")
            Dim TokenI, TokenValue, TokenKey As String
            Dim CmdText As String
            Dim schedName, relName As String
            CmdText = ""
            schedName = ""
            relName = ""
            While Len(Tokens)
                TokenI = Trim(cSPI.MELRADEX_ParseDelimitedString(Tokens, " "))
                If Len(TokenI) Then
                    ' The first two characters, uppercased, are the switch, and the rest of the
                    ' token is its value, so a value must follow its switch with no space.
                    ' "/snightly /41" sets schedName to "nightly" and RelationId to 1, while "/S
                    ' nightly" yields an empty name plus a token "nightly" that matches no switch.
                    TokenKey = UCase(Left(TokenI, 2))
                    If Len(TokenI) > 2 Then
                        TokenValue = Trim(cSPI.MELRADEX_ParseDelimitedString(Mid(TokenI, 3), " "))
                    Else
                        TokenValue = ""
                    End If
                    Select Case TokenKey
                        Case "/R"
                            relName = TokenValue
                        Case "/S"
                            schedName = TokenValue
                        Case "/M"
                            CmdText = TokenValue
                        Case "/2"
                            ' A value that does not parse sets the id to 0, because TryParse
                            ' writes its result either way.
                            Integer.TryParse(TokenValue, Command.FolderId)
                        Case "/3"
                            Integer.TryParse(TokenValue, Command.ScheduleId)
                        Case "/4"
                            Integer.TryParse(TokenValue, Command.RelationId)
                    End Select
                End If
            End While

            'Call the db manager to check/look up
            If Command.ScheduleId <> 0 OrElse Command.RelationId <> 0 Then Exit Sub

            ' Explicit /3 or /4 ids win over names, and with no names at all the ids are left as
            ' parsed.
            If Len(CmdText) = 0 AndAlso Len(schedName) = 0 AndAlso Len(relName) = 0 Then Exit Sub

            Using cDbAccess As SureSyncEntities = cSyncDBAccess.CreateDBContext
                'Look up first schedule
                If Len(CmdText) > 0 OrElse Len(schedName) > 0 Then
                    ' /S takes precedence over /M. The /M text is used as a schedule name only
                    ' when /S is absent, and a relation name is looked up only when neither is
                    ' given.
                    If Len(schedName) = 0 Then schedName = CmdText
                    Dim SchedRow As Schedule = EntityHelper.ExecuteLinqQuery(Of Schedule)(
                        Function() (From S In cDbAccess.Schedules Where S.ScheduleName = schedName).FirstOrDefault(),
                        "SchedRow")
                    ' An unmatched name leaves the ids at zero, and ProcessCommand passes them on
                    ' to its permission check as they are.
                    If SchedRow IsNot Nothing Then
                        Command.ScheduleId = SchedRow.ScheduleId
                        Command.FolderId = SchedRow.DesktopFolderId
                    End If
                Else
                    Dim JobRow As RelationJob = EntityHelper.ExecuteLinqQuery(Of RelationJob)(
                        Function() (From R In cDbAccess.RelationJobs Where R.RelationName = relName).FirstOrDefault(),
                        "JobRow")
                    If JobRow IsNot Nothing Then
                        Command.RelationId = JobRow.RelationId
                        Command.FolderId = JobRow.DesktopFolderId
                    End If
                End If
            End Using

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw

        Finally
            Call cSPI.MELRADEXExit(EntObj)
            ' Released after the trace exit, this matches the WaitOne at the top of the Try.
            cSyncCommon.LockTables.ReleaseMutex()
        End Try
    End Sub

#End Region

#End Region

End Class
