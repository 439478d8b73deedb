' Hosts a tabbed property editor for whatever TreeObjectItem is bound as the DataContext, and
' routes the Apply and Cancel buttons to that item's ApplyUpdates and CancelUpdates. When a tab is
' selected, the control records the tab's property type from the first part of the tab's Uid and
' sets the global g_HelpTopicId from the second part. Before the selection leaves a tab, the
' control validates that tab's input using the recorded type and cancels the switch while errors
' remain. That validation depends on SelectionChanged having run first, since the recorded type
' starts as None. The tab control is themed in the constructor; the control and its panel are
' themed once, on the first Loaded that finds g_WPFThemes available.
Imports Telerik.Windows.Controls
Imports ElvaVo
Imports LandaRia
Imports GalbeTec
Imports SyncCommonLib
Imports WelreRix
Imports System.Data.Entity

Namespace SyncDesktop
''' <summary>
''' Interaction logic for PropertiesControl.xaml
''' </summary>
Partial Public Class PropertiesControl
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Prefixes the method name handed to MELRADEXEnter, so each entry call carries
    ''' "PropertiesControl.&lt;method&gt;".
    ''' </summary>
    Private Const ModuleName As String = "PropertiesControl"

    ''' <summary>
    ''' Guards the theming in the Loaded handler, which WPF can raise again whenever the control is
    ''' reattached to the visual tree. It is set only after g_WPFThemes exists, so a Loaded that
    ''' arrives before the themes are ready is retried on the next Loaded.
    ''' </summary>
    Private m_ControlLoaded As Boolean = False
    ''' <summary>
    ''' Type of the tab currently shown. TabControl_SelectionChanged writes it and
    ''' PreviewSelectionChanged reads it to choose what to validate; it stays None until the first
    ''' tab selection, so no validation happens before then.
    ''' </summary>
    Private m_CurTabPropertyType As TreeObjectItem.UIPropertyTabs = TreeObjectItem.UIPropertyTabs.None

    Public Sub New()
        InitializeComponent()
        ' The tab control exists as soon as InitializeComponent returns, so it is themed here
        ' rather than waiting for Loaded.
        g_WPFThemes.SetRadTabTheme(Me.TabControl)
    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Dim RC As Integer
        Try
            ' The RC returned here goes back to MELRADEXExit in Finally, so the enter/exit pair
            ' closes on every path, including the early Exit Sub and exceptions.
            RC = cSPI.MELRADEXEnter(ModuleName & ".btnCancel_Click")
            'set selected index back to 0 so actions resets back to general tab (so prompted if dirty param later changed)
            If Me.DataContext Is Nothing Then
                Exit Sub
            End If
            ' The CType throws if the DataContext is not a TreeObjectItem; the Catch reports it
            ' through DebugNotify and the tab index is then left where it was.
            CType(Me.DataContext, TreeObjectItem).CancelUpdates()
            ' CancelUpdates runs first, so the validation that PreviewSelectionChanged performs
            ' for this index change sees the item after cancellation, not the abandoned edits.
            Me.TabControl.SelectedIndex = 0
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(RC)
        End Try
    End Sub

    ''' <summary>
    ''' Runs before a tab switch commits; marking the event handled keeps the current tab selected,
    ''' so the user cannot leave a tab whose input fails validation.
    ''' </summary>
    Private Sub TabControl_PreviewSelectionChanged(sender As System.Object, e As Telerik.Windows.Controls.RadSelectionChangedEventArgs) Handles TabControl.PreviewSelectionChanged
        'check validity of data entry in current tab
        Try
            ' The TypeOf test lets the cast below proceed without risk of an invalid-cast
            ' exception and skips silently when nothing, or another type, is bound.
            If Me.DataContext Is Nothing OrElse TypeOf Me.DataContext Is TreeObjectItem = False Then
                Exit Sub
            End If
            ' Before any tab has been selected there is no recorded tab type to validate against.
            If m_CurTabPropertyType = TreeObjectItem.UIPropertyTabs.None Then
                Exit Sub
            End If
            Dim TOI As TreeObjectItem = CType(Me.DataContext, TreeObjectItem)
            ' A deleted item is never validated, so tab switches on it are never blocked.
            If TOI.IsDeleted Then
                Exit Sub
            End If
            'check for errors
            TOI.ValidateInput(m_CurTabPropertyType)
            'notify of any errors
            If TOI.HasErrors Then
                ' The alert text is two message strings concatenated in order, shown over this
                ' control.
                g_WPFThemes.DisplayAlert(SPI_Msg(6065) & SPI_Msg(6066), Me)
                ' Setting Handled cancels the pending selection change.
                e.Handled = True
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the item's Error text on a new line after the text of message 6260. This handler casts
    ''' without a TypeOf check, so a DataContext of another type ends in DebugNotify.
    ''' </summary>
    Private Sub btnViewErrors_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnViewErrors.Click
        Try
            If Me.DataContext IsNot Nothing Then
                Dim TOI As TreeObjectItem = CType(Me.DataContext, TreeObjectItem)
                g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(6260) & vbCrLf & "{0}", TOI.Error))
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the theme to the control and its panel only once per instance. That single pass
    ''' depends on m_ControlLoaded and on g_WPFThemes being available.
    ''' </summary>
    Private Sub PropertiesControl_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Try
            If m_ControlLoaded = False Then
                If g_WPFThemes IsNot Nothing Then
                    g_WPFThemes.SetControlToTheme(Me)
                    g_WPFThemes.SetPanelToTheme(Me.panelPage)
                    m_ControlLoaded = True
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Records the newly selected tab's property type, refreshes rule paths for the copy-security
    ''' tab when its source-root state is stale, then picks the help topic for the tab.
    ''' </summary>
    Private Sub TabControl_SelectionChanged(sender As System.Object, e As Telerik.Windows.Controls.RadSelectionChangedEventArgs) Handles TabControl.SelectionChanged
        Dim RC As Integer
        Try
            RC = cSPI.MELRADEXEnter(ModuleName & ".TabControl_SelectionChanged")
            ' Deselection with nothing added leaves the recorded tab type and the help id
            ' unchanged; Finally still runs.
            If e.AddedItems.Count = 0 Then
                Exit Sub
            End If
            ' Only the first added item is used, and it must be a RadTabItem.
            Dim TabItem As RadTabItem = CType(e.AddedItems(0), RadTabItem)
            ' The Uid must be "EnumName|tabid". For example,
            ' "RuleCopySecurity|tabRuleCopySecurity" gives TabID(0)="RuleCopySecurity" and
            ' TabID(1)="tabRuleCopySecurity", which is lowercased to "tabrulecopysecurity" and
            ' selects help id "13". Enum.Parse here is case-sensitive and throws for an unknown
            ' name, while the help match ignores case.
            Dim TabID() As String = TabItem.Uid.Split("|"c)
            ' The tab type is stored before the help lookup, so later validation uses the new tab
            ' even if a later step throws.
            m_CurTabPropertyType = CType([Enum].Parse(GetType(TreeObjectItem.UIPropertyTabs), TabID(0)), TreeObjectItem.UIPropertyTabs)
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("Selected m_CurTabPropertyType={0}", m_CurTabPropertyType), True, True)
            End If

            ' For this tab type the code assumes the DataContext is a DesktopRuleItem and the tab
            ' content is a RuleCopySecurityControl; otherwise the casts throw into the Catch.
            If m_CurTabPropertyType = TreeObjectItem.UIPropertyTabs.RuleCopySecurity Then
                Dim DRI As DesktopRuleItem = CType(DataContext, DesktopRuleItem)
                Dim RCSC As RuleCopySecurityControl = CType(TabItem.Content, RuleCopySecurityControl)
                ' Any one of three conditions triggers RefreshRulePaths: no selected source root,
                ' a combo box selection that is a different object from the item's root (reference
                ' comparison), or a root without a RootPathRow.
                If DRI.SelectedSourceRoot Is Nothing OrElse RCSC.comboSourceRoots.SelectedItem IsNot DRI.SelectedSourceRoot OrElse DRI.SelectedSourceRoot.RootPathRow Is Nothing Then
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("Forcing Selection of SelectedSourceRoot", True, True)
                    End If
                    DRI.RefreshRulePaths()
                End If
            End If

            'set current help topic id
            Select Case TabID(1).ToLower
                'Jobs
                Case "tabjobgeneral"
                    g_HelpTopicId = "2"
                Case "tablpjobgeneral"
                    g_HelpTopicId = "500"
                Case "tabsqljobgeneral"
                    g_HelpTopicId = "414"
                Case "tabrestorejobgeneral"
                    g_HelpTopicId = "108"

                'Schedule
                Case "tabschedulegeneral"
                    g_HelpTopicId = "27"
                Case "tabsqlschedulegeneral"
                    g_HelpTopicId = "430"

                'Monitors
                Case "tabmonitorgeneral"
                    g_HelpTopicId = "43"
                Case "tablpmonitorgeneral"
                    g_HelpTopicId = "514"

                'Machines
                Case "tabrootgeneral"
                    g_HelpTopicId = ""
                Case "tabsqlrootgeneral"
                    g_HelpTopicId = ""
                Case "tablprootgeneral"
                    g_HelpTopicId = ""

                'sources/destinations
                Case "tabrulegeneral"
                    g_HelpTopicId = "16"
                Case "tabrestorerulegeneral"
                    g_HelpTopicId = "119"
                Case "tablprulegeneral"
                    g_HelpTopicId = "506"

                    'Enterprise sql
                Case "tabsqlsource"
                    g_HelpTopicId = "415"
                Case "tabsqldestination"
                    g_HelpTopicId = "416"
                Case "tabsqlrestoreoptions"
                    g_HelpTopicId = "428"
                Case "tabrestoreoptions"
                    g_HelpTopicId = "417"
                Case "tabrestorefiles"
                    g_HelpTopicId = "418"
                Case "tabsqlrestorefilemaps"
                    g_HelpTopicId = "429"

                    'security
                Case "tabrootsecurity"
                    g_HelpTopicId = "86"
                Case "tabsqlrootsecurity"
                    g_HelpTopicId = "419"
                    g_HelpTopicId = "86"
                Case "tablprootsecurity"
                    g_HelpTopicId = "86"
                Case "tabmonitorsecurity"
                    g_HelpTopicId = "49"
                Case "tablpmonitorsecurity"
                    g_HelpTopicId = "519"
                Case "tabschedulesecurity"
                    g_HelpTopicId = "34"
                Case "tabsqlschedulesecurity"
                    g_HelpTopicId = "438"
                Case "tabjobsecurity"
                    g_HelpTopicId = "8"
                Case "tabrestorejobsecurity"
                    g_HelpTopicId = "114"
                Case "tablpjobsecurity"
                    g_HelpTopicId = ""
                Case "tabsqljobsecurity"
                    g_HelpTopicId = ""

                    'core components
                Case "tabscheduleoptions"
                    g_HelpTopicId = "30"
                Case "tabschedulejobs"
                    g_HelpTopicId = "31"
                Case "tabmonitorjobs"
                    g_HelpTopicId = "47"


                Case "tabfrequency"
                    g_HelpTopicId = "39"
                Case "tabsqlfrequency"
                    g_HelpTopicId = "432"

                Case "tabrepeat"
                    ' Outside the SQLProtection ribbon tab, "tabrepeat" leaves the previous help
                    ' id in place and exits; Finally still calls MELRADEXExit.
                    If g_SelectedRibbonTab <> MainWindow.SelectedTabType.SQLProtection Then
                        Exit Sub
                    End If
                    g_HelpTopicId = "433"

                Case "tabalerts"
                    g_HelpTopicId = "24"
                Case "tablpalerts"
                    g_HelpTopicId = ""
                Case "tabsqlalerts"
                    g_HelpTopicId = "434"
                Case "tabmonitoralerts"
                    g_HelpTopicId = "42"
                Case "tablpmonitoralerts"
                    g_HelpTopicId = "517"

                Case "tabscripts"
                    g_HelpTopicId = "33"
                Case "tabsqlscripts"
                    g_HelpTopicId = "435"
                Case "tabmonitorscripts"
                    g_HelpTopicId = "48"
                Case "tablpmonitorscripts"
                    g_HelpTopicId = ""

                Case "tablogging"
                    g_HelpTopicId = "28"
                Case "tabsqllogging"
                    g_HelpTopicId = "436"
                Case "tabmonitorlogging"
                    g_HelpTopicId = "45"
                Case "tablpmonitorlogging"
                    g_HelpTopicId = "518"

                Case "tabmonitorintervals"
                    g_HelpTopicId = "44"
                Case "tablpmonitorintervals"
                    g_HelpTopicId = "515"

                Case "tabmonitoroptions"
                    g_HelpTopicId = "46"
                Case "tablpmonitoroptions"
                    g_HelpTopicId = "516"
                Case "tablplogging"
                    g_HelpTopicId = ""

                Case "tabsqlbackupoptions"
                    g_HelpTopicId = "437"

                Case "tabjobrootpaths"
                    g_HelpTopicId = "7"
                Case "tablpjobserverrootpaths"
                    g_HelpTopicId = "501"
                Case "tablpclientrootpaths"
                    g_HelpTopicId = "502"

                Case "tabjoboptions"
                    g_HelpTopicId = "3"
                Case "tabrestorejoboptions"
                    g_HelpTopicId = "109"
                Case "tablpjoboptions"
                    g_HelpTopicId = "503"

                Case "tabjobperformance"
                    g_HelpTopicId = "4"
                Case "tabrestorejobperformance"
                    g_HelpTopicId = "110"
                Case "tablpjobperformance"
                    g_HelpTopicId = "504"

                Case "tabjobrules"
                    g_HelpTopicId = "6"
                Case "tablpjobrules"
                    g_HelpTopicId = "505"
                Case "tabrestorejobrules"
                    g_HelpTopicId = "112"

                Case "tabjobstatistics"
                    g_HelpTopicId = "9"
                Case "tabrestorejobstatistics"
                    g_HelpTopicId = "115"

                    'rules
                Case "tabruleroots"
                    g_HelpTopicId = "19"
                Case "tabrestoreruleroots"
                    g_HelpTopicId = "123"
                Case "tabarchiveruleroots"
                    g_HelpTopicId = "22"
                Case "tablpruleroots"
                    g_HelpTopicId = "507"
                Case "tablpsourceroot"
                    g_HelpTopicId = "507"
                Case "tabrulefilemasks"
                    g_HelpTopicId = "15"
                Case "tabrestorerulefilemasks"
                    g_HelpTopicId = "118"
                Case "tabarchiverulefilemasks"
                    g_HelpTopicId = "118"
                Case "tablprulefilemasks"
                    g_HelpTopicId = "508"
                Case "tabruledates"
                    g_HelpTopicId = "14"
                Case "tabrestoreruledates"
                    g_HelpTopicId = "117"
                Case "tablpruledates"
                    g_HelpTopicId = "509"
                Case "tabruleattributes"
                    g_HelpTopicId = "12"
                Case "alertfilters"
                    ' Several tab types share the "alertfilters" id, so the recorded tab type
                    ' decides the topic. For ScheduleAlertFilters the DataContext must be a
                    ' DesktopScheduleItem: IsMonitor gives "42" and otherwise "24". Every other
                    ' tab type gives "619".
                    If m_CurTabPropertyType = TreeObjectItem.UIPropertyTabs.ScheduleAlertFilters Then
                        If CType(DataContext, DesktopScheduleItem).IsMonitor Then
                            g_HelpTopicId = "42"
                        Else
                            g_HelpTopicId = "24"
                        End If
                    Else
                        g_HelpTopicId = "619"
                    End If
                Case "tabrulefolderattributes"
                    g_HelpTopicId = "618"
                Case "tabrestoreruleattributes"
                    g_HelpTopicId = "116"
                Case "tablpruleattributes"
                    g_HelpTopicId = "510"
                Case "tabruleoptions"
                    g_HelpTopicId = "18"
                Case "tabrestoreruleoptions"
                    g_HelpTopicId = "121"
                Case "tablpruleoptions"
                    g_HelpTopicId = "511"
                Case "tabruleopenfile"
                    g_HelpTopicId = "17"
                Case "tabrestoreruleopenfile"
                    g_HelpTopicId = "120"
                Case "tablpruleopenfile"
                    g_HelpTopicId = "513"
                Case "tabrulecopysecurity"
                    g_HelpTopicId = "13"
                Case "tablprulecopysecurity"
                    g_HelpTopicId = "512"
                Case "tabrulerestoreoptions"
                    g_HelpTopicId = "122"
                Case "tabrulearchive"
                    g_HelpTopicId = "124"

                    'server
                Case "tabservergeneral"
                    g_HelpTopicId = "606"
                Case "tabserveroptions"
                    g_HelpTopicId = "613"
                Case "tabserverusage"
                    g_HelpTopicId = "614"
                Case "tabserverthrottling"
                    g_HelpTopicId = "608"
                Case "tabserverlogging"
                    g_HelpTopicId = "607"

                    'listening
                Case "tablistengeneral"
                    g_HelpTopicId = "609"
                Case "tablistenoptions"
                    g_HelpTopicId = "610"

                    'connections
                Case "tabconnectionservers"
                    g_HelpTopicId = "611"
                Case "tabconnectionthrottling"
                    g_HelpTopicId = "615"
                Case Else
                    ' An unrecognised tab id changes the help topic only on the SQLProtection
                    ' ribbon tab; elsewhere the previous value remains.
                    If g_SelectedRibbonTab = MainWindow.SelectedTabType.SQLProtection Then
                        g_HelpTopicId = "400"
                    End If
            End Select

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(RC)
        End Try
    End Sub

    ''' <summary>
    ''' Async Sub because it is an event handler that awaits a dispatcher yield; after the Await,
    ''' execution resumes on the UI dispatcher, so the control and item are touched on the UI
    ''' thread.
    ''' </summary>
    Private Async Sub btnApply_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnApply.Click
        Dim RC As Integer
        Try
            RC = cSPI.MELRADEXEnter(ModuleName & ".btnApply_Click")

            'set focus so if dirty the lost focus event is fired
            Me.btnApply.Focus()

            'apply updates
            If Me.DataContext Is Nothing Then
                Exit Sub
            End If
            ' Shows the busy state before any saving work begins.
            g_MainWindow.DesktopBusyStart("Saving Changes...")
            ' Yielding at Background priority queues the rest of this method behind
            ' higher-priority dispatcher work such as rendering and input. The busy indicator
            ' therefore draws before the synchronous ApplyUpdates occupies the UI thread.
            Await System.Windows.Threading.Dispatcher.Yield(System.Windows.Threading.DispatcherPriority.Background)

            Dim SelectedItem As TreeObjectItem = CType(Me.DataContext, TreeObjectItem)
            ' When the item cannot be updated, the pending edits are discarded after the alert, so
            ' the form returns to the item's unedited state rather than holding unsaved changes.
            If SelectedItem.CanUpdate = False Then
                g_WPFThemes.DisplayAlert(SPI_Msg(6408))
                SelectedItem.CancelUpdates()
                Exit Sub
            End If

            ' Runs synchronously on the UI thread; an exception from it goes to DebugNotify and
            ' the busy state is still cleared in Finally.
            SelectedItem.ApplyUpdates()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            ' Clearing the busy state here covers the CanUpdate exit and a failing ApplyUpdates as
            ' well as success. MELRADEXExit follows with the RC from entry.
            g_MainWindow.DesktopBusyEnd()
            cSPI.MELRADEXExit(RC)
        End Try

    End Sub

End Class
End Namespace
