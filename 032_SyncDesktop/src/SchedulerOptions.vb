' Holds the scheduler's global settings as an editable tree item. It covers missed-job handling, a
' cap on missed-job runs, a maximum job count, a random schedule delay and a default start time.
' SetOriginalValues loads each value from the control-value store or the sync options and caches
' it as the original. ApplyUpdates writes back only the properties named in the inherited
' m_ChangedHash, then reloads. CancelUpdates calls the base class and then reloads with change
' events raised. The nested ScheduleMissedItem supplies the choices for picking a missed-job
' option.
Option Strict On
Option Explicit On
Option Infer On

Imports LandaRia.MELRADEXBase
Imports ZendaTec
Imports ElvaVo
Imports SyncSQLDBLib
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows

Namespace SyncDesktop
Public Class SchedulerOptions
    Inherits TreeObjectItem

    Private Const ModuleName As String = "SchedulerOptions"

    ''' <summary>
    ''' One selectable missed-job option, pairing a display label with the enum value it stands for.
    ''' </summary>
    Public Class ScheduleMissedItem
        Public Property DisplayName As String
        Public Property MissedType As SureSyncEnums.JobMissedOptions
        ''' <summary>
        ''' Visible only for JobMissedNotifyLastDay and collapsed for every other value, so UI bound
        ''' to it appears only with that choice.
        ''' </summary>
        Public ReadOnly Property MissedTypeVisibility As Visibility
            Get
                Dim TempVis As Visibility = Visibility.Collapsed
                If MissedType = SureSyncEnums.JobMissedOptions.JobMissedNotifyLastDay Then TempVis = Visibility.Visible
                Return TempVis
            End Get
        End Property
    End Class

#Region "Class Members"
    ''' <summary>
    ''' These initial values matter beyond construction: SetOriginalValues passes each field's
    ''' current value as the default argument to ControlValueGet.
    ''' </summary>
    Private m_RunMissedJobs As SureSyncEnums.JobMissedOptions = SureSyncEnums.JobMissedOptions.JobMissedNeverRun
    Private m_RunMissedJobsMax As Integer = 30
    Private m_MaxJobs As Integer = 0
    Private m_RandomScheduleDelay As Integer = 0
    ''' <summary>
    ''' Today is midnight of the current date; only the time-of-day part is ever saved.
    ''' </summary>
    Private m_DefaultStartTime As Date = Today
    Private m_JobMissedOptions As New ObservableCollection(Of ScheduleMissedItem)
#End Region

