Imports ZendaTec.FileBuffer
Imports Azure.Storage.Blobs
Imports Azure.Storage.Blobs.Models
Imports System.IO
Imports System.IO.Path
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Security.AccessControl
Imports Microsoft.Win32.SafeHandles
Imports SPIStdBaseWLib
Imports System.Data.SqlClient
Imports Rebex.Net
Imports Rebex.Common
Imports MELRADEXBrowseLib
Imports ZendaTec
Imports ZendaTec.fileIO
Imports LandaRia.BufferManager
Imports DallaTix
Imports LandaRia
Imports ElvaVo.WinAPIs

Partial Friend Class FileIOItem
	Implements IDisposable

	Private m_LastException As MELRADEXException
	Private m_lastWriteBlockSequenceNumber As Integer
	Private m_CompressClass As MELRADEXCompress
	Private m_DecompressedBuffer As FileBuffer

	Private m_DataBlockSize As Integer

	''' <summary>
	''' Writes a block to the file, decompressing compressed blocks before they are written.
	''' </summary>
	Public Function Write(Buffer() As Byte, NumBytesToWrite As Integer, ByRef NumBytesWritten As Integer, ByRef DataBytesWritten As Integer, BlockType As FileBuffer.sectDescFlags, SequenceNumber As Integer, HeaderBytesInBuffer As Integer, FlushStream As Boolean, DestLimitBytesPerMS As Single, DestMachineUpper As String) As Boolean
		Dim lerrnbr As Integer
		Try

			If Not String.IsNullOrEmpty(TraceLogId) Then
				cSPI.LogTaskId = TraceLogId
			End If

			'initialize
			lerrnbr = cSPI.MELRADEXEnter(ModuleName & ".Write")

			'Reset the error state
			m_LastError = 0
			m_LastException = Nothing

			NumBytesWritten = 0
			DataBytesWritten = 0

			'make copies of the buffer and NumberBytesToWrite as we may need to change these values
			If Buffer Is Nothing Then Buffer = New Byte() {}

			If cSPI.cMELRADEXLog.LogIsActive Then
				cSPI.cMELRADEXLog.InsertMsg(String.Format("Write called for FileIOItem.FileIOGuid={0}, IsDisposed={1}" & Environment.NewLine &
																						 "NumBytesToWrite={2:n0}, BlockType={3}, SequenceNumber={4:n0}, HeaderBytesInBuffer={5:n0}, Buffer.Length={6:n0}", FileIOGuid, IsDisposed, NumBytesToWrite, BlockType, SequenceNumber, HeaderBytesInBuffer, Buffer.Length) & Environment.NewLine & "Path=" & m_FilePathInfo.FullPath, True, True)
				Dim DebugMsg = "FileHandle "
				If FileHandle Is Nothing Then
					DebugMsg &= "nothing"
				Else
					DebugMsg &= $"IsClosed={FileHandle.IsClosed}, IsInvalid={FileHandle.IsInvalid}"
				End If
				cSPI.cMELRADEXLog.InsertMsg(DebugMsg, True, True)
			End If

			'For now, sequence numbers must be consecutive...
			If SequenceNumber <> (m_lastWriteBlockSequenceNumber + 1) Then
				' A block out of sequence is rejected before anything is written and the counter
				' is not advanced, so the caller can resend the expected block number.
				Dim errmsg = $"Buffer presented out of sequence. Passed={SequenceNumber:n0}, Last={m_lastWriteBlockSequenceNumber:n0}"
				If cSPI.cMELRADEXLog.LogIsActive Then
					cSPI.cMELRADEXLog.InsertMsg(errmsg, True, True)
				End If
				m_LastException = New MELRADEXException(cSPI, , , errmsg, MELRADEXBase.EventSeverity.StdErr, MELRADEXBase.EventCategory.sysAppError)
				Exit Function
			End If

      Dim fCompressed = (BlockType And FileBuffer.sectDescFlags.sectCompressed) <> 0

			Dim WriteBufferToDisk = Buffer
			Dim NumberBytesToWrite = NumBytesToWrite

			' Uncompressed blocks leave this True, so the loop body runs exactly once for them.
			Dim GetAllNewBuffer = True 'on entry, assume all new buffer
			Dim WriteBuffer = True 'on entry, assume all buffer should be written

			Dim CompressedIsAtEOFEOS = (BlockType And FileBuffer.sectDescFlags.sectIsAtEOF) <> 0
			Dim CompressedIsAtSegmentEnd = (BlockType And FileBuffer.sectDescFlags.sectIsAtEOS) <> 0
			Dim FinishInflate = CompressedIsAtEOFEOS Or CompressedIsAtSegmentEnd

			If fCompressed Then
				'decompress the buffer to the fileio buffer

				If m_CompressClass Is Nothing Then
					m_CompressClass = New MELRADEXCompress
					m_CompressClass.Initialize(Ionic.Zlib.CompressionMode.Decompress)
					If cSPI.cMELRADEXLog.LogIsActive Then
            cSPI.cMELRADEXLog.InsertMsg("Allocating new MELRADEXCompress class", True, True)
          End If
				End If

				' A 256 KB minimum (262144 bytes) for the decompressed buffer, whatever smaller
				' block size was set.
				If m_DataBlockSize < 262144 Then m_DataBlockSize = 262144 '256kb

				' The decompressor and its output buffer live across Write calls until a section
				' end releases them.
				If m_DecompressedBuffer Is Nothing Then
					m_DecompressedBuffer = New FileBuffer
					m_DecompressedBuffer.Buffer = GetBuffer(m_DataBlockSize)
					m_DecompressedBuffer.HeaderBytesInBuffer = HeaderBytesInBuffer

					m_CompressClass.SetOutputBuffer(m_DecompressedBuffer.Buffer, 0)
				End If

				m_CompressClass.SetInputBuffer(Buffer, 0, NumBytesToWrite)

				WriteBufferToDisk = m_DecompressedBuffer.Buffer

				'the memory buffer passed is now not allocated and will need to be in a seperate call
				GetAllNewBuffer = False

				WriteBuffer = False 'set false, so we can flag it if true

				' Decompressed output can take several writes, so the end markers are stripped
				' here and put back only on the chunk that finishes the section.
				BlockType = BlockType And Not (FileBuffer.sectDescFlags.sectCompressed Or FileBuffer.sectDescFlags.sectIsAtEOF Or FileBuffer.sectDescFlags.sectIsAtEOS)
			End If

			'loop until the entire buffer has been processed or an error occurs
			Do
				Dim tmpNumBytesWritten As Integer
				Dim tmpNumDataBytesWritten As Integer

				If fCompressed Then
					Dim lException As MELRADEXException = Nothing
					m_CompressClass.InflateBuffer(FinishInflate, GetAllNewBuffer, NumberBytesToWrite, WriteBuffer, lException)
					If lException IsNot Nothing Then
						Throw lException
					End If
					cSPI.cMELRADEXLog.InsertMsg($"FinishInflate={FinishInflate}, WriteBuffer={WriteBuffer}, SourceAtEOS={CompressedIsAtEOFEOS}, SourceAtSegmentEnd={CompressedIsAtSegmentEnd}", True, True)

					If WriteBuffer Then

						' The header count taken when the buffer was allocated applies once, then
						' is cleared for the following writes.
						HeaderBytesInBuffer = m_DecompressedBuffer.HeaderBytesInBuffer
						m_DecompressedBuffer.HeaderBytesInBuffer = 0

						If FinishInflate Then
							' GetAllNewBuffer set means this is the last chunk of the input, so
							' only this write carries the EOF or EOS marker.
							If GetAllNewBuffer Then 'preprocess output expanded so we write the entire section on the last
								If CompressedIsAtEOFEOS Then
									BlockType = BlockType Or (FileBuffer.sectDescFlags.sectIsAtEOF)
								End If

								If CompressedIsAtSegmentEnd Then
									BlockType = BlockType Or (FileBuffer.sectDescFlags.sectIsAtEOS)
								End If
							End If
						End If
					End If
				End If

				tmpNumBytesWritten = 0
				tmpNumDataBytesWritten = 0

				If WriteBuffer Then

					'pass the buffer thru firstly to reserve any needed space in the header
					ThrottleDestinationWrites(NumberBytesToWrite, DestLimitBytesPerMS, DestMachineUpper)

					If Not WriteBlock(WriteBufferToDisk, NumberBytesToWrite, tmpNumBytesWritten, tmpNumDataBytesWritten, BlockType, HeaderBytesInBuffer, FlushStream) Then
						Return False
					End If

					If fCompressed Then
						' The header space is reserved only in the first decompressed chunk; later
						' chunks of the same block are written without it.
						HeaderBytesInBuffer = 0 'only reserve space on the first out
					End If

					NumBytesWritten += tmpNumBytesWritten
					DataBytesWritten += tmpNumDataBytesWritten

					If fCompressed Then
						' The output buffer is reused, so each chunk must be written before the
						' next inflate starts refilling it from offset zero.
						m_CompressClass.SetOutputBuffer(m_DecompressedBuffer.Buffer, 0)
					End If
				End If

				'continue looping until the buffer has been processed
			Loop While Not GetAllNewBuffer

			If IsEFS Then
				If CompressedIsAtEOFEOS Then
					'add an extra empty buffer if this is an EFS file as it will mess with the output file length
					Dim tmpBuffer(0) As Byte
					m_FileStream.Write(tmpBuffer, 0, 0)
				End If
			End If

			' Release happens only when the final chunk carried the EOS marker; otherwise the
			' decompressor state carries on into the next block.
			If fCompressed AndAlso (BlockType And FileBuffer.sectDescFlags.sectIsAtEOS) <> 0 Then
				m_CompressClass = Nothing

				ReleaseBuffer(m_DecompressedBuffer.Buffer)
				m_DecompressedBuffer = Nothing
			End If

			' The counter is advanced only after the whole block has been written; exceptions and
			' a failed WriteBlock skip this, so the same sequence number is accepted again on
			' retry.
			m_lastWriteBlockSequenceNumber += 1

			Write = True

		Catch ex As Azure.RequestFailedException

			' After disposal the exception is not recorded and the call simply returns False.
			If disposedValue = False Then
				SPI_AssertErrAttach(ex)
				m_LastException = cSPI.MELRADEXErr_LastException

				AddAzureStorageExceptionData(ex, m_LastException)
			End If

		Catch ex As Exception
			If disposedValue = False Then
				SPI_AssertErrAttach(ex)
				m_LastException = cSPI.MELRADEXErr_LastException
			End If
		Finally
			If cSPI.cMELRADEXLog.LogIsActive Then
				' On failure these totals still show any chunks already written in this call.
				cSPI.cMELRADEXLog.InsertMsg($"NumBytesWritten={NumBytesWritten:n0}, DataBytesWritten={DataBytesWritten:n0}", True, True)
			End If

			cSPI.MELRADEXExit(lerrnbr)

		End Try
	End Function

End Class
