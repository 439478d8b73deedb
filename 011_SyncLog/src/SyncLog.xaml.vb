' Code-behind for a WPF ribbon window that shows job log entries. The user picks a job execution
' from rcbJobs, and the log for it loads into rgvLog through m_JobLogDataProvider's virtual
' collection. The filter handlers store their criteria in properties and queue RefreshJobList or
' RefreshLog on the dispatcher. Sorting rebuilds the provider's virtual list, and deletion runs on
' a background task that refreshes the log when it finishes. Window bounds, column widths and
' detail level persist under the current user's "\JobLog" registry key. Every event handler
' brackets its work with cSPI.MELRADEXEnter/MELRADEXExit and reports exceptions through
' g_WPFThemes.DebugNotify.
Option Explicit On
Option Infer On
Imports System
Imports System.ComponentModel
Imports System.Threading
Imports System.Collections.Generic
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Data.SqlClient
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.Data
Imports Microsoft.Win32
Imports SyncCommonLib.SyncCommandBars
Imports SPICommonSource
Imports LandaRia
Imports ElvaVo
Imports SyncCommonLib

Imports WelreRix

Namespace SyncLog
Partial Public Class SyncLog
    Inherits RadRibbonWindow
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Holds the sort column and direction and builds the VirtualCollection that rgvLog is bound
    ''' to; rgvLog_sorting replaces that binding after each rebuild.
    ''' </summary>
    Private m_JobLogDataProvider As SPIJobLogDataRetriever
    ''' <summary>
    ''' Schedule id of the job list item last chosen in JobSelectionChanged.
    ''' </summary>
    Private m_SelectedScheduleId As Integer
    ''' <summary>
    ''' Job id chosen in rcbJobFilter; 0 means no job is chosen, because SetLogDetailsFilter resets
    ''' it to 0 before reading the combo.
    ''' </summary>
    Private m_JobIdInScheduleFilter As Integer
    ''' <summary>
    ''' Endpoint name taken from rcbEndpointFilter's text; stays empty when the first combo entry or
    ''' no entry is selected.
    ''' </summary>
    Private m_LoggingMachineName As String


    ''' <summary>
    ''' Saves window geometry and column widths when the window closes, then disposes cSPI, so no
    ''' handler can use cSPI after this runs.
    ''' </summary>
    Private Sub MainWindow_Closed(ByVal sender As Object, ByVal e As EventArgs)
        Dim iEnter As Integer

        Try
            iEnter = cSPI.MELRADEXEnter("MainWindow.MainWindow_Closed")

            ' Opens the key writable, creates it if it is missing, and raises an error through
            ' cSPI if creation also fails.
            Dim RegKey As RegistryKey = Registry.CurrentUser.OpenSubKey(cSPI.ProductRegBaseKeyWithVer & "\JobLog", True)
            If (RegKey Is Nothing) Then
                RegKey = Registry.CurrentUser.CreateSubKey(cSPI.ProductRegBaseKeyWithVer & "\JobLog")
                If (RegKey Is Nothing) Then
                    cSPI.MELRADEX_ErrAttach(1010, SPI_Msg(2872) & cSPI.ProductRegBaseKeyWithVer & "\JobLog")
                    cSPI.MELRADEX_ErrRaise()
                End If
            End If

            ' Bounds are written only in the Normal state, so closing while maximized or minimized
            ' keeps the last normal size and position.
            If (Me.WindowState = WindowState.Normal) Then
                RegKey.SetValue("LogWidth", CInt(Me.Width))
                RegKey.SetValue("LogHeight", CInt(Me.Height))
                RegKey.SetValue("LogLeft", CInt(Me.Left))
                RegKey.SetValue("LogTop", CInt(Me.Top))
            End If

            ' A minimized window writes neither value, so the stored LogMaximize flag stays as it
            ' was.
            If (Me.WindowState = Windows.WindowState.Maximized) Then
                RegKey.SetValue("LogMaximize", 1)
            ElseIf (Me.WindowState = WindowState.Normal) Then
                RegKey.SetValue("LogMaximize", 0)
            End If

            ' Column widths are read by each column's unique name, so these four names must match
            ' the grid's column definitions.
            RegKey.SetValue("WidthDate", rgvLog.Columns("EventTime").Width)
            RegKey.SetValue("WidthDesc", rgvLog.Columns("EventDescription").Width)
            RegKey.SetValue("WidthAgent", rgvLog.Columns("AgentName").Width)
            RegKey.SetValue("WidthFileName", rgvLog.Columns("FileName").Width)

            RegKey.Close()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            ' MELRADEXExit still needs cSPI, so it runs before Dispose; afterwards cSPI is
            ' Nothing.
            cSPI.MELRADEXExit(iEnter)
            cSPI.Dispose()
            cSPI = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Switches the log to the chosen job execution by updating g_ExecId and the schedule id, then
    ''' loads the jobs in that schedule before refreshing the log.
    ''' </summary>
    Private Sub JobSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim iEnter As Integer

        Try
            iEnter = cSPI.MELRADEXEnter("MainWindow.JobSelectionChanged")

            ' Exit Sub inside Try still runs Finally, so MELRADEXExit stays paired with
            ' MELRADEXEnter on this early return.
            If (rcbJobs.SelectedItem Is Nothing) Then
                Exit Sub
            End If

            BusyTaskMessage = "Loading log entries..."

            Dim SelectedListItem As JobListItem = DirectCast(rcbJobs.SelectedItem, JobListItem)

            g_ExecId = SelectedListItem.ExecId
            Me.m_SelectedScheduleId = SelectedListItem.ScheduleId
            Dim SchedFlags As SureSyncEnums.SchedulesFlags = SelectedListItem.SchedFlags
            ' Notifies bindings that depend on SelectedItemIsSchedule, because
            ' m_SelectedScheduleId has just changed.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedItemIsSchedule"))

            LoadJobsInSchedule(SchedFlags)

            ' BeginInvoke queues RefreshLog to run after this handler returns, after
            ' LoadJobsInSchedule has already updated the job list.
            Dispatcher.BeginInvoke(Sub() Me.RefreshLog())
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(iEnter)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the schedule, relation and date filters for the job list, then queues RefreshJobList.
    ''' </summary>
    Private Sub SetJobFilter(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim iEnter As Integer

        Try
            iEnter = cSPI.MELRADEXEnter("MainWindow.SetJobFilter")

            BusyTaskMessage = "Updating log filters..."

            ' If either combo has no selection, the cast yields Nothing and the next property
            ' access throws; the Catch below reports that error and no refresh is queued.
            Dim SelectedSchedNameFilterItem As ScheduleNameListItem = DirectCast(cmbJobNameFilter.SelectedItem, ScheduleNameListItem)
            Dim SelectedRelationFilterItem As JobNameListItem = DirectCast(cmbRelationNameFilter.SelectedItem, JobNameListItem)

            JobScheduleFilter = SelectedSchedNameFilterItem.ScheduleId
            JobRelationFilter = SelectedRelationFilterItem.RelationId

            ' An empty picker widens its bound to DBDateZero or DBDateSafeMax, so that bound does
            ' not restrict the list; a chosen local time is converted to UTC.
            JobStartDateFilter = MELRADEXBase.DBDateZero
            If (rdtJobStartTime.SelectedValue.HasValue = True) Then
                JobStartDateFilter = rdtJobStartTime.SelectedValue.Value.ToUniversalTime
            End If
            JobEndDateFilter = MELRADEXBase.DBDateSafeMax
            If (rdtJobEndTime.SelectedValue.HasValue = True) Then
                JobEndDateFilter = rdtJobEndTime.SelectedValue.Value.ToUniversalTime
            End If

            Dispatcher.BeginInvoke(Sub() Me.RefreshJobList())
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(iEnter)
        End Try

    End Sub

    ''' <summary>
    ''' User has changed log details filter
    ''' </summary>
    Private Sub SetLogDetailsFilter(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim iEnter As Integer
        Dim SelectedJobInSchedule As JobInSchedule
        Dim LevelFilterItem As LevelOfDetailsFilterItem

        Try
            iEnter = cSPI.MELRADEXEnter("MainWindow.SetLogDetailsFilter")

            ' Reset before reading, so clearing the job combo removes a previously applied job
            ' filter.
            m_JobIdInScheduleFilter = 0
            If Not rcbJobFilter.SelectedItem Is Nothing Then
                SelectedJobInSchedule = DirectCast(rcbJobFilter.SelectedItem, JobInSchedule)
                m_JobIdInScheduleFilter = SelectedJobInSchedule.JobId
            End If
            ' Index 0 counts as no endpoint filter; any later entry filters by the text the combo
            ' shows.
            If rcbEndpointFilter.SelectedIndex > 0 Then
                m_LoggingMachineName = rcbEndpointFilter.Text
            Else
                m_LoggingMachineName = ""
            End If
            FileNameFilter = txtFileFilter.Text
            LevelFilterItem = DirectCast(lbLevelOfDetails.SelectedItem, LevelOfDetailsFilterItem)
            ' The cast yields Nothing when no level is selected, and reading .Value then throws
            ' into the Catch below, before anything is persisted or refreshed.
            Me.LevelOfDetailsFilter = LevelFilterItem.Value

            Me.EventStartDateFilter = MELRADEXBase.DBDateZero
            If (rdtLogStartDate.SelectedValue.HasValue = True) Then
                Me.EventStartDateFilter = rdtLogStartDate.SelectedValue.Value.ToUniversalTime
            End If
            ' Same widening rule as the event start date, applied to the end date (property name
            ' as declared).
            EventEndDateFitler = MELRADEXBase.DBDateSafeMax
            If (rdtLogEndDate.SelectedValue.HasValue = True) Then
                EventEndDateFitler = rdtLogEndDate.SelectedValue.Value.ToUniversalTime
            End If

            ' Rebuilt on every call. The list is filled only when the detail level is at or below
            ' Info_FileOps. For example, with Adds and Deletes checked it holds FileApply,
            ' DirApply, FileDelete and DirDelete; with nothing checked, or at a higher level, it
            ' stays empty.
            FileEventFilter.Clear()
            If (Me.LevelOfDetailsFilter <= MELRADEXBase.EventSeverity.Info_FileOps) Then
                If (chkAdds.IsChecked.GetValueOrDefault = True) Then
                    FileEventFilter.Add(MELRADEXBase.EventCode.FileApply)
                    FileEventFilter.Add(MELRADEXBase.EventCode.DirApply)
                End If
                If (chkAlters.IsChecked.GetValueOrDefault = True) Then
                    FileEventFilter.Add(MELRADEXBase.EventCode.DirAttrApply)
                    FileEventFilter.Add(MELRADEXBase.EventCode.FileAttrApply)
                End If
                If (chkDeletes.IsChecked.GetValueOrDefault = True) Then
                    FileEventFilter.Add(MELRADEXBase.EventCode.FileDelete)
                    FileEventFilter.Add(MELRADEXBase.EventCode.DirDelete)
                End If
                If (chkReplaces.IsChecked.GetValueOrDefault = True) Then
                    FileEventFilter.Add(MELRADEXBase.EventCode.FileReplace)
                End If
            End If

            ' Stores the chosen detail level as an integer, using the same open-or-create steps as
            ' MainWindow_Closed.
            Dim RegKey As RegistryKey = Registry.CurrentUser.OpenSubKey(cSPI.ProductRegBaseKeyWithVer & "\JobLog", True)
            If (RegKey Is Nothing) Then
                RegKey = Registry.CurrentUser.CreateSubKey(cSPI.ProductRegBaseKeyWithVer & "\JobLog")
                If (RegKey Is Nothing) Then
                    cSPI.MELRADEX_ErrAttach(1010, SPI_Msg(2872) & cSPI.ProductRegBaseKeyWithVer & "\JobLog")
                    cSPI.MELRADEX_ErrRaise()
                End If
            End If
            RegKey.SetValue("DetailLevel", CInt(LevelOfDetailsFilter))
            RegKey.Close()

            ' Without a selected job only the filters are stored; they take effect when
            ' JobSelectionChanged later queues RefreshLog.
            If (rcbJobs.SelectedItem Is Nothing = False) Then
                BusyTaskMessage = "Loading log entries..."
                Dispatcher.BeginInvoke(Sub() Me.RefreshLog())
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(iEnter)
        End Try
    End Sub

    ''' <summary>
    ''' Sorting is done by the data provider, not in memory: the provider's sort settings are
    ''' updated, its virtual list is rebuilt, and the grid is rebound to the new collection.
    ''' </summary>
    Private Sub rgvLog_sorting(ByVal sender As Object, ByVal e As Telerik.Windows.Controls.GridViewSortingEventArgs)
        Dim iEnter As Integer

        Try
            iEnter = cSPI.MELRADEXEnter("MainWindow.rgvLog_sorting")

            BusyTaskMessage = "Sorting log entries..."

            ' The sort column and direction are recorded on the data provider, whose query is
            ' rebuilt in that order. The grid's own sorting event is left to continue.
            m_JobLogDataProvider.SortColumn = e.Column.UniqueName
            m_JobLogDataProvider.SortDirection = e.NewSortingState
            m_JobLogDataProvider.CreateNewVirtualList()
            rgvLog.ItemsSource = m_JobLogDataProvider.VirtualCollection
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            ' The busy message is cleared here because the rebuild finishes within this handler.
            BusyTaskMessage = ""
            cSPI.MELRADEXExit(iEnter)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes log entries in one of three modes, chosen by radio buttons in order: this job, all
    ''' entries, or entries older than a number of days. The delete runs on a background task.
    ''' </summary>
    Private Sub DeleteLogEntries_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim iEnter As Integer

        ' Used when rcbLevelToDelete has no selection (index -1).
        Dim LogLevel As MELRADEXBase.EventSeverity = MELRADEXBase.EventSeverity.Fatal
        Dim ExceptionText As String = ""
        Dim DeleteOneJob As Boolean = False
        Dim DeleteAll As Boolean = False
        Dim OnlyRemoveOldUnsched As Boolean = False
        Dim DeleteBeforeDate As DateTime = MELRADEXBase.DBDateZero

        Try
            iEnter = cSPI.MELRADEXEnter("MainWindow.DeleteLogEntries_Click")

            BusyTaskMessage = "Deleting log entries..."

            If (rcbLevelToDelete.SelectedIndex > -1) Then
                LogLevel = DirectCast(rcbLevelToDelete.SelectedItem, LevelOfDetailsFilterItem).Value
            End If

            If (rbDeleteJob.IsChecked.GetValueOrDefault = True) Then
                DeleteOneJob = True

            ElseIf (rbDeleteAll.IsChecked.GetValueOrDefault = True) Then
                DeleteAll = True
                If (chkDontDeleteUncsheduled.IsChecked.GetValueOrDefault = True) Then
                    OnlyRemoveOldUnsched = True
                End If
            ElseIf (rbDeleteByAge.IsChecked.GetValueOrDefault = True) Then
                ' rnupDays is found by searching rbDeleteByAge's visual tree. For example, 30 days
                ' gives a cutoff of UtcNow minus 30 days. An empty value makes .Value throw, and
                ' the Catch below reports it.
                Dim udDays As RadNumericUpDown = FindVisualChildByName(Of RadNumericUpDown)(rbDeleteByAge, "rnupDays")
                If (udDays IsNot Nothing) Then
                    DeleteBeforeDate = DateTime.UtcNow.AddDays(-udDays.Value.Value)
                Else
                    ExceptionText = SPI_Msg(5381) & SPI_Msg(4721)
                End If
            Else
                ExceptionText = SPI_Msg(5382)
            End If

            ' Validation failures are thrown into this method's own Catch. The busy message is
            ' cleared first because no background task will run.
            If (ExceptionText <> "") Then
                BusyTaskMessage = ""
                Throw New Exception(ExceptionText)
            End If

            ' The task runs off the UI thread and captures the locals built above. Its failures
            ' never reach this method's Catch, so all UI work from inside it goes through
            ' Dispatcher.BeginInvoke.
            Task.Factory.StartNew(Sub()
                                      Dim DbAttempts As Integer = 0
                                      ' Each failure increments DbAttempts and stops once it
                                      ' reaches MaxDbAttempts. With 0, the first failure ends the
                                      ' loop; with 3, three attempts are made in total.
                                      Dim MaxDbAttempts As Integer = 0 'How many times to retry with error
                                      Dim DebugMsg As String = ""
                                      Dim DeletedRowCount As Integer


                                      'Extra: This is a background task, so allow it to retry if it does not work the first time to deal with potential deadlock
                                      While (True)
                                          Try
                                              ' Reset from ExceptionText, which must be empty here
                                              ' because any other value was thrown above. The
                                              ' retry log line uses whatever DebugMsg holds after
                                              ' the failed call.
                                              DebugMsg = ExceptionText
                                              DeleteLogsFromDb(DebugMsg, LogLevel, DeleteOneJob, DeleteAll, OnlyRemoveOldUnsched, DeleteBeforeDate)

                                              ' The refresh is queued only after a successful
                                              ' delete.
                                              Dispatcher.BeginInvoke(New ThreadStart(AddressOf Me.RefreshLog))

                                              Exit While
                                          Catch ex As Exception
                                              DbAttempts += 1
                                              If (DbAttempts >= MaxDbAttempts) Then
                                                  Dim DeleteEx As Exception = ex
                                                  ' The final failure is reported on the UI thread,
                                                  ' which also clears the busy message left set when
                                                  ' deletion started.
                                                  Dispatcher.BeginInvoke(Sub()
                                                                             BusyTaskMessage = ""
                                                                             g_WPFThemes.DebugNotify(DeleteEx, Me)
                                                                         End Sub)
                                                  Exit While
                                              Else
                                                  cSPI.cMELRADEXLog.InsertMsg(DebugMsg & " Retrying")
                                              End If
                                          End Try
                                      End While
                                  End Sub)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(iEnter)
        End Try

    End Sub

    ''' <summary>
    ''' Depth-first search of the visual tree below parent for an element whose Name matches,
    ''' ignoring case. It returns the first match, or Nothing. If the match is not of type T, the
    ''' cast throws; the error is attached and rethrown to the caller.
    ''' </summary>
    Public Shared Function FindVisualChildByName(Of T As System.Windows.DependencyObject)(ByVal parent As System.Windows.DependencyObject,
                                                                                          ByVal name As String) As T
        Dim iEnter As Integer
        Dim FoundChild As T

        FoundChild = Nothing
        Try
            iEnter = cSPI.MELRADEXEnter("MainWindow." & System.Reflection.MethodInfo.GetCurrentMethod.Name)

            For ChildIdx As Integer = 0 To System.Windows.Media.VisualTreeHelper.GetChildrenCount(parent) - 1
                Dim child As System.Windows.DependencyObject = System.Windows.Media.VisualTreeHelper.GetChild(parent, ChildIdx)

                ' Each child is checked before its descendants, so a matching child wins over
                ' deeper matches and over later siblings.
                If (child.GetValue(System.Windows.FrameworkElement.NameProperty).ToString.ToLower = name.ToLower()) Then
                    FoundChild = DirectCast(child, T)
                    Exit For
                End If

                ' Recurses into the child's subtree; the first non-Nothing result ends the loop.
                Dim FoundGrandChild As T = FindVisualChildByName(Of T)(child, name)

                If (FoundGrandChild IsNot Nothing) Then
                    FoundChild = FoundGrandChild
                    Exit For
                End If
            Next
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(iEnter)
        End Try

        Return FoundChild
    End Function

    ''' <summary>
    ''' Opens the help topic set in m_HelpTopicId through cSyncCommon.
    ''' </summary>
    Private Sub CmdHelp_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Dim iEnter As Integer
        Try
            iEnter = cSPI.MELRADEXEnter("MainWindow.CmdHelp_Executed")

            cSyncCommon.DisplayHelpTopic(m_HelpTopicId)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(iEnter)
        End Try

    End Sub

End Class

End Namespace