#Region "Class Properties"
    Public Property RunMissedJobs() As SureSyncEnums.JobMissedOptions
        Get
            Return m_RunMissedJobs
        End Get
        Set(ByVal value As SureSyncEnums.JobMissedOptions)
            m_RunMissedJobs = value
            OnPropertyChanged(NameOf(RunMissedJobs))
            ' Also raises a change for MissedTypeVisibility, a name defined on ScheduleMissedItem,
            ' passing True as the base method's second argument.
            OnPropertyChanged("MissedTypeVisibility", True)
        End Set
    End Property
    Public Property RunMissedJobsMax() As Integer
        Get
            Return m_RunMissedJobsMax
        End Get
        Set(ByVal value As Integer)
            m_RunMissedJobsMax = value
            OnPropertyChanged(NameOf(RunMissedJobsMax))
        End Set
    End Property
    Public Property MaxJobs() As Integer
        Get
            Return m_MaxJobs
        End Get
        Set(ByVal value As Integer)
            m_MaxJobs = value
            OnPropertyChanged(NameOf(MaxJobs))
        End Set
    End Property
    Public Property RandomScheduleDelay() As Integer
        Get
            Return m_RandomScheduleDelay
        End Get
        Set(ByVal value As Integer)
            m_RandomScheduleDelay = value
            OnPropertyChanged(NameOf(RandomScheduleDelay))
        End Set
    End Property
    Public Property DefaultStartTime() As Date
        Get
            Return m_DefaultStartTime
        End Get
        Set(ByVal value As Date)
            m_DefaultStartTime = value
            OnPropertyChanged(NameOf(DefaultStartTime))
        End Set
    End Property
    Public ReadOnly Property JobMissedOptions As ObservableCollection(Of ScheduleMissedItem)
        Get
            ' Built on first read and then kept, so every later read returns the same three items
            ' in the same order: never run, skip missed, notify last day. Labels come from SPI_Msg
            ' message numbers.
            If m_JobMissedOptions.Count = 0 Then
                Dim TempItem As ScheduleMissedItem
                TempItem = New ScheduleMissedItem
                TempItem.DisplayName = SPI_Msg(5404)
                TempItem.MissedType = SureSyncEnums.JobMissedOptions.JobMissedNeverRun
                m_JobMissedOptions.Add(TempItem)
                TempItem = New ScheduleMissedItem
                TempItem.DisplayName = SPI_Msg(5405)
                TempItem.MissedType = SureSyncEnums.JobMissedOptions.JobMissedSkipMissed
                m_JobMissedOptions.Add(TempItem)
                TempItem = New ScheduleMissedItem
                TempItem.DisplayName = SPI_Msg(5406)
                TempItem.MissedType = SureSyncEnums.JobMissedOptions.JobMissedNotifyLastDay
                m_JobMissedOptions.Add(TempItem)
            End If
            Return m_JobMissedOptions
        End Get
    End Property
    ''' ---------------------------------------------------------------------------------------------------
    ''' <summary>   New Construction for this class. </summary>
    ''' ---------------------------------------------------------------------------------------------------
    Public Sub New()
        Dim iEntryID As Integer
        Try
            ' MELRADEXEnter and MELRADEXExit form a tracing pair; the Finally block makes sure the
            ' exit is called with the returned id even when construction fails.
            iEntryID = cSPI.MELRADEXEnter($"{ModuleName}.{System.Reflection.MethodBase.GetCurrentMethod().Name}")
            ' Loads the stored values and clears both change hashes, so a new object starts with
            ' no recorded changes.
            SetOriginalValues()
        Catch e As Exception
            SPI_AssertErrAttach(e)
            Throw
        Finally
            cSPI.MELRADEXExit(iEntryID)
        End Try
    End Sub
#End Region

    ' THe Save methods (Apply updates) and Cancel
    Public Overrides Sub ApplyUpdates(Optional PassedContext As SureSyncEntities = Nothing)
        Dim iEntryID As Integer
        Dim OptionChanged As Boolean = False

        Try
            iEntryID = cSPI.MELRADEXEnter($"{ModuleName}.ApplyUpdates")

            ' Only names present in m_ChangedHash are written; any name not matched falls to Case
            ' Else and is ignored.
            For Each sPropName As String In m_ChangedHash.Keys
                Select Case sPropName
                    Case NameOf(RunMissedJobs)
                        ' The enum is stored as its integer value and cast back when loaded.
                        cSyncDBAccess.ControlValueSet("RunMissedJobs", CInt(m_RunMissedJobs))
                    Case NameOf(RunMissedJobsMax)
                        cSyncDBAccess.ControlValueSet("RunMissedJobsMax", m_RunMissedJobsMax)
                    Case NameOf(MaxJobs)
                        cSyncDBAccess.ControlValueSet("MaxJobs", m_MaxJobs)
                    Case NameOf(RandomScheduleDelay)
                        cSyncDBAccess.ControlValueSet("RandomScheduleDelay", m_RandomScheduleDelay)
                    Case NameOf(DefaultStartTime)
                        ' Stored as seconds since midnight, so the date part is dropped; a start
                        ' time of 2:30 PM gives 14*3600 + 30*60 = 52200.
                        cSyncCommon.optDefaultTime = m_DefaultStartTime.TimeOfDay.TotalSeconds
                        OptionChanged = True
                    Case Else

                End Select
            Next

            ' The sync options are saved once after the loop, and only when the start time
            ' changed; the other four settings go straight through ControlValueSet.
            If OptionChanged Then cSyncCommon.SyncOptionsSet()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            ' Runs even after a failed write, so the fields are reloaded from the store and the
            ' change set is cleared; RaiseHasChanges then announces the new state.
            SetOriginalValues()
            RaiseHasChanges()
            cSPI.MELRADEXExit(iEntryID)
        End Try
    End Sub
    ''' <summary>
    ''' This settings item supports no database-completion handling, deletion, wizard, folder update
    ''' or per-property validation; each of these overrides throws NotSupportedException.
    ''' </summary>
    Public Overrides Sub DbUpdateCompleted(UpdatePerformed As UpdateType, Optional SkipObjectChanges As Boolean = False)
        Throw New NotSupportedException
    End Sub
    Public Overrides Function DeleteItem(Optional ForceDelete As Boolean = False, Optional PassedContext As SureSyncEntities = Nothing) As Boolean
        Throw New NotSupportedException
    End Function
    Public Overrides Function RunWizard(ByRef WizNav As WizardNavigation) As Object
        Throw New NotSupportedException
    End Function
    ''' ---------------------------------------------------------------------------------------------------
    ''' <param name="IsNewItem">    true if this object is new item, false if not. </param>
    ''' <param name="RaiseChangeEvents">    true to raise change events. </param>
    ''' ---------------------------------------------------------------------------------------------------
    Protected Overrides Sub SetOriginalValues(Optional IsNewItem As Boolean = False, Optional RaiseChangeEvents As Boolean = False)
        Dim iEntryID As Integer
        Try
            iEntryID = cSPI.MELRADEXEnter($"{ModuleName}.{NameOf(SetOriginalValues)}")
            m_ChangedHash.Clear()
            m_OriginalHash.Clear()

            ' Refreshes the sync options first, so optDefaultTime is current before it is read
            ' below.
            cSyncCommon.SyncOptionsGet()

            ' Each field's current value is passed as the fallback, and the value read is cached
            ' as the original. RaiseChangeEvents is passed through so CancelUpdates can notify
            ' bindings.
            m_RunMissedJobs = CType(cSyncDBAccess.ControlValueGet("RunMissedJobs", CInt(m_RunMissedJobs)), SureSyncEnums.JobMissedOptions)
            CacheOriginalPropertyValue(NameOf(RunMissedJobs), RaiseChangeEvents)
            m_RunMissedJobsMax = cSyncDBAccess.ControlValueGet("RunMissedJobsMax", m_RunMissedJobsMax)
            CacheOriginalPropertyValue(NameOf(RunMissedJobsMax), RaiseChangeEvents)

            m_MaxJobs = cSyncDBAccess.ControlValueGet("MaxJobs", m_MaxJobs)
            CacheOriginalPropertyValue(NameOf(MaxJobs), RaiseChangeEvents)
            m_RandomScheduleDelay = cSyncDBAccess.ControlValueGet("RandomScheduleDelay", m_RandomScheduleDelay)
            CacheOriginalPropertyValue(NameOf(RandomScheduleDelay), RaiseChangeEvents)

            ' Rebuilds a Date as today plus the stored seconds; for example, 52200 gives today at
            ' 2:30 PM.
            m_DefaultStartTime = Today.AddSeconds(cSyncCommon.optDefaultTime)
            CacheOriginalPropertyValue(NameOf(DefaultStartTime), RaiseChangeEvents)
        Catch ex As Exception
            ' Failures are reported but not rethrown, so fields read before the failure hold their
            ' new values and the rest keep their previous ones.
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(iEntryID)
        End Try
    End Sub
    Public Overrides Function UpdateFolderItem(ArgClass As ObjectChange) As TreeObjectItem
        Throw New NotSupportedException
    End Function
    ''' <summary>
    ''' No input checks run for this item; the setters accept any value.
    ''' </summary>
    Public Overrides Sub ValidateInput(TabType As UIPropertyTabs)
    End Sub
    Protected Overrides Sub ValidateProperty(ByVal PropName As String)
        Throw New NotSupportedException
    End Sub
    Public Overrides Sub CancelUpdates()
        MyBase.CancelUpdates()
        ' Reloads from the store with change events raised, so bound UI shows the discarded edits
        ' reverted.
        SetOriginalValues(False, True)
    End Sub
End Class

End Namespace
