''' <summary>
''' Holds a context made by SyncSQLDB.CreateSureSyncEntitiesWrapper for a Using block (C# callers);
''' disposing the wrapper disposes the context.
''' </summary>
Public Class SureSyncEntitiesWrapper
    Implements IDisposable

    Public ReadOnly Property SureSyncEntities As SureSyncEntities

    Public Sub New(Context As SureSyncEntities)
        SureSyncEntities = Context
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If SureSyncEntities IsNot Nothing Then SureSyncEntities.Dispose()
    End Sub
End Class

Partial Public Class SyncSQLDB
    ''' <summary>
    ''' CreateDBContext with the same options, wrapped for a Using block.
    ''' </summary>
    Public Function CreateSureSyncEntitiesWrapper(Optional IsolationLevel As System.Data.IsolationLevel = System.Data.IsolationLevel.ReadCommitted, Optional DeadlockPriority As Integer = 0, Optional SuspendExecutionStrategy As Boolean = False) As SureSyncEntitiesWrapper
        Return New SureSyncEntitiesWrapper(CreateDBContext(IsolationLevel, DeadlockPriority, SuspendExecutionStrategy))
    End Function
End Class
