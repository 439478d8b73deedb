' Themes the attributes control: the constructor styles the gvAttributes grid right after
' InitializeComponent builds it, and the Loaded handler themes the control and panelPage on the
' first load only.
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
Partial Public Class RuleAttributesControl

#Region "Declarations"

    Dim m_ControlLoaded As Boolean = False

#End Region

#Region "Page Loaded"

    Private Sub RuleAttributesControl_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded

        If m_ControlLoaded = True Then Exit Sub
        g_WPFThemes.SetControlToTheme(Me)
        g_WPFThemes.SetPanelToTheme(panelPage)

        m_ControlLoaded = True
    End Sub

#End Region

#Region "Constructor"

    ''' <summary>
    ''' gvAttributes can only be themed after InitializeComponent has created it; doing it here runs
    ''' once per instance, without the m_ControlLoaded guard.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        g_WPFThemes.SetRadGridviewTheme(gvAttributes)

    End Sub

#End Region

End Class

End Namespace
