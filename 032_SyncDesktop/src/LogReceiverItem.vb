' Wraps one Schedule row as a read-only log receiver node in the desktop tree. The constructor
' sets the node's flags, path and security, then fills its cached fields through
' SetOriginalValues. UpdateFolderItem re-reads the row and runs SetOriginalValues again, this time
' raising change events. DeleteItem refuses when the node is busy, asks the user to confirm,
' deletes the row, removes the node from its parent and broadcasts the deletion. Status is worked
' out from the row's status text and shown to the UI as Running, Held or Done.
#Region "Imports"

Imports System.Data
Imports LandaRia.MELRADEXBase
Imports ElvaVo
Imports ElvaVo.MELRADEXEnums
Imports ZendaTec
Imports SyncSQLDBLib
Imports WelreRix.EntityHelper

#End Region
Namespace SyncDesktop
''' <summary>
''' Most displayed values are copied out of m_SchedulesRow, so they only change when
''' SetOriginalValues runs.
''' </summary>
Public Class LogReceiverItem
    Inherits TreeObjectItem

#Region "Class Variables"

    Private Const ModuleName As String = "LogReceiverItem"
    ''' <summary>
    ''' The row every cached value is copied from. UpdateFolderItem replaces it whenever a fresh
    ''' copy is found.
    ''' </summary>
    Private m_SchedulesRow As Schedule = Nothing
    ''' <summary>
    ''' Set only by UpdateScheduleStatus. It stays Unknown if that method never runs or fails.
    ''' </summary>
    Private m_Status As JobObjectStatus = JobObjectStatus.Unknown
    Private m_ExecId As Integer = 0
    Private m_BusyAgentId As Integer
    Private m_BusyMachine As String = ""
    ''' <summary>
    ''' A copy taken in SetOriginalValues, so it stays 0 when the constructor exits early for lack
    ''' of View permission.
    ''' </summary>
    Private m_ScheduleId As Integer
#End Region

    ''' <summary>
    ''' Instantiates a LogReceiverItem from an existing schedule row.
    ''' </summary>
    Public Sub New(ByRef row As Schedule,
                   ParentDesktopFolder As DesktopFolder,
                   ParentFolder As TreeObjectItem)
        Dim saveTrace As Integer

        Try
            saveTrace = cSPI.MELRADEXEnter("LogReceiverItem.New (Existing Schedule)", EnterExitTraceLevels.Entry_Exit)
            Me.FolderType = TreeObjectItem.TreeObjectType.LogReceiver
            Me.ParentDesktopFolder = ParentDesktopFolder
            Me.ParentFolder = ParentFolder
            Me.m_DesktopFolderId = ParentDesktopFolder.DesktopFolderId
            ' Each flag is tested with a bitwise And, so any other bits set in Flags do not affect
            ' the result.
            Me.IsSqlProtectionObject = (row.Flags And SObjectFlags.SqlProtected) <> 0
            Me.IsSyncEndpointObject = (row.Flags And SObjectFlags.SyncEndpoint) <> 0
            Me.m_SchedulesRow = row

            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(Me.m_SchedulesRow.ToString)

            ' Builds the path from the schedule id; schedule 42 gives "S42".
            Me.PathName = "S" & Me.m_SchedulesRow.ScheduleId.ToString

            LoadSecurity((Me.m_SchedulesRow.Flags And SObjectFlags.Inheritance) <> 0, 0, row.ScheduleId)
            ' Rights are computed for this schedule inside its desktop folder, using the
            ' schedule's inheritance bit and the current user's security groups.
            Me.Permissions = cObjSecurity.EffectiveRights(Me.m_SchedulesRow.DesktopFolderId, Me.m_SchedulesRow.ScheduleId, 0,
                                                         ((Me.m_SchedulesRow.Flags And SObjectFlags.Inheritance) > 0),
                                                          CurUserSecurityGroups)
            ' Without the View bit, the constructor skips value caching and tab setup. Name,
            ' description and ids keep their defaults, though the Finally block still closes the
            ' trace.
            If (Me.Permissions And SObjectPermissions.View) = 0 Then Exit Sub
            Me.SetOriginalValues()
            Me.SetUIProperties()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            ' Rethrows after notifying, so the caller still sees the construction fail.
            Throw
        Finally
            cSPI.MELRADEXExit(saveTrace) 'Always runs even when exception thrown in try block
        End Try

    End Sub

