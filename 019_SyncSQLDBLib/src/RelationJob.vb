' Holds one relation job's settings, run statistics and busy markers, plus Overridable collections
' of related rows. The constructor and Clone both give those collections empty HashSets, so they
' start non-Nothing. Clone keeps the scalar values but detaches the copy from the original's
' related objects. ToString turns the scalar properties into an indented multi-line diagnostic
' block.
Imports System.Text
Imports ElvaVo.MFTEnums
Imports ElvaVo.SureSyncEnums
Public Class RelationJob
    ''' <summary>RelationJobs.Flags bits SyncLicenseLib reads.</summary>
    <Flags>
    Public Enum JobFlags As Integer
        ''' <summary>
        ''' This bit lives in the same Flags integer as the other enum, so test it with a mask:
        ''' (Flags And &amp;H10) &lt;&gt; 0 is True when the bit is set, whatever other bits are on.
        ''' </summary>
        ForceTestBusy = &H10
    End Enum
    ''' <summary>RelationJobs.Flags bits the desktop tests and sets when it copies or moves jobs.</summary>
    <Flags>
    Public Enum RelationJobs_Flags As Integer
        ''' <summary>
        ''' The value is taken from RelationFlags.TemporaryObject, so this member and that flag
        ''' always mean the same bit; changing the value there changes it here.
        ''' </summary>
        rfTempRelation = ElvaVo.SureSyncEnums.RelationFlags.TemporaryObject
        ''' <summary>
        ''' &amp;H1000 and &amp;H2000 are separate bits and can be combined: a job with both set has
        ''' Flags And &amp;H3000 equal to &amp;H3000.
        ''' </summary>
        rfAllowChanges = &H1000
        rfEndPointMove = &H2000
    End Enum

    ''' <summary>
    ''' Every collection starts as an empty set, so callers can Add or enumerate right after New
    ''' without checking for Nothing.
    ''' </summary>
    Public Sub New()
        JobDefinitions = New HashSet(Of JobDefinition)()
        QueuedScans = New HashSet(Of QueuedScan)()
        RelationRules = New HashSet(Of RelationRule)()
        RootPaths = New HashSet(Of RootPath)()
        FileActions = New HashSet(Of FileAction)()
        RelationRulePaths = New HashSet(Of RelationRulePath)()
    End Sub

    Public Property RelationId As Integer
    Public Property DesktopFolderId As Integer
    Public Property RelationName As String
    Public Property RelationDesc As String
    Public Property RelationType As Byte
    Public Property LastExecuted As DateTime
    Public Property BusyMachine As String
    Public Property LastScheduleId As Integer
    Public Property BusyScheduleId As Integer
    Public Property BusyExecId As Integer
    Public Property BusyProcessId As Integer
    Public Property BusyAgentId As Integer
    Public Property BusyJobId As Guid
    Public Property UserId As String
    Public Property SchedulerUsed As String
    Public Property LastDuration As Double
    Public Property LastBlocksize As Integer
    Public Property LastNumFiles As Integer
    Public Property LastNumScanned As Integer
    Public Property LastBytesPerSecond As Double
    Public Property RetryFileCount As Short
    Public Property RetryFileWait As Double
    Public Property PriorityId As Integer
    Public Property Compression As Integer
    Public Property Encryption As Integer
    Public Property MaxDeletesWarning As Integer
    Public Property MaxDeletesCancel As Integer
    Public Property ScanSecurDate As DateTime
    Public Property NextSecurityId As Integer
    Public Property LastCompleted As DateTime
    Public Property LastFullScanDate As DateTime
    Public Property LastFullScanFiles As Integer
    Public Property LastFullScanDuration As Double
    Public Property IsEndpointJob As Boolean
    Public Property Flags As Integer
    Public Property AlterDate As DateTime
    Public Property AlterUser As String

    Public Overridable Property DesktopFolder As DesktopFolder
    Public Overridable Property JobDefinitions As ICollection(Of JobDefinition)
    Public Overridable Property QueuedScans As ICollection(Of QueuedScan)
    Public Overridable Property RelationRules As ICollection(Of RelationRule)
    Public Overridable Property RootPaths As ICollection(Of RootPath)
    Public Overridable Property FileActions As ICollection(Of FileAction)
    Public Overridable Property RelationRulePaths As ICollection(Of RelationRulePath)
    Public Function Clone() As RelationJob
        ' MemberwiseClone copies every property value, RelationId included, so the copy carries
        ' the original's key until the caller changes it.
        Dim Copy = DirectCast(Me.MemberwiseClone(), RelationJob)
        ' Without these resets the copy would point at the same collection objects as the
        ' original. Adding a row to the copy's RootPaths would then also add it to the original's
        ' set.
        Copy.DesktopFolder = Nothing
        Copy.FileActions = New HashSet(Of FileAction)
        Copy.JobDefinitions = New HashSet(Of JobDefinition)
        Copy.QueuedScans = New HashSet(Of QueuedScan)
        Copy.RelationRulePaths = New HashSet(Of RelationRulePath)
        Copy.RelationRules = New HashSet(Of RelationRule)
        Copy.RootPaths = New HashSet(Of RootPath)

        Return Copy
    End Function

    Public Overrides Function ToString() As String
        ' 4096 is only the starting capacity; the builder grows past it if the text is longer.
        Dim Info As StringBuilder = New StringBuilder(4096)
        ' n0 formats with group separators and no decimals in the current culture, e.g. 1234567
        ' becomes "1,234,567" under en-US.
        Info.AppendFormat("RelationJob RelationId={0:n0}", Me.RelationId)
        Info.AppendFormat(", DesktopFolderId={0:n0}", Me.DesktopFolderId)
        Info.AppendFormat(", RelationName={0}", Me.RelationName)
        Info.Append(Environment.NewLine)

        Info.Append("    ")
        Info.AppendFormat("RelationDesc={0}", Me.RelationDesc)
        Info.Append(Environment.NewLine)
        Info.Append("    ")
        ' ToLocalTime treats a value whose Kind is Unspecified as UTC, so these three dates shift
        ' by the local offset. ScanSecurDate and AlterDate below are printed as stored, without
        ' conversion.
        Info.AppendFormat("LastExecuted.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}", Me.LastExecuted.ToLocalTime)
        Info.AppendFormat(", LastCompleted.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}", Me.LastCompleted.ToLocalTime)
        Info.AppendFormat(", LastFullScanDate.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}", Me.LastFullScanDate.ToLocalTime)
        Info.AppendFormat(", LastScheduleId={0:n0}", Me.LastScheduleId)
        Info.Append(Environment.NewLine)
        Info.Append("    ")
        ' LastDuration holds seconds as a Double; 90.5 prints as "00:01:30.5000000".
        Info.AppendFormat("LastDuration={0}", TimeSpan.FromSeconds(Me.LastDuration))
        Info.AppendFormat(", LastBlocksize={0:n0}", Me.LastBlocksize)
        Info.AppendFormat(", LastNumFiles={0:n0}", Me.LastNumFiles)
        Info.AppendFormat(", LastNumScanned={0:n0}", Me.LastNumScanned)
        ' n0 on a Double rounds to a whole number, so 1536.7 bytes per second prints as "1,537".
        Info.AppendFormat(", LastBytesPerSecond={0:n0}", Me.LastBytesPerSecond)
        Info.Append(Environment.NewLine)
        Info.Append("    ")
        Info.AppendFormat("LastFullScanFiles={0:n0}", Me.LastFullScanFiles)
        Info.AppendFormat(", LastFullScanDuration={0}", TimeSpan.FromSeconds(Me.LastFullScanDuration))
        Info.AppendFormat(", ScanSecurDate={0:yyyy-MM-dd HH:mm:ss}", Me.ScanSecurDate)
        Info.AppendFormat(", SchedulerUsed={0}", Me.SchedulerUsed)
        Info.Append(Environment.NewLine)
        Info.Append("    ")
        Info.AppendFormat("BusyScheduleId={0:n0}", Me.BusyScheduleId)
        Info.AppendFormat(", BusyExecId={0:n0}", Me.BusyExecId)
        Info.AppendFormat(", BusyMachine={0}", Me.BusyMachine)
        Info.AppendFormat(", BusyProcessId={0:n0}", Me.BusyProcessId)
        Info.AppendFormat(", BusyAgentId={0:n0}", Me.BusyAgentId)
        Info.AppendFormat(", BusyJobId={0}", Me.BusyJobId)
        Info.Append(Environment.NewLine)
        Info.Append("    ")
        Info.AppendFormat("RetryFileCount={0:n0}", Me.RetryFileCount)
        ' RetryFileWait is also seconds; 2 prints as "00:00:02".
        Info.AppendFormat(", RetryFileWait={0}", TimeSpan.FromSeconds(Me.RetryFileWait))
        Info.AppendFormat(", PriorityId={0:n0}", Me.PriorityId)
        Info.Append(Environment.NewLine)

        Info.Append("    ")
        Info.AppendFormat("NextSecurityId={0:n0}", Me.NextSecurityId)
        Info.AppendFormat(", Compression={0:n0}", Me.Compression)
        ' Casting the Integer to EncryptionTypes prints the member name when the value matches
        ' one. A value with no matching member prints as its number.
        Info.AppendFormat(", Encryption={0}", CType(Me.Encryption, EncryptionTypes))
        Info.Append(Environment.NewLine)

        Info.Append("    ")
        Info.AppendFormat("IsEndpointJob={0}", Me.IsEndpointJob)
        Info.AppendFormat(", MaxDeletesWarning={0:n0}", Me.MaxDeletesWarning)
        Info.AppendFormat(", MaxDeletesCancel={0:n0}", Me.MaxDeletesCancel)
        Info.AppendFormat(", UserId={0}", Me.UserId)
        Info.Append(Environment.NewLine)
        Info.Append("    ")
        ' Flags is shown through RelationFlags, not through either enum declared in this class.
        ' The printed names therefore come from RelationFlags' members.
        Info.AppendFormat("Flags={0}", CType(Me.Flags, RelationFlags))
        Info.AppendFormat(", AlterDate={0:yyyy-MM-dd HH:mm:ss}", Me.AlterDate)
        Info.AppendFormat(", AlterUser={0}", Me.AlterUser)

        Return Info.ToString()
    End Function

End Class
