' Wraps one AgentConfigs database row so it can be bound and edited, and tracks whether its
' editable fields differ from a snapshot taken when the row was loaded or last staged. Property
' setters write straight into the row and pass through OnPropertyChanged, which re-runs the change
' comparison before raising PropertyChanged. PrepareForWrite either adds or attaches the row to an
' Entity Framework context, depending on whether a snapshot exists, and then retakes the snapshot.
' RejectChanges reloads the row from the database, and DeleteConfig removes dependent connections
' before the row itself. Read-only values such as PortNumber, BaseUri and DisplayName fill in
' defaults from the binding type.
Option Explicit On
Option Strict On
Option Infer Off
Imports System.Data.Entity

Imports LandaRia
Imports SPIStdBaseWLib.SPIBaseW

Imports ElvaVo.MFTEnums
Imports MELRADEXCom.Service.ContractGlobal

Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Data.Entity.Infrastructure

Imports System.Security.Cryptography.X509Certificates

Namespace QuaroTo
Public Class AgentConfig
  Implements System.ComponentModel.INotifyPropertyChanged

  Private Const ModuleName As String = "AgentConfig"
  ''' <summary>
  ''' Owning server item; DisplayName compares against its ServerName, and DeleteConfig removes this
  ''' object from its AgentConfigs list.
  ''' </summary>
  Private m_ParentClass As MELRADEXServerItem
  Friend ReadOnly Property ParentClass As MELRADEXServerItem
    Get
      Return m_ParentClass
    End Get
  End Property

  ''' <summary>
  ''' Key cached when a row is assigned; DeleteConfig and RejectChanges use it to find the row in
  ''' the database.
  ''' </summary>
  Private m_AgentConfigId As Guid
  Private _AgentConfigsRow As SyncSQLDBLib.AgentConfig
  Public Property AgentConfigsRow As SyncSQLDBLib.AgentConfig
    Get
      Return _AgentConfigsRow
    End Get
    Friend Set(value As SyncSQLDBLib.AgentConfig)
      _AgentConfigsRow = value
      m_AgentConfigId = _AgentConfigsRow.AgentConfigId
      AgentConfigHasChanges = True
    End Set
  End Property

  ''' <summary>
  ''' Baseline for change detection; Nothing means the row has not been stored yet, so
  ''' PrepareForWrite inserts instead of updating.
  ''' </summary>
  Private m_OrigConfigsRow As SyncSQLDBLib.AgentConfig
  ''' <summary>
  ''' Takes the current row as the new baseline and clears the flag through the backing field, so no
  ''' comparison is run.
  ''' </summary>
  Private Sub SaveOriginalClone()
    If _AgentConfigsRow Is Nothing Then
      m_OrigConfigsRow = Nothing
    Else
      m_OrigConfigsRow = _AgentConfigsRow.Clone
    End If
    _AgentConfigHasChanges = False
  End Sub
  Private _AgentConfigHasChanges As Boolean
  ''' <summary>
  ''' Setting True does not force the flag: it recomputes it from six fields against the snapshot.
  ''' Changing PortConfigured from 8000 to 8001 gives True, and setting it back to 8000 gives False
  ''' again. AlterDate, AlterUser and the id are not compared. Setting False always clears it.
  ''' </summary>
  Public Property AgentConfigHasChanges As Boolean
    Get
      If _AgentConfigsRow Is Nothing Then Return False
      Return _AgentConfigHasChanges
    End Get
    Set(value As Boolean)
      If value Then
        If _AgentConfigsRow Is Nothing Then
          _AgentConfigHasChanges = False
        ElseIf m_OrigConfigsRow Is Nothing Then
          ' No snapshot means a new row, so any change request counts as a change.
          _AgentConfigHasChanges = True
        Else
          ' this can be generated using Linq - but it should list any changeable items in the row
          _AgentConfigHasChanges = (
              AgentConfigsRow.AgentId <> m_OrigConfigsRow.AgentId OrElse
              AgentConfigsRow.BindingType <> m_OrigConfigsRow.BindingType OrElse
              AgentConfigsRow.EncryptionType <> m_OrigConfigsRow.EncryptionType OrElse
              AgentConfigsRow.Flags <> m_OrigConfigsRow.Flags OrElse
              AgentConfigsRow.ListenAccessName <> m_OrigConfigsRow.ListenAccessName OrElse
              AgentConfigsRow.PortNumber <> m_OrigConfigsRow.PortNumber
            )
        End If
      Else
        _AgentConfigHasChanges = False
      End If
    End Set
  End Property

  ''' <summary>
  ''' Stages the row in the given context but does not save it; the caller must save the context.
  ''' The flag check runs first so that a cleared ServerDefaultConfig bit is part of what gets
  ''' written.
  ''' </summary>
  Friend Sub PrepareForWrite(EntitiesContext As SyncSQLDBLib.SureSyncEntities)
    If ((Flags And AgentConfig_Flags.ServerDefaultConfig) <> AgentConfig_Flags.None) _
    Then
      ' ServerDefaultConfig survives only with encryption 0 and a port of 0 or the default TCP
      ' port. Encryption 0 with port 0 keeps the bit; any other stored port, or any non-zero
      ' encryption, clears it.
      If ((Me.EncryptionType <> 0) OrElse ((Me.PortConfigured <> 0) AndAlso (Me.PortConfigured <> ServerSetGlobals.g_ServiceSet.clsValriRia.DefaultTCPPort))) Then
        Flags = Flags And Not AgentConfig_Flags.ServerDefaultConfig     'no-longer applies
        AgentConfigHasChanges = True
      End If
    End If

    If AgentConfigHasChanges Then
      ' Audit fields are stamped only when a change was detected, and they are not in the
      ' comparison list, so they never cause a change by themselves.
      Me.AgentConfigsRow.AlterDate = Date.UtcNow
      Me.AgentConfigsRow.AlterUser = UserAndMachineNames

      ' Without a snapshot the row is added as new; otherwise it is attached and marked Modified
      ' so every column is sent as an update.
      If m_OrigConfigsRow Is Nothing Then
        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Adding: " & Me.AgentConfigsRow.ToString, True, True)
        EntitiesContext.AgentConfigs.Add(Me.AgentConfigsRow)
      Else
        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Updating: " & Me.AgentConfigsRow.ToString, True, True)
        EntitiesContext.AgentConfigs.Attach(Me.AgentConfigsRow)
        EntitiesContext.Entry(Me.AgentConfigsRow).State = EntityState.Modified
      End If
      ' Retaking the snapshot here means a second call with no edits in between stages nothing,
      ' and later edits compare against the staged values.
      SaveOriginalClone()
    End If

  End Sub


  ''' <summary>
  ''' Combines the binding's integer value with the resolved PortNumber, so a stored port of 0 and
  ''' an explicit default port give the same key.
  ''' </summary>
  Public ReadOnly Property Key As String
    Get
      Return String.Format("{0}|{1}", CInt(Me.BindingType), Me.PortNumber)
    End Get
  End Property

  ''' <summary>
  ''' Typed view over the integer Flags column. Like most accessors here, it reads AgentConfigsRow
  ''' directly, so it needs a row to be present.
  ''' </summary>
  Public Property Flags As AgentConfig_Flags
    Get
      Return CType(AgentConfigsRow.Flags, AgentConfig_Flags)
    End Get
    Set(value As AgentConfig_Flags)
      If value <> AgentConfigsRow.Flags Then
        AgentConfigsRow.Flags = CType(value, Integer)
        OnPropertyChanged("Flags")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Sets or clears one bit and keeps the others. Only "AnnounceDiscovery" is raised, not "Flags".
  ''' </summary>
  Public Property AnnounceDiscovery As Boolean
    Get
      Return ((AgentConfigsRow.Flags And AgentConfig_Flags.AnnounceDiscovery) <> AgentConfig_Flags.None)
    End Get
    Set(value As Boolean)
      Dim Flags As AgentConfig_Flags = CType(AgentConfigsRow.Flags, AgentConfig_Flags)
      If value Then
        Flags = Flags Or AgentConfig_Flags.AnnounceDiscovery
      Else
        Flags = Flags And Not AgentConfig_Flags.AnnounceDiscovery
      End If
      If Flags <> AgentConfigsRow.Flags Then
        AgentConfigsRow.Flags = CType(Flags, Integer)
        OnPropertyChanged("AnnounceDiscovery")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Treated as a two-way choice: setting False selects WSDualHttp, even if the binding was some
  ''' other type before.
  ''' </summary>
  Public Property IsNetTcp As Boolean
    Get
      Return (AgentConfigsRow.BindingType = BindingTypes.wcf_netTcpBinding)
    End Get
    Set(value As Boolean)
      Dim bt As BindingTypes = CType(AgentConfigsRow.BindingType, BindingTypes)
      If value Then
        bt = BindingTypes.wcf_netTcpBinding
      Else
        bt = BindingTypes.wcf_WSDualHttpBinding
      End If
      If bt <> AgentConfigsRow.BindingType Then
        AgentConfigsRow.BindingType = CType(bt, Integer)
        OnPropertyChanged("IsNetTcp")
        OnPropertyChanged("IsWSDualHttp")
        OnPropertyChanged("BindingType")
        OnPropertyChanged("DisplayName")
      End If
    End Set
  End Property
  ''' <summary>
  ''' Mirror of IsNetTcp: setting False selects netTcp, and both Is* names are raised so either
  ''' checkbox refreshes.
  ''' </summary>
  Public Property IsWSDualHttp As Boolean
    Get
      Return (AgentConfigsRow.BindingType = BindingTypes.wcf_WSDualHttpBinding)
    End Get
    Set(value As Boolean)
      Dim bt As BindingTypes = CType(AgentConfigsRow.BindingType, BindingTypes)
      If value Then
        bt = BindingTypes.wcf_WSDualHttpBinding
      Else
        bt = BindingTypes.wcf_netTcpBinding
      End If
      If bt <> AgentConfigsRow.BindingType Then
        AgentConfigsRow.BindingType = CType(bt, Integer)
        OnPropertyChanged("IsNetTcp")
        OnPropertyChanged("IsWSDualHttp")
        OnPropertyChanged("BindingType")
        OnPropertyChanged("DisplayName")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Unlike the Is* setters, this setter does not raise the IsNetTcp or IsWSDualHttp notifications.
  ''' </summary>
  Public Property BindingType As BindingTypes
    Get
      Return CType(AgentConfigsRow.BindingType, BindingTypes)
    End Get
    Set(value As BindingTypes)
      If value <> AgentConfigsRow.BindingType Then
        AgentConfigsRow.BindingType = CType(value, Integer)
        OnPropertyChanged("BindingType")
        OnPropertyChanged("DisplayName")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Groups bindings by transport family; values not listed fall back to the same text as NotSet.
  ''' </summary>
  Public ReadOnly Property BindingTypeShortName() As String
    Get
      Select Case BindingType
        Case BindingTypes.NotSet : Return "Binding Type Not Set"
        Case BindingTypes.wcf_netTcpBinding, BindingTypes.wcf_netTcpBinding_PortSharing, BindingTypes.wcf_netTcpRelayBinding
          Return "TCP"
        Case BindingTypes.wcf_BasicHttpBinding, BindingTypes.wcf_WSDualHttpBinding, BindingTypes.wcf_WS2007HttpBinding, BindingTypes.json_HttpNetMessage, BindingTypes.json_TlsWebSocketsNetMessage, BindingTypes.json_WebSocketsNetMessage
          Return "HTTP"
        Case BindingTypes.wcf_WS2007FederationHttpBinding, BindingTypes.wcf_BasicHttpRelayBinding
          Return "HTTPS"
        Case BindingTypes.wcf_netNamedPipeBinding : Return "Named Pipes"
        Case BindingTypes.wcf_netMsmqBinding : Return "MSMQ"
        Case Else
          Return "Binding Type Not Set"
      End Select

    End Get
  End Property

  Public Property ListenAccessName As String
    Get
      Return AgentConfigsRow.ListenAccessName
    End Get
    Set(value As String)
      ' Nothing becomes "" and whitespace is trimmed before comparing, so "  srv1 " and "srv1"
      ' count as no change.
      value = Trim(If(value, ""))
      If AgentConfigsRow.ListenAccessName <> value Then
        AgentConfigsRow.ListenAccessName = value
        OnPropertyChanged("ListenAccessName")
        OnPropertyChanged("DisplayName")
      End If
    End Set
  End Property

  ''' <summary>
  ''' A stored port of 0 means use the default. With 0, wcf_netTcpBinding resolves to the configured
  ''' default TCP port and WSDualHttp to 80, while every other binding, including the netTcp
  ''' port-sharing and relay variants, stays 0.
  ''' </summary>
  Public ReadOnly Property PortNumber As Integer
    Get
      ' resolves default base on binding type. 
      If AgentConfigsRow.PortNumber = 0 Then
        ' See if we should have a port
        Select Case BindingType
          Case BindingTypes.wcf_netTcpBinding
            Return ServerSetGlobals.g_ServiceSet.clsValriRia.DefaultTCPPort
          Case BindingTypes.wcf_WSDualHttpBinding
            Return 80   'WebServices default
          Case Else
            Return 0
        End Select
      End If
      Return AgentConfigsRow.PortNumber
    End Get
  End Property

  ''' <summary>
  ''' Raw stored port, where 0 means the default; PortNumber gives the resolved value.
  ''' </summary>
  Public Property PortConfigured As Integer
    Get
      Return AgentConfigsRow.PortNumber
    End Get
    Set(value As Integer)
      If value <> AgentConfigsRow.PortNumber Then
        AgentConfigsRow.PortNumber = value
        OnPropertyChanged("PortConfigured")
        OnPropertyChanged("PortNumber")
        OnPropertyChanged("DisplayName")
      End If
    End Set
  End Property

  Public Property EncryptionType() As EncryptionTypes
    Get
      Return CType(AgentConfigsRow.EncryptionType, EncryptionTypes)
    End Get
    Set(value As EncryptionTypes)
      If value <> AgentConfigsRow.EncryptionType Then
        AgentConfigsRow.EncryptionType = CType(value, Integer)
        OnPropertyChanged("EncryptionType")
      End If
    End Set
  End Property

  ''' <summary>
  ''' NotSet is replaced by the library default; the function name serves as the return variable.
  ''' </summary>
  Public ReadOnly Property EncryptionTypeResolved() As EncryptionTypes
    Get
      EncryptionTypeResolved = CType(AgentConfigsRow.EncryptionType, EncryptionTypes)
      If EncryptionTypeResolved = EncryptionTypes.NotSet Then
        EncryptionTypeResolved = ValriRiaLib.ConnectionConfig.DefaultEncryptionType
      End If
    End Get
  End Property

  Public ReadOnly Property BaseUri As Uri
    Get
      Select Case BindingType
        Case BindingTypes.wcf_netTcpBinding, BindingTypes.wcf_netTcpBinding_PortSharing, BindingTypes.wcf_netTcpRelayBinding
          Return New Uri(String.Format("net.tcp://{0}:{1}", ListenAccessName, Me.PortNumber))
        Case BindingTypes.wcf_BasicHttpBinding, BindingTypes.wcf_WSDualHttpBinding, BindingTypes.wcf_WS2007HttpBinding, BindingTypes.json_HttpNetMessage, BindingTypes.json_TlsWebSocketsNetMessage, BindingTypes.json_WebSocketsNetMessage
          Return New Uri(String.Format("http://{0}:{1}", ListenAccessName, Me.PortNumber))
        Case BindingTypes.wcf_WS2007FederationHttpBinding, BindingTypes.wcf_BasicHttpRelayBinding
          Return New Uri(String.Format("https://{0}:{1}", ListenAccessName, Me.PortNumber))

        Case BindingTypes.wcf_netNamedPipeBinding
          Return New Uri(String.Format("net.pipe://{0}", SPIStdBaseWLib.MachineName.LocalMachine.ComputerName))
        Case BindingTypes.wcf_netMsmqBinding
          Return New Uri(String.Format("net.msmq://{0}", ListenAccessName))

        Case Else
          Throw New ApplicationException("Unknown binding type.")
      End Select
    End Get
  End Property

  ''' <summary>
  ''' Only WSDualHttp is labelled HTTP; every other binding is shown as TCP. Example: host "srv1",
  ''' WSDualHttp, stored port 0 gives "srv1 - HTTP Port 80".
  ''' </summary>
  Public ReadOnly Property DisplayPort As String
    Get
      Dim bt As String
      If IsWSDualHttp Then
        bt = "HTTP"
      Else
        bt = "TCP"
      End If
      bt = String.Format("{0} Port {1}", bt, Me.PortNumber)
      If String.IsNullOrEmpty(Me.ListenAccessName) Then
        Return bt
      End If
      Return ListenAccessName & " - " & bt
    End Get
  End Property

  ''' <summary>
  ''' Recomputes the change flag before raising the event, so handlers that read
  ''' AgentConfigHasChanges see the updated value.
  ''' </summary>
  Private Sub OnPropertyChanged(name As String)
    AgentConfigHasChanges = True
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
  End Sub
  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  ''' <summary>
  ''' The row setter marks the object as changed. For a row already in the database,
  ''' SaveOriginalClone then takes the snapshot and clears the flag; otherwise the snapshot stays
  ''' Nothing and PrepareForWrite will insert.
  ''' </summary>
  Public Sub New(ParentClass As MELRADEXServerItem, AgentConfigRow As SyncSQLDBLib.AgentConfig, IsInDatabase As Boolean)
    m_ParentClass = ParentClass
    Me.AgentConfigsRow = AgentConfigRow
    If IsInDatabase Then SaveOriginalClone()
  End Sub

  Public Overrides Function ToString() As String
    Return Me.AgentConfigsRow.ToString() & Environment.NewLine &
     String.Format("    AgentConfigHasChanges={0}", AgentConfigHasChanges)

  End Function

  ''' <summary>
  ''' Builds text such as "(Config) TCP, Port=80, &lt;encryption short name&gt; (srv1)". The host
  ''' suffix appears only when ListenAccessName is non-empty and differs from the parent's
  ''' ServerName, ignoring case. Named pipes show no port or encryption.
  ''' </summary>
  Public ReadOnly Property DisplayName() As String
    Get
      Dim Name As String = ""

      If (Me.Flags And AgentConfig_Flags.ConfigCreatedOnServer) <> AgentConfig_Flags.None Then
        Name = Name & "(Config) "
      End If

      If Me.BindingType = BindingTypes.wcf_netNamedPipeBinding Then
        ' there is no port or Encryption Type for netPipes 
        Name = Name & String.Format("{0} (Within same machine only)", Me.BindingTypeShortName)
      Else
        Name = Name & String.Format("{0}, Port={1}, {2}", Me.BindingTypeShortName, Me.PortNumber, ValriRiaLib.ConnectionConfig.EncryptionShortName(Me.EncryptionType))
      End If

      If Len(Me.ListenAccessName) > 0 Then
        If Me.ListenAccessName.ToUpperInvariant <> m_ParentClass.ServerName.ToUpperInvariant Then
          Name = Name & " (" & Me.ListenAccessName & ")"
        End If
      End If
      Return Name
    End Get
  End Property

  ''' <summary>
  ''' If a dispatcher exists and the caller is on another thread, the whole call is re-run
  ''' synchronously on the dispatcher thread and this invocation returns. A context is created and
  ''' disposed here only when none is passed in.
  ''' </summary>
  Public Sub DeleteConfig(Optional EntitiesContext As SyncSQLDBLib.SureSyncEntities = Nothing)
    Const StrMod As String = ModuleName & ".DeleteConfig"
    Dim LogActivthis As Integer
    Dim CloseContext As Boolean = False
    Try
      LogActivthis = cSPI.MELRADEXEnter(StrMod, MELRADEXBase.EnterExitTraceLevels.Normal)
      If ServerSetGlobals.g_ServerSet.Dispatcher IsNot Nothing Then
        If (ServerSetGlobals.g_ServerSet.Dispatcher.Thread.ManagedThreadId <> Threading.Thread.CurrentThread.ManagedThreadId) Then
          ' Dispatched to dispatch thread
          ServerSetGlobals.g_ServerSet.Dispatcher.Invoke(Sub() Me.DeleteConfig(EntitiesContext))
          ' Return inside Try still runs Finally, so MELRADEXExit is called. CloseContext is still
          ' False, so nothing is disposed here.
          Return
        End If
      End If

      If EntitiesContext Is Nothing Then
        EntitiesContext = ServerSetGlobals.g_SyncDB.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
        CloseContext = True
      End If
      ' Stops after the first matching connection in each server's ConnectionsFromAgent, so
      ' connections that refer to this config are deleted before the row itself.
      For Each server As MELRADEXServerItem In ServerSetGlobals.g_ServerSet.Servers
        For Each Connection As ConnectionItem In server.ConnectionsFromAgent
          If Connection.AgentConfigId = Me.AgentConfigsRow.AgentConfigId Then
            Connection.DeleteConnection(EntitiesContext)
            Exit For
          End If
        Next
      Next
      ' Deletes by the cached id with raw SQL rather than through change tracking, and then drops
      ' this object from the parent's list.
      ServerSetGlobals.g_SyncDB.ExecuteSqlCommand(EntitiesContext, "Delete AgentConfigs Where AgentConfigId=@P0 ", m_AgentConfigId)
      m_ParentClass.AgentConfigs.Remove(Me)

    Catch ex As Exception
      ' Report the error 
      SPI_AssertErrAttach(ex, "", "")
      ' Rethrows after reporting; Finally still disposes a context created here and closes the
      ' trace entry.
      Throw
    Finally
      If CloseContext Then
        EntitiesContext.Dispose()
        EntitiesContext = Nothing
      End If
      cSPI.MELRADEXExit(LogActivthis)
    End Try

  End Sub

  ''' <summary>
  ''' Does nothing when there is no row. The row is reloaded with AsNoTracking, so the new entity is
  ''' not bound to a context that may be disposed in Finally. If the row no longer exists,
  ''' FirstOrDefault yields Nothing and the object is left with no row and no snapshot.
  ''' </summary>
  Public Sub RejectChanges(Optional EntitiesContext As SyncSQLDBLib.SureSyncEntities = Nothing)
    Const StrMod As String = ModuleName & ".RejectChanges"
    Dim LogActivthis As Integer
    If _AgentConfigsRow Is Nothing Then Return
    Dim CloseContext As Boolean = False
    Try
      LogActivthis = cSPI.MELRADEXEnter(StrMod, MELRADEXBase.EnterExitTraceLevels.Normal)
      If EntitiesContext Is Nothing Then
        EntitiesContext = ServerSetGlobals.g_SyncDB.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
        CloseContext = True
      End If
      ' Reload values (ie revert to original data from DB
      _AgentConfigsRow = WelreRix.EntityHelper.ExecuteLinqQuery(Function() (From a In EntitiesContext.AgentConfigs.AsNoTracking
                                                                                    Where a.AgentConfigId = Me.m_AgentConfigId
                                                                                    Select a).FirstOrDefault, "_AgentConfigsRow")
      ' Clears the flag, then rebuilds the snapshot from the reloaded row, which also clears it.
      AgentConfigHasChanges = False
      SaveOriginalClone()
    Catch ex As Exception
      ' Report the error 
      SPI_AssertErrAttach(ex, "", "")
      Throw
    Finally
      If CloseContext Then
        EntitiesContext.Dispose()
        EntitiesContext = Nothing
      End If
      cSPI.MELRADEXExit(LogActivthis)
    End Try
  End Sub

End Class
End Namespace
