' Runs a background worker that drains a shared queue of delete requests and then rescans the
' database for orphaned jobs and flagged roots, queuing more requests until a rescan adds none.
' Each request first deletes history and then may remove a RelationJobs or RootPaths row. The
' queue m_DeleteQueue is shared with other threads, and every access to it in this code is made
' under SyncLock on the list itself. The same part also holds two schema upgrade steps that purge
' orphaned rows and alter constraints before recording the database version. It also seeds three
' default priority definitions and has async wrappers that route saves and raw SQL through
' EntityHelper.
Imports WelreRix
Imports WelreRix.EntityHelper
Imports System.Data.Entity
Imports System.Data
Imports LandaRia.MELRADEXException
Imports LandaRia
Imports ZendaTec
Imports ValriRiaLib
Imports ElvaVo
Imports System.IO
Imports LandaRia.MELRADEXBase
Imports System.Xml.Serialization
Imports System.ComponentModel.DataAnnotations

Partial Public Class SyncSQLDB

#Region "Queues and Background Threads"

#End Region

#Region "Record Deletion Jobs"

#Region "Delete Objects"

    ''' <summary>
    ''' Alternates two phases inside an outer loop: the inner loop empties the queue, then a rescan
    ''' queues new work. The outer loop ends when termination is requested or the queue is still
    ''' empty after a rescan. Errors are reported and not rethrown, and m_DeleteWorkerThread is
    ''' cleared on every exit path through Finally.
    ''' </summary>
    Private Sub DeleteObjectsWorker()
        Dim mh As Integer
        Try
            ' The handle returned here is passed back to MELRADEXExit in Finally, so entry and
            ' exit tracing stay paired even when an exception ends the thread.
            mh = cSPI.MELRADEXEnter(ModuleName & ".DeleteObjectsWorker")
            While True
                While Not cSPI.MELRADEX_TerminateProgram

                    Dim Request As DeleteJobRequest = Nothing
                    SyncLock m_DeleteQueue
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"{m_DeleteQueue.Count:n0} delete requests to process. ")
                        ' Exit While leaves only the inner loop, releasing the lock, and control
                        ' moves on to the termination check and rescan.
                        If m_DeleteQueue.Count = 0 Then Exit While
                        ' Taking index 0 and removing it processes requests first-in, first-out.
                        Request = m_DeleteQueue(0)
                        m_DeleteQueue.RemoveAt(0)
                    End SyncLock
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(Request.ToString())

                    ' History deletion runs for every dequeued request, whatever its flags; the
                    ' third argument is True only when the request is not a job deletion.
                    Dim Ex As MELRADEXException = DeleteHistory(Request.RelationId, Request.RootPathId, Not Request.DeleteJob)
                    ' A failure comes back as an exception object and is queued under its own lock
                    ' instead of being thrown, so the worker goes on to the next request.
                    If Ex IsNot Nothing Then
                        SyncLock BackgroundExceptions
                            BackgroundExceptions.Enqueue(Ex)
                        End SyncLock
                    End If

                    ' Only two flag combinations delete a row. Requests queued below as full job
                    ' deletions carry an empty RootPathId with DeleteJob set, so they take the
                    ' first branch. Root requests carry DeleteJob False and the root's id, so they
                    ' take the second, unless that id is Guid.Empty, which the root query allows;
                    ' then only history is deleted.
                    If Request.DeleteJob OrElse Request.DeleteRootPath Then
                        Using ctx As SureSyncEntities = CreateDBContext()
                            If Request.RootPathId = Guid.Empty AndAlso Request.DeleteJob Then
                                '
                                '   Delete the requested Job
                                '
                                ExecuteSqlCommand(ctx, "Delete RelationJobs Where RelationId=@P0 ", Request.RelationId)

                            ElseIf Request.RootPathId <> Guid.Empty AndAlso Request.DeleteRootPath Then
                                '
                                '   Delete the requested root path
                                '
                                ExecuteSqlCommand(ctx, "Delete RootPaths Where RootPathId=@P0 ", Request.RootPathId)
                            End If
                        End Using
                    End If

                End While
                ' The inner loop also stops on termination, so this check keeps the rescan from
                ' running during shutdown.
                If cSPI.MELRADEX_TerminateProgram Then Exit While

                Using ctx As SureSyncEntities = CreateDBContext()
                    '
                    '   First delete all jobs that no longer have base roots
                    '
                    Dim JobsToDelete As List(Of Integer) = ExecuteLinqQuery(Of List(Of Integer))(
                    Function()
                        ' A job is orphaned when no root for it has an empty BackupRootPathId.
                        Return (From j In ctx.RelationJobs
                                Where Not ctx.RootPaths.Any(Function(rp) rp.RelationId = j.RelationId AndAlso rp.BackupRootPathId = Guid.Empty)
                                Select j.RelationId).ToList
                    End Function, "JobsToDelete")

                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"{JobsToDelete.Count:n0} RelationJob records selected for deletion. ")

                    ' Before queuing a full job deletion, pending requests with DeleteRootPath set
                    ' for the same relation are removed one at a time. Earlier full job requests
                    ' also have DeleteRootPath set, so they are removed too, and the job ends up
                    ' queued once.
                    For Each JobId In JobsToDelete
                        '
                        '   Since we are adding a full job deletion, make
                        '   sure there are no outstanding requests to delete
                        '   selected roots
                        '
                        Do
                            ' The lock is taken and released for each removal, so other threads
                            ' can reach the queue between iterations.
                            SyncLock m_DeleteQueue
                                Dim KeyRequest = (From r In m_DeleteQueue
                                                  Where r.RelationId = JobId AndAlso r.DeleteRootPath).
                                                Select(Function(r) r).FirstOrDefault
                                If KeyRequest Is Nothing Then Exit Do
                                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Discarding: " & KeyRequest.ToString)
                                m_DeleteQueue.Remove(KeyRequest)
                            End SyncLock
                        Loop

                        ' With RootPathId empty and DeleteJob True, the worker takes the
                        ' job-delete branch and passes False as the third DeleteHistory argument.
                        Dim Request As New DeleteJobRequest With {.DeleteJob = True,
                            .DeleteRootPath = True, .RelationId = JobId, .RootPathId = Guid.Empty}
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Queuing: " & Request.ToString)
                        SyncLock m_DeleteQueue
                            m_DeleteQueue.Add(Request)
                        End SyncLock

                    Next

                    '
                    '   Now add delete roots requests for roots no longer in use
                    '
                    ' Only roots that still carry the delete flag (2048) are taken: their request
                    ' deletes the root or clears the flag, so a later scan does not take them again.
                    Dim RootsToProcess As List(Of RootPath) = ExecuteLinqQuery(Of List(Of RootPath))(
                    Function()
                        ' The And test checks one bit: for example, Flags = 2049 passes and Flags
                        ' = 1 does not. A flagged root qualifies when either its BackupRootPathId
                        ' or its own RootPathId is empty.
                        Return (From r In ctx.RootPaths
                                Where (r.Flags And 2048) <> 0 AndAlso (r.BackupRootPathId = Guid.Empty OrElse r.RootPathId = Guid.Empty)
                                Select r).ToList
                    End Function, "RootsToProcess")

                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"{RootsToProcess.Count:n0} RootPath records selected for processing. ")

                    For Each Root In RootsToProcess
                        '
                        '   Queue the delete root request if not received yet
                        '
                        Dim BaseRequest As Boolean
                        ' Looks for a queued full job request for this root's relation, which has
                        ' DeleteRootPath set and an empty RootPathId. Selecting True and calling
                        ' FirstOrDefault gives False when there is none.
                        SyncLock m_DeleteQueue
                            BaseRequest = (From r In m_DeleteQueue
                                           Where r.RelationId = Root.RelationId AndAlso r.DeleteRootPath AndAlso r.RootPathId = Guid.Empty).
                                             Select(Function(r) True).FirstOrDefault
                        End SyncLock
                        ' A root whose relation already has a full job request gets no separate
                        ' request.
                        If Not BaseRequest Then

                            Dim Request As New DeleteJobRequest With {.DeleteJob = False,
                                .DeleteRootPath = True, .RelationId = Root.RelationId}
                            Request.RootPathId = Root.RootPathId
                            SyncLock m_DeleteQueue
                                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Queuing: " & Request.ToString)
                                m_DeleteQueue.Add(Request)
                            End SyncLock
                        End If
                    Next
                End Using


                ' For example, if the rescan found no orphaned jobs and no flagged roots, the
                ' queue is still empty and the worker ends; otherwise the outer loop drains the
                ' new requests.
                SyncLock m_DeleteQueue
                    If m_DeleteQueue.Count = 0 Then Exit While
                End SyncLock

            End While
            m_DeleteWorkerThread = Nothing

        Catch ex As Exception
            ' The exception is reported and not rethrown, so the thread ends and Finally clears
            ' the worker field.
            SPI_AssertNotify(ex)
        Finally
            cSPI.MELRADEXExit(mh)
            m_DeleteWorkerThread = Nothing
        End Try
    End Sub


