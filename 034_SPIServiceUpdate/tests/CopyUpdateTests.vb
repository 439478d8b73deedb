''' <summary>
''' SPIServiceUpdate.exe run on made-up update and destination folders, with no /N (no service is
''' stopped or started), as its Main joins the command line to the copy pass.
''' </summary>
Public Class CopyUpdateTests
	Implements IDisposable

	Private ReadOnly m_Folder As String = Path.Combine(Path.GetTempPath(), "SvcUpdTests-" & Guid.NewGuid().ToString("N"))
	Private ReadOnly m_Update As String = Path.Combine(m_Folder, "upd")
	Private ReadOnly m_Dest As String = Path.Combine(m_Folder, "dst")

	Public Sub New()
		Directory.CreateDirectory(Path.Combine(m_Update, "bin"))
		Directory.CreateDirectory(Path.Combine(m_Dest, "bin"))
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		For Each F In Directory.GetFiles(m_Folder, "*", SearchOption.AllDirectories)
			File.SetAttributes(F, FileAttributes.Normal)
		Next
		Directory.Delete(m_Folder, True)
	End Sub

	Private Shared Sub Write(FullPath As String, Text As String, WrittenUtc As Date)
		File.WriteAllText(FullPath, Text)
		File.SetLastWriteTimeUtc(FullPath, WrittenUtc)
	End Sub

	Private Shared Sub Run(Switches As String)
		Dim Exe = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "src", "bin", "Debug", "SPIServiceUpdate.exe"))
		Dim OnMono = Type.GetType("Mono.Runtime") IsNot Nothing
		Dim Start As New ProcessStartInfo(If(OnMono, "mono", Exe), If(OnMono, """" & Exe & """ ", "") & Switches)
		Start.UseShellExecute = False
		Start.CreateNoWindow = True
		Using Upd = Process.Start(Start)
			Assert.True(Upd.WaitForExit(120000), "SPIServiceUpdate did not end")
		End Using
	End Sub

	<Fact>
	Public Sub CopiesNewAndChangedFilesOverReadOnlyOnesAndSkipsThoseWithTheSameWriteTime()
		Dim Older = New Date(2020, 1, 1, 0, 0, 0, DateTimeKind.Utc)
		Dim Newer = New Date(2024, 6, 1, 12, 0, 0, DateTimeKind.Utc)
		Write(Path.Combine(m_Update, "a.dll"), "new a", Newer)
		Write(Path.Combine(m_Dest, "a.dll"), "old a", Older)
		File.SetAttributes(Path.Combine(m_Dest, "a.dll"), FileAttributes.ReadOnly)
		Write(Path.Combine(m_Update, "bin", "b.dll"), "new b", Newer)
		Write(Path.Combine(m_Update, "same.dll"), "update copy", Older)
		Write(Path.Combine(m_Dest, "same.dll"), "installed copy", Older)
		Write(Path.Combine(m_Dest, "only.dll"), "kept", Older)

		Run($"/U{m_Update} /D{m_Dest}")

		' A changed write time is copied, read-only or not, and keeps the update's write time.
		Assert.Equal("new a", File.ReadAllText(Path.Combine(m_Dest, "a.dll")))
		Assert.Equal(Newer, File.GetLastWriteTimeUtc(Path.Combine(m_Dest, "a.dll")))
		' A file missing from the destination is copied into the same subfolder.
		Assert.Equal("new b", File.ReadAllText(Path.Combine(m_Dest, "bin", "b.dll")))
		' Equal write times mean the file is already up to date, whatever it holds.
		Assert.Equal("installed copy", File.ReadAllText(Path.Combine(m_Dest, "same.dll")))
		Assert.Equal("kept", File.ReadAllText(Path.Combine(m_Dest, "only.dll")))
	End Sub

	' A file in a folder the destination lacks is copied into a new folder of that name.
	<Fact>
	Public Sub AFileInAFolderNewToTheDestinationIsCopiedIntoThatFolder()
		Directory.CreateDirectory(Path.Combine(m_Update, "new"))
		Write(Path.Combine(m_Update, "new", "c.dll"), "new c", Date.UtcNow)

		Run($"/U{m_Update} /D{m_Dest}")

		Assert.Equal("new c", File.ReadAllText(Path.Combine(m_Dest, "new", "c.dll")))
	End Sub

	<Fact>
	Public Sub AnUnknownSwitchStopsTheRunBeforeAnythingIsCopied()
		Write(Path.Combine(m_Update, "a.dll"), "new a", Date.UtcNow)

		Run($"/U{m_Update} /D{m_Dest} /Q")

		Assert.False(File.Exists(Path.Combine(m_Dest, "a.dll")))
	End Sub

End Class
