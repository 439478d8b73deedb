' Shows a modal dialog where the user picks an export folder and one of three export options (all,
' new or single), plus a delete-logs choice. A caller invokes DisplayExportSelect, which blocks on
' ShowDialog and then reads the radio buttons and checkbox. The Export button validates the input,
' creates the folder if the user agrees, and sets m_Saving before closing. Cancel or closing the
' window leaves m_Saving False, so the caller gets an empty string. Each handler brackets its work
' with MELRADEXEnter/MELRADEXExit and sends exceptions to DebugNotify.
Imports System.Windows
Imports LandaRia
Imports Telerik.Windows.Controls
Namespace SyncLog
Class ExportSelectWindow
	Const ModuleName As String = "ExportSelectWindow"
	''' <summary>
	''' Set only by a successful Export click; DisplayExportSelect returns the folder path only when
	''' this is True.
	''' </summary>
	Dim m_Saving As Boolean
	'Used to open an export dialog box which then returns the selected folder and options
	Private Sub btnBrowse_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnBrowse.Click
		Const ProcName As String = "btnBrowse_Click"
		Dim EnterLevel As Integer
		Try
			EnterLevel = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)
			Using SyncFileBrowser As New Forms.FolderBrowserDialog
				With SyncFileBrowser
					.RootFolder = Environment.SpecialFolder.Desktop
					' Starting the browser at the typed path lets a second browse begin from the
					' previous choice.
					.SelectedPath = txtExportFolder.Text
					.Description = "Select an export folder to receive your exported logs. "
					.ShowNewFolderButton = True
					If .ShowDialog() = Forms.DialogResult.OK Then
						txtExportFolder.Text = SyncFileBrowser.SelectedPath
						txtExportFolder.Focus()
					End If
				End With
			End Using
		Catch ex As System.Exception
			g_WPFThemes.DebugNotify(ex, Me)
		Finally
			cSPI.MELRADEXExit(EnterLevel)
		End Try
	End Sub

	Private Sub ExportSelectWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
		Const ProcName As String = "ExportSelectWindow_Loaded"
		Dim EnterLevel As Integer
		Try
			EnterLevel = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)
			g_WPFThemes.SetWindowToTheme(Me)
			g_WPFThemes.SetPanelToTheme(panelExportOptions)
			' When no export date is stored the call returns DBDateZero, which the next test
			' treats as a first export.
			Dim LastDate As Date = cSyncDBAccess.ControlValueGet("LastLogExportDate", MELRADEXBase.DBDateZero)
			If LastDate = MELRADEXBase.DBDateZero Then
				lblLastExport.Text = "This is the first time you are exporting logs. "
			Else
				lblLastExport.Text = String.Format("Your latest previously exported record was from {0:f}. ", LastDate.ToLocalTime)
			End If
			' A single export needs a current execution id, so with g_ExecId at 0 this option
			' stays disabled.
			radioExportSingle.IsEnabled = g_ExecId <> 0
		Catch ex As System.Exception
			g_WPFThemes.DebugNotify(ex, Me)
		Finally
			cSPI.MELRADEXExit(EnterLevel)
		End Try
	End Sub

	Function DisplayExportSelect(ByRef ExportAll As Boolean, ByRef ExportSingle As Boolean, ByRef DeleteLogs As Boolean) As String
		Const ProcName As String = "DisplayExportSelect"
		Dim EnterLevel As Integer
		Dim Result As String = ""
		ExportAll = False
		ExportSingle = False
		Try
			EnterLevel = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)
			' Blocks until the window closes; the options are read even after a cancel, so callers
			' must check for an empty result.
			Me.ShowDialog()
			ExportAll = radioExportAll.IsChecked.Value
			ExportSingle = radioExportSingle.IsChecked.Value
			DeleteLogs = chkDeleteLogs.IsChecked.Value
			If m_Saving Then Result = txtExportFolder.Text
		Catch ex As System.Exception
			g_WPFThemes.DebugNotify(ex, Me)
		Finally
			cSPI.MELRADEXExit(EnterLevel)
		End Try
		Return Result
	End Function
	Private Sub btnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
		Const ProcName As String = "btnCancel_Click"
		Dim EnterLevel As Integer
		Try
			EnterLevel = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)
			Me.Close()
		Catch ex As System.Exception
			g_WPFThemes.DebugNotify(ex, Me)
		Finally
			cSPI.MELRADEXExit(EnterLevel)
		End Try
	End Sub

	Private Sub btnExport_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnExport.Click
		Const ProcName As String = "btnExport_Click"
		Dim EnterLevel As Integer
		Try
			EnterLevel = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)
			' Trimming here makes whitespace-only input count as empty in the length check below.
			txtExportFolder.Text = Trim(txtExportFolder.Text & "")
			If Len(txtExportFolder.Text) = 0 Then
				g_WPFThemes.DisplayAlert("You must specify a folder to hold your exported files. ")
				txtExportFolder.Focus()
			ElseIf txtExportFolder.Text.IndexOfAny(System.IO.Path.GetInvalidPathChars) >= 0 Then
				g_WPFThemes.DisplayAlert("Your folder path contains invalid characters. ")
				txtExportFolder.Focus()
			ElseIf Not (radioExportAll.IsChecked OrElse radioExportNew.IsChecked OrElse radioExportSingle.IsChecked) Then
				g_WPFThemes.DisplayAlert("You must specify an export option. ")
				radioExportNew.Focus()
			Else
				' A missing folder is created only after confirmation; declining or a failed
				' create leaves the window open with m_Saving unchanged.
				If Not IO.Directory.Exists(txtExportFolder.Text) Then
					If Not g_WPFThemes.DisplayConfirm(String.Format("Your output folder, ""{0}"", does not exist. ", txtExportFolder.Text) & vbCrLf & vbCrLf & "Do you want this folder created for you? ", Me) Then
						Exit Sub
					End If
					Try
						IO.Directory.CreateDirectory(txtExportFolder.Text)
					Catch ex As System.Exception
						g_WPFThemes.DisplayAlert("Unable to create the requested export folder: " & txtExportFolder.Text & ". " & ex.Message)
						Exit Sub
					End Try
				End If
				' Must be set before Close so that DisplayExportSelect, resuming after ShowDialog,
				' returns the folder.
				m_Saving = True
				Me.Close()
			End If
		Catch ex As System.Exception
			g_WPFThemes.DebugNotify(ex, Me)
		Finally
			cSPI.MELRADEXExit(EnterLevel)
		End Try
	End Sub


End Class
End Namespace
