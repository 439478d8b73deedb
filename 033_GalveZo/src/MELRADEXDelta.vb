' Builds remote differential compression signatures for a seed file at several recursion levels
' with the RdcApi library, and compares them with signatures received from the other side to
' produce needs lists and return signature data. The constructor fixes the block size and creates
' the RDC library. Open opens the seed file. SetSourceSignatures parses the peer's header into
' empty source signature items and starts a background task that fills m_SeedSignatures. That
' task's Finally sets m_SignaturesGenerated, and GetSignatureHeaders, GenerateNeedsList and
' ReturnSignatures wait on it before reading seed signatures. ReceiveSourceSignatures and
' CopySeedSignaturesForNeed append to the source items, and Dispose sets the cancel flag before
' releasing the files and signature items.
#Region "Namespace Imports"
Imports ZendaTec
Imports DallaTix
Imports RdcApi
Imports RalveTec
Imports LandaRia
Imports SPIStdBaseWLib
Imports System.IO.MemoryMappedFiles
Imports System.Runtime.InteropServices
Imports System.Threading
Imports ElvaVo
Imports SPILicenseLib
#End Region  'Namespace Imports

''' <summary>
''' Owns the seed file handle and both per-level signature lists for one file. The background
''' generation task writes m_SeedSignatures and m_GenerateSignaturesError. The other public methods
''' read them only after waiting on m_SignaturesGenerated, and several of them record failures in
''' m_GenerateSignaturesError and return False or Nothing instead of throwing.
''' </summary>
Friend Class MELRADEXDelta : Implements IDisposable

#Region "Module Name"
  ''' <summary>
  ''' Used as the prefix of every trace enter name, as in "MELRADEXDelta.Open".
  ''' </summary>
  Private Const ModuleName As String = "MELRADEXDelta"
#End Region 'Module Name

#Region "Private Variables"

  ''' <summary>
  ''' Supplies JobState, OriginFileTaskId and CanWriteStreams when the seed file is opened; this
  ''' class neither opens nor closes it.
  ''' </summary>
  Private m_ParentFile As FileIOItem = Nothing  'Current file being backed up
  Private m_SeedFile As FileIOItem = Nothing    'Backup file used for generating the signatures
  ''' <summary>
  ''' Created in the constructor and used for the recursion depth, the generator parameters, the
  ''' generator and the comparator; Dispose only drops the reference.
  ''' </summary>
  Private m_IRDCLibrary As IRdcLibrary = Nothing
  Private rdcSimGenerator As IRdcSimilarityGenerator = Nothing
  ''' <summary>
  ''' -1 means not yet computed. Open or GenerateSignatures fills it from a file size,
  ''' GenerateSignatures clamps it to 1..8, and SetSourceSignatures accepts only header levels from
  ''' 1 up to this value.
  ''' </summary>
  Private m_RecursionDepth As Integer = -1
  ''' <summary>
  ''' Capacity of each per-level output buffer handed to the generator; each allocation adds 16
  ''' bytes of slack.
  ''' </summary>
  Private m_OutputBufferSize As Integer = 1024
  ''' <summary>
  ''' Block size for file reads, pooled buffers, unmanaged input buffers and the comparator; the
  ''' constructor clamps it to the range 100,000..1,073,741,824.
  ''' </summary>
  Private m_InputBufferSize As Integer
  ''' <summary>
  ''' Keyed by recursion level starting at 1, one item per level. The sorted order makes iteration
  ''' run lowest level first, and GetSignatureHeaders reverses it.
  ''' </summary>
  Private m_SeedSignatures As SortedList(Of Integer, DeltaSignatureItem)
  ''' <summary>
  ''' Replaced by SetSourceSignatures from the peer's header, then filled by ReceiveSourceSignatures
  ''' and CopySeedSignaturesForNeed.
  ''' </summary>
  Private m_SourceSignatures As SortedList(Of Integer, DeltaSignatureItem)
  ''' <summary>
  ''' Set only in the Finally of GenerateSignaturesThread, on both success and failure, and never
  ''' reset here. Every wait after that returns at once, and a wait before generation has started
  ''' blocks until the task ends.
  ''' </summary>
  Private m_SignaturesGenerated As New ManualResetEvent(False)
  ''' <summary>
  ''' Filled together with m_MinimumRDCVersion by GetRDCVersion in the constructor; both are only
  ''' written to the log here.
  ''' </summary>
  Private m_RDCVersion As Integer = 0
  Private m_MinimumRDCVersion As Integer = 0
  Private m_RecursionLevelInProcess As Integer = 0
  ''' <summary>
  ''' Inflate state that persists across ReceiveSourceSignatures calls until a block flagged
  ''' secEndOfData arrives.
  ''' </summary>
  Private m_DecompressClass As MELRADEXCompress = Nothing
  ''' <summary>
  ''' Partly filled inflate output carried from one ReceiveSourceSignatures call to the next until
  ''' it is written.
  ''' </summary>
  Private m_DecompressedBuffer As FileBuffer = Nothing
  Private m_TracelogidId As String = ""
  ''' <summary>
  ''' Nothing while all is well. The waiting methods check it and return early once it is set.
  ''' </summary>
  Private m_GenerateSignaturesError As MELRADEXException = Nothing
  ''' <summary>
  ''' Kept so that Dispose can wait for the generation task for a bounded time.
  ''' </summary>
  Private m_SigTask As Task
  ''' <summary>
  ''' Set only by Dispose; GenerateSignatures checks it before each block read.
  ''' </summary>
  Private m_CancelDeltas As Boolean

#End Region 'Private Variables

#Region "Structures"

  ''' <summary>
  ''' With Pack 1 the layout is a 4-byte Integer plus an 8-byte Long, 12 bytes in all.
  ''' GetSignatureHeaders uses only its size to size the header buffer, for example 36 bytes for
  ''' depth 3, which matches the 12-byte records SetSourceSignatures parses.
  ''' </summary>
  <StructLayout(LayoutKind.Sequential, Pack:=1)>
  Private Structure SignatureHdr
    Public RecursionLevel As Integer
    Public Length As Long
  End Structure

#End Region 'Structures

#Region "New"

  ''' <summary>
  ''' Clamps the block size, logs it, then creates the RDC library and reads its version. Any
  ''' failure is attached to the error report and rethrown, and the Finally keeps trace enter and
  ''' exit balanced.
  ''' </summary>
  Friend Sub New(ByVal FileIOCls As FileIOItem, _
                 ByVal TraceLogId As String, _
                 ByVal DataBlockSize As Integer)
    Dim intMELRADEXEntryIndex As Integer
    Try
      intMELRADEXEntryIndex = cSPI.MELRADEXEnter(ModuleName & ".New", LandaRia.MELRADEXBase.EnterExitTraceLevels.Intermediate)
      m_ParentFile = FileIOCls
      m_TracelogidId = TraceLogId
      m_InputBufferSize = DataBlockSize
      ' For example, a DataBlockSize of 65,536 becomes 100,000 and 2,000,000,000 becomes
      ' 1,073,741,824; values in between are kept.
      If m_InputBufferSize < 100000 Then
        m_InputBufferSize = 100000
      ElseIf m_InputBufferSize > 1073741824 Then
        m_InputBufferSize = 1073741824
      End If

      If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Buffer size on entry={0:n0}, after buffer size checks={1:n0}", DataBlockSize, m_InputBufferSize))

      m_IRDCLibrary = New RdcLibrary()
      ' Both version values come back through ByRef arguments.
      m_IRDCLibrary.GetRDCVersion(m_RDCVersion, m_MinimumRDCVersion)
      If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("RDCVersion={0:n0}, Minimum level needed={1:n0}", m_RDCVersion, m_MinimumRDCVersion))
    Catch ex As Exception
      ' The error is attached to the report, and the bare Throw keeps the original stack trace for
      ' the caller.
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.MELRADEXExit(intMELRADEXEntryIndex)
    End Try
  End Sub

#End Region 'New

