' Code-behind for a connection settings control whose DataContext is expected to be a ListenItem.
' The test button runs that item's connection test inside a MELRADEX enter/exit trace pair and
' reports any exception through g_WPFThemes.DebugNotify. The Loaded handler applies the theme to
' the control and four panels, once only.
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
Imports Telerik.Windows.Controls.Carousel
Imports Telerik.Windows.Controls.RibbonView
Imports Telerik.Windows.Data

Namespace SyncDesktop

Partial Public Class ListenGeneralControl
    ''' <summary>
    ''' Used as the prefix of trace names, giving for example
    ''' "ListenGeneralControl.btnTestConnection_Click".
    ''' </summary>
    Private Const ModuleName As String = "ListenGeneralControl"
    Private m_ControlLoaded As Boolean = False

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

#Region "Control Events"
    '++++++++++++++++++++++++++++++++++++++ Control Events ++++++++++++++++++++++++++++++++++++++

    Private Sub btnTestConnection_Click(sender As Object, e As RoutedEventArgs) Handles btnTestConnection.Click
        ' iResult stays 0 if MELRADEXEnter throws, and 0 is then what MELRADEXExit gets.
        Dim iResult As Integer

        Try
            ' The value returned here is passed to MELRADEXExit in Finally, so the exit trace runs
            ' even when the test throws.
            iResult = cSPI.MELRADEXEnter(ModuleName & ".btnTestConnection_Click", MELRADEXBase.EnterExitTraceLevels.InfoTrace)

            ' If DataContext is Nothing or is not a ListenItem, this line or the next one throws,
            ' and the Catch reports the error.
            Dim thisItem As ListenItem = Me.DataContext
            thisItem.TestThisConnection()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(iResult)
        End Try
    End Sub

    ''' <summary>
    ''' The Handles clause, not the method name, ties this handler to this control's own Loaded
    ''' event.
    ''' </summary>
    Private Sub JobStatisticsControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If m_ControlLoaded = False Then
            g_WPFThemes.SetControlToTheme(Me)
            g_WPFThemes.SetPanelToTheme(Me.panelTabConnections)
            g_WPFThemes.SetPanelToTheme(Me.panelPort)
            g_WPFThemes.SetPanelToTheme(Me.panelEncrypt)
            g_WPFThemes.SetPanelToTheme(Me.panelTest)
            m_ControlLoaded = True
        End If
    End Sub

#End Region

End Class

End Namespace
