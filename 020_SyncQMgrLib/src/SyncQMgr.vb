' Tracks file-task requests and runs them on a small pool of reusable background threads.
' ActiveActions and JournalActiveQIDs read the manager's request collections while holding the
' LockJrnlQueues mutex. ComputeMaxThreads samples total CPU load and narrows _MaxThreadPoolSize as
' load rises. WorkerThreadItem keeps shared active and idle thread lists guarded by
' m_LockThreadPool. StartTask hands a batch of requests to an idle or new thread, and ThreadWork
' sends the batch through AsyncSendRequests before parking itself as idle. Idle threads expire
' after two minutes, and TerminateAllThreads signals every thread to stop and waits for it.
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Threading
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.CallType
Imports ZendaTec
Imports LandaRia
Imports ElvaVo
Imports SyncSQLDBLib

Namespace SyncQMgrLib
Partial Public Class TaskQueueManager
    Implements IDisposable

#Region " Constructors & Destructor "
#End Region ' " Constructors & Destructor "

#Region " Enumerations & Constants "

#End Region ' " Enumerations Constants "

#Region " Properties "

#End Region ' " Properties "

#Region " Events "

#End Region ' " Events "

#Region " Delegates "
    ''' <summary>
    ''' Callback that receives one request and answers with a Boolean.
    ''' </summary>
    Public Delegate Function AnyScanPending(ByVal ftRequest As FileTaskRequest) As Boolean

    ''' <summary>
    ''' Callback that receives a request so its file lock can be handled by the supplier.
    ''' </summary>
    Public Delegate Sub ReleaseFileLock(ByVal ftRequest As FileTaskRequest)

#End Region ' " Delegates "

#Region " Protected Methods "
#End Region ' " Protected Methods "

#Region " Private Members "

    ' Request Queues for request execution queuing and queuing pending the completion of earlier overlapped actions

    ' for optimum throughput, throttle our task thread parallelism to account for CPU utilization
    Private m_CPUCounter As PerformanceCounter
    ''' <summary>
    ''' Thread limit last computed by ComputeMaxThreads from CPU load; it is never higher than the
    ''' processor count.
    ''' </summary>
    Private _MaxThreadPoolSize As Integer

#End Region ' " Private Members "

#Region " Public Methods "
    ''' <summary>
    ''' Returns every queued, delayed, busy or completed request whose NodeItemId begins with the
    ''' given id, so items lower in the hierarchy count too. For example, "12" matches both "12" and
    ''' "123", and an empty id matches every request. A request found in several collections is
    ''' added once for each, and SureSyncTempFolder entries are always skipped.
    ''' </summary>
    Public Function ActiveActions(ByVal NodeItemId As String) As List(Of FileTaskRequest)
        ' check all request queues for NodeItemId or items below it in the folder hierarchy
        Dim Result As New List(Of FileTaskRequest)
        Dim EnterLevel As Integer
        Try
            EnterLevel = cSPI.MELRADEXEnter("TaskQueueManager.ActiveActions", MELRADEXBase.EnterExitTraceLevels.Full)
            ' All four collections are read under one hold of the journal mutex, so the result
            ' reflects a single moment; the Finally releases it even when an error is rethrown.
            LockJrnlQueues.WaitOne()
            ' The request queue is keyed, so only its values are scanned; the delayed and
            ' completed queues are enumerated directly.
            For Each ftRequest As FileTaskRequest In m_RequestQueue.Values
                If ftRequest.NodeItemId.StartsWith(NodeItemId) AndAlso ftRequest.PrimaryFileName <> SureSyncTempFolder Then
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("RequestQueue item in use: " & ftRequest.NodeItemId & ftRequest.PrimaryFileName, True, True)
                    End If
                    Result.Add(ftRequest)
                End If
            Next
            For Each ftRequest As FileTaskRequest In m_DelayedRequestQueue
                If ftRequest.NodeItemId.StartsWith(NodeItemId) AndAlso ftRequest.PrimaryFileName <> SureSyncTempFolder Then
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("DelayedRequestQueue item in use: " & ftRequest.NodeItemId & ftRequest.PrimaryFileName, True, True)
                    End If
                    Result.Add(ftRequest)
                End If
            Next
            For Each ftRequest As FileTaskRequest In m_BusyRequests.Values
                With ftRequest
                    If .NodeItemId.StartsWith(NodeItemId) AndAlso .PrimaryFileName <> SureSyncTempFolder Then
                        If cSPI.cMELRADEXLog.LogIsActive Then
                            cSPI.cMELRADEXLog.InsertMsg("BusyRequest item in use: " & .NodeItemId & .PrimaryFileName, True, True)
                        End If
                        Result.Add(ftRequest)
                    End If
                End With
            Next
            For Each ftRequest As FileTaskRequest In m_CompletedRequestQueue
                If ftRequest.NodeItemId.StartsWith(NodeItemId) AndAlso ftRequest.PrimaryFileName <> SureSyncTempFolder Then
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("CompletedRequestQueue item in use: " & ftRequest.NodeItemId & ftRequest.PrimaryFileName, True, True)
                    End If
                    Result.Add(ftRequest)
                End If
            Next
            If Result.Count > 0 AndAlso cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("{0:n0} ActiveActions found for NodeItemId={1}", Result.Count, NodeItemId), True, True)
            End If
        Catch ex As Exception
            ' The error is attached for diagnostics and then rethrown, so callers never get a
            ' partial list.
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(EnterLevel)
            LockJrnlQueues.ReleaseMutex()
        End Try

        Return Result
    End Function
