Imports System.Windows
Imports System.Windows.Input
Imports LandaRia
Imports ObleRen
Imports SPIComServiceSetLib
Imports ZendaTec

''' <summary>
''' Main window: starts the program (AppInit), shows all schedulers' jobs from g_cStatusMon and hands
''' 040's commands on to the start, cancel, trace, details (SyncStatusD), alerts (023) and job-log code.
''' </summary>
Partial Public Class EnterpriseStatus
    Const ModuleName As String = "EnterpriseStatus"

    Public Sub New()
        InitializeComponent()
        frmEntStatus = Me
        cSPIW = New SPIStdBaseWLib.SPIBaseW(cSPI)
        g_WPFThemes = New GalbeTec.WPFTheme(cSPI, Application.Current, "")
    End Sub

    Private Sub EnterpriseStatus_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim Entered As Integer
        Try
            Entered = cSPI.MELRADEXEnter(ModuleName & ".EnterpriseStatus_Loaded")
            If Not (New AppInitialize).AppInit() Then
                Close()
                Exit Sub
            End If
            g_cStatusMon.Dispatcher = Dispatcher
            gridJobs.ItemsSource = g_cStatusMon.JobStatusItems
            g_cStatusMon.AskSchedulersForJobsStatus()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(Entered)
        End Try
    End Sub

    Private ReadOnly Property SelectedJob As JobStatusItem
        Get
            Return TryCast(gridJobs.SelectedItem, JobStatusItem)
        End Get
    End Property

    Private Function ServiceOf(Job As JobStatusItem) As ComServiceItem
        Dim Svc As ComServiceItem = Nothing
        g_cStatusMon.ServiceSet.TryGetValue(Job.ComServiceId, Svc)
        Return Svc
    End Function

    Private Function NewRequest(Job As JobStatusItem, CommandType As CommandRequest.CommandTypes) As CommandRequest
        Return New CommandRequest With {
            .CommandText = "",
            .CommandType = CommandType,
            .DBGuid = Job.DBGuid,
            .JobId = Job.JobId,
            .JobKey = Job.JobKey,
            .ProgramType = cSPI.MELRADEXProgramId,
            .RelationId = Job.RelationId,
            .RequestorGroups = SecurityUserGroups,
            .ScheduleId = Job.ScheduleId}
    End Function

    Private Async Sub SendRequest(Svc As ComServiceItem, Request As CommandRequest)
        Try
            Dim ExData = Await Svc.StatusSendCommandAsync(Request)
            If ExData IsNot Nothing AndAlso ExData.EventSeverity >= MELRADEXBase.EventSeverity.eSev03_Error Then
                g_WPFThemes.DisplayAlert(ExData.Message, Me)
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try
    End Sub

    Private Sub CmdStop_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim Job = SelectedJob
        If Job Is Nothing OrElse ServiceOf(Job) Is Nothing Then Exit Sub
        Dim StopComment As String = ""
        Dim PreserveLocks As Boolean
        Select Case (New CancelJobDialog).GetUserResponse(Job, StopComment, Job.NumLocks > 0, PreserveLocks)
            Case SyncCancelChoices.CancelSkipJob
                Dim Req = NewRequest(Job, CommandRequest.CommandTypes.CancelJob)
                Req.CommandText = StopComment
                If PreserveLocks Then Req.Flags = CommandRequest.CommandFlags.PreserveLocks
                SendRequest(ServiceOf(Job), Req)
            Case SyncCancelChoices.CancelSkipStep
                Dim Req = NewRequest(Job, CommandRequest.CommandTypes.ScheduleSkipStep)
                Req.CommandText = StopComment
                SendRequest(ServiceOf(Job), Req)
        End Select
    End Sub

    Private Sub CmdStart_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        If SelectedJob IsNot Nothing Then StartJob(SelectedJob)
    End Sub

    Private Sub CmdSQLStart_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        If SelectedJob IsNot Nothing AndAlso SelectedJob.IsSQLProtect Then StartJob(SelectedJob)
    End Sub

    ''' <summary>
    ''' Start All Monitors: every real-time monitor that is not running.
    ''' </summary>
    Private Sub CmdStartAll_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        For Each Job In AllJobs.Where(Function(j) j.JobType = ElvaVo.MELRADEXEnums.SyncObjectTypes.Monitor AndAlso Not j.IsBusy)
            StartJob(Job)
        Next
    End Sub

    Private Sub CmdStopAll_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        For Each Job In AllJobs.Where(Function(j) j.IsBusy AndAlso ServiceOf(j) IsNot Nothing)
            SendRequest(ServiceOf(Job), NewRequest(Job, CommandRequest.CommandTypes.CancelJob))
        Next
    End Sub

    ''' <summary>
    ''' A copy of the jobs shown, taken under the lock StatusMon changes them under.
    ''' </summary>
    Private Function AllJobs() As List(Of JobStatusItem)
        SyncLock g_cStatusMon.JobStatusItems
            Return g_cStatusMon.JobStatusItems.ToList
        End SyncLock
    End Function

    ''' <summary>
    ''' Sends StartJob to the job's scheduler; where several may run it, the user picks one.
    ''' </summary>
    Private Sub StartJob(Job As JobStatusItem)
        Dim Servers As New List(Of ComServiceItem)
        For Each Id In Job.SchedulerList.Values
            Dim Svc As ComServiceItem = Nothing
            If g_cStatusMon.ServiceSet.TryGetValue(Id, Svc) Then Servers.Add(Svc)
        Next
        Dim Server As ComServiceItem
        If Servers.Count > 1 Then
            Server = (New SelectSchedulerForm With {.Owner = Me}).SelectServer(Servers, Job.ScheduleName)
        ElseIf Servers.Count = 1 Then
            Server = Servers(0)
        Else
            Server = ServiceOf(Job)
        End If
        If Server IsNot Nothing Then SendRequest(Server, NewRequest(Job, CommandRequest.CommandTypes.StartJob))
    End Sub

    Private Sub CmdTraceStart_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim Job = SelectedJob
        If Job Is Nothing OrElse ServiceOf(Job) Is Nothing Then Exit Sub
        Dim Req = NewRequest(Job, CommandRequest.CommandTypes.Trace)
        Req.RequestTrace = New RequestTrace
        Call (New TraceOptions With {.Owner = Me}).ShowForm(ServiceOf(Job), Req)
    End Sub

    ''' <summary>
    ''' Details: SyncStatusD follows the job's run (/6 job, /7 database) through the status service of its
    ''' scheduler (/5 binding!encryption!port!, /8 server, /9 access name), as the desktop starts it.
    ''' </summary>
    Private Sub CmdDetails_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim Job = SelectedJob
        If Job Is Nothing OrElse ServiceOf(Job) Is Nothing Then Exit Sub
        Try
            Dim Svc = ServiceOf(Job)
            Dim Conn = g_cStatusMon.ServiceSet.clsValriRia.FindOrCreateServiceConfig(Svc.ComServerName).DestExchangeConfig
            Dim CmdLine = String.Format("""{0}SyncStatusD.exe"" /C""{1}"" /U""{2}"" /6{3} /7{4} /5""{5}!{6}!{7}!"" /8""{8}"" /9""{9}"" ", AppPath,
                Replace(SPIStdBaseWLib.MachineName.LocalMachine.ComputerName, """", """"""), Replace(Environment.UserDomainName & "\" & Environment.UserName, """", """"""),
                Job.JobId, Job.DBGuid, CInt(Conn.BindingType), CInt(Conn.EncryptionType), Conn.Port, Replace(Svc.ComServerName, """", """"""), Replace(Conn.AccessName, """", """"""))
            If Len(cSPI.cMELRADEXLog.LogFolder) > 0 Then CmdLine &= String.Format("/P""{0}"" ", cSPI.cMELRADEXLog.LogFolder)
            If cSyncCommon.OptTraceUserInterface Then CmdLine &= If(WrapTracingOn, "/TW", "/T")
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Shell: " & CmdLine, True)
            System.Threading.Tasks.Task.Factory.StartNew(Sub() Interaction.Shell(CmdLine, AppWinStyle.NormalFocus))
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try
    End Sub

    ''' <summary>
    ''' Alerts: 023's alerts window for the selected job (or the first one), over all the jobs shown.
    ''' </summary>
    Private Sub CmdAlerts_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            Dim Jobs = AllJobs()
            Dim Job = If(SelectedJob, Jobs.FirstOrDefault)
            If Job Is Nothing Then Exit Sub
            Dim Schedules = (From j In Jobs Select New WeldaTix.ScheduleListItem With {.DBGUID = j.DBGuid, .RuleSetId = j.RuleSetId, .ScheduleId = j.ScheduleId,
                                 .JobKey = j.JobKey, .ServerName = j.SchedulerName, .ScheduleName = j.ScheduleName}).ToList
            Dim Manager As New WeldaTix.AlertsManager(cSPI, g_cStatusMon.ServiceSet, SecurityUserGroups, Nothing, g_WPFThemes)
            Call (New WeldaTix.AlertsWindow(Icon, Manager) With {.Owner = Me}).DisplayWindow(Job.SchedulerName, Job.ScheduleId, Job.RuleSetId, Schedules)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try
    End Sub

    Private Sub CmdJobLog_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim Job = SelectedJob
        If Job Is Nothing Then Exit Sub
        ShowJobLog("", Job.SQLDBName, Job.SQLServerName, Job.SQLFailServer, Job.Register1, Job.Register2)
    End Sub

    Private Sub CmdSchedulerList_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            Using Config As New SelriTo.MELRADEXClientConfig(cSPI, g_cStatusMon.ServiceSet, g_WPFThemes,
                    New System.Collections.ObjectModel.ObservableCollection(Of SelriTo.SchedulerServiceItem), Nothing, Dispatcher, Icon)
                Config.ConfigureConnections()
            End Using
            CreateClientsFromDB()
            g_cStatusMon.AskSchedulersForJobsStatus()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try
    End Sub
End Class
