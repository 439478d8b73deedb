' Provides a modal WPF window with several uses: picking a folder or file path on an agent
' machine, editing a root path's options, choosing a SQL Server instance, and building sub-folder
' include/exclude masks by ticking tree nodes. Each public entry point (the GetFolder overloads,
' GetSubFolders and GetSqlServer) stores its inputs in fields and sets the mode flags
' m_ProcessingGetSqlServer or m_ProcessingGetSubFolders. It then fills the agent combo and option
' boxes, calls ShowDialog, and copies the fields back only when the dialog returns True. Tree
' contents come from paged browse requests sent through the selected agent's ComServiceItem on a
' BackgroundWorker, and additions reach m_EnumeratedObjects or a node's Children on the UI thread.
' In sub-folder mode, check changes on ShellObject nodes edit a RuleMasks object whose mask text
' is mirrored in txtPath and returned, while Ok_Click validates a chosen path and records its
' server through ServerSet before closing.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports Telerik.Windows.Controls
Imports ZendaTec
Imports SPISqlLib.SPISql
Imports LandaRia
Imports ElvaVo
Imports SPIStdBaseWLib
Imports SPIComServiceSetLib
Imports QuaroTo
Imports SPILicenseLib
Imports GalbeTec
Imports WelreRix

Namespace SyncDesktop
  Partial Public Class BrowseFolderForm
    Inherits Window
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Every trace entry in this class joins this name with the method name, so GetFolder is traced
    ''' as "BrowseFolderForm.GetFolder".
    ''' </summary>
    Private Const ModuleName As String = "BrowseFolderForm"

    ''' <summary>
    ''' One row of the agent combo. LoadAgentList creates these rows, the combo's SelectedValue is
    ''' set to and read back as ServerId, and Agents_SelectionChanged and Ok_Click cast the combo's
    ''' SelectedItem to this type.
    ''' </summary>
    Public Class ServerWithService
      Public Property DisplayName As String
      Public Property ServerId As Integer
    End Class

    ''' <summary>
    ''' One entry in the SQL authentication combo. TypeCode is the combo's selected value.
    ''' </summary>
    Public Class DBAuthItem
      Public Property DisplayName As String
      Public Property TypeCode As MELRADEXEnums.SQL_DBAuthenticationCodes
    End Class

    ''' <summary>
    ''' The logons offered for a SQL server: the Windows account, a named Windows account set
    ''' with the change-logon button, or a SQL Server login.
    ''' </summary>
    Private ReadOnly Property DBAuthTypes As List(Of DBAuthItem)
      Get
        ' A new list is built on every read. GetSqlServer binds it once as the authentication
        ' combo's source, and the combo's SelectedValue is then matched against the TypeCode
        ' values of these three entries.
        Return New List(Of DBAuthItem) From {
          New DBAuthItem With {.DisplayName = "Windows Authentication", .TypeCode = MELRADEXEnums.SQL_DBAuthenticationCodes.UseWindowsAuthentication},
          New DBAuthItem With {.DisplayName = "Windows Account", .TypeCode = MELRADEXEnums.SQL_DBAuthenticationCodes.AuthWindowsAccount},
          New DBAuthItem With {.DisplayName = "SQL Server Authentication", .TypeCode = MELRADEXEnums.SQL_DBAuthenticationCodes.UseSQLAuthentication}}
      End Get
    End Property

    ''' <summary>
    ''' Carries one enumeration run into the BackgroundWorker: ShellObj and TreeItem for folder
    ''' browsing, ServerItem for SQL browsing. DoWork fills ObjectCollection and hands the same
    ''' object back as e.Result, which lets RunWorkerCompleted attach the collection and adjust the
    ''' tree item.
    ''' </summary>
    Private Class EnumerateArgs
      Public Property ShellObj As ShellObject
      Public Property TreeItem As RadTreeViewItem
      Public Property ObjectCollection As ObservableCollection(Of Object)
      Public Property ServerItem As MELRADEXServerItem
    End Class

    ''' <summary>
    ''' Agent logon credentials, kept in the form SPICrypto.Symmetric.TranslateTo produces. They are
    ''' translated back only to prefill the agent logon dialog, and AgentLogon_Click is the only
    ''' handler here that replaces them.
    ''' </summary>
    Private m_AgentEncryptUser As String = ""
    Private m_AgentEncryptPW As String = ""
    ''' <summary>
    ''' Path logon (share or FTP) credentials, also kept translated. Every TranslateTo/TranslateFrom
    ''' call in this class passes 1 for the user ID and 2 for the password, so the two must not be
    ''' swapped.
    ''' </summary>
    Private m_BrowseUserId As String = ""
    Private m_BrowsePswd As String = ""
    ''' <summary>
    ''' Zero selects the "(None)" entry that LoadFtpProfiles puts first in the profile list.
    ''' </summary>
    Private m_FtpProfileId As Integer = 0
    ''' <summary>
    ''' Bound as rcbAgents.DataContext by LoadAgentList, which unbinds it before clearing and
    ''' rebinds it after refilling.
    ''' </summary>
    Private m_ServerWithServicesCollection As ObservableCollection(Of ServerWithService) = New ObservableCollection(Of ServerWithService)
    Private m_ComService As ComServiceItem = Nothing
    Private m_SelectedServerId As Integer = -1

    ''' <summary>
    ''' When this holds a request with a non-empty id, Closed, Cancel_Click and Ok_Click send
    ''' EndServerBrowse through m_ComService before the window goes away.
    ''' </summary>
    Private m_BrowseRequest As BrowseRequest = Nothing
    ''' <summary>
    ''' Top-level tree collection: shell roots, rule roots or SQL servers depending on mode. Code
    ''' running off the UI thread adds to it only through Dispatcher.Invoke.
    ''' </summary>
    Private m_EnumeratedObjects As New ObservableCollection(Of Object)
    ''' <summary>
    ''' Created on first use in EnumerateShellInBackground and reused afterwards; WithEvents
    ''' attaches the DoWork and RunWorkerCompleted handlers declared below.
    ''' </summary>
    Private WithEvents m_EnumerateObjectThread As System.ComponentModel.BackgroundWorker = Nothing
    ''' <summary>
    ''' Once True, the archive box stays disabled in DisplayPathOptions, SetControlsWithRootPath and
    ''' rtcTabs_SelectionChanged; nothing in this class sets it back to False.
    ''' </summary>
    Private m_DisableArchive As Boolean
    Private m_EnableMonitor As Boolean
    Private m_AgentId As Integer
    Private m_ServerId As Integer
    ''' <summary>
    ''' Flag bits for the SyncSQLDBLib.RootPath entry point. DisplayPathOptions turns them into
    ''' check boxes and SetRootPathFlags(Nothing) writes the boxes back one bit at a time, so bits
    ''' with no check box keep their incoming values.
    ''' </summary>
    Private m_FolderFlags As SureSyncEnums.RootPathFlags

    Private m_PrevSelAgent As Integer
    ''' <summary>
    ''' The chosen path returned to callers. UpdateFolderPath and Ok_Click fill it, and GetSqlServer
    ''' plus two GetFolder overloads copy it out.
    ''' </summary>
    Private m_FolderPath As String
    Private m_BackgroundEnumeratorAvailable As New AutoResetEvent(True)
    ''' <summary>
    ''' Set by GetSubFolders. While True, txtPath holds a semicolon-separated mask list, so
    ''' UpdateFolderPath neither trims nor converts it, Ok_Click skips the 255-character check and
    ''' the expand button stays hidden.
    ''' </summary>
    Private m_SelectRuleSubdirs As Boolean
    ''' <summary>
    ''' The two mode flags select which branch handlers take; when both are False the window is in
    ''' plain folder-browse mode.
    ''' </summary>
    Private m_ProcessingGetSubFolders As Boolean = False 'VERSION 8.3 ENHANCEMENT
    ''' <summary>
    ''' The ProcSubfolders argument, kept so txtPath_MouseLeave can rebuild the masks with the same
    ''' sub-folder setting.
    ''' </summary>
    Private m_DoSubs As Boolean = False
    Private m_ProcessingGetSqlServer As Boolean = False  'VERSION 8.5 ENHANCEMENT
    ''' <summary>
    ''' Rebuilt by SetObjectRuleState; every user check change edits it, and its AllDirMasks text
    ''' becomes both the text box content and the GetSubFolders result.
    ''' </summary>
    Private m_clsRuleMasks As RuleMasks = Nothing 'VERSION 8.3 ENHANCEMENT
    ''' <summary>
    ''' Held True while Loaded runs, while a tree node loads on demand, and from DoWork until
    ''' RunWorkerCompleted.
    ''' </summary>
    Private m_SkipEvents As Boolean
    ''' <summary>
    ''' Manual-reset event that RunWorkerCompleted sets at the end of each enumeration; FindShellObj
    ''' resets it and then waits on it.
    ''' </summary>
    Private m_EnumCompleteEvent As New EventWaitHandle(False, EventResetMode.ManualReset)
    Private m_BrowseForSqlProtection As Boolean = False 'VERSION 8.5 Enhancement
    Public Property FTPProfileList As New ObservableCollection(Of SyncSQLDBLib.FtpProfile)
    ''' <summary>
    ''' One connected service per server, keyed by upper-case server name. LoadRootsForTree and
    ''' LoadRootsForRule fill it, and in sub-folder mode rtvFolders_LoadOnDemand takes the expanded
    ''' node's service from it.
    ''' </summary>
    Private m_BrowseServices As New Dictionary(Of String, ComServiceItem)
    ''' <summary>
    ''' When True, every browse request carries the ReturnFiles flag, so files are listed beside
    ''' folders.
    ''' </summary>
    Private m_ReturnFiles As Boolean = False
    ''' <summary>
    ''' Taken from rbBrowseLocal on each SQL browse click and turned into the LocalSqlOnly flag by
    ''' EnumerateSqlServers.
    ''' </summary>
    Private m_SQLBrowseLocalServersOnly As Boolean = True
    Private m_BusyMessage As String = ""
    ''' <summary>
    ''' While True, ShellObj_PropertyChanged ignores IsChecked changes, so check states set by code
    ''' do not rewrite the masks.
    ''' </summary>
    Private m_InternallyUpdatingCheckState As Boolean = False
    ''' <summary>
    ''' Set only by GetFolder(RootPathItem). Ok_Click skips validation for backup paths, and
    ''' rtcTabs_SelectionChanged reads its ArchiveClean value.
    ''' </summary>
    Private m_RootPath As RootPathItem = Nothing
    ''' <summary>
    ''' Text captured when the mouse enters txtPath in sub-folder mode and compared when it leaves.
    ''' </summary>
    Private m_SavedPath As String = ""

    ''' <summary>
    ''' Bits for the Options argument of GetFolder(RootPath). They are tested with And and
    ''' ForceArchive is tested first, so an Options value of 3 takes the ForceArchive branch.
    ''' </summary>
    Public Const BrowseFlag_ForceArchive As Integer = 1
    Public Const BrowseFlag_ForceNoArchive As Integer = 2

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public ReadOnly Property CredentialMsgVisibility() As Visibility '8.2 enhancement to display red font message above the User Id textbox
      Get
        If m_ProcessingGetSubFolders OrElse m_ProcessingGetSqlServer Then
          Return Visibility.Hidden
        Else
          If txtPath.Text.StartsWith("\\") OrElse txtPath.Text.ToUpperInvariant.StartsWith("FTP://") OrElse txtPath.Text.ToUpperInvariant.StartsWith("SFTP://") OrElse txtPath.Text.ToUpperInvariant.StartsWith("FTPS://") Then '7.5.1 (ADDED FTP)
            Return Visibility.Visible
          Else
            Return Visibility.Hidden
          End If
        End If
      End Get
    End Property
    ''' <summary>
    ''' Shows the expand button only for drive paths longer than three characters in plain browse
    ''' mode. For "C:\Data", Substring(1, 2) is ":\" and the length is 7, giving Visible; "C:\"
    ''' fails the length test and "\\srv\x" yields "\s", so both give Hidden.
    ''' </summary>
    Public ReadOnly Property ExpandPathVisibility() As Visibility 'VERSION 8.3 ENHANCEMENT 
      Get
        If Len(txtPath.Text) > 3 AndAlso Not m_SelectRuleSubdirs AndAlso
           Not m_ProcessingGetSqlServer AndAlso txtPath.Text.Substring(1, 2) = ":\" Then
          Return Visibility.Visible
        Else
          Return Visibility.Hidden
        End If
      End Get
    End Property

    ''' <summary>
    ''' The tab control is created by InitializeComponent, so the theme can only be applied after
    ''' that call.
    ''' </summary>
    Public Sub New()
      ' This call is required by the designer.
      Me.InitializeComponent()
      ' Add any initialization after the InitializeComponent() call.
      g_WPFThemes.SetRadTabTheme(rtcTabs)
    End Sub

    ''' <summary>
    ''' Exposes the agent list collection for binding under this property name.
    ''' </summary>
    Public ReadOnly Property ServersWithSevice As ObservableCollection(Of ServerWithService)
      Get
        Return m_ServerWithServicesCollection
      End Get
    End Property
    Public ReadOnly Property ProcessingGetSubFolders As Boolean
      Get
        Return m_ProcessingGetSubFolders
      End Get
    End Property

    ''' <summary>
    ''' Raises a change only when the text really differs; BusyTaskMessage_Updated turns the bound
    ''' text into the busy indicator state, so setting "" clears the indicator.
    ''' </summary>
    Public Property BusyMessage() As String
      Get
        Return m_BusyMessage
      End Get
      Set(ByVal value As String)
        If value <> m_BusyMessage Then
          m_BusyMessage = value
          OnWinPropertyChanged("BusyMessage")
        End If
      End Set
    End Property
    ''' <summary>
    ''' SQL-instance mode. It hides the options tab, shows the SQL tab and binds the tree to a
    ''' sorted view of m_EnumeratedObjects. On OK it writes every ByRef argument back and returns
    ''' True; on cancel it returns False and leaves the arguments as they were. Unlike the GetFolder
    ''' overloads, it rethrows an exception after reporting it.
    ''' </summary>
    Public Function GetSqlServer(ByRef AgentUserId As String, ByRef AgentPassword As String, _
             ByRef AuthType As MELRADEXEnums.SQL_DBAuthenticationCodes, ByRef DbUserId As String, _
             ByRef DbPassword As String, ByRef SqlInstance As String, ByRef AgentId As Integer, _
             ByRef ServerId As Integer, Optional ByVal LockAgentCombo As Boolean = False) As Boolean
      Dim TraceId As Integer

      Try
        TraceId = cSPI.MELRADEXEnter(ModuleName & ".GetSqlServer", MELRADEXBase.EnterExitTraceLevels.Normal)

        Me.Icon = Globals.g_MainIcon
        m_AgentId = AgentId
        m_ServerId = ServerId
        m_AgentEncryptUser = AgentUserId
        m_AgentEncryptPW = AgentPassword

        m_BrowseUserId = DbUserId
        m_BrowsePswd = DbPassword
        Me.Title = SPI_Msg(5888)
        ' Set before the dialog opens so LoadOnDemand, ItemSelected, DoWork and Ok_Click take
        ' their SQL branches.
        m_ProcessingGetSqlServer = True
        tabOptions.Visibility = Visibility.Hidden
        tabSQLServer.Visibility = Visibility.Visible
        lblPath.Content = SPI_Msg(5889) '"SQL Server"
        txtPath.Text = SqlInstance
        spSQLBrowseType.Visibility = Visibility.Visible
        ' Servers arrive in whatever order the browse returns them; the view sorts them by
        ' DisplayName without reordering the underlying collection.
        Dim sortedSQLServers As New CollectionViewSource()
        sortedSQLServers.Source = m_EnumeratedObjects
        sortedSQLServers.SortDescriptions.Add(New System.ComponentModel.SortDescription("DisplayName", ListSortDirection.Ascending))
        rtvFolders.ItemsSource = sortedSQLServers.View

        If LockAgentCombo Then rcbAgents.IsEnabled = False
        comboSourceAuthOption.ItemsSource = DBAuthTypes
        ' NotApplicable is mapped to a concrete code before being selected in the combo and before
        ' being handed back to the caller.
        If AuthType = MELRADEXEnums.SQL_DBAuthenticationCodes.NotApplicable Then
          AuthType = MELRADEXEnums.SQL_DBAuthenticationCodes.SQLAuthentication
        End If
        comboSourceAuthOption.SelectedValue = AuthType

        ' AgentId goes in ByRef, so a 0 passed by the caller becomes the local agent's ServerId
        ' when LoadAgentList finds one.
        LoadAgentList(AgentId) 'gotta default to the Archive
        ' ShowDialog returns a nullable Boolean; "<> True" treats both False and Nothing as a
        ' cancel, and the ByRef arguments are not touched in that case.
        If Me.ShowDialog <> True Then
          Exit Function
        End If
        DbUserId = m_BrowseUserId
        DbPassword = m_BrowsePswd
        AgentId = m_AgentId
        ServerId = m_ServerId
        AgentUserId = m_AgentEncryptUser
        AgentPassword = m_AgentEncryptPW
        ' The authentication choice is read from the combo itself, since no field keeps it.
        AuthType = comboSourceAuthOption.SelectedValue
        SqlInstance = m_FolderPath
        GetSqlServer = True
      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        ' Rethrown after reporting, so the caller sees the failure; Finally still writes the trace
        ' exit.
        Throw
      Finally

        cSPI.MELRADEXExit(TraceId)
      End Try
    End Function
    ''' <summary>
    ''' Plain path browse. On OK only FolderPath, AgentId and ServerId go back and the result is
    ''' True; on cancel or error the result is False, and errors are reported but not rethrown.
    ''' </summary>
    Public Function GetFolder(ByRef AgentId As Integer, ByRef ServerId As Integer, ByRef AgentUserId As String, ByRef AgentPassword As String, _
                              ByRef FolderPath As String, IsSqlProtection As Boolean, LockAgentCombo As Boolean, Optional ReturnFiles As Boolean = False) As Boolean
      Dim TraceId As Integer

      Try
        TraceId = cSPI.MELRADEXEnter(ModuleName & ".GetFolder", MELRADEXBase.EnterExitTraceLevels.Normal)

        Me.Icon = Globals.g_MainIcon
        m_ReturnFiles = ReturnFiles
        If ReturnFiles Then Me.Title = SPI_Msg(5890)
        m_BrowseForSqlProtection = IsSqlProtection '8.5 Enhancement

        If LockAgentCombo Then rcbAgents.IsEnabled = False
        ' SQL protection paths have no root options, so the options tab is hidden for them.
        If IsSqlProtection Then tabOptions.Visibility = Visibility.Hidden
        tabSQLServer.Visibility = Visibility.Hidden 'no browsing for SQL server here
        m_AgentId = AgentId
        m_ServerId = ServerId
        m_AgentEncryptUser = AgentUserId
        m_AgentEncryptPW = AgentPassword

        LoadAgentList(AgentId) 'gotta default to the Archive
        txtPath.Text = FolderPath
        If Me.ShowDialog <> True Then
          Exit Function
        End If
        ' The path comes from the text box, which Ok_Click has rewritten through
        ' UpdateFolderPath(True) before the dialog closes.
        FolderPath = txtPath.Text
        AgentId = m_AgentId
        ServerId = m_ServerId
        GetFolder = True
      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      Finally

        cSPI.MELRADEXExit(TraceId)
      End Try
    End Function

    ''' <summary>
    ''' Edits a RootPathItem in place. On OK it copies back the path, path and agent credentials,
    ''' monitoring, FTP profile and agent/server ids, then the option flags; on cancel or error the
    ''' item is left unchanged and the result is False.
    ''' </summary>
    Public Function GetFolder(ByVal RootPath As RootPathItem, ByVal LockAgentCombo As Boolean, Optional ByVal ReturnFiles As Boolean = False) As Boolean
      Dim TraceId As Integer

      Try
        TraceId = cSPI.MELRADEXEnter(ModuleName & ".GetFolder", MELRADEXBase.EnterExitTraceLevels.Normal)

        Me.Icon = Globals.g_MainIcon
        m_ReturnFiles = ReturnFiles
        If ReturnFiles Then
          Me.Title = SPI_Msg(5890)
        End If

        m_RootPath = RootPath
        m_BrowseForSqlProtection = RootPath.IsSqlProtectionObject '8.5 Enhancement

        If LockAgentCombo Then rcbAgents.IsEnabled = False
        If RootPath.IsSqlProtectionObject Then tabOptions.Visibility = Visibility.Hidden
        tabSQLServer.Visibility = Visibility.Hidden 'no browsing for SQL server here
        m_AgentId = RootPath.AgentId
        m_ServerId = RootPath.ServerId
        m_AgentEncryptUser = RootPath.AgentReg1
        m_AgentEncryptPW = RootPath.AgentReg2
        m_BrowseUserId = RootPath.FtpRegister1
        m_BrowsePswd = RootPath.FtpRegister2
        m_EnableMonitor = RootPath.EnableMonitoring
        m_FtpProfileId = RootPath.FtpProfileId '7.5 Enhancement

        m_PrevSelAgent = -2

        ' An existing root that is not an archive path cannot become one here, so the archive box
        ' is locked; new items and existing archive paths stay editable.
        If Not RootPath.IsNewItem AndAlso Not RootPath.IsArchivePath Then
          m_DisableArchive = True
        End If
        ' Backup paths get no option boxes and no FTP grid, and Ok_Click accepts their text
        ' without validating it.
        If RootPath.IsBackupPath Then
          panelCkBoxes.Visibility = Visibility.Hidden
          ftpGrid.Visibility = Visibility.Hidden
        End If

        txtPath.Text = RootPath.ObjectName
        ' m_AgentId is passed ByRef, so a 0 here becomes the local agent's id before the item's
        ' controls are filled.
        LoadAgentList(m_AgentId) 'gotta default to the Archive
        ' Runs after the text is set, because it tests the text for an FTP prefix and rewrites it
        ' without a trailing backslash.
        SetControlsWithRootPath(RootPath)
        If Me.ShowDialog <> True Then
          Exit Function
        End If
        RootPath.ObjectName = m_FolderPath
        RootPath.FtpRegister1 = m_BrowseUserId
        RootPath.FtpRegister2 = m_BrowsePswd
        RootPath.EnableMonitoring = m_EnableMonitor
        RootPath.FtpProfileId = m_FtpProfileId

        RootPath.AgentId = m_AgentId
        RootPath.ServerId = m_ServerId
        RootPath.AgentReg1 = m_AgentEncryptUser
        RootPath.AgentReg2 = m_AgentEncryptPW
        ' Flags are taken last so they reflect the final check-box states when the dialog closed.
        Call SetRootPathFlags(RootPath)
        Return True
      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      Finally

        cSPI.MELRADEXExit(TraceId)
      End Try
    End Function


    ''' <summary>
    ''' Fills the credential box, the path label and every option box from a RootPathItem;
    ''' DisplayPathOptions does the same job from m_FolderFlags for the other GetFolder overload.
    ''' </summary>
    Private Sub SetControlsWithRootPath(ByVal RootPath As RootPathItem)
      Try
        ' Shows the decoded path user. When none is stored, FTP roots show the anonymous text, a
        ' stored password with no user shows the known-to-agent text, and otherwise the box is
        ' left empty.
        txtUserId.Text = SPICrypto.Symmetric.TranslateFrom(m_BrowseUserId, 1)
        If String.IsNullOrEmpty(txtUserId.Text) Then
          If RootPath.IsFtp Then
            txtUserId.Text = SPI_Msg(385) 'anonymous
          ElseIf Not String.IsNullOrEmpty(SPICrypto.Symmetric.TranslateFrom(m_BrowsePswd, 2)) Then
            txtUserId.Text = SPI_Msg(1009) 'Known to agent
          Else
            txtUserId.Text = ""
          End If
        End If

        ' Restore jobs lock the archive box checked and disable it for the rest of the dialog
        ' through m_DisableArchive.
        If RootPath.ParentJobItem IsNot Nothing AndAlso RootPath.ParentJobItem.IsRestore Then
          If RootPath.IsArchivePath Then
            chkArchive.IsChecked = True
            chkArchive.IsEnabled = False
            m_DisableArchive = True
          Else
            chkArchive.IsChecked = True
            chkArchive.IsEnabled = False
            m_DisableArchive = True
          End If
        End If
        ' The archive-clean box only appears with archive checked, and it is cleared whenever it
        ' is not shown.
        If chkArchive.IsChecked = True Then
          chkArchiveClean.Visibility = Visibility.Visible
        End If
        If Not chkArchiveClean.IsVisible Then
          chkArchiveClean.IsChecked = False
        End If
        Dim AccessText As New AccessText
        AccessText.Text = SPI_Msg(5891)
        lblPath.Content = AccessText '"Roots (separate multiple roots with a semicolon)"
        txtPath.MaxLength = 260
        ' Len used as a condition is True for any non-zero length, so an empty or Nothing
        ' ObjectName keeps the text already set.
        If Len(RootPath.ObjectName) Then txtPath.Text = cSPI.MELRADEX_NoBackslashAtEnd(RootPath.ObjectName, "")    'WAS NOT INITALIZING TEXTBOX PROPERLY TO PROPERLY DISPLAY FOLDER IN JOBS GRID BROWSE
        chkCreateFolder.IsChecked = RootPath.CreateRoot
        ' Archive box cases: without an archive license it is hidden, unchecked and locked for
        ' good; for an FTP path it is visible but unchecked and disabled; otherwise it takes the
        ' item's archive state and is enabled unless m_DisableArchive is set.
        If Not cSyncLicense.ArchiveLicense Then
          chkArchive.Visibility = Visibility.Hidden '7/13/11 Enhancement 
          chkArchive.IsChecked = False              '7/13/11 Enhancement
          m_DisableArchive = True
        ElseIf txtPath.Text.StartsWith("ftp:", StringComparison.CurrentCultureIgnoreCase) Then    '7.5.1 (an FTP path cannot archive to an FTP path)
          chkArchive.Visibility = Visibility.Visible              '7/13/11 Enhancement 
          chkArchive.IsChecked = False              '7/13/11 Enhancement
          chkArchive.IsEnabled = False
        Else
          chkArchive.Visibility = Visibility.Visible
          chkArchive.IsChecked = RootPath.IsArchivePath
          If Not m_DisableArchive Then
            chkArchive.IsEnabled = True
          Else
            chkArchive.IsEnabled = False '7/13/11 Enhancement 
          End If
        End If
        chkMonitorDir.IsChecked = RootPath.EnableMonitoring
        ' FTP roots keep the monitor box visible but unchecked and disabled; SetRootPathFlags also
        ' turns monitoring off for FTP text when saving.
        If RootPath.IsFtp Then
          chkMonitorDir.Visibility = Visibility.Visible   'can't monitor ftp directories             
          chkMonitorDir.IsChecked = False
          chkMonitorDir.IsEnabled = False
        End If
        chkPermissions.IsChecked = RootPath.CopyPermissions
        chkVerifyVolChange.IsChecked = RootPath.SuprsVolCheck
        chkFtpPathAbsolute.IsChecked = RootPath.FtpPathIsAbsolute
        chkCopyCreated.IsChecked = RootPath.CopyCreated
        chkIgnoreCase.IsChecked = RootPath.IgnoreCase
        chkSymLinkCheck.IsChecked = RootPath.ValidateSymbolicLinks
        ' Archiving forces copy-created on and locks it, matching the rule SetRootPathFlags
        ' applies when saving.
        If chkArchive.IsChecked = True Then 'compress/erase cannot archive new/updated files. The network hates it! Requires a massive write to the HD for each batch.
          chkCopyCreated.IsChecked = True
          chkCopyCreated.IsEnabled = False
        End If
        chkArchiveClean.Visibility = Visibility.Hidden
        If chkArchive.IsChecked = True Then
          chkArchiveClean.Visibility = Visibility.Visible
        End If
        If chkArchive.Visibility <> Visibility.Collapsed Then
          chkArchiveClean.IsChecked = False
        End If

        ' FTP profiles are loaded only on the SureSync tab and only when the SureSync license
        ' counts servers or workstations above zero; otherwise the FTP grid is hidden and
        ' m_FtpProfileId passes through unchanged.
        If g_SelectedRibbonTab = MainWindow.SelectedTabType.SureSync AndAlso
           (cSPILicense.LicenseSummary(MELRADEXBase.ProductIds.SureSync).Servers > 0 OrElse
            cSPILicense.LicenseSummary(MELRADEXBase.ProductIds.SureSync).Workstations > 0) Then
          LoadFtpProfiles()
        Else
          ftpGrid.Visibility = Visibility.Hidden
        End If
      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      End Try
    End Sub

    ''' <summary>
    ''' used when new or editing existing rootpath via rootpath grid
    ''' </summary>
    ''' <param name="RootInfo"></param>
    ''' <param name="AgentUserId"></param>
    ''' <param name="AgentPassword"></param>
    ''' <param name="Options"></param>
    ''' <param name="ParentForm"></param>
    ''' <returns></returns>
    Public Function GetFolder(ByVal RootInfo As SyncSQLDBLib.RootPath, ByRef AgentUserId As String, ByRef AgentPassword As String, _
                              ByRef Options As Integer, ByVal ParentForm As System.Windows.Window) As Boolean
      Dim TraceId As Integer

      Try
        TraceId = cSPI.MELRADEXEnter(ModuleName & ".GetFolder", MELRADEXBase.EnterExitTraceLevels.Normal)

        Me.Icon = Globals.g_MainIcon

        ' Leaves sub-folder mode and tells bindings, so the credential notice is worked out for
        ' path mode.
        m_ProcessingGetSubFolders = False 'VERSION 8.3 ENHANCEMENT 
        OnWinPropertyChanged("CredentialMsgVisibility") 'VERSION 8.3 ENHANCEMENT 
        tabSQLServer.Visibility = Visibility.Hidden 'no browsing for SQL server here

        m_BrowseUserId = RootInfo.FtpRegister1
        m_BrowsePswd = RootInfo.FtpRegister2
        m_EnableMonitor = RootInfo.EnableMonitoring
        m_FtpProfileId = RootInfo.FtpProfileID '7.5 Enhancement
        m_AgentId = RootInfo.AgentId
        m_ServerId = RootInfo.ServerId
        ' Copied so DisplayPathOptions can read the incoming flags and SetRootPathFlags can update
        ' them.
        m_FolderFlags = RootInfo.Flags
        ' If(x, "") turns a Nothing credential into an empty string, so later string handling
        ' never sees Nothing.
        m_AgentEncryptUser = If(AgentUserId, "")
        m_AgentEncryptPW = If(AgentPassword, "")

        m_PrevSelAgent = -2

        ' RootInfo.AgentId is a property passed ByRef, and VB copies the value back after the
        ' call, so a 0 agent id on RootInfo becomes the local agent's id before the dialog even
        ' opens.
        LoadAgentList(RootInfo.AgentId) 'gotta default to the Archive

        ' Same placeholder rule as SetControlsWithRootPath, except that the FTP test here looks at
        ' the "ftp:" prefix of the path text.
        txtUserId.Text = SPICrypto.Symmetric.TranslateFrom(m_BrowseUserId, 1)
        If String.IsNullOrEmpty(txtUserId.Text) Then
          If RootInfo.Path.StartsWith("ftp:", StringComparison.CurrentCultureIgnoreCase) Then
            txtUserId.Text = SPI_Msg(385) 'anonymous
          ElseIf Not String.IsNullOrEmpty(SPICrypto.Symmetric.TranslateFrom(m_BrowsePswd, 2)) Then
            txtUserId.Text = SPI_Msg(1009) 'Known to agent
          Else
            txtUserId.Text = ""
          End If
        End If
        ' Either bit locks the archive box checked and disabled and sets m_DisableArchive; when
        ' both are set, the first test decides.
        If (Options And BrowseFlag_ForceArchive) <> 0 Then
          chkArchive.IsChecked = True
          chkArchive.IsEnabled = False
          m_DisableArchive = True
        ElseIf (Options And BrowseFlag_ForceNoArchive) <> 0 Then
          chkArchive.IsChecked = True
          chkArchive.IsEnabled = False
          m_DisableArchive = True
        End If
        ' The archive-clean box shows only while archive is checked and is cleared when hidden.
        If chkArchive.IsChecked = True Then
          chkArchiveClean.Visibility = Visibility.Visible
        End If
        If Not chkArchiveClean.IsVisible Then
          chkArchiveClean.IsChecked = False
        End If
        Dim AccessText As New AccessText
        AccessText.Text = SPI_Msg(5891)
        lblPath.Content = AccessText '"Roots (separate multiple roots with a semicolon)"
        txtPath.MaxLength = 260
        ' Only a non-empty path replaces the text, with any trailing backslash removed.
        If Len(RootInfo.Path) Then txtPath.Text = cSPI.MELRADEX_NoBackslashAtEnd(RootInfo.Path, "")    'WAS NOT INITALIZING TEXTBOX PROPERLY TO PROPERLY DISPLAY FOLDER IN JOBS GRID BROWSE

        ' Runs after the path text is set because it tests that text for an FTP prefix.
        DisplayPathOptions()

        ' Making ParentForm the owner keeps the dialog modal over it.
        Me.Owner = ParentForm
        If Me.ShowDialog = True Then
          RootInfo.Path = m_FolderPath
          RootInfo.FtpRegister1 = m_BrowseUserId
          RootInfo.FtpRegister2 = m_BrowsePswd
          RootInfo.EnableMonitoring = m_EnableMonitor
          RootInfo.FtpProfileID = m_FtpProfileId

          RootInfo.AgentId = m_AgentId
          RootInfo.ServerId = m_ServerId
          ' SetRootPathFlags(Nothing) writes the check boxes into m_FolderFlags, which is copied
          ' to RootInfo.Flags only afterwards, so the two steps must stay in this order.
          Call SetRootPathFlags(Nothing)
          RootInfo.Flags = m_FolderFlags

          ' The agent credentials go back to the caller even when AgentLogon_Click did not change
          ' them.
          AgentUserId = m_AgentEncryptUser  'VERSION 8.2.1 BUG FIX 
          AgentPassword = m_AgentEncryptPW  'VERSION 8.2.1 BUG FIX 

          'VERSION 8.3 to put entities into state of UPDATED when changes were made in Browse window - BUG FIX
          RootInfo.AlterDate = Date.UtcNow
          RootInfo.AlterUser = SPIBaseW.UserAndMachineNames
          ' A log entry is written only when the log is active.
          If cSPI.cMELRADEXLog.LogIsActive Then
            With RootInfo
              cSPI.cMELRADEXLog.InsertMsg($"RootPath={ .Path}, AgentId={ .AgentId }, ServerId={ .ServerId }", True, True)
            End With
          End If

          Return True
        End If
      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      Finally

        cSPI.MELRADEXExit(TraceId)
      End Try
    End Function

    ''' <summary>
    ''' Sets up this window when used to view/edit Sync folder rules
    ''' </summary>
    ''' <param name="SubFolderList"></param>
    ''' <returns></returns>
    Public Function GetSubFolders(ByRef SubFolderList As String,
                                  ByVal Paths() As SyncSQLDBLib.RootPath, ByVal Agents() As Integer,
                                  ByVal ParentForm As System.Windows.Window, ProcSubfolders As Boolean) As Boolean

      Dim TraceId As Integer

      Try
        TraceId = cSPI.MELRADEXEnter(ModuleName & ".GetSubFolders", MELRADEXBase.EnterExitTraceLevels.Normal)

        Me.Icon = Globals.g_MainIcon

        ' Remembered so typed mask edits can later be rebuilt with the same sub-folder setting.
        m_DoSubs = ProcSubfolders
        m_ProcessingGetSubFolders = True 'VERSION 8.3 ENHANCEMENT 
        OnWinPropertyChanged("ProcessingGetSubFolders") 'VERSION 8.3 ENHANCEMENT 
        OnWinPropertyChanged("CredentialMsgVisibility") 'VERSION 8.3 ENHANCEMENT 
        ' Puts UpdateFolderPath, Ok_Click and the expand button into mask mode, where the text is
        ' a mask list.
        m_SelectRuleSubdirs = True
        tabSQLServer.Visibility = Visibility.Hidden 'no browsing for SQL server here
        ' Clears earlier entries so only the roots loaded below appear.
        m_EnumeratedObjects.Clear()

        Me.Title = SPI_Msg(1319)
        Dim AccessText As New AccessText
        AccessText.Text = SPI_Msg(5892)
        lblPath.Content = AccessText '"Enter subfolder(s) to be NOT processed (separate multiple folders with a semicolon)."
        ' A MaxLength of 0 means no length limit on a WPF TextBox, so long mask lists fit.
        txtPath.MaxLength = 0
        tabOptions.Visibility = Visibility.Hidden
        ' The roots already fix the agents, so the agent combo and its label are hidden.
        rcbAgents.Visibility = Visibility.Hidden
        lblAgents.Visibility = Visibility.Hidden
        ' If a service reconnect fails while loading roots, the method returns False without
        ' showing the dialog.
        If Not LoadRootsForRule(Paths, Agents) Then Exit Function
        txtPath.MaxLength = 0
        ' An empty list starts as a single backslash, the root itself.
        If Len(SubFolderList) Then
          txtPath.Text = SubFolderList
        Else
          txtPath.Text = "\"
        End If
        ' Sets the tree's check states from the starting text before the dialog opens.
        SetObjectRuleState(txtPath.Text, ProcSubfolders)

        Me.Owner = ParentForm
        If Me.ShowDialog() = True Then
          ' The result comes from the mask object, not the text box; a typed edit reaches the
          ' masks only through txtPath_MouseLeave, or when a later check change rewrites the text.
          SubFolderList = m_clsRuleMasks.AllDirMasks
          Return True
        End If
      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      Finally
        cSPI.MELRADEXExit(TraceId)
      End Try
    End Function

    ''' <summary>
    ''' Same flow as the array overload, with the roots taken from RootPathItem objects through
    ''' LoadRootsForTree.
    ''' </summary>
    Public Function GetSubFolders(ByRef SubFolderList As String,
                                  ByVal RootPaths As List(Of RootPathItem), ByVal ParentForm As System.Windows.Window, ProcSubfolders As Boolean) As Boolean

      Dim TraceId As Integer

      Try
        TraceId = cSPI.MELRADEXEnter(ModuleName & ".GetSubFolders", MELRADEXBase.EnterExitTraceLevels.Normal)

        Me.Icon = Globals.g_MainIcon

        m_DoSubs = ProcSubfolders
        m_ProcessingGetSubFolders = True 'VERSION 8.3 ENHANCEMENT 
        OnWinPropertyChanged("ProcessingGetSubFolders") 'VERSION 8.3 ENHANCEMENT 
        OnWinPropertyChanged("CredentialMsgVisibility") 'VERSION 8.3 ENHANCEMENT 
        m_SelectRuleSubdirs = True
        tabSQLServer.Visibility = Visibility.Hidden 'no browsing for SQL server here
        m_EnumeratedObjects.Clear()

        Me.Title = SPI_Msg(1319)
        Dim AccessText As New AccessText
        AccessText.Text = SPI_Msg(5892)
        lblPath.Content = AccessText '"Enter subfolder(s) to be NOT processed (separate multiple folders with a semicolon)."
        txtPath.MaxLength = 0
        tabOptions.Visibility = Visibility.Hidden
        rcbAgents.Visibility = Visibility.Hidden
        lblAgents.Visibility = Visibility.Hidden
        ' A False result from LoadRootsForTree ends the call with False and no dialog.
        If Not LoadRootsForTree(RootPaths) Then Exit Function
        txtPath.MaxLength = 0
        If Len(SubFolderList) Then
          txtPath.Text = SubFolderList
        Else
          txtPath.Text = "\"
        End If
        SetObjectRuleState(txtPath.Text, ProcSubfolders)

        Me.Owner = ParentForm
        If Me.ShowDialog() = True Then
          ' Returns the masks held by m_clsRuleMasks, which check changes keep in step with the
          ' tree.
          SubFolderList = m_clsRuleMasks.AllDirMasks
          Return True
        End If
      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      Finally
        cSPI.MELRADEXExit(TraceId)
      End Try
    End Function

    Public Function LoadRootsForTree(ByVal RootPaths As List(Of RootPathItem)) As Boolean
