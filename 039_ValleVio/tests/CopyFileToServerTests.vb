''' <summary>
''' The copy step of an install: the product file goes into the target folder under its own name,
''' replacing a copy left by an earlier run; a missing source copies nothing.
''' </summary>
Public Class CopyFileToServerTests

	<Fact>
	Public Sub CopiesIntoTargetFolderOverwritingAndRefusesMissingSource()
		Dim Root As String = Path.Combine(Path.GetTempPath(), "ValleVioCopy" & Guid.NewGuid().ToString("N"))
		Dim Target As String = Path.Combine(Root, "MELRADEXTemp") & Path.DirectorySeparatorChar
		Directory.CreateDirectory(Target)
		Try
			Dim Source As String = Path.Combine(Root, "Setup.exe")
			File.WriteAllText(Source, "new")
			File.WriteAllText(Target & "Setup.exe", "old")
			Dim Cmd As New Global.ValleVio.ValleVio

			Assert.True(Cmd.CopyFileToServer(Source, Target, ""))
			Assert.Equal("new", File.ReadAllText(Target & "Setup.exe"))

			Assert.False(Cmd.CopyFileToServer(Path.Combine(Root, "Missing.exe"), Target, ""))
			Assert.False(File.Exists(Target & "Missing.exe"))
		Finally
			Directory.Delete(Root, True)
		End Try
	End Sub

End Class
