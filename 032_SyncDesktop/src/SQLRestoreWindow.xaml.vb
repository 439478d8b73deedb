' Code-behind for a WPF window that edits and runs the SQL restore job held in the SQLRestoreItem
' given to the constructor, which becomes the DataContext. The item's own property tabs fill the
' tab control. Leaving a tab validates that tab and blocks the switch while errors remain, and
' entering a tab picks the help topic. Running the job validates again and then queues
' RestoreDatabase on a thread pool thread. Cancelling sets the item's CancelRestore flag after the
' user confirms.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports Telerik.Windows.Controls
Imports GalbeTec
Imports ElvaVo
Namespace SyncDesktop
Public Class SQLRestoreWindow

    Private m_ServerSet As Boolean = False
    Private m_DatabaseSet As Boolean = True
    Private m_FilesSet As Boolean = True

#Region "Properties"
    ''' <summary>
    ''' Set by TabControl_SelectionChanged and read by Help_Click, so it stays Nothing until a tab
    ''' has been selected.
    ''' </summary>
    Public Property HelpTopicId As String

#End Region

#Region "Busy Handlers"
    ''' <summary>
    ''' Runs when a binding pushes a new value into tbBusy, so the busy overlay shows while the
    ''' message has text and hides once it is empty; any exception is swallowed.
    ''' </summary>
    Private Sub BusyMessage_Updated(sender As Object, e As System.Windows.Data.DataTransferEventArgs)
        Try
            If (Not String.IsNullOrEmpty(tbBusy.Text)) AndAlso (Not BusyIndicator.IsBusy) Then
                BusyIndicator.IsBusy = True
            ElseIf String.IsNullOrEmpty(tbBusy.Text) AndAlso BusyIndicator.IsBusy Then
                BusyIndicator.IsBusy = False
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region
#Region "Restore Job Now"

    Private Sub RunJobNowCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Starts as False so the command stays disabled when there is no DataContext or the cast
        ' fails.
        e.CanExecute = False
        Try
            If DataContext IsNot Nothing Then
                Dim CurrentItem As SQLRestoreItem = DirectCast(DataContext, SQLRestoreItem)
                ' This only reads errors left by earlier validation and does not validate again.
                e.CanExecute = Not CurrentItem.HasErrors
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try
    End Sub

    Private Sub RunJobNowCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            Dim CurrentItem As SQLRestoreItem = DirectCast(DataContext, SQLRestoreItem)
            ' Validates with UIPropertyTabs.None rather than a single tab, so the error check
            ' below does not depend on which tab is open.
            CurrentItem.ValidateInput(TreeObjectItem.UIPropertyTabs.None)
            If CurrentItem.HasErrors Then
                g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(6260) & vbNewLine & "{0}", CurrentItem.Error))
            Else
                ' The restore runs off the UI thread, so this Try does not catch its exceptions
                ' and the window stays responsive meanwhile.
                System.Threading.ThreadPool.QueueUserWorkItem(AddressOf CurrentItem.RestoreDatabase)
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try
    End Sub

    Private Sub CancelJobCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        If (DataContext IsNot Nothing) AndAlso g_WPFThemes.DisplayConfirm(String.Format(SPI_Msg(6064)), Me) Then
            ' The property is looked up by name at runtime, so any DataContext type with a
            ' writable Boolean CancelRestore works here.
            Dim CancelProperty = DataContext.GetType().GetProperty("CancelRestore")
            CancelProperty.SetValue(DataContext, True)
        End If
    End Sub


    Private Sub CancelJobCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Always enabled; Executed itself checks for a DataContext and asks for confirmation.
        e.CanExecute = True
    End Sub

#End Region


    Public Sub New(RestoreItem As SQLRestoreItem)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        For Each PropTab In RestoreItem.GetPropetyTabs
            ' Copies the tab control's foreground so the added tabs match it.
            PropTab.Foreground = Me.TabControl.Foreground
            Me.TabControl.Items.Add(PropTab)
        Next
        g_WPFThemes.SetWindowToTheme(Me)
        g_WPFThemes.SetRadGridviewTheme(Me.gridStatus)
        g_WPFThemes.SetRadTabTheme(Me.TabControl)
        Me.DataContext = RestoreItem
    End Sub

    Private Sub TabControl_PreviewSelectionChanged(sender As Object, e As RadSelectionChangedEventArgs) Handles TabControl.PreviewSelectionChanged
        Try
            If DataContext IsNot Nothing Then
                Dim CurrentItem As SQLRestoreItem = DirectCast(DataContext, SQLRestoreItem)
                If e.RemovedItems.Count <> 0 Then
                    ' Uid is split on "|" and its second part names the tab; unlike
                    ' SelectionChanged, the match here is case-sensitive.
                    Select Case DirectCast(e.RemovedItems.Item(0), RadTabItem).Uid.Split("|"c)(1)
                        Case "tabsqlserver"
                            CurrentItem.ValidateInput(TreeObjectItem.UIPropertyTabs.SQLServer)
                        Case "tabsqldatabase"
                            CurrentItem.ValidateInput(TreeObjectItem.UIPropertyTabs.SQLDatabase)
                        Case "tabsqlbackupfiles"
                            CurrentItem.ValidateInput(TreeObjectItem.UIPropertyTabs.SQLBackupFiles)
                        Case "tabsqlrestoreoptions"
                            CurrentItem.ValidateInput(TreeObjectItem.UIPropertyTabs.SQLRestoreOptions)
                    End Select
                End If
                ' Checked even when no tab was removed or its name matched no case, so errors from
                ' earlier validation still block the switch; Handled cancels the selection.
                If CurrentItem.HasErrors Then
                    g_WPFThemes.DisplayAlert(SPI_Msg(6065) & SPI_Msg(6066), Me)
                    e.Handled = True
                End If
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try
    End Sub

    Private Sub SQLRestoreWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        g_WPFThemes.SetWindowToTheme(Me)
        g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing,  , )
        g_WPFThemes.SetPanelToTheme(panelBusy, Nothing, Nothing, Nothing,  , )
        ' Refreshes the backup file list once the window has loaded.
        DirectCast(DataContext, SQLRestoreItem).ReloadFilesToRestore()
        ' Clearing SizeToContent after the first layout lets the user resize freely instead of the
        ' window tracking its content.
        Me.ClearValue(Window.SizeToContentProperty)
    End Sub

    Private Sub Help_Click(sender As Object, e As ExecutedRoutedEventArgs)
        cSyncCommon.DisplayHelpTopic(HelpTopicId)
    End Sub

    Private Sub TabControl_SelectionChanged(sender As Object, e As RadSelectionChangedEventArgs) Handles TabControl.SelectionChanged
        Try
            If e.AddedItems.Count = 0 Then
                Return
            End If
            ' Lowercased before matching, and an unknown tab name keeps the previous help topic.
            Select Case DirectCast(e.AddedItems.Item(0), RadTabItem).Uid.Split("|"c)(1).ToLower()
                Case "tabsqlserver"
                    HelpTopicId = "425"
                Case "tabsqldatabase"
                    HelpTopicId = "426"
                Case "tabsqlrestorefilemaps"
                    HelpTopicId = "429"
                Case "tabsqlrestoreoptions"
                    HelpTopicId = "428"
                Case "tabsqlbackupfiles"
                    HelpTopicId = "427"
            End Select

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try
    End Sub

    Private Sub SQLRestoreWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles MyBase.SizeChanged
        ' Runs on every size change so the window stays within the screen.
        WPFScreen.FitOntoScreen(Me, e)
    End Sub

End Class
End Namespace