#Region "Properties"

  ''' <summary>
  ''' Set by Open; it holds the handle that generation reads and that CloseFile and Dispose release.
  ''' </summary>
  Friend ReadOnly Property SeedFile As FileIOItem
    Get
      Return m_SeedFile
    End Get
  End Property

  ''' <summary>
  ''' Holds the error last recorded by the generation thread or by the needs, return, copy and
  ''' header methods; it stays Nothing while they all succeed.
  ''' </summary>
  Public ReadOnly Property GenerateSignatureError As MELRADEXException
    Get
      Return m_GenerateSignaturesError
    End Get
  End Property

#End Region 'Properties

#Region "Open"

  ''' <summary>
  ''' Returns False, after disposing the seed item, when the seed file cannot be opened. Other
  ''' failures are rethrown wrapped as MELRADEXException.
  ''' </summary>
  Public Function Open(ByVal SeedFilePath As String, _
                       ByVal CopyStats As CopyStats, _
                       ByVal HashProvider As SPICrypto.Hash.Provider) As Boolean
    Dim intMELRADEXEntryIndex As Integer
    Dim blnReturnValue As Boolean = False

    Try
      ' Tags the log lines that follow with this instance's trace id, matching what the background
      ' task uses.
      cSPI.LogTaskId = m_TracelogidId
      intMELRADEXEntryIndex = cSPI.MELRADEXEnter(ModuleName & ".Open", LandaRia.MELRADEXBase.EnterExitTraceLevels.Intermediate)
      cSPI.cMELRADEXLog.InsertMsg(String.Format("SeedFilePath={0}", SeedFilePath))

      'Open the signature file with the same streams structure as the original file.
      Dim MELRADEXFileRequest As New MELRADEXFileRequest
      With MELRADEXFileRequest
        ' Read-only access with read sharing, on an existing file only, with backup semantics and
        ' a sequential scan hint for the front-to-back reads done during generation.
        .FileAccess = MELRADEXEnums.AccessFlags.Generic_Read
        .FileShareMode = MELRADEXEnums.ShareFlags.FILE_SHARE_READ
        .FileDisposition = MELRADEXEnums.CreationFlags.OPEN_EXISTING
        .FileFlagsAttr = FileOpenFlags.FILE_FLAG_BACKUP_SEMANTICS _
                              Or FileOpenFlags.FILE_FLAG_SEQUENTIAL_SCAN
        ' Stream headers and data are requested only when the parent can write streams, so the
        ' seed's stream layout follows the parent's.
        If m_ParentFile.CanWriteStreams Then
          .Flags = .Flags Or ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.CopyStreamHeaders
          .Flags = .Flags Or ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.CopyStreamData
        End If
        .FileName = New MELRADEXPathInfo(SeedFilePath)
      End With  'MELRADEXFileRequest

      '-------------------------------------------------------------------------------------
      'If an error occurs, if will throw an error.
      '-------------------------------------------------------------------------------------
      m_SeedFile = FileIOItem.CreateFileIOItem(m_ParentFile.JobState, _
                                               m_ParentFile.OriginFileTaskId, _
                                               m_InputBufferSize, _
                                               Nothing)
      ' On a failed open the item is disposed, the Windows error code is logged, and the function
      ' returns False because blnReturnValue is still False; the Finally still balances the trace.
      If Not m_SeedFile.OpenFile(MELRADEXFileRequest, _
                                 Nothing, _
                                 Nothing, _
                                 CopyStats, _
                                 False, _
                                 HashProvider) Then
        FileIOItem.DisposeFileIOClass(m_SeedFile)
        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Seed file open failed. OpenRequest.ErrorCode={0} {1}", CType(MELRADEXFileRequest.ErrorCode, WinAPIs.APIErrors).ToString, SPIBaseW.DecodeAPIError(CInt(MELRADEXFileRequest.ErrorCode))))
        Exit Function
      End If

      'Set RecursionDepth if not set
      If m_RecursionDepth < 1 Then
        ' The depth is taken from the seed file's size only when it is not already set. A nonzero
        ' RDC result is thrown as a negative code, and the Catch below wraps it as the inner
        ' exception of a program error.
        Dim rdcError As Integer = m_IRDCLibrary.ComputeDefaultRecursionDepth(m_SeedFile.CurrentFileSize, m_RecursionDepth)
        If rdcError <> 0 Then Throw New MELRADEXException(cSPI, Nothing, 0 - rdcError, String.Format("Failed to compute the recursion depth. Error={0}", rdcError), MELRADEXBase.EventSeverity.Error, MELRADEXBase.EventCategory.DeltaCopy, "")
      End If

      blnReturnValue = True
    Catch ex As Exception
      ' Every exception in this method, including the depth failure above, reaches the caller
      ' wrapped in a MELRADEXException.
      Throw New MELRADEXException(cSPI, ex, 0, "An unexpected program exception has occurred.", MELRADEXBase.EventSeverity.Error, MELRADEXBase.EventCategory.ProgramError, "")
    Finally
      cSPI.MELRADEXExit(intMELRADEXEntryIndex)
    End Try

    Return blnReturnValue
  End Function

#End Region 'Open

#Region "StartSignatureGeneration"

  ''' <summary>
  ''' Starts GenerateSignaturesThread as a long-running task and returns at once. Completion is
  ''' signalled only through m_SignaturesGenerated, and failure only through
  ''' m_GenerateSignaturesError.
  ''' </summary>
  Public Sub StartSignatureGeneration(ByVal FileIO As FileIOItem, _
                                      ByVal ParentTask As FileTask)
    Dim intMELRADEXEntryIndex As Integer

    Try
      intMELRADEXEntryIndex = cSPI.MELRADEXEnter(ModuleName & ".StartSignatureGeneration", LandaRia.MELRADEXBase.EnterExitTraceLevels.Intermediate)
      ' The current log id is captured on this thread and passed to the task, so the task's log
      ' lines carry the same id.
      Dim currentId As String = cSPI.LogTaskId
      m_SigTask = Task.Factory.StartNew(Sub() GenerateSignaturesThread(FileIO, ParentTask, currentId), TaskCreationOptions.LongRunning)
    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.MELRADEXExit(intMELRADEXEntryIndex)
    End Try
  End Sub

#End Region 'StartSignatureGeneration

