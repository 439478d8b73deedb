' Resolves a remote job's JobKey to a local schedule id, looking first in the shared in-memory
' map, then in the Schedules table, and otherwise inserting a new remote-type schedule row under
' the "LogReceiver" desktop folder. The whole lookup-or-insert runs while holding the LockTables
' mutex, which Finally releases, so two threads with the same JobKey cannot both miss the map and
' both add it. Each new mapping is cached and then pushed out through PublishRemoteToLocalValues.
' Any exception goes to SPI_AssertNotify, and the caller gets 0.
Imports System.ServiceProcess
Imports System.IO.Pipes
Imports System.Security.Principal
Imports System.Threading
Imports LandaRia.MELRADEXBase
Imports SPICommonSource
Imports ElvaVo.SureSyncEnums
Imports ZendaTec

Partial Public Class Scheduler

    ''' <summary>
    ''' Returns the local ScheduleId, or 0 when the LogReceiver folder is missing or any step
    ''' throws. The ScheduleId argument is not used for the lookup; it is only stored as
    ''' BusyProcessId on a newly created row.
    ''' </summary>
    Private Function ConvertRemoteScheduleId(ByVal Command As CommandRequest, ByVal ScheduleId As Integer) As Integer
        Dim Ent As Integer
        Dim SchedRow As SyncSQLDBLib.Schedule
        Dim ResultScheduleId As Integer = 0
        Try
            ' Ent pairs this trace entry with the MELRADEXExit call in Finally.
            Ent = cSPI.MELRADEXEnter("Scheduler." + System.Reflection.MethodBase.GetCurrentMethod().Name, EnterExitTraceLevels.Normal)
            'Look up remote ScheduleId in in-memory table.
            cSyncCommon.LockTables.WaitOne()

            'May have multiple threads requesting this, so the table is shared.
            Dim RemoteJobInfo As RemoteJobInfo = Nothing
            ' A cache hit returns at once, with no database access and no republishing.
            If m_RemoteToLocalValues.TryGetValue(Command.JobKey, RemoteJobInfo) Then
                ResultScheduleId = RemoteJobInfo.LocalScheduleId
            Else
                Using dbContext = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                    ' SingleOrDefault throws if two rows share the JobKey; the Catch then leaves
                    ' the result at 0.
                    SchedRow = WelreRix.EntityHelper.ExecuteLinqQuery(Function() dbContext.Schedules.Where(Function(s) s.JobKey = Command.JobKey).SingleOrDefault, "SchedRow")
                    If SchedRow IsNot Nothing Then
                        'Row exists, no need to add it.
                        ResultScheduleId = SchedRow.ScheduleId
                        RemoteJobInfo = New RemoteJobInfo With {.LocalScheduleId = ResultScheduleId}
                        ' Dictionary.Add throws on a duplicate key; holding the mutex since
                        ' TryGetValue keeps another thread from adding this key in between.
                        m_RemoteToLocalValues.Add(Command.JobKey, RemoteJobInfo)
                        'Update shared memory.
                        PublishRemoteToLocalValues()
                        ' Exit Try jumps straight to Finally, so a mapping found in the database
                        ' is published here before leaving.
                        Exit Try
                    Else
                        'If row doesn't exist, we need to create a Schedule row for it.
                        Dim DFRow = WelreRix.EntityHelper.ExecuteLinqQuery(Function() (dbContext.DesktopFolders.Where(Function(folders) folders.FolderDescription = "LogReceiver")).SingleOrDefault, "SchedRow")
                        ' With no folder nothing is saved or cached, so the result stays 0 and a
                        ' later call tries the whole lookup again.
                        If DFRow Is Nothing Then
                            If cSPI.cMELRADEXLog.LogIsActive Then
                                cSPI.cMELRADEXLog.InsertMsg("Cannot save log records because there is no DesktopFolder record for LogReceiver.", True, True)
                            End If
                            Exit Try
                        End If
                        'Add record with all the "common fields".
                        SchedRow = New SyncSQLDBLib.Schedule
                        With SchedRow
                            .AlterDate = DateTime.UtcNow
                            .AlterUser = Command.RequestorUserId + " on " + Command.RequestorMachine
                            .BusyAgentId = Me.ServerSet.LocalServer.ServerId
                            .BusyJobId = Command.JobId
                            .BusyMachine = Command.RequestorMachine
                            .BusyProcessId = ScheduleId
                            ' The calendar fields are strings with one '1' per slot: 32 for Days,
                            ' 12 for Months, 7 for Weekdays and 5 for Weeks.
                            .Days = New String("1"c, 32)
                            .Description = ""
                            .DesktopFolderId = DFRow.DesktopFolderId
                            .EventLogLevel = 0
                            .ExecId = 0
                            .FailCount = 0
                            .FilterFileSize = 0
                            .Flags = 72
                            .JobKey = Command.JobKey
                            .LastBytesPerSecond = 0
                            .LastCompleted = DBDateZero
                            .LastDuration = 0
                            .LastNumFiles = 0
                            .LastNumFilesScanned = 0
                            .LastStarted = DBDateZero
                            .LoggingLevel = 0
                            .LogPath = ""
                            .MaxErrorForScript = 20
                            .Months = New String("1"c, 12)
                            .NextExecution = DBDateZero
                            .NextSchedExec = DBDateZero
                            .NextSecurityId = 1
                            .PriorityId = 0
                            .Repeat = 0
                            .RepeatInterval = 0
                            .RepeatUntil = 0
                            .RetryCount = 0
                            .RetryWait = 300
                            .RunTime = 0
                            .SchedInterval = 0
                            .SchedServer = SPIStdBaseWLib.MachineName.LocalMachine.ComputerNameUpper
                            ' The id comes from the ScheduleId control-number counter rather than
                            ' from the database. It is therefore known before SaveChanges and is
                            ' read back unchanged afterwards.
                            .ScheduleId = CInt(cSyncDBAccess.ControlNumIncrement("ScheduleId", 1, False, 0, 0))
                            .ScheduleName = Command.FileName
                            .SchedulerUsed = SPIStdBaseWLib.MachineName.LocalMachine.ComputerNameUpper
                            .ScheduleType = ScheduleType.Remote
                            .ScriptOnFinish = ""
                            .ScriptOnStart = ""
                            .ScriptWait = 0
                            .StatsResetInterval = 0
                            .Status = ScheduleStatus_Waiting
                            .Terminate = DBDateZero
                            .UserId = "System"
                            .Weekdays = New String("1"c, 7)
                            .Weeks = New String("1"c, 5)
                        End With
                        dbContext.Schedules.Add(SchedRow)
                        ' If the save throws, the map is left untouched and the function returns
                        ' 0, so the next request retries the insert.
                        cSyncDBAccess.SaveChanges(dbContext)
                        'Return ScheduleId.
                        ResultScheduleId = SchedRow.ScheduleId

                        'Add row to local ScheduleId table.
                        RemoteJobInfo = New RemoteJobInfo With {.LocalScheduleId = ResultScheduleId}
                        ' The mapping is cached only after a successful save.
                        ' PublishRemoteToLocalValues below then shares it.
                        m_RemoteToLocalValues.Add(Command.JobKey, RemoteJobInfo)
                    End If
                End Using

                'Update shared memory.
                PublishRemoteToLocalValues()
            End If
        Catch ex As Exception
            'Log the error and keep going.
            SPI_AssertNotify(ex, "", "")
        Finally
            ' Finally also runs on both Exit Try paths, so the trace is always closed and the
            ' mutex always released.
            cSPI.MELRADEXExit(Ent)
            'Release the table lock.
            cSyncCommon.LockTables.ReleaseMutex()
        End Try
        ' A 0 here means no mapping was found or created.
        Return ResultScheduleId
    End Function

End Class
