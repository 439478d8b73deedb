' Code-behind for a help window that shows a flow document. On load it applies the current theme;
' the print button prints the document with temporary page margins.
Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Controls

Namespace SyncDesktop
Public Class HelpFormatListening


    Private Const ModuleName As String = "HelpFormatListening"

    Private Sub btnPrint_Click(sender As Object, e As RoutedEventArgs) Handles btnPrint.Click
        Const thisMethod As String = "HelpFormatListening.btnPrint_Click"
        Dim entEnter As Integer
        Try
            entEnter = cSPI.MELRADEXEnter(thisMethod)
            ' Create the print dialog object and set options
            Dim pDialog As New System.Windows.Controls.PrintDialog

            ' Display the dialog. This displays the list of
            ' available printers and lets the user choose.
            If pDialog.ShowDialog <> True Then Exit Sub

            ' Print the FlowDocument
            docFlow.PagePadding = New System.Windows.Thickness(120, 100, 120, 120)
            ' The padding above applies only to the printed pages.
            pDialog.PrintDocument(CType(docFlow, System.Windows.Documents.IDocumentPaginatorSource).DocumentPaginator, "Printing...")
            ' Restores zero padding so the on-screen view keeps no margins.
            docFlow.PagePadding = New System.Windows.Thickness(0, 0, 0, 0)

        Catch ex As Exception
            ' Errors are reported with this window passed along and are not rethrown.
            Globals.g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(entEnter)
        End Try
    End Sub

    Private Sub HelpFormatListening_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Styles this window with the current theme once it has loaded.
        Globals.g_WPFThemes.SetWindowToTheme(Me)
    End Sub
End Class
End Namespace
