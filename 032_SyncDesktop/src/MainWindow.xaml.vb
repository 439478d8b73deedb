' Main desktop window: it sets up the shared product base objects, logging and theme, runs desktop
' initialization, and closes itself if that fails; otherwise it binds to itself so the XAML can
' read the product, license and database list properties. Shutdown happens in two steps. Closing
' saves the selected ribbon tab and notifies the embedded UI control. Closed then saves registry
' and sync options, sets the termination flag, disposes the shared service and server sets and
' cSyncCommon, and stops logging last. State is shared through globals such as cSPI, cSyncDBAccess
' and g_MainWindow.
Imports System.ComponentModel
Imports System.ServiceProcess
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Imports SPIComServiceSetLib
Imports SPIEMailLib
Imports LandaRia
Imports SPIStdBaseWLib
Imports GalbeTec
Imports SyncSQLDBLib

Imports Telerik.Windows.Controls

Namespace SyncDesktop

Partial Public Class MainWindow
    Inherits RadRibbonWindow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Prefixes trace entry names, so the Closed handler traces as "MainWindow.MainWindow_Closed".
    ''' </summary>
    Private Const ModuleName As String = "MainWindow"

    Private m_SchedCtl As ServiceController

    Private m_StatusServices As New List(Of ComServiceItem)

    Private m_CurrentTab As RadRibbonTab = Nothing

#Region " INotifyPropertyChanged Implementation "

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Bindings against DataContext re-read the named property when this event is raised.
    ''' </summary>
    Private Sub WindowPropertyChanged(ByVal PropertyName As String)

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))

    End Sub

#End Region

