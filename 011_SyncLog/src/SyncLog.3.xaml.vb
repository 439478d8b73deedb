' Adds a DEBUGMODE compile constant, set to 0, and two nested classes with only properties to the
' partial ribbon window class, which raises property-change notifications.
#Const DEBUGMODE = 0

Imports System.ComponentModel
Imports System.Windows.Xps
Imports System.Xaml
Imports Microsoft.Win32
Imports System.Windows.Markup
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Threading
Imports MELRADEX_Common
Imports SyncErrorsDB
Imports SyncSQLDBLib
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports WelreRix
Imports GalbeTec
Namespace SyncLog
Partial Public Class SyncLog

    Inherits Telerik.Windows.Controls.RadRibbonWindow
    Implements INotifyPropertyChanged













    Partial Private Class DeleteLogParms
        Public Property MsgToDisplay As String
    End Class

    ''' <summary>
    ''' Being Public, this class can be used outside the window. It pairs a job name with an integer
    ''' id and has no logic of its own.
    ''' </summary>
    Public Class JobInSchedule
        Public Property JobName As String
        Public Property JobId As Integer
    End Class

End Class
End Namespace
