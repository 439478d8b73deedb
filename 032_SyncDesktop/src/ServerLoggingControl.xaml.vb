' A WPF user control for logging settings whose only code behaviour is one-time theming. The first
' Loaded event themes the control and its diagnostics panel, and a flag stops later loads from
' repeating it.
Imports System.Windows.Controls
Imports System.Windows
Imports Telerik.Windows.Controls
Imports LandaRia

Namespace SyncDesktop
''' <summary>
''' Interaction logic for ServerLoggingControl.xaml
''' </summary>
Public Class ServerLoggingControl
    Inherits UserControl

    Private m_ControlLoaded As Boolean = False

    Sub New()
        InitializeComponent()

    End Sub

    Private Sub ServerLoggingControl_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded

        If (Not m_ControlLoaded) Then
            ' happens before child controls are loaded

            g_WPFThemes.SetControlToTheme(CType(Me, Control), Nothing, Nothing, Nothing, True)
            ' The panel is themed separately after the control as a whole.
            g_WPFThemes.SetPanelToTheme(Me.panelDiag, Nothing, Nothing, Nothing, True, True, False)

            m_ControlLoaded = True
        End If

    End Sub

End Class
End Namespace
