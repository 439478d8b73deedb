' Wraps one sync job, held as a RelationJob row, as a tree item for the desktop UI. It loads the
' row with its root paths, rules, alert definitions and last-run statistics, exposes them as
' bindable properties, and writes edits back. Both constructors load security, permissions, roots
' and rules, then call SetOriginalValues so later edits show up through the original and changed
' hashes. ApplyUpdates maps changed properties onto row columns and flag bits and saves them with
' root, rule, alert and security changes in one context, then DbUpdateCompleted sends an
' ObjectChange and resets tracking. RunWizard walks the tab list built by SetUIProperties,
' UpdateFolderItem reloads after outside change notices, and DeleteItem flags the row rather than
' removing it.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.Entity
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports Telerik.Windows.Controls
Imports ZendaTec
Imports ZendaTec.ObjectChange
Imports LandaRia.MELRADEXBase
Imports SPIStdBaseWLib
Imports ElvaVo
Imports ElvaVo.MFTEnums
Imports ElvaVo.MELRADEXEnums
Imports SyncCommonLib
Imports SyncSQLDBLib
Imports WelreRix.EntityHelper
Namespace SyncDesktop
''' <summary>
''' Each instance owns one RelationJob row in m_RelationJobRow, plus the RootPathSet, RuleSet and
''' alert definition items built around its id. Most fields below mirror a column or a flag bit of
''' that row and are refreshed from it by SetOriginalValues.
''' </summary>
Public Class DesktopJobItem
    Inherits TreeObjectItem
#Disable Warning BC42105, BC42106, BC42107, BC42309, BC40008 ' Functions without Return leave return value unset, ByRef param not Set, ByRef param not used later, XML Comments
    ''' <summary>
    ''' Rewritten by the existing-job constructor and by SetOriginalValues to include the job name,
    ''' so trace entries made through MELRADEXEnter name the job.
    ''' </summary>
    Private ModuleName As String = "DesktopJobItem"
    Private m_RelationJobRow As RelationJob = Nothing
    ''' <summary>
    ''' Always equal to the row's RelationId; for a new job CreateNewJob reserves it from the
    ''' control counter before any row is saved.
    ''' </summary>
    Private m_JobId As Integer
    Private m_RootSet As RootPathSet = Nothing
    Private m_RuleSet As RuleSet = Nothing
    ''' <summary>
    ''' Set from the constructor argument for a new job, then from flag bit 256 of the row each time
    ''' SetOriginalValues runs.
    ''' </summary>
    Private m_IsRestore As Boolean = False
    ''' <summary>
    ''' Stored in the row's Encryption column, and loaded from it only when the job is a SQL
    ''' protection object.
    ''' </summary>
    Private m_SQLBackupsToKeep As Integer = 0
    Private m_RetryFileCount As Integer = 0
    ''' <summary>
    ''' Only the time-of-day part matters: ApplyUpdates saves TimeOfDay.TotalSeconds, and
    ''' SetOriginalValues rebuilds it by adding the stored seconds to DBDateZero.
    ''' </summary>
    Private m_RetryFileWait As Date = DBDateZero
    ''' <summary>
    ''' -1 is the starting value for both limits; the MaxDeletesWarning check in ValidateProperty
    ''' only compares the two when both are zero or more.
    ''' </summary>
    Private m_MaxDeletesWarning As Integer = -1
    Private m_MaxDeletesCancel As Integer = -1
    Private m_FirstLevelFolders As Boolean = False
    Private m_CopyEvenIfStreams As Boolean = False
    Private m_FolderTruncatesAllowed As Boolean = False
    Private m_UseChangeJournals As Boolean = False
    Private m_UseCompression As Boolean = False
    Private m_SkipTemporaryFiles As Boolean = True
    Private m_SkipHiddenSystemFiles As Boolean = True
    Private m_DeltaLan As Boolean = False
    Private m_SaveMultiWayHistory As Boolean = True
    Private m_SelectedJobPriorityId As Integer = 0
    ''' <summary>
    ''' Busy values are copied from the row in SetOriginalValues; Status reports Running when either
    ''' the schedule id or the process id is nonzero.
    ''' </summary>
    Private m_BusyScheduleId As Integer = 0
    Private m_BusyExecId As Integer = 0
    Private m_BusyMachine As String = ""
    Private m_BusyAgentId As Integer = 0
    Private m_BusyProcessId As Integer = 0
    ''' <summary>
    ''' State of the nested rule wizard that RunWizard drives on its JobRules tab; DbUpdateCompleted
    ''' and a successful Finish clear both.
    ''' </summary>
    Private m_RuleWizardNav As WizardNavigation = Nothing
    Private m_NewRuleItem As DesktopRuleItem = Nothing
    Private m_BackedOutOfRuleWizard As Boolean = False
    ''' <summary>
    ''' Last-run values filled by SetLastRunStats, from the newest JobStatistics row or, failing
    ''' that, from the job row itself.
    ''' </summary>
    Private m_LastExecuted As Date = DBDateZero
    Private m_LastScheduleName As String = ""
    Private m_LastDuration As Double = 0
    Private m_LastNumScanned As Long = 0
    Private m_LastNumFiles As Long = 0
    Private m_LastBytesCopied As Long = 0
    Private m_LocalDeltaBytes As Long = 0
    Private m_CompletionTime As Date = DBDateZero
    Private m_LastAlterDate As Date = DBDateZero
    Private m_LastAlterUser As String = ""
    Private m_ParentJobDef As JobDefinitionItem = Nothing
    ''' <summary>
    ''' Set by ApplyUpdates when a scan-affecting option or a root changes; it makes ApplyUpdates
    ''' set flag bit 128 and clear queued scans and checkpoints, and DbUpdateCompleted clears it
    ''' only when a RuleSet exists.
    ''' </summary>
    Private m_ForceRescan As Boolean = False
    ''' <summary>
    ''' Adds the AskPreview flag to the next change notice that DbUpdateCompleted builds, which then
    ''' resets it.
    ''' </summary>
    Private m_AskForPreview As Boolean = False
    Private m_AlertDefns As New ObservableCollection(Of AlertDefnItem)
    ''' <summary>
    ''' Rebuilt by MoveToRoot with the DesktopScheduleItem entries it offers as move destinations.
    ''' </summary>
    Private m_AvailableRootsForMove As New ObservableCollection(Of TreeObjectItem)
    ''' <summary>
    ''' Creates a brand-new job. The order of steps matters because CreateNewJob copies
    ''' DesktopFolderId and the SQL and endpoint kinds into the new row, so those must be set first.
    ''' </summary>
    Public Sub New(ParentDesktopFolder As DesktopFolder, ParentFolder As TreeObjectItem, IsRestore As Boolean,
                   IsSqlObject As Boolean, IsSyncEndpointJob As Boolean, AsWizard As Boolean)
        ' Every MELRADEXEnter id is passed to MELRADEXExit in the Finally block, so the trace
        ' stays balanced even when an exception is thrown.
        Dim AELogId As Integer = cSPI.MELRADEXEnter(ModuleName & ".New (Create Job)")
        Try
            m_AsWizard = AsWizard
            Me.FolderType = TreeObjectItem.TreeObjectType.Job
            Me.ParentDesktopFolder = ParentDesktopFolder
            Me.ParentFolder = ParentFolder
            ' A job created under a job definition keeps that definition in m_ParentJobDef but
            ' takes the definition's own parent as its tree parent, and flags that the parent must
            ' be told of changes.
            If ParentFolder.FolderType = TreeObjectItem.TreeObjectType.JobDefinitions Then
                m_ParentJobDef = CType(ParentFolder, JobDefinitionItem)
                Me.ParentFolder = m_ParentJobDef.ParentFolder
                MustRaiseParentHasChanges = True
            End If
            m_DesktopFolderId = ParentDesktopFolder.DesktopFolderId
            m_IsRestore = IsRestore
            Me.IsSqlProtectionObject = IsSqlObject
            Me.IsSyncEndpointObject = IsSyncEndpointJob
            ' Reserves the job id and builds the default row; LoadSecurity and EffectiveRights
            ' below both need the id it sets.
            CreateNewJob(IsRestore)
            ' A new job always starts with inherited security; permissions are then worked out
            ' from flag bit 2048 of the preset row.
            LoadSecurity(True, m_JobId)
            Me.Permissions = cObjSecurity.EffectiveRights(DesktopFolderId, 0, m_RelationJobRow.RelationId, ((m_RelationJobRow.Flags And 2048) > 0),
                                                          CurUserSecurityGroups)
            ' Roots and rules are loaded for the new id before SetOriginalValues, so the default
            ' row values become the baseline that later edits are compared against.
            LoadRoots()


            LoadRules()
            ' IsNewItem True forces SecurityIsInherited to True and clears the change hashes, so a
            ' fresh job reports no edits until the user makes some.
            SetOriginalValues(True)
            ' Runs last because the tab list depends on m_AsWizard, IsRestore and the SQL or
            ' endpoint kind set above.
            SetUIProperties()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            ' Failures while creating a job are reported and rethrown to the caller, whereas the
            ' existing-job constructor only reports them.
            Throw
        Finally
            ' Raised in Finally so bound controls re-read CanUpdate even when construction failed
            ' part way.
            OnPropertyChanged("CanUpdate", True)
            cSPI.MELRADEXExit(AELogId)
        End Try
    End Sub
    ''' <summary>
    ''' Wraps a job row already in the database. The row is kept as-is in m_RelationJobRow and
    ''' becomes the source for every field through SetOriginalValues.
    ''' </summary>
    Public Sub New(ByRef row As SyncSQLDBLib.RelationJob, ParentDesktopFolder As DesktopFolder, ParentFolder As TreeObjectItem)
        ' Puts name and id into ModuleName before tracing starts, e.g.
        ' "DesktopJobItem[Nightly(42)]" for a job named Nightly with id 42.
        If row IsNot Nothing Then ModuleName = String.Format("DesktopJobItem[{0}({1})]", row.RelationName, row.RelationId)
        Dim AELogId As Integer = cSPI.MELRADEXEnter(ModuleName & ".New (Existing Job)")
        Try
            Me.FolderType = TreeObjectItem.TreeObjectType.Job
            Me.ParentDesktopFolder = ParentDesktopFolder
            Me.ParentFolder = ParentFolder
            If ParentFolder.FolderType = TreeObjectItem.TreeObjectType.JobDefinitions Then
                m_ParentJobDef = CType(ParentFolder, JobDefinitionItem)
                Me.ParentFolder = m_ParentJobDef.ParentFolder
                MustRaiseParentHasChanges = True
            End If
            m_DesktopFolderId = ParentDesktopFolder.DesktopFolderId
            m_RelationJobRow = row
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(m_RelationJobRow.ToString, True)
            ' Flag bit 16384 marks a SQL protection job, the same bit CreateNewJob adds for such
            ' jobs.
            Me.IsSqlProtectionObject = (row.Flags And 16384) <> 0
            Me.IsSyncEndpointObject = row.IsEndpointJob
            ' The tree path key is "R" followed by the id, so job 42 gets PathName "R42".
            Me.PathName = "R" & row.RelationId.ToString()
            m_JobId = row.RelationId
            LoadSecurity((m_RelationJobRow.Flags And 2048) <> 0, m_JobId)
            Me.Permissions = cObjSecurity.EffectiveRights(DesktopFolderId, 0, m_RelationJobRow.RelationId, ((m_RelationJobRow.Flags And 2048) > 0),
                                                          CurUserSecurityGroups)
            ' Without Read permission the constructor stops here: roots, rules and alerts are
            ' never loaded and m_RootSet stays Nothing, but Finally still raises CanUpdate.
            If (Me.Permissions And PermissionGrantedFlags.Read) = 0 Then Exit Sub
            ' Unlike the new-job constructor, original values are taken from the row before roots
            ' and rules are loaded.
            SetOriginalValues(False)
            LoadRoots()
            LoadRules()
            LoadAlertFilters()
            ' SetSQLRoots needs the RootPathSet that LoadRoots just created, so it must follow it.
            If Me.IsSqlProtectionObject Then
                m_RootSet.SetSQLRoots()
            End If

            SetUIProperties()
        Catch ex As Exception
            ' Load errors for an existing job are only reported, leaving a partly loaded item in
            ' the tree instead of failing the caller.
            g_WPFThemes.DebugNotify(ex)
        Finally
            OnPropertyChanged("CanUpdate", True)
            cSPI.MELRADEXExit(AELogId)
        End Try
    End Sub
    Public ReadOnly Property AvailableRootsForMove As ObservableCollection(Of TreeObjectItem)
        Get
            Return m_AvailableRootsForMove
        End Get
    End Property
    Public ReadOnly Property ParentJobDef As JobDefinitionItem
        Get
            Return m_ParentJobDef
        End Get
    End Property
    Public ReadOnly Property AlertDefns As ObservableCollection(Of AlertDefnItem)
        Get
            Return m_AlertDefns
        End Get
    End Property
#Region "Bindable Properties"
    Public ReadOnly Property JobId As Integer
        Get
            Return m_JobId
        End Get
    End Property
    Public ReadOnly Property IsRestore As Boolean
        Get
            Return m_IsRestore
        End Get
    End Property

    ''' <summary>
    ''' A job counts as running whenever the row showed a busy schedule or a busy process when
    ''' SetOriginalValues last ran; otherwise it is Idle.
    ''' </summary>
    Public ReadOnly Property Status As JobObjectStatus
        Get
            Dim ObjStatus As JobObjectStatus = JobObjectStatus.Idle
            If m_BusyScheduleId <> 0 OrElse m_BusyProcessId <> 0 Then ObjStatus = JobObjectStatus.Running
            Return ObjStatus
        End Get
    End Property
    Public ReadOnly Property RelationJobsRow As RelationJob
        Get
            Return m_RelationJobRow
        End Get
    End Property
    Public ReadOnly Property BusyExecId As Integer
        Get
            Return m_BusyExecId
        End Get
    End Property
    Public ReadOnly Property BusyAgentId As Integer
        Get
            Return m_BusyAgentId
        End Get
    End Property
    ''' <summary>
    ''' Read straight from the row, unlike the other busy values, which are snapshots taken by
    ''' SetOriginalValues.
    ''' </summary>
    Public ReadOnly Property BusyJobId As Guid
        Get
            Return m_RelationJobRow.BusyJobId
        End Get
    End Property
    Public ReadOnly Property BusyMachine As String
        Get
            Return m_BusyMachine
        End Get
    End Property

    ''' <summary>
    ''' Delegates to the RootPathSet, so it needs roots loaded; the wizard calls
    ''' CreateDefaultSQLRoots when it returns Nothing.
    ''' </summary>
    Public ReadOnly Property SourceSQLRootPath As RootPathItem
        Get
            Dim SrcSQLRootPath As RootPathItem
            SrcSQLRootPath = m_RootSet.SourceSQLRootPath
            Return SrcSQLRootPath
        End Get
    End Property
    Public ReadOnly Property DestSQLRootPath As RootPathItem
        Get
            Dim DstSQLRootPath As RootPathItem
            DstSQLRootPath = m_RootSet.DestSQLRootPath
            Return DstSQLRootPath
        End Get
    End Property

    Public ReadOnly Property RootSet As RootPathSet
        Get
            Return m_RootSet
        End Get
    End Property
    Public ReadOnly Property BusyScheduleId As Integer
        Get
            Return m_BusyScheduleId
        End Get

    End Property
    ''' <summary>
    ''' Only saved for SQL protection jobs in practice, because SetOriginalValues loads and caches
    ''' it only for them.
    ''' </summary>
    Public Property SQLBackupSetsToKeep As Integer
        Get
            Return m_SQLBackupsToKeep
        End Get
        Set(value As Integer)
            If value <> m_SQLBackupsToKeep Then
                m_SQLBackupsToKeep = value
                OnPropertyChanged("SQLBackupSetsToKeep")
            End If
        End Set
    End Property
    Public ReadOnly Property LastExecuted As Date
        Get
            Return m_LastExecuted
        End Get
    End Property
    ''' <summary>
    ''' DBDateZero is the "never run" marker and shows the text of message 1248; real times are
    ''' stored in UTC and shown as local short date and time ("g").
    ''' </summary>
    Public ReadOnly Property LastExecutedFormatted As String
        Get
            If m_LastExecuted = DBDateZero Then Return SPI_Msg(1248)
            Return LastExecuted.ToLocalTime.ToString("g")
        End Get
    End Property
    Public ReadOnly Property LastScheduleName As String
        Get
            Return m_LastScheduleName
        End Get
    End Property
    ''' <summary>
    ''' A zero duration, which SetLastRunStats also forces when the row has no completion date,
    ''' shows message 171 instead of a formatted time.
    ''' </summary>
    Public ReadOnly Property LastDurationFormatted As String
        Get
            If m_LastDuration = 0 Then Return SPI_Msg(171)
            Return cSPI.SPI_FormatDuration(m_LastDuration)
        End Get
    End Property
    Public ReadOnly Property LastNumScanned As Long
        Get
            Return m_LastNumScanned
        End Get
    End Property

    Public ReadOnly Property LastNumFiles As Long
        Get
            Return m_LastNumFiles
        End Get
    End Property
    Public ReadOnly Property LastByesCopied As Long
        Get
            Return m_LastBytesCopied
        End Get
    End Property
    Public ReadOnly Property LastBytesCopiedFormatted As String
        Get
            Return cSPI.MELRADEX_FormatByteCount(m_LastBytesCopied)
        End Get
    End Property

    ''' <summary>
    ''' Runs a fresh query on every read, joining Schedules to JobDefinitions for this job and
    ''' producing one line per schedule, e.g. "Monitor: Live" for a monitor-type schedule named Live
    ''' and "Schedule: Nightly" for any other type, ordered by type descending and then by name.
    ''' </summary>
    Public ReadOnly Property UsageItems As List(Of String)
        Get
            Dim LineList As New List(Of String)
            Using cContext As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                Dim SchedRows = (From s In cContext.Schedules
                                 Join jd In cContext.JobDefinitions On s.ScheduleId Equals jd.ScheduleId
                                 Where jd.RelationId = JobId
                                 Order By s.ScheduleType Descending, s.ScheduleName
                                 Select s.ScheduleType, s.ScheduleName).ToList
                For Each SchedRow In SchedRows
                    If SchedRow.ScheduleType = ScheduleType.Monitor Then
                        LineList.Add(String.Format("Monitor: {0}", SchedRow.ScheduleName))
                    Else
                        LineList.Add(String.Format("Schedule: {0}", SchedRow.ScheduleName))
                    End If
                Next
            End Using
            Return LineList
        End Get
    End Property

    Public ReadOnly Property LocalDeltaBytes As Long
        Get
            Return m_LocalDeltaBytes
        End Get
    End Property
    Public ReadOnly Property LocalDeltaBytesFormatted As String
        Get
            Return cSPI.MELRADEX_FormatByteCount(m_LocalDeltaBytes)
        End Get
    End Property
    Public ReadOnly Property CompletionTime As Date
        Get
            Return m_CompletionTime
        End Get
    End Property
    ''' <summary>
    ''' Falls back to LastExecuted when no completion time was recorded, and to message 5244 only
    ''' when neither date is set.
    ''' </summary>
    Public ReadOnly Property CompletionTimeFormatted As String
        Get
            If m_CompletionTime <= DBDateZero Then
                If m_LastExecuted > DBDateZero Then
                    Return m_LastExecuted.ToLocalTime.ToString("g")
                End If
                Return SPI_Msg(5244)
            End If
            Return m_CompletionTime.ToLocalTime.ToString("g")
        End Get
    End Property

