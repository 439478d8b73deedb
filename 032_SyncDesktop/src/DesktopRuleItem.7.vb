' Validates edits to a sync rule's method, subfolder masks and file masks, and keeps the rule's
' root-path entries (m_RulePaths) and the pick lists built from them in step. LoadRulePaths fills
' m_RulePaths from the database. LoadPossibleDests and LoadPossibleMultiWaySources then derive
' combo lists from it, so they have to run again after any reload, add or delete. A change of
' method goes through ResetSourceAndDests, which reassigns each rule path's action before the
' destination list is rebuilt. Most methods pair cSPI.MELRADEXEnter with MELRADEXExit in a Finally
' block and report exceptions through DebugNotify, then either rethrow them or swallow them.
Imports System.Data
Imports System.Data.Common
Imports System.Data.Entity
Imports System.Data.Entity.Core.Objects
Imports System.Diagnostics.CodeAnalysis
Imports System.Reflection
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.Input
Imports LandaRia
Imports ElvaVo
Imports SyncSQLDBLib
Imports System.DirectoryServices
Imports System.Linq
Imports WelreRix.EntityHelper
Imports WelreRix.SQLErrorHandling
Imports System.Windows
Imports GalbeTec
Imports System.Collections.Generic
Imports Telerik.Windows.Controls.Data.PropertyGrid


