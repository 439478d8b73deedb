' Prepares a preview run. ProcessCommandLine parses the slash operands, opens and validates the
' database, resolves the named job or schedule to its ids, builds the engine command line in
' m_OutputCmd and connects to a status service. AppInit calls it first and continues only when it
' returns True. AppInit then caches the relation names, root paths, root display names and rules
' in globals, subscribes to status for g_JobIdForJob, and either sends a PrepareJob command
' through the status server or launches SyncFiles.exe locally. The two methods share state through
' module globals and m_ViaScheduler, so ProcessCommandLine must finish before AppInit reaches that
' branch.
Imports System.Data.Entity
Imports System.Windows
Imports SyncSQLDBLib
Imports ZendaTec
Imports LandaRia
Imports SPIStdBaseWLib
Imports ElvaVo
Imports WelreRix

Namespace SyncPreview
Class AppInitializePreview
	''' <summary>
	''' Used as the prefix of the trace entry name, giving "AppInitializePreview.AppInit".
	''' </summary>
	Private Const ModuleName As String = "AppInitializePreview"
	''' <summary>
	''' Set True only when /L carries a non-empty value. AppInit reads it to choose between posting
	''' PrepareJob to the status server and starting SyncFiles.exe itself.
	''' </summary>
	Private m_ViaScheduler As Boolean
	Private m_paramTraceAgent As Boolean

	''' <summary>
	''' Returns True only after the operands are processed and the job has been handed to the
	''' scheduler or to a local engine. Every other path shows an alert or logs the exception, then
	''' returns False.
	''' </summary>
	Public Function AppInit() As Boolean
		Dim Retval As Boolean = False
		Dim LevelStat As Integer

		Try
			' The level returned here is handed back in Finally, so the exit trace pairs with this
			' entry even when an exception or a GoTo leaves the Try.
			LevelStat = cSPI.MELRADEXEnter(ModuleName & ".AppInit", LandaRia.MELRADEXBase.EnterExitTraceLevels.Routines)

			' The status is reset to a new JobStatus and JobStatistics with zero dates before the
			' command line is read, so the display starts from a known state even if
			' ProcessCommandLine fails.
			With GlobalsPreview.g_CurrentStatus
				.Messages = SPI_Msg(658)
				.ScanSubFolder = ""
				.JobStatus = New JobStatus
				With GlobalsPreview.g_CurrentStatus.JobStatus
					.JobCompletedTime = MELRADEXBase.DBDateZero
					.JobStartTime = MELRADEXBase.DBDateZero
					.RelationStartTime = MELRADEXBase.DBDateZero
					.ServerName = ""
				End With
				.JobStatistics = New JobStatistics
			End With

			'	Process command line operands
			If ProcessCommandLine() Then
				' cSyncCommon is constructed inside ProcessCommandLine, so this call must come
				' after it has succeeded.
				cSyncCommon.SyncOptionsGet()	' We need some options like Versioning and AccessName format.

				' The queries use AsNoTracking and materialise with ToList or ToDictionary, so the
				' cached globals stay usable after this context is disposed.
				Using Context As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
					' ProcessCommandLine leaves RelationId non-zero only for a single /R job; for
					' an /S schedule it sets RelationId to 0 and fills ScheduleId instead.
					If RelationId <> 0 Then
						' Only relation rows whose Flags have bit 524288 clear are kept, keyed by
						' RelationId.
						g_RelationNames = EntityHelper.ExecuteLinqQuery(Function() (From r In Context.RelationJobs.AsNoTracking Where r.RelationId = RelationId AndAlso (r.Flags And 524288) = 0 Select r).ToDictionary(Function(x) x.RelationId, Function(y) y.RelationName), "g_RelationNames")
						' Root paths with bit 2048 clear, ordered by relation, then agent, then
						' path.
						g_RootList = EntityHelper.ExecuteLinqQuery(Function() (From r In Context.RootPaths.AsNoTracking Where r.RelationId = RelationId AndAlso (r.Flags And 2048) = 0 Order By r.RelationId, r.AgentId, r.Path Select r).ToList, "g_RootList")
						' The inner join to Servers drops roots whose AgentId has no server row. A
						' root on server FS01 with path D:\Share maps its RootPathId to
						' "[FS01]D:\Share".
						g_RootDisplayNames = EntityHelper.ExecuteLinqQuery(Function() (From r In Context.RootPaths.AsNoTracking Join a In Context.Servers On r.AgentId Equals a.ServerId Where r.RelationId = RelationId AndAlso (r.Flags And 2048) = 0 Select r, a).ToDictionary(Function(x) x.r.RootPathId, Function(y) String.Format("[{0}]{1}", y.a.ServerName, y.r.Path)), "g_RootDisplayNames")
						' Rules use the same 524288 filter as the relation rows and come back in
						' RuleNumber order.
						g_RulesList = EntityHelper.ExecuteLinqQuery(Function() (From r In Context.RelationRules.AsNoTracking Where r.RelationId = RelationId AndAlso (r.Flags And 524288) = 0 Order By r.RuleNumber Select r).ToList, "g_RulesList")
					Else
						' Schedule branch: the same filters apply, but each query reaches the
						' relations through JobDefinitions, so the caches cover every relation
						' attached to ScheduleId.
						g_RelationNames = EntityHelper.ExecuteLinqQuery(Function() (From r In Context.RelationJobs.AsNoTracking Join jd In Context.JobDefinitions On r.RelationId Equals jd.RelationId Where jd.ScheduleId = ScheduleId AndAlso (r.Flags And 524288) = 0 Select r).ToDictionary(Function(x) x.RelationId, Function(y) y.RelationName), "g_RelationNames")
						g_RootList = EntityHelper.ExecuteLinqQuery(Function() (From r In Context.RootPaths.AsNoTracking Join jd In Context.JobDefinitions On r.RelationId Equals jd.RelationId Where jd.ScheduleId = ScheduleId AndAlso (r.Flags And 2048) = 0 Order By r.RelationId, r.AgentId, r.Path Select r).ToList, "g_RootList")
						g_RootDisplayNames = EntityHelper.ExecuteLinqQuery(Function() (From r In Context.RootPaths.AsNoTracking Join jd In Context.JobDefinitions On r.RelationId Equals jd.RelationId Join a In Context.Servers On r.AgentId Equals a.ServerId Where jd.ScheduleId = ScheduleId AndAlso (r.Flags And 2048) = 0 Select r, a).ToDictionary(Function(x) x.r.RootPathId, Function(y) String.Format("[{0}]{1}", y.a.ServerName, y.r.Path)), "g_RootDisplayNames")
						g_RulesList = EntityHelper.ExecuteLinqQuery(Function() (From r In Context.RelationRules.AsNoTracking Join jd In Context.JobDefinitions On r.RelationId Equals jd.RelationId Where jd.ScheduleId = ScheduleId AndAlso (r.Flags And 524288) = 0 Order By r.RuleNumber Select r).ToList, "g_RulesList")
					End If
				End Using

				' Asks for both current statistics and current status for g_JobIdForJob, with an
				' empty database GUID.
				Dim cSPIStatusSubscribeRequest As New SubscribeRequest
				With cSPIStatusSubscribeRequest
					.DBGuid = Guid.Empty
					.DetailsNeeded = SubscribeRequest.StatusDetailFlags.CurrentStatistics Or SubscribeRequest.StatusDetailFlags.CurrentStatus
					.JobId = g_JobIdForJob
				End With
				' StatusServer was connected at the end of ProcessCommandLine, and this
				' subscription depends on that connection.
				StatusServer.StatusSubscribe(cSPIStatusSubscribeRequest)

				If m_ViaScheduler Then    'IF JOB WAS STARTED BY THE SCHEDULER, THEN "STARTJOB" COMMAND SHOULD ALREADY HAVE BEEN SENT.
					Dim cSPIStatusGeneralRequest As New CommandRequest
					With cSPIStatusGeneralRequest
						' The scheduler path and the local path receive the same m_OutputCmd text,
						' so both engines see identical operands.
						.CommandText = m_OutputCmd.ToString			' The program components receive runtime options from passed a parameter.
						.CommandType = CommandRequest.CommandTypes.PrepareJob
						' The GUID comes from cSyncCommon for the database that ProcessCommandLine
						' validated.
						.DBGuid = New Guid(cSyncCommon.GetDatabaseGUID(False))
						.FolderId = 0
						.JobId = g_JobIdForJob
						.PermissionsGranted = ElvaVo.MELRADEXEnums.PermissionGrantedFlags.None
						.RelationId = 0
						.RequestorGroups = SecurityUserGroups
					End With
					StatusServer.StatusSendCommand(cSPIStatusGeneralRequest)
					' ExData is examined only when the command returns it. Severities below Alert
					' are ignored; Alert or higher shows message 5409 with the service text and
					' leaves with Retval still False.
					If cSPIStatusGeneralRequest.ExData IsNot Nothing Then
						With cSPIStatusGeneralRequest.ExData
							If .EventSeverity >= MELRADEXBase.EventSeverities.Alert Then
								g_WPFThemes.DisplayAlert(
									SPI_Msg(5409) & vbNewLine & .Message, Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
								' Jumping out of the Try runs Finally first, so the exit trace is
								' still written.
								GoTo AppInitExit
							End If
						End With
					End If
				Else  'JOB WAS STARTED FROM THE LOCAL COMMAND LINE. NEED TO START THE SYNC ENGINE.
					' AppPath is concatenated directly, so it has to end with a path separator for
					' this to form a valid file name.
					Dim strPath As String = AppPath & "SyncFiles.exe"
					Dim SPIProcessInfo As New System.Diagnostics.ProcessStartInfo
					With SPIProcessInfo
						.Arguments = m_OutputCmd.ToString
						.FileName = strPath
						.WindowStyle = ProcessWindowStyle.Normal
						.WorkingDirectory = AppPath
					End With
					' m_OutputCmd never contains the /$ or /# operands, so the full text can be
					' logged without masking.
					cSPI.cMELRADEXLog.InsertMsg("Starting Process: " & strPath & " " & m_OutputCmd.ToString, True, True)
					Process.Start(SPIProcessInfo)
					' Process.Start throws into the Catch on failure, so the start time is
					' recorded only after the engine launched.
					g_StartJobSent = Date.UtcNow
				End If

				Retval = True
			End If

		Catch ex As Exception
			' An exception is attached and reported, and Retval stays False.
			SPI_AssertErrAttach(ex, "", "")
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")

		Finally
			cSPI.MELRADEXExit(LevelStat)

		End Try


' Reached both by falling out of the Try block and by the GoTo on an Alert-level reply.
AppInitExit:

		Return Retval
	End Function

	''' <summary>
	''' Returns True only when the operands are valid, the database validates, the job or schedule
	''' exists and the status connection opens. Every failure shows an alert and jumps to
	''' Preview_Exit, but globals set before that point keep their values.
	''' </summary>
	Private Function ProcessCommandLine() As Boolean
		Dim retval As Boolean = False

		Dim cmdLine As String
		Dim operand As String
		Dim toneop As String
		Dim paramValue As String


		' Each of these holds one operand. A second occurrence of the same operand is reported as
		' a duplicate through message 2838.
		Dim strAccessName As String = ""        ' Param "J"
		Dim sSQLDatabaseName As String = ""     ' Param "D"
		Dim sSQLServer As String = ""           ' Param "I"
		Dim sSQLFailoverPartner As String = ""  ' Param "H"
		Dim sKeycode1 As String = ""            ' "$" Operand passed encrypted from Scheduler.
		Dim sKeycode2 As String = ""            ' "#" Operand passed encrypted from Scheduler.
		Dim RelationName As String = ""         ' "R" Operand for the job name
		Dim ScheduleName As String = ""         ' "S" Operand for the schedule name
		Dim strUserName As String = ""          ' "U"
		Dim IniOverride As String = ""          ' "C"
		Dim strLogFolder As String = ""         ' "P" Where all the log files go

		' sb serves both as the /? help text and as the accumulator of operand errors; any text
		' left in it after the loop aborts the run.
		Dim sb As New System.Text.StringBuilder(512)    ' Initialize command Line response with room for expansion
		Dim SchedulerService As String = ""     ' "L" Operand for Scheduler name

		retval = False

		Try
			cmdLine = Command()
			' The loop ends only when cmdLine is empty, so it relies on the parse call removing
			' each token from cmdLine.
			Do While Len(cmdLine) <> 0
				operand = Trim(cSPI.MELRADEX_ParseDelimitedString(cmdLine, " "))
				If Len(operand) <> 0 Then
					' The key is the first two characters in upper case and the rest is the value,
					' so "/tw" gives toneop "/T" and paramValue "W".
					toneop = UCase(Left(operand, 2))
					If Len(operand) > 2 Then
						paramValue = Trim(cSPI.MELRADEX_ParseDelimitedString(CStr(Mid(operand, 3)), " "))
					Else
						paramValue = ""
					End If

					Select Case toneop
						' /? shows the help and exits at once, returning False and ignoring all
						' later operands.
						Case "/?"
							With sb
								.Append(String.Format(SPI_Msg(2810), cSPI.MELRADEX_ProgramName))
								.Append(vbNewLine)
								.Append(SPI_Msg(2831))
								.Append(SPI_Msg(2811))
								.Append(SPI_Msg(2812))
								.Append(SPI_Msg(2813))
								.Append(SPI_Msg(2814))
								.Append(vbNewLine)
								.Append(vbNewLine)
								.Append("/?")
								.Append(vbTab)
								.Append(SPI_Msg(2815))
								.Append(vbNewLine)
								.Append(vbTab)
								.Append(SPI_Msg(2816))
								.Append(vbNewLine)
								.Append(vbNewLine)

								.Append(SPI_Msg(2829))
								.Append(vbNewLine)
								.Append(vbTab)
								.Append(SPI_Msg(3430))
								.Append(vbNewLine)
								.Append(vbTab)
								.Append(SPI_Msg(3431))
								.Append(vbNewLine)
								.Append(SPI_Msg(2830))
								.Append(vbNewLine)
								.Append(vbTab)
								.Append(SPI_Msg(3431))
								.Append(vbNewLine)
								.Append(SPI_Msg(4445))
								.Append(vbNewLine)
								.Append(vbTab)
								.Append(SPI_Msg(2837))
								.Append(vbNewLine)
								.Append(vbNewLine)
								.Append(SPI_Msg(4700))
								.Append(vbNewLine)
								.Append(SPI_Msg(3434))
								.Append(vbNewLine)
								.Append(vbNewLine)
								.Append("/L""Scheduler Service DNS Name or IP address"" to identify the Scheduler Service to use to launch the job. ")
								.Append(vbNewLine)
								.Append(vbTab)
								.Append(SPI_Msg(5410))
								.Append(vbNewLine)
								.Append("/5port" & vbTab & "to override the default listening port used by the communications")
								.Append(vbNewLine)
								.Append(vbTab)
								.Append(SPI_Msg(5411))
								.Append(vbNewLine)
							End With
							g_WPFThemes.DisplayAlert(sb.ToString, Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
							GoTo Preview_Exit

						' A bare /T or /TA turns on normal tracing, /TW turns on wrapped tracing,
						' and any other value is reported as an error through message 2825.
						Case "/T"       ' Trace On
							If UCase(paramValue) = "W" Then
								paramTraceWrap = True
							ElseIf UCase(paramValue) = "A" Then
								paramTrace = True       ' Use file location from the .ini;
							ElseIf Len(paramValue) = 0 Then
								paramTrace = True
							Else
								sb.Append(String.Format(SPI_Msg(2825), toneop, paramValue))
								sb.Append(vbNewLine)
							End If

						' A repeated /L gives error 2838, and an empty value gives error 5412.
						Case "/L"
							If Len(SchedulerService) > 0 Then
								sb.Append(String.Format(SPI_Msg(2838), toneop))
								sb.Append(vbNewLine)
							Else
								If Len(paramValue) = 0 Then
									sb.Append(String.Format(SPI_Msg(5412), toneop))
									sb.Append(vbNewLine)
								Else
									SchedulerService = paramValue
								End If
							End If

						' /5, /8 and /9 write straight into globals. A value already present in
						' the global therefore counts as a duplicate, and an empty value gives
						' error 5413.
						Case "/5"       ' Status connection information
							If Len(g_paramStatusConnection) > 0 Then
								sb.Append(String.Format(SPI_Msg(2838), toneop))
								sb.Append(vbNewLine)
							Else
								If Len(paramValue) = 0 Then
									sb.Append(String.Format(SPI_Msg(5413), toneop))
									sb.Append(vbNewLine)
								Else
									g_paramStatusConnection = paramValue
								End If
							End If

						Case "/8"       ' Status computer name
							If Len(g_paramStatusComputer) > 0 Then
								sb.Append(String.Format(SPI_Msg(2838), toneop))
								sb.Append(vbNewLine)
							Else
								If Len(paramValue) = 0 Then
									sb.Append(String.Format(SPI_Msg(5413), toneop))
									sb.Append(vbNewLine)
								Else
									g_paramStatusComputer = paramValue
								End If
							End If

						Case "/9"       ' Status access name
							If Len(g_paramStatusAccessName) > 0 Then
								sb.Append(String.Format(SPI_Msg(2838), toneop))
								sb.Append(vbNewLine)
							Else
								If Len(paramValue) = 0 Then
									sb.Append(String.Format(SPI_Msg(5413), toneop))
									sb.Append(vbNewLine)
								Else
									g_paramStatusAccessName = paramValue
								End If
							End If

						' /J and /D exclude each other through message 2839. /J accepts an empty
						' value, but /D rejects one with message 2840.
						Case "/J"
							If Len(strAccessName) > 0 Then
								sb.Append(String.Format(SPI_Msg(2838), toneop))
								sb.Append(vbNewLine)
							ElseIf Len(sSQLDatabaseName) > 0 Then
								sb.Append(SPI_Msg(2839))
								sb.Append(vbNewLine)
							Else
								strAccessName = paramValue
							End If

						Case "/D"
							If Len(sSQLDatabaseName) > 0 Then
								sb.Append(String.Format(SPI_Msg(2838), toneop))
								sb.Append(vbNewLine)
							ElseIf Len(strAccessName) > 0 Then
								sb.Append(SPI_Msg(2839))
								sb.Append(vbNewLine)
							ElseIf Len(paramValue) = 0 Then
								sb.Append(SPI_Msg(2840))
								sb.Append(vbNewLine)
							Else
								sSQLDatabaseName = paramValue
							End If

						' /I, /H, /P, /U and /C accept an empty value. Because the duplicate check
						' tests length, an empty first occurrence does not block a later one.
						Case "/I"
							If Len(sSQLServer) > 0 Then
								sb.Append(String.Format(SPI_Msg(2838), toneop))
								sb.Append(vbNewLine)
							Else
								sSQLServer = paramValue
							End If

						Case "/H"
							If Len(sSQLFailoverPartner) > 0 Then
								sb.Append(String.Format(SPI_Msg(2838), toneop))
								sb.Append(vbNewLine)
							Else
								sSQLFailoverPartner = paramValue
							End If

						' /R and /S exclude each other through message 3595; one of them is
						' required later.
						Case "/R"
							If Len(RelationName) > 0 Then
								sb.Append(String.Format(SPI_Msg(2838), toneop))
								sb.Append(vbNewLine)
							ElseIf Len(ScheduleName) > 0 Then
								sb.Append(SPI_Msg(3595))
								sb.Append(vbNewLine)
							Else
								RelationName = paramValue
							End If

						Case "/S"
							If Len(ScheduleName) > 0 Then
								sb.Append(String.Format(SPI_Msg(2838), toneop))
								sb.Append(vbNewLine)
							ElseIf Len(RelationName) > 0 Then
								sb.Append(SPI_Msg(3595))
								sb.Append(vbNewLine)
							Else
								ScheduleName = paramValue
							End If

						Case "/P"
							If strLogFolder.Length > 0 Then
								sb.Append(String.Format(SPI_Msg(2838), toneop))
								sb.Append(vbNewLine)
							Else
								strLogFolder = paramValue
							End If

						Case "/U"
							If Len(strUserName) > 0 Then
								sb.Append(String.Format(SPI_Msg(2838), toneop))
								sb.Append(vbNewLine)
							Else
								strUserName = paramValue
							End If

						Case "/C"
							If Len(IniOverride) > 0 Then
								sb.Append(String.Format(SPI_Msg(2838), toneop))
								sb.Append(vbNewLine)
							Else
								IniOverride = paramValue
							End If

						' A non-empty g_DBGuid counts as a duplicate. A value that is not a GUID
						' is caught and reported through 5414 rather than thrown.
						Case "/7"	'To obtain the DBGuid to verify the DB before posting the command.
							If g_DBGuid <> Guid.Empty Then
								sb.Append(String.Format(SPI_Msg(2838), toneop) & vbNewLine)
							Else
								Try
									g_DBGuid = New Guid(paramValue)
								Catch ex As Exception
									sb.Append(String.Format(SPI_Msg(5414), paramValue) & vbNewLine)
								End Try
							End If
						' An unknown culture name appends 2865 and the exception text without a
						' trailing newline. The culture applies to messages produced after this
						' point.
						Case "/Z"
							Try
								Dim cultureRequested As New Globalization.CultureInfo(paramValue)
								System.Threading.Thread.CurrentThread.CurrentUICulture = cultureRequested
							Catch ex As Exception
								' Check to see if value passed is a .Net Culture Info or an LCID (Like 1033 for US English)
								sb.Append(String.Format(SPI_Msg(2865), paramValue))
								sb.Append(MELRADEXException.MELRADEX_ExceptionMessage(ex))
							End Try

						Case "/$"		'The parameter being passed is for the User Name.  It is encrypted in the database and to be compared as encrypted.

							' With the "*" prefix the value is kept as given, star included.
							' Otherwise it is translated with index 1; /# below uses index 2.
							If paramValue.StartsWith("*") Then	'If "*" prefix, decrypted value passed for allowing the program to be run without the Command Source.
								sKeycode1 = paramValue
							Else
								Using cSPILicense1 As New SPILicenseLib.SPILicense(cSPI)
									sKeycode1 = SPILicenseLib.SPICrypto.Symmetric.TranslateTo(paramValue, 1)
								End Using
							End If

						Case "/#"		'The parameter being passed is for the Password.  It is encrypted in the database and to be compared as encrypted.

							If paramValue.StartsWith("*") Then	'If "*" prefix, decrypted value passed for allowing the program to be run without the Command Source.
								sKeycode2 = paramValue
							Else
								Using mcrSPILicense As New SPILicenseLib.SPILicense(cSPI)
									sKeycode2 = SPILicenseLib.SPICrypto.Symmetric.TranslateTo(paramValue, 2)
								End Using
							End If

						Case Else
							sb.Append(String.Format(SPI_Msg(2841), operand))
							sb.Append(vbNewLine)
					End Select
				End If
			Loop

			' m_ViaScheduler is set only here and is never reset to False in this class.
			If Len(SchedulerService) > 0 Then
				m_ViaScheduler = True
			End If

			If Len(strLogFolder) > 0 Then
				' The folder is forced to end with a backslash before logging starts, so log files
				' land inside it.
				cSPI.cMELRADEXLog.LogFolder = cSPI.MELRADEX_BackslashAtEnd(strLogFolder, "\")
			End If

			' Moved here 4/29/2010.  Need parameters processed first, including validating and getting language set.
			If paramTrace Then
				cSPI.cMELRADEXLog.LogStart(True, True, 0)
				' The regex masks the key operands: /$abc becomes /$***, and a quoted value such
				' as /#"a b" becomes /#***.
				cSPI.cMELRADEXLog.InsertMsg("CmdOperands=" & System.Text.RegularExpressions.Regex.Replace(Command(), "(/[$#])(""[^""]*""|\S*)", "$1***"), True, True)
			ElseIf paramTraceWrap Then
				' Wrapped tracing passes 1000 where /T and /TA pass 0.
				cSPI.cMELRADEXLog.LogStart(True, True, 1000)
			Else
				cSPI.cMELRADEXLog.LogStop()
			End If

			' Neither /R nor /S was given, so messages 3354 and 3596 are queued and the run aborts
			' below.
			If Len(RelationName) = 0 AndAlso Len(ScheduleName) = 0 Then
				sb.Append(SPI_Msg(3354))
				sb.Append(SPI_Msg(3596))
				sb.Append(vbNewLine)
			End If

			If sb.Length > 0 Then
				' All queued operand errors appear together in a single alert.
				g_WPFThemes.DisplayAlert(sb.ToString, Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
				GoTo Preview_Exit
			End If
			If Len(sSQLDatabaseName) > 0 AndAlso Len(sSQLServer) = 0 Then
				' With /D and no /I, the SQL server defaults to the local computer name.
				sSQLServer = MachineName.LocalMachine.ComputerName
			End If

			' The database access and common objects are created only here, and AppInit uses both
			' afterwards.
			cSyncDBAccess = New SyncSQLDB(cSPI, g_WPFThemes, "")
			cSyncCommon = New SyncCommonLib.SyncCommon(cSPI, cSPIW, True, cSyncDBAccess)


			Dim mruItem As DbMRUItem = Nothing
			' Without /D, mruItem stays Nothing and ValidateDB receives no explicit connection
			' details.
			If Len(sSQLDatabaseName) > 0 Then
				mruItem = New DbMRUItem With {.DatabaseName = sSQLDatabaseName,
					.Register1 = sKeycode1,
					.Register2 = sKeycode2,
					.SQLFailoverPartner = sSQLFailoverPartner,
					.SQLInstanceName = sSQLServer
				}
			End If
			Dim err As LandaRia.MELRADEXException = cSyncDBAccess.ValidateDB(SyncSQLDB.ValidateDB_Options.MessagingDB, mruItem, Nothing)
			If err IsNot Nothing Then
				g_WPFThemes.DisplayAlert("Unable to open database. " & Environment.NewLine & LandaRia.MELRADEXException.MELRADEX_ExceptionMessage(err), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
				GoTo Preview_Exit
			End If

			' Reset first, so the flag stays False unless the lookup below finds a matching root.
			cSyncPreview.RunningArchive = False
			Using Context As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
				If ScheduleName.Length > 0 Then
					' A schedule is matched by exact name and rejected unless its ScheduleType is
					' 0.
					Dim ScheduleRow As Schedule = EntityHelper.ExecuteLinqQuery(Function() (From r In Context.Schedules.AsNoTracking Where r.ScheduleName = ScheduleName Select r).FirstOrDefault, "ScheduleRow")
					If ScheduleRow IsNot Nothing Then
						If ScheduleRow.ScheduleType <> 0 Then
							g_WPFThemes.DisplayAlert(String.Format("'{0}' is not a Schedule. ", ScheduleName) & "Job aborted. ", Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
							GoTo Preview_Exit
						End If
						FolderId = ScheduleRow.DesktopFolderId
						ScheduleId = ScheduleRow.ScheduleId
						' RelationId is zeroed here so that AppInit takes its schedule branch.
						RelationId = 0
						With ScheduleRow
							Dim thisFlags As Integer = .Flags
						End With
						' Select True with FirstOrDefault yields False when no root of the
						' schedule has bit 512 set.
						cSyncPreview.RunningArchive = EntityHelper.ExecuteLinqQuery(Function() (From r In Context.RootPaths.AsNoTracking Join jd In Context.JobDefinitions On r.RelationId Equals jd.RelationId Where jd.ScheduleId = ScheduleId AndAlso (r.Flags And 512) <> 0 Select True).FirstOrDefault, "RunningArchive")

					Else
						g_WPFThemes.DisplayAlert(String.Format("Schedule '{0}' was not found. ", ScheduleName) & "Job aborted. ", Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
						GoTo Preview_Exit

					End If
				Else
					' A relation whose Flags have bit 524288 set is treated as not found.
					Dim RelationRow As RelationJob = EntityHelper.ExecuteLinqQuery(Function() (From r In Context.RelationJobs.AsNoTracking Where r.RelationName = RelationName AndAlso (r.Flags And 524288) = 0 Select r).FirstOrDefault, "RelationJobsRow")
					If RelationRow IsNot Nothing Then
						FolderId = RelationRow.DesktopFolderId
						ScheduleId = 0
						RelationId = RelationRow.RelationId
						With RelationRow
							Dim thisFlags As Integer = .Flags
						End With
						' RunningRestore is set only on the relation path; the schedule path
						' leaves it unchanged.
						cSyncPreview.RunningRestore = (RelationRow.Flags And 256) <> 0
						cSyncPreview.RunningArchive = EntityHelper.ExecuteLinqQuery(Function() (From r In Context.RootPaths.AsNoTracking Where r.RelationId = RelationId AndAlso (r.Flags And 512) <> 0 Select True).FirstOrDefault, "RunningArchive")

					Else
						g_WPFThemes.DisplayAlert(String.Format("Job '{0}' was not found. ", RelationName) & "Job aborted. ", Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
						GoTo Preview_Exit

					End If
				End If
			End Using

			Dim ComConfig As New ValriRiaLib.ValriRia(cSPI, MELRADEXBase.ProductIds.Client)
			ServiceSet = New SPIComServiceSetLib.ComServiceSet(cSPI, ComConfig)
			' JobDisplayId is the trace prefix followed by "Preview".
			ServiceSet.JobDisplayId = cSPI.ProductTracePrefix & "Preview"
			Dim SPIMyServerSet As New QuaroTo.MELRADEXServerSet(cSPI, ServiceSet, cSyncDBAccess)
			SPIMyServerSet.InitializeFromDatabase()
			' m_OutputCmd is appended to without being cleared here. Embedded quotes are doubled,
			' so the job name My "A" Job becomes /R"My ""A"" Job".
			With m_OutputCmd
				.Append(" /XP")
				.Append(ServiceSet.JobId.ToString)
				.AppendFormat(" /I""{0}"" /H""{1}"" /D""{2}"" ", cSyncDBAccess.SQLServerName, cSyncDBAccess.SQLFailoverPartner, cSyncDBAccess.SQLDatabaseName)

				If Len(RelationName) > 0 Then
					GlobalsPreview.RelationName = RelationName
					GlobalsPreview.ScheduleName = ""
					.Append(" /R""")
					.Append(RelationName.Replace("""", """"""))
					.Append("""")
				Else
					GlobalsPreview.ScheduleName = ScheduleName
					GlobalsPreview.RelationName = ""
					.Append(" /S""")
					.Append(ScheduleName.Replace("""", """"""))
					.Append("""")
				End If

				.Append(" /C""")
				.Append(MachineName.LocalMachine.ComputerName.Replace("""", """"""))
				.Append("""")
				.Append(" /U""")
				.Append((Environment.UserDomainName & "\" & Environment.UserName).Replace("""", """"""))
				.Append("""")
				.AppendFormat(" /6{0}", g_JobIdForJob.ToString)
				' Numeric ids follow their digit keys directly: relation 42 in folder 7 with no
				' schedule gives " /27 /30 /442".
				.AppendFormat(" /2{0}", FolderId)
				.AppendFormat(" /3{0}", ScheduleId)
				.AppendFormat(" /4{0}", RelationId)
			End With

			' As of 04/28/2010, the main command list is assembled.  The following is associated with the new job preparation view.
			If Len(SchedulerService) > 0 Then

				' A scheduler launch requires /5, and the status access name falls back to the
				' scheduler name when /9 was absent.
				If Len(g_paramStatusConnection) = 0 Then
					g_WPFThemes.DisplayAlert(String.Format("The connection information for the Scheduler Service on '{0}' was not passed. ", SchedulerService) & "The job cannot be started. ", Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
					retval = False
					GoTo Preview_Exit
				End If

				If Len(g_paramStatusAccessName) = 0 Then
					g_paramStatusAccessName = SchedulerService
				End If
			End If

			' If any of the three status values is missing, the local service item is used instead
			' of a remote one.
			If Len(g_paramStatusConnection) = 0 OrElse Len(g_paramStatusComputer) = 0 OrElse Len(g_paramStatusAccessName) = 0 Then
				StatusServer = ServiceSet.LocalServiceItem
			Else
				' The connection value is split on "!" as binding, encryption, security level and
				' certificate, so "1!0!2!" yields 1, 0, 2 and an empty certificate. Fewer than
				' four parts or a non-numeric part is caught and reported through 5418.
				Dim paramBinding() As String = g_paramStatusConnection.Split("!"c)
				Dim bindingType As ElvaVo.MFTEnums.BindingTypes
				Dim encryptionType As ElvaVo.MFTEnums.EncryptionTypes
				Dim securityLevel As Integer
				Dim certificate As String  'Not yet implemented for NetTcpBinding
				Dim errMsg As String = ""
				Try
					bindingType = CType(paramBinding(0), ElvaVo.MFTEnums.BindingTypes)
					encryptionType = CType(paramBinding(1), ElvaVo.MFTEnums.EncryptionTypes)
					securityLevel = CInt(paramBinding(2))
					certificate = paramBinding(3) 'Not yet implemented for NetTcpBinding
				Catch ex As Exception
					SPI_AssertErrAttach(ex, "", "")
					errMsg = SPI_Msg(5418) & g_paramStatusConnection
				End Try
				If Len(errMsg) > 0 Then
					g_WPFThemes.DisplayAlert(errMsg & "The job cannot be started. ", Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
					retval = False
					GoTo Preview_Exit
				End If
				' The service configuration is registered first, then the item is looked up or
				' created for the same computer.
				ServiceSet.clsValriRia.FindOrCreateServiceConfig(g_paramStatusComputer, g_paramStatusAccessName, 0, bindingType, encryptionType, securityLevel, 0)
				StatusServer = ServiceSet.FindOrCreateServiceItem(g_paramStatusComputer, "", ElvaVo.MFTEnums.AgentConfig_Flags.RequireAgent)
			End If

			Dim statusErr As LandaRia.MELRADEXException = Nothing
			' A failed connection shows the error returned through statusErr and returns False.
			If Not (StatusServer.StatusConnectToService(statusErr)) Then
				g_WPFThemes.DisplayAlert(statusErr.Message, Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
				retval = False
				GoTo Preview_Exit
			End If

			retval = True

		Catch ex As Exception
			SPI_AssertErrAttach(ex, "", "")
			g_WPFThemes.DebugNotify(ex, Nothing, "", "")
		End Try

' Shared exit for every early failure and for the normal end; retval is True only after the status
' connection succeeds.
Preview_Exit:
		Return retval

	End Function

End Class
End Namespace
