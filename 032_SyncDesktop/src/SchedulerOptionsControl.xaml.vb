' Themes the control, panelPage and panelSchedMissed the first time the control loads, and skips
' this on every later load.
Imports LandaRia
Imports SyncCommonLib
Imports System.Windows.Controls

Namespace SyncDesktop
Public Class SchedulerOptionsControl
    Private Const ModuleName As String = "SchedulerOptionsControl"


    Private m_ControlLoaded As Boolean = False

    Private Sub SchedulerOptionsControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        If (Not m_ControlLoaded) Then

            g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
            g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)
            g_WPFThemes.SetPanelToTheme(panelSchedMissed, Nothing, Nothing, Nothing, True, True, False)

            ' Set only after both panels are themed, so later Loaded events, raised when WPF
            ' re-attaches the control to the visual tree, skip the theming.
            m_ControlLoaded = True
        End If

    End Sub

End Class
End Namespace
