Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace SyncDesktop
    ''' <summary>
    ''' This is the base class for every tree node. Edits are tracked by property name: subclasses
    ''' cache originals with CacheOriginalPropertyValue, setters call OnPropertyChanged, and
    ''' CancelUpdates writes the originals back through the setters. Validation errors live in
    ''' m_PropertiesWithErrors and are exposed through IDataErrorInfo. Security entries are edited
    ''' in memory and written by ApplySecurityUpdates or ApplySecurityDeletes.
    ''' </summary>
    Public MustInherit Class TreeObjectItem
        Implements INotifyPropertyChanged
        Implements IDataErrorInfo
        '
        Const ModuleName As String = "TreeObjectItem"
        '
        'General properties applicable to all TreeObject types
        '
        Protected m_ObjectName As String = "New"
        ''' <summary>
        ''' Starts as "" so that an incoming Nothing compares equal in ObjectDescription and raises
        ''' nothing.
        ''' </summary>
        Protected m_ObjectDescription As String = ""
        '
        'This value is set only when designating the UI Property Controls that should be loaded (they will be in
        'the order that they are added). The Property Control names are taken from the following enum
        '
        Private m_UIPropertyControls As New List(Of UIPropertyTabs)
        ''' <summary>
        ''' Member names become the prefix of each tab Uid in GetPropetyTabs.
        ''' </summary>
        Public Enum UIPropertyTabs
            None = 0
            General
            Security
            SQLSource
            SQLDestination
            ScheduleOptions
            ScheduleJobs
            ScheduleFrequency
            ''' <summary>
            ''' Values 8 and 9 are skipped. Every member after this one counts up from 10, so
            ''' inserting a member changes the number of every later one.
            ''' </summary>
            ScheduleScripts = 10
            ScheduleLogging
            JobSqlOptions           'Not used in SureSync
            SQLServer
            SQLDatabase
            SQLRestoreOptions
            RestoreFiles
            SQLBackupFiles
            SQLBackupOptions
            JobOptions
            JobPerformance
            JobRootPaths
            JobRules
            JobStatistics
            RuleGeneral
            RuleOpenFiles
            RuleAttributes
            RuleDates
            RuleFileMasks
            RuleOptions
            RuleRestoreOptions
            RuleRoots
            RuleSource
            RuleArchive
            RuleCopySecurity
            SyncEndpointRootPaths
            MonitorIntervals
            MonitorOptions
            RestoreSource
            RestoreDestination
            JobForSchedule
            ServerThrottling
            ServerLogging
            ServerGeneral
            ServerNewServer
            ListenGeneral
            ListenOptions
            ConnectionServers
            ConnectionThrottling
            AlertFilter
            AlertFilterSelectDef
            JobAlertFilters
            RuleFolderAttributes
            SystemFolderGeneral
            ScheduleAlertFilters
            ServerOptions
            ServerUsage
        End Enum
        ''' <summary>
        ''' Stays -1 until a caller sets a page index.
        ''' </summary>
        Private m_WizPropertyIdx As Integer = -1
        '
        Protected m_DesktopFolderId As Integer 'This ID will be 0 for all folders except for any folders below the root. For those
        '                                       folders, the ID will match the folderID value in the descritopfolders tableName
        '
        'This contains the list of user/groups that can have access to this object. Each entry is a SecurityItem()
        '
        Protected m_SecurityItems As New ObservableCollection(Of SecurityItem)
        ''' <summary>
        ''' Removed entries wait here until ApplySecurityUpdates or ApplySecurityDeletes deletes
        ''' their rows. LoadSecurity empties this list, which drops pending deletes.
        ''' </summary>
        Protected m_DeletedSecurityItems As New List(Of SecurityItem)
        Protected m_SecurityIsInherited As Boolean = False

        '
        'These hash tables are used to track the original property values of this object. It allows us to compare changed values of an object 
        'propety with the original values to see of a propety value change has been "undone"
        '
        'm_OriginalHash will be filled with the original property name/values when ever an object is instantiated or when the item has no
        'pending changed (m_ChangedHash empty) and an address or configuration propery value is updated.
        '
        'm_ChangeHash will be filled with the property names/values of any object address or configuration that has changed
        '
        Protected m_OriginalHash As New Hashtable
        ''' <summary>
        ''' Keys are property names and values are the latest values. An entry disappears when its
        ''' value returns to the one in m_OriginalHash. HasChanges is True while any entry remains.
        ''' </summary>
        Protected m_ChangedHash As New Hashtable
        '
        'This dictionary contains any errors found for a property. This will be the Property Name/Error message. This dictionary should
        'already have the Error entries removed or cleared when GetInfoFromServer and an Update is issued if the property value checks with
        'the error dictionary entry. If it does match, then this item in the dictionary should be cleared/removed if the original value
        'and the current value match.
        '
        Protected m_PropertiesWithErrors As New Dictionary(Of String, String)(256, StringComparer.OrdinalIgnoreCase)

        '
        'This List contains any properties with errors that were added or removed from m_PropertiesWithErrors. If this
        'value is nonempty, the HasErrors property changed event will be raised and all of the property errors events for the items 
        'in the list will be raised
        '
        Protected m_ChangedProperyErrors As New List(Of String)

        Protected m_SelectedSecurityItem As SecurityItem = Nothing

        Private m_BusyMessage As String = ""
        Private m_ProgressMessage As String = ""
        Private m_IsExpanded As Boolean = False
        Private m_IsSelected As Boolean = False
        Private m_DesktopFolderSet As DesktopFoldersSet = Nothing
        Protected m_AsWizard As Boolean = False
        Private m_WizardHeader As String = "Header"
        Protected m_UpdatingLock As New Object

        ''' <summary>
        ''' No member uses 7, yet PropTypeImage matches CType(7, TreeObjectType) directly. Check
        ''' that case before giving 7 a name.
        ''' </summary>
        Enum TreeObjectType
            Root = 0
            SystemFolder = 1 'These hold Schedule objects, Job objects and Log Receiver (SureMerge) objects
            Job = 2 '(TreeObjectType.Job). (Or Restore) All of these have a pointer to their parent job definition that contains it. 
            '                      A Job will point to the object calling it a Job Definition. 
            Schedule = 3
            Rule = 4 'These can only be contained in a job definition
            RulePath = 5 'This is not used as of 4/3/11. We do not show the individual paths of a rule.
            'Otherwise the RootPath branches will be too wide to see the branch rules
            RootPath = 6 'If a job, will contain information about how to backup each server name 
            '                         containing information on how to connect if a netflow path - if SureSyncIsAnySqlType
            '                       If a schedule - what objects (DesktopSyncIds) can be displayed
            JobDefinitions = 8 'This is used in SureSync when listing the job definition for a schedule that is only a monitor
            SqlRestore = 9
            RuleWrapper = 10
            RootSet = 11
            MonitorInterval = 12
            RuleSet = 13
            Server = 14
            Listen = 15
            Connection = 16
            AlertDefinition = 17
            AlertFilter = 18 'This is used to show the alerts associated with the object in the desktop tree, as opposed of the Alert Filters form
            SMTPServer = 19
            FtpProxyServer = 20
            LogReceiver = 21
        End Enum
        '
        'This indicates what folder or job object that this object is (Root, Job, Schedule etc)
        '
        Private _FolderType As TreeObjectType
        '
        'If this is a folder, then this list contains derived objects of the basetype in this class that contains the contents 
        'of this folder. This list will be added to the parent folders collection of this object type of this folder is back
        'to ensure that the folders collection is layered properly in the parent folder
        '
        Private _FolderObjects As ObservableCollection(Of TreeObjectItem)

        '
        'This is used to set or define that this object will be hidden from the rest of SureSync - the Tree,
        'Log Receiver Name listings, Desktops listing - all for a specific log receiver, FindDBAccess calls
        '
        Private _IsSqlProtectionObject As Boolean
        Private _IsSyncEndpointObject As Boolean
        Private _PathName As String

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' FolderObjects is Overridable, so a derived setter override runs here, before the derived
        ''' constructor body.
        ''' </summary>
        Public Sub New()
            FolderObjects = New ObservableCollection(Of TreeObjectItem)
        End Sub
        '
        'True if this object is a SureSync object (not a SQL protection or sync endpoint object)
        '
        Public ReadOnly Property IsSureSyncObject As Boolean
            Get
                ' True only when neither flag is set.
                Return (Not IsSqlProtectionObject AndAlso Not IsSyncEndpointObject)
            End Get
        End Property
        '
        'NAME: PropTypeName
        'DESC: returns the display name of the type of this object
        '
        Public ReadOnly Property PropTypeName As String
            Get
                ' Each Case casts Me to the subclass that matches FolderType. An object whose
                ' FolderType does not match its runtime class throws InvalidCastException.
                Dim NameText As String
                Select Case FolderType
                    Case TreeObjectType.Root
                        If DirectCast(Me, DesktopFolder).IsComputerRoot Then
                            NameText = SPI_Msg(6579)
                        Else
                            NameText = SPI_Msg(6083)
                        End If
                    Case TreeObjectType.SystemFolder
                        Dim SysFolder As DesktopSystemFolder = DirectCast(Me, DesktopSystemFolder)
                        If SysFolder.SystemFolderType = ElvaVo.MELRADEXEnums.PropertyPageTypes.ServersPage Then
                            NameText = SPI_Msg(6651)
                        ElseIf SysFolder.SystemFolderType = ElvaVo.MELRADEXEnums.PropertyPageTypes.WorkstationsPage Then
                            NameText = SPI_Msg(6652)
                        Else
                            NameText = SPI_Msg(3008)
                        End If
                    Case TreeObjectType.Job
                        Dim JobItem As DesktopJobItem = DirectCast(Me, DesktopJobItem)
                        If JobItem.IsRestore Then
                            NameText = SPI_Msg(2482)
                        ElseIf JobItem.IsSqlProtectionObject Then
                            NameText = SPI_Msg(6084)
                        Else
                            NameText = SPI_Msg(4716)
                        End If
                    Case TreeObjectType.Schedule
                        Dim SchedItem As DesktopScheduleItem = DirectCast(Me, DesktopScheduleItem)
                        If SchedItem.IsMonitor Then
                            If SchedItem.IsSyncEndpointObject Then
                                NameText = SPI_Msg(6428)
                            Else
                                NameText = SPI_Msg(4715)
                            End If
                        Else
                            NameText = SPI_Msg(752)
                        End If
                    Case TreeObjectType.Rule
                        NameText = SPI_Msg(1235)
                    Case TreeObjectType.Listen
                        NameText = "Listen Configuration"
                    Case TreeObjectType.Connection
                        NameText = "Outbound Connection"
                    Case TreeObjectType.AlertFilter
                        NameText = SPI_Msg(6654)
                    Case TreeObjectType.LogReceiver
                        NameText = "Log Receiver"
                    ' Other types yield "", never Nothing.
                    Case Else
                        NameText = ""
                End Select
                Return NameText
            End Get
        End Property
        '
        'NAME: PropTypeImage
        'DESC: returns the image resource that represents the type and status of this object
        '
        Public ReadOnly Property PropTypeImage As Viewbox
            Get
                ' Types with no Case, and system folder types with no matching Case, return
                ' Nothing. Icons are looked up by key in Application.Current.Resources.
                Dim ImageBox As Viewbox = Nothing
                Select Case FolderType
                    Case TreeObjectType.Job
                        Dim IsRestoreJob As Boolean = False
                        Dim JobStatus As ElvaVo.MELRADEXEnums.JobObjectStatus = CType(0, ElvaVo.MELRADEXEnums.JobObjectStatus)
                        If FolderType = TreeObjectType.Job Then
                            Dim JobItem As DesktopJobItem = DirectCast(Me, DesktopJobItem)
                            IsRestoreJob = JobItem.IsRestore
                            JobStatus = JobItem.Status
                        End If
                        If IsRestoreJob Then
                            ImageBox = DirectCast(Application.Current.Resources("RestoreIcon"), Viewbox)
                        Else
                            ImageBox = DirectCast(Application.Current.Resources("RelationDoneIcon"), Viewbox)
                        End If
                        ' A Status of 1 replaces whichever icon was picked above, for restore and
                        ' ordinary jobs alike.
                        If JobStatus = CType(1, ElvaVo.MELRADEXEnums.JobObjectStatus) Then
                            ImageBox = DirectCast(Application.Current.Resources("RelationRunningIcon"), Viewbox)
                        End If
                    Case TreeObjectType.Root
                        Dim FolderItem As DesktopFolder = DirectCast(Me, DesktopFolder)
                        If FolderItem.IsComputerRoot Then
                            ImageBox = DirectCast(Application.Current.Resources("ServerRackIcon"), Viewbox)
                        ElseIf FolderItem.IsLogReceiver Then
                            ImageBox = DirectCast(Application.Current.Resources("LogReceiverIcon"), Viewbox)
                        Else
                            ImageBox = DirectCast(Application.Current.Resources("FolderIcon"), Viewbox)
                        End If
                    Case TreeObjectType.Rule
                        ImageBox = DirectCast(Application.Current.Resources("RuleIcon"), Viewbox)
                    Case TreeObjectType.Schedule
                        Dim SchedItem As DesktopScheduleItem = DirectCast(Me, DesktopScheduleItem)
                        If SchedItem.IsMonitor Then
                            If IsSyncEndpointObject Then
                                ImageBox = DirectCast(Application.Current.Resources("MonitorEndpointIcon"), Viewbox)
                            Else
                                ImageBox = DirectCast(Application.Current.Resources("MonitorWaitingIcon"), Viewbox)
                            End If
                            ' Only statuses 1 and 4 change the monitor icon. Other statuses keep
                            ' the icon set above.
                            Select Case SchedItem.Status
                                Case CType(1, ElvaVo.MELRADEXEnums.JobObjectStatus)
                                    If IsSyncEndpointObject Then
                                        ImageBox = DirectCast(Application.Current.Resources("MonitorEndpointIcon"), Viewbox)
                                    Else
                                        ImageBox = DirectCast(Application.Current.Resources("MonitorRunningIcon"), Viewbox)
                                    End If
                                Case CType(4, ElvaVo.MELRADEXEnums.JobObjectStatus)
                                    If IsSyncEndpointObject Then
                                        ImageBox = DirectCast(Application.Current.Resources("MonitorEndpointDisabledIcon"), Viewbox)
                                    Else
                                        ImageBox = DirectCast(Application.Current.Resources("MonitorHeldIcon"), Viewbox)
                                    End If
                            End Select
                        Else
                            Select Case SchedItem.Status
                                Case CType(1, ElvaVo.MELRADEXEnums.JobObjectStatus)
                                    If IsSqlProtectionObject Then
                                        ImageBox = DirectCast(Application.Current.Resources("SQLRunningIcon"), Viewbox)
                                    Else
                                        ImageBox = DirectCast(Application.Current.Resources("ScheduleRunningIcon"), Viewbox)
                                    End If
                                Case CType(4, ElvaVo.MELRADEXEnums.JobObjectStatus)
                                    If IsSqlProtectionObject Then
                                        ImageBox = DirectCast(Application.Current.Resources("SQLHeldIcon"), Viewbox)
                                    Else
                                        ImageBox = DirectCast(Application.Current.Resources("ScheduleHeldIcon"), Viewbox)
                                    End If
                                Case CType(2, ElvaVo.MELRADEXEnums.JobObjectStatus), CType(3, ElvaVo.MELRADEXEnums.JobObjectStatus)
                                    If IsSqlProtectionObject Then
                                        ImageBox = DirectCast(Application.Current.Resources("SQLIcon"), Viewbox)
                                    Else
                                        ImageBox = DirectCast(Application.Current.Resources("ScheduleWaitingIcon"), Viewbox)
                                    End If
                                ' Case Else covers status 0 and every value not listed.
                                Case Else
                                    If IsSqlProtectionObject Then
                                        ImageBox = DirectCast(Application.Current.Resources("SQLCompleteIcon"), Viewbox)
                                    Else
                                        ImageBox = DirectCast(Application.Current.Resources("ScheduleDoneIcon"), Viewbox)
                                    End If
                            End Select
                        End If
                    Case TreeObjectType.SystemFolder
                        Select Case DirectCast(Me, DesktopSystemFolder).SystemFolderType
                            Case CType(2, ElvaVo.MELRADEXEnums.PropertyPageTypes)
                            Case CType(4, ElvaVo.MELRADEXEnums.PropertyPageTypes)
                            Case CType(6, ElvaVo.MELRADEXEnums.PropertyPageTypes)
                            Case ElvaVo.MELRADEXEnums.PropertyPageTypes.RealTimeMonitorsPage
                                ImageBox = DirectCast(Application.Current.Resources("MonitorsIcon"), Viewbox)
                            Case ElvaVo.MELRADEXEnums.PropertyPageTypes.JobsPage
                                ImageBox = DirectCast(Application.Current.Resources("RelationsIcon"), Viewbox)
                            Case ElvaVo.MELRADEXEnums.PropertyPageTypes.RestoreJobsPage
                                ImageBox = DirectCast(Application.Current.Resources("RestoresIcon"), Viewbox)
                            Case ElvaVo.MELRADEXEnums.PropertyPageTypes.SchedulesPage
                                ImageBox = DirectCast(Application.Current.Resources("SchedulesIcon"), Viewbox)
                            Case ElvaVo.MELRADEXEnums.PropertyPageTypes.ServersPage
                                ImageBox = DirectCast(Application.Current.Resources("ServerRackIcon"), Viewbox)
                            Case ElvaVo.MELRADEXEnums.PropertyPageTypes.WorkstationsPage
                                ImageBox = DirectCast(Application.Current.Resources("WorkstationIcon"), Viewbox)
                            Case ElvaVo.MELRADEXEnums.PropertyPageTypes.ListenConfigPage
                                ImageBox = DirectCast(Application.Current.Resources("ListenIcon"), Viewbox)
                            Case ElvaVo.MELRADEXEnums.PropertyPageTypes.Connections
                                ImageBox = DirectCast(Application.Current.Resources("ConnectionIcon"), Viewbox)
                        End Select
                    Case TreeObjectType.RootPath
                        If DirectCast(Me, RootPathItem).IsArchivePath Then
                            ImageBox = DirectCast(Application.Current.Resources("ArchiveRulesIcon"), Viewbox)
                        End If
                    Case TreeObjectType.Server
                        If DirectCast(Me, ServerItem).IsServer Then
                            ImageBox = DirectCast(Application.Current.Resources("ServerRackIcon"), Viewbox)
                        Else
                            ImageBox = DirectCast(Application.Current.Resources("WorkstationIcon"), Viewbox)
                        End If
                    Case TreeObjectType.Listen
                        ImageBox = DirectCast(Application.Current.Resources("ListenIcon"), Viewbox)
                    Case TreeObjectType.Connection
                        ImageBox = DirectCast(Application.Current.Resources("ConnectionIcon"), Viewbox)
                    Case TreeObjectType.LogReceiver
                        Select Case DirectCast(Me, LogReceiverItem).Status
                            Case CType(1, ElvaVo.MELRADEXEnums.JobObjectStatus)
                                ImageBox = DirectCast(Application.Current.Resources("LogReceiverBusyIcon"), Viewbox)
                            Case CType(4, ElvaVo.MELRADEXEnums.JobObjectStatus)
                                ImageBox = DirectCast(Application.Current.Resources("LogReceiverHeldIcon"), Viewbox)
                            Case Else
                                ImageBox = DirectCast(Application.Current.Resources("LogReceiverIcon"), Viewbox)
                        End Select
                    ' These types have no icon and return Nothing.
                    Case TreeObjectType.RulePath
                    Case CType(7, TreeObjectType)
                    Case TreeObjectType.JobDefinitions
                    Case TreeObjectType.SqlRestore
                    Case TreeObjectType.RuleWrapper
                    Case TreeObjectType.RootSet
                    Case TreeObjectType.MonitorInterval
                    Case TreeObjectType.RuleSet
                End Select
                Return ImageBox
            End Get
        End Property

        '
        'NAME: CanUpdate
        'DESC: get the permission state of this object & its parents as appropriate
        '
        Public Overridable ReadOnly Property CanUpdate As Boolean
            Get
                ' Permissions is a flag set tested by bit. Example: Permissions 3 gives 3 And 2 =
                ' 2, so True. Permissions 1 gives 0, so False. Permissions defaults to 0, so an
                ' object whose Permissions were never set cannot update, and NameIsReadOnly
                ' returns True for it.
                Dim CanUpdateObj As Boolean = ((Permissions And CType(2, ElvaVo.MELRADEXEnums.PermissionGrantedFlags)) <> 0)
                Return CanUpdateObj
            End Get
        End Property
        '
        'NAME: SecurityHasChanges
        'DESC: if this object's security settings have changed, this will be True
        '
        Public ReadOnly Property SecurityHasChanges As Boolean
            Get
                ' m_DeletedSecurityItems is checked first, so the item loop runs only when nothing
                ' was removed. The result matches SecurityItemsHasChanges.
                Dim IsChanged As Boolean = (m_DeletedSecurityItems.Count() <> 0)

                If Not IsChanged Then
                    For Each SecItem As SecurityItem In m_SecurityItems
                        If SecItem.HasChanges Then
                            IsChanged = True
                            Exit For
                        End If
                    Next
                End If
                Return IsChanged
            End Get
        End Property

        Public ReadOnly Property AsWizard As Boolean
            Get
                Return m_AsWizard
            End Get
        End Property
        '
        'NAME: PropertiesWithErrors
        'DESC: returns the collection of items that have errors
        'This dictionary contains any errors found for a property. This will be the Property Name/Error message
        '
        Public ReadOnly Property PropertiesWithErrors As Dictionary(Of String, String)
            Get
                ' This returns the live dictionary. Callers that change it bypass
                ' m_ChangedProperyErrors, and no error events are raised.
                Return m_PropertiesWithErrors
            End Get
        End Property
        ''' <summary>
        ''' This flag is set if this object is being deleted via a deletion event. This will be checked when the delete item
        ''' loop is run to check the which items can be deleted using this flag. We'll set the status of the deleted object
        ''' to deleted and set this flag for this object
        ''' </summary>
        ''' <remarks></remarks>
        Property IsDeleted As Boolean
        '
        'Set this if we are cancelling updates for a wizard (based on the Close Box event of the wizard)
        '
        Property CancelingUpdates As Boolean
        '
        'This contains the reference to the node that the destination node is positioned at if we are
        'moving a node. The expectation is that we can move the object under one node (source node)
        'to/under another parent node (destination node).
        '
        Property MoveDestinationNode As TreeObjectItem

        Property UpdateObjectChange As ZendaTec.ObjectChange

        Public MustOverride Function UpdateFolderItem(ByVal ArgClass As ZendaTec.ObjectChange) As TreeObjectItem

        Public MustOverride Function RunWizard(ByRef WizNav As WizardNavigation) As Object

        Public Enum UpdateType
            Add = 1
            Delete = 2
            Update = 3
        End Enum
        ''' <summary>
        ''' The state of a row an item edits in memory (SqlFileItem.State): Updated once a value
        ''' was changed and must be written.
        ''' </summary>
        Public Enum DBObjectStates
            Unchanged = 0
            Updated = UpdateType.Update
        End Enum
        Public MustOverride Sub ApplyUpdates(Optional ByVal PassedContext As SyncSQLDBLib.SureSyncEntities = Nothing)
        Public MustOverride Sub DbUpdateCompleted(ByVal UpdatePerformed As UpdateType, Optional ByVal SkipObjectChanges As Boolean = False)

        '
        'NAME: DeleteItem
        'DESC: Performes the delete logic ONLY for this object  - does not change the parent object structure so that 
        'items delete in the client afterwards will not have the correct path value
        '
        'The item is not removed from the client if there is an error attempting to delete this object. It is
        'up to the client that makes this call to remove the parent-child structure between the object and its
        'children and parents.
        '
        Public MustOverride Function DeleteItem(Optional ByVal ForceDelete As Boolean = False,
                Optional ByVal PassedContext As SyncSQLDBLib.SureSyncEntities = Nothing) As Boolean
        '
        'NAME: SetOriginalValues
        'DESC: This sets up the original Hash table values 
        '
        Protected MustOverride Sub SetOriginalValues(Optional ByVal IsNewItem As Boolean = False, Optional ByVal RaiseChangeEvents As Boolean = False)
        ''' <summary>
        ''' ValidateProperty is called before OnPropertyChanged in the ObjectName setter, and on
        ''' every change of SelectedSecurityItem.
        ''' </summary>
        Protected MustOverride Sub ValidateProperty(ByVal PropName As String)
        Public MustOverride Sub ValidateInput(ByVal TabType As UIPropertyTabs)
        '
        'NAME: LoadSecurity
        'DESC: loads the security entries that this objet explicitly grants permissions for. Must be executed in the
        'sub-classes
        '
        'JobId and ScheduleId values are passed in so that we can get the correct default inheritance of the Security for the
        'current node if it is not already inherited and is a new node and HasChanges, meaning that it is not yet saved in
        'the client. (The parentId value has not been set before it has been submitted to the DB). This will only be the case for
        'schedules and jobs in this case. We will not set up inheritance for the schedule for the folder and/or monitor node
        'at this time.  They will be marked as inheried.  If the permission for them are changed so that they are not inherited,
        'then the monitor/folder node permissions will be stored their own permissions for this object. We'll just have to then
        'remember to set up this object as the parent for these folders.
        '
        Public Sub LoadSecurity(Optional ByVal RightsInherited As Boolean = False, Optional ByVal JobId As Integer = 0,
                            Optional ByVal ScheduleId As Integer = 0)
            Dim EnterExitId As Integer

            Try
                EnterExitId = cSPI.MELRADEXEnter("TreeObjectItem.LoadSecurity", CType(1, LandaRia.MELRADEXBase.EnterExitTraceLevels))
                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("ScheduleId={0:n0}, JobId={1:n0}, RightsInherited={2}",
                            ScheduleId, JobId, RightsInherited), True, True)
                End If
                ' Both lists are cleared first, so unsaved additions and pending deletes are
                ' discarded. A reload is a full revert of security edits.
                m_SecurityItems.Clear()
                m_DeletedSecurityItems.Clear()
                '
                'If not inherited security, then get the default inherited security for (SyncId, ScheduleId, JobId pass all 0s). 
                'If this object is already inherited, then do not get the defaults. The current entries in the ObservableCollection
                'are already the defaults (they came from the parent object). So if changes are discarded, then a reload
                'of the security entries from the DB will automatically result in these rules as the defaults.
                '
                Using DB As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                    Dim SecQuery = From r In DB.SecurityDefns

                    ' Row ownership follows a key triple. A folder row has ScheduleId and
                    ' RelationId 0. A schedule row has only ScheduleId set. A job row has only
                    ' RelationId set, holding the JobId. AddSecurityItem writes rows in the same
                    ' shapes. When both ScheduleId and JobId are passed, the ScheduleId branch
                    ' wins. With RightsInherited True, the folder rows are loaded whatever ids are
                    ' passed.
                    If RightsInherited OrElse (JobId = 0 AndAlso ScheduleId = 0) Then
                        SecQuery = From r In SecQuery Where (r.DesktopFolderId = DesktopFolderId AndAlso
                                    r.ScheduleId = 0 AndAlso r.RelationId = 0)

                    ElseIf ScheduleId <> 0 Then
                        SecQuery = From r In SecQuery Where (r.DesktopFolderId = 0 AndAlso
                                    r.ScheduleId = ScheduleId AndAlso r.RelationId = 0)
                    ElseIf JobId <> 0 Then
                        SecQuery = From r In SecQuery Where (r.DesktopFolderId = 0 AndAlso
                                    r.ScheduleId = 0 AndAlso r.RelationId = JobId)
                    End If
                    Dim SecurityRows As List(Of SyncSQLDBLib.SecurityDefn) = WelreRix.EntityHelper.ExecuteLinqQuery(
                             Function() SecQuery.ToList, "SecurityRows")

                    For Each SecurityRow As SyncSQLDBLib.SecurityDefn In SecurityRows
                        m_SecurityItems.Add(New SecurityItem(SecurityRow, Me, False))
                    Next
                End Using
                ' The first row in query order becomes the selection. With no rows the selection
                ' is cleared.
                If m_SecurityItems.Count = 0 Then
                    SelectedSecurityItem = Nothing
                Else
                    SelectedSecurityItem = m_SecurityItems(0)
                End If
            Catch ex As Exception
                ' The exception is rethrown after being attached, and the Finally still closes the
                ' trace entry opened by SPIEnter.
                SPI_AssertErrAttach(ex, "", "")
                Throw
            Finally
                cSPI.MELRADEXExit(EnterExitId)
            End Try

        End Sub
        '
        'NAME: DeleteSecurityObject
        'DESC: This delete the passed security object from the security collection and adds it to the deleted fcollection
        '
        Public Sub DeleteSecurityObject(ByVal ItemToDelete As SecurityItem)
            Try
                m_SecurityItems.Remove(ItemToDelete)
                ' The removed entry is queued so ApplySecurityUpdates or ApplySecurityDeletes
                ' deletes its row. Until then HasChanges is True.
                m_DeletedSecurityItems.Add(ItemToDelete)
                If m_SecurityItems.Count <> 0 Then
                    ' The new selection is the first entry by GroupName, not the neighbour of the
                    ' deleted one.
                    SelectedSecurityItem = (From si In m_SecurityItems Order By si.GroupName).First
                Else
                    SelectedSecurityItem = Nothing
                End If
                RaiseHasChanges()
            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            End Try
        End Sub
        ''' <summary>
        ''' Steps run in order: property values first, then errors, then security. This lets the
        ''' security reload see the restored SecurityIsInherited.
        ''' </summary>
        Public Overridable Sub CancelUpdates()
            'Cancels any address or configuration changes and returns the original values.
            'Re-loads the securty list from the server
            Dim JobVal As Integer = 0
            Dim ScheduleVal As Integer = 0

            Try
                '
                'Cancel the address and configuration changes
                '
                If m_ChangedHash.Count <> 0 Then
                    ' The keys are read by index from the end, taking Keys again on each pass.
                    ' Each SetValue below goes through the property setter, and OnPropertyChanged
                    ' removes a key from m_ChangedHash once its value equals the original.
                    ' Enumerating the Hashtable directly while that happens would throw. If an
                    ' index lands past the shrunken count, ElementAtOrDefault returns Nothing and
                    ' the check below skips it.
                    For KeyIdx As Integer = m_ChangedHash.Count - 1 To 0 Step -1
                        Dim PropertyName As String = CStr(m_ChangedHash.Keys.Cast(Of Object)().ElementAtOrDefault(KeyIdx))
                        If Not String.IsNullOrEmpty(PropertyName) Then
                            ' Every key in m_ChangedHash must name a public property with a setter
                            ' on the runtime type. Otherwise GetProperty returns Nothing and the
                            ' exception is rethrown by the Catch below.
                            Dim PI = Me.GetType().GetProperty(PropertyName)
                            ' The original is restored through the public setter, so every side
                            ' effect of that setter runs again: validation, change events and
                            ' parent notification. For SecurityIsInherited this includes
                            ' InheritSecurityChanged, which can query the database or show the
                            ' Yes/No/Cancel dialog. A key with no cached original sets the
                            ' property to Nothing, because a Hashtable returns Nothing for a
                            ' missing key.
                            PI.SetValue(Me, m_OriginalHash(PropertyName), Nothing)
                        End If
                    Next
                End If
                '
                'Cancel property errors for the changed propeties
                '
                m_PropertiesWithErrors.Clear()
                m_ChangedProperyErrors.Clear()
                '
                'Cancel any security changes by just reloading the rows from the server
                '
                JobVal = 0
                ScheduleVal = 0
                ' The ids are chosen by runtime type. Any other type passes 0 for both and reloads
                ' folder-level rows.
                If TypeOf (Me) Is DesktopJobItem Then
                    JobVal = DirectCast(Me, DesktopJobItem).JobId
                ElseIf TypeOf (Me) Is DesktopScheduleItem Then
                    ScheduleVal = DirectCast(Me, DesktopScheduleItem).ScheduleId
                End If
                ' Security is reloaded only when there are security edits. This runs after the
                ' property loop, so SecurityIsInherited already holds its restored value and picks
                ' folder rows or this object's own rows.
                If SecurityItemsHasChanges = True Then
                    LoadSecurity(SecurityIsInherited, JobVal, ScheduleVal)
                    If m_SecurityItems.Count <> 0 Then
                        SelectedSecurityItem = (From si In m_SecurityItems Order By si.GroupName).First
                    End If
                End If
            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")
                Throw
            End Try

        End Sub
        '
        'NAME: OnPropertyChanged
        'DESC: tracks the changed value of the passed property against its original value and raises the property changed events
        '
        Protected Sub OnPropertyChanged(ByVal propname As String, Optional ByVal JustRaisePropertyChanged As Boolean = False,
                                        Optional ByVal SkipRaisePropertyChanged As Boolean = False)
            Try
                If Not JustRaisePropertyChanged Then
                    ' Reading the value by reflection requires propname to be a public readable
                    ' property of the runtime type whenever JustRaisePropertyChanged is False. A
                    ' wrong name ends in the Catch, and no events are raised for that call.
                    Dim PropValue As Object = Me.GetType().GetProperty(propname).GetValue(Me, Nothing)
                    ' Worked example: ObjectName is cached as "A". Setting "B" adds ("ObjectName",
                    ' "B") and raises HasChanges. Setting "C" only overwrites the entry. Setting
                    ' "A" again removes the entry and any error recorded for ObjectName, then
                    ' raises HasChanges, so the edit counts as undone. The first write is always
                    ' recorded, even when it equals the original.
                    If Not m_ChangedHash.ContainsKey(propname) Then
                        m_ChangedHash.Add(propname, PropValue)
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HasChanges"))
                    ElseIf m_OriginalHash.ContainsKey(propname) AndAlso m_OriginalHash(propname).Equals(PropValue) Then
                        ' The error is removed directly rather than through UpdatePropertyError,
                        ' so no HasErrors event is raised for it here.
                        If m_PropertiesWithErrors.ContainsKey(propname) Then
                            m_PropertiesWithErrors.Remove(propname)
                        End If
                        m_ChangedHash.Remove(propname)
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HasChanges"))
                    Else
                        m_ChangedHash(propname) = PropValue
                    End If
                End If
                If Not SkipRaisePropertyChanged Then
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propname))
                End If
                ' Parents are notified only when MustRaiseParentHasChanges is set. This happens
                ' even when JustRaisePropertyChanged is True.
                If MustRaiseParentHasChanges AndAlso ParentFolder IsNot Nothing Then
                    ParentFolder.RaiseHasChanges()
                End If
            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            End Try
        End Sub
        '
        'NAME: Error
        'DESC: returns all of the error messages of this object
        '
        Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
            Get
                ' Each message is prefixed with CRLF, so non-empty text starts with a line break.
                ' With no errors the result is "", not Nothing.
                Dim ErrorText As String = ""
                Dim ErrorBuilder As New System.Text.StringBuilder(512)

                For Each PropName As String In m_PropertiesWithErrors.Keys
                    ErrorBuilder.Append(vbCrLf & m_PropertiesWithErrors(PropName))
                Next
                If FolderType = TreeObjectType.Job Then
                    Dim JobItem As DesktopJobItem = DirectCast(Me, DesktopJobItem)
                    ' SQL root path errors are added for jobs. They are kept outside
                    ' m_PropertiesWithErrors.
                    If JobItem.SourceSQLRootPath IsNot Nothing AndAlso JobItem.SourceSQLRootPath.HasErrors Then
                        ErrorBuilder.AppendFormat(SPI_Msg(6095) & vbCrLf & "{0}" & vbCrLf, JobItem.SourceSQLRootPath.Error)
                    End If
                    If JobItem.DestSQLRootPath IsNot Nothing AndAlso JobItem.DestSQLRootPath.HasErrors Then
                        ErrorBuilder.AppendFormat(SPI_Msg(6096) & vbCrLf & "{0}" & vbCrLf, JobItem.DestSQLRootPath.Error)
                    End If
                    ' RootSet must be set for every job that is not a SQL protection object.
                    If Not IsSqlProtectionObject AndAlso JobItem.RootSet.HasErrors Then
                        ErrorBuilder.Append(vbCrLf)
                        ErrorBuilder.Append("Root path errors: ")
                        If Len(JobItem.RootSet.Error) > 0 Then
                            ErrorBuilder.Append(vbCrLf)
                            ErrorBuilder.Append(JobItem.RootSet.Error)
                        End If
                    End If
                ElseIf FolderType = TreeObjectType.RootSet Then
                    Dim RootSetItem As RootPathSet = DirectCast(Me, RootPathSet)
                    For Each RootPath As RootPathItem In RootSetItem.RootPaths
                        If RootPath.HasErrors Then
                            ErrorBuilder.Append(vbCrLf)
                            ErrorBuilder.Append(RootPath.Error)
                        End If
                    Next
                End If
                If ErrorBuilder.Length <> 0 Then
                    ErrorText = ErrorBuilder.ToString
                End If
                Return ErrorText
            End Get
        End Property
        '
        'NAME: Item
        'DESC: returns the error message of the passed property, or Nothing if it has no error
        '
        Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
            Get
                ' Keys are compared with OrdinalIgnoreCase, so the case of columnName does not
                ' matter. Nothing tells WPF the property is valid.
                Dim ErrorText As String
                If m_PropertiesWithErrors.ContainsKey(columnName) Then
                    ErrorText = m_PropertiesWithErrors(columnName)
                Else
                    ErrorText = Nothing
                End If
                Return ErrorText
            End Get
        End Property
        '
        'NAME: ParentFolder
        'DESC: identifies the parent object if this is a folder object, else this points to the parent object
        '
        Public Property ParentFolder As TreeObjectItem
        '
        'NAME: ParentDesktopFolder
        'DESC: This identifies the parent folder that this object is contained within. This only applies to
        'objects like jobs, schedules and objects below these - these objects do not have a parent folder property
        '
        Public Property ParentDesktopFolder As DesktopFolder
        '
        'NAME: ParentDesktopFoldersSet
        'DESC: references the collection of Desktop folder items - these contain the information for the DB and physical file information
        'for the Archive/Desktop set. Eventually, we want to maybe reference the file and location associated with this object.
        '
        Public Property ParentDesktopFoldersSet As DesktopFoldersSet
            Get
                ' When no set was assigned here, the value comes from ParentDesktopFolder, walking
                ' up until an object has one. An object with neither throws NullReferenceException
                ' here.
                If m_DesktopFolderSet Is Nothing Then
                    Return ParentDesktopFolder.ParentDesktopFoldersSet
                Else
                    Return m_DesktopFolderSet
                End If
            End Get
            Set(value As DesktopFoldersSet)
                m_DesktopFolderSet = value
            End Set
        End Property
        '
        'NAME: Permissions
        'DESC: This identifies the permissions that the user currently logged on has for this object. It contains the ability for the user
        'to view, update, delete and every control or lock the object
        '
        'This value was just added to this base object from the editable item object that presently exists.  As of Feb 2011, 
        'we still had not modified or updated security for the current design and its design. So this setting will not be by or
        'associated as part of any security work - at least initially. Its design may need to change as part of that work to meet
        'later design specifications
        '
        Public Property Permissions As ElvaVo.MELRADEXEnums.PermissionGrantedFlags
        '
        'NAME: FolderObjects
        'DESC: If this is a folder, then this list contains derived objects of the basetype in this class that contains the contents 
        'of this folder. This list will be added to the parent folders collection of this object type of this folder is back
        'to ensure that the folders collection is layered properly in the parent folder
        '
        Public Overridable Property FolderObjects() As ObservableCollection(Of TreeObjectItem)
            Get
                Return _FolderObjects
            End Get
            Set(ByVal value As ObservableCollection(Of TreeObjectItem))
                _FolderObjects = value
            End Set
        End Property
        '
        'NAME: FolderType
        'DESC: Set or get the folder type of this object
        'This indicates what folder or job object that this object is (Root, Job, Schedule etc)
        '
        Public Property FolderType() As TreeObjectType
            Get
                Return _FolderType
            End Get
            Set(ByVal value As TreeObjectType)
                _FolderType = value
            End Set
        End Property
        '
        'NAME: ObjectName
        'DESC: Get the object name
        '
        Public Property ObjectName() As String
            Get
                Return m_ObjectName
            End Get
            Set(ByVal value As String)
                ' VB string comparison treats Nothing and "" as equal, so assigning Nothing over
                ' "" is not a change. ValidateProperty runs before OnPropertyChanged. When the
                ' name returns to its original, OnPropertyChanged then removes any error
                ' ValidateProperty just recorded.
                If m_ObjectName <> value Then
                    '
                    'All objects of this type have a name that can change - desktops, jobs, policies, schedules etc
                    '  
                    m_ObjectName = value
                    ValidateProperty("ObjectName")
                    OnPropertyChanged("ObjectName")
                    If FolderType = TreeObjectType.RootPath Then
                        'If this is the root label, then changing the name requires the entire path to change
                        'so that the children nodes under this root are marked with their correct "path". Includes
                        'that just the name changes
                        OnPropertyChanged("AgentAndRootName", True)
                    End If
                End If
            End Set
        End Property
        ReadOnly Property NameIsReadOnly As Boolean
            Get
                Dim ReturnReadOnly As Boolean
                ' CanUpdate False makes any object's name read-only, before the Root, Listen and
                ' Connection checks are reached.
                If FolderType = TreeObjectType.Rule OrElse
            FolderType = TreeObjectType.RuleWrapper OrElse
            FolderType = TreeObjectType.SystemFolder OrElse
            FolderType = TreeObjectType.Server OrElse
            CanUpdate = False Then
                    ReturnReadOnly = True
                ElseIf FolderType = TreeObjectType.Root Then
                    If DirectCast(Me, DesktopFolder).IsComputerRoot Then
                        ReturnReadOnly = True
                    Else
                        ReturnReadOnly = False
                    End If
                ElseIf FolderType = TreeObjectType.Listen OrElse FolderType = TreeObjectType.Connection Then
                    ReturnReadOnly = True
                Else
                    'All other objects can change their name
                    ReturnReadOnly = False
                End If
                Return ReturnReadOnly
            End Get
        End Property
        '
        ' NAME: ObjectDescription 
        ' DESC: Get the object Description 
        ' 
        Public Property ObjectDescription() As String
            Get
                Return m_ObjectDescription
            End Get
            Set(ByVal value As String)
                ' Nothing and "" compare equal here as well. The edit is tracked through
                ' OnPropertyChanged.
                If m_ObjectDescription <> value Then
                    m_ObjectDescription = value
                    OnPropertyChanged("ObjectDescription")
                End If
            End Set
        End Property
        '
        'NAME: IsExpanded
        'DESC: Indicates if the folder heirarchy is expanded or collapsed at this time
        'Note: The OnPropertyChanged method determines whether a property change value needs to be
        'updated and called. It does not check with two consecutive property values seting the
        'same value before this property is actually set. We want to make sure that in this property
        'procecure, that we verify that the property value is different from the current one before we
        'set a backing variable value, update screens (property events), check to see if there are any
        'parents that need to be expanded and if we want to either cache the original value
        'or capture the property changed afterward
        '
        Property IsExpanded() As Boolean
            Get
                Return m_IsExpanded
            End Get
            Set(ByVal value As Boolean)
                ' The inequality guard also stops the upward recursion: once an ancestor is
                ' already expanded, its setter does nothing.
                If m_IsExpanded <> value Then
                    m_IsExpanded = value
                    If (value = True) AndAlso (Not ParentFolder Is Nothing) Then
                        'If setting IsExpanded to true, then make sure that all parents are also expanded
                        If FolderType = TreeObjectType.Job Then
                            ' A job inside a job definition expands that definition instead of
                            ' ParentFolder.
                            If Not DirectCast(Me, DesktopJobItem).ParentJobDef Is Nothing Then
                                DirectCast(Me, DesktopJobItem).ParentJobDef.IsExpanded = True
                            Else
                                ParentFolder.IsExpanded = True
                            End If
                        Else
                            ParentFolder.IsExpanded = True
                        End If
                    End If
                    ' Expansion and selection are raised untracked, so they never count as pending
                    ' edits.
                    OnPropertyChanged("IsExpanded", True)
                End If
            End Set
        End Property
        '
        'NAME: IsSelected
        'DESC: identifies if this object is selected at this time
        '
        'Note: The OnPropertyChanged method determines whether a property change value needs to be
        'updated and called. It does not check with two consecutive property values seting the
        'same value before this property is actually set. We want to make sure that in this property
        'procecure, that we verify that the property value is different from the current one before we
        'set a backing variable value, update screens (property events), check to see if there are any
        'parents that need to be expanded and if we want to either cache the original value
        'or capture the property changed afterward
        '
        'If isSelected is called, then on the base object property we want to be sure that all of this objectTypes
        'folder items are in visible/expanded mode
        '
        Public Property IsSelected() As Boolean
            Get
                Return m_IsSelected
            End Get
            Set(ByVal value As Boolean)
                If m_IsSelected <> value Then
                    m_IsSelected = value
                    ' Expanding the parent also expands every ancestor through the IsExpanded
                    ' setter.
                    If (value = True) AndAlso (Not ParentFolder Is Nothing) Then
                        'New items must be made visible if they are selected
                        ParentFolder.IsExpanded() = True
                    End If
                    OnPropertyChanged("IsSelected", True)
                End If
            End Set
        End Property
        Public Property DesktopFolderId() As Integer
            Get
                Return m_DesktopFolderId
            End Get
            Set(ByVal value As Integer)
                If m_DesktopFolderId <> value Then
                    m_DesktopFolderId = value
                    ' DesktopFolderId edits are tracked, so assigning a new id counts as a pending
                    ' change until it returns to its cached original.
                    OnPropertyChanged("DesktopFolderId")
                End If
            End Set
        End Property
        '
        'NAME: SecurityIsInherited
        'DESC: This identifies if this schedule or all schedules for a job for the security that has been set by its
        'parent object or folder. If False, this schedules security set has been changed or user defined security
        'items have been added. This object can only revert back to its original security settings of inheritance by
        'removing all security items added at this level and restoring it back to its original settings
        '
        'This object's parent may have changed from inherited to user defined security. Therefore we must capture its
        'changed property of I'm inherited so that we can catch and process this change for the parent object property
        'If security was in the inherited state and then changed based on a parent object change, then we do 
        'NOT want to call InheriteSecurityChanged as this will just rest back to the parents inherited property.
        'value, which is NOT what we want. As the result of inheritance from the parent object, this object
        'property changed of m_SecurityIsInherited will occur and becauuse we are not setting the value as a result of
        'UI changes or user defined changes, we will not want to recall thee inheritance set up that will restore
        'the security values back to their parent security. 
        ' 
        Public Property SecurityIsInherited As Boolean
            Get
                Return m_SecurityIsInherited
            End Get
            Set(ByVal value As Boolean)
                'Do not change the original value until a success change to it has occurred
                If Not (m_SecurityIsInherited = value) Then
                    'InheritSecurityChanged will revert back to the false value if it fails, otherwise
                    'it sets up the security collection to reflect the state of this property value
                    Dim IsInherited As Boolean = value
                    ' InheritSecurityChanged receives a copy by reference. It sets the copy back
                    ' to True only when the user cancels the switch to the object's own rights.
                    ' The backing field is therefore written only after the security collection
                    ' has been rebuilt.
                    InheritSecurityChanged(IsInherited)
                    ' On cancel the field keeps its old value. The event is raised untracked so a
                    ' bound control reads the old value back.
                    If (IsInherited <> value) Then
                        'The change was cancelled. We must reset this back on the object so that the base object
                        'and client update status properly
                        OnPropertyChanged("SecurityIsInherited", True)
                    Else
                        'InheritSecurityChanged has already made all work based on a value change. Make sure that
                        'the property has this property set correctly.
                        '
                        'The OnPropertyChanged routine checks to see if we have a changed value to set based on the original
                        'values set for the object based on its internal change. If it is so, then it will capture it and provide
                        'any rollback required if the object is reset to its original value
                        '
                        'This value is always called with false here as we are changing a setting and we do not know if it is 
                        'at this time a changed value that needs to reflect the clients changed behavior.
                        '
                        m_SecurityIsInherited = value
                        ' This is tracked like any other edit: switching back to the cached
                        ' original removes the entry from m_ChangedHash. When CancelUpdates
                        ' restores this property, the setter above runs InheritSecurityChanged
                        ' again.
                        OnPropertyChanged("SecurityIsInherited")
                    End If
                End If
            End Set
        End Property
        '
        'NAME: SelectedSecurityItem
        'DESC: get/set the selected security entry
        '
        Public Property SelectedSecurityItem() As SecurityItem
            Get
                Return m_SelectedSecurityItem
            End Get
            Set(ByVal value As SecurityItem)
                ' The comparison is by reference, so re-selecting the same item raises nothing and
                ' skips validation.
                If Not m_SelectedSecurityItem Is value Then
                    m_SelectedSecurityItem = value
                    ValidateProperty("SelectedSecurityItem")
                    'Pass True as property changed values are not changed into the changed collection
                    OnPropertyChanged("SelectedSecurityItem", True)
                End If
            End Set
        End Property
        '
        'NAME: WizardHeader
        'DESC: Get/Set the header text for the property page label control heading above the control if a wizard is active
        'and this object is not null
        '
        Public Property WizardHeader() As String
            Get
                Return m_WizardHeader
            End Get
            Set(ByVal value As String)
                If value <> m_WizardHeader Then
                    m_WizardHeader = value
                    OnPropertyChanged("WizardHeader", True)
                End If
            End Set
        End Property
        '
        'NAME: WizardHelpTopicId
        'DESC: The Desktop sets and gets the unique ID for this page (tree object node to the main help file show the general information
        'for this page. This is injected into the HelpTopic of the active window (usually the wizard) if present to provide a helpTopic id
        'that will direct the user to the page writing this node into the HelpTopicId of the window
        '
        Public Property WizardHelpTopicId As String
        '
        'NAME: HasChanges
        '
        Public Overridable ReadOnly Property HasChanges As Boolean
            Get
                ' SecurityItemsHasChanges already counts pending deletions. m_ChangedHash covers
                ' property edits only.
                Return (m_ChangedHash.Count <> 0) OrElse (m_DeletedSecurityItems.Count <> 0) OrElse SecurityItemsHasChanges
            End Get
        End Property
        '
        'NAME: SecurityItems
        '
        Public ReadOnly Property SecurityItems() As ObservableCollection(Of SecurityItem)
            Get
                Return m_SecurityItems
            End Get
        End Property
        '
        'NAME: SecurityItemsHasChanges
        '
        Protected ReadOnly Property SecurityItemsHasChanges As Boolean
            Get
                Dim IsChanged As Boolean = (m_DeletedSecurityItems.Count() <> 0)
                If Not IsChanged Then
                    For Each SecItem As SecurityItem In m_SecurityItems
                        If SecItem.HasChanges Then
                            IsChanged = True
                            Exit For
                        End If
                    Next
                End If
                Return IsChanged
            End Get
        End Property
        '
        'NAME: HasErrors
        'DESC: if this object has no errors, then the count of the PropertiesWithErrors dictionary will be 0. This boolean property will 
        'be true if the PropertiesWithErrors contains an entry. Or if the base class defines a property name
        'as having an error
        '
        Public Overridable ReadOnly Property HasErrors As Boolean
            Get
                ' Only this object's own dictionary counts. Child root path errors appear in Error
                ' but not here, unless a subclass overrides this property.
                Dim IsError As Boolean = (m_PropertiesWithErrors.Count <> 0)
                Return IsError
            End Get
        End Property
        '
        'NAME: WizPropertyIdx
        'DESC: This property let the calling routine set the page index so that the object can handle if any logic
        'based on the page 
        '
        Public Property WizPropertyIdx As Integer
            Get
                Return m_WizPropertyIdx
            End Get
            Set(ByVal value As Integer)
                m_WizPropertyIdx = value
            End Set
        End Property

        '
        'NAME: GetPropetyTabs
        'DESC: returns the list of property tabs based on the PropertyTabs property
        'The tabs that are defined will be set up in the order that PropertyTabs property is set for all controls associated with this
        'TreeObjectItem object.
        '
        Public Function GetPropetyTabs() As List(Of Telerik.Windows.Controls.RadTabItem)
            ' New controls are built on every call, in the order of UIPropertyControls. Each Uid
            ' is the enum name, "|", and a tab id. Some branches replace the whole Uid after the
            ' &=, keeping only the prefix. Example: General on a non-monitor SQL protection
            ' schedule gives "General|tabsqlschedulegeneral". Members with no Case, such as None
            ' or JobForSchedule, add no tab. Any exception is swallowed and the tabs built so far
            ' are returned.
            Dim PropTabList As New List(Of Telerik.Windows.Controls.RadTabItem)
            Dim NewTab As Telerik.Windows.Controls.RadTabItem

            Try
                For Each PropTab As UIPropertyTabs In UIPropertyControls
                    NewTab = New Telerik.Windows.Controls.RadTabItem
                    ' The prefix is the enum member name, so renaming a member changes every Uid
                    ' built from it.
                    NewTab.Uid = PropTab.ToString & "|"
                    Select Case PropTab
                        Case UIPropertyTabs.General
                            NewTab.Header = "General"
                            NewTab.Uid &= "tabGeneral"
                            Dim GeneralControl As New GeneralControl
                            ' Schedules, log receivers, jobs and roots that are neither SQL
                            ' protection nor sync endpoint objects get an extra control inside
                            ' GeneralControl. SQL protection and sync endpoint roots get none.
                            If FolderType = TreeObjectType.Schedule Then
                                If DirectCast(Me, DesktopScheduleItem).IsMonitor Then
                                    Dim MonitorGeneralControl = New MonitorGeneralControl
                                    GeneralControl.AdditonalContent.Content = MonitorGeneralControl
                                    GeneralControl.AdditonalContent.Visibility = Windows.Visibility.Visible
                                    If Not IsSqlProtectionObject Then
                                        If IsSyncEndpointObject Then
                                            NewTab.Uid = PropTab.ToString & "|tablpmonitorgeneral"
                                        Else
                                            NewTab.Uid = PropTab.ToString & "|tabmonitorgeneral"
                                        End If
                                    End If
                                Else
                                    Dim ScheduleGeneralControl As New ScheduleGeneralControl
                                    GeneralControl.AdditonalContent.Content = ScheduleGeneralControl
                                    GeneralControl.AdditonalContent.Visibility = Windows.Visibility.Visible
                                    If IsSqlProtectionObject Then
                                        NewTab.Uid = PropTab.ToString & "|tabsqlschedulegeneral"
                                    ElseIf Not IsSyncEndpointObject Then
                                        NewTab.Uid = PropTab.ToString & "|tabschedulegeneral"
                                    End If
                                End If
                            ElseIf FolderType = TreeObjectType.LogReceiver Then
                                Dim LogReceiverGeneralControl = New LogReceiverGeneralControl
                                GeneralControl.AdditonalContent.Content = LogReceiverGeneralControl
                                GeneralControl.AdditonalContent.Visibility = Windows.Visibility.Visible
                                NewTab.Uid = PropTab.ToString & "|tabssqllogreceiver"
                            ElseIf FolderType = TreeObjectType.Job Then
                                If IsSqlProtectionObject Then
                                    NewTab.Uid = PropTab.ToString & "|tabsqljobgeneral"
                                    Dim SQLBackupsThinControl As New SQLBackupsThinControl
                                    GeneralControl.AdditonalContent.Content = SQLBackupsThinControl
                                    GeneralControl.AdditonalContent.Visibility = Windows.Visibility.Visible
                                ElseIf IsSyncEndpointObject Then
                                    NewTab.Uid = PropTab.ToString & "|tablpjobgeneral"
                                Else
                                    If DirectCast(Me, DesktopJobItem).IsRestore Then
                                        NewTab.Uid = PropTab.ToString & "|tabrestorejobgeneral"
                                    Else
                                        NewTab.Uid = PropTab.ToString & "|tabjobgeneral"
                                    End If
                                End If
                            ElseIf FolderType = TreeObjectType.Root Then
                                If IsSqlProtectionObject Then
                                    NewTab.Uid = PropTab.ToString & "|tabsqlrootgeneral"
                                ElseIf IsSyncEndpointObject Then
                                    NewTab.Uid = PropTab.ToString & "|tablprootgeneral"
                                Else
                                    NewTab.Uid = PropTab.ToString & "|tabrootgeneral"
                                    Dim DesktopFolderGeneralControl As New DesktopFolderGeneralControl
                                    GeneralControl.AdditonalContent.Content = DesktopFolderGeneralControl
                                    GeneralControl.AdditonalContent.Visibility = Windows.Visibility.Visible
                                End If
                            End If
                            NewTab.Content = GeneralControl
                            ' The cast holds because Content was set to a GeneralControl just
                            ' above.
                            If FolderType = TreeObjectType.SystemFolder Then
                                DirectCast(NewTab.Content, GeneralControl).txtDescription.IsReadOnly = True
                            End If
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.Security
                            NewTab.Header = SPI_Msg(2956)
                            NewTab.Uid &= "tabSecurity"
                            If FolderType = TreeObjectType.Schedule Then
                                If DirectCast(Me, DesktopScheduleItem).IsMonitor Then
                                    If Not IsSqlProtectionObject Then
                                        If IsSyncEndpointObject Then
                                            NewTab.Uid = PropTab.ToString & "|tablpmonitorsecurity"
                                        Else
                                            NewTab.Uid = PropTab.ToString & "|tabmonitorsecurity"
                                        End If
                                    End If
                                ElseIf IsSqlProtectionObject Then
                                    NewTab.Uid = PropTab.ToString & "|tabsqlschedulesecurity"
                                ElseIf Not IsSyncEndpointObject Then
                                    NewTab.Uid = PropTab.ToString & "|tabschedulesecurity"
                                End If
                            ElseIf FolderType = TreeObjectType.Root Then
                                If IsSqlProtectionObject Then
                                    NewTab.Uid = PropTab.ToString & "|tabsqlrootsecurity"
                                ElseIf IsSyncEndpointObject Then
                                    NewTab.Uid = PropTab.ToString & "|tablprootsecurity"
                                Else
                                    NewTab.Uid = PropTab.ToString & "|tabrootsecurity"
                                End If
                            Else
                                If IsSqlProtectionObject Then
                                    NewTab.Uid = PropTab.ToString & "|tabsqljobsecurity"
                                ElseIf IsSyncEndpointObject Then
                                    NewTab.Uid = PropTab.ToString & "|tablpjobsecurity"
                                Else
                                    ' Only Job objects can reach this DirectCast safely. A
                                    ' Security tab on any other type that is not Schedule or Root,
                                    ' and is neither a SQL protection nor a sync endpoint object,
                                    ' throws InvalidCastException here. The outer Catch then
                                    ' returns the shorter list.
                                    If DirectCast(Me, DesktopJobItem).IsRestore Then
                                        NewTab.Uid = PropTab.ToString & "|tabrestorejobsecurity"
                                    Else
                                        NewTab.Uid = PropTab.ToString & "|tabjobsecurity"
                                    End If
                                End If
                            End If
                            NewTab.Content = New SecurityControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.SQLSource
                            Dim SourceContnent As New SQLSourceControl(False)
                            NewTab.Header = SPI_Msg(6085)
                            NewTab.Uid &= "tabSQLSource"
                            NewTab.Content = SourceContnent
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.SQLDestination
                            Dim DestinationContent As New SQLDestinationControl
                            NewTab.Header = SPI_Msg(6086)
                            NewTab.Uid &= "tabSQLDestination"
                            NewTab.Content = DestinationContent
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.ScheduleFrequency
                            NewTab.Header = "Scheduling"
                            If Not IsSqlProtectionObject Then
                                NewTab.Content = New ScheduleFrequencyControl
                                NewTab.Uid = PropTab.ToString & "|tabFrequency"
                            Else
                                NewTab.Content = New ScheduleFrequenciesControl
                                NewTab.Uid = PropTab.ToString & "|tabsqlFrequency"
                            End If
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.ScheduleOptions
                            NewTab.Header = SPI_Msg(2940)
                            NewTab.Uid &= "tabScheduleOptions"
                            NewTab.Content = New ScheduleOptionsControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.ScheduleLogging
                            NewTab.Header = SPI_Msg(2955)
                            NewTab.Uid &= "tablogging"
                            ' ScheduleLogging, ScheduleJobs and ScheduleScripts all require the
                            ' object to be a DesktopScheduleItem.
                            If DirectCast(Me, DesktopScheduleItem).IsMonitor Then
                                If IsSyncEndpointObject Then
                                    NewTab.Uid = PropTab.ToString & "|tablpmonitorlogging"
                                Else
                                    NewTab.Uid = PropTab.ToString & "|tabmonitorlogging"
                                End If
                            ElseIf IsSqlProtectionObject Then
                                NewTab.Uid = PropTab.ToString & "|tabsqllogging"
                            Else
                                NewTab.Uid = PropTab.ToString & "|tablogging"
                            End If
                            NewTab.Content = New LoggingControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.ScheduleJobs
                            NewTab.Header = SPI_Msg(5230)
                            If DirectCast(Me, DesktopScheduleItem).IsMonitor Then
                                NewTab.Uid = PropTab.ToString & "|tabmonitorjobs"
                            Else
                                NewTab.Uid = PropTab.ToString & "|tabschedulejobs"
                            End If
                            NewTab.Content = New ScheduleJobsControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.ScheduleScripts
                            NewTab.Header = SPI_Msg(2954)
                            NewTab.Uid &= "tabScripts"
                            If DirectCast(Me, DesktopScheduleItem).IsMonitor Then
                                If IsSyncEndpointObject Then
                                    NewTab.Uid = PropTab.ToString & "|tablpmonitorScripts"
                                Else
                                    NewTab.Uid = PropTab.ToString & "|tabmonitorScripts"
                                End If
                            ElseIf IsSqlProtectionObject Then
                                NewTab.Uid = PropTab.ToString & "|tabsqlScripts"
                            ElseIf IsSyncEndpointObject Then
                                NewTab.Uid = PropTab.ToString & "|tablpScripts"
                            Else
                                NewTab.Uid = PropTab.ToString & "|tabScripts"
                            End If
                            NewTab.Content = New ScheduleScriptsControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.SQLRestoreOptions
                            NewTab.Header = SPI_Msg(3052)
                            NewTab.Uid &= "tabrestoreoptions"
                            If FolderType = TreeObjectType.SqlRestore Then
                                NewTab.Uid = PropTab.ToString & "|tabsqlrestoreoptions"
                            End If
                            NewTab.Content = New SQLRestoreOptions
                            ' The tab starts collapsed and shows only while the bound
                            ' SqlWillRestore is True. Jobs bind it to DestSQLRootPath; other types
                            ' resolve it against the inherited DataContext.
                            Dim NewStyle As Style = New Style(GetType(Telerik.Windows.Controls.RadTabItem))
                            NewStyle.Setters.Add(New Setter(UIElement.VisibilityProperty, Visibility.Collapsed))
                            Dim trigger As DataTrigger = New DataTrigger
                            trigger.Binding = New Binding("SqlWillRestore")
                            trigger.Value = True
                            trigger.Setters.Add(New Setter(UIElement.VisibilityProperty, Visibility.Visible))
                            NewStyle.Triggers.Add(trigger)
                            NewTab.Style = NewStyle
                            If TypeOf (Me) Is DesktopJobItem Then
                                NewTab.DataContext = DirectCast(Me, DesktopJobItem).DestSQLRootPath
                            End If
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.SQLDatabase
                            NewTab.Header = SPI_Msg(6087)
                            NewTab.Uid &= "tabsqldatabase"
                            NewTab.Content = New SqlDatabaseControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.SQLServer
                            NewTab.Header = SPI_Msg(6088)
                            NewTab.Uid &= "tabsqlserver"
                            NewTab.Content = New SQLServerControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.RestoreFiles
                            NewTab.Header = SPI_Msg(6089)
                            NewTab.Uid &= "tabrestorefiles"
                            If FolderType = TreeObjectType.SqlRestore Then
                                NewTab.Uid = PropTab.ToString & "|tabsqlrestorefilemaps"
                            End If
                            NewTab.Content = New RestoreFilesControl
                            Dim NewStyle As Style = New Style(GetType(Telerik.Windows.Controls.RadTabItem))
                            NewStyle.Setters.Add(New Setter(UIElement.VisibilityProperty, Visibility.Collapsed))
                            Dim trigger As DataTrigger = New DataTrigger
                            trigger.Binding = New Binding("SqlWillRestore")
                            trigger.Value = True
                            trigger.Setters.Add(New Setter(UIElement.VisibilityProperty, Visibility.Visible))
                            NewStyle.Triggers.Add(trigger)
                            NewTab.Style = NewStyle
                            If TypeOf (Me) Is DesktopJobItem Then
                                NewTab.DataContext = DirectCast(Me, DesktopJobItem).DestSQLRootPath
                            End If
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.SQLBackupFiles
                            NewTab.Header = SPI_Msg(6090)
                            NewTab.Uid &= "tabsqlbackupfiles"
                            NewTab.Content = New SQLBackupFiles
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.SQLBackupOptions
                            NewTab.Header = SPI_Msg(6091)
                            NewTab.Uid &= "tabsqlbackupoptions"
                            NewTab.Content = New ScheduleSQLOptionsControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.JobRootPaths
                            If IsSyncEndpointObject Then
                                NewTab.Uid &= "tablpjobserverrootpaths"
                                NewTab.Header = SPI_Msg(6429)
                                NewTab.Content = New SyncEndpointServerRootPath
                                PropTabList.Add(NewTab)
                            Else
                                NewTab.Header = SPI_Msg(2970)
                                NewTab.Uid &= "tabjobrootpaths"
                                NewTab.Content = New JobRootPathsControl
                                PropTabList.Add(NewTab)
                            End If

                        Case UIPropertyTabs.SyncEndpointRootPaths
                            NewTab.Header = SPI_Msg(6093)
                            NewTab.Uid &= "tablpclientrootpaths"
                            NewTab.Content = New SyncEndpointRootPaths
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.JobOptions
                            NewTab.Header = SPI_Msg(2940)
                            NewTab.Uid &= "tabjoboptions"
                            If IsSyncEndpointObject Then
                                NewTab.Uid = PropTab.ToString & "|tablpjoboptions"
                            ElseIf IsSureSyncObject AndAlso
                                DirectCast(Me, DesktopJobItem).IsRestore Then
                                NewTab.Uid = PropTab.ToString & "|tabrestorejoboptions"
                            End If
                            NewTab.Content = New JobOptionsControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.JobPerformance
                            NewTab.Header = SPI_Msg(2966)
                            NewTab.Uid &= "tabjobperformance"
                            If IsSyncEndpointObject Then
                                NewTab.Uid = PropTab.ToString & "|tablpjobperformance"
                            ElseIf IsSureSyncObject AndAlso
                                DirectCast(Me, DesktopJobItem).IsRestore Then
                                NewTab.Uid = PropTab.ToString & "|tabrestorejobperformance"
                            End If
                            NewTab.Content = New JobPerformanceControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.JobRules
                            NewTab.Header = SPI_Msg(2967)
                            NewTab.Uid &= "tabjobrules"
                            If IsSyncEndpointObject Then
                                NewTab.Uid = PropTab.ToString & "|tablpjobrules"
                            ElseIf IsSureSyncObject AndAlso
                                DirectCast(Me, DesktopJobItem).IsRestore Then
                                NewTab.Uid = PropTab.ToString & "|tabrestorejobrules"
                            End If
                            NewTab.Content = New JobRulesControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.JobStatistics
                            NewTab.Header = SPI_Msg(2968)
                            NewTab.Uid &= "tabjobstatistics"
                            ' JobStatistics casts to DesktopJobItem for every kind of object,
                            ' including SQL protection and sync endpoint ones.
                            If DirectCast(Me, DesktopJobItem).IsRestore Then
                                NewTab.Uid = PropTab.ToString & "|tabrestorejobstatistics"
                            End If
                            NewTab.Content = New JobStatisticsControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.RuleAttributes
                            NewTab.Header = SPI_Msg(6655)
                            NewTab.Uid &= "tabruleattributes"
                            ' The rule tabs cast to DesktopRuleItem and read ParentJobItem, which
                            ' must be set for rules that are not sync endpoint objects.
                            If IsSyncEndpointObject Then
                                NewTab.Uid = PropTab.ToString & "|tablpruleattributes"
                            ElseIf IsSureSyncObject AndAlso
                                DirectCast(Me, DesktopRuleItem).ParentJobItem.IsRestore Then
                                NewTab.Uid = PropTab.ToString & "|tabrestoreruleattributes"
                            End If
                            NewTab.Content = New RuleAttributesControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.RuleFolderAttributes
                            NewTab.Header = SPI_Msg(6656)
                            NewTab.Uid &= "tabrulefolderattributes"
                            If IsSyncEndpointObject Then
                                NewTab.Uid = PropTab.ToString & "|tablprulefolderattributes"
                            ElseIf IsSureSyncObject AndAlso
                                DirectCast(Me, DesktopRuleItem).ParentJobItem.IsRestore Then
                                NewTab.Uid = PropTab.ToString & "|tabrestorerulefolderattributes"
                            End If
                            NewTab.Content = New RuleFolderAttributesControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.RuleCopySecurity
                            NewTab.Header = SPI_Msg(3025)
                            NewTab.Uid &= "tabrulecopysecurity"
                            If IsSyncEndpointObject Then
                                NewTab.Uid = PropTab.ToString & "|tablprulecopysecurity"
                            End If
                            NewTab.Content = New RuleCopySecurityControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.RuleDates
                            NewTab.Header = SPI_Msg(3024)
                            NewTab.Uid &= "tabruledates"
                            If IsSyncEndpointObject Then
                                NewTab.Uid = PropTab.ToString & "|tablpruledates"
                            ElseIf IsSureSyncObject AndAlso
                                DirectCast(Me, DesktopRuleItem).ParentJobItem.IsRestore Then
                                NewTab.Uid = PropTab.ToString & "|tabrestoreruledates"
                            End If
                            NewTab.Content = New RuleDatesControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.RuleFileMasks
                            NewTab.Header = SPI_Msg(3023)
                            NewTab.Uid &= "tabrulefilemasks"
                            If IsSyncEndpointObject Then
                                NewTab.Uid = PropTab.ToString & "|tablprulefilemasks"
                            ElseIf IsSureSyncObject Then
                                With DirectCast(Me, DesktopRuleItem).ParentJobItem
                                    If .IsRestore Then
                                        NewTab.Uid = PropTab.ToString & "|tabrestorerulefilemasks"
                                    End If
                                    ' This is checked after IsRestore, so a job with archive paths
                                    ' gets the archive id even when it is a restore.
                                    If .RootSet.HasArchivePaths = True Then
                                        NewTab.Uid = PropTab.ToString & "|tabarchiverulefilemasks"
                                    End If
                                End With
                            End If
                            NewTab.Content = New RuleFileMasksControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.RuleGeneral
                            NewTab.Header = SPI_Msg(2939)
                            NewTab.Uid &= "tabrulegeneral"
                            If IsSyncEndpointObject Then
                                NewTab.Uid = PropTab.ToString & "|tablprulegeneral"
                            ElseIf IsSureSyncObject AndAlso
                                DirectCast(Me, DesktopRuleItem).ParentJobItem.IsRestore Then
                                NewTab.Uid = PropTab.ToString & "|tabrestorerulegeneral"
                            End If
                            NewTab.Content = New RuleGeneralControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.RuleOpenFiles
                            NewTab.Header = SPI_Msg(3026)
                            NewTab.Uid &= "tabruleopenfile"
                            If IsSyncEndpointObject Then
                                NewTab.Uid = PropTab.ToString & "|tablpruleopenfile"
                            ElseIf IsSureSyncObject AndAlso
                                DirectCast(Me, DesktopRuleItem).ParentJobItem.IsRestore Then
                                NewTab.Uid = PropTab.ToString & "|tabrestoreruleopenfile"
                            End If
                            NewTab.Content = New RuleOpenFilesControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.RuleOptions
                            NewTab.Header = SPI_Msg(2940)
                            NewTab.Uid &= "tabruleoptions"
                            If IsSyncEndpointObject Then
                                NewTab.Uid = PropTab.ToString & "|tablpruleoptions"
                            ElseIf IsSureSyncObject AndAlso
                                DirectCast(Me, DesktopRuleItem).ParentJobItem.IsRestore Then
                                NewTab.Uid = PropTab.ToString & "|tabrestoreruleoptions"
                            End If
                            NewTab.Content = New RuleOptionsControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.RuleRestoreOptions
                            NewTab.Header = SPI_Msg(3052)
                            NewTab.Uid &= "tabrulerestoreoptions"
                            NewTab.Content = New RuleRestoreOptionsControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.RuleSource
                            NewTab.Header = SPI_Msg(6094)
                            NewTab.Uid &= "tabsourceroot"
                            If IsSyncEndpointObject Then
                                ' For sync endpoint rules, the source tab is visible only while
                                ' IsOneWay is True.
                                Dim NewStyle As Style = New Style(GetType(Telerik.Windows.Controls.RadTabItem))
                                NewStyle.Setters.Add(New Setter(UIElement.VisibilityProperty, Visibility.Collapsed))
                                Dim trigger As DataTrigger = New DataTrigger
                                trigger.Binding = New Binding("IsOneWay")
                                trigger.Value = True
                                trigger.Setters.Add(New Setter(UIElement.VisibilityProperty, Visibility.Visible))
                                NewStyle.Triggers.Add(trigger)
                                NewTab.Style = NewStyle
                                NewTab.Uid = PropTab.ToString & "|tablpsourceroot"
                            End If
                            NewTab.Content = New RuleSetSourceControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.RuleRoots
                            NewTab.Header = "Roots"
                            NewTab.Uid &= "tabruleRoots"
                            If IsSyncEndpointObject Then
                                NewTab.Uid = PropTab.ToString & "|tablpruleRoots"
                            ElseIf IsSureSyncObject Then
                                With DirectCast(Me, DesktopRuleItem).ParentJobItem
                                    If .IsRestore Then
                                        NewTab.Uid = PropTab.ToString & "|tabrestoreruleRoots"
                                    End If
                                    If .RootSet.HasArchivePaths = True Then
                                        NewTab.Uid = PropTab.ToString & "|tabarchiveruleRoots"
                                    End If
                                End With
                            End If
                            NewTab.Content = New RuleRootsControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.RuleArchive
                            NewTab.Header = SPI_Msg(1382)
                            NewTab.Uid &= "tabruleArchive"
                            NewTab.Content = New RuleArchive
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.MonitorIntervals
                            NewTab.Header = SPI_Msg(3065)
                            NewTab.Uid &= "tabmonitorintervals"
                            If IsSyncEndpointObject Then
                                NewTab.Uid = PropTab.ToString & "|tablpmonitorintervals"
                            End If
                            NewTab.Content = New MonitorIntervalsControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.MonitorOptions
                            NewTab.Header = SPI_Msg(2940)
                            NewTab.Uid &= "tabmonitoroptions"
                            If IsSyncEndpointObject Then
                                NewTab.Uid = PropTab.ToString & "|tablpmonitoroptions"
                            End If
                            NewTab.Content = New MonitorOptionsControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.ServerGeneral
                            NewTab.Header = SPI_Msg(2939)
                            NewTab.Uid &= "tabservergeneral"
                            NewTab.Content = New ServerGeneralControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.ServerOptions
                            NewTab.Header = "Options"
                            NewTab.Uid &= "tabserveroptions"
                            NewTab.Content = New ServerOptionsControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.ServerUsage
                            NewTab.Header = "Usage"
                            NewTab.Uid &= "tabserverusage"
                            NewTab.Content = New ServerUsageControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.ServerLogging
                            NewTab.Header = SPI_Msg(2955)
                            NewTab.Uid &= "tabserverlogging"
                            NewTab.Content = New ServerLoggingControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.ServerThrottling
                            NewTab.Header = SPI_Msg(6657)
                            NewTab.Uid &= "tabserverthrottling"
                            NewTab.Content = New ServerThrottleControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.ServerNewServer
                            NewTab.Header = "Computer Name"
                            NewTab.Uid &= "tabservernewserver"
                            NewTab.Content = New ServerNewServerControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.ListenGeneral
                            NewTab.Header = SPI_Msg(2939)
                            NewTab.Uid &= "tablistengeneral"
                            NewTab.Content = New ListenGeneralControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.ListenOptions
                            NewTab.Header = SPI_Msg(2940)
                            NewTab.Uid &= "tablistenoptions"
                            NewTab.Content = New ListenOptionsControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.ConnectionServers
                            NewTab.Header = "Server"
                            NewTab.Uid &= "tabconnectionservers"
                            NewTab.Content = New ConnectionServersControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.ConnectionThrottling
                            NewTab.Header = SPI_Msg(6657)
                            NewTab.Uid &= "tabconnectionthrottling"
                            NewTab.Content = New ConnectionThrottlingControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.AlertFilter
                            NewTab.Header = SPI_Msg(6654)
                            NewTab.Uid &= "alertfilter"
                            NewTab.Content = New AlertFilterControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.AlertFilterSelectDef
                            NewTab.Header = SPI_Msg(6659)
                            NewTab.Uid &= "alertprofile"
                            NewTab.Content = New AlertFilterSelectDefnControl
                            PropTabList.Add(NewTab)

                        ' Both members produce the same tab with the same Uid.
                        Case UIPropertyTabs.JobAlertFilters, UIPropertyTabs.ScheduleAlertFilters
                            NewTab.Header = SPI_Msg(6660)
                            NewTab.Uid &= "alertfilters"
                            NewTab.Content = New JobDefAlertDefnsControl
                            PropTabList.Add(NewTab)

                        Case UIPropertyTabs.SystemFolderGeneral
                            NewTab.Header = SPI_Msg(2939)
                            NewTab.Uid &= "systemfoldergeneral"
                            NewTab.Content = New SystemFolderGeneralControl
                            PropTabList.Add(NewTab)
                    End Select
                Next
            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            End Try
            Return PropTabList
        End Function
        '
        'NAME: IsSqlProtectionObject
        'DESC: Identifies if this object belongs to a SQL protection tree type object
        '
        Property IsSqlProtectionObject As Boolean
            Get
                Return _IsSqlProtectionObject
            End Get
            Set(value As Boolean)
                _IsSqlProtectionObject = value
            End Set
        End Property
        '
        'NAME: IsSyncEndpointObject
        'DESC: Identifies if this object belongs to a sync endpoint tree type object
        '
        Property IsSyncEndpointObject As Boolean
            Get
                Return _IsSyncEndpointObject
            End Get
            Set(value As Boolean)
                _IsSyncEndpointObject = value
            End Set
        End Property
        '
        'NAME: PathName
        'DESC: Returns the name of this node from the perspective of its parent object. This is the name of this object, or the
        'system folder name
        '
        Property PathName As String
            Get
                Return _PathName
            End Get
            Set(value As String)
                _PathName = value
            End Set
        End Property
        '
        'NAME: MustRaiseParentHasChanges
        'DESC: if True, then changes to the RaisePropertyVChanged call will be passed back to the parent as well
        '
        Protected Property MustRaiseParentHasChanges As Boolean
        '
        'NAME: BusyTaskMessage
        'DESC: sets and identifies what work task is currently being run
        '
        Property BusyTaskMessage As String
            Get
                Return m_BusyMessage
            End Get
            Set(ByVal value As String)
                m_BusyMessage = value
                ' Only non-empty messages are logged. Clearing the message still raises the change
                ' event.
                If cSPI.cMELRADEXLog.LogIsActive AndAlso
                        Len(m_BusyMessage) > 0 Then
                    cSPI.cMELRADEXLog.InsertMsg("BusyTaskMessage: " & m_BusyMessage, True, True)
                End If

                'Pass True as property changed values are not changed into the changed collection
                OnPropertyChanged("BusyTaskMessage", True)
                ' Forwarding assumes ParentFolder is set whenever MustRaiseParentHasChanges is
                ' True. Each parent forwards further only if its own flag is set.
                If MustRaiseParentHasChanges Then
                    ParentFolder.BusyTaskMessage = value
                End If
            End Set
        End Property

        Property BusyProgressMessage As String
            Get
                Return m_ProgressMessage
            End Get
            Set(ByVal value As String)
                m_ProgressMessage = value
                If cSPI.cMELRADEXLog.LogIsActive AndAlso
                        Len(m_ProgressMessage) > 0 Then
                    cSPI.cMELRADEXLog.InsertMsg("BusyProgressMessage: " & m_ProgressMessage, True, True)
                End If

                'Pass True as property changed values are not changed into the changed collection
                OnPropertyChanged("BusyProgressMessage", True)
                ' Same forwarding rule as BusyTaskMessage: ParentFolder must be set when
                ' MustRaiseParentHasChanges is True.
                If MustRaiseParentHasChanges Then
                    ParentFolder.BusyProgressMessage = value
                End If
            End Set
        End Property
        '
        'NAME: UIPropertyControls
        'DESC: Returns the collection of Property User Controls that can be used in this object based on the value PropertyTabs
        'property that was set by the developer of this object. This entry returns those UI controls that can be used by the 
        'code as needed, but then does not validate whether other entries have been added. Therefore, we can modify and iterate
        'control usage to better meet the base object design
        '
        'Reminder: Whenever we add a new property control, we must defined it on the UserInterface project in the TreeObject
        'folder as well
        '
        ReadOnly Property UIPropertyControls As List(Of UIPropertyTabs)
            Get
                Return m_UIPropertyControls
            End Get
        End Property
        '
        'NAME: Path
        'DESC: Returns the full Path to this object from the perspective of its parent object. This is the path of the parent
        'followed by the separator and the name of this object
        '
        ReadOnly Property Path() As String
            Get
                ' The path is built recursively up ParentFolder. The top of the chain is the
                ' object with no ParentFolder.
                If Not ParentFolder Is Nothing Then
                    ' Segments are joined with ChrW(1). Example: PathName "Jobs" under a parent
                    ' with Path "Root" gives "Root" & ChrW(1) & "Jobs". PathName is used, not
                    ' ObjectName, so a rename changes Path only when PathName is also updated.
                    Return ParentFolder.Path & ChrW(1) & PathName
                Else
                    Return PathName
                End If
            End Get
        End Property

        '
        'NAME: UpdatePropertyError
        'DESC: updates the error collection with the passed error for the passed property. No checking is done to ensure that the new value 
        'is the one reported back in this call
        '
        Protected Sub UpdatePropertyError(ByVal PropName As String, ByVal ErrMsg As String)
            Try
                ' Nothing and "" both clear the error. Each real change is queued in
                ' m_ChangedProperyErrors so RaisePropChngOnChangedPropertyErrors can later
                ' re-raise that property. An identical message is not queued again.
                If String.IsNullOrEmpty(ErrMsg) Then
                    '
                    'No error this time
                    '
                    If m_PropertiesWithErrors.ContainsKey(PropName) Then
                        'There was an error for this property. So remove the error entry and set up
                        'an update flag so that the UI updates the error images
                        m_PropertiesWithErrors.Remove(PropName)
                        m_ChangedProperyErrors.Add(PropName)
                    End If
                Else
                    If m_PropertiesWithErrors.ContainsKey(PropName) Then
                        If Not m_PropertiesWithErrors(PropName) = ErrMsg Then
                            m_PropertiesWithErrors(PropName) = ErrMsg
                            'This is a changed entry, so add it to the changed error list so that any property
                            'changed events take place correctly
                            m_ChangedProperyErrors.Add(PropName)
                        End If
                    Else
                        m_PropertiesWithErrors.Add(PropName, ErrMsg)
                        'New entry has an error, add the property to the changed property collection
                        m_ChangedProperyErrors.Add(PropName)
                    End If
                End If
            Catch ex As Exception
                Throw
            Finally
                'Update if errors are present
                If m_ChangedProperyErrors.Count <> 0 Then
                    ' HasErrors is raised for this object and every parent whenever the queue is
                    ' non-empty, including entries left over from earlier calls.
                    RaiseHasErrors()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' With OrderByName True, this assumes FolderObjects is already sorted by name,
        ''' case-insensitively. It inserts by a linear scan and does not re-sort.
        ''' </summary>
        Public Sub AddChildObject(ByVal Child As TreeObjectItem, Optional ByVal OrderByName As Boolean = True)
            Dim InsertPt As Integer

            Try
                If OrderByName Then
                    If FolderObjects.Count = 0 Then
                        If cSPI.cMELRADEXLog.LogIsActive Then
                            cSPI.cMELRADEXLog.InsertMsg(String.Format("Adding '{0}' to '{1}'.", Child.ObjectName, ObjectName), True, True)
                        End If
                        FolderObjects.Add(Child)
                    Else
                        InsertPt = 0
                        ' When no existing name sorts after the child, the For loop ends with
                        ' InsertPt equal to FolderObjects.Count, so the Insert below appends.
                        ' Example: with children "alpha" and "Delta", "beta" stops at 1, and
                        ' "zeta" ends with InsertPt 2. Equal names compare as 0, so a new child
                        ' goes after an existing one with the same name.
                        For InsertPt = 0 To FolderObjects.Count - 1 Step 1
                            If String.Compare(Child.ObjectName, FolderObjects(InsertPt).ObjectName, True) < 0 Then
                                Exit For
                            End If
                        Next
                        If cSPI.cMELRADEXLog.LogIsActive Then
                            cSPI.cMELRADEXLog.InsertMsg(String.Format("Inserting '{0}' into '{1}'.", Child.ObjectName, ObjectName), True, True)
                        End If
                        FolderObjects.Insert(InsertPt, Child)
                    End If
                Else
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg(String.Format("Adding '{0}' to '{1}'.", Child.ObjectName, ObjectName), True, True)
                    End If
                    FolderObjects.Add(Child)
                End If

            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            End Try
        End Sub
        Public Sub RemoveChildObject(ByRef Child As TreeObjectItem)
            Try
                ' Removing a child that is not in the list does nothing:
                ' ObservableCollection.Remove returns False.
                FolderObjects.Remove(Child)
            Catch ex As Exception
                Throw
            End Try
        End Sub
        '
        'NAME: RaisePropChngOnChangedPropertyErrors
        'DESC: for the current property errors collection, this raises the property changed event with the error names -
        'only if this use is chnaging the property errors based on setting specific address or configuration data. Error checking is currently
        'one property at a time
        '
        Public Overridable Sub RaisePropChngOnChangedPropertyErrors()
            Try
                ' Each name is raised untracked so WPF re-reads IDataErrorInfo.Item for it.
                ' OnPropertyChanged does not touch this list, so enumerating it here is allowed.
                ' The list is then emptied.
                For Each Propname As String In m_ChangedProperyErrors
                    OnPropertyChanged(Propname, True)
                Next
                m_ChangedProperyErrors.Clear()
            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            End Try
        End Sub

        Protected Sub CacheOriginalPropertyValue(ByVal PropName As String, ByVal RaiseChangeEvent As Boolean)
            Try
                ' Hashtable.Add throws on a duplicate key and the Catch swallows it, so the first
                ' cached value for a property wins. To cache a property again, clear
                ' m_OriginalHash first. Otherwise OnPropertyChanged compares later values against
                ' the old original.
                m_OriginalHash.Add(PropName, Me.GetType().GetProperty(PropName).GetValue(Me, Nothing))
                If RaiseChangeEvent Then
                    OnPropertyChanged(PropName, True)
                End If
            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            End Try
        End Sub
        '
        'NAME: InheritSecurityChanged
        'DESC: This is fired when the UI sets the value of SecurityIsInherited. This changes the object
        'so that its security object can be set from the parents security information or we can
        'revert it back to the security settings it has even though it is the same as its parents.
        '
        'The parameter is ByReference as the variable SecurityIsInherited will pass back 
        'True if the user cancels the change from True to False, so that the 
        'calling routine will know that the action was cancelled and it can revert the binding value used in the UI back to True, reflecting
        'its original current value as being unchanged and inherited
        '
        Private Sub InheritSecurityChanged(ByRef IsNowInherited As Boolean)
            Dim EnterExitId As Integer
            Dim JobId As Integer = 0
            Dim ScheduleId As Integer = 0

            Try
                EnterExitId = cSPI.MELRADEXEnter("TreeObjectItem.InheritSecurityChanged", CType(1, LandaRia.MELRADEXBase.EnterExitTraceLevels))
                ' The ids here come from FolderType; CancelUpdates uses the runtime type instead.
                If FolderType = TreeObjectType.Job Then
                    JobId = DirectCast(Me, DesktopJobItem).JobId
                ElseIf FolderType = TreeObjectType.Schedule Then
                    ScheduleId = DirectCast(Me, DesktopScheduleItem).ScheduleId
                End If
                If IsNowInherited Then
                    'If this object is now inherited, then remove the non inherited items that match the
                    'inherited security information from the database and add the inherited entries
                    '
                    Using DB As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                        ' Folder-level rows are those with this object's DesktopFolderId and
                        ' ScheduleId and RelationId both 0. They are read with AsNoTracking and
                        ' ordered by GroupName.
                        Dim InheritedSecCollection As List(Of SyncSQLDBLib.SecurityDefn) = WelreRix.EntityHelper.ExecuteLinqQuery(
                                Function() (From r In DB.SecurityDefns.AsNoTracking Where r.DesktopFolderId = DesktopFolderId AndAlso
                                                                 r.ScheduleId = 0 AndAlso r.RelationId = 0 Order By r.GroupName
                                                                    Select r).ToList, "InheritedSecurityItems")
                        ' ToList takes a snapshot, so items can be removed from m_SecurityItems
                        ' inside the loop below.
                        Dim NonInheritedSecurityItems As List(Of SecurityItem) = (From si In m_SecurityItems Where si.IsInherited = False).ToList


                        For Each NonInheritItem As SecurityItem In NonInheritedSecurityItems
                            ' Group names are compared case-insensitively. Only the object's own
                            ' entries whose group also has a folder-level row are dropped. Own
                            ' entries for other groups stay alongside the inherited ones.
                            If (From s In InheritedSecCollection Where s.GroupName.ToUpperInvariant = NonInheritItem.GroupName.ToUpperInvariant() Select True).FirstOrDefault Then
                                '
                                'Only care about the ones that match. Mark all removed because if we are saving this object, we must
                                'deleted the current security items. This is ok since we are setting it back to inherit on a save
                                m_DeletedSecurityItems.Add(NonInheritItem)
                                m_SecurityItems.Remove(NonInheritItem)
                            End If
                        Next
                        For Each InheritSecEntry As SyncSQLDBLib.SecurityDefn In InheritedSecCollection
                            Dim InheritedSecDefn = InheritSecEntry.Clone
                            Dim NewSecItem = New SecurityItem(InheritedSecDefn, Me, True)

                            m_SecurityItems.Add(NewSecItem)
                        Next
                        If m_SecurityItems.Count <> 0 Then
                            SelectedSecurityItem = (From si In m_SecurityItems Order By si.GroupName).First()
                        End If

                    End Using
                Else
                    'Ask the user whether to keep the current rights settings as this object's own settings (Yes),
                    'reload the rights settings stored in the database (No), or cancel the change (Cancel)
                    Dim ActionResult As MsgBoxResult = MsgBox(SPI_Msg(3110), MsgBoxStyle.YesNoCancel)
                    ' Yes keeps the current entries as this object's own. No reloads this object's
                    ' stored rows through LoadSecurity. Any other answer counts as Cancel: it sets
                    ' IsNowInherited back to True, so the SecurityIsInherited setter leaves the
                    ' field unchanged.
                    If ActionResult = MsgBoxResult.Yes Then
                        'Mark all inherited items as not inherited so that they get 
                        'saved as being part of this object's security

                        Dim TouchedItems As List(Of SecurityItem) = New List(Of SecurityItem)
                        ' Inherited items are collected first and swapped in two later passes,
                        ' because an ObservableCollection throws when it is changed inside its own
                        ' For Each. The copies are appended and the originals removed afterwards,
                        ' so these entries move to the end of the list.
                        Dim NonInheritedItems As List(Of SecurityItem) = New List(Of SecurityItem)
                        Dim NonInheritedCopy As SecurityItem
                        '
                        'First find all inherited items
                        '
                        For Each item As SecurityItem In m_SecurityItems
                            If item.IsInherited = True Then
                                NonInheritedCopy = item.Clone
                                TouchedItems.Add(NonInheritedCopy)
                                NonInheritedItems.Add(item)
                            End If
                        Next

                        '
                        'Then add their copies as NonInherited items
                        '
                        For Each item As SecurityItem In TouchedItems
                            m_SecurityItems.Add(item)
                        Next
                        '
                        'Lastly delete all the original items that we copied and added as new
                        '
                        For Each item As SecurityItem In NonInheritedItems
                            m_SecurityItems.Remove(item)
                        Next
                    ElseIf ActionResult = MsgBoxResult.No Then
                        'We want to reload the original settings. It will set the settings for the specific
                        'job or specific schedule if this has been saved on the server and it has changed.
                        LoadSecurity(False, JobId, ScheduleId)
                    Else
                        'The change was cancelled
                        IsNowInherited = True
                    End If

                    ' This runs after all three answers, including Cancel, so the selection and
                    ' HasChanges are refreshed either way.
                    If m_SecurityItems.Count <> 0 Then
                        SelectedSecurityItem = (From si In m_SecurityItems Order By si.GroupName).First()
                    End If
                End If

                'The object should know that its state has changed
                RaiseHasChanges()
            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            Finally
                cSPI.MELRADEXExit(EnterExitId)
            End Try
        End Sub
        Public Sub AddSecurityItem()
            Dim EnterExitId As Integer

            Try
                EnterExitId = cSPI.MELRADEXEnter("TreeObjectItem.AddSecurityItem", CType(1, LandaRia.MELRADEXBase.EnterExitTraceLevels))
                '
                'Pull up the group selection form so that the user picks the groups from the domain(s)
                '
                Dim ADHlpr As New ActiveDirectoryHelper
                Dim SelectGroupDialog As New SelectGroupsForm With {
                    .Owner = Application.Current.MainWindow,
                    .DataContext = ADHlpr
                }
                Dim Dialogresult = SelectGroupDialog.ShowDialog()
                Dialogresult = Not Dialogresult
                ' Only a False result from the dialog exits here, before anything is added.
                If (Dialogresult = True) Then
                    Exit Sub
                End If
                '
                'Add all selected groups to the security value
                '
                Dim DlgOptions = ADHlpr.SelectedGroups
                ' An empty or missing selection adds nothing but still reaches RaiseHasChanges
                ' below.
                If Not DlgOptions Is Nothing AndAlso DlgOptions.Count <> 0 Then
                    Dim DesktopId As Integer = 0
                    Dim SchedId As Integer = 0
                    Dim RelationId As Integer = 0
                    ' The new row's key triple matches the rows LoadSecurity reads for this
                    ' object. Any FolderType other than Root, Job and Schedule leaves all three
                    ' ids at 0.
                    If FolderType = TreeObjectType.Root Then
                        DesktopId = DesktopFolderId
                    ElseIf FolderType = TreeObjectType.Job Then
                        RelationId = DirectCast(Me, DesktopJobItem).JobId
                    ElseIf FolderType = TreeObjectType.Schedule Then
                        SchedId = DirectCast(Me, DesktopScheduleItem).ScheduleId
                    End If

                    Using DB As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                        For Each selectedADGroup As DirectoryEntryInfo In DlgOptions
                            Dim InParentSec As Boolean = False
                            ' For an inherited object, a group that already has a folder-level row
                            ' is skipped, since the object receives it from the folder.
                            If SecurityIsInherited Then
                                'Already in the parent security list, so leave it alone
                                InParentSec = WelreRix.EntityHelper.ExecuteLinqQuery(
                                   Function() (From r In DB.SecurityDefns.AsNoTracking Where (r.DesktopFolderId = DesktopFolderId) AndAlso
                                                     (r.ScheduleId = 0) AndAlso (r.RelationId = 0) AndAlso
                                                                            r.GroupName = selectedADGroup.NameWithDomain() Select True).FirstOrDefault, "InParentSec")
                            End If
                            'We also need to check if it is already not to be added or not
                            If Not (SecurityIsInherited And InParentSec) Then

                                'Add this entry to the group collection display window if not already found
                                Dim SecRow As SyncSQLDBLib.SecurityDefn =
                                                WelreRix.EntityHelper.ExecuteLinqQuery(
                                                Function() (From r In DB.SecurityDefns.AsNoTracking Where (r.DesktopFolderId = DesktopId) AndAlso
                                                        (r.ScheduleId = SchedId) AndAlso (r.RelationId = RelationId) AndAlso
                                                        r.GroupName = selectedADGroup.NameWithDomain() Select r).FirstOrDefault, "SecurityRow")
                                ' Root folders number their own security rows. Every other type
                                ' draws the id from ParentDesktopFolder, which must be set.
                                Dim NewId As Integer
                                If FolderType = TreeObjectType.Root Then
                                    NewId = DirectCast(Me, DesktopFolder).GetNextSecurityId()
                                Else
                                    NewId = ParentDesktopFolder.GetNextSecurityId()
                                End If

                                ' Only groups with no stored row for this object are added. The
                                ' check is made against the database rows.
                                If SecRow Is Nothing Then
                                    'We do not have a matching security entry for this object. Let's create a security UI object for this
                                    'and fill it out now.

                                    SecRow = New SyncSQLDBLib.SecurityDefn

                                    'Configure the object appropriately with the SecurityId, Permissions
                                    'and set flags correctly
                                    SecRow.DesktopFolderId = DesktopId
                                    SecRow.RelationId = RelationId
                                    SecRow.ScheduleId = SchedId
                                    SecRow.SecurityId = NewId
                                    SecRow.GroupName = selectedADGroup.NameWithDomain
                                    ' A new entry starts with Permissions and Flags both 0, so it
                                    ' grants nothing until it is edited.
                                    SecRow.Permissions = 0
                                    SecRow.Flags = 0
                                    ' AlterDate is stored in UTC.
                                    SecRow.AlterDate = Date.UtcNow
                                    SecRow.AlterUser = SPIStdBaseWLib.SPIBaseW.UserAndMachineNames
                                    ' A group without a SID is passed to EncryptSID as an empty
                                    ' string rather than Nothing.
                                    If selectedADGroup.SID Is Nothing Then
                                        selectedADGroup.SID = ""
                                    End If
                                    SecRow.SID = cObjSecurity.EncryptSID(selectedADGroup.SID, SecRow)
                                    Dim NewSecItem As SecurityItem = New SecurityItem(SecRow, Me, True)

                                    SecurityItems.Add(NewSecItem)
                                    SelectedSecurityItem = NewSecItem
                                    ' This clears any error recorded for SelectedSecurityItem,
                                    ' since the list now has a selection.
                                    UpdatePropertyError("SelectedSecurityItem", "")
                                End If
                            End If 'if not already configured in parent
                        Next 'Each DirectoryEntryInfo value selected from the list
                    End Using
                End If
                '
                'Anytime that we make a security addition, we must make sure that the the object is
                'checked for its HasChanged states
                '
                RaiseHasChanges()
            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            Finally
                cSPI.MELRADEXExit(EnterExitId)
            End Try
        End Sub
        '
        'NAME: ApplySecurityUpdates
        'DESC: Deletes the removed security entries and saves the changed or added entries, then sets the selected entry
        '
        Protected Sub ApplySecurityUpdates()
            Dim EnterExitId As Integer
            Dim SelectedUserSecurityItem As SecurityItem

            Try
                EnterExitId = cSPI.MELRADEXEnter("TreeObjectItem.ApplySecurityUpdates", CType(1, LandaRia.MELRADEXBase.EnterExitTraceLevels))

                ' Deletes run before updates. If DeleteSecurityDefn throws, the list is not
                ' cleared, the exception is rethrown, and the remaining entries stay queued.
                For Each SecItem As SecurityItem In m_DeletedSecurityItems
                    SecItem.DeleteSecurityDefn()
                Next
                m_DeletedSecurityItems.Clear()

                SelectedUserSecurityItem = Nothing
                ' The last changed entry becomes the selection.
                For Each secitem As SecurityItem In m_SecurityItems
                    If secitem.HasChanges Then
                        secitem.ApplyUpdates()
                        SelectedUserSecurityItem = secitem
                    End If
                Next
                '
                'Set the selected item or select the first item if there 
                'were no updated items at the time of the update
                '
                If Not SelectedUserSecurityItem Is Nothing Then
                    ' Falls back to the first entry, or to no selection when the list is empty.
                    SelectedSecurityItem = SelectedUserSecurityItem
                ElseIf m_SecurityItems.Count = 0 Then
                    SelectedSecurityItem = Nothing
                Else
                    SelectedSecurityItem = m_SecurityItems(0)
                End If

            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")
                Throw
            Finally
                cSPI.MELRADEXExit(EnterExitId)
            End Try
        End Sub
        ''' <summary>
        ''' This is the same deletion pass as in ApplySecurityUpdates, without saving changed
        ''' entries. Errors are reported and not rethrown.
        ''' </summary>
        Public Sub ApplySecurityDeletes()
            Dim EnterExitId As Integer

            Try
                ' The method name comes from reflection for the trace entry.
                EnterExitId = cSPI.MELRADEXEnter("TreeObjectItem." & System.Reflection.MethodBase.GetCurrentMethod().Name, CType(1, LandaRia.MELRADEXBase.EnterExitTraceLevels))

                For Each SecItem As SecurityItem In m_DeletedSecurityItems
                    SecItem.DeleteSecurityDefn()
                Next
                m_DeletedSecurityItems.Clear()

            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            Finally
                cSPI.MELRADEXExit(EnterExitId)
            End Try
        End Sub
        '
        'NAME:RaiseHasErrors
        'DESC: raises the has errors event for this object and all parents
        '
        Protected Sub RaiseHasErrors()

            Try
                ' Errors are raised on every ancestor regardless of MustRaiseParentHasChanges,
                ' unlike RaiseHasChanges.
                OnPropertyChanged("HasErrors", True)
                Dim ParentObj As TreeObjectItem = ParentFolder
                While ParentObj IsNot Nothing
                    ParentObj.OnPropertyChanged("HasErrors", True)
                    ParentObj = ParentObj.ParentFolder
                End While

            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            End Try
        End Sub
        '
        'NAME: RaiseHasChanges
        'DESC: raises that this object as well as any parent objects have changes that need to be saved
        '
        Protected Sub RaiseHasChanges()

            Try
                ' Parents are refreshed first, recursively while each has
                ' MustRaiseParentHasChanges set. CanUpdate is raised too, so bindings that depend
                ' on both are re-evaluated. Both branches raise the same two events for this
                ' object.
                If MustRaiseParentHasChanges AndAlso ParentFolder IsNot Nothing Then
                    'The UI does not see a change in has changed events that occur in child
                    'objects that the subclasses treat as changes that need to be saved
                    'of the parent objects. By raising a HasChanges on the parent objects as well,
                    'their has Changed property is updated as well
                    ParentFolder.RaiseHasChanges()
                    OnPropertyChanged("HasChanges", True)
                    OnPropertyChanged("CanUpdate", True)
                Else
                    OnPropertyChanged("HasChanges", True)
                    OnPropertyChanged("CanUpdate", True)
                End If

            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            End Try
        End Sub
        '
        'NAME: InsertFolderObject
        'DESC: This inserts a new object into the list, sorting it be object name. If this is a log receiver item, it doesn't need sorting
        '
        Protected Sub InsertFolderObject(ByVal NewObject As TreeObjectItem)
            Dim InsertPt As Integer

            Try
                ' Log receivers are appended in arrival order. Everything else goes before the
                ' first child whose name sorts after it, case-insensitively, so equal names go
                ' after existing ones. Example: with children "alpha" and "Delta", adding "beta"
                ' inserts at index 1, and adding "zeta" falls through to the Add below.
                If (FolderObjects.Count = 0) OrElse (NewObject.FolderType = TreeObjectType.LogReceiver) Then
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg(String.Format("Adding '{0}' to '{1}'.", NewObject.ObjectName, ObjectName), True, True)
                    End If
                    FolderObjects.Add(NewObject)
                Else
                    For SortIdx As Integer = 0 To FolderObjects.Count - 1 Step 1
                        If String.Compare(NewObject.ObjectName, FolderObjects(SortIdx).ObjectName, True) < 0 Then
                            InsertPt = SortIdx
                            If cSPI.cMELRADEXLog.LogIsActive Then
                                cSPI.cMELRADEXLog.InsertMsg(String.Format("Inserting '{0}' into '{1}'.", NewObject.ObjectName, ObjectName), True, True)
                            End If
                            FolderObjects.Insert(InsertPt, NewObject)
                            Exit Sub
                        End If
                    Next
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg(String.Format("Adding '{0}' to '{1}'.", NewObject.ObjectName, ObjectName), True, True)
                    End If
                    FolderObjects.Add(NewObject)
                End If
            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            End Try
        End Sub

        Public Sub MoveRenamedChildFolderObject(RenamedObject As TreeObjectItem)
            Try
                ' A single child is always in place. An empty list is handled by the IndexOf check
                ' below.
                If (FolderObjects.Count = 1) Then
                    Exit Sub
                End If
                Dim ChildIndex As Integer = FolderObjects.IndexOf(RenamedObject)
                If (ChildIndex = -1) Then
                    '
                    'Not in the list - cannot move
                    '
                    Exit Sub
                End If
                Dim LastIdx As Integer
                For I As Integer = 0 To FolderObjects.Count - 1 Step 1
                    If String.Compare(RenamedObject.ObjectName, FolderObjects(I).ObjectName, True) < 0 Then
                        ' I - 1 equal to ChildIndex means the item already sits just before the
                        ' first larger name.
                        If ((I - 1) = ChildIndex) Then
                            'Already there
                            Exit Sub
                        Else
                            ' Worked example: [a, b, d, q] with q renamed "c". The scan stops at I
                            ' = 2 ("d"), and ChildIndex 3 lies above it, so Move(3, 2) gives [a,
                            ' b, c, d]. Second example: [a, e, c, d, f] with e at index 1. The
                            ' scan stops at I = 4 ("f"), so Move(1, 3) gives [a, c, d, e, f].
                            If ((I - 1) < ChildIndex) Then
                                FolderObjects.Move(ChildIndex, I)
                            Else
                                FolderObjects.Move(ChildIndex, (I - 1))

                            End If
                            Exit Sub
                        End If
                    End If
                Next
                ' No larger name was found, so the item belongs at the end.
                LastIdx = FolderObjects.Count - 1
                If Not (ChildIndex = LastIdx) Then
                    FolderObjects.Move(ChildIndex, (FolderObjects.Count - 1))
                End If
            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            End Try

        End Sub
        '
        'Bindable visibility values based on whether this object is in wizard mode
        '
        Public ReadOnly Property VisiableWhenWizard As Visibility
            Get
                ' Nothing in this class raises change events for these two properties. They
                ' reflect m_AsWizard when the binding reads them.
                Dim VisVal As Visibility
                If m_AsWizard Then
                    VisVal = Visibility.Visible
                Else
                    VisVal = Visibility.Collapsed
                End If
                Return VisVal
            End Get
        End Property

        Public ReadOnly Property VisiableWhenNotWizard As Visibility
            Get
                Dim VisVal As Visibility
                If m_AsWizard Then
                    VisVal = Visibility.Collapsed
                Else
                    VisVal = Visibility.Visible
                End If
                Return VisVal
            End Get
        End Property
    End Class
End Namespace
