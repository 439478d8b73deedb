' Presents one alert filter record (alert definition, filter type, job, schedule and a flag word)
' as an editable tree item that keeps working copies of each field. The constructors either wrap a
' loaded AlertFilter or build a new unsaved one; SetOriginalValues copies the record into the work
' fields and caches their originals, the property setters report edits, and ApplyUpdates writes
' those edits back by adding, updating or deleting the record. The State property has three
' values: with no stored record the item inherits (shown as "No Alert" at the system level, where
' job and schedule are 0), a record with flag bit 1 clear means alert, and a record with it set
' means block. For filters below the system level, ValueDescription shows the system default by
' loading the system filters of the same alert definition into a cache held by the item.
Imports System.Collections.ObjectModel
Imports System.Data.Entity
Imports System.Windows
Imports WelreRix
Imports ZendaTec
Imports SPIStdBaseWLib.SPIBaseW
Imports ElvaVo.MFTEnums
Imports SyncSQLDBLib

Namespace SyncDesktop
    Public Class AlertFilterItem
        Inherits TreeObjectItem

#Region ".  Declares  ."

        Private Const ModuleName As String = "AlertFilterItem"

        ''' <summary>
        ''' Pairs a filter type's display text with its numeric ID, so a filter type selector can
        ''' bind to the list built by AlertFilterTypes.
        ''' </summary>
        Public Class AlertFilterDefn
            Public Property DisplayText As String
            Public Property ID As Int16

        End Class

        ''' <summary>
        ''' Pairs one selectable state with the item's system flag so that StateName can label the
        ''' None state according to the level.
        ''' </summary>
        Public Class AlertFilterState

            Public Property State As ElvaVo.MFTEnums.AlertFilter_States
            Public Property IsSystemAlert As Boolean

            ''' <summary>
            ''' None reads "No Alert" at the system level, where no record means the alert is not
            ''' raised. Below that level it reads "Inherit", because no record means the system
            ''' default applies. Any value outside the three known states gives an empty label.
            ''' </summary>
            Public ReadOnly Property StateName As String
                Get
                    Dim Name As String

                    Select Case State
                        Case AlertFilter_States.Alert
                            Name = "Alert"

                        Case AlertFilter_States.Block
                            Name = "Block"

                        Case AlertFilter_States.None
                            If IsSystemAlert Then
                                Name = "No Alert"

                            Else
                                Name = "Inherit"

                            End If

                        Case Else
                            Name = ""

                    End Select
                    ' Assigning to the property's own name sets the value the getter returns.
                    StateName = Name

                End Get
            End Property

        End Class

        ''' <summary>
        ''' The entity that ApplyUpdates writes to and SetOriginalValues reads from. It is replaced
        ''' by a fresh unsaved one after a delete through ApplyUpdates.
        ''' </summary>
        Private m_AlertFilter As AlertFilter = Nothing                 'Reference to the Alert Filter Object
        ''' <summary>
        ''' Job 0 with schedule 0 marks a system-level filter, which is what LoadDefaultAlertFilters
        ''' queries for.
        ''' </summary>
        Private m_ParentJobId As Integer = 0                           'Parent job id for this filter
        Private m_ParentScheduleId As Integer = 0                      'Parent schedule id for this filter
        ''' <summary>
        ''' Owner window for the messages shown by RunWizard.
        ''' </summary>
        Private m_WizardWindow As WizardForm = Nothing
        ''' <summary>
        ''' Working copies of the record's fields. ApplyUpdates copies them back into m_AlertFilter
        ''' only for the names that were changed.
        ''' </summary>
        Private m_AlertDfnId As Guid = Guid.Empty
        Private m_AlertFilterType As AlertFilter_FilterTypes = AlertFilter_FilterTypes.None
        Private m_AlertFilterValue As Int16 = Nothing
        Private m_AlertDefinition As AlertDefn = Nothing
        ''' <summary>
        ''' True while m_AlertFilter has no database row. It decides whether ApplyUpdates adds the
        ''' record or updates it, and whether SetOriginalValues reads the state from the flags or
        ''' starts at None.
        ''' </summary>
        Private m_IsNewObj As Boolean = False
        Private m_State As AlertFilter_States = AlertFilter_States.None
        Private m_IsSystemAlert As Boolean = False
        Private m_AlertValueVisibility As Visibility = Visibility.Collapsed
        ''' <summary>
        ''' Cache key for m_SystemAlertFilters. The system filters are reloaded only when the alert
        ''' definition differs from this one.
        ''' </summary>
        Private m_DefaultAlertDfnId As Guid = Guid.Empty
        ''' <summary>
        ''' Keyed by filter type. ContainsKey is checked before each placeholder is added, so each
        ''' type appears once from that step; a type that appears twice in the query result would
        ''' throw on Add.
        ''' </summary>
        Private m_SystemAlertFilters As Dictionary(Of AlertFilter_FilterTypes, AlertFilterItem) = New Dictionary(Of AlertFilter_FilterTypes, AlertFilterItem)         'List of system alert filters by alert type so that we can display what will happen if not overridden