#Region "GenerateSignatures"
  ''' <summary>
  ''' Reads FileIO block by block, feeds each block to the RDC generator, and appends each level's
  ''' output to the matching DeltaSignatureItem. It then marks every level at EOF. It runs on the
  ''' background task, and exceptions propagate to GenerateSignaturesThread.
  ''' </summary>
  Private Sub GenerateSignatures(ByVal FileIO As FileIOItem, ByVal ParentTask As FileTask)
    Dim intMELRADEXEntryIndex As Integer
    Dim rdcError As Integer
    Dim OutputPointer As New RdcBufferPointer
    ' With m_RecursionDepth at -1 these arrays are declared with upper bound -1, which makes them
    ' empty; they are redimensioned below once the depth is known.
    Dim OutputPointers(m_RecursionDepth) As RdcBufferPointer
    Dim ptrOutputPointers(m_RecursionDepth) As IntPtr
    Dim RdcGen As IRdcGenerator = Nothing
    Dim ReadBuffer() As Byte = Nothing
    Dim LastRdcError As RdcError
    Dim bytesRead As Integer
    Dim bytesToRead As Integer
    Dim totalBytesRead As Integer
    Dim bytesRemainingToRead As Integer
    Dim fstRdcSigLengths() As Integer
    Dim RdcSigGenParams() As IRdcGeneratorParameters
    Dim CumulativeBytesRead As Long
    Dim eof As Boolean
    Dim eofInput As Boolean

    Try
      cSPI.LogTaskId = m_TracelogidId
      intMELRADEXEntryIndex = cSPI.MELRADEXEnter(ModuleName & ".GenerateSignatures", LandaRia.MELRADEXBase.EnterExitTraceLevels.Intermediate)
      If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Generating signatures for {0}, StreamId={1}, StreamName={2}", FileIO.FilePath, FileIO.CurrentStreamId, FileIO.CurrentStreamName))

      'Compute recursion depth
      If m_RecursionDepth < 1 Then
        ' The depth is computed from the size of the file being read when neither Open nor an
        ' earlier call set it. It is then clamped, and the pointer arrays are resized to match.
        rdcError = m_IRDCLibrary.ComputeDefaultRecursionDepth(FileIO.CurrentFileSize, m_RecursionDepth)
        If rdcError <> 0 Then Throw New MELRADEXException(cSPI, Nothing, 0 - rdcError, String.Format("Failed to compute the recursion depth. Error={0}", rdcError), MELRADEXBase.EventSeverity.Error, MELRADEXBase.EventCategory.DeltaCopy, "")
        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("New m_RecursionDepth={0}", m_RecursionDepth))

        'Validate recursion depth
        If m_RecursionDepth < 1 Then
          m_RecursionDepth = 1
        ElseIf m_RecursionDepth > 8 Then
          m_RecursionDepth = 8
        End If

        'Redim following to new size
        ReDim OutputPointers(m_RecursionDepth), ptrOutputPointers(m_RecursionDepth)
      Else
        ' This path runs when Open already set the depth; the clamp below caps it at 8.
        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Current m_RecursionDepth={0}", m_RecursionDepth))
        If m_RecursionDepth < 1 Then
          m_RecursionDepth = 1
        ElseIf m_RecursionDepth > 8 Then
          m_RecursionDepth = 8
        End If

      End If

      'Create new signature list (with blank signature files) they will be empty until this is complete.
      m_SeedSignatures = New SortedList(Of Integer, DeltaSignatureItem)
      ' The size value handed to each level's item. Level 1 gets a tenth of the file size, and
      ' each higher level gets a tenth of the level below it. A 50,000,000-byte file gives
      ' 5,000,000, then 500,000, then 50,000. An empty file gives 10,485,760 for level 1 and
      ' 1,048,576 for level 2.
      Dim BytesDivisor As Long = 10485760   'Divisor used for maximum signature size
      If FileIO.CurrentFileSize <> 0 Then BytesDivisor = FileIO.CurrentFileSize \ 10
      For recursion = 0 To m_RecursionDepth - 1
        If recursion <> 0 Then BytesDivisor \= 10

        ' The .Net Framework array sort method will not results in the lower level signatures being processed
        ' first unless these are sorted in order. Adding them to the sortedlist assures that they will be
        m_SeedSignatures.Add(recursion + 1, New DeltaSignatureItem(recursion + 1, BytesDivisor, ParentTask))
      Next
      ' Lengths are accumulated per level for the final log line, which compares them with each
      ' item's FileSize.
      ReDim fstRdcSigLengths(m_RecursionDepth), RdcSigGenParams(m_RecursionDepth)

      'Create generator parameters
      For recursion = 0 To m_RecursionDepth - 1

        ' Creates FilterMax parameters numbered from 1 for every level.
        rdcError = m_IRDCLibrary.CreateGeneratorParameters(GeneratorParametersType.FilterMax, recursion + 1, RdcSigGenParams(recursion))
        If rdcError <> 0 Then Throw New MELRADEXException(cSPI, Nothing, 0 - rdcError, String.Format("Failed to compute the generator parameters. Error={0}", rdcError), MELRADEXBase.EventSeverity.Error, MELRADEXBase.EventCategory.DeltaCopy, "")
        Dim filterMaxParams As IRdcGeneratorFilterMaxParameters = CType(RdcSigGenParams(recursion), IRdcGeneratorFilterMaxParameters)
        ' Level 1 uses a hash window of 48 and a horizon of 8192. Every higher level uses 2 and
        ' 128, because each one works on the signatures of the level below it rather than on file
        ' data.
        filterMaxParams.SetHashWindowSize(CInt(IIf(recursion = 0, 48, 2)))
        filterMaxParams.SetHorizonSize(CInt(IIf(recursion = 0, 8192, 128)))
      Next

      ' One generator covers all levels; it receives the parameter array built above.
      rdcError = m_IRDCLibrary.CreateGenerator(m_RecursionDepth, _
                                               RdcSigGenParams, _
                                               RdcGen)
      If rdcError <> 0 Then Throw New MELRADEXException(cSPI, Nothing, 0 - rdcError, String.Format("Failed to create the RdcGenerator. Error={0}", rdcError), MELRADEXBase.EventSeverity.Error, MELRADEXBase.EventCategory.DeltaCopy, "")

      'Setup generator output buffer 
      For i As Integer = 0 To m_RecursionDepth - 1
        ' Each level gets a 1,024-byte capacity buffer, allocated as 1,040 bytes, with Used at 0.
        ' The structure is then copied into unmanaged memory so that Process can update Used
        ' through the pointer array.
        OutputPointers(i).Size = m_OutputBufferSize
        OutputPointers(i).Data = g_cBaseW.SPI_MemoryAllocate(m_OutputBufferSize + 16)
        OutputPointers(i).Used = 0
        ptrOutputPointers(i) = g_cBaseW.SPI_MemoryAllocate(Marshal.SizeOf(OutputPointers(i)))
        Marshal.StructureToPtr(OutputPointers(i), ptrOutputPointers(i), False)
      Next

      '*** Call IRdcGenerator::Process() with buffers until finished computing RDC signature.
      '    Also obtain sizes of RDC signatures generated.
      'Setup generator input buffer
      OutputPointer.Size = 0
      ' Size and Used both start at 0, so the first pass of the loop below always reads a block.
      OutputPointer.Used = 0
      OutputPointer.Data = g_cBaseW.SPI_MemoryAllocate(m_InputBufferSize + 16)
      ' The pooled managed buffer receives file data, which is then copied into the unmanaged
      ' input buffer the generator reads.
      ReadBuffer = BufferManager.GetBuffer(m_InputBufferSize)
      CumulativeBytesRead = 0
      eof = False
      eofInput = False
      ' Process until result is not NoErr
      While (rdcError = 0 AndAlso eof = False)

        ' New input is fetched only after the generator has consumed the whole buffer. Once the
        ' input has hit EOF, an empty buffer is passed instead so that the generator can flush
        ' until it reports eof.
        If OutputPointer.Size = OutputPointer.Used Then
          If eofInput Then
            OutputPointer.Size = 0
            OutputPointer.Used = 0
          Else
            ' Each inner pass asks for what is still missing from the block. bytesRemainingToRead
            ' is advanced by each read's count and passed back on the next ReadBlock call.
            bytesRead = 0
            bytesToRead = m_InputBufferSize
            totalBytesRead = 0
            bytesRemainingToRead = 0

            'Get the next block of data to process for the signatures
            Do
              ' The cancel flag is checked before every read. Exit Sub still runs the Finally
              ' below that frees the buffers, and the method returns normally, so no error is
              ' recorded and the completion event is still set.
              If m_CancelDeltas Then
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Signature generation canceled by request.")
                Exit Sub
              End If

              If Not FileIO.ReadBlock(ReadBuffer, _
                                      bytesRemainingToRead, _
                                      bytesToRead, _
                                      bytesRead) Then
                ' A failed block read ends generation with message 5005, which
                ' GenerateSignaturesThread records.
                Throw New Exception(SPI_Msg(5005))
              Else
                totalBytesRead += bytesRead
                bytesToRead -= bytesRead
                bytesRemainingToRead += bytesRead

              End If
            Loop While bytesToRead > 0 AndAlso Not FileIO.EOF AndAlso Not FileIO.EndOfStream
            ' Either the file EOF or the end of the current stream counts as end of input for the
            ' generator.
            If FileIO.EOF OrElse FileIO.EndOfStream Then
              eofInput = True
            End If

            'Log total bytes read
            CumulativeBytesRead += totalBytesRead

            ' Header bytes at the front of the block are skipped so that only stream data is
            ' hashed. For example, 100,000 bytes read with 20 header bytes gives a Size of 99,980,
            ' copied from offset 20.
            OutputPointer.Size = totalBytesRead - FileIO.HeaderBytesInLastBuffer
            OutputPointer.Used = 0
            ' The size is checked against m_InputBufferSize, the capacity of the unmanaged input
            ' buffer, before the copy into it.
            If OutputPointer.Size > m_InputBufferSize Then
              Throw New ApplicationException(String.Format("Bytes to copy of {0:n0} exceeds the maximum message size of {1:n0}", OutputPointer.Size, m_InputBufferSize))
            Else
              Marshal.Copy(ReadBuffer, FileIO.HeaderBytesInLastBuffer, OutputPointer.Data, OutputPointer.Size)
            End If

            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Bytes read for signatures={0:n0}, total bytes read={1:n0}, eof={2}", totalBytesRead, CumulativeBytesRead, eofInput))

          End If

        End If

        ' Process
        LastRdcError = RdcApi.RdcError.NoError

        ' Process consumes input by advancing OutputPointer.Used, writes each level's output
        ' through ptrOutputPointers, and sets eof once all output has been produced.
        rdcError = RdcGen.Process(eofInput, eof, OutputPointer, m_RecursionDepth, ptrOutputPointers, LastRdcError)
        ' Either a failing return value or a nonzero RdcError stops generation; the exception
        ' carries the RdcError negated.
        If rdcError <> 0 OrElse LastRdcError <> RdcApi.RdcError.NoError Then Throw New MELRADEXException(cSPI, Nothing, 0 - LastRdcError, String.Format("RdcGenerator failed to process the signature block. Error={0}", LastRdcError), MELRADEXBase.EventSeverity.Error, MELRADEXBase.EventCategory.DeltaCopy, "")

        'Copy data blocks returned from generator into array of buffers

        ' pOutputPointersPtr was filled out by CRdcGen::Process() above.
        ' Now sort out returned buffers.
        For recursionIndex As Integer = 0 To m_RecursionDepth - 1
          ' The structures are read back to pick up the Used counts written by the native side.
          ' Their unmanaged copies are freed here and allocated again at the bottom of the loop
          ' for the next call.
          OutputPointers(recursionIndex) = CType(Marshal.PtrToStructure(ptrOutputPointers(recursionIndex), GetType(RdcBufferPointer)), RdcBufferPointer)
          g_cBaseW.SPI_MemoryFree(ptrOutputPointers(recursionIndex))
        Next


        For recursionIndex As Integer = 0 To m_RecursionDepth - 1

          ' Upon return from Process(),
          ' pOutputPointers contains recursionDepth different output buffers.
          ' Each buffer contains data for a recursion level.
          ' Buffer size is m_OutputBufferSize,
          ' bytes of data in pOutputPointers[j] is pOutputPointers[j].used.
          ' If pOutputPointers[j].used != 0 then
          ' we must either save the data or free it. In our case
          ' we are just writing it to a file.

          ' Newly generated signatures are appended to the previously generated signature.
          If OutputPointers(recursionIndex).Used <> 0 Then

            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Generate sigs for level={0:n0}, buffer size={1:n0}, buffer bytes used={2:n0}", recursionIndex, OutputPointers(recursionIndex).Size, OutputPointers(recursionIndex).Used))
            ' Running total of signature bytes for this level, used only in the final log line.
            fstRdcSigLengths(recursionIndex) += OutputPointers(recursionIndex).Used

            Dim bytesWritten As Integer = 0

            'Set signature item for current recursion level before writing the 
            'signature to compress the file size.
            Dim TargetSigItem As DeltaSignatureItem = Nothing
            ' The list keys start at 1, so the level at index 0 is stored under key 1.
            If Not m_SeedSignatures.TryGetValue(recursionIndex + 1, TargetSigItem) Then
              Throw New Exception("Panic, Seed signature item gone.")
            End If

            'Write signature data
            TargetSigItem.Write(OutputPointers(recursionIndex).Data, OutputPointers(recursionIndex).Used, bytesWritten)
            If OutputPointers(recursionIndex).Used <> bytesWritten Then
              Throw New Exception("Failed to write to the signature file.")
            End If

            ' Set to 0 used in output buffer for this recursion level
            OutputPointers(recursionIndex).Used = Nothing

          End If

        Next
        'Setup for next call
        For recursionIndex As Integer = 0 To m_RecursionDepth - 1
          ' The updated structures, with Used at 0, are copied back to fresh unmanaged memory for
          ' the next Process call.
          ptrOutputPointers(recursionIndex) = g_cBaseW.SPI_MemoryAllocate(Marshal.SizeOf(OutputPointers(recursionIndex)))
          Marshal.StructureToPtr(OutputPointers(recursionIndex), ptrOutputPointers(recursionIndex), False)
        Next
      End While

      'Mark all files EOF for count and reset the filepos to 0
      For Each Signature As KeyValuePair(Of Integer, DeltaSignatureItem) In m_SeedSignatures
        Signature.Value.MarkEOF()
        ' The item's FileSize is logged next to the accumulated length, so that a level whose
        ' totals differ shows up in the log.
        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Signature file level {0:n0}, FileSize={1:n0}, calculated length={2:n0}", Signature.Key, Signature.Value.FileSize, fstRdcSigLengths(Signature.Key - 1)))
      Next

      If cSPI.cMELRADEXLog.LogIsActive Then
        If FileIO.HashValue Is Nothing Then
          cSPI.cMELRADEXLog.InsertMsg("Hash value not calculated.")
        Else
          cSPI.cMELRADEXLog.InsertMsg(String.Format("Hash value for file is: {0}", FileIO.HashValueString))
        End If
      End If

    Catch ex As Exception
      ' The error is attached and rethrown, so GenerateSignaturesThread records it and still sets
      ' the completion event.
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      'Free rdc generator input buffer
      g_cBaseW.SPI_MemoryFree(OutputPointer.Data)

      'Release file read buffer
      BufferManager.ReleaseBuffer(ReadBuffer)

      'Free rdc generator output buffers
      For i As Integer = 0 To m_RecursionDepth - 1
        g_cBaseW.SPI_MemoryFree(OutputPointers(i).Data)
        g_cBaseW.SPI_MemoryFree(ptrOutputPointers(i))
      Next

      'Release the rdc generator interface
      If Not RdcGen Is Nothing Then
        ' The COM generator is released here rather than left for garbage collection.
        If Marshal.IsComObject(RdcGen) Then Marshal.ReleaseComObject(RdcGen)
        RdcGen = Nothing
      End If

      cSPI.MELRADEXExit(intMELRADEXEntryIndex)
      cSPI.ThreadRelease()
    End Try
  End Sub
#End Region 'GenerateSignatures

#Region "GenerateNeedsList"

  ''' <summary>
  ''' Waits for the seed signatures, then feeds the source signatures for one level through an RDC
  ''' comparator built on the seed signatures, and queues every RdcNeed it emits. It returns True on
  ''' success. Failures are recorded in m_GenerateSignaturesError and give False; if generation
  ''' itself failed, NeedsList is left as the caller passed it.
  ''' </summary>
  Public Function GenerateNeedsList(ByVal RecursionLevel As Integer, _
                                    ByRef NeedsList As Queue(Of RdcNeed)) As Boolean
    Dim MELRADEXEntryIndex As Integer
    Dim rdcError As Integer
    Dim currentNeed As New RdcNeedPointer
    Dim inputPointer As New RdcBufferPointer
    Dim eof As Boolean = False
    Dim eofOutput As Boolean = False
    Dim lastRdcError As RdcError = RdcApi.RdcError.NoError
    Dim ReadBuffer As Byte() = Nothing
    Dim blnReturnValue As Boolean = False

    Try
      cSPI.LogTaskId = m_TracelogidId
      MELRADEXEntryIndex = cSPI.MELRADEXEnter(ModuleName & ".GenerateNeedsList", LandaRia.MELRADEXBase.EnterExitTraceLevels.Intermediate)

      'Wait for signatures to be generated before processing the signature data
      m_SignaturesGenerated.WaitOne()
      If GenerateSignatureError IsNot Nothing Then Exit Function
      If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Generating needs list for level={0:n0}", RecursionLevel))

      NeedsList = New Queue(Of RdcNeed)()

      'Get keyed list of generated signatures for the specified recursion level
      Dim SeedSigItem As DeltaSignatureItem = m_SeedSignatures.Item(RecursionLevel)
      Dim SourceSigItem As DeltaSignatureItem = m_SourceSignatures.Item(RecursionLevel)

      'Reset position for input (source signature) file
      SeedSigItem.FilePosition = 0
      SourceSigItem.FilePosition = 0
      If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("SeedSigs.FileSize={0:n0}, SeedSigs.FilePosition={1:n0}, SourceSigs.FileSize={2:n0}, SourceSigs.FilePosition={3:n0}", SeedSigItem.FileSize, SeedSigItem.FilePosition, SourceSigItem.FileSize, SourceSigItem.FilePosition))

      'Create rdc reader from the seed signature data and create the comparator 
      Dim SeedSigReader As IRdcFileReader = New RDCFileReader(SeedSigItem)
      Dim rdcComparator As IRdcComparator = Nothing

      ' The comparator is given m_InputBufferSize as its buffer size.
      rdcError = m_IRDCLibrary.CreateComparator(SeedSigReader, m_InputBufferSize, rdcComparator)
      If rdcError <> 0 Then
        m_GenerateSignaturesError = New MELRADEXException(cSPI, Nothing, 0 - rdcError, String.Format("Failed to create the RdcComparator. Error={0}", rdcError), MELRADEXBase.EventSeverity.Error, MELRADEXBase.EventCategory.DeltaCopy, "")
        Exit Function
      End If

      'Setup generator input buffer
      ReadBuffer = BufferManager.GetBuffer(m_InputBufferSize)
      inputPointer.Size = 0
      inputPointer.Used = 0
      inputPointer.Data = g_cBaseW.SPI_MemoryAllocate(m_InputBufferSize + 16)

      'Main processing loop which will continue to process the source signature until
      'eof is reached.
      Dim TotalBytesRead As Long = 0
      eof = False
      eofOutput = False

      ' The loop ends when the comparator reports that all output is done, not when input runs
      ' out.
      While rdcError = 0 AndAlso eofOutput = False

        'Check to see if we need to get more data for the input buffer
        If (inputPointer.Size = inputPointer.Used AndAlso Not eof) Then
          Dim InputBytesRead As Integer = 0
          InputBytesRead = SourceSigItem.Read(ReadBuffer, 0, m_InputBufferSize)
          TotalBytesRead += InputBytesRead
          inputPointer.Size = InputBytesRead
          inputPointer.Used = 0
          Marshal.Copy(ReadBuffer, 0, inputPointer.Data, InputBytesRead)
          If InputBytesRead = 0 Then
            eof = True
          End If
        End If

        'Set output buffer to read back one need.
        currentNeed.Size = 256
        currentNeed.Used = 0
        If currentNeed.Data = IntPtr.Zero Then currentNeed.Data = g_cBaseW.SPI_MemoryAllocate(Marshal.SizeOf(GetType(RdcNeed)) * 256)
        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Before eof={4}, eofoutput={5}, Comparator.Process InputPointer size={0:n0}, used={1:n0}" & Environment.NewLine & "OutputPointer size={2:n0}, used={3:n0}", inputPointer.Size, inputPointer.Used, currentNeed.Size, currentNeed.Used, eof, eofOutput))

        'Process the next needs block
        rdcError = rdcComparator.Process(eof, eofOutput, inputPointer, currentNeed, lastRdcError)
        ' A failing return value or a nonzero RdcError is recorded as a program error, and the
        ' function returns False; the Finally still frees the buffers.
        If rdcError <> 0 OrElse lastRdcError <> RdcApi.RdcError.NoError Then
          m_GenerateSignaturesError = New MELRADEXException(cSPI, Nothing, 0 - rdcError, String.Format("Comparator.Process returned error={0}, RdcErr={1}", rdcError, lastRdcError), MELRADEXBase.EventSeverity.Error, MELRADEXBase.EventCategory.ProgramError, "")
          Exit Function
        End If
        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("After eof={4}, eofoutput={5}, Comparator.Process InputPointer size={0:n0}, used={1:n0}" & Environment.NewLine & "OutputPointer size={2:n0}, used={3:n0}", inputPointer.Size, inputPointer.Used, currentNeed.Size, currentNeed.Used, eof, eofOutput))

        'Retrieve data back from current need
        Dim rdcNeedPtr As IntPtr = currentNeed.Data
        Dim CurrentNeedX As New RdcNeed
        Dim rdcNeedSize As Integer = Marshal.SizeOf(CurrentNeedX)

        ' Walks the array of needs returned in this pass. With Used = 3 the structures are read at
        ' byte offsets 0, rdcNeedSize and 2 × rdcNeedSize.
        For i As Integer = 1 To currentNeed.Used
          CurrentNeedX = CType(Marshal.PtrToStructure(rdcNeedPtr, GetType(RdcNeed)), RdcNeed)
          NeedsList.Enqueue(CurrentNeedX)
          rdcNeedPtr += rdcNeedSize
        Next
      End While
      blnReturnValue = True

    Catch ex As Exception
      ' The buffer state and the last RDC results are logged before the error is recorded, and the
      ' function then returns False instead of throwing.
      If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("After exception eof={4}, eofoutput={5}, InputPointer size={0:n0}, used={1:n0}" & Environment.NewLine & "OutputPointer size={2:n0}, used={3:n0}" & Environment.NewLine & "Last Result={6}, Last RDCErr={7}", inputPointer.Size, inputPointer.Used, currentNeed.Size, currentNeed.Used, eof, eofOutput, rdcError, lastRdcError))
      SPI_AssertErrAttach(ex)
      m_GenerateSignaturesError = New MELRADEXException(cSPI, ex, 0, String.Format("Unexpected error generating needs list. Last Result={0}, Last RDCErr={1}", rdcError, lastRdcError), MELRADEXBase.EventSeverity.Error, MELRADEXBase.EventCategory.ProgramError, "")
    Finally
      g_cBaseW.SPI_MemoryFree(inputPointer.Data)
      g_cBaseW.SPI_MemoryFree(currentNeed.Data)
      BufferManager.ReleaseBuffer(ReadBuffer)
      cSPI.MELRADEXExit(MELRADEXEntryIndex)
    End Try

    Return blnReturnValue
  End Function

#End Region 'GenerateNeedsList

#Region "GetSignatureHeaders"

  ''' <summary>
  ''' Waits for generation, then builds a header of 12-byte records, each a 4-byte level followed by
  ''' an 8-byte size, highest level first. Depth 3 gives 36 bytes laid out as [3, size3][2,
  ''' size2][1, size1]. It returns Nothing after a generation error or its own failure.
  ''' </summary>
  Public Function GetSignatureHeaders() As FileBuffer
    Dim MELRADEXEntryIndex As Integer
    Dim ReturnValue As FileBuffer = Nothing

    Try
      cSPI.LogTaskId = m_TracelogidId
      MELRADEXEntryIndex = cSPI.MELRADEXEnter(ModuleName & ".GetSignatureHeaders", LandaRia.MELRADEXBase.EnterExitTraceLevels.Intermediate)

      'Wait for signatures to be generated before returning header information.
      m_SignaturesGenerated.WaitOne()
      ' Exit Try skips to the Finally, so ReturnValue stays Nothing.
      If Not m_GenerateSignaturesError Is Nothing Then Exit Try

      'Allocate header space
      Dim Hdr As New SignatureHdr
      Dim blnReturnValue As New FileBuffer
      ' The pooled buffer is requested at 12 bytes per level; BytesProcessed and DataInBuffer mark
      ' how much of it is used.
      blnReturnValue.Buffer = BufferManager.GetBuffer(Marshal.SizeOf(Hdr) * m_RecursionDepth)
      blnReturnValue.BlockType = FileBuffer.sectDescFlags.secDataSignature

      'Build the signature header for the file
      blnReturnValue.SequenceNumber = 1
      Dim ReturnOffset As Integer = 0

      'Summarize the signature recursion length.
      For Each BlockToReturn As KeyValuePair(Of Integer, DeltaSignatureItem) In m_SeedSignatures.Reverse
        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Return header for level={0:n0}, length={1:n0}", BlockToReturn.Key, BlockToReturn.Value.FileSize))
        ' BitConverter writes bytes in the machine's byte order, which SetSourceSignatures reads
        ' back with the same class.
        Dim Data As Byte() = BitConverter.GetBytes(BlockToReturn.Key)
        Array.Copy(Data, 0, blnReturnValue.Buffer, ReturnOffset, Data.Length)
        ReturnOffset += Data.Length
        blnReturnValue.BytesProcessed += Data.Length
        ' SetSourceSignatures reads this size field as 8 bytes.
        Data = BitConverter.GetBytes(BlockToReturn.Value.FileSize)
        Array.Copy(Data, 0, blnReturnValue.Buffer, ReturnOffset, Data.Length)
        ReturnOffset += Data.Length
        blnReturnValue.BytesProcessed += Data.Length
      Next
      blnReturnValue.DataInBuffer = blnReturnValue.BytesProcessed
      ReturnValue = blnReturnValue

    Catch ex As Exception
      ' Any failure is recorded rather than thrown, and Nothing is returned.
      m_GenerateSignaturesError = New MELRADEXException("Unexpected error.", ex)
    Finally
      cSPI.MELRADEXExit(MELRADEXEntryIndex)
    End Try

    Return ReturnValue
  End Function
#End Region 'GetSignatureHeaders

#Region "SetSourceSignatures"

  ''' <summary>
  ''' Parses the peer's signature header into empty source items, one per accepted level, positions
  ''' the seed file on the stream named in FileBuf, and starts seed signature generation. It returns
  ''' the level chosen as smallest to process, or 1 when no accepted level is small enough.
  ''' </summary>
  Public Function SetSourceSignatures(ByVal FileBuf As FileBuffer, ByVal ParentTask As FileTask) As Integer
    Dim MELRADEXEnterIndex As Integer
    Dim SmallestLevelSignature As Integer = 1

    Try
      cSPI.LogTaskId = m_TracelogidId
      MELRADEXEnterIndex = cSPI.MELRADEXEnter(ModuleName & ".SetSourceSignatures", LandaRia.MELRADEXBase.EnterExitTraceLevels.Intermediate)
      If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("FileBuf.StreamId={0}, ParentTaskId={1}, m_SeedFile={2}", FileBuf.StreamId.ToString, If(ParentTask Is Nothing, "(Nothing)", ParentTask.TaskId.ToString), If(m_SeedFile Is Nothing, "(Nothing)", "exists")))

      ' BytesProcessed, not the buffer length, limits how much of the header is parsed.
      Dim BytesLeft As Integer = FileBuf.BytesProcessed
      Dim CurrentOffset As Integer = 0

      'Clear out source signatures  
      m_SourceSignatures = New SortedList(Of Integer, DeltaSignatureItem)
      ' A record is read only when 12 bytes remain both in BytesProcessed and in the buffer; a
      ' trailing partial record is ignored.
      Do While BytesLeft >= 12 AndAlso FileBuf.Buffer IsNot Nothing AndAlso CurrentOffset + 12 <= FileBuf.Buffer.Length
        Dim recursionLevel As Integer = BitConverter.ToInt32(FileBuf.Buffer, CurrentOffset)
        BytesLeft -= 4
        CurrentOffset += 4
        Dim fileSize As Long = BitConverter.ToInt64(FileBuf.Buffer, CurrentOffset)
        BytesLeft -= 8
        CurrentOffset += 8

        ' Records with a level outside 1..m_RecursionDepth, a negative size or a repeated level
        ' are skipped. Open must have set the depth first, because with -1 no level is accepted.
        If recursionLevel >= 1 AndAlso recursionLevel <= m_RecursionDepth AndAlso fileSize >= 0 AndAlso
           Not m_SourceSignatures.ContainsKey(recursionLevel) Then
          Dim newSigItem As New DeltaSignatureItem(recursionLevel, fileSize, ParentTask)
          m_SourceSignatures.Add(recursionLevel, newSigItem)
          'A level whose signature data is under 300 KB becomes the smallest level to process
          If (fileSize \ (1024 * 100)) < 3 Then
            SmallestLevelSignature = recursionLevel
          End If
        End If
      Loop

      'Position the seed file on the stream being compared
      If FileBuf.StreamId <> 0 AndAlso
       m_SeedFile.UsingBackupRead Then
        ' Repositioning applies only to a nonzero stream id on a seed opened for backup reads, so
        ' that generation reads the stream being compared.
        CType(m_SeedFile.FileStream, MELRADEXBackupStream).RepositionToStream(FileBuf.StreamId, _
                    FileBuf.StreamName, _
                    False)
      End If

      'Start generating signatures from the seed data.
      StartSignatureGeneration(m_SeedFile, ParentTask)

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.MELRADEXExit(MELRADEXEnterIndex)
    End Try

    Return SmallestLevelSignature
  End Function

#End Region 'SetSourceSignatures

#Region "ReturnSignatures"

  ''' <summary>
  ''' Sends the next block of one seed signature level to ParentTask, optionally deflated. Progress
  ''' lives in the need's FileOffset, BytesRemaining, CompressClass and CompressedBuffer, so callers
  ''' repeat the call until the need is used up. Failures are recorded in m_GenerateSignaturesError
  ''' and give False.
  ''' </summary>
  Public Function ReturnSignatures(ByVal ParentTask As FileTask, _
                                   ByVal DeltaRequestStateToProcess As DeltaRequestState, _
                                   ByVal CompressData As Boolean, _
                                   ByVal LastNeedInBatch As Boolean) As Boolean
    Dim MELRADEXEntryIndex As Integer
    Dim CurrentSeedSigItem As DeltaSignatureItem = Nothing
    Dim SeedFileStream As MemoryMappedViewStream = Nothing
    Dim finalBlock As Boolean = False
    Dim blnReturnValue As Boolean = False

    Try
      cSPI.LogTaskId = m_TracelogidId
      MELRADEXEntryIndex = cSPI.MELRADEXEnter(ModuleName & ".ReturnSignatures", LandaRia.MELRADEXBase.EnterExitTraceLevels.Intermediate)

      'Wait for the signatures to be generated before starting to return signatures
      m_SignaturesGenerated.WaitOne()
      If Not m_GenerateSignaturesError Is Nothing Then Exit Try

      'Get the seed parameters for this call
      Dim CurrentNeed As NeedCopyState = DeltaRequestStateToProcess.CurrentNeed
      Dim recursionLevel As Integer = DeltaRequestStateToProcess.DeltaRequestNowProcessing.SignatureLevel
      Dim startOffset As Long = CurrentNeed.FileOffset
      ' A forced EOF makes the final block also close the data group, just as when this is the
      ' last need in the batch.
      Dim ApplyEOF As Boolean = CBool(DeltaRequestStateToProcess.DeltaRequestNowProcessing.Flags And DeltaRequest.DeltaRequestFlags.ForceEOFFlag)

      If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Returning DestComServerName={0}, RecursionLevel={1:n0}, ForceEofFlag={2}, CompressData={3}" & Environment.NewLine & "m_InputBufferSize={4:n0}, FileOffset={5:n0}, BytesRemaining={6:n0}", DeltaRequestStateToProcess.DestComServerName, recursionLevel, ApplyEOF, CompressData, m_InputBufferSize, startOffset, CurrentNeed.BytesRemaining))

      'Get the seed signature object for the requested signature level
      If Not m_SeedSignatures.TryGetValue(recursionLevel, CurrentSeedSigItem) Then
        m_GenerateSignaturesError = New MELRADEXException(cSPI, Nothing, 0, String.Format("Requested signature level {0} does not exist.", recursionLevel), MELRADEXBase.EventSeverity.Error, MELRADEXBase.EventCategory.ProgramError, "")
        Exit Try
      End If

      'Initialize the compress class if not already created
      If CompressData Then
        ' One deflater is created per need and kept in it, so a compressed stream continues across
        ' calls.
        If CurrentNeed.CompressClass Is Nothing Then
          CurrentNeed.CompressClass = New MELRADEXCompress()
          CurrentNeed.CompressClass.Initialize(Ionic.Zlib.CompressionMode.Compress)
        End If
      End If


      'Get a read stream into the seed file.
      SeedFileStream = CurrentSeedSigItem.GetReadView(startOffset, CurrentNeed.BytesRemaining)
      If CurrentNeed.BytesRemaining = 0 Then CurrentNeed.BytesRemaining = SeedFileStream.Length

      'Create a new data block for the results from the MMF
      Dim ReturnBlock As New FileBuffer
      ReturnBlock.Buffer = BufferManager.GetBuffer(m_InputBufferSize)
      ReturnBlock.BlockType = FileBuffer.sectDescFlags.secData
      ' Each call takes the next block sequence number; it is reset to 0 when a block closes the
      ' data group.
      DeltaRequestStateToProcess.LastDeltaBlockSeq += 1
      ReturnBlock.SequenceNumber = DeltaRequestStateToProcess.LastDeltaBlockSeq
      ' The view's position plus startOffset gives the block's offset within the whole signature
      ' item.
      ReturnBlock.BlockOffset = SeedFileStream.Position + startOffset
      ReturnBlock.SignatureRecursionLevel = recursionLevel

      'Get data to return.  Do not exceed bytes remaining on machine
      Dim BytesRead As Integer = 0
      Dim bytesTrying As Integer 'We don't want more actual bytes read then need to be returned.
      bytesTrying = m_InputBufferSize
      BytesRead = SeedFileStream.Read(ReturnBlock.Buffer, 0, bytesTrying)
      ReturnBlock.BytesProcessed = BytesRead
      ReturnBlock.DataInBuffer = BytesRead
      CurrentNeed.BytesRemaining -= BytesRead
      CurrentNeed.FileOffset += BytesRead
      ' The block is final on a short read or when nothing remains. With 250,000 bytes remaining
      ' and a 100,000-byte buffer, the third call reads 50,000 bytes and is final.
      finalBlock = BytesRead < bytesTrying OrElse CurrentNeed.BytesRemaining = 0

      If CompressData Then
        'Compress the data if specified
        CurrentNeed.CompressClass.SetInputBuffer(ReturnBlock.Buffer, 0, ReturnBlock.DataInBuffer)
        Dim CompressDone As Boolean = False
        Dim FinalBuffHdr As Boolean = False
        Dim TotalBytesOut As Long = 0
        Do
          'Gets an output buffer. Two paths here, a new buffer or one being continued
          If CurrentNeed.CompressedBuffer Is Nothing Then
            CurrentNeed.CompressedBuffer = New FileBuffer
            CurrentNeed.CompressedBuffer.Buffer = BufferManager.GetBuffer(m_InputBufferSize, True)
            With CurrentNeed.CompressedBuffer
              .BlockType = ReturnBlock.BlockType Or FileBuffer.sectDescFlags.secCompressInflate
              .SequenceNumber = DeltaRequestStateToProcess.LastDeltaBlockSeq
              .BlockOffset = ReturnBlock.BlockOffset + CurrentNeed.CompressClass.InputBufferOffset
              .SignatureRecursionLevel = ReturnBlock.SignatureRecursionLevel
            End With
            CurrentNeed.CompressClass.SetOutputBuffer(CurrentNeed.CompressedBuffer.Buffer, 0)
          End If

          'Updates ZLib output buffer with current amount of data that has been compressed.
          TotalBytesOut += CurrentNeed.CompressClass.DeflateBuffer(finalBlock, CompressDone, _
                                                        CurrentNeed.CompressedBuffer.DataInBuffer, FinalBuffHdr)

          If finalBlock Then
            ' The end-of-data flags are set only once the deflater has finished the final input,
            ' and only once per buffer, guarded by FinalBuffHdr.
            If CompressDone AndAlso Not FinalBuffHdr Then
              CurrentNeed.CompressedBuffer.BlockType = CurrentNeed.CompressedBuffer.BlockType Or FileBuffer.sectDescFlags.secEndOfData
              If LastNeedInBatch OrElse ApplyEOF Then
                CurrentNeed.CompressedBuffer.BlockType = CurrentNeed.CompressedBuffer.BlockType Or FileBuffer.sectDescFlags.secEndOfDataGroup
                DeltaRequestStateToProcess.LastDeltaBlockSeq = 0
              End If
              FinalBuffHdr = True
            End If
          End If

          ' Reduce the buffer size by taking the datalen and allocating a new buffer. Then we copy the data 
          ' from the old buffer to the new buffer. Then we release the old buffer.
          If FinalBuffHdr Then
            ' When the buffer has more than 8 KB of slack, the data moves to a right-sized pooled
            ' buffer. For example, 20,000 compressed bytes against a 100,000-byte buffer gives
            ' 28,192 < 100,000, so the data is copied.
            If ReturnBlock.Buffer.Length > (CurrentNeed.CompressedBuffer.DataInBuffer + 8192) Then
              Dim SourceBuffer As Byte()
              SourceBuffer = CurrentNeed.CompressedBuffer.Buffer
              CurrentNeed.CompressedBuffer.Buffer = BufferManager.GetBuffer(CurrentNeed.CompressedBuffer.DataInBuffer)
              If CurrentNeed.CompressedBuffer.DataInBuffer > 0 Then
                Array.Copy(SourceBuffer, _
                           0, _
                           CurrentNeed.CompressedBuffer.Buffer, _
                           0, _
                           CurrentNeed.CompressedBuffer.DataInBuffer)
              End If
              BufferManager.ReleaseBuffer(SourceBuffer)
            End If
            ParentTask.ReturnDeltaBlock(CurrentNeed.CompressedBuffer, DeltaRequestStateToProcess)

            ' The buffer now belongs to ParentTask, and clearing the reference makes the next call
            ' start a new one.
            CurrentNeed.CompressedBuffer = Nothing
          End If
        Loop Until CompressDone

        'Free original buffer, it is back in the compress buffer if data is available
        BufferManager.ReleaseBuffer(ReturnBlock.Buffer)
        ReturnBlock = Nothing
      Else
        'Reduce the size of the buffer if we have a lot of extra allocation
        If ReturnBlock.Buffer.Length > (BytesRead + 8192) Then
          Dim SourceBuffer As Byte()
          SourceBuffer = ReturnBlock.Buffer
          ReturnBlock.Buffer = BufferManager.GetBuffer(BytesRead)
          If ReturnBlock.Buffer.Length > 0 Then
            Array.Copy(SourceBuffer, _
                       0, _
                       ReturnBlock.Buffer, _
                       0, _
                       BytesRead)
          End If

          BufferManager.ReleaseBuffer(SourceBuffer)
        End If

        If finalBlock Then
          ReturnBlock.BlockType = ReturnBlock.BlockType Or FileBuffer.sectDescFlags.secEndOfData
          ' In a single-line If, the statement after the colon is also conditional, so the
          ' sequence number resets only when the group flag is set.
          If LastNeedInBatch OrElse ApplyEOF Then ReturnBlock.BlockType = ReturnBlock.BlockType Or FileBuffer.sectDescFlags.secEndOfDataGroup : DeltaRequestStateToProcess.LastDeltaBlockSeq = 0
        End If
        ParentTask.ReturnDeltaBlock(ReturnBlock, DeltaRequestStateToProcess)

      End If
      blnReturnValue = True

    Catch ex As Exception
      ' Any failure is recorded rather than thrown, and False is returned.
      m_GenerateSignaturesError = New MELRADEXException("Unexpected error.", ex)
    Finally
      ' The view is disposed on every call, so each call maps a fresh one at the updated offset.
      If SeedFileStream IsNot Nothing Then SeedFileStream.Dispose()
      cSPI.MELRADEXExit(MELRADEXEntryIndex)
    End Try

    Return blnReturnValue
  End Function

#End Region 'ReturnSignatures

#Region "CopySeedSignaturesForNeed"

  ''' <summary>
  ''' Copies BytesToCopy bytes of one level's seed signature, starting at StartOffset, onto the end
  ''' of the source signature item for that level. It can then mark that item at EOF. It returns
  ''' False and records the error when the level is missing, a write falls short or the total copied
  ''' differs from the request.
  ''' </summary>
  Public Function CopySeedSignaturesForNeed(ByVal RecursionLevel As Integer, _
                                            ByVal StartOffset As Long, _
                                            ByVal BytesToCopy As Long, _
                                            ByVal MarkEof As Boolean) As Boolean
    Dim MELRADEXEntryIndex As Integer
    Dim CurrentSeedSigItem As DeltaSignatureItem = Nothing
    Dim CurrentSourceSigItem As DeltaSignatureItem = Nothing
    Dim SeedFileStream As MemoryMappedViewStream = Nothing
    Dim SigCopyBuffer As Byte() = Nothing
    Dim NumBytesCopied As Long = 0
    Dim blnReturnValue As Boolean = False

    Try
      MELRADEXEntryIndex = cSPI.MELRADEXEnter(ModuleName & ".CopySeedSignaturesForNeed", LandaRia.MELRADEXBase.EnterExitTraceLevels.Intermediate)

      'Get a buffer for copying the seed signatures for matches
      SigCopyBuffer = BufferManager.GetBuffer(m_InputBufferSize)

      'Get the seed signature object for the requested signature level
      If Not m_SeedSignatures.TryGetValue(RecursionLevel, CurrentSeedSigItem) Then
        m_GenerateSignaturesError = New MELRADEXException(cSPI, Nothing, 0, String.Format("Requested seed signature level {0} does not exist.", RecursionLevel), MELRADEXBase.EventSeverity.Error, MELRADEXBase.EventCategory.ProgramError, "")
        Exit Try

      End If

      ' Item throws if the source list lacks this level, and the Catch below records it.
      CurrentSourceSigItem = m_SourceSignatures.Item(RecursionLevel)

      'Get a read stream into the seed file.
      SeedFileStream = CurrentSeedSigItem.GetReadView(StartOffset, BytesToCopy)

      'Copy the sig data for the segment from the seed file to the source file.

      Dim bytesRead As Integer
      Dim bytesToRead As Integer
      Dim Eof As Boolean = False
      ' The loop reads buffer-sized chunks until a short read. With a 100,000-byte buffer, 250,000
      ' bytes come as 100,000, 100,000 and 50,000; exactly 200,000 needs a third read that returns
      ' 0.
      Do
        bytesRead = 0
        bytesToRead = SigCopyBuffer.Length
        bytesRead = SeedFileStream.Read(SigCopyBuffer, 0, bytesToRead)
        Eof = bytesRead < bytesToRead

        'Copy data to the source signature
        If bytesRead > 0 Then
          Dim BytesWritten As Integer = 0
          CurrentSourceSigItem.Write(SigCopyBuffer, 0, bytesRead, BytesWritten)
          If BytesWritten <> bytesRead Then
            m_GenerateSignaturesError = New MELRADEXException(cSPI, Nothing, 0, String.Format("Error writing to signature file.  Bytes written = {0}/Expected={1}", BytesWritten, bytesRead), MELRADEXBase.EventSeverity.Error, MELRADEXBase.EventCategory.ProgramError, "")
            Exit Try
          End If
          NumBytesCopied += BytesWritten
        End If

      Loop While Not Eof

      'Confirm equal bytes copiedd
      If NumBytesCopied <> BytesToCopy Then
        m_GenerateSignaturesError = New MELRADEXException(cSPI, Nothing, 0, String.Format("Error copying signature data.  Bytes copied = {0}/Expected={1}", NumBytesCopied, BytesToCopy), MELRADEXBase.EventSeverity.Error, MELRADEXBase.EventCategory.ProgramError, "")
        Exit Try
      End If

      If MarkEof Then CurrentSourceSigItem.MarkEOF()
      blnReturnValue = True

    Catch ex As Exception
      m_GenerateSignaturesError = New MELRADEXException("Unexpected error.", ex)
    Finally
      If SeedFileStream IsNot Nothing Then SeedFileStream.Dispose()
      BufferManager.ReleaseBuffer(SigCopyBuffer)
      cSPI.MELRADEXExit(MELRADEXEntryIndex)
    End Try

    Return blnReturnValue
  End Function

#End Region 'CopySeedSignaturesForNeed

#Region "ReceiverSourceSignatures"
  ''' <summary>
  ''' Appends one incoming block to the source signature item of its level, inflating it first when
  ''' it is flagged as compressed. It returns the bytes written. FileBuf.Buffer is always released,
  ''' even on error, so the caller must not reuse it, and exceptions are rethrown.
  ''' </summary>
  Public Function ReceiveSourceSignatures(ByVal FileBuf As FileBuffer) As Integer
    Dim returnValue As Integer
    Dim MELRADEXEntryIndex As Integer
    Dim TargetSigItem As DeltaSignatureItem = Nothing
    Dim EOFBlock As Boolean
    Dim CompressDataBlock As Boolean
    Dim LastBlockInStream As Boolean
    Dim OutputBuffer As FileBuffer
    Dim InflateError As MELRADEXException
    Dim FirstBlock As Boolean
    Dim LastBlock As Boolean
    Dim BytesWritten As Integer
    Dim TotalBytesWritten As Integer

    Try
      cSPI.LogTaskId = m_TracelogidId
      MELRADEXEntryIndex = cSPI.MELRADEXEnter(ModuleName & ".ReceiveSourceSignatures", LandaRia.MELRADEXBase.EnterExitTraceLevels.Intermediate)
      EOFBlock = (FileBuf.BlockType And FileBuffer.sectDescFlags.secEndOfDataGroup) <> 0
      LastBlockInStream = (FileBuf.BlockType And FileBuffer.sectDescFlags.secEndOfData) <> 0
      CompressDataBlock = (FileBuf.BlockType And FileBuffer.sectDescFlags.secCompressInflate) <> 0
      If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(FileBuf.ToString)

      'Get the signature segment to which the signature data is associated with
      TargetSigItem = m_SourceSignatures.Item(FileBuf.SignatureRecursionLevel)

      If CompressDataBlock Then
        If m_DecompressClass Is Nothing Then
          m_DecompressClass = New MELRADEXCompress()
          m_DecompressClass.Initialize(Ionic.Zlib.CompressionMode.Decompress)
        End If
        ' Each compressed block becomes the inflater's new input; the inflater and its output
        ' buffer persist between calls.
        m_DecompressClass.SetInputBuffer(FileBuf.Buffer, FileBuf.BufferOffset, FileBuf.DataInBuffer)
      End If

      ' An uncompressed block starts with both flags True, so the loop runs once and writes
      ' FileBuf itself. For compressed data, InflateBuffer updates both flags, and the loop
      ' repeats until it reports FirstBlock.
      FirstBlock = Not CompressDataBlock
      LastBlock = Not CompressDataBlock
      OutputBuffer = FileBuf
      Do
        'If compressed, decompress the data and check to see if we have an inbound buffer
        If CompressDataBlock Then
          If m_DecompressedBuffer Is Nothing Then
            m_DecompressedBuffer = New FileBuffer
            m_DecompressedBuffer.Buffer = BufferManager.GetBuffer(m_InputBufferSize)
            m_DecompressClass.SetOutputBuffer(m_DecompressedBuffer.Buffer, 0)
          End If
          InflateError = Nothing
          m_DecompressClass.InflateBuffer(LastBlockInStream, FirstBlock, _
                                          m_DecompressedBuffer.DataInBuffer, LastBlock, _
                                          InflateError)
          If InflateError IsNot Nothing Then Throw InflateError

          'If we are flushing all the compression breaks check here to see if compress queues should be
          'flushed.
          If LastBlockInStream Then
            ' At end of stream, pending output is written even if InflateBuffer did not flag it as
            ' last, so no partial buffer is left in m_DecompressedBuffer.
            If FirstBlock AndAlso Not LastBlock Then LastBlock = True
          End If


          OutputBuffer = m_DecompressedBuffer
        End If

        If LastBlock Then
          'Write the updated data to the current read stream
          BytesWritten = 0
          ' Each write appends to the item. The decompressed buffer is then released, so the next
          ' inflate pass allocates a fresh one.
          TargetSigItem.Write(OutputBuffer.Buffer, _
                                 0, _
                                 OutputBuffer.DataInBuffer, _
                                 BytesWritten)

          If BytesWritten <> OutputBuffer.DataInBuffer Then Throw New ApplicationException("Error writing signature file.")
          TotalBytesWritten += BytesWritten

          'Release compressed buffer
          If m_DecompressedBuffer IsNot Nothing Then
            BufferManager.ReleaseBuffer(m_DecompressedBuffer.Buffer)
            m_DecompressedBuffer = Nothing
          End If
        End If
      Loop Until FirstBlock = True

      'Release compression resources at the end of the file.
      If LastBlockInStream Then
        ' The inflater is dropped at end of stream, so the next compressed block starts a new one.
        m_DecompressClass = Nothing
      End If


      'Mark the signature file EOF at the end of the data group.
      If EOFBlock Then
        ' A data-group end marks the level's item at EOF, which allows it to be read back in
        ' GenerateNeedsList.
        TargetSigItem.MarkEOF()
        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("MarkEOF called for Signature file level {0:n0}, length={1:n0}", FileBuf.SignatureRecursionLevel, TargetSigItem.FileSize))
      End If

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      returnValue = TotalBytesWritten
      ' The incoming buffer goes back to the pool on every path.
      BufferManager.ReleaseBuffer(FileBuf.Buffer)
      cSPI.MELRADEXExit(MELRADEXEntryIndex)
    End Try

    Return returnValue
  End Function

