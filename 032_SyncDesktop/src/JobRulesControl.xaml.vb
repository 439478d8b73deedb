' Code-behind for a rules grid (rgvRules) whose rows are DesktopRuleItem objects, with move-up and
' move-down command handlers. Each CanExecute handler asks the selected row's ParentRuleSet
' whether its RuleNumber can move. Each Executed handler tells the rule set to move the rule and
' then rebinds the grid. A selection change forces WPF to query the commands again. Theming runs
' in the constructor for the grid and once on the first Loaded for the control and panel.
Imports System.Diagnostics.Tracing
Imports System.Security.Cryptography
Imports System.Windows
Imports System.Windows.Ink
Imports System.Windows.Interop
Imports System.Windows.Markup
Imports ValriRiaLib
Imports SPIComServiceSetLib
Imports WelreRix
Imports ZendaTec
Imports SPILicenseLib
Imports SPISQLLib
Imports LandaRia
Imports ElvaVo
Imports GalbeTec
Imports SyncCommonLib
Imports SyncLicenseLib
Imports SyncObjSecurityLib
Imports SyncSQLDBLib
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.Carousel
Imports Telerik.Windows.Controls.RibbonView

Namespace SyncDesktop

Partial Public Class JobRulesControl
    ''' <summary>
    ''' Loaded can fire more than once, for example when the control is taken out of the visual tree
    ''' and put back, so this flag keeps the theming to the first time.
    ''' </summary>
    Private m_ControlLoaded As Boolean = False

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' The grid only exists after InitializeComponent has run, so this call must come after it.
        g_WPFThemes.SetRadGridviewTheme(Me.rgvRules)
    End Sub

#Region "Control Events"
    '++++++++++++++++++++++++++++++++++++++ Control Events ++++++++++++++++++++++++++++++++++++++

    Private Sub JobRulesControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If m_ControlLoaded = False Then
            g_WPFThemes.SetControlToTheme(Me)
            g_WPFThemes.SetPanelToTheme(Me.panelPage)
            m_ControlLoaded = True
        End If
    End Sub

#End Region

    Private Sub MoveUp_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Try
            ' False is set first, so the command stays disabled when nothing is selected or when
            ' the check below throws.
            e.CanExecute = False

            If Not Me.rgvRules Is Nothing AndAlso Not Me.rgvRules.SelectedItem Is Nothing Then
                ' SelectedItem is an Object, so a row that is not a DesktopRuleItem fails here and
                ' goes to the Catch, which leaves the command disabled.
                Dim ruleItem As DesktopRuleItem = Me.rgvRules.SelectedItem
                ' The rule set decides from the rule's number whether it can move, for example
                ' whether the rule is already first.
                e.CanExecute = ruleItem.ParentRuleSet.CanMoveRuleUp(ruleItem.RuleNumber)
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try
    End Sub

    Private Sub MoveUp_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Try
            If Not Me.rgvRules Is Nothing AndAlso Not Me.rgvRules.SelectedItem Is Nothing Then
                Dim ruleItem As DesktopRuleItem = Me.rgvRules.SelectedItem
                ' True selects the upward move, and the Rebind makes the grid show the new order.
                ruleItem.ParentRuleSet.MoveRule(ruleItem.RuleNumber, True)
                Me.rgvRules.Rebind()
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try
    End Sub

    Private Sub MoveDown_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Try
            e.CanExecute = False

            If Not Me.rgvRules Is Nothing AndAlso Not Me.rgvRules.SelectedItem Is Nothing Then
                Dim ruleItem As DesktopRuleItem = Me.rgvRules.SelectedItem
                e.CanExecute = ruleItem.ParentRuleSet.CanMoveRuleDown(ruleItem.RuleNumber)
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try
    End Sub

    Private Sub MoveDown_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Try
            If Not Me.rgvRules Is Nothing AndAlso Not Me.rgvRules.SelectedItem Is Nothing Then
                Dim ruleItem As DesktopRuleItem = Me.rgvRules.SelectedItem
                ' False selects the downward move, the mirror of MoveUp_Executed.
                ruleItem.ParentRuleSet.MoveRule(ruleItem.RuleNumber, False)
                Me.rgvRules.Rebind()
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try
    End Sub

    Private Sub rgvRules_SelectionChanged(sender As Object, e As SelectionChangeEventArgs)
        Try
            ' WPF does not query CanExecute again on its own when the grid selection changes, so
            ' without this the move commands could keep the state they had for the previous row.
            System.Windows.Input.CommandManager.InvalidateRequerySuggested()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try
    End Sub
End Class
End Namespace
