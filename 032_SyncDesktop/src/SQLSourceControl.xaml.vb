' Code-behind for a WPF control that edits the SQL source settings held in the SourceSQLRootPath
' of the DesktopJobItem bound as DataContext. Command handlers open a BrowseFolderForm to pick a
' folder or SQL server and write the chosen server, agent and credentials back into that root
' path. Database enumeration is handed to the thread pool, either on command or when the database
' list opens. The password box and the root path's SqlPassword are kept in step through the shared
' IgnorePasswordChange flag: code that fills the box sets it first, so only user typing is
' translated and stored back.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls

Imports QuaroTo.MELRADEXServerSet
Imports SPILicenseLib.SPICrypto
Imports LandaRia.MELRADEXBase
Imports ElvaVo.MELRADEXEnums
Imports SyncCommonLib.SPISyncCommon


Namespace SyncDesktop
Partial Public Class SQLSourceControl
    Inherits UserControl

    ''' <summary>
    ''' Prefix for the trace names passed to MELRADEXEnter.
    ''' </summary>
    Const ModuleName = "SQLSourceControl"

    ''' <summary>
    ''' When True, the alert about a changed server is not shown.
    ''' </summary>
    Private m_RunningAsWizard As Boolean = False
    ''' <summary>
    ''' WPF can raise Loaded more than once, so theming runs only on the first one.
    ''' </summary>
    Private m_ControlLoaded As Boolean = False

    Public Sub New(Optional ByVal RunningAsWizard As Boolean = False)
        InitializeComponent()
        m_RunningAsWizard = RunningAsWizard
    End Sub

    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Private Sub BrowseFolders_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)

        ' The depth returned here is handed back to MELRADEXExit in Finally, so tracing is unwound
        ' even when an exception is caught.
        Dim iCallDepth As Integer = cSPI.MELRADEXEnter(ModuleName & ".BrowseFolders_Executed")
        Try

            Dim pForm As BrowseFolderForm = New BrowseFolderForm
            pForm.Owner = Application.Current.MainWindow

            Dim poRootPath As RootPathItem = CType(Me.DataContext, DesktopJobItem).SourceSQLRootPath

            Dim pDirServer As QuaroTo.MELRADEXServerItem = Nothing
            ' The server's AgentReg1 and AgentReg2 values are passed to the dialog with the root
            ' path's ids.
            pDirServer = Globals.ServerSet.Item(poRootPath.ServerId)

            pForm.GetFolder(poRootPath.AgentId, poRootPath.ServerId, pDirServer.AgentReg1, pDirServer.AgentReg2,
                            poRootPath.ObjectName, True, True, False)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(iCallDepth)
        End Try

    End Sub
    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Private Sub BrowseSQLServers_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)

        Dim iCallDepth As Integer = cSPI.MELRADEXEnter(ModuleName & ".BrowseSQLServers_Executed")
        Try

            Dim pForm As BrowseFolderForm = New BrowseFolderForm
            pForm.Owner = Application.Current.MainWindow

            Dim poRootPath As RootPathItem = CType(Me.DataContext, DesktopJobItem).SourceSQLRootPath
            ' These start empty and are read back after GetSqlServer returns, as the stored user
            ' and password.
            Dim sPwd As String = ""
            Dim sUserId As String = ""

            Dim pDirServer As QuaroTo.MELRADEXServerItem = Nothing
            pDirServer = Globals.ServerSet.Item(poRootPath.ServerId)

            ' Copies of the current ids, so a server or agent chosen in the dialog can be compared
            ' with the root path below.
            Dim iServerId As Integer = poRootPath.ServerId
            Dim iAgentId As Integer = poRootPath.AgentId
            Dim sSqlServerName As String = poRootPath.SqlServerName

            If Not pForm.GetSqlServer(pDirServer.AgentReg1,
                                      pDirServer.AgentReg2, poRootPath.SqlAuthorizationType, sUserId, sPwd, sSqlServerName,
                                      iAgentId, iServerId, False) Then
                ' A False result leaves the root path and the fields unchanged.
                Exit Try
            End If

            ' Either id differing counts as a new server, for example ServerId 3 becoming 5.
            If iServerId <> poRootPath.ServerId OrElse iAgentId <> poRootPath.AgentId Then

                'Don't display message if server & site are unspecified
                If poRootPath.ServerId <> 0 Then

                    'Don't display message if we're running as a wizard
                    If Not m_RunningAsWizard Then
                        g_WPFThemes.DisplayAlert(
                            SPI_Msg(6264) & SPI_Msg(6265), Me)
                    End If

                    ' The database and object names belonged to the old server, so they are
                    ' cleared along with the id change.
                    poRootPath.AgentId = iAgentId
                    poRootPath.ServerId = iServerId
                    poRootPath.SqlDbName = ""
                    poRootPath.ObjectName = ""

                Else
                    poRootPath.AgentId = iAgentId
                    poRootPath.ServerId = iServerId

                End If

            End If
            ' The server name is stored whether or not the ids changed.
            poRootPath.SqlServerName = sSqlServerName

            ' Integrated authentication blanks both credential fields; SqlPassword is not touched
            ' in this branch.
            If poRootPath.SqlAuthorizationType = SQL_DBAuthenticationCodes.Integrated Then
                txtSourceUserName.CurrentText = ""
                ' Raised before Password is set, so txtPassword_PasswordChanged does not store the
                ' displayed text; Finally lowers it again.
                IgnorePasswordChange = True
                txtSourcePassword.Password = ""
            Else
                txtSourceUserName.CurrentText = Symmetric.TranslateFrom(sUserId, 1)
                IgnorePasswordChange = True
                txtSourcePassword.Password = Symmetric.TranslateFrom(sPwd, 2)
                ' The value from the dialog is stored as is, not the translated text shown in the
                ' box.
                poRootPath.SqlPassword = sPwd
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(iCallDepth)
            IgnorePasswordChange = False
        End Try

    End Sub
    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Private Sub EnumerateSQLServerDbs_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)

        Try

            ' With no job bound there is nothing to enumerate.
            If Me.DataContext Is Nothing Then Exit Try

            Dim poRootPath As RootPathItem = CType(Me.DataContext, DesktopJobItem).SourceSQLRootPath

            ' Enumeration runs on a thread-pool thread, so the UI thread is not blocked while
            ' servers are queried.
            ThreadPool.QueueUserWorkItem(AddressOf poRootPath.EnumerateSQLServerDbs)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try

    End Sub
    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Private Sub SQLRestoreWindow_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged

        Try

            ' Each guard ends quietly when there is no DesktopJobItem or root path to read.
            If e.NewValue Is Nothing Then Exit Try
            If Me.DataContext Is Nothing Then Exit Try
            If TypeOf (Me.DataContext) IsNot DesktopJobItem Then Exit Try
            Dim poRootPath As RootPathItem = CType(Me.DataContext, DesktopJobItem).SourceSQLRootPath
            If poRootPath Is Nothing Then Exit Try

            IgnorePasswordChange = True
            ' Shows the stored password in readable form; the flag keeps this from being written
            ' back.
            txtSourcePassword.Password = Symmetric.TranslateFrom(poRootPath.SqlPassword, 2)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            IgnorePasswordChange = False
        End Try

    End Sub
    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Private IgnorePasswordChange As Boolean = False
    Private Sub txtPassword_PasswordChanged(sender As Object, e As RoutedEventArgs) Handles txtSourcePassword.PasswordChanged
        Try
            ' Skips changes made by code while the flag is raised.
            If IgnorePasswordChange = True Then Exit Try
            If TypeOf (e.OriginalSource) Is PasswordBox Then
                Dim poRootPath As RootPathItem = CType(Me.DataContext, DesktopJobItem).SourceSQLRootPath
                ' The typed password is trimmed, then translated, before it is stored, so leading
                ' and trailing spaces are never kept.
                poRootPath.SqlPassword = Symmetric.TranslateTo(txtSourcePassword.Password.Trim, 2)
                e.Handled = True
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try
    End Sub

    Private Sub SQlSourceControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' This guard prevents the issues was seeing with using the IntelliSense dropdown for userids... The IntelliSense window was NOT capturing mouse clicks and clicking on the dropdown
        ' would actually clic whatever was underneath... like the SQL server combo box...

        If m_ControlLoaded = False Then
            g_WPFThemes.SetControlToTheme(Me)
            g_WPFThemes.SetPanelToTheme(Me.panelPage)
            m_ControlLoaded = True
        End If
    End Sub

    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Private Sub comboSouceDatabase_DropDownOpened(sender As Object, e As EventArgs) Handles comboSouceDatabase.DropDownOpened

        Try

            Dim poRootPath As RootPathItem = CType(Me.DataContext, DesktopJobItem).SourceSQLRootPath

            ' DBDateZero means the list was never fetched. Otherwise, a refresh 40 seconds ago
            ' skips this one, while one 70 seconds ago lets enumeration run again.
            If poRootPath.LastSQLDbRefresh <> DBDateZero Then
                If poRootPath.LastSQLDbRefresh.AddMinutes(1) > DateTime.UtcNow Then
                    Exit Try
                End If
            End If

            ' Queued like the command handler, so opening the list never waits on the query.
            ThreadPool.QueueUserWorkItem(AddressOf poRootPath.EnumerateSQLServerDbs)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try

    End Sub
End Class
End Namespace
