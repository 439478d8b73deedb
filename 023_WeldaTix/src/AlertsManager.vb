' Keeps the state behind an alerts view: the schedule/folder picker, the alert-type filters, the
' alert grid rows and the message, busy and watermark bindings, each raising PropertyChanged where
' a setter changes a value. RefreshGrid sends a filter-alerts command to the Status Service of
' each server chosen from ScheduleList and appends the returned alerts to AlertGridItems.
' PerformActions groups the chosen grid items by server, sends one retry command and then one
' resolve command per server, shows a summary, then clears the grid and calls RefreshGrid again.
' The constructor must run first, because it sets the shared MELRADEX object that tracing and the
' product-category checks read.
Imports System.Collections.ObjectModel
Imports SPIComServiceSetLib
Imports ZendaTec
Imports LandaRia
Imports ElvaVo
Imports GalbeTec
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media

Public Class AlertsManager
    Implements INotifyPropertyChanged

    Private Const ModuleName As String = "AlertsManager"
    ''' <summary>
    ''' Shared by every instance, so the theme passed to the most recently constructed manager is
    ''' the one all instances use for alerts and debug notices.
    ''' </summary>
    Friend Shared g_WPFThemes As WPFTheme
    Private m_ServiceSet As ComServiceSet
    Private m_SecurityUserGroups As String


    ''' <summary>
    ''' The same query object is sent with every filter, retry and resolve command, and its
    ''' MaxRecordsToReturn is the limit RefreshGrid checks for truncated results.
    ''' </summary>
    Public Property StatusAlertQuery As ZendaTec.StatusAlertQuery = New ZendaTec.StatusAlertQuery()

    Public Property InitalKey As String


    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Public Sub RaisePropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

#Region "Schedule/Folder Combobox"
    Public Property ScheduleList As ObservableCollection(Of ScheduleListItem) = New System.Collections.ObjectModel.ObservableCollection(Of ScheduleListItem)


    ''' <summary>
    ''' Collapsed when the list holds zero or one entry, since there is then nothing to choose. No
    ''' PropertyChanged is raised for it here, so it is evaluated whenever the binding reads it.
    ''' </summary>
    Public ReadOnly Property ScheduleListVisibility As Visibility
        Get
            If ScheduleList.Count <= 1 Then Return Visibility.Collapsed
            Return Visibility.Visible
        End Get
    End Property

    Public Property SelectedScheduleListItem As ScheduleListItem

    ''' <summary>
    ''' The severity filters show only for the three product categories tested here. Any other
    ''' category collapses them.
    ''' </summary>
    Public ReadOnly Property SeverityFiltersVisibility As Visibility
        Get
            If SPICommonSource.cSPI.ProductCategory = MELRADEXBase.ProductCategories.cOuromisAdvisor OrElse
            SPICommonSource.cSPI.ProductCategory = MELRADEXBase.ProductCategories.cSinag OrElse
            SPICommonSource.cSPI.ProductCategory = MELRADEXBase.ProductCategories.cOuromisAdvisorDirigo Then
                Return Visibility.Visible
            End If
            Return Visibility.Collapsed
        End Get
    End Property
