' Themes the SQL schedule options control and its panelPage with the shared defaults when it first
' loads.
Option Explicit On

Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Controls
Imports SyncDesktop.Globals


Namespace SyncDesktop
Public Class ScheduleSQLOptionsControl

    Private m_ControlLoaded As Boolean = False

    Private Sub ScheduleSQLOptionsControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded


        If m_ControlLoaded = False Then
            '== Set theme and colors ==
            g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
            g_WPFThemes.SetPanelToTheme(Me.panelPage, Nothing, Nothing, Nothing, True, True, False)

            ' The flag is set only after both theme calls, so any later Loaded event skips them.
            m_ControlLoaded = True
        End If


    End Sub

End Class
End Namespace