#End Region ' " Public Methods "

#Region " Friend Methods "

    ''' <summary>
    ''' Routine for detecting CPU usage and adjusting the thread pool max thread size accordingly
    ''' </summary>
    Private Sub ComputeMaxThreads()
        Dim EnterLevel As Integer
        Try
            ' Runs the CPU check; callers should expect the first call to produce no thread limit.
            EnterLevel = cSPI.MELRADEXEnter("TaskQueueManager." & System.Reflection.MethodBase.GetCurrentMethod.Name, MELRADEXBase.EnterExitTraceLevels.Full)
            ' A processor-time counter needs two readings to report a rate, so the first call only
            ' creates the counter and takes a priming sample. It leaves _MaxThreadPoolSize and
            ' m_NextMaxThreadCalc unchanged.
            If m_CPUCounter Is Nothing Then
                m_CPUCounter = New PerformanceCounter("Processor", "% Processor Time", "_Total")
                Dim Utilization As Single = m_CPUCounter.NextValue()
            Else
                Dim Utilization As Single = m_CPUCounter.NextValue()
                ' The limit starts at the processor count, and each band only lowers it when the
                ' machine has more cores than that band allows. For 8 cores at 75% load the >70
                ' band gives 4, and at 85% the result is 2. For 2 cores at 85% every test fails
                ' and the limit stays 2, and for 32 cores at 40% it is capped at 16.
                Dim MaxThreadCount As Integer = Environment.ProcessorCount

                If Utilization >= 90.0! Then
                    MaxThreadCount = 1
                ElseIf Utilization > 80.0! AndAlso MaxThreadCount > 2 Then
                    MaxThreadCount = 2
                ElseIf Utilization > 70.0! AndAlso MaxThreadCount > 4 Then
                    MaxThreadCount = 4
                ElseIf Utilization > 60.0! AndAlso MaxThreadCount > 5 Then
                    MaxThreadCount = 5
                ElseIf Utilization > 50.0! AndAlso MaxThreadCount > 6 Then
                    MaxThreadCount = 6
                ElseIf MaxThreadCount > 16 Then
                    MaxThreadCount = 16
                End If
                ' The limit is only logged when it differs from the previous value, which keeps
                ' the trace quiet when load is steady.
                If cSPI.cMELRADEXLog.LogIsActive AndAlso _MaxThreadPoolSize <> MaxThreadCount Then
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("MaxThreadPoolSize limited to {0:n0} due to CPU utilization of {1:n0}%", MaxThreadCount, Utilization), True, True)
                End If
                _MaxThreadPoolSize = MaxThreadCount
                ' Sets the time of the next recalculation to ten seconds from now.
                m_NextMaxThreadCalc = DateTime.UtcNow.AddSeconds(10)
            End If
        Catch ex As Exception
            ' Errors are recorded but not rethrown, so a failing counter leaves the previous limit
            ' in place.
            SPI_AssertErrAttach(ex, "", "")
        Finally
            cSPI.MELRADEXExit(EnterLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Collects the distinct QIDs of pending and completed journal work. The HashSet drops
    ''' duplicates before the list is built, and the work is done under the same mutex that
    ''' ActiveActions uses.
    ''' </summary>
    Public Function JournalActiveQIDs() As List(Of Guid)
        Using LockWait As New MELRADEXMutexWait(LockJrnlQueues)
            Dim QIDs As New HashSet(Of Guid)
            For Each ftRequest As FileTaskRequest In m_JrnlWorkQueue.Values
                QIDs.Add(ftRequest.QID)
            Next
            For Each ftRequest As FileTaskRequest In m_CompletedJrnlWork
                QIDs.Add(ftRequest.QID)
            Next
            Return New List(Of Guid)(QIDs)
        End Using
    End Function
