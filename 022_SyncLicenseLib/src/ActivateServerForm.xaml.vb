Imports System.Windows

''' <summary>
''' Modal dialog opened by the licence window's Activations button: lists the licensed, unlicensed and
''' deactivated machines of every product and hands the activation request on to ExportActivationForm.
''' </summary>
Public Class ActivateServerForm

    Private Const ModuleName As String = "ActivateServerForm"

    Private m_cSyncLicense As SyncLicense

    Public Sub DisplayActivations(ParentForm As Window, clsSyncLicense As SyncLicense)

        Dim Context As Integer

        Try
            Context = cSPI.MELRADEXEnter(ModuleName & ".DisplayActivations")
            m_cSyncLicense = clsSyncLicense
            Me.Owner = ParentForm
            txtMachines.Text = m_cSyncLicense.MachineList(LandaRia.MELRADEXBase.ProductIds.kNull, True, True, True, False)
            Me.ShowDialog()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(Context)
        End Try

    End Sub

    Private Sub ExportActivation_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim frmExport As New ExportActivationForm()
            frmExport.DisplayExport(Me, m_cSyncLicense)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
    End Sub

    Private Sub ActivateServerForm_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        g_WPFThemes.SetWindowToTheme(Me)
        g_WPFThemes.SetPanelToTheme(panelPage)
    End Sub

End Class
