' Wraps a stored agent connection as a node in the desktop tree, so it can be edited on property
' tabs, created through a wizard, tested, saved and deleted. Most properties read and write
' straight through to the underlying QuaroTo.ConnectionItem, and each write raises HasChanges so
' the UI can offer a save. ApplyUpdates validates, writes the whole server set to the database and
' broadcasts an ObjectChange record; CancelUpdates and DeleteItem undo or remove the row.
' RunWizard drives a one-page creation wizard, and TestThisConnection saves first and then starts
' a background connection test.
Imports System.ComponentModel
Imports LandaRia
Imports LandaRia.MELRADEXBase
Imports ElvaVo
Imports QuaroTo
Imports ZendaTec
Imports System.Net
Imports SyncSQLDBLib

Namespace SyncDesktop
''' <summary>
''' Tree node for one outgoing connection of the agent on m_ParentServer. PathName is "C" plus the
''' connection id, for example "C42".
''' </summary>
Public Class ConnectionItem
    Inherits TreeObjectItem
    Private ModuleName As String = "ConnectionItem"
    ''' <summary>
    ''' Owning server item. It supplies the server whose connection list is searched, extended and
    ''' trimmed, and the ServerId stamped on change records.
    ''' </summary>
    Private m_ParentServer As ServerItem = Nothing
    ''' <summary>
    ''' Cached destination agent id. DestAgentId reads this field rather than the connection, so the
    ''' setter and CancelUpdates keep it in step with the connection.
    ''' </summary>
    Private m_DestAgentId As Int32 = 0

    ''' <summary>
    ''' Backing field for AgentConnection; Nothing while a wizard has not yet created the connection
    ''' and after DeleteItem or a wizard cancel.
    ''' </summary>
    Private _AgentConnection As QuaroTo.ConnectionItem
    'NEVER use this "assigned" variable directly - use AgentConnection or some other property.  
    Private Property AgentConnection As QuaroTo.ConnectionItem
        Get
            'We always reload the agent item if we have a new connection loaded in the database
            If Not m_AsWizard AndAlso m_LastConnectionLoad < Globals.ServerSet.LastInitializeFromDatabase Then
                ' Outside the wizard the cached connection is replaced whenever the server set was
                ' reloaded from the database after our last load. It is looked up again by source
                ' agent and the remembered config id, so edits held in the old object are not
                ' carried over.
                _AgentConnection = m_ParentServer.Server.FindAgentConnection(_AgentConnection.SourceAgentId, m_AgentConfigId)
                ' Stamping the load time stops the lookup from repeating until the next database
                ' reload. m_LastConnectionLoad starts at DBDateZero, so the first read reloads
                ' whenever LastInitializeFromDatabase is later than that.
                m_LastConnectionLoad = Date.UtcNow
            End If
            Return _AgentConnection
        End Get
        Set(value As QuaroTo.ConnectionItem)
            _AgentConnection = value
            If value IsNot Nothing Then
                ' Remembering the config id here lets the getter find the same connection again
                ' after a reload, even though _AgentConnection itself is replaced.
                m_AgentConfigId = _AgentConnection.AgentConnectionsRow.AgentConfigId
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds the node for a connection that already exists. The node takes its SQL-protection and
    ''' sync-endpoint flags and its permissions from the desktop folder, and shows both the servers
    ''' and the throttling tabs.
    ''' </summary>
    Public Sub New(Connection As QuaroTo.ConnectionItem, ParentDesktopFolder As DesktopFolder, ParentFolder As TreeObjectItem, ParentServer As ServerItem)
        Dim lLevel As Int32
        Try
            ' The trace level returned here is handed back to MELRADEXExit in Finally, so every
            ' enter is paired with an exit even when the constructor throws.
            lLevel = cSPI.MELRADEXEnter(ModuleName + "." + System.Reflection.MethodBase.GetCurrentMethod().Name, MELRADEXBase.EnterExitTraceLevels.Function)
            FolderType = TreeObjectType.Connection
            AgentConnection = Connection
            Me.ParentDesktopFolder = ParentDesktopFolder
            Me.ParentFolder = ParentFolder
            m_ParentServer = ParentServer
            m_DestAgentId = Connection.DestAgentId
            ' Assigning AgentConnection already stored this id through the setter; setting it
            ' again keeps the field right whatever the setter does.
            m_AgentConfigId = Connection.AgentConnectionsRow.AgentConfigId
            IsSqlProtectionObject = ParentDesktopFolder.IsSqlProtectionObject
            IsSyncEndpointObject = ParentDesktopFolder.IsSyncEndpointObject
            Permissions = ParentDesktopFolder.Permissions
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(AgentConnection.ToString, True, True)
            SetUIProperties()
            PathName = "C" & Connection.AgentConnectionsRow.ConnectionId.ToString
            ' The original-value snapshot is taken last, after every property it depends on has
            ' been set.
            SetOriginalValues()
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(lLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Builds an empty node for the creation wizard. No connection row exists yet: RunWizard
    ''' creates it on its first call, and until then PathName and the original values are left
    ''' unset.
    ''' </summary>
    Public Sub New(ParentDesktopFolder As DesktopFolder, ParentFolder As TreeObjectItem, ParentServer As ServerItem)
        Dim lLevel As Int32
        Try
            lLevel = cSPI.MELRADEXEnter(ModuleName + "." + System.Reflection.MethodBase.GetCurrentMethod().Name, MELRADEXBase.EnterExitTraceLevels.Function)
            FolderType = TreeObjectType.Connection
            AgentConnection = Nothing
            m_ParentServer = ParentServer
            Me.ParentDesktopFolder = ParentDesktopFolder
            IsSqlProtectionObject = ParentDesktopFolder.IsSqlProtectionObject
            IsSyncEndpointObject = ParentDesktopFolder.IsSyncEndpointObject
            Me.ParentFolder = ParentFolder
            Permissions = ParentDesktopFolder.Permissions
            ' m_AsWizard is set before SetUIProperties, which checks AsWizard to give the wizard
            ' only the servers tab.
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
    ''' <summary>
    ''' Window that shows test results. RunWizard copies it from WizardNavigation, and
    ''' TestThisConnection passes it to the background test.
    ''' </summary>
    Public Property WizardForm As WizardForm
        Get
            Return _WizardForm
        End Get
        Set(value As WizardForm)
            _WizardForm = value
        End Set
    End Property

    Public ReadOnly Property TestConnectionMessage As String
        Get
            Dim lDesc = "Destination"
            ' The destination's server name replaces the word "Destination" only when a
            ' destination agent has been chosen (a positive id).
            If DestAgentId > 0 Then lDesc = Globals.ServerSet(DestAgentId).ServerName
            Return String.Format("A connection test request will be sent to {0} to test this specific connection to {1}. ", m_ParentServer.Server.ComService.DisplayName(), lDesc)
        End Get
    End Property

    Public ReadOnly Property SourceAgentId As Int32
        Get
            Return AgentConnection.SourceAgentId
        End Get
    End Property

    Public ReadOnly Property SourceAgentName As String
        Get
            ' A preset message is the fallback when there is no source agent (id 0) or when no
            ' server with that id is in the server set.
            Dim lValue = SPI_Msg(1851)
            If SourceAgentId <> 0 Then
                Dim lServer = Globals.ServerSet.ServersById(SourceAgentId)
                If lServer IsNot Nothing Then lValue = lServer.ServerName
            End If
            Return lValue
        End Get
    End Property

    Public Property DestAgentId As Int32
        Get
            Return m_DestAgentId
        End Get
        Set(value As Int32)
            ' The routing agent is reset to the destination on every change, so a custom
            ' RoutingAgentId must be set after DestAgentId. Dependent properties are re-announced
            ' because the list of destination configs and the test message both derive from this
            ' id.
            m_DestAgentId = value
            AgentConnection.DestAgentId = value
            AgentConnection.RoutingAgentId = value
            OnPropertyChanged("HasChanges", True)
            OnPropertyChanged("DestConnections", True)
            OnPropertyChanged("TestConnectionMessage", True)
        End Set
    End Property

    Public Property RoutingAgentId As Int32
        Get
            Return AgentConnection.RoutingAgentId
        End Get
        Set(value As Int32)
            AgentConnection.RoutingAgentId = value
            OnPropertyChanged("HasChanges", True)
        End Set
    End Property

    Public Property AccessName As String
        Get
            Return AgentConnection.AccessName
        End Get
        Set(value As String)
            ' Surrounding blanks are trimmed before storing, so validation and the network URI see
            ' the bare host name.
            value = Trim(value)
            AgentConnection.AccessName = value
            OnPropertyChanged("HasChanges", True)
        End Set
    End Property

    Public Property SendIPAddress As String
        Get
            Return AgentConnection.SendIPAddress
        End Get
        Set(value As String)
            ' Trimmed before storing. The value may be a comma-separated list of addresses, which
            ' ValidateProperty checks entry by entry.
            value = Trim(value)
            AgentConnection.SendIPAddress = value
            OnPropertyChanged("HasChanges", True)
        End Set
    End Property

    Public Property Priority As Byte
        Get
            Return AgentConnection.Priority
        End Get
        Set(value As Byte)
            AgentConnection.Priority = value
            OnPropertyChanged("HasChanges", True)
        End Set
    End Property

    Public Property UseCompression As Boolean
        Get
            ' Any nonzero stored level reads as True, so a level set elsewhere to something other
            ' than 5 still shows as on.
            Return CBool(AgentConnection.Compression)
        End Get
        Set(value As Boolean)
            ' Turning compression on always stores level 5, and turning it off stores 0; no other
            ' levels can be set from here.
            If value Then AgentConnection.Compression = 5 Else AgentConnection.Compression = 0
            OnPropertyChanged("HasChanges", True)
        End Set
    End Property

    Public Property LimitPercent As Single
        Get
            ' The percentage is stored as a fraction. A stored 0 is shown as 100, meaning no
            ' limit, and 0.25 is shown as 25.
            If AgentConnection.LimitPercentOfNet = 0 Then
                Return 100
            Else
                Return AgentConnection.LimitPercentOfNet * 100
            End If
        End Get
        Set(value As Single)
            ' 50 is stored as 0.5. An entry of 0 would store 0, so it is replaced with 1, which
            ' reads back as 100 percent rather than a zero-bandwidth limit.
            AgentConnection.LimitPercentOfNet = value / 100
            If AgentConnection.LimitPercentOfNet = 0 Then AgentConnection.LimitPercentOfNet = 1
            OnPropertyChanged("HasChanges", True)
        End Set
    End Property

    Public Property LimitMegabitsPerSecond As Single
        Get
            ' The rate is stored in bytes per millisecond. 1 megabit per second is 1,000,000 bits,
            ' or 125,000 bytes, per second, which is 125 bytes per millisecond; a stored 1000
            ' therefore reads as 8.
            Return AgentConnection.LimitBytesPerMS / 125
        End Get
        Set(value As Single)
            Dim lValue As Single = value * 125
            ' Unlike the other setters, HasChanges is raised only when the converted value
            ' differs, so re-entering the same rate does not flag the item.
            If lValue <> AgentConnection.LimitBytesPerMS Then
                AgentConnection.LimitBytesPerMS = lValue
                OnPropertyChanged("HasChanges", True)
            End If
        End Set
    End Property

    Public Property TimeoutSeconds As Int16
        Get
            Return AgentConnection.TimeoutSeconds
        End Get
        Set(value As Int16)
            AgentConnection.TimeoutSeconds = value
            OnPropertyChanged("HasChanges", True)
        End Set
    End Property

    Public Property AgentConfigId As Guid
        Get
            Return AgentConnection.AgentConfigId
        End Get
        Set(value As Guid)
            AgentConnection.AgentConfigId = value
            OnPropertyChanged("HasChanges", True)
        End Set
    End Property

    ''' <summary>
    ''' New list on each read. It holds every agent config of the chosen destination server, and is
    ''' empty when no destination is set or the id is not in the server set.
    ''' </summary>
    Public ReadOnly Property DestConnections As List(Of QuaroTo.AgentConfig)
        Get
            Dim lList = New List(Of QuaroTo.AgentConfig)
            If DestAgentId <> 0 Then
                Dim lServer = Globals.ServerSet.ServersById(DestAgentId)
                If lServer IsNot Nothing Then lList.AddRange(lServer.AgentConfigs)
            End If
            Return lList
        End Get
    End Property

    Public ReadOnly Property AvailableServers As List(Of MELRADEXServerItem)
        Get
            ' Destination candidates: every server except the source itself whose agent is running
            ' and has at least one agent config, sorted by name. ValidateProperty and
            ' TestThisConnection look up the destination in this list, so a stopped destination
            ' agent counts as not found.
            Return (From s As MELRADEXServerItem In Globals.ServerSet.Servers Where s.ServerId <> SourceAgentId AndAlso s.AgentRunning AndAlso s.AgentConfigs.Count > 0 _
                    Order By s.ServerName Select s).ToList
        End Get
    End Property

    Public Overrides ReadOnly Property HasChanges As Boolean
        Get
            ' Unsaved edits on the connection object count as changes as well as anything the base
            ' item tracks.
            Return AgentConnection.ConnectionHasChanges OrElse MyBase.HasChanges()
        End Get
    End Property

    Public ReadOnly Property DisplayName As String
        Get
            ' The destination config is matched by AgentConfigId. If it is not found, for example
            ' while no destination is chosen, a preset message that includes only the access name
            ' is used instead.
            Dim lConfig = (From a In DestConnections Where a.AgentConfigsRow.AgentConfigId = AgentConfigId Select a).FirstOrDefault()
            If lConfig IsNot Nothing Then
                Return String.Format("To: {0} {1}", AccessName, lConfig.DisplayName)
            Else
                Return String.Format(SPI_Msg(6554), AccessName)
            End If
        End Get
    End Property

    Public Overrides Sub ApplyUpdates(Optional ByVal PassedContext As SureSyncEntities = Nothing)
        Dim lLevel As Int32
        Try
            lLevel = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, MELRADEXBase.EnterExitTraceLevels.Function)
            ' The full validation (tab None) runs first, so a save is refused while any rule
            ' fails.
            ValidateInput(UIPropertyTabs.None)
            If HasErrors Then
                Globals.g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(5919) & vbCrLf & "{0}", [Error]))
                RaisePropChngOnChangedPropertyErrors()
                Return
            End If
            ' The database write happens only when the connection has edits and no outside context
            ' was passed. When a caller supplies a context, this method saves nothing itself and
            ' only refreshes the notifications and original values.
            If AgentConnection.ConnectionHasChanges AndAlso PassedContext Is Nothing Then
                ' The whole server set is written, not just this row, so any other pending
                ' server-set edits are saved too.
                Globals.ServerSet.UpdateDatabase()
                ' The config id is read back after the write, so the reload in the AgentConnection
                ' getter searches with the id that is now stored.
                m_AgentConfigId = AgentConnection.AgentConnectionsRow.AgentConfigId 'we need to make sure we have latest GUID for the selected machine
                UpdateObjectChange = New ObjectChange
                With UpdateObjectChange
                    .DBGuid = New Guid(Globals.cSyncCommon.GetDatabaseGUID)
                    .JetToken = 0
                    .Flags = 0
                    ' Records made during the wizard carry the WizardCreated flag.
                    If m_AsWizard Then .Flags = ObjectChange.ObjChangeFlags.WizardCreated
                    .FolderId = ParentDesktopFolder.DesktopFolderId
                    .NextExecution = MELRADEXBase.DBDateZero
                    .PropertyType = MELRADEXEnums.PropertyPageTypes.Connection
                    .RelationId = 0
                    .RuleNumber = 0
                    .ScheduleId = 0
                    .ServerId = m_ParentServer.ServerId
                    .NewStatus = 0
                End With
                ' A wizard save is not broadcast or announced here. The change is raised inside
                ' the desktop folders set, sent on as a change record, and the user is told when
                ' the agent will pick it up.
                If Not AsWizard Then
                    ParentDesktopFoldersSet.RaiseInternalObjChanged(New DesktopFoldersSet.InteralObjectChangedArgs(UpdateObjectChange, True, ParentFolder))
                    Globals.SendChangeRec(UpdateObjectChange)
                    Globals.g_WPFThemes.DisplayAlert(
                        "Changes to an Agent's configuration are transmitted to the agent the next time a job references the agent. " &
                        "Changes to listening connections are not used until the service is restarted. " &
                        "You can force the immediate update and restart of a service using a button on the computer's configuration panel. ")
                End If
            End If
            ' Raised for every public property so that bound views re-read values after the save,
            ' including ones the database write may have changed.
            RaiseHasChangesOnAll()
            SetOriginalValues()
        Catch ex As Exception
            ' Exceptions are reported and not rethrown; the error is kept under AgentConfigId, so
            ' callers see HasErrors after a failed save. The next validation clears it.
            UpdatePropertyError("AgentConfigId", ex.Message)
            ' Shows the exception as a debug notice; the method then returns normally.
            Globals.g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(lLevel)
        End Try
    End Sub

    Public Overrides Sub CancelUpdates()
        Try
            MyBase.CancelUpdates()
            ' When there is no connection (a wizard that never created one, or after a delete),
            ' only the base state is reset.
            If AgentConnection Is Nothing = False Then
                If AsWizard Then
                    ' A connection made by the wizard has no saved version to return to, so its
                    ' row is deleted and the deletion is written at once.
                    AgentConnection.DeleteConnection()
                    Globals.ServerSet.UpdateDatabase()
                Else
                    AgentConnection.RejectChanges()
                    ' The cached destination id follows the reverted connection.
                    m_DestAgentId = AgentConnection.DestAgentId
                End If
            End If
            ' Wizard items skip the change notifications, but their original values are still
            ' reset.
            If Not AsWizard Then RaiseHasChangesOnAll()
            SetOriginalValues()
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub

    Public Overrides Sub DbUpdateCompleted(ByVal UpdatePerformed As TreeObjectItem.UpdateType, Optional ByVal SkipObjectChanges As Boolean = False)
    End Sub

    Public Overrides Function DeleteItem(Optional ForceDelete As Boolean = False, Optional PassedContext As SureSyncEntities = Nothing) As Boolean
        Dim lLevel As Int32
        Dim lStatus As Boolean = False
        Try
            lLevel = cSPI.MELRADEXEnter(ModuleName & ".DeleteItem", MELRADEXBase.EnterExitTraceLevels.Function)
            ' Without ForceDelete the user must confirm first. Declining returns False and leaves
            ' everything unchanged.
            If ForceDelete OrElse Globals.g_WPFThemes.DisplayConfirm("Are you sure you want to delete this connection? " & _
                    " The change will be immediately saved in the database. ") Then
                ' Taken out of the parent server's list as well as deleted, so the reload in the
                ' AgentConnection getter does not find it.
                m_ParentServer.Server.ConnectionsFromAgent.Remove(AgentConnection)
                AgentConnection.DeleteConnection()
                ' Written to the database immediately, unlike property edits, which wait for
                ' ApplyUpdates.
                Globals.ServerSet.UpdateDatabase()
                AgentConnection = Nothing
                ' The result is True from here on, even if a later step such as removing the tree
                ' node or sending the change record throws.
                lStatus = True
                IsDeleted = True
                ParentFolder.RemoveChildObject(Me)
                UpdateObjectChange = New ObjectChange
                With UpdateObjectChange
                    .DBGuid = New Guid(Globals.cSyncCommon.GetDatabaseGUID)
                    .JetToken = 0
                    .Flags = 0
                    .Flags = ObjectChange.ObjChangeFlags.Deleted
                    .FolderId = DesktopFolderId
                    .NextExecution = MELRADEXBase.DBDateZero
                    .PropertyType = MELRADEXEnums.PropertyPageTypes.Connection
                    .RelationId = 0
                    .RuleNumber = 0
                    .ScheduleId = 0
                    .ServerId = m_ParentServer.ServerId
                    .NewStatus = 0
                End With
                ' Other views receive the Deleted change record for this connection's page type on
                ' the parent server.
                Globals.SendChangeRec(UpdateObjectChange)
            End If
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(lLevel)
        End Try
        ' Returns False when the user declines or when a step before marking the item deleted
        ' fails.
        Return lStatus
    End Function

    ''' <summary>
    ''' Runs one wizard step and returns the control for the page to show, or Nothing when the step
    ''' ends the wizard, fails validation or cannot create the connection. Invalid navigation
    ''' throws.
    ''' </summary>
    Public Overrides Function RunWizard(ByRef WizNav As WizardNavigation) As Object
        Dim lLevel As Int32
        Dim lReturn As Object = Nothing
        Dim lDone As Boolean
        Try
            lLevel = cSPI.MELRADEXEnter(ModuleName & ".RunWizard", MELRADEXBase.EnterExitTraceLevels.Function)
            ' The test results of a wizard page go to the wizard's window.
            If WizNav.WizardForm IsNot Nothing Then WizardForm = WizNav.WizardForm
            WizNav.HasErrors = False
            lDone = False
            ' The first call creates the connection row for the parent server with an empty config
            ' id, using a context that is disposed straight after. If that fails, the error text
            ' (or a preset message when it is empty) is shown and Nothing is returned.
            If AgentConnection Is Nothing Then
                Dim lError As String = ""
                Using lContext = Globals.cSyncDBAccess.CreateDBContext()
                    AgentConnection = m_ParentServer.Server.FindOrAddAgentConnection(m_ParentServer.ServerId, Guid.Empty, lError, lContext)
                End Using
                If AgentConnection Is Nothing Then
                    If String.IsNullOrEmpty(lError) Then lError = SPI_Msg(6556)
                    Globals.g_WPFThemes.DisplayAlert(lError)
                    Exit Function
                End If
            End If
            Do 'We repeat the loop if we just perform a validate with no change to property index
                Select Case WizNav.NextOperation
                    Case WizardNavigation.Direction.Start
                        WizPropertyIdx = 0
                    Case WizardNavigation.Direction.GoToNext
                        ' WizPropertyIdx is -1 after a cancel, so moving on from there is
                        ' rejected.
                        If WizPropertyIdx = -1 Then
                            Throw New ArgumentException(SPI_Msg(5908), SPI_Msg(5909))
                        ElseIf lDone = False Then 'if lDone = True then we just want to run the next tabs update code not validate
                            ' Only the current page is validated, by its tab type. With two tabs,
                            ' index 1 is validated as ConnectionThrottling, which has no rules.
                            ValidateInput(UIPropertyControls(WizPropertyIdx)) 'note we pass the control type not the property index
                        End If
                        If HasErrors Then
                            Dim lSb = New Text.StringBuilder(SPI_Msg(5910) & vbCrLf, 1024)
                            If Not String.IsNullOrEmpty([Error]) Then lSb.AppendFormat("{0}" & vbCrLf, [Error])
                            Globals.g_WPFThemes.DisplayAlert(lSb.ToString)
                            RaisePropChngOnChangedPropertyErrors()
                            WizNav.HasErrors = True
                            Exit Function
                        Else
                            WizPropertyIdx += 1
                            ' Stepping past the last page is undone and rejected. In the wizard
                            ' there is only the servers tab, so Next from index 0 reaches 1, is
                            ' set back to 0 and throws; the wizard ends through Finish.
                            If WizPropertyIdx >= UIPropertyControls.Count Then
                                WizPropertyIdx -= 1
                                Throw New ArgumentException(SPI_Msg(5911), SPI_Msg(5909))
                            End If
                        End If
                    Case WizardNavigation.Direction.GoToPrevious
                        If WizPropertyIdx = -1 Then
                            Throw New ArgumentException(SPI_Msg(5908), SPI_Msg(5909))
                        ElseIf WizPropertyIdx = 0 Then
                            Throw New ArgumentException(SPI_Msg(5922), SPI_Msg(5909))
                        Else
                            ' Errors are cleared before going back, so errors from the page being
                            ' left cannot block the earlier page.
                            m_PropertiesWithErrors.Clear()
                            WizPropertyIdx -= 1
                        End If
                    Case WizardNavigation.Direction.Cancel
                        WizPropertyIdx = -1
                        UIPropertyControls.Clear()
                        ' Cancel removes the provisional connection from the server's list and, in
                        ' wizard mode, deletes its row. CancelUpdates then runs with the
                        ' connection still set, before it is cleared.
                        m_ParentServer.Server.ConnectionsFromAgent.Remove(AgentConnection)
                        If AsWizard Then
                            AgentConnection.DeleteConnection()
                            Globals.ServerSet.UpdateDatabase()
                        End If
                        CancelUpdates()
                        AgentConnection = Nothing
                        Exit Function
                    Case WizardNavigation.Direction.Finish
                        If lDone = False Then 'if lDone = True then we just want to run the next tabs update code not validate
                            ValidateInput(UIPropertyControls(WizPropertyIdx)) 'note we pass the control type not the property index
                        End If
                        ' With errors, Continue Do goes to the loop test. lDone is False, so the
                        ' loop ends and Nothing is returned with WizNav.HasErrors set.
                        If HasErrors Then
                            Dim lSb = New Text.StringBuilder(SPI_Msg(5910) & vbCrLf, 1024)
                            If Not String.IsNullOrEmpty([Error]) Then lSb.AppendFormat("{0}" & vbCrLf, [Error])
                            Globals.g_WPFThemes.DisplayAlert(lSb.ToString)
                            RaisePropChngOnChangedPropertyErrors()
                            WizNav.HasErrors = True
                            Continue Do
                        Else
                            ' WizNav can ask for the save to be skipped. When the save runs and
                            ' fails, ApplyUpdates leaves an error under AgentConfigId, so the item
                            ' stays a wizard item and HasErrors is reported.
                            If Not WizNav.SkipApplyUpdates Then ApplyUpdates()
                            If Not HasErrors Then
                                WizNav.HasErrors = False
                                ' After a successful finish the item leaves wizard mode, and the
                                ' tabs are rebuilt to add the throttling page for later editing.
                                m_AsWizard = False
                                UIPropertyControls.Clear()
                                SetUIProperties()
                                OnPropertyChanged("AsWizard", True)
                            Else
                                WizNav.HasErrors = True
                            End If
                            Exit Function
                        End If
                    Case Else
                        Throw New ArgumentException("Invalid NextOperation passed.")
                End Select
                lDone = False
                'Note to allow validation first we do not update control property yet
                WizNav.HasNext = (WizPropertyIdx < UIPropertyControls.Count - 1)
                WizNav.HasPrevious = (WizPropertyIdx <> 0 OrElse WizNav.IsNestedWizard)
                Select Case UIPropertyControls(WizPropertyIdx) 'note we pass the control type not the property index
                    Case UIPropertyTabs.ConnectionServers
                        lReturn = New ConnectionServersControl()
                        WizardHeader = SPI_Msg(6557)
                        WizardHelpTopicId = "605"

                    Case UIPropertyTabs.ConnectionThrottling
                        lReturn = New ConnectionThrottlingControl()
                        WizardHeader = SPI_Msg(6558)
                        ' The throttling page is given a blank help topic for sync-endpoint and
                        ' SureSync items.
                        If IsSyncEndpointObject Then
                            WizardHelpTopicId = ""
                        ElseIf IsSureSyncObject Then
                            WizardHelpTopicId = ""
                        End If

                    Case Else
                        Throw New ArgumentException(String.Format(SPI_Msg(5933)))
                End Select
                ' lDone is cleared above and never set in this method, so this check does not
                ' change NextOperation and the loop runs once.
                If lDone AndAlso WizPropertyIdx = UIPropertyControls.Count - 1 Then WizNav.NextOperation = WizardNavigation.Direction.Finish
            Loop While lDone
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
            ' Shown as a debug notice and then rethrown, so navigation errors reach the wizard
            ' host.
            Throw
        Finally
            cSPI.MELRADEXExit(lLevel)
        End Try
        Return lReturn
    End Function

    Protected Overrides Sub SetOriginalValues(Optional ByVal IsNewItem As Boolean = False, Optional RaiseChangeEvents As Boolean = False)
        Dim lLevel As Int32
        Try
            lLevel = cSPI.MELRADEXEnter(ModuleName & ".SetOriginalValues", MELRADEXBase.EnterExitTraceLevels.Function)
            ' Nothing is stored in the hash, because every property reads live from the connection
            ' object; only the display name is captured.
            m_OriginalHash.Clear()
            'NOTE: GUI properties are each read from the schedule or desktop objects each time (get statement) so save nothing
            If AgentConnection IsNot Nothing AndAlso AgentConnection.AgentConnectionsRow IsNot Nothing Then
                m_ObjectName = DisplayName
                ' The trace name then includes the connection, for example "ConnectionItem[To:
                ' host config]", so later entries name which connection they belong to.
                ModuleName = String.Format("ConnectionItem[{0}]", m_ObjectName)
            End If
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(lLevel)
        End Try
    End Sub

    Public Overrides Function UpdateFolderItem(ByVal ArgClass As ObjectChange) As TreeObjectItem
        ' Connection nodes are not updated in place from change records; callers get
        ' NotSupportedException.
        Throw New NotSupportedException()
    End Function

    Public Overrides Sub ValidateInput(TabType As TreeObjectItem.UIPropertyTabs)
        Try
            ' Only the servers tab has rules; validating the throttling tab changes nothing. Each
            ' error is cleared before it is re-checked, so errors that have been fixed disappear.
            If TabType = TreeObjectItem.UIPropertyTabs.ConnectionServers _
                    OrElse TabType = TreeObjectItem.UIPropertyTabs.None Then
                UpdatePropertyError("DestAgentId", "")
                If DestAgentId = 0 Then UpdatePropertyError("DestAgentId", "You must select a destination agent.")
                ' Clearing the AgentConfigId error also removes a save failure left by
                ' ApplyUpdates.
                UpdatePropertyError("AgentConfigId", "")
                ValidateProperty("AccessName")
                ValidateProperty("SendIPAddress")
            End If
        Catch ex As Exception
            ' Exceptions are shown as debug notices and not rethrown, so validation never
            ' interrupts its caller.
            Globals.g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub

    Protected Overrides Sub ValidateProperty(PropName As String)
        Try
            If PropName = "SendIPAddress" Then
                UpdatePropertyError(PropName, "")
                ' An empty field is allowed. Otherwise every comma-separated entry must parse as
                ' an IP address; the first bad entry is named and checking stops. A trailing comma
                ' gives an empty entry, which fails as ''.
                If Len(SendIPAddress) > 0 Then 'only validate if a value entered
                    Dim lParts As String() = SendIPAddress.Split(","c)
                    For Each lStr As String In lParts
                        Dim lAddress As IPAddress = Nothing
                        If IPAddress.TryParse(lStr, lAddress) = False Then
                            UpdatePropertyError(PropName, String.Format("'{0}' does not appear to be a valid IP address. ", lStr))
                            Exit Sub
                        End If
                    Next
                End If
            ElseIf PropName = "AccessName" Then
                UpdatePropertyError("AccessName", "")
                If String.IsNullOrEmpty(AccessName) Then
                    UpdatePropertyError("AccessName", "You must set the access name for the destination server.")
                    Exit Sub
                End If
                ' The destination must be one of AvailableServers, and AgentConfigId must match
                ' one of its configs. Each failure is reported against AccessName, and later
                ' checks are skipped.
                Dim lDestServer = (From s In AvailableServers Where s.ServerId = DestAgentId Select s).FirstOrDefault()
                If lDestServer Is Nothing Then
                    UpdatePropertyError("AccessName", "Destination machine was not found in the Machine configurations. ")
                    Return
                End If
                Dim lConfig = (From c In lDestServer.AgentConfigs Where c.AgentConfigsRow.AgentConfigId = AgentConfigId Select c).FirstOrDefault()
                If lConfig Is Nothing Then
                    UpdatePropertyError("AccessName", "Destination agent machine was not found in the Machine configurations. ")
                    Return
                End If
                Try
                    If lConfig.IsNetTcp Then
                        Dim lUri As New Uri(String.Format("net.tcp://{0}:{1}", AccessName, lConfig.PortNumber.ToString))
                    ElseIf lConfig.IsWSDualHttp Then
                        Dim lUri As New Uri(String.Format("http://{0}:{1}", AccessName, lConfig.PortNumber.ToString))
                    End If
                Catch ex As Exception
                    ' Any failure to build the URI is reported as invalid access-name syntax.
                    UpdatePropertyError(PropName, "The syntax of your access name is invalid. ")
                End Try
            End If
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub

    Private Sub SetUIProperties()
        Try
            ' Rebuilt from scratch on each call, so calling it again after the wizard finishes
            ' does not duplicate tabs.
            UIPropertyControls.Clear()
            UIPropertyControls.Add(TreeObjectItem.UIPropertyTabs.ConnectionServers)
            If Not AsWizard Then
                UIPropertyControls.Add(TreeObjectItem.UIPropertyTabs.ConnectionThrottling)
            End If
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
            Throw
        End Try
    End Sub

    Private Sub RaiseHasChangesOnAll()
        ' Uses reflection over this type's public properties, so bindings refresh whatever the
        ' properties are; the private AgentConnection property is not included.
        For Each lProperty In Me.GetType().GetProperties()
            OnPropertyChanged(lProperty.Name, True)
        Next
        OnPropertyChanged("AgentConfigId", True)
    End Sub

    ''' <summary>
    ''' Config id of the current connection, kept apart from the connection object so the
    ''' AgentConnection getter can find it again after a reload.
    ''' </summary>
    Private m_AgentConfigId As Guid
    ''' <summary>
    ''' Time the connection was last looked up again; compared with the server set's last database
    ''' load.
    ''' </summary>
    Dim m_LastConnectionLoad As Date = DBDateZero

    Public Sub TestThisConnection()
        Dim lLevel As Int32
        Try
            lLevel = cSPI.MELRADEXEnter(ModuleName & ".TestConnection", MELRADEXBase.EnterExitTraceLevels.Function)
            ' Only the servers tab is validated, because the test needs a valid destination and
            ' access name; throttling settings have no rules to check.
            ValidateInput(UIPropertyTabs.ConnectionServers)
            If HasErrors Then
                Dim lSb = New Text.StringBuilder(SPI_Msg(5910) & vbCrLf, 1024)
                If Not String.IsNullOrEmpty([Error]) Then lSb.AppendFormat("{0}" & vbCrLf, [Error])
                Globals.g_WPFThemes.DisplayAlert(lSb.ToString)
                RaisePropChngOnChangedPropertyErrors()
                Exit Sub
            End If
            ' Pending changes are saved first so the test runs against the settings the agent will
            ' see; a failed save stops the test.
            ApplyUpdates()
            ' Save errors are left under AgentConfigId by ApplyUpdates, so the test stops without
            ' a second message.
            If HasErrors Then Exit Sub
            Dim lTheAgent = (From s In AvailableServers Where s.ServerId = DestAgentId Select s).FirstOrDefault()
            If lTheAgent Is Nothing Then
                Globals.g_WPFThemes.DisplayAlert("Destination machine was not found. ")
                Return
            End If
            ' The busy message goes on this item while it is in a wizard, and on the main window
            ' otherwise.
            If m_AsWizard Then
                BusyTaskMessage = String.Format("Testing connection to {0}...", lTheAgent.ServerName)
            Else
                Dim lMsg = String.Format("Testing connection to {0}...", lTheAgent.ServerName)
                Globals.g_MainWindow.BusyTaskMessage = lMsg
            End If
            ' The config id is copied into a local before the task starts, so the background test
            ' uses the id as it was at that moment and does not read the AgentConnection property
            ' from another thread.
            Dim lAgentConfigId = AgentConnection.AgentConfigId
            ' The test runs as a long-running task that is not awaited, so this method returns at
            ' once. Results and failures are handled inside TestEachConnection, which is given
            ' this item and the wizard window.
            Dim lTask = Task.Factory.StartNew(Sub()
                                                  TestConnection.TestEachConnection(lAgentConfigId, m_ParentServer.Server, lTheAgent, Me, Nothing, WizardForm)
                                              End Sub, TaskCreationOptions.LongRunning)

        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(lLevel)
        End Try
    End Sub
End Class
End Namespace
