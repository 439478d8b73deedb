Imports System.ComponentModel
Imports LandaRia
Imports LandaRia.MELRADEXBase
Imports ElvaVo
Imports QuaroTo
Imports ZendaTec
Imports SyncSQLDBLib

Namespace SyncDesktop
''' <summary>
''' Tree node for one computer (agent) of the server set, under the Servers or the Workstations
''' folder of the computers root. Like ConnectionItem, most properties read and write straight
''' through to the server set's item, so edits are live in memory until ApplyUpdates saves the server
''' set or CancelUpdates rejects them. Its children are the Listen Configurations folder (one
''' ListenItem per agent config) and the Outbound Connections folder (one ConnectionItem per
''' connection from this agent).
''' </summary>
Public Class ServerItem
    Inherits TreeObjectItem
    Private ModuleName As String = "ServerItem"
    Private m_ServerId As Int32 = 0
    Private m_ListenSysFolder As DesktopSystemFolder = Nothing
    Private m_ConnectionSysFolder As DesktopSystemFolder = Nothing
    ''' <summary>
    ''' The confirmation password, kept here only to be compared with AgentReg2C. Nothing until the
    ''' user types one.
    ''' </summary>
    Private m_AgentReg2C2 As String = Nothing
    Private m_IsService As Boolean = False
    Private m_PasswordEntered As Boolean = False
    'Wizard values: the new computer's name and the access name advertised for it.
    Private m_ComputerName As String = ""
    Private m_AccessName As String = ""
    Private m_TestDestServerId As Int32 = 0

    Private _Server As MELRADEXServerItem
    ''' <summary>
    ''' Starts at DBDateZero so the first read outside wizard mode picks up the item of a reloaded
    ''' server set.
    ''' </summary>
    Dim m_LastServerLoad As Date = DBDateZero
    'NEVER use this "assigned" variable directly - use Server.
    Public ReadOnly Property Server As MELRADEXServerItem
        Get
            'We always reload the server item if the server set was loaded again from the database
            If Not m_AsWizard AndAlso m_LastServerLoad < Globals.ServerSet.LastInitializeFromDatabase Then
                Dim lServer = Globals.ServerSet.ServersById(m_ServerId)
                If lServer IsNot Nothing Then _Server = lServer
                m_LastServerLoad = Date.UtcNow
            End If
            Return _Server
        End Get
    End Property

    Public Sub New(Server As MELRADEXServerItem, ParentDesktopFolder As DesktopFolder, ParentFolder As TreeObjectItem)
        Dim lLevel As Int32
        Try
            lLevel = cSPI.MELRADEXEnter(ModuleName + "." + System.Reflection.MethodBase.GetCurrentMethod().Name, MELRADEXBase.EnterExitTraceLevels.Function)
            FolderType = TreeObjectType.Server
            _Server = Server
            m_ServerId = Server.ServerId
            Me.ParentDesktopFolder = ParentDesktopFolder
            Me.ParentFolder = ParentFolder
            m_DesktopFolderId = ParentDesktopFolder.DesktopFolderId
            IsSqlProtectionObject = ParentDesktopFolder.IsSqlProtectionObject
            IsSyncEndpointObject = ParentDesktopFolder.IsSyncEndpointObject
            Permissions = ParentDesktopFolder.Permissions
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(Server.ToString, True, True)
            ' Tree path is "M" plus the server id, e.g. id 12 gives "M12".
            PathName = "M" & m_ServerId.ToString
            SetUIProperties()
            SetOriginalValues()
            LoadChildren()
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(lLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Wizard item for a new computer. RunWizard adds it to the server set on Finish.
    ''' </summary>
    Public Sub New(ParentDesktopFolder As DesktopFolder)
        Dim lLevel As Int32
        Try
            lLevel = cSPI.MELRADEXEnter(ModuleName + "." + System.Reflection.MethodBase.GetCurrentMethod().Name, MELRADEXBase.EnterExitTraceLevels.Function)
            FolderType = TreeObjectType.Server
            _Server = Nothing
            Me.ParentDesktopFolder = ParentDesktopFolder
            Me.ParentFolder = ParentDesktopFolder
            m_DesktopFolderId = ParentDesktopFolder.DesktopFolderId
            Permissions = ParentDesktopFolder.Permissions
            ' Must be set before SetUIProperties so the wizard shows only the computer name page.
            m_AsWizard = True
            SetUIProperties()
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(lLevel)
        End Try
    End Sub

    Private _WizardForm As WizardForm
    Public Property WizardForm As WizardForm
        Get
            Return _WizardForm
        End Get
        Set(value As WizardForm)
            _WizardForm = value
        End Set
    End Property

#Region "Properties"
    Public ReadOnly Property ServerId As Int32
        Get
            Return m_ServerId
        End Get
    End Property

    Public ReadOnly Property ServerName As String
        Get
            If Server Is Nothing Then Return m_ComputerName
            Return Server.ServerName
        End Get
    End Property

    Public ReadOnly Property IsServer As Boolean
        Get
            Return Server IsNot Nothing AndAlso Server.IsServer
        End Get
    End Property

    Public ReadOnly Property ListenSysFolder As DesktopSystemFolder
        Get
            Return m_ListenSysFolder
        End Get
    End Property

    Public ReadOnly Property ConnectionSysFolder As DesktopSystemFolder
        Get
            Return m_ConnectionSysFolder
        End Get
    End Property

    ''' <summary>
    ''' True when the agent runs under the service's own credentials: no login name is stored.
    ''' Checking it clears the stored login name and password.
    ''' </summary>
    Public Property IsService As Boolean
        Get
            Return m_IsService
        End Get
        Set(value As Boolean)
            m_IsService = value
            If value Then
                Server.AgentReg1 = ""
                Server.AgentReg2 = ""
                m_AgentReg2C2 = Nothing
                m_PasswordEntered = False
                OnPropertyChanged("UserName", True)
            End If
            OnPropertyChanged("IsService", True)
            OnPropertyChanged("IsNotService", True)
            OnPropertyChanged("HasChanges", True)
        End Set
    End Property

    Public ReadOnly Property IsNotService As Boolean
        Get
            Return Not m_IsService
        End Get
    End Property

    Public Property UserName As String
        Get
            Return Server.AgentReg1C
        End Get
        Set(value As String)
            Server.AgentReg1C = Trim(value)
            OnPropertyChanged("HasChanges", True)
        End Set
    End Property

    Public Property AgentReg2C As String
        Get
            Return Server.AgentReg2C
        End Get
        Set(value As String)
            Server.AgentReg2C = value
            m_PasswordEntered = True
            OnPropertyChanged("HasChanges", True)
        End Set
    End Property

    Public Property AgentReg2C2 As String
        Get
            Return m_AgentReg2C2
        End Get
        Set(value As String)
            m_AgentReg2C2 = value
            m_PasswordEntered = True
        End Set
    End Property

    Public Property DiagTraceOutputIO As Boolean
        Get
            Return Server.TraceIOService
        End Get
        Set(value As Boolean)
            Server.TraceIOService = value
            OnPropertyChanged("HasChanges", True)
        End Set
    End Property

    Public Property DiagTraceOutputJournal As Boolean
        Get
            Return Server.TraceJrnlService
        End Get
        Set(value As Boolean)
            Server.TraceJrnlService = value
            OnPropertyChanged("HasChanges", True)
        End Set
    End Property

    Public Property DiagTraceOutputStatus As Boolean
        Get
            Return Server.TraceStatusService
        End Get
        Set(value As Boolean)
            Server.TraceStatusService = value
            OnPropertyChanged("HasChanges", True)
        End Set
    End Property

    Public Property DiagTraceOutputDriver As Boolean
        Get
            Return Server.TraceDriver
        End Get
        Set(value As Boolean)
            Server.TraceDriver = value
            OnPropertyChanged("HasChanges", True)
        End Set
    End Property

    Public Property DiagTraceOutputPath As String
        Get
            Return Server.AgentTracePath
        End Get
        Set(value As String)
            Server.AgentTracePath = Trim(value)
            OnPropertyChanged("HasChanges", True)
        End Set
    End Property

    Public Property DiscoverOtherServices As Boolean
        Get
            Return Server.DiscoverOtherServices
        End Get
        Set(value As Boolean)
            Server.DiscoverOtherServices = value
            OnPropertyChanged("HasChanges", True)
        End Set
    End Property

    Public Property RunsScheduler As Boolean
        Get
            Return Server.RunsScheduler
        End Get
        Set(value As Boolean)
            Server.RunsScheduler = value
            OnPropertyChanged("HasChanges", True)
        End Set
    End Property

    Public Property SendIPAddresses As String
        Get
            Return Server.SendIPAddresses
        End Get
        Set(value As String)
            Server.SendIPAddresses = Trim(value)
            OnPropertyChanged("HasChanges", True)
        End Set
    End Property

    Public Property LimitMegabitsPerSecond As Double
        Get
            Return Server.SystemLimitMbps
        End Get
        Set(value As Double)
            Server.SystemLimitMbps = value
            OnPropertyChanged("HasChanges", True)
        End Set
    End Property

    Public Property LimitPercent As Double
        Get
            Return Server.SystemLimitPercent
        End Get
        Set(value As Double)
            Server.SystemLimitPercent = value
            OnPropertyChanged("HasChanges", True)
        End Set
    End Property

    Public Property MaxFileCopies As Short
        Get
            Return Server.MaxFileCopies
        End Get
        Set(value As Short)
            Server.MaxFileCopies = value
            OnPropertyChanged("HasChanges", True)
        End Set
    End Property

    Public Property MaxDiskBusy As Single
        Get
            Return Server.MaxDiskBusy
        End Get
        Set(value As Single)
            Server.MaxDiskBusy = value
            OnPropertyChanged("HasChanges", True)
        End Set
    End Property

    Public Property TimeoutSeconds As Short
        Get
            Return Server.TimeoutSeconds
        End Get
        Set(value As Short)
            Server.TimeoutSeconds = value
            OnPropertyChanged("HasChanges", True)
        End Set
    End Property

    ''' <summary>
    ''' The computer's Compress setting, the bit the agents import and export files carry as
    ''' "Compress".
    ''' </summary>
    Public Property CompressTransmissions As Boolean
        Get
            Return (Server.Flags And SureSyncEnums.ServersFlags.SFE_READ_COMPRESSED_DATA) <> 0
        End Get
        Set(value As Boolean)
            If value Then
                Server.Flags = Server.Flags Or SureSyncEnums.ServersFlags.SFE_READ_COMPRESSED_DATA
            Else
                Server.Flags = Server.Flags And Not SureSyncEnums.ServersFlags.SFE_READ_COMPRESSED_DATA
            End If
            OnPropertyChanged("HasChanges", True)
        End Set
    End Property

    ''' <summary>
    ''' Wizard: the name of the new computer (DNS name or IP address).
    ''' </summary>
    Public Property ComputerName As String
        Get
            Return m_ComputerName
        End Get
        Set(value As String)
            m_ComputerName = Trim(value)
            OnPropertyChanged("ComputerName", True)
        End Set
    End Property

    ''' <summary>
    ''' Wizard: the access name the new computer's default listen configurations advertise.
    ''' </summary>
    Public Property Name As String
        Get
            Return m_AccessName
        End Get
        Set(value As String)
            m_AccessName = Trim(value)
            OnPropertyChanged("Name", True)
        End Set
    End Property

    ''' <summary>
    ''' Running agents other than this one, for the destination of TestDestConnection.
    ''' </summary>
    Public ReadOnly Property AvailableServers As List(Of MELRADEXServerItem)
        Get
            Return (From s As MELRADEXServerItem In Globals.ServerSet.Servers Where s.ServerId <> m_ServerId AndAlso s.AgentRunning
                    Order By s.ServerName Select s).ToList
        End Get
    End Property

    Public Property TestDestServerId As Int32
        Get
            Return m_TestDestServerId
        End Get
        Set(value As Int32)
            m_TestDestServerId = value
        End Set
    End Property

    Public Overrides ReadOnly Property HasChanges As Boolean
        Get
            Return (Server IsNot Nothing AndAlso Server.HasChanges) OrElse MyBase.HasChanges()
        End Get
    End Property
#End Region

#Region "Overrides"
    Public Overrides Sub ApplyUpdates(Optional ByVal PassedContext As SureSyncEntities = Nothing)
        Dim lLevel As Int32
        Try
            lLevel = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, MELRADEXBase.EnterExitTraceLevels.Function)
            ' None validates every page, not just one tab.
            ValidateInput(UIPropertyTabs.None)
            If HasErrors Then
                Globals.g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(5919) & vbCrLf & "{0}", [Error]))
                RaisePropChngOnChangedPropertyErrors()
                Return
            End If
            If Server IsNot Nothing AndAlso Server.HasChanges Then
                Globals.ServerSet.UpdateDatabase(PassedContext)
                m_AgentReg2C2 = Nothing
                m_PasswordEntered = False
                UpdateObjectChange = New ObjectChange
                With UpdateObjectChange
                    .DBGuid = New Guid(Globals.cSyncCommon.GetDatabaseGUID)
                    .Flags = ObjectChange.ObjChangeFlags.ServersChange
                    If m_AsWizard Then .Flags = .Flags Or ObjectChange.ObjChangeFlags.WizardCreated Or ObjectChange.ObjChangeFlags.AddOrAttach
                    .FolderId = Globals.g_ComputersFolderId
                    .NextExecution = MELRADEXBase.DBDateZero
                    .PropertyType = MELRADEXEnums.PropertyPageTypes.ptComputerAccounts
                    .ServerId = m_ServerId
                End With
                ' In wizard mode the caller applies the change record to the tree and sends it.
                If Not AsWizard Then
                    ParentDesktopFoldersSet.RaiseInternalObjChanged(New DesktopFoldersSet.InteralObjectChangedArgs(UpdateObjectChange, True, ParentFolder))
                    Globals.SendChangeRec(UpdateObjectChange, ObjectName)
                End If
            End If
            RaiseHasChangesOnAll()
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(lLevel)
        End Try
    End Sub

    Public Overrides Sub DbUpdateCompleted(UpdatePerformed As UpdateType, Optional SkipObjectChanges As Boolean = False)
        RaiseHasChangesOnAll()
    End Sub

    Public Overrides Sub CancelUpdates()
        Try
            If Server IsNot Nothing AndAlso Server.HasChanges Then
                Using lContext = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)
                    Server.RejectChanges(lContext)
                End Using
            End If
            MyBase.CancelUpdates()
            SetOriginalValues()
            RaiseHasChangesOnAll()
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the computer from the server set and the database, with its listen configurations
    ''' and connections. A computer that a job's root path still uses is refused.
    ''' </summary>
    Public Overrides Function DeleteItem(Optional ByVal ForceDelete As Boolean = False,
                                         Optional ByVal PassedContext As SureSyncEntities = Nothing) As Boolean
        Dim lLevel As Int32
        Dim lDeleted As Boolean = False
        Try
            lLevel = cSPI.MELRADEXEnter(ModuleName & ".DeleteItem", MELRADEXBase.EnterExitTraceLevels.Function)
            If Globals.ServerSet.IsAgent(m_ServerId) Then
                Globals.g_WPFThemes.DisplayAlert(String.Format("You can't delete computer {0}. A job's root path uses it.", ServerName))
                Exit Try
            End If
            If Not ForceDelete AndAlso Not Globals.g_WPFThemes.DisplayConfirm(String.Format("Are you sure you want to delete computer {0}?", ServerName)) Then Exit Try

            Globals.ServerSet.Remove(m_ServerId, True)
            ParentDesktopFoldersSet.RemoveConnectionObjectsForServer(m_ServerId)
            ParentFolder.RemoveChildObject(Me)
            IsDeleted = True
            UpdateObjectChange = New ObjectChange With {
                .Flags = ObjectChange.ObjChangeFlags.ServersChange Or ObjectChange.ObjChangeFlags.Deleted,
                .FolderId = Globals.g_ComputersFolderId,
                .NextExecution = DBDateZero,
                .PropertyType = MELRADEXEnums.PropertyPageTypes.ptComputerAccounts,
                .ServerId = m_ServerId}
            Globals.SendChangeRec(UpdateObjectChange, ObjectName)
            lDeleted = True
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(lLevel)
        End Try
        Return lDeleted
    End Function

    ''' <summary>
    ''' The computer is refreshed in place from the server set; Me is returned.
    ''' </summary>
    Public Overrides Function UpdateFolderItem(ByVal ArgClass As ObjectChange) As TreeObjectItem
        SetOriginalValues()
        LoadChildren()
        RaiseHasChangesOnAll()
        Return Me
    End Function

    Public Overrides Function RunWizard(ByRef WizNav As WizardNavigation) As Object
        Dim lLevel As Int32
        Dim lReturn As Object = Nothing
        Try
            lLevel = cSPI.MELRADEXEnter(ModuleName & ".RunWizard", MELRADEXBase.EnterExitTraceLevels.Function)
            If WizNav.WizardForm IsNot Nothing Then WizardForm = WizNav.WizardForm
            Select Case WizNav.NextOperation
                Case WizardNavigation.Direction.Start
                    WizPropertyIdx = 0
                Case WizardNavigation.Direction.GoToNext
                    ValidateInput(UIPropertyControls(WizPropertyIdx))
                    If HasErrors Then
                        Globals.g_WPFThemes.DisplayAlert(SPI_Msg(5910) & vbCrLf & [Error])
                        RaisePropChngOnChangedPropertyErrors()
                        WizNav.HasErrors = True
                        Exit Function
                    End If
                    WizPropertyIdx += 1
                    If WizPropertyIdx >= UIPropertyControls.Count Then
                        WizPropertyIdx -= 1
                        Throw New ArgumentException(SPI_Msg(5911), SPI_Msg(5909))
                    End If
                Case WizardNavigation.Direction.GoToPrevious
                    If WizPropertyIdx <= 0 Then Throw New ArgumentException(SPI_Msg(5922), SPI_Msg(5909))
                    m_PropertiesWithErrors.Clear()
                    WizPropertyIdx -= 1
                Case WizardNavigation.Direction.Cancel
                    WizPropertyIdx = -1
                    UIPropertyControls.Clear()
                    Exit Function
                Case WizardNavigation.Direction.Finish
                    ValidateInput(UIPropertyControls(WizPropertyIdx))
                    If HasErrors Then
                        Globals.g_WPFThemes.DisplayAlert(SPI_Msg(5910) & vbCrLf & [Error])
                        RaisePropChngOnChangedPropertyErrors()
                        WizNav.HasErrors = True
                        Exit Function
                    End If
                    ' The new computer joins the server set here; ApplyUpdates writes it.
                    Dim lRow = Globals.ServerSet.CreateNewServersRow(m_ComputerName, 0)
                    _Server = Globals.ServerSet.CreateServerItem(lRow, False)
                    _Server.NewServerAccessName = m_AccessName
                    m_ServerId = _Server.ServerId
                    PathName = "M" & m_ServerId.ToString
                    If Not WizNav.SkipApplyUpdates Then ApplyUpdates()
                    WizNav.HasErrors = HasErrors
                    If Not HasErrors Then
                        m_AsWizard = False
                        m_LastServerLoad = Date.UtcNow
                        SetUIProperties()
                        SetOriginalValues()
                        OnPropertyChanged("AsWizard", True)
                    End If
                    Exit Function
                Case Else
                    Throw New ArgumentException("Invalid NextOperation passed.")
            End Select
            WizNav.HasNext = (WizPropertyIdx < UIPropertyControls.Count - 1)
            WizNav.HasPrevious = (WizPropertyIdx <> 0 OrElse WizNav.IsNestedWizard)
            Select Case UIPropertyControls(WizPropertyIdx)
                Case UIPropertyTabs.ServerNewServer
                    lReturn = New ServerNewServerControl()
                    WizardHeader = "Computer Name"
                Case Else
                    Throw New ArgumentException(String.Format(SPI_Msg(5933)))
            End Select
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(lLevel)
        End Try
        Return lReturn
    End Function

    Protected Overrides Sub SetOriginalValues(Optional ByVal IsNewItem As Boolean = False, Optional RaiseChangeEvents As Boolean = False)
        m_OriginalHash.Clear()
        m_ChangedHash.Clear()
        'NOTE: GUI properties are read from the server set's item each time (get statement) so save nothing
        If Server IsNot Nothing Then
            m_ObjectName = Server.ServerName
            m_ObjectDescription = Server.OptionsText
            m_IsService = String.IsNullOrEmpty(Server.AgentReg1)
            ModuleName = String.Format("ServerItem[{0}]", m_ObjectName)
        End If
    End Sub

    Public Overrides Sub ValidateInput(TabType As TreeObjectItem.UIPropertyTabs)
        Try
            If TabType = UIPropertyTabs.ServerNewServer OrElse (TabType = UIPropertyTabs.None AndAlso m_AsWizard) Then
                ValidateProperty("ComputerName")
            End If
            If (TabType = UIPropertyTabs.ServerGeneral OrElse TabType = UIPropertyTabs.None) AndAlso Not m_AsWizard Then
                ValidateProperty("UserName")
                ValidateProperty("AgentReg2C2")
            End If
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub

    Protected Overrides Sub ValidateProperty(PropName As String)
        Select Case PropName
            Case "ComputerName"
                UpdatePropertyError(PropName, "")
                If String.IsNullOrEmpty(m_ComputerName) Then
                    UpdatePropertyError(PropName, "You must enter the computer's name.")
                ElseIf Globals.ServerSet.FindServerByName(m_ComputerName) IsNot Nothing AndAlso Globals.ServerSet.FindServerByName(m_ComputerName) IsNot _Server Then
                    UpdatePropertyError(PropName, String.Format("Computer {0} is already configured.", m_ComputerName))
                End If
            Case "UserName"
                UpdatePropertyError(PropName, "")
                If Not m_IsService AndAlso String.IsNullOrEmpty(UserName) Then
                    UpdatePropertyError(PropName, "You must enter a login name, or run under the service's credentials.")
                End If
            Case "AgentReg2C2"
                ' The two entries are compared only once a password has been typed.
                UpdatePropertyError(PropName, "")
                If m_PasswordEntered AndAlso Not m_IsService AndAlso AgentReg2C <> If(m_AgentReg2C2, "") Then
                    UpdatePropertyError(PropName, "The password and its confirmation do not match.")
                End If
        End Select
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Gives this computer and its listen configurations and connections the permissions passed.
    ''' </summary>
    Public Sub UpdatePermissions(ByVal NewPermissions As MELRADEXEnums.PermissionGrantedFlags)
        Permissions = NewPermissions
        For Each lFolder In {m_ListenSysFolder, m_ConnectionSysFolder}
            If lFolder Is Nothing Then Continue For
            lFolder.Permissions = NewPermissions
            For Each lChild In lFolder.FolderObjects
                lChild.Permissions = NewPermissions
            Next
        Next
        OnPropertyChanged("CanUpdate", True)
    End Sub

    ''' <summary>
    ''' Tests the connections from this desktop's machine to this computer, on a background thread.
    ''' </summary>
    Public Sub TestConnections()
        Dim lLevel As Int32
        Try
            lLevel = cSPI.MELRADEXEnter(ModuleName & ".TestConnections", MELRADEXBase.EnterExitTraceLevels.Function)
            ValidateInput(UIPropertyTabs.ServerGeneral)
            If HasErrors Then
                Globals.g_WPFThemes.DisplayAlert(SPI_Msg(5910) & vbCrLf & [Error])
                RaisePropChngOnChangedPropertyErrors()
                Exit Sub
            End If
            ' Pending changes are saved first so the test uses the credentials the agent will see.
            If HasChanges Then ApplyUpdates()
            Dim lSource = Globals.ServerSet.LocalServer
            If lSource Is Nothing Then lSource = Server
            Dim lMsg = String.Format("Testing connection to {0}...", ServerName)
            If m_AsWizard Then BusyTaskMessage = lMsg Else Globals.g_MainWindow.BusyTaskMessage = lMsg
            Dim lDest = Server
            Task.Factory.StartNew(Sub()
                                      TestConnection.TestEachConnection(Guid.Empty, lSource, lDest, Me, Me, WizardForm)
                                  End Sub, TaskCreationOptions.LongRunning)
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(lLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Asks this computer's agent to test its outbound connection to the chosen destination
    ''' (TestDestServerId), on a background thread.
    ''' </summary>
    Public Sub TestDestConnection()
        Dim lLevel As Int32
        Try
            lLevel = cSPI.MELRADEXEnter(ModuleName & ".TestDestConnection", MELRADEXBase.EnterExitTraceLevels.Function)
            Dim lDest = Globals.ServerSet.ServersById(m_TestDestServerId)
            If lDest Is Nothing Then
                Globals.g_WPFThemes.DisplayAlert("Select the destination computer to test. ")
                Exit Sub
            End If
            If HasChanges Then ApplyUpdates()
            Globals.g_MainWindow.BusyTaskMessage = String.Format("Testing connection from {0} to {1}...", ServerName, lDest.ServerName)
            Dim lSource = Server
            Task.Factory.StartNew(Sub()
                                      TestConnection.TestEachConnection(Guid.Empty, lSource, lDest, Me, Nothing, Nothing)
                                  End Sub, TaskCreationOptions.LongRunning)
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(lLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Saves pending changes and sends the current configuration to this computer's agent, so it
    ''' need not wait for the next job that references it. The restart of the service itself
    ''' needs the service's own key, which the desktop does not hold.
    ''' </summary>
    Public Sub SendConfigurationToAgent()
        Dim lLevel As Int32
        Try
            lLevel = cSPI.MELRADEXEnter(ModuleName & ".SendConfigurationToAgent", MELRADEXBase.EnterExitTraceLevels.Function)
            If HasChanges Then ApplyUpdates()
            Dim lExp As MELRADEXException = Nothing
            If Not Server.ComService.FileIOConnectToService(lExp) Then
                Globals.g_WPFThemes.DisplayAlert(String.Format("Failed to connect to {0}. ", Server.ComService.DisplayName(False)) & vbCrLf & MELRADEXException.MELRADEX_ExceptionMessage(lExp))
                Exit Sub
            End If
            Dim lNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {ServerName.ToUpperInvariant, MachineName.LocalMachine.ComputerNameUpper}
            Dim lConfigXml = Globals.ServiceSet.clsValriRia.CloneDBtoXML(Server.AgentReg1S, Server.AgentReg2S, lNames)
            Server.ComService.StatusMergeConfig(lConfigXml, "", 0)
            Globals.g_WPFThemes.DisplayAlert(String.Format("Configuration was successfully transmitted to {0}. ", ServerName))
        Catch ex As Exception
            Globals.g_WPFThemes.DisplayAlert(MELRADEXException.MELRADEX_ExceptionMessage(ex))
        Finally
            cSPI.MELRADEXExit(lLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Raises change notifications for every public property so all bound controls re-read the
    ''' reloaded or reverted values.
    ''' </summary>
    Public Sub RaiseHasChangesOnAll()
        For Each lProperty In Me.GetType().GetProperties()
            OnPropertyChanged(lProperty.Name, True)
        Next
    End Sub

    ''' <summary>
    ''' Refreshes the values after a connection test changed the server set's item, and the
    ''' listen configurations and connections below it.
    ''' </summary>
    Public Sub SignalHasChanges()
        SetOriginalValues()
        LoadChildren()
        RaiseHasChangesOnAll()
    End Sub

    Private Sub SetUIProperties()
        UIPropertyControls.Clear()
        If AsWizard Then
            UIPropertyControls.Add(UIPropertyTabs.ServerNewServer)
        Else
            UIPropertyControls.Add(UIPropertyTabs.ServerGeneral)
            UIPropertyControls.Add(UIPropertyTabs.ServerOptions)
            UIPropertyControls.Add(UIPropertyTabs.ServerThrottling)
            UIPropertyControls.Add(UIPropertyTabs.ServerLogging)
            UIPropertyControls.Add(UIPropertyTabs.ServerUsage)
        End If
    End Sub

    ''' <summary>
    ''' Builds the Listen Configurations and Outbound Connections folders from the server set's
    ''' item: one ListenItem per agent config, one ConnectionItem per connection from this agent.
    ''' </summary>
    Private Sub LoadChildren()
        If Server Is Nothing Then Exit Sub
        If m_ListenSysFolder Is Nothing Then
            m_ListenSysFolder = New DesktopSystemFolder(MELRADEXEnums.PropertyPageTypes.ListenConfigPage, ParentDesktopFolder, Permissions, Me)
            FolderObjects.Add(m_ListenSysFolder)
            m_ConnectionSysFolder = New DesktopSystemFolder(MELRADEXEnums.PropertyPageTypes.Connections, ParentDesktopFolder, Permissions, Me)
            FolderObjects.Add(m_ConnectionSysFolder)
        End If
        m_ListenSysFolder.FolderObjects.Clear()
        For Each lConfig In Server.AgentConfigs
            m_ListenSysFolder.FolderObjects.Add(New ListenItem(lConfig, ParentDesktopFolder, m_ListenSysFolder, Me))
        Next
        m_ConnectionSysFolder.FolderObjects.Clear()
        For Each lConnection In Server.ConnectionsFromAgent
            m_ConnectionSysFolder.FolderObjects.Add(New ConnectionItem(lConnection, ParentDesktopFolder, m_ConnectionSysFolder, Me))
        Next
    End Sub
#End Region
End Class
End Namespace
