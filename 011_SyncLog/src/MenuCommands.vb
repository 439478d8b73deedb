' Defines shared routed menu commands, created once in the shared constructor before first use of
' the class.
Imports System.Windows.Input
Imports GalbeTec
Namespace SyncLog
Public Class MenuCommands
    Public Shared Property CopyDetails As RoutedUICommand
    Public Shared Property Refresh As RoutedUICommand
    Public Shared Property SwitchDatabase As RoutedUICommand

    ''' <summary>
    ''' CopyDetails is bound to Ctrl+C and Refresh to F5, while SwitchDatabase gets no gestures.
    ''' CopyDetails takes its text and name from SPI_Msg lookups; the other two use fixed strings.
    ''' </summary>
    Shared Sub New()
        'Shared custom menu item commands
        'Give the command some keyboard gestures
        Dim gestures As InputGestureCollection = New InputGestureCollection
        gestures.Add(New KeyGesture(Key.C, ModifierKeys.Control, "Ctrl+C"))
        CopyDetails = New RoutedUICommand(SPI_Msg(5377), SPI_Msg(5378), GetType(MenuCommands), gestures)
        Dim RefreshGestures As InputGestureCollection = New InputGestureCollection
        RefreshGestures.Add(New KeyGesture(Key.F5, ModifierKeys.None, "F5"))
        Refresh = New RoutedUICommand("Refresh", "refresh", GetType(MenuCommands), RefreshGestures)
        SwitchDatabase = New RoutedUICommand("Switch Database...", "SwitchDatabase", GetType(MenuCommands), Nothing)
    End Sub

End Class
End Namespace