#Region " Properties "

    Protected ReadOnly Property SelectedItemIsRule() As Boolean
        Get

            Return ctlSureSyncUI.SelectedItemIsRule

        End Get
    End Property

    ''' <summary>
    ''' Order matters: cSPI must exist before cSPIW, the scheduler service name and the theme
    ''' object, since each uses it, and InitializeComponent must run before any control such as
    ''' ctlSureSyncUI is touched.
    ''' </summary>
    Public Sub New()

        cSPI = New MELRADEXBase("SureSync", MELRADEXBase.ProductIds.eSureSync, SPI_ProductVersion(), SPI_AssemblyFileVersion(), True, MELRADEXBase.MELRADEXProgramIds.eDesktop)

        cSPIW = New SPIBaseW(cSPI)

        ' A product name of "Abc" gives the service name "AbcScheduler9".
        g_SchedulerServiceName = cSPI.ProductName & "Scheduler9"

        g_WPFThemes = New WPFTheme(cSPI, Application.Current, "")           'PPP3026

        ' This call is required by the designer.
        InitializeComponent()

        cSPI.cMELRADEXLog.StartFileNameWithDate = False
        ' The log file name is the trace prefix plus "Desktop" and carries no date, so it stays
        ' apart from the service's log.
        cSPI.cMELRADEXLog.LogFileNamePrefix = cSPI.ProductTracePrefix & "Desktop"     'Prefix for log file so that it won't conflict with the service log file
        cSPI.cMELRADEXLog.LogStart(True, True, 1000)

        ' The window is published globally before AppInit runs, so initialization code can reach
        ' it.
        g_MainWindow = Me

        ctlSureSyncUI.ParentWindow = Me

        g_WPFThemes.SetWindowToTheme(Me)

        Dim AIObj As New AppInitializeDesktop

        ' On a failed init the window closes and returns before DataContext is set, so no binding
        ' reads from it.
        If Not AIObj.AppInit() Then
            Me.Close()
            Return
        End If

        DataContext = Me

    End Sub

    Public ReadOnly Property DbMRUList() As ObjectModel.ObservableCollection(Of DbMRUItem)
        Get

            Return cSyncDBAccess.DbMRUList

        End Get
    End Property

    Public ReadOnly Property SureSyncUI() As SureSyncUI
        Get

            Return ctlSureSyncUI

        End Get
    End Property

    Public ReadOnly Property ProductName() As String
        Get

            Return cSPI.ProductName

        End Get
    End Property

    Public ReadOnly Property ProductVersion() As String
        Get

            ' Appends the assembly's file build number, e.g. version "9.0" with build part 12
            ' gives "9.0 (12)".
            Return SPI_ProductVersion() & " (" & FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly().Location).FileBuildPart & ")" 'PPP3538
        End Get
    End Property

    Public ReadOnly Property ProductDescription() As String
        Get

            Dim ProdDesc As String

            If cSPI.ProductCategory = MELRADEXBase.ProductCategories.pcStandard Then
                ProdDesc = SPI_Msg(FormStrings.MessageValues.eT3Std, New String() {})
            Else
                ProdDesc = SPI_Msg(FormStrings.MessageValues.eT3Adv, New String() {})
            End If

            Return ProdDesc

        End Get
    End Property

    Private m_GlobalOptionsObj As GlobalOptions = Nothing

    Public ReadOnly Property GlobalOptionsObj() As GlobalOptions
        Get

            ' Created lazily on first read; later reads return the same instance.
            If m_GlobalOptionsObj Is Nothing Then
                m_GlobalOptionsObj = New GlobalOptions
            End If

            Return m_GlobalOptionsObj

        End Get
    End Property

#End Region

#Region " Form code "

    Public ReadOnly Property CurrentYear() As Integer
        Get

            Return Today.Year

        End Get
    End Property

    ''' <summary>
    ''' Return the description of the current licensing status (used on the Help&Support page)
    ''' </summary>
    Public ReadOnly Property LicensedTo() As String
        Get

            Dim sRc As String

            ' With zero servers, the message without a server count is used; otherwise the count
            ' is passed as the first argument.
            If cSPILicense.LicenseSummary(cSPILicense.PrimaryProductId).Servers = 0 Then
                sRc = SPI_Msg(FormStrings.MessageValues.eLicensedTo1, New String() {cSyncLicense.LicensedCompany})
            Else
                sRc = SPI_Msg(FormStrings.MessageValues.eLicensedTo2, New String() {cSPILicense.LicenseSummaries(cSPILicense.PrimaryProductId).Servers.ToString, cSyncLicense.LicensedCompany})
            End If

            sRc &= vbNewLine & String.Format(SPI_Msg(FormStrings.MessageValues.eLicensedTo3, New String() {}), cSPILicense.LicensedOrgId)

            ' The expiration line is added only when a real date is set, with a blank line before
            ' it.
            If cSPILicense.LicenseSummary(cSPILicense.PrimaryProductId).Expiration <> MELRADEXBase.DBDateZero Then
                sRc &= vbNewLine & vbNewLine & String.Format(SPI_Msg(FormStrings.MessageValues.eLicensedTo4, New String() {}), cSPILicense.LicenseSummary(cSPILicense.PrimaryProductId).Expiration)
            End If

            Return sRc

        End Get
    End Property

    Private _NextRefresh As Double
    Private Property NextRefresh() As Double
        Get

            Return _NextRefresh

        End Get
        Set(ByVal Value As Double)

            _NextRefresh = Value

        End Set
    End Property

    Private Sub MainWindow_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Closed

        Static bInClosed As Boolean = False
        Dim TraceId As Integer

        Try
            TraceId = cSPI.MELRADEXEnter(ModuleName & ".MainWindow_Closed", MELRADEXBase.EnterExitTraceLevels.eNormal)

            bInClosed = True

            ' Options are saved only when the database access object exists, i.e. initialization
            ' got that far.
            If cSyncDBAccess IsNot Nothing Then
                RegistryValuesSet()
                cSyncCommon.SyncOptionsSet()
            End If

            cSPI.MELRADEX_TerminateProgram = True

            ' Each set is disposed and then cleared, so the global no longer refers to a disposed
            ' object.
            If ServiceSet IsNot Nothing Then
                ServiceSet.Dispose()
                ServiceSet = Nothing
            End If

            If ServerSet IsNot Nothing Then
                ServerSet.Dispose()
                ServerSet = Nothing
            End If

            cSyncCommon.Dispose()
            cSyncCommon = Nothing

        Catch ex As Exception
            SPI_AssertNotify(ex, "", "")
        Finally
            ' The exit trace and LogStop run even if cleanup throws; stopping the log last lets
            ' the earlier steps still be traced.
            cSPI.MELRADEXExit(TraceId)
            cSPI.cMELRADEXLog.LogStop()
        End Try

    End Sub

    ''' <summary>
    ''' Closing fires before Closed, so the ribbon tab is saved and the embedded control is told
    ''' while both still exist.
    ''' </summary>
    Private Sub MainWindow_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing

        SaveSelectedRibbonTab()

        If ctlSureSyncUI IsNot Nothing Then
            ctlSureSyncUI.ParentClosing()
        End If

    End Sub

    'PPP2554

    Private _BusyTaskMessage As String = ""

    Private _HistoryPurgeMessage As String

    Private _BusyProgressMessage As String






    'PPP 2/26/08 exit button added

    'PPP2554








#End Region

End Class

End Namespace
