' Themes this WPF control and panelPage on first load and forwards rbGetSubfolder clicks to the
' BrowseForSubdirs method of the DesktopRuleItem data context.
Imports System.Windows

Namespace SyncDesktop
Public Class RuleGeneralControl
   Private m_ControlLoaded As Boolean = False

   Public Sub New()
      ' This call is required by the Windows Form Designer.
      InitializeComponent()
   End Sub

   Private Sub RuleGeneralControl_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

      If Not m_ControlLoaded Then
         g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
         g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)

         m_ControlLoaded = True
      End If
   End Sub

   Private Sub rbGetSubfolder_Click(sender As Object, e As RoutedEventArgs) Handles rbGetSubfolder.Click
      Try
         ' With no data context the click is ignored; any exception, including a failed cast, goes
         ' to DebugNotify instead of escaping the handler.
         If DataContext Is Nothing Then Return
         CType(DataContext, DesktopRuleItem).BrowseForSubdirs()
      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me, "", "")
      End Try
   End Sub
End Class
End Namespace
