' Gives the rdtTimeBetween picker a fixed 24-hour HH:mm short-time format, and themes the control
' and its two panels once on first load.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Globalization
Imports Telerik.Windows.Controls

Namespace SyncDesktop
Public Class ScheduleRepeatControl
    Private m_ControlLoaded As Boolean = False

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        rdtTimeBetween.Culture = New CultureInfo("en-US")
        rdtTimeBetween.Culture.DateTimeFormat = New DateTimeFormatInfo
        ' HH is the 24-hour hour, so half past two in the afternoon shows as 14:30 rather than
        ' 2:30 PM.
        rdtTimeBetween.Culture.DateTimeFormat.ShortTimePattern = "HH:mm"

    End Sub

    Private Sub ScheduleRepeatControl_Loaded(sender As Object, e As RoutedEventArgs) Handles MyClass.Loaded

        If Not m_ControlLoaded Then
            g_WPFThemes.SetControlToTheme(Me)
            g_WPFThemes.SetPanelToTheme(panelPage)
            g_WPFThemes.SetPanelToTheme(panelOptions)
            Me.Background = Nothing

            m_ControlLoaded = True
        End If

    End Sub
End Class
End Namespace
