Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The task queue as its host runs it: requests queued with QueueFileTaskRequest are taken by the
''' pump thread in due-time order, sent to the file I/O service of their computer through the
''' service set, and handed back completed by GetCompletedFileTskReq.
''' </summary>
Public Class TaskQueueManagerTests
    Implements IDisposable

    Private ReadOnly m_Folder As String = Path.Combine(Path.GetTempPath(), "TaskQueueTests" & Guid.NewGuid.ToString("N"))
    Private ReadOnly m_cSPI As New MELRADEXBase("TaskQueueTests", MELRADEXBase.ProductIds.Undefined, "1.0", "1.0")
    Private ReadOnly m_ServiceSet As SPIComServiceSetLib.ComServiceSet
    Private ReadOnly m_Queue As TaskQueueManager
    Private m_ScanPending As Boolean

    Public Sub New()
        Dim Config As New ValriRia(m_cSPI)
        Config.ConfigPath = Path.Combine(m_Folder, "Config.xml")
        Config.InitServiceConfig2(False)
        m_ServiceSet = New SPIComServiceSetLib.ComServiceSet(m_cSPI, Config)
        m_Queue = New TaskQueueManager(m_cSPI, m_ServiceSet)
        m_Queue.ptrAnyScanPending = Function(Request As FileTaskRequest) m_ScanPending
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' As the host stops the queue: cancel (the pump sees it is terminating), then dispose.
        ' A request is handed back before its sender drops it from the busy list, so that is
        ' awaited first: the busy ones here name no known agent.
        Dim Until As Date = Date.UtcNow.AddSeconds(10)
        While m_Queue.NumBusyRequests > 0 AndAlso Date.UtcNow < Until
            Thread.Sleep(50)
        End While
        m_Queue.CancelJob(False)
        m_Queue.Dispose()
        m_ServiceSet.Dispose()
        If Directory.Exists(m_Folder) Then Directory.Delete(m_Folder, True)
    End Sub

    ''' <summary>A request with one target path on a computer; Pending until the queue acts on it.</summary>
    Private Shared Function NewRequest(Action As FileTaskRequest.ActionRequests, FileName As String, IsFolder As Boolean,
                                       Computer As String, WhenToProcess As Date, PathPending As Boolean) As FileTaskRequest
        Dim Request As New FileTaskRequest(1)
        With Request
            .RequestId = Guid.NewGuid
            .QID = Guid.NewGuid
            .FileAction = Action
            .IsFolder = IsFolder
            .NodeItemId = "1|DATA\"
            .PrimaryFileName = FileName
            .WhenToProcess = WhenToProcess
            .ActionPaths(0).ComServerName = Computer
            .ActionPaths(0).ComServiceAccessName = Computer
            .ActionPaths(0).ActionResult = If(PathPending, ActionPath.ActionResults.Pending, ActionPath.ActionResults.None)
        End With
        Return Request
    End Function

    Private Function NextCompleted(Optional Seconds As Integer = 20) As FileTaskRequest
        Dim Until As Date = Date.UtcNow.AddSeconds(Seconds)
        Do
            Dim Completed As FileTaskRequest = m_Queue.GetCompletedFileTskReq()
            If Completed IsNot Nothing Then Return Completed
            m_Queue.CompletedRequestReady.WaitOne(200)
        Loop While Date.UtcNow < Until
        Return Nothing
    End Function

    ' A folder rename waits on the delayed queue while a scan is pending, and is sent once the scan
    ' is over and the delayed requests are queued again; a computer the service set doesn't know
    ' fails the path and the request comes back completed.
    <Fact>
    Public Sub FolderRename_WaitsForPendingScan_ThenIsSentAndCompleted()
        m_ScanPending = True
        Dim Request = NewRequest(FileTaskRequest.ActionRequests.frRename, "Reports", True, "NOSUCHAGENT", Date.UtcNow, True)
        m_Queue.QueueFileTaskRequest(Request)

        Dim Until As Date = Date.UtcNow.AddSeconds(20)
        While m_Queue.DelayedRequestQueueCount = 0 AndAlso Date.UtcNow < Until
            Thread.Sleep(50)
        End While
        Assert.Equal(1, m_Queue.DelayedRequestQueueCount)
        Assert.Equal(0, m_Queue.RequestQueueCount)
        Assert.Null(NextCompleted(2))
        Assert.Equal(ActionPath.ActionResults.Pending, Request.ActionPaths(0).ActionResult)

        m_ScanPending = False
        m_Queue.QueueAllDelayedRequests()
        Dim Completed = NextCompleted()

        Assert.NotNull(Completed)
        Assert.Equal(Request.RequestId, Completed.RequestId)
        Assert.Equal(ActionPath.ActionResults.ErrorComServiceNotFound, Completed.ActionPaths(0).ActionResult)
        Assert.Equal(0, m_Queue.DelayedRequestQueueCount)
    End Sub

    ' Requests leave the queue by their time to process, not by the order they were queued in; a
    ' request with no pending target comes back completed with an error and is not sent.
    <Fact>
    Public Sub Requests_AreTakenInTimeToProcessOrder()
        Dim Now As Date = Date.UtcNow
        Dim Late = NewRequest(FileTaskRequest.ActionRequests.Delete, "c.txt", False, "NOSUCHAGENT", Now.AddSeconds(-1), False)
        Dim Early = NewRequest(FileTaskRequest.ActionRequests.Delete, "a.txt", False, "NOSUCHAGENT", Now.AddSeconds(-3), False)
        Dim Middle = NewRequest(FileTaskRequest.ActionRequests.Delete, "b.txt", False, "NOSUCHAGENT", Now.AddSeconds(-2), False)
        ' Held so the pump sees all three at once.
        m_Queue.LockJrnlQueues.WaitOne()
        Try
            m_Queue.QueueFileTaskRequest(Late)
            m_Queue.QueueFileTaskRequest(Early)
            m_Queue.QueueFileTaskRequest(Middle)
        Finally
            m_Queue.LockJrnlQueues.ReleaseMutex()
        End Try

        Dim Order As New List(Of Guid)
        For i As Integer = 1 To 3
            Dim Completed = NextCompleted()
            Assert.NotNull(Completed)
            Assert.NotNull(Completed.ex)
            Order.Add(Completed.RequestId)
        Next
        Assert.Equal({Early.RequestId, Middle.RequestId, Late.RequestId}, Order.ToArray)
    End Sub

    ' A second request for the same file and action while the first is still queued is merged
    ' into it, unless it carries NoMerge.
    <Fact>
    Public Sub SameFile_IsMergedIntoQueuedRequest_UnlessNoMerge()
        Dim Later As Date = Date.UtcNow.AddHours(1)
        m_Queue.QueueFileTaskRequest(NewRequest(FileTaskRequest.ActionRequests.Delete, "x.txt", False, "NOSUCHAGENT", Later, True))
        m_Queue.QueueFileTaskRequest(NewRequest(FileTaskRequest.ActionRequests.Delete, "X.TXT", False, "NOSUCHAGENT", Later, True))
        Assert.Equal(1, m_Queue.RequestQueueCount)

        Dim NoMerge = NewRequest(FileTaskRequest.ActionRequests.Delete, "x.txt", False, "NOSUCHAGENT", Later, True)
        NoMerge.Flags2 = FileTaskRequest.RequestFlags2.NoMerge
        m_Queue.QueueFileTaskRequest(NoMerge)
        Assert.Equal(2, m_Queue.RequestQueueCount)
    End Sub

    ' Journal events for one file merge into one queued item. The file lock the monitor holds is
    ' counted once as a pending close and, when the item is taken and released, handed back once
    ' through ptrReleaseFileLock.
    <Fact>
    Public Sub JournalEventsForOneFile_Merge_AndTheirFileLockIsReleasedOnce()
        Dim Released As New List(Of FileTaskRequest)
        m_Queue.ptrReleaseFileLock = Sub(LockItem As FileTaskRequest) Released.Add(LockItem)
        Dim First = NewRequest(FileTaskRequest.ActionRequests.JournalEvent, "doc.txt", False, "NOSUCHAGENT", Date.UtcNow.AddSeconds(-1), True)
        First.Flags = FileTaskRequest.RequestFlags.FileLockHeldFwkSvr
        Dim Second = NewRequest(FileTaskRequest.ActionRequests.JournalEvent, "DOC.TXT", False, "NOSUCHAGENT", Date.UtcNow, True)
        Second.Flags = FileTaskRequest.RequestFlags.FileLockHeldFwkSvr

        Assert.True(m_Queue.QueueJrnlWork(First))
        Assert.False(m_Queue.QueueJrnlWork(Second))
        Assert.Equal(1, m_Queue.PendingLockCloses)

        Dim NextTime As Date
        Dim Item = m_Queue.GetJrnlWork(NextTime)
        Assert.Same(First, Item)
        Assert.Equal(FileTaskRequest.ActionRequests.PreProcessJrnlWork, Item.FileAction)
        Assert.Null(m_Queue.GetJrnlWork(NextTime))

        Assert.True(m_Queue.ReleaseJrnlWorkItem(Item))
        Assert.Same(Item, Assert.Single(Released))
        Assert.Equal(0, m_Queue.PendingLockCloses)
    End Sub

    ' A rename comes as a Rename Old then a Rename New event for one file id; they merge, and
    ' RenameMatched tells a rename to another name from a change of case only.
    <Fact>
    Public Sub RenameNewEvent_MergesIntoRenameOld_RenameMatchedOnlyForAnotherName()
        Dim Rename = Function(FileName As String, Reason As ElvaVo.MELRADEXEnums.USN_ReasonCodes, FileId As Long) As Boolean
                         Dim Request = NewRequest(FileTaskRequest.ActionRequests.JournalEvent, FileName, False, "NOSUCHAGENT", Date.UtcNow.AddHours(1), True)
                         Request.Subfolder = "Docs\"
                         Request.MonReason = Reason
                         Request.TriggerPathIdx = 0
                         Request.ActionPaths(0).VolumeKey = "C"
                         Request.ActionPaths(0).FRN = New FRN With {.FRN1 = FileId}
                         Dim RenameMatched As Boolean = True
                         m_Queue.QueueJrnlWork(Request, RenameMatched)
                         Return RenameMatched
                     End Function
        Assert.False(Rename("a.txt", ElvaVo.MELRADEXEnums.USN_ReasonCodes.RENAME_OLD_NAME, 5))
        Assert.False(Rename("A.TXT", ElvaVo.MELRADEXEnums.USN_ReasonCodes.RENAME_NEW_NAME, 5))
        Assert.False(Rename("c.txt", ElvaVo.MELRADEXEnums.USN_ReasonCodes.RENAME_OLD_NAME, 6))
        Assert.True(Rename("d.txt", ElvaVo.MELRADEXEnums.USN_ReasonCodes.RENAME_NEW_NAME, 6))
    End Sub

    ' Requests held back while their relation's path was unreachable go out in the order they
    ' were queued once the path is back.
    <Fact>
    Public Sub PathRestored_RequeuesHeldRequestsInTheirOrder()
        Dim Held As New List(Of FileTaskRequest)
        ' Held so the pump sees them only once they are due again.
        m_Queue.LockJrnlQueues.WaitOne()
        Try
            For Each Name In {"a.txt", "b.txt", "c.txt"}
                Dim Request = NewRequest(FileTaskRequest.ActionRequests.Delete, Name, False, "NOSUCHAGENT", MELRADEXBase.DBDateSafeMax, False)
                Request.IdxRel = 4
                m_Queue.QueueFileTaskRequest(Request)
                Held.Add(Request)
            Next
            m_Queue.PathRestored(4)
        Finally
            m_Queue.LockJrnlQueues.ReleaseMutex()
        End Try

        Dim Order As New List(Of Guid)
        For i As Integer = 1 To 3
            Dim Completed = NextCompleted()
            Assert.NotNull(Completed)
            Order.Add(Completed.RequestId)
        Next
        Assert.Equal(Held.Select(Function(r) r.RequestId).ToArray, Order.ToArray)
    End Sub

    ' A request whose merge is refused for a clash of destination types is queued by itself and
    ' leaves the queued request's paths as they were.
    <Fact>
    Public Sub RefusedMerge_LeavesTheQueuedRequestsPaths()
        Dim Make = Function() As FileTaskRequest
                       Dim Request = NewRequest(FileTaskRequest.ActionRequests.Delete, "x.txt", False, "NOSUCHAGENT", Date.UtcNow.AddHours(1), True)
                       Request.ActionPaths = {New ActionPath With {.IdxPath = 0, .IsSourcePath = True},
                           New ActionPath With {.IdxPath = 1, .ActionResult = ActionPath.ActionResults.Comparison},
                           New ActionPath With {.IdxPath = 2, .ActionResult = ActionPath.ActionResults.Comparison, .DestinationTypeFlag = ActionPath.DestinationTypeFlags.IsEFS}}
                       Return Request
                   End Function
        Dim Queued = Make()
        Dim Later = Make()
        m_Queue.QueueFileTaskRequest(Queued)
        m_Queue.QueueFileTaskRequest(Later)
        Assert.Equal(2, m_Queue.RequestQueueCount)
        Assert.NotSame(Later.ActionPaths(1), Queued.ActionPaths(1))
    End Sub

    ' An index entry left with every queue empty counts as complete whether or not the log is on.
    <Fact>
    Public Sub StaleQueueIndex_WithQueuesEmpty_IsComplete_LogOff()
        Assert.False(m_cSPI.cMELRADEXLog.LogIsActive)
        Dim Indexes = CType(GetType(TaskQueueManager).GetField("m_QueueIndexes", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(m_Queue), Dictionary(Of String, Integer))
        Indexes.Add("1|DATA\", 1)
        Assert.True(m_Queue.AllTaskRequestsComplete())
    End Sub
End Class
