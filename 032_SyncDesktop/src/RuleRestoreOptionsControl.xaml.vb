Option Strict Off
Option Explicit On

Imports System.Windows.Controls

Namespace SyncDesktop
''' <summary>
''' Interaction logic for RuleRestoreOptionsControl.xaml
''' </summary>
Partial Public Class RuleRestoreOptionsControl
    Inherits System.Windows.Controls.UserControl

    Private m_ControlLoaded As Boolean = False

    Private Sub RuleRestoreOptionsControl_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles MyBase.Loaded

        ' Loaded fires again whenever the control re-enters the visual tree, so theming runs only
        ' on the first load.
        If Not (m_ControlLoaded) Then

            Globals.g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
            Globals.g_WPFThemes.SetPanelToTheme(Me.panelPage, Nothing, Nothing, Nothing, True, True, False)
            ' The point-in-time panel gets its own theming call alongside panelPage.
            Globals.g_WPFThemes.SetPanelToTheme(Me.panelPointInTime, Nothing, Nothing, Nothing, True, True, False)

            m_ControlLoaded = True

        End If

    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
End Namespace
