Option Explicit On

Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Controls
Imports SyncDesktop.Globals


Namespace SyncDesktop
Public Class SQLBackupsThinControl

    Private m_ControlLoaded As Boolean = False

    Private Sub SQLBackupsThinControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded


        ' Theme only on the first Loaded, because re-adding the control to the tree raises Loaded
        ' again.
        If m_ControlLoaded = False Then
            '== Set theme and colors ==
            g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
            g_WPFThemes.SetPanelToTheme(Me.panelPage, Nothing, Nothing, Nothing, True, True, False)
            ' Set after the theme calls so they cannot repaint it; the host's background shows
            ' through.
            Me.Background = Nothing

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
