' Theme-only wrapper for the move-to-node page, which applies the page theme a single time when
' the control first loads.
Imports System.Windows
Imports System.Windows.Controls

Namespace SyncDesktop

''' <summary>
''' Interaction logic for MoveToNodeControl.xaml
''' </summary>
Partial Public Class MoveToNodeControl
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Set after the first Loaded event, so later Loaded events do not re-theme the control.
    ''' </summary>
    Private m_ControlLoaded As Boolean = False

    Private Sub MoveToNodeControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Not m_ControlLoaded Then
            g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
            g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)
            m_ControlLoaded = True
        End If
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub
End Class

End Namespace
