' Themes this control and its page panel once, on first load; an exception raised while theming
' goes to the theme helper's notifier rather than escaping the Loaded handler.
Option Strict On
Option Explicit On


Namespace SyncDesktop
Public Class GlobalOptionsAlertDefaultControl

#Region "Form Declared Controls"
#End Region

    Private m_ControlLoaded As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub GlobalOptionsAlertDefaulControl_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Try
            If Not m_ControlLoaded Then
                g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
                g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)
                ' Set only after both calls succeed, so a load that throws is retried on the next
                ' Loaded event.
                m_ControlLoaded = True
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")

        End Try
    End Sub

End Class
End Namespace
