' Completes a file operation for a FileIOItem once its data has been moved, and later reports what
' was written. CloseSuccess first disposes the delta object and handles the cases where there is
' nothing local to close. It then splits on how the item was opened: without GENERIC_WRITE it only
' preserves the source's last access time and clears its archive bit. A write instead goes through
' CloseFile, a rename of m_FilePathInfo onto m_DestinationPathInfo, and then security, date,
' compression, time and attribute updates on the destination. Each step records failures in the
' shared m_LastError, often with RequestInfo.EventCategory, and the Finally block turns
' m_LastError into RequestInfo.ErrorCode and the Boolean result.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles
Imports System.Security.AccessControl

Partial Friend Class FileIOItem
  Implements IDisposable

  Const MAXIMUM_REPARSE_DATA_BUFFER_SIZE As Integer = 16384

  ''' <summary>
  ''' Handle held on the destination file. CloseSuccess closes it and sets it to Nothing before an
  ''' overwriting rename, because the rename would otherwise meet the file still held open.
  ''' </summary>
  Private m_DestLock As SafeFileHandle

  ''' <summary>
  ''' HighResTimer reading for when the item was opened. CloseSuccess subtracts it from the current
  ''' reading to decide whether Always_Replace is kept.
  ''' </summary>
  Private m_TimeOfOpen As Double
  ''' <summary>
  ''' Running count of data stream bytes. GetStatistics reports it as RequestInfo.cbDataStream.
  ''' </summary>
  Private m_DataStreamBytesWritten As Long

  'Cloud destination/source items/properties
  '-----------------------------------------------------

  ' To detect redundant calls

  Private Function CloseSuccess(RequestInfo As ZendaTec.MELRADEXFileUtility,
                                CopyStats As ZendaTec.CopyStats,
                                BackupFolderPath As VelvaTec.MELRADEXPathInfo,
                                ActnPath As ZendaTec.ActionPath,
                                FileTask As ZendaTec.FileTaskRequest) As Boolean

    ' The function's result is not this initial value. The Finally block always recomputes bRC as
    ' m_LastError = 0, including on the early GoTo and Exit Try paths, so callers see True only
    ' when no step left an error code behind.
    Dim bRC As Boolean
    Dim lVal As Integer = 0
    Dim bSetCompression As Boolean = False
    ' The log's buffered line limit is saved here and set to the service default for the duration
    ' of the call. The Finally block puts the saved value back, so a caller's setting survives
    ' both errors and early exits.
    Dim SaveMaxLines As Integer = SPICommonSource.cSPI.cMELRADEXLog.BufferedLinesMax

    Dim BooleanStatus As Boolean
    Dim bNameCollision As Boolean
    Dim bInternalError As Boolean
    Dim bDeleted As Boolean

    bRC = False
    Try
      SPICommonSource.cSPI.cMELRADEXLog.BufferedLinesMax = RalveTec.ServiceBus.DefaultBufferedLinesMax
      ' The token returned by MELRADEXEnter is handed back to MELRADEXExit in the Finally block,
      ' which pairs the two on every path out.
      lVal = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & ".CloseSuccess")
      If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(RequestInfo.ToString & Environment.NewLine & ActnPath.ToString, True, True)
      ' True when the item was opened without GENERIC_WRITE. That read-only case skips the
      ' compression choice and the rename, and only restores source metadata after CloseFile.
      BooleanStatus = (m_OpenDesiredAccess And ElvaVo.MELRADEXEnums.AccessFlags.GENERIC_WRITE) = 0

      'Should get away from use of both encryption methods but need to address restore need first.
      If m_MELRADEXDelta IsNot Nothing Then
        ' The delta object is released before any of the early exits below. This way the EFS and
        ' handle-less paths also drop it.
        m_MELRADEXDelta.Dispose()
        m_MELRADEXDelta = Nothing
      End If

      'For an EFS file without a stream, just complete the operation and exit
      '-------------------------------------------------------------------------------------------
      If m_IsEFSFileFormat Then
        ' An EFS-format item with no m_FileStream has nothing to flush or rename. The GoTo leaves
        ' the Try block, so Finally still runs and overrides the True just set with the
        ' m_LastError test.
        If m_FileStream Is Nothing Then
          bRC = True
          GoTo CloseDoneExit
        End If
      ElseIf (m_FileHandle Is Nothing OrElse m_FileHandle.IsInvalid) AndAlso ActnPath.StorageType <> ZendaTec.MELRADEXFileRequest.MELRADEX_File_Storage_Types.AZURE_BLOB AndAlso
         (ActnPath.StorageType <> ZendaTec.MELRADEXFileRequest.MELRADEX_File_Storage_Types.AMAZON_S3_OBJECT) Then
        'If there is no file handle, then I *believe* the file is empty and oit was not open for write. If the object is locked for update
        'such as for a Package.update (preventing open for write) then we detect that here.

        'With the introduction of cloud services and BLOB version 2.0, this logic needs to be rethought. In particular, regarding file handles.
        'Like Azure, S3 can be BLOBS without handles. The early StorageSysInfo had a Net handle which was a class for handle. Now, these are strings.
        'S3 is file object (my name) or BLOB. The BLOB has a handle of the object name. The filenameurl is the full BLOB FilePath.
        If (m_AmazonS3Services IsNot Nothing) Then
          ' Applies when the item has no usable local handle and the storage type is neither Azure
          ' Blob nor S3. If an S3 services object still exists and is mid multipart upload or
          ' writing to a memory stream, S3WriteComplete finishes it and the stream reference is
          ' dropped. No rename or metadata step follows.
          If m_AmazonS3Services.IsMultiPartUpload OrElse
             m_AmazonS3Services.WriteToMemoryStream Then
            m_AmazonS3Services.S3WriteComplete()
            m_FileStream = Nothing
          End If
        End If
        ' Exit Try skips straight to Finally, so the returned value again comes from m_LastError
        ' rather than from this assignment.
        bRC = True
        Exit Try
      End If

      ' Read-only opens jump past the compression decision, since bSetCompression is only acted on
      ' along the write path.
      If BooleanStatus Then
        GoTo CheckTimeSet
      End If

      'Set or clear Compress flag after opening
      If (m_FileRequest2.Flags And ZendaTec.MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.MELRADEX_COPY_COMPRESSION) <> 0 Then
        ' Only the first matching flag in this chain takes effect. For example, if both
        ' SET_COMPRESSED and CLEAR_COMPRESSED are set, the Compressed bit is added and the clear
        ' is ignored. COPY_COMPRESSION sets bSetCompression but leaves NewIOAttributes as it is,
        ' so compression then follows whatever the attributes already say.
        bSetCompression = True
      ElseIf (m_FileRequest2.Flags And ZendaTec.MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.MELRADEX_SET_COMPRESSED) <> 0 Then
        m_FileRequest2.NewIOAttributes = m_FileRequest2.NewIOAttributes Or IO.FileAttributes.Compressed
        bSetCompression = True
      ElseIf (m_FileRequest2.Flags And ZendaTec.MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.MELRADEX_BYPASS_COMPRESSION) <> 0 Then
        bSetCompression = False
      ElseIf (m_FileRequest2.Flags And ZendaTec.MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.MELRADEX_CLEAR_COMPRESSED) <> 0 Then
        m_FileRequest2.NewIOAttributes = m_FileRequest2.NewIOAttributes And Not IO.FileAttributes.Compressed
        bSetCompression = True
      End If
CheckTimeSet:
      ' Last access time is preserved only for a read-only, non-EFS, non-VSS open whose handle has
      ' FILE_WRITE_ATTRIBUTES. Otherwise the path-based SetFileTimes further down is the fallback.
      If (m_FileRequest2.Flags And ZendaTec.MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.MELRADEX_SET_ACCESS_TIME) <> 0 Then
        If BooleanStatus AndAlso
           Not m_IsEFSFileFormat AndAlso
           Not m_UseVSS AndAlso
           ((m_OpenDesiredAccess And ElvaVo.MELRADEXEnums.AccessFlags.FILE_WRITE_ATTRIBUTES) <> 0) Then
          ' In SetFileTime, a FILETIME with both halves set to -1 (all bits on) stops later
          ' operations on this handle from updating the last access time. The zeroed FILETIMEs
          ' passed for creation and write time leave those times unchanged.
          Dim ctTime As New ComTypes.FILETIME
          ctTime.dwHighDateTime = -1
          ctTime.dwLowDateTime = -1
          If ElvaVo.WinAPIs.SetFileTime(m_FileHandle, New ComTypes.FILETIME, ctTime, New ComTypes.FILETIME) Then
            If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("SetFileTime success on source file to preserve Last Access Time", True, True)
          Else
            If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
              Dim ErrorNumber As Integer = Marshal.GetLastWin32Error
              SPICommonSource.cSPI.cMELRADEXLog.InsertMsg($"SetFileTime failed to preserve Last Access Time. Error=0x{ErrorNumber:x} {SPIStdBaseWLib.SPIBaseW.DecodeAPIError(ErrorNumber)}", True, True)
            End If
          End If
        End If
      End If

      ' Cleared here so the close, rename and metadata steps below report only their own errors.
      ' Earlier exits return whatever m_LastError already held.
      m_LastError = 0

      'Close the file
      '-----------------------------------------------------------------------------------
      If ActnPath.StorageType = ZendaTec.MELRADEXFileRequest.MELRADEX_File_Storage_Types.AZURE_BLOB Then
        ' Cloud items are closed by their own routines and skip all the local rename and metadata
        ' work in the Else branch.
        CloseAzureBlob(m_IsArchiveSource, RequestInfo, CopyStats, FileTask, ActnPath, False)

      ElseIf ActnPath.StorageType = ZendaTec.MELRADEXFileRequest.MELRADEX_File_Storage_Types.AMAZON_S3_OBJECT Then
        CloseAmazon(m_IsArchiveSource, RequestInfo, CopyStats, FileTask, ActnPath, False)

      'A local file is managed here.
      Else
        ' When KEEP_FILE_OPEN is set or CloseFile reports an error, the method leaves immediately.
        ' Nothing is renamed and no metadata is changed.
        CloseFile(CopyStats, ((RequestInfo.Flags And ZendaTec.MELRADEXFileUtility.MELRADEXFileIOFlags.KEEP_FILE_OPEN) <> 0), Nothing)
        If m_LastError <> 0 OrElse
           (RequestInfo.Flags And ZendaTec.MELRADEXFileUtility.MELRADEXFileIOFlags.KEEP_FILE_OPEN) <> 0 Then Exit Try

        ' Source-side finish: only the archive bit and the access time are touched, then Exit Try
        ' ends the method. A failed SetFileAttributes sets m_LastError and so makes the result
        ' False.
        If BooleanStatus Then
          If ((m_FileRequest2.Flags And ZendaTec.MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.MELRADEX_CLEAR_ARCHIVE) <> 0) AndAlso
             ((m_FileRequest2.CurIOAttributes And IO.FileAttributes.Archive) <> 0) Then
            If Not ElvaVo.WinAPIs.SetFileAttributes(m_FilePathInfo.InternalPath(False), m_FileRequest2.CurIOAttributes And Not IO.FileAttributes.Archive) Then
              m_LastError = Marshal.GetLastWin32Error()
              RequestInfo.EventCategory = LandaRia.MELRADEXBase.EventCategory.SetFileAttributes
              If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("SetFileAttributes failed. Error={0} {1}", m_LastError, SPIStdBaseWLib.SPIBaseW.DecodeAPIError(m_LastError)), True, True)
            Else
              If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("SetFileAttributes cleared Archive attribute on source", True, True)
            End If
          End If
          ' When the handle lacked FILE_WRITE_ATTRIBUTES, the earlier handle-based access time
          ' step was skipped. The access time is therefore set by path here, provided a nonzero
          ' NewLastAccessTime was requested. The returned error code is not checked.
          If (m_OpenDesiredAccess And ElvaVo.MELRADEXEnums.AccessFlags.FILE_WRITE_ATTRIBUTES) = 0 AndAlso
             (m_FileRequest2.Flags And ZendaTec.MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.MELRADEX_SET_ACCESS_TIME) <> 0 AndAlso
             m_FileRequest2.NewLastAccessTime <> 0 Then
            SetFileTimes(m_FilePathInfo, m_FileRequest2)
          End If
          Exit Try
        End If

        'At this point in the code the target file DOs exist and 
        'the source file is now closed.
        'And we are ready to process the changes.
        '---------------------------------------------------------
        Dim DirAttributes As IO.FileAttributes
        ' The NotContentIndexed bit of the new attributes is replaced by the parent directory's
        ' bit, except at the root directory. For example, if the parent has NotContentIndexed and
        ' NewIOAttributes lacks it, the bit is added; if the parent lacks it, the bit is removed.
        If ((m_FileRequest2.Flags And ZendaTec.MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.MELRADEX_SETDESTROOTCOMPRESSED) <> 0) AndAlso
           (m_FilePathInfo.Directory <> "\") Then
          DirAttributes = CType(ElvaVo.WinAPIs.GetFileAttributes(SPICommonSource.cSPI.MELRADEX_GetDirFromPath(m_FilePathInfo.InternalPath(False))), IO.FileAttributes)
          m_FileRequest2.NewIOAttributes = (m_FileRequest2.NewIOAttributes And Not IO.FileAttributes.NotContentIndexed) Or (DirAttributes And IO.FileAttributes.NotContentIndexed)
        End If

        'Determine if we what move options to specify on file create whether temp or dest
        '---------------------------------------------------------------------
        If CBool(m_FileRequest2.Flags And ZendaTec.MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.MELRADEX_Overwrite_Always) AndAlso
           ActnPath.StorageType <> ZendaTec.MELRADEXFileRequest.MELRADEX_File_Storage_Types.AZURE_BLOB AndAlso
           ActnPath.StorageType <> ZendaTec.MELRADEXFileRequest.MELRADEX_File_Storage_Types.AMAZON_S3_OBJECT Then
          ' Always_Replace is dropped once more than 5000.0 HighResTimer units have passed since
          ' m_TimeOfOpen. Without that flag, the existence check below runs whenever no
          ' destination lock is held.
          If SPIStdBaseWLib.SPIBaseW.HighResTimer() - m_TimeOfOpen > 5000.0R Then m_FileRequest2.Flags = m_FileRequest2.Flags And Not ZendaTec.MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.MELRADEX_Always_Replace

          'With the lock flag, we must release BEFORE any other actions which may have a try to protect it from the errors.
          'If skip if newer is on,we will restore the destination lock created here.
          '--------------------------------------------------------------------------------------------------------------------
          If (m_DestLock IsNot Nothing) AndAlso Not m_DestLock.IsInvalid Then
            m_DestLock.Close()
            m_DestLock = Nothing
            If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Closed lock on file to replace", True, True)
          Else
            If (m_FileRequest2.Flags And ZendaTec.MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.MELRADEX_Always_Replace) = 0 Then
              If Not VerifyFile(Nothing, m_DestinationPathInfo.InternalPath(False), 4, 500000, IO.FileAttributes.ReadOnly Or IO.FileAttributes.Hidden, 0, 0) Then
                ' On MFT a missing destination is accepted and the error is cleared. Any other
                ' VerifyFile error ends the method, and ERROR_INVALID_DATA is tagged as
                ' VerifyFileExists. Off MFT every VerifyFile failure ends the method, with
                ' not-found and invalid-data tagged.
                If SPICommonSource.cSPI.IsMFT Then
                  If m_LastError <> ElvaVo.WinAPIs.APIErrors.ERROR_FILE_NOT_FOUND Then
                    If m_LastError = ElvaVo.WinAPIs.APIErrors.ERROR_INVALID_DATA Then RequestInfo.EventCategory = LandaRia.MELRADEXBase.EventCategory.VerifyFileExists
                    Exit Try
                  Else
                    m_LastError = 0
                  End If
                Else
                  If m_LastError = ElvaVo.WinAPIs.APIErrors.ERROR_FILE_NOT_FOUND OrElse
                   m_LastError = ElvaVo.WinAPIs.APIErrors.ERROR_INVALID_DATA Then RequestInfo.EventCategory = LandaRia.MELRADEXBase.EventCategory.VerifyFileExists
                  Exit Try
                End If
              End If
            End If
          End If

          ' SecInfo asks for whichever of owner, DACL and SACL the request does not supply itself.
          ' For example, a request SecInfo of DACL only leaves owner and SACL to be read from the
          ' existing destination and written onto m_FilePathInfo. Failures only set EventCategory,
          ' so they do not stop the rename.
          If (m_FileRequest2.Flags And ZendaTec.MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.MELRADEX_SET_SECURITY) <> 0 Then
            'World wide code restore
            '-------------------------------------------------------------------------------------------------------------------------------
            Dim SecurityDescriptor As New ZendaTec.MELRADEXSecurityDescriptor With {
              .Flags = m_FileRequest2.SecFlags,
              .NetType = m_FileRequest2.NetType,
              .SecInfo = (ElvaVo.WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION Or
                          ElvaVo.WinAPIs.SECURITY_INFORMATION.DACL_SECURITY_INFORMATION Or
                          ElvaVo.WinAPIs.SECURITY_INFORMATION.SACL_SECURITY_INFORMATION) And Not m_FileRequest2.SecInfo,
              .FilePath = m_DestinationPathInfo
            }

            'Need to know if the dest file is an archive extract. And if so, maybe you do.
            Dim IsAnArchive As Boolean = False
            ' Extract items whose name maps to SPISEC or TAPE_AS_TAR are treated as archives. The
            ' flag is passed to both security calls below.
            If (RequestInfo.Flags And ZendaTec.MELRADEXFileUtility.MELRADEXFileIOFlags.SPECIAL_FILE_NAME_EXTRACT) <> 0 Then
              Dim ArchiveType As ElvaVo.MELRADEXEnums.ArchInternalTypes = ArchiveExtractType(m_DestinationPathInfo.FileNameAndExt)
              If (ArchiveType = ElvaVo.MELRADEXEnums.ArchInternalTypes.SPISEC) OrElse
                 (ArchiveType = ElvaVo.MELRADEXEnums.ArchInternalTypes.TAPE_AS_TAR) Then IsAnArchive = True
            End If

            If GetSecurityDescriptor(SecurityDescriptor, IsAnArchive, False) Then
              If Not SetSecurityDescriptor(SecurityDescriptor, IsAnArchive, False, m_FilePathInfo) Then
                RequestInfo.EventCategory = LandaRia.MELRADEXBase.EventCategory.CopyFileSecurity
              End If
            Else
              RequestInfo.EventCategory = LandaRia.MELRADEXBase.EventCategory.CopyFileSecurity
            End If
          End If

          ' The ReadOnly bit is cleared on the destination so a replacing rename is not refused.
          ' CurIOAttributes is updated only when SetFileAttributes succeeds, and a failure is
          ' logged without setting m_LastError.
          If (m_FileRequest2.CurIOAttributes And IO.FileAttributes.ReadOnly) <> 0 Then
            Dim NewAttr As IO.FileAttributes = m_FileRequest2.CurIOAttributes And Not IO.FileAttributes.ReadOnly
            If ElvaVo.WinAPIs.SetFileAttributes(Me.m_DestinationPathInfo.InternalPath(False), NewAttr) Then
              m_FileRequest2.CurIOAttributes = NewAttr
              If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("SetFileAttributes successfully reset Read-Only on destination.", True, True)
            Else
              If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
                Dim ErrorNumber As Integer = Marshal.GetLastWin32Error
                SPICommonSource.cSPI.cMELRADEXLog.InsertMsg($"SetFileAttributes failed on Read-Only reset. Error=0x{ErrorNumber:x} {SPIStdBaseWLib.SPIBaseW.DecodeAPIError(ErrorNumber)}", True, True)
              End If
            End If
          End If
        End If

        Dim MoveFileOptions As ElvaVo.WinAPIs.MoveFileOptions = 0
        ' Without Overwrite_Always the rename uses no options, so an existing destination is not
        ' replaced.
        If (m_FileRequest2.Flags And ZendaTec.MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.MELRADEX_Overwrite_Always) <> 0 Then MoveFileOptions = ElvaVo.WinAPIs.MoveFileOptions.MOVEFILE_REPLACE_EXISTING

        ' RenameFile moves the written file onto the destination. bNameCollision and
        ' bInternalError are set by RenameFile and read after both the first attempt and any
        ' retry.
        If Not RenameFile(m_FilePathInfo, m_DestinationPathInfo, MoveFileOptions, False, False, CopyStats, BackupFolderPath,
                          ActnPath.FRN, bNameCollision, ActnPath.SuperOpenParams.BkupFileCreateDate, bInternalError) Then

          'If the open file error, then try force close on destination.
          If (m_FileRequest2.Flags And ZendaTec.MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.MELRADEX_Force_Close) <> 0 Then
            ' Force-close retry runs only for access-denied or sharing-violation errors. Open
            ' handles on the destination are closed through an empty server name, ReadOnly is
            ' cleared again, and the rename is repeated. If the force close itself fails, its
            ' ErrorCode becomes m_LastError and the method ends.
            If (m_LastError = ElvaVo.WinAPIs.APIErrors.ERROR_ACCESS_DENIED) OrElse
               (m_LastError = ElvaVo.WinAPIs.APIErrors.ERROR_SHARING_VIOLATION) Then
              Dim LclServerInfo As New MELRADEXServerInfo With {.ServerName = ""}
              Dim ForceClose As New VelvaTec.MELRADEXForceClose With {
               .ErrorCode = 0,
               .FilesClosed = 0,
               .Flags = 0,
               .Version = 0,
               .FilePath = m_DestinationPathInfo.InternalPath(False)
              }

              m_LastError = 0
              If Not LclServerInfo.CloseOpenFile(ForceClose) Then
                m_LastError = ForceClose.ErrorCode
                Exit Try
              Else
                If (m_FileRequest2.CurIOAttributes And IO.FileAttributes.ReadOnly) <> 0 Then
                  Dim NewAttr As IO.FileAttributes = m_FileRequest2.CurIOAttributes And Not IO.FileAttributes.ReadOnly
                  If ElvaVo.WinAPIs.SetFileAttributes(m_DestinationPathInfo.InternalPath(False), NewAttr) Then m_FileRequest2.CurIOAttributes = NewAttr
                End If

                If RenameFile(m_FilePathInfo, m_DestinationPathInfo, MoveFileOptions, False, False, CopyStats, BackupFolderPath,
                              ActnPath.FRN, bNameCollision, ActnPath.SuperOpenParams.BkupFileCreateDate, bInternalError) AndAlso
                  (ActnPath IsNot Nothing) AndAlso bNameCollision Then ActnPath.OpenFlags = ActnPath.OpenFlags Or ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.MELRADEX_RENAMED_BACKUP_FILE
              End If
            End If
          End If

          ' If the retry succeeded, m_LastError is zero and control jumps to the date and metadata
          ' steps. This bypasses the success branch's MFT internal-error handling.
          If m_LastError = 0 Then
            GoTo FixFileIOAttributes
          End If
          RequestInfo.EventCategory = LandaRia.MELRADEXBase.EventCategory.MoveFile

          'Now let's delete this junk
          '-----------------------------------------
          Dim lastError As ElvaVo.WinAPIs.APIErrors = m_LastError
          DeleteFile(m_FilePathInfo, CopyStats, bDeleted)
          m_LastError = lastError

          'Exit on error to check for errors on set attributes
          Exit Try
        Else
          ' A name collision during rename is passed on to the caller through the
          ' RENAMED_BACKUP_FILE open flag.
          If (ActnPath IsNot Nothing) AndAlso bNameCollision Then ActnPath.OpenFlags = ActnPath.OpenFlags Or ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.MELRADEX_RENAMED_BACKUP_FILE

          ' On MFT an internal rename error zeroes CurLastWriteTime on the action path's open
          ' parameters.
          If SPICommonSource.cSPI.IsMFT AndAlso bInternalError Then ActnPath.SuperOpenParams.CurLastWriteTime = 0
        End If
FixFileIOAttributes:
        ' Archive dates are set only for ZIP, TAR and PST tape extracts. If no event date was
        ' supplied (at or below DBDateZero), the modification date is used, raised to the creation
        ' date when earlier. ZIP and TAR then override it with the current UTC time, so only PST
        ' keeps the file-derived date.
        If (RequestInfo.Flags And ZendaTec.MELRADEXFileUtility.MELRADEXFileIOFlags.SPECIAL_FILE_NAME_EXTRACT) <> 0 Then
          Dim ArchiveType As ElvaVo.MELRADEXEnums.ArchInternalTypes = ArchiveExtractType(m_DestinationPathInfo.FileNameAndExt)
          If (ArchiveType = ElvaVo.MELRADEXEnums.ArchInternalTypes.TAPE_AS_ZIP) OrElse
           (ArchiveType = ElvaVo.MELRADEXEnums.ArchInternalTypes.TAPE_AS_TAR) OrElse
           (ArchiveType = ElvaVo.MELRADEXEnums.ArchInternalTypes.TAPE_AS_PST) Then
            If m_FileRequest2.NewEventDate <= LandaRia.MELRADEXBase.DBDateZero Then
              m_FileRequest2.NewEventDate = m_FileRequest2.NewModificationDate
              If m_FileRequest2.NewEventDate < m_FileRequest2.NewCreateDate Then
                m_FileRequest2.NewEventDate = m_FileRequest2.NewCreateDate
              End If
              If ArchiveType <> ElvaVo.MELRADEXEnums.ArchInternalTypes.TAPE_AS_PST Then m_FileRequest2.NewEventDate = System.DateTime.UtcNow
            End If

            ' The Boolean argument is True for S3, Azure Blob and FOLDER storage. A failure is
            ' only logged and does not change the result.
            If Not SetArchiveDates(m_DestinationPathInfo, ActnPath.StorageType = ZendaTec.MELRADEXFileRequest.MELRADEX_File_Storage_Types.AMAZON_S3_OBJECT OrElse
                                                          ActnPath.StorageType = ZendaTec.MELRADEXFileRequest.MELRADEX_File_Storage_Types.AZURE_BLOB OrElse
                                                          ActnPath.StorageType = ZendaTec.MELRADEXFileRequest.MELRADEX_File_Storage_Types.FOLDER,
                                                          m_FileRequest2.NewCreateDate, m_FileRequest2.NewEventDate) Then
              If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive AndAlso SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
                SPICommonSource.cSPI.cMELRADEXLog.InsertMsg($"SetArchiveDates for archive failed with error={m_LastError}", True, True)
              End If
            End If
          End If
        End If
        '-------------------------------------------

        'Get the Security descriptor from the resource.
        'V950-0 FILE-CODED security restore, resource security is utilized.  That security 
        'data will be used if there is no other IO Security ID 
        'specified and if the command has no security select options set. 
        '------------------------------------------------------------------------------------- 
        If ((ActnPath.Flags And ZendaTec.ActionPath.ActionPathFlags.NO_SEC_FILE) <> 0) AndAlso ((Not ActnPath.IsSourcePath) AndAlso
           (ActnPath.SuperOpenParams.SecurityDescriptor IsNot Nothing) AndAlso
           (ActnPath.SuperOpenParams.SecurityDescriptor.Length > 0)) AndAlso
           (m_FileRequest2.SecurityDescriptor Is Nothing) AndAlso
           (m_RestoreSecurityDescriptor Is Nothing) Then m_FileRequest2.SecurityDescriptor = ActnPath.SuperOpenParams.SecurityDescriptor

        ' The statement just above may fill m_FileRequest2.SecurityDescriptor from the action path
        ' when NO_SEC_FILE is set on a non-source path. Since the first clause here also requires
        ' that descriptor, this block runs whenever either a restore descriptor or a request
        ' descriptor is present.
        If ((ActnPath.Flags And ZendaTec.ActionPath.ActionPathFlags.NO_SEC_FILE) = 0 AndAlso Not ActnPath.IsSourcePath AndAlso
           (m_FileRequest2.SecInfo <> 0) AndAlso (m_FileRequest2.SecurityDescriptor IsNot Nothing) AndAlso (m_FileRequest2.SecurityDescriptor.Length <> 0)) OrElse
           ((m_RestoreSecurityDescriptor IsNot Nothing) OrElse (m_FileRequest2.SecurityDescriptor IsNot Nothing)) Then

          ' An EFS item with a Windows target gets no descriptor applied. It is failed with
          ' m_LastError = -1 and tagged SetFileSecurity.
          If Me.IsEFS AndAlso
             (m_FileRequest2.SecFlags And ZendaTec.MELRADEXSecurityDescriptor.SecurityFlags.SEC_TARGET_IS_WINDOWS) <> 0 Then
            m_LastError = -1
            RequestInfo.EventCategory = LandaRia.MELRADEXBase.EventCategory.SetFileSecurity
          Else
            'set up security to restore
            Dim IsAnArchive As Boolean = False
            If (RequestInfo.Flags And ZendaTec.MELRADEXFileUtility.MELRADEXFileIOFlags.SPECIAL_FILE_NAME_EXTRACT) <> 0 Then
              Dim ArchiveType As ElvaVo.MELRADEXEnums.ArchInternalTypes = ArchiveExtractType(m_DestinationPathInfo.FileNameAndExt)
              If (ArchiveType = ElvaVo.MELRADEXEnums.ArchInternalTypes.SPISEC) OrElse
                 (ArchiveType = ElvaVo.MELRADEXEnums.ArchInternalTypes.TAPE_AS_TAR) Then IsAnArchive = True
            End If
            ' A descriptor in the request replaces any existing restore descriptor. The archive
            ' flag is passed as both the container and the directory-object argument of
            ' CommonSecurityDescriptor.
            If m_FileRequest2.SecurityDescriptor IsNot Nothing Then m_RestoreSecurityDescriptor = New CommonSecurityDescriptor(IsAnArchive, IsAnArchive, m_FileRequest2.SecurityDescriptor, 0)

            'Restore the archive security
            '-----------------------------------------------------------------------------------
            Dim SecDescr As New ZendaTec.MELRADEXSecurityDescriptor With {
              .Flags = m_FileRequest2.SecFlags,
              .NetType = m_FileRequest2.NetType,
              .SecInfo = m_FileRequest2.SecInfo,
              .SecurityDescriptor = m_RestoreSecurityDescriptor
            }
            ' When the security stream was already written, the descriptor is not applied a second
            ' time. m_RestoreSecurityDescriptor is still cleared afterwards so it cannot carry
            ' over to another use.
            If m_SecurityStreamWritten Then
              If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("The security stream has already been written. ", True, True)
            Else
              If Not SetSecurityDescriptor(SecDescr, IsAnArchive, ActnPath.StorageType = ZendaTec.MELRADEXFileRequest.MELRADEX_File_Storage_Types.AMAZON_S3_OBJECT OrElse
                                                                     ActnPath.StorageType = ZendaTec.MELRADEXFileRequest.MELRADEX_File_Storage_Types.AZURE_BLOB OrElse
                                                                     ActnPath.StorageType = ZendaTec.MELRADEXFileRequest.MELRADEX_File_Storage_Types.FOLDER,
                                           m_DestinationPathInfo) Then
                RequestInfo.EventCategory = LandaRia.MELRADEXBase.EventCategory.SetFileSecurity
              End If
            End If
            m_RestoreSecurityDescriptor = Nothing
          End If
        End If

        'Handle archive filter security here.
        '-------------------------------------------------------------------------------------------------------------------------------
        If (m_FileRequest2 IsNot Nothing) AndAlso SPICommonSource.cSPI.IsMFT AndAlso (ActnPath IsNot Nothing) AndAlso
          (Not ActnPath.IsSourcePath AndAlso ActnPath.FileName.EndsWith(".~~A")) Then
          ' For MFT destinations (non-source paths whose file name ends in ".~~A"), the
          ' destination's owner, DACL and SACL are read back. They are stored as bytes in the
          ' action path's open parameters, the same field the earlier NO_SEC_FILE step copies
          ' from.
          Dim SecDescr As New ZendaTec.MELRADEXSecurityDescriptor With {
            .NetType = m_FileRequest2.NetType,
            .SecInfo = ElvaVo.WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION Or
                       ElvaVo.WinAPIs.SECURITY_INFORMATION.DACL_SECURITY_INFORMATION Or
                       ElvaVo.WinAPIs.SECURITY_INFORMATION.SACL_SECURITY_INFORMATION,
            .FilePath = m_DestinationPathInfo
          }
          If Not GetSecurityDescriptor(SecDescr, False, True) Then
            If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg($"GetSecurityDescriptor for archive security failed with error={SecDescr.ErrorCode}", True, True)
          Else
            ' The array is sized from BinaryLength: a 120-byte descriptor gives New Byte(119),
            ' which is 120 elements. GetBinaryForm fills it from offset 0.
            ActnPath.SuperOpenParams.SecurityDescriptor = New Byte(SecDescr.SecurityDescriptor.BinaryLength - 1) {}
            SecDescr.SecurityDescriptor.GetBinaryForm(ActnPath.SuperOpenParams.SecurityDescriptor, 0)
          End If
        End If

        '4. Seting Compression bit on the file after successful rename
        '-------------------------------------------------------------
        If bSetCompression Then
          'Company specific code this is needed to write again and set compression on the file if it were disabled.
          'Yes, that ancient code for early NT ended under this condition that if you disable the compression in this version write won't succeed, so it
          'disable the compression for the file on open. And after writing, it will reenable compression on the file on close section of the code.
          '-------------------------------------------------------------------------------------------------------------------------------------------
          m_FileHandle = ElvaVo.WinAPIs.CreateFile(m_DestinationPathInfo.InternalPath(False),
                                            ElvaVo.MELRADEXEnums.AccessFlags.GENERIC_READ Or ElvaVo.MELRADEXEnums.AccessFlags.GENERIC_WRITE,
                                            ElvaVo.MELRADEXEnums.ShareFlags.FILE_SHARE_READ Or ElvaVo.MELRADEXEnums.ShareFlags.FILE_SHARE_WRITE,
                                            Nothing, ElvaVo.MELRADEXEnums.CreationFlags.OPEN_EXISTING, ElvaVo.MELRADEXEnums.FileAttributeFlags.FILE_FLAG_BACKUP_SEMANTICS, IntPtr.Zero)

          ' The renamed destination is reopened by path with read/write access and
          ' FILE_FLAG_BACKUP_SEMANTICS. If the open fails, the error is logged and left in
          ' m_LastError, but no EventCategory is set.
          If m_FileHandle.IsInvalid Then
            m_LastError = Marshal.GetLastWin32Error()
            If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("MELRADEXFileIO::SetFileAttributes Unable to open file to set Compression. error={0} {1}",
                                                                                                                  m_LastError, SPIStdBaseWLib.SPIBaseW.DecodeAPIError(m_LastError)), True, True)
          Else
            ' Compression is switched according to the Compressed bit in NewIOAttributes. The
            ' handle is then closed and cleared, so m_FileHandle does not stay open past this
            ' step.
            SetNTFSCompression(m_FileRequest2.NewIOAttributes)
            m_FileHandle.Close()
            m_FileHandle = Nothing
          End If
        End If

        'Set file times
        '4. Seting Modification and Create and Access times on the file after successful rename
        '---------------------------------------------------------------------------------------
        Dim TimeError As Integer = SetFileTimes(m_DestinationPathInfo, m_FileRequest2)
        ' SetFileTimes returns a Win32 error code, with 0 meaning success. A nonzero value becomes
        ' the method's error and tags the request with SetFileTimes.
        If TimeError <> 0 Then
          m_LastError = TimeError
          RequestInfo.EventCategory = LandaRia.MELRADEXBase.EventCategory.SetFileTimes
        End If

        ' Attributes are written last, after times and compression, using NewIOAttributes as
        ' adjusted above (Compressed and NotContentIndexed). A failure here overwrites any earlier
        ' m_LastError.
        If Not ElvaVo.WinAPIs.SetFileAttributes(m_DestinationPathInfo.InternalPath(False), m_FileRequest2.NewIOAttributes) Then
          m_LastError = Marshal.GetLastWin32Error()
          RequestInfo.EventCategory = LandaRia.MELRADEXBase.EventCategory.SetFileAttributes
        Else
          If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("SetFileAttributes successful on destination file.", True, True)
        End If
      End If

    Catch Ex As Azure.RequestFailedException
      'Azure storage exceptions get their request data attached before being thrown on.
      '----------------------------------------------------------------------------------------------------------------------
      m_LastError = ElvaVo.WinAPIs.APIErrors.ERROR_CANCELLED
      ' This Catch comes before the general one, so Azure failures get storage details attached.
      ' The wrapped MELRADEX exception is thrown when AddAzureStorageExceptionData returns True;
      ' otherwise the original is rethrown. After disposal the exception is swallowed, and
      ' ERROR_CANCELLED makes the result False.
      If Not disposedValue Then
        SPICommonSource.SPI_AssertErrAttach(Ex, "", "")
        Dim eb As LandaRia.MELRADEXException = SPICommonSource.cSPI.MELRADEXErr_LastException
        If AddAzureStorageExceptionData(Ex, eb) Then Throw eb

        ' if we get here, allow original exception to be thrown
        '------------------------------------------------------------------------
        Throw
      End If

    Catch ex As Exception
      m_LastError = ElvaVo.WinAPIs.APIErrors.ERROR_CANCELLED
      ' Any other exception is rethrown unless the object is disposed. In that case it is
      ' swallowed, and the ERROR_CANCELLED code is what the caller sees.
      If Not disposedValue Then
        SPICommonSource.SPI_AssertErrAttach(ex, "", "")
        Throw
      End If

    Finally
      ' Runs on every exit from the Try, including GoTo, Exit Try and rethrown exceptions.
      ' RequestInfo.ErrorCode and the return value therefore always agree with m_LastError.
      RequestInfo.ErrorCode = m_LastError
      bRC = (m_LastError = 0)
      SPICommonSource.cSPI.MELRADEXExit(lVal)
      SPICommonSource.cSPI.cMELRADEXLog.BufferedLinesMax = SaveMaxLines
    End Try

' The GoTo for an EFS item without a stream lands here, after Finally has already run.
CloseDoneExit:

    Return bRC

  End Function

  ''' <summary>
  ''' Copies the hash and the data-stream and all-streams byte totals into RequestInfo, and logs
  ''' them. The result is True unless an exception occurs; one thrown after disposal is swallowed,
  ''' and the method then returns False.
  ''' </summary>
  Private Function GetStatistics(RequestInfo As ZendaTec.MELRADEXFileUtility) As Boolean

    Dim bRC As Boolean = False
    Dim lVal As Integer

    Try
      SPICommonSource.cSPI.MELRADEXEnter(ModuleName & ".GetStatistics")

      RequestInfo.HashValue = HashValue
      RequestInfo.cbDataStream = m_DataStreamBytesWritten
      RequestInfo.cbAllStreams = m_AllStreamsBytesWritten
      If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(String.Format("HashValue={0}, DataStreamSum={1:n0}, AllStreamSum={2:n0}",
                                                                                                            HashValueString, m_DataStreamBytesWritten,
                                                                                                            m_AllStreamsBytesWritten), True, True)
      bRC = True

    Catch ex As Exception
      If Not disposedValue Then
        SPICommonSource.SPI_AssertErrAttach(ex, "", "")
        Throw
      End If

    Finally
      SPICommonSource.cSPI.MELRADEXExit(lVal)

    End Try

Returnit:
    Return bRC

  End Function


End Class
