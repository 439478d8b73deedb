' Hosts a two-column WPF control with a tree of sync objects on the left and a properties panel on
' the right, and routes the tree's Delete, Copy and Paste commands to the helpers that do the
' work. Each command runs its helper inside a trace enter/exit pair and reports any failure
' instead of letting it escape. The CanExecute handlers read the SelectedItemCan* properties, and
' TreeFocus_Changed raises PropertyChanged so bindings read those properties again. Change events
' from m_DesktopFoldersSet are forwarded to CheckActionsForInternalObjectChange, and
' MoveSelectedItem moves schedule and job definition items to the root.
Imports System.Security.Permissions
Imports System.ComponentModel
Imports System.Threading
Imports GalbeTec
Imports LandaRia
Imports ElvaVo
Imports ValriRiaLib
Imports SPICommonSource
Imports SPIComServiceSetLib
Imports ZendaTec
Imports SPICommonStringLib
Imports Telerik.Windows.Controls.GridView
Imports System.Windows
Imports System.Drawing
Imports QuaroTo
Imports System.Windows.Controls
Imports cp = SPICP.ControlPanelAccess
Imports SPILicenseLib
Imports SyncSQLDBLib
Imports System.Security.Principal
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.FieldList
Imports System.Windows.Input
Imports System.Runtime.CompilerServices
Imports SyncCommonLib
Imports WelreRix
Imports System.Data.Entity
Imports System.Data.Entity.Core.Objects

