' Lets the user export the stored license text, read from the Licenses row whose Serial is "TL",
' into a file named SPIActivationRequest.lic in a chosen folder. DisplayExport shows the window
' modally over its parent. Browse fills the path box from a folder picker, and Export checks that
' path before handing it to a BackgroundWorker. DoWork reads the database and writes the file off
' the UI thread, reporting success through e.Result. RunWorkerCompleted then alerts the user and
' closes the dialog by setting DialogResult, and the busy indicator stays on from the Export click
' until then.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports SyncLicenseLib.SyncLicense
Imports WelreRix.EntityHelper

Public Class ExportActivationForm

    Private Const ModuleName As String = "ExportActivationForm"

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below attach DoWork and RunWorkerCompleted;
    ''' Export_Click assigns a fresh worker on each click whose path passes the checks.
    ''' </summary>
    Private WithEvents m_ExportBackgroundTask As BackgroundWorker
    Private m_cSyncLicense As SyncLicense

    Public Sub DisplayExport(ParentForm As Window, clsSyncLicense As SyncLicense)

        Const ThisMethod As String = "DisplayExport"

        Dim Context As Integer

        Try

            ' The context returned here goes to MELRADEXExit in Finally, so every entry is paired
            ' with an exit even when ShowDialog throws.
            Context = cSPI.MELRADEXEnter(ModuleName & "." & ThisMethod, LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal)

            m_cSyncLicense = clsSyncLicense

            Me.Owner = ParentForm
            ' Blocks until DialogResult is set by Cancel or by the worker's completion handler,
            ' either of which closes the window.
            Me.ShowDialog()

        Catch ex As Exception

            g_WPFThemes.DebugNotify(ex, Me, "", "")

        Finally

            cSPI.MELRADEXExit(Context)

        End Try

    End Sub
    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)

        DialogResult = False

    End Sub

    Private Sub Export_Click(sender As Object, e As RoutedEventArgs)

        Const ThisMethod As String = "cmdExport_Click"

        Dim Context As Integer

        Try

            Context = cSPI.MELRADEXEnter(ModuleName & "." & ThisMethod, LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal)

            ' Turned on before the path checks, so each early return below must turn it off again;
            ' on success it stays on until RunWorkerCompleted clears it.
            BusyIndicator.IsBusy = True

            txtPath.Text = Trim(txtPath.Text)
            If Len(txtPath.Text) = 0 Then
                BusyIndicator.IsBusy = False
                g_WPFThemes.DisplayAlert(SPI_Msg(4156), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                txtPath.Focus()
                Return
            End If
            ' DoWork appends the file name straight onto this text, so the path needs its trailing
            ' backslash before it is checked and passed on.
            txtPath.Text = cSPI.MELRADEX_BackslashAtEnd(txtPath.Text, "\")
            If Not IO.Directory.Exists(txtPath.Text) Then
                BusyIndicator.IsBusy = False
                g_WPFThemes.DisplayAlert(SPI_Msg(4157), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                txtPath.Focus()
                Return
            End If
            m_ExportBackgroundTask = New BackgroundWorker
            m_ExportBackgroundTask.RunWorkerAsync(txtPath.Text)

        Catch ex As Exception

            g_WPFThemes.DebugNotify(ex, Me, "", "")
            DialogResult = False

        Finally

            cSPI.MELRADEXExit(Context)

        End Try

    End Sub
    Private Sub Browse_Click(sender As Object, e As RoutedEventArgs)

        Try

            Dim fbd As New System.Windows.Forms.FolderBrowserDialog()
            With fbd
                .Description = SPI_Msg(4155)
                txtPath.Text = Trim(txtPath.Text)
                .SelectedPath = txtPath.Text
                .ShowNewFolderButton = True
                If .ShowDialog() = Windows.Forms.DialogResult.OK Then txtPath.Text = .SelectedPath
            End With
            fbd.Dispose()
            fbd = Nothing

        Catch ex As Exception

            cSyncCommon.DebugNotify("", MsgBoxStyle.OkOnly, True, "", "", ex)

        End Try


    End Sub
    Private Sub m_ExportBackgroundTask_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles m_ExportBackgroundTask.DoWork    ' Runs in Another Thread

        ' Export the new license

        Try

            ' For example, an argument of D:\Out\ yields D:\Out\SPIActivationRequest.lic.
            Dim strLicPath As String = CStr(e.Argument) & "SPIActivationRequest.lic"

            Using SyncDBContext = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                Dim CurTempLicRow = ExecuteLinqQuery(Function() (From l In SyncDBContext.Licenses
                                                                 Where l.Serial = "TL"
                                                                 Select l).FirstOrDefault, "CurTempLicRow")
                ' FirstOrDefault gives Nothing when no "TL" row exists; reading License1 then
                ' throws, and the Catch turns that into a False result. WriteAllText overwrites
                ' any file already at that path.
                IO.File.WriteAllText(strLicPath, CurTempLicRow.License1)
            End Using

            e.Result = True

        Catch ex As Exception

            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            e.Result = False

        End Try

    End Sub

    Private Sub m_ExportBackgroundTask_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles m_ExportBackgroundTask.RunWorkerCompleted 'Runs in the UI Thread when the Operation Completes

        Try

            ' Error is set only when an exception escapes DoWork; since DoWork catches its own,
            ' failures normally arrive as a False Result.
            If e.Error IsNot Nothing Then
                DialogResult = False
            Else
                If e.Result Then
                    g_WPFThemes.DisplayAlert(SPI_Msg(4158) & SPI_Msg(4159) & SPI_Msg(4160), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                    DialogResult = True
                Else
                    DialogResult = False
                End If
            End If

        Catch ex As Exception

            g_WPFThemes.DebugNotify(ex, Nothing, "", "")

        Finally

            ' Clears the indicator that Export_Click left on, whichever branch ran.
            BusyIndicator.IsBusy = False

        End Try

    End Sub

    Private Sub ExportActivationForm_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        g_WPFThemes.SetWindowToTheme(Me)
        g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)

    End Sub

    Private Sub ExportActivationForm_SizeChanged(ByVal Sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged

        GalbeTec.WPFScreen.FitOntoScreen(Me, e)

    End Sub


End Class
