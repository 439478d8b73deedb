Imports System.Collections.ObjectModel
Imports SyncSQLDBLib
Imports WelreRix

Namespace SyncDesktop
''' <summary>
''' Settings object behind the priority options tab. It tracks the scheduler's default priority id
''' and the list of priority definitions, and it saves or cancels both together.
''' </summary>
Public Class PriorityOptions
    Inherits TreeObjectItem

    Private Const ModuleName As String = "PriorityOptions"
    ''' <summary>
    ''' Nothing assigned to an Integer gives 0. Validation treats 0 as "no default chosen".
    ''' </summary>
    Private m_DefaultPriorityID As Integer = Nothing
    Private m_ThreadPriorities As New ObservableCollection(Of PriorityItem)
    Private m_PriorityDefinitions As New ObservableCollection(Of PriorityDefinitionItem)
    Private m_SelectedPriorityDef As PriorityDefinitionItem = Nothing

    Public Sub New()
        MyBase.New()
        Dim EnterExitTraceMsg As Integer
        Try
            EnterExitTraceMsg = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name)
            ' This must run before LoadPriorityDefinitions, because the load matches each record
            ' against m_DefaultPriorityID to choose the selected definition.
            SetOriginalValues()

            LoadPriorityDefinitions()
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            ' The error is attached to the trace and then rethrown, so a failed load still stops
            ' construction.
            Throw
        Finally
            cSPI.MELRADEXExit(EnterExitTraceMsg)
        End Try
    End Sub

    'The default priority for the Main Scheduler
    Public Property DefaultPriorityId As Integer
        Get
            Return m_DefaultPriorityID
        End Get
        Set(value As Integer)
            If value <> m_DefaultPriorityID Then
                m_DefaultPriorityID = value
                OnPropertyChanged("DefaultPriorityId")
            End If
        End Set
    End Property

    Public Property SelectedPriorityDef As PriorityDefinitionItem
        Get
            Return m_SelectedPriorityDef
        End Get
        Set(value As PriorityDefinitionItem)
            ' This is a reference comparison, so a different item with equal values still counts
            ' as a new selection.
            If value IsNot m_SelectedPriorityDef Then
                m_SelectedPriorityDef = value
                OnPropertyChanged("SelectedPriorityDef", True)
            End If
        End Set
    End Property

    'List of defined JobPriorities
    Public ReadOnly Property PriorityDefinitions() As ObservableCollection(Of PriorityDefinitionItem)
        Get
            Return m_PriorityDefinitions
        End Get
    End Property

    Public ReadOnly Property ThreadPriorities() As ObservableCollection(Of PriorityItem)
        Get
            ' The list is built once, on first read, in order from Highest to Lowest.
            If m_ThreadPriorities.Count = 0 Then
                Dim NextPriorityItem As New PriorityItem
                NextPriorityItem.ThreadPriority = System.Threading.ThreadPriority.Highest
                NextPriorityItem.DisplayName = SPI_Msg(MsgNum.PriorityLevelHighestDesc)
                m_ThreadPriorities.Add(NextPriorityItem)

                NextPriorityItem = New PriorityItem
                NextPriorityItem.ThreadPriority = System.Threading.ThreadPriority.AboveNormal
                NextPriorityItem.DisplayName = SPI_Msg(MsgNum.PriorityLevelAboveNormalDesc)
                m_ThreadPriorities.Add(NextPriorityItem)

                NextPriorityItem = New PriorityItem
                NextPriorityItem.ThreadPriority = System.Threading.ThreadPriority.Normal
                NextPriorityItem.DisplayName = SPI_Msg(MsgNum.PriorityLevelNormalDesc)
                m_ThreadPriorities.Add(NextPriorityItem)

                NextPriorityItem = New PriorityItem
                NextPriorityItem.ThreadPriority = System.Threading.ThreadPriority.BelowNormal
                NextPriorityItem.DisplayName = SPI_Msg(MsgNum.PriorityLevelBelowNormalDesc)
                m_ThreadPriorities.Add(NextPriorityItem)

                NextPriorityItem = New PriorityItem
                NextPriorityItem.ThreadPriority = System.Threading.ThreadPriority.Lowest
                NextPriorityItem.DisplayName = SPI_Msg(MsgNum.PriorityLevelLowestDesc)
                m_ThreadPriorities.Add(NextPriorityItem)
            End If

            Return m_ThreadPriorities
        End Get
    End Property

    'We need to update the connected priorities IF they have changed. BUT we don't currently
    'store any of the previous connected priorities, so we need to alter the base property
    Public Overrides ReadOnly Property HasChanges As Boolean
        Get
            Dim nextPriority As PriorityDefinitionItem
            Dim baseHasChanges As Boolean

            ' Base change tracking covers only DefaultPriorityId. Edits inside a definition are
            ' found by asking each item, and the loop stops at the first changed one.
            baseHasChanges = MyBase.HasChanges
            If Not baseHasChanges Then
                For Each nextPriority In m_PriorityDefinitions
                    baseHasChanges = nextPriority.HasChanges
                    If baseHasChanges Then
                        Exit For
                    End If
                Next
            End If
            Return baseHasChanges
        End Get
    End Property

    Public Overrides Sub ApplyUpdates(Optional PassedContext As SureSyncEntities = Nothing)
        Dim EnterExitTraceMsg As Integer
        Dim DbContextPass As SureSyncEntities = PassedContext
        Dim UpdatesMade As Boolean

        Try
            EnterExitTraceMsg = cSPI.MELRADEXEnter(ModuleName & ".ApplyUpdates")
            ' Validation runs before anything is written. When there are errors, nothing is saved:
            ' the alert is shown and the changed properties raise their error notifications.
            ValidateInput(TreeObjectItem.UIPropertyTabs.None)
            If HasErrors Then
                g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(MsgNum.ErrorMessageTitle) & vbNewLine & "{0}", [Error]))
                RaisePropChngOnChangedPropertyErrors()
                Return
            End If

            For Each PropName As String In m_ChangedHash.Keys
                Select Case PropName
                    Case "DefaultPriorityId"
                        ' The default id is written through ControlValueSet, not through
                        ' DbContextPass. It is therefore not part of the SaveChanges call below.
                        cSyncDBAccess.ControlValueSet("DefaultPriorityId", Me.DefaultPriorityId)
                End Select
            Next

            'Create DB Context to pass to every object being updated
            If DbContextPass Is Nothing Then DbContextPass = cSyncDBAccess.CreateDBContext
            UpdatesMade = False
            For Each nextPriority In m_PriorityDefinitions
                If nextPriority.HasChanges Then
                    'Add/Update this item in the database (pass the DB context)
                    nextPriority.ApplyUpdates(DbContextPass)
                    UpdatesMade = True
                End If
            Next

            'If we are managing the DB Context here, then save all of the changes
            If (UpdatesMade OrElse MyBase.HasChanges) AndAlso
               PassedContext Is Nothing Then
                cSyncDBAccess.SaveChanges(DbContextPass)

                'Let the priority items know that update is completed and force their property change
                'events to be fired
                DbUpdateCompleted(UpdateType.Update)
                ' The items are rebuilt from the database after the save, so new definitions pick
                ' up their stored ids and changed flags start out clear.
                JobPriorityListItems.Clear()
                LoadPriorityDefinitions()

            End If
        Catch ex As Exception
            ' Errors during saving are reported and not rethrown, so the caller gets no sign that
            ' the save failed.
            g_WPFThemes.DebugNotify(ex)
        Finally
            ' A passed-in context belongs to the caller and is left open. Only a context created
            ' in this method is disposed.
            If PassedContext Is Nothing AndAlso
               DbContextPass IsNot Nothing Then
                DbContextPass.Dispose()
            End If
            cSPI.MELRADEXExit(EnterExitTraceMsg)
        End Try

    End Sub

    Public Overrides Sub DbUpdateCompleted(UpdatePerformed As UpdateType, Optional SkipObjectChanges As Boolean = False)
        Try
            ' Only changed items are notified, and this happens before SetOriginalValues clears
            ' this object's own change hashes.
            For Each nextPriority In PriorityDefinitions
                If nextPriority.HasChanges Then
                    nextPriority.DbUpdateCompleted(UpdateType.Update)
                End If
            Next

            SetOriginalValues()
            RaiseHasChanges()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try

    End Sub

    'DeleteItem simply deletes the object and all of its child objects from the DB
    Public Overrides Function DeleteItem(Optional ForceDelete As Boolean = False,
                                         Optional PassedContext As SureSyncEntities = Nothing) As Boolean
        Throw New NotSupportedException
    End Function


    Public Overrides Function RunWizard(ByRef WizNav As WizardNavigation) As Object
        Throw New NotSupportedException
    End Function

    'SetOriginalValues is used to cache all of the original values so that we 
    'can detect changes and revert the values back to the original ones
    Protected Overrides Sub SetOriginalValues(Optional IsNewItem As Boolean = False, Optional RaiseChangeEvents As Boolean = False)
        Dim EnterExitTraceMsg As Integer

        Try
            EnterExitTraceMsg = cSPI.MELRADEXEnter(ModuleName & ".SetOriginalValues")

            ' Both hashes are cleared first, so any change recorded earlier is dropped and the
            ' value re-read below becomes the new baseline.
            m_ChangedHash.Clear()
            m_OriginalHash.Clear()

            'Store the original stored value
            m_DefaultPriorityID = cSyncDBAccess.ControlValueGet("DefaultPriorityId", m_DefaultPriorityID)

            CacheOriginalPropertyValue("DefaultPriorityId", RaiseChangeEvents)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(EnterExitTraceMsg)
        End Try

    End Sub

    'Any definitions that have been changed and have NOT yet been updated in the DB will
    'be restored to original state
    Public Overrides Sub CancelUpdates()
        Try
            ' Children are reverted before SetOriginalValues re-reads the default id and before
            ' LoadPriorityDefinitions replaces the items.
            MyBase.CancelUpdates()

            'If there have been any changes made and not saved, then we need to restore them to the original 
            'DB values
            For Each nextPriorityItem In m_PriorityDefinitions
                If nextPriorityItem.HasChanges Then
                    nextPriorityItem.CancelUpdates()
                End If
            Next

            'Reset the original property values associated with the corresponding
            'PropertyBag objects
            SetOriginalValues(False, True)

            'Reload the list of priority definitions so that it has no uncommitted changes
            LoadPriorityDefinitions()
            RaiseHasChanges()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub

    Public Overrides Function UpdateFolderItem(ArgClass As ZendaTec.ObjectChange) As TreeObjectItem
        Throw New System.NotSupportedException
    End Function

    'The following are the actual validation routines that must be implemented by derived classes. Each
    'property to be validated must have its own Validate property that is called here
    Public Overrides Sub ValidateInput(TabType As TreeObjectItem.UIPropertyTabs)
        ValidateProperty("DefaultPriorityId")
    End Sub

    Protected Overrides Sub ValidateProperty(ByVal PropName As String)
        Try

            Select Case PropName
                Case "DefaultPriorityId"
                    ' The old message is cleared first so that choosing a valid default removes an
                    ' earlier error.
                    UpdatePropertyError(PropName, "")
                    If Me.DefaultPriorityId = 0 Then
                        UpdatePropertyError(PropName, SPI_Msg(MsgNum.ErrorDefaultJobMissing))
                    End If
            End Select
        Catch ex As Exception
            'Don't throw an error, because we are in the process of validating
        End Try
    End Sub

    Private Sub LoadPriorityDefinitions()
        Dim EnterExitTraceMsg As Integer
        Dim DefaultPriorityDef As PriorityDefinitionItem = Nothing

        Try
            EnterExitTraceMsg = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name)

            'clean existing list of priorities and reload from DB
            m_PriorityDefinitions.Clear()

            Using DbContext = cSyncDBAccess.CreateDBContext
                Dim PriorityList As List(Of PriorityDefinition)
                PriorityList = EntityHelper.ExecuteLinqQuery(Of List(Of PriorityDefinition))(Function()
                                                                                                 ' Records are read without tracking and in name
                                                                                                 ' order. The context is disposed at the end of the
                                                                                                 ' Using block, so items must not depend on it
                                                                                                 ' afterwards.
                                                                                                 Return (From PriRec In DbContext.PriorityDefinitions.AsNoTracking
                                                                                                         Order By PriRec.PriorityName
                                                                                                         Select PriRec).ToList
                                                                                             End Function, "PriorityList")

                For Each PriDefRec In PriorityList
                    Dim NewPriorityDefItem As PriorityDefinitionItem
                    'There is always at least one priority defined - the primary one that comes with
                    'the database. We will never allow that definition to be deleted
                    NewPriorityDefItem = New PriorityDefinitionItem(PriDefRec, Me)

                    'Find the default one
                    If PriDefRec.PriorityId = m_DefaultPriorityID Then
                        DefaultPriorityDef = NewPriorityDefItem
                    End If

                    m_PriorityDefinitions.Add(NewPriorityDefItem)    'Set the corresponding PropBag object bindings
                Next
            End Using


            'Mark the one that is defined as default
            SelectedPriorityDef = DefaultPriorityDef

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(EnterExitTraceMsg)
        End Try

    End Sub

    'Begin adding a new priority definition
    Public Sub AddNewPriorityDefinition()
        Dim EnterExitTraceMsg As Integer

        Try
            EnterExitTraceMsg = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name)

            Dim NextPriorityDefinition As PriorityDefinitionItem

            'Create a PrioritDefItem to add for UI binding
            NextPriorityDefinition = New PriorityDefinitionItem(Me)
            m_PriorityDefinitions.Add(NextPriorityDefinition)

            'Select the newly added definition
            SelectedPriorityDef = NextPriorityDefinition

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(EnterExitTraceMsg)
            ' This runs in Finally, so the change notification is raised even when adding the item
            ' fails.
            OnPropertyChanged("HasChanges", True)
        End Try

    End Sub

    Public Sub DeletePriorityDefinition()
        Try
            If m_SelectedPriorityDef Is Nothing Then Return

            'Delete the selected priority definition
            If Not m_SelectedPriorityDef.DeleteItem() Then Return

            'IF we have actually deleted the item, then remove it from the observable list. NOTE - this
            'just removes it from the collection list, the garbage collector will do the rest
            m_PriorityDefinitions.Remove(m_SelectedPriorityDef)
            ' The backing field is cleared directly, so no SelectedPriorityDef change notification
            ' is raised.
            m_SelectedPriorityDef = Nothing

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try

    End Sub

    'This class is used to provide a name for a particular system thread
    'priority level that can be used for binding on the UI
    Public Class PriorityItem

        Public Property DisplayName As String
        Public Property ThreadPriority As Integer
    End Class

End Class
End Namespace
