Option Explicit On 
Imports LandaRia.MELRADEXBase
Imports SyncSQLDBLib
Imports ObleRen
Imports SPIComServiceSetLib
Imports SyncCommonLib
Imports ValriRiaLib.ServiceConfig
Imports QuaroTo

''' <summary>
''' <para>
''' WPF version -- the use of the SyncStatusGlobals module allows a degree of "Global State".
''' Individual global variables are declared in this module.
''' </para>
''' </summary>
Friend Module SyncStatusGlobals
    Private Const ModuleName As String = NameOf(SyncStatusGlobals)

    ''' <summary>
    ''' For use with CreateComServices call, shared across all servers and JetDbs
    ''' </summary>
    Friend ComServiceByDBGuid As New Dictionary(Of Guid, ComServiceItem)

#Region "Global Variables -- populated by verification code on startup"
    Public cSPIW As SPIStdBaseWLib.SPIBaseW
    Public cSyncCommon As SyncCommon
    Public frmEntStatus As EnterpriseStatus
    Public g_WPFThemes As GalbeTec.WPFTheme

    Friend WithEvents g_cStatusMon As StatusMon

    Friend g_AlertsWidth As Double
    Friend g_AlertsHeight As Double

    Public WrapTracingOn As Boolean 'Initialized On Startup
    Public AgentTracingOn As Boolean

#End Region

    Public Enum SyncCancelChoices
        IgnoreRequest = 0
        CancelSkipStep = 2
        CancelSkipJob = 3
    End Enum

    Public Const HelpNavigator_TopicId As Integer = 15

    Public Sub ShowJobLog(JetDBName As String, SQLDBName As String, SQLServer As String, SQLFailServer As String, Register1 As String, Register2 As String, Optional Parameters As String = "")
        Dim strPath As String
        Dim ProcessID As UInteger
        Dim Entered As Integer = cSPI.MELRADEXEnter("SyncStatusGlobals.ShowJobLog")

        ' Matches AppWinStyle.NormalFocus.
        Const vbNormalFocus As Integer = 1

        Try
            ' AppPath is concatenated directly, so it must already end with a path separator.
            strPath = AppPath & "SyncLog.exe"

            ' An empty or Nothing SQL database name was the Jet mode, which SyncLog no longer
            ' has: only the alert is shown and nothing is launched.
            If Len(SQLDBName) = 0 Then
                g_WPFThemes.DisplayAlert(SPI_Msg(6476) & String.Format(SPI_Msg(4383), JetDBName))
            Else
                ' SQL mode ignores JetDBName. For example, SQLDBName "Sync" and SQLServer "S1"
                ' append ` /D"Sync" /I"S1" ...`. Values are quoted so spaces survive.
                Parameters &= String.Format(" /D""{0}"" /I""{1}"" /H""{2}"" /$""{3}"" /#""{4}"" ", SQLDBName, SQLServer, SQLFailServer, Register1, Register2)
                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg("Shell: " & strPath & " " & Parameters, True)
                End If
                System.Threading.Tasks.Task.Factory.StartNew(
                Sub()
                    Interaction.Shell(strPath & " " & Parameters, vbNormalFocus)
                End Sub)
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(Entered)
        End Try

    End Sub

#Region "Handle core data loading"

    Private m_SecurityUserGroups As String

    Public ReadOnly Property SecurityUserGroups As String
        Get
            ' Len treats Nothing as 0, so both unset and empty trigger the lookup. An empty result
            ' from GetUserGroups is fetched again on every read.
            If Len(m_SecurityUserGroups) = 0 Then
                m_SecurityUserGroups = ((New SyncObjSecurityLib.SyncObjSecurity(cSPI, cSPIW, cSyncCommon)).GetUserGroups)
            End If
            Return m_SecurityUserGroups
        End Get
    End Property
    Friend Sub LoadSchedulersFromDatabase()
        Dim Entered As Integer
        Dim ConfigPath As String = ""
        Try
            Entered = cSPI.MELRADEXEnter("SyncStatusGlobals.LoadSchedulersFromDatabase")

            'Add ComServices based on DB Contents
            Dim cDB As New SyncSQLDB(cSPI, g_WPFThemes, "")
            ConfigPath = cDB.SQLDatabaseName
            Using cSvrSet As New MELRADEXServerSet(cSPI, g_cStatusMon.ServiceSet, cDB)

                'if not initialized already
                cSvrSet.InitializeFromDatabase(True) 'Read Right ComService DLLs, device groups and DDs from the database
            End Using ' Once new Object has initialized -- Servers are added to Global "ComServices" copy of Service Config

            ' Runs after the Using block, so the servers that InitializeFromDatabase added to the
            ' shared service config are included in the write.
            g_cStatusMon.ServiceSet.clsValriRia.WriteXMLDatabase()

            ' Must follow the load above, because it walks ServiceConfigList as filled from the
            ' database. It rethrows, so its failures end in the alert below.
            CreateClientsFromDB()
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(5537), ConfigPath) & vbCrLf &
                                     LandaRia.MELRADEXException.MELRADEX_ExceptionMessage(ex))
        Finally
            cSPI.MELRADEXExit(Entered)
        End Try

    End Sub

    ''' <summary>
    ''' Walk the ServiceConfig list -- looking for Computer Names that have a scheduler
    ''' </summary>
    Friend Sub CreateClientsFromDB()
        Dim Entered As Integer
        Try
            Entered = cSPI.MELRADEXEnter("SyncStatusGlobals.CreateClientsFromDB")

            'gather Schedulers from ValriRia
            Dim DBServers = g_cStatusMon.ServiceSet.clsValriRia.ServiceConfigList

            'Add missing servers and/or clients
            For Each ServerRow In DBServers
                'Create the clients for the schedulers
                If ServerRow.HasScheduler Then
                    ' Only rows with a scheduler get a service item, with the app-monitor agent
                    ' flag.
                    g_cStatusMon.ServiceSet.FindOrCreateServiceItem(ServerRow.ComputerName, "",
                                                                    ElvaVo.MFTEnums.AgentConfig_Flags.aFlg_ActionsAppMonitor)
                End If
            Next


        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            ' Rethrown after attaching so the caller decides how to report it.
            ' LoadSchedulersFromDatabase shows an alert.
            Throw
        Finally
            cSPI.MELRADEXExit(Entered)
        End Try

    End Sub

#End Region


#Region "VERIFY FOR FIT ONTO SCREEN"

    Private Sub g_cStatusMon_StatusListChanged(ChangedList As System.Collections.ObjectModel.ObservableCollection(Of ObleRen.JobStatusItem),
                                               e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles g_cStatusMon.StatusListChanged
        Dim Entered As Integer
        Try
            Entered = cSPI.MELRADEXEnter("SyncStatusGlobals." & System.Reflection.MethodBase.GetCurrentMethod.Name)
            LastRuleSetListChange = Date.UtcNow
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(Entered)
        End Try
    End Sub

    ''' <summary>
    ''' Starts ten seconds after module start, so it reads as a future time until the first
    ''' StatusListChanged event overwrites it with the current UTC time.
    ''' </summary>
    Friend LastRuleSetListChange As Date = Date.UtcNow.AddSeconds(10.0)

#End Region

End Module
