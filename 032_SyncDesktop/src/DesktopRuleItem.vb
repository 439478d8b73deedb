' Represents one rule of a job as a tree item, with backing fields for its filter, attribute,
' copy, security, history and archive settings that the UI binds to. Three constructors build it:
' a new rule through CreateNewRule, a wrapper around an existing RelationRule row, or a copy of an
' input row through CloneRuleRow. Each then calls SetOriginalValues, SetUIProperties and
' LoadArchiveRules, and it creates or loads rule paths in between. The properties expose the
' shared collections, build the rule name on demand, derive one-way status from the method code
' and fold the paths' change state into HasChanges.
Imports System.Collections.ObjectModel

Imports ElvaVo.MELRADEXEnums
Imports SyncSQLDBLib
Imports ElvaVo.SureSyncEnums
Imports SyncDesktop
Imports System.Collections.Generic
Imports System.Reflection
Imports System.ServiceProcess
Imports GalbeTec
Imports LandaRia.MELRADEXBase
Imports Telerik.Windows.Controls.GridViewDataControl
Imports SyncCommonLib

Namespace SyncDesktop
Partial Public Class DesktopRuleItem
	Inherits TreeObjectItem


#Region "Properties"

    ''' <Summary>
    ''' Name used in trace and log messages
    ''' </Summary>
    Dim ModuleName As String = "DesktopRuleItem"

    Private m_IsNewRow As Boolean

    ''' <Summary>
    ''' Pointer to Rules table record (Created when New, loaded when Using)
    ''' </Summary>
    Dim m_RelationRulesRow As RelationRule = Nothing

    ''' <summary>
    ''' Set from the constructor argument and passed to MethodName when RuleName is built, so it
    ''' changes the method text in the name.
    ''' </summary>
    Private m_HasArchivePaths As Boolean = False
    ''' <summary>
    ''' Backing value for RuleNumber; its setter also clears the cached m_RuleName.
    ''' </summary>
    Private m_RuleNumber As Integer
    ''' <summary>
    ''' Comes from RelationId for a new rule, from row.RelationId for an existing row, or from the
    ''' JobId argument for a clone.
    ''' </summary>
    Private m_JobId As Integer
    Private m_RuleTypes As ObservableCollection(Of DesktopRuleItem.RuleType) = New ObservableCollection(Of DesktopRuleItem.RuleType)
    ''' <summary>
    ''' Numeric method code. IsOneWay treats 2, 3, 7, 8 and 10 as not one-way, and RuleName casts
    ''' the code to RuleMethods to get its text.
    ''' </summary>
    Private m_RuleMethod As Integer = 0
    Private m_SelectedRuleType As DesktopRuleItem.RuleType = Nothing

#Region "Rule Filters"

    Private m_DoSubs As Boolean = False
    ''' <summary>
    ''' m_SubDirs and m_FileMasks are joined with nothing between them at the end of RuleName, so
    ''' when both are empty the name ends in ", ".
    ''' </summary>
    Private m_SubDirs As String = ""
    Private m_FileMasks As String = ""
    ''' <summary>
    ''' Both absolute date bounds default to DBDateZero, and the relative times default to its time
    ''' of day.
    ''' </summary>
    Private m_DateHigh As DateTime = DBDateZero
    Private m_DateLow As DateTime = DBDateZero
    Private m_DateRelative As Boolean = False
    Private m_NoDateFilters As Boolean = False
    Private m_FilterByDate As Boolean = False
    Private m_RelativeFromDays As Integer = 0
    Private m_RelativeToDays As Integer = 0
    Private m_RelativeFromTime As TimeSpan = DBDateZero.TimeOfDay
    Private m_RelativeToTime As TimeSpan = DBDateZero.TimeOfDay

#End Region

    ''' <summary>
    ''' Empty until the Attributes getter first reads it, which fills it; m_FolderAttributes is
    ''' filled the same way by FolderAttributes.
    ''' </summary>
    Private m_Attributes As ObservableCollection(Of RuleAttribute) = New ObservableCollection(Of RuleAttribute)
    Private m_FolderAttributes As ObservableCollection(Of RuleAttribute) = New ObservableCollection(Of RuleAttribute)
    Private m_ForceAttrOnlyIfCopied As Boolean = False
    Private m_UseFolderAttributes As Boolean
    Private m_AllowMoveFolders As Boolean = True
    Private m_ClearSourceArchive As Boolean = False
    Private m_CopyIdxAttr As Boolean = False
    Private m_IncludeAttrs As Integer = 0
    Private m_ExludeAttrs As Integer = 0
    Private m_ForceOnAttrs As Integer = 0
    Private m_ForceOffAttrs As Integer = 0
    Private m_FolderIncludeAttrs As Integer = 0
    Private m_FolderExludeAttrs As Integer = 0
    Private m_FolderForceOnAttrs As Integer = 0
    Private m_FolderForceOffAttrs As Integer = 0
    Private m_FileMustExist As Boolean = False
    Private m_FolderMustExist As Boolean = False
    Private m_DeleteDestFile As Boolean = False
    Private m_DeleteFileSize As Long = 1024
    Private m_CopyStreams As Boolean = True
    Private m_CompareFileContents As Boolean = True
    Private m_MultiwayVisibility As System.Windows.Visibility = System.Windows.Visibility.Collapsed
    Private m_DeltaOptsVisibility As System.Windows.Visibility = System.Windows.Visibility.Visible
    Private m_LogErrorOnFileDiffs As Boolean = False
    Private m_IgnoreFileSizeDiffs As Boolean = False
    Private m_CopyLargerFile As Boolean = True
    Private m_CopySmallerFile As Boolean = False
    Private m_DeltasAutomatic As Boolean = True
    Private m_DeltasForceOn As Boolean = False
    Private m_DeltasForceOff As Boolean = False
    Private m_CopyOpen As Boolean = False
    Private m_UseVSS As Boolean = False
    Private m_ForceVSS As Boolean = False
    Private m_ForceDestClosed As Boolean = False
    Private m_RetryBusyCount As Integer = 0
    Private m_RetryBusyWait As TimeSpan
    Private m_CopyPermissions As Boolean = False
    Private m_CopyAuditing As Boolean = False
    Private m_CopyOwnership As Boolean = False
    Private m_KeepOrigSecurity As Boolean = False
    Private m_CopyFolderSecurity As Boolean = False
    Private m_CopyFileSecurity As Boolean = False
    ''' <summary>
    ''' RulePaths returns this same instance, and SortRootPaths reorders it in place so bindings
    ''' keep the one collection. HasChanges checks each item in it.
    ''' </summary>
    Private m_RulePaths As ObservableCollection(Of RulePathItem) = New ObservableCollection(Of RulePathItem)
    Private m_RuleSet As RuleSet = Nothing
    Private m_SelectedSourceRoot As RootPathItem = Nothing
    Private m_IsOneWay As Boolean = False
    ''' <summary>
    ''' Cache for RuleName; an empty string makes the next read rebuild it.
    ''' </summary>
    Private m_RuleName As String = ""
    Private m_RuleMethodString As String = ""
    Private m_SaveHistory As Boolean = False
    Private m_RestoreDate As DateTime = DBDateZero
    Private m_RestoreToPointInTime As Boolean = False
    Private m_RestoreMostRecent As Boolean = False
    Private m_CopyLatest As Boolean = False
    Private m_AllDestinations As Boolean = False
    Private m_ArchivingSecurity As Boolean = False
    Private m_RestorePermissions As Boolean = False
    Private m_NeedHistoryPurge As Boolean = False
    Private m_AskForPreview As Boolean = False
    Private m_PossibleDests As ObservableCollection(Of DesktopRuleItem.PossibleDest) = New ObservableCollection(Of DesktopRuleItem.PossibleDest)
    Private m_ArchiveRules As ObservableCollection(Of DesktopRuleItem.ArchiveRule) = New ObservableCollection(Of DesktopRuleItem.ArchiveRule)
    Private m_ArchiveRuleId As Guid
    Private m_ArchiveAccessInherit As Boolean = False
    Private m_ArchiveAccessCopied As Boolean = False
    Private m_DeletedRulePaths As List(Of RulePathItem) = New List(Of RulePathItem)
    Private m_PossibleMultiWaySources As ObservableCollection(Of RootPathItem) = New ObservableCollection(Of RootPathItem)
    Private m_EmptyRootForMultiWaySource As RootPathItem = Nothing
    Private m_PriorityAdjust As Short = 0

