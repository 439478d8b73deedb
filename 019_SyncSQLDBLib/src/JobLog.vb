' Holds one logged job event as plain settable properties: the execution and event numbers, the
' time, the severity and category, the description, and transfer details such as bytes copied and
' duration. The ToString override turns these into a multi-line block of labeled fields, with each
' later line indented by four spaces.
Imports LandaRia

Public Class JobLog
  Public Property ExecId As Integer
  Public Property EventNum As Integer
  Public Property EventTime As DateTime
  Public Property EventSeverity As Short
  Public Property EventCategory As Short
  Public Property EventDesc As String
  Public Property AgentName As String
  Public Property FileName As String
  Public Property EventSource As String
  Public Property UserId As String
  Public Property ErrNum As Integer
  Public Property ScheduleId As Integer
  Public Property RelationId As Integer
  Public Property BytesCopied As Long
  Public Property Duration As Double
  Public Property Flags As Integer

  ''' <summary>
  ''' Numeric IDs and byte counts use the n0 format, so an ExecId of 12345 prints as "12,345" under
  ''' an en-US culture.
  ''' </summary>
  Public Overrides Function ToString() As String
    Dim sb As New Text.StringBuilder(2048)
    sb.AppendFormat("JobLog ExecId={0:n0}, EventNum={1:n0}", Me.ExecId, Me.EventNum)
    ' EventTime goes through ToLocalTime before formatting, and a value whose Kind is Unspecified
    ' is treated as UTC by that call.
    sb.AppendFormat(", EventTime.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}", Me.EventTime.ToLocalTime)
    sb.Append(Environment.NewLine)
    sb.Append("    ")
    ' The stored Short codes are cast to the MELRADEXBase enums so their member names print; a
    ' code with no matching member prints as its number.
    sb.AppendFormat("EventSeverity={0}", CType(Me.EventSeverity, MELRADEXBase.EventSeverity))
    sb.AppendFormat(", EventCategory={0}", CType(Me.EventCategory, MELRADEXBase.EventCategory))
    sb.Append(Environment.NewLine)
    sb.Append("    ")
    sb.AppendFormat("EventDesc={0}", Me.EventDesc)
    sb.Append(Environment.NewLine)
    sb.Append("    ")
    sb.AppendFormat("AgentName={0}", Me.AgentName)
    sb.AppendFormat(", FileName={0}", Me.FileName)
    sb.Append(Environment.NewLine)
    sb.Append("    ")
    sb.AppendFormat("ScheduleId={0:n0}", Me.ScheduleId)
    sb.AppendFormat(", RelationId={0:n0}", Me.RelationId)
    sb.AppendFormat(", BytesCopied={0:n0}", Me.BytesCopied)
    ' Duration is taken as seconds, so 90.5 prints as "00:01:30.5000000".
    sb.AppendFormat(", Duration={0}", TimeSpan.FromSeconds(Me.Duration))
    ' Len returns 0 for Nothing as well as for "", so the EventSource line is skipped in both
    ' cases.
    If Len(Me.EventSource) > 0 Then
      sb.Append(Environment.NewLine)
      sb.Append("    ")
      sb.AppendFormat("EventSource={0}", Me.EventSource)
    End If
    sb.Append(Environment.NewLine)
    sb.Append("    ")
    sb.AppendFormat("Flags={0}", Me.Flags)
    sb.AppendFormat(", ErrNum={0:n0}", Me.ErrNum)
    sb.AppendFormat(", UserId={0}", Me.UserId)
    Return sb.ToString
  End Function
End Class
