Imports System.Windows

Namespace SyncDesktop
Public Class MonitorGeneralControl
    Private m_ControlLoaded As Boolean = False


    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub MonitorGeneralControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If m_ControlLoaded = False Then
            g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
            g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)

            ' This runs after theming, so whatever background the theme set is cleared and the
            ' parent shows through.
            Me.Background = Nothing

            m_ControlLoaded = True
        End If
    End Sub

End Class
End Namespace
