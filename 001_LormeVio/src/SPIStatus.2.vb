' Merges status reports from publishers into a job subscription's running status, and finds or
' creates the per-publisher status packages kept on a subscription. SavePublisherStatus takes the
' subscription's write lock and applies lock add, update and remove entries to the subscription's
' lock table. It then folds the report into PublisherCurrentStatus. For remote reports, when the
' stored flags carry a given bit, it also keeps one entry per machine in EndpointClientStatus and
' rebuilds the job statistics as totals over those entries. GetStatusPkgForPublisher keys packages
' by schedule and job, and it touches the same subscription state, so it must run under that same
' lock.
Imports LandaRia
Imports LandaRia.MELRADEXBase
Imports ZendaTec.MELRADEXEnumerations
Imports ZendaTec
Imports ZendaTec.SPIClientSvcShared
Imports ZendaTec.BatchPubSub
Imports ZendaTec.SPIStatusIntf
Imports AltaNix
Imports AltaNix.NodeStateInfoShrd
Imports SPIDBLib.SPIDBNodeShrd
Imports ValriRiaLib.SPICfgSettingsMgr
Imports ValriRiaLib.SPICfgComServiceMgr
Imports SPIStdBaseWLib
Imports SPIStdBaseWLib.ModuleInfoShrd

Imports System.Threading
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports Microsoft.VisualBasic.MyServices
Imports System.Reflection

Partial Public Class MELRADEXStatus
    Inherits MELRADEXServiceBase
