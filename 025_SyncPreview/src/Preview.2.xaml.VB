Imports System.Collections.ObjectModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Input

Imports LandaRia.MELRADEXBase
Imports ElvaVo.MELRADEXEnums
Imports ZendaTec

Imports SyncSQLDBLib.CSyncSQLDB
Imports SyncCommonLib.modWindowsAPI.SyncConstants
Imports WelreRix

Namespace SyncPreview
Partial Public Class SyncPreview
    Inherits Telerik.Windows.Controls.RadRibbonWindow

#Region "Overrides"

    Private Function MatchesOverrideSourceRoot(ByVal p As SyncSQLDBLib.Preview) As Boolean
        Return p.DestRootId = OverrideSourcePathId OrElse
            p.OrigDestRootId = OverrideSourcePathId
    End Function

#End Region '//Overrides

#Region "Handle Browse Folder"

    Private Async Function SendBrowseCommand(ByVal FolderToBrowse As TreeNodeItem) As Task

        Dim enter As Integer

        Try
            enter = cSPI.MELRADEXEnter("PreviewForm.SendBrowseCommand")
            Dim CommandRequest As New CommandRequest
            Dim cmdInfo = CommandRequest
            cmdInfo.CommandType = CommandRequest.CommandTypes.BrowseRequest
            cmdInfo.ProgramType = MELRADEXProgramIds.Preview
            cmdInfo.PermissionsGranted = PermissionGrantedFlags.None
            cmdInfo.RequestorGroups = SecurityUserGroups
            cmdInfo.DBGuid = New Guid(cSyncCommon.GetDatabaseGUID(False))
            cmdInfo.JobId = g_JobIdForJob
            cmdInfo.RelationId = FolderToBrowse.RelationId
            cmdInfo.ScheduleId = ScheduleId
            cmdInfo.NodeId = CInt(FolderToBrowse.FolderId)
            cmdInfo.FileName = FolderToBrowse.SubFolderPath

            Do
                Await ServiceSet.LocalServiceItem.StatusSendCommandAsync(CommandRequest)

                If CommandRequest.ExData IsNot Nothing Then
                    Dim spix As LandaRia.MELRADEXException = CommandRequest.ExData.CreateMELRADEXException(cSPI)
                    spix.AddMessagePrefix(SPI_Msg(5480))
                    cSPIW.SPI_LogEvent(LandaRia.MELRADEXException.MELRADEX_ExceptionMessage(spix), EventLogEntryType.Warning, 0)
                    g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(5481) & "{0}", spix.ToString), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                    Exit Do
                Else
                    If Thread.CurrentThread Is Dispatcher.Thread Then
                        ProcessReturnedBrowseInfo(CommandRequest)
                    Else
                        Me.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal,
                                             New BrowseResultDelegate(Sub() ProcessReturnedBrowseInfo(CommandRequest)))
                    End If
                End If

                If (CommandRequest.Flags And CommandRequest.FlagIds.Pending) = CommandRequest.FlagIds.Pending Then
                    Continue Do
                Else
                    Exit Do
                End If
            Loop

        Catch ex As System.Exception
            PreviewAssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            SetBusyIndicator(False, False)
            cSPI.MELRADEXExit(enter)
        End Try

    End Function

    Private Async Sub BrowseFolderCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)

        Try
            If NodesTree.SelectedItem Is Nothing Then Exit Sub

            Dim SelectedNode As TreeNodeItem = CType(NodesTree.SelectedItem, TreeNodeItem)
            SetBusyIndicator(True, False)
            Await SendBrowseCommand(SelectedNode)

        Catch ex As System.Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try

    End Sub

#End Region '//Handle browse folder

#Region "Get File Versions"

    Private Async Function GetFileVersions(SelectedPreviewItem As FilePreviewItem) As Task(Of ObservableCollection(Of FileVersion))

        Dim Results = New ObservableCollection(Of FileVersion)
        Dim enter As Integer

        Try
            enter = cSPI.MELRADEXEnter("PreviewForm.GetFileVersions")

            Dim CommandRequest As New CommandRequest
            With CommandRequest
                .CommandType = CommandRequest.CommandTypes.ReadFileVersions
                .ProgramType = MELRADEXProgramIds.Preview
                .PermissionsGranted = PermissionGrantedFlags.ActionWrite
                .RequestorGroups = SecurityUserGroups
                .DBGuid = New Guid(cSyncCommon.GetDatabaseGUID(False))
                .JobId = g_JobIdForJob
                .RelationId = SelectedPreviewItem.RelationId
                .NodeId = CInt(SelectedPreviewItem.FolderId)
                .FileName = SelectedPreviewItem.SubFolder & SelectedPreviewItem.FileName
            End With

            Do
                Await ServiceSet.LocalServiceItem.StatusSendCommandAsync(CommandRequest)

                If CommandRequest.ExData IsNot Nothing Then
                    ' the current exception
                    Dim spix As LandaRia.MELRADEXException = CommandRequest.ExData.CreateMELRADEXException(cSPI)
                    spix.AddMessagePrefix(SPI_Msg(5480))
                    cSPIW.SPI_LogEvent(LandaRia.MELRADEXException.MELRADEX_ExceptionMessage(spix), EventLogEntryType.Warning, 0)
                    g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(5482) & "{0}", spix.ToString), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                    Exit Do
                End If

                If CommandRequest.FileVerisons IsNot Nothing Then
                    For Each info As FileVersion In CommandRequest.FileVerisons
                        Results.Add(info)
                    Next
                End If

                If (CommandRequest.Flags And CommandRequest.FlagIds.Pending) = CommandRequest.FlagIds.Pending Then
                    Continue Do
                Else
                    Exit Do
                End If
            Loop

        Catch ex As System.Exception
            PreviewAssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cSPI.MELRADEXExit(enter)
        End Try

        Return Results

    End Function

#End Region '//Get File Versions

End Class
End Namespace
