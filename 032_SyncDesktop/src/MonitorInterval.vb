' Presents one stored monitor interval of a schedule as an editable tree item, holding a daily
' time window, a job priority, a file-size filter and a set of weekdays. SetOriginalValues decodes
' the database row into typed fields: seconds since midnight become DateTimes on DBDateZero's
' date, the signed byte size becomes a kilobyte count plus a filter code, and the weekday string
' becomes seven flags. The property setters validate values, raise change notifications and let
' the base class record each changed name in m_ChangedHash. ApplyUpdates writes only those changed
' fields back into the row, adds or attaches it and saves, and DbUpdateCompleted then clears the
' change state and reloads the originals from the row.
Imports System.Collections.ObjectModel
Imports System.Data.Entity
Imports System.Globalization
Imports System.Text
Imports System.Windows
Imports Telerik.Windows.Controls
Imports WelreRix
Imports LandaRia.MELRADEXBase
Imports SPIStdBaseWLib.SPIBaseW
Imports ElvaVo
Imports System.Windows.Visibility
Imports SyncSQLDBLib

Namespace SyncDesktop
''' <summary>
''' Wraps one SyncSQLDBLib.MonitorInterval row. The constructors always fill m_MonitorIntervalsRow
''' before SetOriginalValues runs, because every field below is read from that row.
''' </summary>
Public Class MonitorInterval
    Inherits TreeObjectItem

#Region "Declares"

    Const ModuleName = "MonitorInterval"

    ''' <summary>
    ''' Holds the persisted form of the interval. The fields below are editable copies of it, and
    ''' ApplyUpdates copies them back into this row.
    ''' </summary>
    Private m_MonitorIntervalsRow As SyncSQLDBLib.MonitorInterval = Nothing

    Private m_ScheduleId As Integer = 0
    Private m_IntervalId As Integer = 0
    ''' <summary>
    ''' Is set to True only by CreateMonitorInterval and cleared by DbUpdateCompleted. ApplyUpdates
    ''' adds the row when this is True and attaches it when it is False, and CancelUpdates skips its
    ''' database reload while it is True.
    ''' </summary>
    Private m_IsNewItem As Boolean = False

    ''' <summary>
    ''' Holds only a time of day, kept on DBDateZero's date by ValidateProperty. m_EndTime may fall
    ''' on the following day when the window crosses midnight.
    ''' </summary>
    Private m_StartTime As DateTime = DBDateZero
    Private m_EndTime As DateTime = DBDateZero
    Private m_PriorityId As Integer = 0

    ''' <summary>
    ''' Holds a size in kilobytes. SetOriginalValues divides the stored byte count by 1024, and
    ''' ApplyUpdates multiplies by 1024 again.
    ''' </summary>
    Private m_FilterFileSize As Long = 0
    Private m_FilterFileTypes As New List(Of MonitorInterval.FilterFileType)
    ''' <summary>
    ''' Holds the filter code: 0 means no filter, 2 and -2 are the two zero-byte cases, and 1 and -1
    ''' use FilterFileSize with the sign giving the direction. The codes match the FileType values
    ''' that CreateFileTypes builds.
    ''' </summary>
    Private m_SelectedFilterType As Integer = 0

    ''' <summary>
    ''' Every day starts enabled, to match the "11111111" weekday string that CreateMonitorInterval
    ''' writes for new rows.
    ''' </summary>
    Private m_Sunday As Boolean = True
    Private m_Monday As Boolean = True
    Private m_Tuesday As Boolean = True
    Private m_Wednesday As Boolean = True
    Private m_Thursday As Boolean = True
    Private m_Friday As Boolean = True
    Private m_Saturday As Boolean = True

#End Region 'Declares