#End Region ' " Friend Methods "

#Region " Private Methods "
#End Region ' " Private Methods "

#Region " Nested Classes "
    ''' <summary>
    ''' Holds self-generated change events for one root. The events are keyed by a case-insensitive
    ''' string, and a queue of keys is kept for expiry.
    ''' </summary>
    Private Class SelfGenEventRoot
        Public Class SelfGenEvent
            Public Property IsFolderTrunc As Boolean
            Public Property IsFolderSecurityChange As Boolean
            Public Property ExpireTime As DateTime
        End Class

        Public Property RelIdx As Integer
        Public Property RootIdx As Integer
        ''' <summary>
        ''' Starts at the maximum sentinel, so any real expiry time is earlier.
        ''' </summary>
        Public Property NextSelfChangeExpire As DateTime = MELRADEXBase.DBDateSafeMax
        Public Property SelfGenChangeEvents As New Dictionary(Of String, SelfGenEvent)(500, StringComparer.OrdinalIgnoreCase)
        Public Property NextSelfGenExpires As New Queue(Of String)(200)
    End Class ' SelfGenEventRoot
#End Region ' " Nested Classes "

#Region " IDisposable "
#End Region ' " IDisposable "

End Class ' TaskQueueManager
''' <summary>
''' A pooled background thread that runs one batch of requests at a time. Instances move between the
''' shared active and idle lists, and they may only be touched under m_LockThreadPool.
''' </summary>
Friend Class WorkerThreadItem
    Implements IDisposable

#Region " Constructors & Destructor "
#End Region ' " Constructors & Destructor "

#Region " Enumerations & Constants "
    Private Shared ModuleName As String = "WorkerThreadItem"
#End Region ' " Enumerations Constants "

#Region " Properties "
    ''' <summary>
    ''' Shared by every instance; both lists are read and changed only inside SyncLock
    ''' m_LockThreadPool.
    ''' </summary>
    Private Shared m_ActiveWorkerThreads As New LinkedList(Of WorkerThreadItem)
    Private Shared m_IdleThreadPool As New LinkedList(Of WorkerThreadItem)
    Private Shared m_LockThreadPool As New Object
    ''' <summary>
    ''' Earliest idle expiry among idle threads, or the max sentinel when none is due; StartTask
    ''' skips the expiry scan until this time passes.
    ''' </summary>
    Private Shared m_NextIdleExpire As DateTime = MELRADEXBase.DBDateSafeMax
#End Region ' " Properties "

#Region " Private Members "
    ''' <summary>
    ''' Signalled to wake the thread for a batch or for termination, and reset by the thread before
    ''' it becomes idle.
    ''' </summary>
    Private Property m_WaitForWork As New ManualResetEvent(False)
    Private Property m_IdleExpiration As DateTime
    Friend Property TerminateThread As Boolean
    Private m_RequestsToSend As List(Of FileTaskRequest)
    Protected Property m_Thread As Thread
    Private disposedValue As Boolean
#End Region ' " Private Members "

#Region " Events "
#End Region ' " Events "

#Region " Delegates "
#End Region ' " Delegates "

#Region " Protected Methods "
#End Region ' " Protected Methods "

#Region " Public Methods "

#End Region ' " Public Methods "

#Region " Friend Methods "
    ''' <summary>
    ''' Assigns a batch to a worker. The front of the idle list is taken first, and since ThreadWork
    ''' adds idle threads with AddFirst, the most recently idled thread is reused while older ones
    ''' are left to expire.
    ''' </summary>
    Friend Shared Sub StartTask(ByVal RequestsToSend As List(Of FileTaskRequest))
        Dim wtiThread As WorkerThreadItem = Nothing
        SyncLock m_LockThreadPool
            If m_IdleThreadPool.Count > 0 Then
                wtiThread = m_IdleThreadPool(0)
                m_IdleThreadPool.RemoveFirst()
                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("Idle thread re-used. ThreadId={0}, m_IdleThreadPool.Count={1:n0}", wtiThread.m_Thread.ManagedThreadId, m_IdleThreadPool.Count), True, True)
                End If
            Else
                wtiThread = New WorkerThreadItem
                ' A new thread blocks on m_WaitForWork, which is only set at the end of this
                ' method after m_RequestsToSend has been assigned, so the thread never starts work
                ' without its batch.
                wtiThread.m_Thread = New Thread(AddressOf wtiThread.ThreadWork)
                wtiThread.m_Thread.IsBackground = True
                wtiThread.m_Thread.Start()

                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("New worker thread created. ThreadId={0}", wtiThread.m_Thread.ManagedThreadId), True, True)
                End If
            End If
            ' The chosen thread is already off the idle list here, so the expiry scan below cannot
            ' terminate it.
            m_ActiveWorkerThreads.AddLast(wtiThread)

            wtiThread.TerminateThread = False
            wtiThread.m_RequestsToSend = RequestsToSend
            wtiThread.m_IdleExpiration = MELRADEXBase.DBDateSafeMax
            ' Idle threads are only scanned once the earliest known expiry has passed. The scan
            ' resets the marker and then recomputes it as the minimum over the threads that
            ' survive. For example, with idle threads due at t+1 and t+3 and a check at t+2, the
            ' first is released and the marker becomes t+3.
            If DateTime.UtcNow >= m_NextIdleExpire Then
                m_NextIdleExpire = MELRADEXBase.DBDateSafeMax
                ' The scan walks backwards so that removing an item does not shift the indexes
                ' still to be visited.
                For idx As Integer = m_IdleThreadPool.Count - 1 To 0 Step -1
                    Dim wtiCheck As WorkerThreadItem = m_IdleThreadPool(idx)
                    With wtiCheck
                        If DateTime.UtcNow >= .m_IdleExpiration Then
                            m_IdleThreadPool.Remove(wtiCheck)
                            If cSPI.cMELRADEXLog.LogIsActive Then
                                cSPI.cMELRADEXLog.InsertMsg(String.Format("Releasing idle ThreadId={0}, m_IdleThreadPool.Count={1:n0}", wtiCheck.m_Thread.ManagedThreadId, m_IdleThreadPool.Count), True, True)
                            End If
                            ' The expired thread is woken with TerminateThread set, so it leaves
                            ' its loop and disposes itself.
                            .TerminateThread = True
                            .m_WaitForWork.Set()
                        ElseIf .m_IdleExpiration < m_NextIdleExpire Then
                            m_NextIdleExpire = .m_IdleExpiration
                        End If
                    End With
                Next
            End If
        End SyncLock
        ' Signals outside the lock; the fields were already set under the lock, so the worker sees
        ' its new batch.
        wtiThread.m_WaitForWork.Set()
    End Sub ' StartTask


    ''' <summary>
    ''' Flags and wakes every active and idle thread, then waits up to five seconds for each one, so
    ''' shutdown can take five seconds per thread that does not stop.
    ''' </summary>
    Friend Shared Sub TerminateAllThreads()
        Dim EnterLevel As Integer
        Try
            EnterLevel = cSPI.MELRADEXEnter(ModuleName & ".TerminateAllThreads", MELRADEXBase.EnterExitTraceLevels.Full)
            Dim wtiThreadList As New List(Of WorkerThreadItem)
            ' The threads are copied under the lock but joined outside it, because each thread's
            ' Finally needs m_LockThreadPool. Joining while holding the lock would stall every
            ' thread for the full timeout.
            SyncLock m_LockThreadPool
                For Each wtiThread As WorkerThreadItem In m_ActiveWorkerThreads
                    wtiThreadList.Add(wtiThread)
                    wtiThread.TerminateThread = True
                    wtiThread.m_WaitForWork.Set()
                Next
                For Each wtiThread As WorkerThreadItem In m_IdleThreadPool
                    wtiThreadList.Add(wtiThread)
                    wtiThread.TerminateThread = True
                    wtiThread.m_WaitForWork.Set()
                Next
            End SyncLock
            Dim NoRelease As New List(Of WorkerThreadItem)
            For Each wtiThread As WorkerThreadItem In wtiThreadList
                Dim EventThread As Thread
                SyncLock m_LockThreadPool
                    EventThread = wtiThread.m_Thread
                End SyncLock
                If EventThread IsNot Nothing Then
                    EventThread.Join(5000)
                End If
            Next
        Catch ex As Exception
            SPI_AssertNotify(ex, "", "")
        Finally
            cSPI.MELRADEXExit(EnterLevel)
        End Try
    End Sub ' TerminateAllThreads
