''' <summary>
''' Rules of 030 that hold without a database server: SyncDBAccess finds a table's adapter pair by the
''' typed table's class name, the typed rows carry the columns the code reads, a number block handed
''' back by the caller is used without a round trip, and the history delete speaks the dialect of the
''' database that was opened.
''' </summary>
Public Class SyncDBAccessTests
    Private Shared ReadOnly Base As New MELRADEXBase("SPI", MELRADEXBase.ProductIds.None, "1.0.0", "1.0.0.0", False, MELRADEXBase.MELRADEXProgramIds.Unknown)

    <Fact>
    Public Sub DataAdapterFree_FreesThePairOfTheNamedTableOnly()
        Using db As New SyncDBAccess(Base)
            db.daSQLFileHistory = New SqlClient.SqlDataAdapter()
            db.daOleFileHistory = New OleDb.OleDbDataAdapter()
            db.daSQLFileActions = New SqlClient.SqlDataAdapter()
            db.daSQLSPI_Control = New SqlClient.SqlDataAdapter()
            db.daOleMELRADEX_Control = New OleDb.OleDbDataAdapter()

            db.DataAdapterFree(db.Tables.FileHistory)
            Assert.Null(db.daSQLFileHistory)
            Assert.Null(db.daOleFileHistory)
            Assert.NotNull(db.daSQLFileActions)

            ' The control table's SQL adapter stands under another name than its table.
            db.DataAdapterFree(db.Tables.MELRADEX_Control)
            Assert.Null(db.daSQLSPI_Control)
            Assert.Null(db.daOleMELRADEX_Control)
            Assert.NotNull(db.daSQLFileActions)
        End Using
    End Sub

    <Fact>
    Public Sub DataAdapterFree_RejectsATableThatIsNotTyped()
        Using db As New SyncDBAccess(Base)
            ' The lookup goes by the class name, so a plain table named like a typed one has no pair.
            Assert.Throws(Of ApplicationException)(Sub() db.DataAdapterFree(New DataTable("FileHistory")))
        End Using
    End Sub

    <Fact>
    Public Sub TypedTables_LoadRowsWithTheirColumnsAndTheDatabasesOthers()
        Dim Source As New DataTable()
        Source.Columns.Add("RelationId", GetType(Integer))
        Source.Columns.Add("FileId", GetType(Integer))
        Source.Columns.Add("FileName", GetType(String))
        Source.Rows.Add(7, 7305, "a.txt")
        Source.Rows.Add(7, 7310, "b.txt")

        Using Tables As New DBTables
            Tables.FileHistory.Load(Source.CreateDataReader())
            ' DeleteHistory deletes up to the FileId of the last row of a batch.
            Dim FHTable As DBTables.FileHistoryDataTable = Tables.FileHistory
            Assert.Equal(7310L, FHTable(FHTable.Rows.Count - 1).FileId)
            Assert.IsType(Of DBTables.FileHistoryRow)(FHTable.Rows(0))
            Assert.Equal("b.txt", FHTable(1)("FileName"))

            ' 004 looks up an alert definition by its user id.
            Tables.AlertDefns.Rows.Add("0b6d3c1e-8f0a-4c7e-9d55-3a1f6f2b8c11", "Ops")
            Tables.AlertDefns.Rows.Add("5e2a9f40-1c3b-4d8e-a7f6-2b9c0d4e6a12", "Night")
            Dim Id As String = Tables.AlertDefns.Where(Function(x As DBTables.AlertDefnsRow) x.AlertUserId = "Night").
                Select(Function(x As DBTables.AlertDefnsRow) x.AlertDefnId).FirstOrDefault
            Assert.Equal("5e2a9f40-1c3b-4d8e-a7f6-2b9c0d4e6a12", Id)
        End Using
    End Sub

    <Fact>
    Public Sub ControlNumIncrement_TakesTheNextNumberFromTheCallersBlock()
        Using db As New SyncDBAccess(Base)
            Dim NextNum As Integer = 105, EndOfRange As Integer = 110
            Assert.Equal(106, db.ControlNumIncrement("RelationId", 10, False, NextNum, EndOfRange))
            Assert.Equal(106, NextNum)
            Assert.Equal(110, EndOfRange)

            ' With Mod11 the last digit is a check digit: base 123 (1236) is followed by base 124,
            ' whose weighted digit sum 4*2 + 2*3 + 1*4 = 18 gives 11 - 18 Mod 11 = 4.
            NextNum = 1236 : EndOfRange = 2000
            Assert.Equal(1244, db.ControlNumIncrement("JobId", 10, True, NextNum, EndOfRange))
            ' Bases whose check digit would be 10 or 11 are skipped: 1244 is followed by 1252 (base
            ' 125), and base 126 (sum 22, 11 - 0 = 11) by base 127 (1279).
            NextNum = 1252
            Assert.Equal(1279, db.ControlNumIncrement("JobId", 10, True, NextNum, EndOfRange))
        End Using
    End Sub

    <Fact>
    Public Sub HistoryDelete_UsesTheDialectOfTheSavedDatabase()
        Using cAdo As New MELRADEXAdoNet(Base)
            ' The database dialog saves a Jet file path, and clears the SQL name for Jet.
            cAdo.SaveConnectionInfo("", "", "C:\Data\Sync.mdb", "", "")
            Assert.True(cAdo.IsJet)
            Assert.Equal("DELETE * From FileHistory Where RelationId=4", cAdo.FormatSQLCommands("<DELETE *> From FileHistory Where RelationId=4"))
            Assert.Equal(255, cAdo.MaxTextLengthNum(False))

            ' A SQL database keeps the path the dialog typed, but its name makes it SQL Server.
            cAdo.SaveConnectionInfo("", "", "C:\Data\Sync.mdb", "SRV\SQL", "SyncDB")
            Assert.True(cAdo.IsSqlServer)
            Assert.Equal("SyncDB", cAdo.DatabaseName)
            Assert.Equal("DELETE From FileHistory Where RelationId=4", cAdo.FormatSQLCommands("<DELETE *> From FileHistory Where RelationId=4"))
        End Using
    End Sub
End Class
