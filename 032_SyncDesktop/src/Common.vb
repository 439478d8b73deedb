' RuleAttribute turns one file-attribute flag of a DesktopRuleItem into a bindable row for an
' attribute grid. Its four Boolean properties read and write bits in the parent rule's
' include/exclude and force-on/force-off masks, or in the folder versions of those masks. Each
' setter keeps its pair exclusive for that bit and raises PropertyChanged for both members of the
' pair, so the partner checkbox refreshes too. Every row built on the same rule shares that rule's
' masks. DesktopRuleWrapper places a DesktopRuleItem in the TreeObjectItem tree, taking its
' endpoint flags from the parent folder and its permissions from the rule, and refuses every
' editing operation.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports ZendaTec
Imports SPILicenseLib.SPILicense
Imports QuaroTo.MELRADEXServerSet
Imports LandaRia
Imports LandaRia.MELRADEXBase
Imports ElvaVo
Imports ElvaVo.FilePath
Imports ElvaVo.WinAPIs
Imports SPISqlLib
Imports SPISqlLib.SPISql
Imports GalbeTec
Imports GalbeTec.SPIWPFDlg
Imports SyncCommonLib.SyncCommon
Imports SyncLicenseLib.SyncLicense
Imports SyncSQLDBLib
Imports SyncSQLDBLib.SyncSql
Imports SyncObjSecurityLib.SyncObjSecurity
Imports SyncObjSecurityLib.SyncObjSecurity.SyncObjectSecurityOptions
Imports ValriRiaLib
Imports ValriRiaLib.ValriRia
Imports SPIComServiceSetLib
Imports SPIComServiceSetLib.MELRADEXComServiceSet

