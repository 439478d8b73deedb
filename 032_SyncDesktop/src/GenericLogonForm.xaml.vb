' A WPF logon dialog that collects a user ID and a password entered twice. The constructor seeds
' the boxes and the options, and Ok_Click checks the entries. Only when every check passes does
' Ok_Click set DialogResult to True. PasswordChanged clears and locks the confirmation box
' whenever the password is edited. The constructor and each button handler pair cSPI.MELRADEXEnter
' with MELRADEXExit in a Finally block, passing the value returned by Enter.
Imports System.Windows

Imports LandaRia
Imports ElvaVo

Imports SyncCommonLib
Imports SyncLicenseLib

Imports GalbeTec

Namespace SyncDesktop
''' <summary>
''' This is used as both a Screen Saver timeout logon and a Scheduler logon (when schedule's UserID is blank) form.
''' </summary>
Public Class GenericLogonForm

    Private Const ModuleName As String = "GenericLogonForm"

    ''' <summary>
    ''' When True, Ok_Click requires a non-blank user ID to contain a backslash or an at sign, and
    ''' the user ID label text is replaced.
    ''' </summary>
    Private m_ValidDomain As Boolean = False
    ''' <summary>
    ''' When True, a blank user ID with a non-blank password is accepted.
    ''' </summary>
    Private m_BlankUserOk As Boolean = False


    ''' <summary>
    ''' UserId and Password are declared ByRef but are only read here; edits in the dialog are not
    ''' written back through them.
    ''' </summary>
    Sub New( ByRef UserId As String,
             ByRef Password As String,
             Optional ByVal BlankUser As Boolean = False,
             Optional Instructions As String = "",
             Optional ByVal IncludeDomain As Boolean = False)

        InitializeComponent()

        Dim nReturn As Int32

        Try

            nReturn = cSPI.MELRADEXEnter(ModuleName & ".New", MELRADEXBase.EnterExitTraceLevels.Normal)

            Me.Icon = g_MainIcon

            txtUserId.Text = UserId.Trim()
            ' The password is set before the confirmation so that the PasswordChanged handler,
            ' which clears the confirmation, cannot leave a pre-filled password unmatched.
            txtPassword.Password = Password
            txtConfirmPassword.Password = Password

            m_BlankUserOk = BlankUser

            m_ValidDomain = IncludeDomain

            If String.IsNullOrEmpty(Instructions) = False Then
                txtInstr.Text = Instructions
                txtInstr.Visibility = Visibility.Visible
            Else
                txtInstr.Text = ""
                txtInstr.Visibility = Visibility.Collapsed
            End If

            If m_ValidDomain Then
                lblFtpUserId.Content = SPI_Msg(3973)
            End If

        Catch ex As Exception

            SPI_AssertNotify(ex)

            Me.DialogResult = False

        Finally

            cSPI.MELRADEXExit(nReturn)

        End Try

    End Sub


    Private Sub Clear_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim nReturn As Int32

        Try

            nReturn = cSPI.MELRADEXEnter(ModuleName & ".Clear_Click", MELRADEXBase.EnterExitTraceLevels.Normal)

            Me.txtUserId.Text = ""
            Me.txtPassword.Password = ""
            Me.txtConfirmPassword.Password = ""

            Me.txtUserId.Focus()

        Catch ex As Exception

            g_WPFThemes.DebugNotify(ex, Me)

        Finally

            cSPI.MELRADEXExit(nReturn)

        End Try

    End Sub

    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Dim nReturn As Integer

        Try

            nReturn = cSPI.MELRADEXEnter(ModuleName & ".cmdCancel_Click", MELRADEXBase.EnterExitTraceLevels.Normal)

            Me.DialogResult = False

        Catch ex As Exception

            g_WPFThemes.DebugNotify(ex, Me)

        Finally

            cSPI.MELRADEXExit(nReturn)

        End Try

    End Sub


    Private Sub Ok_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)

        Dim nReturn As Integer
        Dim strPassword As String

        Try

            nReturn = cSPI.MELRADEXEnter(ModuleName & ".cmdOK_Click", MELRADEXBase.EnterExitTraceLevels.Normal)

            ' The raw passwords are compared before trimming, case-sensitively and exactly; "Abc"
            ' and "abc " both fail against "abc".
            If StrComp(Me.txtPassword.Password, Me.txtConfirmPassword.Password, CompareMethod.Binary) <> 0 Then
                g_WPFThemes.DisplayAlert(SPI_Msg(5094) & SPI_Msg(3132), Me)
                txtPassword.Focus()
                Return
            End If

            ' A blank user ID skips this check. For example, "bob" is rejected, while "CORP\bob"
            ' and "bob@corp" pass.
            If (m_ValidDomain AndAlso (
                    Not String.IsNullOrEmpty(Me.txtUserId.Text.Trim()))) AndAlso (
                    Not Me.txtUserId.Text.Trim().Contains("\")) AndAlso (
                    Not Me.txtUserId.Text.Trim().Contains("@")) Then

                g_WPFThemes.DisplayAlert(SPI_Msg(3974), Me)
                txtUserId.Focus()
                Return

            End If

            Me.txtUserId.Text = Me.txtUserId.Text.Trim
            ' The trimmed copy is used only for the blank-user test below; the password box keeps
            ' its untrimmed text.
            strPassword = Me.txtPassword.Password.Trim


            ' A blank user with password "x" is rejected unless m_BlankUserOk is True. A blank
            ' user with a blank or all-space password always passes.
            If Not m_BlankUserOk AndAlso Len(Me.txtUserId.Text) = 0 AndAlso Len(strPassword) > 0 Then
                g_WPFThemes.DisplayAlert(SPI_Msg(5095) & SPI_Msg(5096), Me)
                txtUserId.Focus()
                Return
            End If

            ' Setting DialogResult closes the dialog and reports success to the caller of
            ' ShowDialog.
            Me.DialogResult = True

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(nReturn)
        End Try

    End Sub

    Private Sub CmdHelp_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        cSyncCommon.DisplayHelpTopic("1")
    End Sub

    Private Sub PasswordChanged(sender As Object, e As RoutedEventArgs)
        ' Any edit empties the confirmation, forcing it to be typed again. The box stays disabled
        ' while the password is empty.
        txtConfirmPassword.Password = ""
        txtConfirmPassword.IsEnabled = Not String.IsNullOrEmpty(txtPassword.Password)
    End Sub

    Private Sub SchedLogonForm_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        g_WPFThemes.SetWindowToTheme(Me)
        g_WPFThemes.SetPanelToTheme(Me.panelPage)
    End Sub
    Private Sub GenericLogonForm_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles MyBase.SizeChanged
        WPFScreen.FitOntoScreen(Me, e)
    End Sub
End Class
End Namespace
