''' <summary>
''' Links one alert definition to the schedule or relation it applies to.
''' </summary>
Public Class AlertFilterItem

    Public Property AlertDefnId As Guid

    ''' <summary>
    ''' Type of the filtered property
    ''' </summary>
    Public Property FilterType As Int16
    ''' <summary>
    ''' Value for the filter (what we filter on)
    ''' </summary>
    Public Property FilterValue As Int16
    ''' <summary>
    ''' Flags associated with filter
    ''' </summary>
    Public Property Flags As Int32

    ''' <summary>
    ''' Primary key for a Relation (so relation based filter)
    ''' </summary>
    Public Property RelationId As Int32
    ''' <summary>
    ''' Primary key for the Schedule
    ''' </summary>
    Public Property ScheduleId As Int32
End Class

''' <summary>
''' Snapshot of a stored alert. Only DelayExpireTime can change after construction.
''' </summary>
Public Class AlertItem

    ''' <summary>
    ''' The constructor never sets this, so it holds the default Date value until a caller assigns
    ''' it.
    ''' </summary>
    Public Property DelayExpireTime As Date ' Expiry time of any delay for this alert

    Public ReadOnly Property AlertType As Int16
    Public ReadOnly Property ScheduleId As Int32

    Public ReadOnly Property RelationId As Int32
    Public ReadOnly Property DestRootId As Guid
    Public ReadOnly Property DisplayPath As String
    Public ReadOnly Property FileName As String
    Public ReadOnly Property Message As String
    Public ReadOnly Property FolderId As Long
    Public ReadOnly Property SourceRootId As Guid
    Public ReadOnly Property EventTime As Date
    Public ReadOnly Property EventSeverity As Byte
    Public ReadOnly Property IsResolved As Boolean

    ''' <summary>
    ''' A Nothing Alert throws NullReferenceException on the first read.
    ''' </summary>
    Public Sub New(Alert As SyncSQLDBLib.Alert)
        ' ReadOnly auto-properties can only be assigned through their backing fields, and only
        ' inside the constructor.
        _AlertType = Alert.AlertType
        _ScheduleId = Alert.ScheduleId
        _RelationId = Alert.RelationId
        _DestRootId = Alert.DestRootId
        _DisplayPath = Alert.DisplayPath
        _FileName = Alert.FileName
        _Message = Alert.Message
        _FolderId = Alert.FolderId
        _SourceRootId = Alert.SourceRootId
        _EventTime = Alert.EventTime
        _EventSeverity = Alert.EventSeverity
        _IsResolved = Alert.IsResolved
    End Sub
End Class
