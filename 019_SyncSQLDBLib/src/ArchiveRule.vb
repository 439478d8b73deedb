' Holds one row of archive rule data: an identifier and name, a retention length kept as a Double
' of seconds, a count of recent versions, flag bits, and the last change stamp. A rule owns a
' collection of ArchiveRuleInterval objects, which the constructor creates empty, plus two further
' ArchiveRule references, ArchiveRules1 and ArchiveRule1. ToString converts the retention to a
' TimeSpan so it reads as days and hours.
#Region "ArchiveRule Class 'ArchiveRules table'"

Public Class ArchiveRule
    Private _ArchiveRuleId As Guid
    Private _ArchiveRuleName As String
    Private _ArchiveRetention As Double
    Private _RecentVersions As Integer
    Private _Flags As Integer
    Private _AlterDate As Date
    Private _AlterUser As String

    Public Property ArchiveRuleId() As Guid
        Get
            Return _ArchiveRuleId
        End Get
        Set(ByVal value As Guid)
            _ArchiveRuleId = value
        End Set
    End Property

    Public Property ArchiveRuleName() As String
        Get
            Return _ArchiveRuleName
        End Get
        Set(ByVal value As String)
            _ArchiveRuleName = value
        End Set
    End Property

    ''' <summary>
    ''' A Double keeps fractional seconds; ToString reads this value as seconds.
    ''' </summary>
    Public Property ArchiveRetention() As Double
        Get
            Return _ArchiveRetention
        End Get
        Set(ByVal value As Double)
            _ArchiveRetention = value
        End Set
    End Property

    Public Property RecentVersions() As Integer
        Get
            Return _RecentVersions
        End Get
        Set(ByVal value As Integer)
            _RecentVersions = value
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

    ''' <summary>
    ''' Typed as ICollection so any collection can be assigned; the constructor supplies an empty
    ''' HashSet so the getter returns a usable collection until a caller replaces it or sets it to
    ''' Nothing.
    ''' </summary>
    Private _ArchiveRuleIntervals As ICollection(Of ArchiveRuleInterval)

    Public Overridable Property ArchiveRuleIntervals() As ICollection(Of ArchiveRuleInterval)
        Get
            Return Me._ArchiveRuleIntervals
        End Get
        Set(ByVal value As ICollection(Of ArchiveRuleInterval))
            Me._ArchiveRuleIntervals = value
        End Set
    End Property

    ''' <summary>
    ''' Two separate ArchiveRule links with near-identical names; each has its own field and
    ''' property, so assigning one leaves the other untouched.
    ''' </summary>
    Private _ArchiveRules1 As ArchiveRule
    Private _ArchiveRule1 As ArchiveRule

    Public Overridable Property ArchiveRules1() As ArchiveRule
        Get
            Return Me._ArchiveRules1
        End Get
        Set(ByVal value As ArchiveRule)
            Me._ArchiveRules1 = value
        End Set
    End Property

    Public Overridable Property ArchiveRule1() As ArchiveRule
        Get
            Return Me._ArchiveRule1
        End Get
        Set(ByVal value As ArchiveRule)
            Me._ArchiveRule1 = value
        End Set
    End Property

    Public Sub New()
        ' ArchiveRuleInterval does not override Equals or GetHashCode, so this set compares by
        ' reference: adding the same instance twice keeps one entry, while two distinct objects
        ' with equal fields are both kept.
        Me.ArchiveRuleIntervals = New HashSet(Of ArchiveRuleInterval)
    End Sub

    '***<summary>
    ''' To help when debugging, the override of the ToString method can be used to see
    ''' the contents of the object in the Immediate Window.
    '**</summary>
    Public Overrides Function ToString() As String
        With New System.Text.StringBuilder(2048)
            .AppendFormat("ArchiveRule ArchiveRuleId={0}, ArchiveRuleName={1}",
                          Me.ArchiveRuleId, Me.ArchiveRuleName)

            .Append(Environment.NewLine)
            .Append("    ")

            ' Retention is read as seconds: 86400 prints as 1.00:00:00 and 90 as 00:01:30. NaN or
            ' a value beyond TimeSpan's range makes FromSeconds throw, so ToString itself would
            ' fail.
            .AppendFormat("ArchiveRetention={0}",
                          TimeSpan.FromSeconds(Me.ArchiveRetention))

            .AppendFormat(", RecentVersions={0:n0}",
                          Me.RecentVersions)

            ' Unlike the other two entity classes, Flags here prints as a plain number and is not
            ' cast to an enum.
            .AppendFormat(", Flags={0}",
                          Me.Flags)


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
