Option Explicit On

Imports System.ComponentModel
Imports System.Windows
Imports Telerik.Windows.Controls
Imports LandaRia
Imports ElvaVo
Imports QuaroTo
Imports SyncDesktop
Imports GalbeTec
Imports SyncSQLDBLib
Imports WelreRix

Namespace SyncDesktop
''' <summary>
''' Interaction logic for ReplaceServerForm.xaml
''' </summary>

Partial Public Class ReplaceServerForm
	Private Const ModuleName As String = "ReplaceServer"

	Public ReadOnly Property Servers() As System.Collections.ObjectModel.ObservableCollection(Of MELRADEXServerItem)
		Get
			Return Globals.ServerSet.Servers
		End Get
	End Property


	''' <summary>
	''' Initialize the Replace Server window
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	''' <remarks></remarks>
	Private Sub ReplaceServer_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
		Dim Severity As Integer
		Const RoutineName As String = ModuleName & ".MainWindow_Loaded"
		Try
			Severity = cSPI.MELRADEXEnter(RoutineName)

			'Utility icon
			Me.Icon = Globals.g_MainIcon

			'Initialize Server Set & retrieve all servers from the database
			Globals.ServerSet.InitializeFromDatabase()

			' The combos bind to Servers on this window, so the window must be its own
			' DataContext.
			Me.DataContext = Me  'Needed in order to see items in combo
			Me.comboMachineName.Items.SortDescriptions.Add(New System.ComponentModel.SortDescription("DisplayName", System.ComponentModel.ListSortDirection.Ascending))
			Me.comboNewMachineName.Items.SortDescriptions.Add(New System.ComponentModel.SortDescription("DisplayName", System.ComponentModel.ListSortDirection.Ascending))

			'Theme the Replace Servers Window Panels
			Globals.g_WPFThemes.SetWindowToTheme(Me)
			Globals.g_WPFThemes.SetPanelToTheme(Me.panelPage, , , , True)
			Me.comboMachineName.Focus()

		Catch excp As System.Exception
			SPI_AssertNotify(excp)
		Finally
			cSPI.MELRADEXExit(Severity)
		End Try
	End Sub

	''' <summary>
	''' User clicked the "Cancel" button to close the Replace Server dialog
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	''' <remarks></remarks>
	Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs) Handles btnCancel.Click
		'Close Window
		Me.Close()
	End Sub

	''' <summary>
	''' User clicked "Replace" to replace one server with another
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	''' <remarks></remarks>
	Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs) Handles btnSave.Click
		Dim Severity As Integer
		Const RoutineName As String = ModuleName & ".btnSave_Click"

		Try
			Severity = cSPI.MELRADEXEnter(RoutineName)
			'Validate fields before we save the changes.
			If Me.comboMachineName.SelectedIndex = -1 Then
				g_WPFThemes.DisplayAlert(SPI_Msg(5182), Me, , WindowStartupLocation.CenterOwner, , 400)
				Me.comboMachineName.Focus()
				Exit Sub
			End If
			If Me.comboNewMachineName.SelectedIndex = -1 Then
				g_WPFThemes.DisplayAlert(SPI_Msg(5183), Me, , WindowStartupLocation.CenterOwner, , 400)
				Me.comboNewMachineName.Focus()
				Exit Sub
			End If
			Dim CurrentServer As MELRADEXServerItem = CType(Me.comboMachineName.SelectedItem, MELRADEXServerItem)
			Dim NewServer As MELRADEXServerItem = CType(Me.comboNewMachineName.SelectedItem, MELRADEXServerItem)
			' Both combos bind the same Servers collection, so picking the same server in each
			' yields the same object.
			If CurrentServer Is NewServer Then
				g_WPFThemes.DisplayAlert(SPI_Msg(5184), Me, , WindowStartupLocation.CenterOwner, , 400)
				Me.comboNewMachineName.Focus()
				Exit Sub
			End If

			Dim ReplaceDetails As New Text.StringBuilder(4096)
			'Start a new, long running entity connection, to the database:
			Using smartdb As SyncSQLDBLib.SureSyncEntities = Globals.cSyncDBAccess.CreateDBContext
				'Get all root paths using this server
				Dim RootsToAlter = EntityHelper.ExecuteLinqQuery(Function() (From r In smartdb.RootPaths
																  Where (r.AgentId = CurrentServer.ServerId OrElse
																	r.ServerId = CurrentServer.ServerId) AndAlso
																	(r.Flags And 524288) = 0).ToList(), "RootsToAlter")
				'Display currently impacted relations to user.
				Dim AffectedCount As Integer
				Dim lastRelation As Integer
				For Each rootPath In RootsToAlter
					' Relation names are added once per run of consecutive root rows with the same
					' RelationId; lastRelation starts at 0, so the first row always adds a name.
					If rootPath.RelationId <> lastRelation Then
						' AsNoTracking keeps these relation rows, read only for the report, out of
						' the save.
						Dim rRow = EntityHelper.ExecuteLinqQuery(Function() (From r In smartdb.RelationJobs.AsNoTracking Where r.RelationId = rootPath.RelationId AndAlso (r.Flags And 524288) = 0).FirstOrDefault(), "RelRow")
						If ReplaceDetails.Length > 0 Then ReplaceDetails.Append(", ")
						ReplaceDetails.Append(rRow.RelationName)
						lastRelation = rootPath.RelationId
					End If
					' This counts root paths, not relations, so one relation can add several.
					AffectedCount += 1
					' Agent and server ids are swapped independently; the path and instance are
					' rewritten only when ServerId matched.
					If rootPath.AgentId = CurrentServer.ServerId Then rootPath.AgentId = NewServer.ServerId
					If rootPath.ServerId = CurrentServer.ServerId Then
						rootPath.ServerId = NewServer.ServerId
						If rootPath.Path.StartsWith("\\") Then
							' The first backslash after the leading "\\" ends the server name. For
							' "\\OLDSRV\share\dir", pos is 8 and the result is
							' "\\NEWSRV\share\dir".
							Dim pos As Integer = rootPath.Path.IndexOf("\"c, 2)
							rootPath.Path = "\\" & NewServer.ServerName & rootPath.Path.Substring(pos)
						End If
						' Only roots with flag 16384 set get their SQL instance name rewritten.
						If rootPath.Flags And 16384 Then
							' Case-insensitive match on the old server name, alone or before a backslash.
							' "OLDSRV\SQLEXPRESS" becomes "NEWSRV\SQLEXPRESS", and a bare "OLDSRV"
							' becomes "NEWSRV".
							If rootPath.SQLInstance.ToUpperInvariant = CurrentServer.ServerName.ToUpperInvariant OrElse rootPath.SQLInstance.ToUpperInvariant.StartsWith(CurrentServer.ServerName.ToUpperInvariant & "\") Then
								Dim pos As Integer = rootPath.SQLInstance.IndexOf("\"c)
								If pos = -1 Then
									rootPath.SQLInstance = NewServer.ServerName
								Else
									rootPath.SQLInstance = NewServer.ServerName & rootPath.SQLInstance.Substring(pos)
								End If
							End If
						End If
					End If
				Next

				'Save all root paths that were modified
				Globals.cSyncDBAccess.SaveChanges(smartdb)

				'Report to user.
				If AffectedCount = 0 Then
					g_WPFThemes.DisplayAlert(SPI_Msg(5185), Me, , WindowStartupLocation.CenterOwner, , 400)
				Else
					g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(5186), AffectedCount) & vbCrLf & ReplaceDetails.ToString, Me, , WindowStartupLocation.CenterOwner, , 400)
					g_WPFThemes.DisplayAlert("Restart the SureSync Desktop to ensure your changes are properly reflected in the display. ", Me, , WindowStartupLocation.CenterOwner, , 400)
					' The window closes only after a change; when nothing matched it stays open
					' for another choice.
					Me.Close()
				End If
			End Using
		Catch excp As System.Exception
			' An exception before SaveChanges leaves the database unchanged, because the tracked
			' edits are dropped with the context.
			g_WPFThemes.DebugNotify(excp, Me)
		Finally
			cSPI.MELRADEXExit(Severity)
		End Try
	End Sub

	''' <summary>
	''' handler for the Help Command binding.  Shows help from the chm file.
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	''' <remarks></remarks>
	Private Sub Help_Click(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
		cSyncCommon.DisplayHelpTopic("304")
	End Sub


	Private Sub ReplaceServerForm_SizeChanged(ByVal sender As System.Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
		' SizeToContent can grow the window past the screen edge, so it is refitted on every
		' resize.
		WPFScreen.FitOntoScreen(Me, e)
	End Sub
End Class
End Namespace
