' A modal WPF dialog lets the user start or stop a trace on a status server by filling in the
' trace request carried inside a caller-supplied command. ShowForm stores the server and command,
' then blocks in ShowDialog. While the dialog is open, each button handler turns the four category
' checkboxes into one combined flag value, sends the command asynchronously, reports either the
' returned error or success, and closes the window. During the send, the window is disabled and
' shows a wait cursor, and both are restored in Finally.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports SelriTo
Imports SPIComServiceSetLib
Imports QuaroTo
Imports LandaRia
Imports ElvaVo.MELRADEXEnums
Imports ZendaTec
Imports GalbeTec
Public Class TraceOptions
    Const ModuleName As String = "TraceOptions"

#Region " Properties "

    ''' <summary>
    ''' Set only by ShowForm. Both button handlers dereference these fields without a check, so the
    ''' dialog must be opened through ShowForm and not by calling ShowDialog directly.
    ''' </summary>
    Private m_StatusServer As ComServiceItem
    Private m_Command As CommandRequest
#End Region

    Friend Sub ShowForm(ByVal StatusServer As ComServiceItem, ByVal Command As CommandRequest)

        Const ThisMethod As String = "ShowForm"
        Dim Cookie As Integer

        Try
            ' The cookie returned here is handed back to MELRADEXExit in Finally, so every enter
            ' is paired with an exit even when an exception is thrown.
            Cookie = cSPI.MELRADEXEnter(ModuleName & "." & ThisMethod)
            '-------------------------------------------------------------

            m_StatusServer = StatusServer
            m_Command = Command

            ' ShowDialog blocks until Close is called by a handler or the user closes the window,
            ' and the button handlers run while it waits.
            ShowDialog()
            '-------------------------------------------------------------
        Catch ex As MELRADEXException
            g_WPFThemes.DisplayAlert(MELRADEXException.MELRADEX_ExceptionMessage(ex), Me)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(Cookie)
        End Try
    End Sub

    Private Sub TraceOptions_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Const ThisMethod As String = "TraceOptions_Loaded"
        Dim Cookie As Integer

        Try
            Cookie = cSPI.MELRADEXEnter(ModuleName & "." & ThisMethod)
            '-------------------------------------------------------------

            g_WPFThemes.SetWindowToTheme(Me)
            g_WPFThemes.SetPanelToTheme(panelOptions)

            '-------------------------------------------------------------
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(Cookie)
        End Try
    End Sub

    Private Sub TraceOptions_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles MyBase.SizeChanged
        WPFScreen.FitOntoScreen(Me, e)
    End Sub

    Private Async Sub btnStartTrace_Click(sender As Object, e As RoutedEventArgs) Handles btnStartTrace.Click
        Const ThisMethod As String = "btnStartTrace_Click"
        Dim Cookie As Integer

        Try
            Cookie = cSPI.MELRADEXEnter(ModuleName & "." & ThisMethod)
            '-------------------------------------------------------------

            IsEnabled = False
            Cursor = Cursors.Wait

            With m_Command.RequestTrace
                ' Reset to None before OR-ing because the same command object may be reused.
                ' Without the reset, flags from an earlier attempt would carry into this one.
                .LogDetailLevel = LogDetailLevels.None

                ' IsChecked is a nullable Boolean, so comparing to True treats an indeterminate
                ' checkbox as unchecked.
                If (chkTraceWrap.IsChecked = True) Then
                    .RequestType = RequestTrace.RequestTypes.StartWrapTrace
                Else
                    .RequestType = RequestTrace.RequestTypes.StartTrace
                End If

                ' Each checked box adds one flag. For example, ticking Job and IO gives Job Or IO,
                ' and Journal and Memory stay clear.
                If (chkTraceJob.IsChecked = True) Then .LogDetailLevel = .LogDetailLevel Or LogDetailLevels.Job
                If (chkTraceIO.IsChecked = True) Then .LogDetailLevel = .LogDetailLevel Or LogDetailLevels.IO
                If (chkTraceJrnl.IsChecked = True) Then .LogDetailLevel = .LogDetailLevel Or LogDetailLevels.Journal
                If (chkTraceMemory.IsChecked = True) Then .LogDetailLevel = .LogDetailLevel Or LogDetailLevels.Memory

                ' With no category chosen, nothing is sent and the dialog stays open. Exit Sub
                ' still runs Finally, which re-enables the window.
                If .LogDetailLevel = LogDetailLevels.None Then
                    g_WPFThemes.DisplayAlert(SPI_Msg(5544), Me)
                    Exit Sub
                End If
            End With

            ' A non-null ExData after the await marks a failed send. Its Message is shown below
            ' the failure text.
            Await m_StatusServer.StatusSendCommandAsync(m_Command)

            If m_Command.ExData IsNot Nothing Then
                With m_Command.ExData
                    g_WPFThemes.DisplayAlert(SPI_Msg(5545) & vbCrLf & .Message, Me)
                End With

            Else
                g_WPFThemes.DisplayAlert(SPI_Msg(5546), Me)
            End If
            ' Closing here ends the ShowDialog call in ShowForm. The error path also closes, so a
            ' failed request is not retried from this dialog.
            Close()
            '-------------------------------------------------------------
        Catch ex As MELRADEXException
            g_WPFThemes.DisplayAlert(MELRADEXException.MELRADEX_ExceptionMessage(ex), Me)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            IsEnabled = True
            Cursor = Cursors.Arrow
            cSPI.MELRADEXExit(Cookie)
        End Try
    End Sub

    Private Async Sub btnStopTrace_Click(sender As Object, e As RoutedEventArgs) Handles btnStopTrace.Click
        Const ThisMethod As String = "btnStopTrace_Click"
        Dim Cookie As Integer

        Try
            Cookie = cSPI.MELRADEXEnter(ModuleName & "." & ThisMethod)
            '-------------------------------------------------------------

            IsEnabled = False
            Cursor = Cursors.Wait

            With m_Command.RequestTrace
                .LogDetailLevel = LogDetailLevels.None
                ' Stopping has no wrap variant, but it carries the same category flags as the
                ' start request.
                .RequestType = RequestTrace.RequestTypes.StopTrace

                If (chkTraceJob.IsChecked = True) Then .LogDetailLevel = .LogDetailLevel Or LogDetailLevels.Job
                If (chkTraceIO.IsChecked = True) Then .LogDetailLevel = .LogDetailLevel Or LogDetailLevels.IO
                If (chkTraceJrnl.IsChecked = True) Then .LogDetailLevel = .LogDetailLevel Or LogDetailLevels.Journal
                If (chkTraceMemory.IsChecked = True) Then .LogDetailLevel = .LogDetailLevel Or LogDetailLevels.Memory

                ' Uses the same empty-selection rule as starting, with its own alert message.
                If .LogDetailLevel = LogDetailLevels.None Then
                    g_WPFThemes.DisplayAlert(SPI_Msg(5547), Me)
                    Exit Sub
                End If
            End With

            Await m_StatusServer.StatusSendCommandAsync(m_Command)

            If m_Command.ExData IsNot Nothing Then
                With m_Command.ExData
                    g_WPFThemes.DisplayAlert(SPI_Msg(5548) & vbCrLf & .Message, Me)
                End With

            Else
                g_WPFThemes.DisplayAlert(SPI_Msg(5549), Me)
            End If
            Close()
            '-------------------------------------------------------------
        Catch ex As MELRADEXException
            g_WPFThemes.DisplayAlert(MELRADEXException.MELRADEX_ExceptionMessage(ex), Me)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            ' Runs on success, on error and on the early exit, so the window never stays disabled
            ' with a wait cursor.
            IsEnabled = True
            Cursor = Cursors.Arrow
            cSPI.MELRADEXExit(Cookie)
        End Try
    End Sub
End Class
