' Builds and maintains the RelationRule row behind a desktop rule item, and keeps the rule's path
' rows and property tabs in step with its settings. A rule row is either created with defaults
' that depend on the product category, restore mode and SQL-protection state, or copied from
' another row with a new rule number and the current job id. CreateRulePaths adds a RulePathItem
' for each job root that lacks one. ValidateProperty reacts to a single property change by
' adjusting dependent values and path actions, ValidateInput checks one tab or, with
' UIPropertyTabs.None, all of them, and SetUIProperties rebuilds the list of tabs the item shows.
Imports System.Collections.ObjectModel
Imports System.Reflection
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports LandaRia
Imports LandaRia.MELRADEXBase
Imports SPIStdBaseWLib.SPIBaseW
Imports ElvaVo.SureSyncEnums
Imports WelreRix
Imports SyncSQLDBLib
Imports SyncCommonLib.SyncSessionObject
Imports SyncObjSecurityLib.Utility
Imports ZendaTec
Imports ZendaTec.FileIOShared
Imports QuaroTo
Imports QuaroTo.SPIServers
Imports SPIComServiceSetLib
Imports SPIComServiceSetLib.MELRADEXComServiceSet
Imports ValriRiaLib.SPIOS
Imports Telerik.Windows.Controls.RibbonView
Imports Telerik.Windows.Controls

Namespace SyncDesktop
Partial Public Class DesktopRuleItem
    Inherits TreeObjectItem

