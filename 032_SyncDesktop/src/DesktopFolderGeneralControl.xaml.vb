' Applies the shared theme to this control once, on its first Loaded event, with a flag so that
' later Loaded events skip it.
Option Strict On
Option Explicit On


Namespace SyncDesktop
Public Class DesktopFolderGeneralControl

    Private m_ControlLoaded As Boolean = False

    Private Sub DesktopFolderGeneralControl_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If Not m_ControlLoaded Then
            g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
            m_ControlLoaded = True
        End If
    End Sub

End Class
End Namespace
