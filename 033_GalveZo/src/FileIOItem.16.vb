' Finishes the close of files written to Azure Blob storage, Amazon S3 and FTP, and writes or
' reads the attribute record kept in companion ".~~A" archive files. Each Close method first
' settles the event date in m_FileRequest2. When the destination is an ArchLockInfo archive and
' dates are kept or a copy needs an attribute file, it closes the main file, builds the ".~~A"
' name, points m_FileStream at a new stream for it, switches ArchType to ArchSimStreamSet and sets
' ProcessingMultiStreamArchAttr on ActnPath. In the copy case it returns with that stream open and
' m_CanWriteArchSimStreams set, so a later close call appends the record through
' SetArchiveFileAttributes. Otherwise it writes the record, dates and security before CloseFile.
' GetArchiveFileAttrs scans an already open m_FileStream for that record.
Imports System.IO
Imports Azure.Messaging
Imports Azure.Storage.Blobs
Imports DallaTix
Imports SPIComServiceSetLib.MELRADEXComServiceSet
Imports ZendaTec
Imports ZendaTec.FileMetaData
Imports ZendaTec.MELRADEXFileIOConfigurationSettings
Imports ZendaTec.ZendaTec
Imports ZendaTec.MELRADEXFileTaskEnums
Imports LandaRia
Imports ElvaVo
Imports System.Runtime.InteropServices

Imports System.Net
Imports System.Reflection
Imports System.Security.AccessControl

Partial Friend Class FileIOItem
    Implements IDisposable
    'General:

