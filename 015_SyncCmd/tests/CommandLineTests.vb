''' <summary>
''' SyncCmd.exe run with a command line, as its Main hands it to AppInit. A /W wait is slept only
''' when the switches parse without a message, before the database is opened; any message shows
''' the error page instead and nothing waits. No database is opened here.
''' </summary>
Public Class CommandLineTests

	Private Const WaitSeconds As Integer = 3

	Private Shared Function RunMilliseconds(Switches As String) As Long
		Dim Exe = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "src", "bin", "Debug", "SyncCmd.exe"))
		Dim OnMono = Type.GetType("Mono.Runtime") IsNot Nothing
		Dim Start As New ProcessStartInfo(If(OnMono, "mono", Exe), If(OnMono, """" & Exe & """ ", "") & Switches)
		Start.UseShellExecute = False
		Start.CreateNoWindow = True
		Start.RedirectStandardError = True
		Dim Clock = Stopwatch.StartNew()
		Using Cmd = Process.Start(Start)
			Cmd.BeginErrorReadLine()
			Assert.True(Cmd.WaitForExit(60000), "SyncCmd did not end")
		End Using
		Return Clock.ElapsedMilliseconds
	End Function

	<Theory>
	<InlineData("/SNightly /XStart", True)>
	<InlineData("/Aserver1", True)>
	<InlineData("/Aserver1 /Bserver1", False)>
	<InlineData("/SNightly /XStart /XStop", False)>
	<InlineData("/SNightly /Z", False)>
	Public Sub OnlyACleanCommandLineWaitsBeforeOpeningTheDatabase(Switches As String, Accepted As Boolean)
		Dim Elapsed = RunMilliseconds($"{Switches} /W{WaitSeconds}")

		If Accepted Then
			Assert.True(Elapsed >= WaitSeconds * 1000, $"{Switches} ended after {Elapsed} ms without its wait")
		Else
			Assert.True(Elapsed < WaitSeconds * 1000, $"{Switches} waited ({Elapsed} ms) although it holds an error")
		End If
	End Sub

End Class