#Region "Module New Routines"

    ''' <summary>
    ''' Replaces m_RelationRulesRow with a fresh row of defaults and marks it new through
    ''' m_IsNewRow. Any exception is reported and rethrown, so whenever the function returns, it
    ''' returns True.
    ''' </summary>
    Private Function CreateNewRule(RuleNumber As Integer, IsRestore As Boolean) As Boolean
        Dim RetVal As Boolean = False
        Dim MELRADEXTrace As Integer
        Try
            MELRADEXTrace = cSPI.MELRADEXEnter(ModuleName & ".CreateNewRule", EnterExitTraceLevels.Normal)
            m_RelationRulesRow = New RelationRule
            With m_RelationRulesRow
                .ArchiveRuleId = Guid.Empty
                .DateHigh = DBDateZero
                .DateLow = DBDateZero
                .DateRelative = False
                .DeleteFileSize = 0
                ' SQL protection objects start without subdirectory recursion; all other rules
                ' recurse.
                If Me.IsSqlProtectionObject Then
                    .DoSubs = False
                Else
                    .DoSubs = True
                End If
                .ExcludeAttr = 0
                .FileMask = "*.*"
                .FilterFileSize = 0
                ' The flag bits below are OR-ed onto this base value, so the backup-category bits
                ' are added on top of it and never replace it.
                .Flags = 12681220
                If cSPI.ProductCategory = ProductCategories.cBACKUP Then
                    .Flags = .Flags Or 8 Or 4096 Or 8192
                End If
                ' These two bits are set for every product category, after the backup-only bits.
                .Flags = .Flags Or 16384 Or 32768
                .Flags2 = 327680
                .IncludeAttr = 135
                .ExcludeAttr = 0
                .ForceAttrOn = 32
                .ForceAttrOff = 0
                .FolderIncludeAttr = 150
                .FolderExcludeAttr = 0
                .FolderForceAttrOn = 0
                .FolderForceAttrOff = 0
                .AlterDate = Date.UtcNow
                .AlterUser = UserAndMachineNames
                ' Method is chosen in priority order: restore first, then the backup product
                ' category, then SQL protection (1), and otherwise 0. A restore rule in the backup
                ' category therefore still gets 12.
                If IsRestore Then
                    .Method = 12
                ElseIf cSPI.ProductCategory = ProductCategories.cBACKUP Then
                    .Method = 14
                Else
                    If Me.IsSqlProtectionObject Then
                        .Method = 1
                    Else
                        .Method = 0
                    End If
                End If
                .NewShareName = ""
                .MigratedUserPassword = ""
                .NewUserName = ""
                .NewGroupName = ""
                .PriorityAdjust = 0
                ' Binds the new row to the owning job.
                .RelationId = JobId
                .RestoreDate = DBDateZero
                .RetryBusyCount = 0
                .RetryBusyWait = 30
                ' The caller supplies the rule number; it is not derived from existing rules.
                .RuleNumber = RuleNumber
                .SaveHistory = False
                .SubDir = "\"
            End With
            m_IsNewRow = True
            RetVal = True
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(MELRADEXTrace)
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Copies every rule setting from InRulesRow into a new row, except for three values that are
    ''' assigned fresh: the owning job (m_JobId), the rule number passed in, and the alteration
    ''' stamp. Unlike CreateNewRule, it leaves m_IsNewRow unchanged.
    ''' </summary>
    Public Sub CloneRuleRow(InRulesRow As RelationRule, RuleNumber As Integer, IsRestore As Boolean)
        Dim MELRADEXTrace As Integer
        Try
            MELRADEXTrace = cSPI.MELRADEXEnter(ModuleName & ".CloneRuleRow", EnterExitTraceLevels.Normal)
            m_RelationRulesRow = New RelationRule
            With m_RelationRulesRow
                .ArchiveRuleId = InRulesRow.ArchiveRuleId
                .DateHigh = InRulesRow.DateHigh
                .DateLow = InRulesRow.DateLow
                .DateRelative = InRulesRow.DateRelative
                .DeleteFileSize = InRulesRow.DeleteFileSize
                .DoSubs = InRulesRow.DoSubs
                .ExcludeAttr = InRulesRow.ExcludeAttr
                .FileMask = InRulesRow.FileMask
                .FilterFileSize = InRulesRow.FilterFileSize
                .Flags = InRulesRow.Flags
                .Flags2 = InRulesRow.Flags2
                .FolderExcludeAttr = InRulesRow.FolderExcludeAttr
                .FolderForceAttrOff = InRulesRow.FolderForceAttrOff
                .FolderForceAttrOn = InRulesRow.FolderForceAttrOn
                .FolderIncludeAttr = InRulesRow.FolderIncludeAttr
                .ForceAttrOff = InRulesRow.ForceAttrOff
                .ForceAttrOn = InRulesRow.ForceAttrOn
                .IncludeAttr = InRulesRow.IncludeAttr
                ' The audit stamp records the clone time and the current user, not the source
                ' row's values.
                .AlterDate = Date.UtcNow
                .AlterUser = UserAndMachineNames
                .Method = InRulesRow.Method
                .NewShareName = ""
                .MigratedUserPassword = InRulesRow.MigratedUserPassword
                .NewGroupName = InRulesRow.NewGroupName
                .NewShareName = InRulesRow.NewShareName
                .NewUserName = InRulesRow.NewUserName
                .PriorityAdjust = InRulesRow.PriorityAdjust
                ' The clone belongs to this item's job even when InRulesRow came from another job.
                .RelationId = m_JobId
                .RestoreDate = InRulesRow.RestoreDate
                .RetryBusyCount = InRulesRow.RetryBusyCount
                .RetryBusyWait = InRulesRow.RetryBusyWait
                .RuleNumber = RuleNumber
                .SaveHistory = InRulesRow.SaveHistory
                .SubDir = InRulesRow.SubDir
            End With
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(MELRADEXTrace)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Makes sure each root path of the parent job has a rule path, skipping roots that already
    ''' have one. Restore jobs also cover their restore destination roots.
    ''' </summary>
    Friend Sub CreateRulePaths()
        Dim MELRADEXTrace As Integer
        Try
            MELRADEXTrace = cSPI.MELRADEXEnter(ModuleName & ".CreateRulePaths", EnterExitTraceLevels.Normal)
            For Each v As RootPathItem In ParentJobItem.RootSet.RootPaths
                ' Select True followed by FirstOrDefault gives False when no rule path uses this
                ' root id, because False is the default Boolean. Only then is a path added.
                If Not (From c As RulePathItem In m_RulePaths Where c.RootPathId = v.RootPathId Select True).FirstOrDefault Then
                    AddNewRulePath(v)
                End If
            Next
            If ParentJobItem.IsRestore Then 'Restore can also have dest rootpaths
                For Each v As RootPathItem In ParentJobItem.RootSet.RestoreDestPaths
                    If Not (From c As RulePathItem In m_RulePaths Where c.RootPathId = v.RootPathId Select True).FirstOrDefault Then
                        AddNewRulePath(v)
                    End If
                Next
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(MELRADEXTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Applies the side effects of a single property change. Exceptions are reported and not
    ''' rethrown, so a failure here does not abort the property change that triggered it.
    ''' </summary>
    Protected Overrides Sub ValidateProperty(PropName As String)
        Try
            ' While updates are being cancelled, no dependent values are adjusted.
            If CancelingUpdates Then Exit Sub
            Select Case PropName
                Case "RuleMethod"
                    ValidateRuleMethod(False)
                Case "SubDirs"
                    ValidateSubDirs()
                Case "FileMasks"
                    ValidateFileMasks()
                Case "NoDateFilters"
                    ' Switching date filters off clears both bounds to DBDateZero, which
                    ' ValidateInput treats as unset.
                    If m_NoDateFilters Then
                        DateHigh = DBDateZero
                        DateLow = DBDateZero
                    End If

                Case "DeleteDestFile"
                    ' DeleteFileSize tracks the DeleteDestFile switch: 1024 when on, 0 when off.
                    If m_DeleteDestFile Then
                        DeleteFileSize = 1024
                    Else
                        DeleteFileSize = 0
                    End If

                Case "RetryBusyWait"
                    ' Enforces a 30-second minimum. The backing field is written directly, so the
                    ' RetryBusyWait property setter does not run again for this correction.
                    If RetryBusyWait.TotalSeconds() < 30 Then
                        m_RetryBusyWait = DBDateZero.AddSeconds(30).TimeOfDay
                    End If
                ' With all three copy options on, KeepOrigSecurity is turned off. With some but
                ' not all on, nothing changes. With none on, both file and folder security copying
                ' are switched off.
                Case "CopyAuditing", "CopyPermissions", "CopyOwnership"
                    If CopyAuditing AndAlso
                            CopyPermissions AndAlso
                            CopyOwnership Then
                        KeepOrigSecurity = False
                    ElseIf CopyAuditing OrElse
                            CopyPermissions OrElse
                            CopyOwnership Then
                    Else
                        CopyFileSecurity = False
                        CopyFolderSecurity = False
                    End If
                Case "SelectedSourceRoot"
                    ' When the source root is cleared, each former source row (cEXCLUDEDIR)
                    ' becomes a plain directory row for methods 2 and 3, and a possible backup row
                    ' for every other method.
                    If SelectedSourceRoot Is Nothing Then
                        For Each fn As RulePathItem In m_RulePaths
                            If fn.Action = SyncActions.cEXCLUDEDIR Then
                                If RuleMethod = 2 OrElse
                                        RuleMethod = 3 Then
                                    fn.Action = SyncActions.cDIRECTORY
                                Else
                                    fn.Action = SyncActions.cPossibleBackup
                                End If
                            End If
                        Next
                    Else
                        'See if the rulepath exists, this can happen during deserialization, if so, don't add another one
                        If (From fn As RulePathItem In m_RulePaths Where fn.RootPathId = SelectedSourceRoot.RootPathId).FirstOrDefault Is Nothing Then
                            'Create 1 RulePathItem for the new selected source
                            If SelectedSourceRoot.RootPathId <> Guid.Empty Then
                                Dim NewRulePath As New RulePathItem(ParentDesktopFolder, DirectCast(Me, TreeObjectItem),
                                                               JobId, SelectedSourceRoot.RootPathId,
                                                               m_RuleNumber, SyncActions.cEXCLUDEDIR, False, SelectedSourceRoot)
                                m_RulePaths.Add(NewRulePath)
                            End If
                        End If
                        For Each rp As RulePathItem In m_RulePaths
                            ' For sync endpoints the single source row is moved to the new root.
                            ' If the new root id is empty, it is demoted to cPossibleBackup
                            ' instead, and an existing cPossibleBackup row is promoted to be the
                            ' source.
                            If IsSyncEndpointObject Then
                                If rp.Action = SyncActions.cEXCLUDEDIR Then  'This is the current source rootpath condition
                                    If SelectedSourceRoot.RootPathId = Guid.Empty Then 'Prior root deleted
                                        rp.Action = SyncActions.cPossibleBackup
                                    Else
                                        rp.RootPathId = SelectedSourceRoot.RootPathId
                                    End If
                                ElseIf rp.Action = SyncActions.cPossibleBackup Then 'Change to this one since it is the new action row
                                    rp.Action = SyncActions.cEXCLUDEDIR
                                    rp.RootPathId = SelectedSourceRoot.RootPathId
                                End If
                            Else
                                ' For other objects, a source row on a different root becomes an
                                ' included destination. The row whose root matches the selection
                                ' becomes the source, and it is also marked as a destination for
                                ' methods 2 and 3.
                                If rp.Action = SyncActions.cEXCLUDEDIR AndAlso
                                        rp.RootPathId <> SelectedSourceRoot.RootPathId Then 'What the old source paths were
                                    rp.Action = SyncActions.cDIRECTORY 'Was a source/dest rootpath, needs to change this at a minimum to include.. 
                                    rp.IsDestination = True
                                ElseIf rp.RootPathId = SelectedSourceRoot.RootPathId Then
                                    rp.Action = SyncActions.cEXCLUDEDIR
                                    If RuleMethod = 2 OrElse
                                                        RuleMethod = 3 Then
                                        rp.IsDestination = True
                                    Else
                                        rp.IsDestination = False
                                    End If
                                End If
                            End If
                        Next
                    End If
                    ' Both branches end here, so the path order and the destination choices are
                    ' refreshed after any change of source.
                    SortRootPaths()
                    LoadPossibleDests() 'Reset the destination folder collection
                Case "RuleNumber" 'Have to set all of the rulenumbers
                    ' Keeps each rule path's rule number equal to the rule's own number.
                    For Each rp As RulePathItem In m_RulePaths
                        rp.RuleNumber = m_RuleNumber
                    Next
                Case "UseVSS" ' If shadow copy copyopen set is driven by rule 
                    ' UseVSS and CopyOpen are coupled: enabling VSS forces CopyOpen on, turning
                    ' VSS off clears ForceVSS, and turning CopyOpen off disables VSS.
                    If m_UseVSS Then
                        CopyOpen = True
                    Else
                        ForceVSS = False
                    End If
                Case "CopyOpen"
                    If Not m_CopyOpen Then
                        UseVSS = False
                    End If

            End Select
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Validates the settings of one property tab, or of every tab when UITabType is None. Some
    ''' checks record property errors, and others show an alert and return early, which skips the
    ''' remaining checks.
    ''' </summary>
    Public Overrides Sub ValidateInput(UITabType As UIPropertyTabs)
        Dim MELRADEXTrace As Integer
        Try
            MELRADEXTrace = cSPI.MELRADEXEnter(ModuleName & ".ValidateInput", EnterExitTraceLevels.Normal)
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"UITabType={UITabType}", True, True)
            If UITabType = UIPropertyTabs.None OrElse
                UITabType = UIPropertyTabs.RuleGeneral Then
                ' Clears the previous RuleMethod error before validating again. In wizard mode the
                ' only check is that a method other than 0 has been picked.
                UpdatePropertyError("RuleMethod", "")
                If m_AsWizard Then
                    If m_RuleMethod = 0 Then UpdatePropertyError("RuleMethod", SPI_Msg(6344))
                Else
                    ' The full validation flag is passed only when all tabs are being checked.
                    ValidateRuleMethod(UITabType = UIPropertyTabs.None)
                End If
            End If

            If UITabType = UIPropertyTabs.None OrElse
                UITabType = UIPropertyTabs.RuleDates Then
                'Do not display an error both dates must be set they adjust automatically
                If m_DateLow > m_DateHigh AndAlso m_DateLow <> DBDateZero AndAlso m_DateHigh <> DBDateZero Then
                    Dim Tmp As Date = m_DateLow
                    m_DateLow = m_DateHigh
                    m_DateHigh = Tmp
                End If
            End If

            ' The source root is required only when the RuleSource tab itself is validated, not
            ' during a full validation.
            If UITabType = UIPropertyTabs.RuleSource Then
                'SelectedSourceRoot
                UpdatePropertyError("SelectedSourceRoot", "")
                If SelectedSourceRoot Is Nothing Then
                    UpdatePropertyError("SelectedSourceRoot", SPI_Msg(6345))
                End If
            End If

            If UITabType = UIPropertyTabs.None Then
                If m_IncludeAttrs = 0 Then
                    UpdatePropertyError(SPI_Msg(1797), SPI_Msg(1433))   'File attr/Must include at least one file attribute to backup
                ElseIf m_ExludeAttrs = 134 Then
                    UpdatePropertyError(SPI_Msg(1797), SPI_Msg(5325))   'File attr/You have excluded every type of file that can be backed up. Include some type of file.
                Else
                    UpdatePropertyError(SPI_Msg(1797), "")
                End If

                ''''''''''''' Open files warning
                If m_UseVSS AndAlso
                        ((m_ExludeAttrs And 2) = 0 OrElse (m_ExludeAttrs And 4) = 0) Then
                    g_WPFThemes.DisplayAlert(SPI_Msg(6346), Nothing, Nothing,
                                     WindowStartupLocation.CenterOwner, Nothing, 400)
                End If
                '''''''''''''''''' Source and destination validation
                Select Case m_RuleMethod
                    Case 1, 4, 5, 6, 9, 11, 12, 13, 14, 15
                        'One path in the rulepath entries must be excludedir
                        Dim ExcRootId As Guid = Guid.Empty
                        ' The first rule path marked cReference or cEXCLUDEDIR gives the root that
                        ' the archive checks below compare against.
                        For Each RP As RulePathItem In m_RulePaths
                            If RP.Action = SyncActions.cReference OrElse
                            RP.Action = SyncActions.cEXCLUDEDIR Then
                                ExcRootId = RP.RootPathId
                                Exit For
                            End If
                        Next
                        ' Sync endpoints may have no such path; for them the archive loop runs
                        ' with an empty id.
                        If ExcRootId = Guid.Empty AndAlso Not IsSyncEndpointObject Then
                            g_WPFThemes.DisplayAlert(SPI_Msg(1416), Nothing, Nothing,
                                     WindowStartupLocation.CenterOwner, Nothing, 400)
                            Exit Sub
                        Else
                            ' In a restore job the excluded root must be the archive path, and any
                            ' other archive path raises alert 5327. Outside restore, using an
                            ' archive path as that root raises alert 5326.
                            For Each RP As RootPathItem In ParentJobItem.RootSet.RootPaths
                                If RP.IsArchivePath Then
                                    If RP.RootPathId = ExcRootId Then
                                        If ParentJobItem.IsRestore Then
                                            Continue For
                                        Else
                                            g_WPFThemes.DisplayAlert(SPI_Msg(5326), Nothing, Nothing,
                                     WindowStartupLocation.CenterOwner, Nothing, 400)
                                            Exit Sub
                                        End If
                                    Else
                                        If ParentJobItem.IsRestore Then
                                            g_WPFThemes.DisplayAlert(SPI_Msg(5327), Nothing, Nothing,
                                     WindowStartupLocation.CenterOwner, Nothing, 400)
                                            Exit Sub
                                        End If
                                    End If
                                End If
                            Next
                        End If
                        ' For methods 14 and 15 with permission copying, each destination root is
                        ' resolved on the local server. Any resolve error, or a nonzero LastError,
                        ' shows an alert and stops validation.
                        If (m_RuleMethod = 14 Or
                    m_RuleMethod = 15) AndAlso
                    m_CopyPermissions Then
                            Dim HasError As Boolean = False

                            Dim UNCTest As MELRADEXPathInfo = Nothing
                            'Destination can be a local or UNC path, source can be mapped drive if local goes to UNC
                            For Each RootPathRow As RulePathItem In m_RulePaths
                                If RootPathRow.IsDestination Then
                                    Dim ServerLocal As MELRADEXServerItem = ServerSet.LocalServer
                                    If ServerLocal IsNot Nothing Then
                                        Dim LocalService As ComServiceItem = ServiceSet.LocalServiceItem
                                        Dim SPIMsg As MELRADEXException = Nothing
                                        ' The connection attempt may fill SPIMsg; the result is
                                        ' used only when the service reports FileIOConnected.
                                        If LocalService IsNot Nothing Then LocalService.FileIOConnectToService(SPIMsg)
                                        If LocalService IsNot Nothing AndAlso LocalService.FileIOConnected Then
                                            Dim RootItem As RootPathItem = ParentJobItem.RootSet.GetRootByRootId(RootPathRow.RootPathId)
                                            UNCTest = LocalService.GetFilePathInfo(RootItem.Path, False, True, False, 0, ServerLocal.NetType, ServerLocal.ServerName,
                                                       ServerLocal.PrivilegesNeeded, ServerLocal.AgentReg1, ServerLocal.AgentReg2, SPIMsg)
                                            If SPIMsg IsNot Nothing Then
                                                g_WPFThemes.DisplayAlert(SPI_Msg(6347) & MELRADEXException.MELRADEX_ExceptionMessage(SPIMsg), Nothing, Nothing,
                                                                         WindowStartupLocation.CenterOwner, Nothing, 400)
                                                Exit Sub
                                            ElseIf UNCTest.LastError Then
                                                g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(6348), UNCTest.LastError), Nothing, Nothing,
                                                                         WindowStartupLocation.CenterOwner, Nothing, 400)
                                                Exit Sub
                                            End If
                                        End If
                                        ' A destination whose resolved path is UNC with a
                                        ' directory of "\" ends the scan and triggers alert 6349
                                        ' after the loop.
                                        If UNCTest IsNot Nothing AndAlso UNCTest.IsUNC AndAlso
                                        StrComp(UNCTest.Directory, "\", CompareMethod.Binary) = 0 Then
                                            HasError = 1
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                            If HasError Then
                                g_WPFThemes.DisplayAlert(SPI_Msg(6349), Nothing, Nothing,
                                                         WindowStartupLocation.CenterOwner, Nothing, 400)

                            End If
                        End If
                End Select
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(MELRADEXTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds UIPropertyControls from scratch on each call, so the list always reflects the
    ''' current wizard, endpoint, SQL-protection and restore state. Errors are reported and not
    ''' rethrown.
    ''' </summary>
    Private Sub SetUIProperties()
        Dim MELRADEXTrace As Integer
        Try
            MELRADEXTrace = cSPI.MELRADEXEnter(ModuleName & "." & MethodInfo.GetCurrentMethod.Name, EnterExitTraceLevels.Normal)
            UIPropertyControls.Clear()
            UIPropertyControls.Add(UIPropertyTabs.RuleGeneral)
            ' The roots tab is hidden for sync endpoints, SQL protection objects and wizard mode.
            If Not (IsSyncEndpointObject OrElse
                    IsSqlProtectionObject) AndAlso
                    Not m_AsWizard Then
                UIPropertyControls.Add(UIPropertyTabs.RuleRoots)
            End If
            ' The source tab appears in wizard mode or for sync endpoints, and never in a restore
            ' job.
            If AsWizard OrElse IsSyncEndpointObject Then
                If Not ParentJobItem.IsRestore Then
                    UIPropertyControls.Add(UIPropertyTabs.RuleSource)
                End If
            End If
            UIPropertyControls.Add(UIPropertyTabs.RuleFileMasks)
            If Not m_AsWizard Then
                UIPropertyControls.Add(UIPropertyTabs.RuleDates)
                UIPropertyControls.Add(UIPropertyTabs.RuleAttributes)
                UIPropertyControls.Add(UIPropertyTabs.RuleFolderAttributes)
                UIPropertyControls.Add(UIPropertyTabs.RuleOptions)
                ' Jobs with archive paths get the archive tab, or the restore options tab in a
                ' restore job. Jobs without archive paths get the copy security tab instead.
                If ParentJobItem.RootSet.HasArchivePaths Then
                    If Not ParentJobItem.IsRestore Then
                        UIPropertyControls.Add(UIPropertyTabs.RuleArchive)
                    Else
                        UIPropertyControls.Add(UIPropertyTabs.RuleRestoreOptions)
                    End If
                Else
                    UIPropertyControls.Add(UIPropertyTabs.RuleCopySecurity)
                End If
                UIPropertyControls.Add(UIPropertyTabs.RuleOpenFiles)
            Else
                ' The wizard shows only the archive-related tab, and only when the job has archive
                ' paths.
                If ParentJobItem.RootSet.HasArchivePaths Then
                    If Not ParentJobItem.IsRestore Then
                        UIPropertyControls.Add(UIPropertyTabs.RuleArchive)
                    Else
                        UIPropertyControls.Add(UIPropertyTabs.RuleRestoreOptions)
                    End If
                End If
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            cSPI.MELRADEXExit(MELRADEXTrace)
        End Try
    End Sub

End Class
End Namespace
