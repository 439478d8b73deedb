' Themes this control once on its first Loaded event and passes its button clicks (create or
' delete an SMTP profile, set server credentials) to the AlertOptions object in its DataContext.
' Each handler does nothing when the DataContext is Nothing. Errors are reported through
' g_WPFThemes.DebugNotify and are not raised.
Imports System.Windows
Imports Telerik.Windows.Controls

Namespace SyncDesktop
Public Class GlobalOptionsSmtpProfileControl
    ''' <summary>
    ''' This flag stops the theming from running again when WPF raises Loaded more than once.
    ''' </summary>
    Private m_ControlLoaded As Boolean = False

    Private Sub GlobalOptionsSmtpProfileControl_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Try
            If (Not m_ControlLoaded) Then
                'SetContainerToTheme
                g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
                g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)

                ' The flag is set only after theming succeeds, so an exception leaves it False and
                ' allows a retry on the next load.
                m_ControlLoaded = True
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try
    End Sub

    Private Sub AddDefinition_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' CType throws if the DataContext is not an AlertOptions, and the Catch below reports
            ' that error.
            If Me.DataContext Is Nothing Then Exit Sub

            CType(Me.DataContext, AlertOptions).CreateSMTPProfile()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try
    End Sub

    Private Sub RemoveDefinition_Click(sender As Object, e As RoutedEventArgs)
        Try
            If Me.DataContext Is Nothing Then Exit Sub

            CType(Me.DataContext, AlertOptions).DeleteSMTPProfile()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try
    End Sub

    Private Sub cmdSMTPServerCredentials_Click(sender As Object, e As RoutedEventArgs) Handles cmdSMTPServerCredentials.Click
        Try
            If Me.DataContext Is Nothing Then Exit Sub

            ' This button has a Handles clause, unlike the add and remove handlers, and it uses
            ' the same guard and the same error reporting.
            CType(Me.DataContext, AlertOptions).SetSMTPServerCredentials()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try
    End Sub

End Class
End Namespace
