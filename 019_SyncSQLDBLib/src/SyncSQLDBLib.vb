' Holds rows of sync rules, rule paths and root checkpoints as plain property bags, each with
' navigation properties that point to a parent RelationJob or RootPath. The Clone methods make
' shallow copies detached from their parent job. ToString builds multi-line diagnostic text and
' casts raw integer columns to enums, so flag and method names show instead of numbers.
Imports System.IO
Imports ElvaVo

#Region "RelationRules"

''' <summary>
''' One rule's settings. The integer attribute and flag columns stay raw integers and are only
''' converted to enums when displayed.
''' </summary>
Public Class RelationRule

    Public Property RelationId As Integer
    Public Property RuleNumber As Short
    Public Property SubDir As String
    Public Property FileMask As String
    Public Property Method As Short
    Public Property SaveHistory As Boolean
    Public Property DoSubs As Boolean
    Public Property IncludeAttr As Integer
    Public Property ExcludeAttr As Integer
    Public Property ForceAttrOn As Integer
    Public Property ForceAttrOff As Integer
    Public Property DateLow As Date
    Public Property DateHigh As Date
    Public Property DateRelative As Boolean
    Public Property RetryBusyCount As Short
    ''' <summary>
    ''' Seconds as a Double: ToString passes it to TimeSpan.FromSeconds, so 2.5 prints as
    ''' 00:00:02.5000000.
    ''' </summary>
    Public Property RetryBusyWait As Double
    Public Property FilterFileSize As Long
    Public Property DeleteFileSize As Long
    Public Property ArchiveRuleId As Guid
    ''' <summary>
    ''' ToString shows this through ToLocalTime, which treats an Unspecified-kind value as UTC. The
    ''' other dates are printed exactly as stored.
    ''' </summary>
    Public Property RestoreDate As Date
    Public Property MigratedUserPassword As String
    Public Property NewUserName As String
    Public Property NewGroupName As String
    Public Property NewShareName As String
    Public Property FolderIncludeAttr As Integer
    Public Property FolderExcludeAttr As Integer
    Public Property FolderForceAttrOn As Integer
    Public Property FolderForceAttrOff As Integer
    Public Property PriorityAdjust As Short
    Public Property Flags As Integer
    Public Property Flags2 As Integer
    Public Property AlterDate As Date
    Public Property AlterUser As String

    ''' <summary>
    ''' Overridable, so a derived type can override this navigation to the owning job.
    ''' </summary>
    Public Overridable Property RelationJob As RelationJob

    ''' <summary>
    ''' MemberwiseClone copies every field shallowly, so the copy shares string and Guid values with
    ''' the source. Only the parent link is cleared, so changing the copy does not reach back into
    ''' the job's rule set.
    ''' </summary>
    Public Shadows Function Clone() As RelationRule
        Dim Copy As RelationRule = DirectCast(MemberwiseClone(), RelationRule)
        Copy.RelationJob = Nothing 'Break the link back to our parent.
        Return Copy
    End Function
    Public Overrides Function ToString() As String
        Dim sData As New Text.StringBuilder(2048)
        sData.AppendFormat("RelationRule RelationId={0:n0}, RuleNumber={1:n0}", RelationId, RuleNumber)
        sData.Append(System.Environment.NewLine)
        sData.Append("    ")
        sData.AppendFormat("DoSubs={0}", DoSubs)
        sData.AppendFormat(", SubDir={0}", SubDir)
        sData.AppendFormat(", FileMask={0}", FileMask)
        sData.Append(System.Environment.NewLine)
        sData.Append("    ")
        ' Casting to the enum prints the member name; a value with no matching member prints as
        ' its number.
        sData.AppendFormat("Method={0}", CType(Method, SureSyncEnums.RuleMethods))
        sData.AppendFormat(", PriorityAdjust={0:n0}", PriorityAdjust)
        sData.AppendFormat(", ArchiveRuleId={0}", ArchiveRuleId)
        sData.AppendFormat(", DeleteFileSize={0:n0}", DeleteFileSize)
        sData.AppendFormat(", FilterFileSize={0}", FilterFileSize)
        sData.Append(System.Environment.NewLine)
        sData.Append("    ")
        ' FileAttributes is a flags enum, so a combined value prints as a name list: 3 prints as
        ' "ReadOnly, Hidden".
        sData.AppendFormat("IncludeAttr={0}", CType(IncludeAttr, FileAttributes))
        sData.AppendFormat(", ExcludeAttr={0}", CType(ExcludeAttr, FileAttributes))
        sData.AppendFormat(", ForceAttrOn={0}", CType(ForceAttrOn, FileAttributes))
        sData.AppendFormat(", ForceAttrOff={0}", CType(ForceAttrOff, FileAttributes))
        sData.Append(System.Environment.NewLine)
        sData.Append("    ")
        sData.AppendFormat("FolderIncludeAttr={0}", CType(FolderIncludeAttr, FileAttributes))
        sData.AppendFormat(", FolderExcludeAttr={0}", CType(FolderExcludeAttr, FileAttributes))
        sData.AppendFormat(", FolderForceAttrOn={0}", CType(FolderForceAttrOn, FileAttributes))
        sData.AppendFormat(", FolderForceAttrOff={0}", CType(FolderForceAttrOff, FileAttributes))
        sData.Append(System.Environment.NewLine)
        sData.Append("    ")
        ' Both words are cast to separate flag enums, so each prints its own set of names.
        sData.AppendFormat("Flags={0}", CType(Flags, SureSyncEnums.RulesFlags))
        sData.AppendFormat(", Flags2={0}", CType(Flags2, SureSyncEnums.RulesFlags2))
        sData.Append(System.Environment.NewLine)
        sData.Append("    ")
        sData.AppendFormat("SaveHistory={0}", SaveHistory)
        sData.AppendFormat(", RestoreDate.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}", RestoreDate.ToLocalTime)
        sData.Append(System.Environment.NewLine)
        sData.Append("    ")
        sData.AppendFormat("DateLow={0:yyyy-MM-dd HH:mm:ss}", DateLow)
        sData.AppendFormat(", DateHigh={0:yyyy-MM-dd HH:mm:ss}", DateHigh)
        sData.AppendFormat(", DateRelative={0}", DateRelative)
        sData.Append(System.Environment.NewLine)
        sData.Append("    ")
        sData.AppendFormat("RetryBusyCount={0:n0}", RetryBusyCount)
        sData.AppendFormat(", RetryBusyWait={0}", TimeSpan.FromSeconds(RetryBusyWait))
        sData.AppendFormat(", AlterDate={0:yyyy-MM-dd HH:mm:ss}", AlterDate)
        sData.AppendFormat(", AlterUser={0}", AlterUser)

        Return sData.ToString
    End Function
