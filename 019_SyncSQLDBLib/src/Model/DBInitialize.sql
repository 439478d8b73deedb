-- Run by SyncSQLDB.CreateNewDatabase after the model's tables are made (batches end at lines that start with GO).
-- Indexes for the searches the programs make by time (log and statistics purges) and by parent folder.
CREATE INDEX IX_JobLogs_EventTime ON dbo.JobLogs (EventTime)
GO
CREATE INDEX IX_JobStatistics_CompletionTime ON dbo.JobStatistics (CompletionTime)
GO
CREATE INDEX IX_FileActions_ParentFileId ON dbo.FileActions (RelationId, ParentFileId)
GO
