' Holds the ordered rules of one job as a tree node whose children are rule items, numbered in
' list order. The constructor copies context from the parent job and calls LoadRules, which merges
' the job's rule rows from the database into the collection by rule number. Adding, deleting and
' moving rules, and adding or removing root paths, change the in-memory items and put removed
' rules in a pending list. ApplyUpdates then deletes, re-creates or saves rule items, and
' DbUpdateCompleted finishes them, clears the pending state and raises RuleSetChanged. HasChanges
' and HasErrors roll up the state of the rules.
Imports System.Collections.ObjectModel
Imports LandaRia.MELRADEXBase
Imports ZendaTec
Imports SyncSQLDBLib
Imports WelreRix

Namespace SyncDesktop
Public Class RuleSet
 Inherits TreeObjectItem

 ''' <summary>
 ''' Label passed to the timing Enter calls. While the constructor runs, m_ParentJob is still
 ''' Nothing, so the label there is just RuleSet.
 ''' </summary>
 Private ReadOnly Property ModuleName As String
  Get
   If ParentJob Is Nothing Then Return "RuleSet"
   Return $"RuleSet[{ParentJob.ObjectName}]"
  End Get
 End Property

 Public Event RuleSetChanged(sender As RuleSet)
 ''' <summary>
 ''' Rule items in display order. Every entry is cast to DesktopRuleItem elsewhere, so only that
 ''' type may be added. MoveRule and the CanMove checks treat rule number N as sitting at index N-1.
 ''' </summary>
 Private m_Rules As New ObservableCollection(Of TreeObjectItem)
 Private m_JobId As Integer = 0
 ''' <summary>
 ''' Captured once from the parent's root set and handed to rules built by LoadRules; GetNewRuleItem
 ''' reads the parent's current value instead.
 ''' </summary>
 Private m_HasArchivePaths As Boolean = False
 Private m_ParentJob As DesktopJobItem = Nothing
 ''' <summary>
 ''' Rules taken out of m_Rules whose database delete is still pending. This list makes HasChanges
 ''' true and is emptied only by DbUpdateCompleted.
 ''' </summary>
 Private m_DeletedRules As New List(Of DesktopRuleItem)
 ''' <summary>
 ''' True from an ApplyUpdates that received a caller's context until the following
 ''' DbUpdateCompleted.
 ''' </summary>
 Private m_DbUpdateSkipped As Boolean = False
 ''' <summary>
 ''' Set by MoveRule and cleared by DbUpdateCompleted.
 ''' </summary>
 Private m_RulesResequenced As Boolean = False

 Public Sub New(ParentJob As DesktopJobItem)
  Dim TimerKey As Integer

  Try
   TimerKey = cSPI.MELRADEXEnter($"{ModuleName}.New (Create)")

   FolderType = TreeObjectType.RuleSet
   ParentFolder = ParentJob
   m_ParentJob = ParentJob
   ParentDesktopFolder = ParentJob.ParentDesktopFolder
   IsSqlProtectionObject = ParentJob.IsSqlProtectionObject
   IsSyncEndpointObject = ParentJob.IsSyncEndpointObject

   m_JobId = ParentJob.JobId
   m_HasArchivePaths = ParentJob.RootSet.HasArchivePaths
   Permissions = ParentJob.Permissions
   PathName = "RuleSet"
   MustRaiseParentHasChanges = True

   ' Runs last because the query filters on m_JobId and new items need Permissions and
   ' m_HasArchivePaths, all set above. Exceptions are reported and swallowed here, so the object
   ' can exist with a partial rule list.
   LoadRules()

  Catch ex As Exception
   g_WPFThemes.DebugNotify(ex)
  Finally
   cSPI.MELRADEXExit(TimerKey)
  End Try

 End Sub

 Public ReadOnly Property Rules As ObservableCollection(Of TreeObjectItem)
  Get
   Return m_Rules
  End Get
 End Property

 Public ReadOnly Property ParentJob As DesktopJobItem
  Get
   Return m_ParentJob
  End Get
 End Property

 Public ReadOnly Property RulesResequenced As Boolean
  Get
   Return m_RulesResequenced
  End Get
 End Property

 Public Sub LoadRules()
  Dim TimerKey As Integer
  Dim RulesInRuleSet As List(Of RelationRule)
  Dim RulesCount As Integer
  Dim RulesLoadedCount As Integer

  Try
   TimerKey = cSPI.MELRADEXEnter($"{ModuleName}.LoadRules")

   ' Remembers how many items existed before the merge so surplus trailing items can be dropped
   ' afterwards.
   RulesCount = m_Rules.Count
   RulesLoadedCount = 0
   Using TempContext As SureSyncEntities = cSyncDBAccess.CreateDBContext
    ' Reads without change tracking, sorted by rule number, so new items are appended in numeric
    ' order.
    RulesInRuleSet = EntityHelper.ExecuteLinqQuery(Function()
                                                    Return (From RuleItem As RelationRule In TempContext.RelationRules.AsNoTracking
                                                            Where RuleItem.RelationId = m_JobId
                                                            Order By RuleItem.RuleNumber
                                                            Select RuleItem).ToList
                                                   End Function, "RulesList")

    For Each Rule As RelationRule In RulesInRuleSet
     Dim ObjChg As ObjectChange
     Dim ExistingRule As DesktopRuleItem = Nothing

     'Load Rule into rule list here
     For iRules As Integer = 0 To m_Rules.Count - 1
      ' Matches by rule number, not position. An existing item with that number is refreshed in
      ' place through an ObjectChange carrying the job id and rule number, so the same object
      ' stays in the list.
      If CType(m_Rules(iRules), DesktopRuleItem).RuleNumber = Rule.RuleNumber Then
       ExistingRule = CType(m_Rules(iRules), DesktopRuleItem)
       Exit For
      End If
     Next
     If ExistingRule Is Nothing Then
      Dim objItem As DesktopRuleItem = Nothing

      objItem = New DesktopRuleItem(Rule, ParentDesktopFolder, Me, m_HasArchivePaths, Permissions)
      m_Rules.Add(objItem)
     Else
      ObjChg = New ObjectChange
      ObjChg.RelationId = m_JobId
      ObjChg.RuleNumber = Rule.RuleNumber
      ExistingRule.UpdateFolderItem(ObjChg)
     End If
     RulesLoadedCount += 1
    Next

    ' Drops items beyond the number of rows loaded, working backwards so RemoveAt does not shift
    ' indexes still to be visited. Example: 5 items before and 3 rows now, so indexes 4 and 3 go.
    ' If a removed item was selected, the parent job is selected and expanded.
    If RulesLoadedCount < RulesCount Then
     For iRULECount = RulesCount - 1 To RulesLoadedCount Step -1
      If m_Rules.Item(iRULECount).IsSelected Then
       ParentJob.IsSelected = True
       ParentJob.IsExpanded = True
      End If
      m_Rules.RemoveAt(iRULECount)
     Next
    End If
   End Using
  Catch ex As Exception
   g_WPFThemes.DebugNotify(ex)
   ' Unlike the constructor's handler, this one rethrows after reporting.
   Throw
  Finally
   cSPI.MELRADEXExit(TimerKey)
  End Try

 End Sub

 Public Overrides ReadOnly Property HasChanges As Boolean
  Get
   Dim ObjChanged As Boolean = MyBase.HasChanges

   ' Pending deletes count as changes even when every remaining rule is unchanged.
   ObjChanged = ObjChanged OrElse m_DeletedRules.Count <> 0
   If Not ObjChanged Then
    ' Stops at the first changed rule; an empty list leaves the base result.
    For Each RuleItem As TreeObjectItem In m_Rules
     ObjChanged = RuleItem.HasChanges
     If ObjChanged Then Exit For
    Next
   End If
   Return ObjChanged
  End Get
 End Property

 Public Overrides ReadOnly Property HasErrors As Boolean
  Get
   Dim ObjHasErrors As Boolean = MyBase.HasErrors

   If Not ObjHasErrors Then
    ' Same short-circuit roll-up as HasChanges, without any pending-delete term.
    For Each RuleItem As TreeObjectItem In m_Rules
     ObjHasErrors = RuleItem.HasErrors
     If ObjHasErrors Then Exit For
    Next
   End If
   Return ObjHasErrors
  End Get
 End Property

 Public Overrides Sub ApplyUpdates(Optional PassedContext As SureSyncEntities = Nothing)
  Dim TimerKey As Integer
  Dim DeletedRules As List(Of DesktopRuleItem)

  Try
   TimerKey = cSPI.MELRADEXEnter($"{ModuleName}.ApplyUpdates")

   ' A caller-supplied context means that caller finishes the update, so DbUpdateCompleted is not
   ' called below in that case.
   m_DbUpdateSkipped = PassedContext IsNot Nothing
   DeletedRules = New List(Of DesktopRuleItem)
   ' Sync rules left with no paths are gathered first and removed in a second loop, because
   ' removing from m_Rules while enumerating it throws.
   For Each Rule As DesktopRuleItem In m_Rules
    If Rule.IsSureSyncObject Then
     If Rule.RulePaths.Count = 0 Then DeletedRules.Add(Rule)
    End If
   Next

   For Each Rule As DesktopRuleItem In DeletedRules
    m_Rules.Remove(Rule)
    m_DeletedRules.Add(Rule)
   Next

   ' Runs DeleteItem on every pending delete, including rules already queued by DeleteRuleItem.
   For Each Rule As DesktopRuleItem In m_DeletedRules
    Rule.DeleteItem()
   Next

   For Each Rule As DesktopRuleItem In m_Rules
    ' A rule whose number changed is cloned and deleted rather than edited in place.
    If Rule.RuleNumberChanged Then Rule.CloneAndDeleteItem()
   Next

   ' Saves changed rules from the highest index down to index 0.
   For iRules As Integer = m_Rules.Count - 1 To 0 Step -1
    Dim RuleItem As TreeObjectItem = m_Rules.Item(iRules)
    If RuleItem.HasChanges Then
     RuleItem.ApplyUpdates(PassedContext)
    End If
   Next
   If PassedContext Is Nothing Then
    DbUpdateCompleted(UpdateType.Update)
   End If
   RaiseHasChanges()
  Catch ex As Exception
   g_WPFThemes.DebugNotify(ex)
   Throw
  Finally
   cSPI.MELRADEXExit(TimerKey)
  End Try

 End Sub

 Public Overrides Sub DbUpdateCompleted(UpdatePerformed As UpdateType, Optional SkipObjectChanges As Boolean = False)
  Try
   ' Only rules still flagged as changed are finalised as updates, and pending deletes are
   ' finalised as deletes. The list and both flags are then reset before listeners get
   ' RuleSetChanged.
   For Each Rule As TreeObjectItem In m_Rules
    If Rule.HasChanges Then Rule.DbUpdateCompleted(UpdateType.Update, SkipObjectChanges)
   Next
   For Each Rule As DesktopRuleItem In m_DeletedRules
    Rule.DbUpdateCompleted(UpdateType.Delete)
   Next

   m_DbUpdateSkipped = False
   m_RulesResequenced = False
   m_DeletedRules.Clear()
   RaiseEvent RuleSetChanged(Me)
  Catch ex As Exception
   g_WPFThemes.DebugNotify(ex)
   Throw
  End Try

 End Sub

 Public Overrides Sub CancelUpdates()
  Try
   ' Reverts the set's own values, then each changed rule. Errors are reported but not rethrown.
   MyBase.CancelUpdates()
   For Each Rule As DesktopRuleItem In m_Rules
    If Rule.HasChanges Then Rule.CancelUpdates()
   Next
  Catch ex As Exception
   g_WPFThemes.DebugNotify(ex)
  End Try

 End Sub

 Public Sub AddRootPath(RootPath As RootPathItem)
  Dim TimerKey As Integer

  Try
   TimerKey = cSPI.MELRADEXEnter($"{ModuleName}.AddRootPath")
   ' Propagates the new root to each rule currently in the list.
   For Each RuleItem As DesktopRuleItem In m_Rules
    RuleItem.AddNewRulePath(RootPath)
   Next
  Catch ex As Exception
   g_WPFThemes.DebugNotify(ex)
   Throw
  Finally
   cSPI.MELRADEXExit(TimerKey)
  End Try

 End Sub

 Public Sub DeleteRootPath(RootPath As RootPathItem)
  Dim TimerKey As Integer

  Try
   TimerKey = cSPI.MELRADEXEnter($"{ModuleName}.DeleteRootPath")
   ' Removes the root's path from each rule currently in the list; ApplyUpdates later queues sync
   ' rules left with no paths for deletion.
   For Each RuleItem As DesktopRuleItem In m_Rules
    RuleItem.DeleteRulePath(RootPath)
   Next
  Catch ex As Exception
   g_WPFThemes.DebugNotify(ex)
   Throw
  Finally
   cSPI.MELRADEXExit(TimerKey)
  End Try

 End Sub

 Public Sub CreateDefaultSQLRule(JobId As Integer, IsRestore As Boolean, SourceSQLRoot As RootPathItem, DestSQLRoot As RootPathItem)
  Dim TimerKey As Integer
  Dim NewRule As DesktopRuleItem

  Try
   TimerKey = cSPI.MELRADEXEnter($"{ModuleName}.CreateDefaultSQLRule")

   ' Builds rule number 1 without archive paths and with the job's wizard flag. It gets the source
   ' root, then the destination root, and is appended without checking or renumbering existing
   ' rules.
   NewRule = New DesktopRuleItem(ParentDesktopFolder, Me, False, Permissions, 1, JobId, IsRestore, ParentJob.AsWizard)
   NewRule.AddNewRulePath(SourceSQLRoot)
   NewRule.AddNewRulePath(DestSQLRoot)
   m_Rules.Add(NewRule)

  Catch ex As Exception
   g_WPFThemes.DebugNotify(ex)
   Throw
  Finally
   cSPI.MELRADEXExit(TimerKey)
  End Try

 End Sub

 Public Overrides Function DeleteItem(Optional ForceDelete As Boolean = False, Optional PassedContext As SureSyncEntities = Nothing) As Boolean
  ' The set itself cannot be deleted, run as a wizard, or updated from an ObjectChange; these
  ' overrides throw.
  Throw New NotSupportedException()
 End Function

 Public Overrides Function RunWizard(ByRef WizNav As WizardNavigation) As Object
  Throw New NotSupportedException()
 End Function

 ''' <summary>
 ''' Nothing to snapshot or validate at this level; these overrides do nothing.
 ''' </summary>
 Protected Overrides Sub SetOriginalValues(Optional IsNewItem As Boolean = False, Optional RaiseChangeEvents As Boolean = False)
 End Sub

 Public Overrides Function UpdateFolderItem(ArgClass As ObjectChange) As TreeObjectItem
  Throw New NotSupportedException()
 End Function

 Public Overrides Sub ValidateInput(TabType As UIPropertyTabs)
 End Sub

 Protected Overrides Sub ValidateProperty(PropName As String)
 End Sub

 Public Function GetNewRuleItem(NewRuleNum As Integer, AsWizard As Boolean, Optional CopyFromRow As RelationRule = Nothing) As DesktopRuleItem
  Dim TimerKey As Integer
  Dim NewRule As DesktopRuleItem = Nothing

  Try
   TimerKey = cSPI.MELRADEXEnter($"{ModuleName}.GetNewRuleItem")

   With CType(ParentFolder, DesktopJobItem)
    ' Without a source row the rule is new and takes the wizard flag. With CopyFromRow, that row
    ' is passed to the constructor along with the new number. Both take the job id, restore flag,
    ' permissions and archive setting from the parent job at call time.
    If CopyFromRow Is Nothing Then
     NewRule = New DesktopRuleItem(ParentDesktopFolder, Me, .RootSet.HasArchivePaths, .Permissions, NewRuleNum, .JobId, .IsRestore, AsWizard)
    Else
     NewRule = New DesktopRuleItem(CopyFromRow, ParentDesktopFolder, Me, .RootSet.HasArchivePaths, .Permissions, NewRuleNum, .JobId, .IsRestore)
    End If
   End With
  Catch ex As Exception
   ' Returns Nothing when construction fails, which CreateNewRule checks.
   g_WPFThemes.DebugNotify(ex)
  Finally
   cSPI.MELRADEXExit(TimerKey)
  End Try

  Return NewRule
 End Function

 Public Sub CreateNewRule(NewRuleNum As Integer)
  Dim TimerKey As Integer
  Dim NewRuleItem As DesktopRuleItem
  Dim WizResult As Boolean?

  Try
   TimerKey = cSPI.MELRADEXEnter($"{ModuleName}.CreateNewRule")
   Dim ParentJob As DesktopJobItem = CType(ParentFolder, DesktopJobItem)

   NewRuleItem = GetNewRuleItem(NewRuleNum, True)
   If NewRuleItem Is Nothing Then Exit Sub
   ' Start the wizard
   Dim RuleWiz As New WizardForm(NewRuleItem, True) With {.Owner = System.Windows.Application.Current.MainWindow}
   ' ShowDialog returns a nullable Boolean. Only an explicit False cancels, because a Nothing
   ' result makes the comparison Nothing, which If treats as not true.
   WizResult = RuleWiz.ShowDialog()
   If WizResult = False Then Exit Sub
   ' The accepted rule is inserted and renumbered, then ApplyUpdates commits the whole set at
   ' once.
   AddRuleItem(NewRuleItem)
   ApplyUpdates() 'Commit to DB right away
  Catch ex As Exception
   g_WPFThemes.DebugNotify(ex)
  Finally
   cSPI.MELRADEXExit(TimerKey)
  End Try

 End Sub

 Public Sub AddRuleItem(NewRule As DesktopRuleItem)
  Dim TimerKey As Integer

  Try
   TimerKey = cSPI.MELRADEXEnter($"{ModuleName}.AddRuleItem")

   ' A rule number of 0 means append. It becomes 1 for an empty list, otherwise one more than the
   ' last rule's number.
   If NewRule.RuleNumber = 0 Then
    If m_Rules.Count = 0 Then
     NewRule.RuleNumber = 1
    Else
     With CType(m_Rules.Last, DesktopRuleItem)
      NewRule.RuleNumber = .RuleNumber + 1
     End With
    End If
   End If

   If m_Rules.Count = 0 Then
    m_Rules.Add(NewRule)
   Else
    'Resequence all rules if necessary starting with the current rule number and increment all rule numbers after this for the entire list
    Dim NewRuleNum As Integer = NewRule.RuleNumber + 1
    Dim CurrentRule As DesktopRuleItem = Nothing
    Dim InsertIndex As Integer = 0

    ' Finds the first rule numbered at or above the new one. If none is found, the loop ends with
    ' InsertIndex equal to Count, so Insert appends.
    For InsertIndex = 0 To m_Rules.Count - 1
     CurrentRule = CType(m_Rules.Item(InsertIndex), DesktopRuleItem)
     If CurrentRule.RuleNumber >= NewRule.RuleNumber Then
      Exit For
     End If
    Next

    m_Rules.Insert(InsertIndex, NewRule)

    'If we inserted at the end of the list then this assignment is unnecessary here.
    If InsertIndex = m_Rules.Count - 1 Then
     NewRule.RuleNumber = CurrentRule.RuleNumber + 1
    Else
     'Adjust the rule number for every subsequent rule from here on
     For iRule As Integer = InsertIndex + 1 To m_Rules.Count - 1
      CurrentRule = CType(m_Rules.Item(iRule), DesktopRuleItem)
      CurrentRule.RuleNumber = NewRuleNum
      NewRuleNum += 1
     Next
    End If
   End If
  Catch ex As Exception
   g_WPFThemes.DebugNotify(ex)
   Throw
  Finally
   cSPI.MELRADEXExit(TimerKey)
  End Try

 End Sub

 Public Sub DeleteRuleItem(RuleItemToDelete As DesktopRuleItem, UpdateDB As Boolean)
  Dim TimerKey As Integer
  Dim NewRuleNum As Integer

  Try
   TimerKey = cSPI.MELRADEXEnter($"{ModuleName}.DeleteRuleItem")
   ' Asks the user with a formatted message naming the rule; declining leaves everything
   ' unchanged.
   If Not g_WPFThemes.DisplayConfirm(String.Format(SPI_Msg(6039), RuleItemToDelete.RuleName)) Then Exit Sub

   ' The rule leaves the list and joins the pending deletes before renumbering, so ApplyUpdates
   ' and DbUpdateCompleted can finish it later.
   m_Rules.Remove(RuleItemToDelete)
   m_DeletedRules.Add(RuleItemToDelete)
   RuleItemToDelete.DeleteItem()

   'Resequence rule numbers
   NewRuleNum = RuleItemToDelete.RuleNumber
   ' Closes the gap: rules above the deleted number shift down one by one, starting at that
   ' number. Deleting 2 from 1, 2, 3, 4 gives 1, 2, 3.
   For Each Rule As DesktopRuleItem In m_Rules
    If Rule.RuleNumber > RuleItemToDelete.RuleNumber Then
     Rule.RuleNumber = NewRuleNum
     NewRuleNum += 1
    End If
   Next
   ' When UpdateDB is False, the delete and the new numbers stay pending until the next
   ' ApplyUpdates.
   If UpdateDB Then
    ApplyUpdates() 'Commit immediately so we don't have to worry about the row number being wrong in the db.
   End If
   RaiseHasChanges()
  Catch ex As Exception
   g_WPFThemes.DebugNotify(ex)
   Throw
  Finally
   cSPI.MELRADEXExit(TimerKey)
  End Try

 End Sub

 Public Function CanMoveRuleUp(RuleNum As Integer) As Boolean
  Dim CanMoveUp As Boolean = False

  Try
   ' Rule 1 is already first, and a single rule has nowhere to go. This relies on rule numbers
   ' running from 1 to Count.
   If RuleNum = 1 OrElse m_Rules.Count = 1 Then Exit Function

   CanMoveUp = True
  Catch ex As Exception
   g_WPFThemes.DebugNotify(ex)
  End Try

  Return CanMoveUp
 End Function

 Public Function CanMoveRuleDown(RuleNum As Integer) As Boolean
  Dim CanMoveDown As Boolean = False

  Try
   ' The last rule is the one whose number equals the count.
   If m_Rules.Count = 1 OrElse RuleNum = m_Rules.Count Then Exit Function

   CanMoveDown = True

  Catch ex As Exception
   g_WPFThemes.DebugNotify(ex)
  End Try

  Return CanMoveDown
 End Function

 Public Sub MoveRule(RuleNum As Integer, MoveUp As Boolean)
  Dim RuleItem As DesktopRuleItem

  Try
   ' After ObservableCollection.Move the two neighbours swap numbers. Moving rule 3 up puts it at
   ' index 1 as rule 2, and the former rule 2 lands at index 2 as rule 3. Indexes are not checked
   ' here; the CanMove functions tell which moves have a neighbour, and a failed move is only
   ' reported.
   Dim RuleIndex As Integer = RuleNum - 1
   If MoveUp Then
    m_Rules.Move(RuleIndex, RuleIndex - 1)
    RuleItem = CType(m_Rules(RuleIndex), DesktopRuleItem)
    RuleItem.RuleNumber = RuleItem.RuleNumber + 1
    RuleItem = CType(m_Rules(RuleIndex - 1), DesktopRuleItem)
    RuleItem.RuleNumber = RuleItem.RuleNumber - 1

   Else
    m_Rules.Move(RuleIndex, RuleIndex + 1)
    RuleItem = CType(m_Rules(RuleIndex), DesktopRuleItem)
    RuleItem.RuleNumber = RuleItem.RuleNumber - 1
    RuleItem = CType(m_Rules(RuleIndex + 1), DesktopRuleItem)
    RuleItem.RuleNumber = RuleItem.RuleNumber + 1

   End If
   ' Marks the set as resequenced until DbUpdateCompleted. The new numbers reach the database when
   ' ApplyUpdates sees each rule's RuleNumberChanged.
   m_RulesResequenced = True
  Catch ex As Exception
   g_WPFThemes.DebugNotify(ex)
  End Try

 End Sub

End Class
End Namespace
