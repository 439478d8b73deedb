' Opens the file behind a copy request as a local or network path through CreateFile, through an
' FTP connection, or as an EFS stream, and leaves the chosen stream in m_FileStream for this
' instance's later reads and writes. OpenFile resets the per-open state, derives mode flags from
' the request, and chooses between the real destination and a temporary name. Three nested loops
' follow: the outer one can restart with a VSS snapshot, the middle one rechecks the destination
' folder and pre-open conditions, and the inner one retries CreateFile and builds the stream. The
' Finally block writes the mode actually used back into the request, sets up deltas and
' preallocation on success, and returns True only when m_LastError is Success. CloseFile runs
' first, so reopening on the same instance releases the earlier file.
Option Explicit On
Imports System.IO
Imports RalveTec
Imports RalveTec.ServiceBus
Imports SPIStdBaseWLib.SPIBaseW
Imports LandaRia
Imports LandaRia.MELRADEXBase
Imports ElvaVo.MELRADEXEnums
Imports ElvaVo.WinAPIs

Imports SPILicenseLib.SPICrypto

Imports SPIComServiceSetLib
Imports MELRADEXBrowseLib.SPIFolderBrowser
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles

Imports ElvaVo
Imports SPISqlLib
Imports ZendaTec
Imports SuperOpenFlags = ZendaTec.MELRADEXFileRequest2.MELRADEX_File_Request_Flags2
Imports System.Threading
Imports DallaTix
Imports Azure

Friend Partial Class FileIOItem : Implements IDisposable
#Region "File open/close functions"

#Region "Open File"
    ''' <summary>Open a file.</summary>
    ''' <param name="FileRequest">Object to fill with open file information</param>
    ''' <param name="FtpProperties"></param>
    ''' <param name="ParentTask"></param>
    ''' <returns>True if successful</returns>
    ''' <remarks></remarks>
    Public Function OpenFile(ByVal FileRequest As MELRADEXFileRequest, ByVal FtpProperties As MELRADEXFtpProperties,
                             ByVal ParentTask As FileTask,
                             ByVal CopyStats As CopyStats,
                             ByVal IsArchiveSource As Boolean,
                             ByVal HashProvider As SPILicenseLib.SPICrypto.Hash.Provider,
                             Optional ByVal ThreadPriority As ThreadPriority = ThreadPriority.Normal,
                             Optional ByVal IsRestoreCopyAction As Boolean = False) As Boolean
        ' Only stores the MELRADEXEnter token for the matching MELRADEXExit call in Finally.
        Dim nRet As Integer
        Dim bOK As Boolean = False
        ' Tested below to switch a write-only open to CreateNew and to choose a fresh temporary
        ' name on ErrFileExists.
        Dim lRetry As Integer = 0
        ' Captured before the request's TempName can be cleared further down. On a later pass, a
        ' non-empty value here selects the branch that reuses the caller's temporary name.
        Dim sTempName As String = FileRequest.TempName
        ' Extra access bits ORed into the CreateFile call on top of m_OpenDesiredAccess. It starts
        ' empty and is widened when security, delta or hash handling needs read rights.
        Dim AddOpenAccess As AccessFlags = Nothing
        ' Deadline for ERROR_NETNAME_DELETED retries: the current HighResTimer reading plus 60000
        ' (60000000 / 1000). The retry loops below sleep and try again only while HighResTimer is
        ' still below this value.
        Dim dblStartTime As Double = HighResTimer + 60000000 / 1000

        ' Counts path-not-found retries of a write open; at most three are allowed.
        Dim NumPathNotFoundRetries As Integer = 0


        ' Saved so the Finally block can restore the log buffer size that is changed for the
        ' length of this call.
        Dim dblSavedBufferedLinesMax As Double = cSPI.cMELRADEXLog.BufferedLinesMax
        Dim IsOK As Boolean = False

        ' Every exit from here, including the early Exit Function after a failed destination lock,
        ' passes through Finally. Finally sets the return value from m_LastError.
        Try
            cSPI.cMELRADEXLog.BufferedLinesMax = ServiceBus.DefaultBufferedLinesMax

            nRet = cSPI.MELRADEXEnter(ModuleName & ".OpenFile")


            ' Releases any handle, stream or lock left from an earlier open on this instance
            ' before the counters below are reset.
            CloseFile(CopyStats)

            ' Records when this open began.
            m_TimeOfOpen = HighResTimer


            ' Per-open counters and stream state are zeroed here, so the read/write statistics
            ' gathered later cover only this file.
            m_LastError = APIErrors.Success
            m_BytesLeftInStream = 0
            m_StreamNumber = 0
            FileRequest.RecoveredFileSize = 0
            EOF = False
            m_PrimaryStream = True
            m_NumIOs = 0
            m_TotalReads = 0
            m_TotalWrites = 0
            m_TotalReadBytes = 0
            m_DataStreamBytesWritten = 0
            m_AllStreamsBytesWritten = 0
            m_SecurityStreamWritten = False

            ' Dont want to clear advanced flag once we have turned it on.
            ' appears we may have problems with reversing the caller request and can clear it back on
#Disable Warning BC42016 ' Conversion from 'Integer' to 'ZendaTec.SPIFileRequest.SPI_File_Request_Flags' is not allowed
            ' Cleared on every open, so this flag can never carry over from an earlier request.
            FileRequest.Flags = FileRequest.Flags And Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.ReuseDataFromFileOnDisk

            ' UseOverlappedIO and WasHidden are results of this open. WasHidden is set again only
            ' when a recovered temporary file is found further down.
            FileRequest.Flags = FileRequest.Flags And Not (MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseOverlappedIO Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.WasHidden)