#End Region 'ReceiveSourceSignatures

#Region "CloseFile"

  ''' <summary>
  ''' Closes the seed file and makes CopyStats.BytesFromLocal equal to the seed's AllStreamsSum. It
  ''' returns True when no seed file is open.
  ''' </summary>
  Public Function CloseFile(ByVal CopyStats As CopyStats) As Boolean
    Dim MELRADEXEntryIndex As Integer
    Dim blnReturnValue As Boolean = True

    Try
      MELRADEXEntryIndex = cSPI.MELRADEXEnter(ModuleName & ".CloseFile", LandaRia.MELRADEXBase.EnterExitTraceLevels.Intermediate)
      If m_SeedFile IsNot Nothing Then
        ' The close result becomes the return value, and its stats are passed on through
        ' CopyStats.
        blnReturnValue = m_SeedFile.CloseFile(CopyStats, False, Nothing)
        With CopyStats
          If .BytesFromLocal <> m_SeedFile.AllStreamsSum Then
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Updating BytesFromLocal from {0:n0} to {1:n0}", .BytesFromLocal, m_SeedFile.AllStreamsSum))
            .BytesFromLocal = m_SeedFile.AllStreamsSum
          End If
        End With  'CopyStats
      End If

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.MELRADEXExit(MELRADEXEntryIndex)
    End Try

    Return blnReturnValue
  End Function

