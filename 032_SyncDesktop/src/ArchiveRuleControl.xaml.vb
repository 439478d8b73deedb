' Hosts archive rule and interval editing and themes it once, on first load: first the control
' itself, then panelRule and panelIntervals. Each of the four button click handlers reads the
' DataContext inside a Try. Any exception is routed to g_WPFThemes.DebugNotify instead of escaping
' the handler. The help and interval selection handlers have empty bodies.
Imports System.Windows

Namespace SyncDesktop
Public Class ArchiveRuleControl

#Region "Declarations"
    Private m_ControlLoaded As Boolean =
            False
#End Region                                                                                                            ' Declarations
#Region "Event Handlers"
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub                                                                                                                 ' New

    Private Sub ArchiveRuleControl_Loaded(ByVal sender As Object,
                                          ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        ' WPF can raise Loaded again when the control is re-attached; without this guard, the
        ' control and both panels would be re-themed on every re-attach.
        If (Not m_ControlLoaded) Then

            g_WPFThemes.SetControlToTheme(Me,
                                          Nothing,
                                          Nothing,
                                          Nothing,
                                          True)

            ' panelRule and panelIntervals receive identical argument sets, and both are themed
            ' after the control itself.
            g_WPFThemes.SetPanelToTheme(panelRule,
                                        Nothing,
                                        Nothing,
                                        Nothing,
                                        True,
                                        True,
                                        False)

            g_WPFThemes.SetPanelToTheme(panelIntervals,
                                        Nothing,
                                        Nothing,
                                        Nothing,
                                        True,
                                        True,
                                        False)

            ' Set only after all three theming calls return; if any of them throws, the flag stays
            ' False and the next Loaded repeats the whole sequence.
            m_ControlLoaded = True
        End If

    End Sub                                                                                                                 ' ArchiveRuleControl_Loaded

    ''' <summary>
    ''' Has no Handles clause, so it runs only if the XAML binds it to a command.
    ''' </summary>
    Private Sub CmdHelp_Executed(ByVal sender As Object,
                                 ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)

    End Sub                                                                                                                 ' CmdHelp_Executed

    Private Sub Interval_SelectionChanged(sender As Object,
                                          e As Controls.SelectionChangedEventArgs)

    End Sub

    ''' <summary>
    ''' Like the other three click handlers below, it has no Handles clause and runs only through a
    ''' XAML event binding.
    ''' </summary>
    Private Sub NewArchiveRule_Click(sender As Object,
                                     e As RoutedEventArgs)

        ' Any failure becomes a DebugNotify call with Nothing and two empty strings, so the
        ' exception does not propagate out of the click event.
        Try

            Dim viewContext =
                Me.DataContext

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try

    End Sub                                                                                                                 ' NewArchiveRule_Click

    ''' <summary>
    ''' Follows the same Try pattern as NewArchiveRule_Click, reading only the DataContext.
    ''' </summary>
    Private Sub DeleteArchiveRule_Click(sender As Object,
                                        e As RoutedEventArgs)

        Try

            Dim viewContext =
                Me.DataContext

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try

    End Sub                                                                                                                 ' DeleteArchiveRule_Click

    ''' <summary>
    ''' Same structure as the rule handlers above, but tied to the interval button.
    ''' </summary>
    Private Sub NewArchiveRuleInterval_Click(sender As Object,
                                             e As RoutedEventArgs)

        Try

            Dim viewContext =
                Me.DataContext

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try

    End Sub                                                                                                                 ' NewArchiveRuleInterval_Click

    ''' <summary>
    ''' Any exception here is reported through DebugNotify in the same way as in the other three
    ''' click handlers.
    ''' </summary>
    Private Sub DeleteArchiveRuleInterval_Click(sender As Object,
                                                e As RoutedEventArgs)

        Try

            Dim viewContext =
                Me.DataContext

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try

    End Sub                                                                                                                 ' DeleteArchiveRuleInterval_Click

#End Region                                                                                                            ' Event Handlers
End Class
End Namespace
