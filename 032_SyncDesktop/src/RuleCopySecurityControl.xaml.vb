' Themes the copy-security control on first load and keeps its check boxes consistent:
' SecurityBox_Check recomputes which options are enabled from the auditing, ownership and
' permissions boxes.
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
Partial Public Class RuleCopySecurityControl

#Region "Declarations"
    Dim m_ControlLoaded As Boolean = False
#End Region

#Region "LoadPage"

    Private Sub RuleCopySecurityControl_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded

        If m_ControlLoaded = True Then Exit Sub

        g_WPFThemes.SetControlToTheme(Me)
        g_WPFThemes.SetPanelToTheme(panelPage)
        g_WPFThemes.SetPanelToTheme(panelCopy)
        g_WPFThemes.SetPanelToTheme(panelMultiWay)
        m_ControlLoaded = True
    End Sub

#End Region

#Region "Constructor"

    Public Sub New()
        InitializeComponent()

    End Sub

#End Region

#Region "Security"

    Private Sub SecurityBox_Check(sender As Object, e As RoutedEventArgs)

        Try
            ' IsChecked is a nullable Boolean, so an indeterminate box counts as unchecked.
            ' Preserve-security is disabled only when all three are checked, so auditing and
            ' ownership checked with permissions unchecked leaves it enabled.
            If (cbCopyAuditing.IsChecked = True AndAlso cbCopyOwnership.IsChecked = True) _
                AndAlso (cbCopyPermissions.IsChecked = True) = True Then
                cbPreserverSecurity.IsEnabled = False
            Else
                cbPreserverSecurity.IsEnabled = True
            End If

            ' Any one copy option checked enables both file and folder boxes, and none checked
            ' disables both; disabling leaves their checked state unchanged.
            If cbCopyAuditing.IsChecked = True OrElse cbCopyOwnership.IsChecked = True OrElse cbCopyPermissions.IsChecked = True Then
                cbCopyFile.IsEnabled = True
                cbCopyFolder.IsEnabled = True
            Else
                cbCopyFile.IsEnabled = False
                cbCopyFolder.IsEnabled = False
            End If
        Catch ex As Exception

        End Try


    End Sub

#End Region


End Class


End Namespace
