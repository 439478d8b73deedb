Imports System.ServiceModel
Imports System.Threading

''' <summary>
''' The file journal service (ISPIFileJrnl of 038) that 003's SPIComService hosts. It keeps the
''' journal jobs its clients start, hands their roots to the lock manager when they ask for file
''' locking, exchanges lock lists with them, and joins the in-process journal bus (031) and the WCF
''' host (027). Written from 003's call and the contract.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class MELRADEXFileJrnl
    Inherits AltaNix.MELRADEXServiceBase
    Implements ISPIFileJrnl, IDisposable

    Private Shared s_Current As MELRADEXFileJrnl
    Private ReadOnly m_ServiceLogTaskId As String
    Private ReadOnly m_ServiceStartTime As DateTime
    Private ReadOnly m_clsValriRia As ValriRiaLib.ValriRia
    Private ReadOnly m_ServiceSet As SPIComServiceSetLib.ComServiceSet
    Private ReadOnly m_TraceRequestFlags As ElvaVo.MELRADEXEnums.LogDetailLevels
    Private m_LockManager As LockManager
    Private ReadOnly m_Jobs As New Dictionary(Of Guid, Job)
    Private ReadOnly m_Volumes As New Dictionary(Of String, Volume)(StringComparer.OrdinalIgnoreCase)
    Private m_LockSender As Thread
    Private ReadOnly m_LockSendPending As New ManualResetEvent(False)
    Private m_Terminate As Boolean
    Private m_Disposed As Boolean

    ''' <summary>The running journal service of this process.</summary>
    Friend Shared ReadOnly Property Current As MELRADEXFileJrnl
        Get
            Return s_Current
        End Get
    End Property

    Public Sub New(TraceJrnlServices As RequestTrace.RequestTypes, TraceRequestFlags As ElvaVo.MELRADEXEnums.LogDetailLevels,
                   clsValriRia As ValriRiaLib.ValriRia, MemoryStatsActive As Boolean, clsMELRADEX As MELRADEXBase,
                   cSPIW As SPIStdBaseWLib.SPIBaseW, ServiceSet As SPIComServiceSetLib.ComServiceSet)
        Me.New(clsValriRia, clsMELRADEX, cSPIW, ServiceSet, TraceRequestFlags)
        If MemoryStatsActive Then
            clsMELRADEX.cMELRADEXLog.MemoryStatsStart()
        End If
        If TraceJrnlServices <> RequestTrace.RequestTypes.None Then
            ExecuteRequest(New RequestTrace With {.RequestType = TraceJrnlServices, .LogDetailLevel = TraceRequestFlags})
        End If
        ' The in-process journal bus relays to this instance.
        RalveTec.MELRADEXJrnlBus.ptrExchangeLockLists = AddressOf ExchangeLockLists
        RalveTec.MELRADEXJrnlBus.ptrExecuteRequest = AddressOf ExecuteRequest
        RalveTec.MELRADEXJrnlBus.ptrGetServiceStatus = AddressOf GetServiceStatus
        RalveTec.MELRADEXJrnlBus.ptrQueueRequest = AddressOf QueueRequest
        RalveTec.MELRADEXJrnlBus.ptrReleaseDestinationFileLock = AddressOf ReleaseDestinationFileLock
        RalveTec.MELRADEXJrnlBus.ptrGetJournalOperationContext = AddressOf GetJournalOperationContext

        m_LockSender = New Thread(AddressOf LockSender) With {.IsBackground = True, .Name = m_ServiceLogTaskId & ".LockSender"}
        m_LockSender.Start()

        StartService(GetType(ISPIFileJrnl), clsValriRia.ServiceName_JrnlService, clsValriRia)
    End Sub

    ''' <summary>The service without its WCF host, bus and sender (what the constructor above adds).</summary>
    Friend Sub New(clsValriRia As ValriRiaLib.ValriRia, clsMELRADEX As MELRADEXBase, cSPIW As SPIStdBaseWLib.SPIBaseW,
                   ServiceSet As SPIComServiceSetLib.ComServiceSet, TraceRequestFlags As ElvaVo.MELRADEXEnums.LogDetailLevels)
        ModuleName = "MELRADEXFileJrnl"
        m_ServiceLogTaskId = ModuleName
        m_clsMELRADEX = clsMELRADEX
        m_ServiceStartTime = Date.UtcNow
        m_clsValriRia = clsValriRia
        m_ServiceSet = ServiceSet
        m_TraceRequestFlags = TraceRequestFlags
        ' 003 hands on its wide object unset; the journal builds its own then.
        JrnlGlobals.g_cSPIW = If(cSPIW, New SPIStdBaseWLib.SPIBaseW(clsMELRADEX))
        Dim OpenHandles As Boolean = False
        If clsValriRia IsNot Nothing Then
            Dim Cfg As ValriRiaLib.ComputerConfig = clsValriRia.FindOrCreateComputerConfig(SPIStdBaseWLib.MachineName.LocalMachine.ComputerName)
            OpenHandles = (Cfg.ServiceConfigsFlags And ElvaVo.MFTEnums.Server_ServiceConfigsFlags.OpenHandlesOnLockedReplicaFiles) <> 0
        End If
        m_LockManager = New LockManager(m_ServiceLogTaskId, OpenHandles)
        s_Current = Me
    End Sub

    Friend ReadOnly Property LockManager As LockManager
        Get
            Return m_LockManager
        End Get
    End Property

#Region "ISPIFileJrnl"

    ''' <summary>
    ''' StartMonitor adds a root to its job (and, with FileLocking, to the lock manager);
    ''' StopMonitor and EndRelation take roots out; EndJob ends the job. The journal reading
    ''' requests (ReadJournal, QueryJournal, PauseJournal, ResizeJournal) have no reader in this
    ''' service and are answered with an error.
    ''' </summary>
    Public Function QueueRequest(Request As RequestMonitor) As MELRADEXExceptionData Implements ISPIFileJrnl.QueueRequest
        Dim EnterId As Integer
        Try
            cSPI.LogTaskId = m_ServiceLogTaskId
            EnterId = cSPI.MELRADEXEnter(ModuleName & ".QueueRequest")
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(Request.ToString(), True, True)
            Select Case Request.RequestType
                Case RequestMonitor.RequestTypes.StartMonitor
                    Return StartMonitor(Request)
                Case RequestMonitor.RequestTypes.StopMonitor, RequestMonitor.RequestTypes.EndRelation
                    Dim Job As Job = FindJob(Request.JobKey)
                    If Job IsNot Nothing Then
                        Dim Stopped As List(Of RootPath)
                        SyncLock Job.RootPaths
                            Stopped = Job.RootPaths.Where(Function(r) r.Request.RelationId = Request.RelationId AndAlso
                                (Request.RequestType = RequestMonitor.RequestTypes.EndRelation OrElse r.Request.RootIndex = Request.RootIndex)).ToList()
                        End SyncLock
                        For Each Root In Stopped
                            StopRoot(Job, Root)
                        Next
                    End If
                    Return Nothing
                Case RequestMonitor.RequestTypes.EndJob
                    EndJob(Request.JobKey)
                    Return Nothing
                Case Else
                    Return New MELRADEXExceptionData(0, $"{Request.RequestType} is not served by the journal service on {SPIStdBaseWLib.MachineName.LocalMachine.DisplayName}. ",
                                                     EventSeverity.Error, EventCategory.FileIO)
            End Select
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Return New MELRADEXExceptionData(ex)
        Finally
            cSPI.MELRADEXExit(EnterId)
        End Try
    End Function

    Private Function StartMonitor(Request As RequestMonitor) As MELRADEXExceptionData
        Dim Job As Job
        SyncLock m_Jobs
            If Not m_Jobs.TryGetValue(Request.JobKey, Job) Then
                Job = New Job(Request)
                m_Jobs.Add(Request.JobKey, Job)
            End If
        End SyncLock
        If Not Request.ViaServiceBus AndAlso OperationContext.Current IsNot Nothing Then
            Job.Callback = OperationContext.Current.GetCallbackChannel(Of ISPIFileJrnlCallback)()
        End If
        Dim Locking As Boolean = (Request.Flags And RequestMonitor.RequestFlags.FileLocking) <> 0
        Job.ReturnLocks = Locking AndAlso (Request.Flags And RequestMonitor.RequestFlags.DoNotReturnLocks) = 0
        Job.IsConnected = True

        Dim Root As New RootPath(Request, Job)
        Dim Vol As Volume
        SyncLock m_Volumes
            Dim Letter As String = Request.RootPath.Substring(0, 1).ToUpperInvariant()
            If Not m_Volumes.TryGetValue(Letter, Vol) Then
                Vol = New Volume With {.DriveLetter = Letter}
                m_Volumes.Add(Letter, Vol)
            End If
        End SyncLock
        Root.RootVolume = Vol
        Root.JobId = Request.JobId
        SyncLock Vol.RootsOnVolume
            Vol.RootsOnVolume.Add(Root)
        End SyncLock
        SyncLock Job.RootPaths
            Job.RootPaths.Add(Root)
        End SyncLock
        If Locking Then
            Dim LockEx As MELRADEXException = m_LockManager.InitializeLockingVolume(Job, Vol)
            If LockEx IsNot Nothing Then
                StopRoot(Job, Root)
                Return New MELRADEXExceptionData(LockEx)
            End If
            m_LockManager.LockingStartRoot(Root, Vol.UNCLockingInitialized)
            Job.RequestFullLockListFromJob = True
            Job.SendFullLockList = True
            Job.SendLockStatus.Set()
            m_LockSendPending.Set()
        End If
        Return Nothing
    End Function

    Private Sub StopRoot(Job As Job, Root As RootPath)
        m_LockManager.LockingStopRoot(Root)
        SyncLock Job.RootPaths
            Job.RootPaths.Remove(Root)
        End SyncLock
        Root.Dispose()
    End Sub

    Private Sub EndJob(JobKey As Guid)
        Dim Job As Job = Nothing
        SyncLock m_Jobs
            If Not m_Jobs.TryGetValue(JobKey, Job) Then Exit Sub
            m_Jobs.Remove(JobKey)
        End SyncLock
        Job.IsConnected = False
        For Each Root In Job.RootPaths.ToList()
            StopRoot(Job, Root)
        Next
        m_LockManager.LockingEndJob(Job)
    End Sub

    Private Function FindJob(JobKey As Guid) As Job
        SyncLock m_Jobs
            Dim Job As Job = Nothing
            m_Jobs.TryGetValue(JobKey, Job)
            Return Job
        End SyncLock
    End Function

    ''' <summary>A lock list from the job: locks held or released elsewhere, and list requests.</summary>
    Public Sub ExchangeLockLists(LockList As LockList) Implements ISPIFileJrnl.ExchangeLockLists
        cSPI.LogTaskId = m_ServiceLogTaskId
        m_LockManager.ProcessLockListFromJob(LockList, LockList.JobKey)
        m_LockSendPending.Set()
    End Sub

    Public Function ExchangeLockListsWithReply(LockList As LockList) As String Implements ISPIFileJrnl.ExchangeLockListsWithReply
        ExchangeLockLists(LockList)
        Return ""
    End Function

    Public Sub LockList(LockList As LockList) Implements ISPIFileJrnl.LockList
        ExchangeLockLists(LockList)
    End Sub

    Public Function LockListWithReply(LockList As LockList) As String Implements ISPIFileJrnl.LockListWithReply
        ExchangeLockLists(LockList)
        Return ""
    End Function

    ''' <summary>Trace requests for the journal service's log.</summary>
    Public Function ExecuteRequest(Request As RequestTrace) As MELRADEXExceptionData Implements ISPIFileJrnl.ExecuteRequest
        Try
            With m_clsMELRADEX.cMELRADEXLog
                If Len(Request.TraceFolder) > 0 Then .LogFolder = Request.TraceFolder
                Select Case Request.RequestType
                    Case RequestTrace.RequestTypes.TraceStart
                        If Not .LogIsOpen Then .LogStart(True, True, 0)
                    Case RequestTrace.RequestTypes.TraceStartWrap
                        If Not .LogIsOpen Then .LogStart(True, True, 1000)
                    Case RequestTrace.RequestTypes.TraceStop
                        .LogStop()
                    Case RequestTrace.RequestTypes.TraceSplit
                        .LogStop()
                        .LogStart(True, True, 0)
                End Select
            End With
            Return Nothing
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Return New MELRADEXExceptionData(ex)
        End Try
    End Function

    Public Function GetServiceStatus(JobId As Guid, ProgramType As Integer, RequestorMachine As String, ClientVersionString As String, ClientFlags As Integer) As JrnlServiceStatus Implements ISPIFileJrnl.GetServiceStatus
        Return New JrnlServiceStatus With {
            .ServiceVersionString = m_clsMELRADEX.AssemblyVersion,
            .ServiceStartTime = m_ServiceStartTime,
            .TimeZoneUtcOffset = CInt(TimeZoneInfo.Local.GetUtcOffset(Date.Now).TotalMinutes)}
    End Function

    ''' <summary>Events, query results and responses for in-process clients go on over the journal bus.</summary>
    Public Function MonitorEvents(ResponseMon As ResponseMonitorEvents) As Boolean Implements ISPIFileJrnl.MonitorEvents
        If RalveTec.MELRADEXJrnlBus.ptrCallbackMonitorEvents Is Nothing Then Return False
        Return RalveTec.MELRADEXJrnlBus.MonitorEvents(ResponseMon)
    End Function

    Public Sub QueryJournal(ResponseQuery As ResponseQueryJournal) Implements ISPIFileJrnl.QueryJournal
        If RalveTec.MELRADEXJrnlBus.ptrCallbackQueryJournal IsNot Nothing Then RalveTec.MELRADEXJrnlBus.QueryMonitor(ResponseQuery)
    End Sub

    Public Function QueryJournalWithReply(ResponseQuery As ResponseQueryJournal) As String Implements ISPIFileJrnl.QueryJournalWithReply
        QueryJournal(ResponseQuery)
        Return ""
    End Function

    Public Sub Response(ResponseReq As ResponseToRequest) Implements ISPIFileJrnl.Response
        If RalveTec.MELRADEXJrnlBus.ptrCallbackResponse IsNot Nothing Then RalveTec.MELRADEXJrnlBus.Response(ResponseReq)
    End Sub

    Public Function ResponseWithReply(ResponseReq As ResponseToRequest) As String Implements ISPIFileJrnl.ResponseWithReply
        Response(ResponseReq)
        Return ""
    End Function

    Public Sub SendSPISerialized(MELRADEXSerialized As MELRADEXSerialized) Implements ISPIFileJrnl.SendSPISerialized
        SendSPISerializedWithReply(MELRADEXSerialized)
    End Sub

    ''' <summary>The journal service takes no serialized objects; the caller gets an error naming the type.</summary>
    Public Function SendSPISerializedWithReply(MELRADEXSerialized As MELRADEXSerialized) As MELRADEXExceptionData Implements ISPIFileJrnl.SendSPISerializedWithReply
        Return New MELRADEXExceptionData(0, $"The journal service does not accept serialized {MELRADEXSerialized.ObjectType}. ",
                                         EventSeverity.Error, EventCategory.General)
    End Function

#End Region

    Private Sub ReleaseDestinationFileLock(FullPathUpper As String)
        m_LockManager.ReleaseDestinationFileLock(FullPathUpper)
    End Sub

    Private Function GetJournalOperationContext(MachineName As String) As OperationContext
        Return OperationContext.Current
    End Function

    ''' <summary>Sends each job's pending lock list when the lock manager signals it.</summary>
    Private Sub LockSender()
        cSPI.LogTaskId = m_ServiceLogTaskId
        Do Until m_Terminate
            m_LockSendPending.WaitOne(1000)
            m_LockSendPending.Reset()
            If m_Terminate Then Exit Do
            Dim Jobs As List(Of Job)
            SyncLock m_Jobs
                Jobs = m_Jobs.Values.ToList()
            End SyncLock
            For Each Job In Jobs
                If Job.SendLockStatus.WaitOne(0) AndAlso Job.NextLockSend <= Date.UtcNow Then
                    Job.SendLockStatus.Reset()
                    Job.NextLockSend = Date.UtcNow.AddSeconds(1)
                    m_LockManager.SendLockList(Job)
                End If
            Next
        Loop
    End Sub

    ''' <summary>Closes the WCF host and opens it again.</summary>
    Friend Sub RestartServices()
        If m_ServiceHost IsNot Nothing Then
            m_ServiceHost.Abort()
            m_ServiceHost = Nothing
        End If
        StartService(GetType(ISPIFileJrnl), m_clsValriRia.ServiceName_JrnlService, m_clsValriRia)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Disposed Then Exit Sub
        m_Disposed = True
        m_Terminate = True
        m_LockSendPending.Set()
        If m_ServiceHost IsNot Nothing Then
            Try
                m_ServiceHost.Close(TimeSpan.FromSeconds(5))
            Catch ex As Exception
                m_ServiceHost.Abort()
            End Try
        End If
        For Each JobKey In m_Jobs.Keys.ToList()
            EndJob(JobKey)
        Next
        m_LockManager.Dispose()
        If s_Current Is Me Then s_Current = Nothing
        GC.SuppressFinalize(Me)
    End Sub
End Class
