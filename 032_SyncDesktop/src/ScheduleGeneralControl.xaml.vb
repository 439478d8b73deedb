' Themes the control and its page panel on first load, then clears the control's own background.
Imports System.Windows
Imports System.Windows.Controls

Namespace SyncDesktop
Public Class ScheduleGeneralControl
    Private m_ControlLoaded As Boolean = False

    Private Sub ScheduleGeneralControl_Loaded(sender As Object, e As RoutedEventArgs) Handles MyClass.Loaded

        ' Loaded can fire again each time the control re-enters the visual tree, so the flag
        ' limits theming to once.
        If Not m_ControlLoaded Then
            g_WPFThemes.SetControlToTheme(Me)
            g_WPFThemes.SetPanelToTheme(panelPage)
            Me.Background = Nothing

            m_ControlLoaded = True
        End If

    End Sub
End Class
End Namespace
