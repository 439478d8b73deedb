' Builds a filtered and sorted Entity Framework query over job log rows and wraps it in a Telerik
' virtual collection that a grid reads in pages. The constructor records the execution id and
' opens a read-committed database context. Callers then set the filter and sort properties and
' call CreateNewVirtualList, which rebuilds the query from those properties and replaces any
' earlier collection. ApplyFiltersToQuery narrows the query by job, execution, machine, severity
' and category, date range and file name, and OrderedQuery then gives it a fixed order. Dispose
' releases the collection first and then the context that both depend on.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO
Imports System.Linq
Imports System.Data.Entity

Imports LandaRia

Imports SyncSQLDBLib

Imports Telerik.Windows.Controls
Imports Telerik.Windows.Data
Imports Telerik.Windows.Controls.GridView

Imports ElvaVo.MELRADEXEnums

Namespace SyncLog
    Class SPIJobLogDataRetriever
        Implements IDisposable
        Private Const ModuleName As String = "SPIJobLogDataRetriever"
        ''' <summary>
        ''' Owned by this instance and shared by every query it builds. Those queries run only when
        ''' the collection reads a page, so the context must stay open as long as VirtualCollection
        ''' is in use; Dispose closes it.
        ''' </summary>
        Private m_EntitiesContext As SureSyncEntities
        Private m_LogsQuerable As IQueryable(Of JobLog)  'Actual query translated from telerik
        Public Property VirtualCollection As VirtualQueryableCollectionView
        ''' <summary>
        ''' Builds a new list of the seven file-action categories on each call. ApplyFiltersToQuery
        ''' uses it to hide informational file-action rows when FileEventsFilter is empty.
        ''' </summary>
        Private Function AllFileCatagoriesFilter() As List(Of Short)
            Dim NewFilterList As New List(Of Short)

            NewFilterList.Add(CShort(SPIEventCategory.PerformingDirectoryCopy))
            NewFilterList.Add(CShort(SPIEventCategory.PerformingFileCopy))
            NewFilterList.Add(CShort(SPIEventCategory.PerformingDirectoryDelete))
            NewFilterList.Add(CShort(SPIEventCategory.PerformingFileDelete))
            NewFilterList.Add(CShort(SPIEventCategory.PerformingNoAction_Directory))
            NewFilterList.Add(CShort(SPIEventCategory.PerformingNoAction_File))
            NewFilterList.Add(CShort(SPIEventCategory.PerformingPurge))

            Return NewFilterList
        End Function

        Public Sub New(execId As Integer)
            Dim MELRADEXTrace As Integer
            Try
                MELRADEXTrace = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodInfo.GetCurrentMethod().Name, MELRADEXBase.EnterExitTraceLevels.FunctionEntryAndExit)
                ' Stays -1 when the caller passes -1, which means no filter on execution id.
                currentExecId = execId
                m_EntitiesContext = Globals.cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False) 'Use infinite timeout
            Catch ex As Exception
                SPI_AssertErrAttach(ex, "", "")
                Throw
            Finally
                cSPI.MELRADEXExit(MELRADEXTrace)
            End Try
        End Sub
#Region "Filter Criteria Properties"
        Public Property LevelOfDetailFilter As MELRADEXBase.EventSeverity
        Public Property FileEventsFilter As New List(Of Short)
        Public Property EventsStartDateFilter As System.DateTime = MELRADEXBase.DBDateZero
        Public Property EventsEndDateFitler As System.DateTime = MELRADEXBase.DBDateSafeMax
        Public Property FileNameFilter As String = ""
        Public Property JobIdInSchedule As Integer
        Public Property LoggingMachineName As String
        Public Property SortColumn As String
        Public Property SortDirection As Telerik.Windows.Controls.SortingState
#End Region
        ''' <summary>
        ''' -1 is the "no execution" value that ApplyFiltersToQuery checks for.
        ''' </summary>
        Private currentExecId As Integer = -1
        Private rowCountValue As Integer = -1

        Public Sub CreateNewVirtualList()
            Dim MELRADEXTrace As Integer
            Try
                MELRADEXTrace = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodInfo.GetCurrentMethod().Name, MELRADEXBase.EnterExitTraceLevels.FunctionEntryAndExit)

                'Query with all Dates, Parent Id
                Dim LogsQuery As IQueryable(Of JobLog)
                LogsQuery = (From r In m_EntitiesContext.JobLogs
                             Select r)
                ApplyFiltersToQuery(LogsQuery)
                ' The grid pages the query with Skip/Take, which Entity Framework takes only on
                ' ordered input: the column the user sorted on, else (and after it) the log's own order.
                LogsQuery = OrderedQuery(LogsQuery)
                ' The previous collection is disposed before its replacement is built, so only one
                ' virtual view over the context is live at a time.
                If Not VirtualCollection Is Nothing Then
                    VirtualCollection.Dispose()
                    VirtualCollection = Nothing
                End If
                m_LogsQuerable = LogsQuery
                VirtualCollection = New VirtualQueryableCollectionView(m_LogsQuerable)
                ' The grid pages the query 200 rows at a time, and each page becomes one Skip/Take
                ' query against the shared context.
                VirtualCollection.LoadSize = 200
            Catch ex As Exception
                SPI_AssertErrAttach(ex, "", "")
                Throw
            Finally
                cSPI.MELRADEXExit(MELRADEXTrace)
            End Try
        End Sub

        Private Function OrderedQuery(Query As IQueryable(Of JobLog)) As IQueryable(Of JobLog)
            ' A sorting state of None is mapped to an empty column name below, so it falls through
            ' to the default order whatever SortColumn holds.
            Dim Descending As Boolean = (SortDirection = SortingState.Descending)
            Dim Ordered As IOrderedQueryable(Of JobLog)
            ' The grid's column names (UniqueName) and the JobLog member each one shows.
            Select Case If(SortDirection = SortingState.None, "", SortColumn)
                Case "EventTime"
                    Ordered = If(Descending, Query.OrderByDescending(Function(r) r.EventTime), Query.OrderBy(Function(r) r.EventTime))
                Case "EventDescription"
                    Ordered = If(Descending, Query.OrderByDescending(Function(r) r.EventDesc), Query.OrderBy(Function(r) r.EventDesc))
                Case "AgentName"
                    Ordered = If(Descending, Query.OrderByDescending(Function(r) r.AgentName), Query.OrderBy(Function(r) r.AgentName))
                Case "FileName"
                    Ordered = If(Descending, Query.OrderByDescending(Function(r) r.FileName), Query.OrderBy(Function(r) r.FileName))
                Case Else
                    ' An unrecognised column, a null column or no sort gives the log's natural
                    ' order: execution, then event number within it.
                    Return Query.OrderBy(Function(r) r.ExecId).ThenBy(Function(r) r.EventNum)
            End Select
            ' Rows can share the same value in the sorted column, such as one FileName. Adding
            ' ExecId and EventNum as tie-breakers keeps page boundaries stable between loads.
            Return Ordered.ThenBy(Function(r) r.ExecId).ThenBy(Function(r) r.EventNum)
        End Function

        ''' <summary>
        ''' ByRef lets each step wrap the caller's query in another Where clause, so all the filters
        ''' are combined with AND.
        ''' </summary>
        Private Sub ApplyFiltersToQuery(ByRef RawQuery As IQueryable(Of JobLog))
            If JobIdInSchedule <> 0 Then
                RawQuery = (From r In RawQuery
                            Where r.RelationId = JobIdInSchedule
                            Select r)
            End If
            'DO NOT Filter on symbiont id since it is not in the real time logs table
            If currentExecId <> -1 Then
                RawQuery = (From r In RawQuery
                            Where r.ExecId = currentExecId
                            Select r)
            End If

            If Len(LoggingMachineName) > 0 Then
                RawQuery = (From r In RawQuery
                            Where r.UserId = LoggingMachineName
                            Select r)
            End If
            'If NO filters were really applied,
            If JobIdInSchedule = 0 AndAlso
               Me.currentExecId = -1 AndAlso
               Len(LoggingMachineName) = 0 Then
                ' None of the job, execution or machine filters is set. The query is pinned to the
                ' -1 "no execution" value and the severity, date and file-name filters are
                ' skipped.
                RawQuery = (From r In RawQuery
                            Where r.ExecId = -1
                            Select r)
                Exit Sub
            End If
            ' This compares the enum with its zero default. A level of zero applies no severity or
            ' category filter at all.
            If Not LevelOfDetailFilter = Nothing Then
                ' Levels above information keep only rows at that severity or higher. For example,
                ' a warning level drops information rows but keeps warnings and anything above.
                If LevelOfDetailFilter > MELRADEXBase.EventSeverity.eInformation Then
                    RawQuery = (From r In RawQuery
                            Where r.EventSeverity >= LevelOfDetailFilter
                                Select r)
                ElseIf LevelOfDetailFilter = MELRADEXBase.EventSeverity.eFileDetail Then
                    ' At file-detail level every row whose severity is not information passes,
                    ' including lower severities. Informational rows are then filtered by
                    ' category: with an empty FileEventsFilter, file-action rows are hidden;
                    ' otherwise, only the listed categories are shown.
                    If FileEventsFilter.Count = 0 Then
                        Dim AllFileCategs As List(Of Short) = AllFileCatagoriesFilter()
                        RawQuery = (From r In RawQuery
                                Where (r.EventSeverity <> MELRADEXBase.EventSeverity.eInformation) OrElse
                                      ((r.EventSeverity = MELRADEXBase.EventSeverity.eInformation) _
                                       AndAlso Not AllFileCategs.Contains(r.EventCategory))
                                    Select r)
                    Else
                        RawQuery = (From r In RawQuery
                                Where (r.EventSeverity <> MELRADEXBase.EventSeverity.eInformation) OrElse
                                      ((r.EventSeverity = MELRADEXBase.EventSeverity.eInformation) _
                                       AndAlso FileEventsFilter.Contains(r.EventCategory))
                                    Select r)
                    End If

                Else 'If no actions, still need to filter by category;
                    ' Here the test is "greater than information" rather than "not equal". Rows
                    ' below information severity are therefore dropped, while informational rows
                    ' get the same category rule as the file-detail branch.
                    If FileEventsFilter.Count = 0 Then
                        Dim AllFileCategs As List(Of Short) = AllFileCatagoriesFilter()
                        RawQuery = (From r In RawQuery
                                Where (r.EventSeverity > MELRADEXBase.EventSeverity.eInformation) OrElse
                                      ((r.EventSeverity = MELRADEXBase.EventSeverity.eInformation) _
                                       AndAlso Not AllFileCategs.Contains(r.EventCategory))
                                    Select r)
                    Else
                        RawQuery = (From r In RawQuery
                                Where (r.EventSeverity > MELRADEXBase.EventSeverity.eInformation) OrElse
                                      ((r.EventSeverity = MELRADEXBase.EventSeverity.eInformation) _
                                       AndAlso FileEventsFilter.Contains(r.EventCategory))
                                    Select r)
                    End If
                End If
            End If

            ' DBDateZero marks an unset start date. Any other value gives an inclusive lower bound
            ' on EventTime.
            If EventsStartDateFilter <> MELRADEXBase.DBDateZero Then
                RawQuery = (From r In RawQuery
                                Where r.EventTime >= EventsStartDateFilter
                            Select r)
            End If

            ' Only DBDateZero turns the end bound off. The default value, DBDateSafeMax, is still
            ' applied as an inclusive upper bound.
            If EventsEndDateFitler <> MELRADEXBase.DBDateZero Then
                RawQuery = (From r In RawQuery
                                Where r.EventTime <= EventsEndDateFitler
                            Select r)
            End If
            'FileName can only be be filtered on when we retrieve infrom file nane level. Otherwise too many sources for filename. 
            Dim TrimmedFileName As String = If(FileNameFilter, "").Trim("%"c).Trim("*"c) 'Get rid of any asterisks or %
            ' Trim removes % from both ends first, then *. For example, "%*log*%" becomes "*log*"
            ' and then "log"; wildcard characters inside the text are kept. The remaining text is
            ' used as a substring match on FileName.
            If Not String.IsNullOrEmpty(TrimmedFileName) Then
                RawQuery = (From r In RawQuery
                                Where r.FileName.Contains(TrimmedFileName)
                                Select r)
            End If
        End Sub

