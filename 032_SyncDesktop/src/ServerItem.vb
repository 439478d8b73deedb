Namespace SyncDesktop
Public MustInherit Class ServerItem
    Inherits TreeObjectItem

End Class
End Namespace