Namespace SyncDesktop
Partial Public Class DesktopRuleItem
    Inherits TreeObjectItem

    ''' <summary>
    ''' Checks the chosen rule method and applies what follows from it. With ApplyUpdatesCheck True,
    ''' ResetSourceAndDests is skipped and the rule paths keep their actions. With False, the
    ''' actions are reassigned whenever the method differs from the value stored in m_OriginalHash.
    ''' If the reset returns False, the sub exits before the wizard defaults and the visibility
    ''' updates, so those fields keep their previous values. Exceptions are reported and rethrown.
    ''' </summary>
    Private Sub ValidateRuleMethod(ApplyUpdatesCheck As Boolean)

        Dim MyNestLevel As Integer

        Try
            MyNestLevel = cSPI.MELRADEXEnter(ModuleName & ".ValidateRuleMethod", MELRADEXBase.ETERDetailedTrace)

            ' The old error is cleared first, so a valid method leaves no stale message behind.
            UpdatePropertyError("RuleMethod", "")

            Dim NewMethod As SureSyncEnums.RuleMethods
            Dim OldMethod As SureSyncEnums.RuleMethods

            NewMethod = m_RuleMethod
            OldMethod = m_OriginalHash("RuleMethod")

            ' A method value of zero is rejected here, and nothing after this point runs for it:
            ' no reset, no defaults and no visibility change.
            If m_RuleMethod = 0 Then
                UpdatePropertyError(SPI_Msg(5946), SPI_Msg(5947))
                Exit Sub
            End If

            ' The comparison is against the originally loaded method, not the previous edit. Going
            ' A to B and back to A therefore finds them equal and runs no reset for the return to
            ' A.
            If NewMethod = OldMethod Then
            Else
                If ApplyUpdatesCheck Then
                Else
                    If ResetSourceAndDests(OldMethod, CType(m_RuleMethod, SureSyncEnums.RuleMethods)) Then
                        LoadPossibleDests()
                    Else
                        Exit Sub
                    End If
                End If
            End If

            ' These defaults are applied only when the rule is edited as a wizard.
            If m_AsWizard Then
                If (m_RuleMethod = SureSyncEnums.RuleMethods.Delete OrElse m_RuleMethod = SureSyncEnums.RuleMethods.Vault) Then
                    FileMasks = "*.*"
                End If

                If (m_RuleMethod = SureSyncEnums.RuleMethods.TwoWaySync OrElse m_RuleMethod = SureSyncEnums.RuleMethods.Delete OrElse m_RuleMethod = SureSyncEnums.RuleMethods.Vault) Then
                    ' Clears bits 2 and 4 from the exclude mask and sets them in the include mask.
                    ' For example, ExcludeAttrs 7 becomes 7 And Not 6 = 1, and IncludeAttrs 0
                    ' becomes 6.
                    ExcludeAttrs = (ExcludeAttrs And Not 6)
                    IncludeAttrs = (IncludeAttrs Or 2 Or 4)
                End If

                ' Methods 11 and 12 get this alert only in wizard mode.
                If m_RuleMethod = 12 OrElse
                    m_RuleMethod = 11 Then

                    Dim AlertMsg As String
                    AlertMsg = SPI_Msg(3077)
                    AlertMsg = AlertMsg & SPI_Msg(5324)
                    AlertMsg = AlertMsg & SPI_Msg(3079)

                    Dim NewTheme = Globals.g_WPFThemes

                    NewTheme.DisplayAlert(AlertMsg, Nothing, Nothing, WindowStartupLocation.CenterOwner, SPI_Msg(3056), 400)

                End If

            End If

            ' This alert appears in both wizard and editor mode, but only when optPreviewPrompt is
            ' set.
            If (m_RuleMethod = SureSyncEnums.RuleMethods.ForceCopy AndAlso cSyncCommon.optPreviewPrompt) Then

                Dim AlertMsg As String
                AlertMsg = SPI_Msg(2128)
                AlertMsg = AlertMsg & SPI_Msg(2129)
                AlertMsg = AlertMsg & SPI_Msg(2130)

                Dim NewTheme = Globals.g_WPFThemes

                NewTheme.DisplayAlert(AlertMsg, Nothing, Nothing, WindowStartupLocation.CenterOwner, "Forced Master Copy", 400)
            End If

            ' The multiway control shows only for MirrorCopy and TwoWaySync, and the delta options
            ' hide only for CachedEndpoint.
            If (m_RuleMethod = SureSyncEnums.RuleMethods.MirrorCopy OrElse m_RuleMethod = SureSyncEnums.RuleMethods.TwoWaySync) Then
                m_MultiwayVisibility = Visibility.Visible
            Else    'we no longer display this control for any other rule method
                m_MultiwayVisibility = Visibility.Collapsed
            End If

            If m_RuleMethod = SureSyncEnums.RuleMethods.CachedEndpoint Then
                m_DeltaOptsVisibility = Visibility.Collapsed
            Else
                m_DeltaOptsVisibility = Visibility.Visible
            End If

            ' The visibility fields are assigned directly and raise nothing themselves. These
            ' notifications make bindings re-read them, along with the other method-dependent
            ' properties.
            OnPropertyChanged("MultiwayVisibility")


            OnPropertyChanged("DiffFileSizeVisibility")
            OnPropertyChanged("DeltaOptsVisibility")
            OnPropertyChanged("IsOneWay")

        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(MyNestLevel)
        End Try

    End Sub

    ''' <summary>
    ''' Validates the subfolder masks. A leading "-" is rejected outright. Otherwise RuleMasks
    ''' parses only the directory part (the file part is empty), and any masks it reports as bad are
    ''' appended to the error. On success m_SubDirs is replaced by the parsed AllDirMasks form,
    ''' written to the field rather than through the SubDirs property. Exceptions are reported and
    ''' not rethrown.
    ''' </summary>
    Private Sub ValidateSubDirs()

        Dim MyNestLevel As Integer

        Try
            MyNestLevel = cSPI.MELRADEXEnter(ModuleName & ".ValidateSubDirs", MELRADEXBase.ETERDetailedTrace)

            UpdatePropertyError("SubDirs", "")
            If m_SubDirs.StartsWith("-") Then
                UpdatePropertyError(SPI_Msg(5953), SPI_Msg(1419))
            Else
                Dim rmMasks As New RuleMasks
                rmMasks.Initialize(m_SubDirs, "", False, False, False, False)
                If Len(rmMasks.BadDirMasks) > 0 Then
                    UpdatePropertyError(SPI_Msg(5953), SPI_Msg(5954) & rmMasks.BadDirMasks)
                Else
                    m_SubDirs = rmMasks.AllDirMasks
                End If
            End If

        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(MyNestLevel)
        End Try

    End Sub

    ''' <summary>
    ''' Follows the same pattern as ValidateSubDirs, but for file masks, passing the FileMasks
    ''' property as the file part. A result that comes back empty after parsing is also an error,
    ''' even when no mask was reported as bad.
    ''' </summary>
    Private Sub ValidateFileMasks()

        Dim MyNestLevel As Integer

        Try
            MyNestLevel = cSPI.MELRADEXEnter(ModuleName & ".ValidateFileMasks", MELRADEXBase.ETERDetailedTrace)

            UpdatePropertyError("FileMasks", "")
            If m_FileMasks.StartsWith("-") Then
                UpdatePropertyError(SPI_Msg(5955), SPI_Msg(1421))
            Else
                Dim rmMasks As New RuleMasks
                rmMasks.Initialize("", FileMasks, False, False, False, False)
                If Len(rmMasks.BadFileMasks) > 0 Then
                    UpdatePropertyError(SPI_Msg(5955), SPI_Msg(5956) & rmMasks.BadFileMasks)
                Else
                    m_FileMasks = rmMasks.AllFileMasks
                    If Len(m_FileMasks) = 0 Then
                        UpdatePropertyError(SPI_Msg(5955), SPI_Msg(5957) & SPI_Msg(5958))
                    End If
                End If
            End If

            ' A Static local in an instance method keeps its value per instance across calls. The
            ' separator warning therefore appears at most once per rule item, and it is checked
            ' even when the masks have just failed validation.
            Static UCExtWarned As Boolean
            If Not UCExtWarned Then
                If m_FileMasks.IndexOf(";") >= 0 OrElse m_FileMasks.IndexOf(",") >= 0 Then
                    Dim AlertMsg As String = SPI_Msg(3715)
                    AlertMsg &= SPI_Msg(3716)
                    Globals.g_WPFThemes.DisplayAlert(AlertMsg, Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                    UCExtWarned = True
                End If
            End If

        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(MyNestLevel)
        End Try

    End Sub

    ''' <summary>
    ''' Opens the folder browser over this rule's root paths and stores the chosen subfolders. For
    ''' endpoint objects the root list stays empty. On acceptance the result goes through
    ''' ProperSubDir and then through the SubDirs property, not the field. A cancelled dialog leaves
    ''' SubDirs unchanged. Exceptions are rethrown.
    ''' </summary>
    Public Sub BrowseForSubdirs()

        Dim MyNestLevel As Integer

        Try
            MyNestLevel = cSPI.MELRADEXEnter(ModuleName & ".BrowseForSubdirsNew", MELRADEXBase.ETERDetailedTrace)

            Dim RootList As New List(Of RootPathItem)
            If Not Me.IsSyncEndpointObject Then

                Dim rootpath As RootPathItem

                For Each rulepath In m_RulePaths

                    ' Rule paths with the SkipAll action are left out of the browser's roots.
                    If rulepath.Action = SureSyncEnums.SyncActions.SkipAll Then
                        'Skipped root paths don't count for UC rules.
                    Else
                        rootpath = rulepath.RootPath
                        RootList.Add(rootpath)
                    End If

                Next


            End If

            Dim SelDirs As String

            SelDirs = m_SubDirs

            Dim newBFF As New BrowseFolderForm
            newBFF.Owner = Application.Current.MainWindow
            If newBFF.GetSubFolders(SelDirs, RootList, Nothing, DoSubs) Then
                SubDirs = cSyncCommon.ProperSubDir(SelDirs)
            End If

        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(MyNestLevel)
        End Try

    End Sub


    ''' <summary>
    ''' Shows the folder browser for the given root paths and agents. The ByRef SubFolderList is
    ''' handed straight to the dialog. Returns True only when the dialog returns True; it returns
    ''' False on cancel, and also when an exception occurs, because the exception is reported and
    ''' swallowed.
    ''' </summary>
    Public Function GetSubFolders(ByRef SubFolderList As String, ByVal Paths() As SyncSQLDBLib.RootPath, ByVal Agents() As Integer, ByVal ProcSubfolders As Boolean) As Boolean

        Dim GetSubFoldersRet As Boolean = False
        Dim MyNestLevel As Integer

        Try
            MyNestLevel = cSPI.MELRADEXEnter(ModuleName & ".GetSubFolders", MELRADEXBase.ETERDetailedTrace)

            Dim NewBrowseFolders As New BrowseFolderForm
            NewBrowseFolders.Owner = Application.Current.MainWindow
            If NewBrowseFolders.GetSubFolders(SubFolderList, Paths, Agents, Nothing, ProcSubfolders) = True Then
                GetSubFoldersRet = True
            End If


        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(MyNestLevel)
        End Try
        Return GetSubFoldersRet

    End Function

    ''' <summary>
    ''' ShowDialog blocks until the archive-rule editor closes, so LoadArchiveRules then rereads the
    ''' list and picks up any edits made in it. Both bound properties are then notified. Exceptions
    ''' are swallowed.
    ''' </summary>
    Public Sub UpdateArchiveRules()

        Dim MyNestLevel As Integer

        Try
            MyNestLevel = cSPI.MELRADEXEnter(ModuleName & ".UpdateArchiveRules", MELRADEXBase.ETERDetailedTrace)

            Dim newBFF As New ArchiveRuleForm
            newBFF.Owner = Application.Current.MainWindow

            newBFF.ShowDialog()

            LoadArchiveRules()

            OnPropertyChanged("ArchiveRuleSet")
            OnPropertyChanged("ArchiveRuleId")

        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(MyNestLevel)
        End Try

    End Sub

    Friend Sub RefreshRulePaths()
        ' LoadPossibleMultiWaySources reads m_RulePaths, so it runs after LoadRulePaths has
        ' reloaded them.
        LoadRulePaths()
        If m_RuleMethod = SureSyncEnums.RuleMethods.TwoWaySync Then
            LoadPossibleMultiWaySources()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds m_RulePaths from the database rows for this job and rule number, wrapping each row
    ''' with its root from the job's root set, and works out the selected source root. Exceptions
    ''' are rethrown. The notifications in Finally still fire when loading fails.
    ''' </summary>
    Private Sub LoadRulePaths()

        Dim MyNestLevel As Integer

        Try
            MyNestLevel = cSPI.MELRADEXEnter(ModuleName & ".LoadRulePaths", MELRADEXBase.ETERDetailedTrace)

            m_RulePaths.Clear()
            ' m_PossibleDests holds entries that wrap the old rule path objects, so it is emptied
            ' here too; a caller must rebuild it with LoadPossibleDests.
            m_PossibleDests.Clear()
            m_SelectedSourceRoot = Nothing

            Using oContext = Globals.cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, , False)

                Dim rulePathRows = ExecuteLinqQuery(Of List(Of RelationRulePath))(
                    Function()
                        Return LoadQueryData(oContext)
                    End Function, "RulePathRows")

                For Each rulePathRow In rulePathRows
                    Dim oRootPath As RootPathItem = m_RuleSet.ParentJob.RootSet.GetRootByRootId(rulePathRow.RootPathId)
                    Dim newRulePath As New RulePathItem(rulePathRow, ParentDesktopFolder, Me, oRootPath)
                    m_RulePaths.Add(newRulePath)
                    ' If several rows carry FolderSource, the last one read becomes
                    ' SelectedSourceRoot.
                    If newRulePath.Action = SureSyncEnums.SyncActions.FolderSource Then
                        SelectedSourceRoot = oRootPath
                        ' The root is flagged as a source path only for methods other than
                        ' TwoWaySync and MirrorCopy. AddNewRulePath later reads that flag to give
                        ' the root the FolderSource action.
                        If SelectedSourceRoot IsNot Nothing AndAlso Me.RuleMethod <> SureSyncEnums.RuleMethods.TwoWaySync AndAlso Me.RuleMethod <> SureSyncEnums.RuleMethods.MirrorCopy Then
                            SelectedSourceRoot.IsSourcePath = True
                        End If
                    End If
                Next

            End Using

            ' A one-way endpoint rule with no source row falls back to the root set's endpoint
            ' source root.
            If SelectedSourceRoot Is Nothing AndAlso IsOneWay AndAlso Me.IsSyncEndpointObject Then
                Me.SelectedSourceRoot = m_RuleSet.ParentJob.RootSet.SyncEndpointRootForSource
            End If

            If SelectedSourceRoot Is Nothing Then
                If Me.RuleMethod = SureSyncEnums.RuleMethods.TwoWaySync OrElse Me.RuleMethod = SureSyncEnums.RuleMethods.MirrorCopy Then
                    ' A multiway rule with no source selects the shared placeholder.
                    ' LoadPossibleMultiWaySources puts the same instance at the head of its list,
                    ' so the selection matches that entry by reference.
                    If m_EmptyRootForMultiWaySource Is Nothing Then
                        m_EmptyRootForMultiWaySource = New RootPathItem
                        m_EmptyRootForMultiWaySource.ObjectName = SPI_Msg(6129) '"<Empty>"
                    End If
                    Me.SelectedSourceRoot = m_EmptyRootForMultiWaySource
                End If
            End If

            If IsSureSyncObject Then
                CreateRulePaths()
            End If

            SortRootPaths()

        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            OnPropertyChanged("SelectedSourceRoot")
            OnPropertyChanged("HasChanges")
            cSPI.MELRADEXExit(MyNestLevel)
        End Try
    End Sub

    ''' <summary>
    ''' The rule path rows of this rule: those of its job with its rule number.
    ''' </summary>
    Private Function LoadQueryData(oContext As SureSyncEntities) As List(Of RelationRulePath)
        ' AsNoTracking returns rows the context does not change-track. ToList materialises them
        ' before the caller's Using disposes the context.
        Return (From rp In oContext.RelationRulePaths.AsNoTracking
                Where rp.RelationId = m_JobId AndAlso rp.RuleNumber = m_RuleNumber
                Select rp).ToList
    End Function

    ''' <summary>
    ''' Replaces m_ArchiveRules with every archive rule, in descending name order. Only the id and
    ''' name are copied into the local ArchiveRule type. If the query throws, the list stays empty
    ''' and the exception is rethrown. ArchiveRuleId is notified so the bound selection is matched
    ''' against the new list.
    ''' </summary>
    Public Sub LoadArchiveRules()
        Try
            m_ArchiveRules.Clear()

            Using oContext = Globals.cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, , False)

                Dim arRows = ExecuteLinqQuery(Of List(Of SyncSQLDBLib.ArchiveRule))(
                    Function()
                        Return (From ar In oContext.ArchiveRules Order By ar.ArchiveRuleName Descending Select ar).ToList
                    End Function, "ArchiveRulesList")

                For Each ar As SyncSQLDBLib.ArchiveRule In arRows
                    Dim NewArchRule As New ArchiveRule
                    NewArchRule.ArchiveRuleId = ar.ArchiveRuleId
                    NewArchRule.ArchiveRuleName = ar.ArchiveRuleName
                    m_ArchiveRules.Add(NewArchRule)
                Next

            End Using

            OnPropertyChanged("ArchiveRuleId")

        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the multiway source choices. The placeholder comes first, followed by the root of
    ''' each rule path marked as a destination, or of every rule path when m_AllDestinations is set.
    ''' The previous source is saved before the list is cleared and assigned back through the
    ''' SelectedSourceRoot property afterwards. Exceptions are swallowed.
    ''' </summary>
    Private Sub LoadPossibleMultiWaySources()

        Dim MyNestLevel As Integer

        Try
            MyNestLevel = cSPI.MELRADEXEnter(ModuleName & "." & MethodBase.GetCurrentMethod.Name, MELRADEXBase.ETERDetailedTrace)




            ' Clearing the list clears a combo selection bound to it, so the source is put back below.
            Dim SourceRoot As RootPathItem = m_SelectedSourceRoot
            m_PossibleMultiWaySources.Clear()
            If m_EmptyRootForMultiWaySource Is Nothing Then
                m_EmptyRootForMultiWaySource = New RootPathItem
                m_EmptyRootForMultiWaySource.ObjectName = SPI_Msg(6129) '"<Empty>"
            End If
            m_PossibleMultiWaySources.Add(m_EmptyRootForMultiWaySource)

            For Each rp As RulePathItem In m_RulePaths
                If rp.IsDestination OrElse m_AllDestinations Then
                    m_PossibleMultiWaySources.Add(rp.RootPath)
                End If
            Next

            OnPropertyChanged("PossibleMultiWaySources")
            SelectedSourceRoot = SourceRoot

        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(MyNestLevel)
        End Try

    End Sub


    ''' <summary>
    ''' Rebuilds the destination list. The first entry is a PossibleDest with no rule path, and one
    ''' entry follows per rule path. For one-way rules, paths with a source action are skipped. For
    ''' example, paths A (FolderSource), B and C give [empty, B, C] for a one-way rule and [empty,
    ''' A, B, C] otherwise.
    ''' </summary>
    Public Sub LoadPossibleDests()
        Dim myNestLevel As Integer
        Try
            myNestLevel = cSPI.MELRADEXEnter(ModuleName & ".LoadPossibleDests", MELRADEXBase.ETERDetailedTrace)
            m_PossibleDests.Clear()
            Dim EmptyPD As New PossibleDest(Me, Nothing)
            m_PossibleDests.Add(EmptyPD)
            For Each rp As RulePathItem In m_RulePaths
                If IsOneWay AndAlso (rp.Action = SureSyncEnums.SyncActions.FolderSource OrElse rp.Action = SureSyncEnums.SyncActions.SyncRuleSrc) Then
                Else
                    Dim rpd As New PossibleDest(Me, rp)
                    m_PossibleDests.Add(rpd)
                End If
            Next

        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(myNestLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a rule path for the given root, choosing its action from the root and the rule method.
    ''' It then sorts the rule paths and rebuilds the destination list so the new path appears in
    ''' it. Exceptions are rethrown.
    ''' </summary>
    Public Sub AddNewRulePath(ByVal RootPath As RootPathItem)

        Dim myNestLevel As Integer

        Try
            myNestLevel = cSPI.MELRADEXEnter(ModuleName & ".AddNewRulePath", MELRADEXBase.ETERDetailedTrace)

            Dim CopyToAction As SureSyncEnums.SyncActions = SureSyncEnums.SyncActions.SkipAll
            Dim AutoOpen As Boolean = False

            ' A root flagged as a source path always gets FolderSource, whatever the method or
            ' AllDestinations.
            If RootPath.IsSourcePath Then
                CopyToAction = SureSyncEnums.SyncActions.FolderSource
            Else
                If AllDestinations Then

                    ' Every destination action comes with AutoOpen True, while NotSet gives
                    ' SkipAll with AutoOpen False. For example, TwoWaySync with AllDestinations
                    ' set gives FolderMultiwayDest, and AutoOpen is True.
                    Select Case Me.RuleMethod

                        Case SureSyncEnums.RuleMethods.NotSet
                            CopyToAction = SureSyncEnums.SyncActions.SkipAll
                        Case SureSyncEnums.RuleMethods.TwoWaySync, SureSyncEnums.RuleMethods.MirrorCopy
                            CopyToAction = SureSyncEnums.SyncActions.FolderMultiwayDest
                            AutoOpen = True
                        Case SureSyncEnums.RuleMethods.Vault
                            CopyToAction = SureSyncEnums.SyncActions.DestVaultSync
                            AutoOpen = True
                        Case SureSyncEnums.RuleMethods.Delete
                            CopyToAction = SureSyncEnums.SyncActions.DeleteFilesDest
                            AutoOpen = True
                        Case SureSyncEnums.RuleMethods.CachedEndpoint
                            CopyToAction = SureSyncEnums.SyncActions.DestDeltaSync
                            AutoOpen = True
                        Case Else   'SurecopyCopy, UpdateCopy, MirrorCopy, CopyWhereClause
                            CopyToAction = SureSyncEnums.SyncActions.DestCopy
                            AutoOpen = True
                    End Select
                Else
                    ' Without AllDestinations, a new non-source root starts out skipped.
                    CopyToAction = SureSyncEnums.SyncActions.SkipAll
                End If
            End If

            ' CShort throws OverflowException for a rule number outside the Short range; the Catch
            ' reports it and rethrows.
            Dim rulePath As New RulePathItem(ParentDesktopFolder, Me, JobId, RootPath.RootPathId, CShort(m_RuleNumber), CopyToAction, AutoOpen, RootPath)

            m_RulePaths.Add(rulePath)

            SortRootPaths()
            LoadPossibleDests()

        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(myNestLevel)
        End Try

    End Sub

    ''' <summary>
    ''' Marks the rule path for the given root as deleted, keeps it in m_DeletedRulePaths, and
    ''' removes it from m_RulePaths. If no path matches, nothing is removed, but the destination
    ''' list is still rebuilt.
    ''' </summary>
    Public Sub DeleteRulePath(ByVal RootPath As RootPathItem)

        Dim myNestLevel As Integer

        Try
            myNestLevel = cSPI.MELRADEXEnter(ModuleName & ".DeleteRulePath", MELRADEXBase.ETERDetailedTrace)

            ' Only the first rule path with a matching root id is deleted.
            For Each rp As RulePathItem In m_RulePaths
                If rp.RootPathId = RootPath.RootPathId Then
                    rp.DeleteItem()
                    m_DeletedRulePaths.Add(rp)
                    Exit For
                End If
            Next

            ' Removal happens in a second loop because removing from m_RulePaths inside the first
            ' loop would change the collection its For Each is enumerating.
            For Each drp As RulePathItem In m_DeletedRulePaths
                If drp.RootPathId = RootPath.RootPathId Then
                    m_RulePaths.Remove(drp)
                End If
            Next

            LoadPossibleDests()

        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(myNestLevel)
        End Try

    End Sub

    ''' <summary>
    ''' Reassigns each rule path's action and destination flag to suit NewMethod. Returns True once
    ''' the reassignment finishes, including the endpoint branches that leave via Exit Select.
    ''' Returns False for SQL protection objects, and when an exception is caught and swallowed.
    ''' ValidateRuleMethod stops on False.
    ''' </summary>
    Private Function ResetSourceAndDests(ByVal OldMethod As SureSyncEnums.RuleMethods, ByVal NewMethod As SureSyncEnums.RuleMethods) As Boolean
        Dim blanket_actions_ok As Boolean
        Dim NewSourceRootPathId As System.Guid

        ResetSourceAndDests = False

        Try
            cSPI.MELRADEXEnter(ModuleName & "." & MethodBase.GetCurrentMethod.Name, MELRADEXBase.ETERDetailedTrace)

            If IsSqlProtectionObject Then
                Exit Function
            End If

            ' The source is the first path carrying SyncRuleSrc or FolderSource. If there is none,
            ' the id stays Guid.Empty, which matches no path below unless a root id is itself
            ' empty.
            For Each rp As RulePathItem In m_RulePaths
                If rp.Action = SureSyncEnums.SyncActions.SyncRuleSrc OrElse rp.Action = SureSyncEnums.SyncActions.FolderSource Then
                    NewSourceRootPathId = rp.RootPathId
                    Exit For
                End If
            Next

            'Are we changing method in a way where all-destinations is specified? 
            Select Case OldMethod
                ' After a blanket-action method, every path is eligible and the old source is
                ' dropped. For example, Vault to TwoWaySync turns each path into
                ' FolderMultiwayDest with IsDestination True.
                Case SureSyncEnums.RuleMethods.TwoWaySync, SureSyncEnums.RuleMethods.MirrorCopy,
                    SureSyncEnums.RuleMethods.Vault, SureSyncEnums.RuleMethods.Delete, SureSyncEnums.RuleMethods.CachedEndpoint
                    blanket_actions_ok = True
                    NewSourceRootPathId = Guid.Empty
            End Select

            Select Case NewMethod
                Case SureSyncEnums.RuleMethods.TwoWaySync, SureSyncEnums.RuleMethods.MirrorCopy

                    ' SaveHistory is set True only in this multiway branch; every other branch
                    ' sets it False.
                    SaveHistory = True

                    ' For endpoint objects every path is skipped and the source cleared. Exit
                    ' Select skips the loop below but still reaches the True result.
                    If Me.IsSyncEndpointObject Then
                        For Each rp As RulePathItem In m_RulePaths
                            rp.Action = SureSyncEnums.SyncActions.SkipAll
                        Next
                        SelectedSourceRoot = Nothing
                        Exit Select
                    End If

                    For Each rp As RulePathItem In m_RulePaths
                        ' A skipped path stays skipped unless the old method was a blanket one or
                        ' m_AllDestinations is set. Every other path becomes FolderMultiwayDest,
                        ' or FolderSource for the source id, and is flagged as a destination; this
                        ' includes the source.
                        If Not (blanket_actions_ok) AndAlso (rp.Action = SureSyncEnums.SyncActions.SkipAll) AndAlso Not m_AllDestinations Then
                        Else
                            If rp.RootPathId = NewSourceRootPathId Then
                                rp.Action = SureSyncEnums.SyncActions.FolderSource
                            Else
                                rp.Action = SureSyncEnums.SyncActions.FolderMultiwayDest
                            End If
                            rp.IsDestination = True
                        End If
                    Next

                Case SureSyncEnums.RuleMethods.Vault, SureSyncEnums.RuleMethods.CachedEndpoint

                    SaveHistory = False

                    If Me.IsSyncEndpointObject Then     'ID=4787
                        For Each rp As RulePathItem In m_RulePaths
                            rp.Action = SureSyncEnums.SyncActions.SkipAll
                        Next
                        SelectedSourceRoot = Nothing
                        Exit Select
                    End If

                    ' With the source dropped, every eligible path becomes a vault or delta
                    ' destination.
                    NewSourceRootPathId = System.Guid.Empty

                    For Each rp As RulePathItem In m_RulePaths
                        If Not (blanket_actions_ok) AndAlso (rp.Action = SureSyncEnums.SyncActions.SkipAll) AndAlso Not m_AllDestinations Then
                        Else
                            If NewMethod = SureSyncEnums.RuleMethods.Vault Then
                                rp.Action = SureSyncEnums.SyncActions.DestVaultSync
                            Else
                                rp.Action = SureSyncEnums.SyncActions.DestDeltaSync
                            End If
                            rp.IsDestination = True
                        End If
                    Next

                Case SureSyncEnums.RuleMethods.Delete

                    SaveHistory = False

                    If Me.IsSyncEndpointObject Then     'ID=4828
                        For Each rp As RulePathItem In m_RulePaths
                            rp.Action = SureSyncEnums.SyncActions.SkipAll
                        Next
                        SelectedSourceRoot = Nothing
                        Exit Select
                    End If

                    NewSourceRootPathId = Guid.Empty

                    ' Delete ignores both the skip state and AllDestinations, so every path
                    ' becomes a delete destination.
                    For Each rp As RulePathItem In m_RulePaths
                        rp.Action = SureSyncEnums.SyncActions.DeleteFilesDest
                        rp.IsDestination = True
                    Next

                Case Else

                    SaveHistory = False

                    ' For one-way methods, the source path becomes FolderSource and is not a
                    ' destination. For example, going from TwoWaySync to a copy method without
                    ' AllDestinations clears the source id, so the former FolderSource path
                    ' becomes SkipAll and the other paths keep their actions.
                    For Each rp As RulePathItem In m_RulePaths
                        If rp.RootPathId = NewSourceRootPathId Then
                            rp.Action = SureSyncEnums.SyncActions.FolderSource
                            rp.IsDestination = False
                        Else
                            If m_AllDestinations Then
                                rp.Action = SureSyncEnums.SyncActions.DestCopy
                                rp.IsDestination = True
                            Else
                                If rp.Action = SureSyncEnums.SyncActions.FolderSource Then
                                    rp.Action = SureSyncEnums.SyncActions.SkipAll
                                End If
                            End If
                        End If
                    Next
            End Select

            ResetSourceAndDests = True

        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
        End Try

    End Function

    ''' <summary>
    ''' Clears the destination flag on every rule path, then sets the AllDestinations property to
    ''' False. Exceptions are reported and swallowed.
    ''' </summary>
    Public Sub ClearAllDestinations()

        Try
            For Each rp As RulePathItem In m_RulePaths
                rp.IsDestination = False
            Next
            AllDestinations = False
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
        End Try

    End Sub

End Class
End Namespace
