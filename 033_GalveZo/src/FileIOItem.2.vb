' Lists directories and opens file streams for one file item across Win32 paths, FTP, Azure blob
' storage and Amazon S3. Each call picks its route from FindData.IsFTPPath and StorageType, where
' 2 is Azure and 6 is S3. FindNextFile and FindClose continue and end a listing whose state lives
' in shared fields (the Win32 find handle, the FTP class and the cloud service objects), so they
' follow a FindFirstFile on the same item; GetFindData describes one file. OpenAzureBlob and
' OpenAmazonS3 create their cloud service object on first use, open m_FileStream for read or
' write, and point the path-info fields and hash at the opened object. Every public method uses
' the same enter/exit tracing and error-attach handling, and rethrows unless the item is disposed.
#Region "Imports directives"
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.Win32.SafeHandles
Imports SPICommonSource.Globals
Imports SPICommonSource.cSPI
Imports SPICommonSource.MELRADEX_DIExtensions
Imports SPICommonSource.MELRADEX_Helper
Imports SPICommonSource.MELRADEX_ManagedVSS
Imports SPICommonSource.MELRADEX_METS
Imports SPICommonSource.MELRADEX_BAU
Imports SPICommonSource.MELRADEX_xmlRecord
Imports MELRADEXFileIOService.FileIOGlobals
Imports SPILicenseLib
Imports LandaRia.MELRADEXException
Imports ZendaTec.MELRADEXFileRequest
Imports ZendaTec.MELRADEXFileRequest.FileIOCmdEnum
Imports RalveTec.ServiceBus
Imports LandaRia.MELRADEXBase
Imports SPIStdBaseWLib
Imports ElvaVo
Imports ElvaVo.MELRADEXEnums
Imports ElvaVo.WinAPIs
Imports JalviLia.ThrottleMgr
Imports TIFFHelper_CloudTiff
Imports TIFFHelper_Table
Imports TIFFHelper_Tiff
Imports TIFFHelper_LibTiff

#End Region
Partial Friend Class FileIOItem : Implements IDisposable

