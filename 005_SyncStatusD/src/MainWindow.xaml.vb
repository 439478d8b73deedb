Imports System.Windows
Imports ZendaTec
Imports LandaRia
Imports SPIStdBaseWLib
Imports GalbeTec

''' <summary>
''' The job status window: runs AppInitialize, starts the job named on the command line, subscribes
''' to its status and offers cancel and trace options.
''' </summary>
Partial Public Class MainWindow
    Private Const ModuleName As String = "MainWindow"

    Public Sub New()
        ' CurrentSpi comes first: SPIBaseW and WPFTheme both take it.
        cSPI = New MELRADEXBase("SureSync", MELRADEXBase.ProductIds.SureSync, SPI_ProductVersion(), SPI_AssemblyFileVersion(), True, MELRADEXBase.MELRADEXProgramIds.SPI_StatusD)
        cSPIW = New SPIBaseW(cSPI)
        g_WPFThemes = New WPFTheme(cSPI, System.Windows.Application.Current, "")
        g_frmStatus = Me
        InitializeComponent()
    End Sub

    Private Async Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim Entered As Integer
        Try
            Entered = cSPI.MELRADEXEnter(ModuleName & ".MainWindow_Loaded")
            g_WPFThemes.SetWindowToTheme(Me)
            If Not (New AppInitialize).AppInit() OrElse StatusServer Is Nothing Then
                Me.Close()
                Exit Try
            End If

            Dim Subscribe As New SubscribeRequest
            With Subscribe
                .DBGuid = g_DBGuid
                .DetailsNeeded = SubscribeRequest.StatusDetailFlags.CurrentStatistics Or SubscribeRequest.StatusDetailFlags.CurrentStatus
                .JobId = g_JobIdForJob
            End With
            StatusServer.StatusSubscribe(Subscribe)

            ' A job named by /6 is already running; any other is started here with the operands
            ' AppInitialize built: by the scheduler (/L), which starts SyncFiles.exe with them,
            ' else by starting SyncFiles.exe here.
            If g_ViaScheduler Then
                Dim req As New CommandRequest
                With req
                    .CommandText = g_StartCmdOperands.ToString
                    .CommandType = CommandRequest.CommandTypes.CommandStartScheduleJob
                    .DBGuid = g_DBGuid
                    .RequestorGroups = SecurityUserGroups
                End With
                Await StatusServer.StatusSendCommandAsync(req)
                If req.ExData IsNot Nothing Then
                    g_WPFThemes.DisplayAlert(req.ExData.Message, Me)
                End If
            ElseIf Not g_ActiveJob Then
                cSPI.cMELRADEXLog.InsertMsg("Starting Process: " & AppPath & "SyncFiles.exe " & g_StartCmdOperands.ToString, True, True)
                Process.Start(New ProcessStartInfo(AppPath & "SyncFiles.exe", g_StartCmdOperands.ToString) With {.WorkingDirectory = AppPath})
            End If
            ShowStatus()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(Entered)
        End Try
    End Sub

    ''' <summary>
    ''' Shows g_CurrentStatus; called on the UI thread whenever a status batch arrives.
    ''' </summary>
    Friend Sub ShowStatus()
        SyncLock g_LockCurrentStatus
            With g_CurrentStatus
                If .JobStatus IsNot Nothing Then
                    lblJobName.Text = .JobStatus.JobName
                    lblStep.Text = If(.JobStatus.NumSteps > 1, String.Format("{0} / {1} {2}", .JobStatus.CurStep, .JobStatus.NumSteps, .JobStatus.RelationName), .JobStatus.RelationName)
                End If
                lblMessages.Text = .Messages
                lblScanFolder.Text = .ScanSubFolder
            End With
        End SyncLock
    End Sub

    Private Async Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Dim Entered As Integer
        Try
            Entered = cSPI.MELRADEXEnter(ModuleName & ".btnCancel_Click")
            If StatusServer Is Nothing Then Exit Try
            Dim StopComment As String = ""
            Dim PreserveLocks As Boolean
            Dim dlg As New CancelJobDialog With {.Owner = Me}
            Dim Choice = dlg.GetUserResponse(StopComment, PreserveLocks)
            If Choice = SyncCancelChoices.IgnoreRequest Then Exit Try

            Dim req As New CommandRequest
            With req
                .CommandText = StopComment
                .CommandType = If(Choice = SyncCancelChoices.CancelSkipStep, CommandRequest.CommandTypes.ScheduleSkipStep, CommandRequest.CommandTypes.CancelJob)
                .DBGuid = g_DBGuid
                .JobId = g_JobIdForJob
                .RequestorGroups = SecurityUserGroups
                If PreserveLocks Then .Flags = CommandRequest.CommandFlags.PreserveLocks
            End With
            Await StatusServer.StatusSendCommandAsync(req)
            If req.ExData IsNot Nothing Then
                g_WPFThemes.DisplayAlert(req.ExData.Message, Me)
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(Entered)
        End Try
    End Sub

    Private Sub btnTraceOptions_Click(sender As Object, e As RoutedEventArgs) Handles btnTraceOptions.Click
        Dim dlg As New TraceOptions With {.Owner = Me}
        dlg.ShowDialog()
    End Sub

End Class
