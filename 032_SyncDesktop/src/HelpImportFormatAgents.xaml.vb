' Code-behind for a help window that applies the theme when loaded and prints its flow document
' through a print dialog, widening the page padding only for the printout.
Imports System.Windows
Imports GalbeTec.SPIWPF

Namespace SyncDesktop
    Partial Public Class HelpImportFormatAgents

        Private Const ModuleName As String = "HelpImportFormatAgents"

        Private Sub btnPrint_Click(sender As Object, e As RoutedEventArgs) Handles btnPrint.Click
            Dim intRetVal As Integer
            Try
                ' The value from MELRADEXEnter is passed to MELRADEXExit in Finally, so the exit
                ' trace runs even when the dialog is cancelled or an error occurs.
                intRetVal = cSPI.MELRADEXEnter(ModuleName & ".btnPrint_Click", LandaRia.MELRADEXBase.EnterExitTraceLevels.All)
                '' Prepare the dialog box object
                Dim dialog As New System.Windows.Controls.PrintDialog()

                '' Displaying the dialog box
                If Not dialog.ShowDialog() = True Then
                    Return
                End If

                ' Margins apply only to the printed pages; the padding is reset to zero once
                ' printing returns.
                Me.docFlow.PagePadding = New Thickness(120, 100, 120, 120)

                '' Sending the document to the printer
                dialog.PrintDocument(CType(docFlow, System.Windows.Documents.IDocumentPaginatorSource).DocumentPaginator, "Printing...")

                Me.docFlow.PagePadding = New Thickness(0, 0, 0, 0)

            Catch ex As Exception
                ' Errors are reported through the theme helper instead of being rethrown.
                g_WPFThemes.DebugNotify(ex, Me)
            Finally
                cSPI.MELRADEXExit(intRetVal)
            End Try
        End Sub

        Private Sub HelpImportFormatAgents_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
            g_WPFThemes.SetWindowToTheme(Me)
        End Sub
    End Class
End Namespace
