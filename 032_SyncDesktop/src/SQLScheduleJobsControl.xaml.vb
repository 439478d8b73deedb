' Themes this control and its panelPage through g_WPFThemes, once, on the first Loaded event.
Imports System.Windows
Imports LandaRia

Namespace SyncDesktop
Public Class SQLScheduleJobsControl1
    Private m_ControlLoaded As Boolean = False
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    Private Sub SQLScheduleJobsControl1_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Loaded can fire again when the control is re-added to the visual tree, so this flag
        ' limits theming to a single pass.
        If (Not m_ControlLoaded) Then
            g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
            g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)
            m_ControlLoaded = True
        End If
    End Sub
End Class

End Namespace