#Region "Properties"

  ''' <summary>
  ''' Stream over the opened blob or S3 object, assigned by OpenAzureBlob or OpenAmazonS3.
  ''' </summary>
  Private m_FileStream As System.IO.Stream
  ''' <summary>
  ''' Open parameters taken from the action path's SuperOpenParams; they supply the current size for
  ''' reads and the new size, attributes and dates for writes.
  ''' </summary>
  Private m_FileRequest2 As ZendaTec.MELRADEXFileRequest2
  ''' <summary>
  ''' Holds GENERIC_READ (&amp;H80000000) for a source path or GENERIC_WRITE (&amp;H40000000) for a
  ''' destination path; OpenAmazonS3 also uses it to choose its open call.
  ''' </summary>
  Private m_OpenDesiredAccess As AccessFlags
  ''' <summary>
  ''' The open methods set this and m_DestinationPathInfo to the same path info as m_FilePathInfo.
  ''' </summary>
  Private m_FilePathInfo_PreVSS As VelvaTec.MELRADEXPathInfo
  Private m_DestinationPathInfo As VelvaTec.MELRADEXPathInfo
  ''' <summary>
  ''' Text of the full path before its first backslash, less one character, as cut by OpenAzureBlob.
  ''' </summary>
  Private m_AzureContainerName As String

#End Region
#Region "MELRADEXFindFirstFile/FindNextFile/FindClose"
  '' <param name="FindData The host-level FindData object,  </param>
  Public Function FindNextFile(ByVal FindData As ZendaTec.MELRADEXFindData, ByVal DataMembersQueue As Queue(Of ZendaTec.MELRADEXFindDataMember),
                                ByRef BuffBytesAvailable As Integer,
                                ByRef AtEOF As Boolean,
                                Optional ByVal InternalCall As Boolean = False) As Boolean
    ' Returns True when a batch was read, and False with FindData.ErrorCode set when the listing
    ' failed. FTP and Win32 results are added to DataMembersQueue, while Azure and S3 results
    ' replace FindData.FindDataMembers. The Win32 branch only ever sets AtEOF to True, so when its
    ' batch ends early the caller's value carries over.
    Dim idx As Integer
    Dim AzureBrowseReq As ZendaTec.BrowseRequest
    Const FindNextFileTimeOutMs As Double = 60000   ' Wait up to 60 seconds for FindNextFile to fail after ERROR_NETNAME_DELETED.
    Dim tTimeOut As Double = SPIBaseW.HighResTimer() + FindNextFileTimeOutMs
    ' Hard cap of two minutes on the Win32 loop. Once it is reached, BuffBytesAvailable is zeroed
    ' and the call returns True with whatever was queued, leaving AtEOF unchanged so the caller
    ' asks again.
    Dim CancelDateTimeUTC As Date = Date.UtcNow.AddMinutes(2)
    ' The log buffer limit is lowered to the default for this call and restored in Finally, even
    ' when an exception is thrown.
    Dim PrevBufferedLinesMax As Integer = cSPI.cMELRADEXLog.BufferedLinesMax

    Try
      cSPI.cMELRADEXLog.BufferedLinesMax = DefaultBufferedLinesMax
      idx = cSPI.MELRADEXEnter(ModuleName & ".FindNextFile", EnterExitTraceLevels.Normal)
      If Not InternalCall Then
        'Log all public calls, but not internal calls.
        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"MELRADEXFindData: {FindData.ToString()}", True, True)
      End If
      ' Stays False on every path that leaves through Exit Try or a swallowed exception.
      FindNextFile = False
      If FindData.IsFTPPath Then
        ' The FTP class fills the queue and the byte budget itself; AtEOF is not touched on this
        ' path.
        m_FtpClass.FillFindData(FindData, DataMembersQueue, BuffBytesAvailable)
        FindNextFile = True

      ElseIf FindData.StorageType = 2 Then 'Azure Storage
        ' ContinueEnumeration asks the Azure class for the next NumberToReturn entries of the same
        ' path, returned as files with find data.
        AzureBrowseReq = New ZendaTec.BrowseRequest
        With AzureBrowseReq
          .RequestId = Guid.NewGuid
          .AgentReg1 = ""
          .AgentReg2 = ""
          .BrowseClassId = Guid.Empty
          .ExceptionData = Nothing
          .Flags = ZendaTec.BrowseRequest.BrowseFlags.ReturnAll Or ZendaTec.BrowseRequest.BrowseFlags.DisableLogging Or ZendaTec.BrowseRequest.BrowseFlags.ReturnFiles Or ZendaTec.BrowseRequest.BrowseFlags.ReturnFileFindData
          .NumberToReturn = FindData.FilesToReturn
          .RequestId = Guid.NewGuid
          .RequestType = ZendaTec.BrowseRequest.RequestTypes.ContinueEnumeration
          .StorageAccessName = ""
          .StorageType = 2
          .Path = FindData.SearchPath.FullPath
        End With
        m_AzureBlobServices.EnumerateAzure(AzureBrowseReq)
        ' The listing FindFirstFile started goes on; its end is the FinalBatch flag the cloud class
        ' sets on the request.
        AtEOF = (AzureBrowseReq.Flags And ZendaTec.BrowseRequest.BrowseFlags.FinalBatch) <> 0
        ' A failed enumeration has no members: the call returns False with ErrorCode set.
        If AzureBrowseReq.ExceptionData IsNot Nothing Then
          FindData.ErrorCode = AzureBrowseReq.ExceptionData.ErrNumber
          Exit Try
        End If
        ' An empty batch has a count of 0, so ReDim to -1 leaves an empty array and the copy is
        ' skipped; a batch of 3 fills indices 0 to 2.
        ReDim FindData.FindDataMembers(CType(AzureBrowseReq.EnumeratedObjects, Object()).Count - 1)
        If CType(AzureBrowseReq.EnumeratedObjects, Object()).Count <> 0 Then
          CType(AzureBrowseReq.EnumeratedObjects, Object()).CopyTo(FindData.FindDataMembers, 0)
        End If
        FindNextFile = True

      ElseIf FindData.StorageType = 6 Then 'Amazon S3
        ' The S3 continuation mirrors the Azure one and adds the region name.
        AzureBrowseReq = New ZendaTec.BrowseRequest
        With AzureBrowseReq
          .RequestId = Guid.NewGuid
          .AgentReg1 = ""
          .AgentReg2 = ""
          .BrowseClassId = Guid.Empty
          .ExceptionData = Nothing
          .Flags = ZendaTec.BrowseRequest.BrowseFlags.ReturnAll Or ZendaTec.BrowseRequest.BrowseFlags.DisableLogging Or ZendaTec.BrowseRequest.BrowseFlags.ReturnFiles Or ZendaTec.BrowseRequest.BrowseFlags.ReturnFileFindData
          .NumberToReturn = FindData.FilesToReturn
          .RequestId = Guid.NewGuid
          .RequestType = ZendaTec.BrowseRequest.RequestTypes.ContinueEnumeration
          .StorageAccessName = ""
          .StorageType = 6
          .Path = FindData.SearchPath.FullPath
          .StorageRegion = FindData.AmazonRegionName
        End With
        m_AmazonS3Services.EnumerateS3(AzureBrowseReq)
        ' As for Azure, AtEOF is read before the error check, so a failed final batch still
        ' reports the end of the listing.
        AtEOF = (AzureBrowseReq.Flags And ZendaTec.BrowseRequest.BrowseFlags.FinalBatch) <> 0
        If AzureBrowseReq.ExceptionData IsNot Nothing Then
          FindData.ErrorCode = AzureBrowseReq.ExceptionData.ErrNumber
          Exit Try
        End If
        ReDim FindData.FindDataMembers(CType(AzureBrowseReq.EnumeratedObjects, Object()).Count - 1)
        If CType(AzureBrowseReq.EnumeratedObjects, Object()).Count <> 0 Then
          CType(AzureBrowseReq.EnumeratedObjects, Object()).CopyTo(FindData.FindDataMembers, 0)
        End If
        FindNextFile = True

      Else
        ' The byte budget bounds the loop: each queued member costs 1.3 times its ClassSize, so a
        ' 400-byte member removes 520. The loop stops once the budget is zero or below, and a
        ' budget of zero on entry reads nothing.
        While BuffBytesAvailable > 0      ' I use BuffBytesAvailable instead of FilesToReturn, because I am memorysize based instead of ListSize based.
          Dim Win32FindData As New WIN32_FIND_DATA
          ' Retries the single API call; it ends either with a found entry or by leaving the
          ' batch.
          Do
            ' Cleared before each attempt so a success leaves no stale error behind.
            m_LastError = 0
            If WinAPIs.FindNextFile(m_FindHandle, Win32FindData) Then Exit Do
            m_LastError = CType(Marshal.GetLastWin32Error, APIErrors)
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"FindNextFile returned ErrorCode={m_LastError} {SPIBaseW.DecodeAPIError(m_LastError)}", True, True)
            ' ERROR_ENVVAR_NOT_FOUND from the enumeration is treated as a normal end of the
            ' listing.
            If m_LastError = ERROR_ENVVAR_NOT_FOUND Then
              m_LastError = ERROR_NO_MORE_FILES
              AtEOF = True
              cSPI.cMELRADEXLog.InsertMsg("ERROR_ENVVAR_NOT_FOUND is being converted to ERROR_NO_MORE_FILES. ", True, True)
            End If

            ' A failed call with no recorded error code ends the batch without setting AtEOF, so
            ' the caller carries on with the listing.
            If m_LastError = 0 Then
              'No error occured. There are probably more data to be retrieved since we 
              'read up to "BuffBytesAvailable" worth of references.
              Exit While
            ElseIf m_LastError = ERROR_NO_MORE_FILES Then
              AtEOF = True
              Exit While
            ElseIf m_LastError = ERROR_NETNAME_DELETED AndAlso SPIBaseW.HighResTimer() < tTimeOut Then
              If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Retrying IO operation after ERROR_NETNAME_DELETED", True, True)
              cSPI.MELRADEX_SleepRandom(500, 1500)
              SetLastError(0)
            Else
              ' Any other error ends the call with False; members already queued in this call stay
              ' in DataMembersQueue.
              FindData.ErrorCode = m_LastError
              Exit Try
            End If
          Loop
          ' Skips "." and "..". On an archive path, only directories and names ending in ".~~A"
          ' pass, unless cMELRADEX.IsMFT is set.
          If Win32FindData.cFileName <> "." AndAlso Win32FindData.cFileName <> ".." AndAlso
             (Not FindData.IsArchivePath OrElse ((Win32FindData.dwFileAttributes And FILE_ATTRIBUTE_DIRECTORY) <> 0 OrElse cSPI.IsMFT OrElse Win32FindData.cFileName.EndsWith(".~~A"))) Then
            ' A member whose SecurityError is ERROR_REQUEST_ABORTED is dropped and costs nothing
            ' from the budget.
            Dim tFindDataMember As ZendaTec.MELRADEXFindDataMember = CreateMELRADEXFindDataMember(Win32FindData, FindData)
            If tFindDataMember.SecurityError <> ERROR_REQUEST_ABORTED Then
              DataMembersQueue.Enqueue(tFindDataMember)
              BuffBytesAvailable -= CInt(tFindDataMember.ClassSize * 1.3)
            End If
          Else
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Skipping cFileName={Win32FindData.cFileName}, dwFileAttributes={Win32FindData.dwFileAttributes}", True, True)
          End If
          If Date.UtcNow >= CancelDateTimeUTC Then
            BuffBytesAvailable = 0
            Exit While
          End If
        End While
        ' Also True when the loop stopped at the end of the listing, on the time cap, or because
        ' the budget ran out.
        FindNextFile = True
      End If

    Catch ex As Azure.RequestFailedException
      ' If the item is already disposed, the exception is swallowed and the function returns its
      ' current value.
      If Not disposedValue Then  'We could be here because of an error caught below in the cleanup action.
        SPI_AssertErrAttach(ex, "", "")
        Dim tMELRADEXException As LandaRia.MELRADEXException = cSPI.MELRADEXErr_LastException
        ' When AddAzureStorageExceptionData returns True, the enriched MELRADEX exception is
        ' thrown in place of the Azure one.
        If AddAzureStorageExceptionData(ex, tMELRADEXException) Then Throw tMELRADEXException
        Throw
      End If
    Catch ex As Exception
      'We could be here because of an error caught below in the cleanup action.
      If Not disposedValue Then
        SPI_AssertErrAttach(ex, "", "")
        Throw
      End If
    Finally
      cSPI.MELRADEXExit(idx)
      cSPI.cMELRADEXLog.BufferedLinesMax = PrevBufferedLinesMax
    End Try

  End Function
  '' <param name="FindData The host-level FindData object.  </param>
  Public Function FindClose(ByVal FindData As ZendaTec.MELRADEXFindData) As Boolean
    ' Ends the listing and returns True on success. The FTP branch and the Win32 paths that reach
    ' the end of the If block, including a missing or invalid handle, clear m_FindHandle and
    ' return True; the cloud branches exit early and leave the handle as it is.
    Dim idx As Integer

    Try
      idx = cSPI.MELRADEXEnter(ModuleName & ".FindClose", EnterExitTraceLevels.Normal)

      FindClose = False

      If FindData.IsFTPPath Then
        ' The FTP connection is handed back and dropped, so the item holds no FTP class
        ' afterwards.
        MELRADEXFtp.ReleaseFTPConnection(m_FtpClass)
        m_FtpClass = Nothing
        FindClose = True
      ElseIf FindData.StorageType = 2 Then 'Azure Storage
        ' With no Azure service object there is nothing to close, and the call returns False.
        If m_AzureBlobServices Is Nothing Then Exit Try
        ' A CloseRequest asks the cloud class to end the enumeration for this path; if it fails,
        ' the call returns False with ErrorCode set.
        Dim azureBrowseReq As New ZendaTec.BrowseRequest
        With azureBrowseReq
          .RequestId = Guid.NewGuid
          .AgentReg1 = ""
          .AgentReg2 = ""
          .BrowseClassId = Guid.Empty
          .ExceptionData = Nothing
          .Flags = ZendaTec.BrowseRequest.BrowseFlags.DisableLogging
          .NumberToReturn = FindData.FilesToReturn
          .RequestId = Guid.NewGuid
          .RequestType = ZendaTec.BrowseRequest.RequestTypes.CloseRequest
          .StorageAccessName = ""
          .StorageType = 2
          .Path = FindData.SearchPath.FullPath
        End With
        m_AzureBlobServices.EnumerateAzure(azureBrowseReq)
        If azureBrowseReq.ExceptionData IsNot Nothing Then
          FindData.ErrorCode = azureBrowseReq.ExceptionData.ErrNumber
        Else
          FindClose = True
        End If
        Exit Try
      ElseIf FindData.StorageType = 6 Then 'Amazon S3
        ' Same as Azure: with no S3 service object the call returns False.
        If m_AmazonS3Services Is Nothing Then Exit Try
        Dim azureBrowseReq As New ZendaTec.BrowseRequest
        With azureBrowseReq
          .RequestId = Guid.NewGuid
          .AgentReg1 = ""
          .AgentReg2 = ""
          .BrowseClassId = Guid.Empty
          .ExceptionData = Nothing
          .Flags = ZendaTec.BrowseRequest.BrowseFlags.DisableLogging
          .NumberToReturn = FindData.FilesToReturn
          .RequestId = Guid.NewGuid
          .RequestType = ZendaTec.BrowseRequest.RequestTypes.CloseRequest
          .StorageAccessName = ""
          .StorageType = 6
          .StorageRegion = FindData.AmazonRegionName
          .Path = FindData.SearchPath.FullPath
        End With
        m_AmazonS3Services.EnumerateS3(azureBrowseReq)
        If azureBrowseReq.ExceptionData IsNot Nothing Then
          FindData.ErrorCode = azureBrowseReq.ExceptionData.ErrNumber
        Else
          FindClose = True
        End If
        Exit Try
      ElseIf m_FindHandle IsNot Nothing AndAlso Not m_FindHandle.IsInvalid Then
        ' If IsClosed is still False after Close, the last Win32 error decides whether that counts
        ' as a failure.
        m_FindHandle.Close()
        If m_FindHandle.IsClosed = False Then
          m_LastError = CType(Marshal.GetLastWin32Error, APIErrors)
          ' A nonzero error fails the call but still drops the handle reference, so a second
          ' FindClose finds no handle and returns True.
          If m_LastError <> 0 Then
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"FindClose Failure. Handle=0x{m_FindHandle.HandlePtr:x}, Error={m_LastError} {SPIBaseW.DecodeAPIError(m_LastError)}", True, True)
            FindData.ErrorCode = CType(m_LastError, APIErrors)
            m_FindHandle = Nothing
            Exit Try
          Else
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"FindClose returned not yet closed, but no error. Handle=0x{m_FindHandle.HandlePtr:x} ", True, True)
          End If
        Else
          If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"FindClose Success. Handle=0x{m_FindHandle.HandlePtr:x} ", True, True)
        End If
      End If
      m_FindHandle = Nothing
      FindClose = True

    Catch ex As Azure.RequestFailedException
      If Not disposedValue Then  'We could be here because of an error caught below in the cleanup action.
        SPI_AssertErrAttach(ex, "", "")
        Dim tMELRADEXException As LandaRia.MELRADEXException = cSPI.MELRADEXErr_LastException
        If AddAzureStorageExceptionData(ex, tMELRADEXException) Then Throw tMELRADEXException
        Throw
      End If
    Catch ex As Exception
      'We could be here because of an error caught below in the cleanup action.
      If Not disposedValue Then
        SPI_AssertErrAttach(ex, "", "")
        Throw
      End If
    Finally
      cSPI.MELRADEXExit(idx)
    End Try

  End Function
  ''' <summary>
  ''' Fills FindData with exactly one member describing the single file at SearchPath. Only
  ''' StorageType 0 is handled, FTP paths included.
  ''' </summary>
  Public Function GetFindData(ByVal FindData As ZendaTec.MELRADEXFindData) As Boolean
    Dim idx As Integer
    Dim FileAttribData As New WIN32_FILE_ATTRIBUTE_DATA

    Try
      idx = cSPI.MELRADEXEnter(ModuleName & ".GetFindData", EnterExitTraceLevels.Normal)

      If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"MELRADEXFindData: {FindData.ToString()}", True, True)

      GetFindData = False

      ' m_FilePathInfo is set before any check, so it changes even when the call fails.
      m_FilePathInfo = FindData.SearchPath
      ' Any other storage type returns False without setting ErrorCode.
      If FindData.StorageType <> 0 Then 'NFS or local
        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"StorageType={CType(FindData.StorageType, MFTEnums.StorageTypes)} is not supported. ", True, True)
        Exit Try
      End If

      If FindData.IsFTPPath Then
        ' An FTP path's entry comes from the listing of its folder, narrowed to its name.
        Dim Found As New Queue(Of ZendaTec.MELRADEXFindDataMember), Room As Integer = Integer.MaxValue
        ' Room is set to Integer.MaxValue so no byte budget limits what FindFirstFile may queue.
        ' The result is True only when exactly one member came back; none or several give
        ' ERROR_FILE_NOT_FOUND.
        FindFirstFile(FindData, Found, Room, False)
        FindData.FindDataMembers = Found.ToArray
        GetFindData = (Found.Count = 1)
        If Not GetFindData Then FindData.ErrorCode = APIErrors.ERROR_FILE_NOT_FOUND
        Exit Try
      End If

      ''The GetFileAttributesEx Windows API function returns very few attributes, but it is all that we need for our initial application.
      ''We can use GetFileAttributes to get FILE_ATTRIBUTE_ARCHIVE. FILE_ATTRIBUTE_COMPRESSED is not reported by either method.
      If Not GetFileAttributesEx(FindData.SearchPath.InternalPath(False), GET_FILEEX_INFO_LEVELS.GetFileExInfoStandard, FileAttribData) Then
        ' If the attribute query fails, the call returns False with its Win32 error in ErrorCode.
        m_LastError = CType(GetLastWin32Error, APIErrors)
        FindData.ErrorCode = m_LastError
        Exit Try
      End If

      ' The attribute data is copied into a WIN32_FIND_DATA so the member is built through the
      ' same CreateMELRADEXFindDataMember path as enumerated entries.
      Dim Win32FindData As New WIN32_FIND_DATA
      Win32FindData.dwFileAttributes = FileAttribData.dwFileAttributes
      Win32FindData.ftCreationTime = FileAttribData.ftCreationTime
      Win32FindData.ftLastAccessTime = FileAttribData.ftLastAccessTime
      Win32FindData.ftLastWriteTime = FileAttribData.ftLastWriteTime
      'Append the filename to the WIN32_FIND_DATA structure.
      Win32FindData.cFileName = FindData.SearchPath.FileNameAndExt
      ' The size keeps its two 32-bit halves, as in enumerated data; a 5 GiB file has a high part
      ' of 1 and a low part of 1 GiB.
      Win32FindData.nFileSizeLow = FileAttribData.nFileSizeLow
      Win32FindData.nFileSizeHigh = FileAttribData.nFileSizeHigh

      Dim tFindDataMember As ZendaTec.MELRADEXFindDataMember = CreateMELRADEXFindDataMember(Win32FindData, FindData)
      ' A member rejected with ERROR_REQUEST_ABORTED is reported as ERROR_PATH_NOT_FOUND.
      If tFindDataMember.SecurityError = ERROR_REQUEST_ABORTED Then
        m_LastError = ERROR_PATH_NOT_FOUND
        FindData.ErrorCode = m_LastError
        Exit Try
      End If
      ' Exactly one member is stored, replacing any earlier array.
      ReDim FindData.FindDataMembers(0)
      FindData.FindDataMembers(0) = tFindDataMember

      GetFindData = True

    Catch ex As Azure.RequestFailedException
      If Not disposedValue Then  'We could be here because of an error caught below in the cleanup action.
        SPI_AssertErrAttach(ex, "", "")
        Dim tMELRADEXException As LandaRia.MELRADEXException = cSPI.MELRADEXErr_LastException
        If AddAzureStorageExceptionData(ex, tMELRADEXException) Then Throw tMELRADEXException
        Throw
      End If
    Catch ex As Exception
      'We could be here because of an error caught below in the cleanup action.
      If Not disposedValue Then
        SPI_AssertErrAttach(ex, "", "")
        Throw
      End If
    Finally
      ' ErrorCode is logged on every exit, including exits through exceptions.
      If FindData.ErrorCode <> 0 AndAlso cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"FindData.ErrorCode={FindData.ErrorCode} {SPIBaseW.DecodeAPIError(FindData.ErrorCode)}", True, True)
      cSPI.MELRADEXExit(idx)
    End Try

  End Function

#End Region

#Region "OpenAzureBlob"

  ''' <summary>
  ''' Opens an Azure blob as m_FileStream for the action path at ActnPathIdx and returns True. A
  ''' source path is opened for read and any other path for write. On success all three path-info
  ''' fields point at a new path info for the full path, and a fresh hash is started from
  ''' HashProvider.
  ''' </summary>
  Public Function OpenAzureBlob(ByVal FileTaskReq As ZendaTec.FileTaskRequest, ByVal ActnPathIdx As Integer,
    ByVal CopyStats As ZendaTec.CopyStats,
    ByVal PathToOpen As VelvaTec.MELRADEXPathInfo,
    ByVal DataBlockSize As Integer,
    ByVal HashProvider As SPICrypto.Hash.Provider, ByVal ThreadPriority As ThreadPriority) As Boolean
    Dim idx As Integer
    Dim GoodDefaultLogLineCount As Integer


    ' Saved before the Try so that Finally can always restore the log buffer limit.
    GoodDefaultLogLineCount = cSPI.cMELRADEXLog.BufferedLinesMax
    Try
      cSPI.cMELRADEXLog.BufferedLinesMax = DefaultBufferedLinesMax
      idx = cSPI.MELRADEXEnter(ModuleName & ".OpenAzureBlob", EnterExitTraceLevels.Normal)

      OpenAzureBlob = False
      Dim ActnPath As ZendaTec.ActionPath = FileTaskReq.ActionPaths(ActnPathIdx)
      m_FileRequest2 = FileTaskReq.ActionPaths(ActnPathIdx).SuperOpenParams
      Dim azureProfile As DallaTix.AzureStorageAccountProfile
      ' The service object is built only when none exists, from the action path's server name and
      ' processed user id and password. Later calls reuse it whatever their action path.
      If m_AzureBlobServices Is Nothing Then
        azureProfile = New DallaTix.AzureStorageAccountProfile
        azureProfile.AccessName = ActnPath.ServerName
        azureProfile.AccountName = ""
        azureProfile.AccountType = DallaTix.AzureStorageAccountProfile.AccountTypes.BlobStorage
        azureProfile.Reg1 = g_cFileIOService.ProcessValue(ActnPath.PathUserId)
        azureProfile.Reg2 = g_cFileIOService.ProcessValue(ActnPath.PathPassword)
        m_AzureBlobServices = New DallaTix.AzureBlobStorage(cSPI, azureProfile)
      End If

      ' A destination path switches to GENERIC_WRITE, and the size passed to the blob stream
      ' becomes the new file size instead of the current one.
      m_OpenDesiredAccess = CType(&H80000000, AccessFlags)
      Dim FileSize As Int64 = m_FileRequest2.CurFileSize
      If Not ActnPath.IsSourcePath Then
        m_OpenDesiredAccess = CType(&H40000000, AccessFlags)
        FileSize = m_FileRequest2.NewFileSize
      End If

      Dim az_BlobName As String = ""
      Dim azFullPath As String = PathToOpen.FullPath

      ' The container comes from before the first backslash and the blob leaf from after the last
      ' one; a path with no backslash is rejected.
      Dim fp1 As Integer = azFullPath.IndexOf("\")
      Dim fp2 As Integer = azFullPath.LastIndexOf("\")
      If fp1 = -1 Then Throw New ApplicationException("Azure container name is missing.")
      ' The substring stops one character before the backslash: "box:\dir\a.txt" has fp1 = 4 and
      ' gives "box", and fp2 = 8 gives the leaf "a.txt".
      m_AzureContainerName = azFullPath.Substring(0, fp1 - 1)
      ' BlobFileName combines the action path, the task subfolder and the leaf into the blob name.
      az_BlobName = DallaTix.AzureBlobStorage.BlobFileName(ActnPath, FileTaskReq.Subfolder, azFullPath.Substring(fp2 + 1))
      If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Opening Azure file Container={m_AzureContainerName}, blob={az_BlobName}{System.Environment.NewLine}FullPath={azFullPath} ", True, True)
      m_FileStream = m_AzureBlobServices.GetBlobStream(m_AzureContainerName, az_BlobName, m_OpenDesiredAccess, FileSize)
      If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Azure blob {ActnPath.ServerName & azFullPath} has been opened for {CType(IIf(m_OpenDesiredAccess = CType(&H80000000, ElvaVo.MELRADEXEnums.AccessFlags), "Read", "Write"), String)} access", True, True)
      m_FilePathInfo = New VelvaTec.MELRADEXPathInfo(azFullPath, False, False, 0, False, 0, "")
      m_DestinationPathInfo = m_FilePathInfo
      m_FilePathInfo_PreVSS = m_FilePathInfo
      InitializeNewHash(HashProvider)
      CalculateCRC = True 'Allow External Applications to calculate CRCs

      OpenAzureBlob = True

    Catch ex As Azure.RequestFailedException
      If Not disposedValue Then  'We could be here because of an error caught below in the cleanup action.
        SPI_AssertErrAttach(ex, "", "")
        Dim tMELRADEXException As LandaRia.MELRADEXException = cSPI.MELRADEXErr_LastException
        If AddAzureStorageExceptionData(ex, tMELRADEXException) Then Throw tMELRADEXException
        Throw
      End If
    Catch ex As Exception
      'We could be here because of an error caught below in the cleanup action.
      If Not disposedValue Then
        SPI_AssertErrAttach(ex, "", "")
        Throw
      End If
    Finally
      cSPI.MELRADEXExit(idx)
      ' Restores the log buffer limit saved on entry, even when an exception is thrown.
      cSPI.cMELRADEXLog.BufferedLinesMax = GoodDefaultLogLineCount
    End Try

  End Function
#End Region
  ''' <summary>
  ''' Opens an Amazon S3 object as m_FileStream and returns True, reading for a source path and
  ''' writing for a destination path. As in OpenAzureBlob, the service object is created once, here
  ''' from the processed credentials and the action path's region. All three path-info fields point
  ''' at a path info for the full path.
  ''' </summary>
  Public Function OpenAmazonS3(ByVal FileTaskReq As ZendaTec.FileTaskRequest, ByVal ActnPathIdx As Integer,
                          ByVal CopyStats As ZendaTec.CopyStats,
                          ByVal PathToOpen As VelvaTec.MELRADEXPathInfo,
                          ByVal HashProvider As SPICrypto.Hash.Provider, ByVal ThreadPriority As ThreadPriority) As Boolean
    Dim idx As Integer
    Dim GoodDefaultLogLineCount As Integer


    GoodDefaultLogLineCount = cSPI.cMELRADEXLog.BufferedLinesMax
    Try
      cSPI.cMELRADEXLog.BufferedLinesMax = DefaultBufferedLinesMax
      idx = cSPI.MELRADEXEnter(ModuleName & ".OpenAzureBlob", EnterExitTraceLevels.Normal)

      OpenAmazonS3 = False
      Dim ActnPath As ZendaTec.ActionPath = FileTaskReq.ActionPaths(ActnPathIdx)
      m_FileRequest2 = FileTaskReq.ActionPaths(ActnPathIdx).SuperOpenParams
      Dim azureProfile As DallaTix.AmazonS3Profile
      If m_AmazonS3Services Is Nothing Then
        azureProfile = New DallaTix.AmazonS3Profile
        azureProfile.AccessKey = g_cFileIOService.ProcessValue(ActnPath.PathPassword)
        azureProfile.AccessKeyId = g_cFileIOService.ProcessValue(ActnPath.PathUserId)
        azureProfile.RegionName = ActnPath.AmazonRegionName
        m_AmazonS3Services = New DallaTix.AmazonS3(azureProfile, cSPI)
      End If

      m_OpenDesiredAccess = CType(&H80000000, AccessFlags)
      If Not ActnPath.IsSourcePath Then
        m_OpenDesiredAccess = CType(&H40000000, AccessFlags)
      End If

      Dim az_Container As String = PathToOpen.FullPath
      Dim az_BlobName As String = PathToOpen.FileNameAndExt
      Dim az_Bucket As String = ""
      ' The bucket is the RootPath up to its first backslash with trailing colons trimmed:
      ' "media:\clips" has fpDelim = 6, gives "media:", then "media". A RootPath with no backslash
      ' is used whole and is still trimmed.
      Dim fpDelim As Integer = ActnPath.RootPath.IndexOf("\"c)
      If fpDelim = -1 Then az_Bucket = ActnPath.RootPath Else az_Bucket = ActnPath.RootPath.Substring(0, fpDelim)
      az_Bucket = az_Bucket.TrimEnd(":"c)
      ' S3FilePath combines the action path, the task subfolder and the file name into the object
      ' name.
      Dim Az_ObjectName = DallaTix.AmazonS3.S3FilePath(ActnPath, FileTaskReq.Subfolder, az_BlobName)
      ' A write open also passes the new attributes, dates and size from m_FileRequest2; a read
      ' open passes only the access flags.
      If m_OpenDesiredAccess = ElvaVo.MELRADEXEnums.AccessFlags.GENERIC_WRITE Then
        'we are opening a file for Write Access
        m_FileStream = m_AmazonS3Services.S3WriteOpen(az_Bucket, Az_ObjectName, m_FileRequest2.NewAttributes, m_FileRequest2.NewModificationDate, m_FileRequest2.NewCreateDate, m_FileRequest2.NewFileSize)
      Else
        m_FileStream = m_AmazonS3Services.GetS3FileStream(az_Bucket, Az_ObjectName, m_OpenDesiredAccess)
      End If
      If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Amazon file {ActnPath.ServerName & az_Container} has been opend for {CType(IIf(m_OpenDesiredAccess = CType(&H80000000, ElvaVo.MELRADEXEnums.AccessFlags), "Read", "Write"), String)} access", True, True)
      ' The path info is built from the full path, while the object itself is named from the
      ' subfolder and file name.
      m_FilePathInfo = New VelvaTec.MELRADEXPathInfo(az_Container, False, False, 0, False, 0, "")
      m_DestinationPathInfo = m_FilePathInfo
      m_FilePathInfo_PreVSS = m_FilePathInfo
      InitializeNewHash(HashProvider)
      CalculateCRC = True 'Allow External Applications to calculate CRCs

      OpenAmazonS3 = True

    Catch ex As Exception
      'We could be here because of an error caught below in the cleanup action.
      If Not disposedValue Then
        SPI_AssertErrAttach(ex, "", "")
        Throw
      End If
    Finally
      cSPI.MELRADEXExit(idx)
      cSPI.cMELRADEXLog.BufferedLinesMax = GoodDefaultLogLineCount
    End Try

  End Function

End Class
