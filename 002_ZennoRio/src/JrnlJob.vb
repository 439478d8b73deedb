''' <summary>
''' One journal job of the service: the roots a client asked it to monitor (RequestMonitor with
''' StartMonitor), the client's callback for lock lists, and the state the lock manager reads and
''' sets for it. Written from the LockManager and MELRADEXFileJrnl calls.
''' </summary>
Friend Class Job
    Public Property JobKey As Guid
    Public Property JobDisplayId As String = ""
    Public Property ComServiceId As Guid
    Public ReadOnly Property RootPaths As New List(Of RootPath)
    Public Property ReturnLocks As Boolean
    Public Property IsConnected As Boolean
    Public Property RequestFullLockListFromJob As Boolean
    Public Property SendFullLockList As Boolean
    Public Property NextLockSend As DateTime
    Public Property MaxBufferSize As Integer = 65536
    Public ReadOnly Property RequestPending As New Threading.ManualResetEvent(False)
    Public ReadOnly Property SendLockStatus As New Threading.ManualResetEvent(False)
    ''' <summary>The client's journal callback; Nothing for a job reached over the service bus.</summary>
    Friend Property Callback As ISPIFileJrnlCallback
    ''' <summary>Who last altered each path (upper case full path), as the lock driver saw it.</summary>
    Private ReadOnly m_AlteredBy As New Dictionary(Of String, String)(StringComparer.Ordinal)

    Public Sub New(Request As RequestMonitor)
        JobKey = Request.JobKey
        JobDisplayId = Request.JobDisplayId
        ComServiceId = Request.ComServiceId
    End Sub

    ''' <summary>True when one root of the job lies in or under another root of the job.</summary>
    Public ReadOnly Property HasOverlappingRoots As Boolean
        Get
            SyncLock RootPaths
                For Each r1 In RootPaths
                    For Each r2 In RootPaths
                        If r1 IsNot r2 AndAlso r1.RootVolume Is r2.RootVolume AndAlso
                                r2.RootPathUpper.StartsWith(r1.RootPathUpper, StringComparison.Ordinal) Then Return True
                    Next
                Next
            End SyncLock
            Return False
        End Get
    End Property

    Public Function FindRootByKey(RelationId As Integer, RootIndex As Integer) As RootPath
        SyncLock RootPaths
            Return RootPaths.FirstOrDefault(Function(r) r.Request.RelationId = RelationId AndAlso r.Request.RootIndex = RootIndex)
        End SyncLock
    End Function

    ''' <summary>The full root path (drive letter and folder, no trailing backslash) of the root a lock names.</summary>
    Public Function GetRootPath(Lock As LockStatus) As String
        Dim Root As RootPath = FindRootByKey(Lock.RelationId, Lock.RootIndex)
        If Root Is Nothing Then Return ""
        Return Root.FullRootPath
    End Function

    ''' <summary>
    ''' Sets RuleIndex to the first rule of the lock's root that monitors open files and takes
    ''' the file; the lock's Folder is made relative to the root. RuleIndex stays -1 otherwise.
    ''' </summary>
    Public Sub LockingCheckRules(Lock As LockStatus)
        Lock.RuleIndex = -1
        Dim Root As RootPath = FindRootByKey(Lock.RelationId, Lock.RootIndex)
        If Root Is Nothing OrElse Root.Request.Rules Is Nothing Then Exit Sub
        Dim FolderUpper As String = If(Lock.Folder, "").ToUpperInvariant()
        If Not FolderUpper.EndsWith("\") Then FolderUpper &= "\"
        ' The driver reports the path with or without the drive letter.
        If FolderUpper.Length > 1 AndAlso FolderUpper(1) = ":"c Then FolderUpper = FolderUpper.Substring(2)
        If Not FolderUpper.StartsWith(Root.RootPathUpper, StringComparison.Ordinal) Then Exit Sub
        Dim Relative As String = FolderUpper.Substring(Root.RootPathUpper.Length - 1)
        Dim FileUpper As String = If(Lock.FileName, "").ToUpperInvariant()
        For RuleIdx As Integer = 0 To Root.Request.Rules.Length - 1
            Dim Rule As MonitorRule = Root.Request.Rules(RuleIdx)
            If Rule.Skip OrElse (Rule.Flags And MonitorRule.MonitorRule_Flags.ProcessOpenFiles) = 0 Then Continue For
            If Relative <> "\" AndAlso Not Rule.ProcessSubfolders Then Continue For
            If Not SubfolderTaken(Rule, Relative) OrElse Not FileTaken(Rule, FileUpper) Then Continue For
            Lock.RuleIndex = RuleIdx
            Lock.Folder = Relative
            Lock.Flags = Lock.Flags Or LockStatus.LockStatus_Flags.LockItem
            Exit For
        Next
    End Sub

    Private Shared Function SubfolderTaken(Rule As MonitorRule, Relative As String) As Boolean
        If Rule.Subfolders Is Nothing OrElse Rule.Subfolders.Length = 0 Then Return True
        Dim Included As Boolean = Not Rule.Subfolders.Any(Function(s) Not s.Exclude)
        For Each Sf In Rule.Subfolders
            If Relative Like Sf.SubfolderMask OrElse (Relative.TrimEnd("\"c) Like Sf.SubfolderMask) Then
                If Sf.Exclude Then Return False
                Included = True
            End If
        Next
        Return Included
    End Function

    Private Shared Function FileTaken(Rule As MonitorRule, FileUpper As String) As Boolean
        If Rule.FileMasks Is Nothing OrElse Rule.FileMasks.Length = 0 Then Return True
        Dim Included As Boolean = Not Rule.FileMasks.Any(Function(m) Not m.Exclude)
        For Each Fm In Rule.FileMasks
            If FileUpper Like Fm.Mask Then
                If Fm.Exclude Then Return False
                Included = True
            End If
        Next
        Return Included
    End Function

    Public Sub SaveAlteredBy(FullPathUpper As String, LockOwner As String)
        SyncLock m_AlteredBy
            m_AlteredBy(FullPathUpper) = LockOwner
        End SyncLock
    End Sub

    Friend Function GetAlteredBy(FullPathUpper As String) As String
        SyncLock m_AlteredBy
            Dim Owner As String = Nothing
            m_AlteredBy.TryGetValue(FullPathUpper, Owner)
            Return If(Owner, "")
        End SyncLock
    End Function

    ''' <summary>
    ''' Sends a lock list to the client: over its WCF callback, or over the in-process journal
    ''' bus when the job came through the service bus. True when the client took it.
    ''' </summary>
    Public Function SendLockListToJob(List As LockList) As Boolean
        If Callback IsNot Nothing Then
            Return Len(Callback.CallbackLockListWithReply(List)) = 0
        End If
        If RalveTec.MELRADEXJrnlBus.ptrCallbackLockList IsNot Nothing Then
            RalveTec.MELRADEXJrnlBus.LockList(List)
            Return True
        End If
        Return False
    End Function
End Class

''' <summary>A local volume holding monitored roots.</summary>
Friend Class Volume
    Public Property DriveLetter As String
    Public ReadOnly Property RootsOnVolume As New List(Of RootPath)
    ''' <summary>Set once the shares on this volume have been passed to the locking driver.</summary>
    Friend UNCLockingInitialized As Boolean
End Class

''' <summary>The journal reader of one job on one volume (RootPath.JobVolJournalIO).</summary>
Friend Class JournalIO
End Class

''' <summary>Root request flags the lock manager tests on RequestMonitor.Flags.</summary>
Friend Class RootRequest
    <Flags>
    Friend Enum RootPathFlags As Integer
        None = 0
        ''' <summary>Report a lock against the first root of its relation (a bit RequestFlags leaves free).</summary>
        SkipHidingForeignLocks = &H100
    End Enum
End Class

''' <summary>Runs work items of the service on the thread pool, each under its task id.</summary>
Friend Class JrnlTaskManager
    Friend Function QueueTask(TaskId As String, Work As Action) As Task
        Return Task.Run(Sub()
                            Try
                                Work()
                            Catch ex As Exception
                                SPI_AssertNotify(ex, "", TaskId)
                            End Try
                        End Sub)
    End Function
End Class