#End Region

    ''' <summary>
    ''' AlterDate is written as Date.UtcNow by ApplyUpdates and CreateNewJob, so it is converted to
    ''' local time for display.
    ''' </summary>
    Public ReadOnly Property AlterDate As Date
        Get
            Return m_LastAlterDate.ToLocalTime()
        End Get
    End Property
    Public ReadOnly Property AlterUser As String
        Get
            Return m_LastAlterUser
        End Get
    End Property
    ''' <summary>
    ''' AndAlso binds tighter than OrElse, so the test is: base changes, or a loaded root set with
    ''' changes, or a loaded rule set with changes. Only when all of these are False are the alert
    ''' definitions checked, stopping at the first one that has changes.
    ''' </summary>
    Public Overrides ReadOnly Property HasChanges As Boolean
        Get
            Dim Result As Boolean = MyBase.HasChanges OrElse m_RootSet IsNot Nothing AndAlso m_RootSet.HasChanges _
                OrElse _
            m_RuleSet IsNot Nothing AndAlso m_RuleSet.HasChanges
            If Not Result Then
                For Each AlertDef As AlertDefnItem In m_AlertDefns
                    Result = AlertDef.HasChanges
                    If Result Then Exit For
                Next
            End If
            Return Result
        End Get
    End Property
    ''' <summary>
    ''' Alert definitions are not part of this check, only the base item, roots and rules.
    ''' </summary>
    Public Overrides ReadOnly Property HasErrors As Boolean
        Get
            Return MyBase.HasErrors OrElse m_RootSet IsNot Nothing AndAlso m_RootSet.HasErrors OrElse _
                m_RuleSet IsNot Nothing AndAlso m_RuleSet.HasErrors
        End Get
    End Property
    ''' <summary>
    ''' True if any FileHistories row for this job has bit 16 clear in Attributes; FirstOrDefault
    ''' returns False when there is no such row.
    ''' </summary>
    Public ReadOnly Property HasFileHistory As Boolean
        Get
            Using IxDB As SureSyncEntities = cSyncDBAccess.CreateDBContext
                Return ExecuteLinqQuery(Of Boolean)(Function() (From r In IxDB.FileHistories.AsNoTracking Where r.RelationId = JobId AndAlso (r.Attributes And 16) = 0 Select True).FirstOrDefault, _
                    "HasFileHistory")
            End Using
        End Get
    End Property
    ''' <summary>
    ''' Returns the shared JobPriorityListItems list; SelectedJobPriority looks entries up in it by
    ''' id.
    ''' </summary>
    Public ReadOnly Property JobPriorities As ObservableCollection(Of JobPriorityListItem)
        Get
            Return JobPriorityListItems
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing until a RuleSet exists, e.g. for a job opened without Read permission.
    ''' </summary>
    Public ReadOnly Property Rules As ObservableCollection(Of TreeObjectItem)
        Get
            Rules = Nothing
            If m_RuleSet IsNot Nothing Then Rules = m_RuleSet.Rules
        End Get
    End Property
    Public ReadOnly Property RuleSet As RuleSet
        Get
            Return m_RuleSet
        End Get
    End Property
    ''' <summary>
    ''' Each change is validated before PropertyChanged is raised; ApplyUpdates stores the value as
    ''' a Short, so values outside that range throw there.
    ''' </summary>
    Public Property RetryFileCount As Integer
        Get
            Return m_RetryFileCount
        End Get
        Set(value As Integer)
            If value <> m_RetryFileCount Then
                m_RetryFileCount = value
                ValidateProperty("RetryFileCount")
                OnPropertyChanged("RetryFileCount")
            End If
        End Set
    End Property
    Public Property RetryFileWait As Date
        Get
            Return m_RetryFileWait
        End Get
        Set(value As Date)
            If value <> m_RetryFileWait Then
                m_RetryFileWait = value
                OnPropertyChanged("RetryFileWait")
            End If
        End Set
    End Property
    ''' <summary>
    ''' ValidateProperty may reset the value to -1 right after it is set, when it exceeds a
    ''' non-negative MaxDeletesCancel.
    ''' </summary>
    Public Property MaxDeletesWarning As Integer
        Get
            Return m_MaxDeletesWarning
        End Get
        Set(value As Integer)
            If value <> m_MaxDeletesWarning Then
                m_MaxDeletesWarning = value
                ValidateProperty("MaxDeletesWarning")
                OnPropertyChanged("MaxDeletesWarning")
            End If
        End Set
    End Property
    Public Property MaxDeletesCancel As Integer
        Get
            Return m_MaxDeletesCancel
        End Get
        Set(value As Integer)
            If value <> m_MaxDeletesCancel Then
                m_MaxDeletesCancel = value
                OnPropertyChanged("MaxDeletesCancel")
            End If
        End Set
    End Property
    Public Property FirstLevelFolders As Boolean
        Get
            Return m_FirstLevelFolders
        End Get
        Set(value As Boolean)
            If value <> m_FirstLevelFolders Then
                m_FirstLevelFolders = value
                OnPropertyChanged("FirstLevelFolders")
            End If
        End Set
    End Property
    Public Property CopyEvenIfStreams As Boolean
        Get
            Return m_CopyEvenIfStreams
        End Get
        Set(value As Boolean)
            If value <> m_CopyEvenIfStreams Then
                m_CopyEvenIfStreams = value
                OnPropertyChanged("CopyEvenIfStreams")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Allowed is the inverse of flag bit 32768: SetOriginalValues reads a clear bit as True.
    ''' </summary>
    Public Property FolderTruncatesAllowed As Boolean
        Get
            Return m_FolderTruncatesAllowed
        End Get
        Set(value As Boolean)
            If value <> m_FolderTruncatesAllowed Then
                m_FolderTruncatesAllowed = value
                OnPropertyChanged("FolderTruncatesAllowed")
            End If
        End Set
    End Property
    ''' <summary>
    ''' ValidateProperty couples this option with SaveMultiWayHistory, so turning it off switches
    ''' history saving on.
    ''' </summary>
    Public Property UseChangeJournals As Boolean
        Get
            Return m_UseChangeJournals
        End Get
        Set(value As Boolean)
            If value <> m_UseChangeJournals Then
                m_UseChangeJournals = value
                ValidateProperty("UseChangeJournals")
                OnPropertyChanged("UseChangeJournals")
            End If
        End Set
    End Property
    Public Property UseCompression As Boolean
        Get
            Return m_UseCompression
        End Get
        Set(value As Boolean)
            If value <> m_UseCompression Then
                m_UseCompression = value
                OnPropertyChanged("UseCompression")
            End If
        End Set
    End Property
    Public Property SkipTemporaryFiles As Boolean
        Get
            Return m_SkipTemporaryFiles
        End Get
        Set(value As Boolean)
            If value <> m_SkipTemporaryFiles Then
                m_SkipTemporaryFiles = value
                OnPropertyChanged("SkipTemporaryFiles")
            End If
        End Set
    End Property
    Public Property SkipHiddenSystemFiles As Boolean
        Get
            Return m_SkipHiddenSystemFiles
        End Get
        Set(value As Boolean)
            If value <> m_SkipHiddenSystemFiles Then
                m_SkipHiddenSystemFiles = value
                OnPropertyChanged("SkipHiddenSystemFiles")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Lazily built once per item by joining TemporaryFileMasks with ", ", then cached.
    ''' </summary>
    Dim _TemporaryFileMaskList As String
    Public ReadOnly Property TemporaryFileMaskList As String
        Get
            If _TemporaryFileMaskList Is Nothing Then _TemporaryFileMaskList = String.Join(", ", MELRADEXEnums.TemporaryFileMasks)
            Return _TemporaryFileMaskList
        End Get
    End Property
    Public Property DeltaLan As Boolean
        Get
            Return m_DeltaLan
        End Get
        Set(value As Boolean)
            If value <> m_DeltaLan Then
                m_DeltaLan = value
                OnPropertyChanged("DeltaLan")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Turning this off makes ValidateProperty switch UseChangeJournals on, so at least one of the
    ''' two stays on.
    ''' </summary>
    Public Property SaveMultiWayHistory As Boolean
        Get
            Return m_SaveMultiWayHistory
        End Get
        Set(value As Boolean)
            If value <> m_SaveMultiWayHistory Then
                m_SaveMultiWayHistory = value
                ValidateProperty("SaveMultiWayHistory")
                OnPropertyChanged("SaveMultiWayHistory")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter searches JobPriorities for the stored id and returns Nothing when no entry
    ''' matches, e.g. while the id is still 0 and no priority has that id.
    ''' </summary>
    Public Property SelectedJobPriority As JobPriorityListItem

        Get
            SelectedJobPriority = Nothing
            Dim PrioritiesQuery = From p In JobPriorities Where p.PriorityId = m_SelectedJobPriorityId Select p
            SelectedJobPriority = PrioritiesQuery.FirstOrDefault
        End Get
        Set(value As JobPriorityListItem)
            ' Nothing is ignored and so is reselecting the same priority; otherwise the id is
            ' stored through SelectedJobPriorityId, the name ApplyUpdates watches.
            If value IsNot Nothing AndAlso value.PriorityId <> m_SelectedJobPriorityId Then
                SelectedJobPriorityId = value.PriorityId()
                OnPropertyChanged("SelectedJobPriority", True)
            End If
        End Set
    End Property
    Public Property SelectedJobPriorityId As Integer
        Set(value As Integer)
            If m_SelectedJobPriorityId <> value Then
                m_SelectedJobPriorityId = value
                OnPropertyChanged("SelectedJobPriorityId")
            End If
        End Set
        Get
            Return m_SelectedJobPriorityId
        End Get
    End Property

    ''' <summary>
    ''' Applies a change notice from elsewhere to this job and returns the tree item that was
    ''' affected. Rule notices go to the matching rule or cause a reload; other notices reload the
    ''' row from the database and rebuild roots, rules and alerts. It returns Nothing when nothing
    ''' was updated or on error.
    ''' </summary>
    Public Overrides Function UpdateFolderItem( _
        ObjectChange As ObjectChange) As TreeObjectItem

        Dim AENum As Integer, CurItem As TreeObjectItem = Nothing
        Try
            AENum = cSPI.MELRADEXEnter(ModuleName & ".UpdateFolderItem")
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(ObjectChange.ToString, True)
            ' Rule notices are matched by RuleNumber. Finding the rule clears the Add flag, so an
            ' add notice for a rule already present is handled as an update to it.
            If ObjectChange.PropertyType = PropertyPageTypes.JobRule Then
                Dim JobRule As DesktopRuleItem = Nothing, RuleObj As DesktopRuleItem = Nothing
                If m_RuleSet IsNot Nothing AndAlso m_RuleSet.Rules IsNot Nothing Then
                    For Each RuleObj In m_RuleSet.Rules
                        If RuleObj.RuleNumber = ObjectChange.RuleNumber Then
                            JobRule = RuleObj
                            ObjectChange.Flags = ObjectChange.Flags And Not ObjChangeFlags.Add
                            Exit For
                        End If
                    Next
                End If
                If ObjectChange.Flags And ObjChangeFlags.Add Then
                    LoadRules()
                    ' After a reload a new rule is taken by position, so rule number 3 maps to
                    ' FolderObjects(2).
                    CurItem = FolderObjects(ObjectChange.RuleNumber - 1)
                ElseIf ObjectChange.Flags And ObjChangeFlags.Remove Then
                    LoadRules()
                    CurItem = Me
                Else
                    If JobRule IsNot Nothing Then
                        CurItem = JobRule.UpdateFolderItem(ObjectChange)
                    ElseIf cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg(String.Format("Rule not found. FolderObjects.Count={0:n0}", FolderObjects.Count), True)
                    End If
                End If
                ' Rule notices never reach the job-row reload below.
                Exit Try
            ElseIf ObjectChange.PropertyType = PropertyPageTypes.SecurityDefn Then
                ' A security change can alter what rules the user may see, so rules are reloaded
                ' before the job row is refreshed.
                LoadRules()
            End If

            ' Non-SQL jobs always refresh; SQL protection jobs refresh only when the notice says
            ' roots or properties changed.
            If Not IsSqlProtectionObject OrElse (ObjectChange.Flags And ObjChangeFlags.RootChanged) <> 0 OrElse _
                         (ObjectChange.Flags And ObjChangeFlags.PropertiesChanged) <> 0 Then
                Using IxDB As SureSyncEntities = cSyncDBAccess.CreateDBContext
                    ' Rows with flag bit 524288, the bit DeleteItem sets, are skipped, so a notice
                    ' about a deleted job finds nothing and the method returns Nothing.
                    Dim JobRow = ExecuteLinqQuery(Of SyncSQLDBLib.RelationJob)(Function() (From r In IxDB.RelationJobs.AsNoTracking Where _
                                         r.RelationId = ObjectChange.RelationId AndAlso (r.Flags And 524288) = 0 _
                                         Select r).FirstOrDefault, "NewJobRow")
                    If JobRow Is Nothing Then Exit Try
                    m_RelationJobRow = JobRow
                End Using
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Updated m_RelationJobRow", True)
                ' Compared without regard to case, so "Backup" renamed to "BACKUP" does not count
                ' as a rename.
                Dim NameChanged As Boolean = String.Compare(m_RelationJobRow.RelationName, ObjectName, True) <> 0
                ' With RootOptionsChanged set, only the row and original values are refreshed; the
                ' parent move, permissions, roots, rules and alerts are left as they are.
                If (ObjectChange.Flags And ObjChangeFlags.RootOptionsChanged) = 0 Then
                    ' Re-sorting among siblings is skipped under a job definition parent and while
                    ' the wizard is still running.
                    If NameChanged AndAlso ParentFolder IsNot Nothing _
                        AndAlso ParentFolder.FolderType <> TreeObjectItem.TreeObjectType.JobDefinitions _
                        AndAlso Not m_AsWizard Then
                        ParentFolder.MoveRenamedChildFolderObject(Me)
                    End If

                    Me.Permissions = cObjSecurity.EffectiveRights(DesktopFolderId, 0, _
                         m_RelationJobRow.RelationId, (m_RelationJobRow.Flags And 2048) > 0, CurUserSecurityGroups)
                    LoadRoots()
                    LoadRules()
                    LoadAlertFilters()
                    If Me.IsSqlProtectionObject Then
                        m_RootSet.SetSQLRoots()
                    End If
                End If
                ' Passing True raises change events for every cached property, so bound controls
                ' show the reloaded values.
                SetOriginalValues(False, True)
                CurItem = Me
                OnPropertyChanged("Status", True)
                OnPropertyChanged("PropTypeImage", True)

            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)

        Finally
            OnPropertyChanged("CanUpdate", True)
            cSPI.MELRADEXExit(AENum)
        End Try
        Return CurItem
    End Function
    ''' <summary>
    ''' Recomputes rights only for jobs whose flag bit 2048 shows inherited security, and reloads
    ''' rules only when the rights actually changed; ExternalUpdate is not used.
    ''' </summary>
    Public Sub UpdateInheritedPermissions(ExternalUpdate As Boolean)
        Dim AENum As Integer
        Try
            AENum = cSPI.MELRADEXEnter(ModuleName & ".UpdateInheritedPermissions")
            If (m_RelationJobRow.Flags And 2048) > 0 Then
                Dim NewPermissions = cObjSecurity.EffectiveRights(DesktopFolderId, 0, _
                     m_RelationJobRow.RelationId, (m_RelationJobRow.Flags And 2048) > 0, CurUserSecurityGroups)
                If NewPermissions <> Me.Permissions Then
                    Me.Permissions = NewPermissions
                    LoadRules()

                End If
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(AENum)
        End Try
    End Sub
    ''' <summary>
    ''' Saves pending edits. It validates everything, copies each changed property onto the row,
    ''' adds or attaches the row, applies root, rule, alert and security changes on the same
    ''' context, and saves once. Afterwards it queues a validation request and forces a rescan where
    ''' needed, then lets the parent re-sort a renamed job. A context passed in is left open for the
    ''' caller.
    ''' </summary>
    Public Overrides Sub ApplyUpdates(Optional ByVal PassedContext As SureSyncEntities = Nothing)
        Dim AENum As Integer
        Dim cContext As SureSyncEntities = PassedContext
        Try
            AENum = cSPI.MELRADEXEnter(ModuleName & ".ApplyUpdates")
            If IsDeleted Then Exit Try
            ' UIPropertyTabs.None means every check in ValidateInput runs, not just one tab's
            ' checks.
            ValidateInput(UIPropertyTabs.None)
            ' Any validation error stops the save before the row is touched; errors are shown and
            ' change notices are raised so the fields display them.
            If m_PropertiesWithErrors.Count <> 0 Then
                Dim ErrorDetail As New StringBuilder(SPI_Msg(5919) & vbCrLf, 1024)
                ErrorDetail.AppendFormat("{0}{1}", Me.Error, vbCrLf)
                g_WPFThemes.DisplayAlert(ErrorDetail.ToString())
                RaisePropChngOnChangedPropertyErrors()
                m_RootSet.RaisePropChngOnChangedPropertyErrors()
                Exit Try
            End If
            ' A context is created only when none was passed in; Finally disposes only that one.
            If cContext Is Nothing Then cContext = cSyncDBAccess.CreateDBContext
            Dim ChangesMade As Boolean = False

            Dim ValidateRelationJobs As Boolean = False
            Dim JobNameChanged As Boolean = False
            ' Each key in m_ChangedHash names one edited property and is mapped onto its column or
            ' flag bit; ChangesMade is set for every key, including names with no case below.
            For Each PropName As String In m_ChangedHash.Keys.Cast(Of String)()
                Select Case PropName
                    Case "ObjectName"
                        m_RelationJobRow.RelationName = ObjectName.Trim
                        JobNameChanged = True
                    Case "ObjectDescription"
                        m_RelationJobRow.RelationDesc = ObjectDescription.Trim
                    Case "DesktopFolderId"
                        m_RelationJobRow.DesktopFolderId = DesktopFolderId
                    Case "SecurityIsInherited"
                        If SecurityIsInherited Then
                            m_RelationJobRow.Flags = m_RelationJobRow.Flags Or 2048
                        Else
                            m_RelationJobRow.Flags = m_RelationJobRow.Flags And Not 2048
                        End If
                    Case "SQLBackupSetsToKeep"
                        ' The backup-set count is kept in the row's Encryption column, which
                        ' SetOriginalValues reads back for SQL protection jobs.
                        m_RelationJobRow.Encryption = m_SQLBackupsToKeep
                    Case "RetryFileCount"
                        m_RelationJobRow.RetryFileCount = CShort(m_RetryFileCount)
                    Case "RetryFileWait"
                        ' Stored as seconds of the time of day, so a wait shown as 00:01:30 is
                        ' saved as 90.
                        m_RelationJobRow.RetryFileWait = RetryFileWait.TimeOfDay.TotalSeconds
                    Case "MaxDeletesWarning"
                        m_RelationJobRow.MaxDeletesWarning = MaxDeletesWarning
                    Case "MaxDeletesCancel"
                        m_RelationJobRow.MaxDeletesCancel = MaxDeletesCancel
                    Case "FirstLevelFolders"
                        If Not FirstLevelFolders Then
                            m_RelationJobRow.Flags = m_RelationJobRow.Flags And Not 16
                        Else
                            m_RelationJobRow.Flags = m_RelationJobRow.Flags Or 16
                        End If
                    Case "CopyEvenIfStreams"
                        If Not CopyEvenIfStreams Then
                            m_RelationJobRow.Flags = m_RelationJobRow.Flags And Not 64
                        Else
                            m_RelationJobRow.Flags = m_RelationJobRow.Flags Or 64
                        End If
                    Case "NoFolderTruncate"
                        If Not FolderTruncatesAllowed Then
                            m_RelationJobRow.Flags = m_RelationJobRow.Flags And Not 32768
                        Else
                            m_RelationJobRow.Flags = m_RelationJobRow.Flags Or 32768
                        End If
                    Case "UseChangeJournals"
                        If Not UseChangeJournals Then
                            m_RelationJobRow.Flags = m_RelationJobRow.Flags And Not 4096
                        Else
                            m_RelationJobRow.Flags = m_RelationJobRow.Flags Or 4096
                        End If

                        ' Changing journal use or history saving (below) queues a DeleteJobRequest
                        ' after the save and forces a rescan.
                        ValidateRelationJobs = True
                        m_ForceRescan = True
                    Case "UseCompression"
                        If m_UseCompression Then
                            ' Any nonzero value reads back as compression on; 5 is what is written
                            ' when it is enabled.
                            m_RelationJobRow.Compression = 5
                        Else
                            m_RelationJobRow.Compression = 0
                        End If
                    Case "SkipTemporaryFiles"
                        If m_SkipTemporaryFiles Then
                            m_RelationJobRow.Flags = m_RelationJobRow.Flags Or 131072
                        Else
                            m_RelationJobRow.Flags = m_RelationJobRow.Flags And Not 131072
                        End If
                        m_ForceRescan = True
                    Case "SkipHiddenSystemFiles"
                        If m_SkipHiddenSystemFiles Then
                            m_RelationJobRow.Flags = m_RelationJobRow.Flags Or 262144
                        Else
                            m_RelationJobRow.Flags = m_RelationJobRow.Flags And Not 262144
                        End If
                        m_ForceRescan = True
                    Case "SaveMultiWayHistory"
                        If SaveMultiWayHistory Then
                            m_RelationJobRow.Flags = m_RelationJobRow.Flags Or 8192
                        Else
                            m_RelationJobRow.Flags = m_RelationJobRow.Flags And Not 8192
                        End If
                        ValidateRelationJobs = True
                        m_ForceRescan = True
                    Case "DeltaLan"
                        If Not DeltaLan Then
                            m_RelationJobRow.Flags = m_RelationJobRow.Flags And Not 512
                        Else
                            m_RelationJobRow.Flags = m_RelationJobRow.Flags Or 512
                        End If
                    Case "SelectedJobPriorityId"
                        m_RelationJobRow.PriorityId = m_SelectedJobPriorityId
                    ' Matches SetOriginalValues: allowing truncates clears bit 32768 and
                    ' disallowing sets it.
                    Case "FolderTruncatesAllowed"
                        If m_FolderTruncatesAllowed Then
                            m_RelationJobRow.Flags = m_RelationJobRow.Flags And Not 32768
                        Else
                            m_RelationJobRow.Flags = m_RelationJobRow.Flags Or 32768
                        End If
                End Select
                ChangesMade = True
            Next
            ' A wizard-created row is added as new; an existing row is attached and marked
            ' Modified, so all its columns are written and its alter stamp is refreshed even when
            ' only roots, rules or alerts changed.
            If AsWizard Then
                cContext.RelationJobs.Add(m_RelationJobRow)
                m_RelationJobRow.AlterDate = Date.UtcNow
                m_RelationJobRow.AlterUser = UserAndMachineNames
                ChangesMade = True
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Adding: " & m_RelationJobRow.ToString, True)
            ElseIf HasChanges Then
                cContext.RelationJobs.Attach(m_RelationJobRow)
                cContext.Entry(m_RelationJobRow).State = EntityState.Modified
                m_RelationJobRow.AlterDate = Date.UtcNow
                m_RelationJobRow.AlterUser = UserAndMachineNames
                ChangesMade = True
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Updating: " & m_RelationJobRow.ToString, True)
            End If
            ' The local alter stamp follows the row even when nothing was saved.
            m_LastAlterDate = m_RelationJobRow.AlterDate
            m_LastAlterUser = m_RelationJobRow.AlterUser
            ' Roots are applied before rules, and a root error stops the save before rules or
            ' SaveChanges run, since HasErrors includes the root set.
            If m_RootSet.HasChanges Then
                m_RootSet.ApplyUpdates(cContext)
                If HasErrors Then Exit Try
                ChangesMade = True
                m_ForceRescan = m_ForceRescan OrElse m_RootSet.NeedReScan
                ' Any forced rescan also asks for a preview in the next change notice.
                m_AskForPreview = m_AskForPreview OrElse m_ForceRescan
            End If
            If m_RuleSet IsNot Nothing AndAlso m_RuleSet.HasChanges Then
                m_RuleSet.ApplyUpdates(cContext)
                If HasErrors Then Exit Try
                m_AskForPreview = True
                ChangesMade = True
            End If
            For Each AlertDef As AlertDefnItem In m_AlertDefns
                If AlertDef.HasChanges Then
                    AlertDef.ApplyUpdates(cContext)
                    ChangesMade = True
                End If
            Next
            If SecurityHasChanges Then
                ApplySecurityUpdates()
                ChangesMade = True
            End If
            ' One SaveChanges commits the row and every child change made above; DbUpdateCompleted
            ' then sends Add for a wizard job and Update otherwise.
            If ChangesMade Then
                cSyncDBAccess.SaveChanges(cContext)
                Dim UpdateDone As TreeObjectItem.UpdateType = UpdateType.Update
                If AsWizard Then UpdateDone = UpdateType.Add
                DbUpdateCompleted(UpdateDone)
            End If

            If ValidateRelationJobs Then
                ' Queued with both delete options False and an empty root path id for this job,
                ' after the save so it sees the new flags.
                Dim DelJobRequest As New DeleteJobRequest With {.DeleteJob = False, .DeleteRootPath = False, _
                                                                .RelationId = m_JobId, .RootPathId = Guid.Empty}
                cSyncDBAccess.QueueDeleteJobRequest(DelJobRequest)

            End If

            If m_ForceRescan Then
                ' These statements run after SaveChanges; they write the row's flags with bit 128
                ' set, drop queued scans for the job and delete the checkpoints of all its root
                ' paths.
                m_RelationJobRow.Flags = m_RelationJobRow.Flags Or 128
                cSyncDBAccess.ExecuteSqlCommand(cContext, "Update RelationJobs Set Flags=@P0 Where RelationId=@P1 ", m_RelationJobRow.Flags, m_JobId)
                cSyncDBAccess.ExecuteSqlCommand(cContext, "Delete QueuedScans Where RelationId=@P0 ", m_JobId)
                cSyncDBAccess.ExecuteSqlCommand(cContext, "Delete ck From RootCheckpoints as ck inner join RootPaths as rp on rp.RootPathId = ck.RootPathId Where rp.RelationId=@P0 ", m_JobId)

            End If
            RaiseHasChanges()
            ' A renamed job is re-sorted by its parent except when that parent is a schedule.
            If JobNameChanged AndAlso ParentFolder.FolderType <> TreeObjectItem.TreeObjectType.Schedule Then
                ParentFolder.MoveRenamedChildFolderObject(Me)
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            If PassedContext Is Nothing AndAlso cContext IsNot Nothing Then cContext.Dispose()
            cSPI.MELRADEXExit(AENum)
        End Try
    End Sub
    ''' <summary>
    ''' Finishes a save or delete. A delete sends a Remove notice and starts background deletes; an
    ''' update may flag the parent monitor schedule, builds UpdateObjectChange from the state before
    ''' child tracking is reset, and sends it unless the job is still in its wizard. It then resets
    ''' root, rule and security tracking and takes new original values.
    ''' </summary>
    Public Overrides Sub DbUpdateCompleted(UpdatePerformed As UpdateType, Optional SkipObjectChanges As Boolean = False)
        Try

            If UpdatePerformed = UpdateType.Delete Then
                Dim ObjectChange As New ObjectChange With {.Flags = ObjChangeFlags.Remove, _
                                                           .FolderId = DesktopFolderId}
                If IsRestore Then
                    ObjectChange.PropertyType = PropertyPageTypes.RestoreJobObject
                Else
                    ObjectChange.PropertyType = PropertyPageTypes.Job
                End If
                ObjectChange.RelationId = JobId
                ' Only items where IsSureSyncObject is True update the parent desktop folder
                ' directly; the change record is sent either way.
                If IsSureSyncObject Then ParentDesktopFolder.UpdateFolderItem(ObjectChange)
                SendChangeRec(ObjectChange, ObjectName)
                cSyncDBAccess.StartBackgroundDeletes()
            Else
                If m_ParentJobDef IsNot Nothing Then
                    Using IxDB As SureSyncEntities = cSyncDBAccess.CreateDBContext
                        Dim SchedRow = ExecuteLinqQuery(Of Schedule)(Function() ( _
                            From r In IxDB.Schedules Where _
                             r.ScheduleId = m_ParentJobDef.ScheduleId Select r).FirstOrDefault, "SchedulesRow")
                        ' When the parent schedule is a monitor with bit 8192 set, the roots
                        ' changed and bit 524288 is not yet set, that bit is added to the schedule
                        ' row. The row is queried with tracking, so SaveChanges writes it.
                        If SchedRow IsNot Nothing AndAlso SchedRow.ScheduleType = MELRADEXEnums.ScheduleType.Monitor _
                            AndAlso (SchedRow.Flags And 8192) <> 0 _
                            AndAlso Me.m_RootSet.HasChanges _
                            AndAlso (SchedRow.Flags And 524288) = 0 Then
                            SchedRow.Flags = SchedRow.Flags Or 524288
                            cSyncDBAccess.SaveChanges(IxDB)
                        End If
                    End Using
                End If

                UpdateObjectChange = New ObjectChange
                With UpdateObjectChange
                    .Flags = ObjChangeFlags.None
                    If AsWizard Then .Flags = .Flags Or ObjChangeFlags.Add
                    If SecurityHasChanges Then .Flags = .Flags Or ObjChangeFlags.SecurityChanged
                    ' Must be read before m_RootSet.DbUpdateCompleted below resets root tracking,
                    ' or ContainerChanged would never be set.
                    If m_RootSet.HasChanges Then .Flags = .Flags Or ObjChangeFlags.ContainerChanged
                    If m_AskForPreview And IsSureSyncObject Then
                        .Flags = .Flags Or ObjChangeFlags.AskPreview
                        m_AskForPreview = False
                    End If
                    If m_RuleSet IsNot Nothing Then
                        ' A rule reorder or a forced rescan marks rules as changed; the rescan
                        ' request is cleared only here, so without a RuleSet it remains set.
                        If m_RuleSet.RulesResequenced OrElse m_ForceRescan Then
                            .Flags = .Flags Or ObjChangeFlags.RulesChanged
                            m_ForceRescan = False
                        End If
                    End If

                    .FolderId = DesktopFolderId
                    .RelationId = JobId
                    If IsRestore Then
                        .Flags = .Flags Or ObjChangeFlags.IsRestore
                        .PropertyType = PropertyPageTypes.RestoreJobObject
                    Else
                        .PropertyType = PropertyPageTypes.Job
                    End If
                    ' ChangeText is "flags|machine|description" with any "|" in the machine name
                    ' or description turned into ";", so the three fields stay apart; a
                    ' description "a|b" is sent as "a;b".
                    .ChangeText = String.Format("{0}|{1}|{2}", m_RelationJobRow.Flags, _
                        MachineName.LocalMachine.ComputerNameUpper.Replace("|"c, ";"c), m_ObjectDescription.Replace("|"c, ";"c))
                End With

                ' A job still in its wizard neither raises the internal change event nor sends a
                ' change record here.
                If Not AsWizard Then
                    ParentDesktopFoldersSet.RaiseInternalObjChanged(New DesktopFoldersSet.InteralObjectChangedArgs(UpdateObjectChange, True, ParentFolder))
                    SendChangeRec(UpdateObjectChange, ObjectName)
                End If
            End If
            If Not IsDeleted Then
                ' Child tracking is reset only for parts that had changes; for a deleted job the
                ' child sets are dropped.
                If m_RootSet.HasChanges Then m_RootSet.DbUpdateCompleted(UpdatePerformed)
                If m_RuleSet IsNot Nothing AndAlso _
                    (m_RuleSet.HasChanges OrElse m_RuleSet.RulesResequenced) Then
                    m_RuleSet.DbUpdateCompleted(UpdatePerformed, True)
                End If
            Else
                m_RootSet = Nothing
                m_RuleSet = Nothing
            End If
            m_DeletedSecurityItems.Clear()

            ' A new baseline is taken from the saved row so HasChanges returns False again; wizard
            ' rule state and the wizard page index are cleared.
            If Not IsDeleted Then SetOriginalValues(False)
            m_RuleWizardNav = Nothing
            m_NewRuleItem = Nothing
            WizPropertyIdx = -1
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        End Try

    End Sub
    ''' <summary>
    ''' Deletes the job after checks and confirmation. Job definitions, previews, alerts, own
    ''' security entries and queued scans are removed, while root paths and the job row are only
    ''' flagged, so queries that skip bit 524288 stop seeing the job. Returns True only when the
    ''' delete ran.
    ''' </summary>
    Public Overrides Function DeleteItem( _
                                         Optional ByVal ForceDelete As Boolean = False, _
                                         Optional ByVal PassedContext As SureSyncEntities = Nothing _
                                            ) As Boolean
        Dim Result As Boolean = False

        Dim AELogId As Integer
        Try
            AELogId = cSPI.MELRADEXEnter(ModuleName & ".DeleteItem")
            ' Bit 524288 on the row marks a job this method already deleted.
            If IsDeleted OrElse (m_RelationJobRow.Flags And 524288) <> 0 Then
                g_WPFThemes.DisplayAlert("The job was already deleted. ")
                Exit Try
            End If
            Using IXDB As SureSyncEntities = cSyncDBAccess.CreateDBContext
                ' For these items, a job that is the only one in a monitor schedule cannot be
                ' deleted, and neither can a job in a monitor whose process is busy; these checks
                ' run even when ForceDelete is True.
                If IsSureSyncObject Then
                    Dim SchedRows = ExecuteLinqQuery(Of List(Of Schedule))(Function() ( _
                        From s In IXDB.Schedules.AsNoTracking Join r In IXDB.JobDefinitions On s.ScheduleId Equals r.ScheduleId _
                        Where r.RelationId = JobId _
                        Select s).ToList, "SchedRows")
                    For Each SchedRow In SchedRows
                        If SchedRow.ScheduleType = ScheduleType.Monitor Then
                            If ExecuteLinqQuery(Of Integer)(Function() ( _
                                From r In IXDB.JobDefinitions Where _
                                 r.ScheduleId = SchedRow.ScheduleId _
                                Select r).Count, "NumJobsInMonotor") <= 1 Then
                                g_WPFThemes.DisplayAlert(String.Format("This Job is the only Job in the Real-Time Monitor {0}. ", SchedRow.ScheduleName) & _
                                    "You must delete the Real-Time Monitor or change its Jobs before you can delete this Job. ")
                                Exit Try
                            End If
                            If SchedRow.BusyProcessId <> 0 Then
                                g_WPFThemes.DisplayAlert("You cannot delete a job in a schedule that is busy running. ")
                                Exit Try
                            End If
                        End If
                    Next
                End If
                ' ForceDelete skips only the busy-schedule check and the confirmation prompt.
                If Not ForceDelete Then
                    If m_RelationJobRow.BusyScheduleId <> 0 Then
                        g_WPFThemes.DisplayAlert(
             String.Format(SPI_Msg(5268), ObjectName) & SPI_Msg(5269))
                        Exit Try
                    End If
                    If Not g_WPFThemes.DisplayConfirm(String.Format(SPI_Msg(5270), ObjectName)) Then Exit Try
                End If
                cSyncDBAccess.ExecuteSqlCommand(IXDB, "Delete JobDefinitions Where RelationId=@P0 ", JobId)
                cSyncDBAccess.ExecuteSqlCommand(IXDB, "Delete Previews Where RelationId=@P0 ", JobId)
                cSyncDBAccess.ExecuteSqlCommand(IXDB, "Delete Alerts Where RelationId=@P0 ", JobId)

                ' Only security entries defined on the job itself are deleted; inherited ones
                ' belong to the folder.
                For Each SecItem As SecurityItem In m_SecurityItems
                    If Not SecItem.IsInherited Then SecItem.DeleteSecurityDefn()
                Next
                cSyncDBAccess.ExecuteSqlCommand(IXDB, "Delete QueuedScans Where RelationId=@P0 ", JobId)
                ' Root paths are kept and get bit 2048 added in the database, not removed.
                cSyncDBAccess.ExecuteSqlCommand(IXDB, "Update RootPaths Set Flags=Flags | @P0 Where RelationId=@P1 ", 2048, JobId)
                m_RelationJobRow.Flags = m_RelationJobRow.Flags Or 524288
                cSyncDBAccess.ExecuteSqlCommand(IXDB, "Update RelationJobs Set Flags=@P0 Where RelationId=@P1 ", m_RelationJobRow.Flags, JobId)
                ' Sends the Remove notice before IsDeleted is set, so DbUpdateCompleted still
                ' resets roots and rules and takes new original values.
                DbUpdateCompleted(UpdateType.Delete)
            End Using
            IsDeleted = True
            Result = True
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            ' Raised in Finally so bound controls refresh even when the delete was cancelled or
            ' failed.
            RaiseHasChanges()
            cSPI.MELRADEXExit(AELogId)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Copies every editable value from the row into its field and records it as the original,
    ''' after clearing both hashes, so HasChanges starts False. Busy and last-run values are
    ''' refreshed too but not tracked as edits.
    ''' </summary>
    Protected Overrides Sub SetOriginalValues(Optional ByVal IsNewItem As Boolean = False, Optional ByVal RaiseChangeEvents As Boolean = False)
        Dim AELogId As Integer
        Try
            AELogId = cSPI.MELRADEXEnter(ModuleName & ".SetOriginalValues")
            m_OriginalHash.Clear()
            m_ChangedHash.Clear()
            If IsNewItem Then
                ' A new item always starts with inherited security, whatever the row's flags say.
                m_SecurityIsInherited = True
                CacheOriginalPropertyValue("SecurityIsInherited", RaiseChangeEvents)
            Else
                m_SecurityIsInherited = (m_RelationJobRow.Flags And 2048) <> 0
                CacheOriginalPropertyValue("SecurityIsInherited", RaiseChangeEvents)
            End If
            m_ObjectName = m_RelationJobRow.RelationName
            ModuleName = String.Format("DesktopJobItem[{0}]", m_ObjectName)
            CacheOriginalPropertyValue("ObjectName", RaiseChangeEvents)
            m_ObjectDescription = m_RelationJobRow.RelationDesc
            CacheOriginalPropertyValue("ObjectDescription", RaiseChangeEvents)
            m_DesktopFolderId = m_RelationJobRow.DesktopFolderId
            CacheOriginalPropertyValue("DesktopFolderId", RaiseChangeEvents)
            If IsSqlProtectionObject Then
                m_SQLBackupsToKeep = m_RelationJobRow.Encryption
                CacheOriginalPropertyValue("SQLBackupSetsToKeep", RaiseChangeEvents)
            End If
            m_RetryFileCount = m_RelationJobRow.RetryFileCount
            CacheOriginalPropertyValue("RetryFileCount", RaiseChangeEvents)
            ' Rebuilds the wait as DBDateZero plus the stored seconds, the inverse of how
            ' ApplyUpdates saves it.
            m_RetryFileWait = DBDateZero.AddSeconds(m_RelationJobRow.RetryFileWait)
            CacheOriginalPropertyValue("RetryFileWait", RaiseChangeEvents)
            m_MaxDeletesWarning = m_RelationJobRow.MaxDeletesWarning
            CacheOriginalPropertyValue("MaxDeletesWarning", RaiseChangeEvents)
            m_MaxDeletesCancel = m_RelationJobRow.MaxDeletesCancel
            CacheOriginalPropertyValue("MaxDeletesCancel", RaiseChangeEvents)
            m_FirstLevelFolders = (m_RelationJobRow.Flags And 16) <> 0
            CacheOriginalPropertyValue("FirstLevelFolders", RaiseChangeEvents)
            m_CopyEvenIfStreams = (m_RelationJobRow.Flags And 64) <> 0
            CacheOriginalPropertyValue("CopyEvenIfStreams", RaiseChangeEvents)
            ' Inverted bit: a clear 32768 means folder truncates are allowed.
            m_FolderTruncatesAllowed = (m_RelationJobRow.Flags And 32768) = 0
            CacheOriginalPropertyValue("FolderTruncatesAllowed", RaiseChangeEvents)
            m_UseChangeJournals = (m_RelationJobRow.Flags And 4096) <> 0
            CacheOriginalPropertyValue("UseChangeJournals", RaiseChangeEvents)
            m_UseCompression = m_RelationJobRow.Compression <> 0
            CacheOriginalPropertyValue("UseCompression", RaiseChangeEvents)
            m_SkipTemporaryFiles = (m_RelationJobRow.Flags And 131072) <> 0
            CacheOriginalPropertyValue("SkipTemporaryFiles", RaiseChangeEvents)
            m_SkipHiddenSystemFiles = (m_RelationJobRow.Flags And 262144) <> 0
            CacheOriginalPropertyValue("SkipHiddenSystemFiles", RaiseChangeEvents)
            m_DeltaLan = (m_RelationJobRow.Flags And 512) <> 0
            CacheOriginalPropertyValue("DeltaLan", RaiseChangeEvents)
            m_SaveMultiWayHistory = (m_RelationJobRow.Flags And 8192) <> 0
            CacheOriginalPropertyValue("SaveMultiWayHistory", RaiseChangeEvents)
            m_SelectedJobPriorityId = m_RelationJobRow.PriorityId
            CacheOriginalPropertyValue("SelectedJobPriorityId", RaiseChangeEvents)


            ' The restore kind is read from bit 256 on every refresh and is not tracked as an
            ' edit.
            m_IsRestore = (m_RelationJobRow.Flags And 256) <> 0
            m_BusyExecId = m_RelationJobRow.BusyExecId
            m_BusyScheduleId = m_RelationJobRow.BusyScheduleId
            m_BusyMachine = m_RelationJobRow.BusyMachine
            m_BusyAgentId = m_RelationJobRow.BusyAgentId
            m_BusyProcessId = m_RelationJobRow.BusyProcessId
            SetLastRunStats()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            OnPropertyChanged("CanUpdate", True)
            cSPI.MELRADEXExit(AELogId)
        End Try
    End Sub
    ''' <summary>
    ''' Reserves the next RelationId through ControlNumIncrement and fills a new, unsaved
    ''' RelationJob row with defaults. The row is added to the database only when ApplyUpdates runs
    ''' in wizard mode.
    ''' </summary>
    Private Sub CreateNewJob(ByVal IsRestore As Boolean)
        Try

            m_JobId = CInt(cSyncDBAccess.ControlNumIncrement("RelationId", 1, False, 0, 0))
            m_RelationJobRow = New RelationJob
            With m_RelationJobRow
                .BusyAgentId = 0
                .BusyExecId = 0
                .BusyMachine = ""
                .BusyProcessId = 0
                .BusyScheduleId = 0
                .Compression = 0
                .DesktopFolderId = DesktopFolderId
                .Encryption = 0
                If IsRestore Then
                    ' Restore and normal jobs start from different preset flag masks.
                    .Flags = 6440
                Else
                    .Flags = 14376
                End If
                If IsSqlProtectionObject Then
                    ' SQL protection jobs add bit 16384 and clear bit 4096, the bit
                    ' UseChangeJournals maps to, so they start without change journals.
                    .Flags = .Flags Or 16384
                    .Flags = .Flags And Not 4096
                End If
                .IsEndpointJob = IsSyncEndpointObject
                .AlterDate = Date.UtcNow
                .AlterUser = UserAndMachineNames

                .LastBlocksize = 0
                .LastBytesPerSecond = 0
                .LastCompleted = DBDateZero
                .LastDuration = 0
                .LastExecuted = DBDateZero
                .LastFullScanDate = DBDateZero
                .LastFullScanDuration = 0
                .LastFullScanFiles = 0
                .LastNumFiles = 0
                .LastNumScanned = 0
                .LastScheduleId = 0
                ' -1 for both limits leaves the warning-versus-cancel check in ValidateProperty
                ' inactive.
                .MaxDeletesCancel = -1
                .MaxDeletesWarning = -1
                .NextSecurityId = 1
                .PriorityId = 0
                .RelationDesc = ""
                .RelationId = m_JobId
                .RelationName = ""
                ' Defaults to one retry with a 30-second wait.
                .RetryFileCount = 1
                .RetryFileWait = 30
                .ScanSecurDate = DBDateZero
                .SchedulerUsed = ""

                .UserId = ""
            End With
            m_LastAlterDate = m_RelationJobRow.AlterDate
            m_LastAlterUser = m_RelationJobRow.AlterUser

        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Always builds a new RootPathSet for the job, replacing any existing one and discarding its
    ''' unsaved root edits.
    ''' </summary>
    Private Sub LoadRoots()
        Dim AENum As Integer
        Try
            AENum = cSPI.MELRADEXEnter(ModuleName & ".LoadRoots")
            m_RootSet = New RootPathSet(ParentDesktopFolder, Me, JobId, Me.IsSyncEndpointObject, Me.IsSqlProtectionObject)
            OnPropertyChanged("RootSet", True)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(AENum)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the last-run fields from the newest JobStatistics row by StartTime, or from the job
    ''' row when there is none, and looks up the name of the schedule that ran it. Errors are passed
    ''' to SPI_AssertErrAttach and not rethrown.
    ''' </summary>
    Private Sub SetLastRunStats()
        Try
            Dim LastSchedId As Integer = m_RelationJobRow.LastScheduleId
            m_LastExecuted = m_RelationJobRow.LastExecuted
            Using IxDB As SureSyncEntities = cSyncDBAccess.CreateDBContext
                Dim StatsRow = ExecuteLinqQuery(Of JobStatistic)(Function() (From r In IxDB.JobStatistics.AsNoTracking Where _
                     r.RelationId = m_JobId Order By r.StartTime Descending Select r).FirstOrDefault, "StatsRow")
                If StatsRow Is Nothing Then
                    m_LastDuration = m_RelationJobRow.LastDuration
                    m_LastNumFiles = m_RelationJobRow.LastNumFiles
                    m_LastNumScanned = m_RelationJobRow.LastNumScanned
                Else
                    With StatsRow
                        ' With no recorded completion time, the last execution time is used,
                        ' provided one exists.
                        If .CompletionTime <= DBDateZero Then
                            If m_LastExecuted > DBDateZero Then
                                m_CompletionTime = m_LastExecuted
                            End If
                        Else
                            m_CompletionTime = .CompletionTime
                        End If
                        m_LastDuration = .Duration
                        ' Files processed counts both kinds, so 4 added and 6 replaced give
                        ' LastNumFiles 10.
                        m_LastNumFiles = .FilesAdded + .FilesReplaced
                        m_LastNumScanned = .FilesScanned
                        LastSchedId = .ScheduleId
                        m_LastBytesCopied = .BytesCopied
                        m_LocalDeltaBytes = .LocalDeltaBytes
                    End With
                End If
                ' Schedule id 0 means the job ran on its own; an unknown id gives "" because & ""
                ' turns Nothing into an empty string.
                If LastSchedId = 0 Then
                    m_LastScheduleName = "Stand-alone job"
                Else
                    m_LastScheduleName = ExecuteLinqQuery(Of String)(Function() (From s In IxDB.Schedules.AsNoTracking Where s.ScheduleId = LastSchedId Select s.ScheduleName).FirstOrDefault, "m_LastScheduleName") & ""
                End If
                ' A job row with no completion date shows no duration, even if a statistics row
                ' carried one.
                If m_RelationJobRow.LastCompleted = DBDateZero Then m_LastDuration = 0
                m_LastAlterDate = m_RelationJobRow.AlterDate
                m_LastAlterUser = m_RelationJobRow.AlterUser
            End Using

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Rules feed ObservableCollections bound to WPF controls, so they are loaded on the dispatcher
    ''' thread; Invoke waits until the load is done. Errors are reported here and not rethrown.
    ''' </summary>
    Private Sub LoadRules()
        Try
            If Thread.CurrentThread Is Application.Current.Dispatcher.Thread Then
                LoadRulesDirect()
            Else
                Application.Current.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Normal, _
                    Sub()
                        LoadRulesDirect()
                    End Sub)
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub
    Private Sub LoadRulesDirect()
        Dim AELogId As Integer
        ' The expanded state is captured before the reload and restored in Finally, so reloading
        ' rules does not collapse or expand the tree node.
        Dim ExpandedStatus As Boolean = IsExpanded
        Try
            AELogId = cSPI.MELRADEXEnter(ModuleName & ".LoadRules")
            ' The first call builds the RuleSet; later calls reload into the same instance, so
            ' references to it stay valid.
            If m_RuleSet Is Nothing Then
                m_RuleSet = New RuleSet(Me)
            Else
                m_RuleSet.LoadRules()
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            IsExpanded = ExpandedStatus
            cSPI.MELRADEXExit(AELogId)
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds m_AlertDefns from the database, one AlertDefnItem per alert definition that has at
    ''' least one filter for this job, in AlertDefnId order. Distinct keeps a definition with
    ''' several filters from appearing more than once. On error the list may be left empty or partly
    ''' filled.
    ''' </summary>
    Public Sub LoadAlertFilters()
        Dim AELogId As Integer
        Try
            AELogId = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name)
            m_AlertDefns.Clear()

            Using IxDB As SureSyncEntities = cSyncDBAccess.CreateDBContext
                Dim AlertDefns As List(Of AlertDefn) = Nothing
                AlertDefns = ExecuteLinqQuery(Of List(Of AlertDefn))(Function() ( _
                    From r In IxDB.AlertFilters.AsNoTracking Join d In IxDB.AlertDefns.AsNoTracking On r.AlertDefnId Equals d.AlertDefnId _
                       Where _
                        r.RelationId = m_JobId _
                       Order By r.AlertDefnId _
                       Select d Distinct).ToList(), "AlertDefns")
                For Each AlertDefn In AlertDefns
                    m_AlertDefns.Add(New AlertDefnItem(AlertDefn, m_JobId, 0, Permissions, Me))
                Next
            End Using
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)

        Finally
            cSPI.MELRADEXExit(AELogId)
        End Try
    End Sub

#Region "Sync Wizard"


    ''' <summary>
    ''' Appends the tabs for this kind of job in display order; RunWizard steps through them by
    ''' index. It only appends, so RunWizard clears the list before calling it again.
    ''' </summary>
    Private Sub SetUIProperties()

        Try
            If Me.IsSqlProtectionObject Then
                UIPropertyControls.Add(UIPropertyTabs.General)
                UIPropertyControls.Add(UIPropertyTabs.SQLSource)
                UIPropertyControls.Add(UIPropertyTabs.SQLDestination)
                ' In wizard mode a SQL job gets a JobRules tab, which RunWizard passes through
                ' after creating a default rule.
                If m_AsWizard Then UIPropertyControls.Add(UIPropertyTabs.JobRules)
                UIPropertyControls.Add(UIPropertyTabs.SQLRestoreOptions)
                UIPropertyControls.Add(UIPropertyTabs.RestoreFiles)
            ElseIf Me.IsSyncEndpointObject Then
                UIPropertyControls.Add(UIPropertyTabs.General)
                UIPropertyControls.Add(UIPropertyTabs.JobRootPaths)
                UIPropertyControls.Add(UIPropertyTabs.SyncEndpointRootPaths)
                If Not m_AsWizard Then
                    UIPropertyControls.Add(UIPropertyTabs.JobOptions)
                    UIPropertyControls.Add(UIPropertyTabs.JobPerformance)
                End If
                UIPropertyControls.Add(UIPropertyTabs.JobRules)
                If Not m_AsWizard AndAlso Not IsSyncEndpointObject Then
                    UIPropertyControls.Add(UIPropertyTabs.JobStatistics)
                End If
            Else ' Not endpoint, not SQL
                UIPropertyControls.Add(UIPropertyTabs.General)

                ' Restore jobs created by the wizard get separate source and destination pages
                ' instead of the combined root paths page.
                If Me.AsWizard AndAlso Me.m_IsRestore Then
                    UIPropertyControls.Add(UIPropertyTabs.RestoreSource)
                    UIPropertyControls.Add(UIPropertyTabs.RestoreDestination)
                Else
                    UIPropertyControls.Add(UIPropertyTabs.JobRootPaths)
                End If
                If Not m_AsWizard Then
                    UIPropertyControls.Add(UIPropertyTabs.JobOptions)
                    UIPropertyControls.Add(UIPropertyTabs.JobPerformance)
                    UIPropertyControls.Add(UIPropertyTabs.JobAlertFilters)
                End If
                UIPropertyControls.Add(UIPropertyTabs.JobRules)
                If Not m_AsWizard Then
                    UIPropertyControls.Add(UIPropertyTabs.JobStatistics)
                    UIPropertyControls.Add(UIPropertyTabs.Security)
                End If
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Returns the control for the next wizard page. WizNav says which way to move and gets back
    ''' HasNext, HasPrevious and HasErrors. WizPropertyIdx indexes UIPropertyControls, with -1
    ''' meaning not started. When a page has nothing to show, JumpThroughWizard is set and the loop
    ''' runs again for the new index. On the JobRules tab a nested rule wizard owns the paging.
    ''' </summary>
    Public Overrides Function RunWizard(ByRef WizNav As WizardNavigation) As Object
        Dim AELogId As Integer
        RunWizard = Nothing
        Try
            AELogId = cSPI.MELRADEXEnter(ModuleName & ".RunWizard")
            WizNav.HasErrors = False
            Dim JumpThroughWizard As Boolean = False
            Do
                Select Case WizNav.NextOperation
                    Case WizardNavigation.Direction.Start
                        WizPropertyIdx = 0
                    Case WizardNavigation.Direction.GoToNext
                        If WizPropertyIdx = -1 Then Throw New ArgumentException(SPI_Msg(5908), SPI_Msg(5909))
                        'Validate input is leaving current UI
                        If Not JumpThroughWizard Then ValidateInput(UIPropertyControls.Item(WizPropertyIdx))
                        If HasErrors Then
                            Dim ErrorDetail As New StringBuilder(SPI_Msg(5910) & vbCrLf, 1024)
                            If Not String.IsNullOrEmpty(Me.Error) Then ErrorDetail.AppendFormat("{0}{1}", Me.Error, vbCrLf)
                            g_WPFThemes.DisplayAlert(ErrorDetail.ToString())
                            RaisePropChngOnChangedPropertyErrors()
                            m_RootSet.RaisePropChngOnChangedPropertyErrors()
                            WizNav.HasErrors = True
                            ' Non-SQL jobs stay on the page with errors; SQL jobs carry on
                            ' regardless.
                            If Not IsSqlProtectionObject Then Exit Try
                        Else
                            ' The index does not move while on JobRules for non-SQL jobs, because
                            ' the nested rule wizard receives GoToNext and pages itself.
                            If UIPropertyControls.Item(WizPropertyIdx) <> UIPropertyTabs.JobRules OrElse IsSqlProtectionObject Then

                                WizPropertyIdx = WizPropertyIdx + 1
                            End If
                            ' Stepping past the last tab either ends a nested wizard with Finish
                            ' or moves the index back before throwing, so the index stays in
                            ' range.
                            If WizPropertyIdx >= UIPropertyControls.Count Then
                                If WizNav.IsNestedWizard Then
                                    'Parent work is done. No Parent UI
                                    RunWizard = Nothing
                                    WizNav.NextOperation = WizardNavigation.Direction.Finish
                                    Exit Try
                                Else
                                    WizPropertyIdx = WizPropertyIdx - 1
                                    Throw New ArgumentException(SPI_Msg(5911), SPI_Msg(5909))
                                End If

                            End If
                        End If

                    Case WizardNavigation.Direction.GoToPrevious
                        If WizPropertyIdx = -1 Then Throw New ArgumentException(SPI_Msg(5908), SPI_Msg(5909))
                        If WizPropertyIdx = 0 Then Throw New ArgumentException(SPI_Msg(5922), SPI_Msg(5909))
                        ' Errors on the page being left are cleared so stale errors neither block
                        ' going back nor reappear there.
                        If UIPropertyControls.Item(WizPropertyIdx) = UIPropertyTabs.SQLSource Then
                            If m_RootSet.SourceSQLRootPath IsNot Nothing Then m_RootSet.SourceSQLRootPath.PropertiesWithErrors.Clear()
                        ElseIf UIPropertyControls.Item(WizPropertyIdx) = UIPropertyTabs.SQLDestination Then
                            If m_RootSet.DestSQLRootPath IsNot Nothing Then m_RootSet.DestSQLRootPath.PropertiesWithErrors.Clear()
                        ElseIf UIPropertyControls.Item(WizPropertyIdx) = UIPropertyTabs.SyncEndpointRootPaths Then
                            If m_RootSet.SyncEndpointRootPaths IsNot Nothing Then
                                For Each RootPath As RootPathItem In m_RootSet.SyncEndpointRootPaths
                                    RootPath.PropertiesWithErrors.Clear()
                                Next
                            End If
                        ElseIf UIPropertyControls.Item(WizPropertyIdx) = UIPropertyTabs.JobRootPaths Then
                            If m_RootSet.LPServerRootPath IsNot Nothing Then m_RootSet.LPServerRootPath.PropertiesWithErrors.Clear()
                        End If
                        If m_RootSet IsNot Nothing Then m_RootSet.PropertiesWithErrors.Clear()
                        m_PropertiesWithErrors.Clear()
                        RaisePropChngOnChangedPropertyErrors()
                        ' From JobRules the job steps back only when no rule wizard exists or it
                        ' is on its first page; otherwise the nested wizard handles GoToPrevious.
                        ' Setting the rule wizard's index to -1 makes it restart with Start next
                        ' time.
                        If UIPropertyControls.Item(WizPropertyIdx) <> UIPropertyTabs.JobRules Then
                            WizPropertyIdx = WizPropertyIdx - 1
                            WizNav.DataContextOverride = Nothing
                        ElseIf m_NewRuleItem Is Nothing OrElse m_NewRuleItem.WizPropertyIdx = 0 Then
                            WizPropertyIdx = WizPropertyIdx - 1
                            WizNav.DataContextOverride = Nothing
                            If m_NewRuleItem IsNot Nothing Then m_NewRuleItem.WizPropertyIdx = -1
                        End If
                    Case WizardNavigation.Direction.Cancel
                        WizPropertyIdx = -1
                        UIPropertyControls.Clear()
                        Exit Try
                    Case WizardNavigation.Direction.Finish
                        If Not JumpThroughWizard Then ValidateInput(UIPropertyControls.Item(WizPropertyIdx))
                        If HasErrors Then
                            Dim ErrorDetail As New StringBuilder(SPI_Msg(5910) & vbCrLf, 1024)
                            If Not String.IsNullOrEmpty(Me.Error) Then ErrorDetail.AppendFormat("{0}{1}", Me.Error, vbCrLf)
                            g_WPFThemes.DisplayAlert(ErrorDetail.ToString)
                            RaisePropChngOnChangedPropertyErrors()
                            m_RootSet.RaisePropChngOnChangedPropertyErrors()
                            WizNav.HasErrors = True
                            If Not IsSqlProtectionObject Then Exit Try
                        End If
                        ' The rule built by the nested wizard is added to the rule set before
                        ' ApplyUpdates so it is saved with the job.
                        If m_NewRuleItem IsNot Nothing Then m_RuleSet.AddRuleItem(m_NewRuleItem)
                        ' SkipApplyUpdates lets a parent wizard save the job later.
                        If IsSureSyncObject AndAlso Not WizNav.SkipApplyUpdates Then ApplyUpdates()
                        If Not HasErrors Then
                            If m_NewRuleItem IsNot Nothing Then
                                m_RuleWizardNav = Nothing
                                WizNav.DataContextOverride = Nothing
                                m_NewRuleItem = Nothing
                            End If
                            ' On success the tab list is rebuilt in property-view mode for the
                            ' same item.
                            UIPropertyControls.Clear()
                            m_AsWizard = False
                            SetUIProperties()
                            WizNav.HasErrors = False

                        Else
                            ' On failure the pending rule is taken back out so a retried Finish
                            ' does not add it twice.
                            If m_NewRuleItem IsNot Nothing Then m_RuleSet.Rules.Remove(m_NewRuleItem)
                            WizNav.HasErrors = True
                        End If
                        Exit Try
                    Case Else
                        Throw New ArgumentException("Invalid NextOperation passed.")
                End Select
                JumpThroughWizard = False
                With WizNav
                    ' A nested wizard always offers Next, since its parent decides when it ends.
                    .HasNext = WizPropertyIdx < UIPropertyControls.Count - 1 OrElse .IsNestedWizard
                    .HasPrevious = WizPropertyIdx <> 0
                End With
                Select Case UIPropertyControls(WizPropertyIdx)
                    Case UIPropertyTabs.General
                        RunWizard = New GeneralControl
                        With CType(RunWizard, GeneralControl)
                            .lblJobName.Visibility = Windows.Visibility.Visible
                            .txtJobName.Visibility = Windows.Visibility.Visible
                            If IsSqlProtectionObject Then
                                .AdditonalContent.Content = New SQLBackupsThinControl
                                .AdditonalContent.Visibility = Windows.Visibility.Visible
                            End If
                        End With
                        WizardHeader = "Job Name"
                        If IsSqlProtectionObject Then
                            WizardHelpTopicId = "401"
                        ElseIf IsSyncEndpointObject Then
                            WizardHelpTopicId = "521"
                        ElseIf IsRestore Then
                            WizardHelpTopicId = "103"
                        Else
                            WizardHelpTopicId = "10"
                        End If
                    Case UIPropertyTabs.SQLSource
                        ' Default SQL roots are created on first entry to the source or
                        ' destination page.
                        If SourceSQLRootPath Is Nothing Then m_RootSet.CreateDefaultSQLRoots()
                        RunWizard = New SQLSourceControl(True)

                        WizardHeader = SPI_Msg(5923)
                        WizardHelpTopicId = "402"
                    Case UIPropertyTabs.SQLDestination
                        If DestSQLRootPath Is Nothing Then m_RootSet.CreateDefaultSQLRoots()
                        RunWizard = New SQLDestinationControl()
                        WizardHeader = SPI_Msg(5924)
                        WizardHelpTopicId = "403"
                    Case UIPropertyTabs.Security
                        RunWizard = New SecurityControl
                    Case UIPropertyTabs.SQLRestoreOptions
                        Dim DestRootObj As RootPathItem = Me.DestSQLRootPath
                        ' The restore options and restore files pages apply only when the
                        ' destination root will restore. Going forward the index jumps to the last
                        ' tab; going back the index stays, and JumpThroughWizard makes the loop
                        ' run again.
                        If DestRootObj IsNot Nothing AndAlso DestRootObj.SqlWillRestore Then
                            RunWizard = New SQLRestoreOptions() With {.DataContext = DestRootObj}
                            WizardHeader = SPI_Msg(5925)
                            WizardHelpTopicId = "404"
                        Else
                            If WizNav.NextOperation <> WizardNavigation.Direction.GoToPrevious Then WizPropertyIdx = UIPropertyControls.Count - 1
                            JumpThroughWizard = True
                        End If
                    Case UIPropertyTabs.RestoreFiles
                        Dim DestRootObj As RootPathItem = Me.DestSQLRootPath
                        If DestRootObj IsNot Nothing AndAlso DestRootObj.SqlWillRestore Then
                            RunWizard = New RestoreFilesControl() With {.DataContext = DestRootObj}
                            WizardHeader = SPI_Msg(5926)
                            WizardHelpTopicId = "405"
                        Else
                            If WizNav.NextOperation <> WizardNavigation.Direction.GoToPrevious Then WizPropertyIdx = UIPropertyControls.Count - 1
                            JumpThroughWizard = True
                        End If
                    Case UIPropertyTabs.RestoreSource
                        RunWizard = New RestoreSourceRootControl()
                        WizardHeader = SPI_Msg(6334)
                        WizardHelpTopicId = "101"
                    Case UIPropertyTabs.RestoreDestination
                        RunWizard = New RestoreDestRootsControl()
                        WizardHeader = SPI_Msg(6335)
                        WizardHelpTopicId = "102"
                    Case UIPropertyTabs.JobRootPaths
                        If Not IsSyncEndpointObject Then
                            RunWizard = New JobRootPathsControl
                        Else
                            RunWizard = New SyncEndpointServerRootPath()
                        End If
                        If IsSyncEndpointObject Then
                            WizardHeader = SPI_Msg(6336)
                            WizardHelpTopicId = "522"
                        ElseIf IsSureSyncObject AndAlso IsRestore Then
                            WizardHeader = SPI_Msg(6335)
                            WizardHelpTopicId = ""
                        Else
                            WizardHeader = SPI_Msg(5928)
                            If RootSet.HasArchivePaths Then
                                WizardHelpTopicId = "95"
                            Else
                                WizardHelpTopicId = "11"
                            End If
                        End If
                    Case UIPropertyTabs.SyncEndpointRootPaths
                        RunWizard = New SyncEndpointRootPaths()
                        WizardHeader = SPI_Msg(5929)
                        WizardHelpTopicId = "523"

                    Case UIPropertyTabs.JobOptions
                        RunWizard = New JobOptionsControl

                        WizardHeader = SPI_Msg(5930)
                        WizardHelpTopicId = ""
                        If IsSureSyncObject Then
                            If IsRestore Then
                                WizardHelpTopicId = "109"
                            Else
                                WizardHelpTopicId = "3"
                            End If
                        End If
                    Case UIPropertyTabs.JobPerformance
                        RunWizard = New JobPerformanceControl

                        WizardHeader = SPI_Msg(5931)
                        WizardHelpTopicId = ""
                        If IsSureSyncObject Then
                            If IsRestore Then
                                WizardHelpTopicId = "110"
                            Else
                                WizardHelpTopicId = "4"
                            End If
                        End If
                    Case UIPropertyTabs.JobRules
                        ' Example for a SQL wizard (General, SQLSource, SQLDestination, JobRules,
                        ' SQLRestoreOptions, RestoreFiles) with no restore. Next from
                        ' SQLDestination reaches JobRules at index 3, which creates a default rule
                        ' and jumps. The loop then moves to index 4, where SQLRestoreOptions jumps
                        ' to the last index 5. The check below then sets Finish and exits with
                        ' Nothing.
                        If IsSqlProtectionObject Then
                            If m_RuleSet.Rules.Count = 0 Then _
                                m_RuleSet.CreateDefaultSQLRule(m_JobId, m_IsRestore, m_RootSet.SourceSQLRootPath, m_RootSet.DestSQLRootPath)
                            JumpThroughWizard = True
                        Else
                            If m_NewRuleItem Is Nothing Then
                                ' The first visit creates the rule item and a nested navigation
                                ' marked as nested and not saving, so the rule is saved only with
                                ' the job at Finish.
                                m_NewRuleItem = m_RuleSet.GetNewRuleItem(1, True)
                                m_RuleWizardNav = New WizardNavigation
                                m_RuleWizardNav.NextOperation = WizardNavigation.Direction.Start
                                m_RuleWizardNav.IsNestedWizard = True
                                WizNav.DataContextOverride = m_NewRuleItem
                                m_RuleWizardNav.SkipApplyUpdates = True
                            Else
                                If m_NewRuleItem.WizPropertyIdx = -1 Then
                                    m_RuleWizardNav.NextOperation = WizardNavigation.Direction.Start
                                Else
                                    m_RuleWizardNav.NextOperation = WizNav.NextOperation
                                End If
                                WizNav.DataContextOverride = m_NewRuleItem
                            End If
                            ' Cancel here tears down the whole job wizard as well.
                            If m_RuleWizardNav.NextOperation = WizardNavigation.Direction.Cancel Then
                                WizPropertyIdx = -1
                                UIPropertyControls.Clear()
                                Exit Try
                            End If
                            m_RuleWizardNav.HasErrors = WizNav.HasErrors
                            ' The nested wizard's paging and errors are copied back to the outer
                            ' navigation so the dialog reflects the rule pages.
                            RunWizard = m_NewRuleItem.RunWizard(m_RuleWizardNav)
                            WizNav.HasNext = m_RuleWizardNav.HasNext
                            WizNav.HasPrevious = m_RuleWizardNav.HasPrevious
                            WizNav.HasErrors = m_RuleWizardNav.HasErrors
                            WizardHeader = m_NewRuleItem.WizardHeader
                            WizardHelpTopicId = ""
                        End If
                    Case UIPropertyTabs.JobStatistics
                        RunWizard = New JobStatisticsControl
                        WizardHeader = SPI_Msg(5932)
                        WizardHelpTopicId = ""
                        If IsSureSyncObject Then
                            If IsRestore Then
                                WizardHelpTopicId = "115"
                            Else
                                WizardHelpTopicId = "9"
                            End If
                        End If
                    Case Else
                        Throw New ArgumentException(String.Format(SPI_Msg(5933)))
                End Select
                ' A jump that lands on the last tab turns the step into Finish; SQL jobs leave the
                ' loop and let the caller finish.
                If JumpThroughWizard AndAlso WizPropertyIdx = UIPropertyControls.Count - 1 Then
                    WizNav.NextOperation = WizardNavigation.Direction.Finish
                    If IsSqlProtectionObject Then Exit Do
                End If
            Loop While JumpThroughWizard
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(AELogId)
        End Try
    End Function
    ''' <summary>
    ''' Records errors for the given tab, or for every tab when UITabType is None. SQL source and
    ''' destination roots, restore roots, security entries and root paths each have their own
    ''' checks, and the change-journal check runs only for None.
    ''' </summary>
    Public Overrides Sub ValidateInput(UITabType As UIPropertyTabs)
        Dim AELogId As Integer


        Try
            AELogId = cSPI.MELRADEXEnter(ModuleName & ".ValidateInput")
            If UITabType = UIPropertyTabs.None OrElse UITabType = UIPropertyTabs.General Then
                If String.IsNullOrEmpty(m_ObjectName) Then UpdatePropertyError(SPI_Msg(5934), SPI_Msg(5245))
            End If
            If IsSqlProtectionObject Then
                ' Assumes the SQL roots exist, which the wizard ensures by creating defaults on
                ' those pages.
                If UITabType = UIPropertyTabs.None OrElse UITabType = UIPropertyTabs.SQLSource Then SourceSQLRootPath.ValidateInput(UIPropertyTabs.None)
                If UITabType = UIPropertyTabs.None OrElse UITabType = UIPropertyTabs.SQLDestination Then DestSQLRootPath.ValidateInput(UIPropertyTabs.None)
            End If
            If UITabType = UIPropertyTabs.RestoreSource Then
                m_RootSet.ValidateInput(UITabType)
            End If
            If UITabType = UIPropertyTabs.RestoreDestination Then
                m_RootSet.ValidateInput(UITabType)

            End If
            If UITabType = UIPropertyTabs.None OrElse UITabType = UIPropertyTabs.Security Then
                If m_SecurityItems.Count = 0 Then UpdatePropertyError("SelectedSecurityItem", SPI_Msg(6337))
            End If
            If UITabType = UIPropertyTabs.None OrElse _
                UITabType = UIPropertyTabs.JobRootPaths OrElse _
                UITabType = UIPropertyTabs.SyncEndpointRootPaths Then
                If m_RootSet IsNot Nothing Then m_RootSet.ValidateInput(UITabType)
            End If
            If UITabType = UIPropertyTabs.None Then
                Dim JournalEnabledError As New StringBuilder(4096)
                ' With journals on, each monitored root must start with a drive letter and a
                ' colon: "C:\Data" passes, while "\\server\share" or a one-character name fails.
                If UseChangeJournals Then
                    For Each RootObj As RootPathItem In m_RootSet.RootPaths
                        If RootObj.EnableMonitoring AndAlso (Len(RootObj.ObjectName) < 2 OrElse RootObj.ObjectName.Substring(1, 1) <> ":") Then
                            If JournalEnabledError.Length > 0 Then JournalEnabledError.Append(Environment.NewLine)
                            JournalEnabledError.AppendFormat("Root Path '{0}' cannot be monitored and cannot be used in a Monitor. ", RootObj.ObjectName)
                            JournalEnabledError.Append("You can only monitor local drive letters. You can disable monitoring of the root path to ignore all change events on that root path. ")
                        End If

                    Next
                Else
                    JournalEnabledError.Append("You must enable the use of change journals since this job is used in a monitor. ")
                End If
                ' The journal error text is recorded only when the job is part of a Monitor
                ' schedule; otherwise it is dropped.
                If JournalEnabledError.Length > 0 Then
                    Using IxDB As SureSyncEntities = cSyncDBAccess.CreateDBContext
                        If ExecuteLinqQuery(Of Boolean)(Function() ( _
                            From sched In IxDB.Schedules.AsNoTracking _
                            Join Job In IxDB.JobDefinitions On sched.ScheduleId Equals Job.ScheduleId _
                            Where Job.RelationId = RelationJobsRow.RelationId AndAlso _
                            sched.ScheduleType = ScheduleType.Monitor _
                            Select True).FirstOrDefault, "UsedInMonitor") Then
                            UpdatePropertyError("UseChangeJournals", JournalEnabledError.ToString)
                        End If
                    End Using
                End If
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(AELogId)
        End Try
    End Sub
    ''' <summary>
    ''' Runs when a tracked property is set and records or clears its error, or adjusts related
    ''' options. Errors are reported and not rethrown.
    ''' </summary>
    Protected Overrides Sub ValidateProperty(ByVal PropName As String)

        Try
            Select Case PropName
                Case "ObjectName"
                    If String.IsNullOrEmpty(m_ObjectName) Then
                        UpdatePropertyError(PropName, SPI_Msg(5245))
                        Exit Try
                    End If
                    ' The local JobId excludes the job's own row from the duplicate-name check;
                    ' deleted rows, with bit 524288, are ignored as well.
                    Dim JobId As Integer = 0
                    If m_RelationJobRow IsNot Nothing Then JobId = m_RelationJobRow.RelationId
                    Using IxDB As SureSyncEntities = cSyncDBAccess.CreateDBContext
                        Dim NameInUse = ExecuteLinqQuery(Of Boolean)(Function() ( _
                            From r In IxDB.RelationJobs.AsNoTracking Where r.RelationName = ObjectName _
                              AndAlso (r.Flags And 524288) = 0 AndAlso r.RelationId <> JobId Select True).FirstOrDefault, "NameInUse")
                        If NameInUse Then
                            UpdatePropertyError(PropName, SPI_Msg(5251) & SPI_Msg(5252))
                        Else
                            UpdatePropertyError(PropName, Nothing)
                        End If
                    End Using
                Case "SelectedSecurityItem"
                    If m_SecurityItems.Count = 0 Then
                        UpdatePropertyError(PropName, SPI_Msg(6332))
                        Exit Try
                    End If
                    UpdatePropertyError("SelectedSecurityItem", "")
                Case "MaxDeletesWarning"
                    ' Only checked when both limits are zero or more. Example: warning 50 and
                    ' cancel 10 shows an alert and resets the warning to -1; the setter then calls
                    ' this again, and -1 passes.
                    If MaxDeletesWarning >= 0 AndAlso MaxDeletesCancel >= 0 AndAlso MaxDeletesWarning > MaxDeletesCancel Then
                        Dim ErrorMsg = SPI_Msg(2977)
                        ErrorMsg = ErrorMsg & SPI_Msg(2978)
                        g_WPFThemes.DisplayAlert(ErrorMsg)
                        MaxDeletesWarning = -1
                    End If
                Case "SaveMultiWayHistory"
                    ' Turning one of the pair off turns the other on. The setters act only on a
                    ' real change, so the chain ends after at most one extra call.
                    If Not SaveMultiWayHistory Then UseChangeJournals = True
                Case "UseChangeJournals"
                    If Not UseChangeJournals Then SaveMultiWayHistory = True
            End Select
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rolls back base, root and rule edits and reloads alert definitions from the database,
    ''' dropping unsaved alert changes, then refreshes the change and error state.
    ''' </summary>
    Public Overrides Sub CancelUpdates()
        Try
            MyBase.CancelUpdates()
            If m_RootSet IsNot Nothing AndAlso m_RootSet.HasChanges Then m_RootSet.CancelUpdates()
            If m_RuleSet IsNot Nothing AndAlso m_RuleSet.HasChanges Then m_RuleSet.CancelUpdates()
            LoadAlertFilters()
            RaiseHasChanges()
            RaiseHasErrors()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Moves a sync endpoint job to another schedule chosen in a dialog. Other job kinds return at
    ''' once, and the job must sit under a job definition because ParentJobDef is read.
    ''' </summary>
    Public Sub MoveToRoot()
        Dim AELogId As Integer


        Try
            AELogId = cSPI.MELRADEXEnter(ModuleName & ".MoveToRoot")
            If Not IsSyncEndpointObject Then Exit Try
            m_AvailableRootsForMove = New ObservableCollection(Of TreeObjectItem)
            ' Schedules from every desktop folder except computer roots and log receivers are
            ' offered, minus the schedule the job is in now.
            For Each CurDesktopFolder As DesktopFolder In ParentDesktopFoldersSet.DesktopFoldersCollection
                If Not CurDesktopFolder.IsComputerRoot AndAlso Not CurDesktopFolder.IsLogReceiver Then
                    For Each SchedItem As DesktopScheduleItem In CurDesktopFolder.FolderObjects.Cast(Of DesktopScheduleItem)()
                        If SchedItem.ScheduleId <> ParentJobDef.ScheduleId Then m_AvailableRootsForMove.Add(SchedItem)
                    Next
                End If
            Next
            Dim mtnControl = New MoveToNodeControl
            mtnControl.DataContext = Me
            Dim mtnDilaog As New DialogWindow
            mtnDilaog.Owner = Application.Current.MainWindow
            mtnDilaog.Title = SPI_Msg(6338)
            mtnDilaog.DialogContent.Content = mtnControl
            If mtnDilaog.ShowDialog = True Then
                If MoveDestinationNode Is Nothing Then
                    g_WPFThemes.DisplayAlert(SPI_Msg(6339) & SPI_Msg(6340))
                    Exit Try
                End If
                If MoveDestinationNode.FolderType <> TreeObjectItem.TreeObjectType.Schedule Then Exit Try
                If (MoveDestinationNode.Permissions And PermissionGrantedFlags.AddObjects) = 0 Then
                    g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(6341) & SPI_Msg(6340), MoveDestinationNode.ObjectName))
                    Exit Try
                End If
                ' The old definition is captured before AddNewJob, and its JobItem is cleared
                ' before DeleteJob removes it from its schedule.
                Dim NewJob As JobDefinitionItem = ParentJobDef
                CType(MoveDestinationNode, DesktopScheduleItem).AddNewJob(Me)
                NewJob.JobItem = Nothing
                CType(NewJob.ParentFolder, DesktopScheduleItem).DeleteJob(NewJob, True)
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(AELogId)
        End Try
    End Sub
    ''' <summary>
    ''' Starts the alert-filter wizard for a new definition. Definitions already attached to the job
    ''' are removed from its choices: with three possible and one in use, two are offered. The item
    ''' is added only when the wizard returns True.
    ''' </summary>
    Public Sub AddAlertFilter()
        Dim AELogId As Integer


        Try
            AELogId = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Dim NewAlertDef = New AlertDefnItem(Nothing, m_JobId, 0, Me.Permissions, Me)
            For Each AlertDef As AlertDefnItem In m_AlertDefns
                Dim PossibleAlert As Integer = -1
                For I As Integer = 0 To NewAlertDef.PossibleAlertDefnsForFilter.Count - 1
                    If NewAlertDef.PossibleAlertDefnsForFilter(I).AlertDefnId = AlertDef.AlertDefnId Then
                        PossibleAlert = I
                        Exit For
                    End If
                Next
                If PossibleAlert <> -1 Then NewAlertDef.PossibleAlertDefnsForFilter.RemoveAt(PossibleAlert)
            Next
            If NewAlertDef.CreateWithWizard(True) Then
                m_AlertDefns.Add(NewAlertDef)
            End If
            RaiseHasChanges()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)

        Finally
            cSPI.MELRADEXExit(AELogId)
        End Try
    End Sub
    ''' <summary>
    ''' After confirmation deletes every filter of the given definition except those still in the
    ''' Add state, then reloads the list from the database.
    ''' </summary>
    Public Sub DeleteAlertFilters(ByVal AlertDef As AlertDefnItem)
        Dim AELogId As Integer


        Try
            AELogId = cSPI.MELRADEXEnter(ModuleName & ".DeleteAlertFilters")
            If Not g_WPFThemes.DisplayConfirm(String.Format("Are you sure you want to delete all the Alert Filters for the selected Alert Profile Name for this job?")) Then
                Exit Try
            End If
            For Each AlertFilter As AlertFilterItem In AlertDef.AlertFilters
                ' Filters in the Add state are skipped and disappear in the reload below.
                If Not AlertFilter.State = AlertFilter_States.Add Then AlertFilter.DeleteItem(True)
            Next
            LoadAlertFilters()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)

        Finally
            cSPI.MELRADEXExit(AELogId)
        End Try
    End Sub
    ''' <summary>
    ''' Recomputes the job's rights and pushes them to the rule set and each rule without reloading
    ''' rules; needs a loaded RuleSet.
    ''' </summary>
    Public Sub UpdatePermissions()
        Try
            Me.Permissions = cObjSecurity.EffectiveRights(DesktopFolderId, 0, _
                  m_RelationJobRow.RelationId, ((m_RelationJobRow.Flags And 2048) > 0), _
                  CurUserSecurityGroups)
            m_RuleSet.Permissions = Me.Permissions
            For Each RuleObj As TreeObjectItem In m_RuleSet.Rules
                RuleObj.Permissions = Me.Permissions
            Next
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)

        End Try
    End Sub
#Disable Warning BC42105, BC42106, BC42107, BC42309, BC40008 ' Functions without Return leave return value unset, ByRef param not Set, ByRef param not used later, XML Comments
End Class
End Namespace
#Enable Warning BC42105, BC42106, BC42107, BC42309, BC40008 ' Functions without Return leave return value unset, ByRef param not Set, ByRef param not used later, XML Comments
