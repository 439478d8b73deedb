' Hosts the job performance panel and themes the control and its panelPage once, on the first
' Loaded event, with m_ControlLoaded as the guard.
Imports System.Windows

Namespace SyncDesktop
Public Class JobPerformanceControl
    Private m_ControlLoaded As Boolean = False

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    Private Sub JobPerformanceControl_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If Not m_ControlLoaded Then
            g_WPFThemes.SetControlToTheme(Me)
            g_WPFThemes.SetPanelToTheme(panelPage)
            m_ControlLoaded = True
        End If
    End Sub
End Class
End Namespace
