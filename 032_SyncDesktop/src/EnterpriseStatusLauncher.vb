Namespace SyncDesktop
''' <summary>
''' Starts the enterprise status program (SyncEntStatus.exe) on a worker task: the caller builds
''' the quoted command line into cmdline and runs RunProcess, the way RunJobNow shells it.
''' </summary>
Public Class EnterpriseStatusLauncher
    Public cmdline As String = ""

    Public Sub RunProcess()
        Try
            Microsoft.VisualBasic.Interaction.Shell(cmdline, AppWinStyle.NormalFocus, Wait:=False)
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
        End Try
    End Sub
End Class
End Namespace
