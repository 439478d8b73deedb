' Folds one publisher's latest PublisherInfo into the StatusPackage kept for one subscriber's
' Subscription, copying only the groups that the request's DetailsNeeded flags ask for and
' filtering on the request's JobId and/or DBGuid, where Guid.Empty in the request accepts any
' publisher. The package-based routines compare or copy a group of values, OR the matching
' StatusChangeFlags bit into the package, set its ChangesPending, and then mark the Subscription
' changed with a UTC LastUpdateTime. PassObjectChanges collects the changes this subscriber may
' see into a caller-supplied list, which PassDetailedStatus then merges into the package, so the
' same list must reach both, with PassObjectChanges first. Several routines also write back into
' PublisherInfo or the Subscription's Request, so those objects are shared state rather than
' read-only inputs. A small wrapper class bundles what an asynchronous worker needs.
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.Security
Imports System.Security.AccessControl
Imports System.Data.SqlClient
Imports LandaRia.MELRADEXBase
Imports SPIStdBaseWLib.SPIBaseW
Imports ElvaVo.MELRADEXEnums
Imports ZendaTec.MELRADEXEnumerations
Imports SPIDBLib.SPIDBFile
Imports SPIDBLib
Imports SPIDBReadWriteShared
Imports SPIComServiceSetLib.SPIComServiceSets
Imports ValriRiaLib.ValriRia

