Option Strict Off
Option Explicit On

Namespace SyncDesktop
''' <summary>
''' Interaction logic for RuleRootsControl.xaml
''' </summary>
Partial Public Class RuleRootsControl
    Inherits System.Windows.Controls.UserControl

    Private m_ControlLoaded As Boolean = False

    Private Sub RuleRootsControl_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles MyBase.Loaded

        ' Loaded can fire more than once; theming runs only on the first load.
        If Not (m_ControlLoaded) Then

            Globals.g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
            Globals.g_WPFThemes.SetPanelToTheme(Me.panelPage, Nothing, Nothing, Nothing, True, True, False)

            m_ControlLoaded = True

        End If

    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Must follow InitializeComponent, which assigns gvDestinationRoots; before that call the
        ' field is Nothing.
        Globals.g_WPFThemes.SetRadGridviewTheme(Me.gvDestinationRoots)

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
End Namespace
