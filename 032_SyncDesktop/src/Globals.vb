' Holds the desktop application's shared state: service, database, license and security objects,
' option and license flags, and the main and splash windows. It also holds the helpers that act on
' that state. At startup, LoadDesktopOptions reloads options and starts or stops the trace log,
' SetLicensedTabs raises the license flags, and VerifyAgents checks the agents. When the splash
' window closes, the user is told if no jobs exist. Outgoing object changes go from SendChangeRec
' to every connected entry of StatusServices. Incoming status packages arrive through
' ServiceSet_StatusPackages and are queued on the main window. The scheduler helpers drive the
' service named by g_SchedulerServiceName, which must be set before they are called.
Imports System.Collections.ObjectModel
Imports System.Data
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure
Imports System.Linq
Imports System.Reflection
Imports System.ServiceProcess
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports SPIComServiceSetLib
Imports WelreRix.EntityHelper
Imports ZendaTec
Imports SPILicenseLib
Imports SPISqlLib
Imports LandaRia
Imports SPIStdBaseWLib
Imports ElvaVo
Imports ElvaVo.MELRADEXEnums
Imports QuaroTo
Imports GalbeTec
Imports GalbeTec.WPFTheme
Imports SyncCommonLib
Imports SyncLicenseLib
Imports SyncObjSecurityLib
Imports SyncSQLDBLib

