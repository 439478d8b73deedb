''' <summary>
''' Describes one scheduled job run and derives from it a cached lookup key and a display label.
''' </summary>
Public Class ScheduleListItem
    Public Property DBGUID As Guid
    Public Property DBGUIDList As List(Of Guid)
    Public Property RuleSetId As Guid
    Public Property ScheduleId As Integer
    Public Property JobKey As Guid
    Public Property ServerName As String
    Public Property ScheduleName As String
    Public Property ExecId As Long
    Public Property JobStartTime As Date

    Private _ItemKey As String
    ReadOnly Property ItemKey() As String
        Get
            ' Built once on first read; later changes to ServerName, RuleSetId or ScheduleId leave
            ' the cached key unchanged.
            If _ItemKey Is Nothing Then
                ' Without a rule set the schedule number is used, so server db1 with ScheduleId 7
                ' gives DB1|7.
                If RuleSetId = Guid.Empty Then
                    _ItemKey = ServerName.ToUpperInvariant + "|" + ScheduleId.ToString
                Else
                    _ItemKey = ServerName.ToUpperInvariant + "|" + RuleSetId.ToString
                End If
            End If
            Return _ItemKey
        End Get
    End Property

    ReadOnly Property DisplayName() As String
        Get
            Return $"[{ServerName}] {ScheduleName}"
        End Get
    End Property


End Class
