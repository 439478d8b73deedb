' Picks the source a file will be read from (a VSS snapshot copy or the live file), checks that
' files and folders exist, moves blocks in and out of m_FileStream, and repositions that stream.
' GetVssSnapshot either points m_VSSSnapshotPath and m_DestinationPathInfo at the file inside a
' snapshot, or clears the UseVssSnapshot flags on both request objects so the open falls back to
' normal processing. ReadBlock and WriteBlockInternal share m_FileStream, start an I/O interval
' with IOStart, and report failures through m_LastError and m_LastException, which FileExists,
' FolderExists and SetFilePosition also reset or set. On FTP items PrepareFtpForCopy supplies
' m_FileStream: either an empty stream already marked EOF, or the FTP class's copy stream. The
' larger methods bracket their work with MELRADEXEnter and MELRADEXExit so trace output nests per
' call.
Imports ZendaTec
Imports DallaTix
Imports SPIStdBaseWLib
Imports RalveTec
Imports System.IO
Imports System.Runtime.InteropServices

Partial Friend Class FileIOItem
    Implements IDisposable



    ''' <summary>
    ''' Timer reading taken by IOStart. Zero means no I/O interval is open, which is how IOComplete
    ''' knows to ignore a call that has no matching start.
    ''' </summary>
    Private m_IOStartTime As Double

    ''' <summary>
    ''' Seconds left before the current snapshot stops being reusable, plus five, as computed by
    ''' GetVssSnapshot. It is set to 60 when that result is zero or negative.
    ''' </summary>
    Private _SnapshotExpireSeconds As Integer

    ''' <summary>
    ''' Returns true if a VSS snapshot was created and is valid for the specified path
    ''' </summary>
    ''' <param name="FileRequest"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetVssSnapshot(ByVal FileRequest As ZendaTec.MELRADEXFileRequest) As Boolean

        Dim FuncDesc As String = "GetVssSnapshot"
        Dim hMELRADEX As Integer
        Dim AddTimeChange As Boolean
        Dim FileSize As Long
        Dim LastWriteTime As Long

        '*  Temporarily increase the buffer count to ensure all of the log info is saved
        Dim saveBufferCount = cSPI.cMELRADEXLog.BufferedLinesMax
        ' Every normal exit from the loop reaches Return True, including the fallbacks that clear
        ' the VSS flags. False comes back only when an exception is swallowed after disposal.
        GetVssSnapshot = False  'default

        Try
            ' Raised for the whole call so all retry decisions below stay in the log. The Finally
            ' block restores the saved limit even when an exception escapes.
            cSPI.cMELRADEXLog.BufferedLinesMax = RalveTec.ServiceBus.DefaultBufferedLinesMax

            hMELRADEX = cSPI.MELRADEXEnter(ModuleName & "." & FuncDesc)

            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(FileRequest.ToString())
            End If

            ' False on the first pass. It becomes True when the file is missing from the snapshot
            ' or the snapshot is past its window; that both asks DoVssSnapshot for a fresh
            ' snapshot and keeps the loop running.
            Dim ForceNewVssSnapshot As Boolean

            ' Each pass rebuilds the path from FileRequest, because pathinfo is rewritten to the
            ' snapshot path further down. Continue Do jumps to the Until test, and because
            ' ForceNewVssSnapshot is then True the loop repeats.
            Do  ' Resume point

                Dim filepath As String = FileRequest.FileName.FullPath
                ' A server part that differs, ignoring case, from this computer's name is treated
                ' as not local. In that case both request objects lose UseVssSnapshot, the share
                ' mode reverts to the request's own, and the function still returns True.
                Dim pathinfo As New MELRADEXPathInfo(filepath)
                '*  Do we have a local path?
                If String.Compare(pathinfo.ServerName(False), cSPI.MELRADEX_GetComputerName, True) <> 0 Then
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("Path is not local to this agent. Advanced Open File request ignored.")
                    End If
                    m_UseVSS = False
                    FileRequest.Flags = FileRequest.Flags And (Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseVssSnapshot)
                    If m_FileRequest2 IsNot Nothing Then
                        m_FileRequest2.Flags = m_FileRequest2.Flags And Not MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.UseVssSnapshot
                    End If
                    m_OpenShareMode = FileRequest.FileShareMode
                    GetVssSnapshot = True
                    Exit Do
                End If

                ' Switches to the local form of the path and reparses it, because ServerName and
                ' DriveOrShare may still describe the UNC form.
                filepath = pathinfo.LocalPath
                '* pathinfo.ServerName may be of the form drn:\ even for UNC paths
                pathinfo.FullPath = filepath
                ' DoVssSnapshot is given DriveOrShare, so it must be a two-character drive such as
                ' C:. Anything longer, such as a share name, takes the same fallback as a remote
                ' path.
                If Len(pathinfo.DriveOrShare(False)) <> 2 Then
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg(String.Format("Path cannot be converted to a drive letter. Drive={0} Advanced Open File request ignored.", pathinfo.DriveOrShare(False)))
                    End If
                    m_UseVSS = False
                    FileRequest.Flags = FileRequest.Flags And (Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseVssSnapshot)
                    If m_FileRequest2 IsNot Nothing Then
                        m_FileRequest2.Flags = m_FileRequest2.Flags And Not MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.UseVssSnapshot
                    End If
                    m_OpenShareMode = FileRequest.FileShareMode
                    GetVssSnapshot = True
                    Exit Do
                End If

                '*
                '*  Let the VSS guys figure it out.
                Dim StaticDrivePath As String = String.Empty
                If ForceNewVssSnapshot Then
                    AddTimeChange = True
                End If
                ' Starts at the zero date. DoVssSnapshot fills it with the time the snapshot was
                ' taken, and fills StaticDrivePath with the snapshot root that replaces the drive
                ' below.
                Dim SnapshotDateTaken As Date = LandaRia.MELRADEXBase.DBDateZero
                ' A failure to obtain a snapshot takes the fallback path, so a VSS problem
                ' downgrades the open to normal file processing instead of failing it.
                If g_cVssFunctions.DoVssSnapshot(pathinfo.DriveOrShare(False), ForceNewVssSnapshot, StaticDrivePath, SnapshotDateTaken) = False Then
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("VSS open failed. Retrying with normal open file processing. ")
                    End If
                    m_UseVSS = False
                    FileRequest.Flags = FileRequest.Flags And (Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseVssSnapshot)
                    If m_FileRequest2 IsNot Nothing Then
                        m_FileRequest2.Flags = m_FileRequest2.Flags And Not MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.UseVssSnapshot
                    End If
                    m_OpenShareMode = FileRequest.FileShareMode
                    GetVssSnapshot = True
                    Exit Do
                End If


                ' A snapshot counts as reusable for eight minutes after it was taken. Because the
                ' limit is compared with Date.UtcNow, the taken time is treated as UTC. Example:
                ' taken at 10:00:00 gives a limit of 10:08:00.
                Dim SnapshotValidTil As Date = SnapshotDateTaken.AddMinutes(8)

                '*  Verify the file exists in this snapshot
                filepath = StaticDrivePath
                ' The snapshot copy of the file is the snapshot root followed by the original
                ' directory and file name. From here on pathinfo points inside the snapshot, not
                ' at the live file.
                filepath &= pathinfo.Directory & pathinfo.FileNameAndExt
                pathinfo.FullPath = filepath
                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("SnapshotDateTaken={0}, StaticPath={1}", SnapshotDateTaken, filepath))
                End If

                ' VerifyFile checks the snapshot copy and returns its size and last write time
                ' through the two ByRef arguments. On failure, the branches below choose what to
                ' do next by m_LastError.
                If VerifyFile(Nothing, pathinfo.InternalPath, 4, 500000, FileAttributes.Hidden Or FileAttributes.ReadOnly Or FileAttributes.System,
                       FileSize, LastWriteTime) Then
                    '*  Snapshot for this file is verified successfully so update filesize and lastwritetime with what is in the snapshot
                    '*  Not sure if it's possible to be different but if they are...they should however be the same for all but the last 2 
                    '*  parms of this funciton.  We do however verify the source file still matches to decide if we use vss or not....but once we
                    '*  get here we need to return the valid snapshot path since that is the path that contains the source file to be copy

                    m_FileRequest2.CurFileSize = FileSize
                    m_FileRequest2.CurLastWriteTime = LastWriteTime
                    '*  Set the expire time for the next call to GetSnapshotPath

                    _SnapshotExpireSeconds = CInt((SnapshotValidTil - Date.UtcNow).TotalSeconds) + 5
                    ' Example: with a limit of 10:08:00 and the time now 10:03:30, the difference
                    ' is 270 seconds, giving 275. If the limit has already passed, the result is
                    ' zero or negative and 60 is used instead.
                    If _SnapshotExpireSeconds <= 0 Then
                        _SnapshotExpireSeconds = 60
                    End If


                    ' These two fields are what the rest of the open relies on. The first is the
                    ' snapshot root, which ReadBlock passes to SnapshotInUse; the second is the
                    ' full path of the file inside the snapshot.
                    m_VSSSnapshotPath = StaticDrivePath
                    m_DestinationPathInfo.FullPath = filepath
                    Exit Do
                ElseIf m_LastError = ElvaVo.WinAPIs.APIErrors.ERROR_FILE_NOT_FOUND OrElse
                        m_LastError = ElvaVo.WinAPIs.APIErrors.ERROR_PATH_NOT_FOUND Then

                    ' Only one forced retry is made for a missing file. On the forced pass this
                    ' branch does not loop by itself and falls through to the age check below.
                    If Not ForceNewVssSnapshot Then
                        '*  Looks like the snaphot format is off.....force a new snapshot so we 
                        '*  can see if it contains files.....
                        ForceNewVssSnapshot = True
                        If cSPI.cMELRADEXLog.LogIsActive Then
                            cSPI.cMELRADEXLog.InsertMsg("Forcing a new VSS Snapshot because the source file was not found in the snapshot. ")
                        End If
                        Continue Do
                    End If

                ElseIf m_LastError = ElvaVo.WinAPIs.APIErrors.ERROR_INVALID_FUNCTION Then
                    '* 'not supported

                    '*  We may get this just on the first call if the function is run during shutdown
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg(Space(4) & "VssBackupComplete before or CoInitializeEx after CoUninitialize. Retrying both before generating new VSS snapshot")
                    End If

                Else
                    ' Any other verify error abandons VSS for this open without a retry. This
                    ' branch does not set GetVssSnapshot, but the Return True after the loop still
                    ' makes the result True.
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("Suppressing VSS usage for this file open due to a verify failure. " & Environment.NewLine &
                            String.Format("SnapshotDateTaken={0}, m_LastError={1} {2}", SnapshotDateTaken, m_LastError, SPIBaseW.DecodeAPIError(m_LastError)))
                    End If

                    m_UseVSS = False
                    FileRequest.Flags = FileRequest.Flags And (Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseVssSnapshot)
                    If m_FileRequest2 IsNot Nothing Then
                        m_FileRequest2.Flags = m_FileRequest2.Flags And Not MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.UseVssSnapshot
                    End If
                    m_OpenShareMode = FileRequest.FileShareMode
                    Exit Do

                End If

                '*  Should we instruct vss to create a new snapshot?
                If SnapshotValidTil < Date.UtcNow Then
                    ' Reached only from the missing-file branch on a forced pass and from the
                    ' ERROR_INVALID_FUNCTION branch. An expired snapshot forces a new one and
                    ' sends the loop round again.
                    ForceNewVssSnapshot = True
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("Forcing new VSS Snapshot.")
                    End If

                Else
                    ' Reuses a snapshot that is still inside its window even though verification
                    ' failed. These log lines compare the old request values with FileSize and
                    ' LastWriteTime as VerifyFile left them, so they must run before the
                    ' assignments below overwrite those values.
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("Using recent VSS snapshot even though source no longer matches.")
                        If m_FileRequest2.CurFileSize <> FileSize Then
                            cSPI.cMELRADEXLog.InsertMsg(String.Format("Source CurFileSize updated from {0:n0} to {1:n0}", m_FileRequest2.CurFileSize, FileSize))
                        End If
                        If m_FileRequest2.CurLastWriteTime <> LastWriteTime Then
                            cSPI.cMELRADEXLog.InsertMsg(String.Format("Source CurLastWriteTime updated from {0} to {1}",
                                                                 Date.FromFileTime(m_FileRequest2.CurLastWriteTime), Date.FromFileTime(LastWriteTime)))
                        End If
                    End If

                    m_FileRequest2.CurFileSize = FileSize
                    m_FileRequest2.CurLastWriteTime = LastWriteTime

                    '*  Set the expire time for the next call to GetSnapshotPath
                    _SnapshotExpireSeconds = CInt((SnapshotValidTil - Date.UtcNow).TotalSeconds) + 5
                    If _SnapshotExpireSeconds <= 0 Then
                        _SnapshotExpireSeconds = 60
                    End If

                    ' Only this reuse path sets ResetSnapshotTimer on the request; the verified
                    ' path above leaves the flag as it was.
                    FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.ResetSnapshotTimer

                    m_VSSSnapshotPath = StaticDrivePath
                    m_DestinationPathInfo.FullPath = filepath
                    Exit Do
                End If


            Loop Until ForceNewVssSnapshot = False
            Return True
        Catch ex As Exception
            ' Before disposal the exception is attached to the error state and rethrown. After
            ' disposal it is swallowed and the function returns its default of False.
            If disposedValue = False Then
                SPI_AssertErrAttach(ex)
                Throw
            End If

        Finally
            cSPI.MELRADEXExit(hMELRADEX)
            '*  Restore to the original level
            cSPI.cMELRADEXLog.BufferedLinesMax = saveBufferCount
        End Try


    End Function

    ''' <summary>
    ''' Begin and IO Interval for tracking performance
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub IOStart()
        ' Opens one I/O interval; IOComplete measures the elapsed time from this reading.
        m_IOStartTime = SPIBaseW.HighResTimer

    End Sub

    ''' <summary>
    ''' End an IO Interval and track it
    ''' </summary>
    ''' <param name="DataBytes"></param>
    ''' <remarks></remarks>
    Private Sub IOComplete(ByVal DataBytes As Integer)

        ' Zero means IOStart was not called, or IOComplete already ran for this interval, so the
        ' same interval is never counted twice.
        If m_IOStartTime = 0 Then Exit Sub

        ' The elapsed timer difference is added to the running total and passed, with the byte
        ' count, to DelayDiskIO for the drive or share of m_FilePathInfo. Resetting the start to
        ' zero closes the interval.
        Dim ioTime As Double = SPIBaseW.HighResTimer - m_IOStartTime
        m_TotalIOMilliSeconds += ioTime

        If m_FilePathInfo IsNot Nothing Then
            g_cFileIOService.DelayDiskIO(m_FilePathInfo.DriveOrShare(False), ioTime, DataBytes)
        End If
        m_IOStartTime = 0

    End Sub

    ''' <summary>
    ''' Builds a short temporary name from the last four hex digits of the current UTC tick count
    ''' plus a counter. Example: ticks ending in hex 3c4d on the first call give ~~3c4d1.tmp. The
    ''' Static counter keeps its value between calls on the same instance.
    ''' </summary>
    Private Function CreateTempFileName() As String

        Static TempFileCount As Short = 0

        Dim newName As String = DateTime.UtcNow.Ticks.ToString("x")

        TempFileCount += 1S
        Return String.Format("~~{0}{1}.tmp", newName.Substring(newName.Length - 4), TempFileCount)

    End Function

    ''' <summary>
    ''' Make sure a file exists. Returns true if it exists, False ONLY if it doesn't exists or a search error.
    ''' </summary>
    ''' <param name="FilePath"></param>
    ''' <returns></returns>
    ''' <remarks>Caller is responsible to check m_LastError to determine if search was unhandled error.</remarks>
    Public Function FileExists(ByVal FilePath As MELRADEXPathInfo) _
            As Boolean

        Dim FuncDesc As String = "FileExists"
        Dim hMELRADEX As Integer

        FileExists = False

        Try
            hMELRADEX = cSPI.MELRADEXEnter(ModuleName & "." & FuncDesc)

            ' Both error fields are cleared first so a False result can be told apart. m_LastError
            ' stays ERROR_SUCCESS for an empty path or a path naming a directory. It holds the
            ' Win32 code, for example ERROR_FILE_NOT_FOUND, when GetFileAttributes fails.
            m_LastError = ElvaVo.WinAPIs.APIErrors.ERROR_SUCCESS
            m_LastException = Nothing

            '* make sure path was passed
            If String.IsNullOrEmpty(FilePath.FullPath) Then
                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg("Invalid path passed.  Must not be empty or null.")
                End If
                Exit Function
            End If

            ' FTP items ask the FTP class, passing JobState; m_LastError stays at success on this
            ' path.
            If m_IsFtp Then
                FileExists = m_FtpClass.FileExists(FilePath.FullPath, JobState)
                Exit Function
            Else


                ' GetFileAttributes returns -1 (INVALID_FILE_ATTRIBUTES) on failure. The last
                ' Win32 error is read immediately afterwards, before any other call can replace
                ' it.
                Dim Status As FileAttributes = ElvaVo.WinAPIs.GetFileAttributes(FilePath.InternalPath)
                If Status = -1 Then
                    m_LastError = Marshal.GetLastWin32Error
                Else
                    ' A path that exists but is a directory counts as not existing, and no error
                    ' is recorded.
                    If (Status And FileAttributes.Directory) Then
                        FileExists = False
                    Else
                        FileExists = True
                    End If
                End If
            End If


        Catch ex As Azure.RequestFailedException
            ' A storage failure is attached to the error state. If AddAzureStorageExceptionData
            ' adds storage details to the resulting MELRADEXException, that enriched exception is
            ' thrown; otherwise the original is rethrown. After disposal it is swallowed and False
            ' is returned.
            If disposedValue = False Then
                SPI_AssertErrAttach(ex)
                Dim ThrowEx As LandaRia.MELRADEXException = cSPI.MELRADEXErr_LastException
                If AddAzureStorageExceptionData(ex, ThrowEx) Then
                    Throw ThrowEx
                End If
                Throw
            End If


        Catch ex As Exception
            If disposedValue = False Then
                SPI_AssertErrAttach(ex)
                Throw
            End If

        Finally
            ' Logging runs in Finally so every exit, including the early ones, records the result
            ' and any error code.
            If cSPI.cMELRADEXLog.LogIsActive Then
                If m_LastError = ElvaVo.WinAPIs.APIErrors.ERROR_SUCCESS Then
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("FileExists={0}, Path={1}", FileExists, FilePath.InternalPath))
                Else
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("FileExists={0}, Path={1}, m_LastError={2} {3}", FileExists, FilePath.InternalPath, m_LastError,
                                           SPIBaseW.DecodeAPIError(m_LastError)))
                End If
            End If

            cSPI.MELRADEXExit(hMELRADEX)
        End Try


    End Function

    ''' <summary>
    ''' Make sure a folder exists. 
    ''' Returns true if it exists, 
    ''' Returns false and no m_LastError if it doesn't anymore
    ''' Returns false and m_LastError if it's not possible to tell.  m_LastError may be set to errors other then ERROR_PATH_NOT_FOUND
    ''' </summary>
    ''' <param name="FullPath"></param>
    ''' <returns></returns>
    ''' <remarks>Anything but folder not found should be considered an error</remarks>
    Public Function FolderExists(ByVal FullPath As MELRADEXPathInfo) _
        As Boolean

        Dim FuncDesc As String = "FolderExists"
        Dim hMELRADEX As Integer

        FolderExists = False

        Try
            hMELRADEX = cSPI.MELRADEXEnter(ModuleName & "." & FuncDesc)

            ' Only m_LastError is reset here; m_LastException keeps whatever an earlier call left
            ' in it.
            m_LastError = ElvaVo.WinAPIs.APIErrors.ERROR_SUCCESS

            '* make sure path was passed
            If FullPath Is Nothing Then
                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg("Invalid path passed.  Must not be empty or null.")
                End If
                '*  Treat it the same as not exists
                m_LastError = ElvaVo.WinAPIs.APIErrors.ERROR_FILE_NOT_FOUND
                Exit Function
            End If

            If m_IsFtp Then
                ' FTP folders are asked of the FTP class, as FileExists asks it for files.
                FolderExists = m_FtpClass.FolderExists(FullPath.FullPath, JobState)
                Exit Function
            End If

            ' A trailing backslash is added so drive roots can be recognised by length. Both c:
            ' and c:\ become c:\, which is three characters and goes to Directory.Exists, while
            ' c:\a is longer and continues.
            Dim tstring As String = cSPI.MELRADEX_BackslashAtEnd(FullPath.FullPath)

            '*  Drive roots (or local) and share roots should always exist
            If Len(tstring) <= Len("c:\") Then
                ' This path never sets m_LastError, so a missing drive returns False with success.
                FolderExists = Directory.Exists(tstring)
                Exit Function

            ElseIf FullPath.IsUNC Then
                ' For UNC paths the trailing backslash is removed and the path is split on
                ' backslashes. A result with two or fewer parts goes to Directory.Exists instead
                ' of GetFileAttributes.
                Dim s() As String = cSPI.MELRADEX_NoBackslashAtEnd(FullPath.FullPath).Split("\"c)
                If s.Length <= 2 Then
                    FolderExists = Directory.Exists(FullPath.FullPath)
                    Exit Function
                End If
            End If

            '* this approach is much fater but fails for invalid characters which means nou disk I/O delay
            Dim FileAttr As FileAttributes = GetFileAttributes(FullPath.InternalPath)
            ' A missing folder and an access problem both land in this branch, with their Win32
            ' code in m_LastError. An existing path that is not a directory returns False with
            ' m_LastError still at success.
            If FileAttr = -1 Then
                '*  Looks like the directory doesn't exist
                m_LastError = GetLastWin32Error
                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("Error in GetFileAttributes for {0}. ErrorCode={1} {2}", FullPath, m_LastError, SPIBaseW.DecodeAPIError(m_LastError)))
                End If
            ElseIf FileAttr And FileAttributes.Directory Then
                '*  Must be a directory
                FolderExists = True
                Exit Function
            Else
                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("Passed path {0} is not a folder. Returned attributes={1}", FullPath, FileAttr.ToString))
                End If
            End If


        Catch ex As Azure.RequestFailedException
            ' Same handling as in FileExists: throw the enriched exception when storage details
            ' were added, otherwise rethrow the original, and after disposal return False quietly.
            If disposedValue = False Then
                SPI_AssertErrAttach(ex)
                Dim ThrowEx As LandaRia.MELRADEXException = cSPI.MELRADEXErr_LastException
                If AddAzureStorageExceptionData(ex, ThrowEx) Then
                    Throw ThrowEx
                End If
                Throw
            End If

        Catch ex As Exception
            If disposedValue = False Then
                SPI_AssertErrAttach(ex)
                Throw
            End If

        Finally
            If cSPI.cMELRADEXLog.LogIsActive Then
                ' FullPath may be Nothing here, because the null check exits through this Finally
                ' block.
                Dim LogPath As String = If(FullPath Is Nothing, String.Empty, FullPath.InternalPath)
                If m_LastError = ElvaVo.WinAPIs.APIErrors.ERROR_SUCCESS Then
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("FolderExists={0}, Path={1}", FolderExists, LogPath))
                Else
                    cSPI.cMELRADEXLog.InsertMsg(String.Format("FolderExists={0}, Path={1}, m_LastError={2} {3}", FolderExists, LogPath, m_LastError,
                                           SPIBaseW.DecodeAPIError(m_LastError)))
                End If
            End If

            cSPI.MELRADEXExit(hMELRADEX)
        End Try

    End Function

    ''' <summary>
    ''' Reads up to NumberOfBytesToRead bytes from m_FileStream into Buffer at BufferOffset. It
    ''' returns the block's start position through BlockOffset and tags BlockType. Exceptions are
    ''' caught and stored in m_LastException rather than thrown, so callers must check a False
    ''' result. At EOF it returns True with zero bytes read.
    ''' </summary>
    Friend Function ReadBlock(ByVal Buffer() As Byte, ByVal BufferOffset As Integer,
            ByVal NumberOfBytesToRead As Integer, ByRef NumberOfBytesRead As Integer,
            Optional ByRef BlockOffset As Long = 0, Optional ByRef BlockType As FileBuffer.sectDescFlags = 0) As Boolean

        Dim FuncDesc As String = "ReadBlock"
        Dim hMELRADEX As Integer

        ReadBlock = False

        Try
            hMELRADEX = cSPI.MELRADEXEnter(ModuleName & "." & FuncDesc)

            ' Counters and error fields are updated before the EOF check, so a call at end of file
            ' still counts as an I/O and as a read.
            m_LastError = ElvaVo.WinAPIs.APIErrors.ERROR_SUCCESS
            m_LastException = Nothing
            NumberOfBytesRead = 0

            m_NumIOs += 1
            m_TotalReads += 1


            ' BlockType is an in/out flag set. Whatever flags the caller passed, SourceMedia is
            ' added, DeltaDevice is cleared, and BackupRead is added when m_UseBackupRead is set;
            ' this happens even at EOF.
            BlockType = BlockType Or ZendaTec.FileBuffer.sectDescFlags.SourceMedia
            BlockType = BlockType And (Not ZendaTec.FileBuffer.sectDescFlags.DeltaDevice)
            If m_UseBackupRead Then BlockType = BlockType Or ZendaTec.FileBuffer.sectDescFlags.BackupRead


            If EOF Then
                ReadBlock = True
                Exit Function
            End If

            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("m_DeltaSupport={0}, CurrentFilePosition={1:n0}, BlockType={2}", m_DeltaSupport,
                                                     CurrentFilePosition, BlockType))
            End If


            ' Taken before Read advances the stream, so it is the offset where this block starts.
            BlockOffset = CurrentFilePosition

            IOStart()

            ' When the open is using a VSS snapshot, the snapshot is reported as in use before
            ' reading from it.
            If String.IsNullOrEmpty(m_VSSSnapshotPath) = False Then
                g_cVssFunctions.SnapshotInUse(m_VSSSnapshotPath)
            End If

            ' The state object describes the request for WaitOnIo, which decides whether the read
            ' succeeded given the byte count that Read returned.
            Dim state As New StreamState
            state.Buffer = Buffer
            state.BytesToProcess = NumberOfBytesToRead
            state.Offset = BufferOffset

            NumberOfBytesRead = m_FileStream.Read(Buffer, BufferOffset, NumberOfBytesToRead)
            If WaitOnIo(True, state, NumberOfBytesRead) = False Then
                If m_LastException Is Nothing Then
                    ' The error code passed is never positive: a LastError of 5 becomes -5, and a
                    ' negative value is kept as it is. An exception already stored during the wait
                    ' is kept instead of this one.
                    m_LastException = New LandaRia.MELRADEXException(cSPI, Nothing, If(LastError < 0, LastError, 0 - LastError), SPI_Msg(4939),
                          LandaRia.MELRADEXBase.EventSeverity.eSeverityCritical, LandaRia.MELRADEXBase.EventCategory.ecFileIO)
                End If
            Else
                ReadBlock = True
            End If


        Catch ex As LandaRia.MELRADEXException
            m_LastException = ex

        Catch ex As Azure.RequestFailedException
            If disposedValue = False Then
                ' After disposal an Azure failure leaves m_LastException unset and the result
                ' False.
                m_LastException = New LandaRia.MELRADEXException("Unexpected error.", ex)
                AddAzureStorageExceptionData(ex, m_LastException)
            End If

        Catch ex As Exception
            m_LastException = New LandaRia.MELRADEXException("Unexpected error.", ex)

        Finally

            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("Error code={0}, DeltaSupport={1}", m_LastError, m_DeltaSupport))
            End If


            cSPI.MELRADEXExit(hMELRADEX)
        End Try

    End Function

    ''' <summary>
    ''' Writes one block, either as a part of an S3 multipart upload or to m_FileStream, optionally
    ''' flushes, and then lets WaitOnIo confirm completion. Exceptions are rethrown with
    ''' m_LastException taken from the error state, except after disposal, when the method returns
    ''' False.
    ''' </summary>
    Private Function WriteBlockInternal(ByVal Buffer() As Byte, ByVal Offset As Integer,
            ByVal NumBytesToWrite As Integer, ByVal LastBlockForFile As Boolean, ByVal FlushStream As Boolean) As Boolean

        Dim FuncDesc As String = "WriteBlockInternal"
        Dim hMELRADEX As Integer


        WriteBlockInternal = False

        Try
            hMELRADEX = cSPI.MELRADEXEnter(ModuleName & "." & FuncDesc)

            m_LastError = ElvaVo.WinAPIs.APIErrors.ERROR_SUCCESS

            IOStart()

            Dim state As New StreamState()
            state.Buffer = Buffer
            state.Offset = Offset
            state.BytesToProcess = NumBytesToWrite
            state.LastBlock = LastBlockForFile

            ' While a multipart upload is in progress the block goes to S3WritePart, and
            ' m_FileStream is not written.
            If Not m_AmazonS3Services Is Nothing AndAlso m_AmazonS3Services.IsMultiPartUpload Then
                m_AmazonS3Services.S3WritePart(NumBytesToWrite, Buffer, Offset)
            Else
                m_FileStream.Write(Buffer, Offset, NumBytesToWrite)
            End If


            If FlushStream Then
                '*  Even though the file will be flushed at close this is helpful for bottleneck determination and perf tuning....
                If Not m_FileStream Is Nothing Then
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("Starting flush of stream.")
                    End If

                    ' NeedDiskFlush gives a per drive or share value. For a FileStream, a positive
                    ' value also flushes to disk, while zero clears only the stream buffers. A
                    ' backup stream gets the value scaled by 3000, so 0.5 passes 1500. Any other
                    ' stream uses its plain Flush.
                    Dim FlushDelay As Single = g_cFileIOService.NeedDiskFlush(m_FilePathInfo.DriveOrShare(False))

                    Dim fs As System.IO.FileStream = TryCast(m_FileStream, System.IO.FileStream)
                    If Not fs Is Nothing Then
                        fs.Flush(FlushDelay > 0)
                    Else
                        Dim bs As MELRADEXBackupStream = TryCast(m_FileStream, MELRADEXBackupStream)
                        If Not bs Is Nothing Then
                            bs.Flush(FlushDelay * 3000)
                        Else
                            m_FileStream.Flush()
                        End If
                    End If

                End If


            End If   '*  End If FlushStream Then
            ' A False from WaitOnIo leaves the result False without raising an exception; the
            ' caller must look at the error fields.
            If WaitOnIo(False, state, 0) = False Then
                Exit Function
            End If


            WriteBlockInternal = True

        Catch ex As Azure.RequestFailedException
            If disposedValue = False Then
                SPI_AssertErrAttach(ex)
                m_LastException = cSPI.MELRADEXErr_LastException
                If AddAzureStorageExceptionData(ex, m_LastException) Then
                    Throw m_LastException
                End If
                Throw
            End If

        Catch ex As Exception
            If disposedValue = False Then
                SPI_AssertErrAttach(ex)
                m_LastException = cSPI.MELRADEXErr_LastException
                Throw
            End If

        Finally

            cSPI.MELRADEXExit(hMELRADEX)
        End Try


    End Function

    ''' <summary>
    ''' Prepare FTP manually instead as part of openfile.  Setting property
    ''' </summary>
    ''' <param name="ResumeOffset"></param>
    ''' <remarks>Always raises an exception on failure so the caller does not need to check for an error.</remarks>
    Public Sub PrepareFtpForCopy(ByVal ResumeOffset As Long, ByVal EmptySourceStream As Boolean)

        Dim FuncDesc As String = ModuleName & ".PrepareFtpForCopy"
        Dim hMELRADEX As Integer

        Try
            hMELRADEX = cSPI.MELRADEXEnter(FuncDesc)


            ' Only FTP items may call this; any other item gets an exception carrying a fixed
            ' message.
            If Not m_IsFtp Then
                Throw New Exception(SPI_Msg(4940))
            End If

            ' An empty source gets an empty MemoryStream and EOF set, so the first ReadBlock
            ' returns True with zero bytes without touching the stream. Otherwise the FTP class
            ' supplies the stream for ResumeOffset.
            If EmptySourceStream Then
                m_FileStream = New System.IO.MemoryStream()
                EOF = True
            Else
                m_FileStream = m_FtpClass.PrepareForCopy(ResumeOffset)
            End If

            cSPI.cMELRADEXLog.InsertMsg(String.Format("Stream Type={0}", m_FileStream.GetType.ToString))


        Catch ex As Exception
            Throw

        Finally

            cSPI.MELRADEXExit(hMELRADEX)

        End Try

    End Sub

    ''' <summary>
    ''' Moves m_FileStream to FileOffset relative to MoveMethod and returns True on success. A
    ''' missing stream or a non-seekable one returns False with m_LastError set to
    ''' ERROR_INVALID_FUNCTION. Exceptions are stored in m_LastException, never thrown.
    ''' </summary>
    Public Function SetFilePosition(ByVal FileOffset As Long, ByVal MoveMethod As SeekOrigin) As Boolean

        Dim FuncDesc As String = "SetFilePosition"
        Dim hMELRADEX As Integer


        ' A SeekOrigin.Begin offset equal to the current position returns True without logging
        ' or touching the stream.
        If MoveMethod = SeekOrigin.Begin AndAlso FileOffset = CurrentFilePosition Then
            SetFilePosition = True
            Exit Function
        End If

        SetFilePosition = False

        Try

            ' Set before MELRADEXEnter so the entry trace is logged under this id.
            If String.IsNullOrEmpty(TraceLogId) = False Then
                cSPI.LogTaskId = TraceLogId
            End If

            hMELRADEX = cSPI.MELRADEXEnter(ModuleName & "." & FuncDesc)

            If m_FileStream Is Nothing Then
                m_LastError = ElvaVo.WinAPIs.APIErrors.ERROR_INVALID_FUNCTION
                Exit Function

            Else

                ' Checks the stream's own Position as well, which covers a stream already at the
                ' target even when CurrentFilePosition did not match it.
                If MoveMethod = SeekOrigin.Begin AndAlso FileOffset = m_FileStream.Position Then

                    SetFilePosition = True

                Else
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg(String.Format("Changing FileOffset from {0:n0} to {1:n0}, MoveMethod={2}", CurrentFilePosition, FileOffset, MoveMethod.ToString))
                    End If

                    ' Counted before the CanSeek test, so attempts on non-seekable streams are
                    ' included in the total.
                    m_TotalRepositions += 1
                    If m_FileStream.CanSeek Then

                        ' EOF is cleared whenever the requested offset differs from the current
                        ' position, so a later ReadBlock reads again instead of returning at once.
                        If EOF Then
                            If FileOffset <> m_FileStream.Position Then
                                EOF = False
                            End If
                        End If

                        ' Seek applies MoveMethod, so FileOffset is measured from the start, the
                        ' current position or the end.
                        m_FileStream.Seek(FileOffset, MoveMethod)

                    Else
                        m_LastError = ElvaVo.WinAPIs.APIErrors.ERROR_INVALID_FUNCTION
                        m_LastException = New LandaRia.MELRADEXException(cSPI, Nothing, 0, "Stream does not support repositioning.",
                            LandaRia.MELRADEXBase.EventSeverity.eSeveritySignificant, LandaRia.MELRADEXBase.EventCategory.ecFileIO)
                        Exit Function
                    End If

                    SetFilePosition = True
                End If

            End If

        Catch ex As LandaRia.MELRADEXException
            m_LastException = ex

        Catch ex As Azure.RequestFailedException
            If disposedValue = False Then
                SPI_AssertErrAttach(ex)
                m_LastException = New LandaRia.MELRADEXException("Unexpected error. ", ex)
                AddAzureStorageExceptionData(ex, m_LastException)
            End If

        Catch ex As Exception
            ' Unlike the Azure branch, this one attaches the error even after disposal.
            SPI_AssertErrAttach(ex)
            m_LastException = New LandaRia.MELRADEXException("Unexpected error.", ex)

        Finally
            cSPI.MELRADEXExit(hMELRADEX)
        End Try


    End Function


End Class
