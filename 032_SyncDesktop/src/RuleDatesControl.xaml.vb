' Code-behind for a WPF control: construction gives the two relative time pickers a 24-hour HH:mm
' format, and the first Loaded event applies the theme to the control and panelPage.
Imports System.Globalization
Imports System.Windows

Namespace SyncDesktop
Public Class RuleDatesControl
   Private m_ControlLoaded As Boolean = False

   Public Sub New()
      ' This call is required by the Windows Form Designer.
      InitializeComponent()

      ' The new DateTimeFormatInfo drops the en-US 12-hour defaults, so 2:05 PM is shown as 14:05.
      rtpRelativeFromHhMm.Culture = New CultureInfo("en-US")
      rtpRelativeFromHhMm.Culture.DateTimeFormat = New DateTimeFormatInfo
      rtpRelativeFromHhMm.Culture.DateTimeFormat.ShortTimePattern = "HH:mm"

      rtpRelativeToHhMm.Culture = New CultureInfo("en-US")
      rtpRelativeToHhMm.Culture.DateTimeFormat = New DateTimeFormatInfo
      rtpRelativeToHhMm.Culture.DateTimeFormat.ShortTimePattern = "HH:mm"
   End Sub

   Private Sub RuleDatesControl_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

      If Not m_ControlLoaded Then
         g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
         g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)

         m_ControlLoaded = True
      End If
   End Sub
End Class

End Namespace
