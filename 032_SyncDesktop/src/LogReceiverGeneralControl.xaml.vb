' Themes this control and panelPage on first load only, then clears the control's own background.
Namespace SyncDesktop
Public Class LogReceiverGeneralControl

#Region " Control "

    Private m_ControlLoaded As Boolean = False

    Private Sub LogReceiverGeneralControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

        If (m_ControlLoaded = False) Then

            g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
            g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)

            ' Runs after theming, so any brush the theme call left on the control is dropped and
            ' whatever lies behind it shows through.
            Me.Background = Nothing

            m_ControlLoaded = True

        End If

    End Sub

#End Region

End Class
End Namespace
