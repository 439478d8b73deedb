' Handles routed-command enabling and context-menu behaviour for a sync preview window with a node
' tree and a hierarchical file grid. CanExecute handlers enable commands based on PreviewIsReady,
' the current tree or grid selection, whether the grid has items, or the RunningRestore and
' RunningArchive flags. Executed handlers either expand or collapse the grid hierarchy or pass an
' ArchiveVersion request to ProcessOverrideRequest. The context-menu handlers select the row or
' node under the mouse, so that selection-based commands act on it, and suppress the menu when
' nothing was clicked. Five handlers report exceptions through g_WPFThemes.DebugNotify instead of
' rethrowing them, and two of those also trace entry and exit through cSPI.
#Region " Imports "
Imports System
Imports System.Security.Permissions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Imports Microsoft.Win32
Imports Telerik.Windows
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView

Imports SPIComConstantsLib
Imports SyncPreview.SPICommonSource


#End Region

Namespace SyncPreview
Partial Public Class SyncPreview
    Inherits Telerik.Windows.Controls.RadRibbonWindow
    Implements ComponentModel.INotifyPropertyChanged
#Region " Class Fields "

#End Region
#Region " Controls "

#Region "SyncPreview.MainRibbonBar"
#End Region

#Region "SyncPreview.btnHelp"
#End Region
#Region "SyncPreview.btnAbout"
#End Region
#Region "SyncPreview.btnWebSite"
#End Region


#Region "SyncPreview.menuExit"
#End Region


#Region "SyncPreview.btnRunNow"
#End Region

#Region "SyncPreview.btnCancel"
#End Region

#Region "SyncPreview.btnShowLog"
#End Region

#Region "SyncPreview.Actions"
#End Region

#Region "SyncPreview.btnOverrideDropDown"
#End Region
#Region "SyncPreview.btnFilterItemsDropDown"
#End Region

#Region "SyncPreview.checksItemsToDisplay"
#End Region

#Region "SyncPreview.chkDisplayAdds"
#End Region

#Region "SyncPreview.chkDisplayReplaces"
#End Region
#Region "SyncPreview.chkDisplayDeletes"
#End Region
#Region "SyncPreview.chkDisplayAlters"
#End Region
#Region "SyncPreview.chkDisplaySource"
#End Region
#Region "SyncPreview.chkDisplayNoAction"
#End Region
#Region "SyncPreview.chkDisplayFolders"
#End Region

#Region "SyncPreview.cmdClearAll"
#End Region

#Region "SyncPreview.cmdSetAll"
#End Region

#Region "SyncPreview.btnFilterPathsDropDown"
#End Region

#Region "SyncPreview.panelFilterPaths"
#End Region

#Region "SyncPreview.FilterPathsRelation"
#End Region

#Region "SyncPreview.lbFilterPaths"
#End Region

#Region "SyncPreview.Grid"
#End Region

#Region "SyncPreview.StatusBar"
#End Region
#Region "SyncPreview.BusyIndicator"
#End Region


#Region "SyncPreview.gridPreviewPanes"
#End Region

#Region "SyncPreview.NodesTree"
#End Region

#Region "SyncPreview.FileGrid"
#End Region

#Region "SyncPreview.TreeContextMenu"
#End Region

