Namespace SyncDesktop
Public Class MigrateGroupsControl
  '
#Region " Contructors "
  Public Sub New()
    '
    ' This call is required by the designer.
    InitializeComponent()
    '
    ' Add any initialization after the InitializeComponent() call.
    '
  End Sub
#End Region
#Region " WPF Control Loaded Event "
  Private m_ControlLoaded As Boolean = False
  '
  Private Sub MigrateGroupsControl_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
    ' Loaded can fire again when the control re-enters the visual tree. The flag limits theming to
    ' the first load.
    If Not m_ControlLoaded Then  'load only if hasnt yet been...
      g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
      g_WPFThemes.SetPanelToTheme(panelPage, , , , True)
      g_WPFThemes.SetPanelToTheme(panelLocalGroup, , , , True)
      m_ControlLoaded = True
    End If
  End Sub
#End Region
End Class
End Namespace
