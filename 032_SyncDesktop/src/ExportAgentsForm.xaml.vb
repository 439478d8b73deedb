' Lets the user pick a folder and writes three tab-separated text files describing the servers in
' SyncDesktop.ServerSet: one row of agent settings per computer, one row per listening
' configuration, and one row per outbound connection whose destination computer and listener can
' both be found. The export button validates and, if needed, creates the folder, then calls the
' three export functions in sequence, joins their count sentences with line breaks into a single
' alert, and closes the window. Each export function overwrites its file and rethrows any error
' after attaching it, so a failure stops the remaining exports and is reported by the button
' handler. BusyMessage and ProgressMessage move their setters onto the UI thread so that bound
' controls are updated there.
Imports System
Imports System.Text
Imports System.IO
Imports System.ComponentModel
Imports System.Threading
Imports LandaRia
Imports synccommonlib

Namespace SyncDesktop
Partial Public Class ExportAgentsForm
    Implements INotifyPropertyChanged

  ' Name of this screen for traces and error messages
  Private Const ModuleName As String = "ExportAgentsForm"

  ' ******** Observable properties ****************************
  ' We use observable properties when we want the user 
  ' interface to update automatically when we set the property.
  ' To do this, the user interface must bind to the property.

  Private m_BusyMessage As String = "Loading ..."
  Private m_ProgressMessage As String = ""
  ' Event raised when a property is changed
  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  ''' <summary>
  ''' Can be set from any thread; off the UI thread, Dispatcher.Invoke blocks the caller until
  ''' SetBusyMessage has run on the UI thread, so PropertyChanged is always raised where the
  ''' bindings live.
  ''' </summary>
  Public Property BusyMessage As String
    Get
      Return m_BusyMessage
    End Get
    Set(ByVal value As String)
      If Thread.CurrentThread Is Me.Dispatcher.Thread Then
        SetBusyMessage(value)
      Else
        Me.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal, New Action(Sub() Me.SetBusyMessage(value)))
      End If
    End Set
  End Property

  ''' <summary>
  ''' Uses the same thread handoff as BusyMessage, routing to SetProgressMessage.
  ''' </summary>
  Public Property ProgressMessage As String
    Get
      Return m_ProgressMessage
    End Get
    Set(ByVal value As String)
      If Thread.CurrentThread Is Me.Dispatcher.Thread Then
        SetProgressMessage(value)
      Else
        Me.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal, New Action(Sub() Me.SetProgressMessage(value)))
      End If
    End Set
  End Property

  ''' <summary>
  ''' Len returns 0 for Nothing as well as for an empty string, so a Nothing value is stored as an
  ''' empty string and the property never returns Nothing.
  ''' </summary>
  Private Sub SetProgressMessage(ByVal msg As String)
    ' This is the Set method. Expected to be run only on the UI thread

    If Len(msg) = 0 Then
      m_ProgressMessage = ""
    Else
      m_ProgressMessage = msg
    End If
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ProgressMessage"))
  End Sub

  ''' <summary>
  ''' Unlike SetProgressMessage, the value is stored as given, so Nothing is kept as Nothing.
  ''' </summary>
  Private Sub SetBusyMessage(ByVal msg As String)
    ' This is the Set method. Expected to be run only on the UI thread
    m_BusyMessage = msg
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BusyMessage"))
  End Sub

  Private Sub btnBrowse_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBrowse.Click
    Dim Indent As Integer
    Try
      ' The indent returned here is handed back to MELRADEXExit in Finally, so the trace nesting
      ' stays balanced even when an exception is caught.
      Indent = cSPI.MELRADEXEnter(ModuleName & ".cmdBrowse_Click", MELRADEXBase.EnterExitTraceLevels.Form)

      Using folderDlg As New System.Windows.Forms.FolderBrowserDialog
        With folderDlg
          .RootFolder = Environment.SpecialFolder.Desktop
          ' Opening at whatever is typed in the box lets browsing start from the folder the user
          ' already entered.
          .SelectedPath = txtExportFolder.Text
          .Description = "Select an export folder to receive your export. "
          .ShowNewFolderButton = True
          Dim result As System.Windows.Forms.DialogResult = folderDlg.ShowDialog()
          ' On Cancel the text box keeps its previous value.
          If result = System.Windows.Forms.DialogResult.OK Then
            txtExportFolder.Text = folderDlg.SelectedPath
            txtExportFolder.Focus()
          End If
        End With
      End Using

    Catch ex As Exception
      ' Unexpected error. Let the user know.
      g_WPFThemes.DebugNotify(ex, Me, "", "")
    Finally
      cSPI.MELRADEXExit(Indent)
    End Try
  End Sub

  Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
    Me.Close()
  End Sub

  Private Sub ExportAgentsForm_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
    Dim Indent As Integer
    Try
      Indent = cSPI.MELRADEXEnter(ModuleName & ".ExportAgentsForm_Loaded", MELRADEXBase.EnterExitTraceLevels.Form)

      Me.Icon = g_MainIcon

      g_WPFThemes.SetWindowToTheme(Me)
      ' Set the theme to the panel
      g_WPFThemes.SetPanelToTheme(Me.panelPage, Nothing, Nothing, Nothing, True, True, False)

      ' Binding to the window itself lets markup bind directly to BusyMessage and ProgressMessage.
      Me.DataContext = Me

      Call GalbeTec.WPFScreen.FitOntoScreen(Me)

    Catch ex As Exception
      ' Unexpected error. Let the user know.
      g_WPFThemes.DebugNotify(ex, Me, "", "")
    Finally
      cSPI.MELRADEXExit(Indent)
    End Try
  End Sub

  Private Sub CmdHelp_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
    'English: Displays help for the current screen.
    'French: Affiche l'aide correspondant à cet écran.
    Call cSyncCommon.DisplayHelpTopic("612")
  End Sub

  Private Sub ExportAgentsForm_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
    Call GalbeTec.WPFScreen.FitOntoScreen(Me, e)
  End Sub

  Private Sub btnExport_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnExport.Click
    Dim Indent As Integer
    Try
      Indent = cSPI.MELRADEXEnter(ModuleName & ".btnExport_Click", MELRADEXBase.EnterExitTraceLevels.Form)
      btnExport.Focus()

      Dim ExportFolder As String


      ' The export functions append their file names straight onto this value, so it must end with
      ' a backslash for the files to land inside the folder.
      ExportFolder = cSPI.MELRADEX_BackslashAtEnd(Trim(txtExportFolder.Text), "\")

      ' Anything shorter than three characters, trailing backslash included, counts as no folder;
      ' "C:\" is exactly three characters and passes.
      If Len(ExportFolder) < 3 Then
        g_WPFThemes.DisplayAlert("Please specify an output folder. ", Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400)
        txtExportFolder.Focus()
        Return
      End If

      ' Rejects bad characters before any file system call, so the user gets an alert instead of
      ' an exception from CreateDirectory or StreamWriter.
      If ExportFolder.IndexOfAny(IO.Path.GetInvalidPathChars) >= 0 Then
        g_WPFThemes.DisplayAlert("Your folder path contains invalid characters. ", Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400)
        txtExportFolder.Focus()
        Return
      End If


      ' CreateDirectory also creates any missing parent folders; if it fails, a message is shown
      ' and nothing is exported.
      If Not Directory.Exists(ExportFolder) Then
        Try
          Directory.CreateDirectory(ExportFolder)
        Catch ex As Exception
          MsgBox("Unable to create the requested export folder: " & ExportFolder & ". " & ex.Message)
          Return
        End Try
      End If

      ' Writes the normalized path back so the box shows exactly the folder that was used.
      txtExportFolder.Text = ExportFolder

      Dim ExportResults As String


      ' The files are written in this order; if one function throws, the Catch below reports it,
      ' the later files are not written, and the window stays open without a summary.
      ExportResults = ExportAgentComputers(ExportFolder)
      ExportResults &= vbCrLf & ExportAgentListening(ExportFolder)
      ExportResults &= vbCrLf & ExportAgentOutbound(ExportFolder)

      g_WPFThemes.DisplayAlert(ExportResults, Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400)


      ' The window closes only after all three exports have succeeded and the summary has been
      ' shown.
      Me.Close()


    Catch ex As Exception
      ' Unexpected error. Let the user know.
      g_WPFThemes.DebugNotify(ex, Me, "", "")
    Finally
      cSPI.MELRADEXExit(Indent)
    End Try
  End Sub

  ''' <summary>
  ''' Writes a header plus one line per server, 23 tab-separated columns in each, and returns a
  ''' sentence giving the number of server rows written.
  ''' </summary>
  Private Function ExportAgentComputers(ExportFolder As String) As String
    Dim Indent As Integer
    Dim TotalRowCount As Integer = 0

    Try
      Indent = cSPI.MELRADEXEnter(ModuleName & ".ExportAgentComputers", MELRADEXBase.EnterExitTraceLevels.Form)
      ' Gives the function a default result; the Return below replaces it on success, and on
      ' failure the exception is rethrown instead.
      ExportAgentComputers = ""
      Dim OutFilename As String

      OutFilename = ExportFolder & "AgentComputers.txt"

      ' Passing False overwrites any existing file; Using closes the writer even if a row throws.
      Using Writer As New StreamWriter(OutFilename, False)

        Dim Details As New System.Text.StringBuilder(2048)

        ' Write the header
        Details.Append("Computer Name")
        Details.Append(vbTab)
        Details.Append("Login Name")
        Details.Append(vbTab)
        Details.Append("Password")
        Details.Append(vbTab)
        Details.Append("Discover")
        Details.Append(vbTab)
        Details.Append("Scheduler")
        Details.Append(vbTab)
        Details.Append("MaxDataRate")
        Details.Append(vbTab)
        Details.Append("MaxDynLoad")
        Details.Append(vbTab)
        Details.Append("MaxCopies")
        Details.Append(vbTab)
        Details.Append("MaxDiskBusy")
        Details.Append(vbTab)
        Details.Append("Compress")
        Details.Append(vbTab)
        Details.Append("ValidateIP")
        Details.Append(vbTab)
        Details.Append("TraceIO")
        Details.Append(vbTab)
        Details.Append("TraceIOJobs")
        Details.Append(vbTab)
        Details.Append("TraceIOWrap")
        Details.Append(vbTab)
        Details.Append("TraceJrnl")
        Details.Append(vbTab)
        Details.Append("TraceJrnlJobs")
        Details.Append(vbTab)
        Details.Append("TraceJrnlWrap")
        Details.Append(vbTab)
        Details.Append("TraceLockDriver")
        Details.Append(vbTab)
        Details.Append("TraceStatus")
        Details.Append(vbTab)
        Details.Append("TraceStatusWrap")
        Details.Append(vbTab)
        Details.Append("TraceFolder")
        Details.Append(vbTab)
        Details.Append("Verify")
        Details.Append(vbTab)
        Details.Append("AgentVersion")
        Writer.WriteLine(Details.ToString)

        For Each CurrentServer In SyncDesktop.ServerSet.Servers

          ' One builder is reused for every line, so it must be cleared before each row.
          Details.Clear()
          Details.Append(CurrentServer.ServerName)
          Details.Append(vbTab)

          ' The login column is filled only when the agent is running and AgentReg1 does not start
          ' with "*7"; otherwise the cell is left empty.
          If CurrentServer.AgentRunning AndAlso Not CurrentServer.AgentReg1.StartsWith("*7") Then Details.Append(CurrentServer.AgentReg1C)
          Details.Append(vbTab)

          'English: Passwords should not be exported. If there is a security hole on the source computer, your destination computers could also be compromised.
          'french: Il ne faut peut-etre pas exporter les mots de passe.
          Details.Append("")
          Details.Append(vbTab)

          ' Flag columns are written only when the setting is true, so a false setting appears as
          ' an empty cell rather than False.
          If CurrentServer.DiscoverOtherServices Then Details.Append(CurrentServer.DiscoverOtherServices)
          Details.Append(vbTab)

          If CurrentServer.HasScheduler Then Details.Append(CurrentServer.HasScheduler)
          Details.Append(vbTab)

          ' Numeric limits are written unconditionally, so zero shows as 0.
          Details.Append(CurrentServer.SystemLimitMbps)
          Details.Append(vbTab)


          Details.Append(CurrentServer.SystemLimitPercent)
          Details.Append(vbTab)


          Details.Append(CurrentServer.MaxFileCopies)
          Details.Append(vbTab)

          ' Stored as a fraction and exported as a percentage; for example 0.25 is written as 25.
          Details.Append(CurrentServer.MaxDiskBusy * 100)
          Details.Append(vbTab)


          ' Masks out the compression bit and writes True only when it is set; otherwise the cell
          ' stays empty.
          If (CurrentServer.Flags And ElvaVo.SureSyncEnums.ServersFlags.SFE_READ_COMPRESSED_DATA) <> 0 Then Details.Append((CurrentServer.Flags And ElvaVo.SureSyncEnums.ServersFlags.SFE_READ_COMPRESSED_DATA) <> 0)
          Details.Append(vbTab)

          ' Unlike the flag columns around it, this value is written whether or not it is true.
          Details.Append(CurrentServer.SendIPAddresses)
          Details.Append(vbTab)

          If CurrentServer.TraceIOService Then Details.Append(CurrentServer.TraceIOService)
          Details.Append(vbTab)


          If CurrentServer.TraceIOForAllRuleSets Then Details.Append(CurrentServer.TraceIOForAllRuleSets)
          Details.Append(vbTab)

          If CurrentServer.TraceIOServiceWrap Then Details.Append(CurrentServer.TraceIOServiceWrap)
          Details.Append(vbTab)

          If CurrentServer.TraceJrnlService Then Details.Append(CurrentServer.TraceJrnlService)
          Details.Append(vbTab)

          If CurrentServer.TraceJournalForAllRuleSets Then Details.Append(CurrentServer.TraceJournalForAllRuleSets)
          Details.Append(vbTab)

          If CurrentServer.TraceJrnlServiceWrap Then Details.Append(CurrentServer.TraceJrnlServiceWrap)
          Details.Append(vbTab)

          If CurrentServer.TraceDriver Then Details.Append(CurrentServer.TraceDriver)
          Details.Append(vbTab)

          If CurrentServer.TraceStatusService Then Details.Append(CurrentServer.TraceStatusService)
          Details.Append(vbTab)

          If CurrentServer.TraceStatusServiceWrap Then Details.Append(CurrentServer.TraceStatusServiceWrap)
          Details.Append(vbTab)


          Details.Append(CurrentServer.AgentTracePath)
          Details.Append(vbTab)


          ' The extra tab leaves the Verify column empty, so the version lines up under
          ' AgentVersion.
          Details.Append(vbTab)
          Details.Append(CurrentServer.ServiceVersion)
          Writer.WriteLine(Details.ToString)
          TotalRowCount += 1
        Next

        Details = Nothing

      End Using

      ' The n0 format adds digit grouping without decimals, so 1234 rows are reported as "1,234"
      ' under a culture that groups with commas.
      Return String.Format("{0:n0} computer configurations exported. ", TotalRowCount)


    Catch ex As Exception
      ' Unexpected error. Let the user know.
      SPI_AssertErrAttach(ex, "", "")
      ' Rethrowing keeps the original stack trace and lets btnExport_Click report the error;
      ' Finally still closes the trace entry.
      Throw
    Finally
      cSPI.MELRADEXExit(Indent)
    End Try
  End Function

  ''' <summary>
  ''' Writes one line for each agent configuration of each server; a server with no configurations
  ''' adds no lines, and the count covers all servers.
  ''' </summary>
  Private Function ExportAgentListening(ExportFolder As String) As String
    Dim Indent As Integer
    Dim FoundCount As Integer = 0

    Try
      Indent = cSPI.MELRADEXEnter(ModuleName & ".ExportAgentListening", MELRADEXBase.EnterExitTraceLevels.Form)
      ExportAgentListening = ""
      Dim OutFilename As String

      OutFilename = ExportFolder & "AgentListening.txt"

      Using Writer As New StreamWriter(OutFilename, False)

        Dim Details As New System.Text.StringBuilder(2048)

        ' Write the header
        Details.Append("Computer Name")
        Details.Append(vbTab)
        Details.Append("Listen Port")
        Details.Append(vbTab)
        Details.Append("Encryption")
        Details.Append(vbTab)
        Details.Append("For Config")
        Details.Append(vbTab)
        Details.Append("Not Default")
        Details.Append(vbTab)
        Details.Append("Announce")
        Details.Append(vbTab)
        Details.Append("Default Access Name")
        Writer.WriteLine(Details.ToString)

        For Each CurrentServer In SyncDesktop.ServerSet.Servers

          For Each CurrentAgent In CurrentServer.AgentConfigs

            Details.Clear()

            Details.Append(CurrentServer.ServerName)
            Details.Append(vbTab)

            Details.Append(CurrentAgent.PortConfigured)
            Details.Append(vbTab)

            Details.Append(CurrentAgent.EncryptionType.ToString)
            Details.Append(vbTab)

            ' Each of the three flag columns tests one bit of Flags and writes True only when that
            ' bit is set, leaving the cell empty otherwise.
            If (CurrentAgent.Flags And ElvaVo.MFTEnums.AgentConfig_Flags.DefaultConfig) <> 0 Then Details.Append((CurrentAgent.Flags And ElvaVo.MFTEnums.AgentConfig_Flags.DefaultConfig) <> 0)
            Details.Append(vbTab)

            If (CurrentAgent.Flags And ElvaVo.MFTEnums.AgentConfig_Flags.ConnectToSureSyncService) <> 0 Then Details.Append((CurrentAgent.Flags And ElvaVo.MFTEnums.AgentConfig_Flags.ConnectToSureSyncService) <> 0)
            Details.Append(vbTab)

            If (CurrentAgent.Flags And ElvaVo.MFTEnums.AgentConfig_Flags.AnnounceOnSureSyncService) <> 0 Then Details.Append((CurrentAgent.Flags And ElvaVo.MFTEnums.AgentConfig_Flags.AnnounceOnSureSyncService) <> 0)
            Details.Append(vbTab)

            Details.Append(CurrentAgent.ListenAccessName)
            Writer.WriteLine(Details.ToString)
            FoundCount += 1

          Next

        Next

        Details = Nothing
 
      End Using

      Return String.Format("{0:n0} listening connections exported. ", FoundCount)


    Catch ex As Exception
      ' Unexpected error. Let the user know.
      SPI_AssertErrAttach(ex, "", "")
      Throw
    Finally
      cSPI.MELRADEXExit(Indent)
    End Try
  End Function

  ''' <summary>
  ''' For each connection leaving each server, finds the destination server by DestAgentId and its
  ''' listener by AgentConfigId, then writes the port and encryption from that listener next to the
  ''' connection's own limits.
  ''' </summary>
  Private Function ExportAgentOutbound(ExportFolder As String) As String
    Dim Indent As Integer
    Dim FoundCount As Integer = 0

    Try
      Indent = cSPI.MELRADEXEnter(ModuleName & ".ExportAgentOutbound", MELRADEXBase.EnterExitTraceLevels.Form)
      ExportAgentOutbound = ""
      Dim OutFilename As String

      OutFilename = ExportFolder & "AgentOutbound.txt"

      Using Writer As New StreamWriter(OutFilename, False)

        Dim Details As New System.Text.StringBuilder(2048)

        ' Write the header
        Details.Append("Computer Name")
        Details.Append(vbTab)
        Details.Append("Destination Computer Name")
        Details.Append(vbTab)
        Details.Append("Destination Port")
        Details.Append(vbTab)
        Details.Append("Destination Encryption")
        Details.Append(vbTab)
        Details.Append("Access Name")
        Details.Append(vbTab)
        Details.Append("Sending IP Address")
        Details.Append(vbTab)
        Details.Append("MaxDataRate")
        Details.Append(vbTab)
        Details.Append("MaxDynLoad")
        Details.Append(vbTab)
        Details.Append("Timeout Seconds")
        Details.Append(vbTab)
        Details.Append("Compress")
        Writer.WriteLine(Details.ToString)

        For Each CurrentServer In SyncDesktop.ServerSet.Servers

          For Each CurrentConn In CurrentServer.ConnectionsFromAgent

            Dim DestinationAgent As QuaroTo.MELRADEXServerItem
            ' A connection whose destination lookup returns Nothing is skipped and is not included
            ' in the count.
            DestinationAgent = SyncDesktop.ServerSet.ServersByID(CurrentConn.DestAgentId)

            If DestinationAgent Is Nothing Then Continue For


            ' The query runs lazily; FirstOrDefault then takes the first configuration with the
            ' matching id, or Nothing when there is none.
            Dim DestinationListeners = (From c In DestinationAgent.AgentConfigs Where c.AgentConfigsRow.AgentConfigId = CurrentConn.AgentConfigId)
            Dim ListeningAgent = (From c In DestinationListeners Select c).FirstOrDefault

            ' A connection whose listener is no longer among the destination's configurations is
            ' skipped and not counted.
            If ListeningAgent Is Nothing Then Continue For

            Details.Clear()

            Details.Append(CurrentServer.ServerName)
            Details.Append(vbTab)

            Details.Append(DestinationAgent.ServerName)
            Details.Append(vbTab)

            Details.Append(ListeningAgent.PortConfigured)
            Details.Append(vbTab)

            Details.Append(ListeningAgent.EncryptionType.ToString)
            Details.Append(vbTab)


            Details.Append(CurrentConn.AccessName)
            Details.Append(vbTab)


            Details.Append(CurrentConn.SendIPAddress)
            Details.Append(vbTab)


            ' Bytes per millisecond times 8 gives kilobits per second, and dividing by 1000 gives
            ' megabits per second; 125 becomes 1, and because / yields a Double, 100 becomes 0.8.
            Details.Append(CurrentConn.LimitBytesPerMS * 8 / 1000)
            Details.Append(vbTab)

            ' Stored as a fraction and exported as a percentage; 0.5 is written as 50.
            Details.Append(CurrentConn.LimitPercentOfNet * 100)
            Details.Append(vbTab)

            Details.Append(CurrentConn.TimeoutSeconds)
            Details.Append(vbTab)

            ' Compress shows True for any compression setting other than Disabled, and stays empty
            ' when compression is disabled.
            If (CurrentConn.Compression <> SyncObjSecurityLib.ObjectPackage.CompressionRequestedType.Disabled) Then Details.Append(CurrentConn.Compression <> SyncObjSecurityLib.ObjectPackage.CompressionRequestedType.Disabled)
            ' No tab follows the last column, matching the header line.
            Writer.WriteLine(Details.ToString)

            FoundCount += 1
          Next

        Next

        Details = Nothing

      End Using

      Return String.Format("{0:n0} outbound connections exported. ", FoundCount)


    Catch ex As Exception
      ' Unexpected error. Let the user know.
      SPI_AssertErrAttach(ex, "", "")
      Throw
    Finally
      cSPI.MELRADEXExit(Indent)
    End Try
  End Function

End Class

End Namespace
