Namespace SyncDesktop
''' <summary>
''' A Sub with no arguments, for Dispatcher.BeginInvoke of a lambda (MainWindow's busy indicator).
''' </summary>
Public Delegate Sub NoArgReturnsNothingDelegate()
End Namespace
