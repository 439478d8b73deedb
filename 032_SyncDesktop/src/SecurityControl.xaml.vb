' Code-behind for a WPF control that shows the security entries of the TreeObjectItem bound as
' DataContext. The add and remove buttons call AddSecurityItem and DeleteSecurityObject on that
' item. Selecting an entry in lbSecurityItems makes it the DataContext of the rgvPermissions grid.
' On the first Load the control is themed and the inherit-security check box is set from the
' item's permissions and folder type.
Imports System.ComponentModel
Imports System.Windows
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Data

Namespace SyncDesktop
Partial Public Class SecurityControl
  Const ModuleName = "SecurityControl"
  Dim m_ControlLoaded As Boolean = False

  Private Sub SecurityControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    Try
      If Not m_ControlLoaded Then
        g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
        g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True)
        If Not Me.DataContext Is Nothing Then
          Dim ti As TreeObjectItem = Me.DataContext
          ' The And leaves only the FullControl bits, and any nonzero result converts to True; if
          ' Permissions holds none of those bits the result is 0, giving False.
          SetSecurityControls(ti.Permissions And PermissionGrantedFlags.FullControl, ti.FolderType)
        End If
        m_ControlLoaded = True
      End If
    Catch ex As Exception                             ' Report error and exit
      g_WPFThemes.DebugNotify(ex, Me)
    End Try
  End Sub

  ''' <summary>
  ''' A root object gets the inherit check box disabled; other objects get it enabled only with full
  ''' control, and otherwise it keeps its current state.
  ''' </summary>
  Private Sub SetSecurityControls(HasFullControl As Boolean, ParentObjType As TreeObjectItem.TreeObjectType)
    Try
      If ParentObjType = TreeObjectItem.TreeObjectType.Root Then
        Me.ckInheritSecurity.IsEnabled = False
      Else
        If HasFullControl Then
          Me.ckInheritSecurity.IsEnabled = True
        End If
      End If
    Catch ex As Exception                             ' Report error and exit
      g_WPFThemes.DebugNotify(ex, Me)
      ' After reporting, the exception is rethrown, so the Loaded handler reports it again and
      ' skips setting m_ControlLoaded, and the next Loaded tries again.
      Throw ex
    End Try
  End Sub

  Private Sub cmdAddSecurity_Click(sender As Object, e As RoutedEventArgs) Handles cmdAddSecurity.Click
    Try
      If Me.DataContext Is Nothing Then Return
      Dim ti As TreeObjectItem = Me.DataContext
      ti.AddSecurityItem()
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me)
    End Try
  End Sub

  Private Sub cmdRemoveSecurity_Click(sender As Object, e As RoutedEventArgs) Handles cmdRemoveSecurity.Click
    Try
      If Me.DataContext Is Nothing Then Return
      Dim ti As TreeObjectItem = Me.DataContext
      ' With no entry selected, nothing is removed.
      If lbSecurityItems.SelectedItem Is Nothing Then Return
      ti.DeleteSecurityObject(lbSecurityItems.SelectedItem)
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me)
    End Try
  End Sub
  Public Sub New()
    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    g_WPFThemes.SetRadGridviewTheme(rgvPermissions)
  End Sub

  Private Sub lbSecurityItems_Loaded(sender As Object, e As RoutedEventArgs) Handles lbSecurityItems.Loaded
    Try
      If Not lbSecurityItems Is Nothing Then
        If lbSecurityItems.SelectedItem Is Nothing Then
          If lbSecurityItems.HasItems Then
            ' The 0, -1, 0 sequence raises SelectionChanged each time and ends with the first
            ' entry selected, so lbSecurityItems_SelectionChanged binds rgvPermissions to it.
            lbSecurityItems.SelectedIndex = 0
            lbSecurityItems.SelectedIndex = -1
            lbSecurityItems.SelectedIndex = 0
          End If
        End If
      End If
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me)
    End Try
  End Sub

  Private Sub lbSecurityItems_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles lbSecurityItems.SelectionChanged
    Dim CurEnter As Integer
    Try
      ' The value from MELRADEXEnter goes to MELRADEXExit in Finally, so each enter is paired with
      ' an exit even on error.
      CurEnter = cSPI.MELRADEXEnter("SecurityControl.lbSecurityItems_SelectionChanged")
      ' A cleared selection has no added items, so the grid is unbound rather than left showing
      ' the previous entry's permissions; only the first added item is ever used.
      If e.AddedItems Is Nothing OrElse e.AddedItems.Count = 0 Then
        Me.rgvPermissions.DataContext = Nothing
        Exit Sub
      End If
      Me.rgvPermissions.DataContext = e.AddedItems(0)
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me)
    Finally
      cSPI.MELRADEXExit(CurEnter)
    End Try
  End Sub

End Class
End Namespace
