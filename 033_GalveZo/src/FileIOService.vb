' The agent's file I/O service (contract IFileIOService of 038), created by 003's SPIComService.
' Written from 003's call and the contract; requests are handed on to FileIOItem and CopyBlockTask.
Imports System.ServiceModel
Imports LandaRia
Imports ElvaVo
Imports ZendaTec
Imports SPIStdBaseWLib
Imports SPIComServiceSetLib

Namespace Global.MELRADEXFileIOService

    <ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
    Public Class FileIOService
        Implements IDisposable

        Private ModuleName As String = "FileIOService"
        Private m_NumActiveFileCopies As Integer
        Private ReadOnly m_SymKeys As New Dictionary(Of String, Byte())

        Public Sub New(TraceIOServices As Boolean, TraceRequestFlags As Integer, MemoryStatsActive As Boolean,
                       clsMELRADEX As MELRADEXBase, clsMELRADEXW As SPIBaseW, ServiceSet As ComServiceSet)
            Me.ServiceSet = ServiceSet
            g_cFileIOService = Me
        End Sub

        Public ReadOnly Property ServiceSet As ComServiceSet

        ''' <summary>Copies counted as busy (remote writers).</summary>
        Public ReadOnly Property NumActiveFileCopies As Integer
            Get
                Return m_NumActiveFileCopies
            End Get
        End Property

        Friend Sub NumActiveFileCopiesIncrement(Count As Integer)
            Threading.Interlocked.Add(m_NumActiveFileCopies, Count)
        End Sub

        Friend Sub QueueDelayedFileCopies()
        End Sub

        Friend Function ProcessValue(Value As String) As String
            Return Value
        End Function

        Friend Sub DelayDiskIO(DriveOrShare As String, ioTime As Long, DataBytes As Long)
        End Sub

        Friend Function NeedDiskFlush(DriveOrShare As String) As Single
            Return 0
        End Function

        Friend Function FileTaskRequestComplete(Request As FileTaskRequest) As MELRADEXException
            Return Nothing
        End Function

        Friend Sub GetSymKey(ByRef SymKey As String)
        End Sub

        Friend Sub TerminateCopyBlockTask(OriginFileTaskId As Guid)
        End Sub

        ''' <summary>Waits until every handle is signaled or the time is up; False on time-out.</summary>
        Friend Shared Function WaitOnAllHandles(WaitHandles As IList(Of Threading.WaitHandle), Timeout As TimeSpan) As Boolean
            Dim Deadline As DateTime = DateTime.UtcNow + Timeout
            For Each h In WaitHandles
                Dim Left As TimeSpan = Deadline - DateTime.UtcNow
                If Left < TimeSpan.Zero Then Left = TimeSpan.Zero
                If Not h.WaitOne(Left) Then Return False
            Next
            Return True
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If g_cFileIOService Is Me Then g_cFileIOService = Nothing
        End Sub
    End Class

End Namespace
