' Hosts a grid of monitor intervals and passes add, edit and delete requests to the
' DesktopScheduleItem set as DataContext, which does the actual work on the chosen
' MonitorInterval. Edit and delete are offered only while the grid has a selected row, and
' activating a row edits it directly. Theming runs once, on the first load. Handler exceptions go
' to g_WPFThemes.DebugNotify instead of escaping into WPF's command routing.
Imports System.Windows
Imports System.Windows.Input
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports System.Windows.Controls.Primitives
Imports System.ComponentModel
Imports LandaRia
Imports SyncObjSecurityLib

Namespace SyncDesktop

''' <summary>
''' Interaction logic for MonitorIntervalsControl.xaml
''' </summary>
Partial Public Class MonitorIntervalsControl
    Inherits System.Windows.Controls.UserControl

    Private Const ModuleName As String = "MonitorIntervalsControl"
    ''' <summary>
    ''' WPF can raise Loaded again each time the control is re-added to the visual tree, so this
    ''' flag keeps the theme calls to the first load.
    ''' </summary>
    Private m_ControlLoaded As Boolean = False

    Private Sub MonitorIntervalsControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Not m_ControlLoaded Then
            g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
            g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)
            m_ControlLoaded = True
        End If
    End Sub

    Private Sub AddCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' With no DataContext there is no schedule item to act on. A DataContext of another
            ' type makes the CType below throw, and the Catch handles it.
            If Me.DataContext Is Nothing Then Return
            CType(Me.DataContext, DesktopScheduleItem).AddNewMonitorInterval()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub
    Private Sub EditCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' A false result disables the bound Edit command whenever nothing is selected. The null
        ' check covers queries that arrive before InitializeComponent has assigned the grid field.
        If rgvIntervals IsNot Nothing AndAlso rgvIntervals.SelectedItem IsNot Nothing Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub
    Private Sub EditCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' The selection is checked again because it can be cleared between the CanExecute
            ' query and execution.
            If Me.DataContext Is Nothing OrElse rgvIntervals.SelectedItem Is Nothing Then Return
            CType(Me.DataContext, DesktopScheduleItem).EditMonitorInterval(CType(rgvIntervals.SelectedItem, MonitorInterval))
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub
    Private Sub DeleteCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If rgvIntervals IsNot Nothing AndAlso rgvIntervals.SelectedItem IsNot Nothing Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub
    Private Sub DeleteCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            If Me.DataContext Is Nothing OrElse rgvIntervals.SelectedItem Is Nothing Then Return
            CType(Me.DataContext, DesktopScheduleItem).DeleteMonitorInterval(CType(rgvIntervals.SelectedItem, MonitorInterval))
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    Private Sub rgvIntervals_RowActivated(sender As Object, e As RowEventArgs) Handles rgvIntervals.RowActivated
        Dim nEntryID As Integer
        Try
            ' The ID returned here is handed to MELRADEXExit in Finally, so every enter is paired
            ' with an exit, even on the early Return or an exception.
            nEntryID = cSPI.MELRADEXEnter(ModuleName & ".rgvIntervals_RowActivated", MELRADEXBase.EnterExitTraceLevels.VerboseIO)
            ' Rows whose DataContext is not a MonitorInterval are ignored, so the cast below
            ' cannot fail.
            If Me.DataContext Is Nothing OrElse e.Row.DataContext Is Nothing _
                    OrElse Not TypeOf e.Row.DataContext Is MonitorInterval Then Return
            ' Marking the event handled stops the grid from processing the activation any further.
            e.Handled = True
            CType(Me.DataContext, DesktopScheduleItem).EditMonitorInterval(CType(e.Row.DataContext, MonitorInterval))
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.MELRADEXExit(nEntryID)
        End Try
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        g_WPFThemes.SetRadGridviewTheme(Me.rgvIntervals)
    End Sub

End Class

End Namespace
