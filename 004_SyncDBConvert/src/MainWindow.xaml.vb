' Drives the conversion window's progress display and its shared setup. The constructor creates
' the global logging and base objects, applies the theme, and then publishes itself through
' g_MainWindow. Read-only properties format the source and output database names and the elapsed
' copy time for data binding. The two busy properties raise PropertyChanged so bound controls
' refresh. Calls from worker threads are sent to the UI dispatcher. The private lists and
' dictionaries are containers for migrated objects and for ids to skip, keyed by integer or string
' ids.
Imports System.ComponentModel
Imports System.Windows
Imports LandaRia.MELRADEXBase
Imports SPIStdBaseWLib
Imports GalbeTec
Imports SyncSQLDBLib
Imports Telerik.Windows.Controls

Partial Public Class MainWindow
    Inherits System.Windows.Window
    Implements INotifyPropertyChanged

    Private Const ModuleName As String = "MainWindow"

    Private m_WelcomeMessage As String = "" 'Holds the welcome message for console mode

    Private m_ProgressMessage As String = "" 'Holds the current message.

    Private m_RecCount As Integer = 0 'Holds the number of records read from the current table

    Private m_MaxSourceDBVersionSupported As Integer = 84 'Used to block upgrades of unsupported source db versions

    Private m_TruncatedText As String = "" 'Used to log something only once since logging truncated text can be logged more than once for about 1 in a million records

    Private m_MonitorUpgrade As Boolean 'Indicates whether the FilterType indicates MonitorUpgrade.
    Private m_MonitorHeld As Boolean 'Holds whether last monitor trying to upgrade equals the monitor with the same Tag.
    Private m_ScheduleIdsToSkip As List(Of Integer) = New List(Of Integer) 'For schedule jobs idle for long time
    Private m_RelationIdsToSkip As List(Of Integer) = New List(Of Integer) 'For folders not exist
    Private m_DefaultDesktopFolderList As Dictionary(Of JobFolderTypes, DesktopFolder)
    Private m_V7DefaultAlertThreshold As EventSeverity = _
        EventSeverity.Error 'All migrated alerts get the same default threshold.
    ''' <summary>
    ''' These collections are created empty at construction, so code that adds to them needs no
    ''' Nothing check.
    ''' </summary>
    Private m_MigratedServers As Dictionary(Of Integer, Server) = New Dictionary(Of Integer, Server)
    Private m_MigratedAgentConfigs As Dictionary(Of String, AgentConfig) = New Dictionary(Of String, AgentConfig)
    Private m_GeneratedConfigs As List(Of AgentConfig) = New List(Of AgentConfig)
    Private m_ConvertedAgentAdapters As List(Of AgentAdapter) = New List(Of AgentAdapter)
    Private m_MigratedAgentConnections As List(Of AgentConnection) = New List(Of AgentConnection)
    Private m_MigratedArchiveRules As Dictionary(Of Integer, ArchiveRule) = New Dictionary(Of Integer, ArchiveRule)
    Private m_MigratedPriorityDefinitions As List(Of PriorityDefinition) = New List(Of PriorityDefinition)
    Private m_MigratedJobDefinitions As List(Of JobDefinition) = New List(Of JobDefinition)
    Private m_MigratedArchiveRuleIntervals As List(Of ArchiveRuleInterval) = New List(Of ArchiveRuleInterval)
    Private m_MigratedSmtpProfiles As List(Of SmtpProfile) = New List(Of SmtpProfile)
    Private m_MigratedAlertDefns As List(Of AlertDefn) = New List(Of AlertDefn)
    Private m_MigratedAlertFilters As List(Of AlertFilter) = New List(Of AlertFilter)
    Private m_MigratedFtpProfiles As List(Of FtpProfile) = New List(Of FtpProfile)
    Private m_MigratedSchedules As List(Of Schedule) = New List(Of Schedule)
    Private m_MigratedControlRows As List(Of MELRADEX_Control) = New List(Of MELRADEX_Control)
    Private m_MigratedDesktopFolders As List(Of DesktopFolder) = New List(Of DesktopFolder)
    Private m_MigratedJobs As Dictionary(Of Integer, RelationJob) = New Dictionary(Of Integer, RelationJob)
    Private m_MigratedIntervals As List(Of MonitorInterval) = New List(Of MonitorInterval)
    Private m_MigratedRootPaths As Dictionary(Of String, RootPath) = New Dictionary(Of String, RootPath)
    Private m_MigratedRelationRules As Dictionary(Of String, RelationRule) = New Dictionary(Of String, RelationRule)
    Private m_MigratedRulePaths As List(Of RelationRulePath) = New List(Of RelationRulePath)
    Private m_MigratedSecurity As List(Of SecurityDefn) = New List(Of SecurityDefn)
    Private m_SkippedRelations As List(Of Integer) = New List(Of Integer)

    Private m_AlertFiltersToUpgrade As List(Of AlertFilterUpgrade) = New List(Of AlertFilterUpgrade)



    Public Sub New()
        MyBase.New()
        ' cSPI is created first because both the SPIBaseW and WPFTheme constructors take it as an
        ' argument.
        cSPI =
            New MELRADEXBase("SureSync", ProductIds.SureSync, SPI_ProductVersion(), SPI_AssemblyFileVersion(), True,
                        MELRADEXProgramIds.Convert)
        cSPI.cMELRADEXLog.LogStart(True, True, 1000)

        g_cSPIW = New SPIBaseW(cSPI)
        g_WPFThemes = New WPFTheme(cSPI, Application.Current, "")
        Me.InitializeComponent()


        ' The log date and file-prefix settings are changed between the first LogStart call and
        ' the second one.
        cSPI.cMELRADEXLog.StartFileNameWithDate = False
        cSPI.cMELRADEXLog.LogFileNamePrefix = cSPI.ProductTracePrefix & "SyncDBConvert"
        cSPI.cMELRADEXLog.LogStart(True, True, 1000)
        ' g_MainWindow is assigned last, after InitializeComponent, so code that reaches the
        ' window through it finds the controls already built.
        g_MainWindow = Me

    End Sub


    ''' <summary>
    ''' A plain flag with no change notification, so bindings never see updates and workers must
    ''' poll it.
    ''' </summary>
    Public Property CancelRequested As Boolean
        Get
            Return _CancelRequested
        End Get
        Set(ByVal value As Boolean)
            _CancelRequested = value
        End Set
    End Property

    Private _CancelRequested As Boolean


    ''' <summary>
    ''' A Jet source shows its database name and file path, and a SQL source shows its server and
    ''' database, for example "SQL: SRV1, OldDb". The text is empty while cAdoNet is Nothing.
    ''' </summary>
    Public ReadOnly Property OldSureSyncDBDisplayName() As String
        Get
            If cAdoNet IsNot Nothing Then
                If cAdoNet.IsJet Then
                    Return String.Format("Jet: {0} at {1}", cAdoNet.DatabaseName, cAdoNet.JetPath)
                Else
                    Return String.Format("SQL: {0}, {1}", cAdoNet.SQLServerName, cAdoNet.SQLDBName)
                End If
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property OutputDBDisplayName() As String
        Get
            ' OrElse short-circuits, so Count is never read on a Nothing g_cSyncDB, and only the
            ' first most-recently-used entry is displayed.
            If g_cSyncDB Is Nothing OrElse g_cSyncDB.DbMRUList.Count = 0 Then
                Return ""
            Else
                Return String.Format("SQL: {0}, {1}", g_cSyncDB.DbMRUList(0).SQLInstanceName,
                                     g_cSyncDB.DbMRUList(0).DatabaseName)
            End If
        End Get
    End Property

    Public ReadOnly Property ElapsedMessage() As String
        Get
            ' The text stays empty until g_DBCopyStart is later than DBDateZero. The span is UTC
            ' now minus the start, passed through RoundSeconds with 1.
            If g_DBCopyStart > DBDateZero Then
                Return String.Format("Elapsed {0}", RoundSeconds(DateTime.UtcNow - g_DBCopyStart, 1))
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Clearing the progress text goes through its setter. That setter returns early if the text is
    ''' already empty and does nothing before common initialization.
    ''' </summary>
    Private Sub Copy_ResetCounter()
        m_RecCount = 0
        BusyProgressMessage = ""
    End Sub

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) _
        Implements INotifyPropertyChanged.PropertyChanged

    Private Sub WindowPropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

