' Modal dialog that asks how to handle a request to stop a running job, schedule or monitor, and
' returns the user's choice. GetUserResponse shapes the labels and buttons from the job's status
' row, shows the window modally, and reads the stop comment and the preserve-locks checkbox after
' it closes. The button handlers record the choice in m_GetUserResponse before closing. If the
' window closes without a cancel button, the choice stays IgnoreRequest. The text-changed handler
' keeps the cancel buttons disabled until a comment is typed.
Imports System.Windows
Imports System.Windows.Controls
Imports LandaRia.MELRADEXBase
Imports ObleRen
Imports ElvaVo.MELRADEXEnums
Imports GalbeTec

Class CancelJobDialog
    Private Const ModuleName As String = "SPICancelJob"

    ''' <summary>
    ''' Holds IgnoreRequest unless a cancel button sets it, so closing by Continue or the title bar
    ''' means no action.
    ''' </summary>
    Dim m_GetUserResponse As SyncStatusGlobals.SyncCancelChoices = SyncStatusGlobals.SyncCancelChoices.IgnoreRequest
    Dim m_UsesLocking As Boolean
    Friend Function GetUserResponse(JobsRow As JobStatusItem, ByRef StopComment As String, UsesLocking As Boolean, ByRef PreserveLocks As Boolean) As SyncStatusGlobals.SyncCancelChoices
        Dim Entered As Integer
        Try
            Entered = cSPI.MELRADEXEnter("SPICancelJob.GetUserResponse")

            Me.Icon = SyncStatusGlobals.frmEntStatus.Icon

            Me.Hide()
            ' Reset first so the caller sees False if an exception occurs before the dialog is
            ' shown.
            PreserveLocks = False
            If UsesLocking Then
                chkPreserveLocks.Visibility = Visibility.Visible
            End If

            If JobsRow.PromptForStopComment Then
                Dim Msg = JobsRow.PromptForStopMessage
                ' Adds the warning only if the supplied message does not already contain either
                ' phrase, so the text is never repeated.
                If Not (Msg.Contains("no value is entered") OrElse Msg.Contains("will not be stopped")) Then
                    Msg &= " If no value is entered, the job will not be stopped. "
                End If
                lblPrompt.Text = Msg
                panelPrompt.Visibility = Visibility.Visible
                ' A stop comment is required; both cancel buttons stay disabled until
                ' txtPrompt_TextChanged sees non-blank text.
                btnCancelStep.IsEnabled = False
                btnCancelPkg.IsEnabled = False
            End If

            If JobsRow.JobType = SyncObjectTypes.Schedule Then
                lblCancelPkg.Text = "Cancel the Schedule:" & Environment.NewLine & JobsRow.ScheduleName
                ' The step option appears only when later steps remain, e.g. StepNum 2 of NumSteps
                ' 3 shows it, but 3 of 3 does not.
                If JobsRow.StepNum < JobsRow.NumSteps Then
                    btnCancelStep.Visibility = Visibility.Visible
                    lblCancelStep.Text = "Cancel Only the Current Job:" & Environment.NewLine & JobsRow.RelationName
                End If
            ElseIf JobsRow.JobType = SyncObjectTypes.Monitor Then
                lblCancelPkg.Text = "Cancel the Monitor:" & Environment.NewLine & JobsRow.ScheduleName
            Else
                lblCancelPkg.Text = "Cancel the Job:" & Environment.NewLine & JobsRow.ScheduleName
            End If

            ' Blocks until a handler closes the window, so the results below reflect the user's
            ' final input.
            Me.ShowDialog()

            ' Read whether or not the prompt panel was shown; leading and trailing spaces are
            ' removed.
            StopComment = Trim(txtPrompt.Text)
            PreserveLocks = chkPreserveLocks.IsChecked.Value
        Catch ex As Exception
            SyncStatusGlobals.g_WPFThemes.DebugNotify(ex, Me)
        Finally
            ' Set in Finally so a choice is returned even after an exception, defaulting to
            ' IgnoreRequest.
            GetUserResponse = m_GetUserResponse
            cSPI.MELRADEXExit(Entered)
        End Try
    End Function

    Private Sub SPICancelJob_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim Entered As Integer
        Try
            Entered = cSPI.MELRADEXEnter("SPICancelJob.SPICancelJob_Loaded")
            'mimic the UnAcknowledge Dlg
            SyncStatusGlobals.g_WPFThemes.SetWindowToTheme(Me)
            SyncStatusGlobals.g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)

        Catch ex As Exception
            SyncStatusGlobals.g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(Entered)
        End Try
    End Sub

    Private Sub SPICancelJob_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        WPFScreen.FitOntoScreen(Me, e)
    End Sub

    Private Sub txtPrompt_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtPrompt.TextChanged
        ' Whitespace alone counts as empty: "   " trims to length 0 and leaves both buttons
        ' disabled.
        btnCancelPkg.IsEnabled = Len(Trim(txtPrompt.Text)) > 0
        btnCancelStep.IsEnabled = btnCancelPkg.IsEnabled
    End Sub

    Private Sub btnContinue_Click(sender As Object, e As RoutedEventArgs) Handles btnContinue.Click
        ' Closes without changing m_GetUserResponse, so the caller receives IgnoreRequest.
        Me.Close()
    End Sub

    Private Sub btnCancelPkg_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelPkg.Click
        Dim Entered As Integer
        Try
            Entered = cSPI.MELRADEXEnter("SPICancelJob." + System.Reflection.MethodBase.GetCurrentMethod.Name)

            ' Cancels the whole schedule, monitor or job named in lblCancelPkg.
            m_GetUserResponse = SyncStatusGlobals.SyncCancelChoices.CancelSkipJob
            Me.Close()

        Catch ex As Exception
            SyncStatusGlobals.g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(Entered)
        End Try
    End Sub

    Private Sub btnCancelStep_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelStep.Click
        Dim Entered As Integer
        Try
            Entered = cSPI.MELRADEXEnter("SPICancelJob." + System.Reflection.MethodBase.GetCurrentMethod.Name)

            ' Cancels only the current job of a schedule; this button is visible only when later
            ' steps remain.
            m_GetUserResponse = SyncStatusGlobals.SyncCancelChoices.CancelSkipStep
            Me.Close()

        Catch ex As Exception
            SyncStatusGlobals.g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(Entered)
        End Try
    End Sub
End Class