Namespace SyncDesktop
Partial Public Class SureSyncUI
	Inherits System.Windows.Controls.UserControl
	Implements System.ComponentModel.INotifyPropertyChanged

	''' <summary>
	''' Two-column layout grid: the tree goes in column 0 and PropControl in column 1.
	''' </summary>
	Friend WithEvents gridBody As System.Windows.Controls.Grid
	Friend WithEvents TreeContextMenu As Telerik.Windows.Controls.RadContextMenu

	''' <summary>
	''' Set on the first InitializeComponent call, so the layout is built at most once.
	''' </summary>
	Private _contentLoaded As Boolean

	''' <summary>
	''' The trace exit in Finally runs whether or not the body throws.
	''' </summary>
	Private Sub ReloadDataFromDb(ObjectChange As ObjectChange)
		Dim hEnter As Integer
		Try
			hEnter = cSPI.MELRADEXEnter("SureSyncUI.ReloadDataFromDb", MELRADEXBase.EnterExitTraceLevels.Normal)
			With ObjectChange

			End With
		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Me, "", "")
			' Unlike the command handlers, this rethrows after reporting, so the caller still sees
			' the failure.
			Throw
		Finally
			cSPI.MELRADEXExit(hEnter)
		End Try
	End Sub


	Private m_LastDBGuid As String = ""
	''' <summary>
	''' WithEvents lets the Handles clause below attach to this instance's InternalObjectChanged
	''' event.
	''' </summary>
	Private WithEvents m_DesktopFoldersSet As New DesktopFoldersSet


#Region "Treeview Binding Commands and Toolbar Commands"

	''' <summary>
	''' Focusable changes on the tree can change what copy and paste allow, so bindings are told to
	''' read both properties again.
	''' </summary>
	Private Sub TreeFocus_Changed(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs)
		RaisePropertyChanged("SelectedItemCanPaste")
		RaisePropertyChanged("SelectedItemCanCopy")

	End Sub
	''' <summary>
	''' Null or empty names are skipped, because an empty name would tell WPF that every property
	''' changed.
	''' </summary>
	Private Sub RaisePropertyChanged(ByVal propname As String)
		If Not String.IsNullOrEmpty(propname) Then
			RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propname))
		End If
	End Sub

	Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

	Private Sub CopyCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
		' Defaults to disabled, so if the property getter throws, the command stays off.
		e.CanExecute = False

		Try
			e.CanExecute = SelectedItemCanCopy
		Catch ex As Exception
			' no schedule selected
			g_WPFThemes.DebugNotify(ex, Me, "", "")
		End Try

	End Sub

	''' <summary>
	''' Exceptions are reported and swallowed so a failed copy does not escape command routing. The
	''' Finally block closes the trace entry.
	''' </summary>
	Private Sub CopyCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
		Dim hEnter As Integer
		Try
			hEnter = cSPI.MELRADEXEnter("SureSyncUI.CopyCommand_Executed", MELRADEXBase.EnterExitTraceLevels.Normal)
			CopyItemToClipboard()
		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Me, "", "")
		Finally
			cSPI.MELRADEXExit(hEnter)
		End Try

	End Sub

	Private Sub PasteCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
		e.CanExecute = False

		Try
			e.CanExecute = SelectedItemCanPaste
		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Me, "", "")
		End Try
	End Sub

	Private Sub PasteCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
		Dim hEnter As Integer
		Try
			hEnter = cSPI.MELRADEXEnter("SureSyncUI.PasteCommand_Executed", MELRADEXBase.EnterExitTraceLevels.Normal)

			PasteItem()

		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Me, "", "")
		Finally
			cSPI.MELRADEXExit(hEnter)
		End Try
	End Sub


	Private Sub DeleteCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
		e.CanExecute = False

		Try
			e.CanExecute = SelectedItemCanDelete
		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Me, "", "")
		End Try
	End Sub


	Private Sub DeleteCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
		Dim hEnter As Integer
		Try
			hEnter = cSPI.MELRADEXEnter("SureSyncUI.DeleteCommand_Executed", MELRADEXBase.EnterExitTraceLevels.Normal)
			DeleteSyncObject()
		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Me, "", "")
		Finally
			cSPI.MELRADEXExit(hEnter)
		End Try
	End Sub


#End Region

	Private m_TreeMenuItems As TreeViewContextMenuItems = Nothing

	Private m_StatusUpdateLock As New LandaRia.MELRADEXMutexTraced("m_StatusUpdateLock")
	Private m_ControlLoaded As Boolean = False


	Private m_ObjectChangeQueue As New Queue(Of ZendaTec.ObjectChange)
	Private m_ObjChangeQueueLock As Object = New Object()
	''' <summary>
	''' Created unsignaled, so a wait on it blocks until Set is called.
	''' </summary>
	Private m_ObjChangeAvailable As New ManualResetEvent(False)

	''' <summary>
	''' DataContext is set to the control itself, so bindings resolve against its properties, such
	''' as SelectedItemCanCopy.
	''' </summary>
	Public Sub New()

		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.

		DataContext = Me

	End Sub

	Private _SchedulerActive As Boolean? = Nothing
	''' <summary>
	''' Passes the change, the external-signal flag and the parent folder on. Failures are reported,
	''' not rethrown to the raiser.
	''' </summary>
	Private Sub m_DesktopFoldersSet_InternalObjectChanged1(sender As Object, args As DesktopFoldersSet.InteralObjectChangedArgs) Handles m_DesktopFoldersSet.InternalObjectChanged
		Try
			CheckActionsForInternalObjectChange(args.ObjChange, args.ExternalSignalSent, args.ParentFolder)
		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Me, "", "")
		End Try
	End Sub

	''' <summary>
	''' This is called from the shortcut keys....
	''' </summary>
	Public Sub MoveSelectedItem()
		' Does nothing on the SureSync tab or with no selection. For SQL protection objects only
		' schedules move. For sync endpoints, job definitions move through their JobItem and
		' schedules move directly. Any other item type is ignored.
		Try

			' Forward on the command to the main Desktop Treeview control, for this feature...
			' NOTE HERE: new Treeview commands do not support Move or Copy, just Delete and Paste at the moment...
			'						   The reasoning is concerned about accidental Drag and Drop actions as opposed to Copy
			'						   and Paste actions.

			If g_SelectedRibbonTab = MainWindow.SelectedTabType.SureSync Then
				Return
			End If

			If treeObjects.SelectedItem Is Nothing Then
				Return
			End If

			' If the selected item is not a TreeObjectItem, the cast throws and the Catch below
			' handles it.
			Dim CurItem As TreeObjectItem = CType(treeObjects.SelectedItem, TreeObjectItem)
			If CurItem.IsSqlProtectionObject Then
				If CurItem.FolderType <> TreeObjectItem.TreeObjectType.Schedule Then
					Return
				End If
				' A Schedule item is cast to DesktopScheduleItem; if that cast fails, it ends in
				' the Catch.
				CType(CurItem, DesktopScheduleItem).MoveToRoot()

			Else
				If CurItem.IsSyncEndpointObject Then
					If CurItem.FolderType = TreeObjectItem.TreeObjectType.JobDefinitions Then
						CType(CurItem, JobDefinitionItem).JobItem.MoveToRoot()
					ElseIf CurItem.FolderType = TreeObjectItem.TreeObjectType.Schedule Then
						' now we can move Scheduler...
						CType(CurItem, DesktopScheduleItem).MoveToRoot()
					End If
				End If
			End If

		Catch ex As Exception
			' No owning control is passed as the report context.
			g_WPFThemes.DebugNotify(ex, CType(Nothing, ContentControl), "", "")
		End Try
	End Sub

#Region "Layout"

	Public Sub InitializeComponent()
		If _contentLoaded Then
			Return
		End If
		_contentLoaded = True

		gridBody = New System.Windows.Controls.Grid()
		gridBody.ColumnDefinitions.Add(New System.Windows.Controls.ColumnDefinition())
		gridBody.ColumnDefinitions.Add(New System.Windows.Controls.ColumnDefinition())

		treeObjects = New Telerik.Windows.Controls.RadTreeView()
		AddHandler treeObjects.FocusableChanged, AddressOf TreeFocus_Changed

		Dim deleteBinding As New System.Windows.Input.CommandBinding(System.Windows.Input.ApplicationCommands.Delete)
		AddHandler deleteBinding.CanExecute, AddressOf DeleteCommand_CanExecute
		AddHandler deleteBinding.Executed, AddressOf DeleteCommand_Executed
		treeObjects.CommandBindings.Add(deleteBinding)

		Dim copyBinding As New System.Windows.Input.CommandBinding(System.Windows.Input.ApplicationCommands.Copy)
		AddHandler copyBinding.CanExecute, AddressOf CopyCommand_CanExecute
		AddHandler copyBinding.Executed, AddressOf CopyCommand_Executed
		treeObjects.CommandBindings.Add(copyBinding)

		Dim pasteBinding As New System.Windows.Input.CommandBinding(System.Windows.Input.ApplicationCommands.Paste)
		AddHandler pasteBinding.CanExecute, AddressOf PasteCommand_CanExecute
		AddHandler pasteBinding.Executed, AddressOf PasteCommand_Executed
		treeObjects.CommandBindings.Add(pasteBinding)

		TreeContextMenu = New Telerik.Windows.Controls.RadContextMenu()
		AddHandler TreeContextMenu.Opened, AddressOf TreeContextMenu_Opened
		Telerik.Windows.Controls.RadContextMenu.SetContextMenu(treeObjects, TreeContextMenu)

		System.Windows.Controls.Grid.SetColumn(treeObjects, 0)
		gridBody.Children.Add(treeObjects)

		PropControl = New PropertiesControl()
		System.Windows.Controls.Grid.SetColumn(PropControl, 1)
		gridBody.Children.Add(PropControl)

		Content = gridBody
	End Sub

#End Region

End Class

End Namespace