#End Region

#End Region

#Region "Manage Database Upgrades"

#Region "ConvertDatabase90to91"
    '''<summary>Convert Database from 90 to 91.  Delete excess database records</summary>
    Private Function ConvertDatabase90to91() As Boolean
        Dim mh As Integer
        Dim Success As Boolean = False

        Try
            mh = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod().Name)

            Using ctx As SureSyncEntities = CreateDBContext()
                ' Database.CommandTimeout is in seconds, giving each bulk statement below up to
                ' ten minutes.
                ctx.Database.CommandTimeout = 600
                '
                '   Remove results of an over-ambitious delete
                '
                ExecuteSqlCommand(ctx, $"delete rrp from RelationRulePaths as rrp left join RootPaths as rp on rp.RootPathId = rrp.RootPathId and rp.RelationId = rrp.RelationId where rp.RootPathId is null ")
                ExecuteSqlCommand(ctx, $"Delete c from SPI_Controls as c where c.ItemName='ServerId' ")

                ExecuteSqlCommand(ctx, $"ALTER TABLE dbo.RelationRulePaths ADD CONSTRAINT FK_RelationRulePaths_RootPaths FOREIGN KEY (RootPathId) REFERENCES dbo.RootPaths (RootPathId) ON UPDATE  NO ACTION  ON DELETE  NO ACTION ")
            End Using

            ' The version is written only after every statement has succeeded; any exception skips
            ' it, and the function returns False.
            ControlValueSet("DBVersion", 91)
            Success = True

        Catch ex As Exception
            ' The error is attached and swallowed, so callers learn of failure only from the False
            ' result.
            SPI_AssertErrAttach(ex)
        Finally
            cSPI.MELRADEXExit(mh)
        End Try

        Return Success
    End Function

#End Region

#Region "ConvertDatabase91to92"
    '''<summary>Convert Database from 91 to 92.  Delete excess database records</summary>
    Private Function ConvertDatabase91to92() As Boolean
        Dim mh As Integer
        Dim Success As Boolean = False

        Try
            mh = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod().Name)

            Using ctx As SureSyncEntities = CreateDBContext()
                ctx.Database.CommandTimeout = 600
                '
                '   Remove results of an over-ambitious delete
                '
                ExecuteSqlCommand(ctx, $"delete sd from SecurityDefns as sd left join DesktopFolders as f on f.DesktopFolderId = sd.DesktopFolderId where f.DesktopFolderId is null ")
                ExecuteSqlCommand(ctx, $"delete sd from SecurityDefns as sd left join Schedules as s on s.ScheduleId = sd.ScheduleId where sd.ScheduleId <> 0 and  s.ScheduleId is null ")
                ExecuteSqlCommand(ctx, $"delete sd from SecurityDefns as sd left join RelationJobs as j on j.RelationId = sd.RelationId where sd.RelationId <> 0 and  j.RelationId is null ")

                ' The dropped constraints all reference their own table; none of the later
                ' statements depends on them.
                ExecuteSqlCommand(ctx, $"ALTER TABLE dbo.SecurityDefns DROP CONSTRAINT FK_SecurityDefns_SecurityDefns ")
                ExecuteSqlCommand(ctx, $"ALTER TABLE dbo.ArchiveRules DROP CONSTRAINT FK_ArchiveRules_ArchiveRules ")
                ExecuteSqlCommand(ctx, $"ALTER TABLE dbo.DesktopFolders DROP CONSTRAINT FK_DesktopFolders_DesktopFolders ")
                ExecuteSqlCommand(ctx, $"ALTER TABLE dbo.FileActions DROP CONSTRAINT FK_FileActions_FileActions ")
                ExecuteSqlCommand(ctx, $"ALTER TABLE dbo.Previews DROP CONSTRAINT FK_Previews_Previews ")

            End Using

            ' Stores CurrentDbVersion rather than a literal, so after this step the recorded
            ' version equals whatever that value is.
            ControlValueSet("DBVersion", CurrentDbVersion)
            Success = True

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
        Finally
            cSPI.MELRADEXExit(mh)
        End Try

        Return Success
    End Function

