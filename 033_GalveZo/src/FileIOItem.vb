' Lists the entries of one search across FTP, Azure Blob, Amazon S3 and local or network Windows
' paths, and turns each entry into a MELRADEXFindDataMember. FindFirstFile picks the backend from
' the FindData. Cloud results land in FindData.FindDataMembers, while FTP and Windows results are
' enqueued on DataMembersQueue, with BuffBytesAvailable reduced for each local member. For Windows
' paths the Win32 find handle stays in m_FindHandle after the call, and FindNextFile is called to
' carry on wildcard searches. CreateMELRADEXFindDataMember adds reparse, FRN, security and
' archive-date data to each entry. GetReparsePath reads the target a symbolic link or junction
' points to.
Option Explicit On

Imports System.IO
Imports System.Threading
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles   'needed for SafeFileHandle
Imports DallaTix
Imports ZendaTec
Imports LandaRia
Imports SPIStdBaseWLib
Imports ElvaVo
Imports RalveTec

Partial Friend Class FileIOItem
    Implements IDisposable

    ''' <summary>
    ''' Prefix for the trace names passed to MELRADEXEnter, such as ModuleName &amp;
    ''' ".FindFirstFile".
    ''' </summary>
    Private ModuleName As String
    'define constants used in determining reparse point type

    Private m_FindHandle As MELRADEXSafeFindHandle
    ''' <summary>
    ''' Set to FindData.SearchPath on every pass through the FindFirstFile loop.
    ''' </summary>
    Private m_FilePathInfo As MELRADEXPathInfo
    ''' <summary>
    ''' Last Win32 error, or mapped error, seen by this object; also logged after GetArchiveDates
    ''' fails in CreateMELRADEXFindDataMember.
    ''' </summary>
    Private m_LastError As ElvaVo.WinAPIs.APIErrors

    ''' <summary>
    ''' Replaced by every FTP search with the connection that GetFTPConnection returns for that
    ''' FindData.
    ''' </summary>
    Private m_FtpClass As MELRADEXFtp

    ''' <summary>
    ''' A new instance is built from the FindData credentials on every Azure search, so nothing
    ''' carries over between searches.
    ''' </summary>
    Private m_AzureBlobServices As AzureBlobStorage
    ''' <summary>
    ''' A new instance is built on every S3 search from the region and the processed key values.
    ''' </summary>
    Private m_AmazonS3Services As AmazonS3

    ''' <summary>
    ''' Once True, FindFirstFile no longer rethrows caught exceptions and returns whatever
    ''' ReturnValue held.
    ''' </summary>
    Private disposedValue As Boolean

