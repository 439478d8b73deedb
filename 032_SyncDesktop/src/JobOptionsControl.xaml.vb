Imports System.Windows

Namespace SyncDesktop
Public Class JobOptionsControl
    Private m_ControlLoaded As Boolean = False

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Configure the Time control used to specify the retry interval for failed files
        rtpRetryInterval.Culture = New Globalization.CultureInfo("en-US")
        ' A new DateTimeFormatInfo replaces the en-US one before the short time pattern becomes
        ' 24-hour with seconds, e.g. 01:30:00 for ninety minutes.
        rtpRetryInterval.Culture.DateTimeFormat = New Globalization.DateTimeFormatInfo()
        rtpRetryInterval.Culture.DateTimeFormat.ShortTimePattern = "HH:mm:ss"
    End Sub

    Private Sub JobOptionsControl_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If Not m_ControlLoaded Then
            g_WPFThemes.SetControlToTheme(Me)
            g_WPFThemes.SetPanelToTheme(panelPage)
            m_ControlLoaded = True
        End If
    End Sub
End Class
End Namespace
