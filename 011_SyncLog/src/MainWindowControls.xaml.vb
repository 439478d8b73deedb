' Loads the data behind the log window's controls: the jobs in the selected schedule, the endpoint
' machine names for push/pull schedules, the restored job selection after a refresh, the
' virtualized log rows for the current filters, and the most-recently-used database list from the
' current user's registry. Each routine wraps its work in MELRADEXEnter/MELRADEXExit tracing and
' reports exceptions through DebugNotify instead of rethrowing them. RefreshLog builds its
' retriever from g_ExecId, which ReselectLog sets from the item selected in rcbJobs.
#Region "Imports"

Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.ComponentModel
Imports Microsoft.Win32
Imports LandaRia
Imports ElvaVo.SureSyncEnums
Imports SyncCommonLib.SPICommonSource
Imports System.Collections.ObjectModel


#End Region

#Region "Classes used by the window controls"

Namespace SyncLog
Partial Public Class SyncLog
    Inherits Telerik.Windows.Controls.RadRibbonWindow
    Implements INotifyPropertyChanged

#Region "Declarations"

    ''' <summary>
    ''' The observable collection of jobs that are in the current schedule.
    ''' </summary>
    Private m_JobsInSchedule As ObservableCollection(Of JobInSchedule)

#End Region

#Region "Methods"

    ''' <summary>
    ''' Rebuilds m_JobsInSchedule for m_SelectedScheduleId. It places a "[No Job Filter]" entry
    ''' first, followed by the schedule's jobs sorted by name. SchedFlags decides whether the
    ''' endpoint filter panel is shown and filled.
    ''' </summary>
    Private Sub LoadJobsInSchedule(SchedFlags As SchedulesFlags)
        Dim dwCookie As Integer
        Try
            Const cFUNCTION_NAME As String = "MainWindow.LoadJobsInSchedule"

            dwCookie = cSPI.MELRADEXEnter(cFUNCTION_NAME, MELRADEXBase.EnterExitTraceLevels.Normal)

            m_JobsInSchedule.Clear()
            ' The logging machine filter is reset on every load, so an endpoint chosen for an
            ' earlier schedule does not carry over.
            m_LoggingMachineName = ""
            ' A schedule id of zero or less means no schedule is selected. The job filter returns
            ' to its first entry, the job id filter is set to 0, and the endpoint panel is hidden.
            If m_SelectedScheduleId <= 0 Then
                rcbJobFilter.SelectedIndex = 0
                m_JobIdInScheduleFilter = 0
                panelEndpointFilter.Visibility = Windows.Visibility.Collapsed
            Else
                EndpointMachines.Clear()
                ' Because comparison binds tighter than Not, this reads as "SchedFlags shares at
                ' least one bit with cOnlyPushPull".
                If (Not (SchedFlags And SchedulesFlags.cOnlyPushPull) = 0) Then
                    panelEndpointFilter.Visibility = Windows.Visibility.Visible
                Else
                    panelEndpointFilter.Visibility = Windows.Visibility.Collapsed
                End If
                ' The context is disposed at End Using, so every query is materialized with ToList
                ' inside the block.
                Using db As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)

                    Dim jobLst = (From jd In db.JobDefinitions
                                  Where jd.ScheduleId = m_SelectedScheduleId
                                      Order By jd.RelationJob.RelationName
                                  Select New JobInSchedule() With {.JobId = jd.RelationId, .JobName = jd.RelationJob.RelationName}).ToList()

                    m_JobsInSchedule.Clear()
                    ' JobId 0 matches the value the no-schedule branch stores in
                    ' m_JobIdInScheduleFilter for "no job filter".
                    m_JobsInSchedule.Insert(0,
                                        New JobInSchedule() With {.JobId = 0, .JobName = "[No Job Filter]"})
                    For Each dL In jobLst
                        m_JobsInSchedule.Add(dL)
                        If (Not (SchedFlags And SchedulesFlags.cOnlyPushPull) = 0) Then

                            ' Collects the distinct names of servers that have a root path with
                            ' cSyncDBUpdated set, sorted by name.
                            Dim MachineList = (From rp In db.RootPaths
                                               Join s In db.Servers
                                        On rp.ServerId Equals s.ServerId
                                               Where (rp.Flags And RootPathFlags.cSyncDBUpdated) <> 0
                                               Order By s.ServerName
                                               Select s.ServerName).Distinct.ToList

                            For Each em As String In MachineList
                                ' The same names come back on each pass of the job loop, so this
                                ' check keeps EndpointMachines free of duplicates.
                                If Not EndpointMachines.Contains(em) Then
                                    EndpointMachines.Add(em)
                                End If
                            Next
                        End If
                    Next

                    ' Index 0 is the placeholder entry, so a fresh load always starts with no job
                    ' filter selected.
                    rcbJobFilter.SelectedIndex = 0
                End Using

            End If
            ' Raised on both branches, so bindings to JobsInSchedule re-read the collection even
            ' when it was only cleared.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("JobsInSchedule"))
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.MELRADEXExit(dwCookie)
        End Try
    End Sub

    ''' <summary>
    ''' Restores the rcbJobs selection to the item whose ExecId equals m_SelectedExecIdOnRefresh,
    ''' then copies the selected item's ExecId into g_ExecId.
    ''' </summary>
    Private Sub ReselectLog()
        Dim dwCookie As Integer

        Try

            Const cFUNCTION_NAME As String = "MainWindow.ReselectLog"
            dwCookie = cSPI.MELRADEXEnter(cFUNCTION_NAME, MELRADEXBase.EnterExitTraceLevels.Normal)

            ' A value of -1 means no reselection is pending.
            If m_SelectedExecIdOnRefresh <> -1 Then

                For Each jobLst As JobListItem In rcbJobs.Items
                    If jobLst.ExecId = m_SelectedExecIdOnRefresh Then
                        rcbJobs.SelectedItem = jobLst
                        Exit For
                    End If
                Next jobLst

                ' Reset after one attempt whether or not a match was found, so the request is not
                ' repeated later.
                m_SelectedExecIdOnRefresh = -1
            End If

            ' If nothing is selected, g_ExecId keeps its previous value.
            If rcbJobs.SelectedItem IsNot Nothing Then
                g_ExecId = (DirectCast(rcbJobs.SelectedItem, JobListItem)).ExecId
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            ' Cleared in Finally, so the busy message disappears even when an error occurs.
            BusyTaskMessage = ""
            cSPI.MELRADEXExit(dwCookie)
        End Try
    End Sub