#End Region
#Region "Alert Filter Types"
    ''' <summary>
    ''' One entry in the alert-type filter list. CompareTo orders entries by DisplayName, which lets
    ''' List.Sort arrange them alphabetically.
    ''' </summary>
    Public Class AlertFilterType
        Implements IComparable(Of AlertFilterType)
        Public Property DisplayName As String
        Public Property IsChecked As Boolean
        Public Property ID As MFTEnums.AlertFilter_FilterTypes


        Public Function CompareTo(other As AlertFilterType) As Integer Implements IComparable(Of AlertFilterType).CompareTo
            ' Sort by display name
            Return Me.DisplayName.CompareTo(other.DisplayName)
        End Function
    End Class

    Private _AlertFilterTypes As List(Of AlertFilterType)
    ''' <summary>
    ''' Built once, on the first read, and then cached, so the product category is checked only at
    ''' that moment. The ten common types start checked. The eight types added for the two advisor
    ''' categories keep the default IsChecked of False. The whole list is then sorted by display
    ''' name, so the order of the Add calls does not decide the display order.
    ''' </summary>
    Public ReadOnly Property AlertFilterTypes As System.Collections.Generic.List(Of AlertFilterType)
        Get
            If _AlertFilterTypes Is Nothing Then
                _AlertFilterTypes = New List(Of AlertFilterType)
                Dim aft As AlertFilterType
                aft = New AlertFilterType With {.DisplayName = "Job Failure", .ID = MFTEnums.AlertFilter_FilterTypes.cJobFailure, .IsChecked = True}
                _AlertFilterTypes.Add(aft)
                aft = New AlertFilterType With {.DisplayName = "Offline", .ID = MFTEnums.AlertFilter_FilterTypes.cOffline, .IsChecked = True}
                _AlertFilterTypes.Add(aft)
                aft = New AlertFilterType With {.DisplayName = "Schedule Missed", .ID = MFTEnums.AlertFilter_FilterTypes.cMissedSchedule, .IsChecked = True}
                _AlertFilterTypes.Add(aft)
                aft = New AlertFilterType With {.DisplayName = "File changed in multiple locations", .ID = MFTEnums.AlertFilter_FilterTypes.cFileChangeCollision, .IsChecked = True}
                _AlertFilterTypes.Add(aft)
                aft = New AlertFilterType With {.DisplayName = "Unlicensed", .ID = MFTEnums.AlertFilter_FilterTypes.cUnlicensed, .IsChecked = True}
                _AlertFilterTypes.Add(aft)
                aft = New AlertFilterType With {.DisplayName = "Machine Identification", .ID = MFTEnums.AlertFilter_FilterTypes.cMachineIdMismatch, .IsChecked = True}
                _AlertFilterTypes.Add(aft)
                aft = New AlertFilterType With {.DisplayName = "Login Failure", .ID = MFTEnums.AlertFilter_FilterTypes.cLoginFailure, .IsChecked = True}
                _AlertFilterTypes.Add(aft)
                aft = New AlertFilterType With {.DisplayName = "Other Warnings", .ID = MFTEnums.AlertFilter_FilterTypes.cOtherWarnings, .IsChecked = True}
                _AlertFilterTypes.Add(aft)
                aft = New AlertFilterType With {.DisplayName = "Other Exceptions", .ID = MFTEnums.AlertFilter_FilterTypes.cOtherExceptions, .IsChecked = True}
                _AlertFilterTypes.Add(aft)
                aft = New AlertFilterType With {.DisplayName = "Schedule Completions", .ID = MFTEnums.AlertFilter_FilterTypes.cScheduleCompletions, .IsChecked = True}
                _AlertFilterTypes.Add(aft)


                If SPICommonSource.cSPI.ProductCategory = MELRADEXBase.ProductCategories.cOuromisAdvisor OrElse
                    SPICommonSource.cSPI.ProductCategory = MELRADEXBase.ProductCategories.cOuromisAdvisorDirigo Then
                    aft = New AlertFilterType With {.DisplayName = "Ad hoc Restore or Copy", .ID = MFTEnums.AlertFilter_FilterTypes.cAdHocCopyRestore}
                    _AlertFilterTypes.Add(aft)

                    aft = New AlertFilterType With {.DisplayName = "Rule Set Changed", .ID = MFTEnums.AlertFilter_FilterTypes.cRuleSetChanged}
                    _AlertFilterTypes.Add(aft)

                    aft = New AlertFilterType With {.DisplayName = "Rule Set Deleted", .ID = MFTEnums.AlertFilter_FilterTypes.cRuleSetDeleted}
                    _AlertFilterTypes.Add(aft)

                    aft = New AlertFilterType With {.DisplayName = "Rule Set Disabled", .ID = MFTEnums.AlertFilter_FilterTypes.cRuleSetDisabled}
                    _AlertFilterTypes.Add(aft)

                    aft = New AlertFilterType With {.DisplayName = "Rule Set Enabled", .ID = MFTEnums.AlertFilter_FilterTypes.cRuleSetEnabled}
                    _AlertFilterTypes.Add(aft)

                    aft = New AlertFilterType With {.DisplayName = "Root Path Disabled", .ID = MFTEnums.AlertFilter_FilterTypes.cRootPathDisabled}
                    _AlertFilterTypes.Add(aft)

                    aft = New AlertFilterType With {.DisplayName = "Root Path Enabled", .ID = MFTEnums.AlertFilter_FilterTypes.cRootPathEnabled}
                    _AlertFilterTypes.Add(aft)

                    aft = New AlertFilterType With {.DisplayName = "Root Path Schedule Started", .ID = MFTEnums.AlertFilter_FilterTypes.cRootPathScheduleStarted}
                    _AlertFilterTypes.Add(aft)
                End If
                _AlertFilterTypes.Sort()
            End If
            Return _AlertFilterTypes
        End Get
    End Property