''' <summary>
''' Uses the SPIComServiceBase to offer an up-to-date representation of 
''' the Subscription Information and FileLists for all Publishers, and 
''' their available SPI displaying programs, like Agent, Admin, and Scheduler.
''' </summary>
''' <remarks>
''' SPIStatus functions in the same fashion as the SPIOperations Class and the SPILicense Class.
''' Svcs are Svcs, regardless of the interface. Since the SPIComServiceBase captures all of the
''' client support requirements, this class can focus on the specifics of is services and leave the
''' mechanics of WebSvc, WcfSvc, and CommSvc to SPIComServiceBase.
''' </remarks>
Partial Public Class MELRADEXStatus
    Inherits AltaNix.MELRADEXServiceBase
    Implements ZendaTec.ISPIStatus
    Implements IDisposable

    ''' <summary>
    ''' Merges the detail groups (object changes, file action statuses, pending actions, retry
    ''' queue) into the package. Within this file only PassObjectChanges adds to NewChangeList, so
    ''' if it has not run first with the same list, the object-change branch here sees Count = 0 and
    ''' is skipped.
    ''' </summary>
    Private Sub PassDetailedStatus(SubItem As Subscription, PublisherInfo As ZendaTec.PublisherInfo, StatusPkg As ZendaTec.StatusPackage, NewChangeList As List(Of ZendaTec.ObjectChange))
        With SubItem
            ' Enters if file action status was requested, or if object changes were requested and
            ' there is at least one to pass; object changes alone with an empty list do nothing.
            If (.Request.DetailsNeeded And ZendaTec.MELRADEXEnumerations.DetailedStatusFlags.FileActionStatus) <> 0 OrElse
               (((.Request.DetailsNeeded And ZendaTec.MELRADEXEnumerations.DetailedStatusFlags.ObjectChanges) <> 0) AndAlso NewChangeList.Count > 0) Then

                ' An empty request JobId accepts every job; otherwise the publisher must be
                ' running exactly the requested job.
                If PublisherInfo.JobId = .Request.JobId OrElse .Request.JobId = Guid.Empty Then

                    ' Same rule for the database: Guid.Empty in the request matches any publisher
                    ' DBGuid.
                    If .Request.DBGuid = Guid.Empty OrElse .Request.DBGuid = PublisherInfo.DBGuid Then
                        ' Called before any StatusPkg member is read or written on this path, as
                        ' in the other Pass routines.
                        GetStatusPkgForPublisher(SubItem, StatusPkg, PublisherInfo)

                        If (.Request.DetailsNeeded And ZendaTec.MELRADEXEnumerations.DetailedStatusFlags.ObjectChanges) <> 0 AndAlso NewChangeList.Count > 0 Then
                            With StatusPkg
                                ' A package that has never carried object changes gets an empty
                                ' list, so the removal loop and AddRange below always have a list
                                ' to work on.
                                If .ObjectChangeList Is Nothing Then .ObjectChangeList = New List(Of ZendaTec.ObjectChange)

                                ' Walks backwards so RemoveAt does not shift the indexes still to
                                ' be visited; a forward loop would skip the item after each
                                ' removal.
                                For Ndx = .ObjectChangeList.Count - 1 To 0 Step -1

                                    ' Matches by reference (Is), not by value. Example: package
                                    ' list [A, B, C] and new list [B, D]: B is removed, giving [A,
                                    ' C], then AddRange gives [A, C, B, D], so B is not doubled
                                    ' and moves to the end.
                                    If NewChangeList.Where(Function(o) o Is .ObjectChangeList(Ndx)).Select(Function(o) True).FirstOrDefault Then
                                        StatusPkg.ObjectChangeList.RemoveAt(Ndx)
                                    End If
                                Next Ndx

                                ' Every entry in NewChangeList ends up in the package, after any
                                ' identical references were taken out above.
                                .ObjectChangeList.AddRange(NewChangeList)
                                .StatusChange = .StatusChange Or ZendaTec.PublisherInfo.StatusChangeFlags.ObjectChange
                                .ChangesPending = True
                                If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Updated  ObjectChangeList.", True, True)
                            End With
                        End If
                        ' Each of the three arrays below is resized to the publisher's upper
                        ' bound, so the package array ends with the same length and any older,
                        ' longer content is dropped.
                        If (.Request.DetailsNeeded And ZendaTec.MELRADEXEnumerations.DetailedStatusFlags.FileActionStatus) <> 0 Then
                            With StatusPkg
                                If PublisherInfo.FileActionStatuses IsNot Nothing Then
                                    ' ReDim without Preserve discards the previous package array;
                                    ' elements are then filled one by one with Clone so the
                                    ' package holds its own copies.
                                    ReDim .FileActionStatuses(UBound(PublisherInfo.FileActionStatuses))
                                    For I = 0 To UBound(PublisherInfo.FileActionStatuses)
                                        .FileActionStatuses(I) = PublisherInfo.FileActionStatuses(I).Clone
                                    Next I
                                    .StatusChange = .StatusChange Or ZendaTec.PublisherInfo.StatusChangeFlags.FileActionStatuses
                                    .ChangesPending = True
                                    If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Updated  FileActionStatuses.", True, True)
                                End If

                                If PublisherInfo.PendingActions IsNot Nothing Then
                                    ReDim .PendingActions(UBound(PublisherInfo.PendingActions))
                                    For I = 0 To UBound(PublisherInfo.PendingActions)
                                        .PendingActions(I) = PublisherInfo.PendingActions(I).Clone
                                    Next I
                                    .StatusChange = .StatusChange Or ZendaTec.PublisherInfo.StatusChangeFlags.PendingActions
                                    .ChangesPending = True
                                    If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Updated  PendingActions.", True, True)
                                End If

                                If PublisherInfo.QueuedForRetry IsNot Nothing Then
                                    ReDim .QueuedForRetry(UBound(PublisherInfo.QueuedForRetry))
                                    For I = 0 To UBound(PublisherInfo.QueuedForRetry)
                                        ' Unlike the two arrays above, QueuedForRetry elements are
                                        ' assigned as they stand, without Clone.
                                        .QueuedForRetry(I) = PublisherInfo.QueuedForRetry(I)
                                    Next I
                                    .StatusChange = .StatusChange Or ZendaTec.PublisherInfo.StatusChangeFlags.QueuedForRetry
                                    .ChangesPending = True
                                    If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Updated  QueuedForRetry.", True, True)
                                End If
                            End With
                        End If
                        ' The Subscription is flagged whenever the package has ChangesPending,
                        ' which also covers changes left pending from an earlier call.
                        If StatusPkg.ChangesPending Then
                            SubItem.ChangesPending = True
                            SubItem.LastUpdateTime = Date.UtcNow
                        End If
                    End If

                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Collects, into NewChangeList, the publisher's object changes that this subscriber is allowed
    ''' to see. It sets ChangesPending and LastUpdateTime on the Subscription directly; StatusPkg is
    ''' not touched here.
    ''' </summary>
    Private Sub PassObjectChanges(SubItem As Subscription, PublisherInfo As ZendaTec.PublisherInfo, StatusPkg As ZendaTec.StatusPackage, NewChangeList As List(Of ZendaTec.ObjectChange))
        With SubItem
            ' Pass ObjectChange(s) if present
            If PublisherInfo.ObjectChange IsNot Nothing OrElse PublisherInfo.ObjectChangeList IsNot Nothing Then

                ' Only the DBGuid filter applies here; JobId is not checked for object changes.
                If PublisherInfo.DBGuid = .Request.DBGuid OrElse .Request.DBGuid = Guid.Empty Then

                    If ((.Request.DetailsNeeded) And ZendaTec.MELRADEXEnumerations.DetailedStatusFlags.ObjectChanges) <> 0 Then

                        ' Skips only the case where the publisher is updating its master, the
                        ' subscriber is a Client, and the publisher is not the JobScheduler; any
                        ' one of those being false lets the changes through.
                        If ((PublisherInfo.Flags And ZendaTec.PublisherInfo.PubInfoFlags.UpdatingMaster) = 0) OrElse
                        (.Request.SubscriberType <> MELRADEXProgramIds.Client) OrElse (PublisherInfo.PublisherType = MELRADEXProgramIds.JobScheduler) Then
                            ' Tracks whether at least one change was passed, so the log line is
                            ' written once per call rather than once per change.
                            Dim DidUpdate = False
                            If PublisherInfo.ObjectChangeList Is Nothing Then
                                PublisherInfo.ObjectChangeList = New List(Of ZendaTec.ObjectChange)
                            End If
                            ' Moves the single pending ObjectChange into the list and clears it,
                            ' so it is added to ObjectChangeList only once even though this
                            ' routine runs for many subscriptions. The list itself is not cleared
                            ' here, so every entry in it is offered again on each call.
                            If PublisherInfo.ObjectChange IsNot Nothing Then
                                PublisherInfo.ObjectChangeList.Add(PublisherInfo.ObjectChange)
                                PublisherInfo.ObjectChange = Nothing
                            End If
                            For Each Chg In PublisherInfo.ObjectChangeList
                                ' A change with no EndpointClients is for everyone, and non-Gizmo
                                ' subscribers get all changes; a Gizmo subscriber gets a targeted
                                ' change only if its RequestorMachine, upper-cased, is in
                                ' EndpointClients.
                                If Chg.EndpointClients Is Nothing OrElse Chg.EndpointClients.Count = 0 OrElse
                               .Request.SubscriberType <> MELRADEXProgramIds.Gizmo OrElse Chg.EndpointClients.Contains(.Request.RequestorMachine.ToUpperInvariant) Then

                                    ' A Gizmo subscriber further receives only changes flagged
                                    ' IsDbStateChange; every other subscriber type passes this
                                    ' test.
                                    If .Request.SubscriberType <> MELRADEXProgramIds.Gizmo OrElse (Chg.Flags And ZendaTec.ObjectChange.ObjectChangeFlags.IsDbStateChange) <> 0 Then

                                        ' Writes into the shared ObjectChange object itself, so
                                        ' the stamp is visible to everyone else who holds that
                                        ' same change.
                                        Chg.PublisherType = PublisherInfo.PublisherType

                                        NewChangeList.Add(Chg)
                                        .ChangesPending = True
                                        .LastUpdateTime = Date.UtcNow
                                        DidUpdate = True
                                    End If
                                End If
                            Next Chg

                            If DidUpdate AndAlso SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
                                SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Updated  ObjectChanges.", True, True)
                            End If
                        End If
                    End If
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Copies the publisher's DBConnectInfo, including its permissions, into the package when
    ''' PublisherDbInfo is requested and the job filter matches.
    ''' </summary>
    Private Sub PassDatabaseInfo(SubItem As Subscription, PublisherInfo As ZendaTec.PublisherInfo, StatusPkg As ZendaTec.StatusPackage)
        With SubItem
            If (.Request.DetailsNeeded And ZendaTec.MELRADEXEnumerations.DetailedStatusFlags.PublisherDbInfo) = 0 Then Exit Sub

            ' Empty request JobId accepts any job; no DBGuid filter applies in this routine.
            If PublisherInfo.JobId <> .Request.JobId AndAlso .Request.JobId <> Guid.Empty Then Exit Sub

            ' Convert Dictionary in PublisherInfo to arrays in DBConnectInfo
            If PublisherInfo.PermissionsDictionary IsNot Nothing Then
                ' Creates DBConnectInfo on the PublisherInfo itself, so the publisher object is
                ' changed by this call.
                If PublisherInfo.DBConnectInfo Is Nothing Then
                    PublisherInfo.DBConnectInfo = New ZendaTec.DBConnectInfo
                End If
                ' Keys and Values of the same unchanged Dictionary enumerate in matching order, so
                ' PermissionsGroups(i) pairs with PermissionsGranted(i).
                PublisherInfo.DBConnectInfo.PermissionsGroups = PublisherInfo.PermissionsDictionary.Keys.ToArray
                PublisherInfo.DBConnectInfo.PermissionsGranted = CType(PublisherInfo.PermissionsDictionary.Values.ToArray, ZendaTec.MELRADEXEnumerations.PermissionGrantedFlags())

            End If

            ' Copy updates DBConnectInfo to StatusPkg
            If PublisherInfo.DBConnectInfo Is Nothing Then Exit Sub

            ' While a non-scheduler publisher is updating its master, only a requestor on the same
            ' machine (case-insensitive name compare) receives its DBConnectInfo.
            If PublisherInfo.PublisherType <> MELRADEXProgramIds.JobScheduler AndAlso (PublisherInfo.Flags And ZendaTec.PublisherInfo.PubInfoFlags.UpdatingMaster) <> 0 _
            AndAlso Not PublisherInfo.PublisherMachine.Equals(.Request.RequestorMachine, StringComparison.InvariantCultureIgnoreCase) Then Exit Sub

            ' Called before any StatusPkg member is read or written on this path.
            GetStatusPkgForPublisher(SubItem, StatusPkg, PublisherInfo)
            With StatusPkg
                ' The package gets a clone the first time, so later changes to the publisher's
                ' object do not reach into the package.
                If .DBConnectInfo Is Nothing Then
                    .DBConnectInfo = PublisherInfo.DBConnectInfo.Clone
                    .StatusChange = .StatusChange Or ZendaTec.PublisherInfo.StatusChangeFlags.DBConnectInfo
                    .ChangesPending = True
                Else
                    ' After the first copy, only a change of DBGuid triggers a fresh clone; other
                    ' DBConnectInfo differences under the same DBGuid are not copied. Example:
                    ' package DBGuid G1, publisher G1 with new permissions: nothing is copied and
                    ' no change flag is set.
                    If .DBConnectInfo.DBGuid <> PublisherInfo.DBConnectInfo.DBGuid Then
                        .DBConnectInfo = PublisherInfo.DBConnectInfo.Clone
                        .StatusChange = .StatusChange Or ZendaTec.PublisherInfo.StatusChangeFlags.DBConnectInfo
                        .ChangesPending = True
                    End If
                End If
                ' Also true if ChangesPending was already set on the package before this call,
                ' which flags the Subscription again.
                If .ChangesPending Then
                    SubItem.ChangesPending = True
                    SubItem.LastUpdateTime = Date.UtcNow
                    If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Updated  DBConnectInfo.", True, True)
                End If
            End With
        End With
    End Sub

    ''' <summary>
    ''' Copies basic identity, messages, job status and statistics into the package. Returns False
    ''' when the publisher cannot yet be matched to a database/job, or when scheduler status is
    ''' being held back; returns True otherwise, including when the request filters this publisher
    ''' out.
    ''' </summary>
    Private Function PassSummaryInfo(SubItem As Subscription, PublisherInfo As ZendaTec.PublisherInfo, StatusPkg As ZendaTec.StatusPackage) As Boolean
        PassSummaryInfo = False

        If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("PassSummaryInfo ", True, True)

        With SubItem
            ' Applies only to a subscriber that has pinned neither a database nor a job.
            If .Request.DBGuid = Guid.Empty AndAlso .Request.JobId = Guid.Empty Then
                ' In VB, AndAlso binds tighter than OrElse, so this reads: DBGuid is empty, or
                ' (JobId is empty and there are no object changes). A publisher with an empty
                ' DBGuid therefore always exits here with False.
                If PublisherInfo.DBGuid = Guid.Empty OrElse PublisherInfo.JobId = Guid.Empty AndAlso
                (PublisherInfo.ObjectChangeList Is Nothing OrElse PublisherInfo.ObjectChangeList.Count = 0) Then
                    If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
                        SPICommonSource.cSPI.cMELRADEXLog.InsertMsg($"PassSummaryInfo PublisherJobId={PublisherInfo.JobId.ToString}, RequestorJobId={.Request.RequestorJobId.ToString}, ChangesPending={.ChangesPending}", True, True)
                        SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Cannot update subscriber because publisher database and job are not yet known. ", True, True)
                    End If
                    Exit Function
                End If
                ' Binds this subscription's request to the master being updated; later calls then
                ' apply the DBGuid filter against that database.
                If (PublisherInfo.Flags And ZendaTec.PublisherInfo.PubInfoFlags.UpdatingMaster) <> 0 Then
                    .Request.DBGuid = PublisherInfo.DBGuid
                End If
            End If
            ' Not requesting SummaryInfo, or failing either the job or the database filter, ends
            ' the call as handled (True) without touching the package.
            If (.Request.DetailsNeeded And ZendaTec.MELRADEXEnumerations.DetailedStatusFlags.SummaryInfo) = 0 OrElse
                ((PublisherInfo.JobId <> .Request.JobId AndAlso .Request.JobId <> Guid.Empty) OrElse
                 ((.Request.DBGuid <> Guid.Empty) AndAlso (.Request.DBGuid <> PublisherInfo.DBGuid))) Then
                PassSummaryInfo = True
                Exit Function
            End If


            ' Called before any StatusPkg member is read or written on this path.
            GetStatusPkgForPublisher(SubItem, StatusPkg, PublisherInfo)
            With StatusPkg
                Dim SchedulerStatusChanged As Boolean = False
                If PublisherInfo.PublisherType = MELRADEXProgramIds.JobScheduler Then
                    ' Internal Property Details Flags are sent by Scheduler (JobPrep) to indicate when a JobPrep
                    ' was initiated from the package and the status when JobPrep started. 
                    ' These are the only flags sent by JobPrep and they are sent to us via StatusPkg until we have
                    ' a chance to send them to the actual VaultSvcs publisher that is running the next JobRun cycle.
                    ' Here we pass them to the current copy of the subscriber SubScriber we are going to send them.
                    Dim PropDetailsFlagsMask = PublishFlags.JobPrepInitByPkg Or PublishFlags.JobPrepOK
                    ' Replaces only the two JobPrep bits with the scheduler's values and keeps
                    ' every other bit. Example: package Flags with bits JobPrepOK plus X,
                    ' publisher with only JobPrepInitByPkg gives JobPrepInitByPkg plus X.
                    .Flags = (.Flags And Not (PropDetailsFlagsMask)) Or (PublisherInfo.Flags And PropDetailsFlagsMask)

                    If .JobStatus IsNot Nothing AndAlso PublisherInfo.JobStatus IsNot Nothing Then
                        If .JobStatus.Status <> PublisherInfo.JobStatus.Status Then

                            ' Set LastChangeData which will be used to see if JobStatus should be ignored.
                            SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Updating JobStatus in status package from  Publisher status", True, True)
                            ' Only Status is copied into the existing JobStatus object; the other
                            ' JobStatus fields keep their package values.
                            .JobStatus.Status = PublisherInfo.JobStatus.Status
                            ' LastChangeDate starts the two-minute hold used just below.
                            .LastChangeDate = Date.UtcNow
                            SchedulerStatusChanged = True

                        End If
                    ElseIf .JobStatus Is Nothing AndAlso PublisherInfo.JobStatus IsNot Nothing Then
                        SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Setting JobStatus in status package from publisher status", True, True)
                        ' Stores a reference to the publisher's JobStatus object rather than a
                        ' copy.
                        .JobStatus = PublisherInfo.JobStatus
                        .LastChangeDate = Date.UtcNow
                        SchedulerStatusChanged = True
                    End If

                End If

                ' Freeze status received from Scheduler since we are still waiting for the real Publisher to check in.
                ' This prevents a lot of flitter of status as the Scheduler changes it's status info as part of it's operations.
                If (PublisherInfo.PublisherType = MELRADEXProgramIds.JobScheduler) AndAlso (PublisherInfo.JobStatus IsNot Nothing) Then
                    ' The hold applies only while the scheduler reports the job as running, queued
                    ' or in JobPrep.
                    If PublisherInfo.JobStatus.Status = JobObjectStatus.JobRunning OrElse
                    PublisherInfo.JobStatus.Status = JobObjectStatus.JobQueued OrElse
                    PublisherInfo.JobStatus.Status = JobObjectStatus.JobPrepRunning Then

                        If .LastChangeDate > (Date.UtcNow.AddMinutes(-2)) AndAlso (SubItem.Request.SubscriberType <> MELRADEXProgramIds.AlertAdmin) AndAlso (SubItem.Request.SubscriberType <> MELRADEXProgramIds.VaultSvcs) Then
                            If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
                                SPICommonSource.cSPI.cMELRADEXLog.InsertMsg($"PassSummaryInfo PublisherJobId={PublisherInfo.JobId.ToString}, RequestorJobId={SubItem.Request.RequestorJobId.ToString}, ChangesPending={SubItem.ChangesPending}", True, True)
                                SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Ignoring scheduler status for active job.", True, True)
                            End If
                            ' Leaves with PassSummaryInfo still False, and the Flags or JobStatus
                            ' written above stay in the package without ChangesPending being set.
                            Exit Function
                        End If
                    End If
                End If


                ' The Then branch is empty on purpose: if all compared fields match nothing is
                ' copied, else all basic values are refreshed together. JobKey is copied below but
                ' is not part of the comparison, so a JobKey-only difference is not picked up.
                If .DBGuid = PublisherInfo.DBGuid AndAlso
                    .ScheduleId = PublisherInfo.ScheduleId AndAlso
                    .RuleSetId = PublisherInfo.RuleSetId AndAlso
                    .PublisherMachine = PublisherInfo.PublisherMachine AndAlso
                    .JobId = PublisherInfo.JobId AndAlso
                    .PublisherDetailLevel = PublisherInfo.PublisherDetailLevel AndAlso
                    .PublisherType = PublisherInfo.PublisherType Then
                Else
                    .DBGuid = PublisherInfo.DBGuid
                    .ScheduleId = PublisherInfo.ScheduleId
                    .JobKey = PublisherInfo.JobKey
                    .PublisherMachine = PublisherInfo.PublisherMachine
                    .JobId = PublisherInfo.JobId
                    ' The detail-level change is logged separately because it is the only basic
                    ' field with its own log line.
                    If .PublisherDetailLevel <> PublisherInfo.PublisherDetailLevel Then
                        If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg($"Changing PublisherDetailLevel from {.PublisherDetailLevel} to {PublisherInfo.PublisherDetailLevel}, JobId={PublisherInfo.JobId}", True, True)
                        .PublisherDetailLevel = PublisherInfo.PublisherDetailLevel
                    End If
                    .PublisherType = PublisherInfo.PublisherType
                    .RuleSetId = PublisherInfo.RuleSetId
                    .StatusChange = .StatusChange Or ZendaTec.PublisherInfo.StatusChangeFlags.Basic
                    .ChangesPending = True
                    If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Updated Basic values. ", True, True)
                End If

                ' A Nothing value from the publisher never clears existing package Messages; only
                ' a different non-Nothing value replaces them. ScanSubFolder below follows the
                ' same rule.
                If PublisherInfo.Messages IsNot Nothing Then
                    If .Messages <> PublisherInfo.Messages Then
                        .Messages = PublisherInfo.Messages
                        .StatusChange = .StatusChange Or ZendaTec.PublisherInfo.StatusChangeFlags.Basic
                        .ChangesPending = True
                        If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Updated Messages. ", True, True)
                    End If
                End If

                If PublisherInfo.ScanSubFolder IsNot Nothing Then
                    If Not PublisherInfo.ScanSubFolder = .ScanSubFolder Then
                        .ScanSubFolder = PublisherInfo.ScanSubFolder
                        .StatusChange = .StatusChange Or ZendaTec.PublisherInfo.StatusChangeFlags.Basic
                        .ChangesPending = True
                        If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Updated ScanSubfolder. ", True, True)
                    End If
                End If

                If PublisherInfo.JobStatus IsNot Nothing Then
                    ' SchedulerStatusChanged forces an update even if the fields compared here now
                    ' match, since the scheduler branch above may already have brought Status in
                    ' line.
                    If .JobStatus Is Nothing OrElse SchedulerStatusChanged OrElse
                    .JobStatus.CurStep <> PublisherInfo.JobStatus.CurStep OrElse
                    .JobStatus.RelationId <> PublisherInfo.JobStatus.RelationId OrElse
                    .JobStatus.JobCompletedTime <> PublisherInfo.JobStatus.JobCompletedTime OrElse
                    .JobStatus.Status <> PublisherInfo.JobStatus.Status Then
                        ' For FileChangeAgent, MergeActivity and AFAnalyzer publishers, or when
                        ' the package has no JobStatus, the whole object reference is taken; for
                        ' other types only Status is copied, so CurStep, RelationId and
                        ' JobCompletedTime in the package stay as they were.
                        If .JobStatus Is Nothing OrElse
                    PublisherInfo.PublisherType = MELRADEXProgramIds.FileChangeAgent OrElse
                    PublisherInfo.PublisherType = MELRADEXProgramIds.MergeActivity OrElse
                    PublisherInfo.PublisherType = MELRADEXProgramIds.AFAnalyzer Then

                            .JobStatus = PublisherInfo.JobStatus
                        Else
                            .JobStatus.Status = PublisherInfo.JobStatus.Status
                        End If
                        .StatusChange = .StatusChange Or ZendaTec.PublisherInfo.StatusChangeFlags.JobStatus
                        .ChangesPending = True
                        If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Updated JobStatus. ", True, True)
                    End If
                End If

                ' Client subscribers stop here and never receive JobStatistics or JobStatisticsL.
                If SubItem.Request.SubscriberType = MELRADEXProgramIds.Client Then
                    PassSummaryInfo = True
                    Exit Function
                End If
                If PublisherInfo.JobStatistics IsNot Nothing Then
                    ' Any single counter difference replaces the whole statistics object by
                    ' reference; when every listed counter is equal, nothing is copied and no flag
                    ' is set.
                    If .JobStatistics Is Nothing OrElse
                    .JobStatistics.BytesCopied <> PublisherInfo.JobStatistics.BytesCopied OrElse
                    .JobStatistics.BytesTransmitted <> PublisherInfo.JobStatistics.BytesTransmitted OrElse
                    .JobStatistics.FilesAdded <> PublisherInfo.JobStatistics.FilesAdded OrElse
                    .JobStatistics.FilesAltered <> PublisherInfo.JobStatistics.FilesAltered OrElse
                    .JobStatistics.FilesDeleted <> PublisherInfo.JobStatistics.FilesDeleted OrElse
                    .JobStatistics.FilesScanned <> PublisherInfo.JobStatistics.FilesScanned OrElse
                    .JobStatistics.FoldersAdded <> PublisherInfo.JobStatistics.FoldersAdded OrElse
                    .JobStatistics.FoldersAltered <> PublisherInfo.JobStatistics.FoldersAltered OrElse
                    .JobStatistics.FoldersDeleted <> PublisherInfo.JobStatistics.FoldersDeleted OrElse
                    .JobStatistics.FoldersScanned <> PublisherInfo.JobStatistics.FoldersScanned OrElse
                    .JobStatistics.JournalItemsProcessed <> PublisherInfo.JobStatistics.JournalItemsProcessed OrElse
                    .JobStatistics.JournalItemsSkipped <> PublisherInfo.JobStatistics.JournalItemsSkipped OrElse
                    .JobStatistics.NumActiveTasks <> PublisherInfo.JobStatistics.NumActiveTasks OrElse
                    .JobStatistics.NumExceptions <> PublisherInfo.JobStatistics.NumExceptions OrElse
                    .JobStatistics.NumLocks <> PublisherInfo.JobStatistics.NumLocks OrElse
                    .JobStatistics.NumQueuedForRetry <> PublisherInfo.JobStatistics.NumQueuedForRetry OrElse
                    .JobStatistics.NumQueuedTasks <> PublisherInfo.JobStatistics.NumQueuedTasks OrElse
                    .JobStatistics.NumWarnings <> PublisherInfo.JobStatistics.NumWarnings Then
                        .JobStatistics = PublisherInfo.JobStatistics
                        .StatusChange = .StatusChange Or ZendaTec.PublisherInfo.StatusChangeFlags.JobStatistics
                        .ChangesPending = True
                        If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Updated JobStatistics. ", True, True)
                    End If
                End If

                ' Same field-by-field test as above, applied to the JobStatisticsL counter set.
                If PublisherInfo.JobStatisticsL IsNot Nothing Then
                    If .JobStatisticsL Is Nothing OrElse
                    .JobStatisticsL.BytesCopied <> PublisherInfo.JobStatisticsL.BytesCopied OrElse
                    .JobStatisticsL.BytesTransmitted <> PublisherInfo.JobStatisticsL.BytesTransmitted OrElse
                    .JobStatisticsL.FileStateCompares <> PublisherInfo.JobStatisticsL.FileStateCompares OrElse
                    .JobStatisticsL.FoldersScanned <> PublisherInfo.JobStatisticsL.FoldersScanned OrElse
                    .JobStatisticsL.ItemsAdded <> PublisherInfo.JobStatisticsL.ItemsAdded OrElse
                    .JobStatisticsL.ItemsAltered <> PublisherInfo.JobStatisticsL.ItemsAltered OrElse
                    .JobStatisticsL.ItemsDeleted <> PublisherInfo.JobStatisticsL.ItemsDeleted OrElse
                    .JobStatisticsL.ItemsReplaced <> PublisherInfo.JobStatisticsL.ItemsReplaced OrElse
                    .JobStatisticsL.ItemsScanned <> PublisherInfo.JobStatisticsL.ItemsScanned OrElse
                    .JobStatisticsL.JournalItemsProcessed <> PublisherInfo.JobStatisticsL.JournalItemsProcessed OrElse
                    .JobStatisticsL.JournalItemsSkipped <> PublisherInfo.JobStatisticsL.JournalItemsSkipped OrElse
                    .JobStatisticsL.NumActiveActions <> PublisherInfo.JobStatisticsL.NumActiveActions OrElse
                    .JobStatisticsL.NumActiveFileStateScans <> PublisherInfo.JobStatisticsL.NumActiveFileStateScans OrElse
                    .JobStatisticsL.NumActiveFolderScans <> PublisherInfo.JobStatisticsL.NumActiveFolderScans OrElse
                    .JobStatisticsL.NumDelayedStateScans <> PublisherInfo.JobStatisticsL.NumDelayedStateScans OrElse
                    .JobStatisticsL.NumExceptions <> PublisherInfo.JobStatisticsL.NumExceptions OrElse
                    .JobStatisticsL.NumFileStateFolderScans <> PublisherInfo.JobStatisticsL.NumFileStateFolderScans OrElse
                    .JobStatisticsL.NumLocks <> PublisherInfo.JobStatisticsL.NumLocks OrElse
                    .JobStatisticsL.NumPendingActions <> PublisherInfo.JobStatisticsL.NumPendingActions OrElse
                    .JobStatisticsL.NumResolvedAlerts <> PublisherInfo.JobStatisticsL.NumResolvedAlerts OrElse
                    .JobStatisticsL.NumUnresolvedAlerts <> PublisherInfo.JobStatisticsL.NumUnresolvedAlerts OrElse
                    .JobStatisticsL.NumWarnings <> PublisherInfo.JobStatisticsL.NumWarnings OrElse
                    .JobStatisticsL.QueuedAlters <> PublisherInfo.JobStatisticsL.QueuedAlters OrElse
                    .JobStatisticsL.QueuedCopies <> PublisherInfo.JobStatisticsL.QueuedCopies OrElse
                    .JobStatisticsL.QueuedDeletes <> PublisherInfo.JobStatisticsL.QueuedDeletes OrElse
                    .JobStatisticsL.QueuedDestBytes <> PublisherInfo.JobStatisticsL.QueuedDestBytes OrElse
                    .JobStatisticsL.QueuedFileStateScans <> PublisherInfo.JobStatisticsL.QueuedFileStateScans OrElse
                    .JobStatisticsL.QueuedFolderScans <> PublisherInfo.JobStatisticsL.QueuedFolderScans OrElse
                    .JobStatisticsL.QueuedRetries <> PublisherInfo.JobStatisticsL.QueuedRetries OrElse
                    .JobStatisticsL.TotalUnresolvedAlerts <> PublisherInfo.JobStatisticsL.TotalUnresolvedAlerts Then
                        .JobStatisticsL = PublisherInfo.JobStatisticsL
                        .StatusChange = .StatusChange Or ZendaTec.PublisherInfo.StatusChangeFlags.JobStatisticsL
                        .ChangesPending = True
                        If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Updated JobStatisticsL. ", True, True)
                    End If
                End If
                ' Propagates the package's pending state to the Subscription, as the other Pass
                ' routines do.
                If .ChangesPending Then
                    SubItem.ChangesPending = True
                    SubItem.LastUpdateTime = Date.UtcNow
                End If
            End With
            PassSummaryInfo = True
        End With
    End Function

    ''' <summary>
    ''' Structure for holding the PublisherInfo for the aynch Change Lock worker
    ''' </summary>
    ''' <remarks></remarks>
    Private Class PubInfoWrapper
        ''' <summary>
        ''' OperationContext.Current is bound to the calling thread, so work done elsewhere needs
        ''' the context passed in explicitly.
        ''' </summary>
        Public Property OpContext As OperationContext
        ''' <summary>
        ''' The publisher snapshot the worker acts on.
        ''' </summary>
        Public Property PublisherInfo As ZendaTec.PublisherInfo
        ''' <summary>
        ''' The Subscription the worker updates for this publisher.
        ''' </summary>
        Public Property JobPubSub As Subscription
        ''' <summary>
        ''' Tells the worker whether to rebuild the lock list as well.
        ''' </summary>
        Public Property RefreshLockList As Boolean
    End Class

End Class
