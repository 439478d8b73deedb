Public Class MELRADEX_Control

    ''' <summary>
    ''' Unique name to identify an application or component value.
    ''' </summary>
    Public Property ItemName As String
    ''' <summary>
    ''' A currency value for the named control value.
    ''' </summary>
    Public Property CurrencyValue As Decimal
    ''' <summary>
    ''' The date value for the named control value.
    ''' </summary>
    Public Property DateValue As Date
    ''' <summary>
    ''' A floating point value to support control values.
    ''' </summary>
    Public Property FloatValue As Double
    ''' <summary>
    ''' A numeric value to support control values (InstallAPPID, UpgradeAPPID).
    ''' </summary>
    Public Property BigIntValue As Long
    ''' <summary>
    ''' A description of the control.  Typically not used by software.
    ''' </summary>
    Public Property ItemDescription As String
    ''' <summary>
    ''' A string value to support the control.
    ''' </summary>
    Public Property StringValue As String
    ''' <summary>
    ''' The date when the named control value was last update
    ''' </summary>
    Public Property AlterDate As System.DateTime
    ''' <summary>
    ''' The user that changed the named control value.
    ''' </summary>
    Public Property AlterUser As String

    ''' <summary>
    ''' Builds a three-line summary for logs. Numbers and dates use the current culture, and Nothing
    ''' strings print as empty.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim buf As New System.Text.StringBuilder(2048)

        buf.AppendFormat("MELRADEX_Control ItemName={0}", Me.ItemName)
        buf.AppendFormat(", BigIntValue={0:n0}", Me.BigIntValue)
        buf.AppendFormat(", DateValue={0:yyyy-MM-dd HH:mm:ss}", Me.DateValue)
        buf.Append(Environment.NewLine)
        buf.AppendFormat("    StringValue={0}", Me.StringValue)
        buf.AppendFormat(", ItemDescription={0}", Me.ItemDescription)
        buf.Append(Environment.NewLine)
        ' The n0 format rounds to whole units, so 1234.56 is written as "1,235".
        buf.AppendFormat("    CurrencyValue={0:n0}", Me.CurrencyValue)
        buf.AppendFormat(", FloatValue={0}", Me.FloatValue)
        ' Only AlterDate is shifted to local time. ToLocalTime treats a value of Unspecified kind
        ' as UTC, while DateValue is printed as stored.
        buf.AppendFormat(", AlterDate.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}", Me.AlterDate.ToLocalTime)
        buf.AppendFormat(", AlterUser={0}", Me.AlterUser)

        Return buf.ToString
    End Function

End Class ' class MELRADEX_Control
