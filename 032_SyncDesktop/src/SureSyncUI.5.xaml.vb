' Part of the SureSyncUI user control that handles tree-view copy and paste, switching to another
' database, the archive rule dialog and resetting busy flags on schedules and relations. Copy
' encodes the selected schedule, job or rule as a comma-separated clipboard string holding the
' product, tree name, version, database and a TreeViewTag key. Paste parses those fields in the
' same order and dispatches on the decoded page type, so the two routines must change together.
' SwitchDatabase tears down the global server set, services and tree, opens the new database and
' falls back to the old one on failure, then rebuilds licences, folders and the status bar.
' RefreshDesktopObjects walks the desktop folders under a shared mutex and uses the two
' BusyChanged helpers to reset busy flags and refresh the tree items that changed.
Imports System.ComponentModel
Imports System.Data.Entity
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports ValriRiaLib
Imports SPIComServiceSetLib
Imports WelreRix
Imports SPIEMailLib
Imports ZendaTec
Imports SPILicenseLib
Imports QuaroTo
Imports SPISqlLib
Imports LandaRia
Imports SPIStdBaseWLib
Imports ElvaVo
Imports GalbeTec
Imports SyncCommonLib
Imports SyncLicenseLib
Imports SyncObjSecurityLib
Imports SyncSQLDBLib
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView

Namespace SyncDesktop
Partial Public Class SureSyncUI
    Inherits System.Windows.Controls.UserControl
    Implements INotifyPropertyChanged

#Region "SureSyncUI Private variables"


    ''' <summary>
    ''' Owning main window. Its DesktopBusyStart/DesktopBusyEnd pairs bracket paste, database switch
    ''' and refresh, and SwitchDatabase also sets its progress message and rebuilds its status bar.
    ''' </summary>
    Public Property ParentWindow As MainWindow

    ''' <summary>
    ''' Properties panel shown beside the tree. SwitchDatabase clears its DataContext so it stops
    ''' showing an object from the database being closed.
    ''' </summary>
    Friend WithEvents PropControl As PropertiesControl

#End Region

