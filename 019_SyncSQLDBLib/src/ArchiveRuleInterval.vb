' Holds one row of archive rule interval data: its own identifier, the owning rule's key and a
' reference to that rule, an interval end kept as a Double of seconds, a maximum version count,
' flag bits and the last change stamp. Properties pass values straight to their fields without
' checks. ToString lays these out on three lines, showing the interval end as a TimeSpan and the
' flags by enum name.
#Region "ArchiveRuleInterval Class 'ArchiveRuleIntervals table'"

Public Class ArchiveRuleInterval
    Private _ArchiveRuleIntervalId As Guid
    Private _ArchiveRuleId As Guid
    Private _IntervalEnd As Double
    Private _MaxVersions As Integer
    Private _Flags As Integer
    Private _AlterDate As Date
    Private _AlterUser As String

    Public Property ArchiveRuleIntervalId() As Guid
        Get
            Return _ArchiveRuleIntervalId
        End Get
        Set(ByVal value As Guid)
            _ArchiveRuleIntervalId = value
        End Set
    End Property

    ''' <summary>
    ''' This key and the ArchiveRule reference below are independent fields that the class never
    ''' synchronises, so a caller moving an interval to another rule must set both.
    ''' </summary>
    Public Property ArchiveRuleId() As Guid
        Get
            Return _ArchiveRuleId
        End Get
        Set(ByVal value As Guid)
            _ArchiveRuleId = value
        End Set
    End Property

    Public Property IntervalEnd() As Double
        Get
            Return _IntervalEnd
        End Get
        Set(ByVal value As Double)
            _IntervalEnd = value
        End Set
    End Property

    Public Property MaxVersions() As Integer
        Get
            Return _MaxVersions
        End Get
        Set(ByVal value As Integer)
            _MaxVersions = value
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

    Private _ArchiveRule As ArchiveRule

    Public Overridable Property ArchiveRule() As ArchiveRule
        Get
            Return Me._ArchiveRule
        End Get
        Set(ByVal value As ArchiveRule)
            Me._ArchiveRule = value
        End Set
    End Property

    '***<summary>
    ''' To help when debugging, the override of the ToString method can be used to see
    ''' the contents of the object in the Immediate Window.
    '**</summary>
    Public Overrides Function ToString() As String
        ' Same three-line layout as the other entity classes, starting at 2048 characters of
        ' capacity and growing if needed.
        With New System.Text.StringBuilder(2048)
            .AppendFormat("ArchiveRuleInterval ArchiveRuleIntervalId={0}, ArchiveRuleId={1}",
                          Me.ArchiveRuleIntervalId, Me.ArchiveRuleId)

            .Append(Environment.NewLine)
            .Append("    ")

            ' IntervalEnd is read as seconds, so 3600 prints as 01:00:00; NaN or an out-of-range
            ' value makes FromSeconds throw.
            .AppendFormat("IntervalEnd={0}",
                          TimeSpan.FromSeconds(Me.IntervalEnd))

            .AppendFormat(", MaxVersions={0:n0}",
                          Me.MaxVersions)

            ' Cast so the flag bits print by enum member name; a value with no named member falls
            ' back to the number.
            .AppendFormat(", Flags={0}",
                          CType(Me.Flags, ElvaVo.MFTEnums.ArchiveRuleInterval_Flags))


            .Append(Environment.NewLine)
            .Append("    ")

            .AppendFormat("AlterDate={0:yyyy-MM-dd HH:mm:ss}",
                          Me.AlterDate)

            .AppendFormat(", AlterUser={0}",
                          Me.AlterUser)

            ToString = .ToString
        End With

    End Function
End Class
#End Region
