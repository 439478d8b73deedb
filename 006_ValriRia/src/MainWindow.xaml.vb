' Edits this computer's agent service configuration, which lives in the shared g_clsValriRia model
' that every handler reads and changes in place. Loading runs in a fixed order: command-line
' parsing, then model creation, then LoadConfigValuesOntoForm. Edits only mark the model dirty.
' SetButtonStates turns that dirty state into enabled Save and Cancel buttons, and
' HasUnsavedChanges reads the buttons back. SaveChanges writes the database and, when the main
' service is Running, sends it trace switches or a config-refresh request over its FileIO
' connection; for listener edits it then offers to stop and restart the services through the
' ServiceController helpers.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports ValriRiaLib
Imports SPIComServiceSetLib
Imports ZendaTec
Imports LandaRia
Imports SPIStdBaseWLib
Imports ElvaVo
Imports GalbeTec
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.TabControl

''' <summary>
''' Settings window for the local agent service. It edits the listener ports and the trace options
''' in g_clsValriRia, writes them to the XML database, then asks the running service to reload or
''' restarts it.
''' </summary>
Public Class MainWindow
    Private Const ModuleName As String = "MainWindow"

    ''' <summary>
    ''' Second wrapper built over cSPI in the constructor. Here it is used only to write a warning
    ''' to the event log when ServiceStart meets a service status it does not handle.
    ''' </summary>
    Private cSPIW As SPIStdBaseWLib.SPIBaseW

    Private m_LastOutListenItemSelected As ConnectionConfig
    ''' <summary>
    ''' Connection currently shown in the listener group. comboListeners_SelectionChanged saves it
    ''' before switching away. The add and remove handlers clear it first, so the selection change
    ''' they cause does not try to save a connection that is being replaced or deleted.
    ''' </summary>
    Private m_LastListenItemSelected As ConnectionConfig

    ''' <summary>
    ''' While True, tabsMain_SelectionChanged returns at once. It is set during form reloads and
    ''' while a tab switch is being reverted, so those programmatic selection changes do not prompt
    ''' again. Only the tab handler checks it.
    ''' </summary>
    Private m_SkipEvents As Boolean
    ''' <summary>
    ''' Service configuration for this computer, found or created by LoadConfigValuesOntoForm; the
    ''' options tab uses it as its DataContext. The reset handler sets it to Nothing, which also
    ''' turns off the closing handler's empty-configuration check.
    ''' </summary>
    Private m_LocalService As ServiceConfig
    Private m_ClonedConfig As DBAgentConfig

    ''' <summary>
    ''' Service configurations of every other computer in the database, rebuilt by each
    ''' LoadConfigValuesOntoForm. It is public so bindings can reach it, because the window sets
    ''' itself as its own DataContext.
    ''' </summary>
    Public ReadOnly Property Servers() As ObservableCollection(Of AgentServiceItem)
        Get
            Return _Servers
        End Get
    End Property

    Private _Servers As New ObservableCollection(Of AgentServiceItem)


    ''' <summary>
    ''' Logging is set up before anything else traces. The theme object is built from
    ''' Application.Current before InitializeComponent. The tab theme is applied only afterwards,
    ''' because tabsMain exists only once InitializeComponent has run.
    ''' </summary>
    Public Sub New()
        Dim intEnter As Integer
        Const ProcName As String = "new"

        Try
            'Should be one of the first classa in use so we can log it correctly
            ' any others that are created after this and before MELRADEXBaseWPF will see this existing and do nothing. 
            cSPI = New MELRADEXBase("MELRADEXComService", MELRADEXBase.ProductIds.Agent6, SPI_ProductVersion, SPI_AssemblyFileVersion, True, MELRADEXBase.MELRADEXProgramIds.ComConfig)
            cSPI.cMELRADEXLog.LogFileNamePrefix = cSPI.ProductTracePrefix & "ComConfig"
            cSPI.cMELRADEXLog.StartFileNameWithDate = False
            cSPI.cMELRADEXLog.LogStart(True, True, 1000)

            cSPIW = New SPIBaseW(cSPI)

            cSPI.MELRADEXEnter(ModuleName & "." & ProcName)
            Dim Theme As String = ""
            Dim RK As Microsoft.Win32.RegistryKey = Nothing

            ' The key is opened read-only under this product version's Options key. When the key
            ' or value is missing, Theme keeps its initial value and is passed to WPFTheme
            ' unchanged.
            RK = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(cSPI.ProductRegBaseKeyWithVer & "\Options", False)
            If RK IsNot Nothing Then
                Theme = CStr(RK.GetValue("Theme", ""))
                RK.Close()
                RK = Nothing
            End If

            g_WPFThemes = New WPFTheme(cSPI, Application.Current, Theme)
            InitializeComponent()

            g_WPFThemes.SetRadTabTheme(tabsMain)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(intEnter)
        End Try
    End Sub

    '*************************************************************************************************************
    Private Sub tabsMain_SelectionChanged(sender As Object, e As RoutedEventArgs) Handles tabsMain.SelectionChanged
        ' Static, so the tab that was current before this change survives between calls. It is
        ' Nothing until the first change, so the first change never prompts.
        Static m_LastTabSelected As RadTabItem
        Dim intEnter As Integer

        Const ProcName As String = "tabsMain_SelectionChanged"

        If m_SkipEvents Then Exit Sub

        Try
            intEnter = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)

            ' Set before anything else so that resetting SelectedItem below, which raises this
            ' event again, returns at once instead of prompting twice. The Finally clears it on
            ' every path, including the Exit Sub.
            m_SkipEvents = True
            ' Refreshed first because HasUnsavedChanges reads the button states this call sets.
            SetButtonStates()

            If HasUnsavedChanges AndAlso m_LastTabSelected IsNot Nothing AndAlso m_LastTabSelected IsNot tabsMain(tabsMain.SelectedIndex) Then
                Dim strMsg As String = String.Format(SPI_Msg(4861), CStr(m_LastTabSelected.Header)) ' Have unsaved changes on the "{0}" page.  Do you wish to discard these changes? 
                strMsg &= vbNewLine & vbNewLine & SPI_Msg(4862) 'Once selected, changes cannot be undone without restarting the application.
                ' Declining puts the previous tab back and leaves m_LastTabSelected unchanged, so
                ' the pending edits stay with that page.
                If g_WPFThemes.DisplayConfirm(strMsg, Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, False) = False Then
                    tabsMain.SelectedItem = m_LastTabSelected
                    Exit Sub
                End If
                btnCancelOptions_Click(sender, e) ' discards as the Cancel buttons do, then reloads the form
            End If

            ' Recorded only after the check passes, so a reverted switch keeps the old tab as the
            ' reference for the next change.
            m_LastTabSelected = CType(tabsMain(tabsMain.SelectedIndex), RadTabItem)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)

        Finally
            m_SkipEvents = False
            cSPI.MELRADEXExit(intEnter)

        End Try

    End Sub

    Private Sub MainWindow_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ' Activated fires on every return to the window. This Static flag makes the first-listener
        ' selection happen on the first activation only.
        Static m_ActivateEventReported As Boolean

        If m_ActivateEventReported = False Then
            m_ActivateEventReported = True 'This event fires every time the window is activated ie: switching to other windows and back. 
            'We only want to trigger when the window is opened!!
            If comboListeners.Items.Count > 0 Then comboListeners.SelectedIndex = 0
        End If
    End Sub

    '********************************************************************************************************
    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Dim intEnter As Integer

        Const ProcName As String = "MainWindow_Closing"

        ' g_MainWindow is assigned in MainWindow_Loaded, so a window closed before loading got
        ' that far skips both checks.
        If g_MainWindow IsNot Nothing Then
            Try
                intEnter = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)
                ' Declining cancels the close; accepting lets the window close with the edits
                ' unsaved.
                If HasUnsavedChanges Then
                    If g_WPFThemes.DisplayConfirm(SPI_Msg(807) & SPI_Msg(4863), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400) = False Then
                        e.Cancel = True  'Dont close yet
                    End If
                End If
                ' All conditions must hold: a local configuration exists, its listen-port list is
                ' non-null and empty, no other computers' services are listed, and discovery is
                ' off. After a reset m_LocalService is Nothing, so the database is not deleted
                ' here a second time.
                If m_LocalService IsNot Nothing AndAlso
                 m_LocalService.ListenPorts IsNot Nothing AndAlso m_LocalService.ListenPorts.Count = 0 AndAlso
                 Servers.Count = 0 AndAlso m_LocalService.DiscoverOtherServices = False Then
                    'We have a configuration that is all empty so perhaps they ran the service one time then deleted all devices. 
                    'Now they are closing and there is no purpose to retaining this configuration. Axe it!
                    g_WPFThemes.DisplayAlert(SPI_Msg(6499), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                    g_clsValriRia.DeleteXMLDatabase(cSPI)
                End If

            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Me)
            Finally
                cSPI.MELRADEXExit(intEnter)
            End Try
        End If
    End Sub

    '****************************************************************************************************************/
    Private ReadOnly Property HasUnsavedChanges As Boolean
        Get
            ' SetButtonStates sets both controls from g_clsValriRia.DBHasChanges. This therefore
            ' reports the model's dirty state as of the last SetButtonStates call, not as of now.
            Return btnSaveOptions.IsEnabled OrElse stackListenConfigButtons.IsEnabled
        End Get
    End Property


    Private Sub MainWindow_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Dim intEnter As Integer

        Const ProcName As String = "MainWindow_Loaded"

        Try
            intEnter = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)

            ' Runs first so the log folder and logging level from the command line apply to
            ' everything traced afterwards.
            ProcessCommandLine()

            ' Assigned before the model is built; MainWindow_Closing uses it to tell whether
            ' loading reached this point.
            g_MainWindow = Me
            g_clsValriRia = New ValriRiaLib.ValriRia(cSPI, MELRADEXBase.ProductIds.None)
            ' The local-utility flag is set before InitServiceConfig2 runs and before
            ' LoadConfigValuesOntoForm reads the model.
            g_clsValriRia.ForLocalConfigUtility = True

            g_clsValriRia.InitServiceConfig2(False, True)

            LoadConfigValuesOntoForm()

            DataContext = Me 'Each page inherits its parent's data context unless something else is explicitly set on the page

            ' The adapter list is bound straight to the model's AllAdapters rather than through
            ' the window's DataContext.
            listAdapters.ItemsSource = g_clsValriRia.AllAdapters


            g_WPFThemes.SetWindowToTheme(Me)
            ' Tab headers copy the tab control's foreground once the window theme has been
            ' applied, so they match it.
            tabInstructions.Foreground = tabsMain.Foreground
            tabListen.Foreground = tabsMain.Foreground
            tabOptions.Foreground = tabsMain.Foreground

            g_WPFThemes.SetPanelToTheme(panelBusy, Nothing, Nothing, Nothing, True, True, False)
            g_WPFThemes.SetPanelToTheme(panelIntro, Nothing, Nothing, Nothing, True, True, False)
            g_WPFThemes.SetPanelToTheme(panelListen, Nothing, Nothing, Nothing, True, True, False)

            g_WPFThemes.SetPanelToTheme(panelOptions, Nothing, Nothing, Nothing, True, True, False)
            g_WPFThemes.SetPanelToTheme(panelOptions2, Nothing, Nothing, Nothing, True, True, False)

            g_WPFThemes.SetPanelToTheme(panelOptions7, Nothing, Nothing, Nothing, True, True, False)
            g_WPFThemes.SetPanelToTheme(panelOptions8, Nothing, Nothing, Nothing, True, True, False)
            g_WPFThemes.SetPanelToTheme(panelOptions9, Nothing, Nothing, Nothing, True, True, False)
            g_WPFThemes.SetPanelToTheme(panelOptions10, Nothing, Nothing, Nothing, True, True, False)

            g_WPFThemes.SetNonRadControlToTheme(lblListenAccessName)
            g_WPFThemes.SetNonRadControlToTheme(lblListenListenPort)
            g_WPFThemes.SetNonRadControlToTheme(lblListenEncryption)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(intEnter)
        End Try
    End Sub

    '******************************************************************************************************************************************************
    Private Sub btnListenSaveConfig_Click(sender As Object, e As RoutedEventArgs) Handles btnListenSaveConfig.Click
        Dim intEnter As Integer

        Const ProcName As String = "btnListenSaveConfig_Click"

        Try
            intEnter = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)
            ' Validation failures in SaveNewListenerChange arrive as MELRADEXException and are
            ' shown as plain messages. Anything else goes to DebugNotify.
            SaveNewListenerChange()
        Catch ex As LandaRia.MELRADEXException
            g_WPFThemes.DisplayAlert(LandaRia.MELRADEXException.MELRADEX_ExceptionMessage(ex), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(intEnter)
        End Try
    End Sub

    Private Sub SaveChanges(ForOptions As Boolean)
        Dim intEnter As Integer

        Const ProcName As String = "SaveChanges"

        Dim clsSet As SPIComServiceSetLib.ComServiceSet = Nothing

        Try
            intEnter = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)

            ' DoEvents lets the busy indicator render before the long database write blocks the UI
            ' thread.
            BusyIndicator.IsBusy = True
            GalbeTec.WPFTheme.DoEvents()

            IsEnabled = False 'disable the whole page so user cant change anything during the writing as it takes time and WPF may take new values in the middle

            ' The database is written before any contact with the service. The changes are
            ' therefore on disk even when the service cannot be reached, and each early exit below
            ' tells the user so.
            g_clsValriRia.WriteXMLDatabase()

            ' Re-evaluated right after the write so Save and Cancel reflect the saved state.
            SetButtonStates()

            ' Only a Running main service counts. When it is stopped or pending, the user is told
            ' the settings apply on the next start, and a listener change skips the restart offer.
            ' Exit Sub still runs the Finally, which re-enables the window.
            If AnyServiceBusy() = False Then
                g_WPFThemes.DisplayAlert("Your configuration changes have been saved and will be used the next time you start the Communications Agent Service. ", Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Exit Sub

            Else
                Dim clsItem As ComServiceItem
                Dim TargetErr As MELRADEXException = Nothing

                ' Service seems to be running, Try to refresh the settings in the service. 
                clsSet = New ComServiceSet(cSPI, g_clsValriRia)
                clsItem = clsSet.LocalServiceItem


                ' Whether anything is sent depends on the FileIO connection. If it fails, the
                ' saved file is the only effect.
                If clsItem.FileIOConnectToService(Guid.Empty, TargetErr, Guid.Empty, "", True) = False Then
                    g_WPFThemes.DisplayAlert("An attempt to connect to your target machine failed, however your configuration changes have been saved and will be used the next time you start the Communications Agent Service. ", Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                    Exit Sub
                Else
                    Try
                        Try

                            ' On the options path, status and journal connections are opened so
                            ' their trace switches can be sent. ForceSendingTraceCommand stays
                            ' True until the outer Finally resets it.
                            If ForOptions Then
                                clsItem.StatusConnectToService(Nothing)
                                clsItem.JrnlConnectToService(Nothing)

                                clsItem.ForceSendingTraceCommand = True

                                ' This utility's own log also moves to the trace folder chosen on
                                ' the options page.
                                cSPI.cMELRADEXLog.LogFolder = m_LocalService.TracePath

                                ' Or keeps the existing detail bits and adds Traffic when driver
                                ' tracing is checked.
                                If m_LocalService.TraceDriver Then clsSet.LogDetailLevel = clsSet.LogDetailLevel Or MELRADEXEnums.LogDetailLevels.Traffic

                                ' Each trace switch is sent only over a connection that actually
                                ' opened, as TurnOn or TurnOff to match its checkbox.
                                If clsItem.StatusConnected Then
                                    If m_LocalService.TraceStatus Then
                                        clsItem.StatusTracingService = RequestTrace.RequestTypes.TurnOn
                                    Else
                                        clsItem.StatusTracingService = RequestTrace.RequestTypes.TurnOff
                                    End If
                                End If

                                If clsItem.JrnlConnected Then
                                    If m_LocalService.TraceJournal Then
                                        clsItem.JrnlTracingService = RequestTrace.RequestTypes.TurnOn
                                    Else
                                        clsItem.JrnlTracingService = RequestTrace.RequestTypes.TurnOff
                                    End If
                                End If
                            End If

                            ' On the options path this sends the IO trace switch. On the listener
                            ' path it sends a RefreshConfig file-task request so the running
                            ' service rereads the configuration just written.
                            If clsItem.FileIOConnected Then
                                If ForOptions Then
                                    If m_LocalService.TraceIO Then
                                        clsItem.TracingIOService = RequestTrace.RequestTypes.TurnOn
                                    Else
                                        clsItem.TracingIOService = RequestTrace.RequestTypes.TurnOff
                                    End If

                                Else
                                    Dim FileTaskRequest As ZendaTec.FileTaskRequest = New ZendaTec.FileTaskRequest(0)
                                    FileTaskRequest.FileAction = ZendaTec.FileTaskRequest.ActionRequests.RefreshConfig


                                    clsItem.FileIOFileTaskRequest(FileTaskRequest, False, Integer.MaxValue)
                                End If
                            End If

                        Catch ex As Exception
                            ' Errors while talking to the service are logged and swallowed, so the
                            ' closing message and the restart offer below still appear.
                            SPI_AssertErrAttach(ex)
                        End Try

                    Finally
                        ' Cleared in the Finally, so the flag is reset whether or not the sends
                        ' above threw.
                        clsItem.ForceSendingTraceCommand = False
                    End Try

                End If

            End If

            ' Options changes end with a notice. Listener changes offer to stop and start the
            ' services, which runs only if the user confirms.
            If ForOptions Then
                g_WPFThemes.DisplayAlert(SPI_Msg(5741) & SPI_Msg(5742))
            Else
                If g_WPFThemes.DisplayConfirm(SPI_Msg(4439) & SPI_Msg(5743) & SPI_Msg(5691) & vbNewLine & vbNewLine & SPI_Msg(5692), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True) Then
                    ' Start is attempted only when ServicesStop reports success for every service
                    ' it handled.
                    If ServicesStop() = False Then
                        g_WPFThemes.DisplayAlert(SPI_Msg(6307), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                    Else
                        If ServicesStart() Then
                            g_WPFThemes.DisplayAlert(SPI_Msg(5693), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                        Else
                            g_WPFThemes.DisplayAlert(SPI_Msg(5694), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                        End If
                    End If

                End If
            End If

        Catch ex As LandaRia.MELRADEXException
            g_WPFThemes.DisplayAlert(LandaRia.MELRADEXException.MELRADEX_ExceptionMessage(ex), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            If clsSet IsNot Nothing Then clsSet.Dispose() 'saves times on the code analyzer.  If hit an error, it will go quicker 

            IsEnabled = True   'dont need to set the controls disabled as the whole form is disabled now and the binding wont kick in updating the UI until the form is renabled
            BusyIndicator.IsBusy = False
            cSPI.MELRADEXExit(intEnter)
        End Try

    End Sub


    '*******************************************************************************
    Private Function ProcessCommandLine() As Boolean
        Dim NewWindowRequested As Boolean
        Dim intEnter As Integer
        Dim DefaultPath As String = ""
        Dim StartWithDebugLogging As Boolean = False
        Dim CommandError As New System.Text.StringBuilder(512)
        Dim strArgVal As String, strArg As String, strSwitch As String

        Const ProcName As String = "ProcessCommandLine"

        Dim Command As String, CommandsLine As String

        ' Becomes True only when every token was recognised; any invalid token leaves it False.
        ProcessCommandLine = False
        Try
            intEnter = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)

            ' Command() returns the arguments after the program name as one string.
            Command = Microsoft.VisualBasic.Command()

            CommandsLine = Command
            ' Nothing else shortens Command, so the loop relies on MELRADEX_ParseDelimitedString
            ' removing each token it returns. Example: "/tw /PD:\Trace" first yields "/tw", with
            ' switch "/T" after UCase and argument "w", which turns on debug logging. It then
            ' yields "/PD:\Trace", with switch "/P" and argument "D:\Trace".
            Do While Len(Command) <> 0
                strArgVal = Trim(cSPI.MELRADEX_ParseDelimitedString(Command, " "))
                If Len(strArgVal) <> 0 Then
                    ' The switch is always the first two characters, so its argument must follow
                    ' with no space. "/P D:\Trace" gives a bare "/P" and a separate token
                    ' "D:\Trace", whose first two characters "D:" fall into Case Else.
                    strSwitch = UCase(Strings.Left(strArgVal, 2))
                    If Len(strArgVal) > 2 Then
                        strArg = Trim(cSPI.MELRADEX_ParseDelimitedString(Mid(strArgVal, 3), " "))
                    Else
                        strArg = ""
                    End If
                    Select Case strSwitch

                        Case "/T"
                            ' "/TW" in any case selects debug logging. A bare "/T" starts logging
                            ' with 0 as the last LogStart argument instead of 1000. Any other
                            ' argument is reported as invalid.
                            If UCase(strArg) = "W" Then
                                StartWithDebugLogging = True
                            ElseIf Len(strArg) = 0 Then
                                NewWindowRequested = True
                            Else
                                CommandError.Append(String.Format(SPI_Msg(2825), strSwitch, strArg))
                                CommandError.Append(vbNewLine)
                            End If
                        Case "/P"
                            ' A second /P is rejected only when the first one supplied a non-empty
                            ' path, because the test is on DefaultPath's length.
                            If Len(DefaultPath) > 0 Then
                                CommandError.Append(String.Format(SPI_Msg(2838), strSwitch))
                                CommandError.Append(vbNewLine)
                            Else
                                DefaultPath = strArg

                            End If
                        Case Else
                            CommandError.Append(String.Format(SPI_Msg(2841), strArgVal)) 'Command line "{0}" is invalid.
                            CommandError.Append(vbNewLine)
                    End Select
                End If
            Loop


            ' The folder is set even when no /P was given.
            cSPI.cMELRADEXLog.LogFolder = DefaultPath
            ' When both /TW and /T appear, debug logging wins. With neither, the logging started
            ' in the constructor is stopped.
            If StartWithDebugLogging Then
                cSPI.cMELRADEXLog.LogStart(True, True, 1000)
            ElseIf NewWindowRequested Then
                cSPI.cMELRADEXLog.LogStart(True, True, 0)
            Else
                cSPI.cMELRADEXLog.LogStop()
            End If
            cSPI.cMELRADEXLog.InsertMsg("Command Line: " & CommandsLine, True)


            ' All invalid switches are reported together in one alert; the valid ones have already
            ' been applied by then.
            If CommandError.Length > 0 Then
                Err.Clear()
                g_WPFThemes.DisplayAlert(CommandError.ToString)
            Else
                ProcessCommandLine = True
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try

        cSPI.MELRADEXExit(intEnter)

    End Function

    '**************************************************************************
    Private Sub ShowHelp()
        Dim intEnter As Integer
        Dim TopicId As String

        Const ProcName As String = "ShowHelp"

        Try
            Const ConfigsonhelpID As String = "616"
            Const RemoteConfigsonhelpID As String = "617"

            intEnter = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)

            ' The topic follows the selected tab's Name. Every tab other than tabListen gets the
            ' same topic as tabOptions.
            Dim TabName As String = CType(tabsMain.SelectedItem, RadTabItem).Name

            Select Case TabName
                Case "tabListen"
                    TopicId = ConfigsonhelpID
                Case "tabOptions"
                    TopicId = RemoteConfigsonhelpID
                Case Else
                    TopicId = RemoteConfigsonhelpID
            End Select

            Dim sCultureName As String = System.Threading.Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName.ToLower()
            ' Example: a UI culture of "de-DE" gives "de", so a localized file in AppPath's "de"
            ' folder is tried first. The root help file is used when that file does not exist.
            Dim MyHelpFile As String = AppPath & sCultureName & "\SureSync." & sCultureName & ".chm"
            If System.IO.File.Exists(MyHelpFile) = False Then
                MyHelpFile = AppPath & "SureSync.chm"
            End If

            ' The current directory is moved to the help file's folder before the viewer opens and
            ' is not restored afterwards.
            System.Environment.CurrentDirectory = cSPI.MELRADEX_GetDirFromPath(MyHelpFile)
            ' A new, throwaway Form serves as the owner that the WinForms help call requires.
            System.Windows.Forms.Help.ShowHelp(New System.Windows.Forms.Form(), MyHelpFile, System.Windows.Forms.HelpNavigator.TopicId, TopicId)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(intEnter)
        End Try

    End Sub

    Private Sub CmdHelp_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        ShowHelp()
    End Sub

    '**********************************************************************************************************************************
    Private Sub btnCancelOptions_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelOptions.Click, btnListenCancelConfig.Click
        Dim intEnter As Integer

        Const ProcName As String = "btnCancelOptions_Click"

        Try
            intEnter = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)

            ' This handler serves both Cancel buttons. Everything pending in the model is
            ' discarded, whichever page the click came from.
            g_clsValriRia.DiscardChanges()

            ' Both the selected connection and the local service get AllPropertiesChanged before
            ' the form is reloaded from the model.
            If comboListeners.SelectedItem IsNot Nothing Then
                CType(comboListeners.SelectedItem, ConnectionConfig).AllPropertiesChanged()
            End If

            If m_LocalService IsNot Nothing Then
                m_LocalService.AllPropertiesChanged()
            End If

            LoadConfigValuesOntoForm()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally

            cSPI.MELRADEXExit(intEnter)
        End Try
    End Sub

    Friend Sub SetButtonStates()
        ' The guard makes calls that arrive before the named controls are assigned do nothing.
        If stackListenConfigButtons IsNot Nothing Then

            ' Save and Cancel on both pages follow the single DBHasChanges flag, so an edit on
            ' either page enables the buttons on both.
            stackListenConfigButtons.IsEnabled = g_clsValriRia.DBHasChanges
            btnSaveOptions.IsEnabled = stackListenConfigButtons.IsEnabled
            btnCancelOptions.IsEnabled = stackListenConfigButtons.IsEnabled

            ' Remove depends only on a listener being selected, not on pending changes.
            btnListenConfigRemove.IsEnabled = comboListeners.SelectedIndex >= 0

        End If
    End Sub

    Private Sub chkTraceIO_Click(sender As Object, e As RoutedEventArgs) Handles chkTraceIO.Click, chkTraceStatus.Click
        SetButtonStates()
    End Sub
    Private Sub LoadConfigValuesOntoForm()
        Dim intEnter As Integer
        Const ProcName As String = "LoadConfigValuesOntoForm"
        Dim Servicex As ServiceConfig

        Try
            intEnter = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)

            ' Set for the whole reload so the tab handler ignores any selection changes the reload
            ' causes; the Finally clears it.
            m_SkipEvents = True

            _Servers.Clear()


            comboListenEncryption.ItemsSource = ConnectionConfig.DisplayEncryptionTypes
            ' The configuration is found or created using this computer's name.
            m_LocalService = g_clsValriRia.FindOrCreateServiceConfig(SPIStdBaseWLib.MachineName.LocalMachine.ComputerName, "")

            comboListeners.DataContext = m_LocalService.ListenPorts

            If m_LocalService.SendIPAddresses.Count > 0 Then
                lblSendingIP.Text = "Machine is configured to send from IP addresses: " & String.Join(", ", m_LocalService.SendIPAddresses)
                lblSendingIP.Visibility = Visibility.Visible
            End If


            If g_clsValriRia.DBHasChanges Then
                'Old converted configs which could be startng up in this utility have to be saved immediately 
                g_clsValriRia.WriteXMLDatabase()
            End If

            tabOptions.DataContext = m_LocalService

            ' Selecting the first listener raises comboListeners_SelectionChanged, which fills the
            ' listener group. That handler does not check m_SkipEvents.
            If comboListeners.Items.Count > 0 Then comboListeners.SelectedIndex = 0

            ' Every configured service except this computer's is listed. Names are compared
            ' upper-cased, so a difference in case does not add the local machine.
            For Each Servicex In g_clsValriRia.ServiceConfigList
                If Servicex.ComputerNameUpper <> SPIStdBaseWLib.MachineName.LocalMachine.ComputerNameUpper Then
                    _Servers.Add(New AgentServiceItem(Servicex))
                End If
            Next

            SetButtonStates()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            m_SkipEvents = False
            cSPI.MELRADEXExit(intEnter)
        End Try
    End Sub


    '**************************************************************************************************************
    Private Sub btnSaveOptions_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveOptions.Click
        Dim intEnter As Integer
        Const ProcName As String = "btnSaveOptions_Click"

        Try
            intEnter = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)

            ' Trimmed first, so a path of only spaces counts as empty and skips validation
            ' entirely.
            m_LocalService.TracePath = m_LocalService.TracePath.Trim
            If Len(m_LocalService.TracePath) > 0 Then
                Dim NotExists As Boolean
                Dim BadTracePath As Boolean

                Try

                    ' Relative paths are rejected: "logs\trace" fails here. "C:\Trace\..\Logs"
                    ' passes, is normalised by GetFullPath to "C:\Logs", and the folder is created
                    ' if missing.
                    If IO.Path.IsPathRooted(m_LocalService.TracePath) = False Then
                        g_WPFThemes.DisplayAlert("Your trace path is invalid. ")
                        BadTracePath = True
                    Else
                        m_LocalService.TracePath = IO.Path.GetFullPath(m_LocalService.TracePath)
                        NotExists = IO.Directory.Exists(m_LocalService.TracePath) = False

                        If NotExists Then IO.Directory.CreateDirectory(m_LocalService.TracePath)
                    End If

                Catch ex As Exception
                    ' A failure from GetFullPath or CreateDirectory, such as invalid characters or
                    ' denied access, lands here and stops the save.
                    g_WPFThemes.DisplayAlert("Unable to create your trace folder. " & vbNewLine & MELRADEXException.MELRADEX_ExceptionMessage(ex))
                    BadTracePath = True
                End Try

                If BadTracePath Then Exit Sub
            End If

            ' SaveChanges runs only after the trace path is empty or has been validated.
            SaveChanges(ForOptions:=True)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(intEnter)
        End Try

    End Sub

    Private Sub SaveNewListenerChange()
        Dim intEnter As Integer
        Const ProcName As String = "SaveNewListenerChange"

        ' Both exits happen before tracing starts. The save-button check means nothing is
        ' validated when no listener edit is pending.
        If comboListeners.SelectedIndex = -1 Then Exit Sub                'No error, just exit
        If btnListenSaveConfig.IsEnabled = False Then Exit Sub 'No Changes

        Try
            intEnter = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)

            ' A blank name, "." and "localhost" in any case are all replaced with this computer's
            ' name, so none of those three is stored.
            txtListenAccessName.Text = Trim(txtListenAccessName.Text)
            If Len(txtListenAccessName.Text) = 0 Then txtListenAccessName.Text = SPIStdBaseWLib.MachineName.LocalMachine.ComputerName
            If txtListenAccessName.Text = "." OrElse txtListenAccessName.Text.ToUpperInvariant = "LOCALHOST" Then
                txtListenAccessName.Text = SPIStdBaseWLib.MachineName.LocalMachine.ComputerName
            End If


            ' Port checks run in this order: negative, above 65535 (the highest TCP port), then
            ' fractional. For example, 80.5 fails the last test because CInt rounds it to 80.
            If numListenPort.Value < 0 Then Throw New MELRADEXException(cSPI, SPI_Msg(4865))

            If numListenPort.Value > 65535 Then Throw New MELRADEXException(cSPI, SPI_Msg(5744) & SPI_Msg(5745))

            If numListenPort.Value <> CInt(numListenPort.Value) Then Throw New MELRADEXException(cSPI, SPI_Msg(5746))
            ' A net.tcp URI is built from the name and port only to see whether it parses. A name
            ' containing a space, such as "my host", throws and is rethrown as a
            ' MELRADEXException.
            Try
                Dim test = New Uri(String.Format("net.tcp://{0}:{1}", txtListenAccessName.Text, CInt(numListenPort.Value)))
            Catch ex As Exception
                Throw New MELRADEXException(cSPI, SPI_Msg(5747))
            End Try

            'Good to save. 

            With m_LastListenItemSelected

                ' Nothing is written unless the model is dirty. Before saving, the selected
                ' connection's UserHasHitCancelOnFirstConnectPopup bit is cleared and the local
                ' service gains UseUniqueListenPorts2; all other flag bits are kept.
                If g_clsValriRia.DBHasChanges Then
                    .Flags = .Flags And Not MFTEnums.AgentConfig_Flags.UserHasHitCancelOnFirstConnectPopup
                    m_LocalService.Flags = (m_LocalService.Flags Or MFTEnums.Server_ServiceConfigsFlags.UseUniqueListenPorts2)
                    SaveChanges(ForOptions:=False)
                End If

            End With

        Catch ex As Exception
            ' Rethrown after logging so the calling handler shows the message.
            ' comboListeners_SelectionChanged also relies on the throw to restore the previous
            ' selection.
            SPI_AssertErrAttach(ex)

            Throw
        Finally
            cSPI.MELRADEXExit(intEnter)
        End Try

    End Sub

    Private Sub LoadListenerDisplay()
        Dim intEnter As Integer
        Const ProcName As String = "LoadListenerDisplay"

        Try
            intEnter = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)
            grpListnerConfig.DataContext = m_LastListenItemSelected 'the group's fields edit the selected connection

            ' With no selection, the fields are cleared and the group hidden. Setting
            ' SelectedIndex to -1 raises the combo's selection event again, which finds nothing to
            ' save because m_LastListenItemSelected is already Nothing.
            If m_LastListenItemSelected Is Nothing Then
                txtListenAccessName.Text = ""
                numListenPort.Value = 0
                comboListeners.SelectedIndex = -1
                grpListnerConfig.Visibility = Visibility.Collapsed

            Else
                grpListnerConfig.Visibility = Visibility.Visible

                SetButtonStates()
            End If

        Catch ex As Exception
            SPI_AssertErrAttach(ex)

            Throw
        Finally
            cSPI.MELRADEXExit(intEnter)
        End Try

    End Sub

    Private Sub comboEncryption_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles comboListenEncryption.SelectionChanged
        Dim intEnter As Integer
        Const ProcName As String = "comboEncryption_SelectionChanged"

        Try
            intEnter = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)

            SetButtonStates()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(intEnter)
        End Try

    End Sub


    Private Sub chkTraceDriver_Click(sender As Object, e As RoutedEventArgs) Handles chkTraceDriver.Click
        ' Together with chkTraceJournal_Click, this keeps driver tracing from being checked
        ' without journal tracing: checking the driver box checks the journal box, and unchecking
        ' the journal box unchecks the driver box.
        If chkTraceDriver.IsChecked Then
            chkTraceJournal.IsChecked = True
        End If
        SetButtonStates()
    End Sub
    Private Sub chkTraceJournal_Click(sender As Object, e As RoutedEventArgs) Handles chkTraceJournal.Click
        If Not chkTraceJournal.IsChecked Then chkTraceDriver.IsChecked = False
        SetButtonStates()
    End Sub


    '***********************************************************************
    Private Function ServicesStop() As Boolean
        Dim intEnter As Integer
        Dim ServiceCtl As ServiceProcess.ServiceController = Nothing, Good As Boolean       'Dont want to get one global one because the average user probably is not going to ever have the service on remotely
        'However if they do they don't want to restart their service on the local machine
        'Keeps a load down on the Service Com, because every call another thread can be created to handle that call. 

        Const ProcName As String = "ServicesStop"

        ' Starts True and is combined with And, which does not short-circuit in Visual Basic, so
        ' every service is still asked to stop after an earlier failure.
        Good = True

        Try
            intEnter = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)

            ServiceCtl = New ServiceProcess.ServiceController()

            ServiceCtl.MachineName = SPIStdBaseWLib.MachineName.LocalMachine.ComputerName

            ' For Agent6, the scheduler service is stopped before the agent service, and scheduler
            ' failures are only logged. Agent8 stops only the endpoint agent, and every other
            ' product stops only the agent service.
            If cSPI.MELRADEX_ProductId = MELRADEXBase.ProductIds.Agent6 Then
                Try
                    Good = Good And ServiceStop("SureSyncScheduler9", ServiceCtl)
                Catch ex As Exception
                    cSPI.MELRADEX_ErrAttach(ex:=ex)
                End Try
                Good = Good And ServiceStop("SyncAgent9", ServiceCtl)
            ElseIf cSPI.MELRADEX_ProductId = MELRADEXBase.ProductIds.Agent8 Then
                Good = Good And ServiceStop("SyncEndpointAgent9", ServiceCtl)
            Else
                Good = Good And ServiceStop("SyncAgent9", ServiceCtl)
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "Unable to stop service. ")
            Good = False

        Finally
            If ServiceCtl IsNot Nothing Then
                ServiceCtl.Dispose()
                ServiceCtl = Nothing
            End If

            cSPI.MELRADEXExit(intEnter)
        End Try

        Return Good
    End Function

    Private Function ServiceStop(ServiceName As String, ServiceCtl As ServiceProcess.ServiceController) As Boolean
        Dim Wait As Boolean, Good As Boolean = True
        Try

            ' The shared controller is pointed at this service name; Refresh at the top of each
            ' pass re-reads its status.
            ServiceCtl.ServiceName = ServiceName

            Do
                ServiceCtl.Refresh()
                ' A Stopped status ends the loop. StopPending waits half a second and checks
                ' again. Any other status issues Stop and checks again.
                If ServiceCtl.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                    cSPI.cMELRADEXLog.InsertMsg(ServiceCtl.ServiceName & " service successfully stopped. ")
                    Exit Do
                End If

                If ServiceCtl.Status = ServiceProcess.ServiceControllerStatus.StopPending Then
                    System.Threading.Thread.Sleep(500)  'milliseconds, 1/2 second.
                Else
                    ServiceCtl.Stop()
                    Wait = True  'After we stop it, we have to wait.
                End If
            Loop

            ' The extra 1.5 seconds is spent only when this call issued the Stop, not when the
            ' service was already stopped.
            If Wait Then System.Threading.Thread.Sleep(1500)

        Catch ex As InvalidOperationException
            ' ServiceController raises InvalidOperationException, for example when the service is
            ' not installed. For the scheduler service this is expected and Good stays True; for
            ' the others the user is alerted and False is returned.
            cSPI.MELRADEX_ErrAttach(ex:=ex)  'just log it
            If ServiceName = "SureSyncScheduler9" Then
                'We will do this on purpose. 
                'just ignore
            Else
                'Ignoring the error never helped, so an error should alert the user.
                g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(5049), ServiceCtl.ServiceName, ServiceCtl.MachineName) & vbNewLine & MELRADEXException.MELRADEX_ExceptionMessage(ex), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Good = False
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, String.Format("Error attempting to stop service={0} on {1}", ServiceCtl.ServiceName, ServiceCtl.MachineName))
            Good = False
        End Try
        Return Good
    End Function

    '****************************************************************************************
    Private Function ServicesStart() As Boolean
        Dim intEnter As Integer
        Dim ServiceCtl As ServiceProcess.ServiceController = Nothing       'Dont want to get one global one because the average user probably is not going to ever have the service on remotely
        'However if they do they don't want to restart their service on the local machine
        'Keeps a load down on the Service Com, because every call another thread can be created to handle that call. 
        Dim Good As Boolean = True

        Const ProcName As String = "ServicesStart"

        Try
            intEnter = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)

            ServiceCtl = New ServiceProcess.ServiceController()
            ServiceCtl.MachineName = SPIStdBaseWLib.MachineName.LocalMachine.ComputerName

            ' Start order is the reverse of ServicesStop: the agent service before the scheduler
            ' service, with scheduler failures only logged.
            If cSPI.MELRADEX_ProductId = MELRADEXBase.ProductIds.Agent6 Then
                Good = Good And ServiceStart("SyncAgent9", ServiceCtl)
                Try
                    Good = Good And ServiceStart("SureSyncScheduler9", ServiceCtl)
                Catch ex As Exception
                    cSPI.MELRADEX_ErrAttach(ex:=ex)
                End Try
            ElseIf cSPI.MELRADEX_ProductId = MELRADEXBase.ProductIds.Agent8 Then
                Good = Good And ServiceStart("SyncEndpointAgent9", ServiceCtl)
            Else
                Good = Good And ServiceStart("SyncAgent9", ServiceCtl)
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "Unable to start service.")
            Good = False

        Finally
            If ServiceCtl IsNot Nothing Then
                ServiceCtl.Dispose()
                ServiceCtl = Nothing
            End If

            cSPI.MELRADEXExit(intEnter)
        End Try

        Return Good
    End Function

    Private Function ServiceStart(ServiceName As String, ServiceCtl As ServiceProcess.ServiceController) As Boolean
        Dim Wait As Boolean, Good As Boolean = True

        Try
            ' Check existing service
            ServiceCtl.ServiceName = ServiceName

            Do
                ServiceCtl.Refresh()
                ' Paused resumes, Stopped starts, StartPending waits half a second, and Running
                ' ends the loop. Any other status, such as StopPending, is logged as a warning and
                ' checked again at once.
                If ServiceCtl.Status = ServiceProcess.ServiceControllerStatus.Paused Then
                    ServiceCtl.Continue()
                ElseIf ServiceCtl.Status = ServiceProcess.ServiceControllerStatus.Running Then
                    cSPI.cMELRADEXLog.InsertMsg(ServiceCtl.ServiceName & " service successfully started. ")
                    Exit Do
                ElseIf ServiceCtl.Status = ServiceProcess.ServiceControllerStatus.StartPending Then
                    System.Threading.Thread.Sleep(500) ' milliseconds, half a second.
                ElseIf ServiceCtl.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                    ServiceCtl.Start()
                    Wait = True  'After we start it, we have to wait.
                Else
                    ' we are into a state we don't handle, log it and check again.
                    cSPI.MELRADEX_ErrClear()
                    cSPIW.SPI_LogEvent(String.Format(SPI_Msg(5045), ServiceCtl.ServiceName), EventLogEntryType.Warning) 'Service "{0}" can't be accessed. 
                End If
            Loop

            ' As in ServiceStop, the 1.5-second wait follows only a Start issued by this call.
            If Wait Then System.Threading.Thread.Sleep(1500)

        Catch ex As InvalidOperationException
            cSPI.MELRADEX_ErrAttach(ex:=ex)  'just log it
            ' Same rule as ServiceStop: a scheduler failure is logged only, while a failure of any
            ' other service alerts the user and returns False.
            If ServiceName = "SureSyncScheduler9" Then
                'We will do this on purpose. 
                'just ignore
            Else
                'Ignoring the error never helped, so an error should alert the user.
                g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(5047), ServiceCtl.ServiceName, ServiceCtl.MachineName) & vbNewLine & MELRADEXException.MELRADEX_ExceptionMessage(ex), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Good = False
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, String.Format("Error attempting to start service={0} on {1}", ServiceCtl.ServiceName, ServiceCtl.MachineName))
            Good = False
        End Try

        Return Good
    End Function

    Private Function AnyServiceBusy() As Boolean
        Dim intEnter As Integer
        Dim ServiceCtl As ServiceProcess.ServiceController = Nothing, Good As Boolean       'Dont want to get one global one because the average user probably is not going to ever have the service on remotely
        'However if they do they don't want to restart their service on the local machine
        'Keeps a load down on the Service Com, because every call another thread can be created to handle that call. 

        Const ProcName As String = "AnyServiceBusy"

        ' Returns True only when the product's main service is Running. StartPending, stopped,
        ' missing and any error all give False, and SaveChanges then treats the service as not
        ' running.
        Good = False

        Try
            intEnter = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)

            ServiceCtl = New ServiceProcess.ServiceController()

            ServiceCtl.MachineName = SPIStdBaseWLib.MachineName.LocalMachine.ComputerName

            ' Agent8 checks the endpoint agent; all other products, including Agent6, check the
            ' agent service.
            If cSPI.MELRADEX_ProductId = MELRADEXBase.ProductIds.Agent6 Then
                ServiceCtl.ServiceName = "SyncAgent9"
            ElseIf cSPI.MELRADEX_ProductId = MELRADEXBase.ProductIds.Agent8 Then
                ServiceCtl.ServiceName = "SyncEndpointAgent9"
            Else
                ServiceCtl.ServiceName = "SyncAgent9"
            End If

            ' Check existing service
            ServiceCtl.Refresh()
            If ServiceCtl.Status = ServiceProcess.ServiceControllerStatus.Running Then Good = True

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "Unable to start service.")
        Finally
            If ServiceCtl IsNot Nothing Then
                ServiceCtl.Dispose()
                ServiceCtl = Nothing
            End If

            cSPI.MELRADEXExit(intEnter)
        End Try

        Return Good
    End Function

    '******************************************************************************************************************
    Private Sub btnResetConfig_Click(sender As Object, e As RoutedEventArgs) Handles btnResetConfig.Click
        Dim intEnter As Integer

        Const ProcName As String = "btnResetConfig_Click"

        Try
            intEnter = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)

            ' Reset is refused while options edits are pending, so they are not lost unnoticed.
            If btnSaveOptions.IsEnabled Then
                g_WPFThemes.DisplayAlert(SPI_Msg(5752))
                Exit Sub
            End If


            ' Nothing is touched until the user confirms; after that the database is deleted and
            ' the window closes.
            If g_WPFThemes.DisplayConfirm(SPI_Msg(6501) & SPI_Msg(6502), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True) = False Then Exit Sub

            ' Clearing m_LocalService also stops MainWindow_Closing from running its
            ' empty-configuration delete during the Close below.
            Servers.Clear()
            m_LocalService = Nothing

            g_clsValriRia.DeleteXMLDatabase(cSPI)

            g_WPFThemes.DisplayAlert(SPI_Msg(6503) & SPI_Msg(6504), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)

            'Close down the utility now, restart to load the default options. 
            'Otherwise the startinfg and stoping of the service just isnt enough tto guarantee they will be reloaded.
            Close()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(intEnter)
        End Try
    End Sub

    Private Sub txtAccessName_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtTracePath.TextChanged
        SetButtonStates()
    End Sub

    Private Sub ListAdaptersCheckBox_Click(sender As Object, e As RoutedEventArgs)
        If g_clsValriRia.AnyChangesPending Then
            'nop
        End If
        SetButtonStates()
    End Sub

    Private Sub comboListeners_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles comboListeners.SelectionChanged
        Dim intEnter As Integer

        Const ProcName As String = "comboListeners_SelectionChanged"

        Try
            intEnter = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)

            ' The previous connection is validated and saved before the selection moves. If that
            ' save throws a MELRADEXException, the assignment below is skipped, so
            ' m_LastListenItemSelected still holds the old connection and the catch puts it back
            ' as the selection.
            If m_LastListenItemSelected IsNot Nothing Then SaveNewListenerChange()

            If comboListeners.SelectedItem Is Nothing Then
                m_LastListenItemSelected = Nothing
            Else

                m_LastListenItemSelected = CType(comboListeners.SelectedItem, ValriRiaLib.ConnectionConfig)
            End If


            LoadListenerDisplay()

        Catch ex As LandaRia.MELRADEXException
            g_WPFThemes.DisplayAlert(LandaRia.MELRADEXException.MELRADEX_ExceptionMessage(ex), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            comboListeners.SelectedItem = m_LastListenItemSelected

        Finally
            cSPI.MELRADEXExit(intEnter)
        End Try

    End Sub

    Private Sub btnListenConfigAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnListenConfigAdd.Click
        Dim intEnter As Integer

        Const ProcName As String = "btnListenConfigAdd_Click"

        Try
            intEnter = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)

            ' Adding is refused while the current listener has unsaved edits, so the
            ' SaveNewListenerChange call below normally finds nothing to save.
            If btnListenSaveConfig.IsEnabled Then
                g_WPFThemes.DisplayAlert(SPI_Msg(5752))
                Exit Sub
            End If

            SaveNewListenerChange()
            ' The new connection is added to the local service configuration looked up by the
            ' upper-case computer name.
            Dim NewConnection As ConnectionConfig = g_clsValriRia.FindOrCreateServiceConfig(SPIStdBaseWLib.MachineName.LocalMachine.ComputerNameUpper, "").AddConnection

            ' Cleared first, so the selection change raised by setting SelectedValue does not try
            ' to save the previous connection. The combo then selects by the new AgentConfigId,
            ' and the field is set to the new connection directly.
            m_LastListenItemSelected = Nothing
            comboListeners.SelectedValue = NewConnection.AgentConfigId()
            m_LastListenItemSelected = NewConnection

            SetButtonStates()

        Catch ex As LandaRia.MELRADEXException
            g_WPFThemes.DisplayAlert(LandaRia.MELRADEXException.MELRADEX_ExceptionMessage(ex), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(intEnter)
        End Try

    End Sub


    Private Sub btnListenConfigRemove_Click(sender As Object, e As RoutedEventArgs) Handles btnListenConfigRemove.Click
        Dim intEnter As Integer

        Const ProcName As String = "btnListenConfigRemove_Click"

        Try
            intEnter = cSPI.MELRADEXEnter(ModuleName & "." & ProcName)

            If btnListenSaveConfig.IsEnabled Then
                g_WPFThemes.DisplayAlert(SPI_Msg(5752))
                Exit Sub
            End If

            If comboListeners.SelectedItem Is Nothing Then
                g_WPFThemes.DisplayAlert(SPI_Msg(4616), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400) '"Please first select the client you wish to remove. 
                Exit Sub
            End If

            ' The id comes from m_LastListenItemSelected, which the selection handler keeps equal
            ' to the selected item.
            m_LocalService.DeleteConnection(m_LastListenItemSelected.AgentConfigId)
            ' Cleared before deselecting, so the resulting selection change does not try to save
            ' the deleted connection.
            m_LastListenItemSelected = Nothing

            ' Deselecting raises the selection handler, which hides the listener group through
            ' LoadListenerDisplay.
            comboListeners.SelectedIndex = -1
            SetButtonStates()

        Catch ex As LandaRia.MELRADEXException
            g_WPFThemes.DisplayAlert(LandaRia.MELRADEXException.MELRADEX_ExceptionMessage(ex), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(intEnter)
        End Try

    End Sub

    '****************************************************************************************************************
    Private Sub MainWindow_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        WPFScreen.FitOntoScreen(Me, e)
    End Sub

    Private Sub chkAnnounceDiscovery_Checked(sender As Object, e As RoutedEventArgs) Handles chkAnnounceDiscovery.Click 'Checked, but changed to CLick because cehck resets when disabled. 
        SetButtonStates()
    End Sub

    ''' <summary>
    ''' Like the other edit handlers, this only calls SetButtonStates, which recomputes the buttons
    ''' from the model's dirty flag rather than from the control's value.
    ''' </summary>
    Private Sub txtListenAccessName_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtListenAccessName.TextChanged
        SetButtonStates()
    End Sub

    Private Sub numListenPort_ValueChanged(sender As Object, e As RadRangeBaseValueChangedEventArgs) Handles numListenPort.ValueChanged
        SetButtonStates()
    End Sub

    Private Sub chkForConfig_Checked(sender As Object, e As RoutedEventArgs) Handles chkForConfig.Click 'Checked, but changed to CLick because cehck resets when disabled.
        SetButtonStates()
    End Sub

    Private Sub chkTraceIOAllJobs_Click(sender As Object, e As RoutedEventArgs) Handles chkTraceIOAllJobs.Click
        SetButtonStates()
    End Sub

    Private Sub chkTraceJournalAllJobs_Click(sender As Object, e As RoutedEventArgs) Handles chkTraceJournalAllJobs.Click
        SetButtonStates()
    End Sub

End Class
