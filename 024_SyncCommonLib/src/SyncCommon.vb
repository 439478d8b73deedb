' Central logging, options and scheduling logic of the shared sync component. LogEvent turns each
' event into a server log agent record (through SendLogToScheduler), a queued JobLog row that is
' flushed to the database in batches, an alert through AlertMessage, a trace line and an NT event
' log entry. It also counts errors to fail or terminate the job. SyncOptionsGet and SyncOptionsSet
' move options between fields, the current user's registry key and Options.xml. Reschedule and
' RescheduleSQL load a TSchedList from a Schedule row and walk dates with
' GetNextExecutionDateAndTime and GetNextExecutionDate. Most methods bracket their work with cSPI
' trace enter/exit calls, and the constructor must set cSPI before any of them runs.
Option Explicit On
Option Strict On
Imports System.IO
Imports SyncSQLDBLib
Imports LandaRia
Imports SPIEMailLib
Imports ElvaVo
Imports ElvaVo.SureSyncEnums
Imports ZendaTec
Imports Microsoft.Win32
Imports SPIStdBaseWLib
Imports SPIComServiceSetLib
Imports WelreRix
Imports System.Data.OleDb
Imports System.Data.Entity

Partial Public Class SyncCommon
Implements IDisposable
    Private Const ModuleName As String = "SyncCommon"
    ''' <summary>
    ''' Seconds24Hours is 86400. It serves as the end of a whole-day monitor interval, both for the
    ''' default interval and for rows stored with an EndTime of 0.
    ''' </summary>
    Public Const Seconds1Hour As Double = 3600
    Public Const Seconds24Hours As Double = 24 * Seconds1Hour

    ''' <summary>
    ''' Limits on Error-level and Failed-level event counts. SyncOptionsGet can replace them from
    ''' Options.xml. When m_MaxWarnErrors is found at 0, LogEvent resets it to 500 and also resets
    ''' m_MaxSevereErrors to 50 if that is 0. A m_MaxSevereErrors of 0 disables the early drop of
    ''' events once the severe limit is reached.
    ''' </summary>
    Private m_MaxWarnErrors As Integer = 500
    Private m_MaxSevereErrors As Integer = 50
    ''' <summary>
    ''' When True (the constructor default), every JobLog row queued by LogEvent is written to the
    ''' database at once instead of waiting for a batch of 50 or a Warning-level event.
    ''' </summary>
    Private m_FlushEachLogEvent As Boolean
    Private m_OptUITraceFolder As String = ""
    Private m_cSyncDBAccess As SyncSQLDB
    ''' <summary>
    ''' Held as Integer rather than the enum so that Interlocked.CompareExchange in the SyncStatus
    ''' setter can update it atomically.
    ''' </summary>
    Private m_SyncStatus As Integer
    ''' <summary>
    ''' One CommandRequest is reused for every send to the server log agent. SendLogToScheduler
    ''' overwrites its fields each time and reads ExData back from the same object after
    ''' StatusSendCommand returns, so two sends must not overlap on one instance.
    ''' </summary>
    Private m_ServerLogEventCommand As CommandRequest = New CommandRequest
    ''' <summary>
    ''' JobLog rows waiting to be saved. Every access is inside SyncLock on the list itself.
    ''' LogEvent appends one row, and the flush path copies the whole list and clears it in one
    ''' locked step, so no row can be added between the copy and the clear.
    ''' </summary>
    Public ReadOnly Property JobLogQueue As List(Of SyncSQLDBLib.JobLog) = New List(Of SyncSQLDBLib.JobLog)
    ''' <summary>
    ''' Shared across all instances and overwritten by each constructor. As a result, NT event log
    ''' writes from any instance go through the SPIBaseW given to the most recently built one.
    ''' </summary>
    Friend Shared g_cSPIW As SPIBaseW
    ''' <summary>
    ''' LogEvent raises JobFailed for events at Severity_Failed or above. It raises EventLogged for
    ''' Warning or above when the caller leaves RaiseEventLogged True; this happens before any
    ''' LogEventFilter check, and the CallingProgram argument carries a stack trace string.
    ''' </summary>
    Public Event JobFailed(ByVal Sender As SyncCommon, ByVal Severity As MELRADEXBase.EventSeverity)
    Public Event EventLogged(ByVal EventSeverity As MELRADEXBase.EventSeverity, ByVal EventCategory As MELRADEXBase.EventCategory, ByVal CallingProgram As String)
    Public Property LocalSchedulerIsActive As Boolean
    Public Property LocalAgent As ComServiceItem
    Public Property ServerLogAgent As ComServiceItem
    ''' <summary>
    ''' Set only by GetDatabaseGUID through its backing field. SendLogToScheduler copies it into
    ''' commands for external jobs, where it stays Guid.Empty until GetDatabaseGUID has run.
    ''' </summary>
    Public ReadOnly Property DatabaseGUID As System.Guid
    ''' <summary>
    ''' True means the server log agent is required. A lost agent or a failed send then sets
    ''' SyncStatus to SyncTerminated, and LogEvent may log a Failed ComServices event. False marks
    ''' log commands as ExternalJob and attaches job statistics and schedule details.
    ''' </summary>
    Public Property MustConnectToServerLogAgent As Boolean = True
    Public Property JobStatistics As JobStatistics

    ''' <summary>
    ''' Severity_None stands for "not set". The getter then takes LogEventFilter, casts it to a
    ''' severity and caches it. If LogEventFilter itself holds the value of Severity_None, the
    ''' fallback repeats on every read.
    ''' </summary>
    Private _ServerLogEventSeverity As MELRADEXBase.EventSeverity = MELRADEXBase.EventSeverity.Severity_None
    Public Property ServerLogEventSeverity As MELRADEXBase.EventSeverity
        Get
            If _ServerLogEventSeverity = MELRADEXBase.EventSeverity.Severity_None Then
                Me._ServerLogEventSeverity = CType(LogEventFilter, MELRADEXBase.EventSeverity)
            End If
            Return _ServerLogEventSeverity
        End Get
        Set(value As MELRADEXBase.EventSeverity)
            Me._ServerLogEventSeverity = value
        End Set
    End Property
    ''' <summary>
    ''' A nonzero ExecId makes LogEvent leave messages without the program-name prefix. The value is
    ''' also stored in every JobLog row.
    ''' </summary>
    Public ExecId As Integer
    Public ScheduleId As Integer
    Public Property JobKey As System.Guid
    Public SchedLastStarted As DateTime
    ''' <summary>
    ''' Events below this severity are left out of the JobLog table unless forced. They can still
    ''' reach the server log agent, the alert table and the NT event log.
    ''' </summary>
    Public LogEventFilter As Integer
    ''' <summary>
    ''' Threshold for NT event log entries; Severity_None turns them off. LogEvent also forces an
    ''' entry whenever its own processing fails.
    ''' </summary>
    Public NTLogLevel As MELRADEXBase.EventSeverity = MELRADEXBase.EventSeverity.Severity_Error
    ''' <summary>
    ''' High-water marks of event severity. LogEvent raises each one to the severity of any event
    ''' above it and does not lower them.
    ''' </summary>
    Public MaxAlertErrorLevel As MELRADEXBase.EventSeverity
    Public MaxScriptErrorLevel As MELRADEXBase.EventSeverity
    Public HideFrameworkVersionDialog As Boolean
    ''' <summary>
    ''' Guards database and schedule work in GetDatabaseGUID, LogEvent, Reschedule, RescheduleSQL
    ''' and LoadMonitorIntervals, with each WaitOne paired with ReleaseMutex in a Finally. LogEvent
    ''' calls itself to flush while holding the lock, and RescheduleSQL calls Reschedule while
    ''' holding it. A second WaitOne from the owning thread therefore must not block.
    ''' </summary>
    Public LockTables As MELRADEXMutexTraced = New MELRADEXMutexTraced("LockTables")
    ''' <summary>
    ''' Defaults for the options that SyncOptionsGet reads from the registry; a missing registry
    ''' value keeps the default given here.
    ''' </summary>
    Public optUNCPaths As Boolean = True
    Public optConfirmDelete As Boolean = True
    Public optConfirmCancel As Boolean = True
    Public optSmallButtons As Boolean = True
    Public optSmallTreeIcons As Boolean = True
    Public optRefreshInterval As Integer = 0
    Public optDefaultTime As Double = 0
    Public optPreviewPrompt As Boolean = False
    Public OptTraceUserInterface As Boolean

    ''' <summary>
    ''' The GUID is cached in a Static local, which VB keeps per instance for a non-Shared method;
    ''' DiffDB True clears the cache so the value is read again. On a miss the stored control value
    ''' is read. When it is absent (the Guid.Empty default comes back), a new GUID is created and
    ''' stored, so later reads from any instance get the same one. The string is also parsed into
    ''' DatabaseGUID. Errors are rethrown after being attached, and the Finally logs the value and
    ''' releases LockTables.
    ''' </summary>
    Public Function GetDatabaseGUID(Optional ByVal DiffDB As Boolean = False) As String
        Static s_DatabaseGUID As String = ""

        Dim TraceProcId As Integer
        Try

            TraceProcId = cSPI.MELRADEXEnter("SyncCommon.GetDatabaseGUID")
            LockTables.WaitOne()
            If DiffDB Then
                s_DatabaseGUID = ""
            End If

            If Len(s_DatabaseGUID) <= 0 Then
                s_DatabaseGUID = Me.cSyncDBAccess.ControlValueGet("DatabaseGUID", System.Guid.Empty.ToString)
                If s_DatabaseGUID = System.Guid.Empty.ToString Then
                    s_DatabaseGUID = System.Guid.NewGuid().ToString
                    Me.cSyncDBAccess.ControlValueSet("DatabaseGUID", s_DatabaseGUID)
                End If

                _DatabaseGUID = New Guid(s_DatabaseGUID)

            End If

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.cMELRADEXLog.InsertMsg("DatabaseGUID=" & s_DatabaseGUID, True)
            cSPI.MELRADEXExit(TraceProcId)
            LockTables.ReleaseMutex()
        End Try
        Return s_DatabaseGUID
    End Function

    ''' <summary>
    ''' Attaches the exception as the current error first, so the main overload, called with an
    ''' empty description, takes its text, number and source from it. Severity and category come
    ''' from the exception, and the time is the current UTC time. A Nothing SourceRootId arrives as
    ''' a Guid? holding Guid.Empty.
    ''' </summary>
    Public Sub LogEvent(ByVal SPIex As MELRADEXException, _
                        Optional ByVal AgentName As String = "", _
                        Optional ByVal FileName As String = "", Optional ByVal ForceEntry As Boolean = False, _
                        Optional ByVal BytesCopied As Long = 0, Optional ByVal Duration As Double = 0, _
                        Optional ByVal RelationId As Integer = -1, _
                        Optional ByVal SourceRootId As Guid = Nothing, Optional ByVal DestRootId As Guid? = Nothing, _
                        Optional ByVal FolderId As Int64 = 0, Optional ByVal DisplayPath As String = "", _
                        Optional ByVal AlertType As MFTEnums.AlertFilter_FilterTypes = Nothing)
        With SPIex

            cSPI.MELRADEX_ErrAttach(0, , False, -1, False, , , SPIex)

            Me.LogEvent(.EventSeverity, .EventCategory, , DateTime.UtcNow, FileName, ForceEntry, AgentName, , BytesCopied, Duration,
                        RelationId, , , SourceRootId, DestRootId, FolderId, DisplayPath, AlertType)

        End With
    End Sub
    ''' <summary>
    ''' Records one event in up to five places (server log agent, JobLog table, alert table, trace
    ''' log and NT event log) and updates the error counters and SyncStatus. LockTables is held from
    ''' the first block until the last Finally. The three Try blocks run in order, and a failure in
    ''' one does not skip the next. With OnlyFlushLog True the call only pushes pending agent
    ''' records and queued JobLog rows, then skips the later blocks.
    ''' </summary>
    Public Sub LogEvent(Optional ByVal EventSeverity As MELRADEXBase.EventSeverity = Nothing, _
                        Optional EventCategory As MELRADEXBase.EventCategory = Nothing, _
                        Optional ByVal EventDesc As String = "", Optional EventTime As DateTime? = Nothing, _
                        Optional ByVal FileName As String = "", Optional ByVal ForceEntry As Boolean = False, _
                        Optional ByVal AgentName As String = "", _
                        Optional ByVal ForceErrUse As Boolean = False, _
                        Optional ByVal BytesCopied As Long = 0, Optional ByVal Duration As Double = 0, _
                        Optional ByVal RelationId As Integer = -1, Optional ByVal OnlyFlushLog As Boolean = False, _
                        Optional ByVal RaiseEventLogged As Boolean = True, _
                        Optional ByVal SourceRootId As Guid? = Nothing, Optional ByVal DestRootId As Guid? = Nothing, _
                        Optional ByVal FolderId As Int64 = 0, Optional ByVal DisplayPath As String = "", _
                        Optional ByVal AlertType As MFTEnums.AlertFilter_FilterTypes = Nothing)
        Dim LogEntryType As EventLogEntryType
        Dim SendToSchedulerFailed As Boolean
        Dim NTLogEntry As Boolean
        Static LastNumSYFailuresPosted As DateTime = DateTime.UtcNow
        ' Per-instance event counter; -1 means it has not yet been seeded from the program id. The
        ' agent record takes the value before the increment and the JobLog row takes it after. For
        ' the Desktop program, the first event sends 10000 to the agent and stores 10001. Events
        ' dropped by LogEventFilter do not increment it.
        Static NextLogEventNumber As Integer = -1
        Dim ErrMsg As String = ""
        Dim StackTrace As String = ""
        Dim EventSource As String = ""

        Dim pos1 As Integer
        Dim ErrNumber As Integer

        ' Normalises the optional nullable arguments so later .Value reads cannot fail. DBDateZero
        ' is a placeholder that is replaced by the current UTC time further down.
        If Not EventTime.HasValue Then EventTime = MELRADEXBase.DBDateZero
        If Not SourceRootId.HasValue Then SourceRootId = System.Guid.Empty
        If Not DestRootId.HasValue Then DestRootId = System.Guid.Empty

        Try

            LockTables.WaitOne()

            If OnlyFlushLog Then
                ' Nothing tells SendLogToScheduler to send whatever agent records it has queued.
                ' Its failure is remembered for the final block.
                SendToSchedulerFailed = Not Me.SendLogToScheduler(Nothing)
                If Me.cSyncDBAccess Is Nothing Then
                    Exit Try
                End If

                LastNumSYFailuresPosted = DateTime.UtcNow.AddSeconds(30)
                Dim JLE As List(Of SyncSQLDBLib.JobLog)
                ' The rows are copied and the list cleared under the lock, then saved outside it,
                ' so logging threads are not held up by the database write. With nothing queued,
                ' the save is skipped.
                SyncLock JobLogQueue
                    JLE = New List(Of SyncSQLDBLib.JobLog)(Me.JobLogQueue)
                    Me.JobLogQueue.Clear()
                End SyncLock
                If JLE.Count = 0 Then
                    Exit Try
                End If
                ' All queued rows are inserted through one context and saved with a single
                ' SaveChanges.
                Using cn As SyncSQLDBLib.SureSyncEntities = Me.cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0)

                    cn.JobLogs.AddRange(JLE)
                    Me.cSyncDBAccess.SaveChanges(cn)
                End Using
                Exit Try
            End If

            ' Event numbers start at a base per program (Desktop 10000, Scheduler 20000, ComRemote
            ' 30000, Preview 40000, others 0). The base is set on the first call that is not a
            ' flush.
            If NextLogEventNumber < 0 Then
                Select Case cSPI.MELRADEXProgramId
                    Case MELRADEXBase.MELRADEXProgramIds.SPI_Desktop
                        NextLogEventNumber = 10000
                    Case MELRADEXBase.MELRADEXProgramIds.SPI_Scheduler
                        NextLogEventNumber = 20000
                    Case MELRADEXBase.MELRADEXProgramIds.SPI_ComRemote
                        NextLogEventNumber = 30000
                    Case MELRADEXBase.MELRADEXProgramIds.SPI_Preview
                        NextLogEventNumber = 40000
                    Case Else
                        NextLogEventNumber = 0
                End Select
            End If

            ' Once the severe-error count has reached a nonzero limit, the agent record and JobLog
            ' row are skipped. The alert, counter and NT log block below still runs.
            If Me.SevereErrors >= m_MaxSevereErrors AndAlso m_MaxSevereErrors > 0 Then
                Exit Try
            End If

            ' A severity or category of Nothing (0) means take it from the current error held by
            ' cSPI.
            If EventSeverity = Nothing Then
                EventSeverity = cSPI.SPIErr_EventSeverity
            End If
            If EventCategory = Nothing Then
                EventCategory = cSPI.SPIErr_EventCategory
            End If
            ' Decided before the message is built. A failure later in this block sets it to True
            ' regardless.
            NTLogEntry = (EventSeverity >= Me.NTLogLevel AndAlso Me.NTLogLevel <> MELRADEXBase.EventSeverity.Severity_None)
            If EventSeverity > Me.MaxAlertErrorLevel Then
                Me.MaxAlertErrorLevel = EventSeverity
            End If
            If EventSeverity > Me.MaxScriptErrorLevel Then
                Me.MaxScriptErrorLevel = EventSeverity
            End If

            If EventTime <= MELRADEXBase.DBDateZero Then
                EventTime = DateTime.UtcNow
            End If

            ' Without an explicit alert type, the last exception's AppValue1 supplies one; a 0
            ' there leaves the choice to the category rules below.
            If AlertType = Nothing Then
                AlertType = CType(cSPI.MELRADEXErr_LastException.AppValue1, MFTEnums.AlertFilter_FilterTypes)
            End If
            ' An empty description uses the current error description alone. Otherwise the error
            ' description is appended on a new line, but only when it is not already in the text
            ' and the event is above Information or ForceErrUse is set. For example, "Copy
            ' stopped" with error text "Access denied" above Information gives "Copy stopped",
            ' CRLF, "Access denied".
            ErrMsg = EventDesc
            If Len(ErrMsg) = 0 Then
                ErrMsg = cSPI.MELRADEXErr_Description
            ElseIf Len(cSPI.MELRADEXErr_Description) <> 0 Then
                If InStr(ErrMsg, cSPI.MELRADEXErr_Description) = 0 Then
                    If ForceErrUse OrElse EventSeverity > MELRADEXBase.EventSeverity.Severity_Information Then
                        ErrMsg &= vbCrLf & cSPI.MELRADEXErr_Description
                    End If
                End If
            End If

            ' With no file name given, the message is searched from its end for the text of
            ' message 3335. The file name is taken from five characters after where that text
            ' starts, and the message is cut just before it. If the text starts at position 21,
            ' the file name begins at position 26 and the message keeps its first 20 characters.
            If Len(FileName) = 0 Then
                pos1 = InStrRev(ErrMsg, SPI_Msg(3335))
                If pos1 <> 0 Then
                    FileName = Mid(ErrMsg, pos1 + 5)
                    ErrMsg = Left(ErrMsg, pos1 - 1)
                End If
            End If

            With FileName.ToUpperInvariant
                If .StartsWith("FTP://") OrElse .StartsWith("SFTP://") OrElse .StartsWith("FTPS://") Then
                    FileName = Replace(FileName, "\", "/")
                End If
            End With

            ' Clearing the error before ErrNumber and EventSource are read keeps a stale error
            ' number and source off information-level events; ForceErrUse keeps them.
            If EventSeverity <= MELRADEXBase.EventSeverity.Severity_Information AndAlso Not ForceErrUse Then
                cSPI.MELRADEX_ErrClear()
            End If

            ErrNumber = cSPI.SPIErr_Number
            EventSource = cSPI.SPIErr_Source

            ' Outside a job run (ExecId 0), the message gets the program name and ": " in front,
            ' unless it already starts with that name.
            If Me.ExecId <> 0 Then
            ElseIf Left(ErrMsg, Len(cSPI.MELRADEX_ProgramName)) <> cSPI.MELRADEX_ProgramName Then
                ErrMsg = cSPI.MELRADEX_ProgramName & ": " & ErrMsg
            End If

            ' Raised before the LogEventFilter check, so listeners also see warnings that are
            ' never stored in the JobLog table.
            If EventSeverity >= MELRADEXBase.EventSeverity.Severity_Warning AndAlso RaiseEventLogged Then
                RaiseEvent EventLogged(EventSeverity, EventCategory, MELRADEXBase.StackTrace(cSPI.DebugMode, 2))
            End If

            ' An agent record is built only when ServerLogAgent is set and the event reaches
            ' ServerLogEventSeverity or is forced. SendLogToScheduler then decides whether to send
            ' it now or queue it.
            If EventSeverity >= Me.ServerLogEventSeverity OrElse ForceEntry Then
                If Me.ServerLogAgent IsNot Nothing Then
                    Dim sendLogRecord As New LogRecord
                    sendLogRecord.AgentName = AgentName
                    sendLogRecord.BytesCopied = BytesCopied
                    sendLogRecord.Duration = Duration
                    sendLogRecord.ErrNum = ErrNumber
                    sendLogRecord.EventCategory = EventCategory
                    sendLogRecord.EventDesc = ErrMsg
                    sendLogRecord.EventNum = NextLogEventNumber
                    sendLogRecord.EventSeverity = EventSeverity
                    sendLogRecord.EventSource = StackTrace
                    sendLogRecord.EventTime = EventTime.Value
                    sendLogRecord.FileName = FileName
                    sendLogRecord.Flags = 0
                    sendLogRecord.MsgNum = 0
                    sendLogRecord.RelationId = RelationId
                    sendLogRecord.ScheduleId = Me.ScheduleId
                    SendToSchedulerFailed = Not Me.SendLogToScheduler(sendLogRecord)
                End If
            End If

            ' An event below LogEventFilter that is not forced gets no JobLog row and no
            ' event-number increment. The alert, counting and NT log block still runs for it.
            If EventSeverity < Me.LogEventFilter AndAlso Not ForceEntry Then
                Exit Try
            End If

            ' The recorded source grows with severity. An existing error source is kept; otherwise
            ' Error and above get a full stack trace, Warning gets one stack frame, and lower
            ' severities get nothing.
            If EventSeverity >= MELRADEXBase.EventSeverity.Severity_Error Then
                If Len(EventSource) = 0 Then
                    EventSource = MELRADEXBase.StackTrace(cSPI.DebugMode, 2)
                End If
                StackTrace = EventSource
            ElseIf EventSeverity = MELRADEXBase.EventSeverity.Severity_Warning Then
                If Len(EventSource) = 0 Then
                    EventSource = MELRADEXBase.StackFrame(cSPI.DebugMode, 2)
                End If
                StackTrace = EventSource
            Else
                StackTrace = String.Empty
            End If

            ' Strips a single leading CRLF, so CRLF followed by "Disk full" is stored as "Disk
            ' full".
            If Left(ErrMsg, Len(vbCrLf)) = vbCrLf Then
                ErrMsg = Right(ErrMsg, Len(ErrMsg) - Len(vbCrLf))
            End If

            NextLogEventNumber = NextLogEventNumber + 1

            ' Rows are queued only when database access was given. The source keeps only its last
            ' 2000 characters, and UserId holds the local computer name.
            If Not Me.cSyncDBAccess Is Nothing Then
                Dim JobLogEvent As New SyncSQLDBLib.JobLog

                JobLogEvent.AgentName = AgentName
                JobLogEvent.BytesCopied = BytesCopied
                JobLogEvent.Duration = Duration
                JobLogEvent.ErrNum = ErrNumber
                JobLogEvent.EventSeverity = CType(EventSeverity, Short)
                JobLogEvent.EventDesc = ErrMsg
                JobLogEvent.EventNum = NextLogEventNumber
                JobLogEvent.EventSource = Right(StackTrace, 2000)
                JobLogEvent.EventCategory = CType(EventCategory, Short)
                JobLogEvent.EventTime = EventTime.Value
                JobLogEvent.ExecId = Me.ExecId
                JobLogEvent.FileName = FileName
                JobLogEvent.Flags = 0
                JobLogEvent.RelationId = RelationId
                JobLogEvent.ScheduleId = Me.ScheduleId
                JobLogEvent.UserId = MachineName.LocalMachine.ComputerName

                ' A flush happens when every event must be flushed, when 50 rows are queued, or
                ' when the event is Warning or above. The flush is a recursive call made after
                ' leaving the SyncLock, so the list lock is not held during the database write,
                ' while this call still holds LockTables.
                Dim FlushLog As Boolean = False
                SyncLock JobLogQueue
                    JobLogQueue.Add(JobLogEvent)
                    FlushLog = Me.m_FlushEachLogEvent OrElse JobLogQueue.Count >= 50 OrElse Not JobLogEvent.EventSeverity < MELRADEXBase.EventSeverity.Severity_Warning
                End SyncLock
                If FlushLog Then
                    LogEvent(OnlyFlushLog:=True)

                End If

            End If

        Catch ex As Exception
            ' Any failure above forces an NT log entry. Its text combines the exception, the
            ' message built so far and the stack trace, so the event still leaves a record.
            SPI_AssertErrAttach(ex)
            NTLogEntry = True
            ErrMsg = SPI_Msg(4521) & MELRADEXException.MELRADEX_ExceptionMessage(ex) &
                            vbCrLf & SPI_Msg(4522) & vbCrLf & ErrMsg & vbCrLf & SPI_Msg(4523) & StackTrace
        End Try

        Try
            If OnlyFlushLog Then
                Exit Try
            End If

            Dim AlertMsg As String
            AlertMsg = ErrMsg
            ' An agent name given as "[name]" loses its first and last characters. "[Srv1]"
            ' becomes "Srv1", and the alert text then ends with " ([Srv1]" plus the file name and
            ' ")".
            If Len(AgentName) > 0 AndAlso AgentName.StartsWith("[") Then
                AgentName = AgentName.Substring(1, AgentName.Length - 2)
            End If
            If Len(FileName) > 0 Then
                If Len(AgentName) > 0 Then
                    AlertMsg &= (vbCrLf & " ([" & AgentName & "]" & FileName & ")")
                Else
                    AlertMsg &= (vbCrLf & " (" & FileName & ")")
                End If
            End If

            ' Trace-only detail; DisplayPath is added only when there is no file name.
            If cSPI.cMELRADEXLog.LogIsActive Then
                Dim iMsg As String = String.Format("LogEvent EventSeverity={0}, EventCategory={1}, AlertType={2}", EventSeverity, EventCategory, AlertType) & vbCrLf
                iMsg &= String.Format("RelationId={0}, SourceRootId={1}, DestRootId={2}, FolderId={3:n0}", RelationId, SourceRootId, DestRootId, FolderId) & vbCrLf
                iMsg &= AlertMsg
                If Len(FileName) = 0 Then
                    If Len(DisplayPath) > 0 Then
                        iMsg &= vbCrLf & "DisplayPath=" & DisplayPath
                    End If
                End If
                cSPI.cMELRADEXLog.InsertMsg(iMsg, True)
            End If

            ' Filled by AlertSatisfied with the users who resolved the matching alerts, then
            ' handed to WriteAlert.
            Dim UsersWhoResolvedProblem As List(Of System.Guid) = Nothing
            Select Case EventCategory
                ' A resolve event marks matching file alerts as satisfied, and the type returned
                ' decides whether a resolved alert row is written below.
                Case MELRADEXBase.EventCategory.Category_SureSyncResolve
                    AlertType = cAlertMessage.AlertSatisfied(MFTEnums.AlertFilter_FilterTypes.File, _
                                                             ScheduleId, RelationId, SourceRootId.Value, DestRootId.Value, FolderId, _
                                                             Left(cSPI.MELRADEX_GetFileFromPath(FileName), 255), _
                                                             UsersWhoResolvedProblem)
                Case Else
                    ' Error-level events in these infrastructure categories always become File
                    ' alerts, replacing any type passed in.
                    If EventSeverity = MELRADEXBase.EventSeverity.Severity_Error Then
                        Select Case EventCategory
                            Case MELRADEXBase.EventCategory.Category_ComServices,
                                MELRADEXBase.EventCategory.Category_DatabaseFull,
                                MELRADEXBase.EventCategory.Category_FullLogLock,
                                MELRADEXBase.EventCategory.Category_DatabaseError,
                                MELRADEXBase.EventCategory.Category_SyncDataOutOfDate,
                                MELRADEXBase.EventCategory.Category_ReadOnly
                                AlertType = MFTEnums.AlertFilter_FilterTypes.File
                        End Select
                    End If
                    ' Otherwise a type is chosen only when none is set yet and severity is
                    ' Information or above. Categories not listed fall back on severity: above
                    ' Error gives Backup, Error gives Performance, Warning gives its own type, and
                    ' anything lower gives no alert.
                    If AlertType = Nothing AndAlso EventSeverity >= MELRADEXBase.EventSeverity.Severity_Information Then
                        Select Case EventCategory

                            Case MELRADEXBase.EventCategory.Category_FullLogLock, MELRADEXBase.EventCategory.Category_ComServices
                                AlertType = MFTEnums.AlertFilter_FilterTypes.File
                            Case MELRADEXBase.EventCategory.Category_OperationCanceled
                                AlertType = MFTEnums.AlertFilter_FilterTypes.Performance
                            Case MELRADEXBase.EventCategory.Category_SyncAllreadyUnderway
                                AlertType = MFTEnums.AlertFilter_FilterTypes.Rules
                            Case MELRADEXBase.EventCategory.Category_DestinationInvalid
                                AlertType = MFTEnums.AlertFilter_FilterTypes.Performance
                            Case MELRADEXBase.EventCategory.Category_Schedule, MELRADEXBase.EventCategory.Category_EmailSendFailed,
                                MELRADEXBase.EventCategory.Category_ScheduleExpired, MELRADEXBase.EventCategory.Category_DBMaintFailed
                                AlertType = MFTEnums.AlertFilter_FilterTypes.Service
                            Case MELRADEXBase.EventCategory.Category_NoFileAccessRules, MELRADEXBase.EventCategory.Category_EmailQuotaExceeded
                                AlertType = MFTEnums.AlertFilter_FilterTypes.System
                            Case MELRADEXBase.EventCategory.Category_SourceDeviceEmpty
                                AlertType = MFTEnums.AlertFilter_FilterTypes.Storage
                            Case MELRADEXBase.EventCategory.Category_ExternalEvent
                                AlertType = MFTEnums.AlertFilter_FilterTypes.Operational
                            Case MELRADEXBase.EventCategory.Category_BUSchedulerRunning
                                If EventSeverity > MELRADEXBase.EventSeverity.Severity_Warning Then
                                    AlertType = MFTEnums.AlertFilter_FilterTypes.Backup
                                End If
                            Case Else
                                If EventSeverity > MELRADEXBase.EventSeverity.Severity_Error Then
                                    AlertType = MFTEnums.AlertFilter_FilterTypes.Backup
                                ElseIf EventSeverity = MELRADEXBase.EventSeverity.Severity_Error Then
                                    AlertType = MFTEnums.AlertFilter_FilterTypes.Performance
                                ElseIf EventSeverity = MELRADEXBase.EventSeverity.Severity_Warning Then
                                    AlertType = MFTEnums.AlertFilter_FilterTypes.SureSync
                                End If
                        End Select
                    End If

            End Select

            ' A type of Nothing (0) means no alert row. The alert time is the current UTC time,
            ' not EventTime. The file name is cut to its file part and to 255 characters, and
            ' IsResolved is set only for resolve events.
            If AlertType <> Nothing Then
                Dim NewAlert As New SyncSQLDBLib.Alert
                With NewAlert
                    .AlertType = CType(AlertType, Short)
                    .DestRootId = DestRootId.Value
                    .DisplayPath = DisplayPath

                    .EventCategory = CType(EventCategory, Short)
                    .EventSeverity = CType(EventSeverity, Byte)
                    .EventTime = DateTime.UtcNow

                    If Len(FileName) = 0 Then
                        .FileName = ""
                    Else
                        .FileName = Left(cSPI.MELRADEX_GetFileFromPath(FileName), 255)
                    End If

                    .Flags = 0
                    .IsResolved = EventCategory = MELRADEXBase.EventCategory.Category_SureSyncResolve
                    .LastError = ErrNumber
                    .Message = ErrMsg
                    .FolderId = FolderId
                    .RelationId = RelationId

                    .ReportTime = MELRADEXBase.DBDateZero
                    .ResolvedByUser = ""
                    .ScheduleId = Me.ScheduleId
                    .SourceRootId = SourceRootId.Value

                    cAlertMessage.WriteAlert(NewAlert, UsersWhoResolvedProblem)

                End With

            End If

            ' Restores the built-in limits when MaxWarnErrors is 0, for example after Options.xml
            ' set it to 0. CompareExchange changes each value only while it is still 0.
            If m_MaxWarnErrors = 0 Then
                Threading.Interlocked.CompareExchange(m_MaxWarnErrors, 500, 0)
                Threading.Interlocked.CompareExchange(m_MaxSevereErrors, 50, 0)
            End If

            ' Each Failed-or-worse event counts toward the severe limit; reaching it (the 50th
            ' event with the default) asks the program to terminate. SyncStatus is raised to
            ' SyncFailed but never lowered here.
            If EventSeverity >= MELRADEXBase.EventSeverity.Severity_Failed Then
                If Threading.Interlocked.Increment(SevereErrors) >= m_MaxSevereErrors Then
                    cSPI.MELRADEX_TerminateProgram = True
                    ErrMsg = SPI_Msg(2042, ErrMsg)
                End If
                If Me.SyncStatus < SyncStsTypes.SyncFailed Then
                    Me.SyncStatus = SyncStsTypes.SyncFailed
                End If
            ElseIf EventSeverity = MELRADEXBase.EventSeverity.Severity_Error AndAlso
                                AlertType <> MFTEnums.AlertFilter_FilterTypes.File AndAlso
                                AlertType <> Nothing Then

                ' Reaching the warning limit (500 by default) makes SyncStatus at least SyncFailed
                ' and restarts the count at 0, so the next trip needs another full run of such
                ' errors.
                If Threading.Interlocked.Increment(WarnErrors) >= m_MaxWarnErrors Then
                    ErrMsg = SPI_Msg(5050) & SPI_Msg(5051) & ErrMsg
                    If Me.SyncStatus < SyncStsTypes.SyncFailed Then
                        Me.SyncStatus = SyncStsTypes.SyncFailed
                    End If
                    Threading.Interlocked.Exchange(WarnErrors, 0)
                End If
            End If

            If EventSeverity >= MELRADEXBase.EventSeverity.Severity_Failed Then
                RaiseEvent JobFailed(Me, EventSeverity)
            End If

            ' NT log entry types: Failed and above map to Error, Error maps to Warning, and
            ' anything else maps to Information. The source is appended when one was captured.
            If NTLogEntry Then
                Select Case EventSeverity
                    Case Is >= MELRADEXBase.EventSeverity.Severity_Failed
                        LogEntryType = EventLogEntryType.Error
                    Case Is >= MELRADEXBase.EventSeverity.Severity_Error
                        LogEntryType = EventLogEntryType.Warning
                    Case Else
                        LogEntryType = EventLogEntryType.Information
                End Select
                If Len(StackTrace) > 0 Then
                    g_cSPIW.SPI_LogEvent(AlertMsg & vbCrLf & "Source=" & StackTrace, LogEntryType)
                Else
                    g_cSPIW.SPI_LogEvent(AlertMsg, LogEntryType)
                End If
            End If

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
        End Try
        Try
            If OnlyFlushLog Then
                Exit Try
            End If
            ' Once the severe limit is reached, the job is terminated and SyncStatus moves to
            ' SyncTerminated, after which the setter accepts no further change. The count is then
            ' reset.
            If Me.SevereErrors >= m_MaxSevereErrors Then
                cSPI.MELRADEX_TerminateProgram = True
                Me.SyncStatus = SyncStsTypes.SyncTerminated
                Me.SevereErrors = 0
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
        Finally
            ' The error state is cleared and LockTables released before the follow-up event below,
            ' which runs as a fresh LogEvent call.
            cSPI.MELRADEX_ErrClear()
            LockTables.ReleaseMutex()
            ' Reports a failed agent send once. By the time of the nested call, ServerLogAgent has
            ' been set to Nothing, so that call sends nothing and cannot set the failure flag
            ' again.
            If SendToSchedulerFailed AndAlso MustConnectToServerLogAgent AndAlso
                Not Me.SyncStatus >= SyncStsTypes.SyncFailed Then
                cSPI.MELRADEX_ErrClear()
                Me.LogEvent(MELRADEXBase.EventSeverity.Severity_Failed,
                            MELRADEXBase.EventCategory.Category_ComServices,
                            SPI_Msg(6312) & SPI_Msg(6313))
            End If
            ' Error-level events, except resolve events, also trigger DumpWrapTrace(False) on the
            ' trace log.
            If EventSeverity >= MELRADEXBase.EventSeverity.Severity_Error AndAlso
                    EventCategory <> MELRADEXBase.EventCategory.Category_SureSyncResolve Then
                cSPI.cMELRADEXLog.DumpWrapTrace(False)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Reads options in two steps. First comes the current user's registry key, created if missing,
    ''' where each value falls back to the field's current value. Then comes the Options.xml row
    ''' with ProductId 0, which supplies limits and trace settings. A registry failure is only
    ''' attached as an error, so the XML step still runs; other failures go to DebugNotify.
    ''' </summary>
    Public Sub SyncOptionsGet()
        Dim TraceProcId As Integer
        Try
            TraceProcId = cSPI.MELRADEXEnter("SyncCommon.SyncOptionsGet")

            Try
                Dim regIniKey As Microsoft.Win32.RegistryKey
                regIniKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(cSPI.ProductRegBaseKeyWithVer & "\Options", True)
                If regIniKey Is Nothing Then
                    regIniKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(cSPI.ProductRegBaseKeyWithVer & "\Options")
                    If regIniKey Is Nothing Then
                        cSPI.MELRADEX_ErrAttach(1010, SPI_Msg(2872) & cSPI.ProductRegBaseKeyWithVer & "\Options")
                        cSPI.MELRADEX_ErrRaise()
                    End If
                End If
                ' SyncOptionsSet stores booleans as CInt(True) = -1 or 0, and CBool turns any
                ' nonzero value back into True.
                optUNCPaths = CBool(regIniKey.GetValue("UNCPaths", Me.optUNCPaths))
                optConfirmDelete = CBool(regIniKey.GetValue("ConfirmDelete", Me.optConfirmDelete))
                optSmallButtons = CBool(regIniKey.GetValue("SmallButtons", Me.optSmallButtons))
                optSmallTreeIcons = CBool(regIniKey.GetValue("SmallTreeIcons", Me.optSmallTreeIcons))

                optRefreshInterval = CInt(regIniKey.GetValue("RefreshInterval", Me.optRefreshInterval))
                optDefaultTime = CDbl(regIniKey.GetValue("DefaultSchedTime", Me.optDefaultTime))

                optPreviewPrompt = CBool(regIniKey.GetValue("PreviewPrompt", optPreviewPrompt))

                ' TraceMemory is only read, never written by SyncOptionsSet. A nonzero value
                ' starts memory statistics in the trace log.
                If CBool(regIniKey.GetValue("TraceMemory", 0)) Then
                    cSPI.cMELRADEXLog.MemoryStatsStart()
                End If

                regIniKey.Close()
                regIniKey = Nothing
            Catch ex As Exception
                cSPI.MELRADEX_ErrAttach(0, , , , , , , ex)
            End Try

            Dim OptionsXmlFilePath As String = cSPI.SharedDataFolderForProductVersion & "Options.xml"
            If File.Exists(OptionsXmlFilePath) Then
                ' Columns are declared with their types before ReadXml because SyncOptionsSet
                ' writes the file without a schema. The primary key on ProductId lets Rows.Find(0)
                ' return the settings row.
                Dim tSrc As New DataTable("Options")
                With tSrc
                    .Columns.Add("MaxWarnErrors", GetType(Integer))
                    .Columns.Add("MaxSevereErrors", GetType(Integer))
                    .Columns.Add("UITraceFolder", GetType(String))
                    .Columns.Add("TraceUserInterface", GetType(Boolean))
                    .Columns.Add("ProductId", GetType(Integer))
                    .Columns.Add("Register5", GetType(String))
                    .Columns.Add("HideFrameworkDialog", GetType(Boolean))

                    .PrimaryKey = New DataColumn() {.Columns("ProductId")}
                    .ReadXml(OptionsXmlFilePath)
                    .AcceptChanges()
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("Options.xml database:" & vbCrLf &
                                               WelreRix. _
                                               EntityHelper.DisplayTableRows(tSrc, True), True)
                    End If

                    Dim FrameRow As DataRow = .Rows.Find(0)
                    If FrameRow IsNot Nothing Then
                        ' Null columns leave the current values in place. UITraceFolder goes
                        ' through the property setter, which logs any change.
                        If Not IsDBNull(FrameRow("MaxWarnErrors")) Then
                            Me.m_MaxWarnErrors = CInt(FrameRow("MaxWarnErrors"))
                        End If
                        If Not IsDBNull(FrameRow("MaxSevereErrors")) Then
                            Me.m_MaxSevereErrors = CInt(FrameRow("MaxSevereErrors"))
                        End If
                        Me.OptUITraceFolder = cSPI.MELRADEX_StringFromObj(FrameRow("UITraceFolder"))
                        If Not IsDBNull(FrameRow("TraceUserInterface")) Then
                            Me.OptTraceUserInterface = CBool(FrameRow("TraceUserInterface"))
                        End If
                        If Not IsDBNull(FrameRow("HideFrameworkDialog")) Then
                            Me.HideFrameworkVersionDialog = CBool(FrameRow("HideFrameworkDialog"))
                        End If
                    End If

                End With
                tSrc.Dispose()
                tSrc = Nothing
            Else
                cSPI.cMELRADEXLog.InsertMsg("Options.xml file does not exist. Path=" & OptionsXmlFilePath, True)
            End If

        Catch ex As Exception
            DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(TraceProcId)
        End Try
    End Sub
    ''' <summary>
    ''' Writes the options back. The existing Options.xml is loaded first so that rows and columns
    ''' it already holds are kept. A missing settings row (ProductId 0) is created from the current
    ''' fields, and the file is rewritten only when that row is new or differs. Registry values are
    ''' written afterwards.
    ''' </summary>
    Public Function SyncOptionsSet() As Boolean
        Dim TraceProcId As Integer

        Try
            TraceProcId = cSPI.MELRADEXEnter("SyncCommon.SyncOptionsSet")
            ' Write SureSync option to registry for compatibility
            Dim regIniKey As Microsoft.Win32.RegistryKey

            Dim tSrc As New DataTable("Options")
            With tSrc
                .Columns.Add("MaxWarnErrors", GetType(Integer))
                .Columns.Add("MaxSevereErrors", GetType(Integer))
                .Columns.Add("UITraceFolder", GetType(String))
                .Columns.Add("TraceUserInterface", GetType(Boolean))
                .Columns.Add("ProductId", GetType(Integer))
                .Columns.Add("Register5", GetType(String))
                .Columns.Add("HideFrameworkDialog", GetType(Boolean))

                .PrimaryKey = New DataColumn() {.Columns("ProductId")}

                Dim OptionsXmlFilePath As String = cSPI.SharedDataFolderForProductVersion & "Options.xml"
                If File.Exists(OptionsXmlFilePath) Then
                    .ReadXml(OptionsXmlFilePath)
                    .AcceptChanges()
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("Options.xml database before update:" & vbCrLf &
                                               WelreRix. _
                                               EntityHelper.DisplayTableRows(tSrc, True), True)
                    End If
                Else
                    cSPI.cMELRADEXLog.InsertMsg("Options.xml file does not exist. Path=" & OptionsXmlFilePath, True)
                    ' Creates the shared data folder, so the later temp-file write can succeed on
                    ' first use.
                    If Not Directory.Exists(cSPI.SharedDataFolderForProductVersion) Then
                        Directory.CreateDirectory(cSPI.SharedDataFolderForProductVersion)
                    End If
                End If

                Dim FrameRow As DataRow = .Rows.Find(0)
                If FrameRow Is Nothing Then
                    cSPI.cMELRADEXLog.InsertMsg("Options.xml primary row does not exist. ", True)
                    FrameRow = .NewRow
                    FrameRow("MaxWarnErrors") = Me.m_MaxWarnErrors
                    FrameRow("MaxSevereErrors") = Me.m_MaxSevereErrors
                    FrameRow("UITraceFolder") = Me.OptUITraceFolder
                    FrameRow("TraceUserInterface") = Me.OptTraceUserInterface
                    FrameRow("ProductId") = 0
                    FrameRow("Register5") = ""
                    FrameRow("HideFrameworkDialog") = Me.HideFrameworkVersionDialog
                    .Rows.Add(FrameRow)
                End If
                ' RowState is Added for a row created just above, so a new row is always written.
                ' Otherwise any difference between the stored and current values triggers the
                ' rewrite.
                If FrameRow.RowState <> DataRowState.Unchanged OrElse
                        IsDBNull(FrameRow("MaxWarnErrors")) OrElse
                        CInt(FrameRow("MaxWarnErrors")) <> Me.m_MaxWarnErrors OrElse
                        CInt(FrameRow("MaxSevereErrors")) <> Me.m_MaxSevereErrors OrElse
                        cSPI.MELRADEX_StringFromObj(FrameRow("UITraceFolder")) <> Me.OptUITraceFolder OrElse
                        CBool(FrameRow("TraceUserInterface")) <> Me.OptTraceUserInterface OrElse
                        IsDBNull(FrameRow("HideFrameworkDialog")) OrElse
                        CBool(FrameRow("HideFrameworkDialog")) <> Me.HideFrameworkVersionDialog Then
                    FrameRow("MaxWarnErrors") = Me.m_MaxWarnErrors
                    FrameRow("MaxSevereErrors") = Me.m_MaxSevereErrors
                    FrameRow("UITraceFolder") = Me.OptUITraceFolder
                    FrameRow("TraceUserInterface") = Me.OptTraceUserInterface
                    FrameRow("HideFrameworkDialog") = Me.HideFrameworkVersionDialog
                    .AcceptChanges()
                    ' The table is written to Options.xml.tmp first; then the old file is deleted
                    ' and the temp file moved into place, so a failure while writing the XML
                    ' leaves the previous file in place. Any failure is retried once a second
                    ' until 30 seconds have passed. After that the error stays attached and the
                    ' loop ends.
                    Dim FailedMustTimeout As DateTime = DateTime.UtcNow.AddSeconds(30)
                    Dim FailedOpenError As Boolean
                    Do
                        Try
                            FailedOpenError = False
                            Dim tmpFileName As String = OptionsXmlFilePath & ".tmp"
                            If File.Exists(tmpFileName) Then
                                File.Delete(tmpFileName)
                            End If
                            EntityHelper.ForceAllUTCTimes(tSrc)
                            .WriteXml(tmpFileName, XmlWriteMode.IgnoreSchema)
                            If File.Exists(OptionsXmlFilePath) Then
                                File.Delete(OptionsXmlFilePath)
                            End If
                            File.Move(tmpFileName, OptionsXmlFilePath)
                            If cSPI.cMELRADEXLog.LogIsActive Then
                                cSPI.cMELRADEXLog.InsertMsg("Options.xml database after update:" & vbCrLf &
                                                       WelreRix. _
                                                       EntityHelper.DisplayTableRows(tSrc, True), True)
                            End If
                        Catch ex As Exception
                            cSPI.MELRADEX_ErrAttach(0, , , , , , , ex)
                            If DateTime.UtcNow < FailedMustTimeout Then
                                FailedOpenError = True
                                System.Threading.Thread.Sleep(1000)
                            End If
                        End Try
                    Loop While FailedOpenError
                End If
            End With

            tSrc.Dispose()
            tSrc = Nothing
            regIniKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(cSPI.ProductRegBaseKeyWithVer & "\Options", True)
            If regIniKey Is Nothing Then
                regIniKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(cSPI.ProductRegBaseKeyWithVer & "\Options")
                If regIniKey Is Nothing Then
                    cSPI.MELRADEX_ErrAttach(1010, SPI_Msg(2872) & cSPI.ProductRegBaseKeyWithVer & "\Options")
                    cSPI.MELRADEX_ErrRaise()
                End If
            End If
            ' Booleans become -1 or 0 through CInt and are read back by CBool.
            regIniKey.SetValue("UNCPaths", CInt(Me.optUNCPaths))
            regIniKey.SetValue("ConfirmDelete", CInt(Me.optConfirmDelete))
            regIniKey.SetValue("SmallButtons", CInt(Me.optSmallButtons))
            regIniKey.SetValue("SmallTreeIcons", CInt(Me.optSmallTreeIcons))

            regIniKey.SetValue("RefreshInterval", Me.optRefreshInterval)
            ' DefaultSchedTime is rounded to a whole number on write and read back as a Double, so
            ' 3600.6 comes back as 3601.
            regIniKey.SetValue("DefaultSchedTime", CInt(Me.optDefaultTime))
            regIniKey.SetValue("PreviewPrompt", CInt(Me.optPreviewPrompt))

            If Not regIniKey Is Nothing Then
                regIniKey.Close()
                regIniKey = Nothing
            End If
        Catch ex As Exception
            DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(TraceProcId)
        End Try
    End Function
    ''' <summary>
    ''' Writes the properties of a desktop tree object (its name, type, ids, flags and states: every
    ''' public property of a simple type) to the trace log, one name=value per line. Nothing writes
    ''' only that no object was selected. A property that fails to read is logged with its error.
    ''' </summary>
    Public Sub GatherTreeProps(ByVal TreeItem As Object)
        Dim TraceProcId As Integer
        Try
            TraceProcId = cSPI.MELRADEXEnter("SyncCommon.GatherTreeProps")
            Dim Props As New System.Text.StringBuilder(4096)
            If TreeItem Is Nothing Then
                Props.Append("Tree properties: no tree object is selected. ")
            Else
                Props.AppendFormat("Tree properties of {0}:", TreeItem.GetType.Name)
                For Each Prop As Reflection.PropertyInfo In TreeItem.GetType.GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
                    ' Nullable properties are judged by their underlying type, so an Integer?
                    ' counts as a simple value.
                    Dim PropType As Type = If(Nullable.GetUnderlyingType(Prop.PropertyType), Prop.PropertyType)
                    ' Indexed properties are skipped because GetValue is called with no index
                    ' arguments.
                    If Not Prop.CanRead OrElse Prop.GetIndexParameters.Length <> 0 Then Continue For
                    If Not (PropType.IsPrimitive OrElse PropType.IsEnum OrElse PropType Is GetType(String) OrElse PropType Is GetType(Guid) _
                            OrElse PropType Is GetType(Date) OrElse PropType Is GetType(Decimal)) Then Continue For
                    Props.Append(Environment.NewLine).Append("    ").Append(Prop.Name).Append("=")
                    Try
                        Props.Append(Prop.GetValue(TreeItem, Nothing))
                    Catch ex As Exception
                        Props.Append("(").Append(ex.GetBaseException.Message).Append(")")
                    End Try
                Next
            End If
            cSPI.cMELRADEXLog.InsertMsg(Props.ToString, True, True)
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
        Finally
            cSPI.MELRADEXExit(TraceProcId)
        End Try
    End Sub

    ''' <summary>
    ''' Starts SyncLog.exe from the application folder without waiting. After any caller parameters
    ''' it passes switches carrying the database name, server name, the two register values, the
    ''' failover partner and the product id as an integer.
    ''' </summary>
    Public Sub ShowJobLog(Optional ByVal Parameters As String = "")
        Dim SyncLogPath As String
        Dim TraceProcId As Integer

        Try
            TraceProcId = cSPI.MELRADEXEnter("SyncCommon.ShowJobLog")
            SyncLogPath = AppPath & "SyncLog.exe"

            Parameters &= String.Format(" /D""{0}"" /I""{1}"" /$""{2}"" /#""{3}"" /H""{4}"" ",
                                        cSyncDBAccess.SQLDatabaseName,
                                        cSyncDBAccess.SQLServerName,
                                        cSyncDBAccess.Register1,
                                        cSyncDBAccess.Register2,
                                        cSyncDBAccess.SQLFailoverPartner)
            Parameters &= String.Format(" /B{0} ", CInt(cSPI.MELRADEX_ProductId))
            AsyncShell(SyncLogPath & " " & Parameters)
        Catch ex As Exception
            DebugNotify(ex, , MsgBoxStyle.Exclamation)
        Finally
            cSPI.MELRADEXExit(TraceProcId)
        End Try
    End Sub
    ''' <summary>
    ''' Runs the command on a thread-pool task and returns at once; Shell is told not to wait. Only
    ''' failures in queuing the task reach this Catch, and an exception inside the task is not
    ''' observed here.
    ''' </summary>
    Public Sub AsyncShell(ByVal CmdText As String)
        Try
            cSPI.cMELRADEXLog.InsertMsg("AsyncShell is queuing " & CmdText, True)
            Task.Factory.StartNew(Sub() Shell(CmdText, AppWinStyle.NormalFocus, False, -1))
        Catch ex As Exception
            DebugNotify(ex, , MsgBoxStyle.Exclamation)
        End Try
    End Sub
    ''' <summary>
    ''' Shows an exception, attaching it together with OptMsg as the current error first.
    ''' </summary>
    Public Sub DebugNotify(ByVal ex As Exception, Optional OptMsg As String = "", Optional ByVal OptIcon As MsgBoxStyle = MsgBoxStyle.Critical)
        Me.DebugNotify(OptMsg, OptIcon, True, , , ex)
    End Sub


    ''' <summary>
    ''' Makes sure there is a current error, fills in defaults and shows it. With CallErrAttach, the
    ''' message is attached along with the exception and then cleared so it is not used again;
    ''' otherwise it is put in front of the current description. Severity_None becomes Error and
    ''' Category_None becomes InternalError, so the SyncFiles log call below always carries a real
    ''' severity.
    ''' </summary>
    Public Sub DebugNotify(Optional ByVal OptMsg As String = "", Optional ByVal OptIcon As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal CallErrAttach As Boolean = True, Optional ByVal AgentName As String = "", Optional ByVal FileName As String = "", Optional Exception As Exception = Nothing)
        Try

            If CallErrAttach Then
                SPI_AssertErrAttach(Exception, OptMsg)
                OptMsg = ""
            ElseIf Len(OptMsg) > 0 Then
                cSPI.MELRADEXErr_Description = OptMsg & vbCrLf & cSPI.MELRADEXErr_Description
            End If
            If cSPI.MELRADEXErr_LastException Is Nothing Then
                cSPI.MELRADEX_ErrAttach(0, OptMsg, , , False, , , Exception)
                If Len(cSPI.MELRADEXErr_Description) = 0 Then
                    cSPI.MELRADEXErr_Description = "Unknown error"
                End If
            End If
            Dim MELRADEXException As MELRADEXException = cSPI.MELRADEXErr_LastException

            If MELRADEXException.EventSeverity = MELRADEXBase.EventSeverity.Severity_None Then
                MELRADEXException.EventSeverity = MELRADEXBase.EventSeverity.Severity_Error
            End If
            If MELRADEXException.EventCategory = MELRADEXBase.EventCategory.Category_None Then
                MELRADEXException.EventCategory = MELRADEXBase.EventCategory.Category_InternalError
            End If

            ' OptIcon 0 (OkOnly) means pick an icon from the severity: Exclamation for Error,
            ' Critical for Failed or Fatal, and Information otherwise.
            If OptIcon = 0 Then
                Select Case MELRADEXException.EventSeverity
                    Case MELRADEXBase.EventSeverity.Severity_Error
                        OptIcon = MsgBoxStyle.Exclamation
                    Case MELRADEXBase.EventSeverity.Severity_Failed, MELRADEXBase.EventSeverity.Severity_Fatal
                        OptIcon = MsgBoxStyle.Critical
                    Case Else
                        OptIcon = MsgBoxStyle.Information
                End Select
            End If

            ' The dialog appears in every program except SyncFiles running without a user
            ' interface. SyncFiles also writes the error through LogEvent.
            If Not cSPI.NoUserInterface OrElse Not cSPI.MELRADEXProgramId = MELRADEXBase.MELRADEXProgramIds.SPI_SyncFiles Then
                Dim ThemeObject = New GalbeTec.WPFTheme(CType(cSPI, MELRADEXBase),
                                                         System.Windows.Application.Current)
                ThemeObject.DebugNotify(cSPI.MELRADEXErr_LastException)
            End If

            If cSPI.MELRADEXProgramId = MELRADEXBase.MELRADEXProgramIds.SPI_SyncFiles Then
                LogEvent(MELRADEXException.EventSeverity, MELRADEXException.EventCategory,
                         AgentName:=AgentName, FileName:=FileName)
            End If

            MELRADEXException = Nothing

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Trims a sub-folder and makes it start and end with a backslash. "" gives "\", " data " gives
    ''' "\data\", "\a" gives "\a\", and "   " trims to "" and also gives "\".
    ''' </summary>
    Public Function ProperSubDir(ByVal SubDir As String) As String
        If Len(SubDir) = 0 Then
            ProperSubDir = "\"
        Else
            SubDir = Trim(SubDir)

            If Left(SubDir, 1) <> "\" Then
                SubDir = "\" & SubDir
            End If
            If Right(SubDir, 1) <> "\" Then
                SubDir = SubDir & "\"
            End If
            ProperSubDir = SubDir
        End If
    End Function
    ''' <summary>
    ''' Maps a rule method to its display text through SPI_Msg. Simple has a second text when
    ''' archive paths exist. None and any value not listed give an empty string.
    ''' </summary>
    Public Function MethodName(ByVal MethodNumber As RuleMethods, Optional ByVal HasArchivePaths As Boolean = False) As String
        Select Case MethodNumber
            Case RuleMethods.None
                MethodName = String.Empty
            Case RuleMethods.Simple
                If HasArchivePaths Then
                    MethodName = SPI_Msg(1382)
                Else
                    MethodName = SPI_Msg(2067)
                End If
            Case RuleMethods.Mirror
                MethodName = SPI_Msg(2068)
            Case RuleMethods.Pull
                MethodName = SPI_Msg(2069)
            Case RuleMethods.Push
                MethodName = SPI_Msg(2070)
            Case RuleMethods.Echo
                MethodName = SPI_Msg(2071)
            Case RuleMethods.Deposit
                MethodName = SPI_Msg(2072)
            Case RuleMethods.Synchronize
                MethodName = SPI_Msg(1767)
            Case RuleMethods.LogPresent
                MethodName = SPI_Msg(728)
            Case RuleMethods.DBSynchBestSource
                MethodName = SPI_Msg(1763)
            Case RuleMethods.DBSynchMasterToClient
                MethodName = SPI_Msg(1961)
            Case RuleMethods.DBSyncImportFiles
                MethodName = SPI_Msg(2413)
            Case RuleMethods.DBSyncLoadSPIRule
                MethodName = SPI_Msg(2421)
            Case RuleMethods.DBSyncClientPushToMaster
                MethodName = SPI_Msg(2422)
            Case RuleMethods.SQLBackup
                MethodName = SPI_Msg(4070)
            Case RuleMethods.SQLRestore
                MethodName = SPI_Msg(4071)
            Case Else
                MethodName = String.Empty
        End Select
    End Function
    ''' <summary>
    ''' Counts the relation's root paths that have monitoring enabled, using a no-tracking query run
    ''' through EntityHelper.ExecuteLinqQuery. Errors are attached and rethrown.
    ''' </summary>
    Public Function NumPathsMonitoredByRelation(ByVal RelationId As Integer) As Integer
        Dim TraceProcId As Integer
        Try
            TraceProcId = cSPI.MELRADEXEnter("SyncCommon.NumPathsMonitoredByRelation")
            Using cn As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                Return EntityHelper.ExecuteLinqQuery(Of Integer)(
                    Function()
                        Dim x = From s In cn.RootPaths.AsNoTracking
                                Where s.RelationId = RelationId AndAlso s.EnableMonitoring
                                Select s
                        Return x.Count
                    End Function,
                    "NumPathsMonitoredByRelation")
            End Using
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(TraceProcId)
        End Try
    End Function
    ''' <summary>
    ''' Derives an integer from the five inputs in Decimal steps, reducing it modulo &amp;H1000000
    ''' before adding 13 and the remainder modulo 17. With RelationId, RootNumber, ServerId and
    ''' AgentId at 1 and Flags at 0, the steps give 4, then 4+3+1 = 8, then 8+8*8 = 72, then 72*5+72
    ''' = 432, and finally 432+13+7 = 452. After an exception the error is shown, and since no
    ''' Return is reached the result is 0.
    ''' </summary>
    Public Function RootPaths_Security_Calc(ByVal RelationId As Integer, ByVal RootNumber As Short, _
                                                   ByVal ServerId As Integer, ByVal AgentId As Integer, ByVal Flags As Integer) As Integer
        Try
            Dim MsgNum As Decimal = CType(RelationId + RootNumber + ServerId + AgentId + Flags, Decimal)
            MsgNum = MsgNum + CType(RootNumber * 3, Decimal) + CType(RelationId * ServerId, Decimal)
            MsgNum = MsgNum + CType((8 + AgentId - RelationId) * (ServerId Mod 3 + 7), Decimal)
            MsgNum = (MsgNum * CType((RootNumber * RelationId * 5) Mod 65, Decimal)) + MsgNum
            MsgNum = MsgNum Mod CType(&H1000000, Decimal)
            Return Convert.ToInt32(MsgNum + CType(13, Decimal) + (MsgNum Mod CType(17, Decimal)))
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Dim ThemeObject = New GalbeTec.WPFTheme(CType(cSPI, MELRADEXBase),
                                                     System.Windows.Application.Current)
            ThemeObject.DebugNotify(ex)
        End Try
    End Function
    ''' <summary>
    ''' cSPI is assigned first because the trace calls below, and every other method, use it.
    ''' g_cSPIW is Shared, so a new instance changes it for all instances. A Nothing clsSyncDBAccess
    ''' is accepted; LogEvent then stores no JobLog rows, but methods that query the database
    ''' directly need it set.
    ''' </summary>
    Public Sub New(ByVal clsSPI As MELRADEXBase, ByVal clsSPIW As SPIBaseW, Optional ByVal FlushEachLogEvent As Boolean = True,
                   Optional ByVal clsSyncDBAccess As SyncSQLDB = Nothing)
        Dim TraceProcId As Integer

        Try
            cSPI = clsSPI
            g_cSPIW = clsSPIW

            TraceProcId = cSPI.MELRADEXEnter("SyncCommon.New")
            cSPI.TraceDLLVersion()

            Me.m_cSyncDBAccess = clsSyncDBAccess
            m_FlushEachLogEvent = FlushEachLogEvent
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(TraceProcId)
        End Try
    End Sub

    ''' <summary>
    ''' Computes a schedule's next run and status and saves them through EntitiesContext, which must
    ''' be the context tracking ScheduleItem. The ByRef arguments return an event for the caller to
    ''' log. Only schedule types 0 and 1 are handled; any other type leaves at once, the Finally
    ''' still releases the lock, and nothing is saved.
    ''' </summary>
    Public Sub Reschedule(ByRef LogEventSeverity As MELRADEXBase.EventSeverity, ByRef LogEventCategory As MELRADEXBase.EventCategory,
                          ByRef LogEventDesc As String, ByVal ScheduleItem As SyncSQLDBLib.Schedule,
                          ByVal EntitiesContext As SyncSQLDBLib.SureSyncEntities,
                          Optional ByVal MissedSchedule As Boolean = False, Optional ByVal SQLPartial As Boolean = False)
        Dim TraceProcId As Integer
        Dim Schedule As TSchedList
        Schedule.Initialize()
        Try
            TraceProcId = cSPI.MELRADEXEnter("SyncCommon.Reschedule")
            LockTables.WaitOne()
            If ScheduleItem.ScheduleType <> 0 AndAlso ScheduleItem.ScheduleType <> 1 Then
                Exit Sub
            End If
            ' Without Repeat or SchedInterval the schedule runs only once. Type 0 is put on hold
            ' and reported as Failed; type 1 goes back to waiting unless it is held.
            If ScheduleItem.Repeat = 0 AndAlso ScheduleItem.SchedInterval = 0 Then
                If ScheduleItem.ScheduleType = 0 Then
                    ScheduleItem.Status = SureSyncEnums.ScheduleStatus_Hold
                    LogEventSeverity = MELRADEXBase.EventSeverity.Severity_Failed
                    LogEventCategory = MELRADEXBase.EventCategory.Category_Schedule
                    LogEventDesc = SPI_Msg(2317, ScheduleItem.ScheduleName)
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("Schedule Status set to {0} for {1}.", ScheduleItem.Status, ScheduleItem.ScheduleName), True)
                ElseIf ScheduleItem.Status <> SureSyncEnums.ScheduleStatus_Hold Then
                    ScheduleItem.Status = SureSyncEnums.ScheduleStatus_Waiting
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("Schedule Status set to {0} for {1}.", ScheduleItem.Status, ScheduleItem.ScheduleName), True)
                End If
            Else
                LoadTSchedList(ScheduleItem, Schedule)
                ' A repeating schedule counts from now. With Repeat 2 and a run that was not
                ' missed, it counts from now plus RepeatInterval seconds, so an interval of 900 at
                ' 10:00 gives a base of 10:15.
                If ScheduleItem.Repeat > 0 AndAlso ScheduleItem.RepeatInterval <> 0 Then
                    Schedule.BaseDate = Today
                    Schedule.BaseTime = Now.TimeOfDay.TotalSeconds
                    If ScheduleItem.Repeat = 2 And Not MissedSchedule Then
                        Dim NextRepeatTime As DateTime = Now.AddSeconds(ScheduleItem.RepeatInterval)
                        Schedule.BaseDate = NextRepeatTime.Date
                        Schedule.BaseTime = NextRepeatTime.TimeOfDay.TotalSeconds
                    End If
                Else
                    ' A non-repeating schedule gets a base of today or tomorrow at RunTime. The
                    ' choice comes from comparing LastCompleted with the current UTC time plus
                    ' RunTime seconds.
                    If ScheduleItem.LastCompleted < DateTime.UtcNow.AddSeconds(ScheduleItem.RunTime) Then
                        Schedule.BaseDate = Today
                    Else
                        Schedule.BaseDate = Today.AddDays(1)
                    End If
                    Schedule.BaseTime = ScheduleItem.RunTime
                End If
                ' A new time is computed only when the stored one is not in the future. The random
                ' delay applies only when the new time falls at RunTime. RandomScheduleDelay is
                ' the upper bound in minutes, and for SQL partial backups it is first reduced
                ' modulo 3, so 10 becomes 1.
                If ScheduleItem.NextExecution <= Now Then
                    GetNextExecutionDateAndTime(Schedule)
                    If Schedule.BaseTime = ScheduleItem.RunTime Then
                        Dim RandomDelay As Integer = cSyncDBAccess.ControlValueGet("RandomScheduleDelay", 0)
                        If RandomDelay > 0 Then
                            If SQLPartial Then
                                RandomDelay = RandomDelay Mod 3
                            End If
                            RandomDelay = cSPI.GetRandomNumber(1, RandomDelay)
                            ScheduleItem.NextExecution += TimeSpan.FromMinutes(RandomDelay)
                        End If
                    End If
                End If
                If ScheduleItem.Status <> SureSyncEnums.ScheduleStatus_Hold Then
                    ScheduleItem.Status = SureSyncEnums.ScheduleStatus_Waiting
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("Schedule Status set to {0} for {1}.", ScheduleItem.Status, ScheduleItem.ScheduleName), True)
                End If
                ' Waiting reports the next execution time, and Hold reports that the schedule is
                ' held; both are returned as information events.
                If ScheduleItem.Status = SureSyncEnums.ScheduleStatus_Waiting Then
                    LogEventSeverity = MELRADEXBase.EventSeverity.Severity_Information
                    LogEventCategory = MELRADEXBase.EventCategory.Category_ScheduleInfo
                    LogEventDesc = String.Format(SPI_Msg(5052), ScheduleItem.ScheduleName, ScheduleItem.NextExecution.ToString)
                ElseIf ScheduleItem.Status = SureSyncEnums.ScheduleStatus_Hold Then
                    LogEventSeverity = MELRADEXBase.EventSeverity.Severity_Information
                    LogEventCategory = MELRADEXBase.EventCategory.Category_ScheduleInfo
                    LogEventDesc = String.Format(SPI_Msg(2867), ScheduleItem.ScheduleName)
                End If
            End If
            ' The only save in this method, so a path that leaves earlier or throws saves nothing.
            cSyncDBAccess.SaveChanges(EntitiesContext)
        Catch ex As Exception
            DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(TraceProcId)
            LockTables.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Reschedules a SQL backup's full, differential and log schedules and keeps the earliest run
    ''' on the full schedule row. A differential or log schedule counts only when one of its day,
    ''' weekday, week or month patterns holds a "1". Each Reschedule call takes LockTables again
    ''' while this method holds it. This method does not save the NextExecution and Flags changes
    ''' made after the last Reschedule call.
    ''' </summary>
    Public Sub RescheduleSQL(ByRef LogEventSeverity As MELRADEXBase.EventSeverity, ByRef LogEventCategory As MELRADEXBase.EventCategory,
                             ByRef LogEventDesc As String, ByVal ScheduleItem As SyncSQLDBLib.Schedule,
                             ByVal DiffScheduleItem As SyncSQLDBLib.Schedule, ByVal LogScheduleItem As SyncSQLDBLib.Schedule,
                             ByVal EntitiesContext As SyncSQLDBLib.SureSyncEntities, Optional ByVal MissedSchedule As Boolean = False)
        Dim TraceProcId As Integer
        Try
            TraceProcId = cSPI.MELRADEXEnter("SyncCommon.RescheduleSQL")
            LockTables.WaitOne()
            Dim HasLogSchedule As Boolean = LogScheduleItem.Days.Contains("1") OrElse LogScheduleItem.Weekdays.Contains("1") OrElse
                                            LogScheduleItem.Weeks.Contains("1") OrElse LogScheduleItem.Months.Contains("1")
            Dim LogSeverity As MELRADEXBase.EventSeverity = MELRADEXBase.EventSeverity.Severity_None
            Dim LogCategory As MELRADEXBase.EventCategory = MELRADEXBase.EventCategory.Category_None
            Dim LogDesc As String = ""
            Dim HasDiffSchedule As Boolean = DiffScheduleItem.Days.Contains("1") OrElse DiffScheduleItem.Weekdays.Contains("1") OrElse
                                             DiffScheduleItem.Weeks.Contains("1") OrElse DiffScheduleItem.Months.Contains("1")
            Dim DiffSeverity As MELRADEXBase.EventSeverity = MELRADEXBase.EventSeverity.Severity_None
            Dim DiffCategory As MELRADEXBase.EventCategory = MELRADEXBase.EventCategory.Category_None
            Dim DiffDesc As String = ""
            If HasLogSchedule Then
                Reschedule(LogSeverity, LogCategory, LogDesc, LogScheduleItem, EntitiesContext, MissedSchedule, True)
                LogDesc &= " This if for a Log backup. "
            End If
            If HasDiffSchedule Then
                Reschedule(DiffSeverity, DiffCategory, DiffDesc, DiffScheduleItem, EntitiesContext, MissedSchedule, True)
                DiffDesc &= " This if for a Differential backup. "
            End If
            Reschedule(LogEventSeverity, LogEventCategory, LogEventDesc, ScheduleItem, EntitiesContext, MissedSchedule, False)
            LogEventDesc &= " This if for a Full backup. "
            Dim BackupType As MELRADEXEnums.SQL_BackupTypes = MELRADEXEnums.SQL_BackupTypes.Full
            ' Clears both backup-type bits (&H800000 for log, &H400000 for differential) before at
            ' most one of them is set below. Both stay clear when the full run is the earliest.
            ScheduleItem.Flags = ScheduleItem.Flags And Not &HC00000
            ' The log run wins only if it is earlier than the full run and, where there is a
            ' differential schedule, the differential run. The differential is checked only when
            ' the log did not win. Example: full at 02:00, differential at 01:00 and log at 00:30
            ' gives 00:30 with &H800000.
            If HasLogSchedule AndAlso LogScheduleItem.NextExecution < ScheduleItem.NextExecution AndAlso
                    (Not HasDiffSchedule OrElse LogScheduleItem.NextExecution < DiffScheduleItem.NextExecution) Then
                ScheduleItem.NextExecution = LogScheduleItem.NextExecution
                ScheduleItem.Flags = ScheduleItem.Flags Or &H800000
                LogEventCategory = LogCategory
                LogEventDesc = LogDesc
                LogEventSeverity = LogSeverity
                BackupType = MELRADEXEnums.SQL_BackupTypes.Log
            End If
            ' Reached with Full only when the log run did not win. The differential wins when it
            ' is strictly earlier than the full run.
            If BackupType = MELRADEXEnums.SQL_BackupTypes.Full Then
                If HasDiffSchedule AndAlso DiffScheduleItem.NextExecution < ScheduleItem.NextExecution Then
                    ScheduleItem.NextExecution = DiffScheduleItem.NextExecution
                    ScheduleItem.Flags = ScheduleItem.Flags Or &H400000
                    LogEventCategory = DiffCategory
                    LogEventDesc = DiffDesc
                    LogEventSeverity = DiffSeverity
                    BackupType = MELRADEXEnums.SQL_BackupTypes.Differential
                End If
            End If
            ' For Waiting or Hold, the status message replaces whichever description was chosen
            ' above.
            If ScheduleItem.Status = SureSyncEnums.ScheduleStatus_Waiting Then
                LogEventSeverity = MELRADEXBase.EventSeverity.Severity_Information
                LogEventCategory = MELRADEXBase.EventCategory.Category_ScheduleInfo
                LogEventDesc = String.Format(SPI_Msg(4805), ScheduleItem.ScheduleName, ScheduleItem.NextExecution.ToString)
            ElseIf ScheduleItem.Status = SureSyncEnums.ScheduleStatus_Hold Then
                LogEventSeverity = MELRADEXBase.EventSeverity.Severity_Information
                LogEventCategory = MELRADEXBase.EventCategory.Category_ScheduleInfo
                LogEventDesc = String.Format(SPI_Msg(2867), ScheduleItem.ScheduleName)
            End If
        Catch ex As Exception
            DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(TraceProcId)
            LockTables.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Loads the monitor intervals for this instance's ScheduleId and renumbers their IntervalId
    ''' from 1 in query order; MonitorId is used only for the default interval. With no rows and
    ''' UseDefault True, one interval covering the whole day on all eight weekday slots is returned;
    ''' with UseDefault False the list stays empty. Errors are rethrown without being attached.
    ''' </summary>
    Public Function LoadMonitorIntervals(ByVal MonitorId As Integer, Optional ByVal UseDefault As Boolean = True) As List(Of TInterval)
        Dim TraceProcId As Integer
        Dim WeekdayIndex, IntervalIndex As Integer
        Dim IntervalList As New List(Of TInterval)
        Try
            TraceProcId = cSPI.MELRADEXEnter("SyncCommon.LoadMonitorIntervals")
            LockTables.WaitOne()
            Using cn As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                IntervalList = EntityHelper.ExecuteLinqQuery(Of List(Of TInterval))(
                    Function()
                        Dim x = From i In cn.MonitorIntervals.AsNoTracking
                                Where i.ScheduleId = Me.ScheduleId
                                Select i
                        Return x.AsEnumerable.Select(Function(i) New TInterval(i)).ToList
                    End Function,
                    "IntervalList")
            End Using
            For IntervalIndex = 1 To IntervalList.Count
                IntervalList(IntervalIndex - 1).IntervalId = IntervalIndex
            Next
            If IntervalList.Count = 0 Then
                If UseDefault Then
                    Dim IntervalRow As New SyncSQLDBLib.MonitorInterval
                    Dim DefaultInterval As New TInterval(IntervalRow)
                    With DefaultInterval
                        .FilterFileSize = 0
                        .StartTime = 0
                        .EndTime = Seconds24Hours
                        .Flags = 0
                        .IntervalId = 0
                        .PriorityID = 0
                        .ScheduleId = MonitorId
                        .Deleted = False
                        For WeekdayIndex = 1 To 8
                            .Weekdays(WeekdayIndex) = 1
                        Next
                    End With
                    IntervalList.Add(DefaultInterval)
                End If
            End If
        Catch ex As Exception
            Throw
        Finally
            cSPI.MELRADEXExit(TraceProcId)
            LockTables.ReleaseMutex()
        End Try
        Return IntervalList
    End Function

    ''' <summary>
    ''' Moves the schedule in Schedule to its next run and writes NextExecution and NextSchedExec on
    ''' its row, or puts it on hold once its Terminate date has passed. BaseDate, with BaseTime in
    ''' seconds after midnight, is the starting point. A past BaseDate restarts at today at RunTime.
    ''' </summary>
    Public Sub GetNextExecutionDateAndTime(ByRef Schedule As TSchedList)
        Dim TraceProcId As Integer
        Try
            TraceProcId = cSPI.MELRADEXEnter("SyncCommon.GetNextExecutionDateAndTime")
            If Schedule.BaseDate < Today Then
                Schedule.BaseDate = Today
                Schedule.BaseTime = Schedule.SchedulesRow.RunTime
            End If
            ' BaseTime is cut down to whole minutes, so 3725.4 becomes 3720.
            Schedule.BaseTime = Fix(Schedule.BaseTime / 60) * 60
            Dim RepeatEnd As DateTime
            Dim DayOffset As Integer = 0
            If Schedule.SchedulesRow.Repeat <> 0 Then
                ' A repeat window crossing midnight (RepeatUntil before RunTime) with a start
                ' inside its tail belongs to the window that began the day before. The date is
                ' moved back one day for the pattern check, and DayOffset adds that day back.
                ' Example: RunTime 79200, RepeatUntil 7200 and BaseTime 3600 check yesterday's
                ' date against the patterns.
                If Schedule.SchedulesRow.RepeatUntil < Schedule.SchedulesRow.RunTime Then
                    If Schedule.BaseTime < Schedule.SchedulesRow.RepeatUntil Then
                        Schedule.BaseDate = Schedule.BaseDate.AddDays(-1)
                        DayOffset = 1
                    ElseIf Schedule.BaseTime < Schedule.SchedulesRow.RunTime Then
                        Schedule.BaseTime = Schedule.SchedulesRow.RunTime
                    End If
                ElseIf Schedule.BaseTime < Schedule.SchedulesRow.RunTime Then
                    Schedule.BaseTime = Schedule.SchedulesRow.RunTime
                End If
            Else
                ' A one-off time already passed today moves to tomorrow.
                If Schedule.BaseTime < Now.TimeOfDay.TotalSeconds And Schedule.BaseDate = Today Then
                    Schedule.BaseDate = Schedule.BaseDate.AddDays(1)
                End If
            End If
            Do
                ' Returns the first date on or after BaseDate that the patterns allow. If it is a
                ' later day, the time of day restarts at RunTime.
                Schedule.SchedulesRow.NextExecution = GetNextExecutionDate(Schedule)
                If Schedule.SchedulesRow.NextExecution <> Schedule.BaseDate Then
                    Schedule.BaseTime = Schedule.SchedulesRow.RunTime
                End If
                Schedule.BaseDate = Schedule.SchedulesRow.NextExecution.Date
                Schedule.SchedulesRow.NextExecution = Schedule.SchedulesRow.NextExecution.AddDays(DayOffset)
                DayOffset = 0
                ' Formatting with "g" and parsing back drops the seconds, so the run falls on a
                ' whole minute.
                Schedule.SchedulesRow.NextExecution = CDate(Schedule.SchedulesRow.NextExecution.AddSeconds(Schedule.BaseTime).ToString("g"))
                ' A Terminate date counts only when it is later than one day past DBDateZero and
                ' flag 32 is clear. If it falls on or before BaseDate, the schedule is put on
                ' hold, repeat and interval are cleared, Terminate is reset and the search ends.
                If Schedule.SchedulesRow.Terminate > MELRADEXBase.DBDateZero.AddDays(1) AndAlso
                        (Schedule.SchedulesRow.Flags And 32) = 0 AndAlso
                        Schedule.SchedulesRow.Terminate <= Schedule.BaseDate Then
                    Schedule.SchedulesRow.Repeat = 0
                    Schedule.SchedulesRow.SchedInterval = 0
                    Schedule.SchedulesRow.Status = SureSyncEnums.ScheduleStatus_Hold
                    Schedule.SchedulesRow.Terminate = MELRADEXBase.DBDateZero
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("Schedule Status set to {0} for {1}.", Schedule.SchedulesRow.Status, Schedule.SchedulesRow.ScheduleName), True)
                    If cSPI.MELRADEXProgramId = MELRADEXBase.MELRADEXProgramIds.SPI_SyncFiles Then
                        LogEvent(MELRADEXBase.EventSeverity.Severity_Information, MELRADEXBase.EventCategory.Category_ScheduleExpired,
                                 SPI_Msg(2318, Schedule.SchedulesRow.ScheduleName))
                    End If
                    Exit Do
                End If
                ' Repeating runs must fall before RepeatEnd, which is BaseDate plus RepeatUntil,
                ' moved one day later when the window crosses midnight or RepeatUntil is 0.
                If Schedule.SchedulesRow.Repeat > 0 AndAlso Schedule.SchedulesRow.RepeatInterval <> 0 Then
                    RepeatEnd = Schedule.BaseDate.AddSeconds(Schedule.SchedulesRow.RepeatUntil)
                    If Schedule.SchedulesRow.RepeatUntil < Schedule.SchedulesRow.RunTime OrElse Schedule.SchedulesRow.RepeatUntil = 0 Then
                        RepeatEnd = RepeatEnd.AddDays(1)
                    End If
                    ' Repeat 1 steps from RunTime by RepeatInterval until the time is not in the
                    ' past; reaching RepeatEnd moves to the next day and restarts the outer loop.
                    ' With RunTime 08:00, RepeatInterval 1800 and RepeatUntil 17:00, a call at
                    ' 09:10 steps through 08:00, 08:30 and 09:00 and stops at 09:30.
                    If Schedule.SchedulesRow.Repeat = 1 Then
                        Schedule.SchedulesRow.NextExecution = CDate(Schedule.BaseDate.AddSeconds(Schedule.SchedulesRow.RunTime).ToString("g"))
                        While Schedule.SchedulesRow.NextExecution < Now
                            Schedule.SchedulesRow.NextExecution = CDate(Schedule.SchedulesRow.NextExecution.AddSeconds(Schedule.SchedulesRow.RepeatInterval).ToString("g"))
                            If Schedule.SchedulesRow.NextExecution >= RepeatEnd Then
                                Schedule.BaseDate = Schedule.BaseDate.AddDays(1)
                                Schedule.BaseTime = Schedule.SchedulesRow.RunTime
                                Continue Do
                            End If
                        End While
                        Exit Do
                    End If
                    ' Other repeat values keep the computed time if it is before RepeatEnd;
                    ' otherwise the next day at RunTime is tried.
                    If Schedule.SchedulesRow.NextExecution < RepeatEnd Then
                        Exit Do
                    End If
                    Schedule.BaseDate = Schedule.BaseDate.AddDays(1)
                    Schedule.BaseTime = Schedule.SchedulesRow.RunTime
                Else
                    ' A non-repeating schedule keeps the time when it has no interval or the time
                    ' is still ahead; otherwise the next day is tried.
                    If Schedule.SchedulesRow.SchedInterval = 0 OrElse Schedule.SchedulesRow.NextExecution >= Now Then
                        Exit Do
                    End If
                    Schedule.BaseDate = Schedule.BaseDate.AddDays(1)
                    Schedule.BaseTime = Schedule.SchedulesRow.RunTime
                End If
            Loop
            Schedule.SchedulesRow.NextSchedExec = Schedule.SchedulesRow.NextExecution
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(TraceProcId)
        End Try
    End Sub

    ''' <summary>
    ''' Scans forward one day at a time from BaseDate and returns the first date that passes all
    ''' active filters (weekday, day of month, week of month and month). A filter is active only
    ''' when its SchedBy flag is set. The loop has no bound, so it ends only when some date matches.
    ''' </summary>
    Public Function GetNextExecutionDate(ByRef Schedule As TSchedList) As DateTime
        Dim CheckDate As DateTime
        Dim WeekNumber As Integer
        Dim TraceProcId As Integer = cSPI.MELRADEXEnter("SyncCommon.GetNextExecutionDate")
        CheckDate = Schedule.BaseDate.Date
        Do
            ' Weekday with Sunday first gives 1 for Sunday through 7 for Saturday, matching the
            ' pattern positions.
            If Not Schedule.SchedByWeekday OrElse Schedule.Weekdays(Weekday(CheckDate, FirstDayOfWeek.Sunday)) <> 0 Then
                ' Slot 32 stands for the last day of any month; it matches when the next day falls
                ' in another month.
                If Not Schedule.SchedByDay OrElse Schedule.Days(CheckDate.Day) <> 0 OrElse
                        (Schedule.Days(32) <> 0 AndAlso Month(CheckDate.AddDays(1)) <> Month(CheckDate)) Then
                    If Schedule.SchedByWeek Then
                        ' The week of the month comes from the day number: days 1 to 7 are week 1,
                        ' day 15 is week 3, and days 29 to 31 are week 5.
                        WeekNumber = (CheckDate.Day - 1) \ 7 + 1
                    End If
                    ' Slot 5 also matches any of the last seven days of a month, because seven
                    ' days later falls in the next month.
                    If Not Schedule.SchedByWeek OrElse Schedule.Weeks(WeekNumber) <> 0 OrElse
                            (Schedule.Weeks(5) <> 0 AndAlso Month(CheckDate.AddDays(7)) <> Month(CheckDate)) Then
                        If Not Schedule.SchedByMonth OrElse Schedule.Months(Month(CheckDate)) <> 0 Then
                            Exit Do
                        End If
                    End If
                End If
            End If
            CheckDate = CheckDate.AddDays(1)
        Loop
        GetNextExecutionDate = CheckDate
        cSPI.MELRADEXExit(TraceProcId)
    End Function

    ''' <summary>
    ''' Fills Schedule from a Schedule row. Each pattern is a string of "0" and "1" characters with
    ''' one per slot from index 1. With no SchedInterval, or no "1" in a pattern, an all-ones
    ''' pattern is used. A filter is switched on only when its pattern contains a "0"; Weekdays
    ''' "0111110", for example, enables the weekday filter and excludes Sunday and Saturday.
    ''' BaseDate and BaseTime start from NextExecution, or from midnight today when it is unset. A
    ''' pattern shorter than its slot count makes CByte fail on an empty character, and that error
    ''' goes to DebugNotify.
    ''' </summary>
    Public Sub LoadTSchedList(ByRef ScheduleItem As SyncSQLDBLib.Schedule, ByRef Schedule As TSchedList)
        Try
            Schedule.Initialize()
            Schedule.SchedulesRow = ScheduleItem
            Dim Index As Integer
            Dim Pattern As String
            With ScheduleItem
                Dim StartDate As DateTime = .NextExecution
                If .NextExecution.Date <= MELRADEXBase.DBDateZero Then
                    StartDate = DateTime.Today
                End If
                Schedule.BaseDate = StartDate.Date
                Schedule.BaseTime = StartDate.TimeOfDay.TotalSeconds

                Pattern = .Weekdays
                If .SchedInterval = 0 OrElse InStr(Pattern, "1") = 0 Then
                    Pattern = "1111111"
                End If
                Schedule.SchedByWeekday = InStr(Pattern, "0") <> 0
                For Index = 1 To 7
                    Schedule.Weekdays(Index) = CByte(Mid(Pattern, Index, 1))
                Next

                Pattern = .Weeks
                If .SchedInterval = 0 OrElse InStr(Pattern, "1") = 0 Then
                    Pattern = "11111"
                End If
                Schedule.SchedByWeek = InStr(Pattern, "0") <> 0
                For Index = 1 To 5
                    Schedule.Weeks(Index) = CByte(Mid(Pattern, Index, 1))
                Next

                Pattern = .Days
                If .SchedInterval = 0 OrElse InStr(Pattern, "1") = 0 Then
                    Pattern = New String("1"c, 32)
                End If
                Schedule.SchedByDay = InStr(Pattern, "0") <> 0
                For Index = 1 To 32
                    Schedule.Days(Index) = CByte(Mid(Pattern, Index, 1))
                Next

                Pattern = .Months
                If .SchedInterval = 0 Or InStr(Pattern, "1") = 0 Then
                    Pattern = New String("1"c, 12)
                End If
                Schedule.SchedByMonth = InStr(Pattern, "0") <> 0
                For Index = 1 To 12
                    Schedule.Months(Index) = CByte(Mid(Pattern, Index, 1))
                Next
            End With
        Catch ex As Exception
            DebugNotify(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Queues agent records in a per-instance Static queue and sends them as one LogEvent command.
    ''' Without an agent it reports success at once. A disconnected agent is dropped, SyncStatus
    ''' becomes SyncTerminated when the agent is required, and the result is False. An error
    ''' returned in ExData also drops the agent, but the result is then True; only a disconnected
    ''' agent or an exception gives False.
    ''' </summary>
    Private Function SendLogToScheduler(ByVal LogRecord As LogRecord) As Boolean
        Static LogRecordQueue As New Queue(Of LogRecord)
        Static NextSendTime As DateTime = DateTime.UtcNow
        Dim TraceProcId As Integer

        If Me.ServerLogAgent Is Nothing Then
            SendLogToScheduler = True
        Else
            Try
                TraceProcId = cSPI.MELRADEXEnter("SyncCommon.SendLogToScheduler")
                If Not Me.ServerLogAgent.StatusConnected Then
                    If MustConnectToServerLogAgent Then
                        Me.SyncStatus = SyncStsTypes.SyncTerminated
                    End If
                    Me.ServerLogAgent = Nothing
                    Exit Try
                End If
                If LogRecord IsNot Nothing Then
                    LogRecordQueue.Enqueue(LogRecord)
                End If
                If LogRecordQueue.Count = 0 Then
                    SendLogToScheduler = True
                    Exit Try
                End If
                ' Sends now in four cases: a flush call (Nothing) with records waiting, more than
                ' 30 queued, more than 10 seconds since the last send, or an Error-level record.
                ' Otherwise the record waits in the queue.
                If (LogRecord Is Nothing AndAlso LogRecordQueue.Count > 0) OrElse LogRecordQueue.Count > 30 OrElse
                        DateTime.UtcNow > NextSendTime OrElse
                        (LogRecord IsNot Nothing AndAlso LogRecord.EventSeverity >= MELRADEXBase.EventSeverity.Severity_Error) Then
                    Dim LogCommand As CommandRequest = m_ServerLogEventCommand
                    LogCommand.CommandType = CommandRequest.CommandTypes.LogEvent
                    LogCommand.ExData = Nothing
                    LogCommand.Flags = Nothing
                    LogCommand.RequestId = Guid.NewGuid
                    LogCommand.LogRecords = LogRecordQueue.ToArray
                    LogCommand.ScheduleId = Me.ScheduleId
                    LogCommand.JobKey = Me.JobKey
                    ' External jobs carry the ExternalJob flag, the job statistics (handed over
                    ' once and then cleared), the schedule name with the computer name as
                    ' FileName, and the database GUID.
                    If Not MustConnectToServerLogAgent Then
                        LogCommand.Flags = LogCommand.Flags Or CommandRequest.CommandFlags.ExternalJob
                        If Me.JobStatistics IsNot Nothing Then
                            LogCommand.JobStatistics = Me.JobStatistics
                            Me.JobStatistics = Nothing
                        End If
                        Using cn As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                            Dim ScheduleInfo As SyncSQLDBLib.Schedule = EntityHelper.ExecuteLinqQuery(Of SyncSQLDBLib.Schedule)(
                                Function()
                                    Dim x = From s In cn.Schedules.AsNoTracking
                                            Where s.ScheduleId = LogCommand.ScheduleId
                                            Select s
                                    Return x.FirstOrDefault
                                End Function,
                                "ScheduleInfo")
                            If ScheduleInfo Is Nothing Then
                                If cSPI.cMELRADEXLog.LogIsActive Then
                                    cSPI.cMELRADEXLog.InsertMsg(String.Format("Failed to find Schedule record for ScheduleId={0:n0}", LogCommand.ScheduleId), True)
                                End If
                            Else
                                LogCommand.FileName = String.Format("{0} ({1})", ScheduleInfo.ScheduleName, MachineName.LocalMachine.ComputerName)
                                LogCommand.DBGuid = Me.DatabaseGUID
                            End If
                        End Using
                    Else
                        LogCommand.Flags = LogCommand.Flags And Not CommandRequest.CommandFlags.ExternalJob
                    End If
                    ' The queue is cleared before the send. The records already sit in the
                    ' command's LogRecords array, so a failed send does not resend them.
                    LogRecordQueue.Clear()
                    Me.ServerLogAgent.StatusSendCommand(m_ServerLogEventCommand)
                    ' ExData being set after the send carries the agent's error.
                    If m_ServerLogEventCommand.ExData IsNot Nothing Then
                        SPI_AssertNotify(m_ServerLogEventCommand.ExData.CreateMELRADEXException(cSPI), SPI_Msg(6314) & SPI_Msg(6315))
                        If MustConnectToServerLogAgent Then
                            Me.SyncStatus = SyncStsTypes.SyncTerminated
                        End If
                        Me.ServerLogAgent = Nothing
                    End If
                    ' The next timed send comes no sooner than 10 seconds later.
                    NextSendTime = DateTime.UtcNow.AddSeconds(10)
                End If
                SendLogToScheduler = True
            Catch ex As Exception
                SPI_AssertNotify(ex, SPI_Msg(6314) & SPI_Msg(6315))
                If MustConnectToServerLogAgent Then
                    Me.SyncStatus = SyncStsTypes.SyncTerminated
                End If
                Me.ServerLogAgent = Nothing
            Finally
                cSPI.MELRADEXExit(TraceProcId)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Opens a topic in the compiled help file, using topic "1" when none is given. The file for
    ''' the UI language (AppPath, the two-letter code folder, then ProductName, the code and ".chm")
    ''' is preferred; otherwise AppPath plus ProductName and ".chm" is used. The process current
    ''' directory is changed to the help file's folder, which affects relative paths anywhere in the
    ''' process.
    ''' </summary>
    Public Sub DisplayHelpTopic(Optional ByVal HelpTopicId As String = "")
        Dim TraceProcId As Integer
        Try
            TraceProcId = cSPI.MELRADEXEnter("SyncCommon.DisplayHelpTopic")
            If String.IsNullOrEmpty(HelpTopicId) Then
                HelpTopicId = "1"
            End If
            Dim LanguageName As String = Threading.Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName.ToLower
            Dim HelpFilePath As String = AppPath & LanguageName & "\" & cSPI.ProductName & "." & LanguageName & ".chm"
            If Not File.Exists(HelpFilePath) Then
                HelpFilePath = AppPath & cSPI.ProductName & ".chm"
            End If
            Environment.CurrentDirectory = cSPI.MELRADEX_GetDirFromPath(HelpFilePath, False)
            System.Windows.Forms.Help.ShowHelp(New System.Windows.Forms.Form, HelpFilePath, System.Windows.Forms.HelpNavigator.TopicId, HelpTopicId)
        Catch ex As Exception
            DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(TraceProcId)
        End Try
    End Sub

    ''' <summary>
    ''' Working state for the schedule search. The pattern arrays are used from index 1, and index 0
    ''' stays unused: Weekdays 1 to 7, Days 1 to 32 (32 meaning the last day of a month), Weeks 1 to
    ''' 5 (5 also meaning the last week), and Months 1 to 12. Initialize must run first so the
    ''' arrays exist. As a Structure, it is passed ByRef so changes reach the caller.
    ''' </summary>
    Public Structure TSchedList
        Public SchedulesRow As SyncSQLDBLib.Schedule
        Public IntervalCount As Integer
        Public BaseDate As DateTime
        Public BaseTime As Double
        Public SchedByWeekday As Boolean
        Public SchedByDay As Boolean
        Public SchedByWeek As Boolean
        Public SchedByMonth As Boolean
        <VBFixedArray(7)> Public Weekdays() As Byte
        <VBFixedArray(32)> Public Days() As Byte
        <VBFixedArray(5)> Public Weeks() As Byte
        <VBFixedArray(12)> Public Months() As Byte

        Public Sub Initialize()
            ReDim Weekdays(7)
            ReDim Days(32)
            ReDim Weeks(5)
            ReDim Months(12)
        End Sub

        ''' <summary>
        ''' Copies the arrays into new ones so the copy's patterns are independent, while
        ''' SchedulesRow still refers to the same row object.
        ''' </summary>
        Public Function Copy() As TSchedList
            Dim NewSchedList As TSchedList
            NewSchedList.Initialize()
            NewSchedList.BaseDate = BaseDate
            NewSchedList.BaseTime = BaseTime
            Array.Copy(Days, NewSchedList.Days, Days.Length)
            NewSchedList.IntervalCount = IntervalCount
            Array.Copy(Months, NewSchedList.Months, Months.Length)
            NewSchedList.SchedByDay = SchedByDay
            NewSchedList.SchedByMonth = SchedByMonth
            NewSchedList.SchedByWeek = SchedByWeek
            NewSchedList.SchedByWeekday = SchedByWeekday
            NewSchedList.SchedulesRow = SchedulesRow
            Array.Copy(Weekdays, NewSchedList.Weekdays, Weekdays.Length)
            Array.Copy(Weeks, NewSchedList.Weeks, Weeks.Length)
            Return NewSchedList
        End Function
    End Structure

    ''' <summary>
    ''' One monitoring time window built from a MonitorInterval row. Weekdays has nine elements,
    ''' used from 1 to 8, and a pattern with no "1" becomes all ones. An EndTime of 0 means the
    ''' whole day (86400). The IntervalId taken from the row is replaced by the renumbering in
    ''' LoadMonitorIntervals.
    ''' </summary>
    Public Class TInterval
        Public Property IntervalId As Integer
        Public Property PriorityID As Integer
        Public Property ScheduleId As Integer
        Public Property Weekdays As Integer()
        Public Property StartTime As Double
        Public Property EndTime As Double
        Public Property FilterFileSize As Long
        Public Property Deleted As Boolean
        Public Property Flags As Integer

        Public Sub New(ByVal IntervalRow As SyncSQLDBLib.MonitorInterval)
            Weekdays = New Integer(8) {}
            IntervalId = -1
            ScheduleId = IntervalRow.ScheduleId
            StartTime = IntervalRow.StartTime
            EndTime = IntervalRow.EndTime
            If EndTime = 0 Then
                EndTime = Seconds24Hours
            End If
            PriorityID = IntervalRow.PriorityId
            FilterFileSize = IntervalRow.FilterFileSize
            IntervalId = IntervalRow.IntervalId
            Flags = IntervalRow.Flags
            Deleted = False
            Dim WeekdayPattern As String = IntervalRow.Weekdays
            If InStr(WeekdayPattern, "1") = 0 Then
                WeekdayPattern = "11111111"
            End If
            Weekdays = New Integer(8) {}
            For Index As Integer = 1 To 8
                Weekdays(Index) = CInt(Mid(WeekdayPattern, Index, 1))
            Next
        End Sub
    End Class

End Class
