' Themes this control and its page panel on the first Loaded event only, and selects all text in
' the job name box whenever it gains focus.
Option Strict On
Option Explicit On


Namespace SyncDesktop
Public Class GeneralControl

#Region "Form Declared Controls"
#End Region

    Private m_ControlLoaded As Boolean = False

    Private Sub GeneralControl_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If Not m_ControlLoaded Then
            g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
            g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)
            m_ControlLoaded = True
        End If
    End Sub

    Private Sub txtJobName_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles txtJobName.GotFocus
        ' Selecting on focus lets typing replace the whole name.
        txtJobName.SelectAll

    End Sub
End Class

End Namespace
