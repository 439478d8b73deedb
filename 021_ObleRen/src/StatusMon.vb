Option Explicit On

Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Runtime.CompilerServices
Imports System.Security.Principal
Imports System.Text
Imports System.Threading
Imports System.Timers
Imports ValriRiaLib
Imports SPIComServiceSetLib
Imports ZendaTec
Imports SPILicenseLib
Imports LandaRia
Imports ElvaVo
Imports ElvaVo.MELRADEXEnums

''' <summary>
''' Keeps a flat list of jobs, a flat list of groups, and a tree of both built from scheduler
''' status packages. All three collections and m_JobStatusByKey share one lock: SyncLock on
''' JobStatusItems.
''' </summary>
Public Class StatusMon
    Implements IDisposable, INotifyPropertyChanged

    Private Const ModuleName As String = "StatusMon"


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    ''' <summary>
    ''' 180000 ms is 3 minutes between polls. System.Timers.Timer starts disabled. The first
    ''' Start comes from the Finally of AskSchedulersForJobsStatus.
    ''' </summary>
    Private WithEvents m_Timer As New System.Timers.Timer(180000)

    ''' <summary>
    ''' The local computer on which the current Browser is running. if != MachineName, the remote ServerLoop 
    ''' will not be started with RemoteStart()
    ''' </summary>
    Private m_LocalComputerName As String
    '''
    ''' <summary>
    ''' the member entry cMELRADEX contains the MELRADEXBase pointer (a pointer to
    ''' the only instance of MELRADEXBase()*
    ''' </summary>
    ''' 

    Public Event StatusItemChanged(StatusItem As JobStatusItem)

    Public Event StatusListChanged(ChangedList As ObservableCollection(Of JobStatusItem), e As NotifyCollectionChangedEventArgs)

    ''' <summary>
    ''' Keys are compared ordinal and case-insensitive, so two keys that differ only in letter
    ''' case map to the same item. Every read and write of this dictionary happens under
    ''' SyncLock JobStatusItems.
    ''' </summary>
    Private m_JobStatusByKey As New Dictionary(Of String, JobStatusItem)(256, StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' JobStatusItems are not added to JobStatusRootTreeItems until we find their parent. This List
    ''' will hold them until that time.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_WaitingForParentGroups As New List(Of JobStatusItem)

    ' READ THIS BEFORE YOU ADD MORE COLLECTION CHANGED HANDLERS.
    ' Deadlocks were occurring changing the ObservableCollections  between timers and both
    ' MainThread and UI Thread. When threads conflicted on collection changes, we ended up in a
    ' back and forth deadlock.
    ' To solve this problem, make the collection variables NOT Autoproperies.
    ' This should keep us safe, as the deadlock was with the UI thread opening while we were changing
    ' the collections.
    '
    Public WithEvents JobStatusItems As New ObservableCollection(Of JobStatusItem)

    Public WithEvents JobGroupItems As New ObservableCollection(Of JobStatusItem)

    Public WithEvents JobStatusRootTreeItems As New ObservableCollection(Of JobStatusItem)


    ''' <summary>
    ''' A Collection whose EntKey matched any services in the service set that
    ''' do not Poll for status anymore.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_OfflineSchedulerList As New HashSet(Of ComServiceItem)

    ''' <summary>
    ''' This lock serialises scheduler polls and offline-list rebuilds, and guards
    ''' m_OfflineSchedulerList while connection events add to it.
    ''' </summary>
    Private m_LockAskSched As New MELRADEXMutexTraced("LockAskSched")

    ''' <summary>
    ''' Collection of status error messages
    ''' </summary>
    ''' <remarks></remarks>
    Private _StatusErrorMessages As String = ""
    ''' <summary>
    ''' The setter does nothing for an unchanged value, so PropertyChanged and the log line fire
    ''' only on a real change. UpdateOfflineList sets it from background threads, so the event
    ''' is raised on those threads.
    ''' </summary>
    Public Property StatusErrorMessages As String
        Get
            Return _StatusErrorMessages
        End Get
        Set(value As String)
            If value <> _StatusErrorMessages Then
                _StatusErrorMessages = value
                OnPropertyChanged("StatusErrorMessages")
                If cSPI.cMELRADEXLog.LogIsActive = True Then
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("StatusErrorMessages={0}", _StatusErrorMessages))
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property LicensedOrgId As Guid
    Public ReadOnly Property LicensedOrgName As String
    Public ReadOnly Property LicenseExpirationDate As Date

    Private m_NextLicenseCheck As Date

    ''' <summary>
    ''' Set this to the UI thread's dispatcher before status arrives. The collection methods
    ''' marshal themselves onto it with BeginInvoke. When it is Nothing, they change the
    ''' collections on whatever thread calls them.
    ''' </summary>
    Public Dispatcher As System.Windows.Threading.Dispatcher

    ' SERVICES 
    Private m_ServiceSet As ComServiceSet

    Public ReadOnly Property ServiceSet As ComServiceSet
        Get
            Return m_ServiceSet
        End Get
    End Property

    Public ReadOnly Property ServiceSets As List(Of ComServiceSet)
        Get
            Return m_ServiceSets
        End Get
    End Property

    ''' <summary>
    ''' The first set added also becomes m_ServiceSet, the default set. Status events find their
    ''' service by searching every set in this list.
    ''' </summary>
    Private WithEvents m_ServiceSets As New List(Of ComServiceSet)

    ''' <summary>
    ''' Names of all Services' MELRADEX Configs must be in format 'Config<<ProductId.ToString>>.xml'
    ''' 
    ''' We will pick up the ServiceConfig from that file. Each product must be in a different folder.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(clsMELRADEX As MELRADEXBase, ByVal LocalComputerName As String)

        cSPI = clsMELRADEX

        Dim EntryId As Integer
        Try
            EntryId = cSPI.MELRADEXEnter("StatusMon.New", MELRADEXBase.EnterExitTraceLevels.Detailed)

            cSPI.TraceDLLVersion()

            m_LocalComputerName = LocalComputerName

            ' Non-Web products watch only their own product and return here, so they never
            ' load licences. LicensedOrgId then stays empty and the expiry check in
            ' ProcessStatusPackages never fires.
            If cSPI.ProductCategory <> MELRADEXBase.ProductCategories.Web Then
                AddServerSet(cSPI.MELRADEX_ProductId)
                Return
            End If

            Dim configFolder As String
            ' The file names are appended with no separator, so this folder path must already
            ' end with one. When both config files exist, both service sets are added and the
            ' Hub set becomes the default.
            configFolder = cSPI.SharedDataFolderForProductVersion

            ' if any Config files for either MFT Hub or Agent exists in this folder
            ' we will use those instead of making a default.
            If File.Exists(configFolder & String.Format("Config{0}.xml", MELRADEXBase.ProductIds.MFTHubService.ToString)) = True Then
                AddServerSet(MELRADEXBase.ProductIds.MFTHubService)
            End If
            If File.Exists(configFolder & String.Format("Config{0}.xml", MELRADEXBase.ProductIds.MFTAgentService.ToString)) = True Then
                AddServerSet(MELRADEXBase.ProductIds.MFTAgentService)
            End If

            ' Licence data is only loaded for the Web category. Every other category keeps
            ' LicensedOrgId empty.
            If cSPI.ProductCategory = MELRADEXBase.ProductCategories.Web Then
                LoadLicenses()
            End If

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EntryId)
        End Try

    End Sub


    ''' <summary>
    ''' clsValriRia is open, so we use it instead of looking in files.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(clsMELRADEX As MELRADEXBase, clsValriRia As ValriRia, ByVal LocalComputerName As String)

        cSPI = clsMELRADEX

        Dim EntryId As Integer
        Try
            EntryId = cSPI.MELRADEXEnter("StatusMon.New", MELRADEXBase.EnterExitTraceLevels.Detailed)

            cSPI.TraceDLLVersion()

            m_LocalComputerName = LocalComputerName

            m_ServiceSet = New ComServiceSet(cSPI, clsValriRia)

            m_ServiceSets.Add(m_ServiceSet)

            If cSPI.ProductCategory = MELRADEXBase.ProductCategories.Web Then
                LoadLicenses()
            End If

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EntryId)
        End Try

    End Sub
    ''' <summary>
    ''' Names of all Services' MELRADEX Configs must be in format 'Config<<ProductId.ToString>>.xml'
    ''' 
    ''' We will pick up the ServiceConfig from that file. Each product must be in a different folder.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(clsMELRADEX As MELRADEXBase, ProductIds As List(Of MELRADEXBase.ProductIds), ByVal LocalComputerName As String)

        cSPI = clsMELRADEX

        Dim EntryId As Integer
        Try
            EntryId = cSPI.MELRADEXEnter("StatusMon.New", MELRADEXBase.EnterExitTraceLevels.Detailed)

            cSPI.TraceDLLVersion()

            m_LocalComputerName = LocalComputerName

            For Each ProductId As MELRADEXBase.ProductIds In ProductIds

                AddServerSet(ProductId)

            Next

            If cSPI.ProductCategory = MELRADEXBase.ProductCategories.Web Then
                LoadLicenses()
            End If

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EntryId)
        End Try

    End Sub

    Public Function AddServerSet(ProductId As MELRADEXBase.ProductIds) As ComServiceSet

        Dim EntryId As Integer
        Dim NewServiceSet As ComServiceSet = Nothing

        Try
            EntryId = cSPI.MELRADEXEnter("StatusMon.AddServerSet", MELRADEXBase.EnterExitTraceLevels.Detailed)

            Dim clsValriRia As New ValriRia(cSPI, ProductId)

            clsValriRia.ForLocalConfigUtility = (cSPI.MELRADEXProgramId = MELRADEXBase.MELRADEXProgramIds.mftwmi OrElse
                                   cSPI.MELRADEXProgramId = MELRADEXBase.MELRADEXProgramIds.melradexSPMgr)

            ' RequireInitialConnect False lets the set be built while the service is
            ' unreachable. Connection is tried later in AskSchedulersForJobsStatus.
            clsValriRia.InitServiceConfig2(RequireInitialConnect:=False, RequireServiceConfig:=True)

            NewServiceSet = New ComServiceSet(cSPI, clsValriRia)

            ' The set is added to ServiceSets before its handlers are attached, so a status
            ' event raised at once can already find its service by ComServiceId.
            m_ServiceSets.Add(NewServiceSet)

            If m_ServiceSet Is Nothing Then
                m_ServiceSet = NewServiceSet
            End If

            ' Only sets built by AddServerSet get these handlers. StatusPackages, connection
            ' and object-change events from a set reach this class only through them.
            AddHandler NewServiceSet.StatusPackages, AddressOf m_ServiceSet_StatusPackages

            AddHandler NewServiceSet.ConnectionLost, AddressOf m_ServiceSet_ConnectionLost
            AddHandler NewServiceSet.ConnectionRecovered, AddressOf m_ServiceSet_ConnectionRecovered

            AddHandler NewServiceSet.StatusObjectChange, AddressOf m_ServiceSet_StatusObjectChange

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EntryId)
        End Try

        Return NewServiceSet

    End Function

    Private Sub m_ServiceSet_ConnectionLost(ServiceItem As ComServiceItem, exMELRADEX As MELRADEXException, ServiceName As String)

        Dim EntryId As Integer
        Try
            EntryId = cSPI.MELRADEXEnter("StatusMon.ServiceSet_ConnectionLost", MELRADEXBase.EnterExitTraceLevels.Detailed)

            cSPI.cMELRADEXLog.InsertMsg(String.Format("Lost connection to {0} on {1}. ", ServiceName, ServiceItem.DisplayName) & vbCrLf &
                If(exMELRADEX Is Nothing, "", MELRADEXException.MELRADEX_ExceptionMessage(exMELRADEX)))

            ' The offline update runs on a task so the event thread does not wait on
            ' m_LockAskSched while a poll holds it.
            Task.Factory.StartNew(
                Sub()
                    Using New MELRADEXMutexWait(m_LockAskSched)

                        m_OfflineSchedulerList.Add(ServiceItem)
                    End Using
                    ' Called after the lock is released, because UpdateOfflineList acquires
                    ' m_LockAskSched itself.
                    UpdateOfflineList()

                End Sub)

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
        Finally
            cSPI.MELRADEXExit(EntryId)
        End Try

    End Sub

    Private Sub m_ServiceSet_ConnectionRecovered(ServiceItem As ComServiceItem, ServiceName As String)

        Dim EntryId As Integer
        Try
            EntryId = cSPI.MELRADEXEnter("StatusMon.ServiceSet_ConnectionRecovered", MELRADEXBase.EnterExitTraceLevels.Detailed)

            cSPI.cMELRADEXLog.InsertMsg(String.Format("Recovering ServiceName={0} on {1}", ServiceName, ServiceItem.DisplayName))

            Task.Factory.StartNew(
                Sub()

                    ' ForceJobQuery False is enough here. A service that was disconnected gets
                    ' a full subscribe and register anyway, because it is on the offline list
                    ' or was not connected.
                    AskSchedulersForJobsStatus(ForceJobQuery:=False)

                End Sub)

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
        Finally
            cSPI.MELRADEXExit(EntryId)
        End Try

    End Sub

    ''' <summary>
    ''' A SureSync\MFT object has changed the object may have been added, deleted, or updated
    ''' For objects that affect Tree view, just force re-read .
    ''' </summary>
    ''' <param name="ObjChange"></param>
    ''' <param name="ComServiceId"></param>
    ''' <remarks></remarks>
    Private Sub m_ServiceSet_StatusObjectChange(ObjChange As ObjectChange, ComServiceId As Guid)

        Dim EntryId As Integer
        Try
            EntryId = cSPI.MELRADEXEnter("StatusMon.ServiceSet_StatusObjectChange", MELRADEXBase.EnterExitTraceLevels.Detailed)

            ' Object changes that arrive during shutdown are dropped, so no re-poll tasks are
            ' queued.
            If cSPI.MELRADEX_TerminateProgram = True Then
                Return
            End If

            ' ServiceName is used only in the log line. A change from an unknown service is
            ' still processed.
            Dim ServiceItem As ComServiceItem = Nothing
            Dim ServiceName As String = "(Unknown)"
            For Each ServiceSet As ComServiceSet In ServiceSets
                If ServiceSet.TryGetValue(ComServiceId, ServiceItem) Then
                    ServiceName = ServiceItem.DisplayName
                    Exit For
                End If
            Next

            With ObjChange

                ' until SureSync/MFT fully implements RelationId correctly, we do it for it.
                If .ScheduleId = 0 AndAlso .RuleSetId = Guid.Empty AndAlso .RelationId <> 0 Then
                    ' Example: a change with ScheduleId 0, RuleSetId empty and RelationId 42
                    ' becomes ScheduleId -42 and RelationId 0. The negative id is the form the
                    ' status-package path treats as a stand-alone job. ObjChange itself is
                    ' changed, so ProcessObjectChange below sees the rewritten ids.
                    .ScheduleId = -.RelationId
                    .RelationId = 0
                End If

                ' Only schedule-level changes (a schedule without a relation) and rule-set
                ' changes go further. Relation-level changes with a nonzero ScheduleId are
                ' ignored here.
                If (.ScheduleId <> 0 AndAlso .RelationId = 0) OrElse .RuleSetId <> Guid.Empty Then

                    If cSPI.cMELRADEXLog.LogIsActive = True Then
                        cSPI.cMELRADEXLog.InsertMsg(ServiceName & ": " & ObjChange.ToString)
                    End If

                    Dim ScheduleId As Integer = .ScheduleId
                    If .ScheduleId = 0 AndAlso .RuleSetId = Guid.Empty Then
                        ScheduleId = -.RelationId
                    End If

                    ' This is the same key builder the status-package path uses, so a delete
                    ' here removes the item created from packages.
                    Dim Key As String = JobStatusItem.CreateJobKey(ScheduleId, .DBGuid, .RuleSetId)

                    ' should we remove the item?
                    If (.Flags And ObjectChange.ObjectChangeFlags.Deleted) <> 0 Then
                        RemoveStatusItem(Key)
                    Else
                        ' ignore updates unless current items are updated.
                        ' do NOT incl direct of SchedulesL or RelationsL

                        If .PublisherType = MELRADEXBase.MELRADEXProgramIds.melradexMFT Then
                            ' Only MFT-published changes update the prompt messages of
                            ' existing items. Other publishers reach the tree only through the
                            ' re-poll below.
                            ProcessObjectChange(Key, ObjChange)
                        End If

                        ' Re-poll all schedulers with ForceJobQuery when the change carries no
                        ' rule set and the job is not busy, or when the publisher is MFT. Busy
                        ' SureSync jobs keep reporting through their status packages instead.
                        If ObjChange.RuleSetId = Guid.Empty AndAlso
                        (Not ElvaVo.MELRADEXEnums.JobObjectStatusIsBusy(.NewStatus) OrElse .PublisherType = MELRADEXBase.MELRADEXProgramIds.melradexMFT) Then
                            Dim DBGuid As Guid = .DBGuid
                            Task.Factory.StartNew(
                                Sub()

                                    AskSchedulersForJobsStatus(ForceJobQuery:=True)

                                End Sub)
                        End If
                    End If
                End If
            End With

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
        Finally
            cSPI.MELRADEXExit(EntryId)
        End Try

    End Sub

    Private Sub m_ServiceSet_StatusPackages(StatusPackages As StatusPackage(), ComServiceId As Guid)

        Dim EntryId As Integer
        Try
            EntryId = cSPI.MELRADEXEnter("StatusMon.m_ServiceSet_StatusPackages", MELRADEXBase.EnterExitTraceLevels.Detailed)

            Dim ServiceItem As ComServiceItem = Nothing
            For Each ServiceSet As ComServiceSet In ServiceSets
                If ServiceSet.TryGetValue(ComServiceId, ServiceItem) Then
                    Exit For
                End If
            Next

            ' A package from a ComServiceId that no set knows is dropped. Its contents reach
            ' the log only when logging is active.
            If ServiceItem Is Nothing Then
                If cSPI.cMELRADEXLog.LogIsActive = True Then
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("Ignoring status package with unknown ComServiceId={0}", ComServiceId))
                    For Each Pkg As StatusPackage In StatusPackages
                        cSPI.cMELRADEXLog.InsertMsg(Pkg.ToString)
                    Next
                End If
                Return
            End If

            ProcessStatusPackages(StatusPackages, ServiceItem)

        Catch ex As MELRADEXException
            SPI_AssertErrAttach(ex)
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
        Finally
            cSPI.MELRADEXExit(EntryId)
        End Try

    End Sub

    Public Sub AskSchedulersForJobsStatus()
        AskSchedulersForJobsStatus(True, 0, 0)
    End Sub

    Private Sub AskSchedulersForJobsStatus(ForceJobQuery As Boolean,
                                           Optional ScheduleId As Integer = 0,
                                           Optional RelationId As Integer = 0)

        Dim EntryId As Integer = 0
        Try
            EntryId = cSPI.MELRADEXEnter("StatusMon.AskSchedulersForJobsStatus", MELRADEXBase.EnterExitTraceLevels.Detailed)

            ' Each poll holds this lock for its whole run, so polls from the timer, connection
            ' events and object changes run one at a time.
            m_LockAskSched.WaitOne()

            ' ------------------------------------------------------------------------------------------------------------------------------
            ' get status off consoles!
            ' ------------------------------------------------------------------------------------------------------------------------------
            Dim IsMFT As Boolean = False

            ' IsMFT is worked out per service set, so one poll can treat MFT and SureSync sets
            ' differently.
            For Each clsComServiceSet As ComServiceSet In ServiceSets

                ' Only 1 Console for MFT on this machine
                IsMFT = (clsComServiceSet.clsValriRia.ProductId = MELRADEXBase.ProductIds.MFTService OrElse
                        clsComServiceSet.clsValriRia.ProductId = MELRADEXBase.ProductIds.MFTAgentService)

                For Each ServiceConfig As ServiceConfig In clsComServiceSet.clsValriRia.ServiceConfigList

                    Dim clsComServiceItem As ComServiceItem = Nothing

                    With ServiceConfig

                        If (.ConfigFlags And Server_ServiceConfigsFlags.Scheduler) <> 0 Then

                            ' Lookup uses the upper-case computer name.
                            clsComServiceItem = clsComServiceSet.FindServiceByComputerName(.ComputerNameUpper)

                            ' I don't think this code will do anything, but is left over from when we might NOT have had a service.
                            If clsComServiceItem Is Nothing OrElse clsComServiceItem.StatusConnected = False Then
                                clsComServiceItem = clsComServiceSet.FindOrCreateServiceItem(.ComputerNameUpper, "", MFTEnums.AgentConfig_Flags.AglFlag_HasScheduler)
                                ' Putting a newly created or disconnected item on the offline
                                ' list makes a later successful connect take the full
                                ' subscribe and register branch below, even when WasConnected
                                ' was already true.
                                Me.m_OfflineSchedulerList.Add(clsComServiceItem)
                            End If

                            Try
                                Dim WasConnected As Boolean = clsComServiceItem.StatusConnected
                                Dim exMELRADEX As MELRADEXException = Nothing
                                ' A connection counts only when the call returns True and
                                ' leaves no exception. Anything else lands in the offline
                                ' branch below.
                                If clsComServiceItem.StatusConnectToService(exMELRADEX) = True AndAlso exMELRADEX Is Nothing Then

                                    ' if we reconnected, force job query
                                    If (Not WasConnected) OrElse m_OfflineSchedulerList.Contains(clsComServiceItem) Then

                                        ' get status, then Reg and Subscribe
                                        ' Reg must be last

                                        ' Subscribe
                                        Dim SubscribeRequest As New SubscribeRequest

                                        SubscribeRequest.DBGuid = System.Guid.Empty
                                        SubscribeRequest.DetailsNeeded = SubscribeRequest.StatusDetailFlags.AllNeeded
                                        SubscribeRequest.JobId = System.Guid.Empty

                                        ' The subscription is sent before the register
                                        ' command, and that order must stay.
                                        clsComServiceItem.StatusSubscribe(SubscribeRequest)

                                        ' MFT and MFT Agent service sets only subscribe. They
                                        ' never receive RegisterStatusProviderEx or GetStatus,
                                        ' so ForceJobQuery, ScheduleId and RelationId have no
                                        ' effect on them.
                                        If Not IsMFT Then

                                            Dim CommandRequest As New CommandRequest

                                            With CommandRequest
                                                .CommandType = CommandRequest.CommandTypes.RegisterStatusProviderEx
                                                .DBGuid = Guid.Empty ' all DBs

                                                If (clsComServiceItem.ComputerConfig.ServiceConfigsFlags And
                                                    Server_ServiceConfigsFlags.AglFlag_LeaveEnabled) <> 0 Then

                                                    .Flags = .Flags Or CommandRequest.CommandFlags.LeaveDsiabledSchedulers

                                                End If
                                            End With

                                            ' After the send, the result is read back from
                                            ' CommandRequest.ExData. Error severity or worse
                                            ' counts as failure.
                                            clsComServiceItem.StatusSendCommand(CommandRequest)

                                            If CommandRequest.ExData IsNot Nothing AndAlso
                                                CommandRequest.ExData.EventSeverity >= MELRADEXBase.EventSeverity.eSev03_Error Then

                                                ' error occured sending register. Mark Status Stream as offline.
                                                m_OfflineSchedulerList.Add(clsComServiceItem)
                                                ' Continue For skips the Remove below, so a service
                                                ' whose registration returned an error-level result
                                                ' stays offline and gets the full subscribe and
                                                ' register again on the next poll.
                                                Continue For
                                            End If
                                        End If

                                    ElseIf Not IsMFT Then
                                        Dim CommandRequest As New CommandRequest

                                        CommandRequest.CommandType = CommandRequest.CommandTypes.GetStatus
                                        CommandRequest.DBGuid = Guid.Empty

                                        ' A forced query replaces GetStatus with
                                        ' RegisterStatusProviderEx. ScheduleId and RelationId
                                        ' are passed through, and both are 0 when the caller
                                        ' named neither.
                                        If ForceJobQuery = True Then
                                            With CommandRequest
                                                .CommandType = CommandRequest.CommandTypes.RegisterStatusProviderEx
                                                .DBGuid = Guid.Empty ' all DBs
                                                .ScheduleId = ScheduleId
                                                .RelationId = RelationId

                                                If (clsComServiceItem.ComputerConfig.ServiceConfigsFlags And
                                                Server_ServiceConfigsFlags.AglFlag_LeaveEnabled) <> 0 Then

                                                    .Flags = .Flags Or CommandRequest.CommandFlags.LeaveDsiabledSchedulers

                                                End If
                                            End With
                                        End If

                                        ' get status for this Scheduler
                                        clsComServiceItem.StatusSendCommand(CommandRequest)

                                        If CommandRequest.ExData IsNot Nothing AndAlso
                                            CommandRequest.ExData.EventSeverity >= MELRADEXBase.EventSeverity.eSev03_Error Then
                                            m_OfflineSchedulerList.Add(clsComServiceItem)
                                            ' Same rule as after registration: a scheduler whose
                                            ' GetStatus fails stays offline and skips the Remove
                                            ' below.
                                            Continue For
                                        End If
                                    End If
                                    ' Reached only after a connect with no exception and no
                                    ' error-level command result. This is the one place a
                                    ' scheduler leaves the offline list.
                                    m_OfflineSchedulerList.Remove(clsComServiceItem)
                                Else
                                    ' failed to connect
                                    m_OfflineSchedulerList.Add(clsComServiceItem)
                                End If

                            Catch ex As Exception
                                ' A failure on one scheduler is logged and marks only that
                                ' scheduler offline. The loop goes on to the remaining
                                ' schedulers.
                                cSPI.MELRADEX_ErrAttach(ex:=ex)
                                m_OfflineSchedulerList.Add(clsComServiceItem)
                            End Try
                        End If

                    End With

                Next

            Next

            ' UpdateOfflineList waits on m_LockAskSched again while this method still holds
            ' it, so that lock must let the thread that owns it enter a second time. If it
            ' does not, the poll blocks here and never reaches the Finally that restarts the
            ' timer.
            UpdateOfflineList()

        Catch ex As MELRADEXException
            SPI_AssertErrAttach(ex)
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
        Finally
            ' The timer is started in Finally, so polling resumes after every poll, including
            ' failed ones and ones not started by the timer. Until the first call of this
            ' method the timer never runs.
            m_Timer.Start()
            cSPI.MELRADEXExit(EntryId)

            ' This release pairs with the WaitOne above. Every path through the Try, including
            ' exceptions, must reach it, or all later polls and offline-list updates block.
            m_LockAskSched.ReleaseMutex()
        End Try

    End Sub

    ''' <summary>
    ''' Use the ServicConfigs in the config file to build a list of all servers
    ''' we need to poll for status. It is also the sure syncClients, but those are 
    ''' not management layer.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub CreateClientsFromConfig()

        Dim EntryId As Integer
        Try
            EntryId = cSPI.MELRADEXEnter("StatusMon.CreateClientsFromConfig", MELRADEXBase.EnterExitTraceLevels.Detailed)

            For Each clsComServiceSet As ComServiceSet In ServiceSets
                For Each ServiceConfig As ServiceConfig In clsComServiceSet.clsValriRia.ServiceConfigList
                    If ServiceConfig.HasScheduler = True Then
                        clsComServiceSet.FindOrCreateServiceItem(ServiceConfig.ComputerName, "", MFTEnums.AgentConfig_Flags.AglFlag_HasScheduler)
                    End If
                Next
            Next

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EntryId)
        End Try

    End Sub

    ''' <summary>
    ''' Notify binding clients that the collection has changed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub JobStatusItems_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles JobStatusItems.CollectionChanged

        ' Forwards the change together with the collection that changed, so one
        ' StatusListChanged handler can serve all three lists.
        RaiseEvent StatusListChanged(JobStatusItems, e)

    End Sub

    ''' <summary>
    ''' Remove All Disconnected Schedulers from Scheduler Lists.
    ''' If there are no Schedulers left for the Job, Remove the Job
    ''' 
    ''' Use UI Thread to avoid mutext problems.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RemoveDisconnectedSchedulers()

        Dim EntryId As Integer
        Try
            EntryId = cSPI.MELRADEXEnter("StatusMon.RemoveDisconnectedSchedulers", MELRADEXBase.EnterExitTraceLevels.Detailed)

            ' Comparing thread ids has the same effect as Dispatcher.CheckAccess. BeginInvoke
            ' returns at once, so the cleanup has not happened yet when this call returns.
            If Dispatcher IsNot Nothing AndAlso Dispatcher.Thread.ManagedThreadId <> Thread.CurrentThread.ManagedThreadId Then

                Dispatcher.BeginInvoke(Sub()
                                           RemoveDisconnectedSchedulers()
                                       End Sub)
                Return
            End If

            SyncLock JobStatusItems

                ' Walk backwards. RemoveStatusItem runs synchronously on this thread, because
                ' it is the dispatcher thread and SyncLock lets the same thread re-enter, so
                ' it can remove the current item from JobStatusItems during the loop.
                For Index As Integer = JobStatusItems.Count - 1 To 0 Step -1
                    Dim JobStatus As JobStatusItem = JobStatusItems.Item(Index)

                    Dim HasValidScheduler As Boolean = False
                    ' Make a copy of the keys so we don't have a cross-thread enumeration
                    Dim SchedulerList As New List(Of String)(JobStatus.SchedulerList.Keys)
                    ' Only service sets with the same ProductId as the job are searched. A
                    ' scheduler name that none of them manage is dropped from the job. A
                    ' scheduler that is known but disconnected stays in the list and leads to
                    ' an error message instead.
                    For Each SchedName As String In SchedulerList

                        Dim Scheduler As ComServiceItem = Nothing
                        For Each ServiceSet As ComServiceSet In ServiceSets
                            If ServiceSet.clsValriRia.ProductId = JobStatus.ProductId Then
                                Scheduler = ServiceSet.FindServiceByComputerName(SchedName)
                                If Scheduler IsNot Nothing Then
                                    Exit For
                                End If
                            End If
                        Next

                        If Scheduler IsNot Nothing Then
                            If Scheduler.StatusConnected = True Then
                                HasValidScheduler = True
                            End If
                        Else
                            ' not currently managing this scheduler
                            JobStatus.SchedulerList.Remove(SchedName)
                            ' Raise the change for each name removed, so bindings on the
                            ' scheduler list refresh.
                            JobStatus.SchedulerListChanged()
                        End If
                    Next

                    ' if any scheduler left, then job is ok.
                    If JobStatus.SchedulerList.Count = 0 Then
                        ' remove JOb
                        RemoveStatusItem(JobStatus.EntKey)

                    ElseIf HasValidScheduler = False Then

                        ' An empty RuleSetId marks a SureSync scheduler job; anything else is
                        ' reported as an MFT Hub connection. A job whose schedulers are all
                        ' known but disconnected stays in the list with this message.
                        If JobStatus.RuleSetId = Guid.Empty Then
                            JobStatus.ErrorMessage = String.Format("Not connected to the SureSync Scheduler on {0}.", JobStatus.SchedulerName)
                        Else
                            JobStatus.ErrorMessage = String.Format("Not connected to the SureSync MFT Hub Service on {0}.", JobStatus.SchedulerName)
                        End If
                    End If

                Next

                ' Groups go through the same rules as jobs. RemoveStatusItem also removes a
                ' group from JobGroupItems, so this loop also walks backwards.
                For Index As Integer = JobGroupItems.Count - 1 To 0 Step -1
                    Dim JobGroup As JobStatusItem = JobGroupItems.Item(Index)

                    Dim HasValidScheduler As Boolean = False
                    ' Make a copy of the keys so we don't have a cross-thread enumeration
                    Dim SchedulerList As New List(Of String)(JobGroup.SchedulerList.Keys)
                    For Each SchedName As String In SchedulerList

                        Dim Scheduler As ComServiceItem = Nothing
                        For Each ServiceSet As ComServiceSet In ServiceSets
                            If ServiceSet.clsValriRia.ProductId = JobGroup.ProductId Then
                                Scheduler = ServiceSet.FindServiceByComputerName(SchedName)
                                If Scheduler IsNot Nothing Then
                                    Exit For
                                End If
                            End If
                        Next

                        If Scheduler IsNot Nothing Then
                            If Scheduler.StatusConnected = True Then
                                HasValidScheduler = True
                            End If
                        Else
                            JobGroup.SchedulerList.Remove(SchedName)
                            JobGroup.SchedulerListChanged()
                        End If
                    Next

                    ' if any scheduler left, then job is ok.
                    If JobGroup.SchedulerList.Count = 0 Then
                        ' remove JOb
                        RemoveStatusItem(JobGroup.EntKey)
                    ElseIf HasValidScheduler = False Then

                        If JobGroup.RuleSetId = Guid.Empty Then
                            JobGroup.ErrorMessage = String.Format("Not connected to the SureSync Scheduler on {0}.", JobGroup.SchedulerName)
                        Else
                            JobGroup.ErrorMessage = String.Format("Not connected to the SureSync MFT Hub Service on {0}.", JobGroup.SchedulerName)
                        End If
                    End If
                Next

            End SyncLock

        Catch ex As Exception
            SPI_AssertNotify(ex)
        Finally
            cSPI.MELRADEXExit(EntryId)
        End Try

    End Sub

    Public Function GetUserGroups(WinId As System.Security.Principal.WindowsIdentity) As String

        Dim EntryId As Integer
        Dim UserGroups As New StringBuilder(Capacity:=512)
        GetUserGroups = ""
        Try
            EntryId = cSPI.MELRADEXEnter("StatusMon.GetUserGroups", MELRADEXBase.EnterExitTraceLevels.Detailed)

            If cSPI.cMELRADEXLog.LogIsActive = True Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("Retrieving groups for '{0}'", WinId.Name))
            End If

            ' add current user so we check current user rights
            If Len(WinId.Name) Then

                ' first add group name normally formatted DOMAIN\Group
                UserGroups.Append(WinId.Name.Replace("\"c, "/"c))

                ' If m_LocalComputerName is Nothing this throws. The outer Catch then hands
                ' back a list holding only the user's own name.
                Dim LocalMachineName As String = m_LocalComputerName.ToUpperInvariant
                ' This is the part of the account name before the first backslash, the user's
                ' domain or computer. A name without a backslash is used whole.
                Dim WinIdId As String = WinId.Name.Split(New Char() {"\"c})(0).ToUpperInvariant

                If cSPI.cMELRADEXLog.LogIsActive = True Then
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("{0:n0} Groups found", WinId.Groups.Count))
                End If

                For Each groupIdentity As IdentityReference In WinId.Groups

                    Try
                        ' Skip "NT AUTHORITY\Authenticated Users" "S-1-18-1" since it isn't useful 
                        ' and causes some confusion
                        If groupIdentity.Value = "S-1-18-1" OrElse groupIdentity.Value = "S-1-18-2" Then
                            ' These two SIDs are skipped before any translation, so they never
                            ' appear in the list.
                            Continue For
                        End If

                        ' translate to regular name
                        Dim GroupName As String = groupIdentity.Translate(GetType(NTAccount)).Value

                        ' check if it is a security ID
                        Dim GroupSID As SecurityIdentifier = DirectCast(groupIdentity.Translate(GetType(SecurityIdentifier)), SecurityIdentifier)

                        ' add normally formatted group 
                        UserGroups.Append(",")

                        ' Both translations run before the comma is appended. A group that
                        ' fails to translate therefore leaves no empty entry.
                        Dim slashPos As Integer
                        slashPos = GroupName.IndexOf("\")
                        If slashPos = -1 Then slashPos = GroupName.IndexOf("/")

                        If slashPos <> -1 Then
                            UserGroups.Append(GroupName.Substring(0, slashPos))
                            UserGroups.Append("/")
                            UserGroups.Append(GroupName.Substring(slashPos + 1))

                            ' add the non-DOMAIN QUALIFIED NAME
                            If Not GroupSID.IsAccountSid Then

                                ' Only non-account (well-known or built-in) SIDs get the extra
                                ' PREFIX/{SID} entries. Account groups appear by name only.
                                UserGroups.Append(",")

                                UserGroups.Append(GroupName.Substring(0, slashPos))
                                UserGroups.Append("/")
                                UserGroups.Append("{" & GroupSID.Value & "}") ' put the SID in braces so we can easily parse it out.

                                ' Add the Hostname (computer to stay in it's own namespace
                                If LocalMachineName <> WinIdId Then

                                    ' The machine-scoped SID entry is added only when the
                                    ' user's own domain part differs from the local computer
                                    ' name. A local user never gets it twice.
                                    UserGroups.Append(",")
                                    UserGroups.Append(LocalMachineName)
                                    UserGroups.Append("/")
                                    UserGroups.Append("{" & GroupSID.Value & "}") ' put the SID in braces so we can easily parse it out.
                                End If
                            End If

                        Else
                            ' a special user (LOCAL SYSTEM) for example)
                            UserGroups.Append(GroupName)

                            ' add the non-DOMAIN QUALIFIED NAME
                            If Not GroupSID.IsAccountSid Then

                                If cSPI.DebugMode Then
                                    cSPI.cMELRADEXLog.InsertMsg(String.Format("Well Known GroupName={0} is groupSecurityID={1}", GroupName, GroupSID.Value))
                                End If
                            End If
                        End If

                    Catch Ex As Exception
                        cSPI.MELRADEX_ErrAttach(ex:=Ex, Desc:=String.Format("Unable to translate GroupIdentity from {0}.", groupIdentity.Value))
                    End Try
                Next
            End If

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
        Finally
            ' The return value is set in Finally, so an exception part-way still returns the
            ' groups collected so far. An identity with an empty name returns an empty string.
            GetUserGroups = UserGroups.ToString.ToUpperInvariant
            cSPI.MELRADEXExit(EntryId)
        End Try

    End Function

    Private Sub LoadLicenses()

        Dim EntryId As Integer
        Try
            EntryId = cSPI.MELRADEXEnter("StatusMon.LoadLicenses", MELRADEXBase.EnterExitTraceLevels.Detailed)

            Dim PermFile As String = "SureSyncWebLicense.lic"
            Dim TempFile As String = "SureSyncWebTempLicense.lic"
            Dim TrialPermFile As String = "SureSyncWebTrialLicense.lic"

            Using clsMELRADEXLicense As New SPILicense(cSPI)
                ' The audit file name is the numeric product id plus ".adt". For example,
                ' product id 12 gives "12.adt" inside AuditPath.
                Dim AuditName As String = CStr(CInt(cSPI.MELRADEX_ProductId)) & ".adt"
                clsMELRADEXLicense.LoadLicenses(PermFile, TempFile, TrialPermFile, AuditPath & AuditName)
                clsMELRADEXLicense.UseLicense()
                Dim changeCount As Integer
                Dim messageCount As Integer
                clsMELRADEXLicense.SaveLicenseChangesToFile(PermFile, TempFile, AuditPath & AuditName, changeCount, messageCount)

                ' If loading fails, the Catch only notifies, and these three values keep
                ' whatever they held before. Before any successful load that means 0, Nothing
                ' and the default date.
                _LicensedOrgId = clsMELRADEXLicense.LicensedOrgId
                _LicensedOrgName = clsMELRADEXLicense.LicensedOrgName
                _LicenseExpirationDate = clsMELRADEXLicense.LicenseSummary(cSPI.MELRADEX_ProductId).Expiration
            End Using

        Catch ex As Exception
            SPI_AssertNotify(ex)
        Finally
            cSPI.MELRADEXExit(EntryId)
        End Try

    End Sub

    Private ReadOnly Property AuditPath As String
        Get
            ' The path ends with a separator, so callers append a file name directly.
            Dim AuditFolder As String = cSPI.SharedDataFolder & "\{FA98661C-6BD7-443e-A77A-032E2DA14306}\"

            If Directory.Exists(AuditFolder) = False Then
                Directory.CreateDirectory(AuditFolder)

                ' The trailing separator is cut off before the attributes are set. The folder
                ' gets Hidden and System only when it is first created.
                File.SetAttributes(AuditFolder.Substring(0, AuditFolder.Length - 1), FileAttributes.Hidden Or FileAttributes.System)
            End If

            Return AuditFolder
        End Get
    End Property

    ''' <summary>
    ''' Check License Dates and clear data if expired.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LicenseCheck()

        ' Runs on the UI thread because it clears and refills the bound collections.
        ' BeginInvoke makes the call return before the check has run.
        If Dispatcher IsNot Nothing AndAlso Dispatcher.CheckAccess = False Then

            Dispatcher.BeginInvoke(Sub()
                                       LicenseCheck()
                                   End Sub)
            Return
        End If

        Dim EntryId As Integer
        Try
            EntryId = cSPI.MELRADEXEnter("StatusMon.LicenseCheck", MELRADEXBase.EnterExitTraceLevels.Detailed)

            ' relod licenses
            LoadLicenses()

            ' Only JobStatusItems and the key dictionary are cleared below. JobGroupItems and
            ' the tree collection are left as they are.
            Dim newStatusItem As JobStatusItem
            SyncLock JobStatusItems

                ' DBDateZero means no expiry. Because the test is >=, the expiry day itself
                ' already counts as expired.
                If Me.LicenseExpirationDate <> MELRADEXBase.DBDateZero AndAlso
                    Today >= LicenseExpirationDate Then

                    ' if excpired, clear jobs and jobgroups, and show error for Main Status	
                    ' final steps will clear last item and show the Status Listview	
                    JobStatusItems.Clear()
                    m_JobStatusByKey.Clear()

                    Dim Description As String = String.Format("The license for {0} expired on {1} for {2} [{3}]",
                            cSPI.MELRADEX_ProductNameAndVersionFromId(cSPI.MELRADEX_ProductId), LicenseExpirationDate, LicensedOrgName, LicensedOrgId)

                    ' The licence message is shown as a single completed item. Its fresh
                    ' DBGuid comes from Guid.NewGuid on every check.
                    newStatusItem = New JobStatusItem
                    With newStatusItem

                        .DBGuid = System.Guid.NewGuid
                        .ErrorMessage = Description
                        .ExecId = -1
                        .JobStatus = JobObjectStatus.Completed
                        If cSPI.IsMFT Then
                            .JobType = MELRADEXEnums.SyncObjectTypes.melradexMFT
                            .IsMFT = True
                        Else
                            .JobType = MELRADEXEnums.SyncObjectTypes.melradexMELRADEX
                            .IsMFT = False
                        End If

                        .SchedulerList.Add(key:="SYSTEM", value:=.ComServiceId)

                        .SchedulerListChanged()

                    End With

                    ' The dictionary was cleared just above, under the same lock, so the
                    ' duplicate-key check in InsertNewStatusRow cannot drop this item.
                    InsertNewStatusRow(newStatusItem.EntKey, newStatusItem)

                Else ' has not expired, make sure items that were deleted because of expired license get added again
                    ' ok, ecpired license gone. Reload everything.
                    JobStatusItems.Clear()
                    m_JobStatusByKey.Clear()

                    ' Every check that finds the licence valid clears the list and rebuilds it
                    ' with a full forced poll, all on the UI thread inside the SyncLock.
                    AskSchedulersForJobsStatus(ForceJobQuery:=True)

                End If

            End SyncLock

        Catch ex As Exception
            SPI_AssertNotify(ex)
        Finally
            cSPI.MELRADEXExit(EntryId)
        End Try

    End Sub

    ''' <summary>
    ''' insert new status row - Use UI thread to avoid collection-modified-during-enumeration	
    ''' </summary>	
    ''' <param name="Key"></param>	
    ''' <param name="NewItem"></param>	
    ''' <remarks></remarks>	
    Private Sub InsertNewStatusRow(Key As String, NewItem As JobStatusItem)

        If Dispatcher IsNot Nothing AndAlso Dispatcher.CheckAccess = False Then
            Dispatcher.BeginInvoke(Sub()
                                       InsertNewStatusRow(Key, NewItem)
                                   End Sub)
            Return
        End If

        SyncLock JobStatusItems

            ' A key already present is ignored without any message. Updates to existing items
            ' go through HasChanges and StatusItemChanged instead.
            If m_JobStatusByKey.ContainsKey(Key) = False Then

                ' Every new item, job or group, waits in this list first. It reaches the tree
                ' only when AddItemsToStatusTree finds its place.
                m_WaitingForParentGroups.Add(NewItem)
                m_JobStatusByKey.Add(Key, NewItem)

                If NewItem.IsGroup Then
                    JobGroupItems.Add(NewItem)

                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg(String.Format("JobGroupItems Added. JobGroupItems.Count={0:n0}, Key={1}", JobGroupItems.Count, Key) & Environment.NewLine &
                                                NewItem.ShortDisplay)
                    End If

                Else
                    JobStatusItems.Add(NewItem)

                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg(String.Format("JobStatusItem Added. JobStatusItems.Count={0:n0}, Key={1}", JobStatusItems.Count, Key) & Environment.NewLine &
                                            NewItem.ShortDisplay)
                    End If
                End If

                ' Each insert retries every item still waiting, so a newly arrived parent
                ' group places the children that came in before it.
                AddItemsToStatusTree()
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' there is 1 outstanding bug here: If the parent never gets found, this process hangs
    ''' forever. isfrequently used to solve th Sys Process change problem where we don;t
    ''' get the right Sys Pub infoo in this first package). When we see a new major version
    ''' of 9.0, it can probably be changed.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AddItemsToStatusTree()

        ' keep trying until we succeed.
        Dim MoreToAdd As Boolean = True
        ' Each successful placement can make a parent group visible to items still waiting, so
        ' passes repeat until one pass places nothing. The loop always ends, because every
        ' pass that continues has removed at least one item from the list.
        While MoreToAdd = True

            MoreToAdd = False

            ' itterate backwards so we remove processed in descending order
            For Index As Integer = m_WaitingForParentGroups.Count - 1 To 0 Step -1
                ' Example: with the waiting list [parent, child], the backward pass tries the
                ' child first and fails, then places the parent, and a second pass places the
                ' child. With [child, parent], both are placed in one pass.
                Dim NewItem As JobStatusItem = m_WaitingForParentGroups.Item(Index)
                If AddItemToStatusTree(NewItem) Then
                    m_WaitingForParentGroups.RemoveAt(Index)
                    MoreToAdd = True
                End If
            Next
        End While

        ' Items still waiting stay in the list until some later insert triggers another
        ' attempt.
        If m_WaitingForParentGroups.Count > 0 AndAlso cSPI.cMELRADEXLog.LogIsActive Then

            cSPI.cMELRADEXLog.InsertMsg(String.Format("AddItemsToStatusTree m_WaitingForParentGroups.Count={0:n0}",
                                             m_WaitingForParentGroups.Count))
        End If

    End Sub

    ''' <summary>
    ''' Careful, this function has many GoTo, but much cleaner than the original.
    ''' </summary>
    ''' <param name="NewItem">item to add</param>
    ''' <returns>true if parent can be found</returns>
    ''' <remarks></remarks>
    Private Function AddItemToStatusTree(NewItem As JobStatusItem) As Boolean

        ' The return value is False until the item is actually inserted into a collection.
        AddItemToStatusTree = False

        Dim CollectionToAddTo As ObservableCollection(Of JobStatusItem)
        ' Only groups can go to the root. A job always needs a parent group found in the tree,
        ' so it waits until that group has been placed.
        If NewItem.IsGroup Then
            ' for SureSync CmdGroupHasChildren, top or MFT, the parent node can NOT be found
            ' by the DesktopFolderIdGuid/DBGuid so we lok it up by the DesktopFolderName
            ' and also IsGroup and HasGroupSchedule must be true. Once this base level group is found
            ' child levels can be found by their DesktopFolderIdGuid/DBGuid
            If (NewItem.DesktopFolderIdGuid = Guid.Empty AndAlso NewItem.IsMFT) OrElse
                (NewItem.ParentNode Is Nothing AndAlso Not NewItem.IsMFT) Then

                ' ParentNode is cleared for the root case, so RemoveStatusItem and
                ' DeleteJobGroup take it out of JobStatusRootTreeItems.
                NewItem.ParentNode = Nothing
                CollectionToAddTo = JobStatusRootTreeItems

                GoTo FoundCollectionToAddTo
            End If
        End If

        ' The whole tree is searched for a group whose DesktopFolderId, RuleSetId and DBGuid
        ' match this item's DesktopFolderId, DesktopFolderIdGuid and DBGuid. A folder group of
        ' the program holds its own folder id there, so it looks for the folder of its ParentNode.
        Dim TopJobGroup As JobStatusItem = FindParentWithChildrenToUpdate(DBGuid:=NewItem.DBGuid,
                ParentGroupId:=If(NewItem.IsGroup AndAlso Not NewItem.IsMFT, NewItem.ParentNode.DesktopFolderId, NewItem.DesktopFolderId),
                ParentGroupIdGuid:=NewItem.DesktopFolderIdGuid,
                ListToSearch:=JobStatusRootTreeItems)

        If TopJobGroup Is Nothing Then
            ' not found parent, trace prior to return
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("AddItemToStatusTree parent not yet found for ScheduleName='{0}'", NewItem.ScheduleName))
            End If
            Return False ' did not add yet.
        End If

        ' Any ParentNode set earlier, for example by AddSureSyncGroup, is replaced by the
        ' group actually found in the tree.
        NewItem.ParentNode = TopJobGroup

        CollectionToAddTo = TopJobGroup.Children
        ' Parent counts are updated only when there is a parent. Root items have none.
        NewItem.UpdateParentCounts(Increment:=True)

' The root branch jumps here with ParentNode Nothing and no count update. It shares the sorted
' insert below.
FoundCollectionToAddTo:

        ' insert at correct sorted spot
        Dim collectionIndex As Integer
        ' When the For loop finishes without Exit For, VB leaves collectionIndex at Count. The
        ' check below relies on that to append. An empty collection gives 0 To -1, which
        ' leaves collectionIndex at 0, equal to Count, so the item is appended.
        For collectionIndex = 0 To CollectionToAddTo.Count - 1

            Dim ExistingChild As JobStatusItem = CollectionToAddTo(collectionIndex)

            ' Groups always first
            If NewItem.IsGroup Then
                If Not ExistingChild.IsGroup Then
                    Exit For ' inserting before first non-group
                End If

                ' Groups are ordered by upper-case ScheduleName. A new group goes after
                ' existing groups with an equal name, so groups with the same name stay in
                ' arrival order.
                If ExistingChild.ScheduleName.ToUpper <= NewItem.ScheduleName.ToUpper Then
                    Continue For
                End If
                Exit For ' inserting before greater name
            End If

            ' A new job never stops on a group, because neither If applies, so jobs always
            ' land after every group. A job goes in front of the first job whose RuleSetSeq is
            ' not lower and whose upper-case name sorts after its own. Example: the new job
            ' has seq 2 and name "C", and the existing jobs are (1,"B") and (2,"A"). It is
            ' appended.
            If Not ExistingChild.IsGroup Then
                If ExistingChild.RuleSetSeq < NewItem.RuleSetSeq Then
                    Continue For
                End If
                If ExistingChild.ScheduleName.ToUpper <= NewItem.ScheduleName.ToUpper Then
                    Continue For
                End If
                Exit For
            End If
        Next

        ' A loop that ran to the end leaves collectionIndex equal to Count, which means
        ' append.
        If collectionIndex >= CollectionToAddTo.Count Then
            CollectionToAddTo.Add(NewItem)
        Else
            CollectionToAddTo.Insert(collectionIndex, NewItem)
        End If

        If NewItem.ParentNode IsNot Nothing Then
            NewItem.ParentNode.ChildrenListUpdated()

            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("AddItemToStatusTree added ScheduleName='{0}' to '{1}'", NewItem.ScheduleName, NewItem.ParentNode.ScheduleName))
            End If
        Else
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("AddItemToStatusTree added ScheduleName='{0}' to root", NewItem.ScheduleName))
            End If
        End If

        Return True

    End Function

    Private Sub RemoveStatusItem(Key As String)

        ' Deletes must happen on the UI thread. BeginInvoke makes the removal happen after
        ' this call returns.
        If Dispatcher IsNot Nothing AndAlso Dispatcher.CheckAccess = False Then
            Dispatcher.BeginInvoke(Sub()
                                       RemoveStatusItem(Key)
                                   End Sub)
            Return
        End If

        SyncLock JobStatusItems

            Dim JobStatusToRemove As JobStatusItem = Nothing
            ' An unknown key is a no-op, so a delete for an item never shown, or shown and
            ' already removed, is harmless.
            If m_JobStatusByKey.TryGetValue(Key, JobStatusToRemove) Then
                m_JobStatusByKey.Remove(Key)

                If JobStatusToRemove.IsGroup Then
                    JobGroupItems.Remove(JobStatusToRemove)
                Else
                    JobStatusItems.Remove(JobStatusToRemove)
                End If

                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("RemoveStatusItem removed Key={0}, JobStatusItems.Count={1:n0}, JobGroupItems.Count={2:n0}",
                                                    Key, JobStatusItems.Count, JobGroupItems.Count))
                End If

                ' The tree removal uses the item's ParentNode. It must still point at the
                ' collection the item was inserted into.
                If JobStatusToRemove.ParentNode Is Nothing Then
                    JobStatusRootTreeItems.Remove(JobStatusToRemove)
                Else
                    JobStatusToRemove.ParentNode.Children.Remove(JobStatusToRemove)
                    JobStatusToRemove.UpdateParentCounts(Increment:=False)
                    JobStatusToRemove.ParentNode.ChildrenListUpdated()

                End If
            End If
        End SyncLock

    End Sub

    Private Sub ProcessObjectChange(Key As String, ObjChange As ObjectChange)

        ' A change with no text returns before any dispatch or locking.
        If Len(ObjChange.ChangeText) = 0 Then
            Return ' not changes we deal with.
        End If

        If Dispatcher IsNot Nothing AndAlso Dispatcher.CheckAccess = False Then
            Dispatcher.BeginInvoke(Sub()
                                       ProcessObjectChange(Key, ObjChange)
                                   End Sub)
            Return
        End If

        SyncLock JobStatusItems

            Dim JobStatus As JobStatusItem = Nothing
            If m_JobStatusByKey.TryGetValue(Key, JobStatus) Then
                ' ChangeText is split on "|". The third field holds the start and stop
                ' messages. Example: "a|b|msg" parses "msg". Fewer than three fields changes
                ' nothing.
                Dim ChangeTexts() As String = ObjChange.ChangeText.Split("|"c)
                If ChangeTexts.Length >= 3 Then
                    Dim NewStatusRow As New JobStatus
                    ' for Web UI, we need to show the error, so stop parsing here
                    NewStatusRow.ParseStartStopMessages(ChangeTexts(2))

                    With JobStatus
                        ' When a prompt flag is set but the message is empty, the default text
                        ' is used. When the flag is off, the message is cleared.
                        If .PromptForStartComment = True Then
                            .PromptForStartMessage = NewStatusRow.PromptForStartMessage
                            If Len(.PromptForStartMessage) = 0 Then
                                .PromptForStartMessage = "Enter an authorization code to start this job. "
                            End If
                        Else
                            .PromptForStartMessage = ""
                        End If

                        If .PromptForStopComment = True Then
                            .PromptForStopMessage = NewStatusRow.PromptForStopMessage
                            If Len(.PromptForStopMessage) = 0 Then
                                .PromptForStopMessage = "Enter an authorization code to stop this job. "
                            End If
                        Else
                            .PromptForStopMessage = ""
                        End If
                    End With
                End If
            End If
        End SyncLock

    End Sub

    Private Sub ProcessStatusPackages(StatusPackages As StatusPackage(), ServiceItem As ComServiceItem)

        ' Dispatcher must be set by user to be UI thrad
        If Dispatcher IsNot Nothing AndAlso Dispatcher.CheckAccess = False Then

            ' When called from a service thread, the whole batch is re-queued to the UI
            ' thread. All collection and item updates below then run there.
            Dispatcher.BeginInvoke(Sub()

                                       ProcessStatusPackages(StatusPackages, ServiceItem)

                                   End Sub)
            Return
        End If

        Dim EntryId As Integer
        Try
            EntryId = cSPI.MELRADEXEnter("StatusMon." & System.Reflection.MethodInfo.GetCurrentMethod.Name, MELRADEXBase.EnterExitTraceLevels.Detailed)

            ' One UTC time serves the whole batch, both for the licence throttle and for
            ' elapsed times of running jobs.
            Dim curTime As Date = Date.UtcNow
            ' Service times are shifted by this difference. Example: a start time of 10:02
            ' with a ServerTimeDiff of 2 minutes becomes 10:00.
            Dim ServerTimeDiff As TimeSpan = ServiceItem.ServerTimeDiff

            ' do not adjust to UTC for Web
            Dim MFTIsWebProduct As Boolean = (ServiceItem.ParentClass.clsValriRia.ProductCategory = MELRADEXBase.ProductCategories.MFT OrElse
                                              ServiceItem.ParentClass.clsValriRia.ProductCategory = MELRADEXBase.ProductCategories.Lite OrElse
                                              ServiceItem.ParentClass.clsValriRia.ProductCategory = MELRADEXBase.ProductCategories.Free)

            If cSPI.cMELRADEXLog.LogIsActive = True Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("StatusPackages.Count={0:n0}, from agent={1}, IsMFTPkg={2}", StatusPackages.Count, ServiceItem.DisplayName, MFTIsWebProduct))
            End If

            ' Make sure License is still vaild
            If Not LicensedOrgId = Guid.Empty AndAlso Not LicenseExpirationDate = MELRADEXBase.DBDateZero AndAlso
                Today >= LicenseExpirationDate Then

                ' recheck Licnense in agent thread
                If curTime >= m_NextLicenseCheck Then

                    ' This check runs only while the cached date shows the licence expired.
                    ' m_NextLicenseCheck starts at the default date, so the first expired
                    ' package checks at once and later ones at most every 5 minutes.
                    m_NextLicenseCheck = curTime.AddMinutes(value:=5)

                    Task.Factory.StartNew(Sub()

                                              LicenseCheck()

                                          End Sub)
                End If

                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("License expired {0} for Org {1} {2}", LicenseExpirationDate, LicensedOrgId, LicensedOrgName))
                End If
                ' While the cached date shows the licence expired, every package in the batch
                ' is dropped, including those that arrive between checks.
                Return

            End If

            For Each StatusPackage As StatusPackage In StatusPackages
                With StatusPackage

                    ' Shutdown stops processing between packages, not in the middle of one.
                    If cSPI.MELRADEX_TerminateProgram Then
                        Return
                    End If

                    If cSPI.cMELRADEXLog.LogIsActive Then
                        If cSPI.DebugMode Then
                            cSPI.cMELRADEXLog.InsertMsg(.ToString)
                        Else
                            cSPI.cMELRADEXLog.InsertMsg(.StatusPackageSummary)
                        End If
                    End If

                    ' storage for Group Permission Flags from this 
                    Dim PermissionsFromPkg As Dictionary(Of String, PermissionGrantedFlags) = Nothing
                    If .DBConnectInfo IsNot Nothing Then

                        ' PermissionsGroups and PermissionsGranted are parallel arrays matched
                        ' by index. A duplicate group name makes Dictionary.Add throw, and the
                        ' outer Catch then abandons the rest of the batch.
                        PermissionsFromPkg = New Dictionary(Of String, PermissionGrantedFlags)(.DBConnectInfo.PermissionsGranted.Length)

                        With .DBConnectInfo
                            For NIndex As Integer = 0 To .PermissionsGranted.Length - 1
                                PermissionsFromPkg.Add(.PermissionsGroups(NIndex), .PermissionsGranted(NIndex))
                            Next
                        End With
                    End If

                    ' ObjectChanges
                    ' Handle any objects before messages, but could happen in other order
                    If .ObjectChangeList IsNot Nothing AndAlso .ObjectChangeList.Count > 0 Then
                        ' Object changes run before the ScheduleId and stand-alone checks
                        ' below. A package that is skipped for those reasons still has its
                        ' group and job changes applied.
                        ProcessObjectChanges(.ObjectChangeList, MFTIsWebProduct, ServiceItem.ComServerNameUpper, PermissionsFromPkg)
                    End If

                    ' A package with neither a schedule nor a rule set cannot produce a key
                    ' and is skipped after its object changes are applied.
                    If .ScheduleId = 0 AndAlso .RuleSetId = Guid.Empty Then
                        If cSPI.cMELRADEXLog.LogIsActive = True Then
                            cSPI.cMELRADEXLog.InsertMsg(String.Format("Skipping ScheduleId=0, RuleSetId=Guid.Empty for JobId={0}", .JobId.ToString))
                        End If
                        Continue For
                    End If

                    ' A negative ScheduleId is a stand-alone job. These are shown only when
                    ' the scheduler's computer config has AglFlag_PollStandAloneJobs.
                    If .ScheduleId < 0 AndAlso (ServiceItem.ComputerConfig.ServiceConfigsFlags And
                        Server_ServiceConfigsFlags.IncludeStandAloneJobs) = 0 Then

                        If cSPI.cMELRADEXLog.LogIsActive = True Then
                            cSPI.cMELRADEXLog.InsertMsg(String.Format("Skipping stand-alone job for ScheduleId={0:n0}", .ScheduleId))
                        End If

                        Continue For
                    End If

                    ' ajjust all date times by Time difference sent by Server
                    If .JobStatus IsNot Nothing Then
                        With .JobStatus
                            ' DO NOT adjust time for Completed Time, if the Latest status is for a crashed running, or not run since Start. 
                            If (StatusPackage.Flags And StatusPackage.StatusPackagesFlags.RunningNotCompleted) <> 0 Then

                                ' do NOT translate to UTC.
                                If cSPI.ProductCategory <> MELRADEXBase.ProductCategories.WebUI Then
                                    ' For a run that never completed, the completed time is
                                    ' cleared, except for the WebUI category. The shift below
                                    ' then leaves it at DBDateZero.
                                    .JobCompletedTime = MELRADEXBase.DBDateZero
                                End If
                            End If

                            ' The zero date is never shifted, so "not set" stays recognisable.
                            ' The package's own JobStatus is changed in place.
                            If .JobCompletedTime <> MELRADEXBase.DBDateZero Then
                                .JobCompletedTime -= ServerTimeDiff
                            End If

                            If .JobStartTime <> MELRADEXBase.DBDateZero Then
                                .JobStartTime -= ServerTimeDiff
                            End If
                        End With
                    End If


                    SyncLock JobStatusItems

                        Dim JobStatusItem As JobStatusItem = Nothing
                        Dim Key As String
                        ' Groups and jobs use different key builders, so a group and a job
                        ' with the same ids never collide.
                        If (.Flags And StatusPackage.StatusPackagesFlags.IsGroup) <> 0 Then
                            Key = JobStatusItem.CreateGroupKey(.DBGuid, .ScheduleId, .JobId)
                        Else
                            Key = JobStatusItem.CreateJobKey(.ScheduleId, .DBGuid, .RuleSetId)
                        End If

                        Dim IsNewItem As Boolean = False
                        ' Items are created only from packages that carry a JobName. Existing
                        ' items are updated even when the name is missing.
                        If m_JobStatusByKey.TryGetValue(Key, JobStatusItem) = False Then

                            ' if this is a new Job Item, and we have no name we can not add it.
                            ' total SUblock for readability only
                            If .JobStatus Is Nothing OrElse Len(.JobStatus.JobName) = 0 Then
                                If cSPI.cMELRADEXLog.LogIsActive Then
                                    cSPI.cMELRADEXLog.InsertMsg(String.Format("Ignoring status missing JobName for Key={0}", Key))
                                End If

                                ' skip to next status item, There are no updates for webUI yet.
                                Continue For
                            End If

                            ' an new item. Create necessary children
                            If .DBConnectInfo Is Nothing Then
                                ' Filling in an empty DBConnectInfo makes the config fields
                                ' below become empty strings. It also gives the new item an
                                ' empty permission dictionary instead of Nothing.
                                .DBConnectInfo = New DBConnectInfo
                                .DBConnectInfo.DBGuid = .DBGuid
                            End If

                            ' An empty RelationStatistics sets the item's step counters to
                            ' zero instead of leaving them unset.
                            If .RelationStatistics Is Nothing Then
                                .RelationStatistics = New JobStatistics
                            End If

                            ' it is now the Job Status Item
                            JobStatusItem = New JobStatusItem
                            IsNewItem = True ' this Status Package has the 1st Queue event for this Job,

                            JobStatusItem.DBGuid = .DBGuid
                            JobStatusItem.ScheduleId = .ScheduleId
                            JobStatusItem.JobKey = .JobKey
                            ' IsMFT is set only when the item is created. Later packages from
                            ' another product do not change it.
                            JobStatusItem.IsMFT = MFTIsWebProduct ' .DBConnectInfo.IsMFT

                        End If

                        ' These are copied on every package. IsGroup below is only ever set to
                        ' True, never cleared.
                        JobStatusItem.RuleSetId = .RuleSetId
                        JobStatusItem.JobId = .JobId

                        ' set UI Content
                        ' Job it is a Group Status Status or Relation_L Status
                        If (.Flags And StatusPackage.StatusPackagesFlags.IsGroup) <> 0 Then
                            JobStatusItem.IsGroup = True
                        End If

                        JobStatusItem.ProductId = ServiceItem.ParentClass.clsValriRia.ProductId

                        JobStatusItem.ComServiceId = ServiceItem.ComServerGuid

                        ' An endpoint item is not added to the scheduler list for its own
                        ' publisher. SureSync busy handling below also skips it.
                        JobStatusItem.IsSyncEndpoint = (.Flags And StatusPackage.StatusPackagesFlags.SourceXXX) <> 0 ' use as Destination

                        JobStatusItem.IsSQLProtect = (.Flags And StatusPackage.StatusPackagesFlags.SQLProtectOption) <> 0

                        If .PublisherType = MELRADEXBase.MELRADEXProgramIds.melradexMELRADEX Then
                            ' If SQL item or LOG Item is prompting for a Stop Code for a running status, instantly display a Start Stop Dialog
                            JobStatusItem.PromptForStartComment = (.Flags And StatusPackage.StatusPackagesFlags.PromptForStartComment) <> 0
                            JobStatusItem.PromptForStopComment = (.Flags And StatusPackage.StatusPackagesFlags.PromptForStopComment) <> 0

                            If JobStatusItem.PromptForStartComment = True Then

                                ' .JobStatus really should not be nothing, but can we add this when it is?
                                If .JobStatus IsNot Nothing Then
                                    JobStatusItem.PromptForStartMessage = .JobStatus.PromptForStartMessage
                                End If
                                If Len(JobStatusItem.PromptForStartMessage) = 0 Then
                                    JobStatusItem.PromptForStartMessage = "Enter an authorization code to start this job. "
                                End If
                            Else
                                JobStatusItem.PromptForStartMessage = ""
                            End If

                            If JobStatusItem.PromptForStopComment = True Then

                                If .JobStatus IsNot Nothing Then
                                    JobStatusItem.PromptForStopMessage = .JobStatus.PromptForStopMessage
                                End If
                                If Len(JobStatusItem.PromptForStopMessage) = 0 Then
                                    JobStatusItem.PromptForStopMessage = "Enter an authorization code to stop this job. "
                                End If
                            Else
                                JobStatusItem.PromptForStopMessage = ""
                            End If
                        End If

                        ' note who the publisher of this status item is.
                        ' schedulers, destinatuion and group status items can have 
                        ' multiple publishers. Sources can have only 1 publisher.
                        If (Len(.PublisherMachine) > 0 AndAlso Not JobStatusItem.IsSyncEndpoint) OrElse
                            .PublisherType <> MELRADEXBase.MELRADEXProgramIds.melradexMELRADEXBatch Then

                            ' Publisher names are upper-cased before use, so the same machine
                            ' reported in different case is listed once.
                            .PublisherMachine = .PublisherMachine.ToUpperInvariant
                            If JobStatusItem.SchedulerList.ContainsKey(.PublisherMachine) = False Then
                                JobStatusItem.SchedulerList.Add(.PublisherMachine, ServiceItem.ComServerGuid)
                                JobStatusItem.SchedulerListChanged()
                            End If
                        End If

                        If .PublisherType = MELRADEXBase.MELRADEXProgramIds.melradexMELRADEX Then
                            ' only update main Job Status here because group status IGNOreellaneous or L are sent by
                            ' source which should also be sending a main job status There is 1 exception:
                            ' when aping source, ScanStartDetect sends a JobL status only. 
                            If .JobStatisticsL IsNot Nothing Then
                                ' Alert totals come from L statistics when present, otherwise
                                ' from job statistics. When neither is present, an empty
                                ' JobStatistics is created, so the counters below become 0.
                                JobStatusItem.SchedTotalAlerts = .JobStatisticsL.TotalUnresolvedAlerts

                            ElseIf .JobStatistics IsNot Nothing Then
                                JobStatusItem.SchedTotalAlerts = .JobStatistics.TotalAlerts

                            Else
                                .JobStatistics = New JobStatistics
                            End If

                            ' we do not update Status for the statud, but only for the bits of status
                            ' that we create here.
                            If .JobStatus IsNot Nothing AndAlso JobStatusItem.IsSyncEndpoint = False Then

                                ' For a busy SureSync job, only insert the new item or raise
                                ' its change. Messages, statistics, status lines and parent
                                ' groups are not updated until the job is no longer busy.
                                If MELRADEXEnums.JobObjectStatusIsBusy(.JobStatus.Status) = True Then

                                    If IsNewItem = True Then
                                        InsertNewStatusRow(Key, JobStatusItem)
                                    Else

                                        If JobStatusItem.HasChanges = True Then

                                            If cSPI.cMELRADEXLog.LogIsActive Then
                                                cSPI.cMELRADEXLog.InsertMsg("Updated from Scheduler: " & JobStatusItem.ToString)
                                            End If
                                            JobStatusItem.HasChanges = False
                                            RaiseEvent StatusItemChanged(JobStatusItem)
                                        Else
                                            If cSPI.cMELRADEXLog.LogIsActive Then
                                                cSPI.cMELRADEXLog.InsertMsg(String.Format("No change to status for EntKey={0}", JobStatusItem.EntKey))
                                            End If
                                        End If
                                    End If
                                    ' skip to next status item if no status or if timers are not idle
                                    Continue For

                                End If
                            End If
                        End If

                        ' Example: Messages "Copying" with ScanSubFolder "D:\data" gives
                        ' "Copying", a line break, then "Scanning: D:\data".
                        If Len(.Messages) = 0 Then

                            If Len(.ScanSubFolder) > 0 Then
                                JobStatusItem.StatusLine1 = String.Format("Scanning: {0}", .ScanSubFolder)
                            Else
                                JobStatusItem.StatusLine1 = ""
                            End If
                        Else
                            JobStatusItem.StatusLine1 = .Messages
                            If Len(.ScanSubFolder) > 0 Then
                                JobStatusItem.StatusLine1 &= vbCrLf & String.Format("Scanning: {0}", .ScanSubFolder)
                            End If
                        End If

                        ' update config for web UI
                        If .DBConnectInfo IsNot Nothing Then
                            With .DBConnectInfo
                                ' for Now don't update if null coming from Master DB
                                JobStatusItem.JetPath = If(.JetPath Is Nothing, "", .JetPath)
                                JobStatusItem.Register1 = If(.Register1 Is Nothing, "", .Register1)
                                JobStatusItem.Register2 = If(.Register2 Is Nothing, "", .Register2)
                                JobStatusItem.SQLDBName = If(.SQLDBName Is Nothing, "", .SQLDBName)
                                JobStatusItem.SQLFailServer = If(.SQLFailServer Is Nothing, "", .SQLFailServer)
                                JobStatusItem.SQLServerName = If(.SQLServerName Is Nothing, "", .SQLServerName)


                                ' update permission in JobStatusItem is there really IS a change
                                ' also set permission to nothing if no new permissions this time.
                                ' For Now, we UpdateItem, but permissions never get removed.
                                If PermissionsFromPkg IsNot Nothing Then
                                    ' The package's dictionary replaces the old one as a
                                    ' whole. A package without permissions keeps the
                                    ' permissions already held.
                                    JobStatusItem.GroupPermissions = PermissionsFromPkg

                                ElseIf JobStatusItem.GroupPermissions Is Nothing Then
                                    ' if this is a new JobStatusItem without any permissions in this
                                    ' package, clear out permission dictionary. We must NOT keep them
                                    ' as nothing delete perimssions wuth Status Text is the same as deleteing them

                                    ' Current Status no longer supports permission updates. 

                                    ' make a blank permission dictionary 
                                    JobStatusItem.GroupPermissions = New Dictionary(Of String, PermissionGrantedFlags)
                                End If
                            End With
                        End If

                        If .JobStatus IsNot Nothing Then

                            With .JobStatus
                                JobStatusItem.StepNum = .CurStep
                                JobStatusItem.ExecId = .ExecId
                                ' for now MFTExecId should be set to 0 for SureSync jobs, but if it is not, override it here.
                                If .MFTExecId <> 0 Then
                                    ' A nonzero MFTExecId always wins over ExecId.
                                    JobStatusItem.ExecId = .MFTExecId
                                End If

                                JobStatusItem.DesktopFolderId = .FolderId
                                JobStatusItem.DesktopFolderIdGuid = .DesktopFolderId
                                JobStatusItem.DesktopFolderName = .DesktopFolderName

                                JobStatusItem.JobCompletedTime = .JobCompletedTime
                                JobStatusItem.RootsStartTime = .RelationStartTime

                                ' note ScheduleName may be changed if user edits a schedule named multiple tiimes
                                ' For the past, the UI did not handle the old data, but now we handle the key of the tree hrerachy
                                ' correctly.
                                JobStatusItem.ScheduleName = .JobName
                                JobStatusItem.JobStartTime = .JobStartTime
                                JobStatusItem.JobType = .JobType
                                JobStatusItem.NextExecution = .NextExecution
                                JobStatusItem.NumSteps = .NumSteps
                                JobStatusItem.RelationId = .RelationId ' relation Id
                                JobStatusItem.RelationName = .RelationName ' relation Name
                                JobStatusItem.RuleSetSeq = .RuleSetSeq
                                JobStatusItem.ScheduleId = .ScheduleId
                                JobStatusItem.ServerName = .ServerName

                                ' PreferredSchedulerName is in status beta 4 in constant update
                                If StatusPackage.PublisherType = MELRADEXBase.MELRADEXProgramIds.melradexMELRADEX Then
                                    JobStatusItem.PreferredSchedulerName = .PreferredSchedulerName
                                End If

                                ' A group counts as having its own schedule only when a
                                ' relation start time was reported.
                                JobStatusItem.HasGroupSchedule = JobStatusItem.IsGroup AndAlso
                                        .RelationStartTime <> MELRADEXBase.DBDateZero

                                ' update job status in the item, but compare for end here, so we start Queued timer again
                                JobStatusItem.JobStatus = .Status

                            End With
                        End If

                        ' set up step letters here
                        JobStatusItem.StatusLine2 = ""

                        ' Status lines are built only for non-MFT items. MFT items keep
                        ' StatusLine2 empty.
                        If JobStatusItem.IsMFT = False Then
                            ' We never want the case where Active = 0 and 
                            ' Queued nonzero because web UI users will
                            ' think the sync is finished when it is actually still running. 
                            ' Almost all other situations
                            ' are acceptable and not too difficult for the UI to explain.

                            Select Case JobStatusItem.JobStatus
                                Case JobObjectStatus.Queued
                                    JobStatusItem.StatusLine2 = "" ' no schedule or duration for queued job
                                Case JobObjectStatus.Active
                                    Dim StatusLine2 As String = String.Format("Waiting for the next scheduled start time of {0:f}", JobStatusItem.NextExecution)
                                    ' Times here were shifted by ServerTimeDiff and are
                                    ' converted with ToLocalTime for display.
                                    If JobStatusItem.JobStartTime > MELRADEXBase.DBDateZero Then
                                        StatusLine2 &= Environment.NewLine &
                                            String.Format("Last Started: {0:g}", JobStatusItem.JobStartTime.ToLocalTime)
                                    End If
                                    ' A duration is shown only when the completion is not
                                    ' earlier than the start. A completion from a previous
                                    ' run, before the current start, would give a negative
                                    ' value. Example: 10:00 to 10:05 gives 5 minutes.
                                    If JobStatusItem.JobCompletedTime > MELRADEXBase.DBDateZero AndAlso
                                        JobStatusItem.JobStartTime <= JobStatusItem.JobCompletedTime Then
                                        StatusLine2 &= Environment.NewLine &
                                            String.Format("Last Completed: {0:g}, Duration: {1}",
                                                JobStatusItem.JobCompletedTime.ToLocalTime, MELRADEXBase.TimeSpanDisplayShort(JobStatusItem.JobCompletedTime - JobStatusItem.JobStartTime))
                                    End If

                                    JobStatusItem.StatusLine2 = StatusLine2

                                Case JobObjectStatus.Completed
                                    ' Add Next Run date to completed status as well
                                    ' Also add time last started
                                    Dim StatusLine2 As String = JobStatusItem.JobStatusDisplay
                                    If JobStatusItem.JobStartTime > MELRADEXBase.DBDateZero Then
                                        StatusLine2 &= Environment.NewLine &
                                            String.Format("Last Started: {0:g}", JobStatusItem.JobStartTime.ToLocalTime)
                                    End If
                                    If JobStatusItem.JobCompletedTime > MELRADEXBase.DBDateZero AndAlso
                                        JobStatusItem.JobStartTime <= JobStatusItem.JobCompletedTime Then
                                        StatusLine2 &= Environment.NewLine &
                                            String.Format("Last Completed: {0:g}, Duration: {1}",
                                                JobStatusItem.JobCompletedTime.ToLocalTime, MELRADEXBase.TimeSpanDisplayShort(JobStatusItem.JobCompletedTime - JobStatusItem.JobStartTime))
                                    End If

                                    JobStatusItem.StatusLine2 = StatusLine2

                                Case Else
                                    JobStatusItem.StatusLine2 = JobStatusItem.JobStatusDisplay
                            End Select

                        End If

                        ' Finished jobs show completed minus started; busy jobs show curTime
                        ' minus started; no start time gives zero. Example: a job that started
                        ' at 10:00 and is still busy at 10:03:20 shows 3 minutes 20 seconds.
                        With JobStatusItem
                            ' Get the basic elapsed time, but we can add to
                            ' this in the MFT case below.
                            .ElapsedTimeDisplay = If(MELRADEXEnums.JobObjectStatusIsBusy(.JobStatus) = False AndAlso .JobCompletedTime > MELRADEXBase.DBDateZero,
                                If(.JobStartTime > MELRADEXBase.DBDateZero,
                                    MELRADEXBase.RoundSeconds(elapsed:=.JobCompletedTime - .JobStartTime, SecsToRound:=1).ToString, TimeSpan.Zero.ToString),
                                    If(.JobStartTime > MELRADEXBase.DBDateZero,
                                        MELRADEXBase.RoundSeconds(elapsed:=curTime - .JobStartTime, SecsToRound:=1).ToString, TimeSpan.Zero.ToString))
                        End With

                        ' set up JobStatistics here.
                        ' If job stats come in the package, we will copy them to status Item (job).
                        ' if relation stat come in package, we will look up relation status item nad update it (child)
                        If .JobStatistics IsNot Nothing Then
                            ' pick up only the Job Stat data we put on status item (job)
                            JobStatusItem.BytesCopied = .JobStatistics.BytesCopied + .JobStatistics.ActiveBytesCopied
                            JobStatusItem.BytesTransmitted = .JobStatistics.BytesTransmitted + .JobStatistics.ActiveBytesTransmitted
                            JobStatusItem.FoldersScanned = .JobStatistics.FoldersScanned
                            JobStatusItem.ItemsAdded = .JobStatistics.FilesAdded + .JobStatistics.FoldersAdded
                            JobStatusItem.ItemsAltered = .JobStatistics.FilesAltered + .JobStatistics.FoldersAltered
                            JobStatusItem.ItemsDeleted = .JobStatistics.FilesDeleted + .JobStatistics.FoldersDeleted
                            JobStatusItem.ItemsReplaced = .JobStatistics.FilesReplaced
                            JobStatusItem.ItemsScanned = .JobStatistics.FilesScanned + .JobStatistics.FoldersScanned
                            JobStatusItem.NumJrnlEvents = .JobStatistics.JournalItemsProcessed
                            JobStatusItem.NumJrnlSkipped = .JobStatistics.JournalItemsSkipped
                            JobStatusItem.NumActiveTasks = .JobStatistics.NumActiveTasks
                            JobStatusItem.NumAlerts = .JobStatistics.NumAlerts
                            JobStatusItem.NumExceptions = .JobStatistics.NumExceptions
                            JobStatusItem.NumLocks = .JobStatistics.NumLocks
                            JobStatusItem.NumResolvedAlerts = .JobStatistics.NumResolvedAlerts
                            JobStatusItem.NumErrors = .JobStatistics.NumWarnings
                            JobStatusItem.NumQueuedTasks = .JobStatistics.NumQueuedTasks
                            JobStatusItem.QueuedFolderItems = .JobStatistics.QueuedFolderItems
                            JobStatusItem.QueuedFolderScans = .JobStatistics.QueuedFolderScans
                            JobStatusItem.QueuedJrnlEvents = .JobStatistics.QueuedJrnlEvents
                            ' Add "Schedule only" HIgh Watermark, added in MFT Beta 3
                            JobStatusItem.TotalAlerts = JobStatusItem.SchedTotalAlerts + .JobStatistics.NumAlerts
                            ' JobStatisticsL is applied after this block, so when a package
                            ' carries both, the L values replace these fields.
                            JobStatusItem.QueuedRetries = .JobStatistics.NumQueuedForRetry
                        End If

                        If .JobStatisticsL IsNot Nothing Then
                            ' Pick up only the Job Stat data we put on status item (job)
                            JobStatusItem.BytesCopied = .JobStatisticsL.BytesCopied + .JobStatisticsL.ActiveBytesCopied
                            ' Example: 3 queued copies, 1 delete and 2 alters give
                            ' QueuedActions 6, with the three counts shown in the tooltip.
                            JobStatusItem.ItemsAdded = .JobStatisticsL.ItemsAdded
                            JobStatusItem.ItemsAltered = .JobStatisticsL.ItemsAltered
                            JobStatusItem.ItemsDeleted = .JobStatisticsL.ItemsDeleted
                            JobStatusItem.ItemsReplaced = .JobStatisticsL.ItemsReplaced
                            JobStatusItem.ItemsScanned = .JobStatisticsL.ItemsScanned
                            JobStatusItem.NumActiveTasks = .JobStatisticsL.NumActiveActions
                            JobStatusItem.NumAlerts = .JobStatisticsL.NumUnresolvedAlerts
                            JobStatusItem.NumErrors = .JobStatisticsL.NumWarnings
                            JobStatusItem.NumExceptions = .JobStatisticsL.NumExceptions
                            JobStatusItem.NumJrnlEvents = .JobStatisticsL.JournalItemsProcessed
                            JobStatusItem.NumJrnlSkipped = .JobStatisticsL.JournalItemsSkipped
                            JobStatusItem.NumLocks = .JobStatisticsL.NumLocks
                            JobStatusItem.NumResolvedAlerts = .JobStatisticsL.NumResolvedAlerts
                            JobStatusItem.QueuedFolderItems = 0
                            JobStatusItem.QueuedJrnlEvents = 0
                            JobStatusItem.TotalAlerts = .JobStatisticsL.TotalUnresolvedAlerts

                            ' MFT current Total Alerts that need to be resolved
                            ' = Unresolved Alerts in Schedule Only
                            '+ Unresolved Alerts in Current Status Package (Sched Only + current relations)
                            ' Add all Status to the Job, not the Relation -- 
                            ' with relation data is binding to each Relation Status Branch Node (it displays on the collapsed parent branch node)
                            ' SO WE ALSO WANT TO TOTAL ALL RELATION DATA FOR ALL SOURCES.
                            JobStatusItem.BytesTransmitted = .JobStatisticsL.BytesTransmitted + .JobStatisticsL.ActiveBytesTransmitted
                            JobStatusItem.FileStateCompares = .JobStatisticsL.FileStateCompares
                            JobStatusItem.FoldersScanned = .JobStatisticsL.FoldersScanned
                            JobStatusItem.NumActiveFileStateScans = .JobStatisticsL.NumActiveFileStateScans
                            JobStatusItem.NumActiveFolderScans = .JobStatisticsL.NumActiveFolderScans
                            JobStatusItem.NumQueuedInDBToolTip = String.Format("Queued {0:n0} Copies, {1:n0} Deletes, {2:n0} Alters", .JobStatisticsL.QueuedCopies, .JobStatisticsL.QueuedDeletes, .JobStatisticsL.QueuedAlters)
                            JobStatusItem.QueuedActions = .JobStatisticsL.QueuedCopies + .JobStatisticsL.QueuedDeletes + .JobStatisticsL.QueuedAlters
                            JobStatusItem.QueuedDestBytes = .JobStatisticsL.QueuedDestBytes
                            JobStatusItem.QueuedFileStateScans = .JobStatisticsL.QueuedFileStateScans
                            JobStatusItem.QueuedFolderScans = .JobStatisticsL.QueuedFolderScans
                            JobStatusItem.QueuedRetries = .JobStatisticsL.QueuedRetries

                            If JobStatusItem.NumActiveScans = 0 Then
                                JobStatusItem.NumActiveScansToolTip = Nothing
                            Else
                                JobStatusItem.NumActiveScansToolTip = String.Format("{0:n0} Active Folder Scans, {1:n0} Active State Scans",
                                                                                    .JobStatisticsL.NumActiveFolderScans, .JobStatisticsL.NumActiveFileStateScans)
                            End If
                        End If

                        If .RelationStatistics IsNot Nothing Then
                            ' Note no directionality to these stats.
                            ' ItemsChanged = Added + Altered + Replaced + Deleted
                            ' ItemsScanned = Dir + Files
                            ' Pick up only the Relation Stat data we put on status item (relation)
                            JobStatusItem.BytesCopiedStep = .RelationStatistics.BytesCopied
                            JobStatusItem.ItemsAddedStep = .RelationStatistics.FilesAdded + .RelationStatistics.FoldersAdded
                            JobStatusItem.ItemsAlteredStep = .RelationStatistics.FilesAltered + .RelationStatistics.FoldersAltered
                            JobStatusItem.ItemsDeletedStep = .RelationStatistics.FilesDeleted + .RelationStatistics.FoldersDeleted
                            JobStatusItem.ItemsReplacedStep = .RelationStatistics.FilesReplaced
                            JobStatusItem.ItemsScannedStep = .RelationStatistics.FilesScanned + .RelationStatistics.FoldersScanned
                        End If

                        ' end if a source send all parent groups
                        ' do not need to decode the message, we can get almost all the data directly
                        If MFTIsWebProduct = False AndAlso .JobStatus IsNot Nothing Then

                            ' Parent groups come only from non-MFT packages. MFT groups arrive
                            ' through group object changes instead.
                            Dim JS As JobStatus = .JobStatus
                            Dim ParentGroupId As Integer = -1

                            If JS.ParentFolderIds IsNot Nothing Then

                                ' this is in revserse order
                                For CIndex As Integer = JS.ParentFolderIds.Count - 1 To 0 Step -1

                                    ' Add, but check existing so we don;t kill time settings which could be updated in another thread
                                    AddSureSyncGroup(JS.DBGuid, JS.ParentFolderIds(CIndex), ParentGroupId, JS.ParentFolderNames(CIndex),
                                                  .PublisherMachine, (.Flags And StatusPackage.StatusPackagesFlags.SourceXXX) <> 0, .PublisherType, ServiceItem.ComServerGuid, JS.Status, JS.ServerName, JobStatusItem.GroupPermissions)
                                    ' ParentFolderIds is walked from last to first, so the top
                                    ' group is created first with parent -1, and each later
                                    ' folder gets the one before it as parent. Example:
                                    ' ParentFolderIds [7, 3] creates 3, then 7 under 3, then
                                    ' the job's own folder under 7.
                                    ParentGroupId = JS.ParentFolderIds(CIndex)
                                Next

                            End If

                            ' add thes job itself
                            AddSureSyncGroup(JS.DBGuid, JS.FolderId, ParentGroupId, JS.DesktopFolderName,
                                              .PublisherMachine, (.Flags And StatusPackage.StatusPackagesFlags.SourceXXX) <> 0, .PublisherType, ServiceItem.ComServerGuid, JS.Status, JS.ServerName, JobStatusItem.GroupPermissions)
                        End If

                        ' A new item goes through InsertNewStatusRow and the waiting list. An
                        ' existing item only raises StatusItemChanged when something changed.
                        If IsNewItem Then
                            InsertNewStatusRow(Key, JobStatusItem)
                        Else
                            If JobStatusItem.HasChanges = True Then
                                If cSPI.cMELRADEXLog.LogIsActive Then
                                    cSPI.cMELRADEXLog.InsertMsg("Updated: " & JobStatusItem.ToString)
                                End If
                                ' HasChanges is cleared before the event is raised, so changes
                                ' made by handlers count toward the next package.
                                JobStatusItem.HasChanges = False
                                RaiseEvent StatusItemChanged(JobStatusItem)
                            Else

                                If cSPI.cMELRADEXLog.LogIsActive Then
                                    cSPI.cMELRADEXLog.InsertMsg(String.Format("No change to status for EntKey={0}", JobStatusItem.EntKey))
                                End If
                            End If
                        End If
                    End SyncLock
                End With
            Next

        Catch ex As Exception
            SPI_AssertNotify(ex)
        Finally
            cSPI.MELRADEXExit(EntryId)
        End Try

    End Sub

    ''' <summary>
    ''' Notify binding clients that the collection has changed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub JobStatusRootTreeItems_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles JobStatusRootTreeItems.CollectionChanged

        RaiseEvent StatusListChanged(JobStatusRootTreeItems, e)

    End Sub

    ''' <summary>
    ''' Return true, if a Group was deleted (do not rumove from Tree DataContext)
    ''' </summary>
    ''' <param name="ObjectChangeList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ProcessObjectChanges(ObjectChangeList As List(Of ObjectChange), IsMFTPkg As Boolean, Publisher As String,
                                          PermissionsFromPkg As Dictionary(Of String, PermissionGrantedFlags)) As Boolean

        Dim EntryId As Integer
        Try
            EntryId = cSPI.MELRADEXEnter("StatusMon." & System.Reflection.MethodInfo.GetCurrentMethod.Name, MELRADEXBase.EnterExitTraceLevels.Detailed)

            ' The function returns the result of the last group change processed, or True
            ' after any item delete.
            ProcessObjectChanges = False

            ' do not process the same group twice
            Dim ProcessedGroups As New List(Of Guid)

            For Each ObjectChange As ObjectChange In ObjectChangeList

                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg("Processing: " & ObjectChange.ToString)
                End If

                ' Only deleted groups are recorded. Further changes for a deleted group in the
                ' same list are dropped by setting JobGroup to Nothing on the change itself.
                If ObjectChange.JobGroup IsNot Nothing Then

                    ' no need to process the same group twice in the same status package
                    If ProcessedGroups.Contains(ObjectChange.JobGroup.GroupIdGuid) Then
                        ObjectChange.JobGroup = Nothing
                    Else
                        If (ObjectChange.JobGroup.Flags And JobGroupStatus.CmdGroupStatusFlags.Deleted) <> 0 Then
                            ProcessedGroups.Add(ObjectChange.JobGroup.GroupIdGuid)
                        End If

                        ' pick up the scheduler name from the Object Change if not given (Web stand-alone has this issue)
                        If Len(ObjectChange.JobGroup.SchedulerName) = 0 Then
                            ' A group change with no scheduler name takes the publishing
                            ' service's upper-case server name.
                            ObjectChange.JobGroup.SchedulerName = Publisher
                        End If

                        ProcessObjectChanges = ProcessGroupChange(ObjectChange.JobGroup, IsMFTPkg, PermissionsFromPkg)
                    End If
                End If

                If ObjectChange.PropertyType = MELRADEXEnums.PropertyPageTypes.Sync_Descriptor OrElse
                    ObjectChange.PropertyType = MELRADEXEnums.PropertyPageTypes.Sync_CommonJob OrElse
                    ObjectChange.PropertyType = MELRADEXEnums.PropertyPageTypes.Queue_Status OrElse
                    ObjectChange.PropertyType = MELRADEXEnums.PropertyPageTypes.Agt_Folder Then

                    Dim Key As String = ""
                    ' Folder changes are keyed as groups and the other page types as jobs. The
                    ' job key uses the same negative-RelationId rule as the status-package
                    ' path.
                    If ObjectChange.PropertyType = MELRADEXEnums.PropertyPageTypes.Agt_Folder Then
                        Key = JobStatusItem.CreateGroupKey(Guid.Empty, ObjectChange.FolderId, ObjectChange.DBGuid)
                    Else
                        Dim ScheduleId As Integer = ObjectChange.ScheduleId
                        If ObjectChange.ScheduleId = 0 AndAlso ObjectChange.RuleSetId = Guid.Empty Then
                            ScheduleId = -ObjectChange.RelationId
                        End If
                        Key = JobStatusItem.CreateJobKey(ScheduleId, ObjectChange.DBGuid, ObjectChange.RuleSetId)
                    End If

                    ' should we remove the item?
                    If (ObjectChange.Flags And ObjectChange.ObjectChangeFlags.Deleted) <> 0 Then
                        RemoveStatusItem(Key)
                        ProcessObjectChanges = True
                    Else
                        ' ignore updates unless current items are updated.
                        ProcessObjectChange(Key, ObjectChange)

                        ' AndAlso binds tighter than OrElse, so this reads: no rule set, and
                        ' either a status other than Queued and Sleeping, or an MFT publisher.
                        If ObjectChange.RuleSetId = Guid.Empty AndAlso
                            (ObjectChange.NewStatus <> JobObjectStatus.Queued AndAlso
                             ObjectChange.NewStatus <> JobObjectStatus.Sleeping OrElse
                             ObjectChange.PublisherType = MELRADEXBase.MELRADEXProgramIds.melradexMFT) Then
                            ' The ids are copied into locals before being captured, so the
                            ' queued poll uses the values from this moment.
                            Dim ChangeScheduleId As Integer = ObjectChange.ScheduleId
                            Dim ChangeRelationId As Integer = ObjectChange.RelationId
                            Task.Factory.StartNew(Sub()

                                                      AskSchedulersForJobsStatus(True, ChangeScheduleId, ChangeRelationId)
                                                  End Sub
                                                 )

                        End If

                    End If
                End If
            Next

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EntryId)
        End Try

    End Function

    Private Function ProcessGroupChange(GroupStatus As JobGroupStatus, IsMFTPkg As Boolean, PermissionsFromPkg As Dictionary(Of String, PermissionGrantedFlags)) As Boolean

        Dim EntryId As Integer
        ProcessGroupChange = False

        Try
            EntryId = cSPI.MELRADEXEnter("StatusMon." & System.Reflection.MethodInfo.GetCurrentMethod.Name, MELRADEXBase.EnterExitTraceLevels.Detailed)

            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(GroupStatus.ToString)
            End If

            Dim JobStatusItem As JobStatusItem = Nothing
            ' A delete for a group that is not known returns True at once and changes nothing.
            Dim Key As String = JobStatusItem.CreateGroupKey(GroupStatus.DBGuid, GroupStatus.GroupId, GroupStatus.GroupIdGuid)
            Dim IsNewItem As Boolean = False
            If m_JobStatusByKey.TryGetValue(Key, JobStatusItem) = False Then

                If (GroupStatus.Flags And JobGroupStatus.CmdGroupStatusFlags.Deleted) <> 0 Then
                    ' do nothning, but we want to process it ...
                    ' if client just connected we need to process deleted as well in our list.
                    Return True

                End If

                JobStatusItem = New JobStatusItem
                With JobStatusItem
                    .DBGuid = GroupStatus.DBGuid
                    .DesktopFolderId = GroupStatus.ParentGroupId
                    .DesktopFolderIdGuid = GroupStatus.ParentGroupIdGuid
                    .HasGroupSchedule = (GroupStatus.Flags And JobGroupStatus.CmdGroupStatusFlags.HasGroupSchedule) <> 0
                    .IsGroup = True
                    .IsMFT = IsMFTPkg
                    .JobType = MELRADEXEnums.SyncObjectTypes.GroupL
                    ' A group's own ids go into RuleSetId and ScheduleId, and its parent's ids
                    ' into DesktopFolderId and DesktopFolderIdGuid. The tree search matches on
                    ' these fields.
                    .RuleSetId = GroupStatus.GroupIdGuid
                    .ScheduleId = GroupStatus.GroupId
                    .ServerName = GroupStatus.SchedulerName
                End With
                IsNewItem = True

            ElseIf (GroupStatus.Flags And JobGroupStatus.CmdGroupStatusFlags.Deleted) <> 0 Then
                DeleteJobGroup(Key, JobStatusItem)
                Return True
            End If

            With JobStatusItem
                .DesktopFolderName = GroupStatus.GroupName
                .ScheduleName = .DesktopFolderName
                .JobStatus = GroupStatus.ObjectStatus
                .ServerName = GroupStatus.SchedulerName
                If PermissionsFromPkg IsNot Nothing Then
                    .GroupPermissions = PermissionsFromPkg
                ElseIf .GroupPermissions Is Nothing Then
                    ' if this is a new JobStatusItem without any permissions in this
                    ' package, clear out permission dictionary.
                    .GroupPermissions = New Dictionary(Of String, PermissionGrantedFlags)
                End If
            End With

            ' For an existing group, name, status and permissions were updated in place above.
            ' The group is only moved when its parent ids no longer match.
            If IsNewItem = False Then
                ' if parent has long as Parent folder, USE it
                If (JobStatusItem.ParentNode Is Nothing AndAlso GroupStatus.ParentGroupId = 0 AndAlso
                        GroupStatus.ParentGroupIdGuid = Guid.Empty) OrElse
                        (JobStatusItem.ParentNode IsNot Nothing AndAlso
                         GroupStatus.ParentGroupId = JobStatusItem.ParentNode.DesktopFolderId AndAlso
                         GroupStatus.ParentGroupIdGuid = JobStatusItem.ParentNode.DesktopFolderIdGuid) Then
                    ' The group stays where it is. It is at the root with no parent ids, or
                    ' its parent ids still match its ParentNode.
                    Return False ' note group already processed here.

                End If

                ' parent changed, remove from old and insert into correct location
                DeleteJobGroup(Key, JobStatusItem)
            End If

            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg("Adding JobStatusItem Group for Tree: " & Environment.NewLine &
                                JobStatusItem.ShortDisplay)
            End If
            ' A new group, or a moved one removed just above, is reinserted under the same key
            ' and placed through the waiting list.
            InsertNewStatusRow(Key, JobStatusItem)

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EntryId)
        End Try

    End Function

    ''' <summary>
    ''' Add or update a Group whose name we pick up in the sruesync job
    ''' but does not really exist in the cmd module. Since folde Id were not globally unique
    ''' in SureSync 6, this code could change the name of the sibling group if
    ''' Parent, FolderId changed. We eliminated that obssolete case by adding DBGuid in SureSync 8
    ''' but money talks
    ''' </summary>
    ''' <param name="DBGuid"></param>
    ''' <param name="FolderId"></param>
    ''' <param name="SchedName"></param>
    ''' <remarks></remarks>
    Private Sub AddSureSyncGroup(DBGuid As Guid, FolderId As Integer, ParentFolderId As Integer, FolderName As String, PublisherMachine As String, IsSyncEndpoint As Boolean,
        PublisherType As MELRADEXBase.MELRADEXProgramIds, ComServerGuid As Guid, JobStatus As JobObjectStatus, SchedulerName As String, GroupPermissions As Dictionary(Of String, PermissionGrantedFlags))

        Dim JobStatusItem As JobStatusItem = Nothing
        ' Keys for these groups always use Guid.Empty, so SureSync folder groups are told
        ' apart by DBGuid and FolderId alone.
        Dim Key As String = JobStatusItem.CreateGroupKey(DBGuid, FolderId, Guid.Empty)
        Dim IsNewItem As Boolean = False
        If m_JobStatusByKey.TryGetValue(Key, JobStatusItem) = False Then

            JobStatusItem = New JobStatusItem
            With JobStatusItem
                .DBGuid = DBGuid
                .DesktopFolderId = FolderId
                .DesktopFolderIdGuid = Guid.Empty
                .HasGroupSchedule = False
                .IsGroup = True
                .IsMFT = False
                .JobType = MELRADEXEnums.SyncObjectTypes.GroupL
                .RuleSetId = Guid.Empty
                .ScheduleId = FolderId
                .ServerName = SchedulerName
            End With
            IsNewItem = True
        End If

        ' Update other data
        Dim DoTreeUpdate As Boolean = False
        With JobStatusItem

            ' DoTreeUpdate only decides whether an update is logged. The item is updated
            ' either way.
            DoTreeUpdate = (.DesktopFolderName <> FolderName OrElse
              .JobStatus <> JobStatus)

            .DesktopFolderName = FolderName
            .ScheduleName = FolderName
            .JobStatus = JobStatus
            .GroupPermissions = GroupPermissions
            ' A ParentFolderId of -1 means a top group. A parent not yet known leaves
            ' ParentNode unchanged.
            If ParentFolderId <> -1 Then
                Dim ParentKey As String = JobStatusItem.CreateGroupKey(DBGuid, ParentFolderId, Guid.Empty)
                Dim ParentJobStatusItem As JobStatusItem = Nothing
                If m_JobStatusByKey.TryGetValue(ParentKey, ParentJobStatusItem) Then
                    ' Setting ParentNode on an existing group does not move it within the tree
                    ' collections.
                    If ParentJobStatusItem IsNot .ParentNode Then
                        .ParentNode = ParentJobStatusItem
                        DoTreeUpdate = True
                    End If
                End If
            End If

            ' Only non-endpoint publishers of type SureSync or SureSync batch add themselves
            ' as schedulers of the group.
            If Len(PublisherMachine) > 0 AndAlso IsSyncEndpoint = False Then

                ' add as Scheduler if source or destination publsher from SureSync 
                If PublisherType = MELRADEXBase.MELRADEXProgramIds.melradexMELRADEX OrElse
                    PublisherType = MELRADEXBase.MELRADEXProgramIds.melradexMELRADEXBatch Then

                    PublisherMachine = PublisherMachine.ToUpperInvariant
                    If .SchedulerList.ContainsKey(PublisherMachine) = False Then
                        .SchedulerList.Add(PublisherMachine, ComServerGuid)
                        .SchedulerListChanged()
                        DoTreeUpdate = True
                    End If
                End If
            End If
        End With

        If IsNewItem Then
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg("Adding JobStatusItem SureSync Group for Tree: " & Environment.NewLine &
                                       JobStatusItem.ShortDisplay)
            End If
            InsertNewStatusRow(Key, JobStatusItem)

        Else
            If DoTreeUpdate AndAlso cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg("Updated JobStatusItem SureSync Group for Tree: " & Environment.NewLine &
                                       JobStatusItem.ShortDisplay)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Full search of JobStatusRootTree to find item suitabnle for
    ''' adding a ProductId, JobStatuscommand Status
    ''' </summary>
    ''' <param name="DBGuid">Seacrch for Database in Job (probably not neede.)</param>
    ''' <param name="ParentGroupId">Looking for parent group with this folderid</param>
    ''' <param name="ParentGroupIdGuid">Looking for parent work with this guid, or guid.empty if ProductId name matches</param>
    ''' <param name="ListToSearch"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function FindParentWithChildrenToUpdate(DBGuid As Guid, ParentGroupId As Integer, ParentGroupIdGuid As Guid,
                                                    ListToSearch As ObservableCollection(Of JobStatusItem)) As JobStatusItem

        ' Each level is searched fully before any child list, so a match nearer the root wins.
        ' Only groups are searched and descended into.
        Dim Result As JobStatusItem = Nothing
        Dim GroupList As New List(Of JobStatusItem)

        For Each chk As JobStatusItem In ListToSearch

            If chk.IsGroup Then

                ' The parent is found by DesktopFolderId, RuleSetId and DBGuid together, so
                ' the same folder id in another database does not match.
                If chk.DesktopFolderId = ParentGroupId AndAlso
                        chk.RuleSetId = ParentGroupIdGuid AndAlso
                        chk.DBGuid = DBGuid Then
                    Result = chk
                    GoTo Done
                End If

                GroupList.Add(chk)
            End If
        Next

        For Each chk As JobStatusItem In GroupList
            Result = FindParentWithChildrenToUpdate(DBGuid, ParentGroupId, ParentGroupIdGuid, chk.Children)
            If Result IsNot Nothing Then
                GoTo Done ' no need to indent here
            End If
        Next

Done:
        Return Result

    End Function

    Private Sub DeleteJobGroup(GroupKey As String, JobStatusForGroup As JobStatusItem)

        Dim EntryId As Integer
        Try
            EntryId = cSPI.MELRADEXEnter("StatusMon." & System.Reflection.MethodInfo.GetCurrentMethod.Name, MELRADEXBase.EnterExitTraceLevels.Detailed)

            ' remove Job Status Group from list of Job Status Items
            m_JobStatusByKey.Remove(GroupKey)
            ' Only the group itself is taken out. It stays in the caller's hands for
            ' reinsertion, and its own Children are not touched.
            If JobStatusForGroup.ParentNode Is Nothing Then
                JobStatusRootTreeItems.Remove(JobStatusForGroup)
            Else
                JobStatusForGroup.ParentNode.Children.Remove(JobStatusForGroup)
                JobStatusForGroup.ParentNode.ChildrenListUpdated()
            End If
            JobGroupItems.Remove(JobStatusForGroup)

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EntryId)
        End Try

    End Sub

    ''' <summary>
    ''' Update the status error messages in the TaskBar. This dispatches to
    ''' the UI thread
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateOfflineList()

        Dim EntryId As Integer
        Dim worker As New StringBuilder

        Try
            EntryId = cSPI.MELRADEXEnter("StatusMon." & System.Reflection.MethodInfo.GetCurrentMethod.Name, MELRADEXBase.EnterExitTraceLevels.Detailed)

            ' stops anothe thredas building this list
            m_LockAskSched.WaitOne()

            ' Only items with a scheduler are listed.
            For Each offlineSched As ComServiceItem In m_OfflineSchedulerList
                With offlineSched
                    If (.HasScheduler) Then
                        ' this Js a Scheduler that is no longer managed
                        If offlineSched.ParentClass.clsValriRia.ProductCategory = MELRADEXBase.ProductCategories.MFT OrElse
                            offlineSched.ParentClass.clsValriRia.ProductCategory = MELRADEXBase.ProductCategories.Lite OrElse
                            offlineSched.ParentClass.clsValriRia.ProductCategory = MELRADEXBase.ProductCategories.Free Then
                            worker.Append("MFT Hub " & " " & .ComServerName & ", ")
                        ' A scheduler can be both connected and offline, for example after a
                        ' failed register. It is then labelled "Scheduler"; an unconnected one
                        ' is labelled "SureSync Agent".
                        ElseIf .StatusConnected = True Then
                            worker.Append("Scheduler " & .ComServerName & ", ")
                        Else
                            worker.Append("SureSync Agent " & .ComServerName & ", ")
                        End If
                    End If
                End With
            Next

            If worker.Length > 0 Then
                worker.Insert(0, "Offline: ")
                ' This cuts the trailing ", ". Example: "Offline: Scheduler SRV1, SureSync
                ' Agent SRV2".
                worker.Length -= 2
            End If

            ' An empty list sets an empty string, which clears an earlier offline message.
            StatusErrorMessages = worker.ToString

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
        Finally
            cSPI.MELRADEXExit(EntryId)
            m_LockAskSched.ReleaseMutex()
        End Try

    End Sub

#Region "IDisposeable Support"

    Private Sub m_Timer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles m_Timer.Elapsed
        ' Stop before queuing the poll, so a slow poll never overlaps the next tick. The
        ' poll's Finally starts the timer again, so the 3 minutes count from the end of each
        ' poll.
        m_Timer.Stop()
        Task.Factory.StartNew(Sub()

                                  AskSchedulersForJobsStatus(False)
                              End Sub)
    End Sub

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' disposedValue is set even when disposing is False, so a second call does nothing.
        If Not Me.disposedValue Then
            If disposing Then
                Dim EntryId As Integer
                Try
                    EntryId = cSPI.MELRADEXEnter("StatusMon.Dispose", MELRADEXBase.EnterExitTraceLevels.Detailed)

                    ' Each service set is disposed and the list cleared. The timer is not
                    ' stopped here.
                    For Each ServiceSet As ComServiceSet In ServiceSets
                        ServiceSet.Dispose()
                    Next
                    ServiceSets.Clear()

                Catch ex As Exception
                    SPI_AssertNotify(ex)
                Finally
                    cSPI.MELRADEXExit(EntryId)
                End Try

            End If

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Notify binding clients that the collection has changed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub JobGroupItems_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles JobGroupItems.CollectionChanged

        RaiseEvent StatusListChanged(JobGroupItems, e)

    End Sub

    Private Class StatusPackageWrapper
        Public ComServiceId As System.Guid
        Public Pkg As ZendaTec.StatusPackage
    End Class
End Class
