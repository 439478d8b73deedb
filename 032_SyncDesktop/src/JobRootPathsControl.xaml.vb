' Code-behind for a WPF control that shows a grid (rgvRootPaths) of RootPathItem rows bound to a
' RootPathSet held in DataContext. The add, edit and delete commands and the cell double-click all
' hand the selected or clicked row to the RootPathSet, which does the actual work. Per-row buttons
' find their RootPathItem through the DataContext of the cell or row above them. The connection
' test checks the path on the UI thread, then runs the slow test on a background task. Each traced
' handler pairs cSPI.MELRADEXEnter with MELRADEXExit in its Finally block.
Imports WelreRix
Imports QuaroTo
Imports SPISqlLib
Imports LandaRia
Imports ElvaVo
Imports ElvaVo.MELRADEXEnums
Imports SPIStdInterfaces
Imports System.IO
Imports System.Windows
Imports System.Windows.Shell
Imports System.Windows.Threading
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.Navigation
Imports GalbeTec
Imports System.Windows.Input
Imports System.Windows.Controls
Imports Telerik.Windows.Controls.ScheduleView
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.Data
Imports sTimer = System.Threading.Timer
Imports System.Threading.Tasks

Namespace SyncDesktop
Public Class JobRootPathsControl

#Region "Private Data"
    ''' <summary>
    ''' Prefixes the source label passed to cSPI.MELRADEXEnter, giving labels such as
    ''' "JobRootPathsControl.btnTestConnection_Click".
    ''' </summary>
    Const ModuleName As String = "JobRootPathsControl"
    ''' <summary>
    ''' Loaded can fire again each time the control re-enters the visual tree, so this flag makes
    ''' theming run only once per instance.
    ''' </summary>
    Dim m_ControlLoaded As Boolean = False
#End Region

#Region "Private Sub LoadControl"
    Private Sub JobRootPathsControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Not m_ControlLoaded Then
            Globals.g_WPFThemes.SetControlToTheme(Me)
            Globals.g_WPFThemes.SetPanelToTheme(panelPage)
            m_ControlLoaded = True
        End If
    End Sub
#End Region

#Region "Sub AddCommand_Executed"
    ''' <summary>
    ''' Adding needs no selection; the new root is created entirely by RootPathSet.AddNewRoot.
    ''' </summary>
    Private Sub AddCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            If DataContext Is Nothing Then Exit Sub
            Dim RootSet As RootPathSet = DataContext
            RootSet.AddNewRoot()
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex,Me)
        End Try
    End Sub
#End Region

#Region "EditCommand_Executed"
    ''' <summary>
    ''' Enables Edit only when the grid field is set and a row is selected, which matches the guards
    ''' in EditCommand_Executed.
    ''' </summary>
    Private Sub EditCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        If rgvRootPaths IsNot Nothing AndAlso rgvRootPaths.SelectedItem IsNot Nothing Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub
    Private Sub EditCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            If DataContext Is Nothing Then Exit Sub
            If rgvRootPaths.SelectedItem Is Nothing Then Exit Sub
            Dim RootItem As RootPathItem = rgvRootPaths.SelectedItem
            Dim RootSet As RootPathSet = DataContext

            RootSet.EditRootPath(RootItem)
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex,Me)
        End Try
    End Sub
#End Region

#Region "DeleteCommand_Executed"
    ''' <summary>
    ''' Deletion goes through the set rather than the item, so the set is the one that removes the
    ''' row from its own collection.
    ''' </summary>
    Private Sub DeleteCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            If DataContext Is Nothing Then Exit Sub
            If rgvRootPaths.SelectedItem Is Nothing Then Exit Sub
            Dim RootItem As RootPathItem = rgvRootPaths.SelectedItem
            Dim RootSet As RootPathSet = DataContext

            RootSet.DeleteRootPath(RootItem)
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex,Me)
        End Try
    End Sub
    ''' <summary>
    ''' Even with a row selected, Delete stays disabled while the set's job status is Running or
    ''' RunReady. For example, a selected row under a Running job gives CanExecute = False.
    ''' </summary>
    Private Sub DeleteCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        If rgvRootPaths IsNot Nothing AndAlso rgvRootPaths.SelectedItem IsNot Nothing Then
            Dim RootSet As RootPathSet = DataContext
            If RootSet.JobStatus = JobObjectStatus.Running OrElse
                RootSet.JobStatus = JobObjectStatus.RunReady Then
                e.CanExecute = False
             Else
                e.CanExecute = True
             End If
        Else
            e.CanExecute = False
        End If
    End Sub
#End Region

#Region "rgvRootPaths_MouseDoubleClick"
    ''' <summary>
    ''' Walks up from the clicked element to its cell and row. Clicks that have no GridViewCell
    ''' ancestor, such as on a header, do nothing, and so do clicks in any column other than
    ''' colAgent or colRootPath.
    ''' </summary>
    Private Sub rgvRootPaths_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles rgvRootPaths.MouseDoubleClick
        Dim sSource As String
        Dim JEB As Integer
        Try
            sSource = ModuleName & ".rgvRootPaths_MouseDoubleClick"
            JEB = cSPI.MELRADEXEnter(sSource)
            Dim FE As FrameworkElement = e.OriginalSource
            If (FE IsNot Nothing)
                Dim Cell As GridViewCell = ParentOfTypeExtensions.ParentOfType(Of GridViewCell)(FE)
                If Cell Is Nothing Then Exit Sub
                If Not (Cell.Column.Name = "colAgent" OrElse Cell.Column.Name = "colRootPath") Then Exit Sub
                Dim Row As GridViewRow = ParentOfTypeExtensions.ParentOfType(Of GridViewRow)(FE)
                If DataContext Is Nothing Then Exit Sub
                If Row Is Nothing Then Exit Sub
                If Row.DataContext Is Nothing Then Exit Sub
                Dim RootSet As RootPathSet = DataContext
                ' CType throws if the row's data is not a RootPathItem; the Catch below turns that
                ' into a DebugNotify instead of a crash.
                Dim RootItem As RootPathItem = CType(Row.DataContext, RootPathItem)
                RootSet.EditRootPath(RootItem)
            End If
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex,Me)
        Finally
            cSPI.MELRADEXExit(JEB)
        End Try
    End Sub
