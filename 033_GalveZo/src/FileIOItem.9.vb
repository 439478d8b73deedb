' Tracks and checks file I/O for a FileIOItem: it does the bookkeeping after each read or write,
' checks that a file is unchanged, and prepares destination folders before a write. WaitOnIo runs
' once per completed block. It updates the byte counters, detects EOF and feeds the running hash.
' CRCCalcToPosition reads forward through the file in chunks. VerifyFile compares the file's
' current size, write time and attributes with those stored in m_FileRequest2.
' VerifyDestinationFolder checks the destination before a write and calls MakeNestedDirs, which
' builds the missing folder chain one level at a time through CreateDirectory, holding a lock
' shared by all instances while each folder is created.
Imports System.Threading
Imports Azure
Imports Microsoft.Win32.SafeHandles
Imports ZendaTec
Imports LandaRia
Imports LandaRia.MELRADEXBase
Imports SPIStdBaseWLib
Imports ElvaVo
Imports ElvaVo.MELRADEXEnums
Imports ElvaVo.WinAPIs
Imports System.Runtime.InteropServices
Imports RalveTec
Imports SPICommonSource

Partial Friend Class FileIOItem
   Implements IDisposable

#Region "Attributes"
   ''' <summary>
   ''' Creation disposition used when the file is opened. VerifyDestinationFolder checks the
   ''' existing destination file only when this is OPEN_ALWAYS.
   ''' </summary>
   Private m_OpenCreationDisposition As CreationFlags
   ''' <summary>
   ''' When set, reads come through a MELRADEXBackupStream. WaitOnIo then skips the position-based
   ''' EOF test and leaves that stream's header bytes out of the hash.
   ''' </summary>
   Private m_UseBackupRead As Boolean

   ''' <summary>
   ''' Shared by every instance, so only one CreateDirectory call in the process creates a folder at
   ''' a time. It is held only around the create/retry loop and is released in that loop's Finally.
   ''' </summary>
   Private Shared s_LockCreateFolder As New MELRADEXMutexTraced("s_LockCreateFolder")

#End Region