#End Region

#Region "Create Defaults"

    ''' <summary>
    ''' Adds Low, Normal and High rows with TaskPriority 0, 2 and 3. Low has EventDelay 180 and
    ''' MaxNetLoad 50; the other two have 5 and 100. Each PriorityId comes from its own
    ''' ControlNumIncrement call on the PriorityId counter.
    ''' </summary>
    Private Sub CreateDefaultPriorities()
        Dim mh As Integer

        Try
            mh = cSPI.MELRADEXEnter(ModuleName & ".SetDefaultPriorities")
            Using ctx As SureSyncEntities = CreateDBContext()
                ctx.PriorityDefinitions.Add(New PriorityDefinition With
                                {.AlterDate = Date.UtcNow, .AlterUser = "System", .EventDelay = 180, .Flags = 0, .MaxBlockSize = 0, .MaxNetLoad = 50, .NumThreads = 0, .PeakBandwidth = 0,
                                .PriorityId = CInt(ControlNumIncrement("PriorityId", 1, False)), .PriorityName = "Low", .TaskPriority = 0})
                Dim PDef As PriorityDefinition = New PriorityDefinition With
                                {.AlterDate = Date.UtcNow, .AlterUser = "System", .EventDelay = 5, .Flags = 0, .MaxBlockSize = 0, .MaxNetLoad = 100, .NumThreads = 0, .PeakBandwidth = 0,
                                .PriorityId = CInt(ControlNumIncrement("PriorityId", 1, False)), .PriorityName = "Normal", .TaskPriority = 2}
                ctx.PriorityDefinitions.Add(PDef)
                ctx.PriorityDefinitions.Add(New PriorityDefinition With
                                {.AlterDate = Date.UtcNow, .AlterUser = "System", .EventDelay = 5, .Flags = 0, .MaxBlockSize = 0, .MaxNetLoad = 100, .NumThreads = 0, .PeakBandwidth = 0,
                                .PriorityId = CInt(ControlNumIncrement("PriorityId", 1, False)), .PriorityName = "High", .TaskPriority = 3})
                SaveChanges(ctx)
                ' Runs after SaveChanges, so DefaultPriorityId is set only once the Normal row has
                ' been stored.
                ControlValueSet("DefaultPriorityId", PDef.PriorityId)
            End Using
        Catch ex As Exception
            ' Rethrowing keeps the original stack while Finally still runs the exit trace, leaving
            ' error handling to the caller.
            Throw
        Finally
            cSPI.MELRADEXExit(mh)
        End Try
    End Sub

#End Region

#End Region

#Region "Manage RelationsJobs"


    ''' <summary>
    ''' Holds separate add, delete and update counters for entity changes.
    ''' </summary>
    Private Class EntityChangeCounts
        Public Property Adds As Integer
        Public Property Deletes As Integer
        Public Property Updates As Integer
    End Class


