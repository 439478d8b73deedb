' Retries unresolved alerts. It picks the matching alert rows, and for each one either forwards a
' status-publish command to the agent running the alert's busy schedule or queues a rescan row in
' QueuedScans. It then marks the handled alerts resolved and publishes the schedule status. The
' whole run holds the LockTables mutex and one database context. The outcome goes back to the
' caller inside the same CommandRequest: the retry count is placed in FolderId, and a response
' text with any problems plus a summary line is placed in CommandText.
Imports System.ServiceProcess
Imports System.IO
Imports System.Data.Entity
Imports System.Data.Entity.Core.Objects
Imports SyncCommonLib.cSyncCommon

Imports SPIComServiceSetLib.ComServiceSet
Imports QuaroTo.ServerSet
Imports ValriRiaLib.ComConfig
Imports ZendaTec.ValueCollection
Imports WelreRix.EntityHelper
Imports SyncSQLDBLib
Imports SyncDBLib.SyncDBAccess
Imports SyncSchedulerLib.Scheduler

Imports XT = SyncSQLDBLib.ExecutionTrace
Imports LL = SPIStdBaseWLib.LocalLog
Imports LLDT = SPIStdBaseWLib.LocalLog_DTrace
Imports S = LandaRia.MELRADEXBase
Imports SX = LandaRia.MELRADEXException
Imports SEC = ElvaVo.SureSyncEnums


Imports SPICommonSource.cSPI
Imports LandaRia.TcSPIBaseSrvPrv

Imports Db = SyncSQLDBLib.cSyncDBCommon.LogDBCommon

Imports ZendaTec

Imports ElvaVo.MELRADEXEnums

Imports ElvaVo.SureSyncEnums



