Imports System.Text
Imports System.Windows.Threading
Imports ZendaTec
Imports LandaRia
Imports SPIStdBaseWLib
Imports GalbeTec
Imports SyncCommonLib
Imports SPIComServiceSetLib

''' <summary>
''' Shared state of SyncStatusD: filled by AppInitialize from the system options and the command
''' line, and by the status service through ServiceSet.
''' </summary>
Friend Module Globals
    Private Const ModuleName As String = "Globals"

    Friend cSPIW As SPIBaseW
    Friend cSyncCommon As SyncCommon
    Friend g_WPFThemes As WPFTheme
    Friend g_frmStatus As MainWindow

    Friend WithEvents ServiceSet As ComServiceSet
    Friend StatusServer As ComServiceItem

    ''' <summary>
    ''' Read and replaced under g_LockCurrentStatus, since status batches arrive on service threads.
    ''' </summary>
    Friend g_CurrentStatus As New StatusPackage
    Friend g_LockCurrentStatus As New Object

    ''' <summary>
    ''' Guid.Empty until /6 names a running job or AppInitialize makes a new id.
    ''' </summary>
    Friend g_JobIdForJob As Guid = Guid.Empty
    Friend g_DBGuid As Guid = Guid.Empty
    Friend g_ActiveJob As Boolean
    Friend g_FromPreview As Boolean
    Friend g_ViaScheduler As Boolean
    Friend g_UsesLocking As Boolean
    Friend g_Register1 As String = ""
    Friend g_Register2 As String = ""
    Friend g_JetPath As String = ""
    Friend g_SQLDBName As String = ""
    Friend g_SQLDBServerName As String = ""
    Friend g_SQLFailServer As String = ""

    ''' <summary>
    ''' The operands of the start command sent for a new job.
    ''' </summary>
    Friend g_StartCmdOperands As New StringBuilder(512)

    Friend Enum SyncCancelChoices
        IgnoreRequest = 0
        CancelSkipStep = 2
        CancelSkipJob = 3
    End Enum

    ''' <summary>
    ''' TraceOptions calls these unqualified, as members of cSPI.
    ''' </summary>
    Friend Function MELRADEXEnter(MethodName As String) As Integer
        Return cSPI.MELRADEXEnter(MethodName)
    End Function

    Friend Sub MELRADEXExit(EnterId As Integer)
        cSPI.MELRADEXExit(EnterId)
    End Sub

    Private m_SecurityUserGroups As String

    Friend ReadOnly Property SecurityUserGroups As String
        Get
            If Len(m_SecurityUserGroups) = 0 Then
                Using mySecurity As New SyncObjSecurityLib.SyncObjSecurity(cSPI, cSPIW, cSyncCommon)
                    m_SecurityUserGroups = mySecurity.GetUserGroups
                End Using
            End If
            Return m_SecurityUserGroups
        End Get
    End Property

    ''' <summary>
    ''' Merges each package of the batch into g_CurrentStatus (a part left Nothing keeps its value)
    ''' and has the status window show it.
    ''' </summary>
    Private Sub ServiceSet_StatusPackages(StatusPackages As StatusPackage(), ComServiceId As Guid) Handles ServiceSet.StatusPackages
        Dim EnterExitId As Integer
        If cSPI Is Nothing OrElse cSPI.MELRADEX_TerminateProgram Then Return
        Try
            EnterExitId = cSPI.MELRADEXEnter(ModuleName & ".ServiceSet_StatusPackages")
            SyncLock g_LockCurrentStatus
                With g_CurrentStatus
                    For Each Sp In StatusPackages
                        If Sp.JobStatus IsNot Nothing Then .JobStatus = Sp.JobStatus
                        If Sp.JobStatistics IsNot Nothing Then .JobStatistics = Sp.JobStatistics
                        If Sp.DBConnectInfo IsNot Nothing Then .DBConnectInfo = Sp.DBConnectInfo
                        .Flags = Sp.Flags
                        .Messages = Sp.Messages
                        .ScanSubFolder = Sp.ScanSubFolder
                    Next
                End With
            End SyncLock
            If g_frmStatus IsNot Nothing Then
                g_frmStatus.Dispatcher.BeginInvoke(DispatcherPriority.Normal, New Action(AddressOf g_frmStatus.ShowStatus))
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
        Finally
            cSPI.MELRADEXExit(EnterExitId)
        End Try
    End Sub

End Module
