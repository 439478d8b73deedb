' Represents one job group folder in the desktop tree, backed by a DesktopFolder database row that
' it loads, edits, inserts, deletes and reports to the status client. The first constructor builds
' a new folder in memory and leaves the insert to ApplyUpdates; for the computers root it fetches
' or inserts the row at once. The second constructor wraps an existing row, loads its security,
' then loads children according to the row's flag bits. Schedules of SQL, endpoint and log
' receiver folders sit directly in FolderObjects, while other job groups keep their items in
' system sub-folders made by CreateSystemFolders. UpdateFolderItem applies incoming change
' records, and ApplyUpdates, DbUpdateCompleted and DeleteItem write local edits to the database
' and broadcast ObjectChange records in that order.
Imports System.Windows
Imports System.Data.Entity
Imports SyncObjSecurityLib
Imports LandaRia.MELRADEX_Common
Imports ElvaVo.MELRADEXEnums
Imports SPIStdBaseWLib
Imports SPIStdBaseWLib.SPIBaseW
Imports GalbeTec.ctlPropertiesWPF
Imports SPISqlLib
Imports WelreRix

Namespace SyncDesktop
''' <summary>
''' Item for JobGroup folder
''' </summary>
Public Class DesktopFolder
    Inherits TreeObjectItem

#Region "Members"
    ''' <summary>
    ''' Prefix for the trace entries passed to MELRADEXEnter. The constructors and SetOriginalValues
    ''' rebuild it from the folder name, so a folder named Computers traces as
    ''' "DesktopFolder[Computers].ApplyUpdates".
    ''' </summary>
    Private ModuleName As String = "DesktopFolder"

    ''' <summary>
    ''' The database row this item wraps. ApplyUpdates writes edits into this object, while
    ''' UpdateFolderItem and CancelUpdates replace it with a freshly queried untracked copy, so a
    ''' reference to it held elsewhere can go stale.
    ''' </summary>
    Private m_DesktopFoldersRow As SyncSQLDBLib.DesktopFolder = Nothing
    ''' <summary>
    ''' Sub-folders created by CreateSystemFolders. Each stays Nothing when the folder kind excludes
    ''' it (Restores exists only for folders that are neither SQL nor endpoint), so code that reads
    ''' them checks for Nothing before looping.
    ''' </summary>
    Private m_RelationsSystemFolder As DesktopSystemFolder = Nothing
    Private m_RestoresSystemFolder As DesktopSystemFolder = Nothing
    Private m_SchedulesSystemFolder As DesktopSystemFolder = Nothing
    Private m_MonitorsSystemFolder As DesktopSystemFolder = Nothing
    ''' <summary>
    ''' Set only by the first constructor. It marks the folder that holds the Servers and
    ''' Workstations sub-folders instead of job sub-folders, and it also picks the system-folder
    ''' variant of the general page in SetUIProperties.
    ''' </summary>
    Private m_IsComputerRoot As Boolean = False
    ''' <summary>
    ''' Comes from the constructor argument for new folders and from the LogReceivers bit of the row
    ''' otherwise. SetOriginalValues recomputes it from the row on every refresh, so after a save
    ''' the stored flags decide its value.
    ''' </summary>
    Private m_IsLogReceiver As Boolean = False

    ''' <summary>
    ''' Filled only by CreateComputerRootFolder. UpdateServers moves ServerItem children between
    ''' this folder and the Workstations folder depending on whether the server entry reports
    ''' IsServer.
    ''' </summary>
    Private m_ServersSystemFolder As DesktopSystemFolder = Nothing
    Private m_WorkstationsSystemFolder As DesktopSystemFolder = Nothing

    ''' <summary>
    ''' Set by ApplyUpdates when security items were edited. DbUpdateCompleted reads it to reload
    ''' child security and to add PermissionsChanged to the broadcast, then clears it in its Finally
    ''' block.
    ''' </summary>
    Private m_SecurityChanged As Boolean = False

    ''' <summary>
    ''' Editable options mirrored from the row's Flags bits by SetOriginalValues and written back
    ''' bit by bit in ApplyUpdates, each only when its key appears in m_ChangedHash.
    ''' </summary>
    Private m_DisplaySAJobsInStatus As Boolean = False
    Private m_PromptForStartComment As Boolean = False
    Private m_PromptForStopComment As Boolean = False

    ''' <summary>
    ''' True from CreateDesktopFolder until the first save that ApplyUpdates performs with its own
    ''' context. It chooses between inserting the row and attaching it as modified, and makes
    ''' DbUpdateCompleted receive Add instead of Update.
    ''' </summary>
    Private m_IsNewObject As Boolean = False
#End Region

#Region "Constructors/Destructors"
    ''' <summary>
    ''' Constructor for Adding a new folder. 
    ''' </summary>
    ''' <param name="IsSqlObject">True if building SQL Backup job group folder.</param>
    ''' <param name="IsRootFolder">True for creating the root folder.</param>
    ''' <param name="ParentFolderSet">DesktopFolderSet that contains this folder.</param>
    ''' <param name="AsWizard">True for invoking the desktop editor as a wizard.</param>
    ''' <param name="IsComputerRoot">True for the computers root folder.</param>
    ''' <remarks>Sets Permissions to full rights, because this is the user that created this object.</remarks>
    Public Sub New(ByVal IsSqlObject As Boolean, _
                ByVal IsRootFolder As Boolean, _
                ByVal ParentFolderSet As DesktopFoldersSet, _
                ByVal AsWizard As Boolean, _
                ByVal IsEndpointObject As Boolean, _
                ByVal IsComputerRoot As Boolean, _
                Optional ByVal IsLogReceiver As Boolean = False)

        Dim EnterLevel As Integer
        Dim FolderName As String
        Try
            IsSqlProtectionObject = IsSqlObject
            IsSyncEndpointObject = IsEndpointObject
            m_IsComputerRoot = IsComputerRoot
            m_IsLogReceiver = IsLogReceiver
            ' This name only seeds ModuleName for tracing. CreateDesktopFolder chooses the stored
            ' name again with its own default and uniqueness loop. The checks run in a fixed
            ' precedence: log receiver, endpoint, SQL, then computers root.
            FolderName = "New Job Group Folder"
            If IsLogReceiver Then
                FolderName = MachineName.LocalMachine.ComputerName & " Received Logs"
            ElseIf IsSyncEndpointObject Then
                FolderName = MachineName.LocalMachine.ComputerName & " SureSync Endpoint Jobs"
            ElseIf IsSqlProtectionObject Then
                FolderName = MachineName.LocalMachine.ComputerName & " SQL Protection Jobs"
            ElseIf IsComputerRoot Then
                FolderName = "Computers"
            End If
            ModuleName = String.Format("DesktopFolder[{0}]", FolderName)
            ' MELRADEXEnter returns a level that the Finally block hands back to MELRADEXExit,
            ' which keeps entry and exit paired even when an exception is caught below.
            EnterLevel = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name)
            m_AsWizard = AsWizard
            Me.ParentDesktopFoldersSet = ParentFolderSet
            ' The computers root skips CreateDesktopFolder and the default-security step below;
            ' its row is fetched or inserted immediately inside CreateComputerRootFolder instead
            ' of waiting for ApplyUpdates.
            If IsComputerRoot Then
                'This is the Computer's root folder, just make a FolderItem and a Root System Folder.
                CreateComputerRootFolder()
            Else
                ' A False return means the id, name or row could not be prepared. The throw lands
                ' in the Catch of this constructor, which only reports it, so the steps after it
                ' are skipped but construction does not fail outward.
                If CreateDesktopFolder(IsRootFolder) = False Then
                    Throw New System.Exception(SPI_Msg(5907))
                End If
                'Add in default security to this folder.
                If SecurityItems.Count = 0 Then
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("Adding default security. ", True)
                    End If
                    cObjSecurity.CreateDefaultSecurityForFolder(m_DesktopFoldersRow)
                    LoadSecurity(False, 0, 0)
                End If
                'For new folders that will be added, so user is OK.
                If m_SecurityItems.Count <> 0 AndAlso m_AsWizard Then
                    Permissions = CType(20543, PermissionGrantedFlags)
                End If
            End If
            'There are no Properties to display for this object. 
            FolderType = TreeObjectType.Root
            ' Must run after m_AsWizard is set, because SetUIProperties leaves the Security page
            ' out of UIPropertyControls during a wizard run.
            SetUIProperties()

            'Set the original values for editing and comparing. 
            SetOriginalValues(True)
            ' PathName is "F" followed by the folder id, e.g. id 12 gives "F12". For a new folder
            ' the id is the one reserved by CreateDesktopFolder, for the computers root the one
            ' from the control values.
            PathName = "F" & m_DesktopFoldersRow.DesktopFolderId.ToString
        Catch ex As Exception
            ' Construction errors are reported through DebugNotify and not rethrown, so the caller
            ' still receives an instance and must not assume every step completed.
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(EnterLevel)
        End Try

    End Sub

    ''' <summary>
    ''' Constructor with the Desktop Folder row from the DB.
    ''' </summary>
    ''' <param name="row">JobsGroupFolders row</param>
    ''' <param name="ParentFolderSet">DesktopFolderSet that contains this folder.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal row As SyncSQLDBLib.DesktopFolder, _
                   ByVal ParentFolderSet As DesktopFoldersSet)
        Dim EnterLevel As Integer
        Try

            ' The stored folder name is available immediately here, so tracing uses it from the
            ' start instead of a computed default.
            ModuleName = String.Format("DesktopFolder[{0}]", row.FolderName)
            EnterLevel = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name)
            Me.ParentDesktopFoldersSet = ParentFolderSet
            'Set the Row that this object contains, so it can be used for many operations. 
            m_DesktopFoldersRow = row
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(m_DesktopFoldersRow.ToString, True)
            End If
            'There are no Properties to display for this object. 
            FolderType = TreeObjectType.Root
            ' The id is copied before any loader runs, because LoadLogReceivers,
            ' LoadSchedulesForSQL and LoadMonitorsForEndpoint all select schedules by this
            ' folder's DesktopFolderId.
            m_DesktopFolderId = m_DesktopFoldersRow.DesktopFolderId
            PathName = "F" & m_DesktopFoldersRow.DesktopFolderId.ToString
            ' The folder kind is decoded from the row's Flags bits. A row with both the
            ' SqlSchedules and LogReceivers bits set is loaded as a log receiver below, since that
            ' test comes first.
            IsSqlProtectionObject = (row.Flags And CInt(JobGroupFlags.SqlSchedules)) <> 0
            IsSyncEndpointObject = (row.Flags And CInt(JobGroupFlags.EndpointSchedules)) <> 0
            m_IsLogReceiver = (row.Flags And JobGroupFlags.LogReceivers) <> 0
            SetUIProperties()
            'Set the original values for editing and comparing. 
            SetOriginalValues()
            'Before we load up the Relations, Restores, and other objects, load the security. 
            LoadSecurity()
            ' A folder with no security rows gets default security created from its row and loaded
            ' again, so the EffectiveRights call below evaluates a populated definition set.
            If Me.SecurityItems.Count = 0 Then
                'If we have no security, try again and recreate it from source. 
                cObjSecurity.CreateDefaultSecurityForFolder(Me.m_DesktopFoldersRow)
                LoadSecurity()
            End If
            'Get the rights, so we set the manage flag. This is for the initial update. 
            Permissions = cObjSecurity.EffectiveRights(m_DesktopFoldersRow.DesktopFolderId, 0, 0, False, CurUserSecurityGroups)
            'Get the Jobs in the folder. 

            If IsLogReceiver Then
                ' Exactly one loader runs: log receivers first, then the job-group check that
                ' builds the system sub-folders, then SQL schedules. Any other folder is treated
                ' as an endpoint folder whose schedules sit directly in FolderObjects.
                LoadLogReceivers()
            ElseIf IsSureSyncObject Then
                CreateSystemFolders()
            ElseIf IsSqlProtectionObject Then
                LoadSchedulesForSQL()
            Else
                LoadMonitorsForEndpoint()
            End If
        Catch ex As Exception
            ' As in the other constructor, failures are reported and swallowed, so a folder whose
            ' children failed to load still appears in the tree.
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(EnterLevel)
        End Try

    End Sub

#End Region

    Public Overrides ReadOnly Property CanUpdate As Boolean
        Get
            Return MyBase.CanUpdate
        End Get
    End Property

#Region "Properties"
    Public ReadOnly Property IsComputerRoot As Boolean
        Get
            Return m_IsComputerRoot
        End Get
    End Property


    Public ReadOnly Property IsLogReceiver As Boolean
        Get
            Return m_IsLogReceiver
        End Get
    End Property

    ''' <summary>
    ''' True whenever the ManagePermission bit is present in Permissions, regardless of the other
    ''' bits.
    ''' </summary>
    Public ReadOnly Property HasPermissions As Boolean
        Get
            Dim HasPers As Boolean = False
            If (Permissions And PermissionGrantedFlags.ManagePermission) <> 0 Then
                HasPers = True
            End If
            Return HasPers
        End Get
    End Property

    Public ReadOnly Property RelationsSystemFolder() As DesktopSystemFolder
        Get
            Return Me.m_RelationsSystemFolder
        End Get
    End Property

    Public ReadOnly Property RestoresSystemFolder() As DesktopSystemFolder
        Get
            Return Me.m_RestoresSystemFolder
        End Get
    End Property

    Public ReadOnly Property SchedulesSystemFolder() As DesktopSystemFolder
        Get
            Return Me.m_SchedulesSystemFolder
        End Get
    End Property

    Public ReadOnly Property MonitorsSystemFolder() As DesktopSystemFolder
        Get
            Return Me.m_MonitorsSystemFolder
        End Get
    End Property

    Public ReadOnly Property ServersSystemFolder() As DesktopSystemFolder
        Get
            Return Me.m_ServersSystemFolder
        End Get
    End Property

    Public ReadOnly Property WorkstationSystemsFolder() As DesktopSystemFolder
        Get
            Return Me.m_WorkstationsSystemFolder
        End Get
    End Property

    Public ReadOnly Property DesktopFolderRow() As SyncSQLDBLib.DesktopFolder
        Get
            Return Me.m_DesktopFoldersRow
        End Get
    End Property

    Public Property DisplaySAJobsInStatus() As Boolean
        Get
            Return m_DisplaySAJobsInStatus
        End Get
        Set(ByVal value As Boolean)
            ' The notification fires only when the value really changes, so assigning the current
            ' value again raises nothing. The same pattern is used by the two comment prompt
            ' properties below.
            If value <> m_DisplaySAJobsInStatus Then
                m_DisplaySAJobsInStatus = value
                OnPropertyChanged("DisplaySAJobsInStatus")
            End If
        End Set
    End Property
    Public Property PromptForStartComment() As Boolean
        Get
            Return m_PromptForStartComment
        End Get
        Set(ByVal value As Boolean)
            If value <> m_PromptForStartComment Then
                m_PromptForStartComment = value
                OnPropertyChanged("PromptForStartComment")
            End If
        End Set
    End Property


    Public Property PromptForStopComment() As Boolean
        Get
            Return m_PromptForStopComment
        End Get
        Set(ByVal value As Boolean)
            If value <> m_PromptForStopComment Then
                m_PromptForStopComment = value
                OnPropertyChanged("PromptForStopComment")
            End If
        End Set
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' This searches through the Schedules, and Monitors to find the desired Schedule.
    ''' </summary>
    ''' <param name="SchedId">Schedule ID that we are trying to locate.</param>
    ''' <returns>Returns the DesktopScheduleItem for the schedule, if found.</returns>
    ''' <remarks>At the time this was written, it was not possible to link directly to the Monitors from outside the 
    ''' Monitors tree node.</remarks>
    Public Function GetScheduleItem(ByVal SchedId As Integer) As DesktopScheduleItem
        ' Searches the Schedules sub-folder first and then Monitors, stopping at the first
        ' ScheduleId match, and returns Nothing when neither sub-folder exists or holds the id.
        ' The typed For Each casts every child to DesktopScheduleItem, so these sub-folders are
        ' expected to hold only that type. Errors are reported and rethrown.
        Dim EnterLevel As Integer
        Dim AllJobsSchedule As DesktopScheduleItem = Nothing
        Try
            EnterLevel = cSPI.MELRADEXEnter(ModuleName & ".GetScheduleItem")
            'Look in the Monitors and Schedules folders. 
            If Me.SchedulesSystemFolder IsNot Nothing Then
                For Each FolderObject As DesktopScheduleItem In Me.SchedulesSystemFolder.FolderObjects
                    If FolderObject.ScheduleId = SchedId Then
                        AllJobsSchedule = FolderObject
                        Exit For
                    End If
                Next
            End If
            If AllJobsSchedule Is Nothing AndAlso MonitorsSystemFolder IsNot Nothing Then
                For Each FolderObject As DesktopScheduleItem In Me.MonitorsSystemFolder.FolderObjects
                    If FolderObject.ScheduleId = SchedId Then
                        AllJobsSchedule = FolderObject
                        Exit For
                    End If
                Next
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EnterLevel)
        End Try
        Return AllJobsSchedule

    End Function

    ''' <summary>
    ''' Counterpart of GetScheduleItem for jobs: checks Relations and then Restores by JobId, the
    ''' first match wins, and Nothing comes back when neither sub-folder has the id. Errors are
    ''' reported and rethrown.
    ''' </summary>
    Public Function GetRelationItem(ByVal RelId As Integer) As DesktopJobItem
        Dim EnterLevel As Integer
        Dim FoundRelationItem As DesktopJobItem = Nothing
        Try
            EnterLevel = cSPI.MELRADEXEnter(ModuleName & ".GetRelationItem")
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("Searching for JobId={0} in Folder {1}", _
                                                      RelId, Me.ObjectName), True)
            End If

            'Look in the Relations and Restores folders. 
            If RelationsSystemFolder IsNot Nothing Then
                For Each FolderObject As DesktopJobItem In RelationsSystemFolder.FolderObjects
                    If FolderObject.JobId = RelId Then
                        FoundRelationItem = FolderObject
                        Exit For
                    End If
                Next
            End If
            If FoundRelationItem Is Nothing AndAlso RestoresSystemFolder IsNot Nothing Then
                For Each FolderObject As DesktopJobItem In Me.RestoresSystemFolder.FolderObjects
                    If FolderObject.JobId = RelId Then
                        FoundRelationItem = FolderObject
                        Exit For
                    End If
                Next
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EnterLevel)
        End Try
        Return FoundRelationItem

    End Function

    ''' <summary>
    ''' This sub is called when the status client changes something which results in changes necessary in the Client 
    ''' Services tree.
    ''' </summary>
    ''' <param name="ObjectChange"></param>
    ''' <remarks>
    ''' This should only handle incremental changes that are called from the Status Client when something 
    ''' significant happens in the database. This procedure should only make changes that result from some other 
    ''' procedure that updates the database, ideally from the status client side.
    ''' </remarks>
    Public Overrides Function UpdateFolderItem(ByVal ObjectChange As ZendaTec.ObjectChange) As TreeObjectItem
        ' Dispatches on the change's PropertyType. AttributesGeneral refreshes this folder's own
        ' row, security and permissions. For SQL or endpoint folders, schedule changes are matched
        ' against FolderObjects. Other folders route the change to the matching system sub-folder.
        ' It returns the child that was added or updated, Me when a child was removed, or Nothing.
        Dim EnterLevel As Integer
        Dim ChangeReturn As TreeObjectItem = Nothing
        Try
            EnterLevel = cSPI.MELRADEXEnter(ModuleName & ".UpdateFolderItem")
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("DesktopFolderId={0}, FolderName={1}", Me.DesktopFolderId, Me.ObjectName) & Environment.NewLine & ObjectChange.ToString, True)
            End If
            If ObjectChange.PropertyType = PropertyPageTypes.AttributesGeneral Then
                ' A positive FolderId reloads the row untracked, so SetOriginalValues below picks
                ' up remote edits to name, description and flags; otherwise the values are re-read
                ' from the current row.
                If ObjectChange.FolderId > 0 Then
                    'This change applies to a folder.
                    Using EntityContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)
                        m_DesktopFoldersRow = EntityHelper.ExecuteLinqQuery(Of SyncSQLDBLib.DesktopFolder)(Function() _
                                                (From r In EntityContext.DesktopFolders.AsNoTracking _
                                                    Where r.DesktopFolderId = ObjectChange.FolderId _
                                                    Select r).FirstOrDefault, "m_DesktopFoldersRow")
                    End Using
                End If
                ' Passing True for RaiseChangeEvents lets CacheOriginalPropertyValue raise change
                ' events for values that arrived from outside this editor.
                SetOriginalValues(False, True)
                If (ObjectChange.Flags And ZendaTec.ObjectChange.ObjChangeFlags.PermissionsChanged) <> 0 Then
                    LoadSecurity()
                End If
                'Let's get the Folder update and Change the folder permissions. 
                Dim NewPermissions As PermissionGrantedFlags = cObjSecurity.EffectiveRights(m_DesktopFoldersRow.DesktopFolderId, 0, 0, False, CurUserSecurityGroups)
                ' Sub-folders are told to recompute inherited permissions only when the effective
                ' rights actually differ. The Enable bit of the incoming change is passed
                ' unchanged to each sub-folder that exists.
                If NewPermissions <> Permissions Then
                    Permissions = NewPermissions
                    If Not RelationsSystemFolder Is Nothing Then
                        RelationsSystemFolder.UpdateInheritedPermissions((ObjectChange.Flags And ZendaTec.ObjectChange.ObjChangeFlags.Enable) <> 0)
                    End If
                    If Not RestoresSystemFolder Is Nothing Then
                        RestoresSystemFolder.UpdateInheritedPermissions((ObjectChange.Flags And ZendaTec.ObjectChange.ObjChangeFlags.Enable) <> 0)
                    End If
                    If Not SchedulesSystemFolder Is Nothing Then
                        SchedulesSystemFolder.UpdateInheritedPermissions((ObjectChange.Flags And ZendaTec.ObjectChange.ObjChangeFlags.Enable) <> 0)
                    End If
                    If Not MonitorsSystemFolder Is Nothing Then
                        MonitorsSystemFolder.UpdateInheritedPermissions((ObjectChange.Flags And ZendaTec.ObjectChange.ObjChangeFlags.Enable) <> 0)
                    End If
                End If
            ElseIf IsSyncEndpointObject OrElse IsSqlProtectionObject Then
                ' SQL and endpoint folders keep their schedules directly in FolderObjects, so
                ' schedule changes are matched here rather than in a sub-folder.
                If ObjectChange.PropertyType = PropertyPageTypes.AttributesEndpoint OrElse _
                ObjectChange.PropertyType = PropertyPageTypes.AttributesSqlSchedules Then
                    'Determine if we are adding or updating the Schedule object. 
                    Dim SchedItem As DesktopScheduleItem = Nothing
                    ' If the schedule is already present, AddOrAttach is cleared so the change is
                    ' handled as an update. For example, an add for ScheduleId 7 that is already
                    ' shown falls through to the branch that updates the existing item.
                    For Each FolderItem As DesktopScheduleItem In FolderObjects
                        If FolderItem.ScheduleId = ObjectChange.ScheduleId Then
                            SchedItem = FolderItem
                            ObjectChange.Flags = ObjectChange.Flags And (Not ZendaTec.ObjectChange.ObjChangeFlags.AddOrAttach)
                            Exit For
                        End If
                    Next
                    If (ObjectChange.Flags And ZendaTec.ObjectChange.ObjChangeFlags.AddOrAttach) <> 0 Then
                        Using EntityContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)
                            ' The new schedule is read untracked. If it is not yet visible in the
                            ' database, the change is logged and dropped and Nothing is returned.
                            Dim NewSchedRow As SyncSQLDBLib.Schedule = EntityHelper.ExecuteLinqQuery(Of SyncSQLDBLib.Schedule)(Function() _
                                                                    (From r In EntityContext.Schedules.AsNoTracking _
                                                                    Where r.ScheduleId = ObjectChange.ScheduleId _
                                                                    Select r).FirstOrDefault, "NewSchedRow")
                            If NewSchedRow Is Nothing Then
                                If cSPI.cMELRADEXLog.LogIsActive Then
                                    cSPI.cMELRADEXLog.InsertMsg(String.Format("Unable to locate ScheduleRow for SchedId={0}, after creation.", ObjectChange.ScheduleId), True)
                                End If
                                Return ChangeReturn
                            End If
                            ' GetScheduleItem looks only in the Schedules and Monitors
                            ' sub-folders, so a match there means the schedule is already shown
                            ' under this item and nothing new is inserted.
                            Dim NewSchedItem As DesktopScheduleItem = GetScheduleItem(ObjectChange.ScheduleId)
                            If NewSchedItem IsNot Nothing Then
                                Return ChangeReturn
                            End If
                            ' The LogReceiverJob bit decides the child type: a LogReceiverItem for
                            ' log receivers, otherwise a DesktopScheduleItem. Either one is
                            ' inserted and returned as the result.
                            If (ObjectChange.Flags And ZendaTec.ObjectChange.ObjChangeFlags.LogReceiverJob) <> 0 Then
                                'This is a log receiver that just got turned on remotely. 
                                Dim LogReceiver As New LogReceiverItem(NewSchedRow, Me, Me)
                                Me.InsertFolderObject(LogReceiver)
                                ChangeReturn = LogReceiver
                            Else
                                NewSchedItem = New DesktopScheduleItem(NewSchedRow, Me, Me, False)
                                Me.InsertFolderObject(NewSchedItem)
                                ChangeReturn = NewSchedItem
                            End If
                            Return ChangeReturn
                        End Using
                    ElseIf (ObjectChange.Flags And ZendaTec.ObjectChange.ObjChangeFlags.LogReceiverJob) <> 0 AndAlso Len(ObjectChange.ChangeText) > 0 AndAlso _
                            ObjectChange.ChangeText.Contains("|" & MachineName.LocalMachine.ComputerNameUpper & "|") = False Then
                        'This change is a case where we were a log receiver, and decided to change that with WBM. 
                        Dim LogItem As LogReceiverItem = (From FolderItem As LogReceiverItem In FolderObjects _
                                                                        Where FolderItem.ScheduleId = ObjectChange.ScheduleId).FirstOrDefault
                        'If this is a delete, remove it, and return the object change. 
                        If LogItem IsNot Nothing AndAlso (ObjectChange.Flags And ZendaTec.ObjectChange.ObjChangeFlags.Delete) <> 0 Then
                            ' This branch runs for log receiver changes whose ChangeText lacks
                            ' this machine's "|NAME|" segment. For example, ChangeText
                            ' "5|HOSTA|desc" seen on machine HOSTB does not match, so a Delete
                            ' removes the item and returns Me, and any other change is passed to
                            ' the item.
                            Me.FolderObjects.Remove(LogItem)
                            Return Me
                        End If
                        ChangeReturn = LogItem.UpdateFolderItem(ObjectChange)
                    ElseIf SchedItem IsNot Nothing Then
                        ' Remaining case: an existing schedule. A Delete removes it; any other
                        ' change is applied to the item, which is then dropped from the tree if
                        ' the current user no longer has ManagePermission on it.
                        If (ObjectChange.Flags And ZendaTec.ObjectChange.ObjChangeFlags.Delete) <> 0 Then
                            Me.FolderObjects.Remove(SchedItem)
                            Return Me
                        End If
                        'Hand the object the change, so it can alter the UI. 
                        ChangeReturn = SchedItem.UpdateFolderItem(ObjectChange)
                        'If permissions changed for this object, we must make sure we remove it. 
                        If (SchedItem.Permissions And PermissionGrantedFlags.ManagePermission) = 0 Then
                            Me.FolderObjects.Remove(SchedItem)
                        End If
                    End If
                ElseIf ObjectChange.PropertyType = PropertyPageTypes.AttributesJobOptions OrElse _
                    ObjectChange.PropertyType = PropertyPageTypes.AttributesRelations Then
                    'If the Parent folder object Added/Changed/Deleted an replaced. We need to tell the jobs to reload.
                    For Each FolderObject As DesktopScheduleItem In FolderObjects
                        ' Job definition and relation changes are handed to every schedule in the
                        ' folder, so each child reloads the jobs it uses.
                        FolderObject.UpdateFolderItem(ObjectChange)
                    Next
                End If
            Else
                'This handles all schedule time changes, and notification changes. 
                'Contains code to handle adds etc.
                Dim FolderCollection As DesktopSystemFolder = Nothing
                ' For job-group folders the PropertyType selects one sub-folder. Job options go to
                ' Relations unless AddOption is set, in which case Restores receives them.
                If ObjectChange.PropertyType = PropertyPageTypes.AttributesRelations Then
                    FolderCollection = Me.RelationsSystemFolder
                ElseIf ObjectChange.PropertyType = PropertyPageTypes.AttributesRestores Then
                    FolderCollection = Me.RestoresSystemFolder
                ElseIf ObjectChange.PropertyType = PropertyPageTypes.AttributesSqlSchedules Then
                    FolderCollection = Me.SchedulesSystemFolder
                ElseIf ObjectChange.PropertyType = PropertyPageTypes.AttributesEndpoint Then
                    FolderCollection = Me.MonitorsSystemFolder
                ElseIf ObjectChange.PropertyType = PropertyPageTypes.AttributesJobOptions Then
                    FolderCollection = Me.RelationsSystemFolder
                    If (ObjectChange.Flags And ZendaTec.ObjectChange.ObjChangeFlags.AddOption) <> 0 Then
                        FolderCollection = Me.RestoresSystemFolder
                    End If
                ElseIf ObjectChange.PropertyType = PropertyPageTypes.AttributesPathInfo Then
                    ' Path info changes are applied to both Relations and Restores, and the method
                    ' returns Nothing without the schedule propagation below.
                    Me.RelationsSystemFolder.UpdateFolderItem(ObjectChange)
                    Me.RestoresSystemFolder.UpdateFolderItem(ObjectChange)
                    Return Nothing
                End If
                'Apply any events that may effect the system folder.
                If Not FolderCollection Is Nothing Then
                    ChangeReturn = FolderCollection.UpdateFolderItem(ObjectChange)
                End If
                ' After the sub-folder update, relation and job option changes are pushed to every
                ' schedule that has a JobDefinitions row for the changed RelationId, found by
                ' joining Schedules to JobDefinitions on ScheduleId.
                If ObjectChange.PropertyType = PropertyPageTypes.AttributesJobOptions OrElse _
                ObjectChange.PropertyType = PropertyPageTypes.AttributesRelations Then
                    'Handle JobDefinition updates. Propogate the change down to the affected schedules.
                    Using EntityContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)
                        Dim SchedulesToCheck As List(Of Integer) = EntityHelper.ExecuteLinqQuery(Of List(Of Integer))(Function() _
                                                                    (From r In EntityContext.Schedules.AsNoTracking _
                                                                        Join d In EntityContext.JobDefinitions _
                                                                        On r.ScheduleId Equals d.ScheduleId _
                                                                        Where d.RelationId = ObjectChange.RelationId _
                                                                        Select r.ScheduleId).ToList, "SchedulesToCheck")
                        ' Endpoint folders hold schedules directly in FolderObjects, while other
                        ' folders look in the Schedules and Monitors sub-folders. If the join
                        ' returns {3, 8}, only children with ScheduleId 3 or 8 receive the change.
                        If Not Me.IsSyncEndpointObject Then
                            If SchedulesSystemFolder IsNot Nothing Then
                                For Each FolderOb As DesktopScheduleItem In Me.SchedulesSystemFolder.FolderObjects
                                    If SchedulesToCheck.Contains(FolderOb.ScheduleId) Then
                                        FolderOb.UpdateFolderItem(ObjectChange)
                                    End If
                                Next
                            End If
                            If m_MonitorsSystemFolder IsNot Nothing Then
                                For Each FolderOb As DesktopScheduleItem In Me.MonitorsSystemFolder.FolderObjects
                                    If SchedulesToCheck.Contains(FolderOb.ScheduleId) Then
                                        FolderOb.UpdateFolderItem(ObjectChange)
                                    End If
                                Next
                            End If
                        Else
                            For Each FolderOb As DesktopScheduleItem In Me.FolderObjects
                                If SchedulesToCheck.Contains(FolderOb.ScheduleId) Then
                                    FolderOb.UpdateFolderItem(ObjectChange)
                                End If
                            Next
                        End If
                    End Using

                End If
            End If
        Catch ex As Exception
            ' Errors here are reported but not rethrown, so the caller receives whatever
            ' ChangeReturn held when the failure happened.
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(EnterLevel)
        End Try
        Return ChangeReturn
    End Function

    ''' <summary>
    ''' Runs the wizard associated with this object.
    ''' </summary>
    ''' <param name="WizNav"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function RunWizard(ByRef WizNav As WizardNavigation) As Object
        ' Steps through UIPropertyControls with WizPropertyIdx as the cursor, where -1 means no
        ' wizard run is active. Start moves to the first page, GoToNext validates the current page
        ' before advancing, GoToPrevious moves back without validation, and Cancel and Finish end
        ' the run. It returns the control for the page at the new index, or Nothing when the run
        ' ends or the page has no control.
        Dim EnterLevel As Integer
        Dim Content As Object = Nothing
        Try
            EnterLevel = cSPI.MELRADEXEnter(ModuleName & ".RunWizard")
            WizNav.HasErrors = False
            'The user running the wizard gets full permissions.
            Permissions = CType(20543, PermissionGrantedFlags)
            Select Case WizNav.NextOperation
                Case WizardNavigation.Direction.Start
                    'We start out with folder, name, description, and security
                    WizPropertyIdx = 0

                Case WizardNavigation.Direction.GoToNext
                    ' Advancing without a prior Start is rejected, because -1 is not a valid page
                    ' index.
                    If WizPropertyIdx = -1 Then
                        Throw New System.ArgumentException(SPI_Msg(5908), SPI_Msg(5909))
                    End If
                    'First validate any changes to the current property.
                    ValidateInput(UIPropertyControls(WizPropertyIdx))
                    If HasErrors Then
                        g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(5910) & vbCrLf & "{0}", Me.Error), Nothing)
                        WizNav.HasErrors = True
                        Exit Function
                    End If
                    ' With only the General page (wizard mode omits Security), stepping from index
                    ' 0 reaches 1, which is past the end, so the index goes back to 0 and an error
                    ' is thrown.
                    WizPropertyIdx = WizPropertyIdx + 1
                    If WizPropertyIdx >= UIPropertyControls.Count Then
                        'This was called after it already reached the end, that is a programming error. Reset back to the last and throw an error.
                        WizPropertyIdx = WizPropertyIdx - 1
                        Throw New System.ArgumentException(SPI_Msg(5911),
                                                           SPI_Msg(5909))
                    End If

                Case WizardNavigation.Direction.GoToPrevious
                    If WizPropertyIdx = -1 Then
                        Throw New System.ArgumentException(SPI_Msg(5908),
                            SPI_Msg(5909))
                    End If
                    If WizPropertyIdx = 0 Then
                        Throw New System.ArgumentException(SPI_Msg(5922),
                                                           "NextOperation")
                    End If
                    WizPropertyIdx = WizPropertyIdx - 1
                    'NOTE: assume that we don't need to validate property we are moving to.
                    m_PropertiesWithErrors.Clear()
                Case WizardNavigation.Direction.Cancel
                    ' Cancel resets the cursor and empties both the page list and the error list,
                    ' then returns Nothing without touching the database.
                    WizPropertyIdx = -1
                    UIPropertyControls.Clear()
                    m_PropertiesWithErrors.Clear()
                    Exit Function

                Case WizardNavigation.Direction.Finish
                    'First validate any changes to the current property.
                    ValidateInput(UIPropertyControls(WizPropertyIdx))
                    If HasErrors Then
                        g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(6330) & vbCrLf & "{0}", Me.Error), Nothing)
                        WizNav.HasErrors = True
                        Exit Function
                    End If
                    ' Finish validates, saves through ApplyUpdates, then leaves wizard mode, so
                    ' SetUIProperties rebuilds the page list with the Security page included.
                    WizPropertyIdx = -1
                    'Apply updates to this object. 
                    ApplyUpdates()
                    'Now we don't want to invoke the wizard again. 
                    m_AsWizard = False
                    SetUIProperties()
                    Exit Function
                Case Else
                    Throw New ArgumentException("Invalid NextOperation passed.")
            End Select
            'Keep track of the maximum amount.
            With WizNav
                ' With two pages at index 0, HasNext is True and HasPrevious is False; at index 1
                ' the values are the other way round.
                .HasNext = (WizPropertyIdx < (UIPropertyControls.Count - 1))
                .HasPrevious = (WizPropertyIdx <> 0)
            End With

            ' General reuses GeneralControl with its name label and text box made visible and sets
            ' WizardHeader; Security returns SecurityControl; any other page leaves Content as
            ' Nothing.
            Select Case UIPropertyControls(WizPropertyIdx)
                Case UIPropertyTabs.General
                    Dim PageDialog As New GeneralControl()
                    PageDialog.lblJobName.Visibility = Visibility.Visible
                    PageDialog.lblJobName.Content = SPI_Msg(5914)
                    PageDialog.txtJobName.Visibility = Visibility.Visible
                    Content = PageDialog
                    WizardHeader = SPI_Msg(4267)
                Case UIPropertyTabs.Security
                    Content = New SecurityControl()
            End Select
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EnterLevel)
        End Try

        Return Content

    End Function

    ''' <summary>
    ''' Reads the computers folder id from the control values, storing a fixed id the first time,
    ''' then loads or inserts the matching DesktopFolder row at once. Unlike other new folders it
    ''' never sets m_IsNewObject, so ApplyUpdates does not insert it later. It then loads security
    ''' and creates the Servers and Workstations sub-folders.
    ''' </summary>
    Private Sub CreateComputerRootFolder()
        Dim EnterLevel As Integer
        Try
            EnterLevel = cSPI.MELRADEXEnter(ModuleName & ".CreateComputerRootFolder")
            'This gets the ComputerFolder Id value, and returns it, if it exists.
            g_ComputersFolderId = cSyncDBAccess.ControlValueGet("ComputerFolderId", 0)
            ' A stored value of zero means no id has been assigned yet; the fixed id is written
            ' back so later runs find the same row.
            If g_ComputersFolderId = 0 Then
                g_ComputersFolderId = -9
                'Save it to the ControlValues table.
                cSyncDBAccess.ControlValueSet("ComputerFolderId", g_ComputersFolderId)
            End If
            'Now set the values for this object.
            Using EntityContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)
                m_DesktopFoldersRow = EntityHelper.ExecuteLinqQuery(Of SyncSQLDBLib.DesktopFolder)(Function() _
                                        (From r In EntityContext.DesktopFolders.AsNoTracking _
                                            Where r.DesktopFolderId = g_ComputersFolderId _
                                            Select r).FirstOrDefault, "m_DesktopFoldersRow")
                ' The row is inserted immediately with zero flags and a localized name and
                ' description, and saved in the same context.
                If m_DesktopFoldersRow Is Nothing Then
                    'Add this one into the DB.
                    m_DesktopFoldersRow = New SyncSQLDBLib.DesktopFolder
                    With m_DesktopFoldersRow
                        .DesktopFolderId = g_ComputersFolderId
                        .Flags = 0
                        .FolderDescription = SPI_Msg(6578)
                        .FolderName = SPI_Msg(6579)
                        .AlterDate = DateTime.UtcNow
                        .AlterUser = UserAndMachineNames
                        .NextSecurityId = 1
                    End With
                    EntityContext.DesktopFolders.Add(m_DesktopFoldersRow)
                    cSyncDBAccess.SaveChanges(EntityContext)
                End If
            End Using
            'Set the Desktop folder Id. Both of these values are the same. 
            m_DesktopFolderId = m_DesktopFoldersRow.DesktopFolderId

            'Set security for this object.
            LoadSecurity()
            If Me.SecurityItems.Count = 0 Then
                cObjSecurity.CreateDefaultSecurityForFolder(Me.m_DesktopFoldersRow)
                LoadSecurity()
            End If
            'Set the next security Id, after creating the default security set. 
            'This should eliminate the wasted space effect.
            m_DesktopFoldersRow.NextSecurityId = GetNextSecurityId()
            ' The effective rights computed here are handed to both sub-folders when they are
            ' constructed just below.
            Permissions = cObjSecurity.EffectiveRights(m_DesktopFoldersRow.DesktopFolderId, 0, 0, False, CurUserSecurityGroups)

            'Now create the Servers sub folder to show all of the servers.
            m_ServersSystemFolder = New DesktopSystemFolder(PropertyPageTypes.ServersPage, Me, Permissions, Nothing)
            Me.FolderObjects.Add(m_ServersSystemFolder)
            'Now create the Workstations sub folder.
            m_WorkstationsSystemFolder = New DesktopSystemFolder(PropertyPageTypes.WorkstationsPage, Me, Permissions, Nothing)
            Me.FolderObjects.Add(m_WorkstationsSystemFolder)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(EnterLevel)
        End Try
    End Sub
    ''' <summary>
    ''' Method that creates a Desktop backup folder.
    ''' </summary>
    ''' <param name="IsRootFolder"></param>
    ''' <returns>True on success. False on failure. Folder is not valid.</returns>
    ''' <remarks></remarks>
    Private Function CreateDesktopFolder(Optional ByVal IsRootFolder As Boolean = False) As Boolean
        ' Reserves an id, picks a unique name and builds the row in memory only. Nothing is
        ' inserted until ApplyUpdates finds m_IsNewObject set.
        Dim EnterLevel As Integer
        Dim FolderName As String
        Dim Success As Boolean = False
        Try
            EnterLevel = cSPI.MELRADEXEnter(ModuleName & ".CreateDesktopFolder")
            'Get the next Desktop Folder Id. 
            'This function increments the FolderId by 1. 
            DesktopFolderId = CInt(cSyncDBAccess.ControlNumIncrement("FolderId", 1))
            'Make sure the new Id is above the highest one in use. 
            Using EntityContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)
                ' The counter can lag behind existing rows, so the highest stored id wins. For
                ' example, if the counter yields 15 while the table already holds 20, the folder
                ' gets 21, which is also stored as the new counter.
                Dim HighestCount As Integer = EntityHelper.ExecuteLinqQuery(Of Integer) _
                                    (Function() (From r In EntityContext.DesktopFolders.AsNoTracking _
                                                Order By r.DesktopFolderId Descending Select r.DesktopFolderId).FirstOrDefault, "HighestId")
                If DesktopFolderId <= HighestCount Then
                    DesktopFolderId = HighestCount + 1
                    cSyncDBAccess.ControlValueSet("FolderId", DesktopFolderId)
                End If
            End Using

            ' This is the name actually stored. The computers case is absent here because that
            ' path never calls this method.
            FolderName = "New Job Group"
            If IsLogReceiver Then
                FolderName = MachineName.LocalMachine.ComputerName & " Received Logs"
            ElseIf IsSyncEndpointObject Then
                FolderName = MachineName.LocalMachine.ComputerName & " SureSync Endpoint Jobs"
            ElseIf IsSqlProtectionObject Then
                FolderName = MachineName.LocalMachine.ComputerName & " SQL Protection Jobs"
            End If
            Using EntityContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)
                'If we have a folder by this name, keep changing the name until we unique name. 
                Dim NameInUse As Boolean = True
                Dim Count As Integer = 0
                ' The query repeats until no row uses the name. If the first name is taken, "New
                ' Group Folder1" is tried, then "New Group Folder2", and so on; the suffixed names
                ' use that text as their base, not the initial name.
                Do While NameInUse
                    NameInUse = EntityHelper.ExecuteLinqQuery(Of Boolean) _
                                    (Function() (From r In EntityContext.DesktopFolders.AsNoTracking _
                                                    Where r.FolderName = FolderName Select True).FirstOrDefault, "NameInUse")
                    If NameInUse Then
                        Count += 1
                        FolderName = "New Group Folder" & Count
                    End If
                Loop
                'Create the DB object row, so we can update it later. 
                m_DesktopFoldersRow = New SyncSQLDBLib.DesktopFolder
                ' Flags combine one bit per folder kind, so a root SQL folder gets SqlSchedules Or
                ' IsRoot, and a plain folder keeps 0.
                With m_DesktopFoldersRow
                    .DesktopFolderId = DesktopFolderId
                    .Flags = 0
                    If Me.IsSqlProtectionObject Then
                        .Flags = .Flags Or JobGroupFlags.SqlSchedules
                    End If
                    If Me.IsSyncEndpointObject Then
                        .Flags = .Flags Or JobGroupFlags.EndpointSchedules
                    End If
                    If IsRootFolder Then
                        .Flags = .Flags Or JobGroupFlags.IsRoot
                    End If
                    If IsLogReceiver Then
                        .Flags = .Flags Or JobGroupFlags.LogReceivers
                    End If
                    ' The description follows the same precedence as the name: log receiver, then
                    ' SQL, then endpoint, then a plain job group.
                    If IsLogReceiver Then
                        .FolderDescription = "Jobs that will only receive status and logs from remote jobs. "
                    ElseIf IsSqlProtectionObject Then
                        .FolderDescription = Trim(SPI_Msg(5917))
                    ElseIf IsSyncEndpointObject Then
                        'This is only for non-root folders.
                        .FolderDescription = SPI_Msg(6331)
                    Else
                        'This is only for non-root folders.
                        .FolderDescription = Trim(SPI_Msg(3016))
                    End If
                    .FolderName = FolderName
                    .AlterDate = DateTime.UtcNow
                    .AlterUser = UserAndMachineNames
                    .NextSecurityId = 1
                End With
            End Using
            ' Security is loaded for the reserved id before the row exists in the database; the
            ' constructor creates defaults when this finds none.
            LoadSecurity()
            'Set the new object flag, so it will be added when we perform the update. 
            m_IsNewObject = True
            Success = True
        Catch ex As Exception
            ' Any failure is reported and leaves Success False, which makes the constructor throw
            ' into its own Catch.
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(EnterLevel)
        End Try
        Return Success
    End Function

    ''' <summary>
    ''' Which sub-folders exist depends on the folder kind. Plain job groups get all four, SQL
    ''' folders get Relations and Schedules, and endpoint folders get Relations and Monitors. Each
    ''' sub-folder receives the current Permissions value, so Permissions must be set before this
    ''' runs.
    ''' </summary>
    Private Sub CreateSystemFolders()
        'Now create the Relations sub folder. 
        m_RelationsSystemFolder = New DesktopSystemFolder(PropertyPageTypes.JobsPage, Me, Permissions, Nothing)
        Me.FolderObjects.Add(m_RelationsSystemFolder)
        'If this is not a SQL Protection or Endpoint Folder, create the Restores sub folder. 
        If Not IsSqlProtectionObject AndAlso Not IsSyncEndpointObject Then
            m_RestoresSystemFolder = New DesktopSystemFolder(PropertyPageTypes.RestoreJobsPage, Me, Permissions, Nothing)
            Me.FolderObjects.Add(m_RestoresSystemFolder)
        End If

        If Not IsSyncEndpointObject Then
            m_SchedulesSystemFolder = New DesktopSystemFolder(PropertyPageTypes.SchedulesPage, Me, Permissions, Nothing)
            Me.FolderObjects.Add(m_SchedulesSystemFolder)
        End If

        If Not IsSqlProtectionObject Then
            'Now create the Monitors sub folder.
            m_MonitorsSystemFolder = New DesktopSystemFolder(PropertyPageTypes.RealTimeMonitorsPage, Me, Permissions, Nothing)
            Me.FolderObjects.Add(m_MonitorsSystemFolder)
        End If

    End Sub

    ''' <summary>
    ''' Initialize the original values of the editable Properties, so we can compare them later, and if they change
    ''' we can update the DesktopFolder Item.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub SetOriginalValues(Optional ByVal IsNewItem As Boolean = False, _
                                              Optional ByVal RaiseChangeEvents As Boolean = False)
        Dim EnterLevel As Integer
        Try
            ' Copies the row's name, description and flag bits into the editable fields and
            ' records each one as an original through CacheOriginalPropertyValue. Both hashes are
            ' cleared first, so any pending user edit is discarded on every refresh.
            m_ObjectName = m_DesktopFoldersRow.FolderName
            ModuleName = String.Format("DesktopScheduleItem[{0}]", m_ObjectName)
            EnterLevel = cSPI.MELRADEXEnter(ModuleName & ".SetOriginalValues")
            m_OriginalHash.Clear()
            m_ChangedHash.Clear()
            CacheOriginalPropertyValue("ObjectName", RaiseChangeEvents)
            ModuleName = String.Format("DesktopFolder[{0}]", m_ObjectName)

            m_ObjectDescription = m_DesktopFoldersRow.FolderDescription.Trim
            CacheOriginalPropertyValue("ObjectDescription", RaiseChangeEvents)
            m_DisplaySAJobsInStatus = (m_DesktopFoldersRow.Flags And JobGroupFlags.DisplaySA_Jobs) <> 0
            CacheOriginalPropertyValue("DisplaySAJobsInStatus", RaiseChangeEvents)
            m_PromptForStartComment = (m_DesktopFoldersRow.Flags And JobGroupFlags.PromptForStartComment) <> 0
            CacheOriginalPropertyValue("PromptForStartComment", RaiseChangeEvents)
            m_PromptForStopComment = (m_DesktopFoldersRow.Flags And JobGroupFlags.PromptForStopComment) <> 0
            CacheOriginalPropertyValue("PromptForStopComment", RaiseChangeEvents)
            ' Folders do not inherit security, so the inherited flag is forced off each time the
            ' originals are reloaded.
            m_SecurityIsInherited = False
            m_DesktopFolderId = m_DesktopFoldersRow.DesktopFolderId
            m_IsLogReceiver = (m_DesktopFoldersRow.Flags And JobGroupFlags.LogReceivers) <> 0
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EnterLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the page list used by the property pages and RunWizard: one general page (the
    ''' system-folder variant for the computers root), plus Security when not running as a wizard.
    ''' </summary>
    Private Sub SetUIProperties()
        Try
            UIPropertyControls.Clear()
            If IsComputerRoot Then
                UIPropertyControls.Add(UIPropertyTabs.SystemFolderGeneral)
            Else
                UIPropertyControls.Add(UIPropertyTabs.General)
            End If
            If Not m_AsWizard Then
                UIPropertyControls.Add(UIPropertyTabs.Security)
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        End Try
    End Sub

    Public Overrides Sub ApplyUpdates(Optional ByVal PassedContext As SyncSQLDBLib.SureSyncEntities = Nothing)
        ' Validates, copies user edits from m_ChangedHash into the row, then inserts or updates
        ' the row and applies security changes. With a passed context nothing is saved here and
        ' the caller owns the save; otherwise the method creates, saves and disposes its own
        ' context and calls DbUpdateCompleted.
        Dim EnterLevel As Integer
        'Tracks whether we need to update the database for status client management. 
        Dim UpdateNeeded As Boolean
        Dim EntityContext As SyncSQLDBLib.SureSyncEntities = PassedContext
        Try
            EnterLevel = cSPI.MELRADEXEnter(ModuleName & ".ApplyUpdates")
            ' A folder already marked deleted is never written back.
            If IsDeleted Then Exit Sub
            'First validate any changes to the current property.
            ValidateInput(UIPropertyTabs.None)
            ' On a validation failure nothing reaches the database, and
            ' RaisePropChngOnChangedPropertyErrors refreshes the properties that were rejected.
            If HasErrors Then
                'Tell the user that the update failed.
                g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(5919) & vbCrLf & "{0}", Me.Error), Nothing)
                'Since we are not applying the update, set the property back to the original value. 
                RaisePropChngOnChangedPropertyErrors()
                Exit Sub
            End If
            'If we don't have an entity context passed, create one. 
            If EntityContext Is Nothing Then EntityContext = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)
            'Loop through only the user changes, so we ignore the internal updates. 
            UpdateNeeded = False
            ' Only keys in m_ChangedHash are copied, so unchanged fields keep their row values.
            ' Each option sets its bit with Or or clears it with And Not, so unchecking
            ' PromptForStopComment leaves bits such as SqlSchedules or IsRoot intact.
            For Each Key As String In m_ChangedHash.Keys
                Select Case Key.ToLower
                    Case "objectname"
                        m_DesktopFoldersRow.FolderName = ObjectName.Trim
                    Case "objectdescription"
                        m_DesktopFoldersRow.FolderDescription = ObjectDescription.Trim
                    Case "displaysajobsinstatus"
                        If CBool(m_DisplaySAJobsInStatus) = True Then
                            m_DesktopFoldersRow.Flags = m_DesktopFoldersRow.Flags Or JobGroupFlags.DisplaySA_Jobs
                        Else
                            m_DesktopFoldersRow.Flags = m_DesktopFoldersRow.Flags And Not JobGroupFlags.DisplaySA_Jobs
                        End If
                    Case "promptforstartcomment"
                        If CBool(m_PromptForStartComment) = True Then
                            m_DesktopFoldersRow.Flags = m_DesktopFoldersRow.Flags Or JobGroupFlags.PromptForStartComment
                        Else
                            m_DesktopFoldersRow.Flags = m_DesktopFoldersRow.Flags And Not JobGroupFlags.PromptForStartComment
                        End If
                    Case "promptforstopcomment"
                        If CBool(m_PromptForStopComment) = True Then
                            m_DesktopFoldersRow.Flags = m_DesktopFoldersRow.Flags Or JobGroupFlags.PromptForStopComment
                        Else
                            m_DesktopFoldersRow.Flags = m_DesktopFoldersRow.Flags And Not JobGroupFlags.PromptForStopComment
                        End If
                End Select
                UpdateNeeded = True
            Next
            'Update the DB folder object with the changes.
            If Not Me.IsComputerRoot Then
                'Check to see if the object is new. If it is, perform an insert. 
                If m_IsNewObject Then
                    ' The AlterDate and AlterUser set after Add still reach the insert, because
                    ' the entity is only written when the context saves.
                    EntityContext.DesktopFolders.Add(m_DesktopFoldersRow)
                    m_DesktopFoldersRow.AlterDate = DateTime.UtcNow
                    m_DesktopFoldersRow.AlterUser = UserAndMachineNames
                    UpdateNeeded = True
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("Adding: " & m_DesktopFoldersRow.ToString, True)
                    End If
                    'The attach only occurs when the user makes changes. 
                ElseIf Me.HasChanges Then
                    ' Existing rows were read untracked, so the row is attached and marked
                    ' Modified, which makes the save write the whole row rather than only the
                    ' changed columns.
                    EntityContext.DesktopFolders.Attach(m_DesktopFoldersRow)
                    EntityContext.Entry(m_DesktopFoldersRow).State = EntityState.Modified
                    'Set the Alter Date. 
                    m_DesktopFoldersRow.AlterDate = DateTime.UtcNow
                    m_DesktopFoldersRow.AlterUser = UserAndMachineNames
                    UpdateNeeded = True
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("Updating: " & m_DesktopFoldersRow.ToString, True)
                    End If
                End If
            End If

            ' Security deletions are applied before the save, while ApplySecurityUpdates runs only
            ' after it, further down.
            If SecurityHasChanges Then
                ApplySecurityDeletes()
                UpdateNeeded = True
                m_SecurityChanged = True
            End If

            ' With a passed context, the save, the DbUpdateCompleted call and the reset of
            ' m_IsNewObject are skipped here; only Permissions is refreshed.
            If UpdateNeeded AndAlso PassedContext Is Nothing Then
                'Save the Changes to the database.
                cSyncDBAccess.SaveChanges(EntityContext)
                Dim UpdateEventType As UpdateType = UpdateType.Update
                If m_IsNewObject Then
                    UpdateEventType = UpdateType.Add
                End If
                m_IsNewObject = False

                ' Rights are recomputed after the save, so DbUpdateCompleted and its broadcast
                ' work from the stored security.
                Permissions = cObjSecurity.EffectiveRights(m_DesktopFoldersRow.DesktopFolderId, 0, 0, False, CurUserSecurityGroups)
                'If this is a new object alert the status client about the add. 
                DbUpdateCompleted(UpdateEventType)
            Else
                'Get the Rights, After we add the object. This is done, so the correct Update Message is send that include the Permissions.
                Permissions = cObjSecurity.EffectiveRights(m_DesktopFoldersRow.DesktopFolderId, 0, 0, False, CurUserSecurityGroups)
            End If

            If SecurityHasChanges Then
                ApplySecurityUpdates()
                m_SecurityChanged = True
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            'If we created a context, dispose of it. 
            If PassedContext Is Nothing AndAlso Not EntityContext Is Nothing Then
                EntityContext.Dispose()
            End If
            ' RaiseHasChanges runs on every exit path, including validation failures and
            ' exceptions, so the UI's changed state is refreshed either way.
            RaiseHasChanges()
            cSPI.MELRADEXExit(EnterLevel)
        End Try
    End Sub

    Public Overrides Sub DbUpdateCompleted(ByVal UpdatePerformed As UpdateType _
                                           , Optional ByVal SkipObjectChanges As Boolean = False)
        ' Runs after a save. For an Add it creates default security for the stored row, loads the
        ' children and marks the broadcast AddOrAttach. For a security change it reloads rights
        ' down the tree and sets PermissionsChanged. The AttributesGeneral record it sends is the
        ' kind UpdateFolderItem handles on receiving folders.
        Try
            'If this is a new object that we added, we must assign security to it. 
            If UpdatePerformed = UpdateType.Add Then
                Dim NewObjSecurity As New SyncObjSecurity(cSPI, cSPIW, cSyncCommon)
                NewObjSecurity.CreateDefaultSecurityForFolder(Me.m_DesktopFoldersRow)
                Call LoadSecurity()
            End If
            'If we changed security, notify all of the children that they may have changes. 
            If m_SecurityChanged Then
                ReloadSecurityForAllChildren()
            End If
            Dim UpdMsg As New ZendaTec.ObjectChange
            With UpdMsg
                ' Flags start at zero and gain a bit only for an add or a security change, so a
                ' plain rename is sent with no flags.
                .Flags = Nothing
                If UpdatePerformed = UpdateType.Add Then
                    .Flags = .Flags Or ZendaTec.ObjectChange.ObjChangeFlags.AddOrAttach
                End If
                If m_SecurityChanged Then
                    .Flags = .Flags Or ZendaTec.ObjectChange.ObjChangeFlags.PermissionsChanged
                End If
                ' ChangeText carries "flags|MACHINE|description" with any pipe in the machine name
                ' or description replaced by ';', keeping the fields separable. For example, flags
                ' 4, machine HOST and description "a|b" give "4|HOST|a;b".
                .FolderId = DesktopFolderId
                'Next line is indicate that this is the Status item for this folder. 
                .PropertyType = PropertyPageTypes.AttributesGeneral
                'We need to identify that this is a change coming from the desktop editor. 
                .ChangeText = String.Format("{0}|{1}|{2}", m_DesktopFoldersRow.Flags, _
                    MachineName.LocalMachine.ComputerNameUpper.Replace("|"c, ";"c), _
                    m_ObjectDescription.Replace("|"c, ";"c))
            End With
            ' Children are loaded only after an Add, since a new folder has none yet. The loader
            ' chosen follows the folder's endpoint and SQL flags.
            If UpdatePerformed = UpdateType.Add Then
                If IsSyncEndpointObject Then
                    LoadMonitorsForEndpoint()
                ElseIf IsSqlProtectionObject Then
                    LoadSchedulesForSQL()
                Else
                    CreateSystemFolders()
                End If
            End If
            Call SendChangeRec(UpdMsg)
            'Now we can clear these item, since order is important. 
            m_ChangedHash.Clear()
            m_DeletedSecurityItems.Clear()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            ' Reset even when sending fails, so a later save does not broadcast a permissions
            ' change again.
            m_SecurityChanged = False
        End Try
    End Sub
    ''' <summary>
    ''' Cancels edits, if the object with a key is not added to the container. 
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub CancelUpdates()
        Dim EnterLevel As Integer
        Try
            EnterLevel = cSPI.MELRADEXEnter(ModuleName & ".CancelUpdates")
            ' After the base discards edits, the row is re-read untracked from the database, so
            ' later edits start from the stored values rather than the abandoned ones.
            MyBase.CancelUpdates()
            If m_DesktopFoldersRow Is Nothing Then
                Exit Sub
            End If
            Using EntityContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)
                m_DesktopFoldersRow = EntityHelper.ExecuteLinqQuery(Of SyncSQLDBLib.DesktopFolder)(Function() _
                                        (From r In EntityContext.DesktopFolders.AsNoTracking _
                                        Where r.DesktopFolderId = Me.DesktopFolderId _
                                        Select r).FirstOrDefault, "m_DesktopFoldersRow")
            End Using
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            RaiseHasChanges()
            cSPI.MELRADEXExit(EnterLevel)
        End Try
    End Sub


    ''' <summary>
    ''' Refuses the root folders, checks for busy children and asks for confirmation. It then moves
    ''' every child to the fallback folder in one context, deletes the security definitions and the
    ''' row, and broadcasts one folder delete followed by one Delete record per moved child. On
    ''' failure the children's pending edits are cancelled.
    ''' </summary>
    Public Overrides Function DeleteItem(Optional ByVal ForceDelete As Boolean = False, Optional ByVal PassedContext As SyncSQLDBLib.SureSyncEntities = Nothing) As Boolean
        Dim EnterLevel As Integer
        Dim Success As Boolean = False
        Try
            EnterLevel = cSPI.MELRADEXEnter(ModuleName & ".DeleteItem")

            'Check to make sure we are not deleting the Root group folder. 
            If (Me.IsSqlProtectionObject AndAlso Me.DesktopFolderId = g_SQLRootFolderId) OrElse _
                (Me.IsSyncEndpointObject AndAlso Me.DesktopFolderId = g_SyncEndpointRootFolderId) OrElse _
                (Not Me.IsSqlProtectionObject AndAlso Me.DesktopFolderId = 0) Then
                ' Protected folders are the SQL root, the endpoint root, and, for folders that are
                ' not SQL folders, id 0.
                g_WPFThemes.DisplayAlert(SPI_Msg(3012))
                Exit Function
            End If

            If Me.IsSureSyncObject Then
                'Make sure we really want to delete this folder. 
                'If we have no relations/schedules. Go ahead and delete without asking. 
                If (Me.RelationsSystemFolder Is Nothing OrElse Me.RelationsSystemFolder.FolderObjects.Count <= 0) AndAlso _
                    (Me.MonitorsSystemFolder Is Nothing OrElse Me.MonitorsSystemFolder.FolderObjects.Count <= 0) AndAlso _
                    (Me.SchedulesSystemFolder Is Nothing OrElse Me.SchedulesSystemFolder.FolderObjects.Count <= 0) AndAlso _
                    (Me.RestoresSystemFolder Is Nothing OrElse Me.RestoresSystemFolder.FolderObjects.Count <= 0) Then
                    'This folder is empty, so no one cares. 
                    GoTo DeleteFolder
                End If
                ' Busy means a monitor or schedule in Active or Watching status, or a relation or
                ' restore whose row has a nonzero BusyProcessId. Scanning stops at the first hit,
                ' but each count is still taken for the confirmation text.
                Dim BusyJobs As Boolean = False
                Dim MonCount As Integer = 0
                Dim SchedCount As Integer = 0
                Dim RelCount As Integer = 0
                Dim RestoreCount As Integer = 0

                'Perfom a test for active jobs.
                If Not Me.MonitorsSystemFolder Is Nothing Then
                    For Each SchedItem As DesktopScheduleItem In Me.MonitorsSystemFolder.FolderObjects
                        If SchedItem.Status = JobObjectStatus.Active OrElse SchedItem.Status = JobObjectStatus.Watching Then
                            BusyJobs = True
                            Exit For
                        End If
                    Next
                    MonCount = Me.MonitorsSystemFolder.FolderObjects.Count
                End If
                SchedCount = Me.SchedulesSystemFolder.FolderObjects.Count
                If BusyJobs = False Then
                    For Each SchedItem As DesktopScheduleItem In Me.SchedulesSystemFolder.FolderObjects
                        If SchedItem.Status = JobObjectStatus.Active OrElse SchedItem.Status = JobObjectStatus.Watching Then
                            BusyJobs = True
                            Exit For
                        End If
                    Next
                End If

                RelCount = Me.RelationsSystemFolder.FolderObjects.Count
                If BusyJobs = False Then
                    For Each RelItem As DesktopJobItem In Me.RelationsSystemFolder.FolderObjects
                        If RelItem.RelationJobsRow.BusyProcessId <> 0 Then
                            BusyJobs = True
                            Exit For
                        End If
                    Next
                End If

                RestoreCount = Me.RestoresSystemFolder.FolderObjects.Count
                If BusyJobs = False Then
                    For Each RestoreItem As DesktopJobItem In Me.RestoresSystemFolder.FolderObjects
                        If RestoreItem.RelationJobsRow.BusyProcessId <> 0 Then
                            BusyJobs = True
                            Exit For
                        End If
                    Next
                End If
                If BusyJobs Then
                    g_WPFThemes.DisplayAlert("The group folder has busy Jobs, Monitors, Schedules, or Restores." & _
                                "Cannot delete this folder until they have completed. ")
                    Exit Function
                End If

                ' The confirmation message receives the counts in the order schedules, monitors,
                ' relations, restores, followed by the folder name prompt.
                If Not g_WPFThemes.DisplayConfirm(String.Format(SPI_Msg(5232), _
                                                               SchedCount, _
                                                               MonCount, _
                                                               RelCount, _
                                                               RestoreCount) _
                            & vbCrLf & vbCrLf & String.Format(SPI_Msg(3014), Me.ObjectName)) Then
                    Exit Function
                End If
            ElseIf Me.IsSqlProtectionObject Then
                ' SQL and endpoint folders hold their schedules directly, so the whole
                ' FolderObjects count is shown.
                Dim SchedCount As Integer = Me.FolderObjects.Count
                If Not g_WPFThemes.DisplayConfirm(String.Format("Deleting this folder will move {0} Schedules, to the Default SQL group folder. ", SchedCount) _
                            & vbCrLf & vbCrLf & String.Format("Are you sure you want To delete the group folder ""{0}""? ", Me.ObjectName)) Then
                    Exit Function
                End If
            Else
                Dim MonCount As Integer = Me.FolderObjects.Count
                If Not g_WPFThemes.DisplayConfirm(String.Format("Deleting this folder will move {0} Monitors, to the Default Endpoint group folder. ", MonCount) _
                            & vbCrLf & vbCrLf & String.Format("Are you sure you want To delete the group folder ""{0}""? ", Me.ObjectName)) Then
                    Exit Function
                End If
            End If

