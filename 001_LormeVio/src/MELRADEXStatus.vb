Imports System.Data.SqlClient
Imports LandaRia
Imports LandaRia.MELRADEXBase
Imports ElvaVo
Imports ZendaTec
Imports System.IO.Compression
Imports System.ServiceModel
Imports Microsoft.VisualBasic.CompilerServices
Imports SPISQLDataLib
Imports ComLib40Source
Imports System.Threading
Imports System.Linq
Imports SPICommonSource
Partial Public Class MELRADEXStatus
    Inherits AltaNix.MELRADEXServiceBase
    Implements ISPIStatus, IDisposable
    ''' <summary>
    ''' Sends one publisher request through the callback and stamps it with the publisher's job id
    ''' first. Any exception is logged, and the subscription held for that job id is dropped if one
    ''' is found, so a dead publisher channel is not used again.
    ''' </summary>
    Private Sub CallbackToPublisher(ByVal StatusNeedChangeInfo As PublisherRequest, ByVal Callback As ISPIStatusCallback, ByVal OpContext As OperationContext, ByVal PublisherJobId As Guid, ByVal PublisherMachineName As String)
        Dim lId As Integer = 0
        Try
            cSPI.LogTaskId = m_ServiceLogTaskId
            lId = cSPI.MELRADEXEnter(ModuleName & ".CallbackToPublisher", MELRADEXBase.EnterExitTraceLevels.Low)
            ' RuleSetId is always overwritten with PublisherJobId, whatever the request carried
            ' in.
            StatusNeedChangeInfo.RuleSetId = PublisherJobId
            ' A RequestId already set by the caller is kept; a new one is generated only when it
            ' is Guid.Empty, so the RequestId header below never carries an empty Guid.
            If StatusNeedChangeInfo.RequestId = Guid.Empty Then
                StatusNeedChangeInfo.RequestId = Guid.NewGuid
            End If
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg("CallbackStatusPublisherRequest PublisherMachineName=" & PublisherMachineName & Environment.NewLine & StatusNeedChangeInfo.ToString, True, True)
            End If
            ' With no OperationContext there is no channel to attach headers to, so the request
            ' goes out bare.
            If OpContext Is Nothing Then
                Callback.CallbackStatusPublisherRequestWithReply(StatusNeedChangeInfo)
            Else
                ' Headers set through SetCurrent apply to the outgoing message of this scope only,
                ' and disposing the scope restores the previous context, so they must be set
                ' inside the Using block before the call.
                Using MsgScope As New OperationContextScope(OpContext.Channel)
                    MELRADEXMsgHeader(Of Guid).SetCurrent("JobId", PublisherJobId)
                    MELRADEXMsgHeader(Of Guid).SetCurrent("RequestId", StatusNeedChangeInfo.RequestId)
                    ' A Nothing PublisherMachineName throws here, and that exception takes the
                    ' same drop-subscription path as a failed send.
                    MELRADEXMsgHeader(Of String).SetCurrent("DestMachine", PublisherMachineName.ToUpperInvariant)
                    MELRADEXMsgHeader(Of String).SetCurrent("SourceMachine", m_ServiceSet.LocalServiceItem.ComServerNameUpper)
                    MELRADEXMsgHeader(Of Guid).SetCurrent("SourceId", m_ServiceSet.SourceId)
                    MELRADEXMsgHeader(Of String).SetCurrent("Action", "CallbackStatusPublisherRequestWithReply")
                    Callback.CallbackStatusPublisherRequestWithReply(StatusNeedChangeInfo)
                End Using
            End If
        Catch ex As Exception
            cSPI.MELRADEX_ErrAttach(, , , , , , , ex)
            ' The subscriber type needed by DropSubscription comes from the stored subscription's
            ' request; if no subscription exists for the job id, nothing is dropped.
            Dim Subscription As Subscription = FindSubscription(PublisherJobId)
            If Subscription IsNot Nothing Then
                DropSubscription(PublisherJobId, Subscription.Request.SubscriberType)
            End If
        Finally
            ' Runs on both success and failure, so the trace entry opened above is always closed
            ' and the thread released.
            cSPI.MELRADEXExit(lId)
            cSPI.ThreadRelease()
        End Try
    End Sub
    ''' <summary>
    ''' Drains the queue and sends each command on its own. CommandFailed commands go back as
    ''' command-completed callbacks, split by StatusAlerts, then LogRecords, then CommandText, in
    ''' that order of preference. All other commands are sent as commands, with CommandText split
    ''' into segments.
    ''' </summary>
    Private Sub SendCommandToDest(ByVal Cmds As Queue(Of CommandRequest), ByVal SubscriberType As MELRADEXProgramIds, ByVal SubscriberJobId As Guid, ByVal SubscriberUser As String, ByVal SubscriberMachine As String, ByVal SubscriberDetailsNeeded As SubscribeRequest.StatusDetailFlags, ByVal SubscriberComServiceId As Guid, ByVal SubscriberClientVersion As Integer, ByVal Callback As ISPIStatusCallback, ByVal OpContext As OperationContext)
        Dim lId As Integer = 0
        Try
            cSPI.LogTaskId = m_ServiceLogTaskId
            lId = cSPI.MELRADEXEnter(ModuleName & ".SendCommandToDest", MELRADEXBase.EnterExitTraceLevels.Low)
            ' The loop ends when the queue is empty or when a send fails; on failure, Exit Do
            ' leaves any later commands still in Cmds, unsent.
            Do While Cmds.Count > 0
                Dim Cmd As CommandRequest = Cmds.Dequeue
                If Cmd.RequestId = Guid.Empty Then
                    Cmd.RequestId = Guid.NewGuid
                End If
                ' The same Cmd object is reused for every segment and its fields are mutated in
                ' place, so after this block it holds only the last segment's content.
                If Cmd.CommandType = CommandRequest.CommandTypes.CommandFailed Then ' Call back error. Preserve command
                    Try
                        With Cmd
                            If .StatusAlerts IsNot Nothing AndAlso .StatusAlerts.Count > 0 Then
                                Dim StatusAlertLists As New List(Of List(Of StatusAlert))()
                                'here were are going to break down the status list into several smaller ones so we can send them without duplicating commands over 20k
                                Dim StatusAlertsQueue As New Queue(Of StatusAlert)(.StatusAlerts)
                                ' The limit applies to the summed ClassSize, not to the count, and
                                ' a batch closes only after an alert reaches or passes the limit.
                                ' With sizes 8000, 8000, 8000 and 3000, the first batch holds
                                ' three alerts (24000) and the second holds one (3000), so
                                ' NumberOfSegments is 2 and a batch can exceed 20000 by up to one
                                ' alert.
                                Dim MaxStatusAlertsBytes As Integer = 20000
                                Dim StatusAlertBytes As Integer = 0
                                ' The outer loop runs only after the non-empty check above, and it
                                ' stops as soon as the queue empties, so no empty batch is ever
                                ' added.
                                Do
                                    Dim StatusAlertList As New List(Of StatusAlert)
                                    StatusAlertBytes = 0

                                    Do While StatusAlertsQueue.Count > 0
                                        Dim StatusAlertx As StatusAlert = StatusAlertsQueue.Dequeue
                                        StatusAlertList.Add(StatusAlertx)
                                        StatusAlertBytes += StatusAlertx.ClassSize
                                        If StatusAlertBytes >= MaxStatusAlertsBytes Then
                                            Exit Do
                                        End If
                                    Loop
                                    StatusAlertLists.Add(StatusAlertList) 'build up the list of lists with status packages sliced up so they don't exceed the limit set above.
                                Loop Until StatusAlertsQueue.Count = 0

                                ' Segment numbers are 1-based: each pass increments before
                                ' sending, so the first segment goes out as 1 of NumberOfSegments.
                                .SegmentNumber = 0
                                .NumberOfSegments = StatusAlertLists.Count
                                For Each StatusAlertListx In StatusAlertLists
                                    .SegmentNumber += 1
                                    .StatusAlerts = StatusAlertListx 'we know it fits it constraints
                                    ' Only the last segment clears MoreSegmentsComing; every
                                    ' earlier one sets it, so the receiver knows when the series
                                    ' ends.
                                    If .SegmentNumber = .NumberOfSegments Then
                                        .Flags = .Flags And Not CommandRequest.CommandFlags.MoreSegmentsComing
                                    Else
                                        .Flags = .Flags Or CommandRequest.CommandFlags.MoreSegmentsComing
                                    End If
                                    If cSPI.cMELRADEXLog.LogIsActive Then
                                        cSPI.cMELRADEXLog.InsertMsg("CallbackCommandCompletedWithReply to SubscriberType=" & SubscriberType.ToString & ", JobId=" & SubscriberJobId.ToString & ", SubscriberUser=" & SubscriberUser & " on " & SubscriberMachine & ", SubscriberDetailsNeeded=" & SubscriberDetailsNeeded.ToString & Environment.NewLine & Cmd.ToString, True, True)
                                    End If
                                    ' The ClassSize header carries the summed ClassSize of this
                                    ' batch alone, not of the whole command.
                                    SendCommandCompleted(OpContext, Callback, Cmd, SubscriberComServiceId, StatusAlertListx.Sum(Function(ByVal a As StatusAlert) a.ClassSize))
                                    ' CommandText and StatusAlertQuery are cleared after the first
                                    ' send, so they travel only with segment 1 and are not
                                    ' repeated in later segments.
                                    .CommandText = Nothing
                                    .StatusAlertQuery = Nothing
                                Next
                            ElseIf .LogRecords IsNot Nothing AndAlso .LogRecords.Count > 0 Then
                                'here were are going to break down the status list into several smaller ones so we can send them without duplicating commands over 20k
                                Dim LogRecordLists As New List(Of List(Of LogRecord))()
                                Dim LogRecordsQueue As New Queue(Of LogRecord)(.LogRecords)
                                Dim MaxLogRecordsBytes As Integer = 20000
                                Dim LogRecordBytes As Integer = 0
                                Do
                                    Dim LogRecordList As New List(Of LogRecord)
                                    LogRecordBytes = 0

                                    ' Same batching rule as for status alerts: a batch closes
                                    ' after the record that brings its summed ClassSize to 20000
                                    ' or more.
                                    Do While LogRecordsQueue.Count > 0
                                        Dim LogRecordx As LogRecord = LogRecordsQueue.Dequeue
                                        LogRecordList.Add(LogRecordx)
                                        LogRecordBytes += LogRecordx.ClassSize
                                        If LogRecordBytes >= MaxLogRecordsBytes Then
                                            Exit Do
                                        End If
                                    Loop
                                    LogRecordLists.Add(LogRecordList) 'build up the list of lists with status packages sliced up so they don't exceed the limit set above.
                                Loop Until LogRecordsQueue.Count = 0

                                .SegmentNumber = 0
                                .NumberOfSegments = LogRecordLists.Count
                                For Each LogRecordListx In LogRecordLists
                                    .SegmentNumber += 1
                                    ' LogRecords is replaced by this batch as an array, then set
                                    ' to Nothing after the send, so it is Nothing once the loop
                                    ' finishes.
                                    .LogRecords = LogRecordListx.ToArray 'we know it fits it constraints
                                    If .SegmentNumber = .NumberOfSegments Then
                                        .Flags = .Flags And Not CommandRequest.CommandFlags.MoreSegmentsComing
                                    Else
                                        .Flags = .Flags Or CommandRequest.CommandFlags.MoreSegmentsComing
                                    End If
                                    If cSPI.cMELRADEXLog.LogIsActive Then
                                        cSPI.cMELRADEXLog.InsertMsg("CallbackCommandCompletedWithReply to SubscriberType=" & SubscriberType.ToString & ", JobId=" & SubscriberJobId.ToString & ", SubscriberUser=" & SubscriberUser & " on " & SubscriberMachine & ", SubscriberDetailsNeeded=" & SubscriberDetailsNeeded.ToString & Environment.NewLine & Cmd.ToString, True, True)
                                    End If
                                    SendCommandCompleted(OpContext, Callback, Cmd, SubscriberComServiceId, LogRecordListx.Sum(Function(ByVal r As LogRecord) r.ClassSize))
                                    .CommandText = Nothing
                                    .LogRecords = Nothing
                                Next
                            Else
                                ' With neither alerts nor log records, the failure reply is split
                                ' by CommandText length in characters instead.
                                Dim CommandText As String = .CommandText
                                .SegmentNumber = 0
                                ' Ceiling division on the text length. 45000 characters gives
                                ' 44999 \ 20000 + 1 = 3 segments (20000, 20000, 5000). An empty or
                                ' Nothing text gives (-1) \ 20000 + 1 = 1, because \ truncates
                                ' toward zero, so one empty segment is still sent.
                                .NumberOfSegments = (Len(CommandText) - 1) \ 20000 + 1
                                Do
                                    .SegmentNumber += 1
                                    ' Len treats Nothing as 0, so a Nothing text goes to the Else
                                    ' branch and is sent as a single final segment.
                                    If Len(CommandText) > 20000 Then
                                        .CommandText = CommandText.Substring(0, 20000)
                                        CommandText = CommandText.Substring(20000)
                                        .Flags = .Flags Or CommandRequest.CommandFlags.MoreSegmentsComing
                                    Else
                                        .CommandText = CommandText
                                        CommandText = ""
                                        .Flags = .Flags And Not CommandRequest.CommandFlags.MoreSegmentsComing
                                    End If
                                    If cSPI.cMELRADEXLog.LogIsActive Then
                                        cSPI.cMELRADEXLog.InsertMsg("CallbackCommandCompletedWithReply to SubscriberType=" & SubscriberType.ToString & ", JobId=" & SubscriberJobId.ToString & ", SubscriberUser=" & SubscriberUser & " on " & SubscriberMachine & ", SubscriberDetailsNeeded=" & SubscriberDetailsNeeded.ToString & Environment.NewLine & Cmd.ToString, True, True)
                                    End If
                                    SendCommandCompleted(OpContext, Callback, Cmd, SubscriberComServiceId, Len(.CommandText))
                                    ' Older clients, those whose SubscriberClientVersion is below
                                    ' m_MultiSegmentSupported, get a 500 ms pause between segments
                                    ' but not after the last one. A 45000-character text therefore
                                    ' adds about one second for them.
                                    If Len(CommandText) > 0 AndAlso SubscriberClientVersion < m_MultiSegmentSupported Then
                                        Thread.Sleep(500)
                                    End If
                                Loop While Len(CommandText) > 0
                            End If
                        End With
                    Catch ex As Exception
                        ' A failure while sending a failed-command reply drops the subscription
                        ' and abandons the rest of the queue; the reply itself is not rerouted.
                        cSPI.MELRADEX_ErrAttach(, , , , , , , ex)
                        DropSubscription(SubscriberJobId, SubscriberType)
                        Exit Do
                    End Try
                Else
                    ' The whole text is saved because segmentation overwrites Cmd.CommandText, and
                    ' the failure path below needs the original to build its reply.
                    Dim FullCommandText As String = Cmd.CommandText
                    Try
                        With Cmd
                            Dim CommandText As String = .CommandText
                            .SegmentNumber = 0
                            ' Same segment count rule as above: 40000 characters gives 2 segments,
                            ' and 40001 gives 3.
                            .NumberOfSegments = (Len(CommandText) - 1) \ 20000 + 1
                            Do
                                .SegmentNumber += 1
                                If Len(CommandText) > 20000 Then
                                    .CommandText = CommandText.Substring(0, 20000)
                                    CommandText = CommandText.Substring(20000)
                                    .Flags = .Flags Or CommandRequest.CommandFlags.MoreSegmentsComing
                                Else
                                    .CommandText = CommandText
                                    CommandText = ""
                                    .Flags = .Flags And Not CommandRequest.CommandFlags.MoreSegmentsComing
                                End If
                                If cSPI.cMELRADEXLog.LogIsActive Then
                                    cSPI.cMELRADEXLog.InsertMsg("CallbackCommandWithReply to SubscriberType=" & SubscriberType.ToString & ", JobId=" & SubscriberJobId.ToString & ", SubscriberUser=" & SubscriberUser & " on " & SubscriberMachine & ", SubscriberDetailsNeeded=" & SubscriberDetailsNeeded.ToString & Environment.NewLine & Cmd.ToString, True, True)
                                End If
                                If OpContext Is Nothing Then
                                    Callback.CallbackCommandWithReply(Cmd, SubscriberComServiceId)
                                Else
                                    Using MsgScope As New OperationContextScope(OpContext.Channel)
                                        MELRADEXMsgHeader(Of Guid).SetCurrent("JobId", Cmd.JobId)
                                        MELRADEXMsgHeader(Of Guid).SetCurrent("RequestId", Cmd.RequestId)
                                        ' For ordinary commands, ClassSize is the character length
                                        ' of the current segment, not of the whole command.
                                        MELRADEXMsgHeader(Of Integer).SetCurrent("ClassSize", Len(Cmd.CommandText))
                                        ' The destination is the command's RequesterMachine, not
                                        ' SubscriberMachine; a Nothing value throws here and takes
                                        ' the failure path below.
                                        MELRADEXMsgHeader(Of String).SetCurrent("DestMachine", Cmd.RequesterMachine.ToUpperInvariant)
                                        MELRADEXMsgHeader(Of String).SetCurrent("SourceMachine", m_ServiceSet.LocalServiceItem.ComServerNameUpper)
                                        MELRADEXMsgHeader(Of Guid).SetCurrent("SourceId", m_ServiceSet.SourceId)
                                        MELRADEXMsgHeader(Of String).SetCurrent("Action", "CallbackCommandWithReply")
                                        ' Under Mono the service's own dispatcher takes the client's reply to a
                                        ' callback, so the callback waits in vain: there it goes one-way.
                                        If Type.GetType("Mono.Runtime") Is Nothing Then
                                            Callback.CallbackCommandWithReply(Cmd, SubscriberComServiceId)
                                        Else
                                            Callback.CallbackCommand(Cmd, SubscriberComServiceId)
                                        End If
                                    End Using
                                End If
                                ' Same pacing rule for older clients as in the failed-command
                                ' path.
                                If Len(CommandText) > 0 AndAlso SubscriberClientVersion < m_MultiSegmentSupported Then
                                    Thread.Sleep(500)
                                End If
                            Loop While Len(CommandText) > 0
                        End With
                    Catch ex As Exception
                        ' On failure, the command is turned into a CommandFailed reply addressed
                        ' by RequestorJobId and carrying the exception and the full original text,
                        ' then handed to SendCommandOrResponse to travel back, while the
                        ' subscriber's subscription is dropped.
                        cSPI.MELRADEX_ErrAttach(, , , , , , , ex)
                        If cSPI.cMELRADEXLog.LogIsActive Then
                            cSPI.cMELRADEXLog.InsertMsg("Failed command/reply for SubscriberType=" & SubscriberType.ToString & ", JobId=" & SubscriberJobId.ToString & ", SubscriberUser=" & SubscriberUser & " on " & SubscriberMachine & ", SubscriberDetailsNeeded=" & SubscriberDetailsNeeded.ToString & Environment.NewLine & Cmd.ToString, True, True)
                        End If
                        DropSubscription(SubscriberJobId, SubscriberType)
                        Cmd.ExData = New MELRADEXExceptionData(ex)
                        ' Restores the full text, since Cmd.CommandText may hold only the segment
                        ' that failed.
                        Cmd.CommandText = FullCommandText
                        Cmd.CommandType = CommandRequest.CommandTypes.CommandFailed
                        Cmd.JobId = Cmd.RequestorJobId
                        SendCommandOrResponse(Cmd)
                        Exit Do 'the command is out of sync w/routing, we use JobId instead
                    End Try
                End If
            Loop
        Catch ex As Exception
            ' Reached only by failures outside the inner handlers, such as during logging or
            ' dequeuing; these are reported without dropping the subscription.
            SPI_AssertNotify(ex)
        Finally
            cSPI.MELRADEXExit(lId)
            cSPI.ThreadRelease()
        End Try
    End Sub
    ''' <summary>
    ''' Sends one segment of a failed-command reply. It has no handler of its own, so any exception
    ''' propagates to SendCommandToDest's inner catch, which drops the subscription.
    ''' </summary>
    Private Sub SendCommandCompleted(ByVal OpContext As OperationContext, ByVal CallBack As ISPIStatusCallback, ByVal CommandRequest As CommandRequest, ByVal ComServiceId As Guid, ByVal BytesToSend As Integer)
        ' Ensures the RequestId header is never an empty Guid, even for callers that did not set
        ' one.
        If CommandRequest.RequestId = Guid.Empty Then
            CommandRequest.RequestId = Guid.NewGuid
        End If
        If OpContext Is Nothing Then
            CallBack.CallbackCommandCompletedWithReply(CommandRequest, ComServiceId)
        Else
            Using MsgScope As New OperationContextScope(OpContext.Channel)
                MELRADEXMsgHeader(Of Guid).SetCurrent("JobId", CommandRequest.JobId)
                MELRADEXMsgHeader(Of Guid).SetCurrent("RequestId", CommandRequest.RequestId)
                MELRADEXMsgHeader(Of String).SetCurrent("Action", "CallbackCommandCompletedWithReply")
                ' BytesToSend is the size the caller computed for this segment: summed ClassSize
                ' for alert or log batches, or the segment's character length for text.
                MELRADEXMsgHeader(Of Integer).SetCurrent("ClassSize", BytesToSend)
                MELRADEXMsgHeader(Of String).SetCurrent("DestMachine", CommandRequest.RequesterMachine.ToUpperInvariant)
                MELRADEXMsgHeader(Of String).SetCurrent("SourceMachine", m_ServiceSet.LocalServiceItem.ComServerNameUpper)
                MELRADEXMsgHeader(Of Guid).SetCurrent("SourceId", m_ServiceSet.SourceId)
                If Type.GetType("Mono.Runtime") Is Nothing Then
                    CallBack.CallbackCommandCompletedWithReply(CommandRequest, ComServiceId)
                Else
                    CallBack.CallbackCommandCompleted(CommandRequest, ComServiceId)    ' one-way under Mono, as above
                End If
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Sends each object change in its own callback. A failure drops the subscription but does not
    ''' stop the loop, so each remaining change is still attempted and each further failure repeats
    ''' the drop.
    ''' </summary>
    Private Sub SendObjChangeToDest(ByVal ObjChanges As List(Of ZendaTec.ObjectChange), ByVal SubscriberType As MELRADEXBase.MELRADEXProgramIds, ByVal SubscriberJobId As Guid, ByVal SubscriberUser As String, ByVal SubscriberMachine As String, ByVal SubscriberDetailsNeeded As ZendaTec.SubscribeRequest.StatusDetailFlags, ByVal SubscriberComServiceId As Guid, ByVal OpContext As OperationContext, ByVal Callback As ZendaTec.ISPIStatusCallback)
        Dim lId As Integer = 0
        Try
            cSPI.LogTaskId = m_ServiceLogTaskId
            lId = cSPI.MELRADEXEnter(ModuleName & ".SendObjChangeToDest", MELRADEXBase.EnterExitTraceLevels.Low)
            For Each Change In ObjChanges
                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg("CallbackObjectChanged to SubscriberType=" & SubscriberType.ToString & ", Subscriber JobId=" & SubscriberJobId.ToString & ", SubscriberUser=" & SubscriberUser & " on " & SubscriberMachine & ", SubscriberDetailsNeeded=" & SubscriberDetailsNeeded.ToString & Environment.NewLine & Change.ToString, True, True)
                End If
                ' For subscribers of the endpoint service type on another machine, only Connection
                ' and All property changes are forwarded. Local subscribers of that type, and
                ' every other subscriber type, receive every change.
                If SubscriberType = MELRADEXProgramIds.SureSyncEndpointService AndAlso SubscriberMachine.ToUpperInvariant <> SPIStdBaseWLib.MachineName.LocalMachine.ComputerNameUpper AndAlso Change.PropertyType <> MELRADEXEnums.PropertyPageTypes.Connection AndAlso Change.PropertyType <> MELRADEXEnums.PropertyPageTypes.All Then
                    'this is a swag of internal state changes in SureSync Configuration that we don't need for remote systems
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("Ignoring ObjectChange event that is not for a SureSync Endpoint client. ", True, True)
                    End If
                Else
                    Try
                        If OpContext Is Nothing Then
                            Callback.CallbackObjectChangedWithReply(Change, SubscriberComServiceId)
                        Else
                            Using MsgScope As New OperationContextScope(OpContext.Channel)
                                MELRADEXMsgHeader(Of Guid).SetCurrent("JobId", Change.JobId)
                                ' No RequestId header is set for object changes; ClassSize comes
                                ' from the change itself.
                                MELRADEXMsgHeader(Of Integer).SetCurrent("ClassSize", Change.ClassSize)
                                MELRADEXMsgHeader(Of String).SetCurrent("DestMachine", SubscriberMachine.ToUpperInvariant)
                                MELRADEXMsgHeader(Of String).SetCurrent("SourceMachine", m_ServiceSet.LocalServiceItem.ComServerNameUpper)
                                MELRADEXMsgHeader(Of Guid).SetCurrent("SourceId", m_ServiceSet.SourceId)
                                MELRADEXMsgHeader(Of String).SetCurrent("Action", "CallbackObjectChangedWithReply")
                                Callback.CallbackObjectChangedWithReply(Change, SubscriberComServiceId)
                            End Using
                        End If
                    Catch ex As Exception
                        cSPI.MELRADEX_ErrAttach(, , , , , , , ex)
                        DropSubscription(SubscriberJobId, SubscriberType)
                    End Try
                End If
            Next
        Catch ex As Exception
            SPI_AssertNotify(ex)
        Finally
            cSPI.MELRADEXExit(lId)
            cSPI.ThreadRelease()
        End Try
    End Sub
    ''' <summary>
    ''' Sends the whole package list in a single callback, with no segmentation, and frees one
    ''' m_LimitSendWorkers slot when done.
    ''' </summary>
    Private Sub SendPkgsToDest(ByVal Pkgs As List(Of StatusPackage), ByVal SubscriberType As MELRADEXBase.MELRADEXProgramIds, ByVal SubscriberJobId As Guid, ByVal SubscriberUser As String, ByVal SubscriberMachine As String, ByVal SubscriberDetailsNeeded As SubscribeRequest.StatusDetailFlags, ByVal SubscriberComServiceId As Guid, ByVal Callback As ZendaTec.ISPIStatusCallback, ByVal OpContext As OperationContext)
        Dim lId As Integer = 0
        Try
            cSPI.LogTaskId = m_ServiceLogTaskId
            lId = cSPI.MELRADEXEnter(ModuleName & ".SendPkgsToDest", MELRADEXBase.EnterExitTraceLevels.Low)
            If cSPI.cMELRADEXLog.LogIsActive Then
                ' {5:n0} formats the package count with group separators, and each package is
                ' logged on its own line after the summary.
                cSPI.cMELRADEXLog.InsertMsg(String.Format("CallbackStatusPackages to SubscriberType={0}, JobId={1}" & Environment.NewLine & "    SubscriberUser={2} on {3}, SubscriberDetailsNeeded={4}, Pkgs={5:n0}", SubscriberType.ToString, SubscriberJobId.ToString, SubscriberUser, SubscriberMachine, SubscriberDetailsNeeded.ToString, Pkgs.Count), True, True)
                For Each Pkg In Pkgs
                    cSPI.cMELRADEXLog.InsertMsg(Pkg.ToString, True, True)
                Next
            End If
            Try
                If OpContext Is Nothing Then
                    ' The direct path passes the packages as an array through
                    ' CallbackStatusPackages, without serializing them.
                    Callback.CallbackStatusPackages(Pkgs.ToArray, SubscriberComServiceId)
                Else
                    Dim TotalBytes As Integer = Pkgs.Select(Function(ByVal p As StatusPackage) p.ClassSize).Sum

                    Using MsgScope As New OperationContextScope(OpContext.Channel)
                        MELRADEXMsgHeader(Of Guid).SetCurrent("JobId", SubscriberJobId)
                        MELRADEXMsgHeader(Of String).SetCurrent("DestMachine", SubscriberMachine.ToUpperInvariant)
                        MELRADEXMsgHeader(Of String).SetCurrent("SourceMachine", m_ServiceSet.LocalServiceItem.ComServerNameUpper)
                        MELRADEXMsgHeader(Of Guid).SetCurrent("SourceId", m_ServiceSet.SourceId)
                        MELRADEXMsgHeader(Of String).SetCurrent("Action", "CallbackStatusPackages")
                        ' When routed, the packages are wrapped with the subscriber's
                        ' ComServiceId, serialized with ProtoBuf and sent through
                        ' CallbackMELRADEXSerialized instead of CallbackStatusPackages.
                        Dim StatusPackages As New StatusPackages With {.ComServiceId = SubscriberComServiceId, .Packages = Pkgs.ToArray}
                        Dim sUnpacked As New MELRADEXSerialized With {.Method = MELRADEXSerialized.Methods.ProtoBuf, .ObjectType = MELRADEXSerialized.ObjectTypes.StatusPackages}
                        sUnpacked.SerializeObjectWithProtoBuf(StatusPackages)
                        If cSPI.cMELRADEXLog.LogIsActive Then
                            cSPI.cMELRADEXLog.InsertMsg(sUnpacked.ToString, True, True)
                        End If
                        ' Set only after SerializeObjectWithProtoBuf has filled sUnpacked, so the
                        ' header carries that object's ClassSize.
                        MELRADEXMsgHeader(Of Integer).SetCurrent("ClassSize", sUnpacked.ClassSize)
                        Callback.CallbackMELRADEXSerialized(sUnpacked)
                    End Using
                End If
            Catch ex As Exception
                ' Any failure to send, including serialization, drops the subscription instead of
                ' retrying.
                cSPI.MELRADEX_ErrAttach(, , , , , , , ex)
                DropSubscription(SubscriberJobId, SubscriberType)
            End Try
        Catch ex As Exception
            SPI_AssertNotify(ex)
        Finally
            cSPI.MELRADEXExit(lId)
            ' Released in Finally, so the slot is returned on success, on a send failure and on an
            ' unexpected exception alike.
            m_LimitSendWorkers.Release()
            cSPI.ThreadRelease()
        End Try
    End Sub
End Class
