' Defines paged row access: a total row count plus one DataTable per page.
Namespace SyncLog
    Public Interface IDataPageRetriever
        ReadOnly Property RowCount As Integer
        Function SupplyPageOfData(lowerPageBoundary As Integer, rowsPerPage As Integer) As DataTable
    End Interface
End Namespace
