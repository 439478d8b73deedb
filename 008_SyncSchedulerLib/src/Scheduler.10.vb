' Answers an alert-status request by querying stored alerts in the request's event-time window,
' narrowing them step by step according to the request's flag bits and ids, and copying the
' matches into the request's StatusAlerts list. The query is composed lazily and runs only once,
' when the list is materialized. Errors are attached and rethrown, and the enter/exit tracing pair
' always closes.
Imports System.Data.Entity
Imports LandaRia
Imports ElvaVo
Imports ZendaTec
Imports SPIComServiceSetLib
Imports WelreRix
Imports SPIStdBaseWLib
Imports SyncSQLDBLib
Imports SyncObjSecurityLib
Imports SyncCommonLib

Partial Public Class Scheduler

    ''' <summary>
    ''' Reads its filters from Command and writes its output back into Command.StatusAlerts,
    ''' replacing any previous list.
    ''' </summary>
    Private Sub ProcessAlertQuery(Command As CommandRequest)
        Dim loc_func_id As Integer
        Try
            ' The id returned here must be handed back to MELRADEXExit in the Finally block.
            loc_func_id = cSPI.MELRADEXEnter("Scheduler.ProcessAlertQuery")

            Using ctx = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                '10/25/2016: Set NoTracking option to AlertList query to improve performance 
                Dim result As IQueryable(Of Alert) = (From s In ctx.Alerts.AsNoTracking Where s.EventTime >= Command.StatusAlertQuery.LowEventTime _
                                                AndAlso s.EventTime <= Command.StatusAlertQuery.HighEventTime).OrderBy(Function(s) s.EventTime).Select(Function(s) s)

                ' The resolved-state filter applies only when the two include bits are not both
                ' set. With both set, every alert passes. With only IncludeResolved set, only
                ' resolved alerts remain. With neither set, the Else branch keeps only unresolved
                ' alerts.
                If (Command.StatusAlertQuery.Flags And ElvaVo.MFTEnums.AlertFilterFlags.AlertFilterFlags_IncludeResolved) = 0 OrElse _
                    (Command.StatusAlertQuery.Flags And ElvaVo.MFTEnums.AlertFilterFlags.AlertFilterFlags_IncludeUnResolved) = 0 Then
                    If CBool(Command.StatusAlertQuery.Flags And ElvaVo.MFTEnums.AlertFilterFlags.AlertFilterFlags_IncludeResolved) Then
                        result = From s In result Where (s.IsResolved) Select s
                    Else
                        result = From s In result Where Not (s.IsResolved) Select s
                    End If
                End If
                If Command.ScheduleId <> 0 Then
                    result = From s In result Where s.ScheduleId = Command.ScheduleId Select s
                End If
                If Command.RelationId <> 0 Then
                    ' Alerts with this RelationId are excluded only when the RelationsBroken bit
                    ' is set or no ScheduleId was given.
                    If CBool(Command.StatusAlertQuery.Flags And ElvaVo.MFTEnums.AlertFilterFlags.AlertFilterFlags_RelationsBroken) OrElse Command.ScheduleId = 0 Then
                        result = From s In result Where Not (s.RelationId = Command.RelationId) Select s
                    End If
                End If

                If CBool(Command.StatusAlertQuery.Flags And ElvaVo.MFTEnums.AlertFilterFlags.AlertFilterFlags_FolderMatchesRelation) Then
                    ' FolderId is widened with CLng so it compares against the alert's FolderId as
                    ' a Long.
                    result = From s In result Where Not (s.FolderId = CLng(Command.FolderId)) Select s

                End If
                If CBool(Command.StatusAlertQuery.Flags And ElvaVo.MFTEnums.AlertFilterFlags.AlertFilterFlags_FileNameMatchesRelation) Then
                    result = From s In result Where Not (s.FileName = Command.FileName) Select s

                End If

                If CBool(Command.StatusAlertQuery.Flags And ElvaVo.MFTEnums.AlertFilterFlags.AlertFilterFlags_UseScheduleId) Then
                    If Command.ScheduleId <> 0 Then
                        ' Keeps alerts whose EventTime is at or after the matching schedule's
                        ' LastStarted. Without a ScheduleId, the UseScheduleId bit has no effect.
                        result = From s In result Join sch In ctx.Schedules On s.ScheduleId Equals sch.ScheduleId Where s.EventTime >= sch.LastStarted Select s
                    End If

                End If

                ' The database query executes here. Every filter above only extended the
                ' expression.
                Dim localAlerts As List(Of Alert) = EntityHelper.ExecuteLinqQuery(Of List(Of Alert))(Function() result.ToList(), "AlertsList")
                Command.StatusAlerts = New List(Of StatusAlert)
                For Each a As Alert In localAlerts
                    Dim al As New StatusAlert
                    al.AlertId = a.AlertId
                    al.AlertType = a.AlertType
                    ' The alert's FolderId is reported as DestNodeId.
                    al.DestNodeId = a.FolderId
                    al.DisplayPath = a.DisplayPath
                    al.EventCategory = a.EventCategory
                    al.EventSeverity = a.EventSeverity
                    al.EventTime = a.EventTime
                    al.FileName = a.FileName
                    al.Flags = a.Flags
                    al.IsResolved = a.IsResolved
                    al.Message = a.Message
                    al.RelationId = a.RelationId
                    al.ReportTime = a.ReportTime
                    al.ResolvedByUser = a.ResolvedByUser
                    al.ScheduleId = a.ScheduleId
                    Command.StatusAlerts.Add(al)
                Next
            End Using
        Catch ex As Exception
            ' Rethrowing with a bare Throw keeps the original stack trace.
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(loc_func_id)
        End Try
    End Sub
End Class
