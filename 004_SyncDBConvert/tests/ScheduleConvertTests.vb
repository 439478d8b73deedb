Imports SyncDBConvert
Imports SyncSQLDBLib

' ConvertSchedules reads each source Schedules row through ConvertRecords.ScheduleFromRecord;
' the reader here is a made-up old-format record set (no server).
Public Class ScheduleConvertTests

    Private Shared Function OldSchedules(AlterPrefix As String) As DataTable
        Dim Table As New DataTable("Schedules")
        Table.Columns.Add("ScheduleId", GetType(Integer))
        Table.Columns.Add("ScheduleName", GetType(String))
        Table.Columns.Add("ScheduleType", GetType(Short))
        Table.Columns.Add("FilterFileSize", GetType(Decimal))
        Table.Columns.Add("RetryWait", GetType(Double))
        Table.Columns.Add("JobKey", GetType(String))
        Table.Columns.Add("Description", GetType(String))
        Table.Columns.Add("OldOnlyColumn", GetType(Integer))
        Table.Columns.Add(AlterPrefix & "AlterDate", GetType(Date))
        Table.Columns.Add(AlterPrefix & "AlterUser", GetType(String))
        Table.Rows.Add(7, "Nightly", 2S, 1024.4D, 1.5, "6f9619ff-8b86-d011-b42d-00c04fc964ff", DBNull.Value, 1, #2010-05-01#, "admin")
        Return Table
    End Function

    <Fact>
    Public Sub AnOldScheduleRowBecomesAScheduleWithItsIdAndValues()
        Using Reader = OldSchedules("Last").CreateDataReader()
            Assert.True(Reader.Read())
            Dim Result As Schedule = ConvertRecords.ScheduleFromRecord(Reader, 70)

            Assert.Equal(7, Result.ScheduleId)
            Assert.Equal("Nightly", Result.ScheduleName)
            Assert.Equal(CByte(2), Result.ScheduleType)
            Assert.Equal(1024L, Result.FilterFileSize)
            Assert.Equal(1.5, Result.RetryWait)
            Assert.Equal(New Guid("6f9619ff-8b86-d011-b42d-00c04fc964ff"), Result.JobKey)
            ' Before version 80 the alter columns are LastAlterDate/LastAlterUser.
            Assert.Equal(#2010-05-01#, Result.AlterDate)
            Assert.Equal("admin", Result.AlterUser)
            ' A null column leaves the entity's value.
            Assert.Null(Result.Description)
        End Using
    End Sub

    <Fact>
    Public Sub FromVersion80TheLastAlterColumnsAreNotTheAlterColumns()
        Using Reader = OldSchedules("Last").CreateDataReader()
            Reader.Read()
            Dim Result As Schedule = ConvertRecords.ScheduleFromRecord(Reader, 80)

            ' Unmatched, the conversion's own upgrade stamp stays.
            Assert.Equal("Upgrade", Result.AlterUser)
        End Using
    End Sub

End Class
