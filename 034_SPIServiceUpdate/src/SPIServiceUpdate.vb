' Stops a list of Windows services on the local or a named computer, copies new or changed files
' from an update folder tree into a destination folder tree, optionally waits, and then starts the
' services again. Main drives the run: ProcessCommandLine fills the module fields from the
' switches, and ServiceStop and ServiceStart bracket the copy loop. The two service methods share
' the ServiceNames array and walk it in opposite orders. When either method gives up on a service,
' it blanks that service's entry, so later passes skip it. A False result from ProcessCommandLine
' or ServiceStop ends the run before anything else happens.
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports GalbeTec
Imports LandaRia.MELRADEXBase
Imports SPIStdBaseWLib

Module SPIServiceUpdate

	Private Const ModuleName As String = "SPIServiceUpdate"

	Private paramComputerName As String
	Private paramUpdatePath As String
	Private paramDestPath As String
	''' <summary>
	''' Filled by /N and set to an empty array when /N is absent, so it is never Nothing after
	''' ProcessCommandLine succeeds. Entries are overwritten with "" when a service fails to stop or
	''' start.
	''' </summary>
	Private ServiceNames As String()
    ''' <summary>
    ''' Seconds to wait between the copy and the restart, taken from /W. A value of 0 or less means
    ''' no wait.
    ''' </summary>
    Private DelaySeconds As Integer
    ''' <summary>
    ''' One controller is reused for every service. Each use sets MachineName and ServiceName and
    ''' then calls Refresh, so Status never reflects the previously selected service.
    ''' </summary>
    Private SchedCtl As New ServiceProcess.ServiceController
	<STAThread>
	Public Sub Main()
		' Must be created first because every method brackets its work with
		' MELRADEXEnter/MELRADEXExit and logs through this object.
		SPICommonSource.cSPI = New LandaRia.MELRADEXBase("SPI", ProductIds.BasePac, SPICommonSource.SPI_ProductVersion, SPICommonSource.SPI_AssemblyFileVersion, False, MELRADEXProgramIds.None)
		SPICommonSource.cSPI.cMELRADEXLog.LogFileNamePrefix = ModuleName
		Dim Progress As Integer
		Dim CopiedCount As Integer
		Try
			Progress = SPICommonSource.cSPI.MELRADEXEnter("SPIServiceUpdate.Main")

			' False covers both rejected switches, which are already logged, and the /? help. In
			' either case no service is touched.
			If ProcessCommandLine() = False Then
				Exit Sub
			End If
			If ServiceStop() = False Then
				Using cWBase = New SPIStdBaseWLib.SPIBaseW(SPICommonSource.cSPI)
					cWBase.SPI_LogEvent("Unable to stop service. Processing has been terminated. ", EventLogEntryType.Error, SPIMsgInfoClearCacheFlag.NoClear)
				End Using
				Exit Sub
			End If

			' Without /U the run only stops the services, waits and restarts them.
			If Len(paramUpdatePath) > 0 Then
				Dim diDest As DirectoryInfo = New DirectoryInfo(paramDestPath)
				' The destination listing is taken once, before any copy, and is searched linearly
				' for each update file.
				Dim destFiles As FileInfo() = diDest.GetFiles("*.*", SearchOption.AllDirectories)

				Dim diUpdate As DirectoryInfo = New DirectoryInfo(paramUpdatePath)
				Dim updFiles As FileInfo() = diUpdate.GetFiles("*.*", SearchOption.AllDirectories)
				Dim destName As String
				Dim doCopy As Boolean
				Dim copyFail As Boolean
                ' The deadline is set once for the whole batch, not per file. Once 30 seconds have
                ' passed from here, the next failed copy of any file is rethrown instead of
                ' retried.
                Dim copyDeadline As Date = Date.UtcNow.AddSeconds(30)
                ' walk through the update files
                For Each updFile As FileInfo In updFiles
                    ' Both roots have had one trailing backslash removed, so the remainder starts
                    ' with a backslash. For example, update root C:\Upd, file C:\Upd\a\b.dll and
                    ' destination D:\App give D:\App\a\b.dll.
                    destName = paramDestPath & updFile.FullName.Substring(paramUpdatePath.Length)
                    doCopy = True
                    'look for the corresponding file in the dest
                    For Each destFile As FileInfo In destFiles
                        ' Paths are compared case-insensitively, as Windows treats them. A file
                        ' with no match in the destination leaves doCopy True, so it is copied.
                        If destFile.FullName.ToLower = destName.ToLower Then
                            ' we found the file, look switch off copy if the last write times match
                            If destFile.LastWriteTimeUtc <> updFile.LastWriteTimeUtc Then
                                Exit For
                            End If
                            doCopy = False
                            Exit For
                        End If
                    Next destFile
                    If doCopy Then
                        ' copy the updated file over the destination file.
                        Do
                            copyFail = False
                            Try
                                ' File.Copy with overwrite fails on a read-only target, so that
                                ' attribute is cleared first while the other attributes are kept.
                                If File.Exists(destName) Then
                                    'Need to clear the readonly attribute on the destination file
                                    'if it exists
                                    File.SetAttributes(destName, _
                                        File.GetAttributes(destName) And (Not FileAttributes.ReadOnly))
                                End If
                                ' Creates any subfolder the update tree has but the destination
                                ' lacks. It does nothing when the folder already exists.
                                Directory.CreateDirectory(Path.GetDirectoryName(destName))
                                File.Copy(updFile.FullName, destName, True)
                                ' Counted only after a copy succeeds, so retries are not counted
                                ' twice.
                                CopiedCount += 1
                            Catch ex As Exception
                                SPICommonSource.SPI_AssertErrAttach(ex)
                                If Date.UtcNow >= copyDeadline Then
                                    ' The rethrown exception reaches Main's outer Catch, which
                                    ' skips ServiceStart, so the stopped services are left
                                    ' stopped.
                                    Throw
                                End If
                                copyFail = True
                                ' give whatever is preventing the update to clear
                                Thread.Sleep(1000)
                            End Try
                        Loop Until copyFail = False
                    End If
                Next updFile

                ' NoUserInterface is cleared by /V, so the copy count is shown only when that
                ' switch or other code clears it.
                If Not SPICommonSource.cSPI.NoUserInterface Then
                    DisplayAlert($"{CopiedCount} files copied. ")
                End If
            End If

            If DelaySeconds > 0 Then
                ' Converts the /W seconds to the milliseconds Sleep expects.
                Thread.Sleep(DelaySeconds * 1000)
            End If

            ' Runs whether or not any file was copied, and a False result is only logged.
            If ServiceStart() = False Then
                Using cWBase = New SPIStdBaseWLib.SPIBaseW(SPICommonSource.cSPI)
                    cWBase.SPI_LogEvent("Unable to start service. ", EventLogEntryType.Error, SPIMsgInfoClearCacheFlag.NoClear)
                End Using
            End If

        Catch ex As Exception
            ' Catches any unhandled error, including a copy that kept failing past its deadline.
            ' Finally still pairs MELRADEXExit with the Enter call.
            SPICommonSource.SPI_AssertNotify(ex)
        Finally
			SPICommonSource.cSPI.MELRADEXExit(Progress)
		End Try

	End Sub

	' The WPF types are named here alone, so Main and ProcessCommandLine compile without WPF
	' (Mono has none) and WPF is loaded only when an alert is shown.
	Private Sub DisplayAlert(ByVal Msg As String)
		Dim wtheme As New WPFTheme(SPICommonSource.cSPI, System.Windows.Application.Current, "")
		wtheme.DisplayAlert(Msg)
	End Sub

	Private Function ProcessCommandLine() As Boolean

		Dim Progress As Integer

        Dim curArg As String
        Dim argVal As String
        Dim option1 As String
        Dim optSpec As String

		Dim Response As String = ""
		Dim LogDir As String = ""

		Try

			Progress = SPICommonSource.cSPI.MELRADEXEnter("SPIServiceUpdate.ProcessCommandLine")

			' get the command line
			curArg = Command()
            Dim syncOnlyClear As Boolean
            Dim syncOnly As Boolean
            ' The loop ends only when curArg is empty, so it relies on
            ' MELRADEX_ParseDelimitedString removing the token it returns from curArg. The
            ' Continue on an empty token depends on that as well.
            While Len(curArg) <> 0
                option1 = Trim(SPICommonSource.cSPI.MELRADEX_ParseDelimitedString(curArg, " "))
                If Len(option1) = 0 Then
                    Continue While
                End If

                ' Switches are two characters and case-insensitive, with the value glued on. For
                ' example, /nspiagent6 gives optSpec "/N" and argVal "spiagent6".
                optSpec = UCase(Left(option1, 2))

                If Len(option1) > 2 Then
                    ' Only the text up to the first space after the switch letters is kept as the
                    ' value.
                    argVal = Trim(SPICommonSource.cSPI.MELRADEX_ParseDelimitedString(Mid(option1, 3), " "))
                Else
                    argVal = ""
                End If

                Select Case optSpec
                    ' Help returns False without reading the remaining switches, so Main exits
                    ' right after showing it. NoUserInterface is cleared first so the alert is
                    ' displayed.
                    Case "/?"
                        ' display help and exit
                        SPICommonSource.cSPI.NoUserInterface = False
                        Response = String.Format(SPICommonSource.SPI_Msg(2810), SPICommonSource.cSPI.MELRADEX_ProgramName) & vbCrLf
                        Response &= SPICommonSource.SPI_Msg(2831)
                        Response &= SPICommonSource.SPI_Msg(2811)
                        Response &= SPICommonSource.SPI_Msg(2812)
                        Response &= SPICommonSource.SPI_Msg(2813)
                        Response &= SPICommonSource.SPI_Msg(2814) & vbCrLf & vbCrLf
                        Response &= "/?" & vbTab & SPICommonSource.SPI_Msg(2815) & vbCrLf
                        Response &= vbTab & SPICommonSource.SPI_Msg(2816) & vbCrLf
                        Response &= "/V" & vbTab & SPICommonSource.SPI_Msg(3786) & vbCrLf
                        Response &= "/C" & Chr(34) & "ComputerName" & Chr(34)
                        Response &= vbTab & SPICommonSource.SPI_Msg(3787)
                        Response &= vbCrLf
                        Response &= vbTab & vbTab & SPICommonSource.SPI_Msg(3788)
                        Response &= vbCrLf
                        Response &= "/N" & Chr(34) & "ServiceNames" & Chr(34)
                        Response &= vbTab & SPICommonSource.SPI_Msg(3811)
                        Response &= vbCrLf
                        Response &= vbTab & vbTab & SPICommonSource.SPI_Msg(3790)
                        Response &= vbCrLf
                        Response &= SPICommonSource.SPI_Msg(3791)
                        Response &= vbTab & SPICommonSource.SPI_Msg(3792)
                        Response &= vbCrLf
                        Response &= vbTab & vbTab & SPICommonSource.SPI_Msg(3793)
                        Response &= vbCrLf
                        Response &= vbTab & vbTab & SPICommonSource.SPI_Msg(3794)
                        Response &= vbCrLf
                        Response &= SPICommonSource.SPI_Msg(3795)
                        Response &= vbTab & SPICommonSource.SPI_Msg(3796)
                        Response &= vbCrLf
                        Response &= vbTab & vbTab & SPICommonSource.SPI_Msg(3797)
                        Response &= vbCrLf
                        DisplayAlert(Response)
                        Exit Function
                    Case "/T"
                        ' /TW starts the log here and again after the loop with the same
                        ' arguments. A bare /T only records the flag for the later call.
                        If UCase(argVal) = "W" Then
                            syncOnly = True
                            SPICommonSource.cSPI.cMELRADEXLog.LogStart(True, True, 1000)
                        ElseIf Len(argVal) = 0 Then
                            syncOnlyClear = True
                        Else
                            Response &= String.Format(SPICommonSource.SPI_Msg(2825), optSpec, argVal) & vbCrLf
                        End If
                    Case "/P"
                        ' A repeated switch adds a message instead of replacing the first value.
                        ' /C, /N, /U and a valued /D follow the same rule.
                        If Len(LogDir) > 0 Then
                            Response &= String.Format(SPICommonSource.SPI_Msg(2838), optSpec) & vbCrLf
                        Else
                            LogDir = argVal
                        End If
                    Case "/V"
                        If Len(argVal) = 0 Then
                            SPICommonSource.cSPI.NoUserInterface = False ' show errors
                        Else
                            Response &= String.Format(SPICommonSource.SPI_Msg(2825), optSpec, argVal) & vbCrLf
                        End If
                    Case "/W"
                        ' On failure TryParse sets DelaySeconds to 0 as well as reporting the
                        ' error. Negative numbers are accepted, and Main ignores them.
                        If Not Integer.TryParse(argVal, DelaySeconds) Then
                            Response &= $"Invalid delay value for /W: {argVal}" & vbCrLf
                        End If
                    Case "/C"
                        If Len(paramComputerName) > 0 Then
                            Response &= String.Format(SPICommonSource.SPI_Msg(2838), optSpec) & vbCrLf
                        Else
                            paramComputerName = argVal
                        End If
                    Case "/N"
                        If Not ServiceNames Is Nothing Then
                            Response &= String.Format(SPICommonSource.SPI_Msg(2838), optSpec) & vbCrLf
                        Else
                            ' Compared in lower case. The alias expands to three services, stopped
                            ' in the listed order and started in reverse.
                            If argVal.ToLower = "spiagent6" Then
                                ' This is a special case name for SureSync v6.
                                argVal = "SureSyncScheduler;SPIAgent6;SpiVssSvc"
                            End If
                            ' Empty items, such as the middle of "a;;b", become blank names, which
                            ' ServiceStop and ServiceStart skip.
                            ServiceNames = Split(argVal, ";")
                        End If
                    Case "/U"
                        If Len(paramUpdatePath) > 0 Then
                            Response &= String.Format(SPICommonSource.SPI_Msg(2838), optSpec) & vbCrLf
                        Else
                            paramUpdatePath = argVal
                        End If
                    Case "/D"
                        ' A bare /D sets debug mode, and ServiceStart then passes "/D" to the
                        ' services it starts. /D with a value gives the destination path.
                        If Len(argVal) = 0 Then
                            SPICommonSource.cSPI.DebugMode = True
                        ElseIf Len(paramDestPath) > 0 Then
                            Response &= String.Format(SPICommonSource.SPI_Msg(2838), optSpec) & vbCrLf
                        Else
                            paramDestPath = argVal
                        End If
                    Case Else
                        ' Unknown switches are reported with the whole token, not just the
                        ' two-character prefix.
                        Response &= String.Format(SPICommonSource.SPI_Msg(2841), option1) & vbCrLf
                End Select
            End While

            ' Complete the logging options processing
            SPICommonSource.cSPI.cMELRADEXLog.LogFolder = LogDir
            ' When both /TW and a bare /T are given, the /TW form wins.
            If syncOnly Then
				SPICommonSource.cSPI.cMELRADEXLog.LogStart(True, True, 1000)
            ElseIf syncOnlyClear Then
                SPICommonSource.cSPI.cMELRADEXLog.LogStart(True, True, 0)
            End If
            ' Complete the command line processing.
            If Len(paramComputerName) = 0 Then
                ' Defaults to the local machine when /C is not given.
                paramComputerName = SystemInformation.ComputerName
            End If
            If ServiceNames Is Nothing Then
                ' An empty array makes the stop and start loops do nothing, although ServiceStop
                ' still pauses.
                ServiceNames = {}
            End If
            ' Make the update path something we can work with.
            If Len(paramUpdatePath) > 0 Then
                ' Make sure we have a valid update path.
                If paramUpdatePath.EndsWith("\") Then
                    ' Removes a single trailing backslash so the Substring in Main yields a path
                    ' starting with a backslash. A bare "\" becomes empty and is reported below.
                    paramUpdatePath = paramUpdatePath.Substring(0, paramUpdatePath.Length - 1)
                End If
                If Len(paramUpdatePath) = 0 Then
                    Response &= SPICommonSource.SPI_Msg(3799) & vbCrLf
                ElseIf Not Directory.Exists(paramUpdatePath) Then
                    Response &= SPICommonSource.SPI_Msg(3800) & vbCrLf
                End If
                ' Make sure we have a valid destination path.
                If paramDestPath IsNot Nothing AndAlso paramDestPath.EndsWith("\") Then
                    paramDestPath = paramDestPath.Substring(0, paramDestPath.Length - 1)
                End If
                If Len(paramDestPath) = 0 Then
                    Response &= SPICommonSource.SPI_Msg(3801) & vbCrLf
                ElseIf Not Directory.Exists(paramDestPath) Then
                    Response &= SPICommonSource.SPI_Msg(3802) & vbCrLf
                End If
            End If

			'If the Response string has anything in it,
			' the call will log it, output it, or display it depending on switch settings.
			If Len(Response) > 0 Then

                ' All messages gathered above are logged together as one error event, and the
                ' function then returns its default False.
                Using cWBase = New SPIStdBaseWLib.SPIBaseW(SPICommonSource.cSPI)
                    cWBase.SPI_LogEvent(Response, EventLogEntryType.Error, SPIMsgInfoClearCacheFlag.NoClear)
                End Using
                Exit Function
			End If

			' The only path that returns True: every switch was accepted and the paths exist.
			ProcessCommandLine = True
		Catch ex As Exception
			SPICommonSource.SPI_AssertErrAttach(ex)
			Throw
		Finally
			SPICommonSource.cSPI.MELRADEXExit(Progress)
		End Try
	End Function
    Public Function ServiceStart() As Boolean

        Dim Progress As Integer
        Dim retVal As Boolean
        retVal = True
        Try
            Progress = SPICommonSource.cSPI.MELRADEXEnter("SPIServiceUpdate.ServiceStart")
            Dim iStart As Integer

            ' Runs in reverse so services stopped first are started last. For example,
            ' SureSyncScheduler;SPIAgent6;SpiVssSvc starts SpiVssSvc first.
            For iStart = ServiceNames.Length - 1 To 0 Step -1
                'Need to see if it is OK to restart service.
                If Len(ServiceNames(iStart)) <> 0 Then
                    Try
                        SchedCtl.MachineName = paramComputerName
                        SchedCtl.ServiceName = ServiceNames(iStart)
                        SchedCtl.Refresh()
                        ' A paused service is sent Continue without waiting for it to reach
                        ' Running.
                        If SchedCtl.Status = ServiceProcess.ServiceControllerStatus.Paused Then
                            'PAUSED, try continue
                            SchedCtl.Continue()
                        ElseIf SchedCtl.Status = ServiceProcess.ServiceControllerStatus.Running Then
                            ' Already running
                        ElseIf SchedCtl.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                            'STOPPED, try start
                            If SPICommonSource.cSPI.DebugMode Then
                                SchedCtl.Start(New String() {"/D"})
                            Else
                                SchedCtl.Start()
                            End If
                            ' Status is polled every half second for up to three minutes. DoEvents
                            ' keeps the message pump running while it waits.
                            Dim dtTimeout As Date = DateTime.UtcNow.AddMinutes(3)
                            While SchedCtl.Status <> ServiceProcess.ServiceControllerStatus.Running
                                If Date.UtcNow > dtTimeout Then
                                    ' The inner Catch handles this exception by logging it and
                                    ' blanking the name, and retVal is left alone, so a timeout
                                    ' does not make ServiceStart return False.
                                    Throw New Exception(String.Format(SPICommonSource.SPI_Msg(3803), ServiceNames(iStart)))
                                End If
                                Application.DoEvents()
                                Thread.Sleep(500) ' 1/2 second
                                SchedCtl.Refresh()
                            End While
                        Else
                            'neither running nor stopped...can't do a START command
                            retVal = False
                            ' Pending or other transitional states set retVal False, but the loop
                            ' still goes on to the remaining services.
                            Using cWBase = New SPIStdBaseWLib.SPIBaseW(SPICommonSource.cSPI)
                                cWBase.SPI_LogEvent(String.Format("The {0} service is not in a state that can execute a Start command. ", ServiceNames(iStart)), EventLogEntryType.Error, SPIMsgInfoClearCacheFlag.NoClear)
                            End Using
                        End If
                    Catch ex As Exception
                        SPICommonSource.cSPI.MELRADEX_ErrAttach(0, "", False, -1, False, Nothing, Nothing, ex)
                        ServiceNames(iStart) = ""
                    End Try
                End If
            Next iStart

        Catch ex As Exception
            SPICommonSource.SPI_AssertErrAttach(ex)
            retVal = False
        Finally
            SPICommonSource.cSPI.MELRADEXExit(Progress)
        End Try
        Return retVal

    End Function
    Public Function ServiceStop() As Boolean

		Dim Progress As Integer

		Dim retVal As Boolean
		retVal = True
		Try
			Progress = SPICommonSource.cSPI.MELRADEXEnter("SPIServiceUpdate.ServiceStop")
			Dim iStop As Integer
			' Runs in list order, the reverse of ServiceStart.
			For iStop = 0 To ServiceNames.Length - 1
				If Len(ServiceNames(iStop)) <> 0 Then
					Try
						SchedCtl.MachineName = paramComputerName
						SchedCtl.ServiceName = ServiceNames(iStop)
                        SchedCtl.Refresh()
                        ' An already stopped service is left as is and keeps its name, so
                        ' ServiceStart will start it even if it was not running before this run.
                        If SchedCtl.Status <> ServiceProcess.ServiceControllerStatus.Stopped Then
                            ' A service that refuses Stop makes the method return False, and Main
                            ' then exits without copying or starting anything. Services after it
                            ' in the list are still stopped.
                            If SchedCtl.CanStop Then
                                SchedCtl.Stop()
                                Dim dtTimeout As Date = DateTime.UtcNow.AddMinutes(3)
                                While SchedCtl.Status <> ServiceProcess.ServiceControllerStatus.Stopped
                                    If Date.UtcNow > dtTimeout Then
                                        Throw New Exception(String.Format(SPICommonSource.SPI_Msg(3806), ServiceNames(iStop)))
                                    End If
                                    Application.DoEvents()
                                    Thread.Sleep(500) ' 1/2 second
                                    SchedCtl.Refresh()
                                End While
                            Else
                                Using cWBase = New SPIStdBaseWLib.SPIBaseW(SPICommonSource.cSPI)
                                    cWBase.SPI_LogEvent(String.Format("The {0} service on {1} is not configured to allow a user Stop. ", ServiceNames(iStop), paramComputerName), EventLogEntryType.Error, SPIMsgInfoClearCacheFlag.NoClear)
                                End Using
                                retVal = False
                            End If
                        End If
			        Catch ex As Exception
						SPICommonSource.cSPI.MELRADEX_ErrAttach(0, "", False, -1, False, Nothing, Nothing, ex)
						' Blanking keeps ServiceStart from starting a service that failed or timed
						' out while stopping. retVal stays True, so copying still goes ahead.
						ServiceNames(iStop) = ""
					End Try
				End If
			Next iStop
			' A fixed five-second pause after the stop loop, taken even when the list is empty.
			System.Threading.Thread.Sleep(5000)
		Catch ex As Exception
			SPICommonSource.SPI_AssertErrAttach(ex)
			retVal = False
		Finally
			SPICommonSource.cSPI.MELRADEXExit(Progress)
		End Try
		ServiceStop = retVal
	End Function
End Module
