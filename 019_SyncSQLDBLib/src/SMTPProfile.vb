' Holds one SMTP sending profile: server address and port, two register values, sender and reply
' addresses, flags, the last-change stamp, and the alert definitions linked to it. ToString builds
' a three-line summary that reports the register values only as present or omitted.
Imports System.Text
Imports ElvaVo.MFTEnums

Public Class SmtpProfile

    ''' <summary>
    ''' Starts with an empty alert-definition set, so callers can add to AlertDefns at once without
    ''' checking for Nothing.
    ''' </summary>
    Public Sub New()
        AlertDefns = New HashSet(Of AlertDefn)
    End Sub

    Public Property SMTPProfileId As Guid
    Public Property ProfileName As String
    Public Property SmtpAddress As String
    Public Property SmtpRegister1 As String
    Public Property SmtpRegister2 As String
    Public Property SmtpPort As Int32

    Public Property SenderName As String
    Public Property SenderAddress As String
    Public Property ReplyAddress As String
    Public Property Flags As Int32

    Public Property AlterDate As DateTime
    Public Property AlterUser As String

    Public Overridable Property AlertDefns As ICollection(Of AlertDefn)


    Public Overrides Function ToString() As String

        Dim builder As New StringBuilder(2048)

        builder.AppendFormat("SmtpProfile SMTPProfileId={0}, ProfileName={1}", SMTPProfileId, ProfileName)
        builder.AppendFormat(", SmtpAddress={0}", SmtpAddress)
        ' n0 groups thousands by the current culture, so a port of 2525 prints as 2,525 under
        ' en-US and 25 prints as 25.
        builder.AppendFormat(", SmtpPort={0:n0}", SmtpPort)
        ' Len returns 0 for Nothing as well as for an empty string, so both print as (omitted),
        ' and the register text itself never reaches the output.
        builder.AppendFormat(", SmtpRegister1={0}", If(Len(SmtpRegister1) > 0, "(present)", "(omitted)"))
        builder.AppendFormat(", SmtpRegister2={0}", If(Len(SmtpRegister2) > 0, "(present)", "(omitted)"))
        builder.Append(Environment.NewLine)
        builder.Append("    ")
        builder.AppendFormat("SenderName={0}", SenderName)
        builder.AppendFormat(", SenderAddress={0}", SenderAddress)
        builder.AppendFormat(", ReplyAddress={0}", ReplyAddress)
        ' The Int32 is cast to SmtpProfile_Flags so it prints as the enum's member name where the
        ' value matches one, and as the number otherwise.
        builder.AppendFormat(", Flags={0}", CType(Flags, SmtpProfile_Flags))
        builder.Append(Environment.NewLine)
        builder.Append("    ")
        builder.AppendFormat("AlterDate={0:yyyy-MM-dd HH:mm:ss}", AlterDate)
        builder.AppendFormat(", AlterUser={0}", AlterUser)

        Return builder.ToString

    End Function    'ToString
End Class 'SMTPProfile
