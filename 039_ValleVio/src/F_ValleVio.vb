' A form that lists network domains, enumerates the servers in a chosen domain, and runs an
' install command on each checked server. All network work is handed to a ValleVio object whose
' Main runs on a background thread. Each hand-off follows the same pattern: the form fills the
' worker's input fields and m_MainFunc, sets m_SignalWorkerThread, blocks on m_SignalForm, then
' reads m_bResult and the result fields. Enumerations repeat this exchange until m_bResult is
' False. Closing the form sets m_bExit and wakes the worker one last time.
Option Explicit On
Option Strict On
Imports MELRADEXCommonLib4
Imports System.Threading
Imports ValleVio.ValleVio

Public Class F_ValleVio
    Private ModuleName As String = "ValleVio"

    ''' <summary>
    ''' Shared with the worker thread, so its input fields must be set before m_SignalWorkerThread
    ''' is set.
    ''' </summary>
    Private m_cRemoteCmd As ValleVio
    Private m_WorkThread As Thread
    ''' <summary>
    ''' The domain last acted on; cmbDomain_SelectedIndexChanged compares against it so that
    ''' re-selecting the same domain does not refresh the server list again.
    ''' </summary>
    Private m_CurrentDomain As String = ""
    ''' <summary>
    ''' Placeholder that Load adds as item 0; RefreshServers and the selection handler treat it as
    ''' no domain chosen.
    ''' </summary>
    Private m_SelectDomain As String = "--- Select a Domain ---"
    Private m_ErrMsg As String
    Private m_HelpNamespace As String

    Private Sub F_ValleVio_HelpRequested(sender As System.Object, hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested

        Try
            ' Opens topic 200 of the help file resolved in Load.
            Help.ShowHelp(Me, m_HelpNamespace, HelpNavigator.TopicId, Convert.ToString(200))
            'to prevent any other help sources from attempting to show Help
            hlpevent.Handled = True
        Catch ex As Exception
            SPI_AssertNotify(ex)
        End Try

    End Sub
    Private Sub ValleVio_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Dim Entry As Integer

        ' Created before the Try because every handler, including this one's Finally, calls
        ' RoutinePush and RoutinePop on cSPI.
        cSPI = New MELRADEXBase("SureSync", MELRADEXBase.ProductIds.SureSync, SPI_ProductVersion(), SPI_AssemblyFileVersion(), True, MELRADEXBase.MELRADEXProgramIds.MELRADEX_NULL)
        cSPI.cMELRADEXLog.LogFileNamePrefix = "ValleVio"
        Try
            Entry = cSPI.MELRADEX_RoutinePush(ModuleName & ".ValleVio_Load", MELRADEXBase.MELRADEX_MODULE.MAIN)

            m_cRemoteCmd = New ValleVio

            Dim cmdLine As String = Environment.CommandLine

            cSPI.cMELRADEXLog.StartFileNameWithDate = False
            cSPI.cMELRADEXLog.LogFileNamePrefix = cSPI.ProductTracePrefix & ModuleName
            cSPI.cMELRADEXLog.LogFolder = cSPI.SharedDataFolderForProductVersion & "Traces\"
            ' Tracing starts normally; a command line ending in " /t" or " /T" restarts it with 0,
            ' the same call chkTrace uses for a full trace.
            cSPI.cMELRADEXLog.LogStart(True, True, 1000)
            If cmdLine.EndsWith(" /t") OrElse cmdLine.EndsWith(" /T") Then
                'Get full trace
                cSPI.cMELRADEXLog.LogStart(True, True, 0)
            End If

            Dim CultureInfo As String = Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName.ToLower()

            ' For example, a UI language of "fr" gives AppPath & "fr\" & ProductName & ".fr.chm";
            ' if that file is absent, the language-neutral .chm is used.
            m_HelpNamespace = AppPath & CultureInfo & "\" & cSPI.ProductName & "." & CultureInfo & ".chm"
            If Not IO.File.Exists(m_HelpNamespace) Then
                m_HelpNamespace = AppPath & cSPI.ProductName & ".chm"
            End If

            ' IsBackground lets the process end even if the worker is still blocked waiting for a
            ' signal.
            m_WorkThread = New Thread(New ThreadStart(AddressOf m_cRemoteCmd.Main))
            m_WorkThread.IsBackground = True
            ' The function is chosen and NetRes cleared before Start, so the worker produces its
            ' first domain without a signal; the loop below therefore waits first and signals
            ' after.
            m_cRemoteCmd.m_MainFunc = m_cRemoteCmd.FuncEnumDomains
            m_cRemoteCmd.m_NetRes.Init()
            m_WorkThread.Start()
            cmbDomain.Items.Add(m_SelectDomain)
            'Loop to get all domain on the network
            Do
                ' Blocks the UI thread until the worker reports one domain or the end of the list.
                m_cRemoteCmd.m_SignalForm.WaitOne()
                If m_cRemoteCmd.m_bResult Then
                    cmbDomain.Items.Add(m_cRemoteCmd.m_NetRes.lpRemoteName)
                    ' NetRes is cleared before the worker is asked for the next domain.
                    m_cRemoteCmd.m_NetRes.Init()
                    m_cRemoteCmd.m_SignalWorkerThread.Set()
                End If
            Loop Until Not m_cRemoteCmd.m_bResult
            ' Leaves the placeholder selected, so no servers are listed until the user picks a
            ' domain.
            cmbDomain.Text = CStr(cmbDomain.Items.Item(0))
            m_CurrentDomain = cmbDomain.Text
        Catch ex As Exception
            SPI_AssertNotify(ex)
        Finally
            cSPI.MELRADEX_RoutinePop(Entry)
        End Try
    End Sub
    Private Sub RefreshServers()
        Dim Entry As Integer
        Dim DomainName As String = Nothing

        Try
            Entry = cSPI.MELRADEX_RoutinePush(ModuleName & ".RefreshServers", MELRADEXBase.MELRADEX_MODULE.MAIN)
            btnInstall.Enabled = False
            tvwServers.Nodes.Clear()
            DomainName = m_CurrentDomain
            ' Typed or selected combo text wins; m_CurrentDomain is used only when the text is
            ' empty.
            If (cmbDomain.Text.Length > 0) Then
                DomainName = cmbDomain.Text
            End If
            If DomainName = m_SelectDomain Then
                ' The Finally block still pops the routine entry, and btnInstall stays disabled.
                Exit Sub
            End If

            ' Resets the shared server record to fixed starting values before a new enumeration.
            With m_cRemoteCmd.m_SV101
                .sv101_platform_id = 500
                .sv101_name = ""
                .sv101_version_major = 0
                .sv101_version_minor = 0
                .sv101_type = -1
                .sv101_comment = ""
            End With
            m_cRemoteCmd.m_MainFunc = m_cRemoteCmd.FuncEnumServers
            m_cRemoteCmd.m_DomainName = DomainName
            ' True only for the first exchange, and cleared after it, so the worker can tell a new
            ' enumeration from a request for the next server.
            m_cRemoteCmd.m_bReset = True
            Do
                ' Unlike Load, the worker here waits for the form's signal before each result.
                m_cRemoteCmd.m_SignalWorkerThread.Set()
                m_cRemoteCmd.m_SignalForm.WaitOne()
                If m_cRemoteCmd.m_bResult Then
                    tvwServers.Nodes.Add(m_cRemoteCmd.m_SV101.sv101_name)
                Else
                    ' Because the loop ends on a False result, the worker's m_ErrMsg is appended
                    ' at the end of every enumeration.
                    txtOutputMsg.Text += m_cRemoteCmd.m_ErrMsg
                End If
                m_cRemoteCmd.m_bReset = False
            Loop Until Not m_cRemoteCmd.m_bResult
            tvwServers.Sort()
        Catch ex As Exception
            SPI_AssertNotify(ex)
        Finally
            cSPI.MELRADEX_RoutinePop(Entry)
        End Try
    End Sub

    Private Sub chkTrace_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkTrace.CheckedChanged
        Dim Entry As Integer

        Entry = cSPI.MELRADEX_RoutinePush(ModuleName & ".chkTrace_CheckedChanged", MELRADEXBase.MELRADEX_MODULE.MAIN)
        If chkTrace.Checked Then
            cSPI.cMELRADEXLog.LogStart(True, True, 0)
        End If
        cSPI.MELRADEX_RoutinePop(Entry)
    End Sub

    Private Sub btnInstall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInstall.Click
        Dim Entry As Integer
        Dim k As Integer
        Dim max As Integer
        Dim bSelected As Boolean = False

        Entry = cSPI.MELRADEX_RoutinePush(ModuleName & ".btnInstall_Click", MELRADEXBase.MELRADEX_MODULE.MAIN)
        txtOutputMsg.Text = ""
        If (txtCommand.Text.Length < 1) Then
            txtOutputMsg.Text = SPI_Msg(5695)
        Else
            btnInstall.Enabled = False
            'count how many object are selected
            max = tvwServers.GetNodeCount(True)
            For k = 0 To max - 1
                ' Checked servers are handled one at a time, each with a full blocking exchange
                ' with the worker.
                If tvwServers.Nodes.Item(k).Checked Then
                    bSelected = True
                    m_cRemoteCmd.m_MainFunc = m_cRemoteCmd.FuncInstallProduct
                    m_cRemoteCmd.m_ProductPath = txtCommand.Text
                    m_cRemoteCmd.m_Switches = txtSwitches.Text
                    m_cRemoteCmd.m_ServerName = tvwServers.Nodes.Item(k).Text
                    m_cRemoteCmd.m_SignalWorkerThread.Set()
                    m_cRemoteCmd.m_SignalForm.WaitOne()
                    If Not m_cRemoteCmd.m_bResult Then
                        txtOutputMsg.Text += m_cRemoteCmd.m_ErrMsg
                    End If
                    ' Status text is appended whether the install succeeded or failed.
                    If m_cRemoteCmd.m_StatusMsg.Length > 0 Then
                        txtOutputMsg.Text += m_cRemoteCmd.m_StatusMsg
                    End If
                End If
            Next
            If Not bSelected Then
                ' Replaces the output with the no-selection message when nothing was checked.
                txtOutputMsg.Text = SPI_Msg(5696)
            End If
        End If
        ' Re-enabled on every path, including when no command was entered.
        btnInstall.Enabled = True
        cSPI.MELRADEX_RoutinePop(Entry)
    End Sub

    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        Dim Entry As Integer

        Entry = cSPI.MELRADEX_RoutinePush(ModuleName & ".btnBrowse_Click", MELRADEXBase.MELRADEX_MODULE.MAIN)
        txtOutputMsg.Text = ""
        SourceFile.InitialDirectory = "C:\"
        SourceFile.Title = SPI_Msg(5697)
        SourceFile.Filter = "Executable (*.exe)|*.exe|Install file (*.msi)|*.msi|Batch (*.bat)|*.bat"
        SourceFile.FilterIndex = 1
        ' Closing the dialog with Cancel clears any command chosen earlier.
        If SourceFile.ShowDialog <> System.Windows.Forms.DialogResult.Cancel Then
            txtCommand.Text = SourceFile.FileName
        Else
            txtCommand.Text = ""
        End If
        cSPI.MELRADEX_RoutinePop(Entry)
    End Sub

    Private Sub tvwServers_AfterCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwServers.AfterCheck
        Dim Entry As Integer

        Entry = cSPI.MELRADEX_RoutinePush(ModuleName & ".tvwServers_AfterCheck", MELRADEXBase.MELRADEX_MODULE.MAIN)
        ' Any check change, including unchecking, enables the button; btnInstall_Click reports
        ' when nothing is checked.
        btnInstall.Enabled = True
        cSPI.MELRADEX_RoutinePop(Entry)
    End Sub

    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        Dim Entry As Integer

        Entry = cSPI.MELRADEX_RoutinePush(ModuleName & ".btnRefresh_Click", MELRADEXBase.MELRADEX_MODULE.MAIN)
        txtOutputMsg.Text = ""
        RefreshServers()
        cSPI.MELRADEX_RoutinePop(Entry)
    End Sub

    Private Sub cmbDomain_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbDomain.SelectedIndexChanged
        Dim Entry As Integer

        Entry = cSPI.MELRADEX_RoutinePush(ModuleName & ".cmbDomain_SelectedIndexChanged", MELRADEXBase.MELRADEX_MODULE.MAIN)
        txtOutputMsg.Text = ""
        ' The comparison is case-sensitive, so only a real change of domain triggers work;
        ' choosing the placeholder clears the tree instead of querying.
        If (Not (String.Compare(m_CurrentDomain, cmbDomain.Text) = 0)) Then
            m_CurrentDomain = cmbDomain.Text
            If Not m_CurrentDomain = m_SelectDomain Then
                RefreshServers()
            Else
                tvwServers.Nodes.Clear()
            End If
        End If
        cSPI.MELRADEX_RoutinePop(Entry)
    End Sub

    Private Sub F_ValleVio_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim Entry As Integer

        Entry = cSPI.MELRADEX_RoutinePush(ModuleName & ".F_ValleVio_FormClosing", MELRADEXBase.MELRADEX_MODULE.MAIN)
        ' m_bExit is set before the signal so the worker sees it when it wakes; the form does not
        ' wait for the thread to finish.
        m_cRemoteCmd.m_bExit = True
        m_cRemoteCmd.m_SignalWorkerThread.Set()
        cSPI.MELRADEX_RoutinePop(Entry)
    End Sub


End Class