Namespace SyncDesktop
Public Module Globals
    Private Const ModuleName As String = "Globals"
    Friend cSPIW As SPIBaseW
    Friend g_WPFThemes As WPFTheme = Nothing
    Friend cSyncCommon As SyncCommon
    ''' <summary>
    ''' Declared WithEvents so cSyncDBAccess_PendingDeleteCountChanged follows whichever instance is
    ''' assigned here; assigning a new object moves the handler to it.
    ''' </summary>
    Friend WithEvents cSyncDBAccess As SyncSQLDB
    Friend cObjSecurity As SyncObjSecurity
    ''' <summary>
    ''' Declared WithEvents for ServiceSet_StatusPackages; SendChangeRec also reads its JobId.
    ''' </summary>
    Friend WithEvents ServiceSet As ComServiceSet
    ''' <summary>
    ''' VerifyAgents does nothing while this is Nothing.
    ''' </summary>
    Friend WithEvents ServerSet As MELRADEXServerSet
    Friend cSyncLicense As SyncLicense
    Friend cSPILicense As SPILicense
    ''' <summary>
    ''' SendChangeRec publishes to the connected entries of a copy of this list, so the list may
    ''' change while publishing is in progress.
    ''' </summary>
    Friend StatusServices As New List(Of ComServiceItem)
    'Global parameter constants
    Friend g_SchedulerServiceName As String
    Friend g_SyncEndpointRootFolderId As Integer = 0
    Friend g_SQLRootFolderId As Integer = 0
    Friend g_ComputersFolderId As Integer = -9
    Friend g_HelpTopicId As String = ""
    ''' <summary>
    ''' These three flags start False, and only SetLicensedTabs raises them.
    ''' </summary>
    Friend g_IsLicensedForSQL As Boolean = False
    Friend g_IsLicensedForSyncEndpoint As Boolean = False
    Friend g_IsLicensedForSuresync As Boolean = False
    ''' <summary>
    ''' The culture of texts that are read back by code (trace lines), whatever the user's culture.
    ''' </summary>
    Friend g_enUS As New System.Globalization.CultureInfo("en-US")
    ''' <summary>
    ''' The one converter of SQL authentication codes the views bind through (x:Static).
    ''' </summary>
    Public ReadOnly Property g_DBAuthenticationOptionConverter As DBAuthenticationOptionConverter
        Get
            ' The instance comes from a shared ReadOnly field of WindowGlobals, so every binding
            ' gets the same converter object.
            Return WindowGlobals.DBAuthenticationOptionConverter
        End Get
    End Property
    ''' <summary>
    ''' The converter that tells the views whether an authentication code asks for a user and password.
    ''' </summary>
    Public ReadOnly Property g_DBAuthToIsNotOSAuth As DBAuthToIsNotOSAuthConverter
        Get
            Return WindowGlobals.DBAuthToIsNotOSAuth
        End Get
    End Property
    Public Initialized As Boolean
    ''' <summary>
    ''' Set by LoadDesktopOptions from the "TraceWrap" control value; it chooses the third argument
    ''' passed to LogStart.
    ''' </summary>
    Public OptTraceWrap As Boolean
    ''' <summary>
    ''' Backing store for JobPriorityListItems, which fills it on the first read while it is empty.
    ''' </summary>
    Private _JobPriorityListItems As New ObservableCollection(Of JobPriorityListItem)

    ''' <summary>
    ''' The window-typed globals live here and not in fields of the module, so the module loads
    ''' where there is no WPF (its non-visual helpers run in the tests under Mono).
    ''' </summary>
    Private NotInheritable Class WindowGlobals
        Friend Shared SplashWindow As Splash = Nothing
        Friend Shared MainIcon As ImageSource
        Friend Shared SelectedRibbonTab As MainWindow.SelectedTabType = 0
        Friend Shared MainWindow As MainWindow
        ''' <summary>
        ''' Created once by the shared field initializers and never replaced, because the fields are
        ''' ReadOnly.
        ''' </summary>
        Friend Shared ReadOnly DBAuthenticationOptionConverter As New DBAuthenticationOptionConverter
        Friend Shared ReadOnly DBAuthToIsNotOSAuth As New DBAuthToIsNotOSAuthConverter
    End Class

    ''' <summary>
    ''' The splash window AppInit shows; its Closed event runs g_SplashWindow_Closed.
    ''' </summary>
    Friend Property g_SplashWindow As Splash
        Get
            Return WindowGlobals.SplashWindow
        End Get
        Set(value As Splash)
            ' The old window is unhooked before it is replaced, so its later Closed event no
            ' longer runs g_SplashWindow_Closed. Setting the same window again still leaves
            ' exactly one handler attached.
            If WindowGlobals.SplashWindow IsNot Nothing Then RemoveHandler WindowGlobals.SplashWindow.Closed, AddressOf g_SplashWindow_Closed
            WindowGlobals.SplashWindow = value
            ' Assigning Nothing only detaches the previous window.
            If value IsNot Nothing Then AddHandler value.Closed, AddressOf g_SplashWindow_Closed
        End Set
    End Property

    Friend Property g_MainIcon As ImageSource
        Get
            Return WindowGlobals.MainIcon
        End Get
        Set(value As ImageSource)
            WindowGlobals.MainIcon = value
        End Set
    End Property

    Friend Property g_SelectedRibbonTab As MainWindow.SelectedTabType
        Get
            Return WindowGlobals.SelectedRibbonTab
        End Get
        Set(value As MainWindow.SelectedTabType)
            WindowGlobals.SelectedRibbonTab = value
        End Set
    End Property

    ''' <summary>
    ''' VerifyAgents, ServiceSet_StatusPackages and cSyncDBAccess_PendingDeleteCountChanged use this
    ''' without a Nothing check, so it must be set before they run.
    ''' </summary>
    Friend Property g_MainWindow As MainWindow
        Get
            Return WindowGlobals.MainWindow
        End Get
        Set(value As MainWindow)
            WindowGlobals.MainWindow = value
        End Set
    End Property

    ''' <summary>
    ''' Caches the upper-cased group list in Static locals, keyed on the database GUID. A change of
    ''' GUID empties the cache, and the next read fetches the list again from cObjSecurity.
    ''' </summary>
    Friend ReadOnly Property CurUserSecurityGroups() As String
        Get
            Static UserSecurityGroups As String
            Static CachedGUID As String = ""
            ' On the first read CachedGUID is "", so a non-empty GUID counts as a change.
            If cSyncCommon.GetDatabaseGUID() <> CachedGUID Then
                'GUID changed. Refresh our cached security groups.
                CachedGUID = cSyncCommon.GetDatabaseGUID()
                UserSecurityGroups = ""
            End If
            ' An empty list is not cached, so every read while the list is empty asks cObjSecurity
            ' again.
            If Len(UserSecurityGroups) = 0 AndAlso Len(UserSecurityGroups) = 0 Then
                ' The security object is created lazily and kept in the shared field, so other
                ' users of cObjSecurity get the same instance.
                If cObjSecurity Is Nothing Then
                    cObjSecurity = New SyncObjSecurity(cSPI, cSPIW, cSyncCommon)
                End If
                UserSecurityGroups = cObjSecurity.GetUserGroups.ToUpperInvariant
            End If
            Return UserSecurityGroups
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when it has issued Continue or Start; it does not wait for the service to
    ''' reach Running. Because SchedCtl is ByRef, a controller created here is handed back to the
    ''' caller for reuse. Any exception is shown as an alert and the result is False.
    ''' </summary>
    Public Function SchedulerStart(ByVal MachineName As String, Optional ByRef SchedCtl As ServiceController = Nothing) _
            As Boolean
        Dim TraceEvent As Integer
        Dim Status As Boolean = False

        Try
            TraceEvent = cSPI.MELRADEXEnter("Globals.SchedulerStart")
            If SchedCtl Is Nothing Then SchedCtl = New ServiceController
            SchedCtl.MachineName = MachineName
            SchedCtl.ServiceName = g_SchedulerServiceName
            ' Refresh makes Status current, which matters when the caller passes in a controller
            ' it has used before.
            SchedCtl.Refresh()

            ' Only Paused and Stopped lead to an action. Running or any pending state, for example
            ' StartPending, shows the alert and returns False.
            Select Case SchedCtl.Status
                Case ServiceControllerStatus.Paused
                    SchedCtl.Continue()
                    Status = True
                Case ServiceControllerStatus.Stopped
                    SchedCtl.Start()
                    Status = True
                Case Else
                    g_WPFThemes.DisplayAlert(SPI_Msg(5097)) 'This service cannot be started at this time.
            End Select

        Catch ex As Exception
            g_WPFThemes.DisplayAlert(MELRADEXException.MELRADEX_ExceptionMessage(ex))
        Finally
            cSPI.MELRADEXExit(TraceEvent)
        End Try

        Return Status
    End Function

    ''' <summary>
    ''' SchedCtl may be passed as Nothing, and a new controller is then returned through it. A
    ''' service that is already stopped leaves the result False, and so does a service that cannot
    ''' be stopped or an exception.
    ''' </summary>
    Public Function SchedulerStop(ByVal MachineName As String, ByRef SchedCtl As ServiceController) As Boolean
        Dim TraceEvent As Integer
        Dim Status As Boolean = False

        Try
            TraceEvent = cSPI.MELRADEXEnter("Globals.SchedulerStop")
            If SchedCtl Is Nothing Then SchedCtl = New ServiceController
            SchedCtl.MachineName = MachineName
            SchedCtl.ServiceName = g_SchedulerServiceName
            SchedCtl.Refresh()
            ' Exit Try still runs the Finally block, so the trace exit is recorded.
            If SchedCtl.Status = ServiceControllerStatus.Stopped Then Exit Try
            If SchedCtl.CanStop Then
                SchedCtl.Stop()

                ' Polls up to 10 times at 500 ms, about five seconds in all. Status becomes True
                ' after the loop even if the service has not reached Stopped by then.
                Dim Retries As Int32 = 0
                Do Until SchedCtl.Status = ServiceControllerStatus.Stopped
                    Retries += 1
                    System.Threading.Thread.Sleep(500)
                    SchedCtl.Refresh()
                    If Retries >= 10 Then Exit Do
                Loop
                Status = True
            Else
                ' Reached when the service reports that it cannot be stopped; the message is
                ' formatted with the machine name.
                g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(5687), MachineName))
            End If

        Catch ex As Exception
            g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(5688), MachineName) & MELRADEXException.MELRADEX_ExceptionMessage(ex))
        Finally
            cSPI.MELRADEXExit(TraceEvent)
        End Try

        Return Status
    End Function

    ''' <summary>
    ''' Returns the controller status and sets StatusDesc to matching text. When an exception occurs
    ''' it returns -1, which is not a member of ServiceControllerStatus, so callers must test for
    ''' that value.
    ''' </summary>
    Friend Function SchedulerStatus(ByVal MachineName As String, ByRef SchedCtl As ServiceController,
            Optional ByRef StatusDesc As String = "") As ServiceControllerStatus
        Dim TraceEvent As Integer

        Try
            TraceEvent = cSPI.MELRADEXEnter("Globals.SchedulerStatus")
            If SchedCtl Is Nothing Then SchedCtl = New ServiceController
            SchedCtl.MachineName = MachineName
            SchedCtl.ServiceName = g_SchedulerServiceName
            SchedCtl.Refresh()
            ' The function-name variable is assigned at this point; on failure the Catch blocks
            ' overwrite it with -1.
            SchedulerStatus = SchedCtl.Status

            Select Case SchedCtl.Status
                Case ServiceControllerStatus.ContinuePending
                    StatusDesc = SPI_Msg(2851)
                Case ServiceControllerStatus.Paused
                    StatusDesc = SPI_Msg(2852)
                Case ServiceControllerStatus.PausePending
                    StatusDesc = SPI_Msg(2853)
                Case ServiceControllerStatus.Running
                    StatusDesc = SPI_Msg(2854)
                Case ServiceControllerStatus.StartPending
                    StatusDesc = SPI_Msg(2855)
                Case ServiceControllerStatus.Stopped
                    StatusDesc = SPI_Msg(2856)
                Case ServiceControllerStatus.StopPending
                    StatusDesc = SPI_Msg(2857)
            End Select

        Catch ioe As InvalidOperationException
            ' ServiceController throws InvalidOperationException when it cannot find or reach the
            ' service.
            StatusDesc = SPI_Msg(1851)
            SchedulerStatus = -1
            ' Only this branch clears the earlier error state before attaching; the general Catch
            ' below just attaches its message and the exception.
            cSPI.MELRADEX_ErrClear()
            'This service is not installed on this computer. 
            cSPI.MELRADEX_ErrAttach(0, MELRADEXException.MELRADEX_ExceptionMessage(ioe))
        Catch ex As Exception
            StatusDesc = SPI_Msg(1851)
            SchedulerStatus = -1
            'Unable to connect to the Scheduler service at '{0}'. 
            cSPI.MELRADEX_ErrAttach(0, String.Format(SPI_Msg(2858), MachineName), False, -1, False, Nothing, Nothing, ex)
        Finally
            ' Runs on success and on failure alike, so every check is written to the log when
            ' logging is active.
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Status={0} for {1}", StatusDesc, MachineName))
            cSPI.MELRADEXExit(TraceEvent)
        End Try
    End Function

    ''' <summary>
    ''' Reloads the options and then starts or stops the UI trace. Pass StartupTraceActive as True
    ''' when a log was opened during startup, so that turning tracing off closes it. Without that
    ''' flag, an option set to off leaves the log as it is.
    ''' </summary>
    Public Sub LoadDesktopOptions(Optional ByVal StartupTraceActive As Boolean = False)
        Dim TraceEvent As Integer

        Try
            TraceEvent = cSPI.MELRADEXEnter("Globals.LoadDesktopOptions")
            cSyncCommon.SyncOptionsGet()
            OptTraceWrap = cSyncDBAccess.ControlValueGet("TraceWrap", False)
            'Start or stop the trace log
            If Not cSPI.cMELRADEXLog.LogIsOpen Then cSPI.cMELRADEXLog.LogFolder = cSyncCommon.OptUITraceFolder
            If cSyncCommon.OptTraceUserInterface Then
                If OptTraceWrap Then
                    ' A wrapping trace passes 1000 as the third argument; a non-wrapping trace
                    ' passes 0.
                    cSPI.cMELRADEXLog.LogStart(True, True, 1000)
                Else
                    cSPI.cMELRADEXLog.LogStart(True, True, 0)
                End If
            Else
                If StartupTraceActive Then
                    cSPI.cMELRADEXLog.LogStop()
                End If
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(TraceEvent)
        End Try
    End Sub

    ''' <summary>
    ''' Stamps the change with the current database GUID and the Async flag and wraps it in a
    ''' PublisherInfo that carries ServiceSet.JobId. It then publishes a copy of that PublisherInfo
    ''' to each connected status service. With NewObjName, the change is sent under that job name.
    ''' </summary>
    Friend Sub SendChangeRec(ByVal ObjChanges As ObjectChange, Optional ByVal NewObjName As String = Nothing)
        Dim TraceEvent As Integer
        Dim NewJCT As PublisherInfo
        Try
            TraceEvent = cSPI.MELRADEXEnter("Globals.SendChangeRec")

            'Send an object change record so the UI manager will update the screen
            ObjChanges.DBGuid = New System.Guid(cSyncCommon.GetDatabaseGUID())
            ObjChanges.Flags = ObjChanges.Flags Or ObjectChange.ObjChangeFlags.Async
            ' Without a new name the change keeps the name it carries.
            If NewObjName IsNot Nothing Then ObjChanges.JobName = NewObjName
            NewJCT = New PublisherInfo
            NewJCT.DBGuid = New System.Guid(cSyncCommon.GetDatabaseGUID())
            NewJCT.JobId = ServiceSet.JobId
            NewJCT.ObjectChange = ObjChanges
            NewJCT.PublisherType = cSPI.MELRADEXProgramId
            NewJCT.StatusChange = PublisherInfo.StatusChangeFlags.ObjChanged
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(NewJCT.ToString)

            ' Iterating a copy keeps the loop valid even if StatusServices is modified during a
            ' StatusPublish call.
            For Each aComService As ComServiceItem In New List(Of ComServiceItem)(StatusServices)
                If aComService.StatusConnected Then
                    Try
                        ' Each service receives its own Clone, so the extra package flag set for
                        ' the server log agent is not carried to the next service.
                        Dim NewStatusItem As PublisherInfo = NewJCT.Clone
                        ' Reference comparison: only the exact ServerLogAgent object gets the
                        ' Async package flag and NoComplete on the change.
                        If aComService Is cSyncCommon.ServerLogAgent Then
                            NewStatusItem.Flags = NewStatusItem.Flags Or StatusPackage.StatusPkg_Flags.Async
                            If NewStatusItem.ObjectChange IsNot Nothing Then
                                NewStatusItem.ObjectChange.Flags = NewStatusItem.ObjectChange.Flags _
                                        Or ObjectChange.ObjChangeFlags.NoComplete
                            End If
                        End If
                        aComService.StatusPublish(NewStatusItem)
                    Catch ex As Exception
                        ' A failure for one service is attached as an error, and the loop goes on
                        ' with the remaining services.
                        SPI_AssertErrAttach(ex)
                    End Try
                End If
            Next
        Catch ex As MELRADEXException
            g_WPFThemes.DisplayAlert(MELRADEXException.MELRADEX_ExceptionMessage(ex))
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(TraceEvent)
        End Try
    End Sub

    ''' <summary>
    ''' Marks agents as running when any schedulable root path uses them and saves that state. It
    ''' then warns about non-endpoint servers that lack credentials. When no such server exists at
    ''' all, it runs the New Computer wizard, and if there is still no usable agent afterwards it
    ''' ends the program.
    ''' </summary>
    Friend Sub VerifyAgents()
        Dim TraceEvent As Integer
        If ServerSet IsNot Nothing Then
            Try
                TraceEvent = cSPI.MELRADEXEnter("Globals.VerifyAgents")
                Dim Msg As New StringBuilder(1024)
                Dim msLen As Integer
                Using ctx As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                    ' Collects the distinct AgentId values of root paths that do not have the
                    ' DoNotSchedule flag.
                    Dim NeedToSetAgentRunning As List(Of Integer) = ExecuteLinqQuery(Of List(Of Integer))(
                            Function()
                                Return (From r As RootPath In ctx.RootPaths.AsNoTracking
                                        Where (r.Flags And RootPathFlags.DoNotSchedule) = 0
                                        Select r.AgentId).Distinct.ToList
                            End Function, "NeedToSetAgentRunning")
                    ' Deleted machines are skipped. This loop only ever sets AgentRunning to True;
                    ' it never clears it.
                    For Each svr In ServerSet.Servers.Where(Function(fn) (fn.Flags And ComputerFlags.MachineDeleted) = 0)
                        If NeedToSetAgentRunning.Contains(svr.ServerId) AndAlso Not svr.AgentRunning Then
                            svr.AgentRunning = True
                        End If
                    Next
                    ' The flags changed in memory above are written through the same context
                    ' before the server list is read.
                    ServerSet.UpdateDatabase(ctx)
                    Dim agents = ExecuteLinqQuery(Of List(Of Server))(
                           Function()
                               Return (From r In ctx.Servers.AsNoTracking
                                       Where r.ProductUse <> CInt(ProductFlags.SureSyncEndpoint)
                                       Select r).ToList
                           End Function, "AgentList")
                    ' Copied to msLen so it can be read after the context is disposed. The count
                    ' includes every non-endpoint server, whether or not it has credentials.
                    msLen = agents.Count
                    For Each svr As Server In agents
                        ' Len returns 0 for Nothing, so a missing value counts as empty. Either
                        ' value being empty puts the server's name on its own line of the alert.
                        If Len(svr.AgentReg1) = 0 OrElse Len(svr.AgentReg2) = 0 Then Msg.Append(vbCrLf & svr.ServerName)
                    Next
                    If Msg.Length > 0 Then 'Let the user know about any currently registered agents that don't have credentials.
                        g_WPFThemes.DisplayAlert("The Communications Agents listed below do not have a user name or password specified. " _
                                & "You must use the Computers tree items to configure the credentials for each agent before you run a job or try to " _
                                & "reference the machine. " & vbCrLf & Msg.ToString)
                    End If
                End Using
                If msLen = 0 Then
                    g_WPFThemes.DisplayAlert("This appears to be a new database that does not have any agents defined. You must create a local agent " _
                        & "before you can create any jobs. A New Computer wizard will start to help you define your local computer and provide login credentials for " _
                        & "an account to be used to access your files. ")
                    ' The desktop folders are loaded before the wizard starts, but only if none
                    ' are loaded yet.
                    If g_MainWindow.ctlSureSyncUI.DesktopFoldersSet.DesktopFoldersCollection.Count = 0 Then _
                            g_MainWindow.ctlSureSyncUI.DesktopFoldersSet.LoadDesktopFolders(MainWindow.SelectedTabType.SureSync)
                    g_MainWindow.SureSyncUI.BuildObjectWithWPFWizard(PropertyPageTypes.ComputerFoldersDbLocal, 32767, False, False, False)
                    'A New Computer wizard will start , but it is possible that the user cancelled. Check to see if any agents have been successfully set up. 
                    If Not ServerSet.Servers.Where(Function(s) s.AgentRunning AndAlso (s.Flags And ComputerFlags.MachineDeleted) = 0).Select(Function(s) True).FirstOrDefault Then
                        'No agents defined. It makes no sense to proceed with the program. 
                        g_WPFThemes.DisplayAlert("Since no agents have been configured, this program must terminate. ")
                        ' The flag is set first, so g_SplashWindow_Closed returns at once instead
                        ' of prompting about jobs.
                        cSPI.MELRADEX_TerminateProgram = True
                        ' BeginInvoke queues the Close on the dispatcher rather than closing the
                        ' window inside this call.
                        g_MainWindow.Dispatcher.BeginInvoke(Sub() g_MainWindow.Close())
                    End If
                End If
            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex)
            Finally
                cSPI.MELRADEXExit(TraceEvent)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' May be called from any thread. Off the UI thread, Dispatcher.Invoke runs the alert on that
    ''' thread and blocks the caller until the alert call returns. Every exception, including one
    ''' from the alert itself, is swallowed.
    ''' </summary>
    Friend Sub DisplayAlert(ByVal Message As String, Optional ByVal Owner As ContentControl = Nothing, _
                Optional ByVal IconContent As Object = Nothing, _
                Optional ByVal DialogStartupLocation As WindowStartupLocation = WindowStartupLocation.CenterOwner, _
                Optional ByVal Header As String = Nothing, _
                Optional ByVal Width As Int32 = 400)
        Try
            If System.Threading.Thread.CurrentThread Is Application.Current.Dispatcher.Thread Then
                g_WPFThemes.DisplayAlert(Message, Owner, IconContent, DialogStartupLocation, Header, Width)
            Else
                Application.Current.Dispatcher.Invoke(DispatcherPriority.Normal, _
                        New System.Action(Sub() g_WPFThemes.DisplayAlert(Message, Owner, IconContent, _
                        DialogStartupLocation, Header, Width)))
            End If
        Catch
            'Ignore any errors. One possibility if the user is closing the UI.
        End Try

    End Sub

    ''' <summary>
    ''' Each flag is raised only when the matching summary exists and has a non-zero count; nothing
    ''' here lowers a flag. The AndAlso checks read LicenseSummary only after TryGetValue has found
    ''' an entry.
    ''' </summary>
    Friend Sub SetLicensedTabs()
        Try
            Dim LicenseSummary As SPILicense.SPI_LicenseSummary = Nothing
            If cSPILicense.LicenseSummaries.TryGetValue(MELRADEXBase.ProductIds.SQLSure, LicenseSummary) _
                    AndAlso LicenseSummary.Servers <> 0 Then g_IsLicensedForSQL = True
            If cSPILicense.LicenseSummaries.TryGetValue(MELRADEXBase.ProductIds.SureSyncEndpoint, LicenseSummary) _
                    AndAlso LicenseSummary.Workstations <> 0 _
                    Then g_IsLicensedForSyncEndpoint = True

            ' For example, Workstations=0, Servers=0 and TrialServers=2 still set
            ' g_IsLicensedForSuresync.
            If cSPILicense.LicenseSummaries.TryGetValue(MELRADEXBase.ProductIds.SureSyncBusiness, LicenseSummary) Then
                'If user is licensed for workstations, servers or trial servers then they will have all the Tabs. 
                If (LicenseSummary.Workstations <> 0 OrElse LicenseSummary.Servers <> 0 _
                        OrElse LicenseSummary.TrialServers <> 0) Then
                    g_IsLicensedForSuresync = True
                End If
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when the program is terminating or no database name is set. Otherwise it checks
    ''' whether any non-temporary RelationJob with a non-zero RelationId exists; if none does, it
    ''' prompts the user and opens help topic "1".
    ''' </summary>
    Private Sub g_SplashWindow_Closed(ByVal sender As Object, ByVal e As System.EventArgs)
        'Tell the user when no jobs are defined and show the help topic.
        If cSPI.MELRADEX_TerminateProgram Then Exit Sub
        If cSyncDBAccess Is Nothing OrElse Len(cSyncDBAccess.SQLDatabaseName) = 0 Then Exit Sub
        Dim TraceEvent As Integer
        Try
            TraceEvent = cSPI.MELRADEXEnter(ModuleName & "." & MethodInfo.GetCurrentMethod.Name)
            Using ctx As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                Dim NeedToDoSomething As Boolean = ExecuteLinqQuery(Of Boolean)(
                    Function()
                        ' FirstOrDefault over Select True yields False when no row matches, so an
                        ' empty table means no jobs.
                        Return (From r As RelationJob In ctx.RelationJobs.AsNoTracking
                                Where (r.RelationId <> 0) AndAlso
                                        ((r.Flags And RelationFlags.TemporaryObject) = 0) Select True).FirstOrDefault
                    End Function, "HasJobs")
                If Not NeedToDoSomething Then
                    g_WPFThemes.DisplayAlert("You currently have no jobs defined. " & vbCrLf & vbCrLf _
                        & "Create a new job by selecting 'Job Definitions' on the left side of the form and then using the New Job " _
                        & "button at the top of the form. After creating a job you may create Schedules and Monitors to reference the job. " _
                        & vbCrLf & vbCrLf & "Use the Help icon or press F1 for additional information on using SureSync. " _
                        & "Use the Video button on the ribbon for instructional videos on using SureSync. ")
                    cSyncCommon.DisplayHelpTopic("1")
                End If
            End Using
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
        Finally
            cSPI.MELRADEXExit(TraceEvent)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards every non-empty ObjectChangeList to the main window's queue; packages that carry no
    ''' changes are skipped.
    ''' </summary>
    Private Sub ServiceSet_StatusPackages(ByVal StatusPackages() As StatusPackage, ByVal ComServiceId As Guid) Handles ServiceSet.StatusPackages
        Dim TraceEvent As Integer
        Try
            TraceEvent = cSPI.MELRADEXEnter(ModuleName & "." & MethodInfo.GetCurrentMethod.Name)
            For Each NewStatusItem As StatusPackage In StatusPackages
                If NewStatusItem.ObjectChangeList IsNot Nothing AndAlso NewStatusItem.ObjectChangeList.Count <> 0 Then
                    g_MainWindow.SureSyncUI.QueueObjectChanges(NewStatusItem.ObjectChangeList)
                End If
            Next
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, g_MainWindow)
        Finally
            cSPI.MELRADEXExit(TraceEvent)
        End Try
    End Sub

    ''' <summary>
    ''' A count of 0 clears the message. Any other count is formatted with the current culture's
    ''' group separator, for example 12345 gives "Deleting 12,345 History records. " under en-US.
    ''' </summary>
    Private Sub cSyncDBAccess_PendingDeleteCountChanged(ByVal NewCount As Long) Handles cSyncDBAccess.PendingDeleteCountChanged
        If NewCount = 0 Then
            g_MainWindow.HistoryPurgeMessage = ""
        Else
            g_MainWindow.HistoryPurgeMessage = String.Format("Deleting {0:n0} History records. ", NewCount)
        End If
    End Sub

    ''' <summary>
    ''' One entry of the job priority list: its display text and the PriorityId stored for it.
    ''' </summary>
    Public Class JobPriorityListItem
        Public Property DisplayText As String
        Public Property PriorityId As Int32
    End Class

    ''' <summary>
    ''' Filled on the first read from PriorityDefinitions. "(Default)" with id 0 comes first, then
    ''' every priority sorted by name; for example High(3) and Low(5) give (Default)/0, High/3,
    ''' Low/5. Because "(Default)" is always added, the collection is never empty afterwards and is
    ''' not reloaded. The same collection is returned on every read.
    ''' </summary>
    Public ReadOnly Property JobPriorityListItems As ObservableCollection(Of JobPriorityListItem)
        Get
            If _JobPriorityListItems.Count = 0 Then
                Using ctx As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                    Dim PriorityItems = ExecuteLinqQuery(Of List(Of PriorityDefinition))(
                            Function()
                                Return (From r In ctx.PriorityDefinitions.AsNoTracking.OrderBy(Function(r) r.PriorityName)
                                        Select r).ToList
                            End Function, "PriorityItems")
                    Dim Jobpr As New JobPriorityListItem With {.DisplayText = "(Default)", .PriorityId = 0}
                    _JobPriorityListItems.Add(Jobpr)
                    For Each aPriority In PriorityItems
                        Jobpr = New JobPriorityListItem With {.PriorityId = aPriority.PriorityId, _
                                .DisplayText = aPriority.PriorityName}
                        _JobPriorityListItems.Add(Jobpr)
                    Next
                End Using
            End If
            Return _JobPriorityListItems
        End Get
    End Property

End Module
End Namespace