#End Region

#Region "Grid Item and Message Bar"
    Public Property AlertGridItems As ObservableCollection(Of AlertGridItem) = New System.Collections.ObjectModel.ObservableCollection(Of AlertGridItem)

    Private _AlertErrorMessage As String = ""
    ''' <summary>
    ''' The setter raises change events only when the value really changes. Because callers build
    ''' the message with +=, every append goes through this setter, and both the text and its
    ''' visibility are notified each time.
    ''' </summary>
    Public Property AlertErrorMessage As String
        Get
            Return _AlertErrorMessage
        End Get
        Set
            If Value <> _AlertErrorMessage Then
                _AlertErrorMessage = Value
                RaisePropertyChanged("AlertErrorMessage")
                RaisePropertyChanged("AlertErrorMessageVisibility")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Visible only when the message is non-empty. An empty or Nothing message gives Len = 0, which
    ''' collapses the bar.
    ''' </summary>
    Public ReadOnly Property AlertErrorMessageVisibility As Visibility
        Get
            If Len(_AlertErrorMessage) = 0 Then Return Visibility.Collapsed
            Return Visibility.Visible
        End Get
    End Property

    ''' <summary>
    ''' Starts Hidden rather than Collapsed, so the button keeps its layout space while it is
    ''' invisible.
    ''' </summary>
    Private _ActionsButtonVisibility As Visibility = Visibility.Hidden
    Public Property ActionsButtonVisibility As Visibility
        Get
            Return _ActionsButtonVisibility
        End Get
        Set
            If Value <> _ActionsButtonVisibility Then
                _ActionsButtonVisibility = Value
                RaisePropertyChanged("ActionsButtonVisibility")
            End If
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Logs and rethrows any failure. The Finally block closes the trace scope whether construction
    ''' succeeds or fails.
    ''' </summary>
    Public Sub New(ByVal clsMELRADEX As MELRADEXBase, ByVal clsServiceSet As ComServiceSet, ByVal SecurityUserGroups As String, ByVal Watermark As ImageSource, ByVal clsWPFTheme As WPFTheme)
        Dim MELRADEXTraceLevel As Integer
        Try
            ' The shared MELRADEX object is set first, because tracing and the
            ' product-category checks in other members read it.
            SPICommonSource.cSPI = clsMELRADEX
            ' The trace level returned here must be handed back to MELRADEXExit in the Finally
            ' block, so the enter and exit calls stay paired.
            MELRADEXTraceLevel = SPICommonSource.cSPI.MELRADEXEnter("AlertsManager.New", MELRADEXBase.EnterExitTraceLevels.j2Minimum)
            SPICommonSource.cSPI.TraceDLLVersion()

            m_ServiceSet = clsServiceSet
            m_SecurityUserGroups = SecurityUserGroups
            g_WPFThemes = clsWPFTheme
            Me.Watermark = Watermark
        Catch ex As Exception
            SPICommonSource.SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            SPICommonSource.cSPI.MELRADEXExit(MELRADEXTraceLevel)
        End Try
    End Sub

#Region "Watermark Overlay Visibility"
    Public Property Watermark As ImageSource
#End Region
#Region "Busy Overlay Visibilites and Messages"
    Private _BusyProgressMessage As String = ""
    Public Property BusyProgressMessage As String
        Get
            Return _BusyProgressMessage
        End Get
        Set
            If Value <> _BusyProgressMessage Then
                _BusyProgressMessage = Value
                RaisePropertyChanged("BusyProgressMessage")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setting a non-empty task message shows the busy panel, and setting "" hides it.
    ''' DisplayBusyPanel is notified together with the message, because it is computed from this
    ''' field.
    ''' </summary>
    Private _BusyTaskMessage As String = ""
    Public Property BusyTaskMessage As String
        Get
            Return _BusyTaskMessage
        End Get
        Set
            If Value <> _BusyTaskMessage Then
                _BusyTaskMessage = Value
                RaisePropertyChanged("BusyTaskMessage")
                RaisePropertyChanged("DisplayBusyPanel")
            End If
        End Set
    End Property

    Public ReadOnly Property DisplayBusyPanel As Boolean
        Get
            Return (Len(_BusyTaskMessage) > 0)
        End Get
    End Property
