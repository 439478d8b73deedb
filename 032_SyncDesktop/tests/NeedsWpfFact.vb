Imports System.Reflection

''' <summary>
''' A fact about a class whose error path hands the exception to the WPF theme
''' (g_WPFThemes.DebugNotify, whose signature names WPF controls). Mono has no WPF, and its JIT
''' cannot compile a method that calls it, so such a fact runs where PresentationFramework loads
''' (.NET Framework on Windows) and is reported as skipped under Mono.
''' </summary>
Public Class NeedsWpfFactAttribute
    Inherits FactAttribute

    Public Sub New()
        Dim WpfLoads As Boolean
        Try
            WpfLoads = Assembly.Load("PresentationFramework, Version=4.0.0.0, Culture=neutral, PublicKeyToken=31bf3856ad364e35") IsNot Nothing
        Catch ex As Exception
            WpfLoads = False
        End Try
        If Not WpfLoads Then Skip = "WPF (PresentationFramework) does not load here"
    End Sub
End Class
