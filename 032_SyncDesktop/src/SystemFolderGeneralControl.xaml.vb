' Code-behind for a control that only applies the current theme to itself and its panelPage, once,
' on the first Loaded event.
Imports System.Windows
Imports System.Windows.Controls

Namespace SyncDesktop
Partial Public Class SystemFolderGeneralControl
    Inherits UserControl

    ''' <summary>
    ''' Keeps theming to the first Loaded event.
    ''' </summary>
    Private m_ControlLoaded As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub SystemFolderGeneralControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If m_ControlLoaded = False Then
            g_WPFThemes.SetControlToTheme(Me)
            g_WPFThemes.SetPanelToTheme(Me.panelPage)
            m_ControlLoaded = True
        End If
    End Sub
End Class
End Namespace