' Job-group folders with no relations, monitors, schedules or restores jump here without any
' confirmation.
DeleteFolder:
            Using EntityContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)
                Dim ChangeList As New List(Of ZendaTec.ObjectChange)
                Dim UpdMsg As ZendaTec.ObjectChange
                'Set the Folder Id to the parent folder, since we are deleting.
                Dim NewFolderId As Integer = 0
                ' Children go to the SQL root for SQL folders, the endpoint root for endpoint
                ' folders, and folder 0 otherwise. ParentFolder is that folder's tree item; each
                ' queued record is later passed to its UpdateFolderItem.
                If Me.IsSqlProtectionObject Then
                    NewFolderId = g_SQLRootFolderId
                ElseIf Me.IsSyncEndpointObject Then
                    NewFolderId = g_SyncEndpointRootFolderId
                End If
                Dim ParentFolder As DesktopFolder = Me.ParentDesktopFoldersSet.GetDesktopFolderById(NewFolderId)

                'Move each of the child objects to the new folder.
                If Not SchedulesSystemFolder Is Nothing Then
                    ' Each child's folder id is changed and its update queued in the shared
                    ' context; nothing is written until the SaveChanges below. A Delete change
                    ' record is queued for broadcast alongside it.
                    For Each FolderOb As DesktopScheduleItem In Me.SchedulesSystemFolder.FolderObjects
                        FolderOb.DesktopFolderId = NewFolderId
                        FolderOb.ApplyUpdates(EntityContext)
                        UpdMsg = New ZendaTec.ObjectChange
                        With UpdMsg
                            .PropertyType = PropertyPageTypes.AttributesSqlSchedules
                            .FolderId = NewFolderId
                            .ScheduleId = FolderOb.ScheduleId
                            .JobKey = FolderOb.JobKey
                            .Flags = ZendaTec.ObjectChange.ObjChangeFlags.Delete
                        End With
                        ChangeList.Add(UpdMsg)
                    Next
                End If
                If Not m_MonitorsSystemFolder Is Nothing Then
                    For Each MonItem As DesktopScheduleItem In Me.MonitorsSystemFolder.FolderObjects
                        MonItem.DesktopFolderId = NewFolderId
                        MonItem.ApplyUpdates(EntityContext)
                        UpdMsg = New ZendaTec.ObjectChange
                        With UpdMsg
                            .PropertyType = PropertyPageTypes.AttributesEndpoint
                            .FolderId = NewFolderId
                            .ScheduleId = MonItem.ScheduleId
                            .JobKey = MonItem.JobKey
                            .Flags = ZendaTec.ObjectChange.ObjChangeFlags.Delete
                            ' Endpoint monitors also set EndpointsChanged and attach their
                            ' EndpointClients to the record.
                            If MonItem.IsSyncEndpointObject Then
                                .Flags = .Flags Or ZendaTec.ObjectChange.ObjChangeFlags.EndpointsChanged
                                .EndpointClients = MonItem.EndpointClients()
                            End If
                        End With
                        ChangeList.Add(UpdMsg)
                    Next
                End If
                If Not RelationsSystemFolder Is Nothing Then
                    For Each RelItem As DesktopJobItem In Me.RelationsSystemFolder.FolderObjects
                        RelItem.DesktopFolderId = NewFolderId
                        RelItem.ApplyUpdates(EntityContext)
                        UpdMsg = New ZendaTec.ObjectChange
                        With UpdMsg
                            .PropertyType = PropertyPageTypes.AttributesRelations
                            .FolderId = NewFolderId
                            .RelationId = RelItem.JobId
                            .Flags = ZendaTec.ObjectChange.ObjChangeFlags.Delete
                        End With
                        ChangeList.Add(UpdMsg)
                    Next
                End If
                If Not RestoresSystemFolder Is Nothing Then
                    For Each RestoreItem As DesktopJobItem In Me.RestoresSystemFolder.FolderObjects
                        RestoreItem.DesktopFolderId = NewFolderId
                        RestoreItem.ApplyUpdates(EntityContext)
                        UpdMsg = New ZendaTec.ObjectChange
                        With UpdMsg
                            .PropertyType = PropertyPageTypes.AttributesRestores
                            .FolderId = NewFolderId
                            .RelationId = RestoreItem.JobId
                            .Flags = ZendaTec.ObjectChange.ObjChangeFlags.Delete
                        End With
                        ChangeList.Add(UpdMsg)
                    Next
                End If
                'If this is a SQL or Endpoint Protection type, then we will have to update all of the child objects. 
                If Me.IsSqlProtectionObject OrElse Me.IsSyncEndpointObject Then
                    Dim PropType As PropertyPageTypes = PropertyPageTypes.AttributesEndpoint
                    If Me.IsSqlProtectionObject Then
                        PropType = PropertyPageTypes.AttributesSqlSchedules
                    End If
                    'Update all of the child objects. 
                    For Each NewSchedItem As DesktopScheduleItem In Me.FolderObjects
                        'Now update the folder of the parent object. 
                        NewSchedItem.DesktopFolderId = NewFolderId
                        NewSchedItem.ApplyUpdates(EntityContext)
                        'Handle the SSS objects. 
                        For Each FolderItem As JobDefinitionItem In NewSchedItem.FolderObjects
                            ' Job definitions under each schedule carry their own folder id, so
                            ' they are moved and queued as well.
                            FolderItem.DesktopFolderId = NewFolderId
                            FolderItem.ApplyUpdates(EntityContext)
                        Next
                        UpdMsg = New ZendaTec.ObjectChange
                        With UpdMsg
                            .PropertyType = PropType
                            .FolderId = NewFolderId
                            .ScheduleId = NewSchedItem.ScheduleId
                            .JobKey = NewSchedItem.JobKey
                            .Flags = ZendaTec.ObjectChange.ObjChangeFlags.Delete
                            If NewSchedItem.IsSyncEndpointObject Then
                                .Flags = .Flags Or ZendaTec.ObjectChange.ObjChangeFlags.EndpointsChanged
                                .EndpointClients = NewSchedItem.EndpointClients()
                            End If
                        End With
                        ChangeList.Add(UpdMsg)
                    Next

                End If
                'Save the changes. 
                cSyncDBAccess.SaveChanges(EntityContext)
                'Delete the Security Definitions. Must be done after all children have been moved, so get security 
                ' still works.
                For Each SecItem As SecurityItem In Me.SecurityItems
                    SecItem.DeleteSecurityDefn()
                Next
                'Now delete the Desktop folder object. 
                EntityContext.DesktopFolders.Attach(m_DesktopFoldersRow)
                ' The untracked row is attached before Remove, because the context deletes only
                ' entities it tracks.
                EntityContext.DesktopFolders.Remove(m_DesktopFoldersRow)
                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg("Deleting: " & m_DesktopFoldersRow.ToString, True)
                End If
                ' This second save commits the row delete only after the first save has stored the
                ' child moves.
                cSyncDBAccess.SaveChanges(EntityContext)
                Me.IsDeleted = True
                Success = True
                ' The folder leaves the parent set before broadcasting. The folder delete goes out
                ' first, then each child record is applied to ParentFolder and sent.
                ParentDesktopFoldersSet.DeleteDesktopFolder(Me)
                'Send out update to status. 
                UpdMsg = New ZendaTec.ObjectChange
                With UpdMsg
                    .Flags = ZendaTec.ObjectChange.ObjChangeFlags.Delete
                    .FolderId = Me.DesktopFolderId
                    .PropertyType = PropertyPageTypes.AttributesGeneral
                End With
                Call SendChangeRec(UpdMsg)
                For Each UpdateChange As ZendaTec.ObjectChange In ChangeList
                    ParentFolder.UpdateFolderItem(UpdateChange)
                    Call SendChangeRec(UpdateChange)
                Next
            End Using

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            ' Success stays False for refusals, declined confirmations and exceptions; the
            ' children's pending edits are then cancelled so the in-memory items match the
            ' database again.
            If Success = False Then
                If Not SchedulesSystemFolder Is Nothing Then
                    For Each FolderOb As DesktopScheduleItem In Me.SchedulesSystemFolder.FolderObjects
                        FolderOb.CancelUpdates()
                    Next
                End If
                If Not m_MonitorsSystemFolder Is Nothing Then
                    For Each MonItem As DesktopScheduleItem In Me.MonitorsSystemFolder.FolderObjects
                        MonItem.CancelUpdates()
                    Next
                End If
                If Not RelationsSystemFolder Is Nothing Then
                    For Each RelItem As DesktopJobItem In Me.RelationsSystemFolder.FolderObjects
                        RelItem.CancelUpdates()
                    Next
                End If
                If Not RestoresSystemFolder Is Nothing Then
                    For Each RestoreItem As DesktopJobItem In Me.RestoresSystemFolder.FolderObjects
                        RestoreItem.CancelUpdates()
                    Next
                End If
            End If
            RaiseHasChanges()
            cSPI.MELRADEXExit(EnterLevel)
        End Try

        Return Success
    End Function
    ''' <summary>
    ''' Method used to get the current highest SecurityId used, and increments it by 1. 
    ''' </summary>
    ''' <returns>Return an integer containing the next security id</returns>
    ''' <remarks></remarks>
    Public Function GetNextSecurityId() As Integer
        ' Returns one above the highest SecurityId stored for this folder and records the value
        ' after that as NextSecurityId, both on the row and in the table. With a highest id of 4
        ' it returns 5 and stores 6; with no definitions FirstOrDefault yields 0, so it returns 1
        ' and stores 2.
        Dim EnterLevel As Integer
        Dim NextSecurityId As Integer = 0
        Try
            EnterLevel = cSPI.MELRADEXEnter(ModuleName & ".NextSecurityId")
            Using EntityContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)
                Dim HighestSecurityId As Integer = EntityHelper.ExecuteLinqQuery(Of Integer) _
                        (Function() (From r In EntityContext.SecurityDefns.AsNoTracking _
                                    Where r.DesktopFolderId = m_DesktopFoldersRow.DesktopFolderId _
                                        Order By r.SecurityId Descending Select r.SecurityId).FirstOrDefault, "HighestSecurityId")
                NextSecurityId = HighestSecurityId + 1
                m_DesktopFoldersRow.NextSecurityId = NextSecurityId + 1
                ' The table is updated with a parameterized SQL command, because the row object is
                ' not attached to this context.
                cSyncDBAccess.ExecuteSqlCommand(EntityContext, _
                    "Update DesktopFolders Set NextSecurityId=@P0 " & _
                      "Where DesktopFolderId=@P1 ", _
                  m_DesktopFoldersRow.NextSecurityId, DesktopFolderId)
            End Using
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EnterLevel)
        End Try
        Return NextSecurityId
    End Function

    Public Overrides Sub ValidateInput(ByVal TabType As TreeObjectItem.UIPropertyTabs)

        ' The tab argument is not used: the name is checked on every call, and the security list
        ' only outside wizard mode, matching the wizard leaving out the Security page.
        ValidateProperty("ObjectName")
        If Not AsWizard Then
            ValidateProperty("SelectedSecurityItem")
        End If
    End Sub

    ''' <summary>
    ''' Test to see if the property is valid. 
    ''' </summary>
    ''' <param name="PropName"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub ValidateProperty(ByVal PropName As String)
        ' An empty name is an error; otherwise the name must not belong to any other folder id, so
        ' keeping the folder's own current name passes. The valid case passes Nothing or an empty
        ' string to UpdatePropertyError.
        Try
            Select Case PropName
                Case "ObjectName"
                    If String.IsNullOrEmpty(m_ObjectName) Then
                        UpdatePropertyError(PropName, SPI_Msg(3020))
                    Else
                        'Check to see if we already have a item by this name in here. 
                        Using EntityContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)
                            Dim NameInUse As Boolean = EntityHelper.ExecuteLinqQuery(Of Boolean) _
                                (Function() (From r In EntityContext.DesktopFolders.AsNoTracking _
                                            Where r.FolderName = m_ObjectName AndAlso r.DesktopFolderId <> Me.DesktopFolderId _
                                            Select True).FirstOrDefault, "NameInUse")
                            If NameInUse Then
                                UpdatePropertyError(PropName, SPI_Msg(3017) & SPI_Msg(3018))
                            Else
                                UpdatePropertyError(PropName, Nothing)
                            End If
                        End Using

                    End If
                Case "SelectedSecurityItem"
                    ' At least one security item is required outside wizard mode.
                    If m_SecurityItems.Count = 0 Then
                        UpdatePropertyError(PropName, "You must specify at least one security item or no one will be able to access jobs in this group. ")
                    Else
                        UpdatePropertyError(PropName, "")
                    End If
                Case Else
                    'Else the property validated. 
            End Select

        Catch ex As Exception
            ' Exceptions are only reported, so UpdatePropertyError is not called for that property
            ' on this pass.
            g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a DesktopScheduleItem for every schedule whose DesktopFolderId is this folder,
    ''' appending to FolderObjects without clearing it first. Errors are reported and rethrown.
    ''' </summary>
    Private Sub LoadMonitorsForEndpoint()
        Dim EnterLevel As Integer
        Try
            EnterLevel = cSPI.MELRADEXEnter(ModuleName & ".LoadMonitorsForEndpoint")

            Using EntityContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)
                Dim SchedRows As List(Of SyncSQLDBLib.Schedule) = EntityHelper.ExecuteLinqQuery(Of List(Of SyncSQLDBLib.Schedule)) _
                                            (Function() (From r In EntityContext.Schedules.AsNoTracking _
                                                Where r.DesktopFolderId = Me.DesktopFolderId _
                                                Select r).ToList, "SchedRows")
                For Each SchedRow As SyncSQLDBLib.Schedule In SchedRows
                    Dim NewObject As New DesktopScheduleItem(SchedRow, Me, Me, False)
                    Me.FolderObjects.Add(NewObject)
                Next
            End Using
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EnterLevel)
        End Try
    End Sub


    ''' <summary>
    ''' Same query and item type as LoadMonitorsForEndpoint, used for SQL folders by the second
    ''' constructor and by DbUpdateCompleted.
    ''' </summary>
    Private Sub LoadSchedulesForSQL()
        Dim EnterLevel As Integer
        Try
            EnterLevel = cSPI.MELRADEXEnter(ModuleName & ".LoadSchedulesForSQL")
            Using EntityContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)
                Dim SchedRows As List(Of SyncSQLDBLib.Schedule) = EntityHelper.ExecuteLinqQuery(Of List(Of SyncSQLDBLib.Schedule)) _
                                            (Function() (From r In EntityContext.Schedules.AsNoTracking _
                                                Where r.DesktopFolderId = Me.DesktopFolderId _
                                            Select r).ToList, "SchedRows")
                For Each SchedRow As SyncSQLDBLib.Schedule In SchedRows
                    Dim NewObject As New DesktopScheduleItem(SchedRow, Me, Me, False)
                    Me.FolderObjects.Add(NewObject)
                Next
            End Using
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EnterLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Like the schedule loaders, but wraps each of this folder's schedules in a LogReceiverItem.
    ''' </summary>
    Private Sub LoadLogReceivers()
        Dim EnterLevel As Integer
        Try
            EnterLevel = cSPI.MELRADEXEnter(ModuleName & ".LoadLogReceivers")
            Using EntityContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)
                Dim SchedRows As List(Of SyncSQLDBLib.Schedule) = EntityHelper.ExecuteLinqQuery(Of List(Of SyncSQLDBLib.Schedule)) _
                                            (Function() (From r In EntityContext.Schedules.AsNoTracking _
                                                Where r.DesktopFolderId = Me.DesktopFolderId _
                                            Select r).ToList, "SchedRows")
                For Each SchedRow As SyncSQLDBLib.Schedule In SchedRows
                    Dim NewObject As New LogReceiverItem(SchedRow, Me, Me)
                    Me.FolderObjects.Add(NewObject)
                Next
            End Using
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EnterLevel)
        End Try
    End Sub
    ''' <summary>
    ''' Processes a Servers Client Service change record and updates the tree. 
    ''' </summary>
    ''' <param name="ObjectChange">Object change record to process.</param>
    ''' <remarks></remarks>
    Public Sub UpdateServers(ByVal ObjectChange As ZendaTec.ObjectChange)
        ' Looks the server up in ServerSet. An existing entry clears AddOrAttach, and a missing
        ' one with AddOrAttach is fetched through ServerSet.Item. A found server goes into Servers
        ' or Workstations by IsServer after being removed from the other folder; when nothing is
        ' found it is removed from both. Only the computers root has these two sub-folders.
        Dim EnterLevel As Integer
        Try
            EnterLevel = cSPI.MELRADEXEnter(ModuleName & ".UpdateServers")
            Dim UpdateObject As QuaroTo.MELRADEXServerItem = (From s As QuaroTo.MELRADEXServerItem In ServerSet.Servers _
                                                    Where s.ServerId = ObjectChange.ServerId _
                                                    Select s).FirstOrDefault
            If UpdateObject IsNot Nothing Then
                ObjectChange.Flags = ObjectChange.Flags And (Not ZendaTec.ObjectChange.ObjChangeFlags.AddOrAttach)
            End If
            If UpdateObject Is Nothing AndAlso (ObjectChange.Flags And ZendaTec.ObjectChange.ObjChangeFlags.AddOrAttach) <> 0 Then
                UpdateObject = ServerSet.Item(ObjectChange.ServerId)
            End If
            If UpdateObject IsNot Nothing Then
                If UpdateObject.IsServer Then
                    ' Removing the server from the opposite folder first keeps it out of both
                    ' after its role changes; a workstation that now reports IsServer leaves
                    ' Workstations and is added to Servers.
                    Dim Removeobject As TreeObjectItem = (From s As ServerItem In WorkstationSystemsFolder.FolderObjects _
                                                     Where s.ServerId = ObjectChange.ServerId _
                                                     Select s).FirstOrDefault
                    If Removeobject IsNot Nothing Then
                        WorkstationSystemsFolder.RemoveChildObject(Removeobject)
                    End If
                    Me.ServersSystemFolder.AddServer(UpdateObject)
                Else
                    Dim Removeobject As TreeObjectItem = (From s As ServerItem In ServersSystemFolder.FolderObjects _
                                                    Where s.ServerId = ObjectChange.ServerId _
                                                    Select s).FirstOrDefault
                    If Removeobject IsNot Nothing Then
                        ServersSystemFolder.RemoveChildObject(Removeobject)
                    End If
                    WorkstationSystemsFolder.AddServer(UpdateObject)
                End If

            Else
                'Now remove this server from both folders. 
                Dim Removeobject As TreeObjectItem = (From s As ServerItem In WorkstationSystemsFolder.FolderObjects _
                                                 Where s.ServerId = ObjectChange.ServerId _
                                                 Select s).FirstOrDefault
                ' With no server entry the id is removed from whichever folder holds it; the
                ' queries find at most one match per folder.
                If Removeobject IsNot Nothing Then
                    WorkstationSystemsFolder.RemoveChildObject(Removeobject)
                End If

                Removeobject = (From s As ServerItem In ServersSystemFolder.FolderObjects _
                                                Where s.ServerId = ObjectChange.ServerId _
                                                Select s).FirstOrDefault
                If Removeobject IsNot Nothing Then
                    ServersSystemFolder.RemoveChildObject(Removeobject)
                End If
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EnterLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Processes a Log Receiver change record and updates the tree. 
    ''' </summary>
    ''' <param name="ObjChange">Object change record to process.</param>
    ''' <remarks></remarks>
    Public Sub UpdateLogReceivers(ByVal ObjChange As ZendaTec.ObjectChange)
        ' An existing log receiver with the schedule id takes the change directly. Otherwise the
        ' schedule row is read and a new LogReceiverItem is added through AddChildObject; a
        ' missing row is logged and the update ignored.
        Dim EnterLevel As Integer
        Try
            EnterLevel = cSPI.MELRADEXEnter(ModuleName & ".UpdateLogReceivers")
            Dim LogSchedItem As LogReceiverItem = (From FolderItem As LogReceiverItem In FolderObjects _
                                                            Where FolderItem.ScheduleId = ObjChange.ScheduleId).FirstOrDefault
            If LogSchedItem IsNot Nothing Then
                LogSchedItem.UpdateFolderItem(ObjChange)
                Exit Sub
            End If

            'Now grab the underlying row.
            'Add this row into the folder. 
            Using EntityContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)
                Dim LogSchedRow As SyncSQLDBLib.Schedule = EntityHelper.ExecuteLinqQuery(Of SyncSQLDBLib.Schedule)(Function() _
                                        (From r In EntityContext.Schedules.AsNoTracking _
                                        Where r.ScheduleId = ObjChange.ScheduleId _
                                        Select r).FirstOrDefault, "LogSchedRow")
                If LogSchedRow Is Nothing Then
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg(String.Format("Log receiver with schedule id {0} not found.  Update ignored.", ObjChange.ScheduleId), True)
                    End If
                    Exit Sub
                End If
                'Create the DesktopScheduleItem object. It hooks up to work like the others. 
                LogSchedItem = New LogReceiverItem(LogSchedRow, Me, Me)
                AddChildObject(LogSchedItem, True)
            End Using
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EnterLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Pushes refreshed security down the tree after this folder's security changed. Each existing
    ''' sub-folder takes this folder's Permissions, its children reload security and recompute
    ''' permissions, and servers under the computers root receive the permissions directly.
    ''' </summary>
    Private Sub ReloadSecurityForAllChildren()
        Dim EnterLevel As Integer
        Try
            EnterLevel = cSPI.MELRADEXEnter(ModuleName & ".ReloadSecurityForAllChildren")
            ' Direct children are refreshed here only for SQL folders, whose schedules live in
            ' FolderObjects instead of sub-folders.
            If Me.IsSqlProtectionObject Then
                For Each DOb As DesktopScheduleItem In FolderObjects
                    'We need to do this, so checks marks are correct, when displayed to the user. 
                    DOb.LoadSecurity()
                    DOb.UpdatePermissions()
                Next
            End If
            If Not Me.RelationsSystemFolder Is Nothing Then
                Me.RelationsSystemFolder.Permissions = Me.Permissions
                For Each DOb As DesktopJobItem In Me.RelationsSystemFolder.FolderObjects
                    'We need to do this, so checks marks are correct, when displayed to the user. 
                    DOb.LoadSecurity()
                    DOb.UpdatePermissions()
                Next
            End If
            If Not RestoresSystemFolder Is Nothing Then
                Me.RestoresSystemFolder.Permissions = Me.Permissions
                For Each DOb As DesktopJobItem In Me.RestoresSystemFolder.FolderObjects
                    'We need to do this, so checks marks are correct, when displayed to the user. 
                    DOb.LoadSecurity()
                    DOb.UpdatePermissions()
                Next
            End If
            If Not Me.SchedulesSystemFolder Is Nothing Then
                Me.SchedulesSystemFolder.Permissions = Me.Permissions
                For Each DOb As DesktopScheduleItem In Me.SchedulesSystemFolder.FolderObjects
                    'We need to do this, so checks marks are correct, when displayed to the user. 
                    DOb.LoadSecurity()
                    DOb.UpdatePermissions()
                Next
            End If
            If Not Me.MonitorsSystemFolder Is Nothing Then
                Me.MonitorsSystemFolder.Permissions = Me.Permissions
                For Each DOb As DesktopScheduleItem In Me.MonitorsSystemFolder.FolderObjects
                    'We need to do this, so checks marks are correct, when displayed to the user. 
                    DOb.LoadSecurity()
                    DOb.UpdatePermissions()
                Next
            End If
            'If the main folder is sent an update, tell the endpoints if the permissions have been change for this folder.
            'This how we handle permissions from folders to endpoints.
            If Me.ServersSystemFolder IsNot Nothing Then
                For Each DOb As ServerItem In Me.ServersSystemFolder.FolderObjects
                    DOb.UpdatePermissions(Permissions)
                Next
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EnterLevel)
        End Try
    End Sub
#End Region

End Class

End Namespace