#Region "Load events from file and database for the log."

#Region "Refresh the log to only display the filtered that is selected."

    ''' <summary>
    ''' Replaces the log's data source with a new SPIJobLogDataRetriever for g_ExecId. The old
    ''' retriever is disposed first, so only one is alive at a time.
    ''' </summary>
    Public Sub RefreshLog()
        Dim dwCookie As Integer

        Try

            Const cFUNCTION_NAME As String = "MainWindow.RefreshLog"

            dwCookie = cSPI.MELRADEXEnter(cFUNCTION_NAME, MELRADEXBase.EnterExitTraceLevels.Normal)

            If m_JobLogDataProvider IsNot Nothing Then
                m_JobLogDataProvider.Dispose()
                m_JobLogDataProvider = Nothing
            End If

            m_JobLogDataProvider = New SPIJobLogDataRetriever(g_ExecId)
            With m_JobLogDataProvider
                .LevelOfDetailFilter = LevelOfDetailsFilter
                .EventsEndDateFitler = EventEndDateFitler
                .EventsStartDateFilter = EventStartDateFilter
                .FileEventsFilter = FileEventFilter
                .JobIdInSchedule = m_JobIdInScheduleFilter
                .LoggingMachineName = m_LoggingMachineName
                ' "%" is treated as "match any name" and passed on as an empty filter.
                If FileNameFilter = "%" Then
                    .FileNameFilter = ""
                Else
                    .FileNameFilter = FileNameFilter
                End If
            End With
            ' Runs after all filters have been copied, so the virtual list is built with them
            ' before the grid is bound to it.
            m_JobLogDataProvider.CreateNewVirtualList()
            rgvLog.ItemsSource = m_JobLogDataProvider.VirtualCollection
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            BusyTaskMessage = ""
            cSPI.MELRADEXExit(dwCookie)
        End Try
    End Sub

    ''' <summary>
    ''' Reads DBMRU0, DBMRU1 and so on from the Options key under HKCU into DbMRUList. If the key
    ''' cannot be opened or created, error 1010 is attached and raised, and the Catch block handles
    ''' it.
    ''' </summary>
    Private Sub MRUDatabaseLoad()
        Dim OptionsKey As RegistryKey = Nothing
        Dim dwCookie As Integer

        Try
            Const cFUNCTION_NAME As String = "MainWindow.MRUDatabaseLoad"

            dwCookie = cSPI.MELRADEXEnter(cFUNCTION_NAME, MELRADEXBase.EnterExitTraceLevels.Normal)

            OptionsKey = Registry.CurrentUser.OpenSubKey(cSPI.ProductRegBaseKeyWithVer & "\Options", True)
            If OptionsKey Is Nothing Then
                OptionsKey = Registry.CurrentUser.CreateSubKey(cSPI.ProductRegBaseKeyWithVer & "\Options")
                If OptionsKey Is Nothing Then
                    cSPI.MELRADEX_ErrAttach(1010,
                                            SPI_Msg(2872) & cSPI.ProductRegBaseKeyWithVer &
                                                "\Options",
                                            False, -1, False, MELRADEXBase.EventSeverity.None, MELRADEXBase.EventCategory.None, Nothing, "")
                    cSPI.MELRADEX_ErrRaise()
                End If
            End If

            Dim MruOrder As Integer = 1
            Dim db As String
            Dim dbIndex As Integer = 0
            ' Stops at the first missing or empty value, or once six distinct entries are added
            ' (MruOrder starts at 1 and stops at 7). For example, with DBMRU0 to DBMRU2 set,
            ' reading DBMRU3 returns "" and the loop ends with three items.
            Do
                db = OptionsKey.GetValue("DBMRU" & dbIndex.ToString, "")
                If (Len(db) > 0) Then
                    Dim selectedDb As New MRUDbItem With {.MRUOrder = MruOrder}
                    ' The form "[server]db" is a SQL entry; any other string is used whole as
                    ' JetPath. A "[" with no "]" is skipped, and the index is advanced before
                    ' Continue Do.
                    If db.StartsWith("[") Then
                        Dim servernameEnd As Integer = db.IndexOf("]")
                        If servernameEnd = -1 Then
                            dbIndex += 1
                            Continue Do
                        Else
                            selectedDb.IsSQL = True
                            selectedDb.SqlServerName = db.Substring(1, servernameEnd - 1)
                            selectedDb.SqlDbName = db.Substring(servernameEnd + 1)
                            ' Split is limited to two parts, so "A|B|C" gives server A and
                            ' failover "B|C".
                            If selectedDb.SqlServerName.Contains("|") Then
                                Dim parts = selectedDb.SqlServerName.Split(New Char() {"|"}, 2)
                                selectedDb.SqlServerName = parts(0)
                                selectedDb.SqlFailServer = parts(1)
                            End If
                            ' For example, "Data|x|y" gives SqlDbName Data, Register1 x and
                            ' Register2 y. With any other part count, only the name is kept.
                            If selectedDb.SqlDbName.Contains("|") Then
                                Dim parts = selectedDb.SqlDbName.Split(New Char() {"|"})
                                selectedDb.SqlDbName = parts(0)
                                If parts.Length = 3 Then
                                    selectedDb.Register1 = parts(1)
                                    selectedDb.Register2 = parts(2)
                                End If
                            End If
                        End If
                    Else
                        selectedDb.JetPath = db
                    End If

                    ' This test relies on MRUDbItem's equality. A duplicate is neither added nor
                    ' counted toward MruOrder.
                    If Not DbMRUList.Contains(selectedDb) Then
                        DbMRUList.Add(selectedDb)
                        MruOrder += 1
                    End If
                End If
                dbIndex += 1
            Loop While (MruOrder < 7) AndAlso Not String.IsNullOrEmpty(db)

            CType(Resources("dbMRUView"), System.Windows.Data.CollectionViewSource).Source = DbMRUList
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            ' Closed in Finally, so the registry handle is released even when loading fails.
            If OptionsKey IsNot Nothing Then
                OptionsKey.Close()
                OptionsKey = Nothing
            End If
            cSPI.MELRADEXExit(dwCookie)
        End Try
    End Sub

#End Region

#End Region

#End Region

#Region "Controls used in MainWindow.xaml"

#End Region

End Class
End Namespace
#End Region