#Region "IDisposable Support"
        ''' <summary>
        ''' Set at the end of the first Dispose call, so later calls release nothing.
        ''' </summary>
        Private disposedValue As Boolean = False ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            Dim MELRADEXTrace As Integer
            If Not Me.disposedValue Then
                If disposing Then
                    Try
                        ' The collection is disposed before the context because its pages are
                        ' loaded through that context.
                        MELRADEXTrace = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodInfo.GetCurrentMethod().Name, MELRADEXBase.EnterExitTraceLevels.FunctionEntryAndExit)
                        If Not Me.VirtualCollection Is Nothing Then
                            Me.VirtualCollection.Dispose()
                            Me.VirtualCollection = Nothing
                        End If
                        If Not Me.m_EntitiesContext Is Nothing Then
                            Me.m_EntitiesContext.Dispose()
                            Me.m_EntitiesContext = Nothing
                        End If
                    Catch ex As Exception
                        ' Errors during cleanup are reported but not rethrown, so Dispose does not
                        ' throw.
                        SPI_AssertNotify(ex, "", "")
                    Finally
                        cSPI.MELRADEXExit(MELRADEXTrace)
                    End Try
                End If
            End If
            ' The flag is set even when disposing is False, and in that case no resources are
            ' released.
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
End Namespace