End Class

''' <summary>
''' Links a rule (RelationId, RuleNumber) to a RootPath by RootPathId, with an action code.
''' </summary>
Public Class RelationRulePath

    ''' <summary>RelationRulePaths.Action (a tinyint): Backup is SyncActions.cPossibleBackup.</summary>
    Public Enum Actions As Byte
        ''' <summary>
        ''' The constant must fit in a Byte, or this enum does not compile.
        ''' </summary>
        Backup = ElvaVo.SureSyncEnums.SyncActions.cPossibleBackup
    End Enum

    Public Property RelationId As Integer
    Public Property RootPathId As Guid
    Public Property RuleNumber As Short
    ''' <summary>
    ''' Stored as a raw Byte rather than Actions, so comparisons with Actions.Backup need a
    ''' conversion. ToString prints it as a number.
    ''' </summary>
    Public Property Action As Byte
    Public Property Flags As Integer
    Public Property AlterDate As Date
    Public Property AlterUser As String

    Public Overridable Property RelationJob As RelationJob
    Public Overridable Property RootPath As RootPath

    ''' <summary>
    ''' Only RelationJob is cleared. The copy still refers to the same RootPath object as the
    ''' source.
    ''' </summary>
    Public Shadows Function Clone() As RelationRulePath
        Dim Copy As RelationRulePath = DirectCast(MemberwiseClone(), RelationRulePath)
        Copy.RelationJob = Nothing 'Break the link back to our parent.
        Return Copy
    End Function
    Public Overrides Function ToString() As String
        ' The capacity is only an initial size; the builder grows as needed.
        Dim sData As New Text.StringBuilder(4096)
        sData.AppendFormat("RelationRulePath RelationId={0:n0}", RelationId)
        sData.AppendFormat(", RuleNumber={0:n0}", RuleNumber)
        sData.AppendFormat(", RootPathId={0}", RootPathId)
        sData.AppendFormat(", Action={0}", Action)
        sData.Append(System.Environment.NewLine)
        sData.Append("    ")
        sData.AppendFormat("Flags={0}", Flags)
        sData.AppendFormat(", AlterDate={0:yyyy-MM-dd HH:mm:ss}", AlterDate)
        sData.AppendFormat(", AlterUser={0}", AlterUser)
        Return sData.ToString
    End Function
End Class

#End Region

#Region "RootCheckpoint"
''' <summary>
''' Records a journal position for one root path: JournalId, the USNCheckpoint reached and the time
''' of the last journal event.
''' </summary>
Public Class RootCheckpoint
    Public Property RootPathId As Guid
    Public Property JournalId As Long
    Public Property USNCheckpoint As Long
    Public Property LastJournalEventTime As Date
    Public Property Flags As Integer

    Public Overridable Property RootPath As RootPath

    Public Overrides Function ToString() As String
        Dim sData As New Text.StringBuilder(2048)
        sData.AppendFormat("RootCheckpoint RootPathId={0}", RootPathId)
        ' The x format prints hex without leading zeros, so 255 prints as 0xff. A negative value
        ' prints in two's complement, so -1 prints as 0xffffffff.
        sData.AppendFormat(", Flags=0x{0:x}", Flags)
        sData.Append(System.Environment.NewLine)
        sData.Append("    ")
        ' These are Long values, so -1 prints as 0xffffffffffffffff.
        sData.AppendFormat("JournalId=0x{0:x}", JournalId)
        sData.AppendFormat(", USNCheckpoint=0x{0:x}", USNCheckpoint)
        ' Printed as stored, with no ToLocalTime conversion, unlike RestoreDate in RelationRule.
        sData.AppendFormat(", LastJournalEventTime={0:yyyy-MM-dd HH:mm:ss}", LastJournalEventTime)
        Return sData.ToString
    End Function
End Class

#End Region

#Region "Generic Extensions"

#End Region
