' Applies the page theme once on the first load and fixes the retry-interval time picker to a
' 24-hour "HH:mm" display, whatever the machine's regional settings are.
Imports System.Globalization
Imports System.Windows
Imports Telerik.Windows.Controls

Namespace SyncDesktop
''' <summary>
''' Interaction logic for MonitorOptionsControl.xaml
''' </summary>
Partial Public Class MonitorOptionsControl
    Inherits System.Windows.Controls.UserControl

    Private m_ControlLoaded As Boolean = False

    Private Sub MonitorOptionsControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Not m_ControlLoaded Then
            g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
            g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)
            m_ControlLoaded = True
        End If
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' force culture and force specific time format
        rtpRetryInterval.Culture = New CultureInfo("en-US")
        ' A newly created DateTimeFormatInfo is writable, so its pattern can be set. "HH:mm" shows
        ' 14:05 instead of 2:05 PM.
        rtpRetryInterval.Culture.DateTimeFormat = New DateTimeFormatInfo()
        rtpRetryInterval.Culture.DateTimeFormat.ShortTimePattern = "HH:mm"

    End Sub

End Class
End Namespace