#End Region
#Region "Properties"
    ''' <summary>
    ''' While this is False, the override-undo command stays disabled whatever is selected.
    ''' </summary>
    Public Property PreviewIsReady As Boolean
#End Region
#Region " Event Handlers for Main Window"
#Region " RibbonBar and Actions "


    ''' <summary>
    ''' The command starts disabled. Once the preview is ready, the parameter string "grid" makes
    ''' enabling depend on the file grid selection, and any other parameter, including none, makes
    ''' it depend on the tree selection. For example, "grid" with two selected rows enables the
    ''' command, and no parameter with an empty tree selection disables it.
    ''' </summary>
    Private Sub OverrideUndoCommand_CanExecute(ByVal sender As System.Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = False
        If Me.PreviewIsReady = True Then
            ' AndAlso short-circuits, so CStr only runs on a parameter that is a non-null String.
            If e.Parameter IsNot Nothing AndAlso
                TypeOf (e.Parameter) Is String AndAlso
                CStr(e.Parameter) = "grid" Then
                e.CanExecute = Me.FileGrid.SelectedItems IsNot Nothing AndAlso
                    Me.FileGrid.SelectedItems.Count <> 0
            Else
                e.CanExecute = Me.NodesTree.SelectedItems IsNot Nothing AndAlso
                    Me.NodesTree.SelectedItems.Count <> 0
            End If
        End If
    End Sub

#Region "Property Changing Events"

#End Region
    Private Sub TreeViewContextMenu_Opened(sender As Object, e As RoutedEventArgs)
        Try
            Dim menu As RadContextMenu = DirectCast(sender, RadContextMenu)

            ' GetClickedElement gives Nothing when the menu was opened over empty space, and the
            ' menu is then closed at once.
            Dim treeViewItem As RadTreeViewItem = menu.GetClickedElement(Of RadTreeViewItem)()

            If treeViewItem Is Nothing Then
                menu.IsOpen = False
                Return
            End If

            ' Selecting the clicked item makes it the target of commands that read
            ' NodesTree.SelectedItems.
            treeViewItem.IsSelected = True
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

#End Region

    Private Sub SelectArchiveVersionCommand_CanExecute(ByVal sender As System.Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' Or evaluates both flags, and the command is enabled while either a restore or an archive
        ' run is active.
        e.CanExecute = Me.RunningRestore Or Me.RunningArchive
    End Sub

    Private Sub SelectArchiveVersionCommand_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim TraceLevel As Integer
        Try
            ' The trace level returned here goes to MELRADEXExit in Finally, so the exit is traced
            ' even if the override request throws.
            TraceLevel = cSPI.MELRADEXEnter("PreviewForm.SelectArchiveVersionCommand_Executed", LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal)

            ProcessOverrideRequest(GlobalsPreview.OverrideMethods.ArchiveVersion, False, True)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.MELRADEXExit(TraceLevel)
        End Try
    End Sub

    Private Sub ExpandAllGridItems_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Me.FileGrid.ExpandAllHierarchyItems()
    End Sub

    Private Sub ExpandAllGridItems_CanExecute(ByVal sender As System.Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = False
        ' The null check covers the command being queried before FileGrid exists; an empty grid
        ' leaves the command disabled.
        If Me.FileGrid IsNot Nothing Then e.CanExecute = Me.FileGrid.HasItems
    End Sub
    Private Sub CollapseAllGridItems_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Me.FileGrid.CollapseAllHierarchyItems()
    End Sub

    Private Sub CollapseAllGridItems_CanExecute(ByVal sender As System.Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = False
        ' Same rule as expand: enabled only when FileGrid exists and has items.
        If Me.FileGrid IsNot Nothing Then e.CanExecute = Me.FileGrid.HasItems
    End Sub

#Region " Filter / Path Panes "

    Private Sub chkFilterItems_Checked(sender As Object, e As RoutedEventArgs)
        ' Only records that a filter checkbox changed; no filtering is done in this handler.
        Me.m_FilterItemsChanged = True
    End Sub


    Private Sub gridPathDetails_SelectionChanged(sender As Object, e As SelectionChangeEventArgs)
        Dim TraceLevel As Integer
        Try
            TraceLevel = cSPI.MELRADEXEnter("PreviewForm.gridPathDetails_SelectionChanged", LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal)

            ' The event source is a nested detail grid, and ParentRow is the outer grid row that
            ' hosts it. If that is Nothing, the resulting exception is caught and reported below.
            Dim newParent As GridViewRow = DirectCast(e.Source, RadGridView).ParentRow
            ' Clearing the outer grid's selection before selecting the parent row moves the main
            ' selection to the row owning the detail grid that was clicked.
            newParent.GridViewDataControl.SelectedItems.Clear()
            newParent.IsSelected = True
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.MELRADEXExit(TraceLevel)
        End Try
    End Sub

    Private Sub gridPathDetails_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
    End Sub

#End Region
#Region " Bottom Grid "

#Region " Grid Details Body Context Menu "

    Private Sub GridViewContextMenu_Opening(sender As Object, e As Telerik.Windows.RadRoutedEventArgs)
        Try
            Dim field As GridViewRow = Nothing
            ' Setting Handled on the Opening event when no row was clicked keeps the menu from
            ' opening over empty grid space.
            field = DirectCast(sender, RadContextMenu).GetClickedElement(Of GridViewRow)()

            If field Is Nothing Then
                e.Handled = True
                Return
            End If

            ' Selecting only when not already selected leaves an existing multi-row selection
            ' alone if it already contains the clicked row.
            If Not field.IsSelected Then
                field.IsSelected = True
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try
    End Sub

#End Region


#End Region


    ''' <summary>
    ''' Same pattern as the grid menu, applied to tree nodes: no clicked node stops the menu,
    ''' otherwise the node is selected first.
    ''' </summary>
    Private Sub TreeContextMenu_Opening(sender As Object, e As RadRoutedEventArgs)
        Try
            Dim node As RadTreeViewItem = Nothing

            node = DirectCast(sender, RadContextMenu).GetClickedElement(Of RadTreeViewItem)()

            If node Is Nothing Then
                e.Handled = True
                Return
            End If

            ' The check avoids re-selecting a node that is already part of the selection.
            If Not node.IsSelected Then
                node.IsSelected = True
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try
    End Sub

#End Region

End Class
End Namespace
