' Imports agent computers and their connection settings into ServerSet from up to three
' tab-separated text files in a folder the user chooses. ImportAgents checks the folder, then runs
' the computer, listening and outbound importers in that order, because listening rows need
' existing computers and outbound rows need a listen configuration on the destination. Each
' importer maps header names to columns, applies each data row to a server item, saves through
' ServerSet.UpdateDatabase and shows its own row errors. Computers marked for verification are
' then tested through TestAgentConnection. BusyMessage and ProgressMessage feed bound status text
' through PropertyChanged.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Imports ZendaTec
Imports ValriRiaLib
Imports SPIComServiceSetLib
Imports SPILicenseLib
Imports QuaroTo
Imports SPISqlLib
Imports LandaRia
Imports ElvaVo
Imports ElvaVo.MFTEnums
Imports ElvaVo.SureSyncEnums
Imports SPIStdBaseWLib
Imports GalbeTec

Imports SyncObjSecurityLib
Imports SyncSQLDBLib

Namespace SyncDesktop
    Partial Public Class ImportAgentsForm : Inherits Window : Implements INotifyPropertyChanged

        Private Const ModuleName As String = "ImportAgentsForm"
        ''' <summary>
        ''' Backing value for BusyMessage. It starts as "Loading ..." and is replaced when an import
        ''' begins. Only SetBusyMessage writes it, so every change raises PropertyChanged.
        ''' </summary>
        Private m_BusyMessage As String = "Loading ..."
        ''' <summary>
        ''' Backing value for ProgressMessage, starting empty. The importers overwrite it with one
        ''' line for each data row they process.
        ''' </summary>
        Private m_ProgressMessage As String = ""

#Region "Properties"

        ''' <summary>
        ''' Text shown by the busy indicator. The setter may be called from any thread. On the
        ''' window's dispatcher thread it writes directly; on any other thread it blocks in
        ''' Dispatcher.Invoke until SetBusyMessage has run there. Either way, the field write and
        ''' the PropertyChanged notification happen on the UI thread.
        ''' </summary>
        Public Property BusyMessage As String
            Get
                Return m_BusyMessage
            End Get
            Set(ByVal value As String)
                ' Comparing the current thread with the dispatcher's thread avoids an Invoke onto
                ' itself. The click handlers run on the dispatcher thread, so calls from
                ' ImportAgents take this branch.
                If (System.Threading.Thread.CurrentThread Is Me.Dispatcher.Thread) Then
                    SetBusyMessage(value)
                Else
                    ' Invoke is synchronous, so the caller continues only after the message is
                    ' stored and bindings have been notified.
                    Me.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal, New Action(Sub() SetBusyMessage(value)))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Per-row progress text. It follows the same thread rule as BusyMessage and routes through
        ''' SetProgressMessage, which turns Nothing into an empty string.
        ''' </summary>
        Public Property ProgressMessage As String
            Get
                Return m_ProgressMessage
            End Get
            Set(ByVal value As String)
                If (System.Threading.Thread.CurrentThread Is Me.Dispatcher.Thread) Then
                    SetProgressMessage(value)
                Else
                    Me.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal, New Action(Sub() SetProgressMessage(value)))
                End If
            End Set
        End Property

