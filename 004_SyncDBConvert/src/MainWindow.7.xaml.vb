#Region " Option Statements "

Option Explicit On
Option Strict On

#End Region

Partial Public Class MainWindow
    Inherits System.Windows.Window

    Private Enum OldTaskPriorities
        ''' <summary>
        ''' The names and values match the Windows process priority class constants.
        ''' </summary>
        NORMAL_PRIORITY_CLASS = &H20
        IDLE_PRIORITY_CLASS = &H40
        HIGH_PRIORITY_CLASS = &H80
        REALTIME_PRIORITY_CLASS = &H100
        BELOW_NORMAL_PRIORITY_CLASS = &H4000
        ABOVE_NORMAL_PRIORITY_CLASS = &H8000
    End Enum

    Private Enum JobFolderTypes
        Root
        StandAlone
        Monitors
        Schedules
    End Enum


#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths


    ''' <summary>
    ''' Reads every JobDefinitions row of the source database into m_MigratedJobDefinitions. The
    ''' three skip and result lists must already exist, since they are used without a null check.
    ''' Exceptions are rethrown to the caller.
    ''' </summary>
    Private Sub ConvertJobDefinitions()
        Const MODULE_NAME As String = "MainWindow.CopyJobDefinitionsTable"
        Dim lWeDidThis As Integer = cSPI.MELRADEXEnter(MODULE_NAME, LandaRia.MELRADEXBase.EnterExitTraceLevels.Component)

        Dim ADONETReader As System.Data.Common.DbDataReader = Nothing
        Try
            BusyTaskMessage = "Converting JobDefinitions..."
            Copy_ResetCounter()
            cSyncDBAccess.Tables.JobDefinitions.Clear()
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.JobDefinitions, True, False, "")

            '------------------------------ 
            'Get the Source ADO.NET Table
            '------------------------------ 
            Copy_ResetCounter()

            'Clean out any orphaned datasets
            If (Me.m_SourceDBVersion < 70) Then
                ' Only sources older than version 70 are cleaned, and the rows are deleted from
                ' the source database itself, not from the copy. Rows without a matching
                ' RelationRoots entry go first, then rows without a matching Schedules entry.
                Dim lRecs As Integer
                If cAdoNet.IsSqlServer Then
                    lRecs = New System.Data.SqlClient.SqlCommand("Delete JobDefinitions where RelationId not in (Select RelationId from RelationRoots)", cAdoNet.SQLDBConnection).ExecuteNonQuery()
                Else
                    ' The OleDb path uses the Access-style "Delete * from" form, while SQL Server
                    ' takes "Delete JobDefinitions".
                    lRecs = New System.Data.OleDb.OleDbCommand("Delete * from JobDefinitions where RelationId not in (Select RelationId from RelationRoots)", cAdoNet.OleDBConnection).ExecuteNonQuery()
                End If
                If lRecs > 0 Then
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("Deleted {0:n0} orphaned JobDefinitions records due to RelationId.", lRecs), True, True)

                End If

                If cAdoNet.IsSqlServer Then
                    lRecs = New System.Data.SqlClient.SqlCommand("Delete JobDefinitions where ScheduleId not in (Select ScheduleId from Schedules)", cAdoNet.SQLDBConnection).ExecuteNonQuery()
                Else
                    lRecs = New System.Data.OleDb.OleDbCommand("Delete * from JobDefinitions where ScheduleId not in (Select ScheduleId from Schedules)", cAdoNet.OleDBConnection).ExecuteNonQuery()
                End If
                If lRecs > 0 Then
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("Deleted {0:n0} orphaned JobDefinitions records due to ScheduleId.", lRecs), True, True)

                End If
            End If

            'Construct query/command
            Dim lCommand = "SELECT * from JobDefinitions"

            'Connect Reader
            If cAdoNet.IsSqlServer Then
                Dim SQLDBCmd As New System.Data.SqlClient.SqlCommand(lCommand, cAdoNet.SQLDBConnection)
                ' 300 seconds, so a large table has five minutes before the reader command times
                ' out.
                SQLDBCmd.CommandTimeout = 300
                ADONETReader = SQLDBCmd.ExecuteReader
            Else
                Dim OleDbCmd As New System.Data.OleDb.OleDbCommand(lCommand, cAdoNet.OleDBConnection)
                OleDbCmd.CommandTimeout = 300
                ADONETReader = OleDbCmd.ExecuteReader
            End If

            Dim ADONETFieldOfs_ScheduleId As Integer
            Dim ADONETFieldOfs_JobStep As Integer
            Dim ADONETFieldOfs_RelationId As Integer
            Dim ADONETFieldOfs_Flags As Integer

            Dim ADONETFieldOfs_AlterDate As Integer
            Dim ADONETFieldOfs_AlterUser As Integer

            With ADONETReader
                'Set the Field Ordinals
                ADONETFieldOfs_ScheduleId = .GetOrdinal("ScheduleId")
                ADONETFieldOfs_JobStep = .GetOrdinal("JobStep")
                ADONETFieldOfs_RelationId = .GetOrdinal("RelationId")
                ADONETFieldOfs_Flags = .GetOrdinal("Flags")

                ' Below version 50 the alter columns do not exist, so their ordinals stay 0. They
                ' are never read, because the loop checks the same version condition.
                If (Me.m_SourceDBVersion >= 50) Then
                    'Note: old versions of DB schema had different fields so we simply need to not reference the fields that don't exist.
                    'That will prevent any errors while reading the values.
                    If (Me.m_SourceDBVersion < 80) Then
                        'Note: AlterDate is named LastAlterDate in older versions of the DB
                        ADONETFieldOfs_AlterDate = .GetOrdinal("LastAlterDate")
                        ' Versions 50 to 79 name these columns LastAlterDate and LastAlterUser.
                        ' From version 80 on they are AlterDate and AlterUser.
                        ADONETFieldOfs_AlterUser = .GetOrdinal("LastAlterUser")
                    Else
                        ADONETFieldOfs_AlterDate = .GetOrdinal("AlterDate")
                        ADONETFieldOfs_AlterUser = .GetOrdinal("AlterUser")
                    End If
                End If

                'Iterate and set the values
                Do While ADONETReader.Read
                    Copy_TestCancel(100)

                    Dim lHostJobDef As New SyncSQLDBLib.JobDefinition
                    With lHostJobDef
                        .ScheduleId = ADONETReader.GetInt32(ADONETFieldOfs_ScheduleId)
                        ' The typed getters do not convert, so JobStep must be a 16-bit integer
                        ' column and the others 32-bit. A NULL in any column read here throws.
                        .JobStep = ADONETReader.GetInt16(ADONETFieldOfs_JobStep)
                        .RelationId = ADONETReader.GetInt32(ADONETFieldOfs_RelationId)
                        .Flags = CInt(ADONETReader.GetInt32(ADONETFieldOfs_Flags))

                        If (Me.m_SourceDBVersion >= 50) Then
                            .AlterDate = ADONETReader.GetDateTime(ADONETFieldOfs_AlterDate)
                            .AlterUser = ADONETReader.GetString(ADONETFieldOfs_AlterUser)
                        Else
                            ' Sources older than version 50 carry no alter data, so each record is
                            ' stamped with the current UTC time and the user "Upgrade".
                            .AlterDate = Date.UtcNow
                            .AlterUser = "Upgrade"
                        End If
                    End With

                    'Filter out if the Schedule was filtered out of the source DB
                    If Me.m_ScheduleIdsToSkip.Contains(lHostJobDef.ScheduleId) Then
                        ' The list may receive the same RelationId more than once, one entry for
                        ' each job step under a skipped schedule. The record is built before this
                        ' check so that its RelationId is known.
                        Me.m_RelationIdsToSkip.Add(lHostJobDef.RelationId)
                        If cSPI.cMELRADEXLog.LogIsActive = True Then cSPI.cMELRADEXLog.InsertMsg("Skipping: " & lHostJobDef.ToString, True, True)
                        Continue Do
                    End If

                    'Copy Record
                    If cSPI.cMELRADEXLog.LogIsActive = True Then cSPI.cMELRADEXLog.InsertMsg(lHostJobDef.ToString, True, True)

                    Me.m_MigratedJobDefinitions.Add(lHostJobDef)
                Loop
            End With ' ADONETReader

            'Release the Reader
            If (ADONETReader IsNot Nothing) Then
                ADONETReader.Close()
                ADONETReader = Nothing
            End If

            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.JobDefinitions)

            'free the data adapter
            cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.JobDefinitions)

            'Clear out the table
            cSyncDBAccess.Tables.JobDefinitions.Clear()

        Catch ex As Exception
            If (ADONETReader IsNot Nothing) Then ADONETReader.Close()
            ' A bare Throw keeps the original stack trace, which Throw ex would reset.
            Throw 'do not consume just throw
        End Try

        cSPI.MELRADEXExit(lWeDidThis)
        Return

