' Converts the rules and control table of an older source database into destination objects for
' the upgrade, as part of MainWindow. ConvertRules reads every RelationRules row and then that
' rule's RelationRulePaths rows, choosing columns by the source schema version in
' m_SourceDBVersion, and fills m_MigratedRelationRules and m_MigratedRulePaths. It looks up ids in
' m_MigratedArchiveRules and m_MigratedRootPaths, so those must already be filled when it runs.
' ConvertControlTable filters MELRADEX_Control rows by item name into m_MigratedControlRows. Both
' call Copy_TestCancel per row, which handles cancellation and advances the shared m_RecCount used
' for progress and status text.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Windows
Imports SPIDBLib
Imports LandaRia
Imports ElvaVo
Imports GalbeTec
Imports SyncCommonLib
Imports SyncDBLib
Imports SyncDBConvert.SPICommonSource
Imports SyncSQLDBLib
Imports Telerik.Windows.Controls

Partial Public Class MainWindow

   Inherits Window
   Implements INotifyPropertyChanged

   ''' <summary>
   ''' Builds one RelationRule per source rule row and one RelationRulePath per path row of that
   ''' rule, so that rules and their paths are collected together. Rows whose RelationId is in
   ''' m_SkippedRelations produce nothing, including their paths. Any exception is attached through
   ''' SPI_AssertErrAttach and rethrown, so a single bad row aborts the whole conversion.
   ''' </summary>
   Private Sub ConvertRules()
      Dim nEnter As Integer
      Dim nRecords As Integer

      Dim rdrRules As DbDataReader = Nothing
      Dim rdrPaths As DbDataReader = Nothing
      Try
         ' The handle returned here is handed back to MELRADEXExit in the Finally block, so entry
         ' and exit tracing stay paired even when an error is rethrown.
         nEnter = cSPI.MELRADEXEnter(strMethodName:="MainWindow.ConvertRules", iTraceLevel:=1)
         BusyTaskMessage = "Converting RelationRules..."
         Copy_ResetCounter()
         ' Source schemas older than 70 may hold rules whose relation no longer exists; removing
         ' them before the read keeps such rows out of the migrated set.
         If m_SourceDBVersion < 70 Then
            ' Delete rules with incorrect RelationId
            Dim cmd As SqlClient.SqlCommand
            Dim OleDBCmd As OleDb.OleDbCommand
            Dim RecsDeleted As Integer
            ' The OleDb form uses "Delete * from", which Access-style SQL accepts, while SQL
            ' Server takes the plain "Delete" form; both report the affected row count.
            If cAdoNet.IsSqlServer Then
               cmd = New SqlClient.SqlCommand("Delete RelationRules where RelationId not in (Select RelationId from RelationRoots)", cAdoNet.SQLDBConnection)
               RecsDeleted = cmd.ExecuteNonQuery()
            Else
               OleDBCmd = New OleDb.OleDbCommand("Delete * from RelationRules where RelationId not in (" +
                                             "Select RelationId from RelationRoots)", cAdoNet.OleDBConnection)
               RecsDeleted = OleDBCmd.ExecuteNonQuery()
            End If
            ' Only a non-zero count is logged, so a clean source database leaves no message.
            If RecsDeleted > 0 Then
               Dim sMsg As String = $"Deleted {RecsDeleted:n0} orphaned RelationRules records due to RelationId."
               cSPI.cMELRADEXLog.InsertMsg(sMsg, True, True)
            End If
         End If
         cAdoNet.OpenDatabase()

         Dim strSQL As String = "SELECT * from RelationRules"
         If cAdoNet.IsSqlServer Then
            Dim sqlCmd As New SqlClient.SqlCommand(strSQL, cAdoNet.SQLDBConnection)
            ' Allows up to 300 seconds for the query instead of the provider default, since the
            ' whole RelationRules table is read at once.
            sqlCmd.CommandTimeout = 300
            rdrRules = sqlCmd.ExecuteReader()
         Else
            Dim OleDbCmd As New OleDb.OleDbCommand(strSQL, cAdoNet.OleDBConnection)
            OleDbCmd.CommandTimeout = 300
            rdrRules = OleDbCmd.ExecuteReader()
         End If

         With rdrRules
            ' Column ordinals are resolved once, before the loop, so each row is read by position;
            ' a column missing from the source schema makes GetOrdinal throw here, before any row
            ' is converted.
            Dim RelationIdPos As Integer = .GetOrdinal("RelationId")
            Dim RuleNumberPos As Integer = .GetOrdinal("RuleNumber")
            Dim MethodPos As Integer = .GetOrdinal("Method")
            Dim HistoryPos As Integer = .GetOrdinal("SaveHistory")
            Dim DoSubsPos As Integer = .GetOrdinal("DoSubs")
            Dim IncludeAttrPos As Integer = .GetOrdinal("IncludeAttr")
            Dim ExcludeAttrPos As Integer = .GetOrdinal("ExcludeAttr")
            Dim ForceAttrOnPos As Integer = .GetOrdinal("ForceAttrOn")
            Dim ForceAttrOffPos As Integer = .GetOrdinal("ForceAttrOff")
            Dim DateRelativePos As Integer = .GetOrdinal("DateRelative")
            Dim RetryBusyCountPos As Integer = .GetOrdinal("RetryBusyCount")
            Dim FilterFileSizePos As Integer = .GetOrdinal("FilterFileSize")
            Dim DeleteFileSizePos As Integer = .GetOrdinal("DeleteFileSize")
            Dim FlagsPos As Integer = .GetOrdinal("Flags")
            Dim SubDirPos As Integer = .GetOrdinal("SubDir")
            Dim FileMaskPos As Integer = .GetOrdinal("FileMask")
            Dim DateLowPos As Integer = .GetOrdinal("DateLow")
            Dim DateHighPos As Integer = .GetOrdinal("DateHigh")
            Dim RetryBusyWaitPos As Integer = .GetOrdinal("RetryBusyWait")
            ' These stay 0 for schemas below 41 and are only read when the version is 41 or
            ' higher, matching the branch in the loop.
            Dim ArchiveRuleIdPos = 0
            Dim RestoreDatePos = 0
            If m_SourceDBVersion >= 41 Then
               ArchiveRuleIdPos = .GetOrdinal("ArchiveRuleId")
               RestoreDatePos = .GetOrdinal("RestoreDate")
            End If

            Dim AlterDatePos As Integer
            Dim AlterUserPos As Integer
            Dim PriorityAdjustPos As Integer
            Dim LastAlterPos As Integer
            ' Three layouts are handled: 80 and above use AlterDate/AlterUser plus PriorityAdjust,
            ' 50 to 79 use LastAlterDate/LastAlterUser, and below 50 use LastAlter/LastAlterUser.
            ' The positions that a version does not set are never read for that version.
            If m_SourceDBVersion >= 50 Then
               If m_SourceDBVersion >= 80 Then
                  AlterDatePos = .GetOrdinal("AlterDate")
                  AlterUserPos = .GetOrdinal("AlterUser")
                  PriorityAdjustPos = .GetOrdinal("PriorityAdjust")
               Else
                  AlterDatePos = .GetOrdinal("LastAlterDate")
                  AlterUserPos = .GetOrdinal("LastAlterUser")
               End If
            Else
               LastAlterPos = .GetOrdinal("LastAlter")
               AlterUserPos = .GetOrdinal("LastAlterUser")
            End If

            Dim Flags2Pos As Integer = 0
            Dim NewShareNamePos As Integer = 0
            Dim NewUserNamePos As Integer = 0
            Dim MigratedUserPasswordPos As Integer = 0
            Dim NewGroupNamePos As Integer = 0

            ' The migration columns arrived with schema 55; below that the positions stay 0 and
            ' the record gets empty defaults instead.
            If m_SourceDBVersion >= 55 Then
               Flags2Pos = .GetOrdinal("Flags2")
               NewShareNamePos = .GetOrdinal("NewShareName")
               NewUserNamePos = .GetOrdinal("NewUserName")
               MigratedUserPasswordPos = .GetOrdinal("MigratedUserPassword")
               NewGroupNamePos = .GetOrdinal("NewGroupName")
            End If

            Dim FolderIncludeAttrPos As Integer
            Dim FolderExcludeAttrPos As Integer
            Dim FolderForceAttrOnPos As Integer
            Dim FolderForceAttrOffPos As Integer
            ' Folder attribute columns exist only from schema 70; for older sources the folder
            ' values are derived from flags and file attributes further down.
            If m_SourceDBVersion >= 70 Then
               FolderIncludeAttrPos = .GetOrdinal("FolderIncludeAttr")
               FolderExcludeAttrPos = .GetOrdinal("FolderExcludeAttr")
               FolderForceAttrOnPos = .GetOrdinal("FolderForceAttrOn")
               FolderForceAttrOffPos = .GetOrdinal("FolderForceAttrOff")
            End If

            While .Read
               ' Called before the skip test, so rows of skipped relations still count toward
               ' m_RecCount and can still trigger the cancel prompt.
               Copy_TestCancel()
               Dim RelationId As Integer = .GetInt32(RelationIdPos)
               Dim RuleNumber As Int16 = .GetInt16(RuleNumberPos)
               Dim Method As Int16 = .GetInt16(MethodPos)

               If Not m_SkippedRelations.Contains(RelationId) Then
                  ' Build RelationRule (destination) record
                  Dim RelationRule As New RelationRule
                  RelationRule.RelationId = .GetInt32(RelationIdPos) ' foreign key
                  RelationRule.RuleNumber = .GetInt16(RuleNumberPos)
                  RelationRule.Method = .GetInt16(MethodPos)
                  RelationRule.SaveHistory = .GetBoolean(HistoryPos)
                  RelationRule.DoSubs = .GetBoolean(DoSubsPos)
                  RelationRule.IncludeAttr = .GetInt32(IncludeAttrPos)
                  RelationRule.ExcludeAttr = .GetInt32(ExcludeAttrPos)
                  RelationRule.ForceAttrOn = .GetInt32(ForceAttrOnPos)
                  RelationRule.ForceAttrOff = .GetInt32(ForceAttrOffPos)
                  RelationRule.DateRelative = .GetBoolean(DateRelativePos)
                  ' A null AlterUser becomes an empty string; the other columns read here without
                  ' a null check must hold values or the reader throws.
                  If .IsDBNull(AlterUserPos) Then
                     RelationRule.AlterUser = ""
                  Else
                     RelationRule.AlterUser = .GetString(AlterUserPos)
                  End If
                  RelationRule.RetryBusyCount = .GetInt16(RetryBusyCountPos)
                  ' The source stores sizes as decimals; CType to Int64 rounds any fraction to the
                  ' nearest whole number, halves going to the even value.
                  RelationRule.FilterFileSize = CType(.GetDecimal(FilterFileSizePos), Int64)
                  RelationRule.DeleteFileSize = CType(.GetDecimal(DeleteFileSizePos), Int64)
                  RelationRule.Flags = .GetInt32(FlagsPos)
                  ' Rules that track changes by name must not carry the USN flag, so it is cleared
                  ' and the rule-name flag set instead, whatever the source flags held.
                  If RelationRule.Method = MELRADEX_ChangeTrackType.ChangeTrackName Then
                     RelationRule.Flags = RelationRule.Flags And Not MELRADEX_RuleFlags.RuleFlag_UseUSN
                     RelationRule.Flags = RelationRule.Flags Or MELRADEX_RuleFlags.RuleFlag_UseRuleName
                  End If
                  ' Before schema 51 lists were separated by semicolons; for example a mask of
                  ' "*.doc;*.xls" becomes "*.doc |*.xls".
                  If m_SourceDBVersion < 51 Then
                     RelationRule.SubDir = Replace(.GetString(SubDirPos), ";", " |")
                     RelationRule.FileMask = Replace(.GetString(FileMaskPos), ";", " |")
                  Else
                     RelationRule.SubDir = .GetString(SubDirPos)
                     RelationRule.FileMask = .GetString(FileMaskPos)
                  End If
                  If m_SourceDBVersion < 41 Then
                     RelationRule.ArchiveRuleId = Guid.Empty
                     RelationRule.RestoreDate = MELRADEXBase.DBDateZero
                  Else
                     ' Starts empty and is replaced only when the old integer archive rule id is
                     ' found in m_MigratedArchiveRules; an id with no migrated match, including 0,
                     ' leaves Guid.Empty.
                     RelationRule.ArchiveRuleId = Guid.Empty
                     Dim OldArchiveRuleId = .GetInt32(ArchiveRuleIdPos)
                     Dim RestoreRule As ArchiveRule = Nothing
                     If m_MigratedArchiveRules.TryGetValue(OldArchiveRuleId, RestoreRule) Then
                        RelationRule.ArchiveRuleId = RestoreRule.ArchiveRuleId
                     End If
                     RelationRule.RestoreDate = SPI_UseDBDateZero(.GetValue(RestoreDatePos), False)
                  End If
                  If m_SourceDBVersion >= 50 Then
                     RelationRule.AlterDate = .GetDateTime(AlterDatePos)
                     RelationRule.DateLow = .GetDateTime(DateLowPos)
                     RelationRule.DateHigh = .GetDateTime(DateHighPos)
                     RelationRule.RetryBusyWait = .GetDouble(RetryBusyWaitPos)
                  Else
                     RelationRule.AlterDate = .GetDateTime(LastAlterPos)
                     ' Older schemas allow null date bounds, which become DBDateZero; non-null
                     ' values are capped so they stay within the range the destination accepts.
                     If .IsDBNull(DateLowPos) Then
                        RelationRule.DateLow = MELRADEXBase.DBDateZero
                     Else
                        RelationRule.DateLow = SPI_UseDBDateZero(.GetValue(DateLowPos), False)
                        If RelationRule.DateLow > MELRADEXBase.DBDateSafeMax Then RelationRule.DateLow = MELRADEXBase.DBDateSafeMax
                     End If
                     If .IsDBNull(DateHighPos) Then
                        RelationRule.DateHigh = MELRADEXBase.DBDateZero
                     Else
                        RelationRule.DateHigh = SPI_UseDBDateZero(.GetValue(DateHighPos), False)
                        ' The high bound is capped at the end of 2099, so a stored 1 Jan 2150
                        ' becomes 31 Dec 2099.
                        If RelationRule.DateHigh > #12/31/2099# Then RelationRule.DateHigh = #12/31/2099#
                     End If
                     ' In schemas below 50 the retry wait was stored as a DateTime, so it is
                     ' turned into the numeric duration the destination field holds.
                     RelationRule.RetryBusyWait = cSPI.MELRADEX_DBDuration(.GetDateTime(RetryBusyWaitPos))
                  End If
                  If m_SourceDBVersion < 55 Then
                     RelationRule.Flags2 = 0
                     RelationRule.NewShareName = ""
                     RelationRule.NewUserName = ""
                     RelationRule.MigratedUserPassword = ""
                     RelationRule.NewGroupName = ""
                  Else
                     RelationRule.Flags2 = .GetInt32(Flags2Pos)
                     RelationRule.NewShareName = .GetString(NewShareNamePos)
                     RelationRule.NewUserName = .GetString(NewUserNamePos)
                     ' The password is passed through UpgradeTranslations with the WinEncrypt
                     ' action rather than copied as stored.
                     RelationRule.MigratedUserPassword = UpgradeTranslations(.GetString(MigratedUserPasswordPos), TranslateActions.WinEncrypt)
                     RelationRule.NewGroupName = .GetString(NewGroupNamePos)
                  End If
                  If m_SourceDBVersion >= 70 Then
                     RelationRule.FolderIncludeAttr = .GetInt32(FolderIncludeAttrPos)
                     RelationRule.FolderExcludeAttr = .GetInt32(FolderExcludeAttrPos)
                     RelationRule.FolderForceAttrOn = .GetInt32(FolderForceAttrOnPos)
                     RelationRule.FolderForceAttrOff = .GetInt32(FolderForceAttrOffPos)
                  Else
                     RelationRule.FolderForceAttrOn = 0
                     RelationRule.FolderForceAttrOff = 0
                     ' Without Flag2_IncludeAttrFolder, folders get fixed default include and
                     ' exclude values. With it, the folder include and exclude sets are taken from
                     ' the file sets, masked by FileAttributeMask, and the include set also gets
                     ' 16 ORed in.
                     If (RelationRule.Flags2 And RuleFlags2.Flag2_IncludeAttrFolder) = 0 Then
                        RelationRule.FolderIncludeAttr = 134
                        RelationRule.FolderExcludeAttr = 0
                     Else
                        ' If IncludeFolder2 selected, use file attributes for folders
                        Dim FileAttributeMask As WinAPIs.FileAttributes = CType(13446, WinAPIs.FileAttributes)
                        RelationRule.FolderIncludeAttr = (RelationRule.IncludeAttr And CInt(FileAttributeMask)) Or 16
                        RelationRule.FolderExcludeAttr = RelationRule.ExcludeAttr And CInt(FileAttributeMask)
                     End If
                  End If
                  If m_SourceDBVersion >= 80 Then
                     RelationRule.PriorityAdjust = .GetInt16(PriorityAdjustPos)
                  Else
                     RelationRule.PriorityAdjust = 0
                  End If
                  ' The key joins the two ids with a bar, e.g. relation 12, rule 3 gives "12|3".
                  Dim RelationRuleKey As String = $"{RelationId}|{RuleNumber}"
                  If cSPI.cMELRADEXLog.LogIsActive Then
                     cSPI.cMELRADEXLog.InsertMsg(RelationRule.ToString())
                  End If
                  ' Dictionary.Add throws if the same RelationId and RuleNumber pair occurs twice,
                  ' which the Catch block rethrows.
                  m_MigratedRelationRules.Add(RelationRuleKey, RelationRule)
                  nRecords += 1

                  ' A separate query runs for each kept rule while the rules reader is still open,
                  ' so paths are converted right after their rule.
                  Dim strSQLPath As String = $"Select * From RelationRulePaths Where RelationId={RelationRule.RelationId} and RuleNumber={RelationRule.RuleNumber}"
                  If cAdoNet.IsSqlServer Then
                     Dim sqlCmd As New SqlClient.SqlCommand(strSQLPath, cAdoNet.SQLDBConnection)
                     sqlCmd.CommandTimeout = 300
                     rdrPaths = sqlCmd.ExecuteReader()
                  Else
                     Dim OleDbCmd As New OleDb.OleDbCommand(strSQLPath, cAdoNet.OleDBConnection)
                     OleDbCmd.CommandTimeout = 300
                     rdrPaths = OleDbCmd.ExecuteReader()
                  End If

                  ' create a RelationPath record
                  With rdrPaths
                     Dim RootNumberPos As Integer = .GetOrdinal("RootNumber")
                     Dim ActionPos As Integer = .GetOrdinal("Action")
                     Dim PathFlagsPos As Integer = .GetOrdinal("Flags")
                     Dim PathAlterUserPos As Integer
                     Dim PathAlterDatePos As Integer
                     ' Below schema 50 the path table has no alter columns; the positions stay
                     ' unset and are never read because the loop uses fixed values for that case.
                     If m_SourceDBVersion >= 50 Then
                        If m_SourceDBVersion >= 80 Then
                           PathAlterUserPos = .GetOrdinal("AlterUser")
                           PathAlterDatePos = .GetOrdinal("AlterDate")
                        Else
                           PathAlterUserPos = .GetOrdinal("LastAlterUser")
                           PathAlterDatePos = .GetOrdinal("LastAlterDate")
                        End If
                     End If
                     While .Read
                        Copy_TestCancel()
                        Dim RelationRulePath As New RelationRulePath
                        RelationRulePath.RelationId = RelationRule.RelationId
                        RelationRulePath.RuleNumber = RelationRule.RuleNumber
                        ' Root paths are keyed "RelationId|RootNumber", e.g. "12|1"; if no
                        ' migrated root path has that key, the indexer throws KeyNotFoundException
                        ' and the conversion stops.
                        Dim RootPathKey As String = $"{RelationRule.RelationId}|{.GetInt16(RootNumberPos)}"
                        RelationRulePath.RootPathId = m_MigratedRootPaths(RootPathKey).RootPathId
                        RelationRulePath.Action = .GetByte(ActionPos)
                        RelationRulePath.Flags = .GetInt32(PathFlagsPos)
                        If m_SourceDBVersion >= 50 Then
                           RelationRulePath.AlterUser = .GetString(PathAlterUserPos)
                           RelationRulePath.AlterDate = SPI_UseDBDateZero(.GetValue(PathAlterDatePos), False)
                        Else
                           ' Older path rows carry no alter information, so each one is stamped as
                           ' altered by "Upgrade" at the current UTC time.
                           RelationRulePath.AlterUser = "Upgrade"
                           RelationRulePath.AlterDate = DateTime.UtcNow
                        End If
                        m_MigratedRulePaths.Add(RelationRulePath)
                        nRecords += 1
                     End While
                  End With
                  ' Setting the reader to Nothing after closing keeps the Finally block from
                  ' closing it a second time.
                  rdrPaths.Close()
                  rdrPaths = Nothing
               End If
            End While
         End With
         rdrRules.Close()
         rdrRules = Nothing
         ' m_RecCount counts every row passed to Copy_TestCancel, both rules and paths, including
         ' rows of skipped relations.
         SetStatusMessage($"Converted {m_RecCount:n0} Rules.")
      Catch ex As Exception
         SPI_AssertErrAttach(ex, "", "")
         Throw
      Finally
         ' Closes any reader still open when an exception left the method early.
         If rdrRules IsNot Nothing Then
            rdrRules.Close()
            rdrRules = Nothing
         End If
         If rdrPaths IsNot Nothing Then
            rdrPaths.Close()
            rdrPaths = Nothing
         End If
         cSPI.MELRADEXExit(nEnter)
      End Try
   End Sub

   ''' <summary>
   ''' Copies MELRADEX_Control rows from the source, dropping items filtered out by name, routing a
   ''' few items to other state and collecting the rest as MELRADEX_Control objects in
   ''' m_MigratedControlRows. Errors are attached and rethrown, like ConvertRules.
   ''' </summary>
   Private Sub ConvertControlTable()
      Dim nEnter As Integer
      Dim strItemName As String
      Dim rdrControl As DbDataReader = Nothing
      Try
         nEnter = cSPI.MELRADEXEnter(strMethodName:="MainWindow.CopyControlTable", iTraceLevel:=1)
         BusyTaskMessage = "Converting Control Table."
         Copy_ResetCounter()
         'Empty the destination table
         cSyncDBAccess.Tables.MELRADEX_Control.Clear()
         cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.MELRADEX_Control)
         Copy_ResetCounter()
         ' Copy all control records
         cAdoNet.OpenDatabase()
         If cAdoNet.IsSqlServer Then
            Dim sqlCmd As New SqlClient.SqlCommand("SELECT * from MELRADEX_Control Order by ItemName", cAdoNet.SQLDBConnection)
            rdrControl = sqlCmd.ExecuteReader
         Else
            Dim OleDbCmd As New OleDb.OleDbCommand("SELECT * from MELRADEX_Control Order by ItemName", cAdoNet.OleDBConnection)
            rdrControl = OleDbCmd.ExecuteReader
         End If

         With rdrControl
            Dim ItemNamePos As Integer = .GetOrdinal("ItemName")
            Dim CurrencyValuePos As Integer = .GetOrdinal("CurrencyValue")
            Dim DateValuePos As Integer = .GetOrdinal("DateValue")
            Dim FloatValuePos As Integer = .GetOrdinal("FloatValue")
            Dim IntegerValuePos As Integer = .GetOrdinal("IntegerValue")
            Dim ItemDescriptionPos As Integer = .GetOrdinal("ItemDescription")
            Dim StringValuePos As Integer = .GetOrdinal("StringValue")
            Dim AlterDatePos As Integer
            Dim AlterUserPos As Integer
            Dim Integer2ValuePos As Integer
            ' Schema 80 renamed the alter columns and added Integer2Value; below 80 the
            ' Integer2Value position is never read.
            If m_SourceDBVersion >= 80 Then
               AlterDatePos = .GetOrdinal("AlterDate")
               AlterUserPos = .GetOrdinal("AlterUser")
               Integer2ValuePos = .GetOrdinal("Integer2Value")
            Else
               AlterDatePos = .GetOrdinal("LastAltered")
               AlterUserPos = .GetOrdinal("LastUser")
            End If

            While .Read
               Copy_TestCancel()
               strItemName = .GetString(ItemNamePos)
               ' The first filter tests six-character prefixes, so names such as "DBVersion" or
               ' "NodeId2" are dropped before the finer checks below.
               Select Case MELRADEXBase.Left(strItemName, 6)
                  Case "DBVers", "AppLow", "FileId", "NodeId"
                  Case Else
                     ' These prefix tests are case-sensitive, so "QID1" is skipped but "qid1"
                     ' would go on to the next checks.
                     If MELRADEXBase.Left(strItemName, 3) = "QID" OrElse MELRADEXBase.Left(strItemName, 3) = "Exp" OrElse MELRADEXBase.Left(strItemName, 2) = "LP" Then
                        ' Do nothing for queue entries here.  They just spin them on startup
                     ElseIf MELRADEXBase.Left(strItemName, 6) = "Ribbon" OrElse MELRADEXBase.Left(strItemName, 6) = "SQLExp" OrElse
                            MELRADEXBase.Left(strItemName, 7) = "SQLTree" OrElse MELRADEXBase.Left(strItemName, 7) = "TreeKey" Then
                        ' Do nothing!  Don't port these junk values
                     ElseIf MELRADEXBase.Left(strItemName, 4).ToUpperInvariant = "TEST" OrElse MELRADEXBase.Left(strItemName, 4).ToUpperInvariant = "NEED" OrElse
                            MELRADEXBase.Left(strItemName, 4).ToUpperInvariant = "NODE" OrElse MELRADEXBase.Left(strItemName, 4) = "Jrnl" OrElse
                            MELRADEXBase.Left(strItemName, 3) = "USN" Then
                        ' Testing stuff
                     Else
                        ' Names that pass every prefix filter are matched exactly; the empty cases
                        ' drop those items, and only the Case Else branch creates a migrated
                        ' control row.
                        Select Case strItemName
                           Case "DBVersion", "AppLowVersion"
                           Case "PriorityId", "Token", "DesktopFolderId"
                              ' Do nothing!  Don't port these junk values
                           Case "LicRTSerial", "LicSerial" ' Several versions.
                           Case "Background" ' Some tests here
                           Case "CopyPriority" ' Some MSR values.
                           Case "DisableFileCache" ' One version had this in control.
                           Case "LastMSR" ' Old crap
                           Case "FileCopy" ' From some very shady version on a test server
                           Case "DatabaseGUID", "DatabaseGuid", "ProductName"
                           Case "LicFileDate" ' Really just needed in version 2.
                           Case "AlertDefnId", "AlertId", "ArchiveRuleId"
                              ' Do nothing.  Rules and Alerts were added directly through maint screens previously.  Current message has changed from ID to Name before table version 54.
                           Case "FileSyncTrace"
                              ' Just ignore it!  Some horrifically wrong value.
                           Case "HoldJobs"
                           Case "ServerId", "LockFolder"
                           Case "QueueIdxFix"
                           Case "AlertThreshold"
                              ' The source threshold is not migrated as a row; it is cast to
                              ' EventSeverity and kept in m_V7DefaultAlertThreshold for use
                              ' elsewhere.
                              m_V7DefaultAlertThreshold = CType(.GetInt32(IntegerValuePos), MELRADEXBase.EventSeverity)
                           Case "AlertName"
                              .GetString(StringValuePos)
                           Case "AlertOnMissed"
                           Case "FolderId"
                              ' FolderId goes straight to the destination through ControlValueSet
                              ' instead of into m_MigratedControlRows.
                              cSyncDBAccess.ControlValueSet(strItemName, .GetInt32(IntegerValuePos), Integer.MinValue)
                           Case Else
                              Dim ctItem As New MELRADEX_Control
                              ctItem.ItemName = strItemName
                              Dim ItemDesc As String = ""
                              ' A null description becomes an empty string before it is passed on
                              ' with a label naming the item.
                              If Not .IsDBNull(ItemDescriptionPos) Then
                                 ItemDesc = .GetString(ItemDescriptionPos)
                              End If
                              ctItem.ItemDescription = MaxTextValue(ItemDesc, $"MELRADEX_Control description for: {strItemName}", False)
                              Dim IntValue1 As Integer = .GetInt32(IntegerValuePos)
                              Dim IntValue2 As Integer = 0
                              If m_SourceDBVersion >= 80 Then
                                 IntValue2 = .GetInt32(Integer2ValuePos)
                              End If
                              ' Only schema 80 and above can carry a second integer, and only a
                              ' non-zero one is combined with the first by
                              ' MELRADEX_IntegersToLong; otherwise the first integer alone becomes
                              ' BigIntValue.
                              If m_SourceDBVersion >= 80 AndAlso IntValue2 <> 0 Then
                                 ctItem.BigIntValue = MELRADEXBase.MELRADEX_IntegersToLong(IntValue2, IntValue1)
                              Else
                                 ctItem.BigIntValue = IntValue1
                              End If
                              ' Null currency, date and float values become Decimal.Zero,
                              ' DBDateZero and 0, so each migrated row has a value in every field.
                              If .IsDBNull(CurrencyValuePos) Then
                                 ctItem.CurrencyValue = Decimal.Zero
                              Else
                                 ctItem.CurrencyValue = .GetDecimal(CurrencyValuePos)
                              End If
                              If .IsDBNull(DateValuePos) Then
                                 ctItem.DateValue = MELRADEXBase.DBDateZero
                              Else
                                 ctItem.DateValue = SPI_UseDBDateZero(.GetValue(DateValuePos), False)
                              End If
                              If .IsDBNull(FloatValuePos) Then
                                 ctItem.FloatValue = 0
                              Else
                                 ctItem.FloatValue = .GetDouble(FloatValuePos)
                              End If
                              Dim StrValue As String = ""
                              If Not .IsDBNull(StringValuePos) Then
                                 StrValue = .GetString(StringValuePos)
                              End If
                              ctItem.StringValue = MaxTextValue(StrValue, $"MELRADEX_Control string value for: {strItemName}", False)
                              Dim AlterUser = ""
                              If Not .IsDBNull(AlterUserPos) Then
                                 AlterUser = .GetString(AlterUserPos)
                              End If
                              ctItem.AlterUser = AlterUser
                              ' AlterDate is read without a null check, so a null date in a kept
                              ' row makes the reader throw.
                              ctItem.AlterDate = .GetDateTime(AlterDatePos)
                              If cSPI.cMELRADEXLog.LogIsActive Then
                                 cSPI.cMELRADEXLog.InsertMsg(ctItem.ToString())
                              End If
                              m_MigratedControlRows.Add(ctItem)
                        End Select
                     End If
               End Select
            End While
         End With
         ' Setting the reader to Nothing keeps the Finally block from closing it twice.
         rdrControl.Close()
         rdrControl = Nothing
         SetStatusMessage($"Converted {m_RecCount:n0} Control records.")
      Catch ex As Exception
         SPI_AssertErrAttach(ex, "", "")
         Throw
      Finally
         If rdrControl IsNot Nothing Then
            rdrControl.Close()
            rdrControl = Nothing
         End If
         cSPI.MELRADEXExit(nEnter)
      End Try
   End Sub

   ''' <summary>
   ''' Called once per source row to check for cancellation and to advance m_RecCount, which also
   ''' drives the busy progress text.
   ''' </summary>
   Private Sub Copy_TestCancel(Optional ProgressIncrement As Integer = 100)
      If CancelRequested = True Then
         ' Cancelling needs confirmation. If the user confirms, error 1001 is reported through
         ' MELRADEX_ErrAttach.
         If g_WPFThemes.DisplayConfirm("Do you want to cancel the processing of your database? ", Nothing, Nothing, WindowStartupLocation.CenterOwner) Then
            cSPI.MELRADEX_ErrAttach(1001, "Job canceled by user.", True)
         Else
            ' If the user declines, the flag is cleared so the prompt is not shown again for the
            ' next row.
            CancelRequested = False
         End If
      End If
      ' The counter advances whether or not a cancel was requested, so it reflects every row
      ' checked.
      m_RecCount += 1
      ' don't update the progress message for every record.
      If m_RecCount Mod ProgressIncrement = 0 Then
         BusyProgressMessage = String.Format("{0:n0} records processed", m_RecCount)
      End If
   End Sub

End Class