#Region "FileIO Operations"

    ''' <summary>
    ''' Returns True when the search completed, including with no matches. Returns False when an
    ''' error ended it, normally with FindData.ErrorCode or m_LastError set. AtEOF is filled only by
    ''' the cloud branches; the local branch passes it on to FindNextFile.
    ''' </summary>
    Public Function FindFirstFile(FindData As MELRADEXFindData, DataMembersQueue As Queue(Of MELRADEXFindDataMember), ByRef BuffBytesAvailable As Integer, ByRef AtEOF As Boolean) As Boolean
        Dim LogLevel As Integer
        ' Deadline 60000 beyond the current HighResTimer reading; only the ERROR_NETNAME_DELETED
        ' retry checks it.
        Dim HighResTimeout As Double = SPIBaseW.HighResTimer + 60000
        ' The log's buffered-line limit is saved here, lowered for the call, and put back in
        ' Finally even when an exception escapes.
        Dim BufferedLinesMaxSave As Integer = cSPI.cMELRADEXLog.BufferedLinesMax
        Dim ReturnValue As Boolean = False

        AtEOF = False
        Try
            cSPI.cMELRADEXLog.BufferedLinesMax = ServiceBus.DefaultBufferedLinesMax
            LogLevel = cSPI.MELRADEXEnter(ModuleName & ".FindFirstFile", MELRADEXBase.EnterExitTraceLevels.Normal)
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(FindData.ToString, True, True)
            End If

            ' A wildcard in the name selects enumeration mode: every entry found is taken and
            ' FindNextFile keeps reading. Without a wildcard the search is an exact lookup of one
            ' name.
            Dim UseFindFirstFileEx As Boolean = FindData.SearchPath.FileNameAndExt.Contains("*") OrElse FindData.SearchPath.FileNameAndExt.Contains("?")

            ' Every branch leaves with Exit While except the ERROR_NETNAME_DELETED retry, which
            ' loops back to close the handle and search again.
            While True
                m_FilePathInfo = FindData.SearchPath
                If FindData.IsFTPPath Then
                    ' FTP results go straight into DataMembersQueue and BuffBytesAvailable through
                    ' EnumerateFolder, and the FTP branch always reports success.
                    m_FtpClass = MELRADEXFtp.GetFTPConnection(FindData.FtpProperties)
                    m_FtpClass.EnumerateFolder(FindData, DataMembersQueue, BuffBytesAvailable, JobState)
                    ReturnValue = True
                    Exit While
                ElseIf FindData.StorageType = MELRADEXEnums.StorageModeEnum.chAzureBlobStorage Then
                    'Azure Blob Storage lookup 
                    Dim SAProfile As New AzureStorageAccountProfile()

                    SAProfile.AccessName = FindData.ServerName
                    SAProfile.AccountName = ""
                    SAProfile.AccountType = 0
                    ' Both credentials go through g_cFileIOService.ProcessValue before use; the
                    ' user name maps to Reg1 and the password to Reg2.
                    SAProfile.Reg1 = g_cFileIOService.ProcessValue(FindData.PathUserName)
                    SAProfile.Reg2 = g_cFileIOService.ProcessValue(FindData.PathPassword)

                    m_AzureBlobServices = New AzureBlobStorage(cSPI, SAProfile)

                    Dim AzureBrowseRequest As New BrowseRequest
                    With AzureBrowseRequest
                        .RequestId = Guid.NewGuid
                        .AgentReg1 = ""
                        .AgentReg2 = ""
                        .BrowseClassId = Guid.Empty
                        .ExceptionData = Nothing
                        ' The starting browse flags come from this fixed value; the same value is
                        ' used for S3.
                        .Flags = CType(24, BrowseRequest.BrowseFlags)
                        .NumberToReturn = FindData.FilesToReturn
                        .RequestId = Guid.NewGuid
                        .RequestType = BrowseRequest.RequestTypes.Browse
                        .StorageAccessName = ""
                        .StorageType = MELRADEXEnums.StorageModeEnum.chAzureBlobStorage
                        .Path = FindData.SearchPath.FullPath
                        ' With the find-first flag set, the path is rebuilt from volume, parent id
                        ' and name. VolumePath "v\a", ParentFolderId 7 and name "x.txt" give
                        ' "v\a\~~7\x.txt", while VolumePath "v" gives "v~~7\x.txt". The backslash
                        ' is added only when VolumePath already contains one.
                        If FindData.Flags And FindDataRequestFlags.M_FRFFindFirstFile Then
                            Dim VolumeName = FindData.VolumePath
                            If VolumeName.Contains("\") Then
                                VolumeName += "\"
                            End If
                            .Path = String.Format("{0}~~{1}\{2}", VolumeName, FindData.ParentFolderId, FindData.SearchPath.FileNameAndExt)
                        End If
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(AzureBrowseRequest.ToString, True, True)
                    End With
                    m_AzureBlobServices.EnumerateAzure(AzureBrowseRequest)
                    ' EnumerateAzure updates the request flags, and the AtEOF bit tells the caller
                    ' whether more entries remain.
                    AtEOF = (AzureBrowseRequest.Flags And BrowseRequest.BrowseFlags.AtEOF)

                    ' A failed listing returns False with m_LastError set to ERROR_PATH_NOT_FOUND,
                    ' and FindDataMembers is left untouched.
                    If AzureBrowseRequest.ExceptionData IsNot Nothing Then
                        m_LastError = WinAPIs.APIErrors.ERROR_PATH_NOT_FOUND
                        Exit While
                    End If


                    ' The array is sized to the object count. Zero objects gives ReDim(-1), an
                    ' empty array, and CopyTo is skipped in that case.
                    ReDim FindData.FindDataMembers(CType(AzureBrowseRequest.EnumeratedObjects, Object()).Count - 1)
                    If CType(AzureBrowseRequest.EnumeratedObjects, Object()).Count <> 0 Then CType(AzureBrowseRequest.EnumeratedObjects, Object()).CopyTo(FindData.FindDataMembers, 0)

                    If AzureBrowseRequest.ExceptionData IsNot Nothing Then
                        FindData.ErrorCode = AzureBrowseRequest.ExceptionData.ErrNumber
                    Else
                        ReturnValue = True
                    End If

                    Exit While
                ElseIf FindData.StorageType = MELRADEXEnums.StorageModeEnum.chAmazonS3 Then
                    'Amazon S3 Storage lookup 

                    Dim S3Profile As New AmazonS3Profile

                    ' The AccessKey is filled from PathPassword and the AccessKeyId from
                    ' PathUserName, both after ProcessValue.
                    S3Profile.AccessKey = g_cFileIOService.ProcessValue(FindData.PathPassword)
                    S3Profile.AccessKeyId = g_cFileIOService.ProcessValue(FindData.PathUserName)
                    S3Profile.RegionName = FindData.AmazonRegionName

                    m_AmazonS3Services = New AmazonS3(S3Profile, cSPI)

                    Dim S3BrowseRequest As New BrowseRequest
                    With S3BrowseRequest
                        .RequestId = Guid.NewGuid
                        .AgentReg1 = ""
                        .AgentReg2 = ""
                        .BrowseClassId = Guid.Empty
                        .ExceptionData = Nothing
                        .Flags = CType(24, BrowseRequest.BrowseFlags)
                        .NumberToReturn = FindData.FilesToReturn
                        .RequestId = Guid.NewGuid
                        .RequestType = BrowseRequest.RequestTypes.Browse
                        .StorageAccessName = ""
                        .StorageType = MELRADEXEnums.StorageModeEnum.chAmazonS3
                        .StorageRegion = FindData.AmazonRegionName
                        .Path = FindData.SearchPath.FullPath
                        If FindData.Flags And FindDataRequestFlags.M_FRFFindFirstFile Then
                            Dim VolumeName = FindData.VolumePath
                            If VolumeName.Contains("\") Then
                                VolumeName += "\"
                            End If
                            .Path = String.Format("{0}~~{1}\{2}", VolumeName, FindData.ParentFolderId, FindData.SearchPath.FileNameAndExt)
                        End If
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(S3BrowseRequest.ToString, True, True)
                    End With
                    m_AmazonS3Services.EnumerateS3(S3BrowseRequest)
                    ' As in the Azure branch, AtEOF is read from the flags that EnumerateS3
                    ' returns.
                    AtEOF = (S3BrowseRequest.Flags And BrowseRequest.BrowseFlags.AtEOF)

                    ' A failed listing (a missing bucket) has no members: its error goes to
                    ' ErrorCode and False is returned.
                    If S3BrowseRequest.ExceptionData IsNot Nothing Then
                        FindData.ErrorCode = S3BrowseRequest.ExceptionData.ErrNumber
                        Exit While
                    End If
                    ' Sized the same way as for Azure: an empty listing leaves an empty array and
                    ' still returns True.
                    ReDim FindData.FindDataMembers(CType(S3BrowseRequest.EnumeratedObjects, Object()).Count - 1)
                    If CType(S3BrowseRequest.EnumeratedObjects, Object()).Count <> 0 Then CType(S3BrowseRequest.EnumeratedObjects, Object()).CopyTo(FindData.FindDataMembers, 0)
                    ReturnValue = True
                    Exit While
                Else
                    'Local or Network
                    Dim WinFindData As New WinAPIs.WIN32_FIND_DATA

                    'Microsoft says not to call FindClose until we are done searching files.
                    'but based on attempts to find SharingViolation exceptions on the firstread during the restart search,
                    'it looks like we need to close the preivous handle so the win32 resources can be freed up.  
                    If m_FindHandle IsNot Nothing Then
                        If Not m_FindHandle.IsInvalid Then
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Closing existing handle. Handle=0x{0:x} ", m_FindHandle.HandlePtr), True, True)
                            m_FindHandle.Close()
                            If m_FindHandle.IsClosed Then
                                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("FindClose Success. Handle=0x{0:x} ", m_FindHandle.HandlePtr), True, True)
                            Else
                                ' A handle that is still not closed after Close() has its Win32
                                ' error recorded.
                                m_LastError = CType(Marshal.GetLastWin32Error(), WinAPIs.APIErrors)
                                If cSPI.cMELRADEXLog.LogIsActive Then
                                    cSPI.cMELRADEXLog.InsertMsg(String.Format("FindClose Failure. Handle=0x{0:x}, Error={1} {2}", m_FindHandle.HandlePtr, m_LastError, SPIBaseW.DecodeAPIError(m_LastError)), True, True)
                                    FindData.ErrorCode = CInt(m_LastError)
                                    m_FindHandle = Nothing
                                    Exit While
                                End If
                            End If
                        End If
                        ' Cleared whether or not the handle was valid, so a failed new search
                        ' never leaves the old handle behind.
                        m_FindHandle = Nothing
                    End If


                    ' Before searching, the parent directory is checked on its own with security
                    ' retrieval turned off. The caller's path and security selection are restored
                    ' on every route out of this block.
                    Dim SaveSearchPath = FindData.SearchPath
                    Dim SaveSecurityToReturn = FindData.SecurityToReturn
                    Dim SearchPath = cSPI.MELRADEX_GetDirFromPath(SaveSearchPath.FullPath, False)
                    ' Only a two-character path with a colon at index 1, a bare drive such as
                    ' "C:", skips the check. "C:\Data" and any other path are checked first.
                    If (SearchPath.Length = 2 AndAlso SearchPath(1) <> ":") _
                        OrElse (SearchPath.Length <> 2) Then

                        FindData.SecurityToReturn = 0
                        FindData.SearchPath = New MELRADEXPathInfo(SearchPath, False, False, 0, False, 0, "")

                        ' The folder check fails. ERROR_PATH_NOT_FOUND returns True with nothing
                        ' found, so a missing folder reads as an empty one. Any other ErrorCode
                        ' GetFindData left makes the method return False.
                        If GetFindData(FindData) = False Then
                            FindData.SearchPath = SaveSearchPath
                            FindData.SecurityToReturn = SaveSecurityToReturn
                            If FindData.ErrorCode = CInt(WinAPIs.APIErrors.ERROR_PATH_NOT_FOUND) Then
                                ReturnValue = True
                            End If
                            If cSPI.cMELRADEXLog.LogIsActive Then
                                cSPI.cMELRADEXLog.InsertMsg("Skipping folder that does not exist or is recursive reparse.", True, True)
                            End If
                            Exit While
                        End If
                    End If

                    FindData.SearchPath = SaveSearchPath
                    FindData.SecurityToReturn = SaveSecurityToReturn

                    ' FindFirstFileEx is used only on systems that pass the Win7 test and only for
                    ' wildcard searches. FindExInfoBasic skips the short 8.3 name, and the
                    ' large-fetch flag asks the system for bigger batches.
                    If cSPI.MELRADEX_IsWin7 AndAlso UseFindFirstFileEx Then
                        Dim FFEFlags As WinAPIs.FindExFlags = 0
                        If UseFindFirstFileEx Then
                            FFEFlags = WinAPIs.FindExFlags.FIND_FIRST_EX_LARGE_FETCH
                        End If

                        m_FindHandle = WinAPIs.FindFirstFileEx(FindData.SearchPath.InternalPath(False), WinAPIs.FindExInfoLevels.FindExInfoBasic, WinFindData, WinAPIs.FindExSearchOps.FindExSearchNameMatch, IntPtr.Zero, FFEFlags)

                    Else
                        ' Exact lookups, and all searches on older systems, use plain
                        ' FindFirstFile.
                        m_FindHandle = WinAPIs.FindFirstFile(FindData.SearchPath.InternalPath(False), WinFindData)
                    End If

                    If m_FindHandle.IsInvalid Then
                        ' The Win32 error is read straight after the failed call, before logging
                        ' can overwrite it.
                        m_LastError = CType(Marshal.GetLastWin32Error(), WinAPIs.APIErrors)
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("FindFirstFile failed for search path {0}, error={1} {2}", FindData.SearchPath, m_LastError, SPIBaseW.DecodeAPIError(m_LastError)), True, True)

                        'when there are no files in the folder ERROR_FILE_NOT_FOUND is set.
                        If m_LastError = WinAPIs.APIErrors.ERROR_FILE_NOT_FOUND _
                            OrElse CInt(m_LastError) = 267 Then
                            ReturnValue = True
                            Exit While
                        End If

                        'for FailCode64 retry till timeout.
                        If m_LastError = WinAPIs.APIErrors.ERROR_NETNAME_DELETED Then
                            If SPIBaseW.HighResTimer < HighResTimeout Then
                                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Retrying IO operation after ERROR_NETNAME_DELETED", True, True)
                                cSPI.MELRADEX_SleepRandom(500, 1500)
                                WinAPIs.SetLastError(0)
                            Else
                                Exit While
                            End If
                        Else
                            ' Any other failure is handed to the caller in ErrorCode and the
                            ' method returns False.
                            FindData.ErrorCode = CInt(m_LastError)
                            Exit While
                        End If
                    Else
                        ' Test hook: a "*" search in a folder ending "\MELRADEXForceTimeoutError\"
                        ' on one named host blocks for six minutes.
                        If FindData.SearchPath.FileName = "*" AndAlso FindData.SearchPath.Directory.EndsWith("\MELRADEXForceTimeoutError\") AndAlso MachineName.LocalMachine.ComputerNameUpper = "TESTHOST.EXAMPLE" Then
                            If cSPI.cMELRADEXLog.LogIsActive Then
                                cSPI.cMELRADEXLog.InsertMsg("Forcing timeout error.", True, True)
                            End If
                            ' Loops on UtcNow in one-second sleeps until six minutes have passed.
                            Dim EndTime As DateTime = Date.UtcNow.AddMinutes(6)
                            Do While Date.UtcNow < EndTime
                                System.Threading.Thread.Sleep(1000)
                            Loop
                        End If
                        ' The "." and ".." entries and names starting with the "~~SureSync" prefix
                        ' are never returned. FindNextFile is called with True to move past them,
                        ' in exact lookups too.
                        If WinFindData.cFileName = "." OrElse WinFindData.cFileName = ".." OrElse WinFindData.cFileName.StartsWith("~~SureSync") Then
                            'Windows SMB does not provide these entries,
                            'so FindFirstFile can't fail Citrx FTP does return them.
                            If cSPI.cMELRADEXLog.LogIsActive Then
                                cSPI.cMELRADEXLog.InsertMsg(String.Format("Skipping cFileName='{0}', dwFileAttributes={1}", WinFindData.cFileName, WinFindData.dwFileAttributes), True, True)
                            End If
                            FindNextFile(FindData, DataMembersQueue, BuffBytesAvailable, AtEOF, True)
                        ElseIf FindData.IsArchivePath AndAlso (WinFindData.dwFileAttributes And WinAPIs.FileAttributes.FILE_ATTRIBUTE_DIRECTORY) = 0 AndAlso Not WinFindData.cFileName.EndsWith(".~~A") Then
                            If cSPI.cMELRADEXLog.LogIsActive Then
                                cSPI.cMELRADEXLog.InsertMsg(String.Format("Skipping Non-archive file in the archive folder: '{0}'", WinFindData.cFileName), True, True)
                            End If

                            'need to keep looking 
                            If UseFindFirstFileEx Then
                                FindNextFile(FindData, DataMembersQueue, BuffBytesAvailable, AtEOF, True)
                            End If
                        ElseIf UseFindFirstFileEx OrElse WinFindData.cFileName.Equals(FindData.SearchPath.FileNameAndExt, StringComparison.InvariantCultureIgnoreCase) Then
                            Dim WinFindDataMember As MELRADEXFindDataMember = CreateMELRADEXFindDataMember(WinFindData, FindData)
                            ' Members whose SecurityError is 1235 are built but never queued, so
                            ' they use none of the buffer budget.
                            If CInt(WinFindDataMember.SecurityError) <> 1235 Then
                                DataMembersQueue.Enqueue(WinFindDataMember)
                                'estimate a new FindDataMembersBuffUsed size if we add this dataMember.
                                BuffBytesAvailable -= CInt(WinFindDataMember.ClassSize * 1.3)
                            End If
                            If UseFindFirstFileEx Then
                                FindNextFile(FindData, DataMembersQueue, BuffBytesAvailable, AtEOF, True)
                            End If
                        Else
                            If cSPI.cMELRADEXLog.LogIsActive Then
                                cSPI.cMELRADEXLog.InsertMsg(String.Format("Search for '{0}' found and ignored cFileName='{1}', dwFileAttributes={2}", FindData.SearchPath.FileNameAndExt, WinFindData.cFileName, WinFindData.dwFileAttributes), True, True)
                            End If
                        End If
                    End If

                    ' Every local route that reaches here returns True, whether or not anything
                    ' was queued.
                    ReturnValue = True
                    Exit While
                End If
            End While

        Catch Err As Azure.RequestFailedException
            'If I don't do this, then in Item.vb wrong error gets reported to the user from AppErrorMsg 
            If Not disposedValue Then
                SPI_AssertErrAttach(Err, "", "")
                Dim Ex As LandaRia.MELRADEXException = cSPI.MELRADEXErr_LastException
                If AddAzureStorageExceptionData(Err, Ex) Then
                    Throw Ex
                Else
                    Throw
                End If
            End If

        Catch Err As Exception
            If Not disposedValue Then
                SPI_AssertErrAttach(Err, "", "")
                Throw
            End If
        Finally
            ' Runs on success, failure and exception alike. It logs any ErrorCode, closes the
            ' trace entry and restores the log's buffered-line limit.
            If FindData.ErrorCode <> 0 Then
                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("FindData.ErrorCode={0} {1}", FindData.ErrorCode, SPIBaseW.DecodeAPIError(FindData.ErrorCode)), True, True)
                End If
            End If
            cSPI.MELRADEXExit(LogLevel)
            cSPI.cMELRADEXLog.BufferedLinesMax = BufferedLinesMaxSave
        End Try

        Return ReturnValue
    End Function


    ''' <summary>
    ''' Builds one member from a Win32 find record, then adds reparse data, a directory FRN,
    ''' security descriptors and archive dates according to the FindData flags and the member's
    ''' attributes.
    ''' </summary>
    Private Function CreateMELRADEXFindDataMember(WinFindData As WinAPIs.WIN32_FIND_DATA, FindData As MELRADEXFindData) As MELRADEXFindDataMember
        Dim LogLevel As Integer

        Try
            LogLevel = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, MELRADEXBase.EnterExitTraceLevels.Normal)
            ' The member is created with the FRN and duplicate-detection request bits taken from
            ' FindData.Flags.
            CreateMELRADEXFindDataMember = New MELRADEXFindDataMember(WinFindData, FindData.Flags And FindDataRequestFlags.M_FRFFindWithFRN, FindData.Flags And FindDataRequestFlags.M_FRFDetectDuplicates)

            ' Reparse points get their extra data from GetReparseData, which may set SecurityError
            ' on the member.
            If WinFindData.dwFileAttributes And WinAPIs.FileAttributes.FILE_ATTRIBUTE_REPARSE_POINT Then
                GetReparseData(WinFindData, FindData, CreateMELRADEXFindDataMember)
            End If

            If cSPI.IsMFT Then
                ' In MFT mode, a directory whose FRN is still 0:0 after construction has its FRN
                ' looked up separately.
                If CreateMELRADEXFindDataMember.FRN.FRN1 = 0 AndAlso CreateMELRADEXFindDataMember.FRN.FRN2 = 0 _
                    AndAlso (WinFindData.dwFileAttributes And WinAPIs.FileAttributes.FILE_ATTRIBUTE_DIRECTORY) <> 0 Then

                    'Folder FRN is needed for directory links and restore to restore to a new target directory
                    GetFRNForDataMember(WinFindData, FindData, CreateMELRADEXFindDataMember)
                End If
            End If

            With CreateMELRADEXFindDataMember
                ' Security is read only when the caller asked for some security information and
                ' the member is not already marked with error 1235.
                If FindData.SecurityToReturn <> WinAPIs.SECURITY_INFORMATION.NO_SECURITY_SET _
                    AndAlso .SecurityError <> 1235 Then 'invalid reparse point

                    Dim SecComm As New MELRADEXSecurityDescriptor
                    SecComm.SecInfo = FindData.SecurityToReturn
                    ' The entry's full path is the search path's drive or share, then its
                    ' directory, then the entry's file name.
                    Dim FilePath As New MELRADEXPathInfo(FindData.SearchPath.DriveOrShare(False) & FindData.SearchPath.Directory & .FileName, False, False, 0, False, 0, "")
                    SecComm.FilePath = FilePath
                    Dim SkipFileSecurity As Boolean = False
                    SecComm.Flags = 0
                    Dim GetArchiveSecurity As Boolean
                    Dim ArchiveType As MELRADEXEnums.ArchInternalTypes = 0
                    ' A ".~~A" suffix marks an archive item, and its internal archive type decides
                    ' how its security is handled.
                    GetArchiveSecurity = .FileName.EndsWith(".~~A")
                    If GetArchiveSecurity Then
                        ArchiveType = ArchiveExtractType(.FileName)
                    End If

                    If GetArchiveSecurity AndAlso (.FileIOAttributes And FileAttributes.Directory) = 0 AndAlso (.FileIOAttributes And FileAttributes.Encrypted) = 0 Then
                        'decide if file should be opened to read the security info.
                        'we should avoid reading any type of file except type ZipAll.
                        'otherwise we would alter the LastAccessDate when we read the security descriptor.
                        If ArchiveType = MELRADEXEnums.ArchInternalTypes.chInternalZipAll OrElse ArchiveType = MELRADEXEnums.ArchInternalTypes.chInternalDMGDecompress Then
                            SkipFileSecurity = True
                        End If
                    ElseIf FindData.IsArchivePath OrElse GetArchiveSecurity Then
                        'avoid accessing items in archvie folders
                        If .FileIOAttributes And FileAttributes.Directory OrElse (.FileIOAttributes And FileAttributes.Encrypted) Then
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Skipping security for archive folder or archive encrypted file. ", True, True)
                            SkipFileSecurity = True
                        End If
                    End If

                    ' MFT mode still goes on even when file security was skipped. In that case
                    ' only the archive-side read below is suppressed.
                    If Not SkipFileSecurity OrElse cSPI.IsMFT Then
                        SecComm.NetType = FindData.NetType
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Will attempt to get security types {0}", FindData.SecurityToReturn), True, True)
                        Dim TrueIsDir As Boolean
                        TrueIsDir = CBool(.FileIOAttributes And FileAttributes.Directory)
                        ' Archive files of the WinMSI and ZipWinCompressFolder types are passed as
                        ' directories when their descriptors are read.
                        If FindData.IsArchivePath OrElse GetArchiveSecurity Then
                            If Not TrueIsDir Then
                                If ArchiveType = MELRADEXEnums.ArchInternalTypes.chInternalWinMSI OrElse ArchiveType = MELRADEXEnums.ArchInternalTypes.chInternalZipWinCompressFolder Then
                                    TrueIsDir = True
                                End If
                            End If
                        End If
                        ' For archive items in MFT mode, the call with False fills .Security and
                        ' the call with True fills .ArchiveSecurity. The second call runs only
                        ' when file security is not skipped, and a failure in either one writes
                        ' SecurityError, the later call winning.
                        If GetArchiveSecurity AndAlso cSPI.IsMFT Then
                            If Not GetSecurityDescriptor(SecComm, TrueIsDir, False) Then
                                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("GetSecurityDescriptor for file security failed with error={0}", SecComm.ErrorCode), True, True)
                                .SecurityError = SecComm.ErrorCode
                            Else
                                ' The array is sized to the descriptor's BinaryLength so
                                ' GetBinaryForm can write the whole descriptor from offset 0.
                                ReDim .Security(SecComm.SecurityDescriptor.BinaryLength - 1)
                                SecComm.SecurityDescriptor.GetBinaryForm(.Security, 0)
                            End If
                            If Not SkipFileSecurity Then
                                If Not GetSecurityDescriptor(SecComm, TrueIsDir, True) Then
                                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("GetSecurityDescriptor for archive security failed with error={0}", SecComm.ErrorCode), True, True)
                                    .SecurityError = SecComm.ErrorCode
                                Else
                                    ReDim .ArchiveSecurity(SecComm.SecurityDescriptor.BinaryLength - 1)
                                    SecComm.SecurityDescriptor.GetBinaryForm(.ArchiveSecurity, 0)
                                End If
                            End If
                        ElseIf Not GetSecurityDescriptor(SecComm, TrueIsDir, True) Then
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("GetSecurityDescriptor failed with error={0}", SecComm.ErrorCode), True, True)
                            .SecurityError = SecComm.ErrorCode
                        Else
                            ReDim .Security(SecComm.SecurityDescriptor.BinaryLength - 1)
                            SecComm.SecurityDescriptor.GetBinaryForm(.Security, 0)
                        End If

                    End If

                    'get the archive create date and event date 
                    If GetArchiveSecurity AndAlso cSPI.IsMFT Then
                        If ArchiveType = MELRADEXEnums.ArchInternalTypes.chInternalDMGCompress OrElse ArchiveType = MELRADEXEnums.ArchInternalTypes.chInternalZipWinCompressFolder OrElse ArchiveType = MELRADEXEnums.ArchInternalTypes.chInternal7Zip Then

                            Dim ArchivePath As New MELRADEXPathInfo(FindData.SearchPath.DriveOrShare(False) & FindData.SearchPath.Directory & .FileName, False, False, 0, False, 0, "")
                            ' Mobile matching is switched on for the S3, Azure Blob and BackBlaze
                            ' storage types.
                            Dim UseMobileMatching As Boolean = (FindData.StorageType = MELRADEXEnums.StorageModeEnum.chAmazonS3 OrElse FindData.StorageType = MELRADEXEnums.StorageModeEnum.chAzureBlobStorage OrElse FindData.StorageType = MELRADEXEnums.StorageModeEnum.chBackBlaze)
                            ' A failure here is only logged; the member is still returned without
                            ' those dates.
                            If Not GetArchiveDates(ArchivePath, UseMobileMatching, .ArchiveCreateDate, .ArchiveEventDate) Then
                                If cSPI.cMELRADEXLog.LogIsActive Then
                                    cSPI.cMELRADEXLog.InsertMsg(String.Format("GetArchiveDates for archive failed with error={0}", m_LastError), True, True)
                                End If
                            End If
                        End If
                    End If

                End If

                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(CreateMELRADEXFindDataMember.ToString, True, True)
            End With

        Catch ex As Exception
            ' Errors are attached and rethrown to the caller, and Finally still closes the trace
            ' entry.
            SPI_AssertErrAttach(ex, "", "")
            Throw

        Finally
            cSPI.MELRADEXExit(LogLevel)
        End Try
    End Function


