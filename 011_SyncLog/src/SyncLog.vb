Imports System.IO
Imports System.ComponentModel
Imports System.Data.Entity
Imports System.Windows.Threading
Imports SPICommonSource
Imports System.Text
Imports System.Reflection
Imports Telerik.Windows.Data
Imports Telerik.Windows.Controls
Imports Telerik.Windows
Imports System.Windows
Imports Telerik.Windows.Controls.GridView
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports ElvaVo.CallerRouteId
Imports SyncCommonLib
Imports SyncSQLDBLib
Imports LandaRia.MELRADEXBase
Imports Microsoft.Win32

Namespace SyncLog
Partial Public Class SyncLog
    Inherits RadRibbonWindow
    Implements INotifyPropertyChanged

    Private m_SelectedExecIdOnRefresh As Integer
    Private m_HelpTopicId As String
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged


#Region "Delete Log Files from DB"

    ''' <summary>
    ''' Only one branch runs. Current job wins over all, and all wins over the date. Delete all
    ''' passes 1/1/2099 as the cutoff, so every entry dated earlier counts as old. When no branch
    ''' applies (DeleteOlderThan equals DBDateZero), nothing is deleted and MsgToDisplay keeps its
    ''' incoming value. Failures inside the helpers are caught there, so the branch still sets its
    ''' message. A failure in the current-job loop skips the message.
    ''' </summary>
    Private Sub DeleteLogsFromDb(ByRef MsgToDisplay As String, LogFilter As EventSeverity, DeleteCurrentJob As Boolean, DeleteAll As Boolean, KeepUnscheduled As Boolean, DeleteOlderThan As DateTime)

        Dim nEntryId As Integer
        Try
            nEntryId = cSPI.MELRADEXEnter("MainWindow.DeleteLogsFromDb", EnterExitTraceLevels.FunctionOnly)
            ' This one context, with any timeout set on it, is shared by every delete below.
            Using syncentities As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                If DeleteCurrentJob = True Then
                    ' Five minutes per batch command, not for the whole loop.
                    syncentities.Database.CommandTimeout = 300 'seconds
                    Dim ExecuteResults As Integer
                    ' Same 1000-row batching as the helpers. The loop ends on the first batch
                    ' under 1000.
                    Do
                        'A subquery seems to be required for sql server to implement a simple bulk delete like this.
                        'The insert statement uses a more complicated where statement.
                        ExecuteResults = cSyncDBAccess.ExecuteSqlCommand(syncentities, "Delete d from (Select top 1000 * from JobLogs Where ExecId=@P0 and EventSeverity<=@P1) as d ", g_ExecId, CInt(LogFilter))
                    Loop Until ExecuteResults < 1000
                    MsgToDisplay = SPI_Msg(MsgID.MID_log_msg_cleared_for_job)
                ElseIf DeleteAll = True Then
                    'Start bulk deletes of log entries, oldest entries first. Takes priority over delete older than options. If 'keep unscheduled' is checked the
                    'user is doing option 1. Skip unscheduled jobs. Interactive logs come first. We can't let too many of these get queued up, as it will lock out
                    'new unscheduled jobs. We want the user to do these after completing unscheduled syncs to avoid stopping the current processing of
                    'unscheduled jobs.
                    If KeepUnscheduled = True Then
                        'When keeping completed unscheduled jobs, avoid the relation between joblogs and schedules.
                        'If there is no schedule, go ahead and delete the joblog record. Do this with one sql statement
                        DelJobLog(#1/1/2099#, LogFilter, syncentities)
                        ' The batch deletes never remove rows with EventSeverity
                        ' ProgSchedTaskStopped and EventCategory 1. Those rows go through
                        ' DelJobLogStartLines, and only when the chosen filter reaches that
                        ' severity.
                        If LogFilter >= EventSeverity.ProgSchedTaskStopped Then
                            DelJobLogStartLines(#1/1/2099#, syncentities)
                        End If
                    Else
                        'For performance, don't use group by. Really want inner join by scheduleid from joblogs to Schedules table.
                        'Let routine delete individual records. Batches will be handled by the incoming sql statement until all are done.
                        'This should avoid timeout that occurs with multiple group by conditions.
                        DelJobLogAndUnsched(#1/1/2099#, LogFilter, syncentities)
                        If LogFilter >= EventSeverity.ProgSchedTaskStopped Then
                            DelJobLogStartLines(#1/1/2099#, syncentities)
                        End If

                    End If
                    MsgToDisplay = SPI_Msg(MsgID.MID_log_msg_all_cleared)
                ElseIf DeleteOlderThan <> DBDateZero Then
                    If KeepUnscheduled = True Then
                        DelJobLog(DeleteOlderThan, LogFilter, syncentities)
                        If LogFilter >= EventSeverity.ProgSchedTaskStopped Then
                            DelJobLogStartLines(DeleteOlderThan, syncentities)
                        End If
                    Else
                        DelJobLogAndUnsched(DeleteOlderThan, LogFilter, syncentities)
                        If LogFilter >= EventSeverity.ProgSchedTaskStopped Then
                            DelJobLogStartLines(DeleteOlderThan, syncentities)
                        End If
                    End If
                    ' Formatted with the current culture's short date pattern, unlike the other
                    ' messages, which come from MELRADEX_Msg.
                    MsgToDisplay = $"Deleted log records older than {DeleteOlderThan:d}"
                End If
            End Using
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.MELRADEXExit(nEntryId)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes only the job-stopped lines in category NoEvent that the batch deletes skip. A line
    ''' survives when its schedule has status B or M and that schedule's ExecId still equals the
    ''' line's ExecId. Lines with no matching schedule, or a null status, are removed.
    ''' </summary>
    Private Sub DelJobLogStartLines(EventTime As DateTime, ByVal EntitiesContext As SureSyncEntities)
        Dim nEntryId As Integer
        Try
            nEntryId = cSPI.MELRADEXEnter($"MainWindow.{MethodBase.GetCurrentMethod().Name}", EnterExitTraceLevels.FunctionOnly)
            cSyncDBAccess.ExecuteSqlCommand(EntitiesContext, "DELETE j FROM JobLogs as j LEFT JOIN Schedules ON j.ScheduleId = Schedules.ScheduleId WHERE j.EventTime < @P0 AND j.EventSeverity = @P1 AND j.EventCategory = @P2 AND (Schedules.Status Is Null OR NOT (Schedules.Status In('B','M') AND j.ExecId = Schedules.ExecId))", EventTime, CInt(EventSeverity.ProgSchedTaskStopped), CInt(CreateUpdateDeleteFetchStatus.NoEvent))
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.MELRADEXExit(nEntryId)
        End Try
    End Sub

    ''' <summary>
    ''' The Integer parameter named EventSeverity hides the enum type here, so the enum constant
    ''' below has to be written with its full namespace.
    ''' </summary>
    Private Sub DelJobLogAndUnsched(EventDate As DateTime, EventSeverity As Integer, EntitiesContext As SureSyncEntities)
        Dim nEntryId As Integer
        Try
            nEntryId = cSPI.MELRADEXEnter($"MainWindow.{MethodBase.GetCurrentMethod().Name}", EnterExitTraceLevels.FunctionOnly)
            EntitiesContext.Database.CommandTimeout = 300 'seconds
            Dim ExecuteResults As Integer
            Do
                'A subquery seems to be required for sql server to implement a simple bulk delete like this.
                'The insert statement uses a more complicated where statement.
                ExecuteResults = cSyncDBAccess.ExecuteSqlCommand(EntitiesContext, "Delete d from (Select top 1000 * from JobLogs Where EventTime < @P0 and EventSeverity <= @P1 and not (EventSeverity = @P2 and EventCategory = 1)) as d ", EventDate, EventSeverity, CInt(LandaRia.MELRADEXBase.EventSeverity.ProgSchedTaskStopped), CInt(CreateUpdateDeleteFetchStatus.NoEvent))
            Loop Until ExecuteResults < 1000
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.MELRADEXExit(nEntryId)
        End Try
    End Sub

    ''' <summary>
    ''' Same as DelJobLogAndUnsched, except rows with ExecId 0 are kept. The parameter shares its
    ''' name with the enum type, and EventSeverity.ProgSchedTaskStopped still resolves to the enum
    ''' constant, not the passed filter.
    ''' </summary>
    Private Sub DelJobLog(EventDate As DateTime, EventSeverity As EventSeverity, EntitiesContext As SureSyncEntities)
        Dim nEntryId As Integer
        Try
            nEntryId = cSPI.MELRADEXEnter($"MainWindow.{MethodBase.GetCurrentMethod().Name}", EnterExitTraceLevels.FunctionOnly)
            ' The timeout applies to each batch command, not to the whole loop. It also stays on
            ' the passed context for any later commands.
            EntitiesContext.Database.CommandTimeout = 300 'seconds
            Dim ExecuteResults As Integer
            ' Each pass removes at most 1000 rows, and the loop stops on the first short batch.
            ' With 2500 matching rows that is 1000, 1000 and 500, so three commands. With exactly
            ' 2000 rows, a third command deletes 0 and ends the loop.
            Do
                'A subquery seems to be required for sql server to implement a simple bulk delete like this.
                'The insert statement uses a more complicated where statement.
                ExecuteResults = cSyncDBAccess.ExecuteSqlCommand(EntitiesContext, "Delete d from (Select top 1000 * from JobLogs Where EventTime < @P0 and ExecId <> 0 and EventSeverity <= @P1 and not (EventSeverity = @P2 and EventCategory = 1)) as d ", EventDate, CInt(EventSeverity), CInt(EventSeverity.ProgSchedTaskStopped), CInt(CreateUpdateDeleteFetchStatus.NoEvent))
            Loop Until ExecuteResults < 1000
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.MELRADEXExit(nEntryId)
        End Try
    End Sub

#End Region

    Private Sub CopyDetailsToClipboard(ByVal JobLogRow As JobLog)
        Dim nEntryId As Integer
        Dim InfoMsgBuilder As StringBuilder

        Try
            nEntryId = cSPI.MELRADEXEnter($"MainWindow.{MethodBase.GetCurrentMethod().Name}", EnterExitTraceLevels.FunctionOnly)
            ' Exit Try still runs Finally, so the trace exit is recorded and the clipboard is
            ' untouched.
            If JobLogRow Is Nothing Then Exit Try
            InfoMsgBuilder = New StringBuilder(4096)
            ' ToLocalTime treats an EventTime of unspecified kind as UTC and converts it. A value
            ' already marked Local is left unchanged.
            With JobLogRow
                'Write out EventTime
                InfoMsgBuilder.AppendFormat("{0:F} ", .EventTime.ToLocalTime)
                InfoMsgBuilder.Append(vbNewLine)

                'Write out EventSeverity for the unusual ones or else skip a line
                Select Case .EventSeverity
                    Case EventSeverity.ProgSchedTaskStarted
                        InfoMsgBuilder.AppendLine(SPI_Msg(MsgID.MID_LogDetail_ProgScheduled_task_started_3))
                    Case EventSeverity.MainSchedTaskStarted
                        InfoMsgBuilder.AppendLine(SPI_Msg(MsgID.MID_LogDetail_Unscheduled_task_started_5))
                    Case EventSeverity.ProgSchedTaskCanceled
                        InfoMsgBuilder.AppendLine(SPI_Msg(MsgID.MID_LogDetail_Scheduled_task_canceled_10))
                    Case EventSeverity.MainSyncTaskCanceled
                        InfoMsgBuilder.AppendLine(SPI_Msg(MsgID.MID_LogDetail_Unscheduled_task_canceled_15))
                    Case EventSeverity.ProgSchedTaskStopped
                        InfoMsgBuilder.AppendLine(SPI_Msg(MsgID.MID_LogDetail_Scheduled_task_stopped_20))
                    Case EventSeverity.MainSyncTaskStopped
                        InfoMsgBuilder.AppendLine(SPI_Msg(MsgID.MID_LogDetail_Unscheduled_task_stopped_25))
                    Case EventSeverity.AbnormalTaskStop
                        InfoMsgBuilder.AppendLine(SPI_Msg(MsgID.MID_LogDetail_Abnormal_task_stop_35))
                    ' Keeps a blank second line, so the layout is the same whether or not a
                    ' severity label is printed.
                    Case Else
                        InfoMsgBuilder.Append(vbNewLine)
                End Select

                'Write out bytes copied if amount is significant. Caller has to determine if line is printed
                If .BytesCopied > 0 Then
                    ' Zero or negative counts are left out.
                    InfoMsgBuilder.AppendFormat(SPI_Msg(MsgID.MID_log_bytes_copied), cSPI.MELRADEX_ByteCountToString(.BytesCopied))
                    InfoMsgBuilder.Append(vbNewLine)
                End If

                'Write out event description
                InfoMsgBuilder.Append(SPI_Msg(MsgID.MID_log_msg_Message))
                ' A line break follows the description. The path, or the next section when there
                ' is no file name, starts on its own line.
                InfoMsgBuilder.Append(.EventDesc)
                InfoMsgBuilder.Append(vbNewLine)
                ' Len returns 0 for Nothing, so a null or empty file name both skip the path line.
                If Len(.FileName) > 0 Then
                    InfoMsgBuilder.AppendFormat("Path: [{0}]{1}", .AgentName, .FileName)
                    InfoMsgBuilder.Append(vbNewLine)
                End If

                'Include the region name or folder name if there is an associated schedule with this log record
                If .ScheduleId > 0 Then
                    ' Each lookup opens its own short-lived context. A schedule id with no row
                    ' yields Nothing, and the line is left out.
                    Using SyncEntities As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                        Dim ScheduleSlct = (From s In SyncEntities.Schedules
                                            Where s.ScheduleId = .ScheduleId
                                            Select s.ScheduleType, s.ScheduleName).FirstOrDefault()

                        'If Schedule is undefined we get nothing for schedule name
                        If ScheduleSlct IsNot Nothing Then
                            Dim scheduleName = ScheduleSlct.ScheduleName
                            ' Only region-type schedules get the region label. Every other type is
                            ' shown as a folder.
                            If ScheduleSlct.ScheduleType = ElvaVo.MELRADEXEnums.ScheduleType.ScheduleTypeRegion Then
                                InfoMsgBuilder.AppendFormat(SPI_Msg(MsgID.MID_LogDetail_Region_name), scheduleName)
                            Else
                                InfoMsgBuilder.AppendFormat(SPI_Msg(MsgID.MID_LogDetail_Folder_name), scheduleName)
                            End If
                            InfoMsgBuilder.Append(vbNewLine)
                        End If
                    End Using
                End If

                'RelationId will sometimes refer to a relation record.
                If .RelationId > 0 Then
                    Using SyncEntities As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                        Dim relationNm = (From s In SyncEntities.RelationJobs
                                          Where s.RelationId = .RelationId
                                          Select s.RelationName).FirstOrDefault()
                        ' Len covers both a missing relation row (Nothing) and an empty name.
                        If Len(relationNm) > 0 Then
                            InfoMsgBuilder.AppendFormat(SPI_Msg(MsgID.MID_LogDetail_Relation_name), relationNm)
                            InfoMsgBuilder.Append(vbNewLine)
                        End If
                    End Using
                End If

                'The source procedure or function that caused event to be logged
                If Len(.EventSource) > 0 Then
                    InfoMsgBuilder.AppendFormat(SPI_Msg(MsgID.MID_Logdetail_Procedure_name), .EventSource)
                    InfoMsgBuilder.Append(vbNewLine)
                End If

                'Clear the clipboard and put this text in.
                Clipboard.Clear()
                Clipboard.SetText(InfoMsgBuilder.ToString)
            End With
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.MELRADEXExit(nEntryId)
        End Try
    End Sub


    'Store help topic based on filter control that is active
    Private Sub rddbFilterJobs_DropDownClosed(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles rddbFilterJobs.DropDownClosed
        m_HelpTopicId = "61"
    End Sub
    ''' <summary>
    ''' Opening a dropdown sets its topic, and closing any of them returns to 61, so the most recent
    ''' event decides the topic.
    ''' </summary>
    Private Sub rddbFilterJobs_DropDownOpened(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles rddbFilterJobs.DropDownOpened
        m_HelpTopicId = "70"
    End Sub
    Private Sub rddbFilterDetails_DropDownClosed(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles rddbFilterDetails.DropDownClosed
        m_HelpTopicId = "61"
    End Sub
    Private Sub rddbFilterDetails_DropDownOpened(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles rddbFilterDetails.DropDownOpened
        m_HelpTopicId = "70"
    End Sub
    Private Sub rddDeleteLogs_DropDownClosed(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles rddDeleteLogs.DropDownClosed
        m_HelpTopicId = "61"
    End Sub
    Private Sub rddDeleteLogs_DropDownOpened(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles rddDeleteLogs.DropDownOpened
        m_HelpTopicId = "69"
    End Sub
    Private Sub btnCopyDetails_Click(sender As Object, e As RoutedEventArgs)
        Dim nEntryId As Integer
        Try
            nEntryId = cSPI.MELRADEXEnter("MainWindow.btnCopyDetails_Click", EnterExitTraceLevels.FunctionOnly)
            ' DirectCast throws if the sender is not a RadButton. TryCast gives Nothing for any
            ' other data context, which CopyDetailsToClipboard ignores.
            Dim JobLogRow As JobLog = TryCast(DirectCast(sender, RadButton).DataContext, JobLog)
            CopyDetailsToClipboard(JobLogRow)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.MELRADEXExit(nEntryId)
        End Try
    End Sub

    Private Sub RefreshCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim nEntryId As Integer
        Try
            nEntryId = cSPI.MELRADEXEnter("MainWindowRefreshCommand_Executed.", EnterExitTraceLevels.FunctionOnly)
            BusyTaskMessage = "Refreshing display..."

            'Save the selected exec id before the refresh to be applied as this is not bound to the combo, is a value component
            'The bind is handled by the calling code in RefreshJobList.
            If rcbJobs.SelectedItem IsNot Nothing Then
                ' This is an implicit conversion from Object. A selected item of another type
                ' throws InvalidCastException.
                Dim selectedJob As JobListItem = rcbJobs.SelectedItem
                m_SelectedExecIdOnRefresh = selectedJob.ExecId
            End If

            'Start the refresh from the ui thread
            'This is a more consistent mechanism than using one of the winforms controls. Just like the currently active schedule now fires a command that calls this.
            Dispatcher.BeginInvoke(Sub()
                                       ' Runs later from the dispatcher queue, after this handler
                                       ' and its Finally have returned. Exceptions from
                                       ' RefreshJobList are therefore not caught here.
                                       RefreshJobList()
                                   End Sub)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.MELRADEXExit(nEntryId)
        End Try
    End Sub

    Private Sub SwitchDatabase_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim nEntryId As Integer
        Dim clickedItem As MRUDbItem = Nothing
        Dim cmdParm As String
        Dim sqlDbName As String
        Dim sqlSeverName As String
        Dim sqlFailoverName As String

        Try
            nEntryId = cSPI.MELRADEXEnter("MainWindow.SwitchDatabase_Executed", EnterExitTraceLevels.FunctionOnly)
            RibbonBar.IsBackstageOpen = False

            'Currently using Command Parameter to accept the Registry subkey to indicate which
            'MRU database item the user selected. Possible future enhancement is that this
            'Command Parameter could be a standard database command, eg., Switch to DB xxx,
            'as an RCP may be able to call SureSync with args to run a specific task.
            'Perform normal db switch operation if strings correspond.
            cmdParm = e.Parameter
            ' A null command parameter makes StartsWith throw, and the catch below reports it.
            If cmdParm.StartsWith("mrulist|") Then
                ' Only the first item with a matching parameter is switched to. With no match,
                ' nothing happens.
                For Each clickedItem In DbMRUList
                    If clickedItem.MRUCommandParm = cmdParm Then
                        sqlSeverName = ""
                        sqlFailoverName = ""
                        sqlDbName = ""
                        sqlSeverName = clickedItem.SqlServerName
                        sqlDbName = clickedItem.SqlDbName
                        sqlFailoverName = clickedItem.SqlFailServer
                        SwitchDatabase(sqlDbName, sqlSeverName, sqlFailoverName, clickedItem.Register1, clickedItem.Register2)
                        Dim GridDataView As CollectionViewSource = CType(Resources("dbMRUView"), CollectionViewSource)
                        ' Refresh reapplies the view's sort and filter to the MRU list.
                        GridDataView.View.Refresh()
                        Exit For
                    End If
                Next
                Exit Try
            Else
                'Process button click if that is passed in
                If TypeOf e.OriginalSource Is RadRibbonButton Then
                    Dim btn = DirectCast(e.OriginalSource, RadRibbonButton)
                    If btn.DataContext IsNot Nothing AndAlso TypeOf btn.DataContext Is MRUDbItem Then
                        clickedItem = DirectCast(btn.DataContext, MRUDbItem)
                        sqlDbName = ""
                        sqlSeverName = ""
                        sqlFailoverName = ""
                        ' MRUOrder is converted to Boolean. When it is zero, empty server,
                        ' database and failover names are passed. Register1 and Register2 are
                        ' passed either way.
                        If clickedItem.MRUOrder Then
                            sqlSeverName = clickedItem.SqlServerName
                            sqlDbName = clickedItem.SqlDbName
                            sqlFailoverName = clickedItem.SqlFailServer
                        End If
                        SwitchDatabase(sqlDbName, sqlSeverName, sqlFailoverName, clickedItem.Register1, clickedItem.Register2)
                    End If
                End If
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            cSyncCommon.DebugNotify("", MsgBoxStyle.OkOnly, False, "", "", Nothing)
        Finally
            cSPI.MELRADEXExit(nEntryId)
        End Try
    End Sub


End Class
End Namespace
