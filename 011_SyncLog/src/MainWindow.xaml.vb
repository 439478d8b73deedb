' Code-behind for the ribbon window that shows job log entries. On load, it runs application
' initialisation and quits if that fails, then restores window size, column widths and the detail
' level from the current user's registry key. It also fills the two level-of-detail lists,
' preselects the job filter for g_ExecId, and only then queues RefreshJobList. The other handlers
' serve the ribbon: clearing detail or job filters before reapplying them through
' SetLogDetailsFilter or SetJobFilter, help and about, switching database, and starting a log
' export on a background task. Shared state includes the filter fields, m_LevelOfDetailsOnEntry,
' g_ExecId and g_MainLogForm.
Imports System.ComponentModel
Imports System.Threading
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Windows.Markup
Imports Telerik.Windows
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.Data
Imports GalbeTec
Imports SyncApp
Imports SyncCommon
Imports SyncSQLDBLib
Imports System.Data.Entity
Imports System.Linq
Imports LandaRia
Imports LandaRia.MELRADEXBase
Imports WelreRix
Imports System.Windows
Imports System.Windows.Data
Imports System.Data

Namespace SyncLog
Partial Public Class SyncLog
    Inherits RadRibbonWindow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Startup sequence for the window. The order matters because the registry values and the job
    ''' lookup depend on AppInit having succeeded, and the refresh is queued only after every filter
    ''' is set.
    ''' </summary>
    Private Sub SyncLog_Loaded(sender As Object, e As RoutedEventArgs)
        Dim traceId As Integer
        Try
            traceId = cSPI.MELRADEXEnter("MainWindow.SyncLog_Loaded")
            Dim success As Boolean = False

            ' The global reference is set before initialisation, so code reached from AppInit can
            ' already find this window.
            g_MainLogForm = Me

            'If there is a problem with the license, exit the program
            If New AppInitialize().AppInit Then
                success = True
            End If

            ' On a failed init the handler only raises the terminate flag and returns. The Finally
            ' block still runs the trace exit.
            If success = False Then
                cSPI.MELRADEX_TerminateProgram = True
                Exit Sub
            End If

            MRUDatabaseLoad()
            MRUDatabaseUpdate()

            ' The current execution id is kept so the later refresh can reselect that execution.
            m_SelectedExecIdOnRefresh = g_ExecId

            'Load registry values
            Dim RegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(cSPI.ProductRegBaseKeyWithVer & "\JobLog", True)
            ' A missing key is created so that the later reads and the next save have a key to
            ' use. If creation also fails, the raised error goes to the Catch below and aborts the
            ' rest of the load.
            If RegKey Is Nothing Then
                RegKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(cSPI.ProductRegBaseKeyWithVer & "\JobLog")
                If RegKey Is Nothing Then
                    cSPI.MELRADEX_ErrAttach(1010, SPI_Msg(2872) & cSPI.ProductRegBaseKeyWithVer & "\JobLog")
                    ' Registry Key not found
                    cSPI.MELRADEX_ErrRaise()
                End If
            End If

            ' A missing or non-numeric LogWidth leaves db2 at 0. A stored width of 200 or less
            ' keeps the XAML default size and position.
            Dim db2 As Double
            Double.TryParse(CStr(RegKey.GetValue("LogWidth")), db2)
            If (db2 > 200) Then
                ' Visual Basic passes these properties ByRef by copy-in/copy-out, so each parsed
                ' value is written back to the window property.
                Double.TryParse(CStr(RegKey.GetValue("LogWidth")), Me.Width)
                Double.TryParse(CStr(RegKey.GetValue("LogHeight")), Me.Height)
                Double.TryParse(CStr(RegKey.GetValue("LogLeft")), Me.Left)
                Double.TryParse(CStr(RegKey.GetValue("LogTop")), Me.Top)
            End If
            ' Runs after the stored geometry is applied, so a position saved on another screen
            ' layout is passed through FitOntoScreen.
            WPFScreen.FitOntoScreen(Me)

            ' A missing LogMaximize value defaults to 0, which leaves the window in its normal
            ' state.
            If CInt(RegKey.GetValue("LogMaximize", 0)) <> 0 Then
                Me.WindowState = WindowState.Maximized
            End If

            ' The view filter list runs from the most verbose threshold down to DebugInfoNone, in
            ' that order. Each item pairs a localized label with the EventSeverity value that
            ' becomes LevelOfDetailsFilter.
            Dim levelOfDetailsItem As New LevelOfDetailsFilterItem
            With levelOfDetailsItem
                .DisplayText = SPI_Msg(160) ' "All"
                .Value = LandaRia.MELRADEXBase.EventSeverity.DebugInfoVerbose
            End With
            FileDetailsFilterCollection.Add(levelOfDetailsItem)

            levelOfDetailsItem = New LevelOfDetailsFilterItem
            With levelOfDetailsItem
                .DisplayText = SPI_Msg(161) ' "Notes and above"
                .Value = LandaRia.MELRADEXBase.EventSeverity.DebugInfoDetail
            End With
            FileDetailsFilterCollection.Add(levelOfDetailsItem)

            levelOfDetailsItem = New LevelOfDetailsFilterItem
            With levelOfDetailsItem
                .DisplayText = SPI_Msg(50) ' "Informational and above"
                .Value = LandaRia.MELRADEXBase.EventSeverity.DebugInfoInfo
            End With
            FileDetailsFilterCollection.Add(levelOfDetailsItem)

            levelOfDetailsItem = New LevelOfDetailsFilterItem
            With levelOfDetailsItem
                .DisplayText = SPI_Msg(162) ' "Warnings and above"
                .Value = LandaRia.MELRADEXBase.EventSeverity.DebugInfoWarning
            End With
            FileDetailsFilterCollection.Add(levelOfDetailsItem)

            levelOfDetailsItem = New LevelOfDetailsFilterItem
            With levelOfDetailsItem
                .DisplayText = SPI_Msg(163) ' "Errors only"
                .Value = LandaRia.MELRADEXBase.EventSeverity.DebugInfoError
            End With
            FileDetailsFilterCollection.Add(levelOfDetailsItem)

            levelOfDetailsItem = New LevelOfDetailsFilterItem
            With levelOfDetailsItem
                .DisplayText = SPI_Msg(52) ' "None"
                .Value = LandaRia.MELRADEXBase.EventSeverity.DebugInfoNone
            End With
            FileDetailsFilterCollection.Add(levelOfDetailsItem)

            ' The CollectionViewSource resource declared in the XAML is bound to the list only
            ' after all six items are in it.
            DirectCast(Me.Resources("LevelOfDetailsFilter"), CollectionViewSource).Source = FileDetailsFilterCollection

            ' The delete list pairs its labels with severities one step below the view list. For
            ' example, the label at 5385 maps to DebugInfoInfo, and the last entry maps to
            ' DebugInfoOff.
            levelOfDetailsItem = New LevelOfDetailsFilterItem
            With levelOfDetailsItem
                .DisplayText = SPI_Msg(5383) ' "Notes only"
                .Value = LandaRia.MELRADEXBase.EventSeverity.DebugInfoVerbose
            End With
            LevelOfDetailsToDeleteCollection.Add(levelOfDetailsItem)

            levelOfDetailsItem = New LevelOfDetailsFilterItem
            With levelOfDetailsItem
                .DisplayText = SPI_Msg(5384) ' "Warnings and below"
                .Value = LandaRia.MELRADEXBase.EventSeverity.DebugInfoDetail
            End With
            LevelOfDetailsToDeleteCollection.Add(levelOfDetailsItem)

            levelOfDetailsItem = New LevelOfDetailsFilterItem
            With levelOfDetailsItem
                .DisplayText = SPI_Msg(5385) ' "Errors and below"
                .Value = LandaRia.MELRADEXBase.EventSeverity.DebugInfoInfo
            End With
            LevelOfDetailsToDeleteCollection.Add(levelOfDetailsItem)

            levelOfDetailsItem = New LevelOfDetailsFilterItem
            With levelOfDetailsItem
                .DisplayText = SPI_Msg(3636) ' "None"
                .Value = LandaRia.MELRADEXBase.EventSeverity.DebugInfoWarning
            End With
            LevelOfDetailsToDeleteCollection.Add(levelOfDetailsItem)

            levelOfDetailsItem = New LevelOfDetailsFilterItem
            With levelOfDetailsItem
                .DisplayText = SPI_Msg(5386) ' "Delete all logs"
                .Value = LandaRia.MELRADEXBase.EventSeverity.DebugInfoOff
            End With
            LevelOfDetailsToDeleteCollection.Add(levelOfDetailsItem)

            DirectCast(Me.Resources("LevelOfDetailsToDelete"), CollectionViewSource).Source = LevelOfDetailsToDeleteCollection
            ' levelOfDetailsItem still holds the last item added, the DebugInfoOff entry. As the
            ' fifth item added here, its index is 4, and the delete combo opens on it.
            Dim ItemNo As Integer = LevelOfDetailsToDeleteCollection.IndexOf(levelOfDetailsItem)
            rcbLevelToDelete.SelectedIndex = ItemNo
            ' Width values that are empty or "auto" (any case) are skipped, so the column keeps
            ' its XAML width.
            Dim RegValue As String = CStr(RegKey.GetValue("WidthDate", ""))
            If Not String.IsNullOrEmpty(RegValue) AndAlso String.Compare(RegValue, "auto", True) <> 0 Then
                SetColumnWidth("EventTime", RegValue)
            End If

            RegValue = CStr(RegKey.GetValue("WidthDesc", ""))
            If Not String.IsNullOrEmpty(RegValue) AndAlso String.Compare(RegValue, "auto", True) <> 0 Then
                SetColumnWidth("EventDescription", RegValue)
            End If

            RegValue = CStr(RegKey.GetValue("WidthAgent", ""))
            If Not String.IsNullOrEmpty(RegValue) AndAlso String.Compare(RegValue, "auto", True) <> 0 Then
                SetColumnWidth("AgentName", RegValue)
            End If

            RegValue = CStr(RegKey.GetValue("WidthFileName", ""))
            If Not String.IsNullOrEmpty(RegValue) AndAlso String.Compare(RegValue, "auto", True) <> 0 Then
                SetColumnWidth("FileName", RegValue)
            End If

            ' DetailLevel defaults to DebugInfoInfo when absent. The value is also kept as the
            ' entry level, which ClearDetailFilters_Click restores instead of a fixed default.
            LevelOfDetailsFilter = CType(RegKey.GetValue("DetailLevel", LandaRia.MELRADEXBase.EventSeverity.DebugInfoInfo), EventSeverity)
            m_LevelOfDetailsOnEntry = LevelOfDetailsFilter
            lbLevelOfDetails.SelectedValue = LevelOfDetailsFilter

            ' The key is closed here, so the remaining steps read only the values already loaded.
            RegKey.Close()

            'set the debug operations where FileEventType filter is valid -- only adds, deletes and changes, not (re)setting dirs
            FileEventFilter.Clear()
            ' File event types are collected only when the level is DebugInfoDetail or compares
            ' below it. Above that level FileEventFilter stays empty. Each checked box adds both
            ' its succeeded and dry-run types, except replaces, which has one type.
            If LevelOfDetailsFilter <= LandaRia.MELRADEXBase.EventSeverity.DebugInfoDetail Then
                If chkAdds.IsChecked Then
                    FileEventFilter.Add(MELRADEXBase.FileEventType.FileAddSucceed)
                    FileEventFilter.Add(MELRADEXBase.FileEventType.FileAddDryRun)
                End If
                If chkAlters.IsChecked Then
                    FileEventFilter.Add(MELRADEXBase.FileEventType.FileAlterSucceed)
                    FileEventFilter.Add(MELRADEXBase.FileEventType.FileAlterDryRun)
                End If
                If chkDeletes.IsChecked Then
                    FileEventFilter.Add(MELRADEXBase.FileEventType.FileDeleteSucceed)
                    FileEventFilter.Add(MELRADEXBase.FileEventType.FileDeleteDryRun)
                End If
                If chkReplaces.IsChecked Then
                    FileEventFilter.Add(MELRADEXBase.FileEventType.FileReplace)
                End If
            End If

            ' The website ribbon button binds against this window.
            rrbWebSite.DataContext = Me

            g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, rcbJobs.BorderBrush)

            g_WPFThemes.SetRadGridviewTheme(rgvLog)

            g_WPFThemes.SetPanelToTheme(panelRecentDB, Nothing, Nothing, Nothing)
            g_WPFThemes.SetPanelToTheme(panelFilterJobs, Nothing, Nothing, Nothing)
            g_WPFThemes.SetPanelToTheme(panelFilterDetails, Nothing, Nothing, Nothing)
            g_WPFThemes.SetPanelToTheme(panelEvents, Nothing, Nothing, Nothing)
            g_WPFThemes.SetPanelToTheme(panelLogMaint, Nothing, Nothing, Nothing)

            'If set to automatically open the Job we were running
            If g_ExecId > 0 Then
                ' Look up the Job the log is from

                Using cn As SureSyncEntities = cSyncDBAccess.CreateDBContext()
                    ' Takes the first log row of this execution that names either a schedule or a
                    ' relation. Rows with both ids at 0 cannot say which job to preselect.
                    Dim jobIds = (From l In cn.JobLogs
                                  Where l.ExecId = g_ExecId AndAlso (l.ScheduleId <> 0 OrElse l.RelationId <> 0)
                                  Select l.ScheduleId, l.RelationId).FirstOrDefault
                    If Not jobIds Is Nothing Then
                        ' When a row carries both ids, the schedule wins and the relation filter
                        ' is left alone.
                        If jobIds.ScheduleId <> 0 Then
                            ' It's a schedule
                            JobScheduleFilter = jobIds.ScheduleId
                            cmbJobNameFilter.SelectedValue = JobScheduleFilter
                        ElseIf jobIds.RelationId <> 0 Then
                            ' It's a relation
                            JobRelationFilter = jobIds.RelationId
                            cmbRelationNameFilter.SelectedValue = JobRelationFilter
                        End If
                    End If
                End Using

            End If

            BusyTaskMessage = "Loading log entries..."
            ' BeginInvoke queues the refresh on the dispatcher, so it runs after this handler
            ' returns. By then the busy message and all the filters above are already set.
            Dispatcher.BeginInvoke(Sub() RefreshJobList())

        Catch ex As Exception
            ' Any failure here, including the raised registry error, is reported through
            ' SPI_AssertNotify rather than DebugNotify.
            SPI_AssertNotify(ex)
        Finally
            cSPI.MELRADEXExit(traceId)
        End Try
    End Sub

    ''' <summary>
    ''' Applies a stored width only when the first parse succeeds. An unparsable value leaves the
    ''' column as it is.
    ''' </summary>
    Private Sub SetColumnWidth(ColumnName As String, RegValue As String)
        Dim ColumnWidth As Double
        If Double.TryParse(RegValue, ColumnWidth) Then
            ' Values from 50 to 1000 are applied directly. Values outside that range are treated
            ' as possibly written with '.' as the decimal mark. For example, "150.5" under a
            ' culture whose decimal separator is ',' parses as 1505. It becomes "150,5", reparses
            ' as 150.5 and is applied.
            If (ColumnWidth < 50) OrElse (ColumnWidth > 1000) Then
                'the value may be in terms of the US regional settings.  Parse using the US regional settings
                If RegValue.Contains(".") Then 'the Parse with Double.TryParse fails when these are locale numbers
                    RegValue = RegValue.Replace(".", Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator)
                    If Double.TryParse(RegValue, ColumnWidth) AndAlso (ColumnWidth <= 1000) Then
                        Me.rgvLog.Columns(ColumnName).Width = New GridViewLength(ColumnWidth)
                    Else
                        ' A reparsed value above 1000, or one that still fails to parse, falls
                        ' back to automatic width.
                        Me.rgvLog.Columns(ColumnName).Width = GridViewLength.Auto
                    End If
                Else
                    ' An out-of-range value without a '.' cannot be a misread decimal, so the
                    ' column gets automatic width.
                    Me.rgvLog.Columns(ColumnName).Width = GridViewLength.Auto
                End If
            Else
                Me.rgvLog.Columns(ColumnName).Width = New GridViewLength(ColumnWidth)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Activating a row toggles its details panel. An unset visibility counts as collapsed, so the
    ''' first activation shows the details.
    ''' </summary>
    Private Sub rgvLog_RowActivated(sender As Object, e As RowEventArgs) Handles rgvLog.RowActivated
        Dim gridRow As GridViewRow = TryCast(e.Row, GridViewRow)
        If gridRow IsNot Nothing Then
            If (gridRow.DetailsVisibility Is Nothing) OrElse (gridRow.DetailsVisibility = Visibility.Collapsed) Then
                gridRow.DetailsVisibility = Visibility.Visible
            Else
                gridRow.DetailsVisibility = Visibility.Collapsed
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the same topic as Help_Click, but wrapped in trace calls, with errors reported through
    ''' DebugNotify.
    ''' </summary>
    Private Sub HelpRequested(sender As Object, e As RadRoutedEventArgs)
        Dim traceId As Integer
        Try
            traceId = cSPI.MELRADEXEnter("MainWindow.HelpRequested")
            cSyncCommon.DisplayHelpTopic(m_HelpTopicId)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(traceId)
        End Try
    End Sub

    Private Sub Help_Click(sender As Object, e As RoutedEventArgs)

        cSyncCommon.DisplayHelpTopic(m_HelpTopicId)

    End Sub

    ''' <summary>
    ''' Picks the product label from cSPI.ProductCategory and builds the version text from
    ''' SPI_ProductVersion plus the executing assembly's file build number.
    ''' </summary>
    Private Sub About_Click(sender As Object, e As RoutedEventArgs)
        Dim traceId As Integer
        Try
            traceId = cSPI.MELRADEXEnter("MainWindow.About_Click")

            Dim productName As String
            If cSPI.ProductCategory = LandaRia.MELRADEXBase.ProductCategories.SureMirror Then
                productName = SPI_Msg(3994)
            ElseIf cSPI.ProductCategory = LandaRia.MELRADEXBase.ProductCategories.SureSyncEndpoint Then
                productName = "SureSync Endpoint"
            Else
                productName = SPI_Msg(3415)
            End If

            ' Use the same as at startup, so that if it's Suite no need to prompt the user for product
            Dim aboutWindow As New About(cSPI)
            aboutWindow.Owner = Me
            ' The year range ends with the current year, taken from Now at the time of the call.
            aboutWindow.DisplayAbout(cSPI.ProductName, productName, "1997-" + Year(Now()).ToString(), SPI_ProductVersion() & " (" & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileBuildPart & ")", "")
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try
        ' The exit trace call comes after the Try instead of in a Finally. It is still reached
        ' because the Catch handles every Exception.
        cSPI.MELRADEXExit(traceId)
    End Sub

    Private Sub Website_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' The address is built from cSPI.ProductName and opened through the system's default
            ' handler. A failure to launch goes to DebugNotify.
            System.Diagnostics.Process.Start("http://" + cSPI.ProductName + ".com")
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try
    End Sub

    ''' <summary>
    ''' Marks SelectionChanged as handled, so handlers further along the routed event's path skip
    ''' it.
    ''' </summary>
    Private Sub CancelSelection(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Capture the Selected change event and assume it's handled
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Resets every detail filter control and the level of detail to their start-up state. It then
    ''' reapplies them in a single SetLogDetailsFilter call.
    ''' </summary>
    Private Sub ClearDetailFilters_Click(sender As Object, e As RoutedEventArgs)
        Dim traceId As Integer
        Try
            traceId = cSPI.MELRADEXEnter("MainWindow." & System.Reflection.MethodBase.GetCurrentMethod().Name)

            rdtLogStartDate.SelectedValue = Nothing
            rdtLogEndDate.SelectedValue = Nothing
            txtFileFilter.Text = String.Empty
            ' Restores the level read from the registry at load, not a fixed level.
            LevelOfDetailsFilter = m_LevelOfDetailsOnEntry
            lbLevelOfDetails.SelectedValue = LevelOfDetailsFilter
            chkAdds.IsChecked = True
            chkAlters.IsChecked = True
            chkDeletes.IsChecked = True
            chkReplaces.IsChecked = True
            ' Index 0 selects the first entry in each combo.
            rcbJobFilter.SelectedIndex = 0
            rcbEndpointFilter.SelectedIndex = 0

            ' The controls are reset first, so SetLogDetailsFilter reads the cleared values.
            SetLogDetailsFilter(sender, e)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(traceId)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the job filters and job time range, then reapplies them once through SetJobFilter.
    ''' </summary>
    Private Sub ClearJobFilters_Click(sender As Object, e As RoutedEventArgs)
        Dim traceId As Integer
        Try
            traceId = cSPI.MELRADEXEnter("MainWindow." & System.Reflection.MethodBase.GetCurrentMethod().Name)

            cmbJobNameFilter.SelectedIndex = 0
            cmbRelationNameFilter.SelectedIndex = 0
            rdtJobEndTime.SelectedValue = Nothing
            rdtJobStartTime.SelectedValue = Nothing

            SetJobFilter(sender, e)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(traceId)
        End Try
    End Sub

    ''' <summary>
    ''' Hovering an application menu item closes any sub-popups the ribbon menu has open.
    ''' </summary>
    Private Sub RibbonApplicationMenuItem_Hover(sender As Object, e As RadRoutedEventArgs)
        RibbonBar.ApplicationMenu.HideInternalPopups()
    End Sub

    Private Sub menuExit_Click(sender As Object, e As RoutedEventArgs) Handles menuExit.Click
        Dim traceId As Integer
        Try
            traceId = cSPI.MELRADEXEnter("MainWindow.menuExit_Click")
            ' Closing goes through the normal window close path, so any Closing handlers still
            ' run.
            Me.Close()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(traceId)
        End Try
    End Sub

    Private Sub menuSwitchDB_Click(sender As Object, e As RoutedEventArgs) Handles menuSwitchDB.Click
        Dim traceId As Integer
        Try
            traceId = cSPI.MELRADEXEnter("MainWindow.menuSwitchDB_Click")
            SwitchDatabase()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(traceId)
        End Try
    End Sub

    ''' <summary>
    ''' Asks for the export target and options, then starts the export on a background task. The
    ''' dialog's flag arguments are read after it returns.
    ''' </summary>
    Private Sub menuExport_Click(sender As Object, e As RoutedEventArgs) Handles menuExport.Click
        Dim traceId As Integer
        Try
            traceId = cSPI.MELRADEXEnter("MainWindow.menuExport_Click")
            Dim exportFilename As String
            Dim exportAll As Boolean
            Dim exportSingle As Boolean
            Dim deleteLogs As Boolean

            ' Get the file name and type of output
            Dim exportSelection As New ExportSelectWindow
            exportSelection.Owner = Me
            exportFilename = exportSelection.DisplayExportSelect(exportAll, exportSingle, deleteLogs)
            ' An empty file name means the dialog was cancelled. The Finally block still ends the
            ' trace.
            If Len(exportFilename) = 0 Then
                Exit Sub
            End If

            'Determine if we should export everything in the db or only what has been
            'exported before.  If we have never exported, must export everything.
            Dim ExportFromDate As DateTime = MELRADEXBase.DBDateZero
            If Not exportAll Then
                ExportFromDate = cSyncDBAccess.ControlValueGet("LastLogExportDate", MELRADEXBase.DBDateZero)
            End If

            BusyTaskMessage = "Exporting log entries..."
            ' LongRunning keeps the export off the UI thread and out of the short-task thread
            ' pool. This Try only covers starting the task, so an exception inside ExportLogFiles
            ' is not reported by this Catch.
            m_ExportTask = Task.Factory.StartNew(Sub() ExportLogFiles(ExportFromDate, exportFilename, exportSingle, deleteLogs), TaskCreationOptions.LongRunning)

        Catch Ex As Exception
            g_WPFThemes.DebugNotify(Ex, Me)
        Finally
            cSPI.MELRADEXExit(traceId)
        End Try

    End Sub

End Class

End Namespace
