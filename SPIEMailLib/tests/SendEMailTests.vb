''' <summary>
''' The alert mail of 024 (AlertMessage) and the test message and address checks of the desktop's
''' alert options, through SendEMail.
''' </summary>
Public Class SendEMailTests

    <Fact>
    Public Sub IsValidEMailFormat_AcceptsOneAddressAndRefusesListsAndBareNames()
        Assert.True(SendEMail.IsValidEMailFormat("alerts@example.com"))
        Assert.True(SendEMail.IsValidEMailFormat(" ops.team+sync@mail.example.org "))
        Assert.False(SendEMail.IsValidEMailFormat("alerts"))
        Assert.False(SendEMail.IsValidEMailFormat("alerts@localhost"))
        Assert.False(SendEMail.IsValidEMailFormat("a@example.com;b@example.com"))
        Assert.False(SendEMail.IsValidEMailFormat(""))
    End Sub

    <Fact>
    Public Sub SendEmail_WithNoServerListening_ReturnsFalseAndSaysWhy()
        Dim ErrMsg As String = Nothing
        Using Mail As New SendEMail(New MELRADEXBase("Test", MELRADEXBase.ProductIds.Undefined, "1.0", "1.0"))
            Mail.CopyToSender = False
            ' The profile's user name and password as the desktop stores them (key slots 1 and 2).
            Assert.False(Mail.SendEmail(ErrMsg, "Body", "ops@example.com, dba@example.com", Nothing, "Subject",
                                        "sync@example.com", "Sync", "", "localhost",
                                        SPICrypto.Symmetric.TranslateTo("smtpuser", 1), SPICrypto.Symmetric.TranslateTo("secret", 2), 1))
        End Using
        Assert.Matches("(?i)could not be sent|failure sending", ErrMsg)
    End Sub

    ' The alert mail as 024 sends it (no copy to the sender, a profile without login) reaches an SMTP
    ' listener on this machine: the sender, both recipients, the subject and the body arrive.
    <Fact>
    Public Sub SendEmail_ArrivesAtTheSmtpServer()
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        Dim Received = Threading.Tasks.Task.Run(Function() ReceiveOneMail(Listener.AcceptTcpClient()))
        Dim ErrMsg As String = Nothing
        Using Mail As New SendEMail(New MELRADEXBase("Test", MELRADEXBase.ProductIds.Undefined, "1.0", "1.0"))
            Mail.CopyToSender = False
            Assert.True(Mail.SendEmail(ErrMsg, "Job Nightly failed.", "ops@example.com; dba@example.com", Nothing, "Alert: Nightly",
                                       "sync@example.com", "Sync", "", "127.0.0.1", "", "", CType(Listener.LocalEndpoint, Net.IPEndPoint).Port, "", 30), ErrMsg)
        End Using
        Listener.Stop()
        Dim Session = Received.Result
        Assert.Contains("MAIL FROM:<sync@example.com>", Session)
        Assert.Contains("RCPT TO:<ops@example.com>", Session)
        Assert.Contains("RCPT TO:<dba@example.com>", Session)
        Assert.Contains("Subject: Alert: Nightly", Session)
        Assert.Contains("Job Nightly failed.", Session)
    End Sub

    ''' <summary>Plays the server's side of one SMTP session and returns what the client sent.</summary>
    Private Shared Function ReceiveOneMail(Client As Net.Sockets.TcpClient) As String
        Dim Session As New Text.StringBuilder
        Using Client
            Dim Stream = Client.GetStream
            Dim Reader As New IO.StreamReader(Stream)
            Dim Writer As New IO.StreamWriter(Stream) With {.AutoFlush = True, .NewLine = vbCrLf}
            Writer.WriteLine("220 localhost ready")
            Dim InData As Boolean
            Do
                Dim Line = Reader.ReadLine()
                If Line Is Nothing Then Exit Do
                Session.AppendLine(Line)
                If InData Then
                    If Line = "." Then InData = False : Writer.WriteLine("250 queued")
                ElseIf Line.StartsWith("DATA") Then
                    InData = True : Writer.WriteLine("354 go on")
                ElseIf Line.StartsWith("QUIT") Then
                    Writer.WriteLine("221 bye") : Exit Do
                Else
                    Writer.WriteLine("250 ok")
                End If
            Loop
        End Using
        Return Session.ToString
    End Function

    <Fact>
    Public Sub SendEmail_WithoutRecipients_ReturnsFalseBeforeConnecting()
        Dim ErrMsg As String = Nothing
        Using Mail As New SendEMail(Nothing)
            Assert.False(Mail.SendEmail(ErrMsg, "Body", " ; , ", Nothing, "Subject", "sync@example.com", "Sync", "", "smtp.example.com", "", "", 25))
        End Using
        Assert.Contains("recipient", ErrMsg)
    End Sub

End Class
