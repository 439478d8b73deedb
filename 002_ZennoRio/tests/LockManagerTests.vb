Imports System.Reflection
Imports System.Runtime.Serialization
Imports ZennoRio

''' <summary>
''' The journal lock manager's rules for granting and releasing file locks. A job reaches the lock
''' manager through InitializeLockingVolume once the locking driver is attached, and a RootPath
''' opens a Windows handle on its folder; neither exists under Mono, so these tests put the roots
''' and the job in place the way those two leave them and then go through the lock manager's own
''' methods.
''' </summary>
Public Class LockManagerTests
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
    Private Const CopyPath As String = "D:\A.TXT"

    Private ReadOnly m_JobKey As Guid = Guid.NewGuid()
    Private ReadOnly m_Job As Job
    Private ReadOnly m_LockManager As LockManager
    Private ReadOnly m_ActiveJob As Object
    Private ReadOnly m_Local As String = SPIStdBaseWLib.MachineName.LocalMachine.ComputerNameUpper

    Public Sub New()
        JrnlGlobals.g_cSPIW = New SPIStdBaseWLib.SPIBaseW(New MELRADEXBase("LockManagerTests", MELRADEXBase.ProductIds.Undefined, "1.0", "1.0"))
        m_LockManager = New LockManager("LockManagerTests", False)
        Dim Request As New RequestMonitor With {.JobKey = m_JobKey, .RelationId = 1, .RootIndex = 0, .RootPath = "C:\DATA\",
            .RequestType = RequestMonitor.RequestTypes.StartMonitor, .Flags = RequestMonitor.RequestFlags.FileLocking, .Rules = {}}
        m_Job = New Job(Request) With {.IsConnected = True}
        ' Relation 1 keeps C:\DATA (root 0) and this machine's copy on D:\ (root 1) in step.
        AddRoot(Request, "\DATA\", "C")
        Dim Replica As RequestMonitor = Request.Clone()
        Replica.RootIndex = 1
        Replica.RootPath = "D:\"
        AddRoot(Replica, "\", "D")
        ' The job as InitializeLockingVolume records it once the volume is attached.
        m_ActiveJob = Activator.CreateInstance(GetType(LockManager).GetNestedType("ActiveJob", BindingFlags.NonPublic), True)
        m_ActiveJob.GetType().GetProperty("Job").SetValue(m_ActiveJob, m_Job)
        CType(GetField(m_LockManager, "m_ActiveJobs"), IDictionary).Add(m_JobKey, m_ActiveJob)
    End Sub

    ''' <summary>A root as its constructor leaves it, without the folder handle.</summary>
    Private Sub AddRoot(Request As RequestMonitor, RootPathUpper As String, DriveLetter As String)
        Dim Root = CType(FormatterServices.GetUninitializedObject(GetType(RootPath)), RootPath)
        SetField(Root, "m_Request", Request)
        SetField(Root, "m_Job", m_Job)
        SetField(Root, "_RootPathUpper", RootPathUpper)
        Root.RootVolume = New Volume With {.DriveLetter = DriveLetter}
        m_Job.RootPaths.Add(Root)
    End Sub

    Private Shared Sub SetField(Target As Object, Name As String, Value As Object)
        Target.GetType().GetField(Name, Flags).SetValue(Target, Value)
    End Sub

    Private Shared Function GetField(Target As Object, Name As String) As Object
        Return Target.GetType().GetField(Name, Flags).GetValue(Target)
    End Function

    ''' <summary>A lock the job reports for C:\DATA\a.txt (root 0).</summary>
    Private Function RemoteLock(Computer As String, Owner As String) As LockStatus
        Return New LockStatus With {.ComputerName = Computer, .LockingServiceSID = Computer, .LockOwner = Owner,
            .RelationId = 1, .RootIndex = 0, .Folder = "\", .FileName = "a.txt", .JobKey = m_JobKey,
            .LockId = Guid.NewGuid(), .LockStartTime = Date.UtcNow, .Flags = LockStatus.LockStatus_Flags.LockItem}
    End Function

    ''' <summary>An open of the copy on this machine, answered as LockingGetMessagesEnd answers the driver.</summary>
    Private Function LocalOpen(Owner As String) As String
        Dim NewEvent As New LockStatus With {.ComputerName = m_Local, .LockingServiceSID = m_Local, .LockOwner = Owner,
            .RelationId = 1, .RootIndex = 1, .Folder = "\", .FileName = "A.TXT", .JobKey = m_JobKey, .RuleIndex = 0}
        Dim Existing As Object = Nothing
        Dim Master = CType(GetField(m_LockManager, "m_MasterLockList"), IDictionary)
        If Master.Contains(CopyPath) Then Existing = Master(CopyPath)
        Dim Process = GetType(LockManager).GetMethod("ProcessLocalLockList", Flags)
        Return Process.Invoke(m_LockManager, {NewEvent, m_ActiveJob, Existing, CopyPath}).ToString()
    End Function

    Private Sub SendFromJob(ParamArray Locks As LockStatus())
        m_LockManager.ProcessLockListFromJob(New LockList With {.JobKey = m_JobKey, .Locks = Locks.ToList()}, m_JobKey)
    End Sub

    <Fact>
    Public Sub LockHeldElsewhereDeniesOpensOfTheCopyUntilReleasedThenGrantsAgain()
        ' Nothing held: an open with an owner is granted a lock.
        Assert.Equal("AllowLock", LocalOpen("DOM\alice"))

        ' Another machine holds the file: the job hands its lock on, and opens of this machine's
        ' copy are denied; each blocked user is recorded once.
        Dim Held As LockStatus = RemoteLock("OTHERPC", "DOM\bob")
        SendFromJob(Held)
        Assert.Equal("DOM\bob", m_LockManager.GetFileAlteredBy(CopyPath))
        Assert.Equal("DenyOpen", LocalOpen("DOM\alice"))
        Assert.Equal("DenyOpen", LocalOpen("DOM\alice"))
        Assert.Equal("DenyOpen", LocalOpen("DOM\carol"))
        Assert.Equal({"DOM\alice", "DOM\carol"}, Held.BlockedUsers)

        ' The holder releases it (no computer name): the lock leaves the lists and the next open
        ' is granted its own lock again.
        Dim Released As LockStatus = RemoteLock("", "")
        Released.LockId = Held.LockId
        SendFromJob(Released)
        Assert.Equal("", m_LockManager.GetFileAlteredBy(CopyPath))
        Assert.Equal("AllowLock", LocalOpen("DOM\alice"))
    End Sub

    <Fact>
    Public Sub IntPtr64_GivesTheHandleOfAPointerValueToAWaitHandle()
        Using Signalled As New Threading.ManualResetEvent(False), Waiter As New Threading.ManualResetEvent(False)
            Dim Value As New LockManager.IntPtr64 With {.Long64 = Signalled.SafeWaitHandle.DangerousGetHandle().ToInt64()}
            Waiter.SafeWaitHandle = New Microsoft.Win32.SafeHandles.SafeWaitHandle(Value.Pointer, False)
            Signalled.Set()
            Assert.True(Waiter.WaitOne(0))
        End Using
    End Sub

    <Fact>
    Public Sub OpenOfTheLockedRootItselfIsLetThrough()
        SendFromJob(RemoteLock("OTHERPC", "DOM\bob"))
        Dim Master = CType(GetField(m_LockManager, "m_MasterLockList"), IDictionary)
        Dim Process = GetType(LockManager).GetMethod("ProcessLocalLockList", Flags)
        Dim NewEvent As New LockStatus With {.LockOwner = "DOM\alice", .RelationId = 1, .RootIndex = 0, .Folder = "\", .FileName = "A.TXT"}
        Assert.Equal("AllowOpen", Process.Invoke(m_LockManager, {NewEvent, m_ActiveJob, Master("C:\DATA\A.TXT"), "C:\DATA\A.TXT"}).ToString())
    End Sub

    <Fact>
    Public Sub OpenWithoutOwnerIsAllowedWithoutLock()
        Assert.Equal("AllowOpen", LocalOpen(""))
    End Sub

    <Fact>
    Public Sub ReleaseOfAnotherFileLeavesTheLock()
        SendFromJob(RemoteLock("OTHERPC", "DOM\bob"))
        Dim Other As LockStatus = RemoteLock("", "")
        Other.FileName = "b.txt"
        SendFromJob(Other)
        Assert.Equal("DOM\bob", m_LockManager.GetFileAlteredBy(CopyPath))
        Assert.Equal("DenyOpen", LocalOpen("DOM\alice"))
    End Sub
End Class
