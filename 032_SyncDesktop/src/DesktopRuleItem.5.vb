' Handles the save, cancel, delete and load lifecycle of one desktop rule, whose settings live in
' a RelationRules row held in m_RelationRulesRow and whose child rule paths sit in m_RulePaths and
' m_DeletedRulePaths. After a database update, DbUpdateCompleted does several things in turn: it
' queues any pending history purge, may reset journal state, may mark a monitor schedule, and
' builds an ObjectChange record that it raises locally and sends on. It then settles the child
' paths and re-reads the originals through SetOriginalValues. CancelUpdates reverts the children,
' reloads the dependent lists and re-reads the row. DeleteItem either stages the removal in a
' caller's context or deletes at once. CloneAndDeleteItem swaps in an unsaved copy of the row and
' sets RowCloned, so the next DbUpdateCompleted skips its change broadcast.
Imports LandaRia
Imports ElvaVo
Imports SPIStdBaseWLib
Imports SyncSQLDBLib
Imports GalbeTec
Imports LandaRia.MELRADEXBase
Imports ZendaTec
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.Navigation
Imports System.Linq
Imports System.Linq.Expressions
Imports System.Windows
Imports System.Windows.Controls
Imports SyncObjSecurityLib
Imports QuaroTo
Imports WelreRix


