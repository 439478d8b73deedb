' Reads the Windows security descriptor kept for a file, folder or archive entry and returns it as
' a CommonSecurityDescriptor on the MELRADEXSecurityDescriptor argument. The path decides where
' the descriptor comes from. For an Azure blob that is an archive sub-blob, the class's open
' m_FileStream is walked one record header at a time. For other paths, a ".~~A" archive can switch
' the read to an alternate data stream or a SimStream file opened with CreateFile, and otherwise
' GetNamedSecurityInfo asks the file system. Failures are kept in the shared m_LastError field,
' and the Finally block copies it to ErrorCode and releases every handle and unmanaged buffer.
Imports System.Runtime.InteropServices
Imports ZendaTec
Imports LandaRia
Imports SPIStdBaseWLib
Imports DallaTix
Imports ElvaVo
Imports RalveTec
Imports Azure.Storage.Blobs

Partial Friend Class FileIOItem
    Implements IDisposable

#Region "Properties"
#End Region

#Region "Methods"

    ''' <summary>Retrieve the Windows security descriptor information for a file or directory</summary>
    Function GetSecurityDescriptor(ByVal MelradexSD As MELRADEXSecurityDescriptor, ByVal IsFolder As Boolean, ByVal AllowArchiveSecurity As Boolean) As Boolean
        ' Returns True only when a descriptor was built into MelradexSD.SecurityDescriptor. A
        ' False result with ErrorCode 0 means no security was found. A nonzero ErrorCode means a
        ' read or API call failed. Flags and the log buffer size are restored on every exit.
        Const cFunction As String = ".GetSecurityDescriptor"
        Dim lFunctionEN As Integer
        ' Record header used by both stream walks; Marshal.SizeOf(StreamHdr) is the number of
        ' bytes read for each header.
        Dim StreamHdr As WinAPIs.MELRADEX_SimStream
        Dim BRet As Boolean = False
        ' Handle to the alternate data stream or SimStream file; it stays Nothing unless that
        ' branch opens it, so the Finally block disposes it only when it was opened.
        Dim hFile As Microsoft.Win32.SafeHandles.SafeFileHandle = Nothing
        Dim pSecurityDescriptor As IntPtr
        Dim pPacket As IntPtr
        ' Receives the system-allocated descriptor from GetNamedSecurityInfo and is released with
        ' LocalFree in the Finally block.
        Dim pAzureSD As IntPtr
        Dim MelradexSDFlags As MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags
        Dim MelradexPathInfo As MELRADEXPathInfo
        Dim saveMELRADEXLog_BufferedLinesMax As Integer

        pSecurityDescriptor = IntPtr.Zero
        pPacket = IntPtr.Zero
        pAzureSD = IntPtr.Zero
        ' Saved because the archive branch below rewrites MelradexSD.Flags to choose a read
        ' source, and the caller's value must come back on exit.
        MelradexSDFlags = MelradexSD.Flags
        saveMELRADEXLog_BufferedLinesMax = cSPI.cMELRADEXLog.BufferedLinesMax

        BRet = False
        Try
            ' The log line buffer limit is changed only for the length of this call; the saved
            ' value is put back as the last step of the Finally block.
            cSPI.cMELRADEXLog.BufferedLinesMax = ServiceBus.DefaultBufferedLinesMax

            lFunctionEN = cSPI.MELRADEXEnter(ModuleName & cFunction, MELRADEXBase.EnterExitTraceLevels.Detailed)

            ' Both error values are cleared so that ErrorCode reflects only failures from this
            ' call and not an earlier one.
            WinAPIs.SetLastError(0)
            m_LastError = 0
            ' Cleared first so that a False result never leaves a descriptor from an earlier call
            ' on the object.
            MelradexSD.SecurityDescriptor = Nothing
            MelradexPathInfo = MelradexSD.FilePath
            If MelradexPathInfo.IsAzureBlob Then
                If AllowArchiveSecurity Then
                    ' An Azure blob with the ".~~A" extension, or one that is not an archive
                    ' sub-blob, is passed over, so BRet stays False and ErrorCode stays 0.
                    If MelradexPathInfo.FileExt = ".~~A" Then
                        'do nothing
                    Else
                        If ArchiveExtractType(MelradexPathInfo.FullPath) <> MELRADEXEnums.ArchInternalTypes.ArchInternal_ArchiveSubBlob Then
                            'do nothing
                        Else
                            'Find the security stream
                            Dim SizeOfStreamHdr As Integer
                            Dim bytArchive() As Byte
                            Dim NumBytesRead As Integer
                            Dim pStreamHdr As IntPtr
                            Dim bytSecurity() As Byte
                            ' The archive is read from the start as a series of header-plus-data
                            ' records, so the stream is rewound before the first header is read.
                            m_FileStream.Position = 0
                            SizeOfStreamHdr = Marshal.SizeOf(StreamHdr)
                            ReDim bytArchive(SizeOfStreamHdr - 1)
                            Do                        'Read the main archive
                                NumBytesRead = m_FileStream.Read(bytArchive, 0, bytArchive.Length)
                                ' A short read means the end of the stream was reached with no
                                ' security record, so the loop ends with BRet still False.
                                If NumBytesRead <> SizeOfStreamHdr Then
                                    ReDim bytArchive(-1)
                                    Exit Do
                                End If
                                ' The header bytes are copied into unmanaged memory so that
                                ' PtrToStructure can lay them out as the structure, and that
                                ' memory is freed right after.
                                pStreamHdr = g_cBaseW.SPI_MemoryAllocate(Marshal.SizeOf(StreamHdr))
                                Marshal.Copy(bytArchive, 0, pStreamHdr, SizeOfStreamHdr)
                                StreamHdr = DirectCast(Marshal.PtrToStructure(pStreamHdr, GetType(WinAPIs.MELRADEX_SimStream)), WinAPIs.MELRADEX_SimStream)
                                g_cBaseW.SPI_MemoryFree(pStreamHdr)
                                pStreamHdr = IntPtr.Zero
                                If StreamHdr.Type = MELRADEXEnums.MELRADEX_SimStreamTypes.MELRADEX_SimStreamTypes_Security Then
                                    ' Lengths below 0 or above 32768 are refused before any array
                                    ' is sized from them, so a corrupt header cannot cause a huge
                                    ' allocation.
                                    If StreamHdr.DataLength < 0 OrElse StreamHdr.DataLength > 32768 Then     'Should never happen, but prevent throwing a memory exception
                                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Ignoring invalid security stream. ", True, True)
                                        ReDim bytArchive(-1)
                                        Exit Try
                                    End If
                                    ' For example, a DataLength of 200 gives a 200-byte array with
                                    ' indices 0 to 199, which is filled by a single Read call.
                                    ReDim bytSecurity(StreamHdr.DataLength - 1)
                                    NumBytesRead = m_FileStream.Read(bytSecurity, 0, StreamHdr.DataLength)
                                    If NumBytesRead <> StreamHdr.DataLength Then
                                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Length error encountered while reading security: NumBytesRead={0:n0}, sizeof(StreamHdr)={1:n0}", NumBytesRead, SizeOfStreamHdr), True, True)
                                        m_LastError = WinAPIs.APIErrors.ERROR_INVALID_DATA
                                        ReDim bytSecurity(-1)
                                        ReDim bytArchive(-1)
                                    Else
                                        ' IsFolder is passed as both the isContainer and isDS
                                        ' arguments of the constructor, and the parse starts at
                                        ' offset 0 of the bytes just read.
                                        MelradexSD.SecurityDescriptor = New Security.AccessControl.CommonSecurityDescriptor(IsFolder, IsFolder, bytSecurity, 0)
                                        ReDim bytSecurity(-1)
                                        ReDim bytArchive(-1)
                                        If cSPI.cMELRADEXLog.LogIsActive Then
                                            ' The descriptor is written to the log when bit 128 of
                                            ' DetailLevel is set, or when the caller did not set
                                            ' the DontAuditSecurity flag.
                                            If (cSPI.cMELRADEXLog.DetailLevel And 128) <> 0 OrElse (MelradexSD.Flags And MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.MELRADEX_SecurityDescriptor_Flags_DontAuditSecurity) = 0 Then
                                                cSPI.cMELRADEXLog.InsertMsg(MELRADEXSecurityDescriptor.TraceSecurityDescriptor(CType(MelradexSD.SecurityDescriptor, Security.AccessControl.CommonSecurityDescriptor)), True, True)
                                            End If
                                        End If
                                        BRet = True
                                    End If
                                    Exit Do
                                End If
                                Dim CurrentPosition As Long = m_FileStream.Position
                                ' For a record that is not security data, the stream moves forward
                                ' DataLength bytes from its current position, and the next pass of
                                ' the loop reads a header there.
                                m_FileStream.Seek(StreamHdr.DataLength, IO.SeekOrigin.Current)
                            Loop Until StreamHdr.Type = MELRADEXEnums.MELRADEX_SimStreamTypes.MELRADEX_SimStreamTypes_Security
                            ReDim bytArchive(-1)
                        End If
                    End If
                End If
            Else
                Dim arcIntTyp As MELRADEXEnums.ArchInternalTypes
                ' Archive security is looked up only when the caller allows it and the path has
                ' the ".~~A" extension; for any other file the flags passed in by the caller
                ' decide the source.
                If AllowArchiveSecurity AndAlso MelradexPathInfo.FileExt = ".~~A" Then
                    arcIntTyp = ArchiveExtractType(MelradexPathInfo.FullPath)
                    Select Case arcIntTyp
                        ' GZip and TAR archives have no stored security, so the call ends with
                        ' False and ErrorCode 0.
                        Case MELRADEXEnums.ArchInternalTypes.ArchInternal_GZip, MELRADEXEnums.ArchInternalTypes.ArchInternal_TAR
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Cannot return security for archive file type={0}", arcIntTyp), True, True)
                            Exit Try
                        Case MELRADEXEnums.ArchInternalTypes.ArchInternal_SevenZip, MELRADEXEnums.ArchInternalTypes.ArchInternal_Zip
                            ' Zip and 7-Zip archives set the alternate-data-stream flag and clear
                            ' the SimStream flag, so the read below uses the ":~MELRADEXSecur"
                            ' stream.
                            MelradexSD.Flags = (MelradexSD.Flags Or MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.MELRADEX_SecurityDescriptor_Flags_FromAlternateDataStream) And Not MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.MELRADEX_SecurityDescriptor_Flags_FromSimStream
                            'Continue below and attempt to read the security from a stream
                        Case Else                           'Archive (CSPIFileSystemObject::eArch_Rawbytes) or anything else
                            ' Any other archive type sets the SimStream flag and clears the
                            ' alternate-data-stream flag, so the read below walks stream headers
                            ' in the file itself.
                            MelradexSD.Flags = (MelradexSD.Flags Or MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.MELRADEX_SecurityDescriptor_Flags_FromSimStream) And Not MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.MELRADEX_SecurityDescriptor_Flags_FromAlternateDataStream
                            'Continue below and attempt to read the security from a stream for a Raw Bytes archive file
                    End Select
                End If

                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Reading security values from {0}, Flags={1}", MelradexSD.FilePath.FullPath, MelradexSD.Flags.ToString), True, True)
                ' If either stream flag is set, the descriptor is read from a stream; if neither
                ' is set, the Else branch queries the file system with GetNamedSecurityInfo.
                If (MelradexSD.Flags And (MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.MELRADEX_SecurityDescriptor_Flags_FromAlternateDataStream Or MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.MELRADEX_SecurityDescriptor_Flags_FromSimStream)) <> 0 Then
                    Dim lpNumberOfBytesRead As Integer
                    Dim pSeekPosition As Long
                    Dim DataLength As Long
                    Dim SizeOfStreamHdr As Integer
                    Dim SecurityStream As String
                    lpNumberOfBytesRead = 0
                    DataLength = 0
                    ' For example, a path P from InternalPath(False) becomes "P:~MELRADEXSecur"
                    ' for the alternate data stream, but stays P for a SimStream read.
                    SecurityStream = MelradexPathInfo.InternalPath(False)
                    If (MelradexSD.Flags And MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.MELRADEX_SecurityDescriptor_Flags_FromAlternateDataStream) <> 0 Then
                        SecurityStream += ":~MELRADEXSecur"
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Security stream read from alternate data stream: {0}", SecurityStream), True, True)
                    Else
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Security stream read from SimStream: {0}", SecurityStream), True, True)
                    End If
                    ' BackupSemantics allows CreateFile to open directories as well as files, and
                    ' ReadWrite sharing lets other handles keep the file open during the read.
                    hFile = WinAPIs.CreateFile(SecurityStream, MELRADEXEnums.AccessFlags.Read, MELRADEXEnums.ShareFlags.ReadWrite, Nothing, MELRADEXEnums.CreationFlags.OpenExisting, MELRADEXEnums.AttributeFlags.BackupSemantics Or MELRADEXEnums.AttributeFlags.SequentialScan, IntPtr.Zero)
                    If hFile.IsInvalid Then
                        m_LastError = CType(Marshal.GetLastWin32Error, WinAPIs.APIErrors)
                        ' A missing stream is not counted as an error, so the result is False with
                        ' ErrorCode 0, which means that no security was found.
                        If m_LastError = WinAPIs.APIErrors.ERROR_FILE_NOT_FOUND Then                          'No alternate security stream: Need to try to read the '\~MELRADEXSecur' file for older V9 backups
                            m_LastError = 0                   'clear error
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("No Security stream was found.", True, True)
                        End If
                        Exit Try                    'Unable to open stream
                    End If

                    If (MelradexSD.Flags And MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.MELRADEX_SecurityDescriptor_Flags_FromSimStream) <> 0 Then            'Use secSimStream file (Older V9 backup)
                        Dim wbRet As Boolean
                        Do

                            ' The header buffer from the previous pass is freed before a new one
                            ' is allocated; the last buffer is freed in the Finally block.
                            If pPacket <> IntPtr.Zero Then
                                g_cBaseW.SPI_MemoryFree(pPacket)
                            End If
                            pPacket = g_cBaseW.SPI_MemoryAllocate(Marshal.SizeOf(StreamHdr))
                            wbRet = WinAPIs.ReadFile(hFile, pPacket, Marshal.SizeOf(StreamHdr), lpNumberOfBytesRead, IntPtr.Zero)        'Read the stream header

                            If Not wbRet Then
                                m_LastError = CType(Marshal.GetLastWin32Error, WinAPIs.APIErrors)
                                Exit Try                    'Unable to read stream section
                            End If
                            ' Zero bytes read means the file ended before any security header was
                            ' found, so the call returns False with no error code.
                            If lpNumberOfBytesRead = 0 Then
                                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("EOF encountered while reading stream header", True, True)
                                Exit Try                    'EOF with no security data
                            End If
                            ' A partial header is treated as corrupt data and not as a clean end
                            ' of file, so ErrorCode is set to ERROR_INVALID_DATA.
                            If lpNumberOfBytesRead <> Marshal.SizeOf(StreamHdr) Then
                                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Length error encountered while reading stream header: NumBytesRead={0:n0}, sizeof(StreamHdr)={1:n0}", lpNumberOfBytesRead, Marshal.SizeOf(StreamHdr)), True, True)
                                m_LastError = WinAPIs.APIErrors.ERROR_INVALID_DATA
                                Exit Try                    'EOF with no security data
                            End If
                            StreamHdr = DirectCast(Marshal.PtrToStructure(pPacket, GetType(WinAPIs.MELRADEX_SimStream)), WinAPIs.MELRADEX_SimStream)
                            If StreamHdr.Type <> MELRADEXEnums.MELRADEX_SimStreamTypes.MELRADEX_SimStreamTypes_Security Then          'Advance to the next header
                                ' This skips the DataLength and NameLength bytes of a non-security
                                ' record to reach the next header.
                                If Not WinAPIs.SetFilePointerEx(hFile, StreamHdr.DataLength + StreamHdr.NameLength, 0, IO.SeekOrigin.Current) Then
                                    m_LastError = CType(Marshal.GetLastWin32Error(), WinAPIs.APIErrors)
                                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Error repositioning to next stream header: Error={0}, sizeof(StreamHdr)={1:n0}", m_LastError, Marshal.SizeOf(StreamHdr)), True, True)
                                    Exit Try
                                End If
                            Else
                                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("StreamHdr: Type={0} , DataLength={1:n0} , Flags={2} , NameLength={3:n0} ", StreamHdr.Type, StreamHdr.DataLength, StreamHdr.Flags, StreamHdr.NameLength), True, True)
                                ' A security header must have DataLength from 0 to 32768 and a
                                ' NameLength that is not negative; otherwise it is logged and
                                ' skipped with no error code.
                                If StreamHdr.DataLength < 0 OrElse StreamHdr.DataLength > 32768 OrElse StreamHdr.NameLength < 0 Then     'Should never happen, but prevent throwing a memory exception
                                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Ignoring invalid security stream. ", True, True)
                                    Exit Try
                                End If
                            End If
                        Loop Until StreamHdr.Type = MELRADEXEnums.MELRADEX_SimStreamTypes.MELRADEX_SimStreamTypes_Security          'EOF?
                        ' The read size is the data plus the name bytes. For example, DataLength
                        ' 100 and NameLength 20 read 120 bytes into the descriptor buffer.
                        DataLength = StreamHdr.DataLength + StreamHdr.NameLength
                    End If

                    SizeOfStreamHdr = CType(DataLength, Integer)
                    ' On the alternate-data-stream path DataLength is still 0, so a 32768-byte
                    ' buffer is used, and the real length is taken from the descriptor after it is
                    ' read.
                    If SizeOfStreamHdr = 0 Then SizeOfStreamHdr = 32768
                    pSecurityDescriptor = g_cBaseW.SPI_MemoryAllocate(SizeOfStreamHdr)
                    Dim NumBytesToRead As Integer = SizeOfStreamHdr
                    Dim pCurReadPos = pSecurityDescriptor
                    Dim ToTalNumBytesRead As Long
                    ToTalNumBytesRead = 0
                    ' Reads continue until the buffer is full or DataLength bytes have arrived.
                    ' When DataLength is 0, the check at the bottom ends the loop after the first
                    ' ReadFile that returns data.
                    Do While NumBytesToRead > 0
                        If Not WinAPIs.ReadFile(hFile, pCurReadPos, NumBytesToRead, lpNumberOfBytesRead, IntPtr.Zero) Then
                            m_LastError = CType(Marshal.GetLastWin32Error, WinAPIs.APIErrors)
                            Exit Try                    'Unable to read stream
                        End If
                        ' A zero-byte read before the needed bytes arrive means the stream was
                        ' truncated, so the call fails with ERROR_INVALID_DATA.
                        If lpNumberOfBytesRead = 0 Then
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Length error encountered while reading archive dates: NumBytesRead={0:n0}, sizeof(StreamHdr)={1:n0}", ToTalNumBytesRead, Marshal.SizeOf(StreamHdr)), True, True)
                            m_LastError = WinAPIs.APIErrors.ERROR_INVALID_DATA
                            Exit Try                    'EOF with no dates data
                        End If
                        ToTalNumBytesRead += lpNumberOfBytesRead
                        pCurReadPos += lpNumberOfBytesRead
                        NumBytesToRead -= lpNumberOfBytesRead
                        If ToTalNumBytesRead >= DataLength Then Exit Do
                    Loop
                    ' A buffer that does not start with a valid descriptor ends the call with
                    ' False while m_LastError is still 0.
                    If Not WinAPIs.IsValidSecurityDescriptor(pSecurityDescriptor) Then
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("IsValidSecurityDescriptor=False", True, True)
                        Exit Try
                    End If
                    Dim SecurityDescLen As Integer
                    Dim bytSecurity() As Byte
                    ' The length comes from the descriptor itself, so any bytes after it in the
                    ' buffer, such as the padding in the 32768-byte buffer, are not copied.
                    SecurityDescLen = WinAPIs.GetSecurityDescriptorLength(pSecurityDescriptor)
                    ReDim bytSecurity(SecurityDescLen - 1)
                    System.Runtime.InteropServices.Marshal.Copy(pSecurityDescriptor, bytSecurity, 0, SecurityDescLen)
                    MelradexSD.SecurityDescriptor = New Security.AccessControl.CommonSecurityDescriptor(IsFolder, IsFolder, bytSecurity, 0)
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        If (cSPI.cMELRADEXLog.DetailLevel And 128) <> 0 OrElse (MelradexSD.Flags And MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.MELRADEX_SecurityDescriptor_Flags_DontAuditSecurity) = 0 Then
                            cSPI.cMELRADEXLog.InsertMsg(MELRADEXSecurityDescriptor.TraceSecurityDescriptor(CType(MelradexSD.SecurityDescriptor, Security.AccessControl.CommonSecurityDescriptor)), True, True)
                        End If
                    End If

                    BRet = True                  'we have a MELRADEX security structure
                    ReDim bytSecurity(-1)
                Else                            'Use GetNamedSecurityInfo
                    Dim iRetryCount As Integer
                    Dim DoRetry As Boolean
                    Dim cAPIError As WinAPIs.APIErrors
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Using GetnamedSecurityInfo for {0}", MelradexSD.FilePath.FullPath), True, True)
                    ' GetNamedSecurityInfo is retried at most once: only after a first
                    ' ERROR_PRIVILEGE_NOT_HELD result, and only if the privileges could be reset.
                    iRetryCount = 0
                    Do
                        DoRetry = False
                        ' MelradexSD.SecInfo chooses which parts of the descriptor are returned;
                        ' the owner, group, DACL and SACL outputs are passed as IntPtr.Zero, so
                        ' only the whole descriptor arrives in pAzureSD.
                        cAPIError = CType(WinAPIs.GetNamedSecurityInfo(MelradexSD.FilePath.InternalPath(False), WinAPIs.SE_OBJECT_TYPE.SE_FILE_OBJECT, MelradexSD.SecInfo, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, pAzureSD), WinAPIs.APIErrors)
                        ' A successful call that returns a null descriptor goes to the final Else
                        ' branch, which stores ERROR_SUCCESS, so the result is False with
                        ' ErrorCode 0.
                        If cAPIError = WinAPIs.APIErrors.ERROR_SUCCESS AndAlso pAzureSD <> IntPtr.Zero Then
                            m_LastError = 0
                            Dim SecurityDescLen As Integer
                            Dim bytSecurity() As Byte
                            SecurityDescLen = WinAPIs.GetSecurityDescriptorLength(pAzureSD)
                            ReDim bytSecurity(SecurityDescLen - 1)
                            System.Runtime.InteropServices.Marshal.Copy(pAzureSD, bytSecurity, 0, SecurityDescLen)
                            MelradexSD.SecurityDescriptor = New Security.AccessControl.CommonSecurityDescriptor(IsFolder, IsFolder, bytSecurity, 0)
                            ReDim bytSecurity(-1)
                            If cSPI.cMELRADEXLog.LogIsActive Then
                                If (cSPI.cMELRADEXLog.DetailLevel And 128) <> 0 OrElse (MelradexSD.Flags And MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.MELRADEX_SecurityDescriptor_Flags_DontAuditSecurity) = 0 Then
                                    cSPI.cMELRADEXLog.InsertMsg(MELRADEXSecurityDescriptor.TraceSecurityDescriptor(CType(MelradexSD.SecurityDescriptor, Security.AccessControl.CommonSecurityDescriptor)), True, True)
                                End If
                            End If

                            BRet = True
                        ElseIf cAPIError = WinAPIs.APIErrors.ERROR_PRIVILEGE_NOT_HELD AndAlso iRetryCount = 0 Then
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("GetNamedSecurity returned error=1314, will retry after setting privileges.", True, True)
                            ' With no current thread pool item there is no way to reset
                            ' privileges, so the call ends with ErrorCode 1314.
                            If CurThreadPoolItem Is Nothing Then
                                m_LastError = cAPIError
                                Exit Try
                            Else
                                If Not CurThreadPoolItem.ResetPrivileges(PathServerName) Then
                                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Failed to enable privileges.", True, True)
                                    m_LastError = cAPIError
                                    Exit Try
                                End If
                            End If

                            DoRetry = True
                            ' After one retry iRetryCount is 1, so a second
                            ' ERROR_PRIVILEGE_NOT_HELD goes to the Else branch and is stored as
                            ' the final error.
                            iRetryCount += 1
                        Else
                            m_LastError = cAPIError
                        End If
                    Loop While DoRetry
                End If
            End If
        Catch ex As Azure.RequestFailedException
            ' After the object has been disposed, the exception is neither logged nor rethrown,
            ' and the function returns the current BRet.
            If Not disposedValue Then
                SPI_AssertErrAttach(ex, "", "")
                m_LastException = cSPI.MELRADEXErr_LastException
                ' When Azure storage details can be added, the exception with those details is
                ' thrown; otherwise the original exception is rethrown.
                If AddAzureStorageExceptionData(ex, m_LastException) Then
                    Throw m_LastException
                Else
                    Throw
                End If
            End If
        Catch ex As Exception
            If Not disposedValue Then
                SPI_AssertErrAttach(ex, "", "")
                Throw
            End If
        Finally
            If hFile IsNot Nothing Then
                hFile.Dispose()
                hFile = Nothing
            End If
            ' ErrorCode is set here so that every exit path, including an Exit Try and an
            ' exception, reports the last error that was recorded.
            MelradexSD.ErrorCode = CInt(m_LastError)
            ' The descriptor from GetNamedSecurityInfo is allocated by the system and must be
            ' released with LocalFree. The other two buffers came from MELRADEX_MemoryAllocate and
            ' go back through MELRADEX_MemoryFree.
            If pAzureSD <> IntPtr.Zero Then WinAPIs.LocalFree(pAzureSD)
            If pSecurityDescriptor <> IntPtr.Zero Then g_cBaseW.SPI_MemoryFree(pSecurityDescriptor)
            If pPacket <> IntPtr.Zero Then g_cBaseW.SPI_MemoryFree(pPacket)
            MelradexSD.Flags = MelradexSDFlags
            ' The exit trace is paired with the enter call through the number that MELRADEXEnter
            ' returned.
            cSPI.MELRADEXExit(lFunctionEN)
            cSPI.cMELRADEXLog.BufferedLinesMax = saveMELRADEXLog_BufferedLinesMax
        End Try
        ' BRet becomes True only after a CommonSecurityDescriptor has been built; every other path
        ' leaves it False.
        Return BRet

    End Function

#End Region

End Class
