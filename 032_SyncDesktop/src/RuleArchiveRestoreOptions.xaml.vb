' Themes the restore-options control on its first Loaded event; m_ControlLoaded makes later Loaded
' events return without theming it again.
Imports SyncDesktop.Globals

Namespace SyncDesktop
Partial Public Class RuleArchiveRestoreOptions

#Region "Declarations"

    Dim m_ControlLoaded As Boolean = False

#End Region

#Region "Page Events"

    Private Sub RuleArchiveRestoreOptions_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded

        If m_ControlLoaded = True Then Exit Sub
        g_WPFThemes.SetControlToTheme(Me)

        m_ControlLoaded = True

    End Sub

#End Region

End Class

End Namespace
