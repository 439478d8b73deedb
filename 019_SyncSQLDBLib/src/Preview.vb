''' <summary>
''' Holds one record of a planned file action: the schedule, relation and event it belongs to, the
''' folder and file name before and after a change, source and destination roots with their original
''' values, dates, attributes and sizes for each side, and archive version data. ToString writes the
''' record as a header line and six indented lines for logging. It casts the stored numeric codes to
''' their enumerations so that member names print instead of bare numbers.
''' </summary>
Public Class Preview

    Public Property ScheduleId As Integer
    Public Property RelationId As Integer
    Public Property EventId As Integer
    Public Property SourceRootId As Guid
    Public Property OrigSourceRootId As Guid
    Public Property FolderId As Long
    Public Property FileName As String
    ''' <summary>
    ''' Stored as a Byte; ToString casts it to the action-request enumeration, so a value with no
    ''' matching member prints as its plain number.
    ''' </summary>
    Public Property FileAction As Byte
    Public Property OrigFileAction As Byte
    Public Property SourceModDate As DateTime
    ''' <summary>
    ''' Holds attribute bits; ToString casts it to System.IO.FileAttributes, which prints combined
    ''' bits by name, e.g. 33 prints as "ReadOnly, Archive".
    ''' </summary>
    Public Property SourceAttr As Integer
    Public Property SourceFileSize As Long
    Public Property DestRootId As Guid
    Public Property OrigDestRootId As Guid
    Public Property DestModDate As DateTime
    Public Property DestCreateDate As DateTime
    Public Property DestAttr As Integer
    Public Property DestFileSize As Long
    Public Property RuleNum As Short
    Public Property ArchiveFileVerNum As Integer
    ''' <summary>
    ''' ToString prints this in lowercase hexadecimal after a "0x" prefix, e.g. 255 prints as
    ''' "0xff".
    ''' </summary>
    Public Property USN As Long
    Public Property FileId As Long
    Public Property NewFolderId As Long
    Public Property NewFileName As String
    Public Property TriggerRootIdx As Short
    Public Property ArchiveVerPrior As Integer
    Public Property FileHistoryFlags As Integer
    Public Property ArchiveType As Byte
    Public Property NumVersions As Short
    Public Property ArchiveSelVerNum As Integer
    Public Property SourceCreateDate As DateTime
    Public Property Flags As Integer

    ''' <summary>
    ''' Both link to other Preview objects and can be overridden in a derived class; ToString never
    ''' reads them, so printing a record never follows these links.
    ''' </summary>
    Public Overridable Property Previews1 As Preview
    Public Overridable Property Preview1 As Preview

    Public Overrides Function ToString() As String
        Dim sb As System.Text.StringBuilder

        ' The 4096-character starting capacity covers typical output without regrowth; longer text
        ' still grows the buffer.
        sb = New System.Text.StringBuilder(4096)

        ' "n0" adds group separators and drops decimals under the current culture, e.g. 1234567
        ' prints as "1,234,567" in en-US.
        sb.AppendFormat("Preview ScheduleId={0:n0}", ScheduleId)
        sb.AppendFormat(", RelationId={0:n0}", RelationId)
        sb.AppendFormat(", EventId={0:n0}", EventId)
        ' Each group ends with a newline and the next starts with four spaces, so only the header
        ' line is unindented; the last line gets no trailing newline.
        sb.Append(Environment.NewLine)
        sb.Append("    ")
        sb.AppendFormat("FolderId={0:n0}", FolderId)
        sb.AppendFormat(", NewFolderId={0:n0}", NewFolderId)
        sb.AppendFormat(", FileName={0}", Me.FileName)
        sb.AppendFormat(", NewFileName={0}", Me.NewFileName)
        sb.Append(Environment.NewLine)
        sb.Append("    ")
        sb.AppendFormat("SourceRootId={0}", SourceRootId)
        sb.AppendFormat(", OrigSourceRootId={0}", OrigSourceRootId)
        sb.AppendFormat(", DestRootId={0}", DestRootId)
        sb.AppendFormat(", OrigDestRootId={0}", OrigDestRootId)
        sb.Append(Environment.NewLine)
        sb.Append("    ")
        sb.AppendFormat("FileAction={0}", CType(FileAction, ZendaTec.FileTaskRequest.ActionRequests))
        sb.AppendFormat(", OrigFileAction={0}", CType(OrigFileAction, ZendaTec.FileTaskRequest.ActionRequests))
        sb.AppendFormat(", RuleNum={0:n0}", RuleNum)
        sb.AppendFormat(", FileId={0:n0}", FileId)
        sb.AppendFormat(", TriggerRootIdx={0:n0}", Me.TriggerRootIdx)
        sb.Append(Environment.NewLine)
        sb.Append("    ")
        ' Dates print in 24-hour form with no time-zone conversion; an unset DateTime prints as
        ' "0001-01-01 00:00:00".
        sb.AppendFormat("SourceModDate={0:yyyy-MM-dd HH:mm:ss}", SourceModDate)
        sb.AppendFormat(", SourceCreateDate={0:yyyy-MM-dd HH:mm:ss}", SourceCreateDate)
        sb.AppendFormat(", SourceAttr={0}", CType(SourceAttr, System.IO.FileAttributes))
        sb.AppendFormat(", SourceFileSize={0:n0}", SourceFileSize)
        sb.Append(Environment.NewLine)
        sb.Append("    ")
        sb.AppendFormat("DestModDate={0:yyyy-MM-dd HH:mm:ss}", DestModDate)
        sb.AppendFormat(", DestCreateDate={0:yyyy-MM-dd HH:mm:ss}", DestCreateDate)
        sb.AppendFormat(", DestAttr={0}", CType(Me.DestAttr, System.IO.FileAttributes))
        sb.AppendFormat(", DestFileSize={0:n0}", DestFileSize)
        sb.Append(Environment.NewLine)
        sb.Append("    ")
        sb.AppendFormat("ArchiveType={0}", CType(Me.ArchiveType, ElvaVo.MELRADEXEnums.ArchInternalTypes))
        sb.AppendFormat(", ArchiveFileVerNum={0:n0}", Me.ArchiveFileVerNum)
        sb.AppendFormat(", ArchiveSelVerNum={0:n0}", ArchiveSelVerNum)
        sb.AppendFormat(", ArchiveVerPrior={0:n0}", ArchiveVerPrior)
        sb.AppendFormat(", NumVersions={0:n0}", NumVersions)
        sb.Append(Environment.NewLine)
        sb.Append("    ")
        sb.AppendFormat("USN=0x{0:x}", USN)
        sb.AppendFormat(", FileHistoryFlags={0}", CType(Me.FileHistoryFlags, ZendaTec.ActionPath.FileHistoryFlags))
        ' Unlike the other coded fields, Flags prints as a raw decimal with no cast and no
        ' grouping.
        sb.AppendFormat(", Flags={0}", Flags)

        Return sb.ToString()

    End Function ' ToString

End Class