#End Region

#Region "btnTestConnection_Click"
    ''' <summary>
    ''' The button's direct Parent is taken as the GridViewCell, and its DataContext is the row's
    ''' item. FTP-style paths and paths containing two percent signs are rejected with an alert
    ''' before any test starts. The trace covers only starting the task, not the test itself.
    ''' </summary>
    Private Sub btnTestConnection_Click(sender As Object, e As RoutedEventArgs)
        Dim sSource As String
        Dim JEB As Integer
        Try
            sSource = ModuleName & ".btnTestConnection_Click"
            JEB = cSPI.MELRADEXEnter(sSource)

            Dim CellPanel As Telerik.Windows.Controls.GridView.GridViewCell = CType(e.OriginalSource, RadButton).Parent
            Dim RootItem As RootPathItem = CellPanel.DataContext
            Dim UCPath As String = RootItem.ObjectName.ToUpperInvariant
            If UCPath.StartsWith("FTP://") OrElse UCPath.StartsWith("SFTP://") OrElse UCPath.StartsWith("FTPS://") Then
                Globals.DisplayAlert(SPI_Msg(6391), Width:=400)
                Exit Sub
            ElseIf RootItem.ObjectName Like "*%*%*" Then
                Globals.DisplayAlert(SPI_Msg(6392), Width:=400)
                Exit Sub
            End If
            Dim RootSet As RootPathSet = DataContext
            ' The lambda captures RootItem and RootSet, so the worker uses the row and set as they
            ' were when the button was clicked.
            Task.Factory.StartNew(Sub() TestRootPath(RootItem, RootSet))
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex,Me)
        Finally
            cSPI.MELRADEXExit(JEB)
        End Try
    End Sub
#End Region

#Region "TestRootPath"
    ''' <summary>
    ''' Runs on a task thread. It looks up the agent and server entries by the item's AgentId and
    ''' ServerId, and RootSet.ValidatePath must succeed before the servers are touched. On success
    ''' it refreshes server info, binds the running server to the agent's ComService, verifies the
    ''' license, and then reports the OS name and machine type.
    ''' </summary>
    Private Sub TestRootPath(RootPathItem As RootPathItem, RootSet As RootPathSet)

        Dim sSource As String

        Dim JEB As Integer

        Try


            sSource = ModuleName & ".TestRootPath"

            JEB = cSPI.MELRADEXEnter(sSource)


            g_MainWindow.DesktopBusyStart(SPI_Msg(6393))
            Dim SPIEx As MELRADEXException = Nothing

            Dim ComSvr As MELRADEXServerItem = Globals.ServerSet(RootPathItem.AgentId)
            Dim RunningSvr As MELRADEXServerItem = Globals.ServerSet(RootPathItem.ServerId)
            ' A failure that comes with an exception shows a formatted alert; a failure without
            ' one ends quietly.
            If Not RootSet.ValidatePath(RootPathItem, SPIEx) Then
                If SPIEx IsNot Nothing Then
                    Dim ErrorText As String = String.Format(SPI_Msg(6394), ComSvr.ComService.DisplayName(), RootPathItem.ObjectName) & vbCrLf & vbCrLf & MELRADEXException.MELRADEX_ExceptionMessage(SPIEx)
                    Globals.DisplayAlert(ErrorText, Me,Width:=400)
                End If
                Exit Sub
            End If
            ' Server info is refreshed and the server is bound to the agent's service before the
            ' license check and before OperSysName and IsServer are read for the message.
            RunningSvr.ForceNewServerInfo()
            RunningSvr.UseServer(ComSvr.ComService)
            Globals.cSyncLicense.VerifyLicense(True, True)
            Dim Msg As String = $"Successfully connected to '{ComSvr.ComService.DisplayName()}' and verified that '{RootPathItem.ObjectName}' exists. " & vbCrLf & vbCrLf &
                RunningSvr.OperSysName & vbCrLf &
                $"Machine Type={If(RunningSvr.IsServer, "Server", "Workstation")}"
            Globals.DisplayAlert(Msg, Me, Width:=400)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex,Me)
        Finally
            ' The Finally block ends the busy indicator on every path, including the early exit
            ' after failed validation, and calls ThreadRelease because this method runs on its own
            ' task thread.
            g_MainWindow.DesktopBusyEnd()
            cSPI.MELRADEXExit(JEB)
            cSPI.ThreadRelease()
        End Try

    End Sub


#End Region

#Region "btnEditBackupRoot_Click"
    ''' <summary>
    ''' Unlike the test button, this walks up to the enclosing GridViewRow rather than relying on
    ''' the button's direct parent. The item edits its own backup root.
    ''' </summary>
    Private Sub btnEditBackupRoot_Click(sender As Object, e As RoutedEventArgs)
        Dim sSource As String
        Dim JEB As Integer
        Try
            sSource = ModuleName & ".btnEditBackupRoot_Click"
            JEB = cSPI.MELRADEXEnter(sSource)

            Dim CellPanel As Telerik.Windows.Controls.GridView.GridViewRow = ParentOfTypeExtensions.ParentOfType(Of GridViewRow)(CType(e.OriginalSource, RadButton))
            Dim RootItem As RootPathItem = CellPanel.DataContext
            RootItem.AddOrEditBackupRoot()

        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex,Me)
        Finally
            cSPI.MELRADEXExit(JEB)
        End Try
    End Sub

#End Region

#Region "btnRemoveBackupRoot_Click"
    ''' <summary>
    ''' Asks for confirmation and shows the current backup path; declining leaves the item
    ''' unchanged. Exceptions here go to SPI_AssertNotify rather than DebugNotify.
    ''' </summary>
    Private Sub btnRemoveBackupRoot_Click(sender As Object, e As RoutedEventArgs)
        Dim sSource As String
        Dim JEB As Integer

        Try

            sSource = ModuleName & ".btnRemoveBackupRoot_Click"
            JEB = cSPI.MELRADEXEnter(sSource)
            Dim CellPanel As Telerik.Windows.Controls.GridView.GridViewRow = ParentOfTypeExtensions.ParentOfType(Of GridViewRow)(CType(e.OriginalSource, RadButton))
            Dim RootItem As RootPathItem = CellPanel.DataContext
            If Not Globals.g_WPFThemes.DisplayConfirm("Are you sure you want to delete this Backup Root Path? " & vbCrLf & "Backup Path=" & RootItem.BackupRootPath.ObjectName & vbCrLf & vbCrLf &
                                                      "If you continue, the reference to the backup folder will be removed, but the data in the folder will not be altered. ", Me) Then Exit Sub

            RootItem.DeleteBackupRoot()

        Catch ex As Exception
            SPI_AssertNotify(ex)
        Finally
            cSPI.MELRADEXExit(JEB)
        End Try
    End Sub
#End Region

End Class
End Namespace
