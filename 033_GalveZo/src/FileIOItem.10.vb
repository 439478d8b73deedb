' Deletes directory trees and reads or sets file attributes through Win32 calls, keeping the last
' Win32 error in the shared m_LastError field. RemoveDirectory first empties a folder through
' DeleteFolderContents. That method walks the entries with FindFirstFile/FindNextFile, calls
' DeleteFile for files and calls RemoveDirectory again for subfolders, so the two recurse down the
' tree. A UTC time limit, MaxTruncTime, can stop the walk early; NeedRetry is passed by reference
' through every level to report that the tree is unfinished. Each method brackets its work with
' MELRADEXEnter/MELRADEXExit tracing, and after disposal caught exceptions are dropped instead of
' rethrown.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

Imports Microsoft.Win32.SafeHandles

Imports ZendaTec

Imports LandaRia
Imports SPIStdBaseWLib
Imports ElvaVo


Partial Friend Class FileIOItem
  Implements IDisposable

  ' Remove directory
  Public Overloads Function RemoveDirectory(DirPath As MELRADEXPathInfo, DelContents As Boolean,
                                          CopyStats As CopyStats, ByRef NeedRetry As Boolean, MaxTruncTime As Date,
                                          SkipTemporaryFiles As Boolean, SkipHiddenSystemFiles As Boolean, RetryingFolderNotEmpty As Boolean) As Boolean
    ' Removes a folder after clearing its contents, retrying on access-denied errors and, when a
    ' skip setting is on, once on directory-not-empty. It returns False when the not-empty
    ' handling gives up. It returns True once the loop ends without a further retry, or early when
    ' NeedRetry is set after the contents pass.
    Dim EnterID As Integer
    ' Deadline for the access-denied retries below, on the same HighResTimer scale as the check
    ' inside the loop; each retry first sleeps 250 ms.
    Dim DelayExpiration As Double = SPIBaseW.HighResTimer() + (10 * 1000)
    RemoveDirectory = False
    Try
      cSPI.MELRADEXEnter(ModuleName & ".RemoveDirectory", MELRADEXBase.EnterExitTraceLevels.Normal)
      If cSPI.cMELRADEXLog.LogIsActive Then
        cSPI.cMELRADEXLog.InsertMsg(String.Format("Deleting directory: {0}", DirPath.InternalPath(False)) & Environment.NewLine &
                          String.Format("    DelContents={0}, NeedRetry={1}, SkipTemporaryFiles={2}, SkipHiddenSystemFiles={3}, RetryingFolderNotEmpty={4}, MaxTruncTime={5:yyyy-MM-dd HH:mm:ss}", DelContents,
                                        NeedRetry, SkipTemporaryFiles, SkipHiddenSystemFiles, RetryingFolderNotEmpty, MaxTruncTime.ToLocalTime), True, True)
      End If

      'Only delete folder contents in the normal case (not recursive call).
      'If this is a recursive call to delete contents only of a Temp folder, then don't delete contents.
      'If the parent delete indicates not to delete contents,  then don't delete contents.
      'Dont delete folder contents on recursive call to delete a "SUresync.tmp" folder.
      'Call to summarize folder contents would have deleted eventually.
      If DirPath.FileNameAndExt <> FileIOGlobals.SureSyncTempFolder() OrElse RetryingFolderNotEmpty OrElse DelContents Then
        ' Contents are skipped only for a folder named like the SureSync temp folder on a first
        ' pass without DelContents. With DelContents False, OnlyTempFolder is True, so
        ' DeleteFolderContents searches only for the temp-folder entry inside DirPath instead of
        ' every entry.
        DeleteFolderContents(DirPath, CopyStats, Not DelContents, NeedRetry, MaxTruncTime, SkipTemporaryFiles, SkipHiddenSystemFiles, RetryingFolderNotEmpty)
      End If

      'Now remove the folder
      WinAPIs.SetLastError(WinAPIs.APIErrors.Success)
      ' Cleared so that a successful removal leaves m_LastError at Success rather than a code left
      ' over from the contents pass.
      m_LastError = WinAPIs.APIErrors.Success
      Dim RetryDelete As Boolean = False
      ' NeedRetry set here means the contents pass reached MaxTruncTime; the folder is left in
      ' place and True returned, so the time limit passes up the recursion without being reported
      ' as a failure.
      If NeedRetry Then
        RemoveDirectory = True
        Exit Function
      End If
      ' The loop repeats only when RetryDelete is set: an access-denied retry before the deadline,
      ' or one second contents pass for a folder that was not empty.
      Do
        RetryDelete = False
        Dim RanSetAttribute As Boolean = False
        If Not WinAPIs.RemoveDirectory(DirPath.InternalPath(False)) Then
          m_LastError = CType(Marshal.GetLastWin32Error(), WinAPIs.APIErrors)
          If cSPI.cMELRADEXLog.LogIsActive Then
            cSPI.cMELRADEXLog.InsertMsg(String.Format("Error={0} {1} from RemoveDirectory, {2}",
                                            m_LastError, m_LastError.ToString, SPIBaseW.DecodeAPIError(CInt(m_LastError))), True, True)
          End If
          ' Resetting the attributes to Normal clears a read-only flag that can make
          ' RemoveDirectory fail with access denied; the removal is then retried while
          ' DelayExpiration has not passed.
          If m_LastError = WinAPIs.APIErrors.ErrorAccessDenied Then
            If Not RanSetAttribute Then
              WinAPIs.SetFileAttributes(DirPath.InternalPath(False), WinAPIs.FileAttributes.Normal)
              RanSetAttribute = True
            End If
            If SPIBaseW.HighResTimer() < DelayExpiration Then
              Thread.Sleep(250)
              If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg("Retrying folder delete after ERROR_ACCESS_DENIED", True, True)
              End If
              RetryDelete = True
            End If
          Else
            ' Example: SkipTemporaryFiles True and the first removal fails with
            ' ERROR_DIR_NOT_EMPTY; RetryingFolderNotEmpty becomes True, the contents pass runs
            ' again with per-file filtering, and removal is tried again. A second not-empty error
            ' then fails this test and falls through to the logging and Exit.
            If m_LastError = WinAPIs.APIErrors.ErrorDirNotEmpty AndAlso (Not RetryingFolderNotEmpty) AndAlso (Not DelContents) Then
              ' Files in the directory we are trying to delete may be temporary files we are not
              '  supposed to delete, or may be hidden system files we are not supposed to delete.
              ' If so, delete the contents again checking each file against these settings,
              '  then retry deleting the directory.
              If SkipTemporaryFiles OrElse SkipHiddenSystemFiles Then
                RetryingFolderNotEmpty = True
                DeleteFolderContents(DirPath, CopyStats, False, NeedRetry, MaxTruncTime, SkipTemporaryFiles, SkipHiddenSystemFiles, RetryingFolderNotEmpty)
                RetryDelete = True
                ' Continue Do goes to the Loop While test, which sees RetryDelete True and repeats
                ' the removal.
                Continue Do
              End If
            End If
            ' Cannot delete the directory. Trace to the log the files that are still
            '  present in the directory.
            If cSPI.cMELRADEXLog.LogIsActive Then
              Try
                ' The listing is bounded: once the text reaches 2000 characters an ellipsis line
                ' is added and enumeration stops.
                Dim SB As New StringBuilder(4096)
                SB.Append("Some contents of the folder we cannot delete: ")
                Dim FolderInfo As New DirectoryInfo(DirPath.FullPath)
                ' TopDirectoryOnly lists just the direct children, not the contents of subfolders.
                Dim FileSystemIInfos As FileSystemInfo() = FolderInfo.GetFileSystemInfos("*", SearchOption.TopDirectoryOnly)
                For Each FSI As FileSystemInfo In FileSystemIInfos
                  SB.Append(Environment.NewLine)
                  SB.AppendFormat("Name={0}", FSI.Name)
                  SB.AppendFormat(", Attributes{0}", FSI.Attributes)
                  If SB.Length >= 2000 Then
                    SB.Append(Environment.NewLine)
                    SB.AppendLine("...")
                    Exit For
                  End If
                Next
                cSPI.cMELRADEXLog.InsertMsg(SB.ToString, True, True)
              Catch ex As Exception
                cSPI.cMELRADEXLog.InsertMsg("Error trying to display folder contents. " & Environment.NewLine & ex.Message, True, True)
              End Try
            End If
            ' Returns False, the value set on entry.
            Exit Function
          End If
        Else
          ' Counts each folder actually removed, including subfolders removed through the
          ' recursive calls from DeleteFolderContents.
          CopyStats.NumFolders += 1
          If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Deleted folder=" & DirPath.InternalPath(False), True, True)
        End If
      Loop While RetryDelete
      RemoveDirectory = True

    Catch ex As Azure.RequestFailedException
      ' After disposal the exception is dropped and the current return value stands. Otherwise the
      ' error is attached, and an Azure storage failure is rethrown as cSPI's last
      ' MELRADEXException when AddAzureStorageExceptionData returns True.
      If Not Me.disposedValue Then
        SPI_AssertErrAttach(ex, "", "")
        Dim MELRADEXEx As MELRADEXException = cSPI.MELRADEXErr_LastException
        If AddAzureStorageExceptionData(ex, MELRADEXEx) Then
          Throw MELRADEXEx
        Else
          Throw
        End If
      End If
    Catch ex As Exception
      If Not Me.disposedValue Then
        SPI_AssertErrAttach(ex, "", "")
        Throw
      End If
    Finally
      ' Runs on every exit path, including the early Exit Function returns.
      cSPI.MELRADEXExit(EnterID)
    End Try
  End Function

  ' Private DeleteFolderContents function
  Private Function DeleteFolderContents(DirPath As MELRADEXPathInfo, CopyStats As CopyStats, OnlyTempFolder As Boolean,
                                        ByRef NeedRetry As Boolean, MaxTruncTime As Date, SkipTemporaryFiles As Boolean, SkipHiddenSystemFiles As Boolean,
                                        RetryingFolderNotEmpty As Boolean) As Boolean
    ' Enumerates DirPath's entries, deleting files and removing subfolders through
    ' RemoveDirectory. Returns True when enumeration ends normally, when nothing matches the
    ' search, or when MaxTruncTime is reached with NeedRetry set. Returns False on any other find
    ' error, with the code left in m_LastError.
    Dim EnterID As Integer
    Dim SureSyncFolderDeleted As Boolean
    ' Starts as Nothing so the Finally block can tell whether a find handle was ever obtained.
    Dim MELRADEXFind As MELRADEXSafeFindHandle = Nothing

    DeleteFolderContents = False
    Try
      EnterID = cSPI.MELRADEXEnter(ModuleName & ".DeleteFolderContents", MELRADEXBase.EnterExitTraceLevels.Normal)
      If cSPI.cMELRADEXLog.LogIsActive Then
        cSPI.cMELRADEXLog.InsertMsg(String.Format("DirPath={0}", DirPath.InternalPath(False)) & Environment.NewLine &
                          String.Format("    OnlyTempFolder={0}, NeedRetry={1}, SkipTemporaryFiles={2}, SkipHiddenSystemFiles={3}, RetryingFolderNotEmpty={4}, MaxTruncTime={5:yyyy-MM-dd HH:mm:ss}", OnlyTempFolder, NeedRetry,
                                        SkipTemporaryFiles, SkipHiddenSystemFiles, RetryingFolderNotEmpty, MaxTruncTime.ToLocalTime), True, True)
      End If
      Dim FindInfo As New WinAPIs.WIN32_FIND_DATA
      Dim LastFileName As String = DirPath.InternalPath(False)
      ' A trailing backslash is added if missing so entry names can be appended directly;
      ' LastFileName is the prefix of every child path built below.
      If Not LastFileName.EndsWith("\") Then LastFileName &= "\"
      Dim SearchPath As String = LastFileName & "*"
      ' Example: with OnlyTempFolder True and DirPath C:\Data, the search is C:\Data\ followed by
      ' the temp folder name, matching only that name instead of C:\Data\*.
      If OnlyTempFolder Then SearchPath = LastFileName & FileIOGlobals.SureSyncTempFolder()
      If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("SearchPath={0}", SearchPath), True, True)
      ' FindFirstFile retries stop once this deadline, 30000 timer units after the start, has
      ' passed, so a repeating network error ends in a False return.
      Dim FindFirstFileTimeout As Double = SPIBaseW.HighResTimer() + 30000

      Dim Retry As Boolean
      Do
        Retry = False
        ' The handle stays open across the whole FindNextFile loop and is closed only in the
        ' Finally block.
        MELRADEXFind = WinAPIs.FindFirstFile(SearchPath, FindInfo)
        If MELRADEXFind.IsInvalid Then
          m_LastError = CType(Marshal.GetLastWin32Error(), WinAPIs.APIErrors)
          If cSPI.cMELRADEXLog.LogIsActive Then
            cSPI.cMELRADEXLog.InsertMsg(String.Format("Error={0} {1} from FindFirstFile, {2}",
                                            CInt(m_LastError), m_LastError.ToString, SPIBaseW.DecodeAPIError(CInt(m_LastError))), True, True)
          End If
          If SPIBaseW.HighResTimer() < FindFirstFileTimeout Then
            Select Case (m_LastError)
              ' No match means nothing to delete; the empty cFileName makes the enumeration loop
              ' return True at once.
              Case WinAPIs.APIErrors.ErrorFileNotFound, WinAPIs.APIErrors.ErrorNoMoreFiles
                m_LastError = WinAPIs.APIErrors.Success
                FindInfo.cFileName = String.Empty
                DeleteFolderContents = True
              Case WinAPIs.APIErrors.ErrorNetNameDeleted
                ' Servers may terminate the connection with a V1 Error_Netname_Deleted response.
                Thread.Sleep(5000)
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Retrying IO operation after ERROR_NETNAME_DELETED", True, True)
                ' Retried after the 5-second pause only while the FindFirstFile deadline has not
                ' passed.
                Retry = True
              Case Else
                ' Any other find error, or any error after the deadline, returns False.
                Exit Function
            End Select
          Else
            Exit Function
          End If
        End If
      Loop While Retry

      'We don't really handle if OnlyTempFolder
      Dim ContinueEnumerate As Boolean = True
      Do
        If String.IsNullOrEmpty(FindInfo.cFileName) Then
          DeleteFolderContents = True
          Exit Function
        End If

        ' The "." and ".." entries name the folder itself and its parent, so they are never
        ' deleted.
        If FindInfo.cFileName <> "." AndAlso FindInfo.cFileName <> ".." Then
          ' Check to see if we are past the truncation max time
          If Date.Compare(Date.UtcNow, MaxTruncTime) >= 0 Then
            ' MaxTruncTime is compared with UtcNow, so it is a UTC limit. Reaching it stops the
            ' walk with True and NeedRetry set, and each RemoveDirectory above then returns
            ' without removing its folder.
            NeedRetry = True
            DeleteFolderContents = True
            Exit Function
          End If

          ' On the not-empty retry pass, files are filtered and subfolders are not. A file goes on
          ' to deletion only if it is hidden while SkipHiddenSystemFiles is set, or if
          ' SkipTemporaryFiles is set and its name matches a temporary mask. Every other file is
          ' left in place by jumping to TestDelete.
          If RetryingFolderNotEmpty AndAlso ((CType(FindInfo.dwFileAttributes, IO.FileAttributes) And IO.FileAttributes.Directory) = 0) AndAlso (Not OnlyTempFolder) Then
            If (Not SkipHiddenSystemFiles) OrElse ((CType(FindInfo.dwFileAttributes, IO.FileAttributes) And IO.FileAttributes.Hidden) = 0) Then
              If Not SkipTemporaryFiles Then
                GoTo TestDelete
              End If
              Dim IsTempFile As Boolean = False
              Dim FileNameLower As String = FindInfo.cFileName.ToLowerInvariant
              ' Masks are matched with the VB Like operator against the lowercased name, so they
              ' use Like wildcards such as * and ?.
              For Each TemporaryMask As String In MELRADEXEnums.TemporaryFileMasks
                If FileNameLower Like TemporaryMask Then
                  IsTempFile = True
                  Exit For
                End If
              Next
              If IsTempFile = False Then GoTo TestDelete
            End If
          End If
          Dim FullPath As String = LastFileName & FindInfo.cFileName
          ' Files are deleted directly; subfolders recurse into RemoveDirectory. DelContents is
          ' passed as True, except on a temp-folder-only pass, where it is True only for the temp
          ' folder itself.
          If ((CInt(FindInfo.dwFileAttributes) And CInt(IO.FileAttributes.Directory)) = 0) Then
            'File
            If (CInt(FindInfo.dwFileAttributes) And CInt(IO.FileAttributes.ReadOnly)) <> 0 Then
              ' The read-only attribute is reset to Normal first, since Windows refuses to delete
              ' read-only files.
              WinAPIs.SetFileAttributes(FullPath, WinAPIs.FileAttributes.Normal)
            End If
            DeleteFile(New MELRADEXPathInfo(FullPath, False, False, 0, False, 0, ""), CopyStats, SureSyncFolderDeleted)
          Else
            'Folder
            RemoveDirectory(New MELRADEXPathInfo(FullPath, False, False, 0, False, 0, ""), ((Not OnlyTempFolder) OrElse FindInfo.cFileName = FileIOGlobals.SureSyncTempFolder()), CopyStats, NeedRetry, MaxTruncTime,
                            SkipTemporaryFiles, SkipHiddenSystemFiles, RetryingFolderNotEmpty)
          End If
        End If
