' Seeds default archive rules and a desktop folder into an empty database, exposes where the
' database info file lives, relabels DateTime values in ADO.NET data, and removes a relation's
' history rows in batches. Each database method opens its own short-lived context from
' CreateDBContext at read-committed isolation and brackets its work with cSPI.MELRADEXEnter and
' MELRADEXExit. Deleting a job happens in two steps. QueueDeleteJobRequest flags the affected root
' paths with DeleteRoot and the job with DeleteInProgress, then StartBackgroundDeletes makes sure
' the worker thread exists. DeleteHistory clears DeleteRoot only after the rows are gone, and it
' reports failure or program termination through its returned exception instead of throwing.
Option Explicit On
Option Strict On

Imports WelreRix.EntityHelper
Imports LandaRia
Imports ElvaVo
Imports ElvaVo.SureSyncEnums
Imports System.Threading

Partial Public Class SyncSQLDB

    ''' <summary>
    ''' Seeds five archive rules, each with one to three ArchiveRuleInterval children, but only when
    ''' the ArchiveRules table holds no row at all, so running it on every start is harmless once
    ''' any rule exists. Retention and interval lengths are multiples of DBDateTicksPerDay or
    ''' DBDateTicksPerYear: 90 days is DBDateTicksPerDay * 90, and three years is DBDateTicksPerDay
    ''' * 365 * 3, using 365-day years. Errors are passed to DebugNotify and are not rethrown.
    ''' </summary>
    Private Sub CreateDefaultArchiveRules()
        'This just creates the standard set of ArchiveRuleIntervals.
        '   We don't put in any values into the Archive table unless the user
        '   Specifies when creating a relation

        Dim ModuleName = Me.ModuleName & ".CreateDefaultArchiveRules"
        ' Stays zero if MELRADEXEnter throws, and the Finally block still passes that value to
        ' MELRADEXExit.
        Dim SPIProcessId As Integer

        Try
            SPIProcessId = cSPI.MELRADEXEnter(ModuleName)

            Using DBContext = CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                ' FirstOrDefault returns Nothing only for an empty table, so the whole seeding
                ' block is skipped as soon as any rule exists, including one a user created.
                If ExecuteLinqQuery(Of Boolean)(Function() IsNothing(( _
                     From r In DBContext.ArchiveRules
                     ).FirstOrDefault), "HasRules") Then
                    'We don't have any rules, so create some default ones.

                    Dim ArchRule As ArchiveRule = New ArchiveRule
                    ArchRule.AlterDate = System.DateTime.UtcNow
                    ArchRule.AlterUser = "System"
                    ArchRule.ArchiveRetention = DBDateTicksPerDay * 90
                    ArchRule.ArchiveRuleId = Guid.NewGuid
                    ArchRule.ArchiveRuleName = "Normal Documents"
                    ArchRule.Flags = 0
                    ArchRule.RecentVersions = 3
                    ' The rule is added to the context before its intervals. The ArchRule variable
                    ' is reused for each later rule, which does not lose this one because the
                    ' context already holds it.
                    DBContext.ArchiveRules.Add(ArchRule)

                    ' Each interval copies AlterDate, AlterUser and ArchiveRuleId from its parent,
                    ' so the children point at the rule just added and carry the same timestamp.
                    Dim ArchIntv_1 = New ArchiveRuleInterval
                    ArchIntv_1.AlterDate = ArchRule.AlterDate
                    ArchIntv_1.AlterUser = ArchRule.AlterUser
                    ArchIntv_1.ArchiveRuleId = ArchRule.ArchiveRuleId
                    ArchIntv_1.ArchiveRuleIntervalId = Guid.NewGuid
                    ArchIntv_1.Flags = IntervalFlags.MostRecent
                    ' IntervalEnd grows across this rule's intervals: one day here, then 7 days,
                    ' then three years.
                    ArchIntv_1.IntervalEnd = DBDateTicksPerDay
                    ArchIntv_1.MaxVersions = 3
                    DBContext.ArchiveRuleIntervals.Add(ArchIntv_1)

                    Dim ArchIntv_2 = New ArchiveRuleInterval
                    ArchIntv_2.AlterDate = ArchRule.AlterDate
                    ArchIntv_2.AlterUser = ArchRule.AlterUser
                    ArchIntv_2.ArchiveRuleId = ArchRule.ArchiveRuleId
                    ArchIntv_2.ArchiveRuleIntervalId = Guid.NewGuid
                    ArchIntv_2.Flags = IntervalFlags.Recent
                    ArchIntv_2.IntervalEnd = DBDateTicksPerDay * 7
                    ArchIntv_2.MaxVersions = 5
                    DBContext.ArchiveRuleIntervals.Add(ArchIntv_2)

                    Dim ArchIntv_3 = New ArchiveRuleInterval
                    ArchIntv_3.AlterDate = ArchRule.AlterDate
                    ArchIntv_3.AlterUser = ArchRule.AlterUser
                    ArchIntv_3.ArchiveRuleId = ArchRule.ArchiveRuleId
                    ArchIntv_3.ArchiveRuleIntervalId = Guid.NewGuid
                    ArchIntv_3.Flags = IntervalFlags.Old
                    ArchIntv_3.IntervalEnd = DBDateTicksPerDay * 365 * 3
                    ArchIntv_3.MaxVersions = 5
                    DBContext.ArchiveRuleIntervals.Add(ArchIntv_3)

                    ' The second rule keeps two recent versions, and its Older interval runs to 90
                    ' days before the three-year Old interval, which keeps at most 3 versions.
                    ArchRule = New ArchiveRule
                    ArchRule.AlterDate = System.DateTime.UtcNow
                    ArchRule.AlterUser = "System"
                    ArchRule.ArchiveRetention = DBDateTicksPerDay * 90
                    ArchRule.ArchiveRuleId = Guid.NewGuid
                    ArchRule.ArchiveRuleName = "3-Year Documents"
                    ArchRule.Flags = 0
                    ArchRule.RecentVersions = 2
                    DBContext.ArchiveRules.Add(ArchRule)

                    ArchIntv_1 = New ArchiveRuleInterval
                    ArchIntv_1.AlterDate = ArchRule.AlterDate
                    ArchIntv_1.AlterUser = ArchRule.AlterUser
                    ArchIntv_1.ArchiveRuleId = ArchRule.ArchiveRuleId
                    ArchIntv_1.ArchiveRuleIntervalId = Guid.NewGuid
                    ArchIntv_1.Flags = IntervalFlags.MostRecent
                    ArchIntv_1.IntervalEnd = DBDateTicksPerDay
                    ArchIntv_1.MaxVersions = 3
                    DBContext.ArchiveRuleIntervals.Add(ArchIntv_1)

                    ArchIntv_2 = New ArchiveRuleInterval
                    ArchIntv_2.AlterDate = ArchRule.AlterDate
                    ArchIntv_2.AlterUser = ArchRule.AlterUser
                    ArchIntv_2.ArchiveRuleId = ArchRule.ArchiveRuleId
                    ArchIntv_2.ArchiveRuleIntervalId = Guid.NewGuid
                    ArchIntv_2.Flags = IntervalFlags.Older
                    ArchIntv_2.IntervalEnd = DBDateTicksPerDay * 90
                    ArchIntv_2.MaxVersions = 6
                    DBContext.ArchiveRuleIntervals.Add(ArchIntv_2)

                    ArchIntv_3 = New ArchiveRuleInterval
                    ArchIntv_3.AlterDate = ArchRule.AlterDate
                    ArchIntv_3.AlterUser = ArchRule.AlterUser
                    ArchIntv_3.ArchiveRuleId = ArchRule.ArchiveRuleId
                    ArchIntv_3.ArchiveRuleIntervalId = Guid.NewGuid
                    ArchIntv_3.Flags = IntervalFlags.Old
                    ArchIntv_3.IntervalEnd = DBDateTicksPerDay * 365 * 3
                    ArchIntv_3.MaxVersions = 3
                    DBContext.ArchiveRuleIntervals.Add(ArchIntv_3)

                    ' The seven-year rule starts with a Recent interval of 14 days and ends with
                    ' an Old interval of DBDateTicksPerDay * 365 * 7 that keeps up to 4 versions.
                    ArchRule = New ArchiveRule
                    ArchRule.AlterDate = System.DateTime.UtcNow
                    ArchRule.AlterUser = "System"
                    ArchRule.ArchiveRetention = DBDateTicksPerDay * 90
                    ArchRule.ArchiveRuleId = Guid.NewGuid
                    ArchRule.ArchiveRuleName = "7-Year Documents"
                    ArchRule.Flags = 0
                    ArchRule.RecentVersions = 3
                    DBContext.ArchiveRules.Add(ArchRule)

                    ArchIntv_1 = New ArchiveRuleInterval
                    ArchIntv_1.AlterDate = ArchRule.AlterDate
                    ArchIntv_1.AlterUser = ArchRule.AlterUser
                    ArchIntv_1.ArchiveRuleId = ArchRule.ArchiveRuleId
                    ArchIntv_1.ArchiveRuleIntervalId = Guid.NewGuid
                    ArchIntv_1.Flags = IntervalFlags.Recent
                    ArchIntv_1.IntervalEnd = DBDateTicksPerDay * 14
                    ArchIntv_1.MaxVersions = 5
                    DBContext.ArchiveRuleIntervals.Add(ArchIntv_1)

                    ArchIntv_2 = New ArchiveRuleInterval
                    ArchIntv_2.AlterDate = ArchRule.AlterDate
                    ArchIntv_2.AlterUser = ArchRule.AlterUser
                    ArchIntv_2.ArchiveRuleId = ArchRule.ArchiveRuleId
                    ArchIntv_2.ArchiveRuleIntervalId = Guid.NewGuid
                    ArchIntv_2.Flags = IntervalFlags.Older
                    ArchIntv_2.IntervalEnd = DBDateTicksPerDay * 90
                    ArchIntv_2.MaxVersions = 5
                    DBContext.ArchiveRuleIntervals.Add(ArchIntv_2)

                    ArchIntv_3 = New ArchiveRuleInterval
                    ArchIntv_3.AlterDate = ArchRule.AlterDate
                    ArchIntv_3.AlterUser = ArchRule.AlterUser
                    ArchIntv_3.ArchiveRuleId = ArchRule.ArchiveRuleId
                    ArchIntv_3.ArchiveRuleIntervalId = Guid.NewGuid
                    ArchIntv_3.Flags = IntervalFlags.Old
                    ArchIntv_3.IntervalEnd = DBDateTicksPerDay * 365 * 7
                    ArchIntv_3.MaxVersions = 4
                    DBContext.ArchiveRuleIntervals.Add(ArchIntv_3)

                    ' Temporary Files keeps archived data for a single day (ArchiveRetention =
                    ' DBDateTicksPerDay) and has only a MostRecent interval.
                    ArchRule = New ArchiveRule
                    ArchRule.AlterDate = System.DateTime.UtcNow
                    ArchRule.AlterUser = "System"
                    ArchRule.ArchiveRetention = DBDateTicksPerDay
                    ArchRule.ArchiveRuleId = Guid.NewGuid
                    ArchRule.ArchiveRuleName = "Temporary Files"
                    ArchRule.Flags = 0
                    ArchRule.RecentVersions = 1
                    DBContext.ArchiveRules.Add(ArchRule)

                    ArchIntv_1 = New ArchiveRuleInterval
                    ArchIntv_1.AlterDate = ArchRule.AlterDate
                    ArchIntv_1.AlterUser = ArchRule.AlterUser
                    ArchIntv_1.ArchiveRuleId = ArchRule.ArchiveRuleId
                    ArchIntv_1.ArchiveRuleIntervalId = Guid.NewGuid
                    ArchIntv_1.Flags = IntervalFlags.MostRecent
                    ArchIntv_1.IntervalEnd = DBDateTicksPerDay
                    ArchIntv_1.MaxVersions = 3
                    DBContext.ArchiveRuleIntervals.Add(ArchIntv_1)

                    ' All Copies Forever stands for "forever" as 50 years of DBDateTicksPerYear.
                    ' Its single Old interval allows Integer.MaxValue versions, so in practice no
                    ' version count limit applies.
                    ArchRule = New ArchiveRule
                    ArchRule.AlterDate = System.DateTime.UtcNow
                    ArchRule.AlterUser = "System"
                    ArchRule.ArchiveRetention = DBDateTicksPerYear * 50
                    ArchRule.ArchiveRuleId = Guid.NewGuid
                    ArchRule.ArchiveRuleName = "All Copies Forever"
                    ArchRule.Flags = 0
                    ArchRule.RecentVersions = 1
                    DBContext.ArchiveRules.Add(ArchRule)

                    ArchIntv_1 = New ArchiveRuleInterval
                    ArchIntv_1.AlterDate = ArchRule.AlterDate
                    ArchIntv_1.AlterUser = ArchRule.AlterUser
                    ArchIntv_1.ArchiveRuleId = ArchRule.ArchiveRuleId
                    ArchIntv_1.ArchiveRuleIntervalId = Guid.NewGuid
                    ArchIntv_1.Flags = IntervalFlags.Old
                    ArchIntv_1.IntervalEnd = DBDateTicksPerYear * 50
                    ArchIntv_1.MaxVersions = Integer.MaxValue
                    DBContext.ArchiveRuleIntervals.Add(ArchIntv_1)

                    'Now, save all the changes back to the database
                    SaveChanges(DBContext)
                End If
            End Using

        Catch ex As Exception
            ' Failures are reported here and swallowed, so the caller cannot tell whether seeding
            ' happened.
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            cSPI.MELRADEXExit(SPIProcessId)
        End Try

    End Sub

    ''' <summary>
    ''' Creates the first desktop folder, named after the local computer followed by " Jobs", only
    ''' when DesktopFolders is empty, and then records 0 as the FolderId control value. The folder
    ''' is saved before the control value is written, and both steps are skipped when any folder
    ''' already exists. Exceptions are rethrown to the caller.
    ''' </summary>
    Private Sub CreateDesktopFoldersTable()
        Dim ModuleName = Me.ModuleName & ".CreateDesktopFoldersTable"
        Dim SPIProcessId As Integer
        Try
            SPIProcessId = cSPI.MELRADEXEnter(ModuleName)

            Using DBContext = CreateDBContext(IsolationLevel.ReadCommitted, 0, False)

                ' A table that already holds a folder skips both the insert and the FolderId control value below.
                If Not ExecuteLinqQuery(Of Boolean)(Function() IsNothing(( _
                         From dt In DBContext.DesktopFolders
                         ).FirstOrDefault), "HasFolders") Then Exit Try

                ' The new folder takes id 0, the same value written to the FolderId control value
                ' after the save. NextSecurityId starts at 1.
                Dim DesktopFolder As New DesktopFolder
                DesktopFolder.DesktopFolderId = 0
                DesktopFolder.FolderName = SPIStdBaseWLib.MachineName.LocalMachine.ComputerName & " Jobs"
                DesktopFolder.FolderDescription = "Folder for holding Jobs, Schedules, and Real-Time Monitors"
                DesktopFolder.NextSecurityId = 1
                DesktopFolder.AlterDate = DateTime.UtcNow
                DesktopFolder.AlterUser = "System"
                DesktopFolder.Flags = DesktopFolderStatus.Normal
                DBContext.DesktopFolders.Add(DesktopFolder)
                SaveChanges(DBContext)
            End Using

            ' Runs only on the insert path. When a folder already exists, the Exit Try above
            ' leaves the block, disposing the context, before this line is reached.
            ControlValueSet("FolderId", 0)

        Catch ex As Exception
            Throw
        End Try

        ' Reached both after a normal insert and after the Exit Try taken when folders already
        ' exist.
        cSPI.MELRADEXExit(SPIProcessId)
    End Sub


    ''' <summary>
    ''' While the stored value is empty or Nothing, the getter falls back to the product version's
    ''' shared data folder; Len of Nothing is 0, so both cases count as empty. The fallback is
    ''' cached in _DBInfoFolder on first read.
    ''' </summary>
    Public Property DBInfoFolder As String
        Get
            If Len(_DBInfoFolder) = 0 Then _DBInfoFolder = cSPI.SharedDataFolderForProductVersion
            Return _DBInfoFolder
        End Get
        Set(value As String)
            ' Values passed in go through MELRADEX_BackslashAtEnd with "\" before they are stored,
            ' and the getter returns that stored form.
            _DBInfoFolder = cSPI.MELRADEX_BackslashAtEnd(value, "\")
        End Set
    End Property

    Public ReadOnly Property DBInfoFileNameStandard As String
        Get
            Return _DBInfoFileNameStandard
        End Get
    End Property


    Public ReadOnly Property DBInfoFileNameScheduler As String
        Get
            Return _DBInfoFileNameScheduler
        End Get
    End Property


    ''' <summary>
    ''' Uses the scheduler file name when the running program id is Scheduler or SchedulerPRO, and
    ''' the standard file name for every other program id.
    ''' </summary>
    Public ReadOnly Property DBInfoFileName As String
        Get

            If cSPI.MELRADEXProgramId = MELRADEXBase.MELRADEXProgramIds.Scheduler OrElse _
                   cSPI.MELRADEXProgramId = MELRADEXBase.MELRADEXProgramIds.SchedulerPRO Then

                Return DBInfoFileNameScheduler
            Else
                Return DBInfoFileNameStandard
            End If

        End Get
    End Property

    ''' <summary>
    ''' This routine will ensure that ALL datetimes in a table are adjusted to Utc times.
    ''' </summary>
    ''' <param name="DataSet"></param>
    Public Shared Sub ForceAllUTCTimes(ByVal DataSet As DataSet)
        ' Hands each table to the DataTable overload, so each table writes its own count to the
        ' log.
        For Each Table As DataTable In DataSet.Tables
            ForceAllUTCTimes(Table)
        Next
    End Sub
    ''' <summary>
    ''' This routine will ensure that ALL datetimes in a table are adjusted to Utc times.
    ''' </summary>
    ''' <param name="Table"></param>
    Public Shared Sub ForceAllUTCTimes(ByVal Table As DataTable)

        ' Counts every non-null DateTime cell it rewrites, whether or not anything changed, so the
        ' logged figure equals the number of such cells in non-deleted rows.
        Dim ChangesMade As Integer
        For Each DataRow As DataRow In Table.Rows
            With DataRow
                ' Deleted rows are skipped because reading the current values of a deleted DataRow
                ' throws.
                If DataRow.RowState <> DataRowState.Deleted Then
                    ' The state is saved before any writes so the row can be returned to Unchanged
                    ' afterwards.
                    Dim RowState As DataRowState = DataRow.RowState

                    For Each DataColumn As DataColumn In Table.Columns
                        With DataColumn

                            ' DBNull cells are left alone, and only columns whose DataType is
                            ' exactly DateTime are touched.
                            If Not IsDBNull(DataRow(.Ordinal)) Then
                                If DataColumn.DataType Is GetType(DateTime) Then
                                    ' SpecifyKind keeps the ticks and only changes the Kind to
                                    ' Unspecified. A value of 10:00 stays 10:00, and no offset is
                                    ' added or removed.
                                    DataRow(DataColumn) = DateTime.SpecifyKind(CDate(DataRow(DataColumn)), DateTimeKind.Unspecified)
                                    ChangesMade = ChangesMade + 1
                                End If
                            End If
                        End With
                    Next
                    ' Writing a cell turns an Unchanged row into Modified. AcceptChanges restores
                    ' Unchanged so the relabelling does not look like a pending edit. Rows that
                    ' were already Added or Modified keep their state and their own pending
                    ' changes.
                    If DataRow.RowState = DataRowState.Modified AndAlso RowState = DataRowState.Unchanged Then DataRow.AcceptChanges()
                End If
            End With
        Next

        ' Logs only after the shared SPI components are initialized, so this Shared method can run
        ' before that setup.
        If IsSPICommonInitialized Then
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("AdjustTimeValues altered {0} values for table={1}", ChangesMade, Table.TableName), True, True)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Removes a relation's FileHistories and FileActions rows in bounded batches so other sessions
    ''' are not locked out for long. It works on the whole relation when RootPathId is Guid.Empty,
    ''' and on that one root otherwise. The order is: flag roots with DeleteRoot, delete histories,
    ''' delete folder contents folder by folder, delete top-level actions, then clear DeleteRoot.
    ''' Each loop checks MELRADEX_TerminateProgram and stops when it is set.
    ''' </summary>
    Private Function DeleteHistory(ByVal RelationId As Integer, ByVal RootPathId As Guid, ByVal PreserveFolders As Boolean) As MELRADEXException

        Dim ModuleName = Me.ModuleName & ".DeleteHistory"
        Dim SPIProcessId As Integer
        Dim DeleteCount As Integer = 0
        ' Stays Nothing on success. Callers must check the return value, because errors are
        ' wrapped and returned, not thrown.
        Dim Exception As MELRADEXException = Nothing

        Try
            SPIProcessId = cSPI.MELRADEXEnter(ModuleName)

            'Mark all of our roots that are being deleted with the StatusFlag.DeleteRoot state
            'This will keep us from putting a place this relation into a sync queue
            Dim RelationName As String = String.Empty

            Using DBContext = CreateDBContext(IsolationLevel.ReadCommitted, 0, False)

                RelationName = ExecuteLinqQuery(Of String)(Function() _
                                    Nothing, "RelationName")

                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("RelationId={0:n0}, RootPathId={1}, PreserveFolders={2}", RelationId, RootPathId, PreserveFolders) & System.Environment.NewLine & _
                                           String.Format("    Job={0}", RelationName), True, True)
                End If

                Dim RootPathsToProcess As List(Of RootPath) = ExecuteLinqQuery(Of List(Of RootPath))(Function() _
                                    Nothing, "RootsToProcess")


                ' DeleteRoot is set before any rows are removed, and it is saved at once so the
                ' flag stays in place if the process stops partway through the delete.
                For Each Path In RootPathsToProcess

                    Path.Flags = Path.Flags Or RootPathFlags.DeleteRoot

                Next
                SaveChanges(DBContext)
            End Using

            ' DBDateZero lies in the past, so the first pass of the loop runs at once.
            Dim AfterTime As DateTime = MELRADEXBase.DBDateZero

            '' First, delete everything out of the FileHistories
            While cSPI.MELRADEX_TerminateProgram = False

                ' Counting and deleting run at most once every five seconds, because AfterTime is
                ' moved forward before the work starts.
                If System.DateTime.UtcNow >= AfterTime Then
                    AfterTime = System.DateTime.UtcNow.AddSeconds(5)

                    Using DBContext = CreateDBContext(IsolationLevel.ReadCommitted, 0, False)


                        Dim HistItemsToDelete As Long = ExecuteLinqQuery(Of Long)(Function() _
                             Nothing, "HistItemsToDelete")

                        Dim FileActionsToDelete As Long = ExecuteLinqQuery(Of Long)(Function() _
                            Nothing, "FileActionsToDelete")

                        ' PendingDeleteCount is a member rather than a local, set to the sum of
                        ' both remaining counts. For example, 1200 histories plus 300 actions
                        ' gives 1500.
                        PendingDeleteCount = HistItemsToDelete + FileActionsToDelete

                        If cSPI.cMELRADEXLog.LogIsActive Then
                            cSPI.cMELRADEXLog.InsertMsg(String.Format("FileActionsToDelete={0:n0}, HistItemsToDelete={1:n0}, PendingDeleteCount={2:n0}", _
                                                                 FileActionsToDelete, HistItemsToDelete, PendingDeleteCount), True, True)
                        End If

                        ' The history stage ends once no history rows remain for this relation or
                        ' root.
                        If HistItemsToDelete = 0 Then Exit While

                        'SQL Azure, etc. are limited to 5000 row pages, and if you just going to delete then use where IN and a subquery.
                        'This query should run quickly as it makes use of the index on RelationId and RemoteFileId

                        Dim CountDeleted As Integer = _
                        ExecuteSqlCommand(DBContext, "Delete h2 from FileHistories as h2 " &
                                                            "inner join (select top 500 h.* from FileHistories as h " &
                                                            "inner join FileActions as fa on fa.RelationId = h.RelationId and fa.FileId = h.FileId " &
                                                            "Where h.RelationId=@P0 and " &
                                                                "(fa.RelationId=@P1 Or h.RootPathId=@P2) ) as q " &
                                                            "on q.RelationId=h2.RelationId and q.FileId = h2.FileId and q.RootPathId = h2.RootPathId ",
                                               RelationId,
                                               If(RootPathId = System.Guid.Empty, RelationId, -1),
                                               RootPathId)

                        ' The batch above removes at most 500 history rows per statement, picked
                        ' by an inner select and matched on RelationId, FileId and RootPathId. The
                        ' second parameter is RelationId when the whole relation is being deleted,
                        ' so every history with a matching action qualifies. For a single root it
                        ' is -1, which leaves the RootPathId test to choose the rows. A batch that
                        ' removes nothing also ends the loop.
                        If CountDeleted = 0 Then Exit While
                        DeleteCount = DeleteCount + CountDeleted
                        ' A short pause between batches gives other sessions a turn at the table.
                        Thread.Sleep(20)
                    End Using

                End If

            End While

            '-----------------------------------------------------------------------------------------------------------------------------
            '' Next, delete everything out of the FileActions using the FileHistories parentfileid field
            ''        This will be a bit more complex. In order to minimize any other users being locked out, we are going to method  
            ''        at a time.
            AfterTime = MELRADEXBase.DBDateZero
            ' Each outer pass fetches the folders whose contents are to be removed, deletes their
            ' children in batches of 1000, then deletes each folder row itself. With
            ' PreserveFolders the outer loop runs once; otherwise it repeats until the folder
            ' query returns an empty list.
            While cSPI.MELRADEX_TerminateProgram = False

                Dim FolderIds As List(Of Long)
                Using DBContext = CreateDBContext(IsolationLevel.ReadCommitted, 0, False)

                    If PreserveFolders Then

                        FolderIds = ExecuteLinqQuery(Of List(Of Long))(Function() _
                            Nothing, "ParentFoldersForDeletes")

                    Else

                        FolderIds = ExecuteLinqQuery(Of List(Of Long))(Function() _
                                Nothing, "ParentFoldersForDeletes")

                    End If
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg(String.Format("ParentFoldersForDeletes.Count={0:n0}, PreserveFolders={1}", _
                                                             FolderIds.Count, PreserveFolders), True, True)
                    End If
                    ' Leaving the While from inside the Using block still disposes the context.
                    If FolderIds.Count = 0 Then Exit While
                End Using

                Dim Count As Integer = 0
                For Each FolderId In FolderIds
                    Count += 1
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg(String.Format("Processing FolderId={0:n0}, {1:n0} of {2:n0} folders.", FolderId, Count, FolderIds.Count) & _
                                               String.Format("    RelationId={0:n0}, RootPathId={1}, PreserveFolders={2}", RelationId, RootPathId, PreserveFolders) & _
                                               System.Environment.NewLine & _
                                               String.Format("    Job={0}", RelationName), True, True)
                    End If

                    ' Uses the same five-second throttle as the history stage. When the recount
                    ' finds nothing pending, the whole folder stage ends even if folders remain in
                    ' the list.
                    If System.DateTime.UtcNow >= AfterTime Then
                        AfterTime = System.DateTime.UtcNow.AddSeconds(5)

                        'We're going to see if we have anything left to delete, by calling the function again
                        Using DBContext2 = CreateDBContext(IsolationLevel.ReadCommitted, 0, False)

                            Dim HistItemsToDelete As Long = ExecuteLinqQuery(Of Long)(Function() _
                             Nothing, "HistItemsToDelete")

                            Dim FileActionsToDelete As Long = ExecuteLinqQuery(Of Long)(Function() _
                                Nothing, "FileActionsToDelete")

                            PendingDeleteCount = HistItemsToDelete + FileActionsToDelete

                            If cSPI.cMELRADEXLog.LogIsActive Then
                                cSPI.cMELRADEXLog.InsertMsg(String.Format("FileActionsToDelete={0:n0}, HistItemsToDelete={1:n0}, PendingDeleteCount={2:n0}", _
                                                                     FileActionsToDelete, HistItemsToDelete, PendingDeleteCount), True, True)
                            End If
                            If PendingDeleteCount = 0 Then Exit While
                        End Using
                    End If

                    ' Repeats 1000-row batches for this folder until a batch comes back short,
                    ' which means its children are used up.
                    Do While cSPI.MELRADEX_TerminateProgram = False


                        Using DBContext2 = CreateDBContext(IsolationLevel.ReadCommitted, 0, False)

                            ' The third parameter is -1 when PreserveFolders is set, so only rows
                            ' with IsFolder=0 match and child folders are kept. Otherwise it
                            ' equals RelationId, and every child row matches.
                            Dim kount As Integer = _
                                ExecuteSqlCommand(DBContext2, "Delete fa from FileActions as fa " &
                                                        "inner join (select top 1000 fs.RelationId, fs.FileId " &
                                                        " from FileActions as fs Where fs.RelationId=@P0 And fs.ParentFileId=@P1 And " &
                                                           "(fs.RelationId=@P2 Or fs.IsFolder=0) ) as fh " &
                                                        "on fh.RelationId=fa.RelationId and fh.FileId=fa.FileId " &
                                                        "Where fa.RelationId=@P0 and fa.ParentFileId=@P1 ",
                                                       RelationId, FolderId, If(PreserveFolders, -1, RelationId))

                            DeleteCount += kount
                            ' Example: a folder with 2,300 children is cleared in batches of 1000,
                            ' 1000 and 300, and the short last batch ends the loop.
                            If kount < 1000 Then Exit Do
                            Thread.Sleep(20)
                        End Using

                    Loop


                    ''There are multiple ways to structure this section of code, this one deletes the folder AFTER
                    ''    any files within it. 
                    If cSPI.MELRADEX_TerminateProgram = True Then GoTo ProgramTerminating

                    ' The folder row is removed only after its children's batches finish, so its
                    ' contents are deleted before the folder itself.
                    Using DBContext = CreateDBContext(IsolationLevel.ReadCommitted, 0, False)

                        DeleteCount += _
                            ExecuteSqlCommand(DBContext, "Delete fa from FileActions as fa " &
                                                        "Where fa.RelationId=@P0 and fa.FileId=@P1 ",
                                               RelationId, FolderId)
                    End Using

                Next

                ' A GoTo out of the Try block still runs the Finally block, which sets the
                ' termination exception that ProgramTerminating then returns.
                If cSPI.MELRADEX_TerminateProgram = True Then GoTo ProgramTerminating
                If PreserveFolders = True Then Exit While

            End While

            '' Now, delete all FileActions where RelationId matches but ParentFileId is null
            If cSPI.MELRADEX_TerminateProgram = True Then GoTo ProgramTerminating

            ' Top-level actions, those with a null ParentFileId, are cleared only when the last
            ' count found rows pending. Each batch lowers PendingDeleteCount by the number of rows
            ' it removed.
            If PendingDeleteCount > 0 Then
                While cSPI.MELRADEX_TerminateProgram = False
                    Using DBContext = CreateDBContext(IsolationLevel.ReadCommitted, 0, False)

                        ' Follows the same PreserveFolders rule as the folder batches: -1 limits
                        ' the batch to non-folder rows.
                        Dim kount As Integer = _
                            ExecuteSqlCommand(DBContext, "Delete fa from FileActions as fa " &
                                                                "inner join (select top 1000 fs.RelationId, fs.FileId " &
                                                                " from FileActions as fs Where fs.RelationId=@P0 And fs.ParentFileId is null And " &
                                                                   "(fs.RelationId=@P1 Or fs.IsFolder=0) ) as fh " &
                                                                "on fh.RelationId=fa.RelationId and fh.FileId=fa.FileId " &
                                                                "Where fa.RelationId=@P0 and fa.ParentFileId is null ",
                                                   RelationId, If(PreserveFolders, -1, RelationId))

                        DeleteCount += kount
                        PendingDeleteCount -= kount
                        If kount < 1000 Then Exit While
                        Thread.Sleep(20)
                    End Using
                End While
            End If
            ' Reset before the flag update so the pending count reads zero once the deletion work
            ' is over.
            PendingDeleteCount = 0
            'Update our Root Paths, turn off our DELETEROOT flag
            If cSPI.MELRADEX_TerminateProgram = True Then GoTo ProgramTerminating

            ' Flags & ~DeleteRoot clears only that bit and leaves every other flag as it was. It
            ' targets the one root when an id was given, and every root of the relation otherwise.
            Using DBContext = CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                If RootPathId <> System.Guid.Empty Then
                    ExecuteSqlCommand(DBContext, "Update RootPaths Set Flags = (Flags & ~ @P0) Where RootPathId = @P1 ",
                                   SureSyncEnums.RootPathFlags.DeleteRoot, RootPathId)

                Else
                    ExecuteSqlCommand(DBContext, "Update RootPaths Set Flags = (Flags & ~ @P0) Where RelationId = @P1 ",
                                   SureSyncEnums.RootPathFlags.DeleteRoot, RelationId)
                End If
            End Using

        Catch ex As Exception
            SPICommonSource.SPI_AssertErrAttach(ex, "", "")
            ' The original exception becomes the inner exception of the returned one.
            Exception = New MELRADEXException("DeleteHistory aborted. ", ex)

        Finally
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("{0:n0} records deleted.", DeleteCount), True, True)
            End If
            ' Reset on every exit path, including errors and termination.
            PendingDeleteCount = 0
            ' A termination exception is created only when no other error was recorded, so it
            ' never replaces the report of a real failure.
            If Exception Is Nothing AndAlso cSPI.MELRADEX_TerminateProgram = True Then
                Exception = New MELRADEXException(cSPI, Nothing, 0, "DeleteHistory interrupted due to program termination. ", MELRADEXBase.EventSeverity.ResponseRequired, MELRADEXBase.EventCategory.SystemError, "")
            End If

            cSPI.MELRADEXExit(SPIProcessId)
        End Try

ProgramTerminating:

        ' Nothing means the delete finished. Otherwise the exception says whether it failed or was
        ' interrupted.
        Return Exception

    End Function

    ''' <summary>
    ''' Marks the targeted root paths with DeleteRoot and the job with DeleteInProgress in one save,
    ''' then makes sure the background delete worker is running. The flags are saved before the
    ''' worker starts, so the roots stay marked even if the process ends first. Errors are logged
    ''' and rethrown.
    ''' </summary>
    Public Sub QueueDeleteJobRequest(ByVal DeleteRequest As DeleteJobRequest)
        Dim ModuleName = Me.ModuleName & ".QueueDeleteJobRequest"
        Dim SPIProcessId As Integer
        Try
            SPIProcessId = cSPI.MELRADEXEnter(ModuleName)

            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(DeleteRequest.ToString, True, True)
            End If

            Using DBContext = CreateDBContext(IsolationLevel.ReadCommitted, 0, False)

                'We mark each root with the DeleteRoot flag now, so we won't start another odo process
                'on that root path. In case something happens and we terminate, we still want this flag 
                'to remain set on our RootPaths until the delete process is completed.

                Dim RootPathsToUpdate As List(Of RootPath) = ExecuteLinqQuery(Of List(Of RootPath))(Function() _
                                  Nothing, "RootsToUpdate")

                For Each Root In RootPathsToUpdate
                    ' Only roots without the flag are changed, so roots already marked by an
                    ' earlier request keep their flags unchanged.
                    If (Root.Flags And RootPathFlags.DeleteRoot) = 0 Then
                        Root.Flags = Root.Flags Or RootPathFlags.DeleteRoot
                    End If

                Next

                Dim ImmedJob As RelationJob = ExecuteLinqQuery(Of RelationJob)(Function() _
                                 Nothing, "JobToUpdate")

                ' A missing job is allowed, and the root flags are still saved.
                If ImmedJob IsNot Nothing Then
                    ImmedJob.Flags = ImmedJob.Flags Or RelationJobFlags.DeleteInProgress

                End If
                SaveChanges(DBContext)

            End Using
            ''
            '' Make sure that our DeleteWorkerThread is now started
            ''
            StartBackgroundDeletes()

        Catch ex As Exception
            SPICommonSource.SPI_AssertErrAttach(ex, "", "")
            Throw

        Finally
            cSPI.MELRADEXExit(SPIProcessId)
        End Try

    End Sub


    ''' <summary>
    ''' Starts the delete worker thread the first time it is needed. This method only sets
    ''' m_DeleteWorkerThread and never clears it, so later calls find it set and do nothing.
    ''' </summary>
    Public Sub StartBackgroundDeletes()
        Dim ModuleName = Me.ModuleName & ".StartBackgroundDeletes"
        Dim SPIProcessId As Integer
        Try
            SPIProcessId = cSPI.MELRADEXEnter(ModuleName)

            ' The lock on m_DeleteQueue makes the check and the creation a single step, so two
            ' callers cannot both start a worker.
            SyncLock m_DeleteQueue

                If m_DeleteWorkerThread Is Nothing Then
                    m_DeleteWorkerThread = New Thread(AddressOf DeleteObjectsWorker)
                    ' A background thread does not keep the process alive when it shuts down.
                    m_DeleteWorkerThread.IsBackground = True
                    m_DeleteWorkerThread.Start()
                End If

            End SyncLock
        Catch ex As Exception
            SPICommonSource.SPI_AssertErrAttach(ex, "", "")
            Throw

        Finally
            cSPI.MELRADEXExit(SPIProcessId)
        End Try
    End Sub

#Region "Private Members for Update Modes"


#End Region

End Class
