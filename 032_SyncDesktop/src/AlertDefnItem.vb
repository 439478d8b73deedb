' Wraps one alert definition, linked to a job and schedule, as an editable tree item. It exposes
' the definition's filter list and the definitions still free to attach, and handles saving,
' cancelling, deleting and a dialog wizard. Filters load lazily from the database into an
' observable collection. Placeholder items are inserted for filter types not yet stored, so every
' eligible type appears. ApplyUpdates writes changed filters and then the definition into one
' context, and commits only when it created that context itself. CreateWithWizard switches the
' item into wizard mode, rebuilds the tab list, and lets a WizardForm step through RunWizard until
' the dialog closes.
Imports ElvaVo
Imports WelreRix
Imports SyncSQLDBLib
Imports SPIStdBaseWLib
Imports SPIEMailLib
Imports ZendaTec
Imports System.Collections.ObjectModel
Imports GalbeTec
Imports System.Windows
Imports System.Windows.Controls
Imports LandaRia


Namespace SyncDesktop


Public Class AlertDefnItem
    Inherits TreeObjectItem

    ''' <summary>
    ''' Prefix for the method names passed to the trace enter calls, so log entries identify this
    ''' class.
    ''' </summary>
    Const ModuleName = "AlertDefnItem"

#Region "Private Members"
    ''' <summary>
    ''' May be Nothing, which AlertName, AlertAddress and SendTestMsg check for; AlertDefnId,
    ''' ApplyUpdates, DeleteItem and LoadAlertFilters read it without a check, so they require a
    ''' definition to be set.
    ''' </summary>
    Private m_AlertDefn As AlertDefn = Nothing
    ''' <summary>
    ''' Filled by LoadAlertFilters through the AlertFilters getter; HasChanges and ApplyUpdates walk
    ''' this field directly, so filters that were never loaded contribute no changes.
    ''' </summary>
    Private m_AlertFilters As New ObservableCollection(Of AlertFilterItem)
    ''' <summary>
    ''' Matched against AlertFilter.RelationId in every filter query, together with m_ScheduleId
    ''' against AlertFilter.ScheduleId.
    ''' </summary>
    Private m_JobId As Integer = 0
    Private m_ScheduleId As Integer = 0
    ''' <summary>
    ''' Set only while CreateWithWizard shows the dialog, and used as the owner of the error alerts
    ''' raised in RunWizard.
    ''' </summary>
    Private m_WizardWindow As WizardForm = Nothing
    ''' <summary>
    ''' Cache filled once by PossibleAlertDefnsForFilter.
    ''' </summary>
    Private m_PossibleAlertDefnsForFilter As New List(Of AlertDefn)
#End Region