#Region "Azure storage functions"

    ''' <summary>
    ''' Closes the Azure side of a transfer. For a source file only CloseFile runs. For a
    ''' destination it may also switch to the attribute blob, write attributes, dates and security,
    ''' then stamp blob metadata on whichever blob DestinationFileName names at the end.
    ''' </summary>
    Public Sub CloseAzureBlob(IsSourceFile As Boolean, ByVal RequestInfo As MELRADEXFileUtility, ByVal CopyStats As CopyStats, ByVal FileRequest As FileTaskRequest,
                         ByVal ActnPath As ActionPath, ByVal CreateAttrFileForCopy As Boolean)
        Dim ErrNum As Integer
        Dim DoSetAttrs As Boolean
        Dim DestinationFileName As String
        Dim DoSetDates As Boolean
        Try
            ErrNum = cSPI.MELRADEXEnter(ModuleName & ".CloseAzureBlob")
            ' Attributes are passed on to CloseFile only for export or import requests. A missing
            ' RequestInfo turns off both this and date keeping.
            DoSetAttrs = ((Not RequestInfo Is Nothing) AndAlso (RequestInfo.Flags And (MELRADEXFileUtility.UtilityFlags.ExportFromNetAchieve Or MELRADEXFileUtility.UtilityFlags.ImportToNetAchieve)) <> 0)
            ' Starts as the main blob's name. It is replaced with the attribute file's name when
            ' the method switches to that file, so the metadata call at the end targets the blob
            ' that is open last.
            DestinationFileName = m_DestinationPathInfo.FileNameAndExt

            DoSetDates = ((Not RequestInfo Is Nothing) AndAlso (RequestInfo.Flags And MELRADEXFileUtility.UtilityFlags.PreserveDates) <> 0)
            If Not IsSourceFile Then
                Dim ArchType As MELRADEXEnums.ArchInternalTypes = ArchiveExtractType(m_DestinationPathInfo.FileNameAndExt)
                If DoSetDates Then
                    ' An event date at or below DBDateZero is filled in. For ArchLockInfo it
                    ' becomes the later of the modification and create dates; for example, create
                    ' 10:00 and modify 09:00 give 10:00. For every other type it is overwritten
                    ' with the current UTC time.
                    If m_FileRequest2.NewEventDate <= MELRADEXBase.DBDateZero Then
                        m_FileRequest2.NewEventDate = m_FileRequest2.NewModificationDate
                        If m_FileRequest2.NewEventDate < m_FileRequest2.NewCreateDate Then m_FileRequest2.NewEventDate = m_FileRequest2.NewCreateDate
                        If ArchType <> MELRADEXEnums.ArchInternalTypes.ArchLockInfo Then m_FileRequest2.NewEventDate = DateTime.UtcNow
                    End If
                End If
                ' Only ArchLockInfo archives get a companion attribute file, and only when dates
                ' are kept or the caller asks for one for a copy.
                If ArchType = MELRADEXEnums.ArchInternalTypes.ArchLockInfo Then
                    If DoSetDates OrElse CreateAttrFileForCopy Then
                        ' The main blob's stream is closed before m_FileStream is reassigned
                        ' below, so the main blob is fully written first.
                        CloseFile(CopyStats, DoSetAttrs)

                        ' Metadata for the main blob is saved here because DestinationFileName and
                        ' m_DestinationPathInfo move to the attribute file below.
                        AzureSetMetadata(FileRequest, ActnPath, DestinationFileName)

                        Dim AttrFileNameForCopy As String = ""
                        If CreateAttrFileForCopy Then
                            ' Compute the attr file name for the copy action
                            Dim FileNameLen As Integer = m_DestinationPathInfo.FileName.Length
                            ' Drops the last five characters of the name and keeps the text before
                            ' the last "~" that is left. For example, "abc~0003X" gives "abc~",
                            ' index 3, and with ArchiveAttrVersionNum 7 the result is
                            ' "abc~0007K.~~A". A name shorter than five characters makes Substring
                            ' throw.
                            Dim Name As String = m_DestinationPathInfo.FileName.Substring(0, FileNameLen - 5)
                            Dim Idx As Integer = Name.LastIndexOf("~")
                            If Idx < 0 Then
                                ' A name with no "~" in the trimmed part cannot be turned into an
                                ' attribute name, so the close stops with an error.
                                Throw New ApplicationException("Archive file name format not recognized.")
                            End If
                            ' D4 pads the version number to four digits, so 7 becomes 0007 and
                            ' 12345 stays 12345.
                            Dim DstAttrFname As String = String.Concat(m_DestinationPathInfo.FileName.Substring(0, Idx), $"~{ActnPath.ArchiveAttrVersionNum:D4}K.~~A")
                            AttrFileNameForCopy = AzureBlobStorage.BlobFileName(ActnPath, FileRequest.Subfolder, DstAttrFname)
                            ' Later date and security calls work on m_DestinationPathInfo, so it
                            ' is rebound to the attribute blob's path, which combines the old
                            ' directory with the blob path.
                            m_DestinationPathInfo = New MELRADEXPathInfo(m_DestinationPathInfo.Directory & AttrFileNameForCopy)
                        Else
                            ' Without a copy the name comes from ArchiveBuildName on the request's
                            ' full path. Only the part after the last backslash is kept; with no
                            ' backslash, Y is -1 and the whole string is used.
                            Dim NameOfAttrFile As String = FileTask.ArchiveBuildName(FileRequest.FullPath(ActnPath.IdxPath), ActnPath.ArchiveAttrVersionNum, MELRADEXEnums.ArchInternalTypes.ArchSimStreamSet)
                            Dim Y As Integer = NameOfAttrFile.LastIndexOf("\")
                            AttrFileNameForCopy = AzureBlobStorage.BlobFileName(ActnPath, FileRequest.Subfolder, NameOfAttrFile.Substring(Y + 1))
                        End If

                        ' Get the stream for the attr file
                        DestinationFileName = cSPI.MELRADEX_GetFileFromPath(AttrFileNameForCopy)

                        ' Opens the attribute blob with the same access and buffer size used for
                        ' the main file. Later writes in this method and in the next close call go
                        ' to this stream.
                        m_FileStream = m_AzureBlobServices.GetBlobStream(m_AzureContainerName, AttrFileNameForCopy, m_OpenDesiredAccess, BUFFER_SIZE4096)

                        ' From here on the method treats the file as a stream set, so the
                        ' attribute write and the date block below both select it.
                        ArchType = MELRADEXEnums.ArchInternalTypes.ArchSimStreamSet
                        ' The code that writes to the attr file is not coded to anticipate that two different output file streams
                        ' could be used. Code it up so that DoCloseFile frees up the memory object that holds the stream reference.
                        ' When the code below gets control again, the memory object does not exist.
                        ActnPath.Flags = ActnPath.Flags Or ActionPath.ActionPathFlags.ProcessingMultiStreamArchAttr
                        ' If we are just copying the file, then the input stream is still Archive and we want to keep this open so that we can process
                        ' subsequent imports to archive type files. However, whether or not the input steam is type code, in either case we want to include
                        ' the MELRADEX_SimStream header in the write. See CloseItemTokens for more.
                        If CreateAttrFileForCopy Then
                            ' If we just created an attr file with MODIFY intent, then we will need to update this file. We will create the header for updated data
                            ' assuming that the times are always newer by 100ms.
                            m_FileRequest2.NewModificationDate = m_FileRequest2.NewModificationDate.AddMilliseconds(100.0)
                            m_FileRequest2.NewCreateDate = m_FileRequest2.NewCreateDate.AddMilliseconds(100.0)
                            m_CanWriteArchSimStreams = True
                            ' Returns with the companion stream still held in m_FileStream and
                            ' m_CanWriteArchSimStreams set. A later close call appends the
                            ' attribute record. The Finally still runs MELRADEXExit.
                            Return
                        End If
                    End If
                End If

                ' Appends the attribute record only when attribute streams were enabled earlier,
                ' which is what the copy path's early return sets up for this later call.
                If m_CanWriteArchSimStreams AndAlso ArchType = MELRADEXEnums.ArchInternalTypes.ArchSimStreamSet Then
                    SetArchiveFileAttributes(m_FileRequest2.NewAttributes)
                End If

                ' The date block runs only for the three archive types listed. Other destination
                ' types skip straight to CloseFile.
                If DoSetDates Then
                    Select Case ArchType
                        Case MELRADEXEnums.ArchInternalTypes.ArchSimStreamSet, MELRADEXEnums.ArchInternalTypes.SerializedStream, MELRADEXEnums.ArchInternalTypes.ArchLockInfo
                            ' This writes the attribute record again even if the check above
                            ' already wrote one, so a stream set can end up holding two ArchAttr
                            ' records.
                            SetArchiveFileAttributes(m_FileRequest2.NewAttributes)
                            SetArchiveDates(m_DestinationPathInfo, True, m_FileRequest2.NewCreateDate, m_FileRequest2.NewEventDate)

                            If (m_FileRequest2.SecurityDescriptor IsNot Nothing AndAlso m_FileRequest2.SecurityDescriptor.Length <> 0) OrElse
                            m_RestoreSecurityDescriptor IsNot Nothing Then

                                ' Only SerializedStream sets this to True here. ArchLiteDirObject
                                ' cannot reach this point because the outer Select does not admit
                                ' it.
                                Dim DaclAutoInheriting As Boolean = False
                                Select Case ArchType
                                    Case MELRADEXEnums.ArchInternalTypes.ArchLiteDirObject, MELRADEXEnums.ArchInternalTypes.SerializedStream
                                        DaclAutoInheriting = True
                                End Select

                                ' A descriptor carried on the request replaces any kept
                                ' m_RestoreSecurityDescriptor. When the request has none, the
                                ' previously kept descriptor is applied again.
                                If Not m_FileRequest2.SecurityDescriptor Is Nothing Then
                                    m_RestoreSecurityDescriptor = New CommonSecurityDescriptor(DaclAutoInheriting, DaclAutoInheriting, m_FileRequest2.SecurityDescriptor, 0)
                                End If

                                Dim SecurityRestore As New MELRADEXSecurityDescriptor
                                SecurityRestore.Flags = m_FileRequest2.SecFlags
                                SecurityRestore.NetType = m_FileRequest2.NetType
                                SecurityRestore.SecInfo = m_FileRequest2.SecInfo
                                SecurityRestore.SecurityDescriptor = m_RestoreSecurityDescriptor
                                SetSecurityDescriptor(SecurityRestore, DaclAutoInheriting, True, m_DestinationPathInfo)
                            End If
                    End Select
                End If
            End If
            ' Closes whichever stream is current, the main blob or the attribute blob. Attributes
            ' are passed only for export or import requests.
            CloseFile(CopyStats, DoSetAttrs)

            If Not IsSourceFile Then
                AzureSetMetadata(FileRequest, ActnPath, DestinationFileName)
            End If

        Catch stgx As Azure.RequestFailedException
            ' When the object is already disposed, the storage exception is absorbed and the
            ' method returns normally. Otherwise it is logged and rethrown.
            If Not disposedValue Then
                SPI_AssertErrAttach(stgx)
                Dim mspex As MELRADEXException = cSPI.MELRADEXErr_LastException
                ' A True result throws the enriched MELRADEXException. Otherwise the original
                ' exception is rethrown with its stack intact.
                If AddAzureStorageExceptionData(stgx, mspex) Then
                    Throw mspex
                Else
                    Throw
                End If
            End If
        Catch ex As Exception
            ' Any other failure is attached to the error log and rethrown unchanged.
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(ErrNum)
        End Try
    End Sub

    ''' <summary>
    ''' Writes attribute, date and volume-path metadata onto a blob. Failures are recorded through
    ''' MELRADEX_ErrAttach and never reach the caller, so a close does not fail because of metadata.
    ''' </summary>
    Private Sub AzureSetMetadata(ByVal FileRequest As FileTaskRequest, ByVal ActnPath As ActionPath, ByVal FileNameForBlob As String)
        Dim ErrNum As Integer
        ' The blob name and client are built before the Try, so a failure here reaches the caller
        ' instead of the handlers below.
        Dim BlobName As String = AzureBlobStorage.BlobFileName(ActnPath, FileRequest.Subfolder, FileNameForBlob)
        Dim BlobRef As Specialized.BlockBlobClient = m_AzureBlobServices.GetBlobReference(m_AzureContainerName, BlobName)
        Try
            ErrNum = cSPI.MELRADEXEnter(ModuleName & "." & MethodBase.GetCurrentMethod.Name)

            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Saving metadata for Container={m_AzureContainerName}, BlobName={BlobName}")

            Dim Metadata = New Generic.Dictionary(Of String, String)
            ' Attributes are stored as the decimal text of their integer value, for example 33
            ' becomes "33".
            Metadata.Add("attributes", CInt(m_FileRequest2.NewIOAttributes).ToString)
            ' Both dates use a fixed 24-hour format with milliseconds, so the 100 ms shift applied
            ' in the copy path stays visible.
            Metadata.Add("moddate", $"{m_FileRequest2.NewModificationDate:yyyy-MM-dd HH:mm:ss.fff}")
            Metadata.Add("createdate", $"{m_FileRequest2.NewCreateDate:yyyy-MM-dd HH:mm:ss.fff}")
            ' Only the subfolder and file name are HTML-encoded. The root path is added to the
            ' front as it is.
            Metadata.Add("volpath", ActnPath.RootPath & WebUtility.HtmlEncode(FileRequest.Subfolder & ActnPath.FileName))

            BlobRef.SetMetadata(Metadata)

        Catch stgx As Azure.RequestFailedException
            ' A storage rejection is logged as critical and enriched with Azure details. The
            ' metadata is then sent again without volpath.
            cSPI.MELRADEX_ErrAttach(0, "", severity:=MELRADEXBase.EventSeverity.Critical, ex:=stgx)

            Dim mspex As MELRADEXException = cSPI.MELRADEXErr_LastException
            AddAzureStorageExceptionData(stgx, mspex)

            Try
                ' The retry sends only attributes and dates, on the premise that the encoded path
                ' value caused the rejection. A second failure is only logged.
                Dim Metadata = New Generic.Dictionary(Of String, String)
                Metadata.Add("attributes", CInt(m_FileRequest2.NewIOAttributes).ToString)
                Metadata.Add("moddate", $"{m_FileRequest2.NewModificationDate:yyyy-MM-dd HH:mm:ss.fff}")
                Metadata.Add("createdate", $"{m_FileRequest2.NewCreateDate:yyyy-MM-dd HH:mm:ss.fff}")

                BlobRef.SetMetadata(Metadata)
            Catch ex As Exception
                cSPI.MELRADEX_ErrAttach(0, "", ex:=ex)
            End Try

        Catch ex As Exception
            ' Non-storage failures are logged and absorbed as well.
            cSPI.MELRADEX_ErrAttach(0, "", ex:=ex)

        Finally
            cSPI.MELRADEXExit(ErrNum)
        End Try

    End Sub

#End Region

#Region "ArchAttr files"
    ''' <summary>
    ''' Appends one record: the MELRADEX_SimStream header as marshalled, then the attributes as 4
    ''' bytes in machine byte order. DataLength is 4, so with a header of H bytes the record is H +
    ''' 4 bytes.
    ''' </summary>
    Private Sub SetArchiveFileAttributes(Attrs As WinAPIs.FileAttributes)
        Dim ErrNum As Integer
        Dim SimStream As WinAPIs.MELRADEX_SimStream
        Dim StreamHdrSize As Integer
        Dim ByteArray() As Byte
        Dim BA As Byte()
        Dim Buff As IntPtr

        Try
            ErrNum = cSPI.MELRADEXEnter(ModuleName & ".SetArchiveFileAttributes")

            ' The header size comes from the marshalled layout of MELRADEX_SimStream, not its
            ' managed size. It must match what GetArchiveFileAttrs reads back.
            StreamHdrSize = Marshal.SizeOf(SimStream)

            ' BitConverter uses the machine's byte order, and GetArchiveFileAttrs decodes with the
            ' same converter.
            BA = System.BitConverter.GetBytes(CInt(Attrs))
            SimStream.DataLength = BA.Length
            SimStream.NameLength = 0
            SimStream.Flags = 0
            SimStream.Type = MELRADEXEnums.MELRADEX_SimStreamTypes.ArchAttr

            ReDim ByteArray((StreamHdrSize + BA.Length) - 1)

            ' The header goes through an unmanaged buffer because Marshal.StructureToPtr only
            ' writes to unmanaged memory. The bytes are then copied into the front of ByteArray.
            Buff = g_cBaseW.SPI_MemoryAllocate(StreamHdrSize)
            Marshal.StructureToPtr(SimStream, Buff, False)
            Marshal.Copy(Buff, ByteArray, 0, StreamHdrSize)

            g_cBaseW.SPI_MemoryFree(Buff)
            Buff = IntPtr.Zero

            BA.CopyTo(ByteArray, StreamHdrSize)

            Try
                ' With an S3 multipart upload the record is sent as an upload part. Otherwise it
                ' goes to m_FileStream, which the close methods have already pointed at the
                ' attribute file.
                If (m_AmazonS3Services IsNot Nothing AndAlso m_AmazonS3Services.IsMultiPartUpload) Then
                    m_AmazonS3Services.S3WritePart(ByteArray.Length, ByteArray, 0)
                Else
                    m_FileStream.Write(ByteArray, 0, ByteArray.Length)
                End If
            Catch ex As Exception
                ' Write failures are only logged and are not rethrown, so the caller goes on to
                ' set dates and close.
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"WriteFile error writing attributes stream. Error={ex.Message}")
            Finally
                ReDim ByteArray(-1)
            End Try

        Catch stgx As Azure.RequestFailedException
            If Not disposedValue Then
                SPI_AssertErrAttach(stgx)
                Dim mspex As MELRADEXException = cSPI.MELRADEXErr_LastException
                If AddAzureStorageExceptionData(stgx, mspex) Then
                    Throw mspex
                Else
                    Throw
                End If
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(ErrNum)
        End Try
    End Sub

    ''' <summary>
    ''' Looks for the first ArchAttr record in an ArchSimStreamSet ".~~A" file and returns its
    ''' 32-bit value through Attributes. It reads m_FileStream, which must already be open on that
    ''' file and seekable; ArchPath is only used to check the name.
    ''' </summary>
    Function GetArchiveFileAttrs(ByVal ArchPath As MELRADEXPathInfo, ByRef Attributes As Integer) As Boolean

        Dim ErrNum As Integer
        Dim StreamHdrSize As Integer
        Dim BytesRead As Int32
        Dim ByteArray() As Byte
        Dim SimTmp As WinAPIs.MELRADEX_SimStream
        Dim Buff As IntPtr
        Dim AttrBytes() As Byte

        Dim RetVal As Boolean = False

        Try
            ErrNum = cSPI.MELRADEXEnter(ModuleName & ".GetArchiveFileAttrs")

            ' Any other extension returns False and leaves Attributes untouched.
            If ArchPath.FileExt <> ".~~A" Then Exit Try

            SimTmp = New WinAPIs.MELRADEX_SimStream
            Dim ArchType As MELRADEXEnums.ArchInternalTypes = ArchiveExtractType(ArchPath.FullPath)
            If ArchType <> MELRADEXEnums.ArchInternalTypes.ArchSimStreamSet Then Exit Try

            ' Scanning starts at offset 0 whatever the stream's position was, and the stream is
            ' left just after the record that was found.
            m_FileStream.Position = 0
            StreamHdrSize = Marshal.SizeOf(SimTmp)
            ReDim ByteArray(StreamHdrSize - 1)

            Do
                BytesRead = m_FileStream.Read(ByteArray, 0, ByteArray.Length)
                ' A short header read, including an empty stream or a clean end after the last
                ' record, ends the scan with False.
                If BytesRead <> StreamHdrSize Then
                    ReDim ByteArray(-1)
                    Exit Try
                End If

                Buff = g_cBaseW.SPI_MemoryAllocate(Marshal.SizeOf(SimTmp))
                Marshal.Copy(ByteArray, 0, Buff, StreamHdrSize)

                ' Copies the raw header bytes into unmanaged memory so PtrToStructure can rebuild
                ' the header with the layout the writer used.
                SimTmp = CType(Marshal.PtrToStructure(Buff, GetType(WinAPIs.MELRADEX_SimStream)), WinAPIs.MELRADEX_SimStream)
                g_cBaseW.SPI_MemoryFree(Buff)
                Buff = IntPtr.Zero
                If SimTmp.Type = MELRADEXEnums.MELRADEX_SimStreamTypes.ArchAttr Then
                    ' Reads Marshal.SizeOf(Integer) bytes, which is 4, the same length
                    ' SetArchiveFileAttributes writes.
                    ReDim AttrBytes(Marshal.SizeOf(Attributes) - 1)
                    BytesRead = m_FileStream.Read(AttrBytes, 0, AttrBytes.Length)
                    If BytesRead <> AttrBytes.Length Then
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Length error encountered while reading archive attributes: NumBytesRead={BytesRead:n0}, sizeof(StreamHdr)={StreamHdrSize:n0}")
                        ' A truncated attribute value is logged, recorded as invalid data in
                        ' m_LastError, and the method returns False.
                        m_LastError = WinAPIs.APIErrors.ErrorInvalidData
                        ReDim AttrBytes(-1)
                        ReDim ByteArray(-1)
                        Exit Try
                    End If

                    ' Only the first ArchAttr record is read. Any later ones are ignored.
                    Attributes = BitConverter.ToInt32(AttrBytes, 0)
                    RetVal = True
                    ReDim AttrBytes(-1)
                    ReDim ByteArray(-1)
                    Exit Try
                Else
                    ' Skips the NameLength and DataLength bytes of the record to reach the next
                    ' header.
                    m_FileStream.Seek(SimTmp.DataLength + SimTmp.NameLength, SeekOrigin.Current)
                End If
            Loop While SimTmp.Type <> MELRADEXEnums.MELRADEX_SimStreamTypes.ArchAttr

            ReDim ByteArray(-1)

        Catch stgx As Azure.RequestFailedException
            If Not disposedValue Then
                SPI_AssertErrAttach(stgx)
                Dim mspex As MELRADEXException = cSPI.MELRADEXErr_LastException
                If AddAzureStorageExceptionData(stgx, mspex) Then
                    Throw mspex
                Else
                    Throw
                End If
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(ErrNum)
        End Try
        Return RetVal
    End Function
#End Region

    ''' <summary>
    ''' The S3 version of the Azure close. It builds the attribute object name from
    ''' ActnPath.FileName, opens it through S3WriteOpen, and finishes a pending multipart or
    ''' memory-stream upload before CloseFile. It sets no blob metadata.
    ''' </summary>
    Public Sub CloseAmazon(IsSourceFile As Boolean, ByVal RequestInfo As MELRADEXFileUtility, ByVal CopyStats As CopyStats, ByVal FileRequest As FileTaskRequest,
                         ByVal ActnPath As ActionPath, ByVal CreateAttrFileForCopy As Boolean)
        Dim ErrNum As Integer
        Try
            ErrNum = cSPI.MELRADEXEnter(ModuleName & ".CloseAmazon")

            Dim DoSetAttrs As Boolean = ((Not RequestInfo Is Nothing) AndAlso (RequestInfo.Flags And (MELRADEXFileUtility.UtilityFlags.ExportFromNetAchieve Or MELRADEXFileUtility.UtilityFlags.ImportToNetAchieve)) <> 0)
            Dim DoSetDates As Boolean = ((Not RequestInfo Is Nothing) AndAlso (RequestInfo.Flags And MELRADEXFileUtility.UtilityFlags.PreserveDates) <> 0)
            If Not IsSourceFile Then
                Dim ArchType As MELRADEXEnums.ArchInternalTypes = ArchiveExtractType(m_DestinationPathInfo.FileNameAndExt)
                If DoSetDates Then
                    If m_FileRequest2.NewEventDate <= MELRADEXBase.DBDateZero Then
                        m_FileRequest2.NewEventDate = m_FileRequest2.NewModificationDate
                        If m_FileRequest2.NewEventDate < m_FileRequest2.NewCreateDate Then m_FileRequest2.NewEventDate = m_FileRequest2.NewCreateDate
                        If ArchType <> MELRADEXEnums.ArchInternalTypes.ArchLockInfo Then m_FileRequest2.NewEventDate = DateTime.UtcNow
                    End If
                End If

                If ArchType = MELRADEXEnums.ArchInternalTypes.ArchLockInfo Then
                    If DoSetDates OrElse CreateAttrFileForCopy Then
                        CloseFile(CopyStats, DoSetAttrs)

                        Dim AttrFileNameForCopy As String = ""
                        If CreateAttrFileForCopy Then
                            ' Same trimming as the Azure path: drop five characters, cut at the
                            ' last "~", then append the padded version with "K.~~A".
                            Dim FNameIdx As Integer = m_DestinationPathInfo.FileName.Substring(0, m_DestinationPathInfo.FileName.Length - 5).LastIndexOf("~")
                            If FNameIdx < 0 Then
                                Throw New ApplicationException("Archive file name format not recognized.")
                            End If
                            Dim DstAttrFname As String = String.Concat(m_DestinationPathInfo.FileName.Substring(0, FNameIdx), $"~{ActnPath.ArchiveAttrVersionNum:D4}K.~~A")
                            AttrFileNameForCopy = AmazonS3.S3FilePath(ActnPath, FileRequest.Subfolder, DstAttrFname)
                            m_DestinationPathInfo = New MELRADEXPathInfo(m_DestinationPathInfo.Directory & AttrFileNameForCopy)
                        ElseIf DoSetDates Then
                            ' The outer check guarantees that either this branch or the copy
                            ' branch assigns AttrFileNameForCopy.
                            Dim AttrFileName As String = FileTask.ArchiveBuildName(ActnPath.FileName, ActnPath.ArchiveAttrVersionNum, MELRADEXEnums.ArchInternalTypes.ArchSimStreamSet)
                            AttrFileNameForCopy = AmazonS3.S3FilePath(ActnPath, FileRequest.Subfolder, AttrFileName)
                        End If
                        Dim RootPath As String = ""
                        ' The S3WriteOpen target is the text of RootPath before the first
                        ' backslash, without trailing colons. For example, "store:\data" gives
                        ' "store:" and then "store"; with no backslash the whole root is used.
                        Dim FSepIdx As Integer = ActnPath.RootPath.IndexOf("\"c)
                        If FSepIdx = -1 Then
                            RootPath = ActnPath.RootPath
                        Else
                            RootPath = ActnPath.RootPath.Substring(0, FSepIdx)
                        End If
                        RootPath = RootPath.TrimEnd(":"c)

                        ' The new object is opened with the request's attributes and both dates,
                        ' and it replaces m_FileStream, which CloseFile released just above.
                        m_FileStream = m_AmazonS3Services.S3WriteOpen(RootPath, AttrFileNameForCopy, m_FileRequest2.NewAttributes,
                                                                      m_FileRequest2.NewModificationDate, m_FileRequest2.NewCreateDate, 1000)

                        ArchType = MELRADEXEnums.ArchInternalTypes.ArchSimStreamSet
                        ' The code that writes to the attr file is not coded to anticipate that two different output file streams
                        ' could be used. Code it up so that DoCloseFile frees up the memory object that holds the stream reference.
                        ' When the code below gets control again, the memory object does not exist.
                        ActnPath.Flags = ActnPath.Flags Or ActionPath.ActionPathFlags.ProcessingMultiStreamArchAttr
                        ' If we are just copying the file, then the input stream is still Archive and we want to keep this open so that we can process
                        ' subsequent imports to archive type files. However, whether or not the input steam is type code, in either case we want to include
                        ' the MELRADEX_SimStream header in the write. See CloseItemTokens for more.
                        If CreateAttrFileForCopy Then
                            ' Unlike the Azure path, the dates are not advanced by 100 ms before
                            ' returning.
                            m_CanWriteArchSimStreams = True
                            Return
                        End If
                    End If
                End If

                If m_CanWriteArchSimStreams AndAlso ArchType = MELRADEXEnums.ArchInternalTypes.ArchSimStreamSet Then
                    SetArchiveFileAttributes(m_FileRequest2.NewAttributes)
                End If

                If DoSetDates Then
                    Select Case ArchType
                        Case MELRADEXEnums.ArchInternalTypes.ArchSimStreamSet, MELRADEXEnums.ArchInternalTypes.SerializedStream, MELRADEXEnums.ArchInternalTypes.ArchLockInfo
                            SetArchiveFileAttributes(m_FileRequest2.NewAttributes)
                            SetArchiveDates(m_DestinationPathInfo, True, m_FileRequest2.NewCreateDate, m_FileRequest2.NewEventDate)

                            If (m_FileRequest2.SecurityDescriptor IsNot Nothing AndAlso m_FileRequest2.SecurityDescriptor.Length <> 0) OrElse
                            m_RestoreSecurityDescriptor IsNot Nothing Then

                                Dim DaclAutoInheriting As Boolean = False
                                Select Case ArchType
                                    Case MELRADEXEnums.ArchInternalTypes.ArchLiteDirObject, MELRADEXEnums.ArchInternalTypes.SerializedStream
                                        DaclAutoInheriting = True
                                End Select

                                If Not m_FileRequest2.SecurityDescriptor Is Nothing Then
                                    m_RestoreSecurityDescriptor = New CommonSecurityDescriptor(DaclAutoInheriting, DaclAutoInheriting, m_FileRequest2.SecurityDescriptor, 0)
                                End If

                                Dim SecurityRestore As New MELRADEXSecurityDescriptor
                                SecurityRestore.Flags = m_FileRequest2.SecFlags
                                SecurityRestore.NetType = m_FileRequest2.NetType
                                SecurityRestore.SecInfo = m_FileRequest2.SecInfo
                                SecurityRestore.SecurityDescriptor = m_RestoreSecurityDescriptor
                                SetSecurityDescriptor(SecurityRestore, DaclAutoInheriting, True, m_DestinationPathInfo)
                            End If
                    End Select
                End If
            End If

            ' A multipart or memory-stream upload is finished here. m_FileStream is cleared first
            ' so that CloseFile is not handed the stream of the upload that just completed.
            If Not m_AmazonS3Services Is Nothing AndAlso
                (m_AmazonS3Services.IsMultiPartUpload OrElse m_AmazonS3Services.WriteToMemoryStream) Then
                m_AmazonS3Services.S3WriteComplete()

                m_FileStream = Nothing
            End If

            ' Runs for source and destination files alike, after any upload has been completed.
            CloseFile(CopyStats, DoSetAttrs)

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(ErrNum)
        End Try
    End Sub

    ''' <summary>
    ''' The FTP close for a destination archive. It has no source-file case, always handles
    ''' m_DestinationPathInfo, and reopens the attribute file through m_FtpClass instead of a
    ''' storage client.
    ''' </summary>
    Public Sub FTPArchiveClose(ByVal RequestInfo As MELRADEXFileUtility, ByVal CopyStats As CopyStats, ByVal FileRequest As FileTaskRequest, ByVal ActnPath As ActionPath, ByVal CreateAttrFileForCopy As Boolean)
        Dim DoFileDatesAndAttrs As Boolean
        Dim ErrNum As Integer
        Dim ArchType As MELRADEXEnums.ArchInternalTypes
        Try
            ErrNum = cSPI.MELRADEXEnter(ModuleName & ".FTPArchiveClose")
            ' One flag controls both date keeping and the attribute-file switch. Export and import
            ' flags are not consulted here.
            DoFileDatesAndAttrs = ((Not RequestInfo Is Nothing) AndAlso (RequestInfo.Flags And MELRADEXFileUtility.UtilityFlags.PreserveDates) <> 0)
            ArchType = ArchiveExtractType(m_DestinationPathInfo.FileNameAndExt)
            If DoFileDatesAndAttrs Then
                If m_FileRequest2.NewEventDate <= MELRADEXBase.DBDateZero Then
                    m_FileRequest2.NewEventDate = m_FileRequest2.NewModificationDate
                    If m_FileRequest2.NewEventDate < m_FileRequest2.NewCreateDate Then m_FileRequest2.NewEventDate = m_FileRequest2.NewCreateDate
                    If ArchType <> MELRADEXEnums.ArchInternalTypes.ArchLockInfo Then m_FileRequest2.NewEventDate = DateTime.UtcNow
                End If
            End If

            If ArchType = MELRADEXEnums.ArchInternalTypes.ArchLockInfo Then
                If DoFileDatesAndAttrs OrElse CreateAttrFileForCopy Then
                    Dim X As Integer
                    Dim AttrFileNameForCopy As String
                    If CreateAttrFileForCopy Then
                        ' Only the copy branch closes the current FTP file before the attribute
                        ' file is opened.
                        m_FtpClass.CloseFile(True, CopyStats, JobState)
                        Dim FileNameLen As Integer = m_DestinationPathInfo.FileName.Length
                        Dim Name As String = m_DestinationPathInfo.FileName.Substring(0, FileNameLen - 5)
                        X = Name.LastIndexOf("~")
                        If X < 0 Then
                            Throw New ApplicationException("Archive file name format not recognized.")
                        End If

                        AttrFileNameForCopy = m_DestinationPathInfo.FileName.Substring(0,
                                                X) & $"~{ActnPath.ArchiveAttrVersionNum:D4}K.~~A"
                        m_DestinationPathInfo = New MELRADEXPathInfo(m_DestinationPathInfo.Directory & AttrFileNameForCopy)
                        ' With a temp folder, the local work path stays unchanged and only the
                        ' destination moves to the attribute file. Without one, both point at it.
                        If Not m_FtpClass.Properties.UseTempFolder Then m_FilePathInfo = m_DestinationPathInfo
                    ElseIf DoFileDatesAndAttrs Then
                        ' Without a copy, both the destination and the local work path point at
                        ' the name ArchiveBuildName gives for ActnPath.FileName.
                        Dim AttrFileName As String = FileTask.ArchiveBuildName(ActnPath.FileName, ActnPath.ArchiveAttrVersionNum, MELRADEXEnums.ArchInternalTypes.ArchSimStreamSet)
                        m_DestinationPathInfo = New MELRADEXPathInfo(m_DestinationPathInfo.Directory & AttrFileName)
                        m_FilePathInfo = m_DestinationPathInfo
                    End If
                    ' PrepareForCopy(0) gives the stream that SetArchiveFileAttributes writes to,
                    ' now or in the later close call after the early return below.
                    m_FtpClass.OpenFile(m_FilePathInfo, m_OpenDesiredAccess, m_DestinationPathInfo)
                    m_FileStream = m_FtpClass.PrepareForCopy(0)

                    ArchType = MELRADEXEnums.ArchInternalTypes.ArchSimStreamSet
                    ActnPath.Flags = ActnPath.Flags Or ActionPath.ActionPathFlags.ProcessingMultiStreamArchAttr
                    If CreateAttrFileForCopy Then
                        m_CanWriteArchSimStreams = True
                        Return
                    End If
                End If
            End If

            If m_CanWriteArchSimStreams AndAlso ArchType = MELRADEXEnums.ArchInternalTypes.ArchSimStreamSet Then
                SetArchiveFileAttributes(m_FileRequest2.NewAttributes)
            End If

            If DoFileDatesAndAttrs Then
                Select Case ArchType
                    Case MELRADEXEnums.ArchInternalTypes.ArchSimStreamSet, MELRADEXEnums.ArchInternalTypes.SerializedStream, MELRADEXEnums.ArchInternalTypes.ArchLockInfo
                        SetArchiveFileAttributes(m_FileRequest2.NewAttributes)
                        SetArchiveDates(m_DestinationPathInfo, True, m_FileRequest2.NewCreateDate, m_FileRequest2.NewEventDate)

                        If (m_FileRequest2.SecurityDescriptor IsNot Nothing AndAlso m_FileRequest2.SecurityDescriptor.Length <> 0) OrElse
                        m_RestoreSecurityDescriptor IsNot Nothing Then

                            Dim DaclAutoInheriting As Boolean = False
                            Select Case ArchType
                                Case MELRADEXEnums.ArchInternalTypes.ArchLiteDirObject, MELRADEXEnums.ArchInternalTypes.SerializedStream
                                    DaclAutoInheriting = True
                            End Select

                            If Not m_FileRequest2.SecurityDescriptor Is Nothing Then
                                m_RestoreSecurityDescriptor = New CommonSecurityDescriptor(DaclAutoInheriting, DaclAutoInheriting, m_FileRequest2.SecurityDescriptor, 0)
                            End If

                            Dim SecurityRestore As New MELRADEXSecurityDescriptor
                            SecurityRestore.Flags = m_FileRequest2.SecFlags
                            SecurityRestore.NetType = m_FileRequest2.NetType
                            SecurityRestore.SecInfo = m_FileRequest2.SecInfo
                            SecurityRestore.SecurityDescriptor = m_RestoreSecurityDescriptor
                            SetSecurityDescriptor(SecurityRestore, DaclAutoInheriting, True, m_DestinationPathInfo)
                        End If
                End Select
            End If
            ' Closes with attribute setting turned off, since attributes were written as an
            ' archive record above if they were wanted at all.
            CloseFile(CopyStats, False, Nothing)
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(ErrNum)
        End Try
    End Sub

#Region " IDisposable Support "
#End Region
End Class
