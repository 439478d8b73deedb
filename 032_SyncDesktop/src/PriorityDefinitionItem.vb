' Wraps one PriorityDefinition database row as an editable tree item for a priority options
' folder. Either constructor ends in SetOriginalValues, which copies the entity's stored fields
' into backing fields, converts delay, bandwidth and block size into display units, and caches
' them as original values. Setters raise change notifications only on a real change. ApplyUpdates
' walks the keys of m_ChangedHash, converts the edited values back onto the entity, adds or
' attaches it to an Entity Framework context, and saves when it owns that context. CancelUpdates
' reloads the row, DeleteItem removes it, and the default flag lives on the parent PriorityOptions
' rather than on the entity.
Imports ZendaTec
Imports SPIStdBaseWLib
Imports System.Text
Imports WelreRix
Imports SyncSQLDBLib
Imports LandaRia
Imports System.Data.Entity

Namespace SyncDesktop
''' <summary>
''' The entity stays in m_PriorityDefintion while edits live in separate backing fields, so the
''' entity changes only when ApplyUpdates copies them back.
''' </summary>
Public Class PriorityDefinitionItem
    Inherits TreeObjectItem

    Private Const ModuleName As String = "PriorityDefinitionItem"

    ''' <summary>
    ''' The Windows process priority classes a definition's TaskPriority holds.
    ''' </summary>
    Public Enum PRIORITY_CLASS
        ''' <summary>
        ''' TaskPriority stores these as plain Integers, so a new definition holds 256 (&amp;H100).
        ''' The values are separate bits rather than a ranked scale: IDLE (&amp;H40) is numerically
        ''' larger than NORMAL (&amp;H20).
        ''' </summary>
        NORMAL_PRIORITY_CLASS = &H20
        IDLE_PRIORITY_CLASS = &H40
        HIGH_PRIORITY_CLASS = &H80
        REALTIME_PRIORITY_CLASS = &H100
        BELOW_NORMAL_PRIORITY_CLASS = &H4000
        ABOVE_NORMAL_PRIORITY_CLASS = &H8000
    End Enum

    '
    '-------------------------------------------
    '   Constructor
    '-------------------------------------------
    '
    Public Sub New(ByVal PriorityDef As PriorityDefinition, ByVal ParentObj As PriorityOptions)
        Dim lRetVal As Integer

        Try
            ' The returned value is passed to MELRADEXExit in the Finally block, so each entry
            ' trace is paired with an exit even when an exception occurs.
            lRetVal = cSPI.MELRADEXEnter("PriorityDefinitionItem." & System.Reflection.MethodBase.GetCurrentMethod.Name, LandaRia.MELRADEXBase.EnterExitTraceLevels.FunctionEnter)
            '
            '   Init object from DB
            '
            m_PriorityDefintion = PriorityDef
            '
            If cSPI.cMELRADEXLog.LogIsActive = True Then
                cSPI.cMELRADEXLog.InsertMsg(m_PriorityDefintion.ToString(), True, True)
            End If
            '
            ParentFolder = ParentObj
            '
            MustRaiseParentHasChanges = True
            ' The entity must be assigned before this call, because SetOriginalValues reads every
            ' field from m_PriorityDefintion.
            SetOriginalValues()
            '
        Catch ex As Exception
            ' Exceptions are reported and swallowed, so a failed constructor still yields an item,
            ' possibly without its values loaded.
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            cSPI.MELRADEXExit(lRetVal)
        End Try

    End Sub

    '
    '-------------------------------------------
    '   Create a new item
    '-------------------------------------------
    '
    Public Sub New(ByVal ParentObj As PriorityOptions)
        Dim lRetVal As Integer

        Try
            lRetVal = cSPI.MELRADEXEnter("PriorityDefinitionItem." & System.Reflection.MethodBase.GetCurrentMethod.Name, LandaRia.MELRADEXBase.EnterExitTraceLevels.FunctionEnter)

            ParentFolder = ParentObj
            '
            MustRaiseParentHasChanges = True
            ' A new item first gets a fresh entity with defaults, and SetOriginalValues then takes
            ' those defaults as the unchanged baseline.
            CreateNewPriorityDefintion()
            SetOriginalValues()
            '
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            cSPI.MELRADEXExit(lRetVal)
        End Try

    End Sub

    ''' <summary>
    ''' ApplyUpdates checks this to decide whether an existing row is attached and marked modified.
    ''' </summary>
    Public Overrides ReadOnly Property HasChanges As Boolean
        Get
            Return MyBase.HasChanges
        End Get
    End Property

    '
    '------------------------------------------------------------------
    '   Priority Name
    '------------------------------------------------------------------
    '
    Public Property PriorityName As String
        Get
            Return m_PriorityName
        End Get
        Set(ByVal value As String)
            ' The comparison trims and ignores case, so changing "Fast" to "fast" or adding
            ' surrounding spaces keeps the old name and raises no notification. A different name
            ' is stored trimmed.
            If String.Compare(Trim(value), m_PriorityName, True) <> 0 Then
                m_PriorityName = Trim(value)
                OnPropertyChanged("PriorityName", False, False)
            End If
        End Set
    End Property
    Private m_PriorityName As String = ""
    '
    '------------------------------------------------------------------
    '   Priority
    '------------------------------------------------------------------
    '
    Public Property TaskPriority As Integer
        Get
            Return m_TaskPriority
        End Get
        Set(ByVal value As Integer)
            If value <> m_TaskPriority Then
                m_TaskPriority = value
                OnPropertyChanged("TaskPriority", False, False)
            End If
        End Set
    End Property
    Private m_TaskPriority As Integer = 0
    '
    '------------------------------------------------------------------
    '   Event delay
    '------------------------------------------------------------------
    '
    Public Property EventDelay As Date
        Get
            Return m_EventDelay
        End Get
        Set(ByVal value As Date)
            ' The Date carries the delay as its time of day. SetOriginalValues converts from
            ' stored seconds and ApplyUpdates converts back.
            If value <> m_EventDelay Then
                m_EventDelay = value
                OnPropertyChanged("EventDelay", False, False)
            End If
        End Set
    End Property
    Private m_EventDelay As Date
    '
    '------------------------------------------------------------------
    '   Peak Bandwidth
    '------------------------------------------------------------------
    '
    Public Property PeakBandwidth As Double
        Get
            Return m_PeakBandwidth
        End Get
        Set(ByVal value As Double)
            If value <> m_PeakBandwidth Then
                m_PeakBandwidth = value
                OnPropertyChanged("PeakBandwidth", False, False)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Held as the stored value times 8 divided by 1000. ApplyUpdates reverses this scaling.
    ''' </summary>
    Private m_PeakBandwidth As Double = 0.0#
    '
    '------------------------------------------------------------------
    '   Max block size
    '------------------------------------------------------------------
    '
    Public Property MaxBlockSize As Integer
        Get
            Return m_MaxBlockSize
        End Get
        Set(ByVal value As Integer)
            If value <> m_MaxBlockSize Then
                m_MaxBlockSize = value
                OnPropertyChanged("MaxBlockSize", False, False)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Held as the stored value divided by 1024, so a stored 65536 shows as 64.
    ''' </summary>
    Private m_MaxBlockSize As Integer = 0
    '
    '------------------------------------------------------------------
    '   Number of threads
    '------------------------------------------------------------------
    '
    Public Property NumThreads As Integer
        Get
            Return m_NumThreads
        End Get
        Set(ByVal value As Integer)
            If value <> m_NumThreads Then
                m_NumThreads = value
                OnPropertyChanged("NumThreads", False, False)
            End If
        End Set
    End Property
    Private m_NumThreads As Integer = 0
    '
    '------------------------------------------------------------------
    '   Use as default
    '------------------------------------------------------------------
    '
    Public Property UseAsDefault As Boolean
        Get
            ' There is no backing field. The flag is true exactly when the parent's
            ' DefaultPriorityId equals this entity's PriorityId, so pointing the parent at another
            ' id clears it here without any call on this item.
            Return CType(ParentFolder, PriorityOptions).DefaultPriorityId = m_PriorityDefintion.PriorityId
        End Get
        Set(ByVal value As Boolean)
            ' Setting False writes 0 to the parent only when this item is the current default. The
            ' change notification is raised on every set, even when the value is the same.
            If value = True Then
                CType(ParentFolder, PriorityOptions).DefaultPriorityId = m_PriorityDefintion.PriorityId
            ElseIf UseAsDefault Then
                CType(ParentFolder, PriorityOptions).DefaultPriorityId = 0
            End If
            OnPropertyChanged("UseAsDefault", False, False)
        End Set
    End Property
    '
    '------------------------------------------------------------------
    '   Max Net Load
    '------------------------------------------------------------------
    '
    Public Property MaxNetLoad As Short
        Get
            Return m_MaxNetLoad
        End Get
        Set(ByVal value As Short)
            If value <> m_MaxNetLoad Then
                m_MaxNetLoad = value
                OnPropertyChanged("MaxNetLoad", False, False)
            End If
        End Set
    End Property
    ''' <summary>
    ''' The type is Short, but ApplyUpdates stores it with CByte, so only 0 through 255 can be
    ''' saved.
    ''' </summary>
    Private m_MaxNetLoad As Short = 0
    '
    Private m_PriorityDefintion As PriorityDefinition = Nothing

    ''' <summary>
    ''' With a PassedContext, changes are only staged in the caller's context. The caller must save,
    ''' because neither SaveChanges nor DbUpdateCompleted runs here in that case.
    ''' </summary>
    Public Overrides Sub ApplyUpdates(Optional ByVal PassedContext As SyncSQLDBLib.SureSyncEntities = Nothing)
        Dim lRetVal As Integer
        Dim SSEcntx As SureSyncEntities = PassedContext

        Try
            lRetVal = cSPI.MELRADEXEnter("PriorityDefinitionItem.ApplyUpdates", LandaRia.MELRADEXBase.EnterExitTraceLevels.FunctionEnter)
            ' Exit Sub still passes through Finally, which closes the trace. No context has been
            ' created yet at this point.
            If IsDeleted = True Then Exit Sub
            '
            ValidateInput(UIPropertyTabs.None)
            '
            If HasErrors = True Then
                Dim HasErrMsg As New Text.StringBuilder(SPI_Msg(5919) & vbCrLf, 1024)
                HasErrMsg.AppendFormat("{0}" & vbCrLf, [Error])
                g_WPFThemes.DisplayAlert(HasErrMsg.ToString(), Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400)
                '
                RaisePropChngOnChangedPropertyErrors()
                '
                Exit Sub
            End If

            ' A context created here is disposed in Finally. A passed one is left open for the
            ' caller.
            If SSEcntx Is Nothing Then
                SSEcntx = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
            End If

            Dim bDoSaveChanges As Boolean = False

            ' Only properties recorded in m_ChangedHash are copied, so unchanged fields keep the
            ' entity's stored values even where their displayed form was rounded.
            For Each SaveProp As String In m_ChangedHash.Keys.Cast(Of String)()
                Select Case SaveProp
                    Case "PriorityName"
                        m_PriorityDefintion.PriorityName = m_PriorityName
                    Case "TaskPriority"
                        m_PriorityDefintion.TaskPriority = m_TaskPriority
                    Case "EventDelay"
                        ' The day part is dropped. A stored 5 loads as 00:00:05 and saves back as
                        ' 5. A stored 90000 loads as 01:00:00 on the next day and would save as
                        ' 3600, so only 0 to 86399 seconds round-trip.
                        m_PriorityDefintion.EventDelay = m_EventDelay.TimeOfDay.TotalSeconds
                    Case "PeakBandwidth"
                        ' This reverses the load scaling: 1000.0 becomes (1000 / 8) * 1000 =
                        ' 125000. CInt rounds any fractional result to a whole number.
                        m_PriorityDefintion.PeakBandwidth = CInt((m_PeakBandwidth / 8) * 1000)
                    Case "MaxBlockSize"
                        ' 64 becomes 65536. The multiplication is Integer arithmetic, so
                        ' MaxBlockSize must stay below 2097152 for the product to fit.
                        m_PriorityDefintion.MaxBlockSize = CInt(m_MaxBlockSize * 1024)
                    Case "NumThreads"
                        m_PriorityDefintion.NumThreads = m_NumThreads
                    Case "MaxNetLoad"
                        ' CByte accepts only 0 to 255. Other values raise an exception, which the
                        ' Catch below reports and rethrows.
                        m_PriorityDefintion.MaxNetLoad = CByte(m_MaxNetLoad)
                    ' The default flag is written straight to the parent by its setter, so nothing
                    ' is copied, but its key still counts as a change below.
                    Case "UseAsDefault"
                        ' nothing to do
                End Select
                ' Any recorded key, including UseAsDefault, leads to a save.
                bDoSaveChanges = True
            Next

            ' A wizard-created item is inserted as a new row, stamped with alter date and user.
            ' The defaults from CreateNewPriorityDefintion are saved together with any edits.
            If AsWizard = True Then
                SSEcntx.PriorityDefinitions.Add(m_PriorityDefintion)
                m_PriorityDefintion.AlterDate = Date.UtcNow
                m_PriorityDefintion.AlterUser = SPIBaseW.UserAndMachineNames
                bDoSaveChanges = True
                If cSPI.cMELRADEXLog.LogIsActive = True Then
                    cSPI.cMELRADEXLog.InsertMsg("Adding: " & m_PriorityDefintion.ToString(), True, True)
                End If
            ElseIf HasChanges Then
                ' Attaching and marking the whole entry Modified writes every column of the row
                ' from the entity's current values, not only the changed ones.
                SSEcntx.PriorityDefinitions.Attach(m_PriorityDefintion)
                Dim ntry = SSEcntx.Entry(m_PriorityDefintion)
                ntry.State = EntityState.Modified
                m_PriorityDefintion.AlterDate = Date.UtcNow
                m_PriorityDefintion.AlterUser = SPIBaseW.UserAndMachineNames
                bDoSaveChanges = True
                If cSPI.cMELRADEXLog.LogIsActive = True Then
                    cSPI.cMELRADEXLog.InsertMsg("Updating: " & m_PriorityDefintion.ToString(), True, True)
                End If
            End If

            ' Saving and resetting the baseline happen only with an owned context.
            ' DbUpdateCompleted then makes the saved values the new originals.
            If bDoSaveChanges = True AndAlso PassedContext Is Nothing Then
                cSyncDBAccess.SaveChanges(SSEcntx)
                DbUpdateCompleted(UpdateType.Update)
                JobPriorityListItems.Clear()
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            ' Unlike the other members, this method rethrows failures after reporting them, so
            ' callers learn that the save did not complete.
            Throw
        Finally
            If PassedContext Is Nothing AndAlso SSEcntx IsNot Nothing Then
                SSEcntx.Dispose()
            End If
            cSPI.MELRADEXExit(lRetVal)
        End Try

    End Sub

    ''' <summary>
    ''' After a write, the current entity values become the new originals. A deleted item is left as
    ''' it is.
    ''' </summary>
    Public Overrides Sub DbUpdateCompleted(UpdatePerformed As UpdateType, Optional SkipObjectChanges As Boolean = False)
        Try
            If Not IsDeleted Then
                SetOriginalValues()
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try
    End Sub

    Public Overrides Function DeleteItem(Optional ForceDelete As Boolean = False, Optional ByVal PassedContext As SyncSQLDBLib.SureSyncEntities = Nothing) As Boolean
        Dim DeleteSucceeded As Boolean = False
        Dim lRetVal As Integer

        Try
            lRetVal = cSPI.MELRADEXEnter("PriorityDefinitionItem.DeleteItem", LandaRia.MELRADEXBase.EnterExitTraceLevels.FunctionEnter)
            '
            ' Ask them to confirm
            '
            If g_WPFThemes.DisplayConfirm(String.Format(SPI_Msg(6632)), Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400, True) = True Then
                ' With a caller's context, the entity is attached and then removed, which only
                ' marks it for deletion. The row goes when the caller saves that context.
                If PassedContext IsNot Nothing Then
                    PassedContext.PriorityDefinitions.Attach(m_PriorityDefintion)
                    PassedContext.PriorityDefinitions.Remove(m_PriorityDefintion)

                    If cSPI.cMELRADEXLog.LogIsActive = True Then
                        cSPI.cMELRADEXLog.InsertMsg("Deleting: " & m_PriorityDefintion.ToString(), True, True)
                    End If
                Else
                    ' Without a context, the row is deleted at once by a parameterized SQL command
                    ' keyed on PriorityId, with no entity tracking involved.
                    Using locCtxt As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                        '
                        ' Remove the item
                        '
                        cSyncDBAccess.ExecuteSqlCommand(locCtxt, "Delete PriorityDefinitions Where PriorityId=@P0 ", m_PriorityDefintion.PriorityId)
                    End Using
                End If

                ' IsDeleted is set whether the removal was immediate or staged, so a later
                ' ApplyUpdates on this item does nothing.
                IsDeleted = True
                ' This uses the parent's current default value.
                If UseAsDefault Then
                    CType(ParentFolder, PriorityOptions).DefaultPriorityId = 0
                End If
                DeleteSucceeded = True
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            cSPI.MELRADEXExit(lRetVal)
        End Try

        ' Returns False when the user declines the confirmation or when an exception occurred.
        Return DeleteSucceeded
    End Function

    Public Overrides Sub CancelUpdates()
        Dim lRetVal As Integer

        Try
            lRetVal = cSPI.MELRADEXEnter("PriorityDefinitionItem.CancelUpdates", LandaRia.MELRADEXBase.EnterExitTraceLevels.FunctionEnter)
            ' The base reset runs first. The entity is then replaced and the backing fields are
            ' reloaded from it.
            MyBase.CancelUpdates()
            '
            ' Refresh the object's values
            '
            If AsWizard = False Then
                ' Only an existing row can be reloaded. A wizard item keeps its in-memory entity,
                ' and its fields are reset to that entity's values.
                Using cntx As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                    ' AsNoTracking yields a detached entity, which ApplyUpdates can later attach
                    ' to a fresh context after this one is disposed.
                    m_PriorityDefintion = EntityHelper.ExecuteLinqQuery(Function() (From pd In cntx.PriorityDefinitions.AsNoTracking() Where pd.PriorityId = m_PriorityDefintion.PriorityId).FirstOrDefault(), "m_PriorityDefintion")
                End Using
            End If
            '
            '   Fix up the Deleted status
            '
            IsDeleted = False
            ' Cancelling also undoes a deletion flag. RaiseChangeEvents is True here so the
            ' reloaded values are announced, unlike at construction and after a save.
            SetOriginalValues(False, True)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            cSPI.MELRADEXExit(lRetVal)
        End Try

    End Sub

    Public Overrides Function RunWizard(ByRef WizNav As WizardNavigation) As Object
        Throw New NotSupportedException()
    End Function

    ''' <summary>
    ''' Rebuilds the baseline. Both hashes are emptied, then each backing field is loaded from the
    ''' entity and cached by name only, so the field must be set before its
    ''' CacheOriginalPropertyValue call.
    ''' </summary>
    Protected Overloads Overrides Sub SetOriginalValues(Optional IsNewItem As Boolean = False, Optional RaiseChangeEvents As Boolean = False)
        Dim lRetVal As Integer

        Try
            lRetVal = cSPI.MELRADEXEnter("PriorityDefinitionItem.SetOriginalValues", LandaRia.MELRADEXBase.EnterExitTraceLevels.FunctionEnter)
            '
            m_OriginalHash.Clear()
            m_ChangedHash.Clear()
            '
            m_PriorityName = m_PriorityDefintion.PriorityName
            CacheOriginalPropertyValue("PriorityName", RaiseChangeEvents)
            m_TaskPriority = m_PriorityDefintion.TaskPriority
            CacheOriginalPropertyValue("TaskPriority", RaiseChangeEvents)
            ' A stored 5 seconds becomes today at 00:00:05.
            m_EventDelay = Date.Today.AddSeconds(m_PriorityDefintion.EventDelay)
            CacheOriginalPropertyValue("EventDelay", RaiseChangeEvents)
            ' A stored 125000 becomes 1000.0. The division is floating point, so a stored 1 gives
            ' 0.008.
            m_PeakBandwidth = m_PriorityDefintion.PeakBandwidth * 8 / 1000
            CacheOriginalPropertyValue("PeakBandwidth", RaiseChangeEvents)
            ' CInt rounds halves to even, so a stored 1536 shows as 2 and 2560 also shows as 2.
            ' The stored value is rewritten only if MaxBlockSize is edited.
            m_MaxBlockSize = CInt(m_PriorityDefintion.MaxBlockSize / 1024)
            CacheOriginalPropertyValue("MaxBlockSize", RaiseChangeEvents)
            m_NumThreads = m_PriorityDefintion.NumThreads
            CacheOriginalPropertyValue("NumThreads", RaiseChangeEvents)
            m_MaxNetLoad = m_PriorityDefintion.MaxNetLoad
            CacheOriginalPropertyValue("MaxNetLoad", RaiseChangeEvents)

            ' This is cached with no field to load first, because the property reads the parent's
            ' DefaultPriorityId directly.
            CacheOriginalPropertyValue("UseAsDefault", RaiseChangeEvents)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            cSPI.MELRADEXExit(lRetVal)
        End Try

    End Sub

    Public Overrides Function UpdateFolderItem(ArgClass As ObjectChange) As TreeObjectItem
        Throw New NotSupportedException()
    End Function

    Public Overrides Sub ValidateInput(TabType As UIPropertyTabs)

    End Sub

    Protected Overrides Sub ValidateProperty(PropName As String)

    End Sub

    ''' <summary>
    ''' Builds an unsaved entity with defaults. Nothing reaches the table until ApplyUpdates inserts
    ''' it for a wizard item.
    ''' </summary>
    Private Sub CreateNewPriorityDefintion()
        Dim lRetVal As Integer

        Try
            lRetVal = cSPI.MELRADEXEnter("PriorityDefinitionItem." & System.Reflection.MethodBase.GetCurrentMethod().Name, LandaRia.MELRADEXBase.EnterExitTraceLevels.FunctionEnter)
            '
            m_PriorityDefintion = New PriorityDefinition()
            With m_PriorityDefintion
                ' The id comes from the control-number counter before any row exists, so it is
                ' consumed even if the item is never saved.
                .PriorityId = CInt(cSyncDBAccess.ControlNumIncrement("PriorityId", 1, False, 0L, 0L))
                ' The default name appends the id to a message text. For example, id 7 gives that
                ' text followed by "7".
                .PriorityName = SPI_Msg(1677) & .PriorityId.ToString
                ' Five seconds, which SetOriginalValues shows as 00:00:05.
                .EventDelay = 5
                .Flags = 0
                .AlterDate = Date.UtcNow
                .AlterUser = SPIBaseW.UserAndMachineNames
                .MaxNetLoad = 100
                .NumThreads = 0
                .TaskPriority = PRIORITY_CLASS.REALTIME_PRIORITY_CLASS 'When setting this must change the map control on the dialog box
                .PeakBandwidth = 0
                .MaxBlockSize = 0
            End With
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            cSPI.MELRADEXExit(lRetVal)
        End Try

    End Sub