#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Returns the fully qualified target of a symbolic link or junction. It returns "" when the
    ''' file can't be opened, the reparse data can't be read, the tag is another kind, or the
    ''' junction is a volume mount point.
    ''' </summary>
    Private Function GetReparsePath(FilePath As String) As String

        GetReparsePath = ""

        ' Backup semantics allow a directory to be opened, and the open-reparse-point flag opens
        ' the link itself rather than its target. All share modes are allowed so other users of
        ' the file are not blocked.
        Dim FileHandle As SafeFileHandle = WinAPIs.CreateFile(FilePath, WinAPIs.GENERIC_READ, (WinAPIs.FILE_SHARE_READ Or WinAPIs.FILE_SHARE_WRITE Or WinAPIs.FILE_SHARE_DELETE), Nothing, WinAPIs.OPEN_EXISTING, (WinAPIs.FILE_FLAG_BACKUP_SEMANTICS Or WinAPIs.FILE_FLAG_OPEN_REPARSE_POINT), Nothing)
        If FileHandle.IsInvalid Then
            Dim LastError As WinAPIs.APIErrors = CType(Marshal.GetLastWin32Error(), WinAPIs.APIErrors)
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Error={0} when trying to open reparse point. {1}", LastError, SPIBaseW.DecodeAPIError(LastError)), True, True)
        Else
            ' Unmanaged buffer for the reparse data; it is freed once parsing ends, whether or not
            ' DeviceIoControl succeeded.
            Dim pReparseData As IntPtr = g_cBaseW.SPI_MemoryAllocate(MAXIMUM_REPARSE_DATA_BUFFER_SIZE * 2)
            Dim ReparseDataBuffer As New REPARSE_DATA_BUFFER

            Dim BytesReturned As Integer
            ' FSCTL_GET_REPARSE_POINT copies the raw reparse data into the buffer. On failure the
            ' error is only logged and "" is returned.
            If WinAPIs.DeviceIoControl(FileHandle, WinAPIs.EIOControlCode.FsctlGetReparsePoint, IntPtr.Zero, 0, pReparseData, MAXIMUM_REPARSE_DATA_BUFFER_SIZE, BytesReturned, IntPtr.Zero) = False Then
                Dim LastError As WinAPIs.APIErrors = CType(Marshal.GetLastWin32Error(), WinAPIs.APIErrors)
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Error={0} on DeviceIoControl reading reparse point. {1}", LastError, SPIBaseW.DecodeAPIError(LastError)), True, True)
            Else
                'Populate the reparse data buffer
                ReparseDataBuffer = CType(Marshal.PtrToStructure(pReparseData, GetType(REPARSE_DATA_BUFFER)), REPARSE_DATA_BUFFER)
                Dim SubstituteName, PrintName As String
                SubstituteName = ""
                PrintName = ""

                ' Offsets and lengths are in bytes, so \ 2 turns them into char indexes. For
                ' symbolic links the +2 skips the two chars taken by the 4-byte Flags field that
                ' comes before their path data.
                If ReparseDataBuffer.ReparseTag = &HA000000CUI Then          'symbolic link
                    With ReparseDataBuffer
                        SubstituteName = New String(.ReparseTarget, (.SubstituteNameOffset \ 2) + 2, .SubstituteNameLength \ 2)
                        PrintName = New String(.ReparseTarget, (.PrintNameOffset \ 2) + 2, .PrintNameLength \ 2)
                    End With

                ElseIf ReparseDataBuffer.ReparseTag = &HA0000003UI Then      'junction
                    With ReparseDataBuffer
                        SubstituteName = New String(.ReparseTarget, (.SubstituteNameOffset \ 2), .SubstituteNameLength \ 2)
                        PrintName = New String(.ReparseTarget, (.PrintNameOffset \ 2), .PrintNameLength \ 2)

                        'ensure volume mount points don't generate false errors 
                        If SubstituteName.StartsWith("\??\Volume") Then
                            SubstituteName = ""
                        End If
                    End With
                End If

                ' The "\??\" and "\\?\" prefixes are stripped, then a leading ".\". For example,
                ' "\??\C:\Target" becomes "C:\Target".
                If Len(SubstituteName) > 0 Then
                    If SubstituteName.StartsWith("\??\") Then
                        GetReparsePath = SubstituteName.Substring(4)
                    Else
                        GetReparsePath = SubstituteName
                    End If
                    If SubstituteName.StartsWith("\\?\") Then
                        GetReparsePath = GetReparsePath.Substring(4)
                    Else
                        GetReparsePath = GetReparsePath
                    End If
                    If GetReparsePath.StartsWith(".\") Then
                        GetReparsePath = GetReparsePath.Substring(2)
                    End If


                    ' Anything without a drive letter at index 1 is prefixed with
                    ' MELRADEX_GetDirFromPath(FilePath, True). An empty string cannot reach here,
                    ' and a one-char target is prefixed too.
                    If GetReparsePath.Length < 2 OrElse GetReparsePath.Substring(1, 1) <> ":" Then
                        'need to make reparse path fully qualified.
                        GetReparsePath = cSPI.MELRADEX_GetDirFromPath(FilePath, True) & GetReparsePath
                    End If

                    If cSPI.cMELRADEXLog.LogIsActive AndAlso Len(GetReparsePath) > 0 Then
                        ' The "\\?\" prefix is dropped from FilePath in the log line only.
                        If FilePath.StartsWith("\\?\") Then
                            cSPI.cMELRADEXLog.InsertMsg(String.Format("ReparsePath={0} for {1}", GetReparsePath, FilePath.Substring(4)), True, True)
                        Else
                            cSPI.cMELRADEXLog.InsertMsg(String.Format("ReparsePath={0} for {1}", GetReparsePath, FilePath), True, True)
                        End If
                    End If
                End If
            End If

            g_cBaseW.SPI_MemoryFree(pReparseData)
        End If

        ' Disposed on both routes, including when the open failed and the handle is invalid.
        If FileHandle IsNot Nothing Then
            FileHandle.Dispose()
            FileHandle = Nothing
        End If

        Return GetReparsePath
    End Function

#End Region

End Class