Namespace SyncDesktop
''' <summary>
''' One instance stands for one attribute of one rule, either for files or for folders, so a grid
''' needs a separate row per attribute and per target kind.
''' </summary>
Public Class RuleAttribute
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' These values only select a case in the constructor. They are not the FileAttributes bits. 0
    ''' is not a member, and it falls to the "Unknown" case.
    ''' </summary>
    Public Enum RuleAttrs
        Normal = 1
        Hidden = 2
        System = 3
        [ReadOnly] = 4
        Archive = 5
        Indexed = 6
        Offline = 7
        SymLink = 8
        Folder = 9
    End Enum
    ''' <summary>
    ''' Every property reads and writes this rule's masks. Rows built on the same rule share it, so
    ''' a change through one row alters what the other rows read.
    ''' </summary>
    Private m_ParentRule As DesktopRuleItem = Nothing
    Private m_AttrType As RuleAttrs = 0
    ''' <summary>
    ''' A single-bit mask chosen by the constructor. It stays 0 for an unlisted AttrType, and then
    ''' every getter returns False and every setter leaves the masks as they were.
    ''' </summary>
    Private m_FileAttr As FileAttributes = 0
    Private m_Name As String = ""
    Private m_IsForFolders As Boolean = False ' indicates whether this is displaying information for files or folders
    '*** properties for tooltip and visible
    Private _ToolTip As String = ""
    ''' <summary>
    ''' Only the Folder row hides its exclude checkbox. Every other row keeps the default of
    ''' Visible.
    ''' </summary>
    Private _ExcludeIfVisibility As Visibility = Visibility.Visible
    ''' <summary>
    ''' This field and the next one start at Visibility.Visible, the enum's zero value, unless the
    ''' constructor hides them.
    ''' </summary>
    Private _ForceOnVisibility As Visibility
    Private _ForceOffVisibility As Visibility

    Public Sub New(ParentRule As DesktopRuleItem, AttrType As RuleAttrs, IsForFolders As Boolean)
        m_ParentRule = ParentRule
        m_AttrType = AttrType
        m_IsForFolders = IsForFolders
        ' Each case sets the display name, tooltip and bit. Normal, System, Offline, SymLink and
        ' Folder also hide both force checkboxes, so only Hidden, Read-Only, Archive and Indexed
        ' can be forced.
        Select Case m_AttrType
            Case RuleAttrs.Normal
                m_Name = "Normal"
                If IsForFolders Then
                    _ToolTip = "For folders, ""Normal"" is the absence of Hidden and System attributes. "
                Else
                    _ToolTip = """Normal"" is the absence of the Read-only, Hidden, and System attributes or a file. "
                End If
                m_FileAttr = FileAttributes.FILE_ATTRIBUTE_NORMAL
                ForceOffVisibility = Visibility.Hidden
                ForceOnVisibility = Visibility.Hidden
            Case RuleAttrs.Hidden
                m_Name = "Hidden"
                _ToolTip = "Hidden files do not normally need to be replicated since they are usually temporary files, such as a cache. "
                m_FileAttr = FileAttributes.FILE_ATTRIBUTE_HIDDEN
            Case RuleAttrs.System
                m_Name = "System"
                _ToolTip = "System files do not normally need to be replicated since they are installed as part of the operating system or application. "
                m_FileAttr = FileAttributes.FILE_ATTRIBUTE_SYSTEM
                ForceOffVisibility = Visibility.Hidden
                ForceOnVisibility = Visibility.Hidden
            Case RuleAttrs.[ReadOnly]
                m_Name = "Read-Only"
                _ToolTip = "Read-Only attributes are used to prevent files from being altered. "
                m_FileAttr = FileAttributes.FILE_ATTRIBUTE_READONLY
            Case RuleAttrs.Archive
                m_Name = "Archive"
                _ToolTip = "The Archive attribute is rarely used and not recommended. It represents an unreliable flag that indicates that a file has been altered and has not been backed up. "
                m_FileAttr = FileAttributes.FILE_ATTRIBUTE_ARCHIVE
            Case RuleAttrs.Indexed
                m_Name = "Indexed"
                ' The Indexed and Offline tooltips come from SPI_Msg by message number instead of
                ' from literal text.
                _ToolTip = SPI_Msg(6357)
                ' The bit tested for the "Indexed" row is the not-content-indexed flag. ApplyIf on
                ' this row is True when that flag is in the mask.
                m_FileAttr = FileAttributes.FILE_ATTRIBUTE_NOT_CONTENT_INDEXED
            Case RuleAttrs.Offline
                m_Name = "Offline"
                _ToolTip = SPI_Msg(6358) + SPI_Msg(6359)
                m_FileAttr = FileAttributes.FILE_ATTRIBUTE_OFFLINE
                ForceOffVisibility = Visibility.Hidden
                ForceOnVisibility = Visibility.Hidden
            Case RuleAttrs.SymLink
                ' SymLink gets a different name and tooltip for folders, but it uses the same
                ' reparse-point bit for both targets.
                If IsForFolders Then
                    m_Name = "Reparse Point"
                    _ToolTip = "The folder contains a Reparse Point or Mount Point. "
                Else
                    m_Name = "Symbolic Link"
                    _ToolTip = "The file is a Symbolic Link or contains a Reparse Point. "
                End If
                m_FileAttr = FileAttributes.FILE_ATTRIBUTE_REPARSE_POINT
                ForceOffVisibility = Visibility.Hidden
                ForceOnVisibility = Visibility.Hidden
            Case RuleAttrs.Folder
                m_Name = "Use Folder Attributes to copy empty folders"
                _ToolTip = "Include this attribute if you want empty folders to be created. You must select this option if you want to filter on other folder attributes. Folder attributes are only considered for the creation of empty folders. Folders are always created when files are copied to a destination folder. "
                m_FileAttr = FileAttributes.FILE_ATTRIBUTE_DIRECTORY
                _ExcludeIfVisibility = Visibility.Hidden
                ForceOffVisibility = Visibility.Hidden
                ForceOnVisibility = Visibility.Hidden
            ' An unknown type gets no tooltip and keeps a zero bit, so the row shows but has no
            ' effect on the rule.
            Case Else
                m_Name = "Unknown"
                _ToolTip = ""
        End Select
    End Sub
    Public ReadOnly Property Name As String
        Get
            Return m_Name
        End Get
    End Property
    Public ReadOnly Property ToolTip As String
        Get
            Return _ToolTip
        End Get
    End Property
    Public ReadOnly Property ExcludeIfVisibility As Visibility
        Get
            Return _ExcludeIfVisibility
        End Get
    End Property
    ''' <summary>
    ''' True when this row's bit is set in the include mask: IncludeAttrs, or FolderIncludeAttrs for
    ''' folder rows.
    ''' </summary>
    Public Property ApplyIf As Boolean
        Get
            ' CBool of the masked value is True for any nonzero result. If the bit is 2 and
            ' IncludeAttrs is 6, then 6 And 2 is 2, so the result is True.
            If m_IsForFolders Then Return CBool(m_ParentRule.FolderIncludeAttrs And CInt(m_FileAttr)) Else Return CBool(m_ParentRule.IncludeAttrs And CInt(m_FileAttr))
        End Get
        Set(value As Boolean)
            If m_IsForFolders Then
                If value Then
                    ' The masks change only when the bit is not already set. Setting the bit in
                    ' include also clears it from exclude. With a bit of 2, include 4 and exclude
                    ' 6, the result is include 6 and exclude 4.
                    If (m_ParentRule.FolderIncludeAttrs And CInt(m_FileAttr)) <> CInt(m_FileAttr) Then
                        m_ParentRule.FolderIncludeAttrs = CType(m_ParentRule.FolderIncludeAttrs Or CInt(m_FileAttr), Integer)
                        m_ParentRule.FolderExcludeAttrs = CType(m_ParentRule.FolderExcludeAttrs And (Not CInt(m_FileAttr)), Integer)
                    End If
                Else
                    ' Clearing include does not touch the exclude mask, so the attribute can end
                    ' up in neither mask.
                    If (m_ParentRule.FolderIncludeAttrs And CInt(m_FileAttr)) = CInt(m_FileAttr) Then m_ParentRule.FolderIncludeAttrs = CType(m_ParentRule.FolderIncludeAttrs And (Not CInt(m_FileAttr)), Integer)
                End If
            Else
                If value Then
                    If (m_ParentRule.IncludeAttrs And CInt(m_FileAttr)) <> CInt(m_FileAttr) Then
                        m_ParentRule.IncludeAttrs = CType(m_ParentRule.IncludeAttrs Or CInt(m_FileAttr), Integer)
                        m_ParentRule.ExcludeAttrs = CType(m_ParentRule.ExcludeAttrs And (Not CInt(m_FileAttr)), Integer)
                    End If
                Else
                    If (m_ParentRule.IncludeAttrs And CInt(m_FileAttr)) = CInt(m_FileAttr) Then m_ParentRule.IncludeAttrs = CType(m_ParentRule.IncludeAttrs And (Not CInt(m_FileAttr)), Integer)
                End If
            End If
            '*** update the screen
            OnProperyChanged("ExcludeIf")
            ' Both notifications are raised even when the masks did not change, for example when
            ' True is assigned to a bit that is already set.
            OnProperyChanged("ApplyIf")
        End Set
    End Property
    ''' <summary>
    ''' Mirrors ApplyIf, with the roles swapped: setting the bit in exclude clears it from include,
    ''' and clearing exclude leaves include alone.
    ''' </summary>
    Public Property ExcludeIf As Boolean
        Get
            If m_IsForFolders Then Return CBool(m_ParentRule.FolderExcludeAttrs And CInt(m_FileAttr)) Else Return CBool(m_ParentRule.ExcludeAttrs And CInt(m_FileAttr))
        End Get
        Set(value As Boolean)
            If m_IsForFolders Then
                If value Then
                    ' With a bit of 2, exclude 0 and include 2, the result is exclude 2 and
                    ' include 0. The same bit is never left set in both masks through this setter.
                    If (m_ParentRule.FolderExcludeAttrs And CInt(m_FileAttr)) <> CInt(m_FileAttr) Then
                        m_ParentRule.FolderExcludeAttrs = CType(m_ParentRule.FolderExcludeAttrs Or CInt(m_FileAttr), Integer)
                        m_ParentRule.FolderIncludeAttrs = CType(m_ParentRule.FolderIncludeAttrs And (Not CInt(m_FileAttr)), Integer)
                    End If
                Else
                    If (m_ParentRule.FolderExcludeAttrs And CInt(m_FileAttr)) = CInt(m_FileAttr) Then m_ParentRule.FolderExcludeAttrs = CType(m_ParentRule.FolderExcludeAttrs And (Not CInt(m_FileAttr)), Integer)
                End If
            Else
                If value Then
                    If (m_ParentRule.ExcludeAttrs And CInt(m_FileAttr)) <> CInt(m_FileAttr) Then
                        m_ParentRule.ExcludeAttrs = CType(m_ParentRule.ExcludeAttrs Or CInt(m_FileAttr), Integer)
                        m_ParentRule.IncludeAttrs = CType(m_ParentRule.IncludeAttrs And (Not CInt(m_FileAttr)), Integer)
                    End If
                Else
                    If (m_ParentRule.ExcludeAttrs And CInt(m_FileAttr)) = CInt(m_FileAttr) Then m_ParentRule.ExcludeAttrs = CType(m_ParentRule.ExcludeAttrs And (Not CInt(m_FileAttr)), Integer)
                End If
            End If
            '*** update the screen
            OnProperyChanged("ExcludeIf")
            OnProperyChanged("ApplyIf")
        End Set
    End Property
    ''' <summary>
    ''' Same pattern as ApplyIf on the force-on and force-off masks. Turning ForceOn on removes the
    ''' bit from ForceOffAttrs, or from FolderForceOffAttrs for folder rows.
    ''' </summary>
    Public Property ForceOn As Boolean
        Get
            If m_IsForFolders Then Return CBool(m_ParentRule.FolderForceOnAttrs And CInt(m_FileAttr)) Else Return CBool(m_ParentRule.ForceOnAttrs And CInt(m_FileAttr))
        End Get
        Set(value As Boolean)
            If m_IsForFolders Then
                If value Then
                    ' Nothing is written when the bit is already forced on. The paired force-off
                    ' bit is cleared only together with adding the force-on bit.
                    If (m_ParentRule.FolderForceOnAttrs And CInt(m_FileAttr)) <> CInt(m_FileAttr) Then
                        m_ParentRule.FolderForceOnAttrs = CType(m_ParentRule.FolderForceOnAttrs Or CInt(m_FileAttr), Integer)
                        m_ParentRule.FolderForceOffAttrs = CType(m_ParentRule.FolderForceOffAttrs And (Not CInt(m_FileAttr)), Integer)
                    End If
                Else
                    If (m_ParentRule.FolderForceOnAttrs And CInt(m_FileAttr)) = CInt(m_FileAttr) Then m_ParentRule.FolderForceOnAttrs = CType(m_ParentRule.FolderForceOnAttrs And (Not CInt(m_FileAttr)), Integer)
                End If
            Else
                If value Then
                    If (m_ParentRule.ForceOnAttrs And CInt(m_FileAttr)) <> CInt(m_FileAttr) Then
                        m_ParentRule.ForceOnAttrs = CType(m_ParentRule.ForceOnAttrs Or CInt(m_FileAttr), Integer)
                        m_ParentRule.ForceOffAttrs = CType(m_ParentRule.ForceOffAttrs And (Not CInt(m_FileAttr)), Integer)
                    End If
                Else
                    If (m_ParentRule.ForceOnAttrs And CInt(m_FileAttr)) = CInt(m_FileAttr) Then m_ParentRule.ForceOnAttrs = CType(m_ParentRule.ForceOnAttrs And (Not CInt(m_FileAttr)), Integer)
                End If
            End If
            '*** update the screen
            OnProperyChanged("ForceOn")
            ' ForceOff is also notified because the step above may have cleared its bit.
            OnProperyChanged("ForceOff")
        End Set
    End Property
    ''' <summary>
    ''' Turning ForceOff on removes the bit from the matching force-on mask. Turning it off clears
    ''' only the force-off bit.
    ''' </summary>
    Public Property ForceOff As Boolean
        Get
            If m_IsForFolders Then Return CBool(m_ParentRule.FolderForceOffAttrs And CInt(m_FileAttr)) Else Return CBool(m_ParentRule.ForceOffAttrs And CInt(m_FileAttr))
        End Get
        Set(value As Boolean)
            If m_IsForFolders Then
                If value Then
                    If (m_ParentRule.FolderForceOffAttrs And CInt(m_FileAttr)) <> CInt(m_FileAttr) Then
                        m_ParentRule.FolderForceOffAttrs = CType(m_ParentRule.FolderForceOffAttrs Or CInt(m_FileAttr), Integer)
                        m_ParentRule.FolderForceOnAttrs = CType(m_ParentRule.FolderForceOnAttrs And (Not CInt(m_FileAttr)), Integer)
                    End If
                Else
                    If (m_ParentRule.FolderForceOffAttrs And CInt(m_FileAttr)) = CInt(m_FileAttr) Then m_ParentRule.FolderForceOffAttrs = CType(m_ParentRule.FolderForceOffAttrs And (Not CInt(m_FileAttr)), Integer)
                End If
            Else
                If value Then
                    If (m_ParentRule.ForceOffAttrs And CInt(m_FileAttr)) <> CInt(m_FileAttr) Then
                        m_ParentRule.ForceOffAttrs = CType(m_ParentRule.ForceOffAttrs Or CInt(m_FileAttr), Integer)
                        m_ParentRule.ForceOnAttrs = CType(m_ParentRule.ForceOnAttrs And (Not CInt(m_FileAttr)), Integer)
                    End If
                Else
                    If (m_ParentRule.ForceOffAttrs And CInt(m_FileAttr)) = CInt(m_FileAttr) Then m_ParentRule.ForceOffAttrs = CType(m_ParentRule.ForceOffAttrs And (Not CInt(m_FileAttr)), Integer)
                End If
            End If
            '*** update the screen
            OnProperyChanged("ForceOn")
            OnProperyChanged("ForceOff")
        End Set
    End Property
    ''' <summary>
    ''' This setter raises no PropertyChanged. The constructor sets it before any binding exists, so
    ''' a later change would not reach a bound view.
    ''' </summary>
    Public Property ForceOnVisibility As Visibility
        Get
            Return _ForceOnVisibility
        End Get
        Set(value As Visibility)
            _ForceOnVisibility = value
        End Set
    End Property
    Public Property ForceOffVisibility As Visibility
        Get
            Return _ForceOffVisibility
        End Get
        Set(value As Visibility)
            _ForceOffVisibility = value
        End Set
    End Property
    ''' <summary>
    ''' Raises PropertyChanged with the given name, which is how the setters above refresh both
    ''' columns of a pair.
    ''' </summary>
    Private Sub OnProperyChanged(propname As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propname))
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
''' <summary>
''' A tree node that represents a single rule under a folder. It supports display only, and its edit
''' operations throw.
''' </summary>
Public Class DesktopRuleWrapper
    Inherits TreeObjectItem
    Private Const ModuleName As String = "DesktopRuleWrapper"
    Private m_RuleItem As DesktopRuleItem = Nothing
    ''' <summary>
    ''' ParentFolder must not be Nothing because its flags are read here. Any exception is attached
    ''' to the error report and rethrown. RuleItem is only read, even though it is passed ByRef.
    ''' </summary>
    Public Sub New(ParentFolder As TreeObjectItem, ParentDesktopFolder As DesktopFolder, ByRef RuleItem As DesktopRuleItem)
        Dim lTrace As Integer
        Try
            ' The trace handle from MELRADEXEnter is released in Finally, so the exit is recorded
            ' even when the constructor throws.
            lTrace = cSPI.MELRADEXEnter(ModuleName & "." & MethodBase.GetCurrentMethod.Name)

            m_RuleItem = RuleItem
            FolderType = TreeObjectType.RuleWrapper
            Me.ParentFolder = ParentFolder
            Me.ParentDesktopFolder = ParentDesktopFolder
            ' The endpoint and SQL-protection flags come from the parent tree folder, while the
            ' permissions come from the rule itself.
            IsSyncEndpointObject = ParentFolder.IsSyncEndpointObject
            IsSqlProtectionObject = ParentFolder.IsSqlProtectionObject
            Permissions = RuleItem.Permissions
            ' The node's path is "Rule" followed by the rule number, so rule 3 becomes "Rule3".
            PathName = "Rule" & RuleItem.RuleNumber.ToString
        Catch ex As Exception
            ' Records the exception before rethrowing it unchanged, so callers still see the
            ' original error.
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(lTrace)
        End Try
    End Sub
    Public ReadOnly Property RuleItem As DesktopRuleItem
        Get
            Return m_RuleItem
        End Get
    End Property
    ''' <summary>
    ''' Applying, completing, deleting, running a wizard and updating all throw
    ''' NotSupportedException, so callers must not route rule nodes through these operations.
    ''' </summary>
    Public Overrides Sub ApplyUpdates(Optional PassedContext As SureSyncEntities = Nothing)
        Throw New NotSupportedException
    End Sub
    Public Overrides Sub DbUpdateCompleted(UpdatePerformed As UpdateType, Optional SkipObjectChanges As Boolean = False)
        Throw New NotSupportedException
    End Sub
    Public Overrides Function DeleteItem(Optional ForceDelete As Boolean = False, Optional PassedContext As SureSyncEntities = Nothing) As Boolean
        Throw New NotSupportedException
    End Function
    Public Overrides Function RunWizard(ByRef WizNav As WizardNavigation) As Object
        Throw New NotSupportedException
    End Function
    ''' <summary>
    ''' Unlike the members that throw, this method and the two validation methods below do nothing
    ''' and return, so calls to them succeed silently.
    ''' </summary>
    Protected Overrides Sub SetOriginalValues(Optional IsNewItem As Boolean = False, Optional RaiseChangeEvents As Boolean = False)
    End Sub
    Public Overrides Function UpdateFolderItem(ArgClass As ObjectChange) As TreeObjectItem
        Throw New NotSupportedException
    End Function
    ''' <summary>
    ''' No input validation is done for rule nodes under any property tab.
    ''' </summary>
    Public Overrides Sub ValidateInput(TabType As UIPropertyTabs)
    End Sub
    Protected Overrides Sub ValidateProperty(PropName As String)
    End Sub
End Class


End Namespace
