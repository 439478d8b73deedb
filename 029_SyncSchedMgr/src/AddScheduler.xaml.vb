' Shows a dialog listing machines that can be given a scheduler, and marks the chosen machine as
' hosting one. When the window loads, it filters ServerSet.Servers down to machines with no
' scheduler whose agent is running or which are the local computer, wraps each one in a
' ServerListItem, and binds the result through the "ServerListCollection" view source. A selection
' change turns the Add button on or off. Add flags the selected server, writes ServerSet to the
' database, and closes the dialog with True only if that write succeeds. Each handler brackets its
' work with MELRADEXEnter/MELRADEXExit and passes exceptions to DebugNotify rather than letting
' them escape.
Imports System.Collections.ObjectModel
Imports System.ServiceProcess
Imports System.Windows
Imports System.Windows.Data
Imports SPIComServiceSetLib
Imports LandaRia
Imports SPIStdBaseWLib
Imports QuaroTo

Namespace SyncSchedMgr
Public Class AddSchedulerForm
    Private Const ModuleName As String = "AddScheduler"
    ''' <summary>
    ''' Owned by this window: it is filled only in AddSchedulerForm_Loaded and then handed to the
    ''' "ServerListCollection" view source that the list displays.
    ''' </summary>
    Dim m_ServerCollection As New ObservableCollection(Of ServerListItem)

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    Private Sub Cancel_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim nEntryTraceLevel As Integer
        Try
            nEntryTraceLevel = cSPI.MELRADEXEnter(ModuleName & ".Cancel_Click")
            ' Setting DialogResult closes a window opened with ShowDialog, and ShowDialog returns
            ' this value to the caller.
            DialogResult = False        'simply return false if escape key is presed
            Return

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            ' Finally runs on every path, including the early Return, so each MELRADEXEnter is
            ' paired with an exit using the level it returned.
            cSPI.MELRADEXExit(nEntryTraceLevel)
        End Try
    End Sub

#Region "Private Methods"

    Private Sub Add_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim nEntryTraceLevel As Integer
        Dim ServerItem As MELRADEXServerItem
        Try
            nEntryTraceLevel = cSPI.MELRADEXEnter(ModuleName & ".btnAdd_Click")

            ' With no selection the dialog stays open after the alert, and nothing is written.
            If ServerList.SelectedItem Is Nothing Then
                Dim Msg As String = "You must select a machine from the list that will run a scheduler using " &
                    "this database. Only machines already configured with agents will appear in the list. "
                g_WPFThemes.DisplayAlert(Msg, Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Return
            Else
                ' The list holds ServerListItem wrappers, so this unwraps to the
                ' MELRADEXServerItem taken from ServerSet.Servers during load. That same object is
                ' changed in place.
                ServerItem = DirectCast(ServerList.SelectedItem, ServerListItem).Server
                ' Both fields are set on the shared ServerSet item before UpdateDatabase writes
                ' it. If UpdateDatabase throws, DialogResult stays unset, the dialog stays open,
                ' and the item's previous values are put back.
                Dim OldHasScheduler = ServerItem.HasScheduler
                Dim OldSchedBusyProcessId = ServerItem.SchedBusyProcessId
                ServerItem.HasScheduler = True
                ServerItem.SchedBusyProcessId = 0
                Try
                    ServerSet.UpdateDatabase(Nothing)
                Catch
                    ServerItem.HasScheduler = OldHasScheduler
                    ServerItem.SchedBusyProcessId = OldSchedBusyProcessId
                    ' The rethrow hands the exception to the outer Catch for DebugNotify, so
                    ' DialogResult = True below is skipped.
                    Throw
                End Try
                ' Reached only after UpdateDatabase returns, so a True result means the change was
                ' saved.
                DialogResult = True

            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(nEntryTraceLevel)
        End Try
    End Sub

#Region "Events"

    Private Sub ServerList_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim nEntryTraceLevel As Integer
        Try
            nEntryTraceLevel = cSPI.MELRADEXEnter(ModuleName & ".lstServers_SelectedIndexChanged")

            ' SelectedIndex is -1 when nothing is selected, so clearing the selection disables Add
            ' again.
            btnAdd.IsEnabled = ServerList.SelectedIndex <> -1

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(nEntryTraceLevel)
        End Try
    End Sub

    Private Sub AddSchedulerForm_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Dim nEntryTraceLevel As Integer

        Try
            nEntryTraceLevel = cSPI.MELRADEXEnter(ModuleName & ".AddScheduler_Load")

            g_WPFThemes.SetWindowToTheme(Me)
            g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)

            ' DirectCast throws if the resource is missing or is not a BitmapImage. The Catch then
            ' takes over and the server list is not filled.
            Me.Icon = DirectCast(System.Windows.Application.Current.Resources("SureSyncIcon"), System.Windows.Media.Imaging.BitmapImage)


            For Each ServerItem In ServerSet.Servers
                With ServerItem
                    ' A machine qualifies only if it has no scheduler yet and either its agent is
                    ' running or its name matches this computer, compared after ToLower. For
                    ' example, "SERVER1" viewed from local "server1" with its agent stopped is
                    ' still listed, but a remote machine whose agent is stopped is not.
                    If Not .HasScheduler AndAlso (.AgentRunning OrElse (.ServerName.ToLower = MachineName.LocalMachine.ComputerName.ToLower())) Then
                        Dim NewItem As New ServerListItem()
                        NewItem.Server = ServerItem
                        NewItem.DisplayName = NewItem.Server.ServerName
                        m_ServerCollection.Add(NewItem)
                    End If
                End With
            Next

            Dim SvrCollectSource = DirectCast(Me.Resources("ServerListCollection"), CollectionViewSource)
            ' The source is assigned after the loop, so the view is built from the complete
            ' filtered list.
            SvrCollectSource.Source = m_ServerCollection

            GalbeTec.WPFScreen.FitOntoScreen(Me)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(nEntryTraceLevel)
        End Try
    End Sub

#End Region

#End Region

End Class

End Namespace
