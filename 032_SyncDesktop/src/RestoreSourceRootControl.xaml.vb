' Hosts a grid of restore root paths and routes Add, Edit and Delete commands to the RootPathSet
' held in DataContext. The CanExecute handlers enable or disable each command from the grid's
' state: Add is allowed only while the grid has no rows, and Edit and Delete need a selected row.
' The Executed handlers check DataContext and the selection again, cast the selected row to
' RootPathItem and hand the change to RootPathSet. Exceptions go to g_WPFThemes.DebugNotify
' instead of propagating.
Imports Telerik.Windows.Controls

Namespace SyncDesktop

Public Class RestoreSourceRootControl
  ''' <summary>
  ''' Makes the Loaded handler apply themes only once, since WPF raises Loaded again whenever the
  ''' control is re-added to the visual tree.
  ''' </summary>
  Private m_ControlLoaded As Boolean = False

  Private Sub RestoreSourceRootControl_Loaded( _
                  ByVal sender As System.Object, _
                  ByVal e As System.Windows.RoutedEventArgs) _
          Handles Me.Loaded
    If m_ControlLoaded Then Return

    g_WPFThemes.SetControlToTheme(Me)
    g_WPFThemes.SetPanelToTheme(panelPage)

    m_ControlLoaded = True
  End Sub

  Private Sub AddCommand_CanExecute(sender As System.Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
    Try
      ' Add starts out enabled, so a missing grid or item collection still allows it; any row
      ' disables it, e.g. Count = 1 gives CanExecute = False.
      e.CanExecute = True
      If rgvRootPaths IsNot Nothing AndAlso rgvRootPaths.Items IsNot Nothing AndAlso
         rgvRootPaths.Items.Count <> 0 Then
        e.CanExecute = False
      End If
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex)
    End Try
  End Sub

  Private Sub AddCommand_Executed(sender As System.Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
    Try
      ' With no DataContext there is no RootPathSet to add to, so the command quietly does
      ' nothing.
      If Me.DataContext Is Nothing Then Return
      DirectCast(Me.DataContext, RootPathSet).AddNewRoot(True)
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me)
    End Try
  End Sub

  Private Sub EditCommand_CanExecute(sender As System.Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
    If rgvRootPaths IsNot Nothing AndAlso
       rgvRootPaths.SelectedItem IsNot Nothing Then
      e.CanExecute = True
    Else
      e.CanExecute = False
    End If
  End Sub

  Private Sub EditCommand_Executed(sender As System.Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
    Try
      If Me.DataContext Is Nothing OrElse rgvRootPaths.SelectedItem Is Nothing Then
        Return
      End If

      DirectCast(Me.DataContext, RootPathSet).EditRootPath(DirectCast(rgvRootPaths.SelectedItem, RootPathItem))

    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me)
    End Try
  End Sub

  Private Sub DeleteCommand_Executed(sender As System.Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
    Try
      ' The selection is checked again because Executed can run without a fresh CanExecute query.
      ' If the selected row is not a RootPathItem, the cast throws and the error goes to
      ' DebugNotify.
      If Me.DataContext Is Nothing OrElse rgvRootPaths.SelectedItem Is Nothing Then
        Return
      End If
      DirectCast(Me.DataContext, RootPathSet).DeleteRootPath(DirectCast(rgvRootPaths.SelectedItem, RootPathItem))
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me)
    End Try
  End Sub

  Private Sub DeleteCommand_CanExecute(sender As System.Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
    If rgvRootPaths IsNot Nothing AndAlso
       rgvRootPaths.SelectedItem IsNot Nothing Then
      e.CanExecute = True
    Else
      e.CanExecute = False
    End If
  End Sub

  Sub New()
    InitializeComponent()
    ' The grid theme is set here because InitializeComponent has just created rgvRootPaths, while
    ' the control and panel themes wait for Loaded.
    g_WPFThemes.SetRadGridviewTheme(rgvRootPaths)
  End Sub
End Class
End Namespace
