Imports ElvaVo.SureSyncEnums

Namespace SyncLog
''' <summary>
''' Plain data holder for one job entry; the auto-implemented properties do no validation.
''' </summary>
Public Class JobListItem
	Property JobName As String
	Property SchedFlags As SchedulesFlags
	Property EventTime As Date
	Property ExecId As Integer
	Property RelationId As Integer
	Property ScheduleId As Integer

	''' <summary>
	''' The job list (RefreshJobList): one entry per run (ExecId) in the job log that passes the job
	''' filters (schedule, job, start between the dates; 0 is no filter), named by its job or schedule,
	''' with its schedule's flags; newest first.
	''' </summary>
	Friend Shared Function LoadJobList(db As SyncSQLDBLib.SureSyncEntities, schedFilter As Integer, relFilter As Integer, startFilter As DateTime, endFilter As DateTime) As List(Of JobListItem)
		Dim runs = (From l In db.JobLogs
					Where l.ExecId <> 0 AndAlso (schedFilter = 0 OrElse l.ScheduleId = schedFilter) AndAlso (relFilter = 0 OrElse l.RelationId = relFilter)
					Group l By l.ExecId Into g = Group
					Select New With {.ExecId = ExecId, .EventTime = g.Min(Function(x) x.EventTime), .ScheduleId = g.Max(Function(x) x.ScheduleId), .RelationId = g.Max(Function(x) x.RelationId)}).ToList()
		Dim schedFlags = db.Schedules.ToDictionary(Function(s) s.ScheduleId, Function(s) s.Flags)
		Dim jobs As New List(Of JobListItem)
		For Each r In runs.Where(Function(x) x.EventTime >= startFilter AndAlso x.EventTime <= endFilter).OrderByDescending(Function(x) x.EventTime)
			Dim relItem As JobNameListItem = Nothing
			Dim schItem As ScheduleNameListItem = Nothing
			Dim name As String = ""
			If g_JobNameDictionary.TryGetValue(r.RelationId, relItem) Then
				name = relItem.RelationName
			ElseIf g_ScheduleNameDictionary.TryGetValue(r.ScheduleId, schItem) Then
				name = schItem.ScheduleName
			End If
			Dim flags As Integer
			schedFlags.TryGetValue(r.ScheduleId, flags)
			jobs.Add(New JobListItem With {.ExecId = r.ExecId, .EventTime = r.EventTime.ToLocalTime, .JobName = name, .RelationId = r.RelationId, .ScheduleId = r.ScheduleId, .SchedFlags = CType(flags, SchedulesFlags)})
		Next
		Return jobs
	End Function
End Class
End Namespace
