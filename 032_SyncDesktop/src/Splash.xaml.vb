' Shows a startup splash window with a load-status message and the product version, sized to the
' primary screen's scale and centred on it. Callers set LoadStatus to update the label, and the
' text is also logged when logging is active. StartClose closes the window. Each handler brackets
' its work with MELRADEXEnter and MELRADEXExit and passes exceptions to SPI_AssertNotify.
#Region " Imports "
Imports SPICommonSource
Imports GalbeTec
Imports System.Windows
Imports System.Windows.Controls
#End Region
Namespace SyncDesktop
Partial Public Class Splash
#Region " Constants "
  Private Const ModuleName As String = "Splash"
#End Region
  Public Sub New()
    InitializeComponent()
  End Sub
  '
#Region " LoadStatus Property "
  Public Property LoadStatus As String
    Get
      Return lblLoadStatus.Text
    End Get
    Set
      lblLoadStatus.Text = Value
      ' Logging happens only while the log is active, so status text always reaches the label even
      ' when nothing is recorded.
      If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Splash.LoadStatus=" & Value, True, True)
    End Set
  End Property
#End Region
  '
#Region " SPI Events "
#Region " Splash Closed Event "
  Private Sub Splash_Closed(sender As Object, e As EventArgs) Handles Me.Closed
    Const ThisMethod As String = ModuleName & "." & "Splash_Closed"
    '
    Dim lTraceIndex As Integer
    '
    Try
      '
      lTraceIndex = cSPI.MELRADEXEnter(ThisMethod)
      '
    Catch ex As Exception
      '
      SPI_AssertNotify(ex)
      '
    Finally
      '
      cSPI.MELRADEXExit(lTraceIndex)
      '
    End Try
    '
  End Sub
#End Region
#End Region
#Region " Window Events "
#Region " Splash Loaded Event "
  Private Sub Splash_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    Const ThisMethod As String = ModuleName & "." & "Splash_Loaded"
    '
    Dim lTraceIndex As Integer
    '
    Try
      '
      lTraceIndex = cSPI.MELRADEXEnter(ThisMethod)
      '
      Dim xScale As Double = WPFScreen.PrimaryScreenXScale
      Dim yScale As Double = WPFScreen.PrimaryScreenYScale
      '
      Me.Width *= xScale
      ' Scaling comes before centring so that the position is computed from the scaled size.
      Me.Height *= yScale
      '
      With WPFScreen.Primary
        '
        Me.Top = (.DeviceBounds.Height - Me.Height) / 2
        ' For example, width 400 at xScale 1.5 becomes 600, so on a 1920-wide device Left is (1920
        ' - 600) / 2 = 660.
        Me.Left = (.DeviceBounds.Width - Me.Width) / 2
        '
      End With
      '
      lblVersion.Text = "Version " & SPI_ProductVersion()
      '
    Catch ex As Exception
      '
      SPI_AssertNotify(ex)
      '
    Finally
      '
      cSPI.MELRADEXExit(lTraceIndex)
      '
    End Try
    '
  End Sub
#End Region
#End Region
#Region " Windows Methods "
#Region " Start Splash Close "
  ''' <summary>
  ''' Closing here raises the Closed event, which Splash_Closed traces.
  ''' </summary>
  Friend Sub StartClose()
    Const ThisMethod As String = ModuleName & "." & "StartClose"
    '
    Dim lTraceIndex As Integer
    '
    Try
      '
      lTraceIndex = cSPI.MELRADEXEnter(ThisMethod)
      '
      Me.Close()
      '
    Catch ex As Exception
      '
      SPI_AssertNotify(ex)
      '
    Finally
      '
      cSPI.MELRADEXExit(lTraceIndex)
      '
    End Try
    '
  End Sub
#End Region
#End Region
End Class
End Namespace