Namespace SyncDesktop
Partial Public Class DesktopRuleItem
  Inherits TreeObjectItem

  Public Overrides Sub DbUpdateCompleted(UpdatePerformed As TreeObjectItem.UpdateType, Optional SkipObjectChanges As Boolean = False)
    Dim Ent As Integer
    Try
      Ent = cSPI.MELRADEXEnter(ModuleName & ".DbUpdateCompleted")
      ' The purge request keeps the job and its root paths (both delete flags False) and targets
      ' this rule's relation with an empty root path id. The flag is cleared right after queueing,
      ' so a later completion does not queue the same request twice.
      If m_NeedHistoryPurge Then
        Dim DeleteJob As New DeleteJobRequest With {
            .DeleteJob = False,
            .DeleteRootPath = False,
            .RelationId = m_JobId,
            .RootPathId = Guid.Empty}
        cSyncDBAccess.QueueDeleteJobRequest(DeleteJob)
        m_NeedHistoryPurge = False
      End If

      ' The change record is built only for an Update that is not skipped and does not follow
      ' CloneAndDeleteItem. Other update types, SkipObjectChanges or RowCloned go straight to
      ' settling the child paths below.
      If UpdatePerformed = TreeObjectItem.UpdateType.Update AndAlso Not SkipObjectChanges _
                  AndAlso Not RowCloned Then
        Dim ScheduleId As Integer
        If m_AskForPreview Then ' Reset Journals
          Using ds As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
            ' The journal reset runs only when this job has logged a path error with code 263 to 265.
            If EntityHelper.ExecuteLinqQuery(Of Boolean)(Function() ds.JobLogs.Where(Function(pe) pe.RelationId = m_JobId AndAlso (pe.ErrNum >= 263 And pe.ErrNum <= 265)).Any, "JobUsesJournal") Then
              ' The three statements share one context. Bit 128 is ORed into the job's Flags, so
              ' running this again leaves the value unchanged. The two deletes then drop the
              ' checkpoints of every root path under this relation and its queued scans.
              cSyncDBAccess.ExecuteSqlCommand(ds, "Update RelationJobs Set Flags=Flags | @P0 Where RelationId=@P1 ", 128, m_JobId)
              cSyncDBAccess.ExecuteSqlCommand(ds, "Delete ck From RootCheckpoints as ck inner join RootPaths as rp on rp.RootPathId = ck.RootPathId Where rp.RelationId=@P0 ", m_JobId)
              cSyncDBAccess.ExecuteSqlCommand(ds, "Delete QueuedScans Where RelationId=@P0 ", m_JobId)
            End If
          End Using
        End If

        ' Flags starts at zero, so the plain assignment on the next line acts like an OR. For
        ' example, a preview of a SureSync object in a restore job that is being deleted ends with
        ' OJC_UpdatePreview Or OJC_Restore Or OJC_Delete. OJC_New is added only when the rule is
        ' not deleted and is still in wizard mode.
        Dim Flags As ObjectChange.ObjChangeFlags
        If m_AskForPreview And IsSureSyncObject Then Flags = ObjectChange.ObjChangeFlags.OJC_UpdatePreview
        If m_RuleSet.ParentJob.IsRestore Then
          Flags = Flags Or ObjectChange.ObjChangeFlags.OJC_Restore
        End If
        If IsDeleted Then
          Flags = Flags Or ObjectChange.ObjChangeFlags.OJC_Delete
        Else
          If m_AsWizard Then
            Flags = Flags Or ObjectChange.ObjChangeFlags.OJC_New
          End If
        End If

        ScheduleId = 0
        ' A schedule id exists only when the rule's job sits under a job definition. Everywhere
        ' else it stays 0 and the schedule step is skipped.
        If m_RuleSet.ParentJob.ParentJobDef IsNot Nothing Then
          ScheduleId = m_RuleSet.ParentJob.ParentJobDef.ScheduleId
        End If
        If ScheduleId <> 0 Then
          ' See if this Backup job should be set as always logging history.
          Using ds As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
            ' ToList loads the matching schedules and FirstOrDefault takes the first, or Nothing
            ' when none match, in which case the flag step below is skipped.
            Dim sched As Schedule = EntityHelper.ExecuteLinqQuery(Of Schedule)(Function() ds.Schedules.
                                                                                 Where(Function(s) s.ScheduleId = ScheduleId).
                                                                                 ToList.
                                                                                 FirstOrDefault, "SchedulesRow")

            ' The schedule is saved only when bit 524288 must be added: a monitor, bit 8192 set, and
            ' 524288 not yet set. A second pass changes nothing.
            If sched IsNot Nothing AndAlso sched.ScheduleType = MELRADEXEnums.ScheduleType.Monitor _
                        AndAlso (sched.Flags And 8192) <> 0 _
                        AndAlso (sched.Flags And 524288) = 0 Then
              sched.Flags = sched.Flags Or 524288
              cSyncDBAccess.SaveChanges(ds)
            End If
          End Using
        End If
        ' The record always carries ScheduleId 0 and NextExecution DBDateZero; the local
        ' ScheduleId above is used only for the monitor flag step.
        Dim objChgRc As New ObjectChange
        With objChgRc
          .DBGuid = New Guid(cSyncCommon.GetDatabaseGUID(False))
          .JetToken = 0
          .Flags = Flags
          ' The archive bit is ORed onto the record itself, not onto the local Flags, when the
          ' rule has archive paths.
          If m_HasArchivePaths Then
            .Flags = .Flags Or ObjectChange.ObjChangeFlags.OJC_Archive
          End If
          .FolderId = Me.m_DesktopFolderId
          .NextExecution = DBDateZero
          .PropertyType = ElvaVo.MELRADEXEnums.PropertyPageTypes.ePropertyJobDesktopRule
          .RelationId = Me.m_JobId
          .RuleNumber = Me.m_RuleNumber
          .ScheduleId = 0
        End With

        ' The folder set is told in-process first, together with the parent job, and only then is
        ' the same record handed to SendChangeRec.
        ParentDesktopFoldersSet.RaiseInternalObjChanged(New DesktopFoldersSet.InteralObjectChangedArgs(objChgRc, True, ParentRuleSet.ParentJob))

        SendChangeRec(objChgRc, "")
      End If

      ' This settling runs for every update type. Paths deleted earlier are completed first and
      ' then dropped, since they are no longer in m_RulePaths.
      m_ChangedHash.Clear()
      m_DeletedSecurityItems.Clear()
      For Each DeletedRulePath In m_DeletedRulePaths
        DeletedRulePath.DbUpdateCompleted(UpdatePerformed, False)
      Next
      m_DeletedRulePaths.Clear()
      ' For a surviving rule the originals are re-read from the row, and only paths with changes
      ' are completed. Paths that turned out deleted are collected and removed after the loop,
      ' because removing from a List inside its own For Each throws.
      If Not IsDeleted Then
        SetOriginalValues(False, False)
        Dim DeletedItems As New List(Of RulePathItem)
        For Each RulePath As RulePathItem In m_RulePaths
          If RulePath.HasChanges Then
            RulePath.DbUpdateCompleted(UpdatePerformed, False)
            If RulePath.IsDeleted Then DeletedItems.Add(RulePath)
          End If
        Next
        For Each DeletedItem In DeletedItems
          m_RulePaths.Remove(DeletedItem)
        Next
      Else
        ' A deleted rule drops its paths and its row reference; SetOriginalValues, which reads the
        ' row, runs only in the other branch.
        m_RulePaths.Clear()
        m_RelationRulesRow = Nothing
      End If

      ' Leaving wizard mode resets the wizard page index to -1 and recomputes the UI properties.
      If m_AsWizard Then
        m_AsWizard = False
        WizPropertyIdx = -1
        SetUIProperties()
      End If

      m_IsNewRow = False 'Careful here...if this flag is reset, "HasChangesAndErrors" gets cleared also. (can result in lost changes)
      RaiseHasChanges()
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      Throw
    Finally
      ' These per-save flags are reset even when the save fails, so the next call never inherits
      ' preview or clone state.
      m_AskForPreview = False
      RowCloned = False
      cSPI.MELRADEXExit(Ent)
    End Try
  End Sub

  Public Overrides Sub CancelUpdates()
    Try
      ' CancelingUpdates stays True for the whole revert and is cleared in Finally.
      CancelingUpdates = True
      MyBase.CancelUpdates()

      ' Paths added since the last save are discarded outright, while changed existing paths are
      ' reverted. Removal waits until after the loop so the list is not changed while it is being
      ' enumerated.
      Dim DeletedItems As New List(Of RulePathItem)
      For Each RulePath As RulePathItem In m_RulePaths
        If RulePath.IsNewItem Then
          DeletedItems.Add(RulePath)
        ElseIf RulePath.HasChanges Then
          RulePath.CancelUpdates()
        End If
      Next
      For Each DeletedItem In DeletedItems
        m_RulePaths.Remove(DeletedItem)
      Next
      ' Paths deleted in this session are reverted and put back into m_RulePaths before the
      ' deleted list is emptied.
      For Each DeletedItem In m_DeletedRulePaths
        DeletedItem.CancelUpdates()
        m_RulePaths.Add(DeletedItem)
      Next
      m_DeletedRulePaths.Clear()

      ' Method 2 reloads its multi-way sources before the paths and destinations are reloaded.
      If m_RuleMethod = 2 Then LoadPossibleMultiWaySources()
      LoadRulePaths()
      LoadPossibleDests()

      ' Both attribute lists are emptied with change notifications, so bound views refresh.
      m_Attributes.Clear()
      OnPropertyChanged("Attributes", True, False)
      m_FolderAttributes.Clear()
      OnPropertyChanged("FolderAttributes", True, False)

      m_PropertiesWithErrors.Clear()
      RaiseHasErrors()
      ' RaiseChangeEvents is True here, so every re-read property raises its change event.
      SetOriginalValues(False, True)
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      Throw
    Finally
      ' Runs in Finally so the change state is refreshed even if the revert threw.
      RaiseHasChanges()
      CancelingUpdates = False
    End Try
  End Sub

  ''' <summary>
  ''' Returns True only when no exception occurs; errors are reported and False is returned, not
  ''' rethrown.
  ''' </summary>
  Public Overrides Function DeleteItem(Optional ForceDelete As Boolean = False, Optional PassedContext As SureSyncEntities = Nothing) As Boolean
    DeleteItem = False
    Dim Ent As Integer
    Try
      Ent = cSPI.MELRADEXEnter(ModuleName & ".DeleteItem")
      If PassedContext IsNot Nothing Then ' Passed context means the delete is being committed.
        ' Child paths are removed in the same context first. Attach puts the row under that
        ' context's tracking so Remove can mark it deleted. The delete takes effect when the
        ' caller saves PassedContext.
        For Each RulePath In m_RulePaths
          RulePath.DeleteItem(False, PassedContext)
        Next
        PassedContext.RelationRules.Attach(m_RelationRulesRow)
        PassedContext.RelationRules.Remove(m_RelationRulesRow)

        If cSPI.cMELRADEXLog.LogIsActive Then
          cSPI.cMELRADEXLog.InsertMsg("Deleting: " & m_RelationRulesRow.ToString, True, True)
        End If
      Else
        ' Without a context, each path deletes itself and the row is removed at once by its
        ' RelationId and RuleNumber key.
        For Each RulePath In m_RulePaths
          RulePath.DeleteItem(False, Nothing)
        Next
        Using ds As SureSyncEntities = Globals.cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
          Globals.cSyncDBAccess.ExecuteSqlCommand(ds, "Delete RelationRules Where RelationId=@P0 and RuleNumber=@P1 ", m_RelationRulesRow.RelationId, m_RelationRulesRow.RuleNumber)
        End Using
      End If

      ' IsDeleted is set on both branches once the delete has gone through without error.
      IsDeleted = True
      DeleteItem = True
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Nothing, "", "")
    Finally
      cSPI.MELRADEXExit(Ent)
    End Try
  End Function

  Public Sub CloneAndDeleteItem()
    Dim Ent As Integer
    Try
      Ent = cSPI.MELRADEXEnter(ModuleName & ".CloneAndDeleteItem")

      Using DB As SureSyncEntities = Globals.cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
        ' RR copies every column of the current row, including RelationId and RuleNumber, except
        ' AlterDate and AlterUser, which are set to now (UTC) and the current user. RR is not
        ' added to DB, which is used here only for the delete.
        Dim RR As New RelationRule
        RR.AlterDate = Date.UtcNow
        RR.AlterUser = SPIBaseW.UserAndMachineNames
        RR.ArchiveRuleId = m_RelationRulesRow.ArchiveRuleId
        RR.DateHigh = m_RelationRulesRow.DateHigh
        RR.DateLow = m_RelationRulesRow.DateLow
        RR.DateRelative = m_RelationRulesRow.DateRelative
        RR.DeleteFileSize = m_RelationRulesRow.DeleteFileSize
        RR.DoSubs = m_RelationRulesRow.DoSubs
        RR.ExcludeAttr = m_RelationRulesRow.ExcludeAttr
        RR.FileMask = m_RelationRulesRow.FileMask
        RR.FilterFileSize = m_RelationRulesRow.FilterFileSize
        RR.Flags = m_RelationRulesRow.Flags
        RR.Flags2 = m_RelationRulesRow.Flags2
        RR.FolderExcludeAttr = m_RelationRulesRow.FolderExcludeAttr
        RR.FolderForceAttrOff = m_RelationRulesRow.FolderForceAttrOff
        RR.FolderForceAttrOn = m_RelationRulesRow.FolderForceAttrOn
        RR.FolderIncludeAttr = m_RelationRulesRow.FolderIncludeAttr
        RR.ForceAttrOff = m_RelationRulesRow.ForceAttrOff
        RR.ForceAttrOn = m_RelationRulesRow.ForceAttrOn
        RR.IncludeAttr = m_RelationRulesRow.IncludeAttr
        RR.Method = m_RelationRulesRow.Method
        RR.MigratedUserPassword = m_RelationRulesRow.MigratedUserPassword
        RR.NewGroupName = m_RelationRulesRow.NewGroupName
        RR.NewShareName = m_RelationRulesRow.NewShareName
        RR.NewUserName = m_RelationRulesRow.NewUserName
        RR.PriorityAdjust = m_RelationRulesRow.PriorityAdjust
        RR.RelationId = m_RelationRulesRow.RelationId
        RR.RestoreDate = m_RelationRulesRow.RestoreDate
        RR.RetryBusyCount = m_RelationRulesRow.RetryBusyCount
        RR.RetryBusyWait = m_RelationRulesRow.RetryBusyWait
        RR.RuleNumber = m_RelationRulesRow.RuleNumber
        RR.SaveHistory = m_RelationRulesRow.SaveHistory
        RR.SubDir = m_RelationRulesRow.SubDir
        ' Each child path runs its own clone-and-delete before the rule row is deleted from the
        ' database.
        For Each p In m_RulePaths
          p.CloneAndDeleteItem()
        Next
        Globals.cSyncDBAccess.ExecuteSqlCommand(DB, "Delete RelationRules Where RelationId=@P0 and RuleNumber=@P1 ", m_RelationRulesRow.RelationId, m_RelationRulesRow.RuleNumber)
        ' From here on the item points at the unsaved copy, and RowCloned makes the next
        ' DbUpdateCompleted skip the change record.
        m_RelationRulesRow = RR
      End Using
      Me.RowCloned = True
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      Throw
    Finally
      cSPI.MELRADEXExit(Ent)
    End Try
  End Sub

  Protected Overrides Sub SetOriginalValues(Optional IsNewItem As Boolean = False, Optional RaiseChangeEvents As Boolean = False)
    Dim Ent As Integer
    Try
      Ent = cSPI.MELRADEXEnter(ModuleName & ".SetOriginalValues")
      ' Both hashes are cleared before any value is cached, so each field below is read from the
      ' row and recorded as its original under the given name.
      m_OriginalHash.Clear()
      m_ChangedHash.Clear()
      m_RuleNumber = m_RelationRulesRow.RuleNumber
      CacheOriginalPropertyValue("RuleNumber", RaiseChangeEvents)
      m_RuleMethod = CInt(m_RelationRulesRow.Method)
      CacheOriginalPropertyValue("RuleMethod", RaiseChangeEvents)
      m_DoSubs = CBool(m_RelationRulesRow.DoSubs)
      CacheOriginalPropertyValue("DoSubs", RaiseChangeEvents)
      m_SubDirs = m_RelationRulesRow.SubDir
      CacheOriginalPropertyValue("SubDirs", RaiseChangeEvents)
      m_FileMasks = m_RelationRulesRow.FileMask
      CacheOriginalPropertyValue("FileMasks", RaiseChangeEvents)
      m_DateHigh = m_RelationRulesRow.DateHigh
      CacheOriginalPropertyValue("DateHigh", RaiseChangeEvents)
      m_DateLow = m_RelationRulesRow.DateLow
      CacheOriginalPropertyValue("DateLow", RaiseChangeEvents)
      m_DateRelative = m_RelationRulesRow.DateRelative
      CacheOriginalPropertyValue("DateRelative", RaiseChangeEvents)
      m_ForceAttrOnlyIfCopied = (m_RelationRulesRow.Flags And 4) <> 0
      CacheOriginalPropertyValue("ForceAttrOnOnlyIfCopied", RaiseChangeEvents)
      m_UseFolderAttributes = (m_RelationRulesRow.FolderIncludeAttr And 16) <> 0
      CacheOriginalPropertyValue("UseFolderAttributes", RaiseChangeEvents)
      ' This bit, and 131072 for CopyStreams, is inverted: a set bit means False. For example,
      ' Flags2 = 4194304 gives m_AllowMoveFolders False.
      m_AllowMoveFolders = (m_RelationRulesRow.Flags2 And 4194304) = 0
      CacheOriginalPropertyValue("AllowMoveFolders", RaiseChangeEvents)
      m_ClearSourceArchive = (m_RelationRulesRow.Flags And 64) <> 0
      CacheOriginalPropertyValue("ClearSourceArchvie", RaiseChangeEvents)
      m_CopyIdxAttr = (m_RelationRulesRow.Flags2 And 2097152) <> 0
      CacheOriginalPropertyValue("CopyIdxAttr", RaiseChangeEvents)
      m_IncludeAttrs = m_RelationRulesRow.IncludeAttr
      CacheOriginalPropertyValue("IncludeAttrs", RaiseChangeEvents)
      m_ExludeAttrs = m_RelationRulesRow.ExcludeAttr
      CacheOriginalPropertyValue("ExcludeAttrs", RaiseChangeEvents)
      m_ForceOnAttrs = m_RelationRulesRow.ForceAttrOn
      CacheOriginalPropertyValue("ForceOnAttrs", RaiseChangeEvents)
      m_ForceOffAttrs = m_RelationRulesRow.ForceAttrOff
      CacheOriginalPropertyValue("ForceOffAttrs", RaiseChangeEvents)
      m_FolderExludeAttrs = m_RelationRulesRow.FolderExcludeAttr
      CacheOriginalPropertyValue("FolderExcludeAttrs", RaiseChangeEvents)
      m_FolderIncludeAttrs = m_RelationRulesRow.FolderIncludeAttr
      CacheOriginalPropertyValue("FolderIncludeAttrs", RaiseChangeEvents)
      m_FolderForceOffAttrs = m_RelationRulesRow.FolderForceAttrOff
      CacheOriginalPropertyValue("FolderForceOffAttrs", RaiseChangeEvents)
      m_FolderForceOnAttrs = m_RelationRulesRow.FolderForceAttrOn
      CacheOriginalPropertyValue("FolderForceOnAttrs", RaiseChangeEvents)
      m_FileMustExist = (m_RelationRulesRow.Flags And 512) <> 0
      CacheOriginalPropertyValue("FileMustExist", RaiseChangeEvents)
      m_FolderMustExist = (m_RelationRulesRow.Flags And 1024) <> 0
      CacheOriginalPropertyValue("FolderMustExist", RaiseChangeEvents)
      ' The column is divided by 1024 with integer division, so 5000 gives 4 and 1000 gives 0. A
      ' result of 0 later leaves m_DeleteDestFile False.
      m_DeleteFileSize = m_RelationRulesRow.DeleteFileSize \ 1024
      CacheOriginalPropertyValue("DeleteFileSize", RaiseChangeEvents)
      m_CopyStreams = (m_RelationRulesRow.Flags2 And 131072) = 0
      CacheOriginalPropertyValue("CopyStreams", RaiseChangeEvents)
      m_CompareFileContents = (m_RelationRulesRow.Flags And 524288) <> 0
      CacheOriginalPropertyValue("CompareFileContents", RaiseChangeEvents)
      m_PriorityAdjust = m_RelationRulesRow.PriorityAdjust
      CacheOriginalPropertyValue("PriorityAdjust", RaiseChangeEvents)

      ' Bits 16384 and 32768 choose exactly one of four modes: neither set gives
      ' LogErrorOnFileDiffs, only 32768 gives IgnoreFileSizeDiffs, only 16384 gives
      ' CopySmallerFile, and both give CopyLargerFile.
      m_LogErrorOnFileDiffs = False
      m_IgnoreFileSizeDiffs = False
      m_CopyLargerFile = False
      m_CopySmallerFile = False
      If (m_RelationRulesRow.Flags And 16384) = 0 Then
        If (m_RelationRulesRow.Flags And 32768) = 0 Then
          m_LogErrorOnFileDiffs = True
        Else
          m_IgnoreFileSizeDiffs = True
        End If
      ElseIf (m_RelationRulesRow.Flags And 32768) = 0 Then
        m_CopySmallerFile = True
      Else
        m_CopyLargerFile = True
      End If
      CacheOriginalPropertyValue("LogErrorOnFileDiffs", RaiseChangeEvents)
      CacheOriginalPropertyValue("IgnoreFileSizeDiffs", RaiseChangeEvents)
      CacheOriginalPropertyValue("CopyLargerFile", RaiseChangeEvents)
      CacheOriginalPropertyValue("CopySmallerFile", RaiseChangeEvents)

      ' &H80000000 is the sign bit and is tested first, so it wins when both delta bits are set.
      ' With neither set, the mode is automatic, and exactly one of the three fields ends up True.
      m_DeltasAutomatic = False
      m_DeltasForceOff = False
      m_DeltasForceOn = False
      If (m_RelationRulesRow.Flags And &H80000000) <> 0 Then
        m_DeltasForceOn = True
      ElseIf (m_RelationRulesRow.Flags And 1073741824) <> 0 Then
        m_DeltasForceOff = True
      Else
        m_DeltasAutomatic = True
      End If
      CacheOriginalPropertyValue("DeltasAutomatic", RaiseChangeEvents)
      CacheOriginalPropertyValue("DeltasForceOff", RaiseChangeEvents)
      CacheOriginalPropertyValue("DeltasForceOn", RaiseChangeEvents)

      m_CopyOpen = (m_RelationRulesRow.Flags And 128) <> 0
      CacheOriginalPropertyValue("CopyOpen", RaiseChangeEvents)
      m_UseVSS = (m_RelationRulesRow.Flags And 268435456) <> 0
      CacheOriginalPropertyValue("UseVSS", RaiseChangeEvents)
      m_ForceVSS = (m_RelationRulesRow.Flags And 536870912) <> 0
      CacheOriginalPropertyValue("ForceVSS", RaiseChangeEvents)

      m_ForceDestClosed = (m_RelationRulesRow.Flags And 256) <> 0
      CacheOriginalPropertyValue("ForceDestClosed", RaiseChangeEvents)
      m_RetryBusyCount = m_RelationRulesRow.RetryBusyCount
      CacheOriginalPropertyValue("RetryBusyCount", RaiseChangeEvents)
      ' The stored number of seconds is added to DBDateZero and only the time of day is kept. For
      ' example, 90 gives 00:01:30, and 86430 gives 00:00:30.
      m_RetryBusyWait = DBDateZero.AddSeconds(m_RelationRulesRow.RetryBusyWait).TimeOfDay
      CacheOriginalPropertyValue("RetryBusyWait", RaiseChangeEvents)
      m_CopyPermissions = (m_RelationRulesRow.Flags And 8) <> 0
      CacheOriginalPropertyValue("CopyPermissions", RaiseChangeEvents)
      m_CopyAuditing = (m_RelationRulesRow.Flags And 16) <> 0
      CacheOriginalPropertyValue("CopyAuditing", RaiseChangeEvents)
      m_CopyOwnership = (m_RelationRulesRow.Flags And 32) <> 0
      CacheOriginalPropertyValue("CopyOwnership", RaiseChangeEvents)
      m_KeepOrigSecurity = (m_RelationRulesRow.Flags And 2048) <> 0
      CacheOriginalPropertyValue("KeepOrigSecurity", RaiseChangeEvents)
      m_CopyFolderSecurity = (m_RelationRulesRow.Flags And 4096) <> 0
      CacheOriginalPropertyValue("CopyFolderSecurity", RaiseChangeEvents)
      m_CopyFileSecurity = (m_RelationRulesRow.Flags And 8192) <> 0
      CacheOriginalPropertyValue("CopyFileSecurity", RaiseChangeEvents)

      m_SaveHistory = m_RelationRulesRow.SaveHistory
      CacheOriginalPropertyValue("SaveHistory", RaiseChangeEvents)

      ' A zero restore date stays zero; any other value is converted to local time. Most-recent is
      ' True exactly when the date is zero, and point-in-time is its negation.
      If m_RelationRulesRow.RestoreDate = DBDateZero Then
        m_RestoreDate = DBDateZero
      Else
        m_RestoreDate = m_RelationRulesRow.RestoreDate.ToLocalTime
      End If
      CacheOriginalPropertyValue("RestoreDate", RaiseChangeEvents)
      m_RestoreMostRecent = m_RestoreDate = DBDateZero
      m_RestoreToPointInTime = Not m_RestoreMostRecent
      CacheOriginalPropertyValue("RestoreMostRecent", RaiseChangeEvents)
      CacheOriginalPropertyValue("RestoreToPointInTime", RaiseChangeEvents)
      m_CopyLatest = (m_RelationRulesRow.Flags And 1) <> 0
      CacheOriginalPropertyValue("CopyLatest", RaiseChangeEvents)
      m_AllDestinations = (m_RelationRulesRow.Flags And 65536) <> 0
      CacheOriginalPropertyValue("AllDestinations", RaiseChangeEvents)
      m_ArchivingSecurity = (m_RelationRulesRow.Flags And 4194304) <> 0
      CacheOriginalPropertyValue("ArchivingSecurity", RaiseChangeEvents)
      m_RestorePermissions = (m_RelationRulesRow.Flags And 2097152) <> 0
      CacheOriginalPropertyValue("RestorePermissions", RaiseChangeEvents)

      ' Absolute dates with both bounds at zero mean no date filter; otherwise filtering by date
      ' is on. These two fields are only ever set True here.
      If m_DateRelative = False Then
        If DateLow = DBDateZero AndAlso DateHigh = DBDateZero Then
          m_NoDateFilters = True
        Else
          m_FilterByDate = True
        End If
      Else
        ' Relative dates are stored as offsets from DBDateZero. For example, DBDateZero plus 7
        ' days and 06:00 gives RelativeFromDays 7 and RelativeFromTime 06:00.
        m_RelativeFromDays = m_DateLow.Subtract(DBDateZero).Days
        m_RelativeFromTime = m_DateLow.TimeOfDay
        If m_DateHigh <> DBDateZero Then
          ' #12/30/9999# means there is no upper bound and is folded to DBDateZero, giving
          ' RelativeToDays 0 and RelativeToTime 00:00.
          If m_DateHigh = #12/30/9999# Then m_DateHigh = DBDateZero
          m_RelativeToDays = m_DateHigh.Subtract(DBDateZero).Days
          m_RelativeToTime = m_DateHigh.TimeOfDay
        End If
      End If
      CacheOriginalPropertyValue("RelativeFromDays", RaiseChangeEvents)
      CacheOriginalPropertyValue("RelativeFromTime", RaiseChangeEvents)
      CacheOriginalPropertyValue("RelativeToDays", RaiseChangeEvents)
      CacheOriginalPropertyValue("RelativeToTime", RaiseChangeEvents)

      m_ArchiveRuleId = m_RelationRulesRow.ArchiveRuleId
      CacheOriginalPropertyValue("ArchiveRuleId", RaiseChangeEvents)
      m_ArchiveAccessInherit = (m_RelationRulesRow.Flags And 8388608) <> 0
      CacheOriginalPropertyValue("ArchiveAccessInherit", RaiseChangeEvents)
      m_ArchiveAccessCopied = (m_RelationRulesRow.Flags And 16777216) <> 0
      CacheOriginalPropertyValue("ArchiveAccessCopied", RaiseChangeEvents)

      ' Methods 2 and 3 show the multi-way options, and method 10 hides the delta options; every
      ' other method shows deltas and hides multi-way.
      If m_RuleMethod = 3 OrElse m_RuleMethod = 2 Then
        m_MultiwayVisibility = Visibility.Visible
      Else
        m_MultiwayVisibility = Visibility.Collapsed
      End If
      If m_RuleMethod = 10 Then
        m_DeltaOptsVisibility = Visibility.Collapsed
      Else
        m_DeltaOptsVisibility = Visibility.Visible
      End If

      m_DeleteDestFile = m_DeleteFileSize <> 0
      ' The display name joins message 736, filled with the rule number, to the method name, then
      ' the subfolder and file masks. ModuleName is renamed so later trace entries carry the
      ' method name.
      m_RuleName = SPI_Msg(736, {m_RuleNumber.ToString}) & cSyncCommon.MethodName(CShort(m_RuleMethod), m_HasArchivePaths) & ", " & m_SubDirs & m_FileMasks
      m_RuleMethodString = cSyncCommon.MethodName(CShort(m_RuleMethod), m_HasArchivePaths)
      m_ObjectName = m_RuleMethodString
      ModuleName = $"DesktopRuleItem[{m_ObjectName}]"

      ' The name properties raise their events only when the caller asks for change events.
      If RaiseChangeEvents Then
        OnPropertyChanged("RuleName", True, False)
        OnPropertyChanged("RuleMethodString", True, False)
        OnPropertyChanged("ObjectName", True, False)
      End If
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      Throw
    Finally
      cSPI.MELRADEXExit(Ent)
    End Try
  End Sub

End Class
End Namespace
