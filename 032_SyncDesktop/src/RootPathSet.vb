' Holds and edits the root paths of one job as a tree node. It loads the job's root rows from the
' database into three observable lists (ordinary roots, sync endpoint roots and restore
' destinations) plus a backup map, and lets the UI add, edit, delete and validate them. Edits stay
' in memory until saved: removed saved roots wait in a pending list and other changes live on each
' item. ApplyUpdates writes them through one database context; DbUpdateCompleted then resets the
' pending state, while CancelUpdates rolls it back instead. Every list change is followed by
' SortRootPaths, and added or removed roots are passed on to the parent job's rule set.
Imports System.Collections.ObjectModel
Imports System.Data.Entity
Imports System.Text
Imports System.Windows
Imports WelreRix
Imports ZendaTec
Imports SPILicenseLib
Imports ElvaVo.MELRADEXEnums
Imports LandaRia.MELRADEXBase
Imports LandaRia
Imports SPIStdBaseWLib
Imports ElvaVo
Imports ValriRiaLib
Imports SPIComServiceSetLib
Imports QuaroTo
Imports SPISqlLib
Imports SyncSQLDBLib
Imports GalbeTec

Namespace SyncDesktop
''' <summary>
''' The constructor casts ParentFolder to DesktopJobItem, so a set can only be built under a job;
''' most members read that job's wizard, restore and status flags.
''' </summary>
Public Class RootPathSet
	Inherits TreeObjectItem
	'
	Private Const ModuleName As String = "RootPathSet"
	'
	' Module Level Vars for OriginalData Types
	Private m_IsEnabled As Boolean = False
	''' <summary>
	''' Job id used to filter root rows in LoadRoots and to exclude this job from the cross-job
	''' overlap query; it is set only in the constructor.
	''' </summary>
	Private m_JobId As Int32 = 0
	Private m_Flags As Int32 = 0
	Private m_RootSetId As Integer = 0

	''' <summary>
	''' Ordinary roots of the job, kept sorted by agent name then path; its first element is what
	''' LPServerRootPath returns.
	''' </summary>
	Private m_RootPaths As ObservableCollection(Of RootPathItem) = New ObservableCollection(Of RootPathItem)
	''' <summary>
	''' Roots for sync endpoint clients, loaded or imported; they are saved, cancelled and sorted
	''' with m_RootPaths but validated on their own tab.
	''' </summary>
	Private m_SyncEndpointRootPaths As ObservableCollection(Of RootPathItem) = New ObservableCollection(Of RootPathItem)
	''' <summary>
	''' Backup roots keyed by RootPathId; only LoadRoots fills this map, and it takes no part in
	''' sorting, saving or change tracking here.
	''' </summary>
	Private m_BackupRootPaths As New Dictionary(Of Guid, RootPathItem)
	''' <summary>
	''' Saved roots removed in the UI but not yet written; ApplyUpdates saves their deletion,
	''' DbUpdateCompleted clears the list and CancelUpdates puts them back.
	''' </summary>
	Private m_DeletedRootPaths As List(Of RootPathItem) = New List(Of RootPathItem)

	''' <summary>
	''' Source and destination roots of a SQL protection job; CreateDefaultSQLRoots creates them for
	''' a new job and SetSQLRoots recovers them from IsSourcePath.
	''' </summary>
	Private m_SourceSQLPath As RootPathItem = Nothing
	Private m_DestSQLPath As RootPathItem = Nothing

	''' <summary>
	''' Synthetic root with an empty Guid that stands for all endpoint clients; LoadRoots creates it
	''' once and GetRootByRootId returns it for Guid.Empty.
	''' </summary>
	Private m_SyncEndpointRootForSource As RootPathItem = Nothing

	''' <summary>
	''' Destinations chosen in the restore wizard; they move into m_RootPaths only when
	''' DbUpdateCompleted runs after a save.
	''' </summary>
	Private m_RestoreDestPaths As ObservableCollection(Of RootPathItem) = New ObservableCollection(Of RootPathItem)

	''' <summary>
	''' Parent job cast from ParentFolder in the constructor; the wizard, restore and status checks
	''' all read it.
	''' </summary>
	Private m_ParentJob As DesktopJobItem = Nothing
	Private m_LastBkupRootNumber As Short = 0

	Public ReadOnly Property AllowBackupColumns As Boolean
		Get
			' Backup columns show only when editing a job outside a wizard and when the job is not
			' a restore.
			Return Not m_ParentJob.AsWizard AndAlso Not m_ParentJob.IsRestore
		End Get
	End Property

	Public ReadOnly Property JobStatus As MELRADEXEnums.JobObjectStatus
		Get
			Return m_ParentJob.Status
		End Get
	End Property

	Public ReadOnly Property WizardOnlyVisibility As Visibility
		Get
			' Wizard-only elements are visible while the parent job runs as a wizard and collapsed
			' otherwise.
			If m_ParentJob.AsWizard Then
				Return Visibility.Visible
			Else
				Return Visibility.Collapsed
			End If
		End Get
	End Property

#Region " New Operators and Initializers "
	' ***************************************************************************
	' Routine:  RootPathSet (New)
	'
	' Inputs: Parent Folders, Job Id and the Job Type Flags
	'
	' Description: Now Modified for the getting called only from the database Initializer
	'
	' ***************************************************************************
	Public Sub New(ByVal ParentDesktopFolder As DesktopFolder, _
	  ByVal ParentFolder As TreeObjectItem, _
	  ByVal JobId As Integer, _
	  ByVal IsSyncEndpointJob As Boolean, _
	  ByVal IsSQLProtection As Boolean)
		Dim EnterExitTraceLev As Integer

		Try
			' Each routine brackets its work with MELRADEXEnter and MELRADEXExit, with the exit in
			' Finally, so the trace level is restored even when an exception escapes.
			EnterExitTraceLev = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name)
			'
			m_AsWizard = ParentFolder.AsWizard
			'
			Me.FolderType = TreeObjectType.RootSet
			Me.ParentDesktopFolder = ParentDesktopFolder
			Me.ParentFolder = ParentFolder
			' This cast throws for any folder that is not a DesktopJobItem; the catch below
			' records the error and rethrows it, so no half-built set is returned.
			m_ParentJob = CType(ParentFolder, DesktopJobItem)
			IsSqlProtectionObject = IsSQLProtection
			IsSyncEndpointObject = IsSyncEndpointJob
			m_DesktopFolderId = ParentDesktopFolder.DesktopFolderId
			m_JobId = JobId
			Me.Permissions = ParentFolder.Permissions
			MustRaiseParentHasChanges = True
			' **********************************************************************
			' Please go to the Subs SetOriginalValues, LoadTreeObject, and CancelUpdates and make Sure they are all consistent
			' **********************************************************************
			Call SetOriginalValues(True, False)
			' LoadRoots opens its own database context, so every construction reads the job's root
			' rows once.
			Call LoadRoots()
			'
		Catch ex As Exception
			SPI_AssertErrAttach(ex, "", "")
			Throw
		Finally
			cSPI.MELRADEXExit(EnterExitTraceLev)
		End Try

	End Sub
	'
