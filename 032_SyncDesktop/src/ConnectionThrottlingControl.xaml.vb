' Code-behind for a WPF user control whose only behaviour is applying the shared theme to itself
' on its first Loaded event; the flag stops later loads from theming it again.
Option Strict On
Option Explicit On

Imports SyncSQLDBLib

Imports System.Windows.Controls

Namespace SyncDesktop
Public Class ConnectionThrottlingControl
    Inherits UserControl

#Region "Access to Controls"
    ' Need direct access to these tab items
#End Region
    Private m_ControlLoaded As Boolean = False

    Public Sub New()
        InitializeComponent()
      
    End Sub

    Private Sub ConnectionThrottlingControl_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If Not m_ControlLoaded Then
            g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
            m_ControlLoaded = True
        End If
    End Sub


End Class
End Namespace
