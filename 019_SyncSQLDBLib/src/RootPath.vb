' Holds one root path record: its scalar columns, references to related checkpoint, server, job
' and rule-path objects, and a set of rule paths. Clone gives a detached copy of the scalar values
' for reuse. ToString writes all scalar fields as an indented multi-line dump for logs, and hides
' the FTP register values.
Imports System.Text
Imports ElvaVo

Public Class RootPath

    Public Sub New()
        ' The rule-path set is created here, so callers can add items to a new instance without a
        ' null check.
        Me.RelationRulePaths = New HashSet(Of RelationRulePath)
    End Sub

    Public Property RootPathId As System.Guid
    Public Property RelationId As Integer
    Public Property [Path] As String
    Public Property SQLInstance As String
    Public Property SQLDatabase As String
    Public Property FtpRegister1 As String
    Public Property FtpRegister2 As String
    Public Property LastVolumeSerial As Integer
    Public Property LastVolumeName As String
    Public Property EnableMonitoring As Boolean
    Public Property FtpProfileID As Integer
    Public Property AgentId As Integer
    Public Property ServerId As Integer
    Public Property DateChecked As Date
    Public Property Security As Integer
    Public Property ZoneAdj As Short
    Public Property IsSource As Boolean
    Public Property IsBackupRoot As Boolean
    Public Property PriorityAdjust As Short
    Public Property BackupRootPathId As System.Guid
    Public Property AlertDefnId As System.Guid
    Public Property AlertFilter As Integer
    Public Property BackupRetention As Integer
    Public Property LastBackupPurgeDate As Date
    Public Property StorageType As Short
    Public Property AltRootPath As String
    Public Property Flags As Integer
    Public Property AlterDate As Date
    Public Property AlterUser As String

    Public Overridable Property RootCheckpoint As RootCheckpoint
    Public Overridable Property Server As Server
    Public Overridable Property Server1 As Server
    Public Overridable Property RelationJob As RelationJob
    Public Overridable Property RelationRulePaths As ICollection(Of RelationRulePath)

    ''' <summary>
    ''' MemberwiseClone gives a shallow copy. RelationRulePaths is replaced with a new empty set, so
    ''' the copy does not share the original's collection instance.
    ''' </summary>
    Public Function Clone() As RootPath
        Dim cr As RootPath = CType(MemberwiseClone(), RootPath)
        ' The copy keeps every scalar value but drops all related objects, so it refers to no
        ' checkpoint, server or job of the source record.
        cr.RootCheckpoint = Nothing
        cr.Server = Nothing
        cr.Server1 = Nothing
        cr.RelationJob = Nothing
        cr.RelationRulePaths = New HashSet(Of RelationRulePath)
        Return cr
    End Function

    Public Overrides Function ToString() As String
        ' 2048 is only the starting capacity, and the builder grows if the dump is longer.
        Dim sb As StringBuilder = New StringBuilder(2048)
        ' The n0 format adds group separators and no decimals, so 12345 prints as "12,345" under
        ' an en-US culture.
        sb.AppendFormat("RootPath RelationId={0:n0}", RelationId)
        sb.AppendFormat(", RootPathId={0}", RootPathId)
        ' Casting to the enum prints the member name instead of the number. A value with no
        ' matching member still prints as its number.
        sb.AppendFormat(", StorageType={0}", CType(StorageType, MFTEnums.StorageTypes))
        sb.Append(Environment.NewLine)
        sb.Append("    ")
        sb.AppendFormat("Path={0}", Path)
        sb.AppendFormat(", AgentId={0:n0}", AgentId)
        sb.AppendFormat(", ServerId={0:n0}", ServerId)
        sb.AppendFormat(", AltRootPath={0}", AltRootPath)
        sb.Append(Environment.NewLine)
        sb.Append("    ")
        sb.AppendFormat("BackupRootPathId={0}", BackupRootPathId)
        sb.AppendFormat(", IsBackupRoot={0}", IsBackupRoot)
        sb.AppendFormat(", BackupRetention={0:n0}", BackupRetention)
        ' Only this date is turned to local time. ToLocalTime treats an Unspecified Kind as UTC.
        ' DateChecked and AlterDate below print as stored.
        sb.AppendFormat(", LastBackupPurgeDate.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}", LastBackupPurgeDate.ToLocalTime)
        sb.Append(Environment.NewLine)
        sb.Append("    ")
        sb.AppendFormat("IsSource={0}", IsSource)
        sb.AppendFormat(", EnableMonitoring={0}", EnableMonitoring)
        sb.AppendFormat(", PriorityAdjust={0:n0}", PriorityAdjust)
        sb.AppendFormat(", LastVolumeSerial={0}", LastVolumeSerial)
        sb.AppendFormat(", LastVolumeName={0}", LastVolumeName)
        sb.Append(Environment.NewLine)
        sb.Append("    ")
        sb.AppendFormat("FtpProfileId={0}", FtpProfileID)
        ' Len returns 0 for Nothing as well as for an empty string, so both print "(omitted)". The
        ' register value itself never appears in the output.
        sb.AppendFormat(", FtpRegister1={0}", If(Len(FtpRegister1) > 0, "(present)", "(omitted)"))
        sb.AppendFormat(", FtpRegister2={0}", If(Len(FtpRegister2) > 0, "(present)", "(omitted)"))
        sb.Append(Environment.NewLine)
        sb.Append("    ")
        ' Flags goes through enum formatting rather than printing as a raw integer.
        sb.AppendFormat("Flags={0}", CType(Flags, SureSyncEnums.RootPathFlags))
        sb.AppendFormat(", SQLInstance={0}", SQLInstance)
        sb.AppendFormat(", SQLDatabase={0}", SQLDatabase)
        sb.Append(Environment.NewLine)
        sb.Append("    ")
        sb.AppendFormat("DateChecked={0:yyyy-MM-dd HH:mm:ss}", DateChecked)
        sb.AppendFormat(", Security={0:n0}", Security)
        sb.AppendFormat(", ZoneAdj={0:n0}", ZoneAdj)
        sb.AppendFormat(", AlertDefnId={0}", AlertDefnId)
        sb.AppendFormat(", AlertFilter={0:n0}", AlertFilter)
        sb.Append(Environment.NewLine)
        sb.Append("    ")
        sb.AppendFormat("AlterDate={0:yyyy-MM-dd HH:mm:ss}", AlterDate)
        sb.AppendFormat(", AlterUser={0}", AlterUser)
        ' The dump has no trailing newline, so the caller controls line breaks after it.
        Return sb.ToString()
    End Function

End Class
