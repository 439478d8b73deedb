''' <summary>
''' Rules of the Windows helpers that the jobs rest on: the database dialog and the command lines
''' take paths through SPI_UNCPath, the file and journal code frees its API buffers twice by design
''' (once when done, once more in Finally), and the throttle sleeps by HighResTimer milliseconds.
''' </summary>
Public Class SPIBaseWTests

    <Fact>
    Public Sub UNCPath_KeepsPathsItCannotConvert()
        Using cSPIW As New SPIBaseW(Nothing)
            ' UNC, relative and empty paths are not drive paths.
            Assert.Equal("\\server\share\dir\file.mdb", cSPIW.SPI_UNCPath("\\server\share\dir\file.mdb"))
            Assert.Equal("dir\file.mdb", cSPIW.SPI_UNCPath("dir\file.mdb"))
            Assert.Equal("", cSPIW.SPI_UNCPath(""))
            Assert.Null(cSPIW.SPI_UNCPath(Nothing))
            ' A drive that is not connected to a share (Q: is none here) keeps the typed path,
            ' so the caller's own checks (starts with \\ or has X:) still see it.
            Assert.Equal("Q:\Data\Sync.mdb", cSPIW.SPI_UNCPath("Q:\Data\Sync.mdb"))
        End Using
    End Sub

    <Fact>
    Public Sub MemoryAllocate_IsZeroFilled_AndFreeClearsThePointer()
        Using cSPIW As New SPIBaseW(Nothing)
            Const Size As Integer = 21   ' whole 8-byte words and a remainder
            Dim Buffer As IntPtr = cSPIW.SPI_MemoryAllocate(Size)
            Assert.NotEqual(IntPtr.Zero, Buffer)
            Dim Bytes(Size - 1) As Byte
            Marshal.Copy(Buffer, Bytes, 0, Size)
            Assert.All(Bytes, Sub(b) Assert.Equal(CByte(0), b))

            cSPIW.SPI_MemoryFree(Buffer)
            Assert.Equal(IntPtr.Zero, Buffer)
            ' The second free of the same variable, as in the callers' Finally blocks, does nothing.
            cSPIW.SPI_MemoryFree(Buffer)
            Assert.Equal(IntPtr.Zero, Buffer)
        End Using
    End Sub

    <Fact>
    Public Sub SleepHighRes_WaitsTheGivenMilliseconds()
        Dim WallStart As Date = Date.UtcNow
        Dim Start As Double = SPIBaseW.HighResTimer()
        SPIBaseW.SleepHighRes(40.5, False)
        Dim Elapsed As Double = SPIBaseW.HighResTimer() - Start
        Dim WallElapsed As Double = (Date.UtcNow - WallStart).TotalMilliseconds

        Assert.True(Elapsed >= 40.5, $"slept {Elapsed} ms")
        ' HighResTimer counts milliseconds: it agrees with the wall clock.
        Assert.InRange(Elapsed, WallElapsed - 20, WallElapsed + 20)
        ' Nothing to wait for: returns at once.
        Start = SPIBaseW.HighResTimer()
        SPIBaseW.SleepHighRes(-5, False)
        Assert.True(SPIBaseW.HighResTimer() - Start < 20)
    End Sub

    <Fact>
    Public Sub DecodeAPIError_GivesTheSystemTextWithoutLineBreak()
        Dim Text As String = SPIBaseW.DecodeAPIError(5)   ' ERROR_ACCESS_DENIED
        Assert.False(String.IsNullOrWhiteSpace(Text))
        Assert.False(Text.EndsWith(vbLf) OrElse Text.EndsWith(vbCr) OrElse Text.EndsWith(" "))
        Assert.NotEqual(Text, SPIBaseW.DecodeAPIError(2))   ' ERROR_FILE_NOT_FOUND
    End Sub

End Class
