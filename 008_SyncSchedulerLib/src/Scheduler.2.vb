#Region " IMPORTS "

Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports System.Data.SqlDbType
Imports System.Collections.Generic
Imports System.Data.Entity
Imports System.Threading


Imports LandaRia.MELRADEXBase
Imports SPIStdBaseWLib.SPIWLib

Imports SyncSQLDBLib

Imports SPIQuery
Imports ElvaVo.MFTEnums
Imports ElvaVo.SureSyncEnums
Imports QuaroTo
Imports SPIComServiceSetLib

Imports ElvaVo
Imports SyncCommonLib

#End Region

Partial Public Class Scheduler

#Region " PROPERTIES "

  '-------------------------------------
  'Setup: ServerSet and ServiceSet are the WithEvents fields in Scheduler.vb

#End Region

#Region " PRIVATE VARIABLES "

  '-------------------------------------
  'Config

  '-------------------------------------
  'Config

  '-------------------------------------
  'General Local Data

#End Region

#Region " LoadBalancing "

  ''' <summary>
  ''' This routine computes the appropriate load balancing to set the AllowedSchedules and AllowedMonitors values at the current scheduler.
  ''' </summary>
  ''' <remarks></remarks>
  Private Function ComputeSchedulerBalancing(ByVal SchedulesList As List(Of Schedule)) As Integer

    Dim ActiveSchedulersCount As Integer = 0

    'Counts for all active schedulers (including the current one).
    Dim schedulersCounts As New Dictionary(Of String, CountsForScheduler)(8, StringComparer.OrdinalIgnoreCase)

    Dim eAHistoryMinTime As Date
    Const AHistoryMinTimeInMinutes As Integer = 2
    Dim iTraceEnterLevel As Integer

    Try

      iTraceEnterLevel = SPICommonSource.cSPI.MELRADEXEnter("Scheduler.ComputeSchedulerBalancing", EnterExitTraceLevels.Medium)
      cSyncCommon.LockTables.WaitOne()

      'First, compute the number of monitors most recently scheduled on all schedulers, independent of what machines the schedules choose.
      '  Also compute the number of monitors most recently scheduled on THIS computer, but only those schedules which are compatible with the current machine. 
      Dim uCountActiveJobsAnyScheduler As Integer = 0
      Dim uCountActiveJobsThisScheduler As Integer = 0
      Dim uCountActiveSchedulesAnyScheduler As Integer = 0
      Dim uCountActiveSchedulesThisScheduler As Integer = 0

      '---------------------------------------
      'First.  Finds All Active Schedulers
      For Each extServerItem As QuaroTo.MELRADEXServerItem In ServerSet.Servers

        With extServerItem

          'If we have no Schedulers Loaded, and are ME, then Mark Me as an Available Scheduler,  
          'This should only happen with a Parallel Execution.
          If .ServerName.ToUpperInvariant = SPIStdBaseWLib.MachineName.LocalMachine.ComputerNameUpper AndAlso .SchedBusyProcessId = 0 Then MarkSchedulerAsBusyInDB()

          'Looking For Active Schedulers
          If .HasScheduler AndAlso .SchedBusyProcessId <> 0 Then
            Dim cComService As ComServiceItem = Me.ServiceSet.FindOrCreateServiceItem(extServerItem.ServerName, "", AgentConfig_Flags.Scheduler)

            'Check against the Windows Service, we are going to check that the service is running
            Dim cSPIdotNetException As LandaRia.MELRADEXException = Nothing
            ' A server marked busy whose scheduler service cannot be reached is marked stopped and
            ' left out of the counts. Schedules pinned to it then count as unassigned and are
            ' spread across the remaining schedulers.
            If cComService.StatusConnectToService(cSPIdotNetException) = False Then

              'The Machine was Busy, but the Scheduler not Running.
              Me.MarkSchedulerAsStoppedInDB(extServerItem)

            Else

              'A Scheduler is Active.
              ActiveSchedulersCount += 1

              Dim cSchedulerCountUsed As New CountsForScheduler
              ' Keys are upper-cased and compared ignoring case. A server listed twice makes Add
              ' throw, and the Catch below ends the pass.
              schedulersCounts.Add(.ServerName.ToUpperInvariant(), cSchedulerCountUsed)
              If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("Scheduler {0} is active. ", .ServerName), True, True)

            End If
          End If

        End With

      Next

      'If we had Problems ACTIVATING a Scheudler, this should prevent an infinite Rollover.
      'If we are one of the Active Schedulers, just allow me to run Maximum Jobs.
      If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("{0:n0} Active Schedulers found. ", ActiveSchedulersCount), True, True)
      ' With no other live scheduler there is nothing to balance. Monitors are unlimited and
      ' schedules are capped only by the max-jobs option, where zero or less means unlimited. The
      ' Finally still releases the lock on this early return.
      If ActiveSchedulersCount <= 1 Then
        Me.m_AllowedMonitors = Integer.MaxValue

        If Me.m_optMaxJobs <= 0 Then
          Me.m_AllowedSchedules = Integer.MaxValue
        Else
          Me.m_AllowedSchedules = Me.m_optMaxJobs
        End If
        Return ActiveSchedulersCount
      End If

      '-----------------------------------------------------------------
      'Schedulers
      If schedulersCounts.ContainsKey(SPIStdBaseWLib.MachineName.LocalMachine.ComputerNameUpper) = False Then
        'We Should not get here!
        Dim cSchedulerCount As New CountsForScheduler
        schedulersCounts.Add(SPIStdBaseWLib.MachineName.LocalMachine.ComputerNameUpper, cSchedulerCount)
        MarkSchedulerAsBusyInDB()
      End If

      'We will save the Active Schedules/Jobs.  (In the Past 2 Minutes)
      Dim CurrentTimeUtc As Date = Date.UtcNow
      ' Schedules started within the last two minutes still count as load even after they leave
      ' Busy, so a just-started job is not handed out again.
      eAHistoryMinTime = CurrentTimeUtc.AddMinutes(-AHistoryMinTimeInMinutes)
      '------------------------------------------------------------------

      'Now, we have an Active List.  Let's Convert to Counts
      For Each Sched As Schedule In SchedulesList

        With Sched

          'NumCurrentJobs - We will set this value, regardless of the Server being Up
          If .ScheduleType = SchedTypeEnum.Monitor Then
            ' Monitors with no server, or pinned to a server with no live scheduler, are shared by
            ' all schedulers. Ones pinned to another live scheduler are counted in neither total.
            If .SchedServer.Length = 0 OrElse schedulersCounts.ContainsKey(.SchedServer.ToUpperInvariant()) = False Then
              uCountActiveJobsAnyScheduler += 1
            ElseIf .SchedServer.ToUpperInvariant() = SPIStdBaseWLib.MachineName.LocalMachine.ComputerNameUpper Then
              uCountActiveJobsThisScheduler += 1
            End If
          ElseIf .ScheduleType = SchedTypeEnum.Normal Then
            If .SchedServer.Length = 0 OrElse schedulersCounts.ContainsKey(.SchedServer.ToUpperInvariant()) = False Then
              uCountActiveSchedulesAnyScheduler += 1
            ElseIf .SchedServer.ToUpperInvariant() = SPIStdBaseWLib.MachineName.LocalMachine.ComputerNameUpper Then
              uCountActiveSchedulesThisScheduler += 1
            End If
          Else
            Continue For
          End If

          'AllowedScheudlers
          If .Status = ScheduleStatus_Busy OrElse .Status = ScheduleStatus_BetweenIntervals OrElse .LastStarted >= eAHistoryMinTime Then
            'If BUSY, Add to Count (always).  If Not but has Start Time, Add to Count (History)
            Dim cSchedulerUsed As CountsForScheduler = Nothing
            ' NumActiveJobs counts monitors and normal schedules alike. NumActiveSchedules counts
            ' normal schedules only. A BusyMachine that is not a live scheduler adds no load.
            If schedulersCounts.TryGetValue(.BusyMachine.ToUpperInvariant(), cSchedulerUsed) Then
              cSchedulerUsed.NumActiveJobs += 1
              If .ScheduleType = SchedTypeEnum.Normal Then cSchedulerUsed.NumActiveSchedules += 1
            End If

          ' Ready or Waiting schedules that this scheduler has already started count against the
          ' local machine.
          ElseIf .Status = ScheduleStatus_Waiting OrElse .Status = ScheduleStatus_Ready Then
            'These may be in AHistory as well!  So let's deal with this!
            SyncLock Me.m_StartedSchedules
              For Each iSchedId As Integer In Me.m_StartedSchedules.Keys
                If .ScheduleId = iSchedId Then
                  'Got a Match
                  Dim cSchedulerUsed As CountsForScheduler = Nothing
                  If schedulersCounts.TryGetValue(SPIStdBaseWLib.MachineName.LocalMachine.ComputerNameUpper, cSchedulerUsed) = False Then Exit For

                  cSchedulerUsed.NumActiveJobs += 1
                  If .ScheduleType <> SchedTypeEnum.Normal Then Exit For
                  cSchedulerUsed.NumActiveSchedules += 1

                  Exit For 'Leave after just the one
                End If
              Next
            End SyncLock
          End If

        End With

      Next


      'Now that the current active jobs are counted for each scheduler, 
      'compute the appropriate load balancing to set the AllowedSchedules and AllowedMonitors
      '  values at the current scheduler. The AllowedMonitors
      '  value is used to define the number of monitors which may be scheduled to start on this computer. 

      'Count the monitors not assigned to an active scheduler, spread evenly between all active schedulers,
      'add the monitors assigned to the current machine, subtract the jobs already active here, and add a 1 in case of roundoff. 
      Me.m_AllowedMonitors = uCountActiveJobsAnyScheduler \ schedulersCounts.Count + uCountActiveJobsThisScheduler - schedulersCounts.Item(SPIStdBaseWLib.MachineName.LocalMachine.ComputerNameUpper).NumActiveJobs + 1

      'Get the minimum number and maximum number of active schedules
      Const InitialMaxCountDefault As Integer = Integer.MaxValue
      Dim uMin As Integer = InitialMaxCountDefault
      Dim uMax As Integer = 0
      For Each scheder As String In schedulersCounts.Keys
        If schedulersCounts(scheder).NumActiveSchedules < uMin Then
          uMin = schedulersCounts(scheder).NumActiveSchedules
        End If
        If schedulersCounts(scheder).NumActiveSchedules >= uMax Then
          uMax = schedulersCounts(scheder).NumActiveSchedules
        End If
      Next

      'Assign to allow more schedules here, if this scheduler has the fewest active schedules
      If uMin = schedulersCounts.Item(SPIStdBaseWLib.MachineName.LocalMachine.ComputerNameUpper).NumActiveSchedules Then

        'Get the user's numeric option value for the max number of schedules to start per interval scan
        If Me.m_optMaxJobs <= 0 Then
          Me.m_AllowedSchedules = Integer.MaxValue
        Else
          Me.m_AllowedSchedules = Me.m_optMaxJobs
        End If

        'Don't let the max jobs exceed the maximum number of active schedules on any single scheduler, plus 1, if there is more than one scheduler
        If schedulersCounts.Count > 1 AndAlso uMax < Me.m_AllowedSchedules Then
          ' Example: active schedules of 2, 4 and 3, with 2 here and max jobs 10. The cap is 4 + 1
          ' = 5, and subtracting 2 at 262 leaves 3.
          Me.m_AllowedSchedules = uMax + 1
        End If

        'Reduce the allowed schedules by the number of schedules already active on this computer
        Me.m_AllowedSchedules -= uMin

      Else
        ' A busier scheduler gets none here, though the bonus below can still raise this to 2.
        Me.m_AllowedSchedules = 0
      End If

      'If there is more than one scheduler and many schedules are available,
      '  allow two more schedules to start on this scheduler. 
      If schedulersCounts.Count > 1 Then
        Dim AvailableSchedulesCount As Integer = (From s In SchedulesList Where (s.ScheduleType = SchedTypeEnum.Normal OrElse s.ScheduleType = SchedTypeEnum.Monitor) AndAlso (s.Status = ScheduleStatus_Ready OrElse s.Status = ScheduleStatus_Waiting) Select s).Count
        ' Both Ready and Waiting monitors and normal schedules count toward the threshold of more
        ' than 5, but the bonus only raises AllowedSchedules.
        If AvailableSchedulesCount > 5 Then
          Me.m_AllowedSchedules += 2
        End If
      End If

    Catch ex As Exception
      ' On failure, the allowed values keep whatever was last assigned before the exception, and
      ' the active count reached so far is returned.
      SPICommonSource.SPI_AssertNotify(ex, "", "")

    Finally
      If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
        ' log information about the counts for the current schedulers
        For Each oKvp As KeyValuePair(Of String, CountsForScheduler) In schedulersCounts
          Dim countUsed As CountsForScheduler = oKvp.Value
          SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("Scheduler '{0}', NumActiveJobs={1:n0}, NumActiveSchedules={2:n0}", oKvp.Key, countUsed.NumActiveJobs, countUsed.NumActiveSchedules), True, True)
        Next
        SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("{0:n0} schedules and {1:n0} monitors may be started on the current scheduler. ", Me.m_AllowedSchedules, Me.m_AllowedMonitors), True, True)
      End If
      SPICommonSource.cSPI.MELRADEXExit(iTraceEnterLevel)
      ' ReleaseMutex must run on the thread that called WaitOne, which holds here because both
      ' calls are in this method.
      cSyncCommon.LockTables.ReleaseMutex()
    End Try

    'Return the number of active schedulers
    Return ActiveSchedulersCount

  End Function

#End Region

End Class