#End Region ' Properties

        ''' <summary>
        ''' Stores the progress text and notifies bindings. Len returns 0 for Nothing as well as for
        ''' "", so both end up as the empty string and bindings never receive Nothing.
        ''' </summary>
        Private Sub SetProgressMessage(ByVal msg As String)
            If Len(msg) = 0 Then
                m_ProgressMessage = ""
            Else
                m_ProgressMessage = msg
            End If
            ' The name in the event args must match the property name ProgressMessage exactly, or
            ' bound controls will not refresh.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ProgressMessage"))
        End Sub

        ''' <summary>
        ''' Stores the busy text exactly as given, Nothing included, and raises PropertyChanged for
        ''' BusyMessage. Callers reach it through the BusyMessage setter.
        ''' </summary>
        Private Sub SetBusyMessage(ByVal msg As String)
            m_BusyMessage = msg
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BusyMessage"))
        End Sub

        ''' <summary>
        ''' Lets the user pick the import folder with the Windows Forms folder dialog. The dialog is
        ''' rooted at the desktop and opens at the folder currently typed in the text box. The text
        ''' box changes only when the user presses OK, so cancelling keeps whatever was typed.
        ''' </summary>
        Private Sub btnBrowse_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnBrowse.Click
            Dim ndx As Integer
            Try
                ' MELRADEXEnter returns an index that the Finally block hands back to
                ' MELRADEXExit. This keeps the pair matched on every exit path, including an
                ' exception reported by DebugNotify; every handler below follows the same pattern.
                ndx = cSPI.MELRADEXEnter("ImportAgentsForm.cmdBrowse_Click")
                ' Using disposes the dialog even if ShowDialog throws.
                Using fbd As New Forms.FolderBrowserDialog()
                    With fbd
                        .RootFolder = Environment.SpecialFolder.Desktop
                        .SelectedPath = txtImportFolder.Text
                        .Description = "Select a folder with your import files. "
                        .ShowNewFolderButton = True
                        If (.ShowDialog = Forms.DialogResult.OK) Then
                            txtImportFolder.Text = .SelectedPath()
                            txtImportFolder.Focus()
                        End If
                    End With
                End Using
            Catch ex As System.Exception
                g_WPFThemes.DebugNotify(ex, Me)
            Finally
                cSPI.MELRADEXExit(ndx)
            End Try
        End Sub

        ''' <summary>
        ''' Runs a whole import and returns True only when every present file imported and the
        ''' summary was shown; btnImport_Click closes the window on True. Each early Exit Function
        ''' leaves the result False and keeps the window open, so the user can correct the folder or
        ''' the files. There is no Catch, so exceptions travel to btnImport_Click, while the Finally
        ''' still restores the busy state and cursor.
        ''' </summary>
        Private Function ImportAgents() As Boolean

            ImportAgents = False
            Dim ndx As Integer
            Dim SuccessfulComputers As Boolean
            Try
                ndx = cSPI.MELRADEXEnter("ImportAgentsForm.ImportAgents")
                btnImport.Focus()
                ' The trimmed folder text goes through MELRADEX_BackslashAtEnd with a backslash
                ' argument. The file names below are appended to ImportFolder with no separator of
                ' their own, so this string is the prefix for every path built in this function.
                Dim ImportFolder As String = cSPI.MELRADEX_BackslashAtEnd(Trim(txtImportFolder.Text), "\")
                ' Anything shorter than three characters, such as a blank entry, is refused before
                ' the file system is touched. "C:\" is exactly three characters and passes this
                ' test.
                If Len(ImportFolder) < 3 Then
                    g_WPFThemes.DisplayAlert("Please specify your folder with your import files. ")
                    btnImport.Focus()
                    Exit Function
                End If
                ' Invalid path characters are tested before Directory.Exists so that a malformed
                ' path gets its own message instead of the does-not-exist message.
                If ImportFolder.IndexOfAny(IO.Path.GetInvalidPathChars()) >= 0 Then
                    g_WPFThemes.DisplayAlert("Your folder path contains invalid characters. ")
                    txtImportFolder.Focus()
                    Exit Function
                End If
                If Directory.Exists(ImportFolder) = False Then
                    g_WPFThemes.DisplayAlert("Your import folder does not exist. ")
                    txtImportFolder.Focus()
                    Exit Function
                End If
                ' The normalised folder is written back so the user sees the exact path that was
                ' used.
                txtImportFolder.Text = ImportFolder
                ' Each of the three files is optional, but the user must confirm that a missing
                ' one should be skipped. Declining any of these prompts ends the import before
                ' anything is changed. Confirming all three when none exist imports nothing.
                If File.Exists(ImportFolder & "AgentComputers.txt") = False Then
                    If g_WPFThemes.DisplayConfirm("AgentComputers.txt does not exist in your import folder. Do you want to continue without importing any computer configurations? ") = False Then
                        Exit Function
                    End If
                End If
                If File.Exists(ImportFolder & "AgentListening.txt") = False Then
                    If g_WPFThemes.DisplayConfirm("AgentListening.txt does not exist in your import folder. Do you want to continue without importing any listen configurations? ") = False Then
                        Exit Function
                    End If
                End If
                If File.Exists(ImportFolder & "AgentOutbound.txt") = False Then
                    If g_WPFThemes.DisplayConfirm("AgentOutbound.txt does not exist in your import folder. Do you want to continue without importing any outbound configurations? ") = False Then
                        Exit Function
                    End If
                End If

                ' The wait cursor and busy indicator are set only after all prompts, so they are
                ' not shown while a confirmation dialog waits for the user.
                Forms.Cursor.Current = Forms.Cursors.WaitCursor
                BusyMessage = SPI_Msg(4658)
                ProgressMessage = ""
                BusyIndicator.IsBusy = True

                ' ImportAgentComputers fills ComputersToVerify from its Verify column.
                ' VerifyComputers consumes the list only after the listening and outbound files
                ' are done. ImportMessages gathers one summary per importer, each preceded by a
                ' line break.
                Dim ComputersToVerify As New List(Of String)
                Dim ImportMessages As String = ""

                ' Computers are imported first because the listening and outbound importers skip
                ' rows whose computer names are not already in ServerSet. File.Exists is tested
                ' again here, so a file the user agreed to skip is simply passed over.
                If File.Exists(ImportFolder & "AgentComputers.txt") Then
                    ImportMessages = ImportMessages & vbCrLf & ImportAgentComputers(ImportFolder, ComputersToVerify, SuccessfulComputers)
                    ' A failed computer import has already shown its error alert from its own
                    ' Finally block, so this exit shows nothing more.
                    If SuccessfulComputers = False Then Exit Function
                End If

                ' Listening runs before outbound because each outbound row looks up a listen
                ' configuration on the destination computer by port and encryption. On failure,
                ' the summaries gathered so far are shown before leaving, since the computer
                ' import may already have saved changes.
                If File.Exists(ImportFolder & "AgentListening.txt") Then
                    ImportMessages = ImportMessages & vbCrLf & ImportAgentListening(ImportFolder, SuccessfulComputers)
                    If SuccessfulComputers = False Then
                        If Len(ImportMessages) > 0 Then
                            g_WPFThemes.DisplayAlert(ImportMessages)
                        End If
                        Exit Function
                    End If
                End If

                ' The outbound import is handled the same way as listening on failure: the
                ' collected summaries are shown, then the import stops without verification.
                If File.Exists(ImportFolder & "AgentOutbound.txt") Then
                    ImportMessages = ImportMessages & vbCrLf & ImportAgentOutbound(ImportFolder, SuccessfulComputers)
                    If SuccessfulComputers = False Then
                        If Len(ImportMessages) > 0 Then
                            g_WPFThemes.DisplayAlert(ImportMessages)
                        End If
                        Exit Function
                    End If
                End If

                ' Verification runs last so every tested computer already has its imported
                ' credentials and settings. VerifyComputers also saves the server set again before
                ' testing.
                ImportMessages = ImportMessages & vbCrLf & VerifyComputers(ComputersToVerify)

                ' The combined summary is shown even when individual rows had errors. Each
                ' importer reports success once its loop completes and shows its row errors in a
                ' separate alert.
                g_WPFThemes.DisplayAlert(ImportMessages)

                Return True
            Finally
                ' VerifyAgents runs on every exit path, including the early ones before anything
                ' was imported. After it, the busy indicator and cursor are restored even if an
                ' importer threw.
                VerifyAgents()
                BusyIndicator.IsBusy = False
                Forms.Cursor.Current = Forms.Cursors.Default
                cSPI.MELRADEXExit(ndx)
            End Try
        End Function

        ''' <summary>
        ''' Closes the window without importing. Changes already saved by an earlier unsuccessful
        ''' import attempt are not undone.
        ''' </summary>
        Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnCancel.Click
            Me.Close()
        End Sub

        ''' <summary>
        ''' Starts the import. The window closes only when ImportAgents returns True, so validation
        ''' failures and declined prompts leave it open. Exceptions that escape ImportAgents are
        ''' reported here through DebugNotify.
        ''' </summary>
        Private Sub btnImport_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnImport.Click
            Dim ndx As Integer
            Try
                ndx = cSPI.MELRADEXEnter("ImportAgentsForm.btnImport_Click")
                If ImportAgents() Then Me.Close()
            Catch ex As System.Exception
                g_WPFThemes.DebugNotify(ex, Me)
            Finally
                cSPI.MELRADEXExit(ndx)
            End Try
        End Sub

        ''' <summary>
        ''' Applies the icon and theme, then sets DataContext to the window itself. Bindings on
        ''' BusyMessage and ProgressMessage therefore resolve to this window's own properties and
        ''' follow its PropertyChanged events.
        ''' </summary>
        Private Sub ImportAgentsForm_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
            Dim ndx As Integer
            Try
                ndx = cSPI.MELRADEXEnter("ImportAgentsForm.ImportAgentsForm_Loaded")
                Icon = g_MainIcon
                g_WPFThemes.SetWindowToTheme(Me)
                Call g_WPFThemes.SetPanelToTheme(panelPage, , , , True)
                DataContext = Me
                WPFScreen.FitOntoScreen(Me)
            Catch ex As System.Exception
                g_WPFThemes.DebugNotify(ex)
            Finally
                cSPI.MELRADEXExit(ndx)
            End Try
        End Sub

        ''' <summary>
        ''' Connects to the file I/O service on one computer, reads its server information and
        ''' records the result on the server item. Returns True only when the connection succeeds
        ''' and GetServerInfo reports usable data; otherwise it leaves an explanation in
        ''' MessageText. MessageText is cleared first, so VerifyComputers can reuse one builder and
        ''' show only this computer's failure.
        ''' </summary>
        Private Function TestAgentConnection(ByVal ServerItem As MELRADEXServerItem, ByVal MessageText As System.Text.StringBuilder) As Boolean
            Dim ndx As Integer
            Dim returnedServInfo As ServerInfo = Nothing
            Dim AccessService As ComServiceItem = Nothing
            TestAgentConnection = False
            MessageText.Clear()
            Try
                ndx = cSPI.MELRADEXEnter("ImportAgentsForm.TestAgentConnection")
                With ServerItem
                    ' FindOrCreateServiceItem may return Nothing. A connection is attempted only
                    ' on a returned item, and a connect failure comes back through Exc rather than
                    ' being thrown.
                    AccessService = ServiceSet.FindOrCreateServiceItem(.ServerName, "", AgentConfig_Flags.FileIOService)
                    Dim Exc As MELRADEXException = Nothing
                    If (AccessService IsNot Nothing) Then
                        AccessService.FileIOConnectToService(Exc)
                    End If
                    ' Three failures end the test: an exception from the connect, no service item,
                    ' or an item that is still not connected. Only the exception case writes a
                    ' message, so the other two return False with MessageText left empty.
                    If Exc IsNot Nothing OrElse AccessService Is Nothing OrElse Not AccessService.FileIOConnected Then
                        If Exc IsNot Nothing Then
                            MessageText.AppendFormat("The SureSync Communications Service may not be running on '{0}', your credentials may be invalid, or communications may be blocked. ", .ServerName)
                            MessageText.Append(vbCrLf)
                        End If
                        Exit Function
                    End If
                    Dim GSIexc As MELRADEXException = Nothing
                    returnedServInfo = AccessService.GetServerInfo(ServerItem.ServerName, "", "", ServerItem.PrivilegesNeeded, GSIexc)
                    ' A non-zero ErrorCode is tolerated when the reply still carries a server type
                    ' and a major version above zero. The code is logged in both decimal and
                    ' hexadecimal and then cleared, so the success test below passes. Example:
                    ' ErrorCode 5 with SV_Type 1 and VersionMajor 2 is logged as "5 0x5" and
                    ' treated as success.
                    If returnedServInfo.ErrorCode <> 0 AndAlso returnedServInfo.SV_Type <> 0 AndAlso returnedServInfo.VersionMajor > 0 Then
                        If cSPI.cMELRADEXLog.LogIsActive Then
                            cSPI.cMELRADEXLog.InsertMsg(String.Format("Ignoring error={0} 0x{0:x} from GetServerInfo", returnedServInfo.ErrorCode), True)
                        End If
                        returnedServInfo.ErrorCode = 0
                    End If
                    ' Success needs no exception from GetServerInfo, a zero ErrorCode and a
                    ' non-zero SV_Type. The item then takes the returned server info and is marked
                    ' as not void.
                    If GSIexc Is Nothing AndAlso returnedServInfo.ErrorCode = 0 AndAlso returnedServInfo.SV_Type <> 0 Then
                        .SvrInfo = returnedServInfo
                        .ServerVoid = False
                        ' The SVF_SUREFS_SERVICE bit in the returned flags decides
                        ' SFE_AGENT_WAS_DISABLED on the item. If the bit is present the flag is
                        ' cleared, and if absent it is set; every other bit of .Flags is kept.
                        If (returnedServInfo.Flags And ServerFlags.SVF_SUREFS_SERVICE) <> 0 Then
                            .Flags = (.Flags And (Not ServersFlags.SFE_AGENT_WAS_DISABLED))
                        Else
                            .Flags = (.Flags Or ServersFlags.SFE_AGENT_WAS_DISABLED)
                        End If
                        ' The service DLL version is read from the same connected service item, so
                        ' it belongs to the computer just tested.
                        .ServiceVersion = AccessService.FileSvcDLLVersion()
                        TestAgentConnection = True
                    Else
                        ' When GetServerInfo returned a bad code without an exception, one is
                        ' built from the negated ErrorCode so that MELRADEX_ExceptionMessage can
                        ' produce text for it. For example, ErrorCode 5 becomes code -5.
                        If GSIexc Is Nothing Then
                            GSIexc = New MELRADEXException(cSPI, Nothing, -(returnedServInfo.ErrorCode), "", MELRADEXBase.EventSeverity.Err, MELRADEXBase.EventCategory.CategoryApplication Or MELRADEXBase.EventCategory.CategoryConfig)
                        End If
                        ' The failure text puts the computer name into the first message-table
                        ' entry, then adds the second entry, the exception text and a blank line,
                        ' which separates failures when the text is shown.
                        MessageText.Append(String.Format(SPI_Msg(4664), .ServerName) & SPI_Msg(4665))
                        MessageText.Append(vbCrLf)
                        MessageText.Append(MELRADEXException.MELRADEX_ExceptionMessage(GSIexc))
                        MessageText.Append(vbCrLf)
                        MessageText.Append(vbCrLf)
                    End If
                End With
            Catch ex As System.Exception
                ' Any exception still returns False, after SPI_AssertErrAttach records it.
                ' MessageText gets the same layout as a GetServerInfo failure.
                SPI_AssertErrAttach(ex)
                MessageText.Append(String.Format(SPI_Msg(4664), ServerItem.ServerName) & SPI_Msg(4665))
                MessageText.Append(vbCrLf)
                MessageText.Append(MELRADEXException.MELRADEX_ExceptionMessage(ex))
                MessageText.Append(vbCrLf)
                MessageText.Append(vbCrLf)
            Finally
                cSPI.MELRADEXExit(ndx)
            End Try
        End Function

        ''' <summary>
        ''' Opens help topic "125". This handler has no Handles clause, so it runs only where it is
        ''' attached as a command handler.
        ''' </summary>
        Private Sub CmdHelp_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
            cSyncCommon.DisplayHelpTopic("125")
        End Sub

        ''' <summary>
        ''' Hands each size change to WPFScreen.FitOntoScreen, the same helper that Loaded calls
        ''' once without event args.
        ''' </summary>
        Private Sub ImportAgentsForm_SizeChanged(ByVal sender As Object, ByVal e As SizeChangedEventArgs) Handles Me.SizeChanged
            GalbeTec.WPFScreen.FitOntoScreen(Me, e)
        End Sub

        ''' <summary>
        ''' Reads AgentComputers.txt. The first non-blank line names the columns, and each later
        ''' line updates an existing server or creates one. Returns a summary of added and updated
        ''' counts and sets ImportSuccess only when the whole file was processed. Row errors collect
        ''' in errorMsgs and are shown by the Finally block in either case. Names marked for
        ''' verification are appended to ComputersToVerify.
        ''' </summary>
        Private Function ImportAgentComputers(ByVal ImportFolder As String, ByVal ComputersToVerify As List(Of String), ByRef ImportSuccess As Boolean) As String

            Dim errorMsgs As New System.Text.StringBuilder(256)
            ' rowNumber tracks the physical line in the file, skipped blank lines included, so
            ' error messages point at the line a user would find in an editor.
            Dim rowNumber As Integer = 1
            Dim LineIn As String
            Dim HeaderNames() As String
            Dim ndx As Integer
            Dim LocalSelectedServer As MELRADEXServerItem
            Dim FoundSuccess As Boolean
            ' Each column index stays -1 until its header is found. The computer name, login and
            ' password columns are required; all others are optional and ignored when absent.
            Dim ComputerNameColumn As Integer = -1
            Dim LoginColumn As Integer = -1
            Dim PasswordColumn As Integer = -1
            Dim DiscoverColumn As Integer = -1
            Dim SchedulerColumn As Integer = -1
            Dim MaxDataRateColumn As Integer = -1
            Dim MaxDynLoadColumn As Integer = -1
            Dim MaxCopiesColumn As Integer = -1
            Dim MaxDiskBusyColumn As Integer = -1
            Dim CompressColumn As Integer = -1
            Dim ValidateIPAddressesColumn As Integer = -1
            Dim TraceIOColumn As Integer = -1
            Dim TraceIOJobsColumn As Integer = -1
            Dim TraceIOWrapColumn As Integer = -1
            Dim TraceJrnlColumn As Integer = -1
            Dim TraceJrnlJobsColumn As Integer = -1
            Dim TraceJrnlWrapColumn As Integer = -1
            Dim TraceLockDriverColumn As Integer = -1
            Dim TraceStatusColumn As Integer = -1
            Dim TraceStatusWrapColumn As Integer = -1
            Dim TraceFolderColumn As Integer = -1
            Dim VerifyColumn As Integer = -1
            ' UpdateSuccessCnt counts servers created from this file and UpdateErrorCnt counts
            ' rows applied to servers that already existed. The summary reports them as added and
            ' updated.
            Dim UpdateSuccessCnt As Integer = 0
            Dim UpdateErrorCnt As Integer = 0

            ImportAgentComputers = ""
            ImportSuccess = False

            Dim ndxRtn As Integer
            Try
                ndxRtn = cSPI.MELRADEXEnter("ImportAgentsForm.ImportAgentComputers")

                ' Using closes the file on every exit, including the Exit Try jumps below. Those
                ' jumps skip the final save and the success lines and go straight to Finally.
                Using ImportFile As New StreamReader(ImportFolder & "AgentComputers.txt")

                    ' An empty file is treated as an error rather than a skip, so ImportSuccess
                    ' stays False and ImportAgents stops.
                    If ImportFile.EndOfStream Then
                        errorMsgs.Append("The AgentComputers.txt file is empty. ")
                        Exit Try
                    End If
                    LineIn = ImportFile.ReadLine()
                    rowNumber = 1
                    ' Leading lines that are empty or hold only tabs and spaces are skipped before
                    ' the header is read. Example: two blank lines followed by the header leave
                    ' rowNumber at 3, so the first data row is reported as row 4.
                    While Len(LineIn.Replace(vbTab, "").Trim()) = 0
                        ' Ignore rows that contain only a tab
                        If ImportFile.EndOfStream Then
                            errorMsgs.Append("The AgentComputers.txt file is empty. ")
                            Exit Try
                        End If
                        LineIn = ImportFile.ReadLine()
                        rowNumber += 1
                    End While
                    ' The header's field count is kept so that shorter data rows can be padded to
                    ' it. A data row with more fields is left unchanged.
                    HeaderNames = LineIn.Split(vbTab)
                    Dim HeaderNamesCount = HeaderNames.Length
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("Header: " & String.Join(", ", HeaderNames), True)
                    End If
                    For ndx = 0 To HeaderNames.Length - 1
                        ' Header matching ignores case and surrounding spaces and removes
                        ' enclosing double or single quotes. As a result, "Computer Name",
                        ' 'computer name' and COMPUTERNAME all select the same column. If a name
                        ' appears twice, the later column wins.
                        Dim headerTxt As String = HeaderNames(ndx).Trim().ToLower()
                        If headerTxt.StartsWith(ControlChars.Quote) AndAlso headerTxt.EndsWith(ControlChars.Quote) Then headerTxt = headerTxt.Trim(ControlChars.Quote)
                        If headerTxt.StartsWith("'") AndAlso headerTxt.EndsWith("'") Then headerTxt = headerTxt.Trim("'"c)
                        Select Case headerTxt
                            Case "" ' Ignore
                            Case "computername", "computer name", "computer", "server"
                                ComputerNameColumn = ndx
                            Case "loginname", "login name", "login", "logonname", "logon name", "logon"
                                LoginColumn = ndx
                            Case "password"
                                PasswordColumn = ndx
                            Case "discover"
                                DiscoverColumn = ndx
                            Case "scheduler"
                                SchedulerColumn = ndx
                            Case "maxdatarate", "max data rate"
                                MaxDataRateColumn = ndx
                            Case "maxdynload", "max dyn load", "maxdynrate", "max dyn rate"
                                MaxDynLoadColumn = ndx
                            Case "maxcopies", "max copies"
                                MaxCopiesColumn = ndx
                            Case "maxdiskbusy", "max disk busy"
                                MaxDiskBusyColumn = ndx
                            Case "compress"
                                CompressColumn = ndx
                            Case "validateip", "validate ip", "validate ip addresses"
                                ValidateIPAddressesColumn = ndx
                            Case "traceio"
                                TraceIOColumn = ndx
                            Case "traceiojobs"
                                TraceIOJobsColumn = ndx
                            Case "traceiowrap"
                                TraceIOWrapColumn = ndx
                            Case "tracejrnl"
                                TraceJrnlColumn = ndx
                            Case "tracejrnljobs"
                                TraceJrnlJobsColumn = ndx
                            Case "tracejrnlwrap"
                                TraceJrnlWrapColumn = ndx
                            Case "tracedriver", "tracelockdriver"
                                TraceLockDriverColumn = ndx
                            Case "tracestatus"
                                TraceStatusColumn = ndx
                            Case "tracestatuswrap"
                                TraceStatusWrapColumn = ndx
                            Case "tracefolder", "trace folder"
                                TraceFolderColumn = ndx
                            Case "verify"
                                VerifyColumn = ndx
                            ' Agent version headers are accepted and ignored rather than reported
                            ' as unknown columns.
                            Case "agentversion", "agent version" ' Ignore
                            ' Any unrecognised header adds an error line. Because the check below
                            ' exits on any error text, one unknown header stops the whole file
                            ' before a single data row is read.
                            Case Else
                                errorMsgs.AppendLine(String.Format(SPI_Msg(4231), HeaderNames(ndx)))
                        End Select
                    Next

                    If ComputerNameColumn = -1 Then
                        errorMsgs.AppendLine("The AgentComputer.txt import file does not define a 'Computer Name' column. ")
                    End If
                    If LoginColumn = -1 Then
                        errorMsgs.AppendLine("The AgentComputer.txt import file does not define a 'Login Name' column. ")
                    End If
                    If PasswordColumn = -1 Then
                        errorMsgs.AppendLine("The AgentComputer.txt import file does not define a 'Password' column. ")
                    End If
                    ' Any header problem, unknown or missing, ends the import here with no server
                    ' changed.
                    If errorMsgs.Length > 0 Then Exit Try

                    ' Each pass reads one line. The error check comes first, so once more than
                    ' 1000 characters of row errors have gathered, the loop stops, the final
                    ' UpdateDatabase is skipped and ImportSuccess stays False.
                    Do While ImportFile.EndOfStream = False
                        If errorMsgs.Length > 1000 Then
                            errorMsgs.AppendLine("Too many errors have occurred. ")
                            Exit Try
                        End If
                        LineIn = ImportFile.ReadLine()
                        rowNumber += 1
                        ' Whitespace-only lines, tab-only ones included, are skipped but still
                        ' counted in rowNumber.
                        If Len(LineIn.Trim()) = 0 Then Continue Do
                        HeaderNames = LineIn.Split(vbTab)
                        ' Short rows are padded to the header's width so that every column index
                        ' found above can be read. The new slots are Nothing and become empty
                        ' strings below. Example: with a five-column header, the row
                        ' "srv<tab>user" yields five fields, the last three empty.
                        If HeaderNames.Length < HeaderNamesCount Then
                            ReDim Preserve HeaderNames(0 To HeaderNamesCount - 1)
                        End If
                        ' Each field is trimmed and loses enclosing quotes the same way the
                        ' headers do, but keeps its case.
                        For ndx = 0 To UBound(HeaderNames)
                            If HeaderNames(ndx) Is Nothing Then
                                HeaderNames(ndx) = ""
                            Else
                                HeaderNames(ndx) = HeaderNames(ndx).Trim()
                                If HeaderNames(ndx).StartsWith(ControlChars.Quote) AndAlso HeaderNames(ndx).EndsWith(ControlChars.Quote) Then
                                    HeaderNames(ndx) = HeaderNames(ndx).Trim(ControlChars.Quote)
                                End If
                                If HeaderNames(ndx).StartsWith("'") AndAlso HeaderNames(ndx).EndsWith("'") Then
                                    HeaderNames(ndx) = HeaderNames(ndx).Trim("'"c)
                                End If
                            End If
                        Next
                        If cSPI.cMELRADEXLog.LogIsActive Then
                            ' The log copy masks a non-empty password with asterisks, while the
                            ' real array stays intact for the import.
                            Dim LogParts() As String = CType(HeaderNames.Clone(), String())
                            If Len(LogParts(PasswordColumn)) > 0 Then LogParts(PasswordColumn) = "********"
                            cSPI.cMELRADEXLog.InsertMsg(String.Format("Row={0:n0}: ", rowNumber) & String.Join(", ", LogParts), True)
                        End If
                        ' A row whose computer, login and password cells are all empty is skipped
                        ' silently, even if other columns hold values.
                        If Len(HeaderNames(ComputerNameColumn)) = 0 AndAlso Len(HeaderNames(LoginColumn)) = 0 AndAlso Len(HeaderNames(PasswordColumn)) = 0 Then
                            Continue Do
                        End If
                        ' A row without a computer name is reported and skipped, so none of its
                        ' other columns are applied.
                        If ComputerNameColumn < 0 OrElse Len(HeaderNames(ComputerNameColumn)) = 0 Then
                            errorMsgs.AppendLine(String.Format(SPI_Msg(4236), rowNumber, "Computer Name") & SPI_Msg(4238) & vbCrLf)
                            Continue Do
                        End If
                        ProgressMessage = String.Format(SPI_Msg(4241), rowNumber, HeaderNames(ComputerNameColumn))
                        Dim LocalComputerRow As Server = Nothing
                        ' An unknown computer name creates a new server row and item, saved to the
                        ' database at once, before any of the row's values are applied. That row
                        ' then counts as added.
                        LocalSelectedServer = ServerSet.FindServerByName(HeaderNames(ComputerNameColumn))
                        FoundSuccess = False
                        If LocalSelectedServer Is Nothing Then
                            FoundSuccess = True
                            LocalComputerRow = ServerSet.CreateNewServersRow(HeaderNames(ComputerNameColumn), 0)
                            LocalSelectedServer = ServerSet.CreateServerItem(LocalComputerRow, False)
                            ServerSet.UpdateDatabase()
                        End If
                        With LocalSelectedServer
                            ' Update registrations
                            If LoginColumn >= 0 AndAlso Len(HeaderNames(LoginColumn)) > 0 Then
                                .ProductUse = .ProductUse Or ProductFlags.ProductAgent
                                .AgentReg1 = SPICrypto.Symmetric.TranslateTo(HeaderNames(LoginColumn), 1)
                                .AgentRunning = True
                            End If
                            ' The password is stored separately through TranslateTo with argument
                            ' 2. An empty cell keeps the existing value.
                            If PasswordColumn >= 0 AndAlso Len(HeaderNames(PasswordColumn)) > 0 Then
                                .AgentReg2 = SPICrypto.Symmetric.TranslateTo(HeaderNames(PasswordColumn), 2)
                            End If
                            ' Update configuration
                            If DiscoverColumn >= 0 AndAlso Len(HeaderNames(DiscoverColumn)) > 0 Then
                                Select Case HeaderNames(DiscoverColumn).ToLower()
                                    Case "y", "yes", "t", "true"
                                        .DiscoverOtherServices = True
                                    Case "n", "no", "f", "false"
                                        .DiscoverOtherServices = False
                                    Case Else
                                        errorMsgs.Append(String.Format(SPI_Msg(4242), rowNumber, "Discover", HeaderNames(DiscoverColumn)) & SPI_Msg(4244) & vbCrLf)
                                End Select
                            End If
                            If SchedulerColumn >= 0 AndAlso Len(HeaderNames(SchedulerColumn)) > 0 Then
                                Select Case HeaderNames(SchedulerColumn).ToLower()
                                    Case "y", "yes", "t", "true"
                                        .HasScheduler = True
                                    Case "n", "no", "f", "false"
                                        .HasScheduler = False
                                    Case Else
                                        errorMsgs.Append(String.Format(SPI_Msg(4242), rowNumber, "Scheduler", HeaderNames(SchedulerColumn)) & SPI_Msg(4244) & vbCrLf)
                                End Select
                            End If
                            If MaxDataRateColumn >= 0 AndAlso Len(HeaderNames(MaxDataRateColumn)) > 0 Then
                                Dim tempDbl As Double
                                ' Double.TryParse here uses the current culture's number format. A
                                ' negative or unparsable value is reported and leaves
                                ' SystemLimitMbps unchanged.
                                If Double.TryParse(HeaderNames(MaxDataRateColumn), tempDbl) = False OrElse tempDbl < 0 Then
                                    errorMsgs.Append(String.Format(SPI_Msg(4242), rowNumber, "MaxDataRate", HeaderNames(MaxDataRateColumn)) & SPI_Msg(4244) & vbCrLf)
                                Else
                                    .SystemLimitMbps = tempDbl
                                End If
                            End If
                            If MaxDynLoadColumn >= 0 AndAlso Len(HeaderNames(MaxDynLoadColumn)) > 0 Then
                                Dim tempDbl As Double
                                If Double.TryParse(HeaderNames(MaxDynLoadColumn), tempDbl) = False OrElse tempDbl < 0 Then
                                    errorMsgs.Append(String.Format(SPI_Msg(4242), rowNumber, "MaxDynLoad", HeaderNames(MaxDynLoadColumn)) & SPI_Msg(4244) & vbCrLf)
                                Else
                                    ' Values above 100 are capped rather than rejected: 150 stores
                                    ' 100, while 40 stores 40.
                                    If tempDbl > 100.0 Then
                                        .SystemLimitPercent = 100.0
                                    Else
                                        .SystemLimitPercent = tempDbl
                                    End If
                                End If
                            End If
                            If MaxCopiesColumn >= 0 AndAlso Len(HeaderNames(MaxCopiesColumn)) > 0 Then
                                Dim tempInt16 As Int16
                                ' Parsing as Int16 limits the value to 0 through 32767. Larger
                                ' numbers fail TryParse and are reported the same way as text.
                                If Int16.TryParse(HeaderNames(MaxCopiesColumn), tempInt16) = False OrElse tempInt16 < 0 Then
                                    errorMsgs.Append(String.Format(SPI_Msg(4242), rowNumber, "MaxCopies", HeaderNames(MaxCopiesColumn)) & SPI_Msg(4244) & vbCrLf)
                                Else
                                    .MaxFileCopies = tempInt16
                                End If
                            End If
                            If MaxDiskBusyColumn >= 0 AndAlso Len(HeaderNames(MaxDiskBusyColumn)) > 0 Then
                                Dim tempFlt As Single
                                If Single.TryParse(HeaderNames(MaxDiskBusyColumn), tempFlt) = False OrElse tempFlt < 0 Then
                                    errorMsgs.Append(String.Format(SPI_Msg(4242), rowNumber, "MaxDiskBusy", HeaderNames(MaxDiskBusyColumn)) & SPI_Msg(4244) & vbCrLf)
                                Else
                                    ' The disk-busy value is stored as a fraction from 0 to 1.
                                    ' Values up to 1 are taken as fractions, values above 1 up to
                                    ' 100 as percentages, and anything above 100 as 1. Example:
                                    ' 0.75 stays 0.75, 60 becomes 0.6 and 250 becomes 1. A value
                                    ' of exactly 1 stays 1, not 0.01.
                                    If tempFlt > 100.0F Then
                                        .MaxDiskBusy = 1.0F
                                    ElseIf tempFlt <= 1.0 Then
                                        .MaxDiskBusy = tempFlt
                                    Else
                                        .MaxDiskBusy = tempFlt / 100.0F
                                    End If
                                End If
                            End If
                            ' Compression is one bit in .Flags: yes ORs in
                            ' SFE_READ_COMPRESSED_DATA and no masks it out, leaving every other
                            ' bit as it was.
                            If CompressColumn >= 0 AndAlso Len(HeaderNames(CompressColumn)) > 0 Then
                                Select Case HeaderNames(CompressColumn).ToLower()
                                    Case "y", "yes", "t", "true"
                                        .Flags = .Flags Or ServersFlags.SFE_READ_COMPRESSED_DATA
                                    Case "n", "no", "f", "false"
                                        .Flags = .Flags And (Not ServersFlags.SFE_READ_COMPRESSED_DATA)
                                    Case Else
                                        errorMsgs.Append(String.Format(SPI_Msg(4242), rowNumber, "Compress", HeaderNames(CompressColumn)) & SPI_Msg(4244) & vbCrLf)
                                End Select
                            End If
                            If ValidateIPAddressesColumn >= 0 AndAlso Len(HeaderNames(ValidateIPAddressesColumn)) > 0 Then
                                ' A single "*" clears SendIPAddresses to an empty string. Any
                                ' other text is stored as written, with no check of its format.
                                If HeaderNames(ValidateIPAddressesColumn) = "*" Then
                                    .SendIPAddresses = ""
                                Else
                                    .SendIPAddresses = HeaderNames(ValidateIPAddressesColumn)
                                End If
                            End If
                            ' The trace columns below follow the same yes/no rule, each one
                            ' setting its own trace property on the server item.
                            If TraceIOColumn >= 0 AndAlso Len(HeaderNames(TraceIOColumn)) > 0 Then
                                Select Case HeaderNames(TraceIOColumn).ToLower()
                                    Case "y", "yes", "t", "true"
                                        .TraceIOService = True
                                    Case "n", "no", "f", "false"
                                        .TraceIOService = False
                                    Case Else
                                        errorMsgs.Append(String.Format(SPI_Msg(4242), rowNumber, "TraceIO", HeaderNames(TraceIOColumn)) & SPI_Msg(4244) & vbCrLf)
                                End Select
                            End If
                            If TraceIOJobsColumn >= 0 AndAlso Len(HeaderNames(TraceIOJobsColumn)) > 0 Then
                                Select Case HeaderNames(TraceIOJobsColumn).ToLower()
                                    Case "y", "yes", "t", "true"
                                        .TraceIOForAllRuleSets = True
                                    Case "n", "no", "f", "false"
                                        .TraceIOForAllRuleSets = False
                                    Case Else
                                        errorMsgs.Append(String.Format(SPI_Msg(4242), rowNumber, "TraceIOJobs", HeaderNames(TraceIOJobsColumn)) & SPI_Msg(4244) & vbCrLf)
                                End Select
                            End If
                            If TraceIOWrapColumn >= 0 AndAlso Len(HeaderNames(TraceIOWrapColumn)) > 0 Then
                                Select Case HeaderNames(TraceIOWrapColumn).ToLower()
                                    Case "y", "yes", "t", "true"
                                        .TraceIOServiceWrap = True
                                    Case "n", "no", "f", "false"
                                        .TraceIOServiceWrap = False
                                    Case Else
                                        errorMsgs.Append(String.Format(SPI_Msg(4242), rowNumber, "TraceIOWrap", HeaderNames(TraceIOWrapColumn)) & SPI_Msg(4244) & vbCrLf)
                                End Select
                            End If
                            If TraceJrnlColumn >= 0 AndAlso Len(HeaderNames(TraceJrnlColumn)) > 0 Then
                                Select Case HeaderNames(TraceJrnlColumn).ToLower()
                                    Case "y", "yes", "t", "true"
                                        .TraceJrnlService = True
                                    Case "n", "no", "f", "false"
                                        .TraceJrnlService = False
                                    Case Else
                                        errorMsgs.Append(String.Format(SPI_Msg(4242), rowNumber, "TraceJrnl", HeaderNames(TraceJrnlColumn)) & SPI_Msg(4244) & vbCrLf)
                                End Select
                            End If
                            If TraceJrnlJobsColumn >= 0 AndAlso Len(HeaderNames(TraceJrnlJobsColumn)) > 0 Then
                                Select Case HeaderNames(TraceJrnlJobsColumn).ToLower()
                                    Case "y", "yes", "t", "true"
                                        .TraceJournalForAllRuleSets = True
                                    Case "n", "no", "f", "false"
                                        .TraceJournalForAllRuleSets = False
                                    Case Else
                                        errorMsgs.Append(String.Format(SPI_Msg(4242), rowNumber, "TraceJrnlJobs", HeaderNames(TraceJrnlJobsColumn)) & SPI_Msg(4244) & vbCrLf)
                                End Select
                            End If
                            If TraceJrnlWrapColumn >= 0 AndAlso Len(HeaderNames(TraceJrnlWrapColumn)) > 0 Then
                                Select Case HeaderNames(TraceJrnlWrapColumn).ToLower()
                                    Case "y", "yes", "t", "true"
                                        .TraceJrnlServiceWrap = True
                                    Case "n", "no", "f", "false"
                                        .TraceJrnlServiceWrap = False
                                    Case Else
                                        errorMsgs.Append(String.Format(SPI_Msg(4242), rowNumber, "TraceJrnlWrap", HeaderNames(TraceJrnlWrapColumn)) & SPI_Msg(4244) & vbCrLf)
                                End Select
                            End If
                            If TraceLockDriverColumn >= 0 AndAlso Len(HeaderNames(TraceLockDriverColumn)) > 0 Then
                                Select Case HeaderNames(TraceLockDriverColumn).ToLower()
                                    Case "y", "yes", "t", "true"
                                        .TraceDriver = True
                                    Case "n", "no", "f", "false"
                                        .TraceDriver = False
                                    Case Else
                                        errorMsgs.Append(String.Format(SPI_Msg(4242), rowNumber, "TraceLockDriver", HeaderNames(TraceLockDriverColumn)) & SPI_Msg(4244) & vbCrLf)
                                End Select
                            End If
                            If TraceStatusColumn >= 0 AndAlso Len(HeaderNames(TraceStatusColumn)) > 0 Then
                                Select Case HeaderNames(TraceStatusColumn).ToLower()
                                    Case "y", "yes", "t", "true"
                                        .TraceStatusService = True
                                    Case "n", "no", "f", "false"
                                        .TraceStatusService = False
                                    Case Else
                                        errorMsgs.Append(String.Format(SPI_Msg(4242), rowNumber, "TraceStatus", HeaderNames(TraceStatusColumn)) & SPI_Msg(4244) & vbCrLf)
                                End Select
                            End If
                            If TraceStatusWrapColumn >= 0 AndAlso Len(HeaderNames(TraceStatusWrapColumn)) > 0 Then
                                Select Case HeaderNames(TraceStatusWrapColumn).ToLower()
                                    Case "y", "yes", "t", "true"
                                        .TraceStatusServiceWrap = True
                                    Case "n", "no", "f", "false"
                                        .TraceStatusServiceWrap = False
                                    Case Else
                                        errorMsgs.Append(String.Format(SPI_Msg(4242), rowNumber, "TraceStatusWrap", HeaderNames(TraceStatusWrapColumn)) & SPI_Msg(4244) & vbCrLf)
                                End Select
                            End If
                            If TraceFolderColumn >= 0 AndAlso Len(HeaderNames(TraceFolderColumn)) > 0 Then
                                ' A trace folder must be longer than three characters and contain
                                ' no invalid path characters, so "C:\" is refused while "C:\Tr" is
                                ' accepted. Whether the folder exists is not checked.
                                If Len(HeaderNames(TraceFolderColumn)) > 3 AndAlso HeaderNames(TraceFolderColumn).IndexOfAny(IO.Path.GetInvalidPathChars()) < 0 Then
                                    .AgentTracePath = HeaderNames(TraceFolderColumn)
                                Else
                                    errorMsgs.Append(String.Format(SPI_Msg(4242), rowNumber, "TraceFolder", HeaderNames(TraceFolderColumn)) & SPI_Msg(4244) & vbCrLf)
                                End If
                            End If
                            ' Verify changes nothing on the server; a yes adds its stored
                            ' ServerName to ComputersToVerify. A computer listed twice with yes is
                            ' added twice, and so tested twice.
                            If VerifyColumn >= 0 AndAlso Len(HeaderNames(VerifyColumn)) > 0 Then
                                Select Case HeaderNames(VerifyColumn).ToLower()
                                    Case "y", "yes", "t", "true"
                                        ComputersToVerify.Add(.ServerName)
                                    Case "n", "no", "f", "false"
                                        ' Nothing
                                    Case Else
                                        errorMsgs.Append(String.Format(SPI_Msg(4242), rowNumber, "Verify", HeaderNames(VerifyColumn)) & SPI_Msg(4244) & vbCrLf)
                                End Select
                            End If
                        End With ' LocalSelectedServer
                        ' FoundSuccess is True only for a server created by this row, so rows for
                        ' existing servers go to the second counter.
                        If FoundSuccess Then
                            UpdateSuccessCnt += 1
                        Else
                            UpdateErrorCnt += 1
                        End If
                    Loop
                End Using

                ' One save after the loop writes all changes to existing servers. New servers were
                ' already saved when they were created.
                ServerSet.UpdateDatabase()
                ImportAgentComputers = String.Format("{0:n0} computers added and {1:n0} computer configurations were updated.", UpdateSuccessCnt, UpdateErrorCnt)
                ImportSuccess = True
                Exit Try
            Catch ex As System.Exception
                ' On an exception, the message names the row being read, ServerSet is reloaded
                ' through InitializeFromDatabase, and ImportSuccess stays False.
                errorMsgs.Append(String.Format(SPI_Msg(4252), rowNumber) & MELRADEXException.MELRADEX_ExceptionMessage(ex) & vbCrLf & SPI_Msg(4253))
                ' Restore the database
                ServerSet.InitializeFromDatabase()
            Finally
                ' The error alert appears whenever any error text exists, including after a
                ' successful run with row-level errors. It is shown before the summary that
                ' ImportAgents displays at the end.
                If errorMsgs.Length > 0 Then
                    errorMsgs.Insert(0, "The following errors occurred in AgentComputers.txt: " & vbCrLf)
                    errorMsgs.Append(vbCrLf)
                    errorMsgs.Append(SPI_Msg(4235))
                    g_WPFThemes.DisplayAlert(errorMsgs.ToString(), Me)
                End If
                cSPI.MELRADEXExit(ndxRtn)
            End Try
        End Function

        ''' <summary>
        ''' Reads AgentListening.txt and rebuilds the listen configurations of each computer it
        ''' names. Every row needs an existing computer, a port and an encryption type. Returns a
        ''' count of configurations added and removed, and sets ImportSuccess only when the whole
        ''' file was processed.
        ''' </summary>
        Private Function ImportAgentListening(ByVal ImportFolder As String, ByRef ImportSuccess As Boolean) As String

            Dim errorMsgs As New System.Text.StringBuilder(256)
            Dim rowNumber As Integer = 1
            Dim LineIn As String
            Dim HeaderNames() As String
            Dim ndx As Integer
            Dim LocalSelectedServer As MELRADEXServerItem = Nothing
            Dim ComputerNameColumn As Integer = -1
            Dim PortColumn As Integer = -1
            Dim EncryptionColumn As Integer = -1
            Dim ForConfigColumn As Integer = -1
            Dim NotDefaultColumn As Integer = -1
            Dim AnnounceColumn As Integer = -1
            Dim AccessNameColumn As Integer = -1
            Dim UpdateSuccessCnt As Integer = 0
            Dim UpdateErrorCnt As Integer = 0

            ImportAgentListening = ""
            ImportSuccess = False

            Dim ndxRtn As Integer
            Try
                ndxRtn = cSPI.MELRADEXEnter("ImportAgentsForm.ImportAgentListening")

                Using ImportFile As New StreamReader(ImportFolder & "AgentListening.txt")

                    If ImportFile.EndOfStream Then
                        errorMsgs.Append("The AgentListening.txt file is empty. ")
                        Exit Try
                    End If
                    LineIn = ImportFile.ReadLine()
                    rowNumber = 1
                    While Len(LineIn.Replace(vbTab, "").Trim()) = 0
                        ' Ignore rows that contain only a tab
                        If ImportFile.EndOfStream Then
                            errorMsgs.Append("The AgentListening.txt file is empty. ")
                            Exit Try
                        End If
                        LineIn = ImportFile.ReadLine()
                        rowNumber += 1
                    End While
                    HeaderNames = LineIn.Split(vbTab)
                    Dim HeaderNamesCount = HeaderNames.Length
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("Header: " & String.Join(", ", HeaderNames), True)
                    End If
                    For ndx = 0 To HeaderNames.Length - 1
                        Dim headerTxt As String = HeaderNames(ndx).Trim().ToLower()
                        If headerTxt.StartsWith(ControlChars.Quote) AndAlso headerTxt.EndsWith(ControlChars.Quote) Then headerTxt = headerTxt.Trim(ControlChars.Quote)
                        If headerTxt.StartsWith("'") AndAlso headerTxt.EndsWith("'") Then headerTxt = headerTxt.Trim("'"c)
                        Select Case headerTxt
                            Case "" ' Ignore
                            Case "computername", "computer name", "computer", "server"
                                ComputerNameColumn = ndx
                            ' Only the computer, port and encryption headers are required here.
                            ' For-config, not-default, announce and access name are optional.
                            Case "port", "listen port", "listenport"
                                PortColumn = ndx
                            Case "encryption", "encrypt"
                                EncryptionColumn = ndx
                            Case "forconfig", "for config"
                                ForConfigColumn = ndx
                            Case "notdefault", "not default"
                                NotDefaultColumn = ndx
                            Case "announce"
                                AnnounceColumn = ndx
                            Case "default access name", "access name", "accessname"
                                AccessNameColumn = ndx
                            Case Else
                                errorMsgs.AppendLine(String.Format(SPI_Msg(4231), HeaderNames(ndx)))
                        End Select
                    Next

                    If ComputerNameColumn = -1 Then
                        errorMsgs.AppendLine("The AgentListening.txt import file does not define a 'Computer Name' column. ")
                    End If
                    If PortColumn = -1 Then
                        errorMsgs.AppendLine("The AgentListening.txt import file does not define a 'Listen Port' column. ")
                    End If
                    If EncryptionColumn = -1 Then
                        errorMsgs.AppendLine("The AgentListening.txt import file does not define a 'Encryption' column. ")
                    End If
                    ' As in the computer import, any unknown or missing header stops the file
                    ' before a row is read.
                    If errorMsgs.Length > 0 Then Exit Try

                    Do While ImportFile.EndOfStream = False
                        If errorMsgs.Length > 1000 Then
                            errorMsgs.AppendLine("Too many errors have occurred. ")
                            Exit Try
                        End If
                        LineIn = ImportFile.ReadLine()
                        rowNumber += 1
                        If Len(LineIn.Trim()) = 0 Then Continue Do
                        HeaderNames = LineIn.Split(vbTab)
                        If HeaderNames.Length < HeaderNamesCount Then
                            ReDim Preserve HeaderNames(0 To HeaderNamesCount - 1)
                        End If
                        For ndx = 0 To UBound(HeaderNames)
                            If HeaderNames(ndx) Is Nothing Then
                                HeaderNames(ndx) = ""
                            Else
                                HeaderNames(ndx) = HeaderNames(ndx).Trim()
                                If HeaderNames(ndx).StartsWith(ControlChars.Quote) AndAlso HeaderNames(ndx).EndsWith(ControlChars.Quote) Then
                                    HeaderNames(ndx) = HeaderNames(ndx).Trim(ControlChars.Quote)
                                End If
                                If HeaderNames(ndx).StartsWith("'") AndAlso HeaderNames(ndx).EndsWith("'") Then
                                    HeaderNames(ndx) = HeaderNames(ndx).Trim("'"c)
                                End If
                            End If
                        Next
                        If cSPI.cMELRADEXLog.LogIsActive Then
                            cSPI.cMELRADEXLog.InsertMsg(String.Format("Row={0:n0}: ", rowNumber) & String.Join(", ", HeaderNames), True)
                        End If
                        ' A row empty in all three required columns is skipped silently. A row
                        ' missing only some of them is reported below and skipped, the first
                        ' missing column being named.
                        If Len(HeaderNames(ComputerNameColumn)) = 0 AndAlso Len(HeaderNames(PortColumn)) = 0 AndAlso Len(HeaderNames(EncryptionColumn)) = 0 Then
                            Continue Do
                        End If
                        If Len(HeaderNames(ComputerNameColumn)) = 0 Then
                            errorMsgs.AppendLine(String.Format(SPI_Msg(4236), rowNumber, SPI_Msg(4237)) & SPI_Msg(4238) & vbCrLf)
                            Continue Do
                        End If
                        If Len(HeaderNames(PortColumn)) = 0 Then
                            errorMsgs.AppendLine(String.Format(SPI_Msg(4236), rowNumber, "Listen Port") & SPI_Msg(4238) & vbCrLf)
                            Continue Do
                        End If
                        If Len(HeaderNames(EncryptionColumn)) = 0 Then
                            errorMsgs.AppendLine(String.Format(SPI_Msg(4236), rowNumber, "Encryption") & SPI_Msg(4238) & vbCrLf)
                            Continue Do
                        End If

                        ProgressMessage = String.Format(SPI_Msg(4241), rowNumber, HeaderNames(ComputerNameColumn))
                        ' Unlike the computer import, this one never creates an unknown computer;
                        ' such a row is reported and skipped.
                        Dim LocalComputerRow As MELRADEXServerItem = ServerSet.FindServerByName(HeaderNames(ComputerNameColumn))
                        If LocalComputerRow Is Nothing Then
                            errorMsgs.Append(String.Format("Row number {0:n0} specified the Computer Name '{1}' that does not exist. ", rowNumber, HeaderNames(ComputerNameColumn)) & "This row has been ignored. " & vbCrLf)
                            Continue Do
                        End If

                        With LocalComputerRow
                            Dim ListenPortNum As Integer
                            ' The port must parse as an integer from 0 to 65535 inclusive;
                            ' anything else skips the row. Example: 70000 is refused.
                            If PortColumn >= 0 AndAlso Len(HeaderNames(PortColumn)) > 0 Then
                                If Integer.TryParse(HeaderNames(PortColumn), ListenPortNum) = False Then
                                    errorMsgs.Append(String.Format(SPI_Msg(4242), rowNumber, "Listen Port", HeaderNames(PortColumn)) & SPI_Msg(4660) & vbCrLf)
                                    Continue Do
                                End If
                                If ListenPortNum < 0 OrElse ListenPortNum > 65535 Then
                                    errorMsgs.Append(String.Format(SPI_Msg(4242), rowNumber, "Listen Port", HeaderNames(PortColumn)) & SPI_Msg(4660) & vbCrLf)
                                    Continue Do
                                End If
                            End If
                            ' isForConfig, isNotDefault and isAnnounce start as False. An invalid
                            ' yes/no value is reported, but the row still imports with that flag
                            ' False.
                            Dim isForConfig As Boolean = False
                            If ForConfigColumn >= 0 AndAlso Len(HeaderNames(ForConfigColumn)) > 0 Then
                                Select Case HeaderNames(ForConfigColumn).ToLower()
                                    Case "y", "yes", "t", "true"
                                        isForConfig = True
                                    Case "n", "no", "f", "false"
                                        isForConfig = False
                                    Case Else
                                        errorMsgs.Append(String.Format(SPI_Msg(4242), rowNumber, "For Config", HeaderNames(ForConfigColumn)) & SPI_Msg(4244) & vbCrLf)
                                End Select
                            End If
                            Dim EncryptionValue As EncryptionTypes = EncryptionTypes.Invalid
                            If isForConfig Then
                                EncryptionValue = ConnectionConfig.DefaultConfigEncryptionType
                            End If
                            ' Enum.TryParse accepts a member name with matching case or a numeric
                            ' string. A failed parse skips the row.
                            If EncryptionColumn >= 0 AndAlso Len(HeaderNames(EncryptionColumn)) > 0 AndAlso Not [Enum].TryParse(Of EncryptionTypes)(HeaderNames(EncryptionColumn), EncryptionValue) Then
                                errorMsgs.Append(String.Format("Row number {0} contains an invalid '{1}' value of '{2}'. ", rowNumber, "Encryption", HeaderNames(EncryptionColumn)) & "This row is being ignored. " & vbCrLf)
                                Continue Do
                            End If
                            Dim isNotDefault As Boolean = False
                            If NotDefaultColumn >= 0 AndAlso Len(HeaderNames(NotDefaultColumn)) > 0 Then
                                Select Case HeaderNames(NotDefaultColumn).ToLower()
                                    Case "y", "yes", "t", "true"
                                        isNotDefault = True
                                    Case "n", "no", "f", "false"
                                        isNotDefault = False
                                    Case Else
                                        errorMsgs.Append(String.Format(SPI_Msg(4242), rowNumber, "For Default", HeaderNames(NotDefaultColumn)) & SPI_Msg(4244) & vbCrLf)
                                End Select
                            End If
                            Dim isAnnounce As Boolean = False
                            If AnnounceColumn >= 0 AndAlso Len(HeaderNames(AnnounceColumn)) > 0 Then
                                Select Case HeaderNames(AnnounceColumn).ToLower()
                                    Case "y", "yes", "t", "true"
                                        isAnnounce = True
                                    Case "n", "no", "f", "false"
                                        isAnnounce = False
                                    Case Else
                                        errorMsgs.Append(String.Format(SPI_Msg(4242), rowNumber, "Announce", HeaderNames(AnnounceColumn)) & SPI_Msg(4244) & vbCrLf)
                                End Select
                            End If
                            ' The access name defaults to the computer's stored name when the
                            ' column is absent or empty.
                            Dim accessName As String = .ServerName
                            If AccessNameColumn >= 0 AndAlso Len(HeaderNames(AccessNameColumn)) > 0 Then
                                accessName = HeaderNames(AccessNameColumn)
                            End If
                            ' The first row for a computer deletes all of its existing agent
                            ' configurations, counting each in UpdateErrorCnt, then saves and
                            ' clears the list. Following rows for the same computer only add. Rows
                            ' for one computer therefore need to be adjacent: if it reappears
                            ' after another computer, the configurations from its earlier rows are
                            ' deleted again. The While loop ends only as DeleteConfig shrinks
                            ' AgentConfigs.
                            If LocalComputerRow IsNot LocalSelectedServer Then
                                LocalSelectedServer = LocalComputerRow
                                While .AgentConfigs.Count > 0
                                    .AgentConfigs(0).DeleteConfig()
                                    UpdateErrorCnt += 1
                                End While
                                ServerSet.UpdateDatabase()
                                .AgentConfigs.Clear()
                            End If
                            ' A fresh database context is created for each row and disposed once
                            ' the listen configuration has been handled.
                            Using db As SureSyncEntities = cSyncDBAccess.CreateDBContext()
                                Dim excText As String = ""
                                ' A Nothing result from FindOrAddListenPort signals failure with
                                ' the reason in excText. The row is then reported and skipped
                                ' without being counted.
                                Dim FLAC = .FindOrAddListenPort(ListenPortNum, BindingTypes.None, EncryptionValue, excText, db, accessName)
                                If FLAC Is Nothing Then
                                    errorMsgs.Append(String.Format(SPI_Msg(6601), rowNumber) & excText & SPI_Msg(4660) & vbCrLf)
                                    Continue Do
                                End If
                                ' The optional flags are only ever added with Or onto the
                                ' configuration returned for this row, never cleared.
                                If isForConfig Then FLAC.Flags = FLAC.Flags Or AgentConfig_Flags.DefaultConfig
                                If isNotDefault Then FLAC.Flags = FLAC.Flags Or AgentConfig_Flags.ConnectToSureSyncService
                                If isAnnounce Then FLAC.Flags = FLAC.Flags Or AgentConfig_Flags.AnnounceOnSureSyncService
                            End Using

                            ' The server set is saved after each successful row, so rows processed
                            ' before a later failure stay saved.
                            ServerSet.UpdateDatabase()
                            UpdateSuccessCnt += 1
                        End With ' LocalComputerRow
                    Loop
                End Using
                ' UpdateErrorCnt here counts deleted configurations, reported as removed or
                ' replaced. UpdateSuccessCnt counts rows that produced a listen configuration.
                ImportAgentListening = String.Format("{0:n0} Listen Connections added and {1:n0} connections removed or replaced.", UpdateSuccessCnt, UpdateErrorCnt)
                ImportSuccess = True
                Exit Try
            Catch ex As System.Exception
                errorMsgs.Append(String.Format(SPI_Msg(4252), rowNumber) & MELRADEXException.MELRADEX_ExceptionMessage(ex) & vbCrLf & SPI_Msg(4253))
                ' Restore the database
                ServerSet.InitializeFromDatabase()
            Finally
                If errorMsgs.Length > 0 Then
                    errorMsgs.Insert(0, "The following errors occurred in AgentListening.txt: " & vbCrLf)
                    errorMsgs.Append(vbCrLf)
                    errorMsgs.Append(SPI_Msg(4235))
                    g_WPFThemes.DisplayAlert(errorMsgs.ToString(), Me)
                End If
                cSPI.MELRADEXExit(ndxRtn)
            End Try
        End Function

        ''' <summary>
        ''' Reads AgentOutbound.txt and builds, for each source computer, connections to listen
        ''' configurations on destination computers. Both computers must already exist. The
        ''' destination must already have a listen configuration with the row's port and encryption
        ''' and no binding, which is why ImportAgents runs this after the listening file. Returns
        ''' added and removed counts and sets ImportSuccess only when the whole file was processed.
        ''' </summary>
        Private Function ImportAgentOutbound(ByVal ImportFolder As String, ByRef ImportSuccess As Boolean) As String

            Dim errorMsgs As New System.Text.StringBuilder(256)
            Dim rowNumber As Integer = 1
            Dim LineIn As String
            Dim HeaderNames() As String
            Dim ndx As Integer
            Dim MainServer As MELRADEXServerItem
            Dim DestinationServer As MELRADEXServerItem = Nothing
            Dim LocalSelectedServer As MELRADEXServerItem = Nothing
            Dim ComputerNameColumn As Integer = -1
            Dim DestinationComputerNameColumn As Integer = -1
            Dim PortColumn As Integer = -1
            Dim EncryptionColumn As Integer = -1
            Dim AccessNameColumn As Integer = -1
            Dim SendingIPColumn As Integer = -1
            Dim MaxDataRateColumn As Integer = -1
            Dim MaxDynLoadColumn As Integer = -1
            Dim TimeoutSecondsColumn As Integer = -1
            Dim CompressColumn As Integer = -1

            Dim UpdateSuccessCnt As Integer = 0
            Dim UpdateErrorCnt As Integer = 0

            ImportAgentOutbound = ""
            ImportSuccess = False

            Dim ndxRtn As Integer
            Try
                ndxRtn = cSPI.MELRADEXEnter("ImportAgentsForm.ImportAgentOutbound")

                Using ImportFile As New StreamReader(ImportFolder & "AgentOutbound.txt")

                    If ImportFile.EndOfStream Then
                        errorMsgs.Append("The AgentOutbound.txt file is empty. ")
                        Exit Try
                    End If
                    LineIn = ImportFile.ReadLine()
                    rowNumber = 1
                    While Len(LineIn.Replace(vbTab, "").Trim()) = 0
                        ' Ignore rows that contain only a tab
                        If ImportFile.EndOfStream Then
                            errorMsgs.Append("The AgentOutbound.txt file is empty. ")
                            Exit Try
                        End If
                        LineIn = ImportFile.ReadLine()
                        rowNumber += 1
                    End While
                    HeaderNames = LineIn.Split(vbTab)
                    Dim HeaderNamesCount = HeaderNames.Length
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("Header: " & String.Join(", ", HeaderNames), True)
                    End If
                    For ndx = 0 To HeaderNames.Length - 1
                        Dim headerTxt As String = HeaderNames(ndx).Trim().ToLower()
                        If headerTxt.StartsWith(ControlChars.Quote) AndAlso headerTxt.EndsWith(ControlChars.Quote) Then headerTxt = headerTxt.Trim(ControlChars.Quote)
                        If headerTxt.StartsWith("'") AndAlso headerTxt.EndsWith("'") Then headerTxt = headerTxt.Trim("'"c)
                        Select Case headerTxt
                            Case "" ' Ignore
                            Case "computername", "computer name", "computer", "server"
                                ComputerNameColumn = ndx
                            Case "destination computername", "destination computer name"
                                DestinationComputerNameColumn = ndx
                            Case "port", "destination port", "dest port"
                                PortColumn = ndx
                            Case "encryption", "encrypt", "destination encryption"
                                EncryptionColumn = ndx
                            Case "access name", "accessname"
                                AccessNameColumn = ndx
                            Case "sending ip", "sending ip address"
                                SendingIPColumn = ndx
                            Case "maxdatarate"
                                MaxDataRateColumn = ndx
                            Case "maxdynload"
                                MaxDynLoadColumn = ndx
                            Case "timeoutseconds", "timeout seconds"
                                TimeoutSecondsColumn = ndx
                            Case "compress"
                                CompressColumn = ndx
                            Case Else
                                errorMsgs.AppendLine(String.Format(SPI_Msg(4231), HeaderNames(ndx)))
                        End Select
                    Next

                    If ComputerNameColumn = -1 Then
                        errorMsgs.AppendLine("The AgentOutbound.txt import file does not define a 'Computer Name' column. ")
                    End If
                    If DestinationComputerNameColumn = -1 Then
                        errorMsgs.AppendLine("The AgentOutbound.txt import file does not define a 'Destination Computer Name' column. ")
                    End If
                    If PortColumn = -1 Then
                        errorMsgs.AppendLine("The AgentOutbound.txt import file does not define a 'Destination Port' column. ")
                    End If
                    If EncryptionColumn = -1 Then
                        errorMsgs.AppendLine("The AgentOutbound.txt import file does not define a 'Destination Encryption' column. ")
                    End If
                    If errorMsgs.Length > 0 Then Exit Try

                    Do While ImportFile.EndOfStream = False
                        If errorMsgs.Length > 1000 Then
                            errorMsgs.AppendLine("Too many errors have occurred. ")
                            Exit Try
                        End If
                        LineIn = ImportFile.ReadLine()
                        rowNumber += 1
                        If Len(LineIn.Trim()) = 0 Then Continue Do
                        HeaderNames = LineIn.Split(vbTab)
                        If HeaderNames.Length < HeaderNamesCount Then
                            ReDim Preserve HeaderNames(0 To HeaderNamesCount - 1)
                        End If
                        For ndx = 0 To UBound(HeaderNames)
                            If HeaderNames(ndx) Is Nothing Then
                                HeaderNames(ndx) = ""
                            Else
                                HeaderNames(ndx) = HeaderNames(ndx).Trim()
                                If HeaderNames(ndx).StartsWith(ControlChars.Quote) AndAlso HeaderNames(ndx).EndsWith(ControlChars.Quote) Then
                                    HeaderNames(ndx) = HeaderNames(ndx).Trim(ControlChars.Quote)
                                End If
                                If HeaderNames(ndx).StartsWith("'") AndAlso HeaderNames(ndx).EndsWith("'") Then
                                    HeaderNames(ndx) = HeaderNames(ndx).Trim("'"c)
                                End If
                            End If
                        Next
                        If cSPI.cMELRADEXLog.LogIsActive Then
                            cSPI.cMELRADEXLog.InsertMsg(String.Format("Row={0:n0}: ", rowNumber) & String.Join(", ", HeaderNames), True)
                        End If
                        ' A row empty in all four required columns is skipped silently. Otherwise
                        ' each required column is checked in turn, and the first missing one is
                        ' reported.
                        If Len(HeaderNames(ComputerNameColumn)) = 0 AndAlso Len(HeaderNames(DestinationComputerNameColumn)) = 0 AndAlso Len(HeaderNames(PortColumn)) = 0 AndAlso Len(HeaderNames(EncryptionColumn)) = 0 Then
                            Continue Do
                        End If
                        If Len(HeaderNames(ComputerNameColumn)) = 0 Then
                            errorMsgs.AppendLine(String.Format(SPI_Msg(4236), rowNumber, SPI_Msg(4237)) & SPI_Msg(4238) & vbCrLf)
                            Continue Do
                        End If
                        If Len(HeaderNames(DestinationComputerNameColumn)) = 0 Then
                            errorMsgs.AppendLine(String.Format(SPI_Msg(4236), rowNumber, "Destination Computer Name") & SPI_Msg(4238) & vbCrLf)
                            Continue Do
                        End If
                        If Len(HeaderNames(PortColumn)) = 0 Then
                            errorMsgs.AppendLine(String.Format(SPI_Msg(4236), rowNumber, "Destination Port") & SPI_Msg(4238) & vbCrLf)
                            Continue Do
                        End If
                        If Len(HeaderNames(EncryptionColumn)) = 0 Then
                            errorMsgs.AppendLine(String.Format(SPI_Msg(4236), rowNumber, "Destination Encryption") & SPI_Msg(4238) & vbCrLf)
                            Continue Do
                        End If
                        ProgressMessage = String.Format(SPI_Msg(4241), rowNumber, HeaderNames(ComputerNameColumn))
                        ' Both the source and the destination name must match existing servers;
                        ' neither is created here.
                        MainServer = ServerSet.FindServerByName(HeaderNames(ComputerNameColumn))
                        If MainServer Is Nothing Then
                            errorMsgs.Append(String.Format("Row number {0:n0} specified the Computer Name '{1}' that does not exist. ", rowNumber, HeaderNames(ComputerNameColumn)) & "This row has been ignored. " & vbCrLf)
                            Continue Do
                        End If
                        DestinationServer = ServerSet.FindServerByName(HeaderNames(DestinationComputerNameColumn))
                        If DestinationServer Is Nothing Then
                            errorMsgs.Append(String.Format("Row number {0:n0} specified the Destination Computer Name '{1}' that does not exist. ", rowNumber, HeaderNames(DestinationComputerNameColumn)) & "This row has been ignored. " & vbCrLf)
                            Continue Do
                        End If

                        ' Update configuration
                        With MainServer
                            ' Get port since it is required
                            Dim DestPortNum As Integer
                            If PortColumn >= 0 AndAlso Len(HeaderNames(PortColumn)) > 0 Then
                                If Integer.TryParse(HeaderNames(PortColumn), DestPortNum) = False Then
                                    errorMsgs.Append(String.Format(SPI_Msg(4242), rowNumber, "Destination Port", HeaderNames(PortColumn)) & SPI_Msg(4660) & vbCrLf)
                                    Continue Do
                                End If
                                If DestPortNum < 0 OrElse DestPortNum > 65535 Then
                                    errorMsgs.Append(String.Format(SPI_Msg(4242), rowNumber, "Destination Port", HeaderNames(PortColumn)) & SPI_Msg(4660) & vbCrLf)
                                    Continue Do
                                End If
                            End If
                            ' Invalid optional values are reported but do not stop the row.
                            ' MaxDataRate, MaxDynLoad and TimeoutSeconds are then set to 0, and a
                            ' bad Compress value leaves compression off.
                            Dim CompressBytes As Boolean = False
                            If CompressColumn >= 0 AndAlso Len(HeaderNames(CompressColumn)) > 0 Then
                                Select Case HeaderNames(CompressColumn).ToLower()
                                    Case "y", "yes", "t", "true"
                                        CompressBytes = True
                                    Case "n", "no", "f", "false"
                                        CompressBytes = False
                                    Case Else
                                        errorMsgs.Append(String.Format(SPI_Msg(4242), rowNumber, "Compress", HeaderNames(CompressColumn)) & SPI_Msg(4244) & vbCrLf)
                                End Select
                            End If
                            Dim expcRespValue As EncryptionTypes = EncryptionTypes.Invalid
                            If EncryptionColumn >= 0 AndAlso Len(HeaderNames(EncryptionColumn)) > 0 AndAlso Not [Enum].TryParse(Of EncryptionTypes)(HeaderNames(EncryptionColumn), expcRespValue) Then
                                errorMsgs.Append(String.Format("Row number {0} contains an invalid '{1}' value of '{2}'. ", rowNumber, "Encryption", HeaderNames(EncryptionColumn)) & "This row is being ignored. " & vbCrLf)
                                Continue Do
                            End If
                            Dim accessName As String = .ServerName
                            If AccessNameColumn >= 0 AndAlso Len(HeaderNames(AccessNameColumn)) > 0 Then
                                accessName = HeaderNames(AccessNameColumn)
                            End If
                            Dim sendingIP As String = ""
                            If SendingIPColumn >= 0 AndAlso Len(HeaderNames(SendingIPColumn)) > 0 Then
                                sendingIP = HeaderNames(SendingIPColumn)
                            End If
                            Dim MaxDataRate As Double
                            If MaxDataRateColumn >= 0 AndAlso Len(HeaderNames(MaxDataRateColumn)) > 0 Then
                                If Double.TryParse(HeaderNames(MaxDataRateColumn), MaxDataRate) = False OrElse MaxDataRate < 0 Then
                                    errorMsgs.Append(String.Format(SPI_Msg(4242), rowNumber, "MaxDataRate", HeaderNames(MaxDataRateColumn)) & SPI_Msg(4244) & vbCrLf)
                                    HeaderNames(MaxDataRateColumn) = ""
                                    MaxDataRate = 0
                                End If
                            End If
                            Dim MaxDynLoad As Double
                            If MaxDynLoadColumn >= 0 AndAlso Len(HeaderNames(MaxDynLoadColumn)) > 0 Then
                                If Double.TryParse(HeaderNames(MaxDynLoadColumn), MaxDynLoad) = False OrElse MaxDynLoad < 0 Then
                                    errorMsgs.Append(String.Format(SPI_Msg(4242), rowNumber, "MaxDynLoad", HeaderNames(MaxDynLoadColumn)) & SPI_Msg(4244) & vbCrLf)
                                    HeaderNames(MaxDynLoadColumn) = ""
                                    MaxDynLoad = 0
                                Else
                                    ' Dynamic load is capped at 100 before it becomes a fraction
                                    ' below, so 140 becomes 100.
                                    If MaxDynLoad > 100.0 Then MaxDynLoad = 100.0
                                End If
                            End If
                            Dim TimeoutSeconds As Int16
                            If TimeoutSecondsColumn >= 0 AndAlso Len(HeaderNames(TimeoutSecondsColumn)) > 0 Then
                                If Int16.TryParse(HeaderNames(TimeoutSecondsColumn), TimeoutSeconds) = False OrElse TimeoutSeconds < 0 Then
                                    errorMsgs.Append(String.Format(SPI_Msg(4242), rowNumber, "Timeout Seconds", HeaderNames(TimeoutSecondsColumn)) & SPI_Msg(4244) & vbCrLf)
                                    HeaderNames(TimeoutSecondsColumn) = ""
                                    TimeoutSeconds = 0
                                End If
                            End If
                            ' Adding or updating an outbound
                            Dim wrkAgentConfig = (From c In DestinationServer.AgentConfigs
                                                  Where c.PortConfigured = DestPortNum AndAlso c.BindingType = BindingTypes.None AndAlso c.EncryptionType = expcRespValue
                                                  Select c).FirstOrDefault()
                            ' The destination's listen configuration is matched on port, no
                            ' binding type and the parsed encryption, and the first match is used.
                            ' Without a match the row is reported and skipped.
                            If wrkAgentConfig Is Nothing Then
                                errorMsgs.Append(String.Format("Row number {0} cannot locate the destination port and encryption for '{1}'. ", rowNumber, DestinationServer.ServerName) & "This row is being ignored. " & vbCrLf)
                                Continue Do
                            End If

                            ' Reset child destinations when servers change.
                            If MainServer IsNot LocalSelectedServer Then
                                ' A change of source computer first deletes all of that computer's
                                ' existing outbound connections, counting each in UpdateErrorCnt,
                                ' and then saves. Rows for one source computer must be adjacent,
                                ' or later rows wipe the connections added by earlier ones.
                                LocalSelectedServer = MainServer
                                While .ConnectionsFromAgent.Count > 0
                                    .ConnectionsFromAgent(0).DeleteConnection()
                                    UpdateErrorCnt += 1
                                End While
                                ServerSet.UpdateDatabase()
                                .ConnectionsFromAgent.Clear()
                            End If

                            Using db As SureSyncEntities = cSyncDBAccess.CreateDBContext()
                                Dim excText As String = ""
                                ' The connection is found or added on the destination, keyed by
                                ' the source's ServerId and the matched listen configuration's id.
                                ' Failure is detected by non-empty excText rather than by a
                                ' Nothing result.
                                Dim spciConfig As QuaroTo.ConnectionItem = DestinationServer.FindOrAddAgentConnection(MainServer.ServerId, wrkAgentConfig.AgentConfigsRow.AgentConfigId, excText, db)
                                If Len(excText) > 0 Then
                                    errorMsgs.Append(String.Format(SPI_Msg(6601), rowNumber) & excText & SPI_Msg(4660) & vbCrLf)
                                    Continue Do
                                End If
                                With spciConfig
                                    .AccessName = accessName
                                    ' Compression is set to the fixed value 5 only when requested;
                                    ' otherwise the connection keeps whatever value it had.
                                    If CompressBytes Then .Compression = CType(5, Byte)
                                    ' The data rate is multiplied by 1000 and divided by 8, so 8
                                    ' becomes 1000 and 100 becomes 12500. The load percentage
                                    ' becomes a fraction: 50 becomes 0.5, and a capped 100 becomes
                                    ' 1.
                                    .LimitBytesPerMS = MaxDataRate * 1000.0 / 8.0
                                    .LimitPercentOfNet = MaxDynLoad / 100.0
                                    .SendIPAddress = sendingIP
                                    .TimeoutSeconds = TimeoutSeconds
                                End With
                            End Using
                            ' Saved after each row, as in the listening import.
                            ServerSet.UpdateDatabase()
                            UpdateSuccessCnt += 1
                        End With ' MainServer
                    Loop
                End Using
                ' The second count is the number of deleted outbound connections, reported as
                ' removed or replaced.
                ImportAgentOutbound = String.Format("{0:n0} Outbound Connections added and {1:n0} outbound connections removed or replaced.", UpdateSuccessCnt, UpdateErrorCnt)
                ImportSuccess = True
                Exit Try
            Catch ex As System.Exception
                errorMsgs.Append(String.Format(SPI_Msg(4252), rowNumber) & MELRADEXException.MELRADEX_ExceptionMessage(ex) & vbCrLf & SPI_Msg(4253))
                ' Restore the database
                ServerSet.InitializeFromDatabase()
            Finally
                If errorMsgs.Length > 0 Then
                    errorMsgs.Insert(0, "The following errors occurred in AgentOutbound.txt: " & vbCrLf)
                    errorMsgs.Append(vbCrLf)
                    errorMsgs.Append(SPI_Msg(4235))
                    g_WPFThemes.DisplayAlert(errorMsgs.ToString(), Me)
                End If
                cSPI.MELRADEXExit(ndxRtn)
            End Try
        End Function

        ''' <summary>
        ''' Tests the connection to each computer named in ComputersToVerify and returns a summary
        ''' of tests and successes. An empty list returns an empty string with no save and no tests.
        ''' </summary>
        Private Function VerifyComputers(ByVal ComputersToVerify As List(Of String)) As String
            If ComputersToVerify.Count = 0 Then
                Return ""
            End If

            Dim ndx As Integer
            Try
                ndx = cSPI.MELRADEXEnter("ImportAgentsForm.VerifyComputers")

                ' Pending server changes are saved first, so the tests run against the imported
                ' settings.
                ServerSet.UpdateDatabase()
                ' One StringBuilder is reused for every test. TestAgentConnection clears it on
                ' each call, so each confirmation shows only the failure just found.
                Dim errorMsgs As New System.Text.StringBuilder(4096)
                Dim TestCount As Integer = 0
                Dim SuccessCount As Integer = 0

                For Each ImportName As String In ComputersToVerify
                    Dim ImportComputer As MELRADEXServerItem = ServerSet.FindServerByName(ImportName)
                    ' Names no longer found in ServerSet are skipped and not counted as tests.
                    If ImportComputer Is Nothing Then
                        Continue For
                    End If
                    TestCount += 1
                    If TestAgentConnection(ImportComputer, errorMsgs) Then
                        SuccessCount += 1
                    Else
                        ' After a failure the user may stop, and the summary then covers only the
                        ' computers tested so far. Example: stopping after the second of five
                        ' tests, where the first succeeded, returns 2 tested with 1 successful.
                        If g_WPFThemes.DisplayConfirm(errorMsgs.ToString() & vbCrLf & vbCrLf & "Do you want to continue testing connections? ") = False Then
                            Exit For
                        End If
                    End If
                Next
                Return String.Format("{0:n0} computer connections tested with {1:n0} successful connections. ", TestCount, SuccessCount)
            Catch ex As System.Exception
                ' An exception is reported and leads to the empty string at the end, so
                ' ImportAgents adds no verification summary.
                g_WPFThemes.DebugNotify(ex, Me)
            Finally
                cSPI.MELRADEXExit(ndx)
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Shows the format help for the computers file as a modal dialog owned by this window.
        ''' </summary>
        Private Sub btnHelpComputers_Click(sender As Object, e As RoutedEventArgs) Handles btnHelpComputers.Click
            Dim ndx As Integer
            Try
                ndx = cSPI.MELRADEXEnter("ImportAgentsForm.btnHelpComputers_Click")
                Dim pImport As New HelpImportFormatAgents()
                pImport.Owner = Me
                pImport.ShowDialog()
            Catch ex As System.Exception
                g_WPFThemes.DebugNotify(ex, Me)
            Finally
                cSPI.MELRADEXExit(ndx)
            End Try
        End Sub

        ''' <summary>
        ''' Shows the format help for the listening file as a modal dialog owned by this window.
        ''' </summary>
        Private Sub btnHelpListening_Click(sender As Object, e As RoutedEventArgs) Handles btnHelpListening.Click
            Dim ndx As Integer
            Try
                ndx = cSPI.MELRADEXEnter("ImportAgentsForm.btnHelpListening_Click")
                Dim pImport As New HelpFormatListening()
                pImport.Owner = Me
                pImport.ShowDialog()
            Catch ex As System.Exception
                g_WPFThemes.DebugNotify(ex, Me)
            Finally
                cSPI.MELRADEXExit(ndx)
            End Try
        End Sub

        ''' <summary>
        ''' Shows the format help for the outbound file as a modal dialog owned by this window.
        ''' </summary>
        Private Sub btnHelpOutbound_Click(sender As Object, e As RoutedEventArgs) Handles btnHelpOutbound.Click
            Dim ndx As Integer
            Try
                ndx = cSPI.MELRADEXEnter("ImportAgentsForm.btnHelpOutbound_Click")
                Dim pImport As New HelpFormatOutbound()
                pImport.Owner = Me
                pImport.ShowDialog()
            Catch ex As System.Exception
                g_WPFThemes.DebugNotify(ex, Me)
            Finally
                cSPI.MELRADEXExit(ndx)
            End Try
        End Sub

        ''' <summary>Raised when a property on this object has a new value.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    End Class
End Namespace
