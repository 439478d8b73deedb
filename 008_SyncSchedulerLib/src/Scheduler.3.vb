' Runs one scheduling pass on behalf of a timer owner. Each call claims a shared SchedControl row
' so that only one server selects jobs at a time, reads control values from the database, and then
' loops over the schedule list, starting due jobs until a pass starts none. Static locals carry
' timing state between calls, and m_StartedSchedules and m_NextRunUTC are shared with the helpers
' and with other threads under SyncLock. Every exit path ends in SetNextScanTime, so the owner
' always knows when to call again. IsJustStarted filters schedules already in flight, and
' SendObjChange pushes a schedule's state to the status service without running it.
Imports LandaRia
Imports LandaRia.MELRADEXBase
Imports LandaRia.MELRADEXBase.EnterExitTraceLevels
Imports LandaRia.SPIString
Imports ElvaVo
Imports ElvaVo.SureSyncEnums
Imports ElvaVo.SureSyncEnums.JobMissedOptions
Imports QuaroTo
Imports ZendaTec
Imports SPILicenseLib
Imports GalbeTec
Imports SPIStdBaseWLib
Imports ValriRiaLib
Imports SPIComServiceSetLib
Imports WelreRix
Imports SyncLicenseLib
Imports SyncSQLDBLib
Imports SPICommonSource
Imports SyncCommonLib

