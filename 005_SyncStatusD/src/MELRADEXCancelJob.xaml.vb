' A modal WPF dialog that asks the user how to stop the running sync job. GetUserResponse sets up
' labels, buttons and an optional required comment from g_CurrentStatus, then blocks in
' ShowDialog. Each cancel button handler stores its choice in m_GetUserResponse and closes the
' window. When ShowDialog returns, the caller gets that choice plus the trimmed comment and the
' lock flag through ByRef parameters. The load and resize handlers theme the window and keep it on
' screen.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class CancelJobDialog
    Const ModuleName As String = "MELRADEXCancelJob"
    ''' <summary>
    ''' This value is returned when no cancel button was clicked, such as after Continue or closing
    ''' the window.
    ''' </summary>
    Dim m_GetUserResponse As SyncCancelChoices = SyncCancelChoices.IgnoreRequest

    Friend Overloads Function GetUserResponse(ByRef StopComment As String, ByRef PreserveLocks As Boolean) As SyncCancelChoices
        Dim LogWSEntered As Integer
        Try
            LogWSEntered = cSPI.MELRADEXEnter(ModuleName & ".GetUserResponse", LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal)
            Me.Hide()
            ' Reset first so the caller gets False if an exception occurs before the checkbox is
            ' read.
            PreserveLocks = False
            If g_UsesLocking Then chkPreserveLocks.Visibility = System.Windows.Visibility.Visible
            ' When bit 64 of Flags is set and a message exists, both cancel buttons start
            ' disabled. They are enabled only by txtPrompt_TextChanged once non-blank text is
            ' typed.
            If (CInt(g_CurrentStatus.Flags) And 64) <> 0 Then
                Dim s As String
                s = g_CurrentStatus.JobStatus.PromptForStopMessage
                If Len(s) > 0 Then
                    ' The check on either phrase stops the notice from being appended when the
                    ' message already states it.
                    If Not s.Contains("no value is entered") AndAlso Not s.Contains("will not be stopped") Then
                        s &= " If no value is entered, the job will not be stopped. "
                    End If
                    lblPrompt.Text = s
                    panelPrompt.Visibility = System.Windows.Visibility.Visible
                    btnCancelStep.IsEnabled = False
                    btnCancelPkg.IsEnabled = False
                End If
            End If
            If g_CurrentStatus.JobStatus.JobType = ElvaVo.MELRADEXEnums.SyncObjectTypes.sotSchedule Then
                lblCancelPkg.Text = "Cancel the Schedule:" & Environment.NewLine & g_CurrentStatus.JobStatus.JobName
                ' Cancelling just the current step is offered only before the last step. For
                ' example, CurStep 2 of NumSteps 3 shows the button, while CurStep 3 of 3 leaves
                ' it hidden.
                If g_CurrentStatus.JobStatus.CurStep < g_CurrentStatus.JobStatus.NumSteps Then
                    btnCancelStep.Visibility = System.Windows.Visibility.Visible
                    lblCancelStep.Text = "Cancel Only the Current Job:" & Environment.NewLine & g_CurrentStatus.JobStatus.RelationName
                End If
            ElseIf g_CurrentStatus.JobStatus.JobType = ElvaVo.MELRADEXEnums.SyncObjectTypes.sotMonitor Then
                lblCancelPkg.Text = "Cancel the Monitor:" & Environment.NewLine & g_CurrentStatus.JobStatus.JobName
            Else
                lblCancelPkg.Text = "Cancel the Job:" & Environment.NewLine & g_CurrentStatus.JobStatus.JobName
            End If
            ' Blocks until a click handler or the user closes the window, so the reads below see
            ' the final input.
            Me.ShowDialog()
            'do all your processing in the click button
            StopComment = (Trim(txtPrompt.Text))
            PreserveLocks = chkPreserveLocks.IsChecked.Value

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            ' Placed in Finally so the stored choice is returned even when an exception was caught
            ' above.
            GetUserResponse = m_GetUserResponse
            cSPI.MELRADEXExit(LogWSEntered)
        End Try
    End Function

    Private Sub MELRADEXCancelJob_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim LogWSEntered As Integer
        Try
            LogWSEntered = cSPI.MELRADEXEnter(ModuleName & ".MELRADEXCancelJob_Loaded", LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal)
            g_WPFThemes.SetWindowToTheme(Me)
            g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)
            Me.Icon = g_frmStatus.Icon
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.MELRADEXExit(LogWSEntered)
        End Try
    End Sub

    Private Sub MELRADEXCancelJob_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        GalbeTec.WPFScreen.FitOntoScreen(Me, e)
    End Sub

    Private Sub txtPrompt_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtPrompt.TextChanged
        ' Text that is empty or only spaces keeps both buttons disabled. Both buttons always share
        ' one state.
        btnCancelPkg.IsEnabled = Len(Trim(txtPrompt.Text)) > 0
        btnCancelStep.IsEnabled = btnCancelPkg.IsEnabled
    End Sub

    Private Sub btnContinue_Click(sender As Object, e As RoutedEventArgs) Handles btnContinue.Click
        ' Leaves m_GetUserResponse unchanged, so the caller normally receives IgnoreRequest.
        Me.Close()

    End Sub

    Private Sub btnCancelPkg_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelPkg.Click
        Dim LogWSEntered As Integer
        Try
            LogWSEntered = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name, LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal)
            'do all your processing in the click button
            m_GetUserResponse = SyncCancelChoices.CancelSkipJob
            ' The choice is stored before Close so GetUserResponse reads it once ShowDialog
            ' returns.
            Me.Close()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.MELRADEXExit(LogWSEntered)
        End Try
    End Sub

    Private Sub btnCancelStep_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelStep.Click
        Dim LogWSEntered As Integer
        Try
            LogWSEntered = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name, LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal)
            'do all your processing in the click button
            m_GetUserResponse = SyncCancelChoices.CancelSkipStep
            ' The same pattern as the package button, but it returns CancelSkipStep.
            Me.Close()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.MELRADEXExit(LogWSEntered)
        End Try
    End Sub
End Class