#Region "New"
    ''' <summary>
    ''' Passes permissions and parent folder to the base item and builds the tab list. Any exception
    ''' is reported and swallowed, so a failure can leave the object partly initialised.
    ''' </summary>
    Public Sub New(AlertDefn As AlertDefn, JobId As Integer, ScheduleId As Integer, Permissions As MELRADEXEnums.PermissionGrantedFlags, ParentFolder As TreeObjectItem)
        Dim TraceLvl As Integer
        Try
            ' The returned trace level must reach the matching exit call, which is why the exit
            ' sits in Finally.
            TraceLvl = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name, LandaRia.MELRADEXBase.EnterExitTraceLevels.ProgramFunctionTracing)

            m_AlertDefn = AlertDefn
            If Not m_AlertDefn Is Nothing Then If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(m_AlertDefn.ToString)

            m_JobId = JobId
            m_ScheduleId = ScheduleId
            Me.Permissions = Permissions
            Me.ParentFolder = ParentFolder
            MustRaiseParentHasChanges = True
            ' Runs with the current wizard flag; CreateWithWizard calls it again after turning
            ' that flag on.
            SetUIProperties()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(TraceLvl)
        End Try
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property AlertDefnId As Guid
        Get
            Return m_AlertDefn.AlertDefnId
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string rather than Nothing when no definition is set, so bindings always
    ''' get a string.
    ''' </summary>
    Public ReadOnly Property AlertName As String
        Get
            Dim RetVal As String = ""
            If Not m_AlertDefn Is Nothing Then
                RetVal = m_AlertDefn.AlertName
            End If
            Return RetVal
        End Get
    End Property

    Public ReadOnly Property AlertAddress As String
        Get
            Dim RetVal As String = ""
            If Not m_AlertDefn Is Nothing Then
                RetVal = m_AlertDefn.AlertAddresses
            End If
            Return RetVal
        End Get
    End Property

    Public Property SelectedAlertDefn As AlertDefn
        Get
            Return m_AlertDefn
        End Get
        Set(value As AlertDefn)
            ' Compares by reference, so assigning the same instance raises no notification even if
            ' its contents changed.
            If value IsNot m_AlertDefn Then
                m_AlertDefn = value
                If cSPI.cMELRADEXLog.LogIsActive Then
                    If m_AlertDefn Is Nothing Then
                        cSPI.cMELRADEXLog.InsertMsg("SelectedAlertDefn: Nothing")
                    Else
                        cSPI.cMELRADEXLog.InsertMsg("SelectedAlertDefn: " & m_AlertDefn.ToString)
                    End If
                End If

                ' The change notification uses the name "AlertDefn", not the property name, so
                ' listeners must watch that name.
                OnPropertyChanged("AlertDefn", True)
            End If
        End Set
    End Property

    Public ReadOnly Property JobId As Integer
        Get
            Return m_JobId
        End Get
    End Property

    Public ReadOnly Property PossibleAlertDefnsForFilter() As List(Of AlertDefn)
        Get
            ' A Static local in an instance property is kept per instance, so the query runs once
            ' per item. Filters added for this job and schedule afterwards are not reflected in
            ' the cached list.
            Static DidLoad As Boolean = False
            If DidLoad Then Return m_PossibleAlertDefnsForFilter
            Using dbLocal As SureSyncEntities = cSyncDBAccess.CreateDBContext
                ' Get a list of definitions that are currently selected so we can exclude them
                Dim UserDefnIds As List(Of Guid) = EntityHelper.ExecuteLinqQuery(Of List(Of Guid))(
                    Function()
                        ' Joins filters to definitions to collect the ids of definitions that
                        ' already have filters for this job and schedule.
                        Dim DefnsWithFiltersQry = From r In dbLocal.AlertFilters.AsNoTracking Join d In dbLocal.AlertDefns On r.AlertDefnId Equals d.AlertDefnId
                                                  Where r.RelationId = m_JobId AndAlso r.ScheduleId = m_ScheduleId
                                                  Select d.AlertDefnId
                        Return DefnsWithFiltersQry.Distinct.ToList
                    End Function, "UserDefnIds")

                ' Available definitions are all those whose id is not in that list, ordered by
                ' address. The getter has no Try, so a failed query throws to the caller, such as
                ' CreateWithWizard, whose Catch reports it.
                m_PossibleAlertDefnsForFilter = EntityHelper.ExecuteLinqQuery(Of List(Of AlertDefn))(
                    Function()
                        Dim DefnsAvailableQry = From d In dbLocal.AlertDefns
                                                Where UserDefnIds.Contains(d.AlertDefnId) = False
                                                Order By d.AlertAddresses
                                                Select d
                        Return DefnsAvailableQry.Distinct.ToList
                    End Function, "m_PossibleAlertDefnsForFilter")

            End Using
            DidLoad = True

            Return m_PossibleAlertDefnsForFilter
        End Get
    End Property

    Public ReadOnly Property AlertFilters As ObservableCollection(Of AlertFilterItem)
        Get
            ' An empty collection is treated as not loaded, so every read of an empty collection
            ' goes back to the database.
            If m_AlertFilters.Count = 0 Then
                LoadAlertFilters()
            End If
            Return m_AlertFilters
        End Get
    End Property
#End Region

