#Region "Imports"
Imports System.Threading
Imports SyncCommonLib
Imports ZendaTec
Imports ElvaVo
Imports ElvaVo.SureSyncEnums
Imports SyncSQLDBLib
Imports System.IO
Imports ValriRiaLib
Imports System.Text
Imports SPILicenseLib
Imports System.Data.SqlClient
Imports SPIComServiceSetLib
Imports SPIComServiceSetLib.ComServiceSet.PackageType
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports SyncLicenseLib
Imports GalbeTec
Imports SyncObjSecurityLib
Imports SPIComServiceSetLib.ComServiceSet
Imports WelreRix
Imports System.Data.Entity
Imports System.Text.RegularExpressions
Imports SPIComServiceSetLib.ComServiceSet.JobEventFlags
Imports ZendaTec.StatusPackage
Imports SPIComServiceSetLib.ComServiceSet.StatusFlags
Imports SPIComServiceSetLib.ComServiceSet.ActionFlags
Imports SPIStdBaseWLib
Imports LandaRia
Imports SPIComServiceSetLib.MELRADEXComServiceSet
Imports ZendaTec.PublisherInfo
#End Region

Partial Public Class Scheduler

#Region "     RunJob"


	''' <summary>
	''' Returns True when the waiting list needs to be checked again; a run started here returns
	''' False.
	''' </summary>
	Private Function ProcessMissedJobs(ByVal optMissedJob As JobMissedOptions, ByVal OptMissedJobMax As TimeSpan, ByVal NextExecutionUTC As Date, ByVal ScheduleItem As Schedule) As Boolean

		ProcessMissedJobs = False
		Dim Ent As Integer = cSPI.MELRADEXEnter("Scheduler.ProcessMissedJobs")
		Try

			Select Case optMissedJob
				Case JobMissedOptions.Skip
					' Job or Package execution was skipped from begin missed.
					ScheduleWasMissed(ScheduleItem)
					' The next run time is only pulled in when the schedule is Waiting after
					' ScheduleWasMissed.
					If ScheduleItem.Status = ScheduleStatus_Waiting Then
						SetNextRunTime(ScheduleItem.NextExecution.ToUniversalTime, True, ScheduleItem)
					End If

					' Something must have changed for the scheduled waiting list to qualify.
					ProcessMissedJobs = True

				Case JobMissedOptions.RunASAP
					' Job was not started as scheduled, so run it now.
					RunJob(ScheduleItem)

				Case JobMissedOptions.RunWithinMax
					' have we exceeded our max time difference?
					If (DateTime.UtcNow.Subtract(NextExecutionUTC) > OptMissedJobMax) Then
						' yes, do not run it
						ScheduleWasMissed(ScheduleItem)
						If ScheduleItem.Status = ScheduleStatus_Waiting Then
							SetNextRunTime(ScheduleItem.NextExecution.ToUniversalTime, True, ScheduleItem)
							' Unlike Skip, this branch returns True only when the schedule is back
							' in Waiting.
							ProcessMissedJobs = True
						End If
					Else
						' no, start the job now
						RunJob(ScheduleItem)
					End If

			End Select

		Catch ex As Exception

			cSyncCommon.DebugNotify(ex)
		Finally
			cSPI.MELRADEXExit(Ent)
		End Try

	End Function

	Private Function RunJob(ByVal ScheduleItem As Schedule, Optional ByVal ResetBusyJobs As Boolean = False) As Boolean

		'============================================================================
		' Description.: This routine starts the Job Package process for the
		'				given schedule
		' Parameters..: ScheduleItem - the schedule to start
		'				ResetBusyJobs - True to reset busy jobs of the schedule first
		' Results.....: True if the Job Package process was started
		'============================================================================
		RunJob = False
		Dim Ent As Integer
		Dim dt As Schedule = ScheduleItem
		Try

			Ent = cSPI.MELRADEXEnter("Scheduler.RunJob")

			' Has this schedule id has from the schedules table been processed yet, skip.
			SyncLock m_StartedSchedules
				' This is the in-process guard against a second start; the database claim below
				' guards against other machines.
				If m_StartedSchedules.ContainsKey(dt.ScheduleId) Then
					cSPI.cMELRADEXLog.InsertMsg("Job Package start skipped because Job Package was recently started. ", True)
					Exit Try
				End If
			End SyncLock

			' Mark the item as in use - with update optimistic concurrency, and other machine may try and update this with stale values at the same time.
			' if the update fails, then the values where changed and this will cause the update to fail.
			' also set the scheduler used, and the last started time to ensure no other machine would start this as well.
			' this removes a potential deadlock situation created by detaching the schedule item and attempting to update it. by using a direct sql, no information is changed,
			' it is locked, an update to it is attempted, and as outcome the item is either ok to start, or the update failed because it was changed by another scheduler - in which case
			' this scheduler will backout.
			Using sdb = cSyncDBAccess.CreateDBContext
				' The Where clause includes the SchedulerUsed value read earlier, so the claim
				' only succeeds if no other scheduler has changed it since; zero rows means
				' another machine got there first and this one backs out before starting a
				' process.
				If cSyncDBAccess.ExecuteSqlCommand(sdb, "Update Schedules Set LastStarted=@P0, SchedulerUsed=@P1 Where ScheduleId=@P2 and SchedulerUsed=@P3 ", DateTime.UtcNow, MachineName.LocalMachine.ComputerNameUpper, dt.ScheduleId, dt.SchedulerUsed) = 0 Then
					cSPI.cMELRADEXLog.InsertMsg("Job Package start skipped because Job Package was recently started on another machine. ", True)
					Exit Try
				End If

				' reset any jobs for this schedule
				If ResetBusyJobs Then
					' Only jobs of this schedule that hold a busy process id and have bit 524288
					' clear are reset.
					Dim ReleaseJobs = (From j In sdb.RelationJobs Join jd In sdb.JobDefinitions On j.RelationId Equals jd.RelationId _
									  Where jd.ScheduleId = dt.ScheduleId _
									  AndAlso j.BusyProcessId <> 0 _
									  AndAlso (j.Flags And 524288) = 0 _
									  Select j.RelationId).ToList

					Dim busy As New SyncCommonLib.MELRADEXSyncBusy(cSyncCommon)
					Dim rId As Integer
					For Each rId In ReleaseJobs
						busy.JobResetBusy(rId, sdb)
					Next
				End If

				' instead of detaching the record, we need to retrieve the fresh one and update it in this context. So we must sync it with the current values
				dt.LastStarted = DateTime.UtcNow
				dt.SchedulerUsed = SPIStdBaseWLib.MachineName.LocalMachine.ComputerNameUpper

			End Using

			' Set up process execution for the package file
			' Set up command line parameters for the process, SureSyncScheduler is now accepting a text string of parameters.
			' Append the command line for logging to file.
			Dim sb As New StringBuilder
			' Embedded quotes are doubled so each value stays one quoted argument on the command
			' line.
			sb.Append("/Q" & " /C""" & Replace(MachineName.LocalMachine.ComputerName, """", """""") & """")
			If dt.ScheduleType = ScheduleType.Task Then
				sb.Append(" /S""")
			Else
				sb.Append(" /M""")
			End If
			sb.Append(Replace(dt.ScheduleName, """", """"""))
			sb.Append("""")
			sb.Append(" /U""" & Replace(Environment.UserDomainName & "\" & Environment.UserName, """", """""") & """")
			sb.AppendFormat(" /I""{0}"" /H""{1}"" /D""{2}"" ", Replace(cSyncDBAccess.SQLServerName, """", """"""), Replace(cSyncDBAccess.SQLFailoverPartner, """", """"""), Replace(cSyncDBAccess.SQLDatabaseName, """", """"""))
			If Not String.IsNullOrEmpty(cSyncDBAccess.Register1) Then
				sb.AppendFormat(" /$""{0}"" ", Replace(cSyncDBAccess.Register1, """", """"""))
			End If
			If Not String.IsNullOrEmpty(cSyncDBAccess.Register2) Then
				sb.AppendFormat(" /#""{0}"" ", Replace(cSyncDBAccess.Register2, """", """"""))
			End If

			Dim sFile As String = SPICommonSource.AppPath
			sFile = sFile & "SyncFiles.exe "

			If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Starting Job Package: " & sFile & sb.ToString, True)
			Dim P As Process = Process.Start(New System.Diagnostics.ProcessStartInfo(Trim(sFile), sb.ToString))

			' A failed start and any exception both go to RescheduleOrHold, even after the row has
			' been claimed.
			If P Is Nothing Then
				' something went wrong
				RescheduleOrHold(dt)
				Exit Try
			End If

			' Only a process still running is recorded, so a process that exits at once leaves the
			' schedule free to be started on the next pass.
			If Not P.HasExited Then
				SyncLock m_StartedSchedules
					If Not m_StartedSchedules.ContainsKey(dt.ScheduleId) Then m_StartedSchedules.Add(dt.ScheduleId, P.Id)
				End SyncLock
			End If
			P.Dispose()

			' adjust m_AllowedSchedules to reflect if the schedule processed was a task or monitor schedule
			If dt.ScheduleType = ScheduleType.Monitor Then
				m_AllowedMonitors -= 1
			Else
				m_AllowedSchedules -= 1
			End If


			RunJob = True

			' Publish the information to all the status holders.
			PublishScheduleStatus(dt.ScheduleId, False, 0, 0)

		Catch ex As Exception

			cSyncCommon.DebugNotify(ex)
			RescheduleOrHold(dt)
		Finally
			cSPI.MELRADEXExit(Ent)
		End Try

	End Function

#End Region

	' Control variables.

#Region "   Schedules"

	''' <summary>
	''' Returns unclaimed task and monitor schedules ordered by type and id, or Nothing on any
	''' error, so callers must check for Nothing rather than an empty list.
	''' </summary>
	Private Function GetSchedulesList() As List(Of Schedule)

		Dim List As List(Of Schedule) = Nothing

		Dim Ent As Integer

		Try
			Ent = cSPI.MELRADEXEnter("Scheduler.GetSchedulesList")

			Using sdb = cSyncDBAccess.CreateDBContext

				Dim LastScheduleCheckUTC As Date = DateTime.Now.AddMinutes(60)
				' Only rows with an empty SchedulerUsed are taken, so a schedule claimed by any
				' machine is left out; monitors are also left out while SchedulerLocked is set.
				List = EntityHelper.ExecuteLinqQuery(Function() (From s In sdb.Schedules _
															 Where (s.ScheduleType = ScheduleType.Task _
															 AndAlso s.NextExecution <= LastScheduleCheckUTC _
															 AndAlso s.Status <> ScheduleStatus_Busy _
															 AndAlso (s.Flags And ScheduleFlags.HoldJobEvents) = 0 _
															 AndAlso s.Status <> ScheduleStatus_NoJob _
															 AndAlso s.SchedulerUsed = "") _
																 Or (s.ScheduleType = ScheduleType.Monitor _
															 AndAlso s.NextExecution <= LastScheduleCheckUTC _
															 AndAlso s.Status <> ScheduleStatus_Busy _
															 AndAlso (s.Flags And ScheduleFlags.SchedulerLocked) = 0 _
															AndAlso (s.Flags And ScheduleFlags.HoldJobEvents) = 0 _
															 AndAlso s.Status <> ScheduleStatus_NoJob _
															 AndAlso s.SchedulerUsed = "") _
													  Order By s.ScheduleType, s.ScheduleId Select s).ToList, "SchedulesList")

				' Debug code!!
				If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("{0:n0} Schedule records will be processed. ", List.Count), True)

				' add up the remotetolocal values
				Dim rmtval = (From s In sdb.Schedules Where s.ScheduleType = ScheduleType.Remote Select New With {.RmtJobKey = s.JobKey, .ScheduleId = s.ScheduleId, .ExecId = s.ExecId, .LastStarted = s.LastStarted}).ToList

				Dim NewRemoteToLocalValues As New Dictionary(Of Guid, RemoteJobInfo)
				For Each row In rmtval
					Dim UpdatedRemoteJobInfo As New RemoteJobInfo
					UpdatedRemoteJobInfo.LastJobStartTime = row.LastStarted
					UpdatedRemoteJobInfo.LocalExecId = row.ExecId
					UpdatedRemoteJobInfo.LocalScheduleId = row.ScheduleId
					' Add throws on a repeated JobKey, which drops into the Catch and returns
					' Nothing.
					NewRemoteToLocalValues.Add(row.RmtJobKey, UpdatedRemoteJobInfo)
				Next

				' Are there any changes between the new and the existing information?
				Dim bChanged As Boolean

				' Is there a quick way to capture the case where the can't both have the same list 
				bChanged = m_RemoteToLocalValues.Count <> NewRemoteToLocalValues.Count

				' With equal counts, every new key being present means both key sets are the same,
				' so only the field values remain to compare.
				If Not bChanged Then
					For Each row In NewRemoteToLocalValues
						If Not m_RemoteToLocalValues.ContainsKey(row.Key) Then
							bChanged = True
							Exit For
						End If

						If row.Value.LocalScheduleId <> m_RemoteToLocalValues(row.Key).LocalScheduleId OrElse row.Value.LocalExecId <> m_RemoteToLocalValues(row.Key).LocalExecId OrElse row.Value.LastJobStartTime <> m_RemoteToLocalValues(row.Key).LastJobStartTime Then
							bChanged = True
							Exit For
						End If
					Next
				End If

				If bChanged Then
					' The stored values are replaced before publishing, so a set that is not
					' published is not sent again until the values change once more.
					m_RemoteToLocalValues = NewRemoteToLocalValues
					PublishRemoteToLocalValues()
				End If

			End Using

		Catch ex As Exception

			SPI_AssertNotify(ex, "Error filling Schedules Table. ")
			List = Nothing
		Finally
			cSPI.MELRADEXExit(Ent)
		End Try


		Return List

	End Function

#End Region

	''' <summary>
	''' Sends the remote to local schedule and exec id maps to the status service, split into two
	''' dictionaries keyed by remote JobKey.
	''' </summary>
	Private Sub PublishRemoteToLocalValues()

		Dim Ent As Integer
		Dim LocalScheduleIds As Dictionary(Of Guid, Integer)
		Dim LocalExecIds As Dictionary(Of Guid, Integer)

		Try

			Ent = cSPI.MELRADEXEnter("Scheduler." & Reflection.MethodBase.GetCurrentMethod.Name)

			LocalScheduleIds = New Dictionary(Of Guid, Integer)
			LocalExecIds = New Dictionary(Of Guid, Integer)
			For Each Item In m_RemoteToLocalValues
				LocalScheduleIds.Add(Item.Key, Item.Value.LocalScheduleId)
				LocalExecIds.Add(Item.Key, Item.Value.LocalExecId)
			Next

			Dim PubInfo As New PublisherInfo
			PubInfo.DBGuid = m_OurDBGUID
			' jobid needs to be setup first and holds origin info for status services
			PubInfo.JobId = ServiceSet.JobId
			PubInfo.ScheduleId = 0
			PubInfo.JobKey = Guid.Empty
			PubInfo.StatusChange = StatusChangeFlags.None
			PubInfo.Flags = StatusPackage.StatusPkg_Flags.None
			PubInfo.RemoteToLocalScheduleId = LocalScheduleIds
			PubInfo.RemoteToLocalExecId = LocalExecIds
			' Nothing is published when no status service connection can be made.
			If ConnectToStatusService() Then
				StatusServer.StatusPublish(PubInfo)
			End If

		Catch ex As Exception

			SPI_AssertNotify(ex)
		Finally

			cSPI.MELRADEXExit(Ent)
		End Try

	End Sub

	Private Sub ScheduleWasMissed(ByVal ScheduleItem As Schedule)

		Dim SavedNextExecution As Date
		Dim Severity As Global.LandaRia.MELRADEXBase.EventSeverity
		Dim Category As Global.LandaRia.MELRADEXBase.EventCategory
		Dim Msg As String = ""

		Dim Ent As Integer

		Try
			Ent = cSPI.MELRADEXEnter("Scheduler.ScheduleWasMissed")

			' The LockTables mutex is held across the database work and released in Finally.
			cSyncCommon.LockTables.WaitOne()

			' Saved before rescheduling changes it, so the event log can show both the missed and
			' the new time.
			SavedNextExecution = ScheduleItem.NextExecution

			Using sdb = cSyncDBAccess.CreateDBContext
				' Attaching lets this context track the status change and whatever the reschedule
				' changes.
				sdb.Schedules.Attach(ScheduleItem)
				ScheduleItem.Status = ScheduleStatus_Done
				cSPI.cMELRADEXLog.InsertMsg(String.Format("Schedule Status set to {0} for {1}.", ScheduleItem.Status, ScheduleItem.ScheduleName), True)

				If (ScheduleItem.Flags And 262144) = 0 Then

					cSyncCommon.Reschedule(Severity, Category, Msg, ScheduleItem, sdb, , False)

				Else

					' There is a problem here with partner schedules. Only one of the partners, not both, might be missing.
					Dim smoSN2 As Schedule = Nothing
					Dim smoSQL As Schedule = Nothing
					Dim SchedulePair = (From s In sdb.Schedules Where s.PrimaryScheduleId = ScheduleItem.ScheduleId Select s).ToList

					For Each smo In SchedulePair
						If (smo.Flags And 33554432) <> 0 Then
							smoSN2 = smo
						ElseIf (smo.Flags And 67108864) <> 0 Then
							smoSQL = smo
						End If
					Next

					' If either partner schedule is not found, the plain reschedule is used
					' instead of the paired one.
					If smoSN2 Is Nothing OrElse smoSQL Is Nothing Then

						cSyncCommon.Reschedule(Severity, Category, Msg, ScheduleItem, sdb, , False)

					Else

						cSyncCommon.RescheduleSQL(Severity, Category, Msg, ScheduleItem, smoSN2, smoSQL, sdb)

					End If

				End If

			End Using

			SendObjChange(ScheduleItem)

			' Log a msg if the trace is > 0.
			If Severity Then MELRADEXBase.SPI_LogEvent(Msg, If(Severity < Global.LandaRia.MELRADEXBase.EventSeverity.Error, EventLogEntryType.Information, EventLogEntryType.Warning))

			cSyncCommon.LogEvent(Global.LandaRia.MELRADEXBase.EventSeverity.Warning, Global.LandaRia.MELRADEXBase.EventCategory.Schedule, String.Format("Schedule '{0}' missed its scheduled execution date and time of {1} and has been rescheduled to run {2}. ", ScheduleItem.ScheduleName, SavedNextExecution, ScheduleItem.NextExecution))
			cSyncCommon.cAlertMessage.SendPendingAlerts(True, ScheduleItem.ScheduleName, New Dictionary(Of Integer, String))

		Catch ex As Exception

			cSyncCommon.DebugNotify(ex, SPI_Msg(3612), MsgBoxStyle.Critical)
		Finally

			cSPI.MELRADEXExit(Ent)
			cSyncCommon.LockTables.ReleaseMutex()
		End Try

	End Sub

	'	m_NextRunUTC holds the next time that the schedule will run.
	Private Sub SetNextRunTime(ByVal NextExecutionUTC As Date, ByVal OurJob As Boolean, ByVal ScheduleItem As Schedule)

		'============================================================================
		' Parameters..: NextExecutionUTC: Date/Time save in current execution in UTC,
		'               OutJob: Boolean -  True if it is a direct schedule (task or monitor)
		'               ScheduleItem (Schedule) - In UTC
		' Comments....: Handle every case except relation jobs. In relations jobs, after
		'               executing a relation job, we return to the caller.
		'============================================================================

		Dim Ent As Integer = cSPI.MELRADEXEnter("Scheduler.SetNextRunTime")

		If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Original NextRunUTC.ToLocalTime= " & Me.m_NextRunUTC.ToLocalTime().ToString & _
																", NextExecutionUTC.ToLocalTime= " & NextExecutionUTC.ToLocalTime().ToString, True)

		' m_NextRunUTC only ever moves earlier, or is set when it holds DBDateZero. With
		' m_NextRunUTC 10:00 and NextExecutionUTC 09:30, a direct schedule sets 09:30 and any
		' other sets 09:35.
		If (Me.m_NextRunUTC = Global.LandaRia.MELRADEXBase.DBDateZero OrElse NextExecutionUTC < Me.m_NextRunUTC) Then

			'NextRunUTC > NextExecutionUTC; next schedule will run before the waiting time.
			If OurJob Then
				Me.m_NextRunUTC = NextExecutionUTC
			Else
				'If it is a relation this should give all the jobs a chance to be executed before the time chance execution.
				If (Me.m_NextRunUTC = Global.LandaRia.MELRADEXBase.DBDateZero OrElse NextExecutionUTC.AddMinutes(5) < Me.m_NextRunUTC) Then
					Me.m_NextRunUTC = NextExecutionUTC.AddMinutes(5)
				End If
			End If

			If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("New      NextRunUTC.ToLocalTime= " & Me.m_NextRunUTC.ToLocalTime().ToString & _
																	", NextExecutionUTC.ToLocalTime= " & NextExecutionUTC.ToLocalTime().ToString, True)

		End If

		cSPI.MELRADEXExit(Ent)

	End Sub

#Region "Properties"
	' signals when a schedule is started to avoid reprocessing it when the timer runs again.
#End Region

End Class
