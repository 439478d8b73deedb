' Exports job log records from the database into tab-separated text files and can delete the
' exported rows afterwards. The query joins each log row to its schedule and relation names. It
' keeps either the rows of the current execution id g_ExecId or the rows since a start date, and
' then handles each distinct execution id in turn. For each execution it reads batches of up to
' 64000 events that end at the next local midnight, and writes each batch to a new file whose name
' does not collide with an existing one. It also tracks the latest event time it writes. At the
' end it stores that time as LastLogExportDate (date-based exports only), shows a summary, and,
' when rows were deleted, queues a refresh of the job list on the window's dispatcher.
Imports System.IO
Imports System.Windows
Imports System.Windows.Threading
Imports LandaRia
Imports SyncSQLDBLib

Namespace SyncLog
Partial Public Class SyncLog
   Inherits Telerik.Windows.Controls.RadRibbonWindow
#Region "Exporting"

   ''' <summary>
   ''' ExportStartDate is ignored when ExportSingle is True. With DeleteLogs, every exported row is
   ''' removed except those with severity 20 and category 1 or 62.
   ''' </summary>
   Private Sub ExportLogFiles(ByVal ExportStartDate As Date, ByVal ExportFolder As String, ByVal ExportSingle As Boolean, ByVal DeleteLogs As Boolean)
      Dim FirstEventDateExported As Date
      Dim m As Integer

      Try
         Dim RunningTotalEvents As Integer
         Dim RunningTotalFiles As Integer

         ' The value returned here is passed to MELRADEXExit in the Finally block, so the pair
         ' stays matched even when an exception is thrown.
         m = cSPI.MELRADEXEnter("MainWindow.ExportLogFiles")

         ' A trailing backslash is required, because file names are appended to the folder by
         ' plain concatenation further down.
         ExportFolder = cSPI.MELRADEX_BackslashAtEnd(ExportFolder, "\")

         'Export the log bundle
         Using db As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
            ' All log items, with the names of their schedule and relation where these still exist
            Dim q = From l In db.JobLogs
                    From s In db.Schedules.Where(Function(x) x.ScheduleId = l.ScheduleId).DefaultIfEmpty
                    From r In db.RelationJobs.Where(Function(x) x.RelationId = l.RelationId).DefaultIfEmpty
                    Select New With {
                                   .ExecId = l.ExecId,
                                   .ScheduleId = l.ScheduleId,
                                   .RelationId = l.RelationId,
                                   .EventTime = l.EventTime,
                                   .ScheduleName = If(s Is Nothing, "", s.ScheduleName),
                                   .RelationName = If(r Is Nothing, "", r.RelationName)
                                   }

            If ExportSingle Then
               ' Export all entries for a given execution id
               ExportStartDate = MELRADEXBase.DBDateZero
               q = From r In q Where r.ExecId = g_ExecId Select r
            Else
               ' Export every entry for the active system since the given date
               q = From r In q Where r.EventTime >= ExportStartDate Select r
            End If

            ' Sort by execution id and event time for all items to export
            Dim lp = (From r In q.Distinct Order By r.ExecId Ascending, r.EventTime Select r).ToList

            ' Get a list of instances/last Modify dates for all instances
            FirstEventDateExported = MELRADEXBase.DBDateZero
            ' The list is ordered by ExecId, so comparing each row with the previous ExecId means
            ' each execution is exported once, even though it appears once per distinct event
            ' time.
            Dim PrevExecId As Integer = -2

            For Each LogInstance In lp
               ' Is this already exported?
               If LogInstance.ExecId = PrevExecId Then Continue For            ' Duplicate

               ' Otherwise, object to export
               PrevExecId = LogInstance.ExecId
               ' The label falls back from schedule name to relation name, then to "System" when
               ' ScheduleId is 0, otherwise to "(Deleted job)". For example, a row with no names
               ' and ScheduleId 7 gets "(Deleted job)".
               Dim JobLabel = LogInstance.ScheduleName
               If Len(JobLabel) = 0 Then
                  JobLabel = LogInstance.RelationName
                  If Len(JobLabel) = 0 Then
                     If LogInstance.ScheduleId = 0 Then
                        JobLabel = "System"           ' System messages
                     Else
                        JobLabel = "(Deleted job)"
                     End If
                  End If
               End If

               BusyProgressMessage = String.Format("Exporting {0}, Instance={1}", JobLabel, LogInstance.ExecId)

               ' FirstOrDefault on a Date yields Date.MinValue when the execution has no matching
               ' events, so the test below skips such executions.
               Dim FirstEventTime As Date = (From l In db.JobLogs Where l.ExecId = LogInstance.ExecId AndAlso l.EventTime >= ExportStartDate Order By l.EventTime Select l.EventTime).FirstOrDefault
               If FirstEventTime <= MELRADEXBase.DBDateZero Then Continue For    ' There are no items to export

               ' Now pull up to 64000 events of one day at a time, in event order
               Dim SplitCtr As Integer = 0         ' File split counter

               ' This holds the highest EventNum written so far. The next query continues after
               ' it, so a day with more than 64000 events is split across several files.
               Dim LastEventNo As Integer = -1
               Do
                  ' The window runs from FirstEventTime up to the next local midnight, converted
                  ' back to UTC. For example, a first event at 15:30 local time gives a window
                  ' ending at 00:00 local time on the following day.
                  Dim LocalStartDate As Date = FirstEventTime.ToLocalTime       ' Start date for the next batch
                  Dim NextStartDate As Date = LocalStartDate.AddHours(24).Date
                  Dim SplitStartDate As Date = NextStartDate.ToUniversalTime

                  ' The rows are read untracked, so deleting them further down needs an Attach
                  ' before Remove.
                  Dim ExportedEvents As List(Of JobLog) = (From l In db.JobLogs.AsNoTracking
                                                           Where l.ExecId = LogInstance.ExecId AndAlso l.EventNum > LastEventNo AndAlso
                                                               l.EventTime >= FirstEventTime AndAlso l.EventTime < SplitStartDate
                                                           Order By l.EventNum
                                                           Select l).Take(64000).ToList

                  If ExportedEvents.Count = 0 Then
                     ' An empty window that ends in the future means the current day is not
                     ' finished, so export of this execution stops. Otherwise the loop ends only
                     ' when no later events exist.
                     If SplitStartDate > Date.UtcNow Then Exit Do                 ' We aren't ready to export items after today (partial day)
                     ' See if there's any more events
                     If Not (From l In db.JobLogs Where l.ExecId = LogInstance.ExecId AndAlso
                                             l.EventTime >= SplitStartDate Select True).FirstOrDefault Then
                        Exit Do        ' no more events...
                     End If
                  End If

                  ' Create a file to hold the log
                  Dim FileName As String

                  ' The name is the two-digit schedule id, the three-digit exec id, the local day
                  ' as yyMMdd, and the label cut to 50 characters. For example, ScheduleId 3,
                  ' ExecId 42 and label "Nightly" give "03-042 yyMMdd Nightly".
                  FileName = String.Format("{0:00}-{1:000} {2:yyMMdd} {3}", LogInstance.ScheduleId, LogInstance.ExecId,
                                                LocalStartDate, cSPI.ForceValidFileName(Strings.Left(JobLabel, 50)))
                  Dim dbfilespec As String = ExportFolder & FileName & ".txt"

                  ' Existing files get a numbered suffix " 001", " 002" and so on. SplitCtr is not
                  ' reset between days of the same execution, so the numbering carries on.
                  Do While (File.Exists(dbfilespec))
                     SplitCtr += 1
                     dbfilespec = ExportFolder & FileName & String.Format(" {0:000}.txt", SplitCtr)
                  Loop


                  ' One builder is reused for every line and cleared before each one.
                  Dim line As New Text.StringBuilder(2048)     ' Single line
                  Using LogFile As New StreamWriter(dbfilespec)
                     RunningTotalFiles += 1

                     ' Write Header, just to make it readable!
                     With line
                        .Clear()
                        .Append("ScheduleId")
                        .Append(vbTab)
                        .Append("ExecId")
                        .Append(vbTab)
                        .Append("EventNum")
                        .Append(vbTab)
                        .Append("LocalEventTime")
                        .Append(vbTab)
                        .Append("UTCEventTime")
                        .Append(vbTab)
                        .Append("RelationId")
                        .Append(vbTab)
                        .Append("EventSeverity")
                        .Append(vbTab)
                        .Append("EventCategory")
                        .Append(vbTab)
                        .Append("EventDesc")
                        .Append(vbTab)
                        .Append("AgentName")
                        .Append(vbTab)
                        .Append("FileName")
                        .Append(vbTab)
                        .Append("BytesCopied")
                        .Append(vbTab)
                        .Append("Duration")
                        .Append(vbTab)
                        .Append("Flags")
                        .Append(vbTab)
                        .Append("Source")
                     End With
                     LogFile.WriteLine(line.ToString)
                     ' The header line is included in the reported record count, so the total has
                     ' one extra line per file.
                     RunningTotalEvents += 1     ' Account for header - things line up in Excel

                     For Each JobEvent As JobLog In ExportedEvents
                        ' Rows arrive ordered by EventNum, so after the loop this holds the
                        ' batch's highest event number.
                        LastEventNo = JobEvent.EventNum
                        With line
                           .Clear()
                           .Append(JobEvent.ScheduleId)    ' ScheduleId from JobLog record
                           .Append(vbTab)
                           ' Despite its name, this variable keeps the latest event time written
                           ' across all files.
                           If JobEvent.EventTime > FirstEventDateExported Then
                              FirstEventDateExported = JobEvent.EventTime
                           End If
                           .Append(JobEvent.ExecId)        ' ExecId from JobLog record
                           .Append(vbTab)
                           .Append(JobEvent.EventNum)
                           .Append(vbTab)
                           ' The local time is written first, then the stored value as the UTC
                           ' column.
                           .Append(JobEvent.EventTime.ToLocalTime)
                           .Append(vbTab)
                           .Append(JobEvent.EventTime)
                           .Append(vbTab)
                           .Append(JobEvent.RelationId)
                           .Append(vbTab)
                           .Append(JobEvent.EventSeverity)
                           .Append(vbTab)
                           .Append(JobEvent.EventCategory)
                           .Append(vbTab)
                           ' Quoted, with CRLF and tabs replaced and double-quotes doubled
                           .Append("""")
                           ' CRLF becomes "; ", tabs become spaces and quotes are doubled, so the
                           ' tab-separated column count stays fixed. For example, a"b is written
                           ' as "a""b".
                           .Append(Replace(Replace(Replace(JobEvent.EventDesc, vbCrLf, "; "), vbTab, " "), """", """"""))
                           .Append("""")
                           .Append(vbTab)
                           .Append(JobEvent.AgentName)
                           .Append(vbTab)
                           .Append(JobEvent.FileName)
                           .Append(vbTab)
                           .Append(JobEvent.BytesCopied)
                           .Append(vbTab)
                           .Append(JobEvent.Duration)
                           .Append(vbTab)
                           .Append(JobEvent.Flags)
                           .Append(vbTab)
                           ' The Source column is filled only for severity 50 or above. Otherwise
                           ' the row ends with an empty last column.
                           If Len(JobEvent.EventSource) > 0 Then
                              If JobEvent.EventSeverity >= 50 Then
                                 ' Quoted, with CRLF replaced and double-quotes doubled
                                 .Append("""")
                                 .Append(Replace(Replace(JobEvent.EventSource, vbCrLf, "; "), """", """"""))
                                 .Append("""")
                              End If
                           End If
                        End With

                        LogFile.WriteLine(line.ToString)
                        RunningTotalEvents += 1
                     Next

                     ' Can we delete these events?
                     If DeleteLogs Then
                        For Each d As JobLog In ExportedEvents
                           ' Rows with severity 20 and category 1 or 62 stay in the database.
                           If d.EventSeverity = 20 AndAlso (d.EventCategory = 1 OrElse d.EventCategory = 62) Then
                              ' Leave this one
                           Else
                              ' Attach is needed because the batch was loaded with AsNoTracking.
                              db.JobLogs.Attach(d)
                              db.JobLogs.Remove(d)
                           End If
                        Next
                        ' Deletions are saved once per batch, while the file is still open. Later
                        ' batches select by EventNum > LastEventNo, so the removed rows do not
                        ' shift them.
                        cSyncDBAccess.SaveChanges(db)
                     End If
                  End Using

                  ' Move to next start date once the day is done; a full batch keeps the day
                  If ExportedEvents.Count < 64000 Then FirstEventTime = SplitStartDate
               Loop

            Next

            If Not ExportSingle Then
               ' Only date-based exports record this value. It is the latest event time written,
               ' or DBDateZero when nothing was written.
               cSyncDBAccess.ControlValueSet("LastLogExportDate", FirstEventDateExported, Nothing)
            End If

            ' Both totals count all files and lines written across every execution.
            g_WPFThemes.DisplayAlert("Export complete. " & vbCrLf &
                         String.Format("{0:n0} files exported, {1:n0} records exported. ", RunningTotalFiles, RunningTotalEvents),
                         Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)

         End Using

         If DeleteLogs Then
            ' The work is queued on the dispatcher, and IsLoaded is checked, so the alert and the
            ' job list refresh only run if the window is still loaded.
            Dispatcher.BeginInvoke(DispatcherPriority.Normal, New Action(Sub()
                                                                 If Me.IsLoaded Then
                                                                    g_WPFThemes.DisplayAlert("Events exported. Log entries deleted.", Me, 3)
                                                                    RefreshJobList()
                                                                 End If
                                                              End Sub))
         End If
      Catch ex As Exception
         ' Any failure is reported here. Files already written, and deletions already saved for
         ' earlier batches, remain in place.
         g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally
         ' This runs in Finally, so the busy message is cleared on both success and failure.
         BusyTaskMessage = ""
         cSPI.MELRADEXExit(m)
      End Try
   End Sub

#End Region

End Class
End Namespace
