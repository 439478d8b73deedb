Imports System.Collections.ObjectModel
Imports System.Data.Entity
Imports System.Reflection
Imports System.ServiceProcess
Imports System.Text
Imports ValriRiaLib
Imports SPIComServiceSetLib
Imports WelreRix
Imports ZendaTec
Imports QuaroTo
Imports LandaRia
Imports SPIStdBaseWLib
Imports ElvaVo
Imports GalbeTec
Imports SyncCommonLib
Imports SyncObjSecurityLib
Imports SyncSQLDBLib

''' <summary> Software services, activities and configuration information. </summary>
Module MSyncCmd
  ''' <summary>
  ''' Prefix for the trace entry names that each method passes to cSPI.MELRADEXEnter, giving names
  ''' such as "MSyncCmd.StopAllJobs" in the trace log.
  ''' </summary>
  Private Const ModuleName As String = "MSyncCmd"

  ''' <summary>
  ''' Main disposes this object in its Finally block. SyncObjSecurity is built from it on first use,
  ''' and every Guid sent to a service is parsed from its GetDatabaseGUID result.
  ''' </summary>
  Friend cSyncCommon As SyncCommon
  ''' <summary>
  ''' Every database step in this module opens its own short-lived SureSyncEntities context through
  ''' this object. Main does not dispose it.
  ''' </summary>
  Friend cSyncDBAccess As SyncSQLDB

  ''' <summary>
  ''' Declared WithEvents, though no handler for ServiceSet appears in this module. It maps a server
  ''' name to the ComServiceItem that commands are sent through.
  ''' </summary>
  Friend WithEvents ServiceSet As ComServiceSet
  ''' <summary>
  ''' Indexed by agent id to find the agent running a busy job, and enumerated through Servers to
  ''' pick a scheduler. Its ServerSet_LogEvent event is handled by ServerSet_ServerSet_LogEvent
  ''' below.
  ''' </summary>
  Friend WithEvents ServerSet As MELRADEXServerSet
  ''' <summary>
  ''' Wraps cSPI and is used here only for event-log output. Main creates it right after cSPI.
  ''' </summary>
  Friend cSPIW As SPIBaseW

  ''' <summary>
  ''' Command flags read only by Main. When both start flags are set, m_StartAll wins because Main
  ''' tests it first in an If/ElseIf.
  ''' </summary>
  Friend m_StartJob As Boolean = False
  Friend m_StartAll As Boolean = False

  ''' <summary>
  ''' The stop flags follow the same rule: m_StopAll is tested before m_StopJob, so setting both
  ''' stops all jobs and ignores the single named job.
  ''' </summary>
  Friend m_StopJob As Boolean = False
  Friend m_StopAll As Boolean = False

  ''' <summary>
  ''' Besides starting RescanFiles, this flag stops FindRunningJob from logging a "not found"
  ''' warning, since a rescan of an idle job is expected.
  ''' </summary>
  Friend m_Rescan As Boolean = False

  ''' <summary>
  ''' At most one of these three names is expected to hold the target. StopAllJobs and
  ''' StartAllMonitors overwrite all three for each schedule they handle. The methods also differ in
  ''' which name they check first.
  ''' </summary>
  Friend m_RelationName As String
  Friend m_ScheduleName As String
  Friend m_MonitorName As String

  ''' <summary>
  ''' Service start and stop act on the computer named by m_ServiceServer, and always on the same
  ''' two service names.
  ''' </summary>
  Friend m_ServicesStart As Boolean = False
  Friend m_ServicesStop As Boolean = False
  Friend m_ServiceServer As String

  ''' <summary>
  ''' Converted to milliseconds by multiplying by 1000, so 5 gives a 5000 ms sleep. It is also
  ''' applied before StartAllMonitors and after a successful stop, and values of 0 or below skip the
  ''' pause.
  ''' </summary>
  Friend m_parmWaitSeconds As Integer 'The number of seconds to wait after launching a Job.

  ''' <summary>
  ''' A non-empty value makes Main call ClearSerialCounters. Len of Nothing is 0, so an unset value
  ''' also skips that step.
  ''' </summary>
  Friend m_ClearKey As String = ""


  ''' <summary>
  ''' A non-empty value makes Main call AddDefaultSecurity. The values "?", "SPI" and "{...}" select
  ''' special paths in that method.
  ''' </summary>
  Friend m_SecurityAddKey As String = ""

  Friend m_UpdateSourceAgent As String = ""
  Friend m_UpdateDestAgent As String = ""

  ''' <summary>
  ''' "*" resets every Servers row. Any other text is upper-cased and matched against ServerName in
  ''' ResetOSType.
  ''' </summary>
  Friend m_QResetName As String = ""
  ''' <summary>
  ''' Set to run UpdateAgentService, which only shows an "option is not available" alert.
  ''' </summary>
  Friend m_UpdateAgent As Boolean

  ''' <summary>
  ''' A non-empty value makes Main run TestAgents, which writes its tab-separated report into this
  ''' folder.
  ''' </summary>
  Friend m_ExportPath As String = ""

  Private m_FindData As MELRADEXFindData
  Private m_FindMemberCount As Integer
  ''' <summary>
  ''' A keyed collection that indexes MELRADEXFindDataMember items by FileName. KeyedCollection
  ''' raises an ArgumentException when a second item with the same FileName is added.
  ''' </summary>
  Private Class FileDataCollection
    Inherits KeyedCollection(Of String, MELRADEXFindDataMember)

    Protected Overrides Function GetKeyForItem(ByVal item As MELRADEXFindDataMember) As String
      Return item.FileName
    End Function
  End Class

  ''' <summary>
  ''' Each value is a separate power of two, so the options can be combined with Or and tested with
  ''' And.
  ''' </summary>
  <Flags()> _
  Private Enum MoveFileOptions As Integer
    MOVEFILE_REPLACE_EXISTING = 1
    MOVEFILE_COPY_ALLOWED = 2
    MOVEFILE_DELAY_UNTIL_REBOOT = 4
    MOVEFILE_WRITE_THROUGH = 8
  End Enum

  ''' <summary>
  ''' Runs each requested command-line action in a fixed order. That order is clear counters, reset
  ''' OS type, add security, start services, start job or monitors, stop job or jobs, rescan, test
  ''' agents, update agent, and stop services. Most steps catch their own errors, but one escaping
  ''' to the Catch below skips every step after it.
  ''' </summary>
  Public Sub Main()
    Dim cAppInit As New AppInitialize

    Try
      ' cSPI must exist before anything else because every method here traces through
      ' MELRADEXEnter and MELRADEXExit on it. The Finally block also disposes it unconditionally.
      cSPI = New MELRADEXBase("SureSync", MELRADEXBase.ProductIds.SureSync, SPI_ProductVersion, _
        SPI_AssemblyFileVersion, False, MELRADEXBase.MELRADEXProgramIds.SureSync)
      ' The trace log name has no date and uses the product trace prefix plus "SyncCmd", so every
      ' run of this program writes under the same name.
      cSPI.cMELRADEXLog.StartFileNameWithDate = False
      cSPI.cMELRADEXLog.LogFileNamePrefix = cSPI.ProductTracePrefix & "SyncCmd"
      cSPIW = New SPIBaseW(cSPI)

      ' AppInit is the step that fills the module fields from the command line. When it fails,
      ' only the Finally cleanup runs.
      If cAppInit.AppInit() = False Then Exit Sub

      If Len(m_ClearKey) > 0 Then
        ClearSerialCounters(m_ClearKey)
      End If

      If Len(m_QResetName) > 0 Then
        ResetOSType()
      End If

      If Len(m_SecurityAddKey) > 0 Then
        AddDefaultSecurity(m_SecurityAddKey)
      End If

      If m_ServicesStart Then
        Call ServicesStart()
      End If

      If m_StartAll Then
        StartAllMonitors()
      ElseIf m_StartJob Then
        'The designated scheduler will fine work for Custom, 
        ' Scheduled and Real-Time Jobs.
        If m_parmWaitSeconds > 0 Then
          ' The pause comes before DesignatedScheduler, so a caller can delay the launch. For
          ' example, m_parmWaitSeconds = 10 waits 10 000 ms.
          Threading.Thread.Sleep(m_parmWaitSeconds * 1000)
        End If
        ' Returns Nothing when no suitable scheduler was found. DesignatedScheduler has already
        ' logged a warning in that case, so nothing more is reported here.
        Dim hService As ComServiceItem = DesignatedScheduler()

        If hService IsNot Nothing Then
          LaunchJobViaSched(hService)
        End If
      End If

      ' Stopping runs after starting, so a command line with both a start and a stop flag launches
      ' first and then cancels.
      If m_StopAll Then
        StopAllJobs()

      ElseIf m_StopJob Then
        Dim JobId As Guid
        Dim FolderId As Integer
        Dim ScheduleId As Integer
        Dim RelationId As Integer
        Dim JobKey As Guid

        ' All five outputs come back by reference. JobId stays Guid.Empty unless a busy job row
        ' with a known agent was found.
        Dim hService As ComServiceItem = FindRunningJob(JobId, FolderId, ScheduleId, RelationId, JobKey)

        ' For a Guid, Nothing means Guid.Empty, so this test is only true when FindRunningJob
        ' located a running job.
        If JobId <> Nothing Then
          If StopRunningJob(hService, JobId, FolderId, ScheduleId, RelationId, JobKey) Then
            ' The wait only happens after the cancel command was accepted. FindRunningJob sets
            ' either ScheduleId or RelationId, never both, and that choice decides which table the
            ' wait polls.
            WaitForJobToStop(ScheduleId, RelationId)
            If m_parmWaitSeconds > 0 Then
              Threading.Thread.Sleep(m_parmWaitSeconds * 1000)
            End If
          End If
        End If
      End If

      ' RescanFiles repeats the FindRunningJob lookup on its own. It therefore works whether or
      ' not a stop step ran before it.
      If m_Rescan Then
        RescanFiles()
      End If

      If Len(m_ExportPath) > 0 Then
        TestAgents()
      End If

      If m_UpdateAgent Then
        UpdateAgentService()
      End If

      ' Service stop is the last action, after every step that sends commands through ServiceSet
      ' or ServerSet.
      If m_ServicesStop Then
        Call ServicesStop()
      End If

    Catch ex As Exception
      ' Reached only by exceptions that a step rethrows (WaitForJobToStop does) or by failures in
      ' Main's own statements.
      SPI_AssertNotify(ex, "", "")
    Finally
      ' The terminate flag is raised before any disposal, so the objects released below observe
      ' that the program is ending.
      cSPI.MELRADEX_TerminateProgram = True

      ' ServerSet, cSyncCommon and ServiceSet are each released only if they were created. cSPI is
      ' disposed last because the others were built on it.
      If ServerSet IsNot Nothing Then
        Call ServerSet.Dispose()
        ServerSet = Nothing
      End If

      ' AppInit may fail before it creates cSyncCommon, as it does for the other objects.
      If cSyncCommon IsNot Nothing Then
        Call cSyncCommon.Dispose()
        cSyncCommon = Nothing
      End If

      If ServiceSet IsNot Nothing Then
        Call ServiceSet.Dispose()
        ServiceSet = Nothing
      End If

      If cAppInit IsNot Nothing Then
        cAppInit = Nothing
      End If

      Call cSPI.Dispose()
    End Try

  End Sub 'Main

  ''' <summary> Wait for the specified Schedule or Relation to stop running. </summary>
  ''' <param name="ScheduleId">Optional. The ID value of a Schedule to wait on. </param>
  ''' <param name="RelationId">Optional. The ID value of a Job to wait on. </param>
  Private Sub WaitForJobToStop(ByVal ScheduleId As Integer, ByVal RelationId As Integer)

    Dim iEntry As Integer

    Try
      ' Entry is recorded before the context opens, so the Finally exit call balances it even when
      ' CreateDBContext throws.
      iEntry = cSPI.MELRADEXEnter(ModuleName & ".WaitForJobToStop")

      ' A single context serves every poll. The queries project to a Boolean rather than loading
      ' entities, so each poll reads the current row from the database.
      Using Dbcontext As SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted, Nothing, False)

        ' Polls once per second for at most 30 seconds. On timeout the method simply returns, with
        ' no error or warning.
        Dim wait As DateTime = DateTime.UtcNow.AddSeconds(30)
        While DateTime.UtcNow < wait
          ' Sleeping before the first check means the caller always waits at least one second,
          ' giving the service time to act on the cancel.
          Threading.Thread.Sleep(1000)

          ' An Integer compared with Nothing is compared with 0. A RelationId of 0 therefore
          ' selects the Schedules query with ScheduleId instead.
          If RelationId <> Nothing Then
            ' FirstOrDefault over a Boolean projection returns False when no row is still busy
            ' (BusyProcessId 0 or no row at all), and that ends the loop.
            If Not EntityHelper.ExecuteLinqQuery(Function() As Boolean
                                                   Return (From r In Dbcontext.RelationJobs
                                                          Where r.RelationId = RelationId AndAlso r.BusyProcessId <> 0 Select True).FirstOrDefault

                                                 End Function, "JobIsBusy") Then
              Exit While
            End If
          Else
            If Not EntityHelper.ExecuteLinqQuery(Function() As Boolean
                                                   Return (From r In Dbcontext.Schedules
                                                          Where r.ScheduleId = ScheduleId AndAlso r.BusyProcessId <> 0 Select True).FirstOrDefault

                                                 End Function, "ScheduleIsBusy") Then
              Exit While
            End If
          End If
        End While
      End Using

    Catch ex As Exception
      ' Unlike most methods here, this one attaches the error and rethrows, so a failure here ends
      ' Main's remaining steps.
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      Call cSPI.MELRADEXExit(iEntry)
    End Try

  End Sub 'WaitForJobToStop

  ''' <summary> Stop all jobs that are currently running. </summary>
  Private Sub StopAllJobs()
    Dim iEntry As Integer
    Dim iCount As Integer

    Try
      iEntry = cSPI.MELRADEXEnter(ModuleName & ".StopAllJobs")

      ' Schedules are loaded tracked (no AsNoTracking), which the status loop below depends on
      ' when it calls Reload.
      Using Dbcontext As SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted, Nothing, False)
        Dim mapvalues As New List(Of Integer)
        ' Selects every schedule that is busy or between intervals, leaving out rows whose Flags
        ' carry Agent_DoNotUse.
        Dim srcscheds As List(Of Schedule) = EntityHelper.ExecuteLinqQuery(Function() As List(Of Schedule)
                                                                              Return (From s In Dbcontext.Schedules
                                                                                      Where (s.Status = SureSyncEnums.ScheduleStatus_Busy OrElse
                                                                                       s.Status = SureSyncEnums.ScheduleStatus_BetweenIntervals) AndAlso
                                                                                       (s.Flags And MFTEnums.AgentConfig_Flags.Agent_DoNotUse) = 0
                                                                                      Select s).ToList

                                                                            End Function, "ScheduleList")

        ' Only Real-Time Monitor and Scheduled types are stopped, and other types are skipped. The
        ' name fields are set first because StopRunningJob builds its messages from them.
        For Each srcsched In srcscheds
          m_RelationName = ""

          If srcsched.ScheduleType = ElvaVo.SureSyncEnums.SchedTypes.RealTimeMon Then
            m_ScheduleName = ""
            m_MonitorName = srcsched.ScheduleName
          ElseIf srcsched.ScheduleType = ElvaVo.SureSyncEnums.SchedTypes.Scheduled Then
            m_ScheduleName = srcsched.ScheduleName
            m_MonitorName = ""
          Else
            Continue For
          End If

          ' The busy agent id selects the service that receives the cancel. RelationId is passed
          ' as Nothing (0) because these are schedule objects.
          If StopRunningJob(ServerSet.Item(srcsched.BusyAgentId).ComService, srcsched.BusyJobId, srcsched.DesktopFolderId, _
              srcsched.ScheduleId, Nothing, srcsched.JobKey) Then
            ' Only schedules whose cancel was accepted are counted and tracked. The count reaches
            ' the log in the Finally block, even if a later schedule throws.
            iCount += 1
            mapvalues.Add(srcsched.ScheduleId)
          End If

          srcsched = Nothing
        Next srcsched
        ' When nothing was cancelled there is no status to wait for, so the method returns at
        ' once. The Finally block still logs "0 jobs stopped".
        If iCount = 0 Then
          Return
        End If

        'Now update the GUI.
        Dim wait As DateTime = DateTime.UtcNow.AddSeconds(30)
        ' The wait ends when every tracked schedule has left the busy states or when 30 seconds
        ' pass, checking once per second.
        While mapvalues.Count > 0 AndAlso DateTime.UtcNow < wait
          Threading.Thread.Sleep(1000)

          For Each srcsched In srcscheds
            If mapvalues.Contains(srcsched.ScheduleId) Then
              ' Reload refreshes the tracked entity from the database. Without it the status
              ' compared on the next line would stay as first loaded, and the loop would always
              ' run the full 30 seconds.
              Dbcontext.Entry(srcsched).Reload()
              If srcsched.Status <> SureSyncEnums.ScheduleStatus_Busy AndAlso srcsched.Status <> SureSyncEnums.ScheduleStatus_BetweenIntervals Then
                ' Ids are removed from mapvalues, not srcscheds, so the list being enumerated is
                ' never modified inside its own For Each.
                mapvalues.Remove(srcsched.ScheduleId)
              End If
            End If
          Next srcsched
        End While

        If iCount > 0 Then
          If m_parmWaitSeconds > 0 Then
            Threading.Thread.Sleep(m_parmWaitSeconds * 1000)
          End If
        End If

      End Using

    Catch ex As Exception
      ' Errors are reported rather than rethrown, so Main goes on to its next step after a failed
      ' stop-all.
      SPI_AssertNotify(ex, "Unable to stop all jobs. ", "")
    Finally
      cSPI.cMELRADEXLog.InsertMsg(String.Format("{0} jobs stopped. ", iCount), True, True)
      Call cSPI.MELRADEXExit(iEntry)
    End Try

  End Sub 'StopAllJobs  

  ''' <summary> Start the monitor on all real-time schedules. </summary>
  Private Sub StartAllMonitors()
    Dim iEntry As Integer
    Dim iCount As Integer

    Try
      iEntry = cSPI.MELRADEXEnter(ModuleName & ".StartAllMonitors")

      ' The configured delay comes before the query, so the schedule states read afterwards
      ' reflect anything started in the meantime.
      If m_parmWaitSeconds > 0 Then
        Threading.Thread.Sleep(m_parmWaitSeconds * 1000)
      End If

      Using Dbcontext As SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted, Nothing, False)
        ' Picks real-time schedules that are neither busy nor between intervals and are not
        ' flagged Agent_DoNotUse, so monitors already running are not started a second time.
        Dim srccheds As List(Of Schedule) = EntityHelper.ExecuteLinqQuery(Function() As List(Of Schedule)
                                                                             Return (From s In Dbcontext.Schedules
                                                                                     Where s.Status <> SureSyncEnums.ScheduleStatus_Busy AndAlso
                                                                                      s.Status <> SureSyncEnums.ScheduleStatus_BetweenIntervals AndAlso
                                                                                      s.ScheduleType = ElvaVo.SureSyncEnums.SchedTypes.RealTimeMon AndAlso
                                                                                      (s.Flags And MFTEnums.AgentConfig_Flags.Agent_DoNotUse) = 0
                                                                                     Select s).ToList

                                                                           End Function, "ScheduleList")

        Dim wait As DateTime = DateTime.UtcNow.AddSeconds(30)
        For Each srcsched As Schedule In srccheds
          With srcsched
            'Start the Monitor for this schedule.
            'To start the Monitor (real-time schedule) on the server that owns the schedule object the filters need to match otherwise a second process is started on the same server.
            Dim hasReqServer As Boolean

            ' Len returns an Integer, and comparing it with Nothing compares it with 0. The server
            ' counts as required only when a server name is set and the bit with value 64 in Flags
            ' is clear.
            If Len(.SchedServer) <> Nothing Then
              hasReqServer = (.Flags And 64) = 0
            Else
              hasReqServer = False
            End If

            'Look through list of presumably running schedulers.
            Dim srvItem As MELRADEXServerItem = Nothing
            ' The named server is matched case-insensitively against the servers ServerSet knows.
            ' The first match wins.
            If Len(.SchedServer) > 0 Then
              For Each sysitem In ServerSet.Servers
                If sysitem.ServerName.Equals(srcsched.SchedServer, StringComparison.InvariantCultureIgnoreCase) Then
                  srvItem = sysitem
                  Exit For
                End If
              Next sysitem

              ' When a required server is not present, the schedule is skipped with a warning
              ' instead of being moved to another scheduler.
              If hasReqServer AndAlso srvItem Is Nothing Then
                cSPIW.SPI_LogEvent(String.Format(SPI_Msg(3982), .ScheduleName) _
                    & String.Format(SPI_Msg(3361), .SchedServer), EventLogEntryType.Warning)
                Continue For
              End If
            End If

            ' With no usable named server, the first server that has a scheduler and a nonzero
            ' scheduler process id is used. A schedule naming an unknown server but not requiring
            ' it also ends up here.
            If srvItem Is Nothing Then
              For Each sysitem In ServerSet.Servers
                If sysitem.HasScheduler AndAlso sysitem.SchedBusyProcessId <> Nothing Then
                  srvItem = sysitem
                  Exit For
                End If
              Next sysitem

              ' No scheduler process is running anywhere, so this schedule is skipped with a
              ' warning and the loop continues with the next.
              If srvItem Is Nothing Then
                cSPIW.SPI_LogEvent(String.Format(SPI_Msg(3982), .ScheduleName) _
                    & SPI_Msg(3362), EventLogEntryType.Warning)
                Continue For
              End If
            End If
            ' Gets, or creates, the service channel for the chosen server by name. The launch
            ' command is sent through it.
            Dim hService As ComServiceItem = ServiceSet.FindOrCreateServiceItem(srvItem.ServerName)

            ' The monitor name is set and the other two are cleared, so LaunchJobViaSched builds a
            ' /M command for exactly this schedule.
            m_MonitorName = .ScheduleName
            m_ScheduleName = ""
            m_RelationName = ""
            LaunchJobViaSched(hService)
            ' Counts each launch request sent. The result of LaunchJobViaSched is not checked, so
            ' a rejected launch is still counted as started.
            iCount += 1
          End With 'srcsched
        Next srcsched
      End Using

    Catch ex As Exception
      SPI_AssertNotify(ex, "Unable to start all Real-Time Monitors. ", "")

    Finally
      cSPI.cMELRADEXLog.InsertMsg(String.Format("{0} jobs started. ", iCount), True, True)
      Call cSPI.MELRADEXExit(iEntry)
    End Try

  End Sub 'StartAllMonitors

  ''' <summary> Return an operating Scheduler service that can be used locate ''' a syncronization to run. </summary>
  ''' <returns>An object used to talk to the Scheduler service. </returns>
  Private Function DesignatedScheduler() As ComServiceItem
    Dim hService As ComServiceItem = Nothing
    Dim ErrMsg As String = ""
    Dim iEntry As Integer

    Try
      ' Picks the scheduler that should run the job named by m_ScheduleName, m_MonitorName or
      ' m_RelationName, checked in that order.
      iEntry = cSPI.MELRADEXEnter(ModuleName & ".DesignatedScheduler")

      Using Dbcontext As SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted, Nothing, False)
        Dim SchedServer As String = ""
        Dim hasReqServer As Boolean

        'Locate the name of the target server.
        If Len(m_ScheduleName) > 0 Then
          Dim schedObj As String = m_ScheduleName

          ' A read-only lookup by name. When no row matches, SchedServer stays empty and the
          ' generic scheduler search below is used.
          Dim SchedRow As Schedule = EntityHelper.ExecuteLinqQuery(Function() As Schedule
                                                                      Return (From r In Dbcontext.Schedules.AsNoTracking
                                                                              Where r.ScheduleName = m_ScheduleName
                                                                              Select r).FirstOrDefault

                                                                    End Function, "SchedRow")

          If SchedRow IsNot Nothing Then
            With SchedRow
              SchedServer = .SchedServer

              'Since it is possible to run a schedule on the server that owns the schedule object the filters need to match otherwise a second schedule process is started on the same server.
              If Len(SchedServer) <> Nothing Then
                hasReqServer = (.Flags And 64) = 0
              Else
                hasReqServer = False
              End If
            End With 'SchedRow
          End If

        ElseIf Len(m_MonitorName) > 0 Then
          Dim schedObj As String = m_MonitorName

          ' Monitors live in the same Schedules table as scheduled jobs, so the same lookup by
          ' ScheduleName is used with the monitor name.
          Dim MontorRow As Schedule = EntityHelper.ExecuteLinqQuery(Function() As Schedule
                                                                       Return (From r In Dbcontext.Schedules.AsNoTracking
                                                                               Where r.ScheduleName = m_MonitorName
                                                                               Select r).FirstOrDefault

                                                                     End Function, "MontorRow")
          If MontorRow IsNot Nothing Then
            With MontorRow
              SchedServer = .SchedServer
              'To start the Monitor (real-time schedule) on the server that owns the schedule object the filters need to match otherwise a second process is started on the same server.
              If Len(SchedServer) <> Nothing Then
                hasReqServer = (.Flags And 64) = 0
              Else
                hasReqServer = False
              End If
            End With 'SchedRow
          End If

        ElseIf Len(m_RelationName) > 0 Then
          Dim schedObj As String = m_RelationName

          'Disable the running of custom jobs on the same server that houses them. Jobs 'should be triggered
          ' from and alternate server wheneve possible which is SuerSync's in default ' configuration.
          SchedServer = ""
          ' Relations never name a server, so they always fall through to the first running
          ' scheduler found below.
          hasReqServer = False
        End If

        Dim srvItem As MELRADEXServerItem = Nothing
        ' The named server is searched for case-insensitively. If it is missing but not required,
        ' srvItem stays Nothing and the fallback search runs.
        If Len(SchedServer) > 0 Then

          'Look through list of presumably running schedulers.
          For Each sysitem In ServerSet.Servers
            If sysitem.ServerName.Equals(SchedServer, StringComparison.InvariantCultureIgnoreCase) Then
              srvItem = sysitem
              Exit For
            End If
          Next sysitem

          ' A required server that is not listed ends the search with a warning, and Main then
          ' launches nothing.
          If hasReqServer AndAlso srvItem Is Nothing Then
            cSPIW.SPI_LogEvent(String.Format(SPI_Msg(3361), SchedServer), EventLogEntryType.Warning)
            Return Nothing
          End If
        End If

        If srvItem Is Nothing Then
          'Look through list of presumably running schedulers.
          Dim startTime As DateTime = DateTime.UtcNow
          ' The fallback retries for up to 15 seconds, checking once per second for a server that
          ' has a scheduler with a nonzero process id.
          Dim wait As DateTime = startTime.AddSeconds(15)
          While DateTime.UtcNow < wait
            Dim hasAliveScheduler As Boolean = False
            For Each sysitem In ServerSet.Servers
              With sysitem
                If .HasScheduler Then
                  hasAliveScheduler = True
                  If .SchedBusyProcessId <> Nothing Then
                    srvItem = sysitem
                    Exit For
                  End If
                End If
              End With 'sysitem
            Next sysitem
            ' When no server reports a scheduler at all, waiting cannot help, so the loop stops at
            ' once instead of using the full 15 seconds.
            If Not hasAliveScheduler Then
              Exit While
            End If
            If srvItem IsNot Nothing Then
              Exit While
            End If
            Threading.Thread.Sleep(1000)
          End While

          ' Reached when every scheduler stayed without a process id for the whole wait, or when
          ' none exists. A warning is logged and Nothing is returned.
          If srvItem Is Nothing Then
            cSPIW.SPI_LogEvent(SPI_Msg(3362), EventLogEntryType.Warning)
            Return Nothing
          End If
        End If

        ' Only the server name is carried over. ServiceSet supplies, or creates, the channel
        ' object returned to the caller.
        hService = ServiceSet.FindOrCreateServiceItem(srvItem.ServerName)
      End Using

    Catch ex As Exception
      ' An exception is reported here and not rethrown. hService then stays Nothing, so the caller
      ' launches nothing.
      SPI_AssertNotify(ex)
    Finally
      If Len(ErrMsg) > 0 Then cSPIW.SPI_LogEvent(ErrMsg, EventLogEntryType.Warning)
      cSPI.MELRADEXExit(iEntry)
    End Try

    Return hService

  End Function

  ''' <summary> Find a job that will be stopped. </summary>
  ''' <param name="JobId">The task ID value.</param>
  ''' <param name="FolderId">The desktop ID value or Null.</param>
  ''' <param name="ScheduleId">The schedule ID value or Null.</param>
  ''' <returns>An object used to talk to the Scheduler service. </returns>
  Private Function FindRunningJob(ByRef JobId As Guid, ByRef FolderId As Integer, ByRef ScheduleId As Integer, _
      ByRef RelationId As Integer, ByRef JobKey As Guid) As ComServiceItem

    Dim ErrMsg As String = ""
    Dim hService As ComServiceItem = Nothing
    Dim iEntry As Integer
    ' Every output is reset first, so each early return leaves the caller with Guid.Empty and zero
    ' ids.
    JobId = System.Guid.Empty
    FolderId = Nothing
    ScheduleId = Nothing
    RelationId = Nothing
    JobKey = System.Guid.Empty

    Try
      iEntry = cSPI.MELRADEXEnter(ModuleName & ".FindRunningJob")

      Using Dbcontext As SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted, Nothing, False)

        'Locate the name of the target server.
        If Len(m_RelationName) > 0 Then
          ' ErrMsg holds the target name for the messages below. In the schedule branch it is also
          ' the value the query filters on.
          ErrMsg = m_RelationName

          Dim JobRow As RelationJob = EntityHelper.ExecuteLinqQuery(Function() As RelationJob
                                                                       Return (From r In Dbcontext.RelationJobs.AsNoTracking
                                                                               Where r.RelationName = m_RelationName
                                                                               Select r).FirstOrDefault

                                                                     End Function, "JobRow")
          ' An unknown relation returns Nothing with every output still empty.
          If JobRow Is Nothing Then
            Return Nothing
          End If

          With JobRow
            ' The ids are filled in before the busy check on purpose: RescanFiles uses RelationId
            ' to clear checkpoints of a relation that is not running.
            FolderId = .DesktopFolderId
            RelationId = .RelationId

            ' A BusyProcessId of 0 means the relation is idle. JobId stays empty, which callers
            ' read as "not running".
            If .BusyProcessId = Nothing Then
              Return Nothing
            End If

            ' The busy agent id indexes ServerSet to reach the agent currently running the job,
            ' and the cancel or rescan is sent there.
            Dim hAgent As MELRADEXServerItem = ServerSet(.BusyAgentId)
            hService = hAgent.ComService

            JobId = .BusyJobId
          End With 'JobRow

        Else
          If Len(m_ScheduleName) > 0 Then
            ErrMsg = m_ScheduleName
          ElseIf Len(m_MonitorName) > 0 Then
            ErrMsg = m_MonitorName
          End If

          ' A single query covers both schedules and monitors, because ErrMsg already holds
          ' whichever name was given.
          Dim SchedRow As Schedule = EntityHelper.ExecuteLinqQuery(Function() As Schedule
                                                                      Return (From r In Dbcontext.Schedules.AsNoTracking
                                                                              Where r.ScheduleName = ErrMsg
                                                                              Select r).FirstOrDefault

                                                                    End Function, "SchedRow")
          If SchedRow Is Nothing Then
            Return Nothing
          End If

          With SchedRow
            'Remote sched object.
            If (.ScheduleType <> SureSyncEnums.SchedTypes.RealTimeMon AndAlso _
               .ScheduleType <> (SureSyncEnums.SchedTypes.Scheduled)) Then
              Return Nothing
            End If

            ' As in the relation branch, the ids are filled before the status check, so
            ' RescanFiles can clear checkpoints for an idle schedule.
            FolderId = .DesktopFolderId
            ScheduleId = .ScheduleId
            JobKey = .JobKey

            ' Only the Busy and BetweenIntervals statuses count as running. Any other status
            ' returns Nothing with JobId empty.
            If .Status <> SureSyncEnums.ScheduleStatus_Busy AndAlso .Status <> SureSyncEnums.ScheduleStatus_BetweenIntervals Then
              Return Nothing
            End If
            Dim SchedItem As MELRADEXServerItem = ServerSet.Item(.BusyAgentId)
            hService = SchedItem.ComService

            JobId = .BusyJobId
          End With 'SchedRow

        End If
      End Using

    Catch ex As Exception
      SPI_AssertNotify(ex, String.Format("Error while trying to locate running Job '{0}'. ", ErrMsg))
    Finally
      'Tell user if not found and we were not trying to rescan.
      If JobId = Nothing AndAlso Not m_Rescan Then
        cSPIW.SPI_LogEvent(String.Format(SPI_Msg(5036), ErrMsg) & SPI_Msg(3364), EventLogEntryType.Warning)
      End If
      cSPI.MELRADEXExit(iEntry)
    End Try

    Return hService

  End Function

  ''' <summary> Launch a synchronization that runs as a custom Job with the server's current credentials or as ''' a suplemental Scheduled or Real-Time Job. </summary>
  ''' <param name="StatusServer">An object used to talk to the StatusService DLL.</param>
  Public Function LaunchJobViaSched(ByVal StatusServer As ComServiceItem) As Boolean
    Dim ObjName As String = ""
    Dim iEntry As Integer

    ' Entry is recorded outside the Try, so the Finally exit always pairs with a completed entry
    ' call.
    iEntry = cSPI.MELRADEXEnter(ModuleName & ".LaunchJobViaSched")

    Try
      LaunchJobViaSched = False

      If Len(m_ScheduleName) > 0 Then
        ObjName = m_ScheduleName
      ElseIf Len(m_MonitorName) > 0 Then
        ObjName = m_MonitorName
      ElseIf Len(m_RelationName) > 0 Then
        ObjName = m_RelationName
      End If

      'Build the command text.
      Dim sb As New StringBuilder
      With sb
        ' Builds the switch text from whichever name is set: relation first, then schedule, then
        ' monitor. Quotes in a name are doubled, so the name Daily "A" becomes /R"Daily ""A""".
        If Len(m_RelationName) > 0 Then
          .Append(" /R""")
          .Append(Replace(m_RelationName, """", """"""))
          .Append("""")
          ObjName = "Relation """ & m_RelationName & """"
        ElseIf Len(m_ScheduleName) > 0 Then
          .Append(" /S""")
          .Append(Replace(m_ScheduleName, """", """"""))
          .Append("""")
          ObjName = "Schedule """ & m_ScheduleName & """"
        ElseIf Len(m_MonitorName) > 0 Then
          .Append(" /M""")
          .Append(Replace(m_MonitorName, """", """"""))
          .Append("""")
          ObjName = "Real-Time Monitor """ & m_MonitorName & """"
        End If
        .Append(" /C""")
        .Append(MachineName.LocalMachine.ComputerName)
        .Append("""")
        .Append(" /U""")
        .Append(System.Environment.UserDomainName & "\" & System.Environment.UserName)
        .Append("""")
      End With 'sb
      ' All ids are left as Nothing because the target is identified only by the name inside
      ' CommandText.
      Dim request As New CommandRequest
      request.CommandText = sb.ToString
      request.CommandType = CommandRequest.CommandTypes.StyLaunchQry
      ' The database GUID string is parsed here. Text that is not a valid GUID throws a
      ' FormatException, which the Catch reports.
      request.DBGuid = New Guid(cSyncCommon.GetDatabaseGUID())
      request.FolderId = Nothing
      request.JobId = Nothing
      request.PermissionsGranted = Nothing
      request.RelationId = Nothing
      request.RequestorGroups = SecurityUserGroups
      request.ScheduleId = Nothing
      request.JobKey = Nothing

      ' Failures come back in request.ExData instead of being thrown, so the next check is the
      ' only place a rejected launch is noticed.
      StatusServer.StatusSendCommand(request)

      ' A rejected launch is logged as a warning that names the object and the service's display
      ' name, followed by the service's message.
      If request.ExData IsNot Nothing Then
        With request.ExData
          cSPIW.SPI_LogEvent(String.Format(SPI_Msg(5038), ObjName, StatusServer.DisplayName) _
                    & Environment.NewLine & .Message, EventLogEntryType.Warning)
        End With
      End If

    Catch ex As Exception
      ' The service's display name is included so the log shows which server refused or failed the
      ' launch.
      SPI_AssertNotify(ex, String.Format("Unable to start Job '{0}' on '{1}'. ", ObjName, StatusServer.DisplayName))

    Finally
      Call cSPI.MELRADEXExit(iEntry)
    End Try

  End Function 'LaunchJobViaSched()

  ''' <summary> Stop a synchronization that is a scheduled or a real time Relation Relations. </summary>
  ''' <returns> Returns true if the Monitor Relations with a match was disabled. </returns>
  ''' <param name="StatusServer">An object used to talk to the StatusService DLL.</param>
  ''' <param name="JobId">The syncronization task's unique identifier value.</param>
  ''' <param name="FolderId">The desktop folder ID value or Null.</param>
  ''' <param name="ScheduleId">The schedule ID value or Null.</param>
  Public Function StopRunningJob(ByVal StatusServer As ComServiceItem, ByVal JobId As Guid, ByVal FolderId As Integer, _
      ByVal ScheduleId As Integer, ByVal RelationId As Integer, ByVal JobKey As Guid) As Boolean
    Dim JobName = ""
    Dim iEntry As Integer

    iEntry = cSPI.MELRADEXEnter(ModuleName & ".StopRunningJob")

    Try

      ' The name is used for messages only. The monitor name is checked first here, which is the
      ' reverse of LaunchJobViaSched's order.
      If Len(m_MonitorName) > 0 Then
        JobName = "Real-Time Monitor """ & m_MonitorName & """"
      ElseIf Len(m_ScheduleName) > 0 Then
        JobName = "Schedule """ & m_ScheduleName & """"
      ElseIf Len(m_RelationName) > 0 Then
        JobName = "Relation """ & m_RelationName & """"
      End If

      'The monitor's owner or user with RSYNC access may stop a monitor.
      Dim Rights As UInt32 = cObjSecurity.EffectiveRights(FolderId, ScheduleId, RelationId, True, SecurityUserGroups)

      'On JobId and JobKey values because LocateBusyJob might not have ' identified
      ' it as a source job since destination jobs might also be running ' under JobId value.
      If (Rights And SyncObjSecurity.PermissionsFlags.OBJECT_STOP) = Nothing Then
        ' Without the OBJECT_STOP bit in the caller's effective rights, a warning is logged and
        ' False is returned before any command is sent.
        cSPIW.SPI_LogEvent(String.Format(SPI_Msg(5040), JobName, StatusServer.DisplayName), EventLogEntryType.Warning)
        Return False
      End If

      ' Unlike a launch, the cancel request carries the ids from the job or schedule row and an
      ' empty CommandText, because the service locates the job by id and key.
      Dim request As New CommandRequest
      request.CommandText = ""
      request.CommandType = CommandRequest.CommandTypes.StyCancelQry
      request.DBGuid = New Guid(cSyncCommon.GetDatabaseGUID())
      request.FolderId = FolderId
      request.JobId = JobId
      request.PermissionsGranted = Nothing
      request.ProgramType = cSPI.MELRADEXProgramId
      request.RelationId = RelationId
      request.RequestorGroups = SecurityUserGroups
      request.ScheduleId = ScheduleId
      request.JobKey = JobKey

      ' Results come back in request.ExData, as with launch requests.
      StatusServer.StatusSendCommand(request)

      ' A reply carrying ExData is logged as a warning, and the function then returns its default
      ' False.
      If request.ExData IsNot Nothing Then
        With request.ExData
          cSPIW.SPI_LogEvent(String.Format(SPI_Msg(5041), JobName, StatusServer.DisplayName) _
                    & Environment.NewLine & .Message, EventLogEntryType.Warning)
        End With

      Else
        cSPIW.SPI_LogEvent(String.Format(SPI_Msg(5042), JobName, StatusServer.DisplayName) _
                    , EventLogEntryType.Information)
        ' True is returned only when the service replied without ExData. Callers use this to
        ' decide whether to wait for the job to stop.
        Return True
      End If

    Catch ex As Exception
      ' Exceptions are reported and the function returns False, so StopAllJobs does not count the
      ' job.
      SPI_AssertNotify(ex, String.Format("Unable to stop Job Package '{0}' on '{1}'. ", JobName, StatusServer.DisplayName))

    Finally
      Call cSPI.MELRADEXExit(iEntry)
    End Try

  End Function 'StopJob

  ''' <summary> Clear serial counters. </summary>
  ''' <param name="ClearKey">The activation key.</param>
  Private Sub ClearSerialCounters(ByVal ClearKey As String)

    Dim iEntry As Integer

    Try
      iEntry = cSPI.MELRADEXEnter(ModuleName & ".ClearSerialCounters")

      Dim ui7 As Integer
      ' The alert window shows every outcome of this method: rejected key, bad value, or success.
      Dim AlertForm As New WPFTheme(cSPI, System.Windows.Application.Current)
      ' The numeric check has to come before CInt below, which would throw on text such as "abc".
      If IsNumeric(ClearKey) = False Then
        AlertForm.DisplayAlert(String.Format("/G{0} is invalid. ", ClearKey))
        Exit Sub
      End If
      ' The options file sits in the shared data folder for this product version. If it is absent,
      ' the whole update is skipped and the success alert is still shown.
      Dim OptFile As String = cSPI.SharedDataFolderForProductVersion & "Options.xml"
      If System.IO.File.Exists(OptFile) Then
        ' The columns are declared before ReadXml so values load with these types. Columns missing
        ' from the file stay DBNull.
        Dim dt As New Data.DataTable("Options")
        With dt
          .Columns.Add("MaxWarnErrors", GetType(Integer))
          .Columns.Add("MaxSevereErrors", GetType(Integer))
          .Columns.Add("UITraceFolder", GetType(String))
          .Columns.Add("TraceUserInterface", GetType(Boolean))
          .Columns.Add("ProductId", GetType(Integer))
          .Columns.Add("Register5", GetType(String))
          .Columns.Add("Register7", GetType(Integer))

          ' ProductId is the primary key, so Rows.Find(0) below returns the single row whose
          ' ProductId is 0.
          .PrimaryKey = {.Columns("ProductId")}
          Call .ReadXml(OptFile)

          Dim dtRow As Data.DataRow = .Rows.Find(0)
          ' This default applies when the row is missing or Register7 is DBNull. Otherwise the
          ' stored value replaces it.
          ui7 = 387265
          If dtRow IsNot Nothing Then
            If IsDBNull(dtRow("Register7")) = False Then
              ui7 = CInt(dtRow("Register7"))
            End If
          Else
            ' A missing row is created with ProductId 0, so the computed value below has a row to
            ' be written to.
            dtRow = .NewRow
            dtRow("ProductId") = 0
            .Rows.Add(dtRow)
          End If
          ' The key must equal the current counter value exactly. A numeric string too large for
          ' an Integer makes CInt throw, and the Catch reports it.
          If CInt(ClearKey) <> ui7 Then
            AlertForm.DisplayAlert(String.Format("/G{0} is invalid. ", ClearKey))
            Exit Sub
          End If

          'Compute product key.
          Dim s As String = ui7.ToString("000000")
          ' The six-digit text is rotated and increased. For 123456: Substring(4) "56" plus
          ' Substring(0, 4) "1234" gives 561234, and Substring(2, 3) "345" adds 345 for 561579.
          ' Values below 100000 are zero-padded first, so 42 is handled as "000042".
          ui7 = CInt(s.Substring(4) & s.Substring(0, 4)) + CInt(s.Substring(2, 3))
          dtRow("Register7") = ui7

          ' The license object is created with the user interface turned off, so DisplayActive
          ' runs without a window.
          cSPI.NoUserInterface = True
          Dim hLicense = New SyncLicenseLib.SyncLicense(cSPI, cSPIW, cSyncCommon, ServiceSet, ServerSet, Nothing)

          Call hLicense.DisplayActive()
          Call hLicense.Dispose()

          ' AcceptChanges runs before the write, so the XML holds the current row values with no
          ' pending-change state.
          Call .AcceptChanges()
          ' The new content goes to a .tmp file first. The original Options.xml is deleted only
          ' after that write has succeeded.
          Dim CfgTemp As String = OptFile & ".tmp"
          If System.IO.File.Exists(CfgTemp) Then
            System.IO.File.Delete(CfgTemp)
          End If

          ' Date values are converted to UTC before serialization, as other writes of this options
          ' file expect.
          SyncSQLDB.ForceAllUTCTimes(dt)
          Call .WriteXml(CfgTemp, System.Data.XmlWriteMode.IgnoreSchema)
          If System.IO.File.Exists(OptFile) Then System.IO.File.Delete(OptFile)
          ' Deleting the original first is needed because File.Move throws when the destination
          ' already exists.
          System.IO.File.Move(CfgTemp, OptFile)
        End With 'dt
        dt.Dispose()
        dt = Nothing
      End If

      ' Shown on every path that did not exit early, including the case where Options.xml does not
      ' exist.
      AlertForm.DisplayAlert("Request was successful.")

    Catch ex As Exception
      SPI_AssertNotify(ex, "Unable to clear serial counters. ")
    Finally
      Call cSPI.MELRADEXExit(iEntry)
    End Try

  End Sub

  ''' <summary> Add the default security record if it doesn't exist. </summary>
  Private Sub AddDefaultSecurity(ByVal Key As String)

    Dim Xkey As Integer
    Dim iEntry As Integer
    Dim DBGuid As String
    ' Key validation uses today's date unless a "{guid}date" key supplies a different date.
    Dim dtwanted As Date = Today

    Try
      iEntry = cSPI.MELRADEXEnter(ModuleName & ".AddDefaultSecurity")

      Dim AlertForm As New WPFTheme(cSPI, System.Windows.Application.Current)
      ' The "SPI" key and the brace form are accepted only on a fixed list of machine names,
      ' compared in lower case. Elsewhere they are rejected with an alert.
      If String.Equals(Key, "SPI", StringComparison.OrdinalIgnoreCase) OrElse Key.StartsWith("{") Then
        Select Case System.Environment.MachineName.ToLowerInvariant
          Case "workstation-1", "workstation-2", "workstation-3", "workstation-4", "workstation-5", "workstation-6", "workstation-7"

          Case Else
            AlertForm.DisplayAlert("/K is invalid for the current user. ")
            Exit Sub
        End Select
      End If

      ' "?" makes no change. It shows this database's GUID and copies it to the clipboard, so it
      ' can be sent in for a key.
      If Key = "?" Then
        DBGuid = cSyncCommon.GetDatabaseGUID()
        Call Windows.Forms.Clipboard.SetText(DBGuid)
        AlertForm.DisplayAlert(String.Format("Your unique database id is '{0}'. ", DBGuid) _
            & "Please provide the value in quote marks to Fabrikam support staff so they can generate a key for you. This value has been copied to the clipboard so you may paste it into an e-mail. ")
        Exit Sub
      End If

      ' Splitting on "}" leaves the GUID text in the first piece, restored with its brace, and an
      ' optional date after it. For "{X}", SubPart is {"{X", ""}, so DBGuid becomes "{X}" and
      ' today's date is kept.
      If Key.StartsWith("{") Then
        Dim SubPart As String() = Split(Key, "}")
        DBGuid = SubPart(0) & "}"

        If SubPart.Length > 1 AndAlso Len(SubPart(1)) > 0 Then

          If IsDate(SubPart(1)) = False Then
            AlertForm.DisplayAlert(SubPart(1) & " is not a valid date in /K. ")
            Exit Sub
          End If

          ' The text was checked with IsDate first, so this implicit conversion to Date cannot
          ' fail here.
          dtwanted = SubPart(1)

        End If

      Else

        ' A plain numeric key is checked against this database's own GUID.
        DBGuid = cSyncCommon.GetDatabaseGUID()
      End If

      'Generate key to install last month's security into SQL.
      Dim DBguid1 = New Guid(DBGuid)
      Dim xbytes As Byte() = DBguid1.ToByteArray
      ' The 16 bytes of the GUID are packed little-endian into four words: bytes 0-3, 4-5, 6-7 and
      ' 8-15.
      Dim xword1 = CUInt(xbytes(0)) Or (CUInt(xbytes(1)) << 8) Or _
          (CUInt(xbytes(2)) << 16) Or (CUInt(xbytes(3)) << 24)
      Dim xword2 As UInt16 = xbytes(4) Or (CUShort(xbytes(5)) << 8)
      Dim xword3 As UInt16 = xbytes(6) Or (CUShort(xbytes(7)) << 8)
      Dim xword4 As UInt64 = CULng(xbytes(8)) Or (CULng(xbytes(9)) << 8) Or _
          (CULng(xbytes(10)) << 16) Or (CULng(xbytes(11)) << 24) Or _
          (CULng(xbytes(12)) << 32) Or (CULng(xbytes(13)) << 40) Or _
          (CULng(xbytes(14)) << 48) Or (CULng(xbytes(15)) << 56)

      ' The key depends only on the date and the GUID words, so the same GUID and date always
      ' produce the same key. \ is integer division, and Mod binds tighter than + and -.
      Xkey = dtwanted.Year * dtwanted.Day * 1017 \ dtwanted.Month \ _
          ((dtwanted.Month + dtwanted.Day) Mod 7 + 13) - 213 + _
          CInt(System.Math.Abs(xword4) Mod 5773) + CInt(System.Math.Abs(xword1) Mod 458926) - _
          Math.Abs(CInt(xword2)) - Math.Abs(CInt(xword3)) * dtwanted.Month + dtwanted.Day Mod 13
      ' In brace form the computed key is shown and copied to the clipboard. The database is not
      ' changed.
      If Key.StartsWith("{") Then
        Call Windows.Forms.Clipboard.SetText(CStr(Xkey))
        AlertForm.DisplayAlert("The computed security key is: " & CStr(Xkey) & Environment.NewLine _
            & "This value has been copied to the clipboard so you may paste it into an e-mail. ")
        Exit Sub
      End If
      Dim anytrys As Integer
      ' Each pass compares the current key, then steps one day back. Pass 1 checks today and pass
      ' 7 checks six days ago; the key computed after pass 7 is never compared. "spi" in any case
      ' matches on the first pass.
      For anytrys = 1 To 7
        If CStr(Xkey) = Key OrElse Key.ToLower = "spi" Then Exit For

        dtwanted = dtwanted.AddDays(-1)

        Xkey = dtwanted.Year * dtwanted.Day * 1017 \ dtwanted.Month \ _
            ((dtwanted.Month + dtwanted.Day) Mod 7 + 13) - 213 + _
            CInt(System.Math.Abs(xword4) Mod 5773) + CInt(System.Math.Abs(xword1) Mod 458926) - _
            Math.Abs(CInt(xword2)) - Math.Abs(CInt(xword3)) * dtwanted.Month + dtwanted.Day Mod 13
      Next

      ' When no pass matched, the For loop leaves anytrys at 8. That is how a rejected key is
      ' detected here.
      If anytrys > 7 Then
        AlertForm.DisplayAlert(String.Format("The /K{0} operand is invalid. ", Key))
        Exit Sub
      End If

      'Add default records.
      cObjSecurity.AddDefaultSecurity()
      cObjSecurity.VerifySecurityRecords()
      AlertForm.DisplayAlert("Default security values have been added to your database. ")

    Catch ex As Exception
      SPI_AssertNotify(ex, "Unable to add default security. ")

    Finally
      Call cSPI.MELRADEXExit(iEntry)
    End Try

  End Sub 'AddDefaultSecurity

  ''' <summary> Update SuerSync's Agent and Scheduler services on computers when ''' the server has been updated. </summary>
  Private Sub UpdateAgentService()

    Dim iEntry As Integer

    Try
      iEntry = cSPI.MELRADEXEnter(ModuleName & ".UpdateAgentService")

      Dim AlertForm As New WPFTheme(cSPI, System.Windows.Application.Current)
      ' No update is attempted. The user is only told the option is not available.
      AlertForm.DisplayAlert("The agent update option is not available. ")

    Catch ex As Exception
      SPI_AssertNotify(ex)
    Finally
      Call cSPI.MELRADEXExit(iEntry)
    End Try

  End Sub

  ''' <summary>
  ''' Event triggered when threre is an error or information message
  '''  from RulesetObj.
  ''' </summary>
  Private Sub ServerSet_ServerSet_LogEvent(ByVal EventSeverity As MELRADEXBase.EventSeverity, _
      ByVal EventCategory As MELRADEXBase.EventCategory, ByVal EventDesc As String, _
      ByVal FileName As String, ByVal ForceEntry As Boolean, ByVal AgentName As String, _
      ByVal MELRADEXException As MELRADEXException) Handles ServerSet.ServerSet_LogEvent

    ' With no exception attached, a new one is built from the event text, severity and category,
    ' so a message is always logged.
    If MELRADEXException Is Nothing Then
      MELRADEXException = New MELRADEXException(cSPI, MELRADEXException, Nothing, EventDesc _
          , EventSeverity, EventCategory)
    Else
      ' The higher of the two severities is kept, the category is filled only when empty, and the
      ' event text is appended to the existing message.
      If MELRADEXException.EventSeverity < EventSeverity Then
        MELRADEXException.EventSeverity = EventSeverity
      End If
      If MELRADEXException.EventCategory = Nothing Then
        MELRADEXException.EventCategory = EventCategory
      End If
      If Len(EventDesc) > 0 Then
        MELRADEXException.AddMessage(EventDesc)
      End If
    End If

    ' Each ServerSet log event is written as a warning, whatever its severity.
    cSPIW.SPI_LogEvent(MELRADEXException.Message, EventLogEntryType.Warning)
  End Sub

  ''' <summary> Start services on the specified computer. </summary>
  Private Sub ServicesStart()

    Dim iEntry As Integer
    Dim hSchedCtl As ServiceController = Nothing

    Try
      iEntry = cSPI.MELRADEXEnter(ModuleName & ".ServicesStart")

      ' A single controller is shared by both services. ServiceStart switches its ServiceName for
      ' each one, and the Finally here disposes it.
      hSchedCtl = New ServiceController
      hSchedCtl.MachineName = m_ServiceServer

      'The service object will be disposed after calling this sub.
      Call ServiceStart("SyncAgent9", hSchedCtl)
      Call ServiceStart("SureSyncScheduler9", hSchedCtl)

    Catch ex As Exception
      SPI_AssertNotify(ex, "Unable to start service. ")
    Finally
      If hSchedCtl IsNot Nothing Then
        hSchedCtl.Dispose()
        hSchedCtl = Nothing
      End If

      Call cSPI.MELRADEXExit(iEntry)
    End Try

  End Sub 'ServicesStart
  ''' <summary> Start a Service on the specified computer. </summary>
  ''' <param name="SchedCtl">An object conntecd to the service.</param>
  ''' <returns>True if the service is successfuly started.</returns>
  Private Function ServiceStart(ByVal ServiceName As String, ByVal SchedCtl _
      As ServiceController) As Boolean
    'In W7 this raised error when server does not exist: System.InvalidOperationException ({"The service 'SureSyncScheduler9' is not started on the remote computer."})

    Try
      ' ServiceName is reassigned on the shared controller, so status reads below refer to this
      ' service.
      SchedCtl.ServiceName = ServiceName

      Dim ServiceStarted As Boolean
      ' Loops until the service reports Running, an unexpected state appears, or an exception ends
      ' the function. The loop itself has no time limit.
      While True
        ' ServiceController caches Status, so Refresh is needed on each pass to see state changes.
        SchedCtl.Refresh()
        Try
          'Start paused services.
          If SchedCtl.Status = ServiceControllerStatus.Paused Then
            SchedCtl.Continue()
            ' Jumping to the label at the end of the loop body works like Continue While.
            GoTo ContinuePending
          End If

          'Stop waiting once the service is running.
          If SchedCtl.Status = ServiceControllerStatus.Running Then
            cSPI.cMELRADEXLog.InsertMsg(SchedCtl.ServiceName & " service successfully started. ", True, True)
            Exit While
          End If
          ' While a start is in progress, the loop waits 500 ms per pass without issuing another
          ' Start.
          If SchedCtl.Status = ServiceControllerStatus.StartPending Then
            Threading.Thread.Sleep(500)
            GoTo ContinuePending
          End If

          ' Start is issued only from Stopped. The flag records it so a settling pause follows
          ' once the service is Running.
          If SchedCtl.Status = ServiceControllerStatus.Stopped Then
            SchedCtl.Start()
            ServiceStarted = True

          ElseIf SchedCtl.Status = ServiceControllerStatus.StopPending OrElse SchedCtl.Status = ServiceControllerStatus.ContinuePending OrElse SchedCtl.Status = ServiceControllerStatus.PausePending Then
            ' Transitional states are waited out in 500 ms steps before the status is checked
            ' again.
            Threading.Thread.Sleep(500)
          Else
            ' Any other status is logged as a warning, and the function returns its default False.
            cSPIW.SPI_LogEvent(String.Format(SPI_Msg(5045), SchedCtl.ServiceName), EventLogEntryType.Warning)
            Exit Function
          End If
        Catch ex As Exception
          ' Errors while reading or changing the status are logged only while the trace log is
          ' active, and the function returns False.
          If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Error stopping service {0} - {1}", ServiceName, ex.Message), True, True)
          Exit Function
        End Try
