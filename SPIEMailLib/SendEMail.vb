Imports System.Net
Imports System.Net.Mail
Imports System.Text.RegularExpressions

''' <summary>
''' Sends the product's alert and test e-mails through an SMTP profile on System.Net.Mail.
''' The profile's user name and password arrive as stored (SPICrypto.Symmetric key slots 1 and 2).
''' A send that fails returns False with the reason in ErrMsg; nothing is retried.
''' </summary>
Public Class SendEMail
    Implements IDisposable

    Private Const ModuleName As String = "SendEMail"
    Private ReadOnly cSPI As MELRADEXBase

    ' One address: local part, "@", a domain of at least two labels.
    Private Shared ReadOnly AddressPattern As New Regex("^[^@\s;,<>""]+@[^@\s;,<>""]+\.[^@\s;,<>"".]+$", RegexOptions.Compiled)

    ''' <summary>Also send a copy to the sender address.</summary>
    Public Property CopyToSender As Boolean = True
    ''' <summary>Use STARTTLS/SSL on the SMTP connection.</summary>
    Public Property EnableSsl As Boolean = False

    Public Sub New(ByVal SPIBase As MELRADEXBase)
        cSPI = SPIBase
    End Sub

    ''' <summary>True where Address is one e-mail address in a plain form (name@domain.tld).</summary>
    Public Shared Function IsValidEMailFormat(ByVal Address As String) As Boolean
        If String.IsNullOrEmpty(Address) Then Return False
        Return AddressPattern.IsMatch(Address.Trim)
    End Function

    ''' <summary>
    ''' Sends one message. ToAddresses and CCAddresses are lists separated by ";" or ",".
    ''' SmtpRegister1/SmtpRegister2 are the stored user name and password (both empty: no login).
    ''' TimeoutSeconds 0 keeps the SMTP client's default. Returns False with ErrMsg set when it fails.
    ''' </summary>
    Public Function SendEmail(ByRef ErrMsg As String, ByVal Body As String, ByVal ToAddresses As String,
                              ByVal Attachments As IEnumerable(Of String), ByVal Subject As String,
                              ByVal SenderAddress As String, ByVal SenderName As String, ByVal ReplyAddress As String,
                              ByVal SmtpAddress As String, ByVal SmtpRegister1 As String, ByVal SmtpRegister2 As String,
                              ByVal SmtpPort As Integer, Optional ByVal CCAddresses As String = "",
                              Optional ByVal TimeoutSeconds As Integer = 0) As Boolean
        Dim TraceLvl As Integer
        ErrMsg = ""
        Try
            If cSPI IsNot Nothing Then TraceLvl = cSPI.MELRADEXEnter(ModuleName & ".SendEmail")
            If String.IsNullOrEmpty(SmtpAddress) Then Throw New ArgumentException("No SMTP server is set.")

            Using Msg As New MailMessage()
                Msg.From = New MailAddress(SenderAddress, If(SenderName, ""))
                If Not String.IsNullOrEmpty(ReplyAddress) Then Msg.ReplyToList.Add(New MailAddress(ReplyAddress))
                For Each Address In SplitAddresses(ToAddresses)
                    Msg.To.Add(New MailAddress(Address))
                Next
                For Each Address In SplitAddresses(CCAddresses)
                    Msg.CC.Add(New MailAddress(Address))
                Next
                If CopyToSender Then Msg.Bcc.Add(Msg.From)
                If Msg.To.Count = 0 AndAlso Msg.CC.Count = 0 Then Throw New ArgumentException("No recipient address is set.")
                Msg.Subject = If(Subject, "")
                Msg.Body = If(Body, "")
                If Attachments IsNot Nothing Then
                    For Each FilePath In Attachments
                        Msg.Attachments.Add(New Attachment(FilePath))
                    Next
                End If

                Using Client As New SmtpClient(SmtpAddress.Trim, If(SmtpPort > 0, SmtpPort, 25))
                    Client.EnableSsl = EnableSsl
                    Client.DeliveryMethod = SmtpDeliveryMethod.Network
                    If TimeoutSeconds > 0 Then Client.Timeout = TimeoutSeconds * 1000
                    Dim UserName As String = SPICrypto.Symmetric.TranslateFrom(SmtpRegister1, 1)
                    Dim Password As String = SPICrypto.Symmetric.TranslateFrom(SmtpRegister2, 2)
                    If Not String.IsNullOrEmpty(UserName) Then
                        Client.UseDefaultCredentials = False
                        Client.Credentials = New NetworkCredential(UserName, Password)
                    End If
                    Client.Send(Msg)
                End Using
            End Using
            Return True

        Catch ex As Exception
            ErrMsg = ex.Message
            If ex.InnerException IsNot Nothing Then ErrMsg &= " " & ex.InnerException.Message
            If cSPI IsNot Nothing AndAlso cSPI.cMELRADEXLog IsNot Nothing Then
                cSPI.cMELRADEXLog.InsertMsg("Sending e-mail via " & SmtpAddress & ":" & SmtpPort & " failed: " & ErrMsg, True, True)
            End If
            Return False
        Finally
            If cSPI IsNot Nothing Then cSPI.MELRADEXExit(TraceLvl)
        End Try
    End Function

    Private Shared Function SplitAddresses(ByVal Addresses As String) As IEnumerable(Of String)
        If String.IsNullOrEmpty(Addresses) Then Return New String() {}
        Return From a In Addresses.Replace(","c, ";"c).Split(";"c)
               Let t = a.Trim
               Where t.Length > 0
               Select t
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
