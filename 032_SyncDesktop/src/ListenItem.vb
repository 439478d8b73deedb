Namespace SyncDesktop
Public MustInherit Class ListenItem
    Inherits TreeObjectItem

End Class
End Namespace
