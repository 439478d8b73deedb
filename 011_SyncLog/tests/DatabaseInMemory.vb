Imports System.Data.Entity
Imports System.Linq.Expressions

Namespace SyncLog
    ''' <summary>
    ''' Stands where SyncLog.exe's Globals stands for the files compiled here: the database access the
    ''' log query and the job list take their context from, and the job and schedule names.
    ''' </summary>
    Module Globals
        Friend cSyncDBAccess As New DatabaseInMemory
        Friend g_JobNameDictionary As New Dictionary(Of Integer, JobNameListItem)
        Friend g_ScheduleNameDictionary As New Dictionary(Of Integer, ScheduleNameListItem)
    End Module
End Namespace

''' <summary>
''' Stands where SQL Server would be: each context it makes reads the job log and schedule rows the
''' test gives, through LINQ over the lists (Entity Framework can't map the model under Mono).
''' </summary>
Public Class DatabaseInMemory
    Public ReadOnly JobLogs As New List(Of JobLog)
    Public ReadOnly Schedules As New List(Of Schedule)

    Public Function CreateDBContext(IsolationLevel As System.Data.IsolationLevel, DeadlockPriority As Integer, SuspendExecutionStrategy As Boolean) As SureSyncEntities
        Return New SureSyncEntities("Data Source=(none)") With {.JobLogs = New RowSet(Of JobLog)(JobLogs), .Schedules = New RowSet(Of Schedule)(Schedules)}
    End Function

    Private Class RowSet(Of T As Class)
        Inherits DbSet(Of T)
        Implements IQueryable(Of T)
        Private ReadOnly Rows As IQueryable(Of T)
        Public Sub New(Items As List(Of T))
            Rows = Items.AsQueryable
        End Sub
        Private ReadOnly Property RowType As Type Implements IQueryable.ElementType
            Get
                Return Rows.ElementType
            End Get
        End Property
        Private ReadOnly Property RowsExpression As Expression Implements IQueryable.Expression
            Get
                Return Rows.Expression
            End Get
        End Property
        Private ReadOnly Property RowsProvider As IQueryProvider Implements IQueryable.Provider
            Get
                Return Rows.Provider
            End Get
        End Property
        Private Function RowEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return Rows.GetEnumerator
        End Function
        Private Function RowEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Rows.GetEnumerator
        End Function
    End Class
End Class
