Namespace SyncDesktop
''' <summary>
''' Tree node for one schedule, real-time monitor or SQL backup schedule, over a Schedules row.
''' m_SchedulesRow is the persisted state. Edits are tracked against the values cached by
''' SetOriginalValues, and ApplyUpdates writes the row, its job definitions, monitor intervals,
''' alert filters and security through one context. The jobs of the schedule are its
''' FolderObjects (JobDefinitionItem), in JobStep order.
''' </summary>
Public Class DesktopScheduleItem
    Inherits TreeObjectItem
#Disable Warning BC42105, BC42106, BC42107, BC42309, BC40008 ' Functions without Return leave return value unset, ByRef param not Set, ByRef param not used later, XML Comments
    Private ModuleName As String = "DesktopScheduleItem"
    Private m_SchedulesRow As SyncSQLDBLib.Schedule = Nothing
    ''' <summary>
    ''' True from CreateNewSchedule until the row is first saved: ApplyUpdates adds the row
    ''' instead of attaching it, and the change record carries Add.
    ''' </summary>
    Private m_IsNewRow As Boolean = False
    Private m_ScheduleId As Integer = 0
    Private m_IsMonitor As Boolean = False
    Private m_Status As MELRADEXEnums.JobObjectStatus = MELRADEXEnums.JobObjectStatus.Unknown
    Private m_ExecId As Integer = 0
    Private m_BusyAgentId As Integer = 0
    Private m_BusyMachine As String = ""
    Private m_BusyJobId As Guid = Guid.Empty
    Private m_JobKey As Guid = Guid.Empty
    Private m_NextExecution As Date = DBDateZero
    Private m_LastStarted As Date = DBDateZero
    Private m_LastAlterDate As Date = DBDateZero
    Private m_LastAlterUser As String = ""
    ' Editable values of the row, cached by SetOriginalValues.
    Private m_StopAndHoldMonitor As Boolean = False
    Private m_DesiredScheduler As String = ""
    Private m_RunOnAnyServer As Boolean = False
    Private m_LockFiles As Boolean = False
    Private m_CancelCopiesAtIntervalEnd As Boolean = False
    Private m_RetryCount As Short = 0
    Private m_RetryWait As Date = DBDateZero
    Private m_RunTime As Date = DBDateZero
    Private m_SchedInterval As Byte = 0
    Private m_Weekdays As String = AllWeekdays
    Private m_Weeks As String = AllWeeks
    Private m_DaysOfMonth As String = AllDays
    Private m_Months As String = AllMonths
    Private m_Repeat As Byte = 0
    Private m_RepeatInterval As Date = DBDateZero
    Private m_RepeatUntil As Date = DBDateZero
    Private m_Terminate As Date = DBDateZero
    Private m_ScriptOnStart As String = ""
    Private m_ScriptOnFinish As String = ""
    Private m_ScriptWait As Date = DBDateZero
    Private m_LoggingLevel As Short = 0
    Private m_EventLogLevel As Short = 0
    Private m_LogPath As String = ""
    Private m_SelectedPriorityId As Integer = 0
    ' Children kept apart from the tree until ApplyUpdates writes them.
    Private m_MonitorIntervals As New System.Collections.ObjectModel.ObservableCollection(Of MonitorInterval)
    Private m_DeletedMonitorIntervals As New List(Of MonitorInterval)
    Private m_DeletedJobDefs As New List(Of JobDefinitionItem)
    Private m_NewJobDefs As New List(Of JobDefinitionItem)
    Private m_AlertDefns As New System.Collections.ObjectModel.ObservableCollection(Of AlertDefnItem)
    Private m_AvailableJobs As New System.Collections.ObjectModel.ObservableCollection(Of DesktopJobItem)
    Private m_AvailableRootsForMove As New System.Collections.ObjectModel.ObservableCollection(Of TreeObjectItem)
    ' The nested job wizard of a SQL or endpoint schedule (page JobForSchedule).
    Private m_NewJobItem As DesktopJobItem = Nothing
    Private m_JobWizardNav As WizardNavigation = Nothing

    ''' <summary>
    ''' Patterns of a new schedule: every weekday, week, day (32 is the last day) and month, in the
    ''' '0'/'1' form the scheduler reads (SyncCommon.LoadTSchedList), Sunday first.
    ''' </summary>
    Public Const AllWeekdays As String = "1111111"
    Public Const AllWeeks As String = "11111"
    Public Const AllDays As String = "11111111111111111111111111111111"
    Public Const AllMonths As String = "111111111111"

    ''' <summary>
    ''' Constructor for a new schedule or monitor. CreateNewSchedule must run first, because
    ''' security and rights read m_ScheduleId. Failures are rethrown.
    ''' </summary>
    Public Sub New(ParentDesktopFolder As DesktopFolder, ParentFolder As TreeObjectItem, IsSqlObject As Boolean,
                   IsSyncEndpointObject As Boolean, IsMonitor As Boolean, AsWizard As Boolean)
        Dim AELogId As Integer = cSPI.MELRADEXEnter(ModuleName & ".New (Create Schedule)")
        Try
            m_AsWizard = AsWizard
            Me.FolderType = TreeObjectItem.TreeObjectType.Schedule
            Me.ParentDesktopFolder = ParentDesktopFolder
            Me.ParentFolder = ParentFolder
            m_DesktopFolderId = ParentDesktopFolder.DesktopFolderId
            Me.IsSqlProtectionObject = IsSqlObject
            Me.IsSyncEndpointObject = IsSyncEndpointObject
            m_IsMonitor = IsMonitor
            CreateNewSchedule()
            ' New schedules start with inherited security, matching SetOriginalValues(True).
            LoadSecurity(True, 0, m_ScheduleId)
            Me.Permissions = cObjSecurity.EffectiveRights(DesktopFolderId, m_ScheduleId, 0, True, CurUserSecurityGroups)
            SetOriginalValues(True)
            SetUIProperties()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            OnPropertyChanged("CanUpdate", True)
            cSPI.MELRADEXExit(AELogId)
        End Try
    End Sub
    ''' <summary>
    ''' Constructor for an existing row. Without Read permission nothing else is loaded, and the
    ''' callers leave the item out of the tree.
    ''' </summary>
    Public Sub New(ByRef row As SyncSQLDBLib.Schedule, ParentDesktopFolder As DesktopFolder, ParentFolder As TreeObjectItem, AsWizard As Boolean)
        If row IsNot Nothing Then ModuleName = String.Format("DesktopScheduleItem[{0}({1})]", row.ScheduleName, row.ScheduleId)
        Dim AELogId As Integer = cSPI.MELRADEXEnter(ModuleName & ".New (Existing Schedule)")
        Try
            m_AsWizard = AsWizard
            Me.FolderType = TreeObjectItem.TreeObjectType.Schedule
            Me.ParentDesktopFolder = ParentDesktopFolder
            Me.ParentFolder = ParentFolder
            m_DesktopFolderId = ParentDesktopFolder.DesktopFolderId
            m_SchedulesRow = row
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(m_SchedulesRow.ToString, True)
            Me.IsSqlProtectionObject = (row.Flags And MELRADEXEnums.SObjectFlags.SqlProtected) <> 0
            Me.IsSyncEndpointObject = (row.Flags And MELRADEXEnums.SObjectFlags.SyncEndpoint) <> 0
            m_IsMonitor = (row.ScheduleType = MELRADEXEnums.ScheduleTypes.RealTimeMonitor)
            m_ScheduleId = row.ScheduleId
            ' The path name is "S" plus the id: schedule 42 gives "S42".
            Me.PathName = "S" & row.ScheduleId.ToString()
            Dim Inherited As Boolean = (row.Flags And MELRADEXEnums.SObjectFlags.Inheritance) <> 0
            LoadSecurity(Inherited, 0, m_ScheduleId)
            Me.Permissions = cObjSecurity.EffectiveRights(DesktopFolderId, m_ScheduleId, 0, Inherited, CurUserSecurityGroups)
            If (Me.Permissions And MELRADEXEnums.PermissionGrantedFlags.Read) = 0 Then Exit Sub
            SetOriginalValues(False)
            LoadJobs()
            LoadMonitorIntervals()
            LoadAlertFilters()
            SetUIProperties()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            OnPropertyChanged("CanUpdate", True)
            cSPI.MELRADEXExit(AELogId)
        End Try
    End Sub

#Region "Bindable Properties"
    Public ReadOnly Property ScheduleId As Integer
        Get
            Return m_ScheduleId
        End Get
    End Property
    Public ReadOnly Property IsMonitor As Boolean
        Get
            Return m_IsMonitor
        End Get
    End Property
    ''' <summary>
    ''' The status the scheduler wrote into the row's Status text, as of the last load.
    ''' </summary>
    Public ReadOnly Property Status As MELRADEXEnums.JobObjectStatus
        Get
            Return m_Status
        End Get
    End Property
    Public ReadOnly Property SchedulesRow As SyncSQLDBLib.Schedule
        Get
            Return m_SchedulesRow
        End Get
    End Property
    Public ReadOnly Property ExecId As Integer
        Get
            Return m_ExecId
        End Get
    End Property
    Public ReadOnly Property BusyAgentId As Integer
        Get
            Return m_BusyAgentId
        End Get
    End Property
    Public ReadOnly Property BusyMachine As String
        Get
            Return m_BusyMachine
        End Get
    End Property
    Public ReadOnly Property BusyJobId As Guid
        Get
            Return m_BusyJobId
        End Get
    End Property
    Public ReadOnly Property JobKey As Guid
        Get
            Return m_JobKey
        End Get
    End Property
    Public ReadOnly Property NextExecution As Date
        Get
            Return m_NextExecution
        End Get
    End Property
    Public ReadOnly Property LastStarted As Date
        Get
            Return m_LastStarted
        End Get
    End Property
    Public ReadOnly Property AlterDate As Date
        Get
            Return m_LastAlterDate.ToLocalTime()
        End Get
    End Property
    Public ReadOnly Property AlterUser As String
        Get
            Return m_LastAlterUser
        End Get
    End Property
    ''' <summary>
    ''' The job definitions of this schedule, in JobStep order.
    ''' </summary>
    Public ReadOnly Property JobsInSchedule As List(Of JobDefinitionItem)
        Get
            Return FolderObjects.OfType(Of JobDefinitionItem)().ToList()
        End Get
    End Property
    ''' <summary>
    ''' Jobs that can still be added to this schedule; LoadAvailableJobs fills it.
    ''' </summary>
    Public ReadOnly Property AvailableJobs As System.Collections.ObjectModel.ObservableCollection(Of DesktopJobItem)
        Get
            Return m_AvailableJobs
        End Get
    End Property
    Public ReadOnly Property MonitorIntervals As System.Collections.ObjectModel.ObservableCollection(Of MonitorInterval)
        Get
            Return m_MonitorIntervals
        End Get
    End Property
    Public ReadOnly Property AlertDefns As System.Collections.ObjectModel.ObservableCollection(Of AlertDefnItem)
        Get
            Return m_AlertDefns
        End Get
    End Property
    Public ReadOnly Property AvailableRootsForMove As System.Collections.ObjectModel.ObservableCollection(Of TreeObjectItem)
        Get
            Return m_AvailableRootsForMove
        End Get
    End Property
    Public ReadOnly Property JobPriorities As System.Collections.ObjectModel.ObservableCollection(Of JobPriorityListItem)
        Get
            Return JobPriorityListItems
        End Get
    End Property
    ''' <summary>
    ''' True when a job of this schedule has a backup root path (the scan-backup menu entry).
    ''' </summary>
    Public ReadOnly Property HasBackupRoots As Boolean
        Get
            For Each JobDef As JobDefinitionItem In JobsInSchedule
                If JobDef.JobItem IsNot Nothing AndAlso JobDef.JobItem.RootSet IsNot Nothing AndAlso
                        JobDef.JobItem.RootSet.BackupRootPaths.Count > 0 Then Return True
            Next
            Return False
        End Get
    End Property
    ''' <summary>
    ''' The endpoint client machines (upper case) of this monitor's jobs; change records for the
    ''' monitor go to these clients only.
    ''' </summary>
    Public Function EndpointClients() As List(Of String)
        Dim Clients As New List(Of String)
        For Each JobDef As JobDefinitionItem In JobsInSchedule
            If JobDef.JobItem Is Nothing OrElse JobDef.JobItem.RootSet Is Nothing Then Continue For
            For Each RootObj As RootPathItem In JobDef.JobItem.RootSet.RootPaths
                Dim ClientName As String = RootObj.SyncEndpointMachineName
                If Not String.IsNullOrEmpty(ClientName) AndAlso Not Clients.Contains(ClientName.ToUpperInvariant) Then
                    Clients.Add(ClientName.ToUpperInvariant)
                End If
            Next
        Next
        Return Clients
    End Function
    Public Overrides ReadOnly Property HasChanges As Boolean
        Get
            Dim Result As Boolean = MyBase.HasChanges OrElse m_DeletedJobDefs.Count <> 0 OrElse m_NewJobDefs.Count <> 0 OrElse
                                    m_DeletedMonitorIntervals.Count <> 0
            If Not Result Then Result = JobsInSchedule.Any(Function(j) j.HasChanges)
            If Not Result Then Result = m_MonitorIntervals.Any(Function(i) i.HasChanges OrElse i.IsNew)
            If Not Result Then Result = m_AlertDefns.Any(Function(a) a.HasChanges)
            Return Result
        End Get
    End Property
    ''' <summary>
    ''' A held schedule (Status "H") is not started by the scheduler. The endpoint monitor is run
    ''' by clearing this and stopped by setting it.
    ''' </summary>
    Public Property StopAndHoldMonitor As Boolean
        Get
            Return m_StopAndHoldMonitor
        End Get
        Set(value As Boolean)
            If value <> m_StopAndHoldMonitor Then
                m_StopAndHoldMonitor = value
                OnPropertyChanged("StopAndHoldMonitor")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The scheduler computer that must run this schedule (the row's SchedServer); "" lets any
    ''' scheduler run it.
    ''' </summary>
    Public Property DesiredScheduler As String
        Get
            Return m_DesiredScheduler
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            If value <> m_DesiredScheduler Then
                m_DesiredScheduler = value
                OnPropertyChanged("DesiredScheduler")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Lets another scheduler run the schedule when the desired one is not running (flag
    ''' AnyServer, as the scheduler and the command line read it).
    ''' </summary>
    Public Property RunOnAnyServer As Boolean
        Get
            Return m_RunOnAnyServer
        End Get
        Set(value As Boolean)
            If value <> m_RunOnAnyServer Then
                m_RunOnAnyServer = value
                OnPropertyChanged("RunOnAnyServer")
            End If
        End Set
    End Property
    Public Property LockFiles As Boolean
        Get
            Return m_LockFiles
        End Get
        Set(value As Boolean)
            If value <> m_LockFiles Then
                m_LockFiles = value
                OnPropertyChanged("LockFiles")
            End If
        End Set
    End Property
    Public Property CancelCopiesAtIntervalEnd As Boolean
        Get
            Return m_CancelCopiesAtIntervalEnd
        End Get
        Set(value As Boolean)
            If value <> m_CancelCopiesAtIntervalEnd Then
                m_CancelCopiesAtIntervalEnd = value
                OnPropertyChanged("CancelCopiesAtIntervalEnd")
            End If
        End Set
    End Property
    Public Property RetryCount As Short
        Get
            Return m_RetryCount
        End Get
        Set(value As Short)
            If value <> m_RetryCount Then
                m_RetryCount = value
                OnPropertyChanged("RetryCount")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The row's RetryWait seconds as DBDateZero.AddSeconds(seconds), for the time pickers.
    ''' </summary>
    Public Property RetryWait As Date
        Get
            Return m_RetryWait
        End Get
        Set(value As Date)
            If value <> m_RetryWait Then
                m_RetryWait = value
                OnPropertyChanged("RetryWait")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Time of day of the run (the row's RunTime seconds after midnight).
    ''' </summary>
    Public Property RunTime As Date
        Get
            Return m_RunTime
        End Get
        Set(value As Date)
            If value <> m_RunTime Then
                m_RunTime = value
                ValidateProperty("RunTime")
                OnPropertyChanged("RunTime")
            End If
        End Set
    End Property
    ''' <summary>
    ''' 0 runs once; any other value repeats on the dates the patterns allow.
    ''' </summary>
    Public Property SchedInterval As Byte
        Get
            Return m_SchedInterval
        End Get
        Set(value As Byte)
            If value <> m_SchedInterval Then
                m_SchedInterval = value
                ValidateProperty("SchedInterval")
                OnPropertyChanged("SchedInterval")
            End If
        End Set
    End Property
    Public Property Weekdays As String
        Get
            Return m_Weekdays
        End Get
        Set(value As String)
            If value <> m_Weekdays Then
                m_Weekdays = value
                ValidateProperty("Weekdays")
                OnPropertyChanged("Weekdays")
            End If
        End Set
    End Property
    Public Property Weeks As String
        Get
            Return m_Weeks
        End Get
        Set(value As String)
            If value <> m_Weeks Then
                m_Weeks = value
                ValidateProperty("Weeks")
                OnPropertyChanged("Weeks")
            End If
        End Set
    End Property
    Public Property DaysOfMonth As String
        Get
            Return m_DaysOfMonth
        End Get
        Set(value As String)
            If value <> m_DaysOfMonth Then
                m_DaysOfMonth = value
                ValidateProperty("DaysOfMonth")
                OnPropertyChanged("DaysOfMonth")
            End If
        End Set
    End Property
    Public Property Months As String
        Get
            Return m_Months
        End Get
        Set(value As String)
            If value <> m_Months Then
                m_Months = value
                ValidateProperty("Months")
                OnPropertyChanged("Months")
            End If
        End Set
    End Property
    ''' <summary>
    ''' 0 no repeat, 1 repeat from the start of the run, 2 from its end (Schedule_RepeatValues).
    ''' </summary>
    Public Property Repeat As Byte
        Get
            Return m_Repeat
        End Get
        Set(value As Byte)
            If value <> m_Repeat Then
                m_Repeat = value
                ValidateProperty("Repeat")
                OnPropertyChanged("Repeat")
            End If
        End Set
    End Property
    Public Property RepeatInterval As Date
        Get
            Return m_RepeatInterval
        End Get
        Set(value As Date)
            If value <> m_RepeatInterval Then
                m_RepeatInterval = value
                ValidateProperty("Repeat")
                OnPropertyChanged("RepeatInterval")
            End If
        End Set
    End Property
    Public Property RepeatUntil As Date
        Get
            Return m_RepeatUntil
        End Get
        Set(value As Date)
            If value <> m_RepeatUntil Then
                m_RepeatUntil = value
                OnPropertyChanged("RepeatUntil")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Date after which the schedule goes on hold; DBDateZero never ends it.
    ''' </summary>
    Public Property Terminate As Date
        Get
            Return m_Terminate
        End Get
        Set(value As Date)
            If value <> m_Terminate Then
                m_Terminate = value
                OnPropertyChanged("Terminate")
            End If
        End Set
    End Property
    Public Property ScriptOnStart As String
        Get
            Return m_ScriptOnStart
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            If value <> m_ScriptOnStart Then
                m_ScriptOnStart = value
                OnPropertyChanged("ScriptOnStart")
            End If
        End Set
    End Property
    Public Property ScriptOnFinish As String
        Get
            Return m_ScriptOnFinish
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            If value <> m_ScriptOnFinish Then
                m_ScriptOnFinish = value
                OnPropertyChanged("ScriptOnFinish")
            End If
        End Set
    End Property
    Public Property ScriptWait As Date
        Get
            Return m_ScriptWait
        End Get
        Set(value As Date)
            If value <> m_ScriptWait Then
                m_ScriptWait = value
                OnPropertyChanged("ScriptWait")
            End If
        End Set
    End Property
    Public Property LoggingLevel As Short
        Get
            Return m_LoggingLevel
        End Get
        Set(value As Short)
            If value <> m_LoggingLevel Then
                m_LoggingLevel = value
                OnPropertyChanged("LoggingLevel")
            End If
        End Set
    End Property
    Public Property EventLogLevel As Short
        Get
            Return m_EventLogLevel
        End Get
        Set(value As Short)
            If value <> m_EventLogLevel Then
                m_EventLogLevel = value
                OnPropertyChanged("EventLogLevel")
            End If
        End Set
    End Property
    Public Property LogPath As String
        Get
            Return m_LogPath
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            If value <> m_LogPath Then
                m_LogPath = value
                OnPropertyChanged("LogPath")
            End If
        End Set
    End Property
    Public Property SelectedPriorityId As Integer
        Get
            Return m_SelectedPriorityId
        End Get
        Set(value As Integer)
            If value <> m_SelectedPriorityId Then
                m_SelectedPriorityId = value
                OnPropertyChanged("SelectedPriorityId")
            End If
        End Set
    End Property
    ''' <summary>
    ''' One '0'/'1' position of a pattern: Kind "W" weekday 1-7 (Sunday first), "K" week 1-5
    ''' (5 also the last seven days), "D" day 1-32 (32 the last day), "M" month 1-12. The
    ''' frequency tab's check boxes read and write through these.
    ''' </summary>
    Public Function GetPatternFlag(Kind As String, Index As Integer) As Boolean
        Dim Pattern As String = PatternOf(Kind)
        Return Index >= 1 AndAlso Index <= Pattern.Length AndAlso Pattern(Index - 1) = "1"c
    End Function
    Public Sub SetPatternFlag(Kind As String, Index As Integer, Value As Boolean)
        Dim Chars() As Char = PatternOf(Kind).ToCharArray
        If Index < 1 OrElse Index > Chars.Length Then Exit Sub
        Chars(Index - 1) = If(Value, "1"c, "0"c)
        Select Case Kind
            Case "W" : Weekdays = New String(Chars)
            Case "K" : Weeks = New String(Chars)
            Case "D" : DaysOfMonth = New String(Chars)
            Case "M" : Months = New String(Chars)
        End Select
    End Sub
    Private Function PatternOf(Kind As String) As String
        Select Case Kind
            Case "W" : Return m_Weekdays
            Case "K" : Return m_Weeks
            Case "D" : Return m_DaysOfMonth
            Case "M" : Return m_Months
        End Select
        Return ""
    End Function
#End Region

#Region "Schedule rules"
    ''' <summary>
    ''' Maps the row's Status text to the tree status. The text is compared upper case; any other
    ''' text is Unknown.
    ''' </summary>
    Public Shared Function StatusFromText(StatusText As String) As MELRADEXEnums.JobObjectStatus
        Select Case (StatusText & "").ToUpperInvariant
            Case SureSyncEnums.ScheduleStatus_Hold : Return MELRADEXEnums.JobObjectStatus.Hold
            Case SureSyncEnums.ScheduleStatus_Busy : Return MELRADEXEnums.JobObjectStatus.Busy
            Case SureSyncEnums.ScheduleStatus_Done : Return MELRADEXEnums.JobObjectStatus.Success
            Case SureSyncEnums.ScheduleStatus_BetweenIntervals : Return MELRADEXEnums.JobObjectStatus.BetweenIntervals
            Case SureSyncEnums.ScheduleStatus_Ready : Return MELRADEXEnums.JobObjectStatus.Ready
            Case SureSyncEnums.ScheduleStatus_Waiting : Return MELRADEXEnums.JobObjectStatus.Waiting
        End Select
        Return MELRADEXEnums.JobObjectStatus.Unknown
    End Function
    ''' <summary>
    ''' The first date on or after FromDate that the patterns allow, as the scheduler picks it
    ''' (SyncCommon.GetNextExecutionDate): a pattern with no '1', or SchedInterval 0, allows
    ''' every date. Nothing when no date in 28 years (a full cycle of weekdays and leap years)
    ''' fits, which the scheduler would search for without end.
    ''' </summary>
    Public Shared Function NextRunDate(FromDate As Date, SchedInterval As Byte, Weekdays As String, Weeks As String,
                                       Days As String, Months As String) As Date?
        Dim AllowAll As Func(Of String, Boolean) = Function(p) SchedInterval = 0 OrElse String.IsNullOrEmpty(p) OrElse p.IndexOf("1"c) < 0
        Dim Allowed As Func(Of String, Integer, Boolean) = Function(p, i) i <= p.Length AndAlso p(i - 1) = "1"c
        Dim CheckDate As Date = FromDate.Date
        For DayCount As Integer = 0 To 28 * 366
            Dim DayOk As Boolean = AllowAll(Weekdays) OrElse Allowed(Weekdays, Weekday(CheckDate, FirstDayOfWeek.Sunday))
            If DayOk AndAlso Not AllowAll(Days) Then
                DayOk = Allowed(Days, CheckDate.Day) OrElse (Allowed(Days, 32) AndAlso CheckDate.AddDays(1).Month <> CheckDate.Month)
            End If
            If DayOk AndAlso Not AllowAll(Weeks) Then
                DayOk = Allowed(Weeks, (CheckDate.Day - 1) \ 7 + 1) OrElse (Allowed(Weeks, 5) AndAlso CheckDate.AddDays(7).Month <> CheckDate.Month)
            End If
            If DayOk AndAlso Not AllowAll(Months) Then DayOk = Allowed(Months, CheckDate.Month)
            If DayOk Then Return CheckDate
            CheckDate = CheckDate.AddDays(1)
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' The error text of a frequency, or "" when it is valid: the patterns must allow a date,
    ''' and a repeat needs an interval between runs.
    ''' </summary>
    Public Shared Function FrequencyError(SchedInterval As Byte, Weekdays As String, Weeks As String, Days As String,
                                          Months As String, Repeat As Byte, RepeatIntervalSeconds As Double) As String
        If Not NextRunDate(Date.Today, SchedInterval, Weekdays, Weeks, Days, Months).HasValue Then
            Return "The selected days, weeks and months never fall on the same date, so the schedule would never run. "
        End If
        If Repeat <> 0 AndAlso RepeatIntervalSeconds <= 0 Then
            Return "A repeating schedule needs a time between runs. "
        End If
        Return ""
    End Function
#End Region

#Region "Loading"
    ''' <summary>
    ''' Rebuilds the job definitions from the database in JobStep order, dropping unsaved job
    ''' edits of this schedule.
    ''' </summary>
    Public Sub LoadJobs()
        Dim AELogId As Integer
        Dim ExpandedStatus As Boolean = IsExpanded
        Try
            AELogId = cSPI.MELRADEXEnter(ModuleName & ".LoadJobs")
            FolderObjects.Clear()
            m_DeletedJobDefs.Clear()
            m_NewJobDefs.Clear()
            Using IxDB As SureSyncEntities = cSyncDBAccess.CreateDBContext
                Dim JobRows = WelreRix.EntityHelper.ExecuteLinqQuery(Of List(Of SyncSQLDBLib.JobDefinition))(Function() (
                    From r In IxDB.JobDefinitions.AsNoTracking Where r.ScheduleId = m_ScheduleId Order By r.JobStep Select r).ToList, "JobRows")
                For Each JobRow As SyncSQLDBLib.JobDefinition In JobRows
                    FolderObjects.Add(New JobDefinitionItem(JobRow, Me, ParentDesktopFolder))
                Next
            End Using
            LoadAvailableJobs()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            IsExpanded = ExpandedStatus
            cSPI.MELRADEXExit(AELogId)
        End Try
    End Sub
    ''' <summary>
    ''' Fills AvailableJobs with the loaded jobs of every desktop folder that this schedule of
    ''' the program does not run yet. SQL and endpoint schedules make their own jobs.
    ''' </summary>
    Public Sub LoadAvailableJobs()
        Try
            m_AvailableJobs.Clear()
            If Not IsSureSyncObject OrElse ParentDesktopFoldersSet Is Nothing Then Exit Try
            Dim InSchedule As List(Of Integer) = JobsInSchedule.Select(Function(j) j.JobId).ToList
            For Each Folder As DesktopFolder In ParentDesktopFoldersSet.DesktopFoldersCollection
                For Each SysFolder As DesktopSystemFolder In {Folder.RelationsSystemFolder, Folder.RestoresSystemFolder}
                    If SysFolder Is Nothing Then Continue For
                    For Each JobItem As DesktopJobItem In SysFolder.FolderObjects.OfType(Of DesktopJobItem)()
                        If Not InSchedule.Contains(JobItem.JobId) Then m_AvailableJobs.Add(JobItem)
                    Next
                Next
            Next
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub
    Private Sub LoadMonitorIntervals()
        Try
            m_MonitorIntervals.Clear()
            m_DeletedMonitorIntervals.Clear()
            If Not m_IsMonitor OrElse m_IsNewRow Then Exit Try
            Using IxDB As SureSyncEntities = cSyncDBAccess.CreateDBContext
                Dim IntervalRows = WelreRix.EntityHelper.ExecuteLinqQuery(Of List(Of SyncSQLDBLib.MonitorInterval))(Function() (
                    From r In IxDB.MonitorIntervals.AsNoTracking Where r.ScheduleId = m_ScheduleId Order By r.StartTime Select r).ToList, "IntervalRows")
                For Each IntervalRow As SyncSQLDBLib.MonitorInterval In IntervalRows
                    m_MonitorIntervals.Add(New MonitorInterval(IntervalRow, ParentDesktopFolder, Me))
                Next
            End Using
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Each alert definition appears once if it has at least one filter for this schedule.
    ''' </summary>
    Public Sub LoadAlertFilters()
        Dim AELogId As Integer
        Try
            AELogId = cSPI.MELRADEXEnter(ModuleName & ".LoadAlertFilters")
            m_AlertDefns.Clear()
            Using IxDB As SureSyncEntities = cSyncDBAccess.CreateDBContext
                Dim AlertDefnRows = WelreRix.EntityHelper.ExecuteLinqQuery(Of List(Of AlertDefn))(Function() (
                    From r In IxDB.AlertFilters.AsNoTracking Join d In IxDB.AlertDefns.AsNoTracking On r.AlertDefnId Equals d.AlertDefnId
                    Where r.ScheduleId = m_ScheduleId Order By r.AlertDefnId Select d Distinct).ToList(), "AlertDefns")
                For Each AlertDefnRow In AlertDefnRows
                    m_AlertDefns.Add(New AlertDefnItem(AlertDefnRow, 0, m_ScheduleId, Permissions, Me))
                Next
            End Using
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(AELogId)
        End Try
    End Sub
#End Region

#Region "Jobs, intervals, alert filters"
    ''' <summary>
    ''' Adds a job to the schedule. With Nothing, a SQL or endpoint schedule runs the wizard for a
    ''' new job of its own and saves it. An existing job gets a job definition after the last step;
    ''' SQL and endpoint schedules save it at once, schedules of the program with ApplyUpdates.
    ''' </summary>
    Public Sub AddNewJob(ByVal JobItem As DesktopJobItem)
        Dim AELogId As Integer
        Try
            AELogId = cSPI.MELRADEXEnter(ModuleName & ".AddNewJob")
            If JobItem Is Nothing Then
                If IsSureSyncObject Then Exit Try
                m_AsWizard = True
                UIPropertyControls.Clear()
                UIPropertyControls.Add(UIPropertyTabs.JobForSchedule)
                Dim JobWizard As New WizardForm(Me, False)
                JobWizard.Owner = Application.Current.MainWindow
                JobWizard.ShowDialog()
                Exit Try
            End If
            If JobsInSchedule.Any(Function(j) j.JobId = JobItem.JobId) Then Exit Try
            AddJobDefinition(JobItem)
            m_AvailableJobs.Remove(JobItem)
            If Not IsSureSyncObject Then ApplyUpdates()
            RaiseHasChanges()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            If m_AsWizard AndAlso Not m_IsNewRow AndAlso JobItem Is Nothing Then
                ' Back from the add-job wizard to the property tabs.
                m_AsWizard = False
                SetUIProperties()
            End If
            cSPI.MELRADEXExit(AELogId)
        End Try
    End Sub
    ''' <summary>
    ''' Takes a job out of the schedule. ApplyNow deletes its definition row at once (the job
    ''' itself too for a SQL or endpoint schedule, unless JobItem was cleared); otherwise the
    ''' delete waits for ApplyUpdates.
    ''' </summary>
    Public Sub DeleteJob(ByVal JobDef As JobDefinitionItem, ByVal ApplyNow As Boolean)
        Dim AELogId As Integer
        Try
            AELogId = cSPI.MELRADEXEnter(ModuleName & ".DeleteJob")
            If JobDef Is Nothing Then Exit Try
            FolderObjects.Remove(JobDef)
            If m_NewJobDefs.Remove(JobDef) Then
                ' Never saved: nothing to delete.
            ElseIf ApplyNow Then
                If JobDef.DeleteItem(True) Then
                    JobDef.IsDeleted = True
                    SendScheduleChange(ObjectChange.ObjChangeFlags.PropertiesChanged)
                End If
            Else
                JobDef.RemovedFromSelectedJobs = True
                m_DeletedJobDefs.Add(JobDef)
            End If
            LoadAvailableJobs()
            RaiseHasChanges()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(AELogId)
        End Try
    End Sub
    Private Sub AddJobDefinition(JobItem As DesktopJobItem)
        Dim JobDef As New JobDefinitionItem(Me, ParentDesktopFolder, NextJobStep(), m_ScheduleId, JobItem)
        FolderObjects.Add(JobDef)
        m_NewJobDefs.Add(JobDef)
    End Sub
    Private Function NextJobStep() As Short
        Dim LastStep As Short = 0
        For Each JobDef As JobDefinitionItem In JobsInSchedule
            If JobDef.JobStep > LastStep Then LastStep = JobDef.JobStep
        Next
        For Each JobDef As JobDefinitionItem In m_DeletedJobDefs
            If JobDef.JobStep > LastStep Then LastStep = JobDef.JobStep
        Next
        Return CShort(LastStep + 1)
    End Function
    ''' <summary>
    ''' The new interval is kept only if its window is closed with Save.
    ''' </summary>
    Public Sub AddNewMonitorInterval()
        Try
            Dim NewInterval As New MonitorInterval(ParentDesktopFolder, Me)
            If ShowMonitorIntervalWindow(NewInterval) Then
                m_MonitorIntervals.Add(NewInterval)
                RaiseHasChanges()
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub
    Public Sub EditMonitorInterval(ByVal Interval As MonitorInterval)
        Try
            If Interval Is Nothing Then Exit Try
            If Not ShowMonitorIntervalWindow(Interval) Then Interval.CancelUpdates()
            RaiseHasChanges()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub
    Public Sub DeleteMonitorInterval(ByVal Interval As MonitorInterval)
        Try
            If Interval Is Nothing Then Exit Try
            If Not g_WPFThemes.DisplayConfirm("Are you sure you want to delete the selected monitor interval?") Then Exit Try
            m_MonitorIntervals.Remove(Interval)
            ' An interval never saved has no row to delete.
            If Not Interval.IsNew Then m_DeletedMonitorIntervals.Add(Interval)
            RaiseHasChanges()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub
    Private Function ShowMonitorIntervalWindow(Interval As MonitorInterval) As Boolean
        Dim IntervalWindow As New MonitorIntervalWindow
        IntervalWindow.Owner = Application.Current.MainWindow
        IntervalWindow.DataContext = Interval
        Return IntervalWindow.ShowDialog() = True
    End Function
    ''' <summary>
    ''' Alert definitions already used by this schedule are removed from the candidates, so each
    ''' definition is filtered at most once. The new item is kept only if its wizard completes.
    ''' </summary>
    Public Sub AddAlertFilter()
        Dim AELogId As Integer
        Try
            AELogId = cSPI.MELRADEXEnter(ModuleName & ".AddAlertFilter")
            Dim NewAlertDef = New AlertDefnItem(Nothing, 0, m_ScheduleId, Me.Permissions, Me)
            For Each AlertDef As AlertDefnItem In m_AlertDefns
                Dim Used = NewAlertDef.PossibleAlertDefnsForFilter.FirstOrDefault(Function(d) d.AlertDefnId = AlertDef.AlertDefnId)
                If Used IsNot Nothing Then NewAlertDef.PossibleAlertDefnsForFilter.Remove(Used)
            Next
            If NewAlertDef.CreateWithWizard(True) Then
                m_AlertDefns.Add(NewAlertDef)
            End If
            RaiseHasChanges()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(AELogId)
        End Try
    End Sub
    Public Sub DeleteAlertFilters(ByVal AlertDef As AlertDefnItem)
        Dim AELogId As Integer
        Try
            AELogId = cSPI.MELRADEXEnter(ModuleName & ".DeleteAlertFilters")
            If AlertDef Is Nothing Then Exit Try
            If Not g_WPFThemes.DisplayConfirm("Are you sure you want to delete all the Alert Filters for the selected Alert Profile Name for this schedule?") Then
                Exit Try
            End If
            For Each AlertFilter As AlertFilterItem In AlertDef.AlertFilters
                ' Filters still in the Add state were never saved and are skipped.
                If Not AlertFilter.State = MFTEnums.AlertFilter_States.Add Then AlertFilter.DeleteItem(True)
            Next
            LoadAlertFilters()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(AELogId)
        End Try
    End Sub
#End Region

#Region "Permissions and moves"
    Public Sub UpdatePermissions()
        Try
            Me.Permissions = cObjSecurity.EffectiveRights(DesktopFolderId, m_ScheduleId, 0,
                (m_SchedulesRow.Flags And MELRADEXEnums.SObjectFlags.Inheritance) <> 0, CurUserSecurityGroups)
            For Each JobDef As JobDefinitionItem In JobsInSchedule
                JobDef.Permissions = Me.Permissions
            Next
            OnPropertyChanged("CanUpdate", True)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Runs only for schedules that inherit security.
    ''' </summary>
    Public Sub UpdateInheritedPermissions(ExternalUpdate As Boolean)
        Try
            If m_SchedulesRow Is Nothing OrElse (m_SchedulesRow.Flags And MELRADEXEnums.SObjectFlags.Inheritance) = 0 Then Exit Try
            Dim NewPermissions = cObjSecurity.EffectiveRights(DesktopFolderId, m_ScheduleId, 0, True, CurUserSecurityGroups)
            If NewPermissions <> Me.Permissions Then UpdatePermissions()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Moves a SQL or endpoint schedule to another root folder of the same kind, chosen in the
    ''' move dialog. The folder change is saved at once.
    ''' </summary>
    Public Sub MoveToRoot()
        Dim AELogId As Integer
        Try
            AELogId = cSPI.MELRADEXEnter(ModuleName & ".MoveToRoot")
            If IsSureSyncObject Then Exit Try
            m_AvailableRootsForMove = New System.Collections.ObjectModel.ObservableCollection(Of TreeObjectItem)
            For Each CurDesktopFolder As DesktopFolder In ParentDesktopFoldersSet.DesktopFoldersCollection
                If Not CurDesktopFolder.IsComputerRoot AndAlso Not CurDesktopFolder.IsLogReceiver AndAlso
                        CurDesktopFolder.DesktopFolderId <> DesktopFolderId AndAlso
                        CurDesktopFolder.IsSqlProtectionObject = IsSqlProtectionObject AndAlso
                        CurDesktopFolder.IsSyncEndpointObject = IsSyncEndpointObject Then
                    m_AvailableRootsForMove.Add(CurDesktopFolder)
                End If
            Next
            OnPropertyChanged("AvailableRootsForMove", True)
            Dim mtnControl = New MoveToNodeControl
            mtnControl.DataContext = Me
            Dim mtnDialog As New DialogWindow
            mtnDialog.Owner = Application.Current.MainWindow
            mtnDialog.Title = SPI_Msg(6338)
            mtnDialog.DialogContent.Content = mtnControl
            If mtnDialog.ShowDialog <> True Then Exit Try
            If MoveDestinationNode Is Nothing OrElse MoveDestinationNode.FolderType <> TreeObjectItem.TreeObjectType.Root Then
                g_WPFThemes.DisplayAlert(SPI_Msg(6339) & SPI_Msg(6340))
                Exit Try
            End If
            If (MoveDestinationNode.Permissions And MELRADEXEnums.PermissionGrantedFlags.AddObjects) = 0 Then
                g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(6341) & SPI_Msg(6340), MoveDestinationNode.ObjectName))
                Exit Try
            End If
            Dim OldParent As TreeObjectItem = ParentFolder
            DesktopFolderId = MoveDestinationNode.DesktopFolderId
            ApplyUpdates()
            If HasChanges Then Exit Try
            OldParent.RemoveChildObject(Me)
            ParentDesktopFolder = DirectCast(MoveDestinationNode, DesktopFolder)
            ParentFolder = MoveDestinationNode
            MoveDestinationNode.AddChildObject(Me)
            IsSelected = True
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            MoveDestinationNode = Nothing
            cSPI.MELRADEXExit(AELogId)
        End Try
    End Sub
