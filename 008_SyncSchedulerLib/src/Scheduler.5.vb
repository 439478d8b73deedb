' Handles scheduler service work: it holds or reschedules a schedule, parses the startup command
' line, runs the main service loop, shuts down, relays log events, connects to the status service
' and publishes scheduler state, and reserves control numbers. ServiceThread needs
' ProcessCommandLine to return True before it calls InitializeScheduler and loops. The loop reads
' m_NextScanTimeUTC under m_LockNextScanTime and drains m_CommandQueue under m_LockCommandQueue.
' OnShutdown sets the terminate flag and signals m_WakeServiceEvent so that loop can exit, then
' joins the thread. Database writes to schedules and control numbers are done while holding the
' cSyncCommon.LockTables mutex.
Imports LandaRia
Imports ElvaVo
Imports SPIStdBaseWLib
Imports QuaroTo
Imports SPIComServiceSetLib
Imports SyncSQLDBLib
Imports SyncCommonLib
Imports ZendaTec
Imports SPILicenseLib
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Text
Partial Public Class Scheduler

  ''' <summary>
  ''' ScheduleItem is ByRef and its fields are changed in place, so the caller sees the new Status,
  ''' counter, flags and NextExecution that were written to the database.
  ''' </summary>
  Private Sub RescheduleOrHold(ByRef ScheduleItem As Schedule)
    Dim LogFlags As Int32 = 0
    Try
      Dim iRowsAffected As Integer = 0
      LogFlags = SPICommonSource.cSPI.MELRADEXEnter("Scheduler.RescheduleOrHold", LandaRia.MELRADEXBase.EnterExitTraceLevels.Verbose)

      ' The LockTables mutex is held for the whole database update, so these writes are serialized
      ' with other code that takes the same mutex.
      Using LockSchedules As New MELRADEXMutexWait(cSyncCommon.LockTables)

        Using cEntities As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)

          ' A schedule of type 0 that already has bit 4 set is held once the counter is above 14.
          ' Until then, and for other schedules, the Else branch counts the check and moves
          ' NextExecution on.
          If ScheduleItem.ScheduleType = 0 AndAlso
            (ScheduleItem.Flags And 4) <> 0 AndAlso ScheduleItem.LastNumFilesScanned > 14 _
          Then
            ScheduleItem.Status = SureSyncEnums.ScheduleStatus_Hold
            ' Only Status is written in the hold path, so the counter, Flags and NextExecution
            ' keep their stored values.
            iRowsAffected = cSyncDBAccess.ExecuteSqlCommand(
            cEntities,
              "Update Schedules Set Status=@P0 " &
              "Where ScheduleId=@P1 ",
            ScheduleItem.Status, ScheduleItem.ScheduleId)
            cSPI.cMELRADEXLog.InsertMsg(String.Format("Schedule Status set to {0} for {1}.", ScheduleItem.Status, ScheduleItem.ScheduleName),
                                   True, True)
            MELRADEXBase.SPI_LogEvent(String.Format(SPI_Msg(313), ScheduleItem.ScheduleName), EventLogEntryType.Warning, 0)
          Else
            ScheduleItem.Status = SureSyncEnums.ScheduleStatus_Waiting
            ' On the first pass bit 4 is not yet set, so it is set now and the counter restarts at
            ' 0. Earlier values in LastNumFilesScanned therefore do not count toward the hold
            ' limit.
            If (ScheduleItem.Flags And 4) = 0 Then
              ScheduleItem.Flags = ScheduleItem.Flags Or 4
              ScheduleItem.LastNumFilesScanned = 0
            End If
            ' this counter needs to count by 1 so that we know how many times we've checked a schedule of type auto scheduler.
            ScheduleItem.LastNumFilesScanned += 1
            ' Example for a type 0 schedule: the first call sets bit 4 and leaves the counter at
            ' 1. Each later call adds 1 and moves NextExecution 10 minutes past local Now. After
            ' the 15th call the counter is 15, so the next call (15 > 14) holds the schedule.
            ' Schedules of other types always take this branch and are never held here.
            ScheduleItem.NextExecution = Now.AddMinutes(10)
            iRowsAffected = cSyncDBAccess.ExecuteSqlCommand(
              cEntities,
                "Update Schedules Set Status=@P0, LastNumFilesScanned=@P1, NextExecution=@P2, Flags=@P3 " &
                "Where ScheduleId=@P4 ",
              ScheduleItem.Status, ScheduleItem.LastNumFilesScanned, ScheduleItem.NextExecution, ScheduleItem.Flags, ScheduleItem.ScheduleId)
            cSPI.cMELRADEXLog.InsertMsg(String.Format("Schedule Status set to {0} for {1}.", ScheduleItem.Status, ScheduleItem.ScheduleName),
              True, True)
            '  DEVNOTE: This will be received by the Status Service.  Status will send appropriate notifications.
            MELRADEXBase.SPI_LogEvent(
              String.Format(SPI_Msg(3614) & SPI_Msg(3615), ScheduleItem.ScheduleName), EventLogEntryType.Information, 0)
          End If
        End Using 'SureSync entities for transaction
      End Using 'Lock tables
      ' Notify clients of the change
      SendObjChange(ScheduleItem)
    Catch ex As Exception
      ' Failures are reported through DebugNotify and not rethrown, so a database error also skips
      ' SendObjChange.
      cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
    Finally
      cSPI.MELRADEXExit(LogFlags)
    End Try
  End Sub  '  RescheduleOrHold

  '******************************************************************************
  ' ProcessCommandLine - Process the command line and set a few flags
  ' Inputs: CmdOperands - command line arguments.
  ' Returns:
  '******************************************************************************
  Private Function ProcessCommandLine(ByVal CmdOperands As String) As Boolean
    ' Reads switches one at a time and collects every problem in CmdErr, so all errors are
    ' reported together. It returns True only when there are no switch errors, the database
    ' validates, and DatabaseGuid can be read. Every other path leaves the False set below.
    Dim hLog As Int32
    Dim hDB As Int32
    Dim OperandString As String
    Dim Switch As String
    Dim SwitchValue As String
    Dim CmdErr As New StringBuilder(512)
    Dim UNCPath As String = ""
    Dim JobName As String = ""
    Dim AgentName As String = ""
    Dim EncryptionKey As String = ""
    Dim LogFolder As String = ""
    ' The untouched argument string is kept so the full command line can be logged after the loop.
    Dim CmdOperandSave As String = CmdOperands
    ProcessCommandLine = False
    Try
      hLog = SPICommonSource.cSPI.MELRADEXEnter("Scheduler.ProcessCommandLine", LandaRia.MELRADEXBase.EnterExitTraceLevels.Verbose)
      ' Process the command line switches.
      While Len(CmdOperands) <> 0

        ' Get the next switch from the command line.
        OperandString = Trim(SPICommonSource.cSPI.MELRADEX_ParseDelimitedString(CmdOperands, " "))
        If Len(OperandString) = 0 Then
          Continue While
        End If

        ' The first two characters, in upper case, select the switch and the rest is its value.
        ' For example "/tw" gives Switch "/T" and value "W", and "/dJobA" gives "/D" and "JobA".
        Switch = UCase(Left(OperandString, 2))
        If Len(OperandString) > 2 Then
          SwitchValue = Trim(SPICommonSource.cSPI.MELRADEX_ParseDelimitedString(Mid(OperandString, 3), " "))
        Else
          SwitchValue = ""
        End If

        Select Case Switch
          Case "/T"

            ' /TW turns on wrapping trace, /TA turns on trace and agent trace, and a bare /T turns
            ' on plain trace. Any other value is an error.
            Select Case UCase(SwitchValue)
              Case "W"
                paramTraceWrap = True

              Case "A"
                paramTrace = True
                paramTraceAgent = True

              Case Else
                If Len(SwitchValue) = 0 Then
                  paramTrace = True
                Else
                  CmdErr.Append(String.Format(SPI_Msg(2825), Switch, SwitchValue))
                  CmdErr.Append(vbCrLf)
                End If
            End Select

            '************************************************
          Case "/J"
            ' /J and /D exclude each other. Repeating the same one adds error 2838, and mixing
            ' them adds 2839. The /J value is passed through SPI_UNCPath, and an empty value is
            ' not rejected.
            If Len(UNCPath) > 0 Then
              CmdErr.Append(String.Format(SPI_Msg(2838), Switch))
              CmdErr.Append(vbCrLf)
            ElseIf Len(JobName) > 0 Then
              CmdErr.Append(SPI_Msg(2839))
              CmdErr.Append(vbCrLf)
            Else
              UNCPath = MELRADEXBase.SPI_UNCPath(SwitchValue)
            End If

            '************************************************
          Case "/D"
            If Len(JobName) > 0 Then
              CmdErr.Append(String.Format(SPI_Msg(2838), Switch))
              CmdErr.Append(vbCrLf)
            ElseIf Len(UNCPath) > 0 Then
              CmdErr.Append(SPI_Msg(2839))
              CmdErr.Append(vbCrLf)
            ElseIf Len(SwitchValue) = 0 Then
              CmdErr.Append(SPI_Msg(2840))
              CmdErr.Append(vbCrLf)
            Else
              JobName = SwitchValue
            End If

            '************************************************
          Case "/I"
            ' The duplicate check tests the stored value, so "/I" with no value followed by
            ' "/Ihost" is accepted and sets AgentName to "host". /H and /P behave the same way.
            If Len(AgentName) > 0 Then
              CmdErr.Append(String.Format(SPI_Msg(2838), Switch))
              CmdErr.Append(vbCrLf)
            Else
              AgentName = SwitchValue
            End If

            '************************************************
          Case "/H"
            If Len(EncryptionKey) > 0 Then
              CmdErr.Append(String.Format(SPI_Msg(2838), Switch))
              CmdErr.Append(vbCrLf)
            Else
              EncryptionKey = SwitchValue
            End If

            '************************************************
          Case "/P"
            If Len(LogFolder) > 0 Then
              CmdErr.Append(String.Format(SPI_Msg(2838), Switch))
              CmdErr.Append(vbCrLf)
            Else
              LogFolder = SwitchValue
            End If

            '************************************************
          Case "/W"
            ' /W needs a numeric value. CInt rounds it, and it is later used as the millisecond
            ' count for Thread.Sleep.
            If Len(SwitchValue) = 0 OrElse Not IsNumeric(SwitchValue) Then
              CmdErr.Append(String.Format(SPI_Msg(3813), Switch))
              CmdErr.Append(vbCrLf)
            Else
              paramInitialWait = CInt(SwitchValue)
            End If

          Case "/$"
            ' Values starting with "*" are skipped. Other values are passed to TranslateTo with
            ' mode 1 for /$ and mode 2 for /#, inside an SPILicense scope.
            If Not SwitchValue.StartsWith("*") Then
              Using LicenseCM As New SPILicense(cSPI)
                SPICrypto.Symmetric.TranslateTo(SwitchValue, 1)
              End Using
            End If

          Case "/#"
            If Not SwitchValue.StartsWith("*") Then
              Using LicenseQB As New SPILicense(cSPI)
                SPICrypto.Symmetric.TranslateTo(SwitchValue, 2)
              End Using
            End If

          ' An unknown switch is reported with the whole operand, not just its first two
          ' characters.
          Case Else
            CmdErr.Append(String.Format(SPI_Msg(2841), OperandString))
            CmdErr.Append(vbCrLf)
        End Select  ' Switch
      End While  '  Len(CmdOperands) <> 0

      ' The initial wait runs even when switch errors were found. Logging starts only after it, in
      ' the /P folder.
      Threading.Thread.Sleep(paramInitialWait)
      cSPI.cMELRADEXLog.LogFolder = LogFolder
      ' Wrapping trace wins over plain trace: LogStart gets 1000 with /TW and 0 with /T alone.
      If paramTraceWrap Then
        cSPI.cMELRADEXLog.LogStart(True, True, 1000)
      ElseIf paramTrace Then
        cSPI.cMELRADEXLog.LogStart(True, True, 0)
      End If
      cSPI.cMELRADEXLog.InsertMsg("Command Line: " & CmdOperandSave, True, True)

      ' With any switch error, the errors go to the event log as one entry, the database is not
      ' touched, and the function returns False.
      If CmdErr.Length > 0 Then
        MELRADEXBase.SPI_LogEvent(CmdErr.ToString, EventLogEntryType.Error, 0)
      Else
        ' Default in computer name if only the AgentName is supplied
        If Len(JobName) > 0 AndAlso Len(AgentName) = 0 Then
          AgentName = MachineName.LocalMachine.ComputerName
        End If
        ' Open the SureSync Control database tables
        Dim PassiveException As MELRADEXException

        ' ValidateDB returns an exception object instead of throwing. A non-null result is turned
        ' into a thrown error, which the outer handler logs before returning False.
        PassiveException = cSyncDBAccess.ValidateDB(CType(0, SyncSQLDB.ValidateDB_Options), Nothing, Nothing)
        If PassiveException IsNot Nothing Then
          Throw New ApplicationException("Database is not valid for this application. " &
                                         MELRADEXException.MELRADEX_ExceptionMessage(PassiveException) &
                                         vbCrLf & String.Format("SQLDatabaseName={0}, SQLServerName={1} ",
                                                                cSyncDBAccess.SQLDatabaseName, cSyncDBAccess.SQLServerName))
        End If
        ' The following blocks of code tries to get a control value and if we get a login failure, we keep trying until we get it or time runs out
        Try
          ' This first read checks the connection. Only a SqlException here starts the retry loop.
          cSyncDBAccess.ControlValueGet("DatabaseGuid", Guid.Empty)
        Catch ex As SqlException
          Dim GiveUpTime As DateTime = DateTime.UtcNow.AddMinutes(5)
          Dim Retry As Boolean
          Dim keepTrying As Integer
          ' Each attempt waits 10 seconds first. Class 20 or above retries without limit. Login
          ' failure 18456 with class 14 retries until five minutes after the first failure, which
          ' is about 30 attempts, and then rethrows. Any other SQL error is rethrown at once.
          Do
            Retry = False
            keepTrying += 1
            Thread.Sleep(10000)
            Try
              cSyncDBAccess.ControlValueGet("DatabaseGuid", Guid.Empty)
            Catch SQLEx As SqlException
              ' A class 11 login failure gets an extra message added to the error description. It
              ' then matches neither retry branch, so it is rethrown by the final Else.
              If SQLEx.Number = 18456 AndAlso SQLEx.Class = 11 Then
                If cSPI.MELRADEXErr_Description.EndsWith(" ") = False Then cSPI.MELRADEXErr_Description &= " "
                cSPI.MELRADEXErr_Description &= SPI_Msg(4128)
              End If

              If SQLEx.Class >= 20 Then
                '  retryable
                Retry = True
              ElseIf SQLEx.Class >= 20 OrElse (SQLEx.Number = 18456 AndAlso SQLEx.Class = 14) Then
                '  err 18456 is login failure - this may or may not resolve.
                ' just let this error out if we've been sitting here for more than 5 minutes which means the service can't connect.
                If DateTime.UtcNow < GiveUpTime Then
                  Retry = True
                Else
                  '  we've been trying for 5 minutes.  Give it up and log & error
                  Throw
                End If

              Else
                Throw  '  bring in master catch block
              End If
            Catch
              ' A non-SQL failure during a retry is logged and rethrown, which ends the loop.
              cSPI.cMELRADEXLog.InsertMsg("DatabaseOpen retry failed with something other than a SQL exception. ex.gettype = " & ex.GetType.ToString, True, True)
              Throw  '  something other than a SQL exception
            End Try
          Loop While Retry
        Catch Ex As Exception
          ' Anything that escapes the probe or its retry loop, including a rethrown SqlException,
          ' is logged with its type here and rethrown to the outer handler, which makes the
          ' function return False.
          cSPI.cMELRADEXLog.InsertMsg("DatabaseOpen failed with something other than a SQL exception. ex.gettype = " & Ex.GetType.ToString, True, True)
          Throw  '  something other than a SQL exception
        End Try
        If hDB <> 0 Then
          MELRADEXBase.SPI_LogEvent(String.Format("Error opening the {0} database. ", cSPI.ProductName),
                             EventLogEntryType.Error, 0)
        Else
          ' The TraceFolder control value replaces the /P log folder from here on.
          cSPI.cMELRADEXLog.LogFolder = cSyncDBAccess.ControlValueGet("TraceFolder", "")
          ' SchedTrace only applies when no /T trace was requested, so the command line wins. A
          ' value of 1 or -1 starts trace without wrapping, 2 starts it with 1000, and any other
          ' value stops it.
          Dim LogFlags As Integer = cSyncDBAccess.ControlValueGet("SchedTrace", 0)
          If Not paramTrace AndAlso Not paramTraceWrap Then
            If LogFlags = 1 OrElse LogFlags = -1 Then
              cSPI.cMELRADEXLog.LogStart(True, True, 0)
            ElseIf LogFlags = 2 Then
              cSPI.cMELRADEXLog.LogStart(True, True, 1000)
            Else
              cSPI.cMELRADEXLog.LogStop()
            End If
          End If

          ProcessCommandLine = True
        End If  '  OpenDB
      End If  '  Len(CmdErr)

    Catch ex As Exception
      ' Every failure ends here. The function keeps its initial False, and the caller logs message
      ' 3814 and stops.
      SPICommonSource.SPI_AssertErrAttach(ex, "", "")
      MELRADEXBase.SPI_LogEvent("Error while initializing. " & MELRADEXException.MELRADEX_ExceptionMessage(ex), EventLogEntryType.Error, 0)
    End Try
    cSPI.MELRADEXExit(hLog)

  End Function  '  ProcessCommandLine


  '******************************************************************************
  ' ServiceThread - thread to start the scheduler from by calling ScanScheduler
  ' 
  ' Inputs:       none
  '
  ' Called by:    whatever maintains the core engine for the service.
  ' 
  '******************************************************************************
  Private Sub ServiceThread()
    ' Runs the scheduler: it waits briefly, parses the command line, initializes, then loops until
    ' the terminate flag is set. Each pass waits for the next scan time or a wake signal,
    ' dispatches queued commands, and scans when the scan time has come.
    Dim LogFlags As Int32 = 0

    Try
      Thread.CurrentThread.Name = "Main Thread"
      Thread.Sleep(1000)

      LogFlags = cSPI.MELRADEXEnter("Scheduler.ServiceThread", LandaRia.MELRADEXBase.EnterExitTraceLevels.Default)

      Thread.Sleep(2000)

      ' Return still goes through Finally, so Terminate runs even when startup fails.
      If Not ProcessCommandLine(m_ArgString) Then
        MELRADEXBase.SPI_LogEvent(SPI_Msg(3814), EventLogEntryType.Error, 0)
        Return
      End If

      InitializeScheduler()  '  initialize & start runcore

      ' Starting at DBDateZero means the first pass does not wait and goes straight to
      ' ScanScheduler.
      m_NextScanTimeUTC = LandaRia.MELRADEXBase.DBDateZero
      Do
        Dim TimeNow As DateTime

        Dim TimeVal As DateTime
        Dim lockval As Object = m_LockNextScanTime
        SyncLock lockval
          TimeNow = DateTime.UtcNow
          TimeVal = m_NextScanTimeUTC
          ' The event is reset under the same lock that guards the scan time. A thread that
          ' changes m_NextScanTimeUTC and sets the event after this point will still cut the wait
          ' short.
          m_WakeServiceEvent.Reset()
        End SyncLock
        If TimeNow < TimeVal Then
          ' Example: with the next scan 2 minutes away, the wait is 2 minutes plus 15 ms. With the
          ' next scan 20 minutes away, the wait is capped below at 5 minutes, after which the loop
          ' re-reads the time.
          Dim WaitTime As TimeSpan = TimeVal.AddMilliseconds(15) - TimeNow  '  Add 15 ms because our clock resolution is 10 ms
          Try
            ' If the database can't be reached, the wait drops to 30 seconds so the loop checks
            ' again sooner.
            cSyncDBAccess.ControlValueGet("DatabaseGuid", Guid.Empty)
          Catch ex As Exception
            WaitTime = TimeSpan.FromSeconds(30)
          End Try
          If WaitTime.TotalMinutes > 5 Then WaitTime = TimeSpan.FromMinutes(5)
          If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Waiting duration=" & WaitTime.ToString, True, True)
          ' WaitOne returns early when the event is set, for example by OnShutdown.
          m_WakeServiceEvent.WaitOne(WaitTime)
        End If

        Dim NextRequest As CommandRequest
        Dim cmdlockval As Object = m_LockCommandQueue
        ' The queue lock is held only while one request is dequeued. Each request then runs on its
        ' own task, so a slow command does not block the loop.
        Do
          SyncLock cmdlockval
            If (m_CommandQueue.Count = 0) Then
              Exit Do
            End If
            NextRequest = m_CommandQueue.Dequeue
          End SyncLock
          ' The request is copied into a variable declared inside the loop so each lambda captures
          ' its own request, not the shared NextRequest that the next pass overwrites.
          Dim Request As CommandRequest = NextRequest
          Task.Factory.StartNew(Sub()
                                  OnNewCommand(Request)
                                End Sub)

        Loop

        ' Termination is checked after the queue is drained, so commands queued before shutdown
        ' are still dispatched.
        If cSPI.MELRADEX_TerminateProgram Then
          Exit Do
        End If
        'Recalculate the next scan in case a new job was added and it has become the earliest in the list of tasks.
        If DateTime.UtcNow >= TimeVal Then ScanScheduler()
      Loop

    Catch ex As Exception
      ' Errors are reported and the loop ends. Finally still calls Terminate.
      cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
    Finally
      Terminate()
      cSPI.MELRADEXExit(LogFlags)
    End Try
  End Sub  '  ServiceThread


  Public Sub OnShutdown()
    ' Runs on another thread from ServiceThread. It raises the terminate flags and signals the
    ' wake event so the loop stops waiting and exits. It then waits up to 15 seconds for an
    ' unfinished LogPurge task and up to 30 seconds for the service thread, and finally disposes
    ' cSPI.
    Dim LogFlags As Int32 = 0
    Try
      Thread.CurrentThread.Name = "Service Thread"
      If SPICommonSource.IsSPICommonInitialized Then
        LogFlags = cSPI.MELRADEXEnter("Scheduler.OnShutdown", LandaRia.MELRADEXBase.EnterExitTraceLevels.Default)
        cSPI.MELRADEX_TerminateProgram = True
      End If
      ' m_TerminationPending is set even when the scheduler never finished initializing.
      m_TerminationPending = True

      If m_SchedInitialized Then
        cSPI.MELRADEX_TerminateProgram = True

        m_WakeServiceEvent.Set()
        '   Wait for the LogPurge task to complete and null out our reference.
        If m_LogPurgeTask IsNot Nothing Then
          ' Only a task that has not completed is waited on. Its reference is cleared once the
          ' 15-second wait returns, whether or not the task finished.
          If m_LogPurgeTask.Status <> TaskStatus.RanToCompletion Then
            m_LogPurgeTask.Wait(15000)
            m_LogPurgeTask = Nothing
          End If
        End If
        m_threadService.Join(30000)

      End If

    Catch ex As Exception
      If SPICommonSource.IsSPICommonInitialized Then SPICommonSource.SPI_AssertErrAttach(ex, "", "")
    Finally
      ' cSPI is disposed and cleared last, after the join, and only when it was initialized.
      If SPICommonSource.IsSPICommonInitialized Then
        cSPI.MELRADEXExit(LogFlags)
        cSPI.Dispose()
        cSPI = Nothing
      End If
    End Try
  End Sub  '  Shutdown

  '******************************************************************************
  ' ServerSet_LogEvent - this is fired when the subscribers receive an event.
  ' 
  ' Inputs: EventSeverity, EventCategory, EventDesc, FileName, ForceEntry,
  '   AgentName, SPIException.
  '
  ' Called by: whatever maintains the core engine for the service.
  ' 
  '****************************************************************************** 
  Private Sub ServerSet_ServerSet_LogEvent(
    ByVal EventSeverity As LandaRia.MELRADEXBase.EventSeverity,
    ByVal EventCategory As LandaRia.MELRADEXBase.EventCategory,
    ByVal EventDesc As String,
    ByVal FileName As String,
    ByVal ForceEntry As Boolean,
    ByVal AgentName As String,
    ByVal MELRADEXException As LandaRia.MELRADEXException
  ) Handles ServerSet.ServerSet_LogEvent
    ' Merges the event into one exception object. Without one, a new object is built from the
    ' event fields. With one, severity is raised to the higher of the two, category is filled only
    ' when it is 0, and a non-empty description is appended. The result is always logged as
    ' Information.
    If MELRADEXException Is Nothing Then
      MELRADEXException = New LandaRia.MELRADEXException(SPICommonSource.cSPI, MELRADEXException, 0, EventDesc, EventSeverity, EventCategory, "")
    Else
      If MELRADEXException.EventSeverity < EventSeverity Then MELRADEXException.EventSeverity = EventSeverity
      If MELRADEXException.EventCategory = 0 Then MELRADEXException.EventCategory = EventCategory
      If Len(EventDesc) > 0 Then MELRADEXException.AddMessage(EventDesc)
    End If
    MELRADEXBase.SPI_LogEvent(String.Format("Error from {0}: ", AgentName) &
                       MELRADEXException.MELRADEX_ExceptionMessage(MELRADEXException), EventLogEntryType.Information, 0)
  End Sub

  Private Function ConnectToStatusService() As Boolean
    ' Returns True at once when already connected, without subscribing again. Otherwise it
    ' connects and subscribes for this database. The static flag remembers earlier failures, so
    ' message 5501 is logged once on the first successful connect after a failure.
    Dim LogFlags As Int32 = 0
    Static CachedSchedulerEnabled As Boolean = True
    If StatusServer.StatusConnected Then
      ConnectToStatusService = True
    Else
      ConnectToStatusService = False
      Try
        LogFlags = SPICommonSource.cSPI.MELRADEXEnter("Scheduler.ConnectToStatusService", LandaRia.MELRADEXBase.EnterExitTraceLevels.Default)

        '   DEVNOTE: this cannot be called while tables are locked.
        Dim SER As MELRADEXException = Nothing

        If Not StatusServer.StatusConnectToService(SER) Then
          CachedSchedulerEnabled = False

          ' SER is the exception filled in by the failed connect attempt, with message 5500 added
          ' in front.
          SER.AddMessagePrefix(SPI_Msg(5500))
          MELRADEXBase.SPI_LogEvent(MELRADEXException.MELRADEX_ExceptionMessage(SER), EventLogEntryType.Warning, 0)
        Else
          If Not CachedSchedulerEnabled Then
            MELRADEXBase.SPI_LogEvent(SPI_Msg(5501), EventLogEntryType.Information, 0)
          End If
          CachedSchedulerEnabled = True
        End If
        ' The return value is fixed here, so a subscribe failure below changes only the cached
        ' flag used by later calls.
        ConnectToStatusService = CachedSchedulerEnabled
        If CachedSchedulerEnabled Then
          Dim SubRequest As SubscribeRequest
          SubRequest = New SubscribeRequest
          SubRequest.RequestId = Guid.NewGuid
          SubRequest.DBGuid = m_OurDBGUID
          SubRequest.DetailsNeeded = CType(33, SubscribeRequest.StatusDetailFlags)
          SubRequest.JobId = Guid.Empty
          SubRequest.RequestorGroups = m_RequestorGroups
          Try
            StatusServer.StatusSubscribe(SubRequest)
          Catch ex As Exception
            SPI_AssertNotify(ex, "Error attempting to communicate with the Status service. ", "")
            CachedSchedulerEnabled = False
          End Try
        End If
      Catch ex As Exception
        ' Other failures are attached to the error state. The result stays False unless the line
        ' above was already reached.
        SPICommonSource.cSPI.MELRADEX_ErrAttach(0, "", False, -1, False,
                                           CType(0, LandaRia.MELRADEXBase.EventSeverity),
                                           CType(0, LandaRia.MELRADEXBase.EventCategory), ex, "")
      Finally
        SPICommonSource.cSPI.MELRADEXExit(LogFlags)
      End Try
    End If
  End Function

  Private Sub MarkSchedulerAsBusyInDB()
    ' Marks the local server as running the scheduler, both on the in-memory ServerSet entry and
    ' in its Servers row, with this process id. It then publishes the change.
    Dim LogFlags As Int32 = 0
    Try
      LogFlags = SPICommonSource.cSPI.MELRADEXEnter("Scheduler.MarkSchedulerAsBusyInDB", LandaRia.MELRADEXBase.EnterExitTraceLevels.Default)

      Using EnginesBeingLaunched As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
        Dim Server As MELRADEXServerItem = ServerSet.LocalServer
        With Server
          .HasScheduler = True
          .SchedBusyProcessId = Diagnostics.Process.GetCurrentProcess.Id
          cSyncDBAccess.ExecuteSqlCommand(
            EnginesBeingLaunched,
              "Update Servers Set " &
              "HasScheduler=1, " &
              "SchedBusyProcessId=@P0 " &
              "Where ServerId=@P1 ",
            .SchedBusyProcessId, .ServerId)
        End With
      End Using  '  Transaction

      ' Publishing is done after the database context is disposed. ConnectToStatusService, which
      ' it calls, must not run while tables are locked.
      PublishSchedulerStatusChanged()

    Catch ex As Exception
      ' Errors from the update or from publishing, which rethrows, are reported here and not
      ' passed on.
      cSyncCommon.DebugNotify(ex, SPI_Msg(2876), MsgBoxStyle.Critical)
    Finally
      SPICommonSource.cSPI.MELRADEXExit(LogFlags)
    End Try
  End Sub

  ''' <summary>
  ''' Use this to reserve a number from an incrementing control value.
  ''' </summary>
  ''' <param name="ItemName">Item to be incremented.</param>
  ''' <param name="Increment">Increment value</param>
  ''' <returns>Reserved value</returns>
  Friend Function GetNewControlNum(ByVal ItemName As String, Optional ByVal Increment As Integer = 1) As Integer
    ' The table mutex is held only around the increment. It is released in Finally even when the
    ' increment throws, and the exception goes to the caller. Increment defaults to 1.
    Dim cLock As MELRADEXMutexWait = Nothing
    Dim NewControlNum As Integer
    Try
      ' If taking the mutex throws, cLock stays Nothing and Finally skips disposing it.
      cLock = New MELRADEXMutexWait(cSyncCommon.LockTables)
      NewControlNum = CInt(cSyncDBAccess.ControlNumIncrement(ItemName, Increment, False, 0, 0))
      SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("ItemName =" & ItemName & ", GetNewControlNum=" & NewControlNum,
                                             True, True)
    Finally
      If cLock IsNot Nothing Then cLock.Dispose()
    End Try
    Return NewControlNum
  End Function


  '******************************************************************************
  ' Send the scheduler busy on/off notification to everybody.
  '****************************************************************************** 
  Private Sub PublishSchedulerStatusChanged()
    ' Builds a scheduler-status-changed notice with an ObjectChange whose folder, relation, rule
    ' and schedule ids are zero. It sends the notice only when ConnectToStatusService succeeds.
    ' Errors are attached and rethrown to the caller.
    Dim LogFlags As Integer = 0
    Try
      LogFlags = SPICommonSource.cSPI.MELRADEXEnter("Scheduler.PublishSchedulerStatusChanged", LandaRia.MELRADEXBase.EnterExitTraceLevels.Default)


      Dim SendInfo As PublisherInfo = New PublisherInfo()
      SendInfo.DBGuid = m_OurDBGUID
      SendInfo.JobId = ServiceSet.JobId
      SendInfo.ObjectChange = New ObjectChange()
      SendInfo.StatusChange = PublisherInfo.StatusChangeFlags.SchedulerStatusChanged

      '   These fields can be filled here because the Status service clones the object
      ' before entering it in its notification queue.
      With SendInfo.ObjectChange
        .DBGuid = m_OurDBGUID
        .Flags = ObjectChange.ObjChangeFlags.Selected
        .FolderId = 0
        .JobId = ServiceSet.JobId
        .JobName = String.Empty
        .NewStatus = 0
        .NextExecution = LandaRia.MELRADEXBase.DBDateZero
        .PropertyType = CType(10, ElvaVo.MELRADEXEnums.PropertyPageTypes)
        .PublisherType = cSPI.MELRADEXProgramId
        .RelationId = 0
        .RuleNumber = 0
        .ScheduleId = 0
        .JobKey = Guid.Empty
      End With  '  SendInfo.ObjectChange
      ' When the status service can't be reached, the notice is dropped without an error.
      If ConnectToStatusService() Then
        StatusServer.StatusPublish(SendInfo)
      End If

    Catch ex As Exception
      SPICommonSource.SPI_AssertErrAttach(ex, "", "")
      Throw  '  let the real exception out
    Finally
      SPICommonSource.cSPI.MELRADEXExit(LogFlags)
    End Try
  End Sub

End Class