#Region "New"
    ''' <summary>
    ''' Builds an interval that is not yet in the database. ParentFolder must be a
    ''' DesktopScheduleItem, or the DirectCast throws InvalidCastException. m_ScheduleId is set
    ''' before CreateMonitorInterval runs because the new row copies it.
    ''' </summary>
    Sub New(ParentDesktopFolder As DesktopFolder, ParentFolder As TreeObjectItem)
        'New Interval
        Dim TraceIndex As Integer
        Try
            TraceIndex = cSPI.MELRADEXEnter("MonitorInterval.New (Existing Interval)")

            FolderType = TreeObjectType.MonitorInterval

            Me.ParentDesktopFolder = ParentDesktopFolder
            Me.ParentFolder = ParentFolder
            m_ScheduleId = DirectCast(ParentFolder, DesktopScheduleItem).ScheduleId

            m_DesktopFolderId = ParentDesktopFolder.DesktopFolderId

            'Set correct IsDbObject values based on Parent
            Me.IsSqlProtectionObject = ParentFolder.IsSqlProtectionObject
            Me.IsSyncEndpointObject = ParentFolder.IsSyncEndpointObject
            Me.MustRaiseParentHasChanges = True

            ' The new row has to exist before SetOriginalValues reads from it. The True argument
            ' sends the start time through the StartTime setter instead of assigning the field
            ' directly.
            CreateMonitorInterval()
            SetOriginalValues(True)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(TraceIndex)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps a row that already exists in the database. ScheduleId and IntervalId are not set here;
    ''' SetOriginalValues reads both from the row.
    ''' </summary>
    Sub New(ByRef IntervalRow As SyncSQLDBLib.MonitorInterval, ParentDesktopFolder As DesktopFolder, ParentFolder As TreeObjectItem)
        'Existing Interval
        Dim TraceIndex As Integer
        Try
            TraceIndex = cSPI.MELRADEXEnter("MonitorInterval.New (Existing Interval)")

            FolderType = TreeObjectType.MonitorInterval

            Me.ParentDesktopFolder = ParentDesktopFolder
            Me.ParentFolder = ParentFolder
            m_DesktopFolderId = ParentDesktopFolder.DesktopFolderId

            'Set correct IsDbObject values based on Parent
            Me.IsSqlProtectionObject = ParentFolder.IsSqlProtectionObject
            Me.IsSyncEndpointObject = ParentFolder.IsSyncEndpointObject
            Me.MustRaiseParentHasChanges = True

            m_MonitorIntervalsRow = IntervalRow
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(m_MonitorIntervalsRow.ToString)
            ' The False argument loads every value straight from the row and caches it as the
            ' original.
            SetOriginalValues(False)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(TraceIndex)
        End Try
    End Sub
#End Region 'New

#Region "Properties"


    ''' <summary>
    ''' Builds the five filter choices on the first read and returns the same list on every later
    ''' read.
    ''' </summary>
    Public ReadOnly Property FilterFileTypes As List(Of MonitorInterval.FilterFileType)
        Get
            If m_FilterFileTypes.Count = 0 Then CreateFileTypes()
            Return m_FilterFileTypes
        End Get
    End Property

    Public ReadOnly Property PriorityItems As ObservableCollection(Of JobPriorityListItem)
        Get
            Return JobPriorityListItems
        End Get
    End Property

    Public ReadOnly Property IntervalId As Integer
        Get
            Return m_IntervalId
        End Get
    End Property

    Public ReadOnly Property ScheduleId As Integer
        Get
            Return m_ScheduleId
        End Get
    End Property

    ''' <summary>
    ''' Returns message 1163 when all seven days are enabled. Otherwise it joins the current
    ''' culture's abbreviated day names, Sunday first, each followed by a space. For example, Monday
    ''' and Friday give "Mon Fri " under en-US, and no enabled days give an empty string.
    ''' </summary>
    Public ReadOnly Property WeekDaysDisplayText As String
        Get
            If m_Sunday AndAlso m_Monday AndAlso m_Tuesday AndAlso m_Wednesday AndAlso m_Thursday AndAlso m_Friday AndAlso m_Saturday Then
                Return SPI_Msg(1163)
            Else
                Dim text As New StringBuilder()
                Dim weekdays() As String = DateTimeFormatInfo.CurrentInfo.AbbreviatedDayNames

                If m_Sunday Then text.AppendFormat("{0} ", weekdays(0))
                If m_Monday Then text.AppendFormat("{0} ", weekdays(1))
                If m_Tuesday Then text.AppendFormat("{0} ", weekdays(2))
                If m_Wednesday Then text.AppendFormat("{0} ", weekdays(3))
                If m_Thursday Then text.AppendFormat("{0} ", weekdays(4))
                If m_Friday Then text.AppendFormat("{0} ", weekdays(5))
                If m_Saturday Then text.AppendFormat("{0} ", weekdays(6))

                Return text.ToString()
            End If
        End Get
    End Property

    Public ReadOnly Property IntervalTimeDisplayText As String
        Get
            ' Returns message 1165 when the start is at DBDateZero and the end is either also at
            ' DBDateZero or at second 86399 of the day. Any other window is formatted with 12-hour
            ' times, for example "08:00 AM - 05:30 PM".
            If (m_StartTime = DBDateZero AndAlso m_EndTime = DBDateZero) OrElse (m_StartTime = DBDateZero AndAlso m_EndTime.TimeOfDay.TotalSeconds = 86399) OrElse (m_StartTime = DBDateZero AndAlso m_EndTime.TimeOfDay.TotalSeconds = 86400) Then
                Return SPI_Msg(1165)
            Else
                Return $"{m_StartTime:hh:mm tt} - {m_EndTime:hh:mm tt}"
            End If
        End Get
    End Property

    Public ReadOnly Property PriorityDisplayText As String
        Get
            ' Returns Nothing when no entry in JobPriorityListItems has the current PriorityId.
            Return JobPriorityListItems.Where(Function(p) p.PriorityId = m_PriorityId).Select(Function(p) p.DisplayText).FirstOrDefault
        End Get
    End Property

    Public ReadOnly Property FileSizeDisplayText As String
        Get
            ' Each filter code has its own text. Codes 1 and -1 insert the kilobyte value into
            ' message 6016 or 6015, chosen by the sign.
            If m_SelectedFilterType = 0 Then Return SPI_Msg(6014)
            If m_SelectedFilterType = 2 Then Return "File Sizes > zero bytes"
            If m_SelectedFilterType = -2 Then Return "Only zero byte files"
            If m_SelectedFilterType < 0 Then Return String.Format(SPI_Msg(6015), m_FilterFileSize)
            Return String.Format(SPI_Msg(6016), m_FilterFileSize)
        End Get
    End Property

    ''' <summary>
    ''' Default indexer that is 1-based, from 1 for Sunday through 7 for Saturday. Any other index
    ''' returns False instead of throwing.
    ''' </summary>
    Default Public ReadOnly Property WeekDays(idx As Integer) As Boolean
        Get
            Select Case idx
                Case 1 : Return m_Sunday
                Case 2 : Return m_Monday
                Case 3 : Return m_Tuesday
                Case 4 : Return m_Wednesday
                Case 5 : Return m_Thursday
                Case 6 : Return m_Friday
                Case 7 : Return m_Saturday
                Case Else : Return False
            End Select
        End Get
    End Property

    Public Overrides ReadOnly Property HasChanges As Boolean
        Get
            Return MyBase.HasChanges
        End Get
    End Property

    Public ReadOnly Property IsNew As Boolean
        Get
            Return m_IsNewItem
        End Get
    End Property

    Public Property StartTime As DateTime
        Get
            Return m_StartTime
        End Get
        Set(value As DateTime)
            ' The setter returns early when the value is unchanged, so equal assignments neither
            ' notify nor count as a change. ValidateProperty moves the start onto DBDateZero's
            ' date and then pushes EndTime so that it does not come before the start.
            If Not value = m_StartTime Then
                m_StartTime = value
                ValidateProperty(NameOf(StartTime))
                OnPropertyChanged(NameOf(StartTime), False)
                OnPropertyChanged(NameOf(IntervalTimeDisplayText), True)
            End If
        End Set
    End Property

    Public Property EndTime As DateTime
        Get
            Return m_EndTime
        End Get
        Set(value As DateTime)
            ' ValidateProperty moves the end onto DBDateZero's date and adds one day when it would
            ' come before StartTime. For example, a start of 22:00 with an end of 02:00 gives an
            ' end of 02:00 on the next day.
            If Not value = m_EndTime Then
                m_EndTime = value
                ValidateProperty(NameOf(EndTime))
                OnPropertyChanged(NameOf(EndTime), False)
                OnPropertyChanged(NameOf(IntervalTimeDisplayText), True)
            End If
        End Set
    End Property

    Public Property PriorityId() As Integer
        Get
            Return m_PriorityId
        End Get
        Set(value As Integer)
            ' PriorityDisplayText is notified as well because it is looked up from m_PriorityId.
            If Not value = m_PriorityId Then
                m_PriorityId = value
                OnPropertyChanged(NameOf(PriorityId), False)
                OnPropertyChanged(NameOf(PriorityDisplayText), True)
            End If
        End Set
    End Property

    Public Property FilterFileSize As Long
        Get
            Return m_FilterFileSize
        End Get
        Set(value As Long)
            If Not value = m_FilterFileSize Then
                m_FilterFileSize = value
                ' Clearing the size also clears the filter code, and clearing the code clears the
                ' size. The two setters call each other, but each one returns early on an
                ' unchanged value, so the recursion stops after one round trip. For example,
                ' setting the size to 0 while the code is 1 sets the code to 0, and the nested
                ' FilterFileSize = 0 then finds no change.
                If m_FilterFileSize = 0 Then SelectedFilterType = 0
                OnPropertyChanged(NameOf(FilterFileSize), False)
                OnPropertyChanged(NameOf(FileSizeDisplayText), True)
            End If
        End Set
    End Property

    Public Property SelectedFilterType As Integer
        Get
            Return m_SelectedFilterType
        End Get
        Set(value As Integer)
            If Not value = m_SelectedFilterType Then
                m_SelectedFilterType = value
                If m_SelectedFilterType = 0 Then FilterFileSize = 0
                OnPropertyChanged(NameOf(SelectedFilterType), False)
                OnPropertyChanged(NameOf(FileSizeDisplayText), True)
                ' FilterSizeVisibility depends on the code, so the view is told to show or hide
                ' the size input again.
                OnPropertyChanged(NameOf(FilterSizeVisibility), True)
            End If
        End Set
    End Property

    Public Property Sunday As Boolean
        Get
            Return m_Sunday
        End Get
        Set(value As Boolean)
            ' The seven day setters share one pattern: each notifies its own name, which tracks
            ' the change, and refreshes WeekDaysDisplayText.
            If Not value = m_Sunday Then
                m_Sunday = value
                OnPropertyChanged(NameOf(Sunday), False)
                OnPropertyChanged(NameOf(WeekDaysDisplayText), True)
            End If
        End Set
    End Property

    Public Property Monday As Boolean
        Get
            Return m_Monday
        End Get
        Set(value As Boolean)
            If Not value = m_Monday Then
                m_Monday = value
                OnPropertyChanged(NameOf(Monday), False)
                OnPropertyChanged(NameOf(WeekDaysDisplayText), True)
            End If
        End Set
    End Property

    Public Property Tuesday As Boolean
        Get
            Return m_Tuesday
        End Get
        Set(value As Boolean)
            If Not value = m_Tuesday Then
                m_Tuesday = value
                OnPropertyChanged(NameOf(Tuesday), False)
                OnPropertyChanged(NameOf(WeekDaysDisplayText), True)
            End If
        End Set
    End Property

    Public Property Wednesday As Boolean
        Get
            Return m_Wednesday
        End Get
        Set(value As Boolean)
            If Not value = m_Wednesday Then
                m_Wednesday = value
                OnPropertyChanged(NameOf(Wednesday), False)
                OnPropertyChanged(NameOf(WeekDaysDisplayText), True)
            End If
        End Set
    End Property

    Public Property Thursday As Boolean
        Get
            Return m_Thursday
        End Get
        Set(value As Boolean)
            If Not value = m_Thursday Then
                m_Thursday = value
                OnPropertyChanged(NameOf(Thursday), False)
                OnPropertyChanged(NameOf(WeekDaysDisplayText), True)
            End If
        End Set
    End Property

    Public Property Friday As Boolean
        Get
            Return m_Friday
        End Get
        Set(value As Boolean)
            If Not value = m_Friday Then
                m_Friday = value
                OnPropertyChanged(NameOf(Friday), False)
                OnPropertyChanged(NameOf(WeekDaysDisplayText), True)
            End If
        End Set
    End Property

    Public Property Saturday As Boolean
        Get
            Return m_Saturday
        End Get
        Set(value As Boolean)
            If Not value = m_Saturday Then
                m_Saturday = value
                OnPropertyChanged(NameOf(Saturday), False)
                OnPropertyChanged(NameOf(WeekDaysDisplayText), True)
            End If
        End Set
    End Property
