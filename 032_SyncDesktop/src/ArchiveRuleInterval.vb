' Wraps one archive rule interval database row as a bindable object for the rules manager. It
' stores the retention span in seconds and shows it as a count of days, weeks, months or years,
' chosen by the Flags bits. The setters mark the object dirty through ClassChanged and raise
' PropertyChanged so WPF bindings refresh. The row is later saved, deleted or reloaded through
' short-lived database contexts. The save and delete paths hold the shared LockTables mutex for
' their whole run, as does the constructor.
Imports System.Collections.Generic
Imports System.Text
Imports SyncObjSecurityLib
Imports LandaRia.MELRADEXBase
Imports ElvaVo.MFTEnums
Imports SPIEmailLib
Imports SPIStdBaseWLib
Imports System.ComponentModel
Imports SyncCommonLib
Imports QuaroTo
Imports SyncSQLDBLib
Imports WelreRix

Namespace SyncDesktop
Public Class ArchiveRuleInterval
	Implements IDisposable
	Implements INotifyPropertyChanged

	Private Const ModuleName As String = "ArchiveRuleInterval"
	''' <summary>
	''' 604800 seconds; together with the month and year constants it converts between stored
	''' seconds and displayed unit counts.
	''' </summary>
	Friend Const Seconds1Week As Double = (7 * 24 * 60 * 60)
	''' <summary>
	''' A month is fixed at 30 days (30 × 86400) for the count conversion, unlike the calendar
	''' arithmetic in the IntervalEnd getter.
	''' </summary>
	Friend Const Seconds1Month As Double = 2592000
	''' <summary>
	''' A year is fixed at 365 days, with no leap-day allowance.
	''' </summary>
	Friend Const Seconds1Year As Double = (365 * 24 * 60 * 60)
	''' <summary>
	''' Upper bound for the stored interval: 50 × 365 × 86400 seconds; larger values are clamped to
	''' this and switched to Years.
	''' </summary>
	Private Const Seconds50Years As Double = 1576800000
	Private m_RuleIntervalRow As SyncSQLDBLib.ArchiveRuleInterval
	''' <summary>
	''' True until the first successful write; it chooses between insert and update and stops
	''' CancelChanges from reloading a row that is not yet in the database.
	''' </summary>
	Private m_IsNewRuleInterval As Boolean

	Private _ClassChanged As Boolean

	Public Property ClassChanged As Boolean
		Get
			Return _ClassChanged
		End Get
		Set(value As Boolean)
			If (value <> _ClassChanged) Then
				_ClassChanged = value
				OnPropertyChanged("ClassChanged")
			End If
		End Set
	End Property

	Public ReadOnly Property Key As Guid
		Get
			Return m_RuleIntervalRow.ArchiveRuleIntervalId
		End Get
	End Property

	Friend Sub New(RuleIntervalRow As SyncSQLDBLib.ArchiveRuleInterval, IsNewInterval As Boolean)
		Dim tEnter As Integer
		' The mutex is released in Finally, so it is freed even when setup throws.
		Try
			tEnter = cSPI.MELRADEXEnter("ArchiveRuleInterval.New", EnterExitTraceLevels.Trace)
			cSyncCommon.LockTables.WaitOne()
			m_RuleIntervalRow = RuleIntervalRow
			If (cSPI.cMELRADEXLog.LogIsActive) Then
				cSPI.cMELRADEXLog.InsertMsg(m_RuleIntervalRow.ToString, True, True)
			End If
			m_IsNewRuleInterval = IsNewInterval
			Me.ClassChanged = IsNewInterval
			' Reading the count runs the 50-year clamp in its getter, so an oversized stored value
			' is corrected here and ClassChanged becomes True.
			Dim tNumGroups As Integer = Me.IntervalEndNumGroups

		Catch ex As Exception
			NotifyError(ex)
		Finally
			cSPI.MELRADEXExit(tEnter)
			cSyncCommon.LockTables.ReleaseMutex()
		End Try
	End Sub

#Region "Properties Get/Set from the database"

	Public Property IntervalEnd As Double
		Get
			' A nonzero And result counts as True, so any set Months bit selects this branch.
			' Months and Years return the real number of seconds from now to N calendar months or
			' years ahead, not N × 30 or 365 days. Example: a stored 7776000 s with Months gives N
			' = 3, and the result is the span to the same day three months from now.
			If (Me.Flags And ArchiveRuleInterval_Flags.Months) Then
				Dim tEndDate As DateTime = Date.UtcNow
				tEndDate = tEndDate.AddMonths(Me.IntervalEndNumGroups)
				Dim tReturnSeconds As Double = tEndDate.Subtract(Date.UtcNow).TotalSeconds
				Return tReturnSeconds
			ElseIf (Me.Flags And ArchiveRuleInterval_Flags.Years) Then
				Dim tEndDate As DateTime = Date.UtcNow
				tEndDate = tEndDate.AddYears(Me.IntervalEndNumGroups)
				Dim tReturnSeconds As Double = tEndDate.Subtract(Date.UtcNow).TotalSeconds
				Return tReturnSeconds
			End If
			' Days and Weeks, or no unit bit, return the stored seconds unchanged.
			Return m_RuleIntervalRow.IntervalEnd
		End Get
		Set(value As Double)
			' Only a real change marks the object dirty. No PropertyChanged is raised for
			' IntervalEnd itself.
			If (m_RuleIntervalRow.IntervalEnd <> value) Then
				m_RuleIntervalRow.IntervalEnd = value
				Me.ClassChanged = True
			End If
		End Set
	End Property

	Public Property MaxVersions As Integer
		Get
			Dim tMaxVersions As Integer = m_RuleIntervalRow.MaxVersions
			Return tMaxVersions
		End Get
		Set(value As Integer)
			If (m_RuleIntervalRow.MaxVersions <> value) Then
				m_RuleIntervalRow.MaxVersions = value
				Me.OnPropertyChanged("MaxVersions")
				Me.OnPropertyChanged("DisplayText")
				Me.ClassChanged = True
			End If
		End Set
	End Property


	''' <summary>
	''' The Flags show the interval type. (Year, Month, Week, Day, etc.)
	''' </summary>
	''' <value></value>
	Public Property Flags As ArchiveRuleInterval_Flags
		Get
			Dim tFlags As ArchiveRuleInterval_Flags = m_RuleIntervalRow.Flags
			Return tFlags
		End Get
		Set(value As ArchiveRuleInterval_Flags)
			If (m_RuleIntervalRow.Flags <> value) Then
				m_RuleIntervalRow.Flags = value
				Me.ClassChanged = True
			End If
		End Set
	End Property

	''' <summary>
	''' The UnitType is the type of interval. 3 months, 12 days, etc.
	''' </summary>
	''' <value></value>
	Public Property IntervalGroupType As ArchiveRuleInterval_Flags
		Get
			' Bits are tested in the order Days, Weeks, Months, Years, so the first set bit wins.
			' With no unit bit the result falls back to Days.
			If Me.Flags And ArchiveRuleInterval_Flags.Days Then
				Return ArchiveRuleInterval_Flags.Days
			ElseIf Me.Flags And ArchiveRuleInterval_Flags.Weeks Then
				Return ArchiveRuleInterval_Flags.Weeks
			ElseIf Me.Flags And ArchiveRuleInterval_Flags.Months Then
				Return ArchiveRuleInterval_Flags.Months
			ElseIf Me.Flags And ArchiveRuleInterval_Flags.Years Then
				Return ArchiveRuleInterval_Flags.Years
			Else
				Return ArchiveRuleInterval_Flags.Days
			End If
		End Get
		Set(value As ArchiveRuleInterval_Flags)
			' The count is read under the old unit and written back under the new one, so
			' switching keeps the number and changes the span. Example: 2 weeks (1209600 s)
			' switched to Months becomes 2 × 2592000 = 5184000 s.
			Dim tNumGroups As Integer = Me.IntervalEndNumGroups
			' The whole Flags value is replaced, so any other bits it held are dropped.
			Me.Flags = value
			Me.IntervalEndNumGroups = tNumGroups
			Me.OnPropertyChanged("IntervalGroupType")
			Me.OnPropertyChanged("DisplayText")
			Me.ClassChanged = True
		End Set
	End Property


	''' <summary>
	''' The number of Units (3 months, 2 weeks, etc.)
	''' </summary>
	''' <value></value>
	Public Property IntervalEndNumGroups() As Integer
		Get
			' Clamping here runs on every read, including reads from DisplayText and ToString.
			If (m_RuleIntervalRow.IntervalEnd > Seconds50Years) Then
				' May have been set improperly previously.
				Me.IntervalEnd = Seconds50Years
				Me.Flags = ArchiveRuleInterval_Flags.Years
			End If
			'--- Display a simpler value in the rules manager
			If (Me.Flags And ArchiveRuleInterval_Flags.Days) Then
				' The Double quotient is narrowed to Integer on return, so it is rounded to a
				' whole count. Example: 864000 s (10 days) under Weeks gives 1.43, shown as 1.
				Return (m_RuleIntervalRow.IntervalEnd / (24 * 60 * 60))
			ElseIf (Me.Flags And ArchiveRuleInterval_Flags.Weeks) Then
				Return (m_RuleIntervalRow.IntervalEnd / Seconds1Week)
			ElseIf (Me.Flags And ArchiveRuleInterval_Flags.Months) Then
				Return (m_RuleIntervalRow.IntervalEnd / Seconds1Month)
			ElseIf (Me.Flags And ArchiveRuleInterval_Flags.Years) Then
				Return (m_RuleIntervalRow.IntervalEnd / Seconds1Year)
			End If
			Return (m_RuleIntervalRow.IntervalEnd / (24 * 60 * 60))
		End Get
		Set(value As Integer)
			' Writes go straight to the row field, so the IntervalEnd setter's change check and
			' its calendar-based getter are bypassed.
			If (Me.Flags And ArchiveRuleInterval_Flags.Days) Then
				m_RuleIntervalRow.IntervalEnd = (value * (24.0 * 60 * 60))
			ElseIf (Me.Flags And ArchiveRuleInterval_Flags.Weeks) Then
				m_RuleIntervalRow.IntervalEnd = (value * Seconds1Week)
			ElseIf (Me.Flags And ArchiveRuleInterval_Flags.Months) Then
				m_RuleIntervalRow.IntervalEnd = (value * Seconds1Month)
			ElseIf (Me.Flags And ArchiveRuleInterval_Flags.Years) Then
				m_RuleIntervalRow.IntervalEnd = (value * Seconds1Year)
			Else
				m_RuleIntervalRow.IntervalEnd = (value * (24.0 * 60 * 60))
				' With no unit bit set, the count is taken as days and the Days flag is set, so
				' later reads agree.
				Me.Flags = ArchiveRuleInterval_Flags.Days
			End If
			' Example: 60 years is 1892160000 s, over the bound, so it is stored as 1576800000 s
			' with the Years flag and reads back as 50.
			If (m_RuleIntervalRow.IntervalEnd > Seconds50Years) Then
				Me.IntervalEnd = Seconds50Years
				Me.Flags = ArchiveRuleInterval_Flags.Years
			End If
			Me.OnPropertyChanged("IntervalEndNumGroups")
			Me.OnPropertyChanged("DisplayText")
			Me.ClassChanged = True
		End Set
	End Property

#End Region

#Region "Write the changes into the database"

	''' ------------------------------------------------------------------------------
	''' <summary>
	''' Reload the ArchiveRuleInterval from the database, discarding changes.
	''' </summary>
	''' ------------------------------------------------------------------------------
	Friend Sub CancelChanges()
		Dim tEnter As Integer
		Try
			tEnter = cSPI.MELRADEXEnter("ArchiveRuleInterval.CancelChanges")
			' A new interval has no database row yet, so there is nothing to reload.
			If (m_IsNewRuleInterval) Then
				Exit Sub
			End If
			Using tDBContext = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)
				' The row is fetched again by its id in a fresh context. If it is no longer found,
				' the current in-memory row is kept.
				Dim freshRow As SyncSQLDBLib.ArchiveRuleInterval = EntityHelper.ExecuteLinqQuery(Function() (From r In tDBContext.ArchiveRuleIntervals Where r.ArchiveRuleIntervalId = Me.m_RuleIntervalRow.ArchiveRuleIntervalId Select r).FirstOrDefault, "m_RuleIntervalRow")
				If freshRow IsNot Nothing Then m_RuleIntervalRow = freshRow
			End Using
			' These notifications make bound controls show the reloaded values before the dirty
			' flag is cleared.
			OnPropertyChanged("IntervalEndNumGroups")
			OnPropertyChanged("IntervalGroupType")
			OnPropertyChanged("MaxVersions")
			OnPropertyChanged("DisplayText")
			ClassChanged = False
		Catch ex As Exception
			SPI_AssertErrAttach(ex)
		Finally
			cSPI.MELRADEXExit(tEnter)
		End Try
	End Sub

	Friend Sub DeleteInterval()
		Dim tEnter As Integer
		Try
			tEnter = cSPI.MELRADEXEnter("ArchiveRuleInterval.DeleteInterval")
			cSyncCommon.LockTables.WaitOne()
			' After a successful delete the row is set to Nothing, so a repeated call returns
			' here. The Finally block still releases the mutex.
			If (m_RuleIntervalRow Is Nothing) Then
				Exit Sub
			End If
			Using SureSyncEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)
				If (cSPI.cMELRADEXLog.LogIsActive) Then
					cSPI.cMELRADEXLog.InsertMsg("Deleting: " + m_RuleIntervalRow.ToString, True, True)
				End If
				' The row comes from another context, so it must be attached before Entity
				' Framework can track and remove it.
				SureSyncEntities.ArchiveRuleIntervals.Attach(m_RuleIntervalRow)
				SureSyncEntities.ArchiveRuleIntervals.Remove(m_RuleIntervalRow)
				cSyncDBAccess.SaveChanges(SureSyncEntities)
			End Using
			m_RuleIntervalRow = Nothing
		Catch ex As Exception
			SPI_AssertErrAttach(ex)
			' The error is reported, then rethrown so the caller can stop its own delete sequence.
			Throw
		Finally
			cSPI.MELRADEXExit(tEnter)
			cSyncCommon.LockTables.ReleaseMutex()
		End Try
	End Sub

	''' <summary>
	''' Write the changes of the ArchiveRuleInterval record into the database
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Function WriteArchiveRulesInterval() As Boolean
		Dim tEnter As Integer
		Dim tItemAdded As Boolean = False
		Try
			tEnter = cSPI.MELRADEXEnter("ArchiveRuleInterval.WriteArchiveRulesInterval")
			cSyncCommon.LockTables.WaitOne()
			' An unchanged object counts as a successful write. Exit Try still runs Finally, so
			' the mutex is released.
			If (Me.ClassChanged = False) Then
				tItemAdded = True
				Exit Try
			End If

			Using tEntities = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)
				' Every save stamps the time in UTC and the user and machine names.
				With m_RuleIntervalRow
					.AlterDate = Date.UtcNow
					.AlterUser = SPIStdBaseWLib.SPIBaseW.UserAndMachineNames
				End With
				tEntities.ArchiveRuleIntervals.Attach(m_RuleIntervalRow)

				' The entity state is set by hand so one attach path serves both insert and
				' update.
				If m_IsNewRuleInterval Then
					tEntities.Entry(m_RuleIntervalRow).State = Data.Entity.EntityState.Added
				Else
					tEntities.Entry(m_RuleIntervalRow).State = Data.Entity.EntityState.Modified
				End If
				cSyncDBAccess.SaveChanges(tEntities)
			End Using
			' From here on the row exists, so later writes become updates and CancelChanges can
			' reload it.
			m_IsNewRuleInterval = False
			tItemAdded = True
			Me.ClassChanged = False
		Catch ex As Exception
			' Failures are reported but not rethrown. The False return is the caller's only
			' signal.
			g_WPFThemes.DebugNotify(ex)
		Finally
			cSPI.MELRADEXExit(tEnter)
			cSyncCommon.LockTables.ReleaseMutex()
		End Try
		Return tItemAdded
	End Function

