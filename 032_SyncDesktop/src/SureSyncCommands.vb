' Defines the application's routed UI commands as shared properties, each created once in the
' shared constructor before any of them is first read. Controls reference these instances in XAML
' or code, and windows attach CommandBinding handlers to the same instances. WPF routes each
' invocation up the element tree from its source until a binding handles it. Only two commands
' carry keyboard gestures, so the rest run only from controls that name them. The first
' constructor argument is the display text and the second is the command's name.
Imports System.Windows.Input

Namespace SyncDesktop
Public Class SureSyncCommands

    Public Shared Property SchedulerCommand As RoutedUICommand

    ''' <summary>
    ''' Runs once per application domain, on the first access to any shared member, so every
    ''' property is already set when read from outside the class. Assigning properties declared
    ''' further down is fine because declaration order does not matter for shared members.
    ''' </summary>
    Shared Sub New()

        ' This collection becomes the scheduler command's InputGestures, so Ctrl+S raises it from
        ' any focused element whose route reaches a binding. The third KeyGesture argument is the
        ' text menus show beside the item.
        Dim searchGestureCollection = New InputGestureCollection
        searchGestureCollection.Add(New KeyGesture(Key.S, ModifierKeys.Control, "Ctrl+S"))
        SchedulerCommand =
            New RoutedUICommand("Scheduler Services...", "Schedulers", GetType(SureSyncCommands), searchGestureCollection)

        ' F5 can use ModifierKeys.None because KeyGesture accepts function keys alone, while a
        ' plain letter key with no modifier would throw NotSupportedException.
        Dim RefreshGestureCollection = New InputGestureCollection
        RefreshGestureCollection.Add(New KeyGesture(Key.F5, ModifierKeys.None, "F5"))
        Refresh =
            New RoutedUICommand("Refresh", "refresh", GetType(SureSyncCommands), RefreshGestureCollection)

        ' No gesture collection is passed here, so these commands start with an empty
        ' InputGestures list and respond to no keys.
        NewSchedule = New RoutedUICommand("Schedule", "Schedule", GetType(SureSyncCommands))
        NewRelation = New RoutedUICommand("Job", "Job", GetType(SureSyncCommands))
        NewRule = New RoutedUICommand("Rule", "Rule", GetType(SureSyncCommands))
        NewMonitor = New RoutedUICommand("Real-Time Monitor", "Monitor", GetType(SureSyncCommands))
        NewFolder = New RoutedUICommand("Folder", "Folder", GetType(SureSyncCommands))
        NewRestore = New RoutedUICommand("Restore", "Restore", GetType(SureSyncCommands))

        ' When a MenuItem's Header is left unset, it displays the first argument given here.
        RunJobNow = New RoutedUICommand("Run Job", "RunJob", GetType(SureSyncCommands))
        PreviewJob = New RoutedUICommand("Preview", "Preview", GetType(SureSyncCommands))
        TrialRun = New RoutedUICommand("Trial Run", "TrialRun", GetType(SureSyncCommands))
        LaunchEnterpriseStatus = New RoutedUICommand("Start Enterprise Status", "LaunchEnterpriseStatus", GetType(SureSyncCommands))
        LaunchDetailStatus = New RoutedUICommand("Start Detail Status", "LaunchDetailStatus", GetType(SureSyncCommands))
        CancelJob = New RoutedUICommand("Cancel Job", "CancelJob", GetType(SureSyncCommands))
        JobLog = New RoutedUICommand("Log Viewer", "JobLog", GetType(SureSyncCommands))
        Rescan = New RoutedUICommand("Rescan folders", "Rescan", GetType(SureSyncCommands))
        ScanBackup = New RoutedUICommand("Scan Backup Root Folders", "ScanBackup", GetType(SureSyncCommands))
        DeleteFileHistory = New RoutedUICommand("Delete file history", "deletehistory", GetType(SureSyncCommands))
        SwitchDatabase = New RoutedUICommand("Switch Database...", "SwitchDatabase", GetType(SureSyncCommands))
        Cancel = New RoutedUICommand("Cancel", "Cancel", GetType(SureSyncCommands))


        ImportAgents = New RoutedUICommand("Import Agents...", "ImportAgents", GetType(SureSyncCommands))
        ExportAgents = New RoutedUICommand("Export Agents...", "ExportAgents", GetType(SureSyncCommands))
        ImportRelations = New RoutedUICommand("Import Jobs...", "ImportRelations", GetType(SureSyncCommands))
        ReplaceMachineReferences = New RoutedUICommand("Replace Machine References...", "ReplaceMachineReferences", GetType(SureSyncCommands))
        ' The name argument "BrowseFolder" differs from the property name, so any lookup by
        ' command name must use "BrowseFolder".
        BrowseFolders = New RoutedUICommand("Browse Folders...", "BrowseFolder", GetType(SureSyncCommands))
        BrowseSQLServers = New RoutedUICommand("Browse SQL Servers...", "BrowseSQLServers", GetType(SureSyncCommands))
        EnumerateSQLServerDbs = New RoutedUICommand("Enumerate Server Databases", "EnumerateDbs", GetType(SureSyncCommands))
        MRUDeleteDb = New RoutedUICommand("Delete Database from MRU list", "MRUDeleteDb", GetType(SureSyncCommands))

        ' These generic item commands carry no target themselves. The item they act on is decided
        ' by whichever bound handler the routing reaches first from the invoking control.
        Add = New RoutedUICommand("Add New Item", "AddItem", GetType(SureSyncCommands))
        Edit = New RoutedUICommand("Edit Item", "EditItem", GetType(SureSyncCommands))
        Delete = New RoutedUICommand("Delete Item", "DeleteItem", GetType(SureSyncCommands))
        Invert = New RoutedUICommand("Invert", "Invert", GetType(SureSyncCommands))
        MoveToFolderNode = New RoutedUICommand("Move ...", "Move", GetType(SureSyncCommands))


        NewServer = New RoutedUICommand("New Server", "NewServer", GetType(SureSyncCommands))
        NewListener = New RoutedUICommand("New Listener", "NewListener", GetType(SureSyncCommands))
        NewConnection = New RoutedUICommand("New Connection", "NewConnection", GetType(SureSyncCommands))

    End Sub

    Public Shared Property NewSchedule As RoutedUICommand

    Public Shared Property NewRelation As RoutedUICommand

    Public Shared Property NewRule As RoutedUICommand

    Public Shared Property NewMonitor As RoutedUICommand

    Public Shared Property NewFolder As RoutedUICommand

    Public Shared Property NewRestore As RoutedUICommand

    Public Shared Property RunJobNow As RoutedUICommand

    Public Shared Property PreviewJob As RoutedUICommand

    Public Shared Property TrialRun As RoutedUICommand

    Public Shared Property LaunchEnterpriseStatus As RoutedUICommand

    Public Shared Property LaunchDetailStatus As RoutedUICommand

    Public Shared Property CancelJob As RoutedUICommand

    Public Shared Property JobLog As RoutedUICommand

    Public Shared Property Rescan As RoutedUICommand
    Public Shared Property ScanBackup As RoutedUICommand
    Public Shared Property DeleteFileHistory As RoutedUICommand

    ''' <summary>
    ''' Setters are public, so assigning a new instance after controls and CommandBindings have
    ''' captured the old one leaves them pointing at different objects. Invocations would then stop
    ''' reaching their handlers.
    ''' </summary>
    Public Shared Property Refresh As RoutedUICommand

    Public Shared Property SwitchDatabase As RoutedUICommand

    Public Shared Property Cancel As RoutedUICommand

    Public Shared Property ImportRelations As RoutedUICommand
    Public Shared Property ImportAgents As RoutedUICommand
    Public Shared Property ExportAgents As RoutedUICommand

    Public Shared Property ReplaceMachineReferences As RoutedUICommand

    Public Shared Property BrowseFolders As RoutedUICommand
    Public Shared Property BrowseSQLServers As RoutedUICommand
    Public Shared Property EnumerateSQLServerDbs As RoutedUICommand
    Public Shared Property MRUDeleteDb As RoutedUICommand

    Public Shared Property Add As RoutedUICommand
    Public Shared Property Edit As RoutedUICommand
    Public Shared Property Delete As RoutedUICommand
    Public Shared Property Invert As RoutedUICommand

    Public Shared Property MoveToFolderNode As RoutedUICommand

    ''' <summary>
    ''' These follow the same gesture-free pattern and are reached only through controls or code
    ''' that reference these exact instances.
    ''' </summary>
    Public Shared Property NewServer As RoutedUICommand
    Public Shared Property NewListener As RoutedUICommand
    Public Shared Property NewConnection As RoutedUICommand

End Class
End Namespace
