' Adds an Info property to the WPF Application class that builds a new AssemblyInfo for the
' executing assembly on each read.
Imports System.Reflection
Imports System.Windows
Imports System.Runtime.Remoting
Partial Public Class Application

    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <Global.System.Diagnostics.DebuggerHidden()>
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly)
        End Get
    End Property
End Class
