' Dialog window for picking days of the week: on load it applies the shared theme and icon, and it
' offers commands that check or invert the seven day checkboxes. Save and Cancel close it with a
' true or false dialog result for the caller to read.
Imports System.Windows
Imports System.Windows.Input
Imports GalbeTec

Namespace SyncDesktop
Public Class MonitorIntervalWindow
    Private Sub MonitorIntervalWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        g_WPFThemes.SetControlToTheme(Me)
        g_WPFThemes.SetPanelToTheme(panelPage)
        g_WPFThemes.SetPanelToTheme(panelDaysOfWeek)
        Me.Icon = g_MainIcon

    End Sub

    Private Sub Save_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' Setting DialogResult on a window opened with ShowDialog closes it, and ShowDialog
        ' returns this value.
        Me.DialogResult = True
    End Sub

    Private Sub Cancel_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Me.DialogResult = False
    End Sub

    Private Sub SelectAll_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            cbSunday.IsChecked = True
            cbMonday.IsChecked = True
            cbTuesday.IsChecked = True
            cbWednesday.IsChecked = True
            cbThursday.IsChecked = True
            cbFriday.IsChecked = True
            cbSaturday.IsChecked = True

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)

        End Try

    End Sub

    Private Sub InvertAll_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' Not on a nullable Boolean keeps Nothing as Nothing, so an indeterminate box stays
        ' indeterminate and only checked and unchecked boxes swap.
        cbSunday.IsChecked = Not cbSunday.IsChecked
        cbMonday.IsChecked = Not cbMonday.IsChecked
        cbTuesday.IsChecked = Not cbTuesday.IsChecked
        cbWednesday.IsChecked = Not cbWednesday.IsChecked
        cbThursday.IsChecked = Not cbThursday.IsChecked
        cbFriday.IsChecked = Not cbFriday.IsChecked
        cbSaturday.IsChecked = Not cbSaturday.IsChecked

    End Sub

    Private Sub CmdHelp_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        cSyncCommon.DisplayHelpTopic("1")

    End Sub


    ''' <summary>
    ''' SizeChanged also fires on the first layout, so the screen fit is checked from the start and
    ''' after every resize.
    ''' </summary>
    Private Sub MonitorIntervalWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        WPFScreen.FitOntoScreen(Me, e)
    End Sub
End Class
End Namespace
