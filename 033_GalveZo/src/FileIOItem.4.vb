#Region "Imports"

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports ZendaTec
Imports System.Runtime.ConstrainedExecution
Imports LandaRia
Imports SPIStdBaseWLib
Imports System.Threading
Imports Ionic.Zlib
Imports ElvaVo
Imports RalveTec
Imports Azure

#End Region 'Imports

#Region "FileIOItem"

Partial Friend Class FileIOItem
	Implements IDisposable

#Region "Local Variables"

	Private m_FileHandle As Microsoft.Win32.SafeHandles.SafeFileHandle
	Private m_PreserveOutputFile As Boolean
	Private m_UseVSS As Boolean
	Private m_UseBackupWrite As Boolean
	Private m_IsEFSFileFormat As Boolean
	Private m_BackupSecurity As Boolean
	Private m_CopySecurity As Boolean
	Private m_MELRADEXDelta As MELRADEXDelta
	Private m_AllStreamsBytesWritten As Long
	Private m_TotalReads As Long
	Private m_TotalWrites As Long
	Private m_TotalReadBytes As Long
	Private m_TotalRepositions As Integer
	Private m_TotalIOMilliSeconds As Double
	Private m_SecurityStream() As Byte
	Private m_SecurityStreamHeaderLength As Integer
	Private m_IsFtp As Boolean
#End Region 'Local Variables

#Region "Safe Shared Variables"

	Private Shared s_LockCloseFunction As New SemaphoreSlim(1, 1)
	Private Shared s_LimitCloses As New Semaphore(Environment.ProcessorCount, Environment.ProcessorCount) ' a value chosen here: one close per processor at a time
#End Region 'Safe Shared Variables

#Region "Dispose Pattern"

#End Region 'Dispose Pattern