' Every path that skips an entry lands here, so the find handle still advances to the next entry.
TestDelete:
        If Not WinAPIs.FindNextFile(MELRADEXFind, FindInfo) Then
          m_LastError = CType(Marshal.GetLastWin32Error(), WinAPIs.APIErrors)
          If cSPI.cMELRADEXLog.LogIsActive Then
            cSPI.cMELRADEXLog.InsertMsg(String.Format("Error={0} {1} from FindNextFile, {2}",
                                            CInt(m_LastError), m_LastError.ToString, SPIBaseW.DecodeAPIError(CInt(m_LastError))), True, True)
          End If
          ' End of enumeration ends the loop with True; any other FindNextFile error returns False
          ' with the code in m_LastError.
          If m_LastError = WinAPIs.APIErrors.ErrorFileNotFound OrElse m_LastError = WinAPIs.APIErrors.ErrorNoMoreFiles Then
            m_LastError = WinAPIs.APIErrors.Success
            FindInfo.cFileName = String.Empty
            ContinueEnumerate = False
            DeleteFolderContents = True
          Else
            Exit Function
          End If
        End If
      Loop While ContinueEnumerate
      Exit Function

    Catch ex As Azure.RequestFailedException
      If Not Me.disposedValue Then
        SPI_AssertErrAttach(ex, "", "")
        Dim MELRADEXEx As MELRADEXException = cSPI.MELRADEXErr_LastException
        If AddAzureStorageExceptionData(ex, MELRADEXEx) Then
          Throw MELRADEXEx
        Else
          Throw
        End If
      End If
    Catch ex As Exception
      If Not Me.disposedValue Then
        SPI_AssertErrAttach(ex, "", "")
        Throw
      End If
    Finally
      ' Closes only a handle that was actually obtained; a failed FindFirstFile leaves an invalid
      ' handle, which is skipped.
      If (Not MELRADEXFind Is Nothing) AndAlso (Not MELRADEXFind.IsInvalid) Then
        MELRADEXFind.Close()
        ' If the handle still reports open after Close, the Win32 error is logged instead of
        ' thrown, so the trace exit below still runs.
        If Not MELRADEXFind.IsClosed Then
          Dim Err As Integer = Marshal.GetLastWin32Error
          If cSPI.cMELRADEXLog.LogIsActive Then
            cSPI.cMELRADEXLog.InsertMsg(String.Format("FindClose Failure. Handle=0x{0:x}, Error=0x{1:x} {2}",
                                          MELRADEXFind.HandlePtr, Err, SPIBaseW.DecodeAPIError(Err)), True, True)
          End If
        End If
      End If
      cSPI.MELRADEXExit(EnterID)
    End Try
  End Function


  ''' <summary>
  ''' Shadows hides any inherited member of this name. Reads the attributes of PathInfo's internal
  ''' path; on failure it returns &amp;HFFFFFFFF, the all-bits-set value Win32 GetFileAttributes
  ''' returns for an invalid result, with the error code in m_LastError. After disposal, exceptions
  ''' are dropped and m_LastError becomes ErrorCancelled.
  ''' </summary>
  Shadows Function GetFileAttributes(PathInfo As MELRADEXPathInfo) As IO.FileAttributes
    Dim EnterID As Integer
    ' Preset to the failure value, so that value is returned if an exception is dropped after
    ' disposal.
    GetFileAttributes = CType(&HFFFFFFFF, IO.FileAttributes)

    Try
      EnterID = cSPI.MELRADEXEnter(ModuleName & ".GetFileAttributes", MELRADEXBase.EnterExitTraceLevels.Normal)

      ' Both the thread's error code and m_LastError are cleared, so a code from an earlier call
      ' isn't reported for a successful read.
      WinAPIs.SetLastError(WinAPIs.APIErrors.Success)
      m_LastError = WinAPIs.APIErrors.Success
      GetFileAttributes = CType(WinAPIs.GetFileAttributes(PathInfo.InternalPath(False)), System.IO.FileAttributes)

      If GetFileAttributes = CType(&HFFFFFFFF, IO.FileAttributes) Then
        m_LastError = CType(Marshal.GetLastWin32Error(), WinAPIs.APIErrors)
      End If
      If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("GetFileAttributes LastError={0}, Attr={1}, Path={2}, {3}",
                                                      m_LastError, GetFileAttributes, PathInfo.InternalPath(False), SPIBaseW.DecodeAPIError(CInt(m_LastError))), True, True)
    Catch ex As Azure.RequestFailedException
      If Not Me.disposedValue Then
        SPI_AssertErrAttach(ex, "", "")
        Dim MELRADEXEx As MELRADEXException = cSPI.MELRADEXErr_LastException
        If AddAzureStorageExceptionData(ex, MELRADEXEx) Then
          Throw MELRADEXEx
        Else
          Throw
        End If
      Else
        m_LastError = WinAPIs.APIErrors.ErrorCancelled
      End If
    Catch ex As Exception
      If Not Me.disposedValue Then
        SPI_AssertErrAttach(ex, "", "")
        Throw
      Else
        m_LastError = WinAPIs.APIErrors.ErrorCancelled
      End If
    Finally
      cSPI.MELRADEXExit(EnterID)
    End Try
  End Function


  'Set TempFile File Attributes
  Public Overloads Function SetFileAttributes(AttributeBlock As MELRADEXAttributes) As Boolean
    ' Applies an attribute block: optional NTFS compression through m_FileHandle, then the
    ' ordinary attributes. The resulting code is stored in AttributeBlock.ErrorCode, and True is
    ' returned when it is 0. A failed handle open returns False early without setting ErrorCode.
    Dim EnterID As Integer
    Dim OpenedHandle As Boolean = False
    SetFileAttributes = False

    Try
      EnterID = cSPI.MELRADEXEnter(ModuleName & ".SetFileAttributes", MELRADEXBase.EnterExitTraceLevels.Normal)

      'Set Compression
      If (AttributeBlock.Flags And MELRADEXAttributes.SetFlags.IOAttributes) <> 0 Then
        'We have to open a temp file with backup mode to set the Compression Flag
        '  on a directory
        If m_FileHandle Is Nothing OrElse m_FileHandle.IsInvalid Then
          ' BackupSemantics is what lets CreateFile open a directory as well as a file.
          m_FileHandle = WinAPIs.CreateFile(AttributeBlock.FilePath.FullPath, MELRADEXEnums.AccessFlags.GenericRead Or MELRADEXEnums.AccessFlags.GenericWrite, MELRADEXEnums.ShareFlags.ReadWrite Or MELRADEXEnums.ShareFlags.Write,
                                                  IntPtr.Zero, MELRADEXEnums.CreationFlags.OpenExisting, MELRADEXEnums.AttributeFlags.BackupSemantics, IntPtr.Zero)
          If m_FileHandle.IsInvalid Then
            m_LastError = CType(Marshal.GetLastWin32Error(), WinAPIs.APIErrors)
            If cSPI.cMELRADEXLog.LogIsActive Then
              cSPI.cMELRADEXLog.InsertMsg(String.Format("MELRADEXFileIO::SetFileAttributes Unable to open file to set Compression. Error={0} {1}",
                                              m_LastError, SPIBaseW.DecodeAPIError(CInt(m_LastError))), True, True)
            End If
            Exit Function
          End If
        Else
          ' Despite its name, OpenedHandle marks a handle that was already open; that handle is
          ' left open, while one opened just above is closed after compression is set.
          OpenedHandle = True
        End If
        SetNTFSCompression(AttributeBlock.IOAttributes)
        If Not OpenedHandle Then
          m_FileHandle.Close()
          m_FileHandle = Nothing
        End If
      End If

      ' Runs whether or not compression was requested; the private overload strips the bits it
      ' won't set and refreshes m_LastError, which becomes the result.
      SetFileAttributes(AttributeBlock.FilePath, AttributeBlock.IOAttributes)
      AttributeBlock.ErrorCode = CInt(m_LastError)
      Return AttributeBlock.ErrorCode = 0

    Catch ex As Azure.RequestFailedException
      If Not Me.disposedValue Then
        SPI_AssertErrAttach(ex, "", "")
        Dim MELRADEXEx As MELRADEXException = cSPI.MELRADEXErr_LastException
        If AddAzureStorageExceptionData(ex, MELRADEXEx) Then
          Throw MELRADEXEx
        Else
          Throw
        End If
      End If
    Catch ex As Exception
      If Not Me.disposedValue Then
        SPI_AssertErrAttach(ex, "", "")
        Throw
      End If
    Finally
      cSPI.MELRADEXExit(EnterID)
    End Try
  End Function

  ''' <summary>
  ''' Sets plain attributes on PathInfo's internal path and returns True on success, leaving the
  ''' Win32 error in m_LastError on failure.
  ''' </summary>
  Private Overloads Function SetFileAttributes(PathInfo As MELRADEXPathInfo, FileAttributes As IO.FileAttributes) As Boolean
    'Return True if the file attributes were set and True was returned from SetFileAttributes
    Dim EnterID As Integer
    Dim RetVal As Boolean = False
    ' Reset before the Try, so an early exit or a dropped exception doesn't leave an older error
    ' code behind.
    m_LastError = WinAPIs.APIErrors.Success
    Try
      EnterID = cSPI.MELRADEXEnter(ModuleName & ".SetFileAttributes", MELRADEXBase.EnterExitTraceLevels.Normal)
      'Do NOT set the directory, device, sparse, reparse point, compressed or encrypted attributes
      FileAttributes = CType(FileAttributes And (Not CInt(IO.FileAttributes.Directory) And
                        Not CInt(IO.FileAttributes.Device) And
                        Not CInt(IO.FileAttributes.SparseFile) And
                        Not CInt(IO.FileAttributes.ReparsePoint) And
                        Not CInt(IO.FileAttributes.Compressed) And
                        Not CInt(IO.FileAttributes.Encrypted)), IO.FileAttributes)
      ' Example: Directory Or Compressed masks down to 0 and becomes Normal; ReadOnly Or Archive
      ' Or Compressed becomes ReadOnly Or Archive.
      If CInt(FileAttributes) = 0 Then FileAttributes = IO.FileAttributes.Normal

      If Not WinAPIs.SetFileAttributes(PathInfo.InternalPath(False), FileAttributes) Then
        m_LastError = CType(Marshal.GetLastWin32Error(), WinAPIs.APIErrors)
        Exit Function
      End If
      RetVal = True

    Catch ex As Azure.RequestFailedException
      If Not Me.disposedValue Then
        SPI_AssertErrAttach(ex, "", "")
        Dim MELRADEXEx As MELRADEXException = cSPI.MELRADEXErr_LastException
        If AddAzureStorageExceptionData(ex, MELRADEXEx) Then
          Throw MELRADEXEx
        Else
          Throw
        End If
      End If
    Catch ex As Exception
      If Not Me.disposedValue Then
        SPI_AssertErrAttach(ex, "", "")
        Throw
      End If
    Finally
      ' Logged in Finally, so the attributes actually attempted and the resulting error are traced
      ' on both success and failure.
      If cSPI.cMELRADEXLog.LogIsActive Then
        cSPI.cMELRADEXLog.InsertMsg(String.Format("m_LastError={0}, FileAttributes={1}, Path={2}", m_LastError, FileAttributes.ToString, PathInfo.InternalPath(False)), True, True)
      End If
      cSPI.MELRADEXExit(EnterID)
    End Try
    Return RetVal
  End Function

End Class