#End Region


    ''' <summary>
    ''' Appends alerts to AlertGridItems without clearing the collection first, and adds to
    ''' AlertErrorMessage without resetting it. A caller that wants a fresh view must clear both
    ''' beforehand, as PerformActions clears the grid. Per-server failures are appended as message
    ''' lines and the loop moves on to the next server. Only an unexpected exception ends the whole
    ''' refresh. The Finally block always clears BusyTaskMessage, which also covers the early
    ''' Return.
    ''' </summary>
    Public Sub RefreshGrid()
        Dim MELRADEXTraceLevel As Integer
        Try
            MELRADEXTraceLevel = SPICommonSource.cSPI.MELRADEXEnter("AlertsManager.RefreshGrid", MELRADEXBase.EnterExitTraceLevels.j2Minimum)

            ' Writes the backing field directly and then raises the event, so the binding is
            ' notified even when the button was already Hidden.
            _ActionsButtonVisibility = Visibility.Hidden
            RaisePropertyChanged("ActionsButtonVisibility")

            Dim ItemsToQuery As List(Of ScheduleListItem)
            ' With entries in the list but nothing selected, nothing is queried. With an empty
            ' list, ItemsToQuery stays empty and the loop adds no rows.
            If ScheduleList.Count > 0 Then
                If SelectedScheduleListItem Is Nothing Then Return
                ' A selected item that carries a DBGUIDList stands for all servers. The query is
                ' then widened to every server-level entry (ScheduleId 0, no rule set, a non-empty
                ' DBGUID), taken in ServerName order. Otherwise only the selected entry is
                ' queried.
                If SelectedScheduleListItem.DBGUIDList IsNot Nothing Then
                    ItemsToQuery = (From s In ScheduleList Where s.ScheduleId = 0 AndAlso s.RuleSetId = Guid.Empty AndAlso s.DBGUID <> Guid.Empty Order By s.ServerName Select s).ToList()
                Else
                    ItemsToQuery = New List(Of ScheduleListItem) From {SelectedScheduleListItem}
                End If
            Else
                ItemsToQuery = New List(Of ScheduleListItem)
            End If
            For Each QueryTarget In ItemsToQuery
                Dim ServerName = QueryTarget.ServerName
                ' A server name may hold several lines. Only the first line is used to look up the
                ' service. For example, "SRV1" + NewLine + "SRV2" becomes "SRV1". A NewLine at
                ' index 0 is not trimmed, because the test is > 0.
                Dim iCrlf As Integer = ServerName.IndexOf(Environment.NewLine)
                If iCrlf > 0 Then ServerName = ServerName.Substring(0, iCrlf)
                Dim SelectedService As ComServiceItem = m_ServiceSet.FindServiceByComputerName(ServerName)
                ' StatusConnectToService is called so a connection can be made here.
                ' PerformActions only tests StatusConnected.
                If SelectedService Is Nothing OrElse
                Not SelectedService.StatusConnectToService(Nothing) Then
                    If Len(AlertErrorMessage) > 0 Then AlertErrorMessage += vbCrLf
                    AlertErrorMessage += String.Format("The connection to the Status Service on '{0}' is no longer active. ", ServerName)
                    Continue For
                End If
                ' The command carries the target's database, schedule and job key, the caller's
                ' security groups and the shared query filters.
                Dim CmdReq As New CommandRequest With {.CommandText = "",
            .CommandType = CommandRequest.CommandTypes.cGetFilterAlerts,
            .DBGuid = QueryTarget.DBGUID,
            .Flags = 0,
            .FolderId = 0,
            .JobId = SelectedScheduleListItem.RuleSetId,
            .PermissionsGranted = MELRADEXEnums.PermissionGrantedFlags.cpNone,
            .RelationId = 0,
            .RequesterGroups = m_SecurityUserGroups,
            .ScheduleId = QueryTarget.ScheduleId,
            .JobKey = QueryTarget.JobKey,
            .StatusAlertQuery = Me.StatusAlertQuery}
                SelectedService.StatusSendCommand(CmdReq)
                ' Errors from the service come back in ExData on the request object rather than as
                ' exceptions.
                If CmdReq.ExData IsNot Nothing Then
                    If Len(AlertErrorMessage) > 0 Then AlertErrorMessage += vbCrLf
                    AlertErrorMessage += String.Format("The attempt to query for alerts on '{0}' failed. ", ServerName) + vbCrLf + CmdReq.ExData.Message
                    Continue For
                End If
                If CmdReq.StatusAlerts Is Nothing OrElse CmdReq.StatusAlerts.Count = 0 Then
                    If Len(AlertErrorMessage) > 0 Then AlertErrorMessage += vbCrLf
                    AlertErrorMessage += String.Format("No alerts matched your search criteria on '{0}'. ", ServerName)
                    Continue For
                End If
                ' A count that reaches MaxRecordsToReturn is taken to mean the result was cut off
                ' at the limit. For example, with a limit of 1000, exactly 1000 returned alerts
                ' produce the note "Only the first 1,000 alerts…".
                If CmdReq.StatusAlerts.Count >= Me.StatusAlertQuery.MaxRecordsToReturn Then
                    AlertErrorMessage += String.Format("Only the first {0:n0} alerts were returned from {1}. ", CmdReq.StatusAlerts.Count, ServerName)
                End If

                'Add alerts sorted by date
                Dim ItemsToDisplay As New List(Of AlertGridItem)
                For Each i In CmdReq.StatusAlerts
                    Dim AddedItem As New AlertGridItem
                    With AddedItem
                        .AlertId = i.AlertId
                        .MFTAlertId = i.MFTAlertId
                        .AlertType = i.AlertType
                        .DBGUID = QueryTarget.DBGUID
                        .DisplayPath = i.DisplayPath
                        .EventCategory = i.EventCategory
                        .EventSeverity = i.EventSeverity
                        ' Event times are shown in local time, and the later sort by date uses
                        ' this converted value.
                        .EventTimeLocal = i.EventTime.ToLocalTime()
                        .FileName = i.FileName
                        .IsResolved = i.IsResolved
                        ' Keeps a copy of the received resolved state next to IsResolved.
                        .IsResolvedOriginal = i.IsResolved
                        .Message = i.Message
                        .RelationId = i.RelationId
                        .ResolvedByUser = i.ResolvedByUser
                        .RuleSetId = i.RuleSetId
                        .ScheduleId = i.ScheduleId
                        .ServerName = QueryTarget.ServerName
                        .ScheduleName = i.JobName
                        ' The schedule name is filled in from ScheduleList only for an alert that
                        ' is not tied to a rule set, has no job name, and was queried through a
                        ' schedule-level target. The match is on database and schedule id. If no
                        ' entry matches, FirstOrDefault leaves the name as Nothing.
                        If .RuleSetId = Guid.Empty Then
                            If Len(.ScheduleName) = 0 AndAlso QueryTarget.ScheduleId <> 0 Then
                                .ScheduleName = (From s In ScheduleList Where s.DBGUID = QueryTarget.DBGUID AndAlso s.ScheduleId = i.ScheduleId Select s.ScheduleName).FirstOrDefault()
                            End If
                        End If
                    End With
                    ItemsToDisplay.Add(AddedItem)
                Next
                ' Sorting happens within one server's batch (by time, then AlertId as a
                ' tie-break). Batches are appended server by server, so the grid as a whole is
                ' grouped by server rather than sorted globally.
                ItemsToDisplay = (From i In ItemsToDisplay Order By i.EventTimeLocal, i.AlertId Select i).ToList()
                For Each AddedItem In ItemsToDisplay
                    AlertGridItems.Add(AddedItem)
                Next
            Next
        Catch ex As Exception
            SPICommonSource.SPI_AssertErrAttach(ex, "", "")
            If Len(AlertErrorMessage) > 0 Then AlertErrorMessage += vbCrLf
            ' The exception text is appended to any per-server messages already collected, so
            ' those messages are not lost.
            AlertErrorMessage += "The attempt to query alerts failed. " & vbCrLf & MELRADEXException.MELRADEX_ExceptionMessage(ex)
        Finally
            BusyTaskMessage = ""
            SPICommonSource.cSPI.MELRADEXExit(MELRADEXTraceLevel)
        End Try
    End Sub


    ''' <summary>
    ''' Handles the Taskm Action button, the Admin panel resolve buttons and the Tasks Details 'View Folder' push through
    ''' Does a per-unique server split
    ''' </summary>
    ''' <param name="ItemsToRetry">Actioned through the Actions button context menu or the Retry button on the Task popup</param>
    ''' <param name="ItemsToSatisfy">Actioned through the Resolve/Unresolve buttons on the Admin Page or the Resolve button on the Task Details popup</param>
    Public Sub PerformActions(ByVal ItemsToRetry As List(Of AlertGridItem), ByVal ItemsToSatisfy As List(Of AlertGridItem))
        Dim MELRADEXTraceLevel As Integer
        Try
            MELRADEXTraceLevel = SPICommonSource.cSPI.MELRADEXEnter("AlertsManager.PerformActions", MELRADEXBase.EnterExitTraceLevels.j2Minimum)
            'Aggregate Retry Commands to Server. DO NOT CHANGE individual due to use in message
            Dim Req2 As New CommandRequest With {.CommandText = "",
           .CommandType = CommandRequest.CommandTypes.cRetryAlerts,
           .FolderId = 0,
           .JobId = Guid.Empty,
           .PermissionsGranted = MELRADEXEnums.PermissionGrantedFlags.cpNone,
           .RelationId = 0,
           .RequesterGroups = m_SecurityUserGroups,
           .StatusAlertQuery = Me.StatusAlertQuery}
            ' Distinct runs on the full multi-line names, so two items whose first lines match but
            ' whose other lines differ produce two passes for the same server. On the second pass
            ' the same items are collected and sent again.
            Dim ServerNames As List(Of String) = (From s In ItemsToRetry Select s.ServerName).Distinct.ToList()
            Dim TotalRetriesScheduled As Integer = 0
            Dim TotalItemsResolved As Integer = 0
            For Each ServerName In ServerNames
                Dim iCrlf As Integer = ServerName.IndexOf(Environment.NewLine)
                If iCrlf > 0 Then ServerName = ServerName.Substring(0, iCrlf)
                Dim SelectedService As ComServiceItem = m_ServiceSet.FindServiceByComputerName(ServerName)
                If SelectedService Is Nothing OrElse
                        Not SelectedService.StatusConnected Then
                    If Len(AlertErrorMessage) > 0 Then AlertErrorMessage += vbCrLf
                    AlertErrorMessage += String.Format("The connection to the Status Service on '{0}' is no longer active. ", ServerName)
                    Continue For
                End If


                Req2.CommandText = ""
                ' Integer.MaxValue marks that no item has been seen yet. The first matching item
                ' fixes ScheduleId and JobId. A later item with a different schedule or rule set
                ' resets both to 0 and Guid.Empty. For example, items with schedules 5, 5 give
                ' ScheduleId 5, while 5, 7 give 0.
                Req2.ScheduleId = Integer.MaxValue
                Dim itemsCount As Integer = 0 'count of items for server target
                For Each Item In ItemsToRetry
                    ' An item belongs to this server if any line of its own multi-line ServerName
                    ' equals the first-line name used for the lookup.
                    If Item.ServerName.Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries).Contains(ServerName) Then
                        If Len(Req2.CommandText) > 0 Then Req2.CommandText += ","
                        ' The MFT alert id is used when present. Otherwise the numeric AlertId is
                        ' sent.
                        If Item.MFTAlertId = Guid.Empty Then Req2.CommandText += Item.AlertId.ToString Else Req2.CommandText += Item.MFTAlertId.ToString
                        ' Each match overwrites DBGuid, so the request carries the database of the
                        ' last matching item.
                        Req2.DBGuid = Item.DBGUID
                        If Req2.ScheduleId = Integer.MaxValue Then
                            Req2.ScheduleId = Item.ScheduleId
                            Req2.JobId = Item.RuleSetId
                        ElseIf Item.ScheduleId <> Req2.ScheduleId OrElse Item.RuleSetId <> Req2.JobId Then
                            Req2.ScheduleId = 0 : Req2.JobId = Guid.Empty
                        End If
                        Item.RetryEvent = False
                        itemsCount += 1
                    End If
                Next
                If itemsCount = 0 Then Continue For 'No Retry items for Server target - resolve only or no items
                Req2.CommandType = CommandRequest.CommandTypes.cRetryAlerts
                SelectedService.StatusSendCommand(Req2)
                If Req2.ExData IsNot Nothing Then
                    If Len(AlertErrorMessage) > 0 Then AlertErrorMessage += vbCrLf
                    AlertErrorMessage += String.Format("The attempt to retry for alerts on '{0}' failed. ", ServerName) + vbCrLf + Req2.ExData.Message
                    Continue For
                End If
                ' A non-empty CommandText after the call is read as a message from the service. It
                ' is shown to the user, and FolderId is taken as the count the service processed.
                ' An empty reply means every item sent was accepted. In both cases retried items
                ' are also counted as resolved.
                If Len(Req2.CommandText) > 0 Then
                    If Len(AlertErrorMessage) > 0 Then AlertErrorMessage += vbCrLf
                    AlertErrorMessage += Req2.CommandText
                    TotalRetriesScheduled += Req2.FolderId
                    TotalItemsResolved += Req2.FolderId
                Else
                    TotalRetriesScheduled += itemsCount
                    TotalItemsResolved += itemsCount
                    ' Progress is updated only in the all-accepted branch, and it shows running
                    ' totals across the servers done so far.
                    BusyProgressMessage = String.Format("{0:n0} retries scheduled, {1:n0} items resolved. ", TotalRetriesScheduled, TotalItemsResolved)
                End If

            Next

            'Aggregate Resolve Commands to Server - done twice as may be different processes
            ServerNames = (From s In ItemsToSatisfy Select s.ServerName).Distinct.ToList()
            For Each ServerName In ServerNames
                Dim iCrlf As Integer = ServerName.IndexOf(Environment.NewLine)
                If iCrlf > 0 Then ServerName = ServerName.Substring(0, iCrlf)
                Dim SelectedService As ComServiceItem = m_ServiceSet.FindServiceByComputerName(ServerName)
                If SelectedService Is Nothing OrElse
                        Not SelectedService.StatusConnected Then
                    If Len(AlertErrorMessage) > 0 Then AlertErrorMessage += vbCrLf
                    AlertErrorMessage += String.Format("The connection to the Status Service on '{0}' is no longer active. ", ServerName)
                    Continue For
                End If

                Req2.CommandText = ""
                Req2.ScheduleId = Integer.MaxValue
                Dim itemsCount As Integer = 0 'count of items for server target
                For Each Item In ItemsToSatisfy
                    ' Items also in ItemsToRetry (by List.Contains) are skipped, since the retry
                    ' pass already counted them as resolved.
                    If Not ItemsToRetry.Contains(Item) Then
                        If Item.ServerName.Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries).Contains(ServerName) Then
                            If Len(Req2.CommandText) > 0 Then Req2.CommandText += ","
                            If Item.MFTAlertId = Guid.Empty Then Req2.CommandText += Item.AlertId.ToString Else Req2.CommandText += Item.MFTAlertId.ToString
                            Req2.DBGuid = Item.DBGUID
                            If Req2.ScheduleId = Integer.MaxValue Then
                                Req2.ScheduleId = Item.ScheduleId
                                Req2.JobId = Item.RuleSetId

                            ElseIf Item.ScheduleId <> Req2.ScheduleId OrElse
                                    Item.RuleSetId <> Req2.JobId Then
                                Req2.ScheduleId = 0 : Req2.JobId = Guid.Empty
                            End If
                            itemsCount += 1

                        End If
                    End If
                Next
                ' Servers with no resolve-only items are skipped, and no command is sent to them.
                If itemsCount = 0 Then Continue For
                Req2.CommandType = CommandRequest.CommandTypes.cSatisfyAlerts
                SelectedService.StatusSendCommand(Req2)
                If Req2.ExData IsNot Nothing Then
                    If Len(AlertErrorMessage) > 0 Then AlertErrorMessage += vbCrLf
                    AlertErrorMessage += String.Format("The attempt to resolve for alerts on '{0}' failed. ", ServerName) + vbCrLf + Req2.ExData.Message
                    Continue For
                End If
                ' Same reply handling as the retry pass, except that only the resolved total grows
                ' here.
                If Len(Req2.CommandText) > 0 Then
                    If Len(AlertErrorMessage) > 0 Then AlertErrorMessage += vbCrLf
                    AlertErrorMessage += Req2.CommandText
                    TotalItemsResolved += Req2.FolderId
                Else
                    TotalItemsResolved += itemsCount
                    BusyProgressMessage = String.Format("{0:n0} retries scheduled, {1:n0} items resolved. ", TotalRetriesScheduled, TotalItemsResolved)
                End If
            Next
            ' With no messages collected, the user sees the two totals. Otherwise the collected
            ' messages are shown under the same "Processing Complete" heading, and the totals are
            ' left out.
            If Len(AlertErrorMessage) = 0 Then
                AlertErrorMessage = "Processing Complete " & vbCrLf & String.Format("{0:n0} retries scheduled, {1:n0} items resolved. ", TotalRetriesScheduled, TotalItemsResolved)
            Else
                AlertErrorMessage = "Processing Complete " & vbCrLf & AlertErrorMessage
            End If
            ' Without a theme no dialog appears, and the result stays only in the message bar.
            If g_WPFThemes IsNot Nothing Then
                g_WPFThemes.DisplayAlert(AlertErrorMessage, Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            End If
            ' The grid is cleared here because RefreshGrid only appends rows.
            AlertGridItems.Clear()
            RefreshGrid()
            BusyTaskMessage = ""
        Catch ex As Exception
            ' Without a theme the error is logged and replaces the message-bar text. With a theme
            ' it goes to the theme's debug notice instead.
            If g_WPFThemes Is Nothing Then
                SPICommonSource.SPI_AssertErrAttach(ex, "", "")
                AlertErrorMessage = MELRADEXException.MELRADEX_ExceptionMessage(ex)
            Else
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            End If
        Finally
            SPICommonSource.cSPI.MELRADEXExit(MELRADEXTraceLevel)
        End Try
    End Sub

End Class
