' Themes the schedule frequencies panel on its first Loaded event, and keeps its tree view's
' selection fixed by marking each preview selection event handled.
Option Explicit On

Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Controls
Imports SyncDesktop.Globals

Namespace SyncDesktop
Public Class ScheduleFrequenciesControl

    Private m_ControlLoaded As Boolean = False

    Private Sub ScheduleFrequenciesControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded


        If m_ControlLoaded = False Then
            '== Set theme and colors ==
            g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
            g_WPFThemes.SetPanelToTheme(Me.panelPage, Nothing, Nothing, Nothing, True, True, False)

            m_ControlLoaded = True
        End If


    End Sub

    ''' <summary>
    ''' There is no Handles clause, so this runs only where the XAML attaches it to the tree view's
    ''' preview selection event.
    ''' </summary>
    Private Sub RadTreeView_PreviewSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        e.Handled = True    'OK, We don't want the selection to change
    End Sub


End Class
End Namespace