#Region "Properties used by UI"
    ''' <summary>
    ''' Gets the current status of the schedule (read only).
    ''' </summary>
    Public ReadOnly Property Status As JobObjectStatus
        Get
            Status = m_Status
        End Get
    End Property
#End Region

#Region "Public Properties"
    Public ReadOnly Property BusyAgentId As Integer
        Get
            Return Me.m_BusyAgentId
        End Get
    End Property

    ''' <summary>
    ''' Reads the current row directly, unlike ScheduleId, so it reflects a freshly loaded row even
    ''' before SetOriginalValues runs.
    ''' </summary>
    Public ReadOnly Property BusyJobId As Guid
        Get
            Return Me.m_SchedulesRow.BusyJobId
        End Get
    End Property

    Public ReadOnly Property ScheduleId As Integer
        Get
            Return Me.m_ScheduleId
        End Get
    End Property

    Public ReadOnly Property ExecId As Integer
        Get
            Return Me.m_ExecId
        End Get
    End Property

    ''' <summary>
    ''' Only Busy and Hold have their own text. Success, Ready, BetweenSchedules and Unknown all
    ''' show as "Done".
    ''' </summary>
    Public ReadOnly Property StatusOfSchedule As String
        Get
            If Me.Status = JobObjectStatus.Busy Then
                Return "Running"
            ElseIf Me.Status = JobObjectStatus.Hold Then
                Return "Held"
            Else
                Return "Done"
            End If

        End Get
    End Property

#End Region

#Region "Public Methods"

    Public Overrides Sub ApplyUpdates(Optional PassedContext As SureSyncEntities = Nothing)
        Throw New NotImplementedException
    End Sub
    Public Overrides Sub DbUpdateCompleted(UpdatePerformed As UpdateType, Optional SkipObjectChanges As Boolean = False)
        Throw New NotImplementedException()
    End Sub
    Public Overrides Sub ValidateInput(TabType As UIPropertyTabs)
        'No need to validate input as it is all read only
    End Sub


#End Region

#Region "Protected Methods"

    Protected Overrides Sub SetOriginalValues(Optional IsNewItem As Boolean = False, Optional RaiseChangeEvents As Boolean = False)
        Dim saveTrace As Integer

        Try
            saveTrace = cSPI.MELRADEXEnter("LogReceiverItem.SetOriginalValues", EnterExitTraceLevels.Entry_Exit)

            ' Both hashes are cleared so that originals and changes describe only the current row.
            ' Each field is assigned before it is cached, because the cache records the field's
            ' value at that moment.
            Me.m_OriginalHash.Clear()
            Me.m_ChangedHash.Clear()
            Me.m_SecurityIsInherited = (Me.m_SchedulesRow.Flags And SObjectFlags.Inheritance) <> 0
            CacheOriginalPropertyValue("SecurityIsInherited", RaiseChangeEvents)
            Me.m_ObjectName = Me.m_SchedulesRow.ScheduleName
            CacheOriginalPropertyValue("ObjectName", RaiseChangeEvents)
            Me.m_ObjectDescription = Me.m_SchedulesRow.Description
            CacheOriginalPropertyValue("ObjectDescription", RaiseChangeEvents)
            ' These values are copied without calling CacheOriginalPropertyValue, so they are not
            ' tracked as original values.
            Me.m_ExecId = Me.m_SchedulesRow.ExecId
            Me.m_BusyAgentId = Me.m_SchedulesRow.BusyAgentId
            Me.m_BusyMachine = Me.m_SchedulesRow.BusyMachine
            Me.m_ScheduleId = Me.m_SchedulesRow.ScheduleId
            ' Must run after the row is in place, because the status is derived from the row's
            ' status text.
            Me.UpdateScheduleStatus()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(saveTrace) 'Always runs even when exception thrown in try block
        End Try
    End Sub

    Protected Overrides Sub ValidateProperty(PropName As String)
        Throw New NotImplementedException
    End Sub
#End Region

#Region "Overrides"
    Public Overrides Function UpdateFolderItem(ArgClass As ObjectChange) As TreeObjectItem
        Dim saveTrace As Integer
        ' Never assigned, so this method always returns Nothing.
        Dim retVal As TreeObjectItem = Nothing

        Try
            saveTrace = cSPI.MELRADEXEnter("LogReceiverItem.UpdateFolderItem", EnterExitTraceLevels.Entry_Exit)

            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(ArgClass.ToString)

            'Read the latest schedule from the database
            Using DbCtx As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                ' The row is re-read by the current row's id with no tracking, and when found it
                ' replaces the cached row before SetOriginalValues copies from it.
                Dim freshRow As Schedule = ExecuteLinqQuery(Function() (From r In DbCtx.Schedules.AsNoTracking Where r.ScheduleId = m_SchedulesRow.ScheduleId Select r).FirstOrDefault, "m_SchedulesRow")
                ' If the schedule is no longer found, the old row is kept and the values are
                ' rebuilt from it.
                If freshRow IsNot Nothing Then m_SchedulesRow = freshRow
            End Using

            ' RaiseChangeEvents is set so that bound UI elements see the refreshed name,
            ' description and inheritance values.
            Me.SetOriginalValues(RaiseChangeEvents:=True)
        Catch ex As Exception
            ' Unlike the constructor, this method swallows the exception, so a failed refresh
            ' leaves the previous values in place.
            g_WPFThemes.DebugNotify(ex)
        Finally
            ' The Finally block raises these notifications even when the refresh failed, so the UI
            ' always re-reads them.
            Me.OnPropertyChanged("StatusOfSchedule")
            Me.OnPropertyChanged("PropTypeImage")
            Me.OnPropertyChanged("CanUpdate")
            cSPI.MELRADEXExit(saveTrace)
        End Try

        Return retVal

    End Function

    Public Overrides Function RunWizard(ByRef WizNav As WizardNavigation) As Object
        Throw New NotImplementedException
    End Function


    Public Overrides Function DeleteItem(Optional ForceDelete As Boolean = False, Optional PassedContext As SureSyncEntities = Nothing) As Boolean
        Dim saveTrace As Integer
        Dim DelRet As Boolean = False

        Try
            saveTrace = cSPI.MELRADEXEnter("LogReceiverItem.DeleteItem", EnterExitTraceLevels.Entry_Exit)

            ' Uses the cached status, which is only as current as the last SetOriginalValues call.
            If Status = JobObjectStatus.Busy Then
                g_WPFThemes.DisplayAlert(String.Format("You can't delete Log Receiver {0}.  It is busy.", Me.ObjectName))
                ' Exit Try goes straight to the Finally block, so DelRet stays False.
                Exit Try
            End If

            If Not g_WPFThemes.DisplayConfirm(
                String.Format("Are you sure you want to delete Log Receiver {0}",
                                          Me.ObjectName)) Then Exit Try

            ' The tree entry is removed after the row is deleted. If the delete throws, the
            ' exception is reported below and the method returns False.
            Using dbctx As SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)
                ' The schedule id is passed as parameter @P0 rather than joined into the SQL text.
                cSyncDBAccess.ExecuteSqlCommand(dbctx, "Delete Schedules Where ScheduleId=@P0 ", Me.m_SchedulesRow.ScheduleId)
            End Using

            ' Runs only after the delete returns without an exception, so a failed delete leaves
            ' the node in the tree.
            Me.ParentFolder.RemoveChildObject(Me)

            Me.IsDeleted = True  ' No return value check and we know for sure it worked.

            ' Tells other listeners that this schedule was deleted. The record carries no job key,
            ' rule or relation, and uses DBDateZero for the next execution.
            SendChangeRec(New ObjectChange() With {
                .Flags = ObjectChange.ObjChangeFlags.DeleteChildrenWizard + ObjectChange.ObjChangeFlags.DeletedCLSItem,
                .FolderId = Me.DesktopFolderId,
                .NextExecution = DBDateZero,
                .PropertyType = PropertyPageTypes.Schedule,
                .RelationId = 0,
                .RuleNumber = 0,
                .ScheduleId = Me.m_SchedulesRow.ScheduleId,
                .JobKey = Guid.Empty
                })


            DelRet = True

        Catch dbce As DBConcurrencyException
            ' Concurrency failures are attached through SPI_AssertErrAttach and any other error is
            ' reported through DebugNotify. Either way the method returns False.
            SPI_AssertErrAttach(dbce)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(saveTrace)
        End Try

        Return DelRet

    End Function

#End Region

#Region "UI Management"
    Private Sub SetUIProperties()
        ' Only the General tab is shown, since every value here is read-only.
        UIPropertyControls.Add(UIPropertyTabs.General)
    End Sub

#End Region

#Region "Internal Methods"

    Private Sub UpdateScheduleStatus()
        Try
            ' The status text is upper-cased with the invariant culture before matching, so the
            ' text's casing doesn't matter when the constants are upper-case. A Nothing status
            ' throws here; the handler catches it, m_Status keeps its previous value and no
            ' notifications are raised.
            Select Case Me.m_SchedulesRow.Status.ToUpperInvariant
                Case SureSyncEnums.ScheduleStatus_Hold
                    Me.m_Status = JobObjectStatus.Hold

                Case SureSyncEnums.ScheduleStatus_Busy
                    Me.m_Status = JobObjectStatus.Busy

                Case SureSyncEnums.ScheduleStatus_Done
                    ' The Done status text maps to Success, which StatusOfSchedule then shows as
                    ' "Done".
                    Me.m_Status = JobObjectStatus.Success

                Case SureSyncEnums.ScheduleStatus_BetweenIntervals
                    Me.m_Status = JobObjectStatus.BetweenSchedules

                Case SureSyncEnums.ScheduleStatus_Ready
                    Me.m_Status = JobObjectStatus.Ready
                ' Any text not listed above gives Unknown.
                Case Else
                    Me.m_Status = JobObjectStatus.Unknown
            End Select

            ' Raised after every successful mapping so that bindings to the status and the
            ' properties derived from it refresh together.
            Me.OnPropertyChanged("Status")
            Me.OnPropertyChanged("IsSyncEndpointMonitorEnabled")


            Me.OnPropertyChanged("StatusOfSchedule")
            Me.OnPropertyChanged("PropTypeImage")

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try

    End Sub

#End Region

End Class
End Namespace
