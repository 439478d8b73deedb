''' <summary>
''' The local configuration program (program id ComConfig): it opens MainWindow at start.
''' </summary>
Partial Public Class Application
End Class
