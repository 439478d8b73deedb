' Runs a window that lists the servers recorded as having a scheduler service, shows each one's
' service state, and lets the user start, stop, pause, add, remove, install or uninstall that
' service. Button handlers on the UI thread hand slow work to three BackgroundWorker instances
' (refresh, install, uninstall). Their DoWork handlers marshal every change to the bound
' collection, the busy text and any alerts back through the window's Dispatcher. Their completion
' handlers set the Install/Uninstall buttons and either start another refresh or clear the busy
' indicator. The refresh worker also restarts a one-shot timer while any service is in a pending
' state, so the list keeps polling until every service has settled. One ServiceController field is
' shared and re-targeted by most of these paths.
#Region " Imports "

Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.ServiceProcess
Imports System.Text
Imports System.Threading
Imports System.Timers
Imports System.Windows

Imports System.Data.Common
Imports System.Configuration.Install

Imports ValriRiaLib
Imports SPIComServiceSetLib
Imports QuaroTo
Imports LandaRia
Imports SPIStdBaseWLib
Imports GalbeTec

Imports SyncSQLDBLib


#End Region ' Imports

Namespace SyncSchedMgr
Partial Public Class SyncSchedMgr
    Inherits Window
    Implements INotifyPropertyChanged


#Region " Fields "

    ''' <summary>
    ''' Used by the Loaded handler as the suffix of the trace log file name prefix.
    ''' </summary>
    Private Const ModuleName As String = "SyncSchedMgr"

    ''' <summary>
    ''' Created in the Loaded handler and passed to the server set. It is disposed and cleared in
    ''' the Closing handler, which uses it being non-Nothing as the sign that initialization ran.
    ''' </summary>
    Private ServiceSet As ComServiceSet
    Private StatusServer As ComServiceItem
    Private m_LastDBGuid As String = ""

    ''' <summary>
    ''' Shared service controller that is re-targeted by pause, refresh completion, install and
    ''' uninstall, and passed to the shared start, stop and status helpers. Its machine and service
    ''' name at any moment are whatever the last caller set.
    ''' </summary>
    Private SchedCtl As ServiceController = Nothing
    ''' <summary>
    ''' One-shot polling timer. AutoReset is set to False in the Loaded handler, so it fires once
    ''' each time the refresh worker re-enables it.
    ''' </summary>
    Private WithEvents StatusTimer As Timers.Timer

    Private WithEvents m_BackgroundRefreshList As BackgroundWorker
    Private WithEvents m_BackgroundUninstallScheduler As BackgroundWorker
    Private WithEvents m_BackgroundInstallScheduler As BackgroundWorker

    ''' <summary>
    ''' Backing list for the server list view. The Loaded handler attaches it as the Source of the
    ''' ServerListCollection resource. It is changed only through the Dispatcher-invoked Clear/Add
    ''' helpers because it is bound to UI controls.
    ''' </summary>
    Protected m_SchedCollection As New ObservableCollection(Of ServerListItem)

    ''' <summary>
    ''' Shown by the busy indicator, which binds to this window as its DataContext.
    ''' </summary>
    Private m_BusyMessage As String = "Loading ..."
    Private m_ProgressMessage As String = ""
    Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region ' Fields


#Region " Constructors "

    ''' <summary>
    ''' Global objects must exist before InitializeComponent because the Loaded handler and every
    ''' trace call read them. The service name is the product name with Scheduler9 appended, so a
    ''' product name of X gives the service name XScheduler9.
    ''' </summary>
    Public Sub New()

        SPICommonSource.cSPI = New MELRADEXBase( _
                                               "SureSync", _
                                               MELRADEXBase.ProductIds.pidSingular, _
                                               SPICommonSource.SPI_ProductVersion(), _
                                               SPICommonSource.SPI_AssemblyFileVersion(), _
                                               True, _
                                               MELRADEXBase.MELRADEXProgramIds.SyncSchedMgr)

        SchedMgrGlobals.cSPIW = New SPIBaseW(SPICommonSource.cSPI)
        SchedMgrGlobals.g_ServiceName = SPICommonSource.cSPI.ProductName & "Scheduler9"

        SchedMgrGlobals.g_WPFThemes = New WPFTheme(SPICommonSource.cSPI, Application.Current, "")

        InitializeComponent()

    End Sub

#End Region ' Constructors


#Region " Properties "

    ''' <summary>
    ''' The setter does not store the value directly. It goes through UpdateBusyMessage, which runs
    ''' the store and the change notification on the UI thread, so background workers can assign it
    ''' too.
    ''' </summary>
    Public Property BusyMessage() As String
        Get
            Return m_BusyMessage
        End Get
        Set(ByVal value As String)
            Me.UpdateBusyMessage(value)
        End Set
    End Property

    ''' <summary>
    ''' Assigned from the refresh worker thread and from its completion handler. The setter marshals
    ''' to the UI thread in the same way as BusyMessage.
    ''' </summary>
    Public Property ProgressMessage() As String
        Get
            Return m_ProgressMessage
        End Get
        Set(ByVal value As String)
            Me.UpdateProgressMessage(value)
        End Set
    End Property

#End Region ' Properties


#Region " Methods "

