' Code-behind for the tabbed container of alert options. Right after the tabs are created, the
' constructor themes them. A preview handler stops the user from leaving a tab whose AlertOptions
' still has unsaved changes and shows a message instead.
Imports Telerik.Windows.Controls
Imports WelreRix


Namespace SyncDesktop
Partial Public Class GlobalOptionsAlertsControl

    Private m_ControlLoaded As Boolean = False

#Region " Constructor "

    '--------------------------------------------------------------
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' InitializeComponent creates the named elements, so AlertsTabControl can only be themed
        ' after that call.
        g_WPFThemes.SetRadTabTheme(Me.AlertsTabControl)
    End Sub

#End Region

#Region " Control Events "

    '--------------------------------------------------------------
    Private Sub GlobalOptionsAlertsControl_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Try
            If Not m_ControlLoaded Then
                g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)

                m_ControlLoaded = True
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try
    End Sub

    '--------------------------------------------------------------
    Private Sub AlertsTabControl_PreviewSelectionChanged(sender As Object, e As Telerik.Windows.Controls.RadSelectionChangedEventArgs) Handles AlertsTabControl.PreviewSelectionChanged
        Try
            ' On the first selection no tab is being left, so there are no pending changes to
            ' guard.
            If e.RemovedItems Is Nothing OrElse e.RemovedItems.Count = 0 Then Exit Sub

            ' Every tab in this control is assumed to be a PropTabItem whose attached object, when
            ' present, is an AlertOptions.
            Dim removedTab = CType(e.RemovedItems(0), PropTabItem)
            If removedTab.MFTObject IsNot Nothing Then
                If CType(removedTab.MFTObject, AlertOptions).HasChanges Then
                    g_WPFThemes.DisplayAlert(SPI_Msg(6600), Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400)
                    ' Marking the preview event handled cancels the tab change. The user stays on
                    ' the tab as long as HasChanges remains true.
                    e.Handled = True
                End If
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try
    End Sub

#End Region

End Class
End Namespace
