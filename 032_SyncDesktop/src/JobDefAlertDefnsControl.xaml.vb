' Lets the user add and delete alert filters shown in the rgvWizFilters grid, passing each change
' to the bound data context, which is a job or schedule item. The context's FolderType decides
' whether DesktopJobItem or DesktopScheduleItem gets the call. Editing stays disabled. The grid is
' themed in the constructor and the rest of the control on the first Loaded event.
Imports Telerik.Windows.Controls
Imports SyncCommonLib
Imports LandaRia
Imports System.Windows
Imports System.Windows.Input

Namespace SyncDesktop
Public Class JobDefAlertDefnsControl
    ''' <summary>
    ''' Makes the Loaded handler apply the theme only the first time, because Loaded can fire again
    ''' when the control is re-added to the visual tree.
    ''' </summary>
    Private m_ControlLoaded As Boolean = False

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' set theme
        g_WPFThemes.SetRadGridviewTheme(rgvWizFilters)

    End Sub

    Private Sub JobDefAlertDefnsControl_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If Not m_ControlLoaded Then
            g_WPFThemes.SetControlToTheme(Me)
            m_ControlLoaded = True
        End If
    End Sub

    Private Sub AddCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            If Me.DataContext Is Nothing Then Return

            ' A context whose FolderType is neither Job nor Schedule is left unchanged, and a
            ' failed cast is caught below and reported through DebugNotify.
            If DirectCast(Me.DataContext, TreeObjectItem).FolderType = TreeObjectItem.TreeObjectType.Job Then
                DirectCast(Me.DataContext, DesktopJobItem).AddAlertFilter()
            ElseIf DirectCast(Me.DataContext, TreeObjectItem).FolderType = TreeObjectItem.TreeObjectType.Schedule Then
                DirectCast(Me.DataContext, DesktopScheduleItem).AddAlertFilter()
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This is always false, so controls bound to the edit command stay disabled and do not reach
    ''' the Executed handler.
    ''' </summary>
    Private Sub EditCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = False
    End Sub

    Private Sub EditCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Throw New NotSupportedException
    End Sub

    Private Sub DeleteCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If rgvWizFilters IsNot Nothing AndAlso rgvWizFilters.SelectedItem IsNot Nothing Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub DeleteCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            If Me.DataContext Is Nothing Then Return

            ' Re-checks the selection, so a call with no selected row does nothing instead of
            ' passing Nothing on.
            If rgvWizFilters.SelectedItem Is Nothing Then
                Return
            End If

            If DirectCast(Me.DataContext, TreeObjectItem).FolderType = TreeObjectItem.TreeObjectType.Job Then
                DirectCast(Me.DataContext, DesktopJobItem).DeleteAlertFilters(DirectCast(rgvWizFilters.SelectedItem, AlertDefnItem))

            ElseIf DirectCast(Me.DataContext, TreeObjectItem).FolderType = TreeObjectItem.TreeObjectType.Schedule Then
                DirectCast(Me.DataContext, DesktopScheduleItem).DeleteAlertFilters(DirectCast(rgvWizFilters.SelectedItem, AlertDefnItem))
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub

End Class

End Namespace
