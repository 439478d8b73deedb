' A restore-files user control lets a browse button fill a path text box from a folder dialog, and
' applies theme styling. BrowseFolders_Executed picks the target text box and reads the agent and
' server ids from the DataContext. It then opens BrowseFolderForm with that server's agent
' registration values and the box's current text. Any exception is passed to DebugNotify.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media.Animation

Imports ZendaTec
Imports QuaroTo
Imports GalbeTec

Imports Telerik.Windows.Controls

Namespace SyncDesktop
Public Class RestoreFilesControl

	' Vars
	Private m_ControlLoaded As Boolean = False

	Private Sub BrowseFolders_Executed(sender As Object, e As ExecutedRoutedEventArgs)
		Dim blnIsStackPanelsButton As Boolean = False

		Try
			If e Is Nothing OrElse e.OriginalSource Is Nothing OrElse Me.DataContext Is Nothing Then : Exit Sub : End If

			Dim controlClicked As Telerik.Windows.Controls.RadButton = e.OriginalSource
			Dim txtControl As Telerik.Windows.Controls.RadWatermarkTextBox = Nothing

			If controlClicked.Uid = "browsedata" Then
				txtControl = Me.txtPathForData
			ElseIf controlClicked.Uid = "browselog" Then
				txtControl = Me.txtPathForLogs
			Else
			    ' Any other button counts as part of a row, and the first watermark text box in
			    ' its parent StackPanel becomes the target. The flag tells GetFolder, through its
			    ' last argument, that the request came from such a row.
			    Dim parentStack As StackPanel
                Dim stackPanelsButtonClicked As Telerik.Windows.Controls.RadButton = e.OriginalSource
                If TypeOf stackPanelsButtonClicked.Parent Is StackPanel Then
                    parentStack = stackPanelsButtonClicked.Parent
                    txtControl = parentStack.FindChildByType(Of Telerik.Windows.Controls.RadWatermarkTextBox)
                    blnIsStackPanelsButton = True
                End If
            End If


			' An unknown Uid outside a StackPanel, or a panel with no text box, ends here without
			' opening the dialog.
			If txtControl Is Nothing Then : Exit Sub : End If

			Dim browseForm As New BrowseFolderForm
			browseForm.Owner = Application.Current.MainWindow


			' Get ComboBox contents
			Dim iAgent As Integer = CType(Me.DataContext.GetType.GetProperty("AgentId").GetValue(Me.DataContext, Nothing), System.Int32)
			Dim iServer As Integer = CType(Me.DataContext.GetType.GetProperty("ServerId").GetValue(Me.DataContext, Nothing), System.Int32)
			Dim oServer As MELRADEXServerItem = Nothing

			oServer = ServerSet.Item(iServer)

			Dim blnResult As Boolean =
				browseForm.GetFolder(iAgent,
									 iServer,
									 oServer.AgentReg1,
				 					 oServer.AgentReg2,
  									 txtControl.Text,
									 True,
									 True,
                                     blnIsStackPanelsButton
				)


		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Me)
		End Try
	End Sub

	Private Sub RestoreFilesControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
		' Loaded can fire again whenever the control re-enters the visual tree, so the flag limits
		' theming to the first time.
		If Not (m_ControlLoaded) Then
			g_WPFThemes.SetControlToTheme(Me)
			g_WPFThemes.SetPanelToTheme(Me.panelPage)


			m_ControlLoaded = True
		End If
	End Sub

	Public Sub New()

		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		g_WPFThemes.SetRadGridviewTheme(Me.gridRestore)
	End Sub
End Class
End Namespace
