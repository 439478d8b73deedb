Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Input
Imports Telerik.Windows.Data
Imports LandaRia

Namespace SyncLog
''' <summary>
''' The window's constructor, its filter and busy-message properties and the handlers the layout names
''' (written from the layout MainWindow.xaml and the code beside them).
''' </summary>
Partial Public Class SyncLog

    Private m_JobScheduleFilter As Integer
    Private m_JobRelationFilter As Integer
    Private m_JobStartDateFilter As DateTime = MELRADEXBase.DBDateZero
    Private m_JobEndDateFilter As DateTime = MELRADEXBase.DBDateSafeMax
    Private m_LogLevelOfDetailsFilter As MELRADEXBase.EventSeverity
    Private m_LogStartDateFilter As DateTime = MELRADEXBase.DBDateZero
    Private m_LogEndDateFilter As DateTime = MELRADEXBase.DBDateSafeMax
    Private m_LogFileNameFilter As String = ""
    Private m_FileDetailsFilterCollection As New ObservableItemCollection(Of LevelOfDetailsFilterItem)
    Private m_DetailsLevelToDeleteCollection As New ObservableItemCollection(Of LevelOfDetailsFilterItem)
    Private m_LevelOfDetailsOnEntry As MELRADEXBase.EventSeverity
    Private m_ExportTask As System.Threading.Tasks.Task
    Private _BusyTaskMessage As String
    Private _BusyProgressMessage As String
    Private _EndpointMachines As New ObservableCollection(Of String)
    Private m_DbMRUList As New ObservableItemCollection(Of MRUDbItem)

    ''' <summary>
    ''' cSPI exists before InitializeComponent (bindings read ProductName); Loaded, Activated and Closed
    ''' are joined after it, so AppInit runs from SyncLog_Loaded.
    ''' </summary>
    Public Sub New()
        cSPI = New LandaRia.MELRADEXBase("SureSync", MELRADEXBase.ProductIds.S0736SPILogFileManager, SPI_ProductVersion(),
            SPI_AssemblyFileVersion(), True, MELRADEXBase.MELRADEXProgramIds.S1523SPILogFileManager)
        cSPI.cMELRADEXLog.LogFileNamePrefix = cSPI.ProductTracePrefix & "SyncLog"
        cSPI.cMELRADEXLog.StartFileNameWithDate = False
        cSPI.cMELRADEXLog.LogStart(True, True)
        cSPIW = New SPIStdBaseWLib.SPIBaseW(cSPI)
        g_WPFThemes = New GalbeTec.WPFTheme(cSPI, System.Windows.Application.Current, "")
        m_SelectedExecIdOnRefresh = -1
        m_HelpTopicId = "61"
        m_JobsInSchedule = New ObservableCollection(Of JobInSchedule)
        m_LoggingMachineName = ""
        m_RefreshJobListExited = New System.Threading.ManualResetEvent(False)

        InitializeComponent()
        g_WPFThemes.SetRadGridviewTheme(rgvLog)
        Me.DataContext = Me

        AddHandler Me.Loaded, AddressOf SyncLog_Loaded
        AddHandler Me.Activated, AddressOf SyncLog_Activated
        AddHandler Me.Closed, AddressOf MainWindow_Closed
    End Sub

    Protected ReadOnly Property FileDetailsFilterCollection As ObservableItemCollection(Of LevelOfDetailsFilterItem)
        Get
            Return m_FileDetailsFilterCollection
        End Get
    End Property

    Protected ReadOnly Property LevelOfDetailsToDeleteCollection As ObservableItemCollection(Of LevelOfDetailsFilterItem)
        Get
            Return m_DetailsLevelToDeleteCollection
        End Get
    End Property

    ''' <summary>
    ''' A non-empty message shows the busy indicator, Nothing or "" hides it; off the dispatcher thread the
    ''' update is queued.
    ''' </summary>
    Public Property BusyTaskMessage As String
        Get
            Return _BusyTaskMessage
        End Get
        Set(value As String)
            _BusyTaskMessage = value
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg("BusyTaskMessage=" & _BusyTaskMessage, True, True)
            End If
            Dim show As Action = Sub()
                                     DetailLogBusyIndicator.IsBusy = Len(_BusyTaskMessage) > 0
                                     lblBusyTaskMessage.Text = _BusyTaskMessage
                                     RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BusyTaskMessage"))
                                 End Sub
            If System.Threading.Thread.CurrentThread Is Me.Dispatcher.Thread Then
                show()
            Else
                Me.Dispatcher.BeginInvoke(show)
            End If
        End Set
    End Property

    Public Property BusyProgressMessage As String
        Get
            Return _BusyProgressMessage
        End Get
        Set(value As String)
            _BusyProgressMessage = value
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg("BusyProgressMessage=" & _BusyProgressMessage, True, True)
            End If
            Dim show As Action = Sub()
                                     lblBusyProgressMessage.Text = _BusyProgressMessage
                                     RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BusyProgressMessage"))
                                 End Sub
            If System.Threading.Thread.CurrentThread Is Me.Dispatcher.Thread Then
                show()
            Else
                Me.Dispatcher.BeginInvoke(show)
            End If
        End Set
    End Property

    Public ReadOnly Property SelectedItemIsSchedule As Boolean
        Get
            Return m_SelectedScheduleId > 0
        End Get
    End Property

    ''' <summary>
    ''' The jobs of the selected schedule (LoadJobsInSchedule fills it); the job-in-schedule filter binds it.
    ''' </summary>
    Public ReadOnly Property JobsInSchedule As ObservableCollection(Of JobInSchedule)
        Get
            Return m_JobsInSchedule
        End Get
    End Property

    Public ReadOnly Property EndpointMachines As ObservableCollection(Of String)
        Get
            Return _EndpointMachines
        End Get
    End Property

    Private Property JobStartDateFilter As DateTime
        Get
            Return m_JobStartDateFilter
        End Get
        Set(value As DateTime)
            m_JobStartDateFilter = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LogSelectionGroupTitle"))
        End Set
    End Property

    Private Property JobEndDateFilter As DateTime
        Get
            Return m_JobEndDateFilter
        End Get
        Set(value As DateTime)
            m_JobEndDateFilter = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LogSelectionGroupTitle"))
        End Set
    End Property

    Private Property JobScheduleFilter As Integer
        Get
            Return m_JobScheduleFilter
        End Get
        Set(value As Integer)
            m_JobScheduleFilter = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LogSelectionGroupTitle"))
        End Set
    End Property

    Private Property JobRelationFilter As Integer
        Get
            Return m_JobRelationFilter
        End Get
        Set(value As Integer)
            m_JobRelationFilter = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LogSelectionGroupTitle"))
        End Set
    End Property

    Private Property LevelOfDetailsFilter As MELRADEXBase.EventSeverity
        Get
            Return m_LogLevelOfDetailsFilter
        End Get
        Set(value As MELRADEXBase.EventSeverity)
            m_LogLevelOfDetailsFilter = value
        End Set
    End Property

    Private Property EventStartDateFilter As DateTime
        Get
            Return m_LogStartDateFilter
        End Get
        Set(value As DateTime)
            m_LogStartDateFilter = value
        End Set
    End Property

    Private Property EventEndDateFitler As DateTime
        Get
            Return m_LogEndDateFilter
        End Get
        Set(value As DateTime)
            m_LogEndDateFilter = value
        End Set
    End Property

    ''' <summary>
    ''' The user's text as a SQL LIKE pattern: "*" becomes "%", the whole wrapped in "%"; empty gives "%".
    ''' </summary>
    Private Property FileNameFilter As String
        Get
            If String.IsNullOrEmpty(m_LogFileNameFilter) Then Return "%"
            Return "%" & m_LogFileNameFilter.Replace("*", "%") & "%"
        End Get
        Set(value As String)
            m_LogFileNameFilter = value
        End Set
    End Property

    Public Property FileEventFilter As New List(Of Short)

    Public ReadOnly Property ProductName As String
        Get
            Return cSPI.ProductName
        End Get
    End Property

    Public ReadOnly Property LogSelectionGroupTitle As String
        Get
            If JobScheduleFilter <> 0 OrElse JobRelationFilter <> 0 OrElse JobStartDateFilter <> MELRADEXBase.DBDateZero OrElse JobEndDateFilter <> MELRADEXBase.DBDateSafeMax Then
                Return "Log Selection (Filtered)"
            End If
            Return "Log Selection"
        End Get
    End Property

    ''' <summary>
    ''' The recent databases the backstage lists (dbMRUView).
    ''' </summary>
    Public Property DbMRUList As ObservableItemCollection(Of MRUDbItem)
        Get
            Return m_DbMRUList
        End Get
        Set(value As ObservableItemCollection(Of MRUDbItem))
            m_DbMRUList = value
        End Set
    End Property

    ''' <summary>
    ''' Loads the job list (JobListItem.LoadJobList with the job filters) into the jobs combo. Reselects
    ''' the run that was selected before and signals m_RefreshJobListExited when done.
    ''' </summary>
    Private Sub RefreshJobList()
        Dim nEntryId As Integer
        Try
            nEntryId = cSPI.MELRADEXEnter("MainWindow.RefreshJobList", EnterExitTraceLevels.FunctionOnly)
            Using db As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                rcbJobs.ItemsSource = JobListItem.LoadJobList(db, JobScheduleFilter, JobRelationFilter, JobStartDateFilter, JobEndDateFilter)
            End Using
            If m_SelectedExecIdOnRefresh = -1 AndAlso rcbJobs.Items.Count > 0 Then
                rcbJobs.SelectedIndex = 0
            End If
            ReselectLog()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            m_RefreshJobListExited.Set()
            cSPI.MELRADEXExit(nEntryId)
        End Try
    End Sub

    ''' <summary>
    ''' ApplicationCommands.Copy (Ctrl+C or the grid's context menu): copies the details of the selected log row.
    ''' </summary>
    Private Sub menuCopyDetails_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim nEntryId As Integer
        Try
            nEntryId = cSPI.MELRADEXEnter("MainWindow.menuCopyDetails_Executed", EnterExitTraceLevels.FunctionOnly)
            CopyDetailsToClipboard(TryCast(rgvLog.SelectedItem, SyncSQLDBLib.JobLog))
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.MELRADEXExit(nEntryId)
        End Try
    End Sub

    ''' <summary>
    ''' The Apply button of the detail filter: SetLogDetailsFilter reads the filter controls and refreshes.
    ''' </summary>
    Private Sub btnSetLogDetails_Click(sender As Object, e As RoutedEventArgs)
        SetLogDetailsFilter(sender, e)
    End Sub

End Class
End Namespace
