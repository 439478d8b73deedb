Imports Telerik.Windows.Controls
Namespace SyncLog
Module Globals
	Const ModuleName As String = "Globals"

	'System Globals

	Friend g_WPFThemes As GalbeTec.WPFTheme = Nothing

	''' <summary>
	''' Keyed by RelationId.
	''' </summary>
	Friend g_JobNameDictionary As New Dictionary(Of Integer, JobNameListItem)
	Friend g_ScheduleNameDictionary As New Dictionary(Of Integer, ScheduleNameListItem)

	Friend cSPIW As SPIStdBaseWLib.SPIBaseW
	Friend cSyncCommon As SyncCommonLib.SyncCommon
	Friend cSyncDBAccess As SyncSQLDBLib.SyncSQLDB
	''' <summary>
	''' 0 means no execution is selected, which disables single-execution export.
	''' </summary>
	Public g_ExecId As Integer
	Public g_MainLogForm As SyncLog
	Friend g_MaxLines As Integer = 10000 ' The maximum number of log lines to return from the SQL Server Database.

End Module
End Namespace
