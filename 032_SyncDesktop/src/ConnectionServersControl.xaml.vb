' Code-behind for a WPF user control that themes itself and its connection, access-name and test
' panels on first load, and tests the ConnectionItem bound as its DataContext. The test handler
' wraps the call in enter/exit tracing and passes any exception to the theme helper rather than
' letting it escape.
Option Strict On
Option Explicit On

Imports SyncSQlDBLib.SyncSQLDB
Imports System.Windows.Controls

Namespace SyncDesktop
Public Class ConnectionServersControl
    Inherits UserControl

    Private Const ModuleName as String = "ConnectionServersControl"


#Region "Access to Controls"
    ' Need direct access to these tab items

#End Region

    ''' <summary>
    ''' Set once theming has run, so later Loaded events, which WPF raises each time the control
    ''' re-enters the visual tree, skip it.
    ''' </summary>
    Private m_ControlLoaded As Boolean = False

    Public Sub New()

        InitializeComponent()
    End Sub

    Private Sub btnTestConnection_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnTestConnection.Click
        Dim traceId As Integer
        Try
            traceId = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & ".btnTestConnection_Click", LandaRia.MELRADEXBase.EnterExitTraceLevels.Level1)
            CType(DataContext,ConnectionItem).TestThisConnection()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            ' Exit runs in Finally so the trace is closed even when the test throws.
            SPICommonSource.cSPI.MELRADEXExit(traceId)
        End Try

    End Sub

    Private Sub ConnectionServersControl_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If Not m_ControlLoaded Then
            g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
            g_WPFThemes.SetPanelToTheme(panelTabConnections, Nothing, Nothing, Nothing, True, True, False)
            g_WPFThemes.SetPanelToTheme(panelAccessName, Nothing, Nothing, Nothing, True, True, False)
            g_WPFThemes.SetPanelToTheme(panelTest, Nothing, Nothing, Nothing, True, True, False)
            m_ControlLoaded = True
        End If
    End Sub


End Class
End Namespace
