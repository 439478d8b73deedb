' The file I/O service's delta copies, through MELRADEXDelta's steps. StartDeltaCopy reaches the
' source's service: it opens the source, starts its signatures and returns their headers. The
' destination (opened for writing with CopyToTempFileName, so the file it replaces stays as the
' seed) takes ReturningDeltas: headers, then signatures level by level and the file data its needs
' name, each asked of the source by a DeltaRequest. Every such message goes to the service that
' holds the item of its path: this one, or back to the asker, who hands it on.

Namespace Global.MELRADEXFileIOService

    Partial Public Class FileIOService

        ''' <summary>A delta copy being rebuilt at its destination: the level whose source signatures are being put together (0: the file), and the needs still to copy from the seed or ask of the source.</summary>
        Private Class DeltaCopyState
            Public Level As Integer
            Public ReadOnly Needs As New Queue(Of RdcApi.RdcNeed)
        End Class

        Private ReadOnly m_DeltaCopies As New Dictionary(Of Guid, DeltaCopyState)
        ''' <summary>Delta messages for this service, taken in turn on the thread that began them.</summary>
        <ThreadStatic> Private Shared t_LocalDeltas As Queue(Of FileTaskRequest)

        Private Function StartDeltaCopy(Job As JobStateItem, Request As FileTaskRequest) As MELRADEXException
            Dim MELRADEXEnterId As Integer
            Try
                MELRADEXEnterId = m_clsMELRADEX.MELRADEXEnter(ModuleName & ".StartDeltaCopy")
                Dim Source As ActionPath = Request.ActionPaths.First(Function(ap) ap IsNot Nothing AndAlso ap.IsSourcePath)
                OpenPath(Job, Request, Source)
                If Source.ActionResult = ActionPath.ActionResults.Failed Then Return FileTaskRequestComplete(Request)
                Dim Item As FileIOItem = FileIOItem.GetFileIOClass(Source.FileIOGuid)
                Dim Task As FileTask = DeltaTask(Request)
                Dim Delta As MELRADEXDelta = Item.GetDelta(Task, New CopyStats)
                Delta.StartSignatureGeneration(Item, Task)
                Dim Headers As FileBuffer = Delta.GetSignatureHeaders()
                If Headers Is Nothing Then Throw Delta.GenerateSignatureError
                Task.ReturnDeltaBlock(Headers, Nothing)
                Return Nothing
            Finally
                m_clsMELRADEX.MELRADEXExit(MELRADEXEnterId)
            End Try
        End Function

        ''' <summary>At the source: the signatures or the file data of the needs in Request.DeltaRequest go back as ReturningDeltas.</summary>
        Private Function ServeDeltaRequest(Request As FileTaskRequest) As MELRADEXException
            Dim MELRADEXEnterId As Integer
            Try
                MELRADEXEnterId = m_clsMELRADEX.MELRADEXEnter(ModuleName & ".ServeDeltaRequest")
                Dim Item As FileIOItem = FileIOItem.GetFileIOClass(Request.ActionPaths.First(Function(ap) ap IsNot Nothing AndAlso ap.IsSourcePath).FileIOGuid)
                Dim Task As FileTask = DeltaTask(Request)
                Dim Asked As DeltaRequest = Request.DeltaRequest
                For i As Integer = 0 To Asked.NeedsCount - 1
                    Dim State As New DeltaRequestState With {.DeltaRequestNowProcessing = Asked, .DestFileTaskId = Request.DestinationFileTaskId,
                        .CurrentNeed = New NeedCopyState With {.FileOffset = BitConverter.ToInt64(Asked.Needs, i * 16), .BytesRemaining = BitConverter.ToInt64(Asked.Needs, i * 16 + 8)}}
                    If Asked.RequestType = DeltaRequest.RequestTypes.SignatureRequest Then
                        Dim Delta As MELRADEXDelta = Item.GetDelta(Task, New CopyStats)
                        Do
                            If Not Delta.ReturnSignatures(Task, State, Request.AgentCompressLevel > 0, i = Asked.NeedsCount - 1) Then Throw Delta.GenerateSignatureError
                        Loop While State.CurrentNeed.BytesRemaining > 0
                    Else
                        Do
                            Dim Block As New FileBuffer With {.Buffer = New Byte(CInt(Math.Min(State.CurrentNeed.BytesRemaining, Task.DataBlockSize)) - 1) {},
                                                              .BlockOffset = State.CurrentNeed.FileOffset, .BlockType = FileBuffer.sectDescFlags.secData}
                            Block.DataInBuffer = Item.ReadAt(Block.BlockOffset, Block.Buffer, Block.Buffer.Length)
                            If Block.DataInBuffer <= 0 Then Throw New MELRADEXException(m_clsMELRADEX, Nothing, Item.LastError, $"Read of {Item.FilePath} at {Block.BlockOffset:n0} failed.")
                            State.CurrentNeed.FileOffset += Block.DataInBuffer
                            State.CurrentNeed.BytesRemaining -= Block.DataInBuffer
                            If State.CurrentNeed.BytesRemaining <= 0 AndAlso i = Asked.NeedsCount - 1 Then Block.BlockType = Block.BlockType Or FileBuffer.sectDescFlags.secEndOfDataGroup
                            Task.ReturnDeltaBlock(Block, State)
                        Loop While State.CurrentNeed.BytesRemaining > 0
                    End If
                Next
                Return Nothing
            Finally
                m_clsMELRADEX.MELRADEXExit(MELRADEXEnterId)
            End Try
        End Function

        ''' <summary>
        ''' At the destination: headers start the source signatures of the smallest level; a range
        ''' asked for being in, the needs go on in their order (seed parts copied here, source parts
        ''' asked for one at a time), level by level down to the file, which then is complete.
        ''' </summary>
        Private Function ReceiveDeltas(Request As FileTaskRequest) As MELRADEXException
            Dim MELRADEXEnterId As Integer
            Try
                MELRADEXEnterId = m_clsMELRADEX.MELRADEXEnter(ModuleName & ".ReceiveDeltas")
                Dim Dest As ActionPath = Request.ActionPaths.First(Function(ap) ap IsNot Nothing AndAlso Not ap.IsSourcePath AndAlso FileIOItem.GetFileIOClass(ap.FileIOGuid) IsNot Nothing)
                Dim Item As FileIOItem = FileIOItem.GetFileIOClass(Dest.FileIOGuid)
                Dim Task As FileTask = DeltaTask(Request)
                Dim Delta As MELRADEXDelta = Item.GetDelta(Task, New CopyStats)
                If Delta Is Nothing Then Throw New MELRADEXException(m_clsMELRADEX, Nothing, 0, $"No seed for the delta copy of {Item.FilePath}.")
                Dim Block As FileBuffer = Request.Buffer
                Dim State As DeltaCopyState = Nothing
                SyncLock m_DeltaCopies
                    If Not m_DeltaCopies.TryGetValue(Dest.FileIOGuid, State) Then
                        State = New DeltaCopyState
                        m_DeltaCopies.Add(Dest.FileIOGuid, State)
                    End If
                End SyncLock
                If (Block.BlockType And FileBuffer.sectDescFlags.secDataSignature) <> 0 Then
                    State.Level = Delta.SetSourceSignatures(Block, Task)
                    Return AskDeltas(Request, State.Level, 0, 0)
                End If
                If Block.SignatureRecursionLevel > 0 Then
                    Delta.ReceiveSourceSignatures(Block)
                Else
                    WriteDelta(Item, Block.Buffer, Block.DataInBuffer, False)
                End If
                If (Block.BlockType And FileBuffer.sectDescFlags.secEndOfDataGroup) = 0 Then Return Nothing

                Do
                    Do While State.Needs.Count > 0
                        Dim Need As RdcApi.RdcNeed = State.Needs.Dequeue()
                        If Need.BlockType = RdcApi.RdcNeedType.Source Then Return AskDeltas(Request, State.Level, CLng(Need.FileOffset), CLng(Need.BlockLength))
                        If State.Level > 0 Then
                            If Not Delta.CopySeedSignaturesForNeed(State.Level, CLng(Need.FileOffset), CLng(Need.BlockLength), State.Needs.Count = 0) Then Throw Delta.GenerateSignatureError
                            Continue Do
                        End If
                        Dim Buffer(CInt(Math.Min(Need.BlockLength, Task.DataBlockSize)) - 1) As Byte
                        Dim Offset As Long = CLng(Need.FileOffset), Left As Long = CLng(Need.BlockLength)
                        Do While Left > 0
                            Dim NumRead As Integer = Delta.SeedFile.ReadAt(Offset, Buffer, CInt(Math.Min(Left, Buffer.Length)))
                            If NumRead <= 0 Then Throw New MELRADEXException(m_clsMELRADEX, Nothing, Delta.SeedFile.LastError, $"Read of the seed {Delta.SeedFile.FilePath} at {Offset:n0} failed.")
                            WriteDelta(Item, Buffer, NumRead, False)
                            Offset += NumRead
                            Left -= NumRead
                        Loop
                    Loop
                    If State.Level = 0 Then Exit Do
                    Dim Needs As Queue(Of RdcApi.RdcNeed) = Nothing
                    If Not Delta.GenerateNeedsList(State.Level, Needs) Then Throw Delta.GenerateSignatureError
                    For Each Need In Needs
                        State.Needs.Enqueue(Need)
                    Next
                    State.Level -= 1
                Loop

                ' The file is rebuilt: its hash ends, and the delta copy goes back done.
                WriteDelta(Item, {}, 0, True)
                SyncLock m_DeltaCopies
                    m_DeltaCopies.Remove(Dest.FileIOGuid)
                End SyncLock
                Dest.ActionResult = ActionPath.ActionResults.SuccessfulComplete
                Dest.CopyStats = New CopyStats With {.HashValue = Item.HashValue, .BytesCopied = Item.DataStreamSum}
                Request.Buffer = Nothing
                Request.FileAction = FileTaskRequest.ActionRequests.StartDeltaCopy
                ' Each delta message is a clone with its own id; the answer goes back under the id of the
                ' StartDeltaCopy they were split from, the root of their chain, which the asker waits on.
                Request.RequestId = Request.ParentRequestId
                Return FileTaskRequestComplete(Request)
            Finally
                m_clsMELRADEX.MELRADEXExit(MELRADEXEnterId)
            End Try
        End Function

        ''' <summary>Asks the source for Length bytes at Offset of its signatures of Level, or of the file (Level 0); Length 0 is all.</summary>
        Private Function AskDeltas(Received As FileTaskRequest, Level As Integer, Offset As Long, Length As Long) As MELRADEXException
            Dim MELRADEXEnterId As Integer
            Try
                MELRADEXEnterId = m_clsMELRADEX.MELRADEXEnter(ModuleName & ".AskDeltas")
                Dim Ask As FileTaskRequest = Received.Clone(False, True, True)
                Ask.FileAction = FileTaskRequest.ActionRequests.DeltaRequest
                Ask.Buffer = Nothing
                Ask.DeltaRequest = New DeltaRequest With {.RequestType = If(Level > 0, DeltaRequest.RequestTypes.SignatureRequest, DeltaRequest.RequestTypes.FileDataRequest),
                                                          .Flags = DeltaRequest.DeltaRequestFlags.ReadFromSource, .SignatureLevel = Level,
                                                          .NeedsCount = 1, .Needs = BitConverter.GetBytes(Offset).Concat(BitConverter.GetBytes(Length)).ToArray}
                RouteDelta(Ask)
                Return Nothing
            Finally
                m_clsMELRADEX.MELRADEXExit(MELRADEXEnterId)
            End Try
        End Function

        Private Sub WriteDelta(Item As FileIOItem, Buffer As Byte(), Count As Integer, LastBlock As Boolean)
            Dim Written As Integer, DataWritten As Integer
            If Not Item.Write(Buffer, Count, Written, DataWritten, FileBuffer.sectDescFlags.secData Or If(LastBlock, FileBuffer.sectDescFlags.secEndOfData, 0),
                              Item.LastWriteBlockSeqNumber + 1, 0, False, 0, "") Then
                Throw New MELRADEXException(m_clsMELRADEX, Nothing, Item.LastError, $"Write of {Item.FilePath} failed, error {Item.LastError}.")
            End If
        End Sub

        ''' <summary>The task whose ReturnDeltaBlock answers Request: its blocks go on as ReturningDeltas.</summary>
        Private Function DeltaTask(Request As FileTaskRequest) As FileTask
            Dim Reply As FileTaskRequest = Request.Clone(False, True, True)
            Reply.FileAction = FileTaskRequest.ActionRequests.ReturningDeltas
            Return New FileTask(Reply, AddressOf RouteDelta, If(Request.MaxDataBlocksize > 0, Request.MaxDataBlocksize, 262144))
        End Function

        ''' <summary>
        ''' Hands a delta message to the side it is for: taken here, in turn, when the item of that
        ''' side's path (the destination for ReturningDeltas, else the source) is in this service,
        ''' else sent back to the asker.
        ''' </summary>
        Private Sub RouteDelta(Message As FileTaskRequest)
            Dim MELRADEXEnterId As Integer
            Try
                MELRADEXEnterId = m_clsMELRADEX.MELRADEXEnter(ModuleName & ".RouteDelta")
                Dim ForDestination As Boolean = Message.FileAction = FileTaskRequest.ActionRequests.ReturningDeltas
                If Not Message.ActionPaths.Any(Function(ap) ap IsNot Nothing AndAlso ap.IsSourcePath <> ForDestination AndAlso FileIOItem.GetFileIOClass(ap.FileIOGuid) IsNot Nothing) Then
                    FileTaskRequestComplete(Message)
                ElseIf t_LocalDeltas IsNot Nothing Then
                    t_LocalDeltas.Enqueue(Message)
                Else
                    t_LocalDeltas = New Queue(Of FileTaskRequest)({Message})
                    Try
                        Do While t_LocalDeltas.Count > 0
                            Dim ex As MELRADEXException = ProcessRequest(t_LocalDeltas.Dequeue())
                            If ex IsNot Nothing Then Throw ex
                        Loop
                    Finally
                        t_LocalDeltas = Nothing
                    End Try
                End If
            Finally
                m_clsMELRADEX.MELRADEXExit(MELRADEXEnterId)
            End Try
        End Sub

    End Class

End Namespace
