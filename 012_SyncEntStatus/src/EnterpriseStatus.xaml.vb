Imports System.Windows
Imports System.Windows.Input
Imports LandaRia
Imports ObleRen
Imports SPIComServiceSetLib
Imports ZendaTec

''' <summary>
''' Main window: starts the program (AppInit), shows all schedulers' jobs from g_cStatusMon and
''' hands the commands on to the cancel, trace, select-scheduler and job-log code.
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
        Dim Job = SelectedJob
        If Job Is Nothing Then Exit Sub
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