#Region "HasChanges"
    Public Overrides ReadOnly Property HasChanges As Boolean
        Get
            ' The item's own changes are checked first; only if it has none are the filters
            ' examined, stopping at the first one with changes.
            Dim RetVal As Boolean = MyBase.HasChanges
            If RetVal = False Then
                For Each AlertFilterItem As AlertFilterItem In m_AlertFilters
                    RetVal = AlertFilterItem.HasChanges
                    If RetVal Then
                        Exit For
                    End If
                Next
            End If
            Return RetVal
        End Get
    End Property
#End Region

#Region "ApplyUpdates"
    Public Overrides Sub ApplyUpdates(Optional ByVal PassedContext As SureSyncEntities = Nothing)
        Dim TraceLvl As Integer
        Dim dbLocal As SureSyncEntities = PassedContext
        Try
            TraceLvl = cSPI.MELRADEXEnter(ModuleName & ".ApplyUpdates")

            ' If record was deleted then just exit
            If IsDeleted Then Return

            ' Create context if not passed in
            If dbLocal Is Nothing Then
                ' A context created here belongs to this call and is disposed in Finally; a passed
                ' context is left to the caller.
                dbLocal = cSyncDBAccess.CreateDBContext(, )
            End If

            Dim DidChanges As Boolean = False

            ' Filters are written before the definition, all into the same context, so one
            ' SaveChanges commits them together.
            For Each AlertFilterItem As AlertFilterItem In m_AlertFilters
                If AlertFilterItem.HasChanges Then
                    AlertFilterItem.ApplyUpdates(dbLocal)
                    DidChanges = True
                End If
            Next

            ' See if we have changes
            If Me.HasChanges Then
                ' Save the new object 
                dbLocal.AlertDefns.Attach(m_AlertDefn)
                ' Marking the entity Modified writes every column. The alter date and user set
                ' just after are still saved, because the entity is already tracked.
                dbLocal.Entry(m_AlertDefn).State = System.Data.Entity.EntityState.Modified
                ' Stored in UTC, with the user and machine names as the altering user.
                m_AlertDefn.AlterDate = Date.UtcNow
                m_AlertDefn.AlterUser = UserAndMachineNames
                DidChanges = True
                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg("Updating: " & m_AlertDefn.ToString)
                End If
            End If

            ' If caller not passed context then handle committing changes
            If PassedContext Is Nothing Then
                ' Only the owner of the context commits; with a passed context nothing is saved
                ' here and the filters are not reloaded.
                If DidChanges Then
                    cSyncDBAccess.SaveChanges(dbLocal)
                    ' Need to reload or new INS will have no Key and KEy will be zero
                    LoadAlertFilters()
                End If
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            ' Disposes only the context this call created, even when an exception was caught.
            If PassedContext Is Nothing Then
                If dbLocal IsNot Nothing Then dbLocal.Dispose()
            End If
            cSPI.MELRADEXExit(TraceLvl)
        End Try
    End Sub
#End Region

#Region "DbUpdateCompleted"
    Public Overrides Sub DbUpdateCompleted(UpdatePerformed As UpdateType, Optional SkipObjectChanges As Boolean = False)
    End Sub
#End Region

#Region "ValidateInput"
    Public Overrides Sub ValidateInput(TabType As UIPropertyTabs)
    End Sub
#End Region

#Region "SetOriginalValues"
    Protected Overrides Sub SetOriginalValues(Optional IsNewItem As Boolean = False, Optional RaiseChangeEvents As Boolean = False)
    End Sub
#End Region

#Region "ValidateProperty"
    Protected Overrides Sub ValidateProperty(PropName As String)
    End Sub
#End Region

