' A WPF user control that applies the shared theme to itself and to panelPage the first time it is
' loaded. Any theming exception is reported through DebugNotify.
Imports System.Windows.Controls
Imports System.Windows

Namespace SyncDesktop
''' <summary>
''' Interaction logic for GlobalOptionsGeneralControl.xaml
''' </summary>
Partial Public Class GlobalOptionsGeneralControl
	Inherits UserControl
	

	Public Sub New()
		InitializeComponent()
	End Sub

	Private m_ControlLoaded As Boolean = False
	Private Sub GlobalOptionsGeneralControl_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles MyClass.Loaded
		Try
			' WPF can raise Loaded more than once, for example after re-attachment, so this flag
			' keeps theming to a single pass.
			If m_ControlLoaded = False Then
				g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
				g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)
				m_ControlLoaded = True
			End If
		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
		End Try
	End Sub

End Class
End Namespace
