' Modal dialog whose OK and Cancel buttons close it with a true or false result, themed on
' creation and load, and kept on screen when resized.
Imports System.Windows

Namespace SyncDesktop
Public Class DialogWindow
    Public Sub New()
        ' Assigns the theme object held outside this class before InitializeComponent, so later
        ' SetWindowToTheme calls use it.
        g_WPFThemes = New GalbeTec.WPFTheme(SPICommonSource.cSPI, Application.Current, "")

        InitializeComponent()

        g_WPFThemes.SetWindowToTheme(Me)
    End Sub
    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        ' Setting DialogResult closes a window opened with ShowDialog and becomes that call's
        ' return value.
        Me.DialogResult = False
    End Sub

    Private Sub cmdOk_Click(sender As Object, e As RoutedEventArgs) Handles cmdOk.Click
        Me.DialogResult = True
    End Sub

    Private Sub DialogWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Call g_WPFThemes.SetWindowToTheme(Me)
    End Sub

    Private Sub DialogWindow_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        GalbeTec.WPFScreen.FitOntoScreen(Me, e)
    End Sub


End Class
End Namespace
