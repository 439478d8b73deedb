Imports Telerik.Windows.Controls

Namespace SyncDesktop
''' <summary>
''' LoggingControl UserControl
''' </summary>
Public Class LoggingControl

    ''' <summary>
    ''' Guards the one-time theming and tooltip setup against repeated Loaded events.
    ''' </summary>
    Private m_ControlLoaded As Boolean = False

#Region " Constructors and Destructors "
    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

#End Region

#Region " Events "

    ''' <summary>
    ''' Handles the Loaded event that fires when LoggingControl is first created.
    ''' This is where we change
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub LoggingControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        If Not m_ControlLoaded Then

            g_WPFThemes.SetControlToTheme(Me)
            g_WPFThemes.SetPanelToTheme(panelPage)
            g_WPFThemes.SetPanelToTheme(panelTraces)

            m_ControlLoaded = True

            ' The tooltip is chosen only on first load, so a later change to LicensedOrgId is not
            ' reflected until a new control is created.
            If cSyncLicense.LicensedOrgId <> "1" Then
                txtTraceOptionCodes.ToolTip = SPI_Msg(6123)
            Else
                txtTraceOptionCodes.ToolTip = SPI_Msg(6399) + vbCrLf + SPI_Msg(6400)
            End If
        End If

    End Sub

#End Region


End Class

End Namespace
