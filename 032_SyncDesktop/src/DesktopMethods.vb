Namespace SyncDesktop
''' <summary>
''' Values the desktop's views bind to by x:Static.
''' </summary>
Public Class DesktopMethods
    ''' <summary>
    ''' The glyph the properties pane shows on its Error button (a warning triangle).
    ''' </summary>
    Public Shared ReadOnly Property AlertTriangleGlyphString As String
        Get
            Return ChrW(&H26A0)
        End Get
    End Property
End Class
End Namespace
