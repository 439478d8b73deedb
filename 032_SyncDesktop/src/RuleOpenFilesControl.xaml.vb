' Code-behind for a WPF control that sets the retry-interval time picker to a 24-hour HH:mm:ss
' format and themes itself and panelPage once, on first load.
Imports System.Globalization
Imports System.Windows

Namespace SyncDesktop
Public Class RuleOpenFilesControl
   Private m_ControlLoaded As Boolean = False

   Public Sub New()
      ' This call is required by the Windows Form Designer.
      InitializeComponent()

      ' Set time format for inputting HH:mm:ss
      rtpTimeBetweenRetries.Culture = New CultureInfo("en-US")
      ' Replacing the format info discards the en-US 12-hour defaults, so one minute thirty
      ' seconds reads 00:01:30.
      rtpTimeBetweenRetries.Culture.DateTimeFormat = New DateTimeFormatInfo
      rtpTimeBetweenRetries.Culture.DateTimeFormat.ShortTimePattern = "HH:mm:ss"
   End Sub

   Private Sub RuleOpenFilesControl_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

      If Not m_ControlLoaded Then
         g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
         g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)

         m_ControlLoaded = True
      End If
   End Sub

End Class
End Namespace
