' Code-behind for a modal dialog that offers three choices: preview a restore now, run it, or take
' no action. The OK and Cancel handlers set DialogResult, and after it closes the caller reads
' UserChoice, which maps the checked radio button to a PreviewRestoreChoice. On load the window
' takes the main icon and theme, and each resize passes it to WPFScreen.FitOntoScreen.
Imports System.Windows
Imports System.Windows.Input
Imports GalbeTec
Imports ValriRiaLib
Imports ElvaVo

Namespace SyncDesktop
Public Class PreviewRestoreForm

    Private Const ModuleName As String = "PreviewRestoreForm"

    Public Enum PreviewRestoreChoice
        ''' <summary>
        ''' Numbering starts at 1, so the default value 0 is not any named choice.
        ''' </summary>
        NoAction = 1
        PreviewNow
        RunRestore
    End Enum

    Public ReadOnly Property UserChoice As PreviewRestoreChoice
        Get
            Dim iValue As PreviewRestoreChoice
            ' IsChecked is a nullable Boolean, and an unset value counts as not checked. Preview
            ' is tested first, so it wins if both buttons are checked, and neither checked gives
            ' NoAction.
            If rbPreviewNow.IsChecked Then
                iValue = PreviewRestoreChoice.PreviewNow

            ElseIf rbRunNow.IsChecked Then
                iValue = PreviewRestoreChoice.RunRestore

            Else
                iValue = PreviewRestoreChoice.NoAction

            End If
            Return iValue
        End Get
    End Property

    Private Sub PreviewRestoreForm_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

        Me.Icon = g_MainIcon
        g_WPFThemes.SetWindowToTheme(Me)
        g_WPFThemes.SetPanelToTheme(panelPage)
    End Sub


    Private Sub CmdHelp_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        cSyncCommon.DisplayHelpTopic("1")
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
    End Sub

    Private Sub cmdOk_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
    End Sub

    Private Sub PreviewRestoreForm_SizeChanged(ByVal sender As System.Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles MyBase.SizeChanged
        WPFScreen.FitOntoScreen(Me, e)
    End Sub
End Class
End Namespace
