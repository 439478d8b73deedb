' Describes a time window tied to a schedule: a weekday string, start and end times stored as
' seconds, a priority, a file-size filter, and flags. Two readable properties turn the second
' counts into time-of-day text, and ToString combines those with the raw values in a multi-line
' summary.
Imports LandaRia

Public Class MonitorInterval
  Public Property IntervalId As Integer
  Public Property ScheduleId As Integer
  Public Property Weekdays As String
  Public Property StartTime As Double
  Public Property EndTime As Double
  Public Property PriorityId As Integer
  Public Property FilterFileSize As Long
  Public Property Flags As Integer
  Public Property AlterDate As Date
  Public Property AlterUser As String
  Public Overridable Property Schedule As Schedule
  Public Overridable Property Schedule1 As Schedule

  ''' <summary>
  ''' The seconds are added to MELRADEXBase.DBDateZero and formatted with "T", which keeps only the
  ''' time of day. Because the date is dropped, 0 and 86400 produce the same text.
  ''' </summary>
  Public ReadOnly Property StartTimeText As String
    Get
      Return String.Format("{0:T}", MELRADEXBase.DBDateZero.AddSeconds(Me.StartTime))
    End Get
  End Property

  Public ReadOnly Property EndtimeText As String
    Get
      Return String.Format("{0:T}", MELRADEXBase.DBDateZero.AddSeconds(Me.EndTime))
    End Get
  End Property

  Public Overrides Function ToString() As String
    Dim sb As New Text.StringBuilder(2048)
    sb.AppendFormat("MonitorInterval ScheduleId={0:n0}", Me.ScheduleId)
    sb.AppendFormat(", IntervalId={0:n0}", Me.IntervalId)
    sb.AppendFormat(", Weekdays={0}", Me.Weekdays)
    sb.Append(Environment.NewLine)
    sb.Append("    ")
    sb.AppendFormat("StartTimeText={0}", Me.StartTimeText)
    sb.AppendFormat(", EndtimeText={0}", Me.EndtimeText)
    sb.Append(Environment.NewLine)
    sb.Append("    ")
    ' The raw Double seconds are also printed with n0, which rounds to whole numbers, so 3600.6
    ' shows as "3,601".
    sb.AppendFormat("StartTime={0:n0}", Me.StartTime)
    sb.AppendFormat(", EndTime={0:n0}", Me.EndTime)
    sb.AppendFormat(", PriorityId={0:n0}", Me.PriorityId)
    sb.AppendFormat(", Flags={0}", Me.Flags)
    sb.Append(Environment.NewLine)
    sb.Append("    ")
    sb.AppendFormat("FilterFileSize={0:n0}", Me.FilterFileSize)
    ' AlterDate is printed as stored, with no time-zone conversion.
    sb.AppendFormat(", AlterDate={0:yyyy-MM-dd HH:mm:ss}", Me.AlterDate)
    sb.AppendFormat(", AlterUser={0}", Me.AlterUser)
    Return sb.ToString
  End Function
End Class
