Namespace SyncPreview
Partial Public Class SyncPreview
	Inherits Telerik.Windows.Controls.RadRibbonWindow

	Public Enum SubFolderMethods
		Unknown = 0
		DontProcess = 1
		ProcessAll = 2
		AskUser = 3
	End Enum

End Class
End Namespace