#End Region

#Region "Folder Identification"

    Private Class FolderInfo
        Public Property FileId As Long
        ''' <summary>
        ''' Nullable, so a folder with no parent holds Nothing instead of a sentinel number.
        ''' </summary>
        Public Property ParentFileId As Long?
    End Class

#End Region

#Region "Save SQL Context Changes"
    '''<summary>Trap SaveChanges exceptions to add some SPI Logging</summary>
    Public Async Function SaveChangesAsync(ByVal EntitiesContext As SureSyncEntities) As System.Threading.Tasks.Task(Of Integer)
        ' Returns the count produced by EntityHelper, passing the connection string and a stack
        ' frame value along with the context; a faulted save rethrows at the Await.
        Return Await EntityHelper.SaveChangesAsync(EntitiesContext, DBProviderConnectionString, StackFrame(True, 2))
    End Function

    '''<summary>Trap ExecuteSqlCommand exceptions to add some SPI Logging</summary>
    Public Async Function ExecuteSqlCommandAsync(ByVal EntitiesContext As SureSyncEntities, sql As String, ParamArray parameters() As Object) As System.Threading.Tasks.Task(Of Integer)
        ' The parameters array is passed on as given, with values bound to @P0, @P1 and so on in
        ' order, as the synchronous calls in this class do.
        Return Await EntityHelper.ExecuteSqlCommandAsync(EntitiesContext, sql, DBProviderConnectionString, StackFrame(True, 2), parameters)
    End Function
#End Region

End Class
