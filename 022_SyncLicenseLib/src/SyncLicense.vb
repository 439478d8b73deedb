' Reads the product license from the database or from license files, writes it back to both, and
' works out which machines use and are licensed for each product. GetLicenses holds a shared mutex
' while it loads or installs the "PL" and "TL" License rows. When asked, it calls
' MarkServerRecords, which rescans roots, jobs, schedules and rules to set per-server product
' flags and calls CountUsage to tally each machine against its product summary. SaveLicenseChanges
' persists pending activation changes, and MachineList and the public wrappers turn the summaries
' into messages and startup checks. The constructor must run first, since it fills the shared
' fields every member uses.
Imports System.IO
Imports System.Text
Imports System.Windows
Imports SPIComServiceSetLib
Imports ZendaTec
Imports SPILicenseLib
Imports QuaroTo
Imports LandaRia
Imports SPIStdBaseWLib
Imports ElvaVo
Imports ElvaVo.SureSyncEnums
Imports GalbeTec
Imports SyncCommonLib
Imports SyncSQLDBLib
Imports Telerik.Windows.Data
Imports WelreRix

Public Class SyncLicense
	Implements IDisposable

	Private Const ModuleName As String = "SyncLicense"

	''' <summary>
	''' These shared fields are assigned by the constructor, so each new instance overwrites them
	''' for all instances; members read them instead of taking parameters.
	''' </summary>
	Friend Shared cSyncCommon As SyncCommon
	Friend Shared cSyncDBAccess As SyncSQLDB
	Friend Shared ServiceSet As ComServiceSet
	Friend Shared g_cSPIW As SPIBaseW
	Friend Shared ServerSet As MELRADEXServerSet
	Friend Shared g_WPFThemes As WPFTheme
	Private m_cSPILicense As SPILicense
	''' <summary>
	''' One mutex shared by all instances serialises GetLicenses, so two callers cannot rewrite the
	''' license rows and files at the same time.
	''' </summary>
	Private Shared m_LockLicAccess As MELRADEXMutexTraced = New MELRADEXMutexTraced("m_LockLicAccess")

	Public Event GettingServerInfo(ServerName As String)

	''' <summary>
	''' Created lazily from cSPI on first read and kept until Dispose; the constructor reads it once
	''' so the object exists before any other member runs.
	''' </summary>
	Public ReadOnly Property cSPILicense As SPILicense
		Get
			If m_cSPILicense Is Nothing Then
				m_cSPILicense = New SPILicense(cSPI)
				Dim lsum As SPILicense.SPI_LicenseSummary = m_cSPILicense.LicenseSummary(MELRADEXBase.ProductIds.kSureSync)
			End If
			Return m_cSPILicense
		End Get
	End Property


	''' <summary>
	''' LicMsgs is ByRef and collects user messages, including the text of any exception caught
	''' below, so callers see failures there rather than as thrown exceptions. DisplayLicenses asks
	''' for the license dialog, and UpdateServers asks for the server rescan in MarkServerRecords.
	''' </summary>
	Public Sub GetLicenses(ForceScan As Boolean, DisplayLicenses As Boolean, UpdateServers As Boolean, Optional ParentForm As Window = Nothing, Optional LicenseString As String = "", Optional ByRef LicMsgs As String = "", Optional IsRecursive As Boolean = False)
		Dim SureSyncEnt As SureSyncEntities = Nothing
		Dim ExitIndent As Integer

		Dim LicenseUpdated As Boolean = False
		Dim bMParentLock As Boolean = False
		Try
			ExitIndent = cSPI.MELRADEXEnter("SyncLicense.GetLicenses")
			' bMParentLock records whether this call still owns the mutex, so the outer Finally
			' releases it exactly once, even after the early release before the dialog.
			m_LockLicAccess.WaitOne()
			bMParentLock = True

			Dim NeedDialog As Boolean = DisplayLicenses
			LicMsgs = ""

			' The context is disposed in the inner Finally on every path, including the early Exit
			' Sub further down.
			SureSyncEnt = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted,,)

			Try

				' The row whose Serial is "PL" holds the primary license text and the "TL" row
				' holds the temporary activation XML; SaveLicenseChanges reads the same two rows.
				Dim PrimLicRow As License = EntityHelper.ExecuteLinqQuery(Of License)(Function() (From l As License In SureSyncEnt.Licenses Where (l.Serial = "PL") Select (l)).FirstOrDefault, "PrimLicRow")
				Dim TempLicRow As License = EntityHelper.ExecuteLinqQuery(Of License)(Function() (From l As License In SureSyncEnt.Licenses Where (l.Serial = "TL") Select (l)).FirstOrDefault, "TempLicRow")
				Dim LicFileName As String = "SPILicense.lic"

				' A new license is installed when no primary row exists yet or when the caller
				' passes a license string; otherwise both stored rows are just loaded further
				' down.
				If PrimLicRow Is Nothing OrElse Len(LicenseString) > 0 Then

					Dim DBFolder As String = cSPI.SharedDataFolderForProductVersion

					' Source order for the license text: the caller's string, then SPILicense.lic
					' in the shared data folder, then SPITrialLicense.lic beside the program; if
					' none is found the exception is caught below and reported through LicMsgs.
					If Len(LicenseString) = 0 Then
						If File.Exists(DBFolder & LicFileName) Then
							LicenseString = File.ReadAllText(DBFolder & LicFileName)
							' File.ReadAllText guesses the encoding, so text that does not begin
							' with an XML declaration is read again as UTF-16.
							If Not LicenseString.StartsWith("<?") Then LicenseString = File.ReadAllText(DBFolder & LicFileName, New UnicodeEncoding())
						End If

						If Len(LicenseString) = 0 Then
							'If this is a pre-release without a license installed, install it automatically
							Dim TrialLicFileName As String = "SPITrialLicense.lic"
							If Not File.Exists(AppPath & TrialLicFileName) Then
								Throw New ApplicationException("No licensing information is present. ")
							Else
								LicenseString = File.ReadAllText(AppPath & TrialLicFileName)
								If Not LicenseString.StartsWith("<?") Then LicenseString = File.ReadAllText(AppPath & TrialLicFileName, New UnicodeEncoding())
							End If
						End If
					End If

					If PrimLicRow Is Nothing Then
						PrimLicRow = New License() With {.Serial = "PL"}
						SureSyncEnt.Licenses.Add(PrimLicRow)
					End If
					' The primary row is refreshed in place, or added when missing, and the same
					' string is loaded into SPILicense as non-temporary content.
					PrimLicRow.Flags = 0
					PrimLicRow.AlterDate = DateTime.UtcNow
					PrimLicRow.AlterUser = SPIBaseW.UserAndMachineNames
					PrimLicRow.License1 = LicenseString
					cSPILicense.LoadLicenseString(LicenseString, False)

					' The existing temporary XML comes from the "TL" row if it has content,
					' otherwise from the hidden audit file. CreateTempLicenseDB rebuilds the
					' temporary data from it, and TempLicenseXML returns the form that is saved
					' back.
					Dim AuditXML As String = ""
					If TempLicRow IsNot Nothing Then AuditXML = TempLicRow.License1
					If Len(AuditXML) = 0 Then
						If File.Exists(AuditPath & AuditFileName) Then
							AuditXML = File.ReadAllText(AuditPath & AuditFileName)
							If Not AuditXML.StartsWith("<?") Then AuditXML = File.ReadAllText(AuditPath & AuditFileName, New UnicodeEncoding())
						End If
					End If
					cSPILicense.CreateTempLicenseDB(AuditXML)
					AuditXML = cSPILicense.TempLicenseXML
					If TempLicRow Is Nothing Then
						TempLicRow = New License() With {.Serial = "TL"}
						SureSyncEnt.Licenses.Add(TempLicRow)
					End If
					TempLicRow.Flags = 0
					TempLicRow.AlterDate = DateTime.UtcNow
					TempLicRow.AlterUser = Environment.UserDomainName & "\" & Environment.UserName
					TempLicRow.License1 = AuditXML
					' Both rows are saved before the files are rewritten, so a database failure
					' leaves the files untouched.
					cSyncDBAccess.SaveChanges(SureSyncEnt)

					If Not Directory.Exists(DBFolder) Then Directory.CreateDirectory(DBFolder)

					If File.Exists(DBFolder & LicFileName) Then File.Delete(DBFolder & LicFileName)
					' The file is deleted and written as UTF-8 with a byte order mark; the encoder
					' also throws on invalid characters instead of substituting them.
					File.WriteAllText(DBFolder & LicFileName, LicenseString, New UTF8Encoding(True, True))

					If File.Exists(AuditPath & AuditFileName) Then File.Delete(AuditPath & AuditFileName)
					File.WriteAllText(AuditPath & AuditFileName, AuditXML, New UTF8Encoding(True, True))
					' The audit file is written with the same XML as the "TL" row and marked
					' hidden and system, so a later run can rebuild the temporary data from it
					' when the row is missing or empty.
					File.SetAttributes(AuditPath & AuditFileName, FileAttributes.Hidden Or FileAttributes.System)

					LicenseUpdated = True

				End If

				' On the ordinary path both rows must already exist; the primary text loads as
				' non-temporary and the "TL" text as temporary, in that order. A missing row
				' throws, and the message ends up in LicMsgs.
				If Not LicenseUpdated Then
					If PrimLicRow Is Nothing Then Throw New ApplicationException("No licensing information is present. ")
					cSPILicense.LoadLicenseString(PrimLicRow.License1, False)
					If TempLicRow Is Nothing Then Throw New ApplicationException("No temporary licensing information is present. ")
					cSPILicense.LoadLicenseString(TempLicRow.License1, True)
				End If

				If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("--> LicensedOrgId={0}, LicensedOrgName={1}", cSPILicense.LicensedOrgId, cSPILicense.LicensedOrgName), True, True)

				If cSPILicense.ProductsAllowingActivation.Contains(MELRADEXBase.ProductIds.kSureSync) Then
					' Adding zero leaves each Servers count unchanged; the statements only read
					' and reassign these five product summaries through the LicenseSummary
					' accessor when SureSync allows activation.
					cSPILicense.LicenseSummary(MELRADEXBase.ProductIds.kArchiveSource).Servers += 0
					cSPILicense.LicenseSummary(MELRADEXBase.ProductIds.kComAgentLicDummy).Servers += 0
					cSPILicense.LicenseSummary(MELRADEXBase.ProductIds.kLocking).Servers += 0
					cSPILicense.LicenseSummary(MELRADEXBase.ProductIds.kMigratePro).Servers += 0
					cSPILicense.LicenseSummary(MELRADEXBase.ProductIds.kEndPoint).Servers += 0
				End If

				' Products that do not use the servers table (only kMigratePro, see
				' UsesServersTable) get their usage from their activations here; all others are
				' counted by MarkServerRecords.
				For Each ProdId In cSPILicense.LicenseSummaries.Keys
					If Not UsesServersTable(ProdId) Then
						cSPILicense.ComputeUsageFromActivations(ProdId)
					End If
				Next

				If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("UpdateServers={0}, ForceScan={1}, NeedDialog={2}, Displaying={3}, NoUserInterface={4}", UpdateServers, ForceScan, NeedDialog, Displaying, cSPI.NoUserInterface), True, True)

				' The scan is forced when the caller asks for it, or when a dialog is wanted or
				' showing and there is a user interface. For example, ForceScan False,
				' DisplayLicenses True and a UI present pass True, so MarkServerRecords skips its
				' date check.
				If UpdateServers Then MarkServerRecords(LicMsgs, ForceScan OrElse ((NeedDialog OrElse Displaying) AndAlso Not cSPI.NoUserInterface))
				' ForceWrite is passed so the primary row and files are rewritten after a fresh
				' install or before the dialog shows, even when no summary has UpdatePending.
				If LicenseUpdated OrElse NeedDialog Then SaveLicenseChanges(, , True)

				' Without a UI, or while this instance is already showing the dialog, no further
				' dialog or alert is raised; the Finally blocks still dispose the context and
				' release the mutex.
				If (cSPI.NoUserInterface) OrElse Displaying Then Exit Sub

				If NeedDialog Then
					' The mutex is released before the modal dialog so other GetLicenses calls are
					' not blocked for as long as it stays open; bMParentLock is cleared so the
					' Finally does not release it a second time.
					m_LockLicAccess.ReleaseMutex()
					bMParentLock = False
					Dim cLic As New LicenseForm()
					Try
						' Displaying stays True while the dialog runs so a GetLicenses call made
						' meanwhile exits at the check above instead of opening a second dialog.
						Displaying = True
						cLic.DisplayLicenses(Me, LicMsgs, ParentForm)
						LicMsgs = ""
					Catch ex As Exception
						Throw
					Finally
						cLic = Nothing
						Displaying = False
					End Try
				Else
					' Without a dialog, any messages gathered so far, such as the list of machines
					' that cannot be activated from MarkServerRecords, are shown as an alert.
					If Len(LicMsgs) > 0 Then g_WPFThemes.DisplayAlert(LicMsgs)
				End If
			Finally
				If SureSyncEnt IsNot Nothing Then SureSyncEnt.Dispose()

			End Try


		Catch ex As Exception
			' Failures are not rethrown; the exception text is appended to LicMsgs after a line
			' break, so callers must read LicMsgs to learn of an error.
			SPI_AssertErrAttach(ex)
			LicMsgs &= vbCrLf & MELRADEXException.MELRADEX_ExceptionMessage(ex)
		Finally
			cSPI.MELRADEXExit(ExitIndent)
			If bMParentLock Then
				m_LockLicAccess.ReleaseMutex()
				bMParentLock = False
			End If
		End Try

	End Sub


	''' <summary>
	''' The first two assignments come before MELRADEXEnter because tracing goes through cSPI.
	''' </summary>
	Public Sub New(clsSPI As MELRADEXBase, clsSPIW As SPIBaseW, clsSyncCommon As SyncCommon, clsServiceSet As ComServiceSet, clsServerSet As MELRADEXServerSet, ThemesClass As WPFTheme)
		Dim nIndent As Integer
		Try
			cSPI = clsSPI
			g_cSPIW = clsSPIW
			nIndent = cSPI.MELRADEXEnter("SyncLicense.New")
			cSPI.TraceDLLVersion()

			SPI_MsgToken(15880182732301482560UL, True)

			cSyncCommon = clsSyncCommon
			cSyncDBAccess = cSyncCommon.cSyncDBAccess
			ServiceSet = clsServiceSet
			ServerSet = clsServerSet
			g_WPFThemes = ThemesClass
			' Without a UI, a theme object is created from the current WPF application so the
			' alert and debug-notify calls still have a target; with a UI, the caller must supply
			' one.
			If g_WPFThemes Is Nothing Then
				If cSPI.NoUserInterface Then
					g_WPFThemes = New WPFTheme(cSPI, Application.Current, "")
				Else
					Throw New ApplicationException("A GalbeTec.WPFTheme reference is required by SyncLicense when there is a user interface. ")
				End If
			End If

			SPI_MsgToken(15880182732301482560UL, True)

			' Reading the property creates the SPILicense now, so later members find it ready.
			Dim lic As SPILicense = cSPILicense 'to pre-load the SPILicense

		Catch ex As Exception
			SPI_AssertErrAttach(ex)
			Throw
		Finally
			cSPI.MELRADEXExit(nIndent)
		End Try
	End Sub

	''' <summary>
	''' InvalidMsg is ByRef and receives the list of machines that cannot be activated or are
	''' expiring; errors are reported through DebugNotify and not rethrown.
	''' </summary>
	Private Sub MarkServerRecords(ByRef InvalidMsg As String, ForceScan As Boolean)

		Dim ExitIndent As Integer
		Dim ServerMaxAlterDate As DateTime
		Dim LicenseUpdated As Boolean

		Dim NewServerSet As MELRADEXServerSet = Nothing 'do not dispose, it is saved in g_ServerSet

		Try

			ExitIndent = cSPI.MELRADEXEnter("SyncLicense.MarkServerRecords")

			Dim SureSyncEnt As SureSyncEntities = cSyncDBAccess.CreateDBContext(,,)

			Try
				'Check for scanning only if we have to
				If Not ForceScan Then
					ServerMaxAlterDate = MELRADEXBase.DBDateZero
					ServerMaxAlterDate = cSyncDBAccess.ControlValueGet("LastMSR", ServerMaxAlterDate)
					If EntityHelper.ExecuteLinqQuery(Of DateTime)(Function() (From rp As RootPath In SureSyncEnt.RootPaths Order By rp.AlterDate Descending Select rp.AlterDate).FirstOrDefault, "LatestRootAlterDate") > ServerMaxAlterDate Then ForceScan = True
					If Not ForceScan AndAlso EntityHelper.ExecuteLinqQuery(Of DateTime)(Function() (From r As Server In SureSyncEnt.Servers Order By r.DateChecked Descending Select r.DateChecked).FirstOrDefault, "LatestServerDateChecked") > ServerMaxAlterDate Then ForceScan = True
					If Not ForceScan AndAlso EntityHelper.ExecuteLinqQuery(Of DateTime)(Function() (From r As RelationRule In SureSyncEnt.RelationRules Order By r.AlterDate Descending Select r.AlterDate).FirstOrDefault, "LatestRuleAlterDate") > ServerMaxAlterDate Then ForceScan = True
					If Not ForceScan AndAlso EntityHelper.ExecuteLinqQuery(Of DateTime)(Function() (From r As Schedule In SureSyncEnt.Schedules Order By r.AlterDate Descending Select r.AlterDate).FirstOrDefault, "LatestScheduleAlterDate") > ServerMaxAlterDate Then ForceScan = True
				End If

				' Exiting here runs the inner Finally that disposes the context; NewServerSet is
				' still Nothing, so the outer Finally has nothing to unhook.
				If Not ForceScan Then Exit Sub

				'We don't need service information for our scan, so just re-use the server set from Sync, initializing from the database if the server set is created here
				NewServerSet = ServerSet
				' A server set built here is disposed in the outer Finally, because that code
				' disposes it only when the shared ServerSet is Nothing.
				If NewServerSet Is Nothing Then
					NewServerSet = New MELRADEXServerSet(cSPI, ServiceSet, cSyncDBAccess)
					NewServerSet.InitializeFromDatabase()
				End If

				' The handlers forward the set's log messages and progress to this class; they are
				' removed in the outer Finally so the shared server set keeps no reference to this
				' instance.
				AddHandler NewServerSet.ServerSet_LogEvent, AddressOf ServerSet_ServerSet_LogEvent
				AddHandler NewServerSet.GettingServerInfo, AddressOf ServerSet_GettingServerInfo

				' Servers that run the scheduler; later steps use this list to decide whether an
				' agent is remote and needs the ComAgent product.
				Dim SureSyncServerIds As List(Of Integer) = (From s In NewServerSet.Servers Where s.RunsScheduler Select s.ServerId).ToList

				Dim ssproducts As List(Of MELRADEXBase.ProductIds) = cSPILicense.ProductsAllowingActivation

				' All root paths, jobs, schedules, job definitions, rule paths and rules are
				' loaded once without change tracking, and the joins below run in memory over
				' these lists.
				Dim roots As List(Of RootPath) = EntityHelper.ExecuteLinqQuery(Of List(Of RootPath))(Function() (From rp In SureSyncEnt.RootPaths.AsNoTracking Select rp).ToList, "RootPathList")
				Dim RootJobs As List(Of RelationJob) = EntityHelper.ExecuteLinqQuery(Of List(Of RelationJob))(Function() (From rp In SureSyncEnt.RelationJobs.AsNoTracking Select rp).ToList, "JobsList")
				Dim Schedules As List(Of Schedule) = EntityHelper.ExecuteLinqQuery(Of List(Of Schedule))(Function() (From rp In SureSyncEnt.Schedules.AsNoTracking Select rp).ToList, "SchedulesList")
				Dim JobDefinitions As List(Of JobDefinition) = EntityHelper.ExecuteLinqQuery(Of List(Of JobDefinition))(Function() (From rp In SureSyncEnt.JobDefinitions.AsNoTracking Select rp).ToList, "JobDefinitionsList")
				Dim RulePaths As List(Of RelationRulePath) = EntityHelper.ExecuteLinqQuery(Of List(Of RelationRulePath))(Function() (From rp In SureSyncEnt.RelationRulePaths.AsNoTracking Select rp).ToList, "RulePathsList")
				Dim RelRules As List(Of RelationRule) = EntityHelper.ExecuteLinqQuery(Of List(Of RelationRule))(Function() (From rp In SureSyncEnt.RelationRules.AsNoTracking Select rp).ToList, "RulesList")

				For Each s In NewServerSet.Servers

					Dim svr As MELRADEXServerItem = s ' "anchor" for Let

					' A server whose type is still unknown is bound to a service taken from one of
					' its root paths: the agent server's service found by computer name, or the
					' local service when the agent id is not in the set. The first root that
					' yields a service wins.
					If svr.ServerType = WinAPIs.SV_101_TYPES.SV_TYPE_NONE Then
						If ForceScan Then
							Dim SureSyncServers As List(Of RootPath) = (From rp As RootPath In roots Where rp.ServerId = svr.ServerId Select rp).ToList
							For Each rp In SureSyncServers

								Dim root As RootPath = rp
								Dim JProcess As ComServiceItem = Nothing
								Dim AgentServer As MELRADEXServerItem = NewServerSet(root.AgentId)
								If AgentServer Is Nothing Then
									JProcess = ServiceSet.LocalServiceItem
								Else
									JProcess = ServiceSet.FindServiceByComputerName(AgentServer.ServerName)
								End If
								If JProcess IsNot Nothing Then
									svr.UseServer(JProcess)
									Exit For
								End If

							Next
						End If
					End If

					' The Expired and Workstation flags are cleared and the Workstation flag set
					' again from IsServer, so CountUsage starts each scan from the current state.
					svr.Flags = svr.Flags And Not (ServersFlags.Expired Or ServersFlags.Workstation)

					If Not svr.IsServer Then
						svr.Flags = svr.Flags Or ServersFlags.Workstation
					End If

					' LicensedUse and the six product-use bits are reset so they are rebuilt from
					' scratch below; other ProductUse bits are kept.
					svr.LicensedUse = 0
					svr.ProductUse = svr.ProductUse And Not (ProductFlags.kSureSync Or ProductFlags.kArchiveSrc Or ProductFlags.kLocking Or ProductFlags.kSQLProtect Or ProductFlags.kSyncEndPoint Or ProductFlags.kComAgentUse)

					' The count is one per pair of a root on this server and a job of the same
					' relation without ForceTestBusy, so a root with two such jobs counts twice.
					' Any nonzero count marks the server as using SureSync.
					svr.RootRefCount = (From rp In roots _
																Join rr In RootJobs On rp.RelationId Equals rr.RelationId _
																Where rp.ServerId = svr.ServerId AndAlso (rr.Flags And RelationJob.JobFlags.ForceTestBusy) = 0 _
																Select rp.ServerId).Count

					If svr.RootRefCount > 0 Then
						svr.ProductUse = svr.ProductUse Or ProductFlags.kSureSync
					End If

				Next

				' For each product that uses the servers table, activations from the temporary
				' license lose their counts when the machine is no longer in the server set or has
				' no root with a countable job. Zeroing the counts and setting UpdatePending lets
				' SaveLicenseChanges record the change.
				For Each p In cSPILicense.LicenseSummaries
					Dim lsum = p.Value
					If UsesServersTable(p.Key) Then
						If lsum.ActiveMachines IsNot Nothing Then
							For Each Act In lsum.ActiveMachines.Values
								Dim activeMachine = Act
								If activeMachine.FromTempLicense Then
									Dim tmpServer As MELRADEXServerItem = NewServerSet.FindServerByName(activeMachine.ComputerName)
									If tmpServer Is Nothing Then
										activeMachine.ServerCount = 0
										activeMachine.WorkstationCount = 0
										lsum.UpdatePending = True
										LicenseUpdated = True
										Continue For
									End If

									If Not (From rp In roots _
																Join rr In RootJobs On rp.RelationId Equals rr.RelationId _
																Where rp.ServerId = tmpServer.ServerId AndAlso (rr.Flags And RelationJob.JobFlags.ForceTestBusy) = 0 _
																Select True).FirstOrDefault() Then
										activeMachine.ServerCount = 0
										activeMachine.WorkstationCount = 0
										lsum.UpdatePending = True
										LicenseUpdated = True
									End If
								End If
							Next
						End If
						lsum = Nothing
					End If
				Next
				If LicenseUpdated Then SaveLicenseChanges(, , True)

				' Used counts are rebuilt from the stored activations before CountUsage adds
				' machines that have no activation yet.
				For Each p In cSPILicense.LicenseSummaries
					Dim lsum = p.Value

					lsum.UsedServers = 0
					lsum.UsedWrksta = 0
					lsum.UsedUndetermined = 0

					If lsum.ActiveMachines IsNot Nothing Then
						For Each Act In lsum.ActiveMachines.Values
							Dim activeMachine = Act
							' Machines that are not yet activated (empty activation id) or have
							' zero counts are skipped here, and CountUsage handles them later.
							If activeMachine.ActivationId = Guid.Empty Then Continue For

							If activeMachine.ServerCount = 0 AndAlso activeMachine.WorkstationCount = 0 Then Continue For

							If activeMachine.FromPrimaryLicense AndAlso Not activeMachine.IsLicensed Then
								'This record is associated with a primary license deactivation, so just skip it
								If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Excluding deactivated machine={0} for {1}", activeMachine.ComputerName, p.Key.ToString), True, True)
								Continue For
							End If

							Dim svrItem = NewServerSet.FindServerByName(activeMachine.ComputerName)
							If svrItem Is Nothing Then Continue For 'we can ignore license records where the server is no longer found

							' When the machine's type is known and the product is not SQL Protect
							' or Endpoint, an activation of the wrong kind is converted. For
							' example, WorkstationCount 2 on a machine that now reports IsServer
							' becomes ServerCount 1, WorkstationCount 0, moved to the temporary
							' license and marked pending.
							If svrItem.ServerType <> WinAPIs.SV_101_TYPES.SV_TYPE_NONE AndAlso p.Key <> MELRADEXBase.ProductIds.kSQLProtect AndAlso p.Key <> MELRADEXBase.ProductIds.kEndPoint Then
								If svrItem.IsServer Then
									If activeMachine.WorkstationCount > 0 Then
										activeMachine.ServerCount = 1
										activeMachine.WorkstationCount = 0
										activeMachine.FromTempLicense = True
										lsum.UpdatePending = True
									End If
								Else
									If activeMachine.ServerCount > 0 Then
										activeMachine.WorkstationCount = 1
										activeMachine.ServerCount = 0
										activeMachine.FromTempLicense = True
										lsum.UpdatePending = True
									End If
								End If
							End If

							lsum.UsedServers += activeMachine.ServerCount

							' Workstation activations count only if they come from the primary
							' license, the product is not SureSync, or the machine is the local
							' computer; for example, a temporary SureSync workstation activation
							' for another machine adds nothing to UsedWrksta.
							If activeMachine.FromPrimaryLicense OrElse p.Key <> MELRADEXBase.ProductIds.kSureSync OrElse activeMachine.ComputerName.ToUpperInvariant = MachineName.LocalMachine.ComputerNameUpper Then
								lsum.UsedWrksta += activeMachine.WorkstationCount
							End If

							' A missing NIC MAC or SID is filled from the server record, in upper
							' case, and marked pending so it is saved with the temporary license.
							If Len(activeMachine.NICMAC) = 0 AndAlso Len(svrItem.NICMAC) > 0 Then
								activeMachine.NICMAC = svrItem.NICMAC.ToUpperInvariant
								activeMachine.FromTempLicense = True
								lsum.UpdatePending = True
							End If
							If Len(activeMachine.SID) = 0 AndAlso Len(svrItem.SID) > 0 Then
								activeMachine.SID = svrItem.SID.ToUpperInvariant
								activeMachine.FromTempLicense = True
								lsum.UpdatePending = True
							End If

							' The summary's expiration is cleared once the used servers fit inside
							' the non-temporary count. For example, Servers 5 and TempServers 2
							' allow 3 used servers: 3 clears it and 4 does not.
							If lsum.UsedServers <= lsum.Servers - lsum.TempServers Then lsum.Expiration = MELRADEXBase.DBDateZero

							' Only a primary activation that has no expiration or has not yet
							' expired sets this product's LicensedUse bit on the server; the bit
							' is also merged into ProductUse so the product is counted below.
							If activeMachine.Expiration <= MELRADEXBase.DBDateZero OrElse DateTime.UtcNow < activeMachine.Expiration Then
								If activeMachine.FromPrimaryLicense Then
									Select Case p.Key
										Case MELRADEXBase.ProductIds.kArchiveSource
											svrItem.LicensedUse = svrItem.LicensedUse Or ProductFlags.kArchiveSrc
										Case MELRADEXBase.ProductIds.kComAgentLicDummy
											svrItem.LicensedUse = svrItem.LicensedUse Or ProductFlags.kComAgent
										Case MELRADEXBase.ProductIds.kSureSync
											svrItem.LicensedUse = svrItem.LicensedUse Or ProductFlags.kSureSync
										Case MELRADEXBase.ProductIds.kLocking
											svrItem.LicensedUse = svrItem.LicensedUse Or ProductFlags.kLocking
										Case MELRADEXBase.ProductIds.kSQLProtect
											svrItem.LicensedUse = svrItem.LicensedUse Or ProductFlags.kSQLProtect
										Case MELRADEXBase.ProductIds.kEndPoint
											svrItem.LicensedUse = svrItem.LicensedUse Or ProductFlags.kSyncEndPoint
									End Select

									svrItem.ProductUse = svrItem.ProductUse Or svrItem.LicensedUse
								End If
							End If

						Next
					End If
					lsum = Nothing

				Next

				For Each sch In Schedules
					Dim sched = sch ' "anchor" for Let
					' Enabled schedules of type 1 mark the agent of every root in their job
					' definitions as using ComAgent, and KeepForwardPaths also marks Locking.
					If sched.ScheduleType = 1 AndAlso (sched.Flags And Schedule.SchFlags.Disabled) = 0 Then 'Only consider scheduled jobs (1)
						Dim jdefs As List(Of JobDefinition) = (From jd In JobDefinitions _
																			Where jd.ScheduleId = sched.ScheduleId _
																			Select jd).ToList
						For Each jdef In jdefs
							Dim jd = jdef 'anchor for let 
							Dim roots2 As List(Of RootPath) = (From rp In roots _
																Where rp.RelationId = jd.RelationId _
																Select rp).ToList
							For Each rp In roots2
								Dim agentSvr = NewServerSet(rp.AgentId)
								agentSvr.ProductUse = agentSvr.ProductUse Or ProductFlags.kComAgentUse
								If (sched.Flags And Schedule.SchFlags.KeepForwardPaths) <> 0 Then
									agentSvr.ProductUse = agentSvr.ProductUse Or ProductFlags.kLocking Or ProductFlags.kComAgentUse
								End If
							Next
						Next
					End If

					' This check runs even for disabled or non-type-1 schedules. An agent whose
					' root has a Backup rule path gets SQL Protect use, except for roots that
					' point at the same SQL instance and database this program uses (compared
					' case-insensitively).
					If (sched.Flags And Schedule.SchFlags.SQLMailbox) <> 0 Then

						Dim jdefs As List(Of JobDefinition) = (From jd In JobDefinitions _
															Where jd.ScheduleId = sched.ScheduleId _
															Select jd).ToList
						For Each jdef In jdefs
							Dim jd = jdef 'anchor for let
							Dim roots2 As List(Of RootPath) = (From rp In roots _
																Where rp.RelationId = jd.RelationId _
																Select rp).ToList
							For Each rp In roots2
								Dim r As RootPath = rp 'anchor for let

								'Skip roots that access the SureSync database
								If r.SQLInstance.ToUpperInvariant = cSyncDBAccess.SQLServerName.ToUpperInvariant AndAlso r.SQLDatabase.ToUpperInvariant = cSyncDBAccess.SQLDatabaseName.ToUpperInvariant Then
									If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("No SQL Protect license needed for {0}, {1}", cSyncDBAccess.SQLServerName, cSyncDBAccess.SQLDatabaseName), True, True)
									Continue For
								End If

								If (From p In RulePaths
									Where p.RelationId = r.RelationId And
													p.RootPathId = r.RootPathId And
													p.Action = RelationRulePath.Actions.Backup
									Select p).FirstOrDefault IsNot Nothing Then
									NewServerSet(r.AgentId).ProductUse = NewServerSet(r.AgentId).ProductUse Or ProductFlags.kSQLProtect
								End If
							Next
						Next
					End If
				Next

				' Relations run by SQLMailbox or disabled schedules are left out of the Archive
				' Source and ComAgent checks below.
				Dim ExcludedRelationIds As List(Of Integer) = (From d In JobDefinitions
										Join s In Schedules On d.ScheduleId Equals s.ScheduleId
										Where (s.Flags And Schedule.SchFlags.SQLMailbox) <> 0 Or (s.Flags And Schedule.SchFlags.Disabled) <> 0
										Select d.RelationId Distinct).ToList


				For Each root In roots

					Dim r = root
					If Not ExcludedRelationIds.Contains(r.RelationId) Then

						Dim calledback As Boolean = False
						' calledback becomes True when any rule of the relation has method 4, 5,
						' 6, 9 or 10, or a value outside the listed ranges; methods 2, 3, 7, 8 and
						' 11 to 15 leave it unchanged. For example, rules with methods 2 and 12
						' give False, and 2 and 20 give True.
						For Each rule In (From ult In RelRules Where ult.RelationId = r.RelationId Select ult).ToList
							Select Case rule.Method
								Case 4, 5, 6, 9, 10
									calledback = True
								Case 2, 3, 7, 8, 11 To 15
								Case Else
									calledback = True
							End Select
						Next

						If calledback Then
							Dim uRoot = (From rp As RootPath In roots _
										 Where rp.RelationId = r.RelationId _
										 Select rp).ToList
							Dim keepOlder As Boolean = False
							If calledback Then
								' Archive Source applies only when some root of the relation has
								' BackupDeletedFiles; then each root's server gets it if any of
								' that root's rule paths has bit 1 of Flags clear.
								For Each rpx In uRoot
									If (rpx.Flags And RootFlags.BackupDeletedFiles) <> 0 Then keepOlder = True
								Next
							End If

							If keepOlder Then
								For Each rpx In uRoot
									Dim uServer = NewServerSet(rpx.ServerId)
									For Each rrp In (From rr In RulePaths Where rr.RelationId = r.RelationId AndAlso rr.RootPathId = rpx.RootPathId Select rr).ToList
										If (rrp.Flags And 1) = 0 Then
											If keepOlder Then
												uServer.ProductUse = uServer.ProductUse Or ProductFlags.kArchiveSrc
											End If
										End If
									Next
								Next
							End If

						End If

						' Agents of the relation's roots that have a job without ForceTestBusy;
						' they need ComAgent when work crosses machines.
						Dim AgentIds As List(Of Integer) = (From rp In roots _
															Join rr In RootJobs On rp.RelationId Equals rr.RelationId _
															Where rp.RelationId = r.RelationId AndAlso (rr.Flags And RelationJob.JobFlags.ForceTestBusy) = 0 _
															Select rp.AgentId Distinct).ToList
						Dim AgentServers As List(Of MELRADEXServerItem) = (From s In NewServerSet.Servers Where AgentIds.Contains(s.ServerId) Select s).ToList
						Dim MultiServer As Boolean = False
						' MultiServer is True when more than one server runs the scheduler, or
						' when an agent is not a scheduler server. For example, scheduler servers
						' {1} and agents {1, 4} give True, while no scheduler servers and one
						' agent leave it False.
						If SureSyncServerIds.Count > 0 OrElse AgentIds.Count > 1 Then
							MultiServer = (From s In AgentServers Where Not SureSyncServerIds.Contains(s.ServerId) Select True).FirstOrDefault
						End If
						If SureSyncServerIds.Count > 1 Then MultiServer = True
						If MultiServer Then
							For Each s In AgentServers
								s.ProductUse = s.ProductUse Or ProductFlags.kComAgentUse
							Next
						End If
					End If

				Next

				' With a workstation-only primary license, the scheduler servers lose ComAgent use
				' unless some other server uses ComAgent or more than one server runs the
				' scheduler.
				If cSPILicense.LicenseSummary(cSPILicense.PrimaryProductId).Servers = 0 AndAlso cSPILicense.LicenseSummary(cSPILicense.PrimaryProductId).Workstations > 0 Then
					If Not (From s In NewServerSet.Servers Where (s.ProductUse And ProductFlags.kComAgentUse) <> 0 AndAlso (SureSyncServerIds.Count > 1 OrElse Not SureSyncServerIds.Contains(s.ServerId)) Select True).FirstOrDefault Then
						For Each s In (From s1 In NewServerSet.Servers Where SureSyncServerIds.Contains(s1.ServerId) Select s1).ToList
							s.ProductUse = s.ProductUse And Not ProductFlags.kComAgentUse
						Next
					End If
				End If


				'Now, flag each server record for use by each product
				For Each s In NewServerSet.Servers
					Dim CurSvr As MELRADEXServerItem = s 'anchor "let"

					' For the local machine, whose type is still unknown, the local service is
					' bound when workstation licenses exist, so its type can be found before
					' counting.
					If CurSvr.SvrInfo.SV_Type = WinAPIs.SV_101_TYPES.SV_TYPE_NONE Then
						If NewServerSet.LocalServer IsNot Nothing AndAlso CurSvr.ServerId = NewServerSet.LocalServer.ServerId Then
							If cSPILicense.LicenseSummary(cSPILicense.PrimaryProductId).Workstations > 0 Then
								CurSvr.UseServer(ServiceSet.LocalServiceItem)
							End If
						End If
					End If
					If CurSvr.SvrInfo.SV_Type = WinAPIs.SV_101_TYPES.SV_TYPE_NONE Then
						CurSvr.Flags = CurSvr.Flags And Not ServersFlags.Workstation
					End If

					If CurSvr.IsServer Then
						CurSvr.Flags = CurSvr.Flags And Not ServersFlags.Workstation
					Else
						CurSvr.Flags = CurSvr.Flags Or ServersFlags.Workstation
					End If

					' A server whose type is still unknown and which has no provider is skipped,
					' so no usage is counted for it.
					If CurSvr.SvrInfo.SV_Type = WinAPIs.SV_101_TYPES.SV_TYPE_NONE AndAlso Len(CurSvr.SvrInfo.Provider) = 0 Then
						Continue For
					End If

					' SureSync usage is counted for servers with roots, and for the local
					' non-server machine when the primary product is SureSync and workstation
					' licenses exist.
					If CurSvr.RootRefCount > 0 OrElse (cSPILicense.PrimaryProductId = MELRADEXBase.ProductIds.kSureSync AndAlso Not CurSvr.IsServer AndAlso cSPILicense.LicenseSummary(cSPILicense.PrimaryProductId).Workstations > 0 AndAlso CurSvr.ServerName.Equals(MachineName.LocalMachine.ComputerName, StringComparison.InvariantCultureIgnoreCase)) Then

						If cSPILicense.PrimaryProductId = MELRADEXBase.ProductIds.kSureSync Then
							' With no server licenses, a machine counts only if some job names it
							' as BusyMachine (case-insensitive), or if it holds a root of a job
							' that is not busy and has never run.
							If cSPILicense.LicenseSummary(cSPILicense.PrimaryProductId).Servers = 0 Then
								Dim InUse As Boolean = (From r In RootJobs Where r.BusyMachine.ToUpper = CurSvr.ServerName.ToUpper Select True).FirstOrDefault
								If Not InUse Then
									InUse = (From j In RootJobs
											 Join rp In roots On j.RelationId Equals rp.RelationId
											 Join s2 In NewServerSet.Servers On rp.ServerId Equals s2.ServerId
											 Where j.BusyMachine = "" AndAlso s2.ServerName = CurSvr.ServerName AndAlso j.LastExecuted = MELRADEXBase.DBDateZero
											 Select True).FirstOrDefault
								End If
								If InUse Then
									CountUsage(s, cSPILicense.PrimaryProductId, ProductFlags.kSureSync)
								End If

							ElseIf CurSvr.RootRefCount > 0 Then
								CountUsage(s, cSPILicense.PrimaryProductId, ProductFlags.kSureSync)
							Else
								' A flag of 0 makes CountUsage register the machine without adding
								' to the used counts and leaves it licensed.
								CountUsage(s, cSPILicense.PrimaryProductId, 0)
							End If
						End If

					End If

					' Each product bit gathered above is counted against that product's summary,
					' so one server can consume several licenses.
					If (CurSvr.ProductUse And ProductFlags.kLocking) <> 0 Then CountUsage(s, MELRADEXBase.ProductIds.kLocking, ProductFlags.kLocking)
					If (CurSvr.ProductUse And ProductFlags.kComAgentUse) <> 0 Then CountUsage(s, MELRADEXBase.ProductIds.kComAgentLicDummy, ProductFlags.kComAgent)
					If (CurSvr.ProductUse And ProductFlags.kArchiveSrc) <> 0 Then CountUsage(s, MELRADEXBase.ProductIds.kArchiveSource, ProductFlags.kArchiveSrc)
					If (CurSvr.ProductUse And ProductFlags.kSQLProtect) <> 0 Then CountUsage(s, MELRADEXBase.ProductIds.kSQLProtect, ProductFlags.kSQLProtect)
					If (CurSvr.ProductUse And ProductFlags.kSyncEndPoint) <> 0 Then CountUsage(s, MELRADEXBase.ProductIds.kEndPoint, ProductFlags.kSyncEndPoint)

					If cSPI.cMELRADEXLog.LogIsActive Then
						Dim sb As New System.Text.StringBuilder(4096)
						sb.Append(CurSvr.ToString)
						sb.Append(Environment.NewLine)
						sb.Append(CurSvr.ServerName)
						If CurSvr.IsServer Then
							sb.Append(" is licensed as a Server for: ")
						Else
							sb.Append(" is licensed as a Workstation for: ")
						End If
						If (CurSvr.LicensedUse And ProductFlags.kSureSync) <> 0 Then sb.Append("SureSync, ")
						If (CurSvr.LicensedUse And ProductFlags.kComAgent) <> 0 Then sb.Append("ComAgent, ")
						If (CurSvr.LicensedUse And ProductFlags.kArchiveSrc) <> 0 Then sb.Append("Archive Source, ")
						If (CurSvr.LicensedUse And ProductFlags.kMigratePro) <> 0 Then sb.Append("MigratePro, ")
						If (CurSvr.LicensedUse And ProductFlags.kLocking) <> 0 Then sb.Append("Locking, ")
						If (CurSvr.LicensedUse And ProductFlags.kSyncEndPoint) <> 0 Then sb.Append("SureSync Endpoint, ")
						If (CurSvr.LicensedUse And ProductFlags.kSQLProtect) <> 0 Then sb.Append("SQL Protect, ")
						' The trailing ", " of the last product is trimmed from the log line.
						cSPI.cMELRADEXLog.InsertMsg(sb.ToString.TrimEnd(" "c).TrimEnd(","c), True, True)
					End If

				Next

				' When the local machine is a licensed SureSync server, workstation usage for
				' SureSync is reset to zero.
				If ssproducts.Contains(MELRADEXBase.ProductIds.kSureSync) AndAlso NewServerSet.LocalServer IsNot Nothing AndAlso NewServerSet.LocalServer.IsServer AndAlso cSPILicense.LicenseSummary(MELRADEXBase.ProductIds.kSureSync).Servers > 0 Then
					cSPILicense.LicenseSummary(MELRADEXBase.ProductIds.kSureSync).UsedWrksta = 0
				End If

				' The product kNull selects every product, and only unlicensed and expiring
				' entries are returned; they are appended to InvalidMsg after a line break when it
				' already has text.
				Dim CantActivateMsg As String = MachineList(MELRADEXBase.ProductIds.kNull, False, True, False, True)
				If Len(CantActivateMsg) > 0 Then
					If Len(InvalidMsg) > 0 Then InvalidMsg &= vbCrLf
					InvalidMsg &= CantActivateMsg
				End If

				Dim updated As Boolean = NewServerSet.UpdateDatabase(SureSyncEnt)

				' The scan time is saved as "LastMSR" so the next call can skip the scan until
				' something changes.
				cSyncDBAccess.ControlValueSet("LastMSR", DateTime.UtcNow)
				If cSPI.MELRADEXProgramId = MELRADEXBase.MELRADEXProgramIds.kSQLSyncConsole Then
					cSyncDBAccess.ControlValueSet("LastLocal", MachineName.LocalMachine.ComputerName)
				End If

				' After a database change, the local service is asked for its status with the
				' ServerStatusLocked flag; any error from that call is ignored.
				If updated Then
					Try
						ServiceSet.LocalServiceItem.StatusGetServiceStatus(StatusServiceStatus.Status_Flags.ServerStatusLocked)
					Catch ex As Exception
					End Try
				End If

			Finally
				If SureSyncEnt IsNot Nothing Then SureSyncEnt.Dispose()
			End Try


		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex)
		Finally
			If NewServerSet IsNot Nothing Then
				RemoveHandler NewServerSet.ServerSet_LogEvent, AddressOf ServerSet_ServerSet_LogEvent
				RemoveHandler NewServerSet.GettingServerInfo, AddressOf ServerSet_GettingServerInfo
				If ServerSet Is Nothing Then NewServerSet.Dispose()
				NewServerSet = Nothing
			End If

			cSPI.MELRADEXExit(ExitIndent)
		End Try
	End Sub

	''' <summary>
	''' Registers one server against one product's summary, adding its activation when missing,
	''' increasing the used counts, deciding whether it can or must be activated and setting
	''' IsLicensed and the server's LicensedUse bit. A ValidLicFlag of 0 registers the machine
	''' without counting it and leaves it licensed.
	''' </summary>
	Private Sub CountUsage(ServerItem As MELRADEXServerItem, ProductId As MELRADEXBase.ProductIds, ValidLicFlag As ProductFlags)

		Dim lsum As SPILicense.SPI_LicenseSummary = cSPILicense.LicenseSummary(ProductId)

		Dim bIsServer As Boolean = ServerItem.IsServer

		' SQL Protect always counts as a server and Endpoint always as a workstation, whatever
		' IsServer reports.
		If ProductId = MELRADEXBase.ProductIds.kSQLProtect Then
			bIsServer = True
		ElseIf ProductId = MELRADEXBase.ProductIds.kEndPoint Then
			bIsServer = False
		End If

		If lsum.ActiveMachines Is Nothing Then
			lsum.ActiveMachines = New Dictionary(Of String, SPILicense.SPI_ActiveMachine)(256, StringComparer.OrdinalIgnoreCase)
		End If

		Dim ActiveMachine As SPILicense.SPI_ActiveMachine

		ActiveMachine = lsum.FindActiveMachine(ServerItem.NICMAC, ServerItem.SID, ServerItem.ServerName)

		' A new machine has an empty activation id and a count of one of its kind. It expires
		' after TempActivationDays, or after 10 days when that is 0, but never later than a set
		' summary expiration. For example, with 0 days and a summary expiring in 3 days, the
		' machine expires in 3 days.
		If ActiveMachine Is Nothing Then
			ActiveMachine = New SPILicense.SPI_ActiveMachine()
			With ActiveMachine
				.ActivationId = Guid.Empty
				.ComputerName = ServerItem.ServerName
				.Flags = 0
				.SID = ServerItem.SID
				.NICMAC = ServerItem.NICMAC
				If bIsServer Then
					.ServerCount = 1
				Else
					.WorkstationCount = 1
				End If
			End With

			lsum.ActiveMachines.Add(ActiveMachine.Key, ActiveMachine)

			If lsum.TempActivationDays > 0 Then
				ActiveMachine.Expiration = Today.AddDays(lsum.TempActivationDays)
			Else
				ActiveMachine.Expiration = Today.AddDays(10)
			End If

			If lsum.Expiration <> MELRADEXBase.DBDateZero AndAlso lsum.Expiration < ActiveMachine.Expiration Then ActiveMachine.Expiration = lsum.Expiration
		End If

		'If the machine was deactivated in the past and is appearing as a licensed machine again it is likely because the database was restored to a state preceding the deactivation, so the activation must now be taken from the temp license.
		If ActiveMachine.FromPrimaryLicense AndAlso Not ActiveMachine.IsLicensed Then
			ActiveMachine.FromPrimaryLicense = False
			ActiveMachine.FromTempLicense = True
		End If

		' IsLicensed is cleared and computed again below on every path except the early expiry
		' exit, where it stays False.
		ActiveMachine.IsLicensed = False
		Dim CanActivate As Boolean = lsum.ActivationRequired
		' For SureSync, activation is ruled out for servers without server licenses, for non-local
		' workstations without server licenses, and for workstations when server licenses exist,
		' unless it is the local machine with workstation licenses and activation required.
		If ProductId = MELRADEXBase.ProductIds.kSureSync Then
			If lsum.Servers = 0 AndAlso bIsServer Then
				CanActivate = False
			ElseIf lsum.Servers = 0 AndAlso Not bIsServer AndAlso Not ServerItem.ServerName.Equals(MachineName.LocalMachine.ComputerName, StringComparison.InvariantCultureIgnoreCase) Then
				CanActivate = False
			ElseIf lsum.Servers > 0 AndAlso Not bIsServer Then
				CanActivate = False
				If lsum.Workstations > 0 AndAlso lsum.ActivationRequired AndAlso ServerItem.ServerName.Equals(MachineName.LocalMachine.ComputerName, StringComparison.InvariantCultureIgnoreCase) Then
					CanActivate = True
				End If
			End If
		End If

		' Only machines that are not yet activated add to the used counts. An unknown type adds to
		' UsedUndetermined but is tested against the server count. For example, Servers 3 and
		' TrialServers 1 with UsedServers reaching 3 give 3 > 2, so kNeedLicense is set.
		If ActiveMachine.ActivationId = Guid.Empty AndAlso ValidLicFlag <> 0 Then
			If ServerItem.ServerType = WinAPIs.SV_101_TYPES.SV_TYPE_NONE Then
				lsum.UsedUndetermined += 1
				If lsum.UsedServers > lsum.Servers - lsum.TrialServers Then
					ActiveMachine.Flags = ActiveMachine.Flags Or SPILicense.Activations_Flags.kNeedLicense
				End If
			ElseIf bIsServer Then
				lsum.UsedServers += 1
				If lsum.UsedServers > lsum.Servers - lsum.TrialServers Then
					ActiveMachine.Flags = ActiveMachine.Flags Or SPILicense.Activations_Flags.kNeedLicense
				ElseIf lsum.UsedServers <= lsum.Servers - lsum.TempServers Then
					'Since we are licensed, we can clear the expiration if we can account for all servers now
					lsum.Expiration = MELRADEXBase.DBDateZero
				End If
			Else
				' Only the local computer adds to UsedWrksta; other workstations are compared with
				' the current count without raising it.
				If ServerItem.ServerName.Equals(MachineName.LocalMachine.ComputerName, StringComparison.InvariantCultureIgnoreCase) Then
					lsum.UsedWrksta += 1
				End If
				If lsum.UsedWrksta > lsum.Workstations - lsum.TrialWrksta Then
					ActiveMachine.Flags = ActiveMachine.Flags Or SPILicense.Activations_Flags.kNeedLicense
				ElseIf lsum.UsedWrksta <= lsum.Workstations - lsum.TempWorkstations Then
					'Since we are licensed, we can clear the expiration if we can account for all workstations now
					lsum.Expiration = MELRADEXBase.DBDateZero
				End If
			End If
		End If

		If (ActiveMachine.Flags And SPILicense.Activations_Flags.kNeedLicense) <> 0 Then
			CanActivate = False
		End If

		' A machine that can activate, has a known type and is in neither license is marked as
		' needing activation and placed in the temporary license, and the summary is marked for
		' saving.
		If CanActivate AndAlso ServerItem.ServerType <> WinAPIs.SV_101_TYPES.SV_TYPE_NONE AndAlso Not ActiveMachine.FromPrimaryLicense AndAlso Not ActiveMachine.FromTempLicense Then
			ActiveMachine.Flags = ActiveMachine.Flags Or SPILicense.Activations_Flags.kNeedActivation
			ActiveMachine.FromTempLicense = True
			lsum.UpdatePending = True
		End If

		If CanActivate Then
			' With kMachLicNoExpire and no pending activation, the expiry check is skipped.
			' Otherwise, a temporary machine when TempActivationDays is 0, or an expiration on or
			' before today, marks the server Expired and returns with IsLicensed False and
			' LicensedUse unchanged.
			If (lsum.LicOptions And SPILicense.LicenseOptions.kMachLicNoExpire) <> 0 AndAlso (ActiveMachine.Flags And SPILicense.Activations_Flags.kNeedActivation) = 0 Then
			Else
				If (lsum.TempActivationDays = 0 AndAlso Not ActiveMachine.FromPrimaryLicense) OrElse (ActiveMachine.Expiration <> MELRADEXBase.DBDateZero AndAlso ActiveMachine.Expiration <= Today) Then
					ServerItem.Flags = ServerItem.Flags Or ServersFlags.Expired
					Exit Sub
				End If
			End If
		End If

		If ValidLicFlag <> 0 Then

			' A server that already holds this product bit from a primary activation stays
			' licensed without further checks.
			If (ServerItem.LicensedUse And ValidLicFlag) = ValidLicFlag Then
				ActiveMachine.IsLicensed = True
			ElseIf ProductId = MELRADEXBase.ProductIds.kSureSync Then

				If bIsServer Then
					' For example, with Servers 0 and Workstations 5, a third used server gives
					' UsedServers 3 > 2 and is unlicensed, while the second is licensed.
					If (lsum.UsedServers > lsum.Servers AndAlso lsum.Servers > 0) OrElse (lsum.Servers = 0 AndAlso lsum.Workstations = 0) OrElse (lsum.Servers = 0 AndAlso lsum.UsedServers > 2) Then
						ActiveMachine.IsLicensed = False
						ServerItem.LicensedUse = ServerItem.LicensedUse And (Not (ValidLicFlag))
					Else
						ActiveMachine.IsLicensed = True
						ServerItem.LicensedUse = ServerItem.LicensedUse Or ValidLicFlag
					End If
				Else
					' A SureSync workstation is unlicensed only without server licenses and with
					' no room left among the workstation licenses. When server licenses exist it
					' is licensed but flagged kNeedWhiteList, which NumActivated uses to leave it
					' out of the need-activation count.
					If (lsum.UsedWrksta > lsum.Workstations OrElse lsum.Workstations = 0) AndAlso lsum.Servers = 0 Then
						ActiveMachine.IsLicensed = False
						ServerItem.LicensedUse = ServerItem.LicensedUse And (Not (ValidLicFlag))
					Else
						ActiveMachine.IsLicensed = True
						ServerItem.LicensedUse = ServerItem.LicensedUse Or ValidLicFlag
						If lsum.Servers > 0 Then ActiveMachine.Flags = ActiveMachine.Flags Or SPILicense.Activations_Flags.kNeedWhiteList
					End If
				End If

			Else
				' Other products license a machine only if there are licenses of its kind and the
				' used count has not gone over them.
				If bIsServer Then
					If lsum.Servers = 0 OrElse lsum.UsedServers > lsum.Servers Then
						ActiveMachine.IsLicensed = False
						ServerItem.LicensedUse = ServerItem.LicensedUse And (Not (ValidLicFlag))
					Else
						ActiveMachine.IsLicensed = True
						ServerItem.LicensedUse = ServerItem.LicensedUse Or ValidLicFlag
					End If
				Else
					If lsum.Workstations = 0 OrElse lsum.UsedWrksta > lsum.Workstations Then
						ActiveMachine.IsLicensed = False
						ServerItem.LicensedUse = ServerItem.LicensedUse And (Not (ValidLicFlag))
					Else
						ActiveMachine.IsLicensed = True
						ServerItem.LicensedUse = ServerItem.LicensedUse Or ValidLicFlag
					End If
				End If
			End If
		Else
			ActiveMachine.IsLicensed = True
		End If

		lsum = Nothing

	End Sub

	''' <summary>
	''' Builds a user message from the summaries of one product, or all when ProductId is kNull. The
	''' flags choose whether licensed, unlicensed, deactivated or soon-expiring entries appear.
	''' </summary>
	Friend Function MachineList(ProductId As MELRADEXBase.ProductIds, ReturnLicensed As Boolean, ReturnUnlicensed As Boolean, ReturnDeactivated As Boolean, ReturnExpiring As Boolean) As String
		Dim sb As New StringBuilder(512)
		Dim Today As DateTime = DateAndTime.Today
		' Anything that expires before today plus five days counts as expiring soon.
		Dim ExpireFrom As DateTime = Today.AddDays(5)
		For Each Prod In cSPILicense.LicenseSummaries
			If ProductId = MELRADEXBase.ProductIds.kNull OrElse Prod.Key = ProductId Then
				Dim lsum = Prod.Value

				If ReturnExpiring Then
					If lsum.Servers + lsum.Workstations > 0 AndAlso lsum.Expiration <> MELRADEXBase.DBDateZero AndAlso lsum.Expiration < ExpireFrom Then
						If sb.Length > 0 Then
							sb.Append(vbCrLf)
							sb.Append(vbCrLf)
						End If
						sb.AppendFormat("You have licenses for {0} that will expire on {1:d}. ", cSPI.MELRADEX_ProductNameAndVersionFromId(Prod.Key), lsum.Expiration.Date)
					End If

					If lsum.ActiveMachines IsNot Nothing Then
						Dim expMsg As New StringBuilder(256)
						For Each dict In lsum.ActiveMachines
							Dim act = dict.Value
							If act.ServerCount + act.WorkstationCount > 0 Then
								If act.IsLicensed AndAlso act.Expiration <> MELRADEXBase.DBDateZero AndAlso act.Expiration < ExpireFrom Then
									' A machine's own expiry is listed when it has no workstation
									' count or the product has no server licenses, so workstations
									' under a server license are not reported.
									If act.WorkstationCount = 0 OrElse Prod.Value.Servers = 0 Then
										If expMsg.Length > 0 Then expMsg.Append(", ")
										expMsg.AppendFormat("{0} ({1:d})", dict.Key, act.Expiration)
									End If
								End If
							End If
							act = Nothing
						Next
						If expMsg.Length > 0 Then
							sb.Append(vbCrLf)
							sb.Append(vbCrLf)
							If cSPILicense.AllProductsAllowingActivation.Contains(Prod.Key) Then
								sb.AppendFormat("You have licenses expiring or activations required soon for {0} on the following machines. ", cSPI.MELRADEX_ProductNameAndVersionFromId(Prod.Key))
								sb.Append("To activate licenses, click on the Licenses button in the SureSync Desktop ribbon bar and click on the ""Activations…"" button. ")
							Else
								sb.AppendFormat("You have licenses expiring soon for {0} on the following machines: ", cSPI.MELRADEX_ProductNameAndVersionFromId(Prod.Key))
							End If
							sb.Append(Environment.NewLine)
							sb.Append(expMsg.ToString)
						End If
					End If

				End If
				lsum = Nothing


				If Prod.Value.ActiveMachines IsNot Nothing Then
					Dim ServerPass As Boolean = True
					' The loop runs twice, first for machines with a server count and then for the
					' rest. Each pass lists licensed, then unlicensed, then deactivated machines,
					' sorted by key, so servers come before workstations.
					Do
						'We put all the licensed servers into sb, then all the licensed workstations into sb again, this insures the sorting by machine type

						Dim sbLicensed As New StringBuilder(256)
						Dim sbUnlicensed As New StringBuilder(256)
						Dim sbDeactivated As New StringBuilder(256)
						Dim SortedList As New SortedDictionary(Of String, SPILicense.SPI_ActiveMachine)(Prod.Value.ActiveMachines)

						For Each kvp In SortedList
							With kvp.Value
								If ((.ServerCount > 0) AndAlso ServerPass) OrElse ((.ServerCount <= 0) AndAlso Not ServerPass) Then
									If ReturnLicensed AndAlso .IsLicensed Then
										If sbLicensed.Length > 0 Then
											sbLicensed.Append(", ")
										Else
											sbLicensed.Append(vbCrLf)
											sbLicensed.Append(vbCrLf)
											If ServerPass Then
												sbLicensed.Append(String.Format(SPI_Msg(4151), cSPI.MELRADEX_ProductNameAndVersionFromId(Prod.Key)))
											Else
												sbLicensed.Append(String.Format(SPI_Msg(4152), cSPI.MELRADEX_ProductNameAndVersionFromId(Prod.Key)))
											End If
											sbLicensed.Append(vbCrLf)
										End If
										sbLicensed.Append(.ComputerName)
										' A licensed machine still needing activation gets a
										' suffix from the message table; one message is used for a
										' non-local SureSync workstation when workstation licenses
										' exist, another for all other cases.
										If (.Flags And SPILicense.Activations_Flags.kNeedActivation) <> 0 AndAlso Not .FromPrimaryLicense Then
											If (Prod.Key = MELRADEXBase.ProductIds.kSureSync AndAlso Prod.Value.Workstations > 0 AndAlso Not ServerPass AndAlso Not (.ComputerName.Equals(MachineName.LocalMachine.ComputerName, StringComparison.InvariantCultureIgnoreCase))) Then
												sbLicensed.Append(SPI_Msg(5351))
											Else
												sbLicensed.Append(SPI_Msg(4175))
											End If
										End If

									ElseIf ReturnUnlicensed AndAlso Not .IsLicensed AndAlso Not .FromPrimaryLicense Then
										' Servers are always listed when unlicensed. Workstations
										' are listed for products other than SureSync, or for
										' SureSync only when there are no server licenses, the
										' machine is local and some workstation is in use.
										If ServerPass OrElse (Prod.Key <> MELRADEXBase.ProductIds.kSureSync OrElse (Prod.Value.Servers = 0 AndAlso (.ComputerName.Equals(MachineName.LocalMachine.ComputerName, StringComparison.InvariantCultureIgnoreCase) AndAlso Prod.Value.UsedWrksta > 0))) Then
											If sbUnlicensed.Length > 0 Then
												sbUnlicensed.Append(", ")
											Else
												sbUnlicensed.Append(vbCrLf)
												sbUnlicensed.Append(vbCrLf)
												If ServerPass Then
													If (.Flags And SPILicense.Activations_Flags.kNeedActivation) <> 0 Then
														sbUnlicensed.Append(String.Format(SPI_Msg(4176), cSPI.MELRADEX_ProductNameAndVersionFromId(Prod.Key)))
													Else
														sbUnlicensed.Append(String.Format(SPI_Msg(4153), cSPI.MELRADEX_ProductNameAndVersionFromId(Prod.Key)))
													End If
												Else
													If (.Flags And SPILicense.Activations_Flags.kNeedActivation) <> 0 Then
														sbUnlicensed.Append(String.Format(SPI_Msg(5352), cSPI.MELRADEX_ProductNameAndVersionFromId(Prod.Key)))
													Else
														sbUnlicensed.Append(String.Format(SPI_Msg(4154), cSPI.MELRADEX_ProductNameAndVersionFromId(Prod.Key)))
													End If
												End If
												sbUnlicensed.Append(vbCrLf)
											End If
											sbUnlicensed.Append(.ComputerName)
											If Prod.Key = MELRADEXBase.ProductIds.kSureSync AndAlso Prod.Value.Workstations > 0 AndAlso Not ServerPass Then
												sbUnlicensed.Append(SPI_Msg(5353))
											End If
										End If
									End If
									' Deactivated means a primary activation that is no longer
									' licensed; it cannot also appear among the unlicensed
									' entries, which exclude primary activations.
									If ReturnDeactivated AndAlso Not .IsLicensed AndAlso .FromPrimaryLicense Then
										If sbDeactivated.Length > 0 Then
											sbDeactivated.Append(", ")
										Else
											sbDeactivated.Append(vbCrLf)
											sbDeactivated.Append(vbCrLf)
											If ServerPass Then
												sbDeactivated.AppendFormat(SPI_Msg(6182), cSPI.MELRADEX_ProductNameAndVersionFromId(Prod.Key))
											Else
												sbDeactivated.AppendFormat(SPI_Msg(6183), cSPI.MELRADEX_ProductNameAndVersionFromId(Prod.Key))
											End If
											sbDeactivated.Append(vbCrLf)
										End If
										sbDeactivated.Append(.ComputerName)
									End If
								End If
							End With
						Next

						If sbLicensed.Length > 0 Then sb.Append(sbLicensed.ToString)
						If sbUnlicensed.Length > 0 Then sb.Append(sbUnlicensed.ToString)
						If sbDeactivated.Length > 0 Then sb.Append(sbDeactivated.ToString)

						If Not ServerPass Then Exit Do
						ServerPass = False
					Loop

				End If

			End If
		Next

		Return sb.ToString

	End Function

	''' <summary>
	''' Returns the result of SPILicense.SaveLicenseChanges, which also fills the two ByRef counts.
	''' It returns False without touching storage when no summary has UpdatePending and ForceWrite
	''' is off, and it also returns False when it fails, since errors only go to DebugNotify.
	''' </summary>
	Public Function SaveLicenseChanges(Optional ByRef NumActivated As Integer = 0, Optional ByRef NumNeedActivation As Integer = 0, Optional ForceWrite As Boolean = False) As Boolean

		Dim bUpdatedLicense As Boolean
		Dim ExitIndent As Integer
		Dim LicenseChanged As Boolean = False

		Try

			ExitIndent = cSPI.MELRADEXEnter("SyncLicense.SaveLicenseChanges")

			For Each lsum In cSPILicense.LicenseSummaries
				If lsum.Value.UpdatePending Then
					bUpdatedLicense = True
					Exit For
				End If
			Next

			If Not bUpdatedLicense AndAlso Not ForceWrite Then Exit Function

			Dim SureSyncEnt As SureSyncEntities = cSyncDBAccess.CreateDBContext(,,)

			Try

				Dim pLicRow As License = EntityHelper.ExecuteLinqQuery(Of License)(Function() (From l As License In SureSyncEnt.Licenses Where (l.Serial = "PL") Select (l)).FirstOrDefault, "PrimLicRow")
				Dim TLicRow As License = EntityHelper.ExecuteLinqQuery(Of License)(Function() (From l As License In SureSyncEnt.Licenses Where (l.Serial = "TL") Select (l)).FirstOrDefault, "TempLicRow")

				' Both rows must exist, which GetLicenses ensures after an install; otherwise the
				' exception leaves everything unsaved.
				If pLicRow Is Nothing Then Throw New ApplicationException("No primary licensing information is present. ")
				If TLicRow Is Nothing Then Throw New ApplicationException("No temporary licensing information is present. ")

				LicenseChanged = cSPILicense.SaveLicenseChanges(bUpdatedLicense, NumActivated, NumNeedActivation)

				If bUpdatedLicense OrElse ForceWrite Then

					' Only ForceWrite regenerates the primary row from SPILicense; otherwise the
					' primary file is rewritten from the row's current text.
					If ForceWrite Then
						pLicRow.Flags = 0
						pLicRow.AlterDate = DateTime.UtcNow
						pLicRow.AlterUser = Environment.UserDomainName & "\" & Environment.UserName
						pLicRow.License1 = cSPILicense.PrimaryLicenseXML()
					End If

					Dim DBFolder As String = cSPI.SharedDataFolderForProductVersion

					If Not Directory.Exists(DBFolder) Then Directory.CreateDirectory(DBFolder)

					Dim LicFileName As String = "SPILicense.lic"
					If File.Exists(DBFolder & LicFileName) Then File.Delete(DBFolder & LicFileName)
					File.WriteAllText(DBFolder & LicFileName, pLicRow.License1, New UTF8Encoding(True, True))

					Dim TempLicString As String = cSPILicense.TempLicenseXML
					TLicRow.Flags = 0
					TLicRow.AlterDate = DateTime.UtcNow
					TLicRow.AlterUser = Environment.UserDomainName & "\" & Environment.UserName
					TLicRow.License1 = TempLicString

					' A concurrency failure on save is ignored, and the audit file is still
					' written with the new temporary XML.
					Try
						cSyncDBAccess.SaveChanges(SureSyncEnt)
					Catch ex As System.Data.DBConcurrencyException
					End Try

					If File.Exists(AuditPath & AuditFileName) Then File.Delete(AuditPath & AuditFileName)
					File.WriteAllText(AuditPath & AuditFileName, TempLicString, New UTF8Encoding(True, True))
					File.SetAttributes(AuditPath & AuditFileName, FileAttributes.Hidden Or FileAttributes.System)
				End If

			Finally
				If SureSyncEnt IsNot Nothing Then SureSyncEnt.Dispose()
			End Try


		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex)
		Finally
			cSPI.MELRADEXExit(ExitIndent)
		End Try

		Return LicenseChanged

	End Function

	Private ReadOnly Property AuditPath As String
		Get
			' The audit folder sits under the shared data folder, is created on first use and
			' hidden; the trailing backslash is cut off before setting the attributes.
			Dim Apath As String = cSPI.SharedDataFolder & "\{D600CBCA-4B93-4CEA-B603-6BEB4A3FF14A}\"
			If Not Directory.Exists(Apath) Then
				Directory.CreateDirectory(Apath)
				File.SetAttributes(Apath.Substring(0, Apath.Length - 1), FileAttributes.Hidden Or FileAttributes.System)
			End If
			Return Apath
		End Get
	End Property

	Private ReadOnly Property AuditFileName As String
		Get
			' The name is the integer value of the primary product id followed by ".adt", so each
			' primary product keeps its own audit file.
			Return CInt(cSPILicense.PrimaryProductId).ToString & ".adt"
		End Get
	End Property

	Public Sub Dispose() Implements IDisposable.Dispose
		Me.Dispose(False)
		GC.SuppressFinalize(Me) ' Use SuppressFinalize in case a subclass of this type implements a finalizer.
	End Sub

	''' <summary>
	''' Only the per-instance SPILicense is disposed; the shared fields stay in place for other
	''' instances. Errors are reported, not thrown.
	''' </summary>
	Protected Overridable Sub Dispose(FromFinalize As Boolean)
		Dim nIndent As Integer
		Try
			nIndent = cSPI.MELRADEXEnter("SyncLicense.Dispose FromFinalize=" & FromFinalize)

			'Dispose of our copy of non-shared reference objects
			If m_cSPILicense IsNot Nothing Then
				m_cSPILicense.Dispose()
				m_cSPILicense = Nothing
			End If

		Catch ex As Exception
			SPI_AssertErrAttach(ex)
			g_WPFThemes.DebugNotify(ex)
		Finally
			cSPI.MELRADEXExit(nIndent)
		End Try
	End Sub

	''' <summary>
	''' Counts the activations of one product: the return value counts primary activations with a
	''' nonzero count. NumNeedActivation counts temporary machines flagged for activation but not
	''' for licensing, except workstations flagged kNeedWhiteList, and NumDeactivated counts primary
	''' activations that are no longer licensed.
	''' </summary>
	Friend Function NumActivated(ProdId As MELRADEXBase.ProductIds, ByRef NumNeedActivation As Integer, ByRef NumDeactivated As Integer) As Integer
		Dim ExitIndent As Integer
		Dim NumAct As Integer = 0

		NumNeedActivation = 0
		NumDeactivated = 0

		Try
			ExitIndent = cSPI.MELRADEXEnter("SyncLicense.NumActivated")

			Dim lsum As SPILicense.SPI_LicenseSummary = cSPILicense.LicenseSummary(ProdId)
			If lsum.ActiveMachines IsNot Nothing Then
				For Each Act In lsum.ActiveMachines
					Dim ActiveMachine As SPILicense.SPI_ActiveMachine = Act.Value
					If ActiveMachine.FromPrimaryLicense AndAlso Not ActiveMachine.IsLicensed Then
						NumDeactivated += 1
					ElseIf ActiveMachine.ServerCount > 0 OrElse ActiveMachine.WorkstationCount > 0 Then
						If ActiveMachine.FromPrimaryLicense Then
							NumAct += 1
						ElseIf ActiveMachine.FromTempLicense AndAlso (ActiveMachine.Flags And SPILicense.Activations_Flags.kNeedActivation) <> 0 AndAlso (ActiveMachine.Flags And SPILicense.Activations_Flags.kNeedLicense) = 0 Then
							If ActiveMachine.WorkstationCount = 0 OrElse (ActiveMachine.Flags And SPILicense.Activations_Flags.kNeedWhiteList) = 0 Then
								NumNeedActivation += 1
							End If
						End If
					End If
				Next
			End If
			lsum = Nothing

		Catch ex As Exception
			SPI_AssertErrAttach(ex)
			Throw
		Finally
			cSPI.MELRADEXExit(ExitIndent)
		End Try

		Return NumAct

	End Function

	Public ReadOnly Property ArchiveLicense As Boolean
		Get
			Dim lsum As SPILicense.SPI_LicenseSummary = cSPILicense.LicenseSummary(MELRADEXBase.ProductIds.kArchiveSource)
			Return (lsum.Servers > 0 OrElse lsum.Workstations > 0)
		End Get
	End Property

	Public ReadOnly Property LicensedCompany As String
		Get
			Return cSPILicense.LicensedOrgName
		End Get
	End Property

	Public ReadOnly Property LicensedOrgId As String
		Get
			Return cSPILicense.LicensedOrgId.ToString
		End Get
	End Property

	''' <summary>
	''' Any exception from GetLicenses is swallowed, although GetLicenses already turns most
	''' failures into LicMsgs text, which this wrapper does not read.
	''' </summary>
	Public Sub LoadLicenses(Optional ForceScan As Boolean = False, Optional UpdateServers As Boolean = False)
		Try
			' Loads licenses without a dialog (by default without a scan and without updating servers).
			GetLicenses(ForceScan, False, UpdateServers, Nothing, "")
		Catch ex As Exception
			'ignore errors during load licenses
		End Try
	End Sub

	''' <summary>
	''' Loads the licenses and returns whether the program may run. Without any product summary it
	''' is still valid when there is a UI, so the user can install a license.
	''' </summary>
	Public Function VerifyLicense(ForceScan As Boolean, UpdateServers As Boolean) As Boolean 'read & check the license at startup or activation/install
		Dim ExitIndent As Integer
		Dim licErrMsg As String = ""
		Dim UseProductName As Boolean = False
		Dim Valid As Boolean = False

		Try
			ExitIndent = cSPI.MELRADEXEnter("SyncLicense.VerifyLicense")

			Try
				LoadLicenses(ForceScan, UpdateServers)
			Catch ex As Exception
				'ignore errors during startup/update/activation
			End Try

			Valid = cSPILicense.LicenseSummaries.Count > 0

			If Not Valid Then
				If cSPI.MELRADEXProgramId = MELRADEXBase.MELRADEXProgramIds.kSQLSyncScheduler Then
					UseProductName = True
					licErrMsg = String.Format(SPI_Msg(6446), cSPI.ProductName) & vbCrLf & vbCrLf & SPI_Msg(6447) & SPI_Msg(6448)
				Else
					licErrMsg = String.Format(SPI_Msg(2863), cSPI.ProductName) & SPI_Msg(2864)
				End If
				Valid = Not cSPI.NoUserInterface
			Else
				Dim osVer As String = ""
				Try
					' The registry value ProductType reads WinNT on Windows client editions; on
					' any other value SureSync needs at least one server license, and without one
					' it is valid only when there is a UI.
					Dim regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\ProductOptions", False)
					If regKey IsNot Nothing Then
						osVer = regKey.GetValue("ProductType")
						regKey.Close()
						regKey = Nothing
					End If
				Catch ex As Exception
					cSPI.MELRADEX_ErrAttach(0, "", False, -1, False, 0, 0, ex, "")
				End Try
				If UCase(osVer) <> "WINNT" AndAlso cSPI.MELRADEX_ProductId = MELRADEXBase.ProductIds.kSureSync Then
					Valid = cSPILicense.LicenseSummary(cSPI.MELRADEX_ProductId).Servers > 0
					If Not Valid Then
						licErrMsg = String.Format(SPI_Msg(1962), cSPI.ProductName, cSPI.ProductName) & SPI_Msg(1963)
						Valid = Not cSPI.NoUserInterface
					End If
				End If
			End If

			If Len(licErrMsg) > 0 Then

				If Not cSPI.NoUserInterface Then DisplayLicenseAlert(licErrMsg, UseProductName)

				' The console logs to the program's own event log, at info severity while still
				' valid and at critical severity otherwise; other programs write a Windows warning
				' event and set the sync status to warning when invalid.
				If cSPI.MELRADEXProgramId = MELRADEXBase.MELRADEXProgramIds.kSQLSyncConsole Then

					cSPI.MELRADEX_ErrClear()
					If Valid Then
						cSyncCommon.LogEvent(MELRADEXBase.EventSeverity.kEvSevTypicalInfo, MELRADEXBase.EventCategory.kEvCatLicensing, licErrMsg)
					Else
						cSyncCommon.LogEvent(MELRADEXBase.EventSeverity.kEvSevCritical, MELRADEXBase.EventCategory.kEvCatLicensing, licErrMsg)
					End If

				Else
					g_cSPIW.SPI_LogEvent(licErrMsg, EventLogEntryType.Warning)
					If Not Valid Then
						cSyncCommon.SyncStatus = SyncStsTypes.kSyncWarning
					End If
				End If

			End If

		Catch ex As Exception
			DebugNotifyLicense(ex)
		Finally
			cSPI.MELRADEXExit(ExitIndent)
		End Try

		Return Valid

	End Function

	' The WPF types are named here alone, so VerifyLicense compiles without WPF (Mono has none).
	Private Sub DisplayLicenseAlert(licErrMsg As String, UseProductName As Boolean)
		g_WPFThemes.DisplayAlert(licErrMsg)
		' With UseProductName, set only for the scheduler without any license, the license dialog
		' opens after the alert.
		If UseProductName Then
			GetSureSyncLicenses(Nothing, True)
		End If
	End Sub

	Private Sub DebugNotifyLicense(ex As Exception)
		g_WPFThemes.DebugNotify(ex)
	End Sub

	''' <summary>
	''' Loads licenses with server update and the optional dialog, and returns True when at least
	''' one product summary exists afterwards.
	''' </summary>
	Public Function GetSureSyncLicenses(ParentForm As Window, DisplayLicenses As Boolean) As Boolean
		Dim ExitIndent As Integer
		Dim Valid As Boolean = False

		Try
			ExitIndent = cSPI.MELRADEXEnter("SyncLicense.GetSureSyncLicenses")

			Try
				GetLicenses(False, DisplayLicenses, True, ParentForm)
				Valid = cSPILicense.LicenseSummaries.Count > 0
			Catch ex As Exception
				SPI_AssertErrAttach(ex)
			End Try

		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex)
		Finally
			cSPI.MELRADEXExit(ExitIndent)
		End Try

		Return Valid

	End Function

	Public Sub DisplayActive()
		Dim ExitIndent As Integer

		Try
			ExitIndent = cSPI.MELRADEXEnter("SyncLicense.DisplayActive")

			' The audit file and the "TL" and "TL-1" rows are deleted. A later GetLicenses that
			' finds a primary row and gets no license string then reports the missing temporary
			' license through LicMsgs.
			If File.Exists(AuditPath & AuditFileName) Then File.Delete(AuditPath & AuditFileName)
			Using SureSyncEnt As SureSyncEntities = cSyncDBAccess.CreateDBContext(,,)
				cSyncDBAccess.ExecuteSqlCommand(SureSyncEnt, "delete Licenses where Serial='TL' or Serial='TL-1' ")
				If cSPI.ProductCategory = MELRADEXBase.ProductCategories.kComAgentProd Then
					'Erase the BusyMachine to mark the jobs as available
					cSyncDBAccess.ExecuteSqlCommand(SureSyncEnt, "Update RelationJobs Set BusyMachine='', AlterDate=GETUTCDATE() ")
				End If
			End Using
		Catch ex As Exception
			SPI_AssertErrAttach(ex)
			Throw
		Finally
			cSPI.MELRADEXExit(ExitIndent)
		End Try
	End Sub

	Private Sub ServerSet_GettingServerInfo(ServerName As String)
		RaiseEvent GettingServerInfo(ServerName)
	End Sub

	''' <summary>
	''' Log events from the server set are merged into one exception object: the higher severity
	''' wins, an empty category is filled and the description is appended, then it goes to the
	''' console's log or to the Windows event log.
	''' </summary>
	Private Sub ServerSet_ServerSet_LogEvent(EventSeverity As MELRADEXBase.EventSeverity, EventCategory As MELRADEXBase.EventCategory, EventDesc As String, FileName As String, ForceEntry As Boolean, AgentName As String, MELRADEXException As MELRADEXException)
		If MELRADEXException Is Nothing Then
			MELRADEXException = New LandaRia.MELRADEXException(cSPI, MELRADEXException, 0, EventDesc, EventSeverity, EventCategory, "")
		Else
			If MELRADEXException.EventSeverity < EventSeverity Then MELRADEXException.EventSeverity = EventSeverity
			If MELRADEXException.EventCategory = 0 Then MELRADEXException.EventCategory = EventCategory
			If Len(EventDesc) > 0 Then MELRADEXException.AddMessage(EventDesc)
		End If

		If cSPI.MELRADEXProgramId = MELRADEXBase.MELRADEXProgramIds.kSQLSyncConsole Then
			cSyncCommon.LogEvent(MELRADEXException, AgentName, FileName, ForceEntry)
		Else
			g_cSPIW.SPI_LogEvent(MELRADEXException.MELRADEX_ExceptionMessage(MELRADEXException), EventLogEntryType.Warning)
		End If
	End Sub

	''' <summary>
	''' Only kMigratePro counts from activations instead of the servers table.
	''' </summary>
	Private Function UsesServersTable(ProductId As MELRADEXBase.ProductIds) As Boolean
		Select Case ProductId
			Case MELRADEXBase.ProductIds.kMigratePro
				UsesServersTable = False
			Case Else
				UsesServersTable = True
		End Select
	End Function

	Public Function DisplayLicenses() As String
		Dim s As New StringBuilder(8192)
		For Each lic In cSPILicense.LicenseSummaries
			s.AppendFormat("Product={0}", lic.Key.ToString)
			s.Append(vbCrLf)
			s.AppendLine(lic.Value.ToString)
			s.Append(vbCrLf)
		Next
		Return s.ToString
	End Function


#Region "Vars"
	''' <summary>
	''' True while the license dialog from GetLicenses is open; it blocks a second dialog and ends
	''' GetLicenses early.
	''' </summary>
	Private Displaying As Boolean
#End Region

End Class