#End Region 'CloseFile

#Region "IDisposable"

  Private disposedValue As Boolean ' To detect redundant calls

  ' IDisposable
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    ' The cancel flag is set first so the generator stops at its next read. The generator gets
    ' up to 5 seconds before the files and signature items it writes to are disposed; a task
    ' still running then is left undisposed.
    If Not Me.disposedValue Then
      If disposing Then
        'Release managed resources
        m_CancelDeltas = True

        If m_SigTask IsNot Nothing Then
          ' A task that ends within 5 seconds is disposed; on timeout only the reference is
          ' dropped.
          If m_SigTask.Wait(5000) Then m_SigTask.Dispose()
          m_SigTask = Nothing
        End If

        'Delete files and dispose
        If m_SeedFile IsNot Nothing Then
          FileIOItem.DisposeFileIOClass(m_SeedFile)
          m_SeedFile = Nothing
        End If

        If m_SourceSignatures IsNot Nothing Then
          ' Every signature item is disposed before its list is cleared.
          For Each Sig In m_SourceSignatures.Values
            Sig.Dispose()
          Next
          m_SourceSignatures.Clear()
          m_SourceSignatures = Nothing
        End If

        If m_SeedSignatures IsNot Nothing Then
          For Each Sig In m_SeedSignatures.Values
            Sig.Dispose()
          Next
          m_SeedSignatures.Clear()
          m_SeedSignatures = Nothing
        End If

        ' The event is disposed after the task has had its chance to set it.
        If m_SignaturesGenerated IsNot Nothing Then
          m_SignaturesGenerated.Dispose()
          m_SignaturesGenerated = Nothing
        End If

        If m_DecompressClass IsNot Nothing Then
          m_DecompressClass.Dispose()
          m_DecompressClass = Nothing
        End If

        If m_DecompressedBuffer IsNot Nothing Then
          BufferManager.ReleaseBuffer(m_DecompressedBuffer.Buffer)
          m_DecompressedBuffer = Nothing
        End If

        m_ParentFile = Nothing
        m_SeedFile = Nothing
        m_IRDCLibrary = Nothing
        rdcSimGenerator = Nothing
        m_GenerateSignaturesError = Nothing

      End If

    End If
    ' The flag is set on every call, so later calls do nothing.
    Me.disposedValue = True
  End Sub

  ' This code added by Visual Basic to correctly implement the disposable pattern.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