#Region "Methods"
   ''' <summary>
   ''' Does the bookkeeping for a block that has just been read or written. For writes the byte
   ''' count comes from StreamState.BytesToProcess; for reads it comes from NumBytesRead. Returns
   ''' False only when an exception is caught. The exception is stored in m_LastException rather
   ''' than thrown, so callers must check the result.
   ''' </summary>
   Private Function WaitOnIo(ByVal IsRead As Boolean,
                             ByVal StreamState As StreamState,
                             Optional ByVal NumBytesRead As Integer = 0) As Boolean

      Dim LV_BlockTime As Integer
      Dim LV_RtVal As Boolean = False

      Try

         LV_BlockTime = cSPI.MELRADEXEnter(ModuleName + ".WaitOnIo")

         m_LastError = 0

         ' Once EOF is set, later calls return True at once without touching counters, IOComplete
         ' or the hash.
         If EOF Then
            LV_RtVal = True
            Exit Try
         End If

         Dim LV_BytesTransferred As Integer
         If Not IsRead Then
            LV_BytesTransferred = StreamState.BytesToProcess
            ' The all-streams total counts every write. The data-stream total grows only while the
            ' primary stream is being written.
            m_AllStreamsBytesWritten += StreamState.BytesToProcess
            If m_PrimaryStream Then
               m_DataStreamBytesWritten += StreamState.BytesToProcess
            End If
            If m_FilePathInfo IsNot Nothing Then
               If cSPI.cMELRADEXLog.LogIsActive Then
                  ' Positions are logged as where the block started: the current position has
                  ' already moved past the block, so its size is subtracted.
                  cSPI.cMELRADEXLog.InsertMsg(String.Format("Write File Offset={0:n0}, Stream Offset={1:n0}, Bytes={2:n0}, m_AllStreamsBytesWritten={3:n0}",
                                         CurrentFilePosition - StreamState.BytesToProcess, CurrentStreamPosition - StreamState.BytesToProcess,
                                         StreamState.BytesToProcess, m_AllStreamsBytesWritten) & Environment.NewLine &
                                         "Path=" & m_FilePathInfo.FullPath, True)
               End If
            End If
         Else
            LV_BytesTransferred = NumBytesRead

            If m_FilePathInfo IsNot Nothing Then
               ' The read total grows only when m_FilePathInfo is set, unlike the write totals
               ' above, which grow either way.
               m_TotalReadBytes += NumBytesRead
               If cSPI.cMELRADEXLog.LogIsActive Then
                  cSPI.cMELRADEXLog.InsertMsg(String.Format("Read  File Offset={0:n0}, Stream Offset={1:n0}, Bytes={2:n0}, m_TotalReadBytes={3:n0}",
                                         CurrentFilePosition - NumBytesRead, CurrentStreamPosition - NumBytesRead, NumBytesRead, m_TotalReadBytes) & Environment.NewLine &
                                         "Path=" & m_FilePathInfo.FullPath, True)
               End If

               ' Catches end of file before a zero-byte read happens. Backup reads are skipped
               ' here; a zero-byte read in the Finally still ends them. For example, with a
               ' 1,000-byte file, a read that leaves the position at 1,000 sets EOF now instead of
               ' on the next call.
               If Not EOF AndAlso Not m_UseBackupRead AndAlso CurrentStreamPosition > 0 Then
                  If IsEFS Then
                     EOF = DirectCast(m_FileStream, SPIEFSStream).EOF
                  Else
                     EOF = CurrentFilePosition >= CurrentFileSize
                  End If
               End If
            End If
         End If

         If Not IsRead Then
            If m_UseBackupWrite OrElse m_ProcessingBkupReadBuf Then
               ' Remaining bytes in the current backup stream are reduced only for writes made in
               ' backup mode or while replaying a backup-read buffer.
               m_BytesLeftInStream -= StreamState.BytesToProcess
            End If
         End If

         If m_FilePathInfo IsNot Nothing Then
            IOComplete(LV_BytesTransferred)
         End If

         ' The hash is kept only when CalculateCRC is on and the data is not in EFS raw format.
         If CalculateCRC AndAlso Not m_IsEFSFileFormat Then
            Dim LV_Buffer As Byte()

            LV_Buffer = Nothing
            LV_Buffer = StreamState.Buffer

            If IsRead Then
               Dim LV_NumBytesRead As Long
               Dim LV_Offset As Integer

               LV_NumBytesRead = NumBytesRead
               LV_Offset = StreamState.Offset
               ' A backup stream may put header bytes at the start of the buffer. Those bytes are
               ' skipped so the hash covers only file data. For example, a 4,096-byte read with 20
               ' header bytes hashes 4,076 bytes starting 20 bytes further into the buffer.
               If m_UseBackupRead Then
                  Dim LV_Stream As MELRADEXBackupStream

                  LV_Stream = DirectCast(m_FileStream, MELRADEXBackupStream)
                  LV_Offset += LV_Stream.HeaderBytesInLastBuffer
                  LV_NumBytesRead -= LV_Stream.HeaderBytesInLastBuffer
               End If

               ' The hash is finished when the read returned nothing or the stream or file has
               ' ended. After the final block, no more data should be fed to this hash.
               If NumBytesRead = 0 OrElse
                        EndOfStream OrElse EOF Then
                  m_clsHash.CalculateFinalBlock(LV_Buffer, LV_Offset, CInt(LV_NumBytesRead))
               Else
                  m_clsHash.CalculateBlock(LV_Buffer, LV_Offset, CInt(LV_NumBytesRead))
               End If
            Else
               ' On writes, the caller marks the last block through StreamState.LastBlock, which
               ' decides when the hash is finished.
               If StreamState.LastBlock Then
                  m_clsHash.CalculateFinalBlock(LV_Buffer, StreamState.Offset, StreamState.BytesToProcess)
               Else
                  m_clsHash.CalculateBlock(LV_Buffer, StreamState.Offset, StreamState.BytesToProcess)
               End If
            End If
         End If

         LV_RtVal = True

      Catch ex As RequestFailedException
         ' Failures raised after disposal are ignored: nothing is recorded and the method returns
         ' False.
         If disposedValue Then
         Else
            Dim LV_Msg As String
            If IsRead Then
               LV_Msg = SPI_Msg(5788)
            Else
               LV_Msg = SPI_Msg(5789)
            End If
            m_LastException = New MELRADEXException(cSPI, True, ex, 0, LV_Msg, EventSeverity.eSPIErrorMed, EventCategory.eSPIFileIO)
            ' Adds the Azure request's error details to the stored exception.
            AddAzureStorageExceptionData(ex, m_LastException)
         End If

      Catch ex As Exception

         Dim LV_Msg As String
         If IsRead Then
            LV_Msg = SPI_Msg(5788)
         Else
            LV_Msg = SPI_Msg(5789)
         End If

         m_LastException = New MELRADEXException(cSPI, True, ex, 0, LV_Msg, EventSeverity.eSPIErrorMed, EventCategory.eSPIFileIO)

      Finally

         ' A successful zero-byte read means the end was reached, so EOF is set for later calls.
         If LV_RtVal Then
            If IsRead AndAlso NumBytesRead = 0 Then
               EOF = True
            End If
         End If
         cSPI.MELRADEXExit(LV_BlockTime)

      End Try

      Return LV_RtVal
   End Function

   ''' <summary>
   ''' Reads toOffset bytes from the current position in chunks of at most NumberOfBytesToRead,
   ''' always into Buffer at offset 0. The data itself is overwritten; only the work ReadBlock does
   ''' on each read remains. For example, toOffset 10,000 with 4,096-byte chunks reads 4,096, 4,096
   ''' and then 1,808 bytes. Returns False if any ReadBlock call fails. Unlike WaitOnIo, exceptions
   ''' are passed on to the caller.
   ''' </summary>
   Private Function CRCCalcToPosition(ByVal Buffer As Byte(),
                                      ByVal NumberOfBytesToRead As Integer,
                                      ByVal toOffset As Long) As Boolean

      Dim LV_BlockTime As Integer
      Dim LV_NumRead As Integer
      Dim LV_LoopCntr As Integer
      Dim LV_RtVal As Boolean = False

      Try

         LV_BlockTime = cSPI.MELRADEXEnter(ModuleName + ".CRCCalcToPosition")

         Dim LV_RemainingBytesToRead As Long
         Dim LV_BytesToRead As Integer

         LV_RemainingBytesToRead = toOffset

         LV_BytesToRead = NumberOfBytesToRead
         Do
            LV_LoopCntr += 1
            ' The last chunk is cut to what remains, so the reads never go past toOffset.
            If LV_RemainingBytesToRead < NumberOfBytesToRead Then
               LV_BytesToRead = CInt(LV_RemainingBytesToRead)
            End If


            If Not ReadBlock(Buffer, 0, LV_BytesToRead, LV_NumRead) Then
               Exit Try
            End If
            ' Counts down by the bytes actually read, which may be fewer than requested.
            LV_RemainingBytesToRead -= LV_NumRead
         Loop While LV_RemainingBytesToRead > 0

         LV_RtVal = True

      Catch ex As RequestFailedException

         If disposedValue Then
         Else
            SPI_AssertErrAttach(ex)
            Dim LV_cException As MELRADEXException = cSPI.MELRADEXErr_LastException
            ' Throws the enriched exception when Azure data could be added; otherwise rethrows the
            ' original.
            If AddAzureStorageExceptionData(ex, LV_cException) Then
               Throw LV_cException
            Else
               Throw
            End If
         End If

      Catch ex As Exception
         SPI_AssertErrAttach(ex)
         Throw

      Finally
         cSPI.MELRADEXExit(LV_BlockTime)

      End Try

      Return LV_RtVal
   End Function

   ''' <summary>
   ''' Checks whether the file has changed since m_FileRequest2 recorded its size, last write time
   ''' and attributes. Returns True when all are within the allowed limits. On a mismatch it sets
   ''' m_LastError to ERROR_INVALID_DATA and returns False. The size and time found are returned
   ''' through CurFileSize and CurFileTime. A negative SecondsDiffAllowed switches to a two-sided
   ''' check, described below.
   ''' </summary>
   Private Function VerifyFile(ByVal HandleToTest As SafeFileHandle,
                               ByVal PathToTest As String,
                               Optional ByVal SecondsDiffAllowed As Integer = 4,
                               Optional ByVal ByteIncreaseAllowed As Long = 500000,
                               Optional ByVal AttrToTest As System.IO.FileAttributes = System.IO.FileAttributes.ReadOnly Or System.IO.FileAttributes.Hidden Or System.IO.FileAttributes.System,
                               Optional ByRef CurFileSize As Long = 0,
                               Optional ByRef CurFileTime As Long = 0) As Boolean

      Dim LV_BlockTime As Integer
      Dim LV_RtVal As Boolean = False
      Dim LV_File_Attributes As System.IO.FileAttributes
      Dim LV_OldLogBufferMax As Integer = cSPI.cMELRADEXLog.BufferedLinesMax
      'Set for the whole method
      Try
         ' The log buffer limit is changed for the length of the method and restored in Finally,
         ' so it is restored even on an early exit or an exception.
         cSPI.cMELRADEXLog.BufferedLinesMax = ServiceBus.DefaultBufferedLinesMax

         LV_BlockTime = cSPI.MELRADEXEnter(ModuleName + ".VerifyFile")

         ' FTP files are not checked and always pass.
         If IsFtp Then
            LV_RtVal = True
            Exit Try
         End If

         Dim LV_ZeroWriteTime As Boolean
         Dim LV_TimeDiffAllowed As Long

         LV_ZeroWriteTime = False

         ' FILETIME values count 100-nanosecond units, so seconds are multiplied by 10,000,000.
         ' For example, the default of 4 seconds allows a difference of 40,000,000.
         LV_TimeDiffAllowed = SecondsDiffAllowed * 10000000L


         If HandleToTest IsNot Nothing Then
            Dim LV_FileInfoData As BY_HANDLE_FILE_INFORMATION = Nothing
            ' An open handle is the preferred source. If the API call fails, the Win32 error goes
            ' to m_LastError and the result is False.
            If GetFileInformationByHandle(HandleToTest, LV_FileInfoData) Then
               CurFileSize = MELRADEX_IntegersToLong(LV_FileInfoData.nFileSizeHigh, LV_FileInfoData.nFileSizeLow)
               CurFileTime = LV_FileInfoData.ftLastWriteTime
               LV_File_Attributes = LV_FileInfoData.dwFileAttributes
            Else
               m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
               If cSPI.cMELRADEXLog.LogIsActive Then
                  cSPI.cMELRADEXLog.InsertMsg(String.Format("Error on GetFileInformationByHandle. ErrorCode={0} {1}",
                                                       m_LastError, SPIBaseW.DecodeAPIError(m_LastError)), True)
               End If
               Exit Try
            End If
            If LV_FileInfoData.ftLastWriteTime = 0 Then
               LV_ZeroWriteTime = True
            End If
         End If

         ' The path is queried when there is no handle, or when the handle reported a zero write
         ' time. In the zero-time case, the size from the handle is kept and only the time and
         ' attributes come from the path.
         If LV_ZeroWriteTime OrElse
                  HandleToTest Is Nothing Then
            Dim LV_Win32Data As New WIN32_FILE_ATTRIBUTE_DATA

            If GetFileAttributesEx(PathToTest, GET_FILEEX_INFO_LEVELS.GET_FILE_INFO_STANDARD, LV_Win32Data) Then
               If LV_ZeroWriteTime Then
                  'Do nothing
               Else
                  CurFileSize = MELRADEX_IntegersToLong(LV_Win32Data.nFileSizeHigh, LV_Win32Data.nFileSizeLow)
               End If
               CurFileTime = LV_Win32Data.ftLastWriteTime
               LV_File_Attributes = LV_Win32Data.dwFileAttributes
            Else
               m_LastError = CType(GetLastWin32Error(), APIErrors)
               If cSPI.cMELRADEXLog.LogIsActive Then
                  cSPI.cMELRADEXLog.InsertMsg(String.Format("Error on GetFileAttributesEx. ErrorCode={0} {1}",
                                               m_LastError, SPIBaseW.DecodeAPIError(m_LastError)) & Environment.NewLine &
                                               "Path=" & PathToTest, True)
               End If
               Exit Try
            End If
         End If

         ' Write times outside MinFileTime to MaxFileTime are replaced with MinFileTime, so the
         ' later date formatting gets a usable value.
         If CurFileTime < MinFileTime OrElse CurFileTime > MaxFileTime Then
            CurFileTime = MinFileTime
         End If

         Dim LV_TimeDiff As Long

         'ActualDate - ExpectedDate
         LV_TimeDiff = CurFileTime - m_FileRequest2.CurLastWriteTime

         If LV_TimeDiff < 0 Then
            LV_TimeDiff = LV_TimeDiff * -1
         End If

         ' Outside this range the time is not compared: the difference is forced to zero and only
         ' size and attributes decide the result.
         If CurFileTime < 94356000000000000L OrElse
               CurFileTime > 2650353372000000000L Then
            LV_TimeDiff = 0
         End If

         ' Only the attribute bits in AttrToTest are compared (ReadOnly, Hidden and System by
         ' default). With a non-negative allowance, the file may grow by at most
         ' ByteIncreaseAllowed but never shrink. With a negative allowance, it may differ in
         ' either direction by that amount, and the time limit is its absolute value. For example,
         ' expected 1,000,000 bytes and found 999,000 fails with the default allowance but passes
         ' with a negative one.
         If (LV_File_Attributes And AttrToTest) <> (m_FileRequest2.CurIOAttributes And AttrToTest) OrElse
              (LV_TimeDiffAllowed < 0 AndAlso
               (Math.Abs(m_FileRequest2.CurFileSize - CurFileSize) > ByteIncreaseAllowed OrElse
                        LV_TimeDiff > LV_TimeDiffAllowed * -1)) OrElse
             (LV_TimeDiffAllowed >= 0 AndAlso
              (CurFileSize < m_FileRequest2.CurFileSize OrElse
              CurFileSize - m_FileRequest2.CurFileSize > ByteIncreaseAllowed OrElse
               LV_TimeDiff > LV_TimeDiffAllowed)) Then
            If cSPI.cMELRADEXLog.LogIsActive Then
               cSPI.cMELRADEXLog.InsertMsg(
                  String.Format("File changed. Time Difference={0:n1} secs, ExpectedDate={1:yyyy-MM-dd HH:mm:ss}, Found={2:yyyy-MM-dd HH:mm:ss}. " & Environment.NewLine &
                                "Expected Attr={3}, Found={4}. Expected FileSize={5:n0}, Found={6:n0}",
                                LV_TimeDiff / 10000000.0,
                                Date.FromFileTime(m_FileRequest2.CurLastWriteTime), Date.FromFileTime(CurFileTime),
                                m_FileRequest2.CurIOAttributes.ToString, LV_File_Attributes.ToString,
                                m_FileRequest2.CurFileSize, CurFileSize) & Environment.NewLine &
                                String.Format("SecondsDiffAllowed={0:n0}, ByteIncreaseAllowed={1:n0}", SecondsDiffAllowed, ByteIncreaseAllowed), True)
            End If

            m_LastError = APIErrors.ERROR_INVALID_DATA
            Exit Try
         Else
            If cSPI.cMELRADEXLog.LogIsActive Then
               cSPI.cMELRADEXLog.InsertMsg("Verified that file is unchanged.", True)
            End If
         End If

         LV_RtVal = True

      Catch ex As RequestFailedException

         ' After disposal, exceptions are swallowed and the method returns False. Otherwise they
         ' are rethrown.
         If disposedValue Then
         Else
            SPI_AssertErrAttach(ex)
            Dim LV_cException As MELRADEXException = cSPI.MELRADEXErr_LastException
            If AddAzureStorageExceptionData(ex, LV_cException) Then
               Throw LV_cException
            Else
               Throw
            End If
         End If

      Catch ex As Exception

         If disposedValue Then
         Else
            SPI_AssertErrAttach(ex)
            Throw
         End If

      Finally
         cSPI.MELRADEXExit(LV_BlockTime)
         cSPI.cMELRADEXLog.BufferedLinesMax = LV_OldLogBufferMax
      End Try

      Return LV_RtVal
   End Function

   ''' <summary>
   ''' Prepares the destination before a write. Nothing is checked unless m_FileRequest2 exists and
   ''' the file was opened for write. When the request overlays the source or asks for attribute
   ''' refresh, it checks the parent folder, creates any missing folders (locally or over FTP) and
   ''' then checks whether a destination file already exists. Failures set FileRequest.ErrorCode, or
   ''' leave the error in m_LastError, and return False.
   ''' </summary>
   Private Function VerifyDestinationFolder(ByVal FileRequest As MELRADEXFileRequest,
                                            ByVal CopyStats As CopyStats,
                                            ByVal ParentTask As FileTask) As Boolean

      Dim LV_BlockTime As Integer
      Dim LV_RtVal As Boolean = False
      Dim LV_OldLogBufferMax As Integer = cSPI.cMELRADEXLog.BufferedLinesMax
      'Set for the whole method
      Try
         cSPI.cMELRADEXLog.BufferedLinesMax = ServiceBus.DefaultBufferedLinesMax

         LV_BlockTime = cSPI.MELRADEXEnter(ModuleName + ".VerifyDestinationFolder")

         If cSPI.cMELRADEXLog.LogIsActive Then
            cSPI.cMELRADEXLog.InsertMsg(FileRequest.ToString & Environment.NewLine &
                                   "m_FilePathInfo: " & m_FilePathInfo.ToString, True)
         End If

         If m_FileRequest2 Is Nothing OrElse
                  (m_OpenDesiredAccess And AccessFlags.SPI_GENERIC_WRITE) = 0 Then
            'Do nothing
         Else
            Dim LV_DestParentPath As MELRADEXPathInfo

            ' The parent folder is built from the drive or share plus the directory, without its
            ' trailing backslash.
            LV_DestParentPath = New MELRADEXPathInfo(m_FilePathInfo.DriveOrShare & m_FilePathInfo.Directory.TrimEnd(New Char() {"\"c}))

            If (m_FileRequest2.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.SPI_Destination_overlays_source) <> 0 OrElse
                     (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.SPI_RefreshAttr) <> 0 Then
               Dim LV_bCreatedPrimeFolderUnderTempFolder As Boolean
               Dim LV_bCreatedPrimeFolder As Boolean

               ' When the destination does not overlay the source, the prime folder must already
               ' exist; this method never creates it.
               If (m_FileRequest2.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.SPI_Destination_overlays_source) = 0 Then
                  Dim LV_DestPrimeFolder As MELRADEXPathInfo

                  LV_DestPrimeFolder = New MELRADEXPathInfo(LV_DestParentPath.FullPath)

                  If (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.SPI_RefreshAttr) <> 0 Then
                     ' With attribute refresh, the prime folder is the parent's own directory,
                     ' placed on the destination's drive or share.
                     LV_DestPrimeFolder.FullPath = m_DestinationPathInfo.DriveOrShare &
                                              LV_DestParentPath.Directory.TrimEnd(New Char() {"\"c})
                  End If

                  If cSPI.cMELRADEXLog.LogIsActive Then
                     cSPI.cMELRADEXLog.InsertMsg(String.Format("DestPrimeFolder={0}", LV_DestPrimeFolder.InternalPath), True)
                  End If

                  If Not FolderExists(LV_DestPrimeFolder) Then
                     FileRequest.ErrorCode = m_LastError
                     Exit Try
                  End If
               End If

               LV_bCreatedPrimeFolderUnderTempFolder = False
               LV_bCreatedPrimeFolder = False
               ' A throwaway CopyStats is used when the caller passes none, so the folder count
               ' can still be updated.
               If CopyStats Is Nothing Then
                  CopyStats = New CopyStats
               End If

               If Not m_IsFtp AndAlso
                  Not MakeNestedDirs(LV_DestParentPath, Nothing, LV_bCreatedPrimeFolderUnderTempFolder, LV_bCreatedPrimeFolder, CopyStats) Then
                  Exit Try
               ElseIf m_IsFtp AndAlso
                      Not m_FtpClass.MakeNestedDirs(LV_DestParentPath.FullPath, 0, LV_bCreatedPrimeFolderUnderTempFolder, LV_bCreatedPrimeFolder, CopyStats, JobState) Then
                  Exit Try
               Else
                  If LV_bCreatedPrimeFolderUnderTempFolder Then
                     FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.SPICopied_Dest_Prime_Folder
                  End If
                  If LV_bCreatedPrimeFolder AndAlso
                           Not m_IsFtp Then
                     ' Newly created prime folders on local or share paths are marked Hidden and
                     ' System. FTP paths are left unchanged.
                     SetFileAttributes(LV_DestParentPath, System.IO.FileAttributes.Hidden Or System.IO.FileAttributes.System)
                  End If

                  ' When existing files are opened and creation time is preserved (and the target
                  ' is not a shortcut), the destination file must already be in the expected
                  ' state. An existing file without the force flag is refused with
                  ' ERROR_ALREADY_EXISTS and flagged as not copied over. A missing file with the
                  ' force flag fails with ERROR_FILE_NOT_FOUND.
                  If m_OpenCreationDisposition = CreationFlags.OPEN_ALWAYS AndAlso
                           (m_FileRequest2.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.SPIPreserveCreationTime) <> 0 AndAlso
                           (m_FileRequest2.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.SPICreateShortcut) = 0 Then
                     If FileExists(m_DestinationPathInfo) Then
                        If (m_FileRequest2.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.SPIForceCopyoverDest) = 0 Then
                           FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.SPIDestNotCopiedOverExistingFile
                           m_LastError = APIErrors.ERROR_ALREADY_EXISTS
                           FileRequest.ErrorCode = m_LastError
                           Exit Try
                        End If
                     ElseIf (m_FileRequest2.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.SPIForceCopyoverDest) <> 0 Then
                        m_LastError = APIErrors.ERROR_FILE_NOT_FOUND
                        FileRequest.ErrorCode = m_LastError
                        Exit Try
                     End If
                  End If
               End If
            End If
         End If

         LV_RtVal = True

      Catch ex As RequestFailedException

         If disposedValue Then
         Else
            SPI_AssertErrAttach(ex)
            Dim LV_cException As MELRADEXException = cSPI.MELRADEXErr_LastException
            If AddAzureStorageExceptionData(ex, LV_cException) Then
               Throw LV_cException
            Else
               Throw
            End If
         End If

      Catch ex As Exception

         If disposedValue Then
         Else
            SPI_AssertErrAttach(ex)
            Throw
         End If

      Finally
         cSPI.MELRADEXExit(LV_BlockTime)
         cSPI.cMELRADEXLog.BufferedLinesMax = LV_OldLogBufferMax

      End Try

      Return LV_RtVal
   End Function

   ''' <summary>
   ''' Creates every missing folder in OutputPath, from the deepest folder that already exists down
   ''' to the last segment. TemplatePath is applied only to the last segment. The ByRef flags report
   ''' whether an ordinary folder or the temp folder was created, and each ordinary folder adds one
   ''' to CopyStats.NumFolders. Returns True only if m_LastError ends at ERROR_SUCCESS. Exceptions
   ''' are logged and give False instead of being thrown.
   ''' </summary>
   Public Function MakeNestedDirs(ByVal OutputPath As MELRADEXPathInfo,
                                  ByVal TemplatePath As MELRADEXPathInfo,
                                  ByRef FolderCreated As Boolean,
                                  ByRef TempFolderCreated As Boolean,
                                  ByVal CopyStats As CopyStats) As Boolean

      Dim LV_BlockTime As Integer
      Dim LV_RtVal As Boolean = False
      Dim LV_StartIdx As Integer = 0
      Dim LV_SegIdx As Integer = 0
      Dim LV_DirIdx As Integer = 0
      Dim LV_NewPath As MELRADEXPathInfo
      Dim LV_OldLogBufferMax As Integer = cSPI.cMELRADEXLog.BufferedLinesMax
      'Set for the whole method
      FolderCreated = False
      TempFolderCreated = False
      Try
         cSPI.cMELRADEXLog.BufferedLinesMax = ServiceBus.DefaultBufferedLinesMax

         LV_BlockTime = cSPI.MELRADEXEnter(ModuleName + ".MakeNestedDirs")

         FolderCreated = False
         TempFolderCreated = False

         If FolderExists(OutputPath) Then
            LV_RtVal = True
            Exit Try
         End If

         m_LastError = 0

         ' The first folder segment is 3 for UNC paths and 2 otherwise, because the drive or share
         ' takes up the segments before it.
         LV_StartIdx = CInt(IIf(OutputPath.IsUNC, 3, 2))

         LV_NewPath = New MELRADEXPathInfo(OutputPath.DriveOrShare)

         'See if a parent folder exists
         For LV_DirIdx = OutputPath.Segments - 1 To LV_StartIdx Step -1
            For LV_SegIdx = LV_StartIdx To LV_DirIdx
               LV_NewPath.FullPath = LV_NewPath.FullPath & "\" & OutputPath.Segment(LV_SegIdx)
            Next LV_SegIdx

            If FolderExists(LV_NewPath) Then
               If cSPI.cMELRADEXLog.LogIsActive Then
                  cSPI.cMELRADEXLog.InsertMsg("Right most existing folder is " & LV_NewPath.InternalPath, True)
               End If
               Exit For
            Else
               m_LastError = 0
               ' After a failed probe the path is reset to the drive or share so the next, shorter
               ' probe starts clean.
               LV_NewPath.FullPath = OutputPath.DriveOrShare
            End If
         Next LV_DirIdx

         ' If a folder was found, LV_NewPath still holds it and creation starts one level deeper.
         ' If none was found, the For loop leaves LV_DirIdx one below the start index, so creation
         ' starts at the first segment. In the example, if segments 2 to 2 exist, segments 3 and 4
         ' are created.
         For LV_SegIdx = LV_DirIdx + 1 To OutputPath.Segments
            LV_NewPath.FullPath = LV_NewPath.FullPath & "\" & OutputPath.Segment(LV_SegIdx)
            If cSPI.cMELRADEXLog.LogIsActive Then
               cSPI.cMELRADEXLog.InsertMsg("Creating folder: " & LV_NewPath.InternalPath, True)
            End If

            Dim LV_TemplatePath As MELRADEXPathInfo = Nothing

            If LV_SegIdx = OutputPath.Segments Then
               LV_TemplatePath = TemplatePath
            End If

            ' On the first failed creation the loop stops, and the error left in m_LastError makes
            ' the result False.
            If CreateDirectory(LV_NewPath, LV_TemplatePath) = False Then
               Exit For
            End If

            If OutputPath.Segment(LV_SegIdx) = FileIOGlobals.SureSyncTempFolder() Then
               TempFolderCreated = True
               SetFileAttributes(LV_NewPath, System.IO.FileAttributes.Hidden Or System.IO.FileAttributes.System)
               ' The temp folder is hidden, and any error the attribute call leaves is cleared, so
               ' the result depends only on whether the folder was created.
               m_LastError = APIErrors.ERROR_SUCCESS
            Else
               FolderCreated = True
               If CopyStats IsNot Nothing Then
                  CopyStats.NumFolders += 1
               End If
            End If
         Next LV_SegIdx

         Dim LV_FoldersCreated As Integer
         LV_FoldersCreated = -1
         If CopyStats IsNot Nothing Then
            LV_FoldersCreated = CopyStats.NumFolders
         End If

         If cSPI.cMELRADEXLog.LogIsActive Then
            cSPI.cMELRADEXLog.InsertMsg(String.Format("Exiting MakeNestedDirs LastError={0}, Folders Created={1}",
                                             m_LastError, LV_FoldersCreated), True)
         End If

         LV_RtVal = m_LastError = APIErrors.ERROR_SUCCESS

      Catch ex As RequestFailedException

         If disposedValue Then
         Else
            SPI_AssertErrAttach(ex)
            Dim LV_cException As MELRADEXException = cSPI.MELRADEXErr_LastException
            AddAzureStorageExceptionData(ex, LV_cException)
         End If

      Catch ex As Exception

         SPI_AssertErrAttach(ex)

      Finally

         cSPI.MELRADEXExit(LV_BlockTime)
         cSPI.cMELRADEXLog.BufferedLinesMax = LV_OldLogBufferMax

      End Try

      Return LV_RtVal

   End Function

   ''' <summary>
   ''' Creates one folder, copying its attributes from TemplatePath through CreateDirectoryEx when
   ''' the template exists and is not a mount-point junction. A folder that already exists counts as
   ''' success. ERROR_NOT_READY is retried every 500 ms for up to 10 seconds, about 20 attempts. Any
   ''' other failure, or any exception, returns False with the reason left in m_LastError.
   ''' </summary>
   Public Function CreateDirectory(ByVal PathName As MELRADEXPathInfo,
                                   Optional ByVal TemplatePath As MELRADEXPathInfo = Nothing) As Boolean

      Dim LV_BlockTime As Integer
      Dim LV_EndTime As Date
      Dim LV_RtVal As Boolean = False
      Dim LV_AlreadyExists As Boolean = False
      Dim LV_TemplateExists As Boolean = False
      Dim LV_CreateDirResult As Boolean

      Try
         LV_BlockTime = cSPI.MELRADEXEnter(ModuleName + ".CreateDirectory")

         If TemplatePath IsNot Nothing AndAlso
                  Not String.IsNullOrEmpty(TemplatePath.InternalPath) AndAlso
                  FolderExists(TemplatePath) Then
            Dim LV_Handle As ElvaVo.MELRADEXSafeFindHandle
            Dim LV_LPWin32_FindData As New WIN32_FIND_DATA

            LV_Handle = WinAPIs.FindFirstFile(TemplatePath.InternalPath, LV_LPWin32_FindData)

            If LV_Handle.IsInvalid Then
               m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
            Else
               'Is it a junction point?
               If (LV_LPWin32_FindData.dwFileAttributes And &H400) = 0 OrElse 'FILE_ATTRIBUTE_REPARSE_POINT
                        LV_LPWin32_FindData.dwReserved0 <> &HA0000003 Then 'IO_REPARSE_TAG_MOUNT_POINT
                  LV_TemplateExists = True
               End If

               LV_Handle.Close()
            End If
         End If

         Try
            ' Creation runs under the shared lock. The inner Finally releases it on every exit
            ' from this block.
            s_LockCreateFolder.WaitOne()

            Dim LV_Again As Boolean
            'Try for 10 seconds. Sometimes AV software can cause this to fail
            LV_EndTime = DateTime.UtcNow.AddSeconds(10)

            Do
               LV_Again = False
               m_LastError = 0

               If LV_TemplateExists Then
                  LV_CreateDirResult = CreateDirectoryEx(TemplatePath.InternalPath, PathName.InternalPath, Nothing)
               Else
                  LV_CreateDirResult = WinAPIs.CreateDirectory(PathName.InternalPath, Nothing)
               End If

               If LV_CreateDirResult = False Then
                  Dim LV_ErrorCode As Integer

                  m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)

                  LV_ErrorCode = CInt(m_LastError)
                  ' Another creator, or an earlier call, may already have made the folder. That is
                  ' cleared to success.
                  If LV_ErrorCode = APIErrors.ERROR_ALREADY_EXISTS Then
                     LV_AlreadyExists = True
                     m_LastError = APIErrors.ERROR_SUCCESS
                  ElseIf LV_ErrorCode = APIErrors.ERROR_NOT_READY Then
                     'Does it look like Anti-Virus in PASS 2 was slow to process our temp file rename
                     If DateTime.Compare(DateTime.UtcNow, LV_EndTime) < 0 Then
                        LV_Again = True
                        Thread.Sleep(500)
                     End If
                  Else
                     ' Leaves only the inner Try. The lock is still released, and m_LastError,
                     ' which is not zero, makes the result False.
                     Exit Try
                  End If
               End If
            Loop While LV_Again
         Catch ex As Exception
            Throw
         Finally
            s_LockCreateFolder.ReleaseMutex()
         End Try

         LV_RtVal = m_LastError = APIErrors.ERROR_SUCCESS

      Catch ex As RequestFailedException
         ' Exceptions leave ERROR_CANCELLED in m_LastError, so callers that test m_LastError, such
         ' as MakeNestedDirs, also see a failure.
         m_LastError = APIErrors.ERROR_CANCELLED
         If disposedValue Then
         Else
            SPI_AssertErrAttach(ex)
            Dim LV_cException As MELRADEXException = cSPI.MELRADEXErr_LastException
            AddAzureStorageExceptionData(ex, LV_cException)
         End If

         m_LastError = APIErrors.ERROR_CANCELLED

      Catch ex As Exception
         SPI_AssertErrAttach(ex)
         m_LastError = APIErrors.ERROR_CANCELLED

      Finally
         ' Logged on every exit, success or failure, with the final error and whether the folder
         ' already existed or a template was used.
         If cSPI.cMELRADEXLog.LogIsActive Then
            cSPI.cMELRADEXLog.InsertMsg(String.Format("Error code={0}, AlreadyExists={1}, TemplateExists={2}, Path={3}",
                                                 m_LastError, LV_AlreadyExists, LV_TemplateExists,
                                                 PathName.InternalPath), True)
         End If
         cSPI.MELRADEXExit(LV_BlockTime)

      End Try

      Return LV_RtVal
   End Function
#End Region

End Class