#Enable Warning BC42016 ' Conversion from 'Integer' to 'ZendaTec.SPIFileRequest.SPI_File_Request_Flags' is not allowed

            'Need to  set the flags.
            'used to be cleared somewhere and now breaks functionality
            m_IsFtp = (FtpProperties IsNot Nothing)


            ' After a COM failure while creating delta support, m_RDCSupported is cleared in
            ' Finally, so every later open on this instance drops the RDC request here.
            If m_RDCSupported = False Then
                FileRequest.Flags = FileRequest.Flags And Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseRDC
            End If


            ' Logs the whole request as received, before this method changes any flags.
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(FileRequest.ToString, True,,,)
            End If


            ' Delta transfer needs both the caller's UseRDC flag and RDC support on this instance.
            m_DeltaSupport = ((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseRDC) <> 0) AndAlso m_RDCSupported


            'Need to check AgentVersion for this computerName, if OldDeltaCalucation (0.9.1.7), disable Deltas
            If m_DeltaSupport AndAlso ((FileRequest.FileAccess And AccessFlags.GenericWrite) <> 0) Then
                ' Minimum agent version for delta writes, compared against the originating
                ' server's AgentVersion below.
                Dim OldDeltaAgentVersion As Integer = cSPI.BytesToInt({7, 2, 7, 10}) 'This is from 0.9.1.7.07210200

                Dim cComServiceItem As ComServiceItem
                ' Looks up the service record of the computer that sent the task request.
                cComServiceItem = FileIOGlobals.g_cFileIOService.ServiceSet.FindServiceByComputerName(ParentTask.CurrentFileTaskRequest.OriginComServerName)

                ' An unknown originating server counts the same as an old one: deltas are turned
                ' off and UseRDC is cleared in the request, so the caller sees the downgrade.
                If cComServiceItem Is Nothing OrElse cComServiceItem.AgentVersion < OldDeltaAgentVersion Then
                    cSPI.cMELRADEXLog.InsertMsg("Suppressing deltas for old agent Version=" & If(cComServiceItem Is Nothing, "", cComServiceItem.FileSvcDLLVersion) & ". ", True,,,)
                    m_DeltaSupport = False
                    FileRequest.Flags = FileRequest.Flags And Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseRDC
                End If
            End If


            ' These three security modes decide below which extra access rights a backup-API open
            ' asks for, and they are passed on to the backup stream.
            m_BackupSecurity = ((FileRequest.Flags And (MELRADEXFileRequest.MELRADEX_File_Request_Flags.SpiBackup_s)) <> 0)
            m_RestoreSecurity = ((FileRequest.Flags And (MELRADEXFileRequest.MELRADEX_File_Request_Flags.SpiRestore_s)) <> 0)
            m_CopySecurity = ((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.CopySecurity) <> 0)
            m_IsArchiveSource = IsArchiveSource

            m_UseVSS = False
            ' Look for VSS override.  Override is used by zip mode to mount a zip file without locking the original.
            m_PreserveOutputFile = False
            ' m_FileRequest2 is replaced only when the request carries one. Without one, the value
            ' from an earlier open on this instance stays in place.
            If (FileRequest.FileRequest2 IsNot Nothing) Then
                m_FileRequest2 = FileRequest.FileRequest2
            End If

#Disable Warning BC42016 ' Conversion from 'Integer' to 'ZendaTec.SPIFileRequest.SPI_File_Request_Flags' is not allowed
            ' These three flags report failures of this open back to the caller, so stale values
            ' from an earlier attempt are removed before any check can set them.
            FileRequest.Flags = FileRequest.Flags And Not (MELRADEXFileRequest.MELRADEX_File_Request_Flags.VerifyFileUnchanged Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.FileCouldNotBeDeleted Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.FileAlreadyExistsWhenNotExpected)
