' Claims and releases relation jobs and schedules in the database by writing the owning machine
' and process id onto the record, so other processes can tell the record is taken. Each method
' loads the record by id from its own context, except that JobResetBusy can use the caller's, and
' throws ApplicationException when the row is missing. Before claiming or clearing a busy record,
' the code checks whether the recorded process id is still running as a SyncFiles process on the
' recorded machine. A live owner leaves the record untouched; a dead or unreachable one is treated
' as stale and cleared. ScheduleMakeBusy saves the prior schedule status in two flag bits, which
' ScheduleResetBusy reads to restore Hold, Done or Waiting.
Option Explicit On
Option Strict On

Imports LandaRia.MELRADEXBase
Imports ElvaVo.SureSyncEnums
Imports ElvaVo.MFTEnums
Imports SPIStdBaseWLib
Imports WelreRix.EntityHelper
Imports WelreRix.MELRADEXConnectionInfoTools
Imports SyncSQLDBLib


Public Class MELRADEXSyncBusy

  Const ModuleName As String = "MELRADEXSyncBusy"

  ''' <summary>
  ''' Both fields are set only by the constructor, and every method uses them without a null check.
  ''' </summary>
  Dim cSyncCommon As SyncCommon
  Dim cSyncDBAccess As SyncSQLDB

  ''' <summary>
  ''' Returns True only after the claim is saved. Returns False without saving when a live SyncFiles
  ''' process already holds the job, or when the liveness check fails in a way other than
  ''' InvalidOperationException.
  ''' </summary>
  Public Function JobMakeBusy(ScheduleId As Integer, RelationId As Integer, ServerId As Integer, JobId As Guid) As Boolean

    Dim MethodBase As Integer

    JobMakeBusy = False
    Try
      MethodBase = cSPI.MELRADEXEnter("MELRADEXSyncBusy.JobMakeBusy", EnterExitTraceLevels.TraceLevel3)

      Using tempDBContext = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
        Dim JobRecord = ExecuteLinqQuery(Function() (From s In tempDBContext.RelationJobs
                                                     Where s.RelationId = RelationId
                                                     Select s).FirstOrDefault, "JobRecord")
        If JobRecord Is Nothing Then Throw New ApplicationException("RelationJob record was not found. ")
        ' A BusyProcessId of 0 means the job is free; any other value is a process id on
        ' BusyMachine.
        If JobRecord.BusyProcessId <> 0 Then
          Try
            ' GetProcessesByName with a machine name queries that machine. Select True with
            ' FirstOrDefault yields False when no process has the recorded id.
            If (From p In Process.GetProcessesByName("SyncFiles", JobRecord.BusyMachine)
                Where p.Id = JobRecord.BusyProcessId
                Select True).FirstOrDefault Then
              If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"RelationId={RelationId:n0} is already busy on {JobRecord.BusyMachine}. ", True, True)
              ' Exit Try leaves BusyProcessId nonzero, so the check after the inner Try abandons
              ' the claim.
              Exit Try
            End If
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Resetting previously busy status for RelationId={RelationId:n0} on {JobRecord.BusyMachine}. ", True, True)
            JobRecord.BusyProcessId = 0
          Catch ex As InvalidOperationException
            SPI_AssertErrAttach(ex, "", "")
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Resetting previously busy status for RelationId={RelationId:n0} on {JobRecord.BusyMachine} because we lost our connection to the server. ", True, True)
            JobRecord.BusyProcessId = 0
          Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
          End Try
          ' Exiting here disposes the context through the Using block without saving, and
          ' JobMakeBusy stays False.
          If JobRecord.BusyProcessId <> 0 Then Exit Try
        End If
        ' These fields identify the new owner: the local machine and the current process id. Later
        ' liveness checks in this class test exactly these two values.
        With JobRecord
          .BusyScheduleId = ScheduleId
          .BusyExecId = cSyncCommon.ExecId
          .BusyMachine = MachineName.LocalMachine.ComputerName
          .BusyProcessId = Process.GetCurrentProcess.Id
          .BusyAgentId = ServerId
          .LastExecuted = Date.UtcNow
          .UserId = SPIBaseW.UserAndMachineNames
          .BusyJobId = JobId
        End With
        cSyncDBAccess.SaveChanges(tempDBContext)
        cSPI.cMELRADEXLog.InsertMsg($"Job set to Busy status for ScheduleId={ScheduleId:n0}, RelationId={RelationId:n0}", True, True)

        ' Set only after SaveChanges succeeds, so True always means the claim was persisted.
        JobMakeBusy = True
      End Using

    Catch ex As Exception
      SPI_AssertErrAttach(ex, "", "")
      Throw
    Finally
      cSPI.MELRADEXExit(MethodBase)
    End Try

  End Function

  ''' <summary>
  ''' A single UPDATE that does not load the row or check who owns it. It clears only BusyScheduleId
  ''' and BusyProcessId and leaves BusyMachine and the other busy fields as they were.
  ''' </summary>
  Public Sub JobMakeAvailable(RelationId As Integer)

    Dim MethodBase As Integer

    Try
      MethodBase = cSPI.MELRADEXEnter("MELRADEXSyncBusy.JobMakeAvailable", EnterExitTraceLevels.TraceLevel3)

      Using tempDBContext = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
        cSyncDBAccess.ExecuteSqlCommand(tempDBContext, "Update RelationJobs Set BusyScheduleId = 0, BusyProcessId = 0 Where RelationId=@P0 ", RelationId)
        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"RelationId={RelationId:n0} removed busy status. ", True, True)
      End Using

    Catch ex As Exception
      SPI_AssertErrAttach(ex, "", "")
      Throw
    Finally
      cSPI.MELRADEXExit(MethodBase)
    End Try

  End Sub

  ''' <summary>
  ''' Clears a stale job claim. Returns True only when a nonzero BusyProcessId was found dead or
  ''' unreachable and the change was saved. A free job or a live owner gives False.
  ''' </summary>
  Public Function JobResetBusy(RelationId As Integer,
                               Optional PassedContext As SureSyncEntities = Nothing) As Boolean

    Dim MethodBase As Integer
    ' When the caller passes a context, the caller keeps ownership. SaveChanges below then also
    ' commits any other pending changes in that context.
    Dim tempDBContext As SureSyncEntities = PassedContext

    JobResetBusy = False
    Try
      MethodBase = cSPI.MELRADEXEnter(ModuleName & $".JobResetBusy RelationId={RelationId:n0}", EnterExitTraceLevels.TraceLevel3)

      If tempDBContext Is Nothing Then tempDBContext = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
      Dim JobRecord = ExecuteLinqQuery(Function() (From s In tempDBContext.RelationJobs
                                                   Where s.RelationId = RelationId
                                                   Select s).FirstOrDefault, "JobRecord")
      If JobRecord Is Nothing Then Throw New ApplicationException("RelationJob record was not found. ")
      ' An already free job needs no reset, so the method returns False without saving.
      If JobRecord.BusyProcessId = 0 Then Exit Try
      Try
        If (From p In Process.GetProcessesByName("SyncFiles", JobRecord.BusyMachine)
            Where p.Id = JobRecord.BusyProcessId
            Select True).FirstOrDefault Then
          If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"RelationId={RelationId:n0} is busy on {JobRecord.BusyMachine}. ", True, True)
          Exit Try
        End If
        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Resetting previously busy status for RelationId={RelationId:n0} on {JobRecord.BusyMachine}. ", True, True)
        JobRecord.BusyProcessId = 0
      Catch ex As InvalidOperationException
        SPI_AssertErrAttach(ex, "", "")
        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Resetting previously busy status for RelationId={RelationId:n0} on {JobRecord.BusyMachine} because we lost our connection to the server. ", True, True)
        JobRecord.BusyProcessId = 0
      Catch ex As Exception
        SPI_AssertErrAttach(ex, "", "")
      End Try
      If JobRecord.BusyProcessId <> 0 Then Exit Try
      ' Unlike JobMakeBusy, which overwrites every busy field, a reset clears only the process and
      ' schedule ids.
      JobRecord.BusyScheduleId = 0
      cSyncDBAccess.SaveChanges(tempDBContext)
      JobResetBusy = True
      If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Busy state reset for RelationId={RelationId:n0}", True, True)

    Catch ex As Exception
      SPI_AssertErrAttach(ex, "", "")
      Throw
    Finally
      ' Only a context created here is disposed; a passed context stays open for the caller.
      If PassedContext Is Nothing AndAlso tempDBContext IsNot Nothing Then
        tempDBContext.Dispose()
        tempDBContext = Nothing
      End If
      cSPI.MELRADEXExit(MethodBase)
    End Try

  End Function

  ''' <summary>
  ''' Uses the same liveness check as JobMakeBusy, but on Schedules. It also switches Status to Busy
  ''' and records the status it is leaving in Flags so that ScheduleResetBusy can restore it.
  ''' </summary>
  Public Function ScheduleMakeBusy(ScheduleId As Integer,
                                   ServerId As Integer,
                                   JobId As Guid) As Boolean

    Dim MethodBase As Integer

    ScheduleMakeBusy = False
    Try
      MethodBase = cSPI.MELRADEXEnter("MELRADEXSyncBusy.ScheduleMakeBusy", EnterExitTraceLevels.TraceLevel3)

      Using tempDBContext = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
        Dim ScheduleRecord = ExecuteLinqQuery(Function() (From s In tempDBContext.Schedules
                                                          Where s.ScheduleId = ScheduleId
                                                          Select s).FirstOrDefault, "ScheduleRecord")
        If ScheduleRecord Is Nothing Then Throw New ApplicationException("Schedule record was not found. ")
        If ScheduleRecord.BusyProcessId <> 0 Then
          Try
            If (From p In Process.GetProcessesByName("SyncFiles", ScheduleRecord.BusyMachine)
                Where p.Id = ScheduleRecord.BusyProcessId
                Select True).FirstOrDefault Then
              If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"ScheduleId={ScheduleId:n0} is already busy on {ScheduleRecord.BusyMachine}. ", True, True)
              Exit Try
            End If
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Resetting previously busy status for ScheduleId={ScheduleId:n0} on {ScheduleRecord.BusyMachine}. ", True, True)
            ScheduleRecord.BusyProcessId = 0
          Catch ex As InvalidOperationException
            SPI_AssertErrAttach(ex, "", "")
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Resetting previously busy status for ScheduleId={ScheduleId:n0} on {ScheduleRecord.BusyMachine} because we lost our connection to the machine. ", True, True)
            ScheduleRecord.BusyProcessId = 0
          Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
          End Try
          If ScheduleRecord.BusyProcessId <> 0 Then Exit Try
        End If
        With ScheduleRecord
          ' Bits &H1 and &H2 are cleared only when the schedule is not already Busy or
          ' BetweenIntervals. Reclaiming a stale busy schedule therefore keeps the bits saved by
          ' the earlier claim.
          If .Status <> ScheduleStatus_Busy AndAlso .Status <> ScheduleStatus_BetweenIntervals Then .Flags = .Flags And Not &H3
          ' Example: Status Hold, type other than BackupOnSchedule, Flags 0 gives Flags 1, which a
          ' later reset turns back into Hold. A BackupOnSchedule schedule on Hold gets bit 1
          ' cleared instead, so it does not return to Hold.
          If .Status = ScheduleStatus_Hold Then
            If .ScheduleType <> ScheduleTypes.BackupOnSchedule Then
              .Flags = .Flags Or &H1
            Else
              .Flags = .Flags And Not &H1
            End If
          ' Example: Status Done with Flags 0 gives Flags 2, which a reset turns back into Done.
          ' Any other status, such as Waiting, leaves both bits clear, and a reset yields Waiting.
          ElseIf .Status = ScheduleStatus_Done Then
            .Flags = .Flags Or &H2
          End If
          .Status = ScheduleStatus_Busy
          .LastStarted = Date.UtcNow
          .SchedulerUsed = MachineName.LocalMachine.ComputerName
          .ExecId = cSyncCommon.ExecId
          .BusyMachine = MachineName.LocalMachine.ComputerName
          .BusyProcessId = Process.GetCurrentProcess.Id
          .BusyAgentId = ServerId
          .BusyJobId = JobId
          .UserId = SPIBaseW.UserAndMachineNames
          ' This message is written without checking LogIsActive. The full record dump on the next
          ' line is written only when logging is active.
          cSPI.cMELRADEXLog.InsertMsg($"Schedule Status set to {.Status} for {.ScheduleName}.", True, True)
          If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(ScheduleRecord.ToString, True, True)
          cSyncDBAccess.SaveChanges(tempDBContext)
        End With
        ' Reached only after SaveChanges inside the With block succeeds.
        ScheduleMakeBusy = True
      End Using

    Catch ex As Exception
      SPI_AssertErrAttach(ex, "", "")
      Throw
    Finally
      cSPI.MELRADEXExit(MethodBase)
    End Try

  End Function

  ''' <summary>
  ''' Marks the schedule Done and clears BusyProcessId without checking the owner, then passes the
  ''' record and its context to SyncCommon.Reschedule.
  ''' </summary>
  Public Function ScheduleMakeAvailable(ScheduleId As Integer) As Boolean

    Dim MethodBase As Integer
    ' Severity, Category and Msg start at their defaults. A nonzero Severity after Reschedule is
    ' what triggers the event logging below.
    Dim Severity As EventSeverity
    Dim Category As EventCategory
    Dim Msg As String = ""

    ScheduleMakeAvailable = False
    Try
      MethodBase = cSPI.MELRADEXEnter("MELRADEXSyncBusy.ScheduleMakeAvailable", EnterExitTraceLevels.TraceLevel3)

      Using tempDBContext = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
        Dim ScheduleRecord = ExecuteLinqQuery(Function() (From s In tempDBContext.Schedules
                                                          Where s.ScheduleId = ScheduleId
                                                          Select s).FirstOrDefault, "ScheduleRecord")
        If ScheduleRecord Is Nothing Then Throw New ApplicationException("Schedule record was not found. ")
        With ScheduleRecord
          .Status = ScheduleStatus_Done
          .BusyProcessId = 0
          cSyncCommon.Reschedule(Severity, Category, Msg, ScheduleRecord, tempDBContext, True, False)
          ' This logs whatever Status Reschedule left on the record, which is not necessarily
          ' Done.
          cSPI.cMELRADEXLog.InsertMsg($"Schedule Status set to {.Status} for {.ScheduleName}.", True, True)
        End With
      End Using

      ' Runs after the Using block, so the context is already disposed when the event is logged.
      If Severity <> 0 Then
        ' The agent program clears its error state and logs through SyncCommon.LogEvent. Other
        ' programs write Msg to the event log as Information, whatever the Severity.
        If cSPI.MELRADEXProgramId = MELRADEXProgramIds.SureSyncAgent Then
          cSPI.MELRADEX_ErrClear()
          cSyncCommon.LogEvent(Severity, Category, Msg, Nothing, "", False, "", False, 0, 0, -1, False, True, Nothing, Nothing, 0, "", CType(0, AlertFilter_FilterTypes))
        Else
          SyncCommon.g_cSPIW.SPI_LogEvent(Msg, EventLogEntryType.Information, 0)
        End If
      End If

      ScheduleMakeAvailable = True

    Catch ex As Exception
      SPI_AssertErrAttach(ex, "", "")
      Throw
    Finally
      cSPI.MELRADEXExit(MethodBase)
    End Try

  End Function

  ''' <summary>
  ''' Undoes ScheduleMakeBusy. SkipProcessTest = True bypasses both the status check and the
  ''' liveness check, so even a schedule held by a live process is released.
  ''' </summary>
  Public Function ScheduleResetBusy(ScheduleId As Integer,
                                    Optional SkipProcessTest As Boolean = False) As Boolean

    Dim MethodBase As Integer
    Dim PriorStatus As String

    ScheduleResetBusy = False
    Try
      MethodBase = cSPI.MELRADEXEnter("MELRADEXSyncBusy.ScheduleResetBusy", EnterExitTraceLevels.TraceLevel3)

      If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"ScheduleId={ScheduleId:n0}, SkipProcessTest={SkipProcessTest}", True, True)
      Using tempDBContext = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
        Dim ScheduleRecord = ExecuteLinqQuery(Function() (From s In tempDBContext.Schedules
                                                          Where s.ScheduleId = ScheduleId
                                                          Select s).FirstOrDefault, "ScheduleRecord")
        If ScheduleRecord Is Nothing Then Throw New ApplicationException("Schedule record was not found. ")
        PriorStatus = ScheduleRecord.Status
        ' A schedule that is not Busy or BetweenIntervals needs no reset; the method returns False
        ' without saving.
        If SkipProcessTest = False AndAlso ScheduleRecord.Status <> ScheduleStatus_Busy AndAlso ScheduleRecord.Status <> ScheduleStatus_BetweenIntervals Then
          If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"No action needed. PriorStatus={PriorStatus}", True, True)
          Exit Try
        End If
        ' A busy status with BusyProcessId 0 skips the liveness check and goes straight to the
        ' reset.
        If SkipProcessTest = False AndAlso ScheduleRecord.BusyProcessId <> 0 Then
          Try
            If (From p In Process.GetProcessesByName("SyncFiles", ScheduleRecord.BusyMachine)
                Where p.Id = ScheduleRecord.BusyProcessId
                Select True).FirstOrDefault Then
              If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"ScheduleId={ScheduleId:n0} is busy on {ScheduleRecord.BusyMachine}. ", True, True)
              Exit Try
            End If
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Resetting previously busy status for ScheduleId={ScheduleId:n0} on {ScheduleRecord.BusyMachine}. ", True, True)
            ScheduleRecord.BusyProcessId = 0
          Catch ex As InvalidOperationException
            SPI_AssertErrAttach(ex, "", "")
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Resetting previously busy status for ScheduleId={ScheduleId:n0} on {ScheduleRecord.BusyMachine} because we lost our connection to the machine. ", True, True)
            ScheduleRecord.BusyProcessId = 0
          Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
          End Try
          ' A live owner, or a check that failed with a non-InvalidOperationException error,
          ' leaves the schedule untouched and returns False.
          If ScheduleRecord.BusyProcessId <> 0 Then Exit Try
        End If
        With ScheduleRecord
          .BusyProcessId = 0
          ' Status changes only when the prior status was Busy or BetweenIntervals. With
          ' SkipProcessTest and any other status, only BusyProcessId is cleared and saved.
          If PriorStatus = ScheduleStatus_Busy OrElse
             PriorStatus = ScheduleStatus_BetweenIntervals Then
            ' Bit 1 wins over bit 2, and only the tested bit is cleared. Example: Flags 3 becomes
            ' Flags 2 with Status Hold.
            If (.Flags And 1) <> 0 Then
              .Flags = .Flags And Not &H1
              .Status = ScheduleStatus_Hold
              cSPI.cMELRADEXLog.InsertMsg($"Schedule Status set from {PriorStatus} to {.Status} for {.ScheduleName}.", True, True)
            ElseIf (.Flags And 2) <> 0 Then
              .Flags = .Flags And Not &H2
              .Status = ScheduleStatus_Done
              cSPI.cMELRADEXLog.InsertMsg($"Schedule Status set from {PriorStatus} to {.Status} for {.ScheduleName}.", True, True)
            Else
              ' With neither bit set, the schedule returns to Waiting.
              .Status = ScheduleStatus_Waiting
              cSPI.cMELRADEXLog.InsertMsg($"Schedule Status set from {PriorStatus} to {.Status} for {.ScheduleName}.", True, True)
            End If
          End If
          If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(ScheduleRecord.ToString, True, True)
          cSyncDBAccess.SaveChanges(tempDBContext)
          ScheduleResetBusy = True
        End With
      End Using

    Catch ex As Exception
      SPI_AssertErrAttach(ex, "", "")
      Throw
    Finally
      cSPI.MELRADEXExit(MethodBase)
    End Try

  End Function

  ''' <summary>
  ''' Takes the database access object from the given SyncCommon, so this class and SyncCommon use
  ''' the same object.
  ''' </summary>
  Public Sub New(clsSyncCommon As SyncCommon)

    Dim MethodBase As Integer

    Try
      MethodBase = cSPI.MELRADEXEnter("MELRADEXSyncBusy.New", EnterExitTraceLevels.TraceLevel3)
      cSyncCommon = clsSyncCommon
      cSyncDBAccess = clsSyncCommon.cSyncDBAccess
    Catch ex As Exception
      SPI_AssertErrAttach(ex, "", "")
      Throw
    Finally
      cSPI.MELRADEXExit(MethodBase)
    End Try

  End Sub

End Class
