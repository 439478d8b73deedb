Namespace SyncDesktop
''' ---------------------------------------------------------------------------------------------
''' <summary>
'''     Creates DataAdapters at design time so that connection can be changes via Intellisense
''' </summary>
''' ---------------------------------------------------------------------------------------------
Public Class DADummyForm

End Class
End Namespace
