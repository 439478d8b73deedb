' WPF user control for the global FTP options page. Construction themes the tab control; the first
' Loaded event themes the control and its page, FTP and proxy panels. Each button handler reads
' the DataContext as an FtpOptions object and hands the work to it: starting the creation wizard,
' setting proxy credentials, or deleting an item.
Imports System.Windows
Imports System.Windows.Controls
Imports SPIEMailLib
Imports System.Security.Cryptography.X509Certificates
Imports Telerik.Windows.Controls
Imports System.Security.Authentication

Namespace SyncDesktop
Public Class GlobalOptionsFtpControl

  ''' <summary>
  ''' Set only after the whole theming sequence finishes, so later Loaded events skip it, while a
  ''' load that throws partway is retried next time.
  ''' </summary>
  Dim m_ControlLoaded As Boolean = False

  Public Sub New()

    ' This call is required by the designer.
    InitializeComponent()

    Globals.g_WPFThemes.SetRadTabTheme(FtpTabControl)

  End Sub

  Private Sub GlobalOptionsFtpControl_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
    Try

      If m_ControlLoaded Then Return

      Dim obackColor As System.Windows.Media.Brush = Nothing
      Dim oforeColor As System.Windows.Media.Brush = Nothing
      Dim obColor As System.Windows.Media.Brush = Nothing

      ' The same three brush variables, initially Nothing, are passed to each theme call in turn.
      Globals.g_WPFThemes.SetControlToTheme(Me, obackColor, oforeColor, obColor, True)

      Globals.g_WPFThemes.SetPanelToTheme(panelPage, obackColor, oforeColor, obColor, True, True, False)

      Globals.g_WPFThemes.SetPanelToTheme(Me.panelTabFTP, obackColor, oforeColor, obColor, True, True, False)

      Globals.g_WPFThemes.SetPanelToTheme(Me.panelProxy, obackColor, oforeColor, obColor, True, True, False)

      m_ControlLoaded = True

    Catch ex As Exception

      Globals.g_WPFThemes.DebugNotify(ex, Nothing, "", "")

    End Try
  End Sub

  Private Sub FtpProfiles_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)

  End Sub

  Private Sub AddDefinition_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
    Try

      ' A missing data context makes the click a no-op; a DataContext of any other type fails the
      ' conversion and is reported through DebugNotify.
      If Me.DataContext Is Nothing Then Exit Sub
      Dim vi As FtpOptions = Me.DataContext
      vi.CreateWithWizard(False)

    Catch ex As Exception

      Globals.g_WPFThemes.DebugNotify(ex, Nothing, "", "")

    End Try
  End Sub

  Private Sub cmdProxyCredentials_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdProxyCredentials.Click
    Try

      If Me.DataContext Is Nothing Then Exit Sub
      Dim vi As FtpOptions = CType(Me.DataContext, FtpOptions)
      vi.SetProxyCredentials()

    Catch ex As Exception

      Globals.g_WPFThemes.DebugNotify(ex, Nothing, "", "")

    End Try
  End Sub

  Private Sub RemoveDefinition_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

    If Me.DataContext Is Nothing Then Exit Sub
    Dim vi As FtpOptions = Me.DataContext
    ' Unlike the other handlers, an exception here is not caught or passed to DebugNotify.
    vi.DeleteItem(False, Nothing)

  End Sub
End Class
End Namespace
