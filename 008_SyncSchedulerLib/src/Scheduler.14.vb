' Builds a tab-separated text report of job log events and stores it in the command's CommandText.
' A set ScheduleId selects events joined to Schedules; otherwise events for the command's
' RelationId are joined to RelationJobs. Both branches keep only severity 20, category 1 events
' and emit the same seven-column layout, so either result parses the same way. Enter and exit
' tracing wrap the whole query.
Imports System.Runtime.Remoting.Contexts
Imports ZendaTec
Imports SyncCommonLib
Imports SyncSQLDBLib
Imports LandaRia
Imports SPICommonSource
Imports SPIComServiceSetLib
Imports QuaroTo
Imports System.Data.SqlClient
Imports System.Data.Entity
Imports System.Text
Imports System.Security.Permissions
Imports ElvaVo
Imports System.IO.Compression
Imports WelreRix

Partial Public Class Scheduler


#Region "Properties"

#End Region


#Region "Methods"


	''' <summary>
	''' Selects the job's log data and returns as text
	''' </summary>
	''' <param name="Command">The command to be filled</param>
	Private Sub ProcessReturnLogJobList(ByVal Command As CommandRequest)
		Dim Caller As Integer
		Try
			' The handle returned here is what the Finally block hands back to MELRADEXExit.
			Caller = cSPI.MELRADEXEnter("Scheduler." & System.Reflection.MethodBase.GetCurrentMethod().Name, LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal)

			' make the connection
			Using dbContext As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
				If Command.ScheduleId <> Nothing Then
					' filter by schedule
					Dim results = From l In dbContext.JobLogs.AsNoTracking().Join(dbContext.Schedules, Function(l) l.ScheduleId, Function(s) s.ScheduleId, Function(l, s) New With {l, s})
								  Where ((l.l.ScheduleId = Command.ScheduleId AndAlso l.l.EventSeverity = 20 AndAlso l.l.EventCategory = 1S))
								  Order By l.s.ScheduleName, l.l.EventTime
								  Select JobName = l.s.ScheduleName, SchedFlags = l.s.Flags, EventTime = l.l.EventTime, ExecId = l.l.ExecId, RelationId = l.l.RelationId, ScheduleId = l.l.ScheduleId

					' Distinct drops rows whose six projected values all match, and ToList runs
					' the query while the context is still open.
					Dim distinctList = results.Distinct().ToList()
					Dim sb As New StringBuilder(4096)
					For Each d In distinctList
						' A newline goes only between rows, so two rows give one separator and no
						' trailing break, and no rows leave an empty string.
						If sb.Length > 0 Then sb.Append(Environment.NewLine)
						sb.AppendFormat("{0}{1}{2}{1}{3}{1}{4}{1}{5}{1}{6}", d.JobName, vbTab, d.SchedFlags, d.EventTime, d.ExecId, d.RelationId, d.ScheduleId)
					Next

					Command.CommandText = sb.ToString

				Else
					' SchedFlags is fixed at 0 so relation lines keep the schedule branch's column
					' layout; relations with flag bit &H80000 set are left out.
					Dim results = From l In dbContext.JobLogs.AsNoTracking().Join(dbContext.RelationJobs, Function(l) l.RelationId, Function(s) s.RelationId, Function(l, s) New With {l, s})
								  Where ((l.l.RelationId = Command.RelationId AndAlso l.l.EventSeverity = 20 AndAlso l.l.EventCategory = 1S AndAlso (l.s.Flags And &H80000) = 0))
								  Order By l.s.RelationName, l.l.EventTime
								  Select JobName = l.s.RelationName, SchedFlags = 0, EventTime = l.l.EventTime, ExecId = l.l.ExecId, RelationId = l.l.RelationId, ScheduleId = l.l.ScheduleId


					Dim distinctList = results.Distinct().ToList()
					Dim sb As New StringBuilder(4096)
					For Each d In distinctList
						If sb.Length > 0 Then sb.Append(Environment.NewLine)
						sb.AppendFormat("{0}{1}{2}{1}{3}{1}{4}{1}{5}{1}{6}", d.JobName, vbTab, d.SchedFlags, d.EventTime, d.ExecId, d.RelationId, d.ScheduleId)
					Next

					Command.CommandText = sb.ToString
				End If


			End Using

			Exit Sub

		Catch ex As Exception
			SPI_AssertErrAttach(ex, "", "")
			' Rethrowing keeps the stack trace, and Finally still passes Caller to MELRADEXExit.
			Throw
		Finally
			' This runs on success, on Exit Sub and on rethrow, so each Enter call is matched by
			' an Exit call.
			cSPI.MELRADEXExit(Caller)
		End Try
	End Sub


#End Region


End Class