#End Region

#Region "GenerateSignaturesThread"
  ''' <summary>
  ''' Task body for StartSignatureGeneration. It runs GenerateSignatures, records any failure as
  ''' m_GenerateSignaturesError with message 5006, and sets m_SignaturesGenerated on every path, so
  ''' waiters are always released.
  ''' </summary>
  Private Sub GenerateSignaturesThread(ByVal FileClass As FileIOItem, _
                                       ByVal ParentTask As FileTask, _
                                       ByVal LogTaskId As String)
    Dim intMELRADEXEntryIndex As Integer

    Try
      cSPI.LogTaskId = LogTaskId
      ' Log lines on this thread are buffered up to the default limit and flushed in the Finally.
      cSPI.cMELRADEXLog.BufferedLinesMax = ServiceBus.DefaultBufferedLinesMax
      intMELRADEXEntryIndex = cSPI.MELRADEXEnter(ModuleName & ".GenerateSignaturesThread", LandaRia.MELRADEXBase.EnterExitTraceLevels.Intermediate)
      GenerateSignatures(FileClass, ParentTask)
    Catch ex As Exception
      m_GenerateSignaturesError = New MELRADEXException(SPI_Msg(5006), ex)
      SPI_AssertNotify(ex)
    Finally
      ' The event is set even after a failure. Waiters then check m_GenerateSignaturesError to
      ' tell the outcomes apart.
      m_SignaturesGenerated.Set()
      cSPI.MELRADEXExit(intMELRADEXEntryIndex)
      cSPI.cMELRADEXLog.FlushBufferedLines()
      cSPI.ThreadRelease()
    End Try
  End Sub
#End Region 'GenerateSignaturesThread

End Class  'MELRADEXDelta
