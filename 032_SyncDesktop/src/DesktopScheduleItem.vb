Namespace SyncDesktop
Public MustInherit Class DesktopScheduleItem
    Inherits TreeObjectItem

End Class
End Namespace