#End Region

#Region "Support the display of Intervals in a readable format"

	''' <summary>
	''' Pairs a display name with its unit flag; ToString returns the name so list controls show it
	''' directly.
	''' </summary>
	Public Class IntervalUnit
		Public ReadOnly Property IntervalUnitName As String

		Public ReadOnly Property IntervalFlags As ElvaVo.MFTEnums.ArchiveRuleInterval_Flags

		Public Overrides Function ToString() As String
			Return IntervalUnitName
		End Function

		Public Sub New(UnitName As String, Flags As ElvaVo.MFTEnums.ArchiveRuleInterval_Flags)
			_IntervalUnitName = UnitName
			_IntervalFlags = Flags
		End Sub
	End Class

	Private _IntervalUnitList As List(Of IntervalUnit)
	Public Property IntervalUnitList As List(Of IntervalUnit)
		Get
			' The list is built once on first read, in the same Days, Weeks, Months, Years order
			' that IntervalGroupType tests.
			If (_IntervalUnitList Is Nothing) Then
				_IntervalUnitList = New List(Of IntervalUnit)

				With _IntervalUnitList
					.Add(New IntervalUnit("Days", ArchiveRuleInterval_Flags.Days))
					.Add(New IntervalUnit(SPI_Msg(2429), ArchiveRuleInterval_Flags.Weeks))
					.Add(New IntervalUnit("Months", ArchiveRuleInterval_Flags.Months))
					.Add(New IntervalUnit(SPI_Msg(2411), ArchiveRuleInterval_Flags.Years))

				End With
			End If
			Return _IntervalUnitList
		End Get
		Set(value As List(Of IntervalUnit))
			Return
		End Set
	End Property

	Public Sub Dispose() Implements IDisposable.Dispose
		Me.Dispose(False)
		GC.SuppressFinalize(Me)
	End Sub

	''' <summary>
	''' Writes a log line only when FromFinalize is True and the common layer is initialized. No
	''' resources are held, so nothing is freed.
	''' </summary>
	Protected Overridable Sub Dispose(FromFinalize As Boolean)
		If FromFinalize AndAlso IsSPICommonInitialized Then
			cSPI.cMELRADEXLog.InsertMsg("ArchiveRuleInterval.Finalize called")
		End If
	End Sub

	Public ReadOnly Property DisplayText As String
		Get
			Dim tDisplay As String
			Dim tNumGroups As Integer = Me.IntervalEndNumGroups
			' A count of 1 uses a fixed singular message. Other counts fill a format message with
			' the number.
			If (tNumGroups = 1) Then
				Select Case Me.IntervalGroupType
					Case ArchiveRuleInterval_Flags.Days
						tDisplay = SPI_Msg(4583)
					Case ArchiveRuleInterval_Flags.Weeks
						tDisplay = SPI_Msg(4584)
					Case ArchiveRuleInterval_Flags.Months
						tDisplay = SPI_Msg(4585)
					Case ArchiveRuleInterval_Flags.Years
						tDisplay = SPI_Msg(4586)
					Case Else
						tDisplay = SPI_Msg(4583)
				End Select
			Else
				Select Case Me.IntervalGroupType
					Case ArchiveRuleInterval_Flags.Days
						tDisplay = String.Format(SPI_Msg(4587), tNumGroups)
					Case ArchiveRuleInterval_Flags.Weeks
						tDisplay = String.Format(SPI_Msg(4588), tNumGroups)
					Case ArchiveRuleInterval_Flags.Months
						tDisplay = String.Format(SPI_Msg(4589), tNumGroups)
					Case ArchiveRuleInterval_Flags.Years
						tDisplay = String.Format(SPI_Msg(4590), tNumGroups)
					Case Else
						tDisplay = String.Format(SPI_Msg(4587), tNumGroups)
				End Select
			End If
			' Text about versions is appended after the interval text, with a separate message for
			' exactly one version.
			If (Me.MaxVersions = 1) Then
				tDisplay &= SPI_Msg(5065)
			Else
				tDisplay &= String.Format(SPI_Msg(4591), Me.MaxVersions)
			End If
			Return tDisplay
		End Get
	End Property

	Public Overrides Function ToString() As String
		' Builds a two-line summary used by the log messages in the constructor and
		' DeleteInterval. It reads m_RuleIntervalRow, so it needs a row that has not been deleted.
		Dim tol As New StringBuilder(2048)
		tol.Append("ArchiveRuleInterval ")
		tol.AppendFormat("ArchiveRuleId={0}", m_RuleIntervalRow.ArchiveRuleId.ToString)
		tol.AppendFormat(", ArchiveRuleIntervalId={0}", m_RuleIntervalRow.ArchiveRuleIntervalId.ToString)
		tol.AppendFormat(", Flags={0}", Me.Flags.ToString)
		tol.Append(vbNewLine)
		tol.AppendFormat("IntervalEnd={0}", Me.IntervalEnd)
		tol.AppendFormat(", MaxVersions={0}", Me.MaxVersions)
		tol.AppendFormat(", NumberUnits={0}", Me.IntervalEndNumGroups)
		tol.AppendFormat(", Units={0}", Me.IntervalGroupType)
		Return tol.ToString
	End Function

#End Region

#Region "Interface for PropertyChanged - WPF auto refresh"

	''' <summary>
	''' Raises the change event that WPF bindings listen to for refreshing the matching property.
	''' </summary>
	Private Sub OnPropertyChanged(name As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
	End Sub

	Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

	' The WPF theme is named here alone, so the methods that report through it compile without WPF (Mono has none).
	Private Sub NotifyError(ex As Exception)
		' Only the exception is passed; the other arguments are left empty.
		g_WPFThemes.DebugNotify(ex, Nothing, "", "")
	End Sub

End Class
End Namespace