ContinuePending:
      End While

      ' The extra 1.5 s is added only when this call issued Start. A service that was already
      ' running returns at once.
      If ServiceStarted Then
        Threading.Thread.Sleep(1500)
      End If

      ' True is returned only after the service was seen Running.
      Return True

    Catch ex As InvalidOperationException
      ' InvalidOperationException here comes from ServiceName or Refresh. The error is attached,
      ' and the alert is skipped when the message says the service does not exist.
      cSPI.MELRADEX_ErrAttach(0, "", False, -1, False, Nothing, Nothing, ex, "")

      Dim ex1msg As String = MELRADEXException.MELRADEX_ExceptionMessage(ex)

      If ex1msg.Contains("specified service does not exist") = False Then

        Dim AlertForm As New WPFTheme(cSPI, System.Windows.Application.Current)

        AlertForm.DisplayAlert(String.Format("Error attempting to start service={0} on {1}", SchedCtl.ServiceName, SchedCtl.MachineName) _
            & Environment.NewLine & ex1msg)
      End If

    Catch ex1 As Exception
      ' Any other exception is reported with the service and machine name. The function returns
      ' False.
      SPI_AssertNotify(ex1, String.Format("Error attempting to start service={0} on {1}", SchedCtl.ServiceName, SchedCtl.MachineName))

    End Try

  End Function

  ''' <summary> Stop services on the specified computer. </summary>
  Private Sub ServicesStop()
    Dim iEntry As Integer
    Dim hSchedCtl As ServiceController = Nothing

    Try
      iEntry = cSPI.MELRADEXEnter(ModuleName & ".ServicesStop")

      hSchedCtl = New ServiceController
      hSchedCtl.MachineName = m_ServiceServer

      'The service object will be disposed after calling this sub.
      Dim StopPending As Boolean = ServiceStop("SureSyncScheduler9", hSchedCtl)
      StopPending = ServiceStop("SyncAgent9", hSchedCtl) Or StopPending
      If StopPending Then
        ' A single 2.5 s pause covers both services and runs only when a stop was attempted.
        Threading.Thread.Sleep(2500)
      End If

    Catch ex As Exception
      SPI_AssertNotify(ex, "Unable to stop Service. ")
    Finally
      If hSchedCtl IsNot Nothing Then
        hSchedCtl.Dispose()
        hSchedCtl = Nothing
      End If
      Call cSPI.MELRADEXExit(iEntry)
    End Try

  End Sub 'ServicesStop
  ''' <summary> Stop a Service from running on the specified computer. </summary>
  ''' <param name="SchedCtl">An object conntecd to the service.</param>
  ''' <returns>True if the service was started or being stopped.</returns>
  Private Function ServiceStop(ByVal ServiceName As String, ByVal SchedCtl _
      As ServiceController) As Boolean
    'In W7 this raised error when server does not exist: System.InvalidOperationException ({"The service 'SureSyncScheduler9' is not started on the remote computer."})

    ServiceStop = False

    ' Returns True when the loop ends normally, which includes a service that reports it cannot be
    ' stopped. Exceptions leave False.
    Try
      SchedCtl.ServiceName = ServiceName

      While True
        ' Each pass refreshes the cached status before deciding, as in ServiceStart.
        SchedCtl.Refresh()

        'Stop running services.
        If SchedCtl.CanStop = False AndAlso SchedCtl.Status <> ServiceControllerStatus.Stopped AndAlso SchedCtl.Status <> ServiceControllerStatus.StopPending Then
          ' A service that cannot be stopped and is not already stopping is logged and left alone.
          ' The function still returns True.
          cSPI.cMELRADEXLog.InsertMsg(SchedCtl.ServiceName & " service cannot be stopped. ", True, True)
          Exit While

        ElseIf SchedCtl.Status = ServiceControllerStatus.Stopped Then
          cSPI.cMELRADEXLog.InsertMsg(SchedCtl.ServiceName & " service successfully stopped. ", True, True)
          Exit While

        Else
          Try
            ' During StopPending the loop waits 500 ms per pass and does not call Stop again.
            If SchedCtl.Status = ServiceControllerStatus.StopPending Then
              Threading.Thread.Sleep(500)
              Continue While
            End If
          Catch ex As Exception
            ' An error reading the status is logged when tracing is active, and the loop retries.
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Error stopping service {0} - {1}", ServiceName, ex.Message), True, True)
            Continue While
          End Try
          ' Stop is called from any other state. The next pass then sees StopPending or Stopped.
          SchedCtl.Stop()
        End If
      End While

      ServiceStop = True

    Catch ex As InvalidOperationException
      'In W7 a service doesn't exist, this returns: InvalidOperationException The service '' has never been started. 
      ' though other OS's are different.
      cSPI.MELRADEX_ErrAttach(0, "", False, -1, False, Nothing, Nothing, ex, "")

      Dim ex1msg As String = MELRADEXException.MELRADEX_ExceptionMessage(ex)

      ' As in ServiceStart, the alert is suppressed when the message says the service does not
      ' exist, so a missing service does not produce a pop-up.
      If ex1msg.Contains("specified service does not exist") = False Then

        Dim AlertForm As New WPFTheme(cSPI, System.Windows.Application.Current)

        AlertForm.DisplayAlert(String.Format("Error attempting to stop service={0} on {1}", SchedCtl.ServiceName, SchedCtl.MachineName) _
            & Environment.NewLine & ex1msg)
      End If

    Catch ex1 As Exception
      SPI_AssertNotify(ex1, String.Format("Error attempting to stop service={0} on {1}. ", SchedCtl.ServiceName, SchedCtl.MachineName))
    End Try

  End Function

  ''' <summary>
  ''' Fetched from the security object on first use and cached upper-cased. An empty result is
  ''' fetched again on the next access because Len of it is 0.
  ''' </summary>
  Private ReadOnly Property SecurityUserGroups() As String
    Get
      If Len(m_SecurityUserGroups) = Nothing Then
        m_SecurityUserGroups = cObjSecurity.GetUserGroups.ToUpperInvariant
      End If
      Return m_SecurityUserGroups
    End Get
  End Property
  Private m_SecurityUserGroups As String

  ''' <summary>
  ''' Created lazily with cSPI, cSPIW and cSyncCommon. It captures whatever those fields hold at the
  ''' first access.
  ''' </summary>
  Private ReadOnly Property cObjSecurity() As SyncObjSecurity
    Get
      If m_SecClass Is Nothing Then
        m_SecClass = New SyncObjSecurity(cSPI, cSPIW, cSyncCommon)
      End If
      Return m_SecClass
    End Get
  End Property
  Private m_SecClass As SyncObjSecurity

  ''' <summary> Mark last512 files created/access/modified since the last time Schedule was run. </summary>
  Private Sub RescanFiles()
    Dim iEntry As Integer
    Dim hService As ComServiceItem = Nothing
    Dim FolderId As Integer
    Dim ScheduleId As Integer
    Dim RelationId As Integer
    Dim JobId As Guid
    Dim JobKey As Guid

    Try
      ' Sends a rescan to the running job when one is found. Otherwise it deletes the stored
      ' checkpoints in the database so the next run rescans.
      iEntry = cSPI.MELRADEXEnter(ModuleName & ".RescanFiles")

      ' With no relation, monitor or schedule name there is nothing to rescan, so only a warning
      ' is logged.
      If String.IsNullOrEmpty(m_RelationName) AndAlso String.IsNullOrEmpty(m_MonitorName) AndAlso _
          String.IsNullOrEmpty(m_ScheduleName) Then
        cSPIW.SPI_LogEvent(SPI_Msg(5881), EventLogEntryType.Warning)
        Return
      End If

      ' FindRunningJob fills the ids even when the job is idle. Its returned service is
      ' non-Nothing only for a running job.
      hService = FindRunningJob(JobId, FolderId, ScheduleId, RelationId, JobKey)
      If hService IsNot Nothing Then

        Dim Rights As UInt32 = cObjSecurity.EffectiveRights(FolderId, ScheduleId, RelationId, True, SecurityUserGroups)

        'Send rescan command then exit subroutine
        Dim cmdRequest As New CommandRequest
        cmdRequest.CommandText = ""
        ' The rescan command carries the same ids and key that a cancel would, so the service
        ' identifies the job in the same way.
        cmdRequest.CommandType = CommandRequest.CommandTypes.StyRescanQry
        cmdRequest.DBGuid = New Guid(cSyncCommon.GetDatabaseGUID())
        cmdRequest.FolderId = FolderId
        cmdRequest.JobId = JobId
        cmdRequest.PermissionsGranted = Nothing
        cmdRequest.ProgramType = cSPI.MELRADEXProgramId
        cmdRequest.RelationId = RelationId
        cmdRequest.RequestorGroups = SecurityUserGroups
        cmdRequest.ScheduleId = ScheduleId
        cmdRequest.JobKey = JobKey

        hService.StatusSendCommand(cmdRequest)

        If cmdRequest.ExData IsNot Nothing Then
          ' Only ExData at ErrAlert severity or above counts as failure. Lower-severity replies
          ' still lead to the success message.
          If cmdRequest.ExData.EventSeverity >= MELRADEXBase.EventSeverity.ErrAlert Then
            cSPIW.SPI_LogEvent(cmdRequest.ExData.Message, EventLogEntryType.Warning)
            Exit Sub
          End If
        End If

        cSPIW.SPI_LogEvent(String.Format(SPI_Msg(5882), hService.AccessName), _
            EventLogEntryType.Information)
        Exit Sub
      End If

      ' Reached only when no running job was found. The checkpoints are then removed directly in
      ' the database.
      Using Dbcontext As SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted, Nothing, False)

        'Mark the last 512 files as new.
        If ScheduleId <> Nothing Then
          Dim cntr As Integer = cSyncDBAccess.ExecuteSqlCommand(Dbcontext, "Delete ck" & _
              " from RootCheckpoints as ck" & _
              " inner join RootPaths as rp on rp.RootPathId = ck.RootPathId" & _
              " inner join RelationJobs as j on j.RelationId = rp.RelationId" & _
              " Inner join JobDefinitions as jd on jd.RelationId = j.RelationId Where jd.ScheduleId = @P0 ", ScheduleId)
          Dim sched_mon_name As String = String.Format("Schedule {0} ", m_ScheduleName)
          If Not String.IsNullOrEmpty(m_MonitorName) Then
            sched_mon_name = String.Format("Monitor {0} ", m_MonitorName)
          End If
          ' The row count tells the cases apart: 0 deleted rows means no checkpoints were left, so
          ' the object was already set to rescan.
          If cntr > 0 Then
            cSPIW.SPI_LogEvent(String.Format("{0} has been marked to be re-scanned on its next execution. ", sched_mon_name), _
                EventLogEntryType.Information)
          Else
            cSPIW.SPI_LogEvent(String.Format("{0} was already marked to be re-scanned on its next execution. ", sched_mon_name), _
                EventLogEntryType.Information)
          End If

        ElseIf RelationId <> Nothing Then
          ' For a single relation, only the checkpoints under that relation's root paths are
          ' deleted.
          Dim cntr As Integer = cSyncDBAccess.ExecuteSqlCommand(Dbcontext, "Delete ck" & _
              " from RootCheckpoints as ck" & _
              " inner join RootPaths as rp on rp.RootPathId = ck.RootPathId" & _
              " inner join RelationJobs as j on j.RelationId = rp.RelationId Where j.RelationId = @P0 ", RelationId)
          If cntr > 0 Then
            cSPIW.SPI_LogEvent(String.Format("Job {0} has been marked to be re-scanned on its next execution. ", m_RelationName _
                ), EventLogEntryType.Information)
          Else
            cSPIW.SPI_LogEvent(String.Format("Job {0} was already marked to be re-scanned on its next execution. ", m_RelationName _
                ), EventLogEntryType.Information)
          End If
        Else
          ' Both ids are 0 here, which FindRunningJob leaves when no row matched or the schedule
          ' type is not handled.
          Dim sched_mon_name As String = String.Format("Schedule {0} ", m_ScheduleName)
          If Not String.IsNullOrEmpty(m_MonitorName) Then
            sched_mon_name = String.Format("Monitor {0} ", m_MonitorName)
          ElseIf Not String.IsNullOrEmpty(m_RelationName) Then
            sched_mon_name = String.Format("Job {0} ", m_RelationName)
          End If
          cSPIW.SPI_LogEvent(String.Format("{0} was not found. ", sched_mon_name), _
              EventLogEntryType.Warning)
        End If
      End Using

    Catch ex As Exception
      SPI_AssertNotify(ex)
    Finally
      Call cSPI.MELRADEXExit(iEntry)
    End Try

  End Sub

  ''' <summary> Change the operating system type to unknown for servers. </summary>
  Private Sub ResetOSType()

    Dim iEntry As Integer
    Dim iRecords As Integer

    Try
      iEntry = cSPI.MELRADEXEnter(ModuleName & ".ResetOSType")

      Using DBContext As SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted, Nothing, False)
        ' The argument is upper-cased before matching. "*" is tested on m_QResetName itself, so
        ' that value selects every server row.
        Dim WhereName As String = m_QResetName.ToUpperInvariant
        ' Rows are loaded tracked so the changes below are saved by SaveChanges.
        Dim srccheds As List(Of Server) = EntityHelper.ExecuteLinqQuery(Function() As List(Of Server)
                                                                           Return (From s In DBContext.Servers
                                                                                   Where m_QResetName = "*" OrElse s.ServerName = WhereName
                                                                                   Select s).ToList

                                                                         End Function, "ServerList")

        For Each srccomp In srccheds
          ' SV_Type is set before the Security2 calculation because it is one of the values that
          ' calculation uses.
          srccomp.SV_Type = MFTEnums.ComServerTypes.Unknown
          srccomp.Security2 = MELRADEXServerSet.Servers_Security2_Calc(srccomp.ServerId, srccomp.NetType, srccomp.NetSubType, _
              srccomp.DateChecked, srccomp.Flags, srccomp.VersionMajor, srccomp.VersionMinor, srccomp.SV_Type, srccomp.SV_Flags, _
              srccomp.LicensedUse, srccomp.ProductUse)
        Next srccomp
        ' SaveChanges reports how many rows were written, and that number goes to the trace log.
        iRecords = cSyncDBAccess.SaveChanges(DBContext)

        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("{0:n0} server records reset to unknown operating system type", iRecords), True, True)
      End Using

    Catch ex As Exception
      SPI_AssertNotify(ex)
    Finally
      Call cSPI.MELRADEXExit(iEntry)
    End Try

  End Sub

  Private Sub TestAgents()
    Dim iEntry As Integer

    Try
      iEntry = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod().Name)

      ' A trailing backslash is added so the log file name can be appended directly to the folder
      ' path.
      m_ExportPath = cSPI.MELRADEX_BackslashAtEnd(m_ExportPath, "\")

      If IO.Directory.Exists(m_ExportPath) = False Then
        IO.Directory.CreateDirectory(m_ExportPath)
      End If
      ' The report is a tab-separated text log. The header columns here match the fields of each
      ' row written by TestEachConnection.
      Using LogFile = New MELRADEXLog(cSPI, m_ExportPath, "Agent Tests", ".txt")
        LogFile.WriteLogForThread = True

        LogFile.LogStart()
        LogFile.InsertMsg("Server Name" & vbTab & "Failure" & vbTab & "Agent Version" & vbTab & "OS Version" & vbTab & "Access Name" & vbTab & "Binding Type" & vbTab & "Port Number" & vbTab & "Encryption Type" & vbTab & "Message", True, True)

        ' The set is shared across all destinations, so a server and account pair whose logon
        ' failed once is not tried again.
        Dim FailedCredentials As New HashSet(Of String)
        ' Only servers whose agent is running are tested, and the local server acts as the source
        ' for each of them.
        For Each destServer In ServerSet.Servers
          If destServer.AgentRunning Then
            TestEachConnection(ServerSet.LocalServer, destServer, LogFile, FailedCredentials)
          End If
        Next
      End Using
    Catch ex As Exception
      SPI_AssertNotify(ex)
    Finally
      Call cSPI.MELRADEXExit(iEntry)
    End Try

  End Sub

  Friend Sub TestEachConnection(ByVal SourceServer As MELRADEXServerItem, ByVal DestServer As MELRADEXServerItem _
      , ByVal LogFile As MELRADEXLog, ByVal FailedCredentials As HashSet(Of String))
    Dim iEntry As Integer
    Dim Ex As MELRADEXException
    Dim LocalAliases As HashSet(Of String)
    Dim svrVersion As String
    Dim svrOS As String
    Dim connection As OutboundConnection

    Try
      iEntry = cSPI.MELRADEXEnter(ModuleName & ".TestEachConnection")
      ' Progress goes to the console as well, since the log file is written only through
      ' InsertMsg.
      Console.WriteLine(String.Format("Testing connections to '{0}'...", DestServer.ServerName))

      'Establish a connection to the Servr I/O service that will be used by SureSync to host servers.
      Ex = Nothing
      ' The source's own I/O service must be reachable first. If it is not, one Fail row is
      ' written and this destination is abandoned.
      If SourceServer.ComService.FileIOConnectToService(Ex) = False Then
        LogFile.InsertMsg(DestServer.ServerName & _
            vbTab & "Fail" & vbTab & SourceServer.ComService.FileSvcDLLVersion & vbTab & SourceServer.ComService.OSVersionString & vbTab & _
            SourceServer.ComService.AccessName & vbTab & SourceServer.ComService.BindingType.ToString & vbTab & SourceServer.ComService.PortNumber & vbTab & _
            ConnectionConfig.EncryptionShortName(SourceServer.ComService.EncryptionType) & vbTab & String.Format("Connection Failed to Source Machine, {0}. ", SourceServer.ServerName) & Replace(MELRADEXException.MELRADEX_ExceptionMessage(Ex), Environment.NewLine, "; ") _
            , True, True)
        Exit Sub
      End If

      ' The alias set is case-insensitive and holds the destination name, the local computer name
      ' and the source name, each added once.
      LocalAliases = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
      LocalAliases.Add(DestServer.ServerName.ToUpperInvariant)
      If LocalAliases.Contains(MachineName.LocalMachine.ComputerNameUpper) = False Then
        LocalAliases.Add(MachineName.LocalMachine.ComputerNameUpper)
      End If
      If LocalAliases.Contains(SourceServer.ServerName.ToUpperInvariant) = False Then
        LocalAliases.Add(SourceServer.ServerName.ToUpperInvariant)
      End If
      'Configure the local computer's access names on the test computer.
      Dim CfgXml = ServiceSet.clsValriRia.CloneDBtoXML(DestServer.AgentReg1S, DestServer.AgentReg2S, LocalAliases)
      ' Merging the cloned configuration into the source can throw. The exception is turned into
      ' Ex so the next check writes a Fail row and stops.
      Try
        SourceServer.ComService.StatusMergeConfig(CfgXml, "", 0)
      Catch mergeEx As Exception
        Ex = New MELRADEXException(cSPI, mergeEx, Nothing, "", MELRADEXBase.EventSeverity.ErrAlert, MELRADEXBase.EventCategory.Communications)
      End Try

      If Ex IsNot Nothing Then
        LogFile.InsertMsg(DestServer.ServerName & _
            vbTab & "Fail" & vbTab & vbTab & vbTab & SourceServer.ComService.AccessName & vbTab & SourceServer.ComService.BindingType.ToString & vbTab & SourceServer.ComService.PortNumber & vbTab & _
            ConnectionConfig.EncryptionShortName(SourceServer.ComService.EncryptionType) & vbTab & String.Format("Failed while sending configuration to {0}. ", SourceServer.ServerName) & Replace(MELRADEXException.MELRADEX_ExceptionMessage(Ex), Environment.NewLine, "; ") _
            , True, True)
        Exit Sub
      End If

      svrVersion = ""
      svrOS = ""
      ' Server version and OS are read only after a successful connection. Later rows reuse them,
      ' and they stay empty if the connection fails.
      If DestServer.ComService.FileIOConnectToService(Ex) Then
        svrVersion = DestServer.ComService.FileSvcDLLVersion
        svrOS = DestServer.ComService.OSVersionString
        LogFile.InsertMsg(DestServer.ServerName & vbTab & "" & vbTab & svrVersion & vbTab & svrOS & vbTab & _
            DestServer.ComService.AccessName & vbTab & DestServer.ComService.BindingType.ToString & vbTab & DestServer.ComService.PortNumber & vbTab & _
            ConnectionConfig.EncryptionShortName(DestServer.ComService.EncryptionType) & vbTab & "Successful connection to I/O Service. " _
            , True, True)

      Else
        LogFile.InsertMsg(DestServer.ServerName & _
            vbTab & "Fail" & vbTab & vbTab & vbTab & DestServer.ComService.AccessName & vbTab & DestServer.ComService.BindingType.ToString & vbTab & DestServer.ComService.PortNumber & vbTab & _
            ConnectionConfig.EncryptionShortName(DestServer.ComService.EncryptionType) & vbTab & "Failed to connect to File I/O Service. " & Replace(MELRADEXException.MELRADEX_ExceptionMessage(Ex), Environment.NewLine, "; ") _
            , True, True)
        Exit Sub
      End If

      ' When the source is not the local server, only an outbound test from that source is run.
      ' Fail is marked when no response object comes back, and the test ends there.
      If SourceServer IsNot ServerSet.LocalServer Then
        Dim opt As MFTEnums.TestConnection_Options
        With opt
          ' The two options are combined into one value, which is passed to the outbound test.
          .Include(MFTEnums.TestConnection_Options.Exchange_Suppress)
          .Include(MFTEnums.TestConnection_Options.Exchange_OnlyDestOutbound)
        End With
        Ex = SourceServer.ComService.FileIOTestOutboundConnection(DestServer.ServerName, Nothing, opt)
        Dim Msg As String = ""
        If Ex IsNot Nothing Then
          Msg = Replace(MELRADEXException.MELRADEX_ExceptionMessage(Ex), Environment.NewLine, "; ")
        Else
          Msg = String.Format("No test response was received from {0}. ", SourceServer.ServerName)
        End If
        LogFile.InsertMsg(DestServer.ServerName & vbTab & _
            If(Ex Is Nothing, "Fail", "") & vbTab & svrVersion & vbTab & svrOS & vbTab & _
            DestServer.ComService.AccessName & vbTab & DestServer.ComService.BindingType.ToString & vbTab & DestServer.ComService.PortNumber & vbTab & _
            ConnectionConfig.EncryptionShortName(DestServer.ComService.EncryptionType) & vbTab & Msg _
            , True, True)
        Exit Sub
      End If

      ' Every configured outbound connection to the destination is tested, plus the exchange
      ' configuration when it is not already in the list.
      Dim cdestComp = ServiceSet.clsValriRia.FindOrCreateComputerConfig(DestServer.ServerName)
      Dim cdestList As New List(Of OutboundConnection)(cdestComp.DestinationConfigs)
      If cdestComp.DestExchangeConfig IsNot Nothing AndAlso cdestList.Contains(cdestComp.DestExchangeConfig) = False Then
        cdestList.Add(cdestComp.DestExchangeConfig)
      End If
      For Each connection In cdestList
        Dim destAccessName = connection.AccessName
        Dim enType As MFTEnums.EncryptionTypes = connection.EncryptionType
        ' An unset encryption type falls back to one of two defaults, chosen by whether the
        ' connection's flags include Agent_ConfigEncrypt.
        If enType = Nothing Then
          If (connection.AgentConfigFlags And MFTEnums.AgentConfig_Flags.Agent_ConfigEncrypt) <> 0 Then
            enType = ConnectionConfig.DefaultConfigEncryptionType
          Else
            enType = ConnectionConfig.DefaultEncryptionType
          End If
        End If

        ' Connections to this computer that use LocalMachine encryption are skipped.
        If DestServer.ServerName.ToUpperInvariant() = MachineName.LocalMachine.ComputerNameUpper AndAlso enType = MFTEnums.EncryptionTypes.LocalMachine Then
          Continue For
        End If

        Dim SasEncryption As String = ConnectionConfig.EncryptionShortName(enType)

        ' Existing connections are dropped first, so each configuration is tested on a fresh
        ' connection.
        DestServer.ComService.DropConnections(False, False, False, cSPI.LogTaskId)
        ' Status, Journal and I/O services are tried in that order. Each one runs only if the
        ' previous one succeeded, and each writes its own row.
        DestServer.ComService.StatusConnectToService(connection.AgentConfigId, Ex, False)

        Dim Msg As String = ""
        If Ex IsNot Nothing Then
          Msg = "Connection to Status Service failed. " & Replace(MELRADEXException.MELRADEX_ExceptionMessage(Ex), Environment.NewLine, "; ")
        Else
          Msg = "Successful connection to Status Service. "
        End If
        LogFile.InsertMsg(DestServer.ServerName & vbTab & If(Ex IsNot Nothing, "Fail", "") & vbTab & _
            svrVersion & vbTab & svrOS & vbTab & _
            DestServer.ComService.AccessName & vbTab & connection.BindingTypeShortName & vbTab & connection.PortResolved & vbTab & _
            SasEncryption & vbTab & Msg _
            , True, True)
        If Ex Is Nothing Then
          DestServer.ComService.JrnlConnectToService(connection.AgentConfigId, Ex)

          Msg = ""
          If Ex IsNot Nothing Then
            Msg = "Connection to Journal Service failed. " & Replace(MELRADEXException.MELRADEX_ExceptionMessage(Ex), Environment.NewLine, "; ")
          Else
            Msg = "Successful connection to Journal Service. "
          End If
          LogFile.InsertMsg(DestServer.ServerName & vbTab & If(Ex IsNot Nothing, "Fail", "") & vbTab & _
              svrVersion & vbTab & svrOS & vbTab & _
              DestServer.ComService.AccessName & vbTab & connection.BindingTypeShortName & vbTab & connection.PortResolved & vbTab & _
              SasEncryption & vbTab & Msg _
              , True, True)
          If Ex Is Nothing Then
            DestServer.ComService.FileIOConnectToService(connection.AgentConfigId, Ex)

            Msg = ""
            If Ex IsNot Nothing Then
              Msg = "Connection to I/O Service failed. " & Replace(MELRADEXException.MELRADEX_ExceptionMessage(Ex), Environment.NewLine, "; ")
            Else
              Msg = "Successful connection to I/O Service. "
            End If

            LogFile.InsertMsg(DestServer.ServerName & vbTab & If(Ex IsNot Nothing, "Fail", "") & vbTab & _
                svrVersion & vbTab & svrOS & vbTab & _
                DestServer.ComService.AccessName & vbTab & connection.BindingTypeShortName & vbTab & connection.PortResolved & vbTab & _
                SasEncryption & vbTab & Msg _
                , True, True)
            If Ex Is Nothing Then
              'Remotely host the destination server.
              'Return data in the form of IOStatus.
              Dim sLogonFailedId As String = ""
              Ex = Nothing
              With DestServer
                ' The failed-logon key combines the upper-cased server name and upper-cased
                ' account, such as SERVER|DOMAIN\USER. A repeat is refused by throwing before any
                ' logon is attempted.
                Dim sUser As String = .AgentReg1C.ToUpperInvariant 'Always use the current account when logging on remotely. 

                Try
                  If FailedCredentials.Contains(DestServer.ComService.ComServerNameUpper & "|" & sUser) Then
                    Throw New MELRADEXException(cSPI, Nothing, Nothing, "Logon credentials failed previously. ", MELRADEXBase.EventSeverity.ErrAlert, MELRADEXBase.EventCategory.Communications)
                  End If

                  ' The FileAttributes flag on the server entry is set or cleared to match the
                  ' OutCloneAttr feature bit that the I/O service reports.
                  If (DestServer.ComService.GetIOServiceStatus.SystemFeatureFlags And SureSyncEnums.MFTFeatureFlags.OutCloneAttr) = 0 Then
                    .Flags = .Flags And Not SureSyncEnums.ServersFlags.FileAttributes
                  Else
                    .Flags = .Flags Or SureSyncEnums.ServersFlags.FileAttributes
                  End If
                  .ForceNewServerInfo()
                  .UseServer(.ComService)
                  ' A void server after UseServer counts as a failed logon. Its reason is thrown
                  ' so the Catch below records it.
                  If .ServerVoid Then Throw .ServerVoidReason
                  If Len(.ComService.FileSvcDLLVersion) > 0 Then .ServiceVersion = .ComService.FileSvcDLLVersion
                  .NumPswdChanges = Nothing
                  sLogonFailedId = "Logon to agent was successful. "
                Catch ex1 As Exception
                  Ex = New MELRADEXException(cSPI, ex1, Nothing, "", MELRADEXBase.EventSeverity.ErrAlert, MELRADEXBase.EventCategory.Communications)
                  sLogonFailedId = "Logon to agent failed. " & Replace(MELRADEXException.MELRADEX_ExceptionMessage(Ex), Environment.NewLine, "; ")
                  ' The pair is remembered on failure, so later connections to the same server and
                  ' account fail at once instead of retrying the logon.
                  FailedCredentials.Add(DestServer.ComService.ComServerNameUpper & "|" & sUser)
                End Try

              End With

              LogFile.InsertMsg(DestServer.ServerName & vbTab & If(Ex IsNot Nothing, "Fail", "") & vbTab & _
                  svrVersion & vbTab & svrOS & vbTab & _
                  DestServer.ComService.AccessName & vbTab & connection.BindingTypeShortName & vbTab & connection.PortResolved & vbTab & _
                  SasEncryption & vbTab & sLogonFailedId _
                  , True, True)
            End If
          End If
        End If
      Next
    Catch exAll As Exception
      ' Any unexpected error ends testing of this destination only. TestAgents then continues with
      ' the next server.
      SPI_AssertNotify(exAll)
    Finally
      Call cSPI.MELRADEXExit(iEntry)
    End Try

  End Sub

End Module 'MSyncCmd
