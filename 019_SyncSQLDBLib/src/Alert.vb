Imports ElvaVo
Imports LandaRia
Imports System.Text

''' <summary> 
''' An alert associated with a schedule.
''' NOTE: Class Modified by Hand: EventCategory & AlertType changed to short
''' </summary>
Public Class Alert

#Region "Properties"
    Public Property AlertId As Integer
    Public Property ScheduleId As Integer
    Public Property RelationId As Integer
    Public Property SourceRootId As Guid
    Public Property DestRootId As Guid

    ''' <summary>FileId Changed to FolderId, Note the File Table is still using FileId </summary>
    Public Property FolderId As Long
    Public Property FileName As String
    Public Property DisplayPath As String
    Public Property EventTime As Date
    Public Property ReportTime As Date
    Public Property IsResolved As Boolean
    Public Property ResolvedByUser As String
    Public Property LastError As Integer
    Public Property EventSeverity As Byte
    ''' <summary>Type DB_TINYINT changed to DB_SMALLINT c# class changed to short</summary>
    Public Property EventCategory As Short
    ''' <summary>Type DB_TINYINT changed to DB_SMALLINT c# class changed to short</summary>
    Public Property AlertType As Short
    Public Property Message As String
    Public Property Flags As Integer
#End Region

#Region "Overrides"
    ''' <summary>
    ''' The output is six lines, with continuation lines indented by four spaces.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim str As New StringBuilder(2048)
        str.Append($"Alert AlertId={AlertId}")
        str.Append($", ScheduleId={ScheduleId:n0}")
        str.Append($", RelationId={RelationId:n0}")
        str.Append(Environment.NewLine)
        str.Append("    ")
        str.Append($"SourceRootId={SourceRootId}")
        str.Append($", DestRootId={DestRootId}")
        str.Append($", FolderId={FolderId:n0}")
        str.Append(Environment.NewLine)
        str.Append("    ")
        str.Append($"FileName={FileName}")
        str.Append($", DisplayPath={DisplayPath}")
        str.Append(Environment.NewLine)
        str.Append("    ")
        ' ToLocalTime treats a value of unspecified kind as UTC, so both times are shown
        ' shifted to the machine's zone.
        str.Append($"EventTime.ToLocalTime={EventTime.ToLocalTime:yyyy-MM-dd HH:mm:ss}")
        str.Append($", ReportTime.ToLocalTime={ReportTime.ToLocalTime:yyyy-MM-dd HH:mm:ss}")
        ' The code is shown in decimal and hex, so 5 prints as "5 0x5" and -1 prints as "-1
        ' 0xffffffff".
        str.Append($", LastError={LastError} 0x{LastError:x}")
        ' Flags is printed as a raw number, with no enum cast.
        str.Append($", Flags={Flags}")
        str.Append(Environment.NewLine)
        str.Append("    ")
        str.Append($"IsResolved={IsResolved}")
        str.Append($", ResolvedByUser={ResolvedByUser}")
        str.Append($", EventSeverity={EventSeverity}")
        str.Append($", EventCategory={EventCategory}")
        str.Append($", AlertType={AlertType}")
        str.Append(Environment.NewLine)
        str.Append("    ")
        str.Append($"Message={Message}")
        Return str.ToString
    End Function

#End Region

End Class
