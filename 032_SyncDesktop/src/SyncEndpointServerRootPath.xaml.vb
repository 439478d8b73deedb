' Code-behind for a control bound to a RootPathSet that treats the set's first root as the server
' root path. The control is themed on its first Loaded event. Its browse command either creates a
' root or edits the existing first one.
Imports System.Windows
Imports System.Windows.Input
Imports Telerik.Windows.Controls

Namespace SyncDesktop
Public Class SyncEndpointServerRootPath
    Private m_ControlLoaded As Boolean = False

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub BrowseFolders_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            If DataContext Is Nothing Then Exit Sub

            Dim thisSet As RootPathSet = CType(DataContext, RootPathSet)

            ' With no roots yet, AddNewRoot(False) creates one; otherwise only the entry at index
            ' 0 is edited.
            If thisSet.RootPaths.Count = 0 Then
                thisSet.AddNewRoot(False)
            Else
                thisSet.EditRootPath(thisSet.RootPaths(0))

            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try
    End Sub

    Private Sub LPServerRootPath_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If m_ControlLoaded = False Then
            g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
            g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)
            m_ControlLoaded = True
        End If
    End Sub


End Class
End Namespace
