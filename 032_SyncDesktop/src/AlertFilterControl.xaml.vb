' Applies theme styling to a filter control at two points: the constructor themes the
' gridFilterType grid right after the XAML is built, and the first Loaded event themes the control
' as a whole.
Imports System.Windows.Controls.Panel
Imports Telerik.Windows.Controls

Namespace SyncDesktop
Public Class AlertFilterControl

#Region "Declarations"
    Private m_ControlLoaded As Boolean =
            False
#End Region                                                                                                            ' Declarations
#Region "Event Handlers"
    Private Sub AlertFilterControl_Loaded(ByVal sender As Object,
                                          ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        ' Loaded can fire again when WPF re-attaches the control to a visual tree, so this flag
        ' limits the theming to the first load.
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

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' gridFilterType exists only after InitializeComponent builds the XAML, so this call must
        ' stay below it.
        Call g_WPFThemes.SetRadGridviewTheme(gridFilterType)

    End Sub
End Class
End Namespace
