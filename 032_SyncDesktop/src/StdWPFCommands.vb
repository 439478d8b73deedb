Imports System.Windows.Input

Namespace SyncDesktop
''' <summary>
''' The run and cancel commands a job window binds (the SQL restore window). They are the
''' desktop's own RunJobNow and CancelJob commands under the names the window's XAML uses.
''' </summary>
Public Class StdWPFCommands
    Public Shared ReadOnly Property RunJobNowCommand As RoutedUICommand
        Get
            Return SureSyncCommands.RunJobNow
        End Get
    End Property

    Public Shared ReadOnly Property CancelJobCommand As RoutedUICommand
        Get
            Return SureSyncCommands.CancelJob
        End Get
    End Property
End Class

''' <summary>
''' The browse commands the SQL property tabs bind: the desktop's own commands of these names.
''' </summary>
Public Class AppCommands
    Public Shared ReadOnly Property BrowseFolders As RoutedUICommand
        Get
            Return SureSyncCommands.BrowseFolders
        End Get
    End Property

    Public Shared ReadOnly Property BrowseSQLServers As RoutedUICommand
        Get
            Return SureSyncCommands.BrowseSQLServers
        End Get
    End Property

    Public Shared ReadOnly Property EnumerateSQLServerDbs As RoutedUICommand
        Get
            Return SureSyncCommands.EnumerateSQLServerDbs
        End Get
    End Property
End Class
End Namespace
