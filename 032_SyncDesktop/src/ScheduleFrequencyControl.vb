' Code-behind for a scheduling control that shows a DesktopScheduleItem's weekday, week,
' day-of-month and month patterns as tagged check boxes. User clicks, plus the select-all and
' invert buttons, pass through WritePatternBox into the schedule. ShowPatterns copies the schedule
' back into the boxes whenever the data context changes or the schedule reports a change to a
' pattern property. The control listens only to the PropertyChanged event of its current schedule,
' themes itself on first load, and sets its two retry-time pickers to a 24-hour format.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Telerik.Windows
Imports Telerik.Windows.Controls

Imports LandaRia
Imports ElvaVo
Imports SPIStdBaseWLib
Imports GalbeTec
Imports GalbeTec.MELRADEXThemes
Imports SPIEMailLib
Imports ZendaTec

Imports SyncCommonLib
Imports SyncSQLDBLib
Imports SyncObjSecurityLib

Namespace SyncDesktop
Partial Public Class ScheduleFrequencyControl
    ''' <summary>
    ''' Set after the first Loaded so theming runs once, since WPF raises Loaded again each time the
    ''' control re-enters the visual tree.
    ''' </summary>
    Private m_ControlLoaded As Boolean = False
    ''' <summary>
    ''' Checking a tree item expands it and unchecking collapses it; a Source that is not a
    ''' RadTreeViewItem makes the cast throw, which is reported through DebugNotify.
    ''' </summary>
    Private Sub TreeviewItem_Checked(ByVal sender As System.Object, ByVal e As Telerik.Windows.RadRoutedEventArgs)
        Try
            Dim curItem As RadTreeViewItem = CType(e.Source, RadTreeViewItem)
            curItem.IsExpanded = True
        Catch ex As System.Exception
            Globals.g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub
    Private Sub TreeviewItem_Unchecked(ByVal sender As System.Object, ByVal e As Telerik.Windows.RadRoutedEventArgs)
        Try
            Dim curItem As RadTreeViewItem = CType(e.Source, RadTreeViewItem)
            curItem.IsExpanded = False
        Catch ex As System.Exception
            Globals.g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub
    Private Sub InvertDays_Clicked(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        Try
            ' Only boxes placed directly in GridOfDaysOfMonth are flipped, and each new state is
            ' written to the schedule at once, so a checked day becomes unchecked in both the box
            ' and the pattern.
            For Each cbox As CheckBox In GridOfDaysOfMonth.Children.OfType(Of CheckBox)()
                cbox.IsChecked = Not (cbox.IsChecked)
                WritePatternBox(cbox)
            Next
        Catch ex As System.Exception
            Globals.g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub
    Private Sub SelectAllDays_Clicked(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        Try
            ' Same walk as the invert handler, but forcing every day-of-month box on.
            For Each cbox As CheckBox In GridOfDaysOfMonth.Children.OfType(Of CheckBox)()
                cbox.IsChecked = True
                WritePatternBox(cbox)
            Next
        Catch ex As System.Exception
            Globals.g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub
    Private Sub ScheduleFrequencyControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If (m_ControlLoaded = False) Then
            Globals.g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)

            Globals.g_WPFThemes.SetPanelToTheme(Me.panelPage, Nothing, Nothing, Nothing, True, True, False)
            Globals.g_WPFThemes.SetPanelToTheme(Me.GridOfDaysOfMonth, Nothing, Nothing, Nothing, True, True, False)
            Globals.g_WPFThemes.SetPanelToTheme(Me.panelDays, Nothing, Nothing, Nothing, True, True, False)
            Globals.g_WPFThemes.SetPanelToTheme(Me.panelWeeks, Nothing, Nothing, Nothing, True, True, False)
            Globals.g_WPFThemes.SetPanelToTheme(Me.panelMonths, Nothing, Nothing, Nothing, True, True, False)

            m_ControlLoaded = True
        End If
    End Sub
    ''' <summary>
    ''' The day, week and month boxes carry their pattern position in Tag ("W1" Sunday ... "M12"
    ''' December); a click writes it into the schedule's pattern.
    ''' </summary>
    Private Sub PatternBox_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        Try
            WritePatternBox(TryCast(sender, CheckBox))
        Catch ex As System.Exception
            Globals.g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub
    Private Sub WritePatternBox(ByVal Box As CheckBox)
        Dim Sched As DesktopScheduleItem = TryCast(DataContext, DesktopScheduleItem)
        ' Without a schedule, a box or a string Tag the method returns without writing anything.
        If Sched Is Nothing OrElse Box Is Nothing OrElse TypeOf Box.Tag IsNot String Then Exit Sub
        Dim Position As String = CStr(Box.Tag)
        ' Tag "W3" splits into kind "W" and position 3, and the flag is True only when the box is
        ' checked. A non-numeric suffix makes CInt throw, which the calling handlers catch.
        Sched.SetPatternFlag(Position.Substring(0, 1), CInt(Position.Substring(1)), Box.IsChecked = True)
    End Sub
    Private Sub ShowPatterns()
        Dim Sched As DesktopScheduleItem = TryCast(DataContext, DesktopScheduleItem)
        If Sched Is Nothing Then Exit Sub
        ' Setting IsChecked from code raises Checked but not Click, so this refresh does not write
        ' the same values back through PatternBox_Click.
        For Each PatternPanel As Panel In New Panel() {panelDays, panelWeeks, GridOfDaysOfMonth, panelMonths}
            For Each Box As CheckBox In PatternPanel.Children.OfType(Of CheckBox)()
                If TypeOf Box.Tag Is String Then
                    Dim Position As String = CStr(Box.Tag)
                    Box.IsChecked = Sched.GetPatternFlag(Position.Substring(0, 1), CInt(Position.Substring(1)))
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' The boxes follow the schedule's patterns, also when an edit is cancelled.
    ''' </summary>
    Private Sub ScheduleFrequencyControl_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        Try
            ' Detaching from the old schedule first stops it from refreshing these boxes. A
            ' context that is not a schedule leaves the boxes as they were, because ShowPatterns
            ' exits.
            If TypeOf e.OldValue Is DesktopScheduleItem Then RemoveHandler DirectCast(e.OldValue, DesktopScheduleItem).PropertyChanged, AddressOf Schedule_PropertyChanged
            If TypeOf e.NewValue Is DesktopScheduleItem Then AddHandler DirectCast(e.NewValue, DesktopScheduleItem).PropertyChanged, AddressOf Schedule_PropertyChanged
            ShowPatterns()
        Catch ex As System.Exception
            Globals.g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub
    Private Sub Schedule_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Only these four names trigger a refresh; a null or empty name, or any other property
        ' change, leaves the boxes untouched.
        If {"Weekdays", "Weeks", "DaysOfMonth", "Months"}.Contains(e.PropertyName) Then ShowPatterns()
    End Sub
    Public Sub New()
        InitializeComponent()

        ' Both pickers get the same settings: the en-US culture with a fresh DateTimeFormatInfo
        ' whose short time pattern "HH:mm" shows two-digit 24-hour times, e.g. 14:05 rather than
        ' 2:05 PM.
        Me.rdtTimeBetweenRetries.Culture = New CultureInfo("en-US")
        Me.rdtTimeBetweenRetries.Culture.DateTimeFormat = New DateTimeFormatInfo()
        Me.rdtTimeBetweenRetries.Culture.DateTimeFormat.ShortTimePattern = "HH:mm"

        Me.rdtTimeBetweenRetries2.Culture = New CultureInfo("en-US")
        Me.rdtTimeBetweenRetries2.Culture.DateTimeFormat = New DateTimeFormatInfo()
        Me.rdtTimeBetweenRetries2.Culture.DateTimeFormat.ShortTimePattern = "HH:mm"
    End Sub

End Class
End Namespace
