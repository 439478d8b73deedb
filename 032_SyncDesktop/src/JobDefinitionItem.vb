' Represents one job step of a schedule as a tree node, tying a JobDefinitions database row (keyed
' by ScheduleId and JobStep, with the job id stored as RelationId) to a DesktopJobItem and showing
' that job's rules as child nodes. The constructors either take a ready job item, look one up from
' ids, or start from an existing row. SetOriginalValues resets the original and changed hashes,
' which later drive ApplyUpdates. ApplyUpdates creates the row on its first call or copies the
' changed JobStep, lets the job item apply its own changes into the same context, then adds or
' attaches the row; DbUpdateCompleted re-baselines the tracking afterwards. Rule set change events
' rebuild the child nodes through WrapRulesForJob until DeleteItem unhooks the handler.
#Region "Imports"

Imports System

Imports Telerik.Windows.Controls

Imports Microsoft.VisualBasic
Imports System.Collections.ObjectModel
Imports System.Data.Entity.Core


Imports WelreRix.EntityHelper

#End Region

Namespace SyncDesktop
Public Class JobDefinitionItem
    Inherits TreeObjectItem

#Region "Private Class Variables"
    ''' <summary>
    ''' Prefix for the enter/exit trace names; SetOriginalValues and LoadJobItem rewrite it to
    ''' include the job's object name once a job item is known.
    ''' </summary>
    Private ModuleName As String = "JobDefinitionItem"

    ''' <summary>
    ''' Nothing until a row is passed in, reloaded by UpdateFolderItem or created by the first
    ''' ApplyUpdates; ReleaseForReassignment sets it back to Nothing.
    ''' </summary>
    Private m_JobDefinitionsRow As SyncSQLDBLib.JobDefinition = Nothing
    ''' <summary>
    ''' True from CreateJobDefinitionsRow until a non-delete DbUpdateCompleted, and tells
    ''' ApplyUpdates to Add the row instead of attaching it as modified.
    ''' </summary>
    Private m_IsNewRecord As Boolean

    Private m_DesktopJobItem As DesktopJobItem = Nothing
    ''' <summary>
    ''' Written to the row's RelationId; LoadJobItem uses it to find the job.
    ''' </summary>
    Private m_JobId As Integer = 0
    ''' <summary>
    ''' ScheduleId and JobStep together identify the row in the delete command and in the
    ''' UpdateFolderItem query.
    ''' </summary>
    Private m_ScheduleId As Integer = 0
    Private m_JobStep As Short = 0
    ''' <summary>
    ''' Never written to the row: ApplyUpdates ignores its change key, and SetOriginalValues forces
    ''' it back to False.
    ''' </summary>
    Private m_RemovedFromSelectedJobs As Boolean

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Wraps an already built job item, so there is no database lookup here; the row stays Nothing,
    ''' and the first ApplyUpdates creates it from JobId, ScheduleId and JobStep.
    ''' </summary>
    Sub New(ParentFolder As TreeObjectItem, ParentDesktopFolder As DesktopFolder,
            JobStep As Short, ScheduleId As Integer, ByRef JobItem As DesktopJobItem)
        Dim ProcName As String = ModuleName & ".New (With JobItem)"
        Dim ProcEnterSw As Integer
        Try
            ProcEnterSw = cSPI.MELRADEXEnter(ProcName)

            IsSqlProtectionObject = JobItem.IsSqlProtectionObject
            FolderType = TreeObjectType.JobDefinitions
            Me.ParentFolder = ParentFolder
            Me.ParentDesktopFolder = ParentDesktopFolder
            m_DesktopFolderId = ParentDesktopFolder.DesktopFolderId
            MustRaiseParentHasChanges = True

            'copy db permissions in
            IsSyncEndpointObject = ParentFolder.IsSyncEndpointObject
            IsSqlProtectionObject = ParentFolder.IsSqlProtectionObject

            m_JobId = JobItem.JobId
            m_ScheduleId = ScheduleId
            m_JobStep = JobStep

            m_DesktopJobItem = JobItem

            ' Path name is "R" plus the relation id, e.g. relation id 42 gives "R42".
            PathName = "R" & JobItem.RelationJobsRow.RelationId.ToString

            Permissions = JobItem.Permissions

            ' Runs after the id fields are set; with no row it keeps those values and caches
            ' JobStep as the unchanged baseline.
            SetOriginalValues()

            ' Every rule set change rebuilds the child rule nodes; DeleteItem removes this
            ' handler.
            AddHandler m_DesktopJobItem.RuleSet.RuleSetChanged, AddressOf RuleSetChangedRaised
            WrapRulesForJob()

        Catch ex As Exception
            SPI_AssertNotify(ex)
            ' Rethrown after notification so the caller sees the failed construction; Finally
            ' still pairs the Enter with its Exit.
            Throw
        Finally
            cSPI.MELRADEXExit(ProcEnterSw)

        End Try
    End Sub

    ''' <summary>
    ''' Builds the node from ids alone; LoadJobItem finds or builds the job item and subscribes to
    ''' its rule set, and PathName is set only when a job was found.
    ''' </summary>
    Sub New(ParentFolder As TreeObjectItem, ParentDesktopFolder As DesktopFolder, JobId As Integer, ScheduleId As Integer, JobStep As Short)
        Dim ProcName As String = ModuleName & ".New (Create)"
        Dim ProcEnterSw As Integer
        Try
            ProcEnterSw = cSPI.MELRADEXEnter(ProcName)

            IsSqlProtectionObject = IsSqlProtectionObject
            FolderType = TreeObjectType.JobDefinitions
            Me.ParentFolder = ParentFolder
            Me.ParentDesktopFolder = ParentDesktopFolder
            m_DesktopFolderId = ParentDesktopFolder.DesktopFolderId
            MustRaiseParentHasChanges = True

            'copy db permissions in
            IsSyncEndpointObject = ParentFolder.IsSyncEndpointObject
            IsSqlProtectionObject = ParentFolder.IsSqlProtectionObject

            m_JobId = JobId
            m_ScheduleId = ScheduleId
            m_JobStep = JobStep

            ' Must come before LoadJobItem, which reads m_JobId and also sets the name and
            ' permissions.
            SetOriginalValues()
            LoadJobItem()

            If JobItem IsNot Nothing Then
                PathName = "R" & JobItem.RelationJobsRow.RelationId.ToString

            End If

            WrapRulesForJob()

        Catch ex As Exception
            SPI_AssertNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(ProcEnterSw)

        End Try
    End Sub

    ''' <summary>
    ''' Starts from an existing row, whose values replace the fields when SetOriginalValues runs.
    ''' </summary>
    Sub New(ByRef JobDefinitionRow As SyncSQLDBLib.JobDefinition, ParentFolder As TreeObjectItem, ParentDesktopFolder As DesktopFolder)
        Dim ProcName As String = ModuleName & ".New (Existing)"
        Dim ProcEnterSw As Integer
        Try
            ProcEnterSw = cSPI.MELRADEXEnter(ProcName)

            m_JobDefinitionsRow = JobDefinitionRow

            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(m_JobDefinitionsRow.ToString)
            End If

            'copy db permissions in
            IsSyncEndpointObject = ParentFolder.IsSyncEndpointObject
            IsSqlProtectionObject = ParentFolder.IsSqlProtectionObject

            FolderType = TreeObjectType.JobDefinitions
            Me.ParentFolder = ParentFolder
            Me.ParentDesktopFolder = ParentDesktopFolder
            m_DesktopFolderId = ParentDesktopFolder.DesktopFolderId

            MustRaiseParentHasChanges = True

            ' Must precede LoadJobItem because m_JobId is only filled from the row's RelationId
            ' here.
            SetOriginalValues()
            LoadJobItem()

            If JobItem IsNot Nothing Then
                PathName = "R" & JobItem.RelationJobsRow.RelationId.ToString

            End If

            WrapRulesForJob()

        Catch ex As Exception
            SPI_AssertNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(ProcEnterSw)

        End Try
    End Sub

