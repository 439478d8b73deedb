Imports System.Windows
Imports System.Windows.Controls
Namespace SyncDesktop
Public Class ScheduleJobsControl
    Private m_ControlLoaded As Boolean = False

    Private Sub ScheduleJobsControl_Loaded(sender As Object, e As RoutedEventArgs) Handles MyClass.Loaded

        ' Theming runs only on the first Loaded, not each time the page reappears.
        If Not m_ControlLoaded Then
            g_WPFThemes.SetControlToTheme(Me)
            g_WPFThemes.SetPanelToTheme(panelPage)

            m_ControlLoaded = True
        End If

    End Sub
End Class
End Namespace
