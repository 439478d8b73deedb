Namespace SyncDesktop
Public Class ServerThrottleControl

   Private m_ControlLoaded As Boolean = False

   Private Sub ServerThrottlingControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
      ' Loaded can fire repeatedly as the panel re-enters the visual tree; theme only once.
      If Not m_ControlLoaded Then
         Globals.g_WPFThemes.SetControlToTheme(Me)
         m_ControlLoaded = True
      End If
   End Sub


	Public Sub New()

		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
	End Sub

End Class
End Namespace
