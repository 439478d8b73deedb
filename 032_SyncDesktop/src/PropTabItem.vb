' Maps a settings-tab kind to its header text, help topic ID and a newly built WPF content control
' for the global options window. The tab kind is fixed when the object is constructed, and every
' other member derives from it. Reading TabContent builds a fresh control, binds it to MFTObject
' and records which inner control should take initial focus. MFTObject must therefore be set
' before TabContent is read, and InitialFocus only means something after that read.
Imports SyncSQLDBLib

Namespace SyncDesktop
Public Class PropTabItem

    ''' <summary>
    ''' Tab values start at 500. None is 0 and, like any value not listed here, falls through to the
    ''' Case Else branches of Header, HelpTopicId and TabContent.
    ''' </summary>
    Public Enum UIPropertyTabs
        None = 0
        GlobalFtpOptions = 500
        GlobalAlertOptions = 501
        GlobalGeneralOptions = 502
        GlobalArchiveRules = 503
        GlobalAlertSMTP = 504
        GlobalAlertDefn = 505
        GlobalAlertDefaultFilters = 506
        GlobalLoggingOptions = 507
        GlobalPriorityOptions = 508
        GlobalSchedulerOptions = 509
    End Enum

    Private m_TabType As UIPropertyTabs = UIPropertyTabs.None
    Private m_IsSelected As Boolean = False

    ''' <summary>
    ''' TabType is read-only, so the tab kind chosen here cannot change for the life of the object.
    ''' </summary>
    Public Sub New(ByVal TabType As UIPropertyTabs)
        m_TabType = TabType

    End Sub

    Public ReadOnly Property Header() As String
        Get
            ' Most headers come from the SPI_Msg message table. The FTP and alert default filter
            ' tabs return fixed literal text instead of using SPI_Msg.
            Select Case TabType
                Case PropTabItem.UIPropertyTabs.GlobalGeneralOptions
                    Return SPI_Msg(MsgNum.TabHeaderGeneral)
                Case PropTabItem.UIPropertyTabs.GlobalAlertOptions
                    Return SPI_Msg(MsgNum.MessageAlerts)
                Case PropTabItem.UIPropertyTabs.GlobalFtpOptions
                    Return "Ftp"
                Case PropTabItem.UIPropertyTabs.GlobalArchiveRules
                    Return SPI_Msg(MsgNum.TabArchiveRules)
                Case UIPropertyTabs.GlobalAlertDefaultFilters
                    Return "System Alert Filters"
                Case UIPropertyTabs.GlobalAlertSMTP
                    Return SPI_Msg(MsgNum.LblSmtpProfiles)
                Case PropTabItem.UIPropertyTabs.GlobalAlertDefn
                    Return SPI_Msg(MsgNum.LblAlertDefinitions)
                Case PropTabItem.UIPropertyTabs.GlobalLoggingOptions
                    Return SPI_Msg(MsgNum.LabelLogging)
                Case PropTabItem.UIPropertyTabs.GlobalPriorityOptions
                    Return SPI_Msg(MsgNum.TabLabelPriority)
                Case PropTabItem.UIPropertyTabs.GlobalSchedulerOptions
                    Return SPI_Msg(MsgNum.TabHeaderScheduler)
                Case Else
                    Return SPI_Msg(MsgNum.TabHeaderBlank)
            End Select
        End Get
    End Property

    'Return a Help Topic ID for the specific tab opened to.
    Public ReadOnly Property HelpTopicId() As String
        Get
            ' The alert options, default filters, SMTP and alert definition tabs all share the
            ' topic ID "53". None and any unlisted tab type return "1".
            Select Case TabType
                Case PropTabItem.UIPropertyTabs.GlobalGeneralOptions
                    Return "55"
                Case PropTabItem.UIPropertyTabs.GlobalAlertOptions
                    Return "53"
                Case PropTabItem.UIPropertyTabs.GlobalFtpOptions
                    Return "54"
                Case UIPropertyTabs.GlobalArchiveRules
                    Return ""
                Case UIPropertyTabs.GlobalAlertDefaultFilters
                    Return "53"
                Case UIPropertyTabs.GlobalAlertSMTP
                    Return "53"
                Case UIPropertyTabs.GlobalAlertDefn
                    Return "53"
                Case PropTabItem.UIPropertyTabs.GlobalLoggingOptions
                    Return "56"
                Case PropTabItem.UIPropertyTabs.GlobalPriorityOptions
                    Return "57"
                Case PropTabItem.UIPropertyTabs.GlobalSchedulerOptions
                    Return "58"
                Case Else
                    Return "1"
            End Select
        End Get
    End Property

    Public ReadOnly Property TabType() As UIPropertyTabs
        Get
            Return m_TabType
        End Get
    End Property

    Public Property IsSelected() As Boolean
        Get
            Return m_IsSelected
        End Get
        Set(ByVal value As Boolean)
            ' The value is stored only when it differs, and no property change event is raised, so
            ' a binding will not see a change made from code.
            If m_IsSelected <> value Then
                m_IsSelected = value
            End If
        End Set
    End Property

    'The IsBreak flag is used in the treeview for displaying properties. If True.
    'then insert a break between this property line and the following property line. 
    'For example, when True here, a break will be rendered after this property value.
    Private _IsBreak As Boolean
    Public Property IsBreak As Boolean
        Get
            Return _IsBreak
        End Get
        Set(value As Boolean)
            _IsBreak = value
        End Set
    End Property

    'MSFTObject needs to be set before xamlcontrol is retrieved
    Private _MFTObject As TreeObjectItem = Nothing
    Public Property MFTObject As TreeObjectItem
        Get
            Return _MFTObject
        End Get
        Set(value As TreeObjectItem)
            _MFTObject = value
        End Set
    End Property

    Private _InitialFocus As Windows.Controls.Control
    ''' <summary>
    ''' This is set only as a side effect of reading TabContent and is Nothing until then. A read
    ''' that falls to Case Else leaves the previous value in place.
    ''' </summary>
    Public ReadOnly Property InitialFocus As Windows.Controls.Control
        Get
            Return _InitialFocus
        End Get
    End Property

    'Return the appropriate user control based on the current TabType value.
    Public ReadOnly Property TabContent() As System.Windows.Controls.ContentControl
        Get
            ' Each read creates a new control instance, so callers should read once and keep the
            ' result. For example, reading twice for GlobalPriorityOptions yields two separate
            ' GlobalOptionsPriorities controls, and InitialFocus then points at the
            ' txtPriorityName of the second one.
            Dim NewContent As System.Windows.Controls.ContentControl

            Select Case m_TabType
                Case UIPropertyTabs.GlobalAlertOptions
                    NewContent = New GlobalOptionsAlertsControl
                    ' The CType cast is needed because NewContent is typed as ContentControl,
                    ' while the named child control belongs only to the specific control class.
                    _InitialFocus = CType(NewContent, GlobalOptionsAlertsControl).AlertsTabControl

                    ' DataContext receives whatever MFTObject holds at this moment. Setting
                    ' MFTObject later does not rebind a control that has already been returned.
                    NewContent.DataContext = MFTObject
                Case UIPropertyTabs.GlobalFtpOptions
                    NewContent = New GlobalOptionsFtpControl
                    _InitialFocus = CType(NewContent, GlobalOptionsFtpControl).rcbFtpProfiles

                    NewContent.DataContext = MFTObject
                Case UIPropertyTabs.GlobalArchiveRules
                    NewContent = New ArchiveRuleControl
                    _InitialFocus = CType(NewContent, ArchiveRuleControl).rcbRuleName

                    NewContent.DataContext = MFTObject
                Case UIPropertyTabs.GlobalGeneralOptions
                    NewContent = New GlobalOptionsGeneralControl
                    _InitialFocus = CType(NewContent, GlobalOptionsGeneralControl).comboTheme

                    NewContent.DataContext = MFTObject
                Case UIPropertyTabs.GlobalAlertDefn
                    NewContent = New GlobalOptionsAlertDefnsControl
                    _InitialFocus = CType(NewContent, GlobalOptionsAlertDefnsControl).rcbAlertDefinitions

                    NewContent.DataContext = MFTObject
                Case UIPropertyTabs.GlobalAlertSMTP
                    NewContent = New GlobalOptionsSmtpProfileControl
                    _InitialFocus = CType(NewContent, GlobalOptionsSmtpProfileControl).rcbSmtpProfiles

                    NewContent.DataContext = MFTObject
                Case UIPropertyTabs.GlobalAlertDefaultFilters
                    NewContent = New GlobalOptionsAlertDefaultControl
                    _InitialFocus = CType(NewContent, GlobalOptionsAlertDefaultControl).rcbAlertDefns

                    NewContent.DataContext = MFTObject
                Case UIPropertyTabs.GlobalLoggingOptions
                    NewContent = New GlobalOptionsLogging
                    _InitialFocus = CType(NewContent, GlobalOptionsLogging).rcbReportingLevel

                    NewContent.DataContext = MFTObject
                Case UIPropertyTabs.GlobalPriorityOptions
                    NewContent = New GlobalOptionsPriorities
                    _InitialFocus = CType(NewContent, GlobalOptionsPriorities).txtPriorityName

                    NewContent.DataContext = MFTObject
                Case UIPropertyTabs.GlobalSchedulerOptions
                    NewContent = New SchedulerOptionsControl
                    _InitialFocus = CType(NewContent, SchedulerOptionsControl).lbRunMissedJobs

                    NewContent.DataContext = MFTObject
                Case Else
                    ' Tab types with no content control, including None, return Nothing, so
                    ' callers must handle a null result.
                    NewContent = Nothing
            End Select

            Return NewContent
        End Get
    End Property


End Class
End Namespace
