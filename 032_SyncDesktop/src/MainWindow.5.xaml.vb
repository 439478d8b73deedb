' Handles the main window's ribbon commands and tab switching, and passes tree and sync-object
' work to the ctlSureSyncUI control. When a ribbon tab is selected, pending edits on the selected
' tree item are resolved first. The handler then shows either the licensed view or an unlicensed
' panel, and reloads desktop folders only when the tab type really changes. The chosen tab name is
' stored per logon id through cSyncDBAccess and restored by SelectSavedRibbonTab. BusyTaskMessage
' drives the busy indicator and disables the window while it is non-empty, switching to the
' dispatcher thread when set from a background task such as CheckForUpdates.
Imports System.Windows.Input

Imports Microsoft.VisualBasic.ApplicationServices
Imports SPIEnumsLib = ElvaVo.MELRADEXEnums
Imports SPIExceptions = LandaRia.MELRADEXException
Imports MELRADEXEnums = LandaRia.MELRADEXBase.EnterExitTraceLevels

Imports System.ServiceProcess

Imports System.IO.Path
Imports System.Runtime.CompilerServices

Imports SyncCommonLib
Imports SyncObjSecurityLib
Imports SyncSQLDBLib
Imports ValriRiaLib
Imports SPISqlLib
Imports GalbeTec
Imports System.Windows

Namespace SyncDesktop

    Partial Public Class MainWindow
        Inherits Telerik.Windows.Controls.RadRibbonWindow

#Region "Properties"

#End Region

#Region "Controls"

#End Region

