' Themes a filter-definition selection control once, on its first Loaded event. The constructor
' only builds the XAML, and m_ControlLoaded records that theming is done so later Loaded events
' skip it.
Imports System.Windows
Imports Telerik.Windows.Controls

Namespace SyncDesktop
Public Class AlertFilterSelectDefnControl

#Region "Declarations"
    ''' <summary>
    ''' Starts False and becomes True only after SetControlToTheme returns, so if that call throws,
    ''' the flag stays False and the next Loaded retries.
    ''' </summary>
    Private m_ControlLoaded As Boolean =
            False
#End Region                                                                                                            ' Declarations
#Region "Event Handlers"

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub AlertFilterSelectDefnControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        If (Not m_ControlLoaded) Then

            g_WPFThemes.SetControlToTheme(Me,
                                          Nothing,
                                          Nothing,
                                          Nothing,
                                          True)

            m_ControlLoaded = True
        End If

    End Sub
#End Region                                                                                                            ' Event Handlers
End Class
End Namespace