#Region " Handles "

    Private Sub InstallScheduler_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim TraceLevel As Integer

        Try
            TraceLevel = SPICommonSource.cSPI.MELRADEXEnter("SyncSchedMgr.InstallScheduler_Click", MELRADEXBase.EnterExitTraceLevels.fcnTL)

            ' A scheduler can only be installed where the local server record exists and reports
            ' its agent running. Otherwise the handler alerts the user, clears the busy indicator
            ' and returns without showing the logon dialog.
            If ServerSet.LocalServer Is Nothing OrElse Not ServerSet.LocalServer.AgentRunning Then
                SchedMgrGlobals.g_WPFThemes.DisplayAlert("The current machine is not configured to use a SureSync Agent. You can only install a Scheduler on a machine with an agent. Jobs will run on the machine that runs the Scheduler. ")
                BusyIndicator.IsBusy = False
                Return
            End If

            ' Query the user for username and password
            Dim txtUsername As String = ""
            Dim txtPassword As String = ""

            Dim LogonForm As New SchedLogonForm(txtUsername, txtPassword, False, True)
            LogonForm.Title = SPICommonSource.SPI_Msg(MELRADEXBase.MELRADEXMessageCode.MSG_ScheduleLogonTitle)

            ' The credentials are read from the dialog's controls after it closes with True. On
            ' cancel, only a message is shown and no worker is started.
            If LogonForm.ShowDialog Then
                ' Install in background 
                If m_BackgroundInstallScheduler Is Nothing Then
                    m_BackgroundInstallScheduler = New BackgroundWorker()
                End If

                ' Prevents a second install from starting while one is running. The click is then
                ' ignored silently.
                If m_BackgroundInstallScheduler.IsBusy Then
                    Return
                End If


                Me.BusyMessage = SPICommonSource.SPI_Msg(MELRADEXBase.MELRADEXMessageCode.MSG_SchedMgrInstall)
                Me.BusyIndicator.IsBusy = True

                ' The array holds three elements (indices 0 to 2) and is passed as the worker
                ' argument, then used as the installer's command line. For a user id U and
                ' password P it carries /LogFile= with no value, /username=U and /password=P.
                Dim CommandLineOptions(2) As String
                CommandLineOptions(0) = "/LogFile="
                CommandLineOptions(1) = "/username=" & LogonForm.txtUserId.Text
                CommandLineOptions(2) = "/password=" & LogonForm.txtPassword.Password
                m_BackgroundInstallScheduler.RunWorkerAsync(CommandLineOptions)
            Else
                Me.DispatchAlertMsg(SPICommonSource.SPI_Msg(MELRADEXBase.MELRADEXMessageCode.MSG_SchedMgrUserCancelled))
            End If

            LogonForm = Nothing

        Catch ex As Exception
            SchedMgrGlobals.g_WPFThemes.DebugNotify(ex, Me)
            BusyIndicator.IsBusy = False
        Finally
            SPICommonSource.cSPI.MELRADEXExit(TraceLevel)
        End Try
    End Sub

    Private Sub UninstallScheduler_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim TraceLevel As Integer

        Try
            TraceLevel = SPICommonSource.cSPI.MELRADEXEnter("SyncSchedMgr.UninstallScheduler_Click", MELRADEXBase.EnterExitTraceLevels.fcnTL)

            ' The worker is created lazily and reused. IsBusy keeps a second uninstall from
            ' overlapping the first.
            If m_BackgroundUninstallScheduler Is Nothing Then
                m_BackgroundUninstallScheduler = New BackgroundWorker
            End If
            If m_BackgroundUninstallScheduler.IsBusy Then
                Return
            End If

            ' Sets the indicator's content directly rather than through the bound BusyMessage
            ' property.
            Me.BusyIndicator.BusyContent = SPICommonSource.SPI_Msg(MELRADEXBase.MELRADEXMessageCode.MSG_SchedMgrUninstall)
            Me.BusyIndicator.IsBusy = True

            m_BackgroundUninstallScheduler.RunWorkerAsync()

        Catch ex As Exception
            SchedMgrGlobals.g_WPFThemes.DebugNotify(ex, Me)
        Finally
            SPICommonSource.cSPI.MELRADEXExit(TraceLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Common entry point after every state-changing action and on each timer tick. Only one
    ''' refresh runs at a time, so a call made while the worker is busy returns and the running
    ''' refresh supplies the result. The UI controls touched here require the caller to be on the UI
    ''' thread, which is why the timer invokes it through the Dispatcher.
    ''' </summary>
    Friend Sub RefreshServerList()

        Dim TraceLevel As Integer

        Try
            TraceLevel = SPICommonSource.cSPI.MELRADEXEnter("SyncSchedMgr.RefreshServerList", MELRADEXBase.EnterExitTraceLevels.fcnTL)

            If m_BackgroundRefreshList Is Nothing Then
                m_BackgroundRefreshList = New BackgroundWorker()
            End If
            If m_BackgroundRefreshList.IsBusy Then
                Return
            End If

            Me.BusyMessage = SPICommonSource.SPI_Msg(MELRADEXBase.MELRADEXMessageCode.MSG_SchedMgrInitialized)
            Me.BusyIndicator.IsBusy = True
            m_BackgroundRefreshList.RunWorkerAsync()

        Catch ex As Exception
            SchedMgrGlobals.g_WPFThemes.DebugNotify(ex)
        Finally
            SPICommonSource.cSPI.MELRADEXExit(TraceLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Clear and Add are wrapped in delegates so the refresh worker can run them on the UI thread
    ''' through Dispatcher.Invoke.
    ''' </summary>
    Private Delegate Sub ClearServerCollectionDelegate()
    Private Sub ClearServerCollection()
        Me.m_SchedCollection.Clear()
    End Sub

    Private Delegate Sub AddToServerCollectionDelegate(ByVal srvritem As ServerListItem)
    Private Sub AddToServerCollection(ByVal srvritem As ServerListItem)
        Me.m_SchedCollection.Add(srvritem)
    End Sub

    Private Sub CmdHelp_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)

        SchedMgrGlobals.cSyncCommon.DisplayHelpTopic("60")

    End Sub

    Private Sub SyncSchedMgr_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        Dim TraceLevel As Integer

        Try
            TraceLevel = SPICommonSource.cSPI.MELRADEXEnter("SyncSchedMgr.FSPISchedMgr_FormClosing", MELRADEXBase.EnterExitTraceLevels.fcnTL)

            ' The window is hidden first so the user does not wait on the service-set disposal.
            ' Disposal and clearing happen only when the Loaded handler got far enough to create
            ' the set.
            If ServiceSet IsNot Nothing Then
                Me.Hide()
                StatusServer = Nothing
                ServiceSet.Dispose()
                ServiceSet = Nothing
            End If

            If SchedCtl IsNot Nothing Then
                SchedCtl.Dispose()
                SchedCtl = Nothing
            End If

            ' Stops the trace log started by the Loaded handler, so this must remain the last
            ' logging action in the window's life.
            SPICommonSource.cSPI.cMELRADEXLog.LogStop()

        Catch ex As Exception
            SPICommonSource.SPI_AssertNotify(ex)
        Finally
            SPICommonSource.cSPI.MELRADEXExit(TraceLevel)
        End Try
    End Sub

#End Region ' Handels


    ''' <summary>
    ''' Derives the command buttons from the selected item's cached Status rather than querying the
    ''' service. With no selection, Start, Stop and Pause are all disabled. Stopped enables only
    ''' Start. Paused enables Start and Stop. Running enables Stop and Pause. Any pending or other
    ''' state disables all three.
    ''' </summary>
    Private Sub EnableStartStop()

        Try
            If Me.listServers.SelectedItem Is Nothing Then
                Me.cmdStart.IsEnabled = False
                Me.cmdStop.IsEnabled = False
                Me.cmdPause.IsEnabled = False
            Else
                Select Case DirectCast(Me.listServers.SelectedItem, ServerListItem).Status
                    Case ServiceControllerStatus.Stopped
                        Me.cmdStart.IsEnabled = True
                        Me.cmdStop.IsEnabled = False
                        Me.cmdPause.IsEnabled = False
                    Case ServiceControllerStatus.Paused
                        Me.cmdStart.IsEnabled = True
                        Me.cmdStop.IsEnabled = True
                        Me.cmdPause.IsEnabled = False
                    Case ServiceControllerStatus.Running
                        Me.cmdStart.IsEnabled = False
                        Me.cmdStop.IsEnabled = True
                        Me.cmdPause.IsEnabled = True
                    Case Else
                        Me.cmdStart.IsEnabled = False
                        Me.cmdStop.IsEnabled = False
                        Me.cmdPause.IsEnabled = False
                End Select

                ' CanPauseAndContinue queries the service through SchedCtl and throws when the
                ' service cannot be reached. In that case Pause is hidden instead of raising an
                ' error.
                Try
                    If Me.SchedCtl.CanPauseAndContinue Then
                        Me.cmdPause.Visibility = Windows.Visibility.Visible
                    Else
                        Me.cmdPause.Visibility = Windows.Visibility.Hidden
                    End If

                Catch ex As Exception
                    Me.cmdPause.Visibility = Windows.Visibility.Hidden
                End Try
            End If

            ' Remove is allowed only when Stop is unavailable. For example, a Running or Paused
            ' selection enables Stop and so disables Remove, while Stopped or no selection enables
            ' it.
            Me.cmdRemove.IsEnabled = Not Me.cmdStop.IsEnabled
        Catch ex As Exception
            SchedMgrGlobals.g_WPFThemes.DebugNotify(ex, Me)
        End Try

    End Sub

    ''' <summary>
    ''' Re-targets the shared controller at the given machine before acting. Returns True only when
    ''' Pause was issued. A service that cannot pause raises an alert, and a thrown error raises a
    ''' critical notice, and both leave the result False.
    ''' </summary>
    Private Function SchedulerPause(ByVal MachineName As String) As Boolean

        Dim TraceLevel As Integer
        Dim SchedPaused As Boolean = False

        Try
            TraceLevel = SPICommonSource.cSPI.MELRADEXEnter("SyncSchedMgr.SchedulerPause", MELRADEXBase.EnterExitTraceLevels.fcnTL)

            If SchedCtl Is Nothing Then
                SchedCtl = New ServiceController
            End If
            SchedCtl.MachineName = MachineName
            SchedCtl.ServiceName = SchedMgrGlobals.g_ServiceName

            If SchedCtl.CanPauseAndContinue Then
                SchedCtl.Pause()
                SchedPaused = True
            Else
                Me.DispatchAlertMsg(String.Format(SPICommonSource.SPI_Msg(MELRADEXBase.MELRADEXMessageCode.MSG_SchedMgrNotPausible), MachineName))
            End If

        Catch ex As Exception
            SchedMgrGlobals.cSyncCommon.DebugNotify(ex, String.Format(SPICommonSource.SPI_Msg(MELRADEXBase.MELRADEXMessageCode.MSG_SchedMgrCouldNotStopScheduler), MachineName), MsgBoxStyle.Critical)
        Finally
            SPICommonSource.cSPI.MELRADEXExit(TraceLevel)
        End Try

        Return SchedPaused
    End Function

    Private Sub Pause_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim TraceLevel As Integer

        Try
            TraceLevel = SPICommonSource.cSPI.MELRADEXEnter("SyncSchedMgr.cmdPause_Click", MELRADEXBase.EnterExitTraceLevels.fcnTL)

            If Me.listServers.SelectedItem Is Nothing Then
                Me.DispatchAlertMsg(SPICommonSource.SPI_Msg(MELRADEXBase.MELRADEXMessageCode.MSG_SchedMgrSelectServer))
                Return
            End If

            ' The list is refreshed only after a successful pause request. The refresh will
            ' usually see PausePending and start the one-second polling.
            If SchedulerPause(DirectCast(Me.listServers.SelectedItem, ServerListItem).Server.ServerName) Then
                RefreshServerList()
            End If

        Catch ex As Exception
            SchedMgrGlobals.g_WPFThemes.DebugNotify(ex, Me)
        Finally
            SPICommonSource.cSPI.MELRADEXExit(TraceLevel)
        End Try
    End Sub

    Private Sub listServers_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)

        EnableStartStop()
    End Sub

    Private Sub Stop_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim TraceLevel As Integer

        Try
            TraceLevel = SPICommonSource.cSPI.MELRADEXEnter("SyncSchedMgr.cmdStop_Click", MELRADEXBase.EnterExitTraceLevels.fcnTL)

            If Me.listServers.SelectedItem Is Nothing Then
                Me.DispatchAlertMsg(SPICommonSource.SPI_Msg(MELRADEXBase.MELRADEXMessageCode.MSG_SchedMgrSelectServerToStop))
                Return
            End If

            ' The shared stop helper gets the shared controller, and on success the refresh shows
            ' the new state.
            If SchedMgrGlobals.SchedulerStop(DirectCast(Me.listServers.SelectedItem, ServerListItem).Server.ServerName, SchedCtl) Then
                RefreshServerList()
            End If

        Catch ex As Exception
            SchedMgrGlobals.g_WPFThemes.DebugNotify(ex, Me)
        Finally
            SPICommonSource.cSPI.MELRADEXExit(TraceLevel)
        End Try
    End Sub

    Private Sub Start_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim TraceLevel As Integer

        Try
            TraceLevel = SPICommonSource.cSPI.MELRADEXEnter("SyncSchedMgr.cmdStart_Click", MELRADEXBase.EnterExitTraceLevels.fcnTL)

            If Me.listServers.SelectedItem Is Nothing Then
                Me.DispatchAlertMsg(SPICommonSource.SPI_Msg(MELRADEXBase.MELRADEXMessageCode.MSG_SchedMgrSelectServerToStart))
                Return
            End If

            If SchedMgrGlobals.SchedulerStart(DirectCast(Me.listServers.SelectedItem, ServerListItem).Server.ServerName, SchedCtl) Then
                RefreshServerList()
            End If

        Catch ex As Exception
            SchedMgrGlobals.g_WPFThemes.DebugNotify(ex, Me)
        Finally
            SPICommonSource.cSPI.MELRADEXExit(TraceLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Removing a scheduler only changes the database record. It clears HasScheduler and the busy
    ''' process id and does not touch the installed service.
    ''' </summary>
    Private Sub Remove_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim TraceLevel As Integer
        Dim ServerItem As MELRADEXServerItem

        Try
            TraceLevel = SPICommonSource.cSPI.MELRADEXEnter("SyncSchedMgr.cmdRemove_Click", MELRADEXBase.EnterExitTraceLevels.fcnTL)
            If Me.listServers.SelectedItem Is Nothing Then
                Me.DispatchAlertMsg(SPICommonSource.SPI_Msg(MELRADEXBase.MELRADEXMessageCode.MSG_SchedMgrSelectServerToRemove))
                Return
            End If

            ServerItem = DirectCast(Me.listServers.SelectedItem, ServerListItem).Server
            ' The old values are kept so that a failed database update can restore the in-memory
            ' record to match the database. The exception is then rethrown to the outer handler
            ' for notification.
            Dim OldHasScheduler = ServerItem.HasScheduler
            Dim OldSchedBusyProcessId = ServerItem.SchedBusyProcessId
            ServerItem.HasScheduler = False
            ServerItem.SchedBusyProcessId = 0
            Try
                ServerSet.UpdateDatabase()
            Catch
                ServerItem.HasScheduler = OldHasScheduler
                ServerItem.SchedBusyProcessId = OldSchedBusyProcessId
                Throw
            End Try

            RefreshServerList()

        Catch ex As Exception
            SchedMgrGlobals.g_WPFThemes.DebugNotify(ex, Me)
        Finally
            SPICommonSource.cSPI.MELRADEXExit(TraceLevel)
        End Try
    End Sub

    Private Sub Add_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim TraceLevel As Integer
        Dim AddScheduler As AddSchedulerForm

        Try
            TraceLevel = SPICommonSource.cSPI.MELRADEXEnter("SyncSchedMgr.cmdAdd_Click", MELRADEXBase.EnterExitTraceLevels.fcnTL)

            AddScheduler = New AddSchedulerForm
            ' After the add dialog closes with True, the scheduler's database definition is
            ' checked. The Finally makes sure the list is refreshed even when that check throws,
            ' and the exception still reaches the outer handler.
            If AddScheduler.ShowDialog Then
                ' Check if the scheduler database needs to change and make any changes. ' 
                Try
                    CheckSchedulerDBChange()
                Finally
                    RefreshServerList()
                End Try
            End If

        Catch ex As Exception
            SchedMgrGlobals.g_WPFThemes.DebugNotify(ex, Me)
        Finally
            SPICommonSource.cSPI.MELRADEXExit(TraceLevel)
        End Try
    End Sub

    Friend Delegate Sub RefershServerListDelegate()
    ''' <summary>
    ''' Elapsed is raised on a thread-pool thread, so the refresh is invoked synchronously on the UI
    ''' thread. Because AutoReset is False, disabling the timer after an error ends polling until a
    ''' later refresh enables it again.
    ''' </summary>
    Private Sub StatusTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles StatusTimer.Elapsed
        Try
            Me.Dispatcher.Invoke(New RefershServerListDelegate(AddressOf RefreshServerList))

        Catch ex As Exception
            ' Stop the timer because an error occured. Otherwise, keep trying to update the server list. 
            SchedMgrGlobals.g_WPFThemes.DebugNotify(ex, Me, , )
            StatusTimer.Enabled = False
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a worker thread. It reloads the server set, rebuilds the bound list with one entry
    ''' per server that has a scheduler, and decides whether to keep polling. e.Result starts False
    ''' and becomes True only when the whole pass completes. Exceptions are reported here, so the
    ''' completion handler normally sees no Error.
    ''' </summary>
    Private Sub BackgroundRefreshList_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles m_BackgroundRefreshList.DoWork


        Dim TraceLevel As Integer
        Dim srvritem As ServerListItem
        Dim SchedulerDescription As String = ""
        Dim SchedulerBusy As Boolean


        e.Result = False

        Try
            TraceLevel = SPICommonSource.cSPI.MELRADEXEnter("SyncSchedMgr.BackgroundRefreshList_DoWork", MELRADEXBase.EnterExitTraceLevels.fcnTL)

            Me.ProgressMessage = SPICommonSource.SPI_Msg(MELRADEXBase.MELRADEXMessageCode.MSG_SchedMgrProgressCheck)

            ServerSet.InitializeFromDatabase()

            ' The collection is cleared and filled through Dispatcher.Invoke because it is bound
            ' to the list view owned by the UI thread.
            Me.Dispatcher.Invoke(New ClearServerCollectionDelegate(AddressOf ClearServerCollection))

            For Each srvr As MELRADEXServerItem In ServerSet.Servers

                With srvr
                    Me.ProgressMessage = String.Format(SPICommonSource.SPI_Msg(MELRADEXBase.MELRADEXMessageCode.MSG_SchedMgrCheckStatus), .ServerName)
                    If .HasScheduler Then
                        srvritem = New ServerListItem
                        ' SchedulerDescription is passed in to receive a description from the
                        ' status query and is shown in parentheses after the server name. For
                        ' server ALPHA with description D, the entry reads ALPHA (D).
                        srvritem.Status = SchedMgrGlobals.SchedulerStatus(.ServerName, SchedCtl, SchedulerDescription)
                        srvritem.DisplayName = .ServerName & " (" & SchedulerDescription & ")"
                        srvritem.Server = srvr

                        ' Pause statuses are transient status. The status will change from start pending to started (running) or pause pending to paused. ' 
                        Select Case srvritem.Status
                            ' SchedulerBusy is never reset inside the loop, so a single pending
                            ' server anywhere in the set is enough to keep polling.
                            Case ServiceControllerStatus.ContinuePending, ServiceControllerStatus.PausePending, ServiceControllerStatus.StartPending, ServiceControllerStatus.StopPending
                                SchedulerBusy = True

                        End Select

                        Me.Dispatcher.Invoke(New AddToServerCollectionDelegate(AddressOf AddToServerCollection), srvritem)
                    End If
                End With
            Next srvr

            If SchedulerBusy Then
                ' The Scheduler is starting. Check back frequently for its current status until it has started. 
                StatusTimer.Interval = 1000
                StatusTimer.Enabled = True

            Else
                StatusTimer.Enabled = False
            End If

            e.Result = True

        Catch ex As Exception
            SchedMgrGlobals.g_WPFThemes.DebugNotify(ex, Me)
        Finally
            SPICommonSource.cSPI.MELRADEXExit(TraceLevel)
        End Try
    End Sub


    ''' <summary>
    ''' Runs on the UI thread after each refresh. Errors skip the button update, but the Finally
    ''' still clears the progress text and the busy indicator.
    ''' </summary>
    Private Sub BackgroundRefreshList_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles m_BackgroundRefreshList.RunWorkerCompleted

        Try
            If e.Error IsNot Nothing Then
                Return
            End If

            Try
                Me.ProgressMessage = SPICommonSource.SPI_Msg(MELRADEXBase.MELRADEXMessageCode.MSG_SchedMgrScheduleFound)

                ' Probes the local machine's scheduler service. If CanPauseAndContinue throws, for
                ' example because the service is not installed, the inner Catch sets Install
                ' enabled and Uninstall disabled. If it returns, the service exists and the
                ' buttons are set the other way round.
                If SchedCtl Is Nothing Then
                    SchedCtl = New ServiceController
                End If
                SchedCtl.MachineName = MachineName.LocalMachine.ComputerNameUpper
                SchedCtl.ServiceName = SchedMgrGlobals.g_ServiceName

                If SchedCtl.CanPauseAndContinue Then
                    cmdPause.Visibility = Windows.Visibility.Visible
                Else
                    cmdPause.Visibility = Windows.Visibility.Hidden
                End If

                cmdInstall.IsEnabled = False
                cmdUninstall.IsEnabled = True

            Catch ex As Exception
                cmdInstall.IsEnabled = True
                cmdUninstall.IsEnabled = False
            End Try

            EnableStartStop()

        Catch ex As Exception
            SchedMgrGlobals.g_WPFThemes.DebugNotify(ex)
        Finally
            ProgressMessage = ""
            BusyIndicator.IsBusy = False
        End Try

    End Sub


    ''' <summary>
    ''' Runs on a worker thread. It uninstalls the scheduler executable found in the application
    ''' folder, then checks whether the local service still exists to decide how to report the
    ''' result. Whichever branch is taken, e.Result becomes True unless an exception escapes.
    ''' </summary>
    Private Sub BackgroundUninstallScheduler_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles m_BackgroundUninstallScheduler.DoWork

        Dim TraceLevel As Integer

        e.Result = False

        Try
            TraceLevel = SPICommonSource.cSPI.MELRADEXEnter("SyncSchedMgr.BackgroundUninstallScheduler_DoWork", MELRADEXBase.EnterExitTraceLevels.fcnTL)
            Dim ValueBuilder As New StringBuilder(256)
            Dim InstExec As New System.Configuration.Install.AssemblyInstaller
            Dim SavedState As New Hashtable

            InstExec.Path = SPICommonSource.AppPath & "SyncScheduler.exe"
            ' Uninstall reuses an empty InstallContext and a fresh, empty saved-state table rather
            ' than any state recorded at install time.
            InstExec.UseNewContext = False
            InstExec.Context = New System.Configuration.Install.InstallContext

            SavedState.Clear()
            InstExec.Uninstall(SavedState)

            Try
                ' Reading Status on a service that is no longer registered throws. Success here
                ' means the service still exists, so the user is only told to check it. The Catch
                ' path treats the exception as proof of removal and clears the local server's
                ' HasScheduler in the database.
                SchedCtl = New ServiceController()
                SchedCtl.MachineName = MachineName.LocalMachine.ComputerNameUpper
                SchedCtl.ServiceName = SchedMgrGlobals.g_ServiceName
                Dim Status1 As ServiceControllerStatus = SchedCtl.Status
                Me.DispatchAlertMsg(SPICommonSource.SPI_Msg(MELRADEXBase.MELRADEXMessageCode.MSG_SchedMgrCheckAfterUninstall))
            Catch ex As Exception

                Me.DispatchAlertMsg(String.Format(SPICommonSource.SPI_Msg(MELRADEXBase.MELRADEXMessageCode.MSG_SchedMgrServiceNoLongerInstalled), MachineName.LocalMachine.ComputerName))

                ' Update the database ' 

                Dim ServerRecord As MELRADEXServerItem = ServerSet.FindServerByName(MachineName.LocalMachine.ComputerNameUpper)
                ' A missing local server record is raised as an error, which skips e.Result = True
                ' so the completion handler only clears the busy indicator.
                If ServerRecord Is Nothing Then
                    Throw New ApplicationException("Server record was not found. ")
                End If

                ServerRecord.HasScheduler = False
                ServerSet.UpdateDatabase()
            End Try

            e.Result = True

        Catch ex As Exception
            SchedMgrGlobals.g_WPFThemes.DebugNotify(ex, Me)
        Finally
            SPICommonSource.cSPI.MELRADEXExit(TraceLevel)
        End Try
    End Sub


    Private Sub BackgroundUninstallScheduler_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles m_BackgroundUninstallScheduler.RunWorkerCompleted

        Dim TraceLevel As Integer

        Try
            TraceLevel = SPICommonSource.cSPI.MELRADEXEnter("SyncSchedMgr.BackgroundUninstallScheduler_RunWorkerCompleted", MELRADEXBase.EnterExitTraceLevels.fcnTL)

            ' On success the buttons are flipped and a refresh runs, and that refresh clears the
            ' busy indicator when it finishes. On failure no refresh is started, so the busy
            ' indicator is cleared here.
            If e.Error Is Nothing AndAlso CBool(e.Result) Then
                cmdInstall.IsEnabled = True
                cmdUninstall.IsEnabled = False
                RefreshServerList()
            Else
                BusyIndicator.IsBusy = False
            End If

        Catch ex As Exception
            SchedMgrGlobals.g_WPFThemes.DebugNotify(ex, , , )
            BusyIndicator.IsBusy = False
        Finally
            SPICommonSource.cSPI.MELRADEXExit(TraceLevel)
        End Try
    End Sub


    ''' <summary>
    ''' Runs on a worker thread with the command-line array built by the install click handler. It
    ''' installs and commits the scheduler executable and then checks the local service state. A
    ''' Stopped state counts as success and marks the local server record as having a scheduler.
    ''' </summary>
    Private Sub BackgroundInstallScheduler_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles m_BackgroundInstallScheduler.DoWork

        e.Result = False

        Dim TraceLevel As Integer

        Try
            TraceLevel = SPICommonSource.cSPI.MELRADEXEnter("SyncSchedMgr.cmdInstall_Click", MELRADEXBase.EnterExitTraceLevels.fcnTL)
            Dim ValueBuilder As New StringBuilder(256)
            Dim InstExec As New System.Configuration.Install.AssemblyInstaller
            Dim SavedState As New Hashtable

            InstExec.Path = SPICommonSource.AppPath & "SyncScheduler.exe"
            InstExec.CommandLine = DirectCast(e.Argument, String())
            ' A new install context is built from CommandLine, which is how the log-file, user
            ' name and password options reach the installer.
            InstExec.UseNewContext = True

            SavedState.Clear()
            InstExec.Install(SavedState)
            InstExec.Commit(SavedState)

            SchedCtl = Nothing
            ' A freshly installed service is expected to be Stopped. Any other state goes to the
            ' failure alert with the last recorded error description, and e.Result stays False.
            If SchedMgrGlobals.SchedulerStatus(MachineName.LocalMachine.ComputerNameUpper, SchedCtl) = ServiceControllerStatus.Stopped Then
                ' Update the database  ' 
                Dim ServerRecord As MELRADEXServerItem = ServerSet.FindServerByName(MachineName.LocalMachine.ComputerNameUpper)
                If ServerRecord Is Nothing Then
                    Throw New ApplicationException("Server record was not found. ")
                End If

                ServerRecord.HasScheduler = True
                ServerSet.UpdateDatabase()
                Me.DispatchAlertMsg(String.Format(SPICommonSource.SPI_Msg(MELRADEXBase.MELRADEXMessageCode.MSG_SchedMgrInstalled), MachineName.LocalMachine.ComputerName))
                e.Result = True
            Else
                Me.DispatchAlertMsg(SPICommonSource.SPI_Msg(MELRADEXBase.MELRADEXMessageCode.MSG_SchedMgrInstFailed) & SPICommonSource.SPI_Msg(MELRADEXBase.MELRADEXMessageCode.MSG_SchedMgrInstFailed1) & SPICommonSource.SPI_Msg(MELRADEXBase.MELRADEXMessageCode.MSG_SchedMgrInstFailed2) & SPICommonSource.SPI_Msg(MELRADEXBase.MELRADEXMessageCode.MSG_SchedMgrInstFailed3) & vbCrLf & vbCrLf & SPICommonSource.cSPI.MELRADEXErr_Description)
            End If

        Catch ex As System.ComponentModel.Win32Exception
            Me.DispatchAlertMsg(SPICommonSource.SPI_Msg(MELRADEXBase.MELRADEXMessageCode.MSG_SchedMgrInstFailed) & SPICommonSource.SPI_Msg(MELRADEXBase.MELRADEXMessageCode.MSG_SchedMgrInstFailedLogon) & SPICommonSource.SPI_Msg(MELRADEXBase.MELRADEXMessageCode.MSG_SchedMgrInstFailed2) & SPICommonSource.SPI_Msg(MELRADEXBase.MELRADEXMessageCode.MSG_SchedMgrInstFailed3) & vbCrLf & vbCrLf & SPICommonSource.cSPI.MELRADEXErr_Description)
            Throw
        Catch ex As Exception
            SchedMgrGlobals.g_WPFThemes.DebugNotify(ex, Me)
        Finally
            SPICommonSource.cSPI.MELRADEXExit(TraceLevel)
        End Try
    End Sub


    Private Sub BackgroundInstallScheduler_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles m_BackgroundInstallScheduler.RunWorkerCompleted

        Dim TraceLevel As Integer

        Try
            TraceLevel = SPICommonSource.cSPI.MELRADEXEnter("SyncSchedMgr.BackgroundInstallScheduler_RunWorkerCompleted", MELRADEXBase.EnterExitTraceLevels.fcnTL)

            ' After a successful install, the scheduler needs a database definition file. If the
            ' folder lacks the expected file name, the standard definition is copied to that name.
            ' If the standard file is also missing, an error is written to the event log instead.
            ' The refresh that follows clears the busy indicator.
            If e.Error Is Nothing AndAlso CBool(e.Result) Then
                cmdInstall.IsEnabled = False
                cmdUninstall.IsEnabled = True

                If Not File.Exists(SchedMgrGlobals.cSyncDBAccess.DBInfoFolder & SchedMgrGlobals.cSyncDBAccess.DBInfoFileName) Then
                    Dim StandardDBInfoPath As String = SchedMgrGlobals.cSyncDBAccess.DBInfoFolder & SchedMgrGlobals.cSyncDBAccess.DBInfoFileNameStandard
                    If File.Exists(StandardDBInfoPath) Then
                        File.Copy(StandardDBInfoPath, SchedMgrGlobals.cSyncDBAccess.DBInfoFolder & SchedMgrGlobals.cSyncDBAccess.DBInfoFileName)
                    Else
                        SchedMgrGlobals.cSPIW.SPI_LogEvent("No database definition was found for the Scheduler. ", EventLogEntryType.Error)
                    End If
                End If

                RefreshServerList()
            Else
                BusyIndicator.IsBusy = False
            End If

        Catch ex As Exception
            SchedMgrGlobals.g_WPFThemes.DebugNotify(ex)
            BusyIndicator.IsBusy = False

        Finally
            SPICommonSource.cSPI.MELRADEXExit(TraceLevel)
        End Try
    End Sub

#End Region ' Methods


#Region " Functions "

    ''' <summary>
    ''' The progress setter always goes through Dispatcher.Invoke, a synchronous call, so the worker
    ''' thread waits until the UI thread has stored the text and raised PropertyChanged.
    ''' </summary>
    Private Delegate Sub SetProgressDelegate(ByVal msg As String)
    Private Sub UpdateProgressMessage(ByVal msg As String)
        Me.Dispatcher.Invoke(Threading.DispatcherPriority.Normal, New SetProgressDelegate(AddressOf SetProgressMessage), msg)
    End Sub
    Private Sub SetProgressMessage(ByVal msg As String)
        ' Len of Nothing is 0, so a Nothing message is stored as an empty string and bindings
        ' never receive Nothing.
        If Len(msg) = 0 Then
            Me.m_ProgressMessage = ""
        Else
            Me.m_ProgressMessage = msg
        End If
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ProgressMessage"))
    End Sub

    Private Delegate Sub SetBusyMessageDelegate(ByVal msg As String)

    Private Sub UpdateBusyMessage(ByVal msg As String)
        Me.Dispatcher.Invoke(Threading.DispatcherPriority.Normal, New SetBusyMessageDelegate(AddressOf SetBusyMessage), msg)
    End Sub
    Private Sub SetBusyMessage(ByVal msg As String)
        Me.m_BusyMessage = msg
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("BusyMessage"))
    End Sub

    Private Delegate Sub DisplayAlertDelegate(ByVal Message As String)
    ''' <summary>
    ''' From a worker thread the alert is invoked synchronously, so the worker continues only after
    ''' DisplayAlert has returned.
    ''' </summary>
    Private Sub DispatchAlertMsg(ByVal Message As String)
        ' If already on the same thread of the window, invoking the dispatcher throws an exception. ' 
        If Thread.CurrentThread Is Me.Dispatcher.Thread Then
            DisplayAlert(Message)
        Else
            Me.Dispatcher.Invoke(Threading.DispatcherPriority.Normal, New DisplayAlertDelegate(AddressOf DisplayAlert), Message)
        End If
    End Sub
    Private Sub DisplayAlert(ByVal Message As String)
        SchedMgrGlobals.g_WPFThemes.DisplayAlert(Message, Me)
    End Sub

    ''' <summary>
    ''' Starts the trace log before the first trace call, applies the theme, and runs the
    ''' application initialization. If initialization fails, the window closes. Otherwise it builds
    ''' the service and server sets, binds the list, and starts the first refresh.
    ''' </summary>
    Private Sub SyncSchedMgr_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Dim AppInit As New AppInitializeSchedMgr
        Dim TraceLevel As Integer

        Try
            SPICommonSource.cSPI.cMELRADEXLog.StartFileNameWithDate = False
            SPICommonSource.cSPI.cMELRADEXLog.LogFileNamePrefix = SPICommonSource.cSPI.ProductTracePrefix & ModuleName
            ' Logging must start before MELRADEXEnter on the next line so the Enter and Exit pair
            ' for this handler is written to the new log.
            SPICommonSource.cSPI.cMELRADEXLog.LogStart(True, True, 1000)
            TraceLevel = SPICommonSource.cSPI.MELRADEXEnter("SyncSchedMgr.Form_Load", MELRADEXBase.EnterExitTraceLevels.fcnTL)

            SchedMgrGlobals.g_WPFThemes.SetWindowToTheme(Me)
            SchedMgrGlobals.g_WPFThemes.SetPanelToTheme(panelPage)
            SchedMgrGlobals.g_WPFThemes.SetPanelToTheme(panelBusy)
            ' The busy indicator binds BusyMessage and ProgressMessage from this window, which is
            ' why both properties raise PropertyChanged.
            Me.BusyIndicator.DataContext = Me

            Dim ComConfig As New ValriRia(SPICommonSource.cSPI)
            Dim InitCheck As Boolean = AppInit.AppInit
            AppInit = Nothing
            Me.Icon = DirectCast(Application.Current.Resources("SureSyncIcon"), System.Windows.Media.Imaging.BitmapImage)

            If InitCheck Then
                StatusTimer = New System.Timers.Timer()
                ' One-shot timer. The refresh worker alone decides when the next tick happens.
                StatusTimer.AutoReset = False

                ' Start as busy. After that, RefreshServerList will control whether it's busy. ' 
                BusyIndicator.IsBusy = True

                ServiceSet = New ComServiceSet(SPICommonSource.cSPI, ComConfig)
                ServerSet = New MELRADEXServerSet(SPICommonSource.cSPI, ServiceSet, SchedMgrGlobals.cSyncDBAccess)
                ' The server set is loaded once here so that an Install click made before the
                ' first refresh finishes can still find LocalServer. Each refresh reloads it
                ' again.
                ServerSet.InitializeFromDatabase()

                StatusServer = ServiceSet.LocalServiceItem


                ' IMPORTANT:  the resource name must match the name of the CollectionViewSource in XAML.
                DirectCast(Me.Resources("ServerListCollection"), System.Windows.Data.CollectionViewSource).Source = Me.m_SchedCollection

                RefreshServerList()
                ' This alert can appear while the first refresh is still running in the background
                ' with the busy indicator shown.
                If SchedMgrGlobals.SchedulerConfigDiffers Then
                    ' Check if the Desktop database does not match the Scheduler Service database. ' 
                    SchedMgrGlobals.g_WPFThemes.DisplayAlert("Caution: The database being used for the Scheduler is not the current machine referenced by the Desktop program. ")
                End If

            Else
                Me.Close()
            End If

        Catch ex As Exception
            SchedMgrGlobals.g_WPFThemes.DebugNotify(ex, Me)
        Finally
            SPICommonSource.cSPI.MELRADEXExit(TraceLevel)
        End Try
    End Sub

    Private Sub SyncSchedMgr_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        WPFScreen.FitOntoScreen(Me, e)
    End Sub

    ''' <summary>
    ''' Runs only after a scheduler is added. When the local server has a scheduler, it compares the
    ''' scheduler's database definition file with the database the desktop program is using. If they
    ''' differ, it overwrites the scheduler's file with the standard definition. Errors are attached
    ''' to the trace and rethrown, so the caller's Finally still refreshes the list.
    ''' </summary>
    Private Sub CheckSchedulerDBChange()

        Dim TraceLevel As Integer
        Dim DBInfoDoesNotMatch As Boolean
        Dim SchedulerDBInfoPath As String

        Dim SQLInstanceName As String
        Dim SQLFailoverPartner As String
        Dim SQLDatabaseName As String
        Dim Register1 As String
        Dim Register2 As String

        Dim DBConfigSet As SureSyncDBConfig

        Try
            TraceLevel = cSPI.MELRADEXEnter("SyncSchedMgr.CheckSchedulerDBChange", MELRADEXBase.EnterExitTraceLevels.fcnTL)

            ' Refresh the server set to get the latest information. ' 
            ServerSet.InitializeFromDatabase()

            DBInfoDoesNotMatch = False

            ' Check if the scheduler database is different from the Desktop program databaes. ' 
            SchedulerDBInfoPath = SPICommonSource.cSPI.SharedDataFolderForProductVersion & SchedMgrGlobals.cSyncDBAccess.DBInfoFileNameScheduler

            If ServerSet.LocalServer IsNot Nothing AndAlso ServerSet.LocalServer.HasScheduler Then
                SQLInstanceName = ""
                SQLFailoverPartner = ""
                SQLDatabaseName = ""
                Register1 = ""
                Register2 = ""

                If File.Exists(SchedulerDBInfoPath) Then
                    ' Open the file to read database information. ' 
                    DBConfigSet = New SureSyncDBConfig
                    ' Constraints are turned off while reading so rows with a null Flags column
                    ' load. Each null Flags is then set to 0 before the changes are accepted and
                    ' constraints are turned back on.
                    DBConfigSet.EnforceConstraints = False
                    DBConfigSet.Clear()
                    DBConfigSet.ReadXml(SchedulerDBInfoPath, System.Data.XmlReadMode.Auto)

                    For Each SureSyncDBConfigRow As SureSyncDBConfig.DBConfigRow In DBConfigSet.DBConfig
                        If SureSyncDBConfigRow.IsFlagsNull Then
                            SureSyncDBConfigRow.Flags = 0
                        End If
                    Next SureSyncDBConfigRow

                    DBConfigSet.AcceptChanges()
                    DBConfigSet.EnforceConstraints = True

                    ' Only the first DBConfig row is compared. With no rows, or no file at all,
                    ' the database name stays empty, which the next test treats as a mismatch.
                    If DBConfigSet.DBConfig.Count > 0 Then
                        With DBConfigSet.DBConfig(0)
                            SQLInstanceName = .SQLInstanceName
                            SQLDatabaseName = .DatabaseName
                            Register1 = .Register1
                            Register2 = .Register2
                            SQLFailoverPartner = .FailoverPartner
                        End With
                    End If


                End If

                ' All comparisons ignore case. For example, a file naming database syncdb on
                ' instance SRV1 matches a desktop setting of SyncDB on srv1 as long as the
                ' failover partners also agree. A missing file always leads to the copy below.
                If Len(SQLDatabaseName) = 0 OrElse
                        SQLDatabaseName.ToLower <> SchedMgrGlobals.cSyncDBAccess.SQLDatabaseName.ToLower OrElse
                        SQLInstanceName.ToLower <> SchedMgrGlobals.cSyncDBAccess.SQLServerName.ToLower() OrElse
                        SQLFailoverPartner.ToLower <> SchedMgrGlobals.cSyncDBAccess.SQLFailoverPartner.ToLower Then

                    DBInfoDoesNotMatch = True
                    ' Notify the user that the Scheduler Service now references the current database. ' 
                    SchedMgrGlobals.g_WPFThemes.DisplayAlert("Your Scheduler Service has been modified to reference your current database. ")
                End If

            End If

            If DBInfoDoesNotMatch Then

                ' Overwrites the scheduler's definition with the standard one from the same shared
                ' data folder, so both programs point at the same database.
                File.Copy(SPICommonSource.cSPI.SharedDataFolderForProductVersion & SchedMgrGlobals.cSyncDBAccess.DBInfoFileNameStandard, SchedulerDBInfoPath, True)

            End If


        Catch ex As Exception
            SPICommonSource.SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(TraceLevel)
        End Try
    End Sub

#End Region '  Functions


End Class

End Namespace
