' Code-behind for a control that edits alert definitions held by an AlertOptions object bound as
' its DataContext. The add and remove buttons hand the work straight to that object, which decides
' which definition is created or deleted. The test button first saves any pending edits, then
' wraps the selected definition in a new AlertDefnItem and sends a test message from it. Theming
' runs once, on the first Loaded event.
Imports System.Windows.Controls
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports WelreRix
Imports ElvaVo

Namespace SyncDesktop
Partial Public Class GlobalOptionsAlertDefnsControl
    Inherits UserControl

    ''' <summary>
    ''' WPF can raise Loaded again each time the control re-enters the visual tree, for example on a
    ''' tab switch, so this flag keeps the theming calls from repeating.
    ''' </summary>
    Private m_ControlLoaded As Boolean = False

#Region " Control Events "

    '--------------------------------------------------------------
    Private Sub GlobalOptionsAlertUsersControl_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Try
            If Not m_ControlLoaded Then
                g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
                g_WPFThemes.SetPanelToTheme(Me.panelPage, Nothing, Nothing, Nothing, True, True, False)

                ' The flag is set only after both theming calls succeed, so if either throws, the
                ' next Loaded tries again.
                m_ControlLoaded = True
            End If
        Catch ex As Exception
            ' Errors are reported through DebugNotify rather than passed on to the caller.
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try
    End Sub

    '--------------------------------------------------------------
    Private Sub AddDefinition_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If DataContext IsNot Nothing Then
            ' The context is cast directly, so this handler assumes the DataContext is an
            ' AlertOptions.
            CType(DataContext, AlertOptions).CreateAlertDefn()
        End If
    End Sub

    '--------------------------------------------------------------
    Private Sub RemoveDefinition_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If DataContext IsNot Nothing Then
            CType(DataContext, AlertOptions).DeleteAlertDefn()
        End If
    End Sub

    '--------------------------------------------------------------
    Private Sub cmdTestAlert_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdTestAlert.Click
        Try
            If DataContext Is Nothing Then Exit Sub

            Dim alertOpts = CType(DataContext, AlertOptions)

            ' With no definition selected there is nothing to test, so the click does nothing.
            If alertOpts.SelectedAlertDefn Is Nothing Then Exit Sub

            ' make sure any changes are applied before we test sending the alert
            If alertOpts.HasChanges Then
                alertOpts.ApplyUpdates(Nothing)
            End If

            ' The test object is built from the selected definition after any pending edits have
            ' been saved, and it is given the AllPermissions flag.
            Dim alertDfn As New AlertDefnItem(alertOpts.SelectedAlertDefn, 0, 0, MELRADEXEnums.PermissionGrantedFlags.AllPermissions, Nothing)
            alertDfn.SendTestMsg()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try
    End Sub

#End Region

End Class
End Namespace
