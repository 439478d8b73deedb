#Region "Imports"

Imports System.ComponentModel
Imports LandaRia.MELRADEXBase
Imports GalbeTec.WPFScreen

#End Region

Namespace SyncDesktop
''' <summary>
''' Interaction logic for OptionsWindow.xaml
''' </summary>
Public Class OptionsWindow

#Region "Class variables and constants"

    Private Const ModuleName As String = "OptionsWindow"
    Private Sub CmdHelp_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Globals.cSyncCommon.DisplayHelpTopic(g_HelpTopicId)
    End Sub

    ''' <summary>
    ''' Ensures a tab is selected whenever the window is activated.
    ''' </summary>
    ''' <param name="sender">Window that was activated</param>
    ''' <param name="e">Event arguments</param>
    Private Sub OptionsWindow_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' SelectedIndex -1 means no tab is selected, so the first tab is selected instead.
        If TheGlobalOptionsControl.TabControl.SelectedIndex = -1 Then TheGlobalOptionsControl.TabControl.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Handles resize event (top most level)
    ''' </summary>
    ''' <param name="sender">Window that is being resized</param>
    ''' <param name="e">Event arguments</param>
    Private Sub OptionsWindow_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        ' The window is refitted to the screen on every resize as well as on load.
        FitOntoScreen(Me, e)
    End Sub

#End Region

#Region "Private methods"

    ''' <summary>
    ''' Ensures window size and position is right for the user's screen.
    ''' </summary>
    Private Sub OptionsWindow_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Dim saveTrace As Integer

        Try
            saveTrace = cSPI.MELRADEXEnter("OptionsWindow.OptionsWindow_Loaded", EnterExitTraceLevels.Entry_Exit)
            Icon = g_MainWindow.Icon
            g_WPFThemes.SetWindowToTheme(Me)
            ' The control edits the main window's shared options object and not a copy made here.
            TheGlobalOptionsControl.DataContext = g_MainWindow.GlobalOptionsObj
            FitOntoScreen(Me)

        Catch ex As Exception
            SPI_AssertNotify(ex)
        Finally
            cSPI.MELRADEXExit(saveTrace) 'Always runs even when exception thrown in try block
        End Try

    End Sub

    ''' <summary>
    ''' Handles user canceling the options window (possible pending changes in options to handle).
    ''' </summary>
    ''' <param name="sender">Window that is being closed.</param>
    ''' <param name="e">EventArguments.</param>
    Private Sub OptionsWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Dim saveTrace As Integer

        Try
            saveTrace = cSPI.MELRADEXEnter("OptionsWindow.OptionsWindow_Closing", EnterExitTraceLevels.Entry_Exit)

            ' The Apply button's DataContext is the item being edited. When it is Nothing there is
            ' nothing to check and the close goes ahead.
            If TheGlobalOptionsControl.cmdApply.DataContext IsNot Nothing Then
                Dim ToUpdate As TreeObjectItem = CType(TheGlobalOptionsControl.cmdApply.DataContext, TreeObjectItem)
                If ToUpdate.HasChanges Then
                    ' Confirming discards the pending edits. Declining cancels the close and keeps
                    ' the edits open.
                    If g_WPFThemes.DisplayConfirm(SPI_Msg(6631)) Then
                        ToUpdate.CancelUpdates()
                    Else
                        e.Cancel = True
                    End If
                End If
            End If

        Catch ex As Exception
            ' An error is reported and the close is not cancelled, unless Cancel was already set
            ' before the error.
            SPI_AssertNotify(ex)
        Finally
            cSPI.MELRADEXExit(saveTrace) 'Always runs even when exception thrown in try block
        End Try

    End Sub

#End Region

End Class
End Namespace
