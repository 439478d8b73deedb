' Hosts a grid of restore destination root paths and passes add, edit and delete requests to the
' RootPathSet set as DataContext. Edit and delete apply to the grid's selected RootPathItem and
' are enabled only while a row is selected. Theming is applied once, on the first load. Exceptions
' from the command handlers are passed to g_WPFThemes.DebugNotify rather than propagated.
Imports System.Windows
Imports System.Windows.Input
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.Controls
Namespace SyncDesktop

''' <summary>
''' Interaction logic for RestoreDestRootsControl.xaml
''' </summary>
Partial Public Class RestoreDestRootsControl
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Guards the one-time theming, because Loaded can fire again when the control re-enters the
    ''' visual tree.
    ''' </summary>
    Private m_ControlLoaded As Boolean = False

    Private Sub RestoreDestRootsControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Not m_ControlLoaded Then
            g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
            g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)
            m_ControlLoaded = True
        End If
    End Sub

    Private Sub AddCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' With no DataContext the command does nothing. A DataContext that is not a
            ' RootPathSet makes the cast throw, and the Catch handles it.
            If Me.DataContext Is Nothing Then Return
            CType(Me.DataContext, RootPathSet).AddNewRoot(False)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub
    Private Sub EditCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' A false result greys out Edit with no selection. The null check covers queries made
        ' before the grid field is assigned.
        If rgvRootPaths IsNot Nothing AndAlso rgvRootPaths.SelectedItem IsNot Nothing Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub
    Private Sub EditCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' The selection is re-checked because it may have been cleared after CanExecute last
            ' ran.
            If Me.DataContext Is Nothing OrElse rgvRootPaths.SelectedItem Is Nothing Then Return
            CType(Me.DataContext, RootPathSet).EditRootPath(CType(rgvRootPaths.SelectedItem, RootPathItem))
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub
    Private Sub DeleteCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' The RootPathSet receives the exact selected item, so a multi-row selection still
            ' deletes only the current SelectedItem.
            If Me.DataContext Is Nothing OrElse rgvRootPaths.SelectedItem Is Nothing Then Return
            CType(Me.DataContext, RootPathSet).DeleteRootPath(CType(rgvRootPaths.SelectedItem, RootPathItem))
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub
    Private Sub DeleteCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If rgvRootPaths IsNot Nothing AndAlso rgvRootPaths.SelectedItem IsNot Nothing Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        g_WPFThemes.SetRadGridviewTheme(Me.rgvRootPaths)

    End Sub

End Class
End Namespace
