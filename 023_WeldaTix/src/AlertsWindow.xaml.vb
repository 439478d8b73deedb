' Shows a window that lists status alerts for a chosen schedule or job and lets the user mark
' alerts for retry or resolution. The constructor binds the window to a caller-supplied
' AlertsManager. DisplayWindow must run before the window loads, because it fills the schedule
' list and the initial selection key. The Loaded handler restores the saved size from the per-user
' registry, builds the status query and starts a background refresh; the refresh button repeats
' that query build after checking the dates. The actions button gathers marked rows for the
' manager to process on a background task, and closing writes the size back to the same registry
' key.
Imports LandaRia
Imports ElvaVo
Imports SPICommonSource
Imports ZendaTec
Imports System.Threading.Tasks
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports GalbeTec
Imports Microsoft.Win32
Imports WeldaTix.AlertsManager

Public Class AlertsWindow
    Inherits Window

    ''' <summary>
    ''' Prefixed to each ProcName passed to MELRADEXEnter, so trace entries read as
    ''' "AlertsWindow.&lt;procedure&gt;".
    ''' </summary>
    Private Const ModuleName As String = "AlertsWindow"

    ''' <summary>
    ''' Shared with the XAML through DataContext, so the bindings and the handlers here read and
    ''' write the same collections, query object and status properties.
    ''' </summary>
    Private m_AlertsManager As AlertsManager

    ''' <summary>
    ''' Any exception is attached through SPI_AssertErrAttach and rethrown, so a failed construction
    ''' reaches the caller instead of leaving a partly built window.
    ''' </summary>
    Sub New(Icon As ImageSource, cAlertsManager As AlertsManager)
        Const ProcName As String = "New"
        Dim nEnterExitTrace As Integer

        Try

            ' The handle returned here goes to MELRADEXExit in Finally, so every enter is paired
            ' with an exit even when an exception is thrown.
            nEnterExitTrace = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)

            InitializeComponent()

            'Theme the menu and window/child
            Me.Icon = Icon

            ' Must be stored before the DataContext assignment below, which reads this field;
            ' otherwise the bindings would get Nothing.
            m_AlertsManager = cAlertsManager

            'Set the datacontext for the search control
            Me.DataContext = m_AlertsManager


        Catch ex As Exception
            SPICommonSource.SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(nEnterExitTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Fills the state that AlertsWindow_Loaded reads, so it must be called before the window is
    ''' first shown. Errors are reported to the user and not rethrown, so a failure here returns
    ''' quietly to the caller, possibly without showing the window.
    ''' </summary>
    Public Sub DisplayWindow(SchedulerNames As String, ScheduleId As Integer, RuleSetId As Guid, ScheduleList As List(Of ScheduleListItem))

        Const ProcName As String = "DisplayWindow"
        Dim nEnterExitTrace As Integer
        Try

            nEnterExitTrace = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)

            'Build up the schedule combobox
            m_AlertsManager.ScheduleList.Clear()
            For Each item As ScheduleListItem In ScheduleList
                m_AlertsManager.ScheduleList.Add(item)
            Next

            'Set the initial item in the combo list
            If RuleSetId = Guid.Empty Then
                ' The key is the upper-cased scheduler names, a pipe and an id. For example, names
                ' "alpha" and ScheduleId 7 give "ALPHA|7". A non-empty RuleSetId takes precedence
                ' and puts its Guid text after the pipe instead. Loaded assigns this key to
                ' comboSchedules.SelectedValue, so it must match that control's value format.
                m_AlertsManager.InitalKey = SchedulerNames.ToUpperInvariant() & "|" & ScheduleId.ToString()
            Else
                m_AlertsManager.InitalKey = SchedulerNames.ToUpperInvariant() & "|" & RuleSetId.ToString()
            End If

            'Show the window
            Me.Show()

        Catch ex As LandaRia.MELRADEXException
            ' A MELRADEXException shows its user-facing message from MELRADEX_ExceptionMessage.
            ' Any other exception goes to DebugNotify.
            g_WPFThemes.DisplayAlert(MELRADEXException.MELRADEX_ExceptionMessage(ex), Me)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(nEnterExitTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Saves the current size under ProductRegBaseKeyWithVer\SyncStatusE in HKCU, the key that
    ''' AlertsWindow_Loaded reads. The key is opened writable and created if missing. If creation
    ''' fails, error 1010 is raised with message 2872 and the key path, and it ends in DebugNotify.
    ''' The close itself is never cancelled.
    ''' </summary>
    Private Sub AlertsWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        '===================================================================================================
        'AlertsWindow_Closing
        '
        '===================================================================================================

        Const ProcName As String = "AlertsWindow_Closing"
        Dim nEnterExitTrace As Integer

        Dim regKeyGlobalProps As RegistryKey = Nothing

        Try

            nEnterExitTrace = cSPI.MELRADEXEnter(ModuleName & "." & ProcName, MELRADEXBase.EnterExitTraceLevels.Basic)

            'Open the registry key
            regKeyGlobalProps = Registry.CurrentUser.OpenSubKey(cSPI.ProductRegBaseKeyWithVer & "\SyncStatusE", True)
            If regKeyGlobalProps Is Nothing Then
                regKeyGlobalProps = Registry.CurrentUser.CreateSubKey(cSPI.ProductRegBaseKeyWithVer & "\SyncStatusE")
                If regKeyGlobalProps Is Nothing Then
                    Call cSPI.MELRADEX_ErrAttach(1010, SPICommonSource.SPI_Msg(2872) & cSPI.ProductRegBaseKeyWithVer & "\SyncStatusE")
                    cSPI.MELRADEX_ErrRaise()
                End If
            End If

            'Write the Height/Width of the Snapshot Dialog
            cSPI.cMELRADEXLog.InsertMsg(String.Format("AlertsHeight={0}, AlertsWidth={1}", Height, Width), True)
            ' Height and Width are Doubles, and CInt rounds them to whole numbers before storing.
            ' For example, 612.7 is stored as 613.
            regKeyGlobalProps.SetValue("AlertsHeight", CInt(Height))
            regKeyGlobalProps.SetValue("AlertsWidth", CInt(Width))

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            ' Runs on every path, including a failed write, so the registry handle is always
            ' released.
            If regKeyGlobalProps IsNot Nothing Then
                regKeyGlobalProps.Close()
                regKeyGlobalProps = Nothing
            End If
            cSPI.MELRADEXExit(nEnterExitTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Themes the window, selects the initial schedule, widens the date filters, restores the
    ''' stored size and then builds the same query as btnRefresh_Click. Unlike that handler, it
    ''' reports problems through AlertErrorMessage in the window instead of popups.
    ''' </summary>
    Private Sub AlertsWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Const ProcName As String = "AlertsWindow_Loaded"
        Dim nEnterExitTrace As Integer

        Dim regKeyGlobalProps As RegistryKey = Nothing
        Dim nHeight, nWidth As Integer
        Dim e1 As Exception

        Try

            nEnterExitTrace = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)

            g_WPFThemes.SetWindowToTheme(Me)
            g_WPFThemes.SetRadGridviewTheme(gridAlerts)
            g_WPFThemes.SetPanelToTheme(panelFilter, Nothing, Nothing, Nothing)

            If m_AlertsManager.ScheduleList.Count > 0 Then
                ' A SelectedValue that matches an entry changes the selection and so runs
                ' comboSchedules_SelectionChanged, which sets the visibility of the last-execution
                ' option.
                comboSchedules.SelectedValue = m_AlertsManager.InitalKey
            End If
            ' Starting at DBDateZero and ending at DBDateSafeMax gives the widest range, so a
            ' first query without the last-execution option covers all stored times.
            dtFilterStartDate.SelectedValue = New Date?(MELRADEXBase.DBDateZero)
            dtFilterEndDate.SelectedValue = New Date?(MELRADEXBase.DBDateSafeMax)

            'Open the registry key
            regKeyGlobalProps = Registry.CurrentUser.OpenSubKey(cSPI.ProductRegBaseKeyWithVer & "\SyncStatusE", False)
            If regKeyGlobalProps Is Nothing Then
                regKeyGlobalProps = Registry.CurrentUser.CreateSubKey(cSPI.ProductRegBaseKeyWithVer & "\SyncStatusE")
                If regKeyGlobalProps Is Nothing Then
                    Call cSPI.MELRADEX_ErrAttach(1010, SPICommonSource.SPI_Msg(2872) & cSPI.ProductRegBaseKeyWithVer & "\SyncStatusE")
                    cSPI.MELRADEX_ErrRaise()
                End If
            End If

            'Reset size if it is off screen
            WindowState = WindowState.Normal
            ' This inner Try keeps a bad stored value or a fitting failure from stopping the load.
            ' The error is attached and the query still runs.
            Try
                ' The default of 0 stands for "not stored", and only positive values are applied.
                ' A missing AlertsWidth therefore keeps the XAML width.
                nWidth = regKeyGlobalProps.GetValue("AlertsWidth", 0)
                If nWidth > 0 Then
                    Width = nWidth
                End If
                nHeight = regKeyGlobalProps.GetValue("AlertsHeight", 0)
                If nHeight > 0 Then
                    Height = nHeight
                End If

                ' Runs after both stored sizes are applied, so the fitting sees the final restored
                ' size.
                WPFScreen.FitOntoScreen(Me)

            Catch e1
                SPI_AssertErrAttach(e1)
            End Try

            expanderFilters.IsExpanded = False

            ' Clearing before validation means a failed check leaves an empty grid with only the
            ' message shown.
            m_AlertsManager.AlertGridItems.Clear()
            m_AlertsManager.AlertErrorMessage = ""
            If m_AlertsManager.ScheduleList.Count = 0 Then
                m_AlertsManager.AlertErrorMessage = "No jobs are defined to query. "
                ' Exit Sub still runs the Finally block, so the registry key is closed and the
                ' trace exit is recorded.
                Exit Sub
            ElseIf m_AlertsManager.ScheduleList.Count > 0 Then
                ' SelectedItem is Nothing when InitalKey matched no entry, and that case is caught
                ' just below.
                m_AlertsManager.SelectedScheduleListItem = comboSchedules.SelectedItem
            Else
                m_AlertsManager.SelectedScheduleListItem = m_AlertsManager.ScheduleList(0)
            End If

            If m_AlertsManager.SelectedScheduleListItem Is Nothing Then
                m_AlertsManager.AlertErrorMessage = "No job was selected for the query. "
                Exit Sub
            End If

            'Deterime if the columns in the Grid should the server name and schedule.
            If m_AlertsManager.SelectedScheduleListItem.DBGUIDList Is Nothing AndAlso Not m_AlertsManager.SelectedScheduleListItem.ServerName.Contains(Environment.NewLine) Then
                ' The server column is hidden only when the item has no DBGUIDList and its
                ' ServerName holds a single line. In that case the schedule column shows only for
                ' a whole-schedule entry, where both ScheduleId is 0 and RuleSetId is empty. For
                ' example, ScheduleId 5 on one server hides both columns, and ScheduleId 0 with an
                ' empty RuleSetId on one server shows ScheduleName. Any other item shows both
                ' columns.
                gridAlerts.Columns("ServerName").IsVisible = False
                gridAlerts.Columns("ScheduleName").IsVisible = (m_AlertsManager.SelectedScheduleListItem.ScheduleId = 0 AndAlso m_AlertsManager.SelectedScheduleListItem.RuleSetId = Guid.Empty)
            Else
                gridAlerts.Columns("ServerName").IsVisible = True
                gridAlerts.Columns("ScheduleName").IsVisible = True
            End If

            ' The shared query is reset on every run. With the last-execution option set, it adds
            ' Only_TimeLessThanOrEqual and keeps the full range; otherwise the pickers' local
            ' times are converted to UTC. The Resolved and UnResolved flags are ORed in
            ' independently, so both can be set together.
            With m_AlertsManager.StatusAlertQuery
                .Flags = 0
                .HighEventTime = MELRADEXBase.DBDateSafeMax
                .LowEventTime = MELRADEXBase.DBDateZero
                If chkOnlyLastExecution.IsChecked = True Then
                    .Flags = .Flags Or (ZendaTec.StatusAlertQuery.StatusAlertQuery_Flags.Only_TimeLessThanOrEqual)
                Else
                    ' The .Value reads cannot meet Nothing here, because both pickers were given
                    ' dates a few lines above.
                    .HighEventTime = dtFilterEndDate.SelectedValue.Value.ToUniversalTime
                    .LowEventTime = dtFilterStartDate.SelectedValue.Value.ToUniversalTime
                End If
                If chkSelectResolved.IsChecked = True Then .Flags = .Flags Or (ZendaTec.StatusAlertQuery.StatusAlertQuery_Flags.Resolved)
                If chkSelectUnresolved.IsChecked = True Then .Flags = .Flags Or (ZendaTec.StatusAlertQuery.StatusAlertQuery_Flags.UnResolved)
                ' A fresh list is built from the checked filter types each time. If none are
                ' checked, the query is not started and focus moves to the list.
                .AlertTypes = New List(Of MFTEnums.AlertFilter_FilterTypes)
                For Each item As AlertsManager.AlertFilterType In m_AlertsManager.AlertFilterTypes
                    If item.IsChecked Then .AlertTypes.Add(item.ID)
                Next
                If .AlertTypes.Count = 0 Then
                    m_AlertsManager.AlertErrorMessage = "No Alert Types were selected. "
                    listAlertTypes.Focus()
                    Exit Sub
                End If
            End With

            'Do the call to fetching the alerts in the background thread
            m_AlertsManager.BusyTaskMessage = "Loading Alerts..."
            ' BusyTaskMessage is set on the UI thread before RefreshGrid starts on the thread
            ' pool. The task is not awaited, so this handler returns at once and exceptions inside
            ' RefreshGrid do not reach the Catch below.
            Task.Factory.StartNew(Sub() m_AlertsManager.RefreshGrid())

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            If regKeyGlobalProps IsNot Nothing Then
                regKeyGlobalProps.Close()
                regKeyGlobalProps = Nothing
            End If
            cSPI.MELRADEXExit(nEnterExitTrace)
        End Try

    End Sub

    Private Sub AlertsWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged

        ' Applies the screen fitting on every resize, passing the size-change arguments.
        WPFScreen.FitOntoScreen(Me, e)

    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        ' Close raises Closing, so the current size is saved through AlertsWindow_Closing.
        Me.Close()
    End Sub

    ''' <summary>
    ''' Repeats the query build from AlertsWindow_Loaded with a date check first, and reports
    ''' problems as DisplayAlert popups instead of AlertErrorMessage.
    ''' </summary>
    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs) Handles btnRefresh.Click

        Const ProcName As String = "btnRefresh_Click"
        Dim nEnterExitTrace As Integer

        Try

            nEnterExitTrace = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)

            If chkOnlyLastExecution.IsChecked = False Then
                ' An empty picker falls back to the matching full-range bound, so the comparison
                ' and the .Value reads below have dates to work with.
                If dtFilterStartDate.SelectedValue Is Nothing Then dtFilterStartDate.SelectedValue = MELRADEXBase.DBDateZero
                If dtFilterEndDate.SelectedValue Is Nothing Then dtFilterEndDate.SelectedValue = MELRADEXBase.DBDateSafeMax
                ' For example, a start of 10:00 and an end of 09:00 on the same day shows the
                ' alert, moves focus to the end picker and starts no query.
                If dtFilterStartDate.SelectedValue > dtFilterEndDate.SelectedValue Then
                    g_WPFThemes.DisplayAlert("Your filter ending date and time cannot be before the starting date and time. ")
                    dtFilterEndDate.Focus()
                    Exit Sub
                End If
            End If

            expanderFilters.IsExpanded = False

            m_AlertsManager.AlertGridItems.Clear()
            m_AlertsManager.AlertErrorMessage = ""
            If m_AlertsManager.ScheduleList.Count = 0 Then
                g_WPFThemes.DisplayAlert("No jobs are defined to query. ")
                Exit Sub
            ElseIf m_AlertsManager.ScheduleList.Count > 0 Then
                m_AlertsManager.SelectedScheduleListItem = comboSchedules.SelectedItem
            Else
                m_AlertsManager.SelectedScheduleListItem = m_AlertsManager.ScheduleList(0)
            End If

            If m_AlertsManager.SelectedScheduleListItem Is Nothing Then
                g_WPFThemes.DisplayAlert("No job was selected for the query. ")
                Exit Sub
            End If

            'Deterime if the columns in the Grid should the server name and schedule.
            If m_AlertsManager.SelectedScheduleListItem.DBGUIDList Is Nothing AndAlso Not m_AlertsManager.SelectedScheduleListItem.ServerName.Contains(Environment.NewLine) Then
                gridAlerts.Columns("ServerName").IsVisible = False
                gridAlerts.Columns("ScheduleName").IsVisible = (m_AlertsManager.SelectedScheduleListItem.ScheduleId = 0 AndAlso m_AlertsManager.SelectedScheduleListItem.RuleSetId = Guid.Empty)
            Else
                gridAlerts.Columns("ServerName").IsVisible = True
                gridAlerts.Columns("ScheduleName").IsVisible = True
            End If

            With m_AlertsManager.StatusAlertQuery
                .Flags = 0
                .HighEventTime = MELRADEXBase.DBDateSafeMax
                .LowEventTime = MELRADEXBase.DBDateZero
                If chkOnlyLastExecution.IsChecked = True Then
                    .Flags = .Flags Or (ZendaTec.StatusAlertQuery.StatusAlertQuery_Flags.Only_TimeLessThanOrEqual)
                Else
                    .HighEventTime = dtFilterEndDate.SelectedValue.Value.ToUniversalTime
                    .LowEventTime = dtFilterStartDate.SelectedValue.Value.ToUniversalTime
                End If
                If chkSelectResolved.IsChecked = True Then .Flags = .Flags Or (ZendaTec.StatusAlertQuery.StatusAlertQuery_Flags.Resolved)
                If chkSelectUnresolved.IsChecked = True Then .Flags = .Flags Or (ZendaTec.StatusAlertQuery.StatusAlertQuery_Flags.UnResolved)
                .AlertTypes = New List(Of MFTEnums.AlertFilter_FilterTypes)
                For Each item As AlertsManager.AlertFilterType In m_AlertsManager.AlertFilterTypes
                    If item.IsChecked Then .AlertTypes.Add(item.ID)
                Next
                If .AlertTypes.Count = 0 Then
                    g_WPFThemes.DisplayAlert("No Alert Types were selected. ")
                    listAlertTypes.Focus()
                    Exit Sub
                End If
            End With

            'Do the call to fetching the alerts in the background thread
            m_AlertsManager.BusyTaskMessage = "Loading Alerts..."
            Task.Factory.StartNew(Sub() m_AlertsManager.RefreshGrid())

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(nEnterExitTrace)
        End Try

    End Sub

    Private Sub SetActionButtonVisibility()

        For Each item In gridAlerts.Items
        Next

    End Sub
    ''' <summary>
    ''' A ticked box makes the Actions button visible through the manager's ActionsButtonVisibility;
    ''' an unticked or indeterminate box defers to SetActionButtonVisibility.
    ''' </summary>
    Private Sub chkRetry_Checked(sender As Object, e As RoutedEventArgs)


        If CType(sender, CheckBox).IsChecked Then
            m_AlertsManager.ActionsButtonVisibility = Visibility.Visible
        Else

            Call SetActionButtonVisibility()

        End If

    End Sub

    ''' <summary>
    ''' Follows the same rule as chkRetry_Checked, for the resolved checkbox.
    ''' </summary>
    Private Sub chkIsResolved_Checked(sender As Object, e As RoutedEventArgs)


        If CType(sender, CheckBox).IsChecked Then
            m_AlertsManager.ActionsButtonVisibility = Visibility.Visible
        Else

            Call SetActionButtonVisibility()

        End If

    End Sub

    ''' <summary>
    ''' Walks the current grid rows into two lists and hands both to PerformActions on a background
    ''' task.
    ''' </summary>
    Private Sub btnActions_Click(sender As Object, e As RoutedEventArgs) Handles btnActions.Click

        Const ProcName As String = "btnActions_Click"
        Dim nEnterExitTrace As Integer

        Try

            nEnterExitTrace = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)

            Dim actionList As New List(Of AlertGridItem)
            Dim unResolveList As New List(Of AlertGridItem)
            For Each AlertGridItem As AlertGridItem In gridAlerts.Items

                With AlertGridItem
                    ' A row is queued only when it is marked resolved now, is editable and was not
                    ' resolved originally, so rows that were already resolved are not sent again.
                    If .IsResolved AndAlso .IsResolvedEnabled AndAlso Not .IsResolvedOriginal Then unResolveList.Add(AlertGridItem)
                    ' A retry is queued only when the row shows its retry box and that box is
                    ' ticked.
                    If .RetryEventVisibility = Visibility.Visible AndAlso .RetryEvent Then actionList.Add(AlertGridItem)
                End With

            Next
            ' When nothing is marked, the user is alerted and no task starts.
            If actionList.Count = 0 AndAlso unResolveList.Count = 0 Then
                g_WPFThemes.DisplayAlert("No items have been marks with actions. ")
                Exit Sub
            End If

            expanderFilters.IsExpanded = False
            m_AlertsManager.AlertErrorMessage = ""

            'Do the call to fetching the alerts in the background thread
            m_AlertsManager.BusyTaskMessage = "Performing requested actions..."
            ' The lambda captures the two local lists, which are built in full before the task
            ' starts and are not changed here afterwards.
            Task.Factory.StartNew(Sub()
                                      m_AlertsManager.PerformActions(actionList, unResolveList)
                                  End Sub)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(nEnterExitTrace)
        End Try

    End Sub

    Private Sub comboSchedules_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles comboSchedules.SelectionChanged

        Const ProcName As String = "comboSchedules_SelectionChanged"
        Dim nEnterExitTrace As Integer

        Try

            nEnterExitTrace = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)

            Dim item As ScheduleListItem = comboSchedules.SelectedItem
            ' A cleared selection leaves the last-execution option as it is.
            If item Is Nothing Then Exit Sub

            'We only allow the timerange filter if the user selects a schedule only (as a group of backup jobs
            'are considered a "schedule") instead of an individual backup job.
            If item.ScheduleId = 0 AndAlso item.RuleSetId = Guid.Empty Then
                ' For a whole-schedule entry (ScheduleId 0 and empty RuleSetId), the option is
                ' unticked before being collapsed. The query builders read IsChecked even when the
                ' box is hidden, so a hidden but ticked box would still apply the last-execution
                ' flag.
                chkOnlyLastExecution.IsChecked = False
                chkOnlyLastExecution.Visibility = Visibility.Collapsed
            Else
                chkOnlyLastExecution.Visibility = Visibility.Visible
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(nEnterExitTrace)
        End Try

    End Sub

    Private Sub btnCheckRetryAll_Click(sender As Object, e As RoutedEventArgs) Handles btnCheckRetryAll.Click

        Const ProcName As String = "btnCheckRetryAll_Click"
        Dim nEnterExitTrace As Integer

        Try

            nEnterExitTrace = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)

            For Each AlertGridItem As AlertGridItem In gridAlerts.Items
                ' Only rows that show a retry box are changed, and each of them is also marked
                ' resolved, so btnActions_Click can pick them up for both actions.
                If AlertGridItem.RetryEventVisibility = Visibility.Visible Then
                    AlertGridItem.RetryEvent = True
                    AlertGridItem.IsResolved = True
                End If
            Next

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(nEnterExitTrace)
        End Try

    End Sub

    Private Sub btnCheckResolveAll_Click(sender As Object, e As RoutedEventArgs) Handles btnCheckResolveAll.Click

        Const ProcName As String = "btnCheckResolveAll_Click"
        Dim nEnterExitTrace As Integer

        Try

            nEnterExitTrace = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)

            For Each AlertGridItem As AlertGridItem In gridAlerts.Items
                ' Every row is marked, whether or not it is editable. btnActions_Click still
                ' requires IsResolvedEnabled and a false IsResolvedOriginal, so only editable rows
                ' that are newly resolved are sent.
                AlertGridItem.IsResolved = True
            Next

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(nEnterExitTrace)
        End Try

    End Sub

End Class
