Imports System.Windows
Imports System.IO
Imports System.IO.Packaging
Imports System.Resources
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports System.Reflection
Imports SyncObjSecurityLib
Imports SPISql
Imports LandaRia
Imports WelreRix
Imports SPIChangeLogLib

Namespace SyncDesktop
Partial Public Class Application

    Protected Overrides Sub OnSessionEnding(e As SessionEndingCancelEventArgs)
        ' The reason is logged before the main window is closed, so the entry exists even if
        ' closing fails.
        SPICommonSource.cSPI.cMELRADEXLog.InsertMsg($"OnSessionEnding Reason={e.ReasonSessionEnding.ToString}", True, True)
        If g_MainWindow IsNot Nothing Then
            ' Only a visible main window is closed here. A hidden one is left as it is.
            If g_MainWindow.Visibility = Visibility.Visible Then
                g_MainWindow.Close()
            End If
        End If
        ' e.Cancel is never set here, so this handler does not block the session from ending.
        MyBase.OnSessionEnding(e)
    End Sub

    ''' <summary>
    ''' The SQL authentication choices (code and text) the views list.
    ''' </summary>
    Public ReadOnly Property DBAuthenticationOptionList As Dictionary(Of Integer, String)
        Get
            Return DBAuthenticationOptionConverter.Options()
        End Get
    End Property

    ''' <summary>
    ''' Returns the Product description of the Assembly that creates the window.  This is set in the AssemblyInfo.vb file.
    ''' </summary>
    Friend Shadows ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            ' A new AssemblyInfo is built on every read, from the assembly that contains this
            ' class.
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
End Namespace
