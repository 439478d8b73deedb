Imports ValriRiaLib.MELRADEXConfig
Imports AltaNix.MELRADEXServices
Imports ZendaTec.MELRADEXFileUtility
Imports ZendaTec.CompressedFileAttributeSize64
Imports LandaRia.MELRADEXBase
Imports SPIStdBaseWLib.SPIBaseW
Imports ZendaTec
Imports MELRADEXAzureToolsLib
Imports MELRADEXFileManagerLib
Imports MELRADEXJobEnums
Imports SPILicenseLib.SPICrypto.Hash
Imports JalviLia.SPIThrottle.MELRADEXThrottleRequest
Imports RalveTec
Imports System.Net.Security
Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports Ionic.Zip
Imports ElvaVo.WinAPIs
Imports ElvaVo
Imports ZendaTec.FileIOJob
Imports System.Runtime.InteropServices.ComTypes
Imports System.IO
Imports LandaRia

Partial Friend Class FileIOItem : Implements IDisposable

#Region "Vars"

	' for restore, we snapshot the source volume and this is non-blank if so
	Private m_VSSSnapshotPath As String

#End Region

	' ====================================================================================================
	' Returns:		: Status of the operation as True/False; the error status is set in RequestInfo.ErrorCode
	' ====================================================================================================
	Public Function ExecuteFileUtility(ByVal RequestInfo As MELRADEXFileUtility, ByVal CopyStats As CopyStats, ByVal HashProvider As Provider, ByVal FileCopyStatus As FileActionStatus,
								Optional ByVal Request As FileTaskRequest = Nothing, Optional ByVal ActnPath As ActionPath = Nothing) As Boolean
		Dim saveBufferedLinesMax As Integer
		Dim enterstatus As Integer
		Dim flag As Boolean = False

		Try
			If Not String.IsNullOrEmpty(TraceLogId) Then
				cSPI.LogTaskId = TraceLogId
			End If

			' Save the caller's log buffer limit before switching to the service default. The
			' Finally block puts it back even when an exception escapes.
			saveBufferedLinesMax = cSPI.cMELRADEXLog.BufferedLinesMax
			cSPI.cMELRADEXLog.BufferedLinesMax = ServiceBus.DefaultBufferedLinesMax
			enterstatus = cSPI.MELRADEXEnter(ModuleName & ".FileUtility")
			' Clear the error state so that a code left by an earlier call on this item is not
			' reported for this request.
			m_LastError = CType(0, APIErrors)

			RequestInfo.ErrorCode = 0

			If Not String.IsNullOrEmpty(m_VSSSnapshotPath) Then
				g_cVssFunctions.SnapshotInUse(m_VSSSnapshotPath)
			End If


			Select Case RequestInfo.Request

				Case MELRADEXFileUtility_SetFilePos
					flag = SetFilePosition(RequestInfo.FileOffset, RequestInfo.MoveMethod)
				Case MELRADEXFileUtility_CloseFile
					' First check to see if this is a FileCopy request
					If (m_FileRequest2 IsNot Nothing) AndAlso ((RequestInfo.Flags And MELRADEXFileUtility_CloseFileBackup) = MELRADEXFileUtility_CloseFileBackup) Then
						If Not m_IsFtp Then
							Dim ArchFolder As MELRADEXPathInfo = Nothing
							If (Request IsNot Nothing) AndAlso (ActnPath IsNot Nothing) Then
								' When doing backup to a superset, and the target file doesn't exist anymore, the archive target needs to be the
								' path passed in the openparams in the call to CloseSuccess. Since no archive file is passed for this call the
								' archive file that comes back is bad. The call to CloseSuccess will succeed in moving the temp file to the target,
								' just won't be archived. This then triggers the rollback which moves the temp file BACK, thus not an overwrite condition.
								' Pass the open params archive target for not only the archive target but also for the backup target to ensure the file
								' that results causes the subsequent backup operations succeed.
								If Len(ActnPath.BackupFolder) > 0 Then
									' The trailing backslash is stripped from BackupFolder so that
									' Request.Subfolder is appended directly.
									ArchFolder = New MELRADEXPathInfo(cSPI.MELRADEX_NoBackslashAtEnd(ActnPath.BackupFolder, "") & Request.Subfolder, False, False, 0, False, 0, "")
								End If
							End If

							flag = CloseSuccess(RequestInfo, CopyStats, ArchFolder, ActnPath, Request)

							' 2005.05.02 Ref 19160
							If (ActnPath IsNot Nothing) AndAlso (ActnPath.SuperOpenParams IsNot Nothing) _
									AndAlso (ActnPath.SuperOpenParams.NewCreateDate <= DBDateZero) Then
								'Return the create date
								ActnPath.SuperOpenParams.NewCreateDate = m_FileRequest2.NewCreateDate
							End If
						Else
							'Is FTP File
							m_FtpClass.CloseFile(True, CopyStats, JobState, False, m_FileRequest2.NewLastWriteTime)

							' The FTP archive files are closed only when this item is not itself
							' the archive source.
							If (RequestInfo IsNot Nothing) AndAlso ((RequestInfo.Flags And MELRADEXFileUtility_CloseFileArchiveTargetToFTPSrc) = MELRADEXFileUtility_CloseFileArchiveTargetToFTPSrc) _
								AndAlso m_IsArchiveSource = False Then
								'This is ftp archive, close both the backup items as well as the ftp Archive files
								FTPArchiveClose(RequestInfo, CopyStats, Request, ActnPath, False)
							End If

							flag = True
						End If
					Else
						If Not m_IsFtp Then
							CloseFile(CopyStats, ((RequestInfo.Flags And MELRADEXFileUtility_CloseFileArchive) = MELRADEXFileUtility_CloseFileArchive), Nothing)
							' If returned from CloseFile, then open successfully.
							flag = True
						Else
							' A non-backup FTP close passes 0 as the last write time.
							m_FtpClass.CloseFile(False, CopyStats, JobState, ((RequestInfo.Flags And MELRADEXFileUtility_CloseFileArchive) = MELRADEXFileUtility_CloseFileArchive), 0L)
							flag = True
						End If
					End If
				Case MELRADEXFileUtility_SetTime
					flag = SetFileTime(RequestInfo, CopyStats)
				Case MELRADEXFileUtility_GetStats
					flag = GetStatistics(RequestInfo)
				Case MELRADEXFileUtility_ReReadForCRC
					' Hashing is forced on for the re-read, and the caller's CalculateCRC setting
					' is restored afterwards.
					Dim flg As Boolean = CalculateCRC
					CalculateCRC = True
					Try
						flag = ReReadForCRC(RequestInfo, HashProvider, FileCopyStatus)
					Finally
						CalculateCRC = flg
					End Try
					' A failed re-read must never return with error code 0, so a failure that set
					' no code gets 1223.
					If Not flag AndAlso RequestInfo.ErrorCode = 0 Then RequestInfo.ErrorCode = 1223
				Case Else
					' An unknown request leaves flag False and reports ERROR_INVALID_FUNCTION.
					m_LastError = APIErrors.ERROR_INVALID_FUNCTION
			End Select

		Catch ex As Azure.RequestFailedException
			' Once the item is disposed, the exception is not logged and no error code is set
			' here.
			If Not disposedValue Then
				SPI_AssertErrAttach(ex, "", "")
				LastMELRADEXException = New MELRADEXException(cSPI, ex, 0, "", EventSeverity.Fatal, MELRADEXBase.EventCategory.File, "")
				AddAzureStorageExceptionData(ex, LastMELRADEXException)
				m_LastError = CType(996, APIErrors)
			End If
		Catch ex As Exception
			If Not disposedValue Then
				SPI_AssertErrAttach(ex, "", "")
				LastMELRADEXException = New MELRADEXException(cSPI, ex, 0, "", EventSeverity.Fatal, MELRADEXBase.EventCategory.File, "")
			End If
			' Unlike the Azure handler above, this sets the error code even after disposal.
			m_LastError = CType(996, APIErrors)
		Finally
			' An error code set by a case (such as the re-read below) wins over m_LastError.
			' m_LastError only fills a code that is still zero.
			If RequestInfo.ErrorCode = 0 Then RequestInfo.ErrorCode = m_LastError
			If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Exiting with ErrorCode={0} {1}, FileUtility={2}", RequestInfo.ErrorCode, MELRADEXBase.DecodeAPIError(RequestInfo.ErrorCode), flag), True, True)
			cSPI.MELRADEXExit(enterstatus)
			cSPI.cMELRADEXLog.BufferedLinesMax = saveBufferedLinesMax
		End Try

		Return flag
	End Function

	' ====================================================================================================
	' Description   : Sets the File Time of the file
	' Return Value  : Success or failure
	' Called from   : This Class
	' ====================================================================================================
	Private Function SetFileTime(ByVal RequestInfo As MELRADEXFileUtility, ByVal CopyStats As CopyStats) As Boolean
		' Times whose flag is not set remain zero-filled FILETIMEs and are passed to SetFileTime
		' as they are.
		Dim CreateTime As New ComTypes.FILETIME, LastAccTime As New ComTypes.FILETIME, LastWrtTime As New ComTypes.FILETIME
		Dim FileHandle As SafeFileHandle = Nothing, Ret As Boolean = False
		Dim enterStatus As Integer

		Try
			enterStatus = cSPI.MELRADEXEnter(ModuleName & ".SetFileTime")

			If (RequestInfo.Flags And MELRADEXFileUtility_Set_Create) = MELRADEXFileUtility_Set_Create Then
				CreateTime = New ComTypes.FILETIME
				' The 64-bit time is split into the FILETIME halves. For example,
				' 0x0000000100000002 gives high 1 and low 2.
				MELRADEX_LongToIntegers(CreateTime.dwHighDateTime, CreateTime.dwLowDateTime, RequestInfo.CreationTime)
			End If

			If (RequestInfo.Flags And MELRADEXFileUtility_Set_LastAcc) = MELRADEXFileUtility_Set_LastAcc Then
				LastAccTime = New ComTypes.FILETIME
				MELRADEX_LongToIntegers(LastAccTime.dwHighDateTime, LastAccTime.dwLowDateTime, RequestInfo.LastAccessTime)
			End If

			If (RequestInfo.Flags And MELRADEXFileUtility_Set_LastWrt) = MELRADEXFileUtility_Set_LastWrt Then
				LastWrtTime = New ComTypes.FILETIME
				MELRADEX_LongToIntegers(LastWrtTime.dwHighDateTime, LastWrtTime.dwLowDateTime, RequestInfo.LastWriteTIme)
			End If

			' For the EFS format the current handle is closed first, and the file is reopened for
			' write with backup semantics to set its times.
			If m_IsEFSFileFormat Then
				CloseFile(CopyStats)
				FileHandle = CreateFile(m_FilePathInfo.InternalPath, MELRADEXEnums.AccessFlags.GenericWrite, MELRADEXEnums.ShareFlags.FileShareRead Or MELRADEXEnums.ShareFlags.FileShareWrite, IntPtr.Zero, MELRADEXEnums.CreationFlags.OpenExisting, MELRADEXEnums.FileFlags.FlagBackupSemantics, IntPtr.Zero)
			Else
				FileHandle = m_FileHandle
			End If

			If Not WinAPIs.SetFileTime(FileHandle, CreateTime, LastAccTime, LastWrtTime) Then
				' Read the Win32 error immediately, before any logging call can overwrite it.
				m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
				If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("SetFileTime error={0} {1}", m_LastError, SPIStdBaseWLib.SPIBaseW.DecodeAPIError(m_LastError)))
				' Exit Try leaves Ret False. The Finally block still releases the handle and exits
				' the trace scope.
				Exit Try
			End If

			Ret = True

		Catch ex As Azure.RequestFailedException
			If Not disposedValue Then
				SPI_AssertErrAttach(ex)
				Dim melradexEx As MELRADEXException = cSPI.MELRADEXErr_LastException
				If AddAzureStorageExceptionData(ex, melradexEx) Then
					' The exception is rethrown so that ExecuteFileUtility records it. After
					' disposal it is swallowed and False is returned.
					Throw melradexEx
				Else
					Throw
				End If
			End If
		Catch ex As Exception
			If Not disposedValue Then
				SPI_AssertErrAttach(ex)
				Throw													'Error while setting file time, return error as is
			End If
		Finally
			' Only the handle opened above for EFS is disposed here. m_FileHandle stays open for
			' the item's own close.
			If FileHandle IsNot Nothing AndAlso m_IsEFSFileFormat Then FileHandle.Dispose()
			FileHandle = Nothing
			cSPI.MELRADEXExit(enterStatus)
		End Try
		Return Ret
	End Function

End Class
