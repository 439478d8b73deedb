' Holds one row of alert filter data in memory: its own identifier, the owning alert definition's
' key and a reference to that definition, schedule and relation numbers, a filter type and value,
' flag bits, and who last changed it and when. Every property reads and writes its backing field
' with no checks, so callers are responsible for validation. ToString gathers the fields into a
' three-line text for debugging.
#Region "AlertFilter Class 'AlertFilters table'"

Public Class AlertFilter
    Private _AlertFilterId As Guid
    Private _AlertDefnId As Guid
    Private _ScheduleId As Integer
    Private _RelationId As Integer
    Private _FilterType As Short
    Private _FilterValue As Short
    Private _Flags As Integer
    Private _AlterDate As Date
    Private _AlterUser As String

    Public Property AlertFilterId() As Guid
        Get
            Return _AlertFilterId
        End Get
        Set(ByVal value As Guid)
            _AlertFilterId = value
        End Set
    End Property

    ''' <summary>
    ''' This key and the AlertDefn reference below are stored in separate fields and setting one
    ''' never updates the other, so keep them in step when changing either.
    ''' </summary>
    Public Property AlertDefnId() As Guid
        Get
            Return _AlertDefnId
        End Get
        Set(ByVal value As Guid)
            _AlertDefnId = value
        End Set
    End Property

    Public Property ScheduleId() As Integer
        Get
            Return _ScheduleId
        End Get
        Set(ByVal value As Integer)
            _ScheduleId = value
        End Set
    End Property

    Public Property RelationId() As Integer
        Get
            Return _RelationId
        End Get
        Set(ByVal value As Integer)
            _RelationId = value
        End Set
    End Property

    Public Property FilterType() As Short
        Get
            Return _FilterType
        End Get
        Set(ByVal value As Short)
            _FilterType = value
        End Set
    End Property

    Public Property FilterValue() As Short
        Get
            Return _FilterValue
        End Get
        Set(ByVal value As Short)
            _FilterValue = value
        End Set
    End Property

    Public Property Flags() As Integer
        Get
            Return _Flags
        End Get
        Set(ByVal value As Integer)
            _Flags = value
        End Set
    End Property

    Public Property AlterDate() As Date
        Get
            Return _AlterDate
        End Get
        Set(ByVal value As Date)
            _AlterDate = value
        End Set
    End Property

    Public Property AlterUser() As String
        Get
            Return _AlterUser
        End Get
        Set(ByVal value As String)
            _AlterUser = value
        End Set
    End Property

    Private _AlertDefn As AlertDefn

    Public Overridable Property AlertDefn() As AlertDefn
        Get
            Return Me._AlertDefn
        End Get
        Set(ByVal value As AlertDefn)
            Me._AlertDefn = value
        End Set
    End Property

    '***<summary>
    ''' To help when debugging, the override of the ToString method can be used to see
    ''' the contents of the object in the Immediate Window.
    '**</summary>
    Public Overrides Function ToString() As String
        ' 2048 is only the starting capacity; the builder grows if the text runs longer.
        With New System.Text.StringBuilder(2048)
            .AppendFormat("AlertFilter AlertFilterId={0}, AlertDefnId={1}",
                          Me.AlertFilterId, Me.AlertDefnId)

            ' n0 prints whole numbers with the current culture's group separators, so 12345
            ' becomes 12,345 under en-US.
            .AppendFormat(", ScheduleId={0:n0}",
                          Me.ScheduleId)

            .AppendFormat(", RelationId={0:n0}",
                          Me.RelationId)

            .Append(Environment.NewLine)
            .Append("    ")

            ' The stored Short is cast to its enum so the member name prints instead of the raw
            ' number; a value with no named member still prints as the number.
            .AppendFormat("FilterType={0}",
                          CType(Me.FilterType, ElvaVo.MFTEnums.AlertFilter_FilterTypes))

            .AppendFormat(", FilterValue={0:n0}",
                          Me.FilterValue)

            .AppendFormat(", Flags={0}",
                          CType(Me.Flags, ElvaVo.MFTEnums.AlertFilter_Flags))


            .Append(Environment.NewLine)
            .Append("    ")

            ' HH gives a 24-hour clock, so morning and afternoon times cannot be confused.
            .AppendFormat("AlterDate={0:yyyy-MM-dd HH:mm:ss}",
                          Me.AlterDate)

            .AppendFormat(", AlterUser={0}",
                          Me.AlterUser)

            ' Assigning to the function name sets the value returned when End Function is reached.
            ToString = .ToString
        End With

    End Function
End Class
#End Region