#Region "VERSION 8.5 FUNCTION"

      ' Works in two passes. The first connects one service per distinct server and reports agents
      ' whose service is missing or cannot connect; the second tests each root through its
      ' server's service and adds to the tree only roots the test reports as completed. It returns
      ' True when both passes finish, and False after a reconnect failure or an exception.
      Dim TraceId As Integer = 0
      Try
        'VERSION 8.5 FUNCTION
        TraceId = cSPI.MELRADEXEnter(ModuleName & ".LoadRootsForTree", MELRADEXBase.EnterExitTraceLevels.Normal)

        Dim clsPathInfo As MELRADEXPathInfo
        Dim clsComService As ComServiceItem
        Dim Msg As String

        'Browse only for the unique set of computer/service objects
        m_BrowseServices.Clear()
        ' A server whose service is missing or does not connect is never added to the dictionary,
        ' so each of its roots reaches this point again and raises its own alert.
        For Each RootPath In RootPaths
          With ServerSet(RootPath.AgentId)
            If Not m_BrowseServices.ContainsKey(.ServerName.ToUpperInvariant) Then
              clsComService = .ComService 'If there's no service for the agent, browse the entire path and provide an error message
              If clsComService Is Nothing Then
                Msg = .DisplayName
                If String.IsNullOrEmpty(Msg) Then Msg = .ServerName
                '"Unable to connect to FileIO access point for {0}. Host server may not be enabled as a source agent. "
                DisplayAlert(String.Format(SPI_Msg(4529), Msg), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
              Else
                Dim Ex As MELRADEXException = Nothing
                If Not clsComService.FileIOConnectToService(Ex) Then
                  Msg = .DisplayName
                  If String.IsNullOrEmpty(Msg) Then Msg = .ServerName
                  '"Unable to connect to FileIO access point for {0}. {1}"
                  DisplayAlert(String.Format(SPI_Msg(5066), Msg, Ex.Message), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Else
                  m_BrowseServices.Add(clsComService.ComServerNameUpper, clsComService)
                  ' The first connected service becomes m_ComService, and a later service on the
                  ' local machine replaces it.
                  If m_ComService Is Nothing Then
                    m_ComService = clsComService
                  ElseIf clsComService.OnLocalMachine Then
                    m_ComService = clsComService
                  End If
                End If
              End If
            End If
          End With
        Next

        Dim imgFolder = DirectCast(Application.Current.Resources("RelationsIcon"), Viewbox)

        'Now put the root folders in the treeview
        clsPathInfo = New MELRADEXPathInfo
        Dim sRoot As String, sFtpUserId As String, sFtpUserPw As String
        ' Each root is looked up in the dictionary by server name; roots whose server has no
        ' connected service are skipped without a message.
        For Each RootPath In RootPaths
          sRoot = "\"
          sFtpUserId = ""
          sFtpUserPw = ""
          sRoot = RootPath.ObjectName
          sFtpUserId = RootPath.FtpRegister1
          sFtpUserPw = RootPath.FtpRegister2

          With ServerSet(RootPath.AgentId)
            Dim bServiceAvail As ComServiceItem = Nothing
            If Not m_BrowseServices.TryGetValue(.ServerName.ToUpperInvariant, bServiceAvail) Then
              'No service => no browse
            Else
              Dim ex As MELRADEXException = Nothing
              ' A failed reconnect stops the whole load and returns False, so no dialog is shown.
              If Not bServiceAvail.FileIOConnectToService(ex) Then
                DisplayAlert(SPI_Msg(4531) & ex.Message, Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Exit Function
              End If

              With ServerSet(RootPath.ServerId)
                Dim ex2 As MELRADEXException = Nothing
                ' Resolves the root to full path information using the agent's network type, name,
                ' privileges and credentials; any error leaves the root out of the tree.
                clsPathInfo = bServiceAvail.GetFilePathInfo(cSPI.MELRADEX_BackslashAtEnd(sRoot, "\"), False, True, False, 0,
                                                            .NetType, .ServerName, .PrivilegesNeeded, .AgentReg1, .AgentReg2, ex2)
                If ex2 Is Nothing Then
                  ' A one-path TestRootPath request, carrying the root's FTP credentials, checks
                  ' that the root is reachable before it is shown.
                  Dim Req As New FileTaskRequest(1)
                  Req.AgentReg1 = .AgentReg1
                  Req.AgentReg2 = .AgentReg2
                  Req.ComServerName = bServiceAvail.ComServerName
                  Req.ComServiceAccessName = bServiceAvail.AccessName
                  Req.FileAction = FileTaskRequest.ActionRequests.TestRootPath
                  Req.IsFolder = True
                  With Req.ActionPaths(0)
                    .ActionResult = ActionPath.ActionResults.ToDo
                    .AgentReg1 = ServerSet(RootPath.ServerId).AgentReg1
                    .AgentReg2 = ServerSet(RootPath.ServerId).AgentReg2
                    .ComServerName = bServiceAvail.ComServerName
                    .ComServiceAccessName = bServiceAvail.AccessName
                    .RootPath = clsPathInfo.FullPath

                    .PathUserId = sFtpUserId
                    .PathPassword = sFtpUserPw
                  End With
                  Dim ex3 As MELRADEXException = Nothing
                  If Not bServiceAvail.FileIOConnectToService(ex3) Then
                    DisplayAlert(SPI_Msg(4531) & ex3.Message, Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                    Exit Function
                  End If


                  Dim UseFtpDirs As Boolean = clsPathInfo.IsUNC

                  ' Synchronous request with a 60000 ms timeout, so an unreachable root can block
                  ' the UI thread for up to a minute.
                  Dim reply = bServiceAvail.FileIOFileTaskRequest(Req, True, 60000)
                  ' Only a Completed result adds the root; any other outcome leaves it out without
                  ' a message.
                  If reply.ActionPaths(0).ActionResult = ActionPath.ActionResults.Completed Then
                    Dim RootShellObj As New ShellObject
                    RootShellObj.Attributes = 0
                    ' The node text joins server and root, for example "[HOST] D:\Data"; ParseName
                    ' keeps the bare root for mask and path matching.
                    RootShellObj.DisplayName = String.Format("[{0}] {1}", bServiceAvail.ComServerName, sRoot)
                    RootShellObj.ParseName = sRoot
                    RootShellObj.ServerIdx = ServerSet(RootPath.AgentId).ServerId
                    RootShellObj.NotFromShell = False
                    RootShellObj.ItemImage = Nothing

                    ' Lets ticking a root edit the masks through ShellObj_PropertyChanged.
                    AddHandler RootShellObj.PropertyChanged, AddressOf ShellObj_PropertyChanged

                    m_EnumeratedObjects.Add(RootShellObj)
                  End If
                End If
              End With
            End If
          End With
        Next

        LoadRootsForTree = True
      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      Finally

        cSPI.MELRADEXExit(TraceId)
      End Try
#End Region
    End Function
#Region "Original Function"
    ''' <summary>
    ''' Array form of LoadRootsForTree. RootFolders(i) is paired with RootAgents(i), so RootAgents
    ''' needs at least as many entries as RootFolders; a Nothing entry in RootFolders is treated as
    ''' the root "\" with no FTP credentials. Returns False when either array is Nothing or when a
    ''' reconnect fails.
    ''' </summary>
    Public Function LoadRootsForRule(ByRef RootFolders() As SyncSQLDBLib.RootPath, ByRef RootAgents() As Integer) As Boolean
      Dim TraceId As Integer
      Dim pi As MELRADEXPathInfo
      Dim bService As ComServiceItem
      Dim Msg As String

      Try
        TraceId = cSPI.MELRADEXEnter(ModuleName & ".LoadRootsForRule", MELRADEXBase.EnterExitTraceLevels.Normal)

        ' Nothing for either array gives False, and GetSubFolders then closes without showing the
        ' dialog.
        If RootFolders Is Nothing OrElse RootAgents Is Nothing Then Exit Function

        'Browse only for the unique set of computer/service objects
        m_BrowseServices.Clear()
        ' First pass connects one service per distinct server; a missing or unreachable service
        ' raises an alert and is left out of the dictionary.
        For i As Integer = 0 To RootAgents.Length - 1
          With ServerSet(RootAgents(i))
            If Not m_BrowseServices.ContainsKey(.ServerName.ToUpperInvariant) Then
              bService = .ComService 'If there's no service for the agent, browse the entire path and provide an error message
              If bService Is Nothing Then
                Msg = .DisplayName
                If String.IsNullOrEmpty(Msg) Then Msg = .ServerName
                '"Unable to connect to FileIO access point for {0}. Host server may not be enabled as a source agent. "
                DisplayAlert(String.Format(SPI_Msg(4529), Msg), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
              Else
                Dim Ex As MELRADEXException = Nothing
                If Not bService.FileIOConnectToService(Ex) Then
                  Msg = .DisplayName
                  If String.IsNullOrEmpty(Msg) Then Msg = .ServerName
                  '"Unable to connect to FileIO access point for {0}. {1}"
                  DisplayAlert(String.Format(SPI_Msg(5066), Msg, Ex.Message), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Else
                  m_BrowseServices.Add(bService.ComServerNameUpper, bService)
                  ' The first connected service becomes the default m_ComService, and a service on
                  ' the local machine replaces it.
                  If m_ComService Is Nothing Then
                    m_ComService = bService
                  ElseIf bService.OnLocalMachine Then
                    m_ComService = bService
                  End If
                End If
              End If
            End If
          End With
        Next

        Dim imgFolder = DirectCast(Application.Current.Resources("RelationsIcon"), Viewbox)

        'Now put the root folders in the treeview
        pi = New MELRADEXPathInfo
        Dim sRoot As String, sFtpUserId As String, sFtpUserPw As String
        ' UBound sets the range, so RootAgents(i) is read for every index of RootFolders.
        For i As Integer = 0 To UBound(RootFolders)
          sRoot = "\"
          sFtpUserId = ""
          sFtpUserPw = ""
          If RootFolders(i) IsNot Nothing Then
            sRoot = RootFolders(i).Path
            sFtpUserId = RootFolders(i).FtpRegister1
            sFtpUserPw = RootFolders(i).FtpRegister2
          End If

          With ServerSet(RootAgents(i))
            Dim bServiceAvail As ComServiceItem = Nothing
            If Not m_BrowseServices.TryGetValue(.ServerName.ToUpperInvariant, bServiceAvail) Then
              'No service => no browse
            Else
              Dim ex As MELRADEXException = Nothing
              If Not bServiceAvail.FileIOConnectToService(ex) Then
                DisplayAlert(SPI_Msg(4531) & ex.Message, Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Exit Function
              End If

              With ServerSet(RootAgents(i))
                Dim ex2 As MELRADEXException = Nothing
                ' Resolves the root with the agent's own settings; any error leaves that root out
                ' without a message.
                pi = bServiceAvail.GetFilePathInfo(cSPI.MELRADEX_BackslashAtEnd(sRoot, "\"), False, True, False, 0,
                                                      .NetType, .ServerName, .PrivilegesNeeded, .AgentReg1, .AgentReg2, ex2)
                If ex2 Is Nothing Then
                  Dim Req As New FileTaskRequest(1)
                  Req.AgentReg1 = .AgentReg1
                  Req.AgentReg2 = .AgentReg2
                  Req.ComServerName = bServiceAvail.ComServerName
                  Req.ComServiceAccessName = bServiceAvail.AccessName
                  Req.FileAction = FileTaskRequest.ActionRequests.TestRootPath
                  Req.IsFolder = True
                  With Req.ActionPaths(0)
                    .ActionResult = ActionPath.ActionResults.ToDo
                    .AgentReg1 = ServerSet(RootAgents(i)).AgentReg1
                    .AgentReg2 = ServerSet(RootAgents(i)).AgentReg2
                    .ComServerName = bServiceAvail.ComServerName
                    .ComServiceAccessName = bServiceAvail.AccessName
                    .RootPath = pi.FullPath

                    .PathUserId = sFtpUserId
                    .PathPassword = sFtpUserPw
                  End With
                  Dim ex3 As MELRADEXException = Nothing
                  If Not bServiceAvail.FileIOConnectToService(ex3) Then
                    DisplayAlert(SPI_Msg(4531) & ex3.Message, Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                    Exit Function
                  End If

                  ' Same 60000 ms TestRootPath check as LoadRootsForTree; only a Completed reply
                  ' adds the root.
                  Dim reply = bServiceAvail.FileIOFileTaskRequest(Req, True, 60000)
                  If reply.ActionPaths(0).ActionResult = ActionPath.ActionResults.Completed Then
                    Dim RootShellObj As New ShellObject
                    RootShellObj.Attributes = 0
                    RootShellObj.DisplayName = String.Format("[{0}] {1}", bServiceAvail.ComServerName, sRoot)
                    RootShellObj.ParseName = sRoot
                    RootShellObj.ServerIdx = .ServerId
                    RootShellObj.NotFromShell = False
                    RootShellObj.ItemImage = Nothing

                    'VERSION 8.3 ENHANCEMENT
                    AddHandler RootShellObj.PropertyChanged, AddressOf ShellObj_PropertyChanged

                    m_EnumeratedObjects.Add(RootShellObj)

                  End If
                End If
              End With
            End If
          End With
        Next

        LoadRootsForRule = True
      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      Finally

        cSPI.MELRADEXExit(TraceId)
      End Try
    End Function

#End Region

    ''' <summary>
    ''' Ends an open server browse session when the window closes, then drops the request so nothing
    ''' sends it again.
    ''' </summary>
    Private Sub BrowseFolderForm_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
      Dim TraceId As Integer

      Try
        TraceId = cSPI.MELRADEXEnter(ModuleName & ".BrowseFolderForm_Closed", MELRADEXBase.EnterExitTraceLevels.Normal)

        ' An empty BrowseClassId means no session was opened, so nothing is sent.
        If m_BrowseRequest IsNot Nothing AndAlso m_BrowseRequest.BrowseClassId <> Guid.Empty Then
          'Signal for the browse window thread to end, otherwise mscoree.dll errors may happen on close
          m_BrowseRequest.RequestType = BrowseRequest.RequestTypes.EndServerBrowse
          m_BrowseRequest.EnumeratedObjects = Nothing
          If m_ComService IsNot Nothing Then
            m_ComService.FileIOBrowse(m_BrowseRequest)
            m_ComService = Nothing
          End If
        End If
        m_BrowseRequest = Nothing
      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally

        cSPI.MELRADEXExit(TraceId)
      End Try
    End Sub

    Private Sub BrowseFolderForm_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
      Dim TraceId As Integer
      Try
        ' Held True for the whole load and cleared in Finally, even if theming throws.
        m_SkipEvents = True
        TraceId = cSPI.MELRADEXEnter(ModuleName & ".MainWindow_Loaded", MELRADEXBase.EnterExitTraceLevels.Normal)

        'Theme-ize the form
        g_WPFThemes.SetWindowToTheme(Me)

        tabPath.Foreground = rtcTabs.Foreground
        tabOptions.Foreground = rtcTabs.Foreground
        tabSQLServer.Foreground = rtcTabs.Foreground

        g_WPFThemes.SetPanelToTheme(panelTabPath, Nothing, Nothing, Nothing, True, True, False)
        g_WPFThemes.SetPanelToTheme(panelTabOptions, Nothing, Nothing, Nothing, True, True, False)
        g_WPFThemes.SetPanelToTheme(panelTabSqlServer, Nothing, Nothing, Nothing, True, True, False)

        ' Binding to the window itself makes BusyMessage and the visibility properties available
        ' to the XAML bindings.
        DataContext = Me

        ' Binds the tree to the plain collection when the window loads.
        rtvFolders.ItemsSource = m_EnumeratedObjects
        ' Warns once on load when the agent combo is visible but no agent with a usable service
        ' was found.
        If rcbAgents.Visibility = Visibility.Visible AndAlso m_ServerWithServicesCollection.Count = 0 Then
          DisplayAlert(String.Format(SPI_Msg(5060)), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
        End If
        WPFScreen.FitOntoScreen(Me)
      Catch ex As Exception
        SPI_AssertNotify(ex, "", "")
      Finally
        cSPI.MELRADEXExit(TraceId)
        m_SkipEvents = False
      End Try
    End Sub

    ''' <summary>
    ''' Fills the agent combo with running agents that have a service which does not use
    ''' client-created connections. SelectedItem is ByRef: when it comes in as 0, it is set to the
    ''' first listed agent on the local machine, and a non-zero result is selected in the combo.
    ''' </summary>
    Private Sub LoadAgentList(Optional ByRef SelectedItem As Integer = 0)
      Dim TraceId As Integer

      Try
        TraceId = cSPI.MELRADEXEnter(ModuleName & ".LoadAgentList", MELRADEXBase.EnterExitTraceLevels.Normal)
        ' The combo is unbound before the list is cleared; Agents_SelectionChanged exits quietly
        ' while DataContext is Nothing.
        rcbAgents.DataContext = Nothing
        m_ServerWithServicesCollection.Clear()

        Dim sortedServers As List(Of MELRADEXServerItem) = ServerSet.Servers.Where(Function(s) s.AgentRunning).Select(Function(s) s).ToList

        For Each bServer As MELRADEXServerItem In sortedServers
          If bServer.ComService Is Nothing OrElse bServer.ComService.ClientCreatesConnection Then
            'Do nothing
          Else
            Dim serverSvc As New ServerWithService With {.ServerId = bServer.ServerId, .DisplayName = bServer.DisplayName}
            cSPI.cMELRADEXLog.InsertMsg($"Adding Server {bServer.DisplayName}/ID={bServer.ServerId}", True, True)
            m_ServerWithServicesCollection.Add(serverSvc)
            ' Only the first local-machine agent is taken, because SelectedItem is no longer 0
            ' once set.
            If SelectedItem = 0 AndAlso bServer.ComService IsNot Nothing AndAlso bServer.ComService.OnLocalMachine Then SelectedItem = bServer.ServerId
          End If
        Next
        rcbAgents.DataContext = m_ServerWithServicesCollection
        ' A non-zero value counts as True, so 0 leaves the combo without a selection.
        If SelectedItem Then rcbAgents.SelectedValue = SelectedItem

      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      Finally
        cSPI.MELRADEXExit(TraceId)
      End Try

    End Sub

    ''' <summary>
    ''' Rebuilds FTPProfileList from the database in profile-name order with a "(None)" entry first,
    ''' then selects m_FtpProfileId; an id of 0 selects "(None)".
    ''' </summary>
    Private Sub LoadFtpProfiles()
      Dim TraceId As Integer
      Try
        TraceId = cSPI.MELRADEXEnter(ModuleName & ".LoadFtpProfiles", MELRADEXBase.EnterExitTraceLevels.Normal)
        'Load the FTP Profiles to populate the combobox
        'VERSION 7.4.1 Enhancement
        Using ctx = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False)
          ' AsNoTracking reads the profiles without tracking them in the context, which is
          ' disposed at the end of the Using block.
          Dim FtpProfiles = EntityHelper.ExecuteLinqQuery(Of List(Of SyncSQLDBLib.FtpProfile))(
              Function() (From fpr In ctx.FtpProfiles.AsNoTracking Order By fpr.ProfileName Select fpr).ToList, "ProfileList")
          FTPProfileList.Clear()
          Dim NoneProfile As New SyncSQLDBLib.FtpProfile
          NoneProfile.FtpProfileID = 0
          NoneProfile.ProfileName = "(None)"
          FTPProfileList.Add(NoneProfile)
          For Each ftpRec In FtpProfiles
            FTPProfileList.Add(ftpRec)
          Next
          ' Selection happens inside the Using block, after the list is filled, so the matching
          ' item exists.
          rcbFtpProfiles.SelectedValue = m_FtpProfileId
        End Using

      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      Finally

        cSPI.MELRADEXExit(TraceId)
      End Try
    End Sub

    ''' <summary>
    ''' Edits the path or SQL logon. Stored values are decoded to prefill the logon form; on OK the
    ''' new user is written to the SQL user box in SQL mode or to the path user box otherwise, and
    ''' both values are stored translated again. Cancel leaves the stored credentials unchanged.
    ''' </summary>
    Private Sub Logon_Click(sender As Object, e As RoutedEventArgs)
      Dim userId As String = ""
      Dim pw As String = ""
      Try
        userId = SPICrypto.Symmetric.TranslateFrom(m_BrowseUserId, 1)
        pw = SPICrypto.Symmetric.TranslateFrom(m_BrowsePswd, 2)

        Dim LogonForm As New GenericLogonForm(userId, pw, True, SPI_Msg(5067) & SPI_Msg(5068), False)
        LogonForm.Owner = Me
        LogonForm.Title = SPI_Msg(1008)
        If LogonForm.ShowDialog = True Then
          ' The SQL and path user boxes are separate controls, so the mode flag picks which one
          ' shows the new user.
          If m_ProcessingGetSqlServer Then
            txtSqlUserName.Text = LogonForm.txtUserId.Text.Trim
            userId = txtSqlUserName.Text
          Else
            txtUserId.Text = LogonForm.txtUserId.Text.Trim
            userId = txtUserId.Text
          End If
          pw = LogonForm.txtPassword.Password
          ' An empty user keeps the placeholder rule: the anonymous text for FTP paths, the
          ' known-to-agent text when a password was given; the stored user ID stays empty either
          ' way.
          If String.IsNullOrEmpty(userId) Then
            If txtPath.Text.StartsWith("ftp:", StringComparison.CurrentCultureIgnoreCase) Then
              txtUserId.Text = SPI_Msg(385) 'anonymous
            ElseIf Not String.IsNullOrEmpty(pw) Then
              txtUserId.Text = SPI_Msg(1009) 'Known to agent
            End If
          End If
          m_BrowseUserId = SPICrypto.Symmetric.TranslateTo(userId, 1)
          m_BrowsePswd = SPICrypto.Symmetric.TranslateTo(pw, 2)
        End If
        LogonForm = Nothing
      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Me, "", "")
      End Try
    End Sub

    ''' <summary>
    ''' Edits only the agent credentials; the path and SQL logons are not touched.
    ''' </summary>
    Private Sub AgentLogon_Click(sender As Object, e As RoutedEventArgs)
      Dim userId As String = ""
      Dim pw As String = ""
      Try
        userId = SPICrypto.Symmetric.TranslateFrom(m_AgentEncryptUser, 1)
        pw = SPICrypto.Symmetric.TranslateFrom(m_AgentEncryptPW, 2)

        Dim LogonForm As New GenericLogonForm(userId, pw, False, SPI_Msg(5069) & SPI_Msg(5070), True)
        LogonForm.Owner = Me
        LogonForm.Title = SPI_Msg(1006)
        If LogonForm.ShowDialog = True Then
          ' The user ID is trimmed and the password kept as typed before both are translated for
          ' storage.
          m_AgentEncryptUser = SPICrypto.Symmetric.TranslateTo(LogonForm.txtUserId.Text.Trim, 1)
          m_AgentEncryptPW = SPICrypto.Symmetric.TranslateTo(LogonForm.txtPassword.Password, 2)
        End If
        LogonForm = Nothing
      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Me, "", "")
      End Try
    End Sub

    ''' <summary>
    ''' Starts a fresh enumeration for the chosen agent. It clears the tree, makes the agent current
    ''' in m_ServerId and m_ComService, then runs EnumerateShellInBackground on a thread-pool task
    ''' with a folder root or, in SQL mode, the agent itself.
    ''' </summary>
    Private Sub Agents_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
      Dim TraceId As Integer
      Try

        TraceId = cSPI.MELRADEXEnter(ModuleName & ".Agents_SelectionChanged", MELRADEXBase.EnterExitTraceLevels.Normal)
        ' A missing selection while DataContext is Nothing happens during LoadAgentList's rebuild
        ' and is ignored; any other missing selection raises an alert.
        If rcbAgents.SelectedItem Is Nothing Then
          If rcbAgents.DataContext Is Nothing Then Exit Sub
          DisplayAlert(SPI_Msg(1005), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
        Else
          m_EnumeratedObjects.Clear()
          Dim bAgentItem As ServerWithService = Nothing
          bAgentItem = DirectCast(rcbAgents.SelectedItem, ServerWithService)

          Dim bAgent As MELRADEXServerItem = Nothing
          bAgent = ServerSet.Item(bAgentItem.ServerId)

          m_ServerId = bAgent.ServerId
          m_SelectedServerId = bAgent.ServerId
          m_ComService = bAgent.ComService
          Dim largs As New EnumerateArgs
          If Not m_ProcessingGetSqlServer Then
            ' The synthetic root has an empty ParseName and shares m_EnumeratedObjects as its
            ' Children, so enumerated objects go straight into the tree's top level.
            Dim RootShellObj As New ShellObject
            RootShellObj.ServerIdx = bAgent.ServerId
            RootShellObj.ParseName = String.Empty
            RootShellObj.Children = m_EnumeratedObjects
            ' NotFromShell keeps enumerated children from pointing back at this synthetic root, so
            ' they act as top-level nodes.
            RootShellObj.NotFromShell = True
            largs.ShellObj = RootShellObj
            largs.TreeItem = Nothing
          ElseIf rbBrowseAll.IsChecked OrElse rbBrowseLocal.IsChecked Then
            largs.ServerItem = bAgent
          End If
          Task.Factory.StartNew(Sub() EnumerateShellInBackground(largs))
        End If
      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally

        cSPI.MELRADEXExit(TraceId)
      End Try
    End Sub

    ''' <summary>
    ''' Used for both backup/archive deletion/copy of folders and files. 
    ''' </summary>
    ''' <param name="eargs"></param>
    ''' <remarks></remarks>
    Private Sub EnumerateShellInBackground(ByVal eargs As EnumerateArgs)
      ' Checks that a usable service exists and connects a remote one on demand, then sets the
      ' busy text and starts the BackgroundWorker with the given arguments. Without a service, or
      ' when a remote connection fails, it alerts and returns without starting anything.
      Dim TraceId As Integer
      Try
        TraceId = cSPI.MELRADEXEnter(ModuleName & ".EnumerateShellInBackground", MELRADEXBase.EnterExitTraceLevels.Normal)

        ' The alert names the selected agent when there is one and uses a general message
        ' otherwise.
        If m_ComService Is Nothing Then
          If rcbAgents.SelectedItem Is Nothing Then
            DisplayAlert(SPI_Msg(6322), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
          Else
            Dim bAgentItem As ServerWithService = Nothing
            bAgentItem = DirectCast(rcbAgents.SelectedItem, ServerWithService)
            DisplayAlert(String.Format(SPI_Msg(6323) & SPI_Msg(6324), bAgentItem.DisplayName), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
          End If
          Exit Sub
        ElseIf Not m_ComService.OnLocalMachine AndAlso Not m_ComService.FileIOConnected Then
          BusyMessage = String.Format(SPI_Msg(4464), m_ComService.AccessName)
          Dim Ex As MELRADEXException = Nothing
          If Not m_ComService.FileIOConnectToService(Ex) Then
            If Ex Is Nothing Then
              DisplayAlert(SPI_Msg(4593), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            Else
              DisplayAlert(SPI_Msg(4593) & Ex.Message, Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            End If
            BusyMessage = ""
            Exit Sub
          End If
        End If
        ' The busy text stays set until RunWorkerCompleted clears it.
        BusyMessage = String.Format(SPI_Msg(5893), m_ComService.AccessName)
        ' The worker is created once and then reused for every later enumeration.
        If m_EnumerateObjectThread Is Nothing Then m_EnumerateObjectThread = New System.ComponentModel.BackgroundWorker
        m_EnumerateObjectThread.RunWorkerAsync(eargs)

      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      Finally
        cSPI.MELRADEXExit(TraceId)
      End Try
    End Sub

    ''' <summary>
    ''' Pages through SQL Server instances visible to the agent. Each reply's servers are added to
    ''' m_EnumeratedObjects on the UI thread, and the loop asks for the next set until the service
    ''' sets CloseBrowser, then sends EndSqlServerBrowse. An exception reply alerts and returns
    ''' without the end request.
    ''' </summary>
    Private Sub EnumerateSqlServers(Server As MELRADEXServerItem)
      Dim TraceId As Integer
      Dim Br As BrowseRequest
      Try
        TraceId = cSPI.MELRADEXEnter(ModuleName & ".EnumerateSqlServers", MELRADEXBase.EnterExitTraceLevels.Normal)

        Br = New BrowseRequest
        With Br
          .Flags = 0
          ' Each run picks local-only or full browsing from the radio choice captured at the last
          ' SQL browse click.
          If m_SQLBrowseLocalServersOnly Then
            .Flags = BrowseRequest.BrowseFlags.LocalSqlOnly
          End If
          .NumberToReturn = 20
          .RequestType = BrowseRequest.RequestTypes.BrowseForSqlServers
          With Server
            Br.AgentReg1 = .AgentReg1
            Br.AgentReg2 = .AgentReg2
          End With
        End With

        ' Requests 20 servers per reply, so a list of 45 servers arrives over three or more round
        ' trips, depending on when the service sets CloseBrowser.
        Do
          m_ComService.FileIOBrowse(Br)

          If Br.ExceptionData IsNot Nothing Then
            DisplayAlert(String.Format(SPI_Msg(5894), Br.ExceptionData.Message), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            Exit Sub
          End If

          ' The thread test lets the same loop run on the UI thread or on the worker thread.
          For Each bsql As SPISQLServer In Br.EnumeratedObjects
            'this is executed in the root dispatcher
            If Thread.CurrentThread Is Me.Dispatcher.Thread Then
              AddObjectToCollection(bsql)
            Else
              Me.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal, Sub() AddObjectToCollection(bsql))
            End If
          Next
          ' Clearing EnumeratedObjects before the next request keeps the previous set from being
          ' sent back to the service.
          Br.RequestType = BrowseRequest.RequestTypes.GetNextSqlServerSet
          Br.EnumeratedObjects = Nothing
        Loop While (Br.Flags And BrowseRequest.BrowseFlags.CloseBrowser) = 0

        Br.RequestType = BrowseRequest.RequestTypes.EndSqlServerBrowse
        Br.EnumeratedObjects = Nothing
        m_ComService.FileIOBrowse(Br)
        ' m_ComService is cleared after every SQL browse; Agents_SelectionChanged and
        ' BrowseSQLServers_Click set it again before the next one.
        m_ComService = Nothing
      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      Finally

        cSPI.MELRADEXExit(TraceId)
      End Try
    End Sub

    ''' <summary>
    ''' Pages through one folder's entries on the agent and adds each named entry to
    ''' ObjectCollection. Entries are tagged with the server, linked to their parent unless the
    ''' parent is the synthetic root, and given check states in sub-folder mode. When
    ''' MustDeleagteObjCollectionAdds is True the collection is already bound to the tree, so adds
    ''' go through Dispatcher.Invoke; otherwise they are added directly.
    ''' </summary>
    Private Sub EnumerateShellObject(ByVal Server As MELRADEXServerItem, ByVal PathToEnumerate As String,
                                     ByVal PidlFromDesktop As Byte(),
                                     ByVal ObjectCollection As ObservableCollection(Of Object),
                                     ByVal MustDeleagteObjCollectionAdds As Boolean,
                                     ByVal ParentObject As ShellObject)
      Dim TraceId As Integer

      ' Static, so the count of active runs is shared by every call and logged on entry.
      Static FuncsRunning As Integer = 0

      Try
        TraceId = cSPI.MELRADEXEnter(ModuleName & ".EnumerateShellObject", MELRADEXBase.EnterExitTraceLevels.Normal)

        FuncsRunning += 1
        cSPI.cMELRADEXLog.InsertMsg($"running {FuncsRunning}", True, True)
        ' A bare drive such as "C:" becomes "C:\", so the browse gets the drive root.
        If PathToEnumerate.EndsWith(":") Then PathToEnumerate &= "\"

        Dim Br As New BrowseRequest
        With Br

          .Flags = 0
          ' Files are requested only when the caller asked for them through ReturnFiles.
          If m_ReturnFiles Then
            .Flags = BrowseRequest.BrowseFlags.ReturnFiles
          End If
          .NumberToReturn = 20
          .Path = PathToEnumerate
          .PidlFromDesktop = PidlFromDesktop
          .RequestType = BrowseRequest.RequestTypes.BrowseFirst

          With Server
            Br.AgentReg1 = .AgentReg1
            Br.AgentReg2 = .AgentReg2
          End With
        End With

        ' A parent with no stored PIDL has its PIDL filled in from the replies, so later
        ' expansions can pass it back.
        Dim FirstSet As Boolean = (Br.PidlFromDesktop Is Nothing)

        Do
          cSPI.cMELRADEXLog.InsertMsg($"ComServiceName={m_ComService.ComServerName}, LocalMachineName={MachineName.LocalMachine.ComputerName}, OnLocalMachine={m_ComService.OnLocalMachine}", True, True)
          m_ComService.FileIOBrowse(Br)

          If Br.ExceptionData IsNot Nothing Then
            DisplayAlert(String.Format(SPI_Msg(4533), Br.ExceptionData.Message), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            Exit Sub
          End If
          If FirstSet Then ParentObject.PidlFromDesktop = Br.PidlFromDesktop
          ' A reply with no objects ends the enumeration without sending GetNextSet.
          If Br.EnumeratedObjects Is Nothing Then Exit Sub
          For Each bshell As ShellObject In Br.EnumeratedObjects
            ' Entries with no display name and the "Network" entry are left out.
            If Not String.IsNullOrEmpty(bshell.DisplayName) AndAlso bshell.DisplayName <> "Network" Then
              With bshell
                .ServerIdx = Server.ServerId
                .NotFromShell = False
                ' The empty Then branch means only parents that came from the shell become
                ' ParentObject; children of the synthetic root keep none and act as roots.
                If ParentObject.NotFromShell Then Else .ParentObject = ParentObject

                ' New nodes get their check state from the masks while the guard flag is held, so
                ' the handler attached next does not treat that as a user change.
                If m_ProcessingGetSubFolders Then
                  m_InternallyUpdatingCheckState = True
                  SetCheckState(bshell)
                  m_InternallyUpdatingCheckState = False
                  AddHandler bshell.PropertyChanged, AddressOf ShellObj_PropertyChanged
                End If
              End With

              ' A bound collection must change on the UI thread, so the add is marshalled with
              ' Invoke and waits for it; a fresh unbound collection is filled directly and
              ' attached later in RunWorkerCompleted.
              If MustDeleagteObjCollectionAdds Then
                'this is executed in the root dispatcher
                Dim AddArgs As Object() = New Object() {bshell, ObjectCollection}
                Me.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal, Sub() AddShellObjectToCollection(AddArgs))
              Else
                ObjectCollection.Add(bshell)
              End If

            End If
          Next
          ' Asks for the next page with the same request; clearing EnumeratedObjects keeps the old
          ' page from being sent back.
          Br.RequestType = BrowseRequest.RequestTypes.GetNextSet
          Br.EnumeratedObjects = Nothing
        Loop While (Br.Flags And BrowseRequest.BrowseFlags.CloseBrowser) = 0
        Br = Nothing

      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      Finally

        cSPI.MELRADEXExit(TraceId)
        FuncsRunning -= 1
      End Try
    End Sub

    ''' <summary>
    ''' Worker body. SQL mode browses servers for Args.ServerItem; folder mode enumerates
    ''' Args.ShellObj into its existing Children or into a new collection, and returns the arguments
    ''' as e.Result.
    ''' </summary>
    Private Sub m_EnumerateObjectThread_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles m_EnumerateObjectThread.DoWork
      Try
        ' A missing argument ends the run, and RunWorkerCompleted still runs afterwards.
        If e.Argument Is Nothing Then Exit Sub
        Dim Args As EnumerateArgs = DirectCast(e.Argument, EnumerateArgs)

        If m_ProcessingGetSqlServer Then
          EnumerateSqlServers(Args.ServerItem)
        Else
          ' Existing Children are already bound, so adds to them must be marshalled; Nothing means
          ' a new collection that this thread owns until it is attached.
          Args.ObjectCollection = Args.ShellObj.Children
          Dim MustMarshall As Boolean = True

          If Args.ObjectCollection Is Nothing Then
            Args.ObjectCollection = New ObservableCollection(Of Object)
            MustMarshall = False
          End If
          ' Stays set until RunWorkerCompleted clears it.
          m_SkipEvents = True
          EnumerateShellObject(ServerSet(Args.ShellObj.ServerIdx), Args.ShellObj.ParseName, Args.ShellObj.PidlFromDesktop,
                                Args.ObjectCollection, MustMarshall, Args.ShellObj)
          ' SQL runs leave e.Result unset, which is why RunWorkerCompleted skips the shell steps
          ' in SQL mode.
          e.Result = Args
        End If
      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      End Try
    End Sub

    ''' <summary>
    ''' Finishes an enumeration. A tree item with no children loses its expander, a new collection
    ''' is attached to its shell object, and the busy text, skip flag and completion event are all
    ''' reset or set.
    ''' </summary>
    Private Sub m_EnumerateObjectThread_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles m_EnumerateObjectThread.RunWorkerCompleted
      If Not m_ProcessingGetSqlServer Then
        Dim Args As EnumerateArgs = DirectCast(e.Result, EnumerateArgs)

        ' An empty result means the node has no sub-entries, so load-on-demand is turned off and
        ' the expander arrow disappears.
        If Args.ObjectCollection.Count = 0 AndAlso Args.TreeItem IsNot Nothing Then
          Args.TreeItem.IsLoadOnDemandEnabled = False
        End If
        ' Attaches the collection DoWork built when the node had no Children yet; an existing
        ' bound collection was filled in place.
        If Args.ShellObj.Children Is Nothing Then Args.ShellObj.Children = Args.ObjectCollection
      End If
      BusyMessage = ""
      m_SkipEvents = False
      ' Releases FindShellObj, which waits on this event.
      m_EnumCompleteEvent.Set()
    End Sub

    ''' <summary>
    ''' Sets the option check boxes from m_FolderFlags and m_EnableMonitor for the
    ''' SyncSQLDBLib.RootPath entry point, applying the same archive, FTP and license rules as
    ''' SetControlsWithRootPath.
    ''' </summary>
    Private Sub DisplayPathOptions()
      Dim TraceId As Integer
      Try

        TraceId = cSPI.MELRADEXEnter(ModuleName & ".DisplayPathOptions", MELRADEXBase.EnterExitTraceLevels.Normal)

        chkCreateFolder.IsChecked = ((m_FolderFlags And SureSyncEnums.RootPathFlags.CreateRoot) <> 0)
        If Not cSyncLicense.ArchiveLicense Then
          chkArchive.Visibility = Visibility.Hidden      '7/13/11 Enhancement 
          chkArchive.IsChecked = False                   '7/13/11 Enhancement
          m_DisableArchive = True
        ElseIf txtPath.Text.StartsWith("ftp:", StringComparison.CurrentCultureIgnoreCase) Then    '7.5.1 (an FTP path cannot archive to an FTP path)
          chkArchive.Visibility = Visibility.Visible               '7/13/11 Enhancement 
          chkArchive.IsChecked = False                   '7/13/11 Enhancement
          chkArchive.IsEnabled = False
        Else
          chkArchive.Visibility = Visibility.Visible
          chkArchive.IsChecked = ((m_FolderFlags And SureSyncEnums.RootPathFlags.IsArchivePath) <> 0)
          If Not m_DisableArchive Then
            chkArchive.IsEnabled = True
          Else
            chkArchive.IsEnabled = False                 '7/13/11 Enhancement 
          End If
        End If
        chkMonitorDir.IsChecked = m_EnableMonitor
        If txtPath.Text.Trim.StartsWith("ftp:", StringComparison.CurrentCultureIgnoreCase) Then   'can't monitor ftp directories 
          chkMonitorDir.Visibility = Visibility.Visible          '7.5.1 (moved out of above Else Cond.)
          chkMonitorDir.IsChecked = False
          chkMonitorDir.IsEnabled = False
        End If
        chkPermissions.IsChecked = ((m_FolderFlags And SureSyncEnums.RootPathFlags.CopyPermissions) <> 0)
        ' Inverted bit: the box is checked when SupressVolChanged is clear, and SetRootPathFlags
        ' clears the bit again when it is checked, so a flag value without that bit round-trips to
        ' a checked box and back.
        chkVerifyVolChange.IsChecked = ((m_FolderFlags And SureSyncEnums.RootPathFlags.SupressVolChanged) = 0)
        chkFtpPathAbsolute.IsChecked = ((m_FolderFlags And SureSyncEnums.RootPathFlags.FtpRootIsAbsolute) <> 0)
        chkCopyCreated.IsChecked = ((m_FolderFlags And SureSyncEnums.RootPathFlags.CopyCreated) <> 0)
        chkIgnoreCase.IsChecked = ((m_FolderFlags And SureSyncEnums.RootPathFlags.IgnoreCase) <> 0)
        ' Also inverted: checked means DisableSymbolicLinkCheck is clear.
        chkSymLinkCheck.IsChecked = ((m_FolderFlags And SureSyncEnums.RootPathFlags.DisableSymbolicLinkCheck) = 0)
        ' Archive paths always copy new files, so copy-created is forced on and locked.
        If chkArchive.IsChecked = True Then   'compress/erase cannot archive new/updated files
          chkCopyCreated.IsChecked = True
          chkCopyCreated.IsEnabled = False
        End If
        chkArchiveClean.Visibility = Visibility.Hidden
        If chkArchive.IsChecked = True Then
          chkArchiveClean.Visibility = Visibility.Visible
        End If
        If chkArchive.Visibility <> Visibility.Collapsed Then
          chkArchiveClean.IsChecked = False
        End If

        ' FTP profiles are loaded only on the SureSync tab with a SureSync server or workstation
        ' license; otherwise the FTP grid is hidden.
        If g_SelectedRibbonTab = MainWindow.SelectedTabType.SureSync AndAlso
           (cSPILicense.LicenseSummary(MELRADEXBase.ProductIds.SureSync).Servers > 0 OrElse
            cSPILicense.LicenseSummary(MELRADEXBase.ProductIds.SureSync).Workstations > 0) Then
          LoadFtpProfiles()
        Else
          ftpGrid.Visibility = Visibility.Hidden
        End If

      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally
        cSPI.MELRADEXExit(TraceId)
      End Try

    End Sub
    ''' <summary>
    ''' Called directly or through Dispatcher.Invoke by EnumerateSqlServers; the exception is
    ''' reported and then rethrown to the caller.
    ''' </summary>
    Private Sub AddObjectToCollection(ByVal ObjectToAdd As Object)
      Try
        m_EnumeratedObjects.Add(ObjectToAdd)
      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Throw
      End Try
    End Sub

    ''' <summary>
    ''' Takes an (object, collection) pair so one Dispatcher.Invoke lambda can add any enumerated
    ''' shell object to any target collection on the UI thread.
    ''' </summary>
    Private Sub AddShellObjectToCollection(ByVal args() As Object)
      Dim ShellObj = DirectCast(args(0), ShellObject)
      DirectCast(args(1), ObservableCollection(Of Object)).Add(ShellObj)
    End Sub

    ''' <summary>
    ''' Loads a tree node's children when it is first expanded. In folder modes it enumerates the
    ''' node in the background; in SQL mode it turns load-on-demand off, since server entries have
    ''' no children.
    ''' </summary>
    Private Sub rtvFolders_LoadOnDemand(ByVal sender As Object, ByVal e As Telerik.Windows.RadRoutedEventArgs)
      Try
        m_SkipEvents = True
        Dim ParentItem = DirectCast(e.OriginalSource, RadTreeViewItem)
        If Not m_ProcessingGetSqlServer Then
          Dim ShellItem As ShellObject = CType(ParentItem.Item, ShellObject)
          ' Expanding a top-level node drops the cached Children of every other top-level node, so
          ' those are enumerated again when next expanded.
          If ShellItem.ParentObject Is Nothing Then
            For Each shellObj As ShellObject In m_EnumeratedObjects
              If shellObj IsNot ShellItem Then shellObj.Children = Nothing
            Next
          End If

          Dim eargs As New EnumerateArgs With {.ShellObj = ShellItem, .TreeItem = ParentItem}

          ' In sub-folder mode each root may live on a different server, so the service for this
          ' node's server becomes m_ComService; a server with no connected service leaves the node
          ' unloaded.
          If m_ProcessingGetSubFolders Then
            Dim strKey As String = ServerSet(ShellItem.ServerIdx).ServerName.ToUpperInvariant
            If Not m_BrowseServices.TryGetValue(strKey, m_ComService) Then
              Exit Sub
            End If
          End If
          EnumerateShellInBackground(eargs)
        Else
          ParentItem.IsLoadOnDemandEnabled = False
        End If
      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally
        m_SkipEvents = False
      End Try
    End Sub

    ''' <summary>
    ''' Copies the selected item into txtPath: the instance name in SQL mode, otherwise the shell
    ''' object's full path, which UpdateFolderPath then stores without UNC conversion.
    ''' </summary>
    Private Sub rtvFolders_ItemSelected(ByVal sender As Object, ByVal e As Telerik.Windows.RadRoutedEventArgs)
      Dim TraceId As Integer
      Try
        TraceId = cSPI.MELRADEXEnter(ModuleName & ".rtvFolders_ItemSelected", MELRADEXBase.EnterExitTraceLevels.Normal)

        If m_ProcessingGetSqlServer Then
          Dim sqlShellItem As SPISQLServer = CType(rtvFolders.SelectedItem, SPISQLServer)
          txtPath.Text = sqlShellItem.ServerInstanceName
        Else
          Dim ShellItem As ShellObject = CType(rtvFolders.SelectedItem, ShellObject)
          ' Only child items are filtered; a top-level item always fills the path.
          If ShellItem.ParentObject IsNot Nothing Then
            'Don;t update the path if this is an object that cannot be archived (printer/fax/etc.)
            If ShellItem.ParseName.StartsWith("::{") OrElse ShellItem.ParseName.StartsWith("\::{") Then Exit Sub
          End If
          txtPath.Text = ShellItem.FullPath
          UpdateFolderPath(False)
        End If
      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally

        cSPI.MELRADEXExit(TraceId)
      End Try
    End Sub

    ''' <summary>
    ''' Stores txtPath into m_FolderPath and, with ConvertUNC, replaces the text with the UNC form
    ''' resolved for the selected agent. It returns False when there is no service, a remote service
    ''' is not connected, path resolution fails or an exception occurs, and True otherwise.
    ''' </summary>
    Private Function UpdateFolderPath(Optional ByVal ConvertUNC As Boolean = False) As Boolean
      Dim TraceId As Integer
      Dim bPathInfo As MELRADEXPathInfo = Nothing
      Dim bSrvr As MELRADEXServerItem

      UpdateFolderPath = False
      Try
        TraceId = cSPI.MELRADEXEnter(ModuleName & ".UpdateFolderPath", MELRADEXBase.EnterExitTraceLevels.Normal)

        ' Stored trimmed first, so even an early False return leaves m_FolderPath holding the
        ' typed text.
        m_FolderPath = txtPath.Text.Trim 'Save this as an unencoded path

        ' A remote service that is not connected cannot resolve paths, so the text is left
        ' unchanged and False is returned.
        If m_ComService Is Nothing OrElse (Not m_ComService.OnLocalMachine AndAlso Not m_ComService.FileIOConnected) Then
          Exit Function
        End If
        ' Mask lists in sub-folder mode are left as typed; only single paths lose a trailing
        ' backslash and get UNC conversion.
        If Not m_SelectRuleSubdirs Then
          txtPath.Text = cSPI.MELRADEX_NoBackslashAtEnd(txtPath.Text, "")
          'update the server list if necessary (mainly to handle UNC paths rather than drive letters)
          If ConvertUNC Then
            Dim ServerId As Integer = CInt(rcbAgents.SelectedValue)
            Dim sRoot As String = txtPath.Text
            bSrvr = ServerSet.Item(ServerId)
            ' A local service resolves the path in-process with the agent's network type and name;
            ' a remote service is asked to resolve it with the agent's credentials.
            If m_ComService.OnLocalMachine Then
              bPathInfo = New MELRADEXPathInfo(sRoot, False, False, 0, True, bSrvr.NetType, bSrvr.ServerName) 'VERSION 8.1 always resolve UNC paths based on the requesting server name
            Else
              Dim Ex As MELRADEXException = Nothing
              bPathInfo = m_ComService.GetFilePathInfo(sRoot, False, False, True, 0, bSrvr.NetType, bSrvr.ServerName,
                                                        bSrvr.PrivilegesNeeded, bSrvr.AgentReg1, bSrvr.AgentReg2, Ex)
              If Ex IsNot Nothing Then
                g_WPFThemes.DisplayAlert("Unable to connect to the agent to parse the path. " & System.Environment.NewLine & MELRADEXException.MELRADEX_ExceptionMessage(Ex),
                                         Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Exit Function
              End If
            End If
            ' With path information available, the text becomes its UNC path without a trailing
            ' backslash, and that text is what Ok_Click validates.
            If bPathInfo IsNot Nothing Then
              sRoot = cSPI.MELRADEX_NoBackslashAtEnd(bPathInfo.UNCPath, "")
              txtPath.Text = sRoot
            End If
          End If
        End If
        m_FolderPath = txtPath.Text 'Want to save unencoded path for client
        Return True
      Catch ex As Exception
        SPI_AssertNotify(ex, "Unable to connect to the agent to parse the path. ", "")
      Finally

        cSPI.MELRADEXExit(TraceId)
      End Try
    End Function
    Private Sub CmdHelp_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
      ' Opens the help topic for this window.
      cSyncCommon.DisplayHelpTopic("79") '8.3 ENHANCEMENT
    End Sub

    ''' <summary>
    ''' Recomputes the archive, archive-clean and monitor boxes when the tab changes, applying the
    ''' lock and FTP rules again.
    ''' </summary>
    Private Sub rtcTabs_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles rtcTabs.SelectionChanged
      Try
        If Not m_DisableArchive Then
          If txtPath.Text.StartsWith("ftp:", StringComparison.CurrentCultureIgnoreCase) Then    '7.5.1 (an FTP path cannot archive to an FTP path)
            chkArchive.IsChecked = False                   '7/13/11 Enhancement
            chkArchive.IsEnabled = False
          Else
            chkArchive.IsEnabled = True
          End If
        Else
          chkArchive.IsEnabled = False                 '7/13/11 Enhancement 
        End If
        If chkArchive.IsChecked = True Then
          chkArchiveClean.Visibility = Visibility.Visible
        Else
          chkArchiveClean.Visibility = Visibility.Hidden
        End If

        ' Archive-clean is checked only while visible and when either the edited RootPathItem or
        ' m_FolderFlags says batch delete is on.
        chkArchiveClean.IsChecked = chkArchiveClean.Visibility = Visibility.Visible AndAlso
                                    ((m_RootPath IsNot Nothing AndAlso m_RootPath.ArchiveClean) OrElse
                                     (m_FolderFlags And SureSyncEnums.RootPathFlags.ArchiveBatchDelete) <> 0)

        ' FTP text keeps monitoring unchecked and disabled.
        If txtPath.Text.Trim.StartsWith("ftp:", StringComparison.CurrentCultureIgnoreCase) Then 'VERSION 7.5.1
          chkMonitorDir.IsChecked = False
          chkMonitorDir.IsEnabled = False
        End If
      Catch ex As Exception
        SPI_AssertNotify(ex, "", "")
      End Try
    End Sub

    ''' <summary>
    ''' Closes any open server browse session before the dialog returns False.
    ''' </summary>
    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
      If m_BrowseRequest IsNot Nothing AndAlso m_BrowseRequest.RequestId <> Guid.Empty Then
        'Signal for the browse window thread to end, otherwise mscoree.dll errors may happen on close
        m_BrowseRequest.RequestType = BrowseRequest.RequestTypes.EndServerBrowse
        m_BrowseRequest.EnumeratedObjects = Nothing
        If m_ComService IsNot Nothing Then
          m_ComService.FileIOBrowse(m_BrowseRequest)
          m_ComService = Nothing
        End If
        m_BrowseRequest = Nothing
      End If

      DialogResult = False
    End Sub
    ''' <summary>
    ''' Validates and records the chosen path before closing with True. Plain and sub-folder modes
    ''' convert the path, check its length, resolve its server by name, create a server record if
    ''' needed, adjust reference counts and save them; SQL mode only stores the instance and agent.
    ''' Every early exit after the window is disabled still passes through Finally, which enables it
    ''' again.
    ''' </summary>
    Private Sub Ok_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
      Dim TraceId As Integer
      Dim bPathInfo As MELRADEXPathInfo = Nothing
      Dim bSrvr As MELRADEXServerItem
      Dim ServerName As String

      Try
        TraceId = cSPI.MELRADEXEnter(ModuleName & ".cmdOK_Click", MELRADEXBase.EnterExitTraceLevels.Normal)

        ' Backup paths are stored as typed and accepted without any further checks.
        If m_RootPath IsNot Nothing AndAlso m_RootPath.IsBackupPath Then 'Don't do any validation for saving our config.xml settings.
          m_FolderPath = txtPath.Text.Trim
          DialogResult = True
          Exit Sub
        End If

        If String.IsNullOrEmpty(txtPath.Text.Trim) Then
          DisplayAlert(SPI_Msg(1035), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
          Exit Sub
        ElseIf txtPath.Text.StartsWith("ftp:", StringComparison.CurrentCultureIgnoreCase) AndAlso g_SelectedRibbonTab <> MainWindow.SelectedTabType.SureSync Then 'VERSION 7.5.1
          g_WPFThemes.DisplayAlert("FTP paths are only supported via the SureSync tab. Please choose a local or UNC path. ", Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
          Exit Sub
        End If
        ' The window is disabled while the path is resolved, because resolution may call the
        ' agent.
        Me.IsEnabled = False
        Me.Cursor = Cursors.Wait
        BusyMessage = "Validating path..."

        If Not m_ProcessingGetSqlServer Then
          ' A False result keeps the dialog open; UpdateFolderPath has already reported any
          ' resolution error.
          If Not UpdateFolderPath(True) Then Exit Sub
          ' Checked on the converted text, so a path that UNC conversion makes longer than 255
          ' characters is refused too.
          If Len(m_FolderPath) > 255 AndAlso Not m_SelectRuleSubdirs Then
            DisplayAlert(SPI_Msg(1037), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            Exit Sub
          End If
          ' Parses the converted text into server, share and path parts; the server part is
          ' checked below.
          ServerSet.ParsePath(txtPath.Text, bPathInfo, m_ComService, True, True, False, True) 'ask SPIPathInfo to provide us the server/share/path information - we'll handle that here
          'in V8.3, PathInfo object now doesn't "assume" serevr name for a remote path when only a driver letter is provided. We thus have to obtain the server name here it is is not present in the PathInfo object
          ServerName = bPathInfo.ServerName(False)
          If rcbAgents.SelectedIndex <> -1 Then
            Dim bAgentItem As ServerWithService = Nothing
            bAgentItem = DirectCast(rcbAgents.SelectedItem, ServerWithService)
            m_AgentId = bAgentItem.ServerId
            ' A drive-letter path names no server, so the selected agent's server name is used.
            ' "C:\Data" gives a DriveOrShare of "C:", whose second character is ":", so the
            ' agent's name is taken.
            If Len(bPathInfo.DriveOrShare(False)) > 1 AndAlso bPathInfo.DriveOrShare(False).Substring(1, 1) = ":" Then
              ServerName = ServerSet(m_AgentId).ServerName
            End If
          End If

          If Len(ServerName) Then
            If Not bPathInfo.IsUNC AndAlso Not bPathInfo.IsFTP Then
              Dim ComName As String = m_ComService.AccessName
            End If
            ' An unknown server gets a new record, flagged as an FTP server for FTP paths.
            bSrvr = ServerSet.FindServerByName(ServerName)
            If bSrvr Is Nothing Then
              Dim NewRow As SyncSQLDBLib.Server = ServerSet.CreateNewServersRow(ServerName, 0)
              If bPathInfo.IsFTP Then NewRow.Flags = NewRow.Flags Or SureSyncEnums.ServersFlags.IsFtpServer
              bSrvr = ServerSet.CreateServerItem(NewRow, False)
            End If
            ' Moving the root to another server takes one reference off the old server (when it
            ' exists) and adds one to the new server before saving.
            If m_ServerId <> bSrvr.ServerId Then
              If m_ServerId <> 0 AndAlso ServerSet.Item(m_ServerId) IsNot Nothing Then ServerSet.Item(m_ServerId).RootRefCount -= 1
              bSrvr.RootRefCount += 1
              m_ServerId = bSrvr.ServerId
            End If
            ServerSet.UpdateDatabase(Nothing)
          Else
            ' With no server name the dialog stays open; a drive/share part of one character or
            ' less adds a line about the agent login.
            Dim msg As String = "Unable to determine Server Name. "
            If Len(bPathInfo.DriveOrShare(False)) <= 1 Then
              msg = msg & "Login to agent failed. "
            End If
            DisplayAlert(msg, Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            Exit Sub
          End If
          ' The FTP profile is taken only when one is selected in the combo.
          If rcbFtpProfiles.SelectedIndex <> -1 Then
            m_FtpProfileId = rcbFtpProfiles.SelectedValue
          End If
        Else
          ' SQL mode stores the instance text and uses the selected agent for both the agent and
          ' the server id.
          m_FolderPath = txtPath.Text.Trim
          If rcbAgents.SelectedIndex <> -1 Then
            Dim bAgentItem As ServerWithService = Nothing
            bAgentItem = DirectCast(rcbAgents.SelectedItem, ServerWithService)
            m_AgentId = bAgentItem.ServerId
            m_ServerId = bAgentItem.ServerId
          End If
        End If

        BusyMessage = SPI_Msg(5895)

        ' Closes any open server browse session, but only through a connected service.
        If m_BrowseRequest IsNot Nothing AndAlso m_BrowseRequest.RequestId <> Guid.Empty Then
          'Signal for the browse window thread to end, otherwise mscoree.dll errors may happen on close
          m_BrowseRequest.RequestType = BrowseRequest.RequestTypes.EndServerBrowse
          m_BrowseRequest.EnumeratedObjects = Nothing
          If m_ComService IsNot Nothing AndAlso m_ComService.FileIOConnected Then
            m_ComService.FileIOBrowse(m_BrowseRequest)
            m_ComService = Nothing
          End If
        End If
        ' Setting DialogResult closes the window and makes ShowDialog return True to the entry
        ' point.
        DialogResult = True

      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally
        ' Runs on every exit, including early ones, so the window never stays disabled or busy.
        Me.IsEnabled = True
        Me.Cursor = Cursors.Arrow
        BusyMessage = ""
        cSPI.MELRADEXExit(TraceId)
      End Try
    End Sub

    ''' <summary>
    ''' Writes the option boxes into a RootPathItem when one is passed, or into m_FolderFlags and
    ''' m_EnableMonitor when Nothing is passed. Both branches enforce the same rules: archive forces
    ''' copy-created, archive-clean needs archive, and monitoring is dropped for FTP text or archive
    ''' paths.
    ''' </summary>
    Private Sub SetRootPathFlags(ByVal RootPath As RootPathItem)
      Try
        If RootPath IsNot Nothing Then
          With RootPath
            .CreateRoot = chkCreateFolder.IsChecked
            .IsArchivePath = chkArchive.IsChecked
            ' Archive-clean is kept only for archive paths.
            .ArchiveClean = CBool(chkArchiveClean.IsChecked) AndAlso RootPath.IsArchivePath
            .CopyPermissions = chkPermissions.IsChecked
            .SuprsVolCheck = chkVerifyVolChange.IsChecked
            .CopyCreated = chkCopyCreated.IsChecked
            ' Checked after copy-created is set, so an archive path always ends with copy-created
            ' on.
            If Not RootPath.CopyCreated AndAlso (chkArchive.IsChecked = True) Then RootPath.CopyCreated = True 'archive always copies new files (they cannot be excluded from archiving new files).
            .IgnoreCase = chkIgnoreCase.IsChecked
            .ValidateSymbolicLinks = chkSymLinkCheck.IsChecked
            .FtpPathIsAbsolute = chkFtpPathAbsolute.IsChecked
            .EnableMonitoring = chkMonitorDir.IsChecked
            ' Monitoring is kept only for non-FTP, non-archive paths.
            If RootPath.EnableMonitoring Then
              If Not txtPath.Text.Trim.StartsWith("ftp:", StringComparison.CurrentCultureIgnoreCase) AndAlso Not chkArchive.IsChecked Then
                'OK
              Else
                RootPath.EnableMonitoring = False
              End If
            End If
          End With
        Else
          ' Each bit is set or cleared on its own, so bits without a check box keep their incoming
          ' values.
          If chkCreateFolder.IsChecked Then
            m_FolderFlags = m_FolderFlags Or SureSyncEnums.RootPathFlags.CreateRoot
          Else
            m_FolderFlags = m_FolderFlags And Not SureSyncEnums.RootPathFlags.CreateRoot
          End If
          If chkArchive.IsChecked Then
            ' An FTP path never keeps IsArchivePath, even with the box checked.
            If Not txtPath.Text.Trim.StartsWith("ftp:", StringComparison.CurrentCultureIgnoreCase) Then '7.5.1 (once again, an FTP path cannot archive to an FTP path)
              m_FolderFlags = m_FolderFlags Or SureSyncEnums.RootPathFlags.IsArchivePath
            Else
              m_FolderFlags = m_FolderFlags And Not SureSyncEnums.RootPathFlags.IsArchivePath
            End If
          Else
            m_FolderFlags = m_FolderFlags And Not SureSyncEnums.RootPathFlags.IsArchivePath
          End If
          ' ArchiveBatchDelete follows IsArchivePath as just computed, so an FTP path loses both
          ' bits.
          If chkArchiveClean.IsChecked AndAlso ((m_FolderFlags And SureSyncEnums.RootPathFlags.IsArchivePath) <> 0) Then
            m_FolderFlags = m_FolderFlags Or SureSyncEnums.RootPathFlags.ArchiveBatchDelete
          Else
            m_FolderFlags = m_FolderFlags And Not SureSyncEnums.RootPathFlags.ArchiveBatchDelete
          End If
          If chkPermissions.IsChecked Then
            m_FolderFlags = m_FolderFlags Or SureSyncEnums.RootPathFlags.CopyPermissions
          Else
            m_FolderFlags = m_FolderFlags And Not SureSyncEnums.RootPathFlags.CopyPermissions
          End If
          ' Inverted mapping: a checked box clears SupressVolChanged and an unchecked box sets it.
          If chkVerifyVolChange.IsChecked Then
            m_FolderFlags = m_FolderFlags And Not SureSyncEnums.RootPathFlags.SupressVolChanged
          Else
            m_FolderFlags = m_FolderFlags Or SureSyncEnums.RootPathFlags.SupressVolChanged
          End If
          ' Archive sets CopyCreated even when its own box is unchecked.
          If chkCopyCreated.IsChecked Then
            m_FolderFlags = m_FolderFlags Or SureSyncEnums.RootPathFlags.CopyCreated
          ElseIf chkArchive.IsChecked Then
            m_FolderFlags = m_FolderFlags Or SureSyncEnums.RootPathFlags.CopyCreated
          Else
            m_FolderFlags = m_FolderFlags And Not SureSyncEnums.RootPathFlags.CopyCreated
          End If
          If chkIgnoreCase.IsChecked Then
            m_FolderFlags = m_FolderFlags Or SureSyncEnums.RootPathFlags.IgnoreCase
          Else
            m_FolderFlags = m_FolderFlags And Not SureSyncEnums.RootPathFlags.IgnoreCase
          End If
          ' Inverted mapping: a checked box clears DisableSymbolicLinkCheck.
          If chkSymLinkCheck.IsChecked Then
            m_FolderFlags = m_FolderFlags And Not SureSyncEnums.RootPathFlags.DisableSymbolicLinkCheck
          Else
            m_FolderFlags = m_FolderFlags Or SureSyncEnums.RootPathFlags.DisableSymbolicLinkCheck
          End If
          If chkFtpPathAbsolute.IsChecked Then
            m_FolderFlags = m_FolderFlags Or SureSyncEnums.RootPathFlags.FtpRootIsAbsolute
          Else
            m_FolderFlags = m_FolderFlags And Not SureSyncEnums.RootPathFlags.FtpRootIsAbsolute
          End If
          m_EnableMonitor = chkMonitorDir.IsChecked
          ' Monitoring is turned off again for FTP text or an archive path.
          If m_EnableMonitor Then
            If Not txtPath.Text.Trim.StartsWith("ftp:", StringComparison.CurrentCultureIgnoreCase) AndAlso Not chkArchive.IsChecked Then
              'OK
            Else
              m_EnableMonitor = False
            End If
          End If
        End If

      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      End Try
    End Sub

    ''' <summary>
    ''' Expands and selects the tree node matching the typed path and scrolls it into view. Empty
    ''' text, wildcard or environment-variable text, SQL mode and an empty tree leave the tree as it
    ''' is.
    ''' </summary>
    Private Sub Expand_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) 'VERSION 8.3 Initial Enhancement
      Dim TraceId As Integer
      Try
        TraceId = cSPI.MELRADEXEnter(ModuleName & ".Expand_Click", MELRADEXBase.EnterExitTraceLevels.Normal)

        If m_ProcessingGetSqlServer Then Exit Sub

        Dim DesiredPath As String = txtPath.Text
        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Will attempt to expand to {DesiredPath}", True, True)
        If String.IsNullOrEmpty(DesiredPath) Then Exit Sub
        ' Text containing "|" or "%" cannot match a real tree node, so no search is made.
        If InStr(DesiredPath, "|") > 0 Then Exit Sub 'Don;t expand to paths with wild cards
        If InStr(DesiredPath, "%") > 0 Then Exit Sub 'Don;t expand to paths with NT Variables

        If m_EnumeratedObjects.Count = 0 Then Exit Sub

        Dim StartingRoot As ShellObject = DirectCast(m_EnumeratedObjects(0), ShellObject)
        'UNC based path entered? We cannot select this in the tree because it has no valid shell location. Use the next "root" in the tree.
        If DesiredPath.StartsWith("\\") AndAlso m_EnumeratedObjects.Count > 1 Then
          StartingRoot = DirectCast(m_EnumeratedObjects(1), ShellObject)
        End If

        BusyMessage = SPI_Msg(5896)
        ' The search may enumerate folders synchronously while pumping the dispatcher, so the busy
        ' text is shown first and cleared in Finally.
        Dim TargetObject As ShellObject = FindShellObj(DesiredPath, StartingRoot)
        If TargetObject IsNot Nothing Then
          TargetObject.IsSelected = True
          TargetObject.IsExpanded = True
          ' The node's container exists only once the tree has realized it; when found, the tree
          ' scrolls by the node's vertical offset so it comes into view.
          Dim TargetTree As RadTreeViewItem = rtvFolders.GetItemByPath(TargetObject.SearchPath(False))
          If TargetTree IsNot Nothing Then
            Dim Pt As Point = TargetTree.TransformToVisual(rtvFolders).Transform(New Point(0, 0))
            rtvFolders.ScrollViewer.ScrollToVerticalOffset(rtvFolders.ScrollViewer.VerticalOffset + Pt.Y)
          End If
        End If
      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally
        BusyMessage = ""
        cSPI.MELRADEXExit(TraceId)
      End Try
    End Sub
    ''' <summary>
    ''' Walks down from StartingRoot to the node whose ParseName equals DesiredPath, ignoring case,
    ''' enumerating children on the way and waiting for each enumeration. For "C:\Data\Logs" it
    ''' follows the child whose ParseName "C:\Data" prefixes the path into that child, then returns
    ''' the grandchild whose ParseName has the full length. It returns Nothing when no child matches
    ''' or an error occurs.
    ''' </summary>
    Private Function FindShellObj(ByVal DesiredPath As String, ByVal StartingRoot As ShellObject) As ShellObject
      FindShellObj = Nothing
      Try
        ' Children not enumerated yet are loaded first; a new empty collection is attached before
        ' the run, so the worker adds into it through the dispatcher.
        If StartingRoot.Children Is Nothing Then
          Dim eargs As New EnumerateArgs()
          eargs.TreeItem = Nothing
          eargs.ShellObj = StartingRoot
          StartingRoot.Children = New ObservableCollection(Of Object)
          ' m_EnumCompleteEvent is manual-reset, so it is cleared here before the enumeration
          ' starts. It is set again only in RunWorkerCompleted. The worker's adds and
          ' RunWorkerCompleted run on this thread, so the wait keeps the dispatcher pumping.
          m_EnumCompleteEvent.Reset()
          EnumerateShellInBackground(eargs)
          Do Until m_EnumCompleteEvent.WaitOne(10) 'Catch A BCKGR Error for folders that contain sudirs we don;t have priv for placed at end of alphabetical list
            WPFTheme.DoEvents()
          Loop
          ' An empty folder cannot contain the target, so the search ends with Nothing.
          If StartingRoot.Children.Count = 0 Then Exit Function
        End If
        For Each Obj As ShellObject In StartingRoot.Children
          ' A child matches by case-insensitive prefix; an equal length means it is the target
          ' itself.
          If Not String.IsNullOrEmpty(Obj.ParseName) AndAlso DesiredPath.StartsWith(Obj.ParseName, StringComparison.CurrentCultureIgnoreCase) Then
            If Obj.ParseName.Length = DesiredPath.Length Then
              FindShellObj = Obj
              Exit Function
            ElseIf StartingRoot.ParentObject Is Nothing OrElse DesiredPath.Substring(StartingRoot.ParseName.Length).Contains("\") Then
              FindShellObj = FindShellObj(DesiredPath, Obj)
              Exit For
            End If
          End If
        Next
      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      End Try
    End Function

    ''' <summary>
    ''' Rebuilds m_clsRuleMasks from the mask text and applies it to the tree: the first root that
    ''' already has children, or else the first root, gets its check states set recursively, and its
    ''' state is copied to the other roots. Empty text leaves the tree's check states as they were.
    ''' </summary>
    Private Sub SetObjectRuleState(ByVal SubFolderText As String, ByVal DoSubs As Boolean)
      Dim SelObj As ShellObject

      Try
        ' Held for the whole rebuild and cleared in Finally, even on the SQL-mode exit, so no
        ' check change made here edits the masks.
        m_InternallyUpdatingCheckState = True
        If m_ProcessingGetSqlServer Then Exit Sub
#Region "Set Treeview Checkboxes"
        m_clsRuleMasks = New RuleMasks
        m_clsRuleMasks.Initialize(SubFolderText, "", DoSubs, False, False, False)
        SelObj = Nothing
        ' The loop variable is cleared after each miss, so it stays set only when a root with
        ' loaded children is found.
        For Each SelObj In m_EnumeratedObjects
          If SelObj.Children IsNot Nothing AndAlso SelObj.Children.Count Then Exit For
          SelObj = Nothing
        Next
        ' When no root has children yet, the first root is used so at least its own check state is
        ' set.
        If SelObj Is Nothing AndAlso m_EnumeratedObjects.Count Then
          SelObj = m_EnumeratedObjects.First
        End If
        If SelObj IsNot Nothing AndAlso Len(SubFolderText) > 0 Then
          SetCheckState(SelObj)
          If SelObj.ParentObject Is Nothing Then CloneRootNodeCheck(SelObj)
        End If
#End Region
      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      Finally
        m_InternallyUpdatingCheckState = False
      End Try
    End Sub
    ''' <summary>
    ''' Sets one node's three-state check and then its loaded children's. A folder that the masks
    ''' include is True, or Nothing when some sub-folder below it is excluded; a folder that is not
    ''' included is False, or Nothing when some mask below it exists.
    ''' </summary>
    Private Sub SetCheckState(ShellObj As ShellObject)
      Try
        Dim Path As String = ShellObj.ParsePathFromRoot
        Path = cSyncCommon.ProperSubDir(Path)
        ' The node's path relative to its root is normalized before it is tested against the
        ' masks.
        If m_clsRuleMasks.TestSubFolder(Path) Then
          ShellObj.IsChecked = True
          If m_clsRuleMasks.AnySubfolderExclusions(Path) Then ShellObj.IsChecked = Nothing
        Else
          ShellObj.IsChecked = False
          If m_clsRuleMasks.AnySubfolderMasks(Path) Then ShellObj.IsChecked = Nothing
        End If
        ' Only children already loaded are updated; nodes loaded later get their state in
        ' EnumerateShellObject.
        If ShellObj.Children IsNot Nothing Then
          For Each obj As ShellObject In ShellObj.Children
            SetCheckState(obj)
          Next
        End If
      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      End Try
    End Sub
    ''' <summary>
    ''' Gives every other top-level node the same check state as the source, so all roots show one
    ''' state.
    ''' </summary>
    Private Sub CloneRootNodeCheck(ByVal SourceShellObj As ShellObject)
      Try
        If SourceShellObj Is Nothing Then Exit Sub
        For Each Obj As ShellObject In m_EnumeratedObjects
          If Obj IsNot SourceShellObj Then
            Obj.IsChecked = SourceShellObj.IsChecked
          End If
        Next
      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      End Try
    End Sub


    ''' <summary>
    ''' Turns a user's check change on a tree node into mask edits, updates the surrounding check
    ''' states and puts the new mask list into txtPath. An indeterminate (Nothing) state matches
    ''' neither branch below, so only the root copy and the text update run for it.
    ''' </summary>
    Private Sub ShellObj_PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
      Dim TraceId As Integer
      Dim HeldCheckState As Boolean = False
      Try
        TraceId = cSPI.MELRADEXEnter(ModuleName & ".ShellObj_PropertyChanged", MELRADEXBase.EnterExitTraceLevels.Normal)
        ' Any other property change, whatever the case of its name, is ignored before the guard is
        ' taken.
        If e.PropertyName.ToLower <> "ischecked" Then Exit Sub

        Dim CheckObj As ShellObject = DirectCast(sender, ShellObject)

        If m_InternallyUpdatingCheckState Then Exit Sub 'VERSION 8.3 BUG FIX (property changed coded icausing extra dir masks to be added)
        ' Held true for the rest of this handler so the child, parent and root-clone updates below
        ' do not re-enter it. Finally clears it only when this call set it, so the early exits
        ' above leave a caller's hold in place.
        m_InternallyUpdatingCheckState = True
        HeldCheckState = True

        ' The node's root-relative path, normalized, is the mask key for every change below.
        Dim CheckName As String = cSyncCommon.ProperSubDir(CheckObj.ParsePathFromRoot)

        'Select (or reselect) the folder in the list
        If CheckObj.IsChecked Then
          ' With sub-folder processing on, a checked folder covers its whole subtree, so the child
          ' boxes are ticked and any child masks are removed before the folder itself is added.
          If m_clsRuleMasks.ProcessSubDirs Then
            'If the user wants to process subdirs, then OK, clear all child checks, then select the parent folder and do not add this folder mask
            SetChildNodesCheckState(CheckObj, True)
            m_clsRuleMasks.RemoveChildFolders(CheckName)
          End If
          'Either user wants to process subfolders or they have specified specific subfolders to include, therefore need to check for all mask checks
          SetParentNodeIndeterminate(CheckObj)
          m_clsRuleMasks.RemoveFolder(CheckName)
          m_clsRuleMasks.AddFolder(CheckName, False)
        ElseIf Not CheckObj.IsChecked Then
          If m_clsRuleMasks.ProcessSubDirs Then
            'VERSION 8.3 COMPLETELY REDONE (to enable user to overlay exclusions on standard full directory selection)
            'If the user wants to process subdirs, then OK, clear all child checks, then check for checks that are present at higher level
            SetChildNodesCheckState(CheckObj, False) 'Clear the checkboxes associated with this directory and all subdirs
            ' A root's behaviour is covered by the existing notes; a child is treated according to
            ' whether its parent is checked.
            If CheckObj.ParentObject Is Nothing Then
              'But if I am a root path, I MUST HAVE MYSELF AND EACH SUBFOlDER IN THE LIST (to process each root path and any subfolders that can be added later)
              'VERSION 8.4 ENHANCEMENT: ALWAYS start with a blank mask list, but include the root path with subdirs checked by default.
              m_clsRuleMasks.Initialize("", "", m_clsRuleMasks.ProcessSubDirs, False, True, False)  'VERSION 8.4 ENHANCEMENT
            Else
              ' A parent that is not checked means only the child masks are removed; a checked
              ' parent also gets the folder added back as an exclusion and its ancestors marked
              ' indeterminate.
              If Not CheckObj.ParentObject.IsChecked Then
                'user wants to exclude this folder from processing from a parent that has no check
                m_clsRuleMasks.RemoveChildFolders(CheckName)
              Else
                'user wants to exclude this folder from processing from a parent that is processed and from which subdirs will be processed
                m_clsRuleMasks.RemoveChildFolders(CheckName) 'above code also calls RemoveFolders, but the parent mask needs to be added back back in in this case
                SetParentNodeIndeterminate(CheckObj)
                m_clsRuleMasks.RemoveFolder(CheckName)
                m_clsRuleMasks.AddFolder(CheckName, True)
              End If
            End If
          Else 'If I do not process subdirs, only put this folder mask in the list if it does not have parent subfolder masks above it, but DO put this folder
            ' Without sub-folder processing, the folder is re-added with the same arguments as the
            ' exclusion case and its ancestors are marked indeterminate.
            SetParentNodeIndeterminate(CheckObj)
            m_clsRuleMasks.RemoveFolder(CheckName)
            m_clsRuleMasks.AddFolder(CheckName, True)
          End If
        End If
        ' A change on a root is copied to the other roots.
        If CheckObj.ParentObject Is Nothing Then CloneRootNodeCheck(CheckObj)
        ' The text box always shows the full mask list after a change.
        txtPath.Text = m_clsRuleMasks.AllDirMasks
      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally
        If HeldCheckState Then m_InternallyUpdatingCheckState = False
        cSPI.MELRADEXExit(TraceId)
      End Try

    End Sub

    ''' <summary>
    ''' Sets NewState on every loaded descendant, depth first; callers hold the guard flag, so these
    ''' changes do not re-enter the handler.
    ''' </summary>
    Private Sub SetChildNodesCheckState(ParentShellObj As ShellObject, NewState As Boolean?)
      If ParentShellObj.Children IsNot Nothing Then
        For Each childObject As ShellObject In ParentShellObj.Children
          childObject.IsChecked = NewState
          SetChildNodesCheckState(childObject, NewState)
        Next
      End If
    End Sub

    ''' <summary>
    ''' Marks every ancestor indeterminate up to the top, and copies the top node's state to the
    ''' other roots when the walk reaches it.
    ''' </summary>
    Private Sub SetParentNodeIndeterminate(ShellObj As ShellObject)
      Try
        If ShellObj.ParentObject IsNot Nothing Then
          Dim ParentObject As ShellObject = ShellObj.ParentObject
          ParentObject.IsChecked = Nothing
          SetParentNodeIndeterminate(ParentObject)
          ' Runs after the recursive call, so the root copy happens once the whole chain is
          ' marked.
          If ParentObject.ParentObject Is Nothing Then CloneRootNodeCheck(ParentObject)
        End If
      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Me, "", "")
      End Try
    End Sub

    ''' <summary>
    ''' Adjusts each tree item as it is created: SQL servers and files lose their expander,
    ''' "Network" children sort by name, and for the three DescriptionId values tested, children
    ''' sort with folders before files and then by name.
    ''' </summary>
    Private Sub rtvFolders_ItemPrepared(sender As Object, e As RadTreeViewItemPreparedEventArgs) Handles rtvFolders.ItemPrepared
      Try
        Dim RootItem As RadTreeViewItem = e.PreparedItem
        ' SQL server entries never have children.
        If TypeOf RootItem.Item Is SPISQLServer Then
          RootItem.IsLoadOnDemandEnabled = False
        End If
        If TypeOf RootItem.Item Is ShellObject Then
          Dim RootObj As ShellObject = CType(RootItem.Item, ShellObject)
          If RootObj.IsFile = False Then
            ' Network entries sort only by name.
            If RootObj.DisplayName = "Network" Then
              RootItem.Items.SortDescriptions.Add(New System.ComponentModel.SortDescription("DisplayName", System.ComponentModel.ListSortDirection.Ascending))
            Else
              'Show all containers then alphabetize them
              If (RootObj.DescriptionId = 3) OrElse (RootObj.DescriptionId = 8) OrElse (RootObj.DescriptionId = 7) Then
                ' IsFile ascending puts False before True, so folders come before files.
                RootItem.Items.SortDescriptions.Add(New System.ComponentModel.SortDescription("IsFile", System.ComponentModel.ListSortDirection.Ascending))
                RootItem.Items.SortDescriptions.Add(New System.ComponentModel.SortDescription("DisplayName", System.ComponentModel.ListSortDirection.Ascending))

              End If
            End If
          Else
            ' Files cannot be expanded.
            RootItem.IsLoadOnDemandEnabled = False
          End If
        End If
      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Me, "", "")
      End Try
    End Sub

    ''' <summary>
    ''' The change-logon button is disabled only when the SQLAuthentication code is selected and
    ''' enabled for every other code; exceptions are ignored.
    ''' </summary>
    Private Sub comboSourceAuthOption_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles comboSourceAuthOption.SelectionChanged
      Try
        If comboSourceAuthOption.SelectedItem IsNot Nothing Then
          If DirectCast(comboSourceAuthOption.SelectedItem, DBAuthItem).TypeCode = MELRADEXEnums.SQL_DBAuthenticationCodes.SQLAuthentication Then
            cmdChangeLogon.IsEnabled = False
          Else
            cmdChangeLogon.IsEnabled = True
          End If
        End If
      Catch ex As Exception

      End Try

    End Sub

    ''' <summary>
    ''' Runs a new SQL Server browse for the current agent, clearing the tree and using the local or
    ''' full choice from the radio buttons. Outside SQL mode it does nothing.
    ''' </summary>
    Private Sub BrowseSQLServers_Click(sender As Object, e As RoutedEventArgs)
      Try
        If Not m_ProcessingGetSqlServer Then Exit Sub
        ' Read on every click, so each browse uses the radio choice at that moment.
        m_SQLBrowseLocalServersOnly = rbBrowseLocal.IsChecked

        m_EnumeratedObjects.Clear()

        Dim eargs As New EnumerateArgs()
        eargs.ServerItem = ServerSet(m_ServerId)
        ' EnumerateSqlServers clears the service after each browse, so it is taken again from
        ' the agent, as Agents_SelectionChanged does. Nothing starts without a service.
        m_ComService = eargs.ServerItem.ComService
        BusyMessage = SPI_Msg(5897)
        ' The busy text is set even when the agent has no service, in which case no browse starts.
        If m_ComService IsNot Nothing Then
          Task.Factory.StartNew(Sub() EnumerateShellInBackground(eargs))
        End If
      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Me, "", "")
      End Try
    End Sub


    ''' <summary>
    ''' Turns the busy indicator on when the bound busy text becomes non-empty and off when it
    ''' empties, changing IsBusy only when the state differs; exceptions are ignored.
    ''' </summary>
    Private Sub BusyTaskMessage_Updated(sender As Object, e As DataTransferEventArgs)
      Try

        If Not String.IsNullOrEmpty(tbBusy.Text) AndAlso Not BusyIndicator.IsBusy Then
          BusyIndicator.IsBusy = True
        ElseIf String.IsNullOrEmpty(tbBusy.Text) AndAlso BusyIndicator.IsBusy Then
          BusyIndicator.IsBusy = False
        End If
      Catch ex As Exception
      End Try
    End Sub

    ''' <summary>
    ''' Raises PropertyChanged for the given name so bindings on this window refresh.
    ''' </summary>
    Private Sub OnWinPropertyChanged(ByVal Name As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

    ''' <summary>
    ''' Applies typed mask edits when the mouse leaves the text box in sub-folder mode: a
    ''' case-insensitive difference from the text saved on enter rebuilds the masks and the tree's
    ''' check states.
    ''' </summary>
    Private Sub txtPath_MouseLeave(sender As Object, e As MouseEventArgs)
      Try
        If m_ProcessingGetSubFolders AndAlso UCase(m_SavedPath) <> UCase(txtPath.Text) Then
          SetObjectRuleState(txtPath.Text, m_DoSubs)
        End If
      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      End Try
    End Sub

    ''' <summary>
    ''' Saves the text on entry so MouseLeave can tell whether it was edited.
    ''' </summary>
    Private Sub txtPath_MouseEnter(sender As Object, e As MouseEventArgs)
      Try
        If m_ProcessingGetSubFolders Then
          m_SavedPath = txtPath.Text
        End If
      Catch ex As Exception
        g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      End Try
    End Sub

    ''' <summary>
    ''' Both visibility properties depend on the path text, so every change refreshes their
    ''' bindings.
    ''' </summary>
    Private Sub txtPath_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtPath.TextChanged
      OnWinPropertyChanged("CredentialMsgVisibility")
      OnWinPropertyChanged("ExpandPathVisibility")
    End Sub
  End Class
End Namespace