Partial Public Class Scheduler
    ''' <summary>
    ''' Command.ScheduleId, CommandText, RelationId, FolderId, FileName and StatusAlertQuery.Flags
    ''' choose the alerts. CommandText and FolderId are overwritten with the result in the Finally
    ''' block whether the run succeeds or fails.
    ''' </summary>
    Private Sub ProcessRetryAlert(ByVal Command As CommandRequest)
        Dim jStart As Integer
        Dim jResult As Integer = 0
        Dim TotalRetries As Integer = 0
        Dim ResponseString As String = ""
        Try
            jStart = cSPI.MELRADEXEnter("Scheduler.ProcessRetryAlert", S.EnterExitTraceLevels.Normal)
            ' The mutex is acquired before the context opens and released in the Finally block, so
            ' an exception anywhere below still releases it.
            cSyncCommon.LockTables.WaitOne()
            Using ctx = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                Dim AlertList As List(Of Integer) = Nothing
                ' Alerts is a composed query. The filters added below only narrow it, and nothing
                ' is read from the database until the ToList call further down.
                Dim Alerts = From a In ctx.Alerts Where Not a.IsResolved
                             Select a
                'exclude alerts related to other schedules
                If Command.ScheduleId <> 0 Then
                    ' A non-zero ScheduleId limits the alerts to that schedule. Zero takes every
                    ' schedule except the rows with ScheduleId -1.
                    Alerts = From s In Alerts Where s.ScheduleId = Command.ScheduleId
                             Select s
                Else
                    Alerts = From s In Alerts Where s.ScheduleId <> -1
                             Select s
                End If

                ' A comma list of alert ids overrides all the flag-based filters. For example
                ' "12,,15" becomes ids 12 and 15 because empty entries are dropped. Each id goes
                ' through an implicit String-to-Integer conversion, so a non-numeric entry throws
                ' and ends up in the Catch block.
                If Len(Command.CommandText) > 0 Then
                    Dim IdList() As String = Command.CommandText.Split({","}, System.StringSplitOptions.RemoveEmptyEntries)
                    AlertList = New List(Of Integer)
                    For Each Id As String In IdList
                        AlertList.Add(Id)
                    Next
                    Alerts = From s In Alerts Where AlertList.Contains(s.AlertId)
                             Select s
                Else
                    ' This removes the command's own relation when RelationId is set and either
                    ' the IncludeOtherRelations flag is present or no schedule was named.
                    If Command.RelationId <> 0 AndAlso ((Command.StatusAlertQuery IsNot Nothing AndAlso (Command.StatusAlertQuery.Flags And SEC.StatusAlertFlags.IncludeOtherRelations) <> 0) OrElse Command.ScheduleId = 0) Then
                        Alerts = From s In Alerts Where Not s.RelationId = Command.RelationId
                                 Select s
                    End If
                    'exclude alerts related to a FolderId
                    If Command.StatusAlertQuery IsNot Nothing AndAlso (Command.StatusAlertQuery.Flags And SEC.StatusAlertFlags.ExcludeFolderIds) <> 0 Then
                        Alerts = From s In Alerts Where Not s.FolderId = Command.FolderId
                                 Select s
                    End If
                    'exclude alerts related to a source filename 
                    If Command.StatusAlertQuery IsNot Nothing AndAlso (Command.StatusAlertQuery.Flags And SEC.StatusAlertFlags.ExcludeFileNames) <> 0 Then
                        Alerts = From s In Alerts Where Not s.FileName = Command.FileName
                                 Select s
                    End If
                    ' The join keeps only alerts raised since their schedule last started
                    ' (EventTime >= LastStarted). It applies only when a schedule was named.
                    If Command.StatusAlertQuery IsNot Nothing AndAlso (Command.StatusAlertQuery.Flags And SEC.StatusAlertFlags.IncludeOtherSchedules) <> 0 AndAlso Command.ScheduleId <> 0 Then
                        Alerts = From s In Alerts Join sch In ctx.Schedules On s.ScheduleId Equals sch.ScheduleId Where s.EventTime >= sch.LastStarted
                                 Select s
                    End If
                End If
                Dim AlertRecords As List(Of Alert)
                If Command.StatusAlertQuery IsNot Nothing Then
                    ' This materializes the filtered alerts as a list of entities from the same
                    ' context that later receives the QueuedScans rows.
                    AlertRecords = ExecuteLinqQuery(Of List(Of Alert))(Function() Alerts.ToList, "AlertsList")
                Else
                    AlertRecords = ExecuteLinqQuery(Of List(Of Alert))(Function() Alerts.ToList, "AlertsList")
                End If
                ' A single PublishCommand is reused for every alert. Fields set for a busy
                ' schedule, such as JobId, ScheduleId and RelationId, are not reset, so they carry
                ' into later alerts unless overwritten again.
                Dim PublishCommand As New CommandRequest
                PublishCommand.RequestId = Guid.NewGuid
                PublishCommand.CommandType = CommandRequest.CommandTypes.StatusPublish
                PublishCommand.DBGuid = New Guid(cSyncCommon.GetDatabaseGUID(False))
                PublishCommand.PermissionsGranted = PermissionGrantedFlags.None
                PublishCommand.ProgramType = cSPI.MELRADEXProgramId
                PublishCommand.RelationId = 0
                PublishCommand.RequestorGroups = Command.RequestorGroups
                PublishCommand.RequestorMachine = Command.RequestorMachine
                PublishCommand.RequestorUserId = Command.RequestorUserId

                Dim ResolvedAlerts As New List(Of Alert)
                For Each Alert As Alert In AlertRecords
                    ' The destination root falls back to the source root. An alert with neither
                    ' root is skipped and stays unresolved.
                    Dim DestRootId As Guid = Alert.DestRootId
                    If Alert.DestRootId = Guid.Empty Then
                        If Alert.SourceRootId = Guid.Empty Then
                            Continue For
                        End If
                        DestRootId = Alert.SourceRootId
                    End If
                    'Need to determine whether the matching schedule is still busy running another job.
                    'If it is, generate the PublishCommand directly to the machine running the job, instead of the one that generated the alert
                    Dim ComService As SPIComServiceSetLib.ComServiceItem = Nothing
                    ' Only alerts tied to a relation and a file name look up their schedule. For
                    ' those, a Busy or BetweenIntervals status routes the command to the agent
                    ' named by BusyAgentId.
                    If Alert.RelationId > 0 AndAlso Len(Alert.FileName) > 0 Then
                        Dim SchedRow = ExecuteLinqQuery(Of Schedule)(Function() (From sch In ctx.Schedules Where sch.ScheduleId = Alert.ScheduleId
                                                                                 Select sch).FirstOrDefault, "SchedRow")
                        If SchedRow IsNot Nothing Then
                            If SchedRow.Status = SEC.ScheduleStatus_Busy OrElse SchedRow.Status = SEC.ScheduleStatus_BetweenIntervals Then
                                Dim BusyAgentId As Integer = SchedRow.BusyAgentId
                                Dim BusyJobId As Guid = SchedRow.BusyJobId
                                ComService = ServerSet(BusyAgentId).ComService
                                PublishCommand.CommandType = CommandRequest.CommandTypes.StatusPublish
                                PublishCommand.DBGuid = New Guid(cSyncCommon.GetDatabaseGUID(False))
                                PublishCommand.FolderId = SchedRow.DesktopFolderId
                                PublishCommand.JobId = BusyJobId
                                PublishCommand.PermissionsGranted = PermissionGrantedFlags.None
                                PublishCommand.ProgramType = cSPI.MELRADEXProgramId
                                PublishCommand.RelationId = Alert.RelationId
                                PublishCommand.RequestorGroups = Command.RequestorGroups
                                PublishCommand.RequestorMachine = Command.RequestorMachine
                                PublishCommand.RequestorUserId = Command.RequestorUserId
                                PublishCommand.ScheduleId = Alert.ScheduleId
                            End If
                        End If
                    End If
                    ' The root path must match both the relation and the chosen root id. Rows with
                    ' bit 2048 set in Flags are ignored, and a missing row leaves DestRoot
                    ' Nothing.
                    Dim DestRoot = (From rp In ctx.RootPaths.AsNoTracking Where rp.RelationId = Alert.RelationId AndAlso rp.RootPathId = DestRootId AndAlso
                                                                         (rp.Flags And 2048) = 0
                                    Select rp).FirstOrDefault

                    ' An empty display path becomes the relation root "\". This also skips the
                    ' root-prefix checks, so DestRoot may still be Nothing here.
                    If Len(Alert.DisplayPath) = 0 Then
                        PublishCommand.CommandText = "\"
                    Else
                        If Alert.DisplayPath.StartsWith("[") Then
                            ' A leading bracketed prefix is cut off, so "[tag]C:\Data\a.txt" gives
                            ' "C:\Data\a.txt". If there is no "]", IndexOf returns -1, the start
                            ' becomes 0 and the whole string is kept.
                            Dim PromptStart As Integer = Alert.DisplayPath.IndexOf("]"c) + 1
                            PublishCommand.CommandText = Alert.DisplayPath.Substring(PromptStart)
                        Else
                            PublishCommand.CommandText = Alert.DisplayPath
                        End If
                        ' A missing root adds a message to the response and skips the alert, which
                        ' leaves it unresolved.
                        If DestRoot Is Nothing Then
                            Dim Temp As String = String.Format("Failed to find root path for RelationId={0}, DestRootId={1}, SourceRootId={2}", Alert.RelationId, Alert.DestRootId, Alert.SourceRootId)
                            If Len(ResponseString) > 0 Then ResponseString += vbCrLf
                            ResponseString += Temp
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(Temp, True, True)
                            Continue For
                        End If
                        ' The root is stripped case-insensitively. For example,
                        ' "c:\data\Sub\a.txt" with root "C:\Data" gives "\Sub\a.txt". A path
                        ' outside the root is reported and skipped.
                        If PublishCommand.CommandText.ToUpperInvariant.StartsWith(DestRoot.Path.ToUpperInvariant) Then
                            PublishCommand.CommandText = PublishCommand.CommandText.Substring(Len(DestRoot.Path))
                        Else
                            Dim Temp As String = String.Format("Path did not start with the root path for RelationId={0}, DestRootId={1}, SourceRootId={2}", Alert.RelationId, Alert.DestRootId, Alert.SourceRootId)
                            If Len(ResponseString) > 0 Then ResponseString += vbCrLf
                            ResponseString += Temp
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(Temp, True, True)
                            Continue For
                        End If
                    End If
                    ' For roots with bit 512 set, a trailing "~<n>.~~<c>" suffix is removed. For
                    ' example, "\dir\f.txt~42.~~1" (17 characters) has ".~~" at index 13, the last
                    ' "~" before index 12 is at 10, and the result is "\dir\f.txt".
                    If DestRoot IsNot Nothing AndAlso ((DestRoot.Flags And 512) <> 0) AndAlso Len(PublishCommand.CommandText) > 10 Then
                        Dim CommandText As String = PublishCommand.CommandText
                        If CommandText.Substring(CommandText.Length - 4, 3) = ".~~" Then
                            Dim tIdx As Integer = CommandText.LastIndexOf("~"c, CommandText.Length - 5)
                            If tIdx > 0 Then
                                PublishCommand.CommandText = CommandText.Substring(0, tIdx)
                            End If
                        End If
                    End If
                    ' After sending, an ExData of Nothing counts the alert as handled by the busy
                    ' agent. Otherwise the code falls through and queues a local rescan instead.
                    If ComService IsNot Nothing Then
                        PublishCommand.FolderId = CInt(Alert.FolderId)
                        ComService.StatusSendCommand(PublishCommand)
                        If PublishCommand.ExData Is Nothing Then
                            ResolvedAlerts.Add(Alert)
                            TotalRetries += 1
                            Continue For
                        End If
                    End If
                    ' A path ending in "\" is treated as a folder. A folder scan is queued with
                    ' reason 13 and saved right away, and OrigWhenToScan is set to the zero
                    ' database date.
                    If PublishCommand.CommandText.EndsWith("\") Then
                        Dim FileName As String = PublishCommand.CommandText.TrimEnd("*"c).ToUpperInvariant
                        ' RelativeScanPathKey is the upper-cased path cut to the column's maximum
                        ' key length. The full path stays in RelativeScanPath.
                        Dim QueuedScan As New QueuedScan With {
                            .Flags = 0,
                            .FolderId = Alert.FolderId,
                            .OpenRetryCount = 0,
                            .OrigWhenToScan = S.DBDateZero,
                            .Priority = 100,
                            .QueuedScanId = Guid.NewGuid,
                            .RelationId = Alert.RelationId,
                            .RetryCount = 0,
                            .ScanReason = 13,
                            .RelativeScanPath = FileName,
                            .RelativeScanPathKey = S.Left(FileName, SEC.QueuedScan_RelativeScanPathKey_MaxLength),
                            .WhenToScan = DateTime.UtcNow
                        }
                        ctx.QueuedScans.Add(QueuedScan)
                        cSyncDBAccess.SaveChanges(ctx)
                        TotalRetries += 1
                        ResolvedAlerts.Add(Alert)
                    Else
                        ' A file rescan needs both a relation and a root. Without them the alert
                        ' is only logged and stays unresolved.
                        If Alert.RelationId = 0 OrElse DestRootId = Guid.Empty Then
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("No RelationId or DestRootId available for AlertId={0}", Alert.AlertId), True, True)
                        Else
                            ' The file scan uses reason 7, with OrigWhenToScan and WhenToScan both
                            ' set to now. It is only added to the context here and is written by
                            ' the SaveChanges after the loop.
                            Dim QueuedScan = New QueuedScan
                            With QueuedScan
                                Dim RelativePath As String = PublishCommand.CommandText.ToUpperInvariant
                                .Flags = 0
                                .FolderId = Alert.FolderId
                                .OpenRetryCount = 0
                                .OrigWhenToScan = DateTime.UtcNow
                                .Priority = 100
                                .QueuedScanId = Guid.NewGuid
                                .RelationId = Alert.RelationId
                                .RetryCount = 0
                                .ScanReason = 7
                                .RelativeScanPath = RelativePath
                                .RelativeScanPathKey = S.Left(RelativePath, SEC.QueuedScan_RelativeScanPathKey_MaxLength)
                                .WhenToScan = .OrigWhenToScan
                            End With
                            ctx.QueuedScans.Add(QueuedScan)
                            ResolvedAlerts.Add(Alert)
                        End If
                    End If

                Next
                ' This persists the file scans queued in the loop before the alerts are marked
                ' resolved.
                cSyncDBAccess.SaveChanges(ctx)
                For Each Alert As Alert In ResolvedAlerts
                    ' Alerts are resolved by schedule, relation, folder and file name rather than
                    ' by AlertId. This also resolves any other unresolved duplicates for the same
                    ' file, and an alert reached twice adds nothing the second time because of the
                    ' IsResolved=0 test. jResult adds up what each update returns.
                    jResult += cSyncDBAccess.ExecuteSqlCommand(ctx, "Update Alerts Set IsResolved=1 Where IsResolved=0 and ScheduleId=@P0 and RelationId=@P1 and FolderId=@P2 and FileName=@P3",
                                                         Alert.ScheduleId, Alert.RelationId, Alert.FolderId, Alert.FileName)
                Next
                If jResult > 0 Then
                    ' Schedule status is published only when at least one update reported a
                    ' change. It uses the caller's ScheduleId and RelationId, not the values of
                    ' the individual alerts.
                    PublishScheduleStatus(Command.ScheduleId, True, Command.RelationId, 0)
                End If

            End Using
        Catch ex As Exception
            SPICommonSource.SPI_AssertErrAttach(ex, "", "")
            If Len(ResponseString) > 0 Then ResponseString += vbCrLf
            ' An error message is appended rather than replacing earlier root-path messages, so
            ' the caller sees both.
            ResponseString += "Unexpected error while processing retry request. " & SX.MELRADEX_ExceptionMessage(ex)
        Finally
            If Len(ResponseString) > 0 Then ResponseString += vbCrLf
            ' FolderId carries the retry count back to the caller. For example, with 3 queued
            ' retries the text ends with "3 retries queued on <local machine>. ", and larger
            ' counts get group separators from the n0 format.
            Command.FolderId = TotalRetries
            ResponseString += String.Format("{0:n0} retries queued on {1}. ", TotalRetries, SPIStdBaseWLib.MachineName.LocalMachine.ComputerName)
            Command.CommandText = ResponseString
            cSPI.MELRADEXExit(jStart)
            cSyncCommon.LockTables.ReleaseMutex()
        End Try
    End Sub

End Class
