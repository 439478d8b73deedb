' Pairs a relation id with its name; ToString returns the name for list display.
Namespace SyncLog
Public Class JobNameListItem
	Public Property RelationId() As Integer
	Public Property RelationName() As String

	Public Overrides Function ToString() As String
		Return RelationName
	End Function
End Class
End Namespace
