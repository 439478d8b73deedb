' Scheduler event handlers and helpers that react to messages from the communication service set
' and keep license and schedule state in step with the database. Status commands and object
' changes either queue work or pull the next scan time forward, and then set m_WakeServiceEvent so
' the waiting scheduler thread runs at once. License updates are handled under the m_LockLicenses
' mutex. RefreshLicenses reloads licenses, saves pending machine activations and rebuilds the
' per-product machine dictionaries that the update handler checks against. Schedule database
' writes run on background tasks and hold cSyncCommon.LockTables while they touch the Schedules
' table.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Reflection
Imports System.Threading
Imports Microsoft.VisualBasic
Imports ValriRiaLib.ValriRia
Imports SPIComServiceSetLib
Imports WelreRix
Imports ZendaTec
Imports SPILicenseLib
Imports SPILicenseLib.SPILicense
Imports QuaroTo
Imports LandaRia
Imports SPIStdBaseWLib
Imports ElvaVo
Imports ElvaVo.MELRADEXEnums
Imports SyncCommonLib
Imports SyncLicenseLib
Imports SyncSQLDBLib
Imports System.Data.Entity.Core.Objects
Imports System.Threading.Tasks

Partial Public Class Scheduler

  Public Sub MarkSchedulerAsStoppedInDB(SchedulerServerItem As MELRADEXServerItem)

    Dim ProcessReturn As Integer

    Try
      ProcessReturn = cSPI.MELRADEXEnter("Scheduler.MarkSchedulerAsStoppedInDB", LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal)

      Using dbCtx As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)

        ' The in-memory LocalServer entry and its Servers row are both set to zero, so in-process
        ' readers and the database agree before the status change is published.
        With ServerSet.LocalServer()
          .SchedBusyProcessId = 0
          cSyncDBAccess.ExecuteSqlCommand(dbCtx, "Update Servers Set SchedBusyProcessId=0 Where ServerId=@P0 ", .ServerId)
        End With

      End Using

      ' This is reached only after the UPDATE has succeeded, so subscribers are not told the
      ' scheduler stopped when the row still shows it busy.
      PublishSchedulerStatusChanged()

    Catch exception As Exception
      Me.cSyncCommon.DebugNotify(exception, SPI_Msg(2876), MsgBoxStyle.Critical)
    Finally
      cSPI.MELRADEXExit(ProcessReturn)
    End Try

  End Sub

  Private Sub ServiceSet_ConnectionLost(ServiceItem As ComServiceItem, exSPI As MELRADEXException, ServiceName As String) Handles ServiceSet.ConnectionLost
    Dim ProcessReturn As Integer
    Try
      ProcessReturn = cSPI.MELRADEXEnter("Scheduler.ServiceSet_ConnectionLost", LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal)
      ' The connection-lost exception is optional; when it is present it is written to the log
      ' before any rescan is scheduled.
      If exSPI IsNot Nothing Then
        cSPI.cMELRADEXLog.InsertMsg(exSPI.ToString(), True, True)
      End If
      ' Only a service that hosts a scheduler triggers a rescan, and the wake event lets the loop
      ' act on it without waiting for its current timeout.
      If (ServiceItem.HasScheduler) Then
        SetNextScanTime(2000, Nothing)
        m_WakeServiceEvent.Set()
      End If
    Catch exception As Exception
      SPI_AssertNotify(exception, "", "")
    Finally
      cSPI.MELRADEXExit(ProcessReturn)
    End Try
  End Sub

  Private Sub ServiceSet_StatusCommand(CommandRequest As CommandRequest, ComServiceId As Guid) Handles ServiceSet.StatusCommand
    Dim ProcessReturn As Integer

    Try
      ProcessReturn = cSPI.MELRADEXEnter("Scheduler.ServiceSet_StatusCommand", LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal)

      ' The command is only queued here and carried out later; the same lock guards m_CommandQueue
      ' wherever it is read or written.
      SyncLock m_LockCommandQueue
        m_CommandQueue.Enqueue(CommandRequest)
      End SyncLock

      m_WakeServiceEvent.Set()
    Catch exception As Exception
      SPI_AssertNotify(exception, "", "")
    Finally
      cSPI.MELRADEXExit(ProcessReturn)
    End Try
  End Sub

  Private Sub ServiceSet_StatusLicenseUpdate(ServiceLicenses As LicenseUpdate, SchedLicenses As LicenseUpdate) Handles ServiceSet.StatusLicenseUpdate
    Dim ProcessReturn As Integer
    Dim eX As Exception
    Dim LicenseSummary As SPI_LicenseSummary

    Try
      ProcessReturn = cSPI.MELRADEXEnter("Scheduler.ServiceSet_StatusLicenseUpdate", LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal)
      ' The mutex stays held until Finally, including through the early Exit Sub branches.
      ' RefreshLicenses takes the same mutex again on this thread, which a Mutex allows because
      ' the owner may reacquire it, with one release for each wait.
      m_LockLicenses.WaitOne()

      ' The reply is cleared before the product check, so an unsupported product gets zero
      ' workstations available back.
      SchedLicenses.WorkstationsAvailable = 0
      Select Case ServiceLicenses.ProductIntId
        Case LandaRia.MELRADEXBase.ProductIds.Sync_516, LandaRia.MELRADEXBase.ProductIds.SPX_516
          ' Process as normal.

        Case Else
          Exit Sub
      End Select

      If cSPI.cMELRADEXLog.LogIsActive Then
        cSPI.cMELRADEXLog.InsertMsg("ServiceLicenses: " & ServiceLicenses.ToString(), True, True)
      End If

      Try
        ' If this call throws, the error is attached and the handler leaves without touching any
        ' license state. Finally still releases the mutex.
        SPI_MsgToken(6801470203690309862UL, True)
      Catch eX
        cSPI.MELRADEX_ErrAttach(0, "", False, -1, False, LandaRia.MELRADEXBase.EventSeverity.None, LandaRia.MELRADEXBase.EventCategory.None, eX, "")
        Exit Sub
      End Try

      ' The flag is set just before the test below, so the test always passes and every accepted
      ' update reloads licenses first.
      m_NeedLicenseRefresh = True
      If (m_cSyncLicense Is Nothing) Then
        m_cSyncLicense = New SyncLicense(cSPI, MELRADEXBase, cSyncCommon, ServiceSet, ServerSet, Nothing)
      End If

      If (m_NeedLicenseSave Or m_NeedLicenseRefresh) Then
        RefreshLicenses()
      End If

      Select Case ServiceLicenses.ProductIntId
        Case LandaRia.MELRADEXBase.ProductIds.Sync_516
          LicenseSummary = m_cSyncLicense.cSPILicense.LicenseSummary(LandaRia.MELRADEXBase.ProductIds.Sync_516)

          SchedLicenses.Flags = 0
          SchedLicenses.ProductIntId = LandaRia.MELRADEXBase.ProductIds.Sync_516
          SchedLicenses.ServersAvailable = 0
          ' Available seats are total minus used. For example, 10 workstations with 7 used gives
          ' 3.
          SchedLicenses.WorkstationsAvailable = LicenseSummary.Workstations - LicenseSummary.UsedWrksta

          If LicenseSummary.ActiveMachines Is Nothing Then
            LicenseSummary.ActiveMachines = New Dictionary(Of String, SPILicense.SPI_ActiveMachine)
          End If

          If (ServiceLicenses.Activations IsNot Nothing) Then
            For Each ActMachine In ServiceLicenses.Activations
              Dim ComputerName = ActMachine.ComputerName.ToUpperInvariant()
              ' Names are upper-cased so that machines differing only in case match one entry. A
              ' machine already known costs no seat. With 3 seats and 5 new activations, only the
              ' first 3 are added and the last 2 are left out.
              If (Not m_SyncLockStatusMachines.ContainsKey(ComputerName) AndAlso
                SchedLicenses.WorkstationsAvailable > 0) Then

                SchedLicenses.WorkstationsAvailable -= 1
                LicenseSummary.UsedWrksta += 1
                m_NeedLicenseSave = True
                m_SyncLockStatusMachines.Add(ComputerName, ActMachine)

              End If
            Next
          End If

          ' The reply lists every known machine for the product, not only the ones added in this
          ' call.
          SchedLicenses.Activations = New List(Of SPI_ActiveMachine)(m_SyncLockStatusMachines.Values)

          LicenseSummary = Nothing

        Case LandaRia.MELRADEXBase.ProductIds.SPX_516
          ' This branch follows the same steps as the one above, but for the endpoint product and
          ' its own dictionary.
          LicenseSummary = m_cSyncLicense.cSPILicense.LicenseSummary(LandaRia.MELRADEXBase.ProductIds.SPX_516)

          SchedLicenses.Flags = 0
          SchedLicenses.ProductIntId = LandaRia.MELRADEXBase.ProductIds.SPX_516
          SchedLicenses.ServersAvailable = 0
          SchedLicenses.WorkstationsAvailable = LicenseSummary.Workstations - LicenseSummary.UsedWrksta

          If LicenseSummary.ActiveMachines Is Nothing Then
            LicenseSummary.ActiveMachines = New Dictionary(Of String, SPILicense.SPI_ActiveMachine)
          End If

          If (ServiceLicenses.Activations IsNot Nothing) Then
            For Each ActMachine In ServiceLicenses.Activations
              Dim ComputerName = ActMachine.ComputerName.ToUpperInvariant()
              If (Not m_SyncEndpointStatusMachines.ContainsKey(ComputerName) AndAlso
                SchedLicenses.WorkstationsAvailable > 0) Then

                SchedLicenses.WorkstationsAvailable -= 1
                LicenseSummary.UsedWrksta += 1
                m_NeedLicenseSave = True
                m_SyncEndpointStatusMachines.Add(ComputerName, ActMachine)

              End If
            Next
          End If

          SchedLicenses.Activations = New List(Of SPI_ActiveMachine)(m_SyncEndpointStatusMachines.Values)

          LicenseSummary = Nothing
      End Select

      ' When new machines were recorded, the next scan is set to now and the loop is woken instead
      ' of waiting for the previously planned time.
      If m_NeedLicenseSave Then
        SyncLock m_LockNextScanTime
          m_NextScanTimeUTC = Date.UtcNow()
        End SyncLock
        m_WakeServiceEvent.Set()
      End If

      If (cSPI.cMELRADEXLog.LogIsActive) Then
        cSPI.cMELRADEXLog.InsertMsg("SchedLicenses: " & SchedLicenses.ToString(), True, True)
      End If
    Catch exception As Exception
      SPI_AssertNotify(exception, "", "")
    Finally
      cSPI.MELRADEXExit(ProcessReturn)
      m_LockLicenses.ReleaseMutex()
    End Try

  End Sub

  Private Sub RefreshLicenses()

    Dim ProcessReturn As Integer
    Dim LicenseSummary As SPI_LicenseSummary
    Dim sError As String

    Try
      ProcessReturn = cSPI.MELRADEXEnter("Scheduler.RefreshLicenses", LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal)
      m_LockLicenses.WaitOne()

      ' Both flags are cleared at the start, so a failure later in the method does not cause the
      ' same work to be retried on every call.
      m_NeedLicenseRefresh = False
      sError = Nothing
      ' The reload happens first, so the copies merged below are checked against fresh license
      ' data.
      m_cSyncLicense.GetLicenses(False, False, False, Nothing, "", sError, False)

      If m_NeedLicenseSave Then
        Dim Status As Integer
        Dim NewMachines As Integer
        Dim ComputerName As String

        m_NeedLicenseSave = False

        LicenseSummary = m_cSyncLicense.cSPILicense.LicenseSummary(LandaRia.MELRADEXBase.ProductIds.Sync_516)
        For Each ActMachine In m_SyncLockStatusMachines.Values
          ' Machines from the primary license are already counted there. Only the others are
          ' copied into the summary, and only while a seat remains and the machine's key is
          ' absent. Each one copied is marked FromTempLicense, and UpdatePending is set on the
          ' summary.
          If Not ActMachine.FromPrimaryLicense Then
            ' This entry is a special/temp license added to the sync scheduler license.
            ' We need to see if it is also present in the actual sync license and if not add it.
            If (LicenseSummary.ActiveMachines Is Nothing) Then
              LicenseSummary.ActiveMachines = New Dictionary(Of String, SPI_ActiveMachine)
            End If
            ComputerName = ActMachine.Key
            If Not LicenseSummary.ActiveMachines.ContainsKey(ComputerName) AndAlso
              LicenseSummary.Workstations - LicenseSummary.UsedWrksta > 0 Then
              LicenseSummary.UsedWrksta += 1
              LicenseSummary.UpdatePending = True

              ActMachine.FromTempLicense = True
              LicenseSummary.ActiveMachines.Add(ComputerName, ActMachine)
            End If
          End If
        Next
        LicenseSummary = Nothing

        LicenseSummary = m_cSyncLicense.cSPILicense.LicenseSummary(LandaRia.MELRADEXBase.ProductIds.SPX_516)
        For Each ActMachine In m_SyncEndpointStatusMachines.Values
          If Not ActMachine.FromPrimaryLicense Then
            ' This entry is a special/temp license added to the sync scheduler license.
            ' We need to see if it is also present in the actual sync license and if not add it.
            If (LicenseSummary.ActiveMachines Is Nothing) Then
              LicenseSummary.ActiveMachines = New Dictionary(Of String, SPI_ActiveMachine)
            End If
            ComputerName = ActMachine.Key
            If Not LicenseSummary.ActiveMachines.ContainsKey(ComputerName) AndAlso
              LicenseSummary.Workstations - LicenseSummary.UsedWrksta > 0 Then
              LicenseSummary.UsedWrksta += 1
              LicenseSummary.UpdatePending = True

              ActMachine.FromTempLicense = True
              LicenseSummary.ActiveMachines.Add(ComputerName, ActMachine)
            End If
          End If
        Next

        LicenseSummary = Nothing

        ' A single save writes the changes for both products after both loops have run.
        m_cSyncLicense.SaveLicenseChanges(Status, NewMachines, False)
      End If

      If (cSPI.cMELRADEXLog.LogIsActive) Then
        cSPI.cMELRADEXLog.InsertMsg(m_cSyncLicense.DisplayLicenses(), True, True)
      End If

      ' Update the service lock status machine list.
      m_SyncLockStatusMachines.Clear()
      ' The dictionary is rebuilt only from the saved summary. An entry that the status handler
      ' added but that could not be placed in the summary for lack of a seat is dropped here.
      If (m_cSyncLicense.cSPILicense.LicenseSummary(LandaRia.MELRADEXBase.ProductIds.Sync_516).ActiveMachines IsNot Nothing) Then
        For Each ActMachine In m_cSyncLicense.cSPILicense.LicenseSummary(LandaRia.MELRADEXBase.ProductIds.Sync_516).ActiveMachines.Values
          With ActMachine
            m_SyncLockStatusMachines.Add(.ComputerName.ToUpperInvariant(), ActMachine)
          End With
        Next
      End If

      ' Update the service endpoint status machine list.
      m_SyncEndpointStatusMachines.Clear()
      ' The endpoint dictionary is rebuilt the same way, from the endpoint product's summary.
      If (m_cSyncLicense.cSPILicense.LicenseSummary(LandaRia.MELRADEXBase.ProductIds.SPX_516).ActiveMachines IsNot Nothing) Then
        For Each ActMachine In m_cSyncLicense.cSPILicense.LicenseSummary(LandaRia.MELRADEXBase.ProductIds.SPX_516).ActiveMachines.Values
          With ActMachine
            m_SyncEndpointStatusMachines.Add(.ComputerName.ToUpperInvariant(), ActMachine)
          End With
        Next
      End If

    Catch exception As Exception
      SPI_AssertNotify(exception, "", "")
    Finally
      cSPI.MELRADEXExit(ProcessReturn)
      m_LockLicenses.ReleaseMutex()
    End Try

  End Sub

  Private Sub ServiceSet_StatusObjectChange(ObjectChange As ObjectChange, ComServiceId As Guid) Handles ServiceSet.StatusObjectChange

    Dim ProcessReturn As Integer

    Try
      ProcessReturn = cSPI.MELRADEXEnter("Scheduler.ServiceSet_StatusObjectChange", LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal)

      If cSPI.cMELRADEXLog.LogIsActive Then
        cSPI.cMELRADEXLog.InsertMsg(ObjectChange.ToString(), True, True)
      End If

      ' A server-settings or contact change that is not tied to a relation or schedule clears the
      ' cached desktop folders. It then refreshes the bundle restore schedule on a background
      ' task, so this event thread is not blocked.
      If ObjectChange.RelationId = 0 AndAlso
         ObjectChange.ScheduleId = 0 AndAlso
         (ObjectChange.PropertyType = PropertyPageTypes.ServerSettings OrElse
          ObjectChange.PropertyType = PropertyPageTypes.Contact) Then

        m_KnownDesktopFolders.Clear()
        Task.Factory.StartNew(AddressOf ServiceSet_RefreshBundleRestoreSchedule)

      ElseIf ObjectChange.RelationId = 0 AndAlso ObjectChange.ScheduleId <> 0 Then

        ' Hold, Ready and Waiting mean the schedule may run again. Removing its id from
        ' m_StartedSchedules allows it to be started once more.
        If (ObjectChange.NewStatus = JobObjectStatus.Hold OrElse
            ObjectChange.NewStatus = JobObjectStatus.Ready OrElse
            ObjectChange.NewStatus = JobObjectStatus.Waiting) Then
          ' Remove the schedule from our "don't start again" list since the service just
          ' put the schedule back into Ready or Waiting status for a new execution.
          SyncLock m_StartedSchedules
            m_StartedSchedules.Remove(ObjectChange.ScheduleId)
          End SyncLock
        End If

        ' Bit value 4 in Flags asks for all schedules to be refreshed. That test is separate from
        ' the choice below, so both can happen for one change.
        If ((CLng(ObjectChange.Flags) And 4) <> 0) Then
          Task.Factory.StartNew(AddressOf ServiceSet_RefreshAllSchedules)
        End If

        ' When bit value 131072 is set, the schedule row is updated in the background and the scan
        ' time is left alone. In every other case the scan is pulled forward so the schedule
        ' appears promptly.
        If ((CLng(ObjectChange.Flags) And 131072) <> 0 AndAlso
            ObjectChange.ScheduleId <> 0) Then
          ' The lambda captures this ObjectChange, so the task works on the same object the event
          ' delivered.
          Task.Factory.StartNew(Sub() ProcessLogReceiverObjChange(ObjectChange))
        Else
          ' Set the next scan time to now so schedules will show up in queued.
          SyncLock m_LockNextScanTime
            m_NextScanTimeUTC = Date.UtcNow()
          End SyncLock
          m_WakeServiceEvent.Set()
        End If

      ElseIf ObjectChange.RelationId <> 0 AndAlso ObjectChange.ScheduleId = 0 AndAlso ((CLng(ObjectChange.Flags) And 4) <> 0) Then
        Task.Factory.StartNew(AddressOf ServiceSet_RefreshRelation)
      End If

    Catch exception As Exception
      SPI_AssertNotify(exception, "", "")
    Finally
      cSPI.MELRADEXExit(ProcessReturn)
    End Try
  End Sub

  Private Sub ProcessLogReceiverObjChange(ByVal ObjectChange As ZendaTec.ObjectChange)
    Dim ProcessReturn As Integer

    Try
      ProcessReturn = cSPI.MELRADEXEnter("Scheduler." & MethodBase.GetCurrentMethod().Name, LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal)

      ' LockTables is held from here until Finally, so this write does not interleave with other
      ' users of the same mutex. Finally also releases it on the early exit when no schedule is
      ' found.
      cSyncCommon.LockTables.WaitOne()

      Using dbCtx As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)

        ' Find the schedule in our list.
        Dim cSchedule As SyncSQLDBLib.Schedule

        ' The schedule row is found by JobKey, not ScheduleId. If nothing matches, the method
        ' exits without writing.
        cSchedule = (From s In dbCtx.Schedules
                     Where s.JobKey = ObjectChange.JobKey
                     Select s).FirstOrDefault()

        If cSchedule Is Nothing Then Exit Sub

        ' Update the schedule, but DO NOT SAVE IT.
        Select Case ObjectChange.NewStatus
          ' A status not listed in this Select leaves cSchedule.Status as it was loaded, so the
          ' UPDATE writes the current value back unchanged.
          Case JobObjectStatus.BetweenIntervals : cSchedule.Status = SureSyncEnums.ScheduleStatus_BetweenIntervals
          Case JobObjectStatus.Busy : cSchedule.Status = SureSyncEnums.ScheduleStatus_Busy
          Case JobObjectStatus.Hold : cSchedule.Status = SureSyncEnums.ScheduleStatus_Hold
          Case JobObjectStatus.Done : cSchedule.Status = SureSyncEnums.ScheduleStatus_Done
          Case JobObjectStatus.Ready : cSchedule.Status = SureSyncEnums.ScheduleStatus_Ready
          Case JobObjectStatus.Waiting : cSchedule.Status = SureSyncEnums.ScheduleStatus_Waiting
        End Select

        If Len(ObjectChange.ChangeText) > 0 Then
          Dim Split() As String

          ' ChangeText = Flags & "|" & Name & "|" & Descr
          Split = ObjectChange.ChangeText.Split("|"c)
          ' For example, "3|Nightly|Copies files" gives Flags 3, the name "<JobName> (Nightly)"
          ' and the description "Copies files". A non-numeric first part makes TryParse store 0 in
          ' Flags. Text with fewer than three parts throws, the catch handles it and no UPDATE is
          ' run.
          Integer.TryParse(Split(0), cSchedule.Flags)
          cSchedule.ScheduleName = String.Format("{0} ({1})", ObjectChange.JobName, Split(1))
          cSchedule.Description = Split(2)
        End If

        ' Call to UPDATE for efficiency.
        With cSchedule
          ' Only Status, ScheduleName, Description and Flags are written, and only by this UPDATE. The
          ' tracked entity is never saved.
          cSyncDBAccess.ExecuteSqlCommand(dbCtx, "Update Schedules Set Status=@P0, ScheduleName=@P1, Description=@P2, Flags=@P3 Where ScheduleId=@P4",
                  .Status, .ScheduleName, .Description, .Flags, .ScheduleId)
        End With

      End Using

    Catch exception As Exception
      SPI_AssertNotify(exception, "", "")
    Finally
      ' The release calls sit in Finally, so they run whether or not the update succeeded.
      cSPI.MELRADEXExit(ProcessReturn)
      cSyncCommon.LockTables.ReleaseMutex()
      cSPI.ThreadRelease()
    End Try
  End Sub

End Class
