' Part of the Scheduler class: small private data holders plus helpers that launch an external
' update process after a severe database error, pass incoming status changes on to per-object
' handling, walk a desktop folder's ancestor chain, and build a schedule's display name from flag
' bits. The ancestor walk shares the m_KnownDesktopFolders dictionary across calls, so folders
' already seen are served from memory instead of being queried again through Entity Framework. The
' traced methods pair MELRADEXEnter with MELRADEXExit in Finally blocks so tracing stays balanced
' when an exception is caught.
Option Strict Off
Option Explicit On

Imports SyncOptionsBox_NATIVE
Imports System.Timers.Timer
Imports SPICommService
Imports QuaroTo
Imports System.Security.Cryptography
Imports SPILicenseLib.SPILicense
Imports System.Data.Entity
Imports sz_NET_ADOWrapperLib.ADOWrapper
Imports LandaRia.MELRADEXBase
Imports ZendaTec.FileIOShared
Imports ZendaTec.FileIOShared.JobStatistics
Imports SPIHTMLLogLib.HTMLLog
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports SPIWinAPILib.WinAPI
Imports System.DirectoryServices
Imports System.ServiceProcess
Imports SPICommonSource.CommonSource
Imports SPIDesktopDBConnectionSet.DesktopDBConnectionSet
Imports SPISharedMemoryAccessStub
Imports System.Runtime.InteropServices
Imports SPICommonAppSource.CommonAppSource
Imports SyncSQLDBLib.SyncDBEntityBase
Imports SyncSQLDBLib.SyncDBHistEntityBase
Imports SyncSQLDBLib.ObjectConversions
Imports SPIInternetBaseLib.SPIInternetBase
Imports SPIComServiceSetLib.ComServiceSet
Imports SPIComServiceSetLib.ComServiceSet.CommServiceBase
Imports SPIComServiceSetLib.ComServiceSet.RequestCommandSet
Imports SPIComServiceSetLib.ComServiceSet.TRequestCommand
Imports SPIComServiceSetLib.ComServiceSet.TResponseCommand
Imports SPIComServiceSetLib.ComServiceSet.ErrorPackage
Imports SPIComServiceSetLib.ComServiceSet.RequestCommand
Imports System.ServiceModel
Imports System.Data.Entity.Infrastructure
Imports ADODB
Imports WelreRix.EntityHelper
Imports WelreRix
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports SPIUtilityBaseLib
Imports OperatingSystemInfo = Microsoft.VisualBasic.Devices.ComputerInfo


Partial Public Class Scheduler

#Region "Constructor"

#Region "Class Data"

    Private Class RemoteJobInfo

        Public Property LocalScheduleId As Integer
        Public Property LocalExecId As Integer
        ''' <summary>
        ''' Starts at DBDateZero rather than the Date default, so an unset start time matches the
        ''' database's zero date.
        ''' </summary>
        Public Property LastJobStartTime As Date = DBDateZero
        Public Property JobStatistics As ZendaTec.JobStatistics
    End Class

    Private Class CountsForScheduler
        Public Property NumActiveJobs As Integer
        Public Property NumActiveSchedules As Integer
    End Class

    ''' <summary>
    ''' Cache entry for one desktop folder: its name and its parent id, where Nothing means the
    ''' folder has no parent.
    ''' </summary>
    Private Class KnownDesktopFolder
        Public Property ParentFolderId As Integer?
        Public Property FolderName As String
    End Class

#End Region

#End Region

