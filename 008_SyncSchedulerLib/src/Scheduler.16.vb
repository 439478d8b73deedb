Imports ZendaTec
Imports SyncSQLDBLib
Imports ElvaVo.SureSyncEnums

' Members the other Scheduler files call and no file holds, written from their callers.
Partial Public Class Scheduler

    ' Trace level of the command handlers in Scheduler.7.vb.
    Private Const SPI_TRACE As LandaRia.MELRADEXBase.EnterExitTraceLevels = LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal

    ' Missed-run options under the names ScanScheduler uses: with more than one scheduler, "never run"
    ' becomes "run when the schedules are reloaded" (run now).
    Private Const RunMissedNever As JobMissedOptions = JobMissedOptions.JobMissedNeverRun
    Private Const RunMissedOnReload As JobMissedOptions = JobMissedOptions.RunASAP

    ''' <summary>Runs one command taken from the command queue (ServiceThread).</summary>
    Private Sub OnNewCommand(ByVal Request As CommandRequest)
        ProcessCommand(Request)
    End Sub

    ''' <summary>Server settings or contacts changed: rescan the schedules now.</summary>
    Private Sub ServiceSet_RefreshBundleRestoreSchedule()
        SetNextScanTime(0)
    End Sub

    ''' <summary>A schedule was added or renewed: rescan the schedules now.</summary>
    Private Sub ServiceSet_RefreshAllSchedules()
        SetNextScanTime(0)
    End Sub

    ''' <summary>A relation was added or renewed: stand-alone jobs are published again on the next scan.</summary>
    Private Sub ServiceSet_RefreshRelation()
        m_PublishStandAloneJobs = True
        SetNextScanTime(0)
    End Sub

    ''' <summary>
    ''' Writes the log records a job elsewhere sends (CommandSubmitLogRecord) to JobLogs, under the local
    ''' exec id of the job (GetLocalExecId); the job statistics it carries are kept for its status.
    ''' </summary>
    Private Sub ProcessJobLog(ByVal Command As CommandRequest)
        Dim Caller As Integer
        Try
            Caller = cSPI.MELRADEXEnter("Scheduler.ProcessJobLog", SPI_TRACE)
            If Command.LogRecords Is Nothing OrElse Command.LogRecords.Length = 0 Then Exit Try
            Dim Rows As New List(Of JobLog)
            For Each Rec In Command.LogRecords
                Dim Row As New JobLog With {.ExecId = GetLocalExecId(Rec, Command.JobKey, Command.JobId), .EventNum = Rec.EventNum,
                    .EventTime = Rec.EventTime, .EventSeverity = CShort(Rec.EventSeverity), .EventCategory = CShort(Rec.EventCategory),
                    .EventDesc = Rec.EventDesc, .AgentName = Rec.AgentName, .FileName = Rec.FileName, .EventSource = Rec.EventSource,
                    .ErrNum = Rec.ErrNum, .ScheduleId = Rec.ScheduleId, .RelationId = Rec.RelationId, .BytesCopied = Rec.BytesCopied,
                    .Duration = Rec.Duration, .Flags = Rec.Flags}
                Rows.Add(Row)
            Next
            Using dbContext As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0)
                dbContext.JobLogs.AddRange(Rows)
                cSyncDBAccess.SaveChanges(dbContext)
            End Using
            Dim rji As RemoteJobInfo = Nothing
            If Command.JobStatistics IsNot Nothing AndAlso m_RemoteToLocalValues.TryGetValue(Command.JobKey, rji) Then
                rji.JobStatistics = Command.JobStatistics
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(Caller)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the log records of one execution (CommandResyncLog: Command.ExecId, of Command.ScheduleId or,
    ''' without one, of Command.RelationId) in Command.LogRecords, in event order.
    ''' </summary>
    Private Sub ProcessReturnLogRecords(ByVal Command As CommandRequest)
        Dim Caller As Integer
        Try
            Caller = cSPI.MELRADEXEnter("Scheduler.ProcessReturnLogRecords", SPI_TRACE)
            Dim ExecId As Integer = CInt(Command.ExecId)
            Using dbContext As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                Dim Rows = (From l In dbContext.JobLogs.AsNoTracking()
                            Where l.ExecId = ExecId AndAlso
                                  ((Command.ScheduleId <> 0 AndAlso l.ScheduleId = Command.ScheduleId) OrElse
                                   (Command.ScheduleId = 0 AndAlso l.RelationId = Command.RelationId))
                            Order By l.EventNum).ToList
                Command.LogRecords = (From l In Rows
                                      Select New LogRecord With {.EventTime = l.EventTime, .EventNum = l.EventNum,
                                          .EventSeverity = CType(l.EventSeverity, LandaRia.MELRADEXBase.EventSeverity),
                                          .EventCategory = CType(l.EventCategory, LandaRia.MELRADEXBase.EventCategory),
                                          .EventDesc = l.EventDesc, .AgentName = l.AgentName, .FileName = l.FileName, .ErrNum = l.ErrNum,
                                          .ScheduleId = l.ScheduleId, .RelationId = l.RelationId, .EventSource = l.EventSource,
                                          .BytesCopied = l.BytesCopied, .Duration = l.Duration, .Flags = l.Flags}).ToArray
            End Using
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(Caller)
        End Try
    End Sub

End Class

''' <summary>The object-change flag values the scheduler adds to its own flags.</summary>
Friend Class Consts
    ' A relation's job changed (ScheduleStatusChange sends it with JobStatusChange and NewJob).
    Friend Const ObjChange_RelationChange As Integer = ObjectChange.ObjChangeFlags.Scheduled
End Class

''' <summary>
''' A job that a sync endpoint runs for a schedule of this scheduler, by schedule id; made ready
''' for a run with a new exec id (ProcessSyncEndpointEnableDisable).
''' </summary>
Friend Class ActiveSyncEndpointJob
    Friend Shared ReadOnly ActiveSyncEndpointJobs As New Dictionary(Of Integer, ActiveSyncEndpointJob)
    Friend Property ScheduleId As Integer
    Friend Property ExecId As Integer

    ''' <summary>Reserves the next exec id for the job's coming run.</summary>
    Friend Sub GetNewExecId(ByVal cSyncDBAccess As SyncSQLDB)
        ExecId = CInt(cSyncDBAccess.ControlNumIncrement("ExecId", 1, False, 0, 0))
    End Sub
End Class