#Region "Status Management"
    ''' <summary>
    ''' Accepts the status changes from a publisher belonging to this node and merges it with the latest version of status. Also
    ''' applies any status change requests to the publishers.
    ''' </summary>
    ''' <param name="PubInfoWrapper">Contains the status changes from the publisher and the Subscription for that publisher we are
    ''' merging the status into.</param>
    ''' <remarks>Should be called with no locks on Control.PublisherStatus or a deadlock will result.</remarks>
    Private Function SavePublisherStatus(ByVal PubInfoWrapper As PubInfoWrapper) As Boolean
        ' Handle returned by the trace enter call. The Finally block passes it to MELRADEXExit, so
        ' the exit is recorded even when an exception is rethrown.
        Dim MELRADEXTrace As Integer
        ' Set only when a lock entry with an empty LockId arrives in this report, and it becomes
        ' the function's return value.
        Dim PublisherHasNewLocks As Boolean = False

        Try
            MELRADEXTrace = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, MELRADEXBase.EnterExitTraceLevels.WorkTasks)
            Dim JobSub As Subscription = PubInfoWrapper.JobPubSub
            Dim PublisherInfo As PublisherInfo = PubInfoWrapper.PublisherInfo

            ' The whole merge runs under the subscription's write lock. Using releases the lock on
            ' both normal exit and exception, before the Finally block records the trace exit.
            Using MELRADEXReaderWriterWait.CreateWriteLock(JobSub.SubscriptionLock)
                Dim IsPublisherLocalToFIO As Boolean

                ' Compares against this computer's name, ignoring case. The result decides whether
                ' a report is tracked per machine below and whether DB connection info may be
                ' replaced.
                IsPublisherLocalToFIO = (PublisherInfo.PublisherMachine.Equals(MachineName.LocalMachine.ComputerName, StringComparison.InvariantCultureIgnoreCase))

                If PublisherInfo.LockStatuses IsNot Nothing Then
                    ' Lock entries are applied in the order the publisher sent them, and that
                    ' order matters for the reset marker below.
                    For Each PubLockStatus As LockStatus In PublisherInfo.LockStatuses
                        With PubLockStatus
                            ' An empty LockId acts as a reset marker. The table is emptied and the
                            ' loop continues, so entries after the marker rebuild the table and
                            ' entries before it are lost. For example, the list A, empty, B leaves
                            ' only B.
                            If .LockId = Guid.Empty Then
                                ' If the publisher doesn't send any lock key entries to FIO it means no locks are in use.
                                JobSub.PublisherLockStatus.Clear()    ' full list of locks is being updated
                                PublisherHasNewLocks = True           ' avoid extra status send action
                                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("PublisherLockStatus cleared to prepare for full lock list refresh from SyncFiles.", True, True)
                            Else
                                ' An empty file name means the lock is gone. Removing a LockId
                                ' that is not in the table does nothing.
                                If Len(.FileName) = 0 Then
                                    If JobSub.PublisherLockStatus.ContainsKey(.LockId) Then
                                        If cSPI.cMELRADEXLog.LogIsActive Then
                                            cSPI.cMELRADEXLog.InsertMsg(String.Format("Deleting LockId={0}, JobKey={1}, for Publisher JobId={2}", .LockId, .JobKey, PublisherInfo.JobId.ToString), True, True)
                                        End If
                                        JobSub.PublisherLockStatus.Remove(.LockId)
                                    End If
                                Else
                                    ' The timestamp is written onto the incoming object itself,
                                    ' and that same object is what gets stored in the table.
                                    PubLockStatus.NextLockTestTime = Date.UtcNow
                                    ' An existing LockId is replaced whole, not merged, and a new
                                    ' one is added, so the table holds at most one entry per
                                    ' LockId.
                                    If JobSub.PublisherLockStatus.ContainsKey(.LockId) Then
                                        JobSub.PublisherLockStatus(.LockId) = PubLockStatus
                                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Updated LockId={0}, JobKey={1}, for Publisher JobId={2}", .LockId, .JobKey, PublisherInfo.JobId.ToString), True, True)
                                    Else
                                        JobSub.PublisherLockStatus.Add(.LockId, PubLockStatus)
                                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Added LockId={0}, JobKey={1}, for Publisher JobId={2}", .LockId, .JobKey, PublisherInfo.JobId.ToString), True, True)
                                    End If
                                End If
                            End If
                        End With
                    Next
                End If

                ' If the current status is nothing we are going to set it to whatever we have received.
                If JobSub.PublisherCurrentStatus Is Nothing Then JobSub.PublisherCurrentStatus = PublisherInfo.Clone(CType(16127, PublisherInfo.StatusChangeFlags))

                With JobSub.PublisherCurrentStatus
                    ' The counter reset happens only when the incoming flags carry bit value 4 and
                    ' the report is either remote or comes from a FileIO publisher.
                    If (CInt(PublisherInfo.Flags) And 4) <> 0 Then
                        If Not IsPublisherLocalToFIO OrElse PublisherInfo.PublisherType = MELRADEXProgramIds.SPIFileIOPublisher Then
                            ' EndpointCounterClearTime holds the next reset moment. After a reset
                            ' it becomes the next local midnight expressed in UTC. For example, a
                            ' report at 15:00 local moves it to the coming 00:00 local, so at most
                            ' one reset happens per local day, on the first qualifying report
                            ' after midnight.
                            If Date.Compare(Date.UtcNow, JobSub.EndpointCounterClearTime) > 0 Then    ' clear end point statistics every day
                                JobSub.EndpointCounterClearTime = Today.AddDays(1).ToUniversalTime()

                                ' Only one statistics form is reset: the L form when it exists,
                                ' otherwise the plain form.
                                If .JobStatisticsL IsNot Nothing Then
                                    .JobStatisticsL = New JobStatisticsL()
                                Else
                                    .JobStatistics = New JobStatistics()
                                End If
                                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Cleared Endpoint statistics for JobId={0}", .JobId), True, True)
                            End If
                        End If
                    End If

                    ' FileIO publishers overwrite the identity fields of the current status
                    ' directly. All other publishers take the Else branch further down.
                    If PublisherInfo.PublisherType = MELRADEXProgramIds.SPIFileIOPublisher Then
                        ' Connection info and DBGuid are copied only when the report carries
                        ' connection info, so a report without it keeps the previous values.
                        If PublisherInfo.DBConnectInfo IsNot Nothing Then
                            .DBConnectInfo = PublisherInfo.DBConnectInfo.Clone()
                            .DBGuid = PublisherInfo.DBGuid
                        End If

                        ' The stored flags are masked by the constant and then ORed with the
                        ' incoming flags. Every bit the publisher sets is therefore kept, while
                        ' stored bits outside the mask are cleared unless the publisher sets them
                        ' again.
                        .Flags = (.Flags And CType(-98, StatusPackage.StatusPkg_Flags)) Or PublisherInfo.Flags
                        .JobDisplayId = PublisherInfo.JobDisplayId
                        .JobId = PublisherInfo.JobId
                        .Messages = PublisherInfo.Messages
                        .PublisherDetailLevel = PublisherInfo.PublisherDetailLevel
                        .PublisherMachine = PublisherInfo.PublisherMachine
                        .PublisherType = PublisherInfo.PublisherType
                        .PublisherUserId = PublisherInfo.PublisherUserId
                        .RuleSetId = PublisherInfo.RuleSetId
                        .ScanSubFolder = PublisherInfo.ScanSubFolder
                        .ScheduleId = PublisherInfo.ScheduleId
                        .JobKey = PublisherInfo.JobKey
                        ' Once true, this stays true, because this path only ORs it and never
                        ' clears it.
                        .SendImmediately = .SendImmediately Or PublisherInfo.SendImmediately

                        ' On the first job status, the incoming object is stored by reference.
                        ' After that, only ExecId, MFTExecId and Status are copied onto the stored
                        ' object, so its other fields keep their earlier values.
                        If (PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.JobStatus) <> 0 Then
                            If .JobStatus Is Nothing Then
                                .JobStatus = PublisherInfo.JobStatus
                            Else
                                .JobStatus.ExecId = PublisherInfo.JobStatus.ExecId
                                .JobStatus.MFTExecId = PublisherInfo.JobStatus.MFTExecId
                                If .JobStatus.Status <> PublisherInfo.JobStatus.Status Then
                                    .JobStatus.Status = PublisherInfo.JobStatus.Status
                                End If
                            End If
                        End If

                        ' Only selected change bits are accumulated. The two masks differ by bit
                        ' value 4, which passes through only when incoming flag bit 128 is set.
                        ' Bits already in StatusChange are never cleared here.
                        If (CInt(PublisherInfo.Flags) And 128) <> 0 Then
                            .StatusChange = .StatusChange Or (PublisherInfo.StatusChange And CType(519, PublisherInfo.StatusChangeFlags))
                        Else
                            .StatusChange = .StatusChange Or (PublisherInfo.StatusChange And CType(515, PublisherInfo.StatusChangeFlags))
                        End If
                    Else
                        ' Non-FileIO publishers: from here on the report is either merged per
                        ' machine or merged straight into the current status.
                        .ComServiceId = PublisherInfo.ComServiceId
                        If PublisherInfo.DBConnectInfo IsNot Nothing Then
                            ' Connection info is replaced only when the incoming flags have
                            ' neither bit 4 nor bit 128, or when the publisher runs on this
                            ' machine. DBGuid on the following line is copied in every case.
                            If ((CInt(PublisherInfo.Flags) And 4) = 0 AndAlso
                                (CInt(PublisherInfo.Flags) And 128) = 0) OrElse
                               IsPublisherLocalToFIO Then
                                .DBConnectInfo = PublisherInfo.DBConnectInfo.Clone()
                            End If
                        End If

                        .DBGuid = PublisherInfo.DBGuid

                        ' This tests the merged current-status flags, not the incoming ones, so a
                        ' bit set by an earlier report still routes a later remote report into
                        ' per-machine tracking.
                        If (CInt(.Flags) And 4) <> 0 AndAlso Not IsPublisherLocalToFIO Then
                            Dim PubInfoEndpoint As PublisherInfo = Nothing    ' tracks one running endpoint to one client machine
                            Dim PublisherInfoKey As String

                            ' Created on first use. The case-insensitive comparer and the
                            ' upper-cased key both make machine names that differ only in case
                            ' share one entry.
                            If JobSub.EndpointClientStatus Is Nothing Then JobSub.EndpointClientStatus = New Dictionary(Of String, PublisherInfo)(256, StringComparer.OrdinalIgnoreCase)
                            PublisherInfoKey = PublisherInfo.PublisherMachine.ToUpperInvariant()

                            If Not JobSub.EndpointClientStatus.TryGetValue(PublisherInfoKey, PubInfoEndpoint) Then
                                ' The first report from a machine seeds its entry with a clone
                                ' built with the wider change mask. Later reports from that
                                ' machine update the entry in place.
                                PubInfoEndpoint = PublisherInfo.Clone(CType(16383, PublisherInfo.StatusChangeFlags))
                                JobSub.EndpointClientStatus.Add(PublisherInfoKey, PubInfoEndpoint)
                            End If

                            With PubInfoEndpoint
                                ' Each optional field is copied only when its change bit is set,
                                ' so the entry keeps the last value the machine sent for any field
                                ' it did not report this time.
                                If (PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.FileActions) <> 0 Then
                                    .FileActionStatuses = PublisherInfo.FileActionStatuses
                                End If

                                If (PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.JobStatus) <> 0 Then
                                    ' The entry takes the incoming JobStatus object but keeps the
                                    ' previous ExecId and MFTExecId. Because the object is shared,
                                    ' those two writes also change PublisherInfo.JobStatus.
                                    Dim OldExecId As JobStatus = .JobStatus

                                    .JobStatus = PublisherInfo.JobStatus
                                    If OldExecId IsNot Nothing Then
                                        .JobStatus.ExecId = OldExecId.ExecId
                                        .JobStatus.MFTExecId = OldExecId.MFTExecId
                                    End If
                                End If

                                ' Same mask-then-OR merge as for FileIO publishers, but with a
                                ' different mask, so a different set of stored bits survives.
                                .Flags = (.Flags And CType(101, StatusPackage.StatusPkg_Flags)) Or PublisherInfo.Flags
                                .JobDisplayId = PublisherInfo.JobDisplayId
                                .JobId = PublisherInfo.JobId

                                If (PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.JobStatistics) <> 0 Then
                                    .JobStatistics = PublisherInfo.JobStatistics
                                End If

                                If (PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.JobStatisticsL) <> 0 Then
                                    .JobStatisticsL = PublisherInfo.JobStatisticsL
                                End If

                                .Messages = PublisherInfo.Messages

                                ' Only the first incoming change is kept, and it replaces any
                                ' earlier list. A missing or empty incoming list leaves the old
                                ' list in place.
                                If PublisherInfo.ObjectChangeList IsNot Nothing AndAlso PublisherInfo.ObjectChangeList.Count > 0 Then
                                    ' Replace the current ObjectChangeList with the latest entry.
                                    If .ObjectChangeList Is Nothing Then .ObjectChangeList = New List(Of ObjectChange)
                                    .ObjectChangeList.Clear()
                                    .ObjectChangeList.Add(PublisherInfo.ObjectChangeList(0))
                                End If

                                If (PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.PendingActions) <> 0 Then
                                    .PendingActions = PublisherInfo.PendingActions
                                End If

                                .PublisherDetailLevel = PublisherInfo.PublisherDetailLevel
                                .PublisherMachine = PublisherInfo.PublisherMachine
                                .PublisherType = PublisherInfo.PublisherType
                                .PublisherUserId = PublisherInfo.PublisherUserId

                                If (PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.QueuedForRetry) <> 0 Then
                                    .QueuedForRetry = PublisherInfo.QueuedForRetry
                                End If

                                If (PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.RelationStatistics) <> 0 Then
                                    .RelationStatistics = PublisherInfo.RelationStatistics
                                End If

                                .RuleSetId = PublisherInfo.RuleSetId
                                .ScanSubFolder = PublisherInfo.ScanSubFolder
                                .ScheduleId = PublisherInfo.ScheduleId
                                .JobKey = PublisherInfo.JobKey
                                ' Per-machine entries never keep SendImmediately set, and the
                                ' current status is cleared the same way a few lines below.
                                .SendImmediately = False
                                .StatusChange = .StatusChange Or PublisherInfo.StatusChange    ' It is possible for the same status change to come in from two different machines so we catenate it.
                            End With

                            ' Back on the current status: the job-level identity fields follow the
                            ' most recent report from any machine.
                            .RuleSetId = PublisherInfo.RuleSetId
                            .ScheduleId = PublisherInfo.ScheduleId
                            .JobKey = PublisherInfo.JobKey
                            ' This takes every bit accumulated on this machine's entry, not just
                            ' the bits in this report, so changes still pending from that machine
                            ' stay visible on the job status.
                            .StatusChange = .StatusChange Or PubInfoEndpoint.StatusChange    ' It is possible for the same status change to come in from two different machines so we catenate it.
                            .SendImmediately = False

                            .PublisherDetailLevel = PublisherInfo.PublisherDetailLevel
                            .PublisherMachine = PublisherInfo.PublisherMachine
                            .PublisherType = PublisherInfo.PublisherType
                            .PublisherUserId = PublisherInfo.PublisherUserId

                            ' Totals are rebuilt from zero over every machine entry, including the
                            ' one just updated, so repeated reports never double count. For
                            ' example, machines reporting FilesScanned of 10 and 15 give 25, and a
                            ' later report of 12 from the first machine gives 27. Machines with no
                            ' statistics add nothing.
                            If (PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.JobStatistics) <> 0 Then
                                .JobStatistics = New JobStatistics
                                .StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.JobStatistics

                                With .JobStatistics
                                    ' Gather stats from all endpoint clients and add their totals.
                                    For Each EndpointCli As PublisherInfo In JobSub.EndpointClientStatus.Values
                                        If EndpointCli.JobStatistics IsNot Nothing Then
                                            .BytesCopied += EndpointCli.JobStatistics.BytesCopied
                                            .BytesTransmitted += EndpointCli.JobStatistics.BytesTransmitted
                                            .FilesAdded += EndpointCli.JobStatistics.FilesAdded
                                            .FilesAltered += EndpointCli.JobStatistics.FilesAltered
                                            .FilesDeleted += EndpointCli.JobStatistics.FilesDeleted
                                            .FilesReplaced += EndpointCli.JobStatistics.FilesReplaced
                                            .FilesScanned += EndpointCli.JobStatistics.FilesScanned
                                            .FolderAndSubScans += EndpointCli.JobStatistics.FolderAndSubScans
                                            .FolderRootScans += EndpointCli.JobStatistics.FolderRootScans
                                            .FoldersAdded += EndpointCli.JobStatistics.FoldersAdded
                                            .FoldersAltered += EndpointCli.JobStatistics.FoldersAltered
                                            .FoldersDeleted += EndpointCli.JobStatistics.FoldersDeleted
                                            .FolderSingleScans += EndpointCli.JobStatistics.FolderSingleScans
                                            .FoldersScanned += EndpointCli.JobStatistics.FoldersScanned
                                            .JournalItemsProcessed += EndpointCli.JobStatistics.JournalItemsProcessed
                                            .JournalItemsSkipped += EndpointCli.JobStatistics.JournalItemsSkipped
                                            .NumActiveTasks += EndpointCli.JobStatistics.NumActiveTasks
                                            .NumExceptions += EndpointCli.JobStatistics.NumExceptions
                                            .NumLocks += EndpointCli.JobStatistics.NumLocks
                                            .NumQueuedForRetry += EndpointCli.JobStatistics.NumQueuedForRetry
                                            .NumQueuedTasks += EndpointCli.JobStatistics.NumQueuedTasks
                                            .NumWarnings += EndpointCli.JobStatistics.NumWarnings
                                            .QueuedFolderItems += EndpointCli.JobStatistics.QueuedFolderItems
                                            .QueuedFolderScans += EndpointCli.JobStatistics.QueuedFolderScans
                                            .QueuedJrnlEvents += EndpointCli.JobStatistics.QueuedJrnlEvents
                                        End If
                                    Next
                                End With
                            End If

                            ' The same rebuild for the L statistics, triggered only by its own
                            ' change bit. A report that carries only one form leaves the other
                            ' form's total as it was.
                            If (PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.JobStatisticsL) <> 0 Then
                                .JobStatisticsL = New JobStatisticsL
                                .StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.JobStatisticsL

                                With .JobStatisticsL
                                    ' Gather stats from all endpoint clients and add their totals.
                                    For Each EndpointCli As PublisherInfo In JobSub.EndpointClientStatus.Values
                                        If EndpointCli.JobStatisticsL IsNot Nothing Then
                                            .BytesCopied += EndpointCli.JobStatisticsL.BytesCopied
                                            .BytesTransmitted += EndpointCli.JobStatisticsL.BytesTransmitted
                                            .DataBytesCopied += EndpointCli.JobStatisticsL.DataBytesCopied
                                            .DeltaLocalBytes += EndpointCli.JobStatisticsL.DeltaLocalBytes
                                            .FileStateCompares += EndpointCli.JobStatisticsL.FileStateCompares
                                            .FoldersScanned += EndpointCli.JobStatisticsL.FoldersScanned
                                            .ItemsAdded += EndpointCli.JobStatisticsL.ItemsAdded
                                            .ItemsAltered += EndpointCli.JobStatisticsL.ItemsAltered
                                            .ItemsDeleted += EndpointCli.JobStatisticsL.ItemsDeleted
                                            .ItemsReplaced += EndpointCli.JobStatisticsL.ItemsReplaced
                                            .ItemsScanned += EndpointCli.JobStatisticsL.ItemsScanned
                                            .JournalItemsProcessed += EndpointCli.JobStatisticsL.JournalItemsProcessed
                                            .JournalItemsSkipped += EndpointCli.JobStatisticsL.JournalItemsSkipped
                                            .NumActiveActions += EndpointCli.JobStatisticsL.NumActiveActions
                                            .NumActiveFileStateScans += EndpointCli.JobStatisticsL.NumActiveFileStateScans
                                            .NumActiveFolderScans += EndpointCli.JobStatisticsL.NumActiveFolderScans
                                            .NumDelayedStateScans += EndpointCli.JobStatisticsL.NumDelayedStateScans
                                            .NumExceptions += EndpointCli.JobStatisticsL.NumExceptions
                                            .NumFileStateFolderScans += EndpointCli.JobStatisticsL.NumFileStateFolderScans
                                            .NumLocks += EndpointCli.JobStatisticsL.NumLocks
                                            .NumPendingActions += EndpointCli.JobStatisticsL.NumPendingActions
                                            .NumResolvedAlerts += EndpointCli.JobStatisticsL.NumResolvedAlerts
                                            .NumUnresolvedAlerts += EndpointCli.JobStatisticsL.NumUnresolvedAlerts
                                            .NumWarnings += EndpointCli.JobStatisticsL.NumWarnings
                                            .QueuedAlters += EndpointCli.JobStatisticsL.QueuedAlters
                                            .QueuedCopies += EndpointCli.JobStatisticsL.QueuedCopies
                                            .QueuedDeletes += EndpointCli.JobStatisticsL.QueuedDeletes
                                            .QueuedDestBytes += EndpointCli.JobStatisticsL.QueuedDestBytes
                                            .QueuedFileStateScans += EndpointCli.JobStatisticsL.QueuedFileStateScans
                                            .QueuedFolderScans += EndpointCli.JobStatisticsL.QueuedFolderScans
                                            .QueuedRetries += EndpointCli.JobStatisticsL.QueuedRetries
                                            .TotalUnresolvedAlerts += EndpointCli.JobStatisticsL.TotalUnresolvedAlerts
                                        End If
                                    Next
                                End With
                            End If
                        Else
                            ' If not local machine capture appropriate changes to a specific machine otherwise if local machine do the same thing we do 
                            ' with other FileIO publishers.
                            If (PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.FileActions) <> 0 Then
                                ' Local reports, and remote reports while the stored bit is clear,
                                ' are merged straight into the current status. The same per-field
                                ' change-bit checks apply as for per-machine entries.
                                .FileActionStatuses = PublisherInfo.FileActionStatuses
                            End If

                            If (PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.JobStatus) <> 0 Then
                                Dim OldExecId As JobStatus = .JobStatus

                                .JobStatus = PublisherInfo.JobStatus
                                ' The earlier ExecIds survive the replacement only while the
                                ' stored flags carry bit value 4. Otherwise the incoming ExecIds
                                ' stand.
                                If OldExecId IsNot Nothing AndAlso (CInt(.Flags) And 4) <> 0 Then
                                    .JobStatus.ExecId = OldExecId.ExecId
                                    .JobStatus.MFTExecId = OldExecId.MFTExecId
                                End If
                            End If

                            .Flags = (.Flags And CType(101, StatusPackage.StatusPkg_Flags)) Or PublisherInfo.Flags
                            .JobDisplayId = PublisherInfo.JobDisplayId
                            .JobId = PublisherInfo.JobId

                            If (PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.JobStatistics) <> 0 Then
                                .JobStatistics = PublisherInfo.JobStatistics
                            End If

                            If (PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.JobStatisticsL) <> 0 Then
                                .JobStatisticsL = PublisherInfo.JobStatisticsL
                            End If

                            .Messages = PublisherInfo.Messages
                            ' This field is copied only on this path. Per-machine entries and
                            ' FileIO reports do not carry it over.
                            .NumSystemUnresolvedAlerts = PublisherInfo.NumSystemUnresolvedAlerts

                            If PublisherInfo.ObjectChangeList IsNot Nothing AndAlso PublisherInfo.ObjectChangeList.Count > 0 Then
                                ' Replace the current ObjectChangeList with the latest entry.
                                If .ObjectChangeList Is Nothing Then .ObjectChangeList = New List(Of ObjectChange)
                                .ObjectChangeList.Clear()
                                .ObjectChangeList.Add(PublisherInfo.ObjectChangeList(0))
                            End If

                            If (PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.PendingActions) <> 0 Then
                                .PendingActions = PublisherInfo.PendingActions
                            End If

                            .PublisherDetailLevel = PublisherInfo.PublisherDetailLevel
                            .PublisherMachine = PublisherInfo.PublisherMachine
                            .PublisherType = PublisherInfo.PublisherType
                            .PublisherUserId = PublisherInfo.PublisherUserId

                            If (PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.QueuedForRetry) <> 0 Then
                                .QueuedForRetry = PublisherInfo.QueuedForRetry
                            End If

                            If (PublisherInfo.StatusChange And PublisherInfo.StatusChangeFlags.RelationStatistics) <> 0 Then
                                .RelationStatistics = PublisherInfo.RelationStatistics
                            End If
                            .RuleSetId = PublisherInfo.RuleSetId
                            .ScanSubFolder = PublisherInfo.ScanSubFolder
                            .ScheduleId = PublisherInfo.ScheduleId
                            .JobKey = PublisherInfo.JobKey
                            ' Unlike the per-machine path, SendImmediately is ORed in here, so a
                            ' request from a local publisher to send at once is kept.
                            .SendImmediately = .SendImmediately Or PublisherInfo.SendImmediately
                            .StatusChange = .StatusChange Or PublisherInfo.StatusChange    ' It is possible for the same status change to come in from two different machines so we catenate it.
                        End If
                    End If
                End With
            End Using
        Catch ex As Exception
            ' Exception details are attached and the same exception is rethrown. By this point
            ' Using has already released the write lock.
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(MELRADEXTrace)
        End Try

        ' True tells the caller that this call rebuilt the lock table from a full list.
        Return PublisherHasNewLocks
    End Function

    ''' <summary>
    ''' Adds a status package to the SubItem.PublisherStatus() array if it has not yet been added.
    ''' </summary>
    ''' <param name="SubItem">The SubItem that the status package will be added to.</param>
    ''' <param name="StatusPkg">A reference to the status packet. If not set the PublisherStatus() is searched for the appropriate
    ''' status package and if it is not found it is added.</param>
    ''' <param name="PublisherInfo">This information is used to either add the status package if it does not exists, or if a new
    ''' PublisherInfo is received it updates the information like detail level.</param>
    ''' <remarks>Should be called with SubItem.SubscriptionLock locked.</remarks>
    Private Sub GetStatusPkgForPublisher(ByVal SubItem As Subscription, ByRef StatusPkg As StatusPackage, ByVal PublisherInfo As PublisherInfo)
        With SubItem
            ' The dictionary is created on first use, so the lookup below never runs against
            ' Nothing.
            If .PublisherStatus Is Nothing Then .PublisherStatus = New Dictionary(Of String, StatusPackage)

            ' A package passed in by the caller is used as is, with no lookup. Only Nothing
            ' triggers a lookup or creation, and the found or new package is handed back through
            ' the ByRef parameter.
            If StatusPkg Is Nothing Then
                ' The key joins schedule and job. For example, ScheduleId 7 and job Guid G give
                ' "7|G", so the same job running under two schedules gets two separate packages.
                Dim StatusPubKey As String = CStr(PublisherInfo.ScheduleId) & "|" & PublisherInfo.JobId.ToString
                ' The index is the schedule of the publisher that produced the status. If the publisher is running at multiple
                ' endpoints there is a schedule per end point and stuff in the same schedule that is periodically getting
                ' the status sent to the CSM.

                If Not .PublisherStatus.TryGetValue(StatusPubKey, StatusPkg) Then
                    ' If it doesn't exist create a new status package
                    StatusPkg = New StatusPackage
                    With StatusPkg
                        ' A new package gets a fresh RequestId, is marked as having pending
                        ' changes, and starts from the publisher's flags, job, type and machine.
                        .RequestId = Guid.NewGuid
                        .ChangesPending = True
                        .Flags = PublisherInfo.Flags
                        .JobId = PublisherInfo.JobId
                        .PublisherType = PublisherInfo.PublisherType
                        .PublisherMachine = PublisherInfo.PublisherMachine
                        .LastChangeDate = Date.UtcNow
                    End With
                    ' TryGetValue has just missed, so Add meets no existing key, provided the
                    ' caller keeps other threads out of the dictionary.
                    .PublisherStatus.Add(StatusPubKey, StatusPkg)
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("GetStatusPkgForPublisher created new StatusPackage for Publisher Key={0}" & Environment.NewLine & "    Subscriber Key={1}, StatusPkg.RequestId={2}", StatusPubKey, .Key, StatusPkg.RequestId), True, True)
                End If
            End If

            ' Non-FileIO publishers refresh flags, type, detail level and change date on every
            ' call, even for an existing package. FileIO packages keep the values set at creation
            ' and never get a detail level here.
            If PublisherInfo.PublisherType <> MELRADEXProgramIds.SPIFileIOPublisher Then
                With StatusPkg
                    .Flags = PublisherInfo.Flags
                    .PublisherType = PublisherInfo.PublisherType
                    .PublisherDetailLevel = PublisherInfo.PublisherDetailLevel
                    .LastChangeDate = Date.UtcNow
                End With
            End If
        End With
    End Sub
#End Region

End Class
