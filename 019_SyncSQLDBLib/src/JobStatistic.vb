' Holds the statistics of one job run as plain settable properties: the identifiers, the file
' action and its location, the start and completion times, file and folder counts, error counts,
' byte totals, and delta-transfer figures. The ToString override renders them as a multi-line text
' block. That block has a header line for the identifiers, followed by indented lines that each
' group related counters. No value is computed or checked; each property holds whatever the caller
' assigns.
Imports ZendaTec.FileTaskRequest
Public Class JobStatistic
  Public Property ExecId As Integer
  Public Property EventNum As Integer
  Public Property ScheduleId As Integer
  Public Property RelationId As Integer
  Public Property RootPathId As Guid
  Public Property JobId As Guid
  Public Property StartTime As DateTime
  Public Property CompletionTime As DateTime
  Public Property Duration As Double
  Public Property BytesCopied As Long
  Public Property BytesDeleted As Long
  Public Property BytesTransmitted As Long
  Public Property SourceBytes As Long
  Public Property SourceBytesForDelta As Long
  Public Property LocalDeltaBytes As Long
  Public Property DeltaEfficiency As Single
  Public Property FoldersAdded As Integer
  Public Property FoldersAltered As Integer
  Public Property FoldersRemoved As Integer
  Public Property FoldersScanned As Integer
  Public Property FilesAdded As Integer
  Public Property FilesReplaced As Integer
  Public Property FilesAltered As Integer
  Public Property FilesRemoved As Integer
  Public Property FilesScanned As Integer
  Public Property NumErrors As Integer
  Public Property NumExceptions As Integer
  Public Property Server As String
  Public Property UserId As String
  Public Property Subfolder As String
  Public Property FileName As String
  Public Property FileAction As Integer
  Public Property IsSource As Boolean
  Public Property UsedDeltas As Boolean
  Public Property Flags As Integer
  ''' <summary>
  ''' Each AppendFormat adds one labeled field. A NewLine plus four spaces starts each group, so the
  ''' output can be read line by line as identity, action and place, timing, file counts, folder
  ''' counts, scan and error counts, bytes, delta figures, and flags.
  ''' </summary>
  Public Overrides Function ToString() As String
    Dim sb As New Text.StringBuilder(2048)
    sb.AppendFormat("JobStatistic ExecId={0:n0}", Me.ExecId)
    sb.AppendFormat(", EventNum={0:n0}", Me.EventNum)
    sb.AppendFormat(", ScheduleId={0:n0}", Me.ScheduleId)
    sb.AppendFormat(", RelationId={0:n0}", Me.RelationId)
    ' The Guid prints in its default hyphenated 32-digit form.
    sb.AppendFormat(", RootPathId={0}", Me.RootPathId)
    sb.Append(Environment.NewLine)
    sb.Append("    ")
    ' FileAction is cast to ActionRequests from the imported ZendaTec.FileTaskRequest namespace,
    ' so a defined value prints by name and an undefined one prints as a number.
    sb.AppendFormat("FileAction={0}", CType(Me.FileAction, ActionRequests))
    sb.AppendFormat(", IsSource={0}", Me.IsSource)
    sb.AppendFormat(", Server={0}", Me.Server)
    sb.Append(Environment.NewLine)
    sb.Append("    ")
    sb.AppendFormat("Subfolder={0}", Me.Subfolder)
    sb.AppendFormat(", FileName={0}", Me.FileName)
    sb.Append(Environment.NewLine)
    sb.Append("    ")
    ' Unlike JobLog's EventTime, StartTime and CompletionTime print exactly as stored, with no
    ' local-time conversion.
    sb.AppendFormat("StartTime={0:yyyy-MM-dd HH:mm:ss}", Me.StartTime)
    sb.AppendFormat(", CompletionTime={0:yyyy-MM-dd HH:mm:ss}", Me.CompletionTime)
    ' Duration is read as seconds, so 3725 shows as "01:02:05".
    sb.AppendFormat(", Duration={0}", TimeSpan.FromSeconds(Me.Duration))
    sb.Append(Environment.NewLine)
    sb.Append("    ")
    sb.AppendFormat("FilesAdded={0:n0}", Me.FilesAdded)
    sb.AppendFormat(", FilesReplaced={0:n0}", Me.FilesReplaced)
    sb.AppendFormat(", FilesRemoved={0:n0}", Me.FilesRemoved)
    sb.AppendFormat(", FilesAltered={0:n0}", Me.FilesAltered)
    sb.Append(Environment.NewLine)
    sb.Append("    ")
    sb.AppendFormat("FoldersAdded={0:n0}", Me.FoldersAdded)
    sb.AppendFormat(", FoldersRemoved={0:n0}", Me.FoldersRemoved)
    sb.AppendFormat(", FoldersAltered={0:n0}", Me.FoldersAltered)
    sb.Append(Environment.NewLine)
    sb.Append("    ")
    sb.AppendFormat("FilesScanned={0:n0}", Me.FilesScanned)
    sb.AppendFormat(", FoldersScanned={0:n0}", Me.FoldersScanned)
    sb.AppendFormat(", NumErrors={0:n0}", Me.NumErrors)
    sb.AppendFormat(", NumExceptions={0:n0}", Me.NumExceptions)
    sb.Append(Environment.NewLine)
    sb.Append("    ")
    sb.AppendFormat("BytesCopied={0:n0}", Me.BytesCopied)
    sb.AppendFormat(", BytesDeleted={0:n0}", Me.BytesDeleted)
    sb.AppendFormat(", BytesTransmitted={0:n0}", Me.BytesTransmitted)
    sb.Append(Environment.NewLine)
    sb.Append("    ")
    ' DeltaEfficiency is a Single rounded to two decimals, so 0.8567 shows as "0.86".
    sb.AppendFormat("DeltaEfficiency={0:n2}", Me.DeltaEfficiency)
    sb.AppendFormat(", LocalDeltaBytes={0:n0}", Me.LocalDeltaBytes)
    sb.AppendFormat(", SourceBytes={0:n0}", Me.SourceBytes)
    sb.AppendFormat(", SourceBytesForDelta={0:n0}", Me.SourceBytesForDelta)
    sb.Append(Environment.NewLine)
    sb.Append("    ")
    sb.AppendFormat("UsedDeltas={0}", Me.UsedDeltas)
    ' EventNum is written again here without n0, so 1200 appears as "1,200" in the header but as
    ' "1200" on this line.
    sb.AppendFormat(", EventNum={0}", Me.EventNum)
    sb.AppendFormat(", Flags={0}", Me.Flags)
    Return sb.ToString
  End Function
End Class
