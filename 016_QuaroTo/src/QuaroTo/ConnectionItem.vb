' Wraps one AgentConnection entity row, exposes its columns as properties and decides whether the
' row needs writing. Every setter writes straight into the row. Most setters also raise
' PropertyChanged through OnPropertyChanged, while the measurement fields and Flags only set
' ConnectionHasChanges. Setting ConnectionHasChanges to True compares the row field by field with
' m_OrigConnectionRow, and a missing original means a new record. PrepareForWrite does not save
' anything itself: it adds or attaches the row to the caller's context and then resets the
' baseline. RejectChanges reloads the row from the database, and DeleteConnection deletes it and
' drops this item from the parent's ConnectionsFromAgent list.
Imports ZendaTec.MELRADEXServerMgr
Imports ValriRiaLib.ValriRia
Imports SyncSQLDBLib
Imports System.Data.Entity
Imports LandaRia.MELRADEXBase
Imports System.Data.Entity.Core.Objects
Imports SPIStdBaseWLib.SPIBaseW
Imports WelreRix.EntityHelper
Imports System.Data.Entity.Core.EntityClient
Imports System.ComponentModel
Namespace QuaroTo
Public Class ConnectionItem
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Prefix for the names passed to the enter/exit trace calls.
    ''' </summary>
    Private ModuleName As String = "ConnectionItem"
    ''' <summary>
    ''' Owner whose ConnectionsFromAgent list holds this item; DeleteConnection removes the item
    ''' from that list.
    ''' </summary>
    Private m_ParentClass As MELRADEXServerItem
    ''' <summary>
    ''' Captured whenever the row is assigned through the property, so RejectChanges can still find
    ''' the record after it replaces _AgentConnectionsRow.
    ''' </summary>
    Private m_ConnectionId As Guid
#Region "INotifyPropertyChanged Implementation"
    'Notify System.ComponentModel.PropertyChangedEventInterface of changed values
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Setting ConnectionHasChanges to True reruns the comparison rather than forcing a flag, so an
    ''' edit that is undone clears it again: Priority 3 to 5 gives True, and 5 back to 3 gives
    ''' False.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal name As String)
        'Set HasChanges so we know this record needs to be saved.
        ConnectionHasChanges = True
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub 'OnPropertyChanged
#End Region
#Region "Public Properties"
    ''' <summary>
    ''' Has no setter, yet SourceAgentId is still in the change comparison, so only an edit made
    ''' directly on the row can flag it.
    ''' </summary>
    Public ReadOnly Property SourceAgentId As Integer
        Get
            Return AgentConnectionsRow.SourceAgentId
        End Get
    End Property
    Public Property DestAgentId() As Integer
        Get
            Return AgentConnectionsRow.DestAgentId
        End Get
        Set(ByVal value As Integer)
            ' An equal value is ignored, so no event fires and the change state is not recomputed.
            If value <> AgentConnectionsRow.DestAgentId Then
                AgentConnectionsRow.DestAgentId = value
                OnPropertyChanged("DestAgentId")
            End If
        End Set
    End Property
    Public Property RoutingAgentId() As Integer
        Get
            Return AgentConnectionsRow.RoutingAgentId
        End Get
        Set(ByVal value As Integer)
            If value <> AgentConnectionsRow.RoutingAgentId Then
                AgentConnectionsRow.RoutingAgentId = value
                OnPropertyChanged("RoutingAgentId")
            End If
        End Set
    End Property
    Public Property AgentConfigId As Guid
        Get
            Return AgentConnectionsRow.AgentConfigId
        End Get
        Set(ByVal value As Guid)
            If value <> AgentConnectionsRow.AgentConfigId Then
                AgentConnectionsRow.AgentConfigId = value
                OnPropertyChanged("AgentConfigId")
            End If
        End Set
    End Property
    Public Property AccessName As String
        Get
            Return AgentConnectionsRow.AccessName
        End Get
        Set(ByVal value As String)
            ' VB string <> treats Nothing and "" as equal, so switching between them is not seen
            ' as a change here or in the comparison.
            If value <> AgentConnectionsRow.AccessName Then
                AgentConnectionsRow.AccessName = value
                OnPropertyChanged("AccessName")
            End If
        End Set
    End Property
    Public Property Priority As Byte
        Get
            Return AgentConnectionsRow.Priority
        End Get
        Set(ByVal value As Byte)
            If value <> AgentConnectionsRow.Priority Then
                AgentConnectionsRow.Priority = value
                OnPropertyChanged("Priority")
            End If
        End Set
    End Property
    Public Property Compression As Byte
        Get
            Return AgentConnectionsRow.Compression
        End Get
        Set(ByVal value As Byte)
            If value <> AgentConnectionsRow.Compression Then
                AgentConnectionsRow.Compression = value
                OnPropertyChanged("Compression")
            End If
        End Set
    End Property
    ''' <summary>
    ''' This test-result setter, like Latency, BestBytesPerMS and Flags below, raises no
    ''' PropertyChanged event but still reruns the comparison, so the new value is saved.
    ''' </summary>
    Public Property PerformanceTestDate As Date
        Get
            Return AgentConnectionsRow.PerformanceTestDate
        End Get
        Set(ByVal value As Date)
            If value <> AgentConnectionsRow.PerformanceTestDate Then
                AgentConnectionsRow.PerformanceTestDate = value
                ConnectionHasChanges = True
            End If
        End Set
    End Property
    Public Property Latency As Single
        Get
            Return AgentConnectionsRow.Latency
        End Get
        Set(ByVal value As Single)
            If value <> AgentConnectionsRow.Latency Then
                AgentConnectionsRow.Latency = value
                ConnectionHasChanges = True
            End If
        End Set
    End Property
    Public Property BestBytesPerMS As Single
        Get
            Return AgentConnectionsRow.BestBytesPerMS
        End Get
        Set(ByVal value As Single)
            If value <> AgentConnectionsRow.BestBytesPerMS Then
                AgentConnectionsRow.BestBytesPerMS = value
                ConnectionHasChanges = True
            End If
        End Set
    End Property
    Public Property LimitPercentOfNet As Single
        Get
            Return AgentConnectionsRow.LimitPercentOfNet
        End Get
        Set(ByVal value As Single)
            If value <> AgentConnectionsRow.LimitPercentOfNet Then
                AgentConnectionsRow.LimitPercentOfNet = value
                OnPropertyChanged("LimitPercentOfNet")
            End If
        End Set
    End Property
    Public Property LimitBytesPerMS As Single
        Get
            Return AgentConnectionsRow.LimitBytesPerMS
        End Get
        Set(ByVal value As Single)
            If value <> AgentConnectionsRow.LimitBytesPerMS Then
                AgentConnectionsRow.LimitBytesPerMS = value
                OnPropertyChanged("LimitBytesPerMS")
            End If
        End Set
    End Property
    Public Property TimeoutSeconds As Short
        Get
            Return AgentConnectionsRow.TimeoutSeconds
        End Get
        Set(ByVal value As Short)
            If value <> AgentConnectionsRow.TimeoutSeconds Then
                AgentConnectionsRow.TimeoutSeconds = value
                OnPropertyChanged("TimeoutSeconds")
            End If
        End Set
    End Property
    Public Property SendIPAddress As String
        Get
            Return AgentConnectionsRow.SendIPAddress
        End Get
        Set(ByVal value As String)
            If value <> AgentConnectionsRow.SendIPAddress Then
                AgentConnectionsRow.SendIPAddress = value
                OnPropertyChanged("SendIPAddress")
            End If
        End Set
    End Property
    Public Property Flags As Integer
        Get
            Return AgentConnectionsRow.Flags
        End Get
        Set(ByVal value As Integer)
            If value <> AgentConnectionsRow.Flags Then
                AgentConnectionsRow.Flags = value
                ConnectionHasChanges = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' AlterDate and AlterUser are not tracked and not in the comparison; PrepareForWrite stamps
    ''' them itself.
    ''' </summary>
    Public Property AlterDate As Date
        Get
            Return AgentConnectionsRow.AlterDate
        End Get
        Set(ByVal value As Date)
            AgentConnectionsRow.AlterDate = value
        End Set
    End Property
    Public Property AlterUser As String
        Get
            Return AgentConnectionsRow.AlterUser
        End Get
        Set(ByVal value As String)
            AgentConnectionsRow.AlterUser = value
        End Set
    End Property
    Private _AgentConnectionsRow As AgentConnection
    ''' <summary>
    ''' Assigning a row is limited to this assembly; the new row must not be Nothing, because its
    ''' ConnectionId is read right away.
    ''' </summary>
    Public Property AgentConnectionsRow As AgentConnection
        Get
            Return _AgentConnectionsRow
        End Get
        Friend Set(ByVal value As AgentConnection)
            _AgentConnectionsRow = value
            m_ConnectionId = _AgentConnectionsRow.ConnectionId
            ' In the constructor the original is still Nothing at this point, so this yields True,
            ' and SaveOriginalClone then clears it for rows that already exist.
            ConnectionHasChanges = True     'Mark the record as changed
        End Set
    End Property


    'Keep a copy of the original so we can do a row by row comparison
    Private m_OrigConnectionRow As AgentConnection
    Private _ConnectionHasChanges As Boolean    'By Default ConnectionHasChanges False, If true then Save will store it in db
#End Region
#Region "Public Methods"
    ''' <summary>
    ''' IsInDatabase tells whether the row is an existing record or a new one waiting to be
    ''' inserted.
    ''' </summary>
    Public Sub New(ByVal ParentClass As MELRADEXServerItem, ByVal AgentConnectionsRow As AgentConnection, ByVal IsInDatabase As Boolean)
        m_ParentClass = ParentClass
        Me.AgentConnectionsRow = AgentConnectionsRow
        ' A new row keeps a null original, so it stays flagged as added and PrepareForWrite
        ' inserts it.
        If IsInDatabase Then SaveOriginalClone()                'Save the unchanged original
    End Sub

    ''' <summary>
    ''' Makes a clone of the current row the baseline for later comparisons. It writes the flag
    ''' field directly, skipping the comparing setter.
    ''' </summary>
    Private Sub SaveOriginalClone()
        If _AgentConnectionsRow Is Nothing Then
            m_OrigConnectionRow = Nothing
        Else
            m_OrigConnectionRow = _AgentConnectionsRow.Clone
        End If
        _ConnectionHasChanges = False
    End Sub
    Public Property ConnectionHasChanges As Boolean
        Get
            ' With no row there is nothing to save, whatever the stored flag says.
            If _AgentConnectionsRow Is Nothing Then
                Return False
            Else
                Return _ConnectionHasChanges
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then            'Marked as changed
                If _AgentConnectionsRow Is Nothing Then
                    _ConnectionHasChanges = False
                ElseIf m_OrigConnectionRow Is Nothing Then    'Record Added
                    _ConnectionHasChanges = True
                Else                        'Data was modified?

                    ' AlterDate, AlterUser and ConnectionId are not compared, so changing only
                    ' those leaves the item unchanged.
                    _ConnectionHasChanges = _AgentConnectionsRow.AccessName <> m_OrigConnectionRow.AccessName OrElse
                                            _AgentConnectionsRow.AgentConfigId <> m_OrigConnectionRow.AgentConfigId OrElse
                                            _AgentConnectionsRow.BestBytesPerMS <> m_OrigConnectionRow.BestBytesPerMS OrElse
                                            _AgentConnectionsRow.Compression <> m_OrigConnectionRow.Compression OrElse
                                            _AgentConnectionsRow.DestAgentId <> m_OrigConnectionRow.DestAgentId OrElse
                                            _AgentConnectionsRow.Flags <> m_OrigConnectionRow.Flags OrElse
                                            _AgentConnectionsRow.Latency <> m_OrigConnectionRow.Latency OrElse
                                            _AgentConnectionsRow.LimitBytesPerMS <> m_OrigConnectionRow.LimitBytesPerMS OrElse
                                            _AgentConnectionsRow.LimitPercentOfNet <> m_OrigConnectionRow.LimitPercentOfNet OrElse
                                            _AgentConnectionsRow.PerformanceTestDate <> m_OrigConnectionRow.PerformanceTestDate OrElse
                                            _AgentConnectionsRow.Priority <> m_OrigConnectionRow.Priority OrElse
                                            _AgentConnectionsRow.RoutingAgentId <> m_OrigConnectionRow.RoutingAgentId OrElse
                                            _AgentConnectionsRow.SendIPAddress <> m_OrigConnectionRow.SendIPAddress OrElse
                                            _AgentConnectionsRow.SourceAgentId <> m_OrigConnectionRow.SourceAgentId OrElse
                                            _AgentConnectionsRow.TimeoutSeconds <> m_OrigConnectionRow.TimeoutSeconds
                End If
            Else
                ' False clears the flag without any comparison.
                _ConnectionHasChanges = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Deletes the record by ConnectionId, using the caller's context if one is given or otherwise
    ''' a temporary one.
    ''' </summary>
    Public Sub DeleteConnection(Optional ByVal EntitiesContext As SureSyncEntities = Nothing)
        Dim enterTraceLevel As Integer
        Dim CreateEntitiesContext As Boolean = False
        Try
            enterTraceLevel = cSPI.MELRADEXEnter(ModuleName & ".DeleteConfig", EnterExitTraceLevels.Normal)

            ' Exit Sub inside Try still runs Finally, so the exit trace is still written; nothing
            ' is disposed because no context was created yet.
            If _AgentConnectionsRow Is Nothing Then Exit Sub
            If EntitiesContext Is Nothing Then
                ' Only a context created here is disposed in Finally; a context passed in stays
                ' open for the caller.
                EntitiesContext = g_SyncDB.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                CreateEntitiesContext = True
            End If

            ' Runs a parameterised SQL delete directly, without going through entity change
            ' tracking.
            g_SyncDB.ExecuteSqlCommand(EntitiesContext, "Delete AgentConnections where ConnectionId=@P0 ", AgentConnectionsRow.ConnectionId)
            ' Runs only after the delete succeeded; if the SQL throws, the item stays in the
            ' parent's list.
            m_ParentClass.ConnectionsFromAgent.Remove(Me)
        Catch ex As Exception
            ' The exception is annotated and then rethrown unchanged, so callers still see the
            ' failure.
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            If CreateEntitiesContext Then
                EntitiesContext.Dispose()
                EntitiesContext = Nothing
            End If
            cSPI.MELRADEXExit(enterTraceLevel)
        End Try
    End Sub

    'UnDo any changes done to this config
    Public Sub RejectChanges(Optional ByVal EntitiesContext As SureSyncEntities = Nothing)
        Dim enterTraceLevel As Integer
        Dim CreateEntitiesContext As Boolean = False
        ' Unlike DeleteConnection, this check comes before tracing starts, so an empty item leaves
        ' no trace entry.
        If _AgentConnectionsRow Is Nothing Then Exit Sub
        Try
            enterTraceLevel = cSPI.MELRADEXEnter(ModuleName & ".RejectChanges", EnterExitTraceLevels.Normal)
            If EntitiesContext Is Nothing Then
                EntitiesContext = g_SyncDB.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                CreateEntitiesContext = True
            End If

            ' AsNoTracking keeps the reloaded row detached from a context that may be disposed
            ' below. FirstOrDefault returns Nothing if the record is gone, and the item then
            ' reports no changes. The field is set directly, so m_ConnectionId stays as it was.
            _AgentConnectionsRow = ExecuteLinqQuery(Function() (From c In EntitiesContext.AgentConnections.AsNoTracking Where c.ConnectionId = m_ConnectionId Select c).FirstOrDefault, "_AgentConnectionsRow")
            ConnectionHasChanges = False            'Set load state back to unchanged, no need to save
            ' Makes the reloaded values the new baseline; if the reload returned Nothing, the
            ' original becomes Nothing too.
            SaveOriginalClone()                'Save the unchanged original
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            If CreateEntitiesContext Then
                EntitiesContext.Dispose()
                EntitiesContext = Nothing
            End If
            cSPI.MELRADEXExit(enterTraceLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Queues the row in the given context only when it differs from its baseline; the caller's
    ''' context does the actual write.
    ''' </summary>
    Public Sub PrepareForWrite(ByVal EntitiesContext As SureSyncEntities)
        If ConnectionHasChanges Then    'Has anything changed?
            'Update the base/overhead fields
            AgentConnectionsRow.AlterDate = Date.UtcNow
            AgentConnectionsRow.AlterUser = SPIStdBaseWLib.SPIBaseW.UserAndMachineNames

            ' A missing original means an insert. Otherwise the row is attached and marked
            ' Modified, so all its columns are written, not just the ones that changed.
            If m_OrigConnectionRow Is Nothing Then    'Record Added?
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Adding: " & AgentConnectionsRow.ToString, True, True)
                EntitiesContext.AgentConnections.Add(AgentConnectionsRow)
            Else
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Updating: " & AgentConnectionsRow.ToString, True, True)
                EntitiesContext.AgentConnections.Attach(AgentConnectionsRow)
                EntitiesContext.Entry(AgentConnectionsRow).State = EntityState.Modified
            End If
            ' The baseline is reset right away, so ConnectionHasChanges is False afterwards and a
            ' second call without new edits does nothing.
            SaveOriginalClone()                'Save the unchanged original
        End If
    End Sub
#End Region
End Class
End Namespace
