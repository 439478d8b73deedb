' Prepares the command-line sync run before any work starts. AppInit creates the database-access
' and common objects, then has ProcessCommandLine read and check every switch. Only if that
' succeeds does it build and configure the service set and the server set, and load the server set
' from the database. ProcessCommandLine stores each request in the shared m_ fields or in local
' sign-in values, collects every problem into one message, and starts file logging. It then either
' shows that message as an alert or waits, opens the database and validates it. Any failure is
' logged as a warning event and returns False instead of throwing.
Imports ValriRiaLib
Imports SyncCommonLib
Imports SyncSQLDBLib
Imports QuaroTo
Imports WelreRix
Imports ZendaTec

Friend Class AppInitialize

  Const ModuleName = "AppInitialize"

  ''' <summary>
  ''' Set by /T (Sync) or /TW (Web); after parsing, it decides whether file logging starts and with
  ''' which last argument to LogStart. None means no file log is started.
  ''' </summary>
  Private m_TraceJob As ZendaTec.RequestTrace.RequestTypes = ZendaTec.RequestTrace.RequestTypes.None
  ''' <summary>
  ''' Set by /TSS or /TSSW, and copied to ServiceSet.TraceStatusServices only after parsing
  ''' succeeds.
  ''' </summary>
  Private m_TraceStatusServices As ZendaTec.RequestTrace.RequestTypes = ZendaTec.RequestTrace.RequestTypes.None
  ''' <summary>
  ''' Set by /TM, which also starts memory statistics at once; AppInit uses it to raise the service
  ''' set's log detail level.
  ''' </summary>
  Private m_TraceMemory As Boolean

  ''' <summary>
  ''' Returns True only when the command line parsed with no collected messages, the database
  ''' validated, and the server set loaded from the database without an exception.
  ''' </summary>
  Public Function AppInit() As Boolean

    Dim bRtn As Boolean = False
    Dim iEnter As Integer

    Try

      ' The handle returned here is passed to MELRADEXExit in Finally, so the enter/exit trace is
      ' closed on every path out of the method.
      iEnter = cSPI.MELRADEXEnter("AppInitialize.AppInit", LandaRia.MELRADEXBase.EnterExitTraceLevels.mDetail)

      Dim comConfig As New ValriRiaLib.ValriRia(cSPI, Nothing)
      ' This object must exist before ProcessCommandLine, because ValidateDB there calls it to
      ' open and check the database.
      cSyncDBAccess = New SyncSQLDBLib.SyncSQLDB(cSPI, Nothing, "") ' need db mdu in order to open database
      ' The common object gets the same database-access instance, so both work against the
      ' database that ProcessCommandLine validates.
      cSyncCommon = New SyncCommonLib.SyncCommon(cSPI, cSPIW, True, cSyncDBAccess)

      ' Exit Try leaves bRtn False, and Finally still runs. A help request (/?), any invalid
      ' switch or a failed database check all end the start-up here.
      If Not ProcessCommandLine() Then Exit Try


      ' Built after parsing so it picks up the trace settings that ProcessCommandLine just stored.
      ServiceSet = New SPIComServiceSetLib.ComServiceSet(cSPI, comConfig)
      ServiceSet.TraceStatusServices = m_TraceStatusServices
      If m_TraceMemory Then ServiceSet.LogDetailLevel = ElvaVo.MELRADEXEnums.LogDetailLevels.extra1

      ' The server set needs the service set and the database access created above.
      ' InitializeFromDatabase relies on the database that ProcessCommandLine already validated.
      ServerSet = New QuaroTo.MELRADEXServerSet(cSPI, ServiceSet, cSyncDBAccess)
      ServerSet.InitializeFromDatabase()

      bRtn = True


    Catch ex As System.Exception
      ' Exceptions are attached and logged as a warning event instead of being rethrown, so
      ' callers only see a False result.
      SPI_AssertErrAttach(ex, "", "")
      cSPIW.SPI_LogEvent(cSPI.MELRADEXErr_LastException.ToString, EventLogEntryType.Warning, 0)
    Finally
      cSPI.MELRADEXExit(iEnter)
    End Try

    Return bRtn

  End Function

  ''' <summary>
  ''' Parses the process arguments, records requested actions in the shared m_ fields, and returns
  ''' True only if no problem text was collected and ValidateDB returned Nothing. Every problem goes
  ''' into strHelpMsg, and parsing carries on, so one alert can list all the mistakes at once.
  ''' </summary>
  Private Function ProcessCommandLine() As Boolean

    Dim bRtn As Boolean
    Dim iEnter As Integer
    Dim strWK, strParm, strOperand, strVerb As String
    Dim strRemoteServer As String = ""
    Dim strDatabase As String = ""
    Dim strSQLInstance As String = ""
    Dim strSQLFailoverPartner As String = ""
    Dim strLicenseKey1 As String = ""
    Dim strLicenseKey2 As String = ""
    Dim strRelationName As String = ""
    Dim strScheduleName As String = ""
    Dim strMonitorName As String = ""
    Dim strLogFolder As String = ""
    Dim strHelpMsg As New System.Text.StringBuilder(512)

    Try

      iEnter = cSPI.MELRADEXEnter("AppInitialize.ProcessCommandLine", LandaRia.MELRADEXBase.EnterExitTraceLevels.mDetail)

      ' Command() gives the argument text without the program name, for example "/DSales /MNightly
      ' /T".
      strWK = Microsoft.VisualBasic.Command()
      ' The loop ends only when strWK becomes empty, so it depends on
      ' MELRADEX_ParseDelimitedString removing each returned token from strWK.
      While Len(strWK) <> 0

        strParm = Trim(cSPI.MELRADEX_ParseDelimitedString(strWK, " "))
        ' Repeated spaces produce empty tokens; they are skipped.
        If Len(strParm) = 0 Then Continue While

        ' The verb is always the first two characters, uppercased, and the rest is the operand.
        ' For example, "/xStartAll" gives verb "/X" and operand "StartAll", "/TW" gives "/T" and
        ' "W", and "/W30" gives "/W" and "30".
        strVerb = UCase(Microsoft.VisualBasic.Left(strParm, 2))
        ' Only the text up to the next space inside the token is kept as the operand; a bare "/D"
        ' gives an empty operand.
        strOperand = If(Len(strParm) > 2, Trim(cSPI.MELRADEX_ParseDelimitedString(Mid(strParm, 3), " ")), "")

        ' Any case that appends to strHelpMsg makes the whole method fail after the loop, even if
        ' later switches are valid.
        Select Case strVerb
          Case "/?" ' Help
            ' Turns the user interface on so the help alert can be shown.
            cSPI.NoUserInterface = False
            strHelpMsg.Append(String.Format(SPI_Msg(2810), cSPI.MELRADEX_ProgramName))
            strHelpMsg.Append(vbNewLine)
            strHelpMsg.Append(SPI_Msg(2831))
            strHelpMsg.Append(SPI_Msg(2811))
            strHelpMsg.Append(SPI_Msg(2812))
            strHelpMsg.Append(SPI_Msg(2813))
            strHelpMsg.Append(SPI_Msg(2814))
            strHelpMsg.Append(vbNewLine)
            strHelpMsg.Append(vbNewLine)

            strHelpMsg.Append("/?")
            strHelpMsg.Append(vbTab)
            strHelpMsg.Append(SPI_Msg(2815))
            strHelpMsg.Append(vbNewLine)
            strHelpMsg.Append(vbTab)
            strHelpMsg.Append(SPI_Msg(2816))
            strHelpMsg.Append(vbNewLine)

            strHelpMsg.Append("/T")
            strHelpMsg.Append(vbTab)
            strHelpMsg.Append(SPI_Msg(2817))
            strHelpMsg.Append(vbNewLine)

            strHelpMsg.Append("/TW")
            strHelpMsg.Append(vbTab)
            strHelpMsg.Append(SPI_Msg(2820))
            strHelpMsg.Append(vbNewLine)

            strHelpMsg.Append("/V")
            strHelpMsg.Append(vbTab)
            strHelpMsg.Append(SPI_Msg(3344) & SPI_Msg(3345))
            strHelpMsg.Append(vbNewLine)

            strHelpMsg.Append("/Wn")
            strHelpMsg.Append(vbTab)
            strHelpMsg.Append(SPI_Msg(5017) & SPI_Msg(5018))
            strHelpMsg.Append(vbNewLine)

            strHelpMsg.Append(vbNewLine)
            strHelpMsg.Append(vbNewLine)

            ' ------- new service processing start and stop
            strHelpMsg.Append("/XStart")
            strHelpMsg.Append(vbTab)
            strHelpMsg.Append(SPI_Msg(5019))
            strHelpMsg.Append(vbNewLine)
            strHelpMsg.Append(vbTab)
            strHelpMsg.Append(SPI_Msg(5020))
            strHelpMsg.Append(vbNewLine)
            strHelpMsg.Append(vbNewLine)

            strHelpMsg.Append("/XStop")
            strHelpMsg.Append(vbTab)
            strHelpMsg.Append(SPI_Msg(5021))
            strHelpMsg.Append(vbNewLine)
            strHelpMsg.Append(vbTab)
            strHelpMsg.Append(SPI_Msg(5022))
            strHelpMsg.Append(vbNewLine)
            strHelpMsg.Append(vbNewLine)

            strHelpMsg.Append("/XStartAll")
            strHelpMsg.Append(vbTab)
            strHelpMsg.Append("To request that all monitors start on the specified database. ")
            strHelpMsg.Append(vbNewLine)
            strHelpMsg.Append(vbNewLine)

            strHelpMsg.Append("/XStopAll")
            strHelpMsg.Append(vbTab)
            strHelpMsg.Append(SPI_Msg(5023))
            strHelpMsg.Append(vbNewLine)
            strHelpMsg.Append(vbTab)
            strHelpMsg.Append(SPI_Msg(5024))
            strHelpMsg.Append(vbNewLine)
            strHelpMsg.Append(vbNewLine)


            strHelpMsg.Append("/XRescan")
            strHelpMsg.Append(SPI_Msg(5880))
            strHelpMsg.Append(vbNewLine)
            strHelpMsg.Append(vbNewLine)

            strHelpMsg.Append("/R")
            strHelpMsg.Append(SPI_Msg(3348))
            strHelpMsg.Append(vbNewLine)
            strHelpMsg.Append("/S")
            strHelpMsg.Append(SPI_Msg(3349))
            strHelpMsg.Append(vbNewLine)

            strHelpMsg.Append("/M")
            strHelpMsg.Append(SPI_Msg(5025))
            strHelpMsg.Append(vbNewLine)
            strHelpMsg.Append(vbNewLine)

            strHelpMsg.Append(SPI_Msg(3351))
            strHelpMsg.Append(vbNewLine)
            strHelpMsg.Append(vbTab)
            strHelpMsg.Append(SPI_Msg(2822))
            strHelpMsg.Append(vbNewLine)
            strHelpMsg.Append(vbNewLine)

            strHelpMsg.Append(SPI_Msg(2829))
            strHelpMsg.Append(vbNewLine)
            strHelpMsg.Append(vbTab)
            strHelpMsg.Append(SPI_Msg(2833))
            strHelpMsg.Append(vbNewLine)
            strHelpMsg.Append(vbTab)
            strHelpMsg.Append(SPI_Msg(2834))
            strHelpMsg.Append(vbNewLine)

            strHelpMsg.Append(SPI_Msg(2830))
            strHelpMsg.Append(vbNewLine)
            strHelpMsg.Append(vbTab)
            strHelpMsg.Append(SPI_Msg(2835))
            strHelpMsg.Append(vbNewLine)
            strHelpMsg.Append(SPI_Msg(4445))
            strHelpMsg.Append(vbNewLine)
            strHelpMsg.Append(vbTab)
            strHelpMsg.Append(SPI_Msg(2837))
            strHelpMsg.Append(vbNewLine)
            strHelpMsg.Append(vbNewLine)

            strHelpMsg.Append(SPI_Msg(5026))
            strHelpMsg.Append(vbNewLine)
            strHelpMsg.Append(vbTab)
            strHelpMsg.Append(SPI_Msg(5027) & SPI_Msg(5028))
            strHelpMsg.Append(vbNewLine)

            strHelpMsg.Append(SPI_Msg(5029))
            strHelpMsg.Append(vbNewLine)
            strHelpMsg.Append(vbTab)
            strHelpMsg.Append(SPI_Msg(5027) & SPI_Msg(5028))
            strHelpMsg.Append(vbNewLine)

            strHelpMsg.Append("/E""[export folder]"" to test each agent connection and generate a tab separated text file with results.")
            strHelpMsg.Append(vbNewLine)
            strHelpMsg.Append(vbNewLine)

            ' The help text is shown, and Exit Try skips the remaining tokens, the logging set-up
            ' and the database check, so the method returns False.
            DisplayAlert(strHelpMsg.ToString)
            Exit Try

          Case "/C" ' Language to use in modal text (error messages, labels, SMERF messages)
            ' An unknown culture name throws here; it is turned into a collected message instead
            ' of ending the parse.
            Try
              Dim uiCulture As New System.Globalization.CultureInfo(strOperand)
              System.Threading.Thread.CurrentThread.CurrentUICulture = uiCulture
            Catch ex As Exception
              strHelpMsg.Append(String.Format(SPI_Msg(2865), strOperand))
              strHelpMsg.Append(LandaRia.MELRADEXException.MELRADEX_ExceptionMessage(ex))
            End Try

          Case "/T" ' Trace to Log
            ' A later /T or /TW overwrites an earlier one in m_TraceJob, and the same holds for
            ' /TSS and /TSSW. /TM can be combined with either.
            Select Case UCase(strOperand)
              Case ""
                m_TraceJob = ZendaTec.RequestTrace.RequestTypes.Sync
              Case "W"
                m_TraceJob = ZendaTec.RequestTrace.RequestTypes.Web
              Case "SS" 'hide if service set causes performance delays
                m_TraceStatusServices = ZendaTec.RequestTrace.RequestTypes.Sync
              Case "SSW" 'hide if service set causes performance delays
                m_TraceStatusServices = ZendaTec.RequestTrace.RequestTypes.Web
              Case "M"
                m_TraceMemory = True
                cSPI.cMELRADEXLog.MemoryStatsStart()
              Case Else
                strHelpMsg.Append(String.Format(SPI_Msg(2825), strVerb, strOperand) & vbNewLine)
            End Select

          Case "/V"
            ' /V only turns the user interface on; an operand is flagged as invalid but otherwise
            ' has no effect.
            cSPI.NoUserInterface = False
            If Len(strOperand) > 0 Then ' ignore but flag if a suboperand was specified
              strHelpMsg.Append(String.Format(SPI_Msg(2825), strVerb, strOperand))
              strHelpMsg.Append(vbNewLine)
            End If

          Case "/W" ' start wait for interval
            ' TryParse sets m_parmWaitSeconds to 0 when it fails. For example, /W30 stores 30, and
            ' the method later sleeps 30 * 1000 = 30000 ms before opening the database; a negative
            ' value is accepted but never causes a sleep.
            If Len(strOperand) = 0 Then
              strHelpMsg.Append(String.Format(SPI_Msg(5030), strVerb))
              strHelpMsg.Append(vbNewLine)
            ElseIf Not Integer.TryParse(strOperand, m_parmWaitSeconds) Then
              strHelpMsg.Append(String.Format(SPI_Msg(5030), strVerb))
              strHelpMsg.Append(vbNewLine)
            End If

          Case "/J" ' Suggest remote server
            ' /J and /D exclude each other, and each may be given only once; the same checks
            ' appear in the /D case.
            If Len(strRemoteServer) > 0 Then
              strHelpMsg.Append(String.Format(SPI_Msg(2838), strVerb))
              strHelpMsg.Append(vbNewLine)
            ElseIf Len(strDatabase) > 0 Then
              strHelpMsg.Append(SPI_Msg(2839))
              strHelpMsg.Append(vbNewLine)
            Else
              ' The operand is passed through SPI_UNCPath before it is stored.
              strRemoteServer = cSPIW.SPI_UNCPath(strOperand)
            End If

          Case "/D" ' Suggest application database
            If Len(strDatabase) > 0 Then
              strHelpMsg.Append(String.Format(SPI_Msg(2838), strVerb))
              strHelpMsg.Append(vbNewLine)
            ElseIf Len(strRemoteServer) > 0 Then
              strHelpMsg.Append(SPI_Msg(2839))
              strHelpMsg.Append(vbNewLine)
            ElseIf Len(strOperand) = 0 Then
              strHelpMsg.Append(SPI_Msg(2840))
              strHelpMsg.Append(vbNewLine)
            Else
              strDatabase = strOperand
            End If

          Case "/I" ' Specify SQL instance
            ' The duplicate check tests the stored length, so an earlier empty /I does not block a
            ' later /I with a value. /H and /P behave the same way.
            If Len(strSQLInstance) > 0 Then
              strHelpMsg.Append(String.Format(SPI_Msg(2838), strVerb))
              strHelpMsg.Append(vbNewLine)
            Else
              strSQLInstance = strOperand
            End If

          Case "/H" ' failover partner 
            If Len(strSQLFailoverPartner) > 0 Then
              strHelpMsg.Append(String.Format(SPI_Msg(2838), strVerb))
              strHelpMsg.Append(vbNewLine)
            Else
              strSQLFailoverPartner = strOperand
            End If

          Case "/P"
            If Len(strLogFolder) > 0 Then
              strHelpMsg.Append(String.Format(SPI_Msg(2838), strVerb))
              strHelpMsg.Append(vbNewLine)
            Else
              strLogFolder = strOperand
            End If


          Case "/R"
            ' /R, /S and /M exclude each other, and each may be given once. Whichever one is kept
            ' is copied to its shared field after the loop.
            If Len(strRelationName) > 0 Then
              strHelpMsg.Append(String.Format(SPI_Msg(2838), strVerb))
              strHelpMsg.Append(vbNewLine)
            ElseIf Len(strScheduleName) > 0 Or Len(strMonitorName) > 0 Then
              strHelpMsg.Append(SPI_Msg(3352))
              strHelpMsg.Append(vbNewLine)
            Else
              strRelationName = strOperand
            End If

          Case "/S"
            If Len(strScheduleName) > 0 Then
              strHelpMsg.Append(String.Format(SPI_Msg(2838), strVerb))
              strHelpMsg.Append(vbNewLine)
            ElseIf Len(strRelationName) > 0 Or Len(strMonitorName) > 0 Then
              strHelpMsg.Append(SPI_Msg(3352))
              strHelpMsg.Append(vbNewLine)
            Else
              strScheduleName = strOperand
            End If

          Case "/M"
            If Len(strMonitorName) > 0 Then
              strHelpMsg.Append(String.Format(SPI_Msg(2838), strVerb))
              strHelpMsg.Append(vbNewLine)
            ElseIf Len(strRelationName) > 0 Or Len(strScheduleName) > 0 Then
              strHelpMsg.Append(SPI_Msg(3352))
              strHelpMsg.Append(vbNewLine)
            Else
              strMonitorName = strOperand
            End If

          Case "/G" ' test license key and clear it
            cSPI.NoUserInterface = False 'request a user interface to give the user feedback
            ' m_ClearKey is checked directly, so a value already present in the shared field
            ' counts as a duplicate.
            If Len(m_ClearKey) > 0 Then
              strHelpMsg.Append(String.Format(SPI_Msg(2838), strVerb))
              strHelpMsg.Append(vbNewLine)
            Else
              m_ClearKey = strOperand
            End If

          Case "/Q"
            ' There is no duplicate check; the last /Q operand wins, including an empty one.
            m_QResetName = strOperand    'Verb is reset a specific queue
          Case "/K" ' security key
            cSPI.NoUserInterface = False 'request a user interface to give the user feedback
            If Len(m_SecurityAddKey) > 0 Then
              strHelpMsg.Append(String.Format(SPI_Msg(2838), strVerb))
              strHelpMsg.Append(vbNewLine)
            Else
              m_SecurityAddKey = strOperand
              ' A bare /K stores "SPI" as the key to add.
              If Len(m_SecurityAddKey) = 0 Then m_SecurityAddKey = "SPI"
            End If

          Case "/X"
            ' The whole operand is compared after uppercasing. Start and StartAll may be combined
            ' with each other, and so may Stop and StopAll, but any start together with any stop
            ' is rejected in whichever order they appear. Rescan never conflicts.
            If UCase(strOperand) = "START" Then
              If m_StopJob OrElse m_StopAll Then
                strHelpMsg.Append(SPI_Msg(3353))
                strHelpMsg.Append(vbNewLine)
              Else
                m_StartJob = True
              End If
            ElseIf UCase(strOperand) = "STARTALL" Then
              If m_StopJob OrElse m_StopAll Then
                strHelpMsg.Append(SPI_Msg(3353))
                strHelpMsg.Append(vbNewLine)
              Else
                m_StartAll = True
              End If
            ElseIf UCase(strOperand) = "STOPALL" Then
              If m_StartJob OrElse m_StartAll Then
                strHelpMsg.Append(SPI_Msg(3353))
                strHelpMsg.Append(vbNewLine)
              Else
                m_StopAll = True
              End If
            ElseIf UCase(strOperand) = "STOP" Then
              If m_StartJob OrElse m_StartAll Then
                strHelpMsg.Append(SPI_Msg(3353))
                strHelpMsg.Append(vbNewLine)
              Else
                m_StopJob = True
              End If
            ElseIf UCase(strOperand) = "RESCAN" Then
              m_Rescan = True
            Else
              strHelpMsg.Append(String.Format(SPI_Msg(2825), strVerb, strOperand))
              strHelpMsg.Append(vbNewLine)
            End If

          Case "/A" ' Start Services
            ' /A and /B exclude each other and may each appear once. A bare switch targets the
            ' local computer name.
            If m_ServicesStart OrElse m_ServicesStop Then
              strHelpMsg.Append(SPI_Msg(5031))
              strHelpMsg.Append(vbNewLine)
            Else
              m_ServicesStart = True
              If Len(strOperand) = 0 Then
                m_ServiceServer = SPIStdBaseWLib.MachineName.LocalMachine.ComputerName
              Else
                m_ServiceServer = strOperand
              End If
            End If

          Case "/B" ' Stop Services
            If m_ServicesStart OrElse m_ServicesStop Then
              strHelpMsg.Append(SPI_Msg(5032))
              strHelpMsg.Append(vbNewLine)
            Else
              m_ServicesStop = True
              If Len(strOperand) = 0 Then
                m_ServiceServer = SPIStdBaseWLib.MachineName.LocalMachine.ComputerName
              Else
                m_ServiceServer = strOperand
              End If
            End If

          Case "/E"
            ' The folder is kept as typed. Since tokens split on spaces, a quoted folder with
            ' spaces is cut at the first space.
            If Len(m_ExportPath) > 0 Then
              strHelpMsg.Append(String.Format(SPI_Msg(2838), strVerb))
              strHelpMsg.Append(vbNewLine)
            ElseIf Len(strOperand) = 0 Then
              strHelpMsg.Append("Your folder path was omitted from your /E operand. ")
              strHelpMsg.Append(vbNewLine)
            Else
              m_ExportPath = strOperand 'signal need to export certificate information and close
            End If

          Case "/$"
            ' An operand starting with "*" is stored unchanged; otherwise it is converted with
            ' TranslateTo (slot 1 here, 2 for /#), while a SPILicense instance is kept open only
            ' for that call.
            If strOperand.StartsWith("*") Then
              strLicenseKey1 = strOperand
            Else
              Using New SPILicenseLib.SPILicense(cSPI)
                strLicenseKey1 = SPILicenseLib.SPICrypto.Symmetric.TranslateTo(strOperand, 1)
              End Using
            End If

          Case "/#"
            If strOperand.StartsWith("*") Then
              strLicenseKey2 = strOperand
            Else
              Using New SPILicenseLib.SPILicense(cSPI)
                strLicenseKey2 = SPILicenseLib.SPICrypto.Symmetric.TranslateTo(strOperand, 2)
              End Using
            End If

          Case Else
            ' Unknown verbs are reported with the full token, not just the two-character verb.
            strHelpMsg.Append(String.Format(SPI_Msg(2841), strParm))
            strHelpMsg.Append(vbNewLine)
        End Select
      End While

      ' When none of the listed actions was requested, a message is added, so the run fails.
      ' m_StartJob, m_StopJob, m_Rescan and m_ServicesStart/Stop count only through
      ' m_ServiceServer or the other fields tested here.
      If Not m_StartAll AndAlso Not m_StopAll AndAlso Len(m_ServiceServer) = 0 AndAlso
        Len(strRelationName) = 0 AndAlso Len(strScheduleName) = 0 AndAlso Len(strMonitorName) = 0 AndAlso
        Not m_UpdateAgent AndAlso Len(m_ClearKey) = 0 AndAlso Len(m_SecurityAddKey) = 0 AndAlso Len(m_QResetName) = 0 AndAlso
        Len(m_ExportPath) = 0 AndAlso m_parmWaitSeconds = 0 Then
        strHelpMsg.Append(SPI_Msg(3354) & SPI_Msg(3355))
        strHelpMsg.Append(vbNewLine)
      End If
      ' Copied only when given, so an empty local value never clears a shared field that is
      ' already set.
      If Len(strRelationName) > 0 Then m_RelationName = strRelationName
      If Len(strScheduleName) > 0 Then m_ScheduleName = strScheduleName
      If Len(strMonitorName) > 0 Then m_MonitorName = strMonitorName

      'set logging to file
      cSPI.cMELRADEXLog.LogFolder = strLogFolder
      ' The folder is assigned before LogStart so the log opens in the requested place. Web
      ' tracing passes 1000 as the last argument, Sync passes 0, and with no /T no file log is
      ' started.
      If m_TraceJob = ZendaTec.RequestTrace.RequestTypes.Web Then
        cSPI.cMELRADEXLog.LogStart(True, True, 1000)
      ElseIf m_TraceJob = ZendaTec.RequestTrace.RequestTypes.Sync Then
        cSPI.cMELRADEXLog.LogStart(True, True, 0)
      End If
      ' This runs before the message check, so a rejected command line is still written to the log
      ' if logging was started.
      cSPI.cMELRADEXLog.InsertMsg("Command Line: " & Microsoft.VisualBasic.Command(), True, True)

      ' Any collected text means failure: it is shown as an alert and bRtn stays False.
      If strHelpMsg.Length > 0 Then
        'show the result as error page
        DisplayAlert(strHelpMsg.ToString)
      Else

        ' The wait comes before the database is opened.
        If m_parmWaitSeconds > 0 Then System.Threading.Thread.Sleep(m_parmWaitSeconds * 1000)

        If Len(strDatabase) > 0 AndAlso Len(strSQLInstance) = 0 Then strSQLInstance = SPIStdBaseWLib.MachineName.LocalMachine.ComputerName 'set local server ** To allow NamedInstance, assign server\instance
        Dim cSignInOptions As SyncSQLDBLib.DbMRUItem = Nothing
        ' Without /D, cSignInOptions stays Nothing and ValidateDB gets no sign-in values; /I, /H,
        ' /$ and /# are then not used.
        If Len(strDatabase) > 0 Then
          cSignInOptions = New SyncSQLDBLib.DbMRUItem()
          cSignInOptions.DatabaseName = strDatabase
          cSignInOptions.Register1 = strLicenseKey1
          cSignInOptions.Register2 = strLicenseKey2
          cSignInOptions.SQLFailoverPartner = strSQLFailoverPartner
          cSignInOptions.SQLInstanceName = strSQLInstance
        End If
        ' A returned exception means the database could not be opened; it is logged as a warning
        ' naming the product, and the method returns False.
        Dim validationException As LandaRia.MELRADEXException = ValidateDB(cSignInOptions)
        If validationException IsNot Nothing Then
          cSPIW.SPI_LogEvent(String.Format("Error opening the {0} database. ", cSPI.ProductName) & vbNewLine & LandaRia.MELRADEXException.MELRADEX_ExceptionMessage(validationException), EventLogEntryType.Warning, 0)
          Exit Try
        End If

        bRtn = True

      End If
    Catch ex As System.Exception
      SPI_AssertErrAttach(ex, "", "")
      cSPIW.SPI_LogEvent(cSPI.MELRADEXErr_LastException.ToString, EventLogEntryType.Warning, 0)
    Finally
      cSPI.MELRADEXExit(iEnter)
    End Try

    Return bRtn

  End Function

  ' ValidateDB takes a WPF window (Nothing here), so it is named here alone, like the alert below.
  Private Function ValidateDB(ByVal cSignInOptions As SyncSQLDBLib.DbMRUItem) As LandaRia.MELRADEXException
    ' Returns Nothing on success, which is the only result ProcessCommandLine treats as valid.
    Return cSyncDBAccess.ValidateDB(SyncSQLDBLib.SyncSQLDB.ValidateDB_Options.None, cSignInOptions, Nothing)
  End Function

  ' The WPF types are named here alone, so ProcessCommandLine compiles without WPF (Mono has
  ' none) and WPF is loaded only when an alert is shown.
  Private Sub DisplayAlert(ByVal Msg As String)
    ' Built only when a message has to be shown. The alert is centred on its owner, and the
    ' message passed in is the whole help or error text.
    Dim alertHelp = New GalbeTec.WPFTheme(cSPI, System.Windows.Application.Current, "")
    alertHelp.DisplayAlert(Msg, Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400)
  End Sub

End Class
