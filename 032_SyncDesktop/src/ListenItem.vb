Imports System.ComponentModel
Imports LandaRia
Imports LandaRia.MELRADEXBase
Imports ElvaVo
Imports QuaroTo
Imports ZendaTec
Imports SyncSQLDBLib

Namespace SyncDesktop
''' <summary>
''' Tree node for one listen configuration (agent config: port, binding, encryption and access
''' name) of the parent computer's agent. Like ConnectionItem, properties read and write straight
''' through to the agent config, so edits are live in memory until ApplyUpdates saves them or
''' CancelUpdates discards them. A wizard item keeps port and encryption here until Finish adds the
''' config to the parent computer.
''' </summary>
Public Class ListenItem
    Inherits TreeObjectItem
    Private ModuleName As String = "ListenItem"
    Private m_ParentServer As ServerItem = Nothing
    Private m_AgentConfig As QuaroTo.AgentConfig = Nothing
    'Wizard values, used until the config exists.
    Private m_ListenPort As Integer = 0
    Private m_EncryptionType As MFTEnums.EncryptionTypes = MFTEnums.EncryptionTypes.Default

    Public Sub New(Config As QuaroTo.AgentConfig, ParentDesktopFolder As DesktopFolder, ParentFolder As TreeObjectItem, ParentServer As ServerItem)
        Dim lLevel As Int32
        Try
            lLevel = cSPI.MELRADEXEnter(ModuleName + "." + System.Reflection.MethodBase.GetCurrentMethod().Name, MELRADEXBase.EnterExitTraceLevels.Function)
            FolderType = TreeObjectType.Listen
            m_AgentConfig = Config
            Me.ParentDesktopFolder = ParentDesktopFolder
            Me.ParentFolder = ParentFolder
            m_ParentServer = ParentServer
            IsSqlProtectionObject = ParentDesktopFolder.IsSqlProtectionObject
            IsSyncEndpointObject = ParentDesktopFolder.IsSyncEndpointObject
            Permissions = ParentDesktopFolder.Permissions
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(Config.ToString, True, True)
            SetUIProperties()
            ' Tree path is "L" plus the config id.
            PathName = "L" & Config.AgentConfigsRow.AgentConfigId.ToString
            SetOriginalValues()
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(lLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Wizard item for a new listen configuration of ParentServer.
    ''' </summary>
    Public Sub New(ParentDesktopFolder As DesktopFolder, ParentFolder As TreeObjectItem, ParentServer As ServerItem)
        Dim lLevel As Int32
        Try
            lLevel = cSPI.MELRADEXEnter(ModuleName + "." + System.Reflection.MethodBase.GetCurrentMethod().Name, MELRADEXBase.EnterExitTraceLevels.Function)
            FolderType = TreeObjectType.Listen
            m_AgentConfig = Nothing
            m_ParentServer = ParentServer
            Me.ParentDesktopFolder = ParentDesktopFolder
            Me.ParentFolder = ParentFolder
            IsSqlProtectionObject = ParentDesktopFolder.IsSqlProtectionObject
            IsSyncEndpointObject = ParentDesktopFolder.IsSyncEndpointObject
            Permissions = ParentDesktopFolder.Permissions
            ' Must be set before SetUIProperties so the wizard shows only the general page.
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
    Public ReadOnly Property AgentConfig As QuaroTo.AgentConfig
        Get
            Return m_AgentConfig
        End Get
    End Property

    Public ReadOnly Property AgentConfigId As Guid
        Get
            If m_AgentConfig Is Nothing Then Return Guid.Empty
            Return m_AgentConfig.AgentConfigsRow.AgentConfigId
        End Get
    End Property

    ''' <summary>
    ''' The configured port; 0 means the binding's default port.
    ''' </summary>
    Public Property ListenPort As Integer
        Get
            If m_AgentConfig Is Nothing Then Return m_ListenPort
            Return m_AgentConfig.PortConfigured
        End Get
        Set(value As Integer)
            If m_AgentConfig Is Nothing Then m_ListenPort = value Else m_AgentConfig.PortConfigured = value
            ValidateProperty("ListenPort")
            OnPropertyChanged("ListenPort", True)
            OnPropertyChanged("HasChanges", True)
        End Set
    End Property

    Public Property EncryptionType As MFTEnums.EncryptionTypes
        Get
            If m_AgentConfig Is Nothing Then Return m_EncryptionType
            Return m_AgentConfig.EncryptionType
        End Get
        Set(value As MFTEnums.EncryptionTypes)
            If m_AgentConfig Is Nothing Then m_EncryptionType = value Else m_AgentConfig.EncryptionType = value
            OnPropertyChanged("EncryptionType", True)
            OnPropertyChanged("HasChanges", True)
        End Set
    End Property

    Public Property AnnounceDiscovery As Boolean
        Get
            Return m_AgentConfig IsNot Nothing AndAlso m_AgentConfig.AnnounceDiscovery
        End Get
        Set(value As Boolean)
            If m_AgentConfig Is Nothing Then Exit Property
            m_AgentConfig.AnnounceDiscovery = value
            OnPropertyChanged("HasChanges", True)
        End Set
    End Property

    ''' <summary>
    ''' The "For Config" setting the agents import and export files carry: the config's
    ''' DefaultConfig bit.
    ''' </summary>
    Public Property ForConfig As Boolean
        Get
            Return m_AgentConfig IsNot Nothing AndAlso (m_AgentConfig.Flags And MFTEnums.AgentConfig_Flags.DefaultConfig) <> 0
        End Get
        Set(value As Boolean)
            If m_AgentConfig Is Nothing Then Exit Property
            If value Then
                m_AgentConfig.Flags = m_AgentConfig.Flags Or MFTEnums.AgentConfig_Flags.DefaultConfig
            Else
                m_AgentConfig.Flags = m_AgentConfig.Flags And Not MFTEnums.AgentConfig_Flags.DefaultConfig
            End If
            OnPropertyChanged("HasChanges", True)
        End Set
    End Property

    Public Property ListenAccessName As String
        Get
            If m_AgentConfig Is Nothing Then Return ""
            Return m_AgentConfig.ListenAccessName
        End Get
        Set(value As String)
            If m_AgentConfig Is Nothing Then Exit Property
            m_AgentConfig.ListenAccessName = value
            OnPropertyChanged("HasChanges", True)
        End Set
    End Property

    Public Overrides ReadOnly Property HasChanges As Boolean
        Get
            Return (m_AgentConfig IsNot Nothing AndAlso m_AgentConfig.AgentConfigHasChanges) OrElse MyBase.HasChanges()
        End Get
    End Property
#End Region

#Region "Overrides"
    Public Overrides Sub ApplyUpdates(Optional ByVal PassedContext As SureSyncEntities = Nothing)
        Dim lLevel As Int32
        Try
            lLevel = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, MELRADEXBase.EnterExitTraceLevels.Function)
            ValidateInput(UIPropertyTabs.None)
            If HasErrors Then
                Globals.g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(5919) & vbCrLf & "{0}", [Error]))
                RaisePropChngOnChangedPropertyErrors()
                Return
            End If
            If m_AgentConfig Is Nothing Then
                ' A wizard item gets its config now; FindOrAddListenPort saves it.
                Dim lError As String = ""
                Using lContext = Globals.cSyncDBAccess.CreateDBContext()
                    m_AgentConfig = m_ParentServer.Server.FindOrAddListenPort(m_ListenPort, MFTEnums.BindingTypes.TCP, m_EncryptionType, lError, lContext)
                End Using
                If m_AgentConfig Is Nothing Then
                    If String.IsNullOrEmpty(lError) Then lError = SPI_Msg(6556)
                    UpdatePropertyError("ListenPort", lError)
                    Globals.g_WPFThemes.DisplayAlert(lError)
                    Return
                End If
                PathName = "L" & AgentConfigId.ToString
            ElseIf m_AgentConfig.AgentConfigHasChanges AndAlso PassedContext Is Nothing Then
                Globals.ServerSet.UpdateDatabase()
            Else
                Return
            End If
            UpdateObjectChange = New ObjectChange
            With UpdateObjectChange
                .DBGuid = New Guid(Globals.cSyncCommon.GetDatabaseGUID)
                .Flags = ObjectChange.ObjChangeFlags.ServersChange
                If m_AsWizard Then .Flags = .Flags Or ObjectChange.ObjChangeFlags.WizardCreated
                .FolderId = ParentDesktopFolder.DesktopFolderId
                .NextExecution = MELRADEXBase.DBDateZero
                .PropertyType = MELRADEXEnums.PropertyPageTypes.ListenConfigPage
                .ServerId = m_ParentServer.ServerId
            End With
            If Not AsWizard Then
                ParentDesktopFoldersSet.RaiseInternalObjChanged(New DesktopFoldersSet.InteralObjectChangedArgs(UpdateObjectChange, True, ParentFolder))
                Globals.SendChangeRec(UpdateObjectChange, ObjectName)
                Globals.g_WPFThemes.DisplayAlert("Changes to listening connections are not used until the service is restarted. ")
            End If
            RaiseHasChangesOnAll()
            SetOriginalValues()
        Catch ex As Exception
            ' Kept under ListenPort, as a failed FindOrAddListenPort is, so callers see HasErrors
            ' after a failed save; the next validation clears it.
            UpdatePropertyError("ListenPort", ex.Message)
            Globals.g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(lLevel)
        End Try
    End Sub

    Public Overrides Sub CancelUpdates()
        Try
            MyBase.CancelUpdates()
            If m_AgentConfig IsNot Nothing AndAlso m_AgentConfig.AgentConfigHasChanges Then m_AgentConfig.RejectChanges()
            RaiseHasChangesOnAll()
            SetOriginalValues()
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub

    Public Overrides Sub DbUpdateCompleted(ByVal UpdatePerformed As TreeObjectItem.UpdateType, Optional ByVal SkipObjectChanges As Boolean = False)
    End Sub

    ''' <summary>
    ''' Deletes the config and every connection that uses it; the change is saved at once.
    ''' </summary>
    Public Overrides Function DeleteItem(Optional ForceDelete As Boolean = False, Optional PassedContext As SureSyncEntities = Nothing) As Boolean
        Dim lLevel As Int32
        Dim lStatus As Boolean = False
        Try
            lLevel = cSPI.MELRADEXEnter(ModuleName & ".DeleteItem", MELRADEXBase.EnterExitTraceLevels.Function)
            If m_AgentConfig Is Nothing Then Exit Try
            If ForceDelete OrElse Globals.g_WPFThemes.DisplayConfirm("Are you sure you want to delete this listen configuration? " &
                    "Connections to it are deleted too. The change will be immediately saved in the database. ") Then
                Dim lConfigId = AgentConfigId
                m_AgentConfig.DeleteConfig(PassedContext)
                m_AgentConfig = Nothing
                For Each lConnection In ParentDesktopFoldersSet.GetConnectionItemsByAgentConfigId(lConfigId)
                    lConnection.ParentFolder.RemoveChildObject(lConnection)
                Next
                lStatus = True
                IsDeleted = True
                ParentFolder.RemoveChildObject(Me)
                UpdateObjectChange = New ObjectChange With {
                    .DBGuid = New Guid(Globals.cSyncCommon.GetDatabaseGUID),
                    .Flags = ObjectChange.ObjChangeFlags.ServersChange Or ObjectChange.ObjChangeFlags.Deleted,
                    .FolderId = DesktopFolderId,
                    .NextExecution = MELRADEXBase.DBDateZero,
                    .PropertyType = MELRADEXEnums.PropertyPageTypes.ListenConfigPage,
                    .ServerId = m_ParentServer.ServerId}
                Globals.SendChangeRec(UpdateObjectChange, ObjectName)
            End If
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(lLevel)
        End Try
        Return lStatus
    End Function

    Public Overrides Function RunWizard(ByRef WizNav As WizardNavigation) As Object
        Dim lLevel As Int32
        Dim lReturn As Object = Nothing
        Try
            lLevel = cSPI.MELRADEXEnter(ModuleName & ".RunWizard", MELRADEXBase.EnterExitTraceLevels.Function)
            If WizNav.WizardForm IsNot Nothing Then WizardForm = WizNav.WizardForm
            WizNav.HasErrors = False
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
                    CancelUpdates()
                    Exit Function
                Case WizardNavigation.Direction.Finish
                    ValidateInput(UIPropertyControls(WizPropertyIdx))
                    If HasErrors Then
                        Globals.g_WPFThemes.DisplayAlert(SPI_Msg(5910) & vbCrLf & [Error])
                        RaisePropChngOnChangedPropertyErrors()
                        WizNav.HasErrors = True
                        Exit Function
                    End If
                    If Not WizNav.SkipApplyUpdates Then ApplyUpdates()
                    WizNav.HasErrors = HasErrors
                    If Not HasErrors Then
                        m_AsWizard = False
                        SetUIProperties()
                        OnPropertyChanged("AsWizard", True)
                    End If
                    Exit Function
                Case Else
                    Throw New ArgumentException("Invalid NextOperation passed.")
            End Select
            WizNav.HasNext = (WizPropertyIdx < UIPropertyControls.Count - 1)
            WizNav.HasPrevious = (WizPropertyIdx <> 0 OrElse WizNav.IsNestedWizard)
            Select Case UIPropertyControls(WizPropertyIdx)
                Case UIPropertyTabs.ListenGeneral
                    lReturn = New ListenGeneralControl()
                    WizardHeader = "Listen Configuration"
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
        'NOTE: GUI properties are read from the agent config each time (get statement) so save nothing
        If m_AgentConfig IsNot Nothing AndAlso m_AgentConfig.AgentConfigsRow IsNot Nothing Then
            m_ObjectName = m_AgentConfig.DisplayName
            ModuleName = String.Format("ListenItem[{0}]", m_ObjectName)
        End If
    End Sub

    Public Overrides Function UpdateFolderItem(ByVal ArgClass As ObjectChange) As TreeObjectItem
        SetOriginalValues()
        RaiseHasChangesOnAll()
        Return Me
    End Function

    Public Overrides Sub ValidateInput(TabType As TreeObjectItem.UIPropertyTabs)
        If TabType = UIPropertyTabs.ListenGeneral OrElse TabType = UIPropertyTabs.None Then
            ValidateProperty("ListenPort")
        End If
    End Sub

    Protected Overrides Sub ValidateProperty(PropName As String)
        If PropName = "ListenPort" Then
            UpdatePropertyError(PropName, "")
            ' 0 stands for the binding's default port.
            If ListenPort < 0 OrElse ListenPort > 65535 Then
                UpdatePropertyError(PropName, "The listen port must be between 0 and 65535. ")
            End If
        End If
    End Sub
#End Region

    Private Sub SetUIProperties()
        UIPropertyControls.Clear()
        UIPropertyControls.Add(TreeObjectItem.UIPropertyTabs.ListenGeneral)
        If Not AsWizard Then UIPropertyControls.Add(TreeObjectItem.UIPropertyTabs.ListenOptions)
    End Sub

    Private Sub RaiseHasChangesOnAll()
        For Each lProperty In Me.GetType().GetProperties()
            OnPropertyChanged(lProperty.Name, True)
        Next
    End Sub

    ''' <summary>
    ''' Tests the connection from this desktop's machine to the parent computer through this
    ''' listen configuration, on a background thread. Pending changes are saved first.
    ''' </summary>
    Public Sub TestThisConnection()
        Dim lLevel As Int32
        Try
            lLevel = cSPI.MELRADEXEnter(ModuleName & ".TestThisConnection", MELRADEXBase.EnterExitTraceLevels.Function)
            ValidateInput(UIPropertyTabs.ListenGeneral)
            If HasErrors Then
                Globals.g_WPFThemes.DisplayAlert(SPI_Msg(5910) & vbCrLf & [Error])
                RaisePropChngOnChangedPropertyErrors()
                Exit Sub
            End If
            If m_AgentConfig Is Nothing OrElse HasChanges Then ApplyUpdates()
            If m_AgentConfig Is Nothing OrElse HasErrors Then Exit Sub
            Dim lDest = m_ParentServer.Server
            Dim lSource = Globals.ServerSet.LocalServer
            If lSource Is Nothing Then lSource = lDest
            Dim lMsg = String.Format("Testing connection to {0}...", lDest.ServerName)
            If m_AsWizard Then BusyTaskMessage = lMsg Else Globals.g_MainWindow.BusyTaskMessage = lMsg
            Dim lConfigId = AgentConfigId
            Task.Factory.StartNew(Sub()
                                      TestConnection.TestEachConnection(lConfigId, lSource, lDest, Me, m_ParentServer, WizardForm)
                                  End Sub, TaskCreationOptions.LongRunning)
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(lLevel)
        End Try
    End Sub
End Class
End Namespace