#Region "Proptects events in SyncObjCollection"
    ''' <summary>
    '''  Copy Item To Clipboard
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CopyItemToClipboard()
        ' Handle returned by MELRADEXEnter and passed back to MELRADEXExit in Finally, so the
        ' trace closes on every exit path, including the early Exit Sub.
        Dim MELRADEXTrace As Int32
        Try
            'NOTE: This routine doesn't copy objects themselves to the clipboard
            'Instead, the info needed to copy is copied to the clipboard. This info
            'needs to match the pattern in the paste routine. If this routine changes,
            'it will affect the paste routine, too.
            MELRADEXTrace = cSPI.MELRADEXEnter("SureSyncUI.CopyItemToClipboard", MELRADEXBase.EnterExitTraceLevels.BeginEnd)

            Dim SelectedObject As TreeObjectItem

            ' With nothing selected, the cast yields Nothing and the next line throws; the general
            ' Catch then reports it through SPI_AssertNotify.
            SelectedObject = DirectCast(treeObjects.SelectedItem, TreeObjectItem)

            ' A job-definitions node stands for its job, so the copy uses the job record and the
            ' job's folder id.
            If SelectedObject.FolderType = TreeObjectItem.TreeObjectType.JobDefinitions Then
                'When a Relation is selected in the tree-view, get the Job record for the selected Relation:
                SelectedObject = (DirectCast(SelectedObject, JobDefinitionItem)).JobItem
            End If

            Dim FolderID As Integer

            FolderID = SelectedObject.DesktopFolderId()

            ' Ids left at zero mark fields that don't apply to the selected type. For example, a
            ' schedule copy carries JobId 0 and RuleNumber 0.
            Dim ACOScheduleId As Integer = 0
            Dim ACOJobId As Integer = 0
            Dim intRuleNumber As Integer = 0
            Dim StepNumber As Integer = 0

            Dim PropPageType As PropertyPageTypes
            Dim SysPropPageType As PropertyPageTypes

            Dim ObjName As String = ""

            Dim TreeKey As TreeViewTag
            Dim Title As String
            Dim DatabaseName As String
            Dim ServerName As String

            ' PropPageType picks the status page for the object and SysPropPageType picks its
            ' definition page. PasteItem later dispatches on PropPageType alone.
            If SelectedObject.FolderType = TreeObjectItem.TreeObjectType.Schedule Then
                Dim SchedItem = DirectCast(SelectedObject, DesktopScheduleItem)
                ACOScheduleId = SchedItem.ScheduleId
                ObjName = SchedItem.ObjectName
                PropPageType = PropertyPageTypes.Schedule_Status
                SysPropPageType = PropertyPageTypes.Schedule
                If SchedItem.IsMonitor Then
                    PropPageType = PropertyPageTypes.Schedule_Status_Monitor
                    SysPropPageType = PropertyPageTypes.Schedule_Monitor
                End If
            ElseIf SelectedObject.FolderType = TreeObjectItem.TreeObjectType.Job Then
                Dim JobItem = DirectCast(SelectedObject, DesktopJobItem)
                ACOJobId = JobItem.JobId
                ObjName = JobItem.ObjectName
                PropPageType = PropertyPageTypes.Relation_Status
                SysPropPageType = PropertyPageTypes.Definition_Job
                If JobItem.IsRestore Then
                    PropPageType = PropertyPageTypes.Restore_Status
                    SysPropPageType = PropertyPageTypes.Definition_Restore
                End If
            ElseIf SelectedObject.FolderType = TreeObjectItem.TreeObjectType.Rule Then
                ' A rule takes its SysPropPageType and JobId from its owning job, reached directly
                ' or through a rule set. ObjName stays empty for rules.
                Dim RuleItem = DirectCast(SelectedObject, DesktopRuleItem)
                intRuleNumber = RuleItem.RuleNumber
                PropPageType = PropertyPageTypes.Rule_Definition

                Dim JobItem As DesktopJobItem = Nothing

                If RuleItem.ParentFolder.FolderType = TreeObjectItem.TreeObjectType.RuleSet Then
                    JobItem = DirectCast(RuleItem.ParentFolder, RuleSet).ParentJob
                Else
                    JobItem = DirectCast(RuleItem.ParentFolder, DesktopJobItem)
                End If
                SysPropPageType = PropertyPageTypes.Definition_Job
                If JobItem.IsRestore Then
                    SysPropPageType = PropertyPageTypes.Definition_Restore
                End If
                ACOJobId = JobItem.JobId
            Else
                ' Any other node type cannot be copied, and the beep is the only feedback.
                Beep()
                Exit Sub
            End If

            'Get TreeKey
            TreeKey = New TreeViewTag()
            ' These fields are packed into TreeKey.Key, which PasteItem reads back into a new
            ' TreeViewTag to learn the page type. StepNumber, PropFlags and PropTab carry fixed
            ' values on copy.
            TreeKey.DesktopFolderId = FolderID
            TreeKey.Name = ObjName
            TreeKey.Permissions = SelectedObject.Permissions
            TreeKey.PropFlags = 0
            TreeKey.PropPageType = PropPageType
            TreeKey.PropTab = ""
            TreeKey.JobId = ACOJobId
            TreeKey.RuleNumber = intRuleNumber
            TreeKey.ScheduleId = ACOScheduleId
            TreeKey.StepNumber = StepNumber
            TreeKey.SysPropPageType = SysPropPageType

            'Get Title
            Title = "SureSyncTree"
            ' The tree name records which ribbon tab the copy came from. Paste refuses it unless
            ' the current tab matches, so an endpoint item cannot be pasted into the SureSync
            ' tree.
            If Globals.g_SelectedRibbonTab = MainWindow.SelectedTabType.SyncEndpoint Then Title = "SyncEndpointTree"
            If Globals.g_SelectedRibbonTab = MainWindow.SelectedTabType.SQLProtection Then Title = "SQLProtectTree"

            'Get ServerName and DatabaseName
            DatabaseName = Globals.cSyncDBAccess.SQLServerName
            ' The register fields are joined to the server name with pipes. For example, server
            ' SQL1 with registers A and B gives SQL1|A|B; with Register1 empty, only the server
            ' name is used.
            If Len(Globals.cSyncDBAccess.Register1) > 0 Then
                DatabaseName = DatabaseName + "|" + Globals.cSyncDBAccess.Register1 + "|" + Globals.cSyncDBAccess.Register2
            End If
            ' Despite its name, ServerName ends up holding the whole clipboard text. The fields
            ' are: product, tree name, version, the word Copy, an empty quoted field, the quoted
            ' database name, the quoted server string and the key. Embedded quotes are doubled so
            ' each quoted value stays a single field.
            ServerName = cSPI.ProductName + "," + Title + "," + SPI_ProductVersion() + ",Copy,""""," +
                  """" + Replace(Globals.cSyncDBAccess.SQLDatabaseName, """", """""") +
                  """,""" + Replace(DatabaseName, """", """""") + """," + TreeKey.Key

            'Clipboard SetDataObject has a 10 retry limit, this occured
            'when Visual Studio has the Clipboard open, this needs to be investigated.
            System.Windows.Forms.Clipboard.SetDataObject(ServerName, False, 10, 200)

            ' The exact text placed on the clipboard is written to the log only when logging is
            ' active.
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("TextForClipboard: " & ServerName, True, True)
        Catch exCom As COMException
            ' A COMException here means the clipboard stayed locked through the retries. The alert
            ' names the window holding it, taken from GetOpenClipboardWindowText.
            g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(msgids.MSG6081_OpenClipboard_Fail), GetOpenClipboardWindowText()))
            SPI_AssertNotify(exCom)
        Catch ex As Exception
            SPI_AssertNotify(ex)
        Finally
            cSPI.MELRADEXExit(MELRADEXTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the caption of the window that currently has the clipboard open. It falls back to
    ''' the stock text SPI_Msg(1851) when no window is reported or any API call throws.
    ''' </summary>
    Private Function GetOpenClipboardWindowText() As String
        Dim windowHandle As IntPtr
        Dim windowText As String = SPI_Msg(1851)
        'Make a best effort to get the text of the window that is holding the clipboard open

        Try
            windowHandle = WinAPIs.GetOpenClipboardWindow()
            ' GetOpenClipboardWindow returns zero when no window holds the clipboard, and the
            ' default text is kept in that case.
            If windowHandle <> IntPtr.Zero Then
                ' The buffer is sized from GetWindowTextLength, and GetWindowText fills it up to
                ' that count.
                Dim capacity As Int32 = WinAPIs.GetWindowTextLength(windowHandle)
                Dim stringBuilder As New StringBuilder(capacity)
                WinAPIs.GetWindowText(windowHandle, stringBuilder, capacity)
                windowText = stringBuilder.ToString
            End If
        Catch ex As Exception
            ' A failure goes only to the debug notifier, and the caller still receives the default
            ' text.
            g_WPFThemes.DebugNotify(ex, Me)
        End Try
        Return windowText
    End Function

    ''' <summary>
    ''' Paste is used for copy and paste in tree-view and Windows Explorer:
    ''' </summary>
    Public Sub PasteItem()
        Dim MELRADEXTrace As Int32
        Try
            MELRADEXTrace = cSPI.MELRADEXEnter("SureSyncUI.PasteItem", MELRADEXBase.EnterExitTraceLevels.BeginEnd)
            Dim PasteAction As String
            Dim ClipboardText As String
            Dim CopyOrMove As String

            ' Each MELRADEX_ParseDelimitedString call on ClipboardText returns the next comma
            ' field, so ClipboardText shrinks as fields are read, in the order CopyItemToClipboard
            ' wrote them.
            ClipboardText = Clipboard.GetText

            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Clipboard text: " & ClipboardText, True, True)

            'Determine if item from another SureSync screen:
            Dim ObjectType As String = cSPI.MELRADEX_ParseDelimitedString(ClipboardText, ",").Trim()
            ' Text is accepted only when its first field is this product's name, or "ArchiveSync"
            ' when the licence has the archive option. Anything else, including plain text from
            ' other programs, beeps and stops.
            If ObjectType <> cSPI.ProductName Then
                If Not (Globals.cSyncLicense.ArchiveLicense AndAlso ObjectType = "ArchiveSync") Then
                    Beep()
                    Exit Sub
                End If
            End If

            PasteAction = cSPI.MELRADEX_ParseDelimitedString(ClipboardText, ",").Trim()

            ' On any other ribbon tab, no tree-name check is made.
            If Globals.g_SelectedRibbonTab = MainWindow.SelectedTabType.SureSync Then
                If PasteAction <> "SureSyncTree" Then Exit Sub
            ElseIf Globals.g_SelectedRibbonTab = MainWindow.SelectedTabType.SyncEndpoint Then
                If PasteAction <> "SyncEndpointTree" Then Exit Sub
            ElseIf Globals.g_SelectedRibbonTab = MainWindow.SelectedTabType.SQLProtection Then
                If PasteAction <> "SQLProtectTree" Then Exit Sub
            End If

            '04/10/2021: Include minor version in version number on product record.
            'Compare this product record's major and minor version only, not the point revision.
            PasteAction = cSPI.MELRADEX_ParseDelimitedString(ClipboardText, ",").Trim()
            ' Example: product version 5.2 gives the prefix "5.2.". A clipboard version of
            ' "5.2.14" passes, while "5.21.0" fails because its first four characters are "5.21";
            ' the trailing dot stops one minor number from matching a longer one.
            Dim VersionStringMajMin = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location).ProductMajorPart &
                    "." & FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location).ProductMinorPart & "."

            'Check the Version number of the current clipboard Text
            If Left(PasteAction, Len(VersionStringMajMin)) <> VersionStringMajMin Then
                Beep()
                Exit Sub
            End If
            ' CopyOrMove keeps everything after the version field (the Copy marker, the empty
            ' field, database, server and key), and it is what the paste routines receive.
            CopyOrMove = ClipboardText
            ' These four reads discard Copy, the empty field, the database and the server, leaving
            ' only the TreeViewTag key in ClipboardText.
            PasteAction = cSPI.MELRADEX_ParseDelimitedString(ClipboardText, ",")
            PasteAction = cSPI.MELRADEX_ParseDelimitedString(ClipboardText, ",")
            PasteAction = cSPI.MELRADEX_ParseDelimitedString(ClipboardText, ",")
            PasteAction = cSPI.MELRADEX_ParseDelimitedString(ClipboardText, ",")
            'The fields from the clipboard don't affect the paste operation

            Dim ParentFolderID As Integer
            Dim SelectedObject As TreeObjectItem
            ' The paste target is the selected node. As in copy, a job-definitions node is
            ' replaced by its job.
            SelectedObject = DirectCast(treeObjects.SelectedItem, TreeObjectItem)
            If SelectedObject.FolderType = TreeObjectItem.TreeObjectType.JobDefinitions Then
                SelectedObject = (DirectCast(SelectedObject, JobDefinitionItem)).JobItem
            End If

            ParentFolderID = SelectedObject.DesktopFolderId()

            Dim ACOScheduleId As Integer = 0
            Dim ACOJobId As Integer = 0
            Dim intRuleNumber As Integer = 0
            If SelectedObject.FolderType = TreeObjectItem.TreeObjectType.Schedule Then
                ACOScheduleId = (DirectCast(SelectedObject, DesktopScheduleItem)).ScheduleId()
            ElseIf SelectedObject.FolderType = TreeObjectItem.TreeObjectType.Job Then
                ACOJobId = (DirectCast(SelectedObject, DesktopJobItem)).JobId()
                ' A job under a sync endpoint has a schedule as its parent, so that schedule's id
                ' is passed as well. Other jobs pass schedule id 0.
                If SelectedObject.IsSyncEndpointObject Then
                    Dim ParentItem = SelectedObject.ParentFolder
                    ACOScheduleId = (DirectCast(ParentItem, DesktopScheduleItem)).ScheduleId
                End If
            ElseIf SelectedObject.FolderType = TreeObjectItem.TreeObjectType.Rule Then
                Dim RuleItem = DirectCast(SelectedObject, DesktopRuleItem)
                intRuleNumber = RuleItem.RuleNumber()
                Dim JobItem As DesktopJobItem = Nothing

                If RuleItem.ParentFolder.FolderType = TreeObjectItem.TreeObjectType.RuleSet Then
                    JobItem = DirectCast(RuleItem.ParentFolder, RuleSet).ParentJob
                Else
                    JobItem = DirectCast(RuleItem.ParentFolder, DesktopJobItem)
                End If
                ACOJobId = JobItem.JobId
            End If

            ParentWindow.DesktopBusyStart(SPI_Msg(5219))
            Dim TreeKey = New TreeViewTag()
            ' Setting Key decodes the copied tag, so PropPageType identifies the copied object.
            ' Job and restore status go to PasteJobItem, schedule or monitor status go to
            ' PasteScheduleItem, and rule definitions go to PasteRuleItem; any other value pastes
            ' nothing.
            TreeKey.Key = ClipboardText
            If TreeKey.PropPageType = PropertyPageTypes.Relation_Status OrElse TreeKey.PropPageType = PropertyPageTypes.Restore_Status Then
                m_DesktopFoldersSet.PasteJobItem(CopyOrMove, ParentFolderID, ACOScheduleId, ACOJobId, intRuleNumber, False)
            ElseIf TreeKey.PropPageType = PropertyPageTypes.Schedule_Status OrElse TreeKey.PropPageType = PropertyPageTypes.Schedule_Status_Monitor Then
                m_DesktopFoldersSet.PasteScheduleItem(CopyOrMove, ParentFolderID, ACOScheduleId, ACOJobId, intRuleNumber)
            ElseIf TreeKey.PropPageType = PropertyPageTypes.Rule_Definition Then
                m_DesktopFoldersSet.PasteRuleItem(CopyOrMove, ParentFolderID, ACOScheduleId, ACOJobId, intRuleNumber)
            End If
            ' The clipboard is cleared after any paste attempt that reaches this point, whether or
            ' not a branch matched, so each copied item is pasted at most once.
            Clipboard.Clear()
            Exit Try
        Catch ex As Exception
            SPI_AssertNotify(ex)
        Finally
            ParentWindow.DesktopBusyEnd()
            cSPI.MELRADEXExit(MELRADEXTrace)
        End Try
    End Sub

#End Region

#Region "SwitchDatabase"

    ''' <summary>
    ''' Closes the current database state and opens the database in NewDBMRU using DBOpenOptions,
    ''' reconnecting to the previous database if that fails. A second block then rebuilds servers,
    ''' licences, the tree and the status bar from whichever database is open.
    ''' </summary>
    Public Sub SwitchDatabase(ByVal DBOpenOptions As SyncSQLDB.ValidateDB_Options, ByVal NewDBMRU As DbMRUItem)
        Dim MELRADEXTrace As Int32
        Dim CurrentDatabase As String = ""
        Dim CurrentServer As String = ""
        Dim CurrentFailoverPartner As String = ""
        Dim CurrentRegister1 As String = ""
        Dim CurrentRegister2 As String = ""
        ' Records whether the closing database defines a Scheduler on this machine. The value is
        ' passed to CheckSchedulerDBChange after the switch.
        Dim SchedulerExists As Boolean = False

        ' Set when opening the new database fails or throws. The Finally block then reconnects to
        ' the original database.
        Dim CloseOriginalSchedulerSet As Boolean = False

        Try
            MELRADEXTrace = cSPI.MELRADEXEnter("SureSyncUI.SwitchDatabase", MELRADEXBase.EnterExitTraceLevels.BeginEnd)
            Dim Msg As String = SPI_Msg(msgids.MSG4691_SwitchDatabase)

            ParentWindow.DesktopBusyStart(Msg)

            Globals.cSyncCommon.GetDatabaseGUID(False)

            For Each ServerItem As MELRADEXServerItem In Globals.ServerSet.Servers
                ' Server names are compared case-insensitively with the local computer name.
                If ServerItem.HasScheduler AndAlso ServerItem.ServerName.ToLower = MachineName.LocalMachine.ComputerName.ToLower Then
                    SchedulerExists = True
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("A Scheduler is defined in the original database for the current machine. ", True, True)
                    ' A nonzero SchedBusyProcessId means the local Scheduler is busy. The switch
                    ' is refused and Exit Try skips the teardown, leaving
                    ' CloseOriginalSchedulerSet False; the rebuilding block below still runs.
                    If ServerItem.SchedBusyProcessId <> 0 Then
                        g_WPFThemes.DisplayAlert(SPI_Msg(msgids.MSG5221_ViewAiborted))
                        Exit Try
                    End If
                End If
            Next

            ' The connection details are saved before ValidateDB replaces them, so the Finally
            ' block can rebuild a DbMRUItem for the original database.
            CurrentDatabase = Globals.cSyncDBAccess.SQLDatabaseName
            CurrentServer = Globals.cSyncDBAccess.SQLServerName
            CurrentFailoverPartner = Globals.cSyncDBAccess.SQLFailoverPartner
            CurrentRegister1 = Globals.cSyncDBAccess.Register1
            CurrentRegister2 = Globals.cSyncDBAccess.Register2

            'Save selection before closing databse:
            SaveSelectedTreeNode(Globals.g_SelectedRibbonTab)

            Globals.cSyncCommon.SyncOptionsSet()

            ' The tree selection and property panel are cleared before the folder collection is
            ' emptied, so no view still binds to objects being dropped.
            treeObjects.SelectedItem = Nothing
            PropControl.DataContext = Nothing

            m_DesktopFoldersSet.DesktopFoldersCollection.Clear()

            ' The old server set is disposed and released here, and the second block creates a new
            ' one.
            Globals.ServerSet.Dispose()
            Globals.ServerSet = Nothing

            Globals.ServiceSet.DropAllServiceItemClasses()
            Globals.StatusServices.Clear()
            m_LastDBGuid = ""
            ' ValidateDB returns Nothing on success and a MELRADEXException on failure.
            Dim CloseStatus As LandaRia.MELRADEXException = Globals.cSyncDBAccess.ValidateDB(DBOpenOptions, NewDBMRU, Globals.g_MainWindow)
            If Not CloseStatus Is Nothing Then
                ' No alert is shown for a cancelled logon or for error -2147217842, but the
                ' reconnect to the original database still happens.
                If CloseStatus.ErrNumber <> msgids.MSG1001_LogonCancel AndAlso CloseStatus.ErrNumber <> -2147217842 Then
                    g_WPFThemes.DisplayAlert("Unable to open new database. " & vbNewLine & MELRADEXException.MELRADEX_ExceptionMessage(CloseStatus))
                End If
                'The original database was reconnected, but all our database-specific stuff is still in the process of being reset
                CloseOriginalSchedulerSet = True  ' Shut down the original Scheduler set if it exists
            End If
        Catch ex As Exception
            SPI_AssertNotify(ex)
            'The original database was reconnected, but all our database-specific stuff is still in the process of being reset
            CloseOriginalSchedulerSet = True  ' Shut down the original Scheduler set if it exists
        Finally
            ' Reconnects without an alert, using the saved database, server, failover partner and
            ' registers.
            If CloseOriginalSchedulerSet Then
                ' There was an error opening the new database or switching LOCAL over to the new database. Restore database connection to the
                'original database.
                Dim OriginalDBMRU As New DbMRUItem With {
                    .DatabaseName = CurrentDatabase, .DBConfigId = Guid.Empty, .Register1 = CurrentRegister1, .Register2 = CurrentRegister2,
                        .SQLFailoverPartner = CurrentFailoverPartner, .SQLInstanceName = CurrentServer}
                Dim CloseStatus As LandaRia.MELRADEXException = Globals.cSyncDBAccess.ValidateDB(SyncSQLDB.ValidateDB_Options.OpenWithoutAlert, OriginalDBMRU, Globals.g_MainWindow)
                ' If the reconnect also fails, no usable database remains, so the user is told and
                ' the main window is closed.
                If Not CloseStatus Is Nothing Then
                    'Unable to restore original database, so we must shut down the program.
                    Globals.g_WPFThemes.DisplayAlert("Unable to restore original database connection. " & vbNewLine & MELRADEXException.MELRADEX_ExceptionMessage(CloseStatus) & vbNewLine & vbNewLine &
                        "You will need to restart this application. ")
                    Globals.g_MainWindow.Close()
                End If
            End If
        End Try

        ' Runs after the first block however it ended (switched, refused or restored) and rebuilds
        ' state against the database cSyncDBAccess now holds.
        Try
            Globals.cSyncCommon.GetDatabaseGUID(True)

            ' The new server set is built and loaded before the licence objects, because
            ' SyncLicense takes ServerSet in its constructor.
            Globals.ServerSet = New MELRADEXServerSet(cSPI, Globals.ServiceSet, Globals.cSyncDBAccess)

            Globals.ServerSet.InitializeFromDatabase()

            ' The old licence object is disposed before a new SyncLicense is built.
            ' cSPILicense is then taken from the new one.
            Globals.cSPILicense.Dispose()

            Globals.cSyncLicense = New SyncLicense(cSPI, Globals.cSPIW, Globals.cSyncCommon, Globals.ServiceSet, Globals.ServerSet, Globals.g_WPFThemes)

            Globals.cSPILicense = Globals.cSyncLicense.cSPILicense

            Globals.cSyncLicense.VerifyLicense(False, True)

            ' The tree is reloaded for the SureSync tab, whichever tab was selected before.
            LoadDesktopFolders(MainWindow.SelectedTabType.SureSync)

            Globals.LoadDesktopOptions(False)

            Globals.VerifyAgents()

            ParentWindow.BusyProgressMessage = SPI_Msg(msgids.MSG3980_LoadSuresyncRegistration)
            ' The progress message stays on screen while the registrations load.
            Globals.cSyncLicense.GetSureSyncLicenses(Nothing, False)

            ' The three licensed-tab flags are cleared just before SetLicensedTabs is called.
            Globals.g_IsLicensedForSyncEndpoint = False
            Globals.g_IsLicensedForSQL = False
            Globals.g_IsLicensedForSuresync = False

            Globals.SetLicensedTabs()

            ParentWindow.BuildStatusBar()

            ' Receives the Scheduler flag recorded from the database that was closed.
            CheckSchedulerDBChange(True, SchedulerExists)
        Catch ex As Exception
            ' Errors while rebuilding go only to the debug notifier. Finally still notifies
            ' schedulers, ends the busy state and raises CurrentDbIsJet.
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            'Notify schedulers to change DB:
            AnySchedulerIsActive(True)

            ParentWindow.DesktopBusyEnd()

            ' Bindings on CurrentDbIsJet re-read the value for the database now open.
            RaisePropertyChanged("CurrentDbIsJet")

            cSPI.MELRADEXExit(MELRADEXTrace)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Shows the archive rule dialog modally, owned by the main window, then refreshes archive
    ''' rules in the tree whatever the dialog result.
    ''' </summary>
    Public Sub ArchiveRulesConfig()
        Dim ArchiveRuleForm As New ArchiveRuleForm With {.Owner = Application.Current.MainWindow}

        ArchiveRuleForm.ShowDialog()

        'Update all Archive rules in the tree-view:
        m_DesktopFoldersSet.ArchiveRulesUpdate()
    End Sub

#Region "ACO methods and events"

    ''' <summary>
    ''' This method marks all vwObjectStatus objects for running.  It does not touch the objects themselves. For all objects with
    ''' records in tObject status, marks all busy objects as no longer busy.  This is an interface routine, so it is mutexed with 
    ''' LoadObjectStatus DB.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RefreshDesktopObjects(ByVal SelectedObject As TreeObjectItem)
        Dim MELRADEXTrace As Int32
        ' Static, so it is kept per SureSyncUI instance across calls. A call arriving while
        ' another is in progress returns at once without waiting on the mutex.
        Static Throttle As Boolean = False
        If Not Throttle Then
            Try
                MELRADEXTrace = cSPI.MELRADEXEnter("SureSyncUI.RefreshDesktopObjects", MELRADEXBase.EnterExitTraceLevels.BeginEnd)
                ' m_StatusUpdateLock serialises this walk with other code using the same mutex. It
                ' is released in Finally, which also runs on the Exit Sub paths.
                m_StatusUpdateLock.WaitOne()
                Throttle = True

                ParentWindow.DesktopBusyStart(SPI_Msg(msgids.MSG6082_FolderLoad))

                ' One ObjectChange is reused for all updates. Only the fields each branch sets
                ' change between calls, so ScheduleId and JobKey are reset before the relation
                ' passes.
                Dim RE As New ObjectChange()
                ' Each inner loop also checks MELRADEX_TerminateProgram so a shutdown stops the
                ' walk. Exit Sub still runs Finally.
                If cSPI.MELRADEX_TerminateProgram Then Exit Sub

                For Each DesktopFolder As DesktopFolder In m_DesktopFoldersSet.DesktopFoldersCollection

                    ' SQL protection folders keep their schedules directly in FolderObjects, each
                    ' schedule listing its job definitions. Other folders keep schedules in
                    ' SchedulesSystemFolder.
                    If DesktopFolder.IsSqlProtectionObject Then
                        'Computerroot and logreceiver's SystemScheduleFolder is not in the tree-view.
                        If DesktopFolder.IsComputerRoot OrElse DesktopFolder.IsLogReceiver Then
                            ' Continue For also skips the monitor, relation and restore passes for
                            ' these folders.
                            Continue For
                        End If

                        'UPD XSP-1276
                        For Each Schedule As DesktopScheduleItem In
                            DesktopFolder.FolderObjects.Cast(Of DesktopScheduleItem)()

                            If cSPI.MELRADEX_TerminateProgram Then Exit Sub

                            If ScheduleBusyChanged(Schedule) Then
                                RE.PropertyType = PropertyPageTypes.Schedule_Status
                                RE.ScheduleId = Schedule.ScheduleId
                                RE.JobKey = Schedule.JobKey
                                Schedule.UpdateFolderItem(RE)
                            End If

                            'UPD XSP-1276
                            For Each JobItem As JobDefinitionItem In Schedule.JobsInSchedule

                                If cSPI.MELRADEX_TerminateProgram Then Exit Sub

                                ' Job-definition entries without a JobItem are skipped.
                                If Not JobItem.JobItem Is Nothing AndAlso RelationBusyChanged(JobItem.JobItem) Then
                                    RE.PropertyType = PropertyPageTypes.Relation_Status
                                    RE.RelationId = JobItem.JobItem.JobId
                                    JobItem.JobItem.UpdateFolderItem(RE)
                                End If
                            Next
                        Next
                    Else
                        ' A folder may lack a system subfolder or its object list, so both are
                        ' checked before iterating.
                        If Not DesktopFolder.SchedulesSystemFolder Is Nothing AndAlso Not DesktopFolder.SchedulesSystemFolder.FolderObjects Is Nothing Then
                            For Each Schedule As DesktopScheduleItem In
                                DesktopFolder.SchedulesSystemFolder.FolderObjects.Cast(Of DesktopScheduleItem)()

                                If cSPI.MELRADEX_TerminateProgram Then Exit Sub

                                If ScheduleBusyChanged(Schedule) Then
                                    RE.PropertyType = PropertyPageTypes.Schedule_Status
                                    RE.ScheduleId = Schedule.ScheduleId
                                    RE.JobKey = Schedule.JobKey
                                    Schedule.UpdateFolderItem(RE)
                                End If
                            Next
                        End If
                    End If


                    If Not DesktopFolder.MonitorsSystemFolder Is Nothing AndAlso Not DesktopFolder.MonitorsSystemFolder.FolderObjects Is Nothing Then
                        For Each Schedule As DesktopScheduleItem In
                            DesktopFolder.MonitorsSystemFolder.FolderObjects.Cast(Of DesktopScheduleItem)()

                            If cSPI.MELRADEX_TerminateProgram Then Exit Sub

                            If ScheduleBusyChanged(Schedule) Then
                                ' Monitors are reported with the monitor status page type rather
                                ' than Schedule_Status.
                                RE.PropertyType = PropertyPageTypes.Schedule_Status_Monitor
                                RE.ScheduleId = Schedule.ScheduleId
                                RE.JobKey = Schedule.JobKey
                                Schedule.UpdateFolderItem(RE)
                            End If
                        Next
                    End If

                    ' Cleared so relation updates don't carry the schedule id and job key of the
                    ' last schedule processed.
                    RE.ScheduleId = Nothing
                    RE.JobKey = Nothing

                    If Not DesktopFolder.RelationsSystemFolder Is Nothing AndAlso Not DesktopFolder.RelationsSystemFolder.FolderObjects Is Nothing Then
                        For Each JobItem As DesktopJobItem In
                                    DesktopFolder.RelationsSystemFolder.FolderObjects.Cast(Of DesktopJobItem)()

                            If cSPI.MELRADEX_TerminateProgram Then Exit Sub

                            ' Relations and restores both report through Relation_Status with the
                            ' job id.
                            If RelationBusyChanged(JobItem) Then
                                RE.PropertyType = PropertyPageTypes.Relation_Status
                                RE.RelationId = JobItem.JobId
                                JobItem.UpdateFolderItem(RE)
                            End If
                        Next
                    End If

                    If Not DesktopFolder.RestoresSystemFolder Is Nothing AndAlso Not DesktopFolder.RestoresSystemFolder.FolderObjects Is Nothing Then
                        For Each JobItem As DesktopJobItem In
                                        DesktopFolder.RestoresSystemFolder.FolderObjects.Cast(Of DesktopJobItem)()

                            If cSPI.MELRADEX_TerminateProgram Then Exit Sub

                            If RelationBusyChanged(JobItem) Then
                                RE.PropertyType = PropertyPageTypes.Relation_Status
                                RE.RelationId = JobItem.JobId
                                JobItem.UpdateFolderItem(RE)
                            End If
                        Next
                    End If
                Next

            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Me)
            Finally
                ' The caller's selected node is scrolled back into view after the refresh, even
                ' when the walk ended early.
                If Not SelectedObject Is Nothing Then ScrollTreeNodeIntoView(SelectedObject, ExpNode_Flags.None, Nothing)
                ParentWindow.DesktopBusyEnd()
                Throttle = False
                cSPI.MELRADEXExit(MELRADEXTrace)
                m_StatusUpdateLock.ReleaseMutex()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Resets the job's busy state through JobResetBusy and returns True only when that reports a
    ''' change, logging an information event named after the job. A DBConcurrencyException counts as
    ''' no change, and other errors go to the debug notifier and return False.
    ''' </summary>
    Private Function RelationBusyChanged(ByVal RelItem As DesktopJobItem) As Boolean
        Dim bStatusChanged As Boolean = False
        Dim JobBusy As MELRADEXSyncBusy = Nothing
        Dim IsStatusChanged As Boolean
        Try
            JobBusy = New MELRADEXSyncBusy(Globals.cSyncCommon)
            Try
                'UPD XSP-1328
                IsStatusChanged = JobBusy.JobResetBusy(RelItem.JobId, Nothing)
            Catch Ex As DBConcurrencyException
                IsStatusChanged = False
            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Me)
            End Try

            If IsStatusChanged Then Globals.cSPIW.SPI_LogEvent(String.Format(SPI_Msg(msgids.MSG5225_RelationHasChanged), RelItem.ObjectName), System.Diagnostics.EventLogEntryType.Information, 0)
            bStatusChanged = IsStatusChanged
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try
        Return bStatusChanged
    End Function

    ''' <summary>
    ''' Same pattern for a schedule, using ScheduleResetBusy(id, False). Monitors and ordinary
    ''' schedules log different event messages when their status changed.
    ''' </summary>
    Private Function ScheduleBusyChanged(SchedItem As DesktopScheduleItem) As Boolean
        Dim bStatusChanged As Boolean = False
        Dim SchedBusy As MELRADEXSyncBusy = Nothing
        Dim IsStatusChanged As Boolean
        Try
            SchedBusy = New MELRADEXSyncBusy(Globals.cSyncCommon)
            Try
                'UPD XSP-1328
                IsStatusChanged = SchedBusy.ScheduleResetBusy(SchedItem.ScheduleId, False)
            Catch Ex As DBConcurrencyException
                IsStatusChanged = False
            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Me)
            End Try

            If IsStatusChanged Then
                cSPI.MELRADEX_ErrClear()
                If SchedItem.IsMonitor Then
                    Globals.cSPIW.SPI_LogEvent(String.Format(SPI_Msg(770), SchedItem.ObjectName), System.Diagnostics.EventLogEntryType.Information, 0)
                Else
                    Globals.cSPIW.SPI_LogEvent(String.Format(SPI_Msg(649), SchedItem.ObjectName), System.Diagnostics.EventLogEntryType.Information, 0)
                End If
            End If
            bStatusChanged = IsStatusChanged
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try
        Return bStatusChanged
    End Function

#End Region

End Class

End Namespace