#End Region

    ''' <summary>
    ''' Builds a brand-new rule. The trace entry uses the plain ModuleName, because ModuleName gains
    ''' the job name and rule number only later, and only when the parent is a RuleSet.
    ''' </summary>
    Public Sub New(ParentDesktopFolder As DesktopFolder, ParentFolder As TreeObjectItem, HasArchivePaths As Boolean, ParentPermissions As ElvaVo.MELRADEXEnums.PermissionGrantedFlags, RuleNumber As Short, RelationId As Integer, IsRestore As Boolean, AsWizard As Boolean)
        Dim TraceId As Integer
        Try
            TraceId = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & "." & MethodBase.GetCurrentMethod().Name, EnterExitTraceLevels.Level1)
            FolderType = TreeObjectItem.TreeObjectType.Rule
            Me.ParentDesktopFolder = ParentDesktopFolder
            Me.ParentFolder = ParentFolder
            ' The protection and endpoint flags come from the parent folder, not from arguments.
            IsSqlProtectionObject = ParentFolder.IsSqlProtectionObject
            IsSyncEndpointObject = ParentFolder.IsSyncEndpointObject
            m_AsWizard = AsWizard
            ' Only a RuleSet parent sets m_RuleSet. For any other parent it stays Nothing, and
            ' ParentJobItem then casts ParentFolder to DesktopJobItem instead.
            If ParentFolder.FolderType = TreeObjectItem.TreeObjectType.RuleSet Then
                m_RuleSet = DirectCast(ParentFolder, RuleSet)
                ' "{1:n0}" prints the number with group separators and no decimals, e.g. job
                ' "Nightly", rule 3 gives "DesktopRuleItem[Nightly,3]".
                ModuleName = String.Format("DesktopRuleItem[{0},{1:n0}]", m_RuleSet.ParentJob.ObjectName, RuleNumber)
            End If
            m_DesktopFolderId = ParentDesktopFolder.DesktopFolderId
            m_JobId = RelationId
            m_HasArchivePaths = HasArchivePaths
            MustRaiseParentHasChanges = True
            Permissions = ParentPermissions
            ' The rule is created before SetOriginalValues runs. Among these constructors, only
            ' the new-rule and clone paths call CreateRulePaths afterwards, and only for SureSync
            ' objects.
            CreateNewRule(RuleNumber, IsRestore)
            SetOriginalValues(False, False)
            If IsSureSyncObject Then
                CreateRulePaths()
            End If
            SetUIProperties()
            LoadArchiveRules()
            ' PathName is the word "Rule" plus the number, e.g. 5 gives "Rule5".
            PathName = "Rule" & RuleNumber.ToString()
        Catch ex As Exception
            ' The error is attached and then rethrown with Throw, which keeps the original stack
            ' trace. Finally still closes the trace entry.
            SPICommonSource.SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            SPICommonSource.cSPI.MELRADEXExit(TraceId)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps a stored row: the row becomes m_RelationRulesRow and supplies the job id and rule
    ''' number. m_AsWizard is not set here. Instead of creating paths, this constructor loads paths,
    ''' multi-way sources, possible destinations and archive rules.
    ''' </summary>
    Public Sub New(ByRef row As RelationRule, ParentDesktopFolder As DesktopFolder, ParentFolder As TreeObjectItem, HasArchivePaths As Boolean, ParentPermissions As ElvaVo.MELRADEXEnums.PermissionGrantedFlags)
        Dim TraceId As Integer
        Try
            ' " (Existing)" in the trace name tells this path apart from the new-rule constructor.
            TraceId = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & "." & MethodBase.GetCurrentMethod().Name & " (Existing)", EnterExitTraceLevels.Level1)
            IsSqlProtectionObject = ParentFolder.IsSqlProtectionObject
            IsSyncEndpointObject = ParentFolder.IsSyncEndpointObject
            FolderType = TreeObjectItem.TreeObjectType.Rule
            Me.ParentDesktopFolder = ParentDesktopFolder
            Me.ParentFolder = ParentFolder
            m_DesktopFolderId = ParentDesktopFolder.DesktopFolderId
            m_RelationRulesRow = row
            m_JobId = row.RelationId
            ' The row's text is built only when logging is active.
            If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
                SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(m_RelationRulesRow.ToString(), True, True)
            End If
            If ParentFolder.FolderType = TreeObjectItem.TreeObjectType.RuleSet Then
                m_RuleSet = DirectCast(ParentFolder, RuleSet)
                ModuleName = String.Format("DesktopRuleItem[{0},{1:n0}]", m_RuleSet.ParentJob.ObjectName, m_RelationRulesRow.RuleNumber)
            End If
            MustRaiseParentHasChanges = True
            m_HasArchivePaths = HasArchivePaths
            Permissions = ParentPermissions
            SetOriginalValues(False, False)
            SetUIProperties()
            ' m_RuleMethod starts at 0, so this branch runs only when something before this point
            ' has set it to 2. Keep this check after the calls above; it reads the loaded paths.
            LoadRulePaths()
            If m_RuleMethod = 2 Then
                LoadPossibleMultiWaySources()
            End If
            ' Of the three constructors, only this one calls LoadPossibleDests.
            LoadPossibleDests()
            LoadArchiveRules()
            PathName = "Rule" & row.RuleNumber.ToString()
        Catch ex As Exception
            SPICommonSource.SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            SPICommonSource.cSPI.MELRADEXExit(TraceId)
        End Try
    End Sub

    ''' <summary>
    ''' Reorders m_RulePaths by AgentName, then Path. ToList must run before Clear: the LINQ query
    ''' is lazy over m_RulePaths itself, so clearing first would leave nothing to sort.
    ''' </summary>
    Private Sub SortRootPaths()
        Dim SortedPaths As List(Of RulePathItem) = (From r In m_RulePaths Order By r.AgentName, r.Path Select r).ToList()
        m_RulePaths.Clear()
        For Each RulePath As RulePathItem In SortedPaths
            ' Each Add raises a collection-change notification on the same instance, so bound
            ' views see the paths in their new order.
            m_RulePaths.Add(RulePath)
        Next
        If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
            If SelectedSourceRoot Is Nothing Then
                SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("{0}.SortRootPaths SelectedSourceRoot=Nothing", ModuleName), True, True)
            Else
                SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("{0}.SortRootPaths SelectedSourceRoot={1}", ModuleName, SelectedSourceRoot.ObjectName), True, True)
            End If
        End If
        ' BeginInvoke only queues the notification on the main window's dispatcher, so
        ' SelectedSourceRoot is announced after SortRootPaths returns, not during it.
        Globals.g_MainWindow.Dispatcher.BeginInvoke(Sub() OnPropertyChanged("SelectedSourceRoot", True, False))
    End Sub

    ''' <summary>
    ''' Copies an input row into a new rule with the given number. m_AsWizard is forced to False,
    ''' and errors go to DebugNotify before the rethrow.
    ''' </summary>
    Public Sub New(InRulesRow As RelationRule, ParentDesktopFolder As DesktopFolder, ParentFolder As TreeObjectItem, HasArchivePaths As Boolean, ParentPermissions As ElvaVo.MELRADEXEnums.PermissionGrantedFlags, RuleNumber As Short, JobId As Integer, IsRestore As Boolean)
        Dim TraceId As Integer
        Try
            TraceId = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & ".New (Clone)", EnterExitTraceLevels.Level1)
            FolderType = TreeObjectItem.TreeObjectType.Rule
            Me.ParentDesktopFolder = ParentDesktopFolder
            Me.ParentFolder = ParentFolder
            IsSqlProtectionObject = ParentFolder.IsSqlProtectionObject
            IsSyncEndpointObject = ParentFolder.IsSyncEndpointObject
            m_AsWizard = False
            If ParentFolder.FolderType = TreeObjectItem.TreeObjectType.RuleSet Then
                m_RuleSet = DirectCast(ParentFolder, RuleSet)
                ModuleName = String.Format("DesktopRuleItem[{0},{1:n0}]", m_RuleSet.ParentJob.ObjectName, RuleNumber)
            End If
            m_DesktopFolderId = ParentDesktopFolder.DesktopFolderId
            m_JobId = JobId
            m_HasArchivePaths = HasArchivePaths
            MustRaiseParentHasChanges = True
            Permissions = ParentPermissions
            If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
                SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("InRulesRow: " & InRulesRow.ToString(), True, True)
            End If
            ' CloneRuleRow must leave m_RelationRulesRow set. PathName below reads its RuleNumber,
            ' and the field starts as Nothing.
            CloneRuleRow(InRulesRow, RuleNumber, IsRestore)
            SetOriginalValues(False, False)
            If IsSureSyncObject Then
                CreateRulePaths()
            End If
            SetUIProperties()
            LoadArchiveRules()
            ' The number is taken from the cloned row rather than from the RuleNumber argument.
            PathName = "Rule" & m_RelationRulesRow.RuleNumber.ToString()
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            Throw
        Finally
            SPICommonSource.cSPI.MELRADEXExit(TraceId)
        End Try
    End Sub

    Private Property RowCloned As Boolean

    Public ReadOnly Property ParentRuleSet As RuleSet
        Get
            Return m_RuleSet
        End Get
    End Property

    Public ReadOnly Property RulePaths As ObservableCollection(Of RulePathItem)
        Get
            Return m_RulePaths
        End Get
    End Property

    Public ReadOnly Property PossibleDestinations As ObservableCollection(Of DesktopRuleItem.PossibleDest)
        Get
            Return m_PossibleDests
        End Get
    End Property

    Public ReadOnly Property ArchiveRules As ObservableCollection(Of DesktopRuleItem.ArchiveRule)
        Get
            Return m_ArchiveRules
        End Get
    End Property

    ''' <summary>
    ''' Built once and then cached: message 736 with the rule number, then the method text, then ",
    ''' " and the subfolder and mask text. For example, "Docs\" and "*.txt" end the name with ",
    ''' Docs\*.txt".
    ''' </summary>
    Public ReadOnly Property RuleName As String
        Get
            If String.IsNullOrEmpty(m_RuleName) Then
                m_RuleName = SPICommonSource.SPI_Msg(736, New String() {m_RuleNumber.ToString()}) & Globals.cSyncCommon.MethodName(CType(CShort(m_RuleMethod), ElvaVo.SureSyncEnums.RuleMethods), m_HasArchivePaths) & ", " & m_SubDirs & m_FileMasks
            End If
            Return m_RuleName
        End Get
    End Property

    Public Property RuleNumber As Integer
        Get
            Return m_RuleNumber
        End Get
        Set(value As Integer)
            ' Only a real change validates, notifies and clears the cached name. RuleName is then
            ' announced so bound views read the rebuilt text.
            If value <> m_RuleNumber Then
                m_RuleNumber = value
                ValidateProperty("RuleNumber")
                OnPropertyChanged("RuleNumber", False, False)
                m_RuleName = ""
                OnPropertyChanged("RuleName", True, False)
            End If
        End Set
    End Property

    ''' <summary>
    ''' True only once the key "RuleNumber" is present in the inherited m_ChangedHash.
    ''' </summary>
    Public ReadOnly Property RuleNumberChanged As Boolean
        Get
            Return m_ChangedHash.ContainsKey("RuleNumber")
        End Get
    End Property

    Public ReadOnly Property JobId As Integer
        Get
            Return m_JobId
        End Get
    End Property

    ''' <summary>
    ''' A RuleSet parent yields its ParentJob. Any other parent is cast to DesktopJobItem, which
    ''' throws InvalidCastException if the parent is neither type.
    ''' </summary>
    Public ReadOnly Property ParentJobItem As DesktopJobItem
        Get
            Dim JobItem As DesktopJobItem
            If ParentFolder.FolderType = TreeObjectItem.TreeObjectType.RuleSet Then
                JobItem = DirectCast(ParentFolder, RuleSet).ParentJob
            Else
                JobItem = DirectCast(ParentFolder, DesktopJobItem)
            End If
            Return JobItem
        End Get
    End Property

    ''' <summary>
    ''' Derived from m_RuleMethod, not from m_IsOneWay. Codes 2, 3, 7, 8 and 10 give False, and
    ''' every other code, including the default 0, gives True.
    ''' </summary>
    Public ReadOnly Property IsOneWay As Boolean
        Get
            Return m_RuleMethod <> 2 AndAlso m_RuleMethod <> 3 AndAlso m_RuleMethod <> 10 AndAlso m_RuleMethod <> 7 AndAlso m_RuleMethod <> 8
        End Get
    End Property

    ''' <summary>
    ''' The base result comes first. Only when it is False are the paths scanned, stopping at the
    ''' first changed one. An empty path list leaves the base result.
    ''' </summary>
    Public Overrides ReadOnly Property HasChanges As Boolean
        Get
            Dim Result As Boolean = MyBase.HasChanges
            If Not Result Then
                For Each RulePath As RulePathItem In m_RulePaths
                    Result = RulePath.HasChanges
                    If Result Then
                        Exit For
                    End If
                Next
            End If
            Return Result
        End Get
    End Property

    Public ReadOnly Property Attributes As ObservableCollection(Of RuleAttribute)
        Get
            ' Filled only while empty, so repeated reads return the same eight entries: Normal,
            ' Hidden, System, ReadOnly, Archive, Indexed, Offline, SymLink. Each is built with the
            ' folder flag False.
            If m_Attributes.Count = 0 Then
                Dim Attr As RuleAttribute = New RuleAttribute(Me, RuleAttribute.RuleAttrs.Normal, False)
                m_Attributes.Add(Attr)
                Attr = New RuleAttribute(Me, RuleAttribute.RuleAttrs.Hidden, False)
                m_Attributes.Add(Attr)
                Attr = New RuleAttribute(Me, RuleAttribute.RuleAttrs.System, False)
                m_Attributes.Add(Attr)
                Attr = New RuleAttribute(Me, RuleAttribute.RuleAttrs.ReadOnly, False)
                m_Attributes.Add(Attr)
                Attr = New RuleAttribute(Me, RuleAttribute.RuleAttrs.Archive, False)
                m_Attributes.Add(Attr)
                Attr = New RuleAttribute(Me, RuleAttribute.RuleAttrs.Indexed, False)
                m_Attributes.Add(Attr)
                Attr = New RuleAttribute(Me, RuleAttribute.RuleAttrs.Offline, False)
                m_Attributes.Add(Attr)
                Attr = New RuleAttribute(Me, RuleAttribute.RuleAttrs.SymLink, False)
                m_Attributes.Add(Attr)
            End If
            Return m_Attributes
        End Get
    End Property

    Public ReadOnly Property FolderAttributes As ObservableCollection(Of RuleAttribute)
        Get
            ' The folder list has six entries. It leaves out ReadOnly and Archive and passes True
            ' as the folder flag.
            If m_FolderAttributes.Count = 0 Then
                Dim Attr As RuleAttribute = New RuleAttribute(Me, RuleAttribute.RuleAttrs.Normal, True)
                m_FolderAttributes.Add(Attr)
                Attr = New RuleAttribute(Me, RuleAttribute.RuleAttrs.Hidden, True)
                m_FolderAttributes.Add(Attr)
                Attr = New RuleAttribute(Me, RuleAttribute.RuleAttrs.System, True)
                m_FolderAttributes.Add(Attr)
                Attr = New RuleAttribute(Me, RuleAttribute.RuleAttrs.Indexed, True)
                m_FolderAttributes.Add(Attr)
                Attr = New RuleAttribute(Me, RuleAttribute.RuleAttrs.Offline, True)
                m_FolderAttributes.Add(Attr)
                Attr = New RuleAttribute(Me, RuleAttribute.RuleAttrs.SymLink, True)
                m_FolderAttributes.Add(Attr)
            End If
            Return m_FolderAttributes
        End Get
    End Property

    End Class
End Namespace
