Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports System.IO

Imports Telerik.Windows.Data
Imports ZendaTec.FileDups
Imports Telerik.Windows.Controls

Imports SPICommonSource
Imports ZendaTec
Imports SyncCommonLib
Imports SyncSQLDBLib
Imports SyncObjSecurityLib
Imports System.Windows.Controls

Imports System.ComponentModel
Imports System.Threading.Tasks
Imports System.Text

Namespace SyncPreview
Partial Class SyncPreview
    Inherits Telerik.Windows.Controls.RadRibbonWindow
    Implements System.ComponentModel.INotifyPropertyChanged
    'The Members in this file are used to view Instances and Version Details, and to perform various Overrides on files.
    'First we have the ProcessRun item that takes a file and runs that file thru Sync(s) in Apply mode.
    'Then we have the ProcessOverride Request, which takes the file selected (either in the Grid or in the Error Details Children's grid) and
    'performs the various overrides on the file.  The Full method is broken out into another file (Overrides) but we do call Overrides to be done
    'on files from this function.
    'We have ProcessDupRollup that is used to execute a RollupRequest group of files.  These must be from one Folder/Relation, but can be
    'from the same folder.  Generally they would be from the same folder that matches a folder that is out of sync (dup folder) or from the same
    'Shared Path (If they roll up a shared path then it does over multiple relations/folders/machines).  Once we gather up the files, then we
    '   check for the OverrideOnlyOneRoot indicator and make sure that the files source Root is not one of those believed to be good roots.
    'Next we have, GetFileVersions, this gets the Version List for one file and returns it in an ObservableCollection. Alone this function would
    ' probably fail to work, as we do register for the service to call us back with the Version Detail Data.  This saves the request so that
    'we can send that back with the request.
    'Lastly we will look at the code that extracts the differences of two different versions of the same file.  We may wish to made the versions
    'Read Only (due to Size issues) in the future.
    'In summary, we have the Run Selected File, Override Functions, Code to build the Version List, Code to build the version Differences and
    'finally Code to build the Duplicate File lists (This is probably done once and then we will code to grab the list when it changes).
    'First the RUN code.

    Private Async Function SendRunFromPreview() As Task

        Const cFnName As String = "PreviewForm.SendRunFromPreview"
        Dim hSPI As Integer = cSPI.MELRADEXEnter(cFnName)

        Try

            ' With no job or no status server nothing is sent, and the form stays open with no
            ' message.
            If g_JobIdForJob = Guid.Empty OrElse StatusServer Is Nothing Then
                Exit Try
            End If

            'Build the request, get this back to the Sync process.
            Dim request As New CommandRequest With
            {
                .CommandText = "", .CommandType = CommandRequest.CommandTypes.PreviewRunSync,
                .DBGuid = New Guid(cSyncCommon.GetDatabaseGUID()),
                .FolderId = 0,
                .JobId = g_JobIdForJob,
                .PermissionsGranted = ElvaVo.MELRADEXEnums.PermissionGrantedFlags.None,
                .RelationId = 0,
                .RequestorGroups = SecurityUserGroups
            }

            ' The server reports failure by setting ExData on this same request object rather than
            ' by throwing.
            Await StatusServer.StatusSendCommandAsync(request)

            'If we have an EXData, then something went wrong.
            If request.ExData IsNot Nothing Then
                Dim errData = request.ExData
                g_WPFThemes.DisplayAlert(SPI_Msg(5476) + vbCrLf + errData.Message, Me)
                Exit Try
            End If
            ' Set only after the server accepted the run command, before SyncStatusD is launched.
            m_SyncFired = True

            'Call SyncStatusD to wait for the results.
            Dim args = New StringBuilder(128)
            With args
                .Append("/XP ")
                ' Only one of /S or /R is passed. A non-empty schedule name wins over the relation
                ' name.
                If ScheduleName.Length > 0 Then
                    .Append("/S""")
                    ' Embedded double quotes are doubled so the name stays one quoted argument,
                    ' e.g. My "A" is sent as /S"My ""A""".
                    .Append(Replace(ScheduleName, """", """"""))
                    .Append("""")
                Else
                    .Append("/R""")
                    .Append(Replace(RelationName, """", """"""))
                    .Append("""")
                End If
                ' /TW and /T never appear together; /TW takes precedence when both trace options
                ' are on.
                If paramTraceWrap Then
                    .Append(" /TW")
                ElseIf paramTrace Then
                    .Append(" /T")
                End If
                If Len(cSPI.cMELRADEXLog.LogFolder) > 0 Then
                    .Append(" /P""")
                    .Append(cSPI.cMELRADEXLog.LogFolder)
                    .Append("""")
                End If
                .Append(" /C""")
                .Append(SPIStdBaseWLib.MachineName.LocalMachine.ComputerName)
                .Append("""")
                .Append(" /U""")
                .Append(Environment.UserDomainName & "\" & Environment.UserName)
                .Append("""")

                ' The job GUID uses the default hyphenated format, e.g. /6 followed by 8-4-4-4-12
                ' hex digits.
                .AppendFormat(" /6{0}", g_JobIdForJob.ToString) 'Was 4 using JobId now GUID, not useful
                .AppendFormat(" /2{0}", FolderId)
                .AppendFormat(" /3{0}", ScheduleId)
                .AppendFormat(" /4{0}", RelationId)
                'Add the Status Server Parm so we use the correct Exe
                If (Len(g_paramStatusConnection) <> 0 AndAlso
                    Len(g_paramStatusComputer) <> 0 AndAlso
                    Len(g_paramStatusAccessName) <> 0) Then
                    .AppendFormat(" /5""{0}"" /8""{1}"" /9""{2}"" ", g_paramStatusConnection, Replace(g_paramStatusComputer, """", """"""), Replace(g_paramStatusAccessName, """", """"""))
                End If
            End With

            Dim proc = New System.Diagnostics.Process()
            proc.StartInfo.WorkingDirectory = AppPath
            proc.StartInfo.FileName = "SyncStatusD.exe"
            proc.StartInfo.Arguments = args.ToString()
            proc.StartInfo.ErrorDialog = False
            ' With shell execute the working directory is where the executable is looked up, so
            ' SyncStatusD.exe is expected in AppPath.
            proc.StartInfo.UseShellExecute = True
            proc.StartInfo.Verb = "Open"
            proc.Start()
            ' Logged only after a successful start. If Start throws, the catch reports it and
            ' nothing is logged.
            cSPI.cMELRADEXLog.InsertMsg("FileSyncArgs=" + args.ToString() + vbCrLf + "WorkingDirectory=" + proc.StartInfo.WorkingDirectory, True, True)

            ' The form closes only after the command was accepted and the process started. Any
            ' failure above leaves it open.
            Me.Close()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            ' SPIExit runs on every path, pairing with SPIEnter, including the early Exit Try
            ' cases.
            cSPI.MELRADEXExit(hSPI)
        End Try
    End Function

    'We aren't going to support this for UI
    'ProcessVersionCopy

    Private Async Sub ProcessOverrideRequest(ByVal Action As OverrideMethods, ByVal AlterAllPaths As Boolean, ByVal AskForPaths As Boolean)
        Const cFnName As String = "PreviewForm.ProcessOverrideRequest"
        Dim hSPI As Integer = cSPI.MELRADEXEnter(cFnName)

        Try
            cStatusBarMsg.StatusMsg = SPI_Msg(3570)
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg("Action=" & Action.ToString & ", AlterAllPaths=" & AlterAllPaths.ToString &
               ", AskForPaths=" & AskForPaths.ToString, True, True)
            End If

            'Due to my addition of the override folder function.  We can get: all files all rels all folders (big action)
            ' all files in one rel, all folders same rel, or 1 file in one rel or a whole folder.
            'But every action will be tied to only one root or relation.

            'Get my selected users file, the assure we have one and only one file.  
            'use code similar to OpenVersions.
            Dim fileItem As FilePreviewItem = Nothing
            Dim filesToProcess As System.Collections.ObjectModel.ObservableCollection(Of Object) = Nothing

            Dim selectedNode As TreeNodeItem = Nothing
            Dim nodesToProcess As System.Collections.ObjectModel.ObservableCollection(Of Object) = Nothing

            Dim targetRelId As Integer
            Dim targetFolderId As Long
            Dim targetFileId As Long

            ' A grid selection takes precedence over a tree selection. The relation, folder and
            ' file ids come from the first selected item only.
            If FileGrid.SelectedItems.Count > 0 Then
                filesToProcess = FileGrid.SelectedItems
                fileItem = filesToProcess(0)
                targetRelId = fileItem.RelationId
                targetFolderId = fileItem.FolderId
                targetFileId = fileItem.FileId
            ElseIf NodesTree.SelectedItems.Count > 0 Then
                nodesToProcess = NodesTree.SelectedItems
                selectedNode = nodesToProcess(0)
                targetRelId = selectedNode.RelationId
                targetFolderId = selectedNode.FolderId
                ' A folder node has no single file, so the file id is 0.
                targetFileId = 0
            Else
                g_WPFThemes.DisplayAlert(SPI_Msg(3571) + SPI_Msg(3572), Me)
                Exit Try
            End If

            'Check what we are doing: AllPaths, SamePath.  
            ' - all files all rels all folders (big action)
            ' - 1 rel
            ' - files in 1 folder
            ' - 1 file (or a whole folder) 

            'What else.  Are we just getting a new folder, based on a selected file?

            If AskForPaths Then
                Dim ovrForm As New OverrideForm() With {.Owner = Me}
                ovrForm.DataContext = ovrForm
                ovrForm.Initialize(targetFileId, targetRelId, Action)
                If Not ovrForm.WaitForUser Then
                    Exit Try
                End If
            Else
                'Get DestIDList here.
                OverrideSourcePathId = Guid.Empty
                ' The destination roots are cleared on this path. They are refilled with every
                ' root path of the target relation when AlterAllPaths is set or for Undo; otherwise
                ' they stay empty.
                OverrideDestRootIds.Clear()
                If AlterAllPaths OrElse Action = OverrideMethods.UndoOverride Then
                    OverrideDestRootIds = (From rp In g_RootList
                        Where rp.RelationId = targetRelId
                        Select rp.RootPathId).ToList()
                End If
            End If

            ''Handle a list of files.
            If filesToProcess IsNot Nothing Then
                'Create one context for this method.
                Using dbContext = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                    For Each item In filesToProcess
                        fileItem = item
                        Dim verData As FileVersion = Nothing
                        'if we are using a version selection, then we need to get the data now before we process the item.
                        If Action = OverrideMethods.ArchiveVersion Then
                            Dim verList = Await Me.GetFileVersions(fileItem)

                            If verList.Count = 0 Then
                                g_WPFThemes.DisplayAlert($"No version information returned for {fileItem.FileName}.{vbNewLine}Skipping file.", Nothing, Nothing, WindowStartupLocation.CenterOwner, "Select Versions")
                                Continue For
                            End If
                            If verList IsNot Nothing AndAlso verList.Count Then
                                Dim selectWin As New SelectVersionForm(fileItem.FileName, verList) With {
                                    .Owner = Me
                                }
                                'Display Window, get it back to here, eval for success and file exclude.
                                If Not selectWin.ShowDialog = True Then
                                    ' Cancelling the version dialog aborts the whole batch. Files
                                    ' already overridden stay changed, and the file list is not
                                    ' rebuilt.
                                    Exit Try
                                End If
                                verData = selectWin.SelectedVersion
                                If verData IsNot Nothing Then
                                    ' SkipFile is honoured only when a version was selected in the
                                    ' dialog.
                                    If selectWin.SkipFile Then
                                        Continue For
                                    End If
                                End If
                            End If
                        End If

                        ' A failed override stops the remaining files, but the file list below is
                        ' still rebuilt.
                        If Not OverrideFile(Action, fileItem, verData, dbContext, True) Then
                            Exit For
                        End If
                    Next
                End Using

                ' The refresh uses the relation and folder of the last item reached, which may be
                ' the one that failed.
                Await BuildFileList(fileItem.RelationId, fileItem.FolderId)
                Exit Try
            End If

            ''Handle a list of Nodes.
            If nodesToProcess IsNot Nothing Then
                'Can never get the version of this selected folder.  It has a different ChangeHeaderId for each folder.
                m_SubMethod = SubFolderMethods.Unknown
                For Each item In nodesToProcess
                    selectedNode = item
                    ' A failed folder override stops processing of the remaining nodes.
                    Dim res = Await OverrideFolder(Action, selectedNode, AlterAllPaths, False)
                    If Not res Then
                        Exit For
                    End If

                    ' The list is rebuilt after every node, always for the first node's relation
                    ' and folder.
                    Await BuildFileList(targetRelId, targetFolderId)
                Next
            End If

        Catch ex As Exception
            PreviewAssertNotify(ex)
        Finally
            ' The status text set at the start is reset here on every exit path, including errors
            ' and cancellation.
            cStatusBarMsg.StatusMsg = SPI_Msg(5442)
            cSPI.MELRADEXExit(hSPI)
        End Try
    End Sub

    Private Async Function StartJobLog() As Task
        Const cFnName As String = "PreviewForm.StartJobLog"
        Dim hSPI As Integer = cSPI.MELRADEXEnter(cFnName)

        Dim args As CommandRequest
        Dim cmdEntryId As Integer
        Try
            'Get the Job Status from semaphore made available in Globals
            SyncLock g_LockCurrentStatus
                ' ExecId and the connection info are read under the lock, so both come from the
                ' same status snapshot.
                cmdEntryId = g_CurrentStatus.JobStatus.ExecId
                'Verify CurrentStatus has data from global cache with DB Connection
                'if it lacks the DB Connect, we could mess with calling the Server to get it, expensive, use global cache for later for now.
                If g_CurrentStatus.DBConnectInfo IsNot Nothing AndAlso cmdEntryId <> 0 Then
                    ' The global database settings are overwritten only when the snapshot has both
                    ' connection info and a non-zero ExecId.
                    With g_CurrentStatus.DBConnectInfo
                        g_JetPath = .JetPath
                        g_SQLDBName = .SQLDBName
                        g_SQLDBServerName = .SQLServerName
                        g_SQLFailServer = If(.SQLFailServer, "")
                    End With
                End If
            End SyncLock

            'Get the last value from .ExecId and use it to get the matching Command Detail log, then display the log form.
            If cmdEntryId = 0 OrElse g_CurrentStatus.DBConnectInfo Is Nothing Then
                g_WPFThemes.DisplayAlert(SPI_Msg(5477), Me)
                Exit Try
            End If
            'SyncOutputForm and OpenTracingForm look for a running job
            args = New CommandRequest() With
             {
                .CommandText = m_OutputCmd.ToString(),
                .CommandType = CommandRequest.CommandTypes.SyncOutputMsg,
                .DBGuid = g_DBGuid,
                .FolderId = 0,
                .JobId = g_JobIdForJob,
                .PermissionsGranted = ElvaVo.MELRADEXEnums.PermissionGrantedFlags.None,
                .RelationId = 0,
                .RequestorGroups = SecurityUserGroups
            }
            ' Any send failure or returned ExData clears the permissions. The user then sees the
            ' no-permission alert instead of an error.
            Try
                Await StatusServer.StatusSendCommandAsync(args)

                If args.ExData IsNot Nothing Then
                    args.PermissionsGranted = ElvaVo.MELRADEXEnums.PermissionGrantedFlags.None
                End If
            Catch ex As Exception
                args.PermissionsGranted = ElvaVo.MELRADEXEnums.PermissionGrantedFlags.None
            End Try
            'SO and TO looked for a running job/open status file, pop it up for read only log viewing, seeing
            'the SyncOutputForm and OpenTracingForm Wait for the Sync Instance to close thru SYNC_NAME
            'SO and TO look for File Length 0 to detect starting a new file.  So, do we need to wipe the existing files clear first?
            'What is SO and TO test for a Length of 0?  We can grab the last Semaphore status and get the instance and grab the status. 

            If (args.PermissionsGranted And ElvaVo.MELRADEXEnums.PermissionGrantedFlags.AdminView) Then
                ' The exec id is appended directly to the switch, e.g. ExecId 1234 gives "
                ' /X1234".
                cSyncCommon.ShowJobLog(" /X" & cmdEntryId)
            Else
                g_WPFThemes.DisplayAlert(SPI_Msg(5478), Me)
            End If

        Catch exS As LandaRia.MELRADEXException
            ' SPI exceptions show their own message text. Any other exception goes to the generic
            ' notifier with the same prefix.
            g_WPFThemes.DisplayAlert(SPI_Msg(5479) + LandaRia.MELRADEXException.MELRADEX_ExceptionMessage(exS), Me)
        Catch ex As Exception
            PreviewAssertNotify(ex, SPI_Msg(5479))
        Finally
            cSPI.MELRADEXExit(hSPI)
        End Try

    End Function

End Class
End Namespace
