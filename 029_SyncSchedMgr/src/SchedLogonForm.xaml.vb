Option Strict On
Option Explicit On
Option Infer Off
Imports System.Windows
Imports SPICommonSource

Namespace SyncSchedMgr
''' <summary>
''' Modal logon dialog. OK sets DialogResult True only after the password, domain and blank-user
''' checks all pass.
''' </summary>
Public Class SchedLogonForm

    Const ModuleName As String = "SchedLogonForm"
    Private m_ValidDomain As Boolean = False                        'If we accept domain in user id
    Private m_BlankUserOk As Boolean = False    'If true - user ID may be blank

#Region "Base Form Functions and Events"

    ''' <summary>
    ''' BlankUser lets the user ID stay empty while a password is given. IncludeDomain requires a
    ''' backslash in the user ID and relabels the first field. The ByRef arguments are only read
    ''' here.
    ''' </summary>
    Sub New(ByRef UserId As String, ByRef Password As String, Optional ByVal BlankUser As Boolean = False, Optional ByVal IncludeDomain As Boolean = False)

        ' This call is required by the Windows Form Designer.
        Call InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim SPIContext As Integer

        'turn on error trapping, don't exit
        Try

            'enter procedure
            SPIContext = cSPI.MELRADEXEnter("SchedLogonForm.New", LandaRia.MELRADEXBase.EnterExitTraceLevels.Wrapper)

            Me.Icon = CType(Application.Current.Resources("SureSyncIcon"), System.Windows.Media.Imaging.BitmapImage)

            'set initial values
            txtUserId.Text = Trim(UserId)
            txtPassword.Password = Password
            ' Must come after the txtPassword assignment. Setting txtPassword raises
            ' PasswordChanged, which empties the confirmation box, so the confirmation value is
            ' written afterwards.
            txtConfirmPassword.Password = Password          'assume that the caller has provided the current value of the password
            m_BlankUserOk = BlankUser                       'whether or not blank user is valid
            m_ValidDomain = IncludeDomain

            If m_ValidDomain Then
                lblFtpUserId.Content = SPICommonSource.SPI_Msg(3973)
            End If

        Catch ex As Exception

            'display the error without exiting
            SchedMgrGlobals.AssertDebugNotify(ex)

        Finally

            'exit procedure
            cSPI.MELRADEXExit(SPIContext)

        End Try

    End Sub

    ''' <summary>
    ''' Clearing txtPassword raises PasswordChanged, which also disables the confirmation box until
    ''' a new password is typed.
    ''' </summary>
    Private Sub Clear_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim SPIContext As Integer

        'turn on error trapping, don't exit
        Try

            'enter procedure
            SPIContext = cSPI.MELRADEXEnter("SchedLogonForm.Clear_Click", LandaRia.MELRADEXBase.EnterExitTraceLevels.Wrapper)

            txtUserId.Text = ""
            txtPassword.Password = ""
            txtConfirmPassword.Password = ""

            txtUserId.Focus()

        Catch ex As Exception

            'display the error without exiting
            SchedMgrGlobals.AssertDebugNotify(ex)

        Finally

            'exit procedure
            cSPI.MELRADEXExit(SPIContext)

        End Try

    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Const ProcName As String = "cmdCancel_Click"
        Dim SPIContext As Integer

        'turn on error trapping, don't exit
        Try

            'enter procedure
            SPIContext = cSPI.MELRADEXEnter(ModuleName + "." + ProcName, LandaRia.MELRADEXBase.EnterExitTraceLevels.Wrapper)

            ' Setting DialogResult closes the dialog. IsCancel routes Escape here as well.
            Me.DialogResult = False

        Catch ex As Exception

            SchedMgrGlobals.g_WPFThemes.DebugNotify(ex, Me)

        Finally

            'exit procedure
            cSPI.MELRADEXExit(SPIContext)

        End Try

    End Sub

    ''' <summary>
    ''' Checks run in order: exact, case-sensitive password match, then the domain backslash, then
    ''' the blank-user rule. The first failure alerts, focuses the field and leaves the dialog open.
    ''' </summary>
    Private Sub Ok_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Const ProcName As String = "cmdOK_Click"
        Dim SPIContext As Integer
        Dim UserId As String

        Try

            'enter proc
            SPIContext = cSPI.MELRADEXEnter(ModuleName & "." & ProcName, LandaRia.MELRADEXBase.EnterExitTraceLevels.Wrapper)

            'must match
            If (StrComp(txtPassword.Password, txtConfirmPassword.Password, CompareMethod.Binary) <> 0) Then
                SchedMgrGlobals.g_WPFThemes.DisplayAlert(SPICommonSource.SPI_Msg(5094) + SPICommonSource.SPI_Msg(3132), Me) 'Entries do not match. Please retype to match the last entry.
                txtPassword.Focus()
                Exit Sub
            End If

            ' The backslash test runs before trimming; surrounding spaces do not change its
            ' result.
            If m_ValidDomain AndAlso InStr(txtUserId.Text, "\", CompareMethod.Text) = 0 Then
                SchedMgrGlobals.g_WPFThemes.DisplayAlert(SPICommonSource.SPI_Msg(3974) + SPICommonSource.SPI_Msg(3132), Me) 'Must include domain in user name
                txtUserId.Focus()
                Exit Sub
            End If

            txtUserId.Text = Trim(txtUserId.Text)
            ' UserId holds the trimmed password here, not the user ID. It only decides whether a
            ' password was given.
            UserId = Trim(txtPassword.Password)
            ' A blank user ID passes when BlankUser was set or when the password is blank too. For
            ' example, both fields empty is accepted.
            If Not m_BlankUserOk AndAlso Len(txtUserId.Text) = 0 AndAlso Len(UserId) > 0 Then
                SchedMgrGlobals.g_WPFThemes.DisplayAlert(SPICommonSource.SPI_Msg(5095) + SPICommonSource.SPI_Msg(5096), Me) 'You must enter a user ID if you enter a password. #BR#Enter a user ID.
                txtUserId.Focus()
                Exit Sub
            End If

            'complete request
            Me.DialogResult = True

        Catch ex As Exception

            'display the error without exiting
            SchedMgrGlobals.AssertDebugNotify(ex)

        Finally

            'turn off the error trap, exit proc
            cSPI.MELRADEXExit(SPIContext)

        End Try

    End Sub

#End Region

    Private Sub CmdHelp_Executed(sender As Object, e As Windows.Input.ExecutedRoutedEventArgs)
        SchedMgrGlobals.cSyncCommon.DisplayHelpTopic("1")
    End Sub

    'the confirmation box is cleared and enabled only if a password is entered
    Private Sub PasswordChanged(sender As Object, e As RoutedEventArgs)

        txtConfirmPassword.Password = ""
        ' With an empty password the confirmation stays empty and disabled, so the match check in
        ' Ok_Click compares "" with "" and passes.
        txtConfirmPassword.IsEnabled = Not String.IsNullOrEmpty(txtPassword.Password)

    End Sub

    Private Sub SchedLogonForm_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        SchedMgrGlobals.g_WPFThemes.SetWindowToTheme(Me)
        SchedMgrGlobals.g_WPFThemes.SetPanelToTheme(panelPage)

        'set initial focus
        txtUserId.Focus()

    End Sub

    Private Sub SchedLogonForm_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged

        GalbeTec.WPFScreen.FitOntoScreen(Me, e)

    End Sub

End Class

End Namespace
