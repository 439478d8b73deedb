' Edits the logging and tracing options through a tree item that tracks changes, and saves them
' either to control values in the database or to the shared common settings object.
' SetOriginalValues loads each value, caches it as the baseline and clears the change set. It runs
' from the constructor, from CancelUpdates and after a successful ApplyUpdates. The property
' setters raise change notifications, which the base class records as pending changes.
' ApplyUpdates validates the two trace folders, then writes only the changed properties.
' ResetTracing turns the trace flags off and sets a flag so that the next ApplyUpdates also clears
' bits in every Schedules row.
Imports LandaRia.MELRADEXBase
Imports LandaRia.MELRADEXException
Imports SyncSQLDBLib
Imports System.Collections.ObjectModel
Imports GalbeTec

Namespace SyncDesktop
''' <summary>This is the specific UI class for Logging options</summary> 
Public Class LoggingOptions : Inherits TreeObjectItem
	Private Const ModuleName As String = "LoggingOptions"

#Region "    Class Data Members"
	'
	' Background control values for properties
	'
	Private m_TraceUserInterface As Boolean = False

	Private m_TraceJobs As Boolean = False
	Private m_TraceScheduler As Boolean = False
	Private m_TraceWrap As Boolean = False
	Private m_TraceFolder As String = ""

	Private m_UITraceFolder As String = ""

	''' <summary>
	''' Defaults 10 and 70 match entries in JobLogDetails and EventLogDetails. They are also the
	''' fallbacks passed to ControlValueGet on the first load.
	''' </summary>
	Private m_JobLogLevel As Integer = 10
	Private m_WinLogLevel As Integer = 70
	Private m_PurgeLogInterval As Integer = 0
	Private m_ResolvedAlertRetention As Integer = 0

	''' <summary>
	''' Backs PurgeIntervalSpecified. It is derived from PurgeLogInterval rather than stored in the
	''' database.
	''' </summary>
	Private m_PurgeIntervalInUse As Boolean = False
	Private m_JobLogDetailCollection As New ObservableCollection(Of LoggingOptions.EventSeverityItem)
	Private m_EventLogDetailCollection As New ObservableCollection(Of LoggingOptions.EventSeverityItem)

	''' <summary>
	''' Set only by ResetTracing. ApplyUpdates reads it and clears it once the save succeeds.
	''' </summary>
	Private m_TracingReset As Boolean = False
