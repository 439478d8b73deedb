' A WPF user control for a new server whose only code behaviour is theming. The theme is applied
' on the first Loaded event only, because a flag suppresses later loads.
Imports System.Windows.Controls
Imports System.Windows
Imports Telerik.Windows.Controls
Imports LandaRia

Namespace SyncDesktop
''' <summary>
''' Interaction logic for ServerNewServerControl.xaml
''' </summary>
Public Class ServerNewServerControl
    Inherits UserControl

    ''' <summary>
    ''' Becomes true after the first theming pass, so later Loaded events do nothing.
    ''' </summary>
    Private m_ControlLoaded As Boolean = False

    Sub New()
        InitializeComponent()
    End Sub

    Private Sub ServerNewServerControl_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        If (Not m_ControlLoaded) Then
            ' happens before child controls are loaded

            g_WPFThemes.SetControlToTheme(CType(Me, Control), Nothing, Nothing, Nothing, True)

            m_ControlLoaded = True
        End If
    End Sub


End Class
End Namespace