#Enable Warning BC42016 ' Conversion from 'Integer' to 'ZendaTec.SPIFileRequest.SPI_File_Request_Flags' is not allowed


            ' The access and share descriptions are built only when logging is active, so a normal
            ' open pays nothing for them.
            Dim DebugBuffer As System.Text.StringBuilder
            If cSPI.cMELRADEXLog.LogIsActive Then
                DebugBuffer = New System.Text.StringBuilder

                DebugBuffer.AppendFormat("Open File: InternalPath={0}, m_IsFtp={1}, ThreadPriority={2}", FileRequest.FileName.InternalPath, m_IsFtp, ThreadPriority)
                DebugBuffer.Append(Environment.NewLine)

                ' Read and write each come from their own GenericRead and GenericWrite bits. With
                ' both bits set the text becomes "Read and Write"; with neither it stays empty.
                Dim sAccess As String = ""
                If FileRequest.FileAccess And AccessFlags.GenericRead Then
                    sAccess = "Read"
                    If FileRequest.FileAccess And AccessFlags.GenericWrite Then
                        sAccess = sAccess & " and Write"
                    End If
                ElseIf FileRequest.FileAccess And AccessFlags.GenericWrite Then
                    sAccess = "Write"
                End If
                DebugBuffer.AppendFormat("File Access={0} {1}", sAccess, FileRequest.FileAccess)

                Dim sShareMode As String = ""
                ' A share mode with neither Read nor Write is logged as exclusive use.
                If (FileRequest.FileShareMode And ShareFlags.Read) <> 0 Then
                    sShareMode = "Read"
                    If (FileRequest.FileShareMode And ShareFlags.Write) <> 0 Then
                        sShareMode = sShareMode & " and Write"
                    End If
                ElseIf (FileRequest.FileShareMode And ShareFlags.Write) <> 0 Then
                    sShareMode = "Write"
                Else
                    sShareMode = "Exclusive Use"
                End If

                DebugBuffer.AppendFormat(", FileShareMode={0} {1}", FileRequest.FileShareMode, sShareMode)

                DebugBuffer.Append(Environment.NewLine)

                If (m_FileRequest2 IsNot Nothing) Then
                    DebugBuffer.AppendFormat("SuperOpen Flags = {0}", m_FileRequest2.Flags.ToString)
                End If

                cSPI.cMELRADEXLog.InsertMsg(DebugBuffer.ToString, True,,,)
            End If


            ' Support for increasing the access on files in use.
            m_OpenDesiredAccess = FileRequest.FileAccess

            If m_IsFtp Then
                ' The FTP connection is obtained from the FTP properties and then connected with
                ' the source and destination server names collected below.
                m_FtpClass = MELRADEXFtp.GetFTPConnection(FtpProperties)

                Dim srcComputerName As String = ""
                Dim destComputerName As String = ""
                ' Only finished action paths count. When several match, the last finished source
                ' and the last finished destination win.
                For Each oActionPath As ActionPath In ParentTask.CurrentFileTaskRequest.ActionPaths
                    If oActionPath Is Nothing OrElse Not oActionPath.ActionResult = ActionPath.ActionResults.Finished Then Continue For
                    With oActionPath
                        If oActionPath.IsSourcePath Then
                            srcComputerName = oActionPath.ComServerName
                        Else
                            destComputerName = oActionPath.ComServerName
                        End If
                    End With
                Next
                m_FtpClass.Connect(JobState, srcComputerName, destComputerName)

                ' Need to handle the Preserve temp file name option for FTP.
                If (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseSPIRecover) <> 0 Then
                    ' Trailing backslash and slash are trimmed so the FTP class receives the
                    ' folder without a separator at the end.
                    m_FtpClass.CheckTempPathUse(FileRequest.FileName.Directory.TrimEnd("\"c).TrimEnd("/"c))

                    'If successful, Temp path will be used instead of directly within same folder as destination Path
                    If (m_FtpClass.Properties.UseTempFolder = False) Then
                        FileRequest.Flags = FileRequest.Flags And Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseSPIRecover
                    End If
                End If
            End If


            ' A read-only open with the OpenForReadShared SuperOpen flag also asks for
            ' attribute-read access.
            If ((m_OpenDesiredAccess And AccessFlags.GenericWrite) = 0) Then
                If (m_FileRequest2 IsNot Nothing) Then
                    If (m_FileRequest2.Flags And SuperOpenFlags.OpenForReadShared) Then
                        m_OpenDesiredAccess = m_OpenDesiredAccess Or AccessFlags.DesireAccessToAttributes
                    End If
                End If
            End If


            m_OpenShareMode = FileRequest.FileShareMode
            ' No security attributes are passed to CreateFile.
            m_ptrOpenSecurityAttributes = IntPtr.Zero
            m_OpenCreationDisposition = FileRequest.FileDisposition
            ' The compressed attribute is removed from the creation flags before the open.
            m_OpenFlagsAndAttributes = FileRequest.FileFlagsAttr And Not FILE_ATTRIBUTE_COMPRESSED
            m_OpenFlagsAndAttributes = m_OpenFlagsAndAttributes Or &H8000000 ' FILE_FLAG_SEQUENTIAL_SCAN


            ' Records whether the request asked for all streams; AllStreams grants it.
            m_CanWriteStreams = ((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.AllStreams) <> 0)
            If (m_FileRequest2 IsNot Nothing) Then
                ' Starts as the size of the current file. For backup reads it is replaced by the
                ' backup stream length, and Finally returns it in FileRequest.TotalFileSize.
                m_TotalFileSize = m_FileRequest2.CurFileSize  ' Assume Bytes need to be written
            End If

            ' When set, the destination is kept if the copy fails.
            m_PreserveOutputFile = ((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.PreserveDestinationOnFailure) <> 0)


            ' m_DestinationPathInfo always keeps the final target name. m_FilePathInfo is the path
            ' actually opened, which may be a temporary name set below.
            m_DestinationPathInfo = FileRequest.FileName

            'Assume for now that path passed in has no VSS references.
            m_FilePathInfo_PreVSS = FileRequest.FileName

            m_VSSSnapshotPath = String.Empty
            ' VSS can be on from the request, or switched on by the share-violation fallback
            ' further down.
            m_UseVSS = ((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseVssSnapShot) <> 0)

            ' Starts True so the share-violation fallback may switch to VSS once. It turns False
            ' after a pass that used VSS, which prevents a second VSS restart.
            Dim bVssRetried As Boolean = True


            ' This is special code to get the last error with retry access to a file that is in use.
            Do While 1 = 1
                ' Each pass of the outer loop, including a restart via LoopBottom3, begins with a
                ' clean error.
                m_LastError = APIErrors.Success

                If m_UseVSS Then
                    bVssRetried = False

                    ' The VssPathIsInUse status bit is set only while GetVssSnapshot runs and is
                    ' cleared on both success and failure.
                    ParentTask.FileCopyStatus.Flags = ParentTask.FileCopyStatus.Flags Or FileActionStatus.FileActionFlags.VssPathIsInUse

                    ' If no snapshot can be made, every loop ends here, and the result comes from
                    ' m_LastError as it stands.
                    If GetVssSnapshot(FileRequest) = False Then
                        ParentTask.FileCopyStatus.Flags = ParentTask.FileCopyStatus.Flags And (Not FileActionStatus.FileActionFlags.VssPathIsInUse)
                        Exit Do
                    End If
                    ParentTask.FileCopyStatus.Flags = ParentTask.FileCopyStatus.Flags And (Not FileActionStatus.FileActionFlags.VssPathIsInUse)
                End If


                ' With UseDeltaPath, the request's file name serves as the delta source. Otherwise
                ' the final destination does.
                If ((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseDeltaPath)) Then
                    m_DeltaPath = FileRequest.FileName

                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg($"Delta source path={m_DeltaPath.FullPath}", True)
                    End If
                Else
                    m_DeltaPath = m_DestinationPathInfo
                End If


                ' Reads, and writes that do not ask for a temporary file, open the destination
                ' directly. The request's TempName is then emptied so the caller does not rename
                ' anything afterwards.
                If ((m_OpenDesiredAccess And AccessFlags.GenericRead) <> 0 OrElse (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.CopyToTempFileName) = 0) Then
                    m_FilePathInfo = m_DestinationPathInfo  'FileRequest.FileName
                    FileRequest.TempName = String.Empty

                ElseIf (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseSPIRecover) Then
                    ' Need to handle the Preserve temp file name option for FTP.
                    m_FilePathInfo = m_DestinationPathInfo
                    ' The destination folder is checked before the temporary path below is built
                    ' inside the same root.
                    If VerifyDestinationFolder(FileRequest, CopyStats, ParentTask) = False Then Exit Do


                    ' The recovery temp file goes into the temp folder under the destination root.
                    ' For example, root "X:", folder "T" and TempName "a.tmp" give "X:\T\a.tmp".
                    sTempName = String.Format("{0}\{1}\{2}", m_DestinationPathInfo.RootPath, FileIOGlobals.SureSyncTempFolder(), FileRequest.TempName)

                    m_FilePathInfo = New MELRADEXPathInfo(sTempName, False)
                    m_FilePathInfo_PreVSS = m_FilePathInfo
                ElseIf Len(sTempName) > 0 Then
                    ' Reuses the caller's temporary name, placed in the same folder as the
                    ' destination.
                    sTempName = String.Format("{0}{1}{2}", m_DestinationPathInfo.DriveOrShare, m_DestinationPathInfo.Directory, FileRequest.TempName)

                    m_FilePathInfo = New MELRADEXPathInfo(sTempName, False)
                    m_FilePathInfo_PreVSS = m_FilePathInfo

                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg(String.Format("Temp write path={0}", m_FilePathInfo.FullPath), True)
                    End If
                Else
                    ' No name was supplied, so a fresh one is generated in the destination folder.
                    ' It is stored back into FileRequest.TempName so the caller can later find the
                    ' temporary file.
                    Dim sNewTempName As String = CreateTempFileName()

                    sTempName = String.Format("{0}{1}{2}", m_DestinationPathInfo.DriveOrShare, m_DestinationPathInfo.Directory, sNewTempName)

                    m_FilePathInfo = New MELRADEXPathInfo(sTempName, False)
                    m_FilePathInfo_PreVSS = m_FilePathInfo

                    FileRequest.TempName = sNewTempName
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg(String.Format("Temp write path={0}", m_FilePathInfo.FullPath), True)
                    End If
                End If


                Do While True
                    ' Runs again on every pass of this middle loop, including the pass after a
                    ' path-not-found retry jumps to LoopBottom2.
                    If VerifyDestinationFolder(FileRequest, CopyStats, ParentTask) = False Then
                        Exit Do
                    End If

                    If m_FileRequest2 IsNot Nothing Then

                        If ((m_FileRequest2.Flags And SuperOpenFlags.RestoreSecurityDescriptor) <> 0 OrElse
                                 (m_FileRequest2.Flags And SuperOpenFlags.BackupSecurityDescriptor) <> 0 OrElse
                                 (m_FileRequest2.Flags And SuperOpenFlags.CopySecurity) <> 0 OrElse
                                 (m_FileRequest2.Flags And SuperOpenFlags.UseDeltaPath) <> 0) Then
                            ' 0x80000000 is the Win32 GENERIC_READ bit. Security,
                            ' security-descriptor and delta modes therefore get read rights even
                            ' on a write-only open.
                            AddOpenAccess = CType(&H80000000, AccessFlags)
                        End If
                        ' This code gets the file level access from a file in use by placing it in the share list at the same time.
                        If (m_OpenDesiredAccess And AccessFlags.GenericWrite) Then
                            ' Locks the existing destination exclusively before it is overwritten.
                            ' This path needs all of the following: the current file is over
                            ' 300000 bytes and not in EFS format, Overwrite and
                            ' VerifyOverwriteFileUnchanged are set, OpenHiddenOrSystem is clear,
                            ' and the current attributes do not include ReadOnly.
                            If ((m_FileRequest2.CurFileSize > 300000) AndAlso
                                        ((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.EncryptedFileFormat) = 0) AndAlso
                                        ((m_FileRequest2.Flags And SuperOpenFlags.Overwrite) <> 0) AndAlso
                                        ((m_FileRequest2.Flags And SuperOpenFlags.OpenHiddenOrSystem) = 0) AndAlso
                                        ((m_FileRequest2.Flags And SuperOpenFlags.VerifyOverwriteFileUnchanged) <> 0) AndAlso
                                        ((m_FileRequest2.CurIOAttributes And (IO.FileAttributes.ReadOnly)) = 0)) Then

                                Dim bRetrySpecial As Boolean
                                bRetrySpecial = False
                                Do
                                    bRetrySpecial = False

                                    ' Opens the existing destination for writing with no sharing,
                                    ' so no other process can open it while the checks run. The
                                    ' handle stays in m_DestLock.
                                    m_DestLock = CreateFile(m_DestinationPathInfo.InternalPath, AccessFlags.GenericWrite, ShareFlags.None, New IntPtr, CreationFlags.ExistingOnly, FileFlagsAndAttributeFlags.NONE, IntPtr.Zero)
                                    If m_DestLock.IsInvalid Then
                                        m_LastError = CType(Marshal.GetLastWin32Error, APIErrors)
                                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"CreateFile to lock destination file failed. Error={m_LastError} {SPIStdBaseWLib.SPIBaseW.DecodeAPIError(CInt(m_LastError))}", True,,,)

                                        ' If the module does not exist on the remote LANMAN server.
                                        If m_LastError = APIErrors.ErrNetNameDeleted AndAlso
                                            HighResTimer < dblStartTime Then
                                            ' ERROR_NETNAME_DELETED is retried every 3 seconds
                                            ' until the deadline. Any other error, or a timeout,
                                            ' leaves through Exit Function; Finally then returns
                                            ' False with this error.
                                            Thread.Sleep(3000)

                                            If cSPI.cMELRADEXLog.LogIsActive Then
                                                cSPI.cMELRADEXLog.InsertMsg($"Retrying IO operation after ERROR_NETNAME_DELETED", True,,,)
                                            End If


                                            bRetrySpecial = True
                                        Else
                                            Exit Function
                                        End If
                                    End If
                                Loop While bRetrySpecial

                                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Destination file successfully locked.", True,,,)

                                ' If six is set, then we should verify that the file has not changed.
                                ' and close that file.
                                If ((m_FileRequest2.Flags And SuperOpenFlags.VerifyOverwriteFileUnchanged) = 0) OrElse m_DeltaSupport Then
                                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Verifying that locked destination file to replace is unchanged.", True,,,)
                                    ' The time check is skipped for archive sources unless IsMFT
                                    ' is set.
                                    If (Not IsArchiveSource) OrElse cSPI.IsMFT Then
                                        Dim llgh As Long = Nothing
                                        Dim llgi As Long = Nothing
                                        If VerifyFile(m_DestLock, m_DestinationPathInfo.InternalPath, VerifyCheck.CheckTime, 500000, IO.FileAttributes.ReadOnly Or IO.FileAttributes.Hidden Or IO.FileAttributes.System, llgh, llgi) = False Then
                                            ' A changed destination marks VerifyFileUnchanged,
                                            ' reports FileNotFound, releases the lock and ends the
                                            ' middle loop.
                                            FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.VerifyFileUnchanged
                                            m_LastError = APIErrors.FileNotFound
                                            m_DestLock.Close()
                                            m_DestLock = Nothing
                                            Exit Do
                                        End If
                                    End If
                                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Verified that locked destination file to replace is unchanged.", True,,,)

                                    ' After a successful check the lock is released here, before
                                    ' the destination is deleted or replaced below.
                                    m_DestLock.Close()
                                    m_DestLock = Nothing
                                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Destination file lock released.", True,,,)
                                End If

                            ElseIf ((m_FileRequest2.Flags And SuperOpenFlags.Overwrite) <> 0 AndAlso m_FileRequest2.CurFileSize > 10000000) AndAlso
                                        ((m_FileRequest2.Flags And SuperOpenFlags.SkipFileChecks) = 0) Then

                                ' If six is set, then we should verify that the file has not changed.
                                ' and close that file.
#Disable Warning BC42016 ' Conversion from 'Integer' to 'ZendaTec.SPIFileRequest.SPI_File_Request_Flags' is not allowed

                                ' On a change, the result is VerifyFileUnchanged plus
                                ' FileNotFound, the same as the locked check above.
                                If (Not IsArchiveSource) OrElse cSPI.IsMFT Then
                                    Dim llgh As Long = Nothing
                                    Dim llgi As Long = Nothing
                                    If VerifyFile(Nothing, m_DestinationPathInfo.InternalPath, VerifyCheck.CheckTime, 500000, IO.FileAttributes.ReadOnly Or IO.FileAttributes.Hidden Or IO.FileAttributes.System, llgi, llgh) = False Then
                                        FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.VerifyFileUnchanged
                                        m_LastError = APIErrors.FileNotFound
                                        Exit Do
                                    End If
                                End If
                                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Verified that destination file to replace is unchanged.", True,,,)
                            End If
#Enable Warning BC42016 ' Conversion from 'Integer' to 'ZendaTec.SPIFileRequest.SPI_File_Request_Flags' is not allowed


                            ' When the destination must be overwritten and exists, it is deleted
                            ' first. A successful delete clears both overwrite flags, so a retry
                            ' of the middle loop does not try to delete it again.
                            If ((m_FileRequest2.Flags And SuperOpenFlags.Overwrite) <> 0) AndAlso
                                        ((m_FileRequest2.Flags And SuperOpenFlags.Existing) <> 0) Then
                                Dim bIsDir As Boolean = False
                                If DeleteFile(m_DestinationPathInfo, CopyStats, bIsDir) Then
                                    m_FileRequest2.Flags = m_FileRequest2.Flags And Not (SuperOpenFlags.Overwrite Or SuperOpenFlags.VerifyOverwriteFileUnchanged)
                                Else
                                    ' For hidden or system files a failed delete because of access
                                    ' denied or a share violation is ignored, and the open goes
                                    ' on. Any other failure is reported as FileCouldNotBeDeleted
                                    ' with its error code.
                                    If ((m_FileRequest2.Flags And SuperOpenFlags.OpenHiddenOrSystem) <> 0) AndAlso (m_LastError = APIErrors.AccessDenied OrElse m_LastError = APIErrors.ShareViolation) Then
                                        m_LastError = APIErrors.Success
                                    Else
                                        FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.FileCouldNotBeDeleted
                                        FileRequest.ErrorCode = m_LastError
                                        Exit Do
                                    End If
                                End If
                            End If

                        End If

                        ' CreateNew requires that the destination not exist. GetFileAttributes
                        ' returns -1 when the path is missing, so any other value means the file
                        ' is already there and the open fails with AlreadyExists.
                        If ((m_FileRequest2.Flags And SuperOpenFlags.CreateNew) <> 0) AndAlso
                                ((m_FileRequest2.Flags And SuperOpenFlags.SkipFileChecks) = 0) Then

                            ' OpenExisting failed, fail this command
                            If WinAPIs.GetFileAttributes(m_DestinationPathInfo.InternalPath) <> -1 Then

                                FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.FileAlreadyExistsWhenNotExpected
                                m_LastError = APIErrors.AlreadyExists
                                FileRequest.ErrorCode = m_LastError

                                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Destination file exists when it should not. ", True,,,)
                                Exit Do
                            Else

                                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Verified that Destination file does not yet exist.  ", True,,,)
                            End If
                        End If
                    End If

                    'Originally, the BackupIo api would ignore the FILE_FLAG_OVERLAPPED and would change them to synchronous
                    'IO.  However there were problems where dejaopen api would fail to open a file due to sharing on either
                    'the destination or source files. So we switched to regular file IO to let windows chose whether to use
                    'the overlapped IO or not since it normally does not do any extra processing for the caller with dejaopen.


                    m_UseBackupRead = ((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseBackupReadApi) <> 0)


                    ' The backup-API modes come from the request here and are then narrowed:
                    ' writing needs write access and reading needs read access.
                    m_UseBackupWrite = ((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseBackupWriteApi) <> 0)
                    ' Sparse handling applies below only together with the backup write API.
                    m_SparseFile = ((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.SparseFile) = MELRADEXFileRequest.MELRADEX_File_Request_Flags.SparseFile)
                    m_IsEFSFileFormat = ((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.EncryptedFileFormat) = MELRADEXFileRequest.MELRADEX_File_Request_Flags.EncryptedFileFormat)
#Disable Warning BC42016 ' Conversion from 'Integer' to 'ZendaTec.SPIFileRequest.SPI_File_Request_Flags' is not allowed
                    If ((m_OpenDesiredAccess And AccessFlags.GenericWrite) = 0) Then
#Enable Warning BC42016 ' Conversion from 'Integer' to 'ZendaTec.SPIFileRequest.SPI_File_Request_Flags' is not allowed
                        m_UseBackupWrite = False
                    End If

                    If ((m_OpenDesiredAccess And AccessFlags.GenericRead) = 0) Then
                        m_UseBackupRead = False
                        ' On a write-only open with lRetry set, CreateNew makes an existing name
                        ' fail with ErrFileExists. That error is handled below by choosing another
                        ' temporary name.
                        If lRetry Then
                            m_OpenCreationDisposition = CreationFlags.CreateNew
                        End If
                    End If

                    ' Specify file is in EFS format
                    If m_IsEFSFileFormat Then
                        ' EFS-format files bypass both backup APIs and use their own stream.
                        m_UseBackupWrite = False
                        m_UseBackupRead = False
                    End If


                    ' If neither flag is on then we can use Backup Read to get the streams on the file.
                    m_UseOverlapped = (Not (m_UseBackupWrite Or m_UseBackupRead)) AndAlso (Not m_IsEFSFileFormat)


                    ' Overlapped IO is forced off regardless of the value just computed. The flag
                    ' is therefore removed from the open flags, and the branch that adds it back
                    ' does not run.
                    m_UseOverlapped = False

                    m_OpenFlagsAndAttributes = m_OpenFlagsAndAttributes And Not FILE_FLAG_OVERLAPPED

                    If m_UseOverlapped Then
                        m_OpenFlagsAndAttributes = m_OpenFlagsAndAttributes Or FILE_FLAG_OVERLAPPED
                    End If


                    ' EFS-format files are opened by SPIEFSStream, which sets m_LastError itself.
                    ' The middle loop is then left at once, so the CreateFile path and hashing are
                    ' skipped for them.
                    If m_IsEFSFileFormat Then
                        'FYI this is NOT called during restore on 12-27-2010
                        Dim objEFSStream As New SPIEFSStream
                        'Not done flag handling.
                        m_LastError = objEFSStream.OpenFile(m_FilePathInfo, m_OpenDesiredAccess)

                        m_FileStream = objEFSStream

                        cSPI.cMELRADEXLog.InsertMsg($"Stream Type={m_FileStream.GetType.ToString()}", True,,,)


                        CalculateCRC = False


                        Exit Do    ' Exit writing loop

                    End If

                    ' The FTP class opens the remote file. It also reports the size and last write
                    ' time of any recovered file into the request.
                    If m_IsFtp Then
                        m_FtpClass.OpenFile(m_FilePathInfo, m_OpenDesiredAccess, m_DestinationPathInfo, FileRequest.RecoveredFileSize, FileRequest.LastWriteTime)
                    End If

                    Do While 1 = 1
                        m_LastError = APIErrors.Success
                        ' The thread's last Win32 error is cleared before each attempt. The
                        ' success path below reads it to see whether CreateFile found an existing
                        ' file.
                        SetLastError(0)

                        ' The code below reads the content of files that may be changed on the source.
                        ' It needs to ALWAYS calculate the CRC on data being read so that it can detect if the content has changed or not.
                        ' which is done in DeltaCalculationState.uDeltaCalculationState.CRC
                        If m_DeltaSupport OrElse (FileRequest.Flags And (MELRADEXFileRequest.MELRADEX_File_Request_Flags.OptCheckTempReplaceOnError Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseSPIHash)) <> 0 Then
                            InitializeNewHash(HashProvider)
                            CalculateCRC = True

                            ' Always calculate the CRC when deltas are supported so we can verify that the file was not updated.
                            AddOpenAccess = AddOpenAccess Or CType(&H80000000, AccessFlags)
                        Else
                            CalculateCRC = False
                            ' Without hashing, any hash object from an earlier attempt is dropped.
                            m_clsHash = Nothing
                        End If


                        ' FTP opens stop here with the hash set up. No local handle or FileStream
                        ' is created for them.
                        If m_IsFtp Then Exit Do  'Finished with regular file open functions

                        If m_UseBackupRead OrElse m_UseBackupWrite Then
                            ' The Backup Read and Write APIs need FILE_FLAG_BACKUP_SEMANTICS on
                            ' the handle.
                            m_OpenFlagsAndAttributes = (m_OpenFlagsAndAttributes Or APIConstants.FILE_FLAG_BACKUP_SEMANTICS) 'Required for Backup APIs, Must see why for different Dir


                            'Enable the SECURITY flags to be set on the file if it's selected by the user
                            If m_RestoreSecurity OrElse
                               m_BackupSecurity OrElse
                               m_CopySecurity Then

                                ' Writing security through BackupWrite needs rights to set owner,
                                ' ACL, extended attributes and the system ACL, so they are added
                                ' to the access mask.
                                If m_UseBackupWrite Then
                                    ' Need these privs on writes
                                    m_OpenDesiredAccess = m_OpenDesiredAccess Or CType(AccessFlags.WriteOwner, AccessFlags) _
                                                                              Or CType(AccessFlags.WriteACL, AccessFlags) _
                                                                              Or CType(AccessFlags.WriteAttributesExtended, AccessFlags) _
                                                                              Or CType(AccessFlags.SystemSecurity, AccessFlags)
                                End If
                            End If


                            If m_BackupSecurity OrElse
                                m_CopySecurity Then
                                ' Reading security through BackupRead needs system ACL and
                                ' extended attribute read rights.
                                If m_UseBackupRead Then
                                    ' Need these privs on reads
                                    m_OpenDesiredAccess = m_OpenDesiredAccess Or
                                                            CType(AccessFlags.SystemSecurity, AccessFlags) Or
                                                            CType(AccessFlags.ReadAttributesExtended, AccessFlags)
                                End If
                            End If

                        End If

                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("CreateFile Access={0}, AddOpenAccess={1}, ShareMode={2},  DeltaSupport={3}, Disp={4}, Flags=0x{5:x}{6}Path={7}", m_OpenDesiredAccess, AddOpenAccess, m_OpenShareMode, m_DeltaSupport, m_OpenCreationDisposition, m_OpenFlagsAndAttributes, Environment.NewLine, m_FilePathInfo.InternalPath), True,,,)


                        ' The handle is opened on m_FilePathInfo, which is the destination or the
                        ' temporary name chosen above, with the working access, share mode and
                        ' flags.
                        m_FileHandle = CreateFile(m_FilePathInfo.InternalPath, CType(m_OpenDesiredAccess Or AddOpenAccess, AccessFlags), _
                                                 m_OpenShareMode, m_ptrOpenSecurityAttributes, _
                                                  m_OpenCreationDisposition, CType(m_OpenFlagsAndAttributes, FileFlagsAndAttributeFlags), FileRequest.FileHTemplate)


                        If m_FileHandle.IsInvalid Then
                            m_LastError = CType(Marshal.GetLastWin32Error, APIErrors)
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"CreateFile error={m_LastError} {SPIStdBaseWLib.SPIBaseW.DecodeAPIError(CInt(m_LastError))}", True,,,)


                            ' If the module does not exist on the remote LANMAN server.
                            If m_LastError = APIErrors.ErrNetNameDeleted AndAlso
                                HighResTimer < dblStartTime Then
                                ' The same 3 second retry as for the destination lock, limited by
                                ' the same deadline.
                                Thread.Sleep(3000)
                                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Retrying IO operation after ERROR_NETNAME_DELETED", True,,,)
                                Continue Do

                            ElseIf (m_OpenDesiredAccess And AccessFlags.GenericWrite) AndAlso
                                m_LastError = APIErrors.ErrPathNotFound AndAlso
                                NumPathNotFoundRetries < 3 Then

                                ' A write that fails with path not found waits 5 seconds and
                                ' restarts the middle loop via LoopBottom2, up to three times in
                                ' total. This lets VerifyDestinationFolder check the folder again
                                ' before the next attempt.
                                Thread.Sleep(5000)
                                NumPathNotFoundRetries += 1

                                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Retrying Open File after path not found.", True,,,)
                                GoTo LoopBottom2

                            ElseIf (lRetry AndAlso m_LastError = APIErrors.ErrFileExists) Then
                                ' The temporary name is already taken, so a new generated name in
                                ' the destination folder replaces it and CreateFile is tried
                                ' again.
                                sTempName = String.Format("{0}{1}{2}", m_DestinationPathInfo.DriveOrShare, m_DestinationPathInfo.Directory, CreateTempFileName())

                                m_FilePathInfo.FullPath = sTempName
                                m_FilePathInfo_PreVSS = m_FilePathInfo
                                Continue Do

                            ElseIf (m_FileRequest2 IsNot Nothing) AndAlso
                                   ((m_LastError = APIErrors.ShareViolation) OrElse (m_LastError = APIErrors.LockViolation)) AndAlso
                                   ((m_OpenShareMode And ShareFlags.Write) = 0) AndAlso
                                   ((m_FileRequest2.Flags And SuperOpenFlags.InUseAllowSharing) <> 0) AndAlso
                                   ((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseVssSnapShot) = 0) Then
                                ' A share or lock violation on an open that did not share write
                                ' access can be retried once with read and write sharing, if the
                                ' SuperOpen flags allow sharing in use and VSS is not already in
                                ' use. A second violation then fails, because write sharing is
                                ' already set.
                                m_OpenShareMode = m_OpenShareMode Or ShareFlags.Read Or ShareFlags.Write
                                FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseOpenNew

                                If ((m_FileRequest2.Flags And SuperOpenFlags.AllowUseVssSnapShot) <> 0) Then
                                    ' If VSS is allowed and not yet tried in this call, the outer
                                    ' loop restarts through LoopBottom3 with a snapshot instead of
                                    ' retrying with sharing.
                                    If bVssRetried Then
                                        FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseVssSnapShot
                                        m_UseVSS = True
                                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Retrying with Advanced Open File", True,,,)
                                        GoTo LoopBottom3
                                    End If
                                End If

                                'We shared before or for some reason it is loger in share mode.
                                FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseSPIHash
                                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Retrying Open File", True,,,)
                                Continue Do
                            Else
                                ' Any other error ends the attempt, and m_LastError keeps the
                                ' CreateFile error for the caller.
                                IsOK = False
                                Exit Do
                            End If

                        Else
                            If ((m_OpenDesiredAccess And AccessFlags.GenericWrite) <> 0) AndAlso ((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseSPIRecover) <> 0) Then
                                ' After a successful CreateFile, the Win32 last error is
                                ' AlreadyExists when an existing file was opened. For a recovery
                                ' write, that file's size and last write time are handed back so
                                ' the copy can resume from it.
                                m_LastError = CType(Marshal.GetLastWin32Error, APIErrors)
                                If m_LastError = APIErrors.AlreadyExists Then
                                    Dim FindInfo As BY_HANDLE_FILE_INFORMATION
                                    If GetFileInformationByHandle(m_FileHandle, FindInfo) Then
                                        FileRequest.RecoveredFileSize = MELRADEX_IntegersToLong(FindInfo.nFileSizeHigh, FindInfo.nFileSizeLow)
                                        FileRequest.LastWriteTime = FindInfo.ftLastWriteTime
                                        FileRequest.Flags = FileRequest.Flags Or (MELRADEXFileRequest.MELRADEX_File_Request_Flags.WasHidden)
                                    End If
                                End If
                            End If

                        End If

                        ' Any leftover error from the checks above is cleared, because the handle
                        ' is open.
                        m_LastError = APIErrors.Success
                        If m_FileRequest2 IsNot Nothing Then

                            ' This needs to be checked for a move operation otherwise the reads always success   
                            If ((m_OpenDesiredAccess And AccessFlags.GenericWrite) = 0 OrElse
                                (m_DestLock IsNot Nothing AndAlso Not m_DestLock.IsInvalid AndAlso
                                ((m_FileRequest2.Flags And SuperOpenFlags.SkipFileChecks) = 0))) Then

                                ' Verify the file was not changed since backup was called.
                                If Not m_UseVSS Then
                                    Dim checkFile As SafeFileHandle = m_FileHandle

                                    If m_DestLock IsNot Nothing AndAlso Not m_DestLock.IsInvalid Then
                                        ' When the destination lock is still held, it is checked
                                        ' instead of the newly opened handle.
                                        checkFile = m_DestLock
                                    End If


                                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Verifying that file is unchanged.", True,,,)
                                    If (Not IsArchiveSource) OrElse cSPI.IsMFT Then
                                        Dim llgh As Long
                                        Dim llgi As Long
                                        If VerifyFile(checkFile, m_FilePathInfo.InternalPath, VerifyCheck.CheckTime, 500000, IO.FileAttributes.ReadOnly Or IO.FileAttributes.Hidden Or IO.FileAttributes.System, llgh, llgi) = False Then
                                            FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.VerifyFileUnchanged
                                            ' The error from VerifyFile is saved across CloseFile
                                            ' and then restored, so the caller gets the
                                            ' verification error and not whatever CloseFile leaves
                                            ' behind.
                                            Dim tempError As APIErrors = m_LastError

                                            CloseFile(CopyStats, ((m_OpenDesiredAccess And AccessFlags.GenericRead) = 0))
                                            m_LastError = tempError
                                            Exit Do
                                        End If
                                    End If


                                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Verified that file is unchanged.", True,,,)
                                End If
                            End If
                        End If

                        ' Enable IOPriority for Vista Priority DWORD Pri 2 = low,  1 = Very low.
                        If cSPI.SPI_IsVista AndAlso ThreadPriority <= Threading.ThreadPriority.Normal Then
                            Dim UsePri As New FILE_IO_PRIORITY_HINT_INFO
                            UsePri.PriorityHint = PRIORITY_HINT.IoPriorityHintVeryLow
                            If ThreadPriority = Threading.ThreadPriority.Normal Then
                                UsePri.PriorityHint = PRIORITY_HINT.IoPriorityHintLow
                            End If

                            If SetFileInformationByHandle(m_FileHandle,
                                                          FILE_INFO_BY_HANDLE_CLASS.FileIoPriorityHintInfo,
                                                          UsePri,
                                                          Marshal.SizeOf(UsePri)) = False Then
                                Dim pError = CType(Marshal.GetLastWin32Error, APIErrors)

                                If cSPI.cMELRADEXLog.LogIsActive Then
                                    cSPI.cMELRADEXLog.InsertMsg($"SetFileInformationByHandle Error={pError} 0x{pError:x} {SPIStdBaseWLib.SPIBaseW.DecodeAPIError(pError)}", True,,,)
                                End If
                            End If


                        End If


                        Dim nReturned As Integer = 0
                        ' Flag the file as sparse if option selected by user.
                        ' Only used with BachupWrite streams.
                        If m_SparseFile AndAlso m_UseBackupWrite Then
                            ' The file is marked sparse before any BackupWrite data arrives. If
                            ' this fails, the open ends with the DeviceIoControl error.
                            If DeviceIoControl(m_FileHandle, EIOControlCode.FSCTL_SET_SPARSE, IntPtr.Zero, 0, IntPtr.Zero, 0, nReturned, IntPtr.Zero) = False Then
                                m_LastError = CType(Marshal.GetLastWin32Error, APIErrors)
                                Exit Do
                            End If
                        End If

                        ' The .NET FileAccess is built from the Win32 access bits; a mask with
                        ' both generic bits gives ReadWrite.
                        Dim FileAccess As System.IO.FileAccess = CType(0, Global.System.IO.FileAccess)
                        If (m_OpenDesiredAccess And AccessFlags.GenericWrite) Then
                            FileAccess = FileAccess Or Global.System.IO.FileAccess.Write
                        End If
                        If (m_OpenDesiredAccess And AccessFlags.GenericRead) Then
                            FileAccess = FileAccess Or Global.System.IO.FileAccess.Read
                        End If


                        If m_UseBackupRead OrElse m_UseBackupWrite Then
                            ' The backup stream wraps the open handle and receives the security
                            ' modes and the encrypted-format flag. It also receives the restore
                            ' flag from the caller.
                            Dim objBackupStream As New MELRADEXBackupStream(m_FileHandle, (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.OptCheckTempReplaceOnError) <> 0, m_CopySecurity, m_BackupSecurity, m_RestoreSecurity, False, (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.EncryptedFileFormat) <> 0, FileAccess, TraceLogId, IsRestoreCopyAction)
                            ' Fail for read case, but may be Disk is full, for now, assume write and device to spool on remote machine until data written or error encountered
                            If (m_OpenDesiredAccess And AccessFlags.GenericWrite) = 0 Then
                                ' For reads, the stream count is reported to the caller.
                                FileRequest.NumStreams = objBackupStream.NumberOfStreams
                                ' Zero streams means BackupRead found nothing to return, so backup
                                ' read is turned off for the retry. A reparse point, unless
                                ' LastError is 50, closes the handle and reopens it as a plain
                                ' FileStream. Any other non-zero error does the same and also sets
                                ' OpenedWithoutBackupReadApi.
                                If objBackupStream.NumberOfStreams = 0 Then
                                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"No streams to process were returned. ", True,,,)
                                    m_UseBackupRead = False

                                    If objBackupStream.LastError <> 50 AndAlso
                                          objBackupStream.ReparsePointFound Then

                                        objBackupStream.Dispose()
                                        m_FileHandle.Close()
                                        m_FileHandle = Nothing

                                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"ReparsePointFound=True. Retrying without BackupRead. ", True,,,)
                                        Continue Do

                                    ElseIf objBackupStream.LastError <> 0 Then
                                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Retrying without BackupRead. ", True,,,)


                                        FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.OpenedWithoutBackupReadApi
                                        objBackupStream.Dispose()
                                        m_FileHandle.Close()
                                        m_FileHandle = Nothing
                                        Continue Do

                                    End If
                                End If

                                ' Reached when streams were found, or when there were none without
                                ' an error.
                                FileRequest.HasNonDataStreams = objBackupStream.HasNonDataStreams
                                If FileRequest.FileRequest2 IsNot Nothing Then
                                    m_TotalFileSize = objBackupStream.Length
                                End If

                                ' A file with only its single data stream needs no backup stream,
                                ' so a plain FileStream is used instead and the backup stream is
                                ' disposed.
                                If objBackupStream.NumberOfStreams = 1 AndAlso Not objBackupStream.HasNonDataStreams Then
                                    m_UseBackupRead = False
                                    objBackupStream.Dispose()
                                Else
                                    m_FileStream = objBackupStream
                                    cSPI.cMELRADEXLog.InsertMsg($"Stream Type={m_FileStream.GetType.ToString()}", True,,,)
                                End If
                            Else
                                ' For writes, the backup stream is always kept, whatever the
                                ' stream count.
                                m_FileStream = objBackupStream
                                cSPI.cMELRADEXLog.InsertMsg($"Stream Type={m_FileStream.GetType.ToString()}", True,,,)

                            End If

                        End If


                        If (m_UseBackupRead = False AndAlso m_UseBackupWrite = False) AndAlso
                                (Not m_IsEFSFileFormat) Then
                            ' The plain stream owns m_FileHandle and uses a 64 KiB buffer. Its
                            ' async mode follows the overlapped flag, which is currently always
                            ' off.
                            m_FileStream = New FileStream(m_FileHandle, FileAccess, 65536, (m_OpenFlagsAndAttributes And FILE_FLAG_OVERLAPPED) <> 0)
                            cSPI.cMELRADEXLog.InsertMsg($"Stream Type={m_FileStream.GetType.ToString()}", True,,,)
                        End If

                        ' The inner loop ends after one successful pass; retries leave earlier
                        ' through Continue Do.
                        Exit Do
                    Loop

                    ' Leaving the inner loop, for success or an error, also leaves the middle
                    ' loop. Only GoTo LoopBottom2 repeats it.
                    Exit Do
