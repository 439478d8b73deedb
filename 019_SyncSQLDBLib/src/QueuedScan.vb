''' <summary>
''' Holds one queued scan request: the relation and folder to scan, the relative path and its key,
''' when to scan now and as first set, retry counters, priority, flags and content id. ToString
''' prints a header line and three indented lines. It converts both scan times to local time and
''' casts the reason and flag codes to their enumerations; the path key, content id and linked
''' RelationJob are not printed.
''' </summary>
Public Class QueuedScan

    Public Property QueuedScanId As Guid
    Public Property RelationId As Integer
    Public Property FolderId As Long
    Public Property RelativeScanPathKey As String
    Public Property RelativeScanPath As String
    ''' <summary>
    ''' ToString prints this through ToLocalTime; a value whose Kind is Unspecified is treated as
    ''' UTC and shifted, while one already Local prints unchanged.
    ''' </summary>
    Public Property WhenToScan As DateTime
    ''' <summary>
    ''' Kept beside WhenToScan so the first planned time stays visible even after WhenToScan
    ''' changes.
    ''' </summary>
    Public Property OrigWhenToScan As DateTime
    Public Property TriggerRootPathId As Guid
    Public Property ScanReason As Short
    Public Property RetryCount As Short
    Public Property OpenRetryCount As Short
    Public Property Priority As Byte
    Public Property Flags As Integer
    ''' <summary>
    ''' What the scan reads (ElvaVo.MELRADEXEnums.ContentId_...).
    ''' </summary>
    Public Property JobContentId As Byte

    ''' <summary>
    ''' Overridable link to the related RelationJob; ToString never reads it, so printing does not
    ''' touch this link.
    ''' </summary>
    Public Overridable Property RelationJob As RelationJob

    Public Overrides Function ToString() As String
        Dim sb As System.Text.StringBuilder

        sb = New System.Text.StringBuilder(4096)

        sb.AppendFormat("QueuedScan QueuedScanId={0}", QueuedScanId)
        sb.AppendFormat(", RelationId={0:n0}", RelationId)
        ' The Short reason code is cast to the scan-reason enumeration; a code with no member
        ' prints as its number.
        sb.AppendFormat(", ScanReason={0}", CType(ScanReason, ElvaVo.SureSyncEnums.ScanReasons))
        sb.Append(Environment.NewLine)
        sb.Append("    ")
        sb.AppendFormat("FolderId={0:n0}", FolderId)
        sb.AppendFormat(", RelativeScanPath={0}", RelativeScanPath)
        sb.Append(Environment.NewLine)
        sb.Append("    ")
        sb.AppendFormat("Priority={0:n0}", Priority)
        sb.AppendFormat(", RetryCount={0:n0}", RetryCount)
        sb.AppendFormat(", OpenRetryCount={0:n0}", OpenRetryCount)
        sb.AppendFormat(", TriggerRootPathId={0}", TriggerRootPathId)
        sb.Append(Environment.NewLine)
        sb.Append("    ")
        sb.AppendFormat("WhenToScan.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}", WhenToScan.ToLocalTime)
        sb.AppendFormat(", OrigWhenToScan.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}", OrigWhenToScan.ToLocalTime)
        ' Cast to the queued-scan flag enumeration, so the set bits print as member names rather
        ' than as an integer.
        sb.AppendFormat(", Flags={0}", CType(Flags, ElvaVo.SureSyncEnums.QueuedScan_Flags))

        Return sb.ToString()

    End Function ' ToString

End Class