#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub

    ''' <summary>
    ''' Pairs a relation with its old backup root number and the RootPath that replaces it.
    ''' </summary>
    Private Class RootBackupNeed
        Public Property RelationId As Integer
        Public Property OldBackupRootNumber As Integer
        Public Property NewRootPath As SyncSQLDBLib.RootPath
    End Class

    Private Class AlertFilterUpgrade
        Public Property ScheduleId As Integer
        Public Property AlertUserId As String
        Public Property AlertThreshold As Short
        Public Property ScheduleType As ElvaVo.SureSyncEnums.ScheduleTypes
    End Class

    ''' <summary>
    ''' Bit flags, so values combine with Or. ValidAllLicenses is a mask of every license-validity
    ''' bit and can be tested with And against a stored value.
    ''' </summary>
    <System.Flags()>
    Private Enum ServersFlags_Before71
        ValidStdLic = 1
        Workstation = 2
        ValidBlockLevel = 4
        AgentRunning = 8
        ValidMProLic = 16
        DFS_Root = 32
        FTP = 64
        ValidAgentLic = 128

        ValidArchiveLic = 256
        LockingDriverInstalled = 512
        ValidSQLProtect = 1024
        ValidSQLProtectPro = 2048

        ArchiveSource = 16384

        ValidLocking = 524288
        UsesBlockLevel = 1048576
        UsesLocking = 2097152
        UsesAgent = 4194304
        RequiresActivation = 8388608
        UsesSQLProtect = 16777216

        'Masking flags
        ValidAllLicenses = ValidStdLic Or ValidBlockLevel Or ValidMProLic Or ValidAgentLic Or ValidArchiveLic Or ValidSQLProtect Or ValidSQLProtectPro Or ValidLocking
    End Enum

    ''' <summary>
    ''' Bit flags. The value 64 is not assigned.
    ''' </summary>
    <Flags()>
    Public Enum ProductFlags
        none = 0
        SureSync = 1
        MigratePro = 2
        ComAgent = 4
        ArchiveSource = 8
        Locking = 16
        SQLProtect = 32

        SyncEndpoint = 128
        ComAgentLicenseRequired = 256

    End Enum

End Class