#End Region
#Region " Properties "

	Public ReadOnly Property ParentJob As DesktopJobItem
		Get
			Return CType(ParentFolder, DesktopJobItem)
		End Get
	End Property

	Public ReadOnly Property RootPaths As ObservableCollection(Of RootPathItem)
		Get
			Return m_RootPaths
		End Get
	End Property

	Public ReadOnly Property SyncEndpointRootPaths As ObservableCollection(Of RootPathItem)
		Get
			Return m_SyncEndpointRootPaths
		End Get
	End Property

	Public ReadOnly Property BackupRootPaths As Dictionary(Of Guid, RootPathItem)
		Get
			Return m_BackupRootPaths
		End Get
	End Property

	''' <summary>
	''' Returns the first root in sorted order, or Nothing for an empty set. AddNewRoot raises a
	''' change for this property on endpoint jobs because a new root can sort first.
	''' </summary>
	Public ReadOnly Property LPServerRootPath As RootPathItem
		Get
			If m_RootPaths.Count = 0 Then
				Return Nothing
			Else
				Return m_RootPaths(0)
			End If
		End Get
	End Property

	Public ReadOnly Property RestoreDestPaths As ObservableCollection(Of RootPathItem)
		Get
			Return m_RestoreDestPaths
		End Get
	End Property

	Public ReadOnly Property SyncEndpointRootForSource As RootPathItem
		Get
			Return m_SyncEndpointRootForSource
		End Get
	End Property

	Public ReadOnly Property PotentialSourceRoots As RootPathItem()
		Get
			If IsSyncEndpointObject Then
				' VB array bounds are upper indexes, so rpa has Count + 1 slots. Slot 0 holds the
				' synthetic endpoint-clients root and the real roots are copied from slot 1; for
				' example, two roots give a three-element array.
				Dim rpa(RootPaths.Count) As RootPathItem
				rpa(0) = m_SyncEndpointRootForSource
				RootPaths.ToArray.CopyTo(rpa, 1)
				Return rpa

			ElseIf IsSureSyncObject Then
				' SureSync restore jobs offer only archive paths as sources, while other SureSync
				' jobs offer only non-archive roots.
				If m_ParentJob.IsRestore Then
					Return (From fn In RootPaths Where fn.IsArchivePath).ToArray
				Else
					Return (From fn In RootPaths Where Not fn.IsArchivePath).ToArray
				End If

			Else
				' An upper bound of -1 gives an empty array rather than Nothing, so callers can
				' enumerate the result without a null check.
				Return New RootPathItem(-1) {}
			End If
		End Get
	End Property
	'
	Public ReadOnly Property JobId() As Integer
		Get
			Return m_JobId
		End Get
	End Property
	'
	Public ReadOnly Property RootSetId() As Integer
		Get
			Return m_RootSetId
		End Get
	End Property


	Public ReadOnly Property HasArchivePaths As Boolean
		Get
			' True once any ordinary root is an archive path; restore destinations and endpoint
			' roots are not counted.
			Return (From fn In m_RootPaths Where fn.IsArchivePath).Count <> 0
		End Get
	End Property

	Public ReadOnly Property SourceSQLRootPath As RootPathItem
		Get
			Return m_SourceSQLPath
		End Get
	End Property

	Public ReadOnly Property DestSQLRootPath As RootPathItem
		Get
			Return m_DestSQLPath
		End Get
	End Property

	Public Property IsEnabled As Boolean
		Get
			Return m_IsEnabled
		End Get
		Set(ByVal Value As Boolean)
			' Validation and change notification run only on a real change, so setting the same
			' value again raises nothing.
			If m_IsEnabled <> Value Then
				m_IsEnabled = Value
				Call ValidateProperty("IsEnabled")
				Call OnPropertyChanged("IsEnabled", False, False)
			End If
		End Set
	End Property

