' Themes this control on its first Loaded event only, because the flag keeps later Loaded events,
' raised on each re-entry into the visual tree, from repeating it.
Namespace SyncDesktop
Public Class RuleFolderAttributesControl
#Region " Control "

    Private m_ControlLoaded As Boolean = False

    Private Sub RuleFolderAttributesControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

        If (Not m_ControlLoaded) Then
            g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)

            m_ControlLoaded = True
        End If

    End Sub

#End Region

End Class
End Namespace
