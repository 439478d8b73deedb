' Edits the SQL Server connection of a bound restore item and keeps the password box and the
' item's SqlPassword in step. When the data context changes, the stored SqlPassword is read by
' reflection and translated back into the password box. Edits in the box are translated forward
' and written to that property. Browsing for a server can fill the user name and password boxes
' for non-Windows logins. Theming runs once, on the first load.
Imports System.Windows
Imports System.Windows.Controls
Imports ElvaVo.MELRADEXEnums
Imports System.Reflection

Namespace SyncDesktop
Public Class SQLServerControl

    Const ModuleName As String = "SQLServerControl"

    Private m_ControlLoaded As Boolean = False
    ''' <summary>
    ''' SQLServerControl
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    Private Sub BrowseSQLServers_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Try
            Dim browser = New BrowseFolderForm()
            browser.Owner = Application.Current.MainWindow
            Dim restoreItem As SQLRestoreItem = Me.DataContext
            Dim strPassword As String = ""
            Dim strUserName As String = ""
            Dim serverItem As QuaroTo.MELRADEXServerItem = Nothing
            serverItem = ServerSet.Item(restoreItem.ServerId)
            ' The user name and password come back in strUserName and strPassword, and the boxes
            ' change only when GetSqlServer returns True.
            If browser.GetSqlServer(serverItem.AgentReg1, serverItem.AgentReg2, restoreItem.SqlAuthorizationType, strUserName, strPassword, restoreItem.SqlServerName, restoreItem.AgentId, restoreItem.ServerId, False) Then
                ' Windows authentication needs no SQL login, so both credential boxes are cleared.
                If restoreItem.SqlAuthorizationType = SQL_DBAuthenticationCodes.AuthWindowsAccount Then
                    txtUserName.CurrentText = ""
                    txtPassword.Password = ""
                Else
                    txtUserName.CurrentText = SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(strUserName, 1)
                    txtPassword.Password = SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(strPassword, 2)
                End If
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try

    End Sub


    Private Sub SQLRestoreWindow_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) _
        Handles Me.DataContextChanged

        Try
            ' Reflection lets any context object with a SqlPassword property work here, while a
            ' context without that property, or with an empty password, leaves the box unchanged.
            If e.NewValue Is Nothing Then Return
            Dim PasswordProp = e.NewValue.GetType.GetProperty("SqlPassword")
            If PasswordProp Is Nothing Then Return
            Dim SqlPassword = PasswordProp.GetValue(e.NewValue, Nothing)
            If SqlPassword Is Nothing OrElse String.IsNullOrEmpty(SqlPassword) Then Return
            txtPassword.Password = SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(SqlPassword, 2)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    Private Sub txtPassword_PasswordChanged(sender As Object, e As RoutedEventArgs) Handles txtPassword.PasswordChanged
        Try
            ' The trimmed password is translated with the same second argument, 2, that is used
            ' when reading it, then written to the context's SqlPassword if that property exists.
            If TypeOf e.OriginalSource Is PasswordBox Then
                Dim PasswordProp = Me.DataContext.GetType.GetProperty("SqlPassword")
                If PasswordProp Is Nothing Then Return
                PasswordProp.SetValue(Me.DataContext, SPILicenseLib.SPICrypto.Symmetric.TranslateTo(txtPassword.Password.Trim, 2), Nothing)
                e.Handled = True
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    Private Sub SQLServerControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If (Not m_ControlLoaded) Then
            g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
            g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)
            m_ControlLoaded = True
        End If
    End Sub
End Class
End Namespace
