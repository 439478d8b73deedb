' Applies the security descriptor in a MELRADEXSecurityDescriptor to a target in one of three
' ways, chosen by the arguments and the descriptor's flags. For cloud targets, the descriptor is
' serialized as a MELRADEX_SimStream header followed by its binary form, and the two pieces are
' written to the current output. When a SimStream flag is set, it is written with CreateFile and
' WriteFile, either into a named stream or appended to the file itself. Otherwise the owner, DACL
' and SACL are applied with SetNamedSecurityInfo. The method shares m_LastError, m_FileStream,
' m_AmazonS3Services, CurThreadPoolItem and disposedValue with the rest of the class, and it
' reports the final error through MelradexSD.ErrorCode. Every exit passes through Finally, which
' restores the log buffering limit and releases the handle and all unmanaged buffers.
Partial Friend Class FileIOItem
    Implements IDisposable

#Region "Helper for Security logic"

	''' <summary>
	''' Returns True when the descriptor was written or nothing needed to be set, and False when an
	''' open, seek, write or SetNamedSecurityInfo fails. After disposal, exceptions are absorbed and
	''' False is returned. MelradexSD.SecInfo and MelradexSD.Flags may be changed here, so callers
	''' see the adjusted values. FilePath, when given, replaces MelradexSD.FilePath as the target.
	''' </summary>
	Public Function SetSecurityDescriptor(ByVal MelradexSD As ZendaTec.MELRADEXSecurityDescriptor,
										  Optional ByVal IsFolder As Boolean = False,
										  Optional ByVal IsCloudPath As Boolean = False,
										  Optional ByVal FilePath As VelvaTec.MELRADEXPathInfo = Nothing) As Boolean

		' Only the cloud branch sets this; it is also what the final Return hands back when an
		' exception is absorbed after disposal.
		Dim rStatus As Boolean = False
		Dim hFile As Microsoft.Win32.SafeHandles.SafeFileHandle = Nothing
		' Unmanaged buffer for the marshalled SimStream header, freed in Finally, which lets every
		' branch that allocates it return early.
		Dim lpSD As IntPtr = IntPtr.Zero
		Dim cSSD As System.Security.AccessControl.CommonSecurityDescriptor = Nothing

		' Receives the target's current descriptor from GetFileSecurity for the owner comparison;
		' ptrOwner, ptrDACL and ptrSACL hold the unmanaged copies passed to SetNamedSecurityInfo,
		' and all four are freed in Finally.
		Dim ptrSID As IntPtr = IntPtr.Zero
		Dim ptrOwner As IntPtr = IntPtr.Zero
		Dim ptrDACL As IntPtr = IntPtr.Zero
		Dim ptrSACL As IntPtr = IntPtr.Zero
		Dim buffsize As Integer
		' Saved so Finally can restore the log's buffering limit after it is replaced for the
		' duration of the call.
		Dim SaveBufferLinesMax As Integer = SPICommonSource.cSPI.cMELRADEXLog.BufferedLinesMax
		Dim EnterExitLvl As Integer

		Dim SO As New ElvaVo.WinAPIs.MELRADEX_SimStream
		Dim SOLength As Integer

		Try
			SPICommonSource.cSPI.cMELRADEXLog.BufferedLinesMax = RalveTec.ServiceBus.DefaultBufferedLinesMax
			EnterExitLvl = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & ".SetSecurityDescriptor", LandaRia.MELRADEXBase.EnterExitTraceLevels.ENTER_EXIT_TraceEvent)
			' Clearing both error values first keeps a stale error from an earlier call out of
			' MelradexSD.ErrorCode.
			ElvaVo.WinAPIs.SetLastError(0)
			m_LastError = 0&
			' An explicit FilePath wins; otherwise the descriptor's own path names the target, the
			' stream and the log messages.
			Dim filePathToSet As VelvaTec.MELRADEXPathInfo
			If FilePath Is Nothing Then
				filePathToSet = MelradexSD.FilePath
			Else
				filePathToSet = FilePath
			End If
			' Cloud targets have no file to hold streams or ACLs, so the descriptor travels inline
			' in the output data.
			If IsCloudPath Then
				' A missing descriptor is not an error: nothing is written and True is returned.
				If MelradexSD.SecurityDescriptor Is Nothing Then
					Return True
				End If
				' Serialize a version of the MELRADEX_SecurityDescriptor (SO)
				SOLength = Runtime.InteropServices.Marshal.SizeOf(SO)
				' The header announces exactly the bytes that follow it: the payload length is the
				' descriptor's binary length and there is no name. Example: a 120-byte descriptor
				' is written as SOLength header bytes followed by 120 data bytes.
				SO.DataLength = MelradexSD.SecurityDescriptor.BinaryLength
				SO.NameLength = 0
				SO.Flags = 0
				SO.Type = ElvaVo.MELRADEXEnums.MELRADEX_SimStreamTypes.STREAM_SECURITY_DATA

				' The structure goes through unmanaged memory so that its marshalled layout, not
				' the managed one, is what gets copied into bData and written.
				lpSD = g_cBaseW.SPI_MemoryAllocate(Runtime.InteropServices.Marshal.SizeOf(SO))
				Runtime.InteropServices.Marshal.StructureToPtr(SO, lpSD, False)

				Dim bData(SOLength - 1) As Byte
				Runtime.InteropServices.Marshal.Copy(lpSD, bData, 0, SOLength)

				Dim sdData(MelradexSD.SecurityDescriptor.BinaryLength - 1) As Byte
				MelradexSD.SecurityDescriptor.GetBinaryForm(sdData, 0)
				Try
					' A multipart S3 upload receives header and descriptor as two S3WritePart
					' calls; otherwise both pieces go to m_FileStream in the same order.
					If m_AmazonS3Services IsNot Nothing AndAlso m_AmazonS3Services.IsMultiPartUpload Then
						m_AmazonS3Services.S3WritePart(SOLength, bData, 0)
						m_AmazonS3Services.S3WritePart(sdData.Length, sdData, 0)
					Else
						m_FileStream.Write(bData, 0, SOLength)
						m_FileStream.Write(sdData, 0, sdData.Length)
					End If
					rStatus = True
				Catch ex As Exception
					If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("WriteFile error writing archive dates stream. Error={0}",
						 ex.Message), True, True)
				End Try
				ReDim bData(-1)
				ReDim sdData(-1)

				Return rStatus
			Else
				' Names ending in ".~~A" are handled specially: unless the archive type is ZIP or
				' ZIPX, the flags switch from writing a named stream to appending to the file
				' itself.
				If filePathToSet.FileNameAndExt.EndsWith(".~~A") Then
					Select Case ArchiveExtractType(filePathToSet.FileName)
						Case ElvaVo.MELRADEXEnums.ArchInternalTypes.ARCH_ZIP,
						ElvaVo.MELRADEXEnums.ArchInternalTypes.ARCH_ZIPX
							' No SimStreams would normally have been written for this archive type if being processed for the first time.
							GoTo NoSimStream
					End Select
					' Also, revert to set only the ACL if exists for folders that think they have an SPISECUR stream and prevent ACL from being retained.
					MelradexSD.Flags = (MelradexSD.Flags Or ZendaTec.MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.AFI_SD_ClearSimStream) And Not ZendaTec.MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.AFI_SD_SimStream
				End If
