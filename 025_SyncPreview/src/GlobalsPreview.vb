' Process-wide shared state for the preview window lives here, along with the handlers for events
' raised by ServiceSet. Status packages are merged under g_LockCurrentStatus into g_CurrentStatus
' and turned into status bar and busy indicator text on cSyncPreview. A PreviewIsReady command
' builds the tree on the window's dispatcher thread. A JobException command closes the window, and
' acknowledgements go back on separate long-running tasks through SendCommandCompletion. Every
' handler returns early once the program is terminating, pairs MELRADEXEnter with MELRADEXExit in
' Finally, and routes caught exceptions to PreviewAssertNotify.
Imports System.Text
Imports System.Threading
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports ZendaTec
Imports LandaRia
Imports SPIStdBaseWLib
Imports GalbeTec
Imports SyncCommonLib
Imports SyncSQLDBLib

Namespace SyncPreview
Friend Module GlobalsPreview
    Private Const ModuleName As String = "Globals"

#Region "Common Class Instances used throughout SyncReview"
  	''' <summary>
  	''' The preview window that the handlers below update directly (status bar, tree, busy
  	''' indicator, Close), so it must be assigned before ServiceSet starts raising events.
  	''' </summary>
  	Friend cSyncPreview As SyncPreview = Nothing
    Friend cSPIW As SPIBaseW
    Friend cSyncCommon As SyncCommon
    Friend cSyncDBAccess As SyncSQLDB
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below bind to it; assigning a new instance
    ''' detaches the handlers from the old object and attaches them to the new one.
    ''' </summary>
    Friend WithEvents ServiceSet As SPIComServiceSetLib.ComServiceSet
    Friend StatusServer As SPIComServiceSetLib.ComServiceItem
    ''' <summary>
    ''' Set to True when a JobException command arrives; from then on ServiceSet_StatusPackages
    ''' leaves BusyIndicatorMessage alone.
    ''' </summary>
    Friend g_CancellingPreview As Boolean = False
#End Region

#Region "Common Settings Variables used throughout SyncReview"
    Friend g_WPFThemes As WPFTheme
    Friend ExecId As Integer
    Friend FolderId As Integer
    Friend ScheduleId As Integer
    Friend RelationId As Integer
    Friend ScheduleName As String
    Friend RelationName As String
	Friend g_RootDisplayNames As Dictionary(Of Guid, String)
	Friend g_RootList As List(Of RootPath)
    Friend g_RelationNames As Dictionary(Of Integer, String)
    Friend g_RulesList As List(Of RelationRule)
#End Region

#Region "Command line processing helper variables"
    ''' <summary>
    ''' Generated once when the module is initialized, so it stays the same for the life of the
    ''' process.
    ''' </summary>
    Friend g_JobIdForJob As Guid = Guid.NewGuid()
    Friend paramTrace As Boolean
    Friend paramTraceWrap As Boolean
    Friend g_paramStatusConnection As String = ""
    Friend g_paramStatusComputer As String = ""
    Friend g_paramStatusAccessName As String = ""
#End Region

#Region "Shared communication variables"
    ''' <summary>
    ''' Merged from every incoming batch of status packages; read or write it only while holding
    ''' g_LockCurrentStatus, because the handlers may run off the UI thread.
    ''' </summary>
    Friend g_CurrentStatus As New StatusPackage
    Friend g_LockCurrentStatus As New Object
    ''' <summary>
    ''' Restamped with UtcNow each time a batch of status packages arrives; it keeps DateZero until
    ''' the first batch.
    ''' </summary>
    Friend g_LastPingTime As Date = MELRADEXBase.DateZero
    Friend g_StartJobSent As Date = MELRADEXBase.DateZero

    Friend g_DBGuid As Guid = Guid.Empty
    Friend g_JetPath As String = ""
    Friend g_SQLDBName As String = ""
    Friend g_SQLDBServerName As String = ""
    Friend g_SQLFailServer As String = ""
    Friend m_OutputCmd As New StringBuilder(512)
#End Region

    ''' <summary>
    ''' Values are assigned explicitly, so reordering the members does not change their numbers.
    ''' </summary>
    Friend Enum OverrideMethods
        Copy = 1
        Skip = 2
        Delete = 3
        Move = 4
        Compare = 5
        UndoOverride = 6
        IgnoreOverride = 7
        ArchiveVersion = 8
    End Enum

    ''' <summary>
    ''' Cache for SecurityUserGroups, holding the upper-cased group string.
    ''' </summary>
    Private bs As String

    Friend ReadOnly Property SecurityUserGroups As String
        Get

            ' The lookup runs lazily on first read (Len of Nothing is 0). If GetUserGroups returns
            ' an empty string, the cache stays empty and the lookup repeats on every read.
            If Len(bs) = 0 Then
                Dim mySecurity As New SyncObjSecurityLib.SyncObjSecurity(SPICommonSource.cSPI, cSPIW, cSyncCommon)
                bs = mySecurity.GetUserGroups.ToUpperInvariant
                mySecurity.Dispose()
            End If
            Return bs
        End Get
    End Property


    ''' <summary>
    ''' This is the events handler for when the ServiceConnect loses its affiliation
    ''' with the ServiceSet
    ''' </summary>
    Private Sub ServiceSet_ConnectionLost(ByVal ServiceItem As SPIComServiceSetLib.ComServiceItem, ByVal exSPI As LandaRia.MELRADEXException, ByVal ServiceName As String) Handles ServiceSet.ConnectionLost
        ' Handed back to MELRADEXExit in Finally, which also runs after the Return inside Try.
        Dim EnterExitId As Integer
        ' Make sure we have not terminated the program
        If (SPICommonSource.cSPI Is Nothing) OrElse SPICommonSource.cSPI.MELRADEX_TerminateProgram Then Return
        Try
            EnterExitId = SPICommonSource.cSPI.MELRADEXEnter("Globals.ServiceSet_ConnectionLost")

            ' Both branches show the same two messages; the exception text is appended on a new
            ' line only when one was supplied.
            If exSPI Is Nothing Then
                g_WPFThemes.DisplayAlert(SPICommonSource.SPI_Msg(5440) &
                                         SPICommonSource.SPI_Msg(5441))
            Else
                ' Display the error message
                g_WPFThemes.DisplayAlert(SPICommonSource.SPI_Msg(5440) &
                                         SPICommonSource.SPI_Msg(5441) & vbNewLine & exSPI.ToString)
            End If

            Return
        Catch ex As Exception
            PreviewAssertNotify(ex)

        Finally
            SPICommonSource.cSPI.MELRADEXExit(EnterExitId)
        End Try
    End Sub ' ServiceSet_ConnectionLost


    ''' <summary>
    ''' This is the events handler when a CommandRequest is received
    ''' </summary>
    Private Sub ServiceSet_StatusCommand(CommandRequest As CommandRequest, ComServiceId As Guid) Handles ServiceSet.StatusCommand
        Dim EnterExitId As Integer
        ' Make sure we have not terminated the program
        If (SPICommonSource.cSPI Is Nothing) OrElse SPICommonSource.cSPI.MELRADEX_TerminateProgram Then Return
        Dim CS1 As SPIComServiceSetLib.ComServiceItem = Nothing
        Try
            EnterExitId = SPICommonSource.cSPI.MELRADEXEnter("Globals.ServiceSet_StatusCommand")
            ' This is Nothing when the id is not in the set. The PreviewIsReady and
            ' ConnectionVerification replies are skipped in that case.
            ServiceSet.TryGetValue(ComServiceId, CS1)

            ' The raw request is logged before it is dispatched by type.
            If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
                SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(CommandRequest.ToString(), True)
            End If


            If CommandRequest.CommandType = ZendaTec.CommandRequest.CommandTypes.PreviewIsReady Then

                If CS1 IsNot Nothing Then
                    ' ExData is cleared so the completion sent back carries no payload. The send
                    ' runs on a LongRunning task, so this handler does not wait on the reply.
                    CommandRequest.ExData = Nothing
                    Task.Factory.StartNew(
                        Sub()
                            SendCommandCompletion(CS1, CommandRequest)
                        End Sub, TaskCreationOptions.LongRunning)
                End If

                ' Shows the ready message and clears any file-list scan text left by earlier
                ' status packages.
                cSyncPreview.cStatusBarMsg.StatusMsg = SPICommonSource.SPI_Msg(5442)
                cSyncPreview.cStatusBarMsg.FileListStatusMsg = ""
                'This lets the program know
                'it can start doing stuff
                cSyncPreview.PreviewIsReady = True

                ' BuildTreeView must run on the window's dispatcher thread. It is called directly
                ' when already there; otherwise Dispatcher.Invoke marshals it and blocks until it
                ' finishes, so the busy indicator is cleared only after the tree exists.
                If System.Threading.Thread.CurrentThread Is cSyncPreview.Dispatcher.Thread Then
                    cSyncPreview.BuildTreeView()
                Else
                    cSyncPreview.Dispatcher.Invoke(DispatcherPriority.Normal, New VoidCallback(Sub() cSyncPreview.BuildTreeView()))
                End If

                cSyncPreview.SetBusyIndicator(False, True)

            ElseIf CommandRequest.CommandType = ZendaTec.CommandRequest.CommandTypes.ConnectionVerification Then

                ' A ConnectionVerification command is only acknowledged; no preview state changes.
                If CS1 IsNot Nothing Then
                    CommandRequest.ExData = Nothing
                    Task.Factory.StartNew(
                        Sub()
                            SendCommandCompletion(CS1, CommandRequest)
                        End Sub, TaskCreationOptions.LongRunning)
                End If


            ElseIf CommandRequest.CommandType = ZendaTec.CommandRequest.CommandTypes.JobException Then
                ' A JobException command is acknowledged first, then the user is alerted and the
                ' window is closed.
                If CS1 IsNot Nothing Then
                    CommandRequest.ExData = Nothing
                    Task.Factory.StartNew(
                        Sub()
                            SendCommandCompletion(CS1, CommandRequest)
                        End Sub, TaskCreationOptions.LongRunning)
                End If

                g_WPFThemes.DisplayAlert("SyncFiles encountered an error and terminated the Job.  Check the job log for more information.")

                cSyncPreview.SetBusyIndicator(False, False)
                ' The flag is raised before Close so that status packages still arriving do not
                ' replace the busy indicator text.
                g_CancellingPreview = True

                ' Close is always marshalled through Invoke, whichever thread raised the event.
                cSyncPreview.Dispatcher.Invoke(DispatcherPriority.Normal,
                                               New VoidCallback(Sub()
                                                                    cSyncPreview.Close()
                                                                End Sub))
            End If
            Return
        Catch ex As Exception
            PreviewAssertNotify(ex)

        Finally
            SPICommonSource.cSPI.MELRADEXExit(EnterExitId)
        End Try
    End Sub


    ''' <summary>
    ''' Runs on a background task, so an exception here would go unobserved; it is attached to the
    ''' error state instead of being rethrown.
    ''' </summary>
    Private Sub SendCommandCompletion(ByVal ServiceItem As SPIComServiceSetLib.ComServiceItem, CommandRequest As CommandRequest)
        Try
            ServiceItem.StatusSendCommandCompletion(CommandRequest)
        Catch ex As Exception
            SPICommonSource.cSPI.MELRADEX_ErrAttach(Desc:="", Exception:=ex)
        End Try
    End Sub

    ''' <summary>
    ''' Merges a batch of status packages into g_CurrentStatus and refreshes the window's status
    ''' text from the merged result, all inside one lock.
    ''' </summary>
    Private Sub ServiceSet_StatusPackages(StatusPackages As StatusPackage(), ComServiceId As Guid) Handles ServiceSet.StatusPackages
        Dim EnterExitId As Integer
        ' Make sure we have not terminated the program
        If (SPICommonSource.cSPI Is Nothing) OrElse SPICommonSource.cSPI.MELRADEX_TerminateProgram OrElse SPICommonSource.cSPI.MELRADEX_TerminateProgram Then Return

        Try
            EnterExitId = SPICommonSource.cSPI.MELRADEXEnter("Globals.ServiceSet_StatusPackages")

            ' ------------------------------------------
            ' Build the CurrentStatus structure. This contains the status
            ' of every thread running on the server, and any accumulated
            ' FileStatuses.
            ' ------------------------------------------

            SyncLock g_LockCurrentStatus
                ' The ping time is taken under the same lock as the merge, so both change
                ' together.
                g_LastPingTime = DateTime.UtcNow
                With g_CurrentStatus
                    ' Packages are applied in array order, and for each field the last non-Nothing
                    ' value wins. Messages and ScanSubFolder are always overwritten, even with
                    ' Nothing. For example, if package A has a JobStatus and a later package B has
                    ' none, JobStatus comes from A while Messages comes from B.
                    For Each Sp In StatusPackages
                        If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
                            SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(Sp.ToString, True)
                        End If

                        If Sp.DBConnectInfo IsNot Nothing Then
                            .DBConnectInfo = Sp.DBConnectInfo
                        End If
                        If Sp.FileActionStatuses IsNot Nothing Then
                            .FileActionStatuses = Sp.FileActionStatuses
                        End If
                        If Sp.JobStatistics IsNot Nothing Then
                            .JobStatistics = Sp.JobStatistics
                        End If
                        If Sp.JobStatus IsNot Nothing Then
                            .JobStatus = Sp.JobStatus
                        End If
                        If Sp.LockStatuses IsNot Nothing Then
                            .LockStatuses = Sp.LockStatuses
                        End If
                        .Messages = Sp.Messages
                        If Sp.PendingActions IsNot Nothing Then
                            .PendingActions = Sp.PendingActions
                        End If
                        If Sp.QueuedForRetry IsNot Nothing Then
                            .QueuedForRetry = Sp.QueuedForRetry
                        End If
                        If Sp.RelationStatistics IsNot Nothing Then
                            .RelationStatistics = Sp.RelationStatistics
                        End If
                        .ScanSubFolder = Sp.ScanSubFolder
                    Next

                    cSyncPreview.cStatusBarMsg.StatusMsg = .Messages
                    cSyncPreview.cStatusBarMsg.FileListStatusMsg = .ScanSubFolder

                    If .JobStatistics IsNot Nothing Then
                        With .JobStatistics
                            Dim ActionCounts As New System.Text.StringBuilder(256)

                            ' The headline count sums four file counts; with 3 added, 1 altered, 0
                            ' deleted and 2 replaced it formats 6 into message 5443. Bytes copied
                            ' are appended only when above zero.
                            ActionCounts.AppendFormat(SPICommonSource.SPI_Msg(5443), .FilesAdded + .FilesAltered +
                                                      .FilesDeleted + .FilesReplaced)
                            If .BytesCopied > 0 Then
                                ActionCounts.Append(", ")
                                ActionCounts.Append(SPICommonSource.cSPI.MELRADEX_FormatByteCount(.BytesCopied, False))
                            End If

                            If .NumWarnings > 0 Then
                                ActionCounts.AppendFormat(SPICommonSource.SPI_Msg(5444), .NumWarnings)
                            End If

                            cSyncPreview.cStatusBarMsg.ActionCounts = ActionCounts.ToString
                            ' The builder is cleared and reused for the multi-line detail text
                            ' shown in the busy indicator.
                            ActionCounts.Clear()

                            ' The scanned figure adds FoldersAdded to FilesScanned. Each later
                            ' line is added only when its count is above zero and starts with
                            ' vbNewLine, so the text never ends with a blank line. For example, 2
                            ' files and 1 folder added gives one added line showing 3.
                            ActionCounts.AppendFormat(SPICommonSource.SPI_Msg(5445), .FilesScanned + .FoldersAdded)
                            ActionCounts.Append(vbNewLine)

                            ActionCounts.AppendFormat(SPICommonSource.SPI_Msg(5446), .JournalItemsProcessed +
                                                      .JournalItemsSkipped)
                            If .FilesAdded + .FoldersAdded > 0 Then
                                ActionCounts.Append(vbNewLine)
                                ActionCounts.AppendFormat(SPICommonSource.SPI_Msg(5447), .FilesAdded + .FoldersAdded)
                            End If

                            If .FilesReplaced > 0 Then
                                ActionCounts.Append(vbNewLine)
                                ActionCounts.AppendFormat(SPICommonSource.SPI_Msg(5448), .FilesReplaced)
                            End If

                            If .FilesDeleted + .FoldersDeleted > 0 Then
                                ActionCounts.Append(vbNewLine)
                                ActionCounts.AppendFormat(SPICommonSource.SPI_Msg(5449), .FilesDeleted + .FoldersDeleted)
                            End If

                            If .FilesAltered + .FoldersAltered > 0 Then
                                ActionCounts.Append(vbNewLine)
                                ActionCounts.AppendFormat(SPICommonSource.SPI_Msg(5450), .FilesAltered + .FoldersAltered)
                            End If

                            If .BytesCopied > 0 Then
                                ActionCounts.Append(vbNewLine)
                                ActionCounts.AppendFormat(SPICommonSource.SPI_Msg(5684), SPICommonSource.cSPI.MELRADEX_FormatByteCount(.BytesCopied, False))
                            End If

                            If .NumExceptions > 0 Then
                                ActionCounts.Append(vbNewLine)
                                ActionCounts.AppendFormat(SPICommonSource.SPI_Msg(5452), .NumExceptions)
                            End If
                            If .NumWarnings > 0 Then
                                ActionCounts.Append(vbNewLine)
                                ActionCounts.AppendFormat(SPICommonSource.SPI_Msg(5453), .NumWarnings)
                            End If

                            ' Do not overwrite the busy indicator message with remaining activity when cancelling out of SyncPreview
                            If g_CancellingPreview = False Then
                                ' The busy text is two heading messages, a line break, and then
                                ' the detail lines built above.
                                cSyncPreview.cStatusBarMsg.BusyIndicatorMessage =
                                    SPICommonSource.SPI_Msg(6211) & SPICommonSource.SPI_Msg(6212) & vbNewLine &
                                    ActionCounts.ToString
                            End If

                        End With
                    Else
                        ' Without job statistics the action counts are blanked, and the busy
                        ' indicator text is left as it was.
                        cSyncPreview.cStatusBarMsg.ActionCounts = ""
                    End If

                    ' The merged status is logged after the whole batch has been applied.
                    If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
                        SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(.ToString, True)
                    End If
                End With
            End SyncLock
            ' Exit Sub inside Try still runs the Finally block, so MELRADEXExit is called.
            Exit Sub
        Catch ex As Exception
            PreviewAssertNotify(ex)

        Finally
            SPICommonSource.cSPI.MELRADEXExit(EnterExitId)
        End Try
    End Sub

#Region "Preview Exception Handler"
    ''' <summary>
    ''' Common error path for the handlers: it records the exception against the current thread's
    ''' error state, then shows it through the theme's debug notifier.
    ''' </summary>
    Friend Sub PreviewAssertNotify(ex As Exception, Optional Desc As String = "", Optional Suffix As String = "", Optional OptIcon As MsgBoxStyle = MsgBoxStyle.Critical)

        ' Desc and Suffix are passed through to the attached error, so callers can add context
        ' around the exception.
        SPICommonSource.cSPI.MELRADEX_ErrAttach(Desc:=Desc, Exception:=ex, Suffix:=Suffix)
        If SPICommonSource.cSPI.MELRADEX_ThreadException.ErrNumber <> 0 Then
            ' They have to wait for the error output.
            SPICommonSource.cSPI.cMELRADEXLog.FlushBufferedLinesAllThreads()
        End If

        ' The notification comes after any log flush, so buffered lines are already written when
        ' it is shown.
        g_WPFThemes.DebugNotify(ex)

    End Sub
#End Region

End Module
End Namespace
