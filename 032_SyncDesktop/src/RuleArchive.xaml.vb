' Code-behind for the archive-rule view: it themes the control and its two panels on first load,
' and the click handler passes the update to the DesktopRuleItem bound as DataContext.
Option Strict On
Option Explicit On
Option Infer Off

Imports SPIEMAILLib.SPIEMAIL


Imports Telerik.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports SyncDesktop.Globals
Imports ZENDATEC.FILEIO
Imports SyncLicenseLib.License

Imports SyncSQLDBLib.SPISQL
Imports Microsoft.VisualBasic.Devices


Namespace SyncDesktop
Partial Public Class RuleArchive


#Region "Declarations"

    ''' <summary>
    ''' Set after the first theming pass, so later Loaded events, which WPF can raise again, return
    ''' early.
    ''' </summary>
    Dim m_ControlLoaded As Boolean = False

#End Region


#Region "Page Events"

    Private Sub RuleArchive_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded

        If m_ControlLoaded = True Then Exit Sub
        g_WPFThemes.SetControlToTheme(Me)
        g_WPFThemes.SetPanelToTheme(panelPage)
        g_WPFThemes.SetPanelToTheme(panelOptions)

        m_ControlLoaded = True

    End Sub

#End Region

#Region "Update Archive Rules"

    ' Updates WHS Properties for all Archive Rules
    Private Sub UpdateArchiveRules_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Try

            If Me.DataContext Is Nothing Then Exit Sub
            ' DirectCast throws if the DataContext is another type, and the Catch then passes that
            ' exception to DebugNotify instead of letting it propagate.
            Dim r As DesktopRuleItem = DirectCast(Me.DataContext, DesktopRuleItem)
            r.UpdateArchiveRules()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try

    End Sub



#End Region

End Class

End Namespace