#End Region ' " Friend Methods "

#Region " Private Methods "
    ''' <summary>
    ''' Loop body of a pooled thread: it waits for a signal, sends the batch, then returns itself to
    ''' the idle list. TerminateThread is checked after waking and after sending, so a stop request
    ''' is honoured without another wait.
    ''' </summary>
    Private Sub ThreadWork()
        If Len(Thread.CurrentThread.Name) = 0 Then
            Thread.CurrentThread.Name = "ThreadWork"
        End If
        Dim EnterLevel As Integer
        Try
            EnterLevel = cSPI.MELRADEXEnter(ModuleName & ".ThreadWork", MELRADEXBase.EnterExitTraceLevels.Full)

            While Not TerminateThread
                m_WaitForWork.WaitOne()
                If TerminateThread Then Exit While
                TaskQueueManager.cTaskQueueManager.AsyncSendRequests(m_RequestsToSend)
                If TerminateThread Then Exit While

                SyncLock m_LockThreadPool
                    ' The reset and the move to the idle list happen under the same lock that
                    ' StartTask uses. A thread can therefore only be picked and signalled after
                    ' its reset, and no wake-up is lost.
                    m_WaitForWork.Reset()
                    ' The thread becomes eligible for release two minutes after it goes idle, and
                    ' the shared marker is pulled earlier if this is now the soonest expiry.
                    m_IdleExpiration = DateTime.UtcNow.AddMinutes(2)
                    If m_IdleExpiration < m_NextIdleExpire Then m_NextIdleExpire = m_IdleExpiration
                    m_ActiveWorkerThreads.Remove(Me)
                    m_IdleThreadPool.AddFirst(Me)
                End SyncLock
            End While
        Catch ex As Exception
            SPI_AssertNotify(ex, "", "")
        Finally
            ' The thread may exit from either list, also after an exception, so it is removed from
            ' whichever one holds it before it disposes itself.
            SyncLock m_LockThreadPool
                m_WaitForWork.Reset()
                If m_ActiveWorkerThreads.Contains(Me) Then
                    m_ActiveWorkerThreads.Remove(Me)
                End If
                If m_IdleThreadPool.Contains(Me) Then
                    m_IdleThreadPool.Remove(Me)
                End If
            End SyncLock
            cSPI.MELRADEXExit(EnterLevel)
            ' The thread disposes its own item after it has left both lists. Anything found in the
            ' lists under the lock therefore still has its wait event.
            Me.Dispose()
            cSPI.ThreadRelease()
        End Try
    End Sub
#End Region ' " Private Methods "

#Region " IDisposable "
    ' IDisposable
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        Dim EnterLevel As Integer
        ' Runs once per instance; disposedValue is set even when disposing is False.
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    EnterLevel = cSPI.MELRADEXEnter(ModuleName & ".Dispose", MELRADEXBase.EnterExitTraceLevels.Full)
                    SyncLock m_LockThreadPool
                        If m_RequestsToSend IsNot Nothing Then
                            ' Clear empties the same list instance that StartTask received, so the
                            ' caller's list is emptied as well.
                            m_RequestsToSend.Clear()
                            m_RequestsToSend = Nothing
                        End If
                        If m_WaitForWork IsNot Nothing Then
                            m_WaitForWork.Dispose()
                            m_WaitForWork = Nothing
                        End If
                    End SyncLock
                Catch ex As Exception
                    SPI_AssertNotify(ex, "", "")
                Finally
                    cSPI.MELRADEXExit(EnterLevel)
                End Try
            End If
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Standard dispose pattern: releases resources and suppresses finalization.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region ' " IDisposable
End Class ' WorkerThreadItem
End Namespace
