' Holds the top-level folders shown in the tree for the selected ribbon tab, rebuilds them from
' the sync database, and applies ObjectChange records to the tree. Lookups walk
' m_DesktopFoldersCollection and each folder's system folders, and the first match is returned.
' The paste methods copy a job, schedule or rule from a source database into the current one,
' creating server, agent-config and FTP rows when needed. Each paste then builds an ObjectChange,
' applies it to the local tree through UpdateDesktopItem, and passes it to SendChangeRec.
' LoadDesktopFolders must run first, because it places the system folder at index 0 and sets
' g_SQLRootFolderId or g_SyncEndpointRootFolderId. Later methods rely on that index 0 entry.
' PasteScheduleItem calls PasteJobItem to copy the jobs its steps refer to.
Imports WelreRix
Imports ZendaTec
Imports ZendaTec.ObjectChange
Imports LandaRia
Imports LandaRia.MELRADEXBase
Imports SPIStdBaseWLib
Imports ElvaVo
Imports ElvaVo.MELRADEXEnums
Imports ElvaVo.SureSyncEnums
Imports System.Collections.ObjectModel
Imports System.Linq
Imports System.Data
Imports System.Data.Entity
Namespace SyncDesktop
''' <summary>
''' The set passes itself (Me) as the owner of every DesktopFolder and DesktopScheduleItem it
''' builds. Those objects can reach back through RaiseInternalObjChanged to raise
''' InternalObjectChanged on this set.
''' </summary>
Public Class DesktopFoldersSet
    Const ModuleName As String = "DesktopFoldersSet"
    ''' <summary>
    ''' Raised only through RaiseInternalObjChanged, with this set as sender. It lets listeners
    ''' learn of changes that items owned by the set report.
    ''' </summary>
    Public Event InternalObjectChanged(ByVal sender As Object, ByVal args As InteralObjectChangedArgs)
    ''' <summary>
    ''' Index 0 is the system folder added first by LoadDesktopFolders. AddDesktopFolder starts its
    ''' sorted insert at index 1, so that entry stays at the top. GetConnectionItemsByAgentConfigId,
    ''' DeleteDesktopFolder and the root-delete path of UpdateDesktopItem all read index 0 directly.
    ''' Being an ObservableCollection, every Add, Insert, Remove and Clear raises a
    ''' collection-changed notification.
    ''' </summary>
    Private m_DesktopFoldersCollection As New ObservableCollection(Of DesktopFolder)

    ''' <summary>
    ''' Returns the live collection, not a copy, so callers that add or remove through it change
    ''' what this set and the tree see.
    ''' </summary>
    Public ReadOnly Property DesktopFoldersCollection() As ObservableCollection(Of DesktopFolder)
        Get
            Return m_DesktopFoldersCollection
        End Get
    End Property

    ''' <summary>
    ''' Linear scan in collection order. The first folder whose DesktopFolderId equals FolderId
    ''' wins, and Nothing is returned when none matches.
    ''' </summary>
    Public Function GetDesktopFolderById(ByVal FolderId As Integer) As DesktopFolder
        Dim ReturnObj As DesktopFolder = Nothing
        Try
            For Each DesktopFolder As DesktopFolder In m_DesktopFoldersCollection
                If DesktopFolder.DesktopFolderId = FolderId Then
                    ReturnObj = DesktopFolder
                    Exit For
                End If
            Next
        Catch ex As Exception
            Throw
        End Try

        Return ReturnObj

    End Function
    ''' <summary>
    ''' Walks a path of PathName segments down the tree and returns the deepest item matched. A
    ''' segment that matches nothing at a nested level stops the walk, and the last item found is
    ''' returned. For example, "Top", "Jobs", "Missing" returns the Jobs item. If no top-level
    ''' folder matches, the result is Nothing.
    ''' </summary>
    Public Function GetTreeObjectByPath(ByVal PathToFind As String) As TreeObjectItem
        Dim ReturnObj As TreeObjectItem = Nothing
        Try
            ' Segments are separated by the character with code 1, not by a slash. A path without
            ' that character is treated as a single top-level name.
            Dim PathElements = PathToFind.Split(ChrW(1))

            Dim CurItem As TreeObjectItem = Nothing
            For Each PathPart As String In PathElements
                ' RuleSet segments are passed over wherever they appear, so a path through a rule
                ' set resolves the same as one without that segment.
                If PathPart = "RuleSet" Then Continue For
                ' While no top-level folder has matched yet, each segment is tried against the
                ' top-level folders again. A leading segment that does not match is therefore
                ' skipped instead of failing the lookup.
                If CurItem Is Nothing Then
                    For Each DesktopFolder As DesktopFolder In m_DesktopFoldersCollection
                        If DesktopFolder.PathName = PathPart Then
                            CurItem = DesktopFolder
                            Exit For
                        End If
                    Next
                Else
                    Dim cItem = CurItem
                    Dim NextItem As TreeObjectItem = Nothing
                    For Each Item As TreeObjectItem In cItem.FolderObjects
                        If Item.PathName = PathPart Then
                            NextItem = Item
                            Exit For
                        End If
                    Next
                    ' An unmatched nested segment ends the walk, and CurItem keeps the last
                    ' successful match, so callers get a partial match rather than Nothing.
                    If NextItem Is Nothing Then
                        Exit For
                    Else
                        CurItem = NextItem
                    End If
                End If
            Next
            ' After the loop, CurItem is the deepest item reached, or Nothing when the first
            ' usable segment never matched a top-level folder.
            ReturnObj = CurItem
        Catch ex As Exception
            Throw
        End Try
        Return ReturnObj
    End Function
    ''' <summary>
    ''' Only the first path segment is used. It returns the top-level folder with that PathName, or
    ''' Nothing, and ignores the rest of the path.
    ''' </summary>
    Public Function GetTreeJobGroupFromPath(ByVal PathToFind As String) As TreeObjectItem
        Dim PathElements As String() = PathToFind.Split(ChrW(1))

        For Each DesktopFolder As DesktopFolder In m_DesktopFoldersCollection
            ' Split always yields at least one element, so PathElements(0) exists even for an
            ' empty string. An empty string is then compared against PathName.
            If DesktopFolder.PathName = PathElements(0) Then
                Return DesktopFolder
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Applies one ObjectChange to the tree, and the order of the tests decides the handling. A
    ''' root insert for an unknown folder loads and adds that folder. A log-receiver flag is handled
    ''' before any property type. User-profile and admin-group changes are ignored. Anything else is
    ''' routed to the owning top-level folder. CurSelectedItem is used only afterwards, to move the
    ''' selection to the changed item after a rule or job insert or delete. Exceptions are reported
    ''' through DebugNotify and are not rethrown to the caller.
    ''' </summary>
    Public Sub UpdateDesktopItem(ByVal ObjectChange As ObjectChange, ByVal CurSelectedItem As TreeObjectItem)

        '   Use the change record to determine what type of object has changed
        Dim EnterToken As Integer
        Try
            ' The token from MELRADEXEnter is handed back to MELRADEXExit in the Finally block, so
            ' the two calls are paired on every path, including the early Returns.
            EnterToken = cSPI.MELRADEXEnter("DesktopFoldersSet.UpdateDesktopItem")
            ' A root insert has two outcomes. If the folder is already in the collection, the
            ' insert flag is cleared and processing continues as an update. Otherwise the folder
            ' row is read and a new top-level folder is added.
            If ObjectChange.PropertyType = PropertyPageTypes.ptRoot AndAlso (ObjectChange.Flags And ObjChangeFlags.ocInsert) Then
                ' Selecting True and taking FirstOrDefault gives True when a folder with that id
                ' exists and False (the Boolean default) when none does.
                If (From df In m_DesktopFoldersCollection Where df.DesktopFolderId = ObjectChange.FolderId).Select(Function(df) True).FirstOrDefault Then
                    ' With ocInsert cleared, control falls through to the general path below,
                    ' where the existing folder is updated through UpdateFolderItem instead of
                    ' being added twice.
                    ObjectChange.Flags = ObjectChange.Flags And Not (ObjChangeFlags.ocInsert)    '   Removed ocInsert flag
                Else
                    '   New Desktop Folder
                    Dim DesktopFolder As DesktopFolder
                    ' Reads the folder row with a ReadCommitted context and no change tracking,
                    ' since the row is only used to build the tree object.
                    Using SyncDBContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                        Dim NewDesktopFolderRow = EntityHelper.ExecuteLinqQuery(Of SyncSQLDBLib.DesktopFolder)(Function() (From r In SyncDBContext.DesktopFolders.AsNoTracking
                                                                                                                           Where r.DesktopFolderId = ObjectChange.FolderId
                                                                                                                           Select r).FirstOrDefault, "NewDesktopFolderRow")
                        DesktopFolder = New DesktopFolder(NewDesktopFolderRow, Me)
                        ' AddDesktopFolder places the new folder in name order after index 0, then
                        ' scrolls to it in its own Finally block.
                        AddDesktopFolder(DesktopFolder)
                        g_MainWindow.ctlSureSyncUI.ScrollTreeNodeIntoView(DesktopFolder)
                    End Using
                    Return
                End If
            End If
            ' Log-receiver changes are tested first, so a change with that flag never reaches the
            ' property-type branches below. If no log-receiver folder is in the tree yet,
            ' LoadLogReceivers may add one. Otherwise the existing one applies the change itself.
            If ObjectChange.Flags And ObjChangeFlags.ocLogReceiverChanged Then
                '   Log Receiver changes
                Dim LogReceiver = (From df In DesktopFoldersCollection Where df.IsLogReceiver).FirstOrDefault
                If LogReceiver Is Nothing Then
                    LoadLogReceivers()
                Else
                    LogReceiver.UpdateLogReceivers(ObjectChange)
                End If
            ElseIf ObjectChange.PropertyType = PropertyPageTypes.ptUserProfile Then
                '   We do not display any user information in the UI.  The information is accessible from the property pages
                '   particularly, group membership selection.
                Return
            ElseIf ObjectChange.PropertyType = PropertyPageTypes.ptAdminGroup Then
                ' Admin-group changes, like user-profile changes, leave the tree untouched.
                Return
            Else
                ' Computer-account changes always belong to the computers folder, so FolderId is
                ' overwritten with g_ComputersFolderId before the folder search. This also changes
                ' the ObjectChange object the caller passed in.
                If ObjectChange.PropertyType = PropertyPageTypes.ptComputerAccounts Then ObjectChange.FolderId = g_ComputersFolderId
                '   Find the parent tree node to which to add the change object or find the object to move or delete
                Dim DesktopFolder As DesktopFolder = Nothing
                ' Folders are searched in ascending DesktopFolderId order. An exact id match wins.
                ' A FolderId of 0 (as PasteRuleItem sends) picks the first folder with an id of 0
                ' or more in that order, but only on the SyncEndpoint or SureSync tab.
                For Each Folder As DesktopFolder In From fn In m_DesktopFoldersCollection
                                                    Order By fn.DesktopFolderId
                    If Folder.DesktopFolderId = ObjectChange.FolderId Then
                        DesktopFolder = Folder
                        Exit For
                    ElseIf ObjectChange.FolderId = 0 AndAlso Folder.DesktopFolderId >= 0 Then
                        ' This branch runs only when FolderId is 0. On the SyncEndpoint and
                        ' SureSync tabs the first non-negative folder is taken. On any other tab
                        ' the loop ends with DesktopFolder still Nothing.
                        If g_SelectedRibbonTab = MainWindow.SelectedTabType.SyncEndpoint Then
                            DesktopFolder = Folder
                        ElseIf g_SelectedRibbonTab <> MainWindow.SelectedTabType.SureSync Then
                            Exit For
                        Else
                            DesktopFolder = Folder
                        End If
                        Exit For
                    End If


                Next
                ' No owning folder means the change cannot be placed, so it is logged (when
                ' logging is active) and dropped.
                If DesktopFolder Is Nothing Then
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("No top folder found.")
                    Exit Sub
                End If

                ' Root changes act on the top-level folder itself. A delete removes it only when
                ' the id matched exactly, not when it was chosen through the FolderId 0 fallback,
                ' and then selects the first entry. Any other root change is passed to
                ' UpdateFolderItem.
                If ObjectChange.PropertyType = PropertyPageTypes.ptRoot Then
                    If (ObjectChange.Flags And ObjChangeFlags.ocDelete) <> 0 AndAlso
                                DesktopFolder.DesktopFolderId = ObjectChange.FolderId Then
                        m_DesktopFoldersCollection.Remove(DesktopFolder)
                        m_DesktopFoldersCollection(0).IsSelected = True
                    Else
                        DesktopFolder.UpdateFolderItem(ObjectChange)
                    End If
                    Return
                End If

                ' Server and workstation changes are handled by UpdateServers on the computers
                ' folder found above, and skip the selection logic.
                If ObjectChange.PropertyType = PropertyPageTypes.ptComputerAccounts Then
                    DesktopFolder.UpdateServers(ObjectChange)
                    Return
                End If

                Dim ChangedTreeItem As TreeObjectItem
                ' UpdateFolderItem returns the tree item it inserted, updated or removed, or
                ' Nothing. Only a non-Nothing result can move the selection below.
                ChangedTreeItem = DesktopFolder.UpdateFolderItem(ObjectChange)

                ' The selection is adjusted only for inserts or deletes, and only when something
                ' was selected and a changed item came back.
                If CurSelectedItem IsNot Nothing AndAlso ChangedTreeItem IsNot Nothing Then
                    ' And binds tighter than OrElse, so this reads (Flags And ocInsert) OrElse
                    ' (Flags And ocDelete). Each nonzero result counts as True.
                    If ObjectChange.Flags And ObjChangeFlags.ocInsert OrElse ObjectChange.Flags And ObjChangeFlags.ocDelete Then
                        If ObjectChange.PropertyType = PropertyPageTypes.ptRule Then
                            If CurSelectedItem.FolderType = TreeObjectItem.TreeObjectType.JobDefinitions Then
                                If ChangedTreeItem.FolderType = TreeObjectItem.TreeObjectType.Rule Then
                                    ' RuleNumber is 1-based and FolderObjects is 0-based. With
                                    ' JobDefinitions selected, rule 3 selects FolderObjects(2) of
                                    ' the selected item, so the selection stays inside the list
                                    ' the user is viewing.
                                    ChangedTreeItem = CurSelectedItem.FolderObjects(ObjectChange.RuleNumber - 1)
                                ElseIf ChangedTreeItem.FolderType = TreeObjectItem.TreeObjectType.JobDefinitions Then
                                    ChangedTreeItem = CurSelectedItem
                                End If
                            ElseIf CurSelectedItem.FolderType = TreeObjectItem.TreeObjectType.RuleWrapper Then
                                If ChangedTreeItem.FolderType = TreeObjectItem.TreeObjectType.Rule Then
                                    ' When a RuleWrapper is selected, the rule list belongs to its
                                    ' parent. A changed rule is located through ParentFolder, and
                                    ' a changed job selects the parent itself.
                                    ChangedTreeItem = CurSelectedItem.ParentFolder.FolderObjects(ObjectChange.RuleNumber - 1)
                                ElseIf ChangedTreeItem.FolderType = TreeObjectItem.TreeObjectType.Job Then
                                    ChangedTreeItem = CurSelectedItem.ParentFolder
                                End If
                            End If
                        End If
                        ' Deleting a job while JobDefinitions is selected moves the selection up
                        ' to the parent of that list.
                        If ObjectChange.PropertyType = PropertyPageTypes.ptRelationJobs Then
                            If ObjectChange.Flags And ObjChangeFlags.ocDelete AndAlso
                            CurSelectedItem.FolderType = TreeObjectItem.TreeObjectType.JobDefinitions Then
                                ChangedTreeItem = CurSelectedItem.ParentFolder
                            End If
                        End If
                        ' Setting IsSelected is what moves the tree selection. ChangedTreeItem can
                        ' be Nothing again here after the index lookups above.
                        If ChangedTreeItem IsNot Nothing Then ChangedTreeItem.IsSelected = True
                    End If
                End If
            End If
        Catch ex As Exception
            ' Errors are reported and swallowed, so callers such as the paste methods continue to
            ' SendChangeRec even when the local tree update failed.
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(EnterToken)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the folder, then picks a new selection. A SQL protection folder hands selection to
    ''' the folder with g_SQLRootFolderId, if it is present. Any other folder hands it to the entry
    ''' at index 0. ByRef has no effect, since the argument is never reassigned.
    ''' </summary>
    Public Sub DeleteDesktopFolder(ByRef DesktopFolderToDelete As DesktopFolder)
        m_DesktopFoldersCollection.Remove(DesktopFolderToDelete)
        If DesktopFolderToDelete.IsSqlProtectionObject Then
            Dim SQLRootFolder As TreeObjectItem = GetDesktopFolderById(g_SQLRootFolderId)
            If SQLRootFolder IsNot Nothing Then
                SQLRootFolder.IsSelected = True
            End If
        Else
            m_DesktopFoldersCollection(0).IsSelected = True
        End If

    End Sub
    ''' <summary>
    ''' Builds a new, unsaved folder of the requested kind and opens the wizard on it. The folder is
    ''' added to the tree only when the wizard reports success, so a cancelled wizard leaves the
    ''' collection unchanged.
    ''' </summary>
    Public Sub CreateNewDesktopFolder(ByVal IsSqlObject As Boolean, ByVal IsRootFolder As Boolean, ByVal IsEndpointObject As Boolean)
        Dim EnterToken As Integer
        Try
            EnterToken = cSPI.MELRADEXEnter("DesktopFoldersSet.CreateNewDesktopFolder")
            Dim NewDesktopFolder As New DesktopFolder(IsSqlObject, IsRootFolder, Me, True, IsEndpointObject, False)
            ' The wizard is modal and owned by the application's main window. ShowDialog blocks
            ' until it closes, and its result decides whether the folder is added.
            Dim Result = New WizardForm(NewDesktopFolder, False) With {.Owner = System.Windows.Application.Current.MainWindow}.ShowDialog()
            If Not Result Then
                Return
            End If
            AddDesktopFolder(NewDesktopFolder)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(EnterToken)
        End Try
    End Sub
    ''' <summary>
    ''' Keeps entries after index 0 in case-insensitive ObjectName order. The new folder is inserted
    ''' before the first later entry whose name sorts after it, or appended at the end. The Finally
    ''' block scrolls the tree to the new node on every path, including the early Return.
    ''' </summary>
    Public Sub AddDesktopFolder(ByRef NewDesktopFolder As DesktopFolder)
        '   Need to insert in sort order
        Try
            If m_DesktopFoldersCollection.Count = 0 Then
                m_DesktopFoldersCollection.Add(NewDesktopFolder)
            Else
                ' The scan starts at 1 so the system folder at index 0 never moves. Example: with
                ' [system, "Alpha", "Delta"] and new "beta", "beta" does not sort before "Alpha"
                ' but does before "Delta", so it is inserted at index 2.
                For FolderCount As Integer = 1 To m_DesktopFoldersCollection.Count - 1
                    If String.Compare(NewDesktopFolder.ObjectName, m_DesktopFoldersCollection(FolderCount).ObjectName, True) < 0 Then
                        m_DesktopFoldersCollection.Insert(FolderCount, NewDesktopFolder)
                        Return
                    End If
                Next
                ' Reached when no later entry sorts after the new name, or when index 0 is the
                ' only entry, so the folder goes at the end.
                m_DesktopFoldersCollection.Add(NewDesktopFolder)
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            '   Scroll tree node into view
            g_MainWindow.ctlSureSyncUI.ScrollTreeNodeIntoView(NewDesktopFolder)

        End Try
    End Sub
    ''' <summary>
    ''' Ignores SchedId's owning folder and fetches the schedule from the folder whose id equals
    ''' DesktopId. DesktopId is converted to an Integer for the lookup. If no folder has that id,
    ''' the call on Nothing raises an exception, which DebugNotify reports, and Nothing is returned.
    ''' </summary>
    Public Function GetScheduleBySchedDesktopIds(ByVal DesktopId As TreeObjectItem.TreeObjectType,
                                              ByVal SchedId As Integer) As DesktopScheduleItem
        Dim ScheduleItem As DesktopScheduleItem = Nothing
        Try
            '   For now we do not support multiple Master/Desktop DBs and since the folder ID is really the
            '   DB GUID of the master DB, we will simply return the Schedule Item without checking the folder
            '   Id.
            ScheduleItem = GetDesktopFolderById(DesktopId).GetScheduleItem(SchedId)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
        Return ScheduleItem
    End Function
    ''' <summary>
    ''' Searches every top-level folder for a schedule or monitor with the given id, returning as
    ''' soon as one matches.
    ''' </summary>
    Public Function GetScheduleByScheduleId(ByVal SchedId As Integer) As DesktopScheduleItem
        Dim ScheduleItem As DesktopScheduleItem = Nothing
        Try
            ' Search order is schedules, then monitors, then the direct children of endpoint
            ' folders, which hold their monitors directly. The computers root, which holds system
            ' folders, is skipped (every folder here is a DesktopFolder of type Root). The first
            ' match wins, and the result is Nothing when no folder holds the id.
            For Each DesktopFolder As DesktopFolder In m_DesktopFoldersCollection
                If DesktopFolder.SchedulesSystemFolder IsNot Nothing Then
                    For Each XScheduleItem As DesktopScheduleItem In DesktopFolder.SchedulesSystemFolder.FolderObjects
                        If XScheduleItem.ScheduleId = SchedId Then Return XScheduleItem
                    Next
                End If
                If DesktopFolder.MonitorsSystemFolder IsNot Nothing Then
                    For Each XScheduleItem As DesktopScheduleItem In DesktopFolder.MonitorsSystemFolder.FolderObjects
                        If XScheduleItem.ScheduleId = SchedId Then Return XScheduleItem
                    Next
                End If
                If DesktopFolder.IsSyncEndpointObject AndAlso Not DesktopFolder.IsComputerRoot Then
                    ' The loop variable is typed DesktopScheduleItem, so each direct child of an
                    ' endpoint folder must be one. Any other child raises a cast exception, which
                    ' the Catch reports before Nothing is returned.
                    For Each XScheduleItem As DesktopScheduleItem In DesktopFolder.FolderObjects
                        If XScheduleItem.ScheduleId = SchedId Then Return XScheduleItem

                    Next

                End If
            Next

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
        ' Only reached when no match returned early, so ScheduleItem is still Nothing here.
        Return ScheduleItem
    End Function
    ''' <summary>
    ''' Asks each top-level folder, in collection order, for the job with JobId through
    ''' GetRelationItem. The first non-Nothing answer is returned, and Nothing when no folder has
    ''' it. Unlike most methods here, failures are both reported and rethrown.
    ''' </summary>
    Public Function GetJobItem(ByVal JobId As Integer) As DesktopJobItem
        Dim theJob As DesktopJobItem = Nothing
        Dim EnterToken As Integer
        Try
            EnterToken = cSPI.MELRADEXEnter("DesktopFoldersSet.GetJobItem")
            Dim RelationItem As DesktopJobItem = Nothing

            For Each DesktopFolder As DesktopFolder In m_DesktopFoldersCollection

                RelationItem = DesktopFolder.GetRelationItem(JobId)
                If RelationItem IsNot Nothing Then
                    Exit For
                End If
            Next
            theJob = RelationItem

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            ' The rethrow lets callers such as PasteRuleItem handle the failure themselves instead
            ' of receiving Nothing.
            Throw
        Finally
            cSPI.MELRADEXExit(EnterToken)
        End Try
        Return theJob
    End Function
    ''' <summary>
    ''' Rebuilds the tree for one ribbon tab. The collection is cleared, the system folder is added
    ''' at index 0, and its servers and workstations are loaded. Then the database folders whose
    ''' desktop flags match the tab are added. If there are none, a placeholder folder is created so
    ''' the tree has something to expand. On the SureSync tab, job items and then schedules are
    ''' loaded. On the SQL protection tab, log receivers are added at the end.
    ''' </summary>
    Public Sub LoadDesktopFolders(ByVal SelectedTabType As MainWindow.SelectedTabType)
        Dim EnterToken As Integer
        Try
            EnterToken = cSPI.MELRADEXEnter("DesktopFoldersSet.LoadDesktopFolders")
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"SelectedTabType={SelectedTabType}")
            ' Clearing first makes this a full reload. Every earlier top-level folder object is
            ' dropped before the new ones are built.
            m_DesktopFoldersCollection.Clear()

            '   Add the system desktop folders
            Dim DesktopFolder As New DesktopFolder(g_SelectedRibbonTab = MainWindow.SelectedTabType.SQLProtection, True,
                                                   Me, False, g_SelectedRibbonTab = MainWindow.SelectedTabType.SyncEndpoint, True)
            ' The system folder is added before any database folder. That fixes index 0, which
            ' AddDesktopFolder, DeleteDesktopFolder and GetConnectionItemsByAgentConfigId all rely
            ' on. Its SQL and endpoint switches come from g_SelectedRibbonTab, not from the
            ' SelectedTabType argument.
            m_DesktopFoldersCollection.Add(DesktopFolder)

            ' Fills the system folder's servers and workstations lists before the database folders
            ' load. The argument 0 is passed to both loads alike.
            DesktopFolder.ServersSystemFolder.LoadServersAndWorkStations(0)
            DesktopFolder.WorkstationSystemsFolder.LoadServersAndWorkStations(0)
            Dim AtleastOneFolderPermission As Boolean = False
            Using SyncDBContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext()
                ' The masked desktop flags must equal IncludeFlags exactly. The SQL protection tab
                ' needs dfSQLProtection, the endpoint tab needs dfSyncEndpointObj, and the
                ' SureSync tab (0) takes only rows with none of the dfAllDesktops bits set.
                Dim IncludeFlags As Integer = 0
                If SelectedTabType = MainWindow.SelectedTabType.SQLProtection Then
                    IncludeFlags = SyncSQLDBLib.DesktopFolder.DesktopFolders_Flags.dfSQLProtection
                ElseIf SelectedTabType = MainWindow.SelectedTabType.SyncEndpoint Then
                    IncludeFlags = SyncSQLDBLib.DesktopFolder.DesktopFolders_Flags.dfSyncEndpointObj
                End If
                ' The computers folder is excluded because it is shown through the system folder
                ' added above. Rows are ordered by FolderName, then by DesktopFolderId, so folders
                ' with the same name keep a stable order.
                Dim DesktopFolderRows As List(Of SyncSQLDBLib.DesktopFolder) = EntityHelper.ExecuteLinqQuery(Of List(Of SyncSQLDBLib.DesktopFolder))(
                                                                                Function() (From r In SyncDBContext.DesktopFolders.AsNoTracking
                                                                                            Where (r.Flags And SyncSQLDBLib.DesktopFolder.DesktopFolders_Flags.dfAllDesktops) = IncludeFlags AndAlso
                                                                                                  r.DesktopFolderId <> g_ComputersFolderId
                                                                                            Order By r.FolderName, r.DesktopFolderId
                                                                                            Select r).ToList, "FolderQuery")
                ' With no folders for the tab, a placeholder is saved and added, and the method
                ' returns early. The permission alert, job and schedule loading, and log receivers
                ' are all skipped in that case.
                If DesktopFolderRows.Count = 0 Then
                    If SelectedTabType = MainWindow.SelectedTabType.SyncEndpoint Then
                        '   Need at least one to show in treeview so enable alerts can show.
                        DesktopFolder = New DesktopFolder(False, True, Me, False, True, False, False)
                        DesktopFolder.ApplyUpdates()

                        ' The monitor is created under the placeholder folder and starts in the
                        ' stop-and-hold state. It is saved before being added and selected.
                        Dim ScheduleItem As New DesktopScheduleItem(DesktopFolder, DesktopFolder, False, True, True, True)
                        ScheduleItem.ObjectName = "SureSync Endpoint Monitor"
                        ScheduleItem.StopAndHoldMonitor = True
                        ScheduleItem.ApplyUpdates()
                        DesktopFolder.FolderObjects.Add(ScheduleItem)
                        ScheduleItem.IsSelected = True
                        m_DesktopFoldersCollection.Add(DesktopFolder)
                    Else
                        '   Need at least one to show in treeview so create a folder that can be expanded
                        DesktopFolder = New DesktopFolder(True, True, Me, False, False, False)
                        ' ApplyUpdates is called before the folder is added, so the placeholder is
                        ' saved to the database as well as shown.
                        DesktopFolder.ApplyUpdates()
                        m_DesktopFoldersCollection.Add(DesktopFolder)
                    End If
                    ' Leaving from inside the Using block still disposes the context, and the
                    ' Finally block still calls MELRADEXExit.
                    Exit Sub
                End If


                ' The rows are already in name order, so appending in this loop keeps the
                ' collection sorted behind the system folder at index 0.
                For Each DesktopFolderRow As SyncSQLDBLib.DesktopFolder In DesktopFolderRows

                    DesktopFolder = New DesktopFolder(DesktopFolderRow, Me)

                    If SelectedTabType = MainWindow.SelectedTabType.SQLProtection Then
                        ' A root folder without the log-receiver flag sets the global root id for
                        ' its tab. If several rows qualify, the last one in name order wins.
                        If DesktopFolderRow.Flags And SyncSQLDBLib.DesktopFolder.DesktopFolders_Flags.dfRootFolder AndAlso
                            (DesktopFolderRow.Flags And SyncSQLDBLib.DesktopFolder.DesktopFolders_Flags.dfLogReceiver) = 0 Then
                            g_SQLRootFolderId = DesktopFolderRow.DesktopFolderId
                        End If
                    ElseIf SelectedTabType = MainWindow.SelectedTabType.SyncEndpoint Then
                        If DesktopFolderRow.Flags And SyncSQLDBLib.DesktopFolder.DesktopFolders_Flags.dfRootFolder AndAlso
                            (DesktopFolderRow.Flags And SyncSQLDBLib.DesktopFolder.DesktopFolders_Flags.dfLogReceiver) = 0 Then
                            g_SyncEndpointRootFolderId = DesktopFolderRow.DesktopFolderId
                        End If
                    End If

                    ' Folders without permissions are always shown. A folder with permissions is
                    ' shown only when pgShareFolderTask is granted. Either way, one folder with
                    ' permissions is enough to suppress the alert below.
                    If DesktopFolder.HasPermissions Then
                        AtleastOneFolderPermission = True
                        If (DesktopFolder.Permissions And PermissionGrantedFlags.pgShareFolderTask) = 0 Then Continue For
                    End If
                    m_DesktopFoldersCollection.Add(DesktopFolder)
                Next
            End Using

            ' Job items are loaded for every folder before schedules are loaded for any folder.
            ' The two loops keep that order across all folders, not just within one.
            If SelectedTabType = MainWindow.SelectedTabType.SureSync Then
                '   Initialize Relation/Restore Items for each desktop folder
                For Each Folder As DesktopFolder In m_DesktopFoldersCollection
                    If Folder.RelationsSystemFolder IsNot Nothing Then Folder.RelationsSystemFolder.LoadJobItems()
                    If Folder.RestoresSystemFolder IsNot Nothing Then Folder.RestoresSystemFolder.LoadJobItems()
                Next
                For Each Folder As DesktopFolder In m_DesktopFoldersCollection
                    If Folder.SchedulesSystemFolder IsNot Nothing Then Folder.SchedulesSystemFolder.LoadScheduleItems()
                    If Folder.MonitorsSystemFolder IsNot Nothing Then Folder.MonitorsSystemFolder.LoadScheduleItems()
                Next
            End If

            ' Log receivers are added only on the SQL protection tab, after all other folders.
            ' This puts them at the end of the collection instead of in name order.
            If SelectedTabType = MainWindow.SelectedTabType.SQLProtection Then LoadLogReceivers()

            If AtleastOneFolderPermission = False AndAlso m_DesktopFoldersCollection.Count > 1 Then
                DisplayAlert(SPI_Msg(3711) & SPI_Msg(3712) &
                                                    String.Format(SPI_Msg(4257), (Environment.UserDomainName &
                                                    "\" & Environment.UserName)))
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(EnterToken)

        End Try

    End Sub

    ''' <summary>
    ''' Lets items owned by this set raise InternalObjectChanged with the set as sender, since an
    ''' event can only be raised from inside its declaring class.
    ''' </summary>
    Sub RaiseInternalObjChanged(ByVal ChangeArgs As InteralObjectChangedArgs)
        RaiseEvent InternalObjectChanged(Me, ChangeArgs)
    End Sub
    ''' <summary>
    ''' Copies one job from a source database (which may be the current one) into the current
    ''' database under folder NewDesktopFolderId. The job row, its root paths, rules and rule paths
    ''' are copied, and servers, agent configs and FTP profiles are created when no row with the
    ''' same name exists. The new job id is returned through NewJobId as soon as it is allocated.
    ''' True is returned only when every step ran and the ObjectChange was applied and sent. An
    ''' invalid source, a missing job, no root paths, or any exception gives False.
    ''' </summary>
    Function PasteJobItem(ByVal CopyParams As String, ByVal NewDesktopFolderId As Integer, ByVal NewScheduleId As Integer,
                          ByRef NewJobId As Integer, ByVal NewRuleNumber As Integer, ByVal CalledFromSchedulePaste As Boolean) As Boolean
        Dim bReturn As Boolean = False
        Dim EnterToken As Integer
        Dim FromNodeTag As New TreeViewTag
        Dim JobNameInDestination As String
        Dim NewJobName As String
        Dim PastedWithSchedule As Boolean = False
        Try
            EnterToken = cSPI.MELRADEXEnter("DesktopFoldersSet.PasteJobItem")

            Dim FromAction As String
            Dim FromJetPath As String
            Dim FromSQLDBName As String
            Dim FromSQLServer As String
            ' CopyParams has the form action, path, database, server, then a tree tag key, which
            ' is how PasteScheduleItem builds it. The four fields are read in that order before
            ' the rest is used as the tag key.
            FromAction = Trim(cSPI.MELRADEX_ParseDelimitedString(CopyParams, ","))
            FromJetPath = Trim(cSPI.MELRADEX_ParseDelimitedString(CopyParams, ","))
            FromSQLDBName = Trim(cSPI.MELRADEX_ParseDelimitedString(CopyParams, ","))
            FromSQLServer = Trim(cSPI.MELRADEX_ParseDelimitedString(CopyParams, ","))
            ' The source job id used by every later query comes from FromNodeTag.JobId, which is
            ' derived from this key.
            FromNodeTag.Key = CopyParams
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(
                $"Action={FromAction}, FromJetPath='{FromJetPath}', FromSQLDBName={FromSQLDBName}, FromSQLServer={FromSQLServer}" & Environment.NewLine &
                $"FromNodeTag.Key={FromNodeTag.Key}")


            Dim LogRegister1 As String = ""
            Dim LogRegister2 As String = ""
            ' A server field of the form "server|reg1|reg2" carries two registers for the
            ' connection. Only exactly three parts fill the registers. With two parts, just the
            ' server name is kept.
            If FromSQLServer.Contains("|") Then
                Dim SQLClusterArray = FromSQLServer.Split(CChar("|"))
                FromSQLServer = SQLClusterArray(0)
                If SQLClusterArray.Length = 3 Then
                    LogRegister1 = SQLClusterArray(1)
                    LogRegister2 = SQLClusterArray(2)
                End If
            End If

            Dim SourceSyncSQLDB As New SyncSQLDBLib.SyncSQLDB(cSPI, g_WPFThemes)
            Dim DbMRUItem As New SyncSQLDBLib.DbMRUItem() With {
                .DatabaseName = FromSQLDBName,
                .Register1 = LogRegister1,
                .Register2 = LogRegister2,
                .SQLFailoverPartner = "",
                .SQLInstanceName = FromSQLServer
            }
            Dim ex As MELRADEXException

            ' ValidateDB returns an exception object instead of throwing. When it is set, the user
            ' is alerted and the method returns False before any database context is opened.
            ex = SourceSyncSQLDB.ValidateDB(SyncSQLDBLib.SyncSQLDB.ValidateDB_Options.vdoNormal, DbMRUItem, g_MainWindow)
            If ex IsNot Nothing Then
                g_WPFThemes.DisplayAlert("The source database is invalid or cannot be accessed. " & Environment.NewLine & MELRADEXException.MELRADEX_ExceptionMessage(ex))
                GoTo Exit_PasteJobItem
            End If
            ' Matches only when server and database both equal the current connection, ignoring
            ' case. Only then is PriorityId carried over, because priority ids refer to rows in
            ' the database they came from. Otherwise it is set to 0.
            Dim sameDb As Boolean = FromSQLServer.ToUpperInvariant = cSyncDBAccess.SQLServerName.ToUpperInvariant AndAlso
                FromSQLDBName.ToUpperInvariant = cSyncDBAccess.SQLDatabaseName.ToUpperInvariant

            ' SyncDBContext writes to the current database. SourceDBContext only reads from the
            ' source, always without tracking.
            Using SyncDBContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext
                Using SourceDBContext = SourceSyncSQLDB.CreateDBContext
                    Dim RelationRow As SyncSQLDBLib.RelationJob = EntityHelper.ExecuteLinqQuery(Of SyncSQLDBLib.RelationJob)(
                                                                                       Function() (From r In SourceDBContext.RelationJobs.AsNoTracking
                                                                                                   Where r.RelationId = FromNodeTag.JobId
                                                                                                   Select r).FirstOrDefault, "InRelationsRow")
                    ' A job id that no longer exists in the source gives an audible beep and a
                    ' False result. Exit Try still runs the Finally block.
                    If RelationRow Is Nothing Then
                        Beep()
                        Exit Try
                    End If

                    Dim copyCount As Integer = 0

                    JobNameInDestination = RelationRow.RelationName
                    NewJobName = JobNameInDestination
                    Dim NameExists As Boolean
                    ' Repeats until the name is free among non-temporary jobs. Example: if
                    ' "Nightly" and "Copy of Nightly" exist, the tries are "Nightly", then "Copy
                    ' of Nightly", then "Copy (2) of Nightly", which is used. The variants are
                    ' always built from the original name, not from the previous try.
                    Do
                        NameExists = EntityHelper.ExecuteLinqQuery(Of Boolean)(Function() (From r In SyncDBContext.RelationJobs.AsNoTracking
                                                                                           Where r.RelationName = NewJobName AndAlso
                                                                                                 (r.Flags And SyncSQLDBLib.RelationJob.RelationJobs_Flags.rfTempRelation) = 0
                                                                                           Select True).FirstOrDefault, "NameInUse")
                        If NameExists Then
                            copyCount += 1
                            If copyCount = 1 Then
                                NewJobName = "Copy of " & JobNameInDestination
                            Else
                                NewJobName = $"Copy ({copyCount}) of {JobNameInDestination}"
                            End If
                        End If
                    Loop While NameExists

                    '   Note that the Scheduler test utilties will enable the instance of SureSync running that schedule and the job instance
                    '   will be able to use the the FolderId of the parent folder.
                    Dim JobRelation As New SyncSQLDBLib.RelationJob
                    ' Busy, statistics and last-run fields are reset to zero, empty or DBDateZero,
                    ' so the copy starts as a job that has never run. Settings such as
                    ' compression, encryption, retries and delete limits are copied from the
                    ' source.
                    With JobRelation
                        .BusyAgentId = 0
                        .BusyExecId = 0
                        .BusyMachine = ""
                        .BusyProcessId = 0
                        .BusyScheduleId = 0
                        .Compression = RelationRow.Compression
                        .DesktopFolderId = NewDesktopFolderId
                        .Encryption = RelationRow.Encryption
                        ' rfAllowChanges is added to whatever flags the source job had, so the
                        ' copy can be changed even when the original could not.
                        .Flags = RelationRow.Flags Or CInt(SyncSQLDBLib.RelationJob.RelationJobs_Flags.rfAllowChanges)
                        .IsEndpointJob = RelationRow.IsEndpointJob
                        .AlterDate = Date.UtcNow
                        .AlterUser = SPIBaseW.UserAndMachineNames
                        .LastBlocksize = 0
                        .LastBytesPerSecond = 0.0
                        .LastCompleted = DBDateZero
                        .LastDuration = 0.0
                        .LastExecuted = DBDateZero
                        .LastFullScanDate = DBDateZero
                        .LastFullScanDuration = 0.0
                        .LastFullScanFiles = 0
                        .LastNumFiles = 0
                        .LastNumScanned = 0
                        .LastScheduleId = 0
                        .MaxDeletesCancel = RelationRow.MaxDeletesCancel
                        .MaxDeletesWarning = RelationRow.MaxDeletesWarning
                        .Flags = RelationRow.Flags Or CInt(SyncSQLDBLib.RelationJob.RelationJobs_Flags.rfAllowChanges)
                        .NextSecurityId = 1
                        .PriorityId = 0
                        If sameDb Then
                            .PriorityId = RelationRow.PriorityId
                        End If
                        .RelationDesc = RelationRow.RelationDesc
                        ' ControlNumIncrement allocates the new relation id from the current
                        ' database. The id is written to the ByRef NewJobId here, before any save,
                        ' which PasteScheduleItem relies on.
                        .RelationId = CInt(cSyncDBAccess.ControlNumIncrement("RelationId"))
                        NewJobId = .RelationId
                        .RelationName = NewJobName
                        .RetryFileCount = RelationRow.RetryFileCount
                        .RetryFileWait = RelationRow.RetryFileWait
                        .ScanSecurDate = DBDateZero
                        .SchedulerUsed = ""
                        .UserId = ""
                    End With

                    ' The job row is only queued here. It reaches the database with the first
                    ' SaveChanges below.
                    SyncDBContext.RelationJobs.Add(JobRelation)

                    Dim inRootPaths As List(Of SyncSQLDBLib.RootPath) = EntityHelper.ExecuteLinqQuery(Of List(Of SyncSQLDBLib.RootPath))(
                                                                                     Function() (From r In SourceDBContext.RootPaths.AsNoTracking
                                                                                                 Where r.RelationId = FromNodeTag.JobId
                                                                                                 Select r).ToList, "InRootPaths")
                    ' A job with no root paths is not copied. The method returns False, and the
                    ' queued job row is dropped with the context without being saved.
                    If inRootPaths.Count = 0 Then
                        GoTo Exit_PasteJobItem
                    End If
                    Dim AgentMap As New Dictionary(Of Guid, Guid)
                    For Each inRootPath As SyncSQLDBLib.RootPath In inRootPaths
                        Dim RootPath As New SyncSQLDBLib.RootPath
                        ' The root path's server is matched by name in the current database and
                        ' created when missing. A result of 0 means the source server row was
                        ' missing, so this root path and, through AgentMap, its rule paths are
                        ' skipped.
                        Dim OutServerId As Integer = FindOrCreateServerRow(inRootPath.ServerId, SyncDBContext, SourceDBContext)
                        If OutServerId = 0 Then
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Server not found for ServerId={inRootPath.ServerId:n0}")
                            Continue For
                        End If

                        Dim OutAgentId As Integer = OutServerId
                        ' The agent is resolved separately only when it differs from the server.
                        ' Otherwise the resolved server id is reused, so the pair stays equal in
                        ' the copy.
                        If inRootPath.AgentId <> inRootPath.ServerId Then
                            OutAgentId = FindOrCreateServerRow(inRootPath.AgentId, SyncDBContext, SourceDBContext)
                            If OutAgentId = 0 Then
                                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Server not found for AgentId={inRootPath.AgentId:n0}")
                                Continue For
                            End If
                        End If

                        With RootPath
                            .AgentId = OutAgentId
                            .AlertDefnId = Guid.Empty
                            .AlertFilter = 0
                            .AlterDate = Date.UtcNow
                            .AlterUser = SPIBaseW.UserAndMachineNames
                            .AltRootPath = inRootPath.AltRootPath
                            .BackupRetention = inRootPath.BackupRetention
                            .BackupRootPathId = inRootPath.BackupRootPathId
                            .DateChecked = DBDateZero
                            .EnableMonitoring = inRootPath.EnableMonitoring
                            .Flags = inRootPath.Flags
                            .FtpProfileID = 0
                            .FtpRegister1 = inRootPath.FtpRegister1
                            .FtpRegister2 = inRootPath.FtpRegister2
                            .IsBackupRoot = inRootPath.IsBackupRoot
                            .IsSource = inRootPath.IsSource
                            .LastBackupPurgeDate = DBDateZero
                            .LastVolumeName = ""
                            .LastVolumeSerial = 0
                            .PriorityAdjust = inRootPath.PriorityAdjust
                            .RelationId = JobRelation.RelationId
                            ' A fresh RootPathId is generated, and the old-to-new pair is stored
                            ' before any rule path is copied.
                            .RootPathId = Guid.NewGuid()    '   Set the root path ID
                            AgentMap.Add(inRootPath.RootPathId, .RootPathId)
                            .Path = inRootPath.Path
                            .ServerId = OutServerId
                            .SQLDatabase = ""
                            .SQLInstance = ""
                            .StorageType = inRootPath.StorageType
                            .ZoneAdj = inRootPath.ZoneAdj
                            ' Security is recomputed from the new relation, server and agent ids
                            ' and the copied flags, since the ids differ from those in the source.
                            .Security = cSyncCommon.RootPaths_Security_Calc(.RelationId, Nothing, OutServerId, OutAgentId, .Flags)
                        End With
                        SyncDBContext.RootPaths.Add(RootPath)
                        ' A nonzero FtpProfileID means the source path uses a profile.
                        ' FtpProfileID was set to 0 above, so a path whose profile cannot be found
                        ' keeps no profile.
                        If inRootPath.FtpProfileID Then
                            Dim inFtpProfile = EntityHelper.ExecuteLinqQuery(Of SyncSQLDBLib.FtpProfile)(
                                                    Function() (From r In SourceDBContext.FtpProfiles.AsNoTracking
                                                                Where r.FtpProfileID = inRootPath.FtpProfileID
                                                                Select r).FirstOrDefault, "InFTPProfilesRow")
                            ' When the profile is missing from the source, the user is told, and
                            ' the root path is saved without a profile instead of stopping the
                            ' paste.
                            If inFtpProfile Is Nothing Then
                                g_WPFThemes.DisplayAlert(String.Format("FTPProfileId={0} was not found in the source database. ", inRootPath.FtpProfileID) & vbCrLf &
                                                       String.Format("The Job will be saved without an FTP profile for path {0}. ", inRootPath.Path),
                                                        Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner, "No matching FTP Profile", 400)
                            Else
                                Dim existingFTPProfileId As Integer = EntityHelper.ExecuteLinqQuery(Of Integer)(
                                                    Function() (From r In SyncDBContext.FtpProfiles.AsNoTracking
                                                                Where r.ProfileName = inFtpProfile.ProfileName
                                                                Select r.FtpProfileID).FirstOrDefault, "ExistingFTPProfileId")
                                ' A profile with the same ProfileName in the current database is
                                ' reused by id, so repeated pastes do not create duplicate
                                ' profiles.
                                If existingFTPProfileId Then
                                    RootPath.FtpProfileID = existingFTPProfileId
                                Else
                                    ' No profile with that name exists, so one is created under a
                                    ' newly allocated id, copying every connection, proxy and
                                    ' certificate setting from the source profile.
                                    RootPath.FtpProfileID = CInt(cSyncDBAccess.ControlNumIncrement("FTPProfileId"))
                                    Dim NewFtpProfile = New SyncSQLDBLib.FtpProfile
                                    With NewFtpProfile
                                        .AlterDate = Date.UtcNow
                                        .AlterUser = SPIBaseW.UserAndMachineNames
                                        .CertificateHash = inFtpProfile.CertificateHash
                                        .CertificatePassword = inFtpProfile.CertificatePassword
                                        .CertificatePath = inFtpProfile.CertificatePath
                                        .CertificateStoreLocation = inFtpProfile.CertificateStoreLocation
                                        .CertificateStoreName = inFtpProfile.CertificateStoreName
                                        .ClientIdentifier = inFtpProfile.ClientIdentifier
                                        .CongestionControlAggression = inFtpProfile.CongestionControlAggression
                                        .CongestionControlStrategy = inFtpProfile.CongestionControlStrategy
                                        .ConnectionType = inFtpProfile.ConnectionType
                                        .Flags = inFtpProfile.Flags
                                        .Flags2 = inFtpProfile.Flags2
                                        .FtpProfileID = RootPath.FtpProfileID
                                        .FtpSecurity = inFtpProfile.FtpSecurity
                                        .HostName = inFtpProfile.HostName
                                        .LocalWorkingDirectory = inFtpProfile.LocalWorkingDirectory
                                        .Passive = inFtpProfile.Passive
                                        .Port = inFtpProfile.Port
                                        .ProfileName = inFtpProfile.ProfileName
                                        .ProxyBypass = inFtpProfile.ProxyBypass
                                        .ProxyName = inFtpProfile.ProxyName
                                        .ProxyPassword = inFtpProfile.ProxyPassword
                                        .ProxyPort = inFtpProfile.ProxyPort
                                        .ProxyType = inFtpProfile.ProxyType
                                        .ProxyUserName = inFtpProfile.ProxyUserName
                                        .SSHFingerPrint = inFtpProfile.SSHFingerPrint
                                        .TlsCipherSuites = inFtpProfile.TlsCipherSuites
                                        .TlsProtocols = inFtpProfile.TlsProtocols
                                        .UseClearCommandChannel = inFtpProfile.UseClearCommandChannel
                                    End With
                                    SyncDBContext.FtpProfiles.Add(NewFtpProfile)

                                End If
                            End If
                        End If
                        ' Saved once per root path that was kept. The first save also writes the
                        ' job row queued above.
                        cSyncDBAccess.SaveChanges(SyncDBContext)
                    Next
                    ' Runs even when Continue For skipped every root path and so bypassed the
                    ' per-path save. That way the job row is always written once this point is
                    ' reached.
                    cSyncDBAccess.SaveChanges(SyncDBContext)

                    '   Now copy rule control and rule paths
                    Dim inRules As List(Of SyncSQLDBLib.RelationRule) = EntityHelper.ExecuteLinqQuery(Of List(Of SyncSQLDBLib.RelationRule))(
                                                        Function() (From r In SourceDBContext.RelationRules.AsNoTracking
                                                                    Where r.RelationId = FromNodeTag.JobId
                                                                    Order By r.RuleNumber
                                                                    Select r).ToList, "InRules")
                    ' Rules are copied in RuleNumber order and keep their numbers, so the rule
                    ' paths copied next still line up by RuleNumber.
                    For Each inRule As SyncSQLDBLib.RelationRule In inRules
                        Dim RuleRow As New SyncSQLDBLib.RelationRule
                        With RuleRow
                            .AlterDate = Date.UtcNow
                            .AlterUser = SPIBaseW.UserAndMachineNames
                            ' Links to archive rules are not carried over. ArchiveRuleId starts
                            ' empty in the copy.
                            .ArchiveRuleId = Guid.Empty
                            .DateHigh = inRule.DateHigh
                            .DateLow = inRule.DateLow
                            .DateRelative = inRule.DateRelative
                            .DeleteFileSize = inRule.DeleteFileSize
                            .DoSubs = inRule.DoSubs
                            .ExcludeAttr = inRule.ExcludeAttr
                            .FileMask = inRule.FileMask
                            .FilterFileSize = inRule.FilterFileSize
                            .Flags = inRule.Flags
                            .Flags2 = inRule.Flags2
                            .FolderExcludeAttr = inRule.FolderExcludeAttr
                            .FolderForceAttrOff = inRule.FolderForceAttrOff
                            .FolderForceAttrOn = inRule.FolderForceAttrOn
                            .FolderIncludeAttr = inRule.FolderIncludeAttr
                            .ForceAttrOff = inRule.ForceAttrOff
                            .ForceAttrOn = inRule.ForceAttrOn
                            .IncludeAttr = inRule.IncludeAttr
                            .Method = inRule.Method
                            .MigratedUserPassword = inRule.MigratedUserPassword
                            .NewGroupName = inRule.NewGroupName
                            .NewShareName = inRule.NewShareName
                            .NewUserName = inRule.NewUserName
                            .PriorityAdjust = inRule.PriorityAdjust
                            .RelationId = JobRelation.RelationId
                            .RestoreDate = inRule.RestoreDate
                            .RetryBusyCount = inRule.RetryBusyCount
                            .RetryBusyWait = inRule.RetryBusyWait
                            .RuleNumber = inRule.RuleNumber
                            .SaveHistory = inRule.SaveHistory
                            .SubDir = inRule.SubDir
                        End With
                        SyncDBContext.RelationRules.Add(RuleRow)
                    Next
                    Dim inRulePaths = EntityHelper.ExecuteLinqQuery(Of List(Of SyncSQLDBLib.RelationRulePath))(
                                        Function() (From r In SourceDBContext.RelationRulePaths.AsNoTracking
                                                    Where r.RelationId = FromNodeTag.JobId
                                                    Order By r.RuleNumber
                                                    Select r).ToList, "InRulePaths")

                    For Each inRulePath In inRulePaths
                        ' A root path skipped above because its server or agent could not be
                        ' resolved has no entry in AgentMap, so its rule paths are skipped too.
                        If Not AgentMap.ContainsKey(inRulePath.RootPathId) Then Continue For
                        Dim RuleRow = New SyncSQLDBLib.RelationRulePath
                        With RuleRow
                            .Action = inRulePath.Action
                            .AlterDate = Date.UtcNow
                            .AlterUser = SPIBaseW.UserAndMachineNames
                            .Flags = inRulePath.Flags
                            .RelationId = JobRelation.RelationId
                            ' AgentMap maps each source RootPathId to the new RootPathId created
                            ' in the root-path loop.
                            .RootPathId = AgentMap(inRulePath.RootPathId)
                            .RuleNumber = inRulePath.RuleNumber
                        End With
                        SyncDBContext.RelationRulePaths.Add(RuleRow)
                    Next

                    ' Saves the rules and rule paths before the change record is built, so the
                    ' tree update below reads the complete job.
                    cSyncDBAccess.SaveChanges(SyncDBContext)
                    ' Use the DesktopFoldersSet method of inserting a copied product
                    Dim newObjectChange As New ObjectChange
                    ' The change record announces the new job as an insert into the target folder.
                    ' FolderId is the folder the job was pasted into, which is how
                    ' UpdateDesktopItem finds the owning top-level folder.
                    With newObjectChange
                        .DBGuid = New Guid(cSyncCommon.GetDatabaseGUID())
                        .JetToken = 0
                        .Flags = ObjChangeFlags.ocInsert

                        .FolderId = JobRelation.DesktopFolderId
                        .NextExecution = DBDateZero
                        ' A job with the rfEndPointMove flag is announced under ptMasterComputers
                        ' instead of ptRelationJobs, which sends it down a different branch when
                        ' the change is applied.
                        If (JobRelation.Flags And SyncSQLDBLib.RelationJob.RelationJobs_Flags.rfEndPointMove) <> 0 Then
                            .PropertyType = PropertyPageTypes.ptMasterComputers
                        Else
                            .PropertyType = PropertyPageTypes.ptRelationJobs
                        End If
                        .RelationId = JobRelation.RelationId
                        .RuleNumber = 0
                        .ScheduleId = 0
                        If PastedWithSchedule Then .ScheduleId = NewScheduleId
                    End With
                    ' Applies the insert to the local tree with the current tree selection, so the
                    ' selection can move to the new job.
                    UpdateDesktopItem(newObjectChange, CType(g_MainWindow.ctlSureSyncUI.treeObjects.SelectedItem, TreeObjectItem))
                    ' SendChangeRec is called with the same change record right after the local
                    ' tree update.
                    SendChangeRec(newObjectChange)

                End Using
            End Using
            ' True is set only after both contexts are disposed, so a failed save or dispose
            ' leaves the result False.
            bReturn = True
            GoTo Exit_PasteJobItem

        Catch ex As DBConcurrencyException
            ' Concurrency failures go to SPI_AssertErrAttach. Any other exception is reported with
            ' its message. In both cases the method returns False.
            SPI_AssertErrAttach(ex)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, SPI_Msg(5283))
        Finally
            cSPI.MELRADEXExit(EnterToken)
        End Try
' Every early exit jumps here, after Finally has run, and returns bReturn, which is True only on
' full success.
Exit_PasteJobItem:
        Return bReturn
    End Function
    ''' <summary>
    ''' Copies one schedule from a source database into folder NewDesktopFolderId, held and under a
    ''' unique name. A SQL differential schedule also gets copies of its hidden differential and log
    ''' schedules, linked through PrimaryScheduleId. Monitor intervals, job steps and alert filters
    ''' follow. Job steps either keep their job or get a fresh copy of it made through PasteJobItem.
    ''' The result is True only when the change record was applied and sent.
    ''' </summary>
    Function PasteScheduleItem(ByVal CopyParams As String, ByVal NewDesktopFolderId As Integer, ByVal NewScheduleId As Integer, ByVal NewJobId As Integer, ByVal NewRuleNumber As Integer) As Boolean
        Dim bReturn As Boolean = False
        Dim EnterToken As Integer
        Dim FromNodeTag As New TreeViewTag
        Dim NewScheduleName As String

        Try
            EnterToken = cSPI.MELRADEXEnter("DesktopFoldersSet.CopyScheduleNode")

            Dim FromAction As String
            Dim FromJetPath As String
            Dim FromSQLDBName As String
            Dim FromSQLServer As String

            FromAction = Trim(cSPI.MELRADEX_ParseDelimitedString(CopyParams, ","))
            FromJetPath = Trim(cSPI.MELRADEX_ParseDelimitedString(CopyParams, ","))
            FromSQLDBName = Trim(cSPI.MELRADEX_ParseDelimitedString(CopyParams, ","))
            FromSQLServer = Trim(cSPI.MELRADEX_ParseDelimitedString(CopyParams, ","))

            FromNodeTag.Key = CopyParams

            Dim LogRegister1 As String = ""
            Dim LogRegister2 As String = ""
            ' Same "server|reg1|reg2" split as in PasteJobItem. Registers are used only when there
            ' are exactly three parts.
            If FromSQLServer.Contains("|") Then
                Dim SQLClusterArray = FromSQLServer.Split(CChar("|"))
                FromSQLServer = SQLClusterArray(0)
                If SQLClusterArray.Length = 3 Then
                    LogRegister1 = SQLClusterArray(1)
                    LogRegister2 = SQLClusterArray(2)
                End If
            End If
            ' InMaster means the source is the current database. It decides whether PriorityId
            ' values are kept and whether job steps can keep pointing at the same jobs.
            Dim InMaster As Boolean = FromSQLServer.ToUpperInvariant = cSyncDBAccess.SQLServerName.ToUpperInvariant AndAlso
                FromSQLDBName.ToUpperInvariant = cSyncDBAccess.SQLDatabaseName.ToUpperInvariant

            Dim SourceSyncSQLDB As New SyncSQLDBLib.SyncSQLDB(cSPI, g_WPFThemes)
            Dim DbMRUItem As New SyncSQLDBLib.DbMRUItem() With {
                .DatabaseName = FromSQLDBName,
                .Register1 = LogRegister1,
                .Register2 = LogRegister2,
                .SQLFailoverPartner = "",
                .SQLInstanceName = FromSQLServer
            }
            Dim ex As MELRADEXException
            ex = SourceSyncSQLDB.ValidateDB(SyncSQLDBLib.SyncSQLDB.ValidateDB_Options.vdoNormal, DbMRUItem, g_MainWindow)
            If ex IsNot Nothing Then
                g_WPFThemes.DisplayAlert("The source database is invalid or cannot be accessed. " & Environment.NewLine & MELRADEXException.MELRADEX_ExceptionMessage(ex))
                GoTo Exit_PasteScheduleItem
            End If

            Using SyncDBContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext
                ' Reads from the source run under ReadCommitted, so uncommitted source rows are
                ' not seen.
                Using SourceDBContext = SourceSyncSQLDB.CreateDBContext(IsolationLevel.ReadCommitted)
                    Dim SqlDiffScheduleRow As SyncSQLDBLib.Schedule = Nothing
                    Dim SqlLogScheduleRow As SyncSQLDBLib.Schedule = Nothing
                    Dim ScheduleRow = EntityHelper.ExecuteLinqQuery(Of SyncSQLDBLib.Schedule)(
                                                     Function() (From r In SourceDBContext.Schedules.AsNoTracking
                                                                 Where r.ScheduleId = FromNodeTag.ScheduleId
                                                                 Select r).FirstOrDefault, "InSchedulesRow")
                    ' A schedule id missing from the source ends the paste with False before
                    ' anything is written.
                    If ScheduleRow Is Nothing Then
                        Exit Try
                    End If
                    ' A SQL differential schedule can only be copied with both of its hidden
                    ' schedules. If either the differential child or the log child is missing, the
                    ' paste ends with False before anything is written.
                    If (ScheduleRow.Flags And SyncSQLDBLib.Schedule.Schedule_Flags.ScheduleIsSQLDifferential) <> 0 Then
                        '   If this is SQL Protection Schedule, get the hidden schedules for the
                        '   Differential backup and Log backup
                        SqlDiffScheduleRow = EntityHelper.ExecuteLinqQuery(Of SyncSQLDBLib.Schedule)(
                                                        Function() (From r In SourceDBContext.Schedules.AsNoTracking
                                                                    Where r.PrimaryScheduleId = ScheduleRow.ScheduleId AndAlso
                                                                    (r.Flags And SyncSQLDBLib.Schedule.Schedule_Flags.ScheduleIsHiddenDifferential) <> 0
                                                                    Select r).FirstOrDefault, "InSqlDiffScheduleRow")
                        SqlLogScheduleRow = EntityHelper.ExecuteLinqQuery(Of SyncSQLDBLib.Schedule)(
                                                        Function() (From r In SourceDBContext.Schedules.AsNoTracking
                                                                    Where r.PrimaryScheduleId = ScheduleRow.ScheduleId AndAlso
                                                                    (r.Flags And SyncSQLDBLib.Schedule.Schedule_Flags.ScheduleIsHiddenLog) <> 0
                                                                    Select r).FirstOrDefault, "InSqlLogScheduleRow")
                        If SqlDiffScheduleRow Is Nothing OrElse SqlLogScheduleRow Is Nothing Then Exit Try
                    End If

                    NewScheduleName = ScheduleRow.ScheduleName
                    Dim NameExists As Boolean
                    Dim copyCount As Integer = 0
                    ' Picks a name not used by any schedule in the current database. Example: with
                    ' "Daily" and "Copy of Daily" taken, the next try is "Copy (2) of Daily".
                    ' Unlike job names, schedules with temporary flags are not excluded from the
                    ' check.
                    Do
                        NameExists = EntityHelper.ExecuteLinqQuery(Of Boolean)(Function() (From r In SyncDBContext.Schedules.AsNoTracking
                                                                                           Where r.ScheduleName = NewScheduleName
                                                                                           Select True).FirstOrDefault, "NameInUse")
                        If NameExists Then
                            copyCount += 1
                            If copyCount = 1 Then
                                NewScheduleName = "Copy of " & ScheduleRow.ScheduleName
                            Else
                                NewScheduleName = "Copy (" & copyCount & ") of " & ScheduleRow.ScheduleName
                            End If
                        End If
                    Loop While NameExists

                    Dim AlertName As String = cSyncDBAccess.ControlValueGet("AlertName", "")
                    Dim AlertOnMissed As Boolean = cSyncDBAccess.ControlValueGet("AlertOnMissed", False)

                    ' Run state and statistics are reset, the timing and script settings are
                    ' copied, and the copy gets a new JobKey and a new ScheduleId.
                    Dim InsertSchedule As New SyncSQLDBLib.Schedule
                    With InsertSchedule
                        .BusyAgentId = 0
                        .BusyMachine = ""
                        .BusyProcessId = 0
                        .Days = ScheduleRow.Days
                        .Description = ScheduleRow.Description
                        .DesktopFolderId = NewDesktopFolderId
                        .EventLogLevel = ScheduleRow.EventLogLevel
                        .ExecId = 0
                        .FailCount = CShort(0)
                        .FilterFileSize = ScheduleRow.FilterFileSize
                        .Flags = ScheduleRow.Flags
                        .JobKey = Guid.NewGuid()
                        .AlterDate = Date.UtcNow
                        .AlterUser = SPIBaseW.UserAndMachineNames
                        .LastBytesPerSecond = 0.0
                        .LastCompleted = DBDateZero
                        .LastDuration = 0.0
                        .LastNumFiles = 0
                        .LastNumFilesScanned = 0
                        .LastStarted = DBDateZero
                        .LoggingLevel = ScheduleRow.LoggingLevel
                        .LogPath = ScheduleRow.LogPath
                        .MaxErrorForScript = ScheduleRow.MaxErrorForScript
                        .Months = ScheduleRow.Months
                        .NextExecution = ScheduleRow.NextExecution
                        ' NextSchedExec starts equal to the copied NextExecution, so both dates
                        ' are the same when the copy is created.
                        .NextSchedExec = .NextExecution

                        .NextSecurityId = 1
                        If InMaster Then
                            .PriorityId = ScheduleRow.PriorityId
                        Else
                            .PriorityId = 0
                        End If

                        .Repeat = ScheduleRow.Repeat
                        .RepeatInterval = ScheduleRow.RepeatInterval
                        .RepeatUntil = ScheduleRow.RepeatUntil
                        .RetryCount = ScheduleRow.RetryCount
                        .RetryWait = ScheduleRow.RetryWait
                        .RunTime = ScheduleRow.RunTime
                        .SchedInterval = ScheduleRow.SchedInterval
                        .SchedServer = ScheduleRow.SchedServer
                        .ScheduleId = CInt(cSyncDBAccess.ControlNumIncrement("ScheduleId"))
                        .ScheduleName = NewScheduleName
                        .SchedulerUsed = ""
                        .ScheduleType = ScheduleRow.ScheduleType
                        .ScriptOnFinish = ScheduleRow.ScriptOnFinish
                        .ScriptOnStart = ScheduleRow.ScriptOnStart
                        .ScriptWait = ScheduleRow.ScriptWait
                        .StatsResetInterval = 0.0
                        ' The copy starts in the hold status, so pasting a schedule never sets it
                        ' running.
                        .Status = ScheduleStatus_Hold

                        .Terminate = ScheduleRow.Terminate
                        .UserId = ""
                        .Weekdays = ScheduleRow.Weekdays
                        .Weeks = ScheduleRow.Weeks
                    End With
                    SyncDBContext.Schedules.Add(InsertSchedule)
                    ' Saved at once, so InsertSchedule.ScheduleId is stored before the hidden
                    ' schedules, intervals, job steps and alert filters that refer to it are
                    ' added.
                    cSyncDBAccess.SaveChanges(SyncDBContext)

                    ' The hidden differential and log schedules are copied the same way as the
                    ' primary. They link to the new primary through PrimaryScheduleId and take its
                    ' new name plus a suffix.
                    If (ScheduleRow.Flags And SyncSQLDBLib.Schedule.Schedule_Flags.ScheduleIsSQLDifferential) <> 0 Then
                        Dim DiffInsertSchedule As SyncSQLDBLib.Schedule = New SyncSQLDBLib.Schedule
                        With DiffInsertSchedule
                            .BusyAgentId = 0
                            .BusyMachine = ""
                            .BusyProcessId = 0
                            .Days = SqlDiffScheduleRow.Days
                            .Description = SqlDiffScheduleRow.Description
                            .DesktopFolderId = NewDesktopFolderId
                            .EventLogLevel = SqlDiffScheduleRow.EventLogLevel
                            .ExecId = 0
                            .FailCount = CShort(0)
                            .FilterFileSize = SqlDiffScheduleRow.FilterFileSize
                            .Flags = SqlDiffScheduleRow.Flags
                            .JobKey = Guid.NewGuid()
                            .AlterDate = Date.UtcNow
                            .AlterUser = SPIBaseW.UserAndMachineNames
                            .LastBytesPerSecond = 0.0
                            .LastCompleted = DBDateZero
                            .LastDuration = 0.0
                            .LastNumFiles = 0
                            .LastNumFilesScanned = 0
                            .LastStarted = DBDateZero
                            .LoggingLevel = SqlDiffScheduleRow.LoggingLevel
                            .LogPath = SqlDiffScheduleRow.LogPath
                            .MaxErrorForScript = SqlDiffScheduleRow.MaxErrorForScript
                            .Months = SqlDiffScheduleRow.Months
                            .NextExecution = SqlDiffScheduleRow.NextExecution
                            .NextSchedExec = .NextExecution
                            .PrimaryScheduleId = InsertSchedule.ScheduleId
                            If InMaster Then
                                .PriorityId = SqlDiffScheduleRow.PriorityId
                            Else
                                .PriorityId = 0
                            End If

                            .Repeat = SqlDiffScheduleRow.Repeat
                            .RepeatInterval = SqlDiffScheduleRow.RepeatInterval
                            .RepeatUntil = SqlDiffScheduleRow.RepeatUntil
                            .RetryCount = SqlDiffScheduleRow.RetryCount
                            .RetryWait = SqlDiffScheduleRow.RetryWait
                            .RunTime = SqlDiffScheduleRow.RunTime
                            .SchedInterval = SqlDiffScheduleRow.SchedInterval
                            .SchedServer = SqlDiffScheduleRow.SchedServer
                            .ScheduleId = CInt(cSyncDBAccess.ControlNumIncrement("ScheduleId"))
                            ' Example: a primary copied as "Nightly" produces hidden schedules
                            ' "Nightly Differential" and "Nightly Log".
                            .ScheduleName = NewScheduleName & " Differential"
                            .SchedulerUsed = ""
                            .ScheduleType = SqlDiffScheduleRow.ScheduleType
                            .ScriptOnFinish = SqlDiffScheduleRow.ScriptOnFinish
                            .ScriptOnStart = SqlDiffScheduleRow.ScriptOnStart
                            .ScriptWait = SqlDiffScheduleRow.ScriptWait
                            .StatsResetInterval = 0.0
                            .Status = ScheduleStatus_Hold

                            .Terminate = SqlDiffScheduleRow.Terminate
                            .UserId = ""
                            .Weekdays = SqlDiffScheduleRow.Weekdays
                            .Weeks = SqlDiffScheduleRow.Weeks
                        End With
                        SyncDBContext.Schedules.Add(DiffInsertSchedule)

                        '   Now create the SQL Log schedule in the destination
                        Dim LogInsertSchedule As SyncSQLDBLib.Schedule = New SyncSQLDBLib.Schedule
                        With LogInsertSchedule
                            .BusyAgentId = 0
                            .BusyMachine = ""
                            .BusyProcessId = 0
                            .Days = SqlLogScheduleRow.Days
                            .Description = SqlLogScheduleRow.Description
                            .DesktopFolderId = NewDesktopFolderId
                            .EventLogLevel = SqlLogScheduleRow.EventLogLevel
                            .ExecId = 0
                            .FailCount = CShort(0)
                            .FilterFileSize = SqlLogScheduleRow.FilterFileSize
                            .Flags = SqlLogScheduleRow.Flags
                            .JobKey = Guid.NewGuid()
                            .AlterDate = Date.UtcNow
                            .AlterUser = SPIBaseW.UserAndMachineNames
                            .LastBytesPerSecond = 0.0
                            .LastCompleted = DBDateZero
                            .LastDuration = 0.0
                            .LastNumFiles = 0
                            .LastNumFilesScanned = 0
                            .LastStarted = DBDateZero
                            .LoggingLevel = SqlLogScheduleRow.LoggingLevel
                            .LogPath = SqlLogScheduleRow.LogPath
                            .MaxErrorForScript = SqlLogScheduleRow.MaxErrorForScript
                            .Months = SqlLogScheduleRow.Months
                            .NextExecution = SqlLogScheduleRow.NextExecution
                            .NextSchedExec = .NextExecution
                            .PrimaryScheduleId = InsertSchedule.ScheduleId
                            If InMaster Then
                                .PriorityId = SqlLogScheduleRow.PriorityId
                            Else
                                .PriorityId = 0
                            End If

                            .Repeat = SqlLogScheduleRow.Repeat
                            .RepeatInterval = SqlLogScheduleRow.RepeatInterval
                            .RepeatUntil = SqlLogScheduleRow.RepeatUntil
                            .RetryCount = SqlLogScheduleRow.RetryCount
                            .RetryWait = SqlLogScheduleRow.RetryWait
                            .RunTime = SqlLogScheduleRow.RunTime
                            .SchedInterval = SqlLogScheduleRow.SchedInterval
                            .SchedServer = SqlLogScheduleRow.SchedServer
                            .ScheduleId = CInt(cSyncDBAccess.ControlNumIncrement("ScheduleId"))
                            .ScheduleName = NewScheduleName & " Log"
                            .SchedulerUsed = ""
                            .ScheduleType = SqlLogScheduleRow.ScheduleType
                            .ScriptOnFinish = SqlLogScheduleRow.ScriptOnFinish
                            .ScriptOnStart = SqlLogScheduleRow.ScriptOnStart
                            .ScriptWait = SqlLogScheduleRow.ScriptWait
                            .StatsResetInterval = 0.0
                            .Status = ScheduleStatus_Hold

                            .Terminate = SqlLogScheduleRow.Terminate
                            .UserId = ""
                            .Weekdays = SqlLogScheduleRow.Weekdays
                            .Weeks = SqlLogScheduleRow.Weeks
                        End With
                        SyncDBContext.Schedules.Add(LogInsertSchedule)
                        cSyncDBAccess.SaveChanges(SyncDBContext)
                    End If

                    ' Only monitor schedules carry intervals. Each copied interval gets a new
                    ' IntervalID and points to the new schedule.
                    If InsertSchedule.ScheduleType = CByte(ScheduleTypes.smMonitor) Then
                        Dim inIntervals As List(Of SyncSQLDBLib.MonitorInterval) = EntityHelper.ExecuteLinqQuery(Of List(Of SyncSQLDBLib.MonitorInterval))(
                                                   Function() (From r In SourceDBContext.MonitorIntervals.AsNoTracking
                                                               Where r.ScheduleId = FromNodeTag.ScheduleId
                                                               Select r).ToList, "InIntervals")
                        For Each inInterval In inIntervals
                            Dim IntervalRow = New SyncSQLDBLib.MonitorInterval
                            With IntervalRow
                                .EndTime = inInterval.EndTime
                                .FilterFileSize = inInterval.FilterFileSize
                                .Flags = inInterval.Flags
                                .IntervalId = CInt(cSyncDBAccess.ControlNumIncrement("IntervalID"))
                                .AlterDate = Date.UtcNow
                                .AlterUser = SPIBaseW.UserAndMachineNames
                                If InMaster Then
                                    .PriorityId = inInterval.PriorityId
                                Else
                                    .PriorityId = 0
                                End If
                                .ScheduleId = InsertSchedule.ScheduleId
                                .StartTime = inInterval.StartTime
                                .Weekdays = inInterval.Weekdays
                            End With
                            SyncDBContext.MonitorIntervals.Add(IntervalRow)
                        Next
                        cSyncDBAccess.SaveChanges(SyncDBContext)
                    End If

                    ' Steps are read in JobStep order and renumbered from 1 as they are kept, so a
                    ' skipped step leaves no gap. Example: source steps 1, 2 and 3 with step 2
                    ' skipped become steps 1 and 2.
                    Dim inJobDefs As List(Of SyncSQLDBLib.JobDefinition) = EntityHelper.ExecuteLinqQuery(Of List(Of SyncSQLDBLib.JobDefinition))(
                            Function() (From r In SourceDBContext.JobDefinitions.AsNoTracking
                                        Where r.ScheduleId = FromNodeTag.ScheduleId
                                        Order By r.JobStep
                                        Select r).ToList, "InJobDefs")
                    Dim JobStep As Short = 0
                    For Each inJobDef In inJobDefs
                        Dim RelationId As Integer = 0
                        ' Within the same database, a schedule without the NoChanges or
                        ' IsSQLDifferential flags keeps pointing at the existing job. In every
                        ' other case the referenced job is copied into the target folder, and the
                        ' step points at that copy.
                        If InMaster AndAlso (ScheduleRow.Flags And CInt(ScheduleFlags.NoChanges Or ScheduleFlags.IsSQLDifferential)) = 0 Then
                            RelationId = inJobDef.RelationId
                        Else
                            Dim inRelationJob = EntityHelper.ExecuteLinqQuery(Of SyncSQLDBLib.RelationJob)(
                                                  Function() (From r In SourceDBContext.RelationJobs.AsNoTracking
                                                              Where r.RelationId = inJobDef.RelationId
                                                              Select r).FirstOrDefault, "InRelationsRow")
                            ' A step whose job is missing from the source is reported with the job
                            ' id and skipped, and the rest of the schedule is still copied.
                            If inRelationJob Is Nothing Then
                                g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(2960), inJobDef.RelationId))
                                Continue For
                            End If

                            '   Use the JobDesktop Paste function so we can reuse the logic for a SQL Backup job
                            Dim NewNodeTag = New TreeViewTag With {
                                .DesktopFolderId = NewDesktopFolderId,
                                .Name = inRelationJob.RelationName,
                                .Permissions = PermissionGrantedFlags.pgFullAccess,
                                .PropPageType = PropertyPageTypes.ptRelationJobs,
                                .PropTab = "",
                                .JobId = inJobDef.RelationId,
                                .RuleNumber = 0,
                                .ScheduleId = 0,
                                .StepNumber = 0,
                                .SysPropPageType = PropertyPageTypes.ptSysRelationJobs
                            }
                            ' Rebuilds a paste string in the form PasteJobItem parses. The path,
                            ' database and server fields are wrapped in quotes, and any embedded
                            ' quote is doubled. The tag key of the referenced job follows.
                            Dim PasteStr As String = "Copy,""" & Replace(FromJetPath, """", """""") & """,""" & Replace(FromSQLDBName, """", """""") & """,""" & Replace(FromSQLServer, """", """""") & """," & NewNodeTag.Key

                            ' This builds a nested copy of the referenced job into the target
                            ' folder. The new relation id comes back through the ByRef NewJobId,
                            ' not through the Boolean result. A False result means no job was
                            ' saved, so this step is skipped.
                            If Not PasteJobItem(PasteStr, NewDesktopFolderId, NewScheduleId, NewJobId, NewRuleNumber, True) Then Continue For
                            '   Since the job in the master may be different than the Job ID of our template desktop we
                            '   will save the JOBID returned from resultant copy process.
                            RelationId = NewJobId
                        End If
                        ' A RelationId of 0 adds no step, so only steps with a job id are written.
                        ' The step number is increased only for steps that are kept.
                        If RelationId Then
                            JobStep = CShort(JobStep + 1)
                            Dim newJobDef As New SyncSQLDBLib.JobDefinition
                            With newJobDef
                                .ScheduleId = InsertSchedule.ScheduleId
                                .JobStep = JobStep
                                .RelationId = RelationId
                                .Flags = inJobDef.Flags
                                .AlterDate = Date.UtcNow
                                .AlterUser = SPIBaseW.UserAndMachineNames
                            End With
                            SyncDBContext.JobDefinitions.Add(newJobDef)
                        End If
                    Next
                    cSyncDBAccess.SaveChanges(SyncDBContext)

                    ' Alert filters are attached to the new schedule with fresh AlertFilterIds.
                    ' AlertDefnId and RelationId are copied unchanged from the source rows.
                    Dim inAlertFilters As List(Of SyncSQLDBLib.AlertFilter) = EntityHelper.ExecuteLinqQuery(Of List(Of SyncSQLDBLib.AlertFilter))(
                                                   Function() (From r In SourceDBContext.AlertFilters.AsNoTracking
                                                               Where r.ScheduleId = FromNodeTag.ScheduleId
                                                               Select r).ToList, "InJobDefs")
                    For Each inAlertFilter In inAlertFilters
                        Dim AlertFilter = New SyncSQLDBLib.AlertFilter
                        With AlertFilter
                            .AlertDefnId = inAlertFilter.AlertDefnId
                            .AlertFilterId = Guid.NewGuid()
                            .FilterType = inAlertFilter.FilterType
                            .FilterValue = inAlertFilter.FilterValue
                            .Flags = inAlertFilter.Flags
                            .RelationId = inAlertFilter.RelationId
                            .ScheduleId = InsertSchedule.ScheduleId
                            .AlterDate = Date.UtcNow
                            .AlterUser = SPIBaseW.UserAndMachineNames
                        End With
                        SyncDBContext.AlertFilters.Add(AlertFilter)
                    Next
                    cSyncDBAccess.SaveChanges(SyncDBContext)
                    ' Use the DesktopFoldersSet method of inserting a copied product
                    Dim newObjectChange As New ObjectChange
                    With newObjectChange
                        .DBGuid = New Guid(cSyncCommon.GetDatabaseGUID())
                        .JetToken = 0
                        .Flags = ObjChangeFlags.ocInsert
                        ' A differential schedule adds ocDifferentialScheduleChanged to the insert
                        ' flags, so the change record marks the schedule as differential.
                        If (InsertSchedule.Flags And CInt(ScheduleFlags.IsSQLDifferential)) Then
                            .Flags = .Flags Or ObjChangeFlags.ocDifferentialScheduleChanged
                        End If
                        .FolderId = InsertSchedule.DesktopFolderId
                        .NextExecution = DBDateZero
                        ' Monitor schedules are announced under ptMonitorScheds and all others
                        ' under ptSchedules, which steers how UpdateDesktopItem places the new
                        ' item.
                        If InsertSchedule.ScheduleType = CByte(ScheduleTypes.smMonitor) Then
                            .PropertyType = PropertyPageTypes.ptMonitorScheds
                        Else
                            .PropertyType = PropertyPageTypes.ptSchedules
                        End If

                        .RelationId = 0
                        .RuleNumber = 0
                        .ScheduleId = InsertSchedule.ScheduleId
                        .JobKey = InsertSchedule.JobKey
                        ' NewStatus marks the schedule as new, and JobKey identifies the copy with
                        ' the key generated above.
                        .NewStatus = JobObjectStatus.jsNew
                    End With
                    ' Applied to the local tree before being sent, the same way as in
                    ' PasteJobItem.
                    UpdateDesktopItem(newObjectChange, CType(g_MainWindow.ctlSureSyncUI.treeObjects.SelectedItem, TreeObjectItem))

                    SendChangeRec(newObjectChange)

                End Using
            End Using

            ' True only after all saves succeeded and the contexts were disposed. Any exception
            ' leaves the result False.
            bReturn = True
            GoTo Exit_PasteScheduleItem
        Catch ex As DBConcurrencyException
            SPI_AssertErrAttach(ex)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, SPI_Msg(2962))

        Finally
            cSPI.MELRADEXExit(EnterToken)
        End Try
Exit_PasteScheduleItem:
        Return bReturn
    End Function
    ''' <summary>
    ''' Copies one rule from a source job into the job NewJobId, which must already be in the tree,
    ''' under rule number NewRuleNumber. The rule is added through the job's RuleSet and saved with
    ''' ApplyUpdates. The Finally block sends an ObjectChange for NewJobId and NewRuleNumber on
    ''' every path, including failed ones, and then calls MELRADEXExit.
    ''' </summary>
    Function PasteRuleItem(ByVal CopyParams As String, ByVal NewDesktopFolderId As Integer, ByVal NewScheduleId As Integer, ByVal NewJobId As Integer, ByVal NewRuleNumber As Integer) As Boolean
        Dim bReturn As Boolean = False
        Dim EnterToken As Integer
        Dim FromNodeTag As New TreeViewTag
        Dim fromMaster As Boolean = False
        Dim UpdateDifferential As Boolean = False
        Try
            EnterToken = cSPI.MELRADEXEnter("DesktopFoldersSet.CopyRuleNode")

            Dim FromAction As String
            Dim FromJetPath As String
            Dim FromSQLDBName As String
            Dim FromSQLServer As String

            FromAction = cSPI.MELRADEX_ParseDelimitedString(CopyParams, ",").Trim
            ' Only "Copy" is accepted. Any other action beeps and returns False, though the
            ' Finally block still sends the change record.
            If FromAction <> "Copy" Then Beep() : GoTo Exit_PasteRuleItem
            FromJetPath = Trim(cSPI.MELRADEX_ParseDelimitedString(CopyParams, ","))
            FromSQLDBName = Trim(cSPI.MELRADEX_ParseDelimitedString(CopyParams, ","))
            FromSQLServer = Trim(cSPI.MELRADEX_ParseDelimitedString(CopyParams, ","))

            FromNodeTag.Key = CopyParams
            Dim LogRegister1 As String = ""
            Dim LogRegister2 As String = ""
            If FromSQLServer.Contains("|") Then
                Dim SQLClusterArray = FromSQLServer.Split(CChar("|"))
                FromSQLServer = SQLClusterArray(0)
                If SQLClusterArray.Length = 3 Then
                    LogRegister1 = SQLClusterArray(1)
                    LogRegister2 = SQLClusterArray(2)
                End If
            End If
            ' The target job is found in the loaded tree, not in the database. If it is absent,
            ' the exception is reported in the Catch and the result is False.
            Dim JobNode As DesktopJobItem = GetJobItem(NewJobId)
            If JobNode Is Nothing Then Throw New Exception(SPI_Msg(5328))

            Dim SourceSyncSQLDB As New SyncSQLDBLib.SyncSQLDB(cSPI, g_WPFThemes)
            Dim DbMRUItem As New SyncSQLDBLib.DbMRUItem() With {
                .DatabaseName = FromSQLDBName,
                .Register1 = LogRegister1,
                .Register2 = LogRegister2,
                .SQLFailoverPartner = "",
                .SQLInstanceName = FromSQLServer
            }
            Dim ex As MELRADEXException
            ex = SourceSyncSQLDB.ValidateDB(SyncSQLDBLib.SyncSQLDB.ValidateDB_Options.vdoNormal, DbMRUItem, g_MainWindow)
            If ex IsNot Nothing Then
                g_WPFThemes.DisplayAlert("The source database is invalid or cannot be accessed. " & Environment.NewLine & MELRADEXException.MELRADEX_ExceptionMessage(ex))
                GoTo Exit_PasteRuleItem
            End If

            Using SyncDBContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext
                Using SourceDBContext = SourceSyncSQLDB.CreateDBContext(IsolationLevel.ReadCommitted)
                    ' The source rule is found by the job id and rule number carried in the tag
                    ' key, not by the target's NewRuleNumber.
                    Dim InRuleRow = EntityHelper.ExecuteLinqQuery(Of SyncSQLDBLib.RelationRule)(
                                                    Function() (From r In SourceDBContext.RelationRules.AsNoTracking
                                                                Where r.RelationId = FromNodeTag.JobId AndAlso
                                                                r.RuleNumber = FromNodeTag.RuleNumber
                                                                Select r).FirstOrDefault, "InRulesRow")
                    If InRuleRow Is Nothing Then
                        g_WPFThemes.DisplayAlert(
                            $"Failed to find Rule for JobId={FromNodeTag.JobId:n0}, RuleNumer={FromNodeTag.RuleNumber:n0}")
                        GoTo Exit_PasteRuleItem
                    End If
                    ' GetNewRuleItem builds the rule item from the source row under NewRuleNumber,
                    ' and AddRuleItem adds it to the target job's rule set.
                    Dim newdesktopRuleItem As DesktopRuleItem = JobNode.RuleSet.GetNewRuleItem(NewRuleNumber, False, InRuleRow)
                    JobNode.RuleSet.AddRuleItem(newdesktopRuleItem)
                    ' The change is saved through the job's own ApplyUpdates.
                    JobNode.ApplyUpdates()
                End Using
            End Using
            bReturn = True
            GoTo Exit_PasteRuleItem
        Catch ex As DBConcurrencyException
            SPI_AssertErrAttach(ex)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            ' Runs only when a schedule id was passed (nonzero). The query has no AsNoTracking, so
            ' a change made to ScheduleRow.Flags is written by the SaveChanges call.
            If NewScheduleId Then    '   KeepSource is set if the advanced schedule is created in a new SQL DB
                '   Set differential backup flag only if failover to local DB occurs during paste
                Dim ScheduleRow As SyncSQLDBLib.Schedule
                Using SyncDBContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext
                    ScheduleRow = EntityHelper.ExecuteLinqQuery(Of SyncSQLDBLib.Schedule)(
                                                   Function() (From r In SyncDBContext.Schedules
                                                               Where r.ScheduleId = NewScheduleId
                                                               Select r).FirstOrDefault, "SchedulesRow")

                    If ScheduleRow IsNot Nothing AndAlso
                        ScheduleRow.ScheduleType = CByte(ScheduleTypes.smMonitor) AndAlso
                        (ScheduleRow.Flags And ScheduleFlags.KeepSource) <> 0 AndAlso
                        (ScheduleRow.Flags And ScheduleFlags.KeepSource) = 0 Then
                        ScheduleRow.Flags = ScheduleRow.Flags Or ScheduleFlags.DifferentialPending
                        cSyncDBAccess.SaveChanges(SyncDBContext)
                    End If
                End Using
            End If

            ' The change record is built and sent on every path through Finally. It announces a
            ' rule insert for NewJobId and NewRuleNumber.
            Dim newObjectChange As New ObjectChange
            With newObjectChange
                .DBGuid = New Guid(cSyncCommon.GetDatabaseGUID())
                .JetToken = 0
                .Flags = ObjChangeFlags.ocInsert Or ObjChangeFlags.ocRuleChanged
                If UpdateDifferential Then
                    .Flags = .Flags Or ObjChangeFlags.ocDifferentialChanged
                End If
                ' FolderId 0 leaves the owning folder to UpdateDesktopItem. On the SyncEndpoint
                ' and SureSync tabs that is the first folder with a non-negative id.
                .FolderId = 0
                .NextExecution = DBDateZero
                .PropertyType = PropertyPageTypes.ptRule
                .RelationId = NewJobId
                .RuleNumber = NewRuleNumber
                .ScheduleId = 0
            End With
            SendChangeRec(newObjectChange)
            cSPI.MELRADEXExit(EnterToken)
        End Try
Exit_PasteRuleItem:
        Return bReturn
    End Function
    ''' <summary>
    ''' Reloads archive rules for every rule of every job in each folder's relations system folder.
    ''' The walk stops at the first folder that is not a SureSync object, so later folders in the
    ''' collection are not visited.
    ''' </summary>
    Public Sub ArchiveRulesUpdate()
        Dim EnterToken As Integer
        Try
            EnterToken = cSPI.MELRADEXEnter("DesktopFoldersSet.ArchiveRulesUpdate")
            For Each DesktopFolder As DesktopFolder In m_DesktopFoldersCollection
                ' Exit Sub ends the whole method here, not just this folder's iteration.
                If Not DesktopFolder.IsSureSyncObject Then Exit Sub
                If DesktopFolder.RelationsSystemFolder Is Nothing Then Continue For
                For Each Job As DesktopJobItem In DesktopFolder.RelationsSystemFolder.FolderObjects
                    For Each RuleItem As DesktopRuleItem In Job.RuleSet.Rules
                        RuleItem.LoadArchiveRules()
                    Next
                Next
            Next
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EnterToken)
        End Try

    End Sub
    ''' <summary>
    ''' Removes, from every server and workstation in every top-level folder, each connection item
    ''' whose DestAgentId equals ServerId. Errors are reported and rethrown.
    ''' </summary>
    Public Sub RemoveConnectionObjectsForServer(ByVal ServerId As Integer)
        Dim EnterToken As Integer
        Try
            EnterToken = cSPI.MELRADEXEnter("DesktopFoldersSet.RemoveConnectionObjectsForServer")
            For Each Folder As DesktopFolder In m_DesktopFoldersCollection

                If Folder.ServersSystemFolder IsNot Nothing Then
                    For Each ServerItem As ServerItem In Folder.ServersSystemFolder.FolderObjects
                        ' Matches are collected first and removed after the scan, so the list
                        ' being enumerated is not changed while it is being walked.
                        Dim DeleteConnectionItems As New List(Of ConnectionItem)
                        If ServerItem.ConnectionSysFolder IsNot Nothing Then
                            For Each ConnectionItem As ConnectionItem In ServerItem.ConnectionSysFolder.FolderObjects
                                If ConnectionItem.DestAgentId = ServerId Then
                                    DeleteConnectionItems.Add(ConnectionItem)
                                End If
                            Next
                        End If
                        ' The list is empty when the server has no ConnectionSysFolder, so the
                        ' removal loop is skipped in that case.
                        For Each ConnectionItem As ConnectionItem In DeleteConnectionItems
                            ServerItem.ConnectionSysFolder.RemoveChildObject(ConnectionItem)
                        Next
                    Next
                End If
                If Folder.WorkstationSystemsFolder IsNot Nothing Then
                    For Each ServerItem As ServerItem In Folder.WorkstationSystemsFolder.FolderObjects
                        Dim DeleteConnectionItems As New List(Of ConnectionItem)
                        If ServerItem.ConnectionSysFolder IsNot Nothing Then
                            For Each ConnectionItem As ConnectionItem In ServerItem.ConnectionSysFolder.FolderObjects
                                If ConnectionItem.DestAgentId = ServerId Then
                                    DeleteConnectionItems.Add(ConnectionItem)
                                End If
                            Next
                        End If
                        For Each ConnectionItem As ConnectionItem In DeleteConnectionItems
                            ServerItem.ConnectionSysFolder.RemoveChildObject(ConnectionItem)
                        Next
                    Next
                End If
            Next
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EnterToken)
        End Try

    End Sub

    ''' <summary>
    ''' Makes sure the server with ServerId appears under the computers folder. If neither the
    ''' servers list nor the workstations list holds it, the server is looked up in ServerSet and
    ''' added to the list that matches its IsServer flag.
    ''' </summary>
    Public Sub VerifyServerExistsInTree(ByVal ServerId As Integer)
        Dim EnterToken As Integer
        Try
            EnterToken = cSPI.MELRADEXEnter("DesktopFoldersSet.VerifyServerExistsInTree")
            Dim bFound As Boolean = False
            Dim ComputersDesktopFolder As DesktopFolder = Nothing
            ' ComputersDesktopFolder is declared outside the loop, so after the loop it still
            ' refers to the last matching folder. The code below uses it to add the missing
            ' server.
            For Each ComputersDesktopFolder In (From fn In m_DesktopFoldersCollection
                                                Where fn.DesktopFolderId = g_ComputersFolderId)
                If ComputersDesktopFolder.ServersSystemFolder IsNot Nothing Then
                    ' Count is assigned to a Boolean, so any nonzero count means the server is
                    ' present.
                    bFound = (From fn As ServerItem In ComputersDesktopFolder.ServersSystemFolder.FolderObjects
                              Where fn.ServerId = ServerId).Count
                    If bFound Then Exit For ' Server Folder has the server object
                End If
                If ComputersDesktopFolder.WorkstationSystemsFolder IsNot Nothing Then
                    bFound = (From fn As ServerItem In ComputersDesktopFolder.WorkstationSystemsFolder.FolderObjects
                              Where fn.ServerId = ServerId).Count
                    If bFound Then Exit For ' Server Folder has the server object
                End If
            Next
            ' A server unknown to ServerSet is only logged, and nothing is added.
            If bFound = False Then
                Dim RepositoryServer = ServerSet.ServersById(ServerId)
                If RepositoryServer Is Nothing Then
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Server not found. ID={ServerId}")
                    Exit Sub
                End If
                ' Workstations are the default list. IsServer switches the new item to the servers
                ' list.
                Dim SysFolder As DesktopSystemFolder = ComputersDesktopFolder.WorkstationSystemsFolder
                If RepositoryServer.IsServer Then SysFolder = ComputersDesktopFolder.ServersSystemFolder
                Dim ThisServer = New ServerItem(RepositoryServer, ComputersDesktopFolder, SysFolder)
                SysFolder.AddChildObject(ThisServer)
            End If


        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EnterToken)
        End Try

    End Sub


    ''' <summary>
    ''' Finds the first folder row with the log-receiver flag. It adds that folder to the end of the
    ''' collection only when at least one advanced schedule exists.
    ''' </summary>
    Public Sub LoadLogReceivers()
        Dim EnterToken As Integer
        Try


            EnterToken = cSPI.MELRADEXEnter("DesktopFoldersSet.LoadLogReceivers")
            Using SyncDBContext As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext

                Dim LogReceiverFolder As SyncSQLDBLib.DesktopFolder =
                                EntityHelper.ExecuteLinqQuery(Of SyncSQLDBLib.DesktopFolder)(
                                   Function() (From r In SyncDBContext.DesktopFolders.AsNoTracking
                                               Where (r.Flags And SyncSQLDBLib.DesktopFolder.DesktopFolders_Flags.dfLogReceiver) <> 0
                                               Select r).FirstOrDefault, "LogReceiverFolder")

                ' Only whether any smAdvanced schedule exists matters. The selected True, or the
                ' False default, becomes the answer.
                Dim NeedSysFolderItem = EntityHelper.ExecuteLinqQuery(Of Boolean)(
                                                 Function() (From r In SyncDBContext.Schedules.AsNoTracking
                                                             Where r.ScheduleType = CByte(ScheduleTypes.smAdvanced)
                                                             Select True).FirstOrDefault, "NeedGroupFolder")

                ' The log-receiver folder is added only when an advanced schedule exists.
                ' LogReceiverFolder is used only inside this branch.
                If NeedSysFolderItem Then
                    Dim LogReceiver As New DesktopFolder(LogReceiverFolder, Me)
                    m_DesktopFoldersCollection.Add(LogReceiver)
                End If
            End Using

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(EnterToken)
        End Try
    End Sub

    ''' <summary>
    ''' Collects the connection items with the given AgentConfigId from both the servers and the
    ''' workstations lists of the system folder at index 0. The result is empty, not Nothing, when
    ''' none match.
    ''' </summary>
    Public Function GetConnectionItemsByAgentConfigId(ByVal AgentConfigId As Guid) As List(Of ConnectionItem)
        Dim ConnectionItems As New List(Of ConnectionItem)

        ' Relies on LoadDesktopFolders having put the system folder at index 0. An empty
        ' collection would fail here.
        Dim ComputersFolder As DesktopFolder = m_DesktopFoldersCollection(0)
        For Each ServerItem As ServerItem In ComputersFolder.ServersSystemFolder.FolderObjects
            If ServerItem.ConnectionSysFolder Is Nothing Then Continue For
            For Each ConnectionItem As ConnectionItem In ServerItem.ConnectionSysFolder.FolderObjects
                If ConnectionItem.AgentConfigId = AgentConfigId Then
                    ConnectionItems.Add(ConnectionItem)
                End If
            Next
        Next

        For Each ServerItem As ServerItem In ComputersFolder.WorkstationSystemsFolder.FolderObjects
            If ServerItem.ConnectionSysFolder Is Nothing Then Continue For
            For Each ConnectionItem As ConnectionItem In ServerItem.ConnectionSysFolder.FolderObjects
                If ConnectionItem.AgentConfigId = AgentConfigId Then
                    ConnectionItems.Add(ConnectionItem)
                End If
            Next
        Next
        Return ConnectionItems
    End Function

    ''' <summary>
    ''' Event data for InternalObjectChanged. It carries the change, whether an external signal was
    ''' already sent for it, and the tree item treated as its parent.
    ''' </summary>
    Public Class InteralObjectChangedArgs
        Public Sub New(ObjChanges As ObjectChange, ExternalSignalSent As Boolean, ParentFolder As TreeObjectItem)
            ObjChange = ObjChanges
            Me.ExternalSignalSent = ExternalSignalSent
            Me.ParentFolder = ParentFolder
        End Sub

        Public Property ObjChange As ObjectChange
        Public Property ExternalSignalSent As Boolean
        Public Property ParentFolder As TreeObjectItem
    End Class
    ''' <summary>
    ''' Finds the class server row.
    ''' </summary>
    ''' <param name="InServerId">The in server identifier.</param>
    ''' <param name="EntitiesContext">The entities context.</param>
    ''' <param name="FromContext">From context.</param>
    Private Function FindOrCreateServerRow(ByVal InServerId As Integer, ByVal EntitiesContext As SyncSQLDBLib.SureSyncEntities,
                                           ByVal FromContext As SyncSQLDBLib.SureSyncEntities) As Integer
        ' Returns a server id in the current database for source server InServerId, matching by
        ' ServerName. 0 means the source row was missing, and the user has been alerted.
        Dim ServerId As Integer = 0
        Dim inServerRow As SyncSQLDBLib.Server = EntityHelper.ExecuteLinqQuery(Of SyncSQLDBLib.Server)(
                                    Function() (From r In FromContext.Servers.AsNoTracking
                                                Where r.ServerId = InServerId Select r).FirstOrDefault, "InRelationsRow")
        If inServerRow Is Nothing Then
            g_WPFThemes.DisplayAlert(String.Format("Missing Servers record for agent (Id={0}) in source Job. ", InServerId))
            ServerId = 0
        Else
            Dim existingServerId As Integer = EntityHelper.ExecuteLinqQuery(Of Integer)(
                                                  Function() (From r In EntitiesContext.Servers.AsNoTracking
                                                              Where r.ServerName = inServerRow.ServerName Select Id = r.ServerId).FirstOrDefault, "ExistingServerId")

            ' An existing server with the same name is reused unchanged. Nothing from the source
            ' row is copied onto it.
            If existingServerId <> 0 Then
                ServerId = existingServerId
            Else
                ' A new server row starts from CreateNewServersRow. Configuration is copied from
                ' the source, while state such as DateChecked, LicensedUse, MonitorId, Security
                ' and ServiceVersion is reset.
                Dim newServerRow = ServerSet.CreateNewServersRow(inServerRow.ServerName, CType(inServerRow.Flags, ServersFlags))
                With newServerRow
                    .AgentOptions = inServerRow.AgentOptions
                    .AgentReg1 = inServerRow.AgentReg1
                    .AgentReg2 = inServerRow.AgentReg2
                    .AgentTracePath = inServerRow.AgentTracePath
                    .AlterDate = Date.UtcNow
                    .AlterUser = SPIBaseW.UserAndMachineNames

                    .CertFindType = inServerRow.CertFindType
                    .CertMatchValue = inServerRow.CertMatchValue
                    .ClientId = inServerRow.ClientId
                    .DateChecked = DBDateZero
                    .DBReg1 = inServerRow.DBReg1
                    .DBReg2 = inServerRow.DBReg2
                    .DomainName = inServerRow.DomainName
                    .Flags = inServerRow.Flags
                    .HasScheduler = inServerRow.HasScheduler
                    .IsEnabled = inServerRow.IsEnabled
                    .LicensedUse = 0
                    .MaxDiskBusy = inServerRow.MaxDiskBusy
                    .MaxFileCopies = inServerRow.MaxFileCopies
                    .MonitorId = 0
                    .NetSubType = 0
                    .NetType = 0S
                    .PriorityAdjust = inServerRow.PriorityAdjust
                    ' ProductUse keeps only the SureSyncInstalled and SureSyncAgent bits of the
                    ' source value. Every other product bit is dropped in the copy.
                    .ProductUse = inServerRow.ProductUse And (SyncSQLDBLib.Server.Servers_ProductUse.SureSyncInstalled Or
                                                              SyncSQLDBLib.Server.Servers_ProductUse.SureSyncAgent)
                    .Provider = ""
                    .SchedBusyProcessId = 0
                    .Security = ""
                    .Security2 = 0
                    .SendIPAddress = inServerRow.SendIPAddress    '   Only copy this if it was really set by the owner DB.
                    .ServerName = inServerRow.ServerName
                    .ServiceConfigFlags = inServerRow.ServiceConfigFlags
                    .ServiceVersion = ""
                    .SID = ""
                    .StorageAccessName = inServerRow.StorageAccessName
                    .StorageType = inServerRow.StorageType
                    .SV_Flags = inServerRow.SV_Flags
                    .SV_Type = 0
                    .SystemLimitBytesPerMS = inServerRow.SystemLimitBytesPerMS
                    .SystemLimitPercentOfNet = inServerRow.SystemLimitPercentOfNet
                    .TimeoutSeconds = inServerRow.TimeoutSeconds
                    .VersionMajor = inServerRow.VersionMajor
                    .VersionMinor = inServerRow.VersionMinor
                End With
                EntitiesContext.Servers.Add(newServerRow)
                ' Saved before the agent configs are built. The configs use newServerRow.ServerId
                ' as their AgentId, and the method returns that id.
                cSyncDBAccess.SaveChanges(EntitiesContext)

                '   If this is a SureSync installed server, copy data from the agent configuration table from 
                '   FromContext to this new entry in EntityContext
                If (newServerRow.ProductUse And (SyncSQLDBLib.Server.Servers_ProductUse.SureSyncInstalled Or
                                      SyncSQLDBLib.Server.Servers_ProductUse.SureSyncAgent)) Then
                    ' Agent configuration rows are copied only for servers that keep either
                    ' product bit. Each copy gets a new AgentConfigId and points to the new
                    ' server.
                    Dim AgentConfigs As List(Of SyncSQLDBLib.AgentConfig) = EntityHelper.ExecuteLinqQuery(Of List(Of SyncSQLDBLib.AgentConfig))(
                                                    Function() (From r In FromContext.AgentConfigs.AsNoTracking
                                                                Where r.AgentId = InServerId Select r).ToList, "InRelationsRow")
                    For Each dbRow As SyncSQLDBLib.AgentConfig In AgentConfigs
                        Dim insServerRow = New SyncSQLDBLib.AgentConfig
                        With insServerRow
                            .AgentConfigId = Guid.NewGuid()
                            .AgentId = newServerRow.ServerId
                            .AlterDate = Date.UtcNow
                            .AlterUser = SPIBaseW.UserAndMachineNames
                            .BindingType = dbRow.BindingType
                            .EncryptionType = dbRow.EncryptionType
                            .Flags = dbRow.Flags
                            .ListenAccessName = dbRow.ListenAccessName
                            .PortNumber = dbRow.PortNumber
                        End With
                        EntitiesContext.AgentConfigs.Add(insServerRow)
                    Next
                    cSyncDBAccess.SaveChanges(EntitiesContext)
                End If
                ' ServerSet is reloaded from the database once the new rows are saved, so lookups
                ' such as VerifyServerExistsInTree can find the new server.
                ServerSet.InitializeFromDatabase()
                ServerId = newServerRow.ServerId
            End If
        End If
        ' Returns 0 when the source row was missing. Otherwise it returns the existing or newly
        ' created server id. Callers skip the root path on 0.
        Return ServerId

    End Function
End Class
End Namespace
