<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class CompressTests

    Private Shared Function Deflate(Data As Byte(), OutChunk As Integer) As Byte()
        Dim Codec As New GalveZo.MELRADEXCompress()
        Codec.Initialize(Ionic.Zlib.CompressionMode.Compress)
        Codec.SetInputBuffer(Data, 0, Data.Length)
        Dim Result As New IO.MemoryStream
        Dim InputDone As Boolean, OutLen As Integer, Full As Boolean
        Do
            Dim Chunk(OutChunk - 1) As Byte
            Codec.SetOutputBuffer(Chunk, 0)
            Codec.DeflateBuffer(True, InputDone, OutLen, Full)
            Result.Write(Chunk, 0, OutLen)
        Loop While Full OrElse Not InputDone
        Return Result.ToArray
    End Function

    Private Shared Function Inflate(Data As Byte(), Size As Integer, Optional ByRef InputDone As Boolean = False) As Byte()
        Dim Codec As New GalveZo.MELRADEXCompress()
        Codec.Initialize(Ionic.Zlib.CompressionMode.Decompress)
        Codec.SetInputBuffer(Data, 0, Data.Length)
        Dim Output(Size - 1) As Byte
        Codec.SetOutputBuffer(Output, 0)
        Dim OutLen As Integer, Full As Boolean
        Dim Err As LandaRia.MELRADEXException = Nothing
        Codec.InflateBuffer(True, InputDone, OutLen, Full, Err)
        If Err IsNot Nothing Then Throw Err
        ReDim Preserve Output(OutLen - 1)
        Return Output
    End Function

    ' A block compressed for the wire comes back byte for byte.
    <Fact>
    Public Sub CompressedBlockInflatesToTheSameBytes()
        Dim Data As Byte() = System.Text.Encoding.UTF8.GetBytes(String.Join(",", Enumerable.Range(0, 5000)))
        Dim Packed As Byte() = Deflate(Data, 65536)
        Assert.True(Packed.Length < Data.Length)
        Assert.Equal(Data, Inflate(Packed, Data.Length))
    End Sub

    ' An output buffer smaller than the compressed data is filled, handed back and refilled until
    ' the input is done; the pieces joined inflate to the input.
    <Fact>
    Public Sub SmallOutputBuffersAreFilledInTurn()
        Dim Rnd As New Random(7)
        Dim Data(20000) As Byte
        Rnd.NextBytes(Data)
        Dim Packed As Byte() = Deflate(Data, 1024)
        Assert.True(Packed.Length > 1024)
        Assert.Equal(Data, Inflate(Packed, Data.Length))
    End Sub

    ' Bytes after the end of the compressed stream end the call: the block is inflated and its
    ' input reported done, so a caller looping until then goes on.
    <Fact>
    Public Sub BytesAfterTheStreamsEndEndTheCall()
        Dim Data As Byte() = System.Text.Encoding.UTF8.GetBytes(String.Join(",", Enumerable.Range(0, 5000)))
        Dim Packed As Byte() = Deflate(Data, 65536).Concat(New Byte(99) {}).ToArray
        Dim InputDone As Boolean
        Dim Inflating = Threading.Tasks.Task.Run(Function() Inflate(Packed, Data.Length * 2, InputDone))
        Assert.True(Inflating.Wait(10000), "InflateBuffer did not return")
        Assert.Equal(Data, Inflating.Result)
        Assert.True(InputDone)
    End Sub

End Class

Public Class FileIOItemRegistryTests

    ' Releasing a job's items leaves the items of other jobs registered.
    <Fact>
    Public Sub ReleaseForJobDropsOnlyThatJobsItems()
        Dim JobA As New GalveZo.JobStateItem(Guid.NewGuid, "A")
        Dim JobB As New GalveZo.JobStateItem(Guid.NewGuid, "B")
        Dim A1 = GalveZo.FileIOItem.CreateFileIOItem(JobA, Guid.NewGuid, 0)
        Dim A2 = GalveZo.FileIOItem.CreateFileIOItem(JobA, Guid.NewGuid, 0)
        Dim B1 = GalveZo.FileIOItem.CreateFileIOItem(JobB, Guid.NewGuid, 0)
        Assert.Equal(2, JobA.NumActiveFileIOClasses)

        GalveZo.FileIOItem.ReleaseFileIOForJob(JobA)

        Assert.Null(GalveZo.FileIOItem.GetFileIOClass(A1.FileIOGuid))
        Assert.Null(GalveZo.FileIOItem.GetFileIOClass(A2.FileIOGuid))
        Assert.Same(B1, GalveZo.FileIOItem.GetFileIOClass(B1.FileIOGuid))
        Assert.Equal(0, JobA.NumActiveFileIOClasses)
        GalveZo.FileIOItem.ReleaseFileIOForJob(JobB)
    End Sub

End Class

Public Class DeltaTests

    ' Closing a delta while its seed signatures are still being generated past the five second
    ' wait (the seed's read stalls, as on a slow share; a FIFO here) still releases the seed file.
    <Fact>
    Public Sub DisposeWithSignaturesStillRunningReleasesTheSeed()
        Dim Fifo = Path.Combine(Path.GetTempPath(), "DeltaTests" & Guid.NewGuid.ToString("N"))
        Process.Start("mkfifo", Fifo).WaitForExit()
        ' A writer that holds the FIFO open and writes nothing, until it is ended.
        Dim Writer = Process.Start("sh", $"-c ""exec sleep 60 > '{Fifo}'""")
        If VelvaTec.IOHelper.g_cBaseW Is Nothing Then VelvaTec.IOHelper.SetMELRADEXBase(SPICommonSource.cSPI, New SPIStdBaseWLib.SPIBaseW(SPICommonSource.cSPI))
        Dim Job As New GalveZo.JobStateItem(Guid.NewGuid, "A")
        Dim Delta As New GalveZo.MELRADEXDelta(GalveZo.FileIOItem.CreateFileIOItem(Job, Guid.NewGuid, 0), "", 0)
        Try
            Assert.True(Delta.Open(Fifo, New CopyStats, Nothing))
            Dim Seed = Delta.SeedFile.FileIOGuid
            Delta.StartSignatureGeneration(Delta.SeedFile, Nothing)
            Threading.Thread.Sleep(1000)   ' the generator now waits in its first read
            Dim Watch = Stopwatch.StartNew
            Delta.Dispose()
            Assert.True(Watch.ElapsedMilliseconds >= 4900, "the generator was not running")
            Assert.Null(GalveZo.FileIOItem.GetFileIOClass(Seed))
        Finally
            Writer.Kill()
            Writer.WaitForExit()
            File.Delete(Fifo)
            GalveZo.FileIOItem.ReleaseFileIOForJob(Job)
        End Try
    End Sub

End Class
