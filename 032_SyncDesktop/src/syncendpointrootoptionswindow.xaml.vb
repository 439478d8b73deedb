Namespace SyncDesktop
Public Class SyncEndpointRootOptionsWindow
  Public Sub New()
    '
    g_WPFThemes = New GalbeTec.WPFTheme(SPICommonSource.cSPI, System.Windows.Application.Current)
    '
    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    Me.Icon = g_MainIcon
  End Sub
  '
  Private Sub Exit_Clicked(sender As Object, e As RoutedEventArgs)
    ' Setting DialogResult closes the dialog. The Close command is bound to this handler too, so
    ' both routes report True.
    Me.DialogResult = True
  End Sub
  '
#Region " Window Events "
#Region " Size Changed "
  Private Sub SyncEndpointRootOptionsWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
    GalbeTec.WPFScreen.FitOntoScreen(Me, e)
  End Sub
#End Region
#End Region
End Class
End Namespace
