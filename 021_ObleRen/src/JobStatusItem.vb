' Holds the live status of one job, schedule or group as a bindable item. Each setter stores a
' value only when it differs from the current one, then raises PropertyChanged for itself and for
' the derived display properties that read it, and every raise also marks HasChanges. Items form a
' tree through ParentNode and Children. For items whose IsMFT is False, eighteen counter setters
' push the difference from the value they last pushed into the parent's matching counter, and the
' parent's own setter passes it on, so totals roll up the whole chain. UpdateParentCounts adds or
' removes a child's full counters in one step and resets those last-pushed values. Text,
' visibility and sort values are computed on each read, while the icon strings and the entity key
' are cached on first read.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows
Imports LandaRia.MELRADEXBase
Imports ElvaVo.MELRADEXEnums
Imports SPICommonSource.cSPI

''' <summary>
''' Marked for runtime serialization, which covers every instance field, including ParentNode,
''' Children, SchedulerList and the cached icon and key strings.
''' </summary>
<Serializable()>
Public Class JobStatusItem
    Implements INotifyPropertyChanged, IComparable(Of JobStatusItem)


    Private Shared ModuleName As String = "JobStatusItem"
    ''' <summary>
    ''' Raised synchronously by OnPropertyChanged on whatever thread ran the setter. This includes
    ''' the changes a child's counter setter makes to its parent.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Every setter calls this after it stores a changed value. It also sets HasChanges, so raising
    ''' a notification for a derived property alone still counts as a change. Nothing in this class
    ''' sets HasChanges back to False.
    ''' </summary>
    Public Sub OnPropertyChanged(name As String)
        ' When a datum is changed call this method.
        HasChanges = True
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub ' OnPropertyChanged

    ''' <summary>
    ''' Only code in the same assembly can create items. Fields start at their declared defaults:
    ''' the start, completion and next-run dates at DBDateZero, most strings empty, and the cache
    ''' strings Nothing.
    ''' </summary>
    Friend Sub New()
    End Sub

    ''' <summary>
    ''' OnPropertyChanged sets this to True on any raise. It is a plain auto property, so assigning
    ''' it directly raises no event.
    ''' </summary>
    Public Property HasChanges As Boolean

    ''' <summary>
    ''' ProductId and the identifier properties just below are auto properties. Assigning them
    ''' raises no PropertyChanged, so anything bound to them, or to values derived from them,
    ''' refreshes only when another setter raises the related name.
    ''' </summary>
    Public Property ProductId As LandaRia.MELRADEXBase.ProductIds

    Public Property ComServiceId As Guid
    ''' <summary>
    ''' DBGuid, ScheduleId and RuleSetId are the inputs to EntKey. EntKey is built once, on its
    ''' first read, so these must hold their final values before EntKey or ToString is read.
    ''' </summary>
    Public Property DBGuid As Guid

    Private _JobId As Guid
    Public Property JobId As Guid
        Set(Value As Guid)
            If Not (Value = _JobId) Then
                _JobId = Value
                OnPropertyChanged("JobId")
            End If
        End Set
        Get
            Return _JobId
        End Get
    End Property
    ''' <summary>
    ''' Picks one display name in priority order. While busy it returns ServerName in upper case.
    ''' Otherwise it uses PreferredSchedulerName in upper case, or the only key of SchedulerList as
    ''' stored, or ServerName in lower case when the list is empty. Failing all of those, it returns
    ''' every key, sorted and joined by line breaks. Example: not busy, no preferred name and list
    ''' {East, west} gives East and west on two lines. The case of the result shows which rule chose
    ''' it.
    ''' </summary>
    Public ReadOnly Property SchedulerName As String
        Get
            Dim schedName As String = ""
            If IsBusy Then
                ' ServerName is never Nothing, because its field starts empty and its setter
                ' refuses empty values, so the case conversions here cannot throw.
                schedName = ServerName.ToUpperInvariant()
            ElseIf Len(PreferredSchedulerName) > 0 Then
                schedName = PreferredSchedulerName.ToUpperInvariant()
            ElseIf SchedulerList.Count = 1 Then
                ' A single entry is returned in the case it was stored with, unlike the upper- and
                ' lower-case branches around it.
                schedName = SchedulerList.Keys(0)
            ElseIf SchedulerList.Count = 0 Then
                schedName = ServerName.ToLowerInvariant
            Else
                ' Re-sorts the keys with LINQ's default string ordering instead of relying on the
                ' dictionary's ordinal ignore-case order. The joined list therefore follows
                ' culture-aware order.
                Dim ary As List(Of String) = (From s As String In SchedulerList.Keys Order By s).ToList
                schedName = String.Join(Environment.NewLine, ary)
            End If
            Return schedName
        End Get
    End Property


    ''' <summary>
    ''' Keys in the dictionary's own ordinal ignore-case order, joined by a comma and a space. An
    ''' empty list gives an empty string.
    ''' </summary>
    Public ReadOnly Property SchedulerNameList As String
        Get
            Return String.Join(", ", SchedulerList.Keys.ToArray())
        End Get
    End Property

    ''' <summary>
    ''' Maps scheduler names to Guids with case-insensitive keys, so names that differ only in case
    ''' share one entry. The reference is read-only but the contents can change. SortedDictionary
    ''' raises no change events, so callers must call SchedulerListChanged after editing it.
    ''' </summary>
    Public ReadOnly Property SchedulerList As New SortedDictionary(Of String, Guid)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Raises the three names that read SchedulerList. This is the only notification path after an
    ''' add, remove or clear on the dictionary.
    ''' </summary>
    Friend Sub SchedulerListChanged()
        OnPropertyChanged("SchedulerName")
        OnPropertyChanged("SchedulerList")
        OnPropertyChanged("SchedulerNameList")
    End Sub
    Private _ServerName As String = ""  'this is the last/current server -GetStatListA  not always the preferred server for a job or MFT
    ''' <summary>
    ''' Len of Nothing is 0, so both Nothing and empty strings are ignored. Once a server is known
    ''' it can be replaced but not cleared. The setter raises only SchedulerName, which shows this
    ''' value while busy or when SchedulerList is empty.
    ''' </summary>
    Public Property ServerName As String
        Set(Value As String)

            If Not Value = _ServerName AndAlso Len(Value) > 0 Then
                _ServerName = Value


                OnPropertyChanged("SchedulerName")
            End If

        End Set
        Get
            Return _ServerName
        End Get
    End Property
    ''' <summary>
    ''' Second choice in SchedulerName, after the busy case. As an auto property it does not refresh
    ''' SchedulerName when changed.
    ''' </summary>
    Public Property PreferredSchedulerName As String

    ''' <summary>
    ''' A non-empty RuleSetId affects three things: it puts the item in the low bands of
    ''' JobIconSort, it is passed as a flag to StatusIconInfo, and it becomes the whole of the job
    ''' or group key. It raises no change event, and EntKey keeps whatever key was built on its
    ''' first read.
    ''' </summary>
    Public Property RuleSetId As Guid
    Public Property ScheduleId As Integer
    Public Property JobKey As Guid
    Public Property RelationId As Integer   'obviously this could be different for different jobs in a group

    Private _ErrorMessage As String = ""
    ''' <summary>
    ''' Like the other string setters here, the test uses VB string equality, under which Nothing
    ''' and an empty string compare equal. Changing one to the other therefore stores nothing and
    ''' raises nothing.
    ''' </summary>
    Public Property ErrorMessage As String
        Set(Value As String)
            If Not Value = _ErrorMessage Then
                _ErrorMessage = Value
                OnPropertyChanged("ErrorMessage")
            End If
        End Set
        Get
            Return _ErrorMessage
        End Get
    End Property

    Private _ScheduleName As String = ""
    ''' <summary>
    ''' Also raises JobPackageLine, whose first line is this name. The value also feeds
    ''' GroupFullName, CompareTo and the ItemsAdded log message.
    ''' </summary>
    Public Property ScheduleName As String
        Set(Value As String)

            If Not Value = _ScheduleName Then
                _ScheduleName = Value

                OnPropertyChanged("ScheduleName")
                OnPropertyChanged("JobPackageLine")
            End If
        End Set
        Get
            Return _ScheduleName
        End Get
    End Property

    Private _JobType As SyncObjectTypes
    ''' <summary>
    ''' Raises the names that branch on the type: JobTypeName, ScheduleInfoVisibility and
    ''' JobIconSort. The icon caches are not cleared here, only when JobStatus changes, so a cached
    ''' icon string keeps the type it was built from until the next status change.
    ''' </summary>
    Public Property JobType As ElvaVo.MELRADEXEnums.SyncObjectTypes
        Set(Value As ElvaVo.MELRADEXEnums.SyncObjectTypes)

            If Not Value = _JobType Then
                _JobType = Value
                OnPropertyChanged("JobType")
                OnPropertyChanged("JobTypeName")
                OnPropertyChanged("ScheduleInfoVisibility")
                OnPropertyChanged("JobIconSort")
            End If
        End Set
        Get
            Return _JobType
        End Get
    End Property
    ''' <summary>
    ''' A schedule reads Schedule, and any type other than schedule or plain job reads Job. A plain
    ''' job is split further: IsMFT wins and gives Job, otherwise IsSyncEndpoint gives Endpoint
    ''' Monitor, and any other job reads Real-Time Monitor.
    ''' </summary>
    Public ReadOnly Property JobTypeName As String
        Get
            Select Case JobType
                Case SyncObjectTypes.enuSchedule
                    Return "Schedule"

                Case SyncObjectTypes.enuJob
                    If IsMFT Then
                        Return "Job"
                    ElseIf IsSyncEndpoint Then
                        Return "Endpoint Monitor"
                    Else
                        Return "Real-Time Monitor"
                    End If
                Case Else
                    Return "Job"
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Starts at the zero value of JobObjectStatus. JobStatusPrior uses the same zero to mean that
    ''' no status has been captured yet.
    ''' </summary>
    Private _JobStatus As JobObjectStatus = CType(0, JobObjectStatus)

    ''' <summary>
    ''' Returns two lines: ScheduleName, a line break, then RelationName when it adds something. The
    ''' relation is shown when it is non-empty and either differs from the schedule name or the item
    ''' has more than one step. Schedules with several steps also get a step counter. Example:
    ''' schedule Nightly, relation Copy, StepNum 2 and NumSteps 3 give Nightly, then Copy (Job 2 of
    ''' 3). In every other case the second line is a single space, which keeps the text at two
    ''' lines.
    ''' </summary>
    Public ReadOnly Property JobPackageLine As String
        Get
            If Len(RelationName) > 0 Then
                If Not RelationName = ScheduleName OrElse NumSteps > 1 Then
                    If NumSteps > 1 AndAlso JobType = SyncObjectTypes.enuSchedule Then
                        Return ScheduleName & vbCrLf & RelationName & String.Format(" (Job {0} of {1})", StepNum, NumSteps)
                    Else
                        Return ScheduleName & vbCrLf & RelationName
                    End If
                End If
            End If
            Return ScheduleName & vbCrLf & " "
        End Get
    End Property
    ''' <summary>
    ''' Returns the visibility as the text Collapsed or Visible, not as a Visibility value as
    ''' DetailsBusyVisibility does. Sync endpoints hide their details.
    ''' </summary>
    Public ReadOnly Property DetailsVisibility As String
        Get
            If IsSyncEndpoint Then
                Return "Collapsed"
            Else
                Return "Visible"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Visible only for schedules and groups that are not sync endpoints. Every other job type, and
    ''' any sync endpoint, collapses the schedule information.
    ''' </summary>
    Public ReadOnly Property ScheduleInfoVisibility As String
        Get
            If IsSyncEndpoint OrElse (Not JobType = SyncObjectTypes.enuSchedule AndAlso Not JobType = SyncObjectTypes.enuGroup) Then
                Return "Collapsed"
            Else
                Return "Visible"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Sort weight used first by CompareTo; lower values sort first. With a RuleSetId, a schedule
    ''' gets 15 and anything else 10. Without one, a job gets 20, a schedule 30, a group 40 and any
    ''' other type 50. Example: a rule-set schedule at 15 sorts ahead of a plain schedule at 30.
    ''' JobStatus is not read here, but JobStatus changes raise this name too.
    ''' </summary>
    Public ReadOnly Property JobIconSort As Short
        Get
            Dim intID As Short = 0

            If Not RuleSetId = Guid.Empty Then
                If JobType = SyncObjectTypes.enuSchedule Then
                    intID += 15
                Else
                    intID += 10
                End If
            ElseIf JobType = SyncObjectTypes.enuJob Then 'sync endpoint monitor
                intID += 20
            ElseIf JobType = SyncObjectTypes.enuSchedule Then
                intID += 30
            ElseIf JobType = SyncObjectTypes.enuGroup Then
                intID += 40
            Else 'stopped job
                intID += 50
            End If

            Return intID
        End Get
    End Property

    Public Property RuleSetSeq As Short

    ''' <summary>
    ''' On a real change this setter does three things. It captures the status into JobStatusPrior
    ''' while that still holds zero. It drops both cached icon strings so the next read asks
    ''' StatusIconInfo again. It raises every name derived from the status, including IsBusy and
    ''' SchedulerName, because a busy item shows ServerName.
    ''' </summary>
    Public Property JobStatus As JobObjectStatus
        Set(Value As JobObjectStatus)

            If Not Value = _JobStatus Then
                _JobStatus = Value
                ' JobStatusPrior is filled only while it is zero, so it keeps the first non-zero
                ' status this item received, and later changes leave it alone.
                If Me.JobStatusPrior = 0 Then Me.JobStatusPrior = _JobStatus
                ' Clearing the caches before the notifications below lets bound readers rebuild
                ' the icon strings for the new status. Without it they would keep returning the
                ' old ones.
                _StatusIconName = Nothing
                _JobIconType = Nothing
                OnPropertyChanged("JobStatus")
                OnPropertyChanged("Duration")
                OnPropertyChanged("DisplayBusyTooltip")
                OnPropertyChanged("JobIconType")
                OnPropertyChanged("StatusIconName")
                OnPropertyChanged("JobStatusDisplay")
                OnPropertyChanged("JobIconSort")
                OnPropertyChanged("IsBusy")
                OnPropertyChanged("SchedulerName")
                OnPropertyChanged("DetailsBusyVisibility")
                OnPropertyChanged("DetailsStoppedVisibility")
            End If
        End Set
        Get
            Return _JobStatus
        End Get
    End Property
    ''' <summary>
    ''' Public and settable, so outside code can set it back to zero to let the next JobStatus
    ''' change be captured again.
    ''' </summary>
    Public Property JobStatusPrior As JobObjectStatus = CType(0, JobObjectStatus)
    ''' <summary>
    ''' DBDateZero marks the absence of a start time; JobStartTimeLocal and Duration both test for
    ''' it.
    ''' </summary>
    Private _JobStartTime As Date = DBDateZero
    ''' <summary>
    ''' The stored time is treated as UTC: Duration subtracts it from Date.UtcNow, and
    ''' JobStartTimeLocal converts it with ToLocalTime. A change raises Duration and
    ''' StartAndStopTimes as well.
    ''' </summary>
    Public Property JobStartTime As Date
        Set(Value As Date)

            If Not Value = _JobStartTime Then
                _JobStartTime = Value

                OnPropertyChanged("JobStartTime")
                OnPropertyChanged("JobStartTimeLocal")
                OnPropertyChanged("Duration")
                OnPropertyChanged("StartAndStopTimes")
            End If
        End Set
        Get
            Return _JobStartTime
        End Get
    End Property
    ''' <summary>
    ''' Starts at the default Date, not DBDateZero. A change raises StartAndStopTimes, although that
    ''' text does not read this field.
    ''' </summary>
    Private _RootsStartTime As Date
    Public Property RootsStartTime As Date
        Set(Value As Date)
            If Not Value = _RootsStartTime Then
                _RootsStartTime = Value
                OnPropertyChanged("RootsStartTime")
                OnPropertyChanged("StartAndStopTimes")
            End If
        End Set
        Get
            Return _RootsStartTime
        End Get
    End Property


    ''' <summary>
    ''' Passes DBDateZero through unchanged so the marker stays recognisable. Any other value goes
    ''' through ToLocalTime, which treats a Date of unspecified kind as UTC.
    ''' </summary>
    Public ReadOnly Property JobStartTimeLocal As Date
        Get
            If _JobStartTime = DBDateZero Then
                Return _JobStartTime
            Else
                Return _JobStartTime.ToLocalTime
            End If

        End Get
    End Property

    Private _JobCompletedTime As Date = DBDateZero
    ''' <summary>
    ''' Feeds the Job Disabled line of StartAndStopTimes and the finished branch of Duration, and
    ''' raises both along with its local form.
    ''' </summary>
    Public Property JobCompletedTime As Date
        Set(Value As Date)

            If Not Value = _JobCompletedTime Then
                _JobCompletedTime = Value

                OnPropertyChanged("JobCompletedTime")
                OnPropertyChanged("JobCompletedTimeLocal")
                OnPropertyChanged("Duration")
                OnPropertyChanged("StartAndStopTimes")
            End If
        End Set
        Get
            Return _JobCompletedTime
        End Get
    End Property
    Public ReadOnly Property JobCompletedTimeLocal As Date
        Get
            If _JobCompletedTime = DBDateZero Then
                Return _JobCompletedTime
            Else
                Return _JobCompletedTime.ToLocalTime
            End If
        End Get
    End Property


    Private _NextExecution As Date = DBDateZero
    ''' <summary>
    ''' Raises NextExecutionLocal alongside itself, since that property reads this same field.
    ''' </summary>
    Public Property NextExecution As Date

        Set(Value As Date)

            If Not Value = _NextExecution Then
                _NextExecution = Value
                OnPropertyChanged("NextExecution")
                OnPropertyChanged("NextExecutionLocal")
            End If
        End Set
        Get
            Return _NextExecution
        End Get
    End Property
    Public ReadOnly Property NextExecutionLocal As Date

        Get
            Return _NextExecution
        End Get
    End Property

    Private _NumJrnlEvents As Long
    ''' <summary>
    ''' The journal counters belong to this item only. Unlike the rolled-up counters further down,
    ''' they are not pushed to ParentNode. Each change also raises JournalEventsTotal.
    ''' </summary>
    Public Property NumJrnlEvents As Long
        Set(Value As Long)
            If Not (Value = _NumJrnlEvents) Then
                _NumJrnlEvents = Value
                OnPropertyChanged("NumJrnlEvents")
                OnPropertyChanged("JournalEventsTotal")
            End If
        End Set
        Get
            Return _NumJrnlEvents
        End Get
    End Property
    Private _NumJrnlSkipped As Long
    Public Property NumJrnlSkipped As Long
        Set(Value As Long)
            If Not (Value = _NumJrnlSkipped) Then
                _NumJrnlSkipped = Value
                OnPropertyChanged("NumJrnlSkipped")
                OnPropertyChanged("JournalEventsTotal")
            End If
        End Set
        Get
            Return _NumJrnlSkipped
        End Get
    End Property

    ''' <summary>
    ''' Recomputed on every read. Example: NumJrnlEvents 120 and NumJrnlSkipped 30 read 150.
    ''' </summary>
    Public ReadOnly Property JournalEventsTotal As Long
        Get
            Return NumJrnlEvents + NumJrnlSkipped
        End Get
    End Property
    Private _QueuedFolderItems As Long
    ''' <summary>
    ''' QueuedFolderItems and QueuedJrnlEvents are queue depths for this item alone. They are
    ''' neither pushed to ParentNode nor part of UpdateParentCounts.
    ''' </summary>
    Public Property QueuedFolderItems As Long
        Set(Value As Long)
            If Not (Value = _QueuedFolderItems) Then
                _QueuedFolderItems = Value
                OnPropertyChanged("QueuedFolderItems")
            End If
        End Set
        Get
            Return _QueuedFolderItems
        End Get
    End Property
    Private _QueuedJrnlEvents As Long
    Public Property QueuedJrnlEvents As Long
        Set(Value As Long)
            If Not (Value = _QueuedJrnlEvents) Then
                _QueuedJrnlEvents = Value
                OnPropertyChanged("QueuedJrnlEvents")
            End If
        End Set
        Get
            Return _QueuedJrnlEvents
        End Get
    End Property

    ''' <summary>
    ''' Each rolled-up counter pairs its value with a Prior field holding the value last pushed into
    ''' ParentNode. The setter adds the difference between the two to the parent.
    ''' </summary>
    Private _NumActiveTasks As Integer
    Private PriorNumActiveTasks As Integer
    ''' <summary>
    ''' For a non-MFT item with a parent, a change adds the difference from the last pushed value to
    ''' the parent's counter, then records the new value as pushed. Example: pushed 2, new value 5,
    ''' so the parent gains 3; setting 1 later takes 4 back off. The parent's own setter repeats
    ''' this for its parent, so one change reaches every ancestor. With no parent, or for MFT items,
    ''' the Prior field stays as it was.
    ''' </summary>
    Public Property NumActiveTasks As Integer
        Set(Value As Integer)
            If Not Value = _NumActiveTasks Then
                _NumActiveTasks = Value
                ' IsMFT and ParentNode have to be in place before counters change, because neither
                ' of their setters raises anything or replays earlier values.
                If Not IsMFT Then
                    If ParentNode IsNot Nothing Then
                        ParentNode.NumActiveTasks += _NumActiveTasks - PriorNumActiveTasks
                        PriorNumActiveTasks = _NumActiveTasks
                    End If
                End If
                OnPropertyChanged("NumActiveTasks")
            End If
        End Set
        Get
            Return _NumActiveTasks
        End Get
    End Property
    Private _NumQueuedTasks As Integer
    Private PriorNumQueuedTasks As Integer
    ''' <summary>
    ''' Rolled up the same way as NumActiveTasks. The parent's value is shifted by each difference,
    ''' never overwritten, so it also keeps whatever was set on the parent directly.
    ''' </summary>
    Public Property NumQueuedTasks As Integer

        Set(Value As Integer)
            If Not Value = _NumQueuedTasks Then
                _NumQueuedTasks = Value
                If Not IsMFT Then
                    If ParentNode IsNot Nothing Then
                        ParentNode.NumQueuedTasks += _NumQueuedTasks - PriorNumQueuedTasks
                        PriorNumQueuedTasks = _NumQueuedTasks
                    End If
                End If
                OnPropertyChanged("NumQueuedTasks")
            End If
        End Set
        Get
            Return _NumQueuedTasks
        End Get
    End Property

    ''' <summary>
    ''' While busy with a real start time, the result is the time from start to UtcNow, passed
    ''' through RoundSeconds with 1. Otherwise, when completion is not before start, it is
    ''' completion minus start: 10:00:00 to 10:05:30 gives 5:30, and two DBDateZero values give
    ''' zero. A completion earlier than the start, as when a new start was recorded but the item is
    ''' not busy, gives zero. The running value changes in views only when something raises
    ''' Duration; nothing here does that on a timer.
    ''' </summary>
    Public ReadOnly Property Duration As TimeSpan

        Get
            ' A busy item whose start is still DBDateZero skips the live branch and falls through
            ' to the completed-time test.
            If IsBusy AndAlso _JobStartTime > DBDateZero Then

                Return RoundSeconds(Date.UtcNow - _JobStartTime, 1)
            ElseIf _JobCompletedTime >= _JobStartTime Then
                Return RoundSeconds(_JobCompletedTime - _JobStartTime, 1)
            Else
                Return TimeSpan.Zero
            End If
        End Get
    End Property

    Private _StatusLine1 As String = ""
    Public Property StatusLine1 As String
        Set(Value As String)
            If Not Value = _StatusLine1 Then
                _StatusLine1 = Value
                OnPropertyChanged("StatusLine1")
            End If
        End Set
        Get
            Return _StatusLine1
        End Get
    End Property

    Private _StatusLine2 As String = ""
    Public Property StatusLine2 As String
        Set(Value As String)
            If Not Value = _StatusLine2 Then
                _StatusLine2 = Value
                OnPropertyChanged("StatusLine2")
            End If
        End Set
        Get
            Return _StatusLine2
        End Get
    End Property

    Private _IsSyncEndpoint As Boolean
    ''' <summary>
    ''' Raises every name that branches on the endpoint flag: the visibility properties, IsBusy and
    ''' its dependants, and SchedulerName. JobTypeName and the cached icon strings also read this
    ''' flag, but they are neither raised nor cleared here.
    ''' </summary>
    Public Property IsSyncEndpoint As Boolean
        Set(Value As Boolean)
            If Not Value = _IsSyncEndpoint Then
                _IsSyncEndpoint = Value
                OnPropertyChanged("IsSyncEndpoint")
                OnPropertyChanged("ScheduleInfoVisibility")
                OnPropertyChanged("DetailsVisibility")
                OnPropertyChanged("DisplayBusyTooltip")
                OnPropertyChanged("IsBusy")
                OnPropertyChanged("SchedulerName")
                OnPropertyChanged("DetailsBusyVisibility")
                OnPropertyChanged("DetailsStoppedVisibility")
            End If
        End Set
        Get
            Return _IsSyncEndpoint
        End Get
    End Property

    Private _IsSQLProtect As Boolean
    ''' <summary>
    ''' Passed to StatusIconInfo. A change raises only its own name and leaves any cached icon
    ''' strings unchanged.
    ''' </summary>
    Public Property IsSQLProtect As Boolean
        Set(Value As Boolean)
            If Not Value = _IsSQLProtect Then
                _IsSQLProtect = Value
                OnPropertyChanged("IsSQLProtect")
            End If
        End Set
        Get
            Return _IsSQLProtect
        End Get
    End Property
    ''' <summary>
    ''' Busy when JobObjectStatusIsBusy reports the status as busy, or when the status is
    ''' enuEndpointMonitor on an item flagged as a sync endpoint. The result drives SchedulerName,
    ''' Duration and both details visibilities.
    ''' </summary>
    Public ReadOnly Property IsBusy As Boolean

        Get
            Return JobObjectStatusIsBusy(JobStatus) OrElse (JobStatus = JobObjectStatus.enuEndpointMonitor AndAlso IsSyncEndpoint = True)
        End Get
    End Property
    ''' <summary>
    ''' Same value as IsBusy under its own name; the setters that can change IsBusy raise both
    ''' names.
    ''' </summary>
    Public ReadOnly Property DisplayBusyTooltip As Boolean

        Get
            Return IsBusy
        End Get
    End Property
    ''' <summary>
    ''' Returns a Visibility value. DetailsStoppedVisibility always returns the opposite, so exactly
    ''' one of the two panels shows.
    ''' </summary>
    Public ReadOnly Property DetailsBusyVisibility As Visibility

        Get
            Return If(IsBusy, Visibility.Visible, Visibility.Collapsed)
        End Get
    End Property
    Public ReadOnly Property DetailsStoppedVisibility As Visibility

        Get

            Return If(IsBusy, Visibility.Collapsed, Visibility.Visible)
        End Get
    End Property
    ''' <summary>
    ''' Cache of the icon type text, where Nothing means not yet computed. A JobStatus change resets
    ''' it to Nothing.
    ''' </summary>
    Private _JobIconType As String
    Public ReadOnly Property JobIconType As String
        Get
            ' On a cache miss this getter makes the same StatusIconInfo call as StatusIconName. It
            ' stores the return value in _StatusIconName and passes _JobIconType as the last
            ' argument, then returns _JobIconType. Reading this property therefore also refreshes
            ' _StatusIconName.
            If _JobIconType Is Nothing Then _StatusIconName = StatusIconInfo(JobType, JobStatus, Not RuleSetId = Guid.Empty, IsSQLProtect, IsSyncEndpoint, _JobIconType)
            Return _JobIconType
        End Get
    End Property

    ''' <summary>
    ''' Alias of JobIconType, and JobStatus raises both names together.
    ''' </summary>
    Public ReadOnly Property JobStatusDisplay As String
        Get
            Return JobIconType
        End Get
    End Property
    Private _StatusIconName As String
    Public ReadOnly Property StatusIconName As String
        Get
            ' Computed on the first read after a reset, then returned as stored until a JobStatus
            ' change sets it back to Nothing. The third argument is True exactly when RuleSetId is
            ' non-empty.
            If _StatusIconName Is Nothing Then _StatusIconName = StatusIconInfo(JobType, JobStatus, Not RuleSetId = Guid.Empty, IsSQLProtect, IsSyncEndpoint, _JobIconType)
            Return _StatusIconName
        End Get
    End Property

    ''' <summary>
    ''' Builds the start and stop summary. A busy status, judged by JobObjectStatusIsBusy without
    ''' IsBusy's sync-endpoint clause, gives Job Enabled with the local start time; otherwise the
    ''' line reads Job Last Enabled. Schedules omit that start line. A Job Disabled line with the
    ''' local completion time is added only for status enuDisabled with a recorded completion time.
    ''' Both use the short general g date format.
    ''' </summary>
    Public ReadOnly Property StartAndStopTimes As String

        Get
            Dim ss As String = ""

            If JobObjectStatusIsBusy(JobStatus) Then
                If Not JobType = SyncObjectTypes.enuSchedule Then
                    ss = String.Format("Job Enabled: {0:g}", JobStartTimeLocal)
                End If
            Else
                If Not JobType = SyncObjectTypes.enuSchedule Then
                    ss = String.Format("Job Last Enabled: {0:g}", JobStartTimeLocal)
                End If
                ' A completion time counts as recorded when it differs from DBDateZero.
                If JobCompletedTime <> DBDateZero AndAlso JobStatus = JobObjectStatus.enuDisabled Then
                    ss &= Environment.NewLine & String.Format("Job Disabled: {0:g}", JobCompletedTimeLocal)
                End If
            End If

            Return ss
        End Get
    End Property

    Private _ElapsedTimeDisplay As String
    ''' <summary>
    ''' Display text supplied from outside; no code in this class writes it.
    ''' </summary>
    Public Property ElapsedTimeDisplay As String
        Set(Value As String)
            If Not Value = _ElapsedTimeDisplay Then
                _ElapsedTimeDisplay = Value
                OnPropertyChanged("ElapsedTimeDisplay")
            End If
        End Set
        Get
            Return _ElapsedTimeDisplay
        End Get
    End Property
    ''' <summary>
    ''' NumAlerts, TotalAlerts, NumResolvedAlerts, NumErrors, NumExceptions and NumLocks all use the
    ''' same pushed-difference roll-up as NumActiveTasks. They are Integer counters, so a parent's
    ''' sum stays within the Integer range.
    ''' </summary>
    Private _NumAlerts As Integer
    Private PriorNumAlerts As Integer
    Public Property NumAlerts As Integer
        Set(Value As Integer)
            If Not Value = _NumAlerts Then
                _NumAlerts = Value
                If Not IsMFT Then
                    If ParentNode IsNot Nothing Then
                        ParentNode.NumAlerts += _NumAlerts - PriorNumAlerts
                        PriorNumAlerts = _NumAlerts
                    End If
                End If
                OnPropertyChanged("NumAlerts")
            End If
        End Set
        Get
            Return _NumAlerts
        End Get
    End Property
    Private _TotalAlerts As Integer
    Private PriorTotalAlerts As Integer
    Public Property TotalAlerts As Integer
        Set(Value As Integer)
            If Not Value = _TotalAlerts Then
                _TotalAlerts = Value
                If Not IsMFT Then
                    If ParentNode IsNot Nothing Then
                        ParentNode.TotalAlerts += _TotalAlerts - PriorTotalAlerts
                        PriorTotalAlerts = _TotalAlerts
                    End If
                End If
                OnPropertyChanged("TotalAlerts")
            End If
        End Set
        Get
            Return _TotalAlerts
        End Get
    End Property
    Private _SchedTotalAlerts As Integer
    ''' <summary>
    ''' Not rolled up: it has no Prior field, and UpdateParentCounts leaves it out.
    ''' </summary>
    Public Property SchedTotalAlerts As Integer
        Set(Value As Integer)
            If Not Value = _SchedTotalAlerts Then
                _SchedTotalAlerts = Value
                OnPropertyChanged("SchedTotalAlerts")
            End If
        End Set
        Get
            Return _SchedTotalAlerts
        End Get
    End Property
    Private _NumResolvedAlerts As Integer
    Private PriorNumResolvedAlerts As Integer
    Public Property NumResolvedAlerts As Integer
        Set(Value As Integer)
            If Not Value = _NumResolvedAlerts Then
                _NumResolvedAlerts = Value
                If Not IsMFT Then
                    If ParentNode IsNot Nothing Then
                        ParentNode.NumResolvedAlerts += _NumResolvedAlerts - PriorNumResolvedAlerts
                        PriorNumResolvedAlerts = _NumResolvedAlerts
                    End If
                End If
                OnPropertyChanged("NumResolvedAlerts")
            End If
        End Set
        Get
            Return _NumResolvedAlerts
        End Get
    End Property
    Private _NumErrors As Integer
    Private PriorNumErrors As Integer
    Public Property NumErrors As Integer
        Set(Value As Integer)
            If Not Value = _NumErrors Then
                _NumErrors = Value
                If Not IsMFT Then
                    If ParentNode IsNot Nothing Then
                        ParentNode.NumErrors += _NumErrors - PriorNumErrors
                        PriorNumErrors = _NumErrors
                    End If
                End If
                OnPropertyChanged("NumErrors")
            End If
        End Set
        Get
            Return _NumErrors
        End Get

    End Property
    Private _NumErrorsStep As Integer
    ''' <summary>
    ''' The Step counters for errors, exceptions, bytes copied and the item counts hold values for
    ''' this item only. None of them is pushed to ParentNode or included in UpdateParentCounts.
    ''' </summary>
    Public Property NumErrorsStep As Integer
        Set(Value As Integer)
            If Not Value = _NumErrorsStep Then
                _NumErrorsStep = Value
                OnPropertyChanged("NumErrorsStep")
            End If
        End Set
        Get
            Return _NumErrorsStep
        End Get
    End Property
    Private _NumExceptions As Integer
    Private PriorNumExceptions As Integer
    Public Property NumExceptions As Integer
        Set(Value As Integer)
            If Not Value = _NumExceptions Then
                _NumExceptions = Value
                If Not IsMFT Then
                    If ParentNode IsNot Nothing Then
                        ParentNode.NumExceptions += _NumExceptions - PriorNumExceptions
                        PriorNumExceptions = _NumExceptions
                    End If
                End If
                OnPropertyChanged("NumExceptions")
            End If
        End Set
        Get
            Return _NumExceptions
        End Get
    End Property
    Private _NumExceptionsStep As Integer
    Public Property NumExceptionsStep As Integer
        Set(Value As Integer)
            If Not Value = _NumExceptionsStep Then
                _NumExceptionsStep = Value
                OnPropertyChanged("NumExceptionsStep")
            End If
        End Set
        Get
            Return _NumExceptionsStep
        End Get
    End Property

    Private _RelationName As String = ""

    ''' <summary>
    ''' Second line of JobPackageLine, which is raised on every change. It is compared with
    ''' ScheduleName there so that the same name is not shown twice.
    ''' </summary>
    Public Property RelationName As String
        Set(Value As String)
            If Not Value = _RelationName Then
                _RelationName = Value
                OnPropertyChanged("RelationName")
                OnPropertyChanged("JobPackageLine")
            End If
        End Set
        Get
            Return _RelationName
        End Get
    End Property
    Private _BytesCopied As Long
    Private PriorBytesCopied As Long
    ''' <summary>
    ''' Rolled up like NumActiveTasks. A change also raises BytesCopiedFormatted so the formatted
    ''' text follows the number.
    ''' </summary>
    Public Property BytesCopied As Long
        Set(Value As Long)
            If Not Value = _BytesCopied Then
                _BytesCopied = Value
                If Not IsMFT Then
                    If ParentNode IsNot Nothing Then
                        ParentNode.BytesCopied += _BytesCopied - PriorBytesCopied
                        PriorBytesCopied = _BytesCopied
                    End If
                End If
                OnPropertyChanged("BytesCopied")
                OnPropertyChanged("BytesCopiedFormatted")
            End If
        End Set
        Get
            Return _BytesCopied
        End Get
    End Property
    ''' <summary>
    ''' Delegates formatting to cSPI.MELRADEX_FormatByteCount with all three option flags False, and
    ''' recomputes on every read.
    ''' </summary>
    Public ReadOnly Property BytesCopiedFormatted As String
        Get
            Return cSPI.MELRADEX_FormatByteCount(BytesCopied, False, False, False)
        End Get
    End Property
    Private _BytesCopiedStep As Long
    Public Property BytesCopiedStep As Long
        Set(Value As Long)
            If Not Value = _BytesCopiedStep Then
                _BytesCopiedStep = Value
                OnPropertyChanged("BytesCopiedStep")
            End If
        End Set
        Get
            Return _BytesCopiedStep
        End Get
    End Property
    Private _NumLocks As Integer
    Private PriorNumLocks As Integer
    Public Property NumLocks As Integer
        Set(Value As Integer)
            If Not Value = _NumLocks Then

                _NumLocks = Value
                If Not IsMFT Then
                    If ParentNode IsNot Nothing Then
                        ParentNode.NumLocks += _NumLocks - PriorNumLocks
                        PriorNumLocks = _NumLocks
                    End If
                End If
                OnPropertyChanged("NumLocks")
            End If
        End Set
        Get
            Return _NumLocks
        End Get
    End Property
    Private _ItemsScanned As Long
    Private PriorItemsScanned As Long
    ''' <summary>
    ''' Rolled up like the other counters; the parent receives only the change since the last push.
    ''' </summary>
    Public Property ItemsScanned As Long
        Set(Value As Long)

            If Not Value = _ItemsScanned Then
                _ItemsScanned = Value
                If Not IsMFT Then
                    If ParentNode IsNot Nothing Then
                        ParentNode.ItemsScanned += _ItemsScanned - PriorItemsScanned
                        PriorItemsScanned = _ItemsScanned
                    End If
                End If
                OnPropertyChanged("ItemsScanned")
            End If
        End Set
        Get
            Return _ItemsScanned
        End Get
    End Property
    Private _ItemsScannedStep As Long
    Public Property ItemsScannedStep As Long
        Set(Value As Long)
            If Not Value = _ItemsScannedStep Then
                _ItemsScannedStep = Value
                OnPropertyChanged("ItemsScannedStep")
            End If
        End Set
        Get
            Return _ItemsScannedStep
        End Get
    End Property
    Private _ItemsAdded As Long
    Private PriorItemsAdded As Long
    Public Property ItemsAdded As Long
        Set(Value As Long)
            If Not Value = _ItemsAdded Then
                _ItemsAdded = Value
                If Not IsMFT Then
                    If ParentNode IsNot Nothing Then
                        ParentNode.ItemsAdded += _ItemsAdded - PriorItemsAdded
                        PriorItemsAdded = _ItemsAdded
                    End If
                End If
                ' Logs the schedule name and new total only while cSPI.cMELRADEXLog.LogIsActive.
                ' Because the push above runs the parent's setter too, each ancestor logs its own
                ' new total as well.
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("ScheduleName={0}, ItemsAdded={1:n0}", ScheduleName, _ItemsAdded), True, True)
                OnPropertyChanged("ItemsAdded")
                OnPropertyChanged("NumActions")
            End If
        End Set
        Get
            Return _ItemsAdded
        End Get
    End Property

    ''' <summary>
    ''' Sum of the four action counters, for example 10 added, 2 altered, 3 deleted and 1 replaced
    ''' read 16. Each of those four setters raises NumActions.
    ''' </summary>
    Public ReadOnly Property NumActions As Long
        Get
            Return ItemsAdded + ItemsAltered + ItemsDeleted + ItemsReplaced
        End Get
    End Property


    Private _ItemsAddedStep As Long
    Public Property ItemsAddedStep As Long
        Set(Value As Long)
            If Not Value = _ItemsAddedStep Then
                _ItemsAddedStep = Value
                OnPropertyChanged("ItemsAddedStep")
            End If
        End Set
        Get
            Return _ItemsAddedStep
        End Get
    End Property
    Private _ItemsReplaced As Long
    Private PriorItemsReplaced As Long
    Public Property ItemsReplaced As Long
        Set(Value As Long)
            If Not Value = _ItemsReplaced Then
                _ItemsReplaced = Value
                If Not IsMFT Then
                    If ParentNode IsNot Nothing Then
                        ParentNode.ItemsReplaced += _ItemsReplaced - PriorItemsReplaced
                        PriorItemsReplaced = _ItemsReplaced
                    End If
                End If
                OnPropertyChanged("ItemsReplaced")
                OnPropertyChanged("NumActions")
            End If
        End Set
        Get
            Return _ItemsReplaced
        End Get
    End Property
    Private _ItemsReplacedStep As Long
    Public Property ItemsReplacedStep As Long
        Set(Value As Long)
            If Not Value = _ItemsReplacedStep Then
                _ItemsReplacedStep = Value
                OnPropertyChanged("ItemsReplacedStep")
            End If
        End Set
        Get
            Return _ItemsReplacedStep
        End Get
    End Property
    Private _ItemsDeleted As Long
    Private PriorItemsDeleted As Long
    Public Property ItemsDeleted As Long
        Set(Value As Long)
            If Not Value = _ItemsDeleted Then
                _ItemsDeleted = Value
                If Not IsMFT Then
                    If ParentNode IsNot Nothing Then
                        ParentNode.ItemsDeleted += _ItemsDeleted - PriorItemsDeleted
                        PriorItemsDeleted = _ItemsDeleted
                    End If
                End If
                OnPropertyChanged("ItemsDeleted")
                OnPropertyChanged("NumActions")
            End If
        End Set
        Get
            Return _ItemsDeleted
        End Get
    End Property
    Private _ItemsDeletedStep As Long
    Public Property ItemsDeletedStep As Long
        Set(Value As Long)
            If Not Value = _ItemsDeletedStep Then
                _ItemsDeletedStep = Value
                OnPropertyChanged("ItemsDeletedStep")
            End If
        End Set
        Get
            Return _ItemsDeletedStep
        End Get
    End Property
    Private _ItemsAltered As Long
    Private PriorItemsAltered As Long
    Public Property ItemsAltered As Long
        Set(Value As Long)
            If Not Value = _ItemsAltered Then
                _ItemsAltered = Value
                If Not IsMFT Then
                    If ParentNode IsNot Nothing Then
                        ParentNode.ItemsAltered += _ItemsAltered - PriorItemsAltered
                        PriorItemsAltered = _ItemsAltered
                    End If
                End If
                OnPropertyChanged("ItemsAltered")
                OnPropertyChanged("NumActions")
            End If
        End Set
        Get
            Return _ItemsAltered
        End Get
    End Property
    Private _ItemsAlteredStep As Long
    Public Property ItemsAlteredStep As Long
        Set(Value As Long)
            If Not Value = _ItemsAlteredStep Then
                _ItemsAlteredStep = Value
                OnPropertyChanged("ItemsAlteredStep")
            End If
        End Set
        Get
            Return _ItemsAlteredStep
        End Get
    End Property
    Private _BytesTransmitted As Long
    Private PriorBytesTransmitted As Long
    ''' <summary>
    ''' Rolled up like the other counters. A change also raises BytesTransmittedFormatted.
    ''' </summary>
    Public Property BytesTransmitted As Long
        Set(Value As Long)
            If Not Value = _BytesTransmitted Then
                _BytesTransmitted = Value
                If Not IsMFT Then
                    If ParentNode IsNot Nothing Then
                        ParentNode.BytesTransmitted += _BytesTransmitted - PriorBytesTransmitted
                        PriorBytesTransmitted = _BytesTransmitted
                    End If
                End If
                OnPropertyChanged("BytesTransmitted")
                OnPropertyChanged("BytesTransmittedFormatted")
            End If
        End Set
        Get
            Return _BytesTransmitted
        End Get
    End Property
    Public ReadOnly Property BytesTransmittedFormatted As String
        Get
            Return cSPI.MELRADEX_FormatByteCount(BytesTransmitted, False, False, False)
        End Get
    End Property
    ''' <summary>
    ''' Fixed explanatory text, the same whatever the counter holds, with lines split by vbCrLf.
    ''' </summary>
    Public ReadOnly Property BytesTransmittedTooltip As String

        Get
            Return "Bytes Transmitted reflects bytes sent when copying files and does not include journal reading. " & vbCrLf _
                & "Transmission sizes are increased by network overhead and control messages, which is typically 15%. " & vbCrLf _
                & "Transmission sizes are decreased by delta processing and compression. " & vbCrLf _
                & "Copying to local, FTP, Storage Services, and UNC paths does not increment this counter. "

        End Get
    End Property


    Private _QueuedActions As Long
    ''' <summary>
    ''' QueuedActions, QueuedDestBytes, QueuedFileStateScans and FileStateCompares are local to the
    ''' item and are not pushed to the parent.
    ''' </summary>
    Public Property QueuedActions As Long
        Set(Value As Long)
            If Not Value = _QueuedActions Then
                _QueuedActions = Value
                OnPropertyChanged("QueuedActions")
            End If
        End Set
        Get
            Return _QueuedActions
        End Get
    End Property
    Private _NumQueuedInDBToolTip As String
    Public Property NumQueuedInDBToolTip As String
        Set(Value As String)
            If Not Value = _NumQueuedInDBToolTip Then
                _NumQueuedInDBToolTip = Value
                OnPropertyChanged("NumQueuedInDBToolTip")
            End If
        End Set
        Get
            Return _NumQueuedInDBToolTip
        End Get
    End Property
    Private _QueuedRetries As Integer
    Private PriorQueuedRetries As Integer
    ''' <summary>
    ''' Rolled up like the other counters, but as an Integer, unlike the Long byte and item counts.
    ''' </summary>
    Public Property QueuedRetries As Integer
        Set(Value As Integer)
            If Not Value = _QueuedRetries Then
                _QueuedRetries = Value
                If Not IsMFT Then
                    If ParentNode IsNot Nothing Then
                        ParentNode.QueuedRetries += _QueuedRetries - PriorQueuedRetries
                        PriorQueuedRetries = _QueuedRetries
                    End If
                End If
                OnPropertyChanged("QueuedRetries")
            End If
        End Set
        Get
            Return _QueuedRetries
        End Get
    End Property
    Private _QueuedDestBytes As Long
    ''' <summary>
    ''' Local only, with no roll-up, but a change raises its formatted text as well.
    ''' </summary>
    Public Property QueuedDestBytes As Long
        Set(Value As Long)
            If Not Value = _QueuedDestBytes Then
                _QueuedDestBytes = Value
                OnPropertyChanged("QueuedDestBytes")
                OnPropertyChanged("QueuedDestBytesFormatted")
            End If
        End Set
        Get
            Return _QueuedDestBytes
        End Get
    End Property
    Public ReadOnly Property QueuedDestBytesFormatted As String
        Get
            Return cSPI.MELRADEX_FormatByteCount(QueuedDestBytes, False, False, False)
        End Get
    End Property
    Private _QueuedFolderScans As Long
    Private PriorQueuedFolderScans As Long
    ''' <summary>
    ''' Rolled up into the parent like the other counters that have a Prior field.
    ''' </summary>
    Public Property QueuedFolderScans As Long
        Set(Value As Long)
            If Not Value = _QueuedFolderScans Then
                _QueuedFolderScans = Value
                If Not IsMFT Then
                    If ParentNode IsNot Nothing Then
                        ParentNode.QueuedFolderScans += _QueuedFolderScans - PriorQueuedFolderScans
                        PriorQueuedFolderScans = _QueuedFolderScans
                    End If
                End If
                OnPropertyChanged("QueuedFolderScans")
            End If
        End Set
        Get
            Return _QueuedFolderScans
        End Get
    End Property

    Private _QueuedFileStateScans As Long
    Public Property QueuedFileStateScans As Long
        Set(Value As Long)
            If Not Value = _QueuedFileStateScans Then
                _QueuedFileStateScans = Value
                OnPropertyChanged("QueuedFileStateScans")
            End If
        End Set
        Get
            Return _QueuedFileStateScans
        End Get
    End Property
    Private _FileStateCompares As Long
    Public Property FileStateCompares As Long
        Set(Value As Long)
            If Not Value = _FileStateCompares Then
                _FileStateCompares = Value
                OnPropertyChanged("FileStateCompares")
            End If
        End Set
        Get
            Return _FileStateCompares
        End Get
    End Property
    Private _FoldersScanned As Long
    Private PriorFoldersScanned As Long
    ''' <summary>
    ''' Rolled up like the other counters. A change also raises FoldersScannedTooltip, which embeds
    ''' this number.
    ''' </summary>
    Public Property FoldersScanned As Long
        Set(Value As Long)
            If Not Value = _FoldersScanned Then
                _FoldersScanned = Value
                If Not IsMFT Then
                    If ParentNode IsNot Nothing Then
                        ParentNode.FoldersScanned += _FoldersScanned - PriorFoldersScanned
                        PriorFoldersScanned = _FoldersScanned
                    End If
                End If
                OnPropertyChanged("FoldersScanned")
                OnPropertyChanged("FoldersScannedTooltip")
            End If
        End Set
        Get
            Return _FoldersScanned
        End Get
    End Property
    Public ReadOnly Property FoldersScannedTooltip As String
        Get
            ' Example: 1234 folders gives 1,234 Folders Scanned under the current culture's n0
            ' format, followed by a fixed second line.
            Return String.Format("{0:n0} Folders Scanned. ", FoldersScanned) & Environment.NewLine &
                "Each scan represents a single folder. "
        End Get
    End Property

    ''' <summary>
    ''' Sum of active folder scans and active file-state scans, for example 2 and 3 read 5. Both
    ''' setters raise this name.
    ''' </summary>
    Public ReadOnly Property NumActiveScans As Integer

        Get
            Return NumActiveFolderScans + NumActiveFileStateScans
        End Get
    End Property
    Private _NumActiveScansToolTip As String

    Public Property NumActiveScansToolTip As String
        Set(Value As String)
            ' Unlike the other string setters, this test checks for Nothing explicitly, so
            ' switching between Nothing and an empty string counts as a change. VB string equality
            ' alone would treat them as equal.
            If (Value Is Nothing AndAlso Not _NumActiveScansToolTip Is Nothing) _
              OrElse (Not Value Is Nothing AndAlso _NumActiveScansToolTip Is Nothing) _
              OrElse (Not Value Is Nothing AndAlso Not Value = _NumActiveScansToolTip) Then
                _NumActiveScansToolTip = Value
                OnPropertyChanged("NumActiveScansToolTip")
            End If
        End Set
        Get
            Return _NumActiveScansToolTip

        End Get
    End Property


    Private _NumActiveFolderScans As Integer
    Public Property NumActiveFolderScans As Integer
        Set(Value As Integer)
            If Not Value = _NumActiveFolderScans Then
                _NumActiveFolderScans = Value
                OnPropertyChanged("NumActiveFolderScans")
                OnPropertyChanged("NumActiveScans")
            End If
        End Set
        Get
            Return _NumActiveFolderScans
        End Get
    End Property
    Private _NumActiveFileStateScans As Integer
    Public Property NumActiveFileStateScans As Integer
        Set(Value As Integer)
            If Not Value = _NumActiveFileStateScans Then
                _NumActiveFileStateScans = Value
                OnPropertyChanged("NumActiveFileStateScans")
                OnPropertyChanged("NumActiveScans")
            End If
        End Set
        Get
            Return _NumActiveFileStateScans
        End Get
    End Property
    Private _ExecId As Long
    Public Property ExecId As Long
        Set(Value As Long)
            If Not Value = _ExecId Then
                _ExecId = Value
                OnPropertyChanged("ExecId")
            End If
        End Set
        Get
            Return _ExecId
        End Get
    End Property

    Private _DesktopFolderId As Integer
    Public Property DesktopFolderId As Integer
        Set(Value As Integer)

            If Not Value = _DesktopFolderId Then
                _DesktopFolderId = Value
                OnPropertyChanged("DesktopFolderId")
            End If
        End Set
        Get
            Return _DesktopFolderId
        End Get
    End Property
    Private _DesktopFolderIdGuid As Guid
    ''' <summary>
    ''' ToString prints this value under the label DesktopFolderIdMFT.
    ''' </summary>
    Public Property DesktopFolderIdGuid As Guid
        Set(Value As Guid)
            If Not Value = _DesktopFolderIdGuid Then
                _DesktopFolderIdGuid = Value
                OnPropertyChanged("DesktopFolderIdGuid")
            End If
        End Set
        Get
            Return _DesktopFolderIdGuid
        End Get
    End Property
    Private _DesktopFolderName As String
    ''' <summary>
    ''' Starts as Nothing, unlike most strings here; AppendFormat in ToString prints Nothing as
    ''' blank.
    ''' </summary>
    Public Property DesktopFolderName As String
        Set(Value As String)

            If Not Value = _DesktopFolderName Then
                _DesktopFolderName = Value
                OnPropertyChanged("DesktopFolderName")
            End If
        End Set
        Get
            Return _DesktopFolderName
        End Get
    End Property
    Private _NumSteps As Integer
    ''' <summary>
    ''' Feeds JobPackageLine, where a value above 1 shows the relation line and, for schedules, the
    ''' step counter.
    ''' </summary>
    Public Property NumSteps As Integer
        Set(Value As Integer)
            If Not Value = _NumSteps Then
                _NumSteps = Value
                OnPropertyChanged("NumSteps")
                OnPropertyChanged("JobPackageLine")
            End If
        End Set
        Get
            Return _NumSteps
        End Get
    End Property
    Private _StepNum As Integer
    ''' <summary>
    ''' Appears only inside the step counter of JobPackageLine, as the first number.
    ''' </summary>
    Public Property StepNum As Integer
        Set(Value As Integer)
            If Not Value = _StepNum Then
                _StepNum = Value
                OnPropertyChanged("StepNum")
                OnPropertyChanged("JobPackageLine")
            End If
        End Set
        Get
            Return _StepNum
        End Get
    End Property
    Private _JetPath As String = ""
    Public Property JetPath As String
        Set(Value As String)
            If Not Value = _JetPath Then
                _JetPath = Value
                OnPropertyChanged("JetPath")
            End If
        End Set
        Get
            Return _JetPath
        End Get
    End Property
    Private _SQLDBName As String = ""
    Public Property SQLDBName As String
        Set(Value As String)
            If Not Value = _SQLDBName Then
                _SQLDBName = Value
                OnPropertyChanged("SQLDBName")
            End If
        End Set
        Get
            Return _SQLDBName
        End Get
    End Property
    Private _SQLServerName As String = ""
    Public Property SQLServerName As String
        Set(Value As String)
            If Not Value = _SQLServerName Then
                _SQLServerName = Value
                OnPropertyChanged("SQLServerName")
            End If
        End Set
        Get
            Return _SQLServerName
        End Get
    End Property
    Private _SQLFailServer As String = ""
    Public Property SQLFailServer As String
        Set(Value As String)
            If Not Value = _SQLFailServer Then
                _SQLFailServer = Value
                OnPropertyChanged("SQLFailServer")
            End If
        End Set
        Get
            Return _SQLFailServer
        End Get
    End Property
    ''' <summary>
    ''' Register1 and Register2 are stored and raised like the other strings; in this class only
    ''' ToString reads them.
    ''' </summary>
    Private _Register1 As String = ""
    Public Property Register1 As String
        Set(Value As String)
            If Not Value = _Register1 Then
                _Register1 = Value
                OnPropertyChanged("Register1")
            End If
        End Set
        Get
            Return _Register1
        End Get
    End Property
    Private _Register2 As String = ""
    Public Property Register2 As String
        Set(Value As String)
            If Not Value = _Register2 Then
                _Register2 = Value
                OnPropertyChanged("Register2")
            End If
        End Set
        Get
            Return _Register2
        End Get
    End Property
    Private _EntKey As String
    ''' <summary>
    ''' Built on the first read and then kept: CreateGroupKey for groups and CreateJobKey for jobs,
    ''' both from DBGuid, ScheduleId and RuleSetId. Later changes to those values or to IsGroup
    ''' leave the key as it was. ToString reads it too, so the ids must be final before either is
    ''' used.
    ''' </summary>
    Public ReadOnly Property EntKey As String
        Get
            If _EntKey Is Nothing Then
                If IsGroup Then
                    _EntKey = CreateGroupKey(DBGuid, ScheduleId, RuleSetId)
                Else
                    _EntKey = CreateJobKey(ScheduleId, DBGuid, RuleSetId)
                End If
            End If
            Return _EntKey
        End Get
    End Property

    ''' <summary>
    ''' Walks up ParentNode recursively, joining names with a comma and a space. For example, a
    ''' group East under a root group Sites reads Sites, East. Items that are not groups return an
    ''' empty string, and the walk stops at the item with no parent.
    ''' </summary>
    Public ReadOnly Property GroupFullName As String
        Get
            If Not IsGroup Then Return ""
            If ParentNode IsNot Nothing Then
                Return ParentNode.GroupFullName & ", " & ScheduleName
            Else
                Return ScheduleName
            End If
        End Get
    End Property
    ''' <summary>
    ''' A non-empty RuleSetId becomes the key on its own. Otherwise the key is the DBGuid text, an
    ''' underscore and the ScheduleId, so ScheduleId 7 gives the database Guid followed by _7.
    ''' </summary>
    Public Shared Function CreateJobKey(ScheduleId As Integer, DBGuid As Guid, RuleSetId As Guid) As String
        If Not RuleSetId = Guid.Empty Then
            Return RuleSetId.ToString
        Else
            Return DBGuid.ToString & "_" & ScheduleId.ToString
        End If
    End Function
    ''' <summary>
    ''' Same choice as CreateJobKey, but the fallback puts a G before the number. Group 7 therefore
    ''' ends in _G7 and differs from job 7's key in the same database.
    ''' </summary>
    Public Shared Function CreateGroupKey(DBGuid As Guid, GroupId As Integer, GroupIdGuid As Guid) As String
        If Not GroupIdGuid = Guid.Empty Then
            Return String.Format("{0}", GroupIdGuid)
        Else
            Return String.Format("{0}_G{1}", DBGuid, GroupId)
        End If

    End Function
    ''' <summary>
    ''' May be Nothing; ShortDisplay and ToString check for that before reading it.
    ''' </summary>
    Public Property GroupPermissions As Dictionary(Of String, PermissionGrantedFlags)

    ''' <summary>
    ''' The start and stop prompt settings are plain auto properties that raise no events; this
    ''' class only prints them in ToString.
    ''' </summary>
    Public Property PromptForStartComment As Boolean

    Public Property PromptForStartMessage As String

    Public Property PromptForStopComment As Boolean

    Public Property PromptForStopMessage As String

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy. The clone shares SchedulerList, Children,
    ''' GroupPermissions and ParentNode with the original. It takes over the PropertyChanged handler
    ''' list, the cached strings and the Prior fields exactly as they are.
    ''' </summary>
    Public Function Clone() As JobStatusItem
        Dim j As JobStatusItem = CType(MemberwiseClone(), JobStatusItem)

        Return j
    End Function

    ''' <summary>
    ''' Short identity text for logs: ids on the first line, then flags and ServerName. The 4096
    ''' capacity is only the builder's starting size and it grows as needed.
    ''' </summary>
    Public Function ShortDisplay() As String

        Dim s As New Text.StringBuilder(4096)

        s.AppendFormat("JobStatusItem JobId={0}", JobId)
        s.AppendFormat(", RuleSetId={0}", RuleSetId)
        s.AppendFormat(", ScheduleId={0}", ScheduleId)
        s.Append(Environment.NewLine)
        s.AppendFormat("    IsGroup={0}", IsGroup)
        s.AppendFormat(", IsMFT={0}", IsMFT)
        s.AppendFormat(", ServerName={0}", ServerName)
        If GroupPermissions IsNot Nothing Then
            s.AppendFormat(", GroupPermissions.Count={0:n0}", GroupPermissions.Count)
        End If
        Return s.ToString

    End Function
    ''' <summary>
    ''' Full diagnostic dump of the item. Reading EntKey, JobIconType and StatusIconName here fills
    ''' their caches as a side effect, so calling ToString early fixes EntKey from whatever ids are
    ''' set at that moment.
    ''' </summary>
    Public Overrides Function ToString() As String

        Dim s As New Text.StringBuilder(4096)

        s.AppendFormat("JobStatusItem SchedulerNameList={0}", SchedulerNameList)
        s.AppendFormat(", JobId={0}", JobId)
        s.AppendFormat(", RuleSetId={0}", RuleSetId)
        s.AppendFormat(", IsGroup={0}", IsGroup)
        s.AppendFormat(", IsMFT={0}", IsMFT)
        s.Append(Environment.NewLine)
        s.AppendFormat("    ScheduleName={0}", ScheduleName)
        s.AppendFormat(", RelationName={0}", RelationName)
        s.AppendFormat(", EntKey={0}", EntKey)
        s.AppendFormat(", ComServiceId={0}", ComServiceId)
        s.Append(Environment.NewLine)

        s.AppendFormat("    ServerName={0}", ServerName)
        s.AppendFormat(", ScheduleId={0}", ScheduleId)
        s.AppendFormat(", RelationId={0}", RelationId)
        s.AppendFormat(", NumSteps={0:n0}", NumSteps)
        s.AppendFormat(", StepNum={0:n0}", StepNum)
        s.AppendFormat(", DBGuid={0}", DBGuid)
        s.Append(Environment.NewLine)
        s.AppendFormat("    JobType={0}", JobType)
        s.AppendFormat(", JobIconType={0}", JobIconType)
        s.AppendFormat(", StatusIconName={0}", StatusIconName)
        s.AppendFormat(", JobIconSort={0}", JobIconSort)
        s.Append(Environment.NewLine)
        s.AppendFormat("    JobStatus={0}", JobStatus)
        s.AppendFormat(", JobStatusPrior={0}", JobStatusPrior)
        s.AppendFormat(", HasChanges={0}", HasChanges)
        s.AppendFormat(", ExecId={0:n0}", ExecId)
        s.Append(Environment.NewLine)
        s.AppendFormat("    DesktopFolderName={0}", DesktopFolderName)
        s.AppendFormat(", DesktopFolderId={0}", DesktopFolderId)
        s.AppendFormat(", DesktopFolderIdMFT={0}", DesktopFolderIdGuid)
        s.Append(Environment.NewLine)
        s.AppendFormat("    StartAndStopTimes={0}", StartAndStopTimes)
        s.Append(Environment.NewLine)
        s.AppendFormat("    StatusLine1={0}", StatusLine1)
        s.Append(Environment.NewLine)
        s.AppendFormat("    StatusLine2={0}", StatusLine2)
        s.Append(Environment.NewLine)
        s.AppendFormat("    ErrorMessage={0}", ErrorMessage)
        s.AppendFormat(", JobStatusDisplay={0}", JobStatusDisplay)
        s.Append(Environment.NewLine)
        s.AppendFormat("    IsSyncEndpoint={0}", IsSyncEndpoint)
        s.AppendFormat(", IsSQLProtect={0}", IsSQLProtect)
        s.AppendFormat(", IsBusy={0}", IsBusy)
        s.AppendFormat(", PromptForStartComment={0}", PromptForStartComment)
        s.AppendFormat(", PromptForStopComment={0}", PromptForStopComment)
        s.Append(Environment.NewLine)
        s.AppendFormat("    PromptForStartMessage={0}", PromptForStartMessage)
        s.AppendFormat(", PromptForStopMessage={0}", PromptForStopMessage)
        s.Append(Environment.NewLine)
        s.AppendFormat("    DetailsVisibility={0}", DetailsVisibility)
        s.AppendFormat(", ScheduleInfoVisibility={0}", ScheduleInfoVisibility)
        s.AppendFormat(", DetailsBusyVisibility={0}", DetailsBusyVisibility)
        s.AppendFormat(", DetailsStoppedVisibility={0}", DetailsStoppedVisibility)
        s.Append(Environment.NewLine)

        s.AppendFormat("    JobStartTimeLocal={0}", JobStartTimeLocal)
        s.AppendFormat(", JobCompletedTimeLocal={0}", JobCompletedTimeLocal)
        s.AppendFormat(", Duration={0}", Duration)
        s.AppendFormat(", NextExecutionLocal={0}", NextExecutionLocal)
        s.Append(Environment.NewLine)

        s.AppendFormat("    NumLocks={0:n0}", NumLocks)
        s.AppendFormat(", NumJrnlEvents={0:n0}", NumJrnlEvents)
        s.AppendFormat(", NumJrnlSkipped={0:n0}", NumJrnlSkipped)
        s.AppendFormat(", QueuedFolderItems={0:n0}", QueuedFolderItems)
        s.AppendFormat(", QueuedJrnlEvents={0:n0}", QueuedJrnlEvents)
        s.AppendFormat(", NumActiveTasks={0:n0}", NumActiveTasks)
        s.Append(Environment.NewLine)
        s.AppendFormat("    NumAlerts={0:n0}", NumAlerts)
        s.AppendFormat(", TotalAlerts={0:n0}", TotalAlerts)
        s.AppendFormat(", SchedTotalAlerts={0:n0}", SchedTotalAlerts)
        s.AppendFormat(", NumResolvedAlerts={0:n0}", NumResolvedAlerts)
        s.AppendFormat(", NumErrors={0:n0}", NumErrors)
        s.AppendFormat(", NumErrorsStep={0:n0}", NumErrorsStep)
        s.AppendFormat(", NumExceptions={0:n0}", NumExceptions)
        s.AppendFormat(", NumExceptionsStep={0:n0}", NumExceptionsStep)
        s.Append(Environment.NewLine)
        s.AppendFormat("    BytesCopied={0:n0}", BytesCopied)
        s.AppendFormat(", BytesCopiedStep={0:n0}", BytesCopiedStep)
        s.AppendFormat(", ItemsScanned={0:n0}", ItemsScanned)
        s.AppendFormat(", ItemsScannedStep={0:n0}", ItemsScannedStep)
        s.AppendFormat(", ItemsAdded={0:n0}", ItemsAdded)
        s.AppendFormat(", ItemsAddedStep={0:n0}", ItemsAddedStep)
        s.Append(Environment.NewLine)
        s.AppendFormat("    ItemsReplaced={0:n0}", ItemsReplaced)
        s.AppendFormat(", ItemsReplacedStep={0:n0}", ItemsReplacedStep)
        s.AppendFormat(", ItemsDeleted={0:n0}", ItemsDeleted)
        s.AppendFormat(", ItemsDeletedStep={0:n0}", ItemsDeletedStep)
        s.AppendFormat(", ItemsAltered={0:n0}", ItemsAltered)
        s.AppendFormat(", ItemsAlteredStep={0:n0}", ItemsAlteredStep)
        s.Append(Environment.NewLine)
        s.AppendFormat("    BytesTransmitted={0:n0}", BytesTransmitted)
        s.AppendFormat(", NumActiveFolderScans={0:n0}", NumActiveFolderScans)
        s.AppendFormat(", NumActiveFileStateScans={0:n0}", NumActiveFileStateScans)
        s.AppendFormat(", FileStateCompares={0:n0}", FileStateCompares)
        s.AppendFormat(", FoldersScanned={0:n0}", FoldersScanned)
        s.Append(Environment.NewLine)
        s.AppendFormat("    QueuedActions={0:n0}", QueuedActions)
        s.AppendFormat(", QueuedDestBytes={0:n0}", QueuedDestBytes)
        s.AppendFormat(", QueuedRetries={0:n0}", QueuedRetries)
        s.AppendFormat(", QueuedFolderScans={0:n0}", QueuedFolderScans)
        s.AppendFormat(", QueuedFileStateScans={0:n0}", QueuedFileStateScans)
        s.Append(Environment.NewLine)
        s.AppendFormat("    JetPath={0}", JetPath)
        s.AppendFormat(", SQLDBName={0}", SQLDBName)
        s.AppendFormat(", SQLServerName={0}", SQLServerName)
        s.AppendFormat(", SQLFailServer={0}", SQLFailServer)
        s.AppendFormat(", Register1={0}", Register1)
        s.AppendFormat(", Register2={0}", Register2)

        If GroupPermissions IsNot Nothing Then
            s.Append(Environment.NewLine)
            s.Append("GroupPermissions:")
            ' Lists each group with its PermissionGrantedFlags value, one per line, in the
            ' dictionary's enumeration order.
            For Each kvp As KeyValuePair(Of String, PermissionGrantedFlags) In GroupPermissions
                s.Append(Environment.NewLine)
                s.AppendFormat("Group={0}, Permissions={1}", kvp.Key, kvp.Value)
            Next
        End If
        s.Append(Environment.NewLine)

        Return s.ToString

    End Function

    ''' <summary>
    ''' Orders by JobIconSort, then ScheduleName, then SchedulerName, using String.CompareTo, which
    ''' is culture-sensitive and case-aware. Example: two items with weight 30 fall back to
    ''' comparing their schedule names. other must not be Nothing.
    ''' </summary>
    Public Function CompareTo(other As JobStatusItem) As Integer Implements IComparable(Of JobStatusItem).CompareTo

        Dim res As Integer = JobIconSort.CompareTo(other.JobIconSort)
        If res = 0 Then
            res = ScheduleName.CompareTo(other.ScheduleName)
            If res = 0 Then
                res = SchedulerName.CompareTo(other.SchedulerName)
            End If
        End If
        Return res

    End Function


#Region "   Group Job Item"


    ''' <summary>
    ''' Chooses the group key in EntKey and enables GroupFullName; IsJob is simply its negation. As
    ''' an auto property it raises no event.
    ''' </summary>
    Public Property IsGroup As Boolean
    Public ReadOnly Property IsJob As Boolean
        Get
            Return Not IsGroup

        End Get
    End Property

    Private _IsMFT As Boolean
    ''' <summary>
    ''' Plain setter with no notification. When True the item never pushes counters to ParentNode,
    ''' from either the counter setters or UpdateParentCounts, and JobTypeName reads Job for plain
    ''' jobs.
    ''' </summary>
    Public Property IsMFT As Boolean
        Set(Value As Boolean)
            _IsMFT = Value
        End Set
        Get
            Return _IsMFT
        End Get
    End Property
    Private _IsExpanded As Boolean
    ''' <summary>
    ''' IsExpanded and HasGroupSchedule are plain flags stored without notification; no code in this
    ''' class reads them.
    ''' </summary>
    Public Property IsExpanded As Boolean
        Set(Value As Boolean)
            _IsExpanded = Value
        End Set
        Get
            Return _IsExpanded
        End Get
    End Property
    Private _HasGroupSchedule As Boolean
    Public Property HasGroupSchedule As Boolean
        Set(Value As Boolean)
            _HasGroupSchedule = Value

        End Set
        Get
            Return _HasGroupSchedule
        End Get
    End Property
    Private _ParentNode As JobStatusItem
    ''' <summary>
    ''' Setting the parent moves no counters and raises nothing. The parent learns this item's
    ''' existing totals only through UpdateParentCounts with Increment True.
    ''' </summary>
    Public Property ParentNode As JobStatusItem
        Set(Value As JobStatusItem)
            _ParentNode = Value
        End Set
        Get
            Return _ParentNode
        End Get
    End Property

    ''' <summary>
    ''' The ObservableCollection raises its own collection events, but HasChildren is raised only
    ''' through ChildrenListUpdated, which callers must call after adding or removing children.
    ''' </summary>
    Private _Children As New ObservableCollection(Of JobStatusItem)
    Public ReadOnly Property Children As ObservableCollection(Of JobStatusItem)
        Get
            Return _Children
        End Get
    End Property

    Public ReadOnly Property HasChildren As Boolean
        Get
            Return Children.Count > 0
        End Get
    End Property
    Friend Sub ChildrenListUpdated()
        OnPropertyChanged("HasChildren")
    End Sub

    ''' <summary>
    ''' Update parent counters with child deltas.
    ''' </summary>
    Friend Sub UpdateParentCounts(Increment As Boolean)
        ' For a non-MFT item with a parent, adds all eighteen rolled-up counters in full when
        ' Increment is True and subtracts them when it is False. Each change goes through the
        ' parent's setter, so it also climbs to further ancestors. Example: with BytesCopied 500,
        ' Increment True adds 500 to the parent, and False takes 500 away.
        If Not IsMFT AndAlso ParentNode IsNot Nothing Then
            ' Logged only while cSPI.cMELRADEXLog.LogIsActive. The parent setters called below can
            ' write their own log lines too, as ItemsAdded does.
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("UpdateParentCounts ScheduleName={0}, Increment={1}", ScheduleName, Increment), True, True)
            If Increment Then
                ParentNode.BytesCopied += BytesCopied
                ParentNode.BytesTransmitted += BytesTransmitted
                ParentNode.FoldersScanned += FoldersScanned
                ParentNode.ItemsAdded += ItemsAdded
                ParentNode.ItemsAltered += ItemsAltered
                ParentNode.ItemsDeleted += ItemsDeleted
                ParentNode.ItemsReplaced += ItemsReplaced
                ParentNode.ItemsScanned += ItemsScanned
                ParentNode.NumActiveTasks += NumActiveTasks
                ParentNode.NumAlerts += NumAlerts
                ParentNode.NumExceptions += NumExceptions
                ParentNode.NumLocks += NumLocks
                ParentNode.NumResolvedAlerts += NumResolvedAlerts
                ParentNode.NumErrors += NumErrors
                ParentNode.NumQueuedTasks += NumQueuedTasks
                ParentNode.QueuedFolderScans += QueuedFolderScans
                ParentNode.TotalAlerts += TotalAlerts
                ParentNode.QueuedRetries += QueuedRetries
            Else
                ParentNode.BytesCopied -= BytesCopied
                ParentNode.BytesTransmitted -= BytesTransmitted
                ParentNode.FoldersScanned -= FoldersScanned
                ParentNode.ItemsAdded -= ItemsAdded
                ParentNode.ItemsAltered -= ItemsAltered
                ParentNode.ItemsDeleted -= ItemsDeleted
                ParentNode.ItemsReplaced -= ItemsReplaced
                ParentNode.ItemsScanned -= ItemsScanned
                ParentNode.NumActiveTasks -= NumActiveTasks
                ParentNode.NumAlerts -= NumAlerts
                ParentNode.NumExceptions -= NumExceptions
                ParentNode.NumLocks -= NumLocks
                ParentNode.NumResolvedAlerts -= NumResolvedAlerts
                ParentNode.NumErrors -= NumErrors
                ParentNode.NumQueuedTasks -= NumQueuedTasks
                ParentNode.QueuedFolderScans -= QueuedFolderScans
                ParentNode.TotalAlerts -= TotalAlerts
                ParentNode.QueuedRetries -= QueuedRetries
            End If
            ' Resetting every Prior field to the current value makes the next setter push only the
            ' difference from now. Example: after Increment with BytesCopied 500, setting 650
            ' pushes 150. Without the reset, the first change would push the full 650 on top of
            ' the 500 already added.
            PriorBytesCopied = BytesCopied
            PriorBytesTransmitted = BytesTransmitted
            PriorFoldersScanned = FoldersScanned
            PriorItemsAdded = ItemsAdded
            PriorItemsAltered = ItemsAltered
            PriorItemsDeleted = ItemsDeleted
            PriorItemsReplaced = ItemsReplaced
            PriorItemsScanned = ItemsScanned
            PriorNumActiveTasks = NumActiveTasks
            PriorNumAlerts = NumAlerts
            PriorNumExceptions = NumExceptions
            PriorNumLocks = NumLocks
            PriorNumResolvedAlerts = NumResolvedAlerts
            PriorNumErrors = NumErrors
            PriorNumQueuedTasks = NumQueuedTasks
            PriorQueuedFolderScans = QueuedFolderScans
            PriorTotalAlerts = TotalAlerts
            PriorQueuedRetries = QueuedRetries
        End If

    End Sub

#End Region
End Class