LoopBottom2:
                Loop

                ' Likewise, the outer loop repeats only through GoTo LoopBottom3.
                Exit Do
LoopBottom3:
            Loop

            Exit Function


        Catch ex As Azure.RequestFailedException
            ' Errors are passed up only while the instance is not disposed. After disposal the
            ' exception is swallowed, and Finally returns the result from m_LastError.
            If disposedValue = False Then

                SPI_AssertErrAttach(ex)
                Dim siEX As MELRADEXException = cSPI.MELRADEXErr_LastException
                ' When extra Azure details can be added to the logged exception, that exception is
                ' thrown in place of the original.
                If AddAzureStorageExceptionData(ex, siEX) Then
                    Throw siEX
                Else
                    Throw
                End If
            End If
        Catch ex As Exception
            If disposedValue = False Then

                SPI_AssertErrAttach(ex)
                Throw
            End If

        Finally
            ' The backup, EFS and hash flags are rewritten to show the mode actually used, which
            ' may differ from what the caller asked for after the fallbacks above.
            FileRequest.Flags = FileRequest.Flags And Not (MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseBackupReadApi Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseBackupWriteApi Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.EncryptedFileFormat)
            If m_UseBackupRead Then FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseBackupReadApi
            If m_UseBackupWrite Then FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseBackupWriteApi
            If m_IsEFSFileFormat Then FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.EncryptedFileFormat
            If Not CalculateCRC Then FileRequest.Flags = FileRequest.Flags And Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseSPIHash


            ' The share mode may have been widened by the share-violation retry, and the caller
            ' sees the final value.
            FileRequest.FileShareMode = m_OpenShareMode
            FileRequest.TotalFileSize = m_TotalFileSize

            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg($"UseOverlapped={m_UseOverlapped}, UseBackupRead={m_UseBackupRead}, UseBackupWrite={m_UseBackupWrite}, IsEFSFileFormat={m_IsEFSFileFormat}", True,,,)
            End If
            cSPI.cMELRADEXLog.InsertMsg($"m_LastError={m_LastError}", True,,,)
            ' Delta support and preallocation are set up only after a successful open.
            If m_LastError = APIErrors.Success Then
                If m_DeltaSupport Then
                    Try
                        ' For writes, the delta engine is opened on the delta source path. A delta
                        ' path in the request that has a file name overrides the one chosen during
                        ' the open.
                        m_MELRADEXDelta = New MELRADEXDelta(Me, TraceLogId, ParentTask.DataBlockSize)
                        If ((m_OpenDesiredAccess And AccessFlags.GenericWrite) <> 0) Then
                            Dim sDeltaPath As String = DeltaPath.InternalPath
                            If Not String.IsNullOrEmpty(FileRequest.DeltaPath.FileName) Then
                                sDeltaPath = FileRequest.DeltaPath.InternalPath
                            End If

                            ' If the delta engine cannot open, UseRDC is cleared for this request
                            ' and the copy continues without deltas.
                            If Not m_MELRADEXDelta.Open(sDeltaPath, CopyStats, HashProvider) Then
                                FileRequest.Flags = FileRequest.Flags And Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseRDC
                                m_MELRADEXDelta.Dispose()
                                m_MELRADEXDelta = Nothing
                                m_DeltaSupport = False
                            End If
                        End If
                    Catch ex As System.Runtime.InteropServices.COMException

                        m_LastException = New MELRADEXException(cSPI, ex, 0, SPI_Msg(4936) & SPI_Msg(4937), MELRADEXBase.EventSeverity.ssEvSevWarning, MELRADEXBase.EventCategory.ssEvCatServer)
                        FileRequest.Flags = FileRequest.Flags And Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseRDC


                        If m_MELRADEXDelta IsNot Nothing Then
                            m_MELRADEXDelta.Dispose()
                            m_MELRADEXDelta = Nothing
                        End If
                        ' A COM failure also clears m_RDCSupported, so later opens on this
                        ' instance no longer try deltas. Other exceptions disable deltas for this
                        ' open only. In both cases the exception is kept as a warning in
                        ' m_LastException and is not thrown.
                        m_RDCSupported = False
                        m_DeltaSupport = False
                    Catch ex As Exception
                        m_LastException = New MELRADEXException(cSPI, ex, 0, SPI_Msg(4938) & SPI_Msg(4937), MELRADEXBase.EventSeverity.ssEvSevWarning, MELRADEXBase.EventCategory.ssEvCatServer)
                        FileRequest.Flags = FileRequest.Flags And Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseRDC
                        If m_MELRADEXDelta IsNot Nothing Then
                            m_MELRADEXDelta.Dispose()
                            m_MELRADEXDelta = Nothing
                        End If
                        m_DeltaSupport = False
                    End Try
                End If


                ' Use SetFilePointerEx and SetEndofFile ONLY on large writes, so we reduce the number of small block overwrites to NetApp systems.
                If (m_FileRequest2 IsNot Nothing) AndAlso
                    (Not m_IsFtp) AndAlso
                    ((m_OpenDesiredAccess And AccessFlags.GenericWrite) <> 0) AndAlso
                    (m_FileRequest2.NewFileSize > 500000) AndAlso
                    (Not m_UseBackupWrite) AndAlso
                    (Not m_IsEFSFileFormat) AndAlso
                    ((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseSPIRecover) = 0) Then
                    Dim lPos As Long
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("Setting EOF for large file. Flags={0}", FileRequest.Flags), True,,,)


                    Dim bResult As Boolean = SetFilePointerEx(m_FileHandle, m_FileRequest2.NewFileSize, lPos, SeekOrigin.Begin)
                    If bResult Then
                        bResult = SetEndOfFile(m_FileHandle)
                        If bResult Then bResult = SetFilePointerEx(m_FileHandle, 0, lPos, SeekOrigin.Begin)
                    End If
                    ' A failure in any of the three calls closes the file and reports the Win32
                    ' error; the preallocation is not retried.
                    If bResult = False Then
                        Dim lError As APIErrors = CType(Marshal.GetLastWin32Error(), APIErrors)
                        CloseFile(CopyStats, True)
                        m_LastError = lError
                    End If
                End If
            End If
            FileRequest.ErrorCode = m_LastError


            ' The return value depends only on m_LastError, so the FTP and EFS paths and the early
            ' Exit Function paths report the same way as a normal open.
            OpenFile = (m_LastError = APIErrors.Success)

            cSPI.MELRADEXExit(nRet)


            ' Restores the log buffer size saved at the start, even when an exception is passing
            ' through.
            cSPI.cMELRADEXLog.BufferedLinesMax = dblSavedBufferedLinesMax
        End Try

    End Function

#End Region

#Region "Close File"
#End Region

#End Region

End Class