#End Region

#Region "Properties"
    Public ReadOnly Property JobId As Integer
        Get
            JobId = m_JobId

        End Get
    End Property

    Public ReadOnly Property ScheduleId As Integer
        Get
            ScheduleId = m_ScheduleId

        End Get
    End Property

    Public Property JobItem As DesktopJobItem
        Get
            JobItem = m_DesktopJobItem

        End Get
        Set(ByVal value As DesktopJobItem)
            m_DesktopJobItem = value

        End Set
    End Property

    Public Property JobStep As Short
        Get
            JobStep = m_JobStep

        End Get
        Set(ByVal value As Short)
            ' Assigning the same value raises no change notification.
            If m_JobStep <> value Then
                m_JobStep = value
                OnPropertyChanged("JobStep")

            End If

        End Set
    End Property

    Public Property RemovedFromSelectedJobs As Boolean
        Get
            RemovedFromSelectedJobs = m_RemovedFromSelectedJobs

        End Get
        Set(ByVal value As Boolean)
            If m_RemovedFromSelectedJobs <> value Then
                m_RemovedFromSelectedJobs = value
                OnPropertyChanged("RemovedFromSelectedJobs")

            End If

        End Set
    End Property

    ''' <summary>
    ''' A change only inside the job item also counts, which makes ApplyUpdates attach this row as
    ''' modified and stamp its alter date and user.
    ''' </summary>
    Public Overrides ReadOnly Property HasChanges As Boolean
        Get
            HasChanges = MyBase.HasChanges OrElse
                         (JobItem IsNot Nothing AndAlso JobItem.HasChanges)

        End Get
    End Property

    Public Overrides ReadOnly Property HasErrors As Boolean
        Get
            HasErrors = MyBase.HasErrors OrElse
                        (JobItem IsNot Nothing AndAlso JobItem.HasErrors)
        End Get
    End Property

