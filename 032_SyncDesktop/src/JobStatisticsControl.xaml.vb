' Code-behind for a statistics control whose only logic applies the theme to the control and its
' page panel the first time the control loads.
Imports System.Diagnostics.Tracing
Imports System.Security.Cryptography
Imports System.Windows
Imports System.Windows.Ink
Imports System.Windows.Interop
Imports System.Windows.Markup
Imports ValriRiaLib
Imports SPIComServiceSetLib
Imports WelreRix
Imports ZendaTec
Imports SPILicenseLib
Imports SPISQLLib
Imports LandaRia
Imports ElvaVo
Imports GalbeTec
Imports SyncCommonLib
Imports SyncLicenseLib
Imports SyncObjSecurityLib
Imports SyncSQLDBLib
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.RibbonView
Imports Telerik.Windows.Data
Imports System.Resources
Imports System.Media

Namespace SyncDesktop

Partial Public Class JobStatisticsControl
    ''' <summary>
    ''' Loaded can fire again when the control is shown again, and this flag keeps the theming from
    ''' running twice.
    ''' </summary>
    Private m_ControlLoaded As Boolean = False

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

#Region "Control Events"
    '++++++++++++++++++++++++++++++++++++++ Control Events ++++++++++++++++++++++++++++++++++++++

    Private Sub JobStatisticsControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Both theme calls happen together before the flag is set, so a failure in either leaves
        ' the flag False and lets the next Loaded try again.
        If m_ControlLoaded = False Then
            g_WPFThemes.SetControlToTheme(Me)
            g_WPFThemes.SetPanelToTheme(Me.panelPage)
            m_ControlLoaded = True
        End If
    End Sub

#End Region

End Class
End Namespace
