' Code-behind for a WPF user control that applies the shared theme to itself and to its panelPage
' and panelOptions panels. Theming happens only on the control's first Loaded event.
Imports System.Windows
Imports Telerik.Windows.Controls

Namespace SyncDesktop
Public Class MigrateOptionsControl
    Private m_ControlLoaded As Boolean = False


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub MigrateOptionsControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Loaded can fire again whenever the control re-enters the visual tree, so this flag
        ' limits theming to the first time.
        If m_ControlLoaded = False Then
            g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
            g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)
            g_WPFThemes.SetPanelToTheme(panelOptions, Nothing, Nothing, Nothing, True, True, False)

            m_ControlLoaded = True
        End If
    End Sub
End Class
End Namespace
