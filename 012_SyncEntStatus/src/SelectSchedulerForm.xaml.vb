' Modal picker for choosing the machine a job should run on when it is configured for more than
' one. The caller passes the candidate servers to SelectServer, which fills the combo box sorted
' by display name and blocks in ShowDialog. The Start button stores the chosen item and closes the
' form. SelectServer then returns that item, or Nothing if the form was closed any other way.
Imports System.Collections.Generic
Imports System.Data
Imports System.Windows
Imports SPIComServiceSetLib
Imports ElvaVo
Imports LandaRia
Imports SPICommonSource
Imports SPIStdBaseWLib
Imports GalbeTec
Imports SyncCommonLib
Imports ObleRen
Imports SyncSQLDBLib
Imports System.Windows.Threading
Imports System.Linq


Public Class SelectSchedulerForm
#Region "Locals"
    Const ModuleName As String = "SelectSchedulerForm"
    Private m_SelectedServer As ComServiceItem
#End Region

#Region "Events Procs"
    Private Sub SelectSchedulerForm_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim EnterID As Integer

        Try
            EnterID = cSPI.MELRADEXEnter("SelectSchedulerForm.SelectSchedulerForm_Loaded", MELRADEXBase.EnterExitTraceLevels.Normal)
            g_WPFThemes.SetWindowToTheme(Me)
            ' Runs when the dialog shows, after SelectServer has bound the sorted list, so the
            ' first server by display name is preselected.
            comboComputerList.SelectedIndex = 0
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.MELRADEXExit(EnterID)
        End Try

    End Sub

    Public Function SelectServer(ByVal Servers As List(Of ComServiceItem), MonName As String) As ComServiceItem
        Dim EnterID As Integer

        Try
            EnterID = cSPI.MELRADEXEnter("SelectSchedulerForm.SelectServer", MELRADEXBase.EnterExitTraceLevels.Normal)
            txtComments.Text = String.Format("Job {0} is configured to start on more than one machine. Please select the machine where you want this job to run.", MonName)
            Dim comboList As List(Of ComServiceItem) = Servers.OrderBy(Function(s) s.DisplayName(False)).Select(Function(s) s).ToList
            comboComputerList.ItemsSource = comboList
            ShowDialog()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            ' Assigned in Finally so a result is returned even after a caught exception; it stays
            ' Nothing unless the Start button stored a selection.
            SelectServer = m_SelectedServer
            cSPI.MELRADEXExit(EnterID)
        End Try
    End Function

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Dim EnterID As Integer

        Try
            EnterID = cSPI.MELRADEXEnter("SelectSchedulerForm.btnCancel_Click", MELRADEXBase.EnterExitTraceLevels.Normal)
            ' Closing here leaves m_SelectedServer as Nothing, which the caller receives as a
            ' cancel.
            Close()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.MELRADEXExit(EnterID)
        End Try
    End Sub

    Private Sub btnStartJob_Click(sender As Object, e As RoutedEventArgs) Handles btnStartJob.Click
        Dim EnterID As Integer

        Try
            EnterID = cSPI.MELRADEXEnter("SelectSchedulerForm.btnStartJob_Click", MELRADEXBase.EnterExitTraceLevels.Normal)
            ' With nothing selected, the alert is shown and the dialog stays open for another
            ' choice.
            If comboComputerList.SelectedIndex < 0 Then
                g_WPFThemes.DisplayAlert("You must select the machine to run your job. ", Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Exit Sub
            End If
            m_SelectedServer = CType(comboComputerList.SelectedItem, Global.SPIComServiceSetLib.ComServiceItem)
            Close()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.MELRADEXExit(EnterID)
        End Try
    End Sub

    Private Sub SelectSchedulerForm_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        WPFScreen.FitOntoScreen(Me, e)
    End Sub
#End Region

End Class
