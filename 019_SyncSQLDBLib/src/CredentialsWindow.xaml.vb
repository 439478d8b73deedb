' Shows a modal dialog that collects an account name and password, prefilling the name from a
' stored encrypted value, and hands the encrypted results back to the caller. GetCredentials
' decrypts the incoming name, either with the private key of a certificate from the local machine
' store or with a symmetric routine, then calls ShowDialog. cmdSave_Click validates and encrypts
' the entries into two fields and sets DialogResult to True; GetCredentials reads those fields
' only after the dialog closes with that result. GetCredentials and the Click and Loaded handlers
' bracket their work with MELRADEXEnter and MELRADEXExit, exiting in Finally.
Imports System.Windows
Imports Telerik.Windows.Controls
Imports LandaRia.MELRADEXBase

Partial Public Class CredentialsWindow

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Credentials Used for Syncing with Restricted Leased User Account 
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Const ModuleName As String = "CredentialsWindow"

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Returns the UserId and Passsword.
    ''' The Userid and password should be displayed in encrypted format. 
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Dim m_EncryptedUserId As String
    Dim m_EncryptedPassword As String


    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the credentials for the Global sync account
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Function GetCredentials(ByRef Register1 As String,
                                   Owner As Window,
                                   ByRef CertFindType As System.Security.Cryptography.X509Certificates.X509FindType,
                                   ByRef CertMatchValue As String,
                                   ByRef DBAccount As String,
                                   ByRef Register4 As String) As String 'password

        ' Returns the encrypted password, or an empty string if the dialog is cancelled or an
        ' exception is caught. On save, Register1 is overwritten with the name in the symmetric
        ' format, DBAccount with the plain name and Register4 with another encryption of the
        ' password; on cancel, Register1 and Register4 keep the caller's values.
        Const ProcName As String = "GetCredentials"
        Dim Severity As Integer

        Dim SPILicense As New SPILicenseLib.SPILicense(SPICommonSource.cSPI)
        Dim EncryptedPassword As String = ""
        ' Cleared first so a cancelled or failed dialog hands back an empty account name.
        DBAccount = ""
        Try
            Severity = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & "." & ProcName)


            If Len(Register1) > 0 Then
                ' A value starting with *7 uses the certificate format: the two-character marker
                ' is stripped and the rest is read as Base64 ciphertext. Any other non-empty value
                ' goes to the symmetric routine, and an empty value leaves the name box unfilled.
                If Register1.StartsWith("*7") Then
                    ' This is the new encryption using certificates
                    Dim objCert1 As System.Security.Cryptography.X509Certificates.X509Certificate2
                    Dim SubjectCN As String
                    SubjectCN = "SPISureSync-" & SPIStdBaseWLib.MachineName.LocalMachine.ComputerName
                    ' FindByTimeExpired is treated as meaning no lookup was chosen: it is replaced
                    ' by a subject distinguished-name search for a name built from this computer's
                    ' name. Both parameters are ByRef, so the caller gets back the chosen type and
                    ' value.
                    If CertFindType = System.Security.Cryptography.X509Certificates.X509FindType.FindByTimeExpired Then
                        CertFindType = System.Security.Cryptography.X509Certificates.X509FindType.FindBySubjectDistinguishedName
                        CertMatchValue = String.Format("CN={0}, O=BravaDor", SubjectCN)
                    End If
                    objCert1 = SPILicenseLib.CertificateCreator.FindCert(System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine, CertMatchValue, CertFindType)
                    ' If no certificate is found, the name box is not prefilled and the dialog
                    ' still opens.
                    If objCert1 IsNot Nothing Then
                        Try
                            ' ToXmlString(True) exports the private key parameters, so the
                            ' certificate needs an exportable private key; a failure here or in
                            ' decryption is reported, and the dialog opens without a prefilled
                            ' name.
                            Dim strKey As String = objCert1.PrivateKey.ToXmlString(True)

                            Using oasy As New SPILicenseLib.SPICrypto.Asymmetric
                                Dim data As SPILicenseLib.SPICrypto.Data
                                data = New SPILicenseLib.SPICrypto.Data With {.Base64 = Register1.Substring(2)}
                                txtAccountName.Text = oasy.Decrypt(data, strKey).Text
                            End Using
                        Catch ex As Exception
                            SPICommonSource.SPI_AssertErrAttach(ex, "", "")
                        End Try
                    End If
                Else
                    ' Old Version of Crypto
                    txtAccountName.Text = SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(Register1, SPILicenseLib.SPICrypto.Symmetric.Purpose.CredentialsWindow_UserId)
                End If
            End If

            Me.Owner = Owner

            ' ShowDialog blocks until the window closes; the two fields read below are set only by
            ' cmdSave_Click.
            Me.ShowDialog()
            ' DialogResult is a nullable Boolean; closing the window without setting it gives
            ' Nothing, which If treats as False, the same as Cancel.
            If Me.DialogResult Then
                Register1 = m_EncryptedUserId
                EncryptedPassword = m_EncryptedPassword
                DBAccount = txtAccountName.Text 'This is used with useDBAcct so we know where we came from
                Register4 = SPILicenseLib.SPICrypto.Symmetric.TranslateTo(txtPassword.Password, SPILicenseLib.SPICrypto.Symmetric.Purpose.CredentialsWindow_Password)
            End If
        Catch ex As Exception
            SyncSQLDB.g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            ' Disposed in Finally so it is released on every path, including a caught exception.
            SPILicense.Dispose()
            SPILicense = Nothing
            ' The Severity obtained from MELRADEXEnter is handed back here whether or not the body
            ' threw.
            SPICommonSource.cSPI.MELRADEXExit(Severity)
        End Try

        GetCredentials = EncryptedPassword

    End Function

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        Const ProcName As String = "cmdCancel_Click"
        Dim Severity As Integer

        Try
            Severity = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & "." & ProcName)

            ' False makes GetCredentials skip its save branch and return an empty password.
            DialogResult = False
            Me.Close()

        Catch ex As Exception
            SyncSQLDB.g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            SPICommonSource.cSPI.MELRADEXExit(Severity)
        End Try

    End Sub

    Private Sub cmdSave_Click(sender As Object, e As RoutedEventArgs) Handles cmdSave.Click
        Const ProcName As String = "cmdSave_Click"
        Dim Severity As Integer

        Try
            Severity = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & "." & ProcName)

            ' Trimming writes back to the boxes, so the values encrypted below have no leading or
            ' trailing spaces, and a password of only spaces becomes blank and is rejected.
            txtAccountName.Text = Trim(txtAccountName.Text)
            txtPassword.Password = Trim(txtPassword.Password)
            txtRepeatPassword.Password = Trim(txtRepeatPassword.Password)

            ' Checks run in the order name, password, match; the first failure shows an alert and
            ' exits, leaving the dialog open with DialogResult unset.
            If Len(txtAccountName.Text) = 0 Then
                SyncSQLDB.g_WPFThemes.DisplayAlert("You cannot have a blank account name. ", Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Exit Sub
            End If

            If Len(txtPassword.Password) = 0 Then
                SyncSQLDB.g_WPFThemes.DisplayAlert("You cannot have a blank password. ", Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Exit Sub
            End If

            If txtRepeatPassword.Password <> txtPassword.Password Then
                SyncSQLDB.g_WPFThemes.DisplayAlert("Your passwords do not match. Passwords are case sensitive. ", Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Exit Sub
            End If

            Using SPILicense As New SPILicenseLib.SPILicense(SPICommonSource.cSPI)

                ' Both fields are assigned only after every check has passed, so GetCredentials
                ' reads either nothing new or a fully validated pair.
                m_EncryptedUserId = SPILicenseLib.SPICrypto.Symmetric.TranslateTo(txtAccountName.Text, SPILicenseLib.SPICrypto.Symmetric.Purpose.CredentialsWindow_UserId)
                m_EncryptedPassword = SPILicenseLib.SPICrypto.Symmetric.TranslateTo(txtPassword.Password, SPILicenseLib.SPICrypto.Symmetric.Purpose.CredentialsWindow_Password)

            End Using

            ' Setting DialogResult to True on a window opened with ShowDialog ends the dialog and
            ' sends GetCredentials down its save branch.
            DialogResult = True
            Me.Close()

        Catch ex As Exception
            SyncSQLDB.g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            SPICommonSource.cSPI.MELRADEXExit(Severity)
        End Try

    End Sub

    Private Sub CredentialsWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

        Const ProcName As String = "CredentialsWindow_Loaded"
        Dim Severity As Integer

        Try
            Severity = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & "." & ProcName)

            SyncSQLDB.g_WPFThemes.SetWindowToTheme(Me)
            ' Focus starts in the account name box, which may already hold the name decrypted by
            ' GetCredentials.
            txtAccountName.Focus()

        Catch ex As Exception
            SyncSQLDB.g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            SPICommonSource.cSPI.MELRADEXExit(Severity)
        End Try

    End Sub

    Private Sub CredentialsWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles MyBase.SizeChanged
        GalbeTec.WPFScreen.FitOntoScreen(Me, e)
    End Sub

End Class