#Region "CancelUpdates"
    ''' <summary>
    ''' Restores the base item's values first, then reverts each changed filter.
    ''' </summary>
    Public Overrides Sub CancelUpdates()
        Dim TraceLvl As Integer
        Try
            TraceLvl = cSPI.MELRADEXEnter(ModuleName & ".CancelUpdates")

            MyBase.CancelUpdates()

            ' In wizard mode the filters are left as they are.
            If m_AsWizard Then Return

            ' Reads the AlertFilters property, so an empty collection is loaded from the database
            ' before it is cancelled.
            For Each AlertFilterCtrl As AlertFilterItem In AlertFilters
                If AlertFilterCtrl.HasChanges Then
                    AlertFilterCtrl.CancelUpdates()
                End If
            Next

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(TraceLvl)
        End Try
    End Sub
#End Region

#Region "DeleteItem"
    Public Overrides Function DeleteItem(Optional ForceDelete As Boolean = False, Optional PassedContext As SureSyncEntities = Nothing) As Boolean
        Dim RetVal As Boolean = False
        Dim TraceLvl As Integer
        Try
            TraceLvl = cSPI.MELRADEXEnter(ModuleName & ".DeleteItem")

            ' Returns False without touching the database when the user declines the confirmation.
            If g_WPFThemes.DisplayConfirm(String.Format(SPI_Msg(6518) & SPI_Msg(6519))) = False Then Return False

            ' With a passed context the removals are only staged, and the caller must save.
            ' Filters are staged before the definition in the same context.
            If Not PassedContext Is Nothing Then
                ' Delete the filter records first
                For Each ctrl As AlertFilterItem In AlertFilters
                    ' Going through AlertFilters loads the filters, including placeholders, if
                    ' none are loaded yet.
                    ctrl.DeleteItem(PassedContext:=PassedContext)
                Next

                ' The definition is attached first because Remove needs an entity tracked by this
                ' context.
                PassedContext.AlertDefns.Attach(m_AlertDefn)
                PassedContext.AlertDefns.Remove(m_AlertDefn)
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Deleting: " & m_AlertDefn.ToString)
            Else
                ' We always need a context for all these deletes to work
                Using dbLocal As SureSyncEntities = cSyncDBAccess.CreateDBContext
                    ' Delete the filters
                    For Each ctrl As AlertFilterItem In AlertFilters
                        ctrl.DeleteItem(PassedContext:=dbLocal)
                    Next

                    ' Delete the AlertDefn
                    dbLocal.AlertDefns.Attach(m_AlertDefn)
                    dbLocal.AlertDefns.Remove(m_AlertDefn)
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Deleting: " & m_AlertDefn.ToString)
                    ' One save commits the filter deletions and the definition deletion together.
                    cSyncDBAccess.SaveChanges(dbLocal)
                End Using
            End If
            ' Marks the item deleted so a later ApplyUpdates returns at once.
            IsDeleted = True
            RetVal = True
        Catch ex As Exception
            ' On any exception the item stays not deleted and False is returned.
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(TraceLvl)
        End Try
        Return RetVal
    End Function
#End Region

#Region "RunWizard"
    ''' <summary>
    ''' Moves WizPropertyIdx through UIPropertyControls, where -1 means not started. It returns a
    ''' new view for the current tab, or Nothing when staying put, cancelling or finishing.
    ''' </summary>
    Public Overrides Function RunWizard(ByRef WizNav As WizardNavigation) As Object
        Dim TraceLvl As Integer
        Dim WizView As Object = Nothing

        Try
            TraceLvl = cSPI.MELRADEXEnter(ModuleName & ".RunWizard", LandaRia.MELRADEXBase.EnterExitTraceLevels.ProgramFunctionTracing)
            WizNav.HasErrors = False

            Select Case WizNav.NextOperation
                Case WizardNavigation.Direction.Start
                    ' Start at beginning
                    WizPropertyIdx = 0
                Case WizardNavigation.Direction.GoToNext
                    If Me.WizPropertyIdx = -1 Then
                        Throw New ArgumentException("Must first Start wizard navigation", "NextOperation")
                    End If
                    ' Validate current tab 
                    ValidateByTab(UIPropertyControls(WizPropertyIdx))
                    ' Do not move to next tab if there are errors
                    If Me.HasErrors Then
                        ' Shows the message with the current error text on a new line.
                        ' WizNav.HasErrors tells the caller to keep the current tab.
                        g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(5910) & vbCrLf & "{0}", [Error]), m_WizardWindow)
                        WizNav.HasErrors = True
                        ' Stay with current tab
                        Return WizView
                    End If
                    ' Increments first and rolls back when past the end. With two wizard tabs at
                    ' index 1, GoToNext makes it 2, which is at least the count of 2, so it
                    ' returns to 1 and throws.
                    WizPropertyIdx += 1
                    If WizPropertyIdx >= UIPropertyControls.Count Then
                        WizPropertyIdx -= 1
                        Throw New ArgumentException("Already at end of wizard navigation", "NextOperation")
                    End If
                Case WizardNavigation.Direction.GoToPrevious
                    If WizPropertyIdx = -1 Then
                        Throw New ArgumentException("Must first Start wizard navigation", "NextOperation")
                    End If
                    If WizPropertyIdx = 0 Then
                        Throw New ArgumentException("Already at beginning of wizard navigation", "NextOperation")
                    End If
                    WizPropertyIdx -= 1
                Case WizardNavigation.Direction.Cancel
                    ' Cancel also clears the tab list; CreateWithWizard rebuilds it through
                    ' SetUIProperties before the next run.
                    WizPropertyIdx = -1
                    UIPropertyControls.Clear()
                    Return WizView

                Case WizardNavigation.Direction.Finish
                    ValidateByTab(UIPropertyControls(WizPropertyIdx))
                    ' Do not move to next tab if there are errors
                    If Me.HasErrors Then
                        g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(5910) & vbCrLf & "{0}", [Error]), m_WizardWindow)
                        WizNav.HasErrors = True
                        ' Stay with current tab
                        Return WizView
                    End If
                    ' Finish only resets the index; saving is left to CreateWithWizard once the
                    ' dialog returns true.
                    WizPropertyIdx = -1
                    Return WizView
                Case Else
                    Throw New ArgumentException("Invalid NextOperation passed.")
            End Select

            With WizNav
                ' At index 0 of two tabs, HasNext is True and HasPrevious is False; at index 1,
                ' the reverse.
                .HasNext = (WizPropertyIdx < UIPropertyControls.Count - 1)
                .HasPrevious = (WizPropertyIdx <> 0)
            End With

            ' A fresh view is built on every step; any tab other than these two yields Nothing.
            Select Case UIPropertyControls(WizPropertyIdx)
                Case UIPropertyTabs.AlertFilter
                    WizardHeader = SPI_Msg(6520)
                    WizardHelpTopicId = ""
                    WizView = New AlertFilterControl
                Case UIPropertyTabs.AlertFilterSelectDef
                    WizardHeader = SPI_Msg(6521)
                    WizardHelpTopicId = ""
                    WizView = New AlertFilterSelectDefnControl
            End Select

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            ' Unlike the other methods, the exception is rethrown after being reported, so the
            ' wizard caller sees the failure.
            Throw
        Finally
            cSPI.MELRADEXExit(TraceLvl)
        End Try

        Return WizView
    End Function
#End Region

#Region "UpdateFolderItem"
    Public Overrides Function UpdateFolderItem(ArgClass As ObjectChange) As TreeObjectItem
        ' Returns Nothing, so this item supplies no replacement tree item for an object change.
        Return Nothing
    End Function
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' The order of entries is the order of wizard steps. In wizard mode, choosing a definition
    ''' comes before editing the filters; otherwise only the filter tab is present.
    ''' </summary>
    Protected Sub SetUIProperties()
        Try
            UIPropertyControls.Clear()
            If AsWizard Then
                UIPropertyControls.Add(UIPropertyTabs.AlertFilterSelectDef)
            End If
            UIPropertyControls.Add(UIPropertyTabs.AlertFilter)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub

    Private Sub LoadAlertFilters()
        Dim TraceLvl As Integer
        Try
            TraceLvl = cSPI.MELRADEXEnter(ModuleName & ".LoadAlertFilters")

            ' Cleared first, so each call rebuilds the whole list, for example after a save gives
            ' new rows their keys.
            m_AlertFilters.Clear()

            Using dbLocal As SureSyncEntities = cSyncDBAccess.CreateDBContext
                Dim LocalListQuery As List(Of AlertFilter) = EntityHelper.ExecuteLinqQuery(Of List(Of AlertFilter))(
                    Function()
                        ' Untracked rows for this definition, job and schedule, sorted by filter
                        ' type; the gap search below depends on that ascending order.
                        Return (From r In dbLocal.AlertFilters.AsNoTracking
                                Where r.AlertDefnId = m_AlertDefn.AlertDefnId AndAlso
                                    r.RelationId = m_JobId AndAlso
                                    r.ScheduleId = m_ScheduleId
                                Order By r.FilterType
                                Select r).ToList
                    End Function, "FilterList")
                For Each LocalFilter As AlertFilter In LocalListQuery
                    Dim NewRuntimeInstOption As AlertFilterItem = New AlertFilterItem(ParentDesktopFolder, Me, LocalFilter, False)
                    m_AlertFilters.Add(NewRuntimeInstOption)
                Next
            End Using

            ' Create placeholder filters for filters not defined yet 
            Dim FiltersToAdd As New List(Of MFTEnums.AlertFilter_FilterTypes)

            ' Walks every type from Undefined to AvgCPUTimeOptIOActionGT. Undefined and the
            ' TotalCountGT to AvgCPUTimeOptIOActionGT range are skipped, so no placeholders are
            ' made for them.
            For FilterType As MFTEnums.AlertFilter_FilterTypes = MFTEnums.AlertFilter_FilterTypes.Undefined To MFTEnums.AlertFilter_FilterTypes.AvgCPUTimeOptIOActionGT
                ' Only add choose more defined filters
                If FilterType = MFTEnums.AlertFilter_FilterTypes.Undefined Then Continue For
                If FilterType >= MFTEnums.AlertFilter_FilterTypes.TotalCountGT AndAlso FilterType <= MFTEnums.AlertFilter_FilterTypes.AvgCPUTimeOptIOActionGT Then Continue For

                If m_AlertFilters.Count <> 0 Then
                    Dim DidFind As Boolean = False
                    ' Scans the sorted stored filters. A match means the type exists, and reaching
                    ' a larger type means it is missing, so it is queued at once.
                    For Each AlertFilter As AlertFilterItem In m_AlertFilters
                        If AlertFilter.AlertFilterType = FilterType Then
                            DidFind = True
                            Exit For
                        ElseIf AlertFilter.AlertFilterType > FilterType Then
                            ' Once we surpass the value we are looking for without finding a match then add it to the list 
                            DidFind = True
                            FiltersToAdd.Add(FilterType)
                            Exit For
                        End If
                    Next
                    ' Running past all stored filters without a match or larger type means the
                    ' type belongs after them and is queued below.
                    If DidFind Then Continue For

                    ' If we looked through all the existing filters without finding a match or getting to a greater value then append the one we were looking for to list of filters to add
                    FiltersToAdd.Add(FilterType)
                Else
                    ' If no added filters exist yet then add all of them
                    FiltersToAdd.Add(FilterType)
                End If
            Next

            ' Types are inserted in ascending order at index FilterType - 1. For example, with
            ' stored types of values 1 and 3, the missing 2 is inserted at index 1, giving 1, 2,
            ' 3.
            For Each FilterType As MFTEnums.AlertFilter_FilterTypes In FiltersToAdd
                ' Each placeholder carries the definition id, job and schedule, so it can be saved
                ' as a new filter row for the same keys.
                Dim NewRuntimeInstOption As AlertFilterItem = New AlertFilterItem(ParentDesktopFolder, Me, FilterType, m_AlertDefn.AlertDefnId, m_JobId, m_ScheduleId, False)
                m_AlertFilters.Insert(FilterType - 1, NewRuntimeInstOption)
            Next

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(TraceLvl)
        End Try
    End Sub

    Private Sub ValidateByTab(TabType As UIPropertyTabs)
        Try
            Select Case TabType
            End Select
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub
#End Region

#Region "Public Methods"
    Public Function CreateWithWizard(Optional IsNested As Boolean = False) As Boolean
        Dim RetVal As Boolean = False
        ' The previous wizard flag is restored in Finally, whatever path the method takes.
        Dim WasWizard As Boolean = m_AsWizard
        Dim TraceLvl As Integer
        Try
            TraceLvl = cSPI.MELRADEXEnter(ModuleName & ".CreateWithWizard")
            Me.m_AsWizard = True
            SetUIProperties()

            ' With no definitions left to attach, the user is told and False is returned before
            ' any window is created.
            If PossibleAlertDefnsForFilter.Count = 0 Then
                g_WPFThemes.DisplayAlert(SPI_Msg(6522) & SPI_Msg(6523))
                Return False
            End If

            Dim WizNav As New WizardNavigation With {.NextOperation = WizardNavigation.Direction.Start}
            m_WizardWindow = New WizardForm(Me, True)
            m_WizardWindow.Owner = Application.Current.MainWindow
            m_WizardWindow.Title = SPI_Msg(6524)
            ' ShowDialog returns a nullable Boolean; only an explicit True counts as accepted, and
            ' a cancelled or closed dialog returns False.
            If m_WizardWindow.ShowDialog Then
                ' A nested wizard leaves saving to its caller; otherwise the changes are committed
                ' here with a new context.
                If IsNested = False Then
                    ApplyUpdates()
                End If
                RetVal = True
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            m_AsWizard = WasWizard
            m_WizardWindow = Nothing
            cSPI.MELRADEXExit(TraceLvl)
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Looks up the SMTP profile the definition refers to and sends a fixed test message to its
    ''' alert addresses, showing the outcome in an alert.
    ''' </summary>
    Public Sub SendTestMsg()
        Dim TraceLvl As Integer
        Try
            TraceLvl = cSPI.MELRADEXEnter(ModuleName & ".SendTestMsg")

            If m_AlertDefn Is Nothing Then Return

            Using dbLocal As SureSyncEntities = cSyncDBAccess.CreateDBContext
                Dim ProfileRec As SmtpProfile = EntityHelper.ExecuteLinqQuery(Of SmtpProfile)(
                Function()
                    Return (From r In dbLocal.SmtpProfiles.AsNoTracking
                            Where r.SMTPProfileId = m_AlertDefn.SMTPProfileId
                            Select r).FirstOrDefault
                End Function, "SmtpProfile")

                If ProfileRec Is Nothing Then
                    ' The message names the alert, not the missing profile id.
                    g_WPFThemes.DisplayAlert("Unable to locate SMTP profile " & m_AlertDefn.AlertName)
                Else
                    Using SendMsg As New SPIEMailLib.SendEMail(cSPI)
                        SendMsg.CopyToSender = False
                        ' The lowest bit of the profile's Flags turns SSL on; otherwise the
                        ' sender's default is kept.
                        If (ProfileRec.Flags And 1) <> 0 Then
                            SendMsg.EnableSsl = True
                        End If

                        Dim ErrMsg As String = ""
                        ' The sender fills ErrMsg on failure, and it is appended to the error
                        ' shown to the user.
                        If SendMsg.SendEmail(ErrMsg, "This is a test message.", m_AlertDefn.AlertAddresses, Nothing, "SPIAlert Test message",
                                             ProfileRec.SenderAddress, ProfileRec.SenderName, ProfileRec.ReplyAddress, ProfileRec.SmtpAddress,
                                             ProfileRec.SmtpRegister1, ProfileRec.SmtpRegister2, ProfileRec.SmtpPort) Then
                            g_WPFThemes.DisplayAlert("Test message sent successfully. ")
                        Else
                            g_WPFThemes.DisplayAlert("Error sending test message. " & ErrMsg)
                        End If
                    End Using

                End If
            End Using


        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(TraceLvl)
        End Try
    End Sub
#End Region

End Class
End Namespace