#End Region

#Region "Public Method"
    ''' <summary>
    ''' With a passed context the caller owns saving and DbUpdateCompleted; without one, a context
    ''' is created, saved and disposed here.
    ''' </summary>
    Public Overrides Sub ApplyUpdates(Optional ByVal PassedContext As SyncSQLDBLib.SureSyncEntities = Nothing)
        Dim ProcName As String = ModuleName & ".ApplyUpdates"
        Dim ProcEnterSw As Integer
        Dim TheContext As SyncSQLDBLib.SureSyncEntities = PassedContext
        Dim NeedSave As Boolean

        Try
            ProcEnterSw = cSPI.MELRADEXEnter(ProcName)

            ' A deleted item writes nothing and raises no change notification.
            If IsDeleted Then
                'this object has already been deleted...we should not be here 
                Return

            End If

            If TheContext Is Nothing Then
                TheContext = cSyncDBAccess.CreateDBContext
            End If

            NeedSave = False

            ' On this first-call path the changed hash is not examined; the new row already takes
            ' the current JobStep.
            If m_JobDefinitionsRow Is Nothing Then
                'this is the first call to ApplyUpdates 
                'we have not really created a db row for anything yet 
                '  so we have to lay the groundwork here
                'create a JobDefinitions row
                CreateJobDefinitionsRow(m_JobId, m_ScheduleId, m_JobStep)
            Else
                'we already have a JobDefinitions row but we still need to see if we have changes
                For Each ChangedKey As String In m_ChangedHash.Keys
                    'now check if this is a real change
                    Select Case ChangedKey.ToLower
                        ' Only JobStep is copied onto the row; every changed key, including
                        ' removedfromselectedjobs, still sets NeedSave.
                        Case "jobstep"
                            m_JobDefinitionsRow.JobStep = m_JobStep

                        Case "removedfromselectedjobs"
                            '// do nothing

                        Case Else
                    End Select

                    NeedSave = True

                Next

            End If

            ' The job item writes into the same context, so both are saved by one SaveChanges.
            If JobItem IsNot Nothing AndAlso JobItem.HasChanges Then
                JobItem.ApplyUpdates(TheContext)

                NeedSave = True
            End If

            ' Example: the first ApplyUpdates after the first constructor creates the row, adds it
            ' here, and saves it when no context was passed.
            If m_IsNewRecord Then
                'this is a brand new row
                TheContext.JobDefinitions.Add(m_JobDefinitionsRow)

                m_JobDefinitionsRow.AlterDate = Date.UtcNow
                m_JobDefinitionsRow.AlterUser = UserAndMachineNames

                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg("Adding: " & m_JobDefinitionsRow.ToString)
                End If

                NeedSave = True

            ElseIf HasChanges Then
                'this is an existing row with changes
                TheContext.JobDefinitions.Attach(m_JobDefinitionsRow)
                ' Marking the entity Modified updates every column of the row, not only the
                ' changed ones.
                TheContext.Entry(m_JobDefinitionsRow).State = Entity.EntityState.Modified

                m_JobDefinitionsRow.AlterDate = Date.UtcNow
                m_JobDefinitionsRow.AlterUser = UserAndMachineNames

                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg("Updating: " & m_JobDefinitionsRow.ToString)
                End If

                NeedSave = True

            End If
            ' With a passed context nothing is saved, m_IsNewRecord stays True, and the tracking
            ' hashes keep their entries until the caller calls DbUpdateCompleted.
            If NeedSave AndAlso PassedContext Is Nothing Then
                cSyncDBAccess.SaveChanges(TheContext)

                'since we created and inserted the new row then tell the item that the update completed
                DbUpdateCompleted(UpdateType.Update)

            End If

            'raiseHasChanges
            RaiseHasChanges()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            ' Only a context created by this method is disposed.
            If PassedContext Is Nothing AndAlso TheContext IsNot Nothing Then TheContext.Dispose()
            cSPI.MELRADEXExit(ProcEnterSw)

        End Try

    End Sub

    ''' <summary>
    ''' Forwards to the job item only when it has changes, turning the type into Delete if this node
    ''' is deleted; for non-delete updates it clears the new-record flag and re-baselines the
    ''' tracking.
    ''' </summary>
    Public Overrides Sub DbUpdateCompleted(UpdatePerformed As UpdateType, Optional SkipObjectChanges As Boolean = False)
        Try
            If JobItem IsNot Nothing AndAlso JobItem.HasChanges Then
                Dim ParentUpdateType As UpdateType = UpdatePerformed

                If IsDeleted Then ParentUpdateType = UpdateType.Delete

                JobItem.DbUpdateCompleted(ParentUpdateType)

            End If

            'now tell everyone else of the official changes
            If UpdatePerformed <> UpdateType.Delete Then
                m_IsNewRecord = False
                ' SetOriginalValues clears this hash as well.
                m_ChangedHash.Clear()
                SetOriginalValues()

            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            'raiseHasChanges
            RaiseHasChanges()

        End Try

    End Sub

    ''' <summary>
    ''' Attach followed by Remove marks the row as deleted in the caller's context, and nothing is
    ''' saved here, so the caller must save. JobStep then becomes 0 and the row becomes Nothing, so
    ''' the next ApplyUpdates creates a fresh row.
    ''' </summary>
    Public Sub ReleaseForReassignment(EntitiesContext As SyncSQLDBLib.SureSyncEntities)
        Dim ProcName As String = ModuleName & ".ReleaseForReassignment"
        Dim ProcEnterSw As Integer
        Try
            ProcEnterSw = cSPI.MELRADEXEnter(ProcName)

            'Step 2: release the row from the context
            If m_JobDefinitionsRow IsNot Nothing Then
                '// first release the JobDefinitionRow object from the EntitiesContext
                EntitiesContext.JobDefinitions.Attach(m_JobDefinitionsRow)
                EntitiesContext.JobDefinitions.Remove(m_JobDefinitionsRow)
                m_JobDefinitionsRow = Nothing
            End If

            RemovedFromSelectedJobs = False
            ' Goes through the property, so a change notification fires; SetOriginalValues below
            ' then makes 0 the baseline, and with no row it keeps that value.
            JobStep = 0
            'Step 3: now reapply the rule with the same value but make sure the orghash properly has it
            SetOriginalValues()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw

        Finally
            cSPI.MELRADEXExit(ProcEnterSw)

        End Try

    End Sub

    ''' <summary>
    ''' Returns True when the row is Nothing or was deleted, False when an exception occurs or a
    ''' forced job item delete fails.
    ''' </summary>
    Public Overrides Function DeleteItem(Optional ForceDelete As Boolean = False,
                                         Optional PassedContext As SyncSQLDBLib.SureSyncEntities = Nothing) As Boolean
        Dim ProcName As String = ModuleName & ".DeleteItem"
        Dim ProcEnterSw As Integer

        DeleteItem = False

        Try
            ProcEnterSw = cSPI.MELRADEXEnter(ProcName)

            If m_JobDefinitionsRow IsNot Nothing Then
                ' Deferred path: the row is marked deleted in the caller's context and removed
                ' only when the caller saves.
                If PassedContext IsNot Nothing AndAlso ForceDelete = False Then
                    'we are using the passedContext to defer the deletion
                    'make sure that the rule is properly attached 
                    PassedContext.JobDefinitions.Attach(m_JobDefinitionsRow)
                    '  Delete
                    PassedContext.JobDefinitions.Remove(m_JobDefinitionsRow)

                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("Deleting: " & m_JobDefinitionsRow.ToString)
                    End If

                Else
                    'an alternative way to delete a job is to use a direct Sql query since the row is a child of the RelationJobs node 

                    '// JobDefinition is actually a child of a RelationJob and is technically part of the Job Definition
                    '// but it is in the DB in a table that does not have a parent child relationship. So, when we delete
                    '// it, since there are no parent/child relationships to drop the row, we have to use a
                    '// SQL command to actually remove the row from the database

                    Using DeleteContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext()
                        ' Runs immediately in its own context; @P0 and @P1 are bound to the row's
                        ' ScheduleId and JobStep, so every row with that pair is deleted.
                        cSyncDBAccess.ExecuteSqlCommand(DeleteContext, "Delete JobDefinitions Where ScheduleId=@P0 " &
                                                                                    " and JobStep=@P1 ",
                                                                        m_JobDefinitionsRow.ScheduleId,
                                                                        m_JobDefinitionsRow.JobStep)
                    End Using

                    If Not IsSureSyncObject Then
                        ' Only a forced delete also deletes the job item, and only for
                        ' non-SureSync objects; if that fails the function exits with False and
                        ' the rule set handler stays attached.
                        If ForceDelete AndAlso JobItem IsNot Nothing Then
                            If JobItem.DeleteItem(True) = False Then
                                Exit Function

                            End If

                        End If

                    End If

                End If

            End If

            'we made it this far
            If m_DesktopJobItem IsNot Nothing Then
                RemoveHandler m_DesktopJobItem.RuleSet.RuleSetChanged, AddressOf RuleSetChangedRaised
            End If
            DeleteItem = True

        Catch ex As Exception
            ' Not rethrown: the error is reported and the function returns False.
            g_WPFThemes.DebugNotify(ex)

        Finally
            cSPI.MELRADEXExit(ProcEnterSw)

        End Try

    End Function

    ''' <summary>
    ''' The base reverts this node first; the job item's changes are cancelled only for non-SureSync
    ''' objects.
    ''' </summary>
    Public Overrides Sub CancelUpdates()
        Try
            MyBase.CancelUpdates()

            If Not IsSureSyncObject AndAlso
                JobItem IsNot Nothing AndAlso
                JobItem.HasChanges Then
                JobItem.CancelUpdates()

            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' This node has no wizard; any call throws.
    ''' </summary>
    Public Overrides Function RunWizard(ByRef WizNav As WizardNavigation) As Object
        Throw New NotSupportedException()

    End Function

#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Clears both hashes and, when a row exists, replaces the fields with its values, so an
    ''' unsaved JobStep is lost. It then caches JobStep and a forced False for
    ''' RemovedFromSelectedJobs as the baseline; Finally raises CanUpdate even on error.
    ''' </summary>
    Protected Overrides Sub SetOriginalValues(Optional IsNewItem As Boolean = False, Optional RaiseChangeEvents As Boolean = False)
        Dim ProcName As String = ModuleName & ".SetOriginalValues"
        Dim ProcEnterSw As Integer
        Try
            ProcEnterSw = cSPI.MELRADEXEnter(ProcName)

            'Reset the original column may change after refresh
            m_OriginalHash.Clear()
            m_ChangedHash.Clear()

            If m_JobDefinitionsRow IsNot Nothing Then
                m_JobStep = m_JobDefinitionsRow.JobStep
                m_JobId = m_JobDefinitionsRow.RelationId
                m_ScheduleId = m_JobDefinitionsRow.ScheduleId

            End If

            If m_DesktopJobItem IsNot Nothing Then
                m_ObjectName = m_DesktopJobItem.ObjectName
                ModuleName = String.Format("JobDefinitionItem[{0}]", m_ObjectName)
                m_ObjectDescription = m_DesktopJobItem.ObjectDescription
            End If

            CacheOriginalPropertyValue(NameOf(JobStep), RaiseChangeEvents)
            m_RemovedFromSelectedJobs = False
            CacheOriginalPropertyValue(NameOf(RemovedFromSelectedJobs), RaiseChangeEvents)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw

        Finally
            OnPropertyChanged("CanUpdate", True)
            cSPI.MELRADEXExit(ProcEnterSw)

        End Try

    End Sub

    ''' <summary>
    ''' Reloads the row by ScheduleId and JobStep, then refreshes the job item or tries to load it,
    ''' and returns Nothing on every path.
    ''' </summary>
    Public Overrides Function UpdateFolderItem(ObjectChange As ZendaTec.ObjectChange) As TreeObjectItem
        Dim ProcName As String = ModuleName & ".UpdateFolderItem"
        Dim ProcEnterSw As Integer
        UpdateFolderItem = Nothing
        Try
            ProcEnterSw = cSPI.MELRADEXEnter(ProcName)

            If cSPI.cMELRADEXLog.LogIsActive AndAlso JobItem IsNot Nothing Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("RelationId={0}, for JobName={1}", JobId, JobItem.ObjectName) & Environment.NewLine &
                                  ObjectChange.ToString)
            End If

            Dim TheContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext()

            Using TheContext
                m_JobDefinitionsRow = ExecuteLinqQuery(
                    Function()
                        ' AsNoTracking leaves the row detached, so ApplyUpdates, DeleteItem and
                        ' ReleaseForReassignment can attach it to their own context;
                        ' FirstOrDefault gives Nothing when no row matches.
                        Dim EntitySet = (From r In TheContext.JobDefinitions.AsNoTracking
                                        Where r.ScheduleId = ScheduleId AndAlso r.JobStep = JobStep
                                        Select r).FirstOrDefault
                        Return EntitySet
                    End Function, "m_JobDefinitionsRow")

            End Using

            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg("Updated m_JobDefinitionsRow")
            End If

            'and then look for our child
            If JobItem IsNot Nothing Then
                JobItem.UpdateFolderItem(ObjectChange)
            Else
                'we dont' have a real Job associated with this job definition
                '  but, still need to build the RelationId
                LoadJobItem()
                WrapRulesForJob()
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            OnPropertyChanged("CanUpdate", True)
            cSPI.MELRADEXExit(ProcEnterSw)

        End Try

    End Function

    ''' <summary>
    ''' Flags start at zero; the row is not put in any context here, and ApplyUpdates adds it
    ''' because m_IsNewRecord is set.
    ''' </summary>
    Private Sub CreateJobDefinitionsRow(JobId As Integer, ScheduleId As Integer, JobStep As Short)
        Try
            'Create a JobDefinitions row
            m_JobDefinitionsRow = New SyncSQLDBLib.JobDefinition

            With m_JobDefinitionsRow
                .Flags = 0

                .JobStep = JobStep
                .AlterDate = Date.UtcNow
                .AlterUser = UserAndMachineNames
                .RelationId = JobId
                .ScheduleId = ScheduleId

            End With
            m_IsNewRecord = True

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw

        End Try

    End Sub

    Private Sub LoadJobItem()
        Dim ProcName As String = ModuleName & ".LoadJobItem"
        Dim ProcEnterSw As Integer
        Try
            ProcEnterSw = cSPI.MELRADEXEnter(ProcName)

            ' SureSync objects take the job item from the loaded folder set; others build it from
            ' their RelationJobs row.
            If IsSureSyncObject Then
                m_DesktopJobItem = ParentDesktopFoldersSet.GetJobItem(m_JobId)
            Else
                Dim TheContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext()
                Using TheContext
                    'Now create the root row of relationJob definition so that we can build the relationJob Item
                    Dim RelRoot As SyncSQLDBLib.RelationJob = ExecuteLinqQuery(Function()
                                                                                   Dim EntitySet = From r In TheContext.RelationJobs.AsNoTracking
                                                                                                   Where r.RelationId = m_JobId AndAlso (r.Flags And 524288) = 0
                                                                                                   Select r
                                                                                   Return EntitySet.FirstOrDefault
                                                                               End Function, "RelRoot")

                    If RelRoot IsNot Nothing Then
                        ' The new DesktopJobItem is given this node as its parent.
                        m_DesktopJobItem = New DesktopJobItem(RelRoot, ParentDesktopFolder, Me)
                    End If
                End Using
            End If

            If m_DesktopJobItem IsNot Nothing Then
                m_ObjectName = m_DesktopJobItem.ObjectName
                ModuleName = String.Format("JobDefinitionItem[{0}]", m_ObjectName)
                m_ObjectDescription = m_DesktopJobItem.ObjectDescription
                Permissions = m_DesktopJobItem.Permissions

                ' Each found job item is subscribed here; DeleteItem removes the handler.
                AddHandler m_DesktopJobItem.RuleSet.RuleSetChanged, AddressOf RuleSetChangedRaised
            Else
                ' Without a job item the node shows the message text from SPI_Msg instead of a job
                ' name.
                m_ObjectName = SPI_Msg(6006)

            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw

        Finally
            cSPI.MELRADEXExit(ProcEnterSw)

        End Try

    End Sub

    ''' <summary>
    ''' Errors are reported but not rethrown, so an error in the rebuild does not stop the event.
    ''' </summary>
    Private Sub RuleSetChangedRaised(ByVal RuleSet As RuleSet)
        Try
            WrapRulesForJob()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)

        End Try
    End Sub

    Private Sub WrapRulesForJob()
        Dim ProcName As String = ModuleName & ".WrapRulesForJob"
        Dim ProcEntersw As Integer
        ' The expansion state is saved before the children are rebuilt and restored in Finally.
        Dim wasExpanded As Boolean = IsExpanded

        Try
            ProcEntersw = cSPI.MELRADEXEnter(ProcName)

            ' Returns before clearing, so a node without a job item keeps its current children.
            If m_DesktopJobItem Is Nothing Then
                'there is no job item...there is nothing to show here
                Exit Sub

            End If

            ' Goes through the FolderObjects property, so for a sync endpoint with a job item this
            ' clears and fills the job item's own collection.
            FolderObjects.Clear()

            ' SQL protection nodes keep an empty child list.
            If IsSqlProtectionObject Then
                'we have a JobStep - but only show the one step that we need
                Exit Sub

            End If

            '// For a Rule Job only, load the selected rule information for the table
            If m_DesktopJobItem.RuleSet IsNot Nothing AndAlso
               m_DesktopJobItem.RuleSet.Rules IsNot Nothing Then

                For Each TheRule As DesktopRuleItem In m_DesktopJobItem.RuleSet.Rules
                    ' One wrapper per rule, each with this node as its parent.
                    Dim NewItem As New DesktopRuleWrapper(Me, ParentDesktopFolder, TheRule)

                    'always add them in since we will filter them off in the combo box control
                    FolderObjects.Add(NewItem)

                Next

            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw

        Finally
            IsExpanded = wasExpanded

            OnPropertyChanged("CanUpdate", True)
            cSPI.MELRADEXExit(ProcEntersw)

        End Try

    End Sub

    ''' <summary>
    ''' No input checks run for this node.
    ''' </summary>
    Public Overrides Sub ValidateInput(TabType As UIPropertyTabs)

    End Sub

    ''' <summary>
    ''' No property checks run, so no errors are added here.
    ''' </summary>
    Protected Overrides Sub ValidateProperty(PropName As String)

    End Sub
#End Region

#Region "TreeObjectItem Overrides"

    Public Overrides Property FolderObjects As ObservableCollection(Of TreeObjectItem)
        Get
            ' Sync endpoint nodes that have a job item show the job item's own child collection;
            ' the setter always writes to the base collection.
            If IsSyncEndpointObject AndAlso JobItem IsNot Nothing Then
                'this node represent a real job as a child - so use the real JobItem's rule conditions
                FolderObjects = JobItem.FolderObjects
            Else
                FolderObjects = MyBase.FolderObjects
            End If

        End Get
        Set(value As ObservableCollection(Of TreeObjectItem))
            MyBase.FolderObjects = value

        End Set
    End Property

#End Region

End Class
End Namespace