#Region "Private Methods"

    Private Sub ProcessDBSevereError(ByVal ErrorMessage As String)
        Const ThisMethod = ModuleName & "." & NameOf(ProcessDBSevereError)
        Dim TracingEnabled As Integer
        ' The caller's log task id is saved here and restored in Finally, so entries written
        ' during this method carry ModuleName and the caller's id comes back even if building or
        ' launching the command throws.
        Dim saveLogTaskId = cSPI.LogTaskId

        Try
            cSPI.LogTaskId = ModuleName
            TracingEnabled = cSPI.MELRADEXEnter(ThisMethod, EnterExitTraceLevels.Normal)

            Dim sSPIServiceUpdate As String
            ' In debug mode the command line gets an extra /D switch after the quoted executable
            ' path.
            If cSPI.DebugMode Then
                cSPI.DebugMode = False
                sSPIServiceUpdate = """" & AppPath & "SPIServiceUpdate.exe"" /D "
                cSPI.DebugMode = True
            Else
                sSPIServiceUpdate = """" & AppPath & "SPIServiceUpdate.exe"" "
            End If

            ' Appends the /N switch with a quoted name and the /W switch with 300, each followed
            ' by a space.
            sSPIServiceUpdate &= "/" & "N" & """SureSyncScheduler9""" & " "
            sSPIServiceUpdate &= "/" & "W" & "300" & " "

            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Shell: " & sSPIServiceUpdate, True, True)
            ' Wait is False, so the call returns as soon as the process starts; a launch failure
            ' such as a missing executable lands in the Catch and is reported, not rethrown.
            Shell(sSPIServiceUpdate, AppWinStyle.MinimizedFocus, False, -1)

        Catch ex As Exception
            SPI_AssertNotify(ex, "", "")
        Finally
            cSPI.MELRADEXExit(TracingEnabled)
            cSPI.LogTaskId = saveLogTaskId
        End Try
    End Sub

    ''' <summary>
    ''' Skips packages whose ObjectChangeList is Nothing and forwards each change with the id of the
    ''' service that sent it; an exception from one change stops the rest of the batch.
    ''' </summary>
    Private Sub ServiceSet_StatusPackages(ByVal StatusPackages() As ZendaTec.StatusPackage, ByVal ComServiceId As Guid) Handles ServiceSet.StatusPackages
        '    status change notification
        Const ThisMethod = ModuleName & "." & NameOf(ServiceSet_StatusPackages)
        Dim TracingEnabled As Integer
        Try

            TracingEnabled = cSPI.MELRADEXEnter(ThisMethod, EnterExitTraceLevels.Normal)

            For Each StatusPackage In StatusPackages
                If StatusPackage.ObjectChangeList IsNot Nothing Then
                    For Each ObjChange In StatusPackage.ObjectChangeList
                        ServiceSet_StatusObjectChange(ObjChange, ComServiceId)
                    Next
                End If
            Next

        Catch ex As Exception
            SPI_AssertNotify(ex, "", "")
        Finally
            cSPI.MELRADEXExit(TracingEnabled)
        End Try
    End Sub

    ''' <summary>
    ''' Returns ancestor ids nearest parent first, with ParentFolderNames filled in the same order.
    ''' Example: folder 7 whose parent is 3, whose parent 1 has no parent, gives ids {3, 1} and the
    ''' names of 3 and 1. A folder with no parent returns Nothing and leaves ParentFolderNames
    ''' unchanged.
    ''' </summary>
    Private Function GetParentFolderIds(ByVal DesktopFolderId As Integer, ByRef ParentFolderNames As List(Of String), ByVal EntitiesContext As SyncSQLDBLib.SureSyncEntities) As List(Of Integer)
        Dim ParentFolderIds As List(Of Integer)
        Dim KnownFolder As KnownDesktopFolder = Nothing
        Dim CurrentDesktopFolder As SyncSQLDBLib.DesktopFolder
        ParentFolderIds = Nothing

        ' Checks the shared cache first, so a database query runs only for folders not yet seen.
        If Not m_KnownDesktopFolders.TryGetValue(DesktopFolderId, KnownFolder) Then
            CurrentDesktopFolder = ExecuteLinqQuery(Of SyncSQLDBLib.DesktopFolder)( _
                                        Function() _
                                            (From RFi In EntitiesContext.DesktopFolders.AsNoTracking _
                                        Where RFi.DesktopFolderId = DesktopFolderId _
                                        Select RFi).FirstOrDefault, "DesktopFolderInfo")

            KnownFolder = New KnownDesktopFolder With {.FolderName = CurrentDesktopFolder.FolderName,
                                                       .ParentFolderId = CurrentDesktopFolder.ParentDesktopFolderId}
            m_KnownDesktopFolders.Add(DesktopFolderId, KnownFolder)
        End If

        If KnownFolder.ParentFolderId.HasValue Then
            ParentFolderIds = New List(Of Integer)
            ParentFolderNames = New List(Of String)

            Do
                ' Converts the nullable parent id. This is reached only after HasValue was
                ' checked, either before the loop or in its Loop While condition.
                Dim CurrentFolderId As Integer = KnownFolder.ParentFolderId

                If Not m_KnownDesktopFolders.TryGetValue(CurrentFolderId, KnownFolder) Then
                    CurrentDesktopFolder = ExecuteLinqQuery(Of SyncSQLDBLib.DesktopFolder)(
                        Function() _
                            (From RFi In EntitiesContext.DesktopFolders.AsNoTracking _
                        Where RFi.DesktopFolderId = CurrentFolderId _
                        Select RFi).FirstOrDefault, "ParentFolderInfo")
                    ' If an ancestor row is missing, the walk ends early and returns the ancestors
                    ' found so far.
                    If CurrentDesktopFolder Is Nothing Then
                        Exit Do
                    End If

                    KnownFolder = New KnownDesktopFolder With {.FolderName = CurrentDesktopFolder.FolderName,
                                                               .ParentFolderId = CurrentDesktopFolder.ParentDesktopFolderId}
                    m_KnownDesktopFolders.Add(CurrentFolderId, KnownFolder)
                End If
                ' An id is added only after its folder was found, so the two lists stay the same
                ' length.
                ParentFolderIds.Add(CurrentFolderId)
                ParentFolderNames.Add(KnownFolder.FolderName)
            Loop While KnownFolder.ParentFolderId.HasValue
        End If

        Return ParentFolderIds
    End Function

    Private Function GetScheduleName(ByVal ScheduleItem As SyncSQLDBLib.Schedule) As String

        Dim FullScheduleName As String

        FullScheduleName = ScheduleItem.ScheduleName
        ' Bit &H40000 enables a suffix. &H800000 takes precedence over &H400000, and with neither
        ' set the suffix is " (SQL Full)". Example: Flags &H440000 gives " (SQL Differential)",
        ' and &HC40000 gives " (SQL Log)".
        If (ScheduleItem.Flags And &H40000) <> 0 Then
            If (ScheduleItem.Flags And &H800000) <> 0 Then
                FullScheduleName &= " (SQL Log)"
            Else
                If (ScheduleItem.Flags And &H400000) <> 0 Then
                    FullScheduleName &= " (SQL Differential)"
                Else
                    FullScheduleName &= " (SQL Full)"
                End If
            End If
        End If

        Return FullScheduleName

    End Function

#End Region

End Class
