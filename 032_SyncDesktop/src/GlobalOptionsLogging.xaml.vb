' A WPF user control for logging options whose Browse and Reset buttons pass work to the
' LoggingOptions object set as its DataContext. Like the general options page, it themes itself
' and panelTraces once, on its first Loaded event.
Imports System.Windows.Controls
Imports System.Windows
Imports SyncDesktop

Namespace SyncDesktop
''' <summary>
''' Interaction logic for GlobalOptionsLogging.xaml
''' </summary>
Partial Public Class GlobalOptionsLogging
	Inherits UserControl

	Public Sub New()
		InitializeComponent()
	End Sub

	Private Sub BrowseUI_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
		Try
			' With no DataContext bound yet, the click does nothing.
			If DataContext Is Nothing Then Return
			' DirectCast throws if the DataContext is not a LoggingOptions, and the Catch below
			' reports that.
			DirectCast(DataContext, LoggingOptions).BrowseForUIFolder()
		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
		End Try
	End Sub

	Private Sub Reset_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
		Try
			If DataContext Is Nothing Then Return
			DirectCast(DataContext, LoggingOptions).ResetTracing()
		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
		End Try
	End Sub

	Private m_ControlLoaded As Boolean = False
	Private Sub GlobalOptionsLogging_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles MyClass.Loaded
		If m_ControlLoaded = False Then
			g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
			g_WPFThemes.SetPanelToTheme(panelTraces, Nothing, Nothing, Nothing, True, True, False)
			' The flag is set only after both theme calls succeed, so if either throws, the next
			' Loaded tries again.
			m_ControlLoaded = True
		End If
	End Sub

End Class
End Namespace
