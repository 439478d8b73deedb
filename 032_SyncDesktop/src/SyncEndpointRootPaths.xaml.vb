' Code-behind for a control that shows a DesktopJobItem's root paths in the rgvRootPaths grid,
' with the job taken from DataContext. It routes add, edit, delete, configure and import commands
' to that job's RootSet. Add starts an in-grid insert, and the AddingNewDataItem handler supplies
' the new row from RootSet.GetNewSyncEndpointPath. The CanExecute handlers enable edit only when
' there is a selected item, and delete only when at least one row is selected. Each Executed
' handler and the AddingNewDataItem handler pass any exception to g_WPFThemes.DebugNotify instead
' of letting it escape.
Imports System.Windows
Imports System.Windows.Input
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView


Namespace SyncDesktop
Public Class SyncEndpointRootPaths
    ''' <summary>
    ''' Set on the first Loaded event so the theme is not reapplied when Loaded fires again.
    ''' </summary>
    Private m_ControlLoaded As Boolean = False

    Private Sub SyncEndpointRootPaths_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        If m_ControlLoaded = False Then
            g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
            g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)
            m_ControlLoaded = True
        End If
    End Sub

    Private Sub AddCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            If DataContext Is Nothing Then Exit Sub

            ' Makes the first column current so the insert row opens there. First throws if the
            ' grid has no GridViewColumn, and the Catch reports that.
            Me.rgvRootPaths.CurrentColumn = Me.rgvRootPaths.Columns.OfType(Of GridViewColumn)().First()
            ' BeginInsert raises AddingNewDataItem, handled below, which supplies the object for
            ' the new row.
            Me.rgvRootPaths.BeginInsert()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' With several rows selected, edit still acts only on SelectedItem, the single current
    ''' selection.
    ''' </summary>
    Private Sub EditCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If Me.rgvRootPaths IsNot Nothing AndAlso Me.rgvRootPaths.SelectedItem IsNot Nothing Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub EditCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            If DataContext Is Nothing Then Exit Sub
            If Me.rgvRootPaths.SelectedItem Is Nothing Then Exit Sub

            ' If DataContext is not a DesktopJobItem, CType throws InvalidCastException, which the
            ' Catch reports.
            Dim curJob As DesktopJobItem = CType(DataContext, DesktopJobItem)

            If curJob Is Nothing Then Exit Sub
            If curJob.RootSet Is Nothing Then Exit Sub

            curJob.RootSet.EditRootPath(CType(Me.rgvRootPaths.SelectedItem, RootPathItem))


        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    Private Sub DeleteCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            If DataContext Is Nothing Then Exit Sub
            If Me.rgvRootPaths.SelectedItems Is Nothing AndAlso Me.rgvRootPaths.SelectedItems.Count = 0 Then Exit Sub

            Dim curJob As DesktopJobItem = CType(DataContext, DesktopJobItem)

            If curJob Is Nothing Then Exit Sub
            If curJob.RootSet Is Nothing Then Exit Sub

            ' ToArray takes a fixed snapshot of the selection, so the list passed to
            ' DeleteRootPaths stays the same even if deleting rows changes SelectedItems.
            curJob.RootSet.DeleteRootPaths(Me.rgvRootPaths.SelectedItems.Cast(Of Object).ToArray)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    Private Sub DeleteCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Delete needs at least one selected row, unlike edit, which needs only SelectedItem.
        If Me.rgvRootPaths IsNot Nothing AndAlso Me.rgvRootPaths.SelectedItems IsNot Nothing AndAlso Me.rgvRootPaths.SelectedItems.Count <> 0 Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub rgvRootPaths_AddingNewDataItem(sender As Object, e As GridViewAddingNewEventArgs) Handles rgvRootPaths.AddingNewDataItem
        Try
            If DataContext Is Nothing Then Exit Sub

            Dim curJob As DesktopJobItem = CType(DataContext, DesktopJobItem)

            ' If RootSet is Nothing, e.NewObject is left as it was.
            If curJob.RootSet IsNot Nothing Then
                e.NewObject = curJob.RootSet.GetNewSyncEndpointPath()
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    Private Sub Configure_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            If e.OriginalSource Is Nothing OrElse DataContext Is Nothing Then Exit Sub

            ' The command comes from a RadButton inside a grid row. The code walks up to that
            ' GridViewRow and uses its DataContext, so the clicked row's RootPathItem is
            ' configured whatever the selection is. A source that is not such a button throws, and
            ' the Catch reports it.
            CType(CType(e.OriginalSource, RadButton).ParentOfType(Of GridViewRow)().DataContext, RootPathItem).EditRootOptions()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    Private Sub ImportClients_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            If DataContext Is Nothing Then Exit Sub

            ' RootSet is not checked here; if it is Nothing, the resulting exception is reported
            ' by the Catch.
            CType(DataContext, DesktopJobItem).RootSet.ImportSyncEndpointRoots()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Theming the grid right after InitializeComponent, rather than on Loaded, means the grid
        ' is styled before it first renders.
        g_WPFThemes.SetRadGridviewTheme(rgvRootPaths)

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
End Namespace