#End Region

	''' <summary>
	''' Pairs a numeric severity with its display text so a list can bind to it.
	''' </summary>
	Public Class EventSeverityItem
		Public Property EventSeverity As Integer
		Public Property DisplayName As String
	End Class

#Region "    Class Methods"

	'***************************************************************************
	'       Name: LoggingOptions.New
	'***************************************************************************
	Public Sub New()
		MyBase.New()
		Dim nEnterTraceLevel As Integer
		Try
			Dim sProcName As String = "LoggingOptions." & System.Reflection.MethodBase.GetCurrentMethod.Name
			nEnterTraceLevel = cSPI.MELRADEXEnter(sProcName, EnterExitTraceLevels.AllRoutines)

			' Loads the saved values and records them as the unchanged baseline. Any exception
			' there is reported and swallowed inside SetOriginalValues, so construction still
			' succeeds.
			SetOriginalValues(False, False)

		Catch ex As Exception
			Call SPI_AssertErrAttach(ex)
			Throw
		Finally
			Call cSPI.MELRADEXExit(nEnterTraceLevel)
		End Try

	End Sub

	Public Property JobLogLevel() As Integer
		Get
			Return m_JobLogLevel
		End Get
		Set(value As Integer)
			If value = m_JobLogLevel Then Return

			m_JobLogLevel = value
			OnPropertyChanged("JobLogLevel")
		End Set
	End Property
	Public Property WinLogLevel() As Integer
		Get
			Return m_WinLogLevel
		End Get
		Set(value As Integer)
			If value = m_WinLogLevel Then Return

			m_WinLogLevel = value
			OnPropertyChanged("WinLogLevel")
		End Set
	End Property
	''' <summary>
	''' Checkbox view of PurgeLogInterval, where 0 means no purge interval. Example: with an
	''' interval of 7, clearing the box sets it to 0; checking it again sets 14, not 7. Checking it
	''' while the interval is already nonzero only re-raises the PurgeLogInterval notification.
	''' </summary>
	Public Property PurgeIntervalSpecified As Boolean
		Get
			Return m_PurgeIntervalInUse
		End Get
		Set(value As Boolean)
			If value = m_PurgeIntervalInUse Then Return

			m_PurgeIntervalInUse = value
			If value = False Then
				Me.PurgeLogInterval = 0
				Return
			End If

			If Me.PurgeLogInterval <> 0 Then
				OnPropertyChanged("PurgeLogInterval")
				Return
			End If

			Me.PurgeLogInterval = 14
		End Set
	End Property

	Public Property PurgeLogInterval() As Integer
		Get
			Return m_PurgeLogInterval
		End Get
		Set(value As Integer)
			If value = m_PurgeLogInterval Then Return

			m_PurgeLogInterval = value
			OnPropertyChanged("PurgeLogInterval")
		End Set
	End Property
	Public Property ResolvedAlertRetention() As Integer
		Get
			Return m_ResolvedAlertRetention
		End Get
		Set(value As Integer)
			If value = m_ResolvedAlertRetention Then Return

			m_ResolvedAlertRetention = value
			OnPropertyChanged("ResolvedAlertRetention")
		End Set
	End Property

	Public Property TraceUserInterface As Boolean
		Get
			Return m_TraceUserInterface
		End Get
		Set(value As Boolean)
			If value = m_TraceUserInterface Then Return

			m_TraceUserInterface = value
			OnPropertyChanged("TraceUserInterface")
		End Set
	End Property

	Public Property UITraceFolder As String
		Get
			Return m_UITraceFolder
		End Get
		Set(value As String)
			' Null becomes empty and the input is trimmed. The equality check runs before the
			' trailing backslash is appended, so input without one is not caught as unchanged.
			Dim sTemp As String
			'
			sTemp = If(value, String.Empty)
			sTemp = sTemp.Trim
			If Trim(sTemp) = m_UITraceFolder Then
				Return
			End If
			'
			m_UITraceFolder = cSPI.MELRADEX_BackslashAtEnd(Trim(sTemp), "\")
			' A result that is only a backslash is stored as empty, which ValidateProperty treats
			' as "no folder".
			If m_UITraceFolder = "\" Then m_UITraceFolder = ""
			'
			Call OnPropertyChanged("UITraceFolder")
		End Set
	End Property

	Public Property TraceJobs() As Boolean
		Get
			Return m_TraceJobs
		End Get
		Set(value As Boolean)
			If value = m_TraceJobs Then Return

			m_TraceJobs = value
			OnPropertyChanged("TraceJobs")
		End Set
	End Property
	Public Property TraceScheduler() As Boolean
		Get
			Return m_TraceScheduler
		End Get
		Set(value As Boolean)
			If value = m_TraceScheduler Then Return

			m_TraceScheduler = value
			OnPropertyChanged("TraceScheduler")
		End Set
	End Property

	Public Property TraceWrap() As Boolean
		Get
			Return m_TraceWrap
		End Get
		Set(value As Boolean)
			If value = m_TraceWrap Then Return

			m_TraceWrap = value
			OnPropertyChanged("TraceWrap")
		End Set
	End Property
	Public Property TraceFolder() As String
		Get
			Return m_TraceFolder
		End Get
		Set(value As String)
			' Same normalization as UITraceFolder: null becomes empty, the value is trimmed, a
			' trailing backslash is added, and a lone backslash becomes empty.
			Dim sTemp As String
			'
			sTemp = If(value, String.Empty)
			sTemp = sTemp.Trim
			If Trim(sTemp) = m_TraceFolder Then
				Return
			End If
			'
			m_TraceFolder = cSPI.MELRADEX_BackslashAtEnd(Trim(sTemp), "\")
			If m_TraceFolder = "\" Then m_TraceFolder = ""
			'
			Call OnPropertyChanged("TraceFolder")
		End Set
	End Property
	''' <summary>
	''' Built on the first read and reused afterwards, listed from highest to lowest severity (30,
	''' 20, 10, 6). Text comes from the message table.
	''' </summary>
	Public ReadOnly Property JobLogDetails() As ObservableCollection(Of EventSeverityItem)
		Get

			If m_JobLogDetailCollection.Count = 0 Then
				Dim objItem As EventSeverityItem

				objItem = New EventSeverityItem
				objItem.EventSeverity = 30
				objItem.DisplayName = SPI_Msg(856)
				m_JobLogDetailCollection.Add(objItem)

				objItem = New EventSeverityItem
				objItem.EventSeverity = 20
				objItem.DisplayName = SPI_Msg(861)
				m_JobLogDetailCollection.Add(objItem)

				objItem = New EventSeverityItem
				objItem.EventSeverity = 10
				objItem.DisplayName = SPI_Msg(862)
				m_JobLogDetailCollection.Add(objItem)

				objItem = New EventSeverityItem
				objItem.EventSeverity = 6
				objItem.DisplayName = SPI_Msg(870)
				m_JobLogDetailCollection.Add(objItem)
			End If

			Return m_JobLogDetailCollection
		End Get
	End Property

	''' <summary>
	''' Lazily filled like JobLogDetails, with severities 100 down to 20. It shares 30 and 20, and
	''' their message texts, with the job list.
	''' </summary>
	Public ReadOnly Property EventLogDetails() As ObservableCollection(Of EventSeverityItem)
		Get
			If m_EventLogDetailCollection.Count = 0 Then
				Dim objItem As EventSeverityItem

				objItem = New EventSeverityItem
				objItem.DisplayName = SPI_Msg(872)
				objItem.EventSeverity = 100
				m_EventLogDetailCollection.Add(objItem)

				objItem = New EventSeverityItem
				objItem.DisplayName = SPI_Msg(852)
				objItem.EventSeverity = 90
				m_EventLogDetailCollection.Add(objItem)

				objItem = New EventSeverityItem
				objItem.DisplayName = SPI_Msg(853)
				objItem.EventSeverity = 70
				m_EventLogDetailCollection.Add(objItem)

				objItem = New EventSeverityItem
				objItem.DisplayName = SPI_Msg(854)
				objItem.EventSeverity = 50
				m_EventLogDetailCollection.Add(objItem)

				objItem = New EventSeverityItem
				objItem.DisplayName = SPI_Msg(856)
				objItem.EventSeverity = 30
				m_EventLogDetailCollection.Add(objItem)

				objItem = New EventSeverityItem
				objItem.DisplayName = SPI_Msg(861)
				objItem.EventSeverity = 20
				m_EventLogDetailCollection.Add(objItem)

			End If
			Return m_EventLogDetailCollection

		End Get
	End Property
	Public ReadOnly Property ProductName As String
		Get
			Return cSPI.ProductName
		End Get
	End Property
#End Region

#Region "    Inherited MustOverride Methods"
	''' <summary>
	''' Returns early if either trace folder fails validation, so nothing is written. Otherwise each
	''' key in m_ChangedHash is written to its store. Exceptions are reported and rethrown.
	''' </summary>
	Public Overrides Sub ApplyUpdates(Optional PassedContext As SureSyncEntities = Nothing)
		' PassedContext not used here
		Dim nEnterTraceLevel As Integer
		Try
			Const sProcName As String = "LoggingOptions.ApplyUpdates"
			nEnterTraceLevel = cSPI.MELRADEXEnter(sProcName, EnterExitTraceLevels.AllRoutines)
			ValidateInput(UIPropertyTabs.None)
			' On failure the alert shows the combined error text. Re-raising change notifications
			' for the failing properties lets the bound fields show their errors.
			If HasErrors Then
				Globals.g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(5919) & vbCrLf & "{0}", Me.Error),
													  Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner)
				RaisePropChngOnChangedPropertyErrors()
				Return
			End If

			Dim UpdatedTraceSettings As Boolean = False
			' Most database keys equal the property name. TraceJobs and TraceScheduler are saved
			' under FileSyncTrace and SchedTrace, matching the keys SetOriginalValues reads.
			' Changed names with no case here, such as PurgeIntervalSpecified, are ignored.
			For Each sPropName As String In m_ChangedHash.Keys.Cast(Of String)()
				Select Case sPropName
					Case "JobLogLevel"
						Call Globals.cSyncDBAccess.ControlValueSet(sPropName, m_JobLogLevel)
					Case "WinLogLevel"
						Call Globals.cSyncDBAccess.ControlValueSet(sPropName, m_WinLogLevel)
					Case "PurgeLogInterval"
						Call Globals.cSyncDBAccess.ControlValueSet(sPropName, m_PurgeLogInterval)
					Case "ResolvedAlertRetention"
						Call Globals.cSyncDBAccess.ControlValueSet(sPropName, m_ResolvedAlertRetention)
					Case "TraceJobs"
						Call Globals.cSyncDBAccess.ControlValueSet("FileSyncTrace", m_TraceJobs)
					Case "TraceScheduler"
						Call Globals.cSyncDBAccess.ControlValueSet("SchedTrace", m_TraceScheduler)
					Case "TraceWrap"
						Call Globals.cSyncDBAccess.ControlValueSet(sPropName, m_TraceWrap)
					Case "TraceFolder"
						Call Globals.cSyncDBAccess.ControlValueSet(sPropName, m_TraceFolder)
					Case "TraceUserInterface"
						Globals.cSyncCommon.OptTraceUserInterface = m_TraceUserInterface
						UpdatedTraceSettings = True
					Case "UITraceFolder"
						Globals.cSyncCommon.OptUITraceFolder = m_UITraceFolder
						UpdatedTraceSettings = True
					Case Else
				End Select
			Next
			' The two user-interface trace settings live in the common settings object rather than
			' the control table. They are pushed once after the loop, even if both changed.
			If UpdatedTraceSettings Then
				Call Globals.cSyncCommon.SyncOptionsSet()
			End If

			' With no WHERE clause, every Schedules row has the bits in the @P0 mask cleared. Each
			' row is stamped with the current UTC time and the user and machine names.
			If m_TracingReset Then
				Using Context As SureSyncEntities = Globals.cSyncDBAccess.CreateDBContext
					Call Globals.cSyncDBAccess.ExecuteSqlCommand(Context,
																  "Update Schedules Set Flags=(Flags &~ @P0), ALterDate=GETUTCDATE(), AlterUser=@P1 ",
																 {3297152, SPIStdBaseWLib.SPIBaseW.UserAndMachineNames})
				End Using
			End If
		Catch ex As Exception
			Call Globals.g_WPFThemes.DebugNotify(ex)
			Throw
		Finally
			' Finally runs even after the validation Return above. Unless validation failed, the
			' reset flag is cleared and the baseline is reloaded from the database, so
			' m_ChangedHash ends up empty.
			If Not HasErrors Then
				m_TracingReset = False
				Call SetOriginalValues(False, False)
			End If
			Call RaiseHasChanges()
			Call cSPI.MELRADEXExit(nEnterTraceLevel)
		End Try
	End Sub


	Public Overrides Sub DbUpdateCompleted(UpdatePerformed As UpdateType, Optional SkipObjectChanges As Boolean = False)
		Throw New NotSupportedException
	End Sub

	Public Overrides Function DeleteItem(Optional ForceDelete As Boolean = False, Optional PassedContext As SureSyncEntities = Nothing) As Boolean
		Throw New NotSupportedException
	End Function

	Public Overrides Function RunWizard(ByRef WizNav As WizardNavigation) As Object
		Throw New NotSupportedException
	End Function

	''' <summary>
	''' Both hashes are cleared first, so every property reloaded here becomes the new baseline and
	''' nothing counts as changed. Most values fall back to the current field when no stored value
	''' exists, but PurgeLogInterval falls back to 14 and ResolvedAlertRetention to 3. Exceptions
	''' are reported and not rethrown, and values loaded before a failure remain.
	''' </summary>
	Protected Overrides Sub SetOriginalValues(Optional IsNewItem As Boolean = False, Optional RaiseChangeEvents As Boolean = False)
		Dim nEnterTraceLevel As Integer
		Try
			Const sProcName As String = "LoggingOptions.SetOriginalValues"
			nEnterTraceLevel = cSPI.MELRADEXEnter(sProcName, EnterExitTraceLevels.AllRoutines)
			'
			'----------------------------------------------------
			' Initialize the INotifyChanged values for this class
			'----------------------------------------------------
			Call m_OriginalHash.Clear()
			Call m_ChangedHash.Clear()

			m_JobLogLevel = Globals.cSyncDBAccess.ControlValueGet("JobLogLevel", m_JobLogLevel)
			Call CacheOriginalPropertyValue("JobLogLevel", RaiseChangeEvents)

			m_WinLogLevel = Globals.cSyncDBAccess.ControlValueGet("WinLogLevel", m_WinLogLevel)
			Call CacheOriginalPropertyValue("WinLogLevel", RaiseChangeEvents)

			m_PurgeLogInterval = Globals.cSyncDBAccess.ControlValueGet("PurgeLogInterval", 14)
			' m_PurgeIntervalInUse is only ever set to True here, never to False.
			If m_PurgeLogInterval > 0 Then
				m_PurgeIntervalInUse = True
			End If
			Call CacheOriginalPropertyValue("PurgeLogInterval", RaiseChangeEvents)

			m_ResolvedAlertRetention = Globals.cSyncDBAccess.ControlValueGet("ResolvedAlertRetention", 3)
			Call CacheOriginalPropertyValue("ResolvedAlertRetention", RaiseChangeEvents)

			m_TraceJobs = Globals.cSyncDBAccess.ControlValueGet("FileSyncTrace", m_TraceJobs)
			Call CacheOriginalPropertyValue("TraceJobs", RaiseChangeEvents)

			m_TraceScheduler = Globals.cSyncDBAccess.ControlValueGet("SchedTrace", m_TraceScheduler)
			Call CacheOriginalPropertyValue("TraceScheduler", RaiseChangeEvents)

			m_TraceWrap = Globals.cSyncDBAccess.ControlValueGet("TraceWrap", m_TraceWrap)
			Call CacheOriginalPropertyValue("TraceWrap", RaiseChangeEvents)

			m_TraceFolder = Globals.cSyncDBAccess.ControlValueGet("TraceFolder", m_TraceFolder)
			Call CacheOriginalPropertyValue("TraceFolder", RaiseChangeEvents)

			' The user-interface trace settings come from the common settings object, matching
			' where ApplyUpdates saves them.
			m_TraceUserInterface = Globals.cSyncCommon.OptTraceUserInterface
			Call CacheOriginalPropertyValue("TraceUserInterface", RaiseChangeEvents)

			m_UITraceFolder = Globals.cSyncCommon.OptUITraceFolder
			Call CacheOriginalPropertyValue("UITraceFolder", RaiseChangeEvents)


		Catch ex As Exception
			Call Globals.g_WPFThemes.DebugNotify(ex)
		Finally
			Call cSPI.MELRADEXExit(nEnterTraceLevel)
		End Try

	End Sub

	''' <summary>
	''' Lets the base class discard its pending state, then reloads the stored values so fields and
	''' baseline match again.
	''' </summary>
	Public Overrides Sub CancelUpdates()
		Try
			Call MyBase.CancelUpdates()

			Call SetOriginalValues(False, False)

		Catch ex As Exception
			Call Globals.g_WPFThemes.DebugNotify(ex)
		End Try
	End Sub

	Public Overrides Function UpdateFolderItem(ArgClass As ZendaTec.ObjectChange) As TreeObjectItem
		Throw New NotSupportedException
	End Function

	''' <summary>
	''' Only the whole-item check validates anything, and only the two folder properties have rules.
	''' </summary>
	Public Overrides Sub ValidateInput(TabType As UIPropertyTabs)
		If TabType = UIPropertyTabs.None Then
			Call ValidateProperty("UITraceFolder")
			Call ValidateProperty("TraceFolder")
		End If
	End Sub
	Protected Overrides Sub ValidateProperty(PropName As String)
		Select Case PropName
			Case "UITraceFolder"
				' The error is cleared first, so a corrected or emptied value drops any earlier
				' message.
				UpdatePropertyError(PropName, "")

				If Len(UITraceFolder) <= 0 Then Return     'optional field, validate it only if a value was entered
				Try
					If Not IO.Path.IsPathRooted(UITraceFolder) Then
						UpdatePropertyError(PropName, "Your user interface trace path is invalid. ")
					ElseIf Len(UITraceFolder) < 2 OrElse UITraceFolder.Substring(1, 1) <> ":" Then
						UpdatePropertyError(PropName, "The user interface trace path must reference a local drive letter, as viewed by the job. ")
					Else
						' The result is discarded. The call exists so that invalid characters or
						' formats throw and land in the Catch below with the exception text.
						Dim sTemp As String = IO.Path.GetFullPath(UITraceFolder)
					End If
				Catch ex As Exception
					UpdatePropertyError(PropName, "Your user interface trace path is invalid. " & vbCrLf & MELRADEX_ExceptionMessage(ex))
				End Try
			Case "TraceFolder"
				UpdatePropertyError(PropName, "")

				If Len(TraceFolder) <= 0 Then Return     'optional field, validate it only if a value was entered
				Try
					If Not IO.Path.IsPathRooted(TraceFolder) Then
						UpdatePropertyError(PropName, "Your job trace path is invalid. ")
					ElseIf Len(TraceFolder) < 2 OrElse TraceFolder.Substring(1, 1) <> ":" Then
						UpdatePropertyError(PropName, "The job trace path must reference a local drive letter, as viewed by the job. ")
					Else
						Dim sTemp As String = IO.Path.GetFullPath(TraceFolder)
					End If
				Catch ex As Exception
					UpdatePropertyError(PropName, "Your job trace path is invalid. " & vbCrLf & MELRADEX_ExceptionMessage(ex))
				End Try
		End Select
	End Sub

	Public Sub BrowseForUIFolder()
		Dim nEnterTraceLevel As Integer
		Try
			Const sProcName As String = "LoggingOptions.BrowseUI_Click"
			nEnterTraceLevel = cSPI.MELRADEXEnter(sProcName, EnterExitTraceLevels.AllRoutines)
			' Opens at the current UI trace folder. The dialog result is not checked, so any
			' nonempty SelectedPath afterwards is assigned. Assigning it through UITraceFolder
			' lets the setter normalize it and record the change.
			Dim objBrowse As New System.Windows.Forms.FolderBrowserDialog

			objBrowse.RootFolder = Environment.SpecialFolder.MyComputer
			objBrowse.SelectedPath = m_UITraceFolder
			objBrowse.ShowNewFolderButton = True
			objBrowse.Description = SPI_Msg(3759)
			objBrowse.ShowDialog()
			If Len(Trim(objBrowse.SelectedPath)) > 0 Then
				UITraceFolder = cSPI.MELRADEX_BackslashAtEnd(Trim(objBrowse.SelectedPath), "\")
			End If
			objBrowse.Dispose()
			objBrowse = Nothing
		Catch ex As Exception
			Call Globals.g_WPFThemes.DebugNotify(ex)
		Finally
			Call cSPI.MELRADEXExit(nEnterTraceLevel)
		End Try
	End Sub

	Public Sub ResetTracing()
		Dim nEnterTraceLevel As Integer
		Try
			Const sProcName As String = "LoggingOptions.Reset_Click"
			nEnterTraceLevel = cSPI.MELRADEXEnter(sProcName, EnterExitTraceLevels.AllRoutines)
			'
			Dim objdb As SyncSQLDB = Globals.cSyncCommon.cSyncDBAccess

			' These go through the properties rather than the fields so that each counts as a
			' pending change for ApplyUpdates. The folder settings are left as they are.
			Me.TraceJobs = False
			Me.TraceScheduler = False
			Me.TraceUserInterface = False
			Me.TraceWrap = False

			' Nothing is written yet. ApplyUpdates runs the Schedules update only when this flag
			' is set.
			m_TracingReset = True
		Catch ex As Exception
			Call Globals.g_WPFThemes.DebugNotify(ex)
		Finally
			Call cSPI.MELRADEXExit(nEnterTraceLevel)
		End Try
	End Sub

	Public Overrides ReadOnly Property HasChanges As Boolean
		Get
			Return MyBase.HasChanges
		End Get
	End Property
#End Region

End Class

End Namespace
