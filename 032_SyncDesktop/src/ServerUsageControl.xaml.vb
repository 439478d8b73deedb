Namespace SyncDesktop
Public Class ServerUsageControl

    ' Change to match the current module.
    Const ModuleName As String = "ServerUsageControl"

    Private m_ControlLoaded As Boolean = False

    Private Sub AlertFilterControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If Not m_ControlLoaded Then
            Globals.g_WPFThemes.SetControlToTheme(Me)
            m_ControlLoaded = True
        End If
    End Sub

	Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' The grid must be themed after InitializeComponent creates it; doing it here runs once
        ' per instance, before Loaded.
        Globals.g_WPFThemes.SetRadGridviewTheme(gridUsage)

        ' Add any initialization after the InitializeComponent() call.

	End Sub

End Class
End Namespace