' Both paths meet here; the descriptor is traced in full when implementation-detail logging is on
' or the ClearACL flag is clear.
NoSimStream:
				If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
					SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("Writing security values for Target path={0}" & Environment.NewLine & "Internal path={1}" & Environment.NewLine & "Flags={2}",
					filePathToSet.FullPath, filePathToSet.InternalPath(False), MelradexSD.Flags.ToString), True, True)
					If (SPICommonSource.cSPI.cMELRADEXLog.DetailLevel And LandaRia.MELRADEXLogs.MSG_Details.IMPL) <> 0 OrElse
						(MelradexSD.Flags And ZendaTec.MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.AFI_SD_ClearACL) = 0 Then
						SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(ZendaTec.MELRADEXSecurityDescriptor.TraceSecurityDescriptor(MelradexSD.SecurityDescriptor), True, True)
					End If
				End If

				' This check comes after the logging so the target and flags are still recorded
				' when there is nothing to apply.
				If MelradexSD.SecurityDescriptor Is Nothing Then
					Return True
				End If

				' Either SimStream flag routes the descriptor into file data instead of the file's
				' real security, and every path through this block returns.
				If (MelradexSD.Flags And (ZendaTec.MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.AFI_SD_SimStream Or ZendaTec.MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.AFI_SD_ClearSimStream)) <> 0 Then

					Dim bytesWritten As Integer = 0

					Dim sSimFile As String = filePathToSet.InternalPath(False)
					Dim n As Integer

					' Up to three opens are attempted, sleeping 1000 ms after the first failure
					' and 2000 ms after the second; a third failure returns False with m_LastError
					' set.
					For n = 1 To 3
						' With SimStream set, the target is the named stream ":~MELRADEXSecur",
						' which CREATE_ALWAYS recreates empty; otherwise sSimFile is the file's
						' own path and the file must already exist. FILE_FLAG_BACKUP_SEMANTICS
						' lets the open work on folders too.
						If (MelradexSD.Flags And ZendaTec.MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.AFI_SD_SimStream) = ZendaTec.MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.AFI_SD_SimStream Then
							' will create/overwrite the current stream.
							sSimFile = filePathToSet.InternalPath(False) & ":~MELRADEXSecur"
							If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Writing security data to: " & sSimFile, True, True)
							' This open call that allows us to replace the Stream with new contents.
							hFile = ElvaVo.WinAPIs.CreateFile(sSimFile, ElvaVo.MELRADEXEnums.AccessFlags.GENERIC_WRITE, ElvaVo.MELRADEXEnums.ShareFlags.SHARE_NONE,
																   IntPtr.Zero, ElvaVo.MELRADEXEnums.CreationFlags.CREATE_ALWAYS, ElvaVo.MELRADEXEnums.FileFlags.FILE_FLAG_SEQUENTIAL_SCAN Or ElvaVo.MELRADEXEnums.FileFlags.FILE_FLAG_BACKUP_SEMANTICS, IntPtr.Zero)
						Else
							' Open existing file and append the stream to it.
							If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Writing security data to: " & sSimFile, True, True)
							hFile = ElvaVo.WinAPIs.CreateFile(sSimFile, ElvaVo.MELRADEXEnums.AccessFlags.GENERIC_WRITE, ElvaVo.MELRADEXEnums.ShareFlags.SHARE_NONE,
																   IntPtr.Zero, ElvaVo.MELRADEXEnums.CreationFlags.OPEN_EXISTING, ElvaVo.MELRADEXEnums.FileFlags.FILE_FLAG_SEQUENTIAL_SCAN Or ElvaVo.MELRADEXEnums.FileFlags.FILE_FLAG_BACKUP_SEMANTICS, IntPtr.Zero)
						End If

						' A valid handle ends the loop with m_LastError cleared. The error is read
						' right after the failed CreateFile so that later calls cannot overwrite
						' it.
						If Not hFile.IsInvalid Then
							m_LastError = 0
							Exit For
						End If
						m_LastError = System.Runtime.InteropServices.Marshal.GetLastWin32Error()
						If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("Open file error while processing streams. Error={0} {1}", m_LastError, SPIStdBaseWLib.SPIBaseW.DecodeAPIError(m_LastError)), True, True)
						' The invalid handle is disposed and cleared so that the next attempt and
						' Finally both start from Nothing.
						If hFile IsNot Nothing Then
							hFile.Dispose()
							hFile = Nothing
						End If
						If n >= 3 Then
							Return False
						End If
						System.Threading.Thread.Sleep(1000 * n)
					Next

					' ClearSimStream appends after the existing file contents, so the pointer
					' moves to the end. SimStream instead truncates the fresh stream at its start.
					If (MelradexSD.Flags And ZendaTec.MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.AFI_SD_ClearSimStream) <> 0 Then

						ElvaVo.WinAPIs.SetLastError(0)
						Dim lpOldFilePointer As Long
						If Not ElvaVo.WinAPIs.SetFilePointerEx(hFile, 0, lpOldFilePointer, System.IO.SeekOrigin.End) Then

							'// Is the call not supported for this file type - i.e. Sparse file attribute
							'// -----------------------------------------------------------------------

							m_LastError = System.Runtime.InteropServices.Marshal.GetLastWin32Error()
							If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("SetFilePointerEx error={0} {1}", m_LastError, SPIStdBaseWLib.SPIBaseW.DecodeAPIError(m_LastError)), True, True)
							Return False
						End If
					Else
						SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Setting EOF in SetSecurityDescriptor", True, True)
						ElvaVo.WinAPIs.SetEndOfFile(hFile)
					End If

					' Same header layout as in the cloud branch, but it is written only in the
					' append case; a named stream holds just the raw descriptor bytes.
					SO.DataLength = MelradexSD.SecurityDescriptor.BinaryLength
					SO.NameLength = 0
					SO.Flags = 0
					SO.Type = ElvaVo.MELRADEXEnums.MELRADEX_SimStreamTypes.STREAM_SECURITY_DATA

					lpSD = g_cBaseW.SPI_MemoryAllocate(Runtime.InteropServices.Marshal.SizeOf(SO))
					Runtime.InteropServices.Marshal.StructureToPtr(SO, lpSD, False)

					If (MelradexSD.Flags And ZendaTec.MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.AFI_SD_ClearSimStream) <> 0 Then

						If Not ElvaVo.WinAPIs.WriteFile(hFile, lpSD, Runtime.InteropServices.Marshal.SizeOf(SO), bytesWritten, IntPtr.Zero) Then
							m_LastError = System.Runtime.InteropServices.Marshal.GetLastWin32Error()
							If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("WriteFile error writing sim header. Error={0} {1}", m_LastError, SPIStdBaseWLib.SPIBaseW.DecodeAPIError(m_LastError)), True, True)
							Return False
						End If
					End If

					' The descriptor's self-relative binary form is written in a single WriteFile
					' call.
					Dim sdData(MelradexSD.SecurityDescriptor.BinaryLength - 1) As Byte
					MelradexSD.SecurityDescriptor.GetBinaryForm(sdData, 0)
					If Not ElvaVo.WinAPIs.WriteFile(hFile, sdData, MelradexSD.SecurityDescriptor.BinaryLength, bytesWritten, IntPtr.Zero) Then
						m_LastError = System.Runtime.InteropServices.Marshal.GetLastWin32Error()
						If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("WriteFile error writing security stream. Error={0} {1}", m_LastError, SPIStdBaseWLib.SPIBaseW.DecodeAPIError(m_LastError)), True, True)
						ReDim sdData(-1)
						Return False
					End If
					ReDim sdData(-1)
					Return True
				End If

				' Before replacing the owner, the target's current owner is read so that an
				' unchanged owner can be dropped from the request.
				If (MelradexSD.SecInfo And ElvaVo.WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION) <> 0 Then
					If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
						SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Issuing GetFileSecurity (1) ...", True, True)
					End If

					' The buffer starts at 32 KB; if GetFileSecurity reports a larger need, it is
					' reallocated to lenNeeded and the call is repeated.
					buffsize = 32768
					ptrSID = g_cBaseW.SPI_MemoryAllocate(buffsize)
					Dim tryAgain As Boolean = False
					Dim times As Integer = 0
					Do
						tryAgain = False
						Dim lenNeeded As Integer = 0
						If Not ElvaVo.WinAPIs.GetFileSecurity(filePathToSet.InternalPath(False), ElvaVo.WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION,
												ptrSID, buffsize, lenNeeded) Then
							If lenNeeded > buffsize Then
								If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
									SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("Buffer too small for SD, current size={0:n0}, requires={1:n0}", buffsize, lenNeeded), True, True)
								End If
								If times = 0 Then
									g_cBaseW.SPI_MemoryFree(ptrSID)
									ptrSID = g_cBaseW.SPI_MemoryAllocate(lenNeeded)
									buffsize = lenNeeded
									tryAgain = True
									If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
										SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Will retry with larger buffer.", True, True)
									End If
									Continue Do
								End If
							End If
							' Reading the current owner is optional: the failure is logged, and
							' m_LastError is reset so it does not reach ErrorCode. The owner then
							' stays in SecInfo and is set anyway.
							m_LastError = System.Runtime.InteropServices.Marshal.GetLastWin32Error()
							If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("Unable to get security values to compare owner. Error={0} {1}",
								 m_LastError, SPIStdBaseWLib.SPIBaseW.DecodeAPIError(m_LastError)), True, True)
							m_LastError = 0
						Else
							Dim SDLength As Integer
							m_LastError = 0
							' Only the length the descriptor actually occupies is copied, not the
							' whole buffer. IsFolder is passed as both the container and
							' directory-object arguments.
							SDLength = ElvaVo.WinAPIs.GetSecurityDescriptorLength(ptrSID)
							Dim bSD(SDLength - 1) As Byte
							Runtime.InteropServices.Marshal.Copy(ptrSID, bSD, 0, SDLength)
							cSSD = New System.Security.AccessControl.CommonSecurityDescriptor(IsFolder, IsFolder, bSD, 0)
							ReDim bSD(-1)
						End If
					Loop While tryAgain
					' Owners count as equal when both are absent or both SIDs have the same string
					' value; then OWNER_SECURITY_INFORMATION is removed from MelradexSD.SecInfo
					' itself.
					If cSSD IsNot Nothing Then
						If (cSSD.Owner Is Nothing) AndAlso (MelradexSD.SecurityDescriptor.Owner Is Nothing) OrElse
						   ((cSSD.Owner IsNot Nothing) AndAlso (MelradexSD.SecurityDescriptor.Owner IsNot Nothing)) AndAlso (cSSD.Owner.Value = MelradexSD.SecurityDescriptor.Owner.Value) Then
							MelradexSD.SecInfo = MelradexSD.SecInfo And Not ElvaVo.WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION
							If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Owner id matches.  No need to update.", True, True)
						End If
					End If
				End If

				' Only the owner, DACL and SACL bits survive the mask, so group and other bits in
				' SecInfo are never passed on. An empty result returns True without touching the
				' file.
				Dim secInfoToSet As ElvaVo.WinAPIs.SECURITY_INFORMATION = MelradexSD.SecInfo
				secInfoToSet = secInfoToSet And (ElvaVo.WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION Or
											 ElvaVo.WinAPIs.SECURITY_INFORMATION.DACL_SECURITY_INFORMATION Or
											 ElvaVo.WinAPIs.SECURITY_INFORMATION.SACL_SECURITY_INFORMATION)
				Select Case secInfoToSet
					Case 0 ' nothing to set
						If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("No security needs to be set. ", True, True)
						Return True
				End Select

				Dim Info As String = ""
				' Each requested part that has data is copied into unmanaged memory in binary
				' form; a part without data leaves its pointer at IntPtr.Zero.
				If (secInfoToSet And ElvaVo.WinAPIs.SECURITY_INFORMATION.SACL_SECURITY_INFORMATION) <> 0 Then
					If MelradexSD.SecurityDescriptor.SystemAcl IsNot Nothing Then
						Dim bACL(CType(MelradexSD.SecurityDescriptor.SystemAcl, System.Security.AccessControl.CommonAcl).BinaryLength - 1) As Byte
						CType(MelradexSD.SecurityDescriptor.SystemAcl, System.Security.AccessControl.CommonAcl).GetBinaryForm(bACL, 0)
						ptrSACL = g_cBaseW.SPI_MemoryAllocate(CType(MelradexSD.SecurityDescriptor.SystemAcl, System.Security.AccessControl.CommonAcl).BinaryLength)
						Runtime.InteropServices.Marshal.Copy(bACL, 0, ptrSACL, CType(MelradexSD.SecurityDescriptor.SystemAcl, System.Security.AccessControl.CommonAcl).BinaryLength)
						ReDim bACL(-1)
					End If
					' Protection and inheritance control flags become the PROTECTED_ and
					' UNPROTECTED_ SECURITY_INFORMATION bits, because SetNamedSecurityInfo takes
					' them from SecurityInfo. Info collects a readable summary for the log.
					If (MelradexSD.SecurityDescriptor.ControlFlags And System.Security.AccessControl.ControlFlags.SystemAclProtected) <> 0 Then
						secInfoToSet = secInfoToSet Or ElvaVo.WinAPIs.SECURITY_INFORMATION.PROTECTED_SACL_SECURITY_INFORMATION
						Info &= "Do not inherit auditing; "
					End If
					If (MelradexSD.SecurityDescriptor.ControlFlags And System.Security.AccessControl.ControlFlags.SystemAclAutoInherited) <> 0 Then
						secInfoToSet = secInfoToSet Or ElvaVo.WinAPIs.SECURITY_INFORMATION.UNPROTECTED_SACL_SECURITY_INFORMATION
						Info &= "Inherit auditing; "
					End If
				End If

				If (secInfoToSet And ElvaVo.WinAPIs.SECURITY_INFORMATION.DACL_SECURITY_INFORMATION) <> 0 Then
					If (MelradexSD.SecurityDescriptor.ControlFlags And System.Security.AccessControl.ControlFlags.DiscretionaryAclPresent) <> 0 Then
						Dim bDACL(CType(MelradexSD.SecurityDescriptor.DiscretionaryAcl, System.Security.AccessControl.CommonAcl).BinaryLength - 1) As Byte
						CType(MelradexSD.SecurityDescriptor.DiscretionaryAcl, System.Security.AccessControl.CommonAcl).GetBinaryForm(bDACL, 0)
						ptrDACL = g_cBaseW.SPI_MemoryAllocate(CType(MelradexSD.SecurityDescriptor.DiscretionaryAcl, System.Security.AccessControl.CommonAcl).BinaryLength)
						Runtime.InteropServices.Marshal.Copy(bDACL, 0, ptrDACL, CType(MelradexSD.SecurityDescriptor.DiscretionaryAcl, System.Security.AccessControl.CommonAcl).BinaryLength)
						ReDim bDACL(-1)
					End If
					' For the DACL, Protected takes precedence, and the auto-inherited flag is
					' consulted only when the DACL is unprotected. Example: ControlFlags holding
					' both DiscretionaryAclProtected and DiscretionaryAclAutoInherited adds only
					' PROTECTED_DACL_SECURITY_INFORMATION.
					If (MelradexSD.SecurityDescriptor.ControlFlags And System.Security.AccessControl.ControlFlags.DiscretionaryAclProtected) <> 0 Then
						secInfoToSet = secInfoToSet Or ElvaVo.WinAPIs.SECURITY_INFORMATION.PROTECTED_DACL_SECURITY_INFORMATION
						Info &= "Do not inherit permissions; "
					Else
						If (MelradexSD.SecurityDescriptor.ControlFlags And System.Security.AccessControl.ControlFlags.DiscretionaryAclAutoInherited) <> 0 Then
							secInfoToSet = secInfoToSet Or ElvaVo.WinAPIs.SECURITY_INFORMATION.UNPROTECTED_DACL_SECURITY_INFORMATION
							Info &= "Inherit permissions; "
						End If
					End If
				End If

				' OWNER may already have been removed above when the owners matched; in that case
				' no owner SID is copied.
				If (secInfoToSet And ElvaVo.WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION) <> 0 Then
					If MelradexSD.SecurityDescriptor.Owner IsNot Nothing Then
						Dim bOwner(MelradexSD.SecurityDescriptor.Owner.BinaryLength - 1) As Byte
						MelradexSD.SecurityDescriptor.Owner.GetBinaryForm(bOwner, 0)
						ptrOwner = g_cBaseW.SPI_MemoryAllocate(MelradexSD.SecurityDescriptor.Owner.BinaryLength)
						Runtime.InteropServices.Marshal.Copy(bOwner, 0, ptrOwner, MelradexSD.SecurityDescriptor.Owner.BinaryLength)
						ReDim bOwner(-1)
						Info &= "Set Owner; "
					End If
				End If

				If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
					Dim sb As New Text.StringBuilder("Issuing SetNamedSecurityInfo for ")
					sb.Append(filePathToSet.FullPath)
					sb.AppendFormat(", ptrOwner=0x{0:x}, ptrDACL=0x{1:x}, ptrSACL=0x{2:x},", ptrOwner, ptrDACL, ptrSACL)
					sb.Append(Environment.NewLine)
					sb.AppendFormat("    SecInfo={0}, ", secInfoToSet)
					sb.Append(Info)
					SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(sb.ToString, True, True)
				End If

				ElvaVo.WinAPIs.SetLastError(0)
				Dim retryIt As Boolean = False
				Dim resetPrivRetries As Integer = 0
				Dim status As ElvaVo.WinAPIs.APIErrors
				' Group is always passed as IntPtr.Zero. On ERROR_PRIVILEGE_NOT_HELD, the
				' privileges are reset once through CurThreadPoolItem and the call is repeated; a
				' second such result, or any other non-success status, goes into m_LastError and
				' returns False.
				Do
					retryIt = False
					Try
						status = CType(ElvaVo.WinAPIs.SetNamedSecurityInfo(filePathToSet.InternalPath(False), ElvaVo.WinAPIs.SE_OBJECT_TYPE.SE_FILE_OBJECT,
														   secInfoToSet, ptrOwner, IntPtr.Zero, ptrDACL, ptrSACL), ElvaVo.WinAPIs.APIErrors)
					Catch ex As System.Exception
						m_LastError = System.Runtime.InteropServices.Marshal.GetLastWin32Error()
						If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("SetNamedSecurityInfo exception caught. LastError={0}, Msg={1}, {2}", m_LastError, ex.Message, SPIStdBaseWLib.SPIBaseW.DecodeAPIError(m_LastError)), True, True)
					End Try
					If status = ElvaVo.WinAPIs.APIErrors.ERROR_PRIVILEGE_NOT_HELD AndAlso resetPrivRetries = 0 Then
						If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("SetNamedSecurity returned error=1314, will retry after setting privileges.", True, True)
						' Without a thread pool item the privileges cannot be reset, so the
						' privilege error is returned at once.
						If CurThreadPoolItem Is Nothing Then
							m_LastError = status
							Return False
						End If
						If Not CurThreadPoolItem.ResetPrivileges(PathServerName) Then
							If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Failed to enable privileges.", True, True)
							m_LastError = status
							Return False
						Else
							retryIt = True
							resetPrivRetries += 1
						End If
					ElseIf status <> ElvaVo.WinAPIs.APIErrors.ERROR_SUCCESS Then
						m_LastError = status
						If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("SetNamedSecurityInfo Error={0}, SecInfo={1}, Path={2}", m_LastError, secInfoToSet, filePathToSet.InternalPath(False)), True, True)
						Return False
					End If
				Loop While retryIt
				Return True

			End If
		Catch ex As Azure.RequestFailedException
			If Not disposedValue Then
				SPICommonSource.SPI_AssertErrAttach(ex, "", "")
				Dim lastEx As LandaRia.MELRADEXException = SPICommonSource.cSPI.MELRADEXErr_LastException
				' The enriched MELRADEX exception is thrown when Azure details could be attached;
				' otherwise the original is rethrown.
				If AddAzureStorageExceptionData(ex, lastEx) Then
					Throw lastEx
				Else
					Throw
				End If
			End If
			m_LastError = ElvaVo.WinAPIs.APIErrors.ERROR_CANCELLED
		Catch ex As Exception
			If Not disposedValue Then
				SPICommonSource.SPI_AssertErrAttach(ex, "", "")
				Throw
			End If
			m_LastError = ElvaVo.WinAPIs.APIErrors.ERROR_CANCELLED
		Finally
			MelradexSD.ErrorCode = m_LastError
			If hFile IsNot Nothing Then
				hFile.Dispose()
				hFile = Nothing
			End If
			If lpSD <> IntPtr.Zero Then
				g_cBaseW.SPI_MemoryFree(lpSD)
			End If
			If ptrSID <> IntPtr.Zero Then
				g_cBaseW.SPI_MemoryFree(ptrSID)
			End If
			If ptrDACL <> IntPtr.Zero Then
				g_cBaseW.SPI_MemoryFree(ptrDACL)
			End If
			If ptrOwner <> IntPtr.Zero Then
				g_cBaseW.SPI_MemoryFree(ptrOwner)
			End If
			If ptrSACL <> IntPtr.Zero Then
				g_cBaseW.SPI_MemoryFree(ptrSACL)
			End If
			SPICommonSource.cSPI.MELRADEXExit(EnterExitLvl)
			SPICommonSource.cSPI.cMELRADEXLog.BufferedLinesMax = SaveBufferLinesMax
		End Try

		Return rStatus
	End Function

#End Region

End Class
