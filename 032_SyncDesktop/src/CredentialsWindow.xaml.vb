' Shows a modal dialog that collects a user name and password and, for server entries, a
' certificate lookup type and match value, then hands them back to the caller. GetCredentials
' fills the dialog's text and combo items by object type and blocks on ShowDialog. The Loaded
' handler selects the find type stored in m_InitialCertFindType, cmdSave_Click checks and encrypts
' the input into the two m_Encrypted fields, and the caller reads those fields after the dialog
' closes. The time-validity find type takes no match value, so three places hide the match panel
' for it and the caller gets an empty value for it.
Imports Microsoft.VisualBasic.CompilerServices
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.Data
Imports ValriRiaLib
Imports SPIComServiceSetLib
Imports SPIEMailLib
Imports WelreRix
Imports SPILicenseLib
Imports SPISqlLib
Imports LandaRia
Imports SPIStdBaseWLib
Imports ElvaVo
Imports GalbeTec
Imports X509Security = System.Security.Cryptography.X509Certificates

Namespace SyncDesktop
    ''' <summary>
    ''' Interaction logic for CredentialsWindow.xaml
    ''' </summary>
Partial Public Class CredentialsWindow
    Inherits System.Windows.Window
    Implements INotifyPropertyChanged

    Private Const ModuleName As String = "CredentialsWindow"

    ''' <summary>
    ''' Stay empty unless cmdSave_Click encrypts input, so a cancel, a blank save or an error
    ''' returns empty strings.
    ''' </summary>
    Dim m_EncryptedUserName As String = ""
    Dim m_EncryptedPassword As String = ""
    ''' <summary>
    ''' Holds the caller's find type until the Loaded handler can select it in the combo, after
    ''' GetCredentials has set the items and called ShowDialog.
    ''' </summary>
    Dim m_InitialCertFindType As X509Security.X509FindType

    ''' <summary>
    ''' One combo entry pairing display text with an X509FindType; CompareTo orders entries by
    ''' FindTypeName using culture-aware string comparison.
    ''' </summary>
    Protected Class CertFindType
        Implements IComparable(Of CertFindType)
        Public Property FindTypeName As String
        Public Property FindDescription As String
        Public Property FindType As X509Security.X509FindType

        Public Function CompareTo(ByVal other As CertFindType) As Integer Implements IComparable(Of CertFindType).CompareTo
            Return Me.FindTypeName.CompareTo(other.FindTypeName)
        End Function

    End Class

    Protected Property CertFindTypes As New List(Of CertFindType)(4)

    Private m_TextBlock1 As String
    Public Property TextBlock1 As String
        Get
            Return m_TextBlock1
        End Get
        Set(ByVal value As String)
            ' Compares and stores the trimmed text, so "  abc " is kept as "abc", and setting
            ' "abc" again raises no PropertyChanged.
            If Trim(value) <> m_TextBlock1 Then
                m_TextBlock1 = Trim(value)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TextBlock1"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the encrypted password and puts the encrypted user name in Register1. CertFindType
    ''' and CertMatchValue are overwritten only when the dialog is accepted. On cancel or error they
    ''' keep the caller's values, and both strings come back empty.
    ''' </summary>
    Public Function GetCredentials(ByRef Register1 As String, ByVal Owner As Window, ByRef CertFindType As System.Security.Cryptography.X509Certificates.X509FindType, ByRef CertMatchValue As String, ByVal ObjectType As TreeObjectItem.TreeObjectType) As String
        Dim hEvent As Integer
        ' Binding to itself lets the XAML read TextBlock1, which changes are then pushed to
        ' through PropertyChanged.
        Me.DataContext = Me

        GetCredentials = ""
        Register1 = ""
        Try
            ' The handle from the trace entry is passed to the trace exit in Finally, so every
            ' return path closes the pair; the other handlers follow the same pattern.
            hEvent = cSPI.MELRADEXEnter(ModuleName & ".GetCredentials", MELRADEXBase.EnterExitTraceLevels.Detailed)
            If ObjectType = TreeObjectItem.TreeObjectType.Server Then
                ServerPanel.Visibility = Windows.Visibility.Visible
                ' Only Server entries get the certificate panel and the four find types, matching
                ' the list's initial capacity of 4.
                CertFindTypes.Add(New CertFindType With {.FindTypeName = SPI_Msg(6559), .FindDescription = SPI_Msg(6560), .FindType = X509Security.X509FindType.FindByThumbprint})
                CertFindTypes.Add(New CertFindType With {.FindTypeName = SPI_Msg(6561), .FindDescription = SPI_Msg(6562), .FindType = X509Security.X509FindType.FindBySerialNumber})
                CertFindTypes.Add(New CertFindType With {.FindTypeName = SPI_Msg(6563), .FindDescription = SPI_Msg(6564) & SPI_Msg(6565), .FindType = X509Security.X509FindType.FindBySubjectDistinguishedName})
                CertFindTypes.Add(New CertFindType With {.FindTypeName = SPI_Msg(6566), .FindDescription = SPI_Msg(6567) & SPI_Msg(6568) & SPI_Msg(6569), .FindType = X509Security.X509FindType.FindByTimeNotYetValid})
                comboCertFindType.ItemsSource = CertFindTypes
                m_InitialCertFindType = CertFindType
                txtMatchValue.Text = CertMatchValue
                ' Sets the match panel before the window loads; Hidden keeps its layout space, so
                ' the dialog does not change size.
                If CertFindType = X509Security.X509FindType.FindByTimeNotYetValid Then
                    panelMatchValue.Visibility = Windows.Visibility.Hidden
                Else
                    panelMatchValue.Visibility = Windows.Visibility.Visible
                End If
                TextBlock1 = SPI_Msg(6570)
                txtUserName.WatermarkContent = "domain\account"
            ElseIf ObjectType = TreeObjectItem.TreeObjectType.RootPath Then
                TextBlock1 = SPI_Msg(6571) & " " & SPI_Msg(6572)
                txtUserName.WatermarkContent = SPI_Msg(6573)
            ElseIf ObjectType = TreeObjectItem.TreeObjectType.SMTPServer Then
                TextBlock1 = SPI_Msg(6574) & " " & SPI_Msg(6575)
            End If
            If Owner IsNot Nothing Then
                Me.Owner = Owner
            Else
                Me.Owner = g_MainWindow
            End If
            ' ShowDialog returns a nullable Boolean, and only an explicit True from cmdSave_Click
            ' counts as acceptance.
            If ShowDialog() = True Then
                Register1 = m_EncryptedUserName
                GetCredentials = m_EncryptedPassword
                ' For non-server entries the combo has no selection, and CInt(Nothing) gives 0.
                CertFindType = CInt(comboCertFindType.SelectedValue)
                CertMatchValue = txtMatchValue.Text
                ' The time-validity lookup needs no match text, so any text left in the hidden box
                ' is thrown away.
                If CertFindType = X509Security.X509FindType.FindByTimeNotYetValid Then
                    CertMatchValue = ""
                End If
            End If
        Catch ex As Exception
            ' Errors are reported and swallowed, so the caller sees the empty defaults set above.
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(hEvent)
        End Try
    End Function


    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        Dim hEvent As Integer

        Try
            hEvent = cSPI.MELRADEXEnter(ModuleName & ".cmdCancel_Click", MELRADEXBase.EnterExitTraceLevels.Detailed)
            ' Setting DialogResult closes the window and makes ShowDialog return False.
            DialogResult = False
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(hEvent)
        End Try
    End Sub
    Private Sub cmdSave_Click(sender As Object, e As RoutedEventArgs) Handles cmdSave.Click
        Dim hEvent As Integer

        Try
            hEvent = cSPI.MELRADEXEnter(ModuleName & ".cmdSave_Click", MELRADEXBase.EnterExitTraceLevels.Detailed)

            ' Writing the trimmed values back into the controls means the checks below and the
            ' encryption use the same text the user sees.
            txtUserName.Text = Trim(txtUserName.Text)
            txtPassword.Password = Trim(txtPassword.Password)
            txtRepeatPassword.Password = Trim(txtRepeatPassword.Password)

            ' Both fields empty is accepted without encryption and returns empty strings, for
            ' example to clear stored credentials. An empty name with a password still goes on to
            ' the repeat check.
            If (String.IsNullOrEmpty(txtUserName.Text) AndAlso String.IsNullOrEmpty(txtPassword.Password)) Then
                DialogResult = True
                Exit Sub
            End If

            ' On a mismatch an alert is shown and the dialog stays open, because DialogResult is
            ' not set.
            If txtRepeatPassword.Password <> txtPassword.Password Then
                g_WPFThemes.DisplayAlert(SPI_Msg(6576) & SPI_Msg(6577), Me)
                Exit Sub
            End If
            ' The user name and password are each encrypted with SPICrypto.Symmetric.TranslateTo,
            ' using different asset values.
            m_EncryptedUserName = SPICrypto.Symmetric.TranslateTo(txtUserName.Text, MELRADEXEnums.eSPICryptoInterfaceAssets.EncryptEncryptOK)
            m_EncryptedPassword = SPICrypto.Symmetric.TranslateTo(txtPassword.Password, MELRADEXEnums.eSPICryptoInterfaceAssets.EncryptDecryptOK)
            DialogResult = True
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(hEvent)
        End Try
    End Sub

    Event PropertyChanged(obj As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged


    Private Sub comboCertFindType_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles comboCertFindType.SelectionChanged
        Dim hEvent As Integer

        Try
            hEvent = cSPI.MELRADEXEnter(ModuleName & ".comboCertFindType_SelectionChanged", MELRADEXBase.EnterExitTraceLevels.Detailed)

            ' The null check is needed because CInt(Nothing) is 0, and the time-validity type
            ' hides the panel.
            If comboCertFindType.SelectedValue IsNot Nothing AndAlso CInt(comboCertFindType.SelectedValue) = X509Security.X509FindType.FindByTimeNotYetValid Then
                panelMatchValue.Visibility = Windows.Visibility.Hidden
            Else
                panelMatchValue.Visibility = Windows.Visibility.Visible
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(hEvent)
        End Try
    End Sub

    Private Sub CredentialsWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Dim hEvent As Integer

        Try
            hEvent = cSPI.MELRADEXEnter(ModuleName & ".CredentialsWindow_Loaded", MELRADEXBase.EnterExitTraceLevels.Detailed)
            g_WPFThemes.SetWindowToTheme(Me)
            g_WPFThemes.SetPanelToTheme(panelPage)
            g_WPFThemes.SetPanelToTheme(panelServerInfo)
            ' Selecting the value here fires comboCertFindType_SelectionChanged, which sets the
            ' panel visibility again; the same check is repeated below.
            comboCertFindType.SelectedValue = m_InitialCertFindType
            If m_InitialCertFindType = X509Security.X509FindType.FindByTimeNotYetValid Then
                panelMatchValue.Visibility = Windows.Visibility.Hidden
            Else
                panelMatchValue.Visibility = Windows.Visibility.Visible
            End If
            txtUserName.Focus()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(hEvent)
        End Try
    End Sub

    Private Sub CredentialsWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles MyBase.SizeChanged
        ' Runs on every resize, including the first layout after the window is shown.
        WPFScreen.FitOntoScreen(Me, e)
    End Sub
End Class
End Namespace
