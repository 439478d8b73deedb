' Handles three ribbon commands of the preview window (run the job now, cancel the job and open
' the job log), each by awaiting one helper inside the same pattern. That pattern is trace entry,
' the await, any exception reported through the theme's debug notifier, then trace exit in
' Finally. Because each Await sits inside the Try, a faulted task's exception is caught there
' rather than escaping the Async Sub.
#Region "Namespaces"
Imports System.Windows.Input
#End Region

Namespace SyncPreview
Partial Public Class SyncPreview
    Inherits Telerik.Windows.Controls.RadRibbonWindow

    Private Async Sub RunJobNowCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' Stays zero if the trace entry call throws, and Finally still passes that value to the
        ' exit call.
        Dim TraceToken As Integer
        Try
            TraceToken = SPICommonSource.cSPI.MELRADEXEnter("PreviewForm.RunJobNowCommand_Executed", LandaRia.MELRADEXBase.EnterExitTraceLevels.Level1)
            Await SendRunFromPreview()
        Catch ex As Exception
            GlobalsPreview.g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            SPICommonSource.cSPI.MELRADEXExit(TraceToken)
        End Try
    End Sub

    Private Async Sub CancelJobCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim TraceToken As Integer
        Try
            TraceToken = SPICommonSource.cSPI.MELRADEXEnter("PreviewForm.CancelJobCommand_Executed", LandaRia.MELRADEXBase.EnterExitTraceLevels.Level1)
            ' The busy message and indicator are set before the await so they show while the
            ' cancel request runs.
            cStatusBarMsg.BusyIndicatorMessage = SPICommonSource.SPI_Msg(6454, New String() {})
            SetBusyIndicator(True, False)
            Await SendCancelJob()
        Catch ex As Exception
            GlobalsPreview.g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            SPICommonSource.cSPI.MELRADEXExit(TraceToken)
        End Try
    End Sub

    Private Async Sub JobLogCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim TraceToken As Integer
        Try
            TraceToken = SPICommonSource.cSPI.MELRADEXEnter("PreviewForm.JobLogCommand_Executed", LandaRia.MELRADEXBase.EnterExitTraceLevels.Level1)
            Await StartJobLog()
        Catch ex As Exception
            GlobalsPreview.g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            SPICommonSource.cSPI.MELRADEXExit(TraceToken)
        End Try
    End Sub

End Class
End Namespace
