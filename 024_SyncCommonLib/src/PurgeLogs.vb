Imports SyncSQLDBLib
Imports LandaRia
Imports SPICommonLib
Imports ZendaTec.FileUtil
Imports WelreRix
Imports SPILicenseLib
Imports System.Threading
Imports System.Threading.Tasks

Public Class PurgeLogs
    Private Shared ModuleName As String = "PurgeLogs"
    ''' <summary>
    ''' Start a task to purge log records
    ''' </summary>
    Public Shared Function StartPurgeTask(cSyncDBAccess As SyncSQLDB) As Task
        ' Runs on a thread-pool task. The purge catches its own exceptions, so callers waiting
        ' on the task do not see purge errors.
        Return Task.Factory.StartNew(Sub()
                                         PurgeObsoleteLogs(cSyncDBAccess)
                                     End Sub)
    End Function

    Private Shared Sub PurgeObsoleteLogs(cSyncDBAccess As SyncSQLDB)
        Dim iEnterLevel As Integer
        Try
            iEnterLevel = cSPI.MELRADEXEnter(ModuleName & ".PurgeObsoleteLogs", MELRADEXBase.EnterExitTraceLevels.PublicMethods)
            Dim dtNextPurge As Date = cSyncDBAccess.ControlValueGet("NextLogCleanup", MELRADEXBase.DBDateZero)
            ' Allow a longer time limit on desktop product
            Dim dtEndTime As Date = Date.UtcNow.AddHours(1)
            ' Only the desktop program checks the due time. The others purge on every call and
            ' stop after 1 hour.
            If cSPI.MELRADEXProgramId = MELRADEXBase.MELRADEXProgramIds.Desktop Then
                If dtNextPurge > Date.UtcNow Then
                    Return
                End If
                dtEndTime = Date.UtcNow.AddHours(4)
                Dim dtNextNextPurge As Date = Date.UtcNow.AddHours(5)
                ' NextLogCleanup is pushed 5 hours ahead before any work, so a run cut short
                ' by the 4-hour limit or by shutdown is retried about an hour later. The early
                ' Returns skip the daily reschedule at the end.
                cSyncDBAccess.ControlValueSet("NextLogCleanup", dtNextNextPurge, dtNextPurge)
                dtNextPurge = dtNextNextPurge
            End If

            Dim iPurgeLogInterval As Int32 = cSyncDBAccess.ControlValueGet("PurgeLogInterval", 14)
            Dim dtPurgeBefore As Date = Date.UtcNow.AddDays(-iPurgeLogInterval)
            ' A zero or negative PurgeLogInterval turns purging off. On desktop,
            ' NextLogCleanup has already moved 5 hours ahead, so the check comes round again
            ' then.
            If iPurgeLogInterval <= 0 Then
                ' Skip purge is not configured
                Return
            End If

            Dim iExecIdsToPurge As List(Of Int32)
            Using dbEntities As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                ' The distinct ExecIds that own rows older than the cutoff are held in memory.
                ' This context is disposed before the batches run, and each batch opens its
                ' own.
                iExecIdsToPurge = EntityHelper.ExecuteLinqQuery(Function() (From s In dbEntities.JobLogs Where s.EventTime < dtPurgeBefore Select s.ExecId).Distinct.ToList, "ExecIdsToPurge")
            End Using
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg($"Selected {iExecIdsToPurge.Count:n0} jobs to purge", True, True)
            End If

            Dim iCount As Int32
            Dim jobIndex As Int32
            Dim iLoopCount As Int32
            Dim iArchiveCount As Int32
            ' Selects in groups of 20 since we need = for each   ( If changed to group by instead of distinct, we could do 500 per select )
            While jobIndex < iExecIdsToPurge.Count
                Dim sExecIds As String = ""
                iLoopCount = 1
                ' Builds an IN list of at most 20 ExecIds. For example, 45 ids give batches of
                ' 20, 20 and 5. An empty list never enters the outer loop.
                While True
                    sExecIds &= iExecIdsToPurge(jobIndex).ToString & ","
                    jobIndex += 1
                    iCount += 1
                    If jobIndex >= iExecIdsToPurge.Count Then Exit While
                    iLoopCount += 1
                    If iLoopCount > 20 Then Exit While
                End While
                ' Drops the trailing comma. At least one id is always added before this point.
                ' The ids are Int32, so the list holds only digits, minus signs and commas.
                sExecIds = sExecIds.Substring(0, sExecIds.Length - 1)

                ' Do work
                Dim iRecCount As Int32
                Do
                    Using dbEntities As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                        ' The inner TOP 1000 subquery caps each delete at 1000 rows. The loop
                        ' repeats only while a full batch was removed. Rows with severity 20
                        ' and category 1 are left for the Schedules-aware delete further on.
                        iRecCount = cSyncDBAccess.ExecuteSqlCommand(dbEntities, "Delete j from JobLogs as j inner join (select top 1000 EventTime, EventNum, ExecId from JobLogs " &
                            $"WHERE ExecId in ({sExecIds}) " &
                            "and JobLogs.EventTime < @P0 and Not (JobLogs.EventSeverity = 20 And JobLogs.EventCategory = 1) ) as Obs on Obs.EventTime = j.EventTime " &
                            "And obs.EventNum = j.EventNum And obs.ExecId = j.ExecId ", dtPurgeBefore)
                        ' This check follows the delete but comes before the totals, so a
                        ' stopped run drops that batch from the log. Returning here also skips
                        ' the shrink and the reschedule.
                        If cSPI.MELRADEX_TerminateProgram OrElse Date.UtcNow >= dtEndTime Then
                            Return
                        End If
                        iArchiveCount += iRecCount
                        If cSPI.cMELRADEXLog.LogIsActive Then
                            cSPI.cMELRADEXLog.InsertMsg($"Deleted {iRecCount:n0} JobLog Rows, Jobs Processed={iCount:n0} of {iExecIdsToPurge.Count:n0}, TotalRecsDeleted={iArchiveCount:n0}", True, True)
                        End If
                        ' Slow down the log purge on the log file server so we do not lock up the server and the application 
                        If iRecCount >= 1000 Then
                            ' If very active, only sleep for 3 seconds at a time
                            Thread.Sleep(3000)
                        ElseIf iRecCount >= 500 Then
                            Thread.Sleep(500)
                        End If
                    End Using
                Loop While iRecCount >= 1000  ' do a group Of 1000 until they are all done
            End While

            ' Purge Error logs that were not purged because the corresponding job log was not purged but other jobs logs for the same exec were
            ' Purge JobLogs for Logs (Exec 0) records after retention date is over
            Using dbEntities As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                ' Next delete any execution recors that were not part of a job run ( Failed Logon attempts, etc )
                For Each iExecId In iExecIdsToPurge
                    ' Runs only for the ExecIds selected above. Rows at or after dtPurgeBefore
                    ' are kept either way.
                    If Not EntityHelper.ExecuteLinqQuery(Function() (From s In dbEntities.JobLogs Where s.ExecId = iExecId AndAlso Not (s.EventSeverity = 20 AndAlso s.EventCategory = 1) Select True).FirstOrDefault, "HasLogRecords") Then
                        ' If we do not have any Jobs logs for this ExecId, go ahead and purge the Exec Logs
                        cSyncDBAccess.ExecuteSqlCommand(dbEntities, "Delete Joblogs WHERE ExecId = @P0 and EventTime < @P1", iExecId, dtPurgeBefore)
                    End If
                Next

                ' Now purge Exec logs that are not attached to a job
                Dim iRecCount As Int32 = 0
                Do
                    ' Clears rows with ExecId 0 in batches of 1000, using the same throttling
                    ' as the job batches.
                    iRecCount = 0
                    iRecCount = cSyncDBAccess.ExecuteSqlCommand(dbEntities, "Delete j from JobLogs as j inner join (select top 1000 EventTime, EventNum, ExecId from JobLogs " &
                        "WHERE JobLogs.EventTime < @P0 And ExecId=0 ) as Obs on Obs.EventTime = j.EventTime " &
                        "And obs.EventNum = j.EventNum And obs.ExecId = j.ExecId ", dtPurgeBefore)
                    If cSPI.MELRADEX_TerminateProgram OrElse Date.UtcNow >= dtEndTime Then
                        Return
                    End If
                    iArchiveCount += iRecCount
                    ' Slow down the log purge on the log file server so we do not lock up the server and the application 
                    If iRecCount >= 1000 Then
                        ' If very active, only sleep for 3 seconds at a time
                        Thread.Sleep(3000)
                    ElseIf iRecCount >= 500 Then
                        Thread.Sleep(500)
                    End If
                Loop While iRecCount >= 1000  ' do a group Of 1000 until they are all done

                ' Purge irrelevant info messages
                iArchiveCount += cSyncDBAccess.ExecuteSqlCommand(dbEntities, "DELETE j FROM JobLogs as j LEFT JOIN Schedules ON j.ScheduleId = Schedules.ScheduleId WHERE j.EventTime < @P0 " &
                    "And j.EventSeverity = 20 And j.EventCategory = 1 " &
                    "And (Schedules.Status Is Null Or Not (Schedules.Status In('B','M') AND j.ExecId = Schedules.ExecId)) ", dtPurgeBefore)
                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg($"{iArchiveCount:n0} Total JobLog Rows deleted", True, True)
                End If

                ' Purge JobStatistics records
                iCount = 0
                ' Statistics are kept for twice the log interval. With the default of 14 days,
                ' rows that completed more than 28 days ago are removed.
                dtPurgeBefore = Date.UtcNow.AddDays(-iPurgeLogInterval * 2)
                iRecCount = 0
                Do
                    iRecCount = cSyncDBAccess.ExecuteSqlCommand(dbEntities, "Delete JobStatistics from JobStatistics inner join " &
                         "(select top 1000 EventNum, ExecId from JobStatistics as JS WHERE JS.CompletionTime < @P0 ) as Obs on obs.EventNum = JobStatistics.EventNum " &
                         "And obs.ExecId = JobStatistics.ExecId ", dtPurgeBefore)
                    iCount += iRecCount
                    If cSPI.MELRADEX_TerminateProgram OrElse Date.UtcNow >= dtEndTime Then
                        Return
                    End If
                    ' Leaves as soon as a batch comes back short, so the last partial batch
                    ' does not trigger a sleep.
                    If iRecCount < 1000 Then Exit Do
                    ' Slow down the log purge on the log file server so we do not lock up the server and the application 
                    If iRecCount >= 1000 Then
                        ' If very active, only sleep for 3 seconds at a time
                        Thread.Sleep(3000)
                    ElseIf iRecCount >= 500 Then
                        Thread.Sleep(500)
                    End If
                Loop
                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg($"{iCount:n0} Total Statistics Rows deleted", True, True)
                End If

                ' Purge Alert records
                iCount = 0
                ' Resets the cutoff to one interval. Unresolved alerts go after that, and
                ' resolved ones after ResolvedAlertRetention days (3 by default).
                dtPurgeBefore = Date.UtcNow.AddDays(-iPurgeLogInterval)
                Dim iAlertRetention As Int32 = cSyncDBAccess.ControlValueGet("ResolvedAlertRetention", 3)
                Dim dtResolvedPurgeDate As Date = Date.UtcNow.AddDays(-iAlertRetention)
                Do
                    iRecCount = cSyncDBAccess.ExecuteSqlCommand(dbEntities, "Delete Alerts from Alerts inner join " &
                         "(select top 1000 AlertId from Alerts as a WHERE a.EventTime < @P0 Or (a.IsResolved=1 And a.EventTime < @P1) ) as Obs on obs.AlertId = Alerts.AlertId ",
                         dtPurgeBefore, dtResolvedPurgeDate)
                    iCount += iRecCount
                    If cSPI.MELRADEX_TerminateProgram OrElse Date.UtcNow >= dtEndTime Then
                        Return
                    End If
                    If iRecCount < 1000 Then Exit Do
                    ' Slow down the log purge on the log file server so we do not lock up the server and the application 
                    If iRecCount >= 1000 Then
                        ' If very active, only sleep for 3 seconds at a time
                        Thread.Sleep(3000)
                    ElseIf iRecCount >= 500 Then
                        Thread.Sleep(500)
                    End If
                Loop
                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg($"{iCount:n0} Total Alerts Rows deleted", True, True)
                End If
            End Using

            ' Shrink the database
            Try
                ' Read registry information
                Dim sRegister1 As String = ""
                Dim sRegister2 As String = ""
                If Len(cSyncDBAccess.Register1) > 0 Then
                    Using cSPILicense As New SPILicense(cSPI)
                        sRegister1 = SPICrypto.Symmetric.TranslateFrom(cSyncDBAccess.Register1, 1)
                        sRegister2 = SPICrypto.Symmetric.TranslateFrom(cSyncDBAccess.Register2, 2)
                    End Using
                End If

                ' Shrink logs
                Dim cStringBuilder As New System.Data.SqlClient.SqlConnectionStringBuilder
                With cStringBuilder
                    .DataSource = cSyncDBAccess.SQLServerName
                    ' An empty decoded user name means Windows integrated security is used.
                    If Len(sRegister1) > 0 Then
                        .IntegratedSecurity = False
                        .UserID = sRegister1
                        .Password = sRegister2
                    Else
                        .IntegratedSecurity = True
                    End If
                End With
                ' Uses a separate SqlClient connection with no initial catalog, so the DBCC
                ' call names the database itself.
                Using sqlConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(cStringBuilder.ConnectionString)
                    sqlConnection.Open()
                    ' Doubles single quotes so the name stays inside the N'...' literal.
                    Dim sDatabaseName As String = Replace(cSyncDBAccess.SQLDatabaseName, "'", "''")
                    Using sqlCommand As SqlClient.SqlCommand =
                            New SqlClient.SqlCommand($"DBCC SHRINKDATABASE(N'{sDatabaseName}', TRUNCATEONLY)", sqlConnection)
                        ' 600 seconds, because a shrink can outlast the default 30-second
                        ' timeout.
                        sqlCommand.CommandTimeout = 600  ' 10 Minutes
                        sqlCommand.ExecuteNonQuery()
                    End Using
                End Using
            Catch ex As Exception
                ' Shrink failures are reported but do not stop the desktop reschedule that
                ' follows.
                SPI_AssertErrAttach(ex, "", "")
            End Try

            If cSPI.MELRADEXProgramId = MELRADEXBase.MELRADEXProgramIds.Desktop Then
                ' Set Next Purge time
                Dim dtNextNextPurge As Date = Today.ToUniversalTime.AddDays(1)
                cSyncDBAccess.ControlValueSet("NextLogCleanup", dtNextNextPurge, dtNextPurge)
            End If

        Catch ex As Exception
            ' Any other failure is reported and ends the run. The Finally block still leaves
            ' the trace level and flushes buffered log lines.
            SPI_AssertNotify(ex, "", "")
        Finally
            cSPI.MELRADEXExit(iEnterLevel)
            cSPI.cMELRADEXLog.FlushBufferedLines()
        End Try
    End Sub

End Class