Partial Public Class Scheduler

    ''' <summary>
    ''' Either reschedules itself and returns early, or does a full pass that can start several
    ''' jobs. A job start makes the Do loop reload the list, because starting one changes the
    ''' statuses and capacity that later schedules depend on. Any exception is reported through
    ''' DebugNotify. Finally releases the SchedControl claim whenever schedBusyCtrl still refers to
    ''' it.
    ''' </summary>
    Private Sub ScanScheduler()


        ' An execution that is more than this far overdue goes to missed-job handling instead of
        ' starting at once. It also sets how late a remotely assigned schedule may be before this
        ' server reacts.
        Static CachedRetryInterval As New TimeSpan(0, 5, 0)
        Static CachedPollInterval As New TimeSpan(0, 15, 0)
        ' Static, so it survives between calls. The end of each full pass sets it to now plus 15
        ' seconds, and the check below uses it to stop scans from running closer together than
        ' that.
        Static CachedWindowStart As Date = DBDateZero

        Dim TraceId As Integer
        Dim missedJobsOption As JobMissedOptions
        Dim missedJobsMax As TimeSpan
        Dim schedBusyCtrl As MELRADEX_Control = Nothing

        Try
            TraceId = cSPI.MELRADEXEnter("Scheduler.ScanScheduler")
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("SQLServerName={0}, SQLDatabaseName={1}, SQLFailoverPartner={2}", _
                                        cSyncDBAccess.SQLServerName, cSyncDBAccess.SQLDatabaseName, cSyncDBAccess.SQLFailoverPartner), _
                                        True, True)
            End If

            'If time to save or refresh licenses, do so at safe time (while not doing anything)
            If m_NeedLicenseSave OrElse m_NeedLicenseRefresh Then
                RefreshLicenses()
            End If

            'doing it this way in case there is a failure, then this value is available for next call
            SyncLock m_LockNextScanTime
                m_NextScanTimeUTC = DBDateZero
            End SyncLock

            ' Without the status service the pass cannot report anything, so it tries again after
            ' 15000, longer than the 3000 used while paused.
            If ConnectToStatusService() = False Then
                SetNextScanTime(15000, Nothing)
                Exit Sub
            End If

            'If the paused flag is set, just dome some things, then return
            If m_Paused Then
                SetNextScanTime(3000, Nothing)
                Exit Sub
            End If

            ' Example: a pass ending at 10:00:00 sets the window to 10:00:15. A call at 10:00:05
            ' just reschedules itself for 10:00:15 and does nothing else.
            If Date.UtcNow < CachedWindowStart Then
                SetNextScanTime(-1, CachedWindowStart)
                Exit Sub
            End If

            ' A static initializer runs only once, so this holds the time of the first pass that
            ' got this far. It is then moved forward after each successful control read and acts
            ' as the last-known-good time for the error branch below.
            Static CachedWindowEnd As Date = Date.UtcNow
            ' Stays False until the first Do-loop pass completes. Schedules carrying the 16777216
            ' flag therefore get SendObjChange only during that first pass of the process.
            Static CachedServiceRunning As Boolean

            Try
                ' The defaults passed here are used when a value is absent: RunMissedJobs 0,
                ' RunMissedJobsMax 30 minutes, and MaxJobs keeps its current value.
                missedJobsOption = CType(cSyncDBAccess.ControlValueGet("RunMissedJobs", 0), JobMissedOptions)
                missedJobsMax = System.TimeSpan.FromMinutes(CType(cSyncDBAccess.ControlValueGet("RunMissedJobsMax", 30), Long))
                m_optMaxJobs = cSyncDBAccess.ControlValueGet("MaxJobs", m_optMaxJobs)
            Catch ex1 As System.Exception
                'shouldn't ever get here - control value get catches general exceptions (such as connection failures) 
                '    and returns default value. We cheat here by using current time, vs. actual error return value 
                If (Date.UtcNow - CachedWindowEnd).TotalMinutes > 20 Then
                    ' If control reads have been failing for more than 20 minutes since the last
                    ' good read, the whole program is flagged to terminate instead of running on
                    ' defaults indefinitely.
                    cSPI.MELRADEX_TerminateProgram = True
                End If
                ' Execution does not exit here. The pass goes on with whatever values were set,
                ' and this sets a 30-second follow-up time.
                m_NextScanTimeUTC = Date.UtcNow.AddSeconds(30)
            End Try

            ' Marks a successful read. The 20-minute limit in the catch block is measured from
            ' this value.
            CachedWindowEnd = Date.UtcNow

            'Check trace settings
            If paramTrace = False AndAlso paramTraceWrap = False Then
                cSPI.cMELRADEXLog.LogFolder = cSyncDBAccess.ControlValueGet("TraceFolder", "")
                ' Applied only when tracing was not forced by startup parameters. SchedTrace 1
                ' starts the log, 2 starts it with the extra 1000 argument, and any other value
                ' stops it, so clearing the setting turns tracing off on the next pass.
                Select Case cSyncDBAccess.ControlValueGet("SchedTrace", 0)
                    Case 1
                        cSPI.cMELRADEXLog.LogStart(True, True)
                    Case 2
                        cSPI.cMELRADEXLog.LogStart(True, True, 1000)
                    Case Else
                        cSPI.cMELRADEXLog.LogStop()
                End Select
            End If

            'Check our persistent Schedule Engine busy signal; if true, get out 
            Using cSPIM As New MELRADEXMutexWait(cSyncCommon.LockTables)
                ' Both the table mutex and a ReadCommitted context wrap the read-then-claim of the
                ' row, so two local threads cannot claim it together. Other servers are kept out
                ' by the owner name and timestamp stored in the row.
                Using dbContext = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                    schedBusyCtrl = EntityHelper.ExecuteLinqQuery(Function() dbContext.MELRADEX_Controls.FirstOrDefault(Function(ct) ct.ItemName = "SchedControl"), _
                                "SchedControl")
                    ' On a database that has never had a scheduler, the row is created empty, and
                    ' the claim test below then succeeds at once.
                    If schedBusyCtrl Is Nothing Then
                        schedBusyCtrl = New MELRADEX_Control With {
                            .AlterDate = DBDateZero,
                            .AlterUser = ModuleName,
                            .DateValue = DBDateZero,
                            .StringValue = "",
                            .ItemName = "SchedControl",
                            .ItemDescription = ""
                        }
                        dbContext.MELRADEX_Controls.Add(schedBusyCtrl)
                        cSyncDBAccess.SaveChanges(dbContext)
                    End If

                    ' The claim is taken when no one holds it, when this machine already holds it,
                    ' or when the holder's stamp is over 3 minutes old and treated as abandoned.
                    ' Example: server A stamped 10:00. At 10:02 this server backs off, and at
                    ' 10:03:30 it takes the row over.
                    If (schedBusyCtrl.StringValue = "" OrElse schedBusyCtrl.StringValue = MachineName.LocalMachine.ComputerNameUpper OrElse
                        (Date.UtcNow - schedBusyCtrl.DateValue).TotalMinutes > 3) Then

                        schedBusyCtrl.AlterDate = Date.UtcNow
                        schedBusyCtrl.AlterUser = ModuleName
                        schedBusyCtrl.DateValue = schedBusyCtrl.AlterDate
                        schedBusyCtrl.StringValue = MachineName.LocalMachine.ComputerNameUpper
                        ' The stamp is written and saved before any schedule work, so other
                        ' servers see the claim for the whole pass.
                        cSyncDBAccess.SaveChanges(dbContext)
                    Else
                        If cSPI.cMELRADEXLog.LogIsActive Then
                            cSPI.cMELRADEXLog.InsertMsg(String.Format("The Scheduler on '{0}' is busy selecting jobs since local time {1:yyyy-MM-dd HH:mm:ss}. ",
                                                                schedBusyCtrl.StringValue, schedBusyCtrl.DateValue.ToLocalTime()), True, True)
                        End If
                        ' Another server holds the lock. Retrying after a random delay between
                        ' 2000 and 10000 keeps competing servers from retrying in step. The row is
                        ' that server's, so Finally must not clear it.
                        schedBusyCtrl = Nothing
                        SetNextScanTime(cSPI.GetRandomNumber(2000, 10000), Nothing)
                        Exit Sub
                    End If
                End Using
            End Using

            'Check the log clean-up task (runs under the cover as part of the Scheduler)
            Dim tmpDate = cSyncDBAccess.ControlValueGet("NextLogCleanup", DBDateZero)
            ' When NextLogCleanup is due, a purge starts unless one is still running, so purges
            ' never overlap. When it is not yet due, a finished task reference is dropped.
            If tmpDate <= Date.UtcNow Then
                If m_LogPurgeTask Is Nothing OrElse m_LogPurgeTask.Status = TaskStatus.RanToCompletion Then
                    m_LogPurgeTask = PurgeLogs.StartPurgeTask(cSyncDBAccess)
                End If
            ElseIf m_LogPurgeTask IsNot Nothing AndAlso m_LogPurgeTask.Status = TaskStatus.RanToCompletion Then
                m_LogPurgeTask = Nothing
            End If

            'Load list of servers that the scheduler is using
            ServerSet.InitializeFromDatabase()
            cSyncCommon.cAlertMessage.LoadAlertFilters(New List(Of Integer))

            Dim scheduleItem As Schedule
            Dim startJob As Boolean
            Dim NumPendingStarts As Integer
            Dim CurrentRunCount As Integer
            Dim CheckNextRun As Date
            Dim SchedulerCount As Integer
            Dim MainRunCount As Integer = 0
            ' Repeats while the last pass started or reset something. Counters are reset per pass,
            ' and MainRunCount limits the balancing calculation to the first pass.
            Do
                startJob = False
                NumPendingStarts = 0
                MainRunCount += 1

                'remove any items from Started List that is no longer running
                Dim arrProcesses() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcesses
                Dim oneSchedule As Integer
                Dim oneProcess As System.Diagnostics.Process

                SyncLock m_StartedSchedules
                    ' Walks backward so that removing an entry does not shift the indexes still to
                    ' be visited. An entry goes when its process id is no longer listed or the
                    ' process has exited, which frees it for IsJustStarted.
                    For oneSchedule = (m_StartedSchedules.Count - 1) To 0 Step -1
                        Dim ProcessId As Integer = m_StartedSchedules.Values(oneSchedule)
                        oneProcess = (From p In arrProcesses Where p.Id = ProcessId Select p).FirstOrDefault
                        If oneProcess Is Nothing OrElse oneProcess.HasExited Then
                            m_StartedSchedules.Remove(m_StartedSchedules.Keys(oneSchedule))
                        End If
                    Next
                End SyncLock

                ' Cleared on every pass so that only this pass's SetNextRunTime calls and capacity
                ' checks decide the next wake-up.
                m_NextRunUTC = DBDateZero
                Using scopedMutex As New MELRADEXMutexWait(cSyncCommon.LockTables)
                    '* Get list of Schedules
                    Dim schedules As List(Of Schedule) = GetSchedulesList()
                    ' A failed list read ends the call with a warning event and a retry in 5
                    ' minutes. Finally still releases the SchedControl row.
                    If schedules Is Nothing Then
                        'If a problem getting schedules, check again in 5 minutes
                        CheckNextRun = Date.UtcNow.AddMinutes(5)
                        MELRADEXBase.SPI_LogEvent(SPI_Msg(3605) + String.Format(SPI_Msg(3606), CheckNextRun), EventLogEntryType.Warning, 0)
                        SetNextScanTime(-1, CheckNextRun)
                        Exit Sub
                    End If

                    'If this is the first loop, compute how many schedulers we have configured
                    If MainRunCount = 1 Then
                        ' When more than one scheduler is configured, RunMissedNever is raised to
                        ' RunMissedOnReload, so a missed job is not dropped only because this
                        ' server did not see it on time.
                        SchedulerCount = ComputeSchedulerBalancing(schedules)
                        If SchedulerCount > 1 Then
                            If missedJobsOption = RunMissedNever Then
                                missedJobsOption = RunMissedOnReload
                            End If
                        End If
                    End If

                    '* Loop to start all schedules that should run
                    For Each scheduleItem In schedules
                        'See if a schedule was started; if so, go back to top to reload list
                        If startJob Then Exit For
                        ' Leaves at once when termination is requested. Finally still releases the
                        ' claim.
                        If cSPI.MELRADEX_TerminateProgram Then Exit Sub
                        ' Only monitor and normal schedules are processed. Any other type is
                        ' skipped.
                        If scheduleItem.ScheduleType = ScheduleTypes.ScheduleTypeMonitor OrElse scheduleItem.ScheduleType = ScheduleTypes.ScheduleTypeNormal Then
                            cSyncCommon.ScheduleId = scheduleItem.ScheduleId
                            cSyncCommon.JobKey = scheduleItem.JobKey

                            ' The three flag tests are checked in order, so the 16777216 bit wins
                            ' over the other two. Only schedules with none of them set reach the
                            ' timing logic.
                            If (scheduleItem.Flags And 16777216) <> 0 Then
                                'Do object change as part of Scheduler project since db chg is general
                                If CachedServiceRunning = False Then
                                    SendObjChange(scheduleItem)
                                End If
                            ElseIf (scheduleItem.Flags And 67108864) <> 0 Then
                                'Just bypass - Schedule Setup creates the folder
                            ElseIf (scheduleItem.Flags And 33554432) <> 0 Then
                                'Bypass temp schedule until schedule properly set
                            Else
                                Dim nextExecTime As Date = scheduleItem.NextExecution.ToUniversalTime
                                If cSPI.cMELRADEXLog.LogIsActive Then
                                    cSPI.cMELRADEXLog.InsertMsg(String.Format("Processing Schedule Id={0}, Name={1}, NextExecution={2}, ScheduleStatus={3}, SchedServer={4}", _
                                                            scheduleItem.ScheduleId, scheduleItem.ScheduleName, scheduleItem.NextExecution, scheduleItem.Status, scheduleItem.SchedServer) & vbCrLf &
                                                        String.Format("LastStarted.ToLocalTime={0}, SchedulerUsed={1}", scheduleItem.LastStarted.ToLocalTime, scheduleItem.SchedulerUsed), _
                                                              True, True)
                                End If

                                ' A schedule started moments ago may still show Waiting. Skipping
                                ' it stops a second start from this or another server.
                                If IsJustStarted(scheduleItem) Then
                                    'do nothing
                                Else
                                    'If specified, make sure that the Scheduler that the schedule is assigned to is the one running
                                    Dim runNow As Boolean = False
                                    Dim schedServerFound As Boolean
                                    ' A schedule with no assigned server, or one assigned to this
                                    ' machine, runs here. The server-name comparison ignores case.
                                    If scheduleItem.SchedServer.Length = 0 OrElse _
                                            scheduleItem.SchedServer.ToUpperInvariant = MachineName.LocalMachine.ComputerNameUpper Then
                                        runNow = True
                                    Else
                                        schedServerFound = False
                                        For Each oneServer As MELRADEXServerItem In ServerSet.Servers
                                            If oneServer.HasScheduler AndAlso oneServer.ServerName.Equals(scheduleItem.SchedServer, StringComparison.InvariantCultureIgnoreCase) Then
                                                schedServerFound = True
                                                ' The assigned server was found. This server takes
                                                ' the schedule only if the flag bit 64 is set and
                                                ' that server's SchedBusyProcessId is 0. Otherwise
                                                ' the schedule is left to the Waiting branch further
                                                ' down.
                                                If oneServer.SchedBusyProcessId = 0 AndAlso (scheduleItem.Flags And 64) <> 0 Then
                                                    runNow = True
                                                End If
                                                Exit For ' no reason to look at more
                                            End If
                                        Next oneServer
                                        ' An assignment to a server that is not a known scheduler
                                        ' in ServerSet is treated as unassigned, so the schedule
                                        ' is not orphaned.
                                        If schedServerFound = False Then runNow = True
                                    End If

                                    If runNow Then
                                        Select Case scheduleItem.Status
                                            Case ScheduleStatus_Waiting
                                                If scheduleItem.ScheduleType = ScheduleTypes.ScheduleTypeMonitor Then
                                                    ' Monitors have their own capacity counter. When it
                                                    ' is used up, the rescan is pulled in to at most one
                                                    ' minute away.
                                                    If m_AllowedMonitors > 0 Then
                                                        startJob = startJob Or RunJob(scheduleItem, False)
                                                    Else
                                                        cSPI.cMELRADEXLog.InsertMsg("Too many Monitors active. Monitor will not start yet. Schedule=" & scheduleItem.ScheduleName, True, True)
                                                        NumPendingStarts += 1
                                                        If m_NextRunUTC > Date.UtcNow.AddMinutes(1) Then
                                                            m_NextRunUTC = Date.UtcNow.AddMinutes(1)
                                                        End If
                                                    End If
                                                Else
                                                    'Normal processing
                                                    If m_AllowedSchedules > 0 Then
                                                        ' Example with the 5-minute retry interval: due at
                                                        ' 10:00, a scan at 10:04 starts the job, while a
                                                        ' scan at 10:06 passes it to ProcessMissedJobs with
                                                        ' the configured option and maximum.
                                                        If nextExecTime <= Date.UtcNow Then
                                                            'Time to run
                                                            If Date.UtcNow.Subtract(nextExecTime) > CachedRetryInterval Then
                                                                ProcessMissedJobs(missedJobsOption, missedJobsMax, nextExecTime, scheduleItem)
                                                            Else
                                                                startJob = startJob Or RunJob(scheduleItem, False)
                                                            End If
                                                        Else
                                                            'Not time to run yet
                                                            SetNextRunTime(nextExecTime, True, scheduleItem)
                                                        End If
                                                    Else
                                                        ' Capacity is full. With several schedulers the
                                                        ' rescan is capped at one minute, because another
                                                        ' server may free capacity; a single scheduler waits
                                                        ' up to five.
                                                        cSPI.cMELRADEXLog.InsertMsg("Too many Job Packages active. Job Package will not start yet. Schedule=" & scheduleItem.ScheduleName, True, True)
                                                        NumPendingStarts += 1
                                                        If SchedulerCount > 1 Then
                                                            If m_NextRunUTC > Date.UtcNow.AddMinutes(1) Then
                                                                m_NextRunUTC = Date.UtcNow.AddMinutes(1)
                                                            End If
                                                        Else
                                                            If m_NextRunUTC > Date.UtcNow.AddMinutes(5) Then
                                                                m_NextRunUTC = Date.UtcNow.AddMinutes(5)
                                                            End If
                                                        End If
                                                    End If
                                                End If

                                            Case ScheduleStatus_Busy, ScheduleStatus_BetweenIntervals
                                                ' Continuation schedules and monitor intervals only
                                                Dim test As New MELRADEXSyncBusy(cSyncCommon)
                                                ' When ScheduleResetBusy returns True the list is
                                                ' stale, so the For Each is left and the Do loop
                                                ' reloads it.
                                                If test.ScheduleResetBusy(scheduleItem.ScheduleId, False) Then
                                                    startJob = True
                                                    Exit For
                                                End If

                                            ' Ready monitors bypass the normal capacity check.
                                            ' Ready normal schedules follow the same capacity rule
                                            ' as Waiting ones.
                                            Case ScheduleStatus_Ready
                                                ' Monitors that completed a run & need to be rescanned
                                                If m_AllowedSchedules > 0 OrElse scheduleItem.ScheduleType = ScheduleTypes.ScheduleTypeMonitor Then
                                                    startJob = startJob Or RunJob(scheduleItem, False)
                                                Else
                                                    cSPI.cMELRADEXLog.InsertMsg("Too many Job Packages active. Job Package will not start yet. Schedule=" & scheduleItem.ScheduleName, True, True)
                                                    NumPendingStarts += 1
                                                    If SchedulerCount > 1 Then
                                                        If m_NextRunUTC > Date.UtcNow.AddMinutes(1) Then
                                                            m_NextRunUTC = Date.UtcNow.AddMinutes(1)
                                                        End If
                                                    Else
                                                        If m_NextRunUTC > Date.UtcNow.AddMinutes(5) Then
                                                            m_NextRunUTC = Date.UtcNow.AddMinutes(5)
                                                        End If
                                                    End If
                                                End If
                                        End Select
                                    ElseIf scheduleItem.Status = ScheduleStatus_Waiting Then
                                        ' Waiting Schedules
                                        If Date.UtcNow.Subtract(nextExecTime) > CachedRetryInterval AndAlso scheduleItem.ScheduleType = 0 Then
                                            ' Reached only for normal-type (0) schedules assigned
                                            ' to another server that are more than
                                            ' CachedRetryInterval overdue. Flag 64 decides whether
                                            ' this server steps in or only logs a warning.
                                            cSPI.MELRADEX_ErrClear()
                                            If (scheduleItem.Flags And 64) <> 0 Then
                                                ' o	NoRemote && not run by deadline -> run now as watchdog detects & re-schedules
                                                MELRADEXBase.SPI_LogEvent(
                                                    String.Format(SPI_Msg(300), scheduleItem.ScheduleName, MachineName.LocalMachine.ComputerName, scheduleItem.SchedServer),
                                                    EventLogEntryType.Information, 0)
                                                startJob = startJob Or RunJob(scheduleItem, False)
                                            Else
                                                ' o	not NoRemote && not run by deadline -> do not run (will be run by other scheduler)
                                                MELRADEXBase.SPI_LogEvent(
                                                    String.Format(SPI_Msg(3607) +
                                                    SPI_Msg(3608), scheduleItem.ScheduleName, scheduleItem.SchedServer),
                                                        EventLogEntryType.Warning, 0)
                                            End If
                                        Else
                                            ' Not yet overdue, so the other server gets its
                                            ' chance. The False argument separates this from the
                                            ' locally runnable case above.
                                            SetNextRunTime(nextExecTime, False, scheduleItem)
                                        End If
                                    ElseIf scheduleItem.Status = ScheduleStatus_Busy OrElse scheduleItem.Status = ScheduleStatus_BetweenIntervals Then
                                        Dim test As New MELRADEXSyncBusy(cSyncCommon)
                                        ' Busy or between-interval schedules assigned elsewhere
                                        ' may still be reset by this server. A successful reset
                                        ' restarts the list, the same as in the local case.
                                        If test.ScheduleResetBusy(scheduleItem.ScheduleId, False) Then
                                            startJob = True
                                            Exit For
                                        End If
                                    End If
                                End If
                            End If
                        End If 'If ScheduleType <> Alert 
                    Next
                End Using
                ' Set after the first complete pass, so later passes and later calls skip
                ' SendObjChange.
                CachedServiceRunning = True
            Loop While startJob

            SyncLock m_StartedSchedules
                ' A short 2.5-minute recheck when other schedulers share the work or locally
                ' started processes are still tracked, and 15 minutes when there are none.
                If SchedulerCount > 1 OrElse m_StartedSchedules.Count > 0 Then
                    CheckNextRun = Date.UtcNow.AddMinutes(2.5)
                Else
                    CheckNextRun = Date.UtcNow.AddMinutes(15)
                End If
            End SyncLock

            ' An earlier pending run time found during the pass replaces the default, as long as
            ' one was recorded.
            If (m_NextRunUTC < CheckNextRun) AndAlso (m_NextRunUTC <> DBDateZero) Then
                CheckNextRun = m_NextRunUTC
            End If

            'Make sure that we re-evaluate list no more than every 15 seconds
            CachedWindowStart = Date.UtcNow.AddSeconds(15)
            ' Example: a schedule due 5 seconds from now would give now+5s, but it is raised to
            ' now+15s, the same floor the early-return check enforces.
            If CheckNextRun < CachedWindowStart Then CheckNextRun = CachedWindowStart

            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("NextRun.ToLocalTime={0}, NextAlarm.ToLocalTime={1}, NumPendingStarts={2:n0}", m_NextRunUTC.ToLocalTime, CheckNextRun.ToLocalTime, NumPendingStarts), True, True)
            End If

            ' The normal exit. Every early return above also ends in a SetNextScanTime call.
            SetNextScanTime(-1, CheckNextRun)

        Catch ex As System.Exception
            ' Failures are reported and not rethrown, so the caller's timer keeps running. Finally
            ' then releases the claim.
            cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
        Finally
            ' schedBusyCtrl is set as soon as the SchedControl row is read or created, and cleared
            ' again when another server holds it. While it is set, every exit, including the early
            ' returns and exceptions, resets the row to an empty owner and DBDateZero.
            If schedBusyCtrl IsNot Nothing Then
                Using cSPIM As New MELRADEXMutexWait(cSyncCommon.LockTables)
                    Using dbContext = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                        cSyncDBAccess.ExecuteSqlCommand(dbContext, "Update SPI_Controls Set DateValue=@P0, StringValue='' Where ItemName='SchedControl' ", DBDateZero)
                    End Using
                End Using
            End If
            cSPI.MELRADEXExit(TraceId)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only for schedules that are due, have a SchedulerUsed value, and are not Busy
    ''' or BetweenIntervals, and that were either started by this process or started by another
    ''' machine in the last 5 minutes. It may pull m_NextRunUTC earlier as a side effect.
    ''' </summary>
    Private Function IsJustStarted(ByVal ScheduleItem As Schedule) As Boolean
        IsJustStarted = False
        With ScheduleItem
            ' NextExecution is compared with local Now here, which matches ScanScheduler
            ' converting it with ToUniversalTime.
            If .NextExecution > Now Then
                IsJustStarted = False
            ElseIf Len(.SchedulerUsed) = 0 _
                OrElse .Status = ScheduleStatus_Busy _
                OrElse .Status = ScheduleStatus_BetweenIntervals Then
                IsJustStarted = False
            Else
                SyncLock m_StartedSchedules
                    ' Checked under the same lock ScanScheduler uses when it prunes exited
                    ' processes, so a started entry is seen either before or after pruning, never
                    ' partway through.
                    If m_StartedSchedules.ContainsKey(ScheduleItem.ScheduleId) Then
                        IsJustStarted = True
                    End If
                End SyncLock
                If IsJustStarted = False AndAlso .SchedulerUsed <> MachineName.LocalMachine.ComputerName Then
                    ' Example: another server started the schedule at 10:02 and it is now 10:04,
                    ' so it is skipped, and m_NextRunUTC is set to 10:07 unless it was already
                    ' earlier or unset.
                    If .LastStarted > Date.UtcNow.AddMinutes(-5) Then
                        IsJustStarted = True
                        If (m_NextRunUTC > .LastStarted.AddMinutes(5)) OrElse (m_NextRunUTC = DBDateZero) Then
                            m_NextRunUTC = .LastStarted.AddMinutes(5)
                        End If
                    End If
                End If
                If IsJustStarted Then
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("Schedule was recently started and will be skipped for now. Schedule={0}, LastStarted.ToLocalTime={1} on {2}",
                                                        ScheduleItem.ScheduleName, .LastStarted.ToLocalTime, .SchedulerUsed), True, True)
                End If
            End If
        End With
    End Function

    ''' <summary>
    ''' Builds a PublisherInfo carrying an ObjectChange for the schedule and publishes it through
    ''' the status service, so clients see its current state without a publisher being run. Errors
    ''' are reported, not rethrown.
    ''' </summary>
    Private Sub SendObjChange(ByVal ScheduleItem As Schedule)

        Dim TraceId As Integer
        Try
            TraceId = cSPI.MELRADEXEnter("Scheduler.SendObjChange")

            'Do instead of running publisher - client just needs job name & type
            Dim publisherInfo As New PublisherInfo

            ' The outer package and its ObjectChange carry the same DBGuid, JobId, ScheduleId and
            ' JobKey, so receivers can match them.
            With publisherInfo
                .DBGuid = m_OurDBGUID
                .JobId = ServiceSet.JobId
                .ObjectChange = New ObjectChange
                .ScheduleId = ScheduleItem.ScheduleId
                .JobKey = ScheduleItem.JobKey
                .StatusChange = PublisherInfo.StatusChangeFlags.Schedule_UnitChange

                With .ObjectChange
                    .DBGuid = m_OurDBGUID
                    .Flags = Consts.ObjChange_RelationChange + ObjectChange.ObjChangeFlags.JobStatusChange +
                                ObjectChange.ObjChangeFlags.NewJob
                    .FolderId = ScheduleItem.DesktopFolderId
                    .JobId = ServiceSet.JobId
                    .JobName = GetScheduleName(ScheduleItem)

                    'Set new Status
                    Select Case ScheduleItem.Status
                        ' Maps the schedule's status to the job object status clients show. Any
                        ' status not listed, Waiting included, shows as waiting for the next
                        ' execution.
                        Case ScheduleStatus_Hold
                            .NewStatus = MELRADEXEnums.JobObjectStatus.Disabled
                        Case ScheduleStatus_Busy
                            .NewStatus = MELRADEXEnums.JobObjectStatus.InProcess
                        Case ScheduleStatus_Done
                            .NewStatus = MELRADEXEnums.JobObjectStatus.Complete
                        Case ScheduleStatus_BetweenIntervals
                            .NewStatus = MELRADEXEnums.JobObjectStatus.Blocked
                        Case ScheduleStatus_Ready
                            .NewStatus = MELRADEXEnums.JobObjectStatus.FwdReady
                        Case Else 'waiting
                            .NewStatus = MELRADEXEnums.JobObjectStatus.WaitNextExecution
                    End Select

                    .NextExecution = ScheduleItem.NextExecution
                    If ScheduleItem.ScheduleType = ScheduleTypes.ScheduleTypeMonitor Then
                        .PropertyType = MELRADEXEnums.PropertyPageTypes.Monitor
                    Else
                        .PropertyType = MELRADEXEnums.PropertyPageTypes.Sync
                    End If
                    .PublisherType = cSPI.MELRADEXProgramId
                    .RelationId = 0
                    .RuleNumber = 0
                    .ScheduleId = ScheduleItem.ScheduleId
                    .JobKey = publisherInfo.JobKey
                End With

                'Start obj change to start job
                .Flags = 0
                ' With this bit set, a JobStatus package is added that repeats the name and the
                ' status picked above, uses LastStarted as its start time, and names this machine
                ' as the server. From ScanScheduler this branch is always taken, since that is the
                ' only case it calls this method for.
                If (ScheduleItem.Flags And 16777216) <> 0 Then
                    .Flags = .Flags + PublisherInfo.StatusPkg_Job
                    .StatusChange = .StatusChange + PublisherInfo.StatusChangeFlags.Schedule_JobChange
                    .JobStatus = New JobStatus
                    With .JobStatus
                        .DBGuid = m_OurDBGUID
                        .ExecId = ScheduleItem.ExecId
                        .JobCompletedTime = DBDateZero
                        .JobDisplayId = ""
                        .JobName = GetScheduleName(ScheduleItem)
                        .JobStartTime = ScheduleItem.LastStarted
                        .Status = publisherInfo.ObjectChange.NewStatus
                        .JobType = MELRADEXEnums.SyncObjectTypes.Schedule
                        .NextExecution = DBDateZero
                        .NumSteps = 1
                        .RelationId = 0
                        .RelationName = ""
                        .RelationStartTime = DBDateZero
                        .ScheduleId = ScheduleItem.ScheduleId
                        .ServerName = MachineName.LocalMachine.ComputerName
                    End With
                ElseIf (ScheduleItem.Flags And 100925440) <> 0 Then
                    ' Without the 16777216 bit, a schedule matching the 100925440 mask gets only
                    ' the relation package flag. Otherwise Flags stays 0.
                    .Flags = .Flags + PublisherInfo.StatusPkg_Rel
                End If
            End With

            'Send object change
            If ConnectToStatusService() Then
                ' Connection is checked again just before publishing, because the connection made
                ' at the start of the scan may have dropped. If it fails, the change is silently
                ' dropped.
                StatusServer.StatusPublish(publisherInfo)
            End If

        Catch ex As System.Exception
            cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
        Finally
            cSPI.MELRADEXExit(TraceId)
        End Try
    End Sub

End Class
