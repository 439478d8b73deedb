Namespace SyncLog
Partial Public Class Application
End Class
End Namespace
