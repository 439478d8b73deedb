' Wraps one RelationRulePath database row as a tree item and copies its action, rule number, root
' path id and destination flag into fields that raise change notification. The first constructor
' builds a new in-memory row and the second wraps a row that already exists. Both then call
' SetOriginalValues, which makes the row's current values the baseline. ApplyUpdates copies the
' changed fields back into the row, then adds, removes or marks it modified on an Entity Framework
' context, and saves only when it created that context itself. DbUpdateCompleted then clears the
' change state. DeleteItem and CloneAndDeleteItem delete the stored row by RelationId, RootPathId
' and RuleNumber.
Imports System.ComponentModel
Imports ValriRiaLib
Imports SPIComServiceSetLib
Imports SPIEMailLib
Imports WelreRix
Imports ZendaTec
Imports QuaroTo
Imports SPISqlLib
Imports LandaRia
Imports SPIStdBaseWLib
Imports ElvaVo
Imports SyncCommonLib
Imports SyncLicenseLib
Imports SyncSQLDBLib
Imports System.Data.Entity
Imports GalbeTec
Imports SyncDesktop
Imports System.Windows.Controls

Namespace SyncDesktop
Public Class RulePathItem : Inherits TreeObjectItem

    Private Const ModuleName As String = "RulePathItem"
    ''' <summary>
    ''' Entity behind this item. The m_ fields below are working copies that the UI edits, and
    ''' ApplyUpdates is the only method shown that writes them back into this row.
    ''' </summary>
    Private m_RulePathsRow As RelationRulePath = Nothing
    Private m_RootPathId As Guid
    Private m_RuleNumber As Short = 0
    Private m_Action As SureSyncEnums.SyncActions = SureSyncEnums.SyncActions.Ignore
    Private m_IsDestination As Boolean = False
    Private m_RootPath As RootPathItem = Nothing
    ''' <summary>
    ''' True while the row has not been written to the database. CreateNewRulePath and
    ''' CloneAndDeleteItem set it and DbUpdateCompleted clears it. While it is set, HasChanges
    ''' reports True and ApplyUpdates adds the row instead of updating it.
    ''' </summary>
    Private _IsNewItem As Boolean

    'Used for a new RulePath to a relation
#Region " Method: New "
    ''' <summary>
    ''' Builds a brand-new rule path. CreateNewRulePath must run before SetOriginalValues, because
    ''' SetOriginalValues reads every value from m_RulePathsRow.
    ''' </summary>
    Public Sub New(ByVal ParentDesktopFolder As DesktopFolder, _
                   ByVal ParentFolder As TreeObjectItem, _
                   ByVal RelationId As Integer, _
                   ByVal RootPathId As Guid, _
                   ByVal RuleNumber As Short, _
                   ByVal Action As SureSyncEnums.SyncActions, _
                   ByVal IsDestination As Boolean, _
                   ByVal RootPath As RootPathItem)
        Dim Buff As Integer
        Try
            Buff = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod().Name)

            FolderType = TreeObjectItem.TreeObjectType.RulePath
            Me.ParentDesktopFolder = ParentDesktopFolder
            Me.ParentFolder = ParentFolder
            m_DesktopFolderId = ParentDesktopFolder.DesktopFolderId
            Me.IsSqlProtectionObject = ParentFolder.IsSqlProtectionObject
            Me.IsSyncEndpointObject = ParentFolder.IsSyncEndpointObject
            m_RootPath = RootPath
            MustRaiseParentHasChanges = True

            'Create a new object
            CreateNewRulePath(RelationId, RootPathId, RuleNumber, Action, IsDestination)
            ' The new row becomes the baseline, so m_ChangedHash starts empty. The item still
            ' counts as changed through IsNewItem.
            SetOriginalValues(IsNewItem:=True, RaiseChangeEvents:=False)

        Catch ex As System.Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(Buff)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Wraps a row loaded from the database. RulePathRow must not be Nothing, because the log line
    ''' and SetOriginalValues both read it.
    ''' </summary>
    Public Sub New(RulePathRow As RelationRulePath, _
                   ByVal ParentDesktopFolder As DesktopFolder, _
                   ByVal ParentFolder As TreeObjectItem, _
                   ByVal RootPath As RootPathItem)

        Try
            FolderType = TreeObjectItem.TreeObjectType.RulePath
            Me.ParentDesktopFolder = ParentDesktopFolder
            Me.ParentFolder = ParentFolder
            m_DesktopFolderId = ParentDesktopFolder.DesktopFolderId
            Me.IsSqlProtectionObject = ParentFolder.IsSqlProtectionObject
            Me.IsSyncEndpointObject = ParentFolder.IsSyncEndpointObject
            MustRaiseParentHasChanges = True

            m_RulePathsRow = RulePathRow
            m_RootPath = RootPath
            ' Unlike the other constructor, this one makes no MELRADEXEnter/MELRADEXExit call.
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(m_RulePathsRow.ToString, True, True)
            Call SetOriginalValues(False, False)

        Catch ex As System.Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        End Try
    End Sub

    ReadOnly Property RootPath As RootPathItem
        Get
            Return m_RootPath
        End Get
    End Property

    Public ReadOnly Property IsNewItem As Boolean
        Get
            Return _IsNewItem
        End Get
    End Property

    ''' <summary>
    ''' Like the other setters, this raises notification only when the value really differs, so
    ''' assigning the current value changes nothing.
    ''' </summary>
    Property RuleNumber As Short
        Get
            Return m_RuleNumber
        End Get
        Set(ByVal Hours As Short)
            If Hours <> m_RuleNumber Then
                m_RuleNumber = Hours
                OnPropertyChanged("RuleNumber")
            End If
        End Set
    End Property

    ''' <summary>
    ''' ApplyUpdates has no case for RootPathId and SetOriginalValues does not record it in
    ''' m_OriginalHash, so the row keeps the id it was built with.
    ''' </summary>
    Property RootPathId As Guid
        Get
            Return m_RootPathId
        End Get
        Set(ByVal Value As Guid)
            If m_RootPathId <> Value Then
                m_RootPathId = Value
                OnPropertyChanged("RootPathId")
            End If
        End Set
    End Property

    Property Action As SureSyncEnums.SyncActions
        Get
            Return m_Action
        End Get
        Set(ByVal Value As SureSyncEnums.SyncActions)
            If Value <> m_Action Then
                m_Action = Value
                OnPropertyChanged("Action")
            End If
        End Set
    End Property

    Property IsDestination As Boolean
        Get
            Return m_IsDestination
        End Get
        Set(ByVal Value As Boolean)
            If m_IsDestination <> Value Then
                m_IsDestination = Value
                OnPropertyChanged("IsDestination")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Three outcomes: an empty id gives message 6415, a set id with no RootPathItem gives message
    ''' 1851, and otherwise the root path's ObjectName is used.
    ''' </summary>
    ReadOnly Property RootPathName As String
        Get
            RootPathName = SPI_Msg(6415)
            If RootPathId <> System.Guid.Empty Then
                RootPathName = SPI_Msg(1851)
                If m_RootPath IsNot Nothing Then RootPathName = m_RootPath.ObjectName
            End If
        End Get
    End Property

    ''' <summary>
    ''' Empty unless the id is set and a RootPathItem is attached.
    ''' </summary>
    ReadOnly Property AgentName As String
        Get
            AgentName = ""
            If RootPathId <> System.Guid.Empty Then
                If m_RootPath IsNot Nothing Then AgentName = m_RootPath.AgentName
            End If
        End Get
    End Property

    ''' <summary>
    ''' Shadows, not Overrides, so this version applies only when the caller holds a RulePathItem
    ''' reference; a caller holding a TreeObjectItem reference gets the base HasChanges.
    ''' </summary>
    Public Shadows ReadOnly Property HasChanges As Boolean
        Get
            Return MyBase.HasChanges OrElse IsNewItem
        End Get
    End Property

    ''' <summary>
    ''' When PassedContext is supplied, this only stages the changes and the caller must save and
    ''' call DbUpdateCompleted. When it is omitted, a context is created, saved and disposed here.
    ''' </summary>
    Public Overrides Sub ApplyUpdates(Optional PassedContext As SureSyncEntities = Nothing)
        Dim Buff As Integer
        Dim Context As SureSyncEntities = PassedContext
        Dim NeedSave As Boolean = False
        Try
            Buff = cSPI.MELRADEXEnter(ModuleName & ".ApplyUpdates")
            ' Exit Try still runs Finally, but no context has been created yet, so nothing is
            ' disposed.
            If IsDeleted Then Exit Try

            If Context Is Nothing Then
                Context = cSyncDBAccess.CreateDBContext
            End If

            ' Every recorded key sets NeedSave, including keys that no Case matches.
            For Each ItemPath As String In m_ChangedHash.Keys.Cast(Of String)()
                Select Case ItemPath
                    Case "Action"
                        m_RulePathsRow.Action = m_Action
                        If m_Action = SureSyncEnums.SyncActions.Delete Then
                            m_RulePathsRow.Flags = m_RulePathsRow.Flags Or 1
                        End If
                    Case "RuleNumber" : m_RulePathsRow.RuleNumber = m_RuleNumber
                    Case "IsDestination"
                        ' Bit 1 is cleared before it is set again, so turning the destination off
                        ' works. For example, Flags 3 with IsDestination False becomes 2.
                        m_RulePathsRow.Flags = m_RulePathsRow.Flags And Not 1
                        If m_IsDestination = True Then
                            m_RulePathsRow.Flags = m_RulePathsRow.Flags Or 1
                        End If
                End Select
                NeedSave = True
            Next
            ' A new row is added to the context and stamped with the current UTC time and user.
            If IsNewItem AndAlso IsDeleted = False Then
                Context.RelationRulePaths.Add(m_RulePathsRow)
                m_RulePathsRow.AlterDate = Date.UtcNow
                m_RulePathsRow.AlterUser = SPIBaseW.UserAndMachineNames
                NeedSave = True
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Adding: " & m_RulePathsRow.ToString, True, True)
            Else
                ' For a sync endpoint item whose action is Ignore, the stored row is deleted
                ' instead of updated. The row is attached first because the context is not
                ' tracking it, and Entity Framework cannot remove an entity it does not track.
                If IsSyncEndpointObject AndAlso m_Action = SureSyncEnums.SyncActions.Ignore Then
                    Context.RelationRulePaths.Attach(m_RulePathsRow)
                    Context.RelationRulePaths.Remove(m_RulePathsRow)
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Deleting: " & m_RulePathsRow.ToString, True, True)
                    IsDeleted = True
                ElseIf HasChanges OrElse NeedSave Then
                    ' Attach marks the entity Unchanged. Setting the state to Modified makes
                    ' SaveChanges write all its columns.
                    Context.RelationRulePaths.Attach(m_RulePathsRow)
                    Context.Entry(m_RulePathsRow).State = EntityState.Modified
                    m_RulePathsRow.AlterDate = Date.UtcNow
                    m_RulePathsRow.AlterUser = SPIBaseW.UserAndMachineNames
                    NeedSave = True
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Updating: " & m_RulePathsRow.ToString, True, True)
                End If
            End If

            If NeedSave AndAlso PassedContext Is Nothing Then
                cSyncDBAccess.SaveChanges(Context)
                DbUpdateCompleted(UpdateType.Update)
            End If
        Catch ex As System.Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            ' Only a context created by this method is disposed; a context passed in stays with
            ' the caller.
            If PassedContext Is Nothing AndAlso Context IsNot Nothing Then
                Context.Dispose() : Context = Nothing
            End If
            cSPI.MELRADEXExit(Buff)
        End Try
    End Sub

    ''' <summary>
    ''' For a stored item, the row is re-read untracked by its RelationId, RootPathId and
    ''' RuleNumber, and its values are then reloaded into the fields. A new item keeps its in-memory
    ''' row. Errors are reported through DebugNotify and not rethrown.
    ''' </summary>
    Public Overrides Sub CancelUpdates()

        Try
            MyBase.CancelUpdates()

            If m_RulePathsRow IsNot Nothing AndAlso Not IsNewItem Then
                Using Context As SureSyncEntities = cSyncDBAccess.CreateDBContext
                    m_RulePathsRow = EntityHelper.ExecuteLinqQuery(Function() (From r In Context.RelationRulePaths.AsNoTracking _
                                    Where r.RelationId = Me.m_RulePathsRow.RelationId _
                                    AndAlso r.RootPathId = Me.m_RulePathsRow.RootPathId _
                                    AndAlso r.RuleNumber = Me.m_RulePathsRow.RuleNumber _
                                    Select r).FirstOrDefault, NameOf(m_RulePathsRow))
                End Using
            End If
            ' Clearing IsDeleted brings back an item whose delete was cancelled.
            IsDeleted = False
            SetOriginalValues(RaiseChangeEvents:=True)

        Catch ex As System.Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Called after a save. It clears the change record and the new-item state, and takes a fresh
    ''' baseline only when the item still exists.
    ''' </summary>
    Public Overrides Sub DbUpdateCompleted(UpdatePerformed As TreeObjectItem.UpdateType, Optional SkipObjectChanges As Boolean = False)

        Try
            m_ChangedHash.Clear()
            _IsNewItem = False
            If IsDeleted = False Then SetOriginalValues()
        Catch ex As System.Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' A new or already deleted item has no stored row, so it is only flagged. With a passed
    ''' context, the removal is staged for the caller to save. Otherwise a SQL delete on the three
    ''' key columns runs at once.
    ''' </summary>
    Public Overrides Function DeleteItem(Optional ByVal ForceDelete As Boolean = False, Optional PassedContext As SureSyncEntities = Nothing) As Boolean
        Dim FuncRet As Boolean = False
        Dim Buff As Integer

        Try
            Buff = cSPI.MELRADEXEnter(ModuleName & ".DeleteItem")
            If IsNewItem OrElse IsDeleted Then
                IsDeleted = True
                Exit Try
            End If

            If PassedContext IsNot Nothing Then
                PassedContext.RelationRulePaths.Attach(m_RulePathsRow)
                PassedContext.RelationRulePaths.Remove(m_RulePathsRow)
            Else
                Using Context = cSyncDBAccess.CreateDBContext
                    cSyncDBAccess.ExecuteSqlCommand(Context, "Delete RelationRulePaths Where RelationId=@P0 and RootPathId=@P1 and RuleNumber=@P2 ", m_RulePathsRow.RelationId, m_RulePathsRow.RootPathId, m_RulePathsRow.RuleNumber)
                End Using
            End If
            IsDeleted = True

        Catch ex As System.Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(Buff)
        End Try

        Return FuncRet
    End Function

    ''' <summary>
    ''' Deletes the stored row right away but keeps a clone in memory marked as new. The next
    ''' ApplyUpdates then adds the clone as a new row. Errors are reported through DebugNotify and
    ''' not rethrown.
    ''' </summary>
    Public Sub CloneAndDeleteItem()
        Dim Buff As Integer
        Try

            Buff = cSPI.MELRADEXEnter(ModuleName & ".CloneAndDeleteItem")

            Dim NewClone As RelationRulePath = m_RulePathsRow.Clone
            Using Context = cSyncDBAccess.CreateDBContext
                cSyncDBAccess.ExecuteSqlCommand(Context, "Delete RelationRulePaths Where RelationId=@P0 and RootPathId=@P1 and RuleNumber=@P2 ", m_RulePathsRow.RelationId, m_RulePathsRow.RootPathId, m_RulePathsRow.RuleNumber)
            End Using
            m_RulePathsRow = NewClone
            _IsNewItem = True
        Catch ex As System.Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(Buff)
        End Try
    End Sub

    ''' <summary>
    ''' Not supported for rule paths; calling it throws.
    ''' </summary>
    Public Overrides Function RunWizard(ByRef WizNav As WizardNavigation) As Object
        Throw New NotSupportedException()
    End Function

    ''' <summary>
    ''' Reloads every working field from m_RulePathsRow, which discards unsaved edits. It then
    ''' records Action, RuleNumber and IsDestination as the baseline.
    ''' </summary>
    Protected Overrides Sub SetOriginalValues(Optional ByVal IsNewItem As Boolean = False, Optional ByVal RaiseChangeEvents As Boolean = False)
        Dim Buff As Integer
        Try
            Buff = cSPI.MELRADEXEnter(ModuleName & ".SetOriginalValues")

            'Clear out the item
            m_OriginalHash.Clear()
            m_ChangedHash.Clear()
            m_Action = m_RulePathsRow.Action
            m_OriginalHash.Add("Action", m_Action)
            m_RuleNumber = m_RulePathsRow.RuleNumber
            m_OriginalHash.Add("RuleNumber", m_RuleNumber)
            m_RootPathId = m_RulePathsRow.RootPathId
            ' Flags is masked with the DestNode value, and any nonzero result reads as True.
            m_IsDestination = CBool(m_RulePathsRow.Flags And SureSyncEnums.RelationRulePathFlagValues.DestNode)
            m_OriginalHash.Add("IsDestination", m_IsDestination)

        Catch ex As System.Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(Buff)
        End Try
    End Sub

    ''' <summary>
    ''' Not supported for rule paths; calling it throws.
    ''' </summary>
    Public Overrides Function UpdateFolderItem(ArgClass As ObjectChange) As TreeObjectItem
        Throw New NotSupportedException()
    End Function

#Region " Method: CreateNewRulePath "
    ''' <summary>
    ''' Builds the in-memory row for a new item. Flags starts at 0 and bit 1 is set for a
    ''' destination. The row is not attached to any context until ApplyUpdates adds it.
    ''' </summary>
    Private Sub CreateNewRulePath(ByVal RelationId As Integer, _
                                  ByVal RootPathId As Guid, _
                                  ByVal RuleNumber As Short, _
                                  ByVal Action As SureSyncEnums.SyncActions, _
                                  ByVal IsDestination As Boolean)
        Dim Buff As Integer
        Try
            Buff = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod().Name)

            Me._IsNewItem = True
            m_RulePathsRow = New RelationRulePath
            With m_RulePathsRow
                .Action = Action
                .Flags = 0
                If IsDestination Then .Flags = .Flags Or 1
                .AlterDate = Date.UtcNow
                .AlterUser = SPIBaseW.UserAndMachineNames
                .RelationId = RelationId
                .RootPathId = RootPathId
                .RuleNumber = RuleNumber
            End With

        Catch ex As System.Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(Buff)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Performs no checks, so any input is accepted.
    ''' </summary>
    Public Overrides Sub ValidateInput(TabType As UIPropertyTabs)
    End Sub

    Protected Overrides Sub ValidateProperty(ByVal PropName As String)
        Try

        Catch ex As System.Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub

End Class
End Namespace
