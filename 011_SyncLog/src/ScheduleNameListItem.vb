Namespace SyncLog
Public Class ScheduleNameListItem
	Public Property ScheduleId() As Integer
	Public Property ScheduleName() As String

	''' <summary>
	''' List controls show ScheduleName through ToString, and Nothing shows as blank.
	''' </summary>
	Public Overrides Function ToString() As String
		Return ScheduleName
	End Function
End Class
End Namespace