#Region "Commands"

        ''' <summary>
        ''' Deletes the selected sync object through the UI control. The value returned by
        ''' MELRADEXEnter is passed to MELRADEXExit in Finally, so the exit trace runs even when the
        ''' delete throws; if Enter itself throws, iReturn is still 0 when it reaches Exit.
        ''' </summary>
        Private Sub btnDelete_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)

            Const ThisMethod As String = "MainWindow.btnDelete_Executed"

            Dim iReturn As Integer

            Try
                iReturn = cSPI.MELRADEXEnter(ThisMethod, MELRADEXEnums.Normal)

                If ctlSureSyncUI IsNot Nothing Then
                    ctlSureSyncUI.DeleteSyncObject()
                End If

            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Me, "", "")

            Finally
                cSPI.MELRADEXExit(iReturn)
            End Try

        End Sub

        Private Sub ribbonBar_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles ribbonBar.SelectionChanged
            Dim tab As Telerik.Windows.Controls.RadRibbonTab
            ' Captured before the branches below reassign g_SelectedRibbonTab, so it keeps the
            ' previous tab type. That value is used to save the old tree node and to tell whether
            ' the tab type really changed.
            Dim CurrentTab As SelectedTabType = g_SelectedRibbonTab

            Try

                ' Selection changes raised before the UI control has loaded are ignored, and
                ' nothing is saved or reloaded for them.
                If Not ctlSureSyncUI.IsLoaded Then Exit Sub

                ' A non-empty message turns on the busy indicator and disables the window. Finally
                ' resets it to "", so the window is enabled again on every exit path, including
                ' each early Exit Sub.
                BusyTaskMessage = SPI_Msg(6009)

                tab = CType(e.Source, Telerik.Windows.Controls.RadRibbonView).SelectedTab

                If ctlSureSyncUI IsNot Nothing Then
                    If ctlSureSyncUI.treeObjects.SelectedItem IsNot Nothing Then
                        Dim objTreeItem As TreeObjectItem = CType(ctlSureSyncUI.treeObjects.SelectedItem, TreeObjectItem)

                        ' Pending edits on the selected tree item must be settled before the tab
                        ' switch reloads the tree. The confirm result decides whether they are
                        ' applied or cancelled, so no unsaved change carries over to the new tab.
                        If objTreeItem.HasChanges Then

                            If g_WPFThemes.DisplayConfirm(SPI_Msg(807) & SPI_Msg(808),
                                                         Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True) Then

                                objTreeItem.ApplyUpdates(Nothing)

                            Else

                                objTreeItem.CancelUpdates()
                            End If
                        End If

                    End If
                End If

                ' When no tab is selected, the control is hidden and both saving and reloading are
                ' skipped. m_CurrentTab keeps its old value in that case.
                If tab Is Nothing Then
                    ctlSureSyncUI.Visibility = Visibility.Hidden
                    Exit Sub
                Else
                    ctlSureSyncUI.Visibility = Visibility.Visible

                    If tab.Name = "tabSQLProtection" Then

                        g_SelectedRibbonTab = MainWindow.SelectedTabType.SQLProtection

                        g_HelpTopicId = "400"

                        ' The SQL protection tab is gated here on the SureSync license flag, the
                        ' same flag the SureSync branch checks.
                        If g_IsLicensedForSuresync Then

                            ctlSureSyncUI.Visibility = Visibility.Visible
                            grpUnlicensed.Visibility = Visibility.Collapsed
                            CType(ctlSureSyncUI, SureSyncUI).PropControl.Visibility = Visibility.Visible
                            rgrpSQLRun.IsEnabled = True
                        Else
                            ' Unlicensed path: it shows the explanatory panel, saves the previous
                            ' tab's tree node and empties the desktop folder collection. It then
                            ' exits before the reload block below, so no folders are loaded for
                            ' this tab.
                            UnlicensedText.Text = $"{SPI_Msg(6012)}{SPI_Msg(6011)}{vbCrLf}{vbCrLf}{SPI_Msg(6406)}"
                            ctlSureSyncUI.Visibility = Visibility.Collapsed
                            grpUnlicensed.Visibility = Visibility.Visible
                            rgrpRunning.IsEnabled = False

                            ctlSureSyncUI.SaveSelectedTreeNode(CurrentTab)

                            ctlSureSyncUI.DesktopFoldersSet.DesktopFoldersCollection.Clear()

                            Exit Sub

                        End If

                    ElseIf tab.Name = "tabSureSync" Then

                        g_SelectedRibbonTab = MainWindow.SelectedTabType.SureSync

                        g_HelpTopicId = ""

                        If g_IsLicensedForSuresync Then

                            ctlSureSyncUI.Visibility = Visibility.Visible
                            grpUnlicensed.Visibility = Visibility.Collapsed
                            CType(ctlSureSyncUI, SureSyncUI).PropControl.Visibility = Visibility.Visible
                            rgrpRunning.IsEnabled = True
                        Else
                            UnlicensedText.Text = $"{SPI_Msg(6012)}{SPI_Msg(6011)}{vbCrLf}{vbCrLf}{SPI_Msg(6406)}"
                            ctlSureSyncUI.Visibility = Visibility.Collapsed
                            grpUnlicensed.Visibility = Visibility.Visible
                            rgrpRunning.IsEnabled = False

                            ctlSureSyncUI.SaveSelectedTreeNode(CurrentTab)

                            ctlSureSyncUI.DesktopFoldersSet.DesktopFoldersCollection.Clear()

                            Exit Sub

                        End If

                    End If

                    ' Reloads on the first selection (m_CurrentTab is still Nothing) or when the
                    ' tab type differs from the previous one; selecting the same tab type again
                    ' keeps the current tree. The order matters: save the old node under
                    ' CurrentTab, load folders for the new type, then reselect the node saved for
                    ' that type.
                    If m_CurrentTab Is Nothing OrElse (g_SelectedRibbonTab <> CurrentTab) Then

                        'Save the tree node of the previous ribbon tab when the user clicks on a new tab
                        ctlSureSyncUI.SaveSelectedTreeNode(CurrentTab)

                        ctlSureSyncUI.LoadDesktopFolders(g_SelectedRibbonTab)

                        ctlSureSyncUI.SelectSavedTreeNode()

                    End If

                    m_CurrentTab = tab

                End If

            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Me, "", "")

            Finally

                BusyTaskMessage = ""

            End Try

        End Sub

        ''' <summary>
        ''' Stores the selected tab's name under "RibbonTabKey." followed by the logon id, so each
        ''' logon restores its own tab. Nothing is saved when no ribbon item is selected, or when
        ''' the current tab type lacks its license, so an unlicensed tab is never remembered.
        ''' </summary>
        Public Sub SaveSelectedRibbonTab()
            Try

                If ribbonBar.SelectedItem Is Nothing Then
                    Exit Sub
                End If

                If g_SelectedRibbonTab = SelectedTabType.SyncEndpoint Then

                    If Not g_IsLicensedForSyncEndpoint Then
                        Exit Sub
                    End If

                End If
                If g_SelectedRibbonTab = SelectedTabType.SQLProtection Then

                    ' The SQL protection tab counts as licensed when either the SQL or the
                    ' SureSync license is present.
                    If Not g_IsLicensedForSQL AndAlso Not g_IsLicensedForSuresync Then
                        Exit Sub
                    End If

                End If

                If g_SelectedRibbonTab = SelectedTabType.SureSync Then

                    If Not g_IsLicensedForSuresync Then
                        Exit Sub
                    End If

                End If

                cSyncDBAccess.ControlValueSet($"RibbonTabKey.{cSPI.SPI_GetLogonId()}", CType(CType(ribbonBar.SelectedItem, Telerik.Windows.Controls.RadRibbonTab).Name, String))

            Catch ex As System.Data.DBConcurrencyException
                SPI_AssertErrAttach(ex, "", "")

            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Me, "", "")

            End Try
        End Sub

        ''' <summary>
        ''' Restores the tab saved by SaveSelectedRibbonTab. Known tab names are selected directly;
        ''' otherwise it falls back to the first licensed product in the order SureSync, SQL,
        ''' SyncEndpoint, and to SureSync when none is licensed. Setting IsSelected leads into the
        ''' ribbon selection handling above.
        ''' </summary>
        Private Sub SelectSavedRibbonTab()
            Try
                Dim SavedTabName As String = ""

                SavedTabName = cSyncDBAccess.ControlValueGet($"RibbonTabKey.{cSPI.SPI_GetLogonId()}", SavedTabName)

                If SavedTabName = "tabSureSync" Then

                    tabSureSync.IsSelected = True

                ElseIf SavedTabName = "tabSQLProtection" Then

                    tabSQLProtection.IsSelected = True

                ElseIf SavedTabName = "tabSyncEndpoint" Then

                    tabSyncEndpoint.IsSelected = True
                ElseIf g_IsLicensedForSuresync Then
                    tabSureSync.IsSelected = True
                ElseIf g_IsLicensedForSQL Then
                    tabSQLProtection.IsSelected = True
                ElseIf g_IsLicensedForSyncEndpoint Then
                    tabSyncEndpoint.IsSelected = True
                Else
                    tabSureSync.IsSelected = True
                End If
            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Me, "", "")

            End Try
        End Sub

        '''
        ''' <summary>
        ''' Sets the BusyTaskMessage property
        ''' </summary>
        '''
        Property BusyTaskMessage() As String
            Get
                Return _BusyTaskMessage
            End Get
            Set(ByVal value As String)

                ' An equal value returns early, so setting the same message again is not logged,
                ' raises no change notification and pumps no messages.
                If value = _BusyTaskMessage Then
                    Exit Property
                End If

                ' On a non-UI thread, such as the task started by btnCkUpdates_Click, the update
                ' is queued with BeginInvoke and the setter returns at once. The field and the
                ' indicator therefore change later, after the caller has moved on, and the
                ' equality check above compares against the field as it stood before the queued
                ' update.
                If Not Dispatcher.CheckAccess Then
                    Me.Dispatcher.BeginInvoke(
                        Sub()
                            _BusyTaskMessage = value

                            If cSPI.cMELRADEXLog.LogIsActive Then
                                cSPI.cMELRADEXLog.InsertMsg($"BusyTaskMessage: {_BusyTaskMessage}", True)
                            End If

                            ' IsBusy follows the message length, so "" hides the indicator, and
                            ' the window is disabled exactly while the indicator is busy.
                            BusyIndicator.IsBusy = Len(_BusyTaskMessage) > 0
                            IsEnabled = Not BusyIndicator.IsBusy

                            ' Each new task message clears any leftover progress text from the
                            ' previous task.
                            BusyProgressMessage = ""

                            WindowPropertyChanged("BusyTaskMessage")

                            lblBusyTaskMessage.Text = _BusyTaskMessage
                            ' Pumping both the WinForms and the WPF message queues lets the label
                            ' repaint now, even if the caller keeps the UI thread busy afterwards.
                            System.Windows.Forms.Application.DoEvents()
                            WPFTheme.DoEvents()
                        End Sub)

                    Exit Property

                End If

                _BusyTaskMessage = value

                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg($"BusyTaskMessage: {_BusyTaskMessage}", True, True)
                End If

                BusyIndicator.IsBusy = Len(_BusyTaskMessage) > 0
                IsEnabled = Not BusyIndicator.IsBusy

                BusyProgressMessage = ""

                WindowPropertyChanged("BusyTaskMessage")

                lblBusyTaskMessage.Text = _BusyTaskMessage
                System.Windows.Forms.Application.DoEvents()
                WPFTheme.DoEvents()

            End Set

        End Property

        ''' <summary>
        ''' Unlike BusyTaskMessage, this setter touches no control and does no dispatcher switch. It
        ''' only stores, logs and raises the change notification, so bound UI learns of the change
        ''' through WindowPropertyChanged.
        ''' </summary>
        Property HistoryPurgeMessage() As String
            Get
                Return _HistoryPurgeMessage
            End Get
            Set(ByVal value As String)

                If value = _HistoryPurgeMessage Then
                    Exit Property
                End If

                _HistoryPurgeMessage = value

                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg($"HistoryPurgeMessage={_HistoryPurgeMessage}", True, True)
                End If

                WindowPropertyChanged("HistoryPurgeMessage")

            End Set

        End Property

        ''' <summary>
        ''' Has no equality check: every set logs, notifies and pumps messages, even when the value
        ''' is the same. The field and the notification are set on the calling thread, and only the
        ''' label update is queued to the dispatcher.
        ''' </summary>
        Property BusyProgressMessage() As String
            Get
                Return _BusyProgressMessage
            End Get
            Set(ByVal value As String)
                _BusyProgressMessage = value

                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg($"BusyProgressMessage: {_BusyProgressMessage}", True, True)
                End If

                WindowPropertyChanged("BusyProgressMessage")

                If Dispatcher.CheckAccess Then
                    lblBusyProgressMessage.Text = _BusyProgressMessage
                    System.Windows.Forms.Application.DoEvents()
                    WPFTheme.DoEvents()
                Else
                    Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Normal,
                        Sub()
                            lblBusyProgressMessage.Text = _BusyProgressMessage
                            System.Windows.Forms.Application.DoEvents()
                            WPFTheme.DoEvents()
                        End Sub)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Removes the selected recent-database entry from DbMRUList, then saves the sync database
        ''' config so the removal persists. With no entry selected it exits early, and Finally still
        ''' closes the trace.
        ''' </summary>
        Private Sub MRUDeleteDb_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
            Const ThisMethod As String = "MainWindow.MRUDeleteDb_Executed"

            Dim iReturn As Integer

            Try
                iReturn = cSPI.MELRADEXEnter(ThisMethod, MELRADEXEnums.Normal)

                If lbMRUList.SelectedItem Is Nothing Then Exit Sub

                Dim SyncDbToRemove As DbMRUItem = CType(lbMRUList.SelectedItem, DbMRUItem)

                DbMRUList.Remove(SyncDbToRemove)

                cSyncDBAccess.SaveSyncDbConfig(Nothing)

            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Me, "", "")

            Finally
                cSPI.MELRADEXExit(iReturn)
            End Try

        End Sub

        ''' <summary>
        ''' CanExecute starts as False, so a missing control or an exception leaves the command
        ''' disabled.
        ''' </summary>
        Private Sub MoveToFolderNode_CanExecute(sender As Object, e As Input.CanExecuteRoutedEventArgs)
            e.CanExecute = False

            Try

                If ctlSureSyncUI IsNot Nothing Then
                    e.CanExecute = ctlSureSyncUI.SelectedItemCanMoveToNode
                End If

            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")

            End Try

        End Sub

        ''' <summary>
        ''' Moves the selected tree item; the command is enabled only when
        ''' MoveToFolderNode_CanExecute reports SelectedItemCanMoveToNode.
        ''' </summary>
        Private Sub MoveToFolderNode_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
            If ctlSureSyncUI IsNot Nothing Then

                ctlSureSyncUI.MoveSelectedItem()

            End If

        End Sub

        Private Sub NewServerCommand_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
            ' Starts the WPF wizard for a ServerComm property page. The command is enabled only
            ' when NewServerCommand_CanExecute finds the selected item can be modified.
            ctlSureSyncUI.BuildObjectWithWPFWizard(SPIEnumsLib.PropertyPageTypes.ServerComm, Short.MaxValue, False, False, False)
        End Sub

        Private Sub NewServerCommand_CanExecute(sender As Object, e As Input.CanExecuteRoutedEventArgs)
            e.CanExecute = False

            Try

                If ctlSureSyncUI IsNot Nothing Then

                    e.CanExecute = ctlSureSyncUI.SelectedItemCanModify

                End If

            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Me, "", "")

            End Try

        End Sub

        ''' <summary>
        ''' Creates a listener under the current selection; the command is enabled only when
        ''' SelectedItemCanCreateListener is true.
        ''' </summary>
        Private Sub NewListenerCommand_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)

            If ctlSureSyncUI IsNot Nothing Then

                ctlSureSyncUI.CreateNewListener()

            End If

        End Sub

        Private Sub NewListenerCommand_CanExecute(sender As Object, e As Input.CanExecuteRoutedEventArgs)
            e.CanExecute = False

            Try

                If ctlSureSyncUI IsNot Nothing Then

                    e.CanExecute = ctlSureSyncUI.SelectedItemCanCreateListener

                End If

            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")

            End Try

        End Sub

        ''' <summary>
        ''' Creates a connection under the current selection; the command is enabled only when
        ''' SelectedItemCanCreateConnection is true.
        ''' </summary>
        Private Sub NewConnectionCommand_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)

            If ctlSureSyncUI IsNot Nothing Then

                ctlSureSyncUI.CreateNewConnection()

            End If

        End Sub

        Private Sub NewConnectionCommand_CanExecute(sender As Object, e As Input.CanExecuteRoutedEventArgs)
            e.CanExecute = False

            Try

                If ctlSureSyncUI IsNot Nothing Then

                    e.CanExecute = ctlSureSyncUI.SelectedItemCanCreateConnection

                End If

            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")

            End Try

        End Sub

        ''' <summary>
        ''' Handles both video link buttons and opens the product video page through Process.Start,
        ''' which uses the system's default handler.
        ''' </summary>
        Private Sub btnVideoLink_Click(sender As Object, e As RoutedEventArgs) Handles btnVideoLink.Click, btnVideoLink2.Click

            Const ThisMethod As String = "MainWindow.btnVideoLink_Click"

            Dim iReturn As Integer

            Try
                iReturn = cSPI.MELRADEXEnter(ThisMethod, MELRADEXEnums.Normal)

                Process.Start("https://EdCenter.BravaDor.com/SureSync")

            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Me, "", "")

            Finally
                cSPI.MELRADEXExit(iReturn)
            End Try

        End Sub

        ''' <summary>
        ''' Switching databases is allowed only while no scheduler tests are running. The lock keeps
        ''' the count consistent with other threads that lock the same collection while adding or
        ''' removing names.
        ''' </summary>
        Private Sub SwitchDatabaseCommand_CanExecute(sender As Object, e As Input.CanExecuteRoutedEventArgs)

            SyncLock ctlSureSyncUI.TestingSchedulerNames
                e.CanExecute = ctlSureSyncUI.TestingSchedulerNames.Count = 0
            End SyncLock


        End Sub

        ''' <summary>
        ''' If no network is available, it alerts and starts no work. Otherwise it sets the busy
        ''' message and runs CheckForUpdates on a thread pool task, returning at once. The task is
        ''' not awaited, so failures during the lookup are handled inside CheckForUpdates, not by
        ''' this Catch.
        ''' </summary>
        Private Sub btnCkUpdates_Click(sender As Object, e As RoutedEventArgs) Handles btnCkUpdates.Click
            Const thisMethod As String = "MainWindow.btnCkUpdates_Click"
            Dim iReturn As Integer

            Try
                iReturn = cSPI.MELRADEXEnter(thisMethod, MELRADEXEnums.Normal)

                If My.Computer.Network.IsAvailable = False Then
                    g_WPFThemes.DisplayAlert($"You are not currently connected to a network. ", Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                    Exit Sub
                End If

                BusyTaskMessage = $"Checking for updates..."

                Dim task As System.Threading.Tasks.Task = System.Threading.Tasks.Task.Factory.StartNew(Sub() CheckForUpdates())
            Catch ex As Exception
                SPI_AssertErrAttach(ex, "", "")
                g_WPFThemes.DisplayAlert($"Unable to connect to the BravaDor servers to determine the latest product versions. {Environment.NewLine}" &
                    SPIExceptions.MELRADEX_ExceptionMessage(ex), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            Finally
                cSPI.MELRADEXExit(iReturn)
            End Try
        End Sub

        ''' <summary>
        ''' Runs on the background task. Whether the version lookup succeeds or fails, Finally shows
        ''' the result message and clears BusyTaskMessage, whose setter switches to the UI thread
        ''' and enables the window again.
        ''' </summary>
        Private Sub CheckForUpdates()
            Const thisMethod As String = "MainWindow.CheckForUpdates"
            Dim iReturn As Integer
            Dim resultMessage As String = ""
            Dim pendingUpdate As Boolean

            Try
                iReturn = cSPI.MELRADEXEnter(thisMethod, MELRADEXEnums.Normal)
                resultMessage = cSPILicense.ReportOnLatestVersion(pendingUpdate, SPI_ProductVersion(), False)

            Catch ex As Exception
                SPI_AssertErrAttach(ex, "", "")
                ' On failure, the alert text becomes a fixed connection-failure sentence followed
                ' by the exception's message.
                resultMessage = $"Unable to connect to the BravaDor servers to determine the latest product versions. {Environment.NewLine}" &
                    SPIExceptions.MELRADEX_ExceptionMessage(ex)

            Finally
                g_WPFThemes.DisplayAlert(resultMessage, Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                BusyTaskMessage = ""
                cSPI.MELRADEXExit(iReturn)
            End Try
        End Sub

#End Region

    End Class
End Namespace
