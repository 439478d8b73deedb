' Startup and housekeeping for the main ribbon window. On load it restores the saved window
' geometry from a per-user registry key, wires data contexts, builds the status bar and starts log
' purging; RegistryValuesSet writes the same values back to that key. DesktopBusyStart and
' DesktopBusyEnd disable and re-enable the ribbon and property panel, marshalling to the UI thread
' when called from another thread. BuildStatusBar probes the local scheduler service and repairs
' schedules whose server no longer hosts a scheduler. When a job is due and no suitable scheduler
' is running, it calls ActivateScheduler, which can launch the scheduler manager through
' ConfigureSchedulers.
Imports System.Data.Common
Imports System.DirectoryServices
Imports System.IO
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports SPIStdBaseWLib
Imports WelreRix
Imports QuaroTo
Imports System.ServiceProcess
Imports ZendaTec
Imports ElvaVo
Imports SPISqlLib
Imports SyncSQLDBLib
Imports Telerik.Windows.Data
Imports SPILicenseLib
Imports GalbeTec
Imports LandaRia
Imports SPIComServiceSetLib
Imports ValriRiaLib
Imports SyncCommonLib
Imports SyncLicenseLib
Imports Telerik.Windows.Controls
Imports SyncObjSecurityLib

Namespace SyncDesktop
Partial Public Class MainWindow
    Inherits Telerik.Windows.Controls.RadRibbonWindow

    ''' <summary>
    ''' Startup order matters here: geometry and tree width are restored before the UI control is
    ''' initialized, and data contexts are set before BuildStatusBar, which may show prompts that
    ''' depend on them.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim aHndl As Integer
        Try
            aHndl = cSPI.MELRADEXEnter("MainWindow.MainWindow_Loaded")

            g_WPFThemes.SetControlToTheme(Me) 'set overall theme
            g_WPFThemes.SetControlToTheme(panelStatus, Nothing, Nothing, Nothing, True) 'gainsboro on status bar that we created so we can show the right color

            'Hookup lv1 dispatcher to server set class so we can report scheduler status at lv1 remotely
            ServerSet.Dispatcher = Dispatcher

            'setup the initial window size
            NextRefresh = 0
            ' Besides the window bounds, this sets the tree column width on the UI control's grid,
            ' so it must run before anything sizes that column.
            RegistryValuesGet()

            BusyIndicator.DataContext = Me

            panelStatus.DataContext = Me

            Icon = BitmapFrame.Create(New Uri("pack://application:,,,/SyncDesktop;component/Images/SureSyncIcon 48x48.png", UriKind.RelativeOrAbsolute))
            g_MainIcon = Icon 'so other windows can use this icon for progress (not child)

            ' Fitted again after the icon and theme are applied, on top of the fit already done
            ' inside RegistryValuesGet.
            WPFScreen.FitOntoScreen(Me)

            ' Clears any application-wide cursor override so the window's own Cursor, set by the
            ' busy methods, takes effect.
            Mouse.OverrideCursor = Nothing

            SetLicensedTabs()

            'Initialize control logic
            ctlSureSyncUI.InitializeSureSyncUI()

            'Set SureSyncUI as data context for tabs that use it
            tabSureSync.DataContext = ctlSureSyncUI
            menuSwitchDB.DataContext = ctlSureSyncUI
            tabSQLProtection.DataContext = ctlSureSyncUI
            tabSyncEndpoint.DataContext = ctlSureSyncUI
            ribbonBar.DataContext = Me

            ' Must run after the data contexts above, because it may prompt about schedulers and
            ' it fills the status labels bound to this window.
            BuildStatusBar()

            'Using the configured registry default (none) or the one found in the command tail, if any, select the config panel to be shown on start.
            SelectSavedRibbonTab()

            ' Log purging starts last, so a failure earlier in the Try skips it.
            PurgeLogs.StartPurgeTask(cSyncDBAccess)

        Catch ex As LandaRia.MELRADEXException
            g_WPFThemes.DisplayAlert(MELRADEXException.MELRADEX_ExceptionMessage(ex), Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner)
        Catch ex As System.Exception
            SPI_AssertNotify(ex)
        Finally
            ' In Finally so the ribbon, tabs and scheduler button are re-enabled even when loading
            ' failed part way through.
            DesktopBusyEnd()
            cSPI.MELRADEXExit(aHndl)
        End Try
    End Sub 'MainWindow_Loaded

    ''' <summary>
    ''' Puts the window into a busy state with a message. When called off the UI thread, it queues
    ''' itself on the Dispatcher with BeginInvoke and returns before the UI has changed.
    ''' </summary>
    Friend Sub DesktopBusyStart(ByVal Msg As String)
        If Not Me.Dispatcher.CheckAccess() Then
            Me.Dispatcher.BeginInvoke(New NoArgReturnsNothingDelegate(Sub() DesktopBusyStart(Msg)))
        Else
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("DesktopBusyStart: " & Msg)
            BusyTaskMessage = Msg
            Cursor = System.Windows.Input.Cursors.Wait
            ' Only the open backstage or the currently selected tab is disabled, plus the property
            ' control; other tabs keep their state.
            If ribbonBar.IsBackstageOpen Then
                ribbonBar.Backstage.IsEnabled = False
            Else
                ribbonBar.SelectedTab.IsEnabled = False
                ctlSureSyncUI.PropControl.IsEnabled = False
            End If
            cmdScheduler.IsEnabled = False
        End If
    End Sub  'DesktopBusyStart

    ''' <summary>
    ''' Ends the busy state and optionally shows AlertMsg, using the same thread marshalling as
    ''' DesktopBusyStart.
    ''' </summary>
    Friend Sub DesktopBusyEnd(Optional ByVal AlertMsg As String = "")
        If Not Me.Dispatcher.CheckAccess() Then
            Me.Dispatcher.BeginInvoke(New NoArgReturnsNothingDelegate(Sub() DesktopBusyEnd(AlertMsg)))
        Else
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("DesktopBusyEnd: " & AlertMsg)
            ' Len returns 0 for both an empty string and Nothing, so either skips the alert.
            If Len(AlertMsg) > 0 Then
                g_WPFThemes.DisplayAlert(AlertMsg, Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner)
            End If
            BusyTaskMessage = ""
            Cursor = Nothing

            ' Re-enabling is unconditional and covers the backstage, the three named tabs and the
            ' scheduler button, whatever DesktopBusyStart disabled.
            ctlSureSyncUI.PropControl.IsEnabled = True

            ribbonBar.Backstage.IsEnabled = True
            tabSureSync.IsEnabled = True
            tabSQLProtection.IsEnabled = True
            tabSyncEndpoint.IsEnabled = True
            cmdScheduler.IsEnabled = True
        End If
    End Sub  'DesktopBusyEnd


    ''' <summary>
    ''' Reads window position, size, state and tree width from the per-user key under the product
    ''' base key plus "\Desktop". A missing key is created, so a first run falls back to the
    ''' defaults below.
    ''' </summary>
    Private Sub RegistryValuesGet()
        Dim aReg As Microsoft.Win32.RegistryKey = Nothing
        Dim rHndl As Integer

        Try
            rHndl = cSPI.MELRADEXEnter("MainWindow.RegistryValuesGet")

            'get reg values for DB, existing and size/position from per machine area for this user
            aReg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(cSPI.ProductRegBaseKeyWithVer & "\Desktop", False)
            If aReg Is Nothing Then
                aReg = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(cSPI.ProductRegBaseKeyWithVer & "\Desktop")
                If aReg Is Nothing Then
                    cSPI.MELRADEX_ErrAttach(1010, SPI_Msg(2872) & cSPI.ProductRegBaseKeyWithVer & "\Desktop", False)
                    cSPI.MELRADEX_ErrRaise()
                End If
            End If
            ' Forced to Normal first so the Left/Top/Width/Height values below apply to the
            ' restored bounds; Maximized is reapplied afterwards only if it was saved.
            WindowState = System.Windows.WindowState.Normal

            Dim dWidth As Double
            Dim dState As Integer

            Double.TryParse(CStr(aReg.GetValue("WinWidth")), dWidth)
            ' The stored width decides whether any geometry is trusted. For example, a saved
            ' WinWidth of 150, or a missing value that parses to 0, leaves the XAML size
            ' untouched; 1024 restores all four values.
            If dWidth > 200 Then
                ' If WinLeft is missing, CStr gives an empty string, TryParse fails and writes 0
                ' back into Left.
                Double.TryParse(CStr(aReg.GetValue("WinLeft")), Left)

                Double.TryParse(CStr(aReg.GetValue("WinHeight")), Height)

                Double.TryParse(CStr(aReg.GetValue("WinTop")), Top)

                Double.TryParse(CStr(aReg.GetValue("WinWidth")), Width)
            End If ' dWidth > 200 

            WPFScreen.FitOntoScreen(Me)

            'Set window state
            dState = CInt(aReg.GetValue("WinStateNum", CInt(0)))
            If dState = System.Windows.WindowState.Maximized Then WindowState = System.Windows.WindowState.Maximized

            'Set treeView/properties window size
            Dim dTreeWidth As Double
            Double.TryParse(CStr(aReg.GetValue("TreeWidth7")), dTreeWidth)
            ' Widths outside the open range 20 to 800 fall back to 340; for example, a saved 900
            ' becomes 340 and 250 is kept.
            If dTreeWidth > 20 AndAlso dTreeWidth < 800 Then
                ctlSureSyncUI.gridBody.ColumnDefinitions(0).Width = New GridLength(dTreeWidth)
            Else
                ctlSureSyncUI.gridBody.ColumnDefinitions(0).Width = New GridLength(340)
            End If
        Catch ex As System.Exception
            SPI_AssertNotify(ex)
        Finally
            If aReg IsNot Nothing Then
                aReg.Close()
                aReg = Nothing
            End If

            cSPI.MELRADEXExit(rHndl)
        End Try
    End Sub ' RegistryValuesGet()


    ''' <summary>
    ''' Writes the window and tree layout back to the same per-user key that RegistryValuesGet
    ''' reads, creating the key if it is missing.
    ''' </summary>
    Private Sub RegistryValuesSet()
        Dim aReg As Microsoft.Win32.RegistryKey = Nothing
        Dim rHndl As Integer

        Try
            rHndl = cSPI.MELRADEXEnter("MainWindow.RegistryValuesSet")
            'restore reg values for DB, existing and size/position from per machine area for this user
            aReg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(cSPI.ProductRegBaseKeyWithVer & "\Desktop", True)
            If aReg Is Nothing Then
                aReg = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(cSPI.ProductRegBaseKeyWithVer & "\Desktop")
                If aReg Is Nothing Then
                    ' If reg key empty due to user move machine clean or upgrade, just create again
                    cSPI.MELRADEX_ErrAttach(1010, SPI_Msg(2872) & cSPI.ProductRegBaseKeyWithVer & "\Desktop", False)
                    cSPI.MELRADEX_ErrRaise()
                End If
            End If

            ' Bounds are saved only in the Normal state, so a maximized or minimized window keeps
            ' the last restored size for the next launch.
            If WindowState = System.Windows.WindowState.Normal Then
                aReg.SetValue("WinLeft", CInt(Left))
                aReg.SetValue("WinHeight", CInt(Height))
                aReg.SetValue("WinTop", CInt(Top))
                aReg.SetValue("WinWidth", CInt(Width))
            End If

            ' Stored as the enum's integer value, which RegistryValuesGet compares against
            ' Maximized.
            aReg.SetValue("WinStateNum", CInt(WindowState))

            ' CInt rounds the pixel width to the nearest integer, for example 340.6 becomes 341.
            aReg.SetValue("TreeWidth7", CInt(ctlSureSyncUI.gridBody.ColumnDefinitions(0).Width.Value))

        Catch ex As System.Exception
            AssertDebugNotify(ex)
        Finally
            If aReg IsNot Nothing Then
                aReg.Close()
                aReg = Nothing
            End If
            cSPI.MELRADEXExit(rHndl)
        End Try
    End Sub ' RegistryValuesSet()

    Private Sub Website_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            ' Opens the vendor website through the shell's default handler; any failure is only
            ' reported.
            Process.Start("https://www.vendor.example")
        Catch ex As System.Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try
    End Sub 'Website_Click

    Private Sub Help_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        cSyncCommon.DisplayHelpTopic(g_HelpTopicId)
    End Sub 'Help_Click


    Private Sub ribbonBar_HelpRequested(ByVal sender As Object, ByVal e As Telerik.Windows.RadRoutedEventArgs) Handles ribbonBar.HelpRequested
        ' The ribbon's built-in help request always opens topic "1", unlike Help_Click, which uses
        ' the current g_HelpTopicId.
        cSyncCommon.DisplayHelpTopic("1")
    End Sub
    Private Sub menuExit_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles menuExit.Click
        Close()
    End Sub

    ''' <summary>
    ''' Refreshes the status bar labels and checks whether any schedule is due while no scheduler is
    ''' running, prompting the user where needed.
    ''' </summary>
    Public Sub BuildStatusBar() '3 Scheduler, Server, DB 
        Dim aHndl As Integer
        Dim NextJobAvailable As Boolean
        Try
            aHndl = cSPI.MELRADEXEnter("MainWindow.BuildStatusBar")

            ' The localized message is a format string whose first placeholder receives the
            ' licensed company name.
            lblLicensedUser.Text = String.Format(SPI_Msg(6401), cSyncLicense.LicensedCompany)
            lblDatabase.Text = ""
            lblDatabase.ToolTip = ""

            Dim UseLocalScheduler As Boolean = False
            If (ServerSet.LocalServer IsNot Nothing AndAlso ServerSet.LocalServer.HasScheduler) Then
                'Scheduler status and control for local machine
                Try
                    ' The controller is cached in m_SchedCtl across calls; ActivateScheduler
                    ' disposes it so the next call here builds a fresh one.
                    If (m_SchedCtl Is Nothing) Then m_SchedCtl = New System.ServiceProcess.ServiceController
                    m_SchedCtl.MachineName = MachineName.LocalMachine.ComputerName
                    m_SchedCtl.ServiceName = g_SchedulerServiceName
                    ' Reading CanPauseAndContinue makes the controller query the service, which
                    ' throws if the scheduler service is not installed on this machine. That
                    ' routes control to the catch below; the value itself is unused.
                    Dim aCanPause As Boolean = m_SchedCtl.CanPauseAndContinue
                    UseLocalScheduler = True
                Catch exSched As Exception
                    ' Reached when the local server is marked as a scheduler but its service could
                    ' not be queried; confirming opens the scheduler manager.
                    If Not g_WPFThemes.DisplayConfirm(SPI_Msg(5164) & String.Format(SPI_Msg(3976), cSPI.ProductName) _
                        & ControlChars.NewLine & ControlChars.NewLine & SPI_Msg(4670), , , , , 400, True) Then
                        'This machine is configured to have a scheduler but bad alias or no schedulers entry in com service
                    Else
                        ConfigureSchedulers()
                    End If
                End Try
            End If

            Try
                'If schedule due, see if scheduler running and if not prompt to start it.
                Dim aServerMustBeRunning As String = ""
                ' Read-committed context scoped by Using, so it is disposed before the prompting
                ' logic below runs.
                Using aDBContext = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                    Dim aSchedList As List(Of Schedule) = WelreRix.EntityHelper.ExecuteLinqQuery(Of List(Of Schedule))(Function()
                                                                                                                                     Return (From s As Schedule In aDBContext.Schedules
                                                                                                                                            Select s).ToList
                                                                                                                                 End Function, "SchedList")

                    Dim aSchedule As Schedule
                    For Each aSchedule In aSchedList
                        'If designated server for this schedule is no longer defined as a scheduler, fix it
                        If Len(aSchedule.SchedServer) > 0 Then
                            Dim aServer As MELRADEXServerItem = ServerSet.FindServerByName(aSchedule.SchedServer)
                            If (aServer IsNot Nothing AndAlso aServer.HasScheduler) Then
                                'OK
                            Else
                                If aSchedule.ScheduleType = 1 Then
                                    'clear the server name on this local/default job
                                    g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(5166), aSchedule.ScheduleName, aSchedule.SchedServer) & SPI_Msg(5167), , , , , 400)
                                Else
                                    g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(5168), aSchedule.ScheduleName, aSchedule.SchedServer) & SPI_Msg(5169), , , , , 400)
                                End If
                                ' The server name is cleared and saved one schedule at a time,
                                ' right after the user is told, so each repair is persisted on its
                                ' own.
                                aSchedule.SchedServer = ""
                                cSyncDBAccess.SaveChanges(aDBContext)
                            End If
                        End If

                        ' A schedule counts as due if it is Waiting and its next run time has
                        ' passed, or if it is Ready. Exit For means only the first due schedule,
                        ' in query order, is considered.
                        If (aSchedule.Status = ElvaVo.SureSyncEnums.ScheduleStatus_Waiting AndAlso aSchedule.NextExecution < Now()) OrElse aSchedule.Status = ElvaVo.SureSyncEnums.ScheduleStatus_Ready Then
                            NextJobAvailable = True
                            ' Bit 64 of Flags marks a schedule that must run on its own server.
                            ' For example, Flags = 65 has the bit set, so that schedule's server
                            ' becomes the one that must be running.
                            If (Len(aSchedule.SchedServer) > 0 AndAlso (aSchedule.Flags And 64)) Then
                                aServerMustBeRunning = aSchedule.SchedServer
                            End If
                            Exit For
                        End If
                    Next
                End Using

                If (NextJobAvailable) Then
                    ' Skipped only when the required server is this machine and no local scheduler
                    ' was usable. An empty required server never equals the computer name, so it
                    ' always enters.
                    If (aServerMustBeRunning.ToLower <> MachineName.LocalMachine.ComputerName.ToLower OrElse UseLocalScheduler) Then
                        Dim aDoActivateScheduler As Boolean = True
                        ' An empty required server with no usable local scheduler means there is
                        ' no target to start.
                        If (Not UseLocalScheduler AndAlso String.IsNullOrEmpty(aServerMustBeRunning)) Then
                            'In this case the local machine is not configured to have a scheduler
                            'And we were only prompted to start a remote scheduler for some machineside reason
                            'So if that has now changed, must stay silent.
                            aDoActivateScheduler = False
                        Else
                            ' Any scheduler server with a busy process id suppresses the prompt
                            ' when no server is required; otherwise only a running instance on the
                            ' required server does.
                            For Each aServer In ServerSet.Servers
                                If (aServer.HasScheduler AndAlso aServer.SchedBusyProcessId) Then
                                    If Len(aServerMustBeRunning) > 0 Then ' If a schedule has the 'Run must start on machine or skip' flag, look at server,
                                        'else just start a scheduler anywhere
                                        If aServerMustBeRunning.Equals(aServer.ServerName, StringComparison.InvariantCultureIgnoreCase) Then
                                            aDoActivateScheduler = False 'just silently refresh the UI of scheduler machine
                                            Exit For
                                        End If
                                    Else
                                        aDoActivateScheduler = False
                                        Exit For
                                    End If
                                End If
                            Next
                        End If

                        If aDoActivateScheduler Then
                            ' The caller passes the required server, which may be empty;
                            ' ActivateScheduler returns early if that named server's scheduler
                            ' service is already running.
                            ActivateScheduler(LoadSchedPrompt.OverdueJob, aServerMustBeRunning)
                        End If
                    End If
                End If
            Catch ex As Exception
                AssertDebugNotify(ex)
            End Try

            ' Runs whether or not the scheduler check above failed, since that inner Try swallows
            ' its own errors.
            UpdateStatusPanels()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(aHndl)
        End Try
    End Sub 'BuildStatusBar

    ''' <summary>
    ''' Attaches the error to the cSPI error state and rethrows, so callers see the failure;
    ''' BuildStatusBar's outer handler reports it.
    ''' </summary>
    Public Sub UpdateStatusPanels()
        Dim aHndl As Integer
        Try
            aHndl = cSPI.MELRADEXEnter("MainWindow.UpdateStatusPanels")

            lblDatabase.Text = cSyncDBAccess.SQLDatabaseName
            lblDatabase.ToolTip = "[" & cSyncDBAccess.SQLServerName & "] " & cSyncDBAccess.SQLDatabaseName
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(aHndl)
        End Try
    End Sub 'UpdateStatusPanels

    ''' <summary>
    ''' Thin wrapper that forwards to cSyncCommon.DebugNotify with the same optional arguments.
    ''' </summary>
    Public Sub AssertDebugNotify(Optional ByVal Exception As System.Exception = Nothing, Optional ByVal OptMsg As String = "",
            Optional ByVal OptIcon As Microsoft.VisualBasic.MsgBoxStyle = MsgBoxStyle.Critical)
        cSyncCommon.DebugNotify(Exception, OptMsg, OptIcon)
    End Sub 'AssertDebugNotify


    ''' <summary>
    ''' Selects which confirmation ActivateScheduler shows: OverdueJob (0) for a due job and
    ''' firstprompt (1) for the initial offer.
    ''' </summary>
    Public Enum LoadSchedPrompt
        firstprompt = 1
        OverdueJob = 0
    End Enum

    ''' <summary>
    ''' Connects to the status services, then launches the scheduler manager executable from the
    ''' application folder with log and trace switches. The whole window is disabled while
    ''' connecting.
    ''' </summary>
    Public Sub ConfigureSchedulers()
        Dim FilePath As String
        Dim aHndl As Integer
        Dim ShellOperands As String = " "

        Try
            aHndl = cSPI.MELRADEXEnter("MainWindow.ConfigureSchedulers")

            IsEnabled = False
            BusyTaskMessage = "Connecting to agent..."
            ctlSureSyncUI.ConnectToStatusServices(False)
            ' Without at least one status service there is nothing to supply scheduler status, so
            ' it stops here; the Return still runs Finally, which re-enables the window.
            If StatusServices.Count = 0 Then
                g_WPFThemes.DisplayAlert("No agent is active to supply status. Please start the SureSync Communications Agent service on the machine where your Scheduler will run and then try again. ",
                                         , , , , 400)
                Return
            End If

            ' AppPath is concatenated directly, so it must already end with a path separator.
            FilePath = AppPath & "SyncSchedMgr.exe"

            ' ShellOperands starts as a single space. For example, with a log folder of C:\Logs
            ' and wrapped tracing it becomes "  /P"C:\Logs" /TW".
            If Len(cSPI.cMELRADEXLog.LogFolder) > 0 Then ShellOperands = ShellOperands & " /P" & ControlChars.Quote & cSPI.cMELRADEXLog.LogFolder & ControlChars.Quote
            If cSyncCommon.OptTraceUserInterface Then
                If OptTraceWrap Then
                    ShellOperands &= " /TW"
                Else
                    ShellOperands &= " /T"
                End If
            End If

            cSPI.cMELRADEXLog.InsertMsg("FilePath = " & FilePath & ";  ShellOperands = " & ShellOperands)

            '<= Start this process in the folder where the current application is running.
            Dim startInfo As New ProcessStartInfo() With {.Arguments = ShellOperands,
                                    .FileName = FilePath,
                                    .WindowStyle = ProcessWindowStyle.Normal,
                                    .WorkingDirectory = AppPath}
            ' The process is not waited on, so Finally re-enables the window as soon as the launch
            ' returns.
            System.Diagnostics.Process.Start(startInfo)
        Catch ex As Win32Exception
            ' Win32Exception is what Process.Start raises when the executable cannot be started,
            ' for example when the file is missing.
            g_WPFThemes.DisplayAlert(SPI_Msg(6007), , , , , 400)
        Catch ex As LandaRia.MELRADEXException
            g_WPFThemes.DisplayAlert(MELRADEXException.MELRADEX_ExceptionMessage(ex), Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner)
        Catch ex As Exception
            AssertDebugNotify(ex)
        Finally
            IsEnabled = True
            BusyTaskMessage = ""
            cSPI.MELRADEXExit(aHndl)
        End Try
    End Sub 'ConfigureSchedulers

    ''' <summary>
    ''' Decides whether to offer starting a scheduler. A named server whose service is already
    ''' Running returns True at once without prompting.
    ''' </summary>
    Public Function ActivateScheduler(ByRef Prompt As LoadSchedPrompt, Optional ByVal ServerName As String = "") As Boolean
        Static m_SchedPrompt As Boolean
        Dim aHndl As Integer
        Dim aActivateScheduler As Boolean = False

        Try
            aHndl = cSPI.MELRADEXEnter("MainWindow.ActivateScheduler")

            If Len(ServerName) > 0 Then
                Dim aSchedCtl As ServiceController = New ServiceController
                Dim aMsg As String = ""
                If SchedulerStatus(ServerName, aSchedCtl, aMsg) = ServiceControllerStatus.Running Then
                    Return True
                End If
            End If

            ' The Static flag keeps its value across calls on this instance; once set, later calls
            ' return False without showing another prompt.
            If m_SchedPrompt Then Return False 'Already got a prompt up and pending so this call is  ignored.
            m_SchedPrompt = True

            Dim aConfig As Boolean = False

            Select Case Prompt
                Case LoadSchedPrompt.OverdueJob
                    aConfig = g_WPFThemes.DisplayConfirm(SPI_Msg(5173) & SPI_Msg(5174),
                        , , , , 400, True)
                ' The first-time offer is shown only if some server is configured with a
                ' scheduler; otherwise aConfig stays False and nothing more happens.
                Case LoadSchedPrompt.firstprompt
                    If FirstSchedulerDefined IsNot Nothing Then
                        aConfig = g_WPFThemes.DisplayConfirm(SPI_Msg(5171) & SPI_Msg(5172),
                            , , , , 400, True)
                    End If
            End Select

            If aConfig Then
                If FirstSchedulerDefined Is Nothing Then
                    ' The user agreed, but no server hosts a scheduler, so the user is only told
                    ' how to configure one.
                    g_WPFThemes.DisplayAlert(SPI_Msg(5175) & SPI_Msg(5176),
                        , , , , 400)
                Else
                    If Len(ServerName) = 0 Then
                        ServerName = FirstSchedulerDefined.ServerName 'just start any one that comes to hand
                    End If
                    ConfigureSchedulers()
                    ' Drops the cached controller so the next BuildStatusBar rebuilds it against
                    ' the possibly reconfigured service.
                    If m_SchedCtl IsNot Nothing Then
                        m_SchedCtl.Dispose()
                        m_SchedCtl = Nothing
                    End If
                End If
            End If
        Catch ex As LandaRia.MELRADEXException
            g_WPFThemes.DisplayAlert(MELRADEXException.MELRADEX_ExceptionMessage(ex), Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner)
        Catch ex As Exception
            AssertDebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(aHndl)
        End Try

        Return aActivateScheduler
    End Function

    ''' <summary>
    ''' The first server in ServerSet.Servers order that has a scheduler, or Nothing when none does.
    ''' </summary>
    Private ReadOnly Property FirstSchedulerDefined As MELRADEXServerItem
        Get
            Dim FirstScheduler As MELRADEXServerItem = Nothing
            For Each aServer In ServerSet.Servers
                If aServer.HasScheduler Then
                    FirstScheduler = aServer
                    Exit For
                End If
            Next
            Return FirstScheduler
        End Get
    End Property

#Region "Schedulers Command"

    ''' <summary>
    ''' Routed command handler that opens the scheduler manager the same way as the ribbon button.
    ''' </summary>
    Private Sub SchedulersCommand_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim aHndl As Integer
        Try
            aHndl = cSPI.MELRADEXEnter("MainWindow.SchedulersCommand_Executed")

            ConfigureSchedulers()
            '   'Prevents this event from being raised by parent object
            e.Handled = True
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(aHndl)
        End Try
    End Sub 'SchedulersCommand_Executed

    Private Sub SchedulersCommand_CanExecute(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' Always available; ConfigureSchedulers itself checks for active status services before
        ' doing anything.
        e.CanExecute = True
    End Sub 'SchedulersCommand_CanExecute
#End Region

    ''' <summary>
    ''' Click handler with the same effect as the Schedulers command, without the enter/exit handle
    ''' calls or the Handled flag.
    ''' </summary>
    Private Sub Schedulers_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ConfigureSchedulers()
    End Sub
End Class 'MainWindow
End Namespace
