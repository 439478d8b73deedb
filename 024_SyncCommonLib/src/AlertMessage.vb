' Records sync alerts in the database, decides which alert definitions should hear about each one,
' and sends the results by email and, optionally, to the event log. LoadAlertFilters fills the
' in-memory filter list and the destination map, one entry per alert definition. WriteAlert stores
' an alert and routes it to its matching destinations, either for immediate sending or on a timed
' delay. QueueDelayedAlerts moves delayed alerts whose time has come into the send list, and
' SendPendingAlerts calls it before it formats and empties each send list. AlertSatisfied,
' VerifiedRootOnline and GetAlertStatistics mark alerts resolved or recount them, and keep the two
' running counters in line with the Alerts table.
Option Explicit On
Option Strict On

Imports System.Data.Entity
Imports SPIEMailLib
Imports WelreRix
Imports ZendaTec
Imports LandaRia
Imports LandaRia.MELRADEXBase
Imports SPIStdBaseWLib
Imports SPIStdBaseWLib.SPIBaseW
Imports ElvaVo
Imports ElvaVo.MFTEnums
Imports SyncSQLDBLib

Public Class AlertMessage
   ''' <summary>
   ''' Prefix for the trace names that each method passes to cSPI.MELRADEXEnter.
   ''' </summary>
   Private ModuleName As String = "AlertMessage"
   ''' <summary>
   ''' Shared sync context that supplies database access, the current schedule id, the job key and
   ''' the local agent used for status commands.
   ''' </summary>
   Private m_cSyncCommon As SyncCommon
   ''' <summary>
   ''' Earliest DelayExpireTime among all delayed alerts, so QueueDelayedAlerts can skip its scan
   ''' until that moment. WriteAlert lowers it when a new delay is earlier, and QueueDelayedAlerts
   ''' resets it to DBDateSafeMax and then recomputes it.
   ''' </summary>
   Private m_NextAlertTimeToCheck As DateTime = DBDateZero
   ''' <summary>
   ''' Filter rows loaded by LoadAlertFilters. WriteAlert reads it to find out which alert
   ''' definitions an alert concerns.
   ''' </summary>
   Private m_AlertFilters As List(Of AlertFilterItem)
   ''' <summary>
   ''' Destinations keyed by AlertDefnId. It stays Nothing until LoadAlertFilters first runs, and
   ''' each method that routes, queues, resolves or sends alerts walks this map.
   ''' </summary>
   Private m_AlertDestinations As Dictionary(Of Guid, AlertDestination) = Nothing
   ''' <summary>
   ''' Running count of unresolved alerts. WriteAlert raises it, AlertSatisfied lowers it by the
   ''' rows it resolves, and GetAlertStatistics overwrites it with a database count.
   ''' </summary>
   Private _NumCurrentAlerts As Integer
   Private _NumCurrentResolvedAlerts As Integer

   ''' <summary>
   ''' Per-definition state: the definition row, plus the alerts that are due now and the alerts
   ''' that wait for their DelayExpireTime before they move into AlertsToSend.
   ''' </summary>
   Private Class AlertDestination
      Property AlertDefn As AlertDefn
      Property AlertsToSend As New List(Of AlertItem)
      Property DelayedAlerts As New List(Of AlertItem)
   End Class

   ''' <summary>
   ''' Snapshot returned by GetAlertStatistics. PriorAlerts counts every alert for the schedule from
   ''' before the last start, resolved or not.
   ''' </summary>
   Class AlertStatistics
      Property NumCurrentAlerts As Integer
      Property NumCurrentResolvedAlerts As Integer
      Property PriorAlerts As Integer
   End Class

   Public ReadOnly Property NumCurrentAlerts As Integer
      Get
         Return _NumCurrentAlerts
      End Get
   End Property

   Public ReadOnly Property NumCurrentResolvedAlerts As Integer
      Get
         Return _NumCurrentResolvedAlerts
      End Get
   End Property

   ''' <summary>
   ''' Loads nothing, so LoadAlertFilters has to run before the methods that use
   ''' m_AlertDestinations.
   ''' </summary>
   Public Sub New(cSyncCommon As SyncCommon)
      m_cSyncCommon = cSyncCommon
   End Sub

   ''' <summary>
   ''' Stores NewAlert and routes it to the destinations of the matching filters. It returns True
   ''' once the row is saved and False when the alert is dropped or the save fails, and errors are
   ''' reported rather than thrown. When AlertDefnIds is given, only those definitions are
   ''' considered and delays are skipped for the "any" filter types.
   ''' </summary>
   Public Function WriteAlert(NewAlert As Alert,
                             Optional AlertDefnIds As List(Of Guid) = Nothing) As Boolean

      Dim lResult As Boolean = False
      Dim lMELRADEXProvider As Integer

      Try
         ' The provider handle returned here is passed to MELRADEXExit in the Finally block, so
         ' the enter and exit calls always pair up.
         lMELRADEXProvider = cSPI.MELRADEXEnter(ModuleName & ".WriteAlert", MELRADEXBase.EnterExitTraceLevels.Normal)
         ' With no filters loaded the list is empty and nothing matches. The alert is then stored
         ' only if it passes the severity check further down.
         If m_AlertFilters Is Nothing Then m_AlertFilters = New List(Of AlertFilterItem)

         Dim lRelationId As Integer = NewAlert.RelationId
         Dim lScheduleId As Integer = NewAlert.ScheduleId
         ' A negative schedule id is treated as 0, meaning no schedule. This keeps it from
         ' matching filters whose ScheduleId is 0.
         If lScheduleId < 0 Then lScheduleId = 0
         Dim lAlertType As Short = NewAlert.AlertType

         ' A filter applies when it names this relation, or is global (RelationId and ScheduleId
         ' both 0), or names this schedule, and its FilterType equals the alert type. The sort
         ' groups the rows by definition, and within a group it puts schedule-specific rows first
         ' and then higher RelationIds. As a result, the first row of each definition is its most
         ' specific one.
         Dim lMatchingFilters = (From f In m_AlertFilters
                                 Where ((f.RelationId = lRelationId AndAlso f.RelationId <> 0) OrElse
                                        (f.RelationId = 0 AndAlso f.ScheduleId = 0) OrElse
                                        (f.ScheduleId = lScheduleId AndAlso f.ScheduleId <> 0)
                                       ) And
                                        f.FilterType = lAlertType
                                 Order By f.AlertDefnId, f.ScheduleId Descending, f.RelationId Descending
                                 Select f).ToList()

         If cSPI.cMELRADEXLog.LogIsActive Then
            cSPI.cMELRADEXLog.InsertMsg(String.Format("AlertType={0}, ScheduleId={1}, RelationId={2}, MatchingFilters.Count={3:n0}",
                             CType(NewAlert.AlertType, MFTEnums.AlertFilter_FilterTypes), lScheduleId, lRelationId, lMatchingFilters.Count), True, True)
         End If

         Dim lAdditionalAlertDefns As List(Of AlertFilterItem) = New List(Of AlertFilterItem)
         ' Keeps only the first, most specific filter of each definition. For example, if
         ' definition A has a disabled filter for schedule 5 and an enabled global filter, the
         ' schedule row comes first. It sets lLastAlertDefnId to A and is dropped for being
         ' disabled, and the global row is then skipped as well, so A gets nothing.
         Dim lLastAlertDefnId As Guid = Guid.Empty
         For Each lCurrentDefn In lMatchingFilters
            With lCurrentDefn
               If Not .AlertDefnId = lLastAlertDefnId Then
                  ' When the caller names definitions, filters for other definitions are ignored
                  ' and do not update lLastAlertDefnId.
                  If AlertDefnIds Is Nothing OrElse AlertDefnIds.Contains(.AlertDefnId) Then
                     lLastAlertDefnId = .AlertDefnId
                     If (.Flags And AlertFilterFlags.IsDisabled) = 0 Then
                        lAdditionalAlertDefns.Add(lCurrentDefn)
                     End If
                  End If
               End If
            End With
         Next
         ' Alerts below Bad severity, or alerts aimed at specific definitions, are only stored
         ' when at least one definition wants them. Bad-or-worse alerts with no AlertDefnIds are
         ' always stored, even when no filter matches.
         If NewAlert.EventSeverity < CInt(MELRADEXBase.EventSeverity.Bad) OrElse AlertDefnIds IsNot Nothing Then
            If lAdditionalAlertDefns.Count = 0 Then
               Exit Try
            End If
         End If

         ' The counters go up before the insert. If the save then throws, they are left one higher
         ' than the table until GetAlertStatistics recounts.
         If NewAlert.IsResolved Then
            _NumCurrentResolvedAlerts += 1
         Else
            _NumCurrentAlerts += 1
         End If

         With m_cSyncCommon.cSyncDBAccess
            ' Takes the next AlertId from the "AlertId" control number before the insert, and
            ' narrows it to Integer.
            NewAlert.AlertId = CInt(.ControlNumIncrement("AlertId", 1, False, 0, 0))
            ' A short-lived context saves only this one row, so no other pending entity changes
            ' are written with it.
            Using cDBCtx = .CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
               cDBCtx.Alerts.Add(NewAlert)
               .SaveChanges(cDBCtx)
            End Using
         End With
         If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(NewAlert.ToString(), True, True)
         ' Set before routing, so a failure while queuing to destinations still returns True
         ' because the row already exists.
         lResult = True

         ' Each remaining filter represents one distinct definition, so an alert is queued at most
         ' once per destination here.
         For Each lCurrentDefn In lAdditionalAlertDefns
            Dim lAlertDestination As AlertDestination = Nothing
            ' A filter whose definition is missing from m_AlertDestinations is skipped without
            ' notice. This can happen when filters were reloaded for specific relations but the
            ' definitions were not.
            If m_AlertDestinations.TryGetValue(lCurrentDefn.AlertDefnId, lAlertDestination) Then
               Dim lAlertDefn = lAlertDestination.AlertDefn
               Dim lAlert = New AlertItem(NewAlert)

               Dim lFilterType As MFTEnums.AlertFilter_FilterTypes = CType(lCurrentDefn.FilterType,
                                          MFTEnums.AlertFilter_FilterTypes)
               ' For the four "any" filter types, FilterValue 0 means the alert is sent without
               ' delay. Every other filter type, and any nonzero FilterValue, goes on to the delay
               ' logic below.
               Select Case lFilterType
                  Case MFTEnums.AlertFilter_FilterTypes.EalrtFilter_Any_Relations,
                       MFTEnums.AlertFilter_FilterTypes.AlertFilter_AnyRoot,
                       MFTEnums.AlertFilter_FilterTypes.AlertFilter_AnyDirectory,
                       MFTEnums.AlertFilter_FilterTypes.AlertFilter_AnyFile

                     If lCurrentDefn.FilterValue = 0 OrElse AlertDefnIds IsNot Nothing Then
                        lAlertDestination.AlertsToSend.Add(lAlert)
                        If cSPI.cMELRADEXLog.LogIsActive Then
                           cSPI.cMELRADEXLog.InsertMsg(String.Format("Ready to send AlertName={0}, AlertsToSend={1:n0}, DelayedAlerts={2:n0}",
                                                          lAlertDefn.AlertName,
                                                          lAlertDestination.AlertsToSend.Count,
                                                          lAlertDestination.DelayedAlerts.Count), True, True)
                        End If
                        ' Skips the delay handling, so this alert is never also added to
                        ' DelayedAlerts.
                        Continue For
                     End If
               End Select

               ' An alert that matches an already delayed one on relation, schedule, both roots,
               ' folder, file name, severity and type is not queued again. Repeats within the
               ' delay window therefore produce a single notice, although each repeat is still
               ' stored in the table.
               If Not (From a In lAlertDestination.DelayedAlerts
                       Where a.RelationId = NewAlert.RelationId AndAlso
                             a.ScheduleId = NewAlert.ScheduleId AndAlso
                             a.SourceRootId = NewAlert.SourceRootId AndAlso
                             a.DestRootId = NewAlert.DestRootId AndAlso
                             a.FolderId = NewAlert.FolderId AndAlso
                             a.FileName = NewAlert.FileName AndAlso
                             a.EventSeverity = NewAlert.EventSeverity AndAlso
                             a.AlertType = NewAlert.AlertType
                       Select True).FirstOrDefault() Then
                  ' FilterValue is a number of minutes. For example, a value of 15 at 10:00 UTC
                  ' gives a DelayExpireTime of 10:15 UTC, and a value of 0 for a non-"any" type
                  ' expires at once and moves on the next QueueDelayedAlerts pass.
                  lAlert.DelayExpireTime = DateTime.UtcNow.AddMinutes(lCurrentDefn.FilterValue)
                  lAlertDestination.DelayedAlerts.Add(lAlert)
                  ' Keeps the next-check time at the earliest pending expiry, so
                  ' QueueDelayedAlerts does not wait past this alert.
                  If lAlert.DelayExpireTime < m_NextAlertTimeToCheck Then
                     m_NextAlertTimeToCheck = lAlert.DelayExpireTime
                  End If
                  If cSPI.cMELRADEXLog.LogIsActive Then
                     cSPI.cMELRADEXLog.InsertMsg(String.Format("Delaying AlertName={0}, AlertsToSend={1:n0}, DelayedAlerts={2:n0}, DelayExpireTime.ToLocalTime={3}",
                                                        lAlertDefn.AlertName,
                                                        lAlertDestination.AlertsToSend.Count,
                                                        lAlertDestination.DelayedAlerts.Count,
                                                        lAlert.DelayExpireTime.ToLocalTime()), True, True)
                  End If
               End If
            End If
         Next

         If cSPI.cMELRADEXLog.LogIsActive Then
            cSPI.cMELRADEXLog.InsertMsg(String.Format("NumCurrentAlerts={0:n0}, NumCurrentResolvedAlerts={1:n0}",
                                            NumCurrentAlerts, NumCurrentResolvedAlerts), True, True)
         End If

      Catch ex As Exception
         SPI_AssertNotify(ex, "", "")
      Finally
         cSPI.MELRADEXExit(lMELRADEXProvider)
      End Try

      Return lResult

   End Function

   ''' <summary>
   ''' Reloads the filter list and, when needed, the destination map from the database. An empty
   ''' RelationIds loads every filter and always rebuilds the destinations. A non-empty list loads
   ''' only the filters that are relevant to those relations and the current schedule. Errors are
   ''' reported, not thrown.
   ''' </summary>
   Public Sub LoadAlertFilters(RelationIds As List(Of Integer))

      Const REFRESH_FALSE As Boolean = False

      Dim lMELRADEXProvider As Integer

      Try
         lMELRADEXProvider = cSPI.MELRADEXEnter(ModuleName & ".LoadAlertFilters", MELRADEXBase.EnterExitTraceLevels.Normal)

         ' create temporary DB context, so we don't have to worry about saving/refreshing anything
         With m_cSyncCommon.cSyncDBAccess
            Using lDBCtx As SureSyncEntities = .CreateDBContext(IsolationLevel.ReadCommitted, 0, REFRESH_FALSE)

               ' The filter list is always replaced in full, so filters from an earlier load for
               ' other relations do not survive.
               If RelationIds.Count = 0 Then
                  ' if RelationIds is empty, load filters for all relations
                  m_AlertFilters =
                     EntityHelper.ExecuteLinqQuery(Function()

                                                      Return (From a In lDBCtx.AlertFilters
                                                              Select New AlertFilterItem With {.AlertDefnId = a.AlertDefnId,
                                                                                               .FilterType = a.FilterType,
                                                                                               .FilterValue = a.FilterValue,
                                                                                               .Flags = a.Flags,
                                                                                               .RelationId = a.RelationId,
                                                                                                .ScheduleId = a.ScheduleId}).ToList()

                                                   End Function,
                                         NameOf(m_AlertFilters)) ' load everything
               Else
                  ' if RelationIds is not empty, load filters for only those RelationIds
                  ' If jobs are also scheduled, include global filters for those schedules (lScheduleId <> 0)
                  Dim lScheduleId As Integer = m_cSyncCommon.ScheduleId
                  ' Same normalization as WriteAlert. A negative schedule id becomes 0, which
                  ' turns off the schedule-specific clause below.
                  If lScheduleId < 0 Then lScheduleId = 0
                  m_AlertFilters =
                  EntityHelper.ExecuteLinqQuery(Function()

                                                   ' Keeps filters for the listed relations, global
                                                   ' filters (RelationId and ScheduleId both 0), and
                                                   ' filters for the current schedule when it is
                                                   ' nonzero. This is the same set WriteAlert can match
                                                   ' for these relations.
                                                   Dim lAlertFilters = From a In lDBCtx.AlertFilters
                                                                       Where (RelationIds.Contains(a.RelationId) OrElse
                                                                              (a.RelationId = 0 And
                                                                               a.ScheduleId = 0) OrElse
                                                                              (a.ScheduleId = lScheduleId AndAlso
                                                                               lScheduleId <> 0)
                                                                             )
                                                                       Order By a.RelationId

                                                   ' Projects the rows into AlertFilterItem inside the
                                                   ' query, so the list holds plain items rather than
                                                   ' entities tied to the short-lived context.
                                                   Return (From a In lAlertFilters
                                                           Select New AlertFilterItem With {.AlertDefnId = a.AlertDefnId,
                                                                                            .FilterType = a.FilterType,
                                                                                            .FilterValue = a.FilterValue,
                                                                                            .Flags = a.Flags,
                                                                                            .RelationId = a.RelationId,
                                                                                             .ScheduleId = a.ScheduleId}).ToList()

                                                End Function,
                                      NameOf(m_AlertFilters))
               End If

               ' if m_AlertDestinations is Nothing, then load if for all relations
               '   OR if all relations are to be loaded then load if for all relations
               If m_AlertDestinations Is Nothing OrElse RelationIds.Count = 0 Then
                  ' Rebuilding the map replaces every AlertDestination. Any alerts still queued in
                  ' the old AlertsToSend or DelayedAlerts lists are dropped with it. ToDictionary
                  ' throws if two definitions share an AlertDefnId.
                  m_AlertDestinations =
                     EntityHelper.ExecuteLinqQuery(Function()

                                                      Return (From a In lDBCtx.AlertDefns
                                                              Select New AlertDestination With {.AlertDefn = a}
                                                                     ).ToDictionary(Function(x) x.AlertDefn.AlertDefnId)

                                                   End Function,
                                          NameOf(m_AlertDestinations))

               End If
            End Using
         End With

      Catch ex As Exception
         SPI_AssertNotify(ex, "", "")
      Finally
         cSPI.MELRADEXExit(lMELRADEXProvider)
      End Try

   End Sub

   ''' <summary>
   ''' Moves delayed alerts into their destination's AlertsToSend when their time has passed, or all
   ''' of them when QueueAll is set. It also recomputes m_NextAlertTimeToCheck from the alerts that
   ''' stay behind. The return value is never set to True.
   ''' </summary>
   Public Function QueueDelayedAlerts(QueueAll As Boolean) As Boolean
      Dim lResult As Boolean = False

      ' This is the fast path. Before the earliest known expiry, and without QueueAll, nothing can
      ' be due, so the scan is skipped.
      If DateTime.UtcNow >= m_NextAlertTimeToCheck OrElse QueueAll Then
         Dim lMELRADEXProvider As Integer

         Try
            lMELRADEXProvider = cSPI.MELRADEXEnter(ModuleName & ".QueueDelayedAlerts", MELRADEXBase.EnterExitTraceLevels.Normal)
            Dim lCurrentTime As DateTime = DateTime.UtcNow
            ' Reset to the maximum so the loop below can lower it to the earliest expiry among the
            ' alerts that stay delayed. If none remain, it stays at DBDateSafeMax until WriteAlert
            ' lowers it.
            m_NextAlertTimeToCheck = DBDateSafeMax

            For Each lCurrentDest In m_AlertDestinations.Values
               ' Walks backwards so that RemoveAt does not shift the items that are still to be
               ' visited.
               For lIndex = lCurrentDest.DelayedAlerts.Count - 1 To 0 Step -1
                  Dim lAlert = lCurrentDest.DelayedAlerts(lIndex)
                  ' A single timestamp taken before the loop gives every destination the same
                  ' cut-off.
                  If QueueAll OrElse lCurrentTime >= lAlert.DelayExpireTime Then
                     lCurrentDest.AlertsToSend.Add(lAlert)
                     lCurrentDest.DelayedAlerts.RemoveAt(lIndex)
                     If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg(String.Format("Ready to send AlertName={0}, AlertType={1}",
                                                        lCurrentDest.AlertDefn.AlertName,
                                                        CType(lAlert.AlertType, MFTEnums.AlertFilter_FilterTypes)), True, True)
                     End If

                  ElseIf lAlert.DelayExpireTime < m_NextAlertTimeToCheck Then
                     ' Only alerts that stay delayed take part in the new minimum.
                     m_NextAlertTimeToCheck = lAlert.DelayExpireTime
                  End If
               Next
            Next

         Catch ex As Exception
            ' Unlike WriteAlert, failures here are rethrown to the caller after they are reported.
            SPI_AssertErrAttach(ex, "", "")
            Throw
         Finally
            cSPI.MELRADEXExit(lMELRADEXProvider)
         End Try
      End If

      Return lResult

   End Function

   ''' <summary>
   ''' Marks matching unresolved alerts as resolved in the database, and removes matching queued
   ''' alerts from every destination. For AnyRoot, the match is on schedule, relation and root pair.
   ''' For other types, folder and file name must match too. It returns AnyRoot, along with every
   ''' destination's definition id, only when an AnyRoot resolve changed rows. Otherwise it returns
   ''' 0 and an empty list.
   ''' </summary>
   Public Function AlertSatisfied(AlertType As MFTEnums.AlertFilter_FilterTypes,
      ScheduleId As Integer,
      RelationId As Integer,
      SourceRootId As Guid,
      DestRootId As Guid,
      FolderId As Int64,
      FileName As String,
      ByRef AlertDefnIds As List(Of Guid)) As MFTEnums.AlertFilter_FilterTypes

      ' A value of 0 tells the caller that no root-level resolution took place.
      Dim lReturn As MFTEnums.AlertFilter_FilterTypes = CType(0, MFTEnums.AlertFilter_FilterTypes)
      ' The caller always gets a fresh, empty list, even when nothing matches.
      AlertDefnIds = New List(Of Guid)()

      Dim lMELRADEXProvider As Integer

      Try
         lMELRADEXProvider = cSPI.MELRADEXEnter(ModuleName & ".AlertSatisfied", MELRADEXBase.EnterExitTraceLevels.Normal)
         ' Negative schedule ids are treated as 0, so they match the same rows as a job with no
         ' schedule.
         If ScheduleId < 0 Then ScheduleId = 0
         If cSPI.cMELRADEXLog.LogIsActive Then
            cSPI.cMELRADEXLog.InsertMsg(String.Format("AlertType={0}, ScheduleId={1}, RelationId={2}, DestRootId={3}, FolderId={4:n0}", AlertType, ScheduleId, RelationId, DestRootId, FolderId) &
                              vbCrLf & "FileName=" & FileName, True, True)
         End If

         With m_cSyncCommon.cSyncDBAccess
            ' don't do entry refresh, since we don't want any changes already made
            ' to get saved unwittingly
            Using lDBCtx As SureSyncEntities = .CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
               Dim lNumRowsAffected As Integer
               ' Root-level alerts cover a whole root pair, so every open alert of this type for
               ' the pair is closed whatever its folder or file.
               If AlertType = MFTEnums.AlertFilter_FilterTypes.AlertFilter_AnyRoot Then
                  lNumRowsAffected = .ExecuteSqlCommand(lDBCtx,
                                                        "Update Alerts " &
                                                        "Set IsResolved=1, ResolvedByUser=@P0 " &
                                                        "Where IsResolved=0 and AlertType=@P1 and ScheduleId=@P2 and RelationId=@P3 and SourceRootId=@P4 and DestRootId=@P5 ",
                                                        UserAndMachineNames,
                                                        CInt(AlertType),
                                                        ScheduleId,
                                                        RelationId,
                                                        SourceRootId,
                                                        DestRootId)
               Else
                  ' File-level alerts are closed only for the exact folder id and file name. The
                  ' values bind in order to @P0 through @P7.
                  lNumRowsAffected = .ExecuteSqlCommand(lDBCtx,
                                                        "Update Alerts " &
                                                        "Set IsResolved=1, ResolvedByUser=@P0 " &
                                                        "Where IsResolved=0 and AlertType=@P1 and ScheduleId=@P2 and RelationId=@P3 and SourceRootId=@P4 and DestRootId=@P5 and FolderId=@P6 and FileName=@P7 ",
                                                        UserAndMachineNames,
                                                        CInt(AlertType),
                                                        ScheduleId,
                                                        RelationId,
                                                        SourceRootId,
                                                        DestRootId,
                                                        FolderId,
                                                        FileName)

               End If

               ' Moves the resolved rows from the open count to the resolved count. For example,
               ' with 4 open and 1 resolved, resolving 3 rows gives 1 open and 4 resolved.
               _NumCurrentResolvedAlerts += lNumRowsAffected
               _NumCurrentAlerts -= lNumRowsAffected

               ' The in-memory queues are trimmed so that a problem already cleared in the
               ' database is not sent later. This match leaves out SourceRootId, which the SQL
               ' update includes.
               For Each lAlertDest In m_AlertDestinations.Values

                  ' search Delayed Alerts
                  For lIndex = lAlertDest.DelayedAlerts.Count - 1 To 0 Step -1
                     Dim lDelayedAlert = lAlertDest.DelayedAlerts(lIndex)
                     ' Backward loop again, so RemoveAt keeps the remaining indexes valid.
                     If lDelayedAlert.AlertType = CInt(AlertType) AndAlso
                        lDelayedAlert.ScheduleId = ScheduleId AndAlso
                        lDelayedAlert.RelationId = RelationId AndAlso
                        lDelayedAlert.DestRootId = DestRootId Then
                        If AlertType = MFTEnums.AlertFilter_FilterTypes.AlertFilter_AnyRoot OrElse
                        (lDelayedAlert.FolderId = FolderId AndAlso lDelayedAlert.FileName = FileName) Then
                           lAlertDest.DelayedAlerts.RemoveAt(lIndex)
                        End If
                     End If
                  Next

                  ' search Alerts to send
                  For lIndex = lAlertDest.AlertsToSend.Count - 1 To 0 Step -1
                     Dim lAlertToSend = lAlertDest.AlertsToSend(lIndex)
                     ' Same test as for DelayedAlerts, applied to alerts that are already due.
                     ' These are removed before SendPendingAlerts formats them.
                     If lAlertToSend.AlertType = CInt(AlertType) AndAlso
                        lAlertToSend.ScheduleId = ScheduleId AndAlso
                        lAlertToSend.RelationId = RelationId AndAlso
                        lAlertToSend.DestRootId = DestRootId Then
                        If AlertType = MFTEnums.AlertFilter_FilterTypes.AlertFilter_AnyRoot OrElse
                        (lAlertToSend.FolderId = FolderId AndAlso lAlertToSend.FileName = FileName) Then
                           lAlertDest.AlertsToSend.RemoveAt(lIndex)
                        End If
                     End If
                  Next

                  ' Every loaded destination's definition is added, not just those whose filters
                  ' matched the original alert.
                  If lNumRowsAffected > 0 AndAlso
                     AlertType = MFTEnums.AlertFilter_FilterTypes.AlertFilter_AnyRoot Then
                     lReturn = MFTEnums.AlertFilter_FilterTypes.AlertFilter_AnyRoot
                     AlertDefnIds.Add(lAlertDest.AlertDefn.AlertDefnId)
                  End If
               Next

            End Using
         End With

      Catch ex As Exception
         SPI_AssertErrAttach(ex, "", "")
         Throw
      Finally
         cSPI.MELRADEXExit(lMELRADEXProvider)
      End Try

      Return lReturn

   End Function

   ''' <summary>
   ''' Sends one message per destination that has due alerts, after QueueDelayedAlerts has moved the
   ''' expired delayed alerts, or all of them when SendDelayedAlso is set. Alerts are listed oldest
   ''' first and grouped under job headers taken from RelationNames. Each alert can also be written
   ''' to the event log. Each destination's send list is emptied whether or not sending works.
   ''' </summary>
   Public Sub SendPendingAlerts(SendDelayedAlso As Boolean,
                                PackageName As String,
                                RelationNames As Dictionary(Of Int32, String))

      Dim lMELRADEXProvider As Integer

      Try
         lMELRADEXProvider = cSPI.MELRADEXEnter(ModuleName & ".SendPendingAlerts", MELRADEXBase.EnterExitTraceLevels.Normal)

         ' This must run first, so that delayed alerts that are due are included in this send.
         QueueDelayedAlerts(SendDelayedAlso)

         With m_cSyncCommon.cSyncDBAccess
            Using lDBCtx As SureSyncEntities = .CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
               ' Built once and used as the email subject, the first line of each body and the
               ' first line of each event-log entry.
               Dim lSubject As String =
                  String.Format("{0} Alerts: '{1}' on {2}",
                                cSPI.ProductName,
                                PackageName,
                                MachineName.LocalMachine.ComputerName)

               For Each lAlertDest In m_AlertDestinations.Values

                  If cSPI.cMELRADEXLog.LogIsActive Then
                     cSPI.cMELRADEXLog.InsertMsg(String.Format("AlertDefnId={0}, AlertsToSend={1:n0}, DelayedAlerts={2:n0}",
                                                     lAlertDest.AlertDefn.AlertDefnId,
                                                     lAlertDest.AlertsToSend.Count,
                                                     lAlertDest.DelayedAlerts.Count), True, True)
                  End If
                  ' Destinations with nothing due produce no email, even if they still hold
                  ' delayed alerts.
                  If lAlertDest.AlertsToSend.Count = 0 Then Continue For

                  ' The capacity is only a starting size, and the builder grows as needed. Each
                  ' body line ends with a Tab followed by CRLF.
                  Dim lBody As New Text.StringBuilder(16192)
                  With lBody
                     .Append(lSubject)
                     .Append(ControlChars.Tab)
                     .Append(vbCrLf)
                  End With
                  ' Starts at -1, so the first alert with any other relation id triggers the
                  ' header check.
                  Dim lLastRelationId As Int32 = -1
                  ' Sorting by EventTime instead of by relation means the header repeats whenever
                  ' relations interleave. For relations 3, 3, 5, 3 in time order, headers come
                  ' before the first, third and fourth alerts.
                  lAlertDest.AlertsToSend =
                        (From a In lAlertDest.AlertsToSend
                         Order By a.EventTime
                         Select a).ToList()
                  For Each lAlert In lAlertDest.AlertsToSend
                     ' Each alert gets its own event-log text, separate from the combined email
                     ' body.
                     Dim lEventLogBody As Text.StringBuilder = New Text.StringBuilder(4096)
                     lEventLogBody.Append(lSubject)
                     lEventLogBody.Append(vbCrLf)

                     ' A header is written only when the name is known and differs from
                     ' PackageName ignoring case. lLastRelationId advances either way, so an
                     ' unnamed relation does not bring back the previous header.
                     If lAlert.RelationId <> lLastRelationId Then
                        If lAlert.RelationId <> -1 AndAlso RelationNames.ContainsKey(lAlert.RelationId) Then
                           Dim lRelationName As String = RelationNames(lAlert.RelationId)
                           If Not lRelationName.ToUpperInvariant = PackageName.ToUpperInvariant Then
                              lBody.AppendFormat("Alerts from job ""{0}"":", lRelationName)
                              lBody.Append(ControlChars.Tab)
                              lBody.Append(vbCrLf)

                              lBody.Append(ControlChars.Tab)
                              lBody.Append(vbCrLf)

                              lEventLogBody.AppendFormat("Alerts from job ""{0}"":", lRelationName)
                              lEventLogBody.Append(vbCrLf)
                           End If
                        End If
                        lLastRelationId = lAlert.RelationId
                     End If

                     ' EventTime is stored in UTC and shown in local time using the general
                     ' date/time format.
                     lBody.AppendFormat("{0:G}", lAlert.EventTime.ToLocalTime())
                     lBody.Append(ControlChars.Tab)
                     lBody.Append(vbCrLf)
                     If lAlert.IsResolved Then
                        lBody.AppendFormat("RESOLVED: Alert Type={0}", AlertFilter_FilterTypeName(CType(lAlert.AlertType,
                                        MFTEnums.AlertFilter_FilterTypes)))
                     Else
                        lBody.AppendFormat("Alert Type={0}", AlertFilter_FilterTypeName(CType(lAlert.AlertType,
                                        MFTEnums.AlertFilter_FilterTypes)))
                     End If
                     lBody.Append(ControlChars.Tab)
                     lBody.Append(vbCrLf)

                     If lAlert.IsResolved Then
                        lEventLogBody.AppendFormat("RESOLVED: Alert Type={0}", AlertFilter_FilterTypeName(CType(lAlert.AlertType,
                                        MFTEnums.AlertFilter_FilterTypes)))
                     Else
                        lEventLogBody.AppendFormat("Alert Type={0}, Severity={1}", AlertFilter_FilterTypeName(CType(lAlert.AlertType,
                                                MFTEnums.AlertFilter_FilterTypes)), CType(lAlert.EventSeverity, MELRADEXBase.EventSeverity))
                     End If
                     lEventLogBody.Append(vbCrLf)
                     lEventLogBody.Append(vbCrLf)

                     ' Maps severity to a body prefix and an event-log level. Fatal or worse gives
                     ' "Job Aborted:" and Error. Bad or worse gives "Warning:", and Info or worse
                     ' gives "Exception:", both as Warning. Anything lower gives "Information:"
                     ' and Information.
                     Dim lSeverity As EventLogEntryType = EventLogEntryType.Warning
                     If lAlert.EventSeverity >= CInt(MELRADEXBase.EventSeverity.Fatal) Then
                        lBody.Append("Job Aborted: ")
                        lSeverity = EventLogEntryType.Error
                     ElseIf lAlert.EventSeverity >= CInt(MELRADEXBase.EventSeverity.Bad) Then
                        lBody.Append("Warning: ")
                     ElseIf lAlert.EventSeverity >= CInt(MELRADEXBase.EventSeverity.Info) Then
                        lBody.Append("Exception: ")
                     Else
                        lBody.Append("Information: ")
                        lSeverity = EventLogEntryType.Information
                     End If
                     lEventLogBody.Append(lAlert.Message)
                     ' A trailing CRLF is dropped so the tab-and-CRLF appended later does not add
                     ' a blank line. A message that is only CRLF adds no text. Inner CRLFs become
                     ' Tab plus CRLF to match the body's line endings.
                     If lAlert.Message.EndsWith(vbCrLf) Then
                        If Len(lAlert.Message) > 2 Then lBody.Append(Replace(lAlert.Message.Substring(0, lAlert.Message.Length - 2), vbCrLf, vbTab & vbCrLf))
                     Else
                           lBody.Append(Replace(lAlert.Message, vbCrLf, vbTab & vbCrLf))
                     End If

                     ' The path line is added only when DisplayPath is non-empty.
                     If Len(lAlert.DisplayPath) > 0 Then
                        lBody.Append(ControlChars.Tab)
                        lBody.Append(vbCrLf)
                        lBody.Append("Path: ")
                        lBody.Append(lAlert.DisplayPath)

                        lEventLogBody.Append(vbCrLf)
                        lEventLogBody.Append("Path: ")
                        lEventLogBody.Append(lAlert.DisplayPath)
                     End If

                     ' The event-log entry is written as each alert is formatted, before any email
                     ' attempt, and it uses the alert type as the event id.
                     If (lAlertDest.AlertDefn.Flags And AlertDefnFlags.IsEventLogAlert) <> 0 Then
                        SyncCommon.g_cSPIW.SPI_LogEvent(lEventLogBody.ToString(), lSeverity, lAlert.AlertType)
                     End If
                     lBody.Append(ControlChars.Tab)
                     lBody.Append(vbCrLf)
                     lBody.Append(vbCrLf)

                  Next

                  ' Trailing line that points the reader to the product log.
                  lBody.AppendFormat("See the {0} log for additional details. ", cSPI.ProductName)

                  Try
                     Dim lAlertDefn = lAlertDest.AlertDefn
                     ' When email is suppressed, the full message is written only to the trace
                     ' log. The send list is still cleared in Finally.
                     If (lAlertDefn.Flags And AlertDefnFlags.IsEMailAlertSuppressed) <> 0 Then
                        ' Don't send the email
                        cSPI.cMELRADEXLog.InsertMsg("Sending alert suppressed for: " & lAlertDefn.AlertAddresses &
                                                ", Subject=" & lSubject & vbCrLf & "Msg=" & lBody.ToString(), True, True)

                     Else

                        cSPI.cMELRADEXLog.InsertMsg("Sending alert to: " & lAlertDefn.AlertAddresses &
                                               ", Subject=" & lSubject & vbCrLf & "Msg=" & lBody.ToString(), True, True)
                        ' The SMTP settings are read for each destination from the profile named
                        ' by the definition's SMTPProfileId.
                        Dim lSMTPRow = EntityHelper.ExecuteLinqQuery(Function()

                                                                         Return (From s In lDBCtx.SmtpProfiles
                                                                                 Where s.SMTPProfileId = lAlertDefn.SMTPProfileId
                                                                                 Select s).FirstOrDefault()

                                                                      End Function,
                                                                      "SMTPRow")

                        ' A missing profile raises an error, which the inner Catch reports.
                        ' Processing then goes on to the next destination.
                        If lSMTPRow Is Nothing Then
                           Throw New Exception(String.Format(SPI_Msg(3723), lAlertDefn.SMTPProfileId))
                        End If

                        ' Null register values are passed as empty strings.
                        Dim lSMTPRegister1 As String = If(lSMTPRow.SmtpRegister1 Is Nothing, "", lSMTPRow.SmtpRegister1)
                        Dim lSMTPRegister2 As String = If(lSMTPRow.SmtpRegister2 Is Nothing, "", lSMTPRow.SmtpRegister2)

                        Using lSendEmail = New SendEMail(cSPI)
                           lSendEmail.CopyToSender = False
                           Dim lResult As String = ""
                           ' SSL is enabled only when the profile's IsSsl flag is set.
                           If (lSMTPRow.Flags And SmtpProfileFlags.IsSsl) <> 0 Then
                              lSendEmail.EnableSsl = True
                           End If
                           ' A False return becomes an exception that carries the addresses and
                           ' the text returned in lResult, so it goes through the same reporting
                           ' path as the other send failures.
                           If Not lSendEmail.SendEmail(lResult,
                                                       lBody.ToString(),
                                                       lAlertDefn.AlertAddresses,
                                                       Nothing,
                                                       lSubject,
                                                       lSMTPRow.SenderAddress,
                                                       lSMTPRow.SenderName,
                                                       lSMTPRow.ReplyAddress,
                                                       lSMTPRow.SmtpAddress,
                                                       lSMTPRegister1,
                                                       lSMTPRegister2,
                                                       lSMTPRow.SmtpPort,
                                                       "",
                                                       0) Then
                              Throw New ApplicationException(SPI_Msg(3324) & lAlertDefn.AlertAddresses & vbCrLf & lResult)
                           End If
                        End Using
                     End If

                  Catch ex As Exception
                     ' if email fails, still want to adjust states of alerts to indicate noted
                     SPI_AssertNotify(ex, "Unable to send SureSync Alert message. ", "")
                  Finally
                     ' Runs after success, suppression or failure alike, so failed alerts are not
                     ' retried by a later call. DelayedAlerts is left as it is.
                     lAlertDest.AlertsToSend.Clear()
                  End Try

               Next
            End Using
         End With

      Catch ex As Exception
         ' Errors outside the per-destination email block, such as opening the context, are
         ' rethrown.
         SPI_AssertErrAttach(ex, "", "")
         Throw
      Finally
         cSPI.MELRADEXExit(lMELRADEXProvider)
      End Try
   End Sub

   ''' <summary>
   ''' Counts a schedule's alerts relative to LastStartTime. The result holds resolved and
   ''' unresolved alerts at or after that time, and all alerts before it. It also resets the running
   ''' counters to these database values. A schedule id of 0 or below returns all zeros and leaves
   ''' the counters untouched.
   ''' </summary>
   Public Function GetAlertStatistics(ScheduleId As Integer, LastStartTime As DateTime) As AlertStatistics
      Dim lMELRADEXProvider As Integer
      Dim lAlertStatistics As AlertStatistics = New AlertStatistics()

      Try
         lMELRADEXProvider = cSPI.MELRADEXEnter(ModuleName & ".GetAlertStatistics", MELRADEXBase.EnterExitTraceLevels.Normal)

         ' Skips the database entirely. The statistics object keeps its default zero values.
         If ScheduleId <= 0 Then Exit Try

         If LastStartTime < DBDateZero Then
            ' if schedule is adding/modifying after a job start, then it's possible
            ' the supplied schedule last stopped is zero
            LastStartTime = DBDateZero
         End If

         With m_cSyncCommon.cSyncDBAccess
            ' don't do entry refresh, since we don't want any changes already made
            ' to get saved unwittingly
            Using lDBCtx As SureSyncEntities = .CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
               ' Each count is a separate query on the short-lived context, so the three totals
               ' can reflect slightly different moments if other writers are active.
               Dim lNumResolvedAlerts As Integer =
                   EntityHelper.ExecuteLinqQuery(Function()

                                                    Return (From a In lDBCtx.Alerts
                                                            Where a.ScheduleId = ScheduleId AndAlso
                                                            a.EventTime >= LastStartTime AndAlso
                                                            a.IsResolved
                                                            Select a).Count()

                                                 End Function,
                                       "NumResolvedAlerts")

               Dim lNumUnresolvedAlerts As Integer =
                      EntityHelper.ExecuteLinqQuery(Function()

                                                       Return (From a In lDBCtx.Alerts
                                                               Where a.ScheduleId = ScheduleId AndAlso
                                                               a.EventTime >= LastStartTime AndAlso
                                                               Not a.IsResolved
                                                               Select a).Count()

                                                    End Function,
                                          "NumUnresolvedAlerts")

               ' Prior alerts are counted whether resolved or not, so they cover everything before
               ' the current run.
               Dim lPriorAlerts As Integer =
                     EntityHelper.ExecuteLinqQuery(Function()

                                                      Return (From a In lDBCtx.Alerts
                                                              Where a.ScheduleId = ScheduleId AndAlso
                                                              a.EventTime < LastStartTime
                                                              Select a).Count()

                                                   End Function,
                                         "PriorAlerts")

               With lAlertStatistics
                  .NumCurrentAlerts = lNumUnresolvedAlerts
                  .NumCurrentResolvedAlerts = lNumResolvedAlerts
                  .PriorAlerts = lPriorAlerts
                  ' Overwriting the counters corrects any drift from the increments made by
                  ' WriteAlert and the adjustments made by AlertSatisfied.
                  _NumCurrentAlerts = .NumCurrentAlerts
                  _NumCurrentResolvedAlerts = .NumCurrentResolvedAlerts
                  If cSPI.cMELRADEXLog.LogIsActive Then
                     cSPI.cMELRADEXLog.InsertMsg(String.Format("NumCurrentAlerts={0:n0}, NumCurrentResolvedAlerts={1:n0}, PriorAlerts={2:n0}",
                                                     .NumCurrentAlerts, .NumCurrentResolvedAlerts, .PriorAlerts), True, True)
                  End If
               End With

            End Using
         End With

      Catch ex As Exception
         SPI_AssertErrAttach(ex, "", "")
         Throw
      Finally
         cSPI.MELRADEXExit(lMELRADEXProvider)
      End Try

      Return lAlertStatistics

   End Function

   ''' <summary>
   ''' Resolves every open AnyRoot alert for the given relation and destination root, across all
   ''' schedules and source roots, in the name of "System". If rows changed and the local agent and
   ''' scheduler are both up, it refreshes the statistics and sends an alert status command. The
   ''' in-memory send queues are not touched.
   ''' </summary>
   Public Sub VerifiedRootOnline(RelationId As Integer, DestRootId As Guid)
      Dim lMELRADEXProvider As Integer

      Try
         lMELRADEXProvider = cSPI.MELRADEXEnter(ModuleName & ".VerifiedRootOnline", MELRADEXBase.EnterExitTraceLevels.Normal)

         With m_cSyncCommon.cSyncDBAccess
            Const REFRESH_FALSE As Boolean = False
            ' don't do entry refresh, since we don't want any changes already made
            ' to get saved unwittingly
            Using lDBCtx As SureSyncEntities = .CreateDBContext(IsolationLevel.ReadCommitted, 0, REFRESH_FALSE)
               ' The entities are loaded and edited through the change tracker rather than updated
               ' with direct SQL. SaveChanges therefore reports how many rows actually changed.
               Dim lAlertsToSatisfy =
                  EntityHelper.ExecuteLinqQuery(Function()

                                                   Return (From a In lDBCtx.Alerts
                                                           Where a.RelationId = RelationId AndAlso
                                                                 a.DestRootId = DestRootId AndAlso
                                                                 a.AlertType = CShort(MFTEnums.AlertFilter_FilterTypes.AlertFilter_AnyRoot) AndAlso
                                                                 Not a.IsResolved
                                                           ).ToList()

                                                End Function,
                                                "AlertsToSatisfy")
               ' If the list is empty, SaveChanges writes nothing and returns 0, so no status is
               ' sent.
               For Each lAlert In lAlertsToSatisfy
                  lAlert.IsResolved = True
                  lAlert.ResolvedByUser = "System"
               Next
               ' A status is pushed only when something was resolved and a connected local agent
               ' and an active local scheduler can receive it.
               If .SaveChanges(lDBCtx) > 0 AndAlso m_cSyncCommon.LocalAgent IsNot Nothing AndAlso
                  m_cSyncCommon.LocalAgent.StatusConnected AndAlso m_cSyncCommon.LocalSchedulerIsActive Then
                  ' Recounting first updates the running counters before the status command is
                  ' sent.
                  GetAlertStatistics(m_cSyncCommon.ScheduleId, m_cSyncCommon.SchedLastStarted)
                  ' The command carries only identifying data for the current schedule and job.
                  ' ExData is left empty and no flags are set.
                  Dim lRequest As New CommandRequest With {.CommandType = CommandRequest.CommandTypes.OutgoingAlertStatus,
                                                            .DBGuid = New Guid(m_cSyncCommon.GetDatabaseGUID(False)),
                                                            .ExData = Nothing,
                                                            .Flags = CType(0, CommandRequest.CommandFlags),
                                                            .RequestId = Guid.NewGuid(),
                                                            .ScheduleId = m_cSyncCommon.ScheduleId,
                                                            .JobKey = m_cSyncCommon.JobKey}
                  m_cSyncCommon.LocalAgent.StatusSendCommand(lRequest)
               End If
            End Using
         End With

      Catch ex As Exception
         SPI_AssertErrAttach(ex, "", "")
         Throw
      Finally
         cSPI.MELRADEXExit(lMELRADEXProvider)
      End Try

   End Sub

End Class
