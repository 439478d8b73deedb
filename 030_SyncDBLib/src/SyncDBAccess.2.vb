' Removes the stored history of one relation, or only the FileHistory rows of one root, and
' returns how many rows were deleted. A count of the relation's FileActions rows chooses between
' single delete statements and loops that delete in chunks of 5000 rows, keyed on FileId or
' NodeId. The cADONet mutex is held for the whole call. The Finally block logs the count, writes
' the trace exit and releases the mutex.
Imports LandaRia

Partial Public Class SyncDBAccess
    '---------------------------------------------------------------------------------------------------------
    '   DeleteHistory    - Deletes rows from the (FileHistory, FileActions, Nodes) tables for the 
    '                      given RelationId (and optionally a RootNumber)
    '
    '-----------------------------------------------------------------------------------------------------------
    Public Function DeleteHistory(ByVal RelationId As Integer, Optional ByVal RootNumber As Integer = -1) As Integer
        ' Deletes history rows, Returns number deleted
        Dim lMethEnter As Integer
        ' Adds up the affected-row counts from each delete. The Finally logs this total even when
        ' a delete throws, so the logged figure then covers only the statements that completed.
        Dim lRows As Integer = 0
        Try
            lMethEnter = cSPI.MELRADEXEnter("SyncDBAccess.DeleteHistory", MELRADEXBase.EnterExitTraceLevels.enhance)
            ' Every statement below runs under this mutex, and the Finally releases it on success
            ' and on failure alike.
            cADONet.LockAdoNet.WaitOne()

            ' 656 - check row count - if big do special processing
            '
            Dim ifileactionRows As Object = Nothing
            ' Only FileActions is counted, and for the whole relation even when a RootNumber is
            ' given. The scalar arrives in ifileactionRows, and Nothing is treated like a small
            ' count.
            cADONet.ExecuteCmd("Select count(*) from FileActions where RelationId=" & RelationId, CommandType.Text, 600, Nothing, Nothing, ifileactionRows, True)
            ' Example: 4999 rows takes the single-statement path, and 5000 or more takes the
            ' chunked path.
            If ifileactionRows Is Nothing OrElse CInt(ifileactionRows) < 5000 Then
                ' A negative RootNumber (the default -1) clears all three tables for the relation.
                ' With a root, only FileHistory is touched, on both paths.
                If RootNumber < 0 Then
                    ' Each statement's <DELETE *> token goes through cADONet.FormatSQLCommands,
                    ' which builds the statement actually run. The returned row count is added to
                    ' lRows.
                    lRows = cADONet.ExecuteCmd(cADONet.FormatSQLCommands("<DELETE *> From FileHistory Where RelationId=" & RelationId.ToString), CommandType.Text, 1800, Nothing, Nothing, Nothing, False)
                    lRows += cADONet.ExecuteCmd(cADONet.FormatSQLCommands("<DELETE *> From FileActions Where RelationId=" & RelationId.ToString), CommandType.Text, 1800, Nothing, Nothing, Nothing, False)
                    lRows += cADONet.ExecuteCmd(cADONet.FormatSQLCommands("<DELETE *> From Nodes Where RelationId=" & RelationId.ToString), CommandType.Text, 1800, Nothing, Nothing, Nothing, False)
                Else
                    lRows = cADONet.ExecuteCmd(cADONet.FormatSQLCommands(String.Format("<DELETE *> From FileHistory Where RelationId={0} and RootNumber={1}", RelationId, RootNumber)), CommandType.Text, 1800, Nothing, Nothing, Nothing, False)
                End If
            Else
                Dim FHTable As New DBTables.FileHistoryDataTable
                If RootNumber >= 0 Then
                    ' Reads up to 5000 rows in FileId order, then deletes every row of the root up
                    ' to the last FileId read. Example: FileIds 1 to 12000 are deleted in three
                    ' passes (up to 5000, 10000 and 12000), and the fourth read ends the loop.
                    While True
                        cADONet.FillDataTable("Select top 5000 * from FileHistory WHERE RelationId=" & RelationId.ToString & " and RootNumber=" & RootNumber & " Order by FileId ", Nothing, CommandType.Text, 600, Nothing, Nothing, False, FHTable, 0, Nothing, Nothing, False)

                        ' The loop ends only when a read leaves the table with no rows.
                        If FHTable.Rows.Count = 0 Then Exit While
                        lRows += cADONet.ExecuteCmd(cADONet.FormatSQLCommands("<DELETE *> FROM FileHistory WHERE RelationId=" & RelationId.ToString & " and RootNumber=" & RootNumber & " and FileId <= " & FHTable(FHTable.Rows.Count - 1).FileId), CommandType.Text, 1800, Nothing, Nothing, Nothing, False)
                    End While
                Else
                    While True
                        cADONet.FillDataTable("Select top 5000 * from FileHistory WHERE RelationId=" & RelationId.ToString & " Order by FileId ", Nothing, CommandType.Text, 600, Nothing, Nothing, False, FHTable, 0, Nothing, Nothing, False)

                        If FHTable.Rows.Count = 0 Then Exit While
                        lRows += cADONet.ExecuteCmd(cADONet.FormatSQLCommands("<DELETE *> FROM FileHistory WHERE RelationId=" & RelationId.ToString & " and FileId <= " & FHTable(FHTable.Rows.Count - 1).FileId), CommandType.Text, 1800, Nothing, Nothing, Nothing, False)
                    End While

                    ' FileActions and then Nodes are emptied the same way after FileHistory, with
                    ' Nodes keyed on NodeId instead of FileId.
                    Dim FATable As New DBTables.FileActionsDataTable
                    While True
                        cADONet.FillDataTable("Select top 5000 * from FileActions WHERE RelationId=" & RelationId.ToString & " Order by FileId ", Nothing, CommandType.Text, 600, Nothing, Nothing, False, FATable, 0, Nothing, Nothing, False)

                        If FATable.Rows.Count = 0 Then Exit While
                        lRows += cADONet.ExecuteCmd(cADONet.FormatSQLCommands("<DELETE *> FROM FileActions WHERE RelationId=" & RelationId.ToString & " and FileId <= " & FATable(FATable.Rows.Count - 1).FileId), CommandType.Text, 1800, Nothing, Nothing, Nothing, False)
                    End While

                    Dim NTable As New DBTables.NodesDataTable
                    While True
                        cADONet.FillDataTable("Select top 5000 * from Nodes WHERE RelationId=" & RelationId.ToString & " Order by NodeId ", Nothing, CommandType.Text, 600, Nothing, Nothing, False, NTable, 0, Nothing, Nothing, False)
                        If NTable.Rows.Count = 0 Then Exit While
                        lRows += cADONet.ExecuteCmd(cADONet.FormatSQLCommands("<DELETE *> FROM Nodes WHERE RelationId=" & RelationId.ToString & " and NodeId <= " & NTable(NTable.Rows.Count - 1).NodeId), CommandType.Text, 1800, Nothing, Nothing, Nothing, False)
                    End While
                End If
            End If
        Catch ex As Exception
            ' The error is attached to the error log and rethrown. The Finally still logs the
            ' count and releases the mutex.
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("{0:n0} records deleted.", lRows))
            End If

            cSPI.MELRADEXExit(lMethEnter)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try
        Return lRows  ' Number of rows deleted
    End Function
End Class
