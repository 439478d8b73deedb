' Declares the WPF routed commands for the preview page, each created once as a shared property
' from a display text, a command Name and this class as owner. Because the instances are shared,
' XAML and code-behind refer to the same objects. A CommandBinding registered for one of them
' therefore matches any control that invokes that instance, wherever the command is routed from.
Imports System.Windows.Input    'needed for Routed UI Commands

Namespace SyncPreview
Public Class PreviewCommands
    '--page level commands
    '=====================
    Public Shared Property CancelJob() As New RoutedUICommand("Cancel Job", "CancelJob", GetType(PreviewCommands))
    Public Shared Property RunJobNow() As New RoutedUICommand("Run Job", "RunJob", GetType(PreviewCommands))
    Public Shared Property FilterItems() As New RoutedUICommand("Filter Items", "FilterItems", GetType(PreviewCommands))
    Public Shared Property FilterPaths() As New RoutedUICommand("Filter Paths", "FilterPaths", GetType(PreviewCommands))
    Public Shared Property JobLog() As New RoutedUICommand("Log Viewer", "JobLog", GetType(PreviewCommands))
    ''' <summary>
    ''' Override and the Override-prefixed commands below are separate instances. Handling Override
    ''' does not handle OverrideCopy or any of the others.
    ''' </summary>
    Public Shared Property Override() As New RoutedUICommand("Override", "Override", GetType(PreviewCommands))
    Public Shared Property OverrideCopy() As New RoutedUICommand("Copy", "OverrideCopy", GetType(PreviewCommands))
    Public Shared Property OverrideMove() As New RoutedUICommand("Move", "OverrideMove", GetType(PreviewCommands))
    Public Shared Property OverrideDeleteAll() As New RoutedUICommand("Delete All", "OverrideDeleteAll", GetType(PreviewCommands))
    Public Shared Property OverrideDeleteSome() As New RoutedUICommand("Delete Some", "OverrideDeleteSome", GetType(PreviewCommands))
    Public Shared Property OverrideSkipSome() As New RoutedUICommand("Skip Some", "OverrideSkipSome", GetType(PreviewCommands))
    Public Shared Property OverrideSkipAll() As New RoutedUICommand("Skip All", "OverrideSkipAll", GetType(PreviewCommands))
    ''' <summary>
    ''' The Name is UndoOverrides, not OverrideUndo, so anything matching on the Name string must
    ''' use UndoOverrides.
    ''' </summary>
    Public Shared Property OverrideUndo() As New RoutedUICommand("Undo Overrides", "UndoOverrides", GetType(PreviewCommands))
    Public Shared Property BrowseFolder() As New RoutedUICommand("Browse Folder", "BrowseFolder", GetType(PreviewCommands))
    Public Shared Property SelectArchiveVersion() As New RoutedUICommand("Select Archive Version", "SelectArchiveVersion", GetType(PreviewCommands))
    Public Shared Property ExpandAllGridItems() As New RoutedUICommand("Expand All Grid Items", "ExpandAllGridItems", GetType(PreviewCommands))
    Public Shared Property CollapseAllGridItems() As New RoutedUICommand("Collapse All Grid Items", "CollapseAllGridItems", GetType(PreviewCommands))
End Class
End Namespace