#Region "FileIOItem functions"

	''' <summary> DeleteFile deletes a file, retrying while it is in use.</summary>
	Public Function DeleteFile(FilePath As MELRADEXPathInfo, CopyStats As CopyStats, ByRef SuccessDueToNotFound As Boolean) As Boolean
		Dim EnterLogLevel As Integer
		Dim HadSetFileAttribs As Boolean

		Dim WaitUntil As Double = SPIBaseW.HighResTimer() + 5000 '--- Timeout period used to try and keep from hitting potential failure and having backup bloat.
		Dim TryAgain As Boolean = False
		Dim HadWaitForDeleteMessage As Boolean
		Dim Status As Boolean = False
		Try
			EnterLogLevel = cSPI.MELRADEXEnter(ModuleName & ".DeleteFile")

			Do
				TryAgain = False
				m_LastError = WinAPIs.APIErrors.ERROR_SUCCESS
				If cSPI.cMELRADEXLog.LogIsActive Then _
					cSPI.cMELRADEXLog.InsertMsg($"Issuing DeleteFile for {FilePath.InternalPath(False)}")
				If WinAPIs.DeleteFile(FilePath.InternalPath(False)) = 0 Then
					m_LastError = Marshal.GetLastWin32Error
					If cSPI.cMELRADEXLog.LogIsActive Then _
						cSPI.cMELRADEXLog.InsertMsg($"Error attempting delete. Error={m_LastError} {SPIBaseW.DecodeAPIError(m_LastError)}, Path={FilePath.InternalPath(False)}")
					Select Case m_LastError
						' A missing file or path counts as success. SuccessDueToNotFound is
						' only ever set to True here, never reset, so the caller must start it
						' at False.
						Case WinAPIs.APIErrors.ERROR_FILE_NOT_FOUND, WinAPIs.APIErrors.ERROR_PATH_NOT_FOUND
							If cSPI.cMELRADEXLog.LogIsActive Then _
								cSPI.cMELRADEXLog.InsertMsg($"Attempted to delete a file that no longer exists.")
							SuccessDueToNotFound = True
							m_LastError = WinAPIs.APIErrors.ERROR_SUCCESS
						' A pending delete is retried every 100 until the shared deadline,
						' then reported as ERROR_ACCESS_DENIED, so callers such as RenameFile
						' treat it the same as a locked file.
						Case WinAPIs.APIErrors.ERROR_IO_PENDING
							If SPIBaseW.HighResTimer() < WaitUntil Then
								Thread.Sleep(100)
								TryAgain = True
							Else
								m_LastError = WinAPIs.APIErrors.ERROR_ACCESS_DENIED
								Exit Do
							End If
						' Attributes are cleared at most once per call, for example to drop
						' read-only. Retries stop at the deadline, leaving ERROR_ACCESS_DENIED
						' and a False result.
						Case WinAPIs.APIErrors.ERROR_ACCESS_DENIED
							If Not HadSetFileAttribs Then
								'--- Don't set file to normal if we were determining file access
								HadSetFileAttribs = True
								WinAPIs.SetFileAttributes(FilePath.InternalPath(False), 0)
							End If
							If SPIBaseW.HighResTimer() < WaitUntil Then
								Thread.Sleep(100)
								TryAgain = True
							End If
						' Any other error ends the call at once with failure.
						Case Else
							Exit Do
					End Select
				Else
					' The count is taken when the delete call succeeds, before the file is
					' confirmed gone.
					With CopyStats
						.NumFiles = .NumFiles + 1
					End With
					' The name can stay visible while other handles are still open. The wait
					' uses the same deadline as the retries, and the result is still success
					' if the file outlasts it.
					Do While FileExists(FilePath)
						'--- Make sure file has been deleted
						If Not HadWaitForDeleteMessage Then
							If cSPI.cMELRADEXLog.LogIsActive Then _
								cSPI.cMELRADEXLog.InsertMsg($"Had to wait for file to finish being deleted. ")
							HadWaitForDeleteMessage = True
						End If
						If SPIBaseW.HighResTimer() < WaitUntil Then
							Thread.Sleep(20)
						Else
							Exit Do
						End If
					Loop
					m_LastError = WinAPIs.APIErrors.ERROR_SUCCESS
				End If
			Loop Until Not TryAgain
			Status = (m_LastError = WinAPIs.APIErrors.ERROR_SUCCESS)
		Catch ex As RequestFailedException
			' After Dispose, exceptions are swallowed and the method returns the Status
			' reached so far.
			If Not disposedValue Then
				SPI_AssertErrAttach(ex)
				Dim NewExcept As MELRADEXException = cSPI.MELRADEXErr_LastException
				If AddAzureStorageExceptionData(ex, NewExcept) Then
					Throw NewExcept
				Else
					Throw
				End If
			End If
		Catch ex As Exception
			If Not disposedValue Then
				SPI_AssertErrAttach(ex)
				Throw
			End If
		Finally
			cSPI.MELRADEXExit(EnterLogLevel)
		End Try
		Return Status
	End Function

	''' <summary> CloseFile performs closing a file currently opened for writes.</summary>
	Public Function CloseFile(CopyStats As CopyStats, Optional DeleteFile As Boolean = False,
					 Optional ActnPath As ActionPath = Nothing) As Boolean

		Dim EnterLogLevel As Integer
		Dim SaveBufferedLinesMaxValue As Integer

		Dim Status As Boolean = False
		' Saved here and restored in Finally, so the temporary logging buffer size never
		' outlives this call.
		SaveBufferedLinesMaxValue = cSPI.cMELRADEXLog.BufferedLinesMax
		Try
			cSPI.cMELRADEXLog.BufferedLinesMax = ServiceBus.DefaultBufferedLinesMax
			EnterLogLevel = cSPI.MELRADEXEnter(ModuleName & ".CloseFile")
			' Limits how many closes run at once across all instances. Every path, including
			' the early Exit Try branches, releases it in the outer Finally.
			s_LimitCloses.WaitOne()
			m_LastError = WinAPIs.APIErrors.ERROR_SUCCESS

			If m_IsEFSFileFormat Then
				If m_FileStream Is Nothing Then
					Status = True
					Exit Try
				End If
			Else 'Not EFS
				' For non-EFS files the delta object is disposed before the handle check. It
				' is released even when there is no open handle to close.
				If m_MELRADEXDelta IsNot Nothing Then
					m_MELRADEXDelta.Dispose()
					m_MELRADEXDelta = Nothing
				End If

				If (m_FileHandle Is Nothing) OrElse
			 m_FileHandle.IsInvalid OrElse
			 m_FileHandle.IsClosed Then
					Status = True
					Exit Try
				End If
			End If

			' FTP closes are handed to the FTP class. Any local handle is still disposed in
			' Finally.
			If m_IsFtp Then
				m_FtpClass.CloseFile(False, CopyStats, JobState, DeleteFile)
				Status = True
				Exit Try
			End If

			If m_SecurityStream IsNot Nothing Then
				If cSPI.cMELRADEXLog.LogIsActive Then
					If ((cSPI.cMELRADEXLog.DetailLevel And LogDetailLevels.TraceDetail) <> 0) OrElse
			 ((ActnPath IsNot Nothing) AndAlso
			  ((ActnPath.Flags And ClassifyFlags.TraceSecurity) <> 0)) Then
						' The descriptor starts after m_SecurityStreamHeaderLength header
						' bytes. For example, a 120-byte stream with a 20-byte header gives a
						' 100-byte descriptor.
						Dim tmpSecurityStreamLength As Integer = m_SecurityStream.Length - m_SecurityStreamHeaderLength
						Dim tmpSecurityStream(tmpSecurityStreamLength - 1) As Byte
						Array.Copy(m_SecurityStream, m_SecurityStreamHeaderLength, tmpSecurityStream, 0, tmpSecurityStreamLength)
						Dim targetDescriptor As New CommonSecurityDescriptor(False, False, tmpSecurityStream, 0)
						ReDim tmpSecurityStream(-1)
						cSPI.cMELRADEXLog.InsertMsg($"Security stream copied inside file: {Environment.NewLine}{MELRADEXSecurityDescriptor.TraceSecurityDescriptor(targetDescriptor)}")
					End If
				End If

				' The saved security stream is written only when all three flags are set. It
				' goes through WriteBlockInternal while the handle is still open, so it must
				' come before the flush and close below.
				If m_CopySecurity AndAlso
		 m_BackupSecurity AndAlso
		 m_UseBackupWrite Then
					If cSPI.cMELRADEXLog.LogIsActive Then _
						cSPI.cMELRADEXLog.InsertMsg($"Writing original security stream of {m_SecurityStream.Length:n0} bytes")
					If Not WriteBlockInternal(m_SecurityStream, 0, m_SecurityStream.Length, False, True) Then
						If cSPI.cMELRADEXLog.LogIsActive Then _
							cSPI.cMELRADEXLog.InsertMsg("Error writing security.")
					End If
				Else
					'--- We don't need to write the security stream, it was set by the current process when opened the file.
				End If
				' Cleared so that a repeated close never writes the security data again.
				m_SecurityStream = Nothing
			End If

			'--- Since we just created, this handle should never be invalid.
			'--- Close the file.
			Try
				' This one shared lock serializes flush and close across every FileIOItem. It
				' is released in the inner Finally even when the close throws.
				s_LockCloseFunction.Wait()
				If m_FileStream IsNot Nothing Then
					' Memory-backed S3 streams are not flushed or closed here. S3WriteComplete
					' takes them over further down.
					If m_AmazonS3Services Is Nothing OrElse Not m_AmazonS3Services.WriteToMemoryStream Then
						'--- Release the stream. We will create it as needed.
						cSPI.cMELRADEXLog.InsertMsg("Starting FileStream Flush")
						If TypeOf m_FileStream Is System.IO.FileStream Then
							' Flush(True) also flushes to disk, not only out of the stream
							' buffer.
							DirectCast(m_FileStream, System.IO.FileStream).Flush(True)
						Else
							m_FileStream.Flush()
						End If
						cSPI.cMELRADEXLog.InsertMsg("Starting FileStream Close")
						m_FileStream.Close()
						m_FileStream = Nothing
					End If
				End If
				If m_FileHandle IsNot Nothing Then
					'--- Close down the handle if necessary

					If Not m_FileHandle.IsClosed Then
						cSPI.cMELRADEXLog.InsertMsg("Closing Handle")
						m_FileHandle.Close()
					End If
					cSPI.cMELRADEXLog.InsertMsg("Disposing Handle")
					m_FileHandle.Dispose()
					m_FileHandle = Nothing
				End If
			Catch ex As RequestFailedException
				If Not disposedValue Then
					SPI_AssertErrAttach(ex)
					Dim NewExcept As MELRADEXException = cSPI.MELRADEXErr_LastException
					If AddAzureStorageExceptionData(ex, NewExcept) Then
						Throw NewExcept
					Else
						Throw
					End If
				End If
			Catch ex As Exception
				SPI_AssertErrAttach(ex)
				Throw
			Finally
				s_LockCloseFunction.Release()
			End Try

			' Deleting must wait until the stream and handle are closed. m_PreserveOutputFile
			' overrides the request.
			If DeleteFile AndAlso
		 (Not m_PreserveOutputFile) Then
				Me.DeleteFile(m_FilePathInfo, CopyStats, False)
			End If
			m_UseVSS = False
			' Puts back the path that was in use before switching to the VSS shadow copy.
			m_FilePathInfo = m_FilePathInfo_PreVSS
			Status = True
			If cSPI.cMELRADEXLog.LogIsActive Then
				If m_TotalWrites = 0 Then
					cSPI.cMELRADEXLog.InsertMsg($"TotalReads={m_TotalReads:n0}, IO Duration={TimeSpan.FromMilliseconds(m_TotalIOMilliSeconds)}, Repositions={m_TotalRepositions:n0}, Bytes Read={m_TotalReadBytes:n0}")
				Else
					cSPI.cMELRADEXLog.InsertMsg($"TotalWrites={m_TotalWrites:n0}, IO Duration={TimeSpan.FromMilliseconds(m_TotalIOMilliSeconds)}, Repositions={m_TotalRepositions:n0}, Bytes Written={m_AllStreamsBytesWritten:n0}")
				End If
			End If
			If m_AmazonS3Services IsNot Nothing AndAlso
			  (m_AmazonS3Services.IsMultiPartUpload OrElse
			   m_AmazonS3Services.WriteToMemoryStream) Then
				m_AmazonS3Services.S3WriteComplete()
				m_FileStream = Nothing 'S3WriteComplete disposes of this
			Else
				If m_FileStream IsNot Nothing Then
					Try
						m_FileStream.Dispose()
					Catch ex As Exception
						Throw
					Finally
						m_FileStream = Nothing
					End Try
				End If
			End If
		Catch ex As RequestFailedException
			If Not disposedValue Then
				SPI_AssertErrAttach(ex)
				Dim NewExcept As MELRADEXException = cSPI.MELRADEXErr_LastException
				If AddAzureStorageExceptionData(ex, NewExcept) Then
					Throw NewExcept
				Else
					Throw
				End If
			End If
		Catch ex As Exception
			If Not disposedValue Then
				SPI_AssertErrAttach(ex)
				Throw
			End If
		Finally
			' Runs on every path, including exceptions and early exits, so the handle is never
			' left open after CloseFile.
			If m_FileHandle IsNot Nothing Then
				m_FileHandle.Dispose()
				m_FileHandle = Nothing
			End If
			m_SecurityStream = Nothing
			cSPI.MELRADEXExit(EnterLogLevel)
			s_LimitCloses.Release()
			cSPI.cMELRADEXLog.BufferedLinesMax = SaveBufferedLinesMaxValue
			If m_AmazonS3Services IsNot Nothing AndAlso (m_AmazonS3Services.IsMultiPartUpload OrElse m_AmazonS3Services.WriteToMemoryStream) Then
				m_AmazonS3Services.S3AbortUpload()
				m_FileStream = Nothing ' S3AbortUpload disposes of this
			Else
				If m_FileStream IsNot Nothing Then m_FileStream.Dispose()
				m_FileStream = Nothing
			End If
		End Try
		Return Status
	End Function

	Public Function SetNTFSCompression(FileAttributes As FileAttributes) As Boolean
		Dim NTFSCompression As Boolean
		Dim EnterLogLevel As Integer
		Dim BytesReturned As Integer
		Dim NTFSCompress As Integer
		Dim pNTFSCompress As IntPtr = IntPtr.Zero
		Dim Status As Boolean = False
		Try
			EnterLogLevel = cSPI.MELRADEXEnter(ModuleName & ".SetNTFSCompression")
			' Only the Compressed bit matters. For FSCTL_SET_COMPRESSION, 1 requests the
			' default compression and 0 removes it.
			NTFSCompression = CBool(FileAttributes And FileAttributes.Compressed)
			If NTFSCompression Then
				NTFSCompress = 1
			Else
				NTFSCompress = 0
			End If
			'--- Marshal NTFSCompress
			pNTFSCompress = g_cBaseW.SPI_MemoryAllocate(Marshal.SizeOf(NTFSCompress))
			Marshal.WriteInt32(pNTFSCompress, NTFSCompress)
			' m_FileHandle must be open. A failure is returned as False with m_LastError set,
			' not thrown.
			If WinAPIs.DeviceIoControl(
				m_FileHandle,
				FileIOConst.FSCTL_SET_COMPRESSION,
				pNTFSCompress,
				Marshal.SizeOf(NTFSCompress),
				IntPtr.Zero,
				0,
				BytesReturned,
				IntPtr.Zero
			) = False Then
				'--- Log the error.
				m_LastError = Marshal.GetLastWin32Error
				If cSPI.cMELRADEXLog.LogIsActive Then _
					cSPI.cMELRADEXLog.InsertMsg($"MELRADEXFileIO::SetNTFSCompression DeviceIoControl FSCTL_SET_COMPRESSION error={m_LastError} {SPIBaseW.DecodeAPIError(m_LastError)}")
			Else 'IOControl succeeded
				Status = True
			End If
		Catch ex As Exception
			If Not disposedValue Then
				SPI_AssertErrAttach(ex)
				Throw
			End If
		Finally
			' The unmanaged buffer is freed on every path, including exceptions.
			If pNTFSCompress <> IntPtr.Zero Then g_cBaseW.SPI_MemoryFree(pNTFSCompress)
			cSPI.MELRADEXExit(EnterLogLevel)
		End Try
		Return Status
	End Function

	Public Function RenameFile(ExistingFileName As MELRADEXPathInfo,
					 NewFileName As MELRADEXPathInfo,
					 MoveFlags As WinAPIs.MoveFileOptions,
					 LogErrors As Boolean,
					 PreserveDates As Boolean,
					 CopyStats As CopyStats,
					 BackupFolderPath As MELRADEXPathInfo,
					 ByRef FileFRN As FRN,
					 ByRef MovedToBackupFolder As Boolean,
					 ByRef BkupCreateDate As Long,
					 ByRef SuccessDueToNotFound As Boolean) As Boolean

		Dim EnterLogLevel As Integer

		Dim Status As Boolean = False
		' Output values are reset first. A zero FileFRN means no file record number was
		' obtained.
		MovedToBackupFolder = False
		FileFRN = New FRN With {.FRN1 = 0, .FRN2 = 0}
		Try
			EnterLogLevel = cSPI.MELRADEXEnter(ModuleName & ".RenameFile")
			m_LastError = WinAPIs.APIErrors.ERROR_SUCCESS

			Dim ReplaceCreation As System.Runtime.InteropServices.ComTypes.FILETIME = New System.Runtime.InteropServices.ComTypes.FILETIME
			Dim ReplaceLastWrite As System.Runtime.InteropServices.ComTypes.FILETIME = New System.Runtime.InteropServices.ComTypes.FILETIME
			Dim ReplaceLastAccess As System.Runtime.InteropServices.ComTypes.FILETIME = New System.Runtime.InteropServices.ComTypes.FILETIME

			'--- If preserving dates, open 
			If PreserveDates Then
				Dim SaveHandle = WinAPIs.CreateFile(ExistingFileName.InternalPath(False),
				  MELRADEXEnums.AccessFlags.FILE_WRITE_ATTRIBUTES, '--- We are accessing the attributes
				  MELRADEXEnums.ShareFlags.FILE_SHARE_READ, '--- Allow other opens
				  0,
				  MELRADEXEnums.CreationFlags.OPEN_EXISTING, '--- Open only if it currently exists.
				  WinAPIs.FILE_FLAG_BACKUP_SEMANTICS, '--- Allow directory access 
				  IntPtr.Zero '--- No template required
			 )

				If SaveHandle.IsInvalid Then
					'--- If the file no longer exists, then we need to skip
					PreserveDates = False
					Dim ReturnValue As Integer = Marshal.GetLastWin32Error
					If cSPI.cMELRADEXLog.LogIsActive Then _
					cSPI.cMELRADEXLog.InsertMsg($"CreateFile failed trying to re-open old file name to time-stamp. Error={ReturnValue} {SPIBaseW.DecodeAPIError(ReturnValue)}")
				ElseIf WinAPIs.GetFileTime(SaveHandle, ReplaceCreation, ReplaceLastWrite, ReplaceLastAccess) Then
					If cSPI.cMELRADEXLog.LogIsActive Then _
					cSPI.cMELRADEXLog.InsertMsg($"GetFileTime successful on old file name.")
					SaveHandle.Close()
					SaveHandle = Nothing
				Else
					'--- Couldn't get the time, don't update the time.
					PreserveDates = False
					Dim ReturnValue As Integer = Marshal.GetLastWin32Error
					SaveHandle.Close()
					If cSPI.cMELRADEXLog.LogIsActive Then _
					cSPI.cMELRADEXLog.InsertMsg($"GetFileTime failed. Error=0x{ReturnValue:x} {SPIBaseW.DecodeAPIError(ReturnValue)}")
				End If ' if get cr\l\a times successful
			End If 'preserving dates

			' MoveFlags is only checked for MOVEFILE_REPLACE_EXISTING. The MoveFile call below
			' takes no flags, so an existing target must first be moved to the backup folder
			' or deleted, or the rename fails.
			If (MoveFlags And WinAPIs.MoveFileOptions.MOVEFILE_REPLACE_EXISTING) <> 0 Then
				' The compare ignores case. When both names are the same file, deleting or
				' backing up the "target" would remove the source itself, so that step is
				' skipped.
				If String.Compare(ExistingFileName.InternalPath(False), NewFileName.InternalPath(False), True) <> 0 Then
					'--- Don't try to backup and restore the same file.
					If BackupFolderPath IsNot Nothing Then
						If MoveToBackupFolder(BackupFolderPath, BkupCreateDate) = False Then
							If cSPI.cMELRADEXLog.LogIsActive Then _
							cSPI.cMELRADEXLog.InsertMsg("Unable to save the original file to the backup folder. ")
						Else
							'--- Successfully created a backup copy of original file in \MELRADEX_ArchAttrib\
							MovedToBackupFolder = True
						End If
					End If
					If Not MovedToBackupFolder Then
						' A failed delete of the target ends the rename through Done with
						' Status False. On access denied, an exclusive GENERIC_WRITE open is
						' tried, and m_LastError then holds that open's error if it fails.
						If Not DeleteFile(NewFileName, CopyStats, SuccessDueToNotFound) Then
							If m_LastError = WinAPIs.APIErrors.ERROR_ACCESS_DENIED Then
								'--- We had an access denied on deleting the existing file. This file could be in use, so 
								'    first try to use openfile to reset all the permissions on this file.
								Dim hFileNewFileName As Microsoft.Win32.SafeHandles.SafeFileHandle = WinAPIs.CreateFile(
							  NewFileName.InternalPath(False),
							  MELRADEXEnums.AccessFlags.GENERIC_WRITE,
							  MELRADEXEnums.ShareFlags.NONE,
							  0,
							  MELRADEXEnums.CreationFlags.OPEN_EXISTING,
							  0,
							  IntPtr.Zero
						   )
								If hFileNewFileName.IsInvalid Then
									m_LastError = Marshal.GetLastWin32Error
								Else 'OpenFile succeeded
									hFileNewFileName.Close()
								End If
							End If '--- access denied
							GoTo Done
						End If
					End If
				End If
			End If

			' The rename is tried at most three times (TryCount 0, 1, 2), sleeping 1000 after
			' each failure. Status stays False if all three fail.
			Dim TryCount As Integer = 0
			Do
				If cSPI.cMELRADEXLog.LogIsActive Then _
				cSPI.cMELRADEXLog.InsertMsg($"Renaming file from '{ExistingFileName.InternalPath(False)}' to '{NewFileName.InternalPath(False)}'. ")
				'--- Move the tempfilename to the original name
				If WinAPIs.MoveFile(ExistingFileName.InternalPath(False), NewFileName.InternalPath(False)) = 0 Then
					'--- There was an error on rename of tempfilename to the the original name.
					m_LastError = Marshal.GetLastWin32Error
					If cSPI.cMELRADEXLog.LogIsActive Then _
					cSPI.cMELRADEXLog.InsertMsg($"Rename error={m_LastError} {SPIBaseW.DecodeAPIError(m_LastError)}")
					Thread.Sleep(1000)
				Else 'Rename succeeded.
					Status = True
					m_LastError = WinAPIs.APIErrors.ERROR_SUCCESS
					If PreserveDates Then
						'--- Open the NewFileName again to update the file times.
						Dim SaveHandle = WinAPIs.CreateFile(
					 NewFileName.InternalPath(False),
					 MELRADEXEnums.AccessFlags.FILE_WRITE_ATTRIBUTES,
					 MELRADEXEnums.ShareFlags.FILE_SHARE_READ Or MELRADEXEnums.ShareFlags.FILE_SHARE_WRITE,
					 0,
					 MELRADEXEnums.CreationFlags.OPEN_EXISTING,
					 WinAPIs.FILE_FLAG_BACKUP_SEMANTICS,
					 IntPtr.Zero
				  )

						If SaveHandle.IsInvalid Then
							'--- Problem with open of the new file. This is bad.
							Dim ReturnValue As Integer = Marshal.GetLastWin32Error
							If cSPI.cMELRADEXLog.LogIsActive Then _
							cSPI.cMELRADEXLog.InsertMsg($"CreateFile failed trying to re-open new file name to time-stamp. Error={ReturnValue} {SPIBaseW.DecodeAPIError(ReturnValue)}")
						Else
							'--- CreateFile succeeded. Now set the new file times.
							If WinAPIs.SetFileTime(SaveHandle, ReplaceCreation, ReplaceLastWrite, ReplaceLastAccess) Then
								If cSPI.cMELRADEXLog.LogIsActive Then _
								cSPI.cMELRADEXLog.InsertMsg($"SetFileTime successful on new file name.")
							Else 'SetFileTime failed
								Dim ReturnValue As Integer = Marshal.GetLastWin32Error
								If cSPI.cMELRADEXLog.LogIsActive Then _
								cSPI.cMELRADEXLog.InsertMsg($"SetFileTime failed. Error=0x{ReturnValue:x} {SPIBaseW.DecodeAPIError(ReturnValue)}")
							End If 'setting file times

							' FRN1 combines nFileIndexHigh and nFileIndexLow into one value.
							' FRN2 is always zero here.
							If cSPI.IsMFT Then
								'--- IMPORTANT NOTE: after each close of a file handle, the FRN may be updated
								'    In particular, CloseHandle() will flush attribute changes to the disk, which
								'    will cause a file record to move.
								'    Therefore, after all handle operations, we must open the file one last time and 
								'    get the FRN here
								Dim FileInfo = New WinAPIs.BY_HANDLE_FILE_INFORMATION
								If WinAPIs.GetFileInformationByHandle(SaveHandle, FileInfo) Then
									FileFRN.FRN1 = MELRADEXBase.MELRADEX_IntegersToLong(
								  FileInfo.nFileIndexHigh,
								  FileInfo.nFileIndexLow
							   )
									FileFRN.FRN2 = 0
								End If
							End If
						End If

						SaveHandle.Close()
						SaveHandle = Nothing
						Exit Do
					Else
						'--- IMPORTANT NOTE: after each close of a file handle, the FRN may be updated
						'    In particular, CloseHandle() will flush attribute changes to the disk, which
						'    will cause a file record to move.
						'    Therefore, after all handle operations, we must open the file one last time and 
						'    get the FRN here
						If cSPI.IsMFT Then
							Dim hNewFileName As Microsoft.Win32.SafeHandles.SafeFileHandle = WinAPIs.CreateFile(
						 NewFileName.InternalPath(False),
						 MELRADEXEnums.AccessFlags.FILE_WRITE_ATTRIBUTES,
						 MELRADEXEnums.ShareFlags.FILE_SHARE_READ Or MELRADEXEnums.ShareFlags.FILE_SHARE_WRITE,
						 0,
						 MELRADEXEnums.CreationFlags.OPEN_EXISTING,
						 WinAPIs.FILE_FLAG_BACKUP_SEMANTICS,
						 IntPtr.Zero
					  )

							If Not hNewFileName.IsInvalid Then
								Dim FileInfo = New WinAPIs.BY_HANDLE_FILE_INFORMATION
								If WinAPIs.GetFileInformationByHandle(hNewFileName, FileInfo) Then
									FileFRN.FRN1 = MELRADEXBase.MELRADEX_IntegersToLong(
								  FileInfo.nFileIndexHigh,
								  FileInfo.nFileIndexLow
							   )
									FileFRN.FRN2 = 0
								End If
							End If
							hNewFileName.Close()
							hNewFileName = Nothing
						End If
						Exit Do
					End If
				End If 'File successfully renamed.
				TryCount += 1
			Loop While (TryCount <= 2)
' Reached after a failed target delete, with Status still False.
Done:
		Catch ex As RequestFailedException
			' After Dispose, exceptions are swallowed and Status is returned as it stands.
			If Not disposedValue Then
				SPI_AssertErrAttach(ex)
				Dim NewExcept As MELRADEXException = cSPI.MELRADEXErr_LastException
				If AddAzureStorageExceptionData(ex, NewExcept) Then
					Throw NewExcept
				Else
					Throw
				End If
			End If
		Catch ex As Exception
			If Not disposedValue Then
				SPI_AssertErrAttach(ex)
				Throw
			End If
		Finally
			cSPI.MELRADEXExit(EnterLogLevel)
		End Try
		Return Status
	End Function

#End Region 'FileIOItem functions

End Class

#End Region 'FileIOItem
