' Holds one schedule record as plain properties plus links to its desktop folder, job definitions
' and monitor intervals. Clone makes a shallow copy that keeps every scalar value, including the
' foreign key ids, but drops the related objects. ToString builds a multi-line text dump for logs.
' In that dump, Double durations are treated as seconds and shown as TimeSpan values, and Byte or
' Integer codes are cast to shared enums so they show as names.
Imports System.Text
Imports ElvaVo.SureSyncEnums

Partial Public Class Schedule
    ''' <summary>Schedules.Flags bits SyncLicenseLib reads (SQLMailbox is the SQL schedule bit the scheduler names).</summary>
    <Flags>
    Public Enum SchFlags As Integer
        ''' <summary>
        ''' Each member is a single distinct bit, so a caller tests one with (Flags And value)
        ''' &lt;&gt; 0 and can set it without disturbing the other bits.
        ''' </summary>
        Disabled = &H400
        KeepForwardPaths = &H800
        SQLMailbox = &H40000
    End Enum
    ''' <summary>Schedules.Flags bits the desktop tests when it copies a SQL protection schedule with its
    ''' two hidden schedules (differential and log backup), found through PrimaryScheduleId.</summary>
    <Flags>
    Public Enum Schedule_Flags As Integer
        ''' <summary>
        ''' Takes its value from the shared flags enum, so a test against either enum checks the
        ''' same bit of Flags.
        ''' </summary>
        ScheduleIsSQLDifferential = ElvaVo.SureSyncEnums.ScheduleFlags.IsSQLDifferential
        ScheduleIsHiddenDifferential = &H1000
        ScheduleIsHiddenLog = &H2000
    End Enum

    ' Properties    
    Public Property ScheduleId As Integer
    ''' <summary>
    ''' Clone keeps this id but clears DesktopFolder, so a copy still names its folder by id only.
    ''' </summary>
    Public Property DesktopFolderId As Integer
    Public Property ScheduleName As String
    ''' <summary>
    ''' ToString casts this code to ScheduleTypes, so a defined value prints as its member name and
    ''' any other value prints as the number.
    ''' </summary>
    Public Property ScheduleType As Byte
    Public Property Description As String
    Public Property Status As String
    Public Property NextExecution As Date
    Public Property NextSchedExec As Date
    ''' <summary>
    ''' Stored as seconds: ToString passes it to TimeSpan.FromSeconds, so 90 prints as 00:01:30.
    ''' RepeatInterval, RepeatUntil, LastDuration, ScriptWait and StatsResetInterval are displayed
    ''' the same way.
    ''' </summary>
    Public Property RunTime As Double
    Public Property Terminate As Date
    Public Property SchedServer As String
    Public Property ExecId As Integer
    Public Property UserId As String
    Public Property SchedulerUsed As String
    Public Property LastStarted As Date
    Public Property LastCompleted As Date
    Public Property LastDuration As Double
    Public Property LastNumFilesScanned As Integer
    Public Property LastNumFiles As Integer
    Public Property LastBytesPerSecond As Double
    Public Property SchedInterval As Byte
    Public Property Weekdays As String
    Public Property Days As String
    Public Property Weeks As String
    Public Property Months As String
    Public Property Repeat As Byte
    Public Property RepeatInterval As Double
    Public Property RepeatUntil As Double
    Public Property ScriptOnStart As String
    Public Property ScriptWait As Double
    Public Property ScriptOnFinish As String
    Public Property RetryCount As Short
    Public Property FailCount As Short
    Public Property RetryWait As Double
    Public Property FilterFileSize As Long
    Public Property PriorityId As Integer
    Public Property BusyMachine As String
    Public Property BusyProcessId As Integer
    Public Property BusyAgentId As Integer
    Public Property BusyJobId As Guid
    Public Property MaxErrorForScript As Short
    Public Property StatsResetInterval As Double
    Public Property EventLogLevel As Short
    Public Property LoggingLevel As Short
    Public Property LogPath As String
    Public Property NextSecurityId As Integer
    Public Property PrimaryScheduleId As Integer
    Public Property JobKey As Guid
    ''' <summary>
    ''' Holds the bits from the enums above. ToString shows it cast to SchedulesFlags rather than as
    ''' a raw integer.
    ''' </summary>
    Public Property Flags As Integer
    Public Property AlterDate As Date
    Public Property AlterUser As String

    ' Relationships
    Public Overridable Property DesktopFolder As DesktopFolder
    ''' <summary>
    ''' Starts as an empty set, so a new instance can take Add calls without a null check.
    ''' </summary>
    Public Overridable Property JobDefinitions As ICollection(Of JobDefinition) = New HashSet(Of JobDefinition)
    Public Overridable Property MonitorIntervals As ICollection(Of MonitorInterval) = New HashSet(Of MonitorInterval)
    Public Overridable Property MonitorIntervals1 As ICollection(Of MonitorInterval) = New HashSet(Of MonitorInterval)

    Public Function Clone() As Schedule
        ' MemberwiseClone copies every field as it stands, so reference properties would still
        ' point at the original's objects until the next lines replace them.
        Dim that As Schedule = MyBase.MemberwiseClone()
        that.DesktopFolder = Nothing
        ' Gives the copy new empty sets, so adding to the copy's collections never changes the
        ' original's.
        that.JobDefinitions = New HashSet(Of JobDefinition)
        that.MonitorIntervals = New HashSet(Of MonitorInterval)
        that.MonitorIntervals1 = New HashSet(Of MonitorInterval)
        Return that
    End Function

    Public Overrides Function ToString() As String
        ' 2048 is only the starting capacity; the builder grows if the dump is longer.
        Dim s As New StringBuilder(2048)
        ' The n0 format adds group separators by the current culture and shows no decimals, so
        ' 12345 prints as 12,345 under an English culture.
        s.AppendFormat("Schedule ScheduleId={0:n0}, ScheduleName={1}", ScheduleId, ScheduleName)
        s.AppendFormat(", DesktopFolderId={0:n0}", DesktopFolderId)
        ' Each line break is followed by four spaces, which indents every line after the first.
        s.Append(Environment.NewLine)
        s.Append("    ")
        s.AppendFormat("Description={0}", Description)
        s.Append(Environment.NewLine)
        s.Append("    ")
        s.AppendFormat("Status={0}", Status)
        s.AppendFormat(", ScheduleType={0}", CType(ScheduleType, ScheduleTypes))
        ' A Date that was never set prints as 0001-01-01 00:00:00.
        s.AppendFormat(", NextExecution={0:yyyy-MM-dd HH:mm:ss}", NextExecution)
        s.AppendFormat(", NextSchedExec={0:yyyy-MM-dd HH:mm:ss}", NextSchedExec)
        s.AppendFormat(", Terminate={0:yyyy-MM-dd HH:mm:ss}", Terminate)
        s.Append(Environment.NewLine)
        s.Append("    ")
        s.AppendFormat("ExecId={0:n0}", ExecId)
        s.AppendFormat(", SchedServer={0}", SchedServer)
        s.AppendFormat(", RetryCount={0:n0}", RetryCount)
        s.AppendFormat(", RetryWait={0}", RetryWait)
        s.AppendFormat(", FailCount={0:n0}", FailCount)
        s.Append(Environment.NewLine)
        s.Append("    ")
        s.AppendFormat("RunTime={0}", TimeSpan.FromSeconds(RunTime))
        s.AppendFormat(", SchedInterval={0}", SchedInterval)
        s.AppendFormat(", Repeat={0}", CType(Repeat, SchedulesRepeatValues))
        s.AppendFormat(", RepeatInterval={0}", TimeSpan.FromSeconds(RepeatInterval))
        s.AppendFormat(", RepeatUntil={0}", TimeSpan.FromSeconds(RepeatUntil))
        s.Append(Environment.NewLine)
        s.Append("    ")
        s.AppendFormat("LastStarted={0:yyyy-MM-dd HH:mm:ss}", LastStarted)
        s.AppendFormat(", LastCompleted={0:yyyy-MM-dd HH:mm:ss}", LastCompleted)
        s.AppendFormat(", LastDuration={0}", TimeSpan.FromSeconds(LastDuration))
        s.AppendFormat(", LastNumFilesScanned={0:n0}", LastNumFilesScanned)
        s.AppendFormat(", LastNumFiles={0:n0}", LastNumFiles)
        ' n0 rounds this Double to a whole number for display, so 1536.7 prints as 1,537.
        s.AppendFormat(", LastBytesPerSecond={0:n0}", LastBytesPerSecond)
        s.Append(Environment.NewLine)
        s.Append("    ")
        s.AppendFormat("BusyMachine={0}", BusyMachine)
        s.AppendFormat(", BusyProcessId={0}", BusyProcessId)
        s.AppendFormat(", BusyAgentId={0:n0}", BusyAgentId)
        s.AppendFormat(", BusyJobId={0}", BusyJobId)
        s.AppendFormat(", SchedulerUsed={0}", SchedulerUsed)
        s.AppendFormat(", PrimaryScheduleId={0:n0}", PrimaryScheduleId)
        s.Append(Environment.NewLine)
        s.Append("    ")
        s.AppendFormat("Weekdays={0}", Weekdays)
        s.AppendFormat(", Days={0}", Days)
        s.AppendFormat(", Weeks={0}", Weeks)
        s.AppendFormat(", Months={0}", Months)
        s.Append(Environment.NewLine)
        s.Append("    ")
        s.AppendFormat("ScriptOnStart={0}", ScriptOnStart)
        s.AppendFormat(", ScriptWait={0}", TimeSpan.FromSeconds(ScriptWait))
        s.AppendFormat(", ScriptOnFinish={0}", ScriptOnFinish)
        s.AppendFormat(", MaxErrorForScript={0:n0}", MaxErrorForScript)
        s.Append(Environment.NewLine)
        s.Append("    ")
        s.AppendFormat("StatsResetInterval={0}", TimeSpan.FromSeconds(StatsResetInterval))
        s.AppendFormat(", EventLogLevel={0}", EventLogLevel)
        s.AppendFormat(", LogPath={0}", LogPath)
        s.AppendFormat(", NextSecurityId={0:n0}", NextSecurityId)
        s.AppendFormat(", JobKey={0}", JobKey)
        s.Append(Environment.NewLine)
        s.Append("    ")
        s.AppendFormat("FilterFileSize={0:n0}", FilterFileSize)
        s.AppendFormat(", PriorityId={0}", PriorityId)
        s.AppendFormat(", UserId={0}", UserId)
        s.Append(Environment.NewLine)
        s.Append("    ")
        ' The cast only changes how the value is displayed; the stored Integer is unchanged.
        s.AppendFormat("Flags={0}", CType(Flags, SchedulesFlags))
        s.AppendFormat(", AlterDate={0:yyyy-MM-dd HH:mm:ss}", AlterDate)
        s.AppendFormat(", AlterUser={0}", AlterUser)
        Return s.ToString
    End Function

End Class
