Imports System.Windows.Input

''' <summary>
''' The routed commands of the enterprise status window (the ones 012 binds, from 040's EntStatusCommands).
''' </summary>
Public Class EntStatusCommands
    Public Shared ReadOnly Property CmdStop As New RoutedUICommand("Stop Job...", "StopJob", GetType(EntStatusCommands), New InputGestureCollection() From {New KeyGesture(Key.P, ModifierKeys.Control, "Ctrl+P")})
    Public Shared ReadOnly Property CmdStart As New RoutedUICommand("Start Job", "StartJob", GetType(EntStatusCommands), New InputGestureCollection() From {New KeyGesture(Key.S, ModifierKeys.Control, "Ctrl+S")})
    Public Shared ReadOnly Property CmdJobLog As New RoutedUICommand("Display Log Viewer", "ShowJobLog", GetType(EntStatusCommands), New InputGestureCollection() From {New KeyGesture(Key.J, ModifierKeys.Control, "Ctrl+J")})
    Public Shared ReadOnly Property CmdSchedulerList As New RoutedUICommand("Configure Scheduler Service List", "SchedList", GetType(EntStatusCommands), New InputGestureCollection() From {New KeyGesture(Key.R, ModifierKeys.Control, "Ctrl+R")})
    Public Shared ReadOnly Property CmdTraceStart As New RoutedUICommand("Trace Job", "TraceStart", GetType(EntStatusCommands))
End Class
