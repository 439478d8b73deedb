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

    <Fact>
    Public Sub SendEmail_WithoutRecipients_ReturnsFalseBeforeConnecting()
        Dim ErrMsg As String = Nothing
        Using Mail As New SendEMail(Nothing)
            Assert.False(Mail.SendEmail(ErrMsg, "Body", " ; , ", Nothing, "Subject", "sync@example.com", "Sync", "", "smtp.example.com", "", "", 25))
        End Using
        Assert.Contains("recipient", ErrMsg)
    End Sub

End Class
