Partial Public Class OpenDatabase
    Inherits System.Windows.Window

End Class
