' Turns the process command line into startup settings before the application runs. AppInit wraps
' ProcessCommandLine in an enter/exit trace pair and reports success only when parsing collected
' no messages. ProcessCommandLine splits the command line into blank-separated keywords and picks
' an action from their first two characters. The trace choices go into the class fields and local
' flags. After the scan it sets the log folder, starts any requested trace and shows collected
' messages instead of reporting success.
Imports System.Globalization
Imports System.Text
Imports System.Threading
Imports SPICommonSource
Imports LandaRia

''' <summary>
''' Utility class for initialization of the application.
''' </summary>
Public Class AppInitializeUtil

    '==============================================================================================
    'Class Level Declarations
    '==============================================================================================

    Const ModuleName = "AppInitializeUtil"

    ''' <summary>
    ''' Starts as True. The /TA operand sets it again and also requests a normal trace.
    ''' </summary>
    Private m_TraceAgent As Boolean = True

    ''' <summary>
    ''' Set by /TW and read after the scan, where it takes precedence over a normal trace request.
    ''' </summary>
    Private m_paramTraceWrap As Boolean

    Private m_paramSQLDB As String = ""
    Private m_paramSQLServer As String = ""

    '==============================================================================================
    'Public AppInit - Application Initializer
    '==============================================================================================

    Public Function AppInit() As Boolean

        ' Stays False unless ProcessCommandLine returns True without an exception, so the caller
        ' sees False both for bad operands and for failures.
        Dim Process As Boolean = False
        Dim iHandle As Integer

        Try

            ' If this call throws, Finally passes the default handle of zero to the exit call.
            iHandle = cSPI.MELRADEXEnter(ModuleName & ".AppInit", MELRADEXBase.EnterExitTraceLevels.Normal)

            ' A GoTo out of the Try block still runs Finally before reaching ExitNow.
            If ProcessCommandLine() = False Then GoTo ExitNow

            'Initialize the application
            Process = True

        Catch ex As Exception
            ' The exception is reported here and Process keeps its False value.
            SPI_AssertNotify(ex, "", "")
            GoTo ExitNow
        Finally
            cSPI.MELRADEXExit(iHandle)
        End Try

ExitNow:

        AppInit = Process

    End Function


    '==============================================================================================
    'Parse the Command Line and format error message if needed
    '==============================================================================================

    Private Function ProcessCommandLine() As Boolean

        Dim iHandle As Integer
        Dim Parsed As Boolean
        Dim sRead As String
        Dim sKeyWord As String
        Dim Value As String
        Dim Operand As String
        ' Becomes True when /T or /TA requests a normal trace. It is honoured only if no wrap
        ' trace was requested.
        Dim OK As Boolean = False
        ' Empty unless /P supplies a value. It is assigned to the log folder after the scan even
        ' when empty.
        Dim paramLogFolder As String = ""
        ' Collects both error text and the /? help text. Any content at all makes the method
        ' return False.
        Dim ErrorMessages As New Text.StringBuilder(512)

        Parsed = False
        Try

            iHandle = cSPI.MELRADEXEnter(ModuleName & ".ProcessCommandLine", MELRADEXBase.EnterExitTraceLevels.Normal)

            '==========================================================================================
            'Scan Operands as presented on the command line. 
            '==========================================================================================

            sRead = Command()

            ' The loop ends only once sRead is empty, so it relies on the parse call consuming the
            ' leading token from sRead on each pass.
            Do While Len(sRead) <> 0

                sKeyWord = Trim(cSPI.MELRADEX_ParseDelimitedString(sRead, " "))

                'Try the next keyword
                If Len(sKeyWord) = 0 Then
                    ' Consecutive blanks yield empty tokens, which are skipped before the loop
                    ' condition is checked again.
                    Continue Do
                End If

                ' The operand is compared in upper case, so "/tw" gives Operand "/T" and leaves
                ' "w" as the value.
                Operand = UCase$(Left$(sKeyWord, 2))

                ' Keywords of two characters or fewer, such as "/T" or "/?", get an empty value.
                If Len(sKeyWord) > 2 Then
                    ' The text after the two-character operand, up to the next blank, becomes the
                    ' value, so "/Zfr-FR" gives Value "fr-FR".
                    Value = Trim(cSPI.MELRADEX_ParseDelimitedString(Mid$(sKeyWord, 3), " "))
                Else
                    Value = ""
                End If

                Select Case Operand

                    ' The help text goes into ErrorMessages, so it is displayed at the end and the
                    ' method returns False, which stops AppInit from reporting success.
                    Case "/?"
                        With ErrorMessages
                            .Append(String.Format("{0} operands", cSPI.MELRADEX_ProgramName))
                            .Append(ControlChars.NewLine)
                            .Append("Operands are identified by case insensitive keywords, separated by blanks. ")
                            .Append("Values for a keyword must follow immediately with no space. ")
                            .Append("If a value associated with a keyword contains a blank, enclose the value in double quote marks. ")
                            .Append("Nested double quote marks must be doubled. ")
                            .Append("Operands may appear in any sequence. ")
                            .Append(ControlChars.NewLine)
                            .Append(ControlChars.NewLine)
                            .Append("/?")
                            .Append(ControlChars.Tab)
                            .Append("Display the operands allowed by this program. ")
                            .Append(ControlChars.NewLine)
                            .Append(ControlChars.Tab)
                            .Append("If specified, all other operands are ignored. ")
                            .Append(ControlChars.NewLine)
                            .Append("/T")
                            .Append(ControlChars.Tab)
                            .Append("Start a trace of the user interface. ")
                            .Append(ControlChars.NewLine)
                            .Append("/TA")
                            .Append(ControlChars.Tab)
                            .Append("Trace Communications Service I/O")
                            .Append("This also sets the /T option. ")
                            .Append(ControlChars.NewLine)
                            .Append("/TM")
                            .Append(ControlChars.Tab)
                            .Append("Trace memory usage, if any trace is active. ")
                            .Append(ControlChars.NewLine)
                            .Append("/TW")
                            .Append(ControlChars.Tab)
                            .Append("Start a wrap trace of the user interface. ")
                            .Append(ControlChars.NewLine)
                            .Append("/P""Path of trace folder"" to receive any traces generated by the user interface. ")
                            .Append("This defaults to the application folder. ")
                            .Append("The presence of this operand does not start a trace. ")
                            .Append(ControlChars.NewLine)
                            .Append(ControlChars.NewLine)

                        End With

                    Case "/Z" 'Culture
                        Try
                            ' An unrecognised name makes the constructor throw. The message is
                            ' collected rather than ending the scan, and only the current thread's
                            ' UI culture changes.
                            Dim Culture As CultureInfo = New CultureInfo(Value)
                            Thread.CurrentThread.CurrentUICulture = Culture
                        Catch ex As Exception
                            ErrorMessages.Append(String.Format("Unable to set culture to {0}. ", Value))
                            ErrorMessages.Append(MELRADEXException.MELRADEX_ExceptionMessage(ex))
                        End Try

                    Case "/T"
                        ' The value is compared in upper case, so /Tw and /TW behave alike, and an
                        ' empty value means a plain /T.
                        Select Case UCase$(Value)
                            Case "W" 'start a wrap trace
                                m_paramTraceWrap = True
                            Case "A" 'trace Communications Service I/O
                                m_TraceAgent = True
                                OK = True
                            Case "M" 'trace memory usage
                                cSPI.cMELRADEXLog.MemoryStatsStart()
                            Case Else
                                If Len(Value) = 0 Then 'start a normal trace
                                    OK = True
                                Else
                                    ErrorMessages.Append(String.Format("{0} keyword does not recognize value specified: {1}", Operand, Value))
                                    ErrorMessages.Append(ControlChars.NewLine)
                                End If
                        End Select
                    Case "/P"
                        ' Only a non-empty earlier value counts as a duplicate, so after an empty
                        ' first /P a later /P sets the folder without a message.
                        If Len(paramLogFolder) > 0 Then
                            ErrorMessages.Append(String.Format("Duplicate operand specification: {0}", Operand))
                            ErrorMessages.Append(ControlChars.NewLine)
                        Else
                            paramLogFolder = Value
                        End If

                    Case Else
                        ' The whole keyword is reported, not just its two-character operand.
                        ErrorMessages.Append(String.Format("Keyword was not recognized: {0}", sKeyWord))
                        ErrorMessages.Append(ControlChars.NewLine)
                End Select

            Loop

            '==========================================================================================
            'Pickup or set certain supplied operands
            '==========================================================================================

            cSPI.cMELRADEXLog.LogFolder = paramLogFolder

            '==========================================================================================
            'Start Trace if requested
            '==========================================================================================

            If m_paramTraceWrap = True Then
                ' A wrap trace wins when both kinds were requested. The two start calls differ
                ' only in their third argument.
                cSPI.cMELRADEXLog.LogStart(True, True, 1000)
            ElseIf OK = True Then
                cSPI.cMELRADEXLog.LogStart(True, True, 0)
            End If

            '==========================================================================================
            'Display Error Messages
            '==========================================================================================

            If ErrorMessages.Length > 0 Then
                ' Collected messages mean the parse failed, so Parsed stays False and the text,
                ' including any help text, is shown.
                Err.Clear()
                g_WPFThemes.DebugNotify(Nothing, Nothing, ErrorMessages.ToString, "")
            Else
                Parsed = True
            End If

        Catch ex As Exception
            ' An unexpected exception is attached and shown, and the method returns False.
            SPI_AssertErrAttach(ex, "", "")
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            ' Runs on every path and closes the handle from the enter call at the start.
            cSPI.MELRADEXExit(iHandle)
        End Try
        Return Parsed

    End Function

End Class
