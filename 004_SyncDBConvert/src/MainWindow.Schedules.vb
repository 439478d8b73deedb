Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Data.SqlClient

Partial Public Class MainWindow

    ''' <summary>
    ''' Reads the source Schedules table into m_MigratedSchedules, one Schedule per row, keeping
    ''' the source ScheduleId (intervals, job definitions and security refer to it).
    ''' </summary>
    Private Sub ConvertSchedules()
        Dim iFunc As Integer
        Dim cReader As DbDataReader = Nothing
        Try
            iFunc = cSPI.MELRADEXEnter("MainWindow.ConvertSchedules", EnterExitTraceLevels.Normal)
            BusyTaskMessage = "Converting Schedules..."
            Copy_ResetCounter()

            Const Sql As String = "SELECT * from Schedules"
            If cAdoNet.IsSqlServer Then
                Dim SQLCmd As New SqlCommand(Sql, cAdoNet.SQLDBConnection)
                SQLCmd.CommandTimeout = 300
                cReader = SQLCmd.ExecuteReader
            Else
                Dim JetCmd As New OleDbCommand(Sql, cAdoNet.OleDBConnection)
                JetCmd.CommandTimeout = 300
                cReader = JetCmd.ExecuteReader
            End If
            While cReader.Read
                Copy_TestCancel(100)
                Dim cSchedule As Schedule = ConvertRecords.ScheduleFromRecord(cReader, m_SourceDBVersion)
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Schedule " & cSchedule.ScheduleId & " " & cSchedule.ScheduleName, True, True)
                m_MigratedSchedules.Add(cSchedule)
            End While
            Me.SetStatusMessage(String.Format("Converted {0:n0} Schedules.", m_MigratedSchedules.Count))
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            If cReader IsNot Nothing Then cReader.Close()
            cSPI.MELRADEXExit(iFunc)
        End Try
    End Sub

End Class