#End Region 'Properties

#Region "Create Methods"
    ''' <summary>
    ''' Builds a blank row for a new interval: midnight to midnight, priority 0, no size filter and
    ''' every weekday enabled. The IntervalId comes from cSyncDBAccess.ControlNumIncrement, keyed by
    ''' the property name, so the row has its key before it is ever saved.
    ''' </summary>
    Private Sub CreateMonitorInterval()
        Dim TraceIndex As Integer
        Try
            TraceIndex = cSPI.MELRADEXEnter("MonitorInterval.CreateMonitorInterval")

            m_MonitorIntervalsRow = New SyncSQLDBLib.MonitorInterval
            With m_MonitorIntervalsRow
                .ScheduleId = m_ScheduleId
                .StartTime = 0
                .EndTime = 0
                .PriorityId = 0
                .FilterFileSize = 0
                .Flags = 0
                ' The string holds eight characters: seven day flags starting with Sunday, then a
                ' final character that ApplyUpdates always writes as "1".
                .Weekdays = "11111111"
                '---IntervalId
                .IntervalId = CInt(cSyncDBAccess.ControlNumIncrement(NameOf(MonitorInterval.IntervalId)))
            End With

            m_IsNewItem = True

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(TraceIndex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends the five codes 0, 1, -1, 2 and -2 with their labels. Each call appends them again,
    ''' which is why FilterFileTypes calls this only while the list is empty.
    ''' </summary>
    Private Sub CreateFileTypes()
        Try
            Dim filterItem As MonitorInterval.FilterFileType

            filterItem = New MonitorInterval.FilterFileType
            filterItem.FileType = 0
            filterItem.Description = SPI_Msg(999)
            m_FilterFileTypes.Add(filterItem)

            filterItem = New MonitorInterval.FilterFileType
            filterItem.FileType = 1
            filterItem.Description = SPI_Msg(1000)
            m_FilterFileTypes.Add(filterItem)

            filterItem = New MonitorInterval.FilterFileType
            filterItem.FileType = -1
            filterItem.Description = SPI_Msg(1001)
            m_FilterFileTypes.Add(filterItem)

            filterItem = New MonitorInterval.FilterFileType
            filterItem.FileType = 2
            filterItem.Description = "files greater than zero bytes"
            m_FilterFileTypes.Add(filterItem)

            filterItem = New MonitorInterval.FilterFileType
            filterItem.FileType = -2
            filterItem.Description = "only zero byte files"
            m_FilterFileTypes.Add(filterItem)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        End Try
    End Sub

    Public ReadOnly Property FilterSizeVisibility As Visibility
        Get
            ' The size input is needed only for codes 1 and -1. The zero-byte codes 2 and -2 store
            ' a fixed value instead.
            If SelectedFilterType = 1 OrElse SelectedFilterType = -1 Then Return Visibility.Visible
            Return Visibility.Collapsed
        End Get
    End Property
#End Region 'Create Methods

#Region "Public Methods"

    ''' <summary>
    ''' Copies the changed fields into the row and then saves. When a context is passed in, the
    ''' caller owns that context: this method only queues the changes in it, leaving SaveChanges,
    ''' DbUpdateCompleted and disposal to the caller. A deleted item, or one whose validation
    ''' reports errors, is left unsaved.
    ''' </summary>
    Public Overrides Sub ApplyUpdates(Optional PassedContext As SureSyncEntities = Nothing)
        Dim TraceIndex As Integer
        Dim cContext As SureSyncEntities = PassedContext
        Try
            TraceIndex = cSPI.MELRADEXEnter("MonitorInterval.ApplyUpdates")

            'Don't do anything if item is already deleted
            If IsDeleted Then Exit Sub

            ' The ValidateInput override in this class is empty, so HasErrors reflects whatever
            ' errors the base class already holds.
            ValidateInput(UIPropertyTabs.None)  '*** Validate everything before saving
            If HasErrors Then
                Dim msg As New StringBuilder(SPI_Msg(5919) & vbCrLf, 1024)
                msg.AppendFormat("{0}{1}", [Error], vbCrLf)
                g_WPFThemes.DisplayAlert(msg.ToString)
                RaisePropChngOnChangedPropertyErrors()
                Exit Sub
            End If

            If cContext Is Nothing Then cContext = cSyncDBAccess.CreateDBContext()

            Dim UpdatePerformed As Boolean = False
            ' Every changed name sets UpdatePerformed, including names that no case below handles.
            For Each ChangedPropName As String In m_ChangedHash.Keys.Cast(Of String)()
                Select Case ChangedPropName

                    Case NameOf(StartTime)
                        ' Stores the start as seconds since midnight, for example 08:30 becomes
                        ' 30600.
                        m_MonitorIntervalsRow.StartTime = m_StartTime.TimeOfDay.TotalSeconds

                    Case NameOf(EndTime)
                        m_MonitorIntervalsRow.EndTime = m_EndTime.TimeOfDay.TotalSeconds
                        ' An end that ValidateProperty pushed to the next day gets 86400 seconds
                        ' added. For example, a window from 22:00 to 02:00 stores an EndTime of
                        ' 7200 + 86400 = 93600.
                        If m_EndTime.Date > m_StartTime.Date Then
                            m_MonitorIntervalsRow.EndTime += 1440 * 60
                        End If

                    Case NameOf(PriorityId)
                        m_MonitorIntervalsRow.PriorityId = m_PriorityId

                    ' Packs the code and size into one signed byte count. Code 0 stores 0, code 2
                    ' stores 1 and code -2 stores -1. Codes 1 and -1 store KB × 1024 × code, so
                    ' 500 KB with code -1 stores -512000, which SetOriginalValues reads back as
                    ' 500 KB with code -1.
                    Case NameOf(FilterFileSize), NameOf(SelectedFilterType)
                        If m_SelectedFilterType = 0 Then
                            m_MonitorIntervalsRow.FilterFileSize = 0
                        ElseIf m_SelectedFilterType = 2 Then
                            m_MonitorIntervalsRow.FilterFileSize = 1
                        ElseIf m_SelectedFilterType = -2 Then
                            m_MonitorIntervalsRow.FilterFileSize = -1
                        Else
                            m_MonitorIntervalsRow.FilterFileSize = m_FilterFileSize * 1024 * m_SelectedFilterType
                        End If

                    Case NameOf(Sunday), NameOf(Monday), NameOf(Tuesday), NameOf(Wednesday), NameOf(Thursday), NameOf(Friday), NameOf(Saturday)
                        ' Rebuilds the whole weekday string from all seven flags, even when only
                        ' one day changed. For example, Monday through Friday becomes "01111101".
                        Dim appendix As New StringBuilder(8)
                        If m_Sunday Then appendix.Append("1") Else appendix.Append("0")
                        If m_Monday Then appendix.Append("1") Else appendix.Append("0")
                        If m_Tuesday Then appendix.Append("1") Else appendix.Append("0")
                        If m_Wednesday Then appendix.Append("1") Else appendix.Append("0")
                        If m_Thursday Then appendix.Append("1") Else appendix.Append("0")
                        If m_Friday Then appendix.Append("1") Else appendix.Append("0")
                        If m_Saturday Then appendix.Append("1") Else appendix.Append("0")
                        appendix.Append("1")
                        m_MonitorIntervalsRow.Weekdays = appendix.ToString

                End Select
                UpdatePerformed = True
            Next
            ' A new row is added whether or not anything changed. An existing row is attached and
            ' marked Modified only when HasChanges is True, which makes Entity Framework update
            ' every column of the row.
            If m_IsNewItem Then
                cContext.MonitorIntervals.Add(m_MonitorIntervalsRow)
                m_MonitorIntervalsRow.AlterDate = DateTime.UtcNow
                m_MonitorIntervalsRow.AlterUser = UserAndMachineNames
                UpdatePerformed = True
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Adding: " & m_MonitorIntervalsRow.ToString)
            ElseIf HasChanges Then
                'This is an existing entity - mark as modified
                cContext.MonitorIntervals.Attach(m_MonitorIntervalsRow)
                cContext.Entry(m_MonitorIntervalsRow).State = EntityState.Modified
                m_MonitorIntervalsRow.AlterDate = DateTime.UtcNow
                m_MonitorIntervalsRow.AlterUser = UserAndMachineNames
                UpdatePerformed = True
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Updating: " & m_MonitorIntervalsRow.ToString)
            End If

            ' Saves and resets the change state only when this method created its own context.
            ' With a passed context, both steps wait for the caller.
            If UpdatePerformed AndAlso PassedContext Is Nothing Then
                cSyncDBAccess.SaveChanges(cContext)
                DbUpdateCompleted(UpdateType.Update)
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            ' Disposes only a context that this method created. A context passed in by the caller
            ' stays open.
            If PassedContext Is Nothing AndAlso cContext IsNot Nothing Then cContext.Dispose()
            cSPI.MELRADEXExit(TraceIndex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after a successful save. It drops the tracked changes, marks the item as no longer new,
    ''' and, unless the item was deleted, reloads the originals from the saved row without raising
    ''' change events.
    ''' </summary>
    Public Overrides Sub DbUpdateCompleted(UpdatePerformed As UpdateType, Optional SkipObjectChanges As Boolean = False)
        Try
            m_ChangedHash.Clear()
            m_IsNewItem = False
            If IsDeleted = False Then
                SetOriginalValues(False)
            End If
            'Reset & Save original values -- no change events
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' With a passed context, the row is attached and then removed, so the delete happens at the
    ''' caller's SaveChanges. Without one, a SQL DELETE keyed on IntervalId runs at once in a
    ''' short-lived context. An exception is reported through DebugNotify and makes the method
    ''' return False, and in that case IsDeleted stays unchanged.
    ''' </summary>
    Public Overrides Function DeleteItem(Optional ForceDelete As Boolean = False, Optional PassedContext As SureSyncEntities = Nothing) As Boolean
        Dim TraceIndex As Integer
        Dim DeleteOK As Boolean = False

        Try
            TraceIndex = cSPI.MELRADEXEnter("MonitorInterval." & System.Reflection.MethodBase.GetCurrentMethod().Name)

            If PassedContext IsNot Nothing Then
                PassedContext.MonitorIntervals.Attach(m_MonitorIntervalsRow)
                PassedContext.MonitorIntervals.Remove(m_MonitorIntervalsRow)
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Deleting: " & m_MonitorIntervalsRow.ToString)

            Else
                Using cSyncCtx As SureSyncEntities = cSyncDBAccess.CreateDBContext()
                    ' The row is matched by its IntervalId, so only this interval is removed.
                    cSyncDBAccess.ExecuteSqlCommand(cSyncCtx, "Delete MonitorIntervals Where IntervalId=@P0 ",
                                                    m_MonitorIntervalsRow.IntervalId)
                End Using
            End If

            'Set property to indicate that object is deleted
            IsDeleted = True
            DeleteOK = True

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)

        Finally
            cSPI.MELRADEXExit(TraceIndex)
        End Try

        Return DeleteOK
    End Function

    ''' <summary>
    ''' Monitor intervals have no wizard, so this returns Nothing.
    ''' </summary>
    Public Overrides Function RunWizard(ByRef WizNav As WizardNavigation) As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' Decodes the row into the fields and caches each value as its original, in an order that
    ''' matters. The start is loaded before the end because the end is validated against the start.
    ''' The weekday string needs at least seven characters.
    ''' </summary>
    Protected Overrides Sub SetOriginalValues(Optional IsNewItem As Boolean = False, Optional RaiseChangeEvents As Boolean = False)
        Dim TraceIndex As Integer
        Try
            TraceIndex = cSPI.MELRADEXEnter("MonitorInterval.SetOriginalValues")

            'This method fills the Original/Changed values in the PropHash Objects
            m_OriginalHash.Clear()
            m_ChangedHash.Clear()

            If IsNewItem Then
                m_StartTime = DBDateZero
                CacheOriginalPropertyValue(NameOf(StartTime), RaiseChangeEvents)
                ' For a new item, the start is first cached as DBDateZero and then assigned
                ' through the setter. The setter validates and records a change only if the row's
                ' start differs from DBDateZero.
                StartTime = DBDateZero.AddSeconds(m_MonitorIntervalsRow.StartTime)
            Else
                m_StartTime = DBDateZero.AddSeconds(m_MonitorIntervalsRow.StartTime)
                CacheOriginalPropertyValue(NameOf(StartTime), RaiseChangeEvents)
            End If

            ' Stored seconds above 86400 put the end on the day after DBDateZero, which restores a
            ' window that crosses midnight.
            m_EndTime = DBDateZero.AddSeconds(m_MonitorIntervalsRow.EndTime)
            CacheOriginalPropertyValue(NameOf(EndTime), RaiseChangeEvents)
            ' Moves the end onto DBDateZero's date and, when it comes before the start that was
            ' just loaded, adds a day.
            ValidateProperty(NameOf(EndTime))

            m_PriorityId = m_MonitorIntervalsRow.PriorityId
            CacheOriginalPropertyValue(NameOf(PriorityId), RaiseChangeEvents)

            ' Integer division drops any remainder, so a stored 1 or -1 gives a size of 0 KB.
            m_FilterFileSize = Math.Abs(m_MonitorIntervalsRow.FilterFileSize) \ 1024
            CacheOriginalPropertyValue(NameOf(FilterFileSize), RaiseChangeEvents)

            ' Math.Sign turns the stored count into 0, 1 or -1. The sentinel values 1 and -1 are
            ' then remapped to codes 2 and -2. For example, a stored 2048 gives 2 KB with code 1,
            ' while a stored -1 gives 0 KB with code -2.
            m_SelectedFilterType = Math.Sign(m_MonitorIntervalsRow.FilterFileSize)
            If m_MonitorIntervalsRow.FilterFileSize = 1 Then
                m_SelectedFilterType = 2
            ElseIf m_MonitorIntervalsRow.FilterFileSize = -1 Then
                m_SelectedFilterType = -2
            End If
            CacheOriginalPropertyValue(NameOf(SelectedFilterType), RaiseChangeEvents)

            ' Character 0 is Sunday. Each day flag is True only when its character is "1".
            m_Sunday = m_MonitorIntervalsRow.Weekdays(0) = "1"c
            CacheOriginalPropertyValue(NameOf(Sunday), RaiseChangeEvents)

            m_Monday = m_MonitorIntervalsRow.Weekdays(1) = "1"c
            CacheOriginalPropertyValue(NameOf(Monday), RaiseChangeEvents)

            m_Tuesday = m_MonitorIntervalsRow.Weekdays(2) = "1"c
            CacheOriginalPropertyValue(NameOf(Tuesday), RaiseChangeEvents)

            m_Wednesday = m_MonitorIntervalsRow.Weekdays(3) = "1"c
            CacheOriginalPropertyValue(NameOf(Wednesday), RaiseChangeEvents)

            m_Thursday = m_MonitorIntervalsRow.Weekdays(4) = "1"c
            CacheOriginalPropertyValue(NameOf(Thursday), RaiseChangeEvents)

            m_Friday = m_MonitorIntervalsRow.Weekdays(5) = "1"c
            CacheOriginalPropertyValue(NameOf(Friday), RaiseChangeEvents)

            m_Saturday = m_MonitorIntervalsRow.Weekdays(6) = "1"c
            CacheOriginalPropertyValue(NameOf(Saturday), RaiseChangeEvents)

            ' Reading the ids from the row makes a newly created row's IntervalId and ScheduleId
            ' visible through the properties.
            m_IntervalId = m_MonitorIntervalsRow.IntervalId
            m_ScheduleId = m_MonitorIntervalsRow.ScheduleId

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(TraceIndex)
        End Try
    End Sub

    ''' <summary>
    ''' Monitor intervals do not support this operation, so every call throws NotSupportedException.
    ''' </summary>
    Public Overrides Function UpdateFolderItem(ArgClass As ZendaTec.ObjectChange) As TreeObjectItem
        Throw New NotSupportedException()
    End Function

    ''' <summary>
    ''' This class adds no validation here.
    ''' </summary>
    Public Overrides Sub ValidateInput(UITabType As UIPropertyTabs)
    End Sub

    ''' <summary>
    ''' Keeps both times on DBDateZero's date and keeps the end from coming before the start.
    ''' </summary>
    Protected Overrides Sub ValidateProperty(PropName As String)
        'Validate Control
        Try
            Select Case PropName
                Case NameOf(MonitorInterval.StartTime)
                    ' Validating the start also realigns the end. For example, a start of 23:00
                    ' with an end of 01:00 gives an end of 01:00 on the next day.
                    m_StartTime = DBDateZero.Date + m_StartTime.TimeOfDay
                    Dim newEnd As DateTime = DBDateZero.Date + m_EndTime.TimeOfDay
                    If newEnd < m_StartTime Then newEnd = newEnd.AddDays(1)
                    ' The new end goes through the EndTime setter, so the end is tracked and
                    ' notified only when it actually moves.
                    EndTime = newEnd

                Case NameOf(MonitorInterval.EndTime)
                    m_EndTime = DBDateZero.Date + m_EndTime.TimeOfDay
                    ' Assigns the field directly, because the EndTime setter that called this
                    ' method raises the notifications afterwards.
                    If m_EndTime < m_StartTime Then m_EndTime = m_EndTime.AddDays(1)

            End Select
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Calls the base class first to reset its values. A deleted item only gets its IsDeleted flag
    ''' cleared. A saved item then has its row replaced with a fresh, untracked copy read by
    ''' IntervalId; when no row is found, the current row is kept.
    ''' </summary>
    Public Overrides Sub CancelUpdates()
        'Refresh RI to original DB values
        Try
            'Refresh TreeItem (and sub-folders & tree-items) to original DB values
            MyBase.CancelUpdates()

            If IsDeleted = True Then
                'Clear IsDeleted to reset item
                IsDeleted = False
                Exit Sub
            End If

            'Now get DB values
            If m_MonitorIntervalsRow IsNot Nothing AndAlso Not m_IsNewItem Then
                Using cContext As SureSyncEntities = cSyncDBAccess.CreateDBContext()
                    'Get Original DB Values
                    Dim freshRow As SyncSQLDBLib.MonitorInterval = EntityHelper.ExecuteLinqQuery(Function() _
                                                (From r In cContext.MonitorIntervals.AsNoTracking()
                                                 Where r.IntervalId = m_MonitorIntervalsRow.IntervalId
                                                 Select r).FirstOrDefault(), "m_MonitorIntervalsRow")
                    If freshRow IsNot Nothing Then m_MonitorIntervalsRow = freshRow
                End Using
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub

#End Region 'Public Methods

#Region "FilterFileType Class"
    ''' <summary>
    ''' Pairs one filter code with its label for the filter choices. FileType uses the same values
    ''' as SelectedFilterType.
    ''' </summary>
    Public Class FilterFileType

        Public Property FileType() As Integer
        Public Property Description() As String

    End Class
#End Region 'FilterFileType Class

End Class
End Namespace
