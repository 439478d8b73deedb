Namespace SyncDesktop
''' <summary>
''' Starts the job status program (SyncStatusD.exe) on a worker task: the caller builds the
''' quoted command line into cmdline and runs RunProcessD, the way RunJobNow shells it.
''' </summary>
Public Class DetailStatusLauncher
    Public cmdline As String = ""

    Public Sub RunProcessD()
        Try
            Microsoft.VisualBasic.Interaction.Shell(cmdline, AppWinStyle.NormalFocus, Wait:=False)
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
        End Try
    End Sub
End Class
End Namespace