#End Region

#Region "TreeObjectItem overrides"
    ''' <summary>
    ''' A change for another schedule (a job change passed down by the folders) updates or drops
    ''' the job definitions of that job. A change for this schedule reloads the row; status
    ''' changes from the scheduler reload only the row.
    ''' </summary>
    Public Overrides Function UpdateFolderItem(ByVal ObjectChange As ObjectChange) As TreeObjectItem
        Dim AENum As Integer, CurItem As TreeObjectItem = Nothing
        Try
            AENum = cSPI.MELRADEXEnter(ModuleName & ".UpdateFolderItem")
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(ObjectChange.ToString, True)
            If ObjectChange.ScheduleId <> m_ScheduleId Then
                If ObjectChange.RelationId <> 0 Then
                    For Each JobDef As JobDefinitionItem In JobsInSchedule.Where(Function(j) j.JobId = ObjectChange.RelationId)
                        If (ObjectChange.Flags And ObjectChange.ObjChangeFlags.Delete) <> 0 Then
                            FolderObjects.Remove(JobDef)
                        Else
                            JobDef.UpdateFolderItem(ObjectChange)
                        End If
                    Next
                End If
                LoadAvailableJobs()
                CurItem = Me
                Exit Try
            End If
            Using IxDB As SureSyncEntities = cSyncDBAccess.CreateDBContext
                Dim SchedRow = WelreRix.EntityHelper.ExecuteLinqQuery(Of SyncSQLDBLib.Schedule)(Function() (
                    From r In IxDB.Schedules.AsNoTracking Where r.ScheduleId = m_ScheduleId Select r).FirstOrDefault, "SchedRow")
                If SchedRow Is Nothing Then Exit Try
                m_SchedulesRow = SchedRow
                m_IsNewRow = False
            End Using
            Dim StatusOnly As Boolean = ObjectChange.PropertyType = MELRADEXEnums.PropertyPageTypes.Schedule_Status OrElse
                                        ObjectChange.PropertyType = MELRADEXEnums.PropertyPageTypes.Schedule_Status_Monitor
            If Not StatusOnly Then
                If String.Compare(m_SchedulesRow.ScheduleName, ObjectName, True) <> 0 AndAlso ParentFolder IsNot Nothing AndAlso Not m_AsWizard Then
                    ' The name is set first so the node is sorted by its new name.
                    m_ObjectName = m_SchedulesRow.ScheduleName
                    ParentFolder.MoveRenamedChildFolderObject(Me)
                End If
                If (ObjectChange.Flags And ObjectChange.ObjChangeFlags.SecurityChanged) <> 0 Then
                    LoadSecurity((m_SchedulesRow.Flags And MELRADEXEnums.SObjectFlags.Inheritance) <> 0, 0, m_ScheduleId)
                End If
                Me.Permissions = cObjSecurity.EffectiveRights(DesktopFolderId, m_ScheduleId, 0,
                    (m_SchedulesRow.Flags And MELRADEXEnums.SObjectFlags.Inheritance) <> 0, CurUserSecurityGroups)
                LoadJobs()
                LoadMonitorIntervals()
                LoadAlertFilters()
                SetOriginalValues(False, True)
            Else
                ' A status change leaves pending edits alone.
                RefreshRunState()
            End If
            CurItem = Me
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            OnPropertyChanged("Status", True)
            OnPropertyChanged("PropTypeImage", True)
            OnPropertyChanged("CanUpdate", True)
            cSPI.MELRADEXExit(AENum)
        End Try
        Return CurItem
    End Function
    ''' <summary>
    ''' Validates first and stops on any error. Writes the changed values into the row, adds or
    ''' attaches it, applies job definitions, intervals, alert filters and security, saves once and
    ''' finishes with DbUpdateCompleted.
    ''' </summary>
    Public Overrides Sub ApplyUpdates(Optional ByVal PassedContext As SureSyncEntities = Nothing)
        Dim AENum As Integer
        Dim cContext As SureSyncEntities = PassedContext
        Try
            AENum = cSPI.MELRADEXEnter(ModuleName & ".ApplyUpdates")
            If IsDeleted Then Exit Try
            ValidateInput(UIPropertyTabs.None)
            If m_PropertiesWithErrors.Count <> 0 Then
                g_WPFThemes.DisplayAlert(SPI_Msg(5919) & vbCrLf & Me.Error & vbCrLf)
                RaisePropChngOnChangedPropertyErrors()
                Exit Try
            End If
            If cContext Is Nothing Then cContext = cSyncDBAccess.CreateDBContext
            Dim ChangesMade As Boolean = m_ChangedHash.Count <> 0
            WriteChangesToRow()
            Dim WasNewRow As Boolean = m_IsNewRow
            If m_IsNewRow Then
                cContext.Schedules.Add(m_SchedulesRow)
            ElseIf m_ChangedHash.Count <> 0 Then
                cContext.Schedules.Attach(m_SchedulesRow)
                cContext.Entry(m_SchedulesRow).State = System.Data.Entity.EntityState.Modified
            End If
            If m_IsNewRow OrElse m_ChangedHash.Count <> 0 Then
                m_SchedulesRow.AlterDate = Date.UtcNow
                m_SchedulesRow.AlterUser = UserAndMachineNames
                ChangesMade = True
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Saving: " & m_SchedulesRow.ToString, True)
            End If
            For Each JobDef As JobDefinitionItem In m_DeletedJobDefs
                JobDef.DeleteItem(False, cContext)
                ChangesMade = True
            Next
            For Each JobDef As JobDefinitionItem In JobsInSchedule
                If JobDef.HasChanges OrElse m_NewJobDefs.Contains(JobDef) Then
                    JobDef.ApplyUpdates(cContext)
                    ChangesMade = True
                End If
            Next
            For Each Interval As MonitorInterval In m_DeletedMonitorIntervals
                Interval.DeleteItem(False, cContext)
                ChangesMade = True
            Next
            For Each Interval As MonitorInterval In m_MonitorIntervals
                If Interval.HasChanges OrElse Interval.IsNew Then
                    Interval.ApplyUpdates(cContext)
                    ChangesMade = True
                End If
            Next
            For Each AlertDef As AlertDefnItem In m_AlertDefns
                If AlertDef.HasChanges Then
                    AlertDef.ApplyUpdates(cContext)
                    ChangesMade = True
                End If
            Next
            If ChangesMade Then cSyncDBAccess.SaveChanges(cContext)
            ' Security rows are written after the schedule row exists.
            If SecurityHasChanges Then
                ApplySecurityUpdates()
                ChangesMade = True
            End If
            If ChangesMade Then DbUpdateCompleted(If(WasNewRow, UpdateType.Add, UpdateType.Update))
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            If PassedContext Is Nothing AndAlso cContext IsNot Nothing Then cContext.Dispose()
            cSPI.MELRADEXExit(AENum)
        End Try
    End Sub
    ''' <summary>
    ''' Only keys recorded in m_ChangedHash are copied; a new row takes every value.
    ''' </summary>
    Private Sub WriteChangesToRow()
        Dim Keys As IEnumerable(Of String) = m_ChangedHash.Keys.Cast(Of String)().ToList
        If m_IsNewRow Then Keys = m_OriginalHash.Keys.Cast(Of String)().Union(Keys).ToList
        With m_SchedulesRow
            For Each PropName As String In Keys
                Select Case PropName
                    Case "ObjectName" : .ScheduleName = (ObjectName & "").Trim
                    Case "ObjectDescription" : .Description = (ObjectDescription & "").Trim
                    Case "DesktopFolderId" : .DesktopFolderId = DesktopFolderId
                    Case "SecurityIsInherited" : .Flags = SetFlag(.Flags, MELRADEXEnums.SObjectFlags.Inheritance, SecurityIsInherited)
                    Case "StopAndHoldMonitor"
                        If m_StopAndHoldMonitor Then
                            .Status = SureSyncEnums.ScheduleStatus_Hold
                        ElseIf .Status = SureSyncEnums.ScheduleStatus_Hold OrElse String.IsNullOrEmpty(.Status) Then
                            .Status = SureSyncEnums.ScheduleStatus_Waiting
                        End If
                    Case "DesiredScheduler" : .SchedServer = m_DesiredScheduler
                    Case "RunOnAnyServer" : .Flags = SetFlag(.Flags, MFTEnums.Schedule_Flags.AnyServer, m_RunOnAnyServer)
                    Case "LockFiles" : .Flags = SetFlag(.Flags, MFTEnums.Schedule_Flags.LockFiles, m_LockFiles)
                    Case "CancelCopiesAtIntervalEnd" : .Flags = SetFlag(.Flags, MFTEnums.Schedule_Flags.CancelCopiesAtIntervalEnd, m_CancelCopiesAtIntervalEnd)
                    Case "RetryCount" : .RetryCount = m_RetryCount
                    Case "RetryWait" : .RetryWait = m_RetryWait.TimeOfDay.TotalSeconds
                    Case "RunTime" : .RunTime = m_RunTime.TimeOfDay.TotalSeconds
                    Case "SchedInterval" : .SchedInterval = m_SchedInterval
                    Case "Weekdays" : .Weekdays = m_Weekdays
                    Case "Weeks" : .Weeks = m_Weeks
                    Case "DaysOfMonth" : .Days = m_DaysOfMonth
                    Case "Months" : .Months = m_Months
                    Case "Repeat" : .Repeat = m_Repeat
                    Case "RepeatInterval" : .RepeatInterval = m_RepeatInterval.TimeOfDay.TotalSeconds
                    Case "RepeatUntil" : .RepeatUntil = m_RepeatUntil.TimeOfDay.TotalSeconds
                    Case "Terminate" : .Terminate = m_Terminate
                    Case "ScriptOnStart" : .ScriptOnStart = m_ScriptOnStart
                    Case "ScriptOnFinish" : .ScriptOnFinish = m_ScriptOnFinish
                    Case "ScriptWait" : .ScriptWait = m_ScriptWait.TimeOfDay.TotalSeconds
                    Case "LoggingLevel" : .LoggingLevel = m_LoggingLevel
                    Case "EventLogLevel" : .EventLogLevel = m_EventLogLevel
                    Case "LogPath" : .LogPath = m_LogPath
                    Case "SelectedPriorityId" : .PriorityId = m_SelectedPriorityId
                End Select
            Next
            ' A frequency change lets the scheduler compute the next run again.
            If Keys.Any(Function(k) {"RunTime", "SchedInterval", "Weekdays", "Weeks", "DaysOfMonth", "Months", "Repeat", "RepeatInterval", "RepeatUntil"}.Contains(k)) Then
                .NextExecution = DBDateZero
            End If
        End With
    End Sub
    Private Shared Function SetFlag(Flags As Integer, Bit As Integer, IsSet As Boolean) As Integer
        If IsSet Then Return Flags Or Bit
        Return Flags And Not Bit
    End Function
    ''' <summary>
    ''' A delete sends a Remove change for this schedule. Other updates build UpdateObjectChange and
    ''' send it (a wizard's caller sends it), then reset the cached originals.
    ''' </summary>
    Public Overrides Sub DbUpdateCompleted(UpdatePerformed As UpdateType, Optional SkipObjectChanges As Boolean = False)
        Try
            Dim PropType As MELRADEXEnums.PropertyPageTypes = If(m_IsMonitor, MELRADEXEnums.PropertyPageTypes.AttributesEndpoint,
                                                                 MELRADEXEnums.PropertyPageTypes.AttributesSqlSchedules)
            If UpdatePerformed = UpdateType.Delete Then
                Dim DeleteChange As New ObjectChange With {.Flags = ObjectChange.ObjChangeFlags.Remove, .FolderId = DesktopFolderId,
                                                           .ScheduleId = m_ScheduleId, .JobKey = m_JobKey, .PropertyType = PropType}
                If IsSyncEndpointObject Then
                    DeleteChange.Flags = DeleteChange.Flags Or ObjectChange.ObjChangeFlags.EndpointsChanged
                    DeleteChange.EndpointClients = EndpointClients()
                End If
                If ParentDesktopFolder IsNot Nothing Then ParentDesktopFolder.UpdateFolderItem(DeleteChange)
                If Not SkipObjectChanges Then SendChangeRec(DeleteChange, ObjectName)
                Exit Try
            End If
            UpdateObjectChange = New ObjectChange
            With UpdateObjectChange
                .Flags = ObjectChange.ObjChangeFlags.PropertiesChanged
                If UpdatePerformed = UpdateType.Add Then .Flags = .Flags Or ObjectChange.ObjChangeFlags.Add
                If SecurityHasChanges Then .Flags = .Flags Or ObjectChange.ObjChangeFlags.SecurityChanged
                .FolderId = DesktopFolderId
                .ScheduleId = m_ScheduleId
                .JobKey = m_JobKey
                .PropertyType = PropType
                .NextExecution = m_SchedulesRow.NextExecution
                If IsSyncEndpointObject Then
                    .Flags = .Flags Or ObjectChange.ObjChangeFlags.EndpointsChanged
                    .EndpointClients = EndpointClients()
                End If
            End With
            m_IsNewRow = False
            For Each JobDef As JobDefinitionItem In JobsInSchedule
                If JobDef.HasChanges OrElse m_NewJobDefs.Contains(JobDef) Then JobDef.DbUpdateCompleted(UpdatePerformed)
            Next
            m_NewJobDefs.Clear()
            For Each Interval As MonitorInterval In m_MonitorIntervals
                Interval.DbUpdateCompleted(UpdateType.Update)
            Next
            m_DeletedJobDefs.Clear()
            m_DeletedMonitorIntervals.Clear()
            m_DeletedSecurityItems.Clear()
            SetOriginalValues(False)
            ' A wizard that made the row leaves the change to its caller (the tree adds the node).
            If Not (m_AsWizard AndAlso UpdatePerformed = UpdateType.Add) AndAlso Not SkipObjectChanges Then
                ParentDesktopFoldersSet.RaiseInternalObjChanged(New DesktopFoldersSet.InteralObjectChangedArgs(UpdateObjectChange, True, ParentFolder))
                SendChangeRec(UpdateObjectChange, ObjectName)
            End If
            If m_AsWizard AndAlso UpdatePerformed = UpdateType.Add Then
                m_AsWizard = False
                SetUIProperties()
            End If
            WizPropertyIdx = -1
            RaiseHasChanges()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        End Try
    End Sub
    Private Sub SendScheduleChange(Flags As ObjectChange.ObjChangeFlags)
        Dim Change As New ObjectChange With {.Flags = Flags, .FolderId = DesktopFolderId, .ScheduleId = m_ScheduleId, .JobKey = m_JobKey,
            .PropertyType = If(m_IsMonitor, MELRADEXEnums.PropertyPageTypes.AttributesEndpoint, MELRADEXEnums.PropertyPageTypes.AttributesSqlSchedules)}
        SendChangeRec(Change, ObjectName)
    End Sub
    ''' <summary>
    ''' Refused while the schedule runs. The schedule row goes with its job definitions, monitor
    ''' intervals, alert filters and own security rows; a SQL or endpoint schedule takes its jobs
    ''' with it. ForceDelete skips the confirmation.
    ''' </summary>
    Public Overrides Function DeleteItem(Optional ByVal ForceDelete As Boolean = False,
                                         Optional ByVal PassedContext As SureSyncEntities = Nothing) As Boolean
        Dim Result As Boolean = False
        Dim AELogId As Integer
        Try
            AELogId = cSPI.MELRADEXEnter(ModuleName & ".DeleteItem")
            If IsDeleted Then Exit Try
            If m_Status = MELRADEXEnums.JobObjectStatus.Busy OrElse m_Status = MELRADEXEnums.JobObjectStatus.BetweenIntervals Then
                g_WPFThemes.DisplayAlert(String.Format("You cannot delete {0} while it is running. ", ObjectName))
                Exit Try
            End If
            If Not ForceDelete AndAlso Not g_WPFThemes.DisplayConfirm(String.Format("Are you sure you want to delete {0}?", ObjectName)) Then Exit Try
            If Not IsSureSyncObject Then
                For Each JobDef As JobDefinitionItem In JobsInSchedule
                    JobDef.DeleteItem(True)
                Next
            End If
            If Not m_IsNewRow Then
                Using IXDB As SureSyncEntities = cSyncDBAccess.CreateDBContext
                    cSyncDBAccess.ExecuteSqlCommand(IXDB, "Delete JobDefinitions Where ScheduleId=@P0 ", m_ScheduleId)
                    cSyncDBAccess.ExecuteSqlCommand(IXDB, "Delete MonitorIntervals Where ScheduleId=@P0 ", m_ScheduleId)
                    cSyncDBAccess.ExecuteSqlCommand(IXDB, "Delete AlertFilters Where ScheduleId=@P0 ", m_ScheduleId)
                    For Each SecItem As SecurityItem In m_SecurityItems
                        If Not SecItem.IsInherited Then SecItem.DeleteSecurityDefn()
                    Next
                    cSyncDBAccess.ExecuteSqlCommand(IXDB, "Delete Schedules Where ScheduleId=@P0 ", m_ScheduleId)
                End Using
            End If
            IsDeleted = True
            DbUpdateCompleted(UpdateType.Delete)
            Result = True
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            RaiseHasChanges()
            cSPI.MELRADEXExit(AELogId)
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Clears both change hashes and re-caches every editable value from m_SchedulesRow. Each
    ''' CacheOriginalPropertyValue call follows the field assignment it records.
    ''' </summary>
    Protected Overrides Sub SetOriginalValues(Optional ByVal IsNewItem As Boolean = False, Optional ByVal RaiseChangeEvents As Boolean = False)
        Dim AELogId As Integer
        Try
            AELogId = cSPI.MELRADEXEnter(ModuleName & ".SetOriginalValues")
            m_OriginalHash.Clear()
            m_ChangedHash.Clear()
            With m_SchedulesRow
                m_SecurityIsInherited = IsNewItem OrElse (.Flags And MELRADEXEnums.SObjectFlags.Inheritance) <> 0
                CacheOriginalPropertyValue("SecurityIsInherited", RaiseChangeEvents)
                m_ObjectName = .ScheduleName
                ModuleName = String.Format("DesktopScheduleItem[{0}]", m_ObjectName)
                CacheOriginalPropertyValue("ObjectName", RaiseChangeEvents)
                m_ObjectDescription = .Description & ""
                CacheOriginalPropertyValue("ObjectDescription", RaiseChangeEvents)
                m_DesktopFolderId = .DesktopFolderId
                CacheOriginalPropertyValue("DesktopFolderId", RaiseChangeEvents)
                m_StopAndHoldMonitor = (.Status = SureSyncEnums.ScheduleStatus_Hold)
                CacheOriginalPropertyValue("StopAndHoldMonitor", RaiseChangeEvents)
                m_DesiredScheduler = .SchedServer & ""
                CacheOriginalPropertyValue("DesiredScheduler", RaiseChangeEvents)
                m_RunOnAnyServer = (.Flags And MFTEnums.Schedule_Flags.AnyServer) <> 0
                CacheOriginalPropertyValue("RunOnAnyServer", RaiseChangeEvents)
                m_LockFiles = (.Flags And MFTEnums.Schedule_Flags.LockFiles) <> 0
                CacheOriginalPropertyValue("LockFiles", RaiseChangeEvents)
                m_CancelCopiesAtIntervalEnd = (.Flags And MFTEnums.Schedule_Flags.CancelCopiesAtIntervalEnd) <> 0
                CacheOriginalPropertyValue("CancelCopiesAtIntervalEnd", RaiseChangeEvents)
                m_RetryCount = .RetryCount
                CacheOriginalPropertyValue("RetryCount", RaiseChangeEvents)
                m_RetryWait = DBDateZero.AddSeconds(.RetryWait)
                CacheOriginalPropertyValue("RetryWait", RaiseChangeEvents)
                m_RunTime = DBDateZero.AddSeconds(.RunTime)
                CacheOriginalPropertyValue("RunTime", RaiseChangeEvents)
                m_SchedInterval = .SchedInterval
                CacheOriginalPropertyValue("SchedInterval", RaiseChangeEvents)
                m_Weekdays = If(String.IsNullOrEmpty(.Weekdays), AllWeekdays, .Weekdays)
                CacheOriginalPropertyValue("Weekdays", RaiseChangeEvents)
                m_Weeks = If(String.IsNullOrEmpty(.Weeks), AllWeeks, .Weeks)
                CacheOriginalPropertyValue("Weeks", RaiseChangeEvents)
                m_DaysOfMonth = If(String.IsNullOrEmpty(.Days), AllDays, .Days)
                CacheOriginalPropertyValue("DaysOfMonth", RaiseChangeEvents)
                m_Months = If(String.IsNullOrEmpty(.Months), AllMonths, .Months)
                CacheOriginalPropertyValue("Months", RaiseChangeEvents)
                m_Repeat = .Repeat
                CacheOriginalPropertyValue("Repeat", RaiseChangeEvents)
                m_RepeatInterval = DBDateZero.AddSeconds(.RepeatInterval)
                CacheOriginalPropertyValue("RepeatInterval", RaiseChangeEvents)
                m_RepeatUntil = DBDateZero.AddSeconds(.RepeatUntil)
                CacheOriginalPropertyValue("RepeatUntil", RaiseChangeEvents)
                m_Terminate = .Terminate
                CacheOriginalPropertyValue("Terminate", RaiseChangeEvents)
                m_ScriptOnStart = .ScriptOnStart & ""
                CacheOriginalPropertyValue("ScriptOnStart", RaiseChangeEvents)
                m_ScriptOnFinish = .ScriptOnFinish & ""
                CacheOriginalPropertyValue("ScriptOnFinish", RaiseChangeEvents)
                m_ScriptWait = DBDateZero.AddSeconds(.ScriptWait)
                CacheOriginalPropertyValue("ScriptWait", RaiseChangeEvents)
                m_LoggingLevel = .LoggingLevel
                CacheOriginalPropertyValue("LoggingLevel", RaiseChangeEvents)
                m_EventLogLevel = .EventLogLevel
                CacheOriginalPropertyValue("EventLogLevel", RaiseChangeEvents)
                m_LogPath = .LogPath & ""
                CacheOriginalPropertyValue("LogPath", RaiseChangeEvents)
                m_SelectedPriorityId = .PriorityId
                CacheOriginalPropertyValue("SelectedPriorityId", RaiseChangeEvents)
            End With
            RefreshRunState()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            OnPropertyChanged("CanUpdate", True)
            cSPI.MELRADEXExit(AELogId)
        End Try
    End Sub
    ''' <summary>
    ''' Run-time values are refreshed from the row but never cached, so they never count as changes.
    ''' </summary>
    Private Sub RefreshRunState()
        With m_SchedulesRow
            m_Status = StatusFromText(.Status)
            m_ExecId = .ExecId
            m_BusyAgentId = .BusyAgentId
            m_BusyMachine = .BusyMachine & ""
            m_BusyJobId = .BusyJobId
            m_JobKey = .JobKey
            m_NextExecution = .NextExecution
            m_LastStarted = .LastStarted
            m_LastAlterDate = .AlterDate
            m_LastAlterUser = .AlterUser & ""
        End With
    End Sub
    ''' <summary>
    ''' Builds the in-memory row only; ApplyUpdates adds it when the schedule is first saved. The id
    ''' is reserved from the control number before any save.
    ''' </summary>
    Private Sub CreateNewSchedule()
        m_ScheduleId = CInt(cSyncDBAccess.ControlNumIncrement("ScheduleId", 1, False, 0, 0))
        Me.PathName = "S" & m_ScheduleId.ToString()
        Dim Flags As Integer = MELRADEXEnums.SObjectFlags.Inheritance
        If IsSqlProtectionObject Then Flags = Flags Or MELRADEXEnums.SObjectFlags.SqlProtected
        If IsSyncEndpointObject Then Flags = Flags Or MELRADEXEnums.SObjectFlags.SyncEndpoint
        m_SchedulesRow = New SyncSQLDBLib.Schedule With {
            .ScheduleId = m_ScheduleId, .DesktopFolderId = DesktopFolderId, .ScheduleName = "", .Description = "",
            .ScheduleType = CByte(If(m_IsMonitor, MELRADEXEnums.ScheduleTypes.RealTimeMonitor, MELRADEXEnums.ScheduleTypes.Job)),
            .Status = SureSyncEnums.ScheduleStatus_Waiting, .NextExecution = DBDateZero, .NextSchedExec = DBDateZero,
            .RunTime = 0, .Terminate = DBDateZero, .SchedServer = "", .ExecId = 0, .UserId = "", .SchedulerUsed = "",
            .LastStarted = DBDateZero, .LastCompleted = DBDateZero, .SchedInterval = 1, .Weekdays = AllWeekdays, .Days = AllDays,
            .Weeks = AllWeeks, .Months = AllMonths, .Repeat = 0, .ScriptOnStart = "", .ScriptOnFinish = "", .BusyMachine = "",
            .BusyJobId = Guid.Empty, .NextSecurityId = 1, .JobKey = Guid.NewGuid, .Flags = Flags, .LogPath = "",
            .AlterDate = Date.UtcNow, .AlterUser = UserAndMachineNames}
        m_IsNewRow = True
    End Sub
    ''' <summary>
    ''' Tabs are appended in page order; the wizard shows a shorter set.
    ''' </summary>
    Private Sub SetUIProperties()
        UIPropertyControls.Clear()
        UIPropertyControls.Add(UIPropertyTabs.General)
        If m_AsWizard Then
            If IsSureSyncObject Then
                UIPropertyControls.Add(UIPropertyTabs.ScheduleJobs)
                UIPropertyControls.Add(If(m_IsMonitor, UIPropertyTabs.MonitorIntervals, UIPropertyTabs.ScheduleFrequency))
            Else
                If Not m_IsMonitor Then UIPropertyControls.Add(UIPropertyTabs.ScheduleFrequency)
                ' The nested job wizard comes last; its end finishes this wizard.
                UIPropertyControls.Add(UIPropertyTabs.JobForSchedule)
            End If
            Exit Sub
        End If
        If IsSureSyncObject Then UIPropertyControls.Add(UIPropertyTabs.ScheduleJobs)
        If m_IsMonitor Then
            UIPropertyControls.Add(UIPropertyTabs.MonitorIntervals)
            UIPropertyControls.Add(UIPropertyTabs.MonitorOptions)
        Else
            UIPropertyControls.Add(UIPropertyTabs.ScheduleFrequency)
            If IsSqlProtectionObject Then
                UIPropertyControls.Add(UIPropertyTabs.SQLBackupOptions)
            Else
                UIPropertyControls.Add(UIPropertyTabs.ScheduleOptions)
            End If
        End If
        If Not IsSyncEndpointObject Then UIPropertyControls.Add(UIPropertyTabs.ScheduleScripts)
        UIPropertyControls.Add(UIPropertyTabs.ScheduleLogging)
        If IsSureSyncObject Then UIPropertyControls.Add(UIPropertyTabs.ScheduleAlertFilters)
        UIPropertyControls.Add(UIPropertyTabs.Security)
    End Sub
    ''' <summary>
    ''' Steps through UIPropertyControls by WizPropertyIdx, validating the page being left. The
    ''' JobForSchedule page runs the new job's wizard nested; when that wizard reaches its end this
    ''' one finishes, and Finish saves the schedule with its new job.
    ''' </summary>
    Public Overrides Function RunWizard(ByRef WizNav As WizardNavigation) As Object
        Dim AELogId As Integer
        RunWizard = Nothing
        Try
            AELogId = cSPI.MELRADEXEnter(ModuleName & ".RunWizard")
            WizNav.HasErrors = False
            Dim Again As Boolean
            Do
                Again = False
                Select Case WizNav.NextOperation
                    Case WizardNavigation.Direction.Start
                        WizPropertyIdx = 0
                    Case WizardNavigation.Direction.GoToNext
                        If WizPropertyIdx = -1 Then Throw New ArgumentException(SPI_Msg(5908), SPI_Msg(5909))
                        If UIPropertyControls(WizPropertyIdx) <> UIPropertyTabs.JobForSchedule Then
                            If Not PageIsValid(WizNav) Then Exit Try
                            WizPropertyIdx += 1
                            If WizPropertyIdx >= UIPropertyControls.Count Then
                                WizPropertyIdx -= 1
                                Throw New ArgumentException(SPI_Msg(5911), SPI_Msg(5909))
                            End If
                        End If
                    Case WizardNavigation.Direction.GoToPrevious
                        If WizPropertyIdx <= 0 Then Throw New ArgumentException(SPI_Msg(5922), SPI_Msg(5909))
                        If UIPropertyControls(WizPropertyIdx) <> UIPropertyTabs.JobForSchedule OrElse
                                m_NewJobItem Is Nothing OrElse m_NewJobItem.WizPropertyIdx <= 0 Then
                            m_PropertiesWithErrors.Clear()
                            WizPropertyIdx -= 1
                            WizNav.DataContextOverride = Nothing
                            If m_NewJobItem IsNot Nothing Then m_NewJobItem.WizPropertyIdx = -1
                        End If
                    Case WizardNavigation.Direction.Cancel
                        If m_NewJobItem IsNot Nothing AndAlso m_JobWizardNav IsNot Nothing Then
                            m_JobWizardNav.NextOperation = WizardNavigation.Direction.Cancel
                            m_NewJobItem.RunWizard(m_JobWizardNav)
                        End If
                        m_NewJobItem = Nothing
                        m_JobWizardNav = Nothing
                        WizNav.DataContextOverride = Nothing
                        WizPropertyIdx = -1
                        If Not m_IsNewRow Then
                            m_AsWizard = False
                            SetUIProperties()
                        End If
                        Exit Try
                    Case WizardNavigation.Direction.Finish
                        If UIPropertyControls(WizPropertyIdx) <> UIPropertyTabs.JobForSchedule AndAlso Not PageIsValid(WizNav) Then Exit Try
                        If m_NewJobItem IsNot Nothing Then
                            AddJobDefinition(m_NewJobItem)
                        End If
                        If Not WizNav.SkipApplyUpdates Then ApplyUpdates()
                        If HasErrors Then
                            WizNav.HasErrors = True
                            Exit Try
                        End If
                        ' The job made by the nested wizard is read back as a saved job.
                        If m_NewJobItem IsNot Nothing Then LoadJobs()
                        m_NewJobItem = Nothing
                        m_JobWizardNav = Nothing
                        WizNav.DataContextOverride = Nothing
                        m_AsWizard = False
                        SetUIProperties()
                        Exit Try
                End Select
                With WizNav
                    .HasNext = WizPropertyIdx < UIPropertyControls.Count - 1
                    .HasPrevious = WizPropertyIdx <> 0
                End With
                Select Case UIPropertyControls(WizPropertyIdx)
                    Case UIPropertyTabs.General
                        Dim Page As New GeneralControl
                        Page.lblJobName.Visibility = Visibility.Visible
                        Page.txtJobName.Visibility = Visibility.Visible
                        If m_IsMonitor Then
                            Page.AdditonalContent.Content = New MonitorGeneralControl
                        Else
                            Page.AdditonalContent.Content = New ScheduleGeneralControl
                        End If
                        Page.AdditonalContent.Visibility = Visibility.Visible
                        RunWizard = Page
                        WizardHeader = If(m_IsMonitor, "Real-Time Monitor Name", "Schedule Name")
                    Case UIPropertyTabs.ScheduleJobs
                        LoadAvailableJobs()
                        RunWizard = New ScheduleJobsControl
                        WizardHeader = SPI_Msg(5230)
                    Case UIPropertyTabs.ScheduleFrequency
                        If IsSqlProtectionObject Then
                            RunWizard = New ScheduleFrequenciesControl
                        Else
                            RunWizard = New ScheduleFrequencyControl
                        End If
                        WizardHeader = "Scheduling"
                    Case UIPropertyTabs.MonitorIntervals
                        RunWizard = New MonitorIntervalsControl
                        WizardHeader = SPI_Msg(3065)
                    Case UIPropertyTabs.JobForSchedule
                        If m_NewJobItem Is Nothing Then
                            m_NewJobItem = New DesktopJobItem(ParentDesktopFolder, Me, False, IsSqlProtectionObject, IsSyncEndpointObject, True)
                            m_JobWizardNav = New WizardNavigation With {.NextOperation = WizardNavigation.Direction.Start,
                                                                        .IsNestedWizard = True, .SkipApplyUpdates = True}
                        ElseIf m_NewJobItem.WizPropertyIdx = -1 Then
                            m_JobWizardNav.NextOperation = WizardNavigation.Direction.Start
                        Else
                            m_JobWizardNav.NextOperation = WizNav.NextOperation
                        End If
                        WizNav.DataContextOverride = m_NewJobItem
                        m_JobWizardNav.HasErrors = False
                        RunWizard = m_NewJobItem.RunWizard(m_JobWizardNav)
                        WizNav.HasErrors = m_JobWizardNav.HasErrors
                        WizNav.HasPrevious = True
                        WizNav.HasNext = True
                        WizardHeader = m_NewJobItem.WizardHeader
                        ' The nested wizard reports Finish once its last page is left.
                        If m_JobWizardNav.NextOperation = WizardNavigation.Direction.Finish AndAlso Not WizNav.HasErrors Then
                            WizNav.NextOperation = WizardNavigation.Direction.Finish
                            Again = True
                        End If
                    Case Else
                        Throw New ArgumentException(String.Format(SPI_Msg(5933)))
                End Select
            Loop While Again
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(AELogId)
        End Try
    End Function
    Private Function PageIsValid(WizNav As WizardNavigation) As Boolean
        ValidateInput(UIPropertyControls(WizPropertyIdx))
        If Not HasErrors Then Return True
        g_WPFThemes.DisplayAlert(SPI_Msg(5910) & vbCrLf & Me.Error & vbCrLf)
        RaisePropChngOnChangedPropertyErrors()
        WizNav.HasErrors = True
        Return False
    End Function
    ''' <summary>
    ''' UIPropertyTabs.None validates every tab; ApplyUpdates uses this. Any other value checks
    ''' only that tab's input.
    ''' </summary>
    Public Overrides Sub ValidateInput(UITabType As UIPropertyTabs)
        Try
            If UITabType = UIPropertyTabs.None OrElse UITabType = UIPropertyTabs.General Then ValidateProperty("ObjectName")
            If UITabType = UIPropertyTabs.None OrElse UITabType = UIPropertyTabs.ScheduleFrequency Then ValidateProperty("SchedInterval")
            If UITabType = UIPropertyTabs.None OrElse UITabType = UIPropertyTabs.ScheduleJobs Then ValidateProperty("JobsInSchedule")
            If (UITabType = UIPropertyTabs.None AndAlso Not m_AsWizard) OrElse UITabType = UIPropertyTabs.Security Then
                ValidateProperty("SelectedSecurityItem")
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        End Try
    End Sub
    Protected Overrides Sub ValidateProperty(ByVal PropName As String)
        Try
            Select Case PropName
                Case "ObjectName"
                    If String.IsNullOrWhiteSpace(m_ObjectName) Then
                        UpdatePropertyError(PropName, SPI_Msg(5245))
                        Exit Try
                    End If
                    Dim SchedName As String = m_ObjectName.Trim
                    Using IxDB As SureSyncEntities = cSyncDBAccess.CreateDBContext
                        Dim NameInUse = WelreRix.EntityHelper.ExecuteLinqQuery(Of Boolean)(Function() (
                            From r In IxDB.Schedules.AsNoTracking Where r.ScheduleName = SchedName AndAlso r.ScheduleId <> m_ScheduleId
                            Select True).FirstOrDefault, "NameInUse")
                        UpdatePropertyError(PropName, If(NameInUse, SPI_Msg(5251) & SPI_Msg(5252), Nothing))
                    End Using
                Case "SchedInterval", "Weekdays", "Weeks", "DaysOfMonth", "Months", "Repeat", "RunTime"
                    If m_IsMonitor Then Exit Try
                    UpdatePropertyError("SchedInterval", FrequencyError(m_SchedInterval, m_Weekdays, m_Weeks, m_DaysOfMonth, m_Months,
                                                                        m_Repeat, m_RepeatInterval.TimeOfDay.TotalSeconds))
                Case "JobsInSchedule"
                    ' A monitor without a job has nothing to watch.
                    If m_IsMonitor AndAlso IsSureSyncObject AndAlso Not JobsInSchedule.Any Then
                        UpdatePropertyError(PropName, "A Real-Time Monitor must run at least one Job. ")
                    Else
                        UpdatePropertyError(PropName, Nothing)
                    End If
                Case "SelectedSecurityItem"
                    UpdatePropertyError(PropName, If(m_SecurityItems.Count = 0, SPI_Msg(6332), Nothing))
            End Select
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Reverts the row values, then reloads the job definitions, intervals and alert filters,
    ''' which are discarded by reloading rather than cancelled one by one.
    ''' </summary>
    Public Overrides Sub CancelUpdates()
        Try
            MyBase.CancelUpdates()
            If Not m_IsNewRow Then
                LoadJobs()
                LoadMonitorIntervals()
                LoadAlertFilters()
            End If
            RaiseHasChanges()
            RaiseHasErrors()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        End Try
    End Sub
#End Region
#Enable Warning BC42105, BC42106, BC42107, BC42309, BC40008
End Class
End Namespace