#End Region

#Region ".  Constructors  ."

        ''' <summary>
        ''' Builds a new, unsaved filter for the given type, alert definition, job and schedule.
        ''' Passing job 0 and schedule 0 makes it a system-level filter, as LoadDefaultAlertFilters
        ''' does for its placeholders. The new record's flags are 0 and the item is new, so the
        ''' state starts at None (inherit).
        ''' </summary>
        Public Sub New(ParentDesktopFolder As DesktopFolder,
                       ParentFolder As TreeObjectItem,
                       FilterType As AlertFilter_FilterTypes,
                       AlertDefId As Guid,
                       ParentJobId As Integer,
                       ParentSchedId As Integer,
                       IsSystemAlert As Boolean)

            Dim CBT As Integer
            Try
                CBT = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name)

                FolderType = TreeObjectType.AlertFilter
                Me.ParentDesktopFolder = ParentDesktopFolder
                Me.ParentFolder = ParentFolder
                ' Copies the SQL-protection and endpoint markers from the parent, so ParentFolder
                ' must not be Nothing here.
                IsSqlProtectionObject = ParentFolder.IsSqlProtectionObject
                IsSyncEndpointObject = ParentFolder.IsSyncEndpointObject

                m_AsWizard = AsWizard
                m_IsNewObj = True
                m_AlertDfnId = AlertDefId
                m_AlertFilterType = FilterType
                m_ParentJobId = ParentJobId
                m_ParentScheduleId = ParentSchedId
                m_IsSystemAlert = IsSystemAlert

                MustRaiseParentHasChanges = True

                ' CreateNewAlertFilter must run before SetOriginalValues, which reads every work
                ' field back from m_AlertFilter.
                CreateNewAlertFilter()
                SetOriginalValues(False)
                SetUIProperties()

            Catch ex As Exception
                SPI_AssertErrAttach(ex)
                Throw

            Finally
                cSPI.MELRADEXExit(CBT)

            End Try
        End Sub

        ''' <summary>
        ''' Wraps a filter already loaded from the database. m_IsNewObj stays False, so
        ''' SetOriginalValues derives the state from the record's flag bit, and no record is
        ''' created.
        ''' </summary>
        Public Sub New(ParentDesktopFolder As DesktopFolder,
                       ParentFolder As TreeObjectItem,
                       AlertFilter As AlertFilter,
                       IsSystemAlert As Boolean)

            Dim CBT As Integer
            Try
                CBT = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name)

                FolderType = TreeObjectType.AlertFilter
                Me.ParentDesktopFolder = ParentDesktopFolder
                Me.ParentFolder = ParentFolder
                m_AlertFilter = AlertFilter
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(m_AlertFilter.ToString)

                ' The job and schedule come from the record itself, so a record with both set to 0
                ' is a system-level filter.
                m_ParentJobId = AlertFilter.RelationId
                m_ParentScheduleId = AlertFilter.ScheduleId
                m_IsSystemAlert = IsSystemAlert

                If m_AlertFilter IsNot Nothing Then SetOriginalValues(False)
                ' Runs after the state is loaded, so the Value column appears only for an Abort
                ' filter that is not inheriting.
                SetValueVisibility()            'Show or hide the Value column

                MustRaiseParentHasChanges = True

                SetUIProperties()

            Catch ex As Exception
                SPI_AssertErrAttach(ex)
                Throw

            Finally
                cSPI.MELRADEXExit(CBT)

            End Try
        End Sub

#End Region

#Region ".  Functions  ."

        ''' <summary>
        ''' Writes the working values to the database. A new item left at None saves nothing. An
        ''' existing item set to None has its record deleted, so it inherits again. Otherwise the
        ''' changed fields are copied into the entity, which is then added or updated. When a
        ''' context is passed in, the caller saves and disposes it; otherwise the method creates,
        ''' saves and disposes its own context.
        ''' </summary>
        Public Overrides Sub ApplyUpdates(Optional ByVal PassedContext As SureSyncEntities = Nothing)
            Dim CBT As Integer
            Dim PropName As String
            Dim MyContext As SureSyncEntities = PassedContext

            Try
                CBT = cSPI.MELRADEXEnter(ModuleName & ".ApplyUpdates")

                ' An item removed by DeleteItem has no record left to write.
                If IsDeleted Then Exit Sub

                ' Validation errors stop the save: the user sees the error text, and a change
                ' notice is raised for each errored property so the bound fields refresh their
                ' error display.
                If HasErrors Then
                    g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(5919) & vbCrLf & "{0}", [Error]))
                    RaisePropChngOnChangedPropertyErrors()
                    Exit Sub
                End If

                'If it is a new object and it is still set to inherit, it will take the system default
                If m_IsNewObj AndAlso m_State = AlertFilter_States.None Then Exit Sub

                ' A context is created only after the early exits, so no context is opened when
                ' there is nothing to write.
                If MyContext Is Nothing Then MyContext = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)

                'If the state is now set to Inherit, then we need to remove the record if it exists
                If m_IsNewObj = False AndAlso m_State = AlertFilter_States.None Then
                    ' The entity is not tracked by this context, so Entity Framework needs it
                    ' attached before Remove can mark it for deletion.
                    MyContext.AlertFilters.Attach(m_AlertFilter)
                    MyContext.AlertFilters.Remove(m_AlertFilter)

                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Deleting: " & m_AlertFilter.ToString)
                    If PassedContext Is Nothing Then cSyncDBAccess.SaveChanges(MyContext)

                    ' After the delete, the item becomes a fresh unsaved filter with the same
                    ' definition, type, job and schedule. The cleared hash and the reloaded
                    ' originals make it show as unchanged, in the Inherit state.
                    m_AlertFilter = Nothing
                    CreateNewAlertFilter()
                    m_ChangedHash.Clear()
                    SetOriginalValues(False)

                Else
                    'Update the work values.
                    For Each PropName In m_ChangedHash.Keys.Cast(Of String)()
                        Select Case PropName
                            Case NameOf(AlertDfnId)
                                m_AlertFilter.AlertDefnId = m_AlertDfnId

                            Case NameOf(AlertFilterType)
                                m_AlertFilter.FilterType = CShort(m_AlertFilterType)

                            Case NameOf(AlertFilterValue)
                                m_AlertFilter.FilterValue = m_AlertFilterValue

                            Case NameOf(State)
                                ' Only bit 1 of Flags carries the block setting, and the other
                                ' bits are kept. For example, Flags 5 with the state set to Alert
                                ' becomes 5 And Not 1 = 4, and set back to Block it becomes 4 Or 1
                                ' = 5.
                                m_AlertFilter.Flags = m_AlertFilter.Flags And Not 1
                                If m_State = AlertFilter_States.Block Then m_AlertFilter.Flags = m_AlertFilter.Flags Or 1

                        End Select
                    Next

                    'If the changed values are good, update the underlying data object, clear the hash and reload the work values.
                    If m_IsNewObj Then
                        ' The audit stamp is set after Add but before the save, so the inserted
                        ' row carries it. The stamp time is in UTC.
                        MyContext.AlertFilters.Add(m_AlertFilter)
                        m_AlertFilter.AlterDate = Date.UtcNow
                        m_AlertFilter.AlterUser = UserAndMachineNames
                        ' From here on, later saves of this item take the update path.
                        m_IsNewObj = False

                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Adding: " & m_AlertFilter.ToString)

                    ElseIf HasChanges Then
                        ' Marking the whole entity Modified makes Entity Framework write every
                        ' column of the row, not only the changed ones.
                        MyContext.AlertFilters.Attach(m_AlertFilter)
                        MyContext.Entry(m_AlertFilter).State = EntityState.Modified
                        m_AlertFilter.AlterDate = Date.UtcNow
                        m_AlertFilter.AlterUser = UserAndMachineNames

                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Updating: " & m_AlertFilter.ToString)

                    End If

                    ' Clearing the hash and reloading the originals after the write makes the item
                    ' show as unchanged with the values it now holds.
                    If PassedContext Is Nothing Then cSyncDBAccess.SaveChanges(MyContext)
                    m_ChangedHash.Clear()
                    SetOriginalValues(False)

                End If

            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex)
                Throw

            Finally
                ' Only a context this method created is disposed here. A passed context still
                ' belongs to the caller.
                If PassedContext Is Nothing AndAlso MyContext IsNot Nothing Then
                    MyContext.Dispose()
                End If

                ' This runs in Finally, so the change notice is raised even after an early Exit
                ' Sub or an exception.
                RaiseHasChanges()
                cSPI.MELRADEXExit(CBT)

            End Try
        End Sub

        Public Overrides Sub DbUpdateCompleted(UpdatePerformed As UpdateType, Optional ByVal SkipObjectChanges As Boolean = False)
        End Sub

        Public Overrides Sub ValidateInput(TabType As UIPropertyTabs)
            'NO VALIDATION ON INPUT FIELDS
        End Sub

        ''' <summary>
        ''' Rebuilds the working values from m_AlertFilter and caches each one as its original
        ''' value. When RaiseChangeEvents is True, CacheOriginalPropertyValue is asked to raise
        ''' change events, which CancelUpdates uses to refresh the UI. m_AlertFilter must not be
        ''' Nothing here.
        ''' </summary>
        Protected Overrides Sub SetOriginalValues(Optional IsNewItem As Boolean = False, Optional RaiseChangeEvents As Boolean = False)
            Dim CBT As Integer
            Try
                CBT = cSPI.MELRADEXEnter(ModuleName & ".SetOriginalValues")

                m_ChangedHash.Clear()
                m_OriginalHash.Clear()

                m_AlertDfnId = m_AlertFilter.AlertDefnId
                CacheOriginalPropertyValue(NameOf(AlertDfnId), RaiseChangeEvents)

                m_AlertFilterType = CType(m_AlertFilter.FilterType, AlertFilter_FilterTypes)
                CacheOriginalPropertyValue(NameOf(AlertFilterType), RaiseChangeEvents)

                m_AlertFilterValue = m_AlertFilter.FilterValue
                CacheOriginalPropertyValue(NameOf(AlertFilterValue), RaiseChangeEvents)

                ' A new item has no row, so its original state is None (inherit). An existing row
                ' is Block when flag bit 1 is set and Alert otherwise; a stored row is never None.
                m_State = AlertFilter_States.None
                If m_IsNewObj = False Then
                    If (m_AlertFilter.Flags And 1) = 1 Then
                        m_State = AlertFilter_States.Block
                    Else
                        m_State = AlertFilter_States.Alert
                    End If

                End If
                CacheOriginalPropertyValue(NameOf(State), RaiseChangeEvents)

                ' Goes through the State setter after the original was cached as None. A new
                ' filter whose block bit is already set therefore shows Block as a change against
                ' that original.
                If m_IsNewObj Then
                    If (m_AlertFilter.Flags And 1) = 1 Then State = AlertFilter_States.Block
                End If

            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex)
                Throw

            Finally
                cSPI.MELRADEXExit(CBT)

            End Try
        End Sub

        Protected Overrides Sub ValidateProperty(PropName As String)
        End Sub

        ''' <summary>
        ''' Discards edits. A new item goes back to inherit. Reloading with change events refreshes
        ''' the bound fields, and the HasErrors notice clears any error display. Exceptions are
        ''' reported but not rethrown.
        ''' </summary>
        Public Overrides Sub CancelUpdates()
            Try
                MyBase.CancelUpdates()
                If m_IsNewObj Then m_State = AlertFilter_States.None

                m_ChangedHash.Clear()
                SetOriginalValues(False, True)
                RaiseHasChanges()
                OnPropertyChanged(NameOf(HasErrors), True)

            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex)

            End Try
        End Sub

        ''' <summary>
        ''' Removes the item's row and marks it deleted, so ApplyUpdates skips it afterwards.
        ''' Returns False without doing anything for a new item, which has no row, and also when the
        ''' user declines the prompt or an exception occurs.
        ''' </summary>
        Public Overrides Function DeleteItem(Optional ByVal ForceDelete As Boolean = False, Optional ByVal PassedContext As SureSyncEntities = Nothing) As Boolean
            Dim RetVal As Boolean = False

            Dim CBT As Integer
            Try
                CBT = cSPI.MELRADEXEnter(ModuleName & ".DeleteItem")
                If m_IsNewObj Then Exit Try
                ' The confirmation appears only for an interactive single delete. A forced delete,
                ' or one that is part of a caller's batch with a passed context, goes ahead
                ' without it.
                If (Not ForceDelete AndAlso PassedContext Is Nothing) AndAlso Not g_WPFThemes.DisplayConfirm(String.Format(SPI_Msg(6525))) Then Exit Try

                ' With a passed context the removal is only queued, and the caller's save performs
                ' it.
                If PassedContext IsNot Nothing Then
                    PassedContext.AlertFilters.Attach(m_AlertFilter)            'Attach because we just selected it
                    PassedContext.AlertFilters.Remove(m_AlertFilter)

                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Deleting: " & m_AlertFilter.ToString)

                Else
                    Using MyContext As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                        MyContext.AlertFilters.Attach(m_AlertFilter)            'Attach because we just selected it
                        MyContext.AlertFilters.Remove(m_AlertFilter)

                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Deleting: " & m_AlertFilter.ToString)

                        cSyncDBAccess.SaveChanges(MyContext)
                    End Using
                End If

                IsDeleted = True
                RetVal = True

            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex)

            Finally
                cSPI.MELRADEXExit(CBT)

            End Try

            Return RetVal
        End Function

        ''' <summary>
        ''' Steps through the property tabs in UIPropertyControls, with WizPropertyIdx as the
        ''' current step and -1 meaning closed. It returns the tab to show, or Nothing after Start
        ''' with no alert definitions, Cancel, Finish or a validation stop.
        ''' </summary>
        Public Overrides Function RunWizard(ByRef WizNav As WizardNavigation) As Object
            Dim CBT As Integer
            Dim RetVal As Object = Nothing

            Try
                CBT = cSPI.MELRADEXEnter(ModuleName & ".RunWizard")
                WizNav.HasErrors = False

                Select Case WizNav.NextOperation
                    Case WizardNavigation.Direction.Start
                        WizPropertyIdx = 0
                        ' A filter needs an alert definition, so the wizard stops at once when
                        ' AlertDefinitions finds none.
                        If AlertDefinitions.Count = 0 Then
                            g_WPFThemes.DisplayAlert(SPI_Msg(6526))
                            Exit Try
                        End If

                    Case WizardNavigation.Direction.GoToNext
                        If WizPropertyIdx = -1 Then Throw New ArgumentException(SPI_Msg(5908), "NextOperation")

                        If HasErrors Then
                            g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(5910) & vbCrLf & "{0}", [Error]), m_WizardWindow)
                            WizNav.HasErrors = True
                            Exit Try
                        End If

                        ' If the step would pass the last tab, the index is restored before the
                        ' throw, so the wizard stays on a valid step.
                        WizPropertyIdx += 1
                        If WizPropertyIdx >= UIPropertyControls.Count Then
                            WizPropertyIdx -= 1
                            Throw New ArgumentException(SPI_Msg(5911), "NextOperation")
                        End If

                    Case WizardNavigation.Direction.GoToPrevious
                        If WizPropertyIdx = -1 Then Throw New ArgumentException(SPI_Msg(5908), "NextOperation")
                        If WizPropertyIdx = 0 Then Throw New ArgumentException(SPI_Msg(5922), "NextOperation")

                        WizPropertyIdx -= 1

                    Case WizardNavigation.Direction.Cancel
                        WizPropertyIdx = -1
                        UIPropertyControls.Clear()

                        Exit Try

                    Case WizardNavigation.Direction.Finish
                        If HasErrors Then
                            g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(5910) & vbCrLf & "{0}", [Error]), m_WizardWindow)
                            WizNav.HasErrors = True
                            Exit Try
                        End If
                        ' Setting the index to -1 makes any later GoToNext or GoToPrevious throw
                        ' instead of moving the closed wizard.
                        WizPropertyIdx = -1      'Make sure there is no Prev/Next before closing

                        Exit Try

                    Case Else
                        Throw New ArgumentException("Invalid NextOperation passed.")

                End Select

                With WizNav
                    ' SetUIProperties adds a single tab, so at index 0 with a count of 1 both
                    ' HasNext and HasPrevious are False.
                    .HasNext = (WizPropertyIdx < UIPropertyControls.Count - 1)
                    .HasPrevious = (WizPropertyIdx <> 0)
                End With

                ' The header is chosen from the tab at the current step; only the alert filter tab
                ' sets one.
                Select Case UIPropertyControls.Item(WizPropertyIdx)
                    Case UIPropertyTabs.AlertFilter
                        WizardHeader = SPI_Msg(6520)

                End Select

                RetVal = UIPropertyControls.Item(WizPropertyIdx)

            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex)
                Throw

            Finally
                cSPI.MELRADEXExit(CBT)

            End Try

            Return RetVal
        End Function

        Public Overrides Function UpdateFolderItem(ArgClass As ObjectChange) As TreeObjectItem
            Return Nothing
        End Function

        ''' <summary>
        ''' Sets up the single alert filter tab that the wizard and the property view step through.
        ''' </summary>
        Protected Sub SetUIProperties()
            Try
                UIPropertyControls.Clear()
                UIPropertyControls.Add(UIPropertyTabs.AlertFilter)

            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex)
                Throw

            End Try
        End Sub

        ''' <summary>
        ''' Builds an unsaved entity from the working fields, with a new random ID and the value and
        ''' flags at 0. The item is flagged as new, so ApplyUpdates adds the entity instead of
        ''' updating it.
        ''' </summary>
        Private Sub CreateNewAlertFilter()
            Try
                m_AlertFilter = New AlertFilter
                With m_AlertFilter
                    .AlertDefnId = m_AlertDfnId
                    .AlertFilterId = Guid.NewGuid()
                    .FilterType = CShort(m_AlertFilterType)
                    .FilterValue = 0
                    .Flags = 0
                    .RelationId = m_ParentJobId
                    .ScheduleId = m_ParentScheduleId
                End With
                m_IsNewObj = True

            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex)
                Throw

            End Try
        End Sub

#End Region

#Region ".  Properties  ."

        Public Property AlertDfnId As Guid
            Get
                Return m_AlertDfnId
            End Get

            Set(value As Guid)
                If value <> m_AlertDfnId Then
                    m_AlertDfnId = value
                    OnPropertyChanged(NameOf(AlertDfnId))
                End If
            End Set
        End Property

        Public ReadOnly Property AlertDefinitionName As String
            Get
                Dim RetVal As String = ""
                If m_AlertDefinition IsNot Nothing Then RetVal = m_AlertDefinition.AlertName
                Return RetVal
            End Get
        End Property

        Public Property AlertFilterType As AlertFilter_FilterTypes
            Get
                Return m_AlertFilterType
            End Get

            Set(value As AlertFilter_FilterTypes)
                If value <> m_AlertFilterType Then
                    m_AlertFilterType = value
                    ' FilterTypeName is derived from the filter type, so its change notice is
                    ' raised as well.
                    OnPropertyChanged(NameOf(FilterTypeName), True)
                    OnPropertyChanged(NameOf(AlertFilterType))
                End If
            End Set
        End Property

        ''' <summary>
        ''' A new collection is built on each read. Every level offers None and Alert, and only
        ''' levels below the system level add Block. Each entry carries the system flag so that None
        ''' is labelled "No Alert" or "Inherit" correctly.
        ''' </summary>
        Public ReadOnly Property AlertStates As ObservableCollection(Of AlertFilterState)
            Get
                Dim Coll As ObservableCollection(Of AlertFilterState) = New ObservableCollection(Of AlertFilterState)
                Dim State As AlertFilterState

                State = New AlertFilterState With {.State = AlertFilter_States.None, .IsSystemAlert = m_IsSystemAlert}
                Coll.Add(State)

                State = New AlertFilterState With {.State = AlertFilter_States.Alert, .IsSystemAlert = m_IsSystemAlert}
                Coll.Add(State)

                If m_IsSystemAlert = False Then
                    State = New AlertFilterState With {.State = AlertFilter_States.Block, .IsSystemAlert = m_IsSystemAlert}
                    Coll.Add(State)
                End If

                AlertStates = Coll

            End Get
        End Property

        Public Property State As AlertFilter_States
            Get
                Return m_State
            End Get

            Set(value As AlertFilter_States)
                ' Changing the state can show or hide the Value column, so the visibility is
                ' recomputed straight after the change notice.
                If value <> m_State Then
                    m_State = value
                    OnPropertyChanged(NameOf(State))
                    SetValueVisibility()
                End If
            End Set
        End Property


        Public Property AlertValueVisibility As Visibility
            Get
                Return m_AlertValueVisibility
            End Get

            Set(value As Visibility)
                If value <> m_AlertValueVisibility Then
                    m_AlertValueVisibility = value
                    OnPropertyChanged(NameOf(AlertValueVisibility), True)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Maps the filter type to its display name from the message table. Completion uses a fixed
        ''' string, and any other type falls back to a general message.
        ''' </summary>
        Public ReadOnly Property FilterTypeName As String
            Get
                Dim RetVal As String

                Select Case m_AlertFilterType
                    Case AlertFilter_FilterTypes.InsufficientDestinationStorage
                        RetVal = SPI_Msg(6527)

                    Case AlertFilter_FilterTypes.Abort
                        RetVal = SPI_Msg(6528)

                    Case AlertFilter_FilterTypes.MissedConcurrentJob
                        RetVal = SPI_Msg(6529)

                    Case AlertFilter_FilterTypes.DriverMissing
                        RetVal = SPI_Msg(6530)

                    Case AlertFilter_FilterTypes.FailedConnection
                        RetVal = SPI_Msg(6531)

                    Case AlertFilter_FilterTypes.AllRetriesFailed
                        RetVal = SPI_Msg(6532)

                    Case AlertFilter_FilterTypes.AllWarnings
                        RetVal = SPI_Msg(6533)

                    Case AlertFilter_FilterTypes.AllOtherWarnings
                        RetVal = SPI_Msg(6534)

                    Case AlertFilter_FilterTypes.ConcurrentJobErrorOrAbort
                        RetVal = SPI_Msg(6535)

                    Case AlertFilter_FilterTypes.Completion
                        RetVal = "Completion"

                    Case Else
                        RetVal = SPI_Msg(1851)
                End Select

                FilterTypeName = RetVal

            End Get
        End Property

        Public Property AlertFilterValue As Short
            Get
                Return m_AlertFilterValue
            End Get

            Set(value As Short)
                If value <> m_AlertFilterValue Then
                    m_AlertFilterValue = value
                    OnPropertyChanged(NameOf(AlertFilterValue))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Builds the help text for the filter type. Below the system level, a second line shows
        ''' what the system-level filter of the same alert definition does, as the result of
        ''' inheriting.
        ''' </summary>
        Public ReadOnly Property ValueDescription As String
            Get
                Dim RetVal As String
                Dim SysAlertFilter As AlertFilterItem = Nothing
                Dim DefaultStr As String = ""

                Select Case m_AlertFilterType
                    Case AlertFilter_FilterTypes.InsufficientDestinationStorage
                        RetVal = SPI_Msg(6536)

                    Case AlertFilter_FilterTypes.Abort
                        RetVal = SPI_Msg(6537) & SPI_Msg(6538)

                    Case AlertFilter_FilterTypes.MissedConcurrentJob
                        RetVal = SPI_Msg(6539)

                    Case AlertFilter_FilterTypes.DriverMissing
                        RetVal = SPI_Msg(6540)

                    Case AlertFilter_FilterTypes.FailedConnection
                        RetVal = SPI_Msg(6541)

                    Case AlertFilter_FilterTypes.AllRetriesFailed
                        RetVal = SPI_Msg(6542) & SPI_Msg(6543)

                    Case AlertFilter_FilterTypes.AllWarnings
                        RetVal = SPI_Msg(6544) & SPI_Msg(6543)

                    Case AlertFilter_FilterTypes.AllOtherWarnings
                        RetVal = "An alert is sent for all other warning level errors that persists after any retries. "

                    Case AlertFilter_FilterTypes.ConcurrentJobErrorOrAbort
                        RetVal = SPI_Msg(6546)

                    Case AlertFilter_FilterTypes.Completion
                        RetVal = "An alert is sent upon completion of a Job or Schedule"

                    Case Else
                        RetVal = ""

                End Select

                If m_IsSystemAlert = False Then
                    ' Reloads the system filters only when the alert definition differs from the
                    ' one cached, so repeated reads for the same definition do not query again.
                    LoadDefaultAlertFilters(m_AlertFilter.AlertDefnId)
                    If m_SystemAlertFilters.TryGetValue(m_AlertFilterType, SysAlertFilter) Then
                        DefaultStr = "No Alert"
                        ' The placeholders added for types without a stored system row are new
                        ' items in the None state, so they show "No Alert". The value is appended
                        ' only where that filter shows its Value column (Abort and not
                        ' inheriting). For example, a system Abort filter set to Alert with value
                        ' 1500 gives "Alert, Value=1,500".
                        If SysAlertFilter.State = AlertFilter_States.Alert Then
                            DefaultStr = "Alert"
                            If SysAlertFilter.AlertValueVisibility = Visibility.Visible Then DefaultStr &= String.Format(", Value={0:n0}", SysAlertFilter.AlertFilterValue)

                        ElseIf SysAlertFilter.State = AlertFilter_States.Block Then
                            DefaultStr = "Block"

                        End If
                        RetVal &= Environment.NewLine
                        RetVal &= String.Format("System Default: {0}", DefaultStr)

                    End If
                End If

                ValueDescription = RetVal

            End Get
        End Property

        ''' <summary>
        ''' Lazily loaded once per item and then kept, so definitions added later are not seen by
        ''' this item.
        ''' </summary>
        Private _AlertDefinitions As List(Of AlertDefn)
        Public ReadOnly Property AlertDefinitions As List(Of AlertDefn)
            Get

                If _AlertDefinitions Is Nothing Then
                    Using SureSyncEntity = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                        ' Selects the distinct alert definitions that at least one stored filter
                        ' refers to, ordered by AlertAddresses. An empty result makes RunWizard
                        ' stop at Start.
                        _AlertDefinitions = EntityHelper.ExecuteLinqQuery(Function() (From r In SureSyncEntity.AlertFilters.AsNoTracking
                                                                                      Join d In SureSyncEntity.AlertDefns On r.AlertDefnId Equals d.AlertDefnId
                                                                                      Order By d.AlertAddresses
                                                                                      Select d).Distinct.ToList, "m_AlertDefinitions")
                    End Using
                End If

                Return _AlertDefinitions

            End Get
        End Property

        ''' <summary>
        ''' Builds a new list on each read, with the display texts taken from the same messages as
        ''' FilterTypeName. The IDs are stored as Int16 to match AlertFilterDefn.ID.
        ''' </summary>
        Public ReadOnly Property AlertFilterTypes As List(Of AlertFilterDefn)
            Get
                Dim coll As New List(Of AlertFilterDefn)
                Dim AFD As AlertFilterDefn

                AFD = New AlertFilterDefn() With {.DisplayText = SPI_Msg(6527), .ID = AlertFilter_FilterTypes.InsufficientDestinationStorage}
                coll.Add(AFD)

                AFD = New AlertFilterDefn() With {.DisplayText = SPI_Msg(6528), .ID = AlertFilter_FilterTypes.Abort}
                coll.Add(AFD)

                AFD = New AlertFilterDefn() With {.DisplayText = SPI_Msg(6529), .ID = AlertFilter_FilterTypes.MissedConcurrentJob}
                coll.Add(AFD)

                AFD = New AlertFilterDefn() With {.DisplayText = SPI_Msg(6530), .ID = AlertFilter_FilterTypes.DriverMissing}
                coll.Add(AFD)

                AFD = New AlertFilterDefn() With {.DisplayText = SPI_Msg(6531), .ID = AlertFilter_FilterTypes.FailedConnection}
                coll.Add(AFD)

                AFD = New AlertFilterDefn() With {.DisplayText = SPI_Msg(6532), .ID = AlertFilter_FilterTypes.AllRetriesFailed}
                coll.Add(AFD)

                AFD = New AlertFilterDefn() With {.DisplayText = SPI_Msg(6533), .ID = AlertFilter_FilterTypes.AllWarnings}
                coll.Add(AFD)

                AFD = New AlertFilterDefn() With {.DisplayText = SPI_Msg(6534), .ID = AlertFilter_FilterTypes.AllOtherWarnings}
                coll.Add(AFD)

                AFD = New AlertFilterDefn() With {.DisplayText = SPI_Msg(6535), .ID = AlertFilter_FilterTypes.ConcurrentJobErrorOrAbort}
                coll.Add(AFD)

                Return coll

            End Get
        End Property

#End Region

#Region ".  Helper  ."

        ''' <summary>
        ''' The Value column is shown only for an Abort filter that is not inheriting. Every other
        ''' case collapses it.
        ''' </summary>
        Private Sub SetValueVisibility()
            Try
                If m_State = AlertFilter_States.None Then
                    AlertValueVisibility = Visibility.Collapsed
                Else
                    Select Case m_AlertFilterType
                        Case AlertFilter_FilterTypes.Abort
                            AlertValueVisibility = Visibility.Visible

                        Case Else
                            AlertValueVisibility = Visibility.Collapsed

                    End Select
                End If

            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex)

            End Try
        End Sub

        ''' <summary>
        ''' Fills m_SystemAlertFilters with one item per filter type for the given alert definition.
        ''' Stored system rows (job and schedule 0) are wrapped as they are, and the other types get
        ''' unsaved placeholders in the None state. Errors are reported and swallowed, which can
        ''' leave the cache partly filled.
        ''' </summary>
        Private Sub LoadDefaultAlertFilters(AlertDefnId As Guid)
            Dim CBT As Integer

            If AlertDefnId <> m_DefaultAlertDfnId Then
                Try
                    CBT = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name)
                    m_SystemAlertFilters.Clear()
                    ' The key is set before the query, so after a failed load the same definition
                    ' is not retried; only a different definition triggers a reload.
                    m_DefaultAlertDfnId = AlertDefnId

                    Using SureSyncEntity = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                        Dim SystemFilters = EntityHelper.ExecuteLinqQuery(Function() (From r In SureSyncEntity.AlertFilters.AsNoTracking
                                                                                      Where r.AlertDefnId = m_DefaultAlertDfnId AndAlso r.ScheduleId = 0 AndAlso r.RelationId = 0
                                                                                      Order By r.FilterType
                                                                                      Select r).Distinct.ToList, "SystemFilters")

                        For Each AF In SystemFilters
                            ' Each wrapped item is passed True for the system flag, so its state
                            ' labels follow the system-level wording.
                            m_SystemAlertFilters.Add(CType(AF.FilterType, AlertFilter_FilterTypes), New AlertFilterItem(Nothing, Me, AF, True))
                        Next
                    End Using

                    ' Walks the enum values from InsufficientDestinationStorage to
                    ' TerminatedByUser. None and the values from AutoVerificationFailed through
                    ' TerminatedByUser get no placeholder.
                    For FilterAsEnum As AlertFilter_FilterTypes = AlertFilter_FilterTypes.InsufficientDestinationStorage To AlertFilter_FilterTypes.TerminatedByUser
                        If FilterAsEnum <> AlertFilter_FilterTypes.None AndAlso
                           (FilterAsEnum < AlertFilter_FilterTypes.AutoVerificationFailed OrElse FilterAsEnum > AlertFilter_FilterTypes.TerminatedByUser) Then

                            If m_SystemAlertFilters.ContainsKey(FilterAsEnum) = False Then
                                m_SystemAlertFilters.Add(FilterAsEnum, New AlertFilterItem(Nothing, Me, FilterAsEnum, m_DefaultAlertDfnId, 0, 0, True))
                            End If
                        End If
                    Next

                Catch ex As Exception
                    g_WPFThemes.DebugNotify(ex)

                Finally
                    cSPI.MELRADEXExit(CBT)
                End Try

            End If
        End Sub

#End Region

    End Class
End Namespace