#End Region
#Region " ApplyUpdates - Update Database "
	' ***************************************************************************
	' Routine:  ApplyUpdates
	'
	' Inputs: PassedContext - Optional Database Context
	'
	' Description: This Sub is used to Write Object Changes to the Database
	'
	' ***************************************************************************
	Public Overrides Sub ApplyUpdates(Optional ByVal PassedContext As SureSyncEntities = Nothing)
		Dim EnterExitTraceLev As Integer
		Dim PassedDBContext As SureSyncEntities
		Dim ErrMsg As StringBuilder

		Try
			EnterExitTraceLev = cSPI.MELRADEXEnter(ModuleName & ".ApplyUpdates")
			' Set the Incoming Context
			PassedDBContext = DirectCast(PassedContext, SureSyncEntities)
			'
			' Perform Table DB Writes - Create a Context if Null was Passed
			If PassedDBContext Is Nothing Then
				' When no context is passed, one is created here, saved below and disposed in
				' Finally. A context supplied by the caller is left open and unsaved for the
				' caller to commit.
				PassedDBContext = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
			End If
			'
			If m_PropertiesWithErrors.Count Then
				' Any pending property error stops the save before anything is written: the user
				' sees the error text and the errors are raised again for the bound controls.
				ErrMsg = New StringBuilder(SPI_Msg(5919) & vbNewLine, 1024)
				ErrMsg.AppendFormat("{0}" & vbNewLine, [Error])
				Call g_WPFThemes.DisplayAlert(ErrMsg.ToString, Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
				Call RaisePropChngOnChangedPropertyErrors()
				Return
			End If
			'
			Dim ItUpdates As Boolean = False
			' Walk the Collection Calling the Updates if necessary for Each TreeObject
			For Each objRootPath As RootPathItem In m_RootPaths
				If objRootPath.IsDeleted Then
					ItUpdates = True
				ElseIf objRootPath.HasChanges Then
					' Only saved roots whose path changed are checked for history, because a new
					' root cannot have file history tied to an old path.
					If Not objRootPath.IsNewItem AndAlso objRootPath.PathNameChanged Then
						' We have renamed the Root, do we use the History
						Dim HasHistory As Boolean = WelreRix.EntityHelper.ExecuteLinqQuery(Of Boolean)(
						 Function() PassedDBContext.FileHistories.AsNoTracking _
						   .Where(Function(r) r.RelationId = JobId AndAlso r.RootPathId = objRootPath.RootPathRow.RootPathId).Select(Function(r) True).FirstOrDefault,
						   "HasHistory")

						' Defaults to purging, so when no history rows exist for this job and
						' root, the history delete request is still queued without asking the
						' user.
						Dim DeleteHistory As Boolean = True
						If HasHistory Then
							DeleteHistory = Globals.g_WPFThemes.DisplayConfirm("You have changed a root path for a job that uses saved history. " _
							   & "Do you want to purge existing history?" & vbNewLine & vbNewLine _
							   & "Click ""Yes"" to delete existing history or ""No"" to use existing history for the renamed path. ",
							   Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True)
						End If

						' The request clears history only: DeleteJob and DeleteRootPath are False,
						' so the job and the root row both stay.
						If DeleteHistory Then
							' Queue the Delete History and the Root Database Updates
							Dim DelReq As New DeleteJobRequest With {.DeleteJob = False, .DeleteRootPath = False, .RelationId = objRootPath.JobId,
							  .RootPathId = objRootPath.RootPathRow.RootPathId}
							cSyncDBAccess.QueueDeleteJobRequest(DelReq)
						End If
					End If
					' Perform Standard Object Changes
					Call objRootPath.ApplyUpdates(PassedDBContext)
					ItUpdates = True
				End If
			Next

			' Endpoint roots are saved only when changed, but any endpoint root in the list sets
			' ItUpdates.
			For Each objRootPath As RootPathItem In m_SyncEndpointRootPaths
				If objRootPath.HasChanges Then
					Call objRootPath.ApplyUpdates(PassedDBContext)
				End If
				ItUpdates = True
			Next

			' Restore destinations are saved when changed but do not set ItUpdates on their own.
			For Each UpdRootPath In m_RestoreDestPaths
				If UpdRootPath.HasChanges Then
					Call UpdRootPath.ApplyUpdates(PassedDBContext)
				End If
			Next

			' Process the Deleted Root Paths Also
			For Each objRootPath As RootPathItem In m_DeletedRootPaths
				' Queue a Delete Root Path for the SureSync Service to Delete the Root Path
				If Not m_AsWizard Then
					' Queue the Delete History and the Root Database Updates
					Dim DelReq As New DeleteJobRequest With {.DeleteJob = False, .DeleteRootPath = False, .RelationId = objRootPath.JobId,
					  .RootPathId = objRootPath.RootPathRow.RootPathId}
					' In wizard mode no delete request is queued; the item's own ApplyUpdates
					' still runs for every pending deletion.
					cSyncDBAccess.QueueDeleteJobRequest(DelReq)
				End If
				Call objRootPath.ApplyUpdates(PassedDBContext)
				ItUpdates = True
			Next
			'
			If IsSureSyncObject Then
				' The license is verified again before the used and licensed counts below are
				' read.
				Call Globals.cSyncLicense.VerifyLicense(False, True)
				Dim LicMessage As String = ""
				If Globals.cSPILicense.PrimaryProductId = ProductIds.ProductID_SureSync Then
					With Globals.cSPILicense.LicenseSummaries(ProductIds.ProductID_SureSync)
						' With no server licenses but some workstation licenses, up to two used
						' servers are allowed. Otherwise the message appears once used servers
						' exceed licensed servers; for example, 3 licensed and 4 used gives the
						' message.
						If .Servers = 0 AndAlso .Workstations > 0 Then
							If .UsedServers > 2 Then
								LicMessage = SPI_Msg(55)
							End If
						Else
							If .UsedServers > .Servers Then
								LicMessage = SPI_Msg(1284, .Servers.ToString)
							End If
						End If
					End With
				End If
				' Workstation - One Server and a Bunch of Clients
				If Len(LicMessage) > 0 Then
					' The extra message parts are appended only when a license message was
					' produced above.
					LicMessage &= SPI_Msg(1285) & SPI_Msg(5258) & SPI_Msg(5259)
				End If

				'
				If Globals.g_SelectedRibbonTab = MainWindow.SelectedTabType.SureSync AndAlso _
				  Globals.cSPILicense.LicenseSummary(ProductIds.ProductID_SureSync).Servers = 0 _
					AndAlso Globals.cSPILicense.LicenseSummary(ProductIds.ProductID_SureSync).Workstations > 0 Then
					' We have a Workstation Machine - Did the User add a Root on this Machine
					Dim ServerName As String = MachineName.LocalMachine.ComputerName
					' Counts at most one: the loop stops at the first non-deleted root that has no
					' agent (AgentId 0) or whose server is the local server, so LocalRoots ends as
					' 0 or 1.
					Dim LocalRoots As Integer = 0
					For Each rp As RootPathItem In Me.m_RootPaths
						If Not rp.IsDeleted Then
							If rp.AgentId = 0 Then
								LocalRoots += 1
								Exit For
							Else
								If ServerSet.Item(rp.ServerId) Is ServerSet.LocalServer Then
									LocalRoots += 1
									Exit For
								End If
							End If
						End If
					Next
					' The missing-local-root alert is a warning only; the save continues.
					If LocalRoots = 0 Then
						Call g_WPFThemes.DisplayAlert("No Local Root on a " & _
						  cSPI.ProductName & " Solo/Client Workstation.  You will not be licensed to protect this machine. " & SPI_Msg(5261) & SPI_Msg(5258),
						   Nothing, Nothing, WindowStartupLocation.CenterOwner, SPI_Msg(1290), 400)
					End If
				End If
			End If

			' Server changes go through ServerSet.UpdateDatabase, which is passed Nothing rather
			' than this method's context.
			If ServerSet.HasChanges Then
				' Perform any Server Updates if Found
				Call ServerSet.UpdateDatabase(Nothing)
			End If

			' Update the Rules Object
			For Each rp As DesktopRuleItem In m_ParentJob.Rules
				' Each rule rebuilds its rule paths from the current roots before it is saved, so
				' the rules reflect the roots added and removed in this save.
				Call rp.CreateRulePaths
				Call rp.ApplyUpdates(PassedDBContext)
			Next

			' Are we Updating Immediately
			If ItUpdates AndAlso PassedContext Is Nothing Then
				' We are Updating Here - We did not Pass a Context
				Call cSyncDBAccess.SaveChanges(PassedDBContext)
				'
				' Reset the Hash and Set params
				Call DbUpdateCompleted(UpdateType.Update, False)
			End If

			' Change notification is raised even when nothing was saved here, so the UI reads
			' HasChanges again after every call.
			RaiseHasChanges()
			'
		Catch ex As Exception
			Call g_WPFThemes.DebugNotify(ex, Nothing, "", "")
			Throw
		Finally
			' Only a context created inside this method is disposed; the disposal runs on both the
			' error and the normal path.
			If PassedContext Is Nothing Then
				Call PassedDBContext.Dispose()
				PassedDBContext = Nothing
			End If
			cSPI.MELRADEXExit(EnterExitTraceLev)
		End Try

	End Sub
	'
#End Region
#Region " Database Events "

	''' <summary>
	''' Resets only items that still report changes. Changed restore destinations are then moved
	''' into m_RootPaths, so after a restore wizard save they appear as ordinary roots. The wizard
	''' flag, pending deletes and change hash are cleared, the lists are sorted again and the
	''' original values are reset.
	''' </summary>
	Public Overrides Sub DbUpdateCompleted(ByVal UpdatePerformed As UpdateType, Optional ByVal SkipObjectChanges As Boolean = False)

		' Root Paths
		For Each objRootPath As RootPathItem In m_RootPaths
			If objRootPath.HasChanges Then
				Call objRootPath.DbUpdateCompleted(UpdatePerformed, False)
			End If
		Next

		' Root Paths
		For Each objRootPath As RootPathItem In m_SyncEndpointRootPaths
			If objRootPath.HasChanges Then
				Call objRootPath.DbUpdateCompleted(UpdatePerformed, False)
			End If
		Next

		For Each objRootPath As RootPathItem In m_RestoreDestPaths
			If objRootPath.HasChanges Then
				Call objRootPath.DbUpdateCompleted(UpdatePerformed, False)
				' Destinations are moved before m_RestoreDestPaths is cleared below; doing the
				' steps in the other order would lose them.
				m_RootPaths.Add(objRootPath)
			End If
		Next

		'
		m_AsWizard = False
		m_RestoreDestPaths.Clear()
		' Set the Object not has Deletes or Changes
		m_DeletedRootPaths.Clear()
		' Clearing the change hash together with the pending deletes leaves the set reporting no
		' changes of its own.
		m_ChangedHash.Clear()
		'
		SortRootPaths()
		'
		' Set the Original Values
		Call SetOriginalValues(False, False)
	End Sub
	'
#End Region
#Region " Delete "
	' ***************************************************************************
	' Routine:  Delete
	'
	' Inputs: ForceDelete, PassedContext
	'
	' Description: Deletes the Database Object either Logically or Physically
	'
	' ***************************************************************************
	Public Overrides Function DeleteItem(Optional ByVal ForceDelete As Boolean = False, Optional ByVal PassedContext As SureSyncEntities = Nothing) As Boolean
		Dim EnterExitTraceLev As Integer
		Dim CkOK As Boolean = False

		Try
			EnterExitTraceLev = cSPI.MELRADEXEnter(ModuleName & ".DeleteItem")
			'
			If Not IsSureSyncObject Then
				' Root Paths
				For Each objRootPath As RootPathItem In m_RootPaths
					' Every root is marked deleted with the passed context and kept in
					' m_DeletedRootPaths, so the deletions are written on the next ApplyUpdates.
					' For SureSync sets nothing is changed and False is returned.
					Call objRootPath.DeleteItem(False, PassedContext)
					m_DeletedRootPaths.Add(objRootPath)
				Next
				' The list is emptied after the loop rather than inside it, because removing items
				' from a collection during For Each enumeration throws.
				m_RootPaths.Clear()
				Call OnPropertyChanged("RootPaths", True, False)
				' Set that the Delete is Completed
				CkOK = True
			End If
			'
		Catch ex As Exception
			Call g_WPFThemes.DebugNotify(ex, Nothing, "", "")
			Throw
		Finally
			cSPI.MELRADEXExit(EnterExitTraceLev)
		End Try
		'
		Return CkOK
	End Function
	'
	Public Overrides ReadOnly Property HasChanges() As Boolean
		Get
			Dim CkHasChanges As Boolean = MyBase.HasChanges

			' Pending deletions alone count as a change; otherwise each list is scanned until its
			' first changed item.
			CkHasChanges = (m_DeletedRootPaths.Count <> 0)
			' Walk the Collection Calling the Updates if necessary for Each TreeObject
			If Not CkHasChanges Then
				' Check the Root Path Collection
				For Each rp As RootPathItem In m_RootPaths
					CkHasChanges = rp.HasChanges
					If CkHasChanges Then
						Exit For
					End If
				Next
			End If

			If Not CkHasChanges Then
				' Check the Root Path Collection
				For Each rp As RootPathItem In m_SyncEndpointRootPaths
					CkHasChanges = rp.HasChanges
					If CkHasChanges Then
						Exit For
					End If
				Next
			End If

			If Not CkHasChanges Then
				' Check the Root Path Collection
				For Each rp As RootPathItem In m_RestoreDestPaths
					CkHasChanges = rp.HasChanges
					If CkHasChanges Then
						Exit For
					End If
				Next
			End If

			Return CkHasChanges
		End Get
	End Property

	Public ReadOnly Property NeedReScan As Boolean
		Get
			' True if any root in any of the three lists needs a rescan; each list is checked even
			' after an earlier hit, which does not change the result.
			Dim ItNeedsScan As Boolean = False
			For Each rp As RootPathItem In m_RootPaths
				If rp.NeedReScan Then
					ItNeedsScan = True
					Exit For
				End If
			Next

			For Each rp As RootPathItem In m_SyncEndpointRootPaths
				If rp.NeedReScan Then
					ItNeedsScan = True
					Exit For
				End If
			Next

			For Each rp As RootPathItem In m_RestoreDestPaths
				If rp.NeedReScan Then
					ItNeedsScan = True
					Exit For
				End If
			Next

			Return ItNeedsScan
		End Get
	End Property

	Public Overrides ReadOnly Property HasErrors() As Boolean
		Get
			' Only the base errors, ordinary roots and endpoint roots are checked; restore
			' destinations are not.
			Dim CkHasErrors As Boolean = MyBase.HasErrors
			' Walk the Collection Calling the Updates if necessary for Each TreeObject
			If Not CkHasErrors Then
				' Check the Root Path Collection
				For Each rp As RootPathItem In m_RootPaths
					CkHasErrors = rp.HasErrors
					If CkHasErrors Then
						Exit For
					End If
				Next
			End If

			If Not CkHasErrors Then
				' Check the Root Path Collection
				For Each rp As RootPathItem In m_SyncEndpointRootPaths
					CkHasErrors = rp.HasErrors
					If CkHasErrors Then
						Exit For
					End If
				Next
			End If

			Return CkHasErrors
		End Get
	End Property
#End Region
#Region " Methods "

#Region " Run Wizard Method "
	''******************************
	''
	'' Routine: RunWizard
	''
	'' Remarks:  Not supported for a Root Path Set
	''
	''******************************
	Public Overrides Function RunWizard(ByRef WizNav As WizardNavigation) As Object
		'
		Throw New NotSupportedException()
		'
	End Function
#End Region
#Region " SetOriginalValues - Initializes Objects Original Values "
	''******************************
	''
	'' Routine:  SetOriginalValues
	'' Inputs:  IsNewItem, RaiseChangeEvents
	'' Output:  None
	''
	'' Remarks:  Initializes/ReInitializes the Contents of the Hash Table
	''
	''******************************
	Protected Overrides Sub SetOriginalValues(Optional ByVal IsNewItem As Boolean = False, Optional ByVal RaiseChangeEvents As Boolean = False)
		Dim EnterExitTraceLev As Integer
		'
		Try
			' The set keeps no scalar original values of its own, so initializing only empties
			' both hashes; IsNewItem and RaiseChangeEvents have no effect here.
			EnterExitTraceLev = cSPI.MELRADEXEnter(ModuleName & ".SetOriginalValues")
			'
			' ****************************
			' Add new Item Settings - Only occurs when the Object is Added for the 1st time
			m_OriginalHash.Clear()
			m_ChangedHash.Clear()
			'
		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
			Throw
		Finally
			cSPI.MELRADEXExit(EnterExitTraceLev)
		End Try
	End Sub
	'
#End Region
#Region " UpdateFolderItem - Update Set from Path "
	''' <summary>
	''' This Method is the base class abstract for saving Set Info
	''' </summary>
	Public Overrides Function UpdateFolderItem(ByVal ArgClass As ObjectChange) As TreeObjectItem
		' Sets are not updated through this base-class path, so the call throws.
		Throw New NotSupportedException()
	End Function
	'
#End Region
#Region " ValidateInput - Validates All Property "
	' ***************************************************************************
	' Routine: ValidateInput
	'
	' Inputs: UITabType - The Tab to Validate
	'
	' Description: Calls each Property to Validate their Input
	'
	' ***************************************************************************
	Public Overrides Sub ValidateInput(ByVal UITabType As UIPropertyTabs)
		Dim EnterExitTraceLev As Integer
		'
		Try
			EnterExitTraceLev = cSPI.MELRADEXEnter(ModuleName & ".ValidateInput")
			'
			If UITabType = UIPropertyTabs.None OrElse
			   UITabType = UIPropertyTabs.JobRootPaths Then
				'
				Call UpdatePropertyError("RootPaths", "")
				' The RootPaths error is cleared first so a problem that has been fixed leaves no
				' stale message. An endpoint or SureSync set with no roots gets an error;
				' otherwise the overlap check runs.
				If IsSyncEndpointObject Then
					If RootPaths.Count = 0 Then
						UpdatePropertyError(SPI_Msg(6034), SPI_Msg(6035))
					Else
						' Validate Root Paths
						Call ValidateRootPaths()
					End If
				ElseIf IsSureSyncObject Then
					' An empty SureSync set keeps its error and skips the overlap check.
					If RootPaths.Count = 0 Then
						' An empty SureSync set keeps the error set here.
						Call UpdatePropertyError("RootPaths", SPI_Msg(6411))
					Else
						' Validate Root Paths
						Call ValidateRootPaths()
					End If
				End If
			End If

			' The restore tabs check only that something is present: at least one source root, or
			' at least one destination.
			If UITabType = UIPropertyTabs.RestoreSource Then
				Call UpdatePropertyError("RootPaths", "")
				If m_RootPaths.Count = 0 Then
					Call Me.UpdatePropertyError("RootPaths", "You must specify one Archive Path as the source of your Restore.")
				End If
			ElseIf UITabType = UIPropertyTabs.RestoreDestination Then
				Call UpdatePropertyError("RestoreDestPaths", "")
				If m_RestoreDestPaths.Count = 0 Then
					Call Me.UpdatePropertyError("RestoreDestPaths", "You must specify at least one path as the destination for your Restore.")
				End If
			End If
			

			If UITabType = UIPropertyTabs.None OrElse
			   UITabType = UIPropertyTabs.SyncEndpointRootPaths Then
				' Endpoint sets need at least one endpoint root; for any other set this error is
				' cleared.
				If IsSyncEndpointObject AndAlso m_SyncEndpointRootPaths.Count = 0 Then
					UpdatePropertyError("SyncEndpointRootPaths", SPI_Msg(6037))
				Else
					UpdatePropertyError("SyncEndpointRootPaths", "")
				End If
			End If
			'
		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
			Throw
		Finally
			cSPI.MELRADEXExit(EnterExitTraceLev)
		End Try
	End Sub

	''' <summary>
	''' Runs the overlap check only when the set has changes, so an unchanged job never prompts;
	''' restore jobs never prompt either.
	''' </summary>
	Private Sub ValidateRootPaths()
		Dim EnterExitTraceLev As Integer
		Dim OverRoots As String = ""
		'
		Try
			EnterExitTraceLev = cSPI.MELRADEXEnter(ModuleName & ".ValidateRootPaths")
			'
			Call UpdatePropertyError("RootPaths", "")
			'
			If HasChanges Then
				' Ensure Root Paths do not Overlap each Other and check for Root Paths Used Successively in Other Jobs
				OverRoots = OverlappingRoots()
				' OverlappingRoots returns only the names of other jobs that share destinations.
				' Overlaps inside this job are set as a property error there and come back as an
				' empty string. The user may accept the sharing; declining turns the job list into
				' a property error, which blocks ApplyUpdates.
				If Len(OverRoots) > 0 AndAlso Not m_ParentJob.IsRestore Then
					OverRoots = vbNewLine & OverRoots
					If Not g_WPFThemes.DisplayConfirm(SPI_Msg(5246) & OverRoots & vbNewLine & SPI_Msg(1177) & vbNewLine & vbNewLine & SPI_Msg(1178),
					  Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True) Then
						UpdatePropertyError(SPI_Msg(6034), String.Format(SPI_Msg(6038), OverRoots))
					End If
				End If
			End If

		Catch ex As Exception
			' Errors are reported but not rethrown, so ValidateInput goes on to the remaining
			' checks.
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
		Finally
			cSPI.MELRADEXExit(EnterExitTraceLev)
		End Try
	End Sub

#End Region
#Region " ValidateProperty - Validates Single Property "
	''******************************
	''
	''' <summary>This Sub Validates the Input for the Property Passed in</summary>
	''' <param name="PropName">Property Name to Validate Input</param>
	Protected Overrides Sub ValidateProperty(ByVal PropName As String)
	End Sub
	'
#End Region
#Region " LoadRoots - Load Root Path Records "
	Public Sub LoadRoots()
		Dim EnterExitTraceLev As Integer
		Dim RootDB As List(Of RootPath) = Nothing

		Try
			EnterExitTraceLev = cSPI.MELRADEXEnter(ModuleName & ".LoadRoots")
			'
			m_RootPaths.Clear()
			' Both lists are emptied before the query, so repeated loads replace their contents
			' instead of appending to them.
			m_SyncEndpointRootPaths.Clear()
			'
			Using PassedDBContext As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
				'
				RootDB = WelreRix.EntityHelper.ExecuteLinqQuery(Of List(Of RootPath))(
				  Function() PassedDBContext.RootPaths.AsNoTracking _
				  .Where(Function(r) r.RelationId = m_JobId AndAlso (r.Flags And RootPathFlags.FK_Rootset_SyncEndpoint) = 0 AndAlso (r.Flags And RootPathFlags.BackupPath) = 0) _
				  .Select(Function(r) r).ToList, "RelationJobsRow")
				'
				Dim rp As RootPathItem
				' Loaded rows are split: rows with bit &H10000000 set in Flags go to the endpoint
				' list, backup roots go to m_BackupRootPaths, and the rest go to m_RootPaths.
				For Each rpRow As RootPath In RootDB
					rp = New RootPathItem(rpRow, Me.ParentDesktopFolder, Me, Me.IsSqlProtectionObject, False)
					If (rpRow.Flags And &H10000000) <> 0 Then
						Call m_SyncEndpointRootPaths.Add(rp)
					Else
						If rp.IsBackupPath Then
							Call m_BackupRootPaths.Add(rpRow.RootPathId, rp)
							Continue For
						End If
						Call m_RootPaths.Add(rp)
					End If
				Next
				'
				If IsSyncEndpointObject AndAlso m_SyncEndpointRootForSource Is Nothing Then
					' Created only once per set; its Guid.Empty id is the key GetRootByRootId uses
					' to return it.
					m_SyncEndpointRootForSource = New RootPathItem(ParentDesktopFolder, Me, 0, "SureSync Endpoint Clients", "", "", "", "", 0, 0, Guid.Empty, True)
				End If
				'
				SortRootPaths()
			End Using
			'
		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
			Throw
		Finally
			' Raised in Finally so bound views refresh even when loading fails.
			Call OnPropertyChanged("RootPaths", True, False)
			cSPI.MELRADEXExit(EnterExitTraceLev)
		End Try
	End Sub
	'
#End Region
#Region " RaisePropChngOnChangedPropertyErrors - Exith/Validates Property Error Collection "

	''' <summary>
	'''    This Function is used to Exit/Validate the Error collection
	''' </summary>
	Public Overrides Sub RaisePropChngOnChangedPropertyErrors()
		'
		MyBase.RaisePropChngOnChangedPropertyErrors()
		'
		' Send a Property Changed Event for the Member
		Try
			' Only ordinary roots raise their errors again; endpoint roots and restore
			' destinations are not touched.
			For Each tfi As TreeObjectItem In m_RootPaths
				Call tfi.RaisePropChngOnChangedPropertyErrors()
			Next

		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
		End Try
	End Sub
	'
#End Region
#Region " CreateDefaultSQLRoots - Create Source/Destination Roots "
	Public Sub CreateDefaultSQLRoots()

		Dim EnterExitTraceLev As Integer

		'
		Try
			EnterExitTraceLev = cSPI.MELRADEXEnter(ModuleName & ".CreateDefaultSQLRoots")
			' Both default roots are bound to the local server's id, so without a local server the
			' method throws.
			If ServerSet.LocalServer Is Nothing Then
				Throw New ApplicationException("The local machine is not defined. ")
			End If
			'
			m_SourceSQLPath = New RootPathItem(ParentDesktopFolder, Me, ServerSet.LocalServer.ServerId, "", "", "",
				SPICrypto.Symmetric.TranslateTo("", 1), SPICrypto.Symmetric.TranslateTo("", 2), SQL_DBAuthenticationCodes.Default, JobId, Guid.NewGuid, False)
			' Only the first root is marked as source and the second stays a destination;
			' SetSQLRoots relies on the same split to recover them later.
			m_SourceSQLPath.IsSourcePath = True
			m_RootPaths.Add(m_SourceSQLPath)
			'
			m_DestSQLPath = New RootPathItem(ParentDesktopFolder, Me, ServerSet.LocalServer.ServerId, "", "", "",
				SPICrypto.Symmetric.TranslateTo("", 1), SPICrypto.Symmetric.TranslateTo("", 2), SQL_DBAuthenticationCodes.Default, JobId, Guid.NewGuid, False)
			' Defaults to being a Destination (as Sources have to be Added when Patterns are Added)
			m_RootPaths.Add(m_DestSQLPath)
			'
			SortRootPaths()
			'
		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
			Throw
		Finally
			cSPI.MELRADEXExit(EnterExitTraceLev)
		End Try

	End Sub
#End Region
#Region " RunUpdate - UnDoes All Unsaved Changes "
	Public Overrides Sub CancelUpdates()

		Try
			'
			MyBase.CancelUpdates()
			m_PropertiesWithErrors.Clear()
			' Deleted First
			For Each rp As RootPathItem In m_DeletedRootPaths
				' Deleted items are cancelled and returned to the list they came from first, so
				' the loop below treats them as restored saved items.
				Call rp.CancelUpdates()
				If rp.IsSyncEndpointRoot Then
					m_SyncEndpointRootPaths.Add(rp)
				Else
					Call m_RootPaths.Add(rp)
				End If
			Next
			Call m_DeletedRootPaths.Clear()
			' Reinitialize SubList - This will Eliminate Unsaved Items
			Dim NewRps As New Queue(Of RootPathItem)
			' Walk the Collection Calling the Updates if necessary for Each TreeObject
			For Each rp As RootPathItem In m_RootPaths
				If rp.HasChanges Then
					' New unsaved items are queued instead of removed here, because changing an
					' ObservableCollection during For Each enumeration throws
					' InvalidOperationException. Saved items simply drop their edits.
					If rp.IsNewItem Then
						NewRps.Enqueue(rp)
					Else
						rp.CancelUpdates()
					End If
				End If
			Next
			Dim tRoot As RootPathItem = Nothing
			' The queue is emptied here and then reused for the endpoint list below.
			Do While NewRps.Count
				tRoot = NewRps.Dequeue
				m_RootPaths.Remove(tRoot)
			Loop
			For Each rp As RootPathItem In m_SyncEndpointRootPaths
				If rp.HasChanges Then
					If rp.IsNewItem Then
						NewRps.Enqueue(rp)
					End If
					' Endpoint items are cancelled whether new or not; new ones are also removed
					' after the loop.
					rp.CancelUpdates()
				End If
			Next
			Do While NewRps.Count
				tRoot = NewRps.Dequeue
				m_SyncEndpointRootPaths.Remove(tRoot)
			Loop
			SortRootPaths()

		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
		Finally
			' Error and change notifications are raised in Finally, so the UI refreshes even when
			' the rollback fails partway.
			RaiseHasErrors()
			RaiseHasChanges()
			'
		End Try
	End Sub
#End Region
#Region " AddNewRoot - Used on Adding a New Root to the Job "

	Public Sub AddNewRoot(Optional ByVal IsRestoreSource As Boolean = False)
		Dim EnterExitTraceLev As Integer
		Dim CurErrors As Integer
		Dim BrowseForm As BrowseFolderForm
		Dim Server As MELRADEXServerItem
		Dim agentReg1 As String
		Dim agentReg2 As String

		'
		Try
			EnterExitTraceLev = cSPI.MELRADEXEnter(ModuleName & ".AddNewRoot")

			' The busy message goes to this set while in a wizard and to the main window
			' otherwise; Finally clears the same target.
			If m_AsWizard Then
				Me.BusyTaskMessage = "Adding Root Path..."
			Else
				g_MainWindow.BusyTaskMessage = "Adding Root Path..."
			End If
			Call UpdatePropertyError("RootPaths", "")
			Call OnPropertyChanged("RootPaths", True, False)

			CurErrors = 0
			BrowseForm = New BrowseFolderForm()
			' Show Dialog Centered on Parent Form
			BrowseForm.Owner = System.Windows.Application.Current.MainWindow

			Server = ServerSet.LocalServer()
			' We may be working in the Client Version of the SyncExplorer
			If Server Is Nothing Then
				' Without a local server, the first entry of ServerSet.Servers is used, provided
				' some entry is not Nothing.
				For Each sp As MELRADEXServerItem In ServerSet.Servers
					If Not sp Is Nothing Then
						Server = ServerSet.Servers.First
						Exit For
					End If
				Next
			End If
			agentReg1 = Server.AgentReg1
			agentReg2 = Server.AgentReg2
			' The new root starts with empty path fields, a fresh Guid and this job's id. The
			' browse dialog fills it in, and cancelling the dialog returns before the root is
			' added anywhere.
			Dim rp As New RootPathItem(ParentDesktopFolder, Me, CurErrors, "", "", "", "", "",
			  0, JobId, Guid.NewGuid, False)
			If IsRestoreSource Then
				' Set as an Archive and a Destination
				rp.IsSourcePath = True
				' A restore source is created both as a source path and as an archive path.
				rp.IsArchivePath = True
			End If
			'
			If Not BrowseForm.GetFolder(rp, False, False) Then
				Return
			End If
			rp.ValidateRootPathName()
			'
			' Check the Root Path Validation
			If Not rp.CreateRoot Then
				' A path that does not have to be created is checked on its server. A restore
				' source that fails the check is refused, while any other root is kept only if the
				' user confirms.
				If Not ValidatePath(rp) Then
					If IsRestoreSource Then
						g_WPFThemes.DisplayAlert(SPI_Msg(2718), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
						Return
					Else
						If Not g_WPFThemes.DisplayConfirm(String.Format(SPI_Msg(1194), rp.ObjectName) & SPI_Msg(5234) & SPI_Msg(1178),
						  Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True) Then
							Return
						End If
					End If
				End If
			End If
			' Outside a wizard, an archive root is refused when the set has no archive path yet.
			If rp.IsArchivePath AndAlso Not HasArchivePaths And Not m_ParentJob.AsWizard Then
				g_WPFThemes.DisplayAlert(SPI_Msg(5276) & SPI_Msg(2994) & SPI_Msg(5277), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
				Return
			End If

			' In the restore wizard, roots that are not restore sources become restore
			' destinations and stay out of m_RootPaths until the save; every other root joins
			' m_RootPaths directly.
			If m_ParentJob.IsRestore AndAlso Not IsRestoreSource AndAlso m_ParentJob.AsWizard Then
				' Do not Add the Root Path Set UNLESS Manually Adding
				m_RestoreDestPaths.Add(rp)
			Else
				m_RootPaths.Add(rp)
				' Raise this Event in case we have a LP Server
				If IsSyncEndpointObject Then
					Call OnPropertyChanged("LPServerRootPath", True, False)
				End If
			End If
			SortRootPaths()
			' Every added root, whichever list it joined, is also registered with the parent job's
			' rule set.
			m_ParentJob.RuleSet.AddRootPath(rp)
			'
			RaiseHasChanges()
			'
		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
		Finally
			If m_AsWizard Then
				Me.BusyTaskMessage = ""
			Else
				g_MainWindow.BusyTaskMessage = ""
			End If
			cSPI.MELRADEXExit(EnterExitTraceLev)
		End Try
	End Sub
#End Region
#Region " EditRootPath - Used on Editing a Root Path to the Job "

	''' <summary>
	''' Edits the passed root in place through the browse dialog. If validation fails for a restore
	''' archive path, or the user rejects an unreachable path, the root's edits are cancelled and it
	''' returns to its previous values.
	''' </summary>
	Public Sub EditRootPath(ByVal RootPath As RootPathItem)
		Dim EnterExitTraceLev As Integer
		Dim BrowseForm As BrowseFolderForm

		'
		Try
			EnterExitTraceLev = cSPI.MELRADEXEnter(ModuleName & ".EditRootPath")

			If m_AsWizard Then
				Me.BusyTaskMessage = "Updating Root Path..."
			Else
				g_MainWindow.BusyTaskMessage = "Updating Root Path..."
			End If
			Call UpdatePropertyError("RootPaths", "")
			Call OnPropertyChanged("RootPaths", True, False)

			BrowseForm = New BrowseFolderForm()
			' Show Dialog Centered on Parent Form
			BrowseForm.Owner = System.Windows.Application.Current.MainWindow
			'
			If Not BrowseForm.GetFolder(RootPath, False, False) Then
				Return
			End If
			RootPath.ValidateRootPathName()
			'
			' Check the Root Path Validation
			If Not RootPath.CreateRoot Then
				If Not ValidatePath(RootPath) Then
					If ParentJob.IsRestore AndAlso RootPath.IsArchivePath Then
						g_WPFThemes.DisplayAlert(SPI_Msg(2718), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
						RootPath.CancelUpdates()
						Return
					Else
						If Not g_WPFThemes.DisplayConfirm(String.Format(SPI_Msg(1194), RootPath.ObjectName) & SPI_Msg(5234) & SPI_Msg(1178),
						  Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True) Then
							RootPath.CancelUpdates()
							Return
						End If
					End If
				End If
			End If
			'
			Call OnPropertyChanged("HasArchivePaths", True, False)
			' Change notification is raised only after the edit passes validation or is confirmed;
			' the early returns skip it.
			RaiseHasChanges()
			'
		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
		Finally
			If m_AsWizard Then
				Me.BusyTaskMessage = ""
			Else
				g_MainWindow.BusyTaskMessage = ""
			End If
			cSPI.MELRADEXExit(EnterExitTraceLev)
		End Try
	End Sub
#End Region
#Region " DeleteRootPaths - Deletes all the Root Paths Passed in "
	''' <summary>
	''' Roots are deleted one at a time, so the user confirms each one separately. An element that
	''' is not a RootPathItem makes the cast throw; the catch reports it and the remaining items are
	''' skipped.
	''' </summary>
	Public Sub DeleteRootPaths(ByVal Paths As Object())
		Dim EnterExitTraceLev As Integer

		Try
			EnterExitTraceLev = cSPI.MELRADEXEnter(ModuleName & ".DeleteRootPaths")
			'
			For Each RootPath As RootPathItem In Paths.Cast(Of RootPathItem)()
				Call DeleteRootPath(RootPath)
			Next
			'
		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
		Finally
			cSPI.MELRADEXExit(EnterExitTraceLev)
		End Try
	End Sub
#End Region
#Region " DeleteRootPath - Deletes a Root Path from a Set "

	Public Sub DeleteRootPath(ByVal RootPath As RootPathItem)
		Dim EnterExitTraceLev As Integer

		Try
			EnterExitTraceLev = cSPI.MELRADEXEnter(ModuleName & ".DeleteRootPath")
			'
			Call UpdatePropertyError("RootPaths", "")
			Call OnPropertyChanged("RootPaths", True, False)
			'
			If Not g_WPFThemes.DisplayConfirm(String.Format("Are you sure you want to delete root path {0}? ", RootPath.ObjectName),
			  Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True) Then
				Return
			End If
			' The item leaves the list given by its endpoint flag.
			If RootPath.IsSyncEndpointRoot Then
				m_SyncEndpointRootPaths.Remove(RootPath)
			Else
				m_RootPaths.Remove(RootPath)
			End If
			' New items were never saved, so they are simply dropped. Saved ones are marked
			' deleted and kept until ApplyUpdates or CancelUpdates.
			If Not RootPath.IsNewItem Then
				' Mark the Root Path as Deleted - DB is Not Updated Until the LS Set is Updated
				Call RootPath.DeleteItem(False, Nothing)
				Call m_DeletedRootPaths.Add(RootPath)
			End If
			' Remove from the Rules
			If IsSureSyncObject Then
				' Only SureSync sets remove the root from their rules; other sets leave the rule
				' set untouched.
				m_ParentJob.RuleSet.DeleteRootPath(RootPath)
			End If
			'
			RaiseHasChanges()
			'
		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
		Finally
			cSPI.MELRADEXExit(EnterExitTraceLev)
		End Try
	End Sub
#End Region

#Region " GetNewSyncEndpointRoot - Create a New Root Path for User Definition "
	''' <summary>
	''' Creates an endpoint root with a fresh Guid but adds it to no list; the caller must place it.
	''' If construction fails, Nothing is returned.
	''' </summary>
	Public Function GetNewSyncEndpointPath() As RootPathItem
		Dim EnterExitTraceLev As Integer
		Dim Ret As RootPathItem = Nothing

		Try
			EnterExitTraceLev = cSPI.MELRADEXEnter(ModuleName & ".GetNewSyncEndpointPath")
			'
			Ret = New RootPathItem(ParentDesktopFolder, Me, 0, "", "", "", "",
			   "", 0, JobId, Guid.NewGuid, True)
			'
		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
		Finally
			cSPI.MELRADEXExit(EnterExitTraceLev)
		End Try
		'
		' Return the Object to the Caller
		Return Ret
	End Function
#End Region
#Region " SetSQLRoots - Source/Dest Roots "
	Public Sub SetSQLRoots()
		Try
			' Only SQL protection sets are scanned. In sorted order, the last source root becomes
			' m_SourceSQLPath and the last non-source root becomes m_DestSQLPath; a field keeps
			' its old value when no root of that kind exists.
			If IsSqlProtectionObject Then
				For Each fn As RootPathItem In m_RootPaths
					If fn.IsSourcePath Then
						m_SourceSQLPath = fn
					Else
						m_DestSQLPath = fn
					End If
				Next
			End If

		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
		End Try
	End Sub
#End Region
#Region " GetRootByRootId - Get the Root Path by RootId "
	Public Function GetRootByRootId(ByVal RootPathId As Guid) As RootPathItem
		Dim EnterExitTraceLev As Integer
		Dim ret As RootPathItem = Nothing

		Try
			EnterExitTraceLev = cSPI.MELRADEXEnter(ModuleName & ".GetRootByRootId")
			'
			' An Empty Guid on a Sync Endpoint Job is the Endpoint Clients Source
			If IsSyncEndpointObject AndAlso RootPathId = Guid.Empty Then
				ret = m_SyncEndpointRootForSource
				Return ret
			End If
			' The loop does not stop at a match, so with duplicate ids the last one wins; an
			' unknown id returns Nothing.
			For Each fn As RootPathItem In m_RootPaths
				If fn.RootPathId = RootPathId Then
					ret = fn
				End If
			Next

		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
			Throw
		Finally
			cSPI.MELRADEXExit(EnterExitTraceLev)
		End Try
		Return ret
	End Function
#End Region
#Region " OverlappingRoots - Determine if any Overlapping Roots or Commond Roots Exist "
	''' <summary>
	''' Determines Overlapping Root Paths in the Rooth Path Collection
	''' Return String (If the String is Empty then there is No Overlapping Rules)
	''' </summary>
	Private Function OverlappingRoots() As String
		Dim EnterExitTraceLev As Integer
		Dim RetStr As String = ""
		Dim i As Integer
		Dim j As Integer
		Dim tPathParts As MELRADEXPathInfo = Nothing
		Dim tPathParts2 As MELRADEXPathInfo = Nothing
		Dim s1 As String
		Dim s2 As String

		'
		Try
			EnterExitTraceLev = cSPI.MELRADEXEnter(ModuleName & ".OverlappingRoots")
			'
			' Loop for Local Paths
			For i = 0 To m_RootPaths.Count - 1
				s1 = m_RootPaths(i).ObjectName
				tPathParts = New MELRADEXPathInfo(s1, True, False, 0, m_RootPaths(i).AgentId = 0, 0, "")
				s1 = cSPI.MELRADEX_BackslashAtEnd(tPathParts.UNCPath.ToUpperInvariant, "\")
				For j = i + 1 To m_RootPaths.Count - 1
					s2 = m_RootPaths(j).ObjectName
					tPathParts2 = New MELRADEXPathInfo(s2, True, False, 0, m_RootPaths(j).AgentId = 0, 0, "")
					' Check Overlapping Existance
					s2 = cSPI.MELRADEX_BackslashAtEnd(tPathParts2.UNCPath.ToUpperInvariant, "\")
					' The trailing backslash keeps siblings apart. C:\DATA\ and C:\DATA\SUB\
					' overlap because the second matches the pattern C:\DATA\*, while C:\DATA2\
					' does not match C:\DATA\*.
					If (s1 Like s2 & "*") OrElse (s2 Like s1 & "*") Then
						' An overlap counts when both roots use the same agent, or across agents
						' when the path is UNC or FTP. The property error is set and an empty
						' string is returned at the first such pair.
						If m_RootPaths(i).AgentId = m_RootPaths(j).AgentId Then
							UpdatePropertyError("RootPaths", "Some root paths overlap each other in this job. You cannot have overlapping root paths in the same job. ")
							Return RetStr
						ElseIf s1.StartsWith("\\") OrElse s1.StartsWith("FTP:") Then
							' Check for Overlapping UNC Paths
							UpdatePropertyError("RootPaths", "Some root paths overlap each other in this job. You cannot have overlapping root paths in the same job. ")
							Return RetStr
						End If
					End If
				Next
			Next

			' Check the Rule Options
			If m_ParentJob.RuleSet IsNot Nothing AndAlso m_ParentJob.RuleSet.Rules.Count > 0 Then
				' When rules exist but none saves history, the cross-job check is skipped and an
				' empty string returned; with no rules at all the check still runs.
				Dim HasRestoreDestinations As Boolean = False
				For Each rpr As DesktopRuleItem In m_ParentJob.RuleSet.Rules.Cast(Of DesktopRuleItem)()
					' Check for No History Save and get out
					If rpr.SaveHistory Then
						HasRestoreDestinations = True
						Exit For
					End If
				Next
				If Not HasRestoreDestinations Then
					' No Check Needed
					Return RetStr
				End If
			End If
			' Load all the Rules for this Job User
			Using PassedDBContext As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
				' Loads rows of every other job whose Flags equal exactly DestinationPath, so rows
				' with any additional flag bit are not compared.
				Dim OtherRoots As List(Of RootPath) = WelreRix.EntityHelper.ExecuteLinqQuery(Of List(Of RootPath))(
				  Function() PassedDBContext.RootPaths.AsNoTracking _
					.Where(Function(r) r.Flags = RootPathFlags.DestinationPath AndAlso r.RelationId <> m_JobId) _
				  .Select(Function(r) r).ToList, "OtherRoots")
				For Each rp As RootPath In OtherRoots
					s1 = cSPI.MELRADEX_BackslashAtEnd(rp.Path.ToUpperInvariant, "\")
					tPathParts = New MELRADEXPathInfo(s1, True, False, 0, True, 0, "")
					s1 = cSPI.MELRADEX_BackslashAtEnd(tPathParts.UNCPath.ToUpperInvariant, "\")
					' Each row of another job is compared only with this job's destination roots.
					' The first overlap adds that job's name to the result and moves on to the
					' next row, so a job is listed once for each of its overlapping rows.
					For Each fn As RootPathItem In Me.RootPaths
						If fn.IsDestination Then
							s2 = cSPI.MELRADEX_BackslashAtEnd(fn.ObjectName.ToUpperInvariant, "\")
							tPathParts2 = New MELRADEXPathInfo(s2, True, False, 0, fn.AgentId = 0, 0, "")
							s2 = cSPI.MELRADEX_BackslashAtEnd(tPathParts2.UNCPath.ToUpperInvariant, "\")
							' Check Overlapping Existance
							Dim JobId As Integer = 0
							If (s1 Like s2 & "*") OrElse (s2 Like s1 & "*") Then
								If fn.AgentId = rp.AgentId Then
									JobId = rp.RelationId
								ElseIf s1.StartsWith("\\") OrElse s1.StartsWith("FTP:") Then
									JobId = rp.RelationId
								End If
								If JobId <> 0 Then
									' Get the Name of the Job using the Overlapping Destination
									Dim JobName As String = WelreRix.EntityHelper.ExecuteLinqQuery(Of String)(
									  Function() PassedDBContext.RelationJobs.AsNoTracking _
									  .Where(Function(r) r.RelationId = JobId).Select(Function(r) r.RelationName).FirstOrDefault, "JobName")
									RetStr = RetStr & JobName & vbNewLine
									Exit For
								End If
							End If
						End If
					Next
				Next
			End Using

		Catch ex As Exception
			' Errors are reported and swallowed, and the names gathered so far are returned.
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
		Finally
			cSPI.MELRADEXExit(EnterExitTraceLev)
		End Try
		Return RetStr
	End Function
#End Region
#Region " VerifyAccessiblePath - Sub Validates a Passed in Path Name "

	''' <summary>
	''' Sub Validates a Passed in Path Name
	''' Return  - True if Valid Else False
	''' </summary>
	''' <param name="RootPath">The Root Path to Validate</param>
	''' <returns>True if the Path is Accessible</returns>
	Friend Function ValidatePath(ByVal RootPath As RootPathItem, Optional ByRef SPIEx As MELRADEXException = Nothing) As Boolean
		Dim Ret As Boolean = False
		Dim tService As ComServiceItem = Nothing
		Dim tPathParts As MELRADEXPathInfo = Nothing
		SPIEx = Nothing

		Try
			BusyTaskMessage = SPI_Msg(4544)
			Dim GivenPathU As String = RootPath.ObjectName.ToUpperInvariant
			' FTP, SFTP and FTPS roots are accepted without contacting any service.
			If GivenPathU.StartsWith("FTP://") OrElse GivenPathU.StartsWith("SFTP://") OrElse
			       GivenPathU.StartsWith("FTPS://") Then
				Return True
			End If
			Dim Server As MELRADEXServerItem = ServerSet(RootPath.AgentId)
			tService = Server.ComService
			Dim tEX As MELRADEXException = Nothing
			' If the file service cannot be reached, the user is told and Exit Try leaves Ret
			' False.
			If Not tService.FileIOConnectToService(tEX) Then
				Globals.g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(6412), tService.DisplayName(False)) & vbNewLine &
												vbNewLine & MELRADEXException.MELRADEX_ExceptionMessage(tEX),
												Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
				Exit Try
			End If
			' Expand the Passed Path Name
			tEX = Nothing
			tPathParts = tService.GetFilePathInfo(cSPI.MELRADEX_BackslashAtEnd(RootPath.ObjectName, "\"),
			  False, True, False, 0, Server.NetType,
			  Server.ServerName,
			  Server.PrivilegesNeeded,
			  Server.AgentReg1, Server.AgentReg2,
			  tEX)
			' A path-info error is shown to the user, and the method returns False.
			If tEX IsNot Nothing Then
				Call g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(6413), tService.DisplayName(False), RootPath) &
											  vbNewLine & vbNewLine & MELRADEXException.MELRADEX_ExceptionMessage(tEX),
											  Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
				Exit Try
			End If
			'
			If tPathParts Is Nothing Then
				' When neither path info nor an error comes back, the case is only logged and the
				' method returns False.
				cSPI.cMELRADEXLog.InsertMsg("PathInfo failed to return PathParts and no error set for " & cSPI.MELRADEX_BackslashAtEnd(RootPath.ObjectName, "\"), True, True)
			Else
				If tPathParts.LastError Then
					Call g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(6413), tService.DisplayName(False), RootPath.ObjectName) & vbNewLine &
												 String.Format(SPI_Msg(6414), tPathParts.LastError, SPIBaseW.DecodeAPIError(tPathParts.LastError)),
												 Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
					Exit Try
				End If
				'
				' Query the Path on the Server
				Dim tFileRequest As FileTaskRequest = New FileTaskRequest(1)
				tFileRequest.FileAction = FileTaskRequest.ActionRequests.GetSingleFileInfo
				tFileRequest.IsFolder = True
				tFileRequest.AgentReg1 = Server.AgentReg1
				tFileRequest.AgentReg2 = Server.AgentReg2
				Dim ap As ActionPath = tFileRequest.ActionPaths(0)
				ap.ActionResult = ActionPath.ActionResults.Unknown
				ap.RootPath = tPathParts.FullPath
				ap.AgentReg1 = Server.AgentReg1
				ap.AgentReg2 = Server.AgentReg2
				ap.PathUserId = RootPath.FtpRegister1
				ap.PathPassword = RootPath.FtpRegister2
				ap.ComServerName = Server.ServerName
				ap.RequiredPrivileges = Server.PrivilegesNeeded
				Dim tActionRequest As FileTaskRequest = tService.FileIOFileTaskRequest(tFileRequest, True, 60000)
				' A missing folder fills SPIEx so the caller can show the reason; if the service
				' sent no exception, a generic "does not exist" one is created.
				If tActionRequest.ActionPaths(0).ActionResult = ActionPath.ActionResults.Does_Not_Exist Then
					SPIEx = tActionRequest.ActionPaths(0).ResultEx
					If SPIEx Is Nothing Then
						SPIEx = New MELRADEXException(cSPI, String.Format("The root path {0} does not exist.", RootPath.ObjectName), 0)
					End If
				End If
				' Only a Success result counts; every other result returns False.
				Ret = (tActionRequest.ActionPaths(0).ActionResult = ActionPath.ActionResults.Success)
			End If

		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
		Finally
			tService = Nothing
			' The busy message is cleared in Finally on every exit, including the early Return for
			' FTP paths.
			BusyTaskMessage = ""
		End Try
		'
		Return Ret
	End Function

	''' <summary>
	''' Import the Sync Endpoint Client Root Paths
	''' </summary>
	Public Sub ImportSyncEndpointRoots()
		Dim EnterExitTraceLev As Integer
		Dim EndPointRoots As ImportSyncEndpointClientRoots
		Dim DialogResults As Boolean?
		'
		Try
			EnterExitTraceLev = cSPI.MELRADEXEnter(ModuleName & ".ImportSyncEndpointRoots")
			'
			EndPointRoots = New ImportSyncEndpointClientRoots(m_JobId)
			EndPointRoots.Owner = System.Windows.Application.Current.MainWindow
			DialogResults = EndPointRoots.ShowDialog()
			' A False dialog result leaves the set unchanged.
			If Not DialogResults Then
				Exit Try
			End If
			'
			For Each rpr As RootPath In EndPointRoots.ImportedRoots
				' Imported rows are wrapped as items and added to the endpoint list. HasChanges is
				' raised in Finally even when nothing was imported.
				Dim rp As New RootPathItem(rpr, ParentDesktopFolder, Me, False, False)
				Call Me.m_SyncEndpointRootPaths.Add(rp)
			Next
			SortRootPaths()
			'
		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
		Finally
			' Set that the Root Set has Changes
			Call OnPropertyChanged("HasChanges", True, False)
			cSPI.MELRADEXExit(EnterExitTraceLev)
		End Try
	End Sub
#End Region
#End Region

#Region " Sort Routing "
	''' <summary>
	''' Each list is rebuilt in place, ordered by agent name then stored path, instead of being
	''' replaced. Anything bound to the list properties keeps the same instance, and
	''' LPServerRootPath depends on this order.
	''' </summary>
	Private Sub SortRootPaths()
		Dim tList As List(Of RootPathItem) = (From row In Me.m_RootPaths Order By row.AgentName, row.RootPathRow.Path Select row).ToList
		m_RootPaths.Clear()
		For Each rp As RootPathItem In tList
			m_RootPaths.Add(rp)
		Next
		tList = (From row In Me.m_SyncEndpointRootPaths Order By row.AgentName, row.RootPathRow.Path Select row).ToList
		m_SyncEndpointRootPaths.Clear()
		For Each rp As RootPathItem In tList
			m_SyncEndpointRootPaths.Add(rp)
		Next
		tList = (From row In m_RestoreDestPaths Order By row.AgentName, row.RootPathRow.Path Select row).ToList
		m_RestoreDestPaths.Clear()
		For Each rp As RootPathItem In tList
			m_RestoreDestPaths.Add(rp)
		Next
	End Sub
#End Region
End Class
End Namespace