#Region "Busy Indicator"
    Private _BusyTaskMessage As String
    Private _BusyProgressMessage As String = ""

    Public Property BusyTaskMessage() As String
        Get
            Return _BusyTaskMessage
        End Get
        Set(ByVal value As String)
            ' Equal values return at once. A call from another thread re-enters this setter
            ' through BeginInvoke, so the field and controls change only on the UI thread, and
            ' later than the call.
            If value = _BusyTaskMessage Then Return
            If Not Me.Dispatcher.CheckAccess() Then
                Dispatcher.BeginInvoke(Sub() BusyTaskMessage = value)
            Else
                _BusyTaskMessage = value
                ' Busy state follows the text length, and Len of Nothing is 0. For example,
                ' setting "Copying" while idle shows the indicator and clears progress. Setting ""
                ' afterwards hides it, shows Close and collapses Cancel.
                Dim IsBusy = Len(_BusyTaskMessage) > 0
                If IsBusy <> BusyIndicator.IsBusy Then
                    BusyProgressMessage = ""
                    If Not IsBusy Then
                        BusyProgressMessage = ""
                        cmdClose.Visibility = Visibility.Visible
                        cmdCancel.Visibility = Visibility.Collapsed
                    End If

                    ' IsBusy is written only when the state actually flips, while PropertyChanged
                    ' is raised for every new message.
                    BusyIndicator.IsBusy = IsBusy
                End If
                WindowPropertyChanged("BusyTaskMessage")
            End If
        End Set
    End Property

    Public Property BusyProgressMessage() As String
        Get
            Return _BusyProgressMessage
        End Get
        Set(ByVal value As String)
            ' Equal values return before logging, so a repeated progress message is neither logged
            ' nor re-notified.
            If _BusyProgressMessage = value Then Return

            ' Before common initialization the value is dropped completely: the field keeps its
            ' old text and no event is raised.
            If IsSPICommonInitialized Then
                'This code was causing crash, I suspect when text is set in another thread.  Log instead.
                If cSPI.cMELRADEXLog.LogIsActive AndAlso Len(value) > 0 Then
                    ' Only non-empty text is logged, and only while the log is active, so clearing
                    ' the message leaves no log entry.
                    cSPI.cMELRADEXLog.InsertMsg("BusyProgressMessage=" & value, True, True)
                End If
                ' Unlike BusyTaskMessage, the field is written on the calling thread, and only the
                ' change notifications are passed to the dispatcher.
                _BusyProgressMessage = value
                ' ElapsedMessage is recomputed only when its change is raised, so the elapsed time
                ' refreshes only on progress updates.
                If Me.Dispatcher.CheckAccess() Then
                    WindowPropertyChanged("BusyProgressMessage")
                    WindowPropertyChanged("ElapsedMessage")
                Else
                    Me.Dispatcher.InvokeAsync(
                        Sub()
                            WindowPropertyChanged("BusyProgressMessage")
                            WindowPropertyChanged("ElapsedMessage")
                        End Sub)
                End If
            End If
        End Set
    End Property
#End Region


End Class
