''' <summary>
''' Holds one named priority setting: thread count, network load cap, event delay, task priority,
''' bandwidth and block size limits, and who changed it and when. ToString formats these as a header
''' line and three indented lines, leaving out RelationPriority and StatisticPriority.
''' </summary>
Public Class PriorityDefinition

    Public Property PriorityId As Integer
    Public Property PriorityName As String
    Public Property MaxNetLoad As Byte
    ''' <summary>
    ''' Held in seconds; ToString passes it to TimeSpan.FromSeconds, e.g. 90.5 prints as
    ''' "00:01:30.5000000", and a value outside the TimeSpan range makes ToString throw.
    ''' </summary>
    Public Property EventDelay As Double
    Public Property TaskPriority As Integer
    Public Property NumThreads As Integer
    Public Property Flags As Integer
    Public Property AlterDate As DateTime
    Public Property AlterUser As String
    Public Property PeakBandwidth As Integer
    Public Property MaxBlockSize As Integer
    Public Property RelationPriority As Integer
    Public Property StatisticPriority As Integer

    Public Overrides Function ToString() As String
        Dim sb As System.Text.StringBuilder

        sb = New System.Text.StringBuilder(4096)

        sb.AppendFormat("PriorityDefinition PriorityId={0:n0}", PriorityId)
        sb.AppendFormat(", PriorityName={0}", PriorityName)
        sb.Append(Environment.NewLine)
        sb.Append("    ")
        sb.AppendFormat("NumThreads={0:n0}", NumThreads)
        ' MaxNetLoad is a Byte, so the printed value stays within 0 to 255.
        sb.AppendFormat(", MaxNetLoad={0:n0}", MaxNetLoad)
        sb.AppendFormat(", EventDelay={0}", TimeSpan.FromSeconds(EventDelay))
        sb.AppendFormat(", TaskPriority={0:n0}", TaskPriority)
        sb.Append(Environment.NewLine)
        sb.Append("    ")
        sb.AppendFormat("PeakBandwidth={0:n0}", PeakBandwidth)
        sb.AppendFormat(", MaxBlockSize={0:n0}", MaxBlockSize)
        sb.Append(Environment.NewLine)
        sb.Append("    ")
        ' Unlike the Flags output in the other classes, this value gets "n0" group separators.
        sb.AppendFormat("Flags={0:n0}", Flags)
        sb.AppendFormat(", AlterDate={0:yyyy-MM-dd HH:mm:ss}", AlterDate)
        sb.AppendFormat(", AlterUser={0}", AlterUser)

        Return sb.ToString()

    End Function ' ToString

End Class
