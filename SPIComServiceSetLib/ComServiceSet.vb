Imports LandaRia
Imports ValriRiaLib

''' <summary>
''' The connections of a program to agent services: one ComServiceItem per computer, keyed by the
''' item's id (ComServerGuid). Raises the status events the services send back, and keeps the file
''' I/O requests waiting for their answer.
''' </summary>
Public Class ComServiceSet
    Implements IDisposable

    ' Not a dictionary itself: callers import the class's members (Imports ...ComServiceSet) and
    ' use the name Item for their own variables.
    Private ReadOnly m_Items As New ConcurrentDictionary(Of Guid, ComServiceItem)

    Friend ReadOnly cSPI As MELRADEXBase
    Private ReadOnly m_ValriRia As ValriRia
    Private ReadOnly m_CreateLock As New Object
    Private ReadOnly m_Pending As New ConcurrentDictionary(Of Guid, PendingRequest)
    Private m_Disposed As Boolean

    Public Event StatusPackages(StatusPackages As StatusPackage(), ComServiceId As Guid)
    Public Event StatusCommand(CommandRequest As CommandRequest, ComServiceId As Guid)
    Public Event StatusObjectChange(ObjectChange As ObjectChange, ComServiceId As Guid)
    Public Event StatusLicenseUpdate(ServiceLicenses As LicenseUpdate, SchedLicenses As LicenseUpdate)
    Public Event ConnectionLost(ServiceItem As ComServiceItem, exMELRADEX As MELRADEXException, ServiceName As String)
    Public Event ConnectionRecovered(ServiceItem As ComServiceItem, ServiceName As String)

    Public Sub New(clsMELRADEX As MELRADEXBase, clsValriRia As ValriRia)
        cSPI = clsMELRADEX
        m_ValriRia = clsValriRia
        If Not m_ValriRia.DBConfigLoaded Then m_ValriRia.InitServiceConfig2(False, True)
        JobDisplayId = If(clsMELRADEX Is Nothing, "", clsMELRADEX.ProductTracePrefix)
    End Sub

#Region "Properties"
    Public ReadOnly Property clsValriRia As ValriRia
        Get
            Return m_ValriRia
        End Get
    End Property

    ''' <summary>Identifies this program's connections at the services (a job id of its own).</summary>
    Public ReadOnly Property JobId As Guid = Guid.NewGuid
    ''' <summary>Identifies this set as the sender of messages.</summary>
    Public ReadOnly Property SourceId As Guid = Guid.NewGuid
    Public Property JobDisplayId As String
    ''' <summary>Trace asked of the file I/O services for this program's jobs.</summary>
    Public Property TraceIOJob As RequestTrace.RequestTypes
    ''' <summary>Trace asked of the status services this program connects to.</summary>
    Public Property TraceStatusServices As RequestTrace.RequestTypes
    Public Property LogDetailLevel As MELRADEXEnums.LogDetailLevels

    ''' <summary>Retransmissions counted by the file transfers of this program, per second.</summary>
    Public Property RetransmitsPerSecond As Integer

    ''' <summary>The bandwidth limit of this machine (bytes per millisecond, 0 for none) from its configuration.</summary>
    Public ReadOnly Property SystemLimitBytesPerMS As Single
        Get
            Return LocalServiceItem.ComputerConfig.SystemLimitBytesPerMS
        End Get
    End Property
#End Region

#Region "Items"
    Public ReadOnly Property Values As ICollection(Of ComServiceItem)
        Get
            Return m_Items.Values
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return m_Items.Count
        End Get
    End Property

    ''' <summary>The item of a connection id (ComServiceId of the status messages).</summary>
    Public Function TryGetValue(ComServiceId As Guid, ByRef ServiceItem As ComServiceItem) As Boolean
        Return m_Items.TryGetValue(ComServiceId, ServiceItem)
    End Function

    ''' <summary>The item of this machine.</summary>
    Public ReadOnly Property LocalServiceItem As ComServiceItem
        Get
            Return FindOrCreateServiceItem(SPIStdBaseWLib.MachineName.LocalMachine.ComputerName)
        End Get
    End Property

    ''' <summary>The item of a computer, Nothing when the set has none.</summary>
    Public Function FindServiceByComputerName(ComputerName As String) As ComServiceItem
        If Len(ComputerName) = 0 Then Return Nothing
        Dim NameUpper = ComputerName.Trim.ToUpperInvariant
        Return Values.FirstOrDefault(Function(i) i.ComServerNameUpper = NameUpper)
    End Function

    ''' <summary>
    ''' The item of a computer; made (with the computer's configuration, created when missing) when the
    ''' set has none.
    ''' </summary>
    Public Function FindOrCreateServiceItem(ComputerName As String, Optional AccessName As String = "",
                                            Optional AgentFlags As AgentConfig_Flags = AgentConfig_Flags.None) As ComServiceItem
        Return FindOrCreateServiceItem(ComputerName, Server_ServiceConfigsFlags.None, AccessName, AgentFlags)
    End Function

    ''' <summary>As above; a computer new to the configuration gets ServiceFlags.</summary>
    Public Function FindOrCreateServiceItem(ComputerName As String, ServiceFlags As Server_ServiceConfigsFlags, AccessName As String,
                                            AgentFlags As AgentConfig_Flags) As ComServiceItem
        If Len(ComputerName) = 0 Then Throw New ArgumentException("A computer name is required.", NameOf(ComputerName))
        SyncLock m_CreateLock
            Dim ServiceItem = FindServiceByComputerName(ComputerName)
            If ServiceItem Is Nothing Then
                Dim Config = m_ValriRia.FindOrCreateServiceConfig(ComputerName.Trim, AccessName, AgentFlags, ServiceFlags:=ServiceFlags)
                ServiceItem = New ComServiceItem(Me, Config.ComputerName)
                m_Items.TryAdd(ServiceItem.ComServerGuid, ServiceItem)
            End If
            Return ServiceItem
        End SyncLock
    End Function

    ''' <summary>Drops an item's connections and takes it out of the set.</summary>
    Public Sub RemoveComServiceItem(ServiceItem As ComServiceItem)
        If ServiceItem Is Nothing Then Return
        Dim Removed As ComServiceItem = Nothing
        m_Items.TryRemove(ServiceItem.ComServerGuid, Removed)
        ServiceItem.DropConnections(False, False, False, "")
    End Sub

    ''' <summary>Drops every connection and empties the set.</summary>
    Public Sub DropAllServiceItemClasses()
        For Each ServiceItem In Values.ToList
            RemoveComServiceItem(ServiceItem)
        Next
    End Sub

    Public Sub SignalConnectionRecovered(ServiceItem As ComServiceItem, ServiceName As String)
        RaiseEvent ConnectionRecovered(ServiceItem, ServiceName)
    End Sub

    Friend Sub SignalConnectionLost(ServiceItem As ComServiceItem, ex As MELRADEXException, ServiceName As String)
        RaiseEvent ConnectionLost(ServiceItem, ex, ServiceName)
    End Sub
#End Region

#Region "Status callbacks"
    Friend Sub OnStatusPackages(Packages As StatusPackage(), ComServiceId As Guid)
        RaiseEvent StatusPackages(Packages, ComServiceId)
    End Sub

    Friend Sub OnStatusCommand(Request As CommandRequest, ComServiceId As Guid)
        RaiseEvent StatusCommand(Request, ComServiceId)
    End Sub

    Friend Sub OnStatusObjectChange(Change As ObjectChange, ComServiceId As Guid)
        RaiseEvent StatusObjectChange(Change, ComServiceId)
    End Sub

    Friend Function OnLicenseUpdate(ServiceLicenses As LicenseUpdate) As LicenseUpdate
        Dim Sched As New LicenseUpdate
        RaiseEvent StatusLicenseUpdate(ServiceLicenses, Sched)
        Return Sched
    End Function
#End Region

#Region "File I/O requests waiting for their answer"
    Friend Class PendingRequest
        Public ReadOnly Done As New Threading.ManualResetEventSlim(False)
        Public Response As Object
        Public Aborted As Boolean
    End Class

    Friend Function AddPending(RequestId As Guid) As PendingRequest
        Dim p As New PendingRequest
        m_Pending(RequestId) = p
        Return p
    End Function

    Friend Sub RemovePending(RequestId As Guid)
        Dim p As PendingRequest = Nothing
        m_Pending.TryRemove(RequestId, p)
    End Sub

    ''' <summary>An answer came for a request: the waiting caller gets it. False when nobody waits for it.</summary>
    Friend Function CompletePending(RequestId As Guid, Response As Object) As Boolean
        Dim p As PendingRequest = Nothing
        If Not m_Pending.TryGetValue(RequestId, p) Then Return False
        p.Response = Response
        p.Done.Set()
        Return True
    End Function

    ''' <summary>The request was given up: a caller still waiting for its answer stops waiting.</summary>
    Public Sub FileIORequestAborted(RequestId As Guid)
        Dim p As PendingRequest = Nothing
        If m_Pending.TryRemove(RequestId, p) Then
            p.Aborted = True
            p.Done.Set()
        End If
    End Sub

    ''' <summary>Disposes a wait handle of a finished asynchronous call; one still waiting is left alone.</summary>
    Public Shared Sub DisposeWaitHandleIfSignaled(Handle As Threading.WaitHandle)
        If Handle Is Nothing Then Return
        Try
            If Handle.WaitOne(0) Then Handle.Dispose()
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    ''' <summary>Hands the data blocks a request carried back to the buffer pool (LandaRia.BufferManager).</summary>
    Public Sub ReleaseBuffers(Request As FileTaskRequest)
        If Request Is Nothing Then Return
        If Request.Buffer IsNot Nothing Then ReleaseBlock(Request.Buffer)
        If Request.FileBuffers IsNot Nothing Then
            For Each fb In Request.FileBuffers
                If fb IsNot Nothing Then ReleaseBlock(fb)
            Next
        End If
    End Sub

    Private Shared Sub ReleaseBlock(fb As FileBuffer)
        Dim Bytes = fb.Buffer
        If Bytes Is Nothing Then Return
        fb.Buffer = Nothing
        LandaRia.BufferManager.ReleaseBuffer(Bytes)
    End Sub
#End Region

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Disposed Then Return
        m_Disposed = True
        For Each p In m_Pending.Keys.ToList
            FileIORequestAborted(p)
        Next
        DropAllServiceItemClasses()
    End Sub
End Class
