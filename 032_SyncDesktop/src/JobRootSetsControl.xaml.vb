' Code-behind for the root-sets control, which themes only itself, not a panel, on its first
' Loaded event; m_ControlLoaded keeps later Loaded events from theming it again.
Imports WelreRix
Imports QuaroTo
Imports SPISqlLib
Imports LandaRia
Imports ElvaVo
Imports SPIStdInterfaces
Imports System.Windows
Imports System.Windows.Shell
Imports System.Windows.Threading
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.Navigation
Imports GalbeTec
Imports System.Windows.Controls
Imports Telerik.Windows.Controls.ScheduleView
Imports sTimer = System.Threading.Timer

Namespace SyncDesktop
Public Class JobRootSetsControl

#Region "Private Data"
    Const ModuleName As String = "JobRootSetsControl"
    Dim m_ControlLoaded As Boolean = False
#End Region

#Region "Private Sub LoadControl"
    Private Sub JobRootSetsControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Not m_ControlLoaded Then
            Globals.g_WPFThemes.SetControlToTheme(Me)
            m_ControlLoaded = True
        End If
    End Sub
#End Region

End Class
End Namespace
