' Code-behind for a WPF control that edits the SQL destination of a desktop job. Every handler
' works on the DestSQLRootPath of the DesktopJobItem bound as DataContext and writes its changes
' back to that root path. Browsing for a folder or SQL server goes through BrowseFolderForm, and
' database lists are filled on a thread-pool thread by EnumerateSQLServerDbs. The stored password
' is converted with TranslateTo and TranslateFrom, both with argument 2. The IgnorePasswordChange
' flag keeps passwords that code puts into the box from being stored back as user edits.
Imports System.Windows
Imports Telerik.Windows.Controls


Namespace SyncDesktop
Partial Public Class SQLDestinationControl
  Dim m_ControlLoaded As Boolean = False
  ''' <summary>
  ''' While True, txtPassword_PasswordChanged returns without touching the data item; each handler
  ''' sets it just before assigning txtDestPassword.Password and clears it in Finally.
  ''' </summary>
  Private IgnorePasswordChange As Boolean = False

  Private Sub BrowseFolders_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
    Dim CurEnter As Integer
    Try
      Dim BrowseForm As New BrowseFolderForm With {
        .Owner = Application.Current.MainWindow
      }
      Dim RPI As RootPathItem = DirectCast(Me.DataContext, DesktopJobItem).DestSQLRootPath
      Dim SI As QuaroTo.MELRADEXServerItem = Globals.ServerSet.Item(RPI.ServerId)
      ' The ids are captured before GetFolder because RPI is passed to it and may come back with a
      ' different server or agent; the comparison below needs the values from before the dialog.
      Dim OrigServerId As Integer = RPI.ServerId
      Dim OrigAgentId As Integer = RPI.AgentId
      If Not BrowseForm.GetFolder(RPI, False) Then Return     ' Get the folder from cloud or local machine
      If OrigServerId = 0 OrElse RPI.AsWizard = True Then Return      ' No verifications if first time or setup wizzard
      ' When the server or agent changed to a nonzero server, the user is alerted and
      ' SqlServerName is cleared, so a SQL server name picked for the previous location is not
      ' kept.
      If OrigServerId <> RPI.ServerId OrElse OrigAgentId <> RPI.AgentId Then
        If RPI.ServerId <> 0 Then
          g_WPFThemes.DisplayAlert(SPI_Msg(6262) & SPI_Msg(6263), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
          RPI.SqlServerName = ""
        End If
      End If
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me)
    Finally
      cSPI.MELRADEXExit(CurEnter)
    End Try
  End Sub

  Private Sub BrowseSQLServers_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
    Try
      Dim BrowseForm As New BrowseFolderForm With {
        .Owner = Application.Current.MainWindow
      }
      Dim RPI As RootPathItem = DirectCast(Me.DataContext, DesktopJobItem).DestSQLRootPath
      Dim SqlPassword As String = ""
      Dim SqlUserName As String = ""
      Dim sqlServerItem As QuaroTo.MELRADEXServerItem = Nothing
      sqlServerItem = Globals.ServerSet.Item(RPI.ServerId)
      ' The text boxes change only when GetSqlServer returns True; the chosen user name and
      ' password come back through the two locals.
      If BrowseForm.GetSqlServer(sqlServerItem.AgentReg1,
                                 sqlServerItem.AgentReg2,
                                 RPI.SqlAuthorizationType, SqlUserName, SqlPassword, RPI.SqlServerName, RPI.AgentId, RPI.ServerId) Then
        ' With Windows authentication the credential boxes are cleared, and RPI.SqlPassword is
        ' left unchanged in this branch.
        If RPI.SqlAuthorizationType = ElvaVo.MELRADEXEnums.SQL_DBAuthenticationCodes.UseWindowsAuthentication Then
          txtDestUserName.CurrentText = ""
          IgnorePasswordChange = True
          txtDestPassword.Password = ""
        Else
          txtDestUserName.CurrentText = SqlUserName
          IgnorePasswordChange = True
          txtDestPassword.Password = SqlPassword
          ' Because IgnorePasswordChange suppresses the PasswordChanged handler, the item's
          ' password is assigned here directly.
          RPI.SqlPassword = SqlPassword
        End If
      End If
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me)
    Finally
      ' Resetting in Finally keeps an exception from leaving later typing ignored.
      IgnorePasswordChange = False
    End Try
  End Sub

  Private Sub EnumerateSQLServerDbs_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
    Try
      If Me.DataContext Is Nothing Then Return
      Dim DI As DesktopJobItem = Me.DataContext
      ' Enumeration is queued to the thread pool so the UI thread is not blocked while the server
      ' is queried.
      System.Threading.ThreadPool.QueueUserWorkItem(AddressOf DI.DestSQLRootPath.EnumerateSQLServerDbs)
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me)
    End Try
  End Sub

  Private Sub SQLRestoreWindow_DataContextChanged(sender As System.Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
    Try
      If e.NewValue Is Nothing Then Return
      If Me.DataContext Is Nothing Then Return
      If TypeOf Me.DataContext Is DesktopJobItem Then
        Dim RPI As RootPathItem = DirectCast(Me.DataContext, DesktopJobItem).DestSQLRootPath
        IgnorePasswordChange = True
        ' The stored value is in the form TranslateTo(…, 2) produces, so TranslateFrom with the
        ' same argument turns it back for display; the flag stops the resulting PasswordChanged
        ' from rewriting it.
        Me.txtDestPassword.Password = SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(RPI.SqlPassword, 2)
      End If
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me)
    Finally
      IgnorePasswordChange = False
    End Try
  End Sub

  Private Sub txtPassword_PasswordChanged(sender As Object, e As RoutedEventArgs) Handles txtDestPassword.PasswordChanged
    Try
      If IgnorePasswordChange Then Return
      If TypeOf e.OriginalSource Is Controls.PasswordBox Then
        If Me.DataContext Is Nothing Then Return
        Dim DI As DesktopJobItem = Me.DataContext
        ' The trimmed text is stored through TranslateTo with argument 2, the form the
        ' DataContextChanged handler reverses.
        DI.DestSQLRootPath.SqlPassword = SPILicenseLib.SPICrypto.Symmetric.TranslateTo(Me.txtDestPassword.Password.Trim, 2)
        e.Handled = True
      End If
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me)
    End Try
  End Sub


  Private Sub SQLDestinationControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    ' Loaded can fire again when the control re-enters the visual tree; the flag limits theming to
    ' the first time.
    If Not m_ControlLoaded Then
      g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
      g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True)
      m_ControlLoaded = True
    End If
  End Sub

  Public Sub New()
    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.

  End Sub

  Private Sub comboDestDatabase_DropDownOpened(sender As Object, e As EventArgs) Handles comboDestDatabase.DropDownOpened
    Try
      Dim RPI As RootPathItem = DirectCast(Me.DataContext, DesktopJobItem).DestSQLRootPath
      ' DBDateZero means no refresh yet, so enumeration runs. Otherwise, with a last refresh at
      ' 10:00:30 UTC, opening at 10:01:00 returns because 10:01:30 is later, and opening at
      ' 10:01:31 re-enumerates.
      If RPI.LastSQLDbRefresh <> DBDateZero Then
        If RPI.LastSQLDbRefresh.AddMinutes(1) > Date.UtcNow Then Return     ' Don't refresh more than once per minute
      End If
      System.Threading.ThreadPool.QueueUserWorkItem(AddressOf RPI.EnumerateSQLServerDbs)
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me)
    End Try
  End Sub
End Class
End Namespace
