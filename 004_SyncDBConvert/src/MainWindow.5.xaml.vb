' Converts job definitions and their root paths from the old RelationRoots and RootPaths tables
' into RelationJob and RootPath objects for the new database. Each table is read row by row with a
' forward-only reader over either a SQL Server or an OLE DB connection. ConvertRelationRoots must
' run first, because it fills m_MigratedJobs keyed by the old RelationId. ConvertRootPaths looks
' up each root path's job there, maps old agent and server ids through m_MigratedServers, and
' stores the results in m_MigratedRootPaths. Which columns are read, and which defaults are used
' instead, depends throughout on m_SourceDBVersion.
Option Explicit On

Imports System.ComponentModel
Imports System.IO
Imports Telerik.Windows.Controls

Imports LandaRia.MELRADEXBase
Imports ElvaVo.ErrReturnCodes
Imports SPIDBLib
Imports GalbeTec

Imports SyncSQLDBLib
Imports SyncDBLib

Partial Public Class MainWindow
  Inherits System.Windows.Window
  Implements INotifyPropertyChanged


#Region " Convert TABLE LOADERS "

  ''' <summary>
  ''' Builds one RelationJob per RelationRoots row and adds it to m_MigratedJobs under the old
  ''' RelationId, where ConvertRootPaths later finds it. Column ordinals are resolved once, before
  ''' the loop, and only for columns the source schema version has. Reads inside the loop must
  ''' follow the same version gates, because an ordinal that was never resolved keeps its default of
  ''' zero.
  ''' </summary>
  Private Sub ConvertRelationRoots()
    Dim MethRes As Integer
    Dim sSQL As String
    Dim cReader As IDataReader = Nothing
    Dim RelationIdCol As Integer
    Dim RelationNameCol As Integer
    Dim RelationDescCol As Integer
    Dim SchedulerUsedCol As Integer
    Dim LastScheduleIdCol As Integer
    Dim BusyScheduleIdCol As Integer
    Dim BusyExecIdCol As Integer
    Dim BusyProcessIdCol As Integer
    Dim UserIdCol As Integer
    Dim LastBlocksizeCol As Integer
    Dim LastNumFilesCol As Integer
    Dim LastNumScannedCol As Integer
    Dim LastBytesPerSecondCol As Integer
    Dim RetryFileCountCol As Integer
    Dim PriorityIdCol As Integer
    Dim BusyMachineCol As Integer
    Dim FlagsCol As Integer
    Dim LastExecutedCol As Integer
    Dim LastAlterCol As Integer
    Dim LastDurationCol As Integer
    Dim RetryFileWaitCol As Integer
    Dim CompressionCol As Integer
    Dim EncryptionCol As Integer
    Dim MaxDeletesCancelCol As Integer
    Dim MaxDeletesWarningCol As Integer
    Dim AlterDateCol As Integer
    Dim AlterUserCol As Integer
    Dim DesktopFolderIdCol As Integer
    Dim ScanSecurDateCol As Integer
    Dim NextSecurityIdCol As Integer
    Dim NextNodeIdCol As Integer
    Dim NextFileIdCol As Integer
    Dim LastCompletedCol As Integer
    Dim LastFullScanDateCol As Integer
    Dim LastFullScanFilesCol As Integer
    Dim LastFullScanDurationCol As Integer
    Dim IsLPJobCol As Integer

    Try
      ' The value MelRADEXEnter returns is handed back to MELRADEXExit in the Finally block, so
      ' the pair stays balanced on both the success path and the exception path.
      MethRes = cSPI.MELRADEXEnter("MainWindow.ConvertRelationRoots")
      BusyTaskMessage = "Converting RelationRoots..."

      Copy_ResetCounter()

      ' Clearing each table before DataAdapterFill makes the in-memory Schedules and
      ' JobDefinitions tables hold only the current target rows, not rows left over from an
      ' earlier fill.
      cSyncDBAccess.Tables.Schedules.Clear()
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Schedules)
      cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules)
      cSyncDBAccess.Tables.JobDefinitions.Clear()
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.JobDefinitions)
      cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.JobDefinitions)

      ' The above refreshed the tables with the SyncDB tables.  We now need the old SureSync tables
      cAdoNet.OpenDatabase("")

      ' The query is the same for both providers; only the command class differs, chosen by
      ' IsSqlServer to match the connection that cAdoNet has open.
      sSQL = "SELECT * from RelationRoots"
      If cAdoNet.IsSqlServer Then
        Dim cCmd As New System.Data.SqlClient.SqlCommand(sSQL, cAdoNet.SQLDBConnection)
        cReader = cCmd.ExecuteReader()
      Else
        Dim cCmd As New System.Data.OleDb.OleDbCommand(sSQL, cAdoNet.OleDBConnection)
        cReader = cCmd.ExecuteReader()
      End If
      ' GetOrdinal throws when a column is missing, so each lookup is gated on the source version.
      ' For example, a version 60 source resolves Compression, LastAlterDate (into AlterDateCol),
      ' DesktopFolderId and LastFullScanDate, but not IsLPJob.
      With cReader
        RelationIdCol = .GetOrdinal("RelationId")
        RelationNameCol = .GetOrdinal("RelationName")
        RelationDescCol = .GetOrdinal("RelationDesc")
        SchedulerUsedCol = .GetOrdinal("SchedulerUsed")
        LastScheduleIdCol = .GetOrdinal("LastScheduleId")
        BusyScheduleIdCol = .GetOrdinal("BusyScheduleId")
        BusyExecIdCol = .GetOrdinal("BusyExecId")
        BusyProcessIdCol = .GetOrdinal("BusyProcessId")
        UserIdCol = .GetOrdinal("UserId")
        LastBlocksizeCol = .GetOrdinal("LastBlocksize")
        LastNumFilesCol = .GetOrdinal("LastNumFiles")
        LastNumScannedCol = .GetOrdinal("LastNumScanned")
        LastBytesPerSecondCol = .GetOrdinal("LastBytesPerSecond")
        RetryFileCountCol = .GetOrdinal("RetryFileCount")
        PriorityIdCol = .GetOrdinal("PriorityId")
        BusyMachineCol = .GetOrdinal("BusyMachine")
        FlagsCol = .GetOrdinal("Flags")
        LastExecutedCol = .GetOrdinal("LastExecuted")
        LastDurationCol = .GetOrdinal("LastDuration")
        RetryFileWaitCol = .GetOrdinal("RetryFileWait")
        If (m_SourceDBVersion > 32) Then
          CompressionCol = .GetOrdinal("Compression")
          EncryptionCol = .GetOrdinal("Encryption")
          MaxDeletesCancelCol = .GetOrdinal("MaxDeletesCancel")
          MaxDeletesWarningCol = .GetOrdinal("MaxDeletesWarning")
        End If
        ' From version 80 the columns are named AlterDate and AlterUser, while versions 50 to 79
        ' use LastAlterDate and LastAlterUser. Both land in the same ordinal variables, so the
        ' loop reads them the same way.
        If (m_SourceDBVersion >= 50) Then
          If (m_SourceDBVersion >= 80) Then
            AlterDateCol = .GetOrdinal("AlterDate")
            AlterUserCol = .GetOrdinal("AlterUser")
          Else
            AlterDateCol = .GetOrdinal("LastAlterDate")
            AlterUserCol = .GetOrdinal("LastAlterUser")
          End If
          DesktopFolderIdCol = .GetOrdinal("DesktopFolderId")
          ScanSecurDateCol = .GetOrdinal("ScanSecurDate")
          NextSecurityIdCol = .GetOrdinal("NextSecurityId")
          NextNodeIdCol = .GetOrdinal("NextNodeId")
          NextFileIdCol = .GetOrdinal("NextFileId")
          LastCompletedCol = .GetOrdinal("LastCompleted")
        Else
          ' Below version 50 there is a single LastAlter date column, and the alter user still
          ' comes from LastAlterUser.
          LastAlterCol = .GetOrdinal("LastAlter")
          AlterUserCol = .GetOrdinal("LastAlterUser")
        End If
        If m_SourceDBVersion >= 60 Then
          LastFullScanDateCol = .GetOrdinal("LastFullScanDate")
          LastFullScanFilesCol = .GetOrdinal("LastFullScanFiles")
          LastFullScanDurationCol = .GetOrdinal("LastFullScanDuration")
        End If
        If m_SourceDBVersion >= 71 Then
          IsLPJobCol = .GetOrdinal("IsLPJob")
        End If


        Do While (.Read)
          Copy_TestCancel(100)
          Dim RelationId As Integer = .GetInt32(RelationIdCol)
          Dim OldRelationName As String = .GetString(RelationNameCol)
          Dim Flags As Integer = .GetInt32(FlagsCol)
          Dim DesktopFolderId As Integer
          If m_SourceDBVersion >= 50 Then DesktopFolderId = .GetInt32(DesktopFolderIdCol)
          Dim ProcessLPJobs As Boolean
          If m_SourceDBVersion >= 71 Then ProcessLPJobs = .GetBoolean(IsLPJobCol)


          Dim oRelationJob As New RelationJob
          ' The old RelationId is kept as the new job's id, so root paths can later be matched to
          ' their job by the same number.
          oRelationJob.RelationId = .GetInt32(RelationIdCol)   ' We will use the same relation Id from SureSync as SyncDB
          oRelationJob.RelationName = OldRelationName
          oRelationJob.RelationDesc = ""
          If Not .IsDBNull(RelationDescCol) Then
            oRelationJob.RelationDesc = .GetString(RelationDescCol)
          End If
          ' Both version branches below overwrite AlterDate from the source row, so this UtcNow
          ' value does not survive.
          oRelationJob.AlterDate = DateTime.UtcNow
          ' Nullable text columns are turned into empty strings, so these job properties never
          ' hold Nothing.
          If .IsDBNull(AlterUserCol) Then
            oRelationJob.AlterUser = ""
          Else
            oRelationJob.AlterUser = .GetString(AlterUserCol)
          End If

          If .IsDBNull(SchedulerUsedCol) Then
            oRelationJob.SchedulerUsed = ""
          Else
            oRelationJob.SchedulerUsed = .GetString(SchedulerUsedCol)
          End If
          ' A version 32 source has no compression, encryption or delete-limit columns, so fixed
          ' defaults are used: 0 for both settings and -1 for both delete limits.
          If m_SourceDBVersion = 32 Then
            oRelationJob.Compression = 0
            oRelationJob.Encryption = 0
            oRelationJob.MaxDeletesCancel = -1
            oRelationJob.MaxDeletesWarning = -1
          Else
            oRelationJob.Compression = .GetInt32(CompressionCol)
            oRelationJob.Encryption = .GetInt32(EncryptionCol)
            oRelationJob.MaxDeletesCancel = .GetInt32(MaxDeletesCancelCol)
            oRelationJob.MaxDeletesWarning = .GetInt32(MaxDeletesWarningCol)
          End If
          oRelationJob.LastScheduleId = .GetInt32(LastScheduleIdCol)
          oRelationJob.BusyScheduleId = .GetInt32(BusyScheduleIdCol)
          oRelationJob.BusyExecId = .GetInt32(BusyExecIdCol)
          oRelationJob.BusyProcessId = .GetInt32(BusyProcessIdCol)
          If .IsDBNull(UserIdCol) Then
            oRelationJob.UserId = ""
          Else
            oRelationJob.UserId = .GetString(UserIdCol)
          End If
          oRelationJob.LastBlocksize = .GetInt32(LastBlocksizeCol)
          oRelationJob.LastNumFiles = .GetInt32(LastNumFilesCol)
          oRelationJob.LastNumScanned = .GetInt32(LastNumScannedCol)
          oRelationJob.LastBytesPerSecond = .GetDouble(LastBytesPerSecondCol)
          oRelationJob.RetryFileCount = .GetInt16(RetryFileCountCol)
          oRelationJob.PriorityId = .GetInt32(PriorityIdCol)
          ' The source row carries no agent or job identity for a running job, so the busy agent
          ' is set to 0 and the busy job id to Guid.Empty.
          oRelationJob.BusyAgentId = 0    ' Default to local agent
          oRelationJob.BusyJobId = Guid.Empty
          If .IsDBNull(BusyMachineCol) Then
            oRelationJob.BusyMachine = ""
          Else
            oRelationJob.BusyMachine = .GetString(BusyMachineCol)
          End If
          oRelationJob.Flags = .GetInt32(FlagsCol)
          ' Nullable_Not_Null is added with Or, which keeps every bit already copied from the
          ' source Flags value.
          oRelationJob.Flags = oRelationJob.Flags Or RelationFlagsEnum.Nullable_Not_Null

          ' Version 50 and later store these dates and durations natively, so they are read
          ' directly as DateTime and Double.
          If m_SourceDBVersion >= 50 Then
            oRelationJob.AlterDate = .GetDateTime(AlterDateCol)
            oRelationJob.DesktopFolderId = .GetInt32(DesktopFolderIdCol)
            oRelationJob.ScanSecurDate = .GetDateTime(ScanSecurDateCol)
            oRelationJob.NextSecurityId = .GetInt32(NextSecurityIdCol)
            oRelationJob.LastCompleted = .GetDateTime(LastCompletedCol)
            oRelationJob.LastDuration = .GetDouble(LastDurationCol)
            oRelationJob.RetryFileWait = .GetDouble(RetryFileWaitCol)
            oRelationJob.LastExecuted = .GetDateTime(LastExecutedCol)
            ' Sources from version 50 through 59 also get LastNotifyNumDays_Not_Null and
            ' LastTruncateLogFilesDate_Not_Null set.
            If m_SourceDBVersion < 60 Then
              oRelationJob.Flags = oRelationJob.Flags Or RelationFlagsEnum.LastNotifyNumDays_Not_Null Or RelationFlagsEnum.LastTruncateLogFilesDate_Not_Null
            End If
          Else
            ' Older sources store LastDuration and RetryFileWait as DateTime values, which
            ' MELRADEX_DBDuration turns into numeric durations. LastExecuted is read through
            ' GetValue and SPI_UseDBDateZero, and ScanSecurDate copies that result. Fields these
            ' versions lack get fixed starting values.
            oRelationJob.AlterDate = .GetDateTime(LastAlterCol)
            oRelationJob.DesktopFolderId = 0   ' Default to zero
            oRelationJob.NextSecurityId = 1  ' Start at one and so forth
            oRelationJob.LastCompleted = DBDateZero
            oRelationJob.LastDuration = cSPI.MELRADEX_DBDuration(.GetDateTime(LastDurationCol))
            oRelationJob.RetryFileWait = cSPI.MELRADEX_DBDuration(.GetDateTime(RetryFileWaitCol))
            oRelationJob.LastExecuted = SPI_UseDBDateZero(.GetValue(LastExecutedCol))
            oRelationJob.ScanSecurDate = oRelationJob.LastExecuted
            oRelationJob.Flags = oRelationJob.Flags Or RelationFlagsEnum.LastNotifyDate_Not_Null Or RelationFlagsEnum.LastNotifyNumDays_Not_Null
          End If
          ' Full-scan statistics exist only from version 60; earlier sources get DBDateZero, 0.0
          ' and 0.
          If m_SourceDBVersion >= 60 Then
            oRelationJob.LastFullScanDate = .GetDateTime(LastFullScanDateCol)
            oRelationJob.LastFullScanDuration = .GetDouble(LastFullScanDurationCol)
            oRelationJob.LastFullScanFiles = .GetInt32(LastFullScanFilesCol)
          Else
            oRelationJob.LastFullScanDate = DBDateZero
            oRelationJob.LastFullScanDuration = 0.0#
            oRelationJob.LastFullScanFiles = 0
          End If
          ' The IsLPJob column, present from version 71, becomes IsEndpointJob; older sources get
          ' False.
          If m_SourceDBVersion >= 71 Then
            oRelationJob.IsEndpointJob = .GetBoolean(IsLPJobCol)
          Else
            oRelationJob.IsEndpointJob = False
          End If
          '  We are done building this relation.  It is ready to insert into the table.  However, we will wait to populate the RootPaths table and then
          '   calculate the Security on this new row in SyncDB.

          If cSPI.cMELRADEXLog.LogIsActive = True Then
            cSPI.cMELRADEXLog.InsertMsg(oRelationJob.ToString, True, True)
          End If
          ' Dictionary.Add throws on a duplicate key, so two source rows with the same RelationId
          ' end the conversion through the Catch block, which rethrows.
          m_MigratedJobs.Add(RelationId, oRelationJob)

        Loop
      End With

      ' Setting the reader to Nothing after closing it on the success path keeps the Finally block
      ' from closing it a second time.
      If Not cReader Is Nothing Then
        cReader.Close()
        cReader = Nothing
      End If

      SetStatusMessage(String.Format("Converted {0:n0} SureSync jobs.", Me.m_RecCount))

    Catch ex As Exception
      ' SPI_AssertErrAttach is given the exception first; Throw then rethrows it with its original
      ' stack, so the caller still sees the failure.
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      If Not cReader Is Nothing Then
        cReader.Close()
        cReader = Nothing
      End If
      cSPI.MELRADEXExit(MethRes)
    End Try

  End Sub

  ''' <summary>
  ''' Turns each RootPaths row into a RootPath stored in m_MigratedRootPaths under the key
  ''' "RelationId|RootNumber". It needs m_MigratedJobs and m_MigratedServers to be filled
  ''' beforehand. A row whose job, agent or server cannot be found is logged and skipped, which does
  ''' not stop the run. Links to backup roots are resolved in a second pass after every row has been
  ''' read.
  ''' </summary>
  Private Sub ConvertRootPaths()
    Dim MethRes As Integer
    Dim sSQL As String
    Dim cReader As IDataReader = Nothing
    Dim TestCancelNum As Integer = 100
    Static _rootPathsInitState As Integer = -1
    ' OldBackupRootNeedList holds rows that point to a backup root by its old root number.
    ' NewBackupRootList holds rows that are themselves backup roots. The two lists are matched
    ' after the read loop.
    Dim OldBackupRootNeedList As New List(Of RootBackupNeed)
    Dim NewBackupRootList As New List(Of RootBackupNeed)

    Dim RelationIdCol As Integer
    Dim RootNumberCol As Integer
    Dim RootPathCol As Integer
    Dim AlternateRootPathCol As Integer
    Dim ConnectionNameCol As Integer
    Dim ConnectionName2Col As Integer
    Dim FtpRegister1Col As Integer
    Dim FtpRegister2Col As Integer
    Dim FtpProfileIdCol As Integer
    Dim LastVolumeSerialCol As Integer
    Dim LastVolumeNameCol As Integer
    Dim EnableMonitoringCol As Integer
    Dim FlagsCol As Integer
    Dim AgentIdCol As Integer
    Dim DateCheckedCol As Integer
    Dim ServerIdCol As Integer
    Dim ZoneAdjCol As Integer
    Dim AlterDateCol As Integer
    Dim AlterUserCol As Integer
    Dim IsBackupRootCol As Integer
    Dim PriorityAdjustCol As Integer
    Dim BackupRootPathIdCol As Integer
    Dim AlertDefnIdCol As Integer
    Dim AlertFilterCol As Integer
    Dim BackupRetentionCol As Integer
    Dim LastBackupPurgeDateCol As Integer
    Dim StorageTypeCol As Integer
    Dim AlternateConnectionNameCol As Integer
    Dim AlternateConnectionName2Col As Integer
    Dim IsSourceCol As Integer
    Try
      MethRes = cSPI.MELRADEXEnter("MainWindow.ConvertRootPaths")
      BusyTaskMessage = "Converting RootPaths..."


      Copy_ResetCounter()

      ' Bad (Orphan) records may exist in the old database.  Clean them up first by removing any RootPaths that refer to a Relation that was deleted.
      If m_SourceDBVersion < 70 Then
        ' Orphan removal runs only for sources below version 70 and deletes rows in the source
        ' database itself. The DELETE text differs between the two providers, and the count is
        ' logged only when rows were removed.
        Dim RecCount As Integer
        If cAdoNet.IsSqlServer Then
          Dim cCmd As New System.Data.SqlClient.SqlCommand("Delete RootPaths where RelationId Not in (Select RelationId from RelationRoots)", cAdoNet.SQLDBConnection)
          RecCount = cCmd.ExecuteNonQuery()
        Else
          Dim cCmd As New System.Data.OleDb.OleDbCommand("Delete * from RootPaths where RelationId Not in (Select RelationId from RelationRoots)", cAdoNet.OleDBConnection)
          RecCount = cCmd.ExecuteNonQuery()
        End If
        If RecCount > 0 Then
          Dim Msg As String = String.Format("Deleted {0:n0} orphaned RootPaths records.", RecCount)
          cSPI.cMELRADEXLog.InsertMsg(Msg, True, True)
        End If
      End If
      cSyncDBAccess.Tables.JobDefinitions.Clear()
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.JobDefinitions)
      cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.JobDefinitions)

      ' The above refreshed the tables with the SyncDB tables.  We now need the old SureSync tables
      cAdoNet.OpenDatabase("")
      sSQL = "SELECT * from RootPaths"
      If cAdoNet.IsSqlServer Then
        Dim cCmd As New System.Data.SqlClient.SqlCommand(sSQL, cAdoNet.SQLDBConnection)
        ' CommandTimeout is in seconds, so 5 * 60 gives the query five minutes.
        cCmd.CommandTimeout = 5 * 60
        cReader = cCmd.ExecuteReader()
      Else
        Dim cCmd As New System.Data.OleDb.OleDbCommand(sSQL, cAdoNet.OleDBConnection)
        cCmd.CommandTimeout = 5 * 60
        cReader = cCmd.ExecuteReader()
      End If
      With cReader
        ' As with RelationRoots, each ordinal is resolved only when the source version has that
        ' column.
        RelationIdCol = .GetOrdinal("RelationId")
        RootNumberCol = .GetOrdinal("RootNumber")
        RootPathCol = .GetOrdinal("RootPath")
        ConnectionNameCol = .GetOrdinal("ConnectionName")
        ConnectionName2Col = .GetOrdinal("ConnectionName2")
        FtpRegister1Col = .GetOrdinal("FtpRegister1")
        FtpRegister2Col = .GetOrdinal("FtpRegister2")
        FtpProfileIdCol = .GetOrdinal("FtpProfileId")
        LastVolumeSerialCol = .GetOrdinal("LastVolumeSerial")
        LastVolumeNameCol = .GetOrdinal("LastVolumeName")
        EnableMonitoringCol = .GetOrdinal("EnableMonitoring")
        FlagsCol = .GetOrdinal("Flags")

        If m_SourceDBVersion >= 81 Then
          AlternateRootPathCol = .GetOrdinal("AltRootPath")
        End If
        If m_SourceDBVersion > 32 Then
          AgentIdCol = .GetOrdinal("AgentId")
          DateCheckedCol = .GetOrdinal("DateChecked")
          ServerIdCol = .GetOrdinal("ServerId")
        End If
        If m_SourceDBVersion >= 50 Then
          ZoneAdjCol = .GetOrdinal("ZoneAdj")
          If m_SourceDBVersion >= 80 Then
            AlterDateCol = .GetOrdinal("AlterDate")
            AlterUserCol = .GetOrdinal("AlterUser")
            IsBackupRootCol = .GetOrdinal("IsBackupRoot")
            PriorityAdjustCol = .GetOrdinal("PriorityAdjust")
            BackupRootPathIdCol = .GetOrdinal("BackupRootPathId")
            AlertDefnIdCol = .GetOrdinal("AlertDefnId")
            AlertFilterCol = .GetOrdinal("AlertFilter")
            BackupRetentionCol = .GetOrdinal("BackupRetention")
            LastBackupPurgeDateCol = .GetOrdinal("LastBackupPurgeDate")
            StorageTypeCol = .GetOrdinal("StorageType")
            ' From version 80 the ConnectionName and ConnectionName2 ordinals are also kept as the
            ' alternate connection columns; they later fill SQLInstance and SQLDatabase.
            AlternateConnectionNameCol = .GetOrdinal("ConnectionName")
            AlternateConnectionName2Col = .GetOrdinal("ConnectionName2")
          Else
            AlterDateCol = .GetOrdinal("LastAlterDate")
            AlterUserCol = .GetOrdinal("LastAlterUser")
          End If
        End If
        If m_SourceDBVersion >= 71 Then
          IsSourceCol = .GetOrdinal("IsSource")
        End If


        Do While (.Read)
          Copy_TestCancel(TestCancelNum)
          Dim RootPathFlags As Integer = .GetInt32(FlagsCol)
          Dim RelationId As Integer = .GetInt32(RelationIdCol)
          Dim RootNumber As Short = .GetInt16(RootNumberCol)
          ' No root paths are migrated for a relation listed in m_SkippedRelations.
          If m_SkippedRelations.Contains(RelationId) = True Then
            'skip:  We've dropped this Relation because it was inactive in SureSync so we shouldn't copy
            '       over the root paths associated with the Relation
            Continue Do
          End If

          Dim oRootPath As New RootPath
          oRootPath.AgentId = .GetInt32(AgentIdCol)
          ' DateChecked always starts at DBDateZero, whatever the source row holds.
          oRootPath.DateChecked = DBDateZero
          oRootPath.EnableMonitoring = .GetBoolean(EnableMonitoringCol)
          oRootPath.LastVolumeName = .GetString(LastVolumeNameCol)
          oRootPath.LastVolumeSerial = .GetInt32(LastVolumeSerialCol)
          oRootPath.ServerId = .GetInt32(ServerIdCol)
          If m_SourceDBVersion >= 50 Then
            oRootPath.ZoneAdj = .GetInt16(ZoneAdjCol)
          End If
          Dim oRelationJob As RelationJob = Nothing
          ' A root path whose RelationId has no converted job is logged, shown in the status line
          ' and skipped, so one missing job does not stop the remaining rows.
          If (Not m_MigratedJobs.TryGetValue(RelationId, oRelationJob)) Then
            Dim Msg As String = String.Format("Could not find the converted Job for RelationId={0}.  Root path skipped.", RelationId)
            If cSPI.cMELRADEXLog.LogIsActive = True Then cSPI.cMELRADEXLog.InsertMsg(Msg, True, True)
            SetStatusMessage(Msg)
            Continue Do
          End If
          ' Each migrated root gets a new Guid. Its old identity, RelationId plus RootNumber,
          ' lives on only in the dictionary key built below.
          oRootPath.RootPathId = System.Guid.NewGuid
          oRootPath.RelationId = RelationId
          oRootPath.AlterDate = DateTime.UtcNow
          oRootPath.AlterUser = "Upgrade"
          oRootPath.LastBackupPurgeDate = DBDateZero
          If m_SourceDBVersion >= 71 Then
            oRootPath.IsSource = .GetBoolean(IsSourceCol)
          Else
            oRootPath.IsSource = False
          End If
          oRootPath.Path = MaxTextValue(.GetString(RootPathCol), "Root Path=" & .GetString(RootPathCol), True)
          Dim OldAgentId As Integer = .GetInt32(AgentIdCol)
          Dim OldServerId As Integer = .GetInt32(ServerIdCol)
          Dim oServer As Server = Nothing
          Dim oAgent As Server = Nothing

          ' Old AgentId 0 stands for the local agent. When g_LocalServer is set it is used
          ' directly. Otherwise id 0 has to be found in m_MigratedServers like any other id, or
          ' the row is skipped.
          If (OldAgentId = 0) AndAlso Not (g_LocalServer Is Nothing) Then
            oServer = g_LocalServer
            Dim Msg As String = String.Format("Local agent reference for root path {0} was changed to reference {1}",
                                              CVar(oRootPath.Path), CVar(oServer.ServerName))
            If cSPI.cMELRADEXLog.LogIsActive = True Then cSPI.cMELRADEXLog.InsertMsg(Msg, True, True)
            SetStatusMessage(Msg)
          ElseIf (Not m_MigratedServers.TryGetValue(OldAgentId, oServer)) Then
            Dim Msg As String = String.Format("Could not find the Agent for root path {0}, AgentId={1}.  Root path skipped.",
                                              CVar(oRootPath.Path), CVar(OldAgentId))
            If cSPI.cMELRADEXLog.LogIsActive = True Then
              cSPI.cMELRADEXLog.InsertMsg(Msg, True, True)
            End If
            SetStatusMessage(Msg)
            Continue Do
          End If
          ' oServer holds the lookup for the old AgentId and oAgent holds the lookup for the old
          ' ServerId. A ServerId equal to the AgentId, or equal to 0, reuses oServer. For example,
          ' AgentId 5 with ServerId 0 gives the new row both its AgentId and its ServerId from the
          ' server mapped from 5.
          If OldAgentId = OldServerId Then
            oAgent = oServer
          ElseIf OldServerId = 0 Then
            ' It appears to be possible to have an agentid defined without a serverid => prior to multi-os support, serverId didn't exist.
            ' If that happens, the target was the local machine => look up server id of local machine.
            oAgent = oServer
          ElseIf (Not m_MigratedServers.TryGetValue(OldServerId, oAgent)) Then
            Dim Msg As String = String.Format("Could not find the Server for root path {0}, AgentId={1}.  Root path skipped.",
                                              CVar(oRootPath.Path), CVar(OldServerId))
            If cSPI.cMELRADEXLog.LogIsActive = True Then
              cSPI.cMELRADEXLog.InsertMsg(Msg, True, True)
            End If
            SetStatusMessage(Msg)
            Continue Do
          End If
          oRootPath.AgentId = oServer.ServerId
          oRootPath.ServerId = oAgent.ServerId

          oRootPath.FtpProfileID = .GetInt32(FtpProfileIdCol)
          oRootPath.FtpRegister1 = .GetString(FtpRegister1Col)
          oRootPath.FtpRegister2 = .GetString(FtpRegister2Col)
          oRootPath.Flags = RootPathFlags
          ' From version 80 the backup settings are copied. A non-zero BackupRootPathId is an old
          ' root number, so the row is queued for linking, and its BackupRootPathId stays
          ' Guid.Empty until the second pass.
          If m_SourceDBVersion >= 80 Then
            oRootPath.IsBackupRoot = .GetBoolean(IsBackupRootCol)
            oRootPath.PriorityAdjust = .GetInt16(PriorityAdjustCol)
            Dim OldBackupRootNumber As Integer = .GetInt32(BackupRootPathIdCol)
            If OldBackupRootNumber <> 0 Then
              Dim oRootBackup As New RootBackupNeed
              oRootBackup.NewRootPath = oRootPath
              oRootBackup.OldBackupRootNumber = OldBackupRootNumber
              oRootBackup.RelationId = RelationId
              OldBackupRootNeedList.Add(oRootBackup)
            End If
            oRootPath.BackupRootPathId = Guid.Empty
            Dim OldBackupRootPathId As String = .GetString(AlertDefnIdCol)
            oRootPath.BackupRetention = .GetInt32(BackupRetentionCol)
            oRootPath.LastBackupPurgeDate = .GetDateTime(LastBackupPurgeDateCol)
            oRootPath.StorageType = .GetInt16(StorageTypeCol)
            oRootPath.AlertDefnId = Guid.Empty
            ' Guid.TryParse sets AlertDefnId to Guid.Empty when the text is not a valid Guid,
            ' instead of throwing.
            Guid.TryParse(.GetString(AlertDefnIdCol), oRootPath.AlertDefnId)
            oRootPath.AlertFilter = .GetInt32(AlertFilterCol)
            oRootPath.SQLDatabase = .GetString(AlternateConnectionName2Col)
            oRootPath.SQLInstance = .GetString(AlternateConnectionNameCol)
          Else
            oRootPath.IsBackupRoot = False
            oRootPath.PriorityAdjust = 0
            oRootPath.BackupRootPathId = Guid.Empty
            oRootPath.BackupRetention = 0
            oRootPath.LastBackupPurgeDate = DBDateZero
            oRootPath.StorageType = 0
            oRootPath.AlertDefnId = Guid.Empty
            oRootPath.AlertFilter = 0
          End If
          If m_SourceDBVersion >= 81 Then
            oRootPath.AltRootPath = .GetString(AlternateRootPathCol)
          Else
            oRootPath.AltRootPath = ""
          End If

          ' Security is calculated from the final relation, server and agent ids and the flags, so
          ' this call has to come after the agent and server remapping above.
          oRootPath.Security = g_cSyncCommon.RootPaths_Security_Calc(oRootPath.RelationId, 0, oRootPath.ServerId, oRootPath.AgentId, oRootPath.Flags)

          ' For example, RelationId 12 with RootNumber 2 gives the key "12|2". A duplicate key
          ' makes Add throw, which ends the conversion.
          Dim KeyValue As String = String.Format("{0}|{1}", CVar(RelationId), CVar(RootNumber))

          If cSPI.cMELRADEXLog.LogIsActive = True Then
            cSPI.cMELRADEXLog.InsertMsg(oRootPath.ToString, True, True)
          End If
          m_MigratedRootPaths.Add(KeyValue, oRootPath)

          ' A backup root is recorded with its own RootNumber as OldBackupRootNumber, so
          ' references to that number from the same relation can find it.
          If oRootPath.IsBackupRoot = True Then
            Dim BackupRootNeed As New RootBackupNeed With {
                .NewRootPath = oRootPath,
                .OldBackupRootNumber = RootNumber,
                .RelationId = RelationId
            }
            NewBackupRootList.Add(BackupRootNeed)
          End If
        Loop
      End With

      ' We now have all of the Relations and Root path records converted.
      ' Need to run through and detect which root paths are associated with a backup root path (these were root paths with BackupRootId set.)
      ' Now we have to match each backup root path needed with the converted records.  We use relationId and RootNumber as our keys.
      If OldBackupRootNeedList.Count <> 0 Then
        ' For each referencing row, the first backup root with the same RelationId and root number
        ' supplies its new RootPathId. For example, a root in relation 7 that pointed to root 3
        ' links to relation 7's backup root numbered 3. A row with no match keeps Guid.Empty.
        For Each OldBackupRootItem As RootBackupNeed In OldBackupRootNeedList
          For Each NewBackupRootItem As RootBackupNeed In NewBackupRootList
            If NewBackupRootItem.RelationId = OldBackupRootItem.RelationId AndAlso
               NewBackupRootItem.OldBackupRootNumber = OldBackupRootItem.OldBackupRootNumber Then
              OldBackupRootItem.NewRootPath.BackupRootPathId = NewBackupRootItem.NewRootPath.RootPathId
              Exit For
            End If
          Next
        Next
      End If

      If Not cReader Is Nothing Then
        cReader.Close()
        cReader = Nothing
      End If

      ' The reported count is m_RecCount, not the number of entries in m_MigratedRootPaths.
      SetStatusMessage(String.Format("Converted {0:n0} Root Paths.", Me.m_RecCount))

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      If cReader IsNot Nothing Then
        cReader.Close()
        cReader = Nothing
      End If
      cSPI.MELRADEXExit(MethRes)
    End Try

  End Sub

#End Region


End Class
