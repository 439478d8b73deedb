Option Explicit On
Option Infer Off
Option Strict On

Imports LandaRia
Imports ElvaVo
Imports System.IO
Imports System.Runtime.InteropServices
Imports SPILicenseLib
Imports ZendaTec
Imports ZendaTec.MELRADEXFileRequest2
Imports VelvaTec.MELRADEXPathInfo
Imports ZendaTec.FileActionStatus
Imports ZendaTec.MELRADEXFileUtility
Imports ZendaTec.MELRADEXFileBase
Imports ZendaTec.FileBuffer
Imports ElvaVo.MELRADEXEnums
Imports ElvaVo.WinAPIs
Imports Microsoft.Win32.SafeHandles

Partial Friend Class FileIOItem
  Implements IDisposable

  Private m_OpenShareMode As ShareFlags
  Private m_ptrOpenSecurityAttributes As IntPtr
  Private m_OpenFlagsAndAttributes As Integer
  Private m_CanWriteStreams As Boolean
  Private m_CanWriteArchSimStreams As Boolean
  Private m_DeltaSupport As Boolean
  Private m_ProcessingBkupReadBuf As Boolean

  Private m_clsHash As SPICrypto.Hash

  Private m_RestoreSecurity As Boolean
  Private m_IsArchiveSource As Boolean
  Private m_SecurityStreamWritten As Boolean
  Private m_RestoreSecurityDescriptor As System.Security.AccessControl.CommonSecurityDescriptor

  Private m_NumIOs As Integer
  Private m_PrimaryStream As Boolean
  Private m_BytesLeftInStream As Long
  ''' <summary>
  ''' -1 means no security capture is in progress. 0 means the first buffer, with its header, has
  ''' not yet been copied.
  ''' </summary>
  Private m_BytesInSecurityStream As Integer
  ''' <summary>
  ''' This counts streams written for this file. Above 1, each further stream is opened as a
  ''' separate file stream when backup write is not used.
  ''' </summary>
  Private m_StreamNumber As Integer

  ''' <summary>
  ''' Writes a single block of bytes to the file stream.
  ''' </summary>
  ''' <param name="Buffer">The buffer containing the data to write.</param>
  ''' <param name="NumBytesToWrite">The number of bytes to write from the buffer</param>
  ''' <param name="NumBytesWritten">The total number of bytes written (if successful)</param>
  ''' <param name="DataBytesWritten">The number of data bytes written (equals the number of bytes in the Primary Stream)</param>
  ''' <param name="BlockType">A bit flag of the type of data in the Buffer. Set to 0 if you don't know what type of data is being written to the file.</param>
  ''' <param name="HdrBytesInBuffer">The number of extra non-data bytes at the beginning of the buffer</param>
  ''' <param name="FlushStream">When set, prior to closing or switching to a new file stream, information is written out. If passing the last buffer of a file, set FlushStream 
  ''' - set it to true. Passing in true guarantees that any prior failures are written to the file, so the last buffer should always have FlushStream set to true.</param>
  ''' <returns>True if the buffer was successfully written, false otherwise.</returns>
  Private Function WriteBlock(
      ByVal Buffer() As Byte,
      ByVal NumBytesToWrite As Integer,
      ByRef NumBytesWritten As Integer,
      ByRef DataBytesWritten As Integer,
      ByVal BlockType As sectDescFlags,
      ByVal HdrBytesInBuffer As Integer,
      ByVal FlushStream As Boolean) As Boolean

    Dim iEnter As Integer

    Dim iBufPos As Integer = 0
    Dim iMaxBufPos As Integer = 0
    Dim iToSaveBeforeCRC As Integer = 0
    Dim bWriteThisPass As Boolean
    Dim strStreamName As String
    Dim iThisHdrBytesInBuffer As Integer
    Dim iStartBufPos As Integer
    Dim sSimStream As WinAPIs.MELRADEX_SimStream
    Dim sArchiveDates As WinAPIs.MELRADEX_ArchiveDates

    Try
      iEnter = cSPI.MELRADEXEnter(String.Concat(ModuleName, ".WriteBlock"))
      If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("NumBytesToWrite={0:n0}, BlockType={1}, HdrBytesInBuffer={2:n0}", NumBytesToWrite, BlockType, HdrBytesInBuffer))

      NumBytesWritten = 0
      DataBytesWritten = 0

      ' Clear the last windows error prior to an I/O
      SetLastError(0)
      ' This is set before any I/O so that m_LastError only reflects a failure from this call.
      m_LastError = APIErrors.ERROR_SUCCESS

      iToSaveBeforeCRC = NumBytesToWrite

      ' Count this I/O 
      m_NumIOs += 1
      m_TotalWrites += 1

      ' Buffers not flagged as BackupRead output carry no stream headers and are passed through
      ' whole.
      If (BlockType And sectDescFlags.SECT_DESC_BACKUP_READ) = 0 Then
        ' The buffer is NOT from a BackupRead.  It is a normal data block.

        m_ProcessingBkupReadBuf = False

        ' Write out the block as is.
        If WriteBlockInternal(Buffer, 0, NumBytesToWrite, (BlockType And sectDescFlags.SECT_DESC_LAST_DATA) <> 0, FlushStream) Then
          ' Write to the file succeeded.
          WriteBlock = True

          ' Increment the total number of bytes written.
          NumBytesWritten += NumBytesToWrite
          DataBytesWritten += NumBytesToWrite 'Primary stream DataBytesWritten
        End If

        Exit Function
      End If

      ' This buffer is from a Backup Read call - various WIN32_STREAM_IDs within it.
      ' Each stream header provides certain information pertaining to the data to be written.
      ' The header contains the type of data, the length of the data in bytes, and the type 
      ' of data in the stream.

      ' This particular buffer is composed of a structure of
      ' WIN32_STREAM_ID followed by stream name (if it has one)
      ' Followed by Stream data.  More WIN32_STREAM_IDs could
      ' follow until the end of the buffer.

      iBufPos = 0
      iMaxBufPos = NumBytesToWrite
      m_ProcessingBkupReadBuf = True

      If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Processing BackupRead block. Bytes remaining in stream={0:n0}", m_BytesLeftInStream))

      bWriteThisPass = False
      iStartBufPos = iBufPos

      ' If stream name buffer exists, process it
      If HdrBytesInBuffer <> 0 Then

        ' This is necessary because ArchiveOpenWriteInfo calls it's own write block.
        m_BytesInSecurityStream = -1

        ' Reinitialize the Win32 structures for this IO.
        Dim sWin32StreamId As New WinAPIs.WIN32_STREAM_ID
        ' BackupRead stream headers are little-endian. dwStreamId is at offset 0, attributes at
        ' 4, the 64-bit Size at 8 and the name length in bytes at 16. The stream name follows at
        ' offset 20.
        sWin32StreamId.dwStreamId = CType(BitConverter.ToInt32(Buffer, iBufPos), StreamIds)
        sWin32StreamId.dwStreamAttributes = CType(BitConverter.ToInt32(Buffer, iBufPos + 4), StreamAttributes)
        sWin32StreamId.Size = BitConverter.ToInt64(Buffer, iBufPos + 8)
        sWin32StreamId.dwStreamNameSize = BitConverter.ToInt32(Buffer, iBufPos + 16)

        iBufPos += 20

        'Get the stream name if it exists.
        Dim strStrmName As String = System.String.Empty
        If sWin32StreamId.dwStreamNameSize <> 0 Then
          ' The name is UTF-16, and dwStreamNameSize counts bytes rather than characters. For
          ' example, a size of 10 gives a five-character name such as ":abc:".
          strStrmName = System.Text.Encoding.Unicode.GetString(Buffer, iBufPos, sWin32StreamId.dwStreamNameSize)
          iBufPos += sWin32StreamId.dwStreamNameSize
        End If

        m_PrimaryStream = False
        ' Size covers only the data after the header and name. It is used to track where this
        ' stream ends across later buffers that carry no header.
        m_BytesLeftInStream = sWin32StreamId.Size

        bWriteThisPass = False
        Dim bCreateNew As Boolean = False
        iThisHdrBytesInBuffer = Marshal.SizeOf(Of WinAPIs.WIN32_STREAM_ID)(sWin32StreamId) + sWin32StreamId.dwStreamNameSize

        Select Case sWin32StreamId.dwStreamId

          ' There's a number of different streams available.
          Case StreamIds.BACKUP_DATA
            strStreamName = "Normal Data"
            bWriteThisPass = True
            m_PrimaryStream = True

          Case StreamIds.BACKUP_SECURITY_DATA
            strStreamName = "Security Stream"
            m_SecurityStream = Nothing
            m_SecurityStreamHeaderLength = 0

            If m_RestoreSecurity OrElse m_BackupSecurity OrElse m_CopySecurity Then
              If m_UseBackupWrite Then
                ' Copy over the security streams.
                Dim sWin32NewStreamId As New WinAPIs.WIN32_STREAM_ID
                sWin32NewStreamId.dwStreamAttributes = sWin32StreamId.dwStreamAttributes
                sWin32NewStreamId.dwStreamId = sWin32StreamId.dwStreamId
                sWin32NewStreamId.dwStreamNameSize = sWin32StreamId.dwStreamNameSize
                sWin32NewStreamId.Size = sWin32StreamId.Size

                m_SecurityStreamHeaderLength = 20 + sWin32NewStreamId.dwStreamNameSize
                ' The capture buffer holds the 20-byte header, the name and the whole security
                ' data. For example, no name and a Size of 120 give 140 bytes. CInt throws an
                ' OverflowException if the total exceeds Int32.MaxValue.
                ReDim m_SecurityStream(CInt(m_SecurityStreamHeaderLength + sWin32NewStreamId.Size) - 1)
                m_BytesInSecurityStream = 0
              End If
            End If

            ' When the request supplies its own descriptor, the source security stream is left
            ' unwritten (bWriteThisPass stays False), so the supplied descriptor wins.
            If m_CopySecurity AndAlso Not m_BackupSecurity Then

              If m_FileRequest2.SecurityDescriptor Is Nothing OrElse m_FileRequest2.SecurityDescriptor.Length = 0 Then
                ' Security Stream to Copy - Write out normal security stream
                strStreamName = "Security Stream to Copy"
                bWriteThisPass = True
                m_SecurityStreamWritten = True
              End If
            ElseIf m_BackupSecurity AndAlso m_UseBackupWrite Then

              If m_FileRequest2.SecurityDescriptor Is Nothing OrElse m_FileRequest2.SecurityDescriptor.Length = 0 Then
                ' Convert to an Alt Named Stream
                sWin32StreamId.dwStreamId = StreamIds.BACKUP_ALTERNATE_DATA
                strStrmName = ":~MELRADEXSecur:$DATA"
                sWin32StreamId.dwStreamNameSize = 32
                bCreateNew = True
                sWin32StreamId.dwStreamAttributes = sWin32StreamId.dwStreamAttributes And Not WinAPIs.StreamAttributes.STREAM_CONTAINS_SECURITY
                strStreamName = "Backup Security Data"
                bWriteThisPass = True
                m_SecurityStreamWritten = True
              Else
                ' New Security Stream to Copy
                ' Write it out to MELRADEXSecurity stream,length dwStreamId = BACKUP_ALTERNATE_DATA
                ' {length, WIN32_STREAM_ID length, WIN32_STREAM_ID Data}
                Dim sBkupStreamId As New WinAPIs.WIN32_STREAM_ID
                sBkupStreamId.dwStreamId = StreamIds.BACKUP_ALTERNATE_DATA
                Dim strArchStrmName As String = ":~MELRADEXSecur:$DATA"
                sBkupStreamId.dwStreamNameSize = 32
                sBkupStreamId.dwStreamAttributes = sWin32StreamId.dwStreamAttributes And Not WinAPIs.StreamAttributes.STREAM_CONTAINS_SECURITY
                ' This path is reached only when the request carries a non-empty descriptor. The
                ' record is a 20-byte header, then the name bytes, then the descriptor bytes.
                sBkupStreamId.Size = m_FileRequest2.SecurityDescriptor.Length
                Dim abyThisBuf() As Byte
                ReDim abyThisBuf(20 + sBkupStreamId.dwStreamNameSize + m_FileRequest2.SecurityDescriptor.Length - 1)

                Dim byBfr() As Byte = BitConverter.GetBytes(CInt(sBkupStreamId.dwStreamId))
                Dim iBPos As Integer = 0
                byBfr.CopyTo(abyThisBuf, iBPos)
                iBPos += byBfr.Length

                byBfr = BitConverter.GetBytes(CInt(sBkupStreamId.dwStreamAttributes))
                byBfr.CopyTo(abyThisBuf, iBPos)
                iBPos += byBfr.Length

                byBfr = BitConverter.GetBytes(sBkupStreamId.Size)
                byBfr.CopyTo(abyThisBuf, iBPos)
                iBPos += byBfr.Length

                byBfr = BitConverter.GetBytes(sBkupStreamId.dwStreamNameSize)
                byBfr.CopyTo(abyThisBuf, iBPos)
                iBPos += byBfr.Length
                If sBkupStreamId.dwStreamNameSize <> 0 Then
                  byBfr = System.Text.Encoding.Unicode.GetBytes(strArchStrmName)
                  byBfr.CopyTo(abyThisBuf, iBPos)
                  iBPos += byBfr.Length
                End If

                m_FileRequest2.SecurityDescriptor.CopyTo(abyThisBuf, iBPos)

                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Concat(String.Format("ArchiveStreamName={0}, dwStreamId={1}, dwStreamAttributes={2}, dwStreamNameSize={3:n0}, Size={4:n0}", strArchStrmName, sBkupStreamId.dwStreamId, sBkupStreamId.dwStreamAttributes, sBkupStreamId.dwStreamNameSize, sBkupStreamId.Size), System.Environment.NewLine, String.Format("    Writing Archive Security stream, Length={0:n0}", abyThisBuf.Length)))
                ' The record goes straight to m_FileStream, bypassing WriteBlockInternal.
                ' bWriteThisPass stays False here, so the source security data in this buffer is
                ' skipped afterwards.
                m_FileStream.Write(abyThisBuf, 0, abyThisBuf.Length)
                ReDim abyThisBuf(-1)

              End If
            End If

          Case StreamIds.BACKUP_ALTERNATE_DATA
            strStreamName = "Alternate Named Data"
            If m_CanWriteStreams OrElse m_CanWriteArchSimStreams Then
              bWriteThisPass = True
              ' Stream names are matched with exact, case-sensitive string equality. An
              ' alternate stream whose name matches none of these keeps bWriteThisPass True and
              ' is copied.
              If strStrmName = ":~MELRADEXSecur:$DATA" Then
                ' Doesn't get copied as a stream under Backup semantics.
                If m_RestoreSecurity Then
                  If m_UseBackupWrite Then
                    ' Convert this to a security stream and restore the required 
                    ' data into the new security stream.
                    sWin32StreamId.dwStreamId = StreamIds.BACKUP_SECURITY_DATA
                    strStrmName = System.String.Empty
                    sWin32StreamId.dwStreamNameSize = 0

                    sWin32StreamId.dwStreamAttributes = sWin32StreamId.dwStreamAttributes Or StreamAttributes.STREAM_CONTAINS_SECURITY
                    bCreateNew = True
                    strStreamName = "Security Data to Restore"
                  Else
                    ' Without backup write, the saved security stream is kept as data only when
                    ' archive sim streams are allowed. Otherwise it is parsed into a descriptor
                    ' below and its bytes are skipped.
                    bWriteThisPass = m_CanWriteArchSimStreams
                    If Not bWriteThisPass Then
                      ' This expects the descriptor to begin at iBufPos within this same buffer,
                      ' directly after the stream header and name.
                      m_RestoreSecurityDescriptor = New Security.AccessControl.CommonSecurityDescriptor(False, False, Buffer, iBufPos)
                    End If
                  End If
                ElseIf m_BackupSecurity Then
                  bWriteThisPass = False ' Don't worry - it's an old security stream. Skip it
                  strStreamName = "Old Security"
                ElseIf m_IsArchiveSource Then
                  bWriteThisPass = False ' Don't worry - it's an old security stream. Skip it
                  strStreamName = "Backed up Security"
                Else
                  strStreamName = "Backed up Security"
                End If
              ElseIf strStrmName = ":~MELRADEXObjId:$DATA" Then
                ' Doesn't get copied as a stream under Backup semantics.
                If m_RestoreSecurity Then
                  If m_UseBackupWrite Then
                    ' Convert this to an Object ID stream and restore the required 
                    ' data into the new Object ID stream.
                    sWin32StreamId.dwStreamId = StreamIds.BACKUP_OBJECT_ID
                    strStrmName = System.String.Empty
                    sWin32StreamId.dwStreamNameSize = 0
                    strStreamName = "Object Id to Restore"
                    bCreateNew = True
                  Else
                    bWriteThisPass = False ' Don't worry - it's a Normal Object Id Stream stream. Skip it
                    strStreamName = "Backed up Security"
                  End If
                ElseIf m_BackupSecurity Then
                  bWriteThisPass = False ' Don't worry - it's an old object id stream. Skip it
                  strStreamName = "Old Object Id"
                ElseIf m_IsArchiveSource Then
                  bWriteThisPass = False ' Don't worry - it's an old object id stream. Skip it
                  strStreamName = "Backed up Security"
                Else
                  strStreamName = "Backed up Object Id"
                End If
              ElseIf strStrmName = ":KAVICHS" Then
                bWriteThisPass = False ' Don't copy the VirusCheck stream from Kaspersky.
                strStreamName = "KAVICHS Virus Check stream"
              ElseIf strStrmName = ":Zone.Identifier:$DATA" Then
                bWriteThisPass = False ' Don't copy the Security Zone.
                strStreamName = "Security Zone"
              ElseIf strStrmName = ":~MELRADEXCr:$DATA" Then
                strStreamName = "Archive Dates Stream."
                bWriteThisPass = True
              End If
            End If
          Case StreamIds.BACKUP_EA_DATA
            bWriteThisPass = False
            strStreamName = "BACKUP_EA_DATA"
          Case StreamIds.BACKUP_SPARSE_BLOCK
            strStreamName = "BACKUP_SPARSE_BLOCK"
            ' Sparse blocks can only be recreated through backup write. Otherwise their data is
            ' skipped.
            If m_UseBackupWrite Then
              bWriteThisPass = True
            Else
              bWriteThisPass = False
            End If
          Case StreamIds.BACKUP_TXFS_DATA
            strStreamName = "BACKUP_TXFS_DATA"
            bWriteThisPass = False
          Case StreamIds.BACKUP_LINK
            strStreamName = "BACKUP_LINK"
            bWriteThisPass = m_UseBackupWrite
          Case StreamIds.BACKUP_PROPERTY_DATA
            strStreamName = "BACKUP_PROPERTY_DATA"
            bWriteThisPass = m_UseBackupWrite
          Case StreamIds.BACKUP_OBJECT_ID
            strStreamName = "BACKUP_OBJECT_ID"
            ' Under backup security, the object ID is kept as a named data stream so that a
            ' later restore can turn it back into BACKUP_OBJECT_ID.
            If m_BackupSecurity AndAlso m_UseBackupWrite Then
              ' Convert to an Alt Named Stream
              sWin32StreamId.dwStreamId = StreamIds.BACKUP_ALTERNATE_DATA
              strStrmName = ":~MELRADEXObjId:$DATA"
              sWin32StreamId.dwStreamNameSize = 32
              bCreateNew = True
              strStreamName = "Backup Object Id"
              bWriteThisPass = m_UseBackupWrite
            Else
              bWriteThisPass = False 'Ignore this
            End If
          Case StreamIds.BACKUP_REPARSE_DATA
            strStreamName = "BACKUP_REPARSE_DATA"
            bWriteThisPass = m_UseBackupWrite

          Case Else
            strStreamName = String.Format("{0}  stream type unrecognized", sWin32StreamId.dwStreamId)
            ' An unrecognised stream can be passed on only under backup write, because its raw
            ' header is copied with it unchanged.
            If m_UseBackupWrite Then
              ' Copy it anyway.
              bWriteThisPass = True
              strStreamName = String.Concat(strStreamName, " and copied anyway")
            End If
        End Select

        If cSPI.cMELRADEXLog.LogIsActive Then
          Dim sb As New Text.StringBuilder(2048)
          If bWriteThisPass Then
            sb.Append(String.Concat("Writing Stream Type=", strStreamName))
          Else
            sb.Append(String.Concat("Skipping Stream Type=", strStreamName))
          End If
          sb.AppendFormat(", Bytes={0:n0}", sWin32StreamId.Size)
          sb.AppendFormat(", Attr={0}", sWin32StreamId.dwStreamAttributes)
          sb.AppendFormat(", StreamName={0}", strStrmName)
          sb.Append(System.Environment.NewLine)
          sb.AppendFormat("    Path={0}", m_FilePathInfo.InternalPath)
          sb.AppendFormat(", DestPath={0}", m_DestinationPathInfo.FileNameAndExt)
          cSPI.cMELRADEXLog.InsertMsg(sb.ToString)
        End If

        If bWriteThisPass Then

          ' This counts written streams across calls, not just in this buffer. Once it passes 1,
          ' every further written stream opens its own file stream below.
          m_StreamNumber += 1

          ' If writing with Restore, write out the initial stream as set.
          ' Don't change the stream names or structures.
          ' When the stream names differ with the "Backed Up Data", everything 
          ' changes and it gets really messy.
          If m_UseBackupWrite Then

            Dim iThisHdrLength As Integer = iThisHdrBytesInBuffer

            ' Sparse blocks carry an additional 8 byte offset after the stream header.
            If sWin32StreamId.dwStreamId = StreamIds.BACKUP_SPARSE_BLOCK Then
              iThisHdrLength += 8
              iThisHdrBytesInBuffer += 8
              iBufPos += 8

              ' The 8-byte offset is counted in the stream's Size, so it comes off the bytes
              ' left in the stream.
              m_BytesLeftInStream -= 8

            End If

            ' Copies the BACKUP data to the file.
            Dim bWriteBuffer() As Byte = Buffer
            ' The stream id, name or attributes were changed above, so the header in Buffer no
            ' longer matches. A new header is built from the edited fields and written in its
            ' place.
            If bCreateNew Then
              Dim iNewHdrLength As Integer = 20 + sWin32StreamId.dwStreamNameSize
              Dim bNewBuffer(iNewHdrLength) As Byte
              Dim byBfr() As Byte = BitConverter.GetBytes(CInt(sWin32StreamId.dwStreamId))
              Dim iBPos As Integer = 0
              byBfr.CopyTo(bNewBuffer, iBPos)
              iBPos += byBfr.Length
              byBfr = BitConverter.GetBytes(CInt(sWin32StreamId.dwStreamAttributes))
              byBfr.CopyTo(bNewBuffer, iBPos)
              iBPos += byBfr.Length
              byBfr = BitConverter.GetBytes(sWin32StreamId.Size)
              byBfr.CopyTo(bNewBuffer, iBPos)
              iBPos += byBfr.Length
              byBfr = BitConverter.GetBytes(sWin32StreamId.dwStreamNameSize)
              byBfr.CopyTo(bNewBuffer, iBPos)
              iBPos += byBfr.Length
              If sWin32StreamId.dwStreamNameSize <> 0 Then
                byBfr = System.Text.Encoding.Unicode.GetBytes(strStrmName)
                byBfr.CopyTo(bNewBuffer, iBPos)
                iBPos += byBfr.Length
              End If
              bWriteBuffer = bNewBuffer
              iThisHdrLength = iNewHdrLength
            End If

            ' Only the header, including any sparse offset, is written here. The stream data
            ' after iBufPos goes through WriteBlockInternal later.
            m_FileStream.Write(bWriteBuffer, 0, iThisHdrLength)
            iToSaveBeforeCRC -= iThisHdrBytesInBuffer

          ElseIf m_CanWriteArchSimStreams Then
            ' Archive sim streams replace the WIN32_STREAM_ID header with a MELRADEX_SimStream
            ' header. The source header bytes are never written.
            Dim iStreamLen As Integer = Marshal.SizeOf(Of WinAPIs.MELRADEX_SimStream)(sSimStream)
            If strStrmName = ":~MELRADEXSecur:$DATA" Then
              ' CInt throws an OverflowException if the security stream is larger than
              ' Int32.MaxValue bytes.
              sSimStream.DataLength = CInt(sWin32StreamId.Size)
              sSimStream.NameLength = 0
              sSimStream.Flags = 0
              sSimStream.Type = MELRADEX_SimStreamTypes.MELRADEX_STREAM_TYPE_AUDIT_STREAM
              Dim abyBuffer(iStreamLen - 1) As Byte
              ' Round-tripping through unmanaged memory yields the marshalled byte layout of the
              ' structure, which is what gets written.
              Dim ptrBuf As IntPtr = g_cBaseW.SPI_MemoryAllocate(iStreamLen)
              Marshal.StructureToPtr(sSimStream, ptrBuf, False)
              Marshal.Copy(ptrBuf, abyBuffer, 0, iStreamLen)
              g_cBaseW.SPI_MemoryFree(ptrBuf)
              ptrBuf = IntPtr.Zero
              m_FileStream.Write(abyBuffer, 0, iStreamLen)
              iToSaveBeforeCRC -= iThisHdrBytesInBuffer
              ReDim abyBuffer(-1)
            ElseIf strStrmName = ":~MELRADEXCr:$DATA" Then
              'This stream will contain the IO data for the archive creation date.
              Dim iDateLen As Integer = Marshal.SizeOf(Of WinAPIs.MELRADEX_ArchiveDates)(sArchiveDates)
              ' The data length is the size of the archive dates structure, not the Size from
              ' the source header.
              sSimStream.DataLength = iDateLen
              sSimStream.NameLength = 0
              sSimStream.Flags = 0
              sSimStream.Type = MELRADEX_SimStreamTypes.MELRADEX_STREAM_TYPE_MELRADEX_METADATA
              Dim abyBuffer(iStreamLen - 1) As Byte
              Dim ptrBuf As IntPtr = g_cBaseW.SPI_MemoryAllocate(iStreamLen)
              Marshal.StructureToPtr(sSimStream, ptrBuf, False)
              Marshal.Copy(ptrBuf, abyBuffer, 0, iStreamLen)
              g_cBaseW.SPI_MemoryFree(ptrBuf)
              ptrBuf = IntPtr.Zero
              m_FileStream.Write(abyBuffer, 0, iStreamLen)
              iToSaveBeforeCRC -= iThisHdrBytesInBuffer
              ReDim abyBuffer(-1)
            End If

          ElseIf m_StreamNumber > 1 OrElse sWin32StreamId.dwStreamId = StreamIds.BACKUP_ALTERNATE_DATA Then
            '**** Create a new file stream.

            If m_FileStream IsNot Nothing Then
              'Flush, close, and clean up the existing FileStream.
              If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Flushing prior stream.")
              If TypeOf m_FileStream Is System.IO.FileStream Then
                ' Flush(True) also asks the OS to flush its buffers to disk before the handle is
                ' closed.
                CType(m_FileStream, System.IO.FileStream).Flush(True)
              Else
                m_FileStream.Flush()

              End If

              If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Closing stream.")
              m_FileStream.Close()
              m_FileStream = Nothing

              If m_FileHandle IsNot Nothing Then
                m_FileHandle.Dispose()
                m_FileHandle = Nothing
              End If
            End If

            'Clean up the stream name before using it to create the new path and filename.
            'Stream names come in with ":$DATA".  Need to strip that.
            If strStrmName.EndsWith(":$DATA") Then
              ' For example, ":foo:$DATA" becomes ":foo", so the path opened is the file path
              ' followed by ":foo".
              strStrmName = strStrmName.Substring(0, strStrmName.Length - 6)
            End If
            Dim strCreateFileStreamPath As String = String.Concat(m_FilePathInfo.InternalPath, strStrmName)

            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Opening stream={0}", strCreateFileStreamPath))
            ' Create the new file.
            m_FileHandle = WinAPIs.CreateFile(strCreateFileStreamPath, m_OpenDesiredAccess, m_OpenShareMode, m_ptrOpenSecurityAttributes, CreationFlags.OPEN_ALWAYS, m_OpenFlagsAndAttributes, IntPtr.Zero)

            If m_FileHandle.IsInvalid Then
              m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
              ' The function returns False with m_LastError set. m_FileStream stays Nothing
              ' until a later stream opens successfully.
              Exit Function
            Else
              m_LastError = APIErrors.ERROR_SUCCESS
              If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Creating new FileStream.")

              ' &H40000000 is FILE_FLAG_OVERLAPPED. The FileStream's isAsync argument must match
              ' how the handle was opened.
              m_FileStream = New System.IO.FileStream(m_FileHandle, FileAccess.Write, 65536, (m_OpenFlagsAndAttributes And &H40000000) <> 0)
              cSPI.cMELRADEXLog.InsertMsg(String.Format("Stream Type={0}", m_FileStream.GetType.ToString))
            End If
          End If
        End If ' If bWriteThisPass Then
      Else
        ' This written out data will not count against quota.
        bWriteThisPass = True
      End If  ' If Not HdrBytesInBuffer = 0 Then

      ' If we are reading the Security stream into a security data buffer, read it into the buffer.
      If m_SecurityStream IsNot Nothing AndAlso m_BytesInSecurityStream >= 0 Then
        ' The first buffer is copied from its start, including the header, to match the layout
        ' of m_SecurityStream. Later buffers append only their data. For example, 100 bytes and
        ' then 40 bytes leave 140 captured.
        If m_BytesInSecurityStream = 0 Then
          Array.Copy(Buffer, iStartBufPos, m_SecurityStream, 0, iMaxBufPos - iStartBufPos)
          m_BytesInSecurityStream = iMaxBufPos - iStartBufPos
          If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Saved {0:n0} bytes of {1:n0} for m_SecurityStream", m_BytesInSecurityStream, m_SecurityStream.Length))

        Else
          Array.Copy(Buffer, iBufPos, m_SecurityStream, m_BytesInSecurityStream, iMaxBufPos - iBufPos)
          m_BytesInSecurityStream += iMaxBufPos - iBufPos
          If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Added {0:n0} bytes of {1:n0} to m_SecurityStream", iMaxBufPos - iBufPos, m_SecurityStream.Length))
        End If
      End If

      ' Write the stream contained in the buffer.
      If bWriteThisPass Then

        ' On failure this returns False before any bytes are counted.
        If Not WriteBlockInternal(Buffer, iBufPos, iMaxBufPos - iBufPos, (BlockType And sectDescFlags.SECT_DESC_LAST_DATA) <> 0, FlushStream) Then
          Exit Function
        End If

      Else
        If m_UseBackupWrite OrElse m_ProcessingBkupReadBuf Then
          ' Skipped bytes still reduce the bytes left, so the end of the current stream stays
          ' aligned with later buffers.
          m_BytesLeftInStream -= (iMaxBufPos - iBufPos)
        End If

        ' Computing a Cyclic Redundency Check (CRC)?
        If CalculateCRC Then
          If Not m_IsEFSFileFormat Then
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Skipping {0:n0} bytes in stream", iMaxBufPos - iBufPos))

            If (BlockType And sectDescFlags.SECT_DESC_LAST_DATA) <> 0 Then
              m_clsHash.CalculateFinalBlock(Buffer, iBufPos, iMaxBufPos - iBufPos)
            Else
              m_clsHash.CalculateBlock(Buffer, iBufPos, iMaxBufPos - iBufPos)
            End If
          End If
        End If
      End If

      ' Increment the number of Bytes written.
      NumBytesWritten += NumBytesToWrite

      ' Increment the number of data bytes written.
      If m_PrimaryStream Then DataBytesWritten += iMaxBufPos - iBufPos

      ' All's well that ends well.
      WriteBlock = True
    Catch rfx As Azure.RequestFailedException
      ' During disposal the exception is dropped and the function returns False. The Finally
      ' block still logs and exits the trace.
      If Me.disposedValue Then Exit Try

      SPI_AssertErrAttach(rfx)
      m_LastException = cSPI.MELRADEXErr_LastException

      ' If Azure details could be attached, the wrapped exception is thrown. Otherwise the
      ' original is rethrown with its stack intact.
      If AddAzureStorageExceptionData(rfx, m_LastException) Then
        ' We had a exception.  Return it to the caller and let FileIOHandler finish it.
        Throw m_LastException
      Else
        ' Bubble up the non-standard exception
        Throw
      End If

    Catch excbase As Exception
      If Me.disposedValue Then Exit Try

      SPI_AssertErrAttach(excbase)
      ' We had a exception.  Return it to the caller and let FileIOHandler finish it.
      m_LastException = cSPI.MELRADEXErr_LastException
      Throw
    Finally

      If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("NumBytesWritten={0:n0}, DataBytesWritten={1:n0}", NumBytesWritten, DataBytesWritten))
      cSPI.MELRADEXExit(iEnter)
    End Try
  End Function

  ''' <summary>
  ''' A modified WriteDirect to support generating a Verify CRC in the EFS encrypted file format.
  ''' </summary>
  ''' <param name="HashProvider">The hash provider used to calculate the verification hash.</param>
  ''' <returns>True if the file was read to the end and the hash value was returned, false otherwise.</returns>
  Private Function ReReadForCRC(ByVal RequestInfo As MELRADEXFileUtility, ByVal HashProvider As SPICrypto.Hash.Provider, ByVal FileCopyStatus As FileActionStatus) As Boolean

    Dim iEnter As Integer
    Dim iBuffersize As Integer

    Dim iBytesRead As Integer
    ' The log line limit is saved here and restored in Finally, even when the read fails.
    Dim ePriorQueueMax As Integer = cSPI.cMELRADEXLog.BufferedLinesMax

    Try

      ' Turn off buffering of data.
      cSPI.cMELRADEXLog.BufferedLinesMax = RalveTec.ServiceBus.DefaultBufferedLinesMax

      ' For tracing.
      iEnter = cSPI.MELRADEXEnter(String.Concat(ModuleName, ".ReReadForCRC"), MELRADEXBase.EnterExitTraceLevels.Normal)

      ' Allocate the buffer
      Dim byBuffer() As Byte
      If m_FilePathInfo.IsUNC OrElse m_FilePathInfo.IsFTP Then
        ' The sizes are 524,289 bytes for UNC or FTP paths and 2,097,153 bytes otherwise.
        iBuffersize = 512 * 1024 + 1  ' 512KB buffer
      Else
        iBuffersize = 2 * 1024 * 1024 + 1 ' 2MB buffer
      End If
      ReDim byBuffer(iBuffersize - 1)

      ' Initiailize the flags used in the read loop
      EOF = False

      ' Set the file pointer at the beginning of the file if it is not there already
      If m_FileStream IsNot Nothing AndAlso (RequestInfo.Flags And WriteFileUtilityFlags.Flag_Reuse_Connection) = 0 AndAlso m_FileStream.Position <> 0 Then

        If m_FileStream.CanSeek Then
          m_FileStream.Position = 0
        Else
          Throw New NotSupportedException("Repositioning not supported for this file.")
        End If
      End If

      CalculateCRC = True

      ' The hash is set up before the first ReadBlock, so the value returned below comes only
      ' from this pass.
      InitializeNewHash(HashProvider)
      ' Delta support is turned off for the re-read, and it stays off after this method returns.
      m_DeltaSupport = False

      Do
        ' Read a block.
        If Not ReadBlock(byBuffer, 0, byBuffer.Length, iBytesRead, 0L, Nothing) Then
          Exit Function
        End If

        FileCopyStatus.BytesCopied += iBytesRead
        If (g_cFileIOService.ServiceSet.RetransmitsPerSecond > FileCopyStatus.RetransmitsPerSec) Then FileCopyStatus.RetransmitsPerSec = g_cFileIOService.ServiceSet.RetransmitsPerSecond

      Loop While iBytesRead > 0 AndAlso Not EndOfStream

      '**** Return to the caller a Hash value.
      RequestInfo.HashValue = m_clsHash.Value.Bytes

      ' Don't need a buffer anymore - let the Garbage Collector clean it up.
      ReDim byBuffer(-1)

      ' Note that the I/O completed without error...

      ReReadForCRC = True
    Catch azx As Azure.RequestFailedException
      ' FileIOItem is being shut down.  We had a I/O abort.  Ignore the exception stuff.
      If Me.disposedValue Then Exit Try

      SPI_AssertErrAttach(azx, "", "")
      ' We had a exception.  Return it to the caller and let FileIOHandler finish the restart data info.
      Dim exLast As MELRADEXException = cSPI.MELRADEXErr_LastException

      If AddAzureStorageExceptionData(azx, exLast) Then
        ' We had a exception.  Return it to the caller and let FileIOHandler finish it.
        Throw exLast
      Else
        ' Bubble up the non-standard exception
        Throw
      End If
    Catch ex As Exception
      SPI_AssertErrAttach(ex, "", "")
      ' We had a exception.  Return it to the caller and let FileIOHandler finish the restart data info.
      Throw
    Finally

      cSPI.MELRADEXExit(iEnter)
      ' The saved log limit is restored after the exit trace, on every path.
      cSPI.cMELRADEXLog.BufferedLinesMax = ePriorQueueMax

    End Try

  End Function

End Class
