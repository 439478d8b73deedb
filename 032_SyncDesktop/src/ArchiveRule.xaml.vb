' Lets the user pick, create, edit, save, cancel and delete archive rules, and the intervals that
' belong to the selected rule. Loaded builds an ArchiveRuleSet, and the rule combo box lists its
' ArchiveRules. Selecting a rule makes it the DataContext and shows the interval group; selecting
' an interval shows its property grid. Unsaved edits, flagged by ClassChanged, are offered for
' saving when the selection moves away and again when the window closes, while the rule set's
' change events set the enabled state of the save and cancel buttons. Most handlers pair
' cSPI.MELRADEXEnter with MELRADEXExit in a Finally block and report exceptions through
' g_WPFThemes.DebugNotify.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports GalbeTec

Namespace SyncDesktop
Public Class ArchiveRuleForm
  Private Const ModuleName As String = "ArchiveRuleForm"

  ''' <summary>
  ''' Declared WithEvents so ArchiveRuleChanged and ArchiveRuleIntervalChanged reach the two
  ''' handlers near the end; it stays Nothing until Loaded assigns it.
  ''' </summary>
  Private WithEvents m_RuleSet As ArchiveRuleSet

  ''' <summary>
  ''' Runs three close-time checks in order: an unsaved rule, then an unsaved interval, then a rule
  ''' with no intervals. When no rule is selected it returns before any prompt.
  ''' </summary>
  Private Sub ArchiveRule_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
    Dim member As Integer
    Try
      member = cSPI.MELRADEXEnter("ArchiveRuleForm.ArchiveRule_Closing")
      Dim ARItem As ArchiveRuleItem = DirectCast(rcbRuleName.SelectedItem, ArchiveRuleItem)
      Dim ARIItem As ArchiveRuleInterval
      Dim closeResult As Boolean?
      Dim iressult As MsgBoxResult
      If ARItem Is Nothing Then Exit Sub
      ' A DialogResult with no value counts as True. Only a close with DialogResult False, as
      ' CmdCancel_Executed sets, skips the rule-save prompt.
      closeResult = If(DialogResult.HasValue, DialogResult, True)
      If closeResult Is Nothing OrElse closeResult = True Then
        If ARItem.ClassChanged AndAlso closeResult IsNot Nothing Then
          ' Yes writes the rule and No discards its edits. Cancel sets e.Cancel and returns, so
          ' the interval and empty-rule prompts below are not shown.
          iressult = MsgBox(SPI_Msg(2514), MsgBoxStyle.YesNoCancel)
          If iressult = MsgBoxResult.Yes Then
            ARItem.WriteArchiveRule()
          ElseIf iressult = MsgBoxResult.No Then
            ARItem.CancelChanges()
          ElseIf iressult = MsgBoxResult.Cancel Then
            e.Cancel = True
            Exit Sub
          End If
        End If
      End If
      ' The interval prompt does not depend on closeResult. Its Cancel sets e.Cancel without
      ' returning, so the check for a rule with no intervals still runs afterwards.
      ARIItem = DirectCast(lvIntervals.SelectedItem, ArchiveRuleInterval)
      If ARIItem IsNot Nothing AndAlso ARIItem.ClassChanged Then
        iressult = MsgBox(SPI_Msg(4580), MsgBoxStyle.YesNoCancel)
        If iressult = MsgBoxResult.Yes Then
          ARIItem.WriteArchiveRulesInterval()
        ElseIf iressult = MsgBoxResult.No Then
          ARIItem.CancelChanges()
        ElseIf iressult = MsgBoxResult.Cancel Then
          e.Cancel = True
        End If
      End If

      ' For a selected rule with no intervals, Yes cancels the close so intervals can be added. No
      ' removes the rule from the rule set and lets the window close.
      If lvIntervals.Items.Count = 0 Then
        iressult = MsgBox(SPI_Msg(6319) + SPI_Msg(6320) + SPI_Msg(6321), MsgBoxStyle.YesNo)
        If iressult = MsgBoxResult.Yes Then
          e.Cancel = True
        ElseIf iressult = MsgBoxResult.No Then
          m_RuleSet.DeleteArchiveRule(ARItem)
        End If
      End If
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me)
    Finally
      cSPI.MELRADEXExit(member)
    End Try
  End Sub

  Private Sub ArchiveRule_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    Dim member As Integer
    Try
      member = cSPI.MELRADEXEnter("ArchiveRuleForm.ArchiveRule_Loaded")

      Icon = g_MainIcon
      g_WPFThemes.SetWindowToTheme(Me)
      g_WPFThemes.SetPanelToTheme(panelRule)
      g_WPFThemes.SetPanelToTheme(panelIntervals)

      ' A new rule set is built on each load, and the combo box lists that set's ArchiveRules
      ' collection.
      m_RuleSet = New ArchiveRuleSet

      rcbRuleName.ItemsSource = m_RuleSet.ArchiveRules

      ' Rule save and cancel start disabled; btnNewRule_Click or the ArchiveRuleChanged handler
      ' turns them on.
      btnSaveRule.IsEnabled = False
      btnCancelRule.IsEnabled = False

    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me)
    Finally
      cSPI.MELRADEXExit(member)
    End Try
  End Sub

  Private Sub CmdHelp_Executed(sender As Object, e As ExecutedRoutedEventArgs)
    cSyncCommon.DisplayHelpTopic("124")
  End Sub

  ''' <summary>
  ''' Closes with DialogResult False. If the selected rule has unsaved edits, the user must accept
  ''' the confirm, which discards them first; declining keeps the window open. Because DialogResult
  ''' is False, the Closing handler then skips its rule-save prompt.
  ''' </summary>
  Private Sub CmdCancel_Executed(sender As Object, e As ExecutedRoutedEventArgs)
    Try
      If rcbRuleName.SelectedItem IsNot Nothing Then
        Dim ausItem As ArchiveRuleItem = DirectCast(rcbRuleName.SelectedItem, ArchiveRuleItem)

        If ausItem.ClassChanged Then
          If g_WPFThemes.DisplayConfirm(SPI_Msg(2486), Me) Then
            ausItem.CancelChanges()
            Me.DialogResult = False
          End If
        Else
          Me.DialogResult = False
        End If
      Else
        Me.DialogResult = False
      End If
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me)
    End Try

  End Sub

  ''' <summary>
  ''' Settles the rule being left before showing the new one. e.RemovedItems(0) is the rule just
  ''' deselected, and the confirm's answer decides whether its pending edits are written or
  ''' discarded, so a dirty rule is never dropped without a choice.
  ''' </summary>
  Private Sub RuleName_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
    Dim member As Integer
    Try
      member = cSPI.MELRADEXEnter("ArchiveRuleForm.RuleName_SelectionChanged")
      Dim ARItem As ArchiveRuleItem
      If e.RemovedItems IsNot Nothing AndAlso e.RemovedItems.Count <> 0 Then
        ARItem = DirectCast(e.RemovedItems(0), ArchiveRuleItem)
        If ARItem.ClassChanged Then
          If g_WPFThemes.DisplayConfirm(SPI_Msg(2514), Me) Then
            ARItem.WriteArchiveRule()
          Else
            ARItem.CancelChanges()
          End If
        End If
      End If

      ' No rule selected, as before the first pick or after a delete: all rule and interval
      ' editing controls are hidden or disabled.
      If rcbRuleName.SelectedIndex = -1 Then
        gridRuleProperties.Visibility = Windows.Visibility.Hidden
        btnDeleteRule.IsEnabled = False
        btnCancelRule.IsEnabled = False
        btnSaveRule.IsEnabled = False
        grpIntervals.Visibility = Windows.Visibility.Collapsed
        lblNewRuleSave.Visibility = Windows.Visibility.Collapsed
        gridIntervalProperties.Visibility = Windows.Visibility.Hidden
        btnDeleteInterval.IsEnabled = False
      Else
        ' The selected rule becomes the DataContext that the bound property controls read.
        Me.DataContext = DirectCast(rcbRuleName.SelectedItem, ArchiveRuleItem)
        gridRuleProperties.Visibility = Windows.Visibility.Visible
        btnDeleteRule.IsEnabled = True

        ' Clears any interval selection left from the previous rule. The interval grid and delete
        ' button stay off until an interval of this rule is picked.
        lvIntervals.SelectedIndex = -1
        grpIntervals.Visibility = Windows.Visibility.Visible
        lblNewRuleSave.Visibility = Windows.Visibility.Collapsed
        gridIntervalProperties.Visibility = Windows.Visibility.Hidden
        btnDeleteInterval.IsEnabled = False
      End If


    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me)
    Finally
      cSPI.MELRADEXExit(member)
    End Try

  End Sub

  ''' <summary>
  ''' Follows the same pattern as RuleName_SelectionChanged. The interval just deselected has its
  ''' pending edits written or discarded, then the grid and delete button follow whether an interval
  ''' is still selected.
  ''' </summary>
  Private Sub Interval_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
    Dim member As Integer
    Try
      member = cSPI.MELRADEXEnter("ArchiveRuleForm.Interval_SelectionChanged")
      Dim ARIItem As ArchiveRuleInterval
      If e.RemovedItems IsNot Nothing AndAlso e.RemovedItems.Count <> 0 Then
        ARIItem = DirectCast(e.RemovedItems(0), ArchiveRuleInterval)
        If ARIItem.ClassChanged Then
          If g_WPFThemes.DisplayConfirm(SPI_Msg(4580), Me) Then
            ARIItem.WriteArchiveRulesInterval()
          Else
            ARIItem.CancelChanges()
          End If
        End If
      End If

      If lvIntervals.SelectedItem Is Nothing Then
        gridIntervalProperties.Visibility = Windows.Visibility.Hidden
        btnDeleteInterval.IsEnabled = False
      Else
        gridIntervalProperties.Visibility = Windows.Visibility.Visible
        btnDeleteInterval.IsEnabled = True
      End If

    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me)
    Finally
      cSPI.MELRADEXExit(member)
    End Try
  End Sub

  Private Sub btnSaveRule_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveRule.Click
    Dim member As Integer
    Try
      member = cSPI.MELRADEXEnter("ArchiveRuleForm.btnSaveRule_Click")

      If rcbRuleName.SelectedItem IsNot Nothing Then
        ' After the write, the interval group is shown and the label set by btnNewRule_Click is
        ' hidden, so a new rule gets intervals only after its first save.
        DirectCast(rcbRuleName.SelectedItem, ArchiveRuleItem).WriteArchiveRule()
        grpIntervals.Visibility = Windows.Visibility.Visible
        lblNewRuleSave.Visibility = Windows.Visibility.Collapsed
      End If

    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me)
    Finally
      cSPI.MELRADEXExit(member)
    End Try
  End Sub

  ''' <summary>
  ''' Unlike the other handlers, this one attaches any exception with SPI_AssertErrAttach and
  ''' rethrows it instead of reporting it through DebugNotify.
  ''' </summary>
  Private Sub btnDeleteInterval_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteInterval.Click
    Dim member As Integer
    Try
      member = cSPI.MELRADEXEnter("ArchiveRuleForm.btnDeleteInterval_Click")

      If lvIntervals.SelectedItem Is Nothing Then
        g_WPFThemes.DisplayAlert(SPI_Msg(1052), Me)
        Exit Sub
      End If

      ' Expects a rule to be selected whenever an interval is, because the interval is deleted
      ' through its owning rule by its Key.
      DirectCast(rcbRuleName.SelectedItem, ArchiveRuleItem).DeleteInterval(DirectCast(lvIntervals.SelectedItem, ArchiveRuleInterval).Key)

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.MELRADEXExit(member)
    End Try
  End Sub

  Private Sub btnNewInterval_Click(sender As Object, e As RoutedEventArgs) Handles btnNewInterval.Click
    Dim member As Integer
    Try
      member = cSPI.MELRADEXEnter("ArchiveRuleForm.btnNewInterval_Click")
      Dim ARIItem As ArchiveRuleInterval

      ' The new interval returned by the rule is selected through SelectedValue by its Key. Its
      ' save and cancel buttons are enabled at once, before any edit raises a change event.
      ARIItem = DirectCast(rcbRuleName.SelectedItem, ArchiveRuleItem).NewRuleInterval
      lvIntervals.SelectedValue = ARIItem.Key

      btnCancelInterval.IsEnabled = True
      btnSaveInterval.IsEnabled = True

    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me)
    Finally
      cSPI.MELRADEXExit(member)
    End Try
  End Sub

  Private Sub btnNewRule_Click(sender As Object, e As RoutedEventArgs) Handles btnNewRule.Click
    Dim member As Integer
    Try
      member = cSPI.MELRADEXEnter("ArchiveRuleForm.btnNewRule_Click")
      Dim ARItem As ArchiveRuleItem

      ' Selects the new rule through SelectedValue by its ArchiveRuleId. Its interval group stays
      ' collapsed and the save-first label stays visible until btnSaveRule_Click writes it.
      ARItem = m_RuleSet.NewRule
      rcbRuleName.SelectedValue = ARItem.ArchiveRuleId

      btnCancelRule.IsEnabled = True
      btnSaveRule.IsEnabled = True
      grpIntervals.Visibility = Windows.Visibility.Collapsed
      lblNewRuleSave.Visibility = Windows.Visibility.Visible

    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me)
    Finally
      cSPI.MELRADEXExit(member)
    End Try
  End Sub

  Private Sub btnDeleteRule_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteRule.Click
    Dim member As Integer
    Try
      member = cSPI.MELRADEXEnter("ArchiveRuleForm.btnDeleteRule_Click")

      If rcbRuleName.SelectedItem Is Nothing Then
        g_WPFThemes.DisplayAlert(SPI_Msg(4582), Me)
        Exit Sub
      End If

      Dim CRItem As ArchiveRuleItem = DirectCast(rcbRuleName.SelectedItem, ArchiveRuleItem)
      m_RuleSet.DeleteArchiveRule(CRItem)
      ' Leaves no rule selected after the removal, the state in which the rule and interval
      ' editors are hidden.
      rcbRuleName.SelectedIndex = -1

    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me)
    Finally
      cSPI.MELRADEXExit(member)
    End Try
  End Sub

  ''' <summary>
  ''' Every change the rule set reports resets the rule buttons from the selected rule's
  ''' ClassChanged, so save and cancel are on exactly while that rule has unsaved edits. The event
  ''' arguments are not inspected.
  ''' </summary>
  Private Sub m_RuleSet_ArchiveRuleChanged(sender As Object, e As PropertyChangedEventArgs) Handles m_RuleSet.ArchiveRuleChanged
    If rcbRuleName.SelectedItem Is Nothing Then
      btnCancelRule.IsEnabled = False
      btnSaveRule.IsEnabled = False
    Else
      Dim ARItem As ArchiveRuleItem = DirectCast(rcbRuleName.SelectedItem, ArchiveRuleItem)

      btnCancelRule.IsEnabled = ARItem.ClassChanged
      btnSaveRule.IsEnabled = ARItem.ClassChanged
    End If
  End Sub

  ''' <summary>
  ''' Works like the rule handler, but for the selected interval's save and cancel buttons.
  ''' </summary>
  Private Sub m_RuleSet_ArchiveRuleIntervalChanged(sender As Object, e As PropertyChangedEventArgs) Handles m_RuleSet.ArchiveRuleIntervalChanged
    If lvIntervals.SelectedItem Is Nothing Then
      btnCancelInterval.IsEnabled = False
      btnSaveInterval.IsEnabled = False
    Else
      Dim ARIItem As ArchiveRuleInterval = DirectCast(lvIntervals.SelectedItem, ArchiveRuleInterval)

      btnCancelInterval.IsEnabled = ARIItem.ClassChanged
      btnSaveInterval.IsEnabled = ARIItem.ClassChanged
    End If
  End Sub

  ''' <summary>
  ''' Writes only the selected interval. The button state then follows whatever change event the
  ''' rule set raises.
  ''' </summary>
  Private Sub btnSaveInterval_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveInterval.Click
    Dim member As Integer
    Try
      member = cSPI.MELRADEXEnter("ArchiveRuleForm.btnSaveInterval_Click")
      If lvIntervals.SelectedItem IsNot Nothing Then
        DirectCast(lvIntervals.SelectedItem, ArchiveRuleInterval).WriteArchiveRulesInterval()
      End If

    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me)
    Finally
      cSPI.MELRADEXExit(member)
    End Try

  End Sub

  ''' <summary>
  ''' Discards the selected interval's edits. Nothing happens when no interval is selected.
  ''' </summary>
  Private Sub btnCancelInterval_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelInterval.Click
    Dim member As Integer
    Try
      member = cSPI.MELRADEXEnter("ArchiveRuleForm.btnCancelInterval_Click")
      If lvIntervals.SelectedItem IsNot Nothing Then
        DirectCast(lvIntervals.SelectedItem, ArchiveRuleInterval).CancelChanges()
      End If

    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me)
    Finally
      cSPI.MELRADEXExit(member)
    End Try
  End Sub

  ''' <summary>
  ''' On each resize, WPFScreen.FitOntoScreen receives the window and the size-change arguments.
  ''' </summary>
  Private Sub ArchiveRuleForm_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
    WPFScreen.FitOntoScreen(Me, e)
  End Sub
End Class
End Namespace
