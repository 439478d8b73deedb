Namespace SyncDesktop
Public Class DirectoryEntryInfo

End Class
End Namespace
