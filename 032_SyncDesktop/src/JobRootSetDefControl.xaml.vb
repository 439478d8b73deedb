' Code-behind for a root-set definition control that only applies the WPF theme to itself and to
' panelPage on its first Loaded event, with m_ControlLoaded preventing repeats.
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
Public Class JobRootSetDefControl

#Region "Private Data"
    Const ModuleName As String = "JobRootSetDefControl"
    ''' <summary>
    ''' Stays True for the instance's lifetime, so unloading and reloading the control does not
    ''' theme it again.
    ''' </summary>
    Dim m_ControlLoaded As Boolean = False
#End Region

#Region "Private Sub LoadControl"
    Private Sub JobRootSetDefControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Not m_ControlLoaded Then
            Globals.g_WPFThemes.SetControlToTheme(Me)
            Globals.g_WPFThemes.SetPanelToTheme(panelPage)
            m_ControlLoaded = True
        End If
    End Sub
#End Region

End Class
End Namespace
