' Themes this WPF control once, on its first Loaded event.
Imports System.Windows

Namespace SyncDesktop
Public Class RuleFileMasksControl
   Private m_ControlLoaded As Boolean = False

   Public Sub New()
      ' This call is required by the Windows Form Designer.
      InitializeComponent()
   End Sub

   Private Sub RuleFileMasksControl_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

      ' WPF may raise Loaded repeatedly, so the flag limits theming to once.
      If Not m_ControlLoaded Then
         g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)

         m_ControlLoaded = True
      End If
   End Sub
End Class
End Namespace
