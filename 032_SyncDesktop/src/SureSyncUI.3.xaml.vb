#Region "Imports"

Imports System
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Threading
Imports System.Threading.Tasks
Imports System.IO
Imports System.ServiceProcess
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Data
Imports SPISqlLib.SPISqlDB
Imports SyncSQLDBLib
Imports SyncCommonLib.cSyncDBAccess
Imports SyncCommonLib.cSyncCommon
Imports SyncCommonLib
Imports ElvaVo.MELRADEXEnums
Imports LandaRia.cSPISharedShared
Imports LandaRia
Imports ZendaTec
Imports ValriRiaLib.cSyncServerConnection
Imports SPIComServiceSetLib
Imports QuaroTo
#End Region ' Imports

Namespace SyncDesktop
Partial Public Class SureSyncUI
	Inherits UserControl
	Implements INotifyPropertyChanged ' User Control Binding Implementation

#Region "Object Status Real-time Updates" ' --------------------------------------------------------------------------------

#Region "Object Status Real-time Updates - General"

   Private Sub StatusObjectChangeMain(ByVal ObjectChange As ObjectChange)
      Dim EnterExitFlowId As Int32
      '
      ' May occur on background thread - should be marshalled up to WPF dispatcher
      ' Warning 941 may occur during this method, acquire mutex/monitor lock when necessary
      '
      If (cSPI.MELRADEX_TerminateProgram) Then
         Return
      End If

      Try
         EnterExitFlowId = cSPI.MELRADEXEnter("SureSyncUI.ServiceSet_StatusObjectChange", MELRADEXBase.EnterExitTraceLevels.NonCriticalError)
         ' Every Return below passes through Finally, which releases this mutex and requests a
         ' command requery, even for changes that are ignored or handled early.
         m_StatusUpdateLock.WaitOne()

         '
         ' Due to threading issues with the service set object (where a props locking thread
         '  does the db update to the registered db, keep a check on the dbguid here so that we 
         '  don't propagate the status change to another database
         '
         If (ObjectChange.DBGuid <> New Guid(Globals.cSyncCommon.GetDatabaseGUID(False))) Then
            cSPI.cMELRADEXLog.InsertMsg(String.Format("ObjectChange not for this database ({0}) and is ignored. ", ObjectChange.DBGuid) + vbCrLf +
                                   ObjectChange.ToString(), True, True)    '1684
            Return
         End If

         If (cSPI.cMELRADEXLog.LogIsActive) Then
            cSPI.cMELRADEXLog.InsertMsg(ObjectChange.ToString, True, True)            '3888
         End If

         '
         ' Check the type of change
         '
         If (ObjectChange.PropertyType = PropertyPageTypes.Scheduler) Then
            ' Retest to see if any scheduler is active
            '  and update the UI accordingly
            AnySchedulerIsActive(False)
            ' Scheduler changes skip the reload, the tree update and the action checks below.
            Return
         End If

         If (ObjectChange.PropertyType = PropertyPageTypes.Options) Then
            ' Reload database options
            '  not doing a full data refresh
            '  properties not using data binding will not be synchronized themselves
            LoadDesktopOptions(False)
            Return
         End If

         '
         ' If any update occurred on the database, flag it for a reload from the database
         '  The reload without update is done using message ReloadAllData
         ' Do this update check regardless whether called by the GUI or some outside service
         '
         If ((ObjectChange.Flags And ObjectChange.ChangeFlags.UpdatedDB) <> 0) Then
            ' Only changes flagged UpdatedDB reload data here; the tree update and action checks
            ' run either way.
            ReloadDataFromDb(ObjectChange)
         End If

         '
         ' Update database item in the tree
         '
         m_DesktopFoldersSet.UpdateDesktopItem(ObjectChange, CType(treeObjects.SelectedItem,
                                                                   TreeObjectItem))

         '
         ' Enable/disable action menu items
         '
         CheckActionsForInternalObjectChange(ObjectChange, False, Nothing)

      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally
         ' Update the toolbar using a dispatcher
         g_MainWindow.Dispatcher.BeginInvoke(New Action(
                AddressOf CommandManager.InvalidateRequerySuggested))

         cSPI.MELRADEXExit(EnterExitFlowId)
         m_StatusUpdateLock.ReleaseMutex()
      End Try
   End Sub ' StatusObjectChangeMain ( ObjectChange )

   '
   ' The ObjectChange's event is fired as a result of the requests made by this program
   '
   Private m_ObjChangeCancellationSource As CancellationTokenSource

   Private Sub ServiceSet_StatusObjectChange(ByVal ObjectChange As ObjectChange, ByVal ComServiceId As Guid)
      ' May occur on background thread - should be marshalled up to WPF dispatcher
      ' Warning 941 may occur during this method, acquire mutex/monitor lock when necessary

      ' Kick off the monitor for status updates if it is offline (i.e. not on a async thread)
      If m_ObjChangeCancellationSource Is Nothing Then
         ' The processor is started on the first change and keeps running until it exits and
         ' clears the source.
         m_ObjChangeCancellationSource = New CancellationTokenSource()
         Dim act = New Action(Sub()
                                 ObjectChangeProcessor()
                              End Sub)
         ' The token only stops the task from starting if it is already cancelled; once the task
         ' is running, the loop checks the token itself.
         Task.Factory.StartNew(act, m_ObjChangeCancellationSource.Token)
      End If

      ' Enqueue the object change, then signal the processor of a new change
      SyncLock (m_ObjChangeQueueLock)
         m_ObjectChangeQueue.Enqueue(ObjectChange)
         m_ObjChangeAvailable.Set()
      End SyncLock
   End Sub ' ServiceSet_StatusObjectChange ( ObjectChange, ComServiceId )

   ''' <summary>
   ''' If coming from the object change processor, then that has the lock
   ''' If coming from methods such as key enter in the treeview, then need to 
   '''   get the object change queue lock
   ''' </summary>
   ''' <param name="ObjectChanges"></param>
   Public Sub QueueObjectChanges(ByVal ObjectChanges As List(Of ObjectChange))
      If m_ObjChangeCancellationSource Is Nothing Then
         m_ObjChangeCancellationSource = New CancellationTokenSource()
         Dim act = New Action(Sub()
                                 ObjectChangeProcessor()
                              End Sub)
         Task.Factory.StartNew(act, m_ObjChangeCancellationSource.Token)
      End If

      ' Enqueue the object change, then signal the processor of a new change
      SyncLock (m_ObjChangeQueueLock)
         For Each ObjectChange As ObjectChange In ObjectChanges
            m_ObjectChangeQueue.Enqueue(ObjectChange)
         Next ObjectChange
         ' One signal covers the whole batch. An empty list still signals, and the processor then
         ' finds the queue empty and resets the event.
         m_ObjChangeAvailable.Set()
      End SyncLock
   End Sub ' QueueObjectChanges ( ObjectChanges )

   '
   ' Consumer of the above object change queue
   '
   Private Sub ObjectChangeProcessor()
      Try
         Do
            ' Wait for a new change to be made
            m_ObjChangeAvailable.WaitOne()
            ' Cancellation is tested only after the event wakes this thread, so a cancel request
            ' takes effect once the event has also been set.
            If m_ObjChangeCancellationSource.IsCancellationRequested Then
               Exit Try
            End If

            Dim ObjectChange As ObjectChange = Nothing
            ' Retrieve the first change in the queue
            SyncLock (m_ObjChangeQueueLock)
               ' The event is manual-reset, so it stays signaled while changes remain and each
               ' pass dequeues one. It is reset only here, under the same lock that producers hold
               ' while they enqueue and signal, so a Set cannot slip in between the empty check
               ' and the Reset. For example, three queued changes give three passes, and the
               ' fourth pass finds the queue empty and resets.
               If m_ObjectChangeQueue.Count = 0 Then
                  ' A new object change was requested before the event was reset so, wait for a new change
                  m_ObjChangeAvailable.Reset()
                  Continue Do
               End If

               ObjectChange = m_ObjectChangeQueue.Dequeue
            End SyncLock

            '
            ' Call the dispatcher here (which will be passed off to WPF dispatcher)
            ' Can be in the background task, so should use an async wait on the UI handler (i.e. not a Invoke call)
            '
            ' A mutex is specifically used here so that support for threads in warning 941 can be used to lock
            '  and control the order in which the object change is processed.
            '
            m_StatusUpdateLock.WaitOne()
            System.Windows.Application.Current.Dispatcher.BeginInvoke(
               New Action(Sub()
                             StatusObjectChangeMain(ObjectChange)
                          End Sub))
            m_StatusUpdateLock.ReleaseMutex()
         Loop

      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally
         ' The loop ends only through cancellation or an exception. Clearing the source here is
         ' what lets the next enqueue start a new processor.
         m_ObjChangeCancellationSource = Nothing
      End Try
   End Sub ' ObjectChangeProcessor

   ''' <summary>
   ''' Tests if a scheduler is active on any server
   ''' </summary>
   Private Sub AnySchedulerIsActive(Optional ByVal NewDB As Boolean = False)
      Dim FlowId As Integer

      Try
         FlowId = cSPI.MELRADEXEnter("SureSyncUI.AnySchedulerIsActive", MELRADEXBase.EnterExitTraceLevels.NonCriticalError)

         ' SchedulerActive returns to Nothing, meaning unknown. It becomes False when a scheduler
         ' server is queued for testing and True only when a test sees a busy process id. With no
         ' scheduler servers it stays Nothing.
         SyncLock (TestingSchedulerNames)
            TestingSchedulerNames.Clear()
            SchedulerActive = Nothing
         End SyncLock

         Globals.ServerSet.InitializeFromDatabase()

         Dim Request As New ZendaTec.SubscribeRequest()
         Request.DBGuid = New Guid(Globals.cSyncCommon.GetDatabaseGUID(False))
         Request.DetailsNeeded = SubscribeRequest.StatusDetailFlags.None
         Request.JobId = Guid.Empty
         Request.RequestorGroups = CurUserSecurityGroups

         ' If the local service is not connected, then connect to it here
         Dim ServiceItem As ComServiceItem = ServiceSet.LocalServiceItem
         If (ServiceItem.StatusConnected = False) Then
            ' Then it must register for updated status messages
            Try
               Dim Exc As MELRADEXException = Nothing
               If (ServiceItem.StatusConnectToService(Exc)) Then
                  ' Make sense to subscribe to all status messages
                  ServiceItem.StatusSubscribe(Request)
                  If (StatusServices.Contains(ServiceItem) = False) Then
                     StatusServices.Add(ServiceItem)
                  End If
               End If

            Catch ex As Exception
               cSPI.MELRADEX_ErrAttach(0, "", False, -1, False, MELRADEXBase.EventSeverity.NotSpecified, MELRADEXBase.EventCategory.NotSpecified, ex, "")
            End Try
         ElseIf (StatusServices.Contains(ServiceItem) = False) Then
            StatusServices.Add(ServiceItem)
         End If

         For Each Server As MELRADEXServerItem In Globals.ServerSet.Servers
            If (Server.HasScheduler) Then
               SyncLock (TestingSchedulerNames) ' 1683
                  TestingSchedulerNames.Add(Server.ServerName)

                  ' Moves SchedulerActive to False only when this server is the sole name in the
                  ' testing list.
                  If (TestingSchedulerNames.Count = 1) Then
                     SchedulerActive = False       ' 1695 
                  End If
               End SyncLock

               g_MainWindow.Dispatcher.BeginInvoke(
                  New Action(Sub()
                                CommandManager.InvalidateRequerySuggested()
                             End Sub))

               ' 1695 - Kick off this task in the background instead...
               Task.Factory.StartNew(
                     New Action(Sub()
                                   ' Runs as LongRunning because one test can poll every 500 ms
                                   ' for up to three minutes, roughly 360 polls.
                                   TestSchedulerStatus(Server, NewDB)
                                End Sub), TaskCreationOptions.LongRunning)

            End If
         Next

      Catch ex As MELRADEXException
         g_WPFThemes.DisplayAlert(MELRADEXException.MELRADEX_ExceptionMessage(ex), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
      Catch ex As Exception
         SPI_AssertNotify(ex, "", "")
      Finally
         cSPI.MELRADEXExit(FlowId)
      End Try

   End Sub ' AnySchedulerIsActive

   ''' <summary>
   ''' Detects if a scheduler is active on the server
   ''' </summary>
   ''' <param name="ServerItem"></param>
   Private Sub TestSchedulerStatus(ByVal ServerItem As MELRADEXServerItem, Optional NewDB As Boolean = False)
      Dim EnterExitFlowId As Integer

      Try
         EnterExitFlowId = cSPI.MELRADEXEnter("SureSyncUI.TestSchedulerStatus", MELRADEXBase.EnterExitTraceLevels.NonCriticalError)

         ' 1695 - does not make sense to wait a minute and then detect the scheduler for an arbitrary time
         ' Instead, keep checking it repeatedly
         Dim TryUntilTime As Date = Date.UtcNow.AddMinutes(3)
         Dim RetryLoop As Boolean

         Dim Service As New ServiceController
         Do
            RetryLoop = False

            ' During wait to exit, check the activity of the scheduler
            If (cSPI.MELRADEX_TerminateProgram) Then
               Exit Sub
            End If

            Dim Status As ServiceControllerStatus
            Dim ClusterGuid As String = ""
            Status = SchedulerStatus(ServerItem.ServerName, Service, ClusterGuid)

            ' This status ends the test without connecting to status services. Finally still
            ' removes the server name and raises SchedulerActive.
            If (Status = CType(-1, ServiceControllerStatus)) Then
               Exit Sub
            End If

            ' These states mean the service process is up. Whether the scheduler is actually
            ' working is judged by SchedBusyProcessId.
            If (Status = ServiceControllerStatus.Running OrElse
                Status = ServiceControllerStatus.ContinuePending OrElse
                Status = ServiceControllerStatus.PausePending OrElse
                Status = ServiceControllerStatus.Paused) Then

               If (ServerItem.SchedBusyProcessId <> 0) Then
                  SchedulerActive = True     ' 1695

               ElseIf (Date.Compare(Date.UtcNow, TryUntilTime) < 0) Then
                  ' Unknown if running or not, wait for a response
                  RetryLoop = True
                  Thread.Sleep(500)
               Else
                  ' Else another user is controlling the scheduler (or a cluster scheduler is failing over)
                  g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(5208), ServerItem.ServerName) + SPI_Msg(4569), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
               End If

            ElseIf (Status = ServiceControllerStatus.StartPending) Then
               ' If StartPending outlasts the deadline, the loop ends with no alert and status
               ' services are still connected.
               If (Date.Compare(Date.UtcNow, TryUntilTime) < 0) Then
                  RetryLoop = True
                  Thread.Sleep(500)
               End If

            ElseIf (ServerItem.SchedBusyProcessId <> 0) Then
               ' Should only occur on a dead document set
               ServerItem.SchedBusyProcessId = 0
               ' In any other state, a busy process id left set is cleared and written back, so
               ' later checks of SchedBusyProcessId see the server as idle.
               Globals.ServerSet.UpdateDatabase(Nothing)
            End If

         Loop While RetryLoop

         If (cSPI.MELRADEX_TerminateProgram) Then
            Exit Sub
         End If

         ConnectToStatusServices(NewDB)

      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me, "", "")

      Finally
         ' Runs on every exit, including an early Exit Sub, so a tested name never stays in the
         ' list.
         SyncLock (TestingSchedulerNames)
            TestingSchedulerNames.Remove(ServerItem.ServerName)
         End SyncLock

         ' Raise the property change for SchedulerActive.
         '  This sets the run buttons to the right state so they can be activated.
         RaisePropertyChanged("SchedulerActive")

         ' Update using a dispatcher instead
         g_MainWindow.Dispatcher.BeginInvoke(
            New Action(Sub()
                          CommandManager.InvalidateRequerySuggested()
                       End Sub))

         cSPI.MELRADEXExit(EnterExitFlowId)
      End Try

   End Sub ' TestSchedulerStatus ( ByVal ServerItem As SPIServerItem )

   ''' <summary>
   ''' Connect to status services (mainly the local processor) if we have a scheduler
   ''' This should be called from the UI thread
   ''' </summary>
   ''' <param name="NewDB"></param>
   Friend Sub ConnectToStatusServices(Optional ByVal NewDB As Boolean = False)
      Dim EnterExitFlowId As Integer

      Try
         EnterExitFlowId = cSPI.MELRADEXEnter("SureSyncUI.ConnectToStatusServices", MELRADEXBase.EnterExitTraceLevels.NonCriticalError)

      ' The status list and the log agent are rebuilt on every call. The agent stays unset, and
      ' MustConnectToServerLogAgent stays True, unless a log-receiver server is found below.
      ' Scheduler tests run this on several tasks at once, so the list is changed under its lock;
      ' InitializeFromDatabase runs outside it, as it waits on the UI thread.
      SyncLock (Globals.StatusServices)
      If (Globals.StatusServices Is Nothing) Then
         Globals.StatusServices = New List(Of ComServiceItem)
      Else
         Globals.StatusServices.Clear()
      End If
      End SyncLock

      ' Since any server may be client to any scheduler, then this check is needed
      '  Noting that it could be a bottleneck, however deemed necessary at this time
      Globals.cSyncCommon.ServerLogAgent = Nothing
      ' 1687
      Globals.cSyncCommon.MustConnectToServerLogAgent = True

      Dim Request As New ZendaTec.SubscribeRequest
      Request.DBGuid = New Guid(Globals.cSyncCommon.GetDatabaseGUID(False))
      Request.DetailsNeeded = SubscribeRequest.StatusDetailFlags.None
      Request.JobId = Guid.Empty
      Request.RequestorGroups = CurUserSecurityGroups

      ' Always subscribe to the local processor's status updates
      '  Note that the local processor status updates are different than the client
      Dim ServiceItem As ComServiceItem = ServiceSet.LocalServiceItem
      ' 1687 - also must distinguish between the two if DB has just been created 
      ' 1717
      SyncLock (Globals.StatusServices)
      If (NewDB OrElse ServiceItem.StatusConnected = False) Then
         ' Then it must register for updated status messages
         Try
            ' NewDB forces a reconnect and a new subscription even when the local service already
            ' reports connected, so the subscription carries the current database GUID.
            Dim Exc As MELRADEXException = Nothing
            If (ServiceItem.StatusConnectToService(Exc)) Then
               ' Make sense to subscribe to all status messages
               ServiceItem.StatusSubscribe(Request)
               Globals.StatusServices.Add(ServiceItem)
            End If

         Catch ex As Exception
            cSPI.MELRADEX_ErrAttach(0, "", False, -1, False, MELRADEXBase.EventSeverity.NotSpecified, MELRADEXBase.EventCategory.NotSpecified, ex, "")
            ' No exception => Will continue even with error, will try again when the next status request is done
         End Try
      Else
         ' Already connected, so simply add it to the list
         Globals.StatusServices.Add(ServiceItem)
      End If
      End SyncLock
      ServiceItem = Nothing

      If (cSPI.MELRADEX_TerminateProgram) Then
         Exit Sub
      End If

      ' 1717 - need to re-initialize
      Globals.ServerSet.InitializeFromDatabase()

      ' Only servers whose scheduler holds a busy process, or the log receiver, are subscribed.
      ' The Contains checks keep a single entry when a service is already listed.
      SyncLock (Globals.StatusServices)
      For Each Server As MELRADEXServerItem In Globals.ServerSet.Servers
         If ((Server.HasScheduler AndAlso Server.SchedBusyProcessId <> 0) _
              OrElse Server.IsLogReceiver) Then
            ' 1687
            If (Server.IsLogReceiver) Then
               Globals.cSyncCommon.ServerLogAgent = Server.ComService
               ' 1717
               Globals.cSyncCommon.MustConnectToServerLogAgent = False
            End If
            ' 1717
            Dim ServerService As ComServiceItem = Server.ComService
            If (ServerService IsNot Nothing) Then
               If (ServerService.StatusConnected = False) Then
                  ' Then it must register for updated status messages
                  Try
                     Dim Exc As MELRADEXException = Nothing
                     If (ServerService.StatusConnectToService(Exc)) Then
                        ' Make sense to subscribe to all status messages
                        ServerService.StatusSubscribe(Request)
                        If (Globals.StatusServices.Contains(ServerService) = False) Then
                           Globals.StatusServices.Add(ServerService)
                        End If
                     End If

                  Catch ex As Exception
                     cSPI.MELRADEX_ErrAttach(0, "", False, -1, False, MELRADEXBase.EventSeverity.NotSpecified, MELRADEXBase.EventCategory.NotSpecified, ex, "")
                     ' No exception => Will continue even with error, will try again when the next status request is done
                  End Try
               ElseIf (Globals.StatusServices.Contains(ServerService) = False) Then
                  Globals.StatusServices.Add(ServerService)
               End If
            End If
         End If
      Next
      End SyncLock

      Catch ex As MELRADEXException
         g_WPFThemes.DisplayAlert(MELRADEXException.MELRADEX_ExceptionMessage(ex), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally
         cSPI.MELRADEXExit(EnterExitFlowId)
      End Try
   End Sub ' ConnectToStatusServices ( NewDB )

   ''' <summary>
   ''' Check to see if a problem has resulted in the database not having the scheduler.config or 
   '''   standard.config names inserted into the dbconfig table of the database
   '''   This can occur if the user did not have DB rights to insert those values.
   ''' This is fixed by replacing the scheduler configuration with the standard configuration.
   ''' </summary>
   ''' <param name="AskOnChange">
   ''' If PriorDBHasScheduler is true, then this is used to check if a WPF dialog screen can be updated when
   '''    database has changed to one that is not a scheduler.
   ''' If false, then no dialog to the user need to update
   ''' </param>
   Private Sub CheckSchedulerDBChange(ByVal AskOnChange As Boolean, ByVal PriorDBHasScheduler As Boolean)
      Dim EnterExitFlowId As Integer

      Try
         EnterExitFlowId = cSPI.MELRADEXEnter("SureSyncUI.CheckSchedulerDBChange", MELRADEXBase.EnterExitTraceLevels.NonCriticalError)

         Dim CurFileName As String

         ' The server set is reloaded before LocalServer.HasScheduler is read below, but only when
         ' the user may be asked.
         If (AskOnChange) Then
            ' Reload the options db, before editing
            Globals.ServerSet.InitializeFromDatabase()
         End If

         CurFileName = cSPI.SharedDataFolderForProductVersion + Globals.cSyncDBAccess.DBInfoFileNameScheduler

         Dim CurSQLServerName As String = ""
         Dim CurFailoverPartner As String = ""
         Dim CurSQLDatabaseName As String = ""
         Dim CurRegister1 As String = ""
         Dim CurRegister2 As String = ""

         ' With no file, or a file with no rows, the database name stays empty and the
         ' configuration is always replaced.
         If (File.Exists(CurFileName)) Then
            Dim SureSyncDBConfig1 As New SureSyncDBConfig
            ' Constraints stay off while loading so that rows without Flags can be given 0 before
            ' constraints are enforced again.
            SureSyncDBConfig1.EnforceConstraints = False
            SureSyncDBConfig1.Clear()
            SureSyncDBConfig1.ReadXml(CurFileName, XmlReadMode.Auto)

            For Each DBRow As SureSyncDBConfig.DBConfigRow In SureSyncDBConfig1.DBConfig
               If DBRow.IsFlagsNull Then
                  DBRow.Flags = 0
               End If
            Next

            SureSyncDBConfig1.AcceptChanges()
            SureSyncDBConfig1.EnforceConstraints = True

            ' Should have only 1 row
            If (SureSyncDBConfig1.DBConfig.Count > 0) Then
               With SureSyncDBConfig1.DBConfig(0)
                  CurSQLServerName = .SQLInstanceName
                  CurSQLDatabaseName = .DatabaseName
                  CurFailoverPartner = .FailoverPartner
                  CurRegister1 = If(.Register1, "")
                  CurRegister2 = If(.Register2, "")
               End With
            End If
         End If

         If (Len(CurSQLDatabaseName) > 0) Then
            ' Server, failover partner and database names are compared without case; the two
            ' register values must match exactly. A full match leaves the file alone.
            If (CurSQLDatabaseName.ToLower = Globals.cSyncDBAccess.SQLDatabaseName.ToLower AndAlso
                CurSQLServerName.ToLower = Globals.cSyncDBAccess.SQLServerName.ToLower AndAlso
                CurFailoverPartner.ToLower = Globals.cSyncDBAccess.SQLFailoverPartner.ToLower AndAlso
                CurRegister1 = Globals.cSyncDBAccess.Register1 AndAlso
                CurRegister2 = Globals.cSyncDBAccess.Register2) Then
               Exit Sub

            End If
         End If

         ' Confirmation is asked only when a scheduler was or is configured and AskOnChange is
         ' set. Otherwise the replacement goes ahead with only the closing alert.
         If (PriorDBHasScheduler OrElse (Globals.ServerSet.LocalServer IsNot Nothing AndAlso
                                         Globals.ServerSet.LocalServer.HasScheduler)) Then
            If (AskOnChange) Then
               If (g_WPFThemes.DisplayConfirm(SPI_Msg(4570), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400,
                                              True) = False) Then
                  Exit Sub
               End If
            End If
         End If

         If (cSPI.cMELRADEXLog.LogIsActive) Then
            cSPI.cMELRADEXLog.InsertMsg("Replacing scheduler configuration with standard configuration. ", True, True)
         End If

         ' The standard configuration is copied over the scheduler file, replacing it.
         File.Copy(cSPI.SharedDataFolderForProductVersion + Globals.cSyncDBAccess.DBInfoFileNameStandard, CurFileName, True) ' Overwrite the file

         g_WPFThemes.DisplayAlert(SPI_Msg(5209), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)

      Catch ex As Exception
         SPI_AssertErrAttach(ex, "", "")
         ' The exception is rethrown after logging, so the caller decides how the change
         ' continues.
         Throw
      Finally
         cSPI.MELRADEXExit(EnterExitFlowId)
      End Try
   End Sub ' CheckSchedulerDBChange ( AskOnChange, PriorDBHasScheduler ) 

#End Region ' Object Status Real-time Updates - General

#Region "Object Status Real-time Updates - Update current status"

   Public Sub SelectSavedTreeNode()
      Dim FlowId As Integer

      Try
         FlowId = cSPI.MELRADEXEnter("SureSyncUI.SelectSavedTreeNode", MELRADEXBase.EnterExitTraceLevels.NonCriticalError)

         ' An empty tree has nothing to select.
         If (m_DesktopFoldersSet.DesktopFoldersCollection.Count = 0) Then
            ' Does not need to be set
            Exit Sub
         End If


         Dim TypeString As String = ""
         ' The key prefix depends on the ribbon tab, and keys are per logon. For example, the
         ' SyncEndpoint tab uses LPTreeKey.<logon id> and LPExpNodes.<logon id>. These keys must
         ' match SaveSelectedTreeNode.
         If (g_SelectedRibbonTab = MainWindow.SelectedTabType.SQLProtection) Then
            TypeString = "SQL"
         ElseIf (g_SelectedRibbonTab = MainWindow.SelectedTabType.SyncEndpoint) Then
            TypeString = "LP"
         End If

         Dim Path As String = ""

         Path = Globals.cSyncDBAccess.ControlValueGet(TypeString + "TreeKey." + cSPI.MELRADEX_GetLogonId(), Path)

         If (Len(Path) > 0) Then
            Dim TreeObjectItem As TreeObjectItem = CType(treeObjects.SelectedItem, TreeObjectItem)
            If (TreeObjectItem Is Nothing) Then
               TreeObjectItem = m_DesktopFoldersSet.DesktopFoldersCollection(0)
               treeObjects.SelectedItem = TreeObjectItem
            End If

            ' Select all the nodes on the path which are currently to be expanded
            Dim ExpNodeFlags As ExpNode_Flags
            ' The default passed here is 0, so with no saved value no expansion flags are set.
            ExpNodeFlags = CType(Globals.cSyncDBAccess.ControlValueGet(TypeString + "ExpNodes." + cSPI.MELRADEX_GetLogonId(), CInt(ExpNodeFlags)), ExpNode_Flags)

            Dim ParentGroup As DesktopFolder = CType(m_DesktopFoldersSet.GetTreeJobGroupFromPath(Path), DesktopFolder)
            If (ParentGroup Is Nothing) Then
               ' Default to the current folder
               ParentGroup = TreeObjectItem.ParentDesktopFolder
            End If

            Dim PathTreeObjectItem As TreeObjectItem = m_DesktopFoldersSet.GetTreeObjectByPath(Path)
            If (PathTreeObjectItem IsNot Nothing) Then
               ScrollTreeNodeIntoView(PathTreeObjectItem, ExpNodeFlags, ParentGroup)
            End If
         Else
            If (treeObjects.SelectedItem Is Nothing AndAlso
                m_DesktopFoldersSet.DesktopFoldersCollection.Count <> 0) Then
               ScrollTreeNodeIntoView(m_DesktopFoldersSet.DesktopFoldersCollection(0), Nothing, Nothing)
            End If
         End If

      Catch ex As Exception
         SPI_AssertNotify(ex, "", "")
      Finally
         cSPI.MELRADEXExit(FlowId)
      End Try

   End Sub ' SelectSavedTreeNode

   Public Sub SaveSelectedTreeNode(ByVal TypeToSave As MainWindow.SelectedTabType)

      Try
         If (treeObjects.SelectedItem IsNot Nothing) Then

            Dim TypeString As String = ""
            ' These prefixes must stay identical to SelectSavedTreeNode, or saved selections will
            ' not be found.
            If (TypeToSave = MainWindow.SelectedTabType.SQLProtection) Then
               TypeString = "SQL"
            ElseIf (TypeToSave = MainWindow.SelectedTabType.SyncEndpoint) Then
               TypeString = "LP"
            End If

            ' Save the current path
            Dim TV_Item As TreeObjectItem = CType(treeObjects.SelectedItem, TreeObjectItem)

            Dim Path As String = TV_Item.Path
            Globals.cSyncDBAccess.ControlValueSet(TypeString + "TreeKey." + cSPI.MELRADEX_GetLogonId(), Path)

            ' Save the current expanded nodes
            Dim ExpandedNodeFlags As ExpNode_Flags
            ' Expansion flags are written only for items with a parent folder; otherwise the value
            ' saved earlier is left as it was.
            If (TV_Item.ParentDesktopFolder IsNot Nothing) Then
               Dim ParentFolder As DesktopFolder = TV_Item.ParentDesktopFolder

               If (ParentFolder.RelationsSystemFolder IsNot Nothing AndAlso
                   ParentFolder.RelationsSystemFolder.FolderObjects.Count > 0) Then
                  ' Only folders that hold objects are checked. A container comes back only for a
                  ' realized item, so an unrealized or collapsed folder leaves its flag clear.
                  Dim TreeViewItem As RadTreeViewItem = treeObjects.ContainerFromItemRecursive(ParentFolder.RelationsSystemFolder)
                  If (TreeViewItem IsNot Nothing AndAlso TreeViewItem.IsExpanded) Then
                     ExpandedNodeFlags = ExpandedNodeFlags Or ExpNode_Flags.RootRels
                  End If
               End If

               If (ParentFolder.RestoresSystemFolder IsNot Nothing AndAlso
                   ParentFolder.RestoresSystemFolder.FolderObjects.Count > 0) Then
                  Dim TreeViewItem As RadTreeViewItem = treeObjects.ContainerFromItemRecursive(ParentFolder.RestoresSystemFolder)
                  If (TreeViewItem IsNot Nothing AndAlso TreeViewItem.IsExpanded) Then
                     ExpandedNodeFlags = ExpandedNodeFlags Or ExpNode_Flags.RootRests
                  End If
               End If

               If (ParentFolder.SchedulesSystemFolder IsNot Nothing AndAlso
                   ParentFolder.SchedulesSystemFolder.FolderObjects.Count > 0) Then
                  Dim TreeViewItem As RadTreeViewItem = treeObjects.ContainerFromItemRecursive(ParentFolder.SchedulesSystemFolder)
                  If (TreeViewItem IsNot Nothing AndAlso TreeViewItem.IsExpanded) Then
                     ExpandedNodeFlags = ExpandedNodeFlags Or ExpNode_Flags.RootScheds
                  End If
               End If

               If (ParentFolder.MonitorsSystemFolder IsNot Nothing AndAlso
                   ParentFolder.MonitorsSystemFolder.FolderObjects.Count > 0) Then
                  Dim TreeViewItem As RadTreeViewItem = treeObjects.ContainerFromItemRecursive(ParentFolder.MonitorsSystemFolder)
                  If (TreeViewItem IsNot Nothing AndAlso TreeViewItem.IsExpanded) Then
                     ExpandedNodeFlags = ExpandedNodeFlags Or ExpNode_Flags.RootMons
                  End If
               End If

               Globals.cSyncDBAccess.ControlValueSet(TypeString + "ExpNodes." + cSPI.MELRADEX_GetLogonId(), CInt(ExpandedNodeFlags))
            End If
         End If

      Catch ex As System.Data.DBConcurrencyException
         SPI_AssertErrAttach(ex, "", "")
      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me, "", "")
      End Try

   End Sub ' SaveSelectedTreeNode ( TypeToSave )

#End Region ' Object Status Real-time Updates - Update current status

#End Region ' Object Status Real-time Updates

End Class ' SureSyncUI

End Namespace
