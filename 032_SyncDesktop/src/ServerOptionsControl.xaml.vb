' Code-behind for a WPF user control whose buttons act on the ServerItem held in its DataContext.
' On the first Loaded event it themes itself and three panels. Each click handler brackets its
' work with cSPI.MELRADEXEnter and MELRADEXExit and passes exceptions to DebugNotify. Update needs
' user confirmation before sending configuration to the agent; Test Connection runs without
' asking.
Namespace SyncDesktop
Public Class ServerOptionsControl
	' Change to match the current module.
	Const ModuleName As String = "ServerOptionsControl"


	''' <summary>
	''' Loaded can fire again when the control re-enters the visual tree, so this flag keeps theming
	''' to one pass.
	''' </summary>
	Private m_ControlLoaded As Boolean = False

   Private Sub ServerOptionsControl_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
      If Not m_ControlLoaded Then
         Globals.g_WPFThemes.SetControlToTheme(Me)
			Globals.g_WPFThemes.SetPanelToTheme(panelSendIP)
			Globals.g_WPFThemes.SetPanelToTheme(panelTest)
			Globals.g_WPFThemes.SetPanelToTheme(panelPublish)
			m_ControlLoaded = True
      End If
   End Sub

	Public Sub New()

		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
	End Sub

	Private Sub btnUpdate_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnUpdate.Click
		Const ProcName As String = "btnUpdate_Click"
		Dim nEventID As Integer

		Try

			nEventID = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)

			If Not Globals.g_WPFThemes.DisplayConfirm("Are you sure you want to restart the agent service? Any active jobs will generate errors until the restart completes. ", Me) Then
				' Returning here still runs the Finally, so the trace event is closed.
				Return
			End If

			' A DataContext that is not a ServerItem makes DirectCast throw, and the Catch reports
			' it.
			Dim server As ServerItem = DirectCast(DataContext, ServerItem)
			server.SendConfigurationToAgent()

		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Me)
		Finally
			cSPI.MELRADEXExit(nEventID)
		End Try

	End Sub

	Private Sub btnTestConnection_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnTestConnection.Click
		Const ProcName As String = "btnTestConnection_Click"
		Dim nEventID As Integer

		Try

			nEventID = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)

			Dim TestServer As ServerItem = DirectCast(DataContext, ServerItem)
			TestServer.TestDestConnection()

		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Me)
		Finally
			cSPI.MELRADEXExit(nEventID)
		End Try
	End Sub

End Class
End Namespace
