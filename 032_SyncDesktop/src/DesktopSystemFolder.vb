Imports System.Collections.ObjectModel
Imports ElvaVo
Imports ZendaTec
Imports WelreRix
Imports QuaroTo
Imports SPICommonSource.cSPI
Imports SyncSQLDBLib
Imports SyncSQLDBLib.SureSyncEntities


Namespace SyncDesktop
''' <summary>
''' A tree node that groups one kind of child under a desktop folder. Its children are loaded on
''' demand and kept in FolderObjects in name order.
''' </summary>
Public Class DesktopSystemFolder : Inherits TreeObjectItem

	Private ModuleName As String = "DesktopSystemFolder"

	Private m_RuleItems As New ObservableCollection(Of DesktopRuleItem) 'This is ok for Rules, Users, and UnAuthClients
	Public Sub New(ByVal ftype As MELRADEXEnums.PropertyPageTypes,
				   ByVal ParentDesktopFolder As DesktopFolder, ByVal EffectiveRights As MELRADEXEnums.PermissionGrantedFlags, Optional ByVal ParentFolder As TreeObjectItem = Nothing)

		Dim Indent As Int32 = 0
		Try
			FolderType = TreeObjectType.SystemFolder 'We are a child of ObjectBase
			SystemFolderType = ftype 'We will set things like name and description params based on property page type
			' The SQL protection and sync endpoint flags are taken from the owning desktop folder.
			IsSqlProtectionObject = ParentDesktopFolder.IsSqlProtectionObject
			IsSyncEndpointObject = ParentDesktopFolder.IsSyncEndpointObject
			Select Case SystemFolderType
				Case MELRADEXEnums.PropertyPageTypes.RealTimeMonitorsPage
					m_ObjectName = "Real-Time Monitors"
					m_ObjectDescription = Trim(SPI_Msg(6003))
				Case MELRADEXEnums.PropertyPageTypes.JobsPage
					m_ObjectName = "Jobs"
					m_ObjectDescription = Trim(SPI_Msg(5227))
				Case MELRADEXEnums.PropertyPageTypes.RestoreJobsPage
					m_ObjectName = "Restore Jobs"
					m_ObjectDescription = Trim(SPI_Msg(5228))
				Case MELRADEXEnums.PropertyPageTypes.SchedulesPage
					m_ObjectName = "Schedules"
					m_ObjectDescription = Trim(SPI_Msg(3007))
				Case MELRADEXEnums.PropertyPageTypes.ServersPage
					m_ObjectName = "Servers"
					m_ObjectDescription = Trim(SPI_Msg(6580))
				Case MELRADEXEnums.PropertyPageTypes.WorkstationsPage
					m_ObjectName = "Workstations"
					m_ObjectDescription = Trim(SPI_Msg(6581))
				Case MELRADEXEnums.PropertyPageTypes.ListenConfigPage
					m_ObjectName = "Listen Configurations"
					m_ObjectDescription = SPI_Msg(6582) + vbNewLine + vbNewLine + SPI_Msg(6583) + SPI_Msg(6584) + SPI_Msg(6585) + SPI_Msg(6586) + SPI_Msg(6587)
				Case MELRADEXEnums.PropertyPageTypes.Connections
					m_ObjectName = "Outbound Connections"
					m_ObjectDescription = "This group lists all outbound connections defined for this machine for connecting to other machines. " + vbNewLine + vbNewLine +
					 "Outbound connections are used to define direct agent to agent connections without having to relay messages through the Scheduler's agent. " +
					 "When no outbound connections are defined to other agents, an agent will attempt to connect via the default access name defined for the target machine. " +
					 "If this connection attempt fails, no error is reported and messages are relayed through the Scheduler's agent."
				Case Else
					m_ObjectName = ""
					m_ObjectDescription = ""
			End Select

			' The folder name goes into ModuleName so its trace lines show which folder they came
			' from. It must follow the Select above, and SPIEnter runs only here, so an earlier
			' failure leaves Indent at 0 for SPIExit.
			ModuleName = $"DesktopSystemFolder[{m_ObjectName}]"
			Dim MethodName As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
			Indent = cSPI.MELRADEXEnter(ModuleName & "." & MethodName, LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal)

			'-------------------------------------------------------------------------------------------------The default for the Base property is Nothing which needed to be re-set.
			'---------------------NOTE: Many System Folders have no properties defined for them!
			UIPropertyControls.Add(UIPropertyTabs.SystemFolderGeneral)

			'```` they may be the SAME
			Me.ParentDesktopFolder = ParentDesktopFolder
			' With no tree parent given, the desktop folder is both parent and owner. The folder
			' id always comes from the owner.
			If ParentFolder Is Nothing Then
				Me.ParentFolder = ParentDesktopFolder
			Else
				Me.ParentFolder = ParentFolder 'SystemFolders may not be children of the ParentDesktopFolder but they always are owned by the ParentDesktopFolder
			End If
			m_DesktopFolderId = ParentDesktopFolder.DesktopFolderId
			Permissions = EffectiveRights
			Select Case ftype
				Case MELRADEXEnums.PropertyPageTypes.RealTimeMonitorsPage
					PathName = "Monitors"
				Case MELRADEXEnums.PropertyPageTypes.JobsPage
					PathName = "Jobs"
				Case MELRADEXEnums.PropertyPageTypes.RestoreJobsPage
					PathName = "Restores"
				Case MELRADEXEnums.PropertyPageTypes.SchedulesPage
					PathName = "Schedules"
				Case MELRADEXEnums.PropertyPageTypes.ServersPage
					PathName = "Servers"
				Case MELRADEXEnums.PropertyPageTypes.WorkstationsPage
					PathName = "Workstations"
				Case MELRADEXEnums.PropertyPageTypes.ListenConfigPage
					PathName = "Listen Configuration"
				Case MELRADEXEnums.PropertyPageTypes.Connections
					PathName = "Connections"
				Case Else
					' This exception is caught below and not rethrown, so the object is still
					' created, with an empty name and PathName left unset.
					Throw New ArgumentException(SPI_Msg(4638), SPI_Msg(4639))
			End Select

		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
		Finally
			cSPI.MELRADEXExit(Indent)
		End Try
	End Sub
	Public Sub LoadJobItems()
		'''' 5. The Jobs and Restores e.g. RelationJob's node.    
		'''' -Children: individual Job items that are in the desktop folder.

		'''' 6. THIS SHOULD BE CALLED BY THE CONTAINER NODE TO PERFORM CO-LOADING FUNCTONS ..
		Dim Indent As Int32 = 0
		Try

			Indent = cSPI.MELRADEXEnter(ModuleName & ".LoadJobItems", LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal)

			' Rows are read without tracking because they only seed tree items and the context is
			' disposed at the end of the Using.
			Using SyncDB As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
				' Jobs are rows with neither the MonitorOnly nor the RestoreJob bit set. Restore
				' jobs need RestoreJob set and MonitorOnly clear, so monitor-only relations appear
				' in neither folder.
				If SystemFolderType = MELRADEXEnums.PropertyPageTypes.JobsPage Then
					'---------------------As in LoadTreeObjects, the UI thread will call this function and ensure that object data is loaded only when the DesktopJobFolder is expanded.
					Dim JobsList As List(Of RelationJob) = EntityHelper.ExecuteLinqQuery(Function() (From r In SyncDB.RelationJobs.AsNoTracking
																									Where r.DesktopFolderId = ParentDesktopFolder.DesktopFolderId AndAlso
																								  		   (r.Flags And (CInt(MELRADEXEnums.SureSyncRelationFlags.MonitorOnly) Or CInt(MELRADEXEnums.SureSyncRelationFlags.RestoreJob))) = 0
																									Order By r.RelationName
																									Select r).ToList, "JobsList")
					For Each RelRow As RelationJob In JobsList
						Dim jobitem As New DesktopJobItem(RelRow, ParentDesktopFolder, Me)
						'---------------------------------------- Note each item is responsible for loading its grandchildren if it is expanded in the treeview
						If (jobitem.Permissions And MELRADEXEnums.PermissionGrantedFlags.Read) Then
							If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Adding '{jobitem.ObjectName}' to '{ObjectName}'.", True, True)
							FolderObjects.Add(jobitem) 'DON't NEED A LOCK HERE - assume that treeview will not expand with nothing in it and only check for existence of lock if there are children
						End If
					Next

				ElseIf SystemFolderType = MELRADEXEnums.PropertyPageTypes.RestoreJobsPage Then
					'---------------------As in LoadTreeObjects, the UI thread will call this function and ensure that object data is loaded only when the DesktopJobFolder is expanded.
					Dim JobsList As List(Of RelationJob) = EntityHelper.ExecuteLinqQuery(Function() (From r In SyncDB.RelationJobs.AsNoTracking
																									  Where r.DesktopFolderId = ParentDesktopFolder.DesktopFolderId AndAlso
																									  (r.Flags And CInt(MELRADEXEnums.SureSyncRelationFlags.RestoreJob)) <> 0 AndAlso
																									  (r.Flags And CInt(MELRADEXEnums.SureSyncRelationFlags.MonitorOnly)) = 0
																									Order By r.RelationName
																									Select r).ToList, "JobsList")
					For Each RelRow As RelationJob In JobsList
						Dim jobitem As New DesktopJobItem(RelRow, ParentDesktopFolder, Me)
						'---------------------------------------- Note each item is responsible for loading its grandchildren if it is expanded in the treeview
						If (jobitem.Permissions And MELRADEXEnums.PermissionGrantedFlags.Read) Then
							If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Adding '{jobitem.ObjectName}' to '{ObjectName}'.", True, True)
							FolderObjects.Add(jobitem) 'DON't NEED A LOCK HERE - assume that treeview will not expand with nothing in it and only check for existence of lock if there are children
						End If
					Next
				End If
			End Using

		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
			' Unlike LoadScheduleItems, a failure here is rethrown to the caller after it is
			' reported.
			Throw
		Finally
			cSPI.MELRADEXExit(Indent)
		End Try
	End Sub
	''' <summary>
	''' The Schedules folder lists Job schedules and the Real-Time Monitors folder lists
	''' RealTimeMonitor schedules. Any other folder type loads nothing.
	''' </summary>
	Public Sub LoadScheduleItems() ' 'There is no need to wait for rules to start with since rules never work properly within the Monitor data structure
		'''' 6. The Sync Schedules node.  Note this will be the same Schedules node as under the Real-Time Monitors node.
		Dim Indent As Int32 = 0
		Try
			Dim MethodName As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
			Indent = cSPI.MELRADEXEnter(ModuleName & "." & MethodName, LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal)

			Using SyncDB As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
				If SystemFolderType = MELRADEXEnums.PropertyPageTypes.SchedulesPage Then
					'---------------------As in LoadTreeObjects, the UI thread will call this function and ensure that object data is loaded only when the DesktopJobFolder is expanded.
					Dim ScheduleList As List(Of Schedule) = EntityHelper.ExecuteLinqQuery(Function() (From r In SyncDB.Schedules.AsNoTracking
																									   Where r.DesktopFolderId = ParentDesktopFolder.DesktopFolderId AndAlso
																											 r.ScheduleType = CByte(MELRADEXEnums.ScheduleTypes.Job)
																									   Order By r.ScheduleName
																									   Select r).ToList, "ScheduleList")

					For Each SchedRow As Schedule In ScheduleList
						Dim SchedItem As New DesktopScheduleItem(SchedRow, ParentDesktopFolder, Me, False)
						If (SchedItem.Permissions And MELRADEXEnums.PermissionGrantedFlags.Read) Then
							If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Adding '{SchedItem.ObjectName}' to '{ObjectName}'.", True, True)
							FolderObjects.Add(SchedItem) 'DON't NEED A LOCK HERE - assume that treeview will not expand with nothing in it and only check for existence of lock if there are children
						End If
					Next
				ElseIf SystemFolderType = MELRADEXEnums.PropertyPageTypes.RealTimeMonitorsPage Then

					Dim ScheduleList As List(Of Schedule) = EntityHelper.ExecuteLinqQuery(Function() (From r In SyncDB.Schedules.AsNoTracking
																									   Where r.DesktopFolderId = ParentDesktopFolder.DesktopFolderId AndAlso
																									   r.ScheduleType = CByte(MELRADEXEnums.ScheduleTypes.RealTimeMonitor)
																									   Order By r.ScheduleName
																									   Select r).ToList, "ScheduleList")

					For Each SchedRow As Schedule In ScheduleList
						Dim SchedItem As New DesktopScheduleItem(SchedRow, ParentDesktopFolder, Me, False)
						If (SchedItem.Permissions And MELRADEXEnums.PermissionGrantedFlags.Read) Then
							If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Adding '{SchedItem.ObjectName}' to '{ObjectName}'.", True, True)
							FolderObjects.Add(SchedItem) 'DON't NEED A LOCK HERE - assume that treeview will not expand with nothing in it and only check for existence of lock if there are children
						End If
					Next
				End If
			End Using

		Catch ex As Exception
			' A failure while loading schedules is reported but not rethrown, so the folder may be
			' left partly filled.
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
		Finally
			cSPI.MELRADEXExit(Indent)
		End Try
	End Sub
	''' <summary>
	''' This rebuilds the list from Globals.ServerSet, not the database, and applies no permission
	''' filter. Only the entry whose ServerId equals SelectServerId is selected, so the default of 0
	''' selects none unless a server has id 0.
	''' </summary>
	Public Sub LoadServersAndWorkStations(Optional ByVal SelectServerId As Integer = 0)
		Try
			FolderObjects.Clear()
			If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Cleared FolderObjects in '{ObjectName}'", True, True)
			' The expanded state is restored after the list is refilled, so rebuilding leaves the
			' node open or closed as it was.
			Dim OrgExpand As Boolean = IsExpanded
			If SystemFolderType = MELRADEXEnums.PropertyPageTypes.ServersPage Then
				For Each ServItem As MELRADEXServerItem In Globals.ServerSet.Servers.OrderBy(Function(fn) fn.ServerName)
					If ServItem.IsServer Then
						Dim si As New ServerItem(ServItem, ParentDesktopFolder, Me)
						si.IsSelected = (si.ServerId = SelectServerId)
						If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Adding '{si.ObjectName}' to '{ObjectName}'.", True, True)
						FolderObjects.Add(si)
					End If
				Next

			Else
				' Every folder type other than Servers takes this branch and lists entries with
				' IsServer False.
				For Each ServItem As MELRADEXServerItem In Globals.ServerSet.Servers.Where(Function(fn) fn.IsServer = False).OrderBy(Function(fn) fn.ServerName)
					Dim si As New ServerItem(ServItem, ParentDesktopFolder, Me)
					si.IsSelected = (si.ServerId = SelectServerId)
					If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Adding '{si.ObjectName}' to '{ObjectName}'.", True, True)
					FolderObjects.Add(si)
				Next
			End If
			IsExpanded = OrgExpand
		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
		End Try
	End Sub

#Region "Base Class Abstract Props "

	Public Property SystemFolderType As MELRADEXEnums.PropertyPageTypes

	''' <summary>
	''' For servers, workstations, listen configurations and connections, this text comes from the
	''' message table, so it can differ from ObjectName.
	''' </summary>
	Public ReadOnly Property FolderName As String
		Get
			Select Case SystemFolderType
				Case MELRADEXEnums.PropertyPageTypes.RealTimeMonitorsPage
					Return "Real-Time Monitors"
				Case MELRADEXEnums.PropertyPageTypes.JobsPage
					Return "Jobs"
				Case MELRADEXEnums.PropertyPageTypes.RestoreJobsPage
					Return "Restore Jobs"
				Case MELRADEXEnums.PropertyPageTypes.SchedulesPage
					Return "Schedules"
				Case MELRADEXEnums.PropertyPageTypes.ServersPage
					Return SPI_Msg(5364) '"SureSync Servers"
				Case MELRADEXEnums.PropertyPageTypes.WorkstationsPage
					Return SPI_Msg(6592) '"SureSync Workstations"
				Case MELRADEXEnums.PropertyPageTypes.ListenConfigPage
					Return SPI_Msg(6595) '"Listen Configurations"
				Case MELRADEXEnums.PropertyPageTypes.Connections
					Return SPI_Msg(6596) '"Outbound Connections"
				Case Else
					Return ""
			End Select
		End Get
	End Property

	Public ReadOnly Property RuleItems As ObservableCollection(Of DesktopRuleItem)
		Get
			Return m_RuleItems
		End Get
	End Property

#End Region

#Region "Run-time Methods"
	'Get the event OR the DB entity object and actually perform the requested changes to this object assumes it has already been saved to the Db
	Public Overrides Function UpdateFolderItem(ByVal ObjectChange As ObjectChange) As TreeObjectItem
		' Applies one change notification to this folder. It returns the added or updated item, Me
		' after a schedule delete, or Nothing when nothing was changed.
		Dim ItemToBeChanged As TreeObjectItem = Nothing
		Dim Indent As Int32 = 0
		Try

			Indent = cSPI.MELRADEXEnter(ModuleName & ".UpdateFolderItem", LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal)


			If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"System DesktopFolderId={DesktopFolderId}, FolderName={ObjectName}{Environment.NewLine}{ObjectChange.ToString}", True, True)
			Select Case SystemFolderType

				Case MELRADEXEnums.PropertyPageTypes.SchedulesPage, MELRADEXEnums.PropertyPageTypes.RealTimeMonitorsPage
					'NOTE: this is being called repeately per monitor - i assume to update the SyncScheduleUmbrellaId in the sub-monitor
					'Extra people in real-time monitors are causing the extra calls WHY
					'Probably the same things is happening in the rules!
					'Only change the data if this schedule has already been loaded. The schedule won't exist if its monitor is not expanded
					'The whole bug is the SAME REASON WE ARE GETTING A SECOND monitor!
					Dim SchedItem As DesktopScheduleItem = Nothing
					' The For Each cast requires this folder to hold only DesktopScheduleItem
					' entries. Any other entry throws, and the exception is reported in the Catch
					' below.
					For Each obj As DesktopScheduleItem In FolderObjects
						If obj.ScheduleId = ObjectChange.ScheduleId Then
							SchedItem = obj
							' Clearing Create sends an already listed schedule down the update
							' path so it is not added twice. The caller's ObjectChange is altered
							' too.
							ObjectChange.Flags = (ObjectChange.Flags And Not ObjectChange.ObjChangeFlags.Create)
							Exit For
						End If
					Next

					If ObjectChange.Flags And ObjectChange.ObjChangeFlags.Create Then
						Using SyncDB As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
							Dim NewSchedRow As Schedule = EntityHelper.ExecuteLinqQuery(Function() (From r In SyncDB.Schedules.AsNoTracking
																									Where r.ScheduleId = ObjectChange.ScheduleId
																									Select r).FirstOrDefault, "NewSchedRow")
							If NewSchedRow Is Nothing Then
								'No need for special code to handle this condition, just log it.
								If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Unable to locate ScheduleRow for SchedId={ObjectChange.ScheduleId}, after creation.", True, True)
							Else
								'Since we have the update, see if the schedule is in the RT Monitors Folder Already (because the other if statement called an update for the folder? 
								Dim RTMonitor As DesktopScheduleItem = ParentDesktopFolder.GetScheduleItem(ObjectChange.ScheduleId)
								If RTMonitor Is Nothing Then
									'Create the Schedule tree object and add it to this system folder (Either the schedule folder or the Monitor Folder
									Dim NewSchedItem As New DesktopScheduleItem(NewSchedRow, ParentDesktopFolder, Me, False)
									InsertFolderObject(NewSchedItem)

									ItemToBeChanged = NewSchedItem
								End If
							End If
						End Using

					ElseIf Not SchedItem Is Nothing Then
						If ObjectChange.Flags And ObjectChange.ObjChangeFlags.Delete Then
							If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Removing '{SchedItem.ObjectName}' from '{ObjectName}'.", True, True)
							FolderObjects.Remove(SchedItem)
							ItemToBeChanged = Me
						Else
							ItemToBeChanged = SchedItem.UpdateFolderItem(ObjectChange)
							' The update can change the item's permissions. An item that has lost
							' Read is dropped from the list, though its update result is still
							' returned.
							If (SchedItem.Permissions And MELRADEXEnums.PermissionGrantedFlags.Read) = 0 Then
								If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Removing '{SchedItem.ObjectName}' from '{ObjectName}'.", True, True)
								FolderObjects.Remove(SchedItem)
							End If
						End If
					End If

				Case MELRADEXEnums.PropertyPageTypes.JobsPage, MELRADEXEnums.PropertyPageTypes.RestoreJobsPage
					'This was not done for the SchedulesPage and the RtMonitor page because we wanted monitors to be removed from the system folder if they were expanded

					Dim JobItem As DesktopJobItem = Nothing
					For Each obj As DesktopJobItem In FolderObjects
						If obj.JobId = ObjectChange.RelationId Then
							JobItem = obj
							' Clearing Create alters the caller's ObjectChange. Any later handler
							' of the same change sees an update, not a create.
							ObjectChange.Flags = (ObjectChange.Flags And Not ObjectChange.ObjChangeFlags.Create)
							Exit For
						End If
					Next

					' In VB, And and AndAlso have the same precedence and bind left to right, so
					' this is (Flags And Create) AndAlso (PropertyType <> ScheduleBasicsPage). A
					' change from the schedule basics page never adds a job here.
					If ObjectChange.Flags And ObjectChange.ObjChangeFlags.Create AndAlso ObjectChange.PropertyType <> MELRADEXEnums.PropertyPageTypes.ScheduleBasicsPage Then
						'Simulate Tree Construction by loading each child as follows:
						Using SyncDB As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
							Dim NewRelationalDataRow As RelationJob = EntityHelper.ExecuteLinqQuery(Function() (From r In SyncDB.RelationJobs.AsNoTracking
																												Where r.RelationId = ObjectChange.RelationId AndAlso
																																  (r.Flags And CInt(MELRADEXEnums.SureSyncRelationFlags.MonitorOnly)) = CInt(0)
																												Select r).FirstOrDefault, "RelationJobsRow")
							If NewRelationalDataRow Is Nothing Then
								'No need for special code to handle this condition, just log it.
								If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Unable to locate RelationJobsRow for RelationId={ObjectChange.RelationId}, after creation.", True, True)
							Else
								' The lookup covers the whole desktop folder. If the job already
								' exists, nothing is added and Nothing is returned.
								Dim NewJobItem As DesktopJobItem = ParentDesktopFolder.GetRelationItem(ObjectChange.RelationId)
								If Not NewJobItem Is Nothing Then
									'it already exists for some reason.
								Else
									NewJobItem = New DesktopJobItem(NewRelationalDataRow, ParentDesktopFolder, Me)
									If (NewJobItem.Permissions And MELRADEXEnums.PermissionGrantedFlags.Read) Then
										InsertFolderObject(NewJobItem)
										' Once the job is in the tree, every schedule and monitor
										' item already loaded receives the same change. A folder
										' that was never built is Nothing and is skipped.
										If Not ParentDesktopFolder.SchedulesSystemFolder Is Nothing Then
											For Each SchedItem As DesktopScheduleItem In ParentDesktopFolder.SchedulesSystemFolder.FolderObjects
												SchedItem.UpdateFolderItem(ObjectChange)
											Next
										End If
										If Not ParentDesktopFolder.MonitorsSystemFolder Is Nothing Then
											For Each SchedItem As DesktopScheduleItem In ParentDesktopFolder.MonitorsSystemFolder.FolderObjects
												SchedItem.UpdateFolderItem(ObjectChange)
											Next
										End If

										ItemToBeChanged = NewJobItem
									End If
								End If
							End If
						End Using

					ElseIf Not JobItem Is Nothing Then
						If ObjectChange.Flags And ObjectChange.ObjChangeFlags.Delete AndAlso ObjectChange.PropertyType <> MELRADEXEnums.PropertyPageTypes.ScheduleBasicsPage Then
							If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Removing '{JobItem.ObjectName}' from '{ObjectName}'.", True, True)
							FolderObjects.Remove(JobItem)
							' Removing a job counts as a change to its folder, which is Me when
							' the item was built here. Loaded schedule and monitor items then get
							' the same delete.
							ItemToBeChanged = JobItem.ParentFolder 'for the case of a job, a change that does not effect a relation (op and tstationid) to a monitor constitues a change to the jobfolder and we will want to update the UI
							If Not ParentDesktopFolder.SchedulesSystemFolder Is Nothing Then
								For Each SchedItem As DesktopScheduleItem In ParentDesktopFolder.SchedulesSystemFolder.FolderObjects
									SchedItem.UpdateFolderItem(ObjectChange)
								Next
							End If
							If Not ParentDesktopFolder.MonitorsSystemFolder Is Nothing Then
								For Each SchedItem As DesktopScheduleItem In ParentDesktopFolder.MonitorsSystemFolder.FolderObjects
									SchedItem.UpdateFolderItem(ObjectChange)
								Next
							End If
						Else
							ItemToBeChanged = JobItem.UpdateFolderItem(ObjectChange)
							If (JobItem.Permissions And MELRADEXEnums.PermissionGrantedFlags.Read) = 0 Then
								If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Removing '{JobItem.ObjectName}' from '{ObjectName}'.", True, True)
								FolderObjects.Remove(JobItem)
							End If
						End If
					End If

				' Only the Jobs folder passes job progress on, and every job gets the same record
				' because only the latest event is sent.
				Case MELRADEXEnums.PropertyPageTypes.JobProgressementPage
					If SystemFolderType = MELRADEXEnums.PropertyPageTypes.JobsPage Then
						'Update ALL jobs in the Job List based on new though the ObjectChange record as only the last event is sent
						For Each JobItm As DesktopJobItem In (From e As DesktopJobItem In FolderObjects)
							JobItm.UpdateFolderItem(ObjectChange)
						Next
					End If

				' Only the Schedules folder passes schedule progress on to its items.
				Case MELRADEXEnums.PropertyPageTypes.SchedProgressionPage
					If SystemFolderType = MELRADEXEnums.PropertyPageTypes.SchedulesPage Then
						'Update ALL jobs in the Job List based on new though the ObjectChange record as only the last event is sent
						For Each SchedItm As DesktopScheduleItem In (From e As DesktopScheduleItem In FolderObjects)
							SchedItm.UpdateFolderItem(ObjectChange)
						Next
					End If

				Case Else


			End Select


		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
		Finally
			cSPI.MELRADEXExit(Indent)
		End Try

OutaHere:
		Return ItemToBeChanged 'Not Used yet.
	End Function

	''' <summary>
	''' Inserts the specified server into this folder's list in name order, unless it is already listed
	''' </summary>
	Public Sub AddServer(ByVal SrvrItem As MELRADEXServerItem)
		Dim Indent As Int32 = 0
		Try
			Dim MethodName As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
			Indent = cSPI.MELRADEXEnter(ModuleName & "." & MethodName, LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal)

			' Server names are matched without regard to case, so "Alpha" is not added when
			' "ALPHA" is already listed. Select(True).FirstOrDefault yields False when nothing
			' matches.
			If (From s As ServerItem In Me.FolderObjects Where s.ServerName.ToUpperInvariant = SrvrItem.ServerName.ToUpperInvariant).Select(Function(s) True).FirstOrDefault Then
				'it is already there
				Exit Sub
			End If

			' Find the first list item with a value greater than item to add
			Dim i As Integer = 0
			' This finds the first entry whose upper-cased name sorts after the new one. With
			' ALPHA and DELTA listed, "Charlie" stops at i = 1 and goes between them. If no entry
			' sorts after it, the For loop leaves i equal to Count and the item is appended. An
			' empty list gives i = 0.
			For i = 0 To Me.FolderObjects.Count - 1
				' The cast requires every entry in this folder to be a ServerItem. The insert
				' point is only correct if the list is already in name order.
				If SrvrItem.ServerName.ToUpperInvariant < (CType(Me.FolderObjects(i), ServerItem)).ServerName.ToUpperInvariant Then
					Exit For
				End If
			Next
			' IsServer is not checked here, so the caller must pick the Servers or the
			' Workstations folder.
			Dim si As New ServerItem(SrvrItem, ParentDesktopFolder, Me)
			If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Inserting '{si.ObjectName}' into '{ObjectName}'.", True, True)
			FolderObjects.Insert(i, si)

			' The new node is scrolled into view in the main tree.
			Globals.g_MainWindow.ctlSureSyncUI.ScrollTreeNodeIntoView(si, SureSyncUI.ExpNode_Flags.None, Nothing) 'may no need to call this on this path

		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
		Finally
			cSPI.MELRADEXExit(Indent)
		End Try
	End Sub
	''' <summary>
	''' Only schedule, monitor and job folders pass the change on. Other folder types do nothing.
	''' Failures are rethrown.
	''' </summary>
	Public Sub UpdateInheritedPermissions(ExternalUpdate As Boolean)
		Dim Indent As Int32 = 0
		Try

			Indent = cSPI.MELRADEXEnter(ModuleName & ".UpdateINheritedPermissions", LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal)


			If Not FolderObjects Is Nothing Then
				'' Whenever the Permission group is updated, each shared object will apply the new permission name to any child object with "Inherited" set to true.
				'' Also any change in permission is applied to children unless an explicit permission group change occurred.
				Select Case SystemFolderType
					Case MELRADEXEnums.PropertyPageTypes.RealTimeMonitorsPage, MELRADEXEnums.PropertyPageTypes.SchedulesPage
						For Each schedItem As DesktopScheduleItem In FolderObjects.Cast(Of DesktopScheduleItem)()
							schedItem.UpdateInheritedPermissions(ExternalUpdate)
						Next

					Case MELRADEXEnums.PropertyPageTypes.JobsPage, MELRADEXEnums.PropertyPageTypes.RestoreJobsPage
						For Each jobItem As DesktopJobItem In FolderObjects.Cast(Of DesktopJobItem)()
							jobItem.UpdateInheritedPermissions(ExternalUpdate)
						Next
				End Select
			End If
		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
			Throw
		Finally
			cSPI.MELRADEXExit(Indent)
		End Try
	End Sub

	''' <summary>
	''' System folders have no wizard, so Nothing is returned.
	''' </summary>
	Public Overrides Function RunWizard(ByRef WizNav As WizardNavigation) As Object
		Return Nothing
	End Function


#End Region

#Region "Transaction Specific Functions - These were all from the old UI - are not yet used"

	Public Overrides Sub ApplyUpdates(Optional PassedContext As SureSyncEntities = Nothing)
	End Sub

	Public Overrides Sub DbUpdateCompleted(UpdatePerformed As UpdateType, Optional SkipObjectChanges As Boolean = False)
	End Sub

	Public Overrides Function DeleteItem(Optional ForceDelete As Boolean = False,
										 Optional PassedContext As SureSyncEntities = Nothing) As Boolean
		Return True
	End Function

	Protected Overrides Sub SetOriginalValues(Optional IsNewItem As Boolean = False, Optional RaiseChangeEvents As Boolean = False)
	End Sub

	Public Overrides Sub ValidateInput(TabType As UIPropertyTabs)
	End Sub

	Protected Overrides Sub ValidateProperty(PropName As String)
	End Sub


#End Region

End Class
End Namespace
