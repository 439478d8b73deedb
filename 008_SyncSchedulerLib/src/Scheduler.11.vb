' Resolves outstanding alerts when a scheduler command asks for it, and sends the outcome back
' through the same command object. ProcessSatisfyAlert builds a query over unresolved alerts and
' narrows it by schedule. It then applies either an explicit ID list or flag-driven exclusions.
' Each match is stamped as resolved by the requesting user and machine, the changes are saved, and
' schedule status is published. The resolved count and a summary message are written into the
' command's FolderId and CommandText fields, which serve as the reply.
#Region "Imports"

Imports System.Collections.Generic
Imports LandaRia
Imports System.Data.SqlClient
Imports QuaroTo
Imports SPIComServiceSetLib
Imports SPILicenseLib
Imports SPIStdBaseWLib
Imports SyncCommonLib.SureSyncCommon
Imports ValriRiaLib.SyncComConfig
Imports ZendaTec
Imports SyncSQLDBLib
Imports SyncObjSecurityLib
Imports WelreRix
Imports GalbeTec

#End Region

Partial Public Class Scheduler

#Region "Member variables"

#End Region

#Region "Command Processing"
    Private Sub ProcessSatisfyAlert(Command As CommandRequest)
        Dim nTotalAlert As Integer
        Dim sMessage As String = ""
        Dim hThread As Integer
        Try
            ' Enter here is paired with Exit in Finally, so the trace bracket stays balanced even
            ' when an error occurs.
            hThread = cSPI.MELRADEXEnter("Scheduler.ProcessSatisfyAlert")
            Using ctx As SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False)
                Dim a = Command
                ' The query is composed lazily: each filter below adds a Where clause, and nothing
                ' runs until ToList.
                Dim AlertsList = From s In ctx.Alerts Where Not s.IsResolved

                ' A ScheduleId of zero leaves alerts from every schedule in scope.
                If a.ScheduleId <> 0 Then
                    AlertsList = From s In AlertsList Where s.ScheduleId = a.ScheduleId
                End If

                ' An explicit ID list replaces all flag filters. For example, "3,,7" yields 3 and
                ' 7 because empty entries are dropped. A non-numeric entry makes CInt throw, which
                ' lands in Catch with nothing resolved.
                If Len(a.CommandText) > 0 Then
                    Dim SplitList() As String = a.CommandText.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim AlertIdList As New List(Of Integer)
                    For Each Value As String In SplitList
                        AlertIdList.Add(CInt(Value))
                    Next
                    AlertsList = From s In AlertsList Where AlertIdList.Contains(s.AlertId)
                Else
                    ' Filters
                    If a.RelationId <> 0 Then
                        ' Alerts of the command's relation are excluded when flag 16 is set or
                        ' when no schedule is given.
                        If (a.StatusAlertQuery IsNot Nothing AndAlso (a.StatusAlertQuery.Flags And 16) <> 0) OrElse a.ScheduleId = 0 Then
                            AlertsList = From s In AlertsList Where s.RelationId <> a.RelationId
                        End If
                    End If

                    If a.StatusAlertQuery IsNot Nothing AndAlso (a.StatusAlertQuery.Flags And 4) <> 0 Then ' Exclude Scheduled Folder Alerts
                        AlertsList = From s In AlertsList Where s.FolderId <> a.FolderId
                    End If

                    If a.StatusAlertQuery IsNot Nothing AndAlso (a.StatusAlertQuery.Flags And 8) <> 0 Then
                        AlertsList = From s In AlertsList Where s.FileName <> a.FileName
                    End If

                    If a.StatusAlertQuery IsNot Nothing AndAlso (a.StatusAlertQuery.Flags And 32) <> 0 AndAlso a.ScheduleId <> 0 Then
                        ' Joining each alert to its schedule keeps only alerts raised at or after
                        ' that schedule's LastStarted.
                        AlertsList = From s In AlertsList Join sch In ctx.Schedules On s.ScheduleId Equals sch.ScheduleId Where s.EventTime >= sch.LastStarted Select s
                    End If
                End If


                Dim alerts As List(Of Alert)
                If a.StatusAlertQuery IsNot Nothing Then
                    alerts = EntityHelper.ExecuteLinqQuery(Of List(Of Alert))(Function() AlertsList.ToList(), "AlertsList")
                Else
                    alerts = EntityHelper.ExecuteLinqQuery(Of List(Of Alert))(Function() AlertsList.ToList(), "AlertsList")
                End If

                ' The resolver label takes the form "user on machine", for example "u1 on m1".
                Dim sBy As String = String.Format("{0} on {1}", a.RequestorUserId, a.RequestorMachine)

                For Each a2 As Alert In alerts
                    a2.IsResolved = True
                    a2.ResolvedByUser = sBy
                    a2.ReportTime = DateTime.UtcNow
                Next

                ' The count is whatever SaveChanges returns, not the size of the alerts list.
                nTotalAlert += cSyncDBAccess.SaveChanges(ctx)

                PublishScheduleStatus(Command.ScheduleId, True, Command.RelationId, 0)
            End Using
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            If Len(sMessage) > 0 Then sMessage = sMessage + vbCrLf
            sMessage = sMessage + "Unexpected error while processing satisfy alert request. " + MELRADEXException.MELRADEX_ExceptionMessage(ex)

        Finally
            If Len(sMessage) > 0 Then sMessage = sMessage + vbCrLf
            ' FolderId is reused to carry the count back to the requester. After an error it
            ' reports 0, and the message ends with the count line after any error text.
            Command.FolderId = nTotalAlert
            sMessage = sMessage + String.Format("{0:n0} alerts marked as resolved on {1}. ", nTotalAlert, MachineName.LocalMachine.ComputerName)
            Command.CommandText = sMessage
            cSPI.MELRADEXExit(hThread)
        End Try
    End Sub

#End Region

End Class
