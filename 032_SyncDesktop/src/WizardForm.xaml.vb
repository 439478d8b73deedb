' A WPF dialog that hosts a creation wizard for one tree object. A constructor picks the window
' title from the object's kind, and Loaded builds a fresh WizardNavigation on WPFHost, links it to
' this window and the object, and shows the first page returned by the object's RunWizard.
' WizardCompleted sets DialogResult, which closes the window, and Closing then sees a value and
' skips cancellation. A close with no DialogResult calls WPFHost.CancelWizard instead. Help topics
' come from the navigation's DataContextOverride when one is set, otherwise from the object.
Imports System.Windows.Input
Imports System.Threading
Imports SPIEMailLib.Email
Imports GalbeTec.WPFScreen
Imports GalbeTec.SPIMessageBox
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Data
Imports ElvaVo

Namespace SyncDesktop
    ''' <summary>
    ''' Interaction logic for WizardForm.xaml
    ''' </summary>
    Partial Class WizardForm
        Inherits System.Windows.Window

        Private Const ModuleName As String = "WizardForm"

        Private m_ObjType As MELRADEXEnums.PropertyPageTypes
        ''' <summary>
        ''' The object whose wizard is shown; Loaded, Help_Click and the window's data bindings all
        ''' depend on it.
        ''' </summary>
        Private m_FolderItem As TreeObjectItem
        Private m_NewRuleNum As Integer
        Private m_WizNav As WizardNavigation

        Private Sub WizardForm_Closed(sender As Object, e As System.EventArgs) Handles Me.Closed
            Dim RetVal As Integer
            Try
                ' The value returned by MELRADEXEnter is passed to MELRADEXExit in Finally, so
                ' each trace entry is paired with an exit.
                RetVal = cSPI.MELRADEXEnter("WizardForm.WizardForm_Closed", LandaRia.MELRADEXBase.EnterExitTraceLevels.Procedures)

            Catch ex As Exception
                Call SPI_AssertNotify(ex, "", "")

            Finally
                Call cSPI.MELRADEXExit(RetVal)

            End Try

        End Sub

        ''' <summary>
        ''' Setting DialogResult on a window shown with ShowDialog also closes it. Either value
        ''' tells Closing that the wizard has finished or been cancelled already.
        ''' </summary>
        Friend Sub WizardCompleted(ByVal Canceled As Boolean)

            If Canceled Then
                DialogResult = False
            Else
                DialogResult = True
            End If

        End Sub

        Private Sub WizardForm_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
            Dim RetVal As Integer
            ' Called before the Try, so RetVal already holds the entry result when Finally pairs
            ' it with MELRADEXExit, even if setup throws.
            RetVal = cSPI.MELRADEXEnter("WizardForm.WizardForm_Loaded", LandaRia.MELRADEXBase.EnterExitTraceLevels.Procedures)

            Try

                Icon = g_MainIcon
                g_WPFThemes.SetWindowToTheme(Me)
                g_WPFThemes.SetPanelToTheme(panelBusy)

                MinHeight = 500 ' if less lots of issues on WPF Color Picker
                MinWidth = 480
                ' Any navigation left over from an earlier wizard is dropped and replaced, so each
                ' opening starts at Direction.Start with this window attached.
                If WPFHost.WizNav IsNot Nothing Then
                    WPFHost.WizNav = Nothing
                End If
                WPFHost.WizNav = New WizardNavigation()
                WPFHost.WizNav.NextOperation = WizardNavigation.Direction.Start
                WPFHost.WizNav.WizardForm = Me
                WPFHost.DesktopObject = m_FolderItem
                WPFHost.WizardFormObject = Me
                ' The first page comes from the folder item, which receives the navigation object
                ' already set to Start and pointing at this form.
                WPFHost.InnerContent.Content = m_FolderItem.RunWizard(WPFHost.WizNav)

                ' Bindings in the window resolve against the folder item.
                DataContext = m_FolderItem
                Call GalbeTec.WPFScreen.FitOntoScreen(Me)

                ' Focus moves into the page only after a 100 ms wait on a pool thread, which
                ' happens after Loaded has returned. Dispatcher.Invoke runs the action back on the
                ' UI thread, because WPF elements may only be touched there. MoveFocus Next then
                ' lands on the first focusable control in the page.
                Dim act As Action = Sub()
                                        FocusManager.SetFocusedElement(WPFHost, WPFHost.InnerContent)
                                        WPFHost.InnerContent.MoveFocus(New System.Windows.Input.TraversalRequest(FocusNavigationDirection.Next))
                                    End Sub
                Task.Factory.StartNew(Sub()
                                          Thread.Sleep(100)
                                          Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal, act)
                                      End Sub)

            Catch ex As Exception
                Call SPI_AssertNotify(ex, "", "")

            Finally
                Call cSPI.MELRADEXExit(RetVal)


            End Try

        End Sub

        ''' <summary>
        ''' Constructor for a new rule: stores the object type and the proposed rule number, and
        ''' uses a fixed title.
        ''' </summary>
        Public Sub New(ByVal ObjType As MELRADEXEnums.PropertyPageTypes, ByVal FolderItem As TreeObjectItem, ByVal NewRuleNum As Integer)
            m_ObjType = ObjType
            m_FolderItem = FolderItem
            m_NewRuleNum = NewRuleNum
            InitializeComponent()
            Title = "Create New Rule"
        End Sub

        ''' <summary>
        ''' Constructor for other objects, where the title depends on the object's kind; for
        ''' example, a Schedule whose IsMonitor is set gets Msg5343, and a Job whose IsRestore is
        ''' set gets Msg5346.
        ''' </summary>
        Public Sub New(ByVal FolderItem As TreeObjectItem, ByVal SkipApplyUpdates As Boolean)
            InitializeComponent()
            m_FolderItem = FolderItem
            Select Case FolderItem.FolderType
                Case TreeObjectItem.TreeObjectType.Schedule
                    Dim mySchedItem As DesktopScheduleItem = CType(FolderItem, DesktopScheduleItem)
                    If (mySchedItem.IsMonitor) Then
                        Title = SPI_Msg(SPIMSG.Msg5343)
                    ElseIf (mySchedItem.IsSqlProtectionObject) Then
                        Title = SPI_Msg(SPIMSG.Msg6432)
                    Else
                        Title = SPI_Msg(SPIMSG.Msg5344)
                    End If
                Case TreeObjectItem.TreeObjectType.Job
                    Dim myJobItem As DesktopJobItem = CType(FolderItem, DesktopJobItem)

                    If (myJobItem.IsRestore) Then
                        Title = SPI_Msg(SPIMSG.Msg5346)
                    Else
                        Title = SPI_Msg(SPIMSG.Msg5345)
                    End If
                Case TreeObjectItem.TreeObjectType.Connection
                    Title = "Create New Outbound Connection"
                Case TreeObjectItem.TreeObjectType.Listen
                    Title = "Create New Listening Connection"
                Case TreeObjectItem.TreeObjectType.Server
                    Title = "Create Computer Configuration"
                Case Else
                    ' An item whose FolderType matched none of the cases above still gets the
                    ' computer title if it is a ServerItem.
                    If TypeOf FolderItem Is ServerItem Then
                        Title = "Create Computer Configuration"
                    Else
                        Title = SPI_Msg(SPIMSG.Msg6115)
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Keeps BusyIndicator in step with tbBusy: non-empty text turns IsBusy on, and empty or
        ''' Nothing text turns it off. IsBusy is only written when it would change, and any error is
        ''' ignored.
        ''' </summary>
        Private Sub BusyMessage_Updated(sender As Object, e As DataTransferEventArgs)
            Try

                If Not String.IsNullOrEmpty(tbBusy.Text) Then
                    If Not BusyIndicator.IsBusy Then
                        BusyIndicator.IsBusy = True
                    End If
                Else
                    If BusyIndicator.IsBusy Then
                        BusyIndicator.IsBusy = False
                    End If
                End If
            Catch ex As Exception
                'Just eat the error
            End Try
        End Sub

        Private Sub Help_Click(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
            Dim RetVal As Integer
            Dim HelpID As String = "1"
            Try
                RetVal = cSPI.MELRADEXEnter("WizardForm.Help_Click", LandaRia.MELRADEXBase.EnterExitTraceLevels.Procedures)
                ' A page may set an override context, and its WizardHelpTopicId then wins over the
                ' folder item's. If WizNav is still Nothing, the error is reported and no help is
                ' shown.
                If (WPFHost.WizNav.DataContextOverride IsNot Nothing) Then
                    HelpID = WPFHost.WizNav.DataContextOverride.WizardHelpTopicId
                Else
                    HelpID = m_FolderItem.WizardHelpTopicId
                End If
                cSyncCommon.DisplayHelpTopic(HelpID)

            Catch ex As Exception
                Call g_WPFThemes.DebugNotify(ex, Me, "", "")
            Finally
                Call cSPI.MELRADEXExit(RetVal)
            End Try
        End Sub

        ''' <summary>
        ''' Runs for every close, including the title-bar button. Only a close without a
        ''' DialogResult, as from the title-bar button, cancels the wizard; a False comes from
        ''' CancelWizard, which has already run the Cancel step.
        ''' </summary>
        Private Sub WizardForm_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
            Try
                If DialogResult.HasValue Then
                    Return
                End If
                If WPFHost IsNot Nothing Then
                    WPFHost.CancelWizard()
                End If

            Catch ex As Exception
                Call g_WPFThemes.DebugNotify(ex, Me)
            End Try
        End Sub

    End Class

End Namespace
