' Lets the user move jobs between an available list and a scheduled list by double-click, acting
' on the DesktopScheduleItem bound as DataContext. Theming runs once, on first load. Each handler
' checks both the DataContext type and the selected item's type before casting, so a click with
' nothing selected or before binding does nothing. Exceptions go to DebugNotify instead of
' propagating.
Imports System.Windows
Imports System.Windows.Controls
Namespace SyncDesktop
Public Class ScheduleJobsControl
    Private m_ControlLoaded As Boolean = False

    Private Sub ScheduleJobsControl_Loaded(sender As Object, e As RoutedEventArgs) Handles MyClass.Loaded

        If Not m_ControlLoaded Then
            g_WPFThemes.SetControlToTheme(Me)
            g_WPFThemes.SetPanelToTheme(panelPage)

            m_ControlLoaded = True
        End If

    End Sub

    ''' <summary>
    ''' A double-click on an available job adds it to the schedule, one on a scheduled job takes it
    ''' out; both wait for the schedule's ApplyUpdates.
    ''' </summary>
    Private Sub rlbAvailableJobs_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Try
            If TypeOf DataContext Is DesktopScheduleItem AndAlso TypeOf rlbAvailableJobs.SelectedItem Is DesktopJobItem Then
                DirectCast(DataContext, DesktopScheduleItem).AddNewJob(DirectCast(rlbAvailableJobs.SelectedItem, DesktopJobItem))
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try
    End Sub

    Private Sub rlbSelectedJobs_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Try
            ' Scheduled entries are JobDefinitionItem rather than DesktopJobItem, so this type
            ' check differs from the add handler's.
            If TypeOf DataContext Is DesktopScheduleItem AndAlso TypeOf rlbSelectedJobs.SelectedItem Is JobDefinitionItem Then
                DirectCast(DataContext, DesktopScheduleItem).DeleteJob(DirectCast(rlbSelectedJobs.SelectedItem, JobDefinitionItem), False)
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try
    End Sub
End Class
End Namespace