#Region "Constants"


    ''' <summary>
    ''' Friend constants named after QoS service types and flags, available to code in the same
    ''' assembly.
    ''' </summary>
    Friend Const QOS_NOT_SPECIFIED As Integer = -1
    Friend Const POSITIVE_INFINITY_RATE As Integer = -2
    Friend Const SERVICETYPE_NOTRAFFIC As Short = 0
    Friend Const SERVICETYPE_BESTEFFORT As Short = 1
    Friend Const SERVICETYPE_CONTROLLEDLOAD As Short = 2
    Friend Const SERVICETYPE_GUARANTEED As Short = 3
    Friend Const SERVICETYPE_NETWORK_UNAVAILABLE As Short = 4
    Friend Const SERVICETYPE_GENERAL_INFORMATION As Short = 5
    Friend Const SERVICETYPE_NOCHANGE As Short = 6
    Friend Const SERVICETYPE_NONCONFORMING As Short = 9
    Friend Const SERVICETYPE_NETWORKCONTROL As Short = 10
    Friend Const SERVICETYPE_QUALITATIVE As Short = 13
    Friend Const SERVICE_NO_TRAFFIC_CONTROL As Integer = -2130706432 'must use this value, can't find the namespace that has it in .NET
    Friend Const SERVICE_NO_QOS_SIGNALING As Integer = &H40000000
#End Region

End Class
End Namespace
