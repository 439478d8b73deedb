Namespace SyncDesktop
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DADummyForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DADummyForm))
        Me.FdaSQLDesktopFolders = New System.Data.SqlClient.SqlDataAdapter()
        Me.SqlDeleteCommand2 = New System.Data.SqlClient.SqlCommand()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection()
        Me.SqlInsertCommand2 = New System.Data.SqlClient.SqlCommand()
        Me.SqlSelectCommand2 = New System.Data.SqlClient.SqlCommand()
        Me.SqlUpdateCommand12 = New System.Data.SqlClient.SqlCommand()
        Me.FdaSQLSchedules = New System.Data.SqlClient.SqlDataAdapter()
        Me.SqlDeleteCommand1 = New System.Data.SqlClient.SqlCommand()
        Me.SqlInsertCommand1 = New System.Data.SqlClient.SqlCommand()
        Me.SqlSelectCommand1 = New System.Data.SqlClient.SqlCommand()
        Me.SqlUpdateCommand1 = New System.Data.SqlClient.SqlCommand()
        Me.FdaSQLRelationRoots = New System.Data.SqlClient.SqlDataAdapter()
        Me.SqlDeleteCommand3 = New System.Data.SqlClient.SqlCommand()
        Me.SqlInsertCommand3 = New System.Data.SqlClient.SqlCommand()
        Me.SqlSelectCommand3 = New System.Data.SqlClient.SqlCommand()
        Me.SqlUpdateCommand3 = New System.Data.SqlClient.SqlCommand()
        Me.FdaSQLJobDefinitions = New System.Data.SqlClient.SqlDataAdapter()
        Me.SqlDeleteCommand4 = New System.Data.SqlClient.SqlCommand()
        Me.SqlInsertCommand4 = New System.Data.SqlClient.SqlCommand()
        Me.SqlSelectCommand4 = New System.Data.SqlClient.SqlCommand()
        Me.SqlUpdateCommand4 = New System.Data.SqlClient.SqlCommand()
        Me.FdaSQLSecurity = New System.Data.SqlClient.SqlDataAdapter()
        Me.SqlDeleteCommand5 = New System.Data.SqlClient.SqlCommand()
        Me.SqlInsertCommand5 = New System.Data.SqlClient.SqlCommand()
        Me.SqlSelectCommand5 = New System.Data.SqlClient.SqlCommand()
        Me.SqlUpdateCommand5 = New System.Data.SqlClient.SqlCommand()
        Me.FdaSQLRootPaths = New System.Data.SqlClient.SqlDataAdapter()
        Me.SqlDeleteCommand6 = New System.Data.SqlClient.SqlCommand()
        Me.SqlConnection2 = New System.Data.SqlClient.SqlConnection()
        Me.SqlInsertCommand6 = New System.Data.SqlClient.SqlCommand()
        Me.SqlSelectCommand6 = New System.Data.SqlClient.SqlCommand()
        Me.SqlUpdateCommand6 = New System.Data.SqlClient.SqlCommand()
        Me.FdaSQLPriorityDefinitions = New System.Data.SqlClient.SqlDataAdapter()
        Me.SqlCommand1 = New System.Data.SqlClient.SqlCommand()
        Me.SqlCommand2 = New System.Data.SqlClient.SqlCommand()
        Me.SqlCommand3 = New System.Data.SqlClient.SqlCommand()
        Me.SqlCommand4 = New System.Data.SqlClient.SqlCommand()
        Me.FdaSQLRelationRulePaths = New System.Data.SqlClient.SqlDataAdapter()
        Me.SqlDeleteCommand10 = New System.Data.SqlClient.SqlCommand()
        Me.SqlInsertCommand10 = New System.Data.SqlClient.SqlCommand()
        Me.SqlSelectCommand10 = New System.Data.SqlClient.SqlCommand()
        Me.SqlUpdateCommand10 = New System.Data.SqlClient.SqlCommand()
        Me.FdaSQLRelationRules = New System.Data.SqlClient.SqlDataAdapter()
        Me.SqlDeleteCommand9 = New System.Data.SqlClient.SqlCommand()
        Me.SqlInsertCommand9 = New System.Data.SqlClient.SqlCommand()
        Me.SqlSelectCommand9 = New System.Data.SqlClient.SqlCommand()
        Me.SqlUpdateCommand9 = New System.Data.SqlClient.SqlCommand()
        Me.FdaSQLMonitorIntervals = New System.Data.SqlClient.SqlDataAdapter()
        Me.SqlDeleteCommand8 = New System.Data.SqlClient.SqlCommand()
        Me.SqlInsertCommand8 = New System.Data.SqlClient.SqlCommand()
        Me.SqlSelectCommand8 = New System.Data.SqlClient.SqlCommand()
        Me.SqlUpdateCommand8 = New System.Data.SqlClient.SqlCommand()
        Me.FdaSQLAlertDefns = New System.Data.SqlClient.SqlDataAdapter()
        Me.SqlDeleteCommand13 = New System.Data.SqlClient.SqlCommand()
        Me.SqlInsertCommand13 = New System.Data.SqlClient.SqlCommand()
        Me.SqlSelectCommand13 = New System.Data.SqlClient.SqlCommand()
        Me.SqlUpdateCommand13 = New System.Data.SqlClient.SqlCommand()
        Me.FdaSQLSPI_Control = New System.Data.SqlClient.SqlDataAdapter()
        Me.SqlDeleteCommand16 = New System.Data.SqlClient.SqlCommand()
        Me.SqlInsertCommand16 = New System.Data.SqlClient.SqlCommand()
        Me.SqlSelectCommand16 = New System.Data.SqlClient.SqlCommand()
        Me.SqlUpdateCommand16 = New System.Data.SqlClient.SqlCommand()
        Me.SuspendLayout()
        '
        'FdaSQLDesktopFolders
        '
        Me.FdaSQLDesktopFolders.DeleteCommand = Me.SqlDeleteCommand2
        Me.FdaSQLDesktopFolders.InsertCommand = Me.SqlInsertCommand2
        Me.FdaSQLDesktopFolders.SelectCommand = Me.SqlSelectCommand2
        Me.FdaSQLDesktopFolders.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "DesktopFolders", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("AlterDate", "AlterDate"), New System.Data.Common.DataColumnMapping("AlterUser", "AlterUser"), New System.Data.Common.DataColumnMapping("DesktopFolderId", "DesktopFolderId"), New System.Data.Common.DataColumnMapping("Flags", "Flags"), New System.Data.Common.DataColumnMapping("FolderDescription", "FolderDescription"), New System.Data.Common.DataColumnMapping("FolderName", "FolderName"), New System.Data.Common.DataColumnMapping("NextSecurityId", "NextSecurityId")})})
        Me.FdaSQLDesktopFolders.UpdateCommand = Me.SqlUpdateCommand12
        '
        'SqlDeleteCommand2
        '
        Me.SqlDeleteCommand2.CommandText = "DELETE FROM [DesktopFolders] WHERE (([DesktopFolderId] = @Original_DesktopFolder" &
    "Id))"
        Me.SqlDeleteCommand2.Connection = Me.SqlConnection1
        Me.SqlDeleteCommand2.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@Original_DesktopFolderId", System.Data.SqlDbType.Int, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "DesktopFolderId", System.Data.DataRowVersion.Original, Nothing)})
        '
        'SqlConnection1
        '
        Me.SqlConnection1.ConnectionString = "Data Source=.\SQLExpress;Initial Catalog=SureSync8;Integrated Security=True"
        Me.SqlConnection1.FireInfoMessageEventOnUserErrors = False
        '
        'SqlInsertCommand2
        '
        Me.SqlInsertCommand2.CommandText = resources.GetString("SqlInsertCommand2.CommandText")
        Me.SqlInsertCommand2.Connection = Me.SqlConnection1
        Me.SqlInsertCommand2.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@AlterDate", System.Data.SqlDbType.DateTime, 0, "AlterDate"), New System.Data.SqlClient.SqlParameter("@AlterUser", System.Data.SqlDbType.NVarChar, 0, "AlterUser"), New System.Data.SqlClient.SqlParameter("@DesktopFolderId", System.Data.SqlDbType.Int, 0, "DesktopFolderId"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 0, "Flags"), New System.Data.SqlClient.SqlParameter("@FolderDescription", System.Data.SqlDbType.NText, 0, "FolderDescription"), New System.Data.SqlClient.SqlParameter("@FolderName", System.Data.SqlDbType.NVarChar, 0, "FolderName"), New System.Data.SqlClient.SqlParameter("@NextSecurityId", System.Data.SqlDbType.Int, 0, "NextSecurityId")})
        '
        'SqlSelectCommand2
        '
        Me.SqlSelectCommand2.CommandText = "SELECT * FROM DesktopFolders ORDER BY FolderName"
        Me.SqlSelectCommand2.Connection = Me.SqlConnection1
        '
        'SqlUpdateCommand12
        '
        Me.SqlUpdateCommand12.CommandText = resources.GetString("SqlUpdateCommand12.CommandText")
        Me.SqlUpdateCommand12.Connection = Me.SqlConnection1
        Me.SqlUpdateCommand12.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@AlterDate", System.Data.SqlDbType.DateTime, 0, "AlterDate"), New System.Data.SqlClient.SqlParameter("@AlterUser", System.Data.SqlDbType.NVarChar, 0, "AlterUser"), New System.Data.SqlClient.SqlParameter("@DesktopFolderId", System.Data.SqlDbType.Int, 0, "DesktopFolderId"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 0, "Flags"), New System.Data.SqlClient.SqlParameter("@FolderDescription", System.Data.SqlDbType.NText, 0, "FolderDescription"), New System.Data.SqlClient.SqlParameter("@FolderName", System.Data.SqlDbType.NVarChar, 0, "FolderName"), New System.Data.SqlClient.SqlParameter("@NextSecurityId", System.Data.SqlDbType.Int, 0, "NextSecurityId"), New System.Data.SqlClient.SqlParameter("@Original_DesktopFolderId", System.Data.SqlDbType.Int, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "DesktopFolderId", System.Data.DataRowVersion.Original, Nothing)})
        '
        'FdaSQLSchedules
        '
        Me.FdaSQLSchedules.DeleteCommand = Me.SqlDeleteCommand1
        Me.FdaSQLSchedules.InsertCommand = Me.SqlInsertCommand1
        Me.FdaSQLSchedules.SelectCommand = Me.SqlSelectCommand1
        Me.FdaSQLSchedules.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "Schedules", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("AlterDate", "AlterDate"), New System.Data.Common.DataColumnMapping("AlterUser", "AlterUser"), New System.Data.Common.DataColumnMapping("BusyAgentId", "BusyAgentId"), New System.Data.Common.DataColumnMapping("BusyMachine", "BusyMachine"), New System.Data.Common.DataColumnMapping("BusyProcessId", "BusyProcessId"), New System.Data.Common.DataColumnMapping("Days", "Days"), New System.Data.Common.DataColumnMapping("Description", "Description"), New System.Data.Common.DataColumnMapping("DesktopFolderId", "DesktopFolderId"), New System.Data.Common.DataColumnMapping("EventLogLevel", "EventLogLevel"), New System.Data.Common.DataColumnMapping("ExecId", "ExecId"), New System.Data.Common.DataColumnMapping("FailCount", "FailCount"), New System.Data.Common.DataColumnMapping("FilterFileSize", "FilterFileSize"), New System.Data.Common.DataColumnMapping("Flags", "Flags"), New System.Data.Common.DataColumnMapping("JobKey", "JobKey"), New System.Data.Common.DataColumnMapping("LastBytesPerSecond", "LastBytesPerSecond"), New System.Data.Common.DataColumnMapping("LastCompleted", "LastCompleted"), New System.Data.Common.DataColumnMapping("LastDuration", "LastDuration"), New System.Data.Common.DataColumnMapping("LastNumFiles", "LastNumFiles"), New System.Data.Common.DataColumnMapping("LastNumFilesScanned", "LastNumFilesScanned"), New System.Data.Common.DataColumnMapping("LastStarted", "LastStarted"), New System.Data.Common.DataColumnMapping("LoggingLevel", "LoggingLevel"), New System.Data.Common.DataColumnMapping("LogPath", "LogPath"), New System.Data.Common.DataColumnMapping("MaxErrorForScript", "MaxErrorForScript"), New System.Data.Common.DataColumnMapping("Months", "Months"), New System.Data.Common.DataColumnMapping("NextExecution", "NextExecution"), New System.Data.Common.DataColumnMapping("NextSchedExec", "NextSchedExec"), New System.Data.Common.DataColumnMapping("NextSecurityId", "NextSecurityId"), New System.Data.Common.DataColumnMapping("PriorityId", "PriorityId"), New System.Data.Common.DataColumnMapping("Repeat", "Repeat"), New System.Data.Common.DataColumnMapping("RepeatInterval", "RepeatInterval"), New System.Data.Common.DataColumnMapping("RepeatUntil", "RepeatUntil"), New System.Data.Common.DataColumnMapping("RetryCount", "RetryCount"), New System.Data.Common.DataColumnMapping("RetryWait", "RetryWait"), New System.Data.Common.DataColumnMapping("RunTime", "RunTime"), New System.Data.Common.DataColumnMapping("SchedInterval", "SchedInterval"), New System.Data.Common.DataColumnMapping("SchedServer", "SchedServer"), New System.Data.Common.DataColumnMapping("ScheduleId", "ScheduleId"), New System.Data.Common.DataColumnMapping("ScheduleName", "ScheduleName"), New System.Data.Common.DataColumnMapping("SchedulerUsed", "SchedulerUsed"), New System.Data.Common.DataColumnMapping("ScheduleType", "ScheduleType"), New System.Data.Common.DataColumnMapping("ScriptOnFinish", "ScriptOnFinish"), New System.Data.Common.DataColumnMapping("ScriptOnStart", "ScriptOnStart"), New System.Data.Common.DataColumnMapping("ScriptWait", "ScriptWait"), New System.Data.Common.DataColumnMapping("StatsResetInterval", "StatsResetInterval"), New System.Data.Common.DataColumnMapping("Status", "Status"), New System.Data.Common.DataColumnMapping("Terminate", "Terminate"), New System.Data.Common.DataColumnMapping("UserId", "UserId"), New System.Data.Common.DataColumnMapping("Weekdays", "Weekdays"), New System.Data.Common.DataColumnMapping("Weeks", "Weeks")})})
        Me.FdaSQLSchedules.UpdateCommand = Me.SqlUpdateCommand1
        '
        'SqlDeleteCommand1
        '
        Me.SqlDeleteCommand1.CommandText = "DELETE FROM [Schedules] WHERE (([ScheduleId] = @Original_ScheduleId))"
        Me.SqlDeleteCommand1.Connection = Me.SqlConnection1
        Me.SqlDeleteCommand1.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@Original_ScheduleId", System.Data.SqlDbType.Int, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "ScheduleId", System.Data.DataRowVersion.Original, Nothing)})
        '
        'SqlInsertCommand1
        '
        Me.SqlInsertCommand1.CommandText = resources.GetString("SqlInsertCommand1.CommandText")
        Me.SqlInsertCommand1.Connection = Me.SqlConnection1
        Me.SqlInsertCommand1.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@AlterDate", System.Data.SqlDbType.DateTime, 0, "AlterDate"), New System.Data.SqlClient.SqlParameter("@AlterUser", System.Data.SqlDbType.NVarChar, 0, "AlterUser"), New System.Data.SqlClient.SqlParameter("@BusyAgentId", System.Data.SqlDbType.NVarChar, 0, "BusyAgentId"), New System.Data.SqlClient.SqlParameter("@BusyMachine", System.Data.SqlDbType.NVarChar, 0, "BusyMachine"), New System.Data.SqlClient.SqlParameter("@BusyProcessId", System.Data.SqlDbType.Int, 0, "BusyProcessId"), New System.Data.SqlClient.SqlParameter("@Days", System.Data.SqlDbType.NVarChar, 0, "Days"), New System.Data.SqlClient.SqlParameter("@Description", System.Data.SqlDbType.NText, 0, "Description"), New System.Data.SqlClient.SqlParameter("@DesktopFolderId", System.Data.SqlDbType.Int, 0, "DesktopFolderId"), New System.Data.SqlClient.SqlParameter("@EventLogLevel", System.Data.SqlDbType.SmallInt, 0, "EventLogLevel"), New System.Data.SqlClient.SqlParameter("@ExecId", System.Data.SqlDbType.Int, 0, "ExecId"), New System.Data.SqlClient.SqlParameter("@FailCount", System.Data.SqlDbType.SmallInt, 0, "FailCount"), New System.Data.SqlClient.SqlParameter("@FilterFileSize", System.Data.SqlDbType.Money, 0, "FilterFileSize"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 0, "Flags"), New System.Data.SqlClient.SqlParameter("@JobKey", System.Data.SqlDbType.NVarChar, 0, "JobKey"), New System.Data.SqlClient.SqlParameter("@LastBytesPerSecond", System.Data.SqlDbType.Float, 0, "LastBytesPerSecond"), New System.Data.SqlClient.SqlParameter("@LastCompleted", System.Data.SqlDbType.DateTime, 0, "LastCompleted"), New System.Data.SqlClient.SqlParameter("@LastDuration", System.Data.SqlDbType.Float, 0, "LastDuration"), New System.Data.SqlClient.SqlParameter("@LastNumFiles", System.Data.SqlDbType.Int, 0, "LastNumFiles"), New System.Data.SqlClient.SqlParameter("@LastNumFilesScanned", System.Data.SqlDbType.Int, 0, "LastNumFilesScanned"), New System.Data.SqlClient.SqlParameter("@LastStarted", System.Data.SqlDbType.DateTime, 0, "LastStarted"), New System.Data.SqlClient.SqlParameter("@LoggingLevel", System.Data.SqlDbType.SmallInt, 0, "LoggingLevel"), New System.Data.SqlClient.SqlParameter("@LogPath", System.Data.SqlDbType.NVarChar, 0, "LogPath"), New System.Data.SqlClient.SqlParameter("@MaxErrorForScript", System.Data.SqlDbType.SmallInt, 0, "MaxErrorForScript"), New System.Data.SqlClient.SqlParameter("@Months", System.Data.SqlDbType.NVarChar, 0, "Months"), New System.Data.SqlClient.SqlParameter("@NextExecution", System.Data.SqlDbType.DateTime, 0, "NextExecution"), New System.Data.SqlClient.SqlParameter("@NextSchedExec", System.Data.SqlDbType.DateTime, 0, "NextSchedExec"), New System.Data.SqlClient.SqlParameter("@NextSecurityId", System.Data.SqlDbType.Int, 0, "NextSecurityId"), New System.Data.SqlClient.SqlParameter("@PriorityId", System.Data.SqlDbType.Int, 0, "PriorityId"), New System.Data.SqlClient.SqlParameter("@Repeat", System.Data.SqlDbType.TinyInt, 0, "Repeat"), New System.Data.SqlClient.SqlParameter("@RepeatInterval", System.Data.SqlDbType.Float, 0, "RepeatInterval"), New System.Data.SqlClient.SqlParameter("@RepeatUntil", System.Data.SqlDbType.Float, 0, "RepeatUntil"), New System.Data.SqlClient.SqlParameter("@RetryCount", System.Data.SqlDbType.SmallInt, 0, "RetryCount"), New System.Data.SqlClient.SqlParameter("@RetryWait", System.Data.SqlDbType.Float, 0, "RetryWait"), New System.Data.SqlClient.SqlParameter("@RunTime", System.Data.SqlDbType.Float, 0, "RunTime"), New System.Data.SqlClient.SqlParameter("@SchedInterval", System.Data.SqlDbType.TinyInt, 0, "SchedInterval"), New System.Data.SqlClient.SqlParameter("@SchedServer", System.Data.SqlDbType.NVarChar, 0, "SchedServer"), New System.Data.SqlClient.SqlParameter("@ScheduleId", System.Data.SqlDbType.Int, 0, "ScheduleId"), New System.Data.SqlClient.SqlParameter("@ScheduleName", System.Data.SqlDbType.NVarChar, 0, "ScheduleName"), New System.Data.SqlClient.SqlParameter("@SchedulerUsed", System.Data.SqlDbType.NVarChar, 0, "SchedulerUsed"), New System.Data.SqlClient.SqlParameter("@ScheduleType", System.Data.SqlDbType.TinyInt, 0, "ScheduleType"), New System.Data.SqlClient.SqlParameter("@ScriptOnFinish", System.Data.SqlDbType.NVarChar, 0, "ScriptOnFinish"), New System.Data.SqlClient.SqlParameter("@ScriptOnStart", System.Data.SqlDbType.NVarChar, 0, "ScriptOnStart"), New System.Data.SqlClient.SqlParameter("@ScriptWait", System.Data.SqlDbType.Float, 0, "ScriptWait"), New System.Data.SqlClient.SqlParameter("@StatsResetInterval", System.Data.SqlDbType.Float, 0, "StatsResetInterval"), New System.Data.SqlClient.SqlParameter("@Status", System.Data.SqlDbType.NVarChar, 0, "Status"), New System.Data.SqlClient.SqlParameter("@Terminate", System.Data.SqlDbType.DateTime, 0, "Terminate"), New System.Data.SqlClient.SqlParameter("@UserId", System.Data.SqlDbType.NVarChar, 0, "UserId"), New System.Data.SqlClient.SqlParameter("@Weekdays", System.Data.SqlDbType.NVarChar, 0, "Weekdays"), New System.Data.SqlClient.SqlParameter("@Weeks", System.Data.SqlDbType.NVarChar, 0, "Weeks")})
        '
        'SqlSelectCommand1
        '
        Me.SqlSelectCommand1.CommandText = "SELECT        *" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "FROM            Schedules"
        Me.SqlSelectCommand1.Connection = Me.SqlConnection1
        '
        'SqlUpdateCommand1
        '
        Me.SqlUpdateCommand1.CommandText = resources.GetString("SqlUpdateCommand1.CommandText")
        Me.SqlUpdateCommand1.Connection = Me.SqlConnection1
        Me.SqlUpdateCommand1.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@AlterDate", System.Data.SqlDbType.DateTime, 0, "AlterDate"), New System.Data.SqlClient.SqlParameter("@AlterUser", System.Data.SqlDbType.NVarChar, 0, "AlterUser"), New System.Data.SqlClient.SqlParameter("@BusyAgentId", System.Data.SqlDbType.NVarChar, 0, "BusyAgentId"), New System.Data.SqlClient.SqlParameter("@BusyMachine", System.Data.SqlDbType.NVarChar, 0, "BusyMachine"), New System.Data.SqlClient.SqlParameter("@BusyProcessId", System.Data.SqlDbType.Int, 0, "BusyProcessId"), New System.Data.SqlClient.SqlParameter("@Days", System.Data.SqlDbType.NVarChar, 0, "Days"), New System.Data.SqlClient.SqlParameter("@Description", System.Data.SqlDbType.NText, 0, "Description"), New System.Data.SqlClient.SqlParameter("@DesktopFolderId", System.Data.SqlDbType.Int, 0, "DesktopFolderId"), New System.Data.SqlClient.SqlParameter("@EventLogLevel", System.Data.SqlDbType.SmallInt, 0, "EventLogLevel"), New System.Data.SqlClient.SqlParameter("@ExecId", System.Data.SqlDbType.Int, 0, "ExecId"), New System.Data.SqlClient.SqlParameter("@FailCount", System.Data.SqlDbType.SmallInt, 0, "FailCount"), New System.Data.SqlClient.SqlParameter("@FilterFileSize", System.Data.SqlDbType.Money, 0, "FilterFileSize"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 0, "Flags"), New System.Data.SqlClient.SqlParameter("@JobKey", System.Data.SqlDbType.NVarChar, 0, "JobKey"), New System.Data.SqlClient.SqlParameter("@LastBytesPerSecond", System.Data.SqlDbType.Float, 0, "LastBytesPerSecond"), New System.Data.SqlClient.SqlParameter("@LastCompleted", System.Data.SqlDbType.DateTime, 0, "LastCompleted"), New System.Data.SqlClient.SqlParameter("@LastDuration", System.Data.SqlDbType.Float, 0, "LastDuration"), New System.Data.SqlClient.SqlParameter("@LastNumFiles", System.Data.SqlDbType.Int, 0, "LastNumFiles"), New System.Data.SqlClient.SqlParameter("@LastNumFilesScanned", System.Data.SqlDbType.Int, 0, "LastNumFilesScanned"), New System.Data.SqlClient.SqlParameter("@LastStarted", System.Data.SqlDbType.DateTime, 0, "LastStarted"), New System.Data.SqlClient.SqlParameter("@LoggingLevel", System.Data.SqlDbType.SmallInt, 0, "LoggingLevel"), New System.Data.SqlClient.SqlParameter("@LogPath", System.Data.SqlDbType.NVarChar, 0, "LogPath"), New System.Data.SqlClient.SqlParameter("@MaxErrorForScript", System.Data.SqlDbType.SmallInt, 0, "MaxErrorForScript"), New System.Data.SqlClient.SqlParameter("@Months", System.Data.SqlDbType.NVarChar, 0, "Months"), New System.Data.SqlClient.SqlParameter("@NextExecution", System.Data.SqlDbType.DateTime, 0, "NextExecution"), New System.Data.SqlClient.SqlParameter("@NextSchedExec", System.Data.SqlDbType.DateTime, 0, "NextSchedExec"), New System.Data.SqlClient.SqlParameter("@NextSecurityId", System.Data.SqlDbType.Int, 0, "NextSecurityId"), New System.Data.SqlClient.SqlParameter("@PriorityId", System.Data.SqlDbType.Int, 0, "PriorityId"), New System.Data.SqlClient.SqlParameter("@Repeat", System.Data.SqlDbType.TinyInt, 0, "Repeat"), New System.Data.SqlClient.SqlParameter("@RepeatInterval", System.Data.SqlDbType.Float, 0, "RepeatInterval"), New System.Data.SqlClient.SqlParameter("@RepeatUntil", System.Data.SqlDbType.Float, 0, "RepeatUntil"), New System.Data.SqlClient.SqlParameter("@RetryCount", System.Data.SqlDbType.SmallInt, 0, "RetryCount"), New System.Data.SqlClient.SqlParameter("@RetryWait", System.Data.SqlDbType.Float, 0, "RetryWait"), New System.Data.SqlClient.SqlParameter("@RunTime", System.Data.SqlDbType.Float, 0, "RunTime"), New System.Data.SqlClient.SqlParameter("@SchedInterval", System.Data.SqlDbType.TinyInt, 0, "SchedInterval"), New System.Data.SqlClient.SqlParameter("@SchedServer", System.Data.SqlDbType.NVarChar, 0, "SchedServer"), New System.Data.SqlClient.SqlParameter("@ScheduleId", System.Data.SqlDbType.Int, 0, "ScheduleId"), New System.Data.SqlClient.SqlParameter("@ScheduleName", System.Data.SqlDbType.NVarChar, 0, "ScheduleName"), New System.Data.SqlClient.SqlParameter("@SchedulerUsed", System.Data.SqlDbType.NVarChar, 0, "SchedulerUsed"), New System.Data.SqlClient.SqlParameter("@ScheduleType", System.Data.SqlDbType.TinyInt, 0, "ScheduleType"), New System.Data.SqlClient.SqlParameter("@ScriptOnFinish", System.Data.SqlDbType.NVarChar, 0, "ScriptOnFinish"), New System.Data.SqlClient.SqlParameter("@ScriptOnStart", System.Data.SqlDbType.NVarChar, 0, "ScriptOnStart"), New System.Data.SqlClient.SqlParameter("@ScriptWait", System.Data.SqlDbType.Float, 0, "ScriptWait"), New System.Data.SqlClient.SqlParameter("@StatsResetInterval", System.Data.SqlDbType.Float, 0, "StatsResetInterval"), New System.Data.SqlClient.SqlParameter("@Status", System.Data.SqlDbType.NVarChar, 0, "Status"), New System.Data.SqlClient.SqlParameter("@Terminate", System.Data.SqlDbType.DateTime, 0, "Terminate"), New System.Data.SqlClient.SqlParameter("@UserId", System.Data.SqlDbType.NVarChar, 0, "UserId"), New System.Data.SqlClient.SqlParameter("@Weekdays", System.Data.SqlDbType.NVarChar, 0, "Weekdays"), New System.Data.SqlClient.SqlParameter("@Weeks", System.Data.SqlDbType.NVarChar, 0, "Weeks"), New System.Data.SqlClient.SqlParameter("@Original_ScheduleId", System.Data.SqlDbType.Int, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "ScheduleId", System.Data.DataRowVersion.Original, Nothing)})
        '
        'FdaSQLRelationRoots
        '
        Me.FdaSQLRelationRoots.DeleteCommand = Me.SqlDeleteCommand3
        Me.FdaSQLRelationRoots.InsertCommand = Me.SqlInsertCommand3
        Me.FdaSQLRelationRoots.SelectCommand = Me.SqlSelectCommand3
        Me.FdaSQLRelationRoots.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "RelationRoots", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("AlterDate", "AlterDate"), New System.Data.Common.DataColumnMapping("AlterUser", "AlterUser"), New System.Data.Common.DataColumnMapping("BusyAgentId", "BusyAgentId"), New System.Data.Common.DataColumnMapping("BusyExecId", "BusyExecId"), New System.Data.Common.DataColumnMapping("BusyMachine", "BusyMachine"), New System.Data.Common.DataColumnMapping("BusyProcessId", "BusyProcessId"), New System.Data.Common.DataColumnMapping("BusyScheduleId", "BusyScheduleId"), New System.Data.Common.DataColumnMapping("Compression", "Compression"), New System.Data.Common.DataColumnMapping("DesktopFolderId", "DesktopFolderId"), New System.Data.Common.DataColumnMapping("Encryption", "Encryption"), New System.Data.Common.DataColumnMapping("Flags", "Flags"), New System.Data.Common.DataColumnMapping("IsLPJob", "IsLPJob"), New System.Data.Common.DataColumnMapping("LastBlocksize", "LastBlocksize"), New System.Data.Common.DataColumnMapping("LastBytesPerSecond", "LastBytesPerSecond"), New System.Data.Common.DataColumnMapping("LastCompleted", "LastCompleted"), New System.Data.Common.DataColumnMapping("LastDuration", "LastDuration"), New System.Data.Common.DataColumnMapping("LastExecuted", "LastExecuted"), New System.Data.Common.DataColumnMapping("LastFullScanDate", "LastFullScanDate"), New System.Data.Common.DataColumnMapping("LastFullScanDuration", "LastFullScanDuration"), New System.Data.Common.DataColumnMapping("LastFullScanFiles", "LastFullScanFiles"), New System.Data.Common.DataColumnMapping("LastNumFiles", "LastNumFiles"), New System.Data.Common.DataColumnMapping("LastNumScanned", "LastNumScanned"), New System.Data.Common.DataColumnMapping("LastScheduleId", "LastScheduleId"), New System.Data.Common.DataColumnMapping("MaxDeletesCancel", "MaxDeletesCancel"), New System.Data.Common.DataColumnMapping("MaxDeletesWarning", "MaxDeletesWarning"), New System.Data.Common.DataColumnMapping("NextFileId", "NextFileId"), New System.Data.Common.DataColumnMapping("NextNodeId", "NextNodeId"), New System.Data.Common.DataColumnMapping("NextSecurityId", "NextSecurityId"), New System.Data.Common.DataColumnMapping("PriorityId", "PriorityId"), New System.Data.Common.DataColumnMapping("RelationDesc", "RelationDesc"), New System.Data.Common.DataColumnMapping("RelationId", "RelationId"), New System.Data.Common.DataColumnMapping("RelationName", "RelationName"), New System.Data.Common.DataColumnMapping("RetryFileCount", "RetryFileCount"), New System.Data.Common.DataColumnMapping("RetryFileWait", "RetryFileWait"), New System.Data.Common.DataColumnMapping("ScanSecurDate", "ScanSecurDate"), New System.Data.Common.DataColumnMapping("SchedulerUsed", "SchedulerUsed"), New System.Data.Common.DataColumnMapping("UserId", "UserId")})})
        Me.FdaSQLRelationRoots.UpdateCommand = Me.SqlUpdateCommand3
        '
        'SqlDeleteCommand3
        '
        Me.SqlDeleteCommand3.CommandText = "DELETE FROM [RelationRoots] WHERE (([RelationId] = @Original_RelationId))"
        Me.SqlDeleteCommand3.Connection = Me.SqlConnection1
        Me.SqlDeleteCommand3.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@Original_RelationId", System.Data.SqlDbType.Int, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "RelationId", System.Data.DataRowVersion.Original, Nothing)})
        '
        'SqlInsertCommand3
        '
        Me.SqlInsertCommand3.CommandText = resources.GetString("SqlInsertCommand3.CommandText")
        Me.SqlInsertCommand3.Connection = Me.SqlConnection1
        Me.SqlInsertCommand3.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@AlterDate", System.Data.SqlDbType.DateTime, 0, "AlterDate"), New System.Data.SqlClient.SqlParameter("@AlterUser", System.Data.SqlDbType.NVarChar, 0, "AlterUser"), New System.Data.SqlClient.SqlParameter("@BusyAgentId", System.Data.SqlDbType.NVarChar, 0, "BusyAgentId"), New System.Data.SqlClient.SqlParameter("@BusyExecId", System.Data.SqlDbType.Int, 0, "BusyExecId"), New System.Data.SqlClient.SqlParameter("@BusyMachine", System.Data.SqlDbType.NVarChar, 0, "BusyMachine"), New System.Data.SqlClient.SqlParameter("@BusyProcessId", System.Data.SqlDbType.Int, 0, "BusyProcessId"), New System.Data.SqlClient.SqlParameter("@BusyScheduleId", System.Data.SqlDbType.Int, 0, "BusyScheduleId"), New System.Data.SqlClient.SqlParameter("@Compression", System.Data.SqlDbType.Int, 0, "Compression"), New System.Data.SqlClient.SqlParameter("@DesktopFolderId", System.Data.SqlDbType.Int, 0, "DesktopFolderId"), New System.Data.SqlClient.SqlParameter("@Encryption", System.Data.SqlDbType.Int, 0, "Encryption"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 0, "Flags"), New System.Data.SqlClient.SqlParameter("@IsLPJob", System.Data.SqlDbType.Bit, 0, "IsLPJob"), New System.Data.SqlClient.SqlParameter("@LastBlocksize", System.Data.SqlDbType.Int, 0, "LastBlocksize"), New System.Data.SqlClient.SqlParameter("@LastBytesPerSecond", System.Data.SqlDbType.Float, 0, "LastBytesPerSecond"), New System.Data.SqlClient.SqlParameter("@LastCompleted", System.Data.SqlDbType.DateTime, 0, "LastCompleted"), New System.Data.SqlClient.SqlParameter("@LastDuration", System.Data.SqlDbType.Float, 0, "LastDuration"), New System.Data.SqlClient.SqlParameter("@LastExecuted", System.Data.SqlDbType.DateTime, 0, "LastExecuted"), New System.Data.SqlClient.SqlParameter("@LastFullScanDate", System.Data.SqlDbType.DateTime, 0, "LastFullScanDate"), New System.Data.SqlClient.SqlParameter("@LastFullScanDuration", System.Data.SqlDbType.Float, 0, "LastFullScanDuration"), New System.Data.SqlClient.SqlParameter("@LastFullScanFiles", System.Data.SqlDbType.Int, 0, "LastFullScanFiles"), New System.Data.SqlClient.SqlParameter("@LastNumFiles", System.Data.SqlDbType.Int, 0, "LastNumFiles"), New System.Data.SqlClient.SqlParameter("@LastNumScanned", System.Data.SqlDbType.Int, 0, "LastNumScanned"), New System.Data.SqlClient.SqlParameter("@LastScheduleId", System.Data.SqlDbType.Int, 0, "LastScheduleId"), New System.Data.SqlClient.SqlParameter("@MaxDeletesCancel", System.Data.SqlDbType.Int, 0, "MaxDeletesCancel"), New System.Data.SqlClient.SqlParameter("@MaxDeletesWarning", System.Data.SqlDbType.Int, 0, "MaxDeletesWarning"), New System.Data.SqlClient.SqlParameter("@NextFileId", System.Data.SqlDbType.Int, 0, "NextFileId"), New System.Data.SqlClient.SqlParameter("@NextNodeId", System.Data.SqlDbType.Int, 0, "NextNodeId"), New System.Data.SqlClient.SqlParameter("@NextSecurityId", System.Data.SqlDbType.Int, 0, "NextSecurityId"), New System.Data.SqlClient.SqlParameter("@PriorityId", System.Data.SqlDbType.Int, 0, "PriorityId"), New System.Data.SqlClient.SqlParameter("@RelationDesc", System.Data.SqlDbType.NText, 0, "RelationDesc"), New System.Data.SqlClient.SqlParameter("@RelationId", System.Data.SqlDbType.Int, 0, "RelationId"), New System.Data.SqlClient.SqlParameter("@RelationName", System.Data.SqlDbType.NVarChar, 0, "RelationName"), New System.Data.SqlClient.SqlParameter("@RetryFileCount", System.Data.SqlDbType.SmallInt, 0, "RetryFileCount"), New System.Data.SqlClient.SqlParameter("@RetryFileWait", System.Data.SqlDbType.Float, 0, "RetryFileWait"), New System.Data.SqlClient.SqlParameter("@ScanSecurDate", System.Data.SqlDbType.DateTime, 0, "ScanSecurDate"), New System.Data.SqlClient.SqlParameter("@SchedulerUsed", System.Data.SqlDbType.NVarChar, 0, "SchedulerUsed"), New System.Data.SqlClient.SqlParameter("@UserId", System.Data.SqlDbType.NVarChar, 0, "UserId")})
        '
        'SqlSelectCommand3
        '
        Me.SqlSelectCommand3.CommandText = "SELECT        *" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "FROM            RelationRoots" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "ORDER BY" &
    " RelationName"
        Me.SqlSelectCommand3.Connection = Me.SqlConnection1
        '
        'SqlUpdateCommand3
        '
        Me.SqlUpdateCommand3.CommandText = resources.GetString("SqlUpdateCommand3.CommandText")
        Me.SqlUpdateCommand3.Connection = Me.SqlConnection1
        Me.SqlUpdateCommand3.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@AlterDate", System.Data.SqlDbType.DateTime, 0, "AlterDate"), New System.Data.SqlClient.SqlParameter("@AlterUser", System.Data.SqlDbType.NVarChar, 0, "AlterUser"), New System.Data.SqlClient.SqlParameter("@BusyAgentId", System.Data.SqlDbType.NVarChar, 0, "BusyAgentId"), New System.Data.SqlClient.SqlParameter("@BusyExecId", System.Data.SqlDbType.Int, 0, "BusyExecId"), New System.Data.SqlClient.SqlParameter("@BusyMachine", System.Data.SqlDbType.NVarChar, 0, "BusyMachine"), New System.Data.SqlClient.SqlParameter("@BusyProcessId", System.Data.SqlDbType.Int, 0, "BusyProcessId"), New System.Data.SqlClient.SqlParameter("@BusyScheduleId", System.Data.SqlDbType.Int, 0, "BusyScheduleId"), New System.Data.SqlClient.SqlParameter("@Compression", System.Data.SqlDbType.Int, 0, "Compression"), New System.Data.SqlClient.SqlParameter("@DesktopFolderId", System.Data.SqlDbType.Int, 0, "DesktopFolderId"), New System.Data.SqlClient.SqlParameter("@Encryption", System.Data.SqlDbType.Int, 0, "Encryption"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 0, "Flags"), New System.Data.SqlClient.SqlParameter("@IsLPJob", System.Data.SqlDbType.Bit, 0, "IsLPJob"), New System.Data.SqlClient.SqlParameter("@LastBlocksize", System.Data.SqlDbType.Int, 0, "LastBlocksize"), New System.Data.SqlClient.SqlParameter("@LastBytesPerSecond", System.Data.SqlDbType.Float, 0, "LastBytesPerSecond"), New System.Data.SqlClient.SqlParameter("@LastCompleted", System.Data.SqlDbType.DateTime, 0, "LastCompleted"), New System.Data.SqlClient.SqlParameter("@LastDuration", System.Data.SqlDbType.Float, 0, "LastDuration"), New System.Data.SqlClient.SqlParameter("@LastExecuted", System.Data.SqlDbType.DateTime, 0, "LastExecuted"), New System.Data.SqlClient.SqlParameter("@LastFullScanDate", System.Data.SqlDbType.DateTime, 0, "LastFullScanDate"), New System.Data.SqlClient.SqlParameter("@LastFullScanDuration", System.Data.SqlDbType.Float, 0, "LastFullScanDuration"), New System.Data.SqlClient.SqlParameter("@LastFullScanFiles", System.Data.SqlDbType.Int, 0, "LastFullScanFiles"), New System.Data.SqlClient.SqlParameter("@LastNumFiles", System.Data.SqlDbType.Int, 0, "LastNumFiles"), New System.Data.SqlClient.SqlParameter("@LastNumScanned", System.Data.SqlDbType.Int, 0, "LastNumScanned"), New System.Data.SqlClient.SqlParameter("@LastScheduleId", System.Data.SqlDbType.Int, 0, "LastScheduleId"), New System.Data.SqlClient.SqlParameter("@MaxDeletesCancel", System.Data.SqlDbType.Int, 0, "MaxDeletesCancel"), New System.Data.SqlClient.SqlParameter("@MaxDeletesWarning", System.Data.SqlDbType.Int, 0, "MaxDeletesWarning"), New System.Data.SqlClient.SqlParameter("@NextFileId", System.Data.SqlDbType.Int, 0, "NextFileId"), New System.Data.SqlClient.SqlParameter("@NextNodeId", System.Data.SqlDbType.Int, 0, "NextNodeId"), New System.Data.SqlClient.SqlParameter("@NextSecurityId", System.Data.SqlDbType.Int, 0, "NextSecurityId"), New System.Data.SqlClient.SqlParameter("@PriorityId", System.Data.SqlDbType.Int, 0, "PriorityId"), New System.Data.SqlClient.SqlParameter("@RelationDesc", System.Data.SqlDbType.NText, 0, "RelationDesc"), New System.Data.SqlClient.SqlParameter("@RelationId", System.Data.SqlDbType.Int, 0, "RelationId"), New System.Data.SqlClient.SqlParameter("@RelationName", System.Data.SqlDbType.NVarChar, 0, "RelationName"), New System.Data.SqlClient.SqlParameter("@RetryFileCount", System.Data.SqlDbType.SmallInt, 0, "RetryFileCount"), New System.Data.SqlClient.SqlParameter("@RetryFileWait", System.Data.SqlDbType.Float, 0, "RetryFileWait"), New System.Data.SqlClient.SqlParameter("@ScanSecurDate", System.Data.SqlDbType.DateTime, 0, "ScanSecurDate"), New System.Data.SqlClient.SqlParameter("@SchedulerUsed", System.Data.SqlDbType.NVarChar, 0, "SchedulerUsed"), New System.Data.SqlClient.SqlParameter("@UserId", System.Data.SqlDbType.NVarChar, 0, "UserId"), New System.Data.SqlClient.SqlParameter("@Original_RelationId", System.Data.SqlDbType.Int, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "RelationId", System.Data.DataRowVersion.Original, Nothing)})
        '
        'FdaSQLJobDefinitions
        '
        Me.FdaSQLJobDefinitions.DeleteCommand = Me.SqlDeleteCommand4
        Me.FdaSQLJobDefinitions.InsertCommand = Me.SqlInsertCommand4
        Me.FdaSQLJobDefinitions.SelectCommand = Me.SqlSelectCommand4
        Me.FdaSQLJobDefinitions.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "JobDefinitions", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("Flags", "Flags"), New System.Data.Common.DataColumnMapping("JobStep", "JobStep"), New System.Data.Common.DataColumnMapping("AlterDate", "AlterDate"), New System.Data.Common.DataColumnMapping("AlterUser", "AlterUser"), New System.Data.Common.DataColumnMapping("RelationId", "RelationId"), New System.Data.Common.DataColumnMapping("ScheduleId", "ScheduleId")})})
        Me.FdaSQLJobDefinitions.UpdateCommand = Me.SqlUpdateCommand4
        '
        'SqlDeleteCommand4
        '
        Me.SqlDeleteCommand4.CommandText = "DELETE FROM [JobDefinitions] WHERE (([JobStep] = @Original_JobStep) AND ([Schedu" &
    "leId] = @Original_ScheduleId))"
        Me.SqlDeleteCommand4.Connection = Me.SqlConnection1
        Me.SqlDeleteCommand4.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@Original_JobStep", System.Data.SqlDbType.SmallInt, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "JobStep", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_ScheduleId", System.Data.SqlDbType.Int, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "ScheduleId", System.Data.DataRowVersion.Original, Nothing)})
        '
        'SqlInsertCommand4
        '
        Me.SqlInsertCommand4.CommandText = "INSERT INTO [JobDefinitions] ([Flags], [JobStep], [AlterDate], [AlterUser], [Rel" &
    "ationId], [ScheduleId]) VALUES (@Flags, @JobStep, @AlterDate, @AlterUser, @Relat" &
    "ionId, @ScheduleId)"
        Me.SqlInsertCommand4.Connection = Me.SqlConnection1
        Me.SqlInsertCommand4.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 0, "Flags"), New System.Data.SqlClient.SqlParameter("@JobStep", System.Data.SqlDbType.SmallInt, 0, "JobStep"), New System.Data.SqlClient.SqlParameter("@AlterDate", System.Data.SqlDbType.DateTime, 0, "AlterDate"), New System.Data.SqlClient.SqlParameter("@AlterUser", System.Data.SqlDbType.NVarChar, 0, "AlterUser"), New System.Data.SqlClient.SqlParameter("@RelationId", System.Data.SqlDbType.Int, 0, "RelationId"), New System.Data.SqlClient.SqlParameter("@ScheduleId", System.Data.SqlDbType.Int, 0, "ScheduleId")})
        '
        'SqlSelectCommand4
        '
        Me.SqlSelectCommand4.CommandText = "SELECT Flags, JobStep, AlterDate, AlterUser, RelationId, ScheduleId FROM JobDefi" &
    "nitions ORDER BY ScheduleId"
        Me.SqlSelectCommand4.Connection = Me.SqlConnection1
        '
        'SqlUpdateCommand4
        '
        Me.SqlUpdateCommand4.CommandText = resources.GetString("SqlUpdateCommand4.CommandText")
        Me.SqlUpdateCommand4.Connection = Me.SqlConnection1
        Me.SqlUpdateCommand4.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 0, "Flags"), New System.Data.SqlClient.SqlParameter("@JobStep", System.Data.SqlDbType.SmallInt, 0, "JobStep"), New System.Data.SqlClient.SqlParameter("@AlterDate", System.Data.SqlDbType.DateTime, 0, "AlterDate"), New System.Data.SqlClient.SqlParameter("@AlterUser", System.Data.SqlDbType.NVarChar, 0, "AlterUser"), New System.Data.SqlClient.SqlParameter("@RelationId", System.Data.SqlDbType.Int, 0, "RelationId"), New System.Data.SqlClient.SqlParameter("@ScheduleId", System.Data.SqlDbType.Int, 0, "ScheduleId"), New System.Data.SqlClient.SqlParameter("@Original_JobStep", System.Data.SqlDbType.SmallInt, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "JobStep", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_ScheduleId", System.Data.SqlDbType.Int, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "ScheduleId", System.Data.DataRowVersion.Original, Nothing)})
        '
        'FdaSQLSecurity
        '
        Me.FdaSQLSecurity.DeleteCommand = Me.SqlDeleteCommand5
        Me.FdaSQLSecurity.InsertCommand = Me.SqlInsertCommand5
        Me.FdaSQLSecurity.SelectCommand = Me.SqlSelectCommand5
        Me.FdaSQLSecurity.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "Security", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("AlterDate", "AlterDate"), New System.Data.Common.DataColumnMapping("AlterUser", "AlterUser"), New System.Data.Common.DataColumnMapping("DesktopFolderId", "DesktopFolderId"), New System.Data.Common.DataColumnMapping("Flags", "Flags"), New System.Data.Common.DataColumnMapping("GroupName", "GroupName"), New System.Data.Common.DataColumnMapping("Permissions", "Permissions"), New System.Data.Common.DataColumnMapping("RelationId", "RelationId"), New System.Data.Common.DataColumnMapping("ScheduleId", "ScheduleId"), New System.Data.Common.DataColumnMapping("SecurityId", "SecurityId"), New System.Data.Common.DataColumnMapping("SID", "SID")})})
        Me.FdaSQLSecurity.UpdateCommand = Me.SqlUpdateCommand5
        '
        'SqlDeleteCommand5
        '
        Me.SqlDeleteCommand5.CommandText = resources.GetString("SqlDeleteCommand5.CommandText")
        Me.SqlDeleteCommand5.Connection = Me.SqlConnection1
        Me.SqlDeleteCommand5.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@Original_DesktopFolderId", System.Data.SqlDbType.Int, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "DesktopFolderId", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_RelationId", System.Data.SqlDbType.Int, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "RelationId", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_ScheduleId", System.Data.SqlDbType.Int, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "ScheduleId", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_SecurityId", System.Data.SqlDbType.Int, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "SecurityId", System.Data.DataRowVersion.Original, Nothing)})
        '
        'SqlInsertCommand5
        '
        Me.SqlInsertCommand5.CommandText = resources.GetString("SqlInsertCommand5.CommandText")
        Me.SqlInsertCommand5.Connection = Me.SqlConnection1
        Me.SqlInsertCommand5.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@AlterDate", System.Data.SqlDbType.DateTime, 0, "AlterDate"), New System.Data.SqlClient.SqlParameter("@AlterUser", System.Data.SqlDbType.NVarChar, 0, "AlterUser"), New System.Data.SqlClient.SqlParameter("@DesktopFolderId", System.Data.SqlDbType.Int, 0, "DesktopFolderId"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 0, "Flags"), New System.Data.SqlClient.SqlParameter("@GroupName", System.Data.SqlDbType.NVarChar, 0, "GroupName"), New System.Data.SqlClient.SqlParameter("@Permissions", System.Data.SqlDbType.Int, 0, "Permissions"), New System.Data.SqlClient.SqlParameter("@RelationId", System.Data.SqlDbType.Int, 0, "RelationId"), New System.Data.SqlClient.SqlParameter("@ScheduleId", System.Data.SqlDbType.Int, 0, "ScheduleId"), New System.Data.SqlClient.SqlParameter("@SecurityId", System.Data.SqlDbType.Int, 0, "SecurityId"), New System.Data.SqlClient.SqlParameter("@SID", System.Data.SqlDbType.NVarChar, 0, "SID")})
        '
        'SqlSelectCommand5
        '
        Me.SqlSelectCommand5.CommandText = "SELECT * FROM Security"
        Me.SqlSelectCommand5.Connection = Me.SqlConnection1
        '
        'SqlUpdateCommand5
        '
        Me.SqlUpdateCommand5.CommandText = resources.GetString("SqlUpdateCommand5.CommandText")
        Me.SqlUpdateCommand5.Connection = Me.SqlConnection1
        Me.SqlUpdateCommand5.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@AlterDate", System.Data.SqlDbType.DateTime, 0, "AlterDate"), New System.Data.SqlClient.SqlParameter("@AlterUser", System.Data.SqlDbType.NVarChar, 0, "AlterUser"), New System.Data.SqlClient.SqlParameter("@DesktopFolderId", System.Data.SqlDbType.Int, 0, "DesktopFolderId"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 0, "Flags"), New System.Data.SqlClient.SqlParameter("@GroupName", System.Data.SqlDbType.NVarChar, 0, "GroupName"), New System.Data.SqlClient.SqlParameter("@Permissions", System.Data.SqlDbType.Int, 0, "Permissions"), New System.Data.SqlClient.SqlParameter("@RelationId", System.Data.SqlDbType.Int, 0, "RelationId"), New System.Data.SqlClient.SqlParameter("@ScheduleId", System.Data.SqlDbType.Int, 0, "ScheduleId"), New System.Data.SqlClient.SqlParameter("@SecurityId", System.Data.SqlDbType.Int, 0, "SecurityId"), New System.Data.SqlClient.SqlParameter("@SID", System.Data.SqlDbType.NVarChar, 0, "SID"), New System.Data.SqlClient.SqlParameter("@Original_DesktopFolderId", System.Data.SqlDbType.Int, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "DesktopFolderId", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_RelationId", System.Data.SqlDbType.Int, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "RelationId", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_ScheduleId", System.Data.SqlDbType.Int, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "ScheduleId", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_SecurityId", System.Data.SqlDbType.Int, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "SecurityId", System.Data.DataRowVersion.Original, Nothing)})
        '
        'FdaSQLRootPaths
        '
        Me.FdaSQLRootPaths.DeleteCommand = Me.SqlDeleteCommand6
        Me.FdaSQLRootPaths.InsertCommand = Me.SqlInsertCommand6
        Me.FdaSQLRootPaths.SelectCommand = Me.SqlSelectCommand6
        Me.FdaSQLRootPaths.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "RootPaths", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("AgentId", "AgentId"), New System.Data.Common.DataColumnMapping("AlertDefnId", "AlertDefnId"), New System.Data.Common.DataColumnMapping("AlertFilter", "AlertFilter"), New System.Data.Common.DataColumnMapping("AlterDate", "AlterDate"), New System.Data.Common.DataColumnMapping("AlterUser", "AlterUser"), New System.Data.Common.DataColumnMapping("BackupRetention", "BackupRetention"), New System.Data.Common.DataColumnMapping("BackupRootPathId", "BackupRootPathId"), New System.Data.Common.DataColumnMapping("ConnectionName", "ConnectionName"), New System.Data.Common.DataColumnMapping("ConnectionName2", "ConnectionName2"), New System.Data.Common.DataColumnMapping("DateChecked", "DateChecked"), New System.Data.Common.DataColumnMapping("EnableMonitoring", "EnableMonitoring"), New System.Data.Common.DataColumnMapping("Flags", "Flags"), New System.Data.Common.DataColumnMapping("FtpProfileID", "FtpProfileID"), New System.Data.Common.DataColumnMapping("FtpRegister1", "FtpRegister1"), New System.Data.Common.DataColumnMapping("FtpRegister2", "FtpRegister2"), New System.Data.Common.DataColumnMapping("IsBackupRoot", "IsBackupRoot"), New System.Data.Common.DataColumnMapping("IsSource", "IsSource"), New System.Data.Common.DataColumnMapping("LastBackupPurgeDate", "LastBackupPurgeDate"), New System.Data.Common.DataColumnMapping("LastVolumeName", "LastVolumeName"), New System.Data.Common.DataColumnMapping("LastVolumeSerial", "LastVolumeSerial"), New System.Data.Common.DataColumnMapping("PriorityAdjust", "PriorityAdjust"), New System.Data.Common.DataColumnMapping("RelationId", "RelationId"), New System.Data.Common.DataColumnMapping("RootNumber", "RootNumber"), New System.Data.Common.DataColumnMapping("RootPath", "RootPath"), New System.Data.Common.DataColumnMapping("Security", "Security"), New System.Data.Common.DataColumnMapping("ServerId", "ServerId"), New System.Data.Common.DataColumnMapping("StorageType", "StorageType"), New System.Data.Common.DataColumnMapping("ZoneAdj", "ZoneAdj")})})
        Me.FdaSQLRootPaths.UpdateCommand = Me.SqlUpdateCommand6
        '
        'SqlDeleteCommand6
        '
        Me.SqlDeleteCommand6.CommandText = "DELETE FROM [RootPaths] WHERE (([RelationId] = @Original_RelationId) AND ([RootN" &
    "umber] = @Original_RootNumber))"
        Me.SqlDeleteCommand6.Connection = Me.SqlConnection2
        Me.SqlDeleteCommand6.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@Original_RelationId", System.Data.SqlDbType.Int, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "RelationId", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_RootNumber", System.Data.SqlDbType.SmallInt, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "RootNumber", System.Data.DataRowVersion.Original, Nothing)})
        '
        'SqlConnection2
        '
        Me.SqlConnection2.ConnectionString = "Data Source=.\SQLExpress;Initial Catalog=SureSync8;Integrated Security=True"
        Me.SqlConnection2.FireInfoMessageEventOnUserErrors = False
        '
        'SqlInsertCommand6
        '
        Me.SqlInsertCommand6.CommandText = resources.GetString("SqlInsertCommand6.CommandText")
        Me.SqlInsertCommand6.Connection = Me.SqlConnection2
        Me.SqlInsertCommand6.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@AgentId", System.Data.SqlDbType.Int, 0, "AgentId"), New System.Data.SqlClient.SqlParameter("@AlertDefnId", System.Data.SqlDbType.NVarChar, 0, "AlertDefnId"), New System.Data.SqlClient.SqlParameter("@AlertFilter", System.Data.SqlDbType.Int, 0, "AlertFilter"), New System.Data.SqlClient.SqlParameter("@AlterDate", System.Data.SqlDbType.DateTime, 0, "AlterDate"), New System.Data.SqlClient.SqlParameter("@AlterUser", System.Data.SqlDbType.NVarChar, 0, "AlterUser"), New System.Data.SqlClient.SqlParameter("@BackupRetention", System.Data.SqlDbType.Int, 0, "BackupRetention"), New System.Data.SqlClient.SqlParameter("@BackupRootPathId", System.Data.SqlDbType.Int, 0, "BackupRootPathId"), New System.Data.SqlClient.SqlParameter("@ConnectionName", System.Data.SqlDbType.NVarChar, 0, "ConnectionName"), New System.Data.SqlClient.SqlParameter("@ConnectionName2", System.Data.SqlDbType.NVarChar, 0, "ConnectionName2"), New System.Data.SqlClient.SqlParameter("@DateChecked", System.Data.SqlDbType.DateTime, 0, "DateChecked"), New System.Data.SqlClient.SqlParameter("@EnableMonitoring", System.Data.SqlDbType.Bit, 0, "EnableMonitoring"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 0, "Flags"), New System.Data.SqlClient.SqlParameter("@FtpProfileID", System.Data.SqlDbType.Int, 0, "FtpProfileID"), New System.Data.SqlClient.SqlParameter("@FtpRegister1", System.Data.SqlDbType.NText, 0, "FtpRegister1"), New System.Data.SqlClient.SqlParameter("@FtpRegister2", System.Data.SqlDbType.NText, 0, "FtpRegister2"), New System.Data.SqlClient.SqlParameter("@IsBackupRoot", System.Data.SqlDbType.Bit, 0, "IsBackupRoot"), New System.Data.SqlClient.SqlParameter("@IsSource", System.Data.SqlDbType.Bit, 0, "IsSource"), New System.Data.SqlClient.SqlParameter("@LastBackupPurgeDate", System.Data.SqlDbType.DateTime, 0, "LastBackupPurgeDate"), New System.Data.SqlClient.SqlParameter("@LastVolumeName", System.Data.SqlDbType.NVarChar, 0, "LastVolumeName"), New System.Data.SqlClient.SqlParameter("@LastVolumeSerial", System.Data.SqlDbType.Int, 0, "LastVolumeSerial"), New System.Data.SqlClient.SqlParameter("@PriorityAdjust", System.Data.SqlDbType.SmallInt, 0, "PriorityAdjust"), New System.Data.SqlClient.SqlParameter("@RelationId", System.Data.SqlDbType.Int, 0, "RelationId"), New System.Data.SqlClient.SqlParameter("@RootNumber", System.Data.SqlDbType.SmallInt, 0, "RootNumber"), New System.Data.SqlClient.SqlParameter("@RootPath", System.Data.SqlDbType.NVarChar, 0, "RootPath"), New System.Data.SqlClient.SqlParameter("@Security", System.Data.SqlDbType.Int, 0, "Security"), New System.Data.SqlClient.SqlParameter("@ServerId", System.Data.SqlDbType.Int, 0, "ServerId"), New System.Data.SqlClient.SqlParameter("@StorageType", System.Data.SqlDbType.SmallInt, 0, "StorageType"), New System.Data.SqlClient.SqlParameter("@ZoneAdj", System.Data.SqlDbType.SmallInt, 0, "ZoneAdj")})
        '
        'SqlSelectCommand6
        '
        Me.SqlSelectCommand6.CommandText = "SELECT * FROM RootPaths"
        Me.SqlSelectCommand6.Connection = Me.SqlConnection2
        '
        'SqlUpdateCommand6
        '
        Me.SqlUpdateCommand6.CommandText = resources.GetString("SqlUpdateCommand6.CommandText")
        Me.SqlUpdateCommand6.Connection = Me.SqlConnection2
        Me.SqlUpdateCommand6.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@AgentId", System.Data.SqlDbType.Int, 0, "AgentId"), New System.Data.SqlClient.SqlParameter("@AlertDefnId", System.Data.SqlDbType.NVarChar, 0, "AlertDefnId"), New System.Data.SqlClient.SqlParameter("@AlertFilter", System.Data.SqlDbType.Int, 0, "AlertFilter"), New System.Data.SqlClient.SqlParameter("@AlterDate", System.Data.SqlDbType.DateTime, 0, "AlterDate"), New System.Data.SqlClient.SqlParameter("@AlterUser", System.Data.SqlDbType.NVarChar, 0, "AlterUser"), New System.Data.SqlClient.SqlParameter("@BackupRetention", System.Data.SqlDbType.Int, 0, "BackupRetention"), New System.Data.SqlClient.SqlParameter("@BackupRootPathId", System.Data.SqlDbType.Int, 0, "BackupRootPathId"), New System.Data.SqlClient.SqlParameter("@ConnectionName", System.Data.SqlDbType.NVarChar, 0, "ConnectionName"), New System.Data.SqlClient.SqlParameter("@ConnectionName2", System.Data.SqlDbType.NVarChar, 0, "ConnectionName2"), New System.Data.SqlClient.SqlParameter("@DateChecked", System.Data.SqlDbType.DateTime, 0, "DateChecked"), New System.Data.SqlClient.SqlParameter("@EnableMonitoring", System.Data.SqlDbType.Bit, 0, "EnableMonitoring"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 0, "Flags"), New System.Data.SqlClient.SqlParameter("@FtpProfileID", System.Data.SqlDbType.Int, 0, "FtpProfileID"), New System.Data.SqlClient.SqlParameter("@FtpRegister1", System.Data.SqlDbType.NText, 0, "FtpRegister1"), New System.Data.SqlClient.SqlParameter("@FtpRegister2", System.Data.SqlDbType.NText, 0, "FtpRegister2"), New System.Data.SqlClient.SqlParameter("@IsBackupRoot", System.Data.SqlDbType.Bit, 0, "IsBackupRoot"), New System.Data.SqlClient.SqlParameter("@IsSource", System.Data.SqlDbType.Bit, 0, "IsSource"), New System.Data.SqlClient.SqlParameter("@LastBackupPurgeDate", System.Data.SqlDbType.DateTime, 0, "LastBackupPurgeDate"), New System.Data.SqlClient.SqlParameter("@LastVolumeName", System.Data.SqlDbType.NVarChar, 0, "LastVolumeName"), New System.Data.SqlClient.SqlParameter("@LastVolumeSerial", System.Data.SqlDbType.Int, 0, "LastVolumeSerial"), New System.Data.SqlClient.SqlParameter("@PriorityAdjust", System.Data.SqlDbType.SmallInt, 0, "PriorityAdjust"), New System.Data.SqlClient.SqlParameter("@RelationId", System.Data.SqlDbType.Int, 0, "RelationId"), New System.Data.SqlClient.SqlParameter("@RootNumber", System.Data.SqlDbType.SmallInt, 0, "RootNumber"), New System.Data.SqlClient.SqlParameter("@RootPath", System.Data.SqlDbType.NVarChar, 0, "RootPath"), New System.Data.SqlClient.SqlParameter("@Security", System.Data.SqlDbType.Int, 0, "Security"), New System.Data.SqlClient.SqlParameter("@ServerId", System.Data.SqlDbType.Int, 0, "ServerId"), New System.Data.SqlClient.SqlParameter("@StorageType", System.Data.SqlDbType.SmallInt, 0, "StorageType"), New System.Data.SqlClient.SqlParameter("@ZoneAdj", System.Data.SqlDbType.SmallInt, 0, "ZoneAdj"), New System.Data.SqlClient.SqlParameter("@Original_RelationId", System.Data.SqlDbType.Int, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "RelationId", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_RootNumber", System.Data.SqlDbType.SmallInt, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "RootNumber", System.Data.DataRowVersion.Original, Nothing)})
        '
        'FdaSQLPriorityDefinitions
        '
        Me.FdaSQLPriorityDefinitions.DeleteCommand = Me.SqlCommand1
        Me.FdaSQLPriorityDefinitions.InsertCommand = Me.SqlCommand2
        Me.FdaSQLPriorityDefinitions.SelectCommand = Me.SqlCommand3
        Me.FdaSQLPriorityDefinitions.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "PriorityDefinitions", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("AlterDate", "AlterDate"), New System.Data.Common.DataColumnMapping("AlterUser", "AlterUser"), New System.Data.Common.DataColumnMapping("DelayVariation", "DelayVariation"), New System.Data.Common.DataColumnMapping("EventDelay", "EventDelay"), New System.Data.Common.DataColumnMapping("Flags", "Flags"), New System.Data.Common.DataColumnMapping("Latency", "Latency"), New System.Data.Common.DataColumnMapping("MaxNetLoad", "MaxNetLoad"), New System.Data.Common.DataColumnMapping("MaxSduSize", "MaxSduSize"), New System.Data.Common.DataColumnMapping("MinPolicedSize", "MinPolicedSize"), New System.Data.Common.DataColumnMapping("NumThreads", "NumThreads"), New System.Data.Common.DataColumnMapping("PeakBandwidth", "PeakBandwidth"), New System.Data.Common.DataColumnMapping("PriorityId", "PriorityId"), New System.Data.Common.DataColumnMapping("PriorityName", "PriorityName"), New System.Data.Common.DataColumnMapping("ServiceType", "ServiceType"), New System.Data.Common.DataColumnMapping("TaskPriority", "TaskPriority"), New System.Data.Common.DataColumnMapping("TokenBucketSize", "TokenBucketSize"), New System.Data.Common.DataColumnMapping("TokenRate", "TokenRate"), New System.Data.Common.DataColumnMapping("UseQOS", "UseQOS")})})
        Me.FdaSQLPriorityDefinitions.UpdateCommand = Me.SqlCommand4
        '
        'SqlCommand1
        '
        Me.SqlCommand1.CommandText = "DELETE FROM [PriorityDefinitions] WHERE (([PriorityId] = @Original_PriorityId))"
        Me.SqlCommand1.Connection = Me.SqlConnection1
        Me.SqlCommand1.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@Original_PriorityId", System.Data.SqlDbType.Int, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "PriorityId", System.Data.DataRowVersion.Original, Nothing)})
        '
        'SqlCommand2
        '
        Me.SqlCommand2.CommandText = resources.GetString("SqlCommand2.CommandText")
        Me.SqlCommand2.Connection = Me.SqlConnection1
        Me.SqlCommand2.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@AlterDate", System.Data.SqlDbType.DateTime, 0, "AlterDate"), New System.Data.SqlClient.SqlParameter("@AlterUser", System.Data.SqlDbType.NVarChar, 0, "AlterUser"), New System.Data.SqlClient.SqlParameter("@DelayVariation", System.Data.SqlDbType.Int, 0, "DelayVariation"), New System.Data.SqlClient.SqlParameter("@EventDelay", System.Data.SqlDbType.Float, 0, "EventDelay"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 0, "Flags"), New System.Data.SqlClient.SqlParameter("@Latency", System.Data.SqlDbType.Int, 0, "Latency"), New System.Data.SqlClient.SqlParameter("@MaxNetLoad", System.Data.SqlDbType.TinyInt, 0, "MaxNetLoad"), New System.Data.SqlClient.SqlParameter("@MaxSduSize", System.Data.SqlDbType.Int, 0, "MaxSduSize"), New System.Data.SqlClient.SqlParameter("@MinPolicedSize", System.Data.SqlDbType.Int, 0, "MinPolicedSize"), New System.Data.SqlClient.SqlParameter("@NumThreads", System.Data.SqlDbType.Int, 0, "NumThreads"), New System.Data.SqlClient.SqlParameter("@PeakBandwidth", System.Data.SqlDbType.Int, 0, "PeakBandwidth"), New System.Data.SqlClient.SqlParameter("@PriorityId", System.Data.SqlDbType.Int, 0, "PriorityId"), New System.Data.SqlClient.SqlParameter("@PriorityName", System.Data.SqlDbType.NVarChar, 0, "PriorityName"), New System.Data.SqlClient.SqlParameter("@ServiceType", System.Data.SqlDbType.Int, 0, "ServiceType"), New System.Data.SqlClient.SqlParameter("@TaskPriority", System.Data.SqlDbType.Int, 0, "TaskPriority"), New System.Data.SqlClient.SqlParameter("@TokenBucketSize", System.Data.SqlDbType.Int, 0, "TokenBucketSize"), New System.Data.SqlClient.SqlParameter("@TokenRate", System.Data.SqlDbType.Int, 0, "TokenRate"), New System.Data.SqlClient.SqlParameter("@UseQOS", System.Data.SqlDbType.Bit, 0, "UseQOS")})
        '
        'SqlCommand3
        '
        Me.SqlCommand3.CommandText = "SELECT        *" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "FROM            PriorityDefinitions" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "ORDER BY Pri" &
    "orityName"
        Me.SqlCommand3.Connection = Me.SqlConnection1
        '
        'SqlCommand4
        '
        Me.SqlCommand4.CommandText = resources.GetString("SqlCommand4.CommandText")
        Me.SqlCommand4.Connection = Me.SqlConnection1
        Me.SqlCommand4.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@AlterDate", System.Data.SqlDbType.DateTime, 0, "AlterDate"), New System.Data.SqlClient.SqlParameter("@AlterUser", System.Data.SqlDbType.NVarChar, 0, "AlterUser"), New System.Data.SqlClient.SqlParameter("@DelayVariation", System.Data.SqlDbType.Int, 0, "DelayVariation"), New System.Data.SqlClient.SqlParameter("@EventDelay", System.Data.SqlDbType.Float, 0, "EventDelay"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 0, "Flags"), New System.Data.SqlClient.SqlParameter("@Latency", System.Data.SqlDbType.Int, 0, "Latency"), New System.Data.SqlClient.SqlParameter("@MaxNetLoad", System.Data.SqlDbType.TinyInt, 0, "MaxNetLoad"), New System.Data.SqlClient.SqlParameter("@MaxSduSize", System.Data.SqlDbType.Int, 0, "MaxSduSize"), New System.Data.SqlClient.SqlParameter("@MinPolicedSize", System.Data.SqlDbType.Int, 0, "MinPolicedSize"), New System.Data.SqlClient.SqlParameter("@NumThreads", System.Data.SqlDbType.Int, 0, "NumThreads"), New System.Data.SqlClient.SqlParameter("@PeakBandwidth", System.Data.SqlDbType.Int, 0, "PeakBandwidth"), New System.Data.SqlClient.SqlParameter("@PriorityId", System.Data.SqlDbType.Int, 0, "PriorityId"), New System.Data.SqlClient.SqlParameter("@PriorityName", System.Data.SqlDbType.NVarChar, 0, "PriorityName"), New System.Data.SqlClient.SqlParameter("@ServiceType", System.Data.SqlDbType.Int, 0, "ServiceType"), New System.Data.SqlClient.SqlParameter("@TaskPriority", System.Data.SqlDbType.Int, 0, "TaskPriority"), New System.Data.SqlClient.SqlParameter("@TokenBucketSize", System.Data.SqlDbType.Int, 0, "TokenBucketSize"), New System.Data.SqlClient.SqlParameter("@TokenRate", System.Data.SqlDbType.Int, 0, "TokenRate"), New System.Data.SqlClient.SqlParameter("@UseQOS", System.Data.SqlDbType.Bit, 0, "UseQOS"), New System.Data.SqlClient.SqlParameter("@Original_PriorityId", System.Data.SqlDbType.Int, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "PriorityId", System.Data.DataRowVersion.Original, Nothing)})
        '
        'FdaSQLRelationRulePaths
        '
        Me.FdaSQLRelationRulePaths.DeleteCommand = Me.SqlDeleteCommand10
        Me.FdaSQLRelationRulePaths.InsertCommand = Me.SqlInsertCommand10
        Me.FdaSQLRelationRulePaths.SelectCommand = Me.SqlSelectCommand10
        Me.FdaSQLRelationRulePaths.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "RelationRulePaths", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("Action", "Action"), New System.Data.Common.DataColumnMapping("AlterDate", "AlterDate"), New System.Data.Common.DataColumnMapping("AlterUser", "AlterUser"), New System.Data.Common.DataColumnMapping("Flags", "Flags"), New System.Data.Common.DataColumnMapping("RelationId", "RelationId"), New System.Data.Common.DataColumnMapping("RootNumber", "RootNumber"), New System.Data.Common.DataColumnMapping("RuleNumber", "RuleNumber")})})
        Me.FdaSQLRelationRulePaths.UpdateCommand = Me.SqlUpdateCommand10
        '
        'SqlDeleteCommand10
        '
        Me.SqlDeleteCommand10.CommandText = "DELETE FROM [RelationRulePaths] WHERE (([RelationId] = @Original_RelationId) AN" &
    "D ([RootNumber] = @Original_RootNumber) AND ([RuleNumber] = @Original_RuleNumber" &
    "))"
        Me.SqlDeleteCommand10.Connection = Me.SqlConnection1
        Me.SqlDeleteCommand10.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@Original_RelationId", System.Data.SqlDbType.Int, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "RelationId", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_RootNumber", System.Data.SqlDbType.SmallInt, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "RootNumber", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_RuleNumber", System.Data.SqlDbType.SmallInt, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "RuleNumber", System.Data.DataRowVersion.Original, Nothing)})
        '
        'SqlInsertCommand10
        '
        Me.SqlInsertCommand10.CommandText = resources.GetString("SqlInsertCommand10.CommandText")
        Me.SqlInsertCommand10.Connection = Me.SqlConnection1
        Me.SqlInsertCommand10.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@Action", System.Data.SqlDbType.TinyInt, 0, "Action"), New System.Data.SqlClient.SqlParameter("@AlterDate", System.Data.SqlDbType.DateTime, 0, "AlterDate"), New System.Data.SqlClient.SqlParameter("@AlterUser", System.Data.SqlDbType.NVarChar, 0, "AlterUser"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 0, "Flags"), New System.Data.SqlClient.SqlParameter("@RelationId", System.Data.SqlDbType.Int, 0, "RelationId"), New System.Data.SqlClient.SqlParameter("@RootNumber", System.Data.SqlDbType.SmallInt, 0, "RootNumber"), New System.Data.SqlClient.SqlParameter("@RuleNumber", System.Data.SqlDbType.SmallInt, 0, "RuleNumber")})
        '
        'SqlSelectCommand10
        '
        Me.SqlSelectCommand10.CommandText = "SELECT * FROM RelationRulePaths"
        Me.SqlSelectCommand10.Connection = Me.SqlConnection1
        '
        'SqlUpdateCommand10
        '
        Me.SqlUpdateCommand10.CommandText = resources.GetString("SqlUpdateCommand10.CommandText")
        Me.SqlUpdateCommand10.Connection = Me.SqlConnection1
        Me.SqlUpdateCommand10.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@Action", System.Data.SqlDbType.TinyInt, 0, "Action"), New System.Data.SqlClient.SqlParameter("@AlterDate", System.Data.SqlDbType.DateTime, 0, "AlterDate"), New System.Data.SqlClient.SqlParameter("@AlterUser", System.Data.SqlDbType.NVarChar, 0, "AlterUser"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 0, "Flags"), New System.Data.SqlClient.SqlParameter("@RelationId", System.Data.SqlDbType.Int, 0, "RelationId"), New System.Data.SqlClient.SqlParameter("@RootNumber", System.Data.SqlDbType.SmallInt, 0, "RootNumber"), New System.Data.SqlClient.SqlParameter("@RuleNumber", System.Data.SqlDbType.SmallInt, 0, "RuleNumber"), New System.Data.SqlClient.SqlParameter("@Original_RelationId", System.Data.SqlDbType.Int, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "RelationId", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_RootNumber", System.Data.SqlDbType.SmallInt, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "RootNumber", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_RuleNumber", System.Data.SqlDbType.SmallInt, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "RuleNumber", System.Data.DataRowVersion.Original, Nothing)})
        '
        'FdaSQLRelationRules
        '
        Me.FdaSQLRelationRules.DeleteCommand = Me.SqlDeleteCommand9
        Me.FdaSQLRelationRules.InsertCommand = Me.SqlInsertCommand9
        Me.FdaSQLRelationRules.SelectCommand = Me.SqlSelectCommand9
        Me.FdaSQLRelationRules.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "RelationRules", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("AlterDate", "AlterDate"), New System.Data.Common.DataColumnMapping("AlterUser", "AlterUser"), New System.Data.Common.DataColumnMapping("ArchiveRuleId", "ArchiveRuleId"), New System.Data.Common.DataColumnMapping("DateHigh", "DateHigh"), New System.Data.Common.DataColumnMapping("DateLow", "DateLow"), New System.Data.Common.DataColumnMapping("DateRelative", "DateRelative"), New System.Data.Common.DataColumnMapping("DeleteFileSize", "DeleteFileSize"), New System.Data.Common.DataColumnMapping("DoSubs", "DoSubs"), New System.Data.Common.DataColumnMapping("ExcludeAttr", "ExcludeAttr"), New System.Data.Common.DataColumnMapping("FileMask", "FileMask"), New System.Data.Common.DataColumnMapping("FilterFileSize", "FilterFileSize"), New System.Data.Common.DataColumnMapping("Flags", "Flags"), New System.Data.Common.DataColumnMapping("Flags2", "Flags2"), New System.Data.Common.DataColumnMapping("FolderExcludeAttr", "FolderExcludeAttr"), New System.Data.Common.DataColumnMapping("FolderForceAttrOff", "FolderForceAttrOff"), New System.Data.Common.DataColumnMapping("FolderForceAttrOn", "FolderForceAttrOn"), New System.Data.Common.DataColumnMapping("FolderIncludeAttr", "FolderIncludeAttr"), New System.Data.Common.DataColumnMapping("ForceAttrOff", "ForceAttrOff"), New System.Data.Common.DataColumnMapping("ForceAttrOn", "ForceAttrOn"), New System.Data.Common.DataColumnMapping("IncludeAttr", "IncludeAttr"), New System.Data.Common.DataColumnMapping("Method", "Method"), New System.Data.Common.DataColumnMapping("MigratedUserPassword", "MigratedUserPassword"), New System.Data.Common.DataColumnMapping("NewGroupName", "NewGroupName"), New System.Data.Common.DataColumnMapping("NewShareName", "NewShareName"), New System.Data.Common.DataColumnMapping("NewUserName", "NewUserName"), New System.Data.Common.DataColumnMapping("PriorityAdjust", "PriorityAdjust"), New System.Data.Common.DataColumnMapping("RelationId", "RelationId"), New System.Data.Common.DataColumnMapping("RestoreDate", "RestoreDate"), New System.Data.Common.DataColumnMapping("RetryBusyCount", "RetryBusyCount"), New System.Data.Common.DataColumnMapping("RetryBusyWait", "RetryBusyWait"), New System.Data.Common.DataColumnMapping("RuleNumber", "RuleNumber"), New System.Data.Common.DataColumnMapping("SaveHistory", "SaveHistory"), New System.Data.Common.DataColumnMapping("SubDir", "SubDir")})})
        Me.FdaSQLRelationRules.UpdateCommand = Me.SqlUpdateCommand9
        '
        'SqlDeleteCommand9
        '
        Me.SqlDeleteCommand9.CommandText = "DELETE FROM [RelationRules] WHERE (([RelationId] = @Original_RelationId) AND ([R" &
    "uleNumber] = @Original_RuleNumber))"
        Me.SqlDeleteCommand9.Connection = Me.SqlConnection1
        Me.SqlDeleteCommand9.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@Original_RelationId", System.Data.SqlDbType.Int, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "RelationId", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_RuleNumber", System.Data.SqlDbType.SmallInt, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "RuleNumber", System.Data.DataRowVersion.Original, Nothing)})
        '
        'SqlInsertCommand9
        '
        Me.SqlInsertCommand9.CommandText = resources.GetString("SqlInsertCommand9.CommandText")
        Me.SqlInsertCommand9.Connection = Me.SqlConnection1
        Me.SqlInsertCommand9.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@AlterDate", System.Data.SqlDbType.DateTime, 0, "AlterDate"), New System.Data.SqlClient.SqlParameter("@AlterUser", System.Data.SqlDbType.NVarChar, 0, "AlterUser"), New System.Data.SqlClient.SqlParameter("@ArchiveRuleId", System.Data.SqlDbType.Int, 0, "ArchiveRuleId"), New System.Data.SqlClient.SqlParameter("@DateHigh", System.Data.SqlDbType.DateTime, 0, "DateHigh"), New System.Data.SqlClient.SqlParameter("@DateLow", System.Data.SqlDbType.DateTime, 0, "DateLow"), New System.Data.SqlClient.SqlParameter("@DateRelative", System.Data.SqlDbType.Bit, 0, "DateRelative"), New System.Data.SqlClient.SqlParameter("@DeleteFileSize", System.Data.SqlDbType.Money, 0, "DeleteFileSize"), New System.Data.SqlClient.SqlParameter("@DoSubs", System.Data.SqlDbType.Bit, 0, "DoSubs"), New System.Data.SqlClient.SqlParameter("@ExcludeAttr", System.Data.SqlDbType.Int, 0, "ExcludeAttr"), New System.Data.SqlClient.SqlParameter("@FileMask", System.Data.SqlDbType.NText, 0, "FileMask"), New System.Data.SqlClient.SqlParameter("@FilterFileSize", System.Data.SqlDbType.Money, 0, "FilterFileSize"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 0, "Flags"), New System.Data.SqlClient.SqlParameter("@Flags2", System.Data.SqlDbType.Int, 0, "Flags2"), New System.Data.SqlClient.SqlParameter("@FolderExcludeAttr", System.Data.SqlDbType.Int, 0, "FolderExcludeAttr"), New System.Data.SqlClient.SqlParameter("@FolderForceAttrOff", System.Data.SqlDbType.Int, 0, "FolderForceAttrOff"), New System.Data.SqlClient.SqlParameter("@FolderForceAttrOn", System.Data.SqlDbType.Int, 0, "FolderForceAttrOn"), New System.Data.SqlClient.SqlParameter("@FolderIncludeAttr", System.Data.SqlDbType.Int, 0, "FolderIncludeAttr"), New System.Data.SqlClient.SqlParameter("@ForceAttrOff", System.Data.SqlDbType.Int, 0, "ForceAttrOff"), New System.Data.SqlClient.SqlParameter("@ForceAttrOn", System.Data.SqlDbType.Int, 0, "ForceAttrOn"), New System.Data.SqlClient.SqlParameter("@IncludeAttr", System.Data.SqlDbType.Int, 0, "IncludeAttr"), New System.Data.SqlClient.SqlParameter("@Method", System.Data.SqlDbType.SmallInt, 0, "Method"), New System.Data.SqlClient.SqlParameter("@MigratedUserPassword", System.Data.SqlDbType.NVarChar, 0, "MigratedUserPassword"), New System.Data.SqlClient.SqlParameter("@NewGroupName", System.Data.SqlDbType.NVarChar, 0, "NewGroupName"), New System.Data.SqlClient.SqlParameter("@NewShareName", System.Data.SqlDbType.NVarChar, 0, "NewShareName"), New System.Data.SqlClient.SqlParameter("@NewUserName", System.Data.SqlDbType.NVarChar, 0, "NewUserName"), New System.Data.SqlClient.SqlParameter("@PriorityAdjust", System.Data.SqlDbType.SmallInt, 0, "PriorityAdjust"), New System.Data.SqlClient.SqlParameter("@RelationId", System.Data.SqlDbType.Int, 0, "RelationId"), New System.Data.SqlClient.SqlParameter("@RestoreDate", System.Data.SqlDbType.DateTime, 0, "RestoreDate"), New System.Data.SqlClient.SqlParameter("@RetryBusyCount", System.Data.SqlDbType.SmallInt, 0, "RetryBusyCount"), New System.Data.SqlClient.SqlParameter("@RetryBusyWait", System.Data.SqlDbType.Float, 0, "RetryBusyWait"), New System.Data.SqlClient.SqlParameter("@RuleNumber", System.Data.SqlDbType.SmallInt, 0, "RuleNumber"), New System.Data.SqlClient.SqlParameter("@SaveHistory", System.Data.SqlDbType.Bit, 0, "SaveHistory"), New System.Data.SqlClient.SqlParameter("@SubDir", System.Data.SqlDbType.NText, 0, "SubDir")})
        '
        'SqlSelectCommand9
        '
        Me.SqlSelectCommand9.CommandText = "SELECT     *" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "FROM         RelationRules" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "ORDER BY RelationI" &
    "d, RuleNumber"
        Me.SqlSelectCommand9.Connection = Me.SqlConnection1
        '
        'SqlUpdateCommand9
        '
        Me.SqlUpdateCommand9.CommandText = resources.GetString("SqlUpdateCommand9.CommandText")
        Me.SqlUpdateCommand9.Connection = Me.SqlConnection1
        Me.SqlUpdateCommand9.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@AlterDate", System.Data.SqlDbType.DateTime, 0, "AlterDate"), New System.Data.SqlClient.SqlParameter("@AlterUser", System.Data.SqlDbType.NVarChar, 0, "AlterUser"), New System.Data.SqlClient.SqlParameter("@ArchiveRuleId", System.Data.SqlDbType.Int, 0, "ArchiveRuleId"), New System.Data.SqlClient.SqlParameter("@DateHigh", System.Data.SqlDbType.DateTime, 0, "DateHigh"), New System.Data.SqlClient.SqlParameter("@DateLow", System.Data.SqlDbType.DateTime, 0, "DateLow"), New System.Data.SqlClient.SqlParameter("@DateRelative", System.Data.SqlDbType.Bit, 0, "DateRelative"), New System.Data.SqlClient.SqlParameter("@DeleteFileSize", System.Data.SqlDbType.Money, 0, "DeleteFileSize"), New System.Data.SqlClient.SqlParameter("@DoSubs", System.Data.SqlDbType.Bit, 0, "DoSubs"), New System.Data.SqlClient.SqlParameter("@ExcludeAttr", System.Data.SqlDbType.Int, 0, "ExcludeAttr"), New System.Data.SqlClient.SqlParameter("@FileMask", System.Data.SqlDbType.NText, 0, "FileMask"), New System.Data.SqlClient.SqlParameter("@FilterFileSize", System.Data.SqlDbType.Money, 0, "FilterFileSize"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 0, "Flags"), New System.Data.SqlClient.SqlParameter("@Flags2", System.Data.SqlDbType.Int, 0, "Flags2"), New System.Data.SqlClient.SqlParameter("@FolderExcludeAttr", System.Data.SqlDbType.Int, 0, "FolderExcludeAttr"), New System.Data.SqlClient.SqlParameter("@FolderForceAttrOff", System.Data.SqlDbType.Int, 0, "FolderForceAttrOff"), New System.Data.SqlClient.SqlParameter("@FolderForceAttrOn", System.Data.SqlDbType.Int, 0, "FolderForceAttrOn"), New System.Data.SqlClient.SqlParameter("@FolderIncludeAttr", System.Data.SqlDbType.Int, 0, "FolderIncludeAttr"), New System.Data.SqlClient.SqlParameter("@ForceAttrOff", System.Data.SqlDbType.Int, 0, "ForceAttrOff"), New System.Data.SqlClient.SqlParameter("@ForceAttrOn", System.Data.SqlDbType.Int, 0, "ForceAttrOn"), New System.Data.SqlClient.SqlParameter("@IncludeAttr", System.Data.SqlDbType.Int, 0, "IncludeAttr"), New System.Data.SqlClient.SqlParameter("@Method", System.Data.SqlDbType.SmallInt, 0, "Method"), New System.Data.SqlClient.SqlParameter("@MigratedUserPassword", System.Data.SqlDbType.NVarChar, 0, "MigratedUserPassword"), New System.Data.SqlClient.SqlParameter("@NewGroupName", System.Data.SqlDbType.NVarChar, 0, "NewGroupName"), New System.Data.SqlClient.SqlParameter("@NewShareName", System.Data.SqlDbType.NVarChar, 0, "NewShareName"), New System.Data.SqlClient.SqlParameter("@NewUserName", System.Data.SqlDbType.NVarChar, 0, "NewUserName"), New System.Data.SqlClient.SqlParameter("@PriorityAdjust", System.Data.SqlDbType.SmallInt, 0, "PriorityAdjust"), New System.Data.SqlClient.SqlParameter("@RelationId", System.Data.SqlDbType.Int, 0, "RelationId"), New System.Data.SqlClient.SqlParameter("@RestoreDate", System.Data.SqlDbType.DateTime, 0, "RestoreDate"), New System.Data.SqlClient.SqlParameter("@RetryBusyCount", System.Data.SqlDbType.SmallInt, 0, "RetryBusyCount"), New System.Data.SqlClient.SqlParameter("@RetryBusyWait", System.Data.SqlDbType.Float, 0, "RetryBusyWait"), New System.Data.SqlClient.SqlParameter("@RuleNumber", System.Data.SqlDbType.SmallInt, 0, "RuleNumber"), New System.Data.SqlClient.SqlParameter("@SaveHistory", System.Data.SqlDbType.Bit, 0, "SaveHistory"), New System.Data.SqlClient.SqlParameter("@SubDir", System.Data.SqlDbType.NText, 0, "SubDir"), New System.Data.SqlClient.SqlParameter("@Original_RelationId", System.Data.SqlDbType.Int, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "RelationId", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_RuleNumber", System.Data.SqlDbType.SmallInt, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "RuleNumber", System.Data.DataRowVersion.Original, Nothing)})
        '
        'FdaSQLMonitorIntervals
        '
        Me.FdaSQLMonitorIntervals.DeleteCommand = Me.SqlDeleteCommand8
        Me.FdaSQLMonitorIntervals.InsertCommand = Me.SqlInsertCommand8
        Me.FdaSQLMonitorIntervals.SelectCommand = Me.SqlSelectCommand8
        Me.FdaSQLMonitorIntervals.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "MonitorIntervals", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("AlterDate", "AlterDate"), New System.Data.Common.DataColumnMapping("AlterUser", "AlterUser"), New System.Data.Common.DataColumnMapping("EndTime", "EndTime"), New System.Data.Common.DataColumnMapping("FilterFileSize", "FilterFileSize"), New System.Data.Common.DataColumnMapping("Flags", "Flags"), New System.Data.Common.DataColumnMapping("IntervalId", "IntervalId"), New System.Data.Common.DataColumnMapping("PriorityId", "PriorityId"), New System.Data.Common.DataColumnMapping("ScheduleId", "ScheduleId"), New System.Data.Common.DataColumnMapping("StartTime", "StartTime"), New System.Data.Common.DataColumnMapping("Weekdays", "Weekdays")})})
        Me.FdaSQLMonitorIntervals.UpdateCommand = Me.SqlUpdateCommand8
        '
        'SqlDeleteCommand8
        '
        Me.SqlDeleteCommand8.CommandText = "DELETE FROM [MonitorIntervals] WHERE (([ScheduleId] = @Original_ScheduleId) AND " &
    "([StartTime] = @Original_StartTime) AND ([Weekdays] = @Original_Weekdays))"
        Me.SqlDeleteCommand8.Connection = Me.SqlConnection1
        Me.SqlDeleteCommand8.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@Original_ScheduleId", System.Data.SqlDbType.Int, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "ScheduleId", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_StartTime", System.Data.SqlDbType.Float, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "StartTime", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_Weekdays", System.Data.SqlDbType.NVarChar, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "Weekdays", System.Data.DataRowVersion.Original, Nothing)})
        '
        'SqlInsertCommand8
        '
        Me.SqlInsertCommand8.CommandText = resources.GetString("SqlInsertCommand8.CommandText")
        Me.SqlInsertCommand8.Connection = Me.SqlConnection1
        Me.SqlInsertCommand8.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@AlterDate", System.Data.SqlDbType.DateTime, 0, "AlterDate"), New System.Data.SqlClient.SqlParameter("@AlterUser", System.Data.SqlDbType.NVarChar, 0, "AlterUser"), New System.Data.SqlClient.SqlParameter("@EndTime", System.Data.SqlDbType.Float, 0, "EndTime"), New System.Data.SqlClient.SqlParameter("@FilterFileSize", System.Data.SqlDbType.Money, 0, "FilterFileSize"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 0, "Flags"), New System.Data.SqlClient.SqlParameter("@IntervalId", System.Data.SqlDbType.Int, 0, "IntervalId"), New System.Data.SqlClient.SqlParameter("@PriorityId", System.Data.SqlDbType.Int, 0, "PriorityId"), New System.Data.SqlClient.SqlParameter("@ScheduleId", System.Data.SqlDbType.Int, 0, "ScheduleId"), New System.Data.SqlClient.SqlParameter("@StartTime", System.Data.SqlDbType.Float, 0, "StartTime"), New System.Data.SqlClient.SqlParameter("@Weekdays", System.Data.SqlDbType.NVarChar, 0, "Weekdays")})
        '
        'SqlSelectCommand8
        '
        Me.SqlSelectCommand8.CommandText = "SELECT * FROM MonitorIntervals"
        Me.SqlSelectCommand8.Connection = Me.SqlConnection1
        '
        'SqlUpdateCommand8
        '
        Me.SqlUpdateCommand8.CommandText = resources.GetString("SqlUpdateCommand8.CommandText")
        Me.SqlUpdateCommand8.Connection = Me.SqlConnection1
        Me.SqlUpdateCommand8.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@AlterDate", System.Data.SqlDbType.DateTime, 0, "AlterDate"), New System.Data.SqlClient.SqlParameter("@AlterUser", System.Data.SqlDbType.NVarChar, 0, "AlterUser"), New System.Data.SqlClient.SqlParameter("@EndTime", System.Data.SqlDbType.Float, 0, "EndTime"), New System.Data.SqlClient.SqlParameter("@FilterFileSize", System.Data.SqlDbType.Money, 0, "FilterFileSize"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 0, "Flags"), New System.Data.SqlClient.SqlParameter("@IntervalId", System.Data.SqlDbType.Int, 0, "IntervalId"), New System.Data.SqlClient.SqlParameter("@PriorityId", System.Data.SqlDbType.Int, 0, "PriorityId"), New System.Data.SqlClient.SqlParameter("@ScheduleId", System.Data.SqlDbType.Int, 0, "ScheduleId"), New System.Data.SqlClient.SqlParameter("@StartTime", System.Data.SqlDbType.Float, 0, "StartTime"), New System.Data.SqlClient.SqlParameter("@Weekdays", System.Data.SqlDbType.NVarChar, 0, "Weekdays"), New System.Data.SqlClient.SqlParameter("@Original_ScheduleId", System.Data.SqlDbType.Int, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "ScheduleId", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_StartTime", System.Data.SqlDbType.Float, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "StartTime", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_Weekdays", System.Data.SqlDbType.NVarChar, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "Weekdays", System.Data.DataRowVersion.Original, Nothing)})
        '
        'FdaSQLAlertDefns
        '
        Me.FdaSQLAlertDefns.DeleteCommand = Me.SqlDeleteCommand13
        Me.FdaSQLAlertDefns.InsertCommand = Me.SqlInsertCommand13
        Me.FdaSQLAlertDefns.SelectCommand = Me.SqlSelectCommand13
        Me.FdaSQLAlertDefns.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "AlertDefns", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("AlertAddress", "AlertAddress"), New System.Data.Common.DataColumnMapping("AlertDefnId", "AlertDefnId"), New System.Data.Common.DataColumnMapping("AlertName", "AlertName"), New System.Data.Common.DataColumnMapping("AlterDate", "AlterDate"), New System.Data.Common.DataColumnMapping("AlterUser", "AlterUser"), New System.Data.Common.DataColumnMapping("Flags", "Flags"), New System.Data.Common.DataColumnMapping("SMTPProfileId", "SMTPProfileId")})})
        Me.FdaSQLAlertDefns.UpdateCommand = Me.SqlUpdateCommand13
        '
        'SqlDeleteCommand13
        '
        Me.SqlDeleteCommand13.CommandText = "DELETE FROM [AlertDefns] WHERE (([AlertDefnId] = @Original_AlertDefnId))"
        Me.SqlDeleteCommand13.Connection = Me.SqlConnection1
        Me.SqlDeleteCommand13.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@Original_AlertDefnId", System.Data.SqlDbType.NVarChar, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "AlertDefnId", System.Data.DataRowVersion.Original, Nothing)})
        '
        'SqlInsertCommand13
        '
        Me.SqlInsertCommand13.CommandText = resources.GetString("SqlInsertCommand13.CommandText")
        Me.SqlInsertCommand13.Connection = Me.SqlConnection1
        Me.SqlInsertCommand13.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@AlertAddress", System.Data.SqlDbType.NVarChar, 0, "AlertAddress"), New System.Data.SqlClient.SqlParameter("@AlertDefnId", System.Data.SqlDbType.NVarChar, 0, "AlertDefnId"), New System.Data.SqlClient.SqlParameter("@AlertName", System.Data.SqlDbType.NVarChar, 0, "AlertName"), New System.Data.SqlClient.SqlParameter("@AlterDate", System.Data.SqlDbType.DateTime, 0, "AlterDate"), New System.Data.SqlClient.SqlParameter("@AlterUser", System.Data.SqlDbType.NVarChar, 0, "AlterUser"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 0, "Flags"), New System.Data.SqlClient.SqlParameter("@SMTPProfileId", System.Data.SqlDbType.NVarChar, 0, "SMTPProfileId")})
        '
        'SqlSelectCommand13
        '
        Me.SqlSelectCommand13.CommandText = "SELECT * FROM AlertDefns ORDER BY AlertName"
        Me.SqlSelectCommand13.Connection = Me.SqlConnection1
        '
        'SqlUpdateCommand13
        '
        Me.SqlUpdateCommand13.CommandText = resources.GetString("SqlUpdateCommand13.CommandText")
        Me.SqlUpdateCommand13.Connection = Me.SqlConnection1
        Me.SqlUpdateCommand13.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@AlertAddress", System.Data.SqlDbType.NVarChar, 0, "AlertAddress"), New System.Data.SqlClient.SqlParameter("@AlertDefnId", System.Data.SqlDbType.NVarChar, 0, "AlertDefnId"), New System.Data.SqlClient.SqlParameter("@AlertName", System.Data.SqlDbType.NVarChar, 0, "AlertName"), New System.Data.SqlClient.SqlParameter("@AlterDate", System.Data.SqlDbType.DateTime, 0, "AlterDate"), New System.Data.SqlClient.SqlParameter("@AlterUser", System.Data.SqlDbType.NVarChar, 0, "AlterUser"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 0, "Flags"), New System.Data.SqlClient.SqlParameter("@SMTPProfileId", System.Data.SqlDbType.NVarChar, 0, "SMTPProfileId"), New System.Data.SqlClient.SqlParameter("@Original_AlertDefnId", System.Data.SqlDbType.NVarChar, 0, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "AlertDefnId", System.Data.DataRowVersion.Original, Nothing)})
        '
        'FdaSQLSPI_Control
        '
        Me.FdaSQLSPI_Control.DeleteCommand = Me.SqlDeleteCommand16
        Me.FdaSQLSPI_Control.InsertCommand = Me.SqlInsertCommand16
        Me.FdaSQLSPI_Control.SelectCommand = Me.SqlSelectCommand16
        Me.FdaSQLSPI_Control.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "SPI_Control", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("AlterDate", "AlterDate"), New System.Data.Common.DataColumnMapping("AlterUser", "AlterUser"), New System.Data.Common.DataColumnMapping("CurrencyValue", "CurrencyValue"), New System.Data.Common.DataColumnMapping("DateValue", "DateValue"), New System.Data.Common.DataColumnMapping("FloatValue", "FloatValue"), New System.Data.Common.DataColumnMapping("Integer2Value", "Integer2Value"), New System.Data.Common.DataColumnMapping("IntegerValue", "IntegerValue"), New System.Data.Common.DataColumnMapping("ItemDescription", "ItemDescription"), New System.Data.Common.DataColumnMapping("ItemName", "ItemName"), New System.Data.Common.DataColumnMapping("StringValue", "StringValue")})})
        Me.FdaSQLSPI_Control.UpdateCommand = Me.SqlUpdateCommand16
        '
        'SqlDeleteCommand16
        '
        Me.SqlDeleteCommand16.CommandText = "DELETE FROM SPI_Control" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "WHERE     (ItemName = @Original_ItemName)"
        Me.SqlDeleteCommand16.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@Original_ItemName", System.Data.SqlDbType.NVarChar, 254, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "ItemName", System.Data.DataRowVersion.Original, Nothing)})
        '
        'SqlInsertCommand16
        '
        Me.SqlInsertCommand16.CommandText = resources.GetString("SqlInsertCommand16.CommandText")
        Me.SqlInsertCommand16.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@CurrencyValue", System.Data.SqlDbType.Money, 0, "CurrencyValue"), New System.Data.SqlClient.SqlParameter("@DateValue", System.Data.SqlDbType.DateTime, 0, "DateValue"), New System.Data.SqlClient.SqlParameter("@FloatValue", System.Data.SqlDbType.Float, 0, "FloatValue"), New System.Data.SqlClient.SqlParameter("@IntegerValue", System.Data.SqlDbType.Int, 0, "IntegerValue"), New System.Data.SqlClient.SqlParameter("@ItemDescription", System.Data.SqlDbType.NVarChar, 0, "ItemDescription"), New System.Data.SqlClient.SqlParameter("@ItemName", System.Data.SqlDbType.NVarChar, 0, "ItemName"), New System.Data.SqlClient.SqlParameter("@LastAltered", System.Data.SqlDbType.DateTime, 0, "AlterDate"), New System.Data.SqlClient.SqlParameter("@LastUser", System.Data.SqlDbType.NVarChar, 0, "AlterUser"), New System.Data.SqlClient.SqlParameter("@StringValue", System.Data.SqlDbType.NVarChar, 0, "StringValue")})
        '
        'SqlSelectCommand16
        '
        Me.SqlSelectCommand16.CommandText = "SELECT     SPI_Control.*" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "FROM         SPI_Control"
        '
        'SqlUpdateCommand16
        '
        Me.SqlUpdateCommand16.CommandText = resources.GetString("SqlUpdateCommand16.CommandText")
        Me.SqlUpdateCommand16.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@CurrencyValue", System.Data.SqlDbType.Money, 8, "CurrencyValue"), New System.Data.SqlClient.SqlParameter("@DateValue", System.Data.SqlDbType.DateTime, 8, "DateValue"), New System.Data.SqlClient.SqlParameter("@FloatValue", System.Data.SqlDbType.Float, 8, "FloatValue"), New System.Data.SqlClient.SqlParameter("@IntegerValue", System.Data.SqlDbType.Int, 4, "IntegerValue"), New System.Data.SqlClient.SqlParameter("@ItemDescription", System.Data.SqlDbType.NVarChar, 255, "ItemDescription"), New System.Data.SqlClient.SqlParameter("@ItemName", System.Data.SqlDbType.NVarChar, 254, "ItemName"), New System.Data.SqlClient.SqlParameter("@LastAltered", System.Data.SqlDbType.DateTime, 8, "AlterDate"), New System.Data.SqlClient.SqlParameter("@LastUser", System.Data.SqlDbType.NVarChar, 254, "AlterUser"), New System.Data.SqlClient.SqlParameter("@StringValue", System.Data.SqlDbType.NVarChar, 255, "StringValue"), New System.Data.SqlClient.SqlParameter("@Original_ItemName", System.Data.SqlDbType.NVarChar, 254, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "ItemName", System.Data.DataRowVersion.Original, Nothing)})
        '
        'DADummyForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(284, 51)
        Me.Name = "DADummyForm"
        Me.Text = "DADummyForm"
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents FdaSQLDesktopFolders As System.Data.SqlClient.SqlDataAdapter
    Friend WithEvents SqlDeleteCommand2 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlInsertCommand2 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlSelectCommand2 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlUpdateCommand12 As System.Data.SqlClient.SqlCommand
    Public WithEvents FdaSQLSchedules As System.Data.SqlClient.SqlDataAdapter
    Friend WithEvents SqlDeleteCommand1 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection
    Friend WithEvents SqlInsertCommand1 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlSelectCommand1 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlUpdateCommand1 As System.Data.SqlClient.SqlCommand
    Public WithEvents FdaSQLRelationRoots As System.Data.SqlClient.SqlDataAdapter
    Friend WithEvents SqlDeleteCommand3 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlInsertCommand3 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlSelectCommand3 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlUpdateCommand3 As System.Data.SqlClient.SqlCommand
    Public WithEvents FdaSQLJobDefinitions As System.Data.SqlClient.SqlDataAdapter
    Friend WithEvents SqlDeleteCommand4 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlInsertCommand4 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlSelectCommand4 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlUpdateCommand4 As System.Data.SqlClient.SqlCommand
    Public WithEvents FdaSQLSecurity As System.Data.SqlClient.SqlDataAdapter
    Friend WithEvents SqlDeleteCommand5 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlInsertCommand5 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlSelectCommand5 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlUpdateCommand5 As System.Data.SqlClient.SqlCommand
    Public WithEvents FdaSQLRootPaths As System.Data.SqlClient.SqlDataAdapter
    Friend WithEvents SqlDeleteCommand6 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlConnection2 As System.Data.SqlClient.SqlConnection
    Friend WithEvents SqlInsertCommand6 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlSelectCommand6 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlUpdateCommand6 As System.Data.SqlClient.SqlCommand
    Public WithEvents FdaSQLPriorityDefinitions As System.Data.SqlClient.SqlDataAdapter
    Friend WithEvents SqlCommand1 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlCommand2 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlCommand3 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlCommand4 As System.Data.SqlClient.SqlCommand
    Public WithEvents FdaSQLRelationRulePaths As System.Data.SqlClient.SqlDataAdapter
    Friend WithEvents SqlDeleteCommand10 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlInsertCommand10 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlSelectCommand10 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlUpdateCommand10 As System.Data.SqlClient.SqlCommand
    Public WithEvents FdaSQLRelationRules As System.Data.SqlClient.SqlDataAdapter
    Friend WithEvents SqlDeleteCommand9 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlInsertCommand9 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlSelectCommand9 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlUpdateCommand9 As System.Data.SqlClient.SqlCommand
    Public WithEvents FdaSQLMonitorIntervals As System.Data.SqlClient.SqlDataAdapter
    Friend WithEvents SqlDeleteCommand8 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlInsertCommand8 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlSelectCommand8 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlUpdateCommand8 As System.Data.SqlClient.SqlCommand
    Public WithEvents FdaSQLAlertDefns As System.Data.SqlClient.SqlDataAdapter
    Friend WithEvents SqlDeleteCommand13 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlInsertCommand13 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlSelectCommand13 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlUpdateCommand13 As System.Data.SqlClient.SqlCommand
    Public WithEvents FdaSQLSPI_Control As System.Data.SqlClient.SqlDataAdapter
    Friend WithEvents SqlDeleteCommand16 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlInsertCommand16 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlSelectCommand16 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlUpdateCommand16 As System.Data.SqlClient.SqlCommand
End Class
End Namespace
