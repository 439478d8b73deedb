' Applies the shared theme once, on first load, to this control and to panelPage, panelDiscovery,
' panelAnnounce and panelConfigEx, with a flag that keeps the theming from being repeated.
Imports System.Windows.Controls

Namespace SyncDesktop
Public Class ListenOptionsControl
#Region " Control "

    Private m_ControlLoaded As Boolean = False

    Private Sub JobStatisticsControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

        If (Not m_ControlLoaded) Then
            g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
            g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)
            g_WPFThemes.SetPanelToTheme(panelDiscovery, Nothing, Nothing, Nothing, True, True, False)
            g_WPFThemes.SetPanelToTheme(panelAnnounce, Nothing, Nothing, Nothing, True, True, False)
            g_WPFThemes.SetPanelToTheme(panelConfigEx, Nothing, Nothing, Nothing, True, True, False)

            ' Set last, so every later Loaded event, which WPF raises each time the control
            ' re-enters the visual tree, skips the whole block.
            m_ControlLoaded = True
        End If
    End Sub

#End Region

End Class
End Namespace
