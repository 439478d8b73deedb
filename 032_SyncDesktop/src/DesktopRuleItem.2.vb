' Holds the editable settings of one sync rule and exposes them to bound desktop views, raising
' OnPropertyChanged whenever a value really changes. RuleTypes works out which rule methods the
' user may pick. It starts from the owning job, reached either through a parent RuleSet or
' directly, and uses the job's restore flag, root path count, archive paths and the product
' category. Setting RuleMethod drives most of the coordination: it validates, refreshes the
' method's display name and the object and module names, resets the source root and rule name,
' loads multi-way sources when needed and refreshes tab visibility. Most other properties are
' field-backed: setters return early on an unchanged value, some run ValidateProperty, then
' notify. Derived read-only values such as MethodDescription and KeepOrigSecurityMessage are
' refreshed by the setters that raise their names.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports LandaRia.MELRADEXBase
Imports ElvaVo.SureSyncEnums
Imports SyncCommonLib.SyncCommon

Namespace SyncDesktop
Partial Public Class DesktopRuleItem
    Inherits TreeObjectItem

    ''' <summary>
    ''' Rebuilds the list on every read. The shared m_RuleTypes collection is cleared, refilled with
    ''' newly created RuleType objects and returned, so callers always receive the same collection
    ''' instance. The choices depend on the owning job's restore flag, its root path count,
    ''' m_HasArchivePaths and the product category, and the two archive methods are appended at the
    ''' end in every case. Example: a non-restore job with two root paths, no endpoint paths, no
    ''' archive paths and a category other than Proc yields ten entries, Replicate first and
    ''' ArchiveAndRemoveDups last.
    ''' </summary>
    Public ReadOnly Property RuleTypes() As ObservableCollection(Of RuleType)
        Get
            m_RuleTypes.Clear()
            ' J is the owning job. A rule under a RuleSet takes the set's ParentJob; otherwise the
            ' parent itself must be a DesktopJobItem, or the CType cast throws
            ' InvalidCastException. ParentFolder must be set before this getter is read.
            Dim J As DesktopJobItem
            If ParentFolder.FolderType = TreeObjectType.RuleSet Then
                J = CType(ParentFolder, RuleSet).ParentJob
            Else
                J = CType(ParentFolder, DesktopJobItem)
            End If
            Dim Method As RuleType
            ' Non-restore jobs are offered sync methods here, while restore jobs go to the Else
            ' branch and get only restore methods plus the archive entries.
            If Not J.IsRestore Then
                ' With no RootSet, no sync method is added and the list holds only the two archive
                ' entries.
                If J.RootSet IsNot Nothing Then
                    ' Plain root paths and endpoint root paths are counted together and must reach
                    ' at least two. Example: one root path and zero endpoint root paths gives 1,
                    ' which fails the test, so again only the archive entries are listed.
                    If J.RootSet.RootPaths.Count + J.RootSet.SyncEndpointRootPaths.Count > 1 Then
                        ' m_HasArchivePaths is also passed to MethodName for this entry and for
                        ' the two archive entries, so their display names can vary with it. With
                        ' archive paths the list ends up as Replicate followed by the two archive
                        ' methods.
                        If m_HasArchivePaths Then
                            'If there are Archive Paths, then only Replicate is allowed
                            Method = New RuleType With {.RuleName = cSyncCommon.MethodName(RuleMethods.eReplicate, m_HasArchivePaths), .Description = SPI_Msg(3028), .RuleTypeNumber = RuleMethods.eReplicate}
                            m_RuleTypes.Add(Method)
                        ElseIf cSPI.ProductCategory = ProductCategories.Proc Then
                            'We only allow Move and Replace with Delta for Pro currently
                            Method = New RuleType With {.RuleName = cSyncCommon.MethodName(RuleMethods.eMoveAllReplaceChanged),
                                             .RuleTypeNumber = RuleMethods.eMoveAllReplaceChanged}
                            ' These two entries are built without a Description, so
                            ' MethodDescription has no text to show when one of them is selected.
                            m_RuleTypes.Add(Method)
                            Method = New RuleType With {.RuleName = cSyncCommon.MethodName(RuleMethods.eMoveChangedReplaceChanged),
                                             .RuleTypeNumber = RuleMethods.eMoveChangedReplaceChanged}
                            m_RuleTypes.Add(Method)
                        Else
                            ' General case. Entries are appended in the order below, which becomes
                            ' the order of the returned collection. Each Description is assembled
                            ' from one or more SPI_Msg texts, except for the two literal
                            ' descriptions that follow.
                            Method = New RuleType With {.RuleName = cSyncCommon.MethodName(RuleMethods.eReplicate), .RuleTypeNumber = RuleMethods.eReplicate}
                            Method.Description = SPI_Msg(3029)
                            m_RuleTypes.Add(Method)
                            Method = New RuleType With {.RuleName = cSyncCommon.MethodName(RuleMethods.eMirror), .RuleTypeNumber = RuleMethods.eMirror}
                            Method.Description = SPI_Msg(3030) & SPI_Msg(3031)
                            m_RuleTypes.Add(Method)
                            Method = New RuleType With {.RuleName = cSyncCommon.MethodName(RuleMethods.eFullSynchronize), .RuleTypeNumber = RuleMethods.eFullSynchronize}
                            Method.Description = SPI_Msg(3032) & SPI_Msg(3033) & SPI_Msg(3031)
                            m_RuleTypes.Add(Method)
                            Method = New RuleType With {.RuleName = cSyncCommon.MethodName(RuleMethods.eCopyNewUpdatedFiles), .RuleTypeNumber = RuleMethods.eCopyNewUpdatedFiles}
                            ' Unlike its neighbours, this description and the next are fixed
                            ' English text rather than SPI_Msg lookups, so they do not change with
                            ' the message source.
                            Method.Description = "Adds any new files and replaces files on a destination only when the Source File has a more recent modification date than on the destination. Files are not deleted. "
                            m_RuleTypes.Add(Method)
                            Method = New RuleType With {.RuleName = cSyncCommon.MethodName(RuleMethods.eCopyNewSpecialFiles), .RuleTypeNumber = RuleMethods.eCopyNewSpecialFiles}
                            Method.Description = "Adds any new files and replaces files on a destination whenever the Source File has a different modification date than on the destination. Files are not deleted. "
                            m_RuleTypes.Add(Method)
                            Method = New RuleType With {.RuleName = cSyncCommon.MethodName(RuleMethods.eFreshenDestinationFiles), .RuleTypeNumber = RuleMethods.eFreshenDestinationFiles}
                            Method.Description = SPI_Msg(3036) & SPI_Msg(3037) & SPI_Msg(3038) & SPI_Msg(3039)
                            m_RuleTypes.Add(Method)
                            Method = New RuleType With {.RuleName = cSyncCommon.MethodName(RuleMethods.eMoveAllNoFileDelete), .RuleTypeNumber = RuleMethods.eMoveAllNoFileDelete}
                            Method.Description = SPI_Msg(3034) & SPI_Msg(3041)
                            m_RuleTypes.Add(Method)
                            If cSPI.ProductCategory = ProductCategories.Proc Then
                                Method = New RuleType With {.RuleName = cSyncCommon.MethodName(RuleMethods.eMoveAllReplaceChanged),
                                                 .RuleTypeNumber = RuleMethods.eMoveAllReplaceChanged}
                                Method.Description = SPI_Msg(3035)
                                m_RuleTypes.Add(Method)
                                Method = New RuleType With {.RuleName = cSyncCommon.MethodName(RuleMethods.eMoveChangedReplaceChanged),
                                                 .RuleTypeNumber = RuleMethods.eMoveChangedReplaceChanged}
                                Method.Description = SPI_Msg(3034)
                                m_RuleTypes.Add(Method)
                            End If
                            ' Added last among the sync methods. This is the one method for which
                            ' CompareFileContentsVisibility shows the compare-contents option.
                            Method = New RuleType With {.RuleName = cSyncCommon.MethodName(RuleMethods.eMirrorWithBackupDeck), .RuleTypeNumber = RuleMethods.eMirrorWithBackupDeck}
                            Method.Description = SPI_Msg(5936) & SPI_Msg(5937)
                            m_RuleTypes.Add(Method)
                        End If
                    End If
                End If
            Else
                ' Restore jobs get these three restore methods whatever their root path count, and
                ' the two archive entries are added after them.
                Method = New RuleType With {.RuleName = cSyncCommon.MethodName(RuleMethods.eRestoreToMatchPriorTime), .RuleTypeNumber = RuleMethods.eRestoreToMatchPriorTime}
                Method.Description = "Restore files and folders, force replacing all existing files and deleting files to match the point in time specified. "
                m_RuleTypes.Add(Method)
                Method = New RuleType With {.RuleName = cSyncCommon.MethodName(RuleMethods.eRestoreAllFiles), .RuleTypeNumber = RuleMethods.eRestoreAllFiles}
                Method.Description = SPI_Msg(3043) & SPI_Msg(3044)
                m_RuleTypes.Add(Method)
                Method = New RuleType With {.RuleName = cSyncCommon.MethodName(RuleMethods.eRestoreNewerFiles), .RuleTypeNumber = RuleMethods.eRestoreNewerFiles}
                Method.Description = SPI_Msg(3045) & SPI_Msg(3046)
                m_RuleTypes.Add(Method)
            End If
            ' Every branch above reaches this point, so the two archive methods end every list,
            ' including the otherwise empty list for a job with fewer than two roots.
            Method = New RuleType With {.RuleName = cSyncCommon.MethodName(RuleMethods.eArchive, m_HasArchivePaths), .RuleTypeNumber = RuleMethods.eArchive}
            Method.Description = SPI_Msg(3040)
            m_RuleTypes.Add(Method)
            Method = New RuleType With {.RuleName = cSyncCommon.MethodName(RuleMethods.eArchiveAndRemoveDups, m_HasArchivePaths), .RuleTypeNumber = RuleMethods.eArchiveAndRemoveDups}
            Method.Description = SPI_Msg(1337)
            m_RuleTypes.Add(Method)
            ' The same collection instance is returned each time, so a view bound to it sees the
            ' Clear and Add changes made during this read.
            Return m_RuleTypes
        End Get
    End Property

    ''' <summary>
    ''' Holds the entry chosen from RuleTypes. The change check compares references, and the setter
    ''' neither validates nor notifies. The MethodDescription text built from this value is
    ''' refreshed only when RuleMethod's setter raises MethodDescription.
    ''' </summary>
    Public Property SelectedRuleType() As RuleType
        Get
            Return m_SelectedRuleType
        End Get
        Set(value As RuleType)
            If value Is m_SelectedRuleType Then Return
            m_SelectedRuleType = value
        End Set
    End Property

    ''' <summary>
    ''' Numeric method code, compared with RuleMethods values elsewhere in this class. A change
    ''' triggers a fixed sequence: validate, notify, recompute the cached display name and derived
    ''' names, then reset the source root and rule name and refresh the tabs.
    ''' </summary>
    Public Property RuleMethod() As Integer
        Get
            Return m_RuleMethod
        End Get
        Set(value As Integer)
            If value = m_RuleMethod Then Return
            m_RuleMethod = value
            ValidateProperty("RuleMethod")
            OnPropertyChanged("RuleMethod", False, False)
            OnPropertyChanged("MethodDescription", True, False)
            ' The display name is cached in m_RuleMethodString and recomputed only here, using the
            ' current m_HasArchivePaths. It also becomes the object name, and ModuleName embeds it
            ' for log lines: if MethodName returns X, ModuleName becomes DesktopRuleItem[X], which
            ' prefixes the SelectedSourceRoot log messages.
            m_RuleMethodString = cSyncCommon.MethodName(m_RuleMethod, m_HasArchivePaths)
            OnPropertyChanged("RuleMethodString", True, False)
            m_ObjectName = m_RuleMethodString
            ModuleName = String.Format("DesktopRuleItem[{0}]", m_ObjectName)
            OnPropertyChanged("ObjectName", True, False)

            ' Any previously chosen source root is dropped. The rule path with the same RootPathId
            ' is marked as a destination again; FirstOrDefault yields Nothing when no path
            ' matches, which the next line guards against. The selection is then cleared through
            ' the property, so the change is logged, validated and raised.
            If SelectedSourceRoot IsNot Nothing Then
                'In case it is changing from one-way to multi-way, set ifsDestination for RootPath that was Source 
                Dim RPI = (From fn In m_RulePaths Where fn.RootPathId = SelectedSourceRoot.RootPathId).FirstOrDefault
                If RPI IsNot Nothing Then RPI.IsDestination = True
                SelectedSourceRoot = Nothing
            End If

            ' For methods where IsOneWay is false, the candidate sources are reloaded and the
            ' placeholder m_EmptyRootForMultiWaySource is selected, so no real root starts out as
            ' the source. This check runs only after m_RuleMethod already holds the new value.
            If Not IsOneWay Then
                LoadPossibleMultiWaySources()
                SelectedSourceRoot = m_EmptyRootForMultiWaySource
            End If
            ' The rule name is cleared on every method change. SelectedSourceRoot is raised here
            ' once more because its setter returns without notifying when the value has not
            ' changed, for example when a one-way method is picked and there was no prior
            ' selection.
            m_RuleName = ""
            OnPropertyChanged("RuleName", True, False)
            OnPropertyChanged("SelectedSourceRoot", True, False)
            ' Tab visibility is refreshed last, after the method, names and source root all hold
            ' their new values.
            SetTabVisibility()
        End Set
    End Property

    ''' <summary>
    ''' Returns the name cached by RuleMethod's setter. Nothing is computed on read.
    ''' </summary>
    Public ReadOnly Property RuleMethodString() As String
        Get
            Return m_RuleMethodString
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string when no RuleType is selected. Otherwise it returns the selected
    ''' entry's Description, which can be Nothing for the entries built without one.
    ''' </summary>
    Public ReadOnly Property MethodDescription() As String
        Get
            Dim ss As String = ""
            If m_SelectedRuleType IsNot Nothing Then
                ss = m_SelectedRuleType.Description
            End If
            Return ss
        End Get
    End Property

    Public Property DoSubs() As Boolean
        Get
            Return m_DoSubs
        End Get
        Set(value As Boolean)
            ' Like the other simple setters in this class, an unchanged value returns early, so no
            ' notification is raised for a no-op assignment.
            If value = m_DoSubs Then Return
            m_DoSubs = value
            OnPropertyChanged("DoSubs", False, False)
        End Set
    End Property

    Public Property SubDirs() As String
        Get
            Return m_SubDirs
        End Get
        Set(value As String)
            ' Input is trimmed first and compared without regard to case. An edit that only adds
            ' surrounding spaces or changes letter case, such as Docs to docs, therefore keeps the
            ' stored text and skips validation. Strings.Trim turns Nothing into an empty string.
            value = Trim(value)
            If String.Compare(value, m_SubDirs, True) = 0 Then Return
            m_SubDirs = value
            'need to validate that subs are properly formatted
            ValidateProperty("SubDirs")
            OnPropertyChanged("SubDirs", False, False)
        End Set
    End Property

    Public Property FileMasks() As String
        Get
            Return m_FileMasks
        End Get
        Set(value As String)
            ' Same trim and case-insensitive rule as SubDirs, except that Trim is called on the
            ' argument itself. The argument must therefore not be Nothing, or a
            ' NullReferenceException is thrown before any comparison.
            If String.Compare(value.Trim, m_FileMasks, True) = 0 Then Return
            m_FileMasks = value.Trim
            'need to validate filemasks
            ValidateProperty("FileMasks")
            OnPropertyChanged("FileMasks", False, False)

        End Set
    End Property

    Public Property DateHigh() As DateTime
        Get
            Return m_DateHigh
        End Get
        Set(value As DateTime)
            ' Each date setter and relative-window setter below runs ValidateProperty under its
            ' own name before notifying, so each bound is checked at the moment it changes.
            If value = m_DateHigh Then Return
            m_DateHigh = value
            ValidateProperty("DateHigh")
            OnPropertyChanged("DateHigh", False, False)
        End Set
    End Property

    Public Property DateLow() As DateTime
        Get
            Return m_DateLow
        End Get
        Set(value As DateTime)
            If value = m_DateLow Then Return
            m_DateLow = value
            ValidateProperty("DateLow")
            OnPropertyChanged("DateLow", False, False)
        End Set
    End Property

    Public Property DateRelative() As Boolean
        Get
            Return m_DateRelative
        End Get
        Set(value As Boolean)
            If value = m_DateRelative Then Return
            m_DateRelative = value
            ValidateProperty("DateRelative")
            OnPropertyChanged("DateRelative", False, False)
        End Set
    End Property

    Public Property NoDateFilters() As Boolean
        Get
            Return m_NoDateFilters
        End Get
        Set(value As Boolean)
            If value = m_NoDateFilters Then Return
            m_NoDateFilters = value
            ValidateProperty("NoDateFilters")
            OnPropertyChanged("NoDateFilters", True, False)
        End Set
    End Property

    Public Property FilterByDate() As Boolean
        Get
            Return m_FilterByDate
        End Get
        Set(value As Boolean)
            If value = m_FilterByDate Then Return
            m_FilterByDate = value
            ValidateProperty("FilterByDate")
            OnPropertyChanged("FilterByDate", True, False)
        End Set
    End Property

    Public Property RelativeFromDays() As Integer
        Get
            Return m_RelativeFromDays
        End Get
        Set(value As Integer)
            If value = m_RelativeFromDays Then Return
            m_RelativeFromDays = value
            ValidateProperty("RelativeFromDays")
            OnPropertyChanged("RelativeFromDays", False, False)
        End Set
    End Property

    ''' <summary>
    ''' The From and To day counts are separate integers set one at a time. These setters impose no
    ''' order between them; any such check rests with ValidateProperty.
    ''' </summary>
    Public Property RelativeToDays() As Integer
        Get
            Return m_RelativeToDays
        End Get
        Set(value As Integer)
            If value = m_RelativeToDays Then Return
            m_RelativeToDays = value
            ValidateProperty("RelativeToDays")
            OnPropertyChanged("RelativeToDays", False, False)
        End Set
    End Property

    Public Property RelativeFromTime() As TimeSpan
        Get
            Return m_RelativeFromTime
        End Get
        Set(value As TimeSpan)
            If value = m_RelativeFromTime Then Return
            m_RelativeFromTime = value
            ValidateProperty("RelativeFromTime")
            OnPropertyChanged("RelativeFromTime", False, False)
        End Set
    End Property

    Public Property RelativeToTime() As TimeSpan
        Get
            Return m_RelativeToTime
        End Get
        Set(value As TimeSpan)
            If value = m_RelativeToTime Then Return
            m_RelativeToTime = value
            ValidateProperty("RelativeToTime")
            OnPropertyChanged("RelativeToTime", False, False)
        End Set
    End Property

    Public Property ForceAttrOnOnlyIfCopied() As Boolean
        Get
            Return m_ForceAttrOnlyIfCopied
        End Get
        Set(value As Boolean)
            If value = m_ForceAttrOnlyIfCopied Then Return
            m_ForceAttrOnlyIfCopied = value
            OnPropertyChanged("ForceAttrOnOnlyIfCopied", False, False)
        End Set
    End Property

    Public Property UseFolderAttributes() As Boolean
        Get
            Return m_UseFolderAttributes
        End Get
        Set(value As Boolean)
            If value = m_UseFolderAttributes Then Return
            'UseFolderAttributes
            m_UseFolderAttributes = value
            ' Switching on ORs the Directory flag into the folder include mask. Switching off
            ' clears Directory and adds Normal, System and Hidden. Example: a mask of Directory
            ' alone (16) becomes 128 + 4 + 2 = 134.
            If m_UseFolderAttributes Then
                'Add Must Exist
                m_FolderIncludeAttrs = m_FolderIncludeAttrs Or IO.FileAttributes.Directory
            Else
                'We are no longer doing folders
                m_FolderIncludeAttrs = (m_FolderIncludeAttrs And Not IO.FileAttributes.Directory) Or IO.FileAttributes.Normal Or
                                       IO.FileAttributes.System Or IO.FileAttributes.Hidden
            End If
            ' The mask field is written directly rather than through the FolderIncludeAttrs
            ' setter, so its notification has to be raised here by hand.
            OnPropertyChanged("UseFolderAttributes", False, False)
            OnPropertyChanged("FolderIncludeAttrs", False, False)
        End Set
    End Property

    Public Property AllowMoveFolders() As Boolean
        Get
            Return m_AllowMoveFolders
        End Get
        Set(value As Boolean)
            If value = m_AllowMoveFolders Then Return
            m_AllowMoveFolders = value
            OnPropertyChanged("AllowMoveFolders", False, False)
        End Set
    End Property

    ''' <summary>
    ''' The name raised below keeps this property's own spelling. The two must stay identical for
    ''' bindings to pick up the change.
    ''' </summary>
    Public Property ClearSourceArchvie() As Boolean
        Get
            Return m_ClearSourceArchive
        End Get
        Set(value As Boolean)
            If value = m_ClearSourceArchive Then Return
            m_ClearSourceArchive = value
            OnPropertyChanged("ClearSourceArchvie", False, False)
        End Set
    End Property

    Public Property PriorityAdjust() As Short
        Get
            Return m_PriorityAdjust
        End Get
        Set(value As Short)
            If value = m_PriorityAdjust Then Return
            m_PriorityAdjust = value
            OnPropertyChanged("PriorityAdjust", False, False)
        End Set
    End Property

    Public Property CopyIdxAttr() As Boolean
        Get
            Return m_CopyIdxAttr
        End Get
        Set(value As Boolean)
            If value = m_CopyIdxAttr Then Return
            m_CopyIdxAttr = value
            OnPropertyChanged("CopyIdxAttr", False, False)
        End Set
    End Property

    ''' <summary>
    ''' IncludeAttrs and the attribute properties that follow are Integer masks, stored as given
    ''' with no validation or cross-checking between include, exclude and force masks.
    ''' </summary>
    Public Property IncludeAttrs() As Integer
        Get
            Return m_IncludeAttrs
        End Get
        Set(value As Integer)
            If value = m_IncludeAttrs Then Return
            m_IncludeAttrs = value
            OnPropertyChanged("IncludeAttrs", False, False)
        End Set
    End Property

    Public Property ExcludeAttrs() As Integer
        Get
            Return m_ExludeAttrs
        End Get
        Set(value As Integer)
            If value = m_ExludeAttrs Then Return
            m_ExludeAttrs = value
            OnPropertyChanged("ExcludeAttrs", False, False)
        End Set
    End Property

    Public Property ForceOnAttrs() As Integer
        Get
            Return m_ForceOnAttrs
        End Get
        Set(value As Integer)
            If value = m_ForceOnAttrs Then Return
            m_ForceOnAttrs = value
            OnPropertyChanged("ForceOnAttrs", False, False)
        End Set
    End Property

    Public Property ForceOffAttrs() As Integer
        Get
            Return m_ForceOffAttrs
        End Get
        Set(value As Integer)
            If value = m_ForceOffAttrs Then Return
            m_ForceOffAttrs = value
            OnPropertyChanged("ForceOffAttrs", False, False)
        End Set
    End Property

    ''' <summary>
    ''' This mask is combined with IO.FileAttributes flags by UseFolderAttributes. A direct
    ''' assignment here does not change UseFolderAttributes.
    ''' </summary>
    Public Property FolderIncludeAttrs() As Integer
        Get
            Return m_FolderIncludeAttrs
        End Get
        Set(value As Integer)
            If value = m_FolderIncludeAttrs Then Return
            m_FolderIncludeAttrs = value
            OnPropertyChanged("FolderIncludeAttrs", False, False)
        End Set
    End Property

    Public Property FolderExcludeAttrs() As Integer
        Get
            Return m_FolderExludeAttrs
        End Get
        Set(value As Integer)
            If value = m_FolderExludeAttrs Then Return
            m_FolderExludeAttrs = value
            OnPropertyChanged("FolderExcludeAttrs", False, False)
        End Set
    End Property

    Public Property FolderForceOnAttrs() As Integer
        Get
            Return m_FolderForceOnAttrs
        End Get
        Set(value As Integer)
            If value = m_FolderForceOnAttrs Then Return
            m_FolderForceOnAttrs = value
            OnPropertyChanged("FolderForceOnAttrs", False, False)
        End Set
    End Property

    Public Property FolderForceOffAttrs() As Integer
        Get
            Return m_FolderForceOffAttrs
        End Get
        Set(value As Integer)
            If value = m_FolderForceOffAttrs Then Return
            m_FolderForceOffAttrs = value
            OnPropertyChanged("FolderForceOffAttrs", False, False)
        End Set
    End Property

    Public Property FileMustExist() As Boolean
        Get
            Return m_FileMustExist
        End Get
        Set(value As Boolean)
            If value = m_FileMustExist Then Return
            m_FileMustExist = value
            OnPropertyChanged("FileMustExist", False, False)
        End Set
    End Property

    Public Property FolderMustExist() As Boolean
        Get
            Return m_FolderMustExist
        End Get
        Set(value As Boolean)
            If value = m_FolderMustExist Then Return
            m_FolderMustExist = value
            OnPropertyChanged("FolderMustExist", False, False)
        End Set
    End Property

    'DeleteDestFile
    Public Property DeleteDestFile() As Boolean
        Get
            Return m_DeleteDestFile
        End Get
        Set(value As Boolean)
            If value = m_DeleteDestFile Then Return
            m_DeleteDestFile = value
            ValidateProperty("DeleteDestFile")
            OnPropertyChanged("DeleteDestFile", True, False)
        End Set
    End Property

    Public Property DeleteFileSize() As Long
        Get
            Return m_DeleteFileSize
        End Get
        Set(value As Long)
            If value = m_DeleteFileSize Then Return
            m_DeleteFileSize = value
            ' A size of zero turns DeleteDestFile off through its property, so that change is
            ' validated and raised before DeleteFileSize itself is raised. Nonzero sizes leave
            ' DeleteDestFile as it was.
            If m_DeleteFileSize = 0 Then DeleteDestFile = False
            OnPropertyChanged("DeleteFileSize", False, False)
        End Set
    End Property

    Public Property CopyStreams() As Boolean
        Get
            Return m_CopyStreams
        End Get
        Set(value As Boolean)
            If value = m_CopyStreams Then Return
            m_CopyStreams = value
            OnPropertyChanged("CopyStreams", False, False)
        End Set
    End Property

    Public Property CompareFileContents() As Boolean
        Get
            Return m_CompareFileContents
        End Get
        Set(value As Boolean)
            If value = m_CompareFileContents Then Return
            m_CompareFileContents = value
            OnPropertyChanged("CompareFileContents", False, False)
        End Set
    End Property

    Public ReadOnly Property CompareFileContentsVisibility() As Visibility
        Get
            ' Only the MirrorWithBackupDeck method shows the compare-contents option. Every other
            ' method collapses it, so it takes no layout space.
            If m_RuleMethod = RuleMethods.eMirrorWithBackupDeck Then Return Visibility.Visible
            Return Visibility.Collapsed
        End Get
    End Property

    Public Property SelectedSourceRoot() As RootPathItem
        Get
            Return m_SelectedSourceRoot
        End Get
        Set(value As RootPathItem)
            ' The change check compares references. When logging is active, each change is written
            ' under ModuleName, recording either Nothing or the new root's ObjectName.
            If value Is m_SelectedSourceRoot Then Return
            m_SelectedSourceRoot = value
            If cSPI.cMELRADEXLog.LogIsActive Then
                If m_SelectedSourceRoot Is Nothing Then
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("{0}.SelectedSourceRoot=Nothing", ModuleName), True, True)
                Else
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("{0}.SelectedSourceRoot={1}", ModuleName, m_SelectedSourceRoot.ObjectName), True, True)
                End If
            End If
            ValidateProperty("SelectedSourceRoot")
            OnPropertyChanged("SelectedSourceRoot", True, False)
            ' HasChanges is raised as well, so bound views re-read it after any source root
            ' change.
            OnPropertyChanged("HasChanges", True, False)
        End Set
    End Property

    ''' <summary>
    ''' Returns the collection filled by LoadPossibleMultiWaySources, which RuleMethod's setter
    ''' calls for methods that are not one-way.
    ''' </summary>
    Public ReadOnly Property PossibleMultiWaySources() As ObservableCollection(Of RootPathItem)
        Get
            Return m_PossibleMultiWaySources
        End Get
    End Property

    ''' <summary>
    ''' Guid comparison is by value, so assigning an equal Guid is treated as no change.
    ''' </summary>
    Public Property ArchiveRuleId() As Guid
        Get
            Return m_ArchiveRuleId
        End Get
        Set(value As Guid)
            If value = m_ArchiveRuleId Then Return
            m_ArchiveRuleId = value
            OnPropertyChanged("ArchiveRuleId", False, False)
        End Set
    End Property

    Public Property ArchiveAccessInherit() As Boolean
        Get
            Return m_ArchiveAccessInherit
        End Get
        Set(value As Boolean)
            If value = m_ArchiveAccessInherit Then Return
            m_ArchiveAccessInherit = value
            OnPropertyChanged("ArchiveAccessInherit", False, False)
        End Set
    End Property
    Public Property ArchiveAccessCopied() As Boolean
        Get
            Return m_ArchiveAccessCopied
        End Get
        Set(value As Boolean)
            If value = m_ArchiveAccessCopied Then Return
            m_ArchiveAccessCopied = value
            OnPropertyChanged("ArchiveAccessCopied", False, False)
        End Set
    End Property

    Public ReadOnly Property MultiwayVisibility() As Visibility
        Get
            Return m_MultiwayVisibility
        End Get
    End Property

    Public ReadOnly Property DeltaOptsVisibility() As Visibility
        Get
            Return m_DeltaOptsVisibility
        End Get
    End Property

    Public Property LogErrorOnFileDiffs() As Boolean
        Get
            Return m_LogErrorOnFileDiffs
        End Get
        Set(value As Boolean)
            If value = m_LogErrorOnFileDiffs Then Return
            m_LogErrorOnFileDiffs = value
            OnPropertyChanged("LogErrorOnFileDiffs", False, False)
        End Set
    End Property

    Public Property IgnoreFileSizeDiffs() As Boolean
        Get
            Return m_IgnoreFileSizeDiffs
        End Get
        Set(value As Boolean)
            If value = m_IgnoreFileSizeDiffs Then Return
            m_IgnoreFileSizeDiffs = value
            OnPropertyChanged("IgnoreFileSizeDiffs", False, False)
        End Set
    End Property

    Public Property CopyLargerFile() As Boolean
        Get
            Return m_CopyLargerFile
        End Get
        Set(value As Boolean)
            If value = m_CopyLargerFile Then Return
            m_CopyLargerFile = value
            OnPropertyChanged("CopyLargerFile", False, False)
        End Set
    End Property

    Public Property CopySmallerFile() As Boolean
        Get
            Return m_CopySmallerFile
        End Get
        Set(value As Boolean)
            If value = m_CopySmallerFile Then Return
            m_CopySmallerFile = value
            OnPropertyChanged("CopySmallerFile", False, False)
        End Set
    End Property

    ''' <summary>
    ''' The three delta options are independent flags. Setting one here does not clear the others.
    ''' </summary>
    Public Property DeltasAutomatic() As Boolean
        Get
            Return m_DeltasAutomatic
        End Get
        Set(value As Boolean)
            If value = m_DeltasAutomatic Then Return
            m_DeltasAutomatic = value
            OnPropertyChanged("DeltasAutomatic", False, False)
        End Set
    End Property

    Public Property DeltasForceOn() As Boolean
        Get
            Return m_DeltasForceOn
        End Get
        Set(value As Boolean)
            If value = m_DeltasForceOn Then Return
            m_DeltasForceOn = value
            OnPropertyChanged("DeltasForceOn", False, False)
        End Set
    End Property

    Public Property DeltasForceOff() As Boolean
        Get
            Return m_DeltasForceOff
        End Get
        Set(value As Boolean)
            If value = m_DeltasForceOff Then Return
            m_DeltasForceOff = value
            OnPropertyChanged("DeltasForceOff", False, False)
        End Set
    End Property

    Public Property CopyOpen() As Boolean
        Get
            Return m_CopyOpen
        End Get
        Set(value As Boolean)
            If value = m_CopyOpen Then Return
            m_CopyOpen = value
            ValidateProperty("CopyOpen")
            OnPropertyChanged("CopyOpen", False, False)
        End Set
    End Property

    ''' <summary>
    ''' UseVSS is validated on change, while ForceVSS below is stored and raised without validation.
    ''' </summary>
    Public Property UseVSS() As Boolean
        Get
            Return m_UseVSS
        End Get
        Set(value As Boolean)
            If value = m_UseVSS Then Return
            m_UseVSS = value
            ValidateProperty("UseVSS")
            OnPropertyChanged("UseVSS", False, False)
        End Set
    End Property

    Public Property ForceVSS() As Boolean
        Get
            Return m_ForceVSS
        End Get
        Set(value As Boolean)
            If value = m_ForceVSS Then Return
            m_ForceVSS = value
            OnPropertyChanged("ForceVSS", False, False)
        End Set
    End Property

    Public Property ForceDestClosed() As Boolean
        Get
            Return m_ForceDestClosed
        End Get
        Set(value As Boolean)
            If value = m_ForceDestClosed Then Return
            m_ForceDestClosed = value
            OnPropertyChanged("ForceDestClosed", False, False)
        End Set
    End Property

    ''' <summary>
    ''' The retry count is stored without validation, while RetryBusyWait below is validated on each
    ''' change.
    ''' </summary>
    Public Property RetryBusyCount() As Integer
        Get
            Return m_RetryBusyCount
        End Get
        Set(value As Integer)
            If value = m_RetryBusyCount Then Return
            m_RetryBusyCount = value
            OnPropertyChanged("RetryBusyCount", False, False)
        End Set
    End Property

    Public Property RetryBusyWait() As TimeSpan
        Get
            Return m_RetryBusyWait
        End Get
        Set(value As TimeSpan)
            If value = m_RetryBusyWait Then Return
            m_RetryBusyWait = value
            ValidateProperty("RetryBusyWait")
            OnPropertyChanged("RetryBusyWait", False, False)
        End Set
    End Property

    Public Property CopyPermissions() As Boolean
        Get
            Return m_CopyPermissions
        End Get
        Set(value As Boolean)
            If value = m_CopyPermissions Then Return
            m_CopyPermissions = value
            ValidateProperty("CopyPermissions")
            OnPropertyChanged("CopyPermissions", False, False)
            ' Each of the three copy-security setters also raises KeepOrigSecurityMessage and
            ' KeepOrigSecurityVisibility. Both are computed from all three flags and have no
            ' setters of their own to raise them.
            OnPropertyChanged("KeepOrigSecurityMessage", True, False)
            OnPropertyChanged("KeepOrigSecurityVisibility", True, False)
        End Set
    End Property

    Public Property CopyAuditing() As Boolean
        Get
            Return m_CopyAuditing
        End Get
        Set(value As Boolean)
            If value = m_CopyAuditing Then Return
            m_CopyAuditing = value
            ValidateProperty("CopyAuditing")
            OnPropertyChanged("CopyAuditing", False, False)
            OnPropertyChanged("KeepOrigSecurityMessage", True, False)
            OnPropertyChanged("KeepOrigSecurityVisibility", True, False)
        End Set
    End Property

    Public Property CopyOwnership() As Boolean
        Get
            Return m_CopyOwnership
        End Get
        Set(value As Boolean)
            If value = m_CopyOwnership Then Return
            m_CopyOwnership = value
            ValidateProperty("CopyOwnership")
            OnPropertyChanged("CopyOwnership", False, False)
            OnPropertyChanged("KeepOrigSecurityMessage", True, False)
            OnPropertyChanged("KeepOrigSecurityVisibility", True, False)
        End Set
    End Property

    Public Property KeepOrigSecurity() As Boolean
        Get
            Return m_KeepOrigSecurity
        End Get
        Set(value As Boolean)
            If value = m_KeepOrigSecurity Then Return
            m_KeepOrigSecurity = value
            OnPropertyChanged("KeepOrigSecurity", False, False)
        End Set
    End Property

    ''' <summary>
    ''' Names the security parts that are not being copied and so can be kept on replaced files.
    ''' Example: Permissions on, Auditing off and Ownership off gives the Ownership-and-Auditing
    ''' text. With all three copied nothing is left to keep, so the text reports the option as
    ''' unavailable. The Else branch is reached only when none of the three is copied.
    ''' </summary>
    Public ReadOnly Property KeepOrigSecurityMessage() As String
        Get
            Dim ss As String
            If CopyPermissions AndAlso CopyAuditing AndAlso CopyOwnership Then
                ss = "(Option is not available)"
            ElseIf CopyPermissions AndAlso CopyAuditing AndAlso Not CopyOwnership Then
                ss = "Preserve Ownership on replaced files"
            ElseIf CopyPermissions AndAlso Not CopyAuditing AndAlso Not CopyOwnership Then
                ss = "Preserve Ownership and Auditing on replaced files"
            ElseIf CopyPermissions AndAlso Not CopyAuditing AndAlso CopyOwnership Then
                ss = "Preserve Auditing on replaced files"
            ElseIf Not CopyPermissions AndAlso CopyAuditing AndAlso CopyOwnership Then
                ss = "Preserve File Permissions on replaced files"
            ElseIf Not CopyPermissions AndAlso CopyAuditing AndAlso Not CopyOwnership Then
                ss = "Preserve File Permissions and Ownership on replaced files"
            ElseIf Not CopyPermissions AndAlso Not CopyAuditing AndAlso CopyOwnership Then
                ss = "Preserve File Permissions and Auditing on replaced files"
            Else
                ss = "Preserve all existing security objects on replaced files"
            End If
            Return ss
        End Get
    End Property

    Public ReadOnly Property KeepOrigSecurityVisibility() As Windows.Visibility
        Get
            ' Hidden rather than Collapsed keeps the control's layout space when all three parts
            ' are copied, the same case in which the message above reports the option as
            ' unavailable.
            If CopyPermissions AndAlso CopyAuditing AndAlso CopyOwnership Then
                Return Windows.Visibility.Hidden
            Else
                Return Windows.Visibility.Visible
            End If
        End Get
    End Property

    Public Property CopyFolderSecurity() As Boolean
        Get
            Return m_CopyFolderSecurity
        End Get
        Set(value As Boolean)
            If value = m_CopyFolderSecurity Then Return
            m_CopyFolderSecurity = value
            OnPropertyChanged("CopyFolderSecurity", False, False)
        End Set
    End Property

    Public Property CopyFileSecurity() As Boolean
        Get
            Return m_CopyFileSecurity
        End Get
        Set(value As Boolean)
            If value = m_CopyFileSecurity Then Return
            m_CopyFileSecurity = value
            OnPropertyChanged("CopyFileSecurity", False, False)
        End Set
    End Property

    Public Property SaveHistory() As Boolean
        Get
            Return m_SaveHistory
        End Get
        Set(value As Boolean)
            If value = m_SaveHistory Then Return
            m_SaveHistory = value
            OnPropertyChanged("SaveHistory", False, False)
        End Set
    End Property

    Public Property RestoreDate() As Date
        Get
            ' An unset date, stored as DBDateZero, reads as the current time and is re-evaluated
            ' on every read. The setter compares against the stored field, so assigning DBDateZero
            ' while it is already stored does nothing.
            If m_RestoreDate = DBDateZero Then
                Return Now()
            Else
                Return m_RestoreDate
            End If
        End Get
        Set(value As Date)
            If value = m_RestoreDate Then Return
            m_RestoreDate = value
            OnPropertyChanged("RestoreDate", False, False)
        End Set
    End Property

    ''' <summary>
    ''' RestoreToPointInTime and RestoreMostRecent are independent flags. Setting one here does not
    ''' clear the other.
    ''' </summary>
    Public Property RestoreToPointInTime() As Boolean
        Get
            Return m_RestoreToPointInTime
        End Get
        Set(value As Boolean)
            If value = m_RestoreToPointInTime Then Return
            m_RestoreToPointInTime = value
            OnPropertyChanged("RestoreToPointInTime", False, False)
        End Set
    End Property

    Public Property RestoreMostRecent() As Boolean
        Get
            Return m_RestoreMostRecent
        End Get
        Set(value As Boolean)
            If value = m_RestoreMostRecent Then Return
            m_RestoreMostRecent = value
            OnPropertyChanged("RestoreMostRecent", False, False)
        End Set
    End Property

    Public Property CopyLatest() As Boolean
        Get
            Return m_CopyLatest
        End Get
        Set(value As Boolean)
            If m_CopyLatest = value Then Return
            m_CopyLatest = value
            OnPropertyChanged("CopyLatest", False, False)
        End Set
    End Property

    Public Property AllDestinations() As Boolean
        Get
            Return m_AllDestinations
        End Get
        Set(value As Boolean)
            If value = m_AllDestinations Then Return
            m_AllDestinations = value
            ' Turning on marks every possible destination. Turning off clears none of them: each
            ' keeps its current IsDestination value.
            If m_AllDestinations Then
                For Each PDest As PossibleDest In m_PossibleDests
                    PDest.IsDestination = True
                Next
            Else
                For Each PDest As PossibleDest In m_PossibleDests
                    'Make sure the PropertyChanged get's raised
                    PDest.IsDestination = PDest.IsDestination
                Next
            End If
            OnPropertyChanged("AllDestinations", False, False)
        End Set
    End Property

    Public Property ArchivingSecurity() As Boolean
        Get
            Return m_ArchivingSecurity
        End Get
        Set(value As Boolean)
            If value = m_ArchivingSecurity Then Return
            m_ArchivingSecurity = value
            OnPropertyChanged("ArchivingSecurity", False, False)
        End Set
    End Property


End Class
End Namespace
